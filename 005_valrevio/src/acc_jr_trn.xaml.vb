' Shows a sales or purchase journal, chosen by the ledger code passed to the constructor, as a
' paged grid built by hand from a DataTable fetched over a service channel. The page has three
' filter modes: a date or month interval, a search by invoice number, and a list of journals
' needing posting. Each change of filter, date or search goes through loadJournalDetails, which
' refills dtRecords, recomputes the totals and redraws the grid through setContent and setBody.
' The shared field lf gates the event handlers, so setting controls during setup does not start
' extra loads. Unposted rows can be sent to a transfer dialog and are then marked posted locally,
' and display options and recent invoice searches are saved when the page unloads and restored
' when it loads.
Option Compare Text

Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Navigation
Imports System.Windows.Shapes
Imports Microsoft.Win32
Imports gartara
Imports gartara.serviceDataContracts
Imports pelrirex
Imports mireto

Partial Public Class JournalTransactionPage

    Inherits Page

    ''' <summary>
    ''' Load flag. While it is 0, the selection, date and checkbox handlers and loadJournalDetails
    ''' return at once. Code that changes controls in bulk sets it to 0 first and back to 1
    ''' afterwards, so only one deliberate load runs.
    ''' </summary>
    Dim lf As Integer = 0
    ''' <summary>
    ''' Rows currently shown. It is replaced on each load and each sort, and the grid, totals,
    ''' print, Excel and clipboard output all read from it.
    ''' </summary>
    Dim dtRecords As DataTable = New DataTable
    ''' <summary>
    ''' Custom range from the date-range dialog. setMainFilter resets it to Now on every filter
    ''' change, and it is passed to settings.DateInterval together with the date picker.
    ''' </summary>
    Dim fromDate As DateTime = Now
    Dim tillDate As DateTime = Now
    Dim bmpOK As New BitmapImage()
    Dim bmpNotPosted As New BitmapImage()

    ''' <summary>
    ''' Index of the first dtRecords row on the current page. It is moved by rowspan for next and
    ''' previous, set directly for the last page and typed page numbers, and reset to 0 whenever
    ''' setContent(True) is called.
    ''' </summary>
    Dim pagerowstartcount As Integer
    ''' <summary>
    ''' Exclusive end row for setBody. It is reset to 0 together with the start, and setBody draws
    ''' nothing when the two are equal.
    ''' </summary>
    Dim pagerowendcount As Integer
    ''' <summary>
    ''' Rows per page. With 40 rows, Math.Ceiling(40 / 15) gives 3 pages.
    ''' </summary>
    Dim rowspan As Integer = 15

    ''' <summary>
    ''' Ledger code. The code handles only "SL" and "PL", and it selects the filter captions, the
    ''' service call, the journal type and the page to return to.
    ''' </summary>
    Dim m_Ledger As String = String.Empty

    ''' <summary>
    ''' Kept in step with chkDecimals by setDecimalPoints. strRoundDec is the standard numeric
    ''' format used for every money column and total.
    ''' </summary>
    Dim decimalsInv As Integer = 2
    Dim strRoundDec As String = "N2"

    Public Sub New(Ledger As String)
        InitializeComponent()
        ' Also used to build the registry subkey name and the search file name, so sales and
        ' purchase views keep separate settings.
        m_Ledger = Ledger

    End Sub

#Region "  Load Page and Static Settings "
    ''' <summary>
    ''' Runs again each time the page is shown. Setup happens only when KeepAlive is False, so
    ''' returning from a linked page, which sets KeepAlive True before navigating, keeps the current
    ''' list, filter and page.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' lf stays 0 while the filter combo and date picker are set, so those changes do not each
        ' trigger a load. It is then set to 1 before setMainFilter and the single
        ' loadJournalDetails call.
        Try
            If KeepAlive = False Then
                lf = 0
                ' The subkey is the page Name joined to the ledger code. Values are written as
                ' "True"/"False" strings by saveIndexes, and Convert.ToBoolean reads both these
                ' strings and the numeric defaults.
                Dim surname As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name & "_" & m_Ledger, True)
                If Not surname Is Nothing Then
                    ' The default 1 gives two decimals and the default 0 gives the day interval
                    ' when the values are missing.
                    chkDecimals.IsChecked = Convert.ToBoolean(surname.GetValue("decimals", 1))
                    chkMonthInterval.IsChecked = Convert.ToBoolean(surname.GetValue("month", 0))
                    surname.Close()
                End If
                ' statBarSettings fills the filter combo, so it must run before SelectedIndex = 0.
                ' setDateFormat must run after the month checkbox is restored, because the format
                ' depends on it.
                loadInvStat99()
                statBarSettings()
                cmbMainFilter.SelectedIndex = 0

                setDateFormat()
                DatePickerTransaction.SelectedDate = Now
                lf = 1
                setMainFilter()       'set position of elements and types of cols to be loaded for each combo selection
                setDecimalPoints()
                loadJournalDetails("")
                DatePickerTransaction.Focus()
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the posted and not-posted icons and fills the filter combo with three captions for the
    ''' ledger. Their order matches the SelectedIndex values 0, 1 and 2 tested throughout the page.
    ''' </summary>
    Private Sub statBarSettings()
        Try
            ' A BitmapImage can be initialised only once, so each image is set up only while it
            ' has no UriSource. A repeat call then skips the initialisation.
            If bmpOK.UriSource Is Nothing Then
                bmpOK.BeginInit()
                bmpOK.UriSource = New Uri(filepaths.PostedImageURI())
                bmpOK.EndInit()
            End If

            If bmpNotPosted.UriSource Is Nothing Then
                bmpNotPosted.BeginInit()
                bmpNotPosted.UriSource = New Uri(filepaths.NotPostedImageURI())
                bmpNotPosted.EndInit()
            End If

            cmbMainFilter.Items.Clear()
            ' Any ledger code other than "SL" or "PL" leaves the combo empty.
            If m_Ledger = "SL" Then
                cmbMainFilter.Items.Add("Sales Journal")
                cmbMainFilter.Items.Add("Sales Journal Invoice Search")
                cmbMainFilter.Items.Add("Sales Journal Post Required")
            ElseIf m_Ledger = "PL" Then
                cmbMainFilter.Items.Add("Purchase Journal")
                cmbMainFilter.Items.Add("Purchase Journal Invoice Search")
                cmbMainFilter.Items.Add("Purchase Journal Post Required")
            End If
        Catch ex As Exception
            Dim strError As String = Title _
                                   & "  Error - unable to apply settngs  "
            ErrorLog.WriteMsg(strError, ex, False)
        End Try
    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        Dim helpFile = New ManualWindow(UserManual.AccountsIndex, WindowTitle)
        helpFile.WindowStartupLocation = WindowStartupLocation.CenterScreen
        helpFile.Show()
    End Sub

    ''' <summary>
    ''' Empties the navigation back stack before going to the ledger summary page, so the user
    ''' cannot navigate back into this page. KeepAlive False means the page is set up afresh the
    ''' next time one is created.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        KeepAlive = False
        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        While nav.CanGoBack
            nav.RemoveBackEntry()
        End While    'remove current window from stack as well
        If m_Ledger = "SL" Then
            Dim Nextpage As New ActivitySummaryPage2
            nav.Navigate(Nextpage)
        ElseIf m_Ledger = "PL" Then
            Dim Nextpage As New PurchaseLedgerSummaryPage
            nav.Navigate(Nextpage)
        End If
    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdprint()
    End Sub

    ''' <summary>
    ''' Prints a copy of dtRecords, so hiding ConversionRate and Posted for the printout leaves the
    ''' on-screen table unchanged. The filter caption, interval text and totals line serve as print
    ''' headings.
    ''' </summary>
    Private Sub stdprint()
        Dim pdt = New PrintGrids
        pdt.SourceTable = dtRecords.Copy()

        pdt.SourceTable.Columns("ConversionRate").ColumnMapping = MappingType.Hidden
        pdt.SourceTable.Columns("Posted").ColumnMapping = MappingType.Hidden

        pdt.PrintDatatable(cmbMainFilter.Text, txtInterval.Text, txtSubTitle3.Text, Strings1.RecordsFound(dtRecords.Rows.Count) _
                           , True _
                           , True _
                           , 3 _
                           , 4)
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdexcel()
    End Sub

    Private Sub stdexcel()
        Dim pdt2Excel = New ExcelPrintData
        pdt2Excel.CopyToExcel(dtRecords, "")
    End Sub

    ''' <summary>
    ''' The second argument to SetDataObject keeps the copied text on the clipboard after the
    ''' application closes.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        System.Windows.Clipboard.SetDataObject(TableToString(dtRecords, True), True)
    End Sub
#End Region

    ''' <summary>
    ''' Fills the invoice search combo from the per-user text file, one entry per line, in the order
    ''' saveIndexes wrote them, most recent first. It returns False only after logging a read error.
    ''' </summary>
    Private Function loadInvStat99() As Boolean
        Try
            'dictionary of previous order numbers is a simple list (loaded from file)
            cmbItemNo.Items.Clear()
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData() & "\" & Name & "_" & m_Ledger & "_index99.txt") Then
                Dim File As System.IO.StreamReader
                ' The True argument lets the reader detect the file's encoding from a byte order
                ' mark.
                File = New System.IO.StreamReader(filepaths.LocalUserProgramData() & "\" & Name & "_" & m_Ledger & "_index99.txt", True)
                Do While File.Peek <> -1
                    cmbItemNo.Items.Add(File.ReadLine)
                Loop
                File.Close()
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadSavedIndexFile(Title), ex, False)
            Return False
        End Try
        Return True
    End Function

#Region "   Filter   "
    ''' <summary>
    ''' Checked gives two decimals ("N2") and unchecked gives four ("N4"). For example, 1234.5 shows
    ''' as 1,234.50 or 1,234.5000 under a culture using those separators.
    ''' </summary>
    Private Sub setDecimalPoints()
        If chkDecimals.IsChecked Then
            chkDecimals.Content = "2 d"
            decimalsInv = 2
            strRoundDec = "N2"
        Else
            chkDecimals.Content = "4 d"
            decimalsInv = 4
            strRoundDec = "N4"
        End If
    End Sub

    ''' <summary>
    ''' Changing decimals only reformats the data already loaded. The totals, the transfer value and
    ''' the grid are rebuilt from dtRecords without a new service call.
    ''' </summary>
    Private Sub chkDecimals_Click(sender As Object, e As RoutedEventArgs)
        If lf = 0 Then Exit Sub
        setDecimalPoints()
        getTotals()
        getTotalsNotPosted()
        setContent(True)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Each switch of filter mode re-arranges the controls and reloads. In invoice search mode the
    ''' empty argument clears the list instead of querying.
    ''' </summary>
    Private Sub cmbMainFilter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        setMainFilter()
        loadJournalDetails("")
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Only the control layout and the custom date range are set here. The mode itself is read
    ''' again from SelectedIndex by loadJournalDetails, setMainFilter and others.
    ''' </summary>
    Private Sub setMainFilter()
        'initialise according to which of the items in the main filter list is selected
        'should be either time interval or search item by invoice no

        fromDate = Now
        tillDate = Now

        If cmbMainFilter.SelectedIndex = 0 Then                                             'Time Interval
            cmbItemNo.Visibility = Windows.Visibility.Collapsed

            txtSubTitle3.Visibility = Windows.Visibility.Visible
            txtInterval.Visibility = Windows.Visibility.Visible
            txtInterval.Visibility = Windows.Visibility.Visible
            DatePickerTransaction.Visibility = Windows.Visibility.Visible
            chkMonthInterval.Visibility = Windows.Visibility.Visible
            btnPreviousDay.Visibility = Windows.Visibility.Visible
            btnNextDay.Visibility = Windows.Visibility.Visible
            btnSelectNewDate.Visibility = Windows.Visibility.Visible
            sepDate1.Visibility = Windows.Visibility.Visible

        ElseIf cmbMainFilter.SelectedIndex = 1 Then                                                     'Invoice Search No
            cmbItemNo.Visibility = Windows.Visibility.Visible

            ' Invoice search has no date interval, so the totals line and the interval caption are
            ' cleared along with the date controls being hidden.
            txtSubTitle3.Inlines.Clear()
            txtSubTitle3.Text = ""

            txtInterval.Text = ""

            txtSubTitle3.Visibility = Windows.Visibility.Collapsed
            txtInterval.Visibility = Windows.Visibility.Collapsed
            txtInterval.Visibility = Windows.Visibility.Hidden
            DatePickerTransaction.Visibility = Windows.Visibility.Hidden
            chkMonthInterval.Visibility = Windows.Visibility.Hidden
            btnPreviousDay.Visibility = Windows.Visibility.Hidden
            btnNextDay.Visibility = Windows.Visibility.Hidden
            btnSelectNewDate.Visibility = Windows.Visibility.Hidden
            sepDate1.Visibility = Windows.Visibility.Hidden

        ElseIf cmbMainFilter.SelectedIndex = 2 Then                                             'Journals not posted
            ' The post-required mode hides the date controls, but loadJournalDetails still
            ' computes a date range from them before calling the service.
            cmbItemNo.Visibility = Windows.Visibility.Collapsed

            txtSubTitle3.Visibility = Windows.Visibility.Visible
            txtInterval.Visibility = Windows.Visibility.Visible
            txtInterval.Text = ""
            txtInterval.Visibility = Windows.Visibility.Collapsed
            DatePickerTransaction.Visibility = Windows.Visibility.Hidden
            chkMonthInterval.Visibility = Windows.Visibility.Hidden
            btnPreviousDay.Visibility = Windows.Visibility.Hidden
            btnNextDay.Visibility = Windows.Visibility.Hidden
            btnSelectNewDate.Visibility = Windows.Visibility.Hidden
            sepDate1.Visibility = Windows.Visibility.Hidden

        End If
    End Sub

    ''' <summary>
    ''' Choosing a previous search from the list runs that search. Typed text is searched only when
    ''' Enter is pressed in cmbItemNo_Keydown.
    ''' </summary>
    Private Sub cmbItemNo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub

        If e.AddedItems.Count > 0 Then
            cmbItemNo.Text = e.AddedItems.Item(0).ToString
            loadJournalDetails(cmbItemNo.Text)
        End If
        e.Handled = True
    End Sub

    Private Sub cmbItemNo_Keydown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Return Then
            loadJournalDetails(cmbItemNo.Text)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Called after an invoice search. A hit moves the number to the top of the recent list, and a
    ''' miss keeps it in the text box, shows a yellow background and sets the not-found tooltip. lf
    ''' is held at 0 so editing the combo does not trigger cmbItemNo_SelectionChanged and a second
    ''' search.
    ''' </summary>
    Private Sub AddSearchValue(invoiceNo As String)
        If dtRecords.Rows.Count > 0 Then
            lf = 0
            cmbItemNo.ToolTip = Strings1.RecordFound()
            cmbItemNo.Background = Brushes.White

            'remove the invoice from the list
            cmbItemNo.Text = ""
            ' Removing every existing copy before inserting at index 0 keeps each number once in
            ' the list, with the newest first. That order also decides which 24 entries
            ' saveIndexes keeps.
            removeSearchValue(invoiceNo)
            cmbItemNo.Items.Insert(0, invoiceNo)

            lf = 1
        Else
            lf = 0
            cmbItemNo.Text = invoiceNo
            cmbItemNo.ToolTip = Strings1.RecordNotFound()
            cmbItemNo.Background = Brushes.Yellow
            lf = 1
        End If
    End Sub

    ''' <summary>
    ''' Recurses after each removal until no copy of the string remains, so duplicates are all
    ''' removed. It always returns True.
    ''' </summary>
    Private Function removeSearchValue(searchStr As String) As Boolean
        If cmbItemNo.Items.Contains(searchStr) Then
            cmbItemNo.Items.Remove(searchStr)
            removeSearchValue(searchStr)
        End If
        Return True
    End Function


    ''' <summary>
    ''' Fires both when the user picks a date and when the previous/next buttons change
    ''' SelectedDate, so those buttons reload through here.
    ''' </summary>
    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        loadJournalDetails("")
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Setting SelectedDate to Nothing and back makes the picker redisplay with the new format. lf
    ''' = 0 stops both changes from loading, and one explicit load follows under the new interval
    ''' type.
    ''' </summary>
    Private Sub chkMonthInterval_Click(sender As Object, e As RoutedEventArgs)
        lf = 0
        setDateFormat()
        Dim dx As DateTime = DatePickerTransaction.SelectedDate
        DatePickerTransaction.SelectedDate = Nothing
        DatePickerTransaction.SelectedDate = dx
        lf = 1
        loadJournalDetails("")
    End Sub

    ''' <summary>
    ''' Swaps the date display format held in the page resource strFormat2 between the user's day
    ''' format and "MMMM  yyyy", then refreshes the provider so bound displays pick up the change.
    ''' Only an explicit False gives the day format, because comparing an unset nullable IsChecked
    ''' yields Nothing, which If treats as False, so the month branch runs.
    ''' </summary>
    Private Sub setDateFormat()
        Dim bdf = CType(Me.Resources.Item("strFormat2"), ObjectDataProvider)
        If chkMonthInterval.IsChecked = Not True Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"
            bdf.MethodParameters(0) = getDisplayDateformat()
        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"
            bdf.MethodParameters(0) = "MMMM  yyyy"
        End If
        bdf.Refresh()
    End Sub

    ''' <summary>
    ''' Steps back one day, or one calendar month in month mode. The resulting SelectedDateChanged
    ''' event performs the reload.
    ''' </summary>
    Private Sub btnPreviousDay_Click(sender As Object, e As RoutedEventArgs)
        If chkMonthInterval.IsChecked = Not True Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(-1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(-1)
        End If
    End Sub
    Private Sub btnNextDay_Click(sender As Object, e As RoutedEventArgs)
        If chkMonthInterval.IsChecked = Not True Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(1)
        Else
            ' AddMonths clamps to the month's last day: 31 January plus one month gives 28 or 29
            ' February.
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(1)
        End If
    End Sub
    ''' <summary>
    ''' Opens the from/to dialog centred on the primary screen, seeded with the current custom
    ''' range. On OK it stores the chosen dates, dims the date picker and reloads.
    ''' </summary>
    Private Sub btnSelectNewDate_Click(sender As Object, e As RoutedEventArgs)

        Dim bf = New CmpFromToDialog
        bf.Top = (SystemParameters.PrimaryScreenHeight - bf.Height) / 2
        bf.Left = (SystemParameters.PrimaryScreenWidth - bf.Width) / 2
        bf.DateFrom.SelectedDate = fromDate
        bf.DateTo.SelectedDate = tillDate
        bf.ShowDialog()

        If bf.DialogResult = True Then
            DatePickerTransaction.Opacity = 0.1
            fromDate = bf.DateFrom.SelectedDate.Value
            tillDate = bf.DateTo.SelectedDate.Value
            loadJournalDetails("")
        End If
    End Sub

    ''' <summary>
    ''' Central load. Invoice search mode needs a number and ignores dates, and the other two modes
    ''' ignore any number passed in. settings.DateInterval fills dtrange from the picker, the month
    ''' flag and the custom dates, and the load stops if it returns False. The service returns a
    ''' fresh table, and totals, the grid and the search or interval caption are updated from it.
    ''' </summary>
    Private Sub loadJournalDetails(AlternateInvoiceNo As String)
        If lf = 0 Then Exit Sub

        If cmbMainFilter.SelectedIndex = 1 Then
            fromDate = Now
            tillDate = Now

            ' An empty search clears the table and refreshes the totals and the grid, so the page
            ' shows no rows rather than the last result.
            If AlternateInvoiceNo.Length = 0 Then
                dtRecords.Clear()
                getTotals()
                getTotalsNotPosted()
                setContent(True)             'reset page count etc here to allow for all other exits
                Exit Sub
            End If
        Else
            AlternateInvoiceNo = ""
        End If

        Dim dtrange = New glData
        If Not settings.DateInterval(DatePickerTransaction, dtrange, Convert.ToBoolean(chkMonthInterval.IsChecked), fromDate, tillDate, False) Then
            Exit Sub
        End If

        Try
            Dim posted As Integer = 0
            ' The post-required mode passes 1 as the posted argument, and the interval and search
            ' modes pass 0.
            If cmbMainFilter.SelectedIndex = 2 Then
                posted = 1
            End If

            Cursor = Cursors.Wait
            ' The channel is closed after a successful call. If the call throws, it is aborted and
            ' the exception rethrown, so the outer handler resets the cursor and logs the error.
            Dim ac = globals5.ChannelFactoryAJ.CreateChannel
            Try
                If m_Ledger = "SL" Then
                    dtRecords = ac.sjJournalLoad(dtrange _
                                                    , posted _
                                                    , AlternateInvoiceNo _
                                                    , My.Settings.UserID _
                                                    , m_UserS)
                ElseIf m_Ledger = "PL" Then
                    dtRecords = ac.pjJournalLoad(dtrange _
                                                    , posted _
                                                    , AlternateInvoiceNo _
                                                    , My.Settings.UserID _
                                                    , m_UserS)
                End If

                CType(ac, ICommunicationObject).Close()
            Catch
                CType(ac, ICommunicationObject).Abort()
                Throw
            End Try
            ' These ID columns stay in dtRecords for the invoice link and the transfer, but hiding
            ' them through ColumnMapping keeps them out of outputs that honour the mapping.
            dtRecords.Columns("LedgerRecordID").ColumnMapping = MappingType.Hidden
            dtRecords.Columns("TransactionID").ColumnMapping = MappingType.Hidden
            getTotals()
            getTotalsNotPosted()
            setContent(True)

            Cursor = Cursors.Arrow

            ' After a search the hit or miss state is shown on the search combo. After an interval
            ' load the caption describes the range actually used, as set by DateInterval.
            If cmbMainFilter.SelectedIndex = 1 Then
                AddSearchValue(AlternateInvoiceNo)
            Else
                txtInterval.Text = Strings1.DateInterval(DateCaption(fromDate, tillDate))
                DatePickerTransaction.Focus()
            End If

        Catch ex As Exception
            Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "List"), ex, False)
        End Try

    End Sub
#End Region

#Region "   Create and populate subtitle with nav buttons and set row span and page counts"


    ''' <summary>
    ''' Jumps to a typed page number and clamps it to the last page. With 40 rows, entering 5 gives
    ''' Math.Ceiling(40 / 15) = 3, and subtracting 1 for zero-based rows gives a start row of 3 - 1
    ''' = 2 times 15 = 30. Invalid text and an empty table leave the page unchanged.
    ''' </summary>
    Private Sub lblCurrentPage_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Return Then
            If IsWholeNumber.valid(lblCurrentPage.Text) = True Then

                If dtRecords.Rows.Count = 0 Then Exit Sub

                Dim curpagecount As Integer = Convert.ToInt32(lblCurrentPage.Text)
                If curpagecount > Convert.ToInt32(Math.Ceiling(dtRecords.Rows.Count / rowspan)) Then
                    curpagecount = Convert.ToInt32(Math.Ceiling(dtRecords.Rows.Count / rowspan))
                End If

                curpagecount -= 1

                pagerowstartcount = rowspan * curpagecount
                setContent(False)
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts at the last page's first row: with 40 rows, (3 - 1) * 15 = 30. With no rows the page
    ''' count is 0, so the start becomes -15 and setBody draws nothing.
    ''' </summary>
    Private Sub MouseUp_NavEndPage(sender As Object, e As MouseButtonEventArgs)
        Dim curpagecount As Integer = Convert.ToInt32(Math.Ceiling(dtRecords.Rows.Count / rowspan))
        curpagecount -= 1
        pagerowstartcount = rowspan * curpagecount

        setContent(False)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Rebuilds the grid. RGrid.SetUpContentGrid prepares dg1 and the paging labels, then column
    ''' definitions are added, header text blocks go in row 0, a separator rectangle goes in row 1,
    ''' and setBody fills the data rows from row 2.
    ''' </summary>
    Private Sub setContent(ByVal resetPageCount As Boolean)
        If resetPageCount = True Then
            pagerowstartcount = 0
            pagerowendcount = 0
        End If

        RGrid.SetUpContentGrid(dg1, rowspan, pagerowstartcount, pagerowendcount, dtRecords.Rows.Count, txtRowCount, lblCurrentPage, lblPageCount, hypNext, hypPrevious)

        Dim offset As Integer = 4
        Dim colcount As Integer
        ' The loop runs from 0 to Count - 4 inclusive, which shows all but the last three columns.
        ' With 12 columns, i runs 0..8 and nine columns appear. The "Name" column takes the
        ' remaining width and the others size to their content.
        For i = 0 To dtRecords.Columns.Count - offset Step 1            'do not load posted, TransID, ConvRate, LedgerRecID           'standard
            colcount += 1

            Dim col As New ColumnDefinition
            If dtRecords.Columns.Item(i).ColumnName = "Name" Then
                col.Width = New GridLength(1, GridUnitType.Star)
                dg1.ColumnDefinitions.Add(col)
            Else
                col.Width = New GridLength(1, GridUnitType.Auto)
                dg1.ColumnDefinitions.Add(col)
            End If
        Next
        ' colcount of at least 1 keeps the separator's column span valid when there are no
        ' columns.
        If colcount = 0 Then colcount = 1

        'add headers
        For j = 0 To dtRecords.Columns.Count - offset Step 1      'standard
            ' Each header knows its column index, which the context menu uses for sorting. A few
            ' columns get a fixed caption or an explanatory tooltip, and the rest show their name
            ' passed through setMiddleSpace.
            Select Case dtRecords.Columns.Item(j).ColumnName.ToString
                Case "AccountNo"
                    dg1.Children.Add(getColHeaderTextblock(0, j, "A/c", True, "Account No"))
                Case "Remaining"
                    dg1.Children.Add(getColHeaderTextblock(0, j, dtRecords.Columns.Item(j).ColumnName.ToString, True, "Total value remaining after invoice payments"))
                Case "Discount"
                    dg1.Children.Add(getColHeaderTextblock(0, j, dtRecords.Columns.Item(j).ColumnName.ToString, True, "Invoice payment discount, if any"))
                Case "Posted"
                    dg1.Children.Add(getColHeaderTextblock(0, j, dtRecords.Columns.Item(j).ColumnName.ToString, True, "Transferred / not transferred"))
                Case Else
                    dg1.Children.Add(getColHeaderTextblock(0, j, setMiddleSpace(dtRecords.Columns.Item(j).ColumnName.ToString), True, setMiddleSpace(dtRecords.Columns.Item(j).ColumnName.ToString)))
            End Select
        Next

        Dim shp = New Rectangle
        shp.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        shp.Stroke = Brushes.DarkGray
        shp.StrokeThickness = 2.0
        Grid.SetRow(shp, 1)
        Grid.SetColumn(shp, 0)
        Grid.SetColumnSpan(shp, colcount)
        dg1.Children.Add(shp)


        setBody(offset, colcount)
    End Sub

    ''' <summary>
    ''' Draws rows pagerowstartcount up to pagerowendcount - 1. The grid row k starts at 2, below
    ''' the header and separator, and each row first gets a full-width background element that
    ''' alternates between two kinds on even and odd k.
    ''' </summary>
    Private Sub setBody(columnoffset As Integer, colspan As Integer)
        If pagerowstartcount < 0 Then Exit Sub

        If pagerowstartcount = pagerowendcount Then Exit Sub

        Dim k As Integer = 2
        For i As Integer = pagerowstartcount To pagerowendcount - 1 Step 1

            If k Mod 2 = 0 Then
                dg1.Children.Add(RGrid.StackPanel(k, 0, colspan))
            Else
                dg1.Children.Add(RGrid.Border(k, 0, colspan))
            End If

            ' This uses the same column range and offset as the headers, so each cell lines up
            ' under its header. Money columns use strRoundDec and align right.
            For j As Integer = 0 To dtRecords.Columns.Count - columnoffset Step 1
                Select Case dtRecords.Columns.Item(j).ColumnName.ToString
                    Case "Date"
                        dg1.Children.Add(RGrid.ContentTextblock(k, j, DateTime.Parse(dtRecords.Rows(i).Item(j).ToString).ToShortDateString, Windows.HorizontalAlignment.Left, True))
                    Case "Jr"
                        dg1.Children.Add(getTextblockJournalHyperLink(k, j, Convert.ToInt32(dtRecords.Rows(i).Item("Jr"))))
                    Case "AccountNo"
                        ' The link's Tag holds i, the row's index in dtRecords rather than its
                        ' grid row, so the click handler can find the row on any page.
                        dg1.Children.Add(getTextblockAccountNoHyperLink(k, j, dtRecords.Rows(i).Item("AccountNo").ToString, i))
                    Case "InvoiceNo"
                        dg1.Children.Add(getTextblockInvoiceNoHyperLink(k, j, dtRecords.Rows(i).Item("InvoiceNo").ToString, i))
                    Case "SubTotal"
                        dg1.Children.Add(RGrid.ContentTextblock(k, j, Convert.ToDecimal(dtRecords.Rows(i).Item(j)).ToString(strRoundDec), Windows.HorizontalAlignment.Right, True))
                    Case "Tax"
                        dg1.Children.Add(RGrid.ContentTextblock(k, j, Convert.ToDecimal(dtRecords.Rows(i).Item(j)).ToString(strRoundDec), Windows.HorizontalAlignment.Right, True))
                    Case "Shipping"
                        dg1.Children.Add(RGrid.ContentTextblock(k, j, Convert.ToDecimal(dtRecords.Rows(i).Item(j)).ToString(strRoundDec), Windows.HorizontalAlignment.Right, True))
                    Case "Total"
                        dg1.Children.Add(RGrid.ContentTextblock(k, j, Convert.ToDecimal(dtRecords.Rows(i).Item(j)).ToString(strRoundDec), Windows.HorizontalAlignment.Right, True))
                    Case "Remaining"
                        dg1.Children.Add(RGrid.ContentTextblock(k, j, Convert.ToDecimal(dtRecords.Rows(i).Item(j)).ToString(strRoundDec), Windows.HorizontalAlignment.Right, True))
                    Case "Discount"
                        dg1.Children.Add(RGrid.ContentTextblock(k, j, Convert.ToDecimal(dtRecords.Rows(i).Item(j)).ToString(strRoundDec), Windows.HorizontalAlignment.Right, True))

                    Case "Posted"
                        ' Posted is converted to Boolean and shown as the shared tick or
                        ' not-posted image rather than as text.
                        dg1.Children.Add(getContentImage(k, j, Convert.ToBoolean(dtRecords.Rows(i).Item(j))))

                    Case Else
                        dg1.Children.Add(RGrid.ContentTextblock(k, j, dtRecords.Rows(i).Item(j).ToString, Windows.HorizontalAlignment.Left, True))
                End Select
            Next
            k += 1
        Next
    End Sub

    ''' <summary>
    ''' Both states reuse the bitmaps loaded once in statBarSettings, so every row shares the same
    ''' two image sources.
    ''' </summary>
    Private Function getContentImage(row As Integer, col As Integer, posted As Boolean) As Image
        Dim img As New Image
        If posted = True Then
            img.Stretch = Stretch.None
            img.Source = bmpOK
            img.ToolTip = "Transferred"
        Else
            img.Stretch = Stretch.None
            img.Source = bmpNotPosted
            img.ToolTip = "Not transferred"
        End If
        img.Margin = New Thickness(5, 0, 10, 0)
        img.HorizontalAlignment = Windows.HorizontalAlignment.Center
        img.VerticalAlignment = Windows.VerticalAlignment.Center
        Grid.SetRow(img, row)
        Grid.SetColumn(img, col)
        Return img
    End Function

    Private Function getTextblockAccountNoHyperLink(row As Integer, col As Integer, Text As String, linkrow As Integer) As TextBlock
        Dim txb As New TextBlock
        txb.ToolTip = "View account details"
        txb.Tag = linkrow
        txb.Foreground = Brushes.Black
        AddHandler txb.MouseUp, AddressOf HyperLinkforAccountNo_MouseUp
        AddHandler txb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler txb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave

        txb.Text = Text
        txb.Margin = New Thickness(5, 0, 10, 0)
        txb.HorizontalAlignment = Windows.HorizontalAlignment.Left
        txb.VerticalAlignment = Windows.VerticalAlignment.Center
        Grid.SetRow(txb, row)
        Grid.SetColumn(txb, col)
        Return txb
    End Function

    Private Function getTextblockInvoiceNoHyperLink(row As Integer, col As Integer, Text As String, linkrow As Integer) As TextBlock
        Dim txb As New TextBlock
        txb.ToolTip = "View invoice details"
        txb.Tag = linkrow
        txb.Foreground = Brushes.Blue
        AddHandler txb.MouseUp, AddressOf HyperLinkforInvoiceNo_MouseUp
        AddHandler txb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler txb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave

        txb.Text = Text
        txb.Margin = New Thickness(5, 0, 10, 0)
        txb.HorizontalAlignment = Windows.HorizontalAlignment.Left
        txb.VerticalAlignment = Windows.VerticalAlignment.Center
        Grid.SetRow(txb, row)
        Grid.SetColumn(txb, col)
        Return txb
    End Function
    ''' <summary>
    ''' Opens the account page for the clicked row's account number. KeepAlive True keeps this page
    ''' instance, and so its list, for the way back. The DarkRed colour marks the link as visited.
    ''' </summary>
    Private Sub HyperLinkforAccountNo_MouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim txb = CType(e.Source, TextBlock)
        Dim row As Integer = Convert.ToInt32(txb.Tag)
        KeepAlive = True

        Dim AccountsPage As New AccountPage(m_Ledger, Convert.ToInt32(dtRecords.Rows(row).Item("AccountNo")))
        NavigationService.Navigate(AccountsPage)
        txb.Foreground = Brushes.DarkRed

    End Sub

    ''' <summary>
    ''' Reads the hidden TransactionID from the clicked row and opens the invoice copy for this
    ''' ledger.
    ''' </summary>
    Private Sub HyperLinkforInvoiceNo_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim txb = CType(e.Source, TextBlock)
        Dim row As Integer = Convert.ToInt32(txb.Tag)
        KeepAlive = True

        Dim transactionID As Integer = Convert.ToInt32(dtRecords.Rows(row).Item("TransactionID"))

        loadInvoiceDetails(transactionID, m_Ledger)

        txb.Foreground = Brushes.DarkRed
    End Sub
    Private Sub TextBlockforHyperLink_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim txb = CType(e.Source, TextBlock)
        txb.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub TextBlockforHyperLink_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim txb = CType(e.Source, TextBlock)
        txb.TextDecorations = Nothing
    End Sub
#End Region

#Region "   Col Header Tooltips and Context Menus "
    ''' <summary>
    ''' Builds a header cell whose context menu offers ascending and descending sort. Both items
    ''' carry the column index in Tag for the click handlers.
    ''' </summary>
    Private Function getColHeaderTextblock(row As Integer, col As Integer, Text As String, alignleft As Boolean, Tooltip As String) As TextBlock
        Dim txb As New TextBlock
        Dim cMenu As ContextMenu
        Dim menuItems As MenuItem
        Dim menuItemd As MenuItem

        txb.Margin = New Thickness(5, 0, 10, 0)
        txb.Text = Text
        txb.ToolTip = Tooltip
        If alignleft = True Then
            txb.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Else
            txb.HorizontalAlignment = Windows.HorizontalAlignment.Right
        End If
        txb.VerticalAlignment = Windows.VerticalAlignment.Center
        txb.FontSize = 12
        txb.FontWeight = FontWeights.Normal

        'create menu
        cMenu = New ContextMenu

        menuItems = New MenuItem
        menuItems.Tag = col
        menuItems.Header = "Ascending"
        AddHandler menuItems.Click, AddressOf ContextMenuSortAscending_Click

        menuItemd = New MenuItem
        menuItemd.Tag = col
        menuItemd.Header = "Descending"
        AddHandler menuItemd.Click, AddressOf ContextMenuSortDescending_Click

        cMenu.Items.Add(menuItems)
        cMenu.Items.Add(menuItemd)
        txb.ContextMenu = cMenu
        Grid.SetRow(txb, row)
        Grid.SetColumn(txb, col)
        Return txb
    End Function


    ''' <summary>
    ''' Sorts dtRecords on the tagged column and returns to the first page. Because link Tags are
    ''' row indexes, the grid must be rebuilt after every sort, as it is here.
    ''' </summary>
    Private Sub ContextMenuSortAscending_Click(sender As Object, e As RoutedEventArgs)
        Dim s = CType(e.Source, MenuItem)
        Dim Col As Integer = Convert.ToInt32(s.Tag)
        dtRecords = tableSort.sorted(dtRecords, Col, True, Nothing).Copy
        setContent(True)
    End Sub

    Private Sub ContextMenuSortDescending_Click(sender As Object, e As RoutedEventArgs)
        Dim s = CType(e.Source, MenuItem)
        Dim Col As Integer = Convert.ToInt32(s.Tag)
        dtRecords = tableSort.sorted(dtRecords, Col, False, Nothing).Copy
        setContent(True)
    End Sub

#End Region

#Region "  Get Totals"
    ''' <summary>
    ''' Totals every loaded row, posted or not, and writes them as styled runs. For example, rows of
    ''' 100/20/5 and 50/10/0 for SubTotal/Tax/Shipping give a subtotal of 150, shipping of 5, tax of
    ''' 30 and a total of 185.
    ''' </summary>
    Private Sub getTotals()
        Dim i As Integer
        Dim dSubTotal As Decimal
        Dim dTax As Decimal
        Dim dShipping As Decimal
        For i = 0 To dtRecords.Rows.Count - 1 Step 1
            dSubTotal = Convert.ToDecimal(dtRecords.Rows(i).Item("SubTotal")) + dSubTotal
            dTax = Convert.ToDecimal(dtRecords.Rows(i).Item("Tax")) + dTax
            dShipping = Convert.ToDecimal(dtRecords.Rows(i).Item("Shipping")) + dShipping
        Next

        ' The inlines are rebuilt from scratch on each call, so earlier totals do not accumulate.
        txtSubTitle3.Inlines.Clear()

        Dim nSubTotalF = New Run("Subtotal: ")
        nSubTotalF.FontStyle = FontStyles.Italic

        Dim nSubTotalV = New Run(My.Settings.CurrencySymbol + dSubTotal.ToString(strRoundDec))
        nSubTotalV.Foreground = Brushes.DarkBlue

        Dim nShippingF = New Run("   Shipping: ")
        nShippingF.FontStyle = FontStyles.Italic

        Dim nShippingV = New Run(My.Settings.CurrencySymbol + dShipping.ToString(strRoundDec))
        nShippingV.Foreground = Brushes.DarkBlue

        Dim nTaxF = New Run("   Tax: ")
        nTaxF.FontStyle = FontStyles.Italic

        Dim nTaxV = New Run(My.Settings.CurrencySymbol + dTax.ToString(strRoundDec))
        nTaxV.Foreground = Brushes.DarkBlue

        Dim nTotalF = New Run("   Total: ")
        nTotalF.FontStyle = FontStyles.Italic

        Dim nTotalV = New Run(My.Settings.CurrencySymbol + (dSubTotal + dTax + dShipping).ToString(strRoundDec))
        nTotalV.Foreground = Brushes.DarkBlue

        txtSubTitle3.Inlines.Add(nSubTotalF)
        txtSubTitle3.Inlines.Add(nSubTotalV)
        txtSubTitle3.Inlines.Add(nShippingF)
        txtSubTitle3.Inlines.Add(nShippingV)
        txtSubTitle3.Inlines.Add(nTaxF)
        txtSubTitle3.Inlines.Add(nTaxV)
        txtSubTitle3.Inlines.Add(nTotalF)
        txtSubTitle3.Inlines.Add(nTotalV)

    End Sub
#End Region

#Region "   Procedures following references back to date selection     "

    ''' <summary>
    ''' KeepAlive True keeps this page in the journal, so going back from the invoice restores the
    ''' current list without reloading.
    ''' </summary>
    Private Sub loadInvoiceDetails(InvoiceID As Integer, Ledger As String)
        Dim InvoicePage As New InvoiceCopyPage(InvoiceID, Ledger, 0)
        KeepAlive = True
        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        nav.Navigate(InvoicePage)
    End Sub

#End Region
#Region "   Hyperlink created from Journal No to the journal created on commitment of the transaction  "
    Private Function getTextblockJournalHyperLink(row As Integer, col As Integer, Jr As Integer) As TextBlock
        Dim txb As New TextBlock
        txb.ToolTip = "View journal transaction"
        ' Unlike the account and invoice links, the Tag holds the journal number itself, so this
        ' link does not depend on dtRecords.
        txb.Tag = Jr
        txb.Foreground = Brushes.Blue
        AddHandler txb.MouseUp, AddressOf HyperLinkforJournalNo_MouseUp
        AddHandler txb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler txb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        txb.Text = Jr.ToString
        txb.Margin = New Thickness(5, 0, 10, 0)
        txb.HorizontalAlignment = Windows.HorizontalAlignment.Left
        txb.VerticalAlignment = Windows.VerticalAlignment.Center
        Grid.SetRow(txb, row)
        Grid.SetColumn(txb, col)
        Return txb
    End Function
    Private Sub HyperLinkforJournalNo_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        KeepAlive = True
        Dim txb = CType(e.Source, TextBlock)
        Dim journalNo As Integer = Convert.ToInt32(txb.Tag)

        Dim journal_trans As New JournalEntryPage(journalNo)
        KeepAlive = True
        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        nav.Navigate(journal_trans)

        txb.Foreground = Brushes.DarkRed
    End Sub
#End Region


#Region "   Set hyperlinks for previous and forward navigation  "

    ''' <summary>
    ''' Moves one page back or forward by rowspan rows. setContent(False) keeps the new start
    ''' instead of resetting to the first page.
    ''' </summary>
    Private Sub hypPrevious_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        pagerowstartcount = pagerowstartcount - rowspan
        setContent(False)
    End Sub

    Private Sub hypNext_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        pagerowstartcount = pagerowstartcount + rowspan
        setContent(False)
    End Sub

#End Region

#Region "  Transfer to General Ledger"
    ''' <summary>
    ''' Transfers the loaded unposted rows through the journal dialog. If no row has Posted False it
    ''' shows a message and stops. The dialog receives only unposted rows from getFilteredDatatable,
    ''' the current rounding format and the journal type for the ledger.
    ''' </summary>
    Private Sub btnTransferToGeneralLedger_Click(sender As Object, e As RoutedEventArgs)

        Dim donotpost As Boolean = False
        For i = 0 To dtRecords.Rows.Count - 1 Step 1
            If Convert.ToBoolean(dtRecords.Rows(i).Item("Posted")) = False Then
                donotpost = True
            End If
        Next
        If donotpost = False Then
            MessageBox.Show(Strings1.MsgNoTransactionsToPost, Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Dim jrename As gartara.ReportEnums.journalName = Nothing
        If m_Ledger = "PL" Then
            jrename = ReportEnums.journalName.jrPurchaseJr
        ElseIf m_Ledger = "SL" Then
            jrename = ReportEnums.journalName.jrSalesJr
        End If

        Dim dxf = New acc_ledger_trs_dlg(False, jrename)
        dxf.Top = (SystemParameters.PrimaryScreenHeight - dxf.Height) / 2
        dxf.Left = (SystemParameters.PrimaryScreenWidth - dxf.Width) / 2
        getTotalsNotPosted()
        dxf.strRoundDec = strRoundDec
        dxf.dtTransactions = getFilteredDatatable.Copy       'do not post transactions which have already been posted - could happen in the scenario where transactions are reversed

        ' The dialog must return True and must not set cancel. Every loaded row is then marked
        ' posted, and rows with journal 0 take the dialog's new journal number while rows that
        ' already had one keep it.
        If dxf.ShowDialog = True Then
            If dxf.cancel Then Exit Sub
            For i = 0 To dtRecords.Rows.Count - 1 Step 1
                dtRecords.Rows(i)("Posted") = True
                If Convert.ToInt32(dtRecords.Rows(i)("Jr")) = 0 Then
                    dtRecords.Rows(i)("Jr") = dxf.JournalNo
                End If
            Next
            ' AcceptChanges commits the local edits, so the table no longer reports these rows as
            ' modified.
            dtRecords.AcceptChanges()
            setContent(True)       'reset row counts since this has probably now changed because of transfer to base journal
            getTotalsNotPosted()
        End If
    End Sub

    ''' <summary>
    ''' Builds a five-column table of the IDs and amounts of unposted rows only. With three loaded
    ''' rows of which one is posted, two rows are returned.
    ''' </summary>
    Private Function getFilteredDatatable() As DataTable
        Dim accItems As New DataTable
        accItems.Columns.Add("LedgerRecordID", GetType(Integer))
        accItems.Columns.Add("TransactionID", GetType(Integer))
        accItems.Columns.Add("SubTotal", GetType(Decimal))
        accItems.Columns.Add("Tax", GetType(Decimal))
        accItems.Columns.Add("Shipping", GetType(Decimal))
        For Each r As DataRow In dtRecords.Rows
            If Convert.ToBoolean(r.Item("Posted")) = False Then
                Dim invRow As DataRow = accItems.NewRow

                invRow("LedgerRecordID") = r.Item("LedgerRecordID")
                invRow("TransactionID") = r.Item("TransactionID")
                invRow("SubTotal") = r.Item("SubTotal")
                invRow("Tax") = r.Item("Tax")
                invRow("Shipping") = r.Item("Shipping")

                accItems.Rows.Add(invRow)
            End If
        Next
        Return accItems
    End Function

    ''' <summary>
    ''' Sums SubTotal + Tax + Shipping over unposted rows only, giving the value still awaiting
    ''' transfer. Zero is shown in green and any other value in red. For example, unposted rows of
    ''' 100/20/5 and 50/10/0 give 185.
    ''' </summary>
    Private Sub getTotalsNotPosted()
        Dim TotalPayable As Decimal = 0
        For i = 0 To dtRecords.Rows.Count - 1 Step 1
            If Convert.ToBoolean(dtRecords.Rows(i).Item("Posted")) = False Then
                TotalPayable += Convert.ToDecimal(dtRecords.Rows(i).Item("SubTotal")) + Convert.ToDecimal(dtRecords.Rows(i).Item("Tax")) + Convert.ToDecimal(dtRecords.Rows(i).Item("Shipping"))
            End If
        Next

        txtTransferValue.Text = My.Settings.CurrencySymbol + TotalPayable.ToString(strRoundDec)

        If TotalPayable = 0 Then
            txtTransferValue.Foreground = Brushes.Green
        Else
            txtTransferValue.Foreground = Brushes.Red
        End If

    End Sub

#End Region

#Region "   Unload Page and Save Settings"
    ''' <summary>
    ''' Unloaded also fires when navigating to a linked page, so the recent searches and display
    ''' settings are written each time the page leaves view.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        saveData()
        saveIndexes()
    End Sub


    ''' <summary>
    ''' Overwrites the search file with the combo's entries, newest first. The counter includes
    ''' empty entries that are skipped, so at most 24 entries are examined. Then it writes the
    ''' decimals and month flags to the registry, creating the subkey chain under Software if it is
    ''' missing. File and registry errors are ignored, so closing the page is never interrupted.
    ''' </summary>
    Private Sub saveIndexes()
        Try
            If cmbItemNo.Items.Count > 0 Then                 'store items from the combo box   - use this combo to populate the index file list
                Dim i As Integer
                Dim oIndex As String
                Dim file As System.IO.StreamWriter
                file = New System.IO.StreamWriter(filepaths.LocalUserProgramData() & "\" & Name & "_" & m_Ledger & "_index99.txt", False)
                For Each oIndex In cmbItemNo.Items
                    If oIndex <> "" Then file.WriteLine(oIndex)
                    i = i + 1
                    If i = 24 Then Exit For       'allow for 24 saved entries
                Next
                file.Close()
            End If
        Catch

        End Try


        'save main settings
        Try
            Dim regKeySales As RegistryKey
            Dim regKeyData As RegistryKey
            Dim regKeyPolcies As RegistryKey

            regKeySales = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name & "_" & m_Ledger, True)

            If Not regKeySales Is Nothing Then
                ' IsChecked.ToString() stores "True" or "False", which Page_Loaded reads back with
                ' Convert.ToBoolean.
                regKeySales.SetValue("decimals", chkDecimals.IsChecked.ToString())
                regKeySales.SetValue("month", chkMonthInterval.IsChecked.ToString())
                regKeySales.Close()
            Else
                regKeyPolcies = Registry.CurrentUser.OpenSubKey("Software", True)
                regKeyData = regKeyPolcies.CreateSubKey("Beltevex")
                regKeySales = regKeyData.CreateSubKey(Name & "_" & m_Ledger)
                regKeySales.SetValue("decimals", chkDecimals.IsChecked.ToString())
                regKeySales.SetValue("month", chkMonthInterval.IsChecked.ToString())
                regKeySales.Close()
                regKeyData.Close()
                regKeyPolcies.Close()
            End If
        Catch

        End Try

    End Sub

    Private Sub saveData()

    End Sub

#End Region

End Class
