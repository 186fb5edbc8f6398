Imports System.Windows.Controls

Namespace GridValidationRules
''' <summary>
''' Rule that accepts text parsing to a Double of zero or more, whatever culture the binding passes
''' in.
''' </summary>
Public Class isDecimalNonNegative
    Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As System.Windows.Controls.ValidationResult

        ' Starts valid; only the negative-number branch replaces it, while unparseable text
        ' returns early.
        Dim result = New ValidationResult(True, Nothing)
        Dim number As Double
        ' Parsing uses the invariant culture, not cultureInfo, with NumberStyles.Any. So
        ' "1,000.50" gives 1000.5, and "(5)" gives -5, which fails.
        If Not Double.TryParse(Convert.ToString(value), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, number) Then
            Return New ValidationResult(False, "Entry must be a value")
        ElseIf number < 0 Then
            ' Zero passes because the test is strict: 0 is accepted and -0.01 fails.
            result = New ValidationResult(False, "Value must be greater than or equal to zero")
        End If

        Return result
    End Function

End Class
End Namespace
