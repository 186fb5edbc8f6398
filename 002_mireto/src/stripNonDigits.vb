' Keeps only the digits of a string, in their original order, by joining every match of a
' digit-run pattern, so "a1b23" gives "123". The empty matches add nothing.
Imports System.Text.RegularExpressions

Public Class StripNonDigits
    Public Shared Function stripped(source As String) As String
        Dim newstring As String = ""
        Dim ptrn As String = "\d*"
        Dim m As Match
        Dim re As New Regex(ptrn)
        For Each m In re.Matches(source)
            newstring = newstring & m.ToString
        Next
        Return newstring
    End Function
End Class
