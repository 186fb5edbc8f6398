' Shows a paged, sortable grid of current order lines fetched from a remote operations service. It
' runs either for all items, filtered by plan, status, report type, entry date or a line-number
' search, or for one item number passed to the constructor. Every reload goes through loadPage,
' which picks a report type and filter ID from the cmbType index, calls loadCurrentOrders, redraws
' through setContent and setBody, and refreshes the summary in txtStock. The field lf is 0 while
' the code changes controls itself and 1 otherwise, and each selection or date handler returns
' early while it is 0, so only changes made by the user trigger a reload. Paging state lives in
' pagerowstartcount and pagerowendcount with rowspan rows per page, and link cells keep their
' dtRecords row index in Tag for the click handlers. The interval choice, the last date and up to
' 24 recent searches are saved on unload and restored on load, keyed by page name and by whether
' the page is in item mode.
Option Compare Text

Imports System.IO
Imports System.Printing
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Runtime.CompilerServices
Imports System.Data.Sql
Imports Microsoft.Win32
Imports System.Windows.Navigation
Imports System.ComponentModel
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps.Serialization
Imports System.ServiceModel
Imports gartara
Imports mireto
Imports pelrirex
Imports cs_functions
Imports dl_sp1

Partial Public Class ProdOrderStatPage
    ''' <summary>
    ''' Guard flag: Page_Loaded and chkMonthInterval_Click set it to 0 while they change controls,
    ''' and loadPage does the same while it reorders cmbItemNo. The SelectionChanged and
    ''' SelectedDateChanged handlers ignore events while it is 0.
    ''' </summary>
    Private lf As Integer = 0
    ''' <summary>
    ''' Rows of the last service call, replaced on each load and each sort. Printing, export, paging
    ''' and the link handlers all read it, the link handlers through row indexes stored in Tag.
    ''' </summary>
    Private dtRecords As New DataTable
    ''' <summary>
    ''' Passed to loadCurrentOrders on every load, so list mode sends an empty string and item mode
    ''' sends the item number.
    ''' </summary>
    Private m_ItemNo As String = ""
    ''' <summary>
    ''' Index of the first dtRecords row on the displayed page: set to 0 after loads and sorts, and
    ''' stepped by rowspan when paging. It goes to SetUpContentGrid together with pagerowendcount,
    ''' and setBody draws from the start row up to, but not including, the end row.
    ''' </summary>
    Private pagerowstartcount As Integer
    Private pagerowendcount As Integer
    ''' <summary>
    ''' Rows per page; the page count is the row count divided by this and rounded up, e.g. 31 rows
    ''' give 3 pages.
    ''' </summary>
    Private rowspan As Integer = 15
    ''' <summary>
    ''' Becomes True only after getItemSetUp receives at least one table for the item. It selects
    ''' item-mode captions, the print layout and the summary line, and it is part of the registry
    ''' key name, so item mode and list mode keep separate saved settings.
    ''' </summary>
    Private m_itemNoFilter As Boolean = False
    ''' <summary>
    ''' Reset to Now before most reloads and handed to settings.DateInterval with the picker when
    ''' the entry-date type is chosen.
    ''' </summary>
    Private fromDate As Date = Now()
    Private tillDate As Date = Now()
    ''' <summary>
    ''' Set as a side effect of getrptType and sent to the service next to the report type string.
    ''' </summary>
    Private FilterID As Integer = 0
    ''' <summary>
    ''' Item header data from ItemHeaderPlus: table 0 fills the item caption, and table 2 feeds the
    ''' stock summary in readOrderHeaderDetails1.
    ''' </summary>
    Private dsHdr As New DataSet
    ''' <summary>
    ''' A non-empty item number starts the page in item mode, though getItemSetUp clears the flag
    ''' again if its service call fails or returns no tables.
    ''' </summary>
    Sub New(ByVal itemno As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        m_ItemNo = itemno
        If m_ItemNo.Length > 0 Then
            m_itemNoFilter = True
        Else
            m_itemNoFilter = False
        End If
    End Sub
    ''' <summary>
    ''' Runs on every load, including when the user navigates back to the page. When KeepAlive was
    ''' set before navigating away, the page keeps its controls and rows and skips the reload.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        If KeepAlive = True Then
            Exit Sub
        End If

        ' Held at 0 until the end, so setting the combo indices and the picker date below fires no
        ' extra reloads; the single loadPage call at the end does the work.
        lf = 0
        ' Item mode fetches the item header, while list mode restores recent searches from file
        ' and adds the Search type. The rest of the code treats index 9 of cmbType as that search
        ' type.
        If m_ItemNo <> "" Then
            setfilterMode(True)
        Else
            ' read index 99
            loadInvStat99()

            ' The Contains check stops a second Search entry being added when the page loads
            ' again.
            If Not cmbType.Items.Contains("Search") Then
                cmbType.Items.Add("Search")
            End If
            setfilterMode(False)
        End If

        fromDate = Now
        tillDate = Now
        statBarSettings()

        ' Checked after setfilterMode because getItemSetUp may have cleared the flag, so a failed
        ' item lookup falls back to loading the status list.
        If m_itemNoFilter = False Then
            loadAttributes()
        End If

        Dim regKey As Microsoft.Win32.RegistryKey
        ' The key name uses the flag as it stands after the item lookup, which matches the name
        ' saveIndexes writes under. A missing key leaves the interval box unchanged and uses the
        ' current date.
        regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name & "_" & m_itemNoFilter.ToString, True)
        Dim wDate As DateTime
        If Not regKey Is Nothing Then
            ' month is stored as the text of a Boolean and read back with Convert.ToBoolean; when
            ' the value is missing, the default 0 gives False.
            chkMonthInterval.IsChecked = Convert.ToBoolean(regKey.GetValue("month", 0))
            wDate = Convert.ToDateTime(regKey.GetValue("datefilter", Now))
            regKey.Close()
        Else
            wDate = Now
        End If

        ' Called before the date is assigned, so the picker shows it in the day or month format
        ' chosen just above.
        setDateFormat()
        DatePickerTransaction.SelectedDate = wDate

        ' Item mode always starts on the first report type; the two checks below give the combos a
        ' first selection when none is set.
        If m_ItemNo <> "" Then
            cmbType.SelectedIndex = 0
        End If

        If cmbType.SelectedIndex < 0 Then
            cmbType.SelectedIndex = 0
        End If

        If cmbStatus.SelectedIndex < 0 Then
            cmbStatus.SelectedIndex = 0
        End If
        loadPage()
        ' From here on, user changes to the combos and to the date reload the page.
        lf = 1
    End Sub
    ''' <summary>
    ''' Switches the toolbar between item mode, which hides the status filter and shows the item
    ''' caption, and list mode. When cmbType has more than eight entries, item mode drops the entry
    ''' at index 8 and then looks up the item, which also decides m_itemNoFilter.
    ''' </summary>
    Private Sub setfilterMode(ByVal isitemFilter As Boolean)
        If isitemFilter Then
            If cmbType.Items.Count > 8 Then
                cmbType.Items.RemoveAt(8)
            End If
            lblFiler1.Text = "Plan"
            lblFiler2.Text = "Item: "

            cmbStatus.Visibility = Windows.Visibility.Collapsed
            txtSelectedItem.Visibility = Windows.Visibility.Visible
            sep1.Visibility = Windows.Visibility.Collapsed

            getItemSetUp(m_ItemNo)
        Else
            sep1.Visibility = Windows.Visibility.Visible
            lblFiler1.Text = "Plan Schedule "
            lblFiler2.Text = "Status "
            cmbStatus.Visibility = Windows.Visibility.Visible
            txtSelectedItem.Visibility = Windows.Visibility.Collapsed

        End If

    End Sub
    ''' <summary>
    ''' KeepAlive is set before navigating, so coming back to this page skips the reload in
    ''' Page_Loaded and keeps the current rows.
    ''' </summary>
    Private Sub MouseUp_NavItemNumber(sender As Object, e As MouseButtonEventArgs)
        KeepAlive = True
        Dim nextPage As New ItemDetailsPage(m_ItemNo)
        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        nav.Navigate(nextPage)
    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim tb As TextBlock = e.Source
        tb.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim tb As TextBlock = e.Source
        tb.TextDecorations = Nothing
    End Sub
    Private Sub statBarSettings()
    End Sub
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim frmHelp As New ManualWindow(UserManual.PurchasingIndex, WindowTitle)
        frmHelp.WindowStartupLocation = WindowStartupLocation.CenterScreen
        frmHelp.Show()
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        ' With no page to go back to, the main page opens in this window.
        If (NavigationService.CanGoBack) Then
            NavigationService.GoBack()
        Else
            Me.NavigationService.Navigate(New Uri("hmp_mnp.xaml", UriKind.Relative))
        End If
    End Sub
    ''' <summary>
    ''' Exports the whole dtRecords table, not only the page on screen.
    ''' </summary>
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim ep As New ExcelPrintData
        ep.CopyToExcel(dtRecords, "")
    End Sub
    ''' <summary>
    ''' Prints a copy of all rows, with captions that depend on the mode: item mode prints the type
    ''' filter, the interval and the txtStock summary, and list mode prints the plan and status
    ''' filters.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        If dtRecords.Rows.Count = 0 Then
            Exit Sub
        End If
        Dim ps As New PrintGrids
        ps.SourceTable = dtRecords.Copy
        Dim m_filterText As String = ""
        ' The default caption is the record count; list mode replaces it with the date interval
        ' when the picker is visible.
        Dim m_searchCaption As String = Strings1.RecordsFound(dtRecords.Rows.Count) & "   "

        If cmbRequiredPlan.SelectedIndex > 0 Then
            m_filterText = "    Plan Filter: " & cmbRequiredPlan.Text
        End If

        ' Index 0 of cmbStatus is the '*All Status*' row added in loadAttributes, so only a real
        ' status is named. Its text is read from the Status column of the bound row view.
        If cmbStatus.SelectedIndex > 0 Then
            Dim rowView As DataRowView = cmbStatus.SelectedItem
            If m_filterText.Length = 0 Then
                m_filterText = "    Filter Status: " & rowView("Status").ToString
            Else
                m_filterText = m_filterText & "    Status: " & rowView("Status").ToString
            End If

        End If

        If m_itemNoFilter Then
            m_searchCaption = "Lines Filter:  " & cmbType.Text
            If DatePickerTransaction.Visibility = Windows.Visibility.Visible Then
                m_searchCaption = m_searchCaption & "     " & txtInterval.Text
            End If
            ' MainCaption,SelectedItem,SearchedBy, StockCaption
            ps.PrintDatatable(Title, txtSelectedItem.Text, m_searchCaption, txtStock.Text, True, True, 5, 1)
        Else
            If DatePickerTransaction.Visibility = Windows.Visibility.Visible Then
                m_searchCaption = txtInterval.Text
            End If
            ps.PrintDatatable(Title, "Lines Filter:  " & cmbType.Text, m_searchCaption, m_filterText, True, True, 3, 4)
        End If

    End Sub
    ''' <summary>
    ''' Returns True when any row's Completed value is above zero and False for an empty table; on
    ''' False, setContent and setBody leave out the Completed column.
    ''' </summary>
    Private Function hasCompleted() As Boolean
        For i As Integer = 0 To dtRecords.Rows.Count - 1
            If Convert.ToInt32(dtRecords.Rows(i).Item("Completed")) > 0 Then
                Return True
            End If
        Next
        Return False
    End Function
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' Copies all rows as text, not only the current page; the second argument keeps the data
        ' on the clipboard after the program exits.
        Clipboard.SetDataObject(Strings2.TableToString(dtRecords, True), True)
    End Sub
    ''' <summary>
    ''' Binds cmbStatus to a copy of the shared status table with an extra first row, so the shared
    ''' table never gains the '*All Status*' row.
    ''' </summary>
    Private Sub loadAttributes()
        If m_itemNoFilter Then
            Exit Sub
        End If

        Dim dtStatus As New DataTable
        dtStatus = Functions1.StatusTable.Copy
        Dim newRow As DataRow = dtStatus.NewRow
        newRow("Status") = "*All Status*"
        ' StatusID 0 on the added row is the SelectedValue that loadCurrentOrders receives when no
        ' status is chosen.
        newRow("StatusID") = 0
        newRow("Display") = True
        newRow("UserUpdate") = False
        dtStatus.Rows.InsertAt(newRow, 0)

        cmbStatus.SelectedValuePath = "StatusID"
        cmbStatus.ItemsSource = dtStatus.DefaultView

    End Sub
    ''' <summary>
    ''' Loads the item header into dsHdr and fills the item caption; m_itemNoFilter ends True only
    ''' when the call succeeds and returns at least one table.
    ''' </summary>
    Private Sub getItemSetUp(ByVal itemno As String)
        m_itemNoFilter = False
        Dim wProxy As IOperations

        wProxy = ChannelFactoryOp.CreateChannel()
        Try
            dsHdr = wProxy.ItemHeaderPlus(itemno, My.Settings.UserID, m_UserS)
            ' The channel is closed after a good call and aborted after a failure, so either way
            ' the call leaves no open channel.
            CType(wProxy, ICommunicationObject).Close()
        Catch ex As Exception
            ' m_itemNoFilter stays False, as when the item is not found.
            CType(wProxy, ICommunicationObject).Abort()
            Dim msg As String = Title & " , " & "Error  - unable to load item details"
            WriteMsg(msg, ex, False)
            Exit Sub
        End Try

        ' The flag turns True whenever any table arrives, even when the first table does not hold
        ' exactly one row. The caption is filled only for exactly one row, and a discontinued item
        ' shows yellow with a Discontinued tooltip.
        If dsHdr.Tables.Count >= 1 Then
            If dsHdr.Tables(0).Rows.Count = 1 Then
                itemno = dsHdr.Tables(0).Rows(0).Item("ItemNumber").ToString

                txtSelectedItem.ToolTip = Strings1.RecordFound
                txtSelectedItem.Text = dsHdr.Tables(0).Rows(0).Item("ItemNumber").ToString & "    " & dsHdr.Tables(0).Rows(0).Item("ItemDesc").ToString
                If Convert.ToBoolean(dsHdr.Tables(0).Rows(0).Item("Discontinued")) Then
                    txtSelectedItem.Background = Brushes.Yellow
                    txtSelectedItem.ToolTip = "Discontinued"
                Else
                    txtSelectedItem.Background = Brushes.Transparent
                End If
            End If

            m_itemNoFilter = True
        Else
            ' With no tables, the raw item number is shown in yellow with the not-found tooltip,
            ' and m_itemNoFilter stays False.
            txtSelectedItem.Text = itemno
            txtSelectedItem.Background = Brushes.Yellow
            txtSelectedItem.ToolTip = Strings1.RecordNotFound
        End If

    End Sub
    Private Sub readOrderHeaderDetails1()
        ' headers or order is in datasource  object
        ' read the current status at the bottom of the grid
        Try
            ' Starts from the not-found state. If dsHdr has fewer than three tables, the lookup
            ' below throws, the catch logs it, and this text stays.
            txtStock.Inlines.Clear()
            txtStock.Background = Brushes.Yellow
            txtStock.Text = "No order details found"
            If dsHdr.Tables(2).Rows.Count > 0 Then
                txtStock.Text = ""
                txtStock.Background = Brushes.Transparent
                ' Values come from the first row of table 2; the On Order figure is SO plus BO.
                Dim dBO As Decimal = Convert.ToDecimal(dsHdr.Tables(2).Rows(0)("BO"))
                Dim dCR As Decimal = Convert.ToDecimal(dsHdr.Tables(2).Rows(0)("cReq"))
                Dim dSO As Decimal = Convert.ToDecimal(dsHdr.Tables(2).Rows(0)("SO"))
                Dim dRQ As Decimal = Convert.ToDecimal(dsHdr.Tables(2).Rows(0)("Req"))
                Dim dOnOrd As Decimal = Decimal.Add(dSO, dBO)

                Dim Run1 As Run = New Run("On Order  ")
                Run1.FontWeight = FontWeights.Bold
                Run1.Foreground = Brushes.Black
                Dim Run1b As Run = New Run(dOnOrd.ToString("N0"))
                Run1b.Foreground = Brushes.Black

                txtStock.Inlines.Add(Run1)
                txtStock.Inlines.Add(Run1b)

                Dim Run2 As Run = New Run("     Required  ")
                Run2.FontWeight = FontWeights.Bold

                Dim Run2b As Run = New Run(dRQ.ToString("N0"))
                Run2b.Foreground = Brushes.Black

                txtStock.Inlines.Add(Run2)
                txtStock.Inlines.Add(Run2b)

                ' The balance is BO minus cReq plus TSINV plus SO minus Req, computed late-bound
                ' as Object. E.g. BO 10, cReq 4, TSINV 5, SO 3 and Req 20 give -6, shown in red as
                ' ' (-6) ', while a balance of 2 shows in gray as ' (+2) '.
                Dim balStock As Object = Decimal.Subtract(dBO, dCR) + dsHdr.Tables(2).Rows(0)("TSINV") + dsHdr.Tables(2).Rows(0)("SO") - dsHdr.Tables(2).Rows(0)("Req")

                Dim run3 As New Run
                If balStock < 0 Then
                    run3.Text = " (" & Convert.ToDecimal(balStock).ToString("N0") & ") "
                    run3.Foreground = Brushes.Red
                Else
                    run3.Text = " (+" & Convert.ToDecimal(balStock).ToString("N0") & ") "
                    run3.Foreground = Brushes.Gray
                End If

                txtStock.Inlines.Add(run3)

                txtStock.ToolTip = "Current orders " & txtSelectedItem.Text

            End If

        Catch ex As Exception
            Dim msg As String = Title & " , " & "Error  - unable to read status details  "
            WriteMsg(msg, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' The date change can come from the picker, from the day and month buttons, or from
    ''' Page_Loaded; it reloads only after loading has finished.
    ''' </summary>
    Private Sub DatePickerTransaction_SelectedDateChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If

        DatePickerTransaction.IsEnabled = True

        loadPage()

        e.Handled = True

    End Sub
    Private Sub btnPreviousDay_Click(sender As Object, e As RoutedEventArgs)
        ' remove automatic disabling of datepicker
        DatePickerTransaction.IsEnabled = True
        If chkMonthInterval.IsChecked <> True Then
            ' Setting SelectedDate raises SelectedDateChanged, which does the reload, so these
            ' buttons never call loadPage themselves.
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(-1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(-1)
        End If

    End Sub
    Private Sub btnNextDay_Click(sender As Object, e As RoutedEventArgs)
        DatePickerTransaction.IsEnabled = True
        If chkMonthInterval.IsChecked <> True Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(1)
        End If
    End Sub
    Private Sub chkMonthInterval_Click(sender As Object, e As RoutedEventArgs)
        ' lf stays 0 while the date is cleared and set again, so neither change reloads; the
        ' single reload runs at the end with the new interval.
        lf = 0
        setDateFormat()
        Dim tdate As Date
        tdate = DatePickerTransaction.SelectedDate.Value
        ' Clearing and then restoring the same value makes SelectedDate actually change twice,
        ' which assigning the unchanged date alone would not do.
        DatePickerTransaction.SelectedDate = Nothing
        DatePickerTransaction.SelectedDate = tdate
        lf = 1
        loadPage()
    End Sub
    ''' <summary>
    ''' Sets the first method parameter of the strFormat2 data provider to the date format: the
    ''' settings display format in day mode, or month name and year in month mode. Refresh then
    ''' re-runs the provider so its bindings pick up the new format.
    ''' </summary>
    Private Sub setDateFormat()
        Dim objOPR As Windows.Data.ObjectDataProvider
        objOPR = CType(Resources("strFormat2"), System.Windows.Data.ObjectDataProvider)
        If chkMonthInterval.IsChecked <> True Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"
            objOPR.MethodParameters(0) = settings.getDisplayDateformat
        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"
            objOPR.MethodParameters(0) = "MMMM  yyyy"
        End If
        objOPR.Refresh()

    End Sub
    ''' <summary>
    ''' Shows the controls each report type needs. Types below 8 hide the date and search controls,
    ''' type 8 shows the date picker and interval buttons, and type 9 hides the plan and status
    ''' filters and shows the search box. The list-mode filters are made visible first, so moving
    ''' away from type 9 restores them.
    ''' </summary>
    Private Sub setToolBarDateFilter()
        If m_itemNoFilter = False Then
            lblFiler1.Visibility = Windows.Visibility.Visible
            cmbRequiredPlan.Visibility = Windows.Visibility.Visible
            lblFiler2.Visibility = Windows.Visibility.Visible
            cmbStatus.Visibility = Windows.Visibility.Visible
            sep1.Visibility = Windows.Visibility.Visible
        End If
        txtInterval.Text = ""
        If cmbType.SelectedIndex < 8 Then
            ' not weekly filter
            cmbItemNo.Visibility = Windows.Visibility.Collapsed
            chkMonthInterval.Visibility = Windows.Visibility.Collapsed
            DatePickerTransaction.Visibility = Windows.Visibility.Collapsed
            btnPreviousDay.Visibility = Windows.Visibility.Collapsed
            btnNextDay.Visibility = Windows.Visibility.Collapsed
        ElseIf cmbType.SelectedIndex = 8 Then
            cmbItemNo.Visibility = Windows.Visibility.Collapsed
            chkMonthInterval.Visibility = Windows.Visibility.Visible
            DatePickerTransaction.Visibility = Windows.Visibility.Visible
            btnPreviousDay.Visibility = Windows.Visibility.Visible
            btnNextDay.Visibility = Windows.Visibility.Visible

        ElseIf cmbType.SelectedIndex = 9 Then
            ' Hidden rather than Collapsed keeps the space these controls take in the toolbar.
            lblFiler1.Visibility = Windows.Visibility.Hidden
            cmbRequiredPlan.Visibility = Windows.Visibility.Hidden
            lblFiler2.Visibility = Windows.Visibility.Hidden
            cmbStatus.Visibility = Windows.Visibility.Hidden
            sep1.Visibility = Windows.Visibility.Hidden

            cmbItemNo.Visibility = Windows.Visibility.Visible
            chkMonthInterval.Visibility = Windows.Visibility.Collapsed
            DatePickerTransaction.Visibility = Windows.Visibility.Collapsed
            btnPreviousDay.Visibility = Windows.Visibility.Collapsed
            btnNextDay.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub
    ''' <summary>
    ''' Fills cmbItemNo from the per-page index99 file in the user's program data folder. A missing
    ''' file leaves the list as it is, and a read error is logged and returns False.
    ''' </summary>
    Private Function loadInvStat99() As Boolean
        Try
            If My.Computer.FileSystem.FileExists(LocalUserProgramData() & "\" & Name & "__index99.txt") Then
                cmbItemNo.Items.Clear()
                ' The reader detects the encoding from a byte order mark, and each line becomes
                ' one list entry.
                Dim tr As New IO.StreamReader(LocalUserProgramData() & "\" & Name & "__index99.txt", True)
                Do While tr.Peek <> -1
                    cmbItemNo.Items.Add(tr.ReadLine)
                Loop
                tr.Close()
            End If
        Catch ex As Exception
            WriteMsg(StringsE.UnableToReadSavedIndexFile(Title), ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Enter runs a search with the typed text rather than with a list entry.
    ''' </summary>
    Private Sub cmbItemNo_Keydown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Return Then
            'reset get values
            loadPage(cmbItemNo.Text)
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Skipped while lf is 0, which covers loadPage reordering the list after a successful search.
    ''' </summary>
    Private Sub cmbItemNo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If
        loadPage(CType(cmbItemNo.SelectedItem, String))
        e.Handled = True

    End Sub
    ''' <summary>
    ''' Removes every copy of searchStr by calling itself until the list no longer contains it, and
    ''' always returns True.
    ''' </summary>
    Private Function removeItemSearchValue(ByVal searchStr As String) As Boolean
        If cmbItemNo.Items.Contains(searchStr) Then
            cmbItemNo.Items.Remove(searchStr)
            removeItemSearchValue(searchStr)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Only item mode hands its item number to the report page.
    ''' </summary>
    Private Sub btnViewBatchReport_Click(sender As Object, e As RoutedEventArgs)
        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        Dim prodorderrep As New StockOrderPage(False, False)
        If m_itemNoFilter = True Then
            prodorderrep.m_ItemNumber = m_ItemNo
        End If

        nav.Navigate(prodorderrep)
    End Sub
    ''' <summary>
    ''' Clears KeepAlive, and in item mode fetches the item header again so the stock summary uses
    ''' fresh data before the rows reload.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = False

        fromDate = Now
        tillDate = Now

        If m_itemNoFilter Then
            getItemSetUp(m_ItemNo)
        End If
        loadPage()

    End Sub
    ''' <summary>
    ''' Reloads dtRecords for the current filters and redraws the grid. AlternateLineNoSearch is
    ''' used only by type 9; when it is empty, the newest saved search is used instead.
    ''' </summary>
    Private Sub loadPage(Optional ByVal AlternateLineNoSearch As String = "")

        Try
            setToolBarDateFilter()

            ' For every type except entry date, the old rows are cleared and an empty grid is
            ' shown before the service call.
            If cmbType.SelectedIndex <> 8 Then
                dtRecords.Clear()
                setContent()
                setCaptionText()
            End If
            Dim DtRange = New serviceDataContracts.glData
            ' Types below 8 send the current time as both ends of the range. Type 8 has
            ' settings.DateInterval derive the range from the picker and the day or month choice,
            ' and the load stops if that returns False.
            If cmbType.SelectedIndex < 8 Then
                DtRange.fromDate = Now
                DtRange.tillDate = Now
            ElseIf cmbType.SelectedIndex = 8 Then
                If settings.DateInterval(DatePickerTransaction, DtRange, Convert.ToBoolean(chkMonthInterval.IsChecked), fromDate, tillDate, False) = False Then
                    Exit Sub
                End If
            ElseIf cmbType.SelectedIndex = 9 Then
                ' With no value passed, the first list entry, which is the most recent successful
                ' search, is used; an empty list stops the load with a message.
                If AlternateLineNoSearch.Length = 0 Then
                    If cmbItemNo.Items.Count > 0 Then
                        AlternateLineNoSearch = cmbItemNo.Items.Item(0)
                    End If
                    If AlternateLineNoSearch.Length = 0 Then
                        MessageBox.Show("Search value required", Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                        Exit Sub
                    End If
                End If

                ' A one-character value, e.g. '7', is refused before the service call.
                If AlternateLineNoSearch.Length < 2 Then
                    MessageBox.Show("Search value must be atleast 2 characters", Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                    Exit Sub
                End If
            End If

            Me.Cursor = Cursors.Wait
            Dim wproxy As IOperations
            wproxy = ChannelFactoryOp.CreateChannel()
            ' Arguments are evaluated left to right, so getrptType runs and sets FilterID before
            ' FilterID itself is read for the next argument.
            dtRecords = wproxy.loadCurrentOrders(m_ItemNo, cmbRequiredPlan.SelectedIndex, cmbStatus.SelectedValue, getrptType, FilterID, DtRange, AlternateLineNoSearch, My.Settings.UserID, m_UserS)
            CType(wproxy, ICommunicationObject).Close()
            ' JobNoID is marked hidden but stays in the table, where HyperLinkforJobNo_MouseUp
            ' reads it.
            dtRecords.Columns("JobNoID").ColumnMapping = MappingType.Hidden
            ' In item mode the summary line comes from readTypeFilter1, and setCaptionText returns
            ' early.
            If m_itemNoFilter Then
                readTypeFilter1()
            End If

            Me.Cursor = Cursors.Arrow
            ' Both counts are reset so the new rows open on the first page.
            pagerowstartcount = 0
            pagerowendcount = 0
            setContent()
            If cmbType.SelectedIndex = 8 Then
                txtInterval.Text = Strings1.DateInterval(DateCaption(DtRange.fromDate, DtRange.tillDate))
            End If

            ' Only a search that found rows moves to the top of the history. lf is 0 meanwhile, so
            ' changing the list does not start another search.
            If AlternateLineNoSearch.Length > 0 And dtRecords.Rows.Count > 0 And cmbType.SelectedIndex = 9 Then
                lf = 0
                ' Earlier copies are removed first, so the list holds each value once, newest
                ' first.
                removeItemSearchValue(AlternateLineNoSearch)
                cmbItemNo.Items.Insert(0, AlternateLineNoSearch)
                lf = 1
            End If

            setCaptionText()
        Catch ex As Exception
            Dim msg As String = Title & " , " & "Error  - unable to load data"
            WriteMsg(msg, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the list-mode summary. For types below 8 it shows the count of lines whose Required
    ''' date has passed and their summed lateness in days; for type 9 it shows the search result
    ''' line.
    ''' </summary>
    Private Sub setCaptionText()
        If m_itemNoFilter = True Then
            Exit Sub
        End If
        txtStock.Text = ""
        Dim lateCount As Integer
        Dim latenessval As Decimal
        If cmbType.SelectedIndex < 8 Then
            Dim loopstart As Integer = 0

            For i As Integer = loopstart To dtRecords.Rows.Count - 1
                ' Each Required value is parsed as a date, and a row counts as late when that date
                ' is before Now.
                Dim dtRequired As Date = Date.Parse(dtRecords.Rows(i).Item("Required"))

                If DateTime.Compare(dtRequired, Now) < 0 Then
                    'late
                    Dim validated As TimeSpan = Now - dtRequired
                    latenessval += validated.TotalMinutes
                    lateCount += 1
                End If
            Next

            Dim Run1 As Run = New Run("Lines Late: ")
            Run1.FontWeight = FontWeights.DemiBold
            Run1.Foreground = Brushes.Black
            Dim Run1b As Run = New Run(lateCount.ToString("N0"))
            Run1b.Foreground = Brushes.Black

            Dim Run3 As Run = New Run("     Lateness Sum: ")
            Run3.FontWeight = FontWeights.DemiBold
            Run3.Foreground = Brushes.Black
            ' Lateness is summed in minutes and divided by 1440; e.g. lines late by 720 and 2160
            ' minutes give 2880 / 1440 = 2.00 days.
            Dim Run3b As Run = New Run(Convert.ToDecimal(latenessval / 1440).ToString("N2") & " days")
            Run3b.Foreground = Brushes.Black

            txtStock.Inlines.Add(Run1)
            txtStock.Inlines.Add(Run1b)

            txtStock.Inlines.Add(Run3)
            txtStock.Inlines.Add(Run3b)
        ElseIf cmbType.SelectedIndex = 8 Then
            txtStock.Text = ""
        ElseIf cmbType.SelectedIndex = 9 Then
            'search
            If dtRecords.Rows.Count > 0 Then
                ' After a successful search, the first list entry is the value just searched.
                txtInterval.Text = "Current Search: " & cmbItemNo.Items.Item(0).ToString
            Else
                txtInterval.Text = Strings1.RecordNotFound & ": " & cmbItemNo.Text
            End If
        End If

    End Sub
    ''' <summary>
    ''' Maps the cmbType index to the report type string for loadCurrentOrders and sets FilterID as
    ''' a side effect. E.g. index 5 gives 'ordersourceid' with FilterID 201, and index 2 gives
    ''' 'buildbuy' with 1. Any index outside 0 to 9 returns 'n.a.' with FilterID -1.
    ''' </summary>
    Private Function getrptType() As String
        FilterID = -1
        If cmbType.SelectedIndex = 0 Then
            FilterID = -1
            Return "all_orders"
        ElseIf cmbType.SelectedIndex = 1 Then
            FilterID = 0
            Return "buildbuy"
        ElseIf cmbType.SelectedIndex = 2 Then
            FilterID = 1
            Return "buildbuy"
        ElseIf cmbType.SelectedIndex = 3 Then
            FilterID = 1
            Return "nonstock"
        ElseIf cmbType.SelectedIndex = 4 Then
            FilterID = 100
            Return "ordersourceid"
        ElseIf cmbType.SelectedIndex = 5 Then
            FilterID = 201
            Return "ordersourceid"
        ElseIf cmbType.SelectedIndex = 6 Then
            FilterID = 200
            Return "ordersourceid"
        ElseIf cmbType.SelectedIndex = 7 Then
            ' all purchased
            FilterID = 200
            Return "ordersourceid_allback"
        ElseIf cmbType.SelectedIndex = 8 Then
            ' entery date
            FilterID = -1
            Return "entry_date"
        ElseIf cmbType.SelectedIndex = 9 Then
            FilterID = -1
            'ordersource Purchased 200, Assembled 201, built by 0 buy by 1
            Return "lineno_search"
        End If
        Return "n.a."
    End Function
    ''' <summary>
    ''' Plan, status and type changes all reset the date fields and reload, but only once loading
    ''' has finished.
    ''' </summary>
    Private Sub cmbRequiredByPlan_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If

        fromDate = Now
        tillDate = Now

        loadPage()
        e.Handled = True
    End Sub
    Private Sub cmbStatus_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If

        fromDate = Now
        tillDate = Now

        loadPage()
        e.Handled = True
    End Sub
    Private Sub cmbType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If

        fromDate = Now
        tillDate = Now

        loadPage()
        e.Handled = True

    End Sub
    ''' <summary>
    ''' Item-mode summary: type 0 shows the stock figures from dsHdr, and other types show totals
    ''' summed over the loaded rows.
    ''' </summary>
    Private Sub readTypeFilter1()
        If cmbType.SelectedIndex = 0 Then
            readOrderHeaderDetails1()
        Else
            txtStock.Inlines.Clear()
            Dim ctr As Integer = 0
            Dim Allcompleted As Integer = 0

            ' Allcompleted accumulates OnOrder and ctr accumulates Completed; the Completed total
            ' is shown only when it is above zero.
            For i As Integer = 0 To dtRecords.Rows.Count - 1
                Allcompleted += dtRecords.Rows(i).Item("OnOrder")
                ctr += dtRecords.Rows(i).Item("Completed")
            Next

            Dim Run1 As Run = New Run("On Order: ")
            Dim Run1b As Run = New Run(Convert.ToDecimal(Allcompleted).ToString("N0"))
            Run1b.Foreground = Brushes.DarkBlue
            txtStock.Inlines.Add(Run1)
            txtStock.Inlines.Add(Run1b)

            If ctr > 0 Then
                Dim Run2 As Run = New Run("     Completed: ")
                Dim Run2b As Run = New Run(Convert.ToDecimal(ctr).ToString("N0"))
                Run2b.Foreground = Brushes.DarkBlue

                txtStock.Inlines.Add(Run2)
                txtStock.Inlines.Add(Run2b)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Jumps to the last page: e.g. 31 rows with rowspan 15 give Ceiling(2.07) = 3 pages, index 2
    ''' and start row 30. With no rows the start becomes -15, and setBody then draws nothing.
    ''' </summary>
    Private Sub MouseUp_NavEndPage(sender As Object, e As MouseButtonEventArgs)
        Dim c As Integer = Math.Ceiling(dtRecords.Rows.Count / rowspan).ToString
        c = c - 1 'index begins at 0
        pagerowstartcount = rowspan * c
        setContent()
        e.Handled = True

    End Sub
    ''' <summary>
    ''' Goes to the typed page number, capped at the last page; e.g. 7 with 31 rows becomes page 3
    ''' with start row 30. An empty table leaves the page unchanged.
    ''' </summary>
    Private Sub lblCurrentPage_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Return Then
            If isWholeNumber.valid(lblCurrentPage.Text) Then
                If dtRecords.Rows.Count = 0 Then
                    Exit Sub
                End If

                Dim l_page As Integer = CInt(lblCurrentPage.Text)

                If l_page > Math.Ceiling(dtRecords.Rows.Count / rowspan) Then
                    l_page = Math.Ceiling(dtRecords.Rows.Count / rowspan)
                End If
                l_page = l_page - 1 'index begins at 0
                pagerowstartcount = rowspan * l_page
                setContent()

                e.Handled = True
            End If
        End If

    End Sub
    ''' <summary>
    ''' Lays out the page: SetUpContentGrid receives the paging state and the row count, then this
    ''' method adds the column definitions, header row 0, a divider in row 1, and setBody's rows
    ''' from row 2. The column loops stop at Count - 2, so the last column of dtRecords gets no
    ''' definition, header or cells.
    ''' </summary>
    Private Sub setContent()
        SetUpContentGrid(dg1, rowspan, pagerowstartcount, pagerowendcount, dtRecords.Rows.Count, txtRowCount, lblCurrentPage, lblPageCount, hypNext, hypPrevious)
        Dim ColDefinition As ColumnDefinition
        Dim columncount As Integer = 2
        Dim colspan As Integer = 2
        ' Computed once per redraw and shared with setBody, so the header and the cells agree on
        ' whether Completed is shown.
        Dim hasComp As Boolean = hasCompleted()
        ' List mode gives Description the spare width and sets minimum widths for LineNo and
        ' Acknowledged. Item mode shares the width by star, with Acknowledged three times as wide
        ' as the others.
        If m_ItemNo = "" Then
            'Create column definitions
            For c = 0 To dtRecords.Columns.Count - columncount
                ' colspan starts at 2 and grows by one per column, so N table columns give N - 1
                ' definitions and a colspan of N + 1; e.g. 10 columns give 9 and 11.
                colspan += 1
                ColDefinition = New ColumnDefinition
                If dtRecords.Columns(c).ColumnName = "Description" Then
                    ColDefinition.Width = New GridLength(1, GridUnitType.Star)
                    dg1.ColumnDefinitions.Add(ColDefinition)
                ElseIf dtRecords.Columns(c).ColumnName = "LineNo" Then
                    ColDefinition.Width = New GridLength(1, GridUnitType.Auto)
                    ColDefinition.MinWidth = 100
                    dg1.ColumnDefinitions.Add(ColDefinition)
                ElseIf dtRecords.Columns(c).ColumnName = "ParentItem" Then
                    ColDefinition.Width = New GridLength(1, GridUnitType.Auto)
                    dg1.ColumnDefinitions.Add(ColDefinition)
                ElseIf dtRecords.Columns(c).ColumnName = "Source" Then
                    ColDefinition.Width = New GridLength(1, GridUnitType.Auto)
                    dg1.ColumnDefinitions.Add(ColDefinition)
                ElseIf dtRecords.Columns(c).ColumnName = "Acknowledged" Then
                    ColDefinition.Width = New GridLength(1, GridUnitType.Auto)
                    ColDefinition.MinWidth = 120
                    dg1.ColumnDefinitions.Add(ColDefinition)
                Else
                    ColDefinition.Width = New GridLength(1, GridUnitType.Auto)
                    dg1.ColumnDefinitions.Add(ColDefinition)
                End If
            Next
        Else
            For c = 0 To dtRecords.Columns.Count - columncount
                ColDefinition = New ColumnDefinition
                colspan += 1
                If dtRecords.Columns(c).ColumnName = "Acknowledged" Then
                    ColDefinition.Width = New GridLength(3, GridUnitType.Star)
                    dg1.ColumnDefinitions.Add(ColDefinition)
                Else
                    ColDefinition.Width = New GridLength(1, GridUnitType.Star)
                    dg1.ColumnDefinitions.Add(ColDefinition)
                End If

            Next
        End If

        'Column header
        For c = 0 To dtRecords.Columns.Count - columncount
            ' Completed gets a header only when some row has a positive value, OnOrder gets a
            ' centred header, and every other column gets a left-aligned header.
            If dtRecords.Columns(c).ColumnName.ToString = "Completed" And hasComp Then
                dg1.Children.Add(getColHeaderTextblock(0, c, setMiddleSpace(dtRecords.Columns(c).ColumnName.ToString), True, setMiddleSpace(dtRecords.Columns(c).ColumnName.ToString), True))
            ElseIf dtRecords.Columns(c).ColumnName.ToString = "OnOrder" Then
                dg1.Children.Add(getColHeaderTextblock(0, c, setMiddleSpace(dtRecords.Columns(c).ColumnName.ToString), True, setMiddleSpace(dtRecords.Columns(c).ColumnName.ToString), True))
            ElseIf dtRecords.Columns(c).ColumnName.ToString <> "Completed" Then
                dg1.Children.Add(getColHeaderTextblock(0, c, setMiddleSpace(dtRecords.Columns(c).ColumnName.ToString), True, setMiddleSpace(dtRecords.Columns(c).ColumnName.ToString)))
            End If
        Next
        'Create Break between splited caption (Searched for... & Filtered...)  with the details
        Dim rectangle2 As Rectangle = New Rectangle
        rectangle2.HorizontalAlignment = HorizontalAlignment.Stretch
        rectangle2.Stroke = Brushes.DarkGray
        rectangle2.StrokeThickness = 2
        ' Row 1 holds the divider because setBody starts its rows at 2.
        Grid.SetRow(rectangle2, 1) 'Table Row
        Grid.SetColumn(rectangle2, 0) 'Table Column
        Grid.SetColumnSpan(rectangle2, colspan) 'Table Column
        dg1.Children.Add(rectangle2)

        setBody(columncount, colspan, hasComp)
    End Sub
    ''' <summary>
    ''' Draws the rows from pagerowstartcount to pagerowendcount - 1 into grid rows counting from 2,
    ''' alternating two background elements by even and odd grid row. Nothing is drawn when the
    ''' start is negative or equals the end.
    ''' </summary>
    Private Sub setBody(ByVal columnoffset As Integer, ByVal colspan As Integer, ByVal hasComp As Boolean)
        If pagerowstartcount < 0 Then
            Exit Sub
        End If
        If pagerowstartcount = pagerowendcount Then
            Exit Sub
        End If

        Dim r As Integer = 2
        For rowCtr As Integer = pagerowstartcount To pagerowendcount - 1

            If r Mod 2 = 0 Then
                dg1.Children.Add(RGrid.StackPanel(r, 0, colspan))
            Else
                dg1.Children.Add(RGrid.Border(r, 0, colspan))
            End If
            For c = 0 To dtRecords.Columns.Count - columnoffset
                If dtRecords.Columns(c).ColumnName = "Required" Then
                    ' Required goes to ContentTextblockOrderLate as a date, LineNo and ItemNumber
                    ' become link text blocks, and Completed is skipped when no row has a positive
                    ' value.
                    dg1.Children.Add(ContentTextblockOrderLate(r, c, Convert.ToDateTime(dtRecords.Rows(rowCtr).Item(c)), HorizontalAlignment.Center))
                ElseIf dtRecords.Columns(c).ColumnName = "LineNo" Then
                    ' The link receives the dtRecords row index, not the grid row, so it points at
                    ' the right row on any page.
                    dg1.Children.Add(getTextblockJobNoHyperLink(r, c, dtRecords.Rows(rowCtr).Item("LineNo"), rowCtr))
                ElseIf dtRecords.Columns(c).ColumnName = "ItemNumber" Then
                    dg1.Children.Add(getTextblockItemNoHyperLink(r, c, dtRecords.Rows(rowCtr).Item("ItemNumber"), rowCtr))
                ElseIf dtRecords.Columns(c).ColumnName = "OnOrder" Then
                    dg1.Children.Add(ContentTextblock(r, c, dtRecords.Rows(rowCtr).Item(c).ToString, HorizontalAlignment.Center, True))
                ElseIf dtRecords.Columns(c).ColumnName = "Completed" And hasComp Then
                    dg1.Children.Add(ContentTextblock(r, c, dtRecords.Rows(rowCtr).Item(c).ToString, HorizontalAlignment.Center, True))
                ElseIf dtRecords.Columns(c).ColumnName <> "Completed" Then
                    dg1.Children.Add(ContentTextblock(r, c, dtRecords.Rows(rowCtr).Item(c).ToString, HorizontalAlignment.Left, True))
                End If
            Next

            r = r + 1
        Next
    End Sub
    ''' <summary>
    ''' Black link that opens this page again in item mode for the row's item; Tag holds the
    ''' dtRecords row index.
    ''' </summary>
    Private Function getTextblockItemNoHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBlock
        Dim tb As New TextBlock
        tb.ToolTip = "View item details"
        tb.Tag = linkrow
        tb.Foreground = Brushes.Black
        AddHandler tb.MouseLeftButtonUp, AddressOf HyperLinkforItemNo_MouseUp
        AddHandler tb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler tb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        tb.Text = Text
        tb.Margin = New Thickness(5, 0, 10, 0)
        tb.HorizontalAlignment = HorizontalAlignment.Left
        tb.VerticalAlignment = VerticalAlignment.Center

        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)
        Return tb
    End Function
    ''' <summary>
    ''' Blue link for the line; Tag holds the dtRecords row index used to look up JobNoID.
    ''' </summary>
    Private Function getTextblockJobNoHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBlock
        Dim tb As New TextBlock
        tb.ToolTip = "View line details"
        tb.Tag = linkrow
        tb.Foreground = Brushes.Blue
        AddHandler tb.MouseLeftButtonUp, AddressOf HyperLinkforJobNo_MouseUp
        AddHandler tb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler tb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        tb.Text = Text
        tb.Margin = New Thickness(5, 0, 10, 0)
        tb.HorizontalAlignment = HorizontalAlignment.Left
        tb.VerticalAlignment = VerticalAlignment.Center

        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)
        Return tb
    End Function
    ''' <summary>
    ''' Opens the line page with the row's JobNoID, and KeepAlive keeps this page's rows for the way
    ''' back. The link then turns dark red to mark it as visited.
    ''' </summary>
    Private Sub HyperLinkforJobNo_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Dim tb As TextBlock = e.Source
        Dim rowindex As Integer = tb.Tag

        KeepAlive = True
        Dim nextPage As New ProdItemOrderPage(0, CInt(dtRecords.Rows(rowindex).Item("JobNoID")))
        NavigationService.Navigate(nextPage)
        tb.Foreground = Brushes.DarkRed
    End Sub
    ''' <summary>
    ''' Opens a new instance of this page for the clicked item, which Page_Loaded then sets up in
    ''' item mode.
    ''' </summary>
    Private Sub HyperLinkforItemNo_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Dim tb As TextBlock = e.Source
        Dim rowindex As Integer = tb.Tag
        KeepAlive = True
        Dim pr As New ProdOrderStatPage(dtRecords.Rows(rowindex).Item("ItemNumber").ToString)
        NavigationService.Navigate(pr)
        tb.Foreground = Brushes.DarkRed
    End Sub
    Private Sub TextBlockforHyperLink_MouseEnter(sender As Object, e As MouseEventArgs)
        Dim tb As TextBlock = e.Source
        tb.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub TextBlockforHyperLink_MouseLeave(sender As Object, e As MouseEventArgs)
        Dim tb As TextBlock = e.Source
        tb.TextDecorations = Nothing

    End Sub
    ''' <summary>
    ''' Header text block with a sort menu, where alignCentre overrides alignleft. Both menu items
    ''' store the column index in Tag for the sort handlers.
    ''' </summary>
    Private Function getColHeaderTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal alignleft As Boolean, ByVal Tooltip As String, Optional alignCentre As Boolean = False) As TextBlock
        Dim tb As New TextBlock
        tb.Margin = New Thickness(5, 0, 10, 0)
        tb.Text = Text
        tb.ToolTip = Tooltip
        If alignleft Then
            tb.HorizontalAlignment = HorizontalAlignment.Left
        Else
            tb.HorizontalAlignment = HorizontalAlignment.Right
        End If
        If alignCentre Then
            tb.HorizontalAlignment = HorizontalAlignment.Center
        End If
        tb.VerticalAlignment = VerticalAlignment.Center
        tb.FontSize = 12
        tb.FontWeight = FontWeights.Normal

        'Create mouse context
        Dim cm As New ContextMenu
        Dim mi1 As New MenuItem
        mi1.Tag = col
        mi1.Header = "Ascending"
        AddHandler mi1.Click, AddressOf ContextMenuSortAscending_Click

        Dim mi2 As New MenuItem
        mi2.Tag = col
        mi2.Header = "Descending"
        AddHandler mi2.Click, AddressOf ContextMenuSortDescending_Click

        cm.Items.Add(mi1)
        cm.Items.Add(mi2)
        tb.ContextMenu = cm

        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)
        Return tb
    End Function
    Private Sub ContextMenuSortAscending_Click(sender As Object, e As RoutedEventArgs)
        'Reformat  datatable (ascending) if (header has tag)
        Dim s As MenuItem = e.Source
        ' columnname holds the column index from the menu item's Tag; the sorted copy replaces
        ' dtRecords, and the view goes back to the first page.
        Dim columnname As Integer = s.Tag
        dtRecords = tableSort.sorted(dtRecords, columnname, True, Nothing).Copy
        pagerowstartcount = 0
        pagerowendcount = 0
        setContent()

    End Sub
    ''' <summary>
    ''' Works like the ascending handler with the sort order reversed.
    ''' </summary>
    Private Sub ContextMenuSortDescending_Click(sender As Object, e As RoutedEventArgs)
        Dim s As MenuItem = e.Source
        Dim columnname As Integer = s.Tag
        dtRecords = tableSort.sorted(dtRecords, columnname, False, Nothing).Copy
        pagerowstartcount = 0
        pagerowendcount = 0
        setContent()
    End Sub
    ''' <summary>
    ''' Steps back one page of rowspan rows; the new start goes to SetUpContentGrid together with
    ''' the row count.
    ''' </summary>
    Private Sub hypPrevious_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        pagerowstartcount = pagerowstartcount - rowspan
        setContent()
    End Sub
    Private Sub hypNext_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        pagerowstartcount = pagerowstartcount + rowspan
        setContent()
    End Sub
    ''' <summary>
    ''' Saves the settings and the search history every time the page unloads, including when the
    ''' user navigates to another page.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        saveIndexes()
    End Sub
    ''' <summary>
    ''' Writes the interval choice and the picker date to the per-user registry key named after the
    ''' page and the item-mode flag, creating the key if it is absent. It then writes up to 24
    ''' search values to the index99 file, and errors in either part are ignored so unloading
    ''' continues.
    ''' </summary>
    Private Sub saveIndexes()

        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name & "_" & m_itemNoFilter.ToString, True)
            If Not regKey Is Nothing Then
                ' Stored as text, which Page_Loaded converts back with Convert.ToBoolean and
                ' Convert.ToDateTime.
                regKey.SetValue("month", chkMonthInterval.IsChecked.ToString)
                regKey.SetValue("datefilter", DatePickerTransaction.SelectedDate.ToString)
                regKey.Close()
            Else
                Dim SoftRoot As Microsoft.Win32.RegistryKey
                SoftRoot = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                ' create subkey
                Dim nRegKey As Microsoft.Win32.RegistryKey
                ' CreateSubKey also opens the key if it already exists, so this path works whether
                ' or not "Beltevex" is present.
                nRegKey = SoftRoot.CreateSubKey("Beltevex")
                'open new subkey
                Dim RegistryKey_ As Microsoft.Win32.RegistryKey
                RegistryKey_ = nRegKey.CreateSubKey(Name & "_" & m_itemNoFilter.ToString)
                RegistryKey_.SetValue("month", chkMonthInterval.IsChecked.ToString)
                RegistryKey_.SetValue("datefilter", DatePickerTransaction.SelectedDate.ToString)
                RegistryKey_.Close()
            End If
        Catch ex As Exception
            ' just suppress this error
        End Try

        'save index99
        Try
            ' An empty list leaves any existing file as it is; otherwise the file is overwritten.
            If cmbItemNo.Items.Count > 0 Then
                Dim wFile As New IO.StreamWriter(LocalUserProgramData() & "\" & Name & "__index99.txt", False)
                Dim wstr As String
                Dim ctr As Integer
                For Each Item As String In cmbItemNo.Items
                    wstr = Item
                    If wstr.Length > 0 Then
                        wFile.WriteLine(wstr)
                    End If
                    ctr = ctr + 1
                    ' Every entry is counted, empty or not, so only the first 24 entries, the
                    ' newest searches, are looked at.
                    If ctr = 24 Then
                        Exit For
                    End If
                Next
                wFile.Close()
            End If
        Catch ex As Exception
            ' do nothing suppress error
        End Try

    End Sub
End Class
