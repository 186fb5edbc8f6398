' Loads purchase order lines from a remote service for one of five report filters, draws them page
' by page in a hand-built grid, and offers print, export, clipboard, column sorting and drill-down
' links to account, item and line pages. Page_Loaded restores the saved filter and day/month mode,
' reads the remembered search values and calls loadPage. loadPage shows the toolbar controls for
' the filter, fetches rows through loadAckLinesDB, and then renders them with setContent, setBody
' and setCaptionText. The field lf is set to 0 around programmatic control changes so change
' handlers do not start extra loads. On unload, saveKeys stores the settings and up to 24 search
' values. Option Compare Text makes the = and <> string tests below, including column-name checks,
' case-insensitive.
Option Compare Text

Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports Microsoft.Win32
Imports gartara
Imports mireto

Partial Public Class PurchaseOrderLinesPage

    ''' <summary>
    ''' Reload gate read by the selection, date and search handlers and by loadPage: 0 ignores
    ''' change events raised while the code itself sets controls, and 1 lets them reload.
    ''' </summary>
    Dim lf As Integer = 0
    ''' <summary>
    ''' Current result set. Each load or sort replaces it. Printing, export, clipboard, paging and
    ''' captions read it, and every link cell stores a row index into it in its Tag.
    ''' </summary>
    Dim dtRecords As New DataTable
    ''' <summary>
    ''' Zero-based index of the first row on the current page. setContent sets it to -1 when the
    ''' table is empty so that setBody draws nothing.
    ''' </summary>
    Dim pagerowstartcount As Integer
    ''' <summary>
    ''' Exclusive end index of the current page, clamped to the row count by setContent.
    ''' </summary>
    Dim pagerowendcount As Integer
    ''' <summary>
    ''' Rows per page. It also sets the grid row count: rowspan data rows plus a header row and a
    ''' border row.
    ''' </summary>
    Dim rowspan As Integer = 15
    ''' <summary>
    ''' Custom date range from the range dialog, used only by filter 4. Refresh and filter changes
    ''' reset both ends to the current time, and settings.DateInterval receives both before a filter
    ''' 4 load.
    ''' </summary>
    Dim fromDate As Date = Now         'used for a range of dates
    Dim tillDate As Date = Now
    ''' <summary>
    ''' Item number given to the constructor. When it is non-empty, the first load forces filter 4
    ''' and requests the itemno_list report for this value.
    ''' </summary>
    Dim m_ItemNo As String = ""

    Public Sub New(ByVal itemNo As String)
        InitializeComponent()
        m_ItemNo = itemNo
    End Sub

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        lf = 0
        ' When KeepAlive is true (the link handlers set it before navigating away), the returning
        ' page keeps its table, sort and page position, and this block skips the restore and
        ' reload.
        If Not KeepAlive Then

            loadInvStat99()
            'get saved keys

            Dim regMe As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)
            If Not regMe Is Nothing Then
                ' saveKeys writes the month flag as the text "True" or "False", which
                ' Convert.ToBoolean parses back. A missing value gives 0, which is False. A
                ' missing filter gives -1, which the code below replaces with filter 1.
                chkMonthInterval.IsChecked = Convert.ToBoolean(regMe.GetValue("month", 0))
                cmbMainFilter.SelectedIndex = Convert.ToInt32(regMe.GetValue("filter", -1))

                regMe.Close()
            End If

            ' The format is set before the date is assigned so the picker shows text in the day or
            ' month format that is in force.
            setDateFormat()
            'set date values
            DatePickerTransaction.SelectedDate = Now

            ' A saved filter is used only when there is no item number, because a constructor item
            ' number always overrides it with filter 4.
            If cmbMainFilter.SelectedIndex < 0 Then cmbMainFilter.SelectedIndex = 1
            If m_ItemNo.Length > 0 Then cmbMainFilter.SelectedIndex = 4

            lf = 1
            loadPage("")
        End If

        ' Also set on the KeepAlive path, because the link handlers leave lf at 1 and the change
        ' handlers must work again after returning.
        lf = 1

    End Sub


    Private Sub statBarSettings()


    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    ''' <summary>
    ''' Opens the user manual at the purchasing index as a separate window that does not block the
    ''' page.
    ''' </summary>
    Private Sub getHelpFile()
        Dim wn As New ManualWindow(valrevio.UserManual.PurchasingIndex, WindowTitle)
        wn.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        wn.Show()
    End Sub

    ''' <summary>
    ''' Returns to the previous journal entry when there is one. Because KeepAlive was not set by
    ''' this button, nothing forces that page to be the same instance.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            ' Without back history, the home page opens in this window.
            Me.NavigationService.Navigate(New Uri("hmp_mnp.xaml", UriKind.Relative))
        End If

    End Sub

    ''' <summary>
    ''' Exports the whole loaded table, not only the rows on the visible page.
    ''' </summary>
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim exD As New ExcelPrintData
        exD.CopyToExcel(dtRecords, "")

    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        If dtRecords.Rows.Count = 0 Then Exit Sub
        Dim P As New PrintGrids
        ' Printing works on a copy, so the columns hidden for print below stay visible in the
        ' on-screen grid, which reads dtRecords.
        P.SourceTable = dtRecords.Copy
        If P.SourceTable.Columns.Contains("OrderPO") Then
            ' as columns can come from internal manual depts or external sources only print this column if populated
            Dim PoRecords As Boolean = False
            For i As Integer = 0 To dtRecords.Rows.Count - 1
                ' A single non-empty OrderPO value anywhere in the table keeps the column in the
                ' printout.
                If dtRecords.Rows(i)("OrderPO") <> "" Then PoRecords = True
            Next
            If Not PoRecords Then
                P.SourceTable.Columns("OrderPO").ColumnMapping = System.Data.MappingType.Hidden
            End If


        End If
        ' The Customer column is always left out of the printout.
        If P.SourceTable.Columns.Contains("Customer") Then P.SourceTable.Columns("Customer").ColumnMapping = System.Data.MappingType.Hidden

        ' The print header repeats the filter name, the date caption, the record count and the
        ' summary text from txtStock, so it matches what the page shows.
        P.PrintDatatable(Title, cmbMainFilter.Text, txtInterval.Text, pelrirex.Strings1.RecordsFound(dtRecords.Rows.Count) & "    " & txtStock.Text, True, True, 3, 0)


    End Sub

    ''' <summary>
    ''' Copies the whole table as text rather than the current page.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Dim dAtaObject As Object = Strings2.TableToString(dtRecords, True)
        ' Passing True keeps the data on the clipboard after the application exits.
        Clipboard.SetDataObject(dAtaObject, True)

    End Sub

    ''' <summary>
    ''' The previous and next buttons only change the date, and this handler then does the reload
    ''' for them.
    ''' </summary>
    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If
        loadPage("")
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Steps back one day in day mode or one month in month mode, and the date-changed handler
    ''' reloads. AddMonths clamps to the month's last day, so going back from the 31st lands on the
    ''' 28th or 29th of February.
    ''' </summary>
    Private Sub btnPreviousDay_Click(sender As Object, e As RoutedEventArgs)
        If chkMonthInterval.IsChecked = False Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(-1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(-1)
        End If


    End Sub

    Private Sub btnNextDay_Click(sender As Object, e As RoutedEventArgs)
        If chkMonthInterval.IsChecked = False Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(1)
        End If


    End Sub

    ''' <summary>
    ''' Lets the user pick a from/till range for filter 4 and reloads only when the dialog returns
    ''' OK. The new range is used because loadPage passes fromDate and tillDate to loadAckLinesDB
    ''' for that filter.
    ''' </summary>
    Private Sub btnSelectNewDate_Click(sender As Object, e As RoutedEventArgs)
        Dim f As New CmpFromToDialog
        ' Centres the dialog on the primary screen by hand, using its own Width and Height.
        f.Top = (SystemParameters.PrimaryScreenHeight - f.Height) / 2
        f.Left = (SystemParameters.PrimaryScreenWidth - f.Width) / 2
        f.DateFrom.SelectedDate = fromDate
        f.DateTo.SelectedDate = tillDate
        f.ShowDialog()
        If f.DialogResult = True Then
            ' Dims the single-date picker while a custom range is in effect.
            DatePickerTransaction.Opacity = 0.1
            fromDate = f.DateFrom.SelectedDate
            tillDate = f.DateTo.SelectedDate
            loadPage("")

        End If

    End Sub
    ''' <summary>
    ''' Any filter change resets the custom date range to the current time before reloading.
    ''' </summary>
    Private Sub cmbMainFilter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If
        Dim item As String = CType(e.AddedItems(0), ComboBoxItem).Content.ToString
        'refilter page
        fromDate = Now
        tillDate = Now
        loadPage("")
        e.Handled = True


    End Sub

    ''' <summary>
    ''' lf is held at 0 while the format and date are reset, so that those changes start no load,
    ''' and a single explicit loadPage follows at the end.
    ''' </summary>
    Private Sub chkMonthInterval_Click(sender As Object, e As RoutedEventArgs)
        lf = 0
        setDateFormat()

        ' Setting the date to Nothing and back makes the picker redraw its text in the new format.
        ' Assigning the same value again would raise no change.
        Dim currentDate As Date = DatePickerTransaction.SelectedDate
        DatePickerTransaction.SelectedDate = Nothing
        DatePickerTransaction.SelectedDate = currentDate
        lf = 1

        loadPage("")
    End Sub
    ''' <summary>
    ''' The page resource strFormat2 is an ObjectDataProvider whose first method parameter is the
    ''' date format string. Refresh calls the method again so that every binding using the provider
    ''' shows the new format.
    ''' </summary>
    Private Sub setDateFormat()
        Dim T As ObjectDataProvider = CType(Me.Resources("strFormat2"), ObjectDataProvider)
        If chkMonthInterval.IsChecked = False Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"
            T.MethodParameters(0) = settings.getDisplayDateformat()
        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"
            ' Month mode shows the full month name followed by the four-digit year.
            T.MethodParameters(0) = "MMMM  yyyy"
        End If
        T.Refresh()

    End Sub

#Region "data"

    ''' <summary>
    ''' Main reload path. It maps the filter index to a report type: 0 lineno_search, 1 lineno, 2
    ''' lineno_nonstock, 3 lineno_withprices, and 4 itemno_list or dateraised. Filters 0 to 3 pass
    ''' the current time for both dates. AlternateLineNoSearch is the search text for filter 0 and
    ''' is passed through for dateraised.
    ''' </summary>
    Private Sub loadPage(ByVal AlternateLineNoSearch As String)

        Try
            If lf = 0 Then Exit Sub
            setToolBarDateFilter()

            ' For filters 0 to 3 the old rows are cleared and the empty grid is drawn before the
            ' service call. Filter 4 keeps the previous rows on screen until the new ones arrive.
            ' If the call fails, filters 0 to 3 are left empty and filter 4 still shows its
            ' earlier rows.
            If cmbMainFilter.SelectedIndex <> 4 Then ' do not cause page flicker
                dtRecords.Clear()
                setContent()
                setCaptionText()
            End If
            If cmbMainFilter.SelectedIndex = 0 Then 'search stock by alternate item
                ' An empty search falls back to the first combo entry, which is the most recent
                ' successful search because loadAckLinesDB inserts each one at the top.
                If AlternateLineNoSearch.Length = 0 Then
                    If cmbItemNo.Items.Count > 0 Then AlternateLineNoSearch = cmbItemNo.Items(0)
                    If AlternateLineNoSearch.Length = 0 Then
                        MessageBox.Show("Search value required", Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                        Exit Sub
                    End If

                End If
                ' Search values shorter than two characters are rejected. For example, a single
                ' character shows the message and no service call is made.
                If AlternateLineNoSearch.Length < 2 Then
                    MessageBox.Show("Search value must be atleast 2 characters", Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                    Exit Sub
                End If
                loadAckLinesDB(Now, Now, "lineno_search", AlternateLineNoSearch)
            ElseIf cmbMainFilter.SelectedIndex = 1 Then
                loadAckLinesDB(Now, Now, "lineno", "")
            ElseIf cmbMainFilter.SelectedIndex = 2 Then
                loadAckLinesDB(Now, Now, "lineno_nonstock", "")
            ElseIf cmbMainFilter.SelectedIndex = 3 Then
                loadAckLinesDB(Now, Now, "lineno_withprices", "")
            Else
                ' With a constructor item number, filter 4 lists that item's lines within the date
                ' interval. Without one, it lists lines by date raised.
                If cmbMainFilter.SelectedIndex = 4 And m_ItemNo.Length > 0 Then '(itemno filter)
                    Dim gl As New serviceDataContracts.glData
                    ' When settings.DateInterval returns False the load is abandoned, and the grid
                    ' keeps its previous rows because filter 4 did not clear them.
                    If settings.DateInterval(DatePickerTransaction, gl, Convert.ToBoolean(chkMonthInterval.IsChecked), fromDate, tillDate, False) = False Then Exit Sub

                    loadAckLinesDB(fromDate, tillDate, "itemno_list", m_ItemNo)
                ElseIf cmbMainFilter.SelectedIndex = 4 Then
                    Dim gl As New serviceDataContracts.glData
                    If settings.DateInterval(DatePickerTransaction, gl, Convert.ToBoolean(chkMonthInterval.IsChecked), fromDate, tillDate, False) = False Then Exit Sub

                    ' The date caption is set here and not in setCaptionText, which for filter 4
                    ' only writes the late-line count into txtStock.
                    loadAckLinesDB(fromDate, tillDate, "dateraised", AlternateLineNoSearch)
                    txtInterval.Text = Strings2.DateCaption(fromDate, tillDate)

                    DatePickerTransaction.Focus()
                End If
            End If
            ' Every load starts again on the first page.
            pagerowstartcount = 0
            pagerowendcount = 0

            setContent()
            setCaptionText()

        Catch ex As Exception
            ' Errors are logged and not rethrown, so the page stays open with whatever table it
            ' held.
            Dim Str As String = Title & ",  Error - unable to load"
            ErrorLog.WriteMsg(Str, ex, False)
        End Try


    End Sub
    Private Sub setToolBarDateFilter()
        txtInterval.Text = ""
        'set the filter DatePickers
        If cmbMainFilter.SelectedIndex <= 3 Then
            ' Filters 0 to 3 ignore dates, so every date control is hidden. Only filter 0 shows
            ' the search combo.
            chkMonthInterval.Visibility = Windows.Visibility.Collapsed
            DatePickerTransaction.Visibility = Windows.Visibility.Collapsed
            btnPreviousDay.Visibility = Windows.Visibility.Collapsed
            btnNextDay.Visibility = Windows.Visibility.Collapsed
            sep1.Visibility = Windows.Visibility.Collapsed
            btnSelectNewDate.Visibility = Windows.Visibility.Collapsed
            If cmbMainFilter.SelectedIndex = 0 Then
                cmbItemNo.Visibility = Windows.Visibility.Visible
            Else
                cmbItemNo.Visibility = Windows.Visibility.Collapsed
            End If
        ElseIf cmbMainFilter.SelectedIndex = 4 Then
            cmbItemNo.Visibility = Windows.Visibility.Collapsed
            chkMonthInterval.Visibility = Windows.Visibility.Visible
            DatePickerTransaction.Visibility = Windows.Visibility.Visible
            btnPreviousDay.Visibility = Windows.Visibility.Visible
            btnNextDay.Visibility = Windows.Visibility.Visible
            sep1.Visibility = Windows.Visibility.Visible
            btnSelectNewDate.Visibility = Windows.Visibility.Visible

        End If

        ' The summary line is hidden only for the search filter.
        If cmbMainFilter.SelectedIndex = 0 Then txtStock.Visibility = Windows.Visibility.Collapsed Else txtStock.Visibility = Windows.Visibility.Visible


    End Sub

    ''' <summary>
    ''' Creates a new service channel for each call from the shared factory and closes it after the
    ''' table arrives. Returns True on success, and on error logs it and returns False.
    ''' </summary>
    Private Function loadAckLinesDB(ByVal fromDate As Date, ByVal tillDate As Date, ByVal rptType As String, ByVal AlternateLineNoSearch As String) As Boolean
        Dim proxy As gartara.IOperations = Nothing
        Try
            Cursor = Cursors.Wait
            Dim gl As New serviceDataContracts.glData
            gl.fromDate = fromDate
            gl.tillDate = tillDate
            ' Each load uses its own channel. On failure it is aborted rather than closed, because
            ' closing a faulted channel would throw again.
            proxy = globals2.ChannelFactoryOp.CreateChannel()

            dtRecords = proxy.poCurrentOrdersLoad(gl, rptType, AlternateLineNoSearch, My.Settings.UserID, valrevio.globals1.m_UserS)
            CType(proxy, System.ServiceModel.Channels.IChannel).Close()
            ' JobNoID is hidden so the grid and print loops skip it, but HyperLinkforJobNo_MouseUp
            ' still reads it by row index when a line link is clicked.
            If dtRecords.Columns.Contains("JobNoID") Then dtRecords.Columns("JobNoID").ColumnMapping = System.Data.MappingType.Hidden

            'move the search value to the top of the combo list
            If AlternateLineNoSearch.Length > 0 And dtRecords.Rows.Count > 0 Then ' go to top of stack
                ' lf is set to 0 while the item list changes, so that cmbItemNo_SelectionChanged
                ' does not start a nested loadPage. Only searches that return at least one row are
                ' remembered. Because the item filter passes m_ItemNo as the search value, that
                ' value is also added to the list.
                lf = 0
                removeItemSearchValue(AlternateLineNoSearch)
                cmbItemNo.Items.Insert(0, AlternateLineNoSearch)
                lf = 1
            End If
            Cursor = Cursors.Arrow

            Return True
        Catch ex As Exception
            Cursor = Cursors.Arrow
            ' The channel is aborted only if it was created before the error.
            If proxy IsNot Nothing Then CType(proxy, System.ServiceModel.Channels.IChannel).Abort()
            Dim Str As String = Title & " , Error  - unable to load "
            ErrorLog.WriteMsg(Str, ex, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resets the custom range to the current time and reloads the current filter.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)

        fromDate = Now
        tillDate = Now
        loadPage("")

    End Sub
    ''' <summary>
    ''' Writes the caption and summary for the current filter from the rows just loaded. Filters 1
    ''' and 2 count late lines and total lateness. Filter 3 totals the value on order. Filter 4
    ''' counts late lines that still have quantity on order.
    ''' </summary>
    Private Sub setCaptionText()
        ' set labels
        txtStock.Foreground = Brushes.Black
        ' Reads the first combo item, which is the search that loadAckLinesDB has just moved to
        ' the top.
        If cmbMainFilter.SelectedIndex = 0 Then 'item no of filter value
            If dtRecords.Rows.Count > 0 Then
                txtInterval.Text = "Current Search: " & cmbItemNo.Items(0).ToString
            Else
                txtInterval.Text = pelrirex.Strings1.RecordNotFound & ": " & cmbItemNo.Text
            End If
        ElseIf cmbMainFilter.SelectedIndex = 1 OrElse cmbMainFilter.SelectedIndex = 2 Then
            ' count late orders
            Dim lateLineCounter As Integer
            ' The sum is kept in minutes and converted to days when shown. For example, one line
            ' late by 1 day and one by 12 hours give 1440 + 720 = 2160 minutes, which shows as
            ' 1.50 days.
            Dim LatenessCounter As Decimal
            Dim ediTdate As Date
            Dim diff As TimeSpan
            Dim x As Integer
            ' A line counts as late when its Required date is before the current time, whatever
            ' quantity is still on order.
            For x = 0 To dtRecords.Rows.Count - 1
                ediTdate = DateTime.Parse(dtRecords.Rows(x)("Required"))
                If ediTdate < Now Then
                    diff = Now - ediTdate
                    LatenessCounter += diff.TotalMinutes
                    lateLineCounter += 1
                End If
            Next
            ' 1440 is the number of minutes in a day.
            txtStock.Text = "Line Nos Late: " & lateLineCounter.ToString & "     Lateness Sum: " & Convert.ToDecimal(LatenessCounter / 1440).ToString("N2") & " days"
        ElseIf cmbMainFilter.SelectedIndex = 3 Then  'withprices , get unit sums
            ' Uses two Run inlines so the label and the amount can be styled differently. Clearing
            ' them first stops the previous total from being kept.
            txtStock.Inlines.Clear()
            Dim gTotal As Decimal
            For i As Integer = 0 To dtRecords.Rows.Count - 1
                ' Value on order is unit price times outstanding quantity summed over all rows.
                ' For example, 10 at 2.50 and 4 at 1.25 give 25.00 + 5.00 = 30.00.
                gTotal += dtRecords.Rows(i)("UnitPrice") * dtRecords.Rows(i)("OnOrder")
            Next

            Dim sGTotal As New System.Windows.Documents.Run("Total Value: ")
            sGTotal.FontStyle = FontStyles.Italic

            Dim sGTotalValue As New System.Windows.Documents.Run(My.Settings.CurrencySymbol & gTotal.ToString("N2"))
            sGTotalValue.Foreground = Brushes.DarkBlue

            txtStock.Inlines.Add(sGTotal)
            txtStock.Inlines.Add(sGTotalValue)

        ElseIf cmbMainFilter.SelectedIndex = 4 Then  'dateraised
            Dim lateLineCounter As Integer
            For i As Integer = 0 To dtRecords.Rows.Count - 1
                ' Unlike filters 1 and 2, a past Required date counts here only while OnOrder is
                ' above zero.
                If DateTime.Parse(dtRecords.Rows(i)("Required")) < Now And dtRecords.Rows(i)("OnOrder") > 0 Then lateLineCounter += 1
            Next
            txtStock.Text = "Line Nos Late: " & lateLineCounter.ToString

        End If


    End Sub
    'load item no list items from a plain text file
    Private Function loadInvStat99() As Boolean
        ' Recent search values are kept one per line in a text file named after the page, in the
        ' user's local program data folder. When the file is missing, the combo list is left
        ' unchanged.
        Try

            'load records index99.txt
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData & "\" & Name & "__index99.txt") = True Then
                ' The list is cleared only once the file is known to exist, so the file replaces
                ' the list and does not add to it.
                cmbItemNo.Items.Clear()
                ' The True argument lets the reader detect the encoding from a byte order mark.
                Dim s As New System.IO.StreamReader(filepaths.LocalUserProgramData & "\" & Name & "__index99.txt", True)

                ' Each line, including an empty one, becomes a combo item in file order, so the
                ' most recent search comes first.
                Do While s.Peek <> -1
                    cmbItemNo.Items.Add(s.ReadLine)
                Loop
                s.Close()
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToReadSavedIndexFile(Title), ex, False)
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Pressing Enter searches for the typed text. In WPF, Key.Enter and Key.Return are the same
    ''' value.
    ''' </summary>
    Private Sub cmbItemNo_Keydown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            loadPage(cmbItemNo.Text)
            e.Handled = True
        End If

    End Sub
    ''' <summary>
    ''' Choosing a remembered value reloads with it. lf blocks this while the code rearranges the
    ''' list.
    ''' </summary>
    Private Sub cmbItemNo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If
        loadPage(cmbItemNo.SelectedItem)
        e.Handled = True

    End Sub
    ''' <summary>
    ''' Items.Remove removes only the first match, so the function calls itself until Contains
    ''' fails. For example, A, B, A becomes B, A and then B. Matching uses string equality, so
    ''' values that differ only in letter case are both kept. Always returns True.
    ''' </summary>
    Private Function removeItemSearchValue(ByVal searchStr As String) As Boolean
        If cmbItemNo.Items.Contains(searchStr) Then
            cmbItemNo.Items.Remove(searchStr)
            'remove all values which match
            removeItemSearchValue(searchStr)
        End If
        Return True
    End Function

#End Region
#Region "Page"
    Private Sub MouseUp_NavEndPage(sender As Object, e As MouseButtonEventArgs)

        ' The page count rounds up. For example, 32 rows at 15 per page gives a ceiling of 2.13,
        ' which is 3 pages, and the last page starts at row index 30.
        Dim pagecount As Integer = Math.Ceiling(dtRecords.Rows.Count / rowspan).ToString
        pagecount -= 1

        pagerowstartcount = rowspan * pagecount
        setContent()
        e.Handled = True


    End Sub
    ''' <summary>
    ''' Enter on the page box jumps to the typed page number. Values above the page count go to the
    ''' last page.
    ''' </summary>
    Private Sub lblCurrentPage_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            If isWholeNumber.valid(lblCurrentPage.Text) = True Then
                If dtRecords.Rows.Count = 0 Then Exit Sub
                Dim pagecount As Integer = CInt(lblCurrentPage.Text)
                ' For example, with 32 rows, typing 9 is clamped to page 3, so the page starts at
                ' index 30 and shows rows 31 to 32.
                If pagecount > Math.Ceiling(dtRecords.Rows.Count / rowspan) Then pagecount = Math.Ceiling(dtRecords.Rows.Count / rowspan)
                pagecount -= 1
                pagerowstartcount = rowspan * pagecount
                setContent()
                e.Handled = True
            End If
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds the whole grid for the current page. It clamps the page end, updates the record and
    ''' page captions and the previous/next links, recreates the row and column definitions and
    ''' headers, and then calls setBody for the data cells.
    ''' </summary>
    Private Sub setContent()
        'start count
        pagerowendcount = pagerowstartcount + rowspan
        ' For example, a start of 15 with 32 rows gives an end of 30, and the caption reads 16 -
        ' 30 of 32.
        If pagerowendcount > dtRecords.Rows.Count Then pagerowendcount = dtRecords.Rows.Count
        ' An empty table would otherwise read 1 - 0 of 0. Setting -1 makes it read 0 - 0 of 0 and
        ' tells setBody to draw nothing.
        If pagerowstartcount = 0 And pagerowendcount = 0 Then pagerowstartcount = -1
        txtRowCount.Text = "Records Found: " & (pagerowstartcount + 1).ToString & " - " & (pagerowendcount).ToString & " of " & dtRecords.Rows.Count.ToString
        'paging
        lblCurrentPage.Text = Math.Ceiling((pagerowstartcount + 1) / rowspan)
        lblPageCount.Text = Math.Ceiling(dtRecords.Rows.Count / rowspan).ToString

        If dtRecords.Rows.Count < pagerowendcount Then
            hypNext.IsEnabled = False
        Else
            If pagerowendcount >= dtRecords.Rows.Count Then
                'end of recordset reached
                hypNext.IsEnabled = False
            Else
                hypNext.IsEnabled = True
            End If
        End If


        ' Previous is disabled on the first page and for an empty table (-1).
        If pagerowstartcount <= 0 Then
            hypPrevious.IsEnabled = False
        Else
            hypPrevious.IsEnabled = True
        End If
        'end count
        dg1.Children.Clear()
        ' Children and definitions are cleared together, so no cell from the previous page
        ' remains.
        dg1.ColumnDefinitions.Clear()
        dg1.RowDefinitions.Clear()
        Dim totColonSpan As Integer
        'set rows
        Dim i As Integer

        ' Creates rowspan + 2 rows. Row 0 is the auto-height header with a minimum of 28, row 1 is
        ' the auto-height border row, and the remaining rows share the height equally for the data
        ' rows.
        For i = 0 To rowspan + 1 ' add 2 to row as first row is statbar (column description)
            Dim rD As New RowDefinition 'this grids repesents Pros:(loading records), cons:( selection, tabbing is poor)

            If i = 0 Then
                rD.Height = New GridLength(1, GridUnitType.Auto)
                rD.MinHeight = 28
            ElseIf i = 1 Then
                rD.Height = New GridLength(1, GridUnitType.Auto)
            Else
                rD.Height = New GridLength(1, GridUnitType.Star)
            End If
            dg1.RowDefinitions.Add(rD)

        Next
        ' With an offset of 1, the column loops run from 0 to Count - 1, so every table column is
        ' visited.
        Dim offset As Integer = 1
        Dim i2 As Integer
        For i2 = 0 To dtRecords.Columns.Count - offset
            ' The span counts hidden columns too, because it is increased before the hidden check.
            ' The header border and each row background use it as their column span.
            totColonSpan += 1 'gridrowspan
            If dtRecords.Columns(i2).ColumnMapping = System.Data.MappingType.Hidden Then GoTo nextColumn
            Dim cD As New ColumnDefinition
            ' Description takes the remaining width with a star size, and every other visible
            ' column sizes to its content.
            If dtRecords.Columns(i2).ColumnName = "Description" Then
                cD.Width = New GridLength(1, GridUnitType.Star)
                dg1.ColumnDefinitions.Add(cD)
            ElseIf dtRecords.Columns(i2).ColumnName = "OnOrder" Then
                dtRecords.Columns(i2).ColumnName = "OnOrder"
                cD.Width = New GridLength(1, GridUnitType.Auto)
                dg1.ColumnDefinitions.Add(cD)
            Else
                cD.Width = New GridLength(1, GridUnitType.Auto)
                dg1.ColumnDefinitions.Add(cD)
            End If
nextColumn:
        Next
        ' A span of at least 1 keeps the border valid when the table has no columns.
        If totColonSpan = 0 Then totColonSpan = 1
        'set column headings the page handle cuts off the screen
        For i = 0 To dtRecords.Columns.Count - offset
            ' Headers are placed at the table's column index, the same index setBody uses for the
            ' data cells, so a header and its data share a grid column.
            If dtRecords.Columns(i).ColumnMapping = System.Data.MappingType.Hidden Then GoTo nextColumnheading
            ' The AccountNo header shows the shorter text Account, centred. Its tooltip still
            ' carries the column name.
            If dtRecords.Columns(i).ColumnName.ToString = "AccountNo" Then
                dg1.Children.Add(getColHeaderTextblock(0, i, "Account", Strings2.setMiddleSpace(dtRecords.Columns(i).ColumnName.ToString), HorizontalAlignment.Center))
            Else
                dg1.Children.Add(getColHeaderTextblock(0, i, Strings2.setMiddleSpace(dtRecords.Columns(i).ColumnName.ToString), Strings2.setMiddleSpace(dtRecords.Columns(i).ColumnName.ToString), HorizontalAlignment.Left))
            End If
nextColumnheading:
        Next
        'thick border under data headers
        Dim border1 As New System.Windows.Shapes.Rectangle ' forms a border around stock data
        border1.HorizontalAlignment = HorizontalAlignment.Stretch
        border1.Stroke = Brushes.DarkGray
        border1.StrokeThickness = 2
        ' The border sits in row 1, between the headers and the first data row, and spans all
        ' counted columns.
        Grid.SetRow(border1, 1)
        Grid.SetColumn(border1, 0)
        Grid.SetColumnSpan(border1, totColonSpan)

        dg1.Children.Add(border1)


        ' setBody reads pagerowstartcount and pagerowendcount as this method has just set them.
        setBody(offset, totColonSpan)


    End Sub

    ''' <summary>
    ''' Adds one grid row per table row in the page range. Each row gets a background element that
    ''' alternates with the row number, then one cell per visible column, formatted by column name.
    ''' </summary>
    Private Sub setBody(ByVal columnoffset As Integer, ByVal colspan As Integer)

        Dim iRow As Integer 'record number in recset
        ' A start of -1 means setContent found an empty table.
        If pagerowstartcount < 0 Then Exit Sub

        If pagerowstartcount = pagerowendcount Then Exit Sub
        ' Screen rows start at 2 because rows 0 and 1 hold the headers and the border.
        Dim iPageRows As Integer = 2 'pagerows on screen

        For iRow = pagerowstartcount To pagerowendcount - 1
            ' Even screen rows get the element from RGrid.StackPanel and odd rows the one from
            ' RGrid.Border, each spanning all columns.
            If iPageRows Mod 2 = 0 Then
                dg1.Children.Add(RGrid.StackPanel(iPageRows, 0, colspan))
            Else
                dg1.Children.Add(RGrid.Border(iPageRows, 0, colspan))
            End If
            Dim ix As Integer
            For ix = 0 To dtRecords.Columns.Count - columnoffset
                If dtRecords.Columns(ix).ColumnMapping = System.Data.MappingType.Hidden Then GoTo nextColumnbody
                ' Because of Option Compare Text, these name tests ignore letter case. The
                ' Required column goes to RGrid.ContentTextblockOrderLate as a DateTime.
                If dtRecords.Columns(ix).ColumnName = "Required" Then
                    dg1.Children.Add(RGrid.ContentTextblockOrderLate(iPageRows, ix, Convert.ToDateTime(dtRecords.Rows(iRow)(ix)), HorizontalAlignment.Center))
                Else
                    If dtRecords.Columns(ix).ColumnName = "LineNo" Then
                        ' LineNo and OnOrder cells both open the line detail page. They differ
                        ' only in text, alignment and colour. iRow is the table index that the
                        ' click handler reads back from Tag.
                        dg1.Children.Add(getTextblockLineNoHyperLink(iPageRows, ix, dtRecords.Rows(iRow)(ix).ToString, iRow, HorizontalAlignment.Left, Brushes.Blue))
                    ElseIf dtRecords.Columns(ix).ColumnName.ToString = "Printed" Then
                        ' Printed values are parsed and shown as a short date in the current
                        ' culture.
                        dg1.Children.Add(RGrid.ContentTextblock(iPageRows, ix, Date.Parse(dtRecords.Rows(iRow)(ix)).ToString("d"), HorizontalAlignment.Right, True))
                    ElseIf dtRecords.Columns(ix).ColumnName.ToString = "AccountNo" Then
                        dg1.Children.Add(getTextblockAccountNoHyperLink(iPageRows, ix, dtRecords.Rows(iRow)(ix).ToString, iRow, HorizontalAlignment.Center))
                    ElseIf dtRecords.Columns(ix).ColumnName = "ItemNumber" Then
                        dg1.Children.Add(getTextblockItemNoHyperLink(iPageRows, ix, dtRecords.Rows(iRow)(ix).ToString, iRow))
                    ElseIf dtRecords.Columns(ix).ColumnName = "OnOrder" Then
                        ' Quantities and amounts are shown with two decimals and right-aligned.
                        dg1.Children.Add(getTextblockLineNoHyperLink(iPageRows, ix, Convert.ToDecimal(dtRecords.Rows(iRow)(ix)).ToString("N2"), iRow, HorizontalAlignment.Right, Brushes.Black))
                    ElseIf dtRecords.Columns(ix).ColumnName = "Status" Then
                        dg1.Children.Add(RGrid.ContentTextblock(iPageRows, ix, dtRecords.Rows(iRow)(ix).ToString, HorizontalAlignment.Left, True))
                    ElseIf dtRecords.Columns(ix).ColumnName = "Received" Then
                        dg1.Children.Add(RGrid.ContentTextblock(iPageRows, ix, Convert.ToDecimal(dtRecords.Rows(iRow)(ix)).ToString("N2"), HorizontalAlignment.Right, True))
                    ElseIf dtRecords.Columns(ix).ColumnName = "UnitPrice" OrElse dtRecords.Columns(ix).ColumnName = "Disc" Then 'total Value
                        dg1.Children.Add(RGrid.ContentTextblock(iPageRows, ix, Convert.ToDecimal(dtRecords.Rows(iRow)(ix)).ToString("N2"), HorizontalAlignment.Right, True))
                    Else
                        dg1.Children.Add(RGrid.ContentTextblock(iPageRows, ix, dtRecords.Rows(iRow)(ix).ToString, HorizontalAlignment.Left, True))
                    End If
                End If
nextColumnbody:
            Next
            iPageRows += 1
        Next

    End Sub


    ''' <summary>
    ''' Builds a clickable account cell. Its Tag holds the table row index, and hovering underlines
    ''' it. The alignment passed in replaces the earlier Left setting.
    ''' </summary>
    Private Function getTextblockAccountNoHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer, ByVal horizontalalignment As HorizontalAlignment) As TextBlock

        Dim textblockName As New TextBlock
        textblockName.ToolTip = "View account details"
        ' The row index stays valid after sorting, because a sort rebuilds every cell from the new
        ' table.
        textblockName.Tag = linkrow
        textblockName.Foreground = Brushes.Black
        AddHandler textblockName.MouseLeftButtonUp, AddressOf HyperLinkforAccountNo_MouseUp
        AddHandler textblockName.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler textblockName.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave

        textblockName.Text = Text
        textblockName.Margin = New Thickness(5, 0, 10, 0)
        textblockName.HorizontalAlignment = HorizontalAlignment.Left
        textblockName.VerticalAlignment = Windows.VerticalAlignment.Center
        textblockName.HorizontalAlignment = horizontalalignment
        Grid.SetRow(textblockName, row)
        Grid.SetColumn(textblockName, col)
        Return textblockName
    End Function
    ''' <summary>
    ''' Opens the account page for the clicked row's AccountNo, using the fixed argument "PL".
    ''' </summary>
    Private Sub HyperLinkforAccountNo_MouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim Tb As TextBlock = CType(e.Source, TextBlock)
        Dim row As Integer = CInt(Tb.Tag)
        ' KeepAlive is set before navigating, so when the user comes back Page_Loaded keeps the
        ' current table, sort and page instead of reloading.
        KeepAlive = True
        Dim m_Page As New AccountPage("PL", dtRecords.Rows(row)("AccountNo"))
        Me.NavigationService.Navigate(m_Page)
        ' The clicked cell turns dark red so it shows as visited while this grid page stays built.
        Tb.Foreground = Brushes.DarkRed

    End Sub
    ''' <summary>
    ''' Builds a clickable item number cell, always left-aligned. Its Tag holds the table row index
    ''' for HyperLinkforItemNo_MouseUp.
    ''' </summary>
    Private Function getTextblockItemNoHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBlock

        Dim textblockName As New TextBlock
        textblockName.ToolTip = "View item details"
        textblockName.Tag = linkrow
        textblockName.Foreground = Brushes.Black
        AddHandler textblockName.MouseLeftButtonUp, AddressOf HyperLinkforItemNo_MouseUp
        AddHandler textblockName.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler textblockName.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave

        textblockName.Text = Text
        textblockName.Margin = New Thickness(5, 0, 10, 0)
        textblockName.HorizontalAlignment = HorizontalAlignment.Left
        textblockName.VerticalAlignment = Windows.VerticalAlignment.Center
        Grid.SetRow(textblockName, row)
        Grid.SetColumn(textblockName, col)

        Return textblockName
    End Function
    ''' <summary>
    ''' Builds a line detail link. The caller chooses the text colour, so LineNo cells are blue and
    ''' OnOrder cells are black. It handles MouseUp, which responds to any mouse button.
    ''' </summary>
    Private Function getTextblockLineNoHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer, ByVal HorizontalAlignment As HorizontalAlignment, ByVal foreGround As Brush) As TextBlock

        Dim TextBlockName As New TextBlock
        TextBlockName.ToolTip = "View line details"
        TextBlockName.Tag = linkrow
        TextBlockName.Foreground = foreGround
        AddHandler TextBlockName.MouseUp, AddressOf HyperLinkforJobNo_MouseUp
        AddHandler TextBlockName.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler TextBlockName.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave

        TextBlockName.Text = Text
        TextBlockName.Margin = New Thickness(5, 0, 10, 0)
        TextBlockName.HorizontalAlignment = HorizontalAlignment
        TextBlockName.VerticalAlignment = Windows.VerticalAlignment.Center
        Grid.SetRow(TextBlockName, row)
        Grid.SetColumn(TextBlockName, col)

        Return TextBlockName
    End Function

    ''' <summary>
    ''' Opens the line detail page using the hidden JobNoID of the clicked row.
    ''' </summary>
    Private Sub HyperLinkforJobNo_MouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim Tb As TextBlock = CType(e.Source, TextBlock)
        Dim row As Integer = CInt(Tb.Tag)
        KeepAlive = True
        ' The row is looked up in dtRecords as it is at click time, the same table the cells were
        ' drawn from.
        Dim m_Page As New ProdItemOrderPage(0, dtRecords.Rows(row)("JobNoID"))
        Me.NavigationService.Navigate(m_Page)
        Tb.Foreground = Brushes.DarkRed


    End Sub
    ''' <summary>
    ''' Opens the item details page for the clicked row's ItemNumber. KeepAlive keeps this page for
    ''' the return.
    ''' </summary>
    Private Sub HyperLinkforItemNo_MouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim Tb As TextBlock = CType(e.Source, TextBlock)
        Dim row As Integer = CInt(Tb.Tag)
        KeepAlive = True
        Dim m_Page As New ItemDetailsPage(dtRecords.Rows(row)("ItemNumber"))
        Me.NavigationService.Navigate(m_Page)
        Tb.Foreground = Brushes.DarkRed


    End Sub

    ''' <summary>
    ''' Underlines a link cell while the pointer is over it.
    ''' </summary>
    Private Sub TextBlockforHyperLink_MouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs)

        Dim Tb As TextBlock = CType(e.Source, TextBlock)
        Tb.TextDecorations = TextDecorations.Underline

    End Sub


    ''' <summary>
    ''' Removes the underline when the pointer leaves.
    ''' </summary>
    Private Sub TextBlockforHyperLink_MouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs)

        Dim Tb As TextBlock = CType(e.Source, TextBlock)
        Tb.TextDecorations = Nothing

    End Sub

    ''' <summary>
    ''' Builds a header cell with a context menu for sorting. Each menu item's Tag holds the column
    ''' index, which the sort handlers pass to tableSort.sorted.
    ''' </summary>
    Private Function getColHeaderTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal Tooltip As String, ByVal horizontalalignment As HorizontalAlignment) As TextBlock

        Dim TextBlockName As TextBlock = RGrid.ContentTextblock(row, col, Text, horizontalalignment, True)
        TextBlockName.ToolTip = Tooltip
        TextBlockName.HorizontalAlignment = horizontalalignment
        TextBlockName.VerticalAlignment = Windows.VerticalAlignment.Center
        TextBlockName.FontSize = 12


        Dim cxMenu As New System.Windows.Controls.ContextMenu
        Dim cxAscending As New MenuItem
        cxAscending.Tag = col
        cxAscending.Header = "Ascending"
        AddHandler cxAscending.Click, AddressOf ContextMenuSortAscending_Click
        Dim cxDescending As New MenuItem
        cxDescending.Tag = col
        cxDescending.Header = "Descending"
        AddHandler cxDescending.Click, AddressOf ContextMenuSortDescending_Click


        cxMenu.Items.Add(cxAscending)
        cxMenu.Items.Add(cxDescending)

        TextBlockName.ContextMenu = cxMenu

        Return TextBlockName

    End Function
    Private Sub ContextMenuSortAscending_Click(sender As Object, e As RoutedEventArgs)
        Dim Mnu As MenuItem = CType(e.Source, MenuItem)
        ' Replaces the table with a sorted copy and redraws from the first page. There is no
        ' service call, and the captions stay as they were because they do not depend on row
        ' order.
        dtRecords = tableSort.sorted(dtRecords, Mnu.Tag, True, Nothing).Copy
        pagerowstartcount = 0
        pagerowendcount = 0
        setContent()

    End Sub
    Private Sub ContextMenuSortDescending_Click(sender As Object, e As RoutedEventArgs)
        Dim Mnu As MenuItem = CType(e.Source, MenuItem)
        dtRecords = tableSort.sorted(dtRecords, Mnu.Tag, False, Nothing).Copy
        pagerowstartcount = 0
        pagerowendcount = 0
        setContent()

    End Sub

    ''' <summary>
    ''' Moves back one page. For example, a start of 15 becomes 0. The link is disabled on the first
    ''' page, so the start does not go below 0 from here. KeepAlive is cleared, so a later Loaded
    ''' event does the full restore and reload unless a link sets it again first.
    ''' </summary>
    Private Sub hypPrevious_Click(sender As Object, e As RoutedEventArgs)
        ' grid row contents are constant allow actibve records
        KeepAlive = False
        pagerowstartcount = pagerowstartcount - rowspan
        setContent()

    End Sub

    ''' <summary>
    ''' Moves forward one page. setContent disables the link once the page end reaches the row
    ''' count, so the start does not move past the last page.
    ''' </summary>
    Private Sub hypNext_Click(sender As Object, e As RoutedEventArgs)

        KeepAlive = False
        pagerowstartcount = pagerowstartcount + rowspan
        setContent()

    End Sub
#End Region

    ''' <summary>
    ''' Unloaded also fires when a link navigates to a detail page, so the settings are saved then
    ''' as well.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        saveKeys()

    End Sub

    ''' <summary>
    ''' Saves the day/month mode and the filter index as text under the page's own registry key,
    ''' creating the key when it is missing. It then rewrites the search history file. Errors in
    ''' either part are swallowed.
    ''' </summary>
    Private Sub saveKeys()

        ' CreateSubKey also opens a key that already exists, so the Else branch works whether or
        ' not the parent key is present.
        Try
            'save to regedit
            Dim regMe As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)
            If Not regMe Is Nothing Then
                regMe.SetValue("month", chkMonthInterval.IsChecked.ToString)
                regMe.SetValue("filter", cmbMainFilter.SelectedIndex.ToString)

                regMe.Close()
            Else
                Dim reg As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim xRegkey As RegistryKey = reg.CreateSubKey("Beltevex")
                Dim regKey As RegistryKey = xRegkey.CreateSubKey(Name)
                regKey.SetValue("month", chkMonthInterval.IsChecked.ToString)
                regKey.SetValue("filter", cmbMainFilter.SelectedIndex.ToString)
                regKey.Close()

            End If
        Catch ex As Exception
        End Try

        'save listbox name index 99
        Try
            ' An empty list leaves the existing file untouched. Otherwise the file is overwritten
            ' from the top of the list, where the newest searches are.
            If cmbItemNo.Items.Count > 0 Then
                Dim sW As New System.IO.StreamWriter(filepaths.LocalUserProgramData & "\" & Name & "__index99.txt", False)
                For Each s As String In cmbItemNo.Items
                    ' A Dim without an initializer inside a VB loop keeps its value across
                    ' iterations, so i counts every item, including skipped empty ones. At most 24
                    ' lines are written.
                    Dim i As Integer
                    If s.Length > 0 Then sW.WriteLine(s)
                    i += 1
                    If i = 24 Then Exit For
                Next
                sW.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub


End Class
