''' <summary>
''' Declares frmStart with no members in this class body.
''' </summary>
Public Class frmStart

End Class
