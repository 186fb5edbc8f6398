''' <summary>
''' Hands a date format string to XAML through an ObjectDataProvider, as String.Copy does on the
''' other pages.
''' </summary>
Public Class StringsTableAdapter
    Public Function GetString(format As String) As String
        Return format
    End Function
End Class
