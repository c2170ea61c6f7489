Class Application

    ''' <summary>
    ''' 起動処理: スプラッシュ表示、メイン画面の表示、関連付けの反映
    ''' </summary>
    Private Sub Application_Startup(ByVal sender As Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup

        ' The splash stays up while the main window is built and is closed once it is shown.
        Dim objStart As frmStart = Nothing
        If My.Settings.ViewStartup Then
            objStart = New frmStart
            objStart.Show()
            objStart.Refresh()
        End If

        Dim objMain As New pdfSpace(e.Args)

        ' 拡張子の関連付け
        If My.Settings.ExtAssociation Then
            clsFunction.SetFileExtention(objMain)
        Else
            clsFunction.DeleteFileExtention(objMain)
        End If

        objMain.Show()

        If objStart IsNot Nothing Then
            objStart.Close()
        End If

    End Sub

End Class
