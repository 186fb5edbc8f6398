' Draws an item's trend chart. The index selected in cmbItemUsageChart picks one report to fetch
' through one of two service channels, and also picks which columns of the returned DataTable are
' plotted. Each branch first calls loadSalesTrendRecords or loadProductionTrendRecords. Both
' replace the shared m_dtRecords table. The branch then builds column and line series that bind to
' that table's DefaultView and appends them to chart1. The six-month check box drives both halves:
' its inverse is sent as the period flag, and its state picks Month or Day as every series'
' independent binding, so the two must stay in step. Each loader opens a channel for a single
' call, closes it on success, and aborts it and rethrows on failure.
Imports System.Windows
Imports System.Windows.Controls.DataVisualization.Charting
Imports gartara.serviceDataContracts

Partial Public Class ItemSalePricesPage
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Dispatches on cmbItemUsageChart.SelectedIndex. Each index from 0 through 9 pairs one report
    ''' name with a fixed set of series. Any other index, including -1 when nothing is selected,
    ''' matches no branch, so nothing is loaded and no series is added. Within a branch the load
    ''' must run before the series are built, because each series takes m_dtRecords.DefaultView from
    ''' whatever table is held at the moment it is created.
    ''' </summary>
    Private Sub getSalesItemTrendData(ByVal gl As glData)
        ' Indexes 0 and 1 share the order_entry report and differ only in the columns they plot.
        ' Index 0 charts money (Total against Shipped) and index 1 charts counts (TotalQuantity
        ' against ShippedQuantity).
        If cmbItemUsageChart.SelectedIndex = 0 OrElse cmbItemUsageChart.SelectedIndex = 1 Then
            ' m_SelectCustomer is set to True before the load for indexes 0, 1, 2, 5 and 7, and
            ' set to False for 6, 8 and 9. Indexes 3 and 4 never assign it, so they keep whatever
            ' value the previous branch left.
            m_SelectCustomer = True
            ' The period flag is the inverse of the six-month box, so unticking it asks for daily
            ' rows. The series below must then bind to Day rather than Month.
            ' The channel is closed right after the call. The series bind only to the returned
            ' table, not to the channel.
            loadSalesTrendRecords(gl, "order_entry")

            If cmbItemUsageChart.SelectedIndex = 0 Then
                'create each series, setting style and independent and dependent values
                Dim columnSeriesProduction1 As New ColumnSeries() With {.Title = "Value (" & currencySymbol & ")", .DependentValueBinding = New System.Windows.Data.Binding("Total"), .DataPointStyle = CType(Me.Resources("DataPointColumnBlueTotal"), Style)}

                ' IsChecked is a nullable Boolean. When it is Nothing, the If treats it as false,
                ' so an indeterminate box falls through to the Day binding.
                If chk6Months.IsChecked Then
                    columnSeriesProduction1.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else
                    columnSeriesProduction1.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                ' Each row of the view becomes one data point on this series. For example, six
                ' monthly rows give six columns, one per Month value.
                columnSeriesProduction1.ItemsSource = m_dtRecords.DefaultView
                ' The series is appended after anything already in chart1.Series, so the column
                ' series goes in ahead of the line series built next.
                chart1.Series.Add(columnSeriesProduction1)

                ' This title reads My.Settings.CurrencySymbol, while the column series above reads
                ' currencySymbol. Both strings are built once here, so a later change to either
                ' setting does not retitle the series.
                Dim lineSeriesSS1 As New LineSeries() With {.Title = "Shipped (" & My.Settings.CurrencySymbol & ")", .DataPointStyle = CType(Me.Resources("LineDataPointYellow"), Style), .DependentValueBinding = New System.Windows.Data.Binding("Shipped")
                                    }
                If chk6Months.IsChecked Then
                    lineSeriesSS1.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else
                    lineSeriesSS1.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                lineSeriesSS1.ItemsSource = m_dtRecords.DefaultView
                chart1.Series.Add(lineSeriesSS1)

            ElseIf cmbItemUsageChart.SelectedIndex = 1 Then
                'create each series, setting style and independent and dependent values
                Dim columnSeriesProduction1 As New ColumnSeries() With {.Title = "Quantity", .DependentValueBinding = New System.Windows.Data.Binding("TotalQuantity"), .DataPointStyle = CType(Me.Resources("ColumnDataPointBlue"), Style)
                                    }
                ' Same period switch as the value chart. The quantity columns still come from the
                ' single order_entry table loaded above.
                If chk6Months.IsChecked Then
                    columnSeriesProduction1.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else
                    columnSeriesProduction1.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                columnSeriesProduction1.ItemsSource = m_dtRecords.DefaultView
                chart1.Series.Add(columnSeriesProduction1)

                ' Pairs ShippedQuantity with the TotalQuantity columns on the same Month or Day
                ' values. The title carries no currency, since both series plot counts.
                Dim lineSeriesSS1 As New LineSeries() With {.Title = "Shipped ", .DataPointStyle = CType(Me.Resources("LineDataPointYellow"), Style), .DependentValueBinding = New System.Windows.Data.Binding("ShippedQuantity")
                                    }
                If chk6Months.IsChecked Then
                    lineSeriesSS1.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else
                    lineSeriesSS1.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                lineSeriesSS1.ItemsSource = m_dtRecords.DefaultView
                chart1.Series.Add(lineSeriesSS1)
            End If

        ElseIf cmbItemUsageChart.SelectedIndex = 2 Then

            m_SelectCustomer = True
            ' Index 2 loads sale_prices and draws three series over the same axis values: Min and
            ' Max as lines around an Average column, all titled in the same currency.
            loadSalesTrendRecords(gl, "sale_prices")

            ' Resources is looked up without Me here, which resolves to the same page resource
            ' dictionary as the other branches.
            Dim lineSeriesSP As New LineSeries() With
                        {
                            .Title = "Min (" & currencySymbol & ")",
                            .DataPointStyle = CType(Resources("LineDataPointBlue"), Style),
                            .DependentValueBinding = New System.Windows.Data.Binding("MinPrice")
                        }

            If chk6Months.IsChecked Then
                lineSeriesSP.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                lineSeriesSP.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            lineSeriesSP.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(lineSeriesSP)

            ' The Average column is added between the Min and Max lines, so it sits second in the
            ' series order.
            Dim columnSeriesSP As New ColumnSeries() With
                        {
                            .Title = "Average (" & currencySymbol & ")",
                            .DataPointStyle = CType(Resources("ColumnDataPointYellow"), Style),
                            .DependentValueBinding = New System.Windows.Data.Binding("AvgPrice")
                        }

            If chk6Months.IsChecked Then
                columnSeriesSP.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                columnSeriesSP.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            columnSeriesSP.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(columnSeriesSP)

            Dim lineSeriesSSP As New LineSeries() With
                        {
                            .Title = "Max (" & currencySymbol & ")",
                            .DataPointStyle = CType(Resources("LineDataPointGreen"), Style),
                            .DependentValueBinding = New System.Windows.Data.Binding("MaxPrice")
                        }

            If chk6Months.IsChecked Then
                lineSeriesSSP.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                lineSeriesSSP.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            lineSeriesSSP.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(lineSeriesSSP)

        ElseIf cmbItemUsageChart.SelectedIndex = 3 Then
            ' Indexes 3 and 4 both fetch the shipping_value report. Index 3 plots its money
            ' columns Total and Invoiced, and index 4 plots its count columns Quantity and Lines.
            loadSalesTrendRecords(gl, "shipping_value")

            Dim columnSeriesProduction1 As New ColumnSeries() With {.Title = "Value (" & currencySymbol & ")", .DependentValueBinding = New System.Windows.Data.Binding("Total"), .DataPointStyle = CType(Me.Resources("DataPointColumnBlueTotal"), Style)}
            If chk6Months.IsChecked Then
                columnSeriesProduction1.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                columnSeriesProduction1.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            columnSeriesProduction1.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(columnSeriesProduction1)

            ' Invoiced is drawn as a line over the Total columns, so each period shows both values
            ' against one axis.
            Dim lineSeriesIP As New LineSeries() With {.Title = "Invoiced (" & currencySymbol & ")", .DataPointStyle = CType(Me.Resources("LineDataPointYellow"), Style), .DependentValueBinding = New System.Windows.Data.Binding("Invoiced")
                                }

            If chk6Months.IsChecked Then
                lineSeriesIP.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                lineSeriesIP.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            lineSeriesIP.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(lineSeriesIP)


        ElseIf cmbItemUsageChart.SelectedIndex = 4 Then
            ' This is the same report as index 3, fetched again. No branch reuses a table left by
            ' an earlier selection.
            loadSalesTrendRecords(gl, "shipping_value")

            ' Binds to Quantity, whereas index 1 binds to TotalQuantity. Each report returns its
            ' own column names.
            Dim columnSeriesAmount1 As New ColumnSeries() With {.Title = "Quantity", .DependentValueBinding = New System.Windows.Data.Binding("Quantity"), .DataPointStyle = CType(Me.Resources("ColumnDataPointBlue"), Style)
            }
            If chk6Months.IsChecked Then
                columnSeriesAmount1.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                columnSeriesAmount1.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            columnSeriesAmount1.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(columnSeriesAmount1)

            Dim lineSeriesQty5 As New LineSeries() With {.Title = "Lines", .DataPointStyle = CType(Me.Resources("LineDataPointYellow"), Style), .DependentValueBinding = New System.Windows.Data.Binding("Lines")
                                    }
            If chk6Months.IsChecked Then
                lineSeriesQty5.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                lineSeriesQty5.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            lineSeriesQty5.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(lineSeriesQty5)

        ElseIf cmbItemUsageChart.SelectedIndex = 5 Then

            ' Index 5 goes to the operations service with the page's accountID. Indexes 7, 8 and 9
            ' pass 0 for the account instead.
            m_SelectCustomer = True
            loadProductionTrendRecords(gl, "sales_turnaround", accountID)

            ' Min, Average and Max turnaround in days become three column series side by side in
            ' each period.
            Dim columnSeriesProduction12 As New ColumnSeries()
            columnSeriesProduction12.Title = "Min (Days)"
            columnSeriesProduction12.DataPointStyle = CType(Me.Resources("ColumnDataPointBlue"), Style)
            columnSeriesProduction12.DependentValueBinding = New System.Windows.Data.Binding("MinTurnAround")
            If chk6Months.IsChecked Then
                columnSeriesProduction12.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                columnSeriesProduction12.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            columnSeriesProduction12.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(columnSeriesProduction12)

            Dim columnSeriesProduction22 As New ColumnSeries()
            columnSeriesProduction22.Title = "Average (Days)"
            columnSeriesProduction22.DataPointStyle = CType(Me.Resources("ColumnDataPointYellow"), Style)
            columnSeriesProduction22.DependentValueBinding = New System.Windows.Data.Binding("AvgTurnAround")

            If chk6Months.IsChecked Then
                columnSeriesProduction22.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                columnSeriesProduction22.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            columnSeriesProduction22.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(columnSeriesProduction22)

            Dim columnSeriesProduction32 As New ColumnSeries()
            columnSeriesProduction32.Title = "Max (Days)"
            columnSeriesProduction32.DataPointStyle = CType(Me.Resources("ColumnDataPointGreen"), Style)
            columnSeriesProduction32.DependentValueBinding = New System.Windows.Data.Binding("MaxTurnAround")
            If chk6Months.IsChecked Then
                columnSeriesProduction32.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                columnSeriesProduction32.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            columnSeriesProduction32.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(columnSeriesProduction32)

            ' A Lines count is drawn as a line over the three turnaround columns, on the same
            ' chart and axis values.
            Dim lineSeriesPT As New LineSeries()
            lineSeriesPT.Title = "Lines"
            lineSeriesPT.DataPointStyle = CType(Me.Resources("LineDataPointGreen"), Style)
            lineSeriesPT.DependentValueBinding = New System.Windows.Data.Binding("Lines")
            If chk6Months.IsChecked Then
                lineSeriesPT.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                lineSeriesPT.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            lineSeriesPT.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(lineSeriesPT)

        ElseIf cmbItemUsageChart.SelectedIndex = 6 Then
            m_SelectCustomer = False
            ' Index 6 passes the report name skx as it stands, together with accountID, after
            ' setting m_SelectCustomer to False.
            loadProductionTrendRecords(gl, "skx", accountID)

            'create each series, setting style and independent and dependent values
            Dim columnSeriesProduction1 As New LineSeries()
            ' Despite its variable name, this is a LineSeries. Both index 6 series are lines:
            ' Total titled Quantity, and Stock titled From Stock.
            columnSeriesProduction1.Title = "Quantity"
            columnSeriesProduction1.DataPointStyle = CType(Me.Resources("LineDataPointBlue"), Style)
            columnSeriesProduction1.DependentValueBinding = New System.Windows.Data.Binding("Total")

            If chk6Months.IsChecked Then
                columnSeriesProduction1.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                columnSeriesProduction1.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            columnSeriesProduction1.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(columnSeriesProduction1)

            Dim columnSeriesSku21 As New LineSeries()
            columnSeriesSku21.Title = "From Stock"
            columnSeriesSku21.DataPointStyle = CType(Me.Resources("LineDataPointYellow"), Style)

            columnSeriesSku21.DependentValueBinding = New System.Windows.Data.Binding("Stock")

            If chk6Months.IsChecked Then
                columnSeriesSku21.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                columnSeriesSku21.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            columnSeriesSku21.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(columnSeriesSku21)

        ElseIf cmbItemUsageChart.SelectedIndex = 7 Then
            m_SelectCustomer = True
            ' Index 7 asks for shippedlines_grossprofit with account 0. The series below bind to
            ' GrossProfit, so that column is derived here from the returned NetSales and
            ' DirectCosts.
            loadProductionTrendRecords(gl, "shippedlines_grossprofit", 0)

            ' The column is added only when the returned table lacks it. Columns.Add with a name
            ' already present raises DuplicateNameException, whereas an existing GrossProfit
            ' column is simply overwritten by the loop below.
            If Not m_dtRecords.Columns.Contains("GrossProfit") Then m_dtRecords.Columns.Add("GrossProfit", GetType(Decimal))

            ' An empty table skips the loop entirely, because Count - 1 is then -1.
            For x As Integer = 0 To m_dtRecords.Rows.Count - 1
                ' Each row gets NetSales minus DirectCosts through late-bound Object subtraction.
                ' For example, NetSales 1200 and DirectCosts 850 give GrossProfit 350, and 400
                ' against 550 stores -150.
                m_dtRecords.Rows(x)("GrossProfit") = m_dtRecords.Rows(x)("NetSales") - m_dtRecords.Rows(x)("DirectCosts")
            Next
            ' AcceptChanges commits the computed values, so every row reports Unchanged instead of
            ' Modified. The default view shows current rows either way.
            m_dtRecords.AcceptChanges()

            ' GrossProfit is the only column series in this branch. NetSales and DirectCosts
            ' follow as lines, so each bar can be read against the two values it was computed
            ' from.
            Dim columnSeriesGP12 As New ColumnSeries() With
                        {
                            .Title = "Gross Profit (" & My.Settings.CurrencySymbol & ")",
                            .DataPointStyle = CType(Me.Resources("ColumnDataPointGreenGrossProfit"), Style),
                            .DependentValueBinding = New System.Windows.Data.Binding("GrossProfit")
                        }

            If chk6Months.IsChecked Then
                columnSeriesGP12.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                columnSeriesGP12.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            columnSeriesGP12.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(columnSeriesGP12)

            'Net Sales Series
            Dim columnSeriesNS12 As New LineSeries() With
                        {
                            .Title = "Net Sales (" & My.Settings.CurrencySymbol & ")",
                            .DataPointStyle = CType(Me.Resources("LineDataPointBlue"), Style),
                            .DependentValueBinding = New System.Windows.Data.Binding("NetSales")
                        }

            If chk6Months.IsChecked Then
                columnSeriesNS12.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                columnSeriesNS12.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            columnSeriesNS12.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(columnSeriesNS12)

            'Direct Costs Series
            Dim columnSeriesDC12 As New LineSeries() With
                        {
                            .Title = "Direct Costs (" & My.Settings.CurrencySymbol & ")",
                            .DataPointStyle = CType(Me.Resources("LineDataPointYellow"), Style),
                            .DependentValueBinding = New System.Windows.Data.Binding("DirectCosts")
                        }

            If chk6Months.IsChecked Then
                columnSeriesDC12.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                columnSeriesDC12.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            columnSeriesDC12.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(columnSeriesDC12)

        ElseIf cmbItemUsageChart.SelectedIndex = 8 Then
            m_SelectCustomer = False
            ' Indexes 8 and 9 load the same item_stock_value report with account 0. Index 8 plots
            ' StockValue and index 9 plots the Stock quantity, each as a single column series.
            loadProductionTrendRecords(gl, "item_stock_value", 0)

            Dim columnSeriesRMVAL As New ColumnSeries() With
                        {
                            .Title = "Value (" & My.Settings.CurrencySymbol & ")",
                            .DataPointStyle = CType(Me.Resources("StockValue"), Style),
                            .DependentValueBinding = New System.Windows.Data.Binding("StockValue")
                        }

            If chk6Months.IsChecked Then
                columnSeriesRMVAL.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                columnSeriesRMVAL.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            columnSeriesRMVAL.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(columnSeriesRMVAL)

        ElseIf cmbItemUsageChart.SelectedIndex = 9 Then
            m_SelectCustomer = False
            loadProductionTrendRecords(gl, "item_stock_value", 0)

            ' The data point style is looked up by the key Stock. The CType to Style fails at run
            ' time if that resource holds something other than a Style.
            Dim columnSeriesRMQty As New ColumnSeries() With
                        {
                            .Title = "Quantity",
                            .DataPointStyle = CType(Me.Resources("Stock"), Style),
                            .DependentValueBinding = New System.Windows.Data.Binding("Stock")
                        }

            If chk6Months.IsChecked Then
                columnSeriesRMQty.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                columnSeriesRMQty.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            columnSeriesRMQty.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(columnSeriesRMQty)
        End If
    End Sub

    ''' <summary>
    ''' Fills m_dtRecords with one loadSalesTrends report for the selected item. The period flag is
    ''' the inverse of the six-month box. The channel is aborted when the call fails and closed
    ''' once it returns.
    ''' </summary>
    Private Sub loadSalesTrendRecords(ByVal gl As glData, ByVal rpt As String)
        ' A fresh channel is created for each report and used for exactly one call.
        Dim Sales = ChannelFactoryS.CreateChannel
        Try
            ' Arguments in order: the selected item text, gl, accountID, the period flag, the
            ' report name, the user id from settings and m_UserS. The result replaces m_dtRecords
            ' outright.
            m_dtRecords = Sales.loadSalesTrends(txtSelectedItem.Text, gl, accountID, Not chk6Months.IsChecked, rpt, My.Settings.UserID, m_UserS)
        Catch
            ' Abort is used rather than Close, because closing a faulted channel raises its own
            ' exception, which would hide the failure being handled.
            CType(Sales, System.ServiceModel.IClientChannel).Abort()
            ' A bare Throw rethrows the original exception with its stack intact. The assignment
            ' never ran, so m_dtRecords still holds its earlier table.
            Throw
        End Try
        ' This line is reached only when the call returned. An exception from Close reaches the
        ' caller even though m_dtRecords has already been replaced.
        CType(Sales, System.ServiceModel.IClientChannel).Close()
    End Sub

    ''' <summary>
    ''' Fills m_dtRecords with one rptProductionTrends report for the selected item, in the same way
    ''' as loadSalesTrendRecords. The operations call takes the report name before the account.
    ''' </summary>
    Private Sub loadProductionTrendRecords(ByVal gl As glData, ByVal rpt As String, ByVal account As Integer)
        ' This channel comes from a separate factory, so the sales and operations reports run over
        ' different service contracts.
        Dim Operations = ChannelFactoryOp.CreateChannel
        Try
            ' The account comes from the caller rather than the page: accountID for indexes 5 and
            ' 6, and 0 for 7, 8 and 9.
            m_dtRecords = Operations.rptProductionTrends(txtSelectedItem.Text, gl, rpt, account, Not chk6Months.IsChecked, My.Settings.UserID, m_UserS)
        Catch
            CType(Operations, System.ServiceModel.IClientChannel).Abort()
            Throw
        End Try
        ' Close follows the same success-only path as in loadSalesTrendRecords, after m_dtRecords
        ' has been assigned.
        CType(Operations, System.ServiceModel.IClientChannel).Close()
    End Sub

End Class
