' Checks a password entry's length and whitespace, and returns only the first failing message.
Imports System.Windows.Controls

Namespace GridValidationRules
Public Class UpdatePassWordValidation
    Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As System.Windows.Controls.ValidationResult

        Dim result = New ValidationResult(True, Nothing)
        ' The value must not be Nothing, because ToString is called on it directly.
        Dim s = value.ToString()

        ' Lengths 6 and 25 pass. Length is checked before whitespace, so a 4-character value
        ' containing a space reports only the length message.
        If (s.Length > 25) Or (s.Length < 6) Then
            Return New ValidationResult(False, "Password must be between 6 and 25 characters ")
        ElseIf Not mireto.verifyWhiteSpace.hasNoWhiteSpace(s) Then
            Return New ValidationResult(False, "Password must not have any white space ")
        End If

        Return result
    End Function
End Class
End Namespace
