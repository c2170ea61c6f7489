' Sends the chosen PDF files to a printer and shows each file's print progress in a list. The
' constructor turns the passed file table into bound rows and fills the printer list. The Print
' button resets state and calls PrintPdf, which starts a reader process, runs one print process
' per copy and polls a print queue monitor. The monitor's event handler and PrintPdf share three
' job-ID dictionaries. A file only moves on once its job has been seen spooling and then seen in a
' later status, or once the reader exits.
Imports System.Collections.ObjectModel
Imports MelriraNet.Monitors
Imports System.IO

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Class pdfPrint

    ''' <summary>
    ''' Rows bound to listView as its ItemsSource; PrintPdf reads each row's count and writes its
    ''' status.
    ''' </summary>
    Public PdfLists As ObservableCollection(Of clsPrintData)
    'jobid , pdffile
    Private objJobDict As New Dictionary(Of Integer, String)
    Private pqm As PrintQueueMonitor = Nothing
    ''' <summary>
    ''' Job IDs seen spooling that no file has claimed yet, keyed to the job name.
    ''' </summary>
    Private dicSpooling As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Job IDs that reported a non-spooling status after being seen spooling or after being
    ''' claimed.
    ''' </summary>
    Private dicSpooled As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Job IDs claimed by the file now printing; these stay here so the handler still records their
    ''' later statuses.
    ''' </summary>
    Private dicPgWatch As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Poll interval in milliseconds for both wait loops in PrintPdf.
    ''' </summary>
    Private Const intWatiMiliTime As Integer = 1000

    ''' <summary>
    ''' Each key of dicPdf is a file path and becomes one row with a count of 1 and an empty status.
    ''' </summary>
    Sub New(ByVal dicPdf As Dictionary(Of String, clsFileData), ByVal RowHeight As Double)

        ' この呼び出しは、Visual Basic Designer で必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        PdfLists = New ObservableCollection(Of clsPrintData)
        Dim objFileData As clsFileData
        Dim objPrintData As clsPrintData
        For Each key As String In dicPdf.Keys
            objFileData = dicPdf(key)

            objPrintData = New clsPrintData
            objPrintData.Path = key
            objPrintData.Name = objFileData.strName
            objPrintData.Size = objFileData.strSize
            objPrintData.UpdateDate = objFileData.datUpdateDate.ToString(My.Resources.DateFormat)
            objPrintData.Cnt = 1
            objPrintData.PrintStatus = ""

            PdfLists.Add(objPrintData)
        Next

        ' WPF will not accept an ItemsSource while the Items collection still holds entries, so
        ' the collection is cleared first.
        listView.Items.Clear()
        listView.ItemsSource = PdfLists

        GetPrinterList()

        listView.ItemContainerStyleSelector = New StockListItemStyleSelector(Nothing, Nothing, RowHeight)

    End Sub

    ''' <summary>
    ''' Fills the printer box with the installed printers and selects the one a new PrintDocument
    ''' uses by default. If no name matches, nothing is selected.
    ''' </summary>
    Private Sub GetPrinterList()

        Dim pds = New System.Drawing.Printing.PrintDocument

        Try
            cmbPrinter.Items.Clear()

            For Each strPrinter As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                cmbPrinter.Items.Add(strPrinter)
            Next

            For Each strPrinter As String In cmbPrinter.Items
                If strPrinter = pds.PrinterSettings.PrinterName Then
                    cmbPrinter.SelectedIndex = cmbPrinter.Items.IndexOf(strPrinter)
                    Exit For
                End If
            Next

            pds.Dispose()

        Catch ex As Exception
            clsFunction.ErrLog(lblStatus, ex, "GetPrinterList")
        Finally
            pds = Nothing
        End Try

    End Sub

    Private Sub btnPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPrint.Click

        Try
            Cursor = Cursors.Wait
            btnPrint.IsEnabled = False
            btnCancel.IsEnabled = False

            ' Exit Sub still runs the Finally block, so the cursor and buttons are restored.
            If cmbPrinter.Text = "" Then
                clsFunction.SetMessage(lblStatus, "出力先のプリンターを入力してください。", Brushes.Blue)
                Exit Sub
            End If

            ' New dictionaries for each run stop job IDs left over from an earlier run from
            ' matching this run's files.
            dicSpooling = New Dictionary(Of Integer, String)
            dicSpooled = New Dictionary(Of Integer, String)
            dicPgWatch = New Dictionary(Of Integer, String)

            For Each objPrintData As clsPrintData In listView.Items
                objPrintData.PrintStatus = ""
            Next
            listView.Items.Refresh()

            PrintPdf()

        Catch ex As Exception
            clsFunction.ErrLog(lblStatus, ex, "btnPrint_Click")

        Finally
            Cursor = Cursors.Arrow
            btnPrint.IsEnabled = True
            btnCancel.IsEnabled = True

        End Try

    End Sub

    ''' <summary>
    ''' Because there is no monitor for an empty name, no job events arrive.
    ''' </summary>
    Private Sub StartMonitor(ByVal strPrinter As String)

        If strPrinter = "" Then Exit Sub

        pqm = New PrintQueueMonitor(GetPrintServer(strPrinter), strPrinter)
        AddHandler pqm.OnJobStatusChange, AddressOf pqm_OnJobStatusChange
    End Sub


    Private Sub StopMonitor()

        If (pqm IsNot Nothing) Then
            pqm.Stop()
        End If
        pqm = Nothing

    End Sub


    Private Sub pqm_OnJobStatusChange(ByVal Sender As Object, ByVal e As PrintJobChangeEventArgs)
        ' JobStatus is a set of flags, so the spooling bit is tested on its own. Each job ID is
        ' recorded only once while it spools.
        If (e.JobStatus And PrintJobStatus.Spooling) = PrintJobStatus.Spooling Then
            If dicSpooling.ContainsKey(e.JobID) = False Then
                dicSpooling.Add(e.JobID, e.JobName)
            End If
        ElseIf (dicSpooling.ContainsKey(e.JobID) = True) Or (dicPgWatch.ContainsKey(e.JobID) = True) Then
            ' A job reports several statuses after spooling (printing, printed, deleting).
            dicSpooled(e.JobID) = e.JobName
        End If

    End Sub

    ''' <summary>
    ''' For a network printer such as "\\srv01\Queue", Substring(2) gives "srv01\Queue" and the
    ''' first part becomes "\\srv01". A local printer name, or any exception, gives an empty string.
    ''' </summary>
    Private Function GetPrintServer(ByVal strPrinter As String) As String
        Dim strRet = ""
        Try
            strRet = ""
            If strPrinter.StartsWith("\\") Then
                Dim strServerQueue As String = strPrinter.Substring(2)
                Dim aryServerQueue = strServerQueue.Split(New Char() {"\"c})
                strRet = "\\" + aryServerQueue(0)

            End If

        Catch ex As Exception
            strRet = ""
        End Try
        Return strRet
    End Function


    Private Sub PrintPdf()

        Try
            Dim strAdobe As String
            Dim strPrinter As String
            strAdobe = clsFunction.GetAdobePath()

            strPrinter = cmbPrinter.Text
            StartMonitor(strPrinter)

            ' This reader process is started once and runs until printing ends. If it exits, every
            ' wait below is cut short. It is killed after the loop.
            Dim p As New System.Diagnostics.Process
            p.StartInfo.FileName = strAdobe
            p.StartInfo.Verb = "open"
            p.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Minimized
            p.Start()

            prgStatus.Maximum = PdfLists.Count
            prgStatus.Value = 0

            Dim bolHasData As Boolean
            bolHasData = False

            ' The progress bar advances once per row, whether or not the row is printed.
            For Each objPrintData As clsPrintData In listView.Items
                prgStatus.Value += 1
                clsFunction.DoEvents()
                ' A file with a count of 0 is skipped. bolHasData becomes True once any copy is
                ' sent, which picks the final message.
                If objPrintData.Cnt <> 0 Then

                    objPrintData.PrintStatus = "印刷準備中..."
                    listView.Items.Refresh()

                    clsFunction.SetMessage(lblStatus, "印刷中...[" + objPrintData.Path + "]", Brushes.Blue)

                    ' Each copy runs as a separate print process and waits for its own job, so
                    ' copies go through the queue one after another.
                    For i = 0 To objPrintData.Cnt - 1

                        bolHasData = True
                        Dim pp As System.Diagnostics.Process

                        pp = New System.Diagnostics.Process()

                        If p.HasExited = False Then
                            pp.StartInfo.FileName = strAdobe
                            pp.StartInfo.Verb = "open"
                            ' Double quotes are removed from the path and the printer name so they
                            ' cannot end the quoted arguments early.
                            pp.StartInfo.Arguments = " /n /t """ + objPrintData.Path.Replace("""", "") + """ """ + cmbPrinter.Text.Replace("""", "") + """"
                            pp.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Minimized
                            pp.StartInfo.CreateNoWindow = True
                            pp.Start()
                        End If

                        'Spooling status check
                        Dim intJobid As Integer
                        intJobid = -1

                        ' Polls once a second, with DoEvents keeping the window responsive, until
                        ' a spooling job is matched to this file.
                        While (True)
                            System.Threading.Thread.Sleep(intWatiMiliTime)
                            clsFunction.DoEvents()

                            ' Jumping to PRINTED skips this file's remaining copies and goes on to
                            ' the next file.
                            If p.HasExited = True OrElse pp.HasExited = True Then
                                objPrintData.PrintStatus = "印刷は中断されました"
                                listView.Items.Refresh()

                                GoTo PRINTED
                            End If

                            For Each intKey In dicSpooling.Keys
                                ' A job is matched by its name being the file-name end of the
                                ' path. For example, "C:\docs\a.pdf" matches a job named "a.pdf".
                                If objPrintData.Path.EndsWith("\" + dicSpooling(intKey)) Then
                                    'キーが存在する場合なし
                                    If dicPgWatch.ContainsKey(intKey) = True Then
                                        dicPgWatch.Remove(intKey)
                                    End If
                                    ' Moving the ID into dicPgWatch before it leaves dicSpooling
                                    ' keeps the handler recording statuses for the job.
                                    dicPgWatch.Add(intKey, dicSpooling(intKey))
                                    dicSpooling.Remove(intKey)
                                    intJobid = intKey
                                    ' Leaving the loop right after Remove is needed, because
                                    ' changing a dictionary during For Each breaks the
                                    ' enumeration.
                                    Exit For

                                End If
                            Next

                            If intJobid <> -1 Then
                                objPrintData.PrintStatus = "印刷処理中..."
                                listView.Items.Refresh()
                                Exit While
                            End If
                        End While

                        'Spooled status check
                        While (True)
                            clsFunction.DoEvents()
                            System.Threading.Thread.Sleep(intWatiMiliTime)
                            ' Closing the reader aborts this wait too, as it does the one above.
                            If p.HasExited = True Then
                                objPrintData.PrintStatus = "印刷は中断されました"
                                listView.Items.Refresh()

                                GoTo PRINTED
                            End If
                            If dicSpooled.ContainsKey(intJobid) = True Then
                                dicSpooled.Remove(intJobid)
                                If dicPgWatch.ContainsKey(intJobid) = True Then
                                    dicPgWatch.Remove(intJobid)
                                End If
                                objPrintData.PrintStatus = "印刷処理済"
                                listView.Items.Refresh()

                                Exit While

                            End If
                        End While

                    Next

                End If
' Both abort jumps land here, so the next row's processing starts.
PRINTED:
            Next

            If bolHasData Then
                clsFunction.SetMessage(lblStatus, "印刷処理を完了しました。", Brushes.Blue)
            Else
                clsFunction.SetMessage(lblStatus, "印刷対象がありませんでした。", Brushes.Blue)

            End If
            ' Killing the reader has its own Try so a failure there is logged with this routine's
            ' name.
            Try
                If p.HasExited = False Then
                    p.Kill()
                End If

            Catch ex As Exception
                clsFunction.ErrLog(lblStatus, ex, "PrintPdf")
            End Try
        Catch ex As Exception
            clsFunction.ErrLog(lblStatus, ex, "PrintPdf")
        Finally
            ' The monitor is stopped whether printing finished or failed.
            StopMonitor()

        End Try

    End Sub

    Private Sub GridViewColumnHeader_MouseDown(sender As System.Object, e As MouseButtonEventArgs)
        ' Marking the header's mouse-down as handled keeps the event from reaching parent
        ' handlers.
        e.Handled = True
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
