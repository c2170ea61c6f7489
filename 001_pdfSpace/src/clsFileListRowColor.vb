Imports System.Windows.Media

''' <summary>
''' Text colour of a list row (the whole DataRowView) from its StatusValue.
''' </summary>
Public Class clsFileListRowColor
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' A row container being discarded is handed a placeholder instead of a row; it keeps its colour.
        Dim drvRow As DataRowView = TryCast(value, DataRowView)
        If drvRow Is Nothing Then Return System.Windows.Data.Binding.DoNothing
        Select Case CInt(drvRow("StatusValue"))
            Case clsFileData.Status.Updated
                Return Brushes.Blue
            Case clsFileData.Status.Deleted
                Return Brushes.Red
            Case Else
                Return New SolidColorBrush(My.Settings.ForeColor)
        End Select
    End Function

    ''' <summary>
    ''' The colour is only shown, never written back.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

End Class
