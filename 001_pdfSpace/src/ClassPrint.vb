' Supplies a row record for a file list and a per-row style builder for a WPF ListView.
' clsPrintData is a plain holder: every value is text except the integer Cnt, so any formatting of
' size or date happens before values are stored. StockListItemStyleSelector builds a new
' ListViewItem style for each container. The style alternates colours by the row's position, fixes
' the row height and can add a data-driven foreground, a context menu, a selection colour and a
' larger hover font. Its colours come from My.Settings when the selector is constructed, so saved
' setting changes reach only selectors created afterwards.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Getters and setters only copy the backing fields, with no checks or change notification.
''' </summary>
Public Class clsPrintData
    Private _path As String
    Private _name As String
    Private _size As String
    Private _updatedate As String
    Private _cnt As Integer
    Private _printstatus As String

    Property Path() As String
        Get
            Path = _path
        End Get
        Set(ByVal Value As String)
            _path = Value
        End Set
    End Property

    Property Name() As String
        Get
            Name = _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Property Size() As String
        Get
            Size = _size
        End Get
        Set(ByVal Value As String)
            _size = Value
        End Set
    End Property

    Property UpdateDate() As String
        Get
            UpdateDate = _updatedate
        End Get
        Set(ByVal Value As String)
            _updatedate = Value
        End Set
    End Property

    Property Cnt() As Integer
        Get
            Cnt = _cnt
        End Get
        Set(ByVal Value As Integer)
            _cnt = Value
        End Set
    End Property

    Property PrintStatus() As String
        Get
            PrintStatus = _printstatus
        End Get
        Set(ByVal Value As String)
            _printstatus = Value
        End Set
    End Property
End Class


''' <summary>
''' The context menu, converter and row height are given once to the constructor and shared by every
''' style this instance returns.
''' </summary>
Public Class StockListItemStyleSelector
    Inherits Controls.StyleSelector

    ''' <summary>
    ''' These initializers read My.Settings once per instance; the fields are public, so a caller
    ''' can replace a colour before rows are styled.
    ''' </summary>
    Public Back1 As Color = My.Settings.BackColor1
    Public Fore1 As Color = My.Settings.ForeColor
    Public Back2 As Color = My.Settings.BackColor2
    ''' <summary>
    ''' Fore2 reads the same ForeColor setting as Fore1, so alternate rows differ only in background
    ''' unless a caller reassigns one of these fields.
    ''' </summary>
    Public Fore2 As Color = My.Settings.ForeColor
    Public BackSelection As Color = My.Settings.BackSelectionColor
    Public ForeSelection As Color = My.Settings.ForeSelectionColor

    Dim mnuContext As ContextMenu
    Dim cnvListColor As System.Windows.Data.IValueConverter
    Dim dblRowHeight As Double

    Sub New(ByVal Context As ContextMenu, ByVal ListConverter As System.Windows.Data.IValueConverter, ByVal RowHeight As Double)
        MyBase.New()

        mnuContext = Context
        cnvListColor = ListConverter
        ' Two is added to the requested height, so a RowHeight of 20 gives rows 22 units tall.
        dblRowHeight = RowHeight + 2
    End Sub

    Public Overrides Function SelectStyle(ByVal item As Object, ByVal container As DependencyObject) As System.Windows.Style
        ' The container must belong to a ListView, because lstView is used without a Nothing check.
        Dim lstView As ListView = ItemsControl.ItemsControlFromItemContainer(container)
        ' The container's position decides the colours: index 0 gets Back1/Fore1, index 1 gets
        ' Back2/Fore2, index 2 gets Back1 again, and so on.
        Dim index As Integer = lstView.ItemContainerGenerator.IndexFromContainer(container)
        ' A new Style is built on every call, and the template resource is looked up only in the
        ' ListView's own Resources dictionary.
        Dim Style As Style = New Style(GetType(ListViewItem))

        'ListViewItemのスタイルテンプレートをカスタマイズしたものに置き換え
        Style.Setters.Add(New Setter(Control.TemplateProperty, lstView.Resources("ListViewItemWithoutAnyTrigger")))

        '行の高さ
        Style.Setters.Add(New Setter(FrameworkElement.HeightProperty, dblRowHeight))

        '枠線の設定
        Style.Setters.Add(New Setter(Control.BorderThicknessProperty, New Thickness(0.0)))

        '背景色
        Style.Setters.Add(New Setter(Control.BackgroundProperty, New SolidColorBrush(CType(IIf(index Mod 2 = 0, Back1, Back2), Color))))

        '前景色
        Style.Setters.Add(New Setter(Control.ForegroundProperty, New SolidColorBrush(CType(IIf(index Mod 2 = 0, Fore1, Fore2), Color))))

        If cnvListColor IsNot Nothing Then
            'データにより前景色を変化させる
            Dim bndListColor As New System.Windows.Data.Binding() With {.Converter = cnvListColor}
            ' The binding has no path, so the converter receives the whole row object as its
            ' value.
            Style.Setters.Add(New Setter(Control.ForegroundProperty, bndListColor))
        End If

        'コンテキストメニュー
        If mnuContext IsNot Nothing Then
            Style.Setters.Add(New Setter(FrameworkElement.ContextMenuProperty, mnuContext))
        End If

        '選択された時
        Dim tg1 As New Trigger() With {.Property = ListBoxItem.IsSelectedProperty, .Value = True}
        ' This trigger's colours replace the alternating colours while the row is selected.
        tg1.Setters.Add(New Setter(Control.BackgroundProperty, New SolidColorBrush(BackSelection)))
        tg1.Setters.Add(New Setter(Control.ForegroundProperty, New SolidColorBrush(ForeSelection)))
        Style.Triggers.Add(tg1)

        'マウスが乗った時
        Dim tg2 As New Trigger() With {.Property = UIElement.IsMouseOverProperty, .Value = True}
        Dim fcnv As New FontSizeConverter
        ' The converter turns the text "13" into the number 13.0, which the hover trigger uses as
        ' the font size.
        tg2.Setters.Add(New Setter(Control.FontSizeProperty, CDbl(fcnv.ConvertFromString("13"))))
        Style.Triggers.Add(tg2)

        Return Style
    End Function

End Class
