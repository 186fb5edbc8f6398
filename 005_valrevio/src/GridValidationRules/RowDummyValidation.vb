' Accepts every value, returning ValidResult without looking at the value or the culture.
Imports System.Windows.Controls

Namespace GridValidationRules
Public Class RowDummyValidation
    Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As System.Windows.Controls.ValidationResult
        Return ValidationResult.ValidResult
    End Function

End Class
End Namespace
