Imports System.Text.RegularExpressions
Imports System.Globalization

Public Class verifyDecimal

    ''' <summary>
    ''' Parses with the invariant culture, so "." is the decimal separator. NumberStyles.Any
    ''' also lets currency symbols, group separators and exponents through. Negatives return
    ''' False, but result still holds the parsed value.
    ''' </summary>
    Public Shared Function valid(ByVal source As String, ByRef result As Decimal) As Boolean
        Dim tryParse_return As Boolean
        Dim tryParse_str As String = System.Convert.ToString([source])
        Dim tryParse_styles As Int32 = NumberStyles.Any
        Dim tryParse_provider As IFormatProvider = System.Globalization.NumberFormatInfo.InvariantInfo
        Dim tryParse_result As Double = System.Convert.ToDouble(result)
        ' When parsing fails, TryParse sets its out value to 0, so result becomes 0.
        tryParse_return = Double.TryParse(tryParse_str, tryParse_styles, tryParse_provider, tryParse_result)
        result = tryParse_result
        valid = tryParse_return

        If valid = False Then Return False 'not a number
        If result < 0 Then Return False 'negative number
        Return True
    End Function

    ''' <summary>
    ''' An empty string returns True because the loop never runs.
    ''' </summary>
    Shared Function isInt(ByVal source As String) As Boolean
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
    ''' Uses the same parse as valid, but negative values pass.
    ''' </summary>
    Public Shared Function validNegative(ByVal source As String, ByRef result As Decimal) As Boolean
        Dim tryParse_return As Boolean
        Dim tryParse_str As String = System.Convert.ToString([source])
        Dim tryParse_styles As Int32 = NumberStyles.Any
        Dim tryParse_provider As IFormatProvider = System.Globalization.NumberFormatInfo.InvariantInfo
        Dim tryParse_result As Double = System.Convert.ToDouble(result)
        tryParse_return = Double.TryParse(tryParse_str, tryParse_styles, tryParse_provider, tryParse_result)
        result = tryParse_result
        validNegative = tryParse_return
    End Function


End Class
