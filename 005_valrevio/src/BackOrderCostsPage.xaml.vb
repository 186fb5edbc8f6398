Option Compare Text
Imports System.ServiceModel
Imports pelrirex

''' <summary>
''' The direct costs of one sales order line's work order (IOperations.rptAssemblyDirectCost):
''' the lines on order, reserved from stock and completed, and their total.
''' </summary>
Partial Public Class BackOrderCostsPage
    Private m_WorkOrderID As Integer

    Public Sub New(WorkOrderID As Integer)
        InitializeComponent()
        m_WorkOrderID = WorkOrderID
    End Sub

    Protected Overrides Sub loadRecords()
        Try
            Dim channel As gartara.IOperations = ChannelFactoryOp.CreateChannel
            Dim ds As DataSet = channel.rptAssemblyDirectCost(m_WorkOrderID, "", 0, My.Settings.UserID, m_UserS)
            CType(channel, ICommunicationObject).Close()
            If ds.Tables.Count < 2 Then Exit Sub
            If ds.Tables(0).Rows.Count > 0 Then
                Dim h As DataRow = ds.Tables(0).Rows(0)
                txtHeader.Text = h("WorkOrder").ToString & "   " & h("ItemNumber").ToString & "  " & h("ItemDescription").ToString &
                    "   Qty " & h("OrderQty").ToString & "   Account " & h("AccountNo").ToString
            End If
            showRecords(ds.Tables(1), dgCosts, lblStatus, "H1", "JobNoID", "LineTypeID")
            ' Quantity and unit cost come as text, because the section headings (H1) leave them
            ' empty; the cost lines are the H2 rows.
            Dim total As Decimal
            For Each r As DataRow In m_dtRecords.Rows
                Dim qty, cost As Decimal
                If r("H1").ToString = "H2" AndAlso Decimal.TryParse(r("Quantity").ToString, qty) AndAlso Decimal.TryParse(r("UnitCost").ToString, cost) Then total += qty * cost
            Next
            txtTotalCost.Text = My.Settings.CurrencySymbol & total.ToString("N2")
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub
End Class
