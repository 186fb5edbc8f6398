Imports System.Text.RegularExpressions

Public Class EMail

    ''' <summary>
    ''' True for one @ with text before it and a dotted domain after it, without spaces, as in
    ''' "sales@example.com". Empty text, Nothing and DBNull (a blank data row cell) give False.
    ''' </summary>
    Public Shared Function valid(ByVal source As Object) As Boolean
        Dim re As New Regex("^[^@\s]+@[^@\s]+\.[^@\s]+$")
        Return re.IsMatch(Convert.ToString(source))
    End Function

End Class
