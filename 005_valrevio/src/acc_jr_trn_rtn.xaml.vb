' Shows the credit-note or debit-note journal for one ledger, picked by the constructor argument
' ("SL" or "PL"), and lets the user post unposted notes to a journal. Every load goes through
' loadJournalDetails, which fetches rows from a service channel into dtRecords. getTotals,
' getTotalsNotPosted and setContent/setBody then draw the totals and a 15-row paged grid from that
' same table. The filter combo picks one of three modes by index: a date-interval journal, a
' search by note number with a saved history list, and a list of notes that still need posting.
' The lf flag is shared state that silences the event handlers while the page is loading or while
' code changes its own controls. Option Compare Text makes every string comparison in the file
' case-insensitive, including the ledger tests and the column-name tests.
Option Compare Text

Imports System.Data
Imports System.Data.SqlClient
Imports pelrirex.Strings1
Imports pelrirex.StringsE
Imports mireto
Imports gartara

Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Navigation

Imports valrevio.additional_functions_contr

Public Class JournalRecordsPage
  Inherits Page

#Region "page variables"
  ''' <summary>
  ''' Gate flag for the event handlers: 0 while loading or while code changes controls itself, 1
  ''' otherwise. loadJournalDetails and the selection, date and decimal handlers all return at once
  ''' while it is 0, so programmatic changes cannot start reloads or loops. Page_Loaded sets it to 1
  ''' only after its setup is done.
  ''' </summary>
  Dim lf As Integer = 0
  Dim dtAccountPeriods As New DataTable  'ok
  ''' <summary>
  ''' The current result set. The grid, the totals, print, Excel, clipboard and transfer all read
  ''' it, and column sorting replaces it with a sorted copy.
  ''' </summary>
  Dim dtRecords As New DataTable
  Dim lp, pc As Integer
  ''' <summary>
  ''' Custom range from the from/to dialog, passed to settings.DateInterval along with the picker.
  ''' setMainFilter and search mode reset both values to Now, so an old range does not carry into
  ''' another mode.
  ''' </summary>
  Dim fromDate As DateTime = Now
  Dim tillDate As DateTime = Now
 
  ''' <summary>
  ''' Loaded once in statBarSettings and shared by every Posted cell that getContentImage creates.
  ''' </summary>
  Dim bmpOK As New BitmapImage
  Dim bmpNotPosted As New BitmapImage
#End Region


  ''' <summary>
  ''' The ledger value picks the captions, source id, target pages and journal. It is also part of
  ''' the registry key and of the history file name, so each ledger keeps its own settings. A value
  ''' other than "SL" or "PL" leaves the filter combo empty.
  ''' </summary>
  Public Sub New(ByVal Ledger As String)
    InitializeComponent()
    m_Ledger = Ledger
  End Sub
#Region "window setting forms load"
  ''' <summary>
  ''' Runs every time the page is shown. When KeepAlive is true (the link handlers set it before
  ''' they open a detail page), the kept instance shows its old results again and nothing reloads.
  ''' The order matters: settings, history, decimals, combo items and date format come first, and lf
  ''' becomes 1 only before the final setMainFilter and load, because loadJournalDetails does
  ''' nothing while lf is 0.
  ''' </summary>
  Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles RootPage.Loaded
    Try
      If Not KeepAlive Then

        ' Keeps lf at 0 so that setting SelectedIndex and SelectedDate below raises events whose
        ' handlers return at once. The explicit calls at the end then load exactly once.
        lf = 0

        '- this gets the saved setting for credit decimal
        Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name & "_" & m_Ledger, True)
        If Not regKey Is Nothing Then
          ' saveIndexes stores these as "True"/"False" strings, which Convert.ToBoolean parses.
          ' The defaults 1 and 0 mean 2 decimals and day interval on first use. With no key, the
          ' checkboxes keep their markup state.
          chkDecimals.IsChecked = Convert.ToBoolean(regKey.GetValue("decimals", 1))

          chkMonthInterval.IsChecked = Convert.ToBoolean(regKey.GetValue("month", 0))
          regKey.Close()


        End If
        loadInvStat99()

        setDecimalPoints()
        statBarSettings()

        setDateFormat()

        cmbMainFilter.SelectedIndex = 0

        DatePickerTransaction.SelectedDate = Now
        lf = 1

        setMainFilter()

        loadJournalDetails("")
      End If
    Catch ex As Exception
      ErrorLog.WriteMsg(UnableToLoad(Title), ex, False)

    End Try
  End Sub
  ''' <summary>
  ''' A BitmapImage can be initialised only once, so the UriSource check skips BeginInit/EndInit
  ''' when the page loads again. The combo items are cleared and re-added so repeated loads do not
  ''' duplicate them. Their order is significant because setMainFilter and loadJournalDetails test
  ''' SelectedIndex 0, 1 and 2.
  ''' </summary>
  Private Sub statBarSettings()
    'this routine enables the images for the statusbar
    Try
      If bmpOK.UriSource Is Nothing Then
        bmpOK.BeginInit()
        bmpOK.UriSource = New Uri(filepaths.PostedImageURI)
        bmpOK.EndInit()
      End If

      If bmpNotPosted.UriSource Is Nothing Then
        bmpNotPosted.BeginInit()
        bmpNotPosted.UriSource = New Uri(filepaths.NotPostedImageURI)
        bmpNotPosted.EndInit()
      End If


      cmbMainFilter.Items.Clear()

      If m_Ledger = "SL" Then
        cmbMainFilter.Items.Add("Credit Notes Journal")
        cmbMainFilter.Items.Add("Credit Note Search")
        cmbMainFilter.Items.Add("Credit Notes Post Required")
      ElseIf m_Ledger = "PL" Then
        cmbMainFilter.Items.Add("Debit Notes Journal")
        cmbMainFilter.Items.Add("Debit Note Search")
        cmbMainFilter.Items.Add("Debit Notes Journal Post Required")
      End If

    Catch ex As Exception
      Dim Msg As String = Title & _
                              "  Error - unable to apply settngs  "
      ErrorLog.WriteMsg(Msg, ex, False)
    End Try
  End Sub
  ''' <summary>
  ''' Goes back when there is history. Otherwise it opens the dashboard, so the page is never left
  ''' as a dead end.
  ''' </summary>
  Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    If NavigationService.CanGoBack Then
      NavigationService.GoBack()
    Else
      Dim NS As NavigationService = NavigationService.GetNavigationService(Me)
      Dim pg As New DashboardPage
      NS.Navigate(pg)
    End If
  End Sub
  Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnHelp.Click
    getHelpFile()
  End Sub
  Private Sub getHelpFile()
    Dim frm As New ManualWindow(UserManual.AccountsIndex, WindowTitle)
    frm.WindowStartupLocation = WindowStartupLocation.CenterScreen
    frm.Show()
  End Sub
  ''' <summary>
  ''' Sets KeepAlive to False so this instance is not kept. It then removes every back entry so the
  ''' user cannot step back into this flow, and opens the matching ledger summary page. For an
  ''' unknown ledger the history is still cleared but no navigation happens.
  ''' </summary>
  Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
    KeepAlive = False
    Dim NS As NavigationService = NavigationService.GetNavigationService(Me)
    While NS.CanGoBack
      NS.RemoveBackEntry()
    End While
    If m_Ledger = "SL" Then
      Dim pg As New ActivitySummaryPage2
      NS.Navigate(pg)
    ElseIf m_Ledger = "PL" Then
      Dim pg As New PurchaseLedgerSummaryPage
      NS.Navigate(pg)
    End If
  End Sub

#End Region
#Region "sourceid and function element change"
  Dim m_Ledger As String = String.Empty
  ''' <summary>
  ''' Returns the Integer default 0 when the ledger is neither "PL" nor "SL". The result goes to the
  ''' service load and decides the journal chosen for a transfer.
  ''' </summary>
  Private Function getSourceID() As Integer
    If m_Ledger = "PL" Then
      getSourceID = ReportEnums.Source.Supplier
    ElseIf m_Ledger = "SL" Then
      getSourceID = ReportEnums.Source.Customer
    End If
  End Function

  ''' <summary>
  ''' Returns an empty string for an unknown ledger, as getNoteType does below.
  ''' </summary>
  Private Function getEntityType() As String
    getEntityType = ""
    If m_Ledger = "PL" Then
      getEntityType = EntityHeaderSupplier()
    ElseIf m_Ledger = "SL" Then
      getEntityType = EntityHeaderCustomer()
    End If
  End Function
  Private Function getNoteType() As String
    getNoteType = ""
    If m_Ledger = "PL" Then
      getNoteType = "Debit"
    ElseIf m_Ledger = "SL" Then
      getNoteType = "Credit"
    End If
  End Function
#End Region

#Region "print excel and copy to clip board"
  Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPrintDatatable.Click
    stdprint()
  End Sub
  ''' <summary>
  ''' Prints a copy, so hiding ConversionRate and Posted affects only the printout and not the
  ''' on-screen table. It depends on the service result containing both of those columns.
  ''' </summary>
  Private Sub stdprint()
    Dim pData As New PrintGrids
    pData.SourceTable = dtRecords.Copy
    pData.SourceTable.Columns("ConversionRate").ColumnMapping = MappingType.Hidden
    pData.SourceTable.Columns("Posted").ColumnMapping = MappingType.Hidden
    pData.PrintDatatable(cmbMainFilter.Text, txtInterval.Text, txtSubTitle3.Text, RecordsFound(dtRecords.Rows.Count), True, True)

  End Sub

  Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnExcelDatatable.Click
    stdexcel()
  End Sub
  Private Sub stdexcel()
    Dim xD = New ExcelPrintData
    xD.CopyToExcel(dtRecords, "")
  End Sub

  Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCopyClipBoard.Click
    ' The second argument keeps the text on the clipboard after the application exits.
    Clipboard.SetDataObject(TableToString(dtRecords, True), True)
  End Sub
#End Region

#Region "set decimal point and Combo box selection changed"
  ''' <summary>
  ''' Refills the search history from a per-page, per-ledger text file in the user's program data
  ''' folder, one note number per line, in the order saveIndexes wrote it. A missing file leaves the
  ''' list empty and still returns True; only a read error returns False. The True argument lets the
  ''' reader detect the encoding from a byte-order mark.
  ''' </summary>
  Private Function loadInvStat99() As Boolean
    Try
      cmbItemNo.Items.Clear()
      If My.Computer.FileSystem.FileExists(LocalUserProgramData & "\" & Name & "_" & m_Ledger & "_index99.txt") Then
        Dim sr As New IO.StreamReader(LocalUserProgramData & "\" & Name & "_" & m_Ledger & "_index99.txt", True)
        While sr.Peek <> -1
          cmbItemNo.Items.Add(sr.ReadLine)
        End While
        sr.Close()
      End If
    Catch ex As Exception
      ErrorLog.WriteMsg(UnableToReadSavedIndexFile(Title), ex, False)
      Return False
    End Try
    Return True
  End Function

  ''' <summary>
  ''' Checked means 2 decimals ("N2") and unchecked means 4 ("N4"). strRoundDec formats every amount
  ''' in the grid, the totals and the transfer dialog. For example, 1234.5 shows as 1,234.50 with N2
  ''' and as 1,234.5000 with N4, with separators set by the current culture.
  ''' </summary>
  Private decimalsInv As Integer = 2
  Private strRoundDec As String = "N2"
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
  ''' Re-formats the figures without calling the service again. setContent(True) also sends the grid
  ''' back to its first page.
  ''' </summary>
  Private Sub chkDecimals_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkDecimals.Click
    If lf = 0 Then Exit Sub

    setDecimalPoints()
    getTotals()
    getTotalsNotPosted()
    setContent(True)

    e.Handled = True
  End Sub
  Private Sub cmbMainFilter_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbMainFilter.SelectionChanged
    If lf = 0 Then Exit Sub
    setMainFilter()
    loadJournalDetails("")
    e.Handled = True
  End Sub
  ''' <summary>
  ''' Sets control visibility for the selected mode. Mode 0 shows the date controls and totals. Mode
  ''' 1 shows only the search box and clears both captions. Mode 2 shows the totals but no interval
  ''' or date controls. Hidden keeps the layout space of the date controls while Collapsed removes
  ''' it. Both dates are reset to Now first so a custom range applies only to the mode it was chosen
  ''' in.
  ''' </summary>
  Private Sub setMainFilter()
    fromDate = Now
    tillDate = Now

    If cmbMainFilter.SelectedIndex = 0 Then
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

    ElseIf cmbMainFilter.SelectedIndex = 1 Then
      cmbItemNo.Visibility = Windows.Visibility.Visible
      txtSubTitle3.Inlines.Clear()
      txtSubTitle3.Text = ""
      txtInterval.Text = ""
      txtSubTitle3.Visibility = Windows.Visibility.Collapsed
      txtInterval.Visibility = Windows.Visibility.Collapsed
      DatePickerTransaction.Visibility = Windows.Visibility.Hidden
      chkMonthInterval.Visibility = Windows.Visibility.Hidden
      btnPreviousDay.Visibility = Windows.Visibility.Hidden
      btnNextDay.Visibility = Windows.Visibility.Hidden
      btnSelectNewDate.Visibility = Windows.Visibility.Hidden
      sepDate1.Visibility = Windows.Visibility.Hidden

    ElseIf cmbMainFilter.SelectedIndex = 2 Then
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
  ''' Picking a history entry searches at once. AddedItems is empty when the selection is cleared,
  ''' and then nothing loads.
  ''' </summary>
  Private Sub cmbItemNo_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbItemNo.SelectionChanged
    If lf = 0 Then Exit Sub
    If e.AddedItems.Count > 0 Then
      cmbItemNo.Text = e.AddedItems(0).ToString
      loadJournalDetails(cmbItemNo.Text)
    End If
    e.Handled = True
  End Sub
  Private Sub cmbItemNo_Keydown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbItemNo.KeyDown
    ' Key.Return and Key.Enter share one value in WPF, so this tests the single Enter key and
    ' searches the typed text.
    If e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Return Then
      loadJournalDetails(cmbItemNo.Text)
      e.Handled = True
    End If
  End Sub
  ''' <summary>
  ''' Runs after a search, with lf at 0 so the Items and Text edits cannot fire
  ''' cmbItemNo_SelectionChanged and search again. A hit moves the number to the top of the history
  ''' and clears the box. For example, history [A, B] and a hit on B gives [B, A]. A miss keeps the
  ''' typed text and turns the box yellow.
  ''' </summary>
  Private Sub AddSearchValue(ByVal invoiceNo As String)
    If dtRecords.Rows.Count > 0 Then     ' this is a new item
      lf = 0                             'turn off the event handler for indexSearch selections this stops loop
      cmbItemNo.ToolTip = RecordFound()
      cmbItemNo.Background = Brushes.White
      cmbItemNo.Text = ""
      removeSearchValue(invoiceNo)
      cmbItemNo.Items.Insert(0, invoiceNo)

      lf = 1
    Else                                  'record not found so show yellow 
      lf = 0                              'turn off the event handler for indexSearch selections this stops loop
      cmbItemNo.Text = invoiceNo
      cmbItemNo.ToolTip = RecordNotFound()
      cmbItemNo.Background = Brushes.Yellow
      lf = 1
    End If
  End Sub
  ''' <summary>
  ''' ItemCollection.Remove drops only the first match, so the method calls itself until no copy is
  ''' left. It always returns True.
  ''' </summary>
  Private Function removeSearchValue(ByVal searchStr As String) As Boolean
    If cmbItemNo.Items.Contains(searchStr) Then
      cmbItemNo.Items.Remove(searchStr)
      removeSearchValue(searchStr)
    End If
    Return True
  End Function

  Private Sub DatePickerTransaction_SelectedDateChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles DatePickerTransaction.SelectedDateChanged
    If lf = 0 Then Exit Sub
    loadJournalDetails("")
    e.Handled = True
  End Sub
  ''' <summary>
  ''' Runs with lf at 0 so the format change and the reset of the date raise no loads. Setting
  ''' SelectedDate to Nothing and back makes the picker redraw its text in the new format. The
  ''' single load at the end then uses the new day or month interval.
  ''' </summary>
  Private Sub chkMonthInterval_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkMonthInterval.Click
    lf = 0
    setDateFormat()

    Dim SelectedDate = DatePickerTransaction.SelectedDate
    DatePickerTransaction.SelectedDate = Nothing
    DatePickerTransaction.SelectedDate = SelectedDate
    lf = 1

    loadJournalDetails("")
  End Sub
  ''' <summary>
  ''' Changes the first method parameter of the "strFormat2" ObjectDataProvider resource. Refresh
  ''' calls the method again, so every binding that uses it shows the new format. Month mode gives
  ''' the full month name, two spaces and a four-digit year.
  ''' </summary>
  Private Sub setDateFormat()
    Dim ods As ObjectDataProvider = CType(Me.Resources("strFormat2"), ObjectDataProvider)
    If chkMonthInterval.IsChecked = False Then
      chkMonthInterval.Content = "Day"
      chkMonthInterval.ToolTip = "day interval"
      ods.MethodParameters(0) = getDisplayDateformat()
    Else
      chkMonthInterval.Content = "Month"
      chkMonthInterval.ToolTip = "month interval"
      ods.MethodParameters(0) = "MMMM  yyyy"

    End If
    ods.Refresh()
  End Sub
  Private Sub btnPreviousDay_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPreviousDay.Click
    If chkMonthInterval.IsChecked = False Then
      ' Needs a selected date, because .Value on an empty picker throws. The new date raises
      ' SelectedDateChanged, and that handler reloads. AddMonths clamps to the end of the month,
      ' so stepping back one month from the 31st can land on the 30th or earlier.
      DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(-1)
    Else
      DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(-1)
    End If
  End Sub
  Private Sub btnNextDay_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnNextDay.Click
    If chkMonthInterval.IsChecked = False Then
      DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(1)
    Else
      DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(1)
    End If
  End Sub

  ''' <summary>
  ''' Opens the range dialog centred on the primary screen, pre-filled with the current range. Only
  ''' an explicit True result applies it: the picker is dimmed to show that the custom range is in
  ''' force, and the page reloads.
  ''' </summary>
  Private Sub btnSelectNewDate_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSelectNewDate.Click
    Dim frm As New CmpFromToDialog
    frm.Top = (SystemParameters.PrimaryScreenHeight - frm.Height) / 2
    frm.Left = (SystemParameters.PrimaryScreenWidth - frm.Width) / 2
    frm.DateFrom.SelectedDate = fromDate
    frm.DateTo.SelectedDate = tillDate
    frm.ShowDialog()
    If frm.DialogResult = True Then
      DatePickerTransaction.Opacity = 0.1
      fromDate = frm.DateFrom.SelectedDate
      tillDate = frm.DateTo.SelectedDate
      loadJournalDetails("")
    End If
  End Sub

#End Region
#Region "dtAccounts"
  ''' <summary>
  ''' The single entry point for fetching data. Search mode (index 1) needs a note number: an empty
  ''' one clears the table and totals without a service call. The other modes ignore any number
  ''' passed in. If settings.DateInterval rejects the dates, the method returns before the cursor
  ''' changes. On any failure the outer catch restores the cursor and logs the error, and dtRecords
  ''' keeps its previous contents if the call itself failed.
  ''' </summary>
  Private Sub loadJournalDetails(ByVal AlternateInvoiceNo As String)
    If lf = 0 Then Exit Sub

    If cmbMainFilter.SelectedIndex = 1 Then       'reset for list bug
      fromDate = Now                              'reset for list bug
      tillDate = Now                              'reset for list bug
      If AlternateInvoiceNo.Length = 0 Then
        dtRecords.Clear()
        getTotals()
        getTotalsNotPosted()
        setContent(True)
        Exit Sub
      End If
    Else
      AlternateInvoiceNo = ""
    End If

    Dim Interval As serviceDataContracts.glData
    If Not settings.DateInterval(DatePickerTransaction, Interval, Convert.ToBoolean(chkMonthInterval.IsChecked), fromDate, tillDate, False) Then Exit Sub
    Me.Cursor = Cursors.Wait
    Try
      Dim intID As Integer = 0
      ' 1 asks the service for the notes that still need posting (mode 2); 0 is used for the
      ' journal and search modes.
      If cmbMainFilter.SelectedIndex = 2 Then intID = 1

      Dim proxy = ChannelFactoryAJ.CreateChannel
      Try
        ' Close on success and Abort on failure is the usual service-channel pattern, because
        ' Close on a faulted channel throws again. The rethrow passes the error to the outer
        ' catch.
        dtRecords = proxy.rjJournalLoad(Interval, intID, AlternateInvoiceNo, getSourceID, My.Settings.UserID, m_UserS)

        CType(proxy, System.ServiceModel.Channels.IChannel).Close()
      Catch
        CType(proxy, System.ServiceModel.Channels.IChannel).Abort()
        Throw
      End Try
      ' The hidden mapping travels with the copy that stdprint hands to PrintGrids. transfer and
      ' the link handlers still read these columns by name.
      dtRecords.Columns("LedgerRecordID").ColumnMapping = MappingType.Hidden
      dtRecords.Columns("TransactionID").ColumnMapping = MappingType.Hidden

      getTotals()
      getTotalsNotPosted()
      setContent(True)
      Me.Cursor = Cursors.Arrow

      If cmbMainFilter.SelectedIndex = 1 Then
        AddSearchValue(AlternateInvoiceNo)                'KEEP
      Else
        ' Search mode updates the history list instead; the other modes show the interval caption
        ' and move focus back to the picker.
        txtInterval.Text = DateCaption(fromDate, tillDate)
        DatePickerTransaction.Focus()
      End If
    Catch ex As Exception
      Me.Cursor = Cursors.Arrow
      ErrorLog.WriteMsg(UnableToLoad(Title, "List"), ex, False)
    End Try
  End Sub

#End Region
#Region "content sizing"

#Region "Page Nav and Page size numbers"
  ''' <summary>
  ''' Rows per page. pagerowstartcount is the table index of the first row shown. setBody reads
  ''' pagerowendcount, which RGrid.SetUpContentGrid fills in, as an exclusive end.
  ''' </summary>
  Private rowspan As Integer = 15
  Dim pagerowstartcount, pagerowendcount As Integer
  ''' <summary>
  ''' Jumps to the typed page and clamps numbers above the last page. With 40 rows there are
  ''' Ceiling(40/15) = 3 pages, so typing 7 becomes 3 and the page starts at row 30. VB's / is
  ''' floating-point division, which is why Ceiling works here.
  ''' </summary>
  Private Sub lblCurrentPage_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lblCurrentPage.KeyDown
    If e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Return Then
      If isWholeNumber.valid(lblCurrentPage.Text) Then

        If dtRecords.Rows.Count = 0 Then Exit Sub

        Dim PageNo As Integer = Convert.ToInt32(lblCurrentPage.Text)
        If PageNo > Convert.ToInt32(Math.Ceiling(dtRecords.Rows.Count / rowspan)) Then
          PageNo = Convert.ToInt32(Math.Ceiling(dtRecords.Rows.Count / rowspan))
        End If
        PageNo -= 1
        pagerowstartcount = rowspan * PageNo
        setContent(False)
        e.Handled = True
      End If
    End If
  End Sub
  ''' <summary>
  ''' Clicking the page count jumps to the last page: 40 rows gives 3 pages and a start row of 30.
  ''' An empty table gives a start of -15, and setBody then draws no rows.
  ''' </summary>
  Private Sub MouseUp_NavEndPage(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lblPageCount.MouseUp
    Dim PageNo As Integer = Convert.ToInt32(Math.Ceiling(dtRecords.Rows.Count / rowspan))
    PageNo -= 1
    pagerowstartcount = rowspan * PageNo
    setContent(False)
    e.Handled = True
  End Sub

#End Region

#Region "setContent"
  ''' <summary>
  ''' Rebuilds the visible page. True returns to the first page. Columns 0 through Count-4 are
  ''' shown, so the last three columns of the result never appear: a 10-column table shows indices 0
  ''' to 6. Row 0 holds the headers, row 1 a divider and the data rows start at row 2.
  ''' </summary>
  Private Sub setContent(ByVal resetPageCount As Boolean)

    If resetPageCount Then
      pagerowstartcount = 0
      pagerowendcount = 0
    End If

    RGrid.SetUpContentGrid(ContentGrid, rowspan, pagerowstartcount, pagerowendcount, dtRecords.Rows.Count, txtRowCount, lblCurrentPage, lblPageCount, hypNext, hypPrevious)

    Dim i As Integer

    Dim colcount As Integer = 0
    Dim columnoffset As Integer = 4
    For columns = 0 To dtRecords.Columns.Count - columnoffset         '  0 1 2 3 ... 7 

      colcount += 1
      Dim ddc As New ColumnDefinition
      If dtRecords.Columns(columns).ColumnName = "Description" Then
        ddc.Width = New GridLength(1.0, GridUnitType.Star)
        ContentGrid.ColumnDefinitions.Add(ddc)
      Else
        ddc.Width = New GridLength(1.0, GridUnitType.Auto)
        ContentGrid.ColumnDefinitions.Add(ddc)
      End If
    Next
    ' colcount is 0 only when the table has fewer than four columns. Raising it to 1 keeps the
    ' divider's ColumnSpan valid.
    If colcount = 0 Then colcount = 1
    For i = 0 To dtRecords.Columns.Count - columnoffset
      If dtRecords.Columns(i).ColumnName.ToString = "Name" Then
        ContentGrid.Children.Add(getColHeaderTextblock(0, i, "Account", True, "Account Name"))
      ElseIf dtRecords.Columns(i).ColumnName.ToString = "Posted" Then
        ContentGrid.Children.Add(getColHeaderTextblock(0, i, dtRecords.Columns(i).ColumnName.ToString, True, "Transferred / not transferred"))


      ElseIf dtRecords.Columns(i).ColumnName.ToString = "NoteNo" Then
        ContentGrid.Children.Add(getColHeaderTextblock(0, i, "Note No", True, "Return Note"))
      ElseIf dtRecords.Columns(i).ColumnName.ToString = "AccountNo" Then
        ContentGrid.Children.Add(getColHeaderTextblock(0, i, "A/c", True, dtRecords.Columns(i).ColumnName.ToString))
      Else
        ContentGrid.Children.Add(getColHeaderTextblock(0, i, dtRecords.Columns(i).ColumnName.ToString, True, dtRecords.Columns(i).ColumnName.ToString))
      End If
    Next

    Dim rec As New System.Windows.Shapes.Rectangle
    rec.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
    rec.Stroke = Brushes.DarkGray
    rec.StrokeThickness = 2
    Grid.SetRow(rec, 1)
    Grid.SetColumn(rec, 0)
    Grid.SetColumnSpan(rec, colcount)
    ContentGrid.Children.Add(rec)

    setBody(columnoffset, colcount)

  End Sub
  ''' <summary>
  ''' Draws table rows pagerowstartcount to pagerowendcount-1 into grid rows from 2 upward. Each
  ''' row's background bar is added before its cells so the cells render on top. Amounts use
  ''' strRoundDec and are right-aligned. Jr, AccountNo and NoteNo become clickable links, and Posted
  ''' becomes an image.
  ''' </summary>
  Private Sub setBody(ByVal columnoffset As Integer, ByVal colspan As Integer)

    If pagerowstartcount < 0 Then Exit Sub
    ' Equal bounds mean an empty page, for example with no rows loaded, so nothing is drawn.
    If pagerowstartcount = pagerowendcount Then Exit Sub              ' avoid creating blank row

    Dim j As Integer
    Dim rowcount As Integer = 2

    For rows = pagerowstartcount To pagerowendcount - 1 Step 1

      '-----main body
      If rowcount Mod 2 = 0 Then               ' alternate grey/white bars
        ContentGrid.Children.Add(RGrid.StackPanel(rowcount, 0, colspan))
      Else
        ContentGrid.Children.Add(RGrid.Border(rowcount, 0, colspan))
      End If
      For j = 0 To dtRecords.Columns.Count - columnoffset
        Dim strColumnName As String = dtRecords.Columns(j).ColumnName.ToString

        If strColumnName = "Date" Then
          ' The cell value is turned into text and parsed again under the current culture before
          ' it is shown as a short date.
          ContentGrid.Children.Add(RGrid.ContentTextblock(rowcount, j, Date.Parse(dtRecords.Rows(rows).Item(j).ToString).ToShortDateString, HorizontalAlignment.Left, True))      'left

        ElseIf strColumnName = "Jr" Then
          ContentGrid.Children.Add(getTextblockJournalHyperLink(rowcount, j, Convert.ToInt32(dtRecords.Rows(rows).Item("Jr"))))


        ElseIf strColumnName = "AccountNo" Then
          ' The table row index goes into the link's Tag so the click handler can read that row.
          ' Sorting rebuilds the grid, so the tags always match the current row order.
          ContentGrid.Children.Add(getTextblockAccountNoHyperLink(rowcount, j, dtRecords.Rows(rows).Item("AccountNo").ToString, rows))

        ElseIf strColumnName = "NoteNo" Then
          ContentGrid.Children.Add(getTextblockInvoiceNoHyperLink(rowcount, j, dtRecords.Rows(rows).Item("NoteNo").ToString, rows))

        ElseIf strColumnName = "SubTotal" Then
          ContentGrid.Children.Add(RGrid.ContentTextblock(rowcount, j, Convert.ToDecimal(dtRecords.Rows(rows).Item(j)).ToString(strRoundDec), HorizontalAlignment.Right, True))
        ElseIf strColumnName = "Tax" Then
          ContentGrid.Children.Add(RGrid.ContentTextblock(rowcount, j, Convert.ToDecimal(dtRecords.Rows(rows).Item(j)).ToString(strRoundDec), HorizontalAlignment.Right, True))
        ElseIf strColumnName = "Shipping" Then
          ContentGrid.Children.Add(RGrid.ContentTextblock(rowcount, j, Convert.ToDecimal(dtRecords.Rows(rows).Item(j)).ToString(strRoundDec), HorizontalAlignment.Right, True))
        ElseIf strColumnName = "Total" Then
          ContentGrid.Children.Add(RGrid.ContentTextblock(rowcount, j, Convert.ToDecimal(dtRecords.Rows(rows).Item(j)).ToString(strRoundDec), HorizontalAlignment.Right, True))
        ElseIf strColumnName = "Posted" Then
          ContentGrid.Children.Add(getContentImage(rowcount, j, Convert.ToBoolean(dtRecords.Rows(rows).Item(j))))
        Else
          ContentGrid.Children.Add(RGrid.ContentTextblock(rowcount, j, dtRecords.Rows(rows).Item(j).ToString, HorizontalAlignment.Left, True))
        End If

      Next

      rowcount += 1

    Next
  End Sub

  Private Function getTextblockInvoiceNoHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBlock
    Dim tb = New TextBlock
    tb.ToolTip = "View return item details"
    tb.Tag = linkrow
    tb.Foreground = Brushes.Blue
    AddHandler tb.MouseUp, AddressOf HyperLinkforInvoiceNo_MouseUp
    AddHandler tb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
    AddHandler tb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
    tb.Text = Text
    tb.Margin = New Thickness(5, 0, 10, 0)
    tb.HorizontalAlignment = HorizontalAlignment.Left
    tb.VerticalAlignment = Windows.VerticalAlignment.Center
    Grid.SetRow(tb, row)
    Grid.SetColumn(tb, col)
    Return tb
  End Function
  ''' <summary>
  ''' KeepAlive is set before navigating so that on return Page_Loaded skips the reload and the same
  ''' results and page remain. The dark red colour marks the link as visited until the grid is
  ''' rebuilt.
  ''' </summary>
  Private Sub HyperLinkforInvoiceNo_MouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    Dim tb = CType(e.Source, TextBlock)
    Dim introw As Integer = Convert.ToInt32(tb.Tag)

    KeepAlive = True

    Dim NS As NavigationService = NavigationService.GetNavigationService(Me)
    Dim pg As New NoteJournalCopyPage(Convert.ToInt32(dtRecords.Rows(introw).Item("TransactionID")), m_Ledger, True)

    NS.Navigate(pg)
    tb.Foreground = Brushes.DarkRed
  End Sub
  Private Function getContentImage(ByVal row As Integer, ByVal col As Integer, ByVal posted As Boolean) As Image
    Dim imImage = New Image
    If posted Then
      imImage.Stretch = Stretch.None
      imImage.Source = bmpOK
      imImage.ToolTip = "Transferred"
    Else
      imImage.Stretch = Stretch.None
      imImage.Source = bmpNotPosted
      imImage.ToolTip = "Not transferred"
    End If
    imImage.Margin = New Thickness(5, 0, 10, 0)
    imImage.HorizontalAlignment = HorizontalAlignment.Center
    imImage.VerticalAlignment = Windows.VerticalAlignment.Center
    Grid.SetRow(imImage, row)
    Grid.SetColumn(imImage, col)
    Return imImage
  End Function
#Region "column sort menus"
  ''' <summary>
  ''' Each header gets a context menu with Ascending and Descending items whose Tag holds the column
  ''' index. All callers here pass alignleft as True.
  ''' </summary>
  Private Function getColHeaderTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal alignleft As Boolean, ByVal Tooltip As String) As TextBlock
    Dim tb = New TextBlock
    tb.Margin = New Thickness(5, 0, 10, 0)
    tb.Text = Text
    tb.ToolTip = Tooltip
    If alignleft Then
      tb.HorizontalAlignment = HorizontalAlignment.Left
    Else
      tb.HorizontalAlignment = HorizontalAlignment.Right
    End If
    tb.VerticalAlignment = Windows.VerticalAlignment.Center
    tb.FontSize = 12
    tb.FontWeight = FontWeights.Normal

    Dim cm As New ContextMenu
    Dim miA As New MenuItem
    miA.Tag = col
    miA.Header = "Ascending"
    AddHandler miA.Click, AddressOf ContextMenuSortAscending_Click
    Dim miB As New MenuItem
    miB.Tag = col
    miB.Header = "Descending"
    AddHandler miB.Click, AddressOf ContextMenuSortDescending_Click

    cm.Items.Add(miA)
    cm.Items.Add(miB)

    tb.ContextMenu = cm

    Grid.SetRow(tb, row)
    Grid.SetColumn(tb, col)
    Return tb
  End Function

  Private Sub ContextMenuSortAscending_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Dim mi = CType(e.Source, MenuItem)
    ' The sorted copy replaces dtRecords and setContent(True) returns to page 1. The hyperlink row
    ' tags are regenerated to match the new order.
    dtRecords = tableSort.sorted(dtRecords, Convert.ToInt32(mi.Tag), True, Nothing).Copy
    setContent(True)
  End Sub

  Private Sub ContextMenuSortDescending_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Dim mi = CType(e.Source, MenuItem)
    dtRecords = tableSort.sorted(dtRecords, Convert.ToInt32(mi.Tag), False, Nothing).Copy
    setContent(True)
  End Sub
#End Region

#Region "account no, invoice no HYPERLINK"
  ''' <summary>
  ''' Unlike the note link, this one is black and centred. Its click opens AccountPage for the row's
  ''' AccountNo, which must convert to Int32.
  ''' </summary>
  Private Function getTextblockAccountNoHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBlock
    Dim tb = New TextBlock
    tb.ToolTip = "View account details"
    tb.Tag = linkrow
    tb.Foreground = Brushes.Black
    AddHandler tb.MouseUp, AddressOf HyperLinkforAccountNo_MouseUp
    AddHandler tb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
    AddHandler tb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
    tb.Text = Text
    tb.Margin = New Thickness(5, 0, 10, 0)
    tb.HorizontalAlignment = HorizontalAlignment.Center
    tb.VerticalAlignment = Windows.VerticalAlignment.Center
    Grid.SetRow(tb, row)
    Grid.SetColumn(tb, col)
    Return tb
  End Function
  ''' <summary>
  ''' The same handler underlines the generated links and lblPageCount. It casts e.Source to
  ''' TextBlock, so it relies on lblPageCount being a TextBlock.
  ''' </summary>
  Private Sub TextBlockforHyperLink_MouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lblPageCount.MouseEnter
    Dim tb = CType(e.Source, TextBlock)
    tb.TextDecorations = TextDecorations.Underline
  End Sub
  Private Sub TextBlockforHyperLink_MouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lblPageCount.MouseLeave
    Dim tb = CType(e.Source, TextBlock)
    tb.TextDecorations = Nothing
  End Sub
  Private Sub HyperLinkforAccountNo_MouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    Dim tb = CType(e.Source, TextBlock)
    Dim introw As Integer = Convert.ToInt32(tb.Tag)
    KeepAlive = True

    Dim pg As New AccountPage(m_Ledger, Convert.ToInt32(dtRecords.Rows(introw).Item("AccountNo")))
    NavigationService.Navigate(pg)
    tb.Foreground = Brushes.DarkRed
  End Sub
#End Region

#Region "totals in grouped row"
  ''' <summary>
  ''' Sums SubTotal and Tax over every loaded row, across all pages and whether posted or not;
  ''' Shipping is not included. Rows (100, 20) and (50, 10) show Subtotal 150.00, Tax 30.00 and
  ''' Total 180.00. A DBNull amount makes Convert.ToDecimal throw.
  ''' </summary>
  Private Sub getTotals()
    Dim rows As Integer
    Dim Subtotal As Decimal
    Dim Tax As Decimal
    Dim g As Decimal = 0.0

    For rows = 0 To dtRecords.Rows.Count() - 1
      Subtotal = Subtotal + Convert.ToDecimal(dtRecords.Rows(rows).Item("SubTotal"))
      Tax = Tax + Convert.ToDecimal(dtRecords.Rows(rows).Item("Tax"))
    Next
    txtSubTitle3.Inlines.Clear()
    Dim r1 As New Run("Subtotal: ")
    r1.FontStyle = FontStyles.Italic
    Dim r2 As New Run(My.Settings.CurrencySymbol & Subtotal.ToString(strRoundDec))
    r2.Foreground = Brushes.DarkBlue
    Dim r3 As New Run("   Tax: ")
    r3.FontStyle = FontStyles.Italic
    Dim r4 As New Run(My.Settings.CurrencySymbol & Tax.ToString(strRoundDec))
    r4.Foreground = Brushes.DarkBlue
    Dim r5 As New Run("   Total: ")
    r5.FontStyle = FontStyles.Italic
    Dim r6 As New Run(My.Settings.CurrencySymbol & (Subtotal + Tax).ToString(strRoundDec))
    r6.Foreground = Brushes.DarkBlue

    txtSubTitle3.Inlines.Add(r1)
    txtSubTitle3.Inlines.Add(r2)
    txtSubTitle3.Inlines.Add(r3)
    txtSubTitle3.Inlines.Add(r4)
    txtSubTitle3.Inlines.Add(r5)
    txtSubTitle3.Inlines.Add(r6)

  End Sub

#End Region

#End Region

#End Region

#Region "Transfer to Ledger"
  ''' <summary>
  ''' Refuses to open the dialog when every row is already posted. The dialog receives only the
  ''' unposted rows and the current rounding format. If it returns True without cancelling, every
  ''' row in dtRecords is marked Posted and any Jr of 0 gets the dialog's JournalNo. AcceptChanges
  ''' then leaves no pending edits, and the grid and the not-posted figure (now zero, shown green)
  ''' are redrawn.
  ''' </summary>
  Private Sub btnTransferToGeneralLedger_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnTransferToGeneralLedger.Click
    Dim z As Integer
    Dim blnFound As Boolean = False
    For z = 0 To dtRecords.Rows.Count - 1
      If Convert.ToBoolean(dtRecords.Rows(z).Item("Posted")) = False Then
        blnFound = True
      End If
    Next
    If blnFound = False Then
      MessageBox.Show(MsgNoTransactionsToPost, Title, MessageBoxButton.OK, MessageBoxImage.Information)
      Exit Sub
    End If
    Dim journal As ReportEnums.journalName

    ' Any source other than 2 (PL) posts to the Credit Notes journal.
    If getSourceID() = ReportEnums.Source.Supplier Then
      journal = ReportEnums.journalName.DebitNotes
    Else
      journal = ReportEnums.journalName.CreditNotes
    End If
    Dim frm As New acc_ledger_trs_dlg(False, journal)
    frm.Top = (SystemParameters.PrimaryScreenHeight - frm.Height) / 2
    frm.Left = (SystemParameters.PrimaryScreenWidth - frm.Width) / 2
    frm.strRoundDec = strRoundDec
    getTotalsNotPosted()
    frm.dtTransactions = getFilteredDatatable.Copy
    ' ShowDialog returns a nullable Boolean, and If treats Nothing as False.
    If frm.ShowDialog Then
      If frm.cancel Then Exit Sub
      For z = 0 To dtRecords.Rows.Count - 1
        dtRecords.Rows(z).Item("Posted") = True
        If Convert.ToInt32(dtRecords.Rows(z).Item("Jr")) = 0 Then
          dtRecords.Rows(z).Item("Jr") = frm.JournalNo
        End If
      Next
      dtRecords.AcceptChanges()
      setContent(True)
      getTotalsNotPosted()
    End If

  End Sub
  ''' <summary>
  ''' Builds a typed table of the unposted rows only, with both ids, SubTotal and Tax. Shipping is
  ''' always written as 0 whatever the source row holds.
  ''' </summary>
  Private Function getFilteredDatatable() As DataTable
    Dim dtFiltered As New DataTable            'ok
    dtFiltered.Columns.Add("LedgerRecordID", GetType(Int32))
    dtFiltered.Columns.Add("TransactionID", GetType(Int32))
    dtFiltered.Columns.Add("SubTotal", GetType(Decimal))
    dtFiltered.Columns.Add("Tax", GetType(Decimal))
    dtFiltered.Columns.Add("Shipping", GetType(Decimal))

    For Each r As DataRow In dtRecords.Rows
      If Convert.ToBoolean(r.Item("Posted")) = False Then
        Dim dr = dtFiltered.NewRow
        dr.Item("LedgerRecordID") = r.Item("LedgerRecordID")
        dr.Item("TransactionID") = r.Item("TransactionID")
        dr.Item("SubTotal") = r.Item("SubTotal")                                   'note only NOT POSTED BY JOURNAL no
        dr.Item("Tax") = r.Item("Tax")                                    'note only NOt POSTED BY JOURNAL no
        dr.Item("Shipping") = 0
        dtFiltered.Rows.Add(dr)
      End If
    Next
    Return dtFiltered
  End Function
  ''' <summary>
  ''' Adds SubTotal plus Tax over the unposted rows. An unposted (100, 20) and a posted (50, 10)
  ''' give 120.00 in red; a sum of 0 shows green.
  ''' </summary>
  Private Sub getTotalsNotPosted()
    Dim rows As Integer
    Dim g As Decimal = 0.0
    For rows = 0 To dtRecords.Rows.Count() - 1
      If Convert.ToBoolean(dtRecords.Rows(rows).Item("Posted")) = False Then
        g = g + (Convert.ToDecimal(dtRecords.Rows(rows).Item("SubTotal")) + Convert.ToDecimal(dtRecords.Rows(rows).Item("Tax")))
      End If
    Next

    txtTransferValue.Text = My.Settings.CurrencySymbol & g.ToString(strRoundDec)
    If g = 0 Then
      txtTransferValue.Foreground = Brushes.Green
    Else
      txtTransferValue.Foreground = Brushes.Red
    End If

  End Sub

#End Region
#Region "journalNo HYPERLINK"  '*****************
  ''' <summary>
  ''' Unlike the other two links, the Tag holds the journal number itself rather than a row index.
  ''' Rows not yet in a journal show 0.
  ''' </summary>
  Private Function getTextblockJournalHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Jr As Integer) As TextBlock
    Dim tb = New TextBlock
    tb.ToolTip = "View journal transaction"
    tb.Tag = Jr
    tb.Foreground = Brushes.Blue
    AddHandler tb.MouseUp, AddressOf HyperLinkforJournalNo_MouseUp
    AddHandler tb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
    AddHandler tb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
    tb.Text = Jr.ToString
    tb.Margin = New Thickness(5, 0, 10, 0)
    tb.HorizontalAlignment = HorizontalAlignment.Left
    tb.VerticalAlignment = Windows.VerticalAlignment.Center
    Grid.SetRow(tb, row)
    Grid.SetColumn(tb, col)
    Return tb
  End Function
  ''' <summary>
  ''' Opens JournalEntryPage for the number in the Tag; KeepAlive is true so this page survives the
  ''' trip.
  ''' </summary>
  Private Sub HyperLinkforJournalNo_MouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    KeepAlive = True
    Dim tb = CType(e.Source, TextBlock)
    Dim introw As Integer = Convert.ToInt32(tb.Tag)

    Dim pg As New JournalEntryPage(introw)
    KeepAlive = True
    Dim NS As NavigationService = NavigationService.GetNavigationService(Me)
    NS.Navigate(pg)
    tb.Foreground = Brushes.DarkRed
  End Sub

#End Region

#Region "page Up and Down "
  ''' <summary>
  ''' Both paging links move the start by one page and redraw without resetting it. setBody draws
  ''' nothing when the start goes below 0.
  ''' </summary>
  Private Sub hypPrevious_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles hypPrevious.Click
    KeepAlive = False
    pagerowstartcount = pagerowstartcount - rowspan
    setContent(False)
  End Sub
  Private Sub hypNext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles hypNext.Click
    KeepAlive = False
    pagerowstartcount = pagerowstartcount + rowspan
    setContent(False)
  End Sub
#End Region
#Region "on closing event"
  ''' <summary>
  ''' Unloaded also fires when a link opens a detail page, so the history and settings are saved on
  ''' every navigation away.
  ''' </summary>
  Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RootPage.Unloaded
    saveIndexes()
  End Sub
  ''' <summary>
  ''' Overwrites the history file with at most 24 entries. Blank entries are skipped but still count
  ''' toward the 24, so a 30-entry list writes its first 24 at most. The settings go to the same
  ''' current-user key that Page_Loaded reads. Errors in either part are swallowed so that unloading
  ''' always completes.
  ''' </summary>
  Private Sub saveIndexes()

    Try
      If cmbItemNo.Items.Count > 0 Then
        Dim i As Integer
        Dim sr As New IO.StreamWriter(LocalUserProgramData & "\" & Name & "_" & m_Ledger & "_index99.txt", False)
        Dim s As String
        For Each s In cmbItemNo.Items
          If s <> "" Then
            sr.WriteLine(s)
          End If
          i += 1
          If i = 24 Then
            Exit For
          End If
        Next
        sr.Close()
      End If
    Catch ex As Exception

    End Try

    Try
      Dim regKey As Microsoft.Win32.RegistryKey
      regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name & "_" & m_Ledger, True)
      If Not regKey Is Nothing Then

        regKey.SetValue("decimals", chkDecimals.IsChecked.ToString)
        regKey.SetValue("month", chkMonthInterval.IsChecked.ToString)
        regKey.Close()

      Else
        ' Creates Software\Beltevex and the page key when they are missing, so the next save opens
        ' the key directly.
        Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
        Dim rsk As Microsoft.Win32.RegistryKey = rk.CreateSubKey("Beltevex")

        ' The key name matches the one Page_Loaded opens, so the next load reads these values.
        Dim k As Microsoft.Win32.RegistryKey = rsk.CreateSubKey(Name & "_" & m_Ledger)
        k.SetValue("decimals", chkDecimals.IsChecked.ToString)
        k.SetValue("month", chkMonthInterval.IsChecked.ToString)
        k.Close()
        rsk.Close()
        rk.Close()

      End If

    Catch ex As Exception
    End Try
  End Sub

#End Region

End Class
