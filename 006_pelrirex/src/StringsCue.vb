' Returns cue texts for item entry, inventory receiving and sales not needing invoicing, each read
' unchanged from the StringsCuea resources.
Imports pelrirex.My.Resources

Public Class StringsCue
    Public Shared Function EnterItemNumber() As String
        Return StringsCuea.EnterItemNumber
    End Function
    Public Shared Function InventoryReceiving() As String
        Return StringsCuea.InventoryReceiving
    End Function
    Public Shared Function SalesNoInvoicingRequired() As String
        Return StringsCuea.SalesNoInvoicingRequired
    End Function
End Class
