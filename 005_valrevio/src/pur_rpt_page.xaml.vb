' Shows one family of supplier purchase reports, chosen by the report type given to the
' constructor, in a Windows Forms grid hosted on a WPF page. The report type sets the title, the
' filter list and which report method runs; the selected filter index then picks the service query
' inside that method. The day and month buttons, the month toggle and the range dialog all feed
' the shared fromDate and tillDate, and every change ends in loadPage, which fills the grid and
' the total, record-count and interval captions. The lf flag holds back event-driven reloads while
' controls are being set up. The filter index and month setting are kept per report type under the
' current user's registry, restored on load and written on unload.
Option Compare Text

Imports gartara.serviceDataContracts
Imports System.Windows.Forms
Imports System.Windows
Imports System.Windows.Controls
Imports System
Imports System.Linq
Imports valrevio.globals1
Imports mireto
Imports pelrirex

Partial Public Class PurchaseReportPage

    ''' <summary>
    ''' lf gates reloading: while it is 0, loadPage and the picker and filter change handlers return
    ''' at once, so controls can be set without starting a service call.
    ''' </summary>
    Private lf As Integer
    Private lp As Integer
    Private pc As Integer

    Dim usePeriodDate As Boolean = True
    ''' <summary>
    ''' fromDate and tillDate are the report range read by every query method; they start at the
    ''' current moment, are set by the range dialog and are passed to settings.DateInterval before
    ''' each load.
    ''' </summary>
    Dim fromDate As Date = Now()
    Dim tillDate As Date = Now()

    ''' <summary>
    ''' Chooses the title, the filter entries, the registry key name and which report method
    ''' loadPage calls.
    ''' </summary>
    Dim m_rptType As SupplierReports

    Sub New(ByVal rptType As SupplierReports)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_rptType = rptType

    End Sub

#Region "Methods..."


    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        setTitle()

        ' lf is set to 1 before the KeepAlive check, so a page returned to from a link still
        ' reacts to its controls while keeping the grid it already shows.
        lf = 1

        If KeepAlive = True Then
            Return
        End If
        ' Held at 0 while the filter list is rebuilt and the saved settings are applied, so those
        ' changes start no load.
        lf = 0

        statBarSettings()
        gridStyle()
        'init settings
        Dim rkey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(("SOFTWARE\Beltevex\" & Me.Name & "_" & m_rptType.ToString), True)
        If Not (rkey Is Nothing) Then

            ' savekeys writes these as strings such as "True" and "2", and Convert parses them
            ' back; the defaults 0 and -1 give an unchecked box and no filter when a value is
            ' missing.
            chkMonthInterval.IsChecked = Convert.ToBoolean(rkey.GetValue("month", 0))

            ' An index of -1 is replaced by the first filter inside loadPage.
            cmbMainFilter.SelectedIndex = Convert.ToInt32(rkey.GetValue("index", -1))

            rkey.Close()
        End If

        lf = 1

        ' setPage runs before loadPage so the picker format matches the restored month setting.
        setPage()
        loadPage()

    End Sub

    Private Sub setTitle()
        ' Only the invoices type gets its own title; the other three share one, and any other
        ' value leaves the title as it was.
        If (m_rptType = SupplierReports.Invoices) Then
            Me.Title = "Purchase Ledger Reports"
            WindowTitle = "Purchase Ledger Reports "
        ElseIf (m_rptType = SupplierReports.ActivitySummary) Then
            Me.Title = "Purchase Reports"
            WindowTitle = "Purchase Reports"
        ElseIf (m_rptType = SupplierReports.DailyOrderActivity) Then
            Me.Title = "Purchase Reports"
            WindowTitle = "Purchase Reports"

        ElseIf (m_rptType = SupplierReports.DailySuppliersAdded) Then
            Me.Title = "Purchase Reports"
            WindowTitle = "Purchase Reports"

        End If
    End Sub
    ''' <summary>
    ''' The order of entries matters: the report methods branch on SelectedIndex, and the index
    ''' saved to the registry refers to these positions, so reordering or inserting an entry changes
    ''' which query a saved setting runs.
    ''' </summary>
    Private Sub statBarSettings()

        cmbMainFilter.Items.Clear()

        If (m_rptType = SupplierReports.Invoices) Then
            cmbMainFilter.Items.Add("Invoices By Region")
            cmbMainFilter.Items.Add("Debit Notes By Region")

        ElseIf (m_rptType = SupplierReports.ActivitySummary) Then
            cmbMainFilter.Items.Add("Deliveries by Category")
            cmbMainFilter.Items.Add("Deliveries Top Suppliers")
            cmbMainFilter.Items.Add("Deliveries Top Items")
            cmbMainFilter.Items.Add("Deliveries Top Purchase Prices")

            cmbMainFilter.Items.Add("Top Items Returned")
        ElseIf (m_rptType = SupplierReports.DailyOrderActivity) Then
            cmbMainFilter.Items.Add("New Orders Printed")
            cmbMainFilter.Items.Add("Orders Received")

            ' Index 2 here runs the same accountsAdded report as the daily suppliers type.
            cmbMainFilter.Items.Add("Suppliers Added")

        ElseIf (m_rptType = SupplierReports.DailySuppliersAdded) Then
            cmbMainFilter.Items.Add("Suppliers Added")

        End If
    End Sub
    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs)
        ' Shuts down the whole application, not only this page.
        System.Windows.Application.Current.Shutdown()
    End Sub
    Private Sub mnuAdminHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub


    Private Sub mnuAdminAbout_Click(sender As Object, e As RoutedEventArgs)
        Dim f As valrevio.frmAbout = New frmAbout
        f.Show()

    End Sub
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    ''' <summary>
    ''' Goes back in the navigation history when there is any; otherwise opens a new dashboard page.
    ''' btnOK does the same.
    ''' </summary>
    Private Sub mnuClose_Click(sender As Object, e As RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            NavigationService.Navigate(New valrevio.DashboardPage)
        End If

    End Sub
    Private Sub getHelpFile()
        ' Opens the purchasing section of the manual, titled with this page's window title.
        Dim f As New ManualWindow(UserManual.PurchasingIndex, WindowTitle)

        f.WindowStartupLocation = WindowStartupLocation.CenterScreen
        f.Show()
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            NavigationService.Navigate(New valrevio.DashboardPage)
        End If

    End Sub
    Private Sub btnCopyToClipBoard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The second argument True asks Windows Forms to keep the clipboard data after the
        ' application exits.
        Windows.Forms.Clipboard.SetDataObject(TableToString(dgv1.DataSource, True), True)
    End Sub
    Private Sub btnExcelDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        'load data in to excel app
        Dim x As New ExcelPrintData()

        x.CopyToExcel(dgv1.DataSource, "")

    End Sub
    Private Sub btnPrintDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' An empty grid prints nothing.
        If dgv1.Rows.Count = 0 Then
            Return
        End If
        Dim xPrintClass As New PrintGrids
        xPrintClass.SourceTable = dgv1.DataSource

        Dim x As Integer
        ' Grid columns that are hidden, such as BalanceValue in the suppliers-added report, are
        ' marked Hidden on the source table so the printout matches the screen; only columns found
        ' in the table by the same name are changed.
        For x = 0 To dgv1.Columns.Count - 1
            If dgv1.Columns(x).Visible = False Then
                If xPrintClass.SourceTable.Columns.Contains(dgv1.Columns(x).Name) Then
                    xPrintClass.SourceTable.Columns(dgv1.Columns(x).Name).ColumnMapping = System.Data.MappingType.Hidden
                End If

            End If
        Next
        ' The print header takes the page title, the filter name, the total text, and the
        ' record-count caption joined to the interval text by three spaces.
        xPrintClass.PrintDatatable(Title, cmbMainFilter.Text, txtStock.Text, txtCaptionText.Text & "   " & txtInterval.Text, False, False, True)


    End Sub
    Private Sub gridStyle()

        With dgv1
            .SelectionMode = Windows.Forms.DataGridViewSelectionMode.FullRowSelect
            .AllowUserToAddRows = False
            .ScrollBars = ScrollBars.Both
            .AllowUserToDeleteRows = False
            .RowsDefaultCellStyle.BackColor = System.Drawing.Color.White
            .AlternatingRowsDefaultCellStyle.BackColor = System.Drawing.Color.AliceBlue
            .AlternatingRowsDefaultCellStyle.ForeColor = System.Drawing.Color.Black
            .BackgroundColor = System.Drawing.SystemColors.Window
            .BorderStyle = BorderStyle.None
            .ForeColor = System.Drawing.Color.Black
            .DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
            .DefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue
            ' Must stay True: every report only sets DataSource and relies on columns built from
            ' the returned table.
            .AutoGenerateColumns = True
            .AutoSizeColumnsMode = Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
            .ReadOnly = True
            .RowHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.Black
            .RowHeadersDefaultCellStyle.BackColor = System.Drawing.Color.Silver
            .RowHeadersDefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue
            .ColumnHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.Black
            .ColumnHeadersDefaultCellStyle.BackColor = System.Drawing.Color.Silver
        End With
    End Sub

#End Region

    ''' <summary>
    ''' Fires for user edits and when the day and month buttons set Value, which is why those
    ''' buttons never call loadPage themselves.
    ''' </summary>
    Private Sub wfdateDayTimePicker_ValueChanged(sender As Object, e As EventArgs) Handles wfdateTimeDayPicker.ValueChanged
        If lf = 0 Then
            Return
        End If

        ' Re-enabling the picker leaves the dialog-range mode, so the picker's day or month is
        ' used again.
        wfdateTimeDayPicker.Enabled = True
        loadPage()


    End Sub

    Private Sub btnPreviousDay_Click(sender As Object, e As RoutedEventArgs)
        wfdateTimeDayPicker.Enabled = True
        ' Xor True inverts the checkbox: unchecked steps one day, checked steps one month.
        ' AddMonths clamps to the month end, so 31 March minus one month lands on the last day of
        ' February.
        If chkMonthInterval.IsChecked Xor True Then
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddDays(-1)
        Else
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddMonths(-1)
        End If
    End Sub

    Private Sub btnNextDay_Click(sender As Object, e As RoutedEventArgs)
        wfdateTimeDayPicker.Enabled = True

        ' Same stepping as the previous-day button; the reload happens in the picker's
        ' ValueChanged handler.
        If chkMonthInterval.IsChecked Xor True Then
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddDays(1)
        Else
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddMonths(1)
        End If

    End Sub

    Private Sub btnSelectNewDate_Click(sender As Object, e As RoutedEventArgs)
        Dim x As New CmpFromToDialog

        ' Centres the dialog on the primary screen, e.g. a 1080-pixel-high screen and a 300-pixel
        ' dialog give Top = 390.
        x.Top = (SystemParameters.PrimaryScreenHeight - x.Height) / 2
        x.Left = (SystemParameters.PrimaryScreenWidth - x.Width) / 2

        ' The dialog opens with the range currently in use.
        x.DateFrom.SelectedDate = fromDate
        x.DateTo.SelectedDate = tillDate
        x.ShowDialog()
        If x.DialogResult = True Then
            ' Disabling the picker marks that the dialog's range is in use; the next day or month
            ' step enables it again.
            wfdateTimeDayPicker.Enabled = False
            fromDate = x.DateFrom.SelectedDate
            tillDate = x.DateTo.SelectedDate
            loadPage()
        End If
    End Sub

    Private Sub cmbMainFilter_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        If lf = 0 Then
            Return
        End If
        loadPage()
        ' Marked handled so the selection change stops at this combo box.
        e.Handled = True
    End Sub

    Private Sub chkMonthInterval_Click(sender As Object, e As RoutedEventArgs)
        ' Reformats the picker for the new interval, then reloads with it.
        setPage()
        loadPage()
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
        Select Case m_rptType
            Case SupplierReports.Invoices : txtStock.Text = getInvoicedData(fromDate, tillDate)
            Case SupplierReports.ActivitySummary : txtStock.Text = getRankingdata(fromDate, tillDate)
            Case Else : getDailyReports() : Return
        End Select
        txtCaptionText.Text = Strings1.RecordsFound(dgv1.Rows.Count)
        txtInterval.Text = Strings1.DateInterval(DateCaption(fromDate, tillDate))
    End Sub
    Private Sub setPage()

        ' Day mode uses the long date format; month mode shows only the month name and year.
        If chkMonthInterval.IsChecked Xor True Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"
            wfdateTimeDayPicker.Format = DateTimePickerFormat.Long
        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"
            wfdateTimeDayPicker.Format = DateTimePickerFormat.Custom
            wfdateTimeDayPicker.CustomFormat = "MMMM  yyyy"
        End If

    End Sub

    ''' <summary>
    ''' Runs for both daily types; loadPage returns right after calling it, so each branch here sets
    ''' the total and the two captions itself.
    ''' </summary>
    Private Sub getDailyReports()

        If m_rptType = SupplierReports.DailyOrderActivity Then
            If cmbMainFilter.SelectedIndex = 0 Then 'new orders
                Dim z As New glData
                Dim tempDecTot As Decimal
                z.fromDate = fromDate
                z.tillDate = tillDate
                ' Each query opens a fresh service channel and closes it as soon as the table
                ' comes back; the grid binds the returned table.
                Dim x As gartara.IOperations = ChannelFactoryOp.CreateChannel
                dgv1.DataSource = x.rptPurchaseSummary("countnew", z, 0, My.Settings.UserID, m_UserS)
                CType(x, System.ServiceModel.Channels.IChannel).Close()
                Dim y As Integer
                For y = 0 To dgv1.Rows.Count - 1
                    ' Sums the Net column over all rows, e.g. 120.00 and 80.50 give 200.50, shown
                    ' after the currency symbol with two decimals and group separators.
                    tempDecTot = tempDecTot + dgv1.Rows(y).Cells("Net").Value
                Next
                txtStock.Text = My.Settings.CurrencySymbol & tempDecTot.ToString("N2")


                txtCaptionText.Text = Strings1.RecordsFound(dgv1.Rows.Count)
                txtInterval.Text = Strings1.DateInterval(DateCaption(fromDate, tillDate))

            ElseIf cmbMainFilter.SelectedIndex = 1 Then 'orders received
                Dim z As New glData
                Dim x As gartara.IOperations
                Dim y As Integer
                Dim qNetTotal As Decimal
                z.fromDate = fromDate
                z.tillDate = tillDate
                x = ChannelFactoryOp.CreateChannel
                dgv1.DataSource = x.rptPurchaseSummary("rpt_bght_received", z, 0, My.Settings.UserID, m_UserS)
                CType(x, System.ServiceModel.Channels.IChannel).Close()
                For y = 0 To dgv1.Rows.Count - 1
                    ' Same Net total as the new-orders branch, over the received orders.
                    qNetTotal = qNetTotal + dgv1.Rows(y).Cells("Net").Value
                Next
                txtStock.Text = My.Settings.CurrencySymbol & qNetTotal.ToString("N2")
                txtCaptionText.Text = Strings1.RecordsFound(dgv1.Rows.Count)
                txtInterval.Text = Strings1.DateInterval(DateCaption(fromDate, tillDate))

            ElseIf cmbMainFilter.SelectedIndex = 2 Then ' suppliers added

                accountsAdded()
            End If

        ElseIf m_rptType = SupplierReports.DailySuppliersAdded Then

            ' The daily suppliers type has one filter entry and runs accountsAdded whatever the
            ' index.
            accountsAdded()

        End If

        'to look like hyperlink
        If dgv1.Columns.Contains("ItemNumber") Then
            ' The generated text column is swapped for a link column bound to the same field at
            ' the same position; the name must stay "ItemNumber" because the click handler routes
            ' on it.
            Dim xindex As Integer
            xindex = dgv1.Columns("ItemNumber").Index
            dgv1.Columns.Remove("ItemNumber")
            Dim linkColumn As New Windows.Forms.DataGridViewLinkColumn
            linkColumn.HeaderText = "ItemNumber"
            linkColumn.Name = "ItemNumber"
            linkColumn.DataPropertyName = "ItemNumber"
            linkColumn.ActiveLinkColor = System.Drawing.Color.White
            linkColumn.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
            linkColumn.LinkColor = System.Drawing.Color.Blue
            linkColumn.TrackVisitedState = True
            linkColumn.VisitedLinkColor = System.Drawing.Color.DarkRed
            dgv1.Columns.Insert(xindex, linkColumn)
        End If

    End Sub
    ''' <summary>
    ''' Loads the suppliers added in the range, rewrites each balance as display text and totals the
    ''' raw balances into the header.
    ''' </summary>
    Private Sub accountsAdded()
        Dim x As gartara.IOperations
        Dim z As New glData
        z.fromDate = fromDate
        z.tillDate = tillDate
        Dim tempTable As New DataTable
        Dim tempDecTot As Decimal
        Dim y As Integer
        Dim linkColumn As Windows.Forms.DataGridViewLinkColumn
        x = ChannelFactoryOp.CreateChannel
        ' The returned table is copied so its Balance cells can be rewritten here.
        tempTable = x.rptPurchasingPeriod(z, 0, "", 0, "new_suppliers_added", My.Settings.UserID, m_UserS).Copy
        CType(x, System.ServiceModel.Channels.IChannel).Close()
        For y = 0 To tempTable.Rows.Count - 1
            ' Balance becomes text built from the row's own currency symbol and BalanceValue,
            ' while the numeric BalanceValue feeds the total.
            tempTable.Rows(y).Item("Balance") = BalanceSuffix(tempTable.Rows(y).Item("CurrencySymbol"), tempTable.Rows(y).Item("BalanceValue"), "")
            tempDecTot = tempDecTot + tempTable.Rows(y).Item("BalanceValue")
        Next

        ' Clears columns left by the previous report, including any inserted link column, before
        ' the new table binds.
        dgv1.Columns.Clear()
        ' Hidden is the same mapping the print routine uses to leave a column out.
        tempTable.Columns("CurrencySymbol").ColumnMapping = System.Data.MappingType.Hidden
        dgv1.DataSource = tempTable
        dgv1.Columns("BalanceValue").Visible = False
        dgv1.Columns("Balance").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        ' AccountNo is replaced by a link column at position 1; fill weights of 50 against 275
        ' give Name 5.5 times the account column's share of the width.
        dgv1.Columns.Remove("AccountNo")
        linkColumn = New Windows.Forms.DataGridViewLinkColumn
        linkColumn.HeaderText = "Account No"
        linkColumn.FillWeight = 50
        linkColumn.Name = "AccountNo"
        linkColumn.DataPropertyName = "AccountNo"
        linkColumn.ActiveLinkColor = System.Drawing.Color.White
        linkColumn.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
        linkColumn.LinkColor = System.Drawing.Color.Blue
        linkColumn.TrackVisitedState = True
        linkColumn.VisitedLinkColor = System.Drawing.Color.DarkRed
        dgv1.Columns.Insert(1, linkColumn)
        dgv1.Columns("Name").FillWeight = 275
        ' The header total uses the user's own currency symbol, not the rows' symbols.
        txtStock.Text = BalanceSuffix(My.Settings.CurrencySymbol, tempDecTot, "")
        txtCaptionText.Text = Strings1.RecordsFound(dgv1.Rows.Count)
        txtInterval.Text = Strings1.DateInterval(DateCaption(fromDate, tillDate))
    End Sub
    ''' <summary>
    ''' Fills the grid for the selected activity filter and returns its formatted total; a filter
    ''' index outside 0 to 4 leaves the grid empty and returns "".
    ''' </summary>
    Private Function getRankingdata(ByVal fromDate As Date, ByVal tillDate As Date) As String
        Dim returnStr As String = ""
        ' Dropping old columns lets the new table generate its own set, so a link column from an
        ' earlier report does not remain.
        dgv1.Columns.Clear()

        ' Index 0 is the "Deliveries by Category" entry in the filter list.
        If cmbMainFilter.SelectedIndex = 0 Then 'top items type
            Dim y As Integer
            Dim x As gartara.IOperations
            Dim qNetTotal As Decimal
            Dim z As New glData
            z.fromDate = fromDate
            z.tillDate = tillDate
            x = ChannelFactoryOp.CreateChannel

            dgv1.DataSource = x.rptPurchaseSummary("item_type", z, 0, My.Settings.UserID, m_UserS)

            CType(x, System.ServiceModel.Channels.IChannel).Close()

            For y = 0 To dgv1.Rows.Count - 1
                qNetTotal = dgv1.Rows(y).Cells("Net").Value + qNetTotal
            Next
            returnStr = My.Settings.CurrencySymbol & qNetTotal.ToString("N2")

        ElseIf cmbMainFilter.SelectedIndex = 1 Then 'top suppliers
            Dim y As Integer
            Dim x As gartara.IOperations
            Dim z As New glData
            Dim qNetTotal As Decimal
            z.fromDate = fromDate
            z.tillDate = tillDate

            x = ChannelFactoryOp.CreateChannel
            dgv1.DataSource = x.SupplierActivityReceiving(z, My.Settings.UserID, m_UserS)

            CType(x, System.ServiceModel.Channels.IChannel).Close()

            For y = 0 To dgv1.Rows.Count - 1
                qNetTotal = qNetTotal + dgv1.Rows(y).Cells("Net").Value
            Next
            returnStr = My.Settings.CurrencySymbol & qNetTotal.ToString("N2")
        ElseIf cmbMainFilter.SelectedIndex = 2 Then 'items received
            Dim y As Integer
            Dim x As gartara.IOperations
            Dim z As New glData
            Dim qNetTotal As Decimal
            z.fromDate = fromDate
            z.tillDate = tillDate

            x = ChannelFactoryOp.CreateChannel
            dgv1.DataSource = x.SupplierActivityItemsReceived(z, 0, My.Settings.UserID, m_UserS)

            CType(x, System.ServiceModel.Channels.IChannel).Close()

            For y = 0 To dgv1.Rows.Count - 1
                qNetTotal = qNetTotal + dgv1.Rows(y).Cells("Net").Value
            Next
            returnStr = My.Settings.CurrencySymbol & qNetTotal.ToString("N2")
        ElseIf cmbMainFilter.SelectedIndex = 3 Then 'top purchase prices by item
            Dim y As Integer
            Dim x As gartara.IOperations
            Dim z As New glData
            Dim qNetTotal As Decimal
            z.fromDate = fromDate
            z.tillDate = tillDate
            x = ChannelFactoryOp.CreateChannel
            dgv1.DataSource = x.rptPurchaseSummary("top_purchaseprices", z, 0, My.Settings.UserID, m_UserS)
            CType(x, System.ServiceModel.Channels.IChannel).Close()
            For y = 0 To dgv1.Rows.Count - 1
                ' This total uses Quantity times UnitPrice per row instead of a Net column, e.g. 3
                ' at 2.50 plus 10 at 1.20 gives 19.50.
                qNetTotal = (dgv1.Rows(y).Cells("Quantity").Value * dgv1.Rows(y).Cells("UnitPrice").Value) + qNetTotal
            Next

            returnStr = My.Settings.CurrencySymbol & qNetTotal.ToString("N2")

        ElseIf cmbMainFilter.SelectedIndex = 4 Then 'top items returned


            Dim fd As New glData
            fd.fromDate = fromDate
            fd.tillDate = tillDate

            Dim y As Integer
            ' Returned items come through a separate channel factory and interface from the other
            ' queries.
            Dim xc As gartara.IAccountsJ = ChannelFactoryAJ.CreateChannel

            dgv1.DataSource = xc.rjItemsLoad(0, fd, 2, True, My.Settings.UserID, m_UserS)
            CType(xc, System.ServiceModel.Channels.IChannel).Close()
            Dim qNetTotal As Decimal
            For y = 0 To dgv1.Rows.Count - 1
                qNetTotal = qNetTotal + dgv1.Rows(y).Cells("Net").Value
            Next

            returnStr = My.Settings.CurrencySymbol & qNetTotal.ToString("N2")
        End If

        'to look like hyperlink
        If dgv1.Columns.Contains("ItemNumber") Then
            ' Same link-column swap as in getDailyReports, keeping the column's position and name
            ' for the click handler.
            Dim xindex As Integer
            xindex = dgv1.Columns("ItemNumber").Index
            dgv1.Columns.Remove("ItemNumber")
            Dim linkColumn As New Windows.Forms.DataGridViewLinkColumn
            linkColumn.HeaderText = "ItemNumber"
            linkColumn.Name = "ItemNumber"
            linkColumn.DataPropertyName = "ItemNumber"
            linkColumn.ActiveLinkColor = System.Drawing.Color.White
            linkColumn.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
            linkColumn.LinkColor = System.Drawing.Color.Blue
            linkColumn.TrackVisitedState = True
            linkColumn.VisitedLinkColor = System.Drawing.Color.DarkRed
            dgv1.Columns.Insert(xindex, linkColumn)
        End If


        Return returnStr
    End Function
    Private Function getInvoicedData(ByVal fromDate As Date, ByVal tillDate As Date) As String
        ' The result is returned through the function name; it stays "" when the filter index is
        ' neither 0 nor 1 or a query fails.
        getInvoicedData = ""
        Try

            Dim yz As New glData
            yz.fromDate = fromDate
            yz.tillDate = tillDate

            If cmbMainFilter.SelectedIndex = 0 Then 'by region
                Dim TotDecAmount As Decimal
                Dim i As Integer
                Dim x As gartara.IOperations
                x = ChannelFactoryOp.CreateChannel
                dgv1.DataSource = x.rptPurchaseSummary("invoiced_byregion", yz, 0, My.Settings.UserID, m_UserS)
                CType(x, System.ServiceModel.Channels.IChannel).Close()
                For i = 0 To dgv1.Rows.Count - 1
                    ' Each row adds Net plus Shipping plus Tax, e.g. 100 + 5 + 21 adds 126 to the
                    ' running amount.
                    TotDecAmount = dgv1.Rows(i).Cells("Net").Value + TotDecAmount + dgv1.Rows(i).Cells("Shipping").Value + dgv1.Rows(i).Cells("Tax").Value
                Next
                getInvoicedData = My.Settings.CurrencySymbol & TotDecAmount.ToString("N2")
            ElseIf cmbMainFilter.SelectedIndex = 1 Then 'by region
                Dim TotDecAmount As Decimal
                Dim i As Integer
                Dim x As gartara.IOperations
                x = ChannelFactoryOp.CreateChannel
                dgv1.DataSource = x.rptPurchaseSummary("debitnotes_byregion", yz, 0, My.Settings.UserID, m_UserS)
                CType(x, System.ServiceModel.Channels.IChannel).Close()
                For i = 0 To dgv1.Rows.Count - 1
                    ' Debit notes are totalled with the same Net, Shipping and Tax formula.
                    TotDecAmount = dgv1.Rows(i).Cells("Net").Value + TotDecAmount + dgv1.Rows(i).Cells("Shipping").Value + dgv1.Rows(i).Cells("Tax").Value
                Next
                getInvoicedData = My.Settings.CurrencySymbol & TotDecAmount.ToString("N2")
            End If

        Catch exx As Exception

            ' A failure is logged with the page title and leaves the total empty instead of
            ' raising to the caller.
            Dim eMsg As String = Me.Title & ",unable to load purchase report "
            ErrorLog.WriteMsg(eMsg, exx, False)
        End Try
    End Function

#Region "hyperlink"
    Private Sub dgv_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv1.CellContentClick

        ' Clicks on the column header row or the row headers give an index of -1 and are ignored.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then
            Return
        End If

        If dgv1.Columns(e.ColumnIndex).Name = "AccountNo" Then

            KeepAlive = True 'so that any page loading also does not load data
            ' The value comes from the first selected row; gridStyle sets full-row selection, so a
            ' click selects the row it lands in.
            NavigationService.Navigate(New valrevio.AccountPage("PL", dgv1.SelectedRows(0).Cells("AccountNo").Value))
            Return
        ElseIf dgv1.Columns(e.ColumnIndex).Name = "ItemNumber" Then

            ' Daily new orders open that order's lines, returned items open the item movement
            ' report, and any other item link opens the purchase history report.
            If m_rptType = SupplierReports.DailyOrderActivity And cmbMainFilter.SelectedIndex = 0 Then
                KeepAlive = True
                NavigationService.Navigate(New valrevio.PurchaseOrderLinesPage(dgv1.SelectedRows(0).Cells("ItemNumber").Value))
            ElseIf m_rptType = SupplierReports.ActivitySummary And cmbMainFilter.SelectedIndex = 4 Then
                KeepAlive = True
                NavigationService.Navigate(New valrevio.ReportPage(gartara.ReportEnums.ReportKind.itemMovement, 0, dgv1.SelectedRows(0).Cells("ItemNumber").Value))
            Else

                KeepAlive = True
                NavigationService.Navigate(New valrevio.ReportPage(gartara.ReportEnums.ReportKind.purchaseHistory, 0, dgv1.SelectedRows(0).Cells("ItemNumber").Value))
            End If

            Return
        End If

    End Sub
#End Region

    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        ' Settings are saved on every unload, including when a grid link navigates away.
        savekeys()

    End Sub
    Private Sub savekeys()
        Try
            ' Opens the per-report key for writing; it is Nothing on the first save, before the
            ' key exists.
            Dim rkey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(("SOFTWARE\Beltevex\" & Me.Name & "_" & m_rptType.ToString), True)
            'set keys

            If Not (rkey Is Nothing) Then
                rkey.SetValue("month", chkMonthInterval.IsChecked.ToString)
                rkey.SetValue("index", cmbMainFilter.SelectedIndex.ToString)

                rkey.Close()
                Return
            End If

            ' On the first save the key path is created under the current user's Software key;
            ' CreateSubKey also opens a key that already exists.
            Dim key0 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
            Dim key1 As Microsoft.Win32.RegistryKey = key0.CreateSubKey("Beltevex")

            ' The values are stored as strings, which Page_Loaded turns back into a Boolean and an
            ' index with Convert.
            Dim key2 As Microsoft.Win32.RegistryKey = key1.CreateSubKey(Me.Name & "_" & m_rptType.ToString)
            key2.SetValue("month", chkMonthInterval.IsChecked.ToString)
            key2.SetValue("index", cmbMainFilter.SelectedIndex.ToString)

            key2.Close()

        Catch ex As Exception

        End Try

    End Sub

End Class
