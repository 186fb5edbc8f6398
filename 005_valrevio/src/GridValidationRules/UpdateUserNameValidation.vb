' Checks a username entry's length and whitespace, and returns only the first failing message.
Imports System.Windows.Controls

Namespace GridValidationRules
Public Class UpdateUserNameValidation
    Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As System.Windows.Controls.ValidationResult

        Dim result = New ValidationResult(True, Nothing)
        ' The value must not be Nothing, because ToString is called on it directly.
        Dim s = value.ToString()

        ' Lengths 2 and 25 pass. Length is checked before whitespace, so "a b c" (5 characters)
        ' gets past this test and then fails the whitespace test.
        If (s.Length > 25) Or (s.Length < 2) Then
            Return New ValidationResult(False, "Username must be between 2 and 25 characters ")
        ElseIf Not mireto.verifyWhiteSpace.hasNoWhiteSpace(s) Then
            Return New ValidationResult(False, "Username must not have any white space ")
        End If

        Return result
    End Function
End Class
End Namespace
