''' <summary>
''' Reads a PDF's document properties and page data into a PdfInfo through iTextSharp, which is
''' loaded at run time by reflection from the application folder. GetPdfInfo is the public entry: it
''' opens a PdfReader, takes its Info dictionary and passes values through the private formatters
''' for dates, version, file size and custom keys, then closes the reader. Any failure, from a
''' missing file or DLL to a parse error, returns False instead of throwing. In that case the
''' caller's PdfInfo may already be partly filled.
''' </summary>
Public Class clsPdfInfo

    ''' <summary>
    ''' Looked up only in the application's base directory; if the DLL is not there, GetPdfInfo
    ''' returns False before the PDF is opened.
    ''' </summary>
    Private Const DLL_ITEXTSHARP As String = "itextsharp.dll"

    ''' <summary>
    ''' Millimetres per point (25.4 / 72), used to turn page box sizes into mm.
    ''' </summary>
    Private Const dblPt2mm As Double = 0.352778
    ''' <summary>
    ''' Matched against the reader's PdfVersion character, which stands only for the minor digit of
    ''' 1.x.
    ''' </summary>
    Private Const VERSION_1_2 As Char = "2"c
    Private Const VERSION_1_3 As Char = "3"c
    Private Const VERSION_1_4 As Char = "4"c
    Private Const VERSION_1_5 As Char = "5"c
    Private Const VERSION_1_6 As Char = "6"c
    Private Const VERSION_1_7 As Char = "7"c
    Private Const PDF_VERSION_1_2 As String = "1.2"
    Private Const PDF_VERSION_1_3 As String = "1.3"
    Private Const PDF_VERSION_1_4 As String = "1.4"
    Private Const PDF_VERSION_1_5 As String = "1.5"
    Private Const PDF_VERSION_1_6 As String = "1.6"
    Private Const PDF_VERSION_1_7 As String = "1.7"

    'Pdfファイル情報取得
    Public Shared Function GetPdfInfo(ByVal strPdfPath As String, ByRef datPdfInfo As PdfInfo) As Boolean
        ' Declared outside the Try so the Catch can close a reader that opened before the failure.
        Dim objPdfReader As Object = Nothing
        Try
            If System.IO.File.Exists(strPdfPath) = False Then
                Return False
            End If

            Dim strDllPath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, DLL_ITEXTSHARP)
            If System.IO.File.Exists(strDllPath) = False Then
                Return False
            End If

            ' objPdfReader is an Object, so Info, PdfVersion, FileLength, GetPageSize and close
            ' are all resolved at run time; a missing member or a result of the wrong type ends in
            ' the Catch and returns False.
            Dim objAssemly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strDllPath)
            Dim objType As Type = objAssemly.GetType("iTextSharp.text.pdf.PdfReader")
            objPdfReader = Activator.CreateInstance(objType, New Object() {strPdfPath})
            Dim objRectangle As Object
            Dim dblPageWidth As Double
            Dim dblPageHeight As Double
            Dim strWork As String
            ' The late-bound Info must be assignable to Dictionary(Of String, String); any other
            ' type throws here and is caught.
            Dim dicPdfInfo As System.Collections.Generic.Dictionary(Of String, String) = objPdfReader.Info

            datPdfInfo.strFile = System.IO.Path.GetFileName(strPdfPath)
            datPdfInfo.strTitle = GetDicItem(dicPdfInfo, "Title")
            datPdfInfo.strAuthor = GetDicItem(dicPdfInfo, "Author")
            datPdfInfo.strSubTitle = GetDicItem(dicPdfInfo, "Subject")
            datPdfInfo.strKeyword = GetDicItem(dicPdfInfo, "Keywords")
            datPdfInfo.strCreateDate = GetDateInfo(GetDicItem(dicPdfInfo, "CreationDate"))
            datPdfInfo.strUpdateDate = GetDateInfo(GetDicItem(dicPdfInfo, "ModDate"))
            datPdfInfo.strApplication = GetDicItem(dicPdfInfo, "Creator")
            datPdfInfo.strPdfConverter = GetDicItem(dicPdfInfo, "Producer")
            datPdfInfo.strPdfVersion = GetPdfVersionString(objPdfReader.PdfVersion)
            datPdfInfo.strPlace = System.IO.Path.GetDirectoryName(strPdfPath)
            datPdfInfo.strFileSize = GetFileSize(objPdfReader.FileLength)
            datPdfInfo.strPageNum = objPdfReader.NumberOfPages.ToString()

            ' Only page 1 is measured. Example: a 595 x 842 pt box gives 595 * 0.352778 = 209.9
            ' and 842 * 0.352778 = 297.04, formatted by "#,##0.#" as "209.9 x 297 mm".
            objRectangle = objPdfReader.GetPageSize(1)
            dblPageWidth = objRectangle.Width * dblPt2mm
            strWork = dblPageWidth.ToString("#,##0.#")
            strWork &= " x "
            dblPageHeight = objRectangle.Height * dblPt2mm
            strWork &= dblPageHeight.ToString("#,##0.#")
            strWork &= " mm"
            datPdfInfo.strPageSize = strWork

            datPdfInfo.dicCustomInfo = GetCustomInfo(dicPdfInfo)

            objPdfReader.close()
            Return True
        Catch ex As Exception
            ' A PDF that fails after it was opened is closed too, so its file is not left open.
            If objPdfReader IsNot Nothing Then objPdfReader.close()
            Return False
        End Try
    End Function

	''' <summary>
	''' A missing key makes the indexer throw KeyNotFoundException, which becomes "", so absent
	''' properties show as blank.
	''' </summary>
	Private Shared Function GetDicItem(ByVal dicInfo As System.Collections.Generic.Dictionary(Of String, String), ByVal strKey As String) As String
		Try
			Return dicInfo(strKey)
		Catch ex As Exception
			Return ""
		End Try
	End Function

    '日付形式指定文字列変換
    Private Shared Function GetDateInfo(ByVal strDate As String) As String
        Try
            Dim strWork As String
            ' Expects D:YYYYMMDDHHmmSS plus an offset; the fixed Substring positions rebuild it as
            ' "YYYY/MM/DD HH:mm:ss" for CDate, whose ToString then formats it by the current
            ' culture.
            If strDate.StartsWith("D:") Then
                GetDateInfo = ""
                strWork = strDate.Substring(2, 4)
                strWork &= "/"
                strWork &= strDate.Substring(6, 2)
                strWork &= "/"
                strWork &= strDate.Substring(8, 2)
                strWork &= Space(1)
                strWork &= strDate.Substring(10, 2)
                strWork &= ":"
                strWork &= strDate.Substring(12, 2)
                strWork &= ":"
                strWork &= strDate.Substring(14, 2)
                GetDateInfo = CDate(strWork).ToString

                ' Everything after the seconds is the offset: stripping apostrophes turns +09'00'
                ' into +0900, and the next lines append it as +09:00.
                strWork = strDate.Substring(16)
                strWork = strWork.Replace("'", "")

                ' If the string ends at the seconds or has only "Z", Substring(0, 3) throws, and
                ' the Catch returns the raw input instead of the partly built text.
                GetDateInfo &= strWork.Substring(0, 3)
                GetDateInfo &= ":"
                GetDateInfo &= strWork.Substring(3)
            ElseIf IsDate(strDate) Then
                Return CDate(strDate).ToString
            Else
                Return strDate
            End If
        Catch ex As Exception
            Return strDate
        End Try
    End Function

	''' <summary>
	''' PDF文書バーション文字列取得
	''' </summary>
    ''' <param name="chrVersion">バーション（数字）</param>
    ''' <returns>バーション文字列</returns>
    Private Shared Function GetPdfVersionString(ByVal chrVersion As Char) As String
		Select Case chrVersion
			Case VERSION_1_2
				Return PDF_VERSION_1_2
			Case VERSION_1_3
				Return PDF_VERSION_1_3
			Case VERSION_1_4
				Return PDF_VERSION_1_4
			Case VERSION_1_5
				Return PDF_VERSION_1_5
			Case VERSION_1_6
				Return PDF_VERSION_1_6
			Case VERSION_1_7
				Return PDF_VERSION_1_7
			Case Else
				Return ""
		End Select
	End Function

    'ファイルサイズ取得（単位変換）
    Private Shared Function GetFileSize(ByVal lngSize As Long) As String
        ' The first two branches divide by the unit one step below their threshold. Example:
        ' 2,147,483,648 bytes fails the first test, passes the second and prints 2147483648 /
        ' 1048576 as "2,048 MB". Exactly 1,024 bytes fails every test and prints "1,024 B".
        If lngSize > 1099511627776 Then
            Return (lngSize / 1073741824).ToString("#,##0.##") & " GB"
        ElseIf lngSize > 1073741824 Then
            Return (lngSize / 1048576).ToString("#,##0.##") & " MB"
        ElseIf lngSize > 1024 Then
            Return (lngSize / 1024).ToString("#,##0.##") & " KB"
        Else
            Return lngSize.ToString("#,##0") & " B"
        End If
    End Function

    ''' <summary>
    ''' Copies each Info entry whose key is not one of the eight properties GetPdfInfo already
    ''' reads; the empty Case branches skip those keys.
    ''' </summary>
    Private Shared Function GetCustomInfo(ByVal dicInfo As System.Collections.Generic.Dictionary(Of String, String)) As System.Collections.Generic.Dictionary(Of String, String)
        Dim dicCustomInfo As New System.Collections.Generic.Dictionary(Of String, String)
        Dim strKey As String

        For Each strKey In dicInfo.Keys
            Select Case strKey
                Case "Title"
                Case "Author"
                Case "Subject"
                Case "Keywords"
                Case "CreationDate"
                Case "ModDate"
                Case "Creator"
                Case "Producer"
                Case Else
                    dicCustomInfo.Add(strKey, dicInfo(strKey))
            End Select
        Next
        Return dicCustomInfo
    End Function

End Class
