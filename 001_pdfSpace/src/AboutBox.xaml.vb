Partial Public Class AboutBox

    Public Sub New()

        ' この呼び出しはデザイナで必要です。
        InitializeComponent()

        lblTitle.Content = pdfSpace.AppTitle
        ' Appends the running program's own assembly version, all four parts joined by dots, after
        ' the label's word for version.
        lblVersion.Content = "バージョン " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

End Class
