' Parses text as a number using any number style and the invariant culture, and hands the value
' back through a ByRef Decimal. valid rejects negatives, while validNegative accepts any number
' that parses. isInt checks that every character is a digit.
Imports System.Text.RegularExpressions
Imports System.Globalization

Public Class verifyDecimal

    Public Shared Function valid(ByVal source As String, ByRef result As Decimal) As Boolean
        Dim parsed As Double
        ' The text is parsed as a Double and then stored in the Decimal result, so result is set
        ' even when parsing fails; in that case it is zero.
        valid = Double.TryParse(source, NumberStyles.Any, NumberFormatInfo.InvariantInfo, parsed)
        result = parsed

        If valid = False Then Return False 'not a number
        If result < 0 Then Return False 'negative number
        Return True
    End Function

    Shared Function isInt(ByVal source As String) As Boolean
        ' Empty text has no characters to test, so it returns True.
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

    Public Shared Function validNegative(ByVal source As String, ByRef result As Decimal) As Boolean
        Dim parsed As Double
        validNegative = Double.TryParse(source, NumberStyles.Any, NumberFormatInfo.InvariantInfo, parsed)
        result = parsed
    End Function


End Class
