' Shows one of four customer sales report families in a hosted WinForms grid, chosen by the report
' type passed to the constructor. Page_Loaded builds the filter list, restores the saved interval
' mode and filter index from the current user's registry, styles the grid and calls loadPage.
' Every later date, filter or interval change goes back through loadPage, which hands off to the
' invoice, ranking or daily loaders. Each loader opens a service channel, binds the returned table
' to dgv1, swaps key columns for link columns and returns or writes a currency total. The lf flag
' holds off reloads while controls are being set, and savekeys writes the choices back when the
' page unloads.
Option Compare Text
Imports gartara
Imports gartara.serviceDataContracts
Imports gartara.ReportEnums
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Windows
Imports System.Windows.Navigation
Imports Microsoft.Win32
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Windows.Controls
Imports System.Windows.Documents.Serialization
Imports valrevio.globals_server
Imports pelrirex
Imports System.Printing
Imports valrevio.globals1
Imports mireto.globals2
Imports mireto
Imports valrevio.globals3
Imports valrevio.globals4
Imports valrevio.globals5
Imports System.Windows.Forms
Imports System.Drawing

Partial Public Class SalesReportPage2

    ''' <summary>
    ''' Members are numbered from 1, and the member name (not the number) is part of the registry
    ''' key used by Page_Loaded and savekeys, so renaming a member orphans that report's saved
    ''' interval and filter.
    ''' </summary>
    Enum CustomerReports
        DailyShippingAndOrders = 1
        DailyCustomersAdded = 2
        ActivitySummary = 3
        Invoices = 4

    End Enum
    ''' <summary>
    ''' While 0, loadPage and the date picker and filter handlers return at once, so control changes
    ''' made during setup do not start service calls; 1 lets them load.
    ''' </summary>
    Dim lf As Integer 'load flag
    Dim lp As Integer 'load page
    Dim pc As Integer 'pop up in column
    Dim usePeriodDate As Boolean = True
    ''' <summary>
    ''' fromDate and tillDate both start at the current moment and are the range every loader sends
    ''' to the service; the dates dialog overwrites them, and loadPage passes them to
    ''' settings.DateInterval before any loader reads them.
    ''' </summary>
    Dim fromDate As Date = Now
    Dim tillDate As Date = Now
    ''' <summary>
    ''' Fixed for the page's lifetime by the constructor; it picks the title, the filter list, which
    ''' loader runs, the registry key and where link clicks navigate.
    ''' </summary>
    Dim m_rptType As CustomerReports

    Public Sub New(ByVal rpt As CustomerReports)
        InitializeComponent()
        ' Stored after InitializeComponent and before Loaded fires, so setTitle and
        ' statBarSettings in Page_Loaded already see the chosen report.
        m_rptType = rpt
    End Sub

    Private Sub Page_Loaded(
            ByVal sender As System.Object,
            ByVal e As System.Windows.RoutedEventArgs)
        ' Runs before the KeepAlive check, so the title is set again even when a kept-alive page
        ' is shown once more.
        setTitle()


        ' lf is raised before the early exit so that a kept-alive page returning from a link click
        ' keeps reacting to control changes without reloading or rereading the registry.
        lf = 1

        ' A kept-alive page still has its grid, dates and filter from before navigation, so
        ' nothing is rebuilt.
        If Me.KeepAlive Then Exit Sub
        ' Holds off loads while the filter list is rebuilt and the saved index and month flag are
        ' applied, since those assignments raise SelectionChanged and Click-related changes.
        lf = 0

        statBarSettings()

        Dim subkeyStock As Microsoft.Win32.RegistryKey
        ' Key name is the page name plus the report type, e.g.
        ' SOFTWARE\Beltevex\soe_rpt_page_Invoices, so each report type keeps its own choices.
        subkeyStock = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & "_" & m_rptType.ToString, True)

        If subkeyStock IsNot Nothing Then
            ' savekeys stores the flag as the text "True" or "False", which Convert.ToBoolean
            ' parses; with no value the default 0 gives False, i.e. day mode.
            chkMonthInterval.IsChecked = Convert.ToBoolean(subkeyStock.GetValue("month", 0))
            ' Stored as text such as "2"; the default -1 leaves no selection, and loadPage then
            ' falls back to the first filter.
            cmbMainFilter.SelectedIndex = Convert.ToInt32(subkeyStock.GetValue("index", -1))
            subkeyStock.Close()
        End If

        gridStyle()

        lf = 1
        ' setPage must run before loadPage so the picker shows the day or month format matching
        ' the restored check box.
        setPage()
        loadPage()

    End Sub
    Private Sub statBarSettings()

        ' Item positions are the indices tested in getInvoicedData, getRankingdata,
        ' getDailyReports and dgv_CellContentClick, and are what the registry stores, so inserting
        ' or reordering an item changes which report a saved index opens.
        cmbMainFilter.Items.Clear()
        If m_rptType = CustomerReports.Invoices Then
            cmbMainFilter.Items.Add("Invoiced by Price Type")
            cmbMainFilter.Items.Add("Invoiced by Region")
            cmbMainFilter.Items.Add("Credit Notes by Region")
        ElseIf m_rptType = CustomerReports.ActivitySummary Then
            cmbMainFilter.Items.Add("Current Orders by Customer")
            cmbMainFilter.Items.Add("Current Orders by Item")
            cmbMainFilter.Items.Add("Shipments by Item Category")
            cmbMainFilter.Items.Add("Shipments by Order Entry UserName")
            cmbMainFilter.Items.Add("Shipments Top Customers")
            cmbMainFilter.Items.Add("Shipments Top Items")
            cmbMainFilter.Items.Add("Shipments Top Prices")
            cmbMainFilter.Items.Add("Shipments by Sales Order Type")
            ' Index 8 of this list is also the one that sends ItemNumber clicks to the
            ' unissued-item report.
            cmbMainFilter.Items.Add("Returns Top Items Credited to Stock")
        ElseIf m_rptType = CustomerReports.DailyShippingAndOrders Then ' daily shipping & orders
            cmbMainFilter.Items.Add("Items Shipped")
            cmbMainFilter.Items.Add("New Orders")
            cmbMainFilter.Items.Add("Customers Added")

        ElseIf m_rptType = CustomerReports.DailyCustomersAdded Then
            ' The only entry, so index 0 is the only selection for this report type.
            cmbMainFilter.Items.Add("Customers Added")
        End If

    End Sub
    Private Sub setTitle()
        If m_rptType = CustomerReports.Invoices Then
            ' The title also heads the printout and prefixes the error messages logged by the
            ' loaders.
            Title = "Sales Ledger Reports "
            WindowTitle = "Sales Ledger Reports "
        ElseIf m_rptType = CustomerReports.ActivitySummary Then
            Title = "Sales Reports"
            WindowTitle = "Sales Reports"
        ElseIf m_rptType = CustomerReports.DailyShippingAndOrders OrElse m_rptType = CustomerReports.DailyCustomersAdded Then
            Title = "Sales Reports"
            WindowTitle = "Sales Reports"
        End If
    End Sub
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        ' Opens the sales section of the manual in a separate window titled like this page.
        Dim gethelp As New ManualWindow(UserManual.SalesIndex, WindowTitle)
        gethelp.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        gethelp.Show()
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        ' Returns to the page that opened this one; when there is no back history the dashboard is
        ' opened in the same navigation host instead.
        If Me.NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
            Dim page As New DashboardPage
            nav.Navigate(page)
        End If
    End Sub
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' Copies the bound table behind dgv1 as text so it can be pasted elsewhere; the final True
        ' keeps it on the clipboard after the application exits.
        System.Windows.Forms.Clipboard.SetDataObject(TableToString(dgv1.DataSource, True), True)
    End Sub
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim xlcopy As New ExcelPrintData
        xlcopy.CopyToExcel(dgv1.DataSource, "")
    End Sub
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim LastColumn As Integer
        ' Nothing to print for an empty grid.
        If dgv1.Rows.Count = 0 Then Exit Sub
        Dim prnt As New PrintGrids

        ' The printer gets the grid's bound table, not its cells, so grid-only formatting such as
        ' link columns is not printed.
        prnt.SourceTable = dgv1.DataSource ' get the datatable
        'hide columns that are not visible in the grid.
        LastColumn = dgv1.Columns.Count - 1
        ' Marks the table column behind each hidden grid column as Hidden so it is left out of the
        ' print, e.g. BalanceValue in the customers-added grid prints only as its formatted
        ' Balance text.
        For intLoop As Integer = 0 To LastColumn
            If dgv1.Columns(intLoop).Visible = False Then
                ' Only columns that exist in the table are changed; grid columns without a
                ' matching table column are skipped.
                If prnt.SourceTable.Columns.Contains(dgv1.Columns(intLoop).Name) Then prnt.SourceTable.Columns(dgv1.Columns(intLoop).Name).ColumnMapping = MappingType.Hidden
            End If
        Next

        ' Heading is the page title, subheading the selected filter, and the footer the record
        ' count and date interval shown on the page.
        prnt.PrintDatatable(Title, cmbMainFilter.Text, "", txtCaptionText.Text & "   " & txtInterval.Text, False, False, True)
    End Sub

    Private Sub gridStyle()

        With dgv1

            ' Whole-row selection lets the link click handler read the clicked row through
            ' SelectedRows(0).
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .AllowUserToAddRows = False
            .ScrollBars = ScrollBars.Both
            .AllowUserToDeleteRows = False
            .RowsDefaultCellStyle.BackColor = Color.White
            .AlternatingRowsDefaultCellStyle.BackColor = Color.AliceBlue
            .AlternatingRowsDefaultCellStyle.ForeColor = Color.Black
            .BackgroundColor = System.Drawing.SystemColors.Window
            .BorderStyle = BorderStyle.None
            .ForeColor = Color.Black
            .DefaultCellStyle.SelectionForeColor = Color.Black
            .DefaultCellStyle.SelectionBackColor = Color.LightBlue
            ' Columns are generated from whatever table the service returns, so each filter can
            ' bind a different shape; loaders then replace some generated columns with link
            ' columns.
            .AutoGenerateColumns = True
            ' In Fill mode columns share the width by FillWeight, which the loaders adjust for
            ' Name and AccountNo.
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .ReadOnly = True
            .RowHeadersDefaultCellStyle.ForeColor = Color.Black
            .RowHeadersDefaultCellStyle.BackColor = Color.Silver
            .RowHeadersDefaultCellStyle.SelectionBackColor = Color.LightBlue
            .ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
            .ColumnHeadersDefaultCellStyle.BackColor = Color.Silver
        End With

    End Sub

    Private Sub wfdateDayTimePicker_ValueChanged(sender As Object, e As System.EventArgs) Handles wfdateTimeDayPicker.ValueChanged
        ' Ignored while setup or loadPage itself is changing controls.
        If lf = 0 Then Exit Sub
        ' Re-enables the picker that btnSelectNewDate_Click disables when a range is chosen.
        wfdateTimeDayPicker.Enabled = True
        loadPage()
    End Sub

    Private Sub btnPreviousDay_Click(sender As Object, e As RoutedEventArgs)
        ' The Value change below raises ValueChanged, which reloads, so no explicit loadPage call
        ' is made here.
        wfdateTimeDayPicker.Enabled = True
        If chkMonthInterval.IsChecked = False Then
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddDays(-1)
        Else
            ' In month mode the picker steps a whole month; AddMonths clamps the day, so 31 March
            ' steps back to 28 or 29 February.
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddMonths(-1)
        End If

    End Sub

    Private Sub btnNextDay_Click(sender As Object, e As RoutedEventArgs)
        wfdateTimeDayPicker.Enabled = True
        If chkMonthInterval.IsChecked = False Then
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddDays(1)
        Else
            ' Forward month step; 31 January becomes the last day of February.
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddMonths(1)
        End If
    End Sub

    Private Sub btnSelectNewDate_Click(sender As Object, e As RoutedEventArgs)
        Dim datepicker As New CmpFromToDialog
        ' Centres the dialog on the primary screen rather than on this page.
        datepicker.Top = (SystemParameters.PrimaryScreenHeight - datepicker.Height) / 2
        datepicker.Left = (SystemParameters.PrimaryScreenWidth - datepicker.Width) / 2

        ' The dialog opens with the range currently in use so the user edits it rather than
        ' starting over.
        datepicker.DateFrom.SelectedDate = fromDate
        datepicker.DateTo.SelectedDate = tillDate

        datepicker.ShowDialog()
        ' DialogResult is nullable; only an explicit True applies the new range, so cancelling or
        ' closing leaves the dates and grid as they were.
        If datepicker.DialogResult = True Then
            ' Disabling the picker keeps its day or month from being applied while a custom range
            ' is in effect; any picker step enables it again.
            wfdateTimeDayPicker.Enabled = False 'disable day/ month date picker
            ' if and from valid dates selected setup page
            fromDate = datepicker.DateFrom.SelectedDate
            tillDate = datepicker.DateTo.SelectedDate
            loadPage()
        End If

    End Sub


    Private Sub cmbMainFilter_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        ' Skips the reload triggered when loadPage or setup assigns SelectedIndex.
        If lf = 0 Then Exit Sub
        loadPage()
        ' Marks the routed SelectionChanged as handled so it does not bubble to parent elements.
        e.Handled = True
    End Sub
    Private Sub chkMonthInterval_Click(sender As Object, e As RoutedEventArgs)
        ' setPage only changes the picker's format, so loadPage must follow to fetch data for the
        ' new day or month interval.
        setPage() 'format control parameters provided month setting
        loadPage() ' reload page to retrieve data 
    End Sub


    ''' <summary>
    ''' Loads the selected filter for the picker's day or month, or for the range chosen in the
    ''' dates dialog. The daily reports set their own totals, caption and interval.
    ''' </summary>
    Private Sub loadPage()
        If lf = 0 Then Exit Sub
        ' The first filter when none was saved; lf keeps SelectionChanged from loading twice.
        If cmbMainFilter.SelectedIndex < 0 Then lf = 0 : cmbMainFilter.SelectedIndex = 0 : lf = 1
        settings.DateInterval(wfdateTimeDayPicker, chkMonthInterval.IsChecked = True, fromDate, tillDate)
        If m_rptType = CustomerReports.Invoices Then
            ' The Invoices and ActivitySummary loaders fill dgv1 and return the formatted total,
            ' which is shown in txtStock.
            txtStock.Text = getInvoicedData(fromDate, tillDate)
        ElseIf m_rptType = CustomerReports.ActivitySummary Then
            txtStock.Text = getRankingdata(fromDate, tillDate)
        Else
            ' The daily loaders write txtStock, the record count and the interval themselves, so
            ' the shared caption code below is skipped.
            getDailyReports()
            Exit Sub
        End If
        ' Caption is built from the grid's row count after binding, so it reflects the rows
        ' actually shown.
        txtCaptionText.Text = Strings1.RecordsFound(dgv1.Rows.Count)
        txtInterval.Text = Strings1.DateInterval(DateCaption(fromDate, tillDate))
    End Sub
    Private Sub setPage()
        ' Changes display only; it neither reloads nor changes the dates.
        If chkMonthInterval.IsChecked = False Then 'page is in daily interval
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"
            wfdateTimeDayPicker.Format = DateTimePickerFormat.Long


        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"
            wfdateTimeDayPicker.Format = DateTimePickerFormat.Custom
            ' Shows the month name and year, e.g. March  2024, with the two spaces kept from the
            ' format string.
            wfdateTimeDayPicker.CustomFormat = "MMMM  yyyy"
        End If


    End Sub

    Private Sub getDailyReports()
        If m_rptType = CustomerReports.DailyShippingAndOrders Then
            ' Indices follow the DailyShippingAndOrders list: 0 items shipped, 1 new orders, 2
            ' customers added.
            If cmbMainFilter.SelectedIndex = 0 Then ' daily shipping 
                loadTabPageSales(fromDate, tillDate)
            ElseIf cmbMainFilter.SelectedIndex = 1 Then 'daily orders
                Dim glSDatap As New glData
                glSDatap.fromDate = fromDate
                glSDatap.tillDate = tillDate
                ' Each call opens its own channel and closes it straight after the call returns.
                Dim ch As ISales = ChannelFactoryS.CreateChannel
                dgv1.DataSource = ch.rptPeriodSalesOrdersReceived(glSDatap, 0, "count", "", My.Settings.UserID, m_UserS)
                CType(ch, IChannel).Close()
                ' Decimal starts at 0, so an empty result shows the currency symbol followed by
                ' 0.00.
                Dim stockTake As Decimal
                For intLoop As Integer = 0 To dgv1.Rows.Count - 1
                    ' Adds each row's Net value; for Net values 120.50 and 80 the total is 200.50.
                    stockTake = stockTake + dgv1.Rows.Item(intLoop).Cells("Net").Value

                Next

                ' N2 gives two decimals with group separators, so 1234.5 shows as the currency
                ' symbol followed by 1,234.50 under a culture that groups with commas.
                txtStock.Text = My.Settings.CurrencySymbol & stockTake.ToString("N2")

            ElseIf cmbMainFilter.SelectedIndex = 2 Then 'customers added
                customersAdded()
            End If

        ElseIf m_rptType = CustomerReports.DailyCustomersAdded Then
            customersAdded()
        End If
        ' The generated text column is removed and a link column bound to the same field is
        ' inserted at its old position, so column order and data stay the same while the cells
        ' become clickable for dgv_CellContentClick.
        If (dgv1.Columns.Contains("ItemNumber")) Then ' make item number lookup
            Dim idx As Integer = dgv1.Columns("ItemNumber").Index
            dgv1.Columns.Remove("ItemNumber")
            Dim linkAccountNumber = New System.Windows.Forms.DataGridViewLinkColumn
            linkAccountNumber.HeaderText = "ItemNumber"
            ' The name must stay ItemNumber, because dgv_CellContentClick selects its target by
            ' column name.
            linkAccountNumber.Name = "ItemNumber"
            linkAccountNumber.DataPropertyName = "ItemNumber"
            linkAccountNumber.ActiveLinkColor = System.Drawing.Color.White
            linkAccountNumber.LinkBehavior = LinkBehavior.HoverUnderline
            linkAccountNumber.LinkColor = System.Drawing.Color.Blue
            linkAccountNumber.TrackVisitedState = True
            linkAccountNumber.VisitedLinkColor = System.Drawing.Color.DarkRed
            dgv1.Columns.Insert(idx, linkAccountNumber)
        End If
        ' Runs for every daily filter, including customersAdded, which leaves its own rows in
        ' dgv1.
        txtCaptionText.Text = RecordsFound(dgv1.Rows.Count)
        txtInterval.Text = Strings.DateInterval(DateCaption(fromDate, tillDate))

    End Sub

    Private Sub customersAdded()
        Dim stockTake As Decimal
        Dim glSD As New glData
        glSD.fromDate = fromDate
        glSD.tillDate = tillDate
        Dim dt As New DataTable

        Dim ch As ISales = ChannelFactoryS.CreateChannel
        ' The returned table is copied so the Balance text written below changes only the local
        ' copy.
        dt = ch.NewCustomersAdded(glSD, My.Settings.UserID, m_UserS).Copy
        CType(ch, IChannel).Close()

        For intLoop As Integer = 0 To dt.Rows.Count - 1
            ' Each row's Balance is formatted from that row's own currency symbol and numeric
            ' BalanceValue, while the running total below adds the raw BalanceValue.
            dt.Rows.Item(intLoop).Item("Balance") = Strings2.BalanceSuffix(dt.Rows(intLoop).Item("CurrencySymbol"), dt.Rows(intLoop).Item("BalanceValue"), "")
            stockTake = stockTake + dt.Rows.Item(intLoop).Item("BalanceValue")
        Next
        ' Clears columns left by an earlier filter, including link columns inserted by hand, which
        ' rebinding alone would not remove.
        dgv1.Columns.Clear()
        ' A Hidden column mapping keeps the table's currency column from being generated as a grid
        ' column.
        dt.Columns("CurrencySymbol").ColumnMapping = MappingType.Hidden 'hide account currency code
        dgv1.DataSource = dt
        ' BalanceValue stays in the table for the total but is hidden; btnPrintDatatable_Click
        ' then leaves it out of the print as well.
        dgv1.Columns("BalanceValue").Visible = False 'hide value.
        dgv1.Columns("Balance").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        ' The generated AccountNo column is replaced by a link column bound to the same field and
        ' inserted as the second column.
        dgv1.Columns.Remove("AccountNo")
        Dim linkAccountNumber = New System.Windows.Forms.DataGridViewLinkColumn
        linkAccountNumber.HeaderText = "Account No"
        linkAccountNumber.FillWeight = 50
        linkAccountNumber.Name = "AccountNo"
        linkAccountNumber.DataPropertyName = "AccountNo"
        linkAccountNumber.ActiveLinkColor = System.Drawing.Color.White
        linkAccountNumber.LinkBehavior = LinkBehavior.HoverUnderline
        linkAccountNumber.LinkColor = System.Drawing.Color.Blue
        linkAccountNumber.TrackVisitedState = True
        linkAccountNumber.VisitedLinkColor = System.Drawing.Color.DarkRed
        dgv1.Columns.Insert(1, linkAccountNumber)
        ' With Fill sizing, Name at 250 against AccountNo at 50 gives Name five times the width
        ' share of the account column.
        dgv1.Columns.Item("Name").FillWeight = 250
        ' The total uses the page's own currency symbol, whichever currencies the rows carry.
        txtStock.Text = Strings2.BalanceSuffix(My.Settings.CurrencySymbol, stockTake, "")
    End Sub

    Private Sub loadTabPageSales(fromdate As Date, tilldate As Date)
        Dim gL As New glData
        Try
            gL.fromDate = fromdate
            gL.tillDate = tilldate
            Dim stockTake As Decimal

            Dim ch As ISales = ChannelFactoryS.CreateChannel
            ' A channel whose call failed is aborted, not closed, and the exception is rethrown to
            ' the outer handler, which logs it.
            Try
                ' The service returns a data set; only its first table is shown.
                dgv1.DataSource = ch.rptSalesShipmentsPeriod(gL, 0, 0, "", 1, My.Settings.UserID, m_UserS).Tables(0)
                CType(ch, IChannel).Close()
            Catch
                CType(ch, IChannel).Abort()
                Throw
            End Try

            For intLoop As Integer = 0 To dgv1.Rows.Count - 1
                stockTake = stockTake + dgv1.Rows.Item(intLoop).Cells("Net").Value
            Next
            txtStock.Text = My.Settings.CurrencySymbol & stockTake.ToString("N2")

        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error - Unable to read order history "
            WriteMsg(msg, ex, False)
        End Try
    End Sub

    Private Function getRankingdata(fromDate As Date, tillDate As Date) As String
        ' Returns an empty string when the index matches no filter.
        getRankingdata = ""
        ' Removes link columns left from a previous filter before the new table is bound.
        dgv1.Columns.Clear()
        ' Indices follow the ActivitySummary list in statBarSettings; filters 0 and 1 show current
        ' orders and do not pass the date range.
        If cmbMainFilter.SelectedIndex = 0 Then ' ' load the current customer orders with items awaiting delivery
            Dim ch As ISales = ChannelFactoryS.CreateChannel
            dgv1.DataSource = ch.oeAckload(0, "customer", My.Settings.UserID, m_UserS)
            CType(ch, IChannel).Close()

            dgv1.Columns.Remove("AccountNo")
            Dim linkAccountNumber = New System.Windows.Forms.DataGridViewLinkColumn
            linkAccountNumber.HeaderText = "Account No"
            linkAccountNumber.FillWeight = 50
            linkAccountNumber.Name = "AccountNo"
            linkAccountNumber.DataPropertyName = "AccountNo"
            linkAccountNumber.ActiveLinkColor = System.Drawing.Color.White
            linkAccountNumber.LinkBehavior = LinkBehavior.HoverUnderline
            linkAccountNumber.LinkColor = System.Drawing.Color.Blue
            linkAccountNumber.TrackVisitedState = True
            linkAccountNumber.VisitedLinkColor = System.Drawing.Color.DarkRed
            ' Here the account link column goes first, unlike customersAdded where it is second.
            dgv1.Columns.Insert(0, linkAccountNumber)
            dgv1.Columns.Item("Name").FillWeight = 250
            Dim stockTake As Decimal
            For intLoop As Integer = 0 To dgv1.Rows.Count - 1
                stockTake = stockTake + dgv1.Rows.Item(intLoop).Cells("Net").Value
            Next

            getRankingdata = My.Settings.CurrencySymbol & stockTake.ToString("N2")

        ElseIf cmbMainFilter.SelectedIndex = 1 Then ' load the current item orders

            Dim ch As ISales = ChannelFactoryS.CreateChannel
            dgv1.DataSource = ch.oeAckload(0, "count", My.Settings.UserID, m_UserS)
            CType(ch, IChannel).Close()
            Dim stockTake As Decimal
            For intLoop As Integer = 0 To dgv1.Rows.Count - 1
                stockTake = stockTake + dgv1.Rows.Item(intLoop).Cells("Net").Value

            Next

            getRankingdata = My.Settings.CurrencySymbol & stockTake.ToString("N2")

        ElseIf cmbMainFilter.SelectedIndex = 2 Then 'shipments by item category
            ' Filters 2, 3 and 7 differ only in the attribute name passed to loadbyAttribute,
            ' which fills dgv1 and returns the total.
            getRankingdata = loadbyAttribute("item_type", fromDate, tillDate)
        ElseIf cmbMainFilter.SelectedIndex = 3 Then 'shipments by entry user
            getRankingdata = loadbyAttribute("username", fromDate, tillDate)
        ElseIf cmbMainFilter.SelectedIndex = 4 Then 'shipments by customer
            Dim gl As New glData
            gl.fromDate = fromDate
            gl.tillDate = tillDate
            Dim ch As ISales = ChannelFactoryS.CreateChannel
            dgv1.DataSource = ch.CustomerActivityShipments(gl, My.Settings.UserID, m_UserS)
            CType(ch, IChannel).Close()
            dgv1.Columns.Remove("AccountNo")
            Dim linkAccountNumber = New System.Windows.Forms.DataGridViewLinkColumn
            linkAccountNumber.HeaderText = "Account No"
            linkAccountNumber.FillWeight = 50
            linkAccountNumber.Name = "AccountNo"
            linkAccountNumber.DataPropertyName = "AccountNo"
            linkAccountNumber.ActiveLinkColor = System.Drawing.Color.White
            linkAccountNumber.LinkBehavior = LinkBehavior.HoverUnderline
            linkAccountNumber.LinkColor = System.Drawing.Color.Blue
            linkAccountNumber.TrackVisitedState = True
            linkAccountNumber.VisitedLinkColor = System.Drawing.Color.DarkRed
            dgv1.Columns.Insert(0, linkAccountNumber)
            dgv1.Columns.Item("Name").FillWeight = 250
            Dim stockTake As Decimal
            For intLoop As Integer = 0 To dgv1.Rows.Count - 1
                stockTake = stockTake + dgv1.Rows.Item(intLoop).Cells("Net").Value
            Next

            getRankingdata = My.Settings.CurrencySymbol & stockTake.ToString("N2")

        ElseIf cmbMainFilter.SelectedIndex = 5 Then 'shipments by item
            Dim gl As New glData
            gl.fromDate = fromDate
            gl.tillDate = tillDate
            Dim ch As ISales = ChannelFactoryS.CreateChannel
            dgv1.DataSource = ch.CustomerActivityItemShipments(gl, 0, My.Settings.UserID, m_UserS)
            CType(ch, IChannel).Close()
            Dim stockTake As Decimal
            For intLoop As Integer = 0 To dgv1.Rows.Count - 1
                stockTake = stockTake + dgv1.Rows.Item(intLoop).Cells("Net").Value
            Next
            getRankingdata = My.Settings.CurrencySymbol & stockTake.ToString("N2")

        ElseIf cmbMainFilter.SelectedIndex = 6 Then 'shipments by price in various levels

            Dim gl As New glData
            gl.fromDate = fromDate
            gl.tillDate = tillDate
            Dim ch As ISales = ChannelFactoryS.CreateChannel
            ' Only the first table of the returned data set is shown.
            dgv1.DataSource = ch.activitySummarySP(gl, "oe_allPrices", My.Settings.UserID, m_UserS).Tables(0)
            CType(ch, IChannel).Close()

            Dim stockTake As Decimal
            For intLoop As Integer = 0 To dgv1.Rows.Count - 1
                ' This report has no Net column, so the total is Quantity times UnitPrice per row:
                ' rows of 3 at 2.50 and 1 at 10 total 17.50.
                stockTake = stockTake + dgv1.Rows.Item(intLoop).Cells("Quantity").Value * dgv1.Rows.Item(intLoop).Cells("UnitPrice").Value
            Next
            getRankingdata = My.Settings.CurrencySymbol & stockTake.ToString("N2")
        ElseIf cmbMainFilter.SelectedIndex = 7 Then 'shipments by order type
            getRankingdata = loadbyAttribute("ordertype", fromDate, tillDate)
        ElseIf cmbMainFilter.SelectedIndex = 8 Then '     Returns Top Items credited to stock
            ' The returns report uses a different service contract and channel factory from the
            ' other filters.
            Dim ch As IAccountsJ = ChannelFactoryAJ.CreateChannel
            Dim gl As New glData
            gl.fromDate = fromDate
            gl.tillDate = tillDate
            dgv1.DataSource = ch.rjItemsLoad(0, gl, 3, True, My.Settings.UserID, m_UserS)
            CType(ch, IChannel).Close()

            Dim stockTake As Decimal
            For intLoop As Integer = 0 To dgv1.Rows.Count - 1
                stockTake = stockTake + dgv1.Rows.Item(intLoop).Cells("Net").Value
            Next

            getRankingdata = My.Settings.CurrencySymbol & stockTake.ToString("N2")

        End If

        ' Turns any ItemNumber column into a link column in place, whichever filter produced it,
        ' so item clicks work across filters.
        If (dgv1.Columns.Contains("ItemNumber")) Then ' make item number lookup
            Dim idx As Integer = dgv1.Columns("ItemNumber").Index
            dgv1.Columns.Remove("ItemNumber")
            Dim linkAccountNumber = New System.Windows.Forms.DataGridViewLinkColumn
            linkAccountNumber.HeaderText = "ItemNumber"
            linkAccountNumber.Name = "ItemNumber"
            linkAccountNumber.DataPropertyName = "ItemNumber"
            linkAccountNumber.ActiveLinkColor = System.Drawing.Color.White
            linkAccountNumber.LinkBehavior = LinkBehavior.HoverUnderline
            linkAccountNumber.LinkColor = System.Drawing.Color.Blue
            linkAccountNumber.TrackVisitedState = True
            linkAccountNumber.VisitedLinkColor = System.Drawing.Color.DarkRed
            dgv1.Columns.Insert(idx, linkAccountNumber)
        End If
    End Function
    ''' <summary>
    ''' Shows rptAttributesSL's rows for the attribute in dgv1. A failed call aborts the channel
    ''' and is thrown on to the caller, which logs it.
    ''' </summary>
    Private Sub showAttributesSL(ByVal Attribute As String, ByVal glSD As glData)
        Dim ch As ISales = ChannelFactoryS.CreateChannel
        Try
            dgv1.DataSource = ch.rptAttributesSL(Attribute, glSD, 0, My.Settings.UserID, m_UserS)
            CType(ch, IChannel).Close()
        Catch
            CType(ch, IChannel).Abort()
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Returns the currency-formatted sum of Net over the rows shown; if the call fails the error
    ''' is logged and the empty string set at the start is returned.
    ''' </summary>
    Private Function loadbyAttribute(ByVal Attribute As String, fromDate As Date, tillDate As Date) As String

        Try
            loadbyAttribute = ""
            Dim glSD As New glData
            glSD.fromDate = fromDate
            glSD.tillDate = tillDate

            showAttributesSL(Attribute, glSD)

            Dim stockTake As Decimal
            For intLoop As Integer = 0 To dgv1.Rows.Count - 1
                ' Same running total as elsewhere, with the operands in the other order.
                stockTake = dgv1.Rows.Item(intLoop).Cells("Net").Value + stockTake
            Next

            loadbyAttribute = My.Settings.CurrencySymbol & stockTake.ToString("N2")

        Catch ex As Exception
            Dim msg0 As String = Me.Title & ",unable to load customer attribute details." & Attribute
            WriteMsg(msg0, ex, False)
        End Try

    End Function
    ''' <summary>
    ''' Each of the three filters fetches a different attribute report and totals Net plus Shipping
    ''' plus Tax per row; failures are logged and return an empty string.
    ''' </summary>
    Private Function getInvoicedData(fromDate As Date, tillDate As Date) As String

        Try
            getInvoicedData = ""
            Dim glSD As New glData
            glSD.fromDate = fromDate
            glSD.tillDate = tillDate
            If cmbMainFilter.SelectedIndex = 0 Then 'invoiced by price code
                showAttributesSL("invoiced_bypricetype", glSD)

                Dim stockTake As Decimal
                For intLoop As Integer = 0 To dgv1.Rows.Count - 1
                    ' A row with Net 100, Shipping 5 and Tax 21 adds 126 to the total.
                    stockTake = stockTake + dgv1.Rows.Item(intLoop).Cells("Net").Value + dgv1.Rows.Item(intLoop).Cells("Shipping").Value + dgv1.Rows.Item(intLoop).Cells("Tax").Value
                Next

                getInvoicedData = My.Settings.CurrencySymbol & stockTake.ToString("N2")

            ElseIf cmbMainFilter.SelectedIndex = 1 Then 'invoiced by region
                showAttributesSL("invoiced_byregion", glSD)

                Dim stockTake As Decimal
                For intLoop As Integer = 0 To dgv1.Rows.Count - 1
                    stockTake = stockTake + dgv1.Rows.Item(intLoop).Cells("Net").Value + dgv1.Rows.Item(intLoop).Cells("Shipping").Value + dgv1.Rows.Item(intLoop).Cells("Tax").Value
                Next

                getInvoicedData = My.Settings.CurrencySymbol & stockTake.ToString("N2")

            ElseIf cmbMainFilter.SelectedIndex = 2 Then 'credit notes by region
                ' Credit notes are totalled the same way as invoices, with the same three columns.
                showAttributesSL("creditnotes_byregion", glSD)

                Dim stockTake As Decimal
                For intLoop As Integer = 0 To dgv1.Rows.Count - 1
                    stockTake = stockTake + dgv1.Rows.Item(intLoop).Cells("Net").Value + dgv1.Rows.Item(intLoop).Cells("Shipping").Value + dgv1.Rows.Item(intLoop).Cells("Tax").Value
                Next

                getInvoicedData = My.Settings.CurrencySymbol & stockTake.ToString("N2")
            End If
        Catch ex As Exception
            Dim msg0 As String = Me.Title & ",unable to load customer report"
            WriteMsg(msg0, ex, False)
        End Try
    End Function
    Private Sub dgv_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgv1.CellContentClick
        ' A negative row index is a header click, which has no row to open.
        If e.RowIndex < 0 Then Exit Sub
        ' Option Compare Text makes these column name tests case-insensitive.
        If dgv1.Columns(e.ColumnIndex).Name = "AccountNo" Then
            ' Account links from the customers-added and invoice reports open the sales ledger
            ' account page; other reports, including the customers-added filter of the daily
            ' shipping report, open the balance page.
            If m_rptType = CustomerReports.DailyCustomersAdded OrElse m_rptType = CustomerReports.Invoices Then
                ' Keeping the page alive makes Page_Loaded skip its rebuild when the user comes
                ' back, so the grid and choices remain.
                Me.KeepAlive = True
                Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
                ' The row is read from the selection, which full-row selection sets to the clicked
                ' row.
                Dim page As New AccountPage("SL", dgv1.SelectedRows(0).Cells("AccountNo").Value)
                nav.Navigate(page)
            Else
                Me.KeepAlive = True
                Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
                Dim page As New AccountBalancePage(dgv1.SelectedRows(0).Cells("AccountNo").Value)
                nav.Navigate(page)
            End If

        ElseIf dgv1.Columns(e.ColumnIndex).Name = "ItemNumber" Then
            Me.KeepAlive = True
            ' ActivitySummary filter 8 is the returns list, whose item links open the
            ' unissued-item report.
            If m_rptType = CustomerReports.ActivitySummary And cmbMainFilter.SelectedIndex = 8 Then

                Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
                Dim page As New ReportPage(ReportKind.item_unissued, 0, dgv1.SelectedRows(0).Cells("ItemNumber").Value)
                nav.Navigate(page)
            ElseIf m_rptType = CustomerReports.ActivitySummary And cmbMainFilter.SelectedIndex = 1 Then
                Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
                Dim page As New OrderLinesReportPage(dgv1.SelectedRows(0).Cells("ItemNumber").Value)
                nav.Navigate(page)
            Else
                ' Every other item link opens the item history report.
                Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
                Dim page As New ReportPage(ReportKind.itemHistoryU, 0, dgv1.SelectedRows(0).Cells("ItemNumber").Value)
                nav.Navigate(page)
            End If
        End If
    End Sub

    Private Sub Page_UnLoaded(
          sender As Object,
          e As System.Windows.RoutedEventArgs)
        ' Unloaded also fires when a link navigates away, so the current choices are saved then
        ' too.
        savekeys()

    End Sub
    Private Sub savekeys()

        Try
            Dim subkeyStock As Microsoft.Win32.RegistryKey
            ' Same key as Page_Loaded reads, opened for writing; it is missing the first time a
            ' report type is closed.
            subkeyStock = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & "_" & m_rptType.ToString, True)
            If subkeyStock IsNot Nothing Then
                ' Values are written as text, which Page_Loaded converts back with
                ' Convert.ToBoolean and Convert.ToInt32.
                subkeyStock.SetValue("month", chkMonthInterval.IsChecked.ToString)
                subkeyStock.SetValue("index", cmbMainFilter.SelectedIndex.ToString)
                subkeyStock.Close()
            Else
                ' First save for this report type: the parent key under Software and the page key
                ' are created, then the same two values are written.
                Dim keytype As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                Dim keysch As RegistryKey = keytype.CreateSubKey("Beltevex")
                Dim key As Microsoft.Win32.RegistryKey = keysch.CreateSubKey(Me.Name & "_" & m_rptType.ToString)
                key.SetValue("month", chkMonthInterval.IsChecked.ToString)
                key.SetValue("index", cmbMainFilter.SelectedIndex.ToString)
                key.Close()
                keysch.Close()
                keytype.Close()
            End If
        Catch ex As Exception
        End Try

    End Sub
End Class
