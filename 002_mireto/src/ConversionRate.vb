' Accepts a string only if it is one or more digits, a single decimal point, then one or more
' digits, such as 12.5, with nothing else.
Imports System.Text.RegularExpressions

Public Class ConversionRate
    Public Shared Function valid(source As String) As Boolean
        Dim ptrn As String = "^\d{1,}\.\d{1,}$"
        Dim re As New Regex(ptrn)
        Dim res As Boolean = False

        If re.IsMatch(source) Then
            res = True
        End If

        Return res
    End Function
End Class
