' Fetches item trend tables from the rptProductionTrends service operation and turns them into
' chart series on chart1. getPurchasingItemTrendData handles combo indexes 0 and 1, which chart
' quantities and net values. It adds a computed Total column charted as columns, with stock and
' back orders charted as lines. getProductionItemTrendData charts rejects for the selected reject
' code. Both methods overwrite the shared m_dtRecords, call the service before touching the table,
' and let chk6Months choose between Month and Day as the x-axis binding. Option Compare Text makes
' string comparisons in this file case-insensitive.
Option Compare Text

Imports gartara
Imports gartara.serviceDataContracts
Imports IChannel = System.ServiceModel.Channels.IChannel
Imports System.Windows.Controls
Imports System.Windows.Data

Partial Public Class ItemSalePricesPage
    Inherits System.Windows.Controls.Page


    ''' <summary>
    ''' Does nothing unless the usage combo is at index 0 or 1, so other selections must be charted
    ''' elsewhere.
    ''' </summary>
    Private Sub getPurchasingItemTrendData(ByVal gl As glData)

        If cmbItemUsageChart.SelectedIndex = 0 OrElse cmbItemUsageChart.SelectedIndex = 1 Then

            ' m_SelectCustomer is cleared on every purchasing chart request, even when the service
            ' call later fails.
            m_SelectCustomer = False

            ' The title is only rewritten for a positive accountID; otherwise txtChart1Title keeps
            ' whatever text it already had.
            If accountID > 0 Then

                txtChart1Title.Text = "Purchased Lines for " & txtSelectedItem.Text & "  " & txtSelectedItemDesc.Text

            End If

            Dim client As IOperations = ChannelFactoryOp.CreateChannel

            Try
                ' The flag is True when chk6Months is not ticked, which pairs with the Day x-axis
                ' binding used below; a ticked box sends False and charts by Month.
                m_dtRecords = client.rptProductionTrends(txtSelectedItem.Text, gl, "production_lines",
                                                            accountID, chk6Months.IsChecked = False, My.Settings.UserID, m_UserS)

                ' The channel is closed as soon as the table returns, or aborted when the call
                ' fails; everything after works on the local m_dtRecords.
                CType(client, IChannel).Close()
            Catch
                CType(client, IChannel).Abort()
                Throw
            End Try

            If cmbItemUsageChart.SelectedIndex = 0 Then

                ' The Total column is only created when the returned table lacks one, as Integer
                ' for quantities; an existing Total column keeps its own type and just has its
                ' values overwritten.
                If Not m_dtRecords.Columns.Contains("Total") Then
                    m_dtRecords.Columns.Add("Total", GetType(Integer))
                End If
                ' Total is filled row by row as StockOrder plus BackOrder, e.g. 5 stock and 3 back
                ' orders give a Total of 8, drawn as the Combined column.
                For X = 0 To m_dtRecords.Rows.Count - 1
                    m_dtRecords.Rows(X)("Total") = m_dtRecords.Rows(X)("StockOrder") + m_dtRecords.Rows(X)("BackOrder")
                Next

                ' Three series share one DefaultView: Combined as green columns, with the two
                ' components as yellow and blue lines over the same x-axis.
                Dim sCombinedSeriesStyle As New DataVisualization.Charting.ColumnSeries

                sCombinedSeriesStyle.Title = "Combined"

                sCombinedSeriesStyle.DependentValueBinding = New Binding("Total")
                If chk6Months.IsChecked = True Then
                    sCombinedSeriesStyle.IndependentValueBinding = New Binding("Month")
                Else
                    sCombinedSeriesStyle.IndependentValueBinding = New Binding("Day")
                End If
                ' DataPointStyle comes from keyed page resources, so each key must exist in
                ' Me.Resources for the style to apply.
                sCombinedSeriesStyle.DataPointStyle = Me.Resources("AgeingDataPointGreen")

                sCombinedSeriesStyle.ItemsSource = m_dtRecords.DefaultView

                chart1.Series.Add(sCombinedSeriesStyle)
                Dim sStockOrderSeriesStyle As New DataVisualization.Charting.LineSeries

                sStockOrderSeriesStyle.Title = "Stock Order"

                sStockOrderSeriesStyle.DataPointStyle = Me.Resources("LineDataPointYellow")

                sStockOrderSeriesStyle.DependentValueBinding = New Binding("StockOrder")
                If chk6Months.IsChecked = True Then
                    sStockOrderSeriesStyle.IndependentValueBinding = New Binding("Month")
                Else
                    sStockOrderSeriesStyle.IndependentValueBinding = New Binding("Day")
                End If

                sStockOrderSeriesStyle.ItemsSource = m_dtRecords.DefaultView
                chart1.Series.Add(sStockOrderSeriesStyle)

                Dim sBackOrderSeriesStyle As New DataVisualization.Charting.LineSeries

                sBackOrderSeriesStyle.Title = "Back Order"

                sBackOrderSeriesStyle.DataPointStyle = Me.Resources("LineDataPointBlue")

                sBackOrderSeriesStyle.DependentValueBinding = New Binding("BackOrder")
                If chk6Months.IsChecked = True Then
                    sBackOrderSeriesStyle.IndependentValueBinding = New Binding("Month")
                Else
                    sBackOrderSeriesStyle.IndependentValueBinding = New Binding("Day")
                End If

                sBackOrderSeriesStyle.ItemsSource = m_dtRecords.DefaultView
                chart1.Series.Add(sBackOrderSeriesStyle)

            ElseIf cmbItemUsageChart.SelectedIndex = 1 Then

                ' Index 1 charts money, so Total is created as Decimal and filled from the net
                ' value columns instead of quantities.
                If Not m_dtRecords.Columns.Contains("Total") Then
                    m_dtRecords.Columns.Add("Total", GetType(Decimal))
                End If
                For X = 0 To m_dtRecords.Rows.Count - 1
                    ' For example, a StockOrderNetValue of 12.50 and a BackOrderNetValue of 7.25
                    ' give a Total of 19.75.
                    m_dtRecords.Rows(X)("Total") = m_dtRecords.Rows(X)("StockOrderNetValue") + m_dtRecords.Rows(X)("BackOrderNetValue")
                Next

                Dim sCombinedSeriesStyle As New DataVisualization.Charting.ColumnSeries

                ' The Combined title takes its symbol from My.Settings, while the two line titles
                ' below use currencySymbol.
                sCombinedSeriesStyle.Title = "Combined (" & My.Settings.CurrencySymbol & ")"

                sCombinedSeriesStyle.DependentValueBinding = New Binding("Total")
                If chk6Months.IsChecked = True Then
                    sCombinedSeriesStyle.IndependentValueBinding = New Binding("Month")
                Else
                    sCombinedSeriesStyle.IndependentValueBinding = New Binding("Day")
                End If
                sCombinedSeriesStyle.DataPointStyle = Me.Resources("AgeingDataPointGreen")

                sCombinedSeriesStyle.ItemsSource = m_dtRecords.DefaultView

                chart1.Series.Add(sCombinedSeriesStyle)
                Dim sStockOrderSeriesStyle As New DataVisualization.Charting.LineSeries

                sStockOrderSeriesStyle.Title = "Stock Order (" & currencySymbol & ")"

                sStockOrderSeriesStyle.DataPointStyle = Me.Resources("LineDataPointYellow")

                sStockOrderSeriesStyle.DependentValueBinding = New Binding("StockOrderNetValue")
                If chk6Months.IsChecked = True Then
                    sStockOrderSeriesStyle.IndependentValueBinding = New Binding("Month")
                Else
                    sStockOrderSeriesStyle.IndependentValueBinding = New Binding("Day")
                End If

                sStockOrderSeriesStyle.ItemsSource = m_dtRecords.DefaultView
                chart1.Series.Add(sStockOrderSeriesStyle)

                Dim sBackOrderSeriesStyle As New DataVisualization.Charting.LineSeries

                sBackOrderSeriesStyle.Title = "Back Order (" & currencySymbol & ")"

                sBackOrderSeriesStyle.DataPointStyle = Me.Resources("LineDataPointBlue")

                sBackOrderSeriesStyle.DependentValueBinding = New Binding("BackOrderNetValue ")
                If chk6Months.IsChecked = True Then
                    sBackOrderSeriesStyle.IndependentValueBinding = New Binding("Month")
                Else
                    sBackOrderSeriesStyle.IndependentValueBinding = New Binding("Day")
                End If

                sBackOrderSeriesStyle.ItemsSource = m_dtRecords.DefaultView
                chart1.Series.Add(sBackOrderSeriesStyle)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Unlike the purchasing path, this method clears chart1 first, so only the reject series built
    ''' here remain.
    ''' </summary>
    Private Sub getProductionItemTrendData(ByVal gl As glData)

        chart1.Series.Clear()

        ' The combo's selected item is read as a DataRowView, so it must be bound to rows holding
        ' Code and CodeDescription columns.
        Dim rrv As DataRowView = cmbItemUsageChart.SelectedItem

        txtChart1Title.Text = "Production Rejects  " + rrv("Code") + " " + rrv("CodeDescription")

        txtChart1Title.Text += "    Item: " & txtSelectedItem.Text & "  " & txtSelectedItemDesc.Text

        Dim client As IOperations = ChannelFactoryOp.CreateChannel

        Try
            ' The combo's SelectedValue is sent as the reject code, and the same negated
            ' chk6Months flag picks daily or monthly data.
            m_dtRecords = client.rptProductionTrends(txtSelectedItem.Text, gl, "production_rejects_by_rejectcode",
                                            cmbItemUsageChart.SelectedValue, chk6Months.IsChecked = False, My.Settings.UserID, m_UserS)

            CType(client, IChannel).Close()
        Catch
            CType(client, IChannel).Abort()
            ' The original exception is rethrown after the abort, so no series are built and
            ' m_dtRecords keeps its previous table.
            Throw
        End Try

        ' A SelectedValue of -1 adds a Total Completed line bound to the Completed column; any
        ' other code shows only the reject series.
        If cmbItemUsageChart.SelectedValue = -1 Then

            Dim sProductionTotalSeries As New DataVisualization.Charting.LineSeries

            sProductionTotalSeries.Title = "Total Completed"

            sProductionTotalSeries.DataPointStyle = Me.Resources("LineDataPointBlue")

            sProductionTotalSeries.DependentValueBinding = New Binding("Completed")
            If chk6Months.IsChecked = True Then
                sProductionTotalSeries.IndependentValueBinding = New Binding("Month")
            Else
                sProductionTotalSeries.IndependentValueBinding = New Binding("Day")
            End If

            sProductionTotalSeries.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(sProductionTotalSeries)

        End If

        ' The Reject Batch line and the Rejected columns are added for every code, so the returned
        ' table must always carry RejectBatch and Rejected.
        Dim sRejectBatchSeriesStyle As New DataVisualization.Charting.LineSeries

        sRejectBatchSeriesStyle.Title = "Reject Batch"

        sRejectBatchSeriesStyle.DataPointStyle = Me.Resources("LineDataPointGreen")

        sRejectBatchSeriesStyle.DependentValueBinding = New Binding("RejectBatch")
        If chk6Months.IsChecked = True Then
            sRejectBatchSeriesStyle.IndependentValueBinding = New Binding("Month")
        Else
            sRejectBatchSeriesStyle.IndependentValueBinding = New Binding("Day")
        End If

        sRejectBatchSeriesStyle.ItemsSource = m_dtRecords.DefaultView
        chart1.Series.Add(sRejectBatchSeriesStyle)

        ' Rejected quantities are drawn as columns behind the lines, using the yellow column style
        ' resource.
        Dim sRejectSeriesStyle As New DataVisualization.Charting.ColumnSeries

        sRejectSeriesStyle.Title = "Rejected"

        sRejectSeriesStyle.DataPointStyle = Me.Resources("ColumnQuantityRejectedYellow")

        sRejectSeriesStyle.DependentValueBinding = New Binding("Rejected")
        If chk6Months.IsChecked = True Then
            sRejectSeriesStyle.IndependentValueBinding = New Binding("Month")
        Else
            sRejectSeriesStyle.IndependentValueBinding = New Binding("Day")
        End If

        sRejectSeriesStyle.ItemsSource = m_dtRecords.DefaultView
        chart1.Series.Add(sRejectSeriesStyle)

    End Sub

End Class
