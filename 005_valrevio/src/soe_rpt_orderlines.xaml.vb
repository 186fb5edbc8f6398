' Shows sales order lines from the sales service as a paged, sortable grid, with a filter combo
' choosing the query: search by line number, current lines, non-stock, with prices, by date
' raised, or required by the current plan. loadPage drives each refresh: it sets which toolbar
' controls are visible, loadAckLinesDB replaces dtRecords with the service result, setContent
' draws the current 15-row page, and setCaptionText writes a summary for the chosen filter. The lf
' flag stays 0 while code changes controls, so selection handlers do not start extra reloads. The
' filter and the day/month choice are kept in the current user's registry, and line-number
' searches are kept in a per-user text file. Option Compare Text makes the column-name tests with
' = ignore case.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Shapes
Imports System.Windows.Navigation
Imports gartara
Imports mireto
Imports Microsoft.Win32
Imports System.IO
Imports pelrirex
Imports mireto.BasicTasks
Imports gartara.serviceDataContracts

Public Class OrderLinesReportPage
    ''' <summary>
    ''' Reload gate: while 0, loadPage and the selection-changed handlers return at once. Code that
    ''' sets controls itself sets it to 0 first and back to 1 afterwards.
    ''' </summary>
    Dim lf As Integer = 0
    ''' <summary>
    ''' Current result set. Loads and sorts replace the whole table, and the grid, print, Excel and
    ''' clipboard actions all read from this field.
    ''' </summary>
    Dim dtRecords As New DataTable
    ''' <summary>
    ''' First table row of the visible page. Paging moves it by rowspan, and setBody draws rows from
    ''' here up to pagerowendcount - 1.
    ''' </summary>
    Dim pagerowstartcount As Integer
    Dim pagerowendcount As Integer
    ''' <summary>
    ''' Rows per page. For example, 31 rows make Ceiling(31/15) = 3 pages, and the last page starts
    ''' at row 30.
    ''' </summary>
    Dim rowspan As Integer = 15
    ''' <summary>
    ''' Date range used only by the date-raised filter (index 4). Refresh and a filter change reset
    ''' both ends to Now, and the range dialog sets them.
    ''' </summary>
    Dim fromDate As DateTime = Now()
    Dim tillDate As DateTime = Now()
    ''' <summary>
    ''' When not empty, the "current" filter (index 1) asks for this item's current orders instead
    ''' of all current lines.
    ''' </summary>
    Dim m_ItemNo As String = ""

    Public Sub New(ByVal itemNo As String)
        MyBase.New()
        'InitializeComponent must be called after the New statement; any initialization you perform on an InitializeComponent call.
        InitializeComponent()
        ' Keep the item number for loadPage. An empty string means the page is not tied to an
        ' item.
        m_ItemNo = itemNo
    End Sub

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        ' Hold reloads off while the search history and the saved filter are restored, because
        ' both change combo selections that would otherwise each trigger a load.
        lf = 0
        loadInvStat99()
        ' KeepAlive is set to True just before a link navigates to a detail page. When the user
        ' comes back, Loaded runs again on the same instance, and this test keeps the existing
        ' grid instead of querying again.
        If KeepAlive = False Then
            '---------------------------------------------------------------------------------
            Dim regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If (regKey Is Nothing) = False Then
                ' saveKeys stores "True"/"False" strings, which Convert.ToBoolean reads back. The
                ' default 0 gives False when no value is saved.
                Me.chkMonthInterval.IsChecked = Convert.ToBoolean(regKey.GetValue("month", 0))
                ' The default -1 means no saved filter, so no selection. That case is then
                ' replaced by index 1 below.
                Me.cmbMainFilter.SelectedIndex = Convert.ToInt32(regKey.GetValue("filter", -1))
                regKey.Close()
            End If
            '---------------------------------------------------------------------------------------------------
            setDateFormat()
            ' Setting the date while lf is 0 does not fire a reload.
            Me.DatePickerTransaction.SelectedDate = Now
            If Me.cmbMainFilter.SelectedIndex < 0 Then
                Me.cmbMainFilter.SelectedIndex = 1
            End If
            ' lf must be 1 before loadPage, or loadPage returns without loading.
            lf = 1
            loadPage()
        End If
        ' Also re-enables the handlers when the page comes back kept alive, because the first line
        ' set lf to 0.
        lf = 1
    End Sub

    Private Sub statBarSettings()
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        ' Opens the sales section of the manual as a separate, non-modal window titled after this
        ' page.
        Dim x As New ManualWindow(UserManual.SalesIndex, Me.WindowTitle)
        x.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        x.Show()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        ' Return to the page that opened this one if the journal has one; otherwise go to the home
        ' page.
        If Me.NavigationService.CanGoBack = True Then
            Me.NavigationService.GoBack()
        Else
            Me.NavigationService.Navigate(New Uri("hmp_mnp.xaml", UriKind.Relative))
        End If
    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim x As New ExcelPrintData
        ' Sends the whole current table, including any hidden-mapped columns the exporter chooses
        ' to honour.
        x.CopyToExcel(dtRecords, "")
    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        ' Nothing is printed for an empty result.
        If dtRecords.Rows.Count = 0 Then
            Exit Sub
        End If
        '---------------------------------------------------------------------
        Dim x As New PrintGrids
        ' Hiding columns on a copy changes only the printout; the on-screen table keeps its
        ' mappings.
        x.SourceTable = dtRecords.Copy
        If x.SourceTable.Columns.Contains("OrderPO") Then
            Dim po As Boolean = False
            ' The PO column stays in the printout if even one row has a value, and is hidden only
            ' when every row is empty.
            For count1 As Integer = 0 To dtRecords.Rows.Count - 1
                If dtRecords.Rows(count1)("OrderPO").ToString <> "" Then
                    po = True
                End If
            Next
            If po = False Then
                x.SourceTable.Columns("OrderPO").ColumnMapping = MappingType.Hidden
            End If
        End If
        If x.SourceTable.Columns.Contains("Customer") Then
            ' The customer column is always left out of the printout.
            x.SourceTable.Columns("Customer").ColumnMapping = MappingType.Hidden
        End If
        ' The footer line joins the record count with the same summary text shown in txtStock,
        ' such as lateness or total value.
        x.PrintDatatable(Me.Title, cmbMainFilter.Text, txtInterval.Text, pelrirex.Strings1.RecordsFound(dtRecords.Rows.Count) & "    " & txtStock.Text, True, True, 3, 0)
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' Copies the table as text. The True argument tells the clipboard to keep the data after
        ' the application exits.
        Clipboard.SetDataObject(Strings2.TableToString(dtRecords, True), True)
    End Sub

    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Changes made by code while lf is 0 are ignored; only user or button changes reload.
        If lf = 0 Then
            Exit Sub
        End If
        loadPage()
        e.Handled = True
    End Sub
    Private Sub btnPreviousDay_Click(sender As Object, e As RoutedEventArgs)
        ' IsChecked is nullable; this branch runs when the box is unchecked. The date then moves
        ' by one day, and by one month when checked. Setting SelectedDate fires
        ' SelectedDateChanged, which does the reload.
        If Me.chkMonthInterval.IsChecked = Not True Then
            Me.DatePickerTransaction.SelectedDate = Me.DatePickerTransaction.SelectedDate.Value.AddDays(-1)
        Else
            ' AddMonths clamps to the end of the month. For example, 31 March minus one month
            ' gives the last day of February.
            Me.DatePickerTransaction.SelectedDate = Me.DatePickerTransaction.SelectedDate.Value.AddMonths(-1)
        End If
    End Sub

    Private Sub btnNextDay_Click(sender As Object, e As RoutedEventArgs)
        If Me.chkMonthInterval.IsChecked = Not True Then
            Me.DatePickerTransaction.SelectedDate = Me.DatePickerTransaction.SelectedDate.Value.AddDays(1)
        Else
            Me.DatePickerTransaction.SelectedDate = Me.DatePickerTransaction.SelectedDate.Value.AddMonths(1)
        End If
    End Sub

    Private Sub btnSelectNewDate_Click(sender As Object, e As RoutedEventArgs)
        Dim x As New CmpFromToDialog
        ' Centre the dialog on the primary screen, and seed it with the current range so it opens
        ' on what is shown.
        x.Top = (System.Windows.SystemParameters.PrimaryScreenHeight - x.Height) / 2
        x.Left = (System.Windows.SystemParameters.PrimaryScreenWidth - x.Width) / 2
        x.DateFrom.SelectedDate = fromDate
        x.DateTo.SelectedDate = tillDate
        x.ShowDialog()
        ' DialogResult is nullable; a cancelled or closed dialog leaves the range unchanged and
        ' does not reload.
        If x.DialogResult = True Then
            ' Fade the date picker to show that an explicit range, not the picker's single date,
            ' now sets the interval.
            Me.DatePickerTransaction.Opacity = 0.1
            fromDate = x.DateFrom.SelectedDate
            tillDate = x.DateTo.SelectedDate
            loadPage()
        End If
    End Sub
    Private Sub cmbMainFilter_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If
        Dim menuItemIndex As String = CType(e.AddedItems(0), ComboBoxItem).Content.ToString
        ' A new filter starts from today's date, not from a range chosen under the previous
        ' filter.
        fromDate = Now
        tillDate = Now
        loadPage()
        e.Handled = True
    End Sub

    Private Sub chkMonthInterval_Click(sender As Object, e As RoutedEventArgs)
        ' Redrawing the picker below changes its date twice. With lf at 0, those changes do not
        ' fire two loads, and the one loadPage call at the end does the work.
        lf = 0
        setDateFormat()
        Dim ba As DateTime = Me.DatePickerTransaction.SelectedDate.Value
        ' Clearing and restoring the same date makes the picker show its text again in the format
        ' just chosen.
        Me.DatePickerTransaction.SelectedDate = Nothing
        Me.DatePickerTransaction.SelectedDate = ba
        lf = 1
        loadPage()
    End Sub

    Private Sub setDateFormat()
        ' This resource is an ObjectDataProvider whose first method parameter is the date format
        ' string. Refresh calls the method again, so bound date text updates at once.
        Dim objDP2 As System.Windows.Data.ObjectDataProvider = Me.Resources("strFormat2")
        If Me.chkMonthInterval.IsChecked = Not True Then
            Me.chkMonthInterval.Content = "Day"
            Me.chkMonthInterval.ToolTip = "day interval"
            ' Day mode uses the user's configured display format; month mode shows month name and
            ' year only.
            objDP2.MethodParameters(0) = settings.getDisplayDateformat()
        Else
            Me.chkMonthInterval.Content = "Month"
            Me.chkMonthInterval.ToolTip = "month interval"
            objDP2.MethodParameters(0) = "MMMM  yyyy"
        End If
        objDP2.Refresh()
    End Sub

    Private Sub loadPage(Optional ByVal AlternateLineNoSearch As String = "")   'cmbMainFilter
        Try
            ' Called from many handlers; this guard blocks loads during restore and while controls
            ' are being changed by code.
            If lf = 0 Then
                Exit Sub
            End If
            setToolBarDateFilter()
            ' For every filter except date raised, the old rows are cleared and the empty grid is
            ' drawn at once. For date raised, the previous rows stay until the interval check
            ' below passes.
            If Me.cmbMainFilter.SelectedIndex <> 4 Then
                dtRecords.Clear()
                setContent()
                setCaptionText()
            End If
            If Me.cmbMainFilter.SelectedIndex = 0 Then
                ' An empty search falls back to the newest history entry, item 0, because
                ' successful searches are moved to the top of the list.
                If AlternateLineNoSearch.Length = 0 Then
                    If Me.cmbItemNo.Items.Count > 0 Then
                        AlternateLineNoSearch = Me.cmbItemNo.Items(0).ToString
                    End If
                    '--------------------------------
                    If AlternateLineNoSearch.Length = 0 Then
                        MessageBox.Show("Search value required", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If
                End If
                ' Searches must be at least two characters. For example, "7" is rejected with a
                ' message and no query is made.
                If AlternateLineNoSearch.Length < 2 Then
                    MessageBox.Show("Search value must be atleast 2 characters", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If
                loadAckLinesDB(Now, Now, "lineno_search", AlternateLineNoSearch)
            ElseIf Me.cmbMainFilter.SelectedIndex = 1 And m_ItemNo.Length > 0 Then
                loadAckLinesDB(Now, Now, "item_currentorders", m_ItemNo)
            ElseIf Me.cmbMainFilter.SelectedIndex = 1 Then
                loadAckLinesDB(Now, Now, "lineno", "")
            ElseIf Me.cmbMainFilter.SelectedIndex = 2 Then
                loadAckLinesDB(Now, Now, "lineno_nonstock", "")
            ElseIf Me.cmbMainFilter.SelectedIndex = 3 Then
                loadAckLinesDB(Now, Now, "lineno_withprices", "")
                ' Discounts come back as fractions and are shown as percentages. For example, 0.15
                ' becomes 15. setContent then renames the column to Disc, and setCaptionText
                ' divides by 100 again.
                For count1 As Integer = 0 To dtRecords.Rows.Count - 1
                    dtRecords.Rows(count1)("ItemDiscount") = CDec(dtRecords.Rows(count1)("ItemDiscount")) * 100
                Next
            ElseIf Me.cmbMainFilter.SelectedIndex = 4 Then
                Dim gW As New glData
                ' settings.DateInterval works out the interval from the picker, the month choice
                ' and the stored range. A False result stops the load.
                If settings.DateInterval(Me.DatePickerTransaction, gW, Convert.ToBoolean(Me.chkMonthInterval.IsChecked), Me.fromDate, Me.tillDate, False) = False Then
                    Exit Sub
                End If
                loadAckLinesDB(Me.fromDate, Me.tillDate, "dateraised", AlternateLineNoSearch)
                txtInterval.Text = Strings2.DateCaption(Me.fromDate, Me.tillDate)
                Me.DatePickerTransaction.Focus()
            ElseIf Me.cmbMainFilter.SelectedIndex = 5 Then
                loadAckLinesDB(Now, Now, "currentplan_requiredby", "")
            End If
            ' Each new result opens on the first page.
            pagerowstartcount = 0
            pagerowendcount = 0
            ' setContent must run before setCaptionText: it renames ItemDiscount to Disc, and the
            ' price-filter total reads the Disc column.
            setContent()
            setCaptionText()
        Catch ex As Exception
            ' Any failure while loading is logged with the page title, and the page stays as drawn
            ' so far.
            ErrorLog.WriteMsg(Me.Title & ",  Error - unable to load", ex, False)
        End Try
    End Sub

    Private Sub setToolBarDateFilter()
        txtInterval.Text = ""
        ' Indices 0 to 3 need no dates. Only the search filter (0) shows the history combo, and
        ' only date raised (4) shows the date controls.
        If Me.cmbMainFilter.SelectedIndex <= 3 Then
            Me.chkMonthInterval.Visibility = Windows.Visibility.Collapsed
            Me.DatePickerTransaction.Visibility = Windows.Visibility.Collapsed
            Me.btnPreviousDay.Visibility = Windows.Visibility.Collapsed
            Me.btnNextDay.Visibility = Windows.Visibility.Collapsed
            Me.Separator.Visibility = Windows.Visibility.Collapsed
            Me.btnSelectNewDate.Visibility = Windows.Visibility.Collapsed
            If Me.cmbMainFilter.SelectedIndex = 0 Then
                Me.cmbItemNo.Visibility = Windows.Visibility.Visible
            Else
                Me.cmbItemNo.Visibility = Windows.Visibility.Collapsed
            End If
        ElseIf Me.cmbMainFilter.SelectedIndex = 4 Then
            Me.cmbItemNo.Visibility = Windows.Visibility.Collapsed
            Me.chkMonthInterval.Visibility = Windows.Visibility.Visible
            Me.DatePickerTransaction.Visibility = Windows.Visibility.Visible
            Me.btnPreviousDay.Visibility = Windows.Visibility.Visible
            Me.btnNextDay.Visibility = Windows.Visibility.Visible
            Me.Separator.Visibility = Windows.Visibility.Visible
            Me.btnSelectNewDate.Visibility = Windows.Visibility.Visible
        ElseIf Me.cmbMainFilter.SelectedIndex = 5 Then
            Me.cmbItemNo.Visibility = Windows.Visibility.Collapsed
            Me.chkMonthInterval.Visibility = Windows.Visibility.Collapsed
            Me.DatePickerTransaction.Visibility = Windows.Visibility.Collapsed
            Me.btnPreviousDay.Visibility = Windows.Visibility.Collapsed
            Me.btnNextDay.Visibility = Windows.Visibility.Collapsed
            Me.Separator.Visibility = Windows.Visibility.Collapsed
            Me.btnSelectNewDate.Visibility = Windows.Visibility.Collapsed
        End If
        If Me.cmbMainFilter.SelectedIndex = 0 Then
            ' The summary text is hidden for searches, since setCaptionText puts their result in
            ' txtInterval.
            txtStock.Visibility = Windows.Visibility.Collapsed
        Else
            txtStock.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' The date parameters hide the fields of the same name; non-date filters pass Now for both.
    ''' Returns True when the table was loaded, and False after an error has been logged.
    ''' </summary>
    Private Function loadAckLinesDB(ByVal fromDate As DateTime, ByVal tillDate As DateTime, ByVal rptType As String, ByVal AlternateLineNoSearch As String) As Boolean
        Dim x As glData
        Dim m_Channel1 As ISales = Nothing
        Try
            Cursor = Cursors.Wait
            x = New glData
            x.fromDate = fromDate
            x.tillDate = tillDate
            ' A new service channel is made for each call and closed straight after, so no channel
            ' stays open between loads.
            m_Channel1 = globals3.ChannelFactoryS.CreateChannel
            ' The query type string chooses the report on the service side. The result replaces
            ' dtRecords whole, so earlier sorting is lost.
            dtRecords = m_Channel1.oeAckloadByLineNo(x, rptType, 0, AlternateLineNoSearch, My.Settings.UserID, globals1.m_UserS)
            CType(m_Channel1, System.ServiceModel.Channels.IChannel).Close()
            If dtRecords.Columns.Contains("WorkOrderID") Then
                ' WorkOrderID is kept but hidden: setContent and setBody skip it, while the
                ' line-link handler reads it to open the line.
                dtRecords.Columns("WorkOrderID").ColumnMapping = MappingType.Hidden
            End If
            ' A search that found rows moves to the top of the history. Any earlier copies are
            ' removed first. lf is 0 during the change so the combo's selection handler does not
            ' start a reload.
            If AlternateLineNoSearch.Length > 0 And dtRecords.Rows.Count > 0 Then
                lf = 0
                removeItemSearchValue(AlternateLineNoSearch)
                cmbItemNo.Items.Insert(0, AlternateLineNoSearch)
                lf = 1
            End If
            Cursor = Cursors.Arrow
            Return True
        Catch ex As Exception
            Cursor = Cursors.Arrow
            If m_Channel1 IsNot Nothing Then
                ' Abort, not Close, is used on failure, since closing a faulted WCF channel
                ' throws.
                CType(m_Channel1, System.ServiceModel.Channels.IChannel).Abort()
            End If
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
            Return False
        End Try
    End Function

    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        ' Refresh queries again for today, dropping any range chosen in the dialog.
        fromDate = Now
        tillDate = Now
        loadPage()
    End Sub

    Private Sub setCaptionText()
        ' Reset the summary colour, which other code may have changed.
        Me.txtStock.Foreground = Windows.Media.Brushes.Black
        If Me.cmbMainFilter.SelectedIndex = 0 Then
            If dtRecords.Rows.Count > 0 Then
                ' After a hit, item 0 is the search just run, because loadAckLinesDB inserted it
                ' at the top.
                txtInterval.Text = "Current Search: " & cmbItemNo.Items(0).ToString
            Else
                txtInterval.Text = pelrirex.Strings1.RecordNotFound() & ": " & cmbItemNo.Text
            End If
        ElseIf Me.cmbMainFilter.SelectedIndex = 1 Or Me.cmbMainFilter.SelectedIndex = 2 Then
            Dim sumLateness As Decimal
            Dim lateness As TimeSpan
            Dim late As Integer
            Dim dateRequired As DateTime
            For count1 As Integer = 0 To dtRecords.Rows.Count - 1
                dateRequired = DateTime.Parse(dtRecords.Rows(count1)("Required"))
                If dateRequired < Now Then
                    lateness = Now - dateRequired
                    sumLateness = sumLateness + lateness.TotalMinutes
                    late += 1
                End If
            Next
            txtStock.Text = "Line Nos Late: " & late.ToString & "     Lateness Sum: " & CDec(sumLateness / 1440).ToString("N2") & " days"
        ElseIf Me.cmbMainFilter.SelectedIndex = 3 Then
            txtStock.Inlines.Clear()
            Dim runTot As Decimal
            For count1 As Integer = 0 To dtRecords.Rows.Count - 1
                ' Line value is UnitPrice × OnOrder × (1 − Disc/100). For example, price 10,
                ' quantity 3 and Disc 15 give 30 × 0.85 = 25.50. Disc already holds the ×100
                ' percentage set in loadPage.
                runTot = runTot + (CDec(dtRecords.Rows(count1)("UnitPrice")) * CDec(dtRecords.Rows(count1)("OnOrder"))) * (1 - (CDec(dtRecords.Rows(count1)("Disc")) / 100))
            Next
            Dim run1 As New System.Windows.Documents.Run
            run1.FontStyle = FontStyles.Italic
            run1.Text = "Total Value: "
            Dim run3 As New System.Windows.Documents.Run
            run3.Text = My.Settings.CurrencySymbol & runTot.ToString("N2")
            run3.Foreground = Windows.Media.Brushes.DarkBlue
            txtStock.Inlines.Add(run1)
            txtStock.Inlines.Add(run3)
        ElseIf Me.cmbMainFilter.SelectedIndex = 4 Then
            Dim late As Integer
            For count1 As Integer = 0 To dtRecords.Rows.Count - 1
                ' For date raised, a line counts as late only if its Required date has passed and
                ' it still has quantity on order.
                If DateTime.Parse(dtRecords.Rows(count1)("Required").ToString) < Now And _
                    CInt(dtRecords.Rows(count1)("OnOrder")) > 0 Then
                    late += 1
                End If
            Next
            txtStock.Text = "Line Nos Late: " & late.ToString
        ElseIf Me.cmbMainFilter.SelectedIndex = 5 Then
            txtStock.Text = ""
        End If
    End Sub

    Private Function loadInvStat99() As Boolean
        Try
            ' The history file is named after the page and kept in the user's local program data
            ' folder, with one search value per line. Without the file, the combo keeps its items
            ' unchanged.
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData() & "\" & Me.Name & "__index99.txt") = True Then
                Me.cmbItemNo.Items.Clear()
                ' The True argument lets the reader detect the file's encoding from a byte-order
                ' mark.
                Dim file As New System.IO.StreamReader(filepaths.LocalUserProgramData() & "\" & Me.Name & "__index99.txt", True)
                While file.Peek <> -1
                    Me.cmbItemNo.Items.Add(file.ReadLine)
                End While
                file.Close()
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadSavedIndexFile(Me.Title), ex, False)
            Return False
        End Try
        Return True
    End Function

    Private Sub cmbItemNo_Keydown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Enter Then
            ' Enter runs a search with whatever is typed. loadPage checks the length, and on a hit
            ' loadAckLinesDB moves the value to the top of the history.
            loadPage(Me.cmbItemNo.Text)
            e.Handled = True
        End If
    End Sub

    Private Sub cmbItemNo_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Selections made by code while lf is 0, such as during history reordering, are ignored.
        If lf = 0 Then
            Exit Sub
        End If
        loadPage(Me.cmbItemNo.SelectedItem.ToString)
        e.Handled = True
    End Sub

    Private Function removeItemSearchValue(searchStr As String) As Boolean
        ' Removes one matching copy per call and calls itself until none are left, so every
        ' duplicate goes before the value is inserted again. The result is always True.
        If Me.cmbItemNo.Items.Contains(searchStr) Then
            Me.cmbItemNo.Items.Remove(searchStr)
            removeItemSearchValue(searchStr)
        End If
        Return True
    End Function

    Private Sub MouseUp_NavEndPage(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim maxpagecount As Integer
        ' Start of the last page. For example, 31 rows give 3 pages and start row 15 × 2 = 30.
        maxpagecount = CInt(Math.Ceiling(dtRecords.Rows.Count / rowspan))
        maxpagecount = maxpagecount - 1
        pagerowstartcount = rowspan * maxpagecount
        setContent()
        e.Handled = True
    End Sub

    Private Sub lblCurrentPage_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            ' Only whole numbers are accepted. A number past the last page is clamped to it; for
            ' example, typing 9 with 31 rows gives page 3, which starts at row 30.
            If isWholeNumber.valid(lblCurrentPage.Text) = True Then
                If dtRecords.Rows.Count = 0 Then
                    Exit Sub
                End If
                ' The typed page is one-based, so one is taken off before multiplying by rowspan.
                Dim maxpagecount As Integer = CInt(lblCurrentPage.Text)
                If maxpagecount > CInt(Math.Ceiling(dtRecords.Rows.Count / rowspan)) Then
                    maxpagecount = CInt(Math.Ceiling(dtRecords.Rows.Count / rowspan))
                End If
                'calculate start row by maxpagecount
                maxpagecount = maxpagecount - 1
                'calculate start of last page
                pagerowstartcount = rowspan * maxpagecount
                setContent()
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the grid for the current page. RGrid.SetUpContentGrid prepares the grid and the
    ''' paging labels and links, and the loops below add one column for each column not mapped as
    ''' hidden, then the headers, a divider, and the body rows.
    ''' </summary>
    Private Sub setContent()
        Dim colspan As Integer
        Dim columnoffset As Integer = 1
        'pagerowstartcount, pagerowendcount = (passing ref) go equal to zero if less than zero
        'set lblCurrentPage.text
        'set lblTotalPage.text
        'set next link visibity true or false
        'set previous link visibility true or false
        RGrid.SetUpContentGrid(Me.ResultsGrid, Me.rowspan, Me.pagerowstartcount, Me.pagerowendcount, dtRecords.Rows.Count, Me.txtRowCount, Me.lblCurrentPage, Me.lblPageCount, Me.hypNext, Me.hypPrevious)
        ' columnoffset 1 makes the loop run from 0 to Count − 1, so every table column is visited.
        For count1 As Integer = 0 To dtRecords.Columns.Count - columnoffset
            colspan += 1
            If dtRecords.Columns(count1).ColumnMapping <> MappingType.Hidden Then
                Dim colDefine As New System.Windows.Controls.ColumnDefinition
                ' Description takes the remaining width with a star size; every other visible
                ' column sizes to its content.
                If dtRecords.Columns(count1).ColumnName = "Description" Then
                    colDefine.Width = New System.Windows.GridLength(1, GridUnitType.Star)
                    ResultsGrid.ColumnDefinitions.Add(colDefine)
                ElseIf dtRecords.Columns(count1).ColumnName = "OnOrder" Then
                    dtRecords.Columns(count1).ColumnName = "OnOrder"
                    colDefine.Width = New System.Windows.GridLength(1, GridUnitType.Auto)
                    ResultsGrid.ColumnDefinitions.Add(colDefine)
                ElseIf dtRecords.Columns(count1).ColumnName = "ItemDiscount" Then
                    ' The first draw after a price load renames ItemDiscount to Disc. Later draws
                    ' and setCaptionText see only the new name.
                    dtRecords.Columns(count1).ColumnName = "Disc"
                    colDefine.Width = New System.Windows.GridLength(1, GridUnitType.Auto)
                    ResultsGrid.ColumnDefinitions.Add(colDefine)
                Else
                    colDefine.Width = New System.Windows.GridLength(1, GridUnitType.Auto)
                    ResultsGrid.ColumnDefinitions.Add(colDefine)
                End If
            End If
        Next
        ' The divider below always spans at least one column, even for an empty table.
        If colspan = 0 Then
            colspan = 1
        End If
        'column header texts
        For count1 As Integer = 0 To dtRecords.Columns.Count - columnoffset
            If dtRecords.Columns(count1).ColumnMapping <> MappingType.Hidden Then
                ' AccountNo is shown as "Account". Its tooltip keeps the spaced form of the full
                ' column name.
                If dtRecords.Columns(count1).ColumnName.ToString = "AccountNo" Then
                    ResultsGrid.Children.Add(getColHeaderTextblock(0, count1, "Account", System.Windows.HorizontalAlignment.Left, Strings2.setMiddleSpace(dtRecords.Columns(count1).ColumnName.ToString)))
                Else
                    ResultsGrid.Children.Add(getColHeaderTextblock(0, count1, Strings2.setMiddleSpace(dtRecords.Columns(count1).ColumnName.ToString), System.Windows.HorizontalAlignment.Left, Strings2.setMiddleSpace(dtRecords.Columns(count1).ColumnName.ToString)))
                End If
            End If
        Next
        'headerline
        Dim p1 As New Rectangle
        ' A grey line across grid row 1 divides the header row (0) from the body, which starts at
        ' row 2.
        p1.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        p1.Stroke = System.Windows.Media.Brushes.DarkGray
        p1.StrokeThickness = 2
        Grid.SetRow(p1, 1)
        Grid.SetColumn(p1, 0)
        Grid.SetColumnSpan(p1, colspan)
        ResultsGrid.Children.Add(p1)
        'body texts
        setBody(columnoffset, colspan)
    End Sub

    Private Sub setBody(ByVal columnoffset As Integer, ByVal colspan As Integer)
        ' Nothing is drawn when the window starts below zero or holds no rows, for example for an
        ' empty table.
        If pagerowstartcount < 0 Then
            Exit Sub
        End If
        If pagerowstartcount = pagerowendcount Then
            Exit Sub
        End If
        Dim startrowno As Integer = 2
        'loop for rows
        For count1 As Integer = pagerowstartcount To pagerowendcount - 1
            'add row for border or 'stackpanel'for body of table
            If startrowno Mod 2 = 0 Then
                ResultsGrid.Children.Add(RGrid.StackPanel(startrowno, 0, colspan))
            Else
                ResultsGrid.Children.Add(RGrid.Border(startrowno, 0, colspan))
            End If
            'loop for columns
            'fix textblocks for all column values
            For count2 As Integer = 0 To dtRecords.Columns.Count - columnoffset
                'validate columns
                If dtRecords.Columns(count2).ColumnMapping <> MappingType.Hidden Then
                    ' LineNo is tested before the integer case, so it is always a blue link even
                    ' when its type is Int32.
                    If dtRecords.Columns(count2).ColumnName = "LineNo" Then
                        ResultsGrid.Children.Add(getTextblockLineNoHyperLink(startrowno, count2, dtRecords.Rows(count1)(count2).ToString, count1, System.Windows.HorizontalAlignment.Left, Windows.Media.Brushes.Blue))
                    ElseIf dtRecords.Columns(count2).ColumnName.ToString = "AccountNo" Then
                        ResultsGrid.Children.Add(getTextblockAccountNoHyperLink(startrowno, count2, dtRecords.Rows(count1)(count2).ToString, count1, True))
                    ElseIf dtRecords.Columns(count2).ColumnName = "ItemNumber" Then
                        ResultsGrid.Children.Add(getTextblockItemNoHyperLink(startrowno, count2, dtRecords.Rows(count1)(count2).ToString, count1))
                    ElseIf dtRecords.Columns(count2).DataType.ToString = "System.Int32" Then
                        ' For filters 0 to 4, every other integer column also opens the order line
                        ' when clicked. Only the current-plan filter (5) shows them as plain text,
                        ' with Stock in grey.
                        If Me.cmbMainFilter.SelectedIndex < 5 Then
                            ResultsGrid.Children.Add(getTextblockLineNoHyperLink(startrowno, count2, dtRecords.Rows(count1)(count2).ToString, count1, System.Windows.HorizontalAlignment.Center, Windows.Media.Brushes.Black))
                        ElseIf dtRecords.Columns(count2).ColumnName = "Stock" Then
                            ResultsGrid.Children.Add(RGrid.ContentTextblock(startrowno, count2, dtRecords.Rows(count1)(count2).ToString, System.Windows.HorizontalAlignment.Center, Windows.Media.Brushes.Gray))
                        Else
                            ResultsGrid.Children.Add(RGrid.ContentTextblock(startrowno, count2, dtRecords.Rows(count1)(count2).ToString, System.Windows.HorizontalAlignment.Center, True))
                        End If
                    ElseIf dtRecords.Columns(count2).ColumnName = "Status" Then
                        ResultsGrid.Children.Add(RGrid.ContentTextblock(startrowno, count2, dtRecords.Rows(count1)(count2).ToString, System.Windows.HorizontalAlignment.Left, True))
                    ElseIf dtRecords.Columns(count2).ColumnName = "UnitPrice" Or dtRecords.Columns(count2).ColumnName = "Disc" Then
                        ' Prices and discount percentages are shown with two decimals and aligned
                        ' right.
                        ResultsGrid.Children.Add(RGrid.ContentTextblock(startrowno, count2, CDec(dtRecords.Rows(count1)(count2)).ToString("N2"), System.Windows.HorizontalAlignment.Right, True))
                    ElseIf dtRecords.Columns(count2).ColumnName = "Required" Then
                        ' The Required date goes through RGrid's order-late text block and is
                        ' aligned right.
                        ResultsGrid.Children.Add(RGrid.ContentTextblockOrderLate(startrowno, count2, CDate(dtRecords.Rows(count1)(count2)), System.Windows.HorizontalAlignment.Right))
                    Else
                        ResultsGrid.Children.Add(RGrid.ContentTextblock(startrowno, count2, dtRecords.Rows(count1)(count2).ToString, System.Windows.HorizontalAlignment.Left, True))
                    End If
                End If
            Next
            startrowno += 1
        Next
    End Sub

    Private Function getTextblockAccountNoHyperLink(ByVal row As Integer,
                                             ByVal col As Integer,
                                             ByVal Text As String,
                                             ByVal linkrow As Integer,
                                             Optional ByVal alignCentre As Boolean = False) As TextBlock
        Dim p1 As New TextBlock
        p1.ToolTip = "View account details"
        ' The Tag holds the absolute table row for HyperLinkforAccountNo_MouseUp to read back.
        p1.Tag = linkrow
        p1.Foreground = Windows.Media.Brushes.Black
        ' Opens on left-button release. Enter and leave handlers draw and remove an underline so
        ' the text looks like a link.
        AddHandler p1.MouseLeftButtonUp, AddressOf HyperLinkforAccountNo_MouseUp
        AddHandler p1.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler p1.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        p1.Text = Text
        p1.Margin = New Thickness(5, 0, 10, 0)
        p1.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
        p1.VerticalAlignment = VerticalAlignment.Center
        If alignCentre Then
            p1.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        End If
        Grid.SetRow(p1, row)
        Grid.SetColumn(p1, col)
        Return p1
    End Function

    ''' <summary>
    ''' Reads AccountNo from the clicked row, opens that account's balance page, and marks the text
    ''' dark red as visited.
    ''' </summary>
    Private Sub HyperLinkforAccountNo_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim x As TextBlock = e.Source
        Dim linkrow As Integer = CInt(x.Tag)
        ' KeepAlive keeps this page instance in the journal, so going back reloads nothing.
        KeepAlive = True
        Dim j As New AccountBalancePage(CInt(dtRecords.Rows(linkrow)("AccountNo")))
        Me.NavigationService.Navigate(j)
        x.Foreground = Windows.Media.Brushes.DarkRed
    End Sub

    Private Function getTextblockItemNoHyperLink(ByVal row As Integer,
                                             ByVal col As Integer,
                                             ByVal Text As String,
                                             ByVal linkrow As Integer) As TextBlock
        Dim p1 As New TextBlock
        p1.ToolTip = "View item details"
        p1.Tag = linkrow
        p1.Foreground = Windows.Media.Brushes.Black
        AddHandler p1.MouseLeftButtonUp, AddressOf HyperLinkforItemNo_MouseUp
        AddHandler p1.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler p1.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        p1.Text = Text
        p1.Margin = New Thickness(5, 0, 10, 0)
        p1.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
        p1.VerticalAlignment = VerticalAlignment.Center
        Grid.SetRow(p1, row)
        Grid.SetColumn(p1, col)
        Return p1
    End Function

    Private Function getTextblockLineNoHyperLink(ByVal row As Integer,
                                             ByVal col As Integer,
                                             ByVal Text As String,
                                             ByVal linkrow As Integer, ByVal HorizontalAlignment As System.Windows.HorizontalAlignment, ByVal foreGround As Windows.Media.Brush) As TextBlock
        Dim p1 As New TextBlock
        p1.ToolTip = "View line details"
        p1.Tag = linkrow
        p1.Foreground = foreGround
        ' This link uses MouseUp, so releasing any mouse button opens the line, unlike the account
        ' and item links.
        AddHandler p1.MouseUp, AddressOf HyperLinkforWorkOrder_MouseUp
        AddHandler p1.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler p1.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        p1.Text = Text
        p1.Margin = New Thickness(5, 0, 10, 0)
        p1.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
        p1.VerticalAlignment = VerticalAlignment.Center
        ' The alignment passed in replaces the left alignment set just above it.
        p1.HorizontalAlignment = HorizontalAlignment
        Grid.SetRow(p1, row)
        Grid.SetColumn(p1, col)
        Return p1
    End Function

    Private Sub HyperLinkforWorkOrder_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim x As TextBlock = e.Source
        Dim linkrow As Integer = CInt(x.Tag)
        KeepAlive = True
        ' Opens the order line by the hidden WorkOrderID of the linked row.
        Dim j As New SalesOrderLinePage(CInt(dtRecords.Rows(linkrow)("WorkOrderID")), True)
        Me.NavigationService.Navigate(j)
        x.Foreground = Windows.Media.Brushes.DarkRed
    End Sub

    Private Sub HyperLinkforItemNo_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim x As TextBlock = e.Source
        Dim linkrow As Integer = CInt(x.Tag)
        KeepAlive = True
        ' Opens the item details page for the ItemNumber of the linked row.
        Dim j As New ItemDetailsPage(dtRecords.Rows(linkrow)("ItemNumber").ToString)
        Me.NavigationService.Navigate(j)
        x.Foreground = Windows.Media.Brushes.DarkRed
    End Sub

    Private Sub TextBlockforHyperLink_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' e.Source is the text block the mouse entered; the underline marks it as clickable.
        Dim x As TextBlock = e.Source
        x.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub TextBlockforHyperLink_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim x As TextBlock = e.Source
        x.TextDecorations = Nothing
    End Sub

    Private Function getColHeaderTextblock(ByVal row As Integer,
                                             ByVal col As Integer,
                                             ByVal Text As String,
                                             ByVal HorizontalAlignment As System.Windows.HorizontalAlignment,
                                             ByVal Tooltip As String) As TextBlock

        Dim p1 As New TextBlock
        p1.Margin = New Thickness(5, 0, 10, 0)
        p1.Text = Text
        p1.ToolTip = Tooltip
        p1.HorizontalAlignment = HorizontalAlignment
        p1.VerticalAlignment = VerticalAlignment.Center
        p1.FontSize = 12
        p1.FontWeight = FontWeights.Normal

        ' Right-clicking a header offers ascending or descending sort. Each menu item's Tag holds
        ' the table column index for the sort handlers.
        Dim cm1 As New ContextMenu
        Dim m1 As New MenuItem
        m1.Tag = col
        m1.Header = "Ascending"
        AddHandler m1.Click, AddressOf ContextMenuSortAscending_Click
        Dim m2 As New MenuItem
        m2.Tag = col
        m2.Header = "Descending"
        AddHandler m2.Click, AddressOf ContextMenuSortDescending_Click

        cm1.Items.Add(m1)
        cm1.Items.Add(m2)
        p1.ContextMenu = cm1

        Grid.SetRow(p1, row)
        Grid.SetColumn(p1, col)
        Return p1
    End Function

    Private Sub ContextMenuSortAscending_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim x As MenuItem = e.Source
        ' tableSort.sorted returns a sorted table, and a copy of it replaces dtRecords. The view
        ' then goes back to page 1. The next load replaces the sorted table.
        dtRecords = tableSort.sorted(dtRecords, CInt(x.Tag), True, Nothing).Copy
        pagerowstartcount = 0
        pagerowendcount = 0
        setContent()
    End Sub

    Private Sub ContextMenuSortDescending_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim x As MenuItem = e.Source
        dtRecords = tableSort.sorted(dtRecords, CInt(x.Tag), False, Nothing).Copy
        pagerowstartcount = 0
        pagerowendcount = 0
        setContent()
    End Sub

    Private Sub hypPrevious_Click(sender As Object, e As RoutedEventArgs)
        ' Paging clears KeepAlive. Clicking a link sets it again just before navigating away.
        KeepAlive = False
        pagerowstartcount = pagerowstartcount - rowspan
        setContent()
    End Sub

    Private Sub hypNext_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        ' Moves the window forward one page; setContent redraws from the new start row.
        pagerowstartcount = pagerowstartcount + rowspan
        setContent()
    End Sub

    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        ' Unloaded also fires when a link navigates to a detail page, so the settings and history
        ' are saved then too.
        saveKeys()
    End Sub

    Private Sub saveKeys()
        Try
            Dim regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If (regKey Is Nothing) = False Then
                ' IsChecked.ToString writes "True" or "False", which Page_Loaded reads back with
                ' Convert.ToBoolean. The filter index is written as text and read back with
                ' Convert.ToInt32.
                regKey.SetValue("month", Me.chkMonthInterval.IsChecked.ToString)
                regKey.SetValue("filter", Me.cmbMainFilter.SelectedIndex.ToString)
                regKey.Close()
            Else
                ' On first use the key does not exist yet, so the company key and the key for this
                ' page are created under the user's Software key.
                Dim parentKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim CompanyKey As RegistryKey = parentKey.CreateSubKey("Beltevex")
                Dim formkey As RegistryKey = CompanyKey.CreateSubKey(Me.Name)
                formkey.SetValue("month", Me.chkMonthInterval.IsChecked.ToString)
                formkey.SetValue("filter", Me.cmbMainFilter.SelectedIndex.ToString)
                formkey.Close()
            End If
        Catch ex As Exception
        End Try
        ' Registry errors are ignored so the history file is still written, and a failure here
        ' does not stop the page from unloading.
        Try
            If Me.cmbItemNo.Items.Count > 0 Then
                Dim i1 As Integer
                ' The history file is overwritten each time, in combo order, so the newest search
                ' stays first when loadInvStat99 reads it back.
                Dim p1 As New StreamWriter(filepaths.LocalUserProgramData() & "\" & Me.Name & "__index99.txt", False)
                Dim myString As String
                For Each myString In Me.cmbItemNo.Items
                    If myString.Length > 0 Then
                        p1.WriteLine(myString)
                    End If
                    i1 += 1
                    ' At most 24 entries are examined, with empty entries counted but not written.
                    ' For example, 30 entries leave only the first 24 in the file.
                    If i1 = 24 Then
                        Exit For
                    End If
                Next
                p1.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
