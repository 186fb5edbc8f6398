Imports System.Windows.Controls

Namespace GridValidationRules
''' <summary>
''' Rule that accepts only numbers strictly greater than zero.
''' </summary>
Public Class isDecimalNonNegativeNonZero
    Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As System.Windows.Controls.ValidationResult

        Dim result = New ValidationResult(True, Nothing)
        Dim number As Double
        ' Parses with the invariant culture and NumberStyles.Any, ignoring the cultureInfo
        ' argument.
        If Not Double.TryParse(Convert.ToString(value), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, number) Then
            Return New ValidationResult(False, "Entry must be a value")
        ElseIf number <= 0 Then
            ' Rejects zero as well as negatives, for example 0 and -3, with the same message as
            ' unparseable text; 0.001 passes.
            result = New ValidationResult(False, "Entry must be a value")
        End If

        Return result
    End Function

End Class
End Namespace
