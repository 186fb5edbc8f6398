' Accepts an empty entry or a number greater than zero. Every other entry fails with the same
' message.
Option Compare Text
Imports System.Windows.Controls

Namespace GridValidationRules
Public Class isDecimalNonNegativeNonZeroPlusEmptyString
    Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As System.Windows.Controls.ValidationResult

        ' Convert.ToString turns Nothing into an empty string, so a null value takes the empty
        ' branch and passes.
        Dim str = Convert.ToString(value)
        Dim result = New ValidationResult(True, Nothing)
        Dim number As Double

        If str = "" Then
            Return result

        ElseIf Not Double.TryParse(str, Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, number) Then
            Return New ValidationResult(False, "Entry must be a value")
        ElseIf number <= 0 Then
            result = New ValidationResult(False, "Entry must be a value")
        End If

        Return result
    End Function

End Class
End Namespace
