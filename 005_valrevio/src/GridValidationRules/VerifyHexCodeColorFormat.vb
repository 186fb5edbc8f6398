' Accepts only a colour written as "#" followed by a fixed number of hexadecimal digits.
Imports System.Text.RegularExpressions
Imports System.Windows.Controls

Namespace GridValidationRules
Public Class VerifyHexCodeColorFormat
    Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As System.Windows.Controls.ValidationResult
        Dim result = New ValidationResult(True, Nothing)

        Dim val = CStr(value)
        ' Exactly 6 or 8 digits in either case. "#1a2B3c" passes, while "#abc" (3 digits) and
        ' "1a2b3c" (no "#") fail.
        Dim pattern = "^\#([a-fA-F0-9]{6}|[a-fA-F0-9]{8})$"

        If Not Regex.IsMatch(val, pattern) Then
            Return New ValidationResult(False, "invalid hex code")
        End If

        Return result

    End Function


End Class
End Namespace
