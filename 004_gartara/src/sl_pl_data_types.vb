' Adds three integer code sets to the partial Enum2 class: document types, document sources and
' tax sources, each as Shared functions returning fixed values. Every value is distinct within its
' own class. The same numbers recur across classes, though, so a stored integer has to be read
' against the right class.
Partial Public Class Enum2
    ''' <summary>
    ''' The same name can carry different codes in different sets. DocumentTypes.Shipping is 3 but
    ''' DocumentSource.Shipping is 35, and ConsignmentStockIssue is 31 here but 37 in
    ''' DocumentSource.
    ''' </summary>
    Public Class DocumentTypes
        Public Shared Function StockDebitCredit() As Integer
            Return 1
        End Function

        Public Shared Function PurchaseOrder() As Integer
            Return 2
        End Function

        Public Shared Function DebitNote() As Integer
            Return 22
        End Function

        Public Shared Function Shipping() As Integer
            Return 3
        End Function

        Public Shared Function ConsignmentStockIssue() As Integer
            Return 31
        End Function

        Public Shared Function QuotationsNewCustomers() As Integer
            Return 32
        End Function


        Public Shared Function QuotationsCurrentCustomers() As Integer
            Return 33
        End Function

        Public Shared Function SalesInvoice() As Integer
            Return 35
        End Function

        Public Shared Function CreditNote() As Integer
            Return 37
        End Function

        Public Shared Function SalesAcknowledgement() As Integer
            Return 39
        End Function
    End Class

    ''' <summary>
    ''' DocumentSource.ConsignmentStockIssue returns 37, the same value as DocumentTypes.CreditNote,
    ''' so comparing a value with the wrong class's function can match by accident.
    ''' </summary>
    Public Class DocumentSource
        Public Shared Function Inventory() As Integer
            Return 1
        End Function

        Public Shared Function PurchaseLedger() As Integer
            Return 2
        End Function

        Public Shared Function Purchasing() As Integer
            Return 22
        End Function


        Public Shared Function SalesLedger() As Integer
            Return 3
        End Function

        Public Shared Function SalesQuotations() As Integer
            Return 32
        End Function

        Public Shared Function Sales() As Integer
            Return 33
        End Function

        Public Shared Function Shipping() As Integer
            Return 35
        End Function

        ''| Consignment Stock Issues                37
        Public Shared Function ConsignmentStockIssue() As Integer
            Return 37
        End Function

        ''' <summary>
        ''' cmb_SalesPurchasing returns 99, outside the 1 to 37 span of the other DocumentSource
        ''' codes.
        ''' </summary>
        Public Shared Function cmb_SalesPurchasing() As Integer
            Return 99
        End Function
    End Class

    ''' <summary>
    ''' TaxSource.SalesInvoice is 3 while DocumentTypes.SalesInvoice is 35. PurchaseDebitNote is 22,
    ''' equal to both DocumentTypes.DebitNote and DocumentSource.Purchasing.
    ''' </summary>
    Public Class TaxSource
        Public Shared Function PurchaseInvoice() As Integer
            Return 2
        End Function

        Public Shared Function OtherPurchases() As Integer
            Return 21
        End Function

        Public Shared Function PurchaseDebitNote() As Integer
            Return 22
        End Function


        Public Shared Function PurchaseDiscount() As Integer
            Return 23
        End Function

        Public Shared Function SalesInvoice() As Integer
            Return 3
        End Function

        Public Shared Function OtherSales() As Integer
            Return 31
        End Function

        Public Shared Function SalesCreditNote() As Integer
            Return 32
        End Function

        Public Shared Function SalesDiscount() As Integer
            Return 33
        End Function

        Public Shared Function SalesBadDebt() As Integer
            Return 34
        End Function

    End Class
End Class
