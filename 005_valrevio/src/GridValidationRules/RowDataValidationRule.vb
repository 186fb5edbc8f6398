' Validates a whole grid row through its BindingGroup by collecting the errors already stored on
' the underlying DataRows instead of checking field values. Every DataRowView item with a
' non-empty RowError adds its text, and any such text makes the row invalid.
Imports System.Text
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace GridValidationRules
Public Class RowDataValidationRule
    Inherits ValidationRule

    Public Overrides Function Validate( _
     ByVal value As Object, _
     ByVal cultureInfo As Globalization.CultureInfo _
    ) As ValidationResult

        ' The rule must be attached where the value passed in is a BindingGroup, because CType
        ' throws for any other type.
        Dim bindingGroup As BindingGroup = CType(value, BindingGroup)
        Dim errorBuilder As StringBuilder = Nothing
        For Each item As Object In bindingGroup.Items
            Dim rowView As DataRowView = TryCast(item, DataRowView)
            If rowView Is Nothing _
             OrElse String.IsNullOrEmpty(rowView.Row.RowError) Then _
             Continue For
            ' The builder is created only when an error is found, so Nothing after the loop means
            ' no row had an error. For example, errors "A" and "B" give "A, B".
            If errorBuilder Is Nothing Then
                errorBuilder = New StringBuilder
            End If
            errorBuilder.Append( _
             If(errorBuilder.Length <> 0, ", ", "") & _
             rowView.Row.RowError _
            )
        Next
        If errorBuilder IsNot Nothing Then
            Return New ValidationResult(False, errorBuilder.ToString)
        End If
        Return ValidationResult.ValidResult
    End Function 'Validate
End Class 'RowDataValidationRule
End Namespace
