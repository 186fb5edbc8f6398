' Builds the item trend chart, copies its data or image to the clipboard, and shows the same data
' as a paged grid. getStockOrdersItemTrendData fills the shared m_dtRecords field from a service
' report and binds every chart series to its DefaultView. The clipboard handlers and the paging
' methods read that same table, so they show whatever the last report returned. Date navigation
' only changes DatePickerTransaction or the from/till range; the date-changed handler then reloads
' the current tab unless _chartLoadState is 0. Option Compare Text makes the column-name tests in
' setBodyLineNos case-insensitive.
Option Compare Text

Imports System.Data
Imports System.Windows.Threading
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports gartara.serviceDataContracts
Imports System.ComponentModel
Imports System.Windows.Data
Imports paramo_lib_report.serviceDataContractsRpt
Imports gartara
Imports gartara.serviceDataContractsCSV
Imports System.Management
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports gartara.serviceDataContracts.serviceDataContractsFiscalYear
Imports gartara.serviceDataContracts.serviceDataContractsSalesOrder
Imports gartara.serviceDataContracts.serviceDataContractsAccounts
Imports gartara.serviceDataContracts.serviceDataContractsEmployees
Imports gartara.serviceDataContracts.serviceDataContractsPurchaseOrder
Imports gartara.serviceDataContracts.serviceDataContractsCashReceiptOrder
Imports gartara.serviceDataContracts.serviceDataContractsInvoicing
Imports gartara.serviceDataContractsDistribution
Imports gartara.serviceDataContractsMRP
Imports gartara.serviceDataContractsProduction
Imports valrevio.AutoUpdate
Imports System.Printing
Imports System.Windows.Media.Animation
Imports valrevio.Logging
Imports gartara.serviceDataContracts.serviceDataContractsFixedAssets
Imports gartara.serviceDataContract_Logging
Imports gartara.serviceDataContractsFinancial
Imports valrevio.dl_sp1
Imports Microsoft.Practices.EnterpriseLibrary.Caching
Imports System.Windows.Ink
Imports myFlow.Classes
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps.Serialization
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Controls.DataVisualization
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports gartara.serviceDataContractsProduct

Partial Public Class ItemSalePricesPage
    Inherits Page


    ''' <summary>
    ''' Rebuilds chart1 from scratch for the chosen usage view. Index 0 plots turnaround (min,
    ''' average and max columns plus a line count), filtered by accountID. Indexes 1 and 2 plot
    ''' stock levels for account 0. Any other index leaves the chart empty once the series are
    ''' cleared. Each series uses Month as its category when chk6Months is checked and Day
    ''' otherwise.
    ''' </summary>
    Private Sub getStockOrdersItemTrendData(ByVal gl As glData)
        chart1.Series.Clear()

        Dim series1 As ColumnSeries
        Dim series1Min As ColumnSeries
        Dim series2Max As ColumnSeries
        Dim serieLine As LineSeries

        Dim srs As ColumnSeries
        If cmbItemUsageChart.SelectedIndex = 0 Then
            ' Turnaround mode turns off the account filter button and sets m_SelectCustomer to
            ' False. btnSelectAccountFilter_Click passes that flag on to the dialog as isCustomer.
            btnSelectAccountFilter.IsEnabled = False
            m_SelectCustomer = False


            ' Opens a new channel for each call. Close runs only after a successful call; on
            ' failure the channel is aborted and the exception is rethrown, so the chart is not
            ' rebuilt.
            Dim serviceOperations As IOperations = ChannelFactoryOp.CreateChannel
            Try
                ' The report key picks the dataset. The fourth argument is the negation of
                ' chk6Months, so an unchecked box sends True.
                m_dtRecords = serviceOperations.rptProductionTrends(txtSelectedItem.Text, gl, "stockorders_turnaround", accountID, chk6Months.IsChecked = False, My.Settings.UserID, m_UserS)
                CType(serviceOperations, ICommunicationObject).Close()
            Catch
                CType(serviceOperations, ICommunicationObject).Abort()
                Throw
            End Try

            ' The series are added in the order min, average, max, which is the order they take in
            ' the legend and along each category.
            series1Min = New ColumnSeries()
            series1Min.Title = "Min (Days)"
            series1Min.DataPointStyle = TryCast(Me.Resources("ColumnDataPointRed"), Style)
            series1Min.DependentValueBinding = New Data.Binding("MinTurnAround")

            If chk6Months.IsChecked Then
                series1Min.IndependentValueBinding = New Data.Binding("Month")
            Else
                series1Min.IndependentValueBinding = New Data.Binding("Day")
            End If

            series1Min.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(series1Min)


            series1 = New ColumnSeries()
            series1.Title = "Average (Days)"
            series1.DataPointStyle = TryCast(Me.Resources("ColumnDataPointYellow"), Style)
            series1.DependentValueBinding = New Data.Binding("AvgTurnAround")

            If chk6Months.IsChecked Then
                series1.IndependentValueBinding = New Data.Binding("Month")
            Else
                series1.IndependentValueBinding = New Data.Binding("Day")
            End If

            series1.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(series1)

            series2Max = New ColumnSeries()
            series2Max.Title = "Max (Days)"
            series2Max.DataPointStyle = TryCast(Me.Resources("ColumnDataPointGreen"), Style)
            series2Max.DependentValueBinding = New Data.Binding("MaxTurnAround")

            If chk6Months.IsChecked Then
                series2Max.IndependentValueBinding = New Data.Binding("Month")
            Else
                series2Max.IndependentValueBinding = New Data.Binding("Day")
            End If

            series2Max.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(series2Max)

            ' The line series is drawn over the three column groups and reads the Lines column of
            ' the same rows.
            serieLine = New LineSeries()
            serieLine.Title = "Lines"
            serieLine.DataPointStyle = TryCast(Me.Resources("LineDataPointGreen"), Style)
            serieLine.DependentValueBinding = New Data.Binding("Lines")

            If chk6Months.IsChecked Then
                serieLine.IndependentValueBinding = New Data.Binding("Month")
            Else
                serieLine.IndependentValueBinding = New Data.Binding("Day")
            End If

            serieLine.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(serieLine)


        ElseIf cmbItemUsageChart.SelectedIndex = 1 Or cmbItemUsageChart.SelectedIndex = 2 Then
            m_SelectCustomer = False

            Dim serviceOperations As IOperations = ChannelFactoryOp.CreateChannel
            Try
                ' The stock-level report is always requested with account 0, so the account filter
                ' does not affect views 1 and 2.
                m_dtRecords = serviceOperations.rptProductionTrends(txtSelectedItem.Text, gl, "stockorders_stocklevels", 0, chk6Months.IsChecked = False, My.Settings.UserID, m_UserS)
                CType(serviceOperations, ICommunicationObject).Close()
            Catch
                CType(serviceOperations, ICommunicationObject).Abort()
                Throw
            End Try

            ' Both stock-level views share this Quantity column series, bound to the Stock column;
            ' the line series added next differ by index.
            srs = New ColumnSeries()
            srs.Title = "Quantity"
            srs.DataPointStyle = TryCast(Me.Resources("Stock"), Style)
            srs.DependentValueBinding = New Data.Binding("Stock")

            If chk6Months.IsChecked Then
                srs.IndependentValueBinding = New Data.Binding("Month")
            Else
                srs.IndependentValueBinding = New Data.Binding("Day")
            End If

            srs.ItemsSource = m_dtRecords.DefaultView
            chart1.Series.Add(srs)

            ' View 1 plots stock orders and back orders as two separate lines.
            If cmbItemUsageChart.SelectedIndex = 1 Then
                serieLine = New LineSeries()
                serieLine.Title = "Stock Orders"
                serieLine.DataPointStyle = TryCast(Me.Resources("LineDataPointGreen"), Style)
                serieLine.DependentValueBinding = New Data.Binding("StockOrder")

                If chk6Months.IsChecked Then
                    serieLine.IndependentValueBinding = New Data.Binding("Month")
                Else
                    serieLine.IndependentValueBinding = New Data.Binding("Day")
                End If

                serieLine.ItemsSource = m_dtRecords.DefaultView
                chart1.Series.Add(serieLine)

                Dim serieLine2 As LineSeries
                serieLine2 = New LineSeries()
                serieLine2.Title = "Back Orders"
                serieLine2.DataPointStyle = TryCast(Me.Resources("LineDataPointYellow"), Style)
                serieLine2.DependentValueBinding = New Data.Binding("BackOrder")
                If chk6Months.IsChecked Then
                    serieLine2.IndependentValueBinding = New Data.Binding("Month")
                Else
                    serieLine2.IndependentValueBinding = New Data.Binding("Day")
                End If

                serieLine2.ItemsSource = m_dtRecords.DefaultView
                chart1.Series.Add(serieLine2)
            ElseIf cmbItemUsageChart.SelectedIndex = 2 Then
                Dim serieLine2 As LineSeries

                ' View 2 sums the two order counts into one line. The Combined column is added
                ' only if the returned table lacks it, since adding a column whose name already
                ' exists throws.
                If Not m_dtRecords.Columns.Contains("Combined") Then
                    m_dtRecords.Columns.Add("Combined", GetType(Integer))
                End If
                Dim n As Integer
                For n = 0 To m_dtRecords.Rows.Count - 1
                    ' For example, a row with StockOrder 3 and BackOrder 2 gets Combined 5.
                    ' Because the column lives in m_dtRecords, it also appears in the clipboard
                    ' text and the paged grid.
                    m_dtRecords.Rows(n)("Combined") = m_dtRecords.Rows(n)("StockOrder") + m_dtRecords.Rows(n)("BackOrder")
                Next
                ' Marks the computed values as unchanged, so the table holds no pending edits.
                m_dtRecords.AcceptChanges()
                serieLine2 = New LineSeries()
                serieLine2.Title = "All Orders"
                serieLine2.DataPointStyle = TryCast(Me.Resources("LineDataPointGreen"), Style)
                serieLine2.DependentValueBinding = New Data.Binding("Combined")
                If chk6Months.IsChecked Then
                    serieLine2.IndependentValueBinding = New Data.Binding("Month")
                Else
                    serieLine2.IndependentValueBinding = New Data.Binding("Day")
                End If

                serieLine2.ItemsSource = m_dtRecords.DefaultView
                chart1.Series.Add(serieLine2)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Copies the last loaded report table as text. Passing True to SetDataObject keeps the data on
    ''' the clipboard after the application exits.
    ''' </summary>
    Private Sub Click_chartDataCopyToClipBoard(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim s = TableToString(m_dtRecords, True)

        Clipboard.SetDataObject(s, True)
    End Sub

    ''' <summary>
    ''' Renders the chart at its current on-screen size and 96 DPI into a bitmap. The Double sizes
    ''' are rounded to Integer.
    ''' </summary>
    Private Sub Click_chartCopyToClipBoard(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim toSerialize As FrameworkElement = Me.chart1
        Dim d As Integer = chart1.ActualHeight
        Dim w As Integer = chart1.ActualWidth
        Dim bmp As RenderTargetBitmap = New RenderTargetBitmap(w, d, 96, 96, PixelFormats.Pbgra32)
        bmp.Render(toSerialize)

        Dim obj As DataObject = New DataObject()
        obj.SetData(DataFormats.Bitmap, bmp, True)
        Clipboard.SetDataObject(obj, True)
    End Sub


    Private Sub btnSelectAccountFilter_Click(sender As Object, e As RoutedEventArgs)
        ' The dialog is centred on the primary screen. OK applies the chosen account and currency
        ' symbol. Cancel clears the filter back to account 0, an empty name and the default
        ' currency symbol. Both paths reset fromDate and tillDate to Now and reload the chart for
        ' the current view text.
        Dim fa As New AccountIndexDialog(0, -1)
        fa.isCustomer = m_SelectCustomer
        fa.Top = (SystemParameters.PrimaryScreenHeight - fa.Height) / 2
        fa.Left = (SystemParameters.PrimaryScreenWidth - fa.Width) / 2
        If fa.ShowDialog() = True Then
            Me.accountID = fa.retnAccountID
            AccountName = fa.retnAccountName
            currencySymbol = fa.retnCurrencySymbol
            Me.fromDate = Now
            Me.tillDate = Now
            loadChartData(fa.retnAccountID, fa.retnAccountName, fa.retnCurrencySymbol, cmbItemUsageChart.Text)
        Else
            Me.accountID = 0
            AccountName = ""
            currencySymbol = My.Settings.CurrencySymbol
            Me.fromDate = Now
            Me.tillDate = Now
            loadChartData(0, "", My.Settings.CurrencySymbol, cmbItemUsageChart.Text)
        End If
    End Sub

    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        ' A state of 0 suppresses the reload while chkMonthInterval_Click resets the picker.
        ' Otherwise the selected tab is reloaded with False.
        If _chartLoadState = 0 Then Exit Sub
        Dim tabItem As TabItem = tab1.SelectedItem
        loadPage(tabItem.Name, False)
        e.Handled = True
    End Sub

    Private Sub chkMonthInterval_Click(sender As Object, e As RoutedEventArgs)
        ' Sets the state to 0 so the clear-and-restore of SelectedDate below does not trigger
        ' reloads. Re-assigning the date makes the picker redisplay it in the format just set by
        ' setDateFormat. The tab is then reloaded once, with True.
        _chartLoadState = 0
        setDateFormat()
        Dim sel_date As Date = DatePickerTransaction.SelectedDate
        DatePickerTransaction.SelectedDate = Nothing
        DatePickerTransaction.SelectedDate = sel_date
        _chartLoadState = 1
        Dim tabItem As TabItem = tab1.SelectedItem
        loadPage(tabItem.Name, True)


    End Sub

    Private Sub setDateFormat()

        ' The first method parameter of the strFormat2 provider holds the date format string.
        ' Refresh re-invokes the provider so bindings that use it pick up the new format.
        Dim strFormat2 As System.Windows.Data.ObjectDataProvider = DirectCast(Me.Resources("strFormat2"), System.Windows.Data.ObjectDataProvider)

        ' An IsChecked of Nothing fails the equality test in VB, so an indeterminate checkbox
        ' takes the month branch.
        If chkMonthInterval.IsChecked = False Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"

            strFormat2.MethodParameters(0) = getDisplayDateformat()
        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"

            strFormat2.MethodParameters(0) = "MMMM  yyyy"
        End If

        strFormat2.Refresh()
    End Sub

    Private Sub btnPreviousDay_Click(sender As Object, e As RoutedEventArgs)
        ' Steps back one day or one calendar month, and the SelectedDateChanged handler reloads
        ' the page. SelectedDate must hold a value here. AddMonths clamps the day, so 31 March
        ' steps back to the last day of February.
        If chkMonthInterval.IsChecked = False Then
            DatePickerTransaction.SelectedDate = (DatePickerTransaction.SelectedDate).Value.AddDays(-1)
        Else
            DatePickerTransaction.SelectedDate = (DatePickerTransaction.SelectedDate).Value.AddMonths(-1)
        End If
    End Sub

    Private Sub btnNextDay_Click(sender As Object, e As RoutedEventArgs)
        ' Steps forward one day or one month. For example, 31 January plus one month gives 28 or
        ' 29 February.
        If chkMonthInterval.IsChecked = False Then
            DatePickerTransaction.SelectedDate = (DatePickerTransaction.SelectedDate).Value.AddDays(1)
        Else
            DatePickerTransaction.SelectedDate = (DatePickerTransaction.SelectedDate).Value.AddMonths(1)
        End If

    End Sub

    Private Sub btnSelectNewDate2_Click(sender As Object, e As RoutedEventArgs)
        ' Opens the range dialog pre-filled with the current range. Only OK applies it. The picker
        ' is dimmed to 0.1 opacity while a from/till range is used for the reload.
        Dim fa As New CmpFromToDialog
        fa.Top = (SystemParameters.PrimaryScreenHeight - fa.Height) / 2
        fa.Left = (SystemParameters.PrimaryScreenWidth - fa.Width) / 2
        fa.DateFrom.SelectedDate = Me.fromDate
        fa.DateTo.SelectedDate = Me.tillDate
        fa.ShowDialog()
        If fa.DialogResult = True Then
            DatePickerTransaction.Opacity = 0.1
            Me.fromDate = fa.DateFrom.SelectedDate
            Me.tillDate = fa.DateTo.SelectedDate
            Dim tabItem As TabItem = tab1.SelectedItem
            loadPage(tabItem.Name, False)
        End If
    End Sub

    Private Sub setContentLineNos()

        ' pagerowendcount is an exclusive end, clamped to the row count. For example, with 23
        ' rows, rowspan 10 and start 20, the end becomes 23 and the caption reads "21 - 23 of 23".
        ' An empty table sets the start to -1, giving "0 - 0 of 0", and setBodyLineNos then draws
        ' no rows.
        pagerowendcount = pagerowstartcount + rowspan
        If pagerowendcount > m_dtRecords.Rows.Count Then pagerowendcount = m_dtRecords.Rows.Count
        If pagerowstartcount = 0 And pagerowendcount = 0 Then pagerowstartcount = -1
        Me.txtCaptionText.Text = "Records Found: " + (pagerowstartcount + 1).ToString + " - " + pagerowendcount.ToString + " of " + m_dtRecords.Rows.Count.ToString

        'set visibility of hyperlinks
        If m_dtRecords.Rows.Count < pagerowendcount Then
            ' Next stays enabled only while rows remain after the current page end.
            Me.hypNext.IsEnabled = False
        ElseIf pagerowendcount >= m_dtRecords.Rows.Count Then
            Me.hypNext.IsEnabled = False
        Else
            Me.hypNext.IsEnabled = True
        End If

        If pagerowstartcount <= 0 Then
            ' Previous is disabled on the first page and for an empty table, where the start is
            ' -1.
            Me.hypPrevious.IsEnabled = False
        Else
            Me.hypPrevious.IsEnabled = True
        End If

        'clear display
        Me.dgLineNos.Children.Clear()
        ' The grid is rebuilt completely on every page change.
        Me.dgLineNos.ColumnDefinitions.Clear()
        Me.dgLineNos.RowDefinitions.Clear()

        Dim colcount As Integer = 0
        Dim columnoffset As Integer

        'set row and columns [vertical rows]
        For r = 0 To rowspan + 1
            ' rowspan+2 rows are created: row 0 for headers, an auto-height row 1 for the
            ' separator, and rows 2 to rowspan+1 for data. For example, rowspan 10 gives 12 rows.
            Dim row1 As New RowDefinition
            If r = 1 Then
                row1.Height = New GridLength(1, GridUnitType.Auto)
            Else
                row1.Height = New GridLength(1, GridUnitType.Star) '* stretch
            End If
            dgLineNos.RowDefinitions.Add(row1)
        Next

        ' With an offset of 2, the loops stop at Columns.Count - 2, so the table's last column is
        ' never shown. For example, 6 columns display as 5. colcount is forced to at least 1 so
        ' the separator span is valid.
        columnoffset = 2
        For c = 0 To m_dtRecords.Columns.Count - columnoffset
            colcount = colcount + 1
            Dim column As New ColumnDefinition
            column.Width = New GridLength(1, GridUnitType.Star) '* stretch
            dgLineNos.ColumnDefinitions.Add(column)
        Next

        If colcount = 0 Then colcount = 1

        'create column header
        For c = 0 To m_dtRecords.Columns.Count - columnoffset

            ' Header cells go in row 0, one per displayed column, with the name passed through
            ' setMiddleSpace for both text arguments.
            dgLineNos.Children.Add(getColHeaderTextblock(0, c, setMiddleSpace(m_dtRecords.Columns(c).ColumnName), setMiddleSpace(m_dtRecords.Columns(c).ColumnName), HorizontalAlignment.Left))
        Next

        'add line
        Dim lin As New System.Windows.Shapes.Rectangle
        ' The separator sits in row 1 and spans every displayed column.
        lin.HorizontalAlignment = HorizontalAlignment.Stretch
        lin.Stroke = Brushes.LightGray
        lin.StrokeThickness = 1
        Grid.SetRow(lin, 1)
        Grid.SetColumn(lin, 0)
        Grid.SetColumnSpan(lin, colcount)
        dgLineNos.Children.Add(lin)

        'insert content
        setBodyLineNos(columnoffset, colcount)
    End Sub

    Private Sub setBodyLineNos(ByVal columnoffset As Integer, ByVal colspan As Integer)


        ' Nothing is drawn for the empty-table marker or an empty page. Data starts at grid row 2,
        ' below the header and separator.
        If pagerowstartcount < 0 Then Exit Sub
        If pagerowstartcount = pagerowendcount Then Exit Sub


        Dim rowCount As Integer = 2
        For r = pagerowstartcount To pagerowendcount - 1
            'alternate background
            If rowCount Mod 2 = 0 Then
                dgLineNos.Children.Add(RGrid.StackPanel(rowCount, 0, colspan))
            Else
                dgLineNos.Children.Add(RGrid.Border(rowCount, 0, colspan))
            End If
            For c = 0 To m_dtRecords.Columns.Count - columnoffset

                ' Formatting is chosen by column name first, then Int32 columns are centred, and
                ' everything else is left-aligned text.
                If m_dtRecords.Columns(c).ColumnName = "Date" Then
                    ' The cell is converted to text and parsed with the current culture, then
                    ' shown as a short date.
                    dgLineNos.Children.Add(ContentTextblock(rowCount, c, DateTime.Parse(m_dtRecords.Rows(r)(c)).ToShortDateString, HorizontalAlignment.Left, True))
                ElseIf m_dtRecords.Columns(c).ColumnName = "LineNo" Then
                    ' The table row index r is passed, not the grid row, so the link can find its
                    ' source row.
                    dgLineNos.Children.Add(getTextblockJobNoHyperLink(rowCount, c, m_dtRecords.Rows(r)("LineNo"), r))
                ElseIf m_dtRecords.Columns(c).ColumnName = "UnitPrice" Then
                    ' For example, 12.5 shows as the settings currency symbol followed by "12.50",
                    ' right-aligned.
                    dgLineNos.Children.Add(ContentTextblock(rowCount, c, My.Settings.CurrencySymbol + Convert.ToDecimal(m_dtRecords.Rows(r)(c)).ToString("N2"), HorizontalAlignment.Right, True))
                ElseIf m_dtRecords.Columns(c).ColumnName = "LineDiscount" Then
                    ' For example, 5 shows as "5.00%".
                    dgLineNos.Children.Add(ContentTextblock(rowCount, c, Convert.ToDecimal(m_dtRecords.Rows(r)(c)).ToString("N2") + "%", HorizontalAlignment.Right, True))
                ElseIf m_dtRecords.Columns(c).DataType.ToString = "System.Int32" Then
                    dgLineNos.Children.Add(ContentTextblock(rowCount, c, m_dtRecords.Rows(r)(c).ToString, HorizontalAlignment.Center, True))
                Else
                    dgLineNos.Children.Add(ContentTextblock(rowCount, c, m_dtRecords.Rows(r)(c).ToString, HorizontalAlignment.Left, True))
                End If
            Next
            rowCount = rowCount + 1
        Next
    End Sub

    Private Sub hypPrevious_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Moves back one page, for example from start 20 to 10 with rowspan 10, then redraws.
        ' KeepAlive is set to False first.
        KeepAlive = False
        pagerowstartcount = pagerowstartcount - rowspan
        setContentLineNos()
    End Sub

    Private Sub hypNext_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Moves forward one page and redraws. hypNext is enabled only while rows remain, so the
        ' new start stays below the row count.
        KeepAlive = False
        pagerowstartcount = pagerowstartcount + rowspan
        setContentLineNos()
    End Sub


End Class
