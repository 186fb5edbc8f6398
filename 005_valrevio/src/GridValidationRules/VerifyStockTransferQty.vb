' Row-level rule that rejects a stock transfer whose quantity is larger than the free stock on the
' same row. It compares the TransferQty and FreeStock columns as decimals.
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace GridValidationRules
Public Class VerifyStockTransferQty
    Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As System.Windows.Controls.ValidationResult
        Dim result = New ValidationResult(True, Nothing)

        Dim bindingGroup1 As BindingGroup = CType(value, BindingGroup)
        Dim dataItems As IList = bindingGroup1.Items
        ' Only the first item of the group is read, so the group needs at least one item, and that
        ' item must be a DataRowView.
        Dim drv As DataRowView = (TryCast(dataItems(0), DataRowView))

        Dim TransferQty As Decimal = CDec(drv.Row.Item("TransferQty"))
        Dim FreeStock As Decimal = CDec(drv.Row.Item("FreeStock"))

        ' Equal values pass: TransferQty 10 with FreeStock 10 is valid, but 11 is not.
        If TransferQty > FreeStock Then
            Return New ValidationResult(False, "Negative stock not allowed")
        End If

        Return result

    End Function


End Class
End Namespace
