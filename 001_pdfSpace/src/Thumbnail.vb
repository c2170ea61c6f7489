' Gets a thumbnail bitmap for a file through Windows Shell COM interfaces. GetThumbnailImage takes
' the desktop folder, parses the file's directory into an ID list and binds it as an IShellFolder.
' It then parses the bare file name against that folder and asks it for an IExtractImage. It
' requests a square size, extracts an HBITMAP and turns it into a System.Drawing.Image. When
' extraction gives no handle, the result is Nothing.
Imports System.IO
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Web.UI.Page

Public Class Thumbnail
    Inherits System.Web.UI.Page
    '大体の流れ:SHGetDesktopFolder → ParseDisplayName → BindToObject → ParseDisplayName → GetUIObjectOf
    Private MAX_PATH As Integer = 1024
    Public Class ShellInterop
        <DllImport("shell32.dll", EntryPoint:="SHGetDesktopFolder", CharSet:=CharSet.Auto)> _
        Public Shared Function SHGetDesktopFolder(<Out()> ByRef ppshf As IShellFolder) As Integer
        End Function
        <DllImport("gdi32.dll")> _
        Public Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
        End Function
    End Class
    '解説：http://support.microsoft.com/kb/262552/ja
    <ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("000214E6-0000-0000-C000-000000000046")> _
     Public Interface IShellFolder
        ''' <summary>
        ''' COM calls go by vtable slot, so these members must keep this order; moving or dropping
        ''' one breaks every call to the members after it.
        ''' </summary>
        Sub ParseDisplayName(ByVal hWnd As IntPtr, ByVal pbc As IntPtr, ByVal pszDisplayName As String, ByRef pchEaten As Integer, ByRef ppidl As IntPtr, ByRef pdwAttributes As Integer)
        Sub EnumObjects(ByVal hwndOwner As IntPtr, <MarshalAs(UnmanagedType.U4)> ByVal grfFlags As Integer, <Out()> ByRef ppenumIDList As IntPtr)
        '解説：http://support.microsoft.com/kb/262057/ja
        Sub BindToObject(ByVal pidl As IntPtr, ByVal pbcReserved As IntPtr, ByRef riid As Guid, ByRef ppvOut As IShellFolder)
        Sub BindToStorage(ByVal pidl As IntPtr, ByVal pbcReserved As IntPtr, ByRef riid As Guid, <Out()> ByVal ppvObj As IntPtr)
        <PreserveSig()> Function CompareIDs(ByVal lParam As IntPtr, ByVal pidl1 As IntPtr, ByVal pidl2 As IntPtr) As Integer
        Sub CreateViewObject(ByVal hwndOwner As IntPtr, ByRef riid As Guid, ByVal ppvOut As Object)
        Sub GetAttributesOf(ByVal cidl As Integer, ByVal apidl As IntPtr, <MarshalAs(UnmanagedType.U4)> ByRef rgfInOut As Integer)
        Sub GetUIObjectOf(ByVal hwndOwner As IntPtr, ByVal cidl As Integer, ByRef apidl As IntPtr, ByRef riid As Guid, <Out()> ByVal prgfInOut As Integer, <MarshalAs(UnmanagedType.IUnknown)> <Out()> ByRef ppvOut As Object)
        Sub GetDisplayNameOf(ByVal pidl As IntPtr, <MarshalAs(UnmanagedType.U4)> ByVal uFlags As Integer, ByRef lpName As STRRET_CSTR)
        Sub SetNameOf(ByVal hwndOwner As IntPtr, ByVal pidl As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpszName As String, <MarshalAs(UnmanagedType.U4)> ByVal uFlags As Integer, ByRef ppidlOut As IntPtr)
    End Interface
    '解説：http://msdn.microsoft.com/ja-jp/library/cc144137.aspx
    '※一部必要な引数が欠如していたので追記
    <ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("BB2E617C-0920-11d1-9A0B-00C04FC2D6C1")> _
   Public Interface IExtractImage
        ''' <summary>
        ''' With PreserveSig on a Sub, the shell's HRESULT is dropped rather than turned into an
        ''' exception, so a failed extraction shows only as the bitmap handle staying zero.
        ''' </summary>
        <PreserveSig> Sub GetLocation(ByVal pszPathBuffer As IntPtr, ByVal cch As Integer, ByRef pdwPriority As Integer, ByRef prgSize As SIZE, ByVal dwRecClrDepth As Integer, ByRef pdwFlags As Integer)
        <PreserveSig> Sub Extract(ByRef phBmpThumbnail As IntPtr)
    End Interface
    ''' <summary>
    ''' Bit flags meant to be combined with Or; for example ASPECT Or SCREEN is &amp;H4 Or &amp;H20
    ''' = &amp;H24.
    ''' </summary>
    Public Enum IEIFLAG
        ASYNC = &H1
        CACHE = &H2
        ASPECT = &H4
        OFFLINE = &H8
        GLEAM = &H10
        SCREEN = &H20
        ORIGSIZE = &H40
        NOSTAMP = &H80
        NOBORDER = &H100
        QUALITY = &H200
    End Enum
    <StructLayout(LayoutKind.Sequential)> Public Structure SIZE
        Public cx As Integer
        Public cy As Integer
    End Structure
    ''' <summary>
    ''' Explicit layout overlaps the three fields at offset 4, so only the one matching uType holds
    ''' meaningful data.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)> Public Structure STRRET_CSTR
        <FieldOffset(0)> Public uType As Integer
        <FieldOffset(4), MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> Public pOleStr As String
        <FieldOffset(4)> Public uOffset As Integer
        <FieldOffset(4), MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=520)> _
        Public strName() As Byte
    End Structure
    ''' <summary>
    ''' sizepic is used for both width and height, so 96 asks for a 96 by 96 box. Errors from the
    ''' shell calls before the Try are not caught here and reach the caller.
    ''' </summary>
    Public Function GetThumbnailImage(ByVal filePath As String, ByVal sizepic As Integer) As System.Drawing.Image
        Dim hImg As IntPtr
        Dim thumb As System.Drawing.Image = Nothing
        Dim desk As IShellFolder = Nothing
        Dim fileFolder As IShellFolder = Nothing
        Dim filePartitialPidl As IntPtr = IntPtr.Zero
        Dim pExtract As IExtractImage = Nothing
        Dim ppidl As IntPtr = IntPtr.Zero
        Dim pPtrToThumbCache As IntPtr = IntPtr.Zero
        Dim uFlags As IEIFLAG
        Dim thumbDirectory As String
        Dim thumbFileName As String
        Dim iidShellFolder As Guid
        Dim iidExtractImage As Guid
        Dim pSize As SIZE
        ' These IIDs are the same GUIDs as the ComImport attributes on IShellFolder and
        ' IExtractImage, so the shell returns objects those declarations fit.
        iidShellFolder = New Guid("000214E6-0000-0000-C000-000000000046")
        iidExtractImage = New Guid("BB2E617C-0920-11d1-9A0B-00C04FC2D6C1")
        ' The path is split so that the desktop parses only the directory and the bound folder
        ' parses only the file name, giving the child-relative ID list that GetUIObjectOf expects.
        thumbDirectory = System.IO.Path.GetDirectoryName(filePath)
        thumbFileName = System.IO.Path.GetFileName(filePath)

        ShellInterop.SHGetDesktopFolder(desk) 'デスクトップフォルダを取得する
        ' ParseDisplayName is not PreserveSig, so a path the shell cannot parse raises a
        ' COMException here.
        desk.ParseDisplayName(IntPtr.Zero, IntPtr.Zero, thumbDirectory, 0, ppidl, 0) 'デスクトッ プ上でのフルパスを取得する
        desk.BindToObject(ppidl, IntPtr.Zero, iidShellFolder, fileFolder)
        fileFolder.ParseDisplayName(IntPtr.Zero, IntPtr.Zero, thumbFileName, 0, filePartitialPidl, 0) 'ファイル名からフルパスを取得する

        '-------call IExtractImage
        fileFolder.GetUIObjectOf(IntPtr.Zero, 1, filePartitialPidl, iidExtractImage, 0, pExtract)
        pSize = New SIZE
        pSize.cx = sizepic
        pSize.cy = sizepic
        uFlags = IEIFLAG.ASPECT Or IEIFLAG.SCREEN
        hImg = New IntPtr(0)
        ' GetLocation is told MAX_PATH wide characters, two bytes each.
        pPtrToThumbCache = System.Runtime.InteropServices.Marshal.AllocHGlobal(MAX_PATH * 2)    'バッファ確保

        Try
            ' GetLocation has to run before Extract so the extractor knows the requested size, the
            ' flags and 32 as the colour depth; any exception in either call is swallowed, and
            ' hImg stays zero.
            pExtract.GetLocation(pPtrToThumbCache, MAX_PATH, 0, pSize, 32, uFlags)
            pExtract.Extract(hImg)
        Catch ex As Exception
        End Try
        ' A zero handle means no thumbnail was produced, and the function returns Nothing.
        If Not hImg.Equals(IntPtr.Zero) Then
            thumb = System.Drawing.Image.FromHbitmap(hImg)
            ' FromHbitmap copies the bitmap, so the extractor's handle is freed here.
            ShellInterop.DeleteObject(hImg)
        Else
            thumb = Nothing
        End If
        If Not pPtrToThumbCache = IntPtr.Zero Then 'バッファの解放
            System.Runtime.InteropServices.Marshal.FreeHGlobal(pPtrToThumbCache)
        End If
        If Not pPtrToThumbCache = IntPtr.Zero Then
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(ppidl)
        End If
        If Not pPtrToThumbCache = IntPtr.Zero Then
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(filePartitialPidl)
        End If
        GetThumbnailImage = thumb
    End Function
End Class
