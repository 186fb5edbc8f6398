' Shows one of several period reports in a WinForms DataGridView hosted on a WPF navigation page,
' choosing the report from the kind passed to the constructor. On first load the page restores the
' saved day/month choice from the per-user registry, styles the grid, sets the picker format and
' then calls loadPage. loadPage works out fromDate and tillDate, dispatches on m_rpt to one
' loader, and shows the caption text the loader returns. Each loader calls a service channel,
' binds the result, hides key columns and swaps chosen columns for link columns with the same
' name; clicking a link navigates to a detail page with KeepAlive set, so coming back skips the
' reload. The lf flag holds off loading until setup ends, and Option Compare Text makes string
' comparisons such as m_strkey = "SL" ignore case.
Option Compare Text
Imports gartara
Imports gartara.serviceDataContracts
Imports pelrirex
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms
Imports System.Windows.Navigation
Imports System.Windows.Threading

Partial Public Class ReportPage
    Inherits Page
#Region "variables"

    ''' <summary>
    ''' Load gate: 0 while Page_Loaded is still setting controls, so loadPage and the picker's
    ''' ValueChanged handler return at once; set to 1 just before the first real load.
    ''' </summary>
    Dim lf As Integer

    ''' <summary>
    ''' Account filter shared by the account dialog, the captions and several loaders; 0 means no
    ''' account is selected, which SetModeforAccounts shows as all suppliers or all customers.
    ''' </summary>
    Dim AccountID2Cache As Integer = 0
    ''' <summary>
    ''' Account name shown in the filter caption next to AccountID2Cache; it is only replaced from
    ''' the account dialog.
    ''' </summary>
    Dim AccountNameCache As String = ""
    ''' <summary>
    ''' Currency symbol used in most total captions; it starts from the application setting and
    ''' takes the selected account's symbol once the account dialog returns.
    ''' </summary>
    Dim currSymbol As String = My.Settings.CurrencySymbol

    ''' <summary>
    ''' Start and end of the reporting range. loadPage passes both to settings.DateInterval and then
    ''' to the loader, and the range dialog overwrites both; both begin at the current time.
    ''' </summary>
    Dim fromDate As Date = Now
    Dim tillDate As Date = Now
#End Region

#Region "declaration"
    ''' <summary>
    ''' Report kind: picks the page title, the loader in loadPage and the link behaviour in the cell
    ''' click handler. Its integer value is also part of the registry subkey name, so each kind
    ''' keeps its own month/day choice.
    ''' </summary>
    Private m_rpt As ReportEnums.ReportKind
    ''' <summary>
    ''' Numeric mode read only by the documents log: it picks the label, the ledger side and whether
    ''' the account filter shows, and it is passed on to the log query.
    ''' </summary>
    Private m_key As Integer
    ''' <summary>
    ''' Text key with several roles: the ledger code "SL" or "PL" for the payments report and its
    ''' invoice links, the item filter for the lot, serial and shipment loaders, and an argument to
    ''' the purchasing query.
    ''' </summary>
    Private m_strkey As String = ""
    ''' <summary>
    ''' Tells the account dialog which side to list, and makes an empty filter read "All Customers"
    ''' when True or "All Suppliers" when False.
    ''' </summary>
    Private m_isCustomer As Boolean = False
#End Region

#Region "load"
    ''' <summary>
    ''' Only stores the arguments; no data is fetched until Page_Loaded runs, because the grid and
    ''' the picker must be set up first.
    ''' </summary>
    Public Sub New(rpt As ReportEnums.ReportKind, key As Integer, strKey As String)
        InitializeComponent()
        m_rpt = rpt
        m_key = key
        m_strkey = strKey
    End Sub

    ''' <summary>
    ''' Runs each time navigation shows the page. A fresh show does the full setup and load; a
    ''' return from a detail page opened by a link finds KeepAlive set and keeps the grid as it was.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)

        ' The title is set first because the help window and the loaders' error messages read it.
        Me.statBarSettings()

        If KeepAlive = False Then

            ' Keeps loadPage and the picker handler idle while the checkbox and picker format
            ' change below.
            lf = 0
            Dim rk As Microsoft.Win32.RegistryKey
            ' Subkey named after the page name and the report kind number; OpenSubKey returns
            ' Nothing the first time, before savekeys has created it.
            rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Me.Name + "_" + CInt(m_rpt).ToString, True)

            If Not rk Is Nothing Then
                ' savekeys stores "True" or "False", which Convert.ToBoolean reads back; a missing
                ' value uses the default 0, which gives False and so day mode.
                chkMonthInterval.IsChecked = Convert.ToBoolean(rk.GetValue("month", 0))
                rk.Close()
            End If

            ' Checked starts production rejects in summary mode (mode "all_summary" in
            ' getProductionRejectsDB).
            chkViewAll.IsChecked = True   'FOR p/r

            ' gridStyle must run before any loader binds data, since it sets AutoGenerateColumns,
            ' which the loaders need to get the columns they then rename or replace.
            gridStyle()
            setPage()
            ' Setup is done, so loads are allowed from here on.
            lf = 1

            ' Both controls start hidden; getdocumentsDB shows the account button for ledger
            ' modes, and the ProductionRejects case in loadPage shows the view-all box.
            btnAccountFilterSelect.Visibility = Windows.Visibility.Hidden
            chkViewAll.Visibility = Windows.Visibility.Hidden
            loadPage()

        Else
            ' Cleared so the page is kept alive only for one trip to a detail page; the next link
            ' click sets it again.
            KeepAlive = False
        End If

    End Sub

    ''' <summary>
    ''' Sets WindowTitle and Title from the report kind. A kind not listed here leaves both
    ''' unchanged, and for AccountPaymentsAllTypes a key other than "SL" or "PL" also sets nothing.
    ''' </summary>
    Private Sub statBarSettings()
        If m_rpt = ReportEnums.ReportKind.PurchasingTotals Then
            WindowTitle = "Purchasing Reports "
            Me.Title = WindowTitle
        ElseIf m_rpt = ReportEnums.ReportKind.PurchasingTotalsInBaseCurrency Then
            WindowTitle = "Purchasing Reports"
            Me.Title = WindowTitle
        ElseIf m_rpt = ReportEnums.ReportKind.CustomerTotalsInBaseCurrency Then
            WindowTitle = "Customer Reports"
            Me.Title = WindowTitle
        ElseIf m_rpt = ReportEnums.ReportKind.ProductionDeletedOrders Then
            WindowTitle = "Master Schedule Reports"
            Me.Title = WindowTitle
        ElseIf m_rpt = ReportEnums.ReportKind.SalesLinesCompleted Then
            WindowTitle = "Sales Reports"
            Me.Title = WindowTitle
        ElseIf m_rpt = ReportEnums.ReportKind.ProductionLineFailuresWithReasons OrElse m_rpt = ReportEnums.ReportKind.DeliveryTimeJobOrderOrdersCompleted OrElse m_rpt = ReportEnums.ReportKind.ProductionRejects Then
            WindowTitle = "Production Reports"
            Me.Title = WindowTitle
        ElseIf m_rpt = ReportEnums.ReportKind.ConsignmentWarehouseTransactions Then
            WindowTitle = "Inventory Reports"
            Me.Title = WindowTitle
        ElseIf m_rpt = ReportEnums.ReportKind.BadDebt Then
            WindowTitle = "Accounts Reports"
            Me.Title = WindowTitle
        ElseIf m_rpt = ReportEnums.ReportKind.SalesTotalsAllCurrencies Then
            WindowTitle = "Sales Reports"
            Me.Title = "Sales Reports"
        ElseIf m_rpt = ReportEnums.ReportKind.SalesTotalInBaseCurrency Then
            WindowTitle = "Sales Reports"
            Me.Title = "Sales Reports"

        ElseIf m_rpt = ReportEnums.ReportKind.documents Then
            WindowTitle = "Documents Log"
            Me.Title = WindowTitle
        ElseIf m_rpt = ReportEnums.ReportKind.AccountPaymentsAllTypes Then
            ' With Option Compare Text this matches "sl" as well as "SL".
            If m_strkey = "SL" Then
                WindowTitle = "Customer Reports"
                Me.Title = "Customer Reports"
            ElseIf m_strkey = "PL" Then
                WindowTitle = "Supplier Reports"
                Me.Title = "Supplier Reports"
            End If

        ElseIf m_rpt = ReportEnums.ReportKind.InventoryRecordDateCreated Then
            WindowTitle = "Inventory Reports"
            Me.Title = WindowTitle

        End If

    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)

        getHelpFile()

    End Sub

    ''' <summary>
    ''' Opens the manual's home page as a separate window that does not block the page; WindowTitle
    ''' is passed with it.
    ''' </summary>
    Private Sub getHelpFile()
        Dim f As New ManualWindow(UserManual.HomePage, WindowTitle)
        f.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        f.Show()
    End Sub

    ''' <summary>
    ''' Returns to the previous journal entry when there is one; with an empty back stack, for
    ''' example when the report opened first, it goes to a new dashboard page instead.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
            Dim p2 As New DashboardPage
            ns.Navigate(p2)
        End If

    End Sub

    ''' <summary>
    ''' Copies the grid's table as text. The New DataTable is replaced at once by the bound source,
    ''' which must be a DataTable for the assignment to work.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)

        Dim dt As New DataTable
        dt = dgv1.DataSource

        'copy every column that is visible and exists in the datatable
        For i = 0 To dgv1.Columns.Count - 1
            If dgv1.Columns(i).Visible = False Then
                If dt.Columns.Contains(dgv1.Columns(i).Name) Then
                    dt.Columns(dgv1.Columns(i).Name).ColumnMapping = MappingType.Hidden
                End If
            End If
        Next
        ' The second argument True asks the clipboard to keep the data after the application
        ' exits.
        System.Windows.Forms.Clipboard.SetDataObject(Strings2.TableToString(dt, True), True)


    End Sub

    ''' <summary>
    ''' Same visibility marking as the clipboard copy, then the table goes to ExcelPrintData with an
    ''' empty second argument.
    ''' </summary>
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim cp As New ExcelPrintData
        Dim dt As New DataTable
        dt = dgv1.DataSource

        'copy every column that is visible and exists in the datatable
        For i = 0 To dgv1.Columns.Count - 1
            If dgv1.Columns(i).Visible = False Then
                If dt.Columns.Contains(dgv1.Columns(i).Name) Then
                    dt.Columns(dgv1.Columns(i).Name).ColumnMapping = MappingType.Hidden
                End If
            End If
        Next

        cp.CopyToExcel(dt, "")

    End Sub

    ''' <summary>
    ''' Prints the bound table with the title, both filter lines and the caption with the interval
    ''' as headings. Hidden grid columns are marked on the table first, as for copy and Excel.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)

        Dim p As New PrintGrids

        p.SourceTable = dgv1.DataSource

        For i = 0 To dgv1.Columns.Count - 1
            If dgv1.Columns(i).Visible = False Then
                If p.SourceTable.Columns.Contains(dgv1.Columns(i).Name) Then
                    p.SourceTable.Columns(dgv1.Columns(i).Name).ColumnMapping = MappingType.Hidden
                End If
            End If
        Next

        ' The documents log also hides UserName on the printout, and only this kind passes the
        ' extra 1 and 2 to PrintDatatable.
        If m_rpt = ReportEnums.ReportKind.documents Then
            p.SourceTable.Columns("UserName").ColumnMapping = MappingType.Hidden
            p.PrintDatatable(Me.Title, txtMainFilter.Text, txtFilter2.Text, txtCaptionText.Text + "   " + txtInterval.Text, True, False, 1, 2)
        Else
            p.PrintDatatable(Me.Title, txtMainFilter.Text, txtFilter2.Text, txtCaptionText.Text + "   " + txtInterval.Text, True, False)
        End If


    End Sub

    ''' <summary>
    ''' Base grid settings applied once on load: read-only, full-row selection, no add/delete rows,
    ''' alternating row colours and columns that fill the width.
    ''' </summary>
    Private Sub gridStyle()
        With dgv1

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

            .AutoGenerateColumns = True
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

            .ReadOnly = True

            .RowHeadersDefaultCellStyle.ForeColor = Color.Black
            .RowHeadersDefaultCellStyle.BackColor = Color.Silver
            .RowHeadersDefaultCellStyle.SelectionBackColor = Color.LightBlue

            .ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
            .ColumnHeadersDefaultCellStyle.BackColor = Color.Silver
        End With

    End Sub

    ''' <summary>
    ''' Only the rejects report reacts: the label is updated from the new state and the report
    ''' reloads in summary or detail mode.
    ''' </summary>
    Private Sub chkViewAll_Click(sender As Object, e As RoutedEventArgs)

        If m_rpt = ReportEnums.ReportKind.ProductionRejects Then
            SetModeforProductionReport()
            loadPage()
        End If

    End Sub

#End Region
#Region "set mode"

    ''' <summary>
    ''' Opens the account picker, preselected with the AccountNo of the selected row if the grid has
    ''' that column, else 0, and centred on the primary screen.
    ''' </summary>
    Private Sub btnAccountFilterSelect_Click(sender As Object, e As RoutedEventArgs)
        Dim accID As Integer = 0
        If dgv1.SelectedRows.Count > 0 Then
            If dgv1.Columns.Contains("AccountNo") Then
                accID = CInt(dgv1.SelectedRows(0).Cells("AccountNo").Value)
            End If
        End If
        ' The account is passed as text and the second argument is -1.
        Dim f As New AccountIndexDialog(CStr(accID), -1)
        f.isCustomer = m_isCustomer
        f.Top = (SystemParameters.PrimaryScreenHeight - f.Height) / 2
        f.Left = (SystemParameters.PrimaryScreenWidth - f.Width) / 2
        f.ShowDialog()

        ' DialogResult is nullable; it is True only after OK.
        Dim res As Boolean? = f.DialogResult

#Region "filter by accountID"
        ' A Nothing result makes this comparison Nothing, which If treats as False, so it takes
        ' the cancel path.
        If res = True Then
            currSymbol = f.retnCurrencySymbol
            AccountID2Cache = f.retnAccountID
            AccountNameCache = f.retnAccountName

        Else
            ' On cancel with a filter already set, the dialog's returned values are still taken
            ' and the report reloads; with no filter set, cancel changes nothing and returns.
            If AccountID2Cache <> 0 Then
                currSymbol = f.retnCurrencySymbol
                AccountID2Cache = f.retnAccountID
                AccountNameCache = f.retnAccountName

            Else
                Exit Sub
            End If
        End If

        SetModeforAccounts(AccountID2Cache, AccountNameCache)
        loadPage()
#End Region
    End Sub

    ''' <summary>
    ''' Writes the account line of the header. Example: 0 on a customer page gives "All Customers";
    ''' ID 1042 named Alpha gives "Account: Alpha (1042) " with a trailing space.
    ''' </summary>
    Private Sub SetModeforAccounts(AccountID As Integer, AccountName As String)
        If AccountID = 0 Then

            If m_isCustomer = False Then
                txtFilter2.Text = "All Suppliers"
            Else
                txtFilter2.Text = "All Customers"
            End If
        Else
            txtFilter2.Text = "Account: " & AccountName & " (" & AccountID.ToString & ") "
        End If
    End Sub

    ''' <summary>
    ''' Keeps the main filter label in step with chkViewAll: checked is the summary by reject code,
    ''' unchecked is the list by line, matching the mode chosen in getProductionRejectsDB.
    ''' </summary>
    Private Sub SetModeforProductionReport()

        If chkViewAll.IsChecked Then
            txtMainFilter.Text = "Rejects by Reject Code"
            txtMainFilter.ToolTip = "Rejects by Reject Code"
        Else
            txtMainFilter.Text = "Rejects by LineNo"
            txtMainFilter.ToolTip = "Rejects by LineNo"
        End If
    End Sub

#End Region

#Region "set date in filters"

    ''' <summary>
    ''' Switching between day and month changes the picker display and then reloads the report for
    ''' the new interval.
    ''' </summary>
    Private Sub chkMonthInterval_Click(sender As Object, e As RoutedEventArgs)

        setPage()
        loadPage()

    End Sub

    ''' <summary>
    ''' IsChecked is a nullable Boolean; "= Not (True)" tests for False. An indeterminate (Nothing)
    ''' value makes the test Nothing, so it takes the month branch.
    ''' </summary>
    Private Sub setPage()
        If chkMonthInterval.IsChecked = Not (True) Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"

            wfdateTimeDayPicker.Format = Global.System.Windows.Forms.DateTimePickerFormat.Long
        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"

            wfdateTimeDayPicker.Format = Global.System.Windows.Forms.DateTimePickerFormat.Custom
            ' Custom format shows the full month name, two spaces and the four-digit year, with no
            ' day.
            wfdateTimeDayPicker.CustomFormat = "MMMM  yyyy"
        End If

    End Sub

    ''' <summary>
    ''' Runs when the picker value changes, including after the previous/next buttons set it. It
    ''' returns during setup, and it re-enables the picker in case the range dialog had disabled it.
    ''' </summary>
    Private Sub wfdateDayTimePicker_ValueChanged(sender As Object, e As EventArgs) Handles wfdateTimeDayPicker.ValueChanged
        If lf = 0 Then Exit Sub
        wfdateTimeDayPicker.Enabled = True
        loadPage()
    End Sub

    ''' <summary>
    ''' Steps back one day or one month; the new Value raises ValueChanged, which reloads. AddMonths
    ''' clamps the day, so the 31st moved into a 30-day month becomes the 30th.
    ''' </summary>
    Private Sub btnPreviousDay_Click(sender As Object, e As RoutedEventArgs)
        wfdateTimeDayPicker.Enabled = True
        If chkMonthInterval.IsChecked = Not (True) Then
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddDays(-1)
        Else

            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddMonths(-1)

        End If
    End Sub

    ''' <summary>
    ''' Same as the previous button but forward, with the same reload through ValueChanged and the
    ''' same end-of-month clamping.
    ''' </summary>
    Private Sub btnNextDay_Click(sender As Object, e As RoutedEventArgs)
        wfdateTimeDayPicker.Enabled = True
        If chkMonthInterval.IsChecked = Not (True) Then
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddDays(1)
        Else
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddMonths(1)

        End If
    End Sub


    ''' <summary>
    ''' Lets the user pick any range. The dialog starts from the current fromDate and tillDate;
    ''' after OK the picker is disabled and the new range goes to loadPage through the two fields.
    ''' </summary>
    Private Sub btnSelectNewDate_Click(sender As Object, e As RoutedEventArgs)
        Dim f As New CmpFromToDialog
        f.Top = (SystemParameters.PrimaryScreenHeight - f.Height) / 2
        f.Left = (SystemParameters.PrimaryScreenWidth - f.Width) / 2
        f.DateFrom.SelectedDate = fromDate
        f.DateTo.SelectedDate = tillDate
        f.ShowDialog()

        If f.DialogResult = True Then
            ' Stepping the picker or changing its value enables it again, leaving range mode.
            wfdateTimeDayPicker.Enabled = False
            fromDate = CType(f.DateFrom.SelectedDate, DateTime)
            tillDate = CType(f.DateTo.SelectedDate, DateTime)
            loadPage()
        End If
    End Sub

    ''' <summary>
    ''' Loads the report kind for the picker's day or month, or for the range chosen in the dates
    ''' dialog; the loader's text goes to the caption.
    ''' </summary>
    Private Sub loadPage()
        ' Blocks loads raised while Page_Loaded is still setting controls.
        If lf = 0 Then Exit Sub
        ' The picker, the month flag and both range fields are passed here; the loaders below read
        ' fromDate and tillDate after this call.
        settings.DateInterval(wfdateTimeDayPicker, chkMonthInterval.IsChecked = True, fromDate, tillDate)
        Me.Cursor = System.Windows.Input.Cursors.Wait
        ' Clears the previous report's columns, including its link columns, before the next source
        ' is bound.
        dgv1.Columns.Clear()
        Dim caption As String = ""
        ' One loader per report kind; each binds dgv1 and returns the caption. A kind with no Case
        ' here leaves the grid empty and the caption blank.
        Select Case m_rpt
            Case ReportEnums.ReportKind.AccountsBadDebts
                caption = getBadDebtsDB(fromDate, tillDate)
            Case ReportEnums.ReportKind.AccountsInvoicePaymentsAllTypes
                caption = getInvoicePaymentsAllTypesDB(fromDate, tillDate)
            Case ReportEnums.ReportKind.DocumentsLog
                caption = getdocumentsDB(fromDate, tillDate)
            Case ReportEnums.ReportKind.InventoryLotNos
                caption = getLotNoListDB(fromDate, tillDate, m_strkey)
            Case ReportEnums.ReportKind.InventorySerialNos
                caption = getSerialNoListDB(fromDate, tillDate, m_strkey)
            Case ReportEnums.ReportKind.MASDeletedOrders
                caption = getProductionDeletedOrdersDB(fromDate, tillDate)
            Case ReportEnums.ReportKind.PurchaseLineDeliveries
                caption = getPurchaseDeliveriesDB(AccountID2Cache, fromDate, tillDate)
            Case ReportEnums.ReportKind.ProductionLinesCompleted
                caption = getProductionLinesCompletedDB(fromDate, tillDate)
            ' The view-all box is shown only for this report, and its label is set before loading
            ' so the label and the query mode agree.
            Case ReportEnums.ReportKind.ProductionRejects
                chkViewAll.Visibility = Windows.Visibility.Visible
                SetModeforProductionReport()
                caption = getProductionRejectsDB(fromDate, tillDate)
            Case ReportEnums.ReportKind.ReturnsDebitStockItems
                caption = getPurchaseReturnsDB(AccountID2Cache, fromDate, tillDate)
            Case ReportEnums.ReportKind.ReturnsCreditStockItems
                caption = getSalesReturnsDB(AccountID2Cache, fromDate, tillDate)
            Case ReportEnums.ReportKind.SalesConsignmentTransactions
                caption = getConsignmentWarehouseTransactionsDB(fromDate, tillDate)
            Case ReportEnums.ReportKind.SalesNewOrderLines
                caption = newSalesOrderLinesDB(AccountID2Cache, fromDate, tillDate)
            Case ReportEnums.ReportKind.SalesOrderLinesShipped
                caption = OrderLinesShippedDB(AccountID2Cache, fromDate, tillDate)
            Case ReportEnums.ReportKind.InventoryRecordDateCreated
                caption = getIInventoryRecordDateCreatedDB(fromDate, tillDate)
        End Select
        ' What the caption holds depends on the loader: a money total, a record count, the account
        ' filter line or an empty string.
        txtCaptionText.Text = caption
        txtInterval.Text = Strings1.DateInterval(DateCaption(fromDate, tillDate))
        ' Loaders catch and log their own exceptions, so control gets back here and the cursor is
        ' restored after a failed load too.
        Me.Cursor = System.Windows.Input.Cursors.Arrow
    End Sub

#End Region

#Region "dgv"
    ''' <summary>
    ''' Handles clicks on cell content, which covers the link columns. The header row (index -1) is
    ''' ignored. By report kind and clicked column name, it reads a hidden key from SelectedRows(0)
    ''' and opens the matching detail page, mostly with KeepAlive set so Back returns to this grid.
    ''' </summary>
    Private Sub dgv_CellContentClick(sender As Object, e As Global.System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv1.CellContentClick

        If e.RowIndex < 0 Then Exit Sub
        If m_rpt = ReportEnums.ReportKind.PurchasingTotalsInBaseCurrency Then
            If dgv1.Columns(e.ColumnIndex).Name = "NoteNo" Then
                Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                ' Opens the credit or debit note copy for the purchase ledger; this branch and the
                ' next navigate without setting KeepAlive.
                Dim p2 As New NoteJournalCopyPage(CInt(dgv1.SelectedRows(0).Cells("NoteID").Value), "PL", False)
                ns.Navigate(p2)
            End If

        ElseIf m_rpt = ReportEnums.ReportKind.CustomerTotalsInBaseCurrency Then
            If dgv1.Columns(e.ColumnIndex).Name = "NoteNo" Then
                Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                Dim p2 As New NoteJournalCopyPage(CInt(dgv1.SelectedRows(0).Cells("NoteID").Value), "SL", False)
                ns.Navigate(p2)
            End If
        ElseIf m_rpt = ReportEnums.ReportKind.BadDebt Then
            If dgv1.Columns(e.ColumnIndex).Name = "InvoiceNo" Then
                Dim invoiceNo As String = CStr(dgv1.SelectedRows(0).Cells("InvoiceNo").Value)
                Dim ledger As String = "SL"
                ' Bad debts are opened as sales-ledger invoices; loadInvoiceDetails sets KeepAlive
                ' before navigating.
                loadInvoiceDetails(CInt(dgv1.SelectedRows(0).Cells("InvoiceID").Value), ledger)
            ElseIf dgv1.Columns(e.ColumnIndex).Name = "JournalNo" Then
                Dim ns As NavigationService

                ' The journal number is read as Long for the journal page.
                Dim p2 As New JournalEntryPage(CLng(dgv1.SelectedRows(0).Cells("JournalNo").Value))
                KeepAlive = True
                ns = NavigationService.GetNavigationService(Me)
                ns.Navigate(p2)
            End If

        ElseIf m_rpt = ReportEnums.ReportKind.documents Then
            ' The documents log opens the file from disk instead of navigating.
            If dgv1.Columns(e.ColumnIndex).Name = "DocumentName" Then
                OpenDocument()
            End If
        ElseIf m_rpt = ReportEnums.ReportKind.ProductionRejects Then
            If dgv1.Columns(e.ColumnIndex).Name = "LineNo" Then
                KeepAlive = True
                Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                ' Line links go to the production order page by the hidden JobNoID, with 0 as the
                ' first argument.
                Dim p2 As New ProdItemOrderPage(0, CInt(dgv1.SelectedRows(0).Cells("JobNoID").Value))
                ns.Navigate(p2)
            End If
        ElseIf m_rpt = ReportEnums.ReportKind.DeliveryTimeJobOrderOrdersCompleted Then
            If dgv1.Columns(e.ColumnIndex).Name = "LineNo" Then
                KeepAlive = True
                Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                Dim p2 As New ProdItemOrderPage(0, CInt(dgv1.SelectedRows(0).Cells("JobNoID").Value))
                ns.Navigate(p2)
            ElseIf dgv1.Columns(e.ColumnIndex).Name = "LotNo" Then
                KeepAlive = True
                Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                Dim p2 As New LotRecordPage(CInt(dgv1.SelectedRows(0).Cells("LotID").Value))
                ns.Navigate(p2)
            ElseIf dgv1.Columns(e.ColumnIndex).Name = "SerialNo" Then
                KeepAlive = True
                Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                Dim p2 As New InventorySerialRecordPage(CInt(dgv1.SelectedRows(0).Cells("SerialID").Value))
                ns.Navigate(p2)
            ElseIf dgv1.Columns(e.ColumnIndex).Name = "ItemNumber" Then
                KeepAlive = True
                Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                Dim p2 As New ItemDetailsPage(CStr(dgv1.SelectedRows(0).Cells("ItemNumber").Value))
                ns.Navigate(p2)
            End If

        ElseIf m_rpt = ReportEnums.ReportKind.PurchasingTotals Then
            If dgv1.Columns(e.ColumnIndex).Name = "LineNo" Then
                KeepAlive = True
                Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                Dim p2 As New ProdItemOrderPage(0, CInt(dgv1.SelectedRows(0).Cells("JobNoID").Value))
                ns.Navigate(p2)
            ElseIf dgv1.Columns(e.ColumnIndex).Name = "InvoiceNo" Then
                Dim invoiceNo As String = CStr(dgv1.SelectedRows(0).Cells("InvoiceNo").Value)
                Dim ledger As String = "PL"
                loadInvoiceDetails(CInt(dgv1.SelectedRows(0).Cells("InvoiceID").Value), ledger)
            End If

        ElseIf m_rpt = ReportEnums.ReportKind.SalesLinesCompleted Then
            If dgv1.Columns(e.ColumnIndex).Name = "LineNo" Then
                KeepAlive = True
                Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                Dim p2 As New SalesOrderLinePage(CInt(dgv1.SelectedRows(0).Cells("WorkOrderID").Value), True)
                ns.Navigate(p2)
            End If

        ElseIf m_rpt = ReportEnums.ReportKind.ProductionLineFailuresWithReasons Then
            If dgv1.Columns(e.ColumnIndex).Name = "LotNo" Then
                KeepAlive = True
                Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                Dim p2 As New LotRecordPage(CInt(dgv1.SelectedRows(0).Cells("LotID").Value))
                ns.Navigate(p2)
            ElseIf dgv1.Columns(e.ColumnIndex).Name = "ItemNumber" Then
                KeepAlive = True
                Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                Dim p2 As New ItemDetailsPage(CStr(dgv1.SelectedRows(0).Cells("ItemNumber").Value))
                ns.Navigate(p2)
            End If
        ElseIf m_rpt = ReportEnums.ReportKind.InventoryRecordDateCreated Then

            KeepAlive = True
            Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
            Dim p2 As New ItemDetailsPage(CStr(dgv1.SelectedRows(0).Cells("ItemNumber").Value))
            ns.Navigate(p2)

        ElseIf m_rpt = ReportEnums.ReportKind.ConsignmentWarehouseTransactions Then
            If dgv1.Columns(e.ColumnIndex).Name = "SerialNo" Then
                KeepAlive = True
                Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                Dim p2 As New InventorySerialRecordPage(CInt(dgv1.SelectedRows(0).Cells("SerialID").Value))
                ns.Navigate(p2)
            ElseIf dgv1.Columns(e.ColumnIndex).Name = "ItemNumber" Then
                KeepAlive = True
                Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                Dim p2 As New ItemDetailsPage(CStr(dgv1.SelectedRows(0).Cells("ItemNumber").Value))
                ns.Navigate(p2)
            End If

        ElseIf m_rpt = ReportEnums.ReportKind.SalesTotalsAllCurrencies Then
            If dgv1.Columns(e.ColumnIndex).Name = "LineNo" Then
                ' The OnOrder value is compared late-bound. With a value above zero or not, the
                ' sales line page opens for the row's WorkOrderID.
                If dgv1.SelectedRows(0).Cells("OnOrder").Value > 0 Then
                    Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                    KeepAlive = True
                    Dim p2 As New SalesOrderLinePage(CInt(dgv1.SelectedRows(0).Cells("WorkOrderID").Value), True)
                    ns.Navigate(p2)
                Else
                    Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                    KeepAlive = True
                    Dim p2 As New SalesOrderLinePage(CInt(dgv1.SelectedRows(0).Cells("WorkOrderID").Value), True)
                    ns.Navigate(p2)
                End If
            End If

        ElseIf m_rpt = ReportEnums.ReportKind.SalesTotalInBaseCurrency Then
            If dgv1.Columns(e.ColumnIndex).Name = "LineNo" Then
                Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                KeepAlive = True
                Dim p2 As New SalesOrderLinePage(CInt(dgv1.SelectedRows(0).Cells("WorkOrderID").Value), True)
                ns.Navigate(p2)

            ElseIf dgv1.Columns(e.ColumnIndex).Name = "InvoiceNo" Then
                Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                KeepAlive = True
                Dim p2 As New InvoiceCopyPage(CInt(dgv1.SelectedRows(0).Cells("InvoiceID").Value), "SL", 0)
                ns.Navigate(p2)
            End If

        ElseIf m_rpt = ReportEnums.ReportKind.AccountPaymentsAllTypes Then
            If dgv1.Columns(e.ColumnIndex).Name = "InvoiceNo" Then
                Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                KeepAlive = True
                ' The page's ledger key is passed on, so "SL" or "PL" decides which ledger's
                ' invoice copy opens.
                Dim p2 As New InvoiceCopyPage(CInt(dgv1.SelectedRows(0).Cells("InvoiceID").Value), m_strkey, 0)
                ns.Navigate(p2)
            ElseIf dgv1.Columns(e.ColumnIndex).Name = "Jr" Then
                Dim ns As NavigationService

                Dim p2 As New JournalEntryPage(CLng(dgv1.SelectedRows(0).Cells("Jr").Value))
                KeepAlive = True
                ns = NavigationService.GetNavigationService(Me)
                ns.Navigate(p2)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Shared invoice navigation: opens the invoice copy page for the ID and ledger, with KeepAlive
    ''' set so Back returns here without a reload.
    ''' </summary>
    Private Sub loadInvoiceDetails(InvoiceID As Integer, Ledger As String)
        Dim ns As NavigationService

        Dim p2 As New InvoiceCopyPage(InvoiceID, Ledger, 0)
        KeepAlive = True
        ns = NavigationService.GetNavigationService(Me)
        ns.Navigate(p2)
    End Sub
#End Region

#Region "reports"


    ''' <summary>
    ''' Loads purchase deliveries for the range and account and returns "SubTotal: " with the sum of
    ''' UnitPrice × Quantity. Example: rows 10.00 × 3 and 2.50 × 4 give 40.00. If an error occurs,
    ''' the sum built so far is still returned.
    ''' </summary>
    Private Function getPurchaseDeliveriesDB(accountid As Integer, fromDate As DateTime, tillDate As DateTime) As String

        Dim UnitPr As Decimal = 0
        Try
            ' DataSource is cleared before Columns.Clear, since clearing columns while the grid is
            ' bound to data fails.
            dgv1.DataSource = Nothing
            dgv1.Columns.Clear()

            Dim rp As New glData
            rp.fromDate = fromDate
            rp.tillDate = tillDate


            Dim client As IOperations = ChannelFactoryOp.CreateChannel()
            ' The 0, "all" and the two user arguments are passed as they stand; m_strkey and the
            ' account filter narrow the query.
            dgv1.DataSource = client.rptPurchasingPeriod(rp, 0, m_strkey, accountid, "all", My.Settings.UserID, m_UserS)
            client.Close()


            If dgv1.Columns.Contains("JobNoID") Then dgv1.Columns("JobNoID").Visible = False
            If dgv1.Columns.Contains("InvoiceID") Then dgv1.Columns("InvoiceID").Visible = False

            Dim hasLines As Boolean = False
            Dim gotcontracts As Boolean = False

            For i = 0 To dgv1.Rows.Count - 1
                ' The ContractNo column is shown only if at least one row has a non-empty contract
                ' number.
                If dgv1.Rows(i).Cells("ContractNo").Value <> "" Then
                    gotcontracts = True
                End If
                UnitPr += dgv1.Rows(i).Cells("UnitPrice").Value * dgv1.Rows(i).Cells("Quantity").Value
            Next

            dgv1.Columns("ConversionRate").Visible = False
            dgv1.Columns("ContractNo").Visible = gotcontracts
            ' The bound LineNo column is swapped for a link column with the same Name and
            ' DataPropertyName, so the click handler and the export loops still find it by name;
            ' it goes in at position 1.
            dgv1.Columns.Remove("LineNo")

            Dim dLink As DataGridViewLinkColumn = New DataGridViewLinkColumn
            dLink.HeaderText = "Line No"
            dLink.Name = "LineNo"
            dLink.DataPropertyName = "LineNo"
            dLink.ActiveLinkColor = Color.White
            dLink.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
            dLink.LinkColor = Color.Blue
            dLink.TrackVisitedState = True
            dLink.VisitedLinkColor = Color.DarkRed
            dgv1.Columns.Insert(1, dLink)

            dgv1.Columns.Remove("InvoiceNo")
            dLink = New DataGridViewLinkColumn
            dLink.DataPropertyName = "InvoiceNo"
            dLink.Name = "InvoiceNo"
            dLink.HeaderText = "InvoiceNo"
            dLink.ActiveLinkColor = Color.White
            dLink.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
            dLink.LinkColor = Color.Blue
            dLink.TrackVisitedState = True
            dLink.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dLink.VisitedLinkColor = Color.DarkRed
            ' The InvoiceNo link column is appended after all the other columns, so it shows last.
            dgv1.Columns.Add(dLink)


        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)

        End Try

        Return "SubTotal: " + currSymbol + UnitPr.ToString("N2")
    End Function

    ''' <summary>
    ''' Loads completed production lines for the range and returns a record count. LineNo and
    ''' ItemNumber become links at positions 1 and 2, and LotNo is appended at the end if present.
    ''' </summary>
    Private Function getProductionLinesCompletedDB(fromDate As DateTime, tillDate As DateTime) As String
        Try
            dgv1.DataSource = Nothing
            dgv1.Columns.Clear()
            Dim cvar As New glData

            cvar.fromDate = fromDate
            cvar.tillDate = tillDate

            Dim client As IOperations = ChannelFactoryOp.CreateChannel()
            dgv1.DataSource = client.rptProductionPeriod(cvar, "all_lines", My.Settings.UserID, m_UserS)
            client.Close()

            dgv1.Columns.Remove("LineNo")

            Dim dLink As DataGridViewLinkColumn = New DataGridViewLinkColumn
            dLink.HeaderText = "Line No"
            dLink.Name = "LineNo"
            dLink.DataPropertyName = "LineNo"
            dLink.ActiveLinkColor = Color.White
            dLink.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
            dLink.LinkColor = Color.Blue
            dLink.TrackVisitedState = True
            dLink.VisitedLinkColor = Color.DarkRed
            dgv1.Columns.Insert(1, dLink)

            dgv1.Columns.Remove("ItemNumber")
            dLink = New DataGridViewLinkColumn
            dLink.HeaderText = "ItemNumber"
            dLink.Name = "ItemNumber"
            dLink.DataPropertyName = "ItemNumber"
            dLink.ActiveLinkColor = Color.White
            dLink.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
            dLink.LinkColor = Color.Black
            dLink.TrackVisitedState = True
            dLink.VisitedLinkColor = Color.DarkRed
            dgv1.Columns.Insert(2, dLink)


            If dgv1.Columns.Contains("LotNo") Then
                dgv1.Columns.Remove("LotNo")
                Dim dLink1 As DataGridViewLinkColumn = New DataGridViewLinkColumn
                dLink1.HeaderText = "Lot No"
                dLink1.Name = "LotNo"
                dLink1.DataPropertyName = "LotNo"
                dLink1.ActiveLinkColor = Color.White
                dLink1.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
                dLink1.LinkColor = Color.Blue
                dLink1.TrackVisitedState = True
                dLink1.VisitedLinkColor = Color.DarkRed
                dgv1.Columns.Add(dLink1)
            End If

            If dgv1.Columns.Contains("LotID") Then
                dgv1.Columns("LotID").Visible = False
            End If

            ' JobNoID stays in the grid but hidden, because line links read it to open the
            ' production order.
            dgv1.Columns("JobNoID").Visible = False

        Catch ex As Exception

            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try

        ' AllowUserToAddRows is False, so Rows.Count is the exact number of returned records.
        Return (Strings1.RecordsFound(dgv1.Rows.Count))

    End Function

    ''' <summary>
    ''' Loads purchase-side returns for the account and range (type argument 2) and turns NoteNo
    ''' into a link at position 1; the caption is empty.
    ''' </summary>
    Private Function getPurchaseReturnsDB(accountid As Integer, fromDate As DateTime, tillDate As DateTime) As String

        Try
            Dim oc1 As New glData
            oc1.fromDate = fromDate
            oc1.tillDate = tillDate

            dgv1.Columns.Clear()
            dgv1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

            Dim client As IAccountsJ = ChannelFactoryAJ.CreateChannel()
            dgv1.DataSource = client.rjItemsLoad(accountid, oc1, 2, False, My.Settings.UserID, m_UserS)

            client.Close()

            ' NoteID is hidden without checking that it exists; if the result lacks it, the
            ' exception is logged and the grid keeps what was bound.
            dgv1.Columns("NoteID").Visible = False
            If dgv1.Columns.Contains("NoteNo") Then
                dgv1.Columns.Remove("NoteNo")
                Dim dLink As DataGridViewLinkColumn = New DataGridViewLinkColumn
                dLink.HeaderText = "Note No"
                dLink.Name = "NoteNo"
                dLink.DataPropertyName = "NoteNo"
                dLink.ActiveLinkColor = Color.White
                dLink.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
                dLink.LinkColor = Color.Blue
                dLink.TrackVisitedState = True
                dLink.VisitedLinkColor = Color.DarkRed
                dgv1.Columns.Insert(1, dLink)
            End If


        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Same as getPurchaseReturnsDB but with type argument 3; the caption is empty.
    ''' </summary>
    Private Function getSalesReturnsDB(accountid As Integer, fromDate As DateTime, tillDate As DateTime) As String

        Try
            Dim oc1 As New glData
            oc1.fromDate = fromDate
            oc1.tillDate = tillDate

            dgv1.Columns.Clear()
            dgv1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

            Dim client As IAccountsJ = ChannelFactoryAJ.CreateChannel()
            dgv1.DataSource = client.rjItemsLoad(accountid, oc1, 3, False, My.Settings.UserID, m_UserS)

            client.Close()

            dgv1.Columns("NoteID").Visible = False
            If dgv1.Columns.Contains("NoteNo") Then
                dgv1.Columns.Remove("NoteNo")
                Dim dLink As DataGridViewLinkColumn = New DataGridViewLinkColumn
                dLink.HeaderText = "Note No"
                dLink.Name = "NoteNo"
                dLink.DataPropertyName = "NoteNo"
                dLink.ActiveLinkColor = Color.White
                dLink.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
                dLink.LinkColor = Color.Blue
                dLink.TrackVisitedState = True
                dLink.VisitedLinkColor = Color.DarkRed
                dgv1.Columns.Insert(1, dLink)
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Loads production rejects for the range. A checked view-all box asks for "all_summary",
    ''' otherwise "all"; the first table of the returned set is bound.
    ''' </summary>
    Private Function getProductionRejectsDB(fromDate As DateTime, tillDate As DateTime) As String
        Try
            Dim rp As New glData
            rp.fromDate = fromDate
            rp.tillDate = tillDate

            Dim mode As String = "all"
            dgv1.DataSource = Nothing
            dgv1.Columns.Clear()

            If chkViewAll.IsChecked Then
                mode = "all_summary"
            End If

            Dim client As IOperations = ChannelFactoryOp.CreateChannel()
            dgv1.DataSource = client.rptloadPeriodProductionRejects(rp, mode, 0, "", My.Settings.UserID, m_UserS).Tables(0)
            client.Close()

            If dgv1.Columns.Contains("JobNoID") Then dgv1.Columns("JobNoID").Visible = False

            ' LineNo becomes a link only in "all" mode, so only the detail list offers line
            ' navigation.
            If mode = "all" Then
                dgv1.Columns.Remove("LineNo")
                Dim dLink As DataGridViewLinkColumn = New DataGridViewLinkColumn
                dLink.HeaderText = "LineNo"
                dLink.Name = "LineNo"
                dLink.DataPropertyName = "LineNo"
                dLink.ActiveLinkColor = Color.White
                dLink.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
                dLink.LinkColor = Color.Blue
                dLink.TrackVisitedState = True
                dLink.VisitedLinkColor = Color.DarkRed
                dgv1.Columns.Insert(1, dLink)
            End If

        Catch ex As System.Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try
        Return ""

    End Function

    ''' <summary>
    ''' Loads lot headers for the range, filtered by the item key; ItemNumber and LotNo become links
    ''' and LotID stays hidden for navigation. The caption is empty.
    ''' </summary>
    Private Function getLotNoListDB(fromDate As DateTime, tillDate As DateTime, ItemNoFilter As String) As String

        Try
            Dim cvar As New glData

            cvar.fromDate = fromDate
            cvar.tillDate = tillDate

            dgv1.DataSource = Nothing
            dgv1.Columns.Clear()

            Dim client As IOperations = ChannelFactoryOp.CreateChannel()
            dgv1.DataSource = client.LotHeaderList(cvar, ItemNoFilter, My.Settings.UserID, m_UserS)
            client.Close()

            If dgv1.Columns.Contains("ItemNumber") Then
                ' The index is read before Remove, because Remove shifts later columns left;
                ' putting the link back at that index keeps ItemNumber where the service placed
                ' it.
                Dim index As Integer = dgv1.Columns("ItemNumber").Index
                dgv1.Columns.Remove("ItemNumber")
                Dim dLink As DataGridViewLinkColumn = New DataGridViewLinkColumn
                dLink.HeaderText = "ItemNumber"
                dLink.Name = "ItemNumber"
                dLink.DataPropertyName = "ItemNumber"
                dLink.ActiveLinkColor = Color.White
                dLink.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
                dLink.LinkColor = Color.Black
                dLink.TrackVisitedState = True
                dLink.VisitedLinkColor = Color.DarkRed
                dgv1.Columns.Insert(index, dLink)
            End If


            If dgv1.Columns.Contains("LotNo") Then
                dgv1.Columns.Remove("LotNo")
                Dim dLink1 As DataGridViewLinkColumn = New DataGridViewLinkColumn
                dLink1.HeaderText = "Lot No"
                dLink1.Name = "LotNo"
                dLink1.DataPropertyName = "LotNo"
                dLink1.ActiveLinkColor = Color.White
                dLink1.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
                dLink1.LinkColor = Color.Blue
                dLink1.TrackVisitedState = True
                dLink1.VisitedLinkColor = Color.DarkRed
                ' LotNo goes in at position 1 after ItemNumber has been replaced, so if ItemNumber
                ' was at 0 or 1 the two end up side by side in that order.
                dgv1.Columns.Insert(1, dLink1)
            End If

            If dgv1.Columns.Contains("LotID") Then
                dgv1.Columns("LotID").Visible = False
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Serial counterpart of the lot list: ItemNumber keeps its position as a link, SerialNo
    ''' becomes a link at 1 and SerialID stays hidden.
    ''' </summary>
    Private Function getSerialNoListDB(fromDate As DateTime, tillDate As DateTime, ItemNoFilter As String) As String

        Try
            Dim cvar As New glData

            cvar.fromDate = fromDate
            cvar.tillDate = tillDate

            dgv1.DataSource = Nothing
            dgv1.Columns.Clear()

            Dim client As IOperations = ChannelFactoryOp.CreateChannel()
            dgv1.DataSource = client.SerialHeaderList(cvar, ItemNoFilter, My.Settings.UserID, m_UserS)
            client.Close()

            If dgv1.Columns.Contains("ItemNumber") Then
                Dim index As Integer = dgv1.Columns("ItemNumber").Index
                dgv1.Columns.Remove("ItemNumber")
                Dim dLink As DataGridViewLinkColumn = New DataGridViewLinkColumn
                dLink.HeaderText = "ItemNumber"
                dLink.Name = "ItemNumber"
                dLink.DataPropertyName = "ItemNumber"
                dLink.ActiveLinkColor = Color.White
                dLink.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
                dLink.LinkColor = Color.Black
                dLink.TrackVisitedState = True
                dLink.VisitedLinkColor = Color.DarkRed
                dgv1.Columns.Insert(index, dLink)
            End If

            If dgv1.Columns.Contains("SerialNo") Then
                dgv1.Columns.Remove("SerialNo")
                Dim dLink1 As DataGridViewLinkColumn = New DataGridViewLinkColumn
                dLink1.HeaderText = "Serial No"
                dLink1.Name = "SerialNo"
                dLink1.DataPropertyName = "SerialNo"
                dLink1.ActiveLinkColor = Color.White
                dLink1.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
                dLink1.LinkColor = Color.Blue
                dLink1.TrackVisitedState = True
                dLink1.VisitedLinkColor = Color.DarkRed
                dgv1.Columns.Insert(1, dLink1)
            End If

            If dgv1.Columns.Contains("SerialID") Then
                dgv1.Columns("SerialID").Visible = False
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Loads deleted orders for the range with no column changes and returns the record count,
    ''' which is "no rows" if the load failed after the grid was cleared.
    ''' </summary>
    Private Function getProductionDeletedOrdersDB(fromDate As DateTime, tillDate As DateTime) As String
        Try
            Dim cvar As New glData
            cvar.fromDate = fromDate
            cvar.tillDate = tillDate

            dgv1.DataSource = Nothing
            dgv1.Columns.Clear()

            Dim client As IOperations = ChannelFactoryOp.CreateChannel()
            dgv1.DataSource = client.loadDeletedOrders(cvar, My.Settings.UserID, m_UserS)
            client.Close()


        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try

        Return (Strings1.RecordsFound(dgv1.Rows.Count))

    End Function


    ''' <summary>
    ''' Loads consignment warehouse history, using the AccountID2Cache field and type 5, and returns
    ''' "Net Value: " with the sum of UnitPrice × Quantity. On an error s stays "", so the caption
    ''' is blank.
    ''' </summary>
    Private Function getConsignmentWarehouseTransactionsDB(fromDate As DateTime, tillDate As DateTime) As String

        Dim s As String = ""
        Dim UnitPr As Decimal = 0

        Try
            Dim cvar As New glData
            cvar.fromDate = fromDate
            cvar.tillDate = tillDate

            Dim client As ISales = ChannelFactoryS.CreateChannel()
            dgv1.DataSource = client.loadConsHistory(cvar, AccountID2Cache, 5, My.Settings.UserID, m_UserS)
            client.Close()

            If dgv1.Columns.Contains("WorkOrderID") Then
                dgv1.Columns("WorkOrderID").Visible = False
            End If

            ' The LineNo link goes in at position 0, making it the first column, and it reuses the
            ' name the click handler looks up.
            dgv1.Columns.Remove("LineNo")
            Dim dLink As DataGridViewLinkColumn = New DataGridViewLinkColumn
            dLink.DataPropertyName = "LineNo"
            dLink.Name = "LineNo"
            dLink.ToolTipText = "Line no"
            dLink.ReadOnly = True
            dLink.HeaderText = "Line No"
            dLink.ActiveLinkColor = Color.White
            dLink.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
            dLink.LinkColor = Color.Blue
            dLink.TrackVisitedState = True
            dLink.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dLink.VisitedLinkColor = Color.DarkRed
            dgv1.Columns.Insert(0, dLink)

            For i = 0 To dgv1.Rows.Count - 1
                UnitPr += dgv1.Rows(i).Cells("UnitPrice").Value * dgv1.Rows(i).Cells("Quantity").Value
            Next
            s = "Net Value: " + currSymbol + UnitPr.ToString("N2")
            Me.Cursor = System.Windows.Input.Cursors.Arrow
        Catch ex As System.Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try

        Return s
    End Function

    ''' <summary>
    ''' Loads bad debts for the range, sums the BadDebt column into "Bad Debts Total Value: " using
    ''' the settings currency symbol (not the account's), and makes JournalNo and InvoiceNo links.
    ''' </summary>
    Private Function getBadDebtsDB(fromDate As DateTime, tillDate As DateTime) As String
        Dim s As String = ""
        Dim UnitPr As Decimal = 0
        Dim dt As DataTable
        Try
            Dim cvar As New glData
            cvar.fromDate = fromDate
            cvar.tillDate = tillDate
            dt = New DataTable

            Dim client As IAccounts = ChannelFactoryA.CreateChannel()
            dt = client.rptBD(cvar, My.Settings.UserID, m_UserS).Tables(0)
            client.Close()
            dgv1.DataSource = dt
            ' InvoiceID is hidden both on the table and in the grid; invoice links read it from
            ' the hidden grid cell.
            dt.Columns("InvoiceID").ColumnMapping = MappingType.Hidden
            dgv1.Columns("InvoiceID").Visible = False


            For i = 0 To dgv1.Rows.Count - 1
                UnitPr += dgv1.Rows(i).Cells("BadDebt").Value
            Next

            s = "Bad Debts Total Value: " + My.Settings.CurrencySymbol + UnitPr.ToString("N2")


            dgv1.Columns.Remove("JournalNo")
            Dim dLink As DataGridViewLinkColumn = New DataGridViewLinkColumn
            dLink.HeaderText = "Journal No"
            dLink.Name = "JournalNo"
            dLink.DataPropertyName = "JournalNo"
            dLink.ActiveLinkColor = Color.White
            dLink.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dLink.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
            dLink.LinkColor = Color.Blue
            dLink.TrackVisitedState = True
            dLink.VisitedLinkColor = Color.DarkRed
            ' Positions count after earlier changes: JournalNo goes in at 1, and InvoiceNo then
            ' goes in at 3 among the rearranged columns.
            dgv1.Columns.Insert(1, dLink)

            dgv1.Columns.Remove("InvoiceNo")
            dLink = New DataGridViewLinkColumn
            dLink.HeaderText = "Invoice No"
            dLink.Name = "InvoiceNo"
            dLink.DataPropertyName = "InvoiceNo"
            dLink.ActiveLinkColor = Color.White
            dLink.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
            dLink.LinkColor = Color.Blue
            dLink.TrackVisitedState = True
            dLink.VisitedLinkColor = Color.DarkRed
            dgv1.Columns.Insert(3, dLink)


        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try

        Return s
    End Function


    ''' <summary>
    ''' Loads sales order lines received in the range for the account, turns LineNo into a
    ''' first-column link and returns the record count, or "" after an error.
    ''' </summary>
    Private Function newSalesOrderLinesDB(AccountID As Integer, fromDate As DateTime, tillDate As DateTime) As String

        Try
            Dim cvar As New glData
            cvar.fromDate = fromDate
            cvar.tillDate = tillDate

            Dim client As ISales = ChannelFactoryS.CreateChannel()
            dgv1.DataSource = client.rptPeriodSalesOrdersReceived(cvar, (AccountID), "all", "", My.Settings.UserID, m_UserS)
            client.Close()

            If dgv1.Columns.Contains("WorkOrderID") Then
                dgv1.Columns("WorkOrderID").Visible = False
            End If

            dgv1.Columns.Remove("LineNo")
            Dim dLink As DataGridViewLinkColumn = New DataGridViewLinkColumn
            dLink.DataPropertyName = "LineNo"
            dLink.Name = "LineNo"
            dLink.ToolTipText = "Line no"
            dLink.ReadOnly = True
            dLink.HeaderText = "Line No"
            dLink.ActiveLinkColor = Color.White
            dLink.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
            dLink.LinkColor = Color.Blue
            dLink.TrackVisitedState = True
            dLink.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dLink.VisitedLinkColor = Color.DarkRed
            dgv1.Columns.Insert(0, dLink)

            Return Strings1.RecordsFound(dgv1.Rows.Count)

        Catch ex As System.Exception

            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)

        End Try

        Return ""
    End Function


    ''' <summary>
    ''' Grid layout for the documents log: AutoGenerateColumns is off and five fixed columns are
    ''' added, so only these fields show whatever the source holds. FillWeights 75/200/75/200/75 add
    ''' up to 625, so Document Name and File Path each get 200/625, 32% of the width.
    ''' </summary>
    Private Sub setGridStyleDocuments()

        With dgv1

            .Columns.Clear()
            ' EditOnEnter is set together with ReadOnly, so the grid still accepts no edits.
            .EditMode = DataGridViewEditMode.EditOnEnter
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

            .AutoGenerateColumns = False
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .ReadOnly = True


            .RowHeadersDefaultCellStyle.ForeColor = Color.Black
            .RowHeadersDefaultCellStyle.BackColor = Color.Silver
            .RowHeadersDefaultCellStyle.SelectionBackColor = Color.LightBlue

            .ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
            .ColumnHeadersDefaultCellStyle.BackColor = Color.Silver

            Dim dc As New DataGridViewTextBoxColumn
            dc.DataPropertyName = "Date"
            dc.Name = "Date"
            dc.HeaderText = "Date"
            dc.FillWeight = 75
            ' "d" is the short date pattern of the current culture, so no time of day shows.
            dc.DefaultCellStyle.Format = "d"


            dc.ReadOnly = True
            .Columns.Add(dc)

            Dim dLink As New DataGridViewLinkColumn
            dLink.HeaderText = "Document Name"
            dLink.Name = "DocumentName"
            dLink.DataPropertyName = "DocumentName"
            dLink.ActiveLinkColor = Color.White
            dLink.FillWeight = 200
            dLink.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
            dLink.LinkColor = Color.Blue
            dLink.TrackVisitedState = True
            dLink.VisitedLinkColor = Color.DarkRed
            .Columns.Add(dLink)

            Dim dc2 As New DataGridViewTextBoxColumn
            dc2.DataPropertyName = "Computer"
            dc2.Name = "Computer"
            dc2.HeaderText = "Computer"
            dc2.FillWeight = 75
            .Columns.Add(dc2)

            Dim dc3 As New DataGridViewTextBoxColumn
            dc3.DataPropertyName = "FilePath"
            dc3.Name = "FilePath"
            dc3.FillWeight = 200
            dc3.HeaderText = "File Path"
            .Columns.Add(dc3)

            Dim dc4 As New DataGridViewTextBoxColumn
            dc4.DataPropertyName = "UserName"
            dc4.Name = "UserName"
            dc4.FillWeight = 75
            dc4.HeaderText = "UserName"
            .Columns.Add(dc4)

        End With

    End Sub

    ''' <summary>
    ''' Loads the documents log: sets the grid layout and title, and uses m_key to pick the label,
    ''' the ledger side and whether the account button shows. Modes 1 and 99 hide the filter and
    ''' clear its line. The filter line is returned as the caption.
    ''' </summary>
    Private Function getdocumentsDB(fromDate As DateTime, tillDate As DateTime) As String


        Try
            setGridStyleDocuments()
            WindowTitle = "Documents Log "
            Me.Title = "Documents Log "
            ' The account button is shown by default; only modes 1 and 99 hide it again, and an
            ' unlisted m_key keeps the button and the existing labels.
            btnAccountFilterSelect.Visibility = Windows.Visibility.Visible
            If m_key = 1 Then
                btnAccountFilterSelect.Visibility = Windows.Visibility.Hidden
                txtFilter2.Text = ""
                txtMainFilter.Text = "Inventory Distribution"
            ElseIf m_key = 2 Then
                m_isCustomer = False
                txtMainFilter.Text = "Purchase Ledger"
                SetModeforAccounts(AccountID2Cache, AccountNameCache)
            ElseIf m_key = 22 Then
                m_isCustomer = False
                txtMainFilter.Text = "Purchasing"
                SetModeforAccounts(AccountID2Cache, AccountNameCache)
            ElseIf m_key = 3 Then
                m_isCustomer = True
                txtMainFilter.Text = "Sales Ledger"
                SetModeforAccounts(AccountID2Cache, AccountNameCache)
            ElseIf m_key = 32 Then
                m_isCustomer = True
                txtMainFilter.Text = "Sales Quotations"
                SetModeforAccounts(AccountID2Cache, AccountNameCache)
            ElseIf m_key = 33 Then
                m_isCustomer = True
                txtMainFilter.Text = "Sales"
                SetModeforAccounts(AccountID2Cache, AccountNameCache)
            ElseIf m_key = 35 Then
                m_isCustomer = True
                txtMainFilter.Text = "Shipping"
                SetModeforAccounts(AccountID2Cache, AccountNameCache)
            ElseIf m_key = 37 Then
                m_isCustomer = True
                txtMainFilter.Text = CLabels.SalesConsignment
                SetModeforAccounts(AccountID2Cache, AccountNameCache)
            ElseIf m_key = 99 Then
                btnAccountFilterSelect.Visibility = Windows.Visibility.Hidden
                m_isCustomer = True
                txtFilter2.Text = ""
                txtMainFilter.Text = "All Documents"
            End If

            Dim rp As New gartara.serviceDataContracts.glData
            rp.fromDate = fromDate
            rp.tillDate = tillDate

            ' The log query gets the range, 0, the mode and the account filter; its result is
            ' bound straight to the fixed columns.
            dgv1.DataSource = Functions1.DocumentsSentLog(rp, 0, m_key, AccountID2Cache)


        Catch ex As System.Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, txtMainFilter.Text), ex, False)
        End Try

        Return txtFilter2.Text
    End Function

    ''' <summary>
    ''' Opens the selected log entry's file. The stored folder is checked first, then FilePath + "\"
    ''' + DocumentName goes to Process.Start, for example folder C:\Docs and name inv.pdf give
    ''' C:\Docs\inv.pdf.
    ''' </summary>
    Private Sub OpenDocument()

        If dgv1.SelectedRows.Count = 0 Then Exit Sub

        ' Only the folder's existence is checked; a missing file inside an existing folder fails
        ' in Process.Start and is logged.
        If My.Computer.FileSystem.DirectoryExists(dgv1.SelectedRows(0).Cells("FilePath").Value) = False Then
            System.Windows.Forms.MessageBox.Show("File path invalid", "File Open", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim Location As String

        Try

            Dim p As New System.Diagnostics.Process
            Dim startInfo As New System.Diagnostics.ProcessStartInfo(dgv1.SelectedRows(0).Cells("FilePath").Value + "\" + (dgv1.SelectedRows(0).Cells("DocumentName").Value))
            p.StartInfo = startInfo
            p.Start()
        Catch ex As Exception
            Location = Title + ",  Error - unable to open file "
            ErrorLog.WriteMsg(Location, ex, False)
        End Try

    End Sub

#End Region

#Region "shipmentsPurchasingPeriod"

    ''' <summary>
    ''' Loads sales shipments in the range for the account and returns "Net: " with the discounted
    ''' total. Discount arrives as a fraction and is shown multiplied by 100 as "Disc %".
    ''' </summary>
    Private Function OrderLinesShippedDB(AccountID As Integer, fromDate As DateTime, tillDate As DateTime) As String

        Dim unitPrices As Decimal = 0
        Try
            Dim cvar As New glData
            cvar.fromDate = fromDate
            cvar.tillDate = tillDate

            Dim client As ISales = ChannelFactoryS.CreateChannel()
            ' m_strkey is the item filter (OptionalItemNo): an item number, or empty for all items.
            Dim dt As DataTable = client.rptSalesShipmentsPeriod(cvar, 0, AccountID, m_strkey, 0, My.Settings.UserID, m_UserS).Tables(0)
            client.Close()
            dgv1.DataSource = dt
            ' Key columns are hidden on the table for exports and in the grid for display; links
            ' read InvoiceID and WorkOrderID from the hidden cells.
            dt.Columns("InvoiceID").ColumnMapping = MappingType.Hidden
            dt.Columns("WorkOrderID").ColumnMapping = MappingType.Hidden
            dgv1.Columns("InvoiceID").Visible = False
            dgv1.Columns("WorkOrderID").Visible = False

            dgv1.Columns("Discount").DefaultCellStyle.Format = "N2"
            dgv1.Columns("Discount").HeaderText = "Disc %"


            If dgv1.Columns.Contains("uomMultiple") Then
                dgv1.Columns("uomMultiple").Visible = False
            End If

            For i = 0 To dgv1.Rows.Count - 1
                ' Each row adds UnitPrice × Quantity × (1 − Discount), read before the next line
                ' scales Discount. Example: 20 × 5 × (1 − 0.1) = 90, and the cell then shows
                ' 10.00.
                unitPrices += dgv1.Rows(i).Cells("UnitPrice").Value * dgv1.Rows(i).Cells("Quantity").Value * (1 - dgv1.Rows(i).Cells("Discount").Value)
                ' The scaled value is written into the bound table, so copies, exports and
                ' printouts show the percentage too; a reload binds a new table, so it is never
                ' scaled twice.
                dgv1.Rows(i).Cells("Discount").Value = 100 * dgv1.Rows(i).Cells("Discount").Value
            Next

            dgv1.Columns("ConversionRate").Visible = False
            dgv1.Columns("ContractNo").Visible = False

            dgv1.Columns.Remove("InvoiceNo")
            Dim dLink As DataGridViewLinkColumn = New DataGridViewLinkColumn
            dLink.DataPropertyName = "InvoiceNo"
            dLink.Name = "InvoiceNo"
            dLink.HeaderText = "InvoiceNo"
            dLink.ActiveLinkColor = Color.White
            dLink.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
            dLink.LinkColor = Color.Blue
            dLink.TrackVisitedState = True
            dLink.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dLink.VisitedLinkColor = Color.DarkRed

            ' LineNo is rebuilt as the first column, and the InvoiceNo link made above is only
            ' appended after it, so it ends up last.
            dgv1.Columns.Remove("LineNo")
            Dim dLinkLine As DataGridViewLinkColumn = New DataGridViewLinkColumn
            dLinkLine.DataPropertyName = "LineNo"
            dLinkLine.Name = "LineNo"
            dLinkLine.ToolTipText = "Line no"
            dLinkLine.ReadOnly = True
            dLinkLine.HeaderText = "Line No"
            dLinkLine.ActiveLinkColor = Color.White
            dLinkLine.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
            dLinkLine.LinkColor = Color.Blue
            dLinkLine.TrackVisitedState = True
            dLinkLine.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dLinkLine.VisitedLinkColor = Color.DarkRed
            dgv1.Columns.Insert(0, dLinkLine)

            dgv1.Columns.Add(dLink)
            ' The total is returned from inside the Try; after an error the function returns "".
            Return "Net: " + currSymbol + unitPrices.ToString("N2")

        Catch ex As System.Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try

        Return ""

    End Function
#End Region

#Region "InvoicePaymentsAllTypesDB"

    ''' <summary>
    ''' Loads invoice payments in the range for the ledger in m_strkey and returns "Total Payments:
    ''' " with the sum of Paid, in the settings currency. Fill weights widen PaymentAccount, and
    ''' InvoiceNo and Jr become links at 1 and 4.
    ''' </summary>
    Private Function getInvoicePaymentsAllTypesDB(fromDate As DateTime, tillDate As DateTime) As String

        Dim UnitPr As Decimal = 0
        Try
            Dim cvar As New glData
            cvar.fromDate = fromDate
            cvar.tillDate = tillDate
            Dim s As String = ""

            Dim client As IAccountsJ = ChannelFactoryAJ.CreateChannel()
            ' The -1, -1 arguments are passed as they stand; the first table of the returned set
            ' is bound.
            dgv1.DataSource = client.sjloadInvoicesPayments(-1, -1, cvar, m_strkey, My.Settings.UserID, m_UserS).Tables(0)
            client.Close()
            For i = 0 To dgv1.Rows.Count - 1
                UnitPr += dgv1.Rows(i).Cells("Paid").Value
            Next

            dgv1.Columns("Date").FillWeight = 75
            dgv1.Columns("Jr").FillWeight = 75
            dgv1.Columns("Type").FillWeight = 75
            dgv1.Columns("AccountNo").FillWeight = 75
            dgv1.Columns("PaymentAccount").FillWeight = 150
            dgv1.Columns("InvoiceID").Visible = False

            dgv1.Columns.Remove("InvoiceNo")
            Dim dLink As DataGridViewLinkColumn = New DataGridViewLinkColumn
            dLink.DataPropertyName = "InvoiceNo"
            dLink.Name = "InvoiceNo"
            dLink.HeaderText = "InvoiceNo"
            dLink.ActiveLinkColor = Color.White
            dLink.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
            dLink.LinkColor = Color.Blue
            dLink.TrackVisitedState = True
            dLink.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dLink.VisitedLinkColor = Color.DarkRed
            dgv1.Columns.Insert(1, dLink)

            dgv1.Columns.Remove("Jr")
            dLink = New DataGridViewLinkColumn
            dLink.DataPropertyName = "Jr"
            dLink.Name = "Jr"
            dLink.HeaderText = "Jr"
            dLink.ActiveLinkColor = Color.White
            dLink.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
            dLink.LinkColor = Color.Blue
            dLink.TrackVisitedState = True
            dLink.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dLink.VisitedLinkColor = Color.DarkRed
            dgv1.Columns.Insert(4, dLink)

        Catch ex As Exception
            Dim Location As String = Title + " , Error - Unable to load report"
            ErrorLog.WriteMsg(Location, ex, False)
        End Try

        ' The total is returned even after an error, holding whatever was summed before it.
        Return "Total Payments: " + My.Settings.CurrencySymbol + UnitPr.ToString("N2")

    End Function

#End Region

#Region "Inventory"

    ''' <summary>
    ''' Loads the inventory date-created list for the range. ItemNumber becomes a link at its
    ''' original position, and the click handler opens the item from any cell. The caption is empty.
    ''' </summary>
    Private Function getIInventoryRecordDateCreatedDB(fromDate As DateTime, tillDate As DateTime) As String
        Try
            Dim cvar As New glData


            cvar.fromDate = fromDate
            cvar.tillDate = tillDate
            Dim s As String = ""

            Dim client As IOperations = ChannelFactoryOp.CreateChannel()
            dgv1.DataSource = client.rptInventoryLists(ReportEnums.InventoryLists.InventoryLogDateCreated, cvar, My.Settings.UserID, m_UserS)
            client.Close()

            If dgv1.Columns.Contains("ItemNumber") Then
                Dim index As Integer = dgv1.Columns("ItemNumber").Index
                dgv1.Columns.Remove("ItemNumber")
                Dim dLink As DataGridViewLinkColumn = New DataGridViewLinkColumn
                dLink.HeaderText = "ItemNumber"
                dLink.Name = "ItemNumber"
                dLink.DataPropertyName = "ItemNumber"
                dLink.ActiveLinkColor = Color.White
                dLink.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
                dLink.LinkColor = Color.Black
                dLink.TrackVisitedState = True
                dLink.VisitedLinkColor = Color.DarkRed
                dgv1.Columns.Insert(index, dLink)
            End If

        Catch ex As Exception
            Dim Location As String = Title + " , Error - Unable to load report"
            ErrorLog.WriteMsg(Location, ex, False)
        End Try

        Return ""
    End Function


#End Region

#Region "shutdown"
    ''' <summary>
    ''' Unloading also happens when a link leaves for a detail page, so the month choice is saved on
    ''' every departure.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        savekeys()
    End Sub

    ''' <summary>
    ''' Saves the month checkbox under the same per-kind subkey Page_Loaded reads. If the subkey is
    ''' missing, it and its parent under Software are created (CreateSubKey also opens existing
    ''' ones). Errors are swallowed so that unloading goes on.
    ''' </summary>
    Private Sub savekeys()
        Try
            Dim rk1 As Microsoft.Win32.RegistryKey
            rk1 = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Me.Name + "_" + CInt(m_rpt).ToString, True)

            If Not rk1 Is Nothing Then
                ' ToString on the nullable check state gives "True" or "False" for a set box, the
                ' text Convert.ToBoolean reads back on load.
                rk1.SetValue("month", chkMonthInterval.IsChecked.ToString)
                rk1.Close()
            Else
                Dim regKey As Microsoft.Win32.RegistryKey
                Dim skey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                regKey = skey.CreateSubKey("Beltevex")
                rk1 = regKey.CreateSubKey(Me.Name + "_" + CInt(m_rpt).ToString)
                rk1.SetValue("month", chkMonthInterval.IsChecked.ToString)
                rk1.Close()
                regKey.Close()
                skey.Close()
            End If

        Catch ex As Exception

        End Try
    End Sub
#End Region

End Class
