' Shows a trend chart for one reporting category, which is chosen when the page is constructed. A
' combo box picks the report within that category, and a date picker with a weekly/six-month
' checkbox sets the period. Page_Loaded fills the combo box through setHeader, restores the last
' report and period mode from the current user's registry, then calls loadPage. loadPage passes
' the date range to settings.DateInterval and dispatches to the loader for the category. Each
' loader fetches a DataTable from a WCF service into dtChartData and binds column and line series
' to its default view, so the copy, print and Excel buttons act on whatever table was loaded last.
' The lf flag blocks reloads while controls are changed in code, saveKeys writes the choices back
' on unload, and Option Compare Text makes string comparisons in this file, such as the journal
' codes, case-insensitive.
Option Compare Text
Imports gartara
Imports pelrirex
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Data
Imports mireto
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls.DataVisualization.Charting
Imports gartara.serviceDataContracts
Imports Neodynamic.WinControls.BarcodeProfessional
Imports gartara.ReportEnums
Imports Microsoft.Practices.EnterpriseLibrary.Caching
Imports System.Data.SqlClient
Imports System.Windows.Data

Partial Public Class TrendChartPage
''' <summary>
''' Rows behind the chart currently shown. Each loader replaces this with the table the service
''' returns and binds its series to the table's DefaultView. The clipboard, print and Excel handlers
''' read it as it stands, so they always reflect the last successful load.
''' </summary>
Dim dtChartData As New DataTable
''' <summary>
''' Reload gate. At 0, changes to the combo box or date picker are treated as made by code and do
''' not trigger loadPage; at 1 they reload the chart. Page_Loaded and chk6Months_Click drop it to 0
''' while they set controls, then raise it to 1 just before their single explicit loadPage. loadPage
''' and loadChartData both do nothing while it is 0.
''' </summary>
Private lf As Integer = 0
''' <summary>
''' Period bounds handed to settings.DateInterval on every load. The six-month subtitles read them
''' afterwards to print the month range. Choosing another report or switching the period mode resets
''' both to Now before reloading; changing only the date does not.
''' </summary>
Private fromDate As Date = Now
Private tillDate As Date = Now
Private m_AccountID As Integer
Private m_AccountName As String
''' <summary>
''' Category fixed at construction. It decides which reports setHeader offers, which loader loadPage
''' calls, and which registry subkey holds this page's saved choices, so each category remembers its
''' own settings separately.
''' </summary>
Private m_rptType1 As ChartMainCategories

''' <summary>
''' InitializeComponent has to run first so the named controls and page resources exist. The
''' category is only stored here; the combo box is filled later, in Page_Loaded, through setHeader.
''' </summary>
Public Sub New(ByVal fil As ChartMainCategories)
    InitializeComponent()
    m_rptType1 = fil
End Sub

#Region " Page Load"

    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' Keeps the programmatic selection changes below from reloading the chart, because the
            ' SelectionChanged and SelectedDateChanged handlers return at once while lf is 0.
            lf = 0
            ' Must run before the saved index is applied, since that index refers to a position in
            ' the list setHeader builds for this category.
            setHeader()
            ' The enum's integer value becomes the registry subkey suffix: a category whose value
            ' is 3 reads from the subkey named after the page followed by _3.
            Dim s As Int32 = m_rptType1
            Dim rk As Microsoft.Win32.RegistryKey
            ' Opened writable. OpenSubKey returns Nothing when the subkey does not exist yet, as
            ' on first use, so the checkbox and combo box keep their initial state.
            rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & "_" & s.ToString, True)
            If rk IsNot Nothing Then
                ' saveKeys wrote these as strings such as "True" and "2", and Convert turns them
                ' back into a Boolean and an index. A missing value falls back to 0, which
                ' converts to False and to the first report.
                Me.chk6Months.IsChecked = Convert.ToBoolean(rk.GetValue("month", 0))
                Me.cmbMainFilter.SelectedIndex = (Convert.ToInt32(rk.GetValue("mainfilter", 0)))
                rk.Close()
            End If
            ' Runs after the checkbox is restored so the checkbox caption and the date display
            ' format match the saved period mode.
            setDateFormat()

            ' An empty selection is saved as -1; this puts the combo box back on the first report
            ' so the loaders always have an item to read.
            If cmbMainFilter.SelectedIndex < 0 Then cmbMainFilter.SelectedIndex = 0
            fromDate = Now
            tillDate = Now
            Me.DatePickerTransaction.SelectedDate = Now
            statBarSettings()
            ' User-driven reloads are enabled only now, and loadPage draws the first chart exactly
            ' once with the restored settings.
            lf = 1
            loadPage()

        Catch ex As Exception
            ' Any failure during setup is logged without rethrowing, so the page stays open with
            ' whatever state it had reached.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the current chart data on the clipboard as text built by Strings2.TableToString.
    ''' Passing True to SetDataObject keeps the data on the clipboard after the application exits.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Clipboard.SetDataObject(Strings2.TableToString(dtChartData, True), True)
    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        stdprint()
    End Sub

    ''' <summary>
    ''' Gives PrintGrids its own copy of the table, so a later reload, which clears and replaces
    ''' dtChartData, cannot touch the rows being printed. The chart title and subtitle become the
    ''' printed headings.
    ''' </summary>
    Private Sub stdprint()
        Dim pg As New PrintGrids
        pg.SourceTable = dtChartData.Copy
        pg.PrintDatatable(Title, txtChart1Title.Text, txtChartSubTitle.Text, "", False, False)
    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        stdexcel()
    End Sub

    ''' <summary>
    ''' Unlike stdprint, passes the live table to ExcelPrintData rather than a copy.
    ''' </summary>
    Private Sub stdexcel()
        Dim ep As New ExcelPrintData
        ep.CopyToExcel(dtChartData, "")
    End Sub

    ''' <summary>
    ''' Builds the report list for the page's category and sets the window title. Most categories
    ''' fill the combo box with plain strings, and the position of each string is the SelectedIndex
    ''' the loaders branch on. The order of the Add calls is therefore part of the contract with
    ''' loadChartDataSales, loadChartDataAccounts and the other loaders. OpsCharts instead binds a
    ''' table of reject codes.
    ''' </summary>
    Private Sub setHeader()
        ' ItemsSource is cleared first because WPF does not allow the Items collection to be
        ' modified while ItemsSource is set, and OpsCharts may have bound a view on an earlier
        ' call.
        Me.cmbMainFilter.ItemsSource = Nothing
        Me.cmbMainFilter.Items.Clear()

        If m_rptType1 = ChartMainCategories.SalesCharts Then
            ' Title is used in the error log messages and as the print heading, and WindowTitle is
            ' passed to the manual window, so both are set together.
            WindowTitle = "Trends in Sales "
            Title = WindowTitle

            ' Positions 0 to 6 map to the branches of loadChartDataSales. Positions 0 and 1 use
            ' the same service report and differ only in the columns charted; positions 4 and 5
            ' are paired the same way.
            cmbMainFilter.Items.Add("Sales Order Entry by Value")
            cmbMainFilter.Items.Add("Sales Order Entry by Quantity")
            cmbMainFilter.Items.Add("Shipments Turn Around")
            cmbMainFilter.Items.Add("Shipments Unit Prices")

            cmbMainFilter.Items.Add("Shipments by Value")
            cmbMainFilter.Items.Add("Shipments by Quantity")
            cmbMainFilter.Items.Add("Shipments Gross Profit")
        ElseIf m_rptType1 = ChartMainCategories.QuotationCharts Then
            WindowTitle = "Trends in Quotations "
            Title = WindowTitle

            ' Positions 0 to 2 map to the branches of loadChartDataQuotations.
            cmbMainFilter.Items.Add("Sales Quotations")
            cmbMainFilter.Items.Add("Prospective Customer Quotations Converted")
            cmbMainFilter.Items.Add("Current Customer Quotations Converted")
        ElseIf m_rptType1 = ChartMainCategories.AccountsCharts Then
            WindowTitle = "Trends in Accounts"
            Title = WindowTitle

            ' Positions 0 to 10 match the branches of loadChartDataAccounts: 0 to 3 are single
            ' journals, 4 to 6 journal pairs, 7 to 9 ageing reports, and 10 bad debts.
            cmbMainFilter.Items.Add("Invoiced Sales")
            cmbMainFilter.Items.Add("Invoiced Purchasing")
            cmbMainFilter.Items.Add("Credit Notes")
            cmbMainFilter.Items.Add("Debit Notes")
            cmbMainFilter.Items.Add("Invoiced Sales and Purchasing")
            cmbMainFilter.Items.Add("Invoiced Sales and Credit Notes")
            cmbMainFilter.Items.Add("Invoiced Purchasing and Debit Notes")
            cmbMainFilter.Items.Add("Sales Invoices Ageing")
            cmbMainFilter.Items.Add("Purchase Invoices Ageing")
            cmbMainFilter.Items.Add("Sales and Purchase Invoices Ageing")
            cmbMainFilter.Items.Add("Bad Debts")
        ElseIf m_rptType1 = ChartMainCategories.salesageing Then
            WindowTitle = "Trends in Accounts"
            Title = WindowTitle

            ' A single item. loadPage sends this category straight to loadChartDataAgeing with
            ' sj_age, without going through loadChartDataAccounts.
            cmbMainFilter.Items.Add("Sales Invoices Ageing")
        ElseIf m_rptType1 = ChartMainCategories.purchaseageing Then
            WindowTitle = "Trends in Accounts"
            Title = WindowTitle
            cmbMainFilter.Items.Add("Purchase Invoices Ageing")
        ElseIf m_rptType1 = ChartMainCategories.ProductionCharts Then
            WindowTitle = "Trends in Production and Purchasing"
            Title = WindowTitle

            ' Positions 0 to 8 match the branches of loadChartDataMAS. There, positions 0 to 2
            ' choose the report names purchasing_value, production_value and stock_value, and the
            ' later positions name their reports directly.
            cmbMainFilter.Items.Add("Purchasing by Value")
            cmbMainFilter.Items.Add("Production by Value")
            cmbMainFilter.Items.Add("Shipments from Stock by Value")
            cmbMainFilter.Items.Add("Production and Purchasing by Quantity")
            cmbMainFilter.Items.Add("Production and Purchasing by Value")
            cmbMainFilter.Items.Add("Back Orders Reserved from Stock")
            cmbMainFilter.Items.Add("Stock Orders Turn Around")
            cmbMainFilter.Items.Add("Stock Value (Average Inventory Value)")
            cmbMainFilter.Items.Add("Stock Levels")

        ElseIf m_rptType1 = ChartMainCategories.OpsCharts Then
            WindowTitle = "Trends in Production"
            Title = WindowTitle

            ' Works on a copy of Functions1.ProductionRejectsCode, so the rows added here do not
            ' change the source table. A row with CodeID 0 is inserted at the top for all reject
            ' codes, and a row with CodeID -1 is appended at the end for non-conforming
            ' production. loadChartDataProduction passes the selected CodeID to the service and
            ' adds a Completed series when it is -1.
            Dim dtRejects As New DataTable
            Dim newrow As DataRow
            dtRejects = Functions1.ProductionRejectsCode.Copy
            newrow = dtRejects.NewRow()
            newrow.Item("CodeID") = 0
            newrow.Item("Code") = "  -  "
            newrow.Item("CodeDescription") = "All Reject Codes"
            dtRejects.Rows.InsertAt(newrow, 0)
            Dim newrow2 As DataRow
            newrow2 = dtRejects.NewRow()
            newrow2.Item("CodeID") = -1
            newrow2.Item("Code") = "  "
            newrow2.Item("CodeDescription") = "Production Non-Conforming"
            dtRejects.Rows.Add(newrow2)
            ' Commits the two added rows so the table holds no pending changes before it is bound.
            dtRejects.AcceptChanges()
            ' SelectedValuePath makes SelectedValue return the row's CodeID. The item template
            ' from the page resources renders each bound row, and the container style is cleared
            ' before the new source is bound.
            Me.cmbMainFilter.SelectedValuePath = "CodeID"
            Me.cmbMainFilter.ItemsSource = Nothing
            Me.cmbMainFilter.ItemContainerStyle = Nothing
            Me.cmbMainFilter.ItemTemplate = Me.Resources("cmbRejectCodes1")
            Me.cmbMainFilter.ItemsSource = dtRejects.DefaultView
            ' This runs while lf is 0 during Page_Loaded, so it does not start a load; Page_Loaded
            ' may then replace it with the saved index.
            Me.cmbMainFilter.SelectedIndex = 0
        ElseIf m_rptType1 = ChartMainCategories.AccountsBank Then
            WindowTitle = "Bank and Credit Card Transactions"
            Title = WindowTitle

            ' Even positions 0, 2 and 4 are money coming in, odd positions 1, 3 and 5 are money
            ' going out, and position 6 covers both. loadChartDataBank relies on this order to
            ' choose the PaidIn and PaidOut series, and sends the position plus one as the
            ' transaction type.
            cmbMainFilter.Items.Add("Payments from Customers")
            cmbMainFilter.Items.Add("Payments to Suppliers")
            cmbMainFilter.Items.Add("Other Income and Deposits")
            cmbMainFilter.Items.Add("Other Expenses")

            cmbMainFilter.Items.Add("*All Payments In*")
            cmbMainFilter.Items.Add("*All Payments Out*")
            cmbMainFilter.Items.Add("*All Bank and Credit Card Transactions*")
        End If
    End Sub

    Private Sub statBarSettings()
    End Sub

    ''' <summary>
    ''' Returns to the previous page in the navigation journal. When there is no previous page, it
    ''' looks up this page's NavigationService and navigates to a new DashboardPage instead.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim ns As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
            Dim np As New DashboardPage
            ns.Navigate(np)
        End If
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
        ' Marks the click as handled so the routed event stops bubbling once the manual has been
        ' opened.
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Opens the manual at its home page in a separate window titled with this page's WindowTitle.
    ''' Show is non-modal, so the page stays usable while the manual is open.
    ''' </summary>
    Private Sub getHelpFile()
        Dim w As New ManualWindow(UserManual.HomePage, WindowTitle)
        w.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        w.Show()
    End Sub

#End Region

#Region " Set Dateformat "

    ''' <summary>
    ''' Switches the checkbox caption and the date format between the two period modes. Unchecked
    ''' means weekly and uses the user's display date format; checked means six months and uses a
    ''' month-and-year pattern. The format is written into the first method parameter of the
    ''' strFormat2 ObjectDataProvider, and Refresh makes the provider run its method again so
    ''' bindings that use it pick up the new format.
    ''' </summary>
    Private Sub setDateFormat()
        Dim od As ObjectDataProvider = Me.Resources("strFormat2")
        If Me.chk6Months.IsChecked = False Then
            Me.chk6Months.Content = "Week Ending"
            Me.chk6Months.ToolTip = "week ending"
            od.MethodParameters(0) = settings.getDisplayDateformat()
        Else
            Me.chk6Months.Content = "6 Months"
            Me.chk6Months.ToolTip = "6 months ending"
            od.MethodParameters(0) = "MMMM  yyyy"
        End If
        od.Refresh()
    End Sub

    ''' <summary>
    ''' Resets fromDate and tillDate to Now before loading the newly chosen report; changes made in
    ''' code while lf is 0 are ignored. The date picker handler below does not reset these bounds.
    ''' </summary>
    Private Sub cmbMainFilter_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        fromDate = Now
        tillDate = Now
        loadPage()
        e.Handled = True
    End Sub


    ''' <summary>
    ''' Fires both for dates the user picks and for the previous/next buttons, which assign
    ''' SelectedDate directly. Ignored while lf is 0.
    ''' </summary>
    Private Sub DatePickerTransaction_SelectedDateChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        loadPage()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Reloads once after a switch between weekly and six-month mode. With lf at 0, the format is
    ''' changed and the picker's date is cleared and then set back. Assigning Nothing and then the
    ''' original value makes the picker show the date again in the new format, which reassigning the
    ''' same date alone would not. The SelectedDateChanged events this raises are ignored, and the
    ''' chart is loaded once at the end.
    ''' </summary>
    Private Sub chk6Months_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        lf = 0
        fromDate = Now
        tillDate = Now
        setDateFormat()
        ' The date is captured before it is cleared. Converting the nullable SelectedDate to Date
        ' needs the picker to hold a value; Page_Loaded sets it to Now at start.
        Dim d1 As Date = DatePickerTransaction.SelectedDate
        Dim d2 As Nullable(Of Date)
        DatePickerTransaction.SelectedDate = d2
        DatePickerTransaction.SelectedDate = d1
        lf = 1
        loadPage()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Steps back one day in weekly mode or one month in six-month mode. The assignment raises
    ''' SelectedDateChanged, and that handler does the reload. AddMonths keeps the day of the month
    ''' where it can and otherwise clamps to the last day, so stepping back from the 31st of a month
    ''' lands on the last day of a shorter previous month.
    ''' </summary>
    Private Sub btnPreviousDay_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.chk6Months.IsChecked = False Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(-1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(-1)
        End If
    End Sub

    ''' <summary>
    ''' Mirror of btnPreviousDay_Click, stepping forward one day or one month, with the same
    ''' clamping of month ends.
    ''' </summary>
    Private Sub btnNextDay_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.chk6Months.IsChecked = False Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(1)
        End If
    End Sub

#End Region

#Region " Load Page"

    ''' <summary>
    ''' Central reload. It passes a fresh glData, the date picker, the period mode and
    ''' fromDate/tillDate to settings.DateInterval, then calls the loader for the page's category.
    ''' If DateInterval returns False, nothing is reloaded and the current chart stays.
    ''' </summary>
    Private Sub loadPage()
        If lf = 0 Then Exit Sub
        Dim gl As New glData
        If settings.DateInterval(Me.DatePickerTransaction, gl, Convert.ToBoolean(Me.chk6Months.IsChecked), fromDate, tillDate, False) = False Then Exit Sub
        If m_rptType1 = ChartMainCategories.SalesCharts Then
            loadChartDataSales(gl)
        ElseIf m_rptType1 = ChartMainCategories.QuotationCharts Then
            loadChartDataQuotations(gl)
        ElseIf m_rptType1 = ChartMainCategories.AccountsCharts Then
            loadChartDataAccounts(gl)
        ElseIf m_rptType1 = ChartMainCategories.salesageing Then
            ' The two single-report ageing categories set the title and hide the date controls
            ' here, because loadChartDataAgeing does neither and does not use the picker's range.
            txtChart1Title.Text = Me.cmbMainFilter.SelectedItem.ToString
            enableDateControls(False)
            loadChartDataAgeing("sj_age")
        ElseIf m_rptType1 = ChartMainCategories.purchaseageing Then
            txtChart1Title.Text = Me.cmbMainFilter.SelectedItem.ToString
            enableDateControls(False)
            loadChartDataAgeing("pj_age")
        ElseIf m_rptType1 = ChartMainCategories.ProductionCharts Then
            loadChartDataMAS(gl)
        ElseIf m_rptType1 = ChartMainCategories.OpsCharts Then
            loadChartDataProduction(gl)
        ElseIf m_rptType1 = ChartMainCategories.AccountsBank Then
            loadChartDataBank(gl)
        End If
    End Sub

    ''' <summary>
    ''' Same effect as btnCopyToClipBoard_Click.
    ''' </summary>
    Private Sub Click_chartDataCopyToClipBoard(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Clipboard.SetDataObject(Strings2.TableToString(dtChartData, True), True)
    End Sub

    ''' <summary>
    ''' Renders chart1 into a 96-DPI bitmap sized to its current on-screen size and puts it on the
    ''' clipboard in bitmap format. CInt rounds fractional layout sizes to the nearest whole pixel,
    ''' with halves going to the even number: an ActualWidth of 640.5 gives 640 and 641.5 gives 642.
    ''' </summary>
    Private Sub Click_chartCopyToClipBoard(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim height = Me.chart1.ActualHeight
        Dim width = Me.chart1.ActualWidth
        Dim bmpCopy = New System.Windows.Media.Imaging.RenderTargetBitmap(CInt(width), CInt(height), 96, 96, System.Windows.Media.PixelFormats.Pbgra32)
        bmpCopy.Render(Me.chart1)
        Dim dataObj As New DataObject()
        dataObj.SetData(DataFormats.Bitmap, bmpCopy, True)
        Clipboard.SetDataObject(dataObj, True)
    End Sub

#End Region

#Region " Accounts"
    ''' <summary>
    ''' Loads the accounts report at the selected position. It first clears the series and shows the
    ''' date controls, which an earlier ageing choice may have hidden. The combo box holds strings
    ''' in this category, so SelectedItem.ToString is the report name used as the chart title.
    ''' </summary>
    Private Sub loadChartDataAccounts(ByVal gl As glData)
        Try
            Me.chart1.Series.Clear()
            txtChart1Title.Text = Me.cmbMainFilter.SelectedItem.ToString()
            enableDateControls(True)

            ' Positions 0 to 3 draw a single journal with its net, shipping and tax; positions 4
            ' to 6 compare two journals. Each branch sends the short journal code to the service
            ' through loadChartData.
            If cmbMainFilter.SelectedIndex = 0 Then
                loadChartJournalData(gl, "sj")
            ElseIf cmbMainFilter.SelectedIndex = 1 Then
                loadChartJournalData(gl, "pj")
            ElseIf cmbMainFilter.SelectedIndex = 2 Then
                loadChartJournalData(gl, "cn")
            ElseIf cmbMainFilter.SelectedIndex = 3 Then
                loadChartJournalData(gl, "dn")
            ElseIf cmbMainFilter.SelectedIndex = 4 Then
                loadChart2JournalData(gl, "sjpj")
            ElseIf cmbMainFilter.SelectedIndex = 5 Then
                loadChart2JournalData(gl, "sjcn")
            ElseIf cmbMainFilter.SelectedIndex = 6 Then
                loadChart2JournalData(gl, "pjdn")
            ElseIf cmbMainFilter.SelectedIndex = 7 Then
                ' Ageing reports do not depend on the picker, so the date controls are hidden. The
                ' method returns early to keep the ageing subtitle written by loadChartDataAgeing
                ' instead of the period subtitle below.
                enableDateControls(False)
                loadChartDataAgeing("sj_age")
                Exit Sub
            ElseIf cmbMainFilter.SelectedIndex = 8 Then
                enableDateControls(False)
                loadChartDataAgeing("pj_age")
                Exit Sub
            ElseIf cmbMainFilter.SelectedIndex = 9 Then
                enableDateControls(False)
                loadChartDataAgeing("sjpj_age")
                Exit Sub
            ElseIf cmbMainFilter.SelectedIndex = 10 Then
                ' Bad debts use the shared journal loader with the code bad_debt and chart a
                ' single Total column. If the fetch fails, the method returns before any subtitle
                ' is written, leaving the previous subtitle in place.
                If Not loadChartData(gl, "bad_debt") Then Exit Sub

                Dim seriesNet1 As New ColumnSeries
                seriesNet1.Title = "Totals (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesNet1.DataPointStyle = Me.Resources("AgeingDataPointBlue")
                seriesNet1.DependentValueBinding = New System.Windows.Data.Binding("Total")
                If Me.chk6Months.IsChecked = True Then
                    seriesNet1.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesNet1.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesNet1.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesNet1)

            End If
            ' Weekly mode labels the chart with the picker's date. Six-month mode shows a range
            ' that starts five months before fromDate's month: a fromDate in June gives "January
            ' …" up to tillDate's month.
            If Me.chk6Months.IsChecked = False Then
                txtChartSubTitle.Text = "Week Ending: " & Me.DatePickerTransaction.SelectedDate.Value.ToString(settings.getDisplayDateformat)
            Else
                txtChartSubTitle.Text = fromDate.AddMonths(-5).ToString("MMMM yyyy") & " to " & tillDate.ToString("MMMM yyyy")
            End If
            ' txtInterval keeps the bare period text; only the subtitle gets the printed stamp and
            ' account name appended.
            txtInterval.Text = txtChartSubTitle.Text
            txtChartSubTitle.Text = txtChartSubTitle.Text & "     Printed: " & Now.ToString(settings.getDisplayDateformat) & "   " & my.MySettings.Default.AccountName

        Catch ex As Exception
            Dim s As String = Me.Title & ",  Error - unable to load sale data"
            ErrorLog.WriteMsg(s, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Charts one journal: a Net column series plus Shipping and Tax line series. Each series uses
    ''' the Day column as its axis in weekly mode and Month in six-month mode. The column colour
    ''' follows the journal code: blue for sj and cn, green for pj and dn, red for anything else. If
    ''' loadChartData fails, the method returns without adding series; that failure has already been
    ''' logged.
    ''' </summary>
    Private Sub loadChartJournalData(ByVal gl As glData, ByVal Journal As String)
        Try
            If Not loadChartData(gl, Journal) Then Exit Sub
            Dim Series1 As New ColumnSeries
            Series1.Title = "Net (" & my.MySettings.Default.CurrencySymbol & ")"
            If Journal = "sj" Then
                Series1.DataPointStyle = Me.Resources("ColumnDataPointBlueNet")
            ElseIf Journal = "pj" Then
                Series1.DataPointStyle = Me.Resources("ColumnDataPointGreenNet")
            ElseIf Journal = "cn" Then
                Series1.DataPointStyle = Me.Resources("ColumnDataPointBlueNet")
            ElseIf Journal = "dn" Then
                Series1.DataPointStyle = Me.Resources("ColumnDataPointGreenNet")
            Else

                Series1.DataPointStyle = Me.Resources("ColumnDataPointRed")

            End If
            Series1.DependentValueBinding = New System.Windows.Data.Binding("Net")
            If Me.chk6Months.IsChecked = True Then
                Series1.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else 'weekly
                Series1.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            Series1.ItemsSource = dtChartData.DefaultView
            chart1.Series.Add(Series1)

            Dim seriesShipping As New LineSeries
            seriesShipping.Title = "Shipping (" & my.MySettings.Default.CurrencySymbol & ")"
            seriesShipping.DataPointStyle = Me.Resources("LineDataPointBlue")
            seriesShipping.DependentValueBinding = New System.Windows.Data.Binding("Shipping")
            If Me.chk6Months.IsChecked = True Then
                seriesShipping.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else 'weekly
                seriesShipping.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            seriesShipping.ItemsSource = dtChartData.DefaultView
            chart1.Series.Add(seriesShipping)

            Dim seriesTax As New LineSeries
            seriesTax.Title = "Tax (" & my.MySettings.Default.CurrencySymbol & ")"
            seriesTax.DataPointStyle = Me.Resources("LineDataPointYellow")
            seriesTax.DependentValueBinding = New System.Windows.Data.Binding("Tax")
            If Me.chk6Months.IsChecked = True Then
                seriesTax.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else 'weekly
                seriesTax.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            seriesTax.ItemsSource = dtChartData.DefaultView
            chart1.Series.Add(seriesTax)

        Catch ex As Exception
            Dim s As String = Me.Title & ",  Error - unable to load chart data"
            ErrorLog.WriteMsg(s, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Charts two journals from one table: Net for the first journal in the combined code and Net2
    ''' for the second. sjpj compares sales with purchasing, sjcn sales with returns, and pjdn
    ''' purchasing with returns, in which case the first series is recoloured green. The first
    ''' series is added before its title is set, and the second only after its title and style are
    ''' settled.
    ''' </summary>
    Private Sub loadChart2JournalData(ByVal gl As glData, ByVal Journal As String)
        Try
            If Not loadChartData(gl, Journal) Then Exit Sub

            Dim seriesNet1 As New ColumnSeries
            seriesNet1.DataPointStyle = Me.Resources("ColumnDataPointBlue")
            seriesNet1.DependentValueBinding = New System.Windows.Data.Binding("Net")
            If Me.chk6Months.IsChecked = True Then
                seriesNet1.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else 'weekly
                seriesNet1.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            seriesNet1.ItemsSource = dtChartData.DefaultView
            chart1.Series.Add(seriesNet1)

            Dim seriesNet2 As New ColumnSeries
            seriesNet2.DependentValueBinding = New System.Windows.Data.Binding("Net2")
            If Me.chk6Months.IsChecked = True Then
                seriesNet2.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else 'weekly
                seriesNet2.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            seriesNet2.ItemsSource = dtChartData.DefaultView

            If Journal = "sjpj" Then
                seriesNet1.Title = "Sales Net (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesNet2.Title = "Purchasing Net (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesNet2.DataPointStyle = Me.Resources("ColumnDataPointYellow")
            ElseIf Journal = "sjcn" Then
                seriesNet1.Title = "Sales Net (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesNet2.Title = "Returns Net (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesNet2.DataPointStyle = Me.Resources("ColumnDataPointRed")
            ElseIf Journal = "pjdn" Then
                seriesNet1.Title = "Purchasing Net (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesNet2.Title = "Returns Net (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesNet1.DataPointStyle = Me.Resources("ColumnDataPointGreen")
                seriesNet2.DataPointStyle = Me.Resources("ColumnDataPointRed")
            End If

            chart1.Series.Add(seriesNet2)

            txtChartSubTitle.Text = fromDate.ToString("MMMM yyyy") & " to " & tillDate.ToString("MMMM yyyy")

        Catch ex As Exception
            Dim s As String = Me.Title & ",  Error - unable to load chart data"
            ErrorLog.WriteMsg(s, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Shared fetch for journal, ageing and bad-debt reports. It returns False when lf is 0, and
    ''' also when the call fails, after logging the error and restoring the cursor. On True,
    ''' dtChartData holds the new table. The series and the old table's rows are cleared before the
    ''' call, so a failed fetch leaves an empty chart rather than the previous data.
    ''' </summary>
    Private Function loadChartData(ByVal gl As glData, ByVal Journal As String) As Boolean
        Try
            If lf = 0 Then Return False
            Me.Cursor = Cursors.Wait
            Me.chart1.Series.Clear()
            dtChartData.Clear()
            ' A new channel is created from the shared accounts factory for each call and closed
            ' afterwards.
            Dim c1 As IAccounts = valrevio.globals4.ChannelFactoryA.CreateChannel
            Try
                ' The Boolean passed is True in weekly mode and False in six-month mode. The user
                ' ID and session values identify the caller to the service.
                dtChartData = c1.jrTrendsload(gl, Journal, 0, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
            Catch
                ' A failed call can leave the channel faulted, and closing a faulted WCF channel
                ' throws. The channel is therefore aborted, and the exception is rethrown so the
                ' outer handler logs it and returns False.
                CType(c1, IChannel).Abort()
                Throw
            End Try
            CType(c1, IChannel).Close()
            Me.Cursor = Cursors.Arrow
            Return True
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            Dim s As String = Me.Title & ",  Error - unable to load chart data"
            ErrorLog.WriteMsg(s, ex, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ageing reports do not use the picker. A fresh glData with both bounds set to Now is sent
    ''' instead, and the results are grouped by the Days column. sj_age and pj_age each draw one
    ''' Total column, in blue or green; sjpj_age draws Sales and Purchasing side by side. Any other
    ''' code fetches the data but adds no series.
    ''' </summary>
    Private Sub loadChartDataAgeing(ByVal rptype As String)
        Try
            Dim gl As New glData
            gl.fromDate = Now
            gl.tillDate = Now
            If Not loadChartData(gl, rptype) Then Exit Sub

            If rptype = "sj_age" Then 'sale
                Dim seriesNet1 As New ColumnSeries
                seriesNet1.Title = "Totals (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesNet1.DataPointStyle = Me.Resources("AgeingDataPointBlue")
                seriesNet1.DependentValueBinding = New System.Windows.Data.Binding("Total")
                seriesNet1.IndependentValueBinding = New System.Windows.Data.Binding("Days")
                seriesNet1.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesNet1)
            ElseIf rptype = "pj_age" Then 'purchase
                Dim seriesNet1 As New ColumnSeries
                seriesNet1.Title = "Totals (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesNet1.DataPointStyle = Me.Resources("AgeingDataPointGreen")
                seriesNet1.DependentValueBinding = New System.Windows.Data.Binding("Total")
                seriesNet1.IndependentValueBinding = New System.Windows.Data.Binding("Days")
                seriesNet1.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesNet1)
            ElseIf rptype = "sjpj_age" Then
                Dim seriesNet3 As New ColumnSeries
                seriesNet3.Title = "Sales (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesNet3.DataPointStyle = Me.Resources("AgeingDataPointBlueSales")
                seriesNet3.DependentValueBinding = New System.Windows.Data.Binding("Sales")
                seriesNet3.IndependentValueBinding = New System.Windows.Data.Binding("Days")
                seriesNet3.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesNet3)

                Dim seriesNet4 As New ColumnSeries
                seriesNet4.Title = "Purchasing (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesNet4.DataPointStyle = Me.Resources("AgeingDataPointGreenPurchasing")
                seriesNet4.DependentValueBinding = New System.Windows.Data.Binding("Purchasing")
                seriesNet4.IndependentValueBinding = New System.Windows.Data.Binding("Days")
                seriesNet4.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesNet4)
            End If
            ' A fixed label replaces the period subtitle, because the buckets are days outstanding
            ' since the invoice date rather than a date range.
            txtChartSubTitle.Text = "Days Outstanding Invoiced Date     Printed: " & Now.ToString(settings.getDisplayDateformat) & "   " & my.MySettings.Default.AccountName

        Catch ex As Exception
            Dim s As String = Me.Title & ",  Error - unable to load ageing invoice data"
            ErrorLog.WriteMsg(s, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Hidden is used rather than Collapsed, so the controls keep their layout space and the
    ''' toolbar does not shift when an ageing report hides them.
    ''' </summary>
    Private Sub enableDateControls(ByVal isEnabled As Boolean)
        If isEnabled = True Then
            Me.chk6Months.Visibility = Windows.Visibility.Visible
            Me.DatePickerTransaction.Visibility = Windows.Visibility.Visible
            Me.btnPreviousDay.Visibility = Windows.Visibility.Visible
            Me.btnNextDay.Visibility = Windows.Visibility.Visible
            Me.sep1.Visibility = Windows.Visibility.Visible
            Me.sep2.Visibility = Windows.Visibility.Visible
        Else
            Me.chk6Months.Visibility = Windows.Visibility.Hidden
            Me.DatePickerTransaction.Visibility = Windows.Visibility.Hidden
            Me.btnPreviousDay.Visibility = Windows.Visibility.Hidden
            Me.btnNextDay.Visibility = Windows.Visibility.Hidden
            Me.sep1.Visibility = Windows.Visibility.Hidden
            Me.sep2.Visibility = Windows.Visibility.Hidden
        End If
    End Sub
#End Region

#Region " Sales"

    ''' <summary>
    ''' Fetches and charts the selected sales report. Each branch opens its own channel and calls
    ''' either the sales service's loadSalesTrends or the operations service's rptProductionTrends
    ''' with a report name. It then closes the channel and binds the series to the returned table.
    ''' Positions 0 and 1 both request order_entry, charting values and quantities respectively.
    ''' Positions 4 and 5 both request shipping_value. Positions 2 and 6 come from the operations
    ''' service.
    ''' </summary>
    Private Sub loadChartDataSales(ByVal gl As glData)
        Try
            ' POs stays 0 and is passed to loadSalesTrends unchanged in every branch.
            Dim POs As Integer = 0
            Me.Cursor = Cursors.Wait
            Me.chart1.Series.Clear()
            txtChart1Title.Text = Me.cmbMainFilter.SelectedItem.ToString()

            If cmbMainFilter.SelectedIndex = 0 Then
                Dim cn1 As ISales = valrevio.globals3.ChannelFactoryS.CreateChannel
                ' The order_entry table carries both value and quantity columns; this branch
                ' charts Total as columns against Shipped as a line, both in currency.
                dtChartData = cn1.loadSalesTrends("", gl, POs, Not Me.chk6Months.IsChecked, "order_entry", My.Settings.UserID, globals1.m_UserS)
                CType(cn1, IChannel).Close()

                Dim seriesTotal As New ColumnSeries
                seriesTotal.Title = "Value (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesTotal.DependentValueBinding = New System.Windows.Data.Binding("Total")
                seriesTotal.DataPointStyle = Me.Resources("AgeingDataPointBlue")
                If Me.chk6Months.IsChecked = True Then
                    seriesTotal.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesTotal.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesTotal.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesTotal)

                Dim seriesNet As New LineSeries
                seriesNet.Title = "Shipped (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesNet.DataPointStyle = Me.Resources("LineDataPointYellow")
                seriesNet.DependentValueBinding = New System.Windows.Data.Binding("Shipped")
                If Me.chk6Months.IsChecked = True Then
                    seriesNet.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesNet.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesNet.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesNet)
            ElseIf cmbMainFilter.SelectedIndex = 1 Then
                Dim cn1 As ISales = valrevio.globals3.ChannelFactoryS.CreateChannel
                dtChartData = cn1.loadSalesTrends("", gl, POs, Not Me.chk6Months.IsChecked, "order_entry", My.Settings.UserID, globals1.m_UserS)
                CType(cn1, IChannel).Close()

                Dim seriesTotal As New ColumnSeries
                seriesTotal.Title = "Quantity"
                seriesTotal.DependentValueBinding = New System.Windows.Data.Binding("TotalQuantity")
                seriesTotal.DataPointStyle = Me.Resources("ColumnDataPointBlue")
                If Me.chk6Months.IsChecked = True Then
                    seriesTotal.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesTotal.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesTotal.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesTotal)

                Dim seriesNet As New LineSeries
                seriesNet.Title = "Shipped"
                seriesNet.DataPointStyle = Me.Resources("LineDataPointYellow")
                seriesNet.DependentValueBinding = New System.Windows.Data.Binding("ShippedQuantity")
                If Me.chk6Months.IsChecked = True Then
                    seriesNet.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesNet.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesNet.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesNet)

            ElseIf cmbMainFilter.SelectedIndex = 2 Then
                Dim cn1 As IOperations = valrevio.globals2.ChannelFactoryOp.CreateChannel
                ' Turnaround figures come from the operations service's sales_turnaround report.
                ' Minimum, average and maximum days are drawn as three column series, and the
                ' Lines count as a line series on the same chart.
                dtChartData = cn1.rptProductionTrends("", gl, "sales_turnaround", 0, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
                CType(cn1, IChannel).Close()

                Dim seriesMix As New ColumnSeries
                seriesMix.Title = "Min (Days)"
                seriesMix.DataPointStyle = Me.Resources("ColumnDataPointBlue")
                seriesMix.DependentValueBinding = New System.Windows.Data.Binding("MinTurnAround")
                If Me.chk6Months.IsChecked = True Then
                    seriesMix.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesMix.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesMix.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesMix)

                Dim seriesAvg As New ColumnSeries
                seriesAvg.Title = "Average (Days)"
                seriesAvg.DataPointStyle = Me.Resources("ColumnDataPointYellow")
                seriesAvg.DependentValueBinding = New System.Windows.Data.Binding("AvgTurnAround")
                If Me.chk6Months.IsChecked = True Then
                    seriesAvg.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesAvg.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesAvg.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesAvg)

                Dim seriesMax As New ColumnSeries
                seriesMax.Title = "Max (Days)"
                seriesMax.DataPointStyle = Me.Resources("ColumnDataPointGreen")
                seriesMax.DependentValueBinding = New System.Windows.Data.Binding("MaxTurnAround")
                If Me.chk6Months.IsChecked = True Then
                    seriesMax.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesMax.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesMax.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesMax)

                Dim seriesNet As New LineSeries
                seriesNet.Title = "Lines"
                seriesNet.DataPointStyle = Me.Resources("LineDataPointGreen")
                seriesNet.DependentValueBinding = New System.Windows.Data.Binding("Lines")
                If Me.chk6Months.IsChecked = True Then
                    seriesNet.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesNet.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesNet.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesNet)

            ElseIf cmbMainFilter.SelectedIndex = 3 Then
                Dim cn2 As ISales = valrevio.globals3.ChannelFactoryS.CreateChannel
                ' The sale_prices report gives MinPrice, AvgPrice and MaxPrice per period. The
                ' average is drawn as columns, with the minimum and maximum as lines around it.
                dtChartData = cn2.loadSalesTrends("", gl, POs, Not Me.chk6Months.IsChecked, "sale_prices", My.Settings.UserID, globals1.m_UserS)
                CType(cn2, IChannel).Close()

                Dim seriesMin As New LineSeries
                seriesMin.Title = "Min (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesMin.DataPointStyle = Me.Resources("LineDataPointBlue")
                seriesMin.DependentValueBinding = New System.Windows.Data.Binding("MinPrice")
                If Me.chk6Months.IsChecked = True Then
                    seriesMin.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesMin.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesMin.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesMin)

                Dim seriesAvg As New ColumnSeries
                seriesAvg.Title = "Average (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesAvg.DataPointStyle = Me.Resources("ColumnDataPointYellow")
                seriesAvg.DependentValueBinding = New System.Windows.Data.Binding("AvgPrice")
                If Me.chk6Months.IsChecked = True Then
                    seriesAvg.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesAvg.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesAvg.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesAvg)

                Dim seriesMax As New LineSeries
                seriesMax.Title = "Max (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesMax.DataPointStyle = Me.Resources("LineDataPointGreen")
                seriesMax.DependentValueBinding = New System.Windows.Data.Binding("MaxPrice")
                If Me.chk6Months.IsChecked = True Then
                    seriesMax.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesMax.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesMax.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesMax)
            ElseIf cmbMainFilter.SelectedIndex = 4 Then
                Dim cn1 As ISales = valrevio.globals3.ChannelFactoryS.CreateChannel
                dtChartData = cn1.loadSalesTrends("", gl, POs, Not Me.chk6Months.IsChecked, "shipping_value", My.Settings.UserID, globals1.m_UserS)
                CType(cn1, IChannel).Close()

                Dim seriesTotal As New ColumnSeries
                seriesTotal.Title = "Value (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesTotal.DependentValueBinding = New System.Windows.Data.Binding("Total")
                seriesTotal.DataPointStyle = Me.Resources("AgeingDataPointBlue")
                If Me.chk6Months.IsChecked = True Then
                    seriesTotal.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesTotal.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesTotal.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesTotal)

                Dim seriesNetSales As New LineSeries
                seriesNetSales.Title = "Invoiced (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesNetSales.DataPointStyle = Me.Resources("LineDataPointYellow")
                seriesNetSales.DependentValueBinding = New System.Windows.Data.Binding("Invoiced")
                If Me.chk6Months.IsChecked = True Then
                    seriesNetSales.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesNetSales.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesNetSales.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesNetSales)
            ElseIf cmbMainFilter.SelectedIndex = 5 Then
                Dim cn1 As ISales = valrevio.globals3.ChannelFactoryS.CreateChannel
                dtChartData = cn1.loadSalesTrends("", gl, POs, Not Me.chk6Months.IsChecked, "shipping_value", My.Settings.UserID, globals1.m_UserS)
                CType(cn1, IChannel).Close()

                Dim seriesTotal As New ColumnSeries
                seriesTotal.Title = "Quantity"
                seriesTotal.DataPointStyle = Me.Resources("ColumnDataPointBlue")
                seriesTotal.DependentValueBinding = New System.Windows.Data.Binding("Quantity")
                If Me.chk6Months.IsChecked = True Then
                    seriesTotal.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesTotal.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesTotal.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesTotal)

                ' The Lines count is drawn as a second column series next to Quantity, not as a
                ' line.
                Dim seriesNet As New ColumnSeries
                seriesNet.Title = "Lines"
                seriesNet.DataPointStyle = Me.Resources("ColumnDataPointYellow")
                seriesNet.DependentValueBinding = New System.Windows.Data.Binding("Lines")
                If Me.chk6Months.IsChecked = True Then
                    seriesNet.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesNet.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesNet.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesNet)

            ElseIf cmbMainFilter.SelectedIndex = 6 Then
                Dim cn1 As IOperations = valrevio.globals2.ChannelFactoryOp.CreateChannel
                dtChartData = cn1.rptProductionTrends("", gl, "shippedlines_grossprofit", 0, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
                CType(cn1, IChannel).Close()
                ' GrossProfit is worked out here. The column is added when the service did not
                ' return it, then each row gets NetSales minus DirectCosts: 1,500 net sales and
                ' 900 direct costs give 600.
                If dtChartData.Columns.Contains("GrossProfit") = False Then dtChartData.Columns.Add("GrossProfit", GetType(Decimal))

                For I As Integer = 0 To dtChartData.Rows.Count - 1
                    dtChartData.Rows(I).Item("GrossProfit") = dtChartData.Rows(I).Item("NetSales") - dtChartData.Rows(I).Item("DirectCosts")
                Next
                ' Commits the computed values so the rows carry no pending edits when the view is
                ' bound.
                dtChartData.AcceptChanges()

                Dim seriesNetProfit As New ColumnSeries
                seriesNetProfit.Title = "Gross Profit (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesNetProfit.DataPointStyle = Me.Resources("ColumnDataPointGreenGrossProfit")
                seriesNetProfit.DependentValueBinding = New System.Windows.Data.Binding("GrossProfit")
                If Me.chk6Months.IsChecked = True Then
                    seriesNetProfit.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesNetProfit.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesNetProfit.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesNetProfit)

                Dim seriesNetSales As New LineSeries
                seriesNetSales.Title = "Net Sales (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesNetSales.DataPointStyle = Me.Resources("LineDataPointBlue")
                seriesNetSales.DependentValueBinding = New System.Windows.Data.Binding("NetSales")
                If Me.chk6Months.IsChecked = True Then
                    seriesNetSales.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesNetSales.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesNetSales.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesNetSales)

                Dim seriesDirectCosts As New LineSeries
                seriesDirectCosts.Title = "Direct Costs (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesDirectCosts.DataPointStyle = Me.Resources("LineDataPointYellow")
                seriesDirectCosts.DependentValueBinding = New System.Windows.Data.Binding("DirectCosts")
                If Me.chk6Months.IsChecked = True Then
                    seriesDirectCosts.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesDirectCosts.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesDirectCosts.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesDirectCosts)
            End If


            ' The period subtitle and txtInterval follow the same pattern as in
            ' loadChartDataAccounts. The cursor is reset on both the success and the error path.
            If Me.chk6Months.IsChecked = False Then
                txtChartSubTitle.Text = "Week Ending: " & Me.DatePickerTransaction.SelectedDate.Value.ToString(settings.getDisplayDateformat)
            Else
                txtChartSubTitle.Text = fromDate.AddMonths(-5).ToString("MMMM yyyy") & " to " & tillDate.ToString("MMMM yyyy")
            End If
            txtInterval.Text = txtChartSubTitle.Text
            txtChartSubTitle.Text = txtChartSubTitle.Text & "     Printed: " & Now.ToString(settings.getDisplayDateformat) & "   " & my.MySettings.Default.AccountName
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            Dim s As String = Me.Title & ",  Error - unable to load chart data"
            ErrorLog.WriteMsg(s, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Position 0 compares prospective and current customer quotations as two column series.
    ''' Positions 1 and 2 chart a Total column against a Converted line, for prospective customers
    ''' and current customers respectively.
    ''' </summary>
    Private Sub loadChartDataQuotations(ByVal gl As glData)
        Try
            Dim POs As Integer = 0
            Me.Cursor = Cursors.Wait
            Me.chart1.Series.Clear()
            txtChart1Title.Text = Me.cmbMainFilter.SelectedItem.ToString()

            If cmbMainFilter.SelectedIndex = 0 Then
                Dim cn1 As ISales = valrevio.globals3.ChannelFactoryS.CreateChannel
                dtChartData = cn1.loadSalesTrends("", gl, POs, Not Me.chk6Months.IsChecked, "quotations", My.Settings.UserID, globals1.m_UserS)
                CType(cn1, IChannel).Close()

                Dim series1_1 As New ColumnSeries
                series1_1.Title = "Prospective (" & my.MySettings.Default.CurrencySymbol & ")"
                series1_1.DependentValueBinding = New System.Windows.Data.Binding("Prospective")
                series1_1.DataPointStyle = Me.Resources("ColumnDataPointBlue")
                If Me.chk6Months.IsChecked = True Then
                    series1_1.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    series1_1.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                series1_1.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(series1_1)

                Dim series1_2 As New ColumnSeries
                series1_2.Title = "Current (" & my.MySettings.Default.CurrencySymbol & ")"
                series1_2.DependentValueBinding = New System.Windows.Data.Binding("Current")
                series1_2.DataPointStyle = Me.Resources("ColumnDataPointYellow")
                If Me.chk6Months.IsChecked = True Then
                    series1_2.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    series1_2.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                series1_2.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(series1_2)
            ElseIf cmbMainFilter.SelectedIndex = 1 Then
                Dim cn1 As ISales = valrevio.globals3.ChannelFactoryS.CreateChannel
                dtChartData = cn1.loadSalesTrends("", gl, POs, Not Me.chk6Months.IsChecked, "quotations_prospective_converted", My.Settings.UserID, globals1.m_UserS)
                CType(cn1, IChannel).Close()

                Dim seriesProspective As New ColumnSeries
                seriesProspective.Title = "Prospective (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesProspective.DependentValueBinding = New System.Windows.Data.Binding("Total")
                seriesProspective.DataPointStyle = Me.Resources("AgeingDataPointBlue")
                If Me.chk6Months.IsChecked = True Then
                    seriesProspective.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesProspective.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesProspective.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesProspective)

                Dim seriesConverted As New LineSeries
                seriesConverted.Title = "Converted (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesConverted.DependentValueBinding = New System.Windows.Data.Binding("Converted")
                seriesConverted.DataPointStyle = Me.Resources("LineDataPointGreen")
                If Me.chk6Months.IsChecked = True Then
                    seriesConverted.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesConverted.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesConverted.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesConverted)
            ElseIf cmbMainFilter.SelectedIndex = 2 Then
                Dim cn1 As ISales = valrevio.globals3.ChannelFactoryS.CreateChannel
                dtChartData = cn1.loadSalesTrends("", gl, POs, Not Me.chk6Months.IsChecked, "quotations_current_converted", My.Settings.UserID, globals1.m_UserS)
                CType(cn1, IChannel).Close()

                Dim seriesProspective As New ColumnSeries
                seriesProspective.Title = "Current (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesProspective.DependentValueBinding = New System.Windows.Data.Binding("Total")
                seriesProspective.DataPointStyle = Me.Resources("AgeingDataPointBlue")
                If Me.chk6Months.IsChecked = True Then
                    seriesProspective.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesProspective.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesProspective.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesProspective)

                Dim seriesConverted As New LineSeries
                seriesConverted.Title = "Converted (" & my.MySettings.Default.CurrencySymbol & ")"
                seriesConverted.DependentValueBinding = New System.Windows.Data.Binding("Converted")
                seriesConverted.DataPointStyle = Me.Resources("LineDataPointGreen")
                If Me.chk6Months.IsChecked = True Then
                    seriesConverted.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesConverted.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesConverted.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesConverted)

            End If
            If Me.chk6Months.IsChecked = False Then
                txtChartSubTitle.Text = "Week Ending: " & Me.DatePickerTransaction.SelectedDate.Value.ToString(settings.getDisplayDateformat)
            Else
                txtChartSubTitle.Text = fromDate.AddMonths(-5).ToString("MMMM yyyy") & " to " & tillDate.ToString("MMMM yyyy")
            End If
            txtInterval.Text = txtChartSubTitle.Text
            txtChartSubTitle.Text = txtChartSubTitle.Text & "     Printed: " & Now.ToString(settings.getDisplayDateformat) & "   " & my.MySettings.Default.AccountName
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            Dim s As String = Me.Title & ",  Error - unable to load chart data"
            ErrorLog.WriteMsg(s, ex, False)
        End Try

    End Sub

#End Region

#Region " Ops"

    ''' <summary>
    ''' Charts production and purchasing reports from the operations service. rptype is set only for
    ''' positions 0 to 2; positions 3 onward pass their report names directly. Positions 0 and 1
    ''' share one branch because both return stock-order and back-order values that are summed here.
    ''' </summary>
    Private Sub loadChartDataMAS(ByVal gl As glData)
        Try
            Me.Cursor = Cursors.Wait
            Me.chart1.Series.Clear()
            txtChart1Title.Text = Me.cmbMainFilter.SelectedItem.ToString
            Dim rptype As String = ""
            If cmbMainFilter.SelectedIndex = 0 Then
                rptype = "purchasing_value"
            ElseIf cmbMainFilter.SelectedIndex = 1 Then
                rptype = "production_value"
            ElseIf cmbMainFilter.SelectedIndex = 2 Then
                rptype = "stock_value"
            End If

            ' Covers positions 0 and 1. Position 2 takes the next branch with the stock_value
            ' report.
            If cmbMainFilter.SelectedIndex <= 1 Then
                Dim cn1 As IOperations = valrevio.globals2.ChannelFactoryOp.CreateChannel
                dtChartData = cn1.rptProductionTrends("", gl, rptype, 0, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
                CType(cn1, IChannel).Close()
                ' Total is added as a Decimal column when missing and filled per row with
                ' StockOrderNetValue plus BackOrderNetValue: 250 and 100 give 350. The sum is
                ' drawn as a column, with the two parts as lines.
                If dtChartData.Columns.Contains("Total") = False Then dtChartData.Columns.Add("Total", GetType(Decimal))
                For I As Integer = 0 To dtChartData.Rows.Count - 1
                    dtChartData.Rows(I).Item("Total") = dtChartData.Rows(I).Item("StockOrderNetValue") + dtChartData.Rows(I).Item("BackOrderNetValue")
                Next

                Dim series4 As New ColumnSeries
                series4.Title = "Combined (" & my.MySettings.Default.CurrencySymbol & ")"
                series4.DependentValueBinding = New System.Windows.Data.Binding("Total")
                If Me.chk6Months.IsChecked = True Then
                    series4.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    series4.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                series4.DataPointStyle = Me.Resources("AgeingDataPointGreen")
                series4.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(series4)

                Dim series2 As New LineSeries
                series2.Title = "Stock Order (" & my.MySettings.Default.CurrencySymbol & ")"
                series2.DataPointStyle = Me.Resources("LineDataPointYellow")
                series2.DependentValueBinding = New System.Windows.Data.Binding("StockOrderNetValue")
                If Me.chk6Months.IsChecked = True Then
                    series2.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    series2.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                series2.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(series2)

                Dim series3 As New LineSeries
                series3.Title = "Back Order (" & my.MySettings.Default.CurrencySymbol & ")"
                series3.DataPointStyle = Me.Resources("LineDataPointBlue")
                series3.DependentValueBinding = New System.Windows.Data.Binding("BackOrderNetValue")
                If Me.chk6Months.IsChecked = True Then
                    series3.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    series3.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                series3.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(series3)
            ElseIf cmbMainFilter.SelectedIndex = 2 Then
                Dim cn1 As IOperations = valrevio.globals2.ChannelFactoryOp.CreateChannel
                dtChartData = cn1.rptProductionTrends("", gl, rptype, 0, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
                CType(cn1, IChannel).Close()

                ' The stock_value table has the same columns. StockOrder, BackOrder and
                ' StockOrderNetValue are set to Hidden column mapping, and BackOrderNetValue is
                ' renamed Total so the single column series can bind to Total.
                dtChartData.Columns.Item("StockOrder").ColumnMapping = MappingType.Hidden
                dtChartData.Columns.Item("BackOrder").ColumnMapping = MappingType.Hidden
                dtChartData.Columns.Item("StockOrderNetValue").ColumnMapping = MappingType.Hidden
                dtChartData.Columns.Item("BackOrderNetValue").ColumnName = "Total"

                Dim series4 As New ColumnSeries
                series4.Title = "Stock Value (" & my.MySettings.Default.CurrencySymbol & ")"
                series4.DataPointStyle = Me.Resources("AgeingDataPointBlue")
                series4.DependentValueBinding = New System.Windows.Data.Binding("Total")
                If Me.chk6Months.IsChecked = True Then
                    series4.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    series4.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                series4.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(series4)
            ElseIf cmbMainFilter.SelectedIndex = 3 Then
                Dim cn1 As IOperations = valrevio.globals2.ChannelFactoryOp.CreateChannel
                dtChartData = cn1.rptProductionTrends("", gl, "production_lines", 0, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
                CType(cn1, IChannel).Close()
                ' Quantities: Total is added as an Integer column and holds StockOrder plus
                ' BackOrder per row, so 40 and 15 give 55.
                If dtChartData.Columns.Contains("Total") = False Then dtChartData.Columns.Add("Total", GetType(Integer))

                For I As Integer = 0 To dtChartData.Rows.Count - 1
                    dtChartData.Rows(I).Item("Total") = dtChartData.Rows(I).Item("StockOrder") + dtChartData.Rows(I).Item("BackOrder")
                Next

                Dim series4 As New ColumnSeries
                series4.Title = "Total Quantity"
                series4.DependentValueBinding = New System.Windows.Data.Binding("Total")
                If Me.chk6Months.IsChecked = True Then
                    series4.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    series4.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                series4.DataPointStyle = Me.Resources("AgeingDataPointGreen")
                series4.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(series4)

                Dim series2 As New LineSeries
                series2.Title = "Stock Order"
                series2.DataPointStyle = Me.Resources("LineDataPointYellow")
                series2.DependentValueBinding = New System.Windows.Data.Binding("StockOrder")
                If Me.chk6Months.IsChecked = True Then
                    series2.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    series2.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                series2.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(series2)

                Dim series3 As New LineSeries
                series3.Title = "Back Order"
                series3.DataPointStyle = Me.Resources("LineDataPointBlue")
                series3.DependentValueBinding = New System.Windows.Data.Binding("BackOrder")
                If Me.chk6Months.IsChecked = True Then
                    series3.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    series3.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                series3.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(series3)
            ElseIf cmbMainFilter.SelectedIndex = 4 Then
                Dim cn1 As IOperations = valrevio.globals2.ChannelFactoryOp.CreateChannel
                dtChartData = cn1.rptProductionTrends("", gl, "production_lines", 0, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
                CType(cn1, IChannel).Close()
                ' Same production_lines report as position 3, but summed over the net value
                ' columns into a Decimal Total.
                If dtChartData.Columns.Contains("Total") = False Then dtChartData.Columns.Add("Total", GetType(Decimal))

                For I As Integer = 0 To dtChartData.Rows.Count - 1
                    dtChartData.Rows(I).Item("Total") = dtChartData.Rows(I).Item("StockOrderNetValue") + dtChartData.Rows(I).Item("BackOrderNetValue")
                Next

                Dim series4 As New ColumnSeries
                series4.Title = "Total Value (" & my.MySettings.Default.CurrencySymbol & ")"
                series4.DependentValueBinding = New System.Windows.Data.Binding("Total")
                If Me.chk6Months.IsChecked = True Then
                    series4.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    series4.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                series4.DataPointStyle = Me.Resources("AgeingDataPointGreen")
                series4.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(series4)

                Dim series2 As New LineSeries
                series2.Title = "Stock Order (" & my.MySettings.Default.CurrencySymbol & ")"
                series2.DataPointStyle = Me.Resources("LineDataPointYellow")
                series2.DependentValueBinding = New System.Windows.Data.Binding("StockOrderNetValue")
                If Me.chk6Months.IsChecked = True Then
                    series2.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    series2.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                series2.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(series2)

                Dim series3 As New LineSeries
                series3.Title = "Back Order (" & my.MySettings.Default.CurrencySymbol & ")"
                series3.DataPointStyle = Me.Resources("LineDataPointBlue")
                series3.DependentValueBinding = New System.Windows.Data.Binding("BackOrderNetValue")
                If Me.chk6Months.IsChecked = True Then
                    series3.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    series3.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                series3.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(series3)
            ElseIf cmbMainFilter.SelectedIndex = 5 Then
                Dim cn2 As IOperations = valrevio.globals2.ChannelFactoryOp.CreateChannel
                ' Position 5 draws From Stock against Total Quantity, both as line series, from
                ' the skx report.
                dtChartData = cn2.rptProductionTrends("", gl, "skx", 0, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
                CType(cn2, IChannel).Close()

                Dim seriesNet As New LineSeries
                seriesNet.Title = "From Stock"
                seriesNet.DataPointStyle = Me.Resources("LineDataPointYellow")
                seriesNet.DependentValueBinding = New System.Windows.Data.Binding("Stock")
                If Me.chk6Months.IsChecked = True Then
                    seriesNet.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesNet.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesNet.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesNet)

                Dim seriesTotal As New LineSeries
                seriesTotal.Title = "Total Quantity"
                seriesTotal.DataPointStyle = Me.Resources("LineDataPointBlue")
                seriesTotal.DependentValueBinding = New System.Windows.Data.Binding("Total")
                If Me.chk6Months.IsChecked = True Then
                    seriesTotal.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesTotal.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesTotal.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesTotal)

            ElseIf cmbMainFilter.SelectedIndex = 6 Then
                Dim cn1 As IOperations = valrevio.globals2.ChannelFactoryOp.CreateChannel
                dtChartData = cn1.rptProductionTrends("", gl, "stockorders_turnaround", 0, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
                CType(cn1, IChannel).Close()

                ' Stock-order turnaround uses the same Min, Average and Max days layout as the
                ' sales turnaround chart, but with a red column for the minimum.
                Dim seriesMix As New ColumnSeries
                seriesMix.Title = "Min (Days)"
                seriesMix.DataPointStyle = Me.Resources("ColumnDataPointRed")
                seriesMix.DependentValueBinding = New System.Windows.Data.Binding("MinTurnAround")
                If Me.chk6Months.IsChecked = True Then
                    seriesMix.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesMix.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesMix.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesMix)

                Dim seriesAvg As New ColumnSeries
                seriesAvg.Title = "Average (Days)"
                seriesAvg.DataPointStyle = Me.Resources("ColumnDataPointYellow")
                seriesAvg.DependentValueBinding = New System.Windows.Data.Binding("AvgTurnAround")
                If Me.chk6Months.IsChecked = True Then
                    seriesAvg.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesAvg.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesAvg.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesAvg)

                Dim seriesMax As New ColumnSeries
                seriesMax.Title = "Max (Days)"
                seriesMax.DataPointStyle = Me.Resources("ColumnDataPointGreen")
                seriesMax.DependentValueBinding = New System.Windows.Data.Binding("MaxTurnAround")
                If Me.chk6Months.IsChecked = True Then
                    seriesMax.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesMax.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesMax.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesMax)

                Dim seriesNet As New LineSeries
                seriesNet.Title = "Lines"
                seriesNet.DataPointStyle = Me.Resources("LineDataPointGreen")
                seriesNet.DependentValueBinding = New System.Windows.Data.Binding("Lines")
                If Me.chk6Months.IsChecked = True Then
                    seriesNet.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesNet.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesNet.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesNet)


            ElseIf cmbMainFilter.SelectedIndex = 7 Then
                Dim cn1 As IOperations = valrevio.globals2.ChannelFactoryOp.CreateChannel
                ' Positions 7 and 8 both request item_stock_value; position 7 charts the
                ' StockValue column and position 8 the Stock quantity.
                dtChartData = cn1.rptProductionTrends("", gl, "item_stock_value", 0, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
                CType(cn1, IChannel).Close()

                Dim series4 As New ColumnSeries
                series4.Title = "Value (" & my.MySettings.Default.CurrencySymbol & ")"
                series4.DataPointStyle = Me.Resources("StockValue")
                series4.DependentValueBinding = New System.Windows.Data.Binding("StockValue")
                If Me.chk6Months.IsChecked = True Then
                    series4.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    series4.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                series4.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(series4)

            ElseIf cmbMainFilter.SelectedIndex = 8 Then
                Dim cn1 As IOperations = valrevio.globals2.ChannelFactoryOp.CreateChannel
                dtChartData = cn1.rptProductionTrends("", gl, "item_stock_value", 0, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
                CType(cn1, IChannel).Close()

                Dim seriesStock As New ColumnSeries
                seriesStock.Title = "Quantity"
                seriesStock.DataPointStyle = Me.Resources("Stock")
                seriesStock.DependentValueBinding = New System.Windows.Data.Binding("Stock")
                If Me.chk6Months.IsChecked = True Then
                    seriesStock.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesStock.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesStock.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesStock)

            End If


            If Me.chk6Months.IsChecked = False Then
                txtChartSubTitle.Text = "Week Ending: " & Me.DatePickerTransaction.SelectedDate.Value.ToString(settings.getDisplayDateformat)
            Else
                txtChartSubTitle.Text = fromDate.AddMonths(-5).ToString("MMMM yyyy") & " to " & tillDate.ToString("MMMM yyyy")
            End If
            txtInterval.Text = txtChartSubTitle.Text
            txtChartSubTitle.Text = txtChartSubTitle.Text & "     Printed: " & Now.ToString(settings.getDisplayDateformat) & "   " & my.MySettings.Default.AccountName
            Me.Cursor = Cursors.Arrow

        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            Dim s As String = Me.Title & ",  Error - unable to load chart data"
            ErrorLog.WriteMsg(s, ex, False)
        End Try
    End Sub

#End Region

#Region " Production"

    ''' <summary>
    ''' Charts production rejects for the reject code selected in the combo box, which in this
    ''' category is bound to rows of reject codes. SelectedItem is therefore a DataRowView, whose
    ''' Code and CodeDescription make up the title. SelectedValue is the row's CodeID and is sent to
    ''' the service as the reject code: 0 for all codes, -1 for non-conforming production, otherwise
    ''' a single code.
    ''' </summary>
    Private Sub loadChartDataProduction(ByVal gl As glData)
        Try
            Me.Cursor = Cursors.Wait
            Me.chart1.Series.Clear()
            Dim dr As DataRowView = Me.cmbMainFilter.SelectedItem
            txtChart1Title.Text = "Production Rejects  " + dr.Item("Code") + " " + dr.Item("CodeDescription")

            Dim cn1 As IOperations = valrevio.globals2.ChannelFactoryOp.CreateChannel
            dtChartData = cn1.rptProductionTrends("", gl, "production_rejects_by_rejectcode", Me.cmbMainFilter.SelectedValue, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
            CType(cn1, IChannel).Close()

            ' The Completed series is drawn only for the non-conforming entry, and it is added
            ' before the two reject series.
            If Me.cmbMainFilter.SelectedValue = -1 Then
                Dim seriesCompleted As New LineSeries
                seriesCompleted.Title = "Completed"
                seriesCompleted.DataPointStyle = Me.Resources("LineDataPointBlue")
                seriesCompleted.DependentValueBinding = New System.Windows.Data.Binding("Completed")
                If Me.chk6Months.IsChecked = True Then
                    seriesCompleted.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesCompleted.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesCompleted.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesCompleted)
            End If

            Dim seriesBatch As New LineSeries
            seriesBatch.Title = "Reject Batch"
            seriesBatch.DataPointStyle = Me.Resources("LineDataPointGreen")
            seriesBatch.DependentValueBinding = New System.Windows.Data.Binding("RejectBatch")
            If Me.chk6Months.IsChecked = True Then
                seriesBatch.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else 'weekly
                seriesBatch.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            seriesBatch.ItemsSource = dtChartData.DefaultView
            chart1.Series.Add(seriesBatch)

            Dim seriesRejected As New ColumnSeries
            seriesRejected.Title = "Rejected"
            seriesRejected.DataPointStyle = Me.Resources("ColumnQuantityRejectedYellow")
            seriesRejected.DependentValueBinding = New System.Windows.Data.Binding("Rejected")
            If Me.chk6Months.IsChecked = True Then
                seriesRejected.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else 'weekly
                seriesRejected.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            seriesRejected.ItemsSource = dtChartData.DefaultView
            chart1.Series.Add(seriesRejected)


            If Me.chk6Months.IsChecked = False Then
                txtChartSubTitle.Text = "Week Ending: " & Me.DatePickerTransaction.SelectedDate.Value.ToString(settings.getDisplayDateformat)
            Else
                txtChartSubTitle.Text = fromDate.AddMonths(-5).ToString("MMMM yyyy") & " to " & tillDate.ToString("MMMM yyyy")
            End If
            txtInterval.Text = txtChartSubTitle.Text
            txtChartSubTitle.Text = txtChartSubTitle.Text & "     Printed: " & Now.ToString(settings.getDisplayDateformat) & "   " & my.MySettings.Default.AccountName
            Me.Cursor = Cursors.Arrow

        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            Dim s As String = Me.Title & ",  Error - unable to load chart data"
            ErrorLog.WriteMsg(s, ex, False)
        End Try

    End Sub

#End Region

#Region " Accounts Bank Data"

    ''' <summary>
    ''' Charts bank and credit card movements. The selected position plus one is the transaction
    ''' type sent to bankTrendsload, so position 3, Other Expenses, requests type 4. s1 is declared
    ''' outside the Try so the handler can abort the channel after a failure.
    ''' </summary>
    Private Sub loadChartDataBank(ByVal gl As glData)
        Dim s1 As IAccounts = Nothing
        Try
            Me.Cursor = Cursors.Wait
            Me.chart1.Series.Clear()
            txtChart1Title.Text = Me.cmbMainFilter.SelectedItem.ToString()

            Dim bParIn As Boolean = True
            Dim bParOut As Boolean = True
            s1 = valrevio.globals4.ChannelFactoryA.CreateChannel
            If cmbMainFilter.SelectedIndex = 0 Then
                dtChartData = s1.bankTrendsload(1, gl, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
            ElseIf cmbMainFilter.SelectedIndex = 1 Then
                dtChartData = s1.bankTrendsload(2, gl, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
            ElseIf cmbMainFilter.SelectedIndex = 2 Then
                dtChartData = s1.bankTrendsload(3, gl, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
            ElseIf cmbMainFilter.SelectedIndex = 3 Then
                dtChartData = s1.bankTrendsload(4, gl, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
            ElseIf cmbMainFilter.SelectedIndex = 4 Then
                dtChartData = s1.bankTrendsload(5, gl, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
            ElseIf cmbMainFilter.SelectedIndex = 5 Then
                dtChartData = s1.bankTrendsload(6, gl, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
            ElseIf cmbMainFilter.SelectedIndex = 6 Then
                dtChartData = s1.bankTrendsload(7, gl, Not Me.chk6Months.IsChecked, My.Settings.UserID, globals1.m_UserS)
            End If
            ' The channel is closed once, after whichever branch ran. If no branch matched,
            ' dtChartData still holds the table from the previous load.
            CType(s1, IChannel).Close()
            ' Even positions 0, 2 and 4 are incoming and show only PaidIn; odd positions 1, 3 and
            ' 5 are outgoing and show only PaidOut. Position 6 keeps both flags set and draws both
            ' series.
            bParIn = True
            bParOut = True
            If cmbMainFilter.SelectedIndex = 0 Then
                bParOut = False
            ElseIf cmbMainFilter.SelectedIndex = 1 Then
                bParIn = False
            ElseIf cmbMainFilter.SelectedIndex = 2 Then
                bParOut = False
            ElseIf cmbMainFilter.SelectedIndex = 3 Then
                bParIn = False
            ElseIf cmbMainFilter.SelectedIndex = 4 Then
                bParOut = False
            ElseIf cmbMainFilter.SelectedIndex = 5 Then
                bParIn = False
            End If
            If bParIn = True Then
                Dim SeriesIn As New ColumnSeries
                SeriesIn.Title = "Paid In " & my.MySettings.Default.CurrencySymbol
                SeriesIn.DataPointStyle = Me.Resources("ColumnDataPointYellowPaidIn")
                SeriesIn.DependentValueBinding = New System.Windows.Data.Binding("PaidIn")
                If Me.chk6Months.IsChecked = True Then
                    SeriesIn.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    SeriesIn.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                SeriesIn.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(SeriesIn)
            End If

            If bParOut = True Then
                Dim seriesOut As New ColumnSeries
                seriesOut.Title = "Paid Out  " & my.MySettings.Default.CurrencySymbol
                seriesOut.DataPointStyle = Me.Resources("ColumnDataPointBluePaidOut")
                seriesOut.DependentValueBinding = New System.Windows.Data.Binding("PaidOut")
                If Me.chk6Months.IsChecked = True Then
                    seriesOut.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else 'weekly
                    seriesOut.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                seriesOut.ItemsSource = dtChartData.DefaultView
                chart1.Series.Add(seriesOut)
            End If

            ' Same period subtitle and txtInterval handling as the other loaders, written after
            ' the series so a fetch failure skips it.
            If Me.chk6Months.IsChecked = False Then
                txtChartSubTitle.Text = "Week Ending: " & Me.DatePickerTransaction.SelectedDate.Value.ToString(settings.getDisplayDateformat)
            Else
                txtChartSubTitle.Text = fromDate.AddMonths(-5).ToString("MMMM yyyy") & " to " & tillDate.ToString("MMMM yyyy")
            End If
            txtInterval.Text = txtChartSubTitle.Text
            txtChartSubTitle.Text = txtChartSubTitle.Text & "     Printed: " & Now.ToString(settings.getDisplayDateformat) & "   " & my.MySettings.Default.AccountName
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            ' Aborting rather than closing avoids a second exception from a channel that may be
            ' faulted.
            If s1 IsNot Nothing Then CType(s1, IChannel).Abort()
            Dim s As String = Me.Title & ",  Error - unable to load chart data"
            ErrorLog.WriteMsg(s, ex, False)
        End Try

    End Sub

#End Region

#Region " Close"

    ''' <summary>
    ''' Saves the page's current choices each time it is unloaded.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        saveKeys()
    End Sub

    ''' <summary>
    ''' Writes the period mode and report position under the current user's Software key, in the
    ''' same subkey Page_Loaded reads. If the subkey exists it is updated; otherwise the application
    ''' key and this page's subkey are created first. Values are stored as strings such as "True"
    ''' and "4", which Convert reads back on load. Errors are swallowed so the registry can never
    ''' make unloading fail.
    ''' </summary>
    Private Sub saveKeys()
        Try
            Dim s As Int32 = m_rptType1
            Dim rk As Microsoft.Win32.RegistryKey
            Dim rk1 As Microsoft.Win32.RegistryKey
            Dim rk2 As Microsoft.Win32.RegistryKey
            'Save  settings here
            rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & "_" & s.ToString, True)
            If Not rk Is Nothing Then
                rk.SetValue("month", Me.chk6Months.IsChecked.ToString)
                ' An empty selection is stored as "-1"; Page_Loaded turns that back into the first
                ' report.
                rk.SetValue("mainfilter", Me.cmbMainFilter.SelectedIndex.ToString)
                rk.Close()
                Exit Sub
            End If
            rk1 = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
            ' CreateSubKey opens the key when it already exists, so this path also works when only
            ' the page's own subkey is missing.
            rk2 = rk1.CreateSubKey("Beltevex")
            rk = rk2.CreateSubKey(Me.Name & "_" & s.ToString)
            rk.SetValue("month", Me.chk6Months.IsChecked.ToString)
            rk.SetValue("mainfilter", Me.cmbMainFilter.SelectedIndex.ToString)
            rk.Close()
            rk2.Close()
            rk1.Close()
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
