''' <summary>
''' Captions of the printed and e-mailed documents and of their address and shipping fields. Callers
''' add their own punctuation, such as the ": " after ShipCharge.
''' </summary>
Public Class CLabels
    Public Shared Function AccountInvoiceStatement() As String
        Return "Invoice Statement"
    End Function
    Public Shared Function AccountStatement() As String
        Return "Account Statement"
    End Function
    Public Shared Function BalanceBroughtForward() As String
        Return "Balance Brought Forward"
    End Function
    Public Shared Function BankInvoicePayment() As String
        Return "Invoice Payment"
    End Function
    Public Shared Function BankOtherPayments() As String
        Return "Other Payments"
    End Function
    Public Shared Function BankOtherReceipts() As String
        Return "Other Receipts"
    End Function
    Public Shared Function CreditNote() As String
        Return "Credit Note"
    End Function
    Public Shared Function DebitNote() As String
        Return "Debit Note"
    End Function
    Public Shared Function InvoiceToAddress() As String
        Return "Invoice To"
    End Function
    Public Shared Function PackingSlip() As String
        Return "Packing Slip"
    End Function
    Public Shared Function PurchaseOrder() As String
        Return "Purchase Order"
    End Function
    Public Shared Function PurchaseOrderStatus() As String
        Return "Purchase Order Status"
    End Function
    Public Shared Function PurchasingReceivingNote() As String
        Return "Goods Received Note"
    End Function
    Public Shared Function SalesConsignment() As String
        Return "Consignment Note"
    End Function
    Public Shared Function SalesInvoiceTitle() As String
        Return "Sales Invoice"
    End Function
    Public Shared Function SalesOrderAcknowledgmentPDF() As String
        Return "Sales Order Acknowledgment"
    End Function
    Public Shared Function SalesOrderReceipt() As String
        Return "Sales Order Receipt"
    End Function
    Public Shared Function SalesOrderStatus() As String
        Return "Sales Order Status"
    End Function
    Public Shared Function SalesQuotation() As String
        Return "Quotation"
    End Function
    Public Shared Function ShipCharge() As String
        Return "Shipping Charge"
    End Function
    Public Shared Function ShipMethod() As String
        Return "Ship Method"
    End Function
    Public Shared Function ShipNotification() As String
        Return "Shipping Notification"
    End Function
    Public Shared Function ShipPacks() As String
        Return "Packs"
    End Function
    Public Shared Function ShipPallets() As String
        Return "Pallets"
    End Function
    Public Shared Function ShipToAddress() As String
        Return "Ship To"
    End Function
    Public Shared Function ShipTrackNo() As String
        Return "Tracking No"
    End Function
    Public Shared Function ShipTypeOfGoods() As String
        Return "Type of Goods"
    End Function
End Class
