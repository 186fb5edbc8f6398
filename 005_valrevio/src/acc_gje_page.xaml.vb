' Lets the user build, review and post a general journal as rows of account, ledger, debit or
' credit and description. The rows are held in dtPreview and shown in lv1. Rows are added from the
' account combo or the search dialogs, and getBalances re-totals them after each edit.
' validateEntries and verifyBalance check them, then btnSaveTrans posts them line by line through
' glTransactions; purchase and sales ledger lines are also posted to the creditors or debtors
' control account. A journal number passed to the constructor or picked from cmbDays loads a
' posted journal from the service instead of the local draft, and templates save and reload row
' sets through another service call. The flag lf stays 0 while the page fills its controls so
' selection handlers ignore those changes, and the draft and the decimals setting are saved on
' unload and restored on the next load; Option Compare Text makes string tests such as Ledger =
' "GL" case-insensitive.
Option Compare Text

Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports gartara
Imports pelrirex
Imports mireto

Partial Public Class JournalEntryPage

    ''' <summary>
    ''' Working table behind lv1. The name "records" is set again each time the table is replaced,
    ''' because WriteXml needs a table name and readData expects the file saved by saveData to carry
    ''' the same one.
    ''' </summary>
    Dim dtPreview As New DataTable("records")
    ''' <summary>
    ''' lf is 0 while Page_Loaded or refresh fill controls and 1 afterwards; handlers that load a
    ''' journal or add a row exit while it is 0.
    ''' </summary>
    Private lf As Integer = 0, lp As Integer, pc As Integer
    Dim dtTempIndex As New DataTable
    Dim m_JournalNo As Long
    ''' <summary>
    ''' Rounding precision for totals and the matching numeric format string, switched together
    ''' between 2 and 4 places by setDecimalPoints.
    ''' </summary>
    Dim decimalsInv As Integer = 2, strRoundDec As String = "N2"
    ''' <summary>
    ''' Control account IDs read from glDefault during posting; PL and SL lines are mirrored onto
    ''' these GL accounts.
    ''' </summary>
    Dim debitorsID As Integer, creditorsID As Integer
    ''' <summary>
    ''' Holds the date range shown in the date dialog and is handed to FunctionsGL.loadJournalIndex;
    ''' methods that declare their own local gl do not touch this field.
    ''' </summary>
    Dim gl As New serviceDataContracts.glData

    ''' <summary>
    ''' A JournalNo greater than 0 makes Page_Loaded open that posted journal; 0 makes it restore
    ''' the saved draft instead.
    ''' </summary>
    Public Sub New(ByVal JournalNo As Long)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_JournalNo = JournalNo
    End Sub

    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' KeepAlive is set before navigating to an account page, so coming back reuses this
            ' instance and skips all of this, leaving the draft rows in place.
            If Not KeepAlive Then
                lf = 0
                Dim regKey As Microsoft.Win32.RegistryKey
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
                If Not regKey Is Nothing Then
                    ' A missing value defaults to 1, which converts to True (two decimals); stored
                    ' values are the strings "True" or "False" written by Page_UnLoaded.
                    chkDecimals.IsChecked = Convert.ToBoolean(regKey.GetValue("decimals", 1))
                    regKey.Close()
                End If
                DatePickerTransaction.SelectedDate = Now()
                setLedgerMode()
                Call loadIndex()
                Call statBarSettings()
                Call tableSchema()
                ' Called while lf is still 0, so the selection change caused by filling cmbDays
                ' does not load a journal. The range covers the last 56 days.
                loadPreviousTrnIndex(Now.AddDays(-56), Now)
                lf = 1
                setDecimalPoints()
                ' getGeneralJournalLedgerTransactionDB returns at once while lf is 0, so this load
                ' must come after lf = 1.
                If m_JournalNo > 0 Then
                    getGeneralJournalLedgerTransactionDB(False, False, m_JournalNo)
                Else
                    readData()
                End If
                ' Besides totalling, this clears the opposite column of every row that holds a
                ' valid amount.
                getBalances()
                setTextPositionsPreview()
                If dtPreview.Rows.Count > 0 Then
                    txtCaptionText.Text = Strings1.StatusPreview()
                End If
                ' Set after setTextPositionsPreview, which would otherwise overwrite the caption
                ' with the preview status.
                If m_JournalNo > 0 Then
                    txtCaptionText.Text = "Historical Transaction"
                Else
                    txtJournalNo.Text = Strings1.StatusPreview()
                End If
            End If
        Catch ex As Exception
            ' Failures are logged, not raised; the page stays open with whatever was loaded before
            ' the error.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub

    Private Sub statBarSettings()

    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Call getHelpFile()
    End Sub

    Private Sub getHelpFile()
        Dim manual As New ManualWindow(UserManual.AccountsIndex, WindowTitle)
        manual.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        manual.Show()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Returns to the previous page when there is one; opened with no history, it goes to a new
        ' DashboardPage instead.
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim StartPage As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
            Dim NewPage As New DashboardPage
            StartPage.Navigate(NewPage)
        End If
    End Sub

    ''' <summary>
    ''' Restores the draft written by saveData. The table is cleared first so rows are not doubled,
    ''' and ReadXml fills the columns tableSchema has already set. A missing file leaves the table
    ''' empty.
    ''' </summary>
    Private Sub readData()
        Try
            dtPreview.Clear()
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData() & "\" & Me.Name & ".xml") Then
                dtPreview.ReadXml(filepaths.LocalUserProgramData() & "\" & Me.Name & ".xml")
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadSavedIndexFile(Me.Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Discards the draft rows; refresh then clears the journal number and reloads the journal
    ''' list.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        dtPreview.Clear()
        refresh()
    End Sub

    ''' <summary>
    ''' The selected date is only read when posting, so the change needs no handling here beyond
    ''' stopping the routed event.
    ''' </summary>
    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Checked means 2 decimals. The format string is pushed into the strFormat2 ObjectDataProvider
    ''' resource, and Refresh re-runs the provider so bindings that use it reformat amounts.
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
        Dim objectDataProvider As ObjectDataProvider
        objectDataProvider = Me.Resources("strFormat2")
        objectDataProvider.MethodParameters(0) = strRoundDec
        objectDataProvider.Refresh()
    End Sub

    ''' <summary>
    ''' Ignored during load. Resetting ItemsSource makes lv1 rebuild its rows so cells pick up the
    ''' new format, and totals are then recomputed at the new precision.
    ''' </summary>
    Private Sub chkDecimals_Click(sender As Object, e As RoutedEventArgs)
        If lf = 0 Then Exit Sub
        setDecimalPoints()
        lv1.ItemsSource = Nothing
        lv1.ItemsSource = dtPreview.DefaultView
        getBalances()
        setTextPositionsPreview()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Only reloads when a posted journal is shown: checked asks the service for purchase and sales
    ''' ledger lines as well as G/L lines. A draft is not affected.
    ''' </summary>
    Private Sub chkMultiLedger_Click(sender As Object, e As RoutedEventArgs)
        setLedgerMode()
        If m_JournalNo > 0 Then
            If chkMultiLedger.IsChecked Then
                getGeneralJournalLedgerTransactionDB(True, True, m_JournalNo)
            Else
                getGeneralJournalLedgerTransactionDB(False, False, m_JournalNo)
            End If
            getBalances()
            setTextPositionsPreview()
        End If
    End Sub

    Private Sub setLedgerMode()
        If chkMultiLedger.IsChecked Then
            chkMultiLedger.Content = "Multi Ledger"
        Else
            chkMultiLedger.Content = "G/L"
        End If
    End Sub

    ''' <summary>
    ''' Loads a posted journal. Table 0 holds its lines and replaces dtPreview; table 1 holds a
    ''' header row with Type and Date. Does nothing while lf is 0, and turns the journal number box
    ''' yellow when no lines come back.
    ''' </summary>
    Private Sub getGeneralJournalLedgerTransactionDB(ByVal m_includePL As Boolean, ByVal m_includeSL As Boolean, ByVal JournalNo As Long)
        If lf = 0 Then Exit Sub
        Dim gl As New serviceDataContracts.glData()
        Try
            Dim ds As New DataSet()
            gl.fromDate = Now()
            gl.tillDate = Now()
            ' The channel is closed after a successful call and aborted on failure; the exception
            ' is then rethrown so the outer handler logs it.
            Dim factory = globals5.ChannelFactoryAJ.CreateChannel
            Try
                ds = factory.gjTrnsLoad(m_includePL, m_includeSL, JournalNo, gl, My.Settings.UserID, globals1.m_UserS)
                CType(factory, ICommunicationObject).Close()
            Catch
                CType(factory, ICommunicationObject).Abort()
                Throw
            End Try
            ' dtPreview now refers to the service's table, so its columns come from the server
            ' rather than from tableSchema.
            dtPreview = ds.Tables(0)
            dtPreview.TableName = "records"
            lv1.ItemsSource = dtPreview.DefaultView
            ' Shows the field m_JournalNo, which every caller passes as JournalNo.
            txtJournalNo.Text = m_JournalNo.ToString
            If dtPreview.Rows.Count = 0 Then
                txtJournalNo.Background = Brushes.Yellow
                txtJournalNo.ToolTip = "transaction not found"
                ' Leaves before table 1 is read; the header is only read when lines were found.
                Exit Sub
            Else
                txtJournalNo.Background = Brushes.White
                txtJournalNo.ToolTip = "transaction found"
            End If
            Dim TransactionType As String = ds.Tables(1).Rows(0).Item("Type")
            Dim dtrntn As Date = ds.Tables(1).Rows(0).Item("Date")
            txtTransactionType.Text = "Type: " & TransactionType & "  Date: " & dtrntn.ToString
            ' Enabled so the loaded lines can be posted through btnSaveTrans.
            btnSaveTrans.IsEnabled = True
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Journal Transaction"), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Binds the account combo to the cached G/L account index. Returns False and logs if the cache
    ''' fails. It runs while lf is 0, so the binding cannot add a row.
    ''' </summary>
    Private Function loadIndex() As Boolean
        Try
            Me.Cursor = Cursors.Wait
            cmbAccounts.ItemsSource = AttributeCache.GLAccountIndex().DefaultView
            Me.Cursor = Cursors.Arrow
            Return True
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Account Index"), ex, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the draft columns. Debit and Credit are strings so that an empty cell stands for no
    ''' amount; getBalances and validateEntries parse them as needed.
    ''' </summary>
    Private Sub tableSchema()
        dtPreview.Columns.Clear()
        dtPreview.Columns.Add("AccountNo", GetType(Integer))
        dtPreview.Columns.Add("Name", GetType(String))
        dtPreview.Columns.Add("Ledger", GetType(String))
        dtPreview.Columns.Add("Debit", GetType(String))
        dtPreview.Columns.Add("Credit", GetType(String))
        dtPreview.Columns.Add("Description", GetType(String))
        lv1.ItemsSource = dtPreview.DefaultView
    End Sub

    ''' <summary>
    ''' SelectedValue is taken as the journal number. This always loads G/L lines only, whatever
    ''' chkMultiLedger shows, and is ignored while lf is 0, so filling the list loads nothing.
    ''' </summary>
    Private Sub cmbDays_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        m_JournalNo = cmbDays.SelectedValue()
        getGeneralJournalLedgerTransactionDB(False, False, m_JournalNo)
        getBalances()
        setTextPositionsPreview()
        txtCaptionText.Text = "Historical Transaction"
    End Sub

    Private Sub btnPreviousDay_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Moves the selection one item within the list bounds; cmbDays_SelectionChanged then does
        ' the load.
        If cmbDays.SelectedIndex < (cmbDays.Items.Count - 1) Then
            cmbDays.SelectedIndex += 1
        End If
    End Sub

    Private Sub btnNextDay_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If cmbDays.SelectedIndex > 0 Then
            cmbDays.SelectedIndex -= 1
        End If
    End Sub

    ''' <summary>
    ''' The dialog opens with the range held in the field gl and, when confirmed, reloads cmbDays
    ''' for the chosen range.
    ''' </summary>
    Private Sub btnSelectNewDate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim dateSelect As New CmpFromToDialog
        dateSelect.Top = (SystemParameters.PrimaryScreenHeight - dateSelect.Height) / 2
        dateSelect.Left = (SystemParameters.PrimaryScreenWidth - dateSelect.Width) / 2
        dateSelect.DateFrom.SelectedDate = gl.fromDate
        dateSelect.DateTo.SelectedDate = gl.tillDate
        dateSelect.ShowDialog()
        If dateSelect.DialogResult = True Then
            loadPreviousTrnIndex(dateSelect.DateFrom.SelectedDate, dateSelect.DateTo.SelectedDate)
        End If
    End Sub

    ''' <summary>
    ''' Lists the general journals in cmbDays for the date dialog's range.
    ''' </summary>
    Private Sub loadPreviousTrnIndex(ByVal fromDate As Date, ByVal tillDate As Date)
        Try
            FunctionsGL.loadJournalIndex(cmbDays, gl, fromDate, tillDate, DocumentEnums.glJournalCategories.GeneralJournal)
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title, "Journal Index"), ex, False)
        End Try
    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        stdprint()
    End Sub

    ''' <summary>
    ''' Prints a copy, so hiding the Narrative column does not change dtPreview. The header lines
    ''' take the journal number, the totals text, the type and the caption shown on the page.
    ''' </summary>
    Private Sub stdprint()
        Dim prnt As New PrintGrids
        prnt.SourceTable = dtPreview.Copy
        If prnt.SourceTable.Columns.Contains("Narrative") Then prnt.SourceTable.Columns("Narrative").ColumnMapping = MappingType.Hidden
        prnt.PrintDatatable(Title, "Transaction No: " & m_JournalNo.ToString, "Debits: " & txtSumDebits.Text & "   Credits: " & txtSumCredits.Text & "  " & txtTransactionType.Text, "Status: " & txtCaptionText.Text, False, False, 3, 2)
    End Sub

    Private Sub btnCopyToClipBoard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The second argument True keeps the text on the clipboard after the application exits.
        Clipboard.SetDataObject(Strings2.TableToString(dtPreview, True), True)
    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        stdexcel()
    End Sub

    Private Sub stdexcel()
        Dim prnt As New ExcelPrintData
        Dim dt As New DataTable
        dt = dtPreview.Copy
        prnt.CopyToExcel(dt, "")
    End Sub

    ''' <summary>
    ''' The clicked TextBlock holds an account number as its text and a ledger code in Tag. Its row
    ''' is selected, the link is darkened, and KeepAlive is set so returning here keeps the draft.
    ''' Tag "GL" opens the G/L journal page; any other tag is passed as the ledger to
    ''' AccountTransactionsPage.
    ''' </summary>
    Private Sub MouseUp_HyperLinkUpdateAccountID(sender As Object, e As MouseButtonEventArgs)
        Dim AccountID As Integer
        Dim txt As TextBlock = e.Source
        ' An implicit conversion; text that is not a whole number throws here.
        AccountID = txt.Text
        'IT IS NOT POSSIBLE TO SELECT AN ITEM INSIDE A LISTVIEW BY FOCUSING ON IT.
        'THIS IS THE ONLY WAY THAT THIS LISTVIEW ALLOWED ME TO SELECT ITEM ON THE ROW
        Dim item As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, txt), ListViewItem)
        If item IsNot Nothing Then
            item.IsSelected = True
        End If
        KeepAlive = True
        txt.Foreground = Brushes.DarkRed
        KeepAlive = True
        If txt.Tag = "GL" Then
            Dim nextpage = New AccountGlJournalPage(Convert.ToInt32(txt.Text))
            Dim MainPage As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
            MainPage.Navigate(nextpage)
        Else
            Dim nextpage = New AccountTransactionsPage(CStr(txt.Tag), Convert.ToInt32(txt.Text))
            Dim MainPage As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
            MainPage.Navigate(nextpage)
        End If
    End Sub

    ''' <summary>
    ''' Shows a border on the hovered TextBox so editable cells stand out;
    ''' MouseLeave_UpdateModeLeave removes it.
    ''' </summary>
    Private Sub MouseEnter_UpdateMode(ByVal sender As Object, e As MouseEventArgs)
        Dim txt As TextBox = e.Source
        txt.BorderBrush = Brushes.LightBlue
        txt.BorderThickness = New System.Windows.Thickness(1)
        txt.MinHeight = 22
    End Sub

    Private Sub MouseLeave_UpdateModeLeave(ByVal sender As Object, e As MouseEventArgs)
        Dim txt As TextBox = e.Source
        txt.BorderBrush = Brushes.Transparent
        txt.BorderThickness = New System.Windows.Thickness(0)
        txt.MinHeight = 0
    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim txt As TextBlock = e.Source
        txt.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim txt As TextBlock = e.Source
        txt.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Adds an account as a new empty row at the top and selects it, so the newest line is the one
    ''' being edited. AccountID 0 adds nothing. The ledger argument is GL, SL or PL and decides how
    ''' btnSaveTrans posts the row.
    ''' </summary>
    Private Sub loadTable(ByVal AccountID As Integer, ByVal AccountName As String, ByVal ledger As String)
        If AccountID <> 0 Then
            Dim dr As DataRow = dtPreview.NewRow
            dr.Item("AccountNo") = AccountID
            dr.Item("Name") = AccountName
            dr.Item("Description") = ""
            dr.Item("Debit") = ""
            dr.Item("Credit") = ""
            dr.Item("Ledger") = ledger
            dtPreview.Rows.InsertAt(dr, 0)
            lv1.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' SelectedIndex is -1 with no selection, which shows as "Row 0". The caption is also reset to
    ''' the preview status, so callers that want another caption must set it afterwards.
    ''' </summary>
    Private Sub setTextPositionsPreview()
        Dim row As Integer = lv1.SelectedIndex
        lblPreviewRow.Text = "Row " & (row + 1).ToString & " of " & lv1.Items.Count.ToString
        txtCaptionText.Text = Strings1.StatusPreview()
    End Sub

    Private Sub btnPreviousPreview_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If lv1.Items.Count > 0 Then
            If (lv1.SelectedIndex >= 1) Then
                lv1.SelectedIndex -= 1
            End If
        End If
    End Sub

    Private Sub btnNextPreview_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If lv1.Items.Count > 0 Then
            If (lv1.SelectedIndex < (lv1.Items.Count - 1)) Then
                lv1.SelectedIndex += 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Commits edits each time the selection moves, so rows do not stay in the Added or Modified
    ''' state.
    ''' </summary>
    Private Sub lv1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        dtPreview.AcceptChanges()
        setTextPositionsPreview()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Selects the row whose delete button was clicked, then deletes the table row at the same
    ''' index; this relies on lv1's order matching the table's, as it does for the unsorted
    ''' DefaultView. AcceptChanges removes the row outright so later loops that index Rows never
    ''' meet a deleted row.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs)
        Dim btn As Button = e.Source
        Dim item As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, btn), ListViewItem)
        If item IsNot Nothing Then
            item.IsSelected = True
        End If
        dtPreview.Rows(lv1.SelectedIndex).Delete()
        dtPreview.AcceptChanges()
        getBalances()
        setTextPositionsPreview()
        btnSaveTrans.IsEnabled = True
        txtJournalNo.Text = Strings1.StatusPreview()
    End Sub

    ''' <summary>
    ''' Starts a blank draft with journal number 0 and an empty table. The journal list for the last
    ''' 28 days is loaded with lf at 0, so filling cmbDays loads nothing.
    ''' </summary>
    Private Sub refresh()
        m_JournalNo = 0
        dtPreview.Clear()
        lf = 0
        loadPreviousTrnIndex(Now.AddDays(-28), Now)
        lf = 1
        getBalances()
        setTextPositionsPreview()
        btnSaveTrans.IsEnabled = True
        txtJournalNo.Text = Strings1.StatusPreview()
    End Sub

    ''' <summary>
    ''' Totals the rows. A row with a valid Debit counts as a debit and its Credit is cleared;
    ''' otherwise a valid Credit counts and its Debit is cleared; a row with neither is skipped.
    ''' Debits accumulate in cbalance and credits in dbalance. The runs are placed so that
    ''' txtSumDebits shows "-" with the debit total and txtSumCredits shows "+" with the credit
    ''' total.
    ''' </summary>
    Private Sub getBalances()
        Dim r As Integer, dec As Boolean
        Dim dbalance As Decimal = 0, cbalance As Decimal = 0, dr As Decimal
        For r = 0 To dtPreview.Rows.Count - 1
            dr = 0
            If verifyDecimal.valid(dtPreview.Rows(r).Item("Debit").ToString.Trim, dr) Then
                cbalance += dr
                dtPreview.Rows(r).Item("Credit") = ""
            ElseIf verifyDecimal.valid(dtPreview.Rows(r).Item("Credit").ToString.Trim, dr) Then
                dbalance += dr
                dtPreview.Rows(r).Item("Debit") = ""
            End If
        Next

        txtSumDebits.Inlines.Clear()
        txtSumCredits.Inlines.Clear()

        Dim MinusRun As New Run("-  ")
        MinusRun.FontStyle = FontStyles.Italic
        Dim PlusRun As New Run("+  ")
        PlusRun.FontStyle = FontStyles.Italic

        Dim creditRun As New Run(My.Settings.CurrencySymbol & cbalance.ToString(strRoundDec))
        Dim debitRun As New Run(My.Settings.CurrencySymbol & dbalance.ToString(strRoundDec))

        dec = True

        ' Balanced means the totals match after rounding to decimalsInv places. With 2 places,
        ' 100.004 and 100.001 both round to 100.00 and count as balanced. Unbalanced totals are
        ' shown dark red, bold and stretched.
        If Decimal.Round(dbalance, decimalsInv) - Decimal.Round(cbalance, decimalsInv) = 0 Then
            creditRun.Foreground = Brushes.Red
            debitRun.Foreground = Brushes.DarkBlue
            txtSumCredits.LayoutTransform = Nothing
            txtSumDebits.LayoutTransform = Nothing
        Else
            creditRun.Foreground = Brushes.DarkRed
            creditRun.FontWeight = FontWeights.DemiBold
            debitRun.Foreground = Brushes.DarkRed
            debitRun.FontWeight = FontWeights.DemiBold
            txtSumDebits.LayoutTransform = Me.Resources("FontStretchExpanded")
            txtSumCredits.LayoutTransform = Me.Resources("FontStretchExpanded")
        End If

        txtSumDebits.Inlines.Add(MinusRun)
        txtSumDebits.Inlines.Add(creditRun)
        txtSumCredits.Inlines.Add(PlusRun)
        txtSumCredits.Inlines.Add(debitRun)

    End Sub

    ''' <summary>
    ''' Reverses the journal: each debit becomes a credit of the same amount and each credit a
    ''' debit, so Debit 100 becomes Credit 100. Descriptions are cleared and the journal number
    ''' reset to 0. The result is a new unsaved draft that needs a reference again before
    ''' validateEntries passes it.
    ''' </summary>
    Private Sub btn_Swap(sender As Object, e As RoutedEventArgs)
        Dim r As Integer
        Dim dr As Decimal
        For r = 0 To dtPreview.Rows.Count - 1
            dtPreview.Rows(r).Item("Description") = ""
            dr = 0
            If verifyDecimal.valid(dtPreview.Rows(r).Item("Debit").ToString.Trim, dr) Then
                dtPreview.Rows(r).Item("Credit") = dr
                dtPreview.Rows(r).Item("Debit") = ""
            ElseIf verifyDecimal.valid(dtPreview.Rows(r).Item("Credit").ToString.Trim, dr) Then
                dtPreview.Rows(r).Item("Debit") = dr
                dtPreview.Rows(r).Item("Credit") = ""
            End If
        Next
        getBalances()
        m_JournalNo = 0
        txtCaptionText.Text = Strings1.StatusPreview()
        txtJournalNo.Text = txtCaptionText.Text
        txtTransactionType.Text = "Type: JRNL  Date: " & Now.ToString
        btnSaveTrans.IsEnabled = True
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' On Enter in a debit cell, the row's credit is cleared so the line holds one side only, and
    ''' totals are recomputed. The row is selected first because the TextBox sits inside its
    ''' ListViewItem.
    ''' </summary>
    Private Sub drEntryValidate_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Return Then
            Dim txt As TextBox = e.Source
            Dim item As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, txt), ListViewItem)
            If item IsNot Nothing Then
                item.IsSelected = True
            End If
            If lv1.SelectedIndex >= 0 Then
                dtPreview.Rows(lv1.SelectedIndex).Item("Credit") = ""
                getBalances()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirrors drEntryValidate_KeyDown for the credit cell: on Enter, the row's debit is cleared.
    ''' </summary>
    Private Sub crEntryValidateKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Return Then
            Dim txt As TextBox = e.Source
            Dim item As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, txt), ListViewItem)
            If item IsNot Nothing Then
                item.IsSelected = True
            End If
            If lv1.SelectedIndex >= 0 Then
                dtPreview.Rows(lv1.SelectedIndex).Item("Debit") = ""
                getBalances()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Selecting an account adds it as a GL row. Changes made while lf is 0, or with nothing
    ''' selected, add nothing.
    ''' </summary>
    Private Sub cmbAccounts_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim rowposition As Integer = cmbAccounts.SelectedIndex
        If rowposition < 0 Then Exit Sub
        If lf = 0 Then
            e.Handled = True
            Exit Sub
        End If
        Dim dv As DataRowView
        dv = cmbAccounts.SelectedItem
        Call loadTable(dv.Item("AccountNo"), dv.Item("Name"), "GL")
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Lets the selected account be added again, which reselecting it in the combo would not do
    ''' because no selection change occurs.
    ''' </summary>
    Private Sub btnGoIndex_Click(sender As Object, e As RoutedEventArgs)
        Dim rowposition As Integer = cmbAccounts.SelectedIndex
        If rowposition < 0 Then Exit Sub
        Dim dv As DataRowView
        dv = cmbAccounts.SelectedItem
        Call loadTable(dv.Item("AccountNo"), dv.Item("Name"), "GL")
        e.Handled = True
    End Sub

    ''' <summary>
    ''' A confirmed search adds the returned account as a GL row.
    ''' </summary>
    Private Sub btnAccount_Search(sender As Object, e As RoutedEventArgs)
        Dim srch As New AccountSelectDialog(0, False)
        srch.Top = (SystemParameters.PrimaryScreenHeight - srch.Height) / 2
        srch.Left = (SystemParameters.PrimaryScreenWidth - srch.Width) / 2
        Dim dr As Nullable(Of Boolean) = srch.ShowDialog()
        If dr = True Then Call loadTable(srch.rtnAccountID, srch.rtnAccountName, "GL")
    End Sub

    Private Sub cmbLedger_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Opens the customer account picker; the chosen account is added with ledger SL.
    ''' </summary>
    Private Sub runNavigateSalesIndexPageMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim s1 As New AccountIndexDialog(0, -1)
        s1.isCustomer = True
        s1.Top = (SystemParameters.PrimaryScreenHeight - s1.Height) / 2
        s1.Left = (SystemParameters.PrimaryScreenWidth - s1.Width) / 2
        Dim dr As Nullable(Of Boolean) = s1.ShowDialog()
        If dr = True Then Call loadTable(s1.retnAccountID, s1.retnAccountName, "SL")
    End Sub

    ''' <summary>
    ''' Opens the supplier account picker; the chosen account is added with ledger PL.
    ''' </summary>
    Private Sub runNavigatePurchasingIndexPageMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim s1 As New AccountIndexDialog(0, -1)
        s1.isCustomer = False
        s1.Top = (SystemParameters.PrimaryScreenHeight - s1.Height) / 2
        s1.Left = (SystemParameters.PrimaryScreenWidth - s1.Width) / 2
        Dim dr As Nullable(Of Boolean) = s1.ShowDialog()
        If dr = True Then Call loadTable(s1.retnAccountID, s1.retnAccountName, "PL")
    End Sub

    ''' <summary>
    ''' Every row must hold a parseable Debit or Credit. Debit wins when both parse, and the other
    ''' column is cleared. A row with neither gets a RowError, and any error stops the check. With
    ''' more than one row, at least one Description must be non-empty. Returns False on any failure,
    ''' including an exception, which is logged.
    ''' </summary>
    Private Function validateEntries() As Boolean
        Dim ErrorMessage As Integer, mrow As Integer = 0

        Try

            For Each dr As DataRow In dtPreview.Rows
                dr.ClearErrors()
                Dim decDebit As Decimal = 0
                If verifyDecimal.valid(dr.Item("Debit").ToString.Trim, decDebit) Then
                    dr.Item("Credit") = ""
                ElseIf verifyDecimal.valid(dr.Item("Credit").ToString.Trim, decDebit) Then
                    dr.Item("Debit") = ""
                Else
                    ErrorMessage += 1
                    dr.RowError = "No valid entry made"
                End If
            Next
            If dtPreview.HasErrors Then
                MessageBox.Show("Errors must be cleared before preview can be saved.", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Return False
            End If
            getBalances()

            Dim entryFound As Boolean = False
            For r As Integer = 0 To dtPreview.Rows.Count - 1
                If dtPreview.Rows(r).Item("Description") <> "" Then
                    entryFound = True
                    mrow += 1
                    Exit For
                End If
            Next
            ' A single row passes without a description.
            If entryFound = False And dtPreview.Rows.Count > 1 Then
                MessageBox.Show("At least one reference must be entered!", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Return False
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToValidate(Title), ex, False)
            Return False
        End Try
        txtCaptionText.Text = "Validation Completed - Value Errors: " & ErrorMessage.ToString
        Return True
    End Function

    ''' <summary>
    ''' Checks the rows and then whether debits equal credits, without posting anything.
    ''' </summary>
    Private Sub btnValidateAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not validateEntries() Then Exit Sub
        If Not verifyBalance(True) Then Exit Sub
    End Sub

    ''' <summary>
    ''' Runs the posting path in order: permission, a non-empty table, user confirmation,
    ''' validation, balance, then the control accounts. Rows are then added one by one to a
    ''' glTransactions batch. postToGeneralLedger runs only after every row has been added, so any
    ''' Exit Sub inside the loop leaves it uncalled.
    ''' </summary>
    Private Sub btnSaveTrans_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not UserPermissions.BankAndGLUpdates() Then Exit Sub
        If dtPreview.Rows.Count = 0 Then Exit Sub
        Dim SaveTrans As String = MsgBox("Post Journal Details.", vbOKCancel, Me.Title)
        If SaveTrans = MsgBoxResult.Ok Then
            If Not validateEntries() Then Exit Sub
            If Not verifyBalance(False) Then Exit Sub

            Dim glo As New glDefault
            ' glDefault exposes the control account through AccountID after each verify call, so
            ' each read must directly follow its own verify.
            If Not glo.verifyDebtors() Then Exit Sub
            debitorsID = glo.AccountID
            If Not glo.verifyCreditors() Then Exit Sub
            creditorsID = glo.AccountID

            ' A control account entered directly as a GL line is refused, since PL and SL lines
            ' already post to it.
            If ControlAccountSelected(creditorsID) Then
                MessageBox.Show("Use one or more Purchase ledger accounts. A creditors control account cannot be included in this transaction", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
            If ControlAccountSelected(debitorsID) Then
                MessageBox.Show("Use one or more Sales ledger accounts. A debtors control account cannot be included in this transaction", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If

            Dim m_account_number As Integer, glResult As Integer, j As Integer
            Dim gl As New glTransactions
            Dim glApply As String = ""
            Dim dbalance As Decimal, cbalance As Decimal, dr As Decimal

            glApply = ""
            dbalance = 0
            cbalance = 0
            For j = 0 To dtPreview.Rows.Count - 1
                dr = 0
                ' Debit is tried first, as in validateEntries, so glApply names the side that
                ' holds the amount.
                If verifyDecimal.valid(dtPreview.Rows(j).Item("Debit"), dr) Then
                    glApply = "Debit"
                ElseIf verifyDecimal.valid(dtPreview.Rows(j).Item("Credit"), dr) Then
                    glApply = "Credit"
                Else
                    MessageBox.Show("Data line incomplete. Check entries", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If
                m_account_number = dtPreview.Rows(j).Item("AccountNo")
                ' For a PL row, the supplier's balance row supplies ConversionRate.
                ' addLedgerPostExt gets the amount times that rate along with the unconverted
                ' amount, and the creditors control account gets a GL posting of the unconverted
                ' amount with the supplier number passed alongside. For example, a credit of 100
                ' at rate 1.25 passes 125 and 100 to addLedgerPostExt and 100 to addLedgerPostGL.
                If dtPreview.Rows(j).Item("Ledger") = "PL" Then
                    Dim dtCL As New DataTable
                    dtCL = Functions1.AccountBalance(ReportEnums.Source.Supplier, m_account_number, "").Copy
                    If dtCL.Rows.Count = 0 Then
                        MessageBox.Show("Invalid account " & m_account_number.ToString & ". Check entries", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If
                    If gl.addLedgerPostExt( _
                                           m_account_number, _
                                           CDec(dr * dtCL.Rows(0).Item("ConversionRate")), _
                                           dr, _
                                           dtPreview.Rows(j).Item("Description"), _
                                           glApply, _
                                           DocumentEnums.glTrnTypes.Journal, _
                                           2, _
                                           (dr * dtCL.Rows(0).Item("ConversionRate")), _
                                           dtCL.Rows(0).Item("ConversionRate") _
                                           ) = False Then
                        Exit Sub
                    End If
                    If gl.addLedgerPostGL( _
                                          creditorsID, _
                                          dr, _
                                          glApply, _
                                          dtPreview.Rows(j).Item("Description"), _
                                          2, _
                                          m_account_number, _
                                          True, _
                                          DocumentEnums.glTrnTypes.Journal) = False Then
                        Exit Sub
                    End If
                ElseIf dtPreview.Rows(j).Item("Ledger") = "GL" Then
                    ' A GL row is checked against the G/L balance lookup, then posted straight to
                    ' that account with code 1 and no linked account.
                    Dim dtNL As New DataTable
                    dtNL = Functions1.AccountBalanceGL(m_account_number).Copy
                    If dtNL.Rows.Count = 0 Then
                        MessageBox.Show("Invalid account " & m_account_number.ToString & ". Check entries", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If
                    If gl.addLedgerPostGL( _
                                          m_account_number, _
                                          dr, _
                                          glApply, _
                                          dtPreview.Rows(j).Item("Description"), _
                                          1, _
                                          0, _
                                          True, _
                                          DocumentEnums.glTrnTypes.Journal) = False Then
                        Exit Sub
                    End If
                ElseIf dtPreview.Rows(j).Item("Ledger") = "SL" Then
                    ' An SL row mirrors PL, using the customer balance, code 3 and the debtors
                    ' control account. A Ledger value other than PL, GL or SL adds no posting.
                    Dim dtCL As New DataTable
                    dtCL = Functions1.AccountBalance(ReportEnums.Source.Customer, m_account_number, "").Copy
                    If dtCL.Rows.Count = 0 Then
                        MessageBox.Show("Invalid account " & m_account_number.ToString & ". Check entries", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If
                    If gl.addLedgerPostExt( _
                                           m_account_number, _
                                           CDec(dr * dtCL.Rows(0).Item("ConversionRate")), _
                                           dr, _
                                           dtPreview.Rows(j).Item("Description"), _
                                           glApply, _
                                           DocumentEnums.glTrnTypes.Journal, _
                                           3, _
                                           (dr * dtCL.Rows(0).Item("ConversionRate")), _
                                           dtCL.Rows(0).Item("ConversionRate") _
                                           ) = False Then
                        Exit Sub
                    End If
                    If gl.addLedgerPostGL( _
                        debitorsID, _
                        dr, _
                        glApply, _
                        dtPreview.Rows(j).Item("Description"), _
                        3, _
                        m_account_number, _
                        True, _
                        DocumentEnums.glTrnTypes.Journal) = False Then
                        Exit Sub
                    End If
                End If
            Next
            dtPreview.AcceptChanges()
            Me.Cursor = Cursors.Wait
            ' A result of 1 means user validation failed, and any other value of 0 or above means
            ' the server refused the journal. A negative value is the new journal number negated,
            ' so -1234 becomes journal 1234, and save is then disabled.
            glResult = gl.postToGeneralLedger(DatePickerTransaction.SelectedDate, DocumentEnums.glJournalCategories.GeneralJournal)
            Me.Cursor = Cursors.Arrow
            If (glResult = 1) Then
                txtCaptionText.Text = Strings1.UserValidateFailed
            ElseIf (glResult >= 0) Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
            Else
                m_JournalNo = Math.Abs(glResult)
                txtJournalNo.Text = m_JournalNo.ToString
                txtTransactionType.Text = "Type: JRNL  Date: " & DatePickerTransaction.SelectedDate.Value.ToShortDateString
                txtCaptionText.Text = Strings1.TransactionSaved()
                btnSaveTrans.IsEnabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' True when AccountID appears on a GL row; the same number on a PL or SL row does not count.
    ''' </summary>
    Private Function ControlAccountSelected(ByVal AccountID As Object) As Boolean
        Dim rw As Integer
        For rw = 0 To dtPreview.Rows.Count - 1
            If dtPreview.Rows(rw).Item("AccountNo") = AccountID And dtPreview.Rows(rw).Item("Ledger") = "GL" Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Recomputes both totals, clearing the empty side of each row as getBalances does. Returns
    ''' False silently when both totals are 0, and with a warning when they differ; debits of 100
    ''' and 50 against one credit of 150 pass. Unlike getBalances, the totals are compared
    ''' unrounded.
    ''' </summary>
    Private Function verifyBalance(validate As Boolean) As Boolean
        Dim r As Integer
        Dim dr, dbalance, cbalance As Decimal
        cbalance = 0
        dbalance = 0
        For r = 0 To dtPreview.Rows.Count - 1
            dr = 0
            If verifyDecimal.valid(dtPreview.Rows(r).Item("Debit").ToString.Trim, dr) Then
                dbalance += dr
                dtPreview.Rows(r).Item("Credit") = ""
            ElseIf verifyDecimal.valid(dtPreview.Rows(r).Item("Credit").ToString.Trim, dr) Then
                cbalance += dr
                dtPreview.Rows(r).Item("Debit") = ""
            End If
        Next
        If dbalance = 0 And cbalance = 0 Then Return False
        If dbalance <> cbalance Then
            If Not validate Then
                Dim msg1 As String = MessageBox.Show("Credit Amounts not equal to Debit Amounts.", Title, MessageBoxButton.OK, MessageBoxImage.Warning)
                Return False
            Else
                MessageBox.Show("Credit Amounts not equal to Debit Amounts.", Title, MessageBoxButton.OK, MessageBoxImage.Warning)
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Asks for a template name, then saves the draft rows through SaveTemplate; it requires the
    ''' same permission as posting.
    ''' </summary>
    Private Sub btnSaveTemplate_Click(sender As Object, e As RoutedEventArgs)
        If Not UserPermissions.BankAndGLUpdates() Then Exit Sub
        If dtPreview.Rows.Count = 0 Then Exit Sub
        Dim entryDiag As New cmp_return_string_dlg
        entryDiag.Title = "New Template"
        entryDiag.lable1.Text = "Template Name"
        entryDiag.Top = (SystemParameters.PrimaryScreenHeight - entryDiag.Height) / 2
        entryDiag.Left = (SystemParameters.PrimaryScreenWidth - entryDiag.Width) / 2
        Dim dr As Nullable(Of Boolean) = entryDiag.ShowDialog()
        If dr = True Then SaveTemplate(entryDiag.textBox1.Text)
    End Sub

    ''' <summary>
    ''' Stores each row with a signed Value: credits positive, debits negated, so Debit 250 becomes
    ''' -250. Credit is tested first, and rows where neither amount is numeric are left out. A
    ''' result of 0 from the service means the template was not saved.
    ''' </summary>
    Private Sub SaveTemplate(templatename As String)
        If dtPreview.Rows.Count = 0 Then Exit Sub
        Try
            If Not validateEntries() Then Exit Sub
            If templatename = "" Then
                MessageBox.Show("Template name not specified", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
            ' Prefixes the name with the first row's account name, so a template named "Rent"
            ' whose first row is named "Bank" is stored as "Bank : Rent".
            templatename = dtPreview.Rows(0).Item("Name") + " : " + templatename
            Dim dtCopy As New DataTable
            ' Clone copies the columns without rows, then the Value column is added; Debit and
            ' Credit stay empty in the copy.
            dtCopy = dtPreview.Clone()
            dtCopy.Columns.Add("Value", GetType(Decimal))
            For Each dr As DataRow In dtPreview.Rows
                If IsNumeric(dr.Item("Credit")) Then
                    Dim drnew As DataRow = dtCopy.NewRow
                    drnew.Item("AccountNo") = dr.Item("AccountNo")
                    drnew.Item("Description") = dr.Item("Description")
                    drnew.Item("Value") = Convert.ToDecimal(dr.Item("Credit"))
                    drnew.Item("Ledger") = dr.Item("Ledger")
                    dtCopy.Rows.Add(drnew)
                ElseIf IsNumeric(dr.Item("Debit")) Then
                    Dim drnew As DataRow = dtCopy.NewRow
                    drnew.Item("AccountNo") = dr.Item("AccountNo")
                    drnew.Item("Description") = dr.Item("Description")
                    drnew.Item("Value") = Convert.ToDecimal(dr.Item("Debit")) * -1
                    drnew.Item("Ledger") = dr.Item("Ledger")
                    dtCopy.Rows.Add(drnew)
                End If
            Next
            Dim templateID As Integer
            templateID = Functions1.TemplateNo(1)
            dtCopy.AcceptChanges()
            Dim data2 As New serviceDataContracts.TemplateData
            data2.dt = dtCopy.Copy
            data2.dt.TableName = "nodata"
            Dim result As Integer, factory = globals1.ChannelFactoryC.CreateChannel
            Try
                result = factory.TransactionsTemplateInsert(1, data2, templatename, templateID, My.Settings.UserID, globals1.m_UserS)
                CType(factory, ICommunicationObject).Close()
            Catch
                CType(factory, ICommunicationObject).Abort()
                Throw
            End Try
            If result = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
            Else
                txtCaptionText.Text = Strings1.RecordSaved(templatename)
            End If
        Catch ex As Exception
            Dim msg As String = Title & " Unable to save template."
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub

    Private Sub btnRefreshTemplate_Click(sender As Object, e As RoutedEventArgs)
        Dim sltTemplate As New GlTemplateDialog(1)
        sltTemplate.Top = (SystemParameters.PrimaryScreenHeight - sltTemplate.Height) / 2
        sltTemplate.Left = (SystemParameters.PrimaryScreenWidth - sltTemplate.Width) / 2
        Dim dr As Nullable(Of Boolean) = sltTemplate.ShowDialog()
        If dr = True Then loadTemplate(sltTemplate.templateName, sltTemplate.TemplateID)
    End Sub

    ''' <summary>
    ''' Replaces dtPreview with the table returned for templateID, so its columns come from the
    ''' service. The journal number resets to 0 so the rows post as a new journal. KeepAlive is
    ''' cleared, so navigating back re-runs Page_Loaded.
    ''' </summary>
    Private Sub loadTemplate(template As String, templateID As Integer)
        Try
            KeepAlive = False
            Dim factory = globals1.ChannelFactoryC.CreateChannel()
            Try
                dtPreview = factory.TransactionsTemplateLoad(1, templateID, My.Settings.UserID, globals1.m_UserS)
                dtPreview.TableName = "records"
                CType(factory, ICommunicationObject).Close()
            Catch
                CType(factory, ICommunicationObject).Abort()
                Throw
            End Try
            dtPreview.AcceptChanges()
            lv1.ItemsSource = dtPreview.DefaultView
            setTextPositionsPreview()
            txtCaptionText.Text = "Template " & template & " Loaded"
            m_JournalNo = 0
            txtJournalNo.Text = m_JournalNo.ToString
            getBalances()
            txtTransactionType.Text = "Type: Template"
            btnSaveTrans.IsEnabled = True
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Template"), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the decimals choice to the registry, creating the Beltevex and page subkeys on first
    ''' use, then writes the draft. Registry errors are swallowed so that saveData still runs.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not regKey Is Nothing Then
                regKey.SetValue("decimals", chkDecimals.IsChecked.ToString)
                regKey.Close()
            Else
                ' First save: creates the Beltevex key and the page subkey under Software before
                ' writing the value.
                Dim creg As Microsoft.Win32.RegistryKey
                creg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                Dim sreg = creg.CreateSubKey("Beltevex")
                Dim md = sreg.CreateSubKey(Me.Name)
                md.SetValue("decimals", chkDecimals.IsChecked.ToString)
                md.Close()
                sreg.Close()
                creg.Close()
            End If
        Catch ex As Exception

        End Try
        saveData()
        saveIndex()
    End Sub

    ''' <summary>
    ''' WriteSchema stores the column definitions with the rows for readData on the next load. The
    ''' file is overwritten on every unload, so a posted journal or template shown at that moment
    ''' becomes the next draft.
    ''' </summary>
    Private Sub saveData()
        dtPreview.WriteXml(filepaths.LocalUserProgramData() & "\" & Me.Name & ".xml", XmlWriteMode.WriteSchema)
    End Sub

    Private Sub saveIndex()

    End Sub

End Class
