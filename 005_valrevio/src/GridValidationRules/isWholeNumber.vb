Imports System.Windows.Controls
Imports mireto

Namespace GridValidationRules
Public Class isWholeNumber
    Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As System.Windows.Controls.ValidationResult
        Dim result = New ValidationResult(True, Nothing)
        ' The real rule is mireto.isWholeNumber.valid. This method only turns a
        ' False into the message.
        If Not mireto.isWholeNumber.valid(CStr(value)) Then
            Return New ValidationResult(False, "Entry must be a number")
        End If
        Return result
    End Function
End Class
End Namespace
