''' <summary>
''' Holds one PDF's details as display strings filled by clsPdfInfo.GetPdfInfo; dicCustomInfo
''' carries the Info entries other than the eight standard keys kept in the string fields.
''' </summary>
Public Class PdfInfo
#Region "Member Variables"
	Public strFile As String
	Public strTitle As String
	Public strAuthor As String
	Public strSubTitle As String
	Public strKeyword As String
	Public strCreateDate As String
	Public strUpdateDate As String
	Public strApplication As String
	Public strPdfConverter As String
	Public strPdfVersion As String
	Public strPlace As String
	Public strFileSize As String
	Public strPageNum As String
	Public strPageSize As String
	Public dicCustomInfo As System.Collections.Generic.Dictionary(Of String, String)
#End Region
End Class
