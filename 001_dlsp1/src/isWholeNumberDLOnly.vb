Imports System.Text.RegularExpressions
'Only is active when in the Data layer
' Indicates if a string is an integer (of indefinite length) 
Public Class isWholeNumberDLOnly

    Public Shared Function valid(ByVal source As String) As Boolean
        Dim tmp As String
        Dim rgxNumeric As Regex
        Dim mchNumeric As Match

        ' Only the exact string "0" is rejected, so "00" and "007" pass. A Nothing source compares
        ' equal to "" in Visual Basic and also returns False.
        If source = "0" Then Return False
        If source = "" Then Return False

        ' Any non-digit character, including a sign, space or decimal point, returns False.
        For i As Integer = 0 To source.Length - 1
            tmp = source.Substring(i, 1)
            rgxNumeric = New Regex("[0123456789]")
            mchNumeric = rgxNumeric.Match(tmp)
            If mchNumeric.Success = False Then
                Return False
            Else
            End If
        Next

        Return True
    End Function

End Class
