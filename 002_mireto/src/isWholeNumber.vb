Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Globalization

Public Class isWholeNumber

    ''' <summary>
    ''' Only the exact string "0" is rejected. "00" or "007" still pass. There is no length
    ''' limit, so values beyond Integer range pass too.
    ''' </summary>
    Public Shared Function valid(ByVal source As String) As Boolean
        'Whole numbers don’t have fractions, so they can never be negative. The set of whole numbers starts with 0, 1, 2, 3, and goes on and on.
        'therfore 0 is not a valid whole number here
        If source = "0" Then Return False
        ' VB string comparison treats Nothing as equal to "", so Nothing also returns False.
        If source = "" Then Return False
        For i As Integer = 0 To source.Length - 1
            Dim tempString As String = source.Substring(i, 1)

            Dim integerRegex As New Regex("[0123456789]") ' declare a new regex that matches a single digit
            Dim tempMatch As Match = integerRegex.Match(tempString)

            If Not tempMatch.Success Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' NumberStyles.Any accepts signs, whitespace and group separators, so "1,000" gives 1000.
    ''' Values outside Integer range make TryParse fail. Zero and negatives are rejected, but
    ''' result keeps the value.
    ''' </summary>
    Public Shared Shadows Function TryParse(ByVal source As String, ByRef result As Integer) As Boolean

        TryParse = Integer.TryParse(source, System.Globalization.NumberStyles.Any, NumberFormatInfo.InvariantInfo, result)

        If TryParse = False Then Return False 'not a number
        If result < 1 Then Return False 'non positive number

        Return True
    End Function
    ''' <summary>
    ''' Same as TryParse, except that 0 is accepted.
    ''' </summary>
    Public Shared Shadows Function TryParsePlusZero(ByVal source As String, ByRef result As Integer) As Boolean

        TryParsePlusZero = Integer.TryParse(source, System.Globalization.NumberStyles.Any, NumberFormatInfo.InvariantInfo, result)

        If TryParsePlusZero = False Then Return False 'not a number
        If result < 0 Then Return False 'negative number
        Return True
    End Function
End Class
