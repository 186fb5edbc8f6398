Imports System.ServiceModel.Channels
Imports Microsoft.Practices.EnterpriseLibrary.Caching

''' <summary>
''' Captions of the printed and e-mailed documents and of their address and shipping fields: the
''' company's own label from the Settings page's Custom Labels tab (cmp_clabels.LabelUD under the
''' function's name as Code), else the default given here. Callers add their own punctuation, such
''' as the ": " after ShipCharge.
''' </summary>
Public Class CLabels
    ''' <summary>
    ''' Each caption function passes its own name as the code, together with its default text. A new
    ''' caption follows the same pattern, with a matching Code row on the Custom Labels tab.
    ''' </summary>
    Public Shared Function AccountInvoiceStatement() As String
        Return Label("AccountInvoiceStatement", "Invoice Statement")
    End Function
    Public Shared Function AccountStatement() As String
        Return Label("AccountStatement", "Account Statement")
    End Function
    Public Shared Function BalanceBroughtForward() As String
        Return Label("BalanceBroughtForward", "Balance Brought Forward")
    End Function
    Public Shared Function BankInvoicePayment() As String
        Return Label("BankInvoicePayment", "Invoice Payment")
    End Function
    Public Shared Function BankOtherPayments() As String
        Return Label("BankOtherPayments", "Other Payments")
    End Function
    Public Shared Function BankOtherReceipts() As String
        Return Label("BankOtherReceipts", "Other Receipts")
    End Function
    Public Shared Function CreditNote() As String
        Return Label("CreditNote", "Credit Note")
    End Function
    Public Shared Function DebitNote() As String
        Return Label("DebitNote", "Debit Note")
    End Function
    Public Shared Function InvoiceToAddress() As String
        Return Label("InvoiceToAddress", "Invoice To")
    End Function
    Public Shared Function PackingSlip() As String
        Return Label("PackingSlip", "Packing Slip")
    End Function
    Public Shared Function PurchaseOrder() As String
        Return Label("PurchaseOrder", "Purchase Order")
    End Function
    Public Shared Function PurchaseOrderStatus() As String
        Return Label("PurchaseOrderStatus", "Purchase Order Status")
    End Function
    Public Shared Function PurchasingReceivingNote() As String
        Return Label("PurchasingReceivingNote", "Goods Received Note")
    End Function
    Public Shared Function SalesConsignment() As String
        Return Label("SalesConsignment", "Consignment Note")
    End Function
    Public Shared Function SalesInvoiceTitle() As String
        Return Label("SalesInvoiceTitle", "Sales Invoice")
    End Function
    Public Shared Function SalesOrderAcknowledgmentPDF() As String
        Return Label("SalesOrderAcknowledgmentPDF", "Sales Order Acknowledgment")
    End Function
    Public Shared Function SalesOrderReceipt() As String
        Return Label("SalesOrderReceipt", "Sales Order Receipt")
    End Function
    Public Shared Function SalesOrderStatus() As String
        Return Label("SalesOrderStatus", "Sales Order Status")
    End Function
    Public Shared Function SalesQuotation() As String
        Return Label("SalesQuotation", "Quotation")
    End Function
    ''' <summary>
    ''' Only the bare caption is returned, so "Shipping Charge" becomes "Shipping Charge: " once the
    ''' caller adds its punctuation.
    ''' </summary>
    Public Shared Function ShipCharge() As String
        Return Label("ShipCharge", "Shipping Charge")
    End Function
    Public Shared Function ShipMethod() As String
        Return Label("ShipMethod", "Ship Method")
    End Function
    Public Shared Function ShipNotification() As String
        Return Label("ShipNotification", "Shipping Notification")
    End Function
    Public Shared Function ShipPacks() As String
        Return Label("ShipPacks", "Packs")
    End Function
    Public Shared Function ShipPallets() As String
        Return Label("ShipPallets", "Pallets")
    End Function
    Public Shared Function ShipToAddress() As String
        Return Label("ShipToAddress", "Ship To")
    End Function
    Public Shared Function ShipTrackNo() As String
        Return Label("ShipTrackNo", "Tracking No")
    End Function
    Public Shared Function ShipTypeOfGoods() As String
        Return Label("ShipTypeOfGoods", "Type of Goods")
    End Function

    Private Shared Function Label(code As String, defaultLabel As String) As String
        ' The rows are scanned in order on every call, and the first one with a matching Code and
        ' a non-blank label wins. For example, a ShipMethod row holding "   " falls through to
        ' "Ship Method", while one holding " Carrier " is returned with its spaces.
        For Each row As DataRow In CustomLabels().Rows
            If row("Code").ToString = code AndAlso row("CustomLabel").ToString.Trim <> "" Then Return row("CustomLabel").ToString
        Next
        Return defaultLabel
    End Function

    ''' <summary>
    ''' The tab's rows (CustomLabelsLoad), loaded once into the "Strings" cache, which flushAllCaches
    ''' empties when a label is updated. A failed load gives the defaults and is tried again.
    ''' </summary>
    Private Shared Function CustomLabels() As DataTable
        ' The "Strings" cache manager is shared with other cached strings. The table is stored
        ' under its own key, "dtCustomLabels".
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Strings")
        If cacheManager.Contains("dtCustomLabels") Then Return CType(cacheManager.GetData("dtCustomLabels"), DataTable)
        Try
            Dim ws As gartara.ICompany = ChannelFactoryC.CreateChannel()
            ' The function name acts as the local result variable, so the loaded table becomes the
            ' return value without an explicit Return.
            CustomLabels = ws.CustomLabelsLoad(My.Settings.UserID, m_UserS)
            CType(ws, IChannel).Close()
        Catch ex As Exception
            ErrorLog.WriteMsg("Custom Labels, Error - unable to load", ex, False)
            Return New DataTable
        End Try
        ' Only a table with rows is cached. A company with no custom labels therefore asks the
        ' server again on every call, and each caption falls back to its default.
        If CustomLabels.Rows.Count > 0 Then cacheManager.Add("dtCustomLabels", CustomLabels)
    End Function
End Class
