' Edits the application's user settings in a WPF window. The constructor copies the stored
' executable path, five colours and two flags into the text box, brushes and check boxes. The five
' colour buttons share one handler that opens ColorSelectWindow with the matching brush's colour
' and writes a new colour back only after a confirmed dialog. Save copies the controls back to
' My.Settings, persists them and closes. Cancel closes without copying, so colour edits held only
' in the brushes are dropped. Each handler catches its own exceptions and reports them in a
' message box titled with the window title.
Imports Microsoft.Win32
Imports System.Windows.Controls

Partial Public Class pdfSpaceSetting

    Public Sub New()

        ' この呼び出しはデザイナで必要です。
        Me.InitializeComponent()

        ' InitializeComponent() の呼び出しの後で初期化を追加します。
        Try

            ' Each brush holds the colour being edited until Save writes it back.
            txtAdobePath.Text = My.Settings.AdobePath

            brush1.Color = My.Settings.BackColor1
            brush2.Color = My.Settings.BackColor2
            brush3.Color = My.Settings.ForeColor
            brush4.Color = My.Settings.BackSelectionColor
            brush5.Color = My.Settings.ForeSelectionColor

            chkExtAssociation.IsChecked = My.Settings.ExtAssociation
            chkStartUp.IsChecked = My.Settings.ViewStartup
        Catch ex As Exception
            MsgBox("システムエラー:New(" & ex.Message & ")", MsgBoxStyle.Critical, Me.Title)
        End Try

    End Sub

    Private Sub btnColor_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnColor1.Click, btnColor2.Click, btnColor3.Click, btnColor4.Click, btnColor5.Click
        Try
            ' The handler is attached only to the five colour buttons, so sender is always one of
            ' them.
            Dim btn As Button = sender
            Dim bName As String = btn.Name

            Dim wndClr As New ColorSelectWindow With {.Owner = Me}
            ' The button is identified by comparing its Name against each colour button's Name.
            Select Case bName
                Case btnColor1.Name
                    wndClr.RgbColor = brush1.Color
                Case btnColor2.Name
                    wndClr.RgbColor = brush2.Color
                Case btnColor3.Name
                    wndClr.RgbColor = brush3.Color
                Case btnColor4.Name
                    wndClr.RgbColor = brush4.Color
                Case btnColor5.Name
                    wndClr.RgbColor = brush5.Color
            End Select

            wndClr.WindowStartupLocation = Windows.WindowStartupLocation.Manual
            ' The picker is placed right of and above this window: with Left 100 and Width 400 its
            ' Left is 400, and with Top 300 and Height 200 its Top is 200.
            wndClr.Left = Me.Left + Me.Width * 3 / 4
            wndClr.Top = Me.Top - Me.Height * 1 / 2
            ' ShowDialog returns a nullable Boolean, and a Nothing result leaves the If condition
            ' false, so only a True result changes the brush.
            If wndClr.ShowDialog <> False Then
                Select Case bName
                    Case btnColor1.Name
                        brush1.Color = wndClr.RgbColor
                    Case btnColor2.Name
                        brush2.Color = wndClr.RgbColor
                    Case btnColor3.Name
                        brush3.Color = wndClr.RgbColor
                    Case btnColor4.Name
                        brush4.Color = wndClr.RgbColor
                    Case btnColor5.Name
                        brush5.Color = wndClr.RgbColor
                End Select

            End If
        Catch ex As Exception
            MsgBox("システムエラー:btnColor_Click(" & ex.Message & ")", MsgBoxStyle.Critical, Me.Title)
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Try
            ' No settings are touched here.
            Me.Close()
        Catch ex As Exception
            MsgBox("システムエラー:btnCancel_Click(" & ex.Message & ")", MsgBoxStyle.Critical, Me.Title)
        End Try
    End Sub

    Private Sub btnSave_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSave.Click
        Try

            'データを保存
            My.Settings.AdobePath = txtAdobePath.Text

            My.Settings.BackColor1 = brush1.Color
            My.Settings.BackColor2 = brush2.Color
            My.Settings.ForeColor = brush3.Color
            My.Settings.BackSelectionColor = brush4.Color
            My.Settings.ForeSelectionColor = brush5.Color

            My.Settings.ExtAssociation = chkExtAssociation.IsChecked
            My.Settings.ViewStartup = chkStartUp.IsChecked

            ' Until Save runs, the assignments above exist only in memory for this session.
            My.Settings.Save()

            'ウィンドウ閉じる
            Me.Close()


        Catch ex As Exception
            MsgBox("システムエラー:btnSave_Click(" & ex.Message & ")", MsgBoxStyle.Critical, Me.Title)
        End Try
    End Sub


    Private Sub btnAcrobat_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAcrobat.Click
        Try
            Dim openFd As New OpenFileDialog
            openFd.FileName = ""
            openFd.DefaultExt = "*.exe"
            openFd.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            openFd.Filter = "Adobeアプリケーション|*.exe"
            ' ShowDialog returns a nullable Boolean, so the text box changes only when the user
            ' confirms a file.
            If openFd.ShowDialog = True Then
                txtAdobePath.Text = openFd.FileName
            End If
        Catch ex As Exception
            MsgBox("システムエラー:btnAcrobat_Click(" & ex.Message & ")", MsgBoxStyle.Critical, Me.Title)
        End Try
    End Sub
End Class
