''' <summary>
''' One PDF of the list, of a search result or of a .pdflnk file.
''' </summary>
Public Class clsFileData

    ''' <summary>
    ''' ファイルの状態 (intStatus, the list's StatusValue column)
    ''' </summary>
    Public Enum Status
        ' 変更なし
        Normal = 0
        ' 更新あり
        Updated = 1
        ' ファイルなし
        Deleted = 2
    End Enum

    Public bolCheck As Boolean
    Public strParentFolder As String
    Public strName As String
    Public strSize As String
    Public datUpdateDate As Date
    Public strStatus As String
    Public intStatus As Integer
    Public strMemo As String

End Class
