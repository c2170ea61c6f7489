' Dialog that passes its colour straight through to the embedded colorSelectControl.
Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' ColorSelectWindow.xaml の相互作用ロジック
''' </summary>
Partial Public Class ColorSelectWindow
    Inherits Window

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Public Property RgbColor() As Color
        Get
            Return Me.colorSelectControl.RgbColor
        End Get
        Set(ByVal value As Color)
            Me.colorSelectControl.RgbColor = value
        End Set
    End Property

    Private Sub OnOkButtonClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Setting DialogResult closes a window shown with ShowDialog and gives True to the caller.
        Me.DialogResult = True
    End Sub
End Class
