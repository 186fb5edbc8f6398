' Shows one of two sales reports in a Windows Forms grid: shipments with their ship-method
' charges, or shipped order lines by sales order type. The report covers the picker's day or
' month, or a range chosen in a dialog, and can be limited to one account. Page_Loaded sets the
' titles, styles the grid, restores the Day/Month toggle from the registry and copies a type
' lookup into dtTypeTotals. It then reaches loadPage through SetModeforAccounts; loadPage calls
' getData, which calls one service method. That method binds the grid, adds a link column and
' fills the per-type totals list. The lf flag holds reloads back until setup ends, and savekeys
' writes the toggle back on unload.
Option Compare Text

Imports System.ServiceModel
Imports valrevio.Functions1
Imports gartara.ReportEnums
Imports gartara
Imports gartara.serviceDataContracts

Imports System.Drawing.Color
Imports System.Windows.Forms
Imports Microsoft.Win32

Imports valrevio.globals1
Imports valrevio.globals2
Imports valrevio.globals3
Imports valrevio.Strings2

Imports System.Windows

Imports valrevio.ErrorLog

Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Drawing

Partial Public Class SalesReportPage

    Dim lp as Integer
    Dim pc as integer

    ''' <summary>
    ''' Load flag: loadPage and the picker's ValueChanged handler do nothing while it is 0, so
    ''' controls changed during setup do not trigger service calls.
    ''' </summary>
    Dim lf As Integer

    ''' <summary>
    ''' Account filter for every reload; 0 means all accounts, and AccountNameCache holds the
    ''' matching caption name.
    ''' </summary>
    Dim AccountID2Cache As Integer = 0
    Dim AccountNameCache As String = ""
    ''' <summary>
    ''' Copy of the ship-method or order-type lookup, plus two string columns; its Clone supplies
    ''' the schema of the totals list.
    ''' </summary>
    Dim dtTypeTotals As New DataTable

    '--passneds
    Dim fromDate As Date = Now
    ''' <summary>
    ''' The range sent to the service; loadPage passes it to settings.DateInterval before getData
    ''' reads it, and the dates dialog can set it directly.
    ''' </summary>
    Dim tillDate As Date = Now
    Dim m_rpt As ReportEnums.ReportType2
    ''' <summary>
    ''' Chooses "Customers" or "Suppliers" wording and is passed to the account dialog;
    ''' statBarSettings sets it True for both known reports.
    ''' </summary>
    Dim m_isCustomer As Boolean = False

    ''' <summary>
    ''' Prefix for the totals strings; it switches to the chosen account's symbol and back to the
    ''' setting when the filter is cleared.
    ''' </summary>
    Dim currSymbol As String = My.Settings.CurrencySymbol

    ''' <summary>
    ''' The report type must be stored before InitializeComponent, because all later branching reads
    ''' m_rpt.
    ''' </summary>
    Sub New(ByVal rpt As ReportEnums.ReportType2)

        m_rpt = rpt

        'This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Titles are set on every load, but the grid setup and data load run only when KeepAlive is
    ''' False. The link handlers set it True before moving to a record page, so returning shows the
    ''' kept grid without asking the service again.
    ''' </summary>
    Private Sub Page_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs)

        statBarSettings()

        ' lf stays 0 while the toggle and lookup are set up, so no partial reload starts.
        lf = 0

        If KeepAlive = False Then

            gridStyle()

            Try
                ' Per-page, per-report key under HKCU\SOFTWARE; GetValue falls back to 0 (False),
                ' and a missing key or unreadable value leaves the toggle as designed.
                Dim masterKey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & "_" & CInt(m_rpt).ToString, True)
                If Not masterKey Is Nothing Then
                    Me.chkMonthInterval.IsChecked = Convert.ToBoolean(masterKey.GetValue("month", 0))
                    masterKey.Close()
                End If
            Catch ex As Exception

            End Try

            If m_rpt = ReportEnums.ReportType2.shipments_consignment_ship_methods Then
                oeShipMethods()

            ElseIf m_rpt = ReportEnums.ReportType2.items_shipped_sales_order_types Then
                oeOrderTypes()

            End If

            ' lf must be 1 before SetModeforAccounts, otherwise its loadPage call would return at
            ' once and the first load would never run.
            lf = 1

            setPage()

            ' The first load always starts unfiltered, with account 0.
            If m_isCustomer = False Then
                SetModeforAccounts(0, "All Suppliers")
            Else
                SetModeforAccounts(0, "All Customers")
            End If

        End If

        lf = 1

    End Sub

    ''' <summary>
    ''' Sets m_isCustomer, the titles and the main filter caption for the two known report types;
    ''' the order-types report also hides the account-filter button and its separator.
    ''' </summary>
    Private Sub statBarSettings()

        If m_rpt = ReportEnums.ReportType2.shipments_consignment_ship_methods Then

            m_isCustomer = True

            Me.WindowTitle = "Sales Reports "
            Me.Title = "Sales Reports"

            Me.txtMainFilter.Text = "Shipments"

        ElseIf m_rpt = ReportEnums.ReportType2.items_shipped_sales_order_types Then

            btnViewAdditionalSearch.Visibility = Windows.Visibility.Collapsed
            sep2.Visibility = Windows.Visibility.Collapsed

            Me.WindowTitle = "Sales Reports"
            Me.Title = "Sales Reports"
            Me.txtMainFilter.Text = "Items Shipped Peformance"

            m_isCustomer = True

        End If

    End Sub


    ''' <summary>
    ''' Goes back when history allows; otherwise it opens a new DashboardPage in the same navigation
    ''' host. btnOK_Click does the same.
    ''' </summary>
    Private Sub mnuClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        If Me.NavigationService.CanGoBack = True Then

            ' -- Go back...
            Me.NavigationService.GoBack()

        Else

            Dim nav As Windows.Navigation.NavigationService = Windows.Navigation.NavigationService.GetNavigationService(Me)
            Dim xx = New DashboardPage
            nav.Navigate(xx)

        End If

    End Sub

    Private Sub mnuExit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        ' Shutdown the WPF app

        System.Windows.Application.Current.Shutdown()

    End Sub

    Private Sub mnuAdminHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        getHelpFile()

    End Sub

    Private Sub mnuAdminAbout_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Dim x As New frmAbout
        x.Show()

    End Sub

    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        getHelpFile()

    End Sub


    Private Sub getHelpFile()

        Dim f As New ManualWindow(UserManual.HomePage, Me.WindowTitle)
        f.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        f.Show()

    End Sub


    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        If Me.NavigationService.CanGoBack = True Then

            ' -- Go back...
            Me.NavigationService.GoBack()

        Else

            Dim nav As Windows.Navigation.NavigationService = Windows.Navigation.NavigationService.GetNavigationService(Me)
            Dim xx = New DashboardPage
            nav.Navigate(xx)

            ' -- Do this if you cannot go back any more...


        End If

    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The second argument True keeps the text on the clipboard after the application exits.
        Windows.Forms.Clipboard.SetDataObject(TableToString(dgv1.DataSource, True), True)
    End Sub


    Private Sub btnExcelDatatable_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Dim p As New ExcelPrintData
        p.CopyToExcel(dgv1.DataSource, "")

    End Sub

    Private Sub btnPrintDatatable_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Dim pr As New PrintGrids
        pr.SourceTable = dgv1.DataSource


        ' Both reports print the same captions; only the fifth argument differs, False for the
        ' shipments report and True otherwise.
        If m_rpt = ReportEnums.ReportType2.shipments_consignment_ship_methods Then
            pr.PrintDatatable(Me.Title, Me.txtMainFilter.Text, Me.txtFilter2.Text, Me.txtCaptionText.Text & "   " & Me.txtInterval.Text, False, False)
        Else
            pr.PrintDatatable(Me.Title, Me.txtMainFilter.Text, Me.txtFilter2.Text, Me.txtCaptionText.Text & "   " & Me.txtInterval.Text, True, False)
        End If

    End Sub

    ''' <summary>
    ''' Works on a Copy, so adding columns does not change the shared Functions1.ShipMethods table;
    ''' any error is logged and dtTypeTotals is left as it was.
    ''' </summary>
    Private Sub oeShipMethods()

        Try

            dtTypeTotals.Columns.Clear()

            dtTypeTotals = Functions1.ShipMethods.Copy

            ' The two added columns hold the type name and the formatted total that the totals
            ' routine writes into each clone row.
            dtTypeTotals.Columns.Add("strAttribute", GetType(String))
            dtTypeTotals.Columns.Add("strAttributeValue", GetType(String))
            dtTypeTotals.Columns("ShipMethodID").ColumnMapping = System.Data.MappingType.Hidden
            dtTypeTotals.Columns("ShipMethod").ColumnMapping = System.Data.MappingType.Hidden

        Catch ex As Exception

            Dim exstr As String

            exstr = Me.Title & " , Error - Unable to load ship methods "

            ErrorLog.WriteMsg(exstr, ex, False)


        End Try



    End Sub

    ''' <summary>
    ''' Same setup as oeShipMethods for the order-type lookup, but an error here is not caught in
    ''' this method.
    ''' </summary>
    Private Sub oeOrderTypes()


        dtTypeTotals = Functions1.SalesOrderTypes.Copy

        dtTypeTotals.Columns.Add("strAttribute", GetType(String))
        dtTypeTotals.Columns.Add("strAttributeValue", GetType(String))
        dtTypeTotals.Columns("OrderTypeID").ColumnMapping = System.Data.MappingType.Hidden
        dtTypeTotals.Columns("OrderType").ColumnMapping = System.Data.MappingType.Hidden

    End Sub

    ''' <summary>
    ''' Columns are cleared, and AutoGenerateColumns lets each service table supply its own columns.
    ''' </summary>
    Private Sub gridStyle()

        With dgv1

            .Columns.Clear()

            .SelectionMode = Windows.Forms.DataGridViewSelectionMode.FullRowSelect
            ' With no add-row placeholder, dgv1.Rows.Count equals the data rows, which the totals
            ' loops and the records-found caption rely on.
            .AllowUserToAddRows = False
            .ScrollBars = ScrollBars.Both
            .AllowUserToDeleteRows = False

            .RowsDefaultCellStyle.BackColor = White
            .AlternatingRowsDefaultCellStyle.BackColor = AliceBlue
            .AlternatingRowsDefaultCellStyle.ForeColor = Black

            .BackgroundColor = System.Drawing.SystemColors.Window
            .BorderStyle = BorderStyle.None
            .ForeColor = Color.Black


            .DefaultCellStyle.SelectionForeColor = Black
            .DefaultCellStyle.SelectionBackColor = LightBlue


            .AutoGenerateColumns = True
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

            .ReadOnly = True

            .RowHeadersDefaultCellStyle.ForeColor = Black
            .RowHeadersDefaultCellStyle.BackColor = Silver
            .RowHeadersDefaultCellStyle.SelectionBackColor = LightBlue

            .ColumnHeadersDefaultCellStyle.ForeColor = Black
            .ColumnHeadersDefaultCellStyle.BackColor = Silver


        End With

    End Sub

    Private Sub btnViewAdditionalSearch_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Dim AccountID As Integer = 0


        ' Pre-selects the account of the highlighted row when the grid has an AccountNo column;
        ' otherwise the dialog opens with 0.
        If dgv1.SelectedRows.Count > 0 Then
            If dgv1.Columns.Contains("AccountNo") Then
                AccountID = CInt(dgv1.SelectedRows(0).Cells("AccountNo").Value)
            End If
        End If


        Dim F2 As New AccountIndexDialog(CStr(AccountID), -1)
        F2.isCustomer = m_isCustomer
        ' Centres on the primary screen; for example, a height of 1080 and a dialog height of 400
        ' give Top = 340.
        F2.Top = (SystemParameters.PrimaryScreenHeight - F2.Height) / 2
        F2.Left = (SystemParameters.PrimaryScreenWidth - F2.Width) / 2

        F2.ShowDialog()

        ' Accept stores the chosen account, name and currency symbol. Cancel with no filter set
        ' returns without reloading; cancel with a filter set clears it to all accounts and the
        ' default symbol.
        If F2.DialogResult = True Then

            currSymbol = F2.retnCurrencySymbol
            AccountID2Cache = F2.retnAccountID
            AccountNameCache = F2.retnAccountName

        Else
            If AccountID2Cache = 0 Then
                Exit Sub
            End If

            currSymbol = My.Settings.CurrencySymbol

            AccountID2Cache = 0
            AccountNameCache = ""

        End If

        SetModeforAccounts(AccountID2Cache, AccountNameCache)


    End Sub


    Private Sub SetModeforAccounts(ByVal AccountID As Integer, ByVal AccountName As String)


        If AccountID = 0 Then

            If m_isCustomer = False Then
                Me.txtFilter2.Text = "All Suppliers"
            Else
                Me.txtFilter2.Text = "All Customers"
            End If



        Else
            ' For example, account 42 named "North" gives "Account: North (42) ".
            Me.txtFilter2.Text = "Account: " & AccountName & " (" & AccountID.ToString & ") "
        End If

        loadPage()


    End Sub

    Private Sub chkMonthInterval_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        setPage()

        loadPage()

    End Sub

    ''' <summary>
    ''' Only the picker's display format changes here; reading the range by day or month happens in
    ''' loadPage through settings.DateInterval.
    ''' </summary>
    Private Sub setPage()

        If Me.chkMonthInterval.IsChecked = False Then
            Me.chkMonthInterval.Content = "Day"
            Me.chkMonthInterval.ToolTip = "day interval"
            Me.wfdateTimeDayPicker.Format = DateTimePickerFormat.Long
        Else
            Me.chkMonthInterval.Content = "Month"
            Me.chkMonthInterval.ToolTip = "month interval"
            Me.wfdateTimeDayPicker.Format = DateTimePickerFormat.Custom
            ' Shows month name and year, so one picker value stands for the whole month.
            Me.wfdateTimeDayPicker.CustomFormat = "MMMM  yyyy"
        End If
    End Sub

    ''' <summary>
    ''' Fires on user edits and on the Previous/Next buttons' value changes, so those buttons reload
    ''' through this handler.
    ''' </summary>
    Private Sub wfdateDayTimePicker_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles wfdateTimeDayPicker.ValueChanged

        If lf = 0 Then Exit Sub

        ' Re-enabling the picker ends any custom dialog range, because btnSelectNewDate disables
        ' it.
        wfdateTimeDayPicker.Enabled = True
        loadPage()


    End Sub

    ''' <summary>
    ''' Steps back one day or one month; the value change then reloads through ValueChanged.
    ''' </summary>
    Private Sub btnPreviousDay_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)


        wfdateTimeDayPicker.Enabled = True

        If Me.chkMonthInterval.IsChecked = False Then

            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddDays(-1)
        Else

            ' AddMonths clamps to the month's end, so 31 March steps back to 28 or 29 February.
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddMonths(-1)


        End If

        e.Handled = True


    End Sub

    Private Sub btnNextDay_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        wfdateTimeDayPicker.Enabled = True

        If Me.chkMonthInterval.IsChecked = False Then

            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddDays(1)
        Else

            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddMonths(1)


        End If

        e.Handled = True

    End Sub


    ''' <summary>
    ''' Chooses the service call for m_rpt and returns the caption suffix; both data methods return
    ''' "", and an unknown report returns "  not found" with the grid untouched.
    ''' </summary>
    Private Function getData(ByVal AccountID As Integer, ByVal fromDate As Date, ByVal tillDate As Date) As String


        ' -- load report selected...

        If m_rpt = ReportEnums.ReportType2.shipments_consignment_ship_methods Then

            Return shipmentconsignmentsDB(AccountID, fromDate, tillDate)

        ElseIf m_rpt = ReportEnums.ReportType2.items_shipped_sales_order_types Then

            Return OrderLinesShippedDB(AccountID, fromDate, tillDate)

        End If

        '-- default
        Return "  not found"

    End Function

    ''' <summary>
    ''' Loads the report for the picker's day or month, or for the range chosen in the dates dialog.
    ''' </summary>
    Private Sub loadPage()
        ' Skipped until Page_Loaded sets lf to 1.
        If lf = 0 Then Exit Sub
        settings.DateInterval(wfdateTimeDayPicker, chkMonthInterval.IsChecked = True, fromDate, tillDate)
        Dim caption As String = getData(AccountID2Cache, fromDate, tillDate)
        ' Counted after getData, so the records-found text reflects the rows just bound.
        txtCaptionText.Text = pelrirex.Strings1.RecordsFound(dgv1.Rows.Count) & caption
        txtInterval.Text = pelrirex.Strings1.DateInterval(DateCaption(fromDate, tillDate))
    End Sub

    ''' <summary>
    ''' The dialog opens with the current range; on OK the picker is disabled, which marks the range
    ''' as custom until the picker changes again.
    ''' </summary>
    Private Sub btnSelectNewDate_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Dim G As New CmpFromToDialog

        G.Top = (SystemParameters.PrimaryScreenHeight - G.Height) / 2
        G.Left = (SystemParameters.PrimaryScreenWidth - G.Width) / 2

        G.DateFrom.SelectedDate = fromDate
        G.DateTo.SelectedDate = tillDate

        G.ShowDialog()

        If G.DialogResult = True Then
            wfdateTimeDayPicker.Enabled = False
            fromDate = G.DateFrom.SelectedDate
            tillDate = G.DateTo.SelectedDate
            loadPage()

        End If


    End Sub

    Private Sub cmdCopyListBoxClipBoard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' Copies the type lookup table dtTypeTotals, not the clone shown in ListBoxTotals.
        Windows.Forms.Clipboard.SetDataObject(TableToString(dtTypeTotals, True), True)


    End Sub


    ''' <summary>
    ''' Opens the record behind a clicked link cell. The ID comes from the first selected row's
    ''' hidden column (RecordID, WorkOrderID or InvoiceID), which stays in the bound table for this.
    ''' </summary>
    Private Sub dgv_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv1.CellContentClick


        ' A negative row index is a header click.
        If e.RowIndex < 0 Then Exit Sub

        ' Under Option Compare Text this name test ignores case.
        If dgv1.Columns(e.ColumnIndex).Name = "ShipNo" Then

            ' Set before navigating, so this page instance is kept and Page_Loaded skips its
            ' rebuild on return.
            KeepAlive = True

            Dim nav As Windows.Navigation.NavigationService = Windows.Navigation.NavigationService.GetNavigationService(Me)
            Dim xg = New ShipmentRecordPage(CInt(dgv1.SelectedRows(0).Cells("RecordID").Value))
            nav.Navigate(xg)

        ElseIf dgv1.Columns(e.ColumnIndex).Name = "LineNo" Then

            Dim nav As Windows.Navigation.NavigationService = Windows.Navigation.NavigationService.GetNavigationService(Me)
            KeepAlive = True
            Dim x = New SalesOrderLinePage(CInt(dgv1.SelectedRows(0).Cells("WorkOrderID").Value), True)
            nav.Navigate(x)

        ElseIf dgv1.Columns(e.ColumnIndex).Name = "InvoiceNo" Then

            Dim nav As Windows.Navigation.NavigationService = Windows.Navigation.NavigationService.GetNavigationService(Me)
            KeepAlive = True
            Dim x = New InvoiceCopyPage(CInt(dgv1.SelectedRows(0).Cells("InvoiceID").Value), "SL", ReportEnums.Tran_Side.invoiceLinesoordersS1)
            nav.Navigate(x)


        End If


    End Sub

    Private Function shipmentconsignmentsDB(ByVal AccountID As Integer, ByVal fromDate As Date, ByVal tillDate As Date) As String


        Try

            Dim p As New glData

            p.fromDate = fromDate
            p.tillDate = tillDate

            ' Clears the previous report's columns before the new table regenerates them.
            dgv1.Columns.Clear()

            Dim dt As New System.Data.DataTable


            ' The channel is closed on success and aborted on failure; a faulted WCF channel
            ' cannot close cleanly. The rethrow reaches the outer Catch, which logs it and still
            ' returns "".
            Dim s As IOperations = ChannelFactoryOp.CreateChannel

            Try
                dt = s.rptloadSalesShippingConsignments(p, AccountID, My.Settings.UserID, m_UserS).Tables(0)

                CType(s, Channels.IChannel).Close()
            Catch
                CType(s, Channels.IChannel).Abort()
                Throw
            End Try


            dgv1.DataSource = dt

            ' RecordID stays in the table for the ShipNo link, but is not shown.
            dt.Columns("RecordID").ColumnMapping = MappingType.Hidden
            dgv1.Columns("RecordID").Visible = False


            ' Totals run before the ShipNo swap; they read only the ShipMethod and Charge cells.
            getshipmentconsignmentsDBTotals()


            ' -- add link column as first col...
            dgv1.Columns.Remove("ShipNo")
            Dim l As New Windows.Forms.DataGridViewLinkColumn

            l.HeaderText = "ShipNo"
            l.Name = "ShipNo"
            l.DataPropertyName = "ShipNo"
            l.ActiveLinkColor = Color.White
            l.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
            l.LinkColor = Color.Blue
            l.TrackVisitedState = True
            l.VisitedLinkColor = Color.DarkRed
            ' Replaces the generated ShipNo column with a link column bound to the same field, at
            ' index 1, so CellContentClick can open the shipment.
            dgv1.Columns.Insert(1, l)


        Catch ex As Exception

            Dim exstr As String

            exstr = Me.Title & " , Error - Unable to load Report "

            ErrorLog.WriteMsg(exstr, ex, False)


        End Try

        Return ""

    End Function

    ''' <summary>
    ''' For each ship method, counts and sums the Charge of matching grid rows and adds a row only
    ''' when at least one row matches. For example, two "Road" rows charging 10.00 and 5.50 with
    ''' symbol "$" give "$15.50 (2)". Any failure is logged and the list keeps its previous
    ''' contents.
    ''' </summary>
    Private Sub getshipmentconsignmentsDBTotals()

        Try

            Dim Tot As Boolean
            Dim iTot As Decimal
            Dim TotValue As Decimal

            Dim tmpTable As New System.Data.DataTable

            ' Clone copies only the schema, so each load builds a fresh totals table.
            tmpTable = dtTypeTotals.Clone

            For j As Integer = 0 To dtTypeTotals.Rows.Count - 1

                iTot = 0
                Tot = False
                TotValue = 0

                For i As Integer = 0 To dgv1.Rows.Count - 1

                    ' String.Compare is case-sensitive; Option Compare Text does not affect it,
                    ' unlike the = test in the click handler.
                    If String.Compare(CStr(dgv1.Rows(i).Cells("ShipMethod").Value), CStr(dtTypeTotals.Rows(j)("ShipMethod"))) = 0 Then
                        Tot = True
                        iTot += 1
                        ' A late-bound add of the cell value, so the Charge column must hold
                        ' numbers.
                        TotValue += dgv1.Rows(i).Cells("Charge").Value

                    End If

                Next


                If Tot = True Then

                    Dim totalsRow As DataRow = tmpTable.NewRow
                    totalsRow("strAttribute") = dtTypeTotals.Rows(j)("ShipMethod")
                    totalsRow("strAttributeValue") = currSymbol & TotValue.ToString("N2") & " (" & iTot.ToString("N0") & ")"
                    tmpTable.Rows.Add(totalsRow)

                End If

            Next

            tmpTable.AcceptChanges()

            ' Binding to the view of a new table replaces the whole list at once.
            ListBoxTotals.ItemsSource = tmpTable.DefaultView

            lblTypeTotals.Text = "Ship Method Totals "


        Catch ex As Exception


            Dim exstr As String
            exstr = Me.Title & ",unable to get totals "
            ErrorLog.WriteMsg(exstr, ex, False)


        End Try

    End Sub


    ''' <summary>
    ''' Loads shipped order lines for the range and account, hides the ID and value columns, adds
    ''' the LineNo link and fills the order-type totals. Service errors are logged after the channel
    ''' is aborted, and "" is returned either way.
    ''' </summary>
    Private Function OrderLinesShippedDB(ByVal AccountID As Integer, ByVal fromDate As Date, ByVal tillDate As Date) As String

        Try

            Dim WorkOrderID As Integer = 0

            Dim p As New glData

            p.fromDate = fromDate
            p.tillDate = tillDate

            Dim dt As New System.Data.DataTable

            Dim s As ISales = ChannelFactoryS.CreateChannel()

            Try
                ' WorkOrderID 0 and the empty string are passed as the method's other filters.
                dt = s.rptSalesShipmentsPeriod(p, WorkOrderID, AccountID, "", 3, My.Settings.UserID, m_UserS).Tables(0)

                CType(s, Channels.IChannel).Close()
            Catch
                CType(s, Channels.IChannel).Abort()
                Throw
            End Try


            dgv1.DataSource = dt

            dt.Columns("WorkOrderID").ColumnMapping = MappingType.Hidden
            dt.Columns("LineValue").ColumnMapping = MappingType.Hidden

            ' Not every result includes uomMultiple, so it is hidden only when present.
            If dt.Columns.Contains("uomMultiple") = True Then
                dt.Columns("uomMultiple").ColumnMapping = MappingType.Hidden
            End If

            ' LineValue is hidden, but the order-type totals still sum it from the grid cells.
            dgv1.Columns("WorkOrderID").Visible = False
            dgv1.Columns("LineValue").Visible = False

            ' -- add link column as first col
            dgv1.Columns.Remove("LineNo")
            Dim l As New Windows.Forms.DataGridViewLinkColumn
            l.DataPropertyName = "LineNo"
            l.Name = "LineNo"
            l.ToolTipText = "Line no"
            l.ReadOnly = True
            l.HeaderText = "Line No"
            l.ActiveLinkColor = Color.White
            l.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
            l.LinkColor = Color.Blue
            l.TrackVisitedState = True
            l.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            l.VisitedLinkColor = Color.DarkRed
            ' Unlike the shipments report, the link goes in as the first column, at index 0.
            dgv1.Columns.Insert(0, l)


            getTotalsOrderLinesShippedTypes()


        Catch ex As Exception

            Dim exstr As String

            exstr = Me.Title & " , Error - Unable to load report"

            ErrorLog.WriteMsg(exstr, ex, False)


        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Same counting and summing as getshipmentconsignmentsDBTotals, keyed on OrderType and summing
    ''' LineValue.
    ''' </summary>
    Private Sub getTotalsOrderLinesShippedTypes()

        ' -- totals function
        Try

            Dim Tot As Boolean
            Dim iTot As Decimal
            Dim TotValue As Decimal

            Dim tmpTable As New System.Data.DataTable

            tmpTable = dtTypeTotals.Clone

            For j As Integer = 0 To dtTypeTotals.Rows.Count - 1

                iTot = 0
                Tot = False
                TotValue = 0

                For i As Integer = 0 To dgv1.Rows.Count - 1

                    If String.Compare(CStr(dgv1.Rows(i).Cells("OrderType").Value), CStr(dtTypeTotals.Rows(j)("OrderType"))) = 0 Then
                        Tot = True
                        iTot += 1
                        TotValue += dgv1.Rows(i).Cells("LineValue").Value

                    End If

                Next


                If Tot = True Then

                    Dim totalsRow As DataRow = tmpTable.NewRow
                    totalsRow("strAttribute") = dtTypeTotals.Rows(j)("OrderType")
                    totalsRow("strAttributeValue") = currSymbol & TotValue.ToString("N2") & " (" & iTot.ToString("N0") & ")"
                    tmpTable.Rows.Add(totalsRow)

                End If

            Next

            tmpTable.AcceptChanges()

            ListBoxTotals.ItemsSource = tmpTable.DefaultView

            lblTypeTotals.Text = "Sales Order Type Totals"


        Catch ex As Exception


            Dim exstr As String
            exstr = Me.Title & ",unable to get totals "
            ErrorLog.WriteMsg(exstr, ex, False)


        End Try

    End Sub

    ''' <summary>
    ''' Runs on every unload, so the toggle is saved even when the page moves to a record page.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As System.Object, e As System.Windows.RoutedEventArgs)

        savekeys()

    End Sub

    ''' <summary>
    ''' Runs on every unload, including navigation to a record page. Creates
    ''' Software\Beltevex\&lt;name&gt;_&lt;report&gt; when it does not exist yet; any registry
    ''' failure is ignored.
    ''' </summary>
    Private Sub savekeys()

        Try
            Dim masterKey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & "_" & CInt(m_rpt).ToString, True)

            If Not masterKey Is Nothing Then
                ' Stored as "True" or "False" text, which Convert.ToBoolean reads back in
                ' Page_Loaded.
                masterKey.SetValue("month", Me.chkMonthInterval.IsChecked.ToString)
                masterKey.Close()

            Else
                ' Registry key names ignore case, so "Software" is the same key as "SOFTWARE";
                ' each Using block disposes its key handle.
                Using softwareKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                    Using beltevex As RegistryKey = softwareKey.CreateSubKey("Beltevex")
                        Using Key As RegistryKey = beltevex.CreateSubKey(Me.Name & "_" & CInt(m_rpt).ToString)
                            Key.SetValue("month", Me.chkMonthInterval.IsChecked.ToString)
                        End Using
                    End Using
                End Using

            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
