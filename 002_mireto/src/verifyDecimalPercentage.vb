' Checks that text parses, using the invariant culture, as a number from 0 to 100. isInt
' separately checks that the text holds only digits.
Imports System.Text.RegularExpressions
Imports System.Globalization

Public Class verifyDecimalPercentage

    Public Shared Function valid(ByVal source As String) As Boolean

        Dim decimalTotal As Double
        valid = Double.TryParse(source, System.Globalization.NumberStyles.Any, NumberFormatInfo.InvariantInfo, decimalTotal)

        If valid = False Then Return False 'not a number
        ' Both bounds are inclusive, so "0" and "100" pass while "100.5" and "-1" fail.
        If valid = True AndAlso (decimalTotal < 0 Or decimalTotal > 100) Then Return False 'outside 0 to 100

        Return valid
    End Function
    Shared Function isInt(ByVal source As String) As Boolean
        ' Each character is matched against a one-digit regex, and empty text returns True.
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
End Class
