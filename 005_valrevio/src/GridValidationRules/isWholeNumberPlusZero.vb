' Passes the value's string form to mireto.isWholeNumberPlusZero.valid and turns a False into a
' message.
Imports System.Windows.Controls
Imports mireto

Namespace GridValidationRules
Public Class isWholeNumberPlusZero
    Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As System.Windows.Controls.ValidationResult
        ' The result starts valid, and the only way it fails is a False from that shared check.
        Dim result = New ValidationResult(True, Nothing)
        If Not mireto.isWholeNumberPlusZero.valid(CStr(value)) Then
            Return New ValidationResult(False, "Entry must be a number")
        End If
        Return result
    End Function
End Class
End Namespace
