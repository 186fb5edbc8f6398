' Shows an item's activity as a chart, a sale-prices grid and an order-lines grid, with the report
' type passed in deciding which tabs, chart choices and titles appear. The constructor hides tabs
' for non-sales reports, and Page_Loaded does the one-time setup: it fills the selectors, restores
' saved choices from the registry, picks an item and calls getItemSetUp. _chartLoadState is held
' at 0 during that setup so tab changes don't start loads, and loadPage then fills the selected
' tab. Copy, print and Excel export all read the shared m_dtRecords table, which leaving the page
' also checks for modified rows. Option Compare Text makes every string "=" below
' case-insensitive, so "Sales" matches "sales".
Option Compare Text
Imports gartara.serviceDataContracts
Imports pelrirex
Imports System.IO
Imports System.Windows
Imports System.Windows.Markup
Imports System.Data.SqlClient
Imports Neodynamic.WinControls.BarcodeProfessional
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Media
Partial Public Class ItemSalePricesPage
    Inherits System.Windows.Controls.Page

    Private _lastPage As Integer
    Private _pageCount As Integer

    Private dtIndex As New DataTable
    Private dsCatalog As New DataSet

    ''' <summary>
    ''' Shared by the clipboard, print and Excel exports and by HasUpdatedRow; every export reads it
    ''' whichever tab is selected.
    ''' </summary>
    Private m_dtRecords As New DataTable
    ''' <summary>
    ''' loadPage resets both counters to zero before loading any tab.
    ''' </summary>
    Private pagerowstartcount As Integer
    Private pagerowendcount As Integer
    Private AccountName As String = String.Empty

    ''' <summary>
    ''' Read once when the page is built; loadPage passes My.Settings.CurrencySymbol directly rather
    ''' than this field.
    ''' </summary>
    Private currencySymbol As String = My.Settings.CurrencySymbol
    Private rowspan As Integer = 12

    ''' <summary>
    ''' Both dates start at construction time; loadPage resets them to Now whenever resetDates is
    ''' True.
    ''' </summary>
    Private fromDate As Date = Now

    Private tillDate As Date = Now
    Private m_navigationService As System.Windows.Navigation.NavigationService
    Private m_SelectCustomer As Boolean = False
    ''' <summary>
    ''' Expected to be "production", "stockorders", "purchasing" or "sales"; any other value keeps
    ''' every tab visible, sets no title and adds no chart choices.
    ''' </summary>
    Private m_ChartTypeRpt As String = ""
    ''' <summary>
    ''' Filled only on the first load, since Page_Loaded skips setup when KeepAlive is True.
    ''' </summary>
    Private dtUoM As DataTable

    Public Sub New(ByVal itemNo As String, ByVal ChartTypeRpt As String)

        ' This call is required by the designer.
        m_ChartTypeRpt = ChartTypeRpt
        InitializeComponent()
        ' The three non-sales types leave only the graph tab and hide the account filter; the
        ' "sales" branch is empty, so sales keeps everything visible.
        If m_ChartTypeRpt = "production" Then
            Me.TabPageSalePrices.Visibility = System.Windows.Visibility.Collapsed
            TabPageLineNos.Visibility = System.Windows.Visibility.Collapsed
            btnSelectAccountFilter.Visibility = System.Windows.Visibility.Collapsed
        ElseIf m_ChartTypeRpt = "stockorders" Then
            Me.TabPageSalePrices.Visibility = System.Windows.Visibility.Collapsed
            TabPageLineNos.Visibility = System.Windows.Visibility.Collapsed
            btnSelectAccountFilter.Visibility = System.Windows.Visibility.Collapsed
        ElseIf m_ChartTypeRpt = "purchasing" Then
            Me.TabPageSalePrices.Visibility = System.Windows.Visibility.Collapsed
            TabPageLineNos.Visibility = System.Windows.Visibility.Collapsed
            btnSelectAccountFilter.Visibility = System.Windows.Visibility.Collapsed
        ElseIf m_ChartTypeRpt = "sales" Then

        End If
        ' Page_Loaded replaces an empty item number with a default, so an empty string is allowed
        ' here.
        txtSelectedItem.Text = itemNo
    End Sub

    ''' <summary>
    ''' Loaded fires again when the page is returned to; KeepAlive is set True before navigating to
    ''' item details, so on return the setup block is skipped and current selections and data are
    ''' kept.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)


        ' Restoring combo indexes and setting tab1.SelectedIndex would otherwise trigger
        ' tab1_SelectionChanged and loadPage before dates and the item are ready.
        _chartLoadState = 0 'locks dates recalculatons

        If m_ChartTypeRpt = "production" Then
            WindowTitle = ("Item Production Reports")
            Me.Title = WindowTitle
            Me.TabPageGraph.Focus()
            tab1.SelectedIndex = 0
        ElseIf m_ChartTypeRpt = "purchasing" Then
            WindowTitle = ("Item Purchasing Reports")
            Me.Title = WindowTitle
            Me.TabPageGraph.Focus()
            tab1.SelectedIndex = 0
        ElseIf m_ChartTypeRpt = "stockorders" Then
            WindowTitle = ("Item Stock Orders")
            Me.Title = WindowTitle
            Me.TabPageGraph.Focus()
            tab1.SelectedIndex = 0
        ElseIf m_ChartTypeRpt = "sales" Then
            WindowTitle = ("Item Activity")
            Me.Title = WindowTitle
            Me.TabPageGraph.Focus()
            tab1.SelectedIndex = 0
        End If

        If Me.KeepAlive = True Then
        Else
            Dim rk1 As Microsoft.Win32.RegistryKey
            statBarSettings()
            loadInvStat99()
            dtUoM = Functions1.ItemUOM()


            ' The key name combines the page name and report type, so each report type remembers
            ' its own selections; without the key the controls keep their defaults.
            rk1 = Microsoft.Win32.Registry.CurrentUser
            rk1 = rk1.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & "_" & Me.m_ChartTypeRpt.ToString, True)
            If rk1 Is Nothing Then

            Else

                ' Missing values default to 0, giving index 0 and unchecked boxes; the chart value
                ' is a position, so it depends on the order statBarSettings adds chart choices.
                Me.cmbCodes.SelectedIndex = System.Convert.ToInt32(rk1.GetValue("code", 0))
                Me.chkMonthInterval.IsChecked = System.Convert.ToBoolean(rk1.GetValue("month", 0))
                Me.chk6Months.IsChecked = System.Convert.ToBoolean(rk1.GetValue("6month", 0))
                Me.cmbItemUsageChart.SelectedIndex = System.Convert.ToInt32(rk1.GetValue("chart", 0))
                Me.cmbLineFilter.SelectedIndex = System.Convert.ToInt32(rk1.GetValue("lines", 0))




                rk1.Close()
            End If

            setDateFormat()
            setDateFormatChart()

            ' Dates are not restored from the registry; each first load starts from today.
            Me.DatePickerTransaction.SelectedDate = Now
            DatePickerTransactionChart.SelectedDate = Now
            ' Falls back to the first saved index entry, or "n.a." when that list is empty, only
            ' if the constructor got no item number.
            If cmbSearchIndex.Items.Count > 0 And txtSelectedItem.Text = "" Then
                txtSelectedItem.Text = cmbSearchIndex.Items(0)
            ElseIf cmbSearchIndex.Items.Count = 0 And txtSelectedItem.Text = "" Then
                txtSelectedItem.Text = "n.a."
            End If

            getItemSetUp(txtSelectedItem.Text)

        End If
        ' From here, tab changes load data.
        _chartLoadState = 1


        ' Hooking Navigating lets HasUpdatedRow veto leaving the page.
        m_navigationService = Me.NavigationService
        AddHandler m_navigationService.Navigating, AddressOf Me.NavigationService_Navigating
    End Sub

    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)



        If HasUpdatedRow() = MessageBoxResult.Cancel Then
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Stops at the first row in Modified state and returns the user's OK or Cancel from a single
    ''' prompt. It returns OK without prompting for an empty table or one with only added, deleted
    ''' or unchanged rows. Example: with five rows where row 2 is modified, the prompt appears at r
    ''' = 2 and no further rows are checked.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult


        If m_dtRecords.Rows.Count > 0 Then


            For r As Integer = 0 To m_dtRecords.Rows.Count - 1

                If m_dtRecords.Rows(r).RowState = DataRowState.Modified Then
                    Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl(), Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
                End If

            Next


        End If

        Return MessageBoxResult.OK
    End Function

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Passing True keeps the copied text on the clipboard after the application exits.
        Clipboard.SetDataObject(Strings2.TableToString(m_dtRecords, True), True)

    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        stdprint()
    End Sub
    ''' <summary>
    ''' Chooses headings by the selected tab's Name and prints a copy of m_dtRecords, so printing
    ''' cannot change the live table. An unrecognised tab name prints nothing.
    ''' </summary>
    Private Sub stdprint()
        Dim TabItem1 As TabItem, Tabname As String
        TabItem1 = tab1.SelectedItem
        Tabname = TabItem1.Name
        If Tabname = "TabPageSalePrices" Then

            Dim pdt As New PrintGrids
            pdt.SourceTable = m_dtRecords.Copy
            pdt.PrintDatatable(Me.Title, TabItem1.Header, txtSelectedItem.Text & "   " & txtSelectedItemDesc.Text, txtCaptionText.Text, False, True)
        ElseIf Tabname = "TabPageGraph" Then

            Dim pdt As New PrintGrids
            pdt.SourceTable = m_dtRecords.Copy
            pdt.PrintDatatable(Me.Title, TabItem1.Header, txtChart1Title.Text, txtChartSubTitle.Text, False, False)
        ElseIf Tabname = "TabPageLineNos" Then

            Dim pdt As New PrintGrids
            pdt.SourceTable = m_dtRecords.Copy
            pdt.PrintDatatable(Me.Title, cmbLineFilter.Text, txtSelectedItem.Text & "   " & txtSelectedItemDesc.Text, Strings1.DateInterval(txtInterval.Text), False, True)
        End If

    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        stdexcel()
    End Sub
    ''' <summary>
    ''' Exports m_dtRecords as it stands, whichever tab filled it.
    ''' </summary>
    Private Sub stdexcel()
        Dim cpEXCEL = New ExcelPrintData()
        cpEXCEL.CopyToExcel(m_dtRecords, "")
    End Sub

    ''' <summary>
    ''' Fills the chart selector for the report type. Errors are logged and swallowed, so the page
    ''' carries on with whatever items were added.
    ''' </summary>
    Private Sub statBarSettings()
        Try
            If m_ChartTypeRpt = "sales" Then
                cmbItemUsageChart.Items.Clear()

                cmbCodes.SelectedValuePath = "TypeID"
                cmbCodes.DisplayMemberPath = "Type"

                ' Sale price types are bound by TypeID and shown by Type.
                cmbCodes.ItemsSource = Functions1.SalePriceTypes().DefaultView
                cmbItemUsageChart.Items.Clear()

                ' The ten choices keep a fixed order because the registry stores the selected
                ' position, not the text.
                cmbItemUsageChart.Items.Add("Sales Order Entry by Value")
                cmbItemUsageChart.Items.Add("Sales Order Entry by Quantity")
                cmbItemUsageChart.Items.Add("Shipments Unit Prices")
                cmbItemUsageChart.Items.Add("Shipments by Value")
                cmbItemUsageChart.Items.Add("Shipments by Quantity")
                cmbItemUsageChart.Items.Add("Shipments Turn Around")
                cmbItemUsageChart.Items.Add("Orders Sourced from Stock")
                cmbItemUsageChart.Items.Add("Shipments Gross Profit")
                cmbItemUsageChart.Items.Add("Stock Value (Average Inventory Value)")
                cmbItemUsageChart.Items.Add("Stock Levels")

            ElseIf m_ChartTypeRpt = "purchasing" Then
                cmbItemUsageChart.Items.Add("Production and Purchasing by Quantity")
                cmbItemUsageChart.Items.Add("Production and Purchasing by Value")
            ElseIf m_ChartTypeRpt = "production" Then

                Dim dtr As DataRow
                Dim dtr1 As DataRow
                Dim dt1 As New DataTable

                ' A copy is changed so the table returned by ProductionRejectsCode is left without
                ' the two extra rows.
                dt1 = Functions1.ProductionRejectsCode().Copy

                ' Adds a CodeID 0 "All Reject Codes" row at the top and a CodeID -1 "Production
                ' Non-Conforming" row at the end. AcceptChanges leaves all rows Unchanged.
                dtr = dt1.NewRow()
                dtr("CodeID") = 0
                dtr("Code") = "  -  "
                dtr("CodeDescription") = "All Reject Codes"
                dt1.Rows.InsertAt(dtr, 0)
                dt1.AcceptChanges()
                dtr1 = dt1.NewRow()
                dtr1("CodeID") = -1
                dtr1("Code") = "  "
                dtr1("CodeDescription") = "Production Non-Conforming"
                dt1.Rows.Add(dtr1)
                dt1.AcceptChanges()

                Me.cmbItemUsageChart.SelectedValuePath = "CodeID"

                ' ItemsSource is cleared before Items.Clear because WPF throws when Items is
                ' changed while bound, and setting ItemsSource throws if Items still holds
                ' entries.
                Me.cmbItemUsageChart.ItemsSource = Nothing
                Me.cmbItemUsageChart.Items.Clear()
                Me.cmbItemUsageChart.ItemContainerStyle = Nothing
                Me.cmbItemUsageChart.ItemTemplate = Me.Resources("cmbRejectCodes1")
                Me.cmbItemUsageChart.ItemsSource = dt1.DefaultView
                Me.cmbItemUsageChart.SelectedIndex = 0


                tab1.SelectedIndex = 0
            ElseIf m_ChartTypeRpt = "stockorders" Then
                cmbItemUsageChart.Items.Clear()
                cmbItemUsageChart.Items.Add("Stock Orders Turn Around")
                cmbItemUsageChart.Items.Add("StockLevels vs Stock Orders")
                cmbItemUsageChart.Items.Add("StockLevels vs Orders")

            End If
        Catch ex As Exception
            Dim incidentMessage As String
            incidentMessage = Me.Title & "  Error - unable to apply settngs" & "  "
            ErrorLog.WriteMsg(incidentMessage, ex, False)
        End Try

    End Sub

    Private Sub btnHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        ' Every report type opens the sales index of the manual, in a non-modal window.
        Dim fm As New ManualWindow(UserManual.SalesIndex, Me.WindowTitle)
        fm.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        fm.Show()
    End Sub
    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Goes back through the journal when possible; otherwise a new dashboard is shown.
        If NavigationService.CanGoBack = True Then
            NavigationService.GoBack()
        Else
            Dim cpNav As System.Windows.Navigation.NavigationService
            Dim targetPage As DashboardPage

            cpNav = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
            targetPage = New DashboardPage
            cpNav.Navigate(targetPage)
        End If

    End Sub

    Private Sub cmbSelectionRequired_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' SelectionChanged bubbles, so without this a combo inside the tabs would reach
        ' tab1_SelectionChanged and reload the tab.
        e.Handled = True
    End Sub

    Private Sub MouseDown_HyperLinkItemNumberTextBox(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        Dim t1 As TextBox
        Dim cpNav As System.Windows.Navigation.NavigationService
        Dim targetPage As ItemDetailsPage
        ' e.Source is cast to TextBox, so this handler only works on TextBox elements.
        t1 = e.Source

        ' Keeps this instance in the journal so returning here skips the setup in Page_Loaded.
        Me.KeepAlive = True

        cpNav = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        targetPage = New ItemDetailsPage(txtSelectedItem.Text)
        cpNav.Navigate(targetPage)
        ' Marks the link as visited.
        t1.Foreground = Brushes.DarkRed
    End Sub

    Private Sub MouseEnterTextBox_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim t1 As TextBox
        t1 = e.Source
        t1.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeaveTextBox_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)

        Dim t1 As TextBox
        t1 = e.Source
        t1.TextDecorations = Nothing
    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)

        Dim t1 As TextBlock
        t1 = e.Source

        t1.TextDecorations = TextDecorations.Underline

    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)

        Dim t1 As TextBlock
        t1 = e.Source
        t1.TextDecorations = Nothing

    End Sub

    ''' <summary>
    ''' Reads one item number per line from a file named after the page and report type into the
    ''' search list. A missing file leaves the list unchanged. Read errors are logged and give
    ''' False.
    ''' </summary>
    Private Function loadInvStat99() As Boolean


        Try
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData & "\" & Me.Name & "_" & m_ChartTypeRpt & "_index99.txt") = True Then
                cmbSearchIndex.Items.Clear()
                ' The True argument lets the reader detect the encoding from a byte-order mark.
                Dim objReadFile As New StreamReader(filepaths.LocalUserProgramData & "\" & Me.Name & "_" & m_ChartTypeRpt.ToString & "_index99.txt", True)
                Do While objReadFile.Peek() <> -1
                    cmbSearchIndex.Items.Add(objReadFile.ReadLine())
                Loop
                objReadFile.Close()
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadSavedIndexFile(Me.Title), ex, False)
            Return False
        End Try
        Return True
    End Function

    Private Sub tab1_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        tab1.Focus()
        ' Ignores changes made during setup while _chartLoadState is 0.
        If _chartLoadState = 0 Then
            e.Handled = True
            Exit Sub
        End If
        Dim TabItem1 As TabItem, Tabname As String
        TabItem1 = tab1.SelectedItem
        txtCaptionText.Text = TabItem1.Header
        Tabname = TabItem1.Name
        ' resetDates is True, so switching tabs always starts again from the current date.
        loadPage(Tabname, True)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Loads one tab by name. The previous/next links show only for the line-numbers tab, and
    ''' loadPage does nothing while _chartLoadState is 0.
    ''' </summary>
    Private Sub loadPage(ByVal tabname As String, ByVal resetDates As Boolean)

        If _chartLoadState = 0 Then
            Exit Sub
        End If

        If resetDates = True Then
            fromDate = Now
            tillDate = Now
        End If

        txtPrevious.Visibility = Visibility.Collapsed
        txtNext.Visibility = Visibility.Collapsed

        If tabname = "TabPageSalePrices" Then

            ' Non-sales reports hide this tab, so nothing is loaded for it.
            If TabPageSalePrices.Visibility = System.Windows.Visibility.Collapsed Then
                Exit Sub
            End If
            txtInterval.Text = ""
            pagerowstartcount = 0
            pagerowendcount = 0
            Me.Cursor = System.Windows.Input.Cursors.Wait
            loadPrices()

            Me.Cursor = System.Windows.Input.Cursors.Arrow
        ElseIf tabname = "TabPageGraph" Then
            txtInterval.Text = ""
            pagerowstartcount = 0
            pagerowendcount = 0
            Me.Cursor = System.Windows.Input.Cursors.Wait
            setDateFormatChart()
            ' Reads the chart type from the combo's displayed text rather than its index.
            loadChartData(accountID, AccountName, My.Settings.CurrencySymbol, cmbItemUsageChart.Text)
            Me.Cursor = System.Windows.Input.Cursors.Arrow
        ElseIf tabname = "TabPageLineNos" Then
            txtPrevious.Visibility = Visibility.Visible
            txtNext.Visibility = Visibility.Visible
            setDateFormat()
            Dim glrecs1 As New gartara.serviceDataContracts.glData
            ' If DateInterval returns False, loading stops before the query and the cursor is left
            ' unchanged. Otherwise fromDate and tillDate give the range of the query and the
            ' caption below.
            If settings.DateInterval(DatePickerTransaction, glrecs1, System.Convert.ToBoolean(chkMonthInterval.IsChecked), fromDate, tillDate, False) = False Then
                Exit Sub
            End If
            pagerowstartcount = 0
            pagerowendcount = 0
            Me.Cursor = System.Windows.Input.Cursors.Wait
            getItemOrderLineDetailsDB(fromDate, tillDate, txtSelectedItem.Text)
            setContentLineNos()
            txtInterval.Text = Strings2.DateCaption(fromDate, tillDate)
            DatePickerTransaction.Focus()

            Me.Cursor = System.Windows.Input.Cursors.Arrow
        End If



    End Sub


End Class
