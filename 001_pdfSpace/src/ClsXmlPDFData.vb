''' <summary>
''' Saves a dictionary of file records to an XML file and rebuilds it from that file. SaveFilesInfo
''' writes one File element per dictionary value under a Files root, both in the nspApp namespace,
''' with Folder, Name, Size, UpdateDate and Memo as attributes that carry no namespace.
''' LoadFilesInfo reads the same shape back and rebuilds each key from folder and name. Neither
''' method throws: each returns False and puts the message in strError.
''' </summary>
Public Class clsXmlPdfData
    'DocumentのNameSpace
    Private nspApp As XNamespace = "http://pdftool.example/pdfTool"
    'ドキュメントの構造特定用の定数宣言
    Private Const elmFiles As String = "Files"
    Private Const atbData As String = "u"
    Private Const elmFile As String = "File"
    Private Const atbFolder As String = "Folder"
    Private Const atbName As String = "Name"
    Private Const atbSize As String = "Size"
    Private Const atbUpdateDate As String = "UpdateDate"
    Private Const atbMemo As String = "Memo"

    '画面情報をXMLに保存する(Write)
    Public Function SaveFilesInfo(ByVal strSavePath As String, ByVal dicPdfList As Dictionary(Of String, clsFileData), ByRef strError As String) As Boolean
        Try
            ' Only the dictionary values are written and the keys are dropped, so the load side
            ' has to derive them again; the DateTime goes through XAttribute, which writes it in
            ' XML date format rather than in the current culture's.
            Dim xmlDoc As New XElement(nspApp + elmFiles, From dicFiles In dicPdfList.Values Select New XElement(nspApp + elmFile, New XAttribute(atbFolder, dicFiles.strParentFolder), _
                                                                                                New XAttribute(atbName, dicFiles.strName), _
                                                                                                New XAttribute(atbSize, dicFiles.strSize), _
                                                                                                New XAttribute(atbUpdateDate, dicFiles.datUpdateDate), _
                                                                                                New XAttribute(atbMemo, dicFiles.strMemo)))

            xmlDoc.Save(strSavePath)
            Return True
        Catch ex As Exception
            strError = ex.Message
            Return False
        End Try
    End Function
    '画面情報をXMLから取得する(Read)
    Public Function LoadFilesInfo(ByVal strLoadPath As String, ByRef dicPdfList As Dictionary(Of String, clsFileData), ByRef strError As String) As Boolean
        Try
            ' The dictionary is replaced before anything else, so a missing file hands the caller
            ' an empty one, and an exception partway through the loop leaves the records added
            ' before it.
            dicPdfList = New Dictionary(Of String, clsFileData)
            If Not IO.File.Exists(strLoadPath) Then
                strError = String.Format(My.Resources.M_PdfLnkNotExist, strLoadPath)
                Return False
            End If
            Dim xmlDoc As XDocument = XDocument.Load(strLoadPath)
            ' Elements on the document matches only a root named Files in nspApp, so any other
            ' root yields no rows and the load returns True with an empty dictionary.
            Dim qryFileList = From xmlList In xmlDoc.Elements(nspApp + elmFiles).Elements(nspApp + elmFile) _
                              Select Folder = CStr(xmlList.Attribute(atbFolder)), Name = CStr(xmlList.Attribute(atbName)), _
                                     Size = CStr(xmlList.Attribute(atbSize)), UpdateDate = CStr(xmlList.Attribute(atbUpdateDate)), _
                                     Memo = CStr(xmlList.Attribute(atbMemo))
            For Each cfileinfo In qryFileList
                Dim fileinfo As New clsFileData
                ' bolCheck is not kept in the XML, so every loaded record starts unchecked.
                fileinfo.bolCheck = False
                fileinfo.strParentFolder = cfileinfo.Folder
                fileinfo.strName = cfileinfo.Name
                fileinfo.strSize = cfileinfo.Size
                ' CDate throws on text it cannot parse, which ends the whole load in the Catch
                ' below.
                fileinfo.datUpdateDate = CDate(cfileinfo.UpdateDate)
                fileinfo.strMemo = cfileinfo.Memo
                Dim strKey As String = clsFunction.FilePath(fileinfo.strParentFolder, fileinfo.strName)
                ' Add throws on a duplicate key, so two File elements with the same folder and
                ' name make the load fail.
                dicPdfList.Add(strKey, fileinfo)
            Next cfileinfo
            Return True
        Catch ex As Exception
            strError = ex.Message & "(" & strLoadPath & ")"
            Return False
        End Try
    End Function
End Class
