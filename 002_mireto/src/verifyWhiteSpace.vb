' Returns True only when the text contains no character matched by the regex whitespace class \s.
Imports System.Text.RegularExpressions

Public Class verifyWhiteSpace

    Public Shared Function hasNoWhiteSpace(ByVal source As String) As Boolean

        Dim whitespaceRegex As Regex = New Regex("\s")
        If whitespaceRegex.IsMatch(source) Then
            Return False
        Else
            Return True
        End If

    End Function

End Class
