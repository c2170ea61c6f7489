Option Strict On
Option Explicit On


Namespace My.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("pdfSpace.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property DateFormat() As String
            Get
                Return ResourceManager.GetString("DateFormat", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property M_AcrobatNotInstalled() As String
            Get
                Return ResourceManager.GetString("M_AcrobatNotInstalled", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property M_ListNoSelected() As String
            Get
                Return ResourceManager.GetString("M_ListNoSelected", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property M_NotRowSelect() As String
            Get
                Return ResourceManager.GetString("M_NotRowSelect", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property M_PdfInRow() As String
            Get
                Return ResourceManager.GetString("M_PdfInRow", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property M_PdfLnkNotExist() As String
            Get
                Return ResourceManager.GetString("M_PdfLnkNotExist", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property M_PdfNotExist() As String
            Get
                Return ResourceManager.GetString("M_PdfNotExist", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property M_SaveNG() As String
            Get
                Return ResourceManager.GetString("M_SaveNG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property M_SaveOK() As String
            Get
                Return ResourceManager.GetString("M_SaveOK", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property M_SearchResultNoSelected() As String
            Get
                Return ResourceManager.GetString("M_SearchResultNoSelected", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property NameDesktop() As String
            Get
                Return ResourceManager.GetString("NameDesktop", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property NameLoacalFixedDrive() As String
            Get
                Return ResourceManager.GetString("NameLoacalFixedDrive", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property NameMyDocument() As String
            Get
                Return ResourceManager.GetString("NameMyDocument", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property pdfSpace() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("pdfSpace", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property Q_LnkSave() As String
            Get
                Return ResourceManager.GetString("Q_LnkSave", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SearchPlace() As String
            Get
                Return ResourceManager.GetString("SearchPlace", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
