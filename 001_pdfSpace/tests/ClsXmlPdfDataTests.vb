Imports System.IO
Imports pdfSpace

''' <summary>
''' The .pdflnk list: written by SaveFilesInfo and read back by LoadFilesInfo.
''' </summary>
Public Class ClsXmlPdfDataTests

    ''' <summary>
    ''' A random name in the temp folder, ending in the given extension, so tests do not share a
    ''' file.
    ''' </summary>
    Private Shared Function TempPath(ByVal strName As String) As String
        Return Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & strName)
    End Function

    <Fact>
    Public Sub SavedListLoadsBackKeyedByFilePath()
        Dim strLnk As String = TempPath(".pdflnk")
        Dim objFile As New clsFileData
        objFile.strParentFolder = "C:\資料\2024"
        objFile.strName = "見積書.pdf"
        objFile.strSize = "12 KB"
        objFile.datUpdateDate = New Date(2024, 5, 6, 7, 8, 9)
        objFile.strMemo = "先方確認済み"
        Dim dicSave As New Dictionary(Of String, clsFileData)
        ' Keyed the way the loaded dictionary is expected to be: folder and name joined by
        ' FilePath.
        dicSave.Add(clsFunction.FilePath(objFile.strParentFolder, objFile.strName), objFile)

        Dim strError As String = ""
        ' strError is the assert message, so a failed save shows its reason.
        Assert.True(New clsXmlPdfData().SaveFilesInfo(strLnk, dicSave, strError), strError)

        Dim dicLoad As Dictionary(Of String, clsFileData) = Nothing
        Assert.True(New clsXmlPdfData().LoadFilesInfo(strLnk, dicLoad, strError), strError)
        ' Deleted before the asserts, so a failure leaves no file.
        File.Delete(strLnk)

        Dim objLoaded As clsFileData = Assert.Single(dicLoad.Values)
        Assert.Equal("C:\資料\2024\見積書.pdf", Assert.Single(dicLoad.Keys))
        Assert.Equal("C:\資料\2024", objLoaded.strParentFolder)
        Assert.Equal("見積書.pdf", objLoaded.strName)
        Assert.Equal("12 KB", objLoaded.strSize)
        ' The update time must come back exact to the second.
        Assert.Equal(New Date(2024, 5, 6, 7, 8, 9), objLoaded.datUpdateDate)
        Assert.Equal("先方確認済み", objLoaded.strMemo)
        Assert.False(objLoaded.bolCheck)
    End Sub

    <Fact>
    Public Sub MissingListFileIsRefusedWithItsPath()
        Dim strLnk As String = TempPath(".pdflnk")
        Dim dicLoad As Dictionary(Of String, clsFileData) = Nothing
        Dim strError As String = ""

        Assert.False(New clsXmlPdfData().LoadFilesInfo(strLnk, dicLoad, strError))

        ' The message is the resource text formatted with the list path; Contains and NotEqual
        ' also confirm that the path was placed inside further text.
        Assert.Equal(String.Format(Global.pdfSpace.My.Resources.M_PdfLnkNotExist, strLnk), strError)
        Assert.Contains(strLnk, strError)
        Assert.NotEqual(strLnk, strError)
        ' Even on failure the out dictionary is created empty, not left Nothing.
        Assert.Empty(dicLoad)
    End Sub

    <Fact>
    Public Sub ListNamingOnePathTwiceIsRefused()
        Dim strLnk As String = TempPath(".pdflnk")
        ' The two Folder values differ only by a trailing backslash, and both join with the name
        ' to the same path, C:\a\b.pdf.
        File.WriteAllText(strLnk, _
            "<Files xmlns=""http://pdftool.example/pdfTool"">" & _
            "<File Folder=""C:\a\"" Name=""b.pdf"" Size=""1 KB"" UpdateDate=""2024-01-02T03:04:05"" Memo="""" />" & _
            "<File Folder=""C:\a"" Name=""b.pdf"" Size=""1 KB"" UpdateDate=""2024-01-02T03:04:05"" Memo="""" />" & _
            "</Files>")
        Dim dicLoad As Dictionary(Of String, clsFileData) = Nothing
        Dim strError As String = ""

        Dim bolResult As Boolean = New clsXmlPdfData().LoadFilesInfo(strLnk, dicLoad, strError)
        File.Delete(strLnk)

        Assert.False(bolResult)
        ' A refused load ends its message with the list file's path in parentheses.
        Assert.EndsWith("(" & strLnk & ")", strError)
    End Sub

End Class
