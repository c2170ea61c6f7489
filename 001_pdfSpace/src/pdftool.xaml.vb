' Main window that keeps an ordered list of PDF paths in dicPdfList, mirrored in a DataTable bound
' to both the detail list and the thumbnail view, and saves it as a .pdflnk file. Menu, toolbar
' and context-menu handlers funnel into shared routines that read the checked rows, change the
' dictionary and the table together, and set bolEdit. A collapsible pane builds a tree of
' checkable folders, hands the checked paths to clsSearch and copies chosen hits back into the
' list. Selecting a row drives the preview and info panels, whose visibility is saved to
' My.Settings on close and restored at start.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class pdfSpace

    ''' <summary>
    ''' Title shown in the caption. The next four constants give the extension and filter label used
    ''' by the open dialogs, so the link dialog filter becomes NameOflnk &amp; "|*.pdflnk".
    ''' </summary>
    Public Const AppTitle As String = "PdfSpace"
    Public Const ExtOflnk As String = ".pdflnk"
    Public Const NameOflnk As String = "PDFリンク"
    Public Const ExtOfPdf As String = ".pdf"
    Public Const NameOfPdf As String = "pdf"

    ''' <summary>
    ''' Command names passed into My.Resources.M_NotRowSelect by Up, Down, Delete and SearchAdd when
    ''' no row is checked.
    ''' </summary>
    Private Const CmdDelete As String = "削除"
    Private Const CmdAdd As String = "追加"
    Private Const CmdUp As String = "上へ移動"
    Private Const CmdDown As String = "下へ移動"

    ' PDFリンクファイルのパス
    Public strlnkPath As String

    ' リンク編集中 true: 編集中 false: 未編集
    Public bolEdit As Boolean

    ' Pdfファイル一覧
    Public dicPdfList As Dictionary(Of String, clsFileData)

    ' 一覧の中身
    Public tblListData As DataTable

    'ドライブツリー格納
    Private itmSearchPlaceRoot As TreeViewItem
    ''' <summary>
    ''' Set once InitSearchSetting has built the folder tree, so later calls with bolForce False
    ''' skip the rebuild and keep the user's check marks.
    ''' </summary>
    Private bolInitSearchSetting As Boolean

    ' 検索クラス
    Private objFileSearch As clsSearch
    ' テーブルの背景色変更用コンバータ
    Private cnvFileListColor As clsFileListRowColor

    ' Listリスト用のコンテキストメニュー
    Private mnuFileList As ContextMenu
    ''' <summary>
    ''' Captions of the file-list context menu, where "-" becomes a Separator. Each entry pairs by
    ''' index with strFileListContextKey, whose value goes into MenuItem.Tag and is what the Opened
    ''' and Click handlers switch on, so both arrays must keep the same length and order.
    ''' </summary>
    Private strFileListContext() As String = {"チェック行を閲覧", "チェック行を印刷", "-", _
                                              "チェック行を上へ移動", "チェック行を下へ移動", "チェック行をリストから除外", "-", _
                                              "全行をチェック", "チェックを全行クリア", "-", _
                                              "同名ファイルを検索", "ファイルを検索", "ファイルの追加"}
    Private strFileListContextKey() As String = {"Adobe", "Print", "", "Up", "Down", "Delete", "", "AllCheck", "AllNoCheck", "", "NameSearch", "Search", "Add"}

    ' Listリスト用のコンテキストメニュー
    Private mnuSearchList As ContextMenu
    ''' <summary>
    ''' Same caption and key pairing for the search-result menu. AllCheck and AllNoCheck reuse the
    ''' key names, but ctxMenuSearchList_Click applies them to lstSearchList, not lstFile.
    ''' </summary>
    Private strSearchListContext() As String = {"チェック行をリストに追加", "-", "全行をチェック", "チェックを全行クリア"}
    Private strSearchListContextKey() As String = {"SearchAdd", "", "AllCheck", "AllNoCheck"}

    ' Listリスト用のコンテキストメニュー
    Private mnuDrive As ContextMenu
    ''' <summary>
    ''' Suffixes appended to the drive name in InitSearchSetting, giving "ローカルディスク(C:)" followed by
    ''' the suffix. The matching key is joined to the drive name in the Tag as "C:|AllCheck".
    ''' </summary>
    Private strDriveContext() As String = {"のフォルダを全てチェック", "のチェックを全てクリア"}
    Private strDriveContextKey() As String = {"AllCheck", "AllNoCheck"}

    ' サムネイルサイズ
    Public Const intThumbnailSize As Integer = 150
    ''' <summary>
    ''' Sizes handed to the style selectors of the thumbnail views: 150 for the main list and 75 for
    ''' search results. The detail views use txtSearchName.Height instead.
    ''' </summary>
    Public Const intSearchThumbnailSize As Integer = 75

    ' 一覧の表示スタイル
    Public bytListMode As numListMode

    ''' <summary>
    ''' Says which of the two stacked lists is on top. SetListMode records it in bytListMode so the
    ''' toolbar button can toggle between them.
    ''' </summary>
    Public Enum numListMode As Byte
        FileList
        Thumbnail
    End Enum

    ' 選択中のPdf
    Private strSelectedPdf As String

    ' プレビューロード中のPdf
    Private strPreviewdPdf As String

    ' プレビュー状態
    Private bolPreview As Boolean

    ' サムネイル状態
    Private bolThumbnail As Boolean

    ' Information状態
    Private bolPdfInfo As Boolean

    ''' <summary>
    ''' Per-run temp folder created in the constructor. PreviewLoad copies each previewed PDF into
    ''' it under a new name.
    ''' </summary>
    Public strWorkPath As String

    ''' <summary>
    ''' Builds the window state in a fixed order: empty link and dictionary, hidden search pane,
    ''' list modes, preview from settings, temp folder, search object, the bound table, context
    ''' menus and style selectors, and last an optional link file. Thumbnail and info visibility are
    ''' applied later, in pdfSpace_Loaded. Any exception stops the rest of setup and is shown
    ''' through ErrLog.
    ''' </summary>
    Public Sub New(ByVal strArgs() As String)
        ' この呼び出しは、デザイナで必要です。
        InitializeComponent()

        Try

            Dim strOpenFileName As String = ""
            ' Only the first argument is used. With none, the window opens with an empty list.
            If strArgs.Count > 0 Then
                strOpenFileName = strArgs(0)
            End If

            SetMessage(lblStatus, "", Brushes.Blue)

            strlnkPath = ""
            bolEdit = False

            dicPdfList = New Dictionary(Of String, clsFileData)

            ' Width 0 keeps the search pane collapsed. The splitter stays disabled until Search
            ' opens the pane.
            grdSearch.MinWidth = 0
            grdSearch.Width = New GridLength(0)
            bolInitSearchSetting = False

            Me.Title = AppTitle
            grdSpliter.IsEnabled = False

            ' リストの表示モードをデフォルトにセット
            SetListMode(numListMode.FileList)
            SetSearchListMode(numListMode.FileList)

            ' Cleared before Preview runs, so PreviewLoad sees no selection. VB compares Nothing
            ' and "" as equal strings, so with strPreviewdPdf still Nothing, no file is loaded at
            ' start.
            strSelectedPdf = ""
            Preview(My.Settings.Preview)
            Dim strTmp As String = System.IO.Path.GetTempPath()
            ' A fresh name under the system temp path. PreviewLoad writes its copies here once a
            ' row is selected.
            strWorkPath = GetTempPathName(strTmp)
            Directory.CreateDirectory(strWorkPath)
            lstFile.Items.Clear()
            lstThumbnail.Items.Clear()

            ' clsSearch receives the result views, the log list and the status label that it
            ' fills. The window keeps the object so it can start and cancel searches.
            objFileSearch = New clsSearch(My.Application, Me, Me.lstSearchList, Me.lstSearchThumbnail, Me.lstSearchLog, Me.lblSearchStatus)

            'テーブル定義
            Dim ds As New DataSet
            ' The columns are added without a type, so every field is a String. "Check" holds
            ' "True" or "False", and the handlers rely on VB conversion when reading and writing
            ' it as Boolean.
            tblListData = ds.Tables.Add("ListData")
            tblListData.Columns.Add("Key")
            tblListData.Columns.Add("Check")
            tblListData.Columns.Add("Image")
            tblListData.Columns.Add("ParentFolder")
            tblListData.Columns.Add("Name")
            tblListData.Columns.Add("Size")
            tblListData.Columns.Add("UpdateDate")
            tblListData.Columns.Add("Status")
            tblListData.Columns.Add("StatusValue")
            tblListData.Columns.Add("Memo")

            ' Both views bind to the same table, so a row change shows in the list and the
            ' thumbnail view alike. SetListMode therefore only has to change which view is on top.
            Me.lstFile.DataContext = tblListData
            Me.lstThumbnail.DataContext = tblListData

            mnuFileList = New ContextMenu
            ' Captions equal to "-" become separators. Every other entry carries its key in Tag
            ' for ctxMenuFileList_Click.
            For intIndex As Integer = 0 To strFileListContext.Count - 1
                If strFileListContext(intIndex) = "-" Then
                    Dim mnuSeparator As New Separator
                    mnuFileList.Items.Add(mnuSeparator)
                Else
                    Dim mnuTmp As New MenuItem
                    mnuTmp.Header = strFileListContext(intIndex)
                    mnuTmp.Tag = strFileListContextKey(intIndex)
                    AddHandler mnuTmp.Click, AddressOf ctxMenuFileList_Click
                    mnuFileList.Items.Add(mnuTmp)
                End If
            Next
            AddHandler mnuFileList.Opened, AddressOf ctxMenuFileList_Opened

            mnuSearchList = New ContextMenu
            For intIndex As Integer = 0 To strSearchListContext.Count - 1
                If strSearchListContext(intIndex) = "-" Then
                    Dim mnuSeparator As New Separator
                    mnuSearchList.Items.Add(mnuSeparator)
                Else
                    Dim mnuTmp As New MenuItem
                    mnuTmp.Header = strSearchListContext(intIndex)
                    mnuTmp.Tag = strSearchListContextKey(intIndex)
                    AddHandler mnuTmp.Click, AddressOf ctxMenuSearchList_Click
                    mnuSearchList.Items.Add(mnuTmp)
                End If
            Next
            AddHandler mnuSearchList.Opened, AddressOf ctxMenuSearchList_Opened

            cnvFileListColor = New clsFileListRowColor
            ' Each view gets its context menu and a size. The detail views use the text box
            ' height, the thumbnail views use the thumbnail constants, and the search views get no
            ' row colour converter.
            lstFile.ItemContainerStyleSelector = New StockListItemStyleSelector(mnuFileList, cnvFileListColor, txtSearchName.Height)
            lstThumbnail.ItemContainerStyleSelector = New StockListItemStyleSelector(mnuFileList, cnvFileListColor, intThumbnailSize)

            lstSearchList.ItemContainerStyleSelector = New StockListItemStyleSelector(mnuSearchList, Nothing, txtSearchName.Height)
            lstSearchThumbnail.ItemContainerStyleSelector = New StockListItemStyleSelector(mnuSearchList, Nothing, intSearchThumbnailSize)
            SetPrintEnable(Me, True)

            ' The link file is opened last, so the table, menus and selectors it may touch already
            ' exist.
            If strOpenFileName <> "" Then
                OpenLnkFile(Me, strOpenFileName)
            End If

        Catch ex As Exception
            ErrLog(lblStatus, ex, "New")
        End Try

    End Sub

    ''' <summary>
    ''' ロード完了後の処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub pdfSpace_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' ロード完了後の処理
        Me.Thumbnail(My.Settings.Thumbnail)
        ' Restored after Loaded together with the thumbnail mode above, while the preview state is
        ' restored in the constructor.
        Me.PdfInfo(My.Settings.Info)

    End Sub

    ''' <summary>
    ''' PDF一覧のリスト表示を切り替える。
    ''' </summary>
    ''' <param name="bytMode">
    ''' numListMode.FileList　:ListView表示
    ''' numListMode.Thumbnail :サムネイル表示
    ''' </param>
    ''' <remarks></remarks>
    Private Sub SetListMode(ByVal bytMode As numListMode)

        ' The two lists sit in the same place, and the one with ZIndex 1 is drawn on top.
        ' bolThumbnail and the menu check mirror the mode so pdfSpace_Closed can save it.
        If bytMode = numListMode.FileList Then
            Panel.SetZIndex(lstFile, 1)
            Panel.SetZIndex(lstThumbnail, 0)
            bolThumbnail = False
            mnuThumbnail.IsChecked = False
        Else
            Panel.SetZIndex(lstFile, 0)
            Panel.SetZIndex(lstThumbnail, 1)
            bolThumbnail = True
            mnuThumbnail.IsChecked = True
        End If

        bytListMode = bytMode

    End Sub

    ''' <summary>
    ''' 検索したリストの表示を切り替える。
    ''' </summary>
    ''' <param name="bytMode">
    ''' numListMode.FileList　:ListView表示
    ''' numListMode.Thumbnail :サムネイル表示
    ''' </param>
    ''' <remarks></remarks>
    Private Sub SetSearchListMode(ByVal bytMode As numListMode)

        ' Only the z-order changes here. Loading the search thumbnails is done by
        ' chkSearchImage_Click.
        If bytMode = numListMode.FileList Then
            Panel.SetZIndex(lstSearchList, 1)
            Panel.SetZIndex(lstSearchThumbnail, 0)
        Else
            Panel.SetZIndex(lstSearchList, 0)
            Panel.SetZIndex(lstSearchThumbnail, 1)
        End If

    End Sub

    ''' <summary>
    ''' ファイルリストのコンテキストメニュー表示前処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ctxMenuFileList_Opened(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Try

            ' Checked and unchecked rows are counted across lstFile each time the menu opens, so
            ' the enabled state matches the rows at that moment. For example, 3 rows with 1
            ' checked enables every item.
            Dim intCheckedCount As Integer = 0
            Dim intNotCheckCount As Integer = 0
            Dim bolCheck As Boolean

            ' チェック行をカウント
            For Each oneRow As DataRowView In Me.lstFile.Items
                ' Converts the String column to Boolean. A Check field that cannot be converted
                ' throws, ErrLog reports it, and the menu items keep their previous state.
                bolCheck = oneRow("Check")
                If bolCheck = True Then
                    intCheckedCount += 1
                Else
                    intNotCheckCount += 1
                End If
            Next

            ' チェック行数によりメニューを有効/無効化
            For Each oneMnu As Object In mnuFileList.Items

                ' The type test skips separators, since only MenuItems have a Tag to switch on.
                If oneMnu.GetType Is GetType(MenuItem) Then

                    Dim mnuTest As MenuItem = oneMnu

                    Select Case mnuTest.Tag

                        ' チェック行が１行以上あれば有効にする
                        Case "Adobe", "Print", "Up", "Down", "Delete", "AllNoCheck"

                            If intCheckedCount > 0 Then
                                mnuTest.IsEnabled = True
                            Else
                                mnuTest.IsEnabled = False
                            End If

                            ' チェック行数に関係なく有効にする
                        Case "NameSearch", "Search", "Add"

                            mnuTest.IsEnabled = True

                            ' チェックがない行が存在すれば有効にする
                        Case "AllCheck"

                            If intNotCheckCount > 0 Then
                                mnuTest.IsEnabled = True
                            Else
                                mnuTest.IsEnabled = False
                            End If

                    End Select

                End If

            Next

        Catch ex As Exception
            ErrLog(lblStatus, ex, "ctxMenuFileList_Opened")
        End Try

    End Sub

    ''' <summary>
    ''' ファイルリストのコンテキストメニュークリック処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ctxMenuFileList_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Try

            ' The Tag set in the constructor selects the action. An unknown tag matches no Case
            ' and does nothing.
            Dim strTag As String = sender.Tag.ToString()

            Select Case strTag

                Case "Adobe"
                    Adobe()

                Case "Print"
                    Print()

                Case "Up"
                    Up()

                Case "Down"
                    Down()

                Case "Delete"
                    Delete()

                Case "AllCheck"
                    ' Writes straight to the bound rows, so both views update without a refresh.
                    For Each oneRow As DataRowView In Me.lstFile.Items
                        oneRow("Check") = True
                    Next

                Case "AllNoCheck"
                    For Each oneRow As DataRowView In Me.lstFile.Items
                        oneRow("Check") = False
                    Next

                Case "NameSearch"

                    ' Uses the name of the selected row, not the checked rows. With no selection,
                    ' drvTmp is Nothing and the resulting exception goes to ErrLog.
                    Dim drvTmp As DataRowView
                    drvTmp = lstFile.SelectedItem
                    txtSearchName.Text = drvTmp.Row("Name")
                    ' Search opens the pane and builds the folder tree if needed, before
                    ' SearchExecute reads the checked places.
                    Search()
                    SearchExecute()

                Case "Search"
                    ' An empty name gets no .pdf appended in SearchExecute and is passed to
                    ' SearchStart unchanged.
                    txtSearchName.Text = ""
                    Search()
                    SearchExecute()

                Case "Add"
                    Add()

            End Select

        Catch ex As Exception
            ErrLog(lblStatus, ex, "ctxMenuFileList_Click")
        End Try

    End Sub

    ''' <summary>
    ''' 検索結果リストのコンテキストメニュー表示前処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ctxMenuSearchList_Opened(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Try

            Dim intCheckedCount As Integer = 0
            Dim intNotCheckCount As Integer = 0
            Dim bolCheck As Boolean

            ' チェック行をカウント
            For Each oneRow As DataRowView In Me.lstSearchList.Items
                bolCheck = oneRow("Check")
                If bolCheck = True Then
                    intCheckedCount += 1
                Else
                    intNotCheckCount += 1
                End If
            Next

            ' チェック行数によりメニューを有効/無効化
            For Each oneMnu As Object In mnuSearchList.Items

                If oneMnu.GetType Is GetType(MenuItem) Then

                    Dim mnuTest As MenuItem = oneMnu

                    ' No item in this menu is always enabled. With an empty result list, all three
                    ' items are disabled because both counts stay 0.
                    Select Case mnuTest.Tag

                        ' チェック行が１行以上あれば有効にする
                        Case "SearchAdd", "AllNoCheck"

                            If intCheckedCount > 0 Then
                                mnuTest.IsEnabled = True
                            Else
                                mnuTest.IsEnabled = False
                            End If

                            ' チェックがない行が存在すれば有効にする
                        Case "AllCheck"

                            If intNotCheckCount > 0 Then
                                mnuTest.IsEnabled = True
                            Else
                                mnuTest.IsEnabled = False
                            End If

                    End Select

                End If

            Next

        Catch ex As Exception
            ErrLog(lblStatus, ex, "ctxMenuSearchList_Opened")
        End Try

    End Sub

    ''' <summary>
    ''' 検索結果リストのコンテキストメニュークリック処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ctxMenuSearchList_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Try

            Dim strTag As String = sender.Tag.ToString()

            Select Case strTag

                Case "SearchAdd"

                    SearchAdd()

                Case "AllCheck"
                    For Each oneRow As DataRowView In lstSearchList.Items
                        oneRow("Check") = True
                    Next

                Case "AllNoCheck"
                    For Each oneRow As DataRowView In lstSearchList.Items
                        oneRow("Check") = False
                    Next

            End Select

        Catch ex As Exception
            ErrLog(lblStatus, ex, "ctxMenuSearchList_Click")
        End Try

    End Sub

    ''' <summary>
    ''' 検索対象フォルダのコンテキストメニュークリック処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ctxMenuDrive_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Try

            ' The Tag has the form "drive|action", for example "C:|AllCheck", as built in
            ' InitSearchSetting. Any action other than the two keys exits without changes.
            Dim strTags() As String = Split(sender.Tag.ToString(), "|")
            Dim strDisc As String = strTags(0)
            Dim strAction As String = strTags(1)
            Dim bolSetIsCheck As Boolean = False

            Select Case strAction
                Case "AllCheck"
                    bolSetIsCheck = True
                Case "AllNoCheck"
                    bolSetIsCheck = False
                Case Else
                    Exit Sub
            End Select

            ' Walks the tree by header text: the search-place root, then the local fixed drive
            ' node, then the drive whose header equals the drive part of the Tag. The headers and
            ' resources used in InitSearchSetting must match these comparisons.
            For Each oneItem As Object In treFolder.Items
                If oneItem.GetType Is GetType(TreeViewItem) Then
                    Dim itmSearchPlace As TreeViewItem = oneItem
                    If itmSearchPlace.Header = My.Resources.SearchPlace Then
                        For Each oneChild As Object In itmSearchPlace.Items
                            If oneChild.GetType Is GetType(TreeViewItem) Then
                                Dim itmLocalDrs As TreeViewItem = oneChild
                                If itmLocalDrs.Header = My.Resources.NameLoacalFixedDrive Then
                                    For Each oneDrv As Object In itmLocalDrs.Items
                                        If oneDrv.GetType Is GetType(TreeViewItem) Then
                                            Dim itmDrive As TreeViewItem = oneDrv
                                            ' Only the CheckBox children of that drive are set,
                                            ' which are its (root) box and one box per top-level
                                            ' folder. Exit For stops after the first matching
                                            ' drive.
                                            If itmDrive.Header = strDisc Then
                                                For Each oneFoldr As Object In itmDrive.Items
                                                    If oneFoldr.GetType Is GetType(CheckBox) Then
                                                        Dim chkHit As CheckBox = oneFoldr
                                                        chkHit.IsChecked = bolSetIsCheck
                                                    End If
                                                Next
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                End If
            Next

        Catch ex As Exception
            ErrLog(lblStatus, ex, "ctxMenuDrive_Click")
        End Try

    End Sub

    ''' <summary>
    ''' 新規作成機能
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LnkNew()

        Try

            ' QlnkSave runs first, and a False result stops here so the current list is not
            ' replaced. Otherwise OpenLnkFile is called with an empty path to start a new link.
            SetMessage(lblStatus, "", Brushes.Blue)

            ' 保存
            If QlnkSave(Me) = False Then
                Return
            End If

            ' 新規のリンク作成
            OpenLnkFile(Me, "")

        Catch ex As Exception
            ErrLog(lblStatus, ex, "LnkNew")
        End Try

    End Sub

    ''' <summary>
    ''' Each menu and toolbar handler pair calls one shared routine, so the behaviour is the same
    ''' from both.
    ''' </summary>
    Private Sub mnuLnkNew_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        LnkNew()
    End Sub

    Private Sub tolLnkNew_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        LnkNew()
    End Sub

    ''' <summary>
    ''' リンクファイルを開く
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Lnk()

        Try

            SetMessage(lblStatus, "", Brushes.Blue)

            ' The dialog is limited to *.pdflnk files. Only a confirmed path reaches OpenLnkFile,
            ' and cancelling leaves the current list untouched.
            Dim objDlg As New Microsoft.Win32.OpenFileDialog()
            objDlg.FileName = ""
            objDlg.DefaultExt = "*" & ExtOflnk
            objDlg.Filter = NameOflnk & "|*" & ExtOflnk
            ' ファイル選択ダイアログを開く
            If objDlg.ShowDialog() = True Then
                ' ファイルが選択された
                OpenLnkFile(Me, objDlg.FileName)
            End If

        Catch ex As Exception
            ErrLog(lblStatus, ex, "Lnk")
        End Try

    End Sub

    Private Sub mnuLnk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Lnk()
    End Sub

    Private Sub tolLnk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Lnk()
    End Sub

    ''' <summary>
    ''' 保存処理
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Save()

        Try

            ' Moving focus to the search box next makes a memo text box in the list lose focus, so
            ' its binding writes the text into the row before the loop reads it.
            SetMessage(lblStatus, "", Brushes.Blue)

            ' 入力項目からフォーカスをずらす
            Me.txtSearchName.Focus()

            ' テーブル内容→ハッシュテーブルに格納し直す
            Dim strKey As String
            Dim clsTmp As clsFileData
            For Each drvTmp As DataRowView In Me.lstFile.Items
                ' The key is rebuilt from the folder and name columns and must match a dicPdfList
                ' key. A missing key throws KeyNotFoundException, and the save is abandoned
                ' through ErrLog. Only Memo is copied back from the table.
                strKey = FilePath(drvTmp("ParentFolder"), drvTmp("Name"))
                clsTmp = dicPdfList.Item(strKey)
                clsTmp.strMemo = drvTmp("Memo")
            Next

            ' An empty strlnkPath means the list was never saved, so Save As asks for a path.
            If strlnkPath.Length = 0 Then
                ' 新規の場合
                SavePdfLinkAs(Me)
            Else
                ' 上書き保存
                SavePdfLink(Me, strlnkPath)
            End If

        Catch ex As Exception
            ErrLog(lblStatus, ex, "Save")
        End Try

    End Sub

    Private Sub mnuSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Save()
    End Sub

    Private Sub tolSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Save()
    End Sub

    Private Sub mnuSaveAs_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Try

            ' Copies the memos back in the same way as Save, but always goes through
            ' SavePdfLinkAs, even when strlnkPath is already set.
            SetMessage(lblStatus, "", Brushes.Blue)

            ' 入力項目からフォーカスをずらす
            Me.txtSearchName.Focus()

            ' テーブル内容→ハッシュテーブルに格納し直す
            Dim strKey As String
            Dim clsTmp As clsFileData
            For Each drvTmp As DataRowView In Me.lstFile.Items
                strKey = FilePath(drvTmp("ParentFolder"), drvTmp("Name"))
                clsTmp = dicPdfList.Item(strKey)
                clsTmp.strMemo = drvTmp("Memo")
            Next

            ' 新規保存
            SavePdfLinkAs(Me)

        Catch ex As Exception
            ErrLog(lblStatus, ex, "mnuSaveAs_Click")
        End Try

    End Sub

    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Try

            SetMessage(lblStatus, "", Brushes.Blue)

            ' Closing raises Closed, where pdfSpace_Closed writes the view settings.
            Me.Close()

        Catch ex As Exception
            ErrLog(lblStatus, ex, "mnuClose_Click")
        End Try

    End Sub

    ''' <summary>
    ''' 検索実行
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Search()

        Try

            SetMessage(lblStatus, "", Brushes.Blue)

            ' False keeps an already built tree and its checks. The pane is then widened to 332
            ' and tab 0 is selected, so the name box is ready for input.
            InitSearchSetting(False)
            grdSearch.MinWidth = 332
            grdSearch.Width = New GridLength(332)
            tabSearch.SelectedIndex = 0
            txtSearchName.Focus()
            grdSpliter.IsEnabled = True

        Catch ex As Exception
            ErrLog(lblStatus, ex, "Search")
        End Try

    End Sub

    Private Sub mnuSearch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Search()
    End Sub

    Private Sub tolSearch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Search()
    End Sub

    ''' <summary>
    ''' Pdfファイルの追加
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Add()

        Try

            SetMessage(lblStatus, "", Brushes.Blue)

            ' ファイルを開くダイアログ
            Dim objDlg As New Microsoft.Win32.OpenFileDialog()
            ' The dialog is restricted to *.pdf. Only a confirmed choice reaches PdfAdd, which
            ' receives the single selected file.
            objDlg.FileName = ""
            objDlg.DefaultExt = "*" & ExtOfPdf
            objDlg.Filter = NameOfPdf & "|*" & ExtOfPdf
            ' ファイル選択ダイアログを開く
            If objDlg.ShowDialog() = True Then
                Me.Show()
                PdfAdd(Me, objDlg.FileName)
                SetPrintEnable(Me, False)
            End If

        Catch ex As Exception
            ErrLog(lblStatus, ex, "Add")
        End Try

    End Sub

    Private Sub mnuAdd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Add()
    End Sub

    Private Sub tolAdd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Add()
    End Sub

    ''' <summary>
    ''' Pdf選択行を１つ上に上げる
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Up()

        Try

            ' エラー文字をクリア
            SetMessage(lblStatus, "", Brushes.Blue)

            Dim aryCheckArray As ArrayList
            ' At least one row must be checked. Otherwise the status line names the command and
            ' nothing moves.
            aryCheckArray = GetCheckedListItems(lstFile, True)
            If aryCheckArray.Count = 0 Then
                SetMessage(lblStatus, String.Format(My.Resources.M_NotRowSelect, CmdUp), Brushes.Blue)
                Return
            End If

            ' ファイル一覧をリストに展開
            Dim lstNow As List(Of String)

            Dim strTmp As String
            lstNow = New List(Of String)
            ' The key order of dicPdfList stands for the list order. The whole move is done on
            ' this list of keys and then replayed into a new dictionary.
            For Each strTmp In dicPdfList.Keys
                lstNow.Add(strTmp)
            Next

            Dim lstNew As ArrayList
            Dim lstCurrentList As ArrayList
            Dim drvTmp As DataRowView
            lstCurrentList = New ArrayList
            lstNew = New ArrayList

            ' Counts how many checked rows have been handled. A row whose index is not above that
            ' count is already packed at the top and cannot rise: with A and B checked in A,B,C, A
            ' gets 0 and B gets 1, so neither moves.
            Dim intLastMoveIndex As Integer = 0

            ' 移動先のインデックスを算出
            For Each drvTmp In aryCheckArray
                Dim strRowKey As String = FilePath(drvTmp("ParentFolder"), drvTmp("Name"))
                lstCurrentList.Add(strRowKey)
                ' Each target is one above the row's current index, computed before any key is
                ' removed.
                If lstNow.IndexOf(strRowKey) > intLastMoveIndex Then
                    lstNew.Add(lstNow.IndexOf(strRowKey) - 1)
                Else
                    lstNew.Add(lstNow.IndexOf(strRowKey))
                End If
                intLastMoveIndex += 1
            Next

            ' ファイルの位置を変更
            For Each strOneRow As String In lstCurrentList
                lstNow.Remove(strOneRow)
            Next

            ' Keys go back in the same top-down order their targets were computed, lowest index
            ' first, so later targets are not shifted. With A,B,C,D and A and C checked, A stays
            ' at 0 and C goes in at 1, giving A,C,B,D.
            For Each drvTmp In aryCheckArray
                Dim strRowKey = FilePath(drvTmp("ParentFolder"), drvTmp("Name"))
                lstNow.Insert(CInt(lstNew(aryCheckArray.IndexOf(drvTmp))), strRowKey)
            Next

            ' The new dictionary is filled in the new key order but reuses the same clsFileData
            ' objects, so clearing dicPdfList below does not lose them.
            Dim dicNowDictionary As New Dictionary(Of String, clsFileData)
            Dim clsTmp As clsFileData

            ' 新しいハッシュテーブル用の変数を作成
            For Each strKey As String In lstNow
                clsTmp = dicPdfList.Item(strKey)
                ' Sets bolCheck to True only for the keys that were moved and to False for all
                ' others.
                clsTmp.bolCheck = lstCurrentList.Contains(strKey)
                dicNowDictionary.Add(strKey, clsTmp)
            Next

            ' テーブル初期化
            Me.tblListData.Rows.Clear()
            dicPdfList.Clear()

            ' リスト再表示
            PdfAddListView(Me, dicNowDictionary)
            bolEdit = True

        Catch ex As Exception
            ErrLog(lblStatus, ex, "Up")
        End Try

    End Sub

    Private Sub mnuUp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Up()
    End Sub

    Private Sub tolUp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Up()
    End Sub

    ''' <summary>
    ''' Pdf選択行を１つ下げる
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Down()

        Try

            ' エラー文字をクリア
            SetMessage(lblStatus, "", Brushes.Blue)

            Dim aryCheckArray As ArrayList
            aryCheckArray = GetCheckedListItems(lstFile, True)
            If aryCheckArray.Count = 0 Then
                SetMessage(lblStatus, String.Format(My.Resources.M_NotRowSelect, CmdDown), Brushes.Blue)
                Return
            End If

            ' ファイル一覧をリストに展開
            Dim lstNow As List(Of String)
            Dim strTmp As String
            lstNow = New List(Of String)
            For Each strTmp In dicPdfList.Keys
                lstNow.Add(strTmp)
            Next

            Dim lstNew As ArrayList
            Dim lstCurrentList As ArrayList

            Dim row As DataRowView
            lstCurrentList = New ArrayList
            lstNew = New ArrayList

            ' Mirror of Up. Rows are taken from the bottom, and a row can only move down while its
            ' index is below intLastMoveIndex. With A,B,C,D and B and D checked, D gets 3 and
            ' stays in place, then B gets 2.
            Dim intLastMoveIndex As Integer = lstFile.Items.Count - 1

            ' 移動先のインデックスを算出
            For intIndex As Integer = aryCheckArray.Count - 1 To 0 Step -1

                row = aryCheckArray(intIndex)
                Dim strRowKey As String = FilePath(row("ParentFolder"), row("Name"))

                lstCurrentList.Add(strRowKey)
                If lstNow.IndexOf(strRowKey) < intLastMoveIndex Then
                    lstNew.Add(lstNow.IndexOf(strRowKey) + 1)
                Else
                    lstNew.Add(lstNow.IndexOf(strRowKey))
                End If
                intLastMoveIndex -= 1
            Next

            ' ファイルの位置を変更
            For Each strOneRow As String In lstCurrentList
                lstNow.Remove(strOneRow)
            Next

            ' lstNew was filled bottom-up, so it is read in reverse to pair each row, taken
            ' top-down, with its target. In the example, B is inserted at 2 into A,C giving A,C,B,
            ' then D at 3 giving A,C,B,D.
            For Each row In aryCheckArray
                Dim strRowKey As String = FilePath(row("ParentFolder"), row("Name"))
                lstNow.Insert(CInt(lstNew(lstNew.Count - aryCheckArray.IndexOf(row) - 1)), strRowKey)
            Next

            Dim dicNowDictionary As New Dictionary(Of String, clsFileData)

            Dim clsTmp As clsFileData
            For Each strKey As String In lstNow
                clsTmp = dicPdfList.Item(strKey)
                clsTmp.bolCheck = lstCurrentList.Contains(strKey)
                dicNowDictionary.Add(strKey, clsTmp)
            Next

            ' テーブル初期化
            Me.tblListData.Rows.Clear()
            dicPdfList.Clear()

            ' ハッシュテーブルに格納された状態からgridに印字する
            PdfAddListView(Me, dicNowDictionary)
            bolEdit = True

        Catch ex As Exception
            ErrLog(lblStatus, ex, "Down")
        End Try

    End Sub

    Private Sub mnuDown_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Down()
    End Sub

    Private Sub tolDown_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Down()
    End Sub

    ''' <summary>
    ''' Pdf選択行を削除
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Delete()

        Try

            ' エラー文字をクリア
            SetMessage(lblStatus, "", Brushes.Blue)

            Dim aryCheckArray As ArrayList
            aryCheckArray = GetCheckedListItems(lstFile, True)
            If aryCheckArray.Count = 0 Then
                SetMessage(lblStatus, String.Format(My.Resources.M_NotRowSelect, CmdDelete), Brushes.Blue)
                Return
            End If

            Dim strKey As String
            ' The key is taken before the row is deleted, while its values can still be read.
            For Each drvTmp As DataRowView In aryCheckArray
                strKey = FilePath(drvTmp("ParentFolder"), drvTmp("Name"))
                ' テーブル内容から削除
                drvTmp.Delete()
                ' ハッシュテーブルからも削除
                If dicPdfList.ContainsKey(strKey) Then
                    dicPdfList.Remove(strKey)
                End If
            Next
            ' Copied so that a file added later goes to the end, as its row does, and not into a
            ' removed key's place.
            dicPdfList = New Dictionary(Of String, clsFileData)(dicPdfList)
            bolEdit = True

            SetPrintEnable(Me, False)

        Catch ex As Exception
            ErrLog(lblStatus, ex, "Delete")
        End Try

    End Sub

    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Delete()
    End Sub

    Private Sub tolDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Delete()
    End Sub

    ''' <summary>
    ''' Pdfをexeでアドビソフトを開く
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Adobe()

        Try

            ' エラー文字をクリア
            SetMessage(lblStatus, "", Brushes.Blue)

            Dim aryCheckArray As ArrayList
            ' Takes the Key column of each checked row and passes all the paths at once to
            ' OpenPdf.
            aryCheckArray = GetCheckedListItems(lstFile, False)

            If aryCheckArray.Count = 0 Then
                SetMessage(lblStatus, My.Resources.M_ListNoSelected, Brushes.Blue)
                Return
            End If

            Dim aryPdfArray As New ArrayList
            Dim drvTmp As DataRowView
            Dim strKey As String
            For Each drvTmp In aryCheckArray
                strKey = drvTmp.Row("Key")
                aryPdfArray.Add(strKey)
            Next

            ' アドビを呼び出す（複数pdf）
            OpenPdf(Me, aryPdfArray)

        Catch ex As Exception
            ErrLog(lblStatus, ex, "Adobe")
        End Try

    End Sub

    Private Sub mnuView_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Adobe()
    End Sub

    Private Sub tolAdobe_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Adobe()
    End Sub

    ''' <summary>
    ''' チェックされているpdfを印刷
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Print()

        Try

            ' エラー文字をクリア
            SetMessage(lblStatus, "", Brushes.Blue)

            ' 選択されてたファイルを特定
            Dim aryCheckArray As ArrayList
            aryCheckArray = GetCheckedListItems(lstFile, False)
            If aryCheckArray.Count = 0 Then
                SetMessage(lblStatus, My.Resources.M_ListNoSelected, Brushes.Blue)
                Return
            End If

            ' Only the checked entries, in list order, go to the print dialog. A Key missing from
            ' dicPdfList throws and is reported through ErrLog.
            Dim dicPdfPrints As New Dictionary(Of String, clsFileData)

            ' 印刷対象pdfをhashtableに格納
            Dim strKey As String
            For Each drvTmp As DataRowView In aryCheckArray
                strKey = drvTmp.Row("Key")
                dicPdfPrints.Add(strKey, dicPdfList(strKey))
            Next

            ' 印刷画面を起動
            Dim objPrint As New pdfPrint(dicPdfPrints, txtSearchName.Height)
            ' The dialog is modal, so this handler waits until it is closed.
            objPrint.ShowDialog()

        Catch ex As Exception
            ErrLog(lblStatus, ex, "Print")
        End Try

    End Sub

    Private Sub mnuPrint_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Print()
    End Sub

    Private Sub tolPrinter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Print()
    End Sub

    ''' <summary>
    ''' 設定ダイアログ表示
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnuSetting_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Try

            SetMessage(lblStatus, "", Brushes.Blue)

            Dim objSetting As New pdfSpaceSetting
            objSetting.ShowDialog()
            ' New selector instances are assigned after the modal dialog closes, so WPF chooses
            ' the item container styles again and any changed settings can show in the existing
            ' rows. The arguments are the same as in the constructor.
            lstFile.ItemContainerStyleSelector = New StockListItemStyleSelector(mnuFileList, cnvFileListColor, txtSearchName.Height)
            lstThumbnail.ItemContainerStyleSelector = New StockListItemStyleSelector(mnuFileList, cnvFileListColor, intThumbnailSize)
            lstSearchList.ItemContainerStyleSelector = New StockListItemStyleSelector(mnuSearchList, Nothing, txtSearchName.Height)
            lstSearchThumbnail.ItemContainerStyleSelector = New StockListItemStyleSelector(mnuSearchList, Nothing, intSearchThumbnailSize)

        Catch ex As Exception
            ErrLog(lblStatus, ex, "mnuSetting_Click")
        End Try

    End Sub

    ''' <summary>
    ''' アバウト表示
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnuAbout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Try

            SetMessage(lblStatus, "", Brushes.Blue)

            Dim objAbout As New AboutBox
            objAbout.ShowDialog()

        Catch ex As Exception
            ErrLog(lblStatus, ex, "mnuAbout_Click")
        End Try

    End Sub

    ''' <summary>
    ''' Pathから検索で使うためのTreeviewItemを作成する関数
    ''' (指定したpath以下１つのフォルダを検索対象のチェックボックスをつけて展開する関数)
    ''' </summary>
    ''' <param name="bolForce">
    ''' ・False 何度も呼ばれるときは、最初の1回目のみ処理を行う。
    ''' ・True  何度も呼ばれるときは、その都度情報を最新にする。
    ''' </param>
    ''' <remarks></remarks>
    Private Sub InitSearchSetting(ByVal bolForce As Boolean)

        ' Tree built below: a root (SearchPlace) holding Desktop and Documents check boxes and a
        ' local-fixed-drives node. Under that node there is one node per fixed drive, with a
        ' (root) box and a box per top-level folder. Each box's Tag holds the path that
        ' GetSearchPlaceSetting collects.
        Dim tviSearchPlace As TreeViewItem
        Dim chkFolder As CheckBox
        Dim aryDrives As String()
        Dim strOneDrive As String
        Dim itmDrive As DriveInfo

        Dim strParentFolderName As String

        Dim itmDriveTreeView As TreeViewItem
        Dim chkDrive As CheckBox

        Dim chkFolderList As CheckBox

        Try

            ' 作成済みなら作成しなおさない
            If bolInitSearchSetting = True Then
                ' With bolForce True, the tree is cleared and rebuilt, which drops all current
                ' check marks.
                If bolForce = False Then
                    Return
                End If
            End If

            ' 一旦treeview全削除
            treFolder.Items.Clear()

            ' 検索場所:treeviewにコピー
            ' 先頭ノード作成
            itmSearchPlaceRoot = New TreeViewItem
            itmSearchPlaceRoot.Header = My.Resources.SearchPlace
            itmSearchPlaceRoot.IsExpanded = True

            ' デスクトップフォルノード
            chkFolder = New CheckBox
            chkFolder.Content = Path.GetFileName(My.Resources.NameDesktop)
            chkFolder.Foreground = Brushes.Green
            ' The Content shows a name from resources, but the Tag holds the real desktop path
            ' from the system, and only the Tag is searched.
            chkFolder.Tag = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
            itmSearchPlaceRoot.Items.Add(chkFolder)

            ' マイドキュメントフォルダノード
            chkFolder = New CheckBox
            chkFolder.Content = Path.GetFileName(My.Resources.NameMyDocument)
            chkFolder.Foreground = Brushes.Green
            chkFolder.Tag = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            itmSearchPlaceRoot.Items.Add(chkFolder)

            ' ローカルドライブフォルノード
            tviSearchPlace = New TreeViewItem
            tviSearchPlace.Header = My.Resources.NameLoacalFixedDrive
            tviSearchPlace.IsExpanded = True

            ' ドライブ分ループ
            aryDrives = Directory.GetLogicalDrives()
            For Each strOneDrive In aryDrives

                ' The drive root loses its trailing backslash, so "C:\" becomes "C:". That form is
                ' used both as the header and in the menu Tags.
                strParentFolderName = strOneDrive
                If strParentFolderName.EndsWith("\") Then
                    strParentFolderName = strParentFolderName.Substring(0, strParentFolderName.Length - 1)
                End If

                Dim intIndex As Integer
                ' A new context menu is made for every logical drive, before the fixed-drive test.
                ' Each of its items carries this drive in its Tag, so ctxMenuDrive_Click knows
                ' which drive to act on.
                mnuDrive = New ContextMenu
                For intIndex = 0 To strDriveContext.Count - 1
                    If strDriveContext(intIndex) = "-" Then
                        Dim mnuSeparator As New Separator
                        mnuDrive.Items.Add(mnuSeparator)
                    Else
                        Dim mnuTmp As New MenuItem
                        mnuTmp.Header = "ローカルディスク(" + strParentFolderName + ")" + strDriveContext(intIndex)
                        mnuTmp.Tag = strParentFolderName + "|" + strDriveContextKey(intIndex)
                        AddHandler mnuTmp.Click, AddressOf ctxMenuDrive_Click
                        mnuDrive.Items.Add(mnuTmp)
                    End If
                Next

                itmDrive = New DriveInfo(strOneDrive)
                ' Only fixed drives are listed; removable, network and optical drives are skipped.
                If itmDrive.DriveType = DriveType.Fixed Then

                    ' ドライブノード
                    itmDriveTreeView = New TreeViewItem
                    itmDriveTreeView.Header = strParentFolderName.ToUpper
                    chkDrive = New CheckBox
                    chkDrive.Content = "(root)"
                    chkDrive.Foreground = Brushes.Green
                    ' The (root) box searches the drive in its "C:" form, without the backslash.
                    chkDrive.Tag = strParentFolderName
                    chkDrive.ContextMenu = mnuDrive
                    itmDriveTreeView.Items.Add(chkDrive)

                    ' ドライブ配下のフォルダノード

                    Try

                        Dim aryFolders As String()
                        Dim strOneFolder As String
                        ' Only the first level of folders is listed. If it cannot be read, for
                        ' example when access is denied, the exception is swallowed and the drive
                        ' keeps just its (root) box.
                        aryFolders = Directory.GetDirectories(strOneDrive)

                        For Each strOneFolder In aryFolders
                            chkFolderList = New CheckBox
                            chkFolderList.Content = Path.GetFileName(strOneFolder)
                            chkFolderList.Foreground = Brushes.Green
                            chkFolderList.Tag = strOneFolder
                            chkFolderList.ContextMenu = mnuDrive
                            itmDriveTreeView.Items.Add(chkFolderList)
                        Next

                    Catch ex As Exception

                    End Try

                    itmDriveTreeView.ContextMenu = mnuDrive

                    ' ドライブmenuitemをローカルディスクにコピー
                    tviSearchPlace.Items.Add(itmDriveTreeView)
                End If
            Next

            itmSearchPlaceRoot.Items.Add(tviSearchPlace)
            treFolder.Items.Add(itmSearchPlaceRoot)

            ' Set only after the whole tree has been added, so a failure partway leaves it False
            ' and the next Search rebuilds the tree.
            bolInitSearchSetting = True

        Catch ex As Exception
            ErrLog(lblStatus, ex, "InitSearchSetting")
        End Try

    End Sub

    ''' <summary>
    ''' 検索実行
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SearchExecute()

        Try

            ' 初回検索時init
            If objFileSearch.tblListView IsNot Nothing Then
                ' Clears the previous results and log before a new search fills them, but only
                ' once clsSearch has created those tables.
                objFileSearch.tblListView.Rows.Clear()
            End If
            If objFileSearch.tblListLog IsNot Nothing Then
                objFileSearch.tblListLog.Rows.Clear()
            End If

            Dim aryExtension As ArrayList
            If Not txtSearchName.Text = "" Then
                ' Appends .pdf unless the name already ends in it, ignoring case: "report" becomes
                ' "report.pdf", while "A.PDF" stays as it is. The box text itself changes, so the
                ' user sees the full name.
                If txtSearchName.Text.EndsWith(ExtOfPdf, StringComparison.InvariantCultureIgnoreCase) = False Then
                    txtSearchName.Text += ExtOfPdf
                End If
            End If

            Dim aryPlace As New ArrayList
            ' Collects the Tags of every checked box in the tree. With none checked, the search
            ' does not start and a running search is not cancelled.
            GetSearchPlaceSetting(itmSearchPlaceRoot, aryPlace)
            If aryPlace.Count = 0 Then
                lblSearchStatus.Foreground = Brushes.Blue
                lblSearchStatus.Content = "検索場所を指定してください。"
                Return
            End If


            ' Only the .pdf extension is searched for.
            aryExtension = New ArrayList
            aryExtension.Add(ExtOfPdf)


            ' A search that is still running is cancelled before the new one starts on the same
            ' clsSearch object.
            If objFileSearch.IsBusy = True Then
                objFileSearch.SearchCancel()
            End If

            objFileSearch.SearchStart(aryPlace, txtSearchName.Text, aryExtension)

            ' Switches to the third tab, index 2, to show the search results.
            tabSearch.SelectedIndex = 2

        Catch ex As Exception
            ErrLog(lblStatus, ex, "SearchExecute")
        End Try

    End Sub

    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSearch.Click
        SearchExecute()
    End Sub

    ''' <summary>
    ''' 検索設定メニューから、検索するフォルダを再帰的に取得する関数
    ''' </summary>
    ''' <param name="itmParent"></param>
    ''' <param name="aryPlace"></param>
    ''' <remarks></remarks>
    Private Sub GetSearchPlaceSetting(ByVal itmParent As TreeViewItem, ByVal aryPlace As ArrayList)

        Try

            Dim itmSearchPlaceChild As Object
            Dim typSearchPlaceChild As Type
            Dim chkFolder As CheckBox
            Dim aryTags As String()
            Dim strTag As String

            ' Depth-first over the tree: TreeViewItems recurse, and checked CheckBoxes contribute
            ' their Tag. The Tag is split on "|", so one box may stand for several places. A path
            ' already collected is not added twice, so two boxes both tagged C: give one entry.
            For Each itmSearchPlaceChild In itmParent.Items
                typSearchPlaceChild = itmSearchPlaceChild.GetType
                If typSearchPlaceChild Is GetType(TreeViewItem) Then
                    GetSearchPlaceSetting(itmSearchPlaceChild, aryPlace)
                ElseIf typSearchPlaceChild Is GetType(CheckBox) Then
                    chkFolder = itmSearchPlaceChild
                    If chkFolder.IsChecked = True Then
                        aryTags = Split(chkFolder.Tag, "|")
                        For Each strTag In aryTags
                            If aryPlace.Contains(strTag) = False Then
                                aryPlace.Add(strTag)
                            End If
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            ErrLog(lblStatus, ex, "GetSearchPlaceSetting")
        End Try

    End Sub

    ''' <summary>
    ''' 検索結果のチェック行をリストに追加する
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SearchAdd()

        Try

            ' エラー文字をクリア
            SetMessage(lblStatus, "", Brushes.Blue)

            Dim aryCheckArray As ArrayList
            ' The checked rows of the search result list are passed unchanged to
            ' AddToListSearcResult.
            aryCheckArray = GetCheckedListItems(lstSearchList, True)
            If aryCheckArray.Count = 0 Then
                SetMessage(lblStatus, String.Format(My.Resources.M_NotRowSelect, CmdAdd), Brushes.Blue)
                Return
            End If

            AddToListSearcResult(Me, aryCheckArray)

        Catch ex As Exception
            ErrLog(lblStatus, ex, "SearchAdd")
        End Try

    End Sub

    Private Sub btnSearchAdd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSearchAdd.Click
        SearchAdd()
    End Sub

    Private Sub lstSearchList_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lstSearchList.MouseDoubleClick, lstSearchThumbnail.MouseDoubleClick

        Try

            SetMessage(lblStatus, "", Brushes.Blue)

            Dim drvRow As DataRowView
            ' A double-click toggles the check of every selected row in whichever view raised the
            ' event, since the list and the thumbnail view share this handler.
            For Each drvRow In CType(sender, ListView).SelectedItems
                If drvRow.Row("Check") = True Then
                    drvRow.Row("Check") = False
                Else
                    drvRow.Row("Check") = True
                End If
            Next

        Catch ex As Exception
            ErrLog(lblStatus, ex, "lstSearchList_MouseDoubleClick")
        End Try

    End Sub

    Private Sub lstFile_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lstFile.MouseDoubleClick, lstThumbnail.MouseDoubleClick

        Try

            SetMessage(lblStatus, "", Brushes.Blue)

            Dim drvRow As DataRowView
            ' The list or the thumbnail view that was double-clicked.
            For Each drvRow In CType(sender, ListView).SelectedItems
                If drvRow.Row("Check") = True Then
                    drvRow.Row("Check") = False
                Else
                    drvRow.Row("Check") = True
                End If
            Next

        Catch ex As Exception
            ErrLog(lblStatus, ex, "lstFile_MouseDoubleClick")
        End Try

    End Sub

    ''' <summary>
    ''' The tree and its check marks are kept, so the next Search shows them again.
    ''' </summary>
    Private Sub btnSearchClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSearchClose.Click
        ' 幅0
        grdSearch.MinWidth = 0
        grdSearch.Width = New GridLength(0)

        ' Spliterの移動禁止
        grdSpliter.IsEnabled = False

    End Sub

    Private Sub GridViewColumnHeader_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        ' Marks the event as handled, so a click on a column header goes no further up the element
        ' tree.
        e.Handled = True

    End Sub

    Private Sub txtSearchName_PreviewTextInput(ByVal sender As System.Object, ByVal e As System.Windows.Input.TextCompositionEventArgs) Handles txtSearchName.PreviewTextInput

        Try

            ' Rejects typed characters that cannot appear in a Windows file name and shows a
            ' message in the search status. Any other text passes.
            Select Case e.Text
                Case "\", "/", ":", "*", "?", """", "<", ">", "|"
                    lblSearchStatus.Foreground = Brushes.Blue
                    lblSearchStatus.Content = "ファイル名に\/:*?""<>|は使えません。"
                    e.Handled = True
            End Select

        Catch ex As Exception

        End Try

    End Sub

    Private Sub chkSearchImage_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkSearchImage.Click

        ' Only switching to thumbnails asks clsSearch to render them. Switching back just brings
        ' the list forward.
        If chkSearchImage.IsChecked = True Then
            SetSearchListMode(numListMode.Thumbnail)
            objFileSearch.PdfThumbnailView(numListMode.Thumbnail)
        Else
            SetSearchListMode(numListMode.FileList)
        End If

    End Sub

    Private Sub menuThumbnail_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Thumbnail(True)
    End Sub

    Private Sub menuThumbnail_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Thumbnail(False)
    End Sub

    Private Sub tolThumbnail_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' The toolbar button flips between modes using bytListMode, the last mode set by
        ' SetListMode.
        Select Case bytListMode
            Case numListMode.FileList
                Thumbnail(True)
            Case numListMode.Thumbnail
                Thumbnail(False)
        End Select

    End Sub

    ''' <summary>
    ''' Pdfサムネイル表示
    ''' </summary>
    ''' <param name="bolThumbnail">
    ''' True  サムネイル表示
    ''' False リスト表示
    ''' </param>
    ''' <remarks></remarks>
    Private Sub Thumbnail(ByVal bolThumbnail As Boolean)

        ' Thumbnails are produced each time the view is switched on, by
        ' clsFunction.PdfThumbnailView on this window.
        If bolThumbnail Then
            SetListMode(numListMode.Thumbnail)
            clsFunction.PdfThumbnailView(Me)
        Else
            SetListMode(numListMode.FileList)
        End If

    End Sub

    ''' <summary>
    ''' Preview表示
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub menuPreview_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Preview(True)
    End Sub

    Private Sub menuPreview_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Preview(False)
    End Sub

    Private Sub tolPreview_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Toggles from the stored state. Preview updates the menu check, so the button and the
        ' menu stay in step.
        Preview(Not bolPreview)
    End Sub

    ''' <summary>
    ''' Preview表示
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PreviewLoad()

        Try

            ' エラー文字をクリア
            SetMessage(lblStatus, "", Brushes.Blue)

            ' プレビュー状態かつ前回のPdfと異なる場合
            If bolPreview = True AndAlso strPreviewdPdf <> strSelectedPdf Then

                ' Reached only when the pane is shown and the selection differs from what was last
                ' loaded, so reselecting the same file does nothing.
                Dim strPdfPath As String = ""

                ' Pdfコピー
                If strSelectedPdf <> "" AndAlso File.Exists(strSelectedPdf) Then
                    ' The selected file is copied to a new temp name under strWorkPath with .pdf
                    ' appended, and the copy is shown, not the original. With no selection or a
                    ' missing file, strPdfPath stays empty and DoPreview receives "".
                    strPdfPath = GetTempPathName(strWorkPath)
                    strPdfPath &= ExtOfPdf
                    File.Copy(strSelectedPdf, strPdfPath)
                End If

                ' ビューア起動
                prvPdf.DoPreview(strPdfPath)

                ' Remembers the original path, not the copy, because this value is compared with
                ' strSelectedPdf.
                strPreviewdPdf = strSelectedPdf

                Thread.Sleep(10)

            End If

        Catch ex As Exception
            ErrLog(lblStatus, ex, "Preview")
        End Try

    End Sub

    ''' <summary>
    ''' Preview表示設定
    ''' </summary>
    ''' <param name="bolSet">
    ''' True  = 表示
    ''' False = 非表示
    ''' </param>
    ''' <remarks></remarks>
    Private Sub Preview(ByVal bolSet As Boolean)

        Try

            ' エラー文字をクリア
            SetMessage(lblStatus, "", Brushes.Blue)

            If bolSet Then

                ' Shown 300 wide with a minimum of 10. Hiding sets both the width and the minimum
                ' to 0.
                grdPreview.MinWidth = 10
                grdPreview.Width = New GridLength(300)
                grdPreviewSpliter.IsEnabled = True

            Else
                ' 幅0
                grdPreview.MinWidth = 0
                grdPreview.Width = New GridLength(0)

                prvPdf.Unload()
                ' Forgotten with the unload, so showing the pane again loads the selection anew.
                strPreviewdPdf = ""
                grdPreviewSpliter.IsEnabled = False

            End If

            ' bolPreview is set before PreviewLoad, which checks it: showing the pane loads the
            ' current selection, and hiding it skips loading.
            bolPreview = bolSet

            mnuPreview.IsChecked = bolSet

            PreviewLoad()

        Catch ex As Exception
            ErrLog(lblStatus, ex, "Preview")
        End Try

    End Sub

    ''' <summary>
    ''' リスト選択変更時処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lstFile_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstFile.SelectionChanged

        Try

            If lstFile.SelectedItems.Count > 0 Then

                ' Only the first selected row drives the preview and the info panel. Its path is
                ' built by joining the folder and the name with a backslash.
                Dim drvRow As DataRowView = lstFile.SelectedItems(0)
                Dim strParenetFolder As String = drvRow("ParentFolder")
                Dim strFileName As String = drvRow("Name")

                strSelectedPdf = strParenetFolder & "\" & strFileName

            Else

                strSelectedPdf = ""

            End If

            PreviewLoad()

            SetPdfInfo()

        Catch ex As Exception
            ErrLog(lblStatus, ex, "lstFile_SelectionChanged")
        End Try

    End Sub

    ''' <summary>
    ''' 選択Pdfのインフォメーションをセット
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetPdfInfo()

        Try

            ' エラー文字をクリア
            SetMessage(lblStatus, "", Brushes.Blue)

            ' Every label is cleared first, so nothing stale stays when the panel is hidden, the
            ' file is gone, or GetPdfInfo returns False.
            lblFile.Content = ""
            lblTitle.Content = ""
            lblAuthor.Content = ""
            lblSubTitle.Content = ""
            lblKeyword.Content = ""
            lblCreateDate.Content = ""
            lblUpdateDate.Content = ""
            lblApplication.Content = ""
            lblPdfConverter.Content = ""
            lblPdfVersion.Content = ""
            lblPlace.Content = ""
            lblFileSize.Content = ""
            lblPageSize.Content = ""
            lblPageNum.Content = ""

            ' Pdfインフォメーション表示がTrueでファイルが存在するときのみ
            If bolPdfInfo = True AndAlso File.Exists(strSelectedPdf) Then

                ' File.Exists is False for an empty path, so with no selection the labels stay
                ' blank.
                Dim objPdfInfo As New PdfInfo

                ' 選択Pdfのインフォメーション取得
                If clsPdfInfo.GetPdfInfo(strSelectedPdf, objPdfInfo) = True Then

                    ' インフォメーション表示
                    lblFile.Content = "[ファイル]" & objPdfInfo.strFile
                    lblTitle.Content = "[タイトル]" & objPdfInfo.strTitle
                    lblAuthor.Content = "[作成者]" & objPdfInfo.strAuthor
                    lblSubTitle.Content = "[サブタイトル]" & objPdfInfo.strSubTitle
                    lblKeyword.Content = "[キーワード]" & objPdfInfo.strKeyword
                    lblCreateDate.Content = "[作成日]" & objPdfInfo.strCreateDate
                    lblUpdateDate.Content = "[更新日]" & objPdfInfo.strUpdateDate
                    lblApplication.Content = "[アプリケーション]" & objPdfInfo.strApplication
                    lblPdfConverter.Content = "[PDF変換]" & objPdfInfo.strPdfConverter
                    lblPdfVersion.Content = "[PDFのバージョン]" & objPdfInfo.strPdfVersion
                    lblPlace.Content = "[場所]" & objPdfInfo.strPlace
                    lblFileSize.Content = "[ファイルサイズ]" & objPdfInfo.strFileSize
                    lblPageSize.Content = "[ページサイズ]" & objPdfInfo.strPageSize
                    lblPageNum.Content = "[ページ数]" & objPdfInfo.strPageNum

                End If

            End If

        Catch ex As Exception
            ErrLog(lblStatus, ex, "SetPdfView")
        End Try

    End Sub

    Private Sub menuPdfInfo_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        PdfInfo(True)
    End Sub

    Private Sub menuPdfInfo_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        PdfInfo(False)
    End Sub

    Private Sub tolPdfInfo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        PdfInfo(Not bolPdfInfo)
    End Sub

    ''' <summary>
    ''' Pdfインフォメーション表示設定
    ''' </summary>
    ''' <param name="bolSet">
    ''' True  = 表示
    ''' False = 非表示
    ''' </param>
    ''' <remarks></remarks>
    Private Sub PdfInfo(ByVal bolSet As Boolean)

        Try

            ' エラー文字をクリア
            SetMessage(lblStatus, "", Brushes.Blue)

            If bolSet Then

                ' The info panel is 70 high with a minimum of 20. Hiding it sets the height to 0
                ' and locks the splitter.
                grdPdfInfo.MinHeight = 20
                grdPdfInfo.Height = New GridLength(70)
                grdListSpliter.IsEnabled = True

            Else
                ' 幅0
                grdPdfInfo.MinHeight = 0
                grdPdfInfo.Height = New GridLength(0)
                grdListSpliter.IsEnabled = False

            End If

            bolPdfInfo = bolSet

            mnuPdfInfo.IsChecked = bolSet

            ' Refreshes at once, filling the labels when the panel is shown and clearing them when
            ' it is hidden.
            SetPdfInfo()

        Catch ex As Exception
            ErrLog(lblStatus, ex, "PdfInfo")
        End Try

    End Sub

    ''' <summary>
    ''' 終了時に表示状態を保存し、次回の起動時に戻す
    ''' </summary>
    Private Sub pdfSpace_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' These three flags are read back at start: Preview in the constructor, Thumbnail and Info
        ' in pdfSpace_Loaded.
        My.Settings.Thumbnail = bolThumbnail
        My.Settings.Preview = bolPreview
        My.Settings.Info = bolPdfInfo
        My.Settings.Save()
    End Sub

    Private Sub btnInfoClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnInfoClose.Click
        ' Closing from the panel goes through PdfInfo, so the menu check and the saved state
        ' follow.
        PdfInfo(False)
    End Sub

End Class
