' Searches folder trees for files by extension or by exact name on a BackgroundWorker, and feeds
' the hits into DataTables bound to the list, thumbnail and log views. SearchStart stores the
' criteria, builds or clears the tables and starts the worker. bgWorker_DoWork walks each root
' through the recursive GetFolderList, which sends each folder's finds as coded progress reports.
' bgWorker_ProgressChanged turns those reports into rows, and bgWorker_RunWorkerCompleted logs the
' total and sets objBkgWorker to Nothing, the flag that IsBusy, SearchCancel and Finalize wait on.
' Each start replaces the shared criteria, result dictionary and worker field.
Imports System
Imports System.IO
Imports System.Data
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging


Public Class clsSearch

#Region "定数"
    ''' <summary>
    ''' Codes passed as the ProgressPercentage of ReportProgress rather than percentages; the
    ''' UserState shape differs by code.
    ''' </summary>
    Private Enum SearchResult
        FilesFind = 1
        Folder = 2
        Msg = 3
        Exception = 8
        SearchEnd = 9
    End Enum
#End Region

#Region "変数定義"
    ''' <summary>
    ''' Non-Nothing while a search runs: set in SearchStart, cleared in bgWorker_RunWorkerCompleted,
    ''' and polled by IsBusy, SearchCancel and Finalize.
    ''' </summary>
    Private objBkgWorker As BackgroundWorker = Nothing
    Private objApplication As Object
    Private objAppForm As pdfSpace
    Private lstView As ListView
    Private lstThumbnail As ListView
    Private lstLog As ListView
    Private lblStatus As Label
    ''' <summary>
    ''' Every file found in the current search, keyed by full path; it keeps a path reported twice
    ''' from getting a second row, and it supplies the final count.
    ''' </summary>
    Private dicFindResult As Dictionary(Of String, clsFileData)
    Private aryFolders As ArrayList
    Private strSearchName As String
    ''' <summary>
    ''' Filter on full paths, applied only when strSearchName is empty.
    ''' </summary>
    Private regExts As Regex
    Private strExts() As String
    Public tblListView As DataTable
    Public tblListLog As DataTable
#End Region

    ''' <summary>
    ''' Only stores the views and the label; the tables and the worker are created later by
    ''' SearchStart.
    ''' </summary>
    Public Sub New(ByVal objApp As Object, ByVal AppForm As pdfSpace, ByVal View As ListView, ByVal Thumbnail As ListView, ByVal Log As ListView, ByVal Status As Label)
        objApplication = objApp
        objAppForm = AppForm
        lstView = View
        lstThumbnail = Thumbnail
        lstLog = Log
        lblStatus = Status
    End Sub

    ''' <summary>
    ''' Cancels a running search, then processes events until the completion handler sets
    ''' objBkgWorker to Nothing.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Try
            If objBkgWorker IsNot Nothing Then
                objBkgWorker.CancelAsync()
                Do Until objBkgWorker Is Nothing
                    clsFunction.DoEvents()
                Loop
            End If
        Catch ex As Exception
            clsFunction.ErrLog(objAppForm.lblStatus, ex, "Finalize")
        End Try
        MyBase.Finalize()
    End Sub

    '検索開始
	Public Function SearchStart(ByVal Folders As ArrayList, ByVal strName As String, ByVal Extentions As ArrayList) As Boolean
		Try
			aryFolders = Folders
			strSearchName = strName

			Dim strFileExts As String = ""
			For Each strExt As String In Extentions
				If strFileExts <> "" Then
					strFileExts &= "|"
				End If
                ' For extensions given with a leading dot, the backslash escapes that dot and $
                ' anchors it to the end, so .pdf and .PDF give \.pdf$|\.PDF$. Matching is
                ' case-sensitive because no RegexOptions are passed, and an empty list gives an
                ' empty pattern that matches every path.
                strFileExts &= "\" & strExt & "$"
            Next
			regExts = New Regex(strFileExts)

			ReDim strExts(Extentions.Count - 1)
			For i As Integer = 0 To Extentions.Count - 1
				strExts(i) = "*" & Extentions(i)
			Next

			' The tables are built on the first search, when the views have no DataContext, and
			' reused afterwards with only their rows cleared, so the bindings stay on the same
			' tables.
			If lstView.DataContext Is Nothing _
			Or lstLog.DataContext Is Nothing Then
				'DataTable初版作成
				lstView.Items.Clear()
				lstThumbnail.Items.Clear()
				lstLog.Items.Clear()
				Dim ds As DataSet = New DataSet()
				tblListView = ds.Tables.Add("ListView")

				tblListView.Columns.Add("Check")
				tblListView.Columns.Add("Key")
				tblListView.Columns.Add("Image")
				tblListView.Columns.Add("Name")
				tblListView.Columns.Add("Size")
				tblListView.Columns.Add("UpdateDate")

				tblListLog = ds.Tables.Add("ListLog")
				tblListLog.Columns.Add("Log")

				' The list and thumbnail views share one table, so each added row feeds both.
				lstView.DataContext = tblListView
				lstThumbnail.DataContext = tblListView
				lstLog.DataContext = tblListLog
			Else
				'List Clear
				tblListView.Rows.Clear()
				tblListLog.Rows.Clear()
			End If
			lblStatus.Foreground = Brushes.Blue
			dicFindResult = New Dictionary(Of String, clsFileData)

			'Background実行
			objBkgWorker = New BackgroundWorker()
			AddHandler objBkgWorker.DoWork, New DoWorkEventHandler(AddressOf bgWorker_DoWork)
            AddHandler objBkgWorker.ProgressChanged, New ProgressChangedEventHandler(AddressOf bgWorker_ProgressChanged)
            AddHandler objBkgWorker.RunWorkerCompleted, New RunWorkerCompletedEventHandler(AddressOf bgWorker_RunWorkerCompleted)
            objBkgWorker.WorkerReportsProgress = True
            objBkgWorker.WorkerSupportsCancellation = True
            objBkgWorker.RunWorkerAsync()
            Return True
        Catch ex As Exception
            clsFunction.ErrLog(objAppForm.lblStatus, ex, "SearchStart")
            Return False
        End Try
    End Function

    '検索中か判別(検索中：True 検索中でない：False)
    Public Function IsBusy() As Boolean
        Try
            If objBkgWorker IsNot Nothing Then
                Return True
            End If
            Return False
        Catch ex As Exception
            clsFunction.ErrLog(objAppForm.lblStatus, ex, "IsBusy")
        End Try
    End Function

    '検索中断
    Public Function SearchCancel() As Boolean
        Try
            ' The cancel entry is logged before the wait, so it appears above the end line added
            ' by the completion handler.
            Dim strMsg As String = "[" & Now.ToString(My.Resources.DateFormat) & "]検索中止"
            Dim newRow As DataRow = tblListLog.NewRow()
            newRow("Log") = strMsg
            tblListLog.Rows.Add(newRow)

            If objBkgWorker IsNot Nothing Then
                objBkgWorker.CancelAsync()
                ' CancelAsync only sets CancellationPending, which GetFolderList checks between
                ' subfolders; this loop keeps processing events so the completion handler can run
                ' and clear the field.
                Do Until objBkgWorker Is Nothing
                    clsFunction.DoEvents()
                Loop
            End If
            Return True
        Catch ex As Exception
            clsFunction.ErrLog(objAppForm.lblStatus, ex, "SearchCancel")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on a worker thread and touches no view; it walks aryFolders and reports progress,
    ''' stopping after the root whose walk ended in cancellation.
    ''' </summary>
    Private Sub bgWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
		Try
			Dim objWorker As BackgroundWorker = CType(sender, BackgroundWorker)
			Dim bolCanceld As Boolean = False
            For Each strParentFolder As String In aryFolders
                '中断確認
                If bolCanceld = True Then
                    Exit For
                End If

                'FileOpen済み確認
                Dim bolFileExist As Boolean = False

                ' A False return means this root failed, and the loop moves on to the next root.
                If GetFolderList(objWorker, strParentFolder, regExts, bolFileExist, bolCanceld) = False Then
                    Continue For
                End If

                '中断確認
                If bolCanceld = True Then
                    Exit For
                End If
            Next
            ' Marks the completion as cancelled when a walk stopped early.
            e.Cancel = bolCanceld
		Catch ex As Exception

		End Try
    End Sub

    ''' <summary>
    ''' Depth-first walk that reports this folder's matches, then recurses into each subfolder,
    ''' checking CancellationPending before each one. bolCanceld is passed ByRef through every
    ''' level, so one cancel unwinds the whole recursion.
    ''' </summary>
    Private Function GetFolderList(ByVal objWorker As BackgroundWorker, ByVal strParentFolder As String, ByVal regExts As Regex, ByRef bolFileExist As Boolean, ByRef bolCanceld As Boolean) As Boolean
        Try
            clsFunction.DoEvents()
            Dim dicFiles As New Dictionary(Of String, clsFileData)
            Dim strCheckFolder As String = strParentFolder
            Dim strSearchFile As String = ""
            ' A bare drive such as C: becomes C:\ so that its root is listed rather than the
            ' drive's current directory.
            If strCheckFolder.EndsWith(":") = True Then
                strCheckFolder &= "\"
                strSearchFile = strCheckFolder & strSearchName
            Else
                strSearchFile = clsFunction.FilePath(strCheckFolder, strSearchName)
            End If

            'ファイルの取得 
            Dim strFiles = From [file] In System.IO.Directory.GetFiles(strCheckFolder) _
            Where IIf(strSearchName.Length = 0, regExts.IsMatch([file]), [file].Equals(strSearchFile, StringComparison.CurrentCultureIgnoreCase)) _
            Select [file]

            If strFiles.Count > 0 Then
                Dim strResults() As String = strFiles.ToArray
                For i As Integer = 0 To strResults.Count - 1
                    Dim strFile As String = strResults(i)
                    Dim objClsData As New clsFileData
                    Dim fi As New System.IO.FileInfo(strFile)
                    objClsData.strParentFolder = strParentFolder
                    objClsData.strName = fi.Name
                    objClsData.datUpdateDate = fi.LastWriteTime
                    objClsData.strStatus = ""
                    objClsData.intStatus = clsFileData.Status.Normal
                    objClsData.strMemo = ""
                    objClsData.strSize = clsFunction.GetFileSize(fi.Length)
                    dicFiles.Add(strFile, objClsData)
                Next
            End If

            If dicFiles.Count > 0 Then
                ' ProgressChanged is raised through the context captured when the worker started,
                ' so the dictionary is handed to the handler there; Folder reports carry no files
                ' and only update the status line.
                objWorker.ReportProgress(SearchResult.FilesFind, New Object() {strParentFolder, dicFiles})
            Else
                objWorker.ReportProgress(SearchResult.Folder, New Object() {strParentFolder, Nothing})
            End If

            ' A bare drive root is scanned at its top level only; its subfolders are not visited.
            If strParentFolder.EndsWith(":") = False Then
                Dim strSubFolders As String() = Directory.GetDirectories(strParentFolder)

                For Each strSub As String In strSubFolders
                    '中断確認
                    If objWorker.CancellationPending = True Then
                        bolCanceld = True
                        Return True
                    End If

                    If GetFolderList(objWorker, strSub, regExts, bolFileExist, bolCanceld) = False Then
                        Continue For
                    End If

                    '中断確認
                    If bolCanceld = True Then
                        Return True
                    End If
                Next
            End If
            Return True
        Catch ex As UnauthorizedAccessException
            objWorker.ReportProgress(SearchResult.Msg, strParentFolder & "へのアクセスは許可されていません。")
        Catch ex As Exception
            objWorker.ReportProgress(SearchResult.Exception, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on the thread that started the worker, so it may update the tables and the label; each
    ''' case unpacks the UserState that GetFolderList sends with that code.
    ''' </summary>
    Private Sub bgWorker_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        Try
            Select Case e.ProgressPercentage
                Case SearchResult.FilesFind
                    Dim oData() As Object = CType(e.UserState, Object())
                    Dim strParentFolder As String = CType(oData(0), String)
                    Dim dicData As Dictionary(Of String, clsFileData) = CType(oData(1), Dictionary(Of String, clsFileData))

                    For Each strKey As String In dicData.Keys
                        Dim objData As clsFileData = dicData(strKey)
                        ' Only paths not seen earlier in this search get a row, but the log line
                        ' below counts every file in the report.
                        If dicFindResult.Keys.Contains(strKey) = False Then
                            dicFindResult.Add(strKey, objData)

                            ' Create a new row.
                            Dim rowFile As DataRow = tblListView.NewRow()
                            rowFile("Key") = strKey
                            rowFile("Name") = objData.strName
                            ' The image mode follows chkSearchImage at the moment each row is
                            ' added.
                            Dim bytListMode As pdfSpace.numListMode = pdfSpace.numListMode.FileList
                            If objAppForm.chkSearchImage.IsChecked = True Then
                                bytListMode = pdfSpace.numListMode.Thumbnail
                            End If
                            rowFile("Image") = clsFunction.GetPdfImage(strKey, bytListMode, objAppForm.strWorkPath)
                            rowFile("Size") = objData.strSize
                            rowFile("UpdateDate") = clsFunction.GetDateString(objData.datUpdateDate)
                            rowFile("Check") = False
                            ' Add the row to the rows collection.
                            tblListView.Rows.Add(rowFile)
                        End If
                    Next
                    lblStatus.Content = "検索中...[" & strParentFolder & "]"
                    Dim strMsg As String = "[" & Now.ToString(My.Resources.DateFormat) & "]" & dicData.Count.ToString("#,##0") & "個のファイルが見つかりました。(" & strParentFolder & ")"
                    Dim newRow As DataRow = tblListLog.NewRow()
                    newRow("Log") = strMsg
                    tblListLog.Rows.Add(newRow)
                Case SearchResult.Folder
                    Dim oData() As Object = CType(e.UserState, Object())
                    Dim strParentFolder As String = CType(oData(0), String)
                    lblStatus.Content = "検索中...[" & strParentFolder & "]"
                Case SearchResult.Msg
                    Dim strMsg As String = CType(e.UserState, String)
                    Dim newRow As DataRow = tblListLog.NewRow()
                    newRow("Log") = strMsg
                    tblListLog.Rows.Add(newRow)
                Case SearchResult.Exception
                    Dim ex As Exception = CType(e.UserState, Exception)
                    clsFunction.ErrLog(objAppForm.lblStatus, ex, "bgWorker_DoWork")
                    Dim strMsg As String = "[" & Now.ToString(My.Resources.DateFormat) & "]" & ex.Message
                    Dim newRow As DataRow = tblListLog.NewRow()
                    newRow("Log") = strMsg
                    tblListLog.Rows.Add(newRow)
                Case SearchResult.SearchEnd
            End Select

        Catch ex As Exception
            clsFunction.ErrLog(objAppForm.lblStatus, ex, "bgWorker_ProgressChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Clearing objBkgWorker first releases the wait loops in SearchCancel and Finalize and lets
    ''' IsBusy return False.
    ''' </summary>
    Private Sub bgWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        Try
            objBkgWorker = Nothing
            ' Counts distinct paths across all roots, not the sum of the per-folder log counts.
            Dim strMsg As String = dicFindResult.Count.ToString("#,##0") & "個のファイルが見つかりました。"
            lblStatus.Content = strMsg
            Dim strLogDetail As String = "[" & Now.ToString(My.Resources.DateFormat) & "]検索終了(" & strMsg & ")"
            Dim newRow As DataRow = tblListLog.NewRow()
            newRow("Log") = strLogDetail
            tblListLog.Rows.Add(newRow)
        Catch ex As Exception
            clsFunction.ErrLog(objAppForm.lblStatus, ex, "bgWorker_RunWorkerCompleted")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the Image column only where it is still DBNull, so rows that already hold an image
    ''' keep it.
    ''' </summary>
    Public Function PdfThumbnailView(ByVal bytListMode As pdfSpace.numListMode) As Boolean
        Try
            For Each row As DataRow In tblListView.Rows
                Dim strKey As String = CStr(row("Key"))
                If row("Image") Is DBNull.Value Then
                    row("Image") = clsFunction.GetPdfImage(strKey, bytListMode, objAppForm.strWorkPath)
                End If
            Next
            Return True
        Catch ex As Exception
            clsFunction.ErrLog(objAppForm.lblStatus, ex, "PdfThumbnailView")
            Return False
        End Try
    End Function

End Class
