' Shows one of several date-bounded reports, chosen by the RptCombo3 value given to the
' constructor, in a hosted Windows Forms grid, with a filter combo, a day or month picker, and
' copy, Excel and print buttons. Page_Loaded fills the filter list for the kind, restores the
' saved filter and interval from a registry key kept per kind, styles the grid and calls loadPage;
' loadPage derives the date range and dispatches to the report method for the kind, and
' Page_UnLoaded writes the settings back. Each report method fetches its table through opCall,
' binds it, swaps chosen columns for link columns and writes or returns a totals line. Clicks in
' the grid navigate to detail pages with KeepAlive set, so coming back keeps the loaded report
' instead of rebuilding it. The lf field gates the event handlers so programmatic changes during
' setup start no reload, and Option Compare Text makes string comparisons in this file, such as
' the column-name checks, case-insensitive.
Option Compare Text
Imports System.ServiceModel
Imports pelrirex.Strings1
Imports gartara.ReportEnums
Imports gartara.serviceDataContracts
Imports valrevio.Strings2
Imports valrevio.Functions1
Imports valrevio.globals1
Imports valrevio.globals2

Partial Public Class ReportComboPage
    ''' <summary>
    ''' Load flag: 0 while the page is being set up and 1 afterwards. The filter, picker and
    ''' loadPage handlers return at once on 0, so programmatic changes to the combo or picker during
    ''' setup do not start a report load.
    ''' </summary>
    Dim lf As Int32
    Dim lp As Integer
    Dim pc As Integer
    ''' <summary>
    ''' Read once when the page is built and used in the totals text of the report methods.
    ''' </summary>
    Dim currSym As String = My.Settings.CurrencySymbol
    ''' <summary>
    ''' Start and end of the report interval. Both start at the current time, are passed to
    ''' settings.DateInterval on each loadPage and are overwritten by the range chosen in the dates
    ''' dialog; every report call and caption reads them.
    ''' </summary>
    Dim fromDate As DateTime = Now
    Dim tillDate As DateTime = Now
    ''' <summary>
    ''' Item number given to the constructor. Only the item-detail kind uses it: for the header
    ''' label, as the item sent to its report call, and as the target of the label's item
    ''' navigation.
    ''' </summary>
    Dim m_key As String
    Dim m_ItemNo As String = "Selected Item"
    ''' <summary>
    ''' Filter source for the two transaction kinds: a copy of the transaction codes with an extra
    ''' row of ID 0 at the top.
    ''' </summary>
    Dim dtTrnType As DataTable
    ''' <summary>
    ''' Account chosen in the account dialog for the gross profit report; 0 and an empty name are
    ''' what the page holds when none is chosen, and the totals line names the account only when the
    ''' ID is above 0.
    ''' </summary>
    Dim m_AccountID As Integer = 0
    Dim m_AccountName As String = ""
    ''' <summary>
    ''' Report kind; every branch in setup, loading and click handling is chosen by it, and its
    ''' integer value also names the registry key.
    ''' </summary>
    Private m_rpt As gartara.ReportEnums.RptCombo3

    Public Sub New(rpt As gartara.ReportEnums.RptCombo3, key As String)

        ' This call is required by the designer.
        InitializeComponent()

        m_rpt = rpt
        m_key = key

    End Sub

    ''' <summary>
    ''' Runs on first display and again each time the page is shown from the navigation journal. The
    ''' header is rebuilt every time, but the rest runs only while KeepAlive is False, which it
    ''' stays until a grid link is followed, so a kept-alive page comes back with its grid, filter
    ''' and dates as the user left them.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        setPageHeader()

        If KeepAlive = False Then
            ' Set before the combo is filled and its saved index applied, so the SelectionChanged
            ' raised by those changes does not load a report before the grid is styled.
            lf = 0
            ' The filter items must exist before the saved index is applied below; with an empty
            ' combo the saved index would have nothing to select.
            statBarSettings()
            Dim i As Integer = m_rpt
            Dim regKey As Microsoft.Win32.RegistryKey

            ' One key per report kind. Name is the page's x:Name, so an m_rpt value of 2 reads
            ' SOFTWARE\Beltevex\rpt_page_combo_2. A missing key leaves the defaults in place.
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name & "_" & i.ToString, True)

            If Not regKey Is Nothing Then
                ' savekeys stores both values as text: IsChecked.ToString gives True or False,
                ' which Convert.ToBoolean parses, and the index is stored as a number string such
                ' as 1, which Convert.ToInt32 parses. A missing value falls back to 0, which means
                ' day interval and the first filter.
                chkMonthInterval.IsChecked = Convert.ToBoolean(regKey.GetValue("month", 0))
                cmbMainFilter.SelectedIndex = Convert.ToInt32(regKey.GetValue("mainfilter", 0))

                regKey.Close()
            End If
            gridStyle()
            ' Setup is done, so from here user changes reload the report. setPage runs before
            ' loadPage so the picker format matches the restored interval.
            lf = 1

            setPage()
            loadPage()
        End If
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        ' Opens the manual at its home page in a separate window titled after this page; Show does
        ' not block, so the page stays usable.
        Dim fp As New ManualWindow(UserManual.HomePage, Me.WindowTitle)
        fp.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        fp.Show()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' Goes back to the page that opened this one when the journal has an entry, otherwise to
        ' the dashboard.
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            NavigationService.GetNavigationService(Me).Navigate(New valrevio.DashboardPage)
        End If

    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim dt As New DataTable
        ' dt is the grid's bound table itself; the New DataTable above is discarded. Hidden grid
        ' columns are matched to table columns by name and given MappingType.Hidden; link columns
        ' keep the name of their field, so they match too. The mapping stays on the bound table
        ' after the copy.
        dt = CType(dgv1.DataSource, DataTable)
        Dim indx As Integer = 0
        For indx = 0 To dgv1.Columns.Count - 1
            If Not dgv1.Columns(indx).Visible Then
                'remove hidden fields
                If dt.Columns.Contains(dgv1.Columns(indx).Name) Then
                    dt.Columns(dgv1.Columns(indx).Name).ColumnMapping = MappingType.Hidden
                End If
            End If

        Next
        ' The second argument of SetDataObject keeps the text on the clipboard after the
        ' application exits.
        System.Windows.Forms.Clipboard.SetDataObject(TableToString(dt, True), True)
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim excel As New ExcelPrintData
        Dim dt As New DataTable
        ' Same hidden-column marking as the clipboard copy, on the bound table, before it is
        ' handed to the Excel export.
        dt = CType(dgv1.DataSource, DataTable)

        Dim indx As Integer = 0
        For indx = 0 To dgv1.Columns.Count - 1
            If Not dgv1.Columns(indx).Visible Then
                'remove hidden fields
                If dt.Columns.Contains(dgv1.Columns(indx).Name) Then
                    dt.Columns(dgv1.Columns(indx).Name).ColumnMapping = MappingType.Hidden
                End If
            End If

        Next

        excel.CopyToExcel(dt, "")
    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim prt As New PrintGrids
        ' The print source is the grid's bound table, and the hidden-column marking below changes
        ' that table.
        prt.SourceTable = CType(dgv1.DataSource, DataTable)
        Dim indx As Integer = 0
        For indx = 0 To dgv1.Columns.Count - 1
            If Not dgv1.Columns(indx).Visible Then
                'remove hidden fields
                If prt.SourceTable.Columns.Contains(dgv1.Columns(indx).Name) Then
                    prt.SourceTable.Columns(dgv1.Columns(indx).Name).ColumnMapping = MappingType.Hidden
                End If
            End If

        Next
        ' Passes the page title, the filter text with the item label, the totals text, and the
        ' record caption with the interval text to the print routine.
        prt.PrintDatatable(Me.Title, cmbMainFilter.Text & "  " & lblSelectedItem.Text, txtStock.Text, Me.txtCaptionText.Text & "  " & Me.txtInterval.Text, False, False)
    End Sub

    ''' <summary>
    ''' Styles the Windows Forms grid on first load. AllowUserToAddRows False keeps the blank new
    ''' row out of Rows, so each Rows.Count used for totals and the record caption equals the number
    ''' of data rows. FullRowSelect makes a click select its whole row, which the click handler
    ''' relies on when it reads IDs from SelectedRows(0). AutoGenerateColumns builds columns from
    ''' each new data source, and Fill mode shares the width by FillWeight.
    ''' </summary>
    Private Sub gridStyle()
        With dgv1
            .SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
            .AllowUserToAddRows = False
            .ScrollBars = System.Windows.Forms.ScrollBars.Both
            .AllowUserToDeleteRows = False
            .RowsDefaultCellStyle.BackColor = System.Drawing.Color.White
            .AlternatingRowsDefaultCellStyle.BackColor = System.Drawing.Color.AliceBlue
            .AlternatingRowsDefaultCellStyle.ForeColor = System.Drawing.Color.Black
            .BackgroundColor = System.Drawing.SystemColors.Window
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            .ForeColor = System.Drawing.Color.Black

            ''/- selected cell(s)
            .DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
            .DefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue
            .AutoGenerateColumns = True
            .AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
            .ReadOnly = True
            .RowHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.Black
            .RowHeadersDefaultCellStyle.BackColor = System.Drawing.Color.Silver
            .RowHeadersDefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue
            .ColumnHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.Black
            .ColumnHeadersDefaultCellStyle.BackColor = System.Drawing.Color.Silver
        End With
    End Sub

    ''' <summary>
    ''' Fills the filter combo for the report kind. The position of each text is what the report
    ''' methods read as SelectedIndex, and several send SelectedIndex + 1 to the service, so
    ''' reordering these lines changes which report runs and what a saved index selects.
    ''' </summary>
    Private Sub statBarSettings()
        Try
            ' ItemsSource is cleared before Items.Clear, because a WPF ItemsControl does not allow
            ' changes to Items while an ItemsSource is set.
            Me.cmbMainFilter.ItemsSource = Nothing
            Me.cmbMainFilter.Items.Clear()
            Me.border1.Visibility = System.Windows.Visibility.Hidden
            If m_rpt = RptCombo3.Production Then
                cmbmainfilter.Items.Add("Standard Costs Detailed")
                cmbmainfilter.Items.Add("Standard Costs Summary")

            ElseIf m_rpt = RptCombo3.Sales Then
                cmbmainfilter.Items.Add("Shipped Items Gross Profit")

            ElseIf m_rpt = RptCombo3.MasterSchedule Then
                cmbmainfilter.Items.Add("Completed Stock Orders")
                cmbmainfilter.Items.Add("Completed Back Orders")

            ElseIf m_rpt = RptCombo3.InventoryTransactions Then
                cmbmainfilter.Items.Add("Shipments Picked")
                cmbmainfilter.Items.Add("Back-Order Direct Issue ")
                cmbmainfilter.Items.Add("Stock Issue")
                cmbmainfilter.Items.Add("Purchasing Drop Ship")
                cmbmainfilter.Items.Add("Service Items")
                cmbmainfilter.Items.Add("Lot Nos in Shipments")
                cmbmainfilter.Items.Add("*All Location Types*")

            ElseIf m_rpt = RptCombo3.Purchases Then
                cmbmainfilter.Items.Add("Purchasing Received and Credited")
                cmbmainfilter.Items.Add("Purchasing Direct Issue ")
                cmbmainfilter.Items.Add("Purchasing Drop Shipped")
                cmbmainfilter.Items.Add("Purchasing Service Items Completed")
                cmbmainfilter.Items.Add("Purchasing Lot Nos Received")
                cmbmainfilter.Items.Add("Purchasing Serial Nos Received")
                cmbmainfilter.Items.Add("Purchasing *All Location Types* Completed")

            ElseIf m_rpt = RptCombo3.InventoryTransactionsLineDetail Then
                ' For the transaction kinds the combo is bound to rows: the shown text is
                ' TransactionType and SelectedValue is the TransactionTypeID that loadPage
                ' converts with CInt and sends to the report call.
                Me.cmbmainfilter.SelectedValuePath = "TransactionTypeID"
                Me.cmbmainfilter.DisplayMemberPath = "TransactionType"
                ' Copy keeps the inserted row out of the shared codes table.
                dtTrnType = Functions1.InventoryTransactionCodes.Copy
                Dim dr As DataRow = dtTrnType.NewRow
                dr("TransactionTypeID") = 0 '===no items are skipped
                dr("TransactionType") = "*All Transactions*"
                ' Inserted at position 0 so the all-transactions row is what loadPage selects when
                ' no index was saved; its ID 0 is then what the report call receives.
                dtTrnType.Rows.InsertAt(dr, 0)
                ' AcceptChanges leaves the new row Unchanged, like the copied rows.
                dtTrnType.AcceptChanges()
                Me.cmbmainfilter.ItemsSource = dtTrnType.DefaultView
            ElseIf m_rpt = RptCombo3.InventoryTransactionsItemDetail Then
                Me.cmbmainfilter.SelectedValuePath = "TransactionTypeID"
                Me.cmbmainfilter.DisplayMemberPath = "TransactionType"
                dtTrnType = Functions1.InventoryTransactionCodes.Copy
                Dim dr As DataRow = dtTrnType.NewRow
                dr("TransactionTypeID") = 0 '===no items are skipped
                dr("TransactionType") = "*All Transactions*"
                dtTrnType.Rows.InsertAt(dr, 0)
                dtTrnType.AcceptChanges()
                Me.cmbmainfilter.ItemsSource = dtTrnType.DefaultView

            End If


        Catch ex As Exception
            ' Setup errors are logged and the page carries on with whatever the combo holds.
            Dim msg As String = Me.Title & "  Error - unable to apply settngs  "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the page and window title for the report kind and, for the item-detail kind, the item
    ''' label. It runs on every Loaded, including returns from the journal.
    ''' </summary>
    Private Sub setPageHeader()
        ' Hidden by default; only the item-detail kind with a non-empty key shows it.
        Me.lblSelectedItem.Visibility = System.Windows.Visibility.Hidden
        If m_rpt = RptCombo3.Production Then
            WindowTitle = "Production Reports"
            Me.Title = WindowTitle
        ElseIf m_rpt = RptCombo3.Sales Then
            WindowTitle = "Sales Reports"
            Me.Title = WindowTitle

        ElseIf m_rpt = RptCombo3.MasterSchedule Then
            WindowTitle = "Master Schedule Reports"
            Me.Title = WindowTitle

        ElseIf m_rpt = RptCombo3.Purchases Then
            WindowTitle = "Purchase Reports"
            Me.Title = WindowTitle

        ElseIf m_rpt = RptCombo3.InventoryTransactions Then
            WindowTitle = "Sales Reports"
            Me.Title = WindowTitle

        ElseIf m_rpt = RptCombo3.InventoryTransactionsLineDetail Then 'transactions by line and location
            WindowTitle = "Inventory Transactions "
            Me.Title = WindowTitle
        ElseIf m_rpt = RptCombo3.InventoryTransactionsItemDetail Then 'transactions by item number
            If m_key.Length > 0 Then
                Me.lblSelectedItem.Visibility = System.Windows.Visibility.Visible
                ' Cleared first because the label is rebuilt on every Loaded; without it a
                ' kept-alive page would repeat the runs each time it is shown again.
                Me.lblSelectedItem.Inlines.Clear()
                Dim dt As New DataTable
                dt = Functions1.ItemHeader(m_key, True)
                Dim rhd As New System.Windows.Documents.Run
                rhd.Text = m_key
                Dim rtext As New System.Windows.Documents.Run

                ' Exactly one row means the item was found and its ItemDesc follows the item
                ' number; zero or several rows show the not-found text on a yellow background
                ' instead. The key itself is shown either way.
                If dt.Rows.Count = 1 Then
                    rtext.Text = "   " + dt.Rows(0).Item("ItemDesc")
                Else
                    rtext.Text = "    " & RecordNotFound()
                    rtext.Foreground = System.Windows.Media.Brushes.Black
                    rtext.Background = System.Windows.Media.Brushes.Yellow
                End If


                Me.lblSelectedItem.Inlines.Add(rhd)
                Me.lblSelectedItem.Inlines.Add(rtext)
                Me.lblSelectedItem.TextDecorations = System.Windows.TextDecorations.Underline
            End If
            WindowTitle = "Inventory Transactions - Item Detail"
            Me.Title = WindowTitle
        End If

    End Sub
    ''' <summary>
    ''' Opens the account picker centred on the primary screen, keeps the chosen account on OK and
    ''' clears the filter on cancel, then reloads. Centring is (screen size minus dialog size) / 2,
    ''' so a 1080-pixel-high screen and a 400-pixel-high dialog give Top 340. The choice lasts for
    ''' this page instance only; savekeys does not store it.
    ''' </summary>
    Private Sub btnAccountFilterSelect_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim fd As New valrevio.AccountIndexDialog(0, -1)

        fd.isCustomer = True
        fd.Top = (System.Windows.SystemParameters.PrimaryScreenHeight - fd.Height) / 2
        fd.Left = (System.Windows.SystemParameters.PrimaryScreenWidth - fd.Width) / 2
        fd.ShowDialog()
        If fd.DialogResult = True Then
            m_AccountID = fd.retnAccountID
            m_AccountName = fd.retnAccountName
        Else
            m_AccountID = 0
            m_AccountName = ""

        End If

        loadPage()
    End Sub
    Private Sub cmbMainFilter_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Ignores selection changes made during setup.
        If lf = 0 Then Return
        loadPage()
        ' SelectionChanged is a routed event; Handled stops it from reaching handlers further up
        ' the element tree.
        e.Handled = True

    End Sub

    Private Sub chkMonthInterval_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' setPage runs first so the picker shows the new format before loadPage reads the check
        ' state.
        setPage()
        loadPage()
    End Sub

    Private Sub setPage()
        ' Day mode shows the full long date; month mode shows only the full month name and the
        ' four-digit year, so the picker reads as a whole month.
        If chkMonthInterval.IsChecked = False Then
            Me.chkMonthInterval.Content = "Day"
            Me.chkMonthInterval.ToolTip = "day interval"
            Me.wfdateTimeDayPicker.Format = System.Windows.Forms.DateTimePickerFormat.Long

        Else
            Me.chkMonthInterval.Content = "Month"
            Me.chkMonthInterval.ToolTip = "month interval"
            Me.wfdateTimeDayPicker.Format = System.Windows.Forms.DateTimePickerFormat.Custom
            Me.wfdateTimeDayPicker.CustomFormat = "MMMM  yyyy"
        End If
    End Sub

    ''' <summary>
    ''' Handles the Windows Forms picker directly. Picking a date, and the arrow buttons that change
    ''' Value, land here and reload; the picker is enabled again here because the dates dialog
    ''' disables it.
    ''' </summary>
    Private Sub wfdateDayTimePicker_ValueChanged(sender As Object, e As EventArgs) Handles wfdateTimeDayPicker.ValueChanged
        If lf = 0 Then Return
        wfdateTimeDayPicker.Enabled = True

        loadPage()
    End Sub

    ''' <summary>
    ''' Moves the picker one day or one month back. Setting Value raises ValueChanged, which does
    ''' the reload, so no loadPage call is needed here. AddMonths keeps the day number but clamps it
    ''' to the target month's length, so going back one month from the 31st into a 30-day month
    ''' lands on the 30th.
    ''' </summary>
    Private Sub btnPreviousDay_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        wfdateTimeDayPicker.Enabled = True
        If chkMonthInterval.IsChecked = False Then
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddDays(-1)
        Else
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddMonths(-1)
        End If
    End Sub

    Private Sub btnNextDay_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Same as the previous button, one step forward, with the same reload through
        ' ValueChanged.
        wfdateTimeDayPicker.Enabled = True
        If chkMonthInterval.IsChecked = False Then
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddDays(1)
        Else
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddMonths(1)
        End If
    End Sub

    ''' <summary>
    ''' Loads the report kind for the picker's day or month, or for the range chosen in the dates
    ''' dialog. The transaction kinds send the TransactionTypeID of the selected filter row.
    ''' </summary>
    Private Sub loadPage()
        ' Setup in progress: Page_Loaded calls again once lf is 1.
        If lf = 0 Then Return
        ' The first filter when none was saved; lf keeps SelectionChanged from loading twice.
        If cmbMainFilter.SelectedIndex < 0 Then lf = 0 : cmbMainFilter.SelectedIndex = 0 : lf = 1
        ' fromDate and tillDate are passed here and then read by every report call below, so this
        ' call must come before the dispatch.
        settings.DateInterval(wfdateTimeDayPicker, chkMonthInterval.IsChecked = True, fromDate, tillDate)
        dgv1.Columns.Clear()
        If m_rpt = RptCombo3.Production Then
            ' These two kinds write their caption in their read method and return; the other kinds
            ' fall through to the caption line at the end.
            getStandardCosts(fromDate, tillDate)
            readDatasetStandardCosts()
            Return
        ElseIf m_rpt = RptCombo3.Sales Then
            getGrossProfits(m_AccountID, fromDate, tillDate)
            readDatasetGrossProfits()
            Return
        ElseIf m_rpt = RptCombo3.MasterSchedule Then
            ' The remaining kinds return their totals text, which goes into txtStock; the sales
            ' and purchasing location kinds return an empty string and so clear it.
            txtStock.Text = getMasterScheduleAllBackOrdersCompleted(fromDate, tillDate)
        ElseIf m_rpt = RptCombo3.InventoryTransactions Then
            txtStock.Text = getSalesOrdersLocationsDB(fromDate, tillDate)
        ElseIf m_rpt = RptCombo3.Purchases Then
            txtStock.Text = getReceivingLocationsDB(fromDate, tillDate)
        ElseIf m_rpt = RptCombo3.InventoryTransactionsLineDetail Then
            ' SelectedValue is the TransactionTypeID of the selected row; 0 is the
            ' all-transactions row.
            txtStock.Text = getInventoryItemTransactionsSummaryDB(fromDate, tillDate, CInt(cmbMainFilter.SelectedValue))
        ElseIf m_rpt = RptCombo3.InventoryTransactionsItemDetail Then
            txtStock.Text = getInventoryItemTransactionsLineDetailDB(fromDate, tillDate, CInt(cmbMainFilter.SelectedValue), m_key)
        End If
        ' Runs after binding, so the count is the new report's rows.
        Me.txtCaptionText.Text = RecordsFound(Me.dgv1.Rows.Count) & "   Interval: " & DateCaption(fromDate, tillDate)
    End Sub

    ''' <summary>
    ''' Opens the from-to dialog filled with the current range. On OK the picker is disabled and the
    ''' chosen range stored before loadPage; on cancel nothing changes. A later picker change or
    ''' arrow click enables the picker again.
    ''' </summary>
    Private Sub btnSelectNewDate_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim ff As New CmpFromToDialog
        ff.Top = (System.Windows.SystemParameters.PrimaryScreenHeight - ff.Height) / 2
        ff.Left = (System.Windows.SystemParameters.PrimaryScreenWidth - ff.Width) / 2
        ff.DateFrom.SelectedDate = fromDate
        ff.DateTo.SelectedDate = tillDate
        ff.ShowDialog()
        If ff.DialogResult = True Then
            wfdateTimeDayPicker.Enabled = False
            fromDate = ff.DateFrom.SelectedDate
            tillDate = ff.DateTo.SelectedDate
            loadPage()
        End If

    End Sub
    ''' <summary>
    ''' Opens the record behind a clicked cell. The column is matched by Name, which the link
    ''' columns keep equal to their field, and the IDs come from hidden columns of the selected row,
    ''' which FullRowSelect makes the clicked row. KeepAlive is set before navigating so this page
    ''' keeps its report when the user comes back.
    ''' </summary>
    Private Sub dgv_CellContentClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv1.CellContentClick

        ' Row index -1 is the column header row.
        If e.RowIndex < 0 Then Return
        If m_rpt = RptCombo3.Production Then
            If dgv1.Columns(e.ColumnIndex).Name = "ItemNumber" Then
                KeepAlive = True
                NavigationService.GetNavigationService(Me).Navigate(New valrevio.ItemDetailsPage(dgv1.SelectedRows(0).Cells("ItemNumber").Value))
                Return
            End If

            If dgv1.Columns(e.ColumnIndex).Name = "LineNo" Then
                KeepAlive = True
                NavigationService.GetNavigationService(Me).Navigate(New valrevio.ProdItemOrderPage(0, dgv1.SelectedRows(0).Cells("JobNoID").Value))
                Return
            End If

        ElseIf m_rpt = RptCombo3.Sales Then

            ' Set before the column checks, so a click on other content of a sales row also keeps
            ' the page alive, without navigating.
            KeepAlive = True
            If dgv1.Columns(e.ColumnIndex).Name = "LineNo" Then
                NavigationService.GetNavigationService(Me).Navigate(New valrevio.SalesOrderLinePage(dgv1.SelectedRows(0).Cells("WorkOrderID").Value, True))
                Return
            End If

            If dgv1.Columns(e.ColumnIndex).Name = "ItemNumber" Then
                KeepAlive = True
                NavigationService.GetNavigationService(Me).Navigate(New valrevio.ItemDetailsPage(dgv1.SelectedRows(0).Cells("ItemNumber").Value))
                Return
            End If

        ElseIf m_rpt = RptCombo3.MasterSchedule Then
            If dgv1.Columns(e.ColumnIndex).Name = "LineNo" Then
                KeepAlive = True
                NavigationService.GetNavigationService(Me).Navigate(New valrevio.ProdItemOrderPage(0, dgv1.SelectedRows(0).Cells("JobNoID").Value))
                Return
            End If
            If dgv1.Columns(e.ColumnIndex).Name = "ItemNumber" Then
                KeepAlive = True
                NavigationService.GetNavigationService(Me).Navigate(New valrevio.ItemDetailsPage(dgv1.SelectedRows(0).Cells("ItemNumber").Value))
                Return
            End If


        ElseIf m_rpt = RptCombo3.Purchases Then
            If dgv1.Columns(e.ColumnIndex).Name = "LineNo" Then
                KeepAlive = True
                NavigationService.GetNavigationService(Me).Navigate(New valrevio.ProdItemOrderPage(0, dgv1.SelectedRows(0).Cells("JobNoID").Value))
                Return
            End If
            If dgv1.Columns(e.ColumnIndex).Name = "LotNo" Then
                KeepAlive = True
                NavigationService.GetNavigationService(Me).Navigate(New valrevio.LotRecordPage(dgv1.SelectedRows(0).Cells("LotID").Value))
                Return
            End If
            If dgv1.Columns(e.ColumnIndex).Name = "SerialNo" Then
                KeepAlive = True
                NavigationService.GetNavigationService(Me).Navigate(New valrevio.InventorySerialRecordPage(dgv1.SelectedRows(0).Cells("SerialID").Value))
                Return
            End If
            If dgv1.Columns(e.ColumnIndex).Name = "ItemNumber" Then
                KeepAlive = True
                NavigationService.GetNavigationService(Me).Navigate(New valrevio.ItemDetailsPage(dgv1.SelectedRows(0).Cells("ItemNumber").Value))
                Return
            End If

        ElseIf m_rpt = RptCombo3.InventoryTransactions Then
            If dgv1.Columns(e.ColumnIndex).Name = "LineNo" Then
                KeepAlive = True
                NavigationService.GetNavigationService(Me).Navigate(New valrevio.SalesOrderLinePage(dgv1.SelectedRows(0).Cells("WorkOrderID").Value, True))
                Return
            End If
            If dgv1.Columns(e.ColumnIndex).Name = "LotNo" Then
                KeepAlive = True
                NavigationService.GetNavigationService(Me).Navigate(New valrevio.LotRecordPage(dgv1.SelectedRows(0).Cells("LotID").Value))
                Return
            End If
            If dgv1.Columns(e.ColumnIndex).Name = "SerialNo" Then
                KeepAlive = True
                NavigationService.GetNavigationService(Me).Navigate(New valrevio.InventorySerialRecordPage(dgv1.SelectedRows(0).Cells("SerialID").Value))
                Return
            End If
            If dgv1.Columns(e.ColumnIndex).Name = "ItemNumber" Then
                KeepAlive = True
                NavigationService.GetNavigationService(Me).Navigate(New valrevio.ItemDetailsPage(dgv1.SelectedRows(0).Cells("ItemNumber").Value))
                Return
            End If
        ElseIf m_rpt = RptCombo3.InventoryTransactionsLineDetail Then
            ' For the two transaction kinds a content click in any column navigates. This one
            ' opens a new instance of this page in item-detail mode for the row's item, so the
            ' user drills from the list down to one item's lines.
            KeepAlive = True
            NavigationService.GetNavigationService(Me).Navigate(New valrevio.ReportComboPage(RptCombo3.InventoryTransactionsItemDetail, dgv1.SelectedRows(0).Cells("ItemNumber").Value))
            Return
        ElseIf m_rpt = RptCombo3.InventoryTransactionsItemDetail Then
            KeepAlive = True
            ' Rows of the item-detail kind open the item's detail page.
            NavigationService.GetNavigationService(Me).Navigate(New valrevio.ItemDetailsPage(dgv1.SelectedRows(0).Cells("ItemNumber").Value))
            Return
        End If
    End Sub

    ''' <summary>
    ''' Runs one report call on a new operations channel. The channel is closed after the call and
    ''' aborted when the call or the close fails; the error still reaches the caller.
    ''' </summary>
    Private Function opCall(Of T)(load As Func(Of gartara.IOperations, T)) As T
        Dim client = ChannelFactoryOp.CreateChannel
        Try
            ' The function's name is its result variable; the value is returned only after Close
            ' succeeds, since a failing Close leads to the rethrow.
            opCall = load(client)
            CType(client, ICommunicationObject).Close()
        Catch
            CType(client, ICommunicationObject).Abort()
            Throw
        End Try
    End Function

#Region "  Sales  "
    ''' <summary>
    ''' Loads the gross profit table for the range and account. Only index 0 is handled, and the
    ''' Sales filter list has that single entry. In Fill mode FillWeight is relative: columns
    ''' without one keep the default 100, so Description at 175 gets about 2.3 times the width of
    ''' Date at 75.
    ''' </summary>
    Private Sub getGrossProfits(accountid As Integer, fromDate As Date, tillDate As Date)
        Try

            Me.dgv1.Columns.Clear()
            ''===========Report type is contained in cmbMainFilter.Items.Add
            If cmbMainFilter.SelectedIndex = 0 Then
                Me.dgv1.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
                Dim gl As New glData
                gl.fromDate = fromDate
                gl.tillDate = tillDate
                ' The lambda runs inside opCall with its channel; My.Settings.UserID and m_UserS
                ' go to the service with every report call in this file.
                Me.dgv1.DataSource = opCall(Function(c) c.loadSaleGrossProfit(gl, accountid, My.Settings.UserID, m_UserS))
                ' WorkOrderID stays in each row, hidden; the line link reads it in the click
                ' handler.
                Me.dgv1.Columns("WorkOrderID").Visible = False
                Me.dgv1.Columns("Date").FillWeight = 75
                Me.dgv1.Columns("LineNo").FillWeight = 75
                Me.dgv1.Columns("Quantity").FillWeight = 75
                Me.dgv1.Columns("Description").FillWeight = 175

            End If

        Catch ex As Exception
            ' Failures are logged and the grid is left as it was after the clear.
            Dim msg As String = Me.Title & " , Error - Unable to load report " & Me.cmbMainFilter.SelectedItem.ToString()
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the totals text and link columns for the gross profit grid, then formats every column
    ''' by its value type. It must run after getGrossProfits has bound the grid, since it reads
    ''' cells by column name.
    ''' </summary>
    Private Sub readDatasetGrossProfits()
        Try
            Me.txtCaptionText.Text = RecordsFound(Me.dgv1.Rows.Count) & "   Interval: " & DateCaption(fromDate, tillDate)

            If cmbMainFilter.SelectedIndex = 0 Then
                Dim indx As Integer
                Dim directCost As Decimal
                Dim netSale As Decimal
                ''=====total direct costs
                For indx = 0 To Me.dgv1.Rows.Count - 1
                    directCost = dgv1.Rows(indx).Cells("DirectCost").Value + directCost
                    netSale = dgv1.Rows(indx).Cells("NetSale").Value + netSale
                Next

                ''===========replace linking column
                Dim lineHyperLink As System.Windows.Forms.DataGridViewLinkColumn
                dgv1.Columns.Remove("LineNo")
                lineHyperLink = New System.Windows.Forms.DataGridViewLinkColumn()
                lineHyperLink.HeaderText = "Line No"
                lineHyperLink.Name = "LineNo"
                lineHyperLink.DataPropertyName = "LineNo"
                lineHyperLink.ActiveLinkColor = System.Drawing.Color.White
                lineHyperLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
                lineHyperLink.LinkColor = System.Drawing.Color.Blue
                lineHyperLink.TrackVisitedState = True
                lineHyperLink.VisitedLinkColor = System.Drawing.Color.DarkRed
                dgv1.Columns.Insert(1, lineHyperLink)

                dgv1.Columns.Remove("ItemNumber")
                Dim itemHyperLink As System.Windows.Forms.DataGridViewLinkColumn
                itemHyperLink = New System.Windows.Forms.DataGridViewLinkColumn()
                itemHyperLink.HeaderText = "ItemNumber"
                itemHyperLink.Name = "ItemNumber"
                itemHyperLink.DataPropertyName = "ItemNumber"
                itemHyperLink.ActiveLinkColor = System.Drawing.Color.White
                itemHyperLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
                itemHyperLink.LinkColor = System.Drawing.Color.Black
                itemHyperLink.TrackVisitedState = True
                itemHyperLink.VisitedLinkColor = System.Drawing.Color.DarkRed
                dgv1.Columns.Insert(2, itemHyperLink)

                ''===========
                ''-new account filter
                Dim accountText = ""
                ' The account part appears only when an account is selected, putting its name and
                ' ID in parentheses ahead of the amounts.
                If Me.m_AccountID > 0 Then
                    accountText = "Account: " + Me.m_AccountName + " (" + Me.m_AccountID.ToString + ")      "
                End If
                Me.txtStock.Text = accountText + "Net Sale: " & Me.currSym & netSale.ToString("N2") & "  Direct Costs: " & Me.currSym & directCost.ToString("N2") + "    Gross Profit: " & My.Settings.CurrencySymbol & (netSale - directCost).ToString("N2")


            ElseIf cmbMainFilter.SelectedIndex = 1 Then
                ''=====total stadard costs
                ''===========replace linking column
                Dim lineHyperLink As System.Windows.Forms.DataGridViewLinkColumn
                dgv1.Columns.Remove("LineNo")
                lineHyperLink = New System.Windows.Forms.DataGridViewLinkColumn()
                lineHyperLink.HeaderText = "Line No"
                lineHyperLink.Name = "LineNo"
                lineHyperLink.DataPropertyName = "LineNo"
                lineHyperLink.ActiveLinkColor = System.Drawing.Color.White
                lineHyperLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
                lineHyperLink.LinkColor = System.Drawing.Color.Blue
                lineHyperLink.TrackVisitedState = True
                lineHyperLink.VisitedLinkColor = System.Drawing.Color.DarkRed
                dgv1.Columns.Insert(1, lineHyperLink)

                dgv1.Columns.Remove("ItemNumber")
                Dim itemHyperLink As System.Windows.Forms.DataGridViewLinkColumn
                itemHyperLink = New System.Windows.Forms.DataGridViewLinkColumn()
                itemHyperLink.HeaderText = "ItemNumber"
                itemHyperLink.Name = "ItemNumber"
                itemHyperLink.DataPropertyName = "ItemNumber"
                itemHyperLink.ActiveLinkColor = System.Drawing.Color.White
                itemHyperLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
                itemHyperLink.LinkColor = System.Drawing.Color.Black
                itemHyperLink.TrackVisitedState = True
                itemHyperLink.VisitedLinkColor = System.Drawing.Color.DarkRed
                dgv1.Columns.Insert(2, itemHyperLink)


                Dim indx As Integer
                Dim Total As Decimal
                ' StandardCost is summed the same way, with late binding into a Decimal total.
                For indx = 0 To Me.dgv1.Rows.Count - 1
                    Total = Total + dgv1.Rows(indx).Cells("StandardCost").Value
                Next
                Me.txtStock.Text = "Total Standard Costs: " & Me.currSym & Total.ToString("N2")
            ElseIf cmbMainFilter.SelectedIndex = 2 Then
                ''=====total stadard costs

                Dim indx As Integer
                Dim Total As Decimal
                For indx = 0 To Me.dgv1.Rows.Count - 1
                    Total = dgv1.Rows(indx).Cells("Amount").Value + Total
                Next

                Me.txtStock.Text = "Total Standard Costs: " & Me.currSym & Total.ToString("N2")
            End If

            ' Header text goes through setMiddleSpace; columns are then aligned and formatted by
            ' type: Int32 centred, Decimal right-aligned with N2 (1234.5 shows as 1,234.50 where
            ' commas group thousands), DateTime in the short date pattern d.
            For Indx = 0 To Me.dgv1.Columns.Count - 1
                Me.dgv1.Columns(Indx).HeaderText = setMiddleSpace(Me.dgv1.Columns(Indx).HeaderText)
                If Me.dgv1.Columns(Indx).ValueType.ToString() = "System.Int32" Then
                    dgv1.Columns(Indx).DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
                ElseIf Me.dgv1.Columns(Indx).ValueType.ToString() = "System.Decimal" Then
                    Me.dgv1.Columns(Indx).DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
                    Me.dgv1.Columns(Indx).DefaultCellStyle.Format = "N2"
                ElseIf Me.dgv1.Columns(Indx).ValueType.ToString() = "System.DateTime" Then
                    Me.dgv1.Columns(Indx).DefaultCellStyle.Format = "d"
                End If
            Next

        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error - Unable to read transactions"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

    End Sub

#End Region

#Region "  Production  "
    ''' <summary>
    ''' Loads the detailed or summary cost table for the range, chosen by the filter index; both
    ''' bind the first table of the returned data set.
    ''' </summary>
    Private Sub getStandardCosts(fromDate As Date, tillDate As Date)

        Try

            Me.dgv1.Columns.Clear()
            ''===========Report type is contained in cmbMainFilter.Items.Add
            If cmbMainFilter.SelectedIndex = 0 Then
                ''—standard cost detail
                Dim gl As New glData
                gl.fromDate = fromDate
                gl.tillDate = tillDate
                Me.dgv1.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
                ''report with all cost codes = 0 and product type empty
                Me.dgv1.DataSource = opCall(Function(c) c.rptloadPeriodBuildVarCostCodeDetail(0, "", gl, My.Settings.UserID, m_UserS).Tables(0))
                ' JobNoID is hidden but stays in the row for the line link's production order
                ' navigation.
                Me.dgv1.Columns("JobNoID").Visible = False

            ElseIf cmbMainFilter.SelectedIndex = 1 Then
                ''—standard cost summary
                Dim gl As New glData
                gl.fromDate = fromDate
                gl.tillDate = tillDate
                Me.dgv1.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
                Me.dgv1.DataSource = opCall(Function(c) c.rptloadPeriodBuildVarCostCodeSummary(gl, My.Settings.UserID, m_UserS).Tables(0))

            End If

        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error - Unable to load report " & Me.cmbMainFilter.SelectedItem.ToString()
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Caption, then link columns and a StandardCost total for the detail report, or an Amount
    ''' total for the summary, then type formatting. StandardCost values 12.50 and 7.25 give Total
    ''' Standard Costs of 19.75 after the currency symbol.
    ''' </summary>
    Private Sub readDatasetStandardCosts()
        Try
            Me.txtCaptionText.Text = RecordsFound(Me.dgv1.Rows.Count) & "   Interval: " & DateCaption(fromDate, tillDate)

            If cmbMainFilter.SelectedIndex = 0 Then
                Dim indx As Integer
                Dim Total As Decimal = 0
                '===========replace linking column
                Dim lineHyperLink As System.Windows.Forms.DataGridViewLinkColumn
                dgv1.Columns.Remove("LineNo")
                lineHyperLink = New System.Windows.Forms.DataGridViewLinkColumn()
                lineHyperLink.HeaderText = "Line No"
                lineHyperLink.Name = "LineNo"
                lineHyperLink.DataPropertyName = "LineNo"
                lineHyperLink.ActiveLinkColor = System.Drawing.Color.White
                lineHyperLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
                lineHyperLink.LinkColor = System.Drawing.Color.Blue
                lineHyperLink.TrackVisitedState = True
                lineHyperLink.VisitedLinkColor = System.Drawing.Color.DarkRed
                dgv1.Columns.Insert(1, lineHyperLink)

                dgv1.Columns.Remove("ItemNumber")
                Dim itemHyperLink As System.Windows.Forms.DataGridViewLinkColumn
                itemHyperLink = New System.Windows.Forms.DataGridViewLinkColumn()
                itemHyperLink.HeaderText = "ItemNumber"
                itemHyperLink.Name = "ItemNumber"
                itemHyperLink.DataPropertyName = "ItemNumber"
                itemHyperLink.ActiveLinkColor = System.Drawing.Color.White
                itemHyperLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
                itemHyperLink.LinkColor = System.Drawing.Color.Black
                itemHyperLink.TrackVisitedState = True
                itemHyperLink.VisitedLinkColor = System.Drawing.Color.DarkRed
                dgv1.Columns.Insert(2, itemHyperLink)


                For indx = 0 To Me.dgv1.Rows.Count - 1
                    Total = Total + Me.dgv1.Rows(indx).Cells("StandardCost").Value
                Next
                Me.txtStock.Text = "Total Standard Costs: " & Me.currSym & Total.ToString("N2")

            ElseIf cmbMainFilter.SelectedIndex = 1 Then
                Dim indx As Integer
                Dim Total As Decimal = 0

                For indx = 0 To Me.dgv1.Rows.Count - 1
                    Total = Me.dgv1.Rows(indx).Cells("Amount").Value + Total
                Next
                Me.txtStock.Text = "Total Standard Costs: " & Me.currSym & Total.ToString("N2")
            End If

            For Indx = 0 To Me.dgv1.Columns.Count - 1
                Me.dgv1.Columns(Indx).HeaderText = setMiddleSpace(Me.dgv1.Columns(Indx).HeaderText)
                If Me.dgv1.Columns(Indx).ValueType.ToString() = "System.Int32" Then
                    dgv1.Columns(Indx).DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
                ElseIf Me.dgv1.Columns(Indx).ValueType.ToString() = "System.Decimal" Then
                    Me.dgv1.Columns(Indx).DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
                    Me.dgv1.Columns(Indx).DefaultCellStyle.Format = "N2"
                ElseIf Me.dgv1.Columns(Indx).ValueType.ToString() = "System.DateTime" Then
                    Me.dgv1.Columns(Indx).DefaultCellStyle.Format = "d"
                End If
            Next

        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error - Unable to read transactions"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

    End Sub
#End Region

#Region "  MasterSchedule  "
    ''' <summary>
    ''' Loads completed orders for the range; the service gets SelectedIndex + 1, so Completed Stock
    ''' Orders sends 1 and Completed Back Orders sends 2. The net value is the sum of Quantity times
    ''' UnitPrice: 3 at 12.50 plus 2 at 5.00 gives 47.50. The text is returned even after a failure,
    ''' with whatever was summed by then, or 0 when the call itself failed.
    ''' </summary>
    Private Function getMasterScheduleAllBackOrdersCompleted(fromDate As Date, tillDate As Date) As String
        Dim dblNetValue As Decimal
        ' A local read of the same setting as the currSym field.
        Dim currSym As String = My.Settings.CurrencySymbol
        Try
            Dim gl As New glData
            gl.fromDate = fromDate
            gl.tillDate = tillDate
            Me.dgv1.DataSource = opCall(Function(c) c.masOrdersCompleted(gl, cmbMainFilter.SelectedIndex + 1, My.Settings.UserID, m_UserS))

            Dim indx As Integer
            For indx = 0 To dgv1.Rows.Count - 1
                dblNetValue = dblNetValue + (dgv1.Rows(indx).Cells("Quantity").Value * dgv1.Rows(indx).Cells("UnitPrice").Value)
            Next
            ' JobNoID stays hidden for the line link.
            Me.dgv1.Columns("JobNoID").Visible = False

            ''===========replace linking column
            Dim lineHyperLink As System.Windows.Forms.DataGridViewLinkColumn
            dgv1.Columns.Remove("LineNo")
            lineHyperLink = New System.Windows.Forms.DataGridViewLinkColumn()
            lineHyperLink.HeaderText = "LineNo"
            lineHyperLink.Name = "LineNo"
            lineHyperLink.DataPropertyName = "LineNo"
            lineHyperLink.ActiveLinkColor = System.Drawing.Color.White
            lineHyperLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
            lineHyperLink.LinkColor = System.Drawing.Color.Blue
            lineHyperLink.TrackVisitedState = True
            lineHyperLink.VisitedLinkColor = System.Drawing.Color.DarkRed
            dgv1.Columns.Insert(1, lineHyperLink)

            Dim itemHyperLink As System.Windows.Forms.DataGridViewLinkColumn
            dgv1.Columns.Remove("ItemNumber")
            itemHyperLink = New System.Windows.Forms.DataGridViewLinkColumn()
            itemHyperLink.HeaderText = "ItemNumber"
            itemHyperLink.Name = "ItemNumber"
            itemHyperLink.DataPropertyName = "ItemNumber"
            itemHyperLink.ActiveLinkColor = System.Drawing.Color.White
            itemHyperLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
            itemHyperLink.LinkColor = System.Drawing.Color.Black
            itemHyperLink.TrackVisitedState = True
            itemHyperLink.VisitedLinkColor = System.Drawing.Color.DarkRed
            dgv1.Columns.Insert(2, itemHyperLink)

        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error - Unable to load report"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

        Return "Net Value: " & currSym & dblNetValue.ToString("N2")
    End Function

#End Region




#Region "Sales"

    ''' <summary>
    ''' Loads completed sales order lines by location type; SelectedIndex + 1 goes to the service,
    ''' so the last entry, *All Location Types*, sends 7. LotNo becomes a link only when the
    ''' returned table has it, added at the end of the columns, and LotID is hidden if present.
    ''' Returns an empty string, which clears the totals text.
    ''' </summary>
    Private Function getSalesOrdersLocationsDB(fromDate As Date, tillDate As Date) As String
        Try
            Dim gl As New glData
            gl.fromDate = fromDate
            gl.tillDate = tillDate

            Me.dgv1.DataSource = opCall(Function(c) c.rptSalesOrdersCompletedLocations(gl, Me.cmbMainFilter.SelectedIndex + 1, My.Settings.UserID, m_UserS))
            Me.dgv1.Columns("WorkOrderID").Visible = False

            dgv1.Columns.Remove("LineNo")
            Dim lineHyperLink As System.Windows.Forms.DataGridViewLinkColumn
            lineHyperLink = New System.Windows.Forms.DataGridViewLinkColumn()
            lineHyperLink.HeaderText = "Line No"
            lineHyperLink.Name = "LineNo"
            lineHyperLink.DataPropertyName = "LineNo"
            lineHyperLink.ActiveLinkColor = System.Drawing.Color.White
            lineHyperLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
            lineHyperLink.LinkColor = System.Drawing.Color.Blue
            lineHyperLink.TrackVisitedState = True
            lineHyperLink.VisitedLinkColor = System.Drawing.Color.DarkRed
            dgv1.Columns.Insert(1, lineHyperLink)

            If dgv1.Columns.Contains("LotNo") Then
                dgv1.Columns.Remove("LotNo")
                Dim lotHyperLink As System.Windows.Forms.DataGridViewLinkColumn
                lotHyperLink = New System.Windows.Forms.DataGridViewLinkColumn()
                lotHyperLink.HeaderText = "Lot No"
                lotHyperLink.Name = "LotNo"
                lotHyperLink.DataPropertyName = "LotNo"
                lotHyperLink.ActiveLinkColor = System.Drawing.Color.White
                lotHyperLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
                lotHyperLink.LinkColor = System.Drawing.Color.Blue
                lotHyperLink.TrackVisitedState = True
                lotHyperLink.VisitedLinkColor = System.Drawing.Color.DarkRed
                dgv1.Columns.Add(lotHyperLink)
            End If

            dgv1.Columns.Remove("ItemNumber")
            Dim itemHyperLink As System.Windows.Forms.DataGridViewLinkColumn
            itemHyperLink = New System.Windows.Forms.DataGridViewLinkColumn()
            itemHyperLink.HeaderText = "ItemNumber"
            itemHyperLink.Name = "ItemNumber"
            itemHyperLink.DataPropertyName = "ItemNumber"
            itemHyperLink.ActiveLinkColor = System.Drawing.Color.White
            itemHyperLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
            itemHyperLink.LinkColor = System.Drawing.Color.Black
            itemHyperLink.TrackVisitedState = True
            itemHyperLink.VisitedLinkColor = System.Drawing.Color.DarkRed
            dgv1.Columns.Insert(2, itemHyperLink)

            If Me.dgv1.Columns.Contains("LotID") Then
                dgv1.Columns("LotID").Visible = False
            End If

        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error - Unable to load report"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

        Return ""
    End Function

#End Region
#Region "Purchases"

    ''' <summary>
    ''' Same shape for purchasing receipts: index + 1 selects the location type and 0 is the extra
    ''' argument. Lot and serial link columns are added at the end only when the table has them,
    ''' with their ID columns hidden, and the empty return clears the totals text.
    ''' </summary>
    Private Function getReceivingLocationsDB(fromDate As Date, tillDate As Date) As String
        Try
            Dim gl As New glData
            gl.fromDate = fromDate
            gl.tillDate = tillDate
            Me.dgv1.DataSource = opCall(Function(c) c.rptReceivingLocations(gl, Me.cmbMainFilter.SelectedIndex + 1, 0, My.Settings.UserID, m_UserS))
            Me.dgv1.Columns("JobNoID").Visible = False
            dgv1.Columns.Remove("LineNo")
            Dim lineHyperLink As System.Windows.Forms.DataGridViewLinkColumn
            lineHyperLink = New System.Windows.Forms.DataGridViewLinkColumn()
            lineHyperLink.HeaderText = "Line No"
            lineHyperLink.Name = "LineNo"
            lineHyperLink.DataPropertyName = "LineNo"
            lineHyperLink.ActiveLinkColor = System.Drawing.Color.White
            lineHyperLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
            lineHyperLink.LinkColor = System.Drawing.Color.Blue
            lineHyperLink.TrackVisitedState = True
            lineHyperLink.VisitedLinkColor = System.Drawing.Color.DarkRed
            dgv1.Columns.Insert(1, lineHyperLink)

            dgv1.Columns.Remove("ItemNumber")
            Dim itemHyperLink As System.Windows.Forms.DataGridViewLinkColumn
            itemHyperLink = New System.Windows.Forms.DataGridViewLinkColumn()
            itemHyperLink.HeaderText = "ItemNumber"
            itemHyperLink.Name = "ItemNumber"
            itemHyperLink.DataPropertyName = "ItemNumber"
            itemHyperLink.ActiveLinkColor = System.Drawing.Color.White
            itemHyperLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
            itemHyperLink.LinkColor = System.Drawing.Color.Black
            itemHyperLink.TrackVisitedState = True
            itemHyperLink.VisitedLinkColor = System.Drawing.Color.DarkRed
            dgv1.Columns.Insert(2, itemHyperLink)

            If dgv1.Columns.Contains("LotNo") Then
                dgv1.Columns.Remove("LotNo")
                Dim lotHyperLink As System.Windows.Forms.DataGridViewLinkColumn
                lotHyperLink = New System.Windows.Forms.DataGridViewLinkColumn()
                lotHyperLink.HeaderText = "Lot No"
                lotHyperLink.Name = "LotNo"
                lotHyperLink.DataPropertyName = "LotNo"
                lotHyperLink.ActiveLinkColor = System.Drawing.Color.White
                lotHyperLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
                lotHyperLink.LinkColor = System.Drawing.Color.Blue
                lotHyperLink.TrackVisitedState = True
                lotHyperLink.VisitedLinkColor = System.Drawing.Color.DarkRed
                dgv1.Columns.Add(lotHyperLink)
            End If

            If dgv1.Columns.Contains("SerialNo") Then
                dgv1.Columns.Remove("SerialNo")
                Dim serialHyperLink As System.Windows.Forms.DataGridViewLinkColumn
                serialHyperLink = New System.Windows.Forms.DataGridViewLinkColumn()
                serialHyperLink.HeaderText = "Serial No"
                serialHyperLink.Name = "SerialNo"
                serialHyperLink.DataPropertyName = "SerialNo"
                serialHyperLink.ActiveLinkColor = System.Drawing.Color.White
                serialHyperLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
                serialHyperLink.LinkColor = System.Drawing.Color.Blue
                serialHyperLink.TrackVisitedState = True
                serialHyperLink.VisitedLinkColor = System.Drawing.Color.DarkRed
                dgv1.Columns.Add(serialHyperLink)
            End If

            If dgv1.Columns.Contains("LotID") Then
                dgv1.Columns("LotID").Visible = False
            End If

            If dgv1.Columns.Contains("SerialID") Then
                dgv1.Columns("SerialID").Visible = False
            End If


        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error - Unable to load report"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

        Return ""
    End Function

#End Region
#Region "Inventory Transactions"
    ''' <summary>
    ''' Opens the detail page of the item given to this page, keeping this page alive for the way
    ''' back.
    ''' </summary>
    Private Sub MouseUp_NavItemNumber(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        KeepAlive = True
        NavigationService.GetNavigationService(Me).Navigate(New valrevio.ItemDetailsPage(m_key))
    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(sender As System.Object, e As System.Windows.Input.MouseEventArgs)
        ' e.Source must be a TextBlock or the cast fails; the underline stays until the leave
        ' handler removes it.
        Dim bdr As System.Windows.Controls.TextBlock = CType(e.Source, System.Windows.Controls.TextBlock)
        bdr.TextDecorations = System.Windows.TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As System.Object, e As System.Windows.Input.MouseEventArgs)
        Dim bdr As System.Windows.Controls.TextBlock = CType(e.Source, System.Windows.Controls.TextBlock)
        bdr.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Loads the debit and credit summary for the range and the selected transaction type, binding
    ''' a copy of the returned table. Only positive Credits and Debits values are added: Credits of
    ''' 5, 0 and 3 give 8. Totals are shown with N0, so 1234 shows as 1,234. ItemNumber becomes a
    ''' link at index 0. On failure the empty text is returned.
    ''' </summary>
    Private Function getInventoryItemTransactionsSummaryDB(fromDate As Date, tillDate As Date, TransactionTypeID As Integer) As String
        Dim strPeriod = ""
        Dim indx As Integer
        Try
            Dim gl As New glData
            gl.fromDate = fromDate
            gl.tillDate = tillDate
            Me.dgv1.DataSource = opCall(Function(c) c.rptInvDebitCreditSummary(gl, True, TransactionTypeID, My.Settings.UserID, m_UserS).Copy)

            '====compute sum
            Dim totalCredits = 0
            Dim totalDebits = 0
            For indx = 0 To Me.dgv1.Rows.Count - 1
                If dgv1.Rows(indx).Cells("Credits").Value > 0 Then
                    totalCredits = dgv1.Rows(indx).Cells("Credits").Value + totalCredits
                End If
                If dgv1.Rows(indx).Cells("Debits").Value > 0 Then
                    totalDebits = dgv1.Rows(indx).Cells("Debits").Value + totalDebits
                End If

            Next

            dgv1.Columns.Remove("ItemNumber")
            Dim itemHyperLink As System.Windows.Forms.DataGridViewLinkColumn
            itemHyperLink = New System.Windows.Forms.DataGridViewLinkColumn()
            itemHyperLink.HeaderText = "ItemNumber"
            itemHyperLink.Name = "ItemNumber"
            itemHyperLink.DataPropertyName = "ItemNumber"
            itemHyperLink.ActiveLinkColor = System.Drawing.Color.White
            itemHyperLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
            itemHyperLink.LinkColor = System.Drawing.Color.Blue
            itemHyperLink.TrackVisitedState = True
            itemHyperLink.VisitedLinkColor = System.Drawing.Color.DarkRed
            dgv1.Columns.Insert(0, itemHyperLink)

            strPeriod = "Debits: " & Convert.ToDecimal(totalDebits).ToString("N0") & "      Credits:  " & Convert.ToDecimal(totalCredits).ToString("N0")

        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error - Unable to load inventory transaction report"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

        Return strPeriod
    End Function

    ''' <summary>
    ''' Loads transaction lines for one item when itemNo is set, or for all items when it is empty.
    ''' A positive Quantity counts as a credit and a negative one as a debit by its absolute value:
    ''' quantities 5, -3, -2 and 4 give Credits 9 and Debits 5; zero counts in neither.
    ''' </summary>
    Private Function getInventoryItemTransactionsLineDetailDB(fromDate As Date, tillDate As Date, TransactionTypeID As Integer, itemNo As String) As String
        Dim strPeriod = ""
        Dim indx As Integer
        Try
            Dim gl As New glData
            gl.fromDate = fromDate
            gl.tillDate = tillDate
            ' DataSource and columns are cleared first so the columns are rebuilt from the new
            ' table alone.
            dgv1.DataSource = Nothing
            dgv1.Columns.Clear()
            Me.dgv1.DataSource = opCall(Function(c) c.rptInvDebitLineDetail(gl, TransactionTypeID, itemNo, My.Settings.UserID, m_UserS).Copy)

            '====compute sum
            Dim totalCredits As Integer = 0
            Dim totalDebits As Integer = 0
            For indx = 0 To Me.dgv1.Rows.Count - 1
                If dgv1.Rows(indx).Cells("Quantity").Value > 0 Then
                    totalCredits = dgv1.Rows(indx).Cells("Quantity").Value + totalCredits
                End If
                If dgv1.Rows(indx).Cells("Quantity").Value < 0 Then
                    totalDebits = Math.Abs(dgv1.Rows(indx).Cells("Quantity").Value) + totalDebits
                End If
            Next

            ' In VB, Nothing also equals an empty string here. Without a key the item column
            ' becomes a link; with one, item number and description are hidden, as the header
            ' label already shows them, and Date is widened.
            If itemNo = "" Then
                dgv1.Columns.Remove("ItemNumber")
                Dim itemHyperLink As System.Windows.Forms.DataGridViewLinkColumn
                itemHyperLink = New System.Windows.Forms.DataGridViewLinkColumn()
                itemHyperLink.HeaderText = "ItemNumber"
                itemHyperLink.Name = "ItemNumber"
                itemHyperLink.DataPropertyName = "ItemNumber"
                itemHyperLink.ActiveLinkColor = System.Drawing.Color.White
                itemHyperLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
                itemHyperLink.LinkColor = System.Drawing.Color.Blue
                itemHyperLink.TrackVisitedState = True
                itemHyperLink.VisitedLinkColor = System.Drawing.Color.DarkRed
                dgv1.Columns.Insert(2, itemHyperLink)
            Else
                dgv1.Columns("Date").FillWeight = 150
                dgv1.Columns("ItemNumber").Visible = False
                dgv1.Columns("Description").Visible = False
            End If


            strPeriod = "Debits: " & Convert.ToDecimal(totalDebits).ToString("N0") & "      Credits:  " & Convert.ToDecimal(totalCredits).ToString("N0")

        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error - Unable to load inventory transaction report"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

        Return strPeriod
    End Function

#End Region

    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Unloaded also fires when this page is navigated away from, so the settings are saved
        ' then as well as when it closes.
        savekeys()
    End Sub

    ''' <summary>
    ''' Writes the interval mode and filter index as strings under the key for this report kind, the
    ''' same key Page_Loaded reads. A saved index of -1 reads back as -1, and loadPage then selects
    ''' the first filter.
    ''' </summary>
    Private Sub savekeys()
        Dim i As Integer = Me.m_rpt
        Dim rkSetting As Microsoft.Win32.RegistryKey
        Dim rk As Microsoft.Win32.RegistryKey
        Dim regKeySch As Microsoft.Win32.RegistryKey

        rkSetting = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name & "_" & i.ToString, True)

        If Not rkSetting Is Nothing Then
            rkSetting.SetValue("month", Me.chkMonthInterval.IsChecked.ToString)
            rkSetting.SetValue("mainfilter", Me.cmbMainFilter.SelectedIndex.ToString)


            rkSetting.Close()
        Else
            ' First save for this report kind. CreateSubKey opens Beltevex if it already exists
            ' and creates it otherwise.
            rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
            regKeySch = rk.CreateSubKey("Beltevex")
            rkSetting = regKeySch.CreateSubKey(Name & "_" & i.ToString)
            rkSetting.SetValue("month", Me.chkMonthInterval.IsChecked.ToString)
            rkSetting.SetValue("mainfilter", Me.cmbMainFilter.SelectedIndex.ToString)

            ' Each key is closed, including the parents opened only to create this one.
            rkSetting.Close()
            regKeySch.Close()
            rk.Close()
        End If
    End Sub

End Class
