' Static helpers that drive the pdfSpace main window: loading and saving a .pdflnk list through
' clsXmlPdfData, keeping the window's dicPdfList and tblListData in step, switching commands on
' and off, launching the Acrobat viewer and registering the .pdflnk file association. A list's
' entries are keyed by full PDF path, in both the dictionary and the table's Key column, and later
' lookups read that Key column. The bolEdit flag is set by PdfAdd, cleared by OpenLnkFile and
' SavePdfLink, and read by QlnkSave to decide whether to ask before discarding. OpenLnkFile resets
' state first and fills it after, then SetPrintEnable sets the buttons to match the loaded row
' count. Errors are caught in each public routine and reported through ErrLog on the status bar.
Imports System.Windows.Controls.Primitives

Public Class clsFunction

    ''' <summary>
    ''' Shows the error in red on the status bar and writes it to the application log; it is called
    ''' from every catch block in this class.
    ''' </summary>
    Public Shared Sub ErrLog(ByVal Status As StatusBarItem, ByVal ex As Exception, ByVal strInfo As String)
        Try
            If Not Status Is Nothing Then
                Dim Msg As String = strInfo & "[" & ex.Message & "]"
                ' Line breaks in the message become spaces so the status bar shows one line, e.g.
                ' strInfo "PdfAdd" with message "Access denied." & vbCrLf gives "PdfAdd[Access
                ' denied.  ]".
                Msg = Msg.Replace(vbCr, " ")
                Msg = Msg.Replace(vbLf, " ")
                Status.Content = Msg
                Dim brush As New Windows.Media.SolidColorBrush
                brush.Color = Windows.Media.Colors.Red
                Status.Foreground = brush
            End If
            ' Logging happens even when Status is Nothing, and any failure here is swallowed so
            ' reporting an error never throws into the caller's catch block.
            My.Log.WriteException(ex, TraceEventType.Critical, strInfo)
        Catch ex1 As Exception
            '何もしない
        End Try
    End Sub

    ''' <summary>
    ''' Shows an informational message in the given colour; a Nothing Status raises inside the Try
    ''' and the message is dropped.
    ''' </summary>
    Public Shared Sub SetMessage(ByVal Status As StatusBarItem, _
                                 ByVal strMessage As String, _
                                 ByVal MsgBrush As System.Windows.Media.Brush)
        Try
            Status.Content = strMessage
            Status.Foreground = MsgBrush
        Catch ex1 As Exception
            '何もしない
        End Try
    End Sub

    ''' <summary>
    ''' Opens a .pdflnk list into the window, or starts a new empty list when strPath is empty.
    ''' </summary>
    Public Shared Sub OpenLnkFile(ByVal AppForm As pdfSpace, ByVal strPath As String)
        Dim bolResult As Boolean
        Dim dicPdf As Dictionary(Of String, clsFileData)
        Dim xmlPdf As clsXmlPdfData
        Dim strErrInfo As String

        Try
            '変数初期化
            AppForm.dicPdfList = New Dictionary(Of String, clsFileData)
            ' State is cleared before loading, so a failed load leaves an empty list, no current
            ' path, bolEdit False and the Save, Save As, Search and Add menus disabled.
            AppForm.tblListData.Rows.Clear()
            AppForm.strlnkPath = ""
            AppForm.bolEdit = False
            '画面モード
            AppForm.mnuSearch.IsEnabled = False
            AppForm.mnuAdd.IsEnabled = False
            AppForm.mnuSave.IsEnabled = False
            AppForm.mnuSaveAs.IsEnabled = False

            ' An empty path skips loading entirely; the dictionary stays empty and the title below
            ' becomes the new-list title.
            If strPath.Length > 0 Then

                '独自拡張子を読み込む
                xmlPdf = New clsXmlPdfData
                dicPdf = New Dictionary(Of String, clsFileData)
                strErrInfo = ""
                ' LoadFilesInfo fills dicPdf and, on failure, strErrInfo; after a successful load
                ' CheckPdfFile refreshes each entry's status against the disk before
                ' PdfAddListView copies the entries into the table and dicPdfList.
                bolResult = xmlPdf.LoadFilesInfo(strPath, dicPdf, strErrInfo)
                xmlPdf = Nothing
                If bolResult = False Then
                    SetMessage(AppForm.lblStatus, strErrInfo, Windows.Media.Brushes.Red)
                    Exit Sub
                End If
                'ファイルの状態を確認
                CheckPdfFile(dicPdf)
                '一覧へ追加
                PdfAddListView(AppForm, dicPdf)

            End If

            AppForm.strlnkPath = strPath
            ' These menus come back on only after a successful load or for a new list; the
            ' SetPrintEnable call with False that follows also enables the toolbar buttons and
            ' sets delete, print, view and move by the loaded row count.
            AppForm.mnuSearch.IsEnabled = True
            AppForm.mnuAdd.IsEnabled = True
            AppForm.mnuSave.IsEnabled = True
            AppForm.mnuSaveAs.IsEnabled = True

            '印刷可能
            SetPrintEnable(AppForm, False)

            If strPath = "" Then
                AppForm.Title = "PdfSpace - (新規作成)"
            Else
                ' The count comes from dicPdfList after loading and is grouped by "#,##0", e.g. a
                ' list of 1234 PDFs reads "(1,234個のPDFファイル)".
                AppForm.Title = "PdfSpace - " & System.IO.Path.GetFileNameWithoutExtension(strPath) _
                    & "(" & AppForm.dicPdfList.Count.ToString("#,##0") & "個のPDFファイル)"
            End If

        Catch ex As Exception
            ErrLog(AppForm.lblStatus, ex, "OpenlnkFile")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the caller may go on and drop the current list: there were no unsaved
    ''' edits, the user chose No, or the save succeeded.
    ''' </summary>
    Public Shared Function QlnkSave(ByVal AppForm As pdfSpace) As Boolean
        QlnkSave = True
        Try
            '変更があればQ
            If AppForm.bolEdit = True Then

                ' Cancel or closing the box lands in Case Else and returns False.
                Select Case MsgBox(My.Resources.Q_LnkSave, _
                                   MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel, _
                                   AppForm.Title)

                    Case Is = MsgBoxResult.Yes
                        ' The Save command, so the memos typed in the rows are saved too.
                        AppForm.Save()
                        ' A successful save clears bolEdit, so a failed or cancelled save returns
                        ' False and the caller stops.
                        Return Not AppForm.bolEdit
                    Case Is = MsgBoxResult.No
                        '処理なし
                        Return True
                    Case Else
                        Return False
                End Select
            End If
        Catch ex As Exception
            ErrLog(AppForm.lblStatus, ex, "QlnkSave")
            Return False
        End Try

    End Function

    Public Shared Function PdfAdd(ByVal AppForm As pdfSpace, _
                                  ByVal strPdfPath As String) As Boolean
        PdfAdd = False
        Try
            If System.IO.File.Exists(strPdfPath) = False Then
                SetMessage(AppForm.lblStatus, _
                           String.Format(My.Resources.M_PdfNotExist, strPdfPath), _
                           System.Windows.Media.Brushes.Red)
                Return False
            End If

            'リストに既にある場合
            If AppForm.dicPdfList.ContainsKey(strPdfPath) Then
                ' The check uses the path string as given; the dictionary was built without a
                ' comparer, so it matches keys case-sensitively.
                SetMessage(AppForm.lblStatus, _
                           String.Format(My.Resources.M_PdfInRow, strPdfPath), _
                           System.Windows.Media.Brushes.Blue)
                Return False
            End If


            ' The new entry takes its size and last write time from the file now, starts unchecked
            ' with Normal status and an empty memo.
            Dim fl As New System.IO.FileInfo(strPdfPath)
            Dim dicTmp As Dictionary(Of String, clsFileData)

            dicTmp = New Dictionary(Of String, clsFileData)

            Dim clsW As New clsFileData
            clsW.bolCheck = False
            clsW.strParentFolder = System.IO.Directory.GetParent(strPdfPath).ToString
            clsW.strName = System.IO.Path.GetFileName(strPdfPath)
            ' GetFileSize turns the byte length into display text, e.g. 5,000 bytes gives "5 KB".
            clsW.strSize = GetFileSize(fl.Length)
            clsW.datUpdateDate = System.IO.File.GetLastWriteTime(strPdfPath)
            clsW.strStatus = ""
            clsW.intStatus = clsFileData.Status.Normal
            clsW.strMemo = ""
            dicTmp.Add(strPdfPath, clsW)

            PdfAdd = PdfAddListView(AppForm, dicTmp)
            ' Only an addition that reached the list marks the list as edited; a missing or
            ' already listed file leaves bolEdit untouched.
            If PdfAdd Then AppForm.bolEdit = True

        Catch ex As Exception
            ErrLog(AppForm.lblStatus, ex, "PdfAdd")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a path for a random file name in strFolderPath that does not yet exist, retrying
    ''' until one is free; the file itself is not created, e.g. "C:\Work" gives something like
    ''' "C:\Work\k3f9x2ab.q1z".
    ''' </summary>
    Public Shared Function GetTempPathName(ByVal strFolderPath As String) _
                            As String
        GetTempPathName = ""
        Do
            GetTempPathName = strFolderPath & "\" & System.IO.Path.GetRandomFileName
            If System.IO.File.Exists(GetTempPathName) = False Then Exit Do
        Loop
    End Function

    Public Shared Function GetPdfImage(ByVal strPdfPath As String, _
                                       ByVal bytListMode As pdfSpace.numListMode, _
                                       ByVal strWorkPath As String) _
                            As Windows.Media.Imaging.BitmapImage
        ' Stays Nothing for every list mode but Thumbnail, and also when making the thumbnail
        ' fails, because that catch is empty; the row then has no picture until PdfThumbnailView
        ' fills it.
        GetPdfImage = Nothing

        'サムネイルの場合
        If bytListMode = pdfSpace.numListMode.Thumbnail Then
            Try
                Dim th As New Thumbnail
                Dim img As System.Drawing.Image
                img = th.GetThumbnailImage(strPdfPath, pdfSpace.intThumbnailSize)
                Dim strBitMap As String
                strBitMap = GetTempPathName(strWorkPath)
                ' The thumbnail is written as a JPEG to a fresh temporary name in the work folder
                ' and the BitmapImage is loaded from that file, so every call adds one more file
                ' there.
                img.Save(strBitMap, System.Drawing.Imaging.ImageFormat.Jpeg)
                img.Dispose()
                GetPdfImage = New Windows.Media.Imaging.BitmapImage(New Uri(strBitMap))
            Catch ex As Exception
            End Try
        End If
    End Function

    ''' <summary>
    ''' Copies every entry of dicWork into a new table row and into dicPdfList under the same key,
    ''' returning False if any step throws.
    ''' </summary>
    Public Shared Function PdfAddListView(ByVal AppForm As pdfSpace, _
                               ByVal dicWork As Dictionary(Of String, clsFileData)) _
                            As Boolean
        Try
            Dim clsWork As clsFileData
            Dim rowNew As DataRow
            For Each strKey As String In dicWork.Keys
                clsWork = dicWork.Item(strKey)

                ' Each row's Key column holds the dictionary key, the full PDF path, which
                ' GetCheckedListItems' callers read back to find the file.
                rowNew = AppForm.tblListData.NewRow()
                rowNew.Item("Key") = strKey
                rowNew.Item("Check") = clsWork.bolCheck
                rowNew.Item("Image") = GetPdfImage(strKey, AppForm.bytListMode, AppForm.strWorkPath)
                rowNew.Item("ParentFolder") = clsWork.strParentFolder
                rowNew.Item("Name") = clsWork.strName
                rowNew.Item("Size") = clsWork.strSize
                ' A Nothing date, which CheckPdfFile sets for missing files, shows as an empty
                ' string.
                rowNew.Item("UpdateDate") = GetDateString(clsWork.datUpdateDate)
                rowNew.Item("Status") = clsWork.strStatus
                rowNew.Item("StatusValue") = clsWork.intStatus
                rowNew.Item("Memo") = clsWork.strMemo
                AppForm.tblListData.Rows.Add(rowNew)
                ' Callers make sure the key is new here: PdfAdd checks ContainsKey first and
                ' OpenLnkFile passes entries into a freshly created dicPdfList.
                AppForm.dicPdfList.Add(strKey, clsWork)
                rowNew = Nothing

            Next
            Return True
        Catch ex As Exception
            ErrLog(AppForm.lblStatus, ex, "PdfAddListView")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Fills in pictures for rows that have none, so switching to thumbnail mode does not
    ''' regenerate existing ones.
    ''' </summary>
    Public Shared Function PdfThumbnailView(ByVal AppForm As pdfSpace) As Boolean
        Try

            Dim dr As DataRow
            Dim strFolder As String
            Dim strName As String
            Dim strPath As String

            For Each dr In AppForm.tblListData.Rows

                strFolder = dr.Item("ParentFolder")
                strName = dr.Item("Name")
                ' The path is rebuilt from the shown folder and name, e.g. "C:\Docs" and "a.pdf"
                ' give "C:\Docs\a.pdf".
                strPath = strFolder & "\" & strName

                If dr.Item("Image") Is DBNull.Value Then
                    dr.Item("Image") = GetPdfImage(strPath, AppForm.bytListMode, AppForm.strWorkPath)
                End If

            Next
            Return True
        Catch ex As Exception
            ErrLog(AppForm.lblStatus, ex, "PdfThumbnailView")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets menu and toolbar enabling in three groups: list editing commands by bolInit, item
    ''' commands by whether rows exist, and move commands by whether at least two rows exist.
    ''' </summary>
    Public Shared Sub SetPrintEnable(ByVal AppForm As pdfSpace, _
                                     ByVal bolInit As Boolean)
        Try
            ' Disabled toolbar buttons are dimmed to this opacity; enabled ones go back to 1.
            Dim dblOpacity As Double = 0.2
            '印刷以外(初期化)
            If bolInit Then
                '保存関連
                AppForm.mnuSave.IsEnabled = False
                AppForm.mnuSaveAs.IsEnabled = False
                AppForm.mnuSearch.IsEnabled = False
                AppForm.mnuAdd.IsEnabled = False
                AppForm.tolSave.IsEnabled = False
                AppForm.tolSearch.IsEnabled = False
                AppForm.tolAdd.IsEnabled = False
                AppForm.tolSave.Opacity = dblOpacity
                AppForm.tolSearch.Opacity = dblOpacity
                AppForm.tolAdd.Opacity = dblOpacity
            Else
                '保存関連
                AppForm.mnuSave.IsEnabled = True
                AppForm.mnuSaveAs.IsEnabled = True
                AppForm.mnuSearch.IsEnabled = True
                AppForm.mnuAdd.IsEnabled = True
                AppForm.tolSave.IsEnabled = True
                AppForm.tolSearch.IsEnabled = True
                AppForm.tolAdd.IsEnabled = True
                AppForm.tolSave.Opacity = 1
                AppForm.tolSearch.Opacity = 1
                AppForm.tolAdd.Opacity = 1
            End If


            '印刷関連

            '印刷不可
            If bolInit OrElse AppForm.tblListData.Rows.Count = 0 Then
                ' Delete, print and view act on rows, so they are off during initialization and
                ' whenever the table is empty.
                AppForm.mnuDelete.IsEnabled = False
                AppForm.mnuPrint.IsEnabled = False
                AppForm.mnuView.IsEnabled = False
                AppForm.tolDelete.IsEnabled = False
                AppForm.tolPrinter.IsEnabled = False
                AppForm.tolAdobe.IsEnabled = False
                AppForm.tolAdobe.Opacity = dblOpacity
                AppForm.tolDelete.Opacity = dblOpacity
                AppForm.tolPrinter.Opacity = dblOpacity
                AppForm.tolAdobe.Opacity = dblOpacity
            Else
                '印刷関連
                AppForm.mnuDelete.IsEnabled = True
                AppForm.mnuPrint.IsEnabled = True
                AppForm.mnuView.IsEnabled = True
                AppForm.tolDelete.IsEnabled = True
                AppForm.tolPrinter.IsEnabled = True
                AppForm.tolAdobe.IsEnabled = True
                AppForm.tolAdobe.Opacity = 1
                AppForm.tolDelete.Opacity = 1
                AppForm.tolPrinter.Opacity = 1
                AppForm.tolAdobe.Opacity = 1
            End If

            '移動関連
            If AppForm.tblListData.Rows.Count > 1 Then
                ' Moving needs something to swap with, so a single row, like an empty table,
                ' leaves up and down disabled.
                AppForm.mnuUp.IsEnabled = True
                AppForm.mnuDown.IsEnabled = True
                AppForm.tolUp.IsEnabled = True
                AppForm.tolDown.IsEnabled = True
                AppForm.tolUp.Opacity = 1
                AppForm.tolDown.Opacity = 1
            Else
                AppForm.mnuUp.IsEnabled = False
                AppForm.mnuDown.IsEnabled = False
                AppForm.tolUp.IsEnabled = False
                AppForm.tolDown.IsEnabled = False
                AppForm.tolUp.Opacity = dblOpacity
                AppForm.tolDown.Opacity = dblOpacity
            End If
        Catch ex As Exception
            ErrLog(AppForm.lblStatus, ex, "SetPrintEnable")
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a .pdflnk file name and saves the list there; cancelling the dialog saves nothing.
    ''' </summary>
    Public Shared Sub SavePdfLinkAs(ByVal AppForm As pdfSpace)
        Try
            Dim dlgF As New Microsoft.Win32.SaveFileDialog()
            dlgF.FileName = ""
            dlgF.DefaultExt = "*.pdflnk"
            dlgF.Filter = "PDFリンク|*.pdflnk"
            ' ShowDialog returns a nullable Boolean, and only OK compares equal to True.
            If dlgF.ShowDialog() = True Then
                SavePdfLink(AppForm, dlgF.FileName)
            End If
        Catch ex As Exception
            ErrLog(AppForm.lblStatus, ex, "SavePdfLinkAs")
        End Try
    End Sub

    ''' <summary>
    ''' Writes dicPdfList to strLinkPath and reports the result on the status bar.
    ''' </summary>
    Public Shared Sub SavePdfLink(ByVal AppForm As pdfSpace, ByVal strLinkPath As String)
        Dim xmlPdf As New clsXmlPdfData
        Try
            Dim strErrInfo As String
            Try
                strErrInfo = ""
                ' The saved data comes from dicPdfList, not from the table rows; on failure
                ' strErrInfo is shown in the red message and bolEdit stays as it was.
                If xmlPdf.SaveFilesInfo(strLinkPath, AppForm.dicPdfList, strErrInfo) = False Then
                    SetMessage(AppForm.lblStatus, _
                             String.Format(My.Resources.M_SaveNG, strErrInfo), _
                             System.Windows.Media.Brushes.Red)
                Else
                    SetMessage(AppForm.lblStatus, _
                             String.Format(My.Resources.M_SaveOK, strLinkPath), _
                             System.Windows.Media.Brushes.Blue)
                    ' Clearing bolEdit is what QlnkSave reads after calling Save to learn that the
                    ' save succeeded.
                    AppForm.bolEdit = False
                    AppForm.Title = "PdfSpace - " & System.IO.Path.GetFileNameWithoutExtension(strLinkPath) _
                        & "(" & AppForm.dicPdfList.Count.ToString("#,##0") & "個のPDFファイル)"
                End If
            Catch ex As Exception
                ErrLog(AppForm.lblStatus, ex, "SavePdfLink")
            End Try
        Finally
            xmlPdf = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes each loaded entry from the disk: size, last write time and status.
    ''' </summary>
    Private Shared Sub CheckPdfFile(ByVal dicPdf As Dictionary(Of String, clsFileData))
        Dim clsF As clsFileData
        For Each strKey As String In dicPdf.Keys
            clsF = dicPdf.Item(strKey)

            'ファイルが存在する場合
            If System.IO.File.Exists(strKey) Then
                Dim fl As New System.IO.FileInfo(strKey)
                Dim datUpdate As Date
                clsF.strSize = GetFileSize(fl.Length)
                datUpdate = System.IO.File.GetLastWriteTime(strKey)
                ' Any difference from the stored time, earlier or later, marks the entry Updated
                ' and stores the new time.
                If datUpdate <> clsF.datUpdateDate Then
                    clsF.datUpdateDate = datUpdate
                    clsF.intStatus = clsFileData.Status.Updated
                    clsF.strStatus = "更新あり"
                Else
                    ' An unchanged file goes back to Normal, but its status text is left as it was
                    ' loaded.
                    clsF.intStatus = clsFileData.Status.Normal
                End If
            Else
                clsF.strSize = ""
                ' The Nothing date makes GetDateString show an empty cell for a missing file.
                clsF.datUpdateDate = Nothing
                clsF.intStatus = clsFileData.Status.Deleted
                clsF.strStatus = "ファイルなし"
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds every checked search result row to the list by its Key path.
    ''' </summary>
    Public Shared Sub AddToListSearcResult(ByVal AppForm As pdfSpace, _
                                           ByVal aryCheckedItems As ArrayList)
        Try
            ' The status is cleared first; PdfAdd then writes a message for each path it refuses,
            ' so the last refusal is what stays shown.
            SetMessage(AppForm.lblStatus, "", System.Windows.Media.Brushes.Blue)

            Dim drv As DataRowView
            Dim strPdfPath As String


            For Each drv In aryCheckedItems
                strPdfPath = drv.Row.Item("Key")
                'Listに追加
                PdfAdd(AppForm, strPdfPath)
            Next


            ' Re-enables commands for the new row count, e.g. the first two additions turn on
            ' delete, print, view and then up and down.
            SetPrintEnable(AppForm, False)

        Catch ex As Exception
            ErrLog(AppForm.lblStatus, ex, "btnSearchAdd_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Collects the checked rows of a ListView bound to DataRowViews; when bolDeletedAllow is
    ''' False, checked rows whose file is marked Deleted are unchecked in the table and left out.
    ''' </summary>
    Public Shared Function GetCheckedListItems(ByVal lstView As Windows.Controls.ListView, _
                                                ByVal bolDeletedAllow As Boolean) As ArrayList
        GetCheckedListItems = New ArrayList
        Dim rv1 As DataRowView
        For Each rv1 In lstView.Items
            Dim row As DataRow = rv1.Row
            If row.Item("Check") = True Then
                If bolDeletedAllow = False AndAlso row.Item("StatusValue") = clsFileData.Status.Deleted Then
                    'チェックをはずす
                    row.Item("Check") = False
                Else
                    GetCheckedListItems.Add(rv1)
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Opens every checked PDF that still exists in the viewer, or shows a notice when none is
    ''' checked.
    ''' </summary>
    Public Shared Sub OpenPdfFromFileList(ByVal AppForm As pdfSpace)
        Try
            Dim aryPdfPath As ArrayList
            SetMessage(AppForm.lblStatus, "", System.Windows.Media.Brushes.Blue)

            aryPdfPath = GetCheckedListItems(AppForm.lstFile, False)
            ' Rows dropped for being Deleted count as unchecked, so a selection of only missing
            ' files shows the no-selection message.
            If aryPdfPath.Count = 0 Then
                SetMessage(AppForm.lblStatus, My.Resources.M_ListNoSelected, System.Windows.Media.Brushes.Blue)
                Exit Sub
            End If

            Dim col1 As New ArrayList
            Dim rv1 As DataRowView
            Dim strPdfPath As String
            For Each rv1 In aryPdfPath
                strPdfPath = rv1.Row.Item("Key")
                col1.Add(strPdfPath)
            Next
            OpenPdf(AppForm, col1)

        Catch ex As Exception
            ErrLog(AppForm.lblStatus, ex, "OpenPdfFile")
        End Try
    End Sub
    Public Shared Function GetAdobePath() As String
        ' The path set in the settings dialog comes first; the registry is read only when it is empty.
        If My.Settings.AdobePath <> "" Then Return My.Settings.AdobePath
        Dim Key As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\Acrobat.exe"
        Dim AcrobatKey As Microsoft.Win32.RegistryKey = _
        Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Key)

        ' When the Acrobat entry is missing, the App Paths entry for AcroRd32.exe is tried next.
        If AcrobatKey Is Nothing Then
            Key = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\AcroRd32.exe"
            AcrobatKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Key)
        End If

        Try
            ' The viewer path is the key's default value; when neither key exists AcrobatKey is
            ' Nothing, the call raises NullReferenceException, and the caller gets an
            ' ApplicationException with the not-installed message instead.
            GetAdobePath = CType(AcrobatKey.GetValue(""), String)
        Catch ex As NullReferenceException
            Throw New ApplicationException(My.Resources.M_AcrobatNotInstalled)
        Finally
            If AcrobatKey IsNot Nothing Then AcrobatKey.Close()
        End Try
    End Function
    ''' <summary>
    ''' Starts the viewer once on its own and then once per path, advancing the progress bar by one
    ''' per file.
    ''' </summary>
    Public Shared Sub OpenPdf(ByVal AppForm As pdfSpace, ByVal aryPdfPath As ArrayList)

        Try
            Dim strAdobe As String = GetAdobePath()
            Dim proA As New System.Diagnostics.Process

            proA.StartInfo.FileName = strAdobe
            proA.StartInfo.Verb = "open"
            proA.StartInfo.WindowStyle = ProcessWindowStyle.Normal

            ' An exception from GetAdobePath or from starting the process ends the whole loop in
            ' the catch below, so no file is opened.
            proA.Start()

            AppForm.prgStatus.Maximum = aryPdfPath.Count
            AppForm.prgStatus.Value = 0

            For Each strPdfPath As String In aryPdfPath
                AppForm.prgStatus.Value += 1
                ' Letting the dispatcher run here makes the progress bar repaint between launches,
                ' e.g. with three files it shows 1/3, 2/3 and 3/3.
                clsFunction.DoEvents()

                Dim proX As New System.Diagnostics.Process

                proX.StartInfo.FileName = strAdobe
                proX.StartInfo.Verb = "open"
                ' The path is quoted so a path with spaces reaches the viewer as one argument.
                proX.StartInfo.Arguments = """" & strPdfPath & """"
                proX.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                proX.StartInfo.CreateNoWindow = True

                proX.Start()

            Next

        Catch ex As Exception
            ErrLog(AppForm.lblStatus, ex, "OpenPdf")
        Finally
            ' The bar is reset whether the launches finished or failed.
            AppForm.prgStatus.Value = 0

        End Try
    End Sub
    ''' <summary>
    ''' Formats a byte count with a unit chosen by size: up to 1,024 bytes in B, above that in KB,
    ''' above 1 GiB in MB and above 1 TiB in GB, rounded by CLng, e.g. 1,024 gives "1,024 B", 5,000
    ''' gives "5 KB" and 2,147,483,648 gives "2,048 MB".
    ''' </summary>
    Public Shared Function GetFileSize(ByVal lngSize As Long) As String
        If lngSize > (1024L * 1024 * 1024 * 1024) Then
            Return CLng(lngSize / (1024 * 1024 * 1024)).ToString("#,##0") & " GB"
        ElseIf lngSize > (1024 * 1024 * 1024) Then
            Return CLng(lngSize / (1024 * 1024)).ToString("#,##0") & " MB"
        ElseIf lngSize > (1024) Then
            Return CLng(lngSize / (1024)).ToString("#,##0") & " KB"
        Else
            Return (lngSize).ToString("#,##0") & " B"
        End If
    End Function

    ''' <summary>
    ''' Formats a date with the DateFormat resource; the default Date value, used for missing files,
    ''' gives an empty string.
    ''' </summary>
    Public Shared Function GetDateString(ByVal datData As Date) As String
        If datData = Nothing Then
            Return ""
        Else
            Return datData.ToString(My.Resources.DateFormat)
        End If
    End Function

    '****************************************************************
    '* メソッド　：　DoEvents
    '* 機能　　　：　システムへのプログラム制御の移行
    '* 説明　　　：　ユーザインタフェースの応答を維持するために
    '*　　　　　　　該当コードにCall DoEventsを入れておく
    '* 備考　　　：　イベントが積もりすぎると無応答と判定されるため
    '※0.4秒以上はウェイト禁止だが、それでもタイマーです１秒に１度
    '＊での応答しかないため、それより短い時間で切り上げる
    '****************************************************************
    Public Shared Sub DoEvents()
        ' Queues ExitFrames at Background priority and runs a nested dispatcher loop until it
        ' fires; all pending work of higher priority, such as rendering and input, runs before
        ' this call returns.
        Dim frame As New System.Windows.Threading.DispatcherFrame()
        System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, New System.Windows.Threading.DispatcherOperationCallback(AddressOf ExitFrames), frame)
        System.Windows.Threading.Dispatcher.PushFrame(frame)
    End Sub

    '****************************************************************
    '* メソッド　：　ExitFrames
    '* 機能　　　：　システムへのプログラム制御の移行をまつ
    '****************************************************************
    Public Shared Function ExitFrames(ByVal f As Object) As Object
        ' Ending the frame lets PushFrame in DoEvents return.
        CType(f, System.Windows.Threading.DispatcherFrame).Continue = False
        Return Nothing
    End Function

    '****************************************************************
    '* メソッド　：　FilePath
    '* 機能　　　：　ファイルの絶対パスを取得
    '****************************************************************
    Public Shared Function FilePath(ByVal strFolder As String, _
                                    ByVal strName As String) As String
        ' Joins folder and name with exactly one backslash, e.g. "C:\Docs" and "a.pdf" give
        ' "C:\Docs\a.pdf", and "C:\" gives "C:\a.pdf".
        If strFolder.EndsWith("\") Then
            Return strFolder & strName
        Else
            Return strFolder & "\" & strName
        End If
    End Function

    '****************************************************************
    '* メソッド　：　SetFileExtention
    '* 機能　　　：　コンテキストメニューを登録
    '****************************************************************
    Public Shared Sub SetFileExtention(ByVal AppForm As pdfSpace)
        ' Registers the .pdflnk extension in HKEY_CLASSES_ROOT: extension to a ProgID named after
        ' the assembly, its description, an open verb with menu text, the command line and an
        ' icon; any registry exception, such as missing rights, goes to ErrLog.
        Try
            Dim strExt As String
            Dim strCommand As String
            Dim strAppName As String
            Dim strProgID As String
            Dim strVerb As String
            Dim strMenu As String
            Dim strIconPath As String

            strExt = ".pdflnk"
            ' Both the executable and %1 are quoted, so the shell passes the chosen .pdflnk path
            ' with spaces as one argument.
            strCommand = """" & System.Reflection.Assembly.GetExecutingAssembly().Location _
                         & """ ""%1"""
            strAppName = System.Windows.Application.ResourceAssembly.GetName.Name
            strProgID = "PDFリンク"
            strVerb = "open"
            strMenu = strAppName & "で開く(&O)"
            ' The icon is expected beside the executable with the same name, e.g.
            ' "C:\Apps\pdfSpace.exe" gives "C:\Apps\pdfSpace.ico"; Replace changes every ".exe" in
            ' the path.
            strIconPath = System.Reflection.Assembly.GetExecutingAssembly().Location.Replace(".exe", ".ico")

            Dim regkey As Microsoft.Win32.RegistryKey

            '拡張子と実行ファイルと関連付け
            regkey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(strExt)
            ' The extension's default value names the ProgID key written next, which links the
            ' two.
            regkey.SetValue("", strAppName)
            regkey.Close()

            'ProgIDとその説明を登録
            regkey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(strAppName)
            regkey.SetValue("", strProgID)
            regkey.Close()

            'ProgIDと関連付けられた実行方法を登録
            regkey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(strAppName & "\shell\" & strVerb)
            ' The verb's default value is the text shown in the context menu.
            regkey.SetValue("", strMenu)
            regkey.Close()

            ' コマンドの設定
            regkey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(strAppName & "\shell\" & strVerb & "\command")
            regkey.SetValue("", strCommand)
            regkey.Close()

            Dim regSub As Microsoft.Win32.RegistryKey
            'ProgIDと関連付けられたアイコン登録
            regSub = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(strAppName & "\DefaultIcon")
            regSub.SetValue("", strIconPath)
            regSub.Close()

        Catch ex As Exception
            ErrLog(AppForm.lblStatus, ex, "SetFileExtention")
        End Try
    End Sub

    '****************************************************************
    '* メソッド　：　DeleteFileExtention
    '* 機能　　　：　コンテキストメニューを削除
    '****************************************************************
    Public Shared Sub DeleteFileExtention(ByVal AppForm As pdfSpace)
        ' Removes the extension key and the ProgID key written by SetFileExtention, with their
        ' subkeys.
        Try
            Dim strExt As String
            Dim strAppName As String
            strExt = ".pdflnk"
            strAppName = System.Windows.Application.ResourceAssembly.GetName.Name
            ' DeleteSubKeyTree throws when the key is absent, so if the extension key is missing
            ' the ProgID key is not deleted and the error is logged.
            Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree(strExt)
            Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree(strAppName)
        Catch ex As Exception
            ErrLog(AppForm.lblStatus, ex, "DeleteFileExtention")
        End Try

    End Sub
End Class
