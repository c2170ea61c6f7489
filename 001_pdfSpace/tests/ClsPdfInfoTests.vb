Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports pdfSpace

''' <summary>
''' GetPdfInfo loads itextsharp.dll from beside the running program, so these run in xunit's
''' console runner from the build output (see README).
''' </summary>
Public Class ClsPdfInfoTests

    <Fact>
    Public Sub InfoOfWrittenPdfComesBack()
        ' A random name in the temp folder keeps runs from colliding.
        Dim strPdf As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".pdf")
        Using objStream As New FileStream(strPdf, FileMode.Create)
            Dim objDoc As New Document(PageSize.A4)
            PdfWriter.GetInstance(objDoc, objStream)
            objDoc.AddTitle("月次報告")
            objDoc.AddAuthor("山田")
            objDoc.Open()
            objDoc.Add(New Paragraph("page 1"))
            objDoc.NewPage()
            objDoc.Add(New Paragraph("page 2"))
            objDoc.Close()
        End Using

        Dim objInfo As New PdfInfo
        Dim bolResult As Boolean = clsPdfInfo.GetPdfInfo(strPdf, objInfo)
        ' Deleted before the asserts, so a failing assert leaves no file behind.
        File.Delete(strPdf)

        Assert.True(bolResult)
        ' strFile holds only the file name, not its folder.
        Assert.Equal(Path.GetFileName(strPdf), objInfo.strFile)
        Assert.Equal("月次報告", objInfo.strTitle)
        Assert.Equal("山田", objInfo.strAuthor)
        Assert.Equal("2", objInfo.strPageNum)
        ' A4 is 595 x 842 points; at 25.4 mm per 72 points that is 209.9 x 297.04. It is shown to
        ' one decimal, with 297.0 written as 297.
        Assert.Equal("209.9 x 297 mm", objInfo.strPageSize)
        Assert.Equal("1.4", objInfo.strPdfVersion)
    End Sub

    <Fact>
    Public Sub MissingPdfGivesFalse()
        Dim objInfo As New PdfInfo
        Assert.False(clsPdfInfo.GetPdfInfo(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".pdf"), objInfo))
        ' On failure the result is False and the info object is left unfilled, so strFile stays
        ' Nothing.
        Assert.Null(objInfo.strFile)
    End Sub

End Class
