Imports System.Text.RegularExpressions
Imports System.Globalization

Public Class isWholeNumberPlusZero
    ''' <summary>
    ''' Same digit check as isWholeNumber.valid, but "0" passes. Empty or Nothing fails, and any
    ''' all-digit string passes regardless of size.
    ''' </summary>
    Public Shared Function valid(ByVal source As String) As Boolean
        'Whole numbers don’t have fractions, so they can never be negative. The set of whole numbers starts with 0, 1, 2, 3, and goes on and on.
        'therfore 0 is allowed here
        If source = "0" Then Return True 'otherwise a 0 effects an error message which we obviously dont want.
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
    ''' Zero and positive values pass. When a negative is rejected, result still holds it.
    ''' </summary>
    Public Shared Shadows Function TryParse(ByVal source As String, ByRef result As Integer) As Boolean

        TryParse = Integer.TryParse(source, System.Globalization.NumberStyles.Any, NumberFormatInfo.InvariantInfo, result)

        If TryParse = False Then Return False 'not a number
        If result < 0 Then Return False 'negative number
        Return True
    End Function
End Class
