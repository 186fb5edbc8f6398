' Runs a WPF page for entering returns against an account. Ledger "PL" makes it a supplier debit
' note and "SL" a customer credit note. The user picks an account from the search history, the
' search dialog or typed text. The page then loads that account's shipped or received lines for a
' day or month into m_dtLines and moves chosen lines into dtPreview. There each line gets a
' warehouse location and is validated, and a copy goes to ReturnNoteConfirmDialog, which reports
' whether it saved. The lf flag keeps event handlers idle while code changes bound controls.
' Option Compare Text makes each string "=" here case-insensitive, so ledger codes, tab names and
' warehouse text match in any case.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports System.ServiceModel
Imports pelrirex.Strings1
Imports pelrirex.StringsE
Imports valrevio.UpdateFunctions
Imports pelrirex
Imports gartara
Imports mireto
Imports valrevio.Strings2
Imports valrevio.settings
Imports valrevio.globals1
Imports valrevio.ErrorLog
Imports valrevio.Functions1

Partial Public Class AccountReturnPage

    ''' <summary>
    ''' Event gate: while 0, the combo, date picker and loadpage handlers ignore changes. Code sets
    ''' it to 0 around its own updates to bound controls and back to 1 afterwards.
    ''' </summary>
    Dim lf As Integer = 0
    ''' <summary>
    ''' Header for the current account from AccountBalance. Exactly one row means the account was
    ''' found, and btnPrintAll_Click reads currency, rate, tax code and name from row 0.
    ''' </summary>
    Dim m_dtHdr As DataTable = New DataTable
    ''' <summary>
    ''' Lines chosen for the note, with the schema from tableSchema. Rows arrive only through
    ''' loadOrderLine and are emptied by clearPreview whenever another account is loaded.
    ''' </summary>
    Dim dtPreview As DataTable = New DataTable("nodata")
    ''' <summary>
    ''' Shipped or received lines for the selected period. Each load from loadMonthlySales or
    ''' loadMonthlyReceiving replaces the whole table, and loadOrderLine deletes rows from it as
    ''' they move to the preview.
    ''' </summary>
    Dim m_dtLines As DataTable = New DataTable
    ''' <summary>
    ''' Heading text for the printed note. clearPreview sets it to the StatusPreview text, and it
    ''' holds the saved note number only after a confirmed save with printing on.
    ''' </summary>
    Dim returnNoteNo As String = ""
    ''' <summary>
    ''' Ledger code set once by the constructor. "PL" and "SL" choose titles, services, navigation
    ''' targets and validation rules; any other value leaves those branches unset.
    ''' </summary>
    Dim m_Ledger As String = String.Empty
    Dim m_CurrencySymbol As String
    Dim m_AccountID As Integer

    ''' <summary>
    ''' Most-recently-used accounts, newest at row 0, bound to cmbSearchIndex. It is read from and
    ''' saved to a per-user XML file named after the page and ledger.
    ''' </summary>
    Dim dtSearchHistory As DataTable = New DataTable("search")
    ''' <summary>
    ''' Period bounds passed to settings.DateInterval during loadlines and shown through
    ''' DateCaption. clearPreview resets both to the current time.
    ''' </summary>
    Dim fromDate As DateTime = Now
    Dim tillDate As DateTime = Now
    ''' <summary>
    ''' Copy of the warehouse index. Its row order matches the cmbWarehouses items, so the combo's
    ''' SelectedIndex is also a row index here.
    ''' </summary>
    Dim dtWareHouse As DataTable = New DataTable
    ''' <summary>
    ''' Re-entry guard for dgPreview_CellEditEnding, because committing the row from inside that
    ''' handler raises the same event again.
    ''' </summary>
    Dim isManualEditCommit As Boolean

    ''' <summary>
    ''' The ledger must be known before Page_Loaded, because titles, the registry key and the
    ''' history file name all append it.
    ''' </summary>
    Public Sub New(ByVal Ledger As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        m_Ledger = Ledger
    End Sub

#Region "FORM LOAD"

    ''' <summary>
    ''' Page_Loaded runs again each time a kept-alive page is shown after navigating back. Titles
    ''' are reapplied every time, but the rest of setup runs only when KeepAlive is not set, so the
    ''' account, lines and preview survive the round trip.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        lf = 1
        statBarSettings()
        If KeepAlive = True Then Exit Sub
        Try
            ' lf stays 0 during setup, so setting the combo index and the date below does not
            ' trigger account or line loads.
            lf = 0

            ' Order matters here. dgPreview needs the schema before binding, and the history must
            ' be loaded before getSearchIndex counts combo items. The warehouse combo must also be
            ' filled before the saved warehouse index is applied.
            tableSchema()
            setMode()
            loadOEStat99()
            getPlantIndex()

            Dim mode As Integer = 0
            ' Settings live under a current-user key named from the page Name plus the ledger, so
            ' PL and SL keep separate values. saveIndexes writes them as strings, which Convert
            ' parses back. Without stored values, printing defaults to on and month interval to
            ' off.
            Dim keyCUrrentSoftware As Microsoft.Win32.RegistryKey =
                Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name & m_Ledger, True)
            If Not keyCUrrentSoftware Is Nothing Then
                chkAlwaysPrint.IsChecked = Convert.ToBoolean(keyCUrrentSoftware.GetValue("print", 1))
                chkMonthInterval.IsChecked =
                    Convert.ToBoolean(keyCUrrentSoftware.GetValue("month", 0))
                cmbWarehouses.SelectedIndex = Convert.ToInt32(keyCUrrentSoftware.GetValue("warehouse", 0))
                txtDefaultLocation.Text = CStr(keyCUrrentSoftware.GetValue("defaultloc", "all-items"))
                keyCUrrentSoftware.Close()
            End If

            setDateFormat()
            ' With lf still 0, this date change does not load lines.
            DatePickerTransaction.SelectedDate = Now
            m_dtHdr.MinimumCapacity = 1
            ' lf must be 1 before getHdrPlus, because loadpage returns at once while lf is 0.
            lf = 1

            ' A positive account ID reloads that account. A negative one is looked up as 0; the
            ' integer 0 passed as DisplayKey becomes the text "0". Otherwise the newest history
            ' entry is reopened, or account 0 when the history is empty.
            If m_AccountID > 0 Then
                getHdrPlus(m_AccountID, m_AccountID, 0)
            ElseIf m_AccountID < 0 Then
                getHdrPlus(0, 0, 0)
            Else 'user searched from menu
                Dim stat As Integer = getSearchIndex()
                If stat = 0 Then getHdrPlus(CInt(dtSearchHistory.Rows(0).Item("AccountNo")), "", 0)
                If stat = -1 Then getHdrPlus(0, 0, 0)
            End If

        Catch ex As Exception
            WriteMsg(UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets captions by ledger, and the PL label also gets a right margin. Any other ledger keeps
    ''' the designer's captions.
    ''' </summary>
    Private Sub statBarSettings()
        Try
            If m_Ledger = "PL" Then
                Me.Title = "Supplier Debit Note Entry"
                Me.WindowTitle = "Supplier Debit Note Entry"
                lblSelectLocatoion.Text = "If Invoice Items selected, stock must be debited from Inventory"
                lblSelectLocatoion.Margin = New Thickness(0, 0, 48, 0)
            ElseIf m_Ledger = "SL" Then
                Me.Title = "Customer Credit Note Entry"
                Me.WindowTitle = "Customer Credit Note Entry"
                lblSelectLocatoion.Text = "If Invoice Items selected, stock must be Credited"
            End If
        Catch ex As Exception
            Dim msg As String = Me.Title & "  Error - unable to apply settngs  "
            WriteMsg(msg, ex, False)
        End Try
    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        Dim frm As New valrevio.ManualWindow(UserManual.AccountsIndex, Me.WindowTitle)
        frm.WindowStartupLocation = WindowStartupLocation.CenterScreen
        frm.Show()
    End Sub

    ''' <summary>
    ''' Goes back when navigation history exists; otherwise opens a new DashboardPage.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        If Me.NavigationService.CanGoBack Then
            NavigationService.GoBack()
            Exit Sub
        End If
        Dim subf As New valrevio.DashboardPage
        NavigationService.GetNavigationService(Me).Navigate(subf)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Returns Supplier for PL and Customer for SL. Any other ledger gets 0, the Integer default,
    ''' which is then passed to AccountBalance.
    ''' </summary>
    Private Function getSourceID() As Integer
        Dim retn As Integer
        If m_Ledger = "PL" Then
            retn = ReportEnums.Source.Supplier
        ElseIf m_Ledger = "SL" Then
            retn = ReportEnums.Source.Customer
        End If
        Return retn
    End Function

    ''' <summary>
    ''' Entity header text by ledger, or an empty string for any other code.
    ''' </summary>
    Private Function getEntityType() As String
        Dim retn As String = ""
        If m_Ledger = "PL" Then
            retn = EntityHeaderSupplier()
        ElseIf m_Ledger = "SL" Then
            retn = EntityHeaderCustomer()
        End If
        Return retn
    End Function

    ''' <summary>
    ''' Note wording used in print headings and the net value label: "Debit" for PL, "Credit" for
    ''' SL, and empty otherwise.
    ''' </summary>
    Private Function getNoteType() As String
        Dim retn As String = ""
        If m_Ledger = "PL" Then
            retn = "Debit"
        ElseIf m_Ledger = "SL" Then
            retn = "Credit"
        End If
        Return retn
    End Function

#End Region

#Region "DATATABLE OUTPUT , PRINT"

    ''' <summary>
    ''' Copies the table behind the selected tab as text. Any other tab copies nothing, and True
    ''' keeps the data on the clipboard after the application exits.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim tb As TabItem = CType(TabControl1.SelectedItem, TabItem)
        If tb.Name.ToString() = "TabPageOustanding" Then
            Clipboard.SetDataObject(TableToString(m_dtLines, True), True)
        ElseIf tb.Name.ToString() = "TabPagePreviewLines" Then
            Clipboard.SetDataObject(TableToString(dtPreview, True), True)
        End If
    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim tb As TabItem = CType(TabControl1.SelectedItem, TabItem)
        If tb.Name.ToString() = "TabPageOustanding" Then
            Dim toEx As New ExcelPrintData
            toEx.CopyToExcel(m_dtLines, "")
        ElseIf tb.Name.ToString() = "TabPagePreviewLines" Then
            Dim toEx As New ExcelPrintData
            toEx.CopyToExcel(dtPreview, "")
        End If
    End Sub

    ''' <summary>
    ''' Needs a found account. The outstanding tab prints a copy of m_dtLines with the account and
    ''' caption as headings, and the preview tab prints the note layout.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If m_AccountID <= 0 Then Exit Sub
        Dim tb As TabItem = CType(TabControl1.SelectedItem, TabItem)
        If tb.Name.ToString() = "TabPageOustanding" Then

            If m_dtLines.Rows.Count = 0 Then Exit Sub
            Dim prdg As New PrintGrids
            prdg.SourceTable = m_dtLines.Copy
            prdg.PrintDatatable(Title, tb.Header.ToString(), txtAccountName.Text & "  (" & m_AccountID.ToString & ")", txtCaptionText.Text, True, True)


        ElseIf tb.Name.ToString() = "TabPagePreviewLines" Then
            printInventoryNote()
        End If
    End Sub

    ''' <summary>
    ''' Prints a copy of dtPreview with Notes marked Hidden only in that copy, so the preview table
    ''' keeps its Notes column. Before a save, the "note number" is the status text set by
    ''' clearPreview.
    ''' </summary>
    Private Sub printInventoryNote()
        If dtPreview.Rows.Count = 0 Then Exit Sub
        Dim prdg As New PrintGrids
        prdg.SourceTable = dtPreview.Copy
        prdg.SourceTable.Columns("Notes").ColumnMapping = MappingType.Hidden

        prdg.PrintDatatable(getNoteType() & " Note Item Returns", "Account: " & txtAccountName.Text & "  (" &
                      m_AccountID.ToString & ")",
                      getNoteType() & " Note: " & returnNoteNo, "", False, True)
    End Sub

#End Region

#Region "OTHER ROUTINES"

    ''' <summary>
    ''' Under PL, the controls for applying a default receiving location are collapsed, so
    ''' btnGoApplyReceiving_Click can only be reached under SL.
    ''' </summary>
    Private Sub setMode()
        If m_Ledger = "PL" Then
            lblReceiveLocation.Visibility = Visibility.Collapsed
            lblReceiveLocationWarehouse.Visibility = Visibility.Collapsed
            cmbWarehouses.Visibility = Visibility.Collapsed
            txtDefaultLocation.Visibility = Visibility.Collapsed
            btnGoApplyReceiving.Visibility = Visibility.Collapsed
        ElseIf m_Ledger = "SL" Then
        End If
    End Sub

    ''' <summary>
    ''' Fills the combo in dtWareHouse row order and selects the first entry; Page_Loaded may then
    ''' replace that with the saved index. It returns True in every case.
    ''' </summary>
    Private Function getPlantIndex() As Boolean
        cmbWarehouses.Items.Clear()
        dtWareHouse = AttributeCache.WarehouseIndex(DocumentEnums.PlantTypes.WareHouse).Copy()

        For i As Integer = 0 To dtWareHouse.Rows.Count - 1
            cmbWarehouses.Items.Add(dtWareHouse.Rows(i).Item("Name"))
        Next
        If cmbWarehouses.Items.Count > 0 Then cmbWarehouses.SelectedIndex = 0
        Return True
    End Function

    ''' <summary>
    ''' Returns 0 when the history has at least one entry and -1 otherwise. Callers that get 0 then
    ''' read the account from row 0.
    ''' </summary>
    Private Function getSearchIndex() As Integer
        If cmbSearchIndex.Items.Count > 0 Then Return 0
        Return -1
    End Function

    ''' <summary>
    ''' Rebuilds the typed AccountNo and Name columns before ReadXml, so saved values load into
    ''' those columns. The combo is bound to the view whether or not the file exists, so it always
    ''' has an empty-or-filled source.
    ''' </summary>
    Private Sub loadOEStat99()
        Try
            dtSearchHistory.Clear()
            dtSearchHistory.Columns.Clear()
            dtSearchHistory.Columns.Add("AccountNo", GetType(Integer))
            dtSearchHistory.Columns.Add("Name", GetType(String))
            cmbSearchIndex.SelectedValuePath = "AccountNo"
            Dim file As String = System.IO.Path.Combine(filepaths.LocalUserProgramData(), Me.Name & m_Ledger &
                                                        "_search.xml")
            If My.Computer.FileSystem.FileExists(file) Then
                dtSearchHistory.ReadXml(file)
                cmbSearchIndex.ItemsSource = dtSearchHistory.DefaultView
            Else
                cmbSearchIndex.ItemsSource = dtSearchHistory.DefaultView
            End If
        Catch ex As Exception
            WriteMsg(UnableToReadSavedIndexFile(Me.Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' The hidden columns carry what pricing, currency checks, stock location and saving need.
    ''' QuantityMax holds the base-unit quantity taken from the source line, and getPreviewValue
    ''' caps Quantity at it.
    ''' </summary>
    Private Sub tableSchema()

        dtPreview.Columns.Clear()
        dtPreview.Columns.Add("UnitPrice", GetType(Decimal))
        dtPreview.Columns.Add("LineNo", GetType(String))
        dtPreview.Columns.Add("ItemNumber", GetType(String))
        dtPreview.Columns.Add("Description", GetType(String))
        dtPreview.Columns.Add("Quantity", GetType(Integer))
        dtPreview.Columns.Add("Unit", GetType(String))
        dtPreview.Columns.Add("Warehouse", GetType(String))
        dtPreview.Columns.Add("Location", GetType(String))
        dtPreview.Columns.Add("Notes", GetType(String))
        dtPreview.Columns.Add("LocationID", GetType(Integer))
        dtPreview.Columns.Add("InvoiceID", GetType(Integer))
        dtPreview.Columns.Add("InvoiceNo", GetType(String))
        dtPreview.Columns.Add("CurrencySymbol", GetType(String))
        dtPreview.Columns.Add("ConversionRate", GetType(Decimal))
        dtPreview.Columns.Add("QuantityMax", GetType(Integer))

        dtPreview.Columns("ConversionRate").ColumnMapping = MappingType.Hidden
        dtPreview.Columns("LocationID").ColumnMapping = MappingType.Hidden
        dtPreview.Columns("UnitPrice").ColumnMapping = MappingType.Hidden
        dtPreview.Columns("LineNo").ColumnMapping = MappingType.Hidden
        dtPreview.Columns("InvoiceID").ColumnMapping = MappingType.Hidden
        dtPreview.Columns("InvoiceNo").ColumnMapping = MappingType.Hidden
        dtPreview.Columns("CurrencySymbol").ColumnMapping = MappingType.Hidden
        dtPreview.Columns("QuantityMax").ColumnMapping = MappingType.Hidden
        dgPreview.ItemsSource = dtPreview.DefaultView

    End Sub

#End Region

#Region "COMBO ACCOUNT SEARCH "

    ''' <summary>
    ''' With any history, row 0 is reloaded; storeSearchValue puts the last found account there.
    ''' Without history it reloads the current account if one is found, else looks up 0.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If getSearchIndex() = 0 Then
            getHdrPlus(CInt(dtSearchHistory.Rows(0).Item("AccountNo")), "", 0)
        ElseIf m_AccountID > 0 Then
            getHdrPlus(m_AccountID, "", 0)
        Else
            getHdrPlus(0, 0, 0)
        End If
    End Sub

    Private Sub btnAccount_Search(ByVal sender As Object, ByVal e As RoutedEventArgs)
        searchIndex()
    End Sub

    ''' <summary>
    ''' Opens the account search dialog centred on the primary screen. A returned ID of 0 means
    ''' nothing was chosen. When the dialog's user-name box is checked and a user name came back,
    ''' the lookup is by user name (searchCol 2).
    ''' </summary>
    Private Sub searchIndex()
        Dim frm As AccountIndexDialog
        frm = New AccountIndexDialog(CStr(0), -1)
        If m_Ledger = "SL" Then
            frm.isCustomer = True
        Else
            frm.isCustomer = False
        End If
        frm.Top = (SystemParameters.PrimaryScreenHeight - frm.Height) / 2.0
        frm.Left = (SystemParameters.PrimaryScreenWidth - frm.Width) / 2.0
        Dim dgr As Boolean? = frm.ShowDialog()
        If dgr = True Then
            If frm.retnAccountID = 0 Then Exit Sub
            cmbSearchIndex.Text = ""
            If frm.chkUserName.IsChecked And frm.retnUserName.Length > 0 Then
                getHdrPlus(frm.retnAccountID, frm.retnUserName, 2)
            Else
                getHdrPlus(frm.retnAccountID, "", 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only a pick from the open drop-down loads an account. Changes made while lf is 0, or while
    ''' the list is closed (such as clearing Text or rebuilding the history), are ignored. The combo
    ''' index equals the history row index, because the unsorted DefaultView is bound.
    ''' </summary>
    Private Sub cmbSearchIndex_SelectionChanged(ByVal sender As Object,
                                                ByVal e As SelectionChangedEventArgs)
        If lf = 0 Then
            e.Handled = True
            Exit Sub
        End If
        If cmbSearchIndex.IsDropDownOpen = False Then
            e.Handled = True
            Exit Sub
            'just clears it setting to null when form loaded 20090519
        End If
        Dim i As Integer = cmbSearchIndex.SelectedIndex
        If i < 0 Then Exit Sub
        getHdrPlus(CInt(dtSearchHistory.Rows(i).Item("AccountNo")), "", 0)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' On Enter, numeric text is looked up as an account number. Any other text is looked up as a
    ''' display key with searchCol 1. For example, "1042" loads account 1042 and "Smith" passes
    ''' "Smith" to AccountBalance.
    ''' </summary>
    Private Sub cmbSearchIndex_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If lf = 0 Then Exit Sub
        If e.Key = Key.Return Or e.Key = Key.Return Or e.Key = Key.Return Then
            If mireto.isWholeNumberPlusZero.valid(cmbSearchIndex.Text) Then
                getHdrPlus(CInt(cmbSearchIndex.Text), cmbSearchIndex.Text, 0)
            Else
                getHdrPlus(0, cmbSearchIndex.Text, 1)
            End If
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Empties the preview first, so lines picked for one account never go onto another account's
    ''' note. It then reads the header and reloads the selected tab. Exit Try leads to Return True,
    ''' and an exception returns False.
    ''' </summary>
    Private Function getHdrPlus(ByVal AccountNo As Integer, ByVal DisplayKey As String, ByVal searchCol As Integer) As Boolean
        Try
            clearPreview()
            getBalance(AccountNo, DisplayKey, False, searchCol)
            Dim tb As TabItem = CType(TabControl1.SelectedItem, TabItem)
            loadpage(tb.Name.ToString())

            Exit Try
        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to read account index  "
            WriteMsg(msg, ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' searchCol chooses the lookup: 0 by number, 1 by key text, 2 by user name with number 0. Any
    ''' other value keeps the previous header. Only exactly one row counts as found. Zero or several
    ''' rows set m_AccountID to 0, which blocks line loading, printing and confirming.
    ''' </summary>
    Private Sub getBalance(ByVal AccountNo As Integer, ByVal DisplayKey As String, ByVal refresh As Boolean, _
                           ByVal searchCol As Integer)
        Try
            If searchCol = 0 Then '' from combo
                m_dtHdr = AccountBalance(getSourceID(), AccountNo, "")
            ElseIf searchCol = 1 Then
                m_dtHdr = AccountBalance(getSourceID(), DisplayKey, "")
            ElseIf searchCol = 2 Then   'username
                m_dtHdr = AccountBalance(getSourceID(), 0, DisplayKey)
            End If
            If refresh = False Then
                txtAccountID.Background = Media.Brushes.White
                txtAccountID.Foreground = Media.Brushes.Blue
                txtAccountName.Background = Media.Brushes.White
                txtAccountName.Foreground = Media.Brushes.Black
            End If
            txtAccountName.ToolTip = "Account name"
            txtUserName.Text = ""
            If m_dtHdr.Rows.Count = 1 Then
                ' The symbol is kept for the preview net value label.
                m_CurrencySymbol = CStr(m_dtHdr.Rows(0).Item("CurrencySymbol"))
                m_AccountID = m_dtHdr.Rows(0).Item("AccountID")
                txtBalance.Text = BalanceSuffix(CStr(m_dtHdr.Rows(0).Item("CurrencySymbol")),
                                                m_dtHdr.Rows(0).Item("BalanceValue"), "")
                txtBalance.Foreground = Media.Brushes.Black
                txtAccountID.Text = m_AccountID.ToString()
                txtAccountName.Text = CStr(m_dtHdr.Rows(0).Item("AccountName"))
                ' A found account moves to the top of the search history.
                storeSearchValue(m_AccountID, txtAccountName.Text)
                txtBalance.ToolTip = "balance details"
                ' UserName may be DBNull or empty, and both leave the user name box blank.
                If Not IsDBNull(m_dtHdr.Rows(0).Item("UserName")) Then
                    If m_dtHdr.Rows(0).Item("UserName").ToString.Length > 0 Then
                        txtUserName.Text = m_dtHdr.Rows(0).Item("UserName")
                    End If
                End If
            Else

                ' When not found, the default currency symbol is used and the typed key is shown
                ' in yellow so the user sees what failed.
                m_CurrencySymbol = My.Settings.CurrencySymbol
                txtBalance.Text = "Balance: not found"
                m_AccountID = 0
                txtAccountID.Text = DisplayKey
                txtAccountID.Background = Media.Brushes.Yellow
                txtAccountName.Text = "Account not found  "
            End If
        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to get balance "
            WriteMsg(msg, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' lf is 0 while the bound history table and combo text change, so
    ''' cmbSearchIndex_SelectionChanged cannot start a load in between. Earlier entries for the
    ''' account are removed and the new one goes to row 0, for example [7,3,9] plus 3 becomes
    ''' [3,7,9].
    ''' </summary>
    Private Sub storeSearchValue(ByVal AccountNo As Integer, ByVal AccountName As String)
        lf = 0
        removeAccountSearchValue(AccountNo) 'all values from all sources
        Dim newRow As DataRow
        newRow = dtSearchHistory.NewRow
        newRow.Item("Name") = AccountName
        newRow.Item("AccountNo") = AccountNo
        dtSearchHistory.Rows.InsertAt(newRow, 0)
        dtSearchHistory.AcceptChanges()
        cmbSearchIndex.Text = ""
        cmbSearchIndex.Text = ""
        lf = 1
    End Sub

    ''' <summary>
    ''' Deletes the first row that has a DBNull AccountNo or matches the account, and commits so the
    ''' row leaves the collection. It then restarts the scan by recursion, since later indexes have
    ''' shifted. It stops when a full pass finds nothing to remove, and it always returns True.
    ''' </summary>
    Private Function removeAccountSearchValue(ByVal AccountNo As Integer) As Boolean
        For i As Integer = 0 To dtSearchHistory.Rows.Count - 1
            If IsDBNull(dtSearchHistory.Rows(i).Item("AccountNo")) Then 'error row
                dtSearchHistory.Rows(i).Delete()
                dtSearchHistory.AcceptChanges()
                removeAccountSearchValue(AccountNo)
                Exit For
            ElseIf dtSearchHistory.Rows(i).Item("AccountNo") = AccountNo Then
                dtSearchHistory.Rows(i).Delete()
                dtSearchHistory.AcceptChanges()
                removeAccountSearchValue(AccountNo)
                Exit For
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' KeepAlive keeps this instance, so on return Page_Loaded exits early and the current state is
    ''' kept.
    ''' </summary>
    Private Sub MouseUp_NavAccountEdit(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        KeepAlive = True
        Dim subf As New AccountPage(m_Ledger, m_AccountID)
        NavigationService.Navigate(subf)
    End Sub

    ''' <summary>
    ''' Opens the account's transactions and marks the balance link dark red as visited.
    ''' </summary>
    Private Sub MouseUp_HyperLinkSLAccountIDTransactions(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        KeepAlive = True
        Dim subf As New AccountTransactionsPage(m_Ledger, m_AccountID)
        NavigationService.GetNavigationService(Me).Navigate(subf)
        txtBalance.Foreground = Media.Brushes.DarkRed
        e.Handled = True
    End Sub

#End Region

#Region "MONTHLY DISPLAY OF LINES"

    ''' <summary>
    ''' Ignored while lf is 0, as during load or chkMonthInterval_Click. Otherwise each new date
    ''' reloads the lines.
    ''' </summary>
    Private Sub DatePickerTransaction_SelectedDateChanged(ByVal sender As Object,
                                                          ByVal e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        DatePickerTransaction.IsEnabled = True
        loadlines()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Applies the new format, then clears and restores the date so the picker redraws with it. lf
    ''' stays 0 during both changes, so only the single explicit loadlines at the end runs.
    ''' </summary>
    Private Sub chkMonthInterval_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        lf = 0
        setDateFormat()
        Dim thisdate As Date = DatePickerTransaction.SelectedDate
        DatePickerTransaction.SelectedDate = Nothing
        DatePickerTransaction.SelectedDate = thisdate
        lf = 1
        loadlines()
    End Sub

    ''' <summary>
    ''' Replaces the first method parameter of the "strFormat2" ObjectDataProvider resource. Refresh
    ''' then re-invokes the provider so bindings show the new format. Month mode shows the full
    ''' month name and four-digit year.
    ''' </summary>
    Private Sub setDateFormat()
        Dim ob1 As System.Windows.Data.ObjectDataProvider
        ob1 = CType(Me.Resources("strFormat2"), System.Windows.Data.ObjectDataProvider)

        If chkMonthInterval.IsChecked <> True Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"
            ob1.MethodParameters.Item(0) = getDisplayDateformat()
        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"
            ob1.MethodParameters.Item(0) = "MMMM  yyyy"
        End If
        ob1.Refresh()
    End Sub

    ''' <summary>
    ''' Steps back one day or one month. The SelectedDateChanged handler then reloads the lines.
    ''' </summary>
    Private Sub btnPreviousDay_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DatePickerTransaction.IsEnabled = True
        If chkMonthInterval.IsChecked <> True Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(-1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(-1)
        End If
    End Sub

    ''' <summary>
    ''' Steps forward one day or one month, and the change handler reloads.
    ''' </summary>
    Private Sub btnNextDay_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DatePickerTransaction.IsEnabled = True
        If chkMonthInterval.IsChecked <> True Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(1)
        End If

    End Sub

    ''' <summary>
    ''' Reloads the newly selected tab's content. Handled stops this routed SelectionChanged from
    ''' reaching ancestor handlers.
    ''' </summary>
    Private Sub TabControl1_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        TabControl1.Focus()
        Dim tb As TabItem = CType(TabControl1.SelectedItem, TabItem)
        loadpage(tb.Name.ToString())
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Does nothing while lf is 0. On the outstanding tab, lines are reloaded only when the preview
    ''' is empty. A reload would bring back rows already moved into the preview, so they are kept
    ''' out while it holds lines.
    ''' </summary>
    Private Sub loadpage(ByVal tabname As String)
        If lf = 0 Then Exit Sub
        Dim tb As TabItem = CType(TabControl1.SelectedItem, TabItem)

        If tabname = "TabPageOustanding" Then
            txtInterval.Visibility = Visibility.Visible
            If dtPreview.Rows.Count = 0 Then loadlines()
            setCaptionText()

        ElseIf tabname = "TabPagePreviewLines" Then
            txtInterval.Visibility = Visibility.Collapsed
            txtCaptionText.Text = StatusPreview()
            getPreviewValue()
        End If
    End Sub

    ''' <summary>
    ''' Shows the number of rows in m_dtLines.
    ''' </summary>
    Private Sub setCaptionText()
        txtCaptionText.Text = RecordsFound(m_dtLines.Rows.Count)
    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim txtblk As TextBlock = CType(e.Source, TextBlock)
        txtblk.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim txtblk As TextBlock = CType(e.Source, TextBlock)
        txtblk.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Opens the details page for the clicked item number and marks the link dark red.
    ''' </summary>
    Private Sub MouseUp_HyperLinkItemNumber(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim txtSender As TextBlock = CType(e.Source, TextBlock)
        Dim page As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim subf As New valrevio.ItemDetailsPage(txtSender.Text)
        page.Navigate(subf)
        txtSender.Foreground = Media.Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' Reads the selected dgLoad row. Under SL it opens the sales order line by WorkOrderID; under
    ''' PL it opens the order page by JobNoID. Those hidden columns are kept for this link.
    ''' </summary>
    Private Sub MouseUp_HyperLinkLineNo(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim txtSender As TextBlock = CType(e.Source, TextBlock)
        Dim drv As DataRowView = CType(dgLoad.SelectedItem, DataRowView)
        Dim page As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        If m_Ledger = "SL" Then
            Dim subf As New SalesOrderLinePage(CInt(drv("WorkOrderID")), True)
            page.Navigate(subf)
        ElseIf m_Ledger = "PL" Then
            Dim subf As New valrevio.ProdItemOrderPage(0, CInt(drv("JobNoID")))
            page.Navigate(subf)
        End If
        txtSender.Foreground = Media.Brushes.DarkRed

    End Sub

    ''' <summary>
    ''' settings.DateInterval fills gl and the period from the picker and month flag; False stops
    ''' the load. A failed service read also returns before the grid is touched. Other ledgers skip
    ''' the read and rebind the existing m_dtLines.
    ''' </summary>
    Private Sub loadlines()
        Dim gl As gartara.serviceDataContracts.glData = New gartara.serviceDataContracts.glData
        If settings.DateInterval(DatePickerTransaction, gl, Convert.ToBoolean(chkMonthInterval.IsChecked), fromDate, tillDate, False) = False Then Exit Sub
        If m_Ledger = "SL" Then
            If Not loadMonthlySales(gl) Then Exit Sub
        ElseIf m_Ledger = "PL" Then
            If Not loadMonthlyReceiving(gl) Then Exit Sub
        End If

        ' A CurrencySymbol column is added when the returned table lacks it, and each row gets the
        ' header's symbol or the default one. Lines moved into the preview then carry a symbol.
        If Not m_dtLines.Columns.Contains("CurrencySymbol") Then
            m_dtLines.Columns.Add("CurrencySymbol", GetType(String))
            m_dtLines.Columns("CurrencySymbol").ColumnMapping = MappingType.Hidden
        End If
        Dim symbol As String = My.Settings.CurrencySymbol
        If m_dtHdr.Rows.Count = 1 Then
            symbol = m_dtHdr.Rows(0).Item("CurrencySymbol")
        End If
        m_dtLines.Columns("InvoiceID").ColumnMapping = MappingType.Hidden
        For i As Integer = 0 To m_dtLines.Rows.Count - 1
            m_dtLines.Rows(i)("CurrencySymbol") = symbol
        Next
        dgLoad.ItemsSource = m_dtLines.DefaultView
        ' uomMultiple stays in the table for unit conversion in loadOrderLine, but is marked
        ' hidden.
        m_dtLines.Columns("uomMultiple").ColumnMapping = MappingType.Hidden
        If dgLoad.Items.Count > 0 Then dgLoad.SelectedIndex = 0
        txtCaptionText.Text = RecordsFound(m_dtLines.Rows.Count)
        txtInterval.Text = DateCaption(fromDate, tillDate)
        DatePickerTransaction.Focus()
    End Sub

    ''' <summary>
    ''' Needs a found account. One channel serves each call; it is closed after a successful read
    ''' and aborted on failure, and the cursor is reset on both paths. The returned table replaces
    ''' m_dtLines.
    ''' </summary>
    Private Function loadMonthlySales(ByVal gl As gartara.serviceDataContracts.glData) As Boolean
        Dim dbsales As gartara.ISales = Nothing
        Try
            If m_AccountID = 0 Then Return False
            Me.Cursor = Cursors.Wait
            dbsales = globals3.ChannelFactoryS.CreateChannel
            m_dtLines = dbsales.rptSalesShipmentsPeriod(gl, 21, m_AccountID, "", 0, My.Settings.UserID, m_UserS).Tables(0)
            CType(dbsales, Channels.IChannel).Close()
            m_dtLines.Columns("WorkOrderID").ColumnMapping = MappingType.Hidden

            ' The stored price becomes the net price after discount, so the preview is valued at
            ' what was charged. For example, UnitPrice 50.00 with Discount 0.1 becomes 45.00.
            For i As Integer = 0 To m_dtLines.Rows.Count - 1
                m_dtLines.Rows(i).Item("UnitPrice") =
                    m_dtLines.Rows(i).Item("UnitPrice") * (1 - m_dtLines.Rows(i).Item("Discount"))
            Next
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            If dbsales IsNot Nothing Then CType(dbsales, Channels.IChannel).Abort()
            Me.Cursor = Cursors.Arrow
            Dim msg As String = Me.Title & " , Error - Unable to read order history "
            WriteMsg(msg, ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Needs a found account. The received-goods table replaces m_dtLines, and the channel is
    ''' closed on success or aborted on failure. Prices are left as returned.
    ''' </summary>
    Private Function loadMonthlyReceiving(ByVal gl As gartara.serviceDataContracts.glData) As Boolean
        Dim dbdbr As gartara.IOperations = Nothing
        Try
            If m_AccountID = 0 Then Return False
            Me.Cursor = Cursors.Wait
            dbdbr = globals2.ChannelFactoryOp.CreateChannel
            m_dtLines = dbdbr.rptPurchasingPeriod(gl, 21, "", m_AccountID, "all", My.Settings.UserID, m_UserS)
            CType(dbdbr, Channels.IChannel).Close()
            m_dtLines.Columns("JobNoID").ColumnMapping = MappingType.Hidden

            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            If dbdbr IsNot Nothing Then CType(dbdbr, Channels.IChannel).Abort()
            Me.Cursor = Cursors.Arrow
            Dim msg As String = Me.Title & " , Error - Unable to read order history "
            WriteMsg(msg, ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Keeps the row label and record count in step with the selection.
    ''' </summary>
    Private Sub dgLoad_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        setLinesBind1()
        setCaptionText()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Moves up one row; nothing happens at the first row or in an empty grid.
    ''' </summary>
    Private Sub btnPreviousPrint_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If dgLoad.Items.Count <= 0 Then Exit Sub
        If dgLoad.SelectedIndex < 1 Then Exit Sub
        dgLoad.SelectedIndex = dgLoad.SelectedIndex - 1
    End Sub

    ''' <summary>
    ''' Moves down one row; nothing happens at the last row or in an empty grid.
    ''' </summary>
    Private Sub btnNextPrint_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If dgLoad.Items.Count <= 0 Then Exit Sub
        If dgLoad.SelectedIndex >= dgLoad.Items.Count - 1 Then Exit Sub
        dgLoad.SelectedIndex = dgLoad.SelectedIndex + 1
    End Sub

    ''' <summary>
    ''' Shows the position one-based, for example "Row 3 of 10" for index 2.
    ''' </summary>
    Private Sub setLinesBind1()
        Dim ind As Integer = dgLoad.SelectedIndex
        lblPrintRow.Text = "Row " & (ind + 1).ToString & " of " & m_dtLines.Rows.Count.ToString
        setCaptionText()
    End Sub

#End Region

#Region "RECEIVE ROWS"

    Private Sub btnLoadIntoPreview_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        loadOrderLine()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Moves the selected line into the preview. It is refused when its LineNo is already there
    ''' (case-insensitive) or when its ConversionRate differs from a preview row, so every preview
    ''' line shares one rate. The scan stops at the first row that breaks either rule.
    ''' </summary>
    Private Sub loadOrderLine()
        Try

            Dim drSale As DataRowView = CType(dgLoad.SelectedItem, DataRowView)
            Dim deleteIndex As Integer = dgLoad.SelectedIndex 'for deletion only
            For count As Integer = 0 To dtPreview.Rows.Count - 1
                If String.Compare(drSale("LineNo"), dtPreview.Rows(count).Item("LineNo"), True) = 0 Then
                    MessageBox.Show("Line already loaded in Preview!", Title, MessageBoxButton.OK,
                                    MessageBoxImage.Information)
                    Exit Sub
                ElseIf drSale("ConversionRate") <> dtPreview.Rows(count).Item("ConversionRate") Then
                    MessageBox.Show("Invoices with different conversion rates cannot be in the same transaction", Title,
                                    MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If
            Next

            Dim rowPreview As DataRow = dtPreview.NewRow
            rowPreview.Item("ConversionRate") = drSale("ConversionRate")
            rowPreview.Item("CurrencySymbol") = drSale("CurrencySymbol")
            rowPreview.Item("InvoiceNo") = drSale("InvoiceNo")
            rowPreview.Item("InvoiceID") = drSale("InvoiceID")
            rowPreview.Item("LineNo") = drSale("LineNo")
            rowPreview.Item("ItemNumber") = drSale("ItemNumber")
            rowPreview.Item("Description") = drSale("Description")
            ' Quantity and price are converted to base units with the line value kept. For
            ' example, 2 units with uomMultiple 12 at 24.00 become 24 at 2.00, 48.00 either way.
            ' The converted quantity becomes the return cap.
            rowPreview.Item("Quantity") = drSale("Quantity") * drSale("uomMultiple")
            rowPreview.Item("QuantityMax") = rowPreview("Quantity")
            rowPreview.Item("UnitPrice") = drSale("UnitPrice") / drSale("uomMultiple")
            ' LocationID 0 means no location. checkForLocations rejects it, and the column error
            ' set below flags it in the grid.
            rowPreview.Item("LocationID") = 0
            rowPreview.Item("Warehouse") = ""
            rowPreview.Item("Location") = "no location"
            rowPreview.Item("Notes") = ""
            ' Unit comes from the item header's first row. An item without a header raises an
            ' error, which the Catch below reports, and the line is not added.
            rowPreview.Item("Unit") = Functions1.ItemHeader(drSale("ItemNumber"), False).Rows(0).Item("Unit")

            ' The new row goes to the top of the preview and is selected.
            dtPreview.Rows.InsertAt(rowPreview, 0)
            dtPreview.AcceptChanges()
            dgPreview.SelectedIndex = 0
            txtCaptionText.Text = "Line No " + drSale("LineNo") + " added to Preview"
            dtPreview.Rows(0).SetColumnError("Location", "No location")
            ' The source row leaves m_dtLines so it cannot be loaded twice, and the selection
            ' moves to the row above it, or stays at row 0.
            drSale.Delete()
            m_dtLines.AcceptChanges()
            setLinesBind1()
            If deleteIndex > 0 Then deleteIndex = deleteIndex - 1
            If dgLoad.Items.Count > 0 Then dgLoad.SelectedIndex = deleteIndex
        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to load Line "
            WriteMsg(msg, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the invoice copy for the selected line's InvoiceID under the current ledger.
    ''' </summary>
    Private Sub MouseUp_HyperLinkInvoiceNo(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim txtSender As TextBlock = CType(e.Source, TextBlock)
        Dim drSale As DataRowView = CType(dgLoad.SelectedItem, DataRowView)
        Dim page As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim subf As New valrevio.InvoiceCopyPage(CInt(drSale("InvoiceID")), m_Ledger, 0)
        page.Navigate(subf)
        txtSender.Foreground = Media.Brushes.DarkRed
    End Sub


#End Region

#Region "btnPreview "

    ''' <summary>
    ''' Resets the preview for a new account. It also re-enables the save button, which a successful
    ''' save disables.
    ''' </summary>
    Private Sub clearPreview()
        returnNoteNo = StatusPreview()
        dtPreview.Clear()
        btnPrintAll.IsEnabled = True
        fromDate = Now
        tillDate = Now
    End Sub

#Region "Receiving Locations"

    ''' <summary>
    ''' Needs a default location and a selected warehouse, and marks whichever is missing in yellow.
    ''' The warehouse's PlantID comes from the dtWareHouse row at the combo index, and LocTypeID 1
    ''' is used for any location it creates.
    ''' </summary>
    Private Sub btnGoApplyReceiving_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        txtDefaultLocation.Background = Media.Brushes.White
        cmbWarehouses.Background = Media.Brushes.White
        If txtDefaultLocation.Text = "" Then
            txtDefaultLocation.ToolTip = "Default location must be specified"
            txtDefaultLocation.Background = Media.Brushes.Yellow
            Exit Sub
        End If
        If cmbWarehouses.SelectedIndex < 0 Then
            cmbWarehouses.ToolTip = "Default warehouse"
            cmbWarehouses.Background = Media.Brushes.Yellow
            Exit Sub
        End If
        If validateDefaultReceiving(CInt(dtWareHouse.Rows(cmbWarehouses.SelectedIndex).Item("PlantID")),
                                    txtDefaultLocation.Text, 1) Then
            txtCaptionText.Text = "Receiving locations added"
        End If
    End Sub

    ''' <summary>
    ''' Works row by row. When the item has no record at the default location, one is inserted and
    ''' checked again. Exactly one match sets LocationID, warehouse name and location; zero or
    ''' several leave the row unchanged. A failed insert stops and returns False, with earlier rows
    ''' already updated.
    ''' </summary>
    Private Function validateDefaultReceiving(ByVal defaultPlantID As Integer, ByVal defaultLocation As String, _
                                              ByVal LocTypeID As Integer) As Boolean
        Dim dt As DataTable = New DataTable
        Dim dbStockC As gartara.ICompany = Nothing
        Try
            Dim rowPreview As DataRow
            dbStockC = ChannelFactoryC.CreateChannel
            For Each rowPreview In dtPreview.Rows
                rowPreview.ClearErrors()
                dt = dbStockC.ItemLocationVerify(rowPreview.Item("ItemNumber"), defaultLocation,
                                                 defaultPlantID, 0,
                                                 My.Settings.UserID, m_UserS)

                If dt.Rows.Count() = 0 Then
                    Dim add_loc_success As Boolean = InsertNewLocationRecord(defaultPlantID, rowPreview.Item("ItemNumber"), defaultLocation, LocTypeID, 0, 0)
                    If add_loc_success = False Then
                        MessageBox.Show("Unable to add new location record for: " + rowPreview.Item("ItemNumber").ToString, Me.Title, MessageBoxButton.OK)
                        CType(dbStockC, Channels.IChannel).Close()
                        Return False
                    End If
                    dt = dbStockC.ItemLocationVerify(rowPreview.Item("ItemNumber"), defaultLocation,
                                                     defaultPlantID, 0,
                                                     My.Settings.UserID, m_UserS)
                End If

                If dt.Rows.Count() = 1 Then
                    rowPreview.Item("LocationID") = dt.Rows(0).Item("LocationID")
                    rowPreview.Item("Warehouse") = cmbWarehouses.Text
                    rowPreview.Item("Location") = defaultLocation

                End If

            Next

            CType(dbStockC, Channels.IChannel).Close()
        Catch ex As Exception
            If dbStockC IsNot Nothing Then CType(dbStockC, Channels.IChannel).Abort()
            Dim msg As String = Me.Title & " , Error  - unable to fill default locations "
            WriteMsg(msg, ex, False)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Marks the event handled so the warehouse combo's selection change does not reach ancestor
    ''' SelectionChanged handlers.
    ''' </summary>
    Private Sub cmbWarehouses_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

#End Region

    Private Sub btnValidate_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        validatePreview()
    End Sub

    ''' <summary>
    ''' For each preview row, errors are cleared and DBNull is replaced with defaults; a blank
    ''' location becomes "no location". Then item, quantity, warehouse name and item-location are
    ''' checked. Under PL the quantity must not exceed the stock at the location. Failures become
    ''' column errors and counts, and one shared channel is closed at the end.
    ''' </summary>
    Private Function validatePreview() As Boolean

        Dim dbStockC As gartara.ICompany = Nothing
        Try
            If dtPreview.Rows.Count = 0 Then Return False
            Me.Cursor = Cursors.Wait
            ' The view is sorted by Name so Find can map a row's warehouse text to its dtWareHouse
            ' row, or to -1 when no name matches.
            Dim warehouseView As New DataView(dtWareHouse) 'for sorting and using find
            warehouseView.Sort = "Name"
            Dim dt As DataTable = New DataTable
            Dim count As Integer = 0
            Dim rowPreview As DataRow

            Dim invalidItems As Integer
            Dim invalidLocations As Integer
            Dim invalidDbr As Integer
            Dim invalidQty As Integer
            dbStockC = ChannelFactoryC.CreateChannel
            For Each rowPreview In dtPreview.Rows
                rowPreview.ClearErrors()
                If IsDBNull(rowPreview.Item("ItemNumber")) Then rowPreview.Item("ItemNumber") = ""
                If IsDBNull(rowPreview.Item("Description")) Then rowPreview.Item("Description") = ""
                If IsDBNull(rowPreview.Item("Location")) Then rowPreview.Item("Location") = ""
                If rowPreview.Item("Location") = "" Then rowPreview.Item("Location") = "no location"
                If IsDBNull(rowPreview.Item("Quantity")) Then rowPreview.Item("Quantity") = 0
                If IsDBNull(rowPreview.Item("Warehouse")) Then rowPreview.Item("Warehouse") = ""
                If IsDBNull(rowPreview.Item("Notes")) Then rowPreview.Item("Notes") = ""

                dt = Functions1.ItemHeader(rowPreview.Item("ItemNumber"), False)
                If dt.Rows.Count = 0 Then
                    invalidItems = invalidItems + 1
                    rowPreview.SetColumnError("ItemNumber", "Invalid Item")
                End If

                ' Quantity must pass the whole-number-or-zero check on its text form.
                If isWholeNumberPlusZero.valid(CStr(rowPreview.Item("Quantity"))) = False Then
                    rowPreview.SetColumnError("Quantity", "Stock Quantity must be a number ")
                    invalidQty += 1
                End If

                If IsDBNull(rowPreview.Item("Warehouse")) Then rowPreview.Item("Warehouse") = ""
                Dim index As Integer = warehouseView.Find(rowPreview.Item("Warehouse"))
                If index < 0 Then
                    invalidLocations = invalidLocations + 1
                    rowPreview.SetColumnError("Warehouse", "Invalid Warehouse ")
                Else
                    ' Only when the warehouse is known is the item-location pair checked. The
                    ' first match's LocationID is written back, which replaces any ID chosen
                    ' earlier.
                    dt = dbStockC.ItemLocationVerify(rowPreview.Item("ItemNumber"), rowPreview.Item("Location"),
                                                     warehouseView(index).Item("PlantID"), 0,
                                                     My.Settings.UserID, m_UserS)
                    If dt.Rows.Count = 0 Then
                        invalidLocations = invalidLocations + 1
                        rowPreview.SetColumnError("Location", "Item - location does not exist")
                    Else
                        rowPreview.Item("LocationID") = dt.Rows(0).Item("LocationID")
                    End If
                    If m_Ledger = "PL" Then
                        ' A debit cannot exceed the stock at the location. For example, Quantity 5
                        ' against LocStock 3 is flagged.
                        If dt.Rows.Count = 1 And isWholeNumber.valid(CStr(rowPreview.Item("Quantity"))) _
                            AndAlso rowPreview.Item("Quantity") > dt.Rows(0).Item("LocStock") Then
                            rowPreview.SetColumnError("Quantity", "Debit Quantity unavailable")
                            invalidDbr += 1
                        End If
                    End If

                End If
                count = count + 1

            Next
            CType(dbStockC, Channels.IChannel).Close()
            Me.Cursor = Cursors.Arrow
            ' Recalculates the net value, which also caps any quantity above its maximum.
            getPreviewValue()
            ' The caption counts items and locations only. Debit quantity problems are appended
            ' after, and quantity-format problems are not reported here.
            If invalidItems > 0 And invalidLocations > 0 Then
                txtCaptionText.Text = "Records Validated: " & dtPreview.Rows.Count.ToString & _
                                      "   Invalid Items: " & invalidItems.ToString & "  Invalid Locations: " & _
                                      invalidLocations.ToString

            ElseIf invalidItems > 0 Then
                txtCaptionText.Text =
                    "Records Validated: " & dtPreview.Rows.Count.ToString & "   Invalid Items: " &
                    invalidItems.ToString
            ElseIf invalidLocations > 0 Then
                txtCaptionText.Text =
                    "Records Validated: " & dtPreview.Rows.Count.ToString & "   Invalid Locations: " &
                    invalidLocations.ToString
            Else
                txtCaptionText.Text = "Records Validated: " & dtPreview.Rows.Count.ToString
            End If
            If invalidDbr > 0 Then
                txtCaptionText.Text = txtCaptionText.Text + "  Invalid Debit Quantity: " & invalidDbr.ToString
            End If

            dtPreview.AcceptChanges()
            ' Any invalid item, quantity, location or debit quantity makes the method return
            ' False, which stops a save.
            If invalidItems > 0 Then Return False
            If invalidLocations > 0 Then Return False
            If invalidDbr > 0 Then Return False
            If invalidQty > 0 Then Return False
        Catch ex As Exception
            If dbStockC IsNot Nothing Then CType(dbStockC, Channels.IChannel).Abort()
            Me.Cursor = Cursors.Arrow
            WriteMsg(UnableToValidate(Me.Title), ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Commits the whole row at once so the edited value is in dtPreview before the net value is
    ''' recalculated. CommitEdit raises CellEditEnding again, and the flag makes that nested call do
    ''' nothing.
    ''' </summary>
    Private Sub dgPreview_CellEditEnding(ByVal sender As Object, ByVal e As DataGridCellEditEndingEventArgs)
        If isManualEditCommit = False Then
            isManualEditCommit = True
            Dim grid As DataGrid = CType(sender, DataGrid)
            grid.CommitEdit(DataGridEditingUnit.Row, True)
            dtPreview.AcceptChanges()
            getPreviewValue()
            isManualEditCommit = False
        End If
    End Sub

    Private Sub refreshEntry_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)

    End Sub

    ''' <summary>
    ''' Caps each Quantity at its QuantityMax, then sums UnitPrice times Quantity. For example, 24
    ''' at 2.00 plus 1 at 45.00 gives 93.00, shown with the currency symbol to two decimals. The sum
    ''' is also returned for the confirm dialog.
    ''' </summary>
    Private Function getPreviewValue()
        Dim txtval As Decimal
        dtPreview.AcceptChanges()
        For count As Integer = 0 To dtPreview.Rows.Count - 1
            If dtPreview.Rows(count)("Quantity") > dtPreview.Rows(count)("QuantityMax") Then dtPreview.Rows(count)("Quantity") = dtPreview.Rows(count)("QuantityMax")
            txtval += dtPreview.Rows(count)("UnitPrice") * dtPreview.Rows(count)("Quantity")
        Next
        lblNetPreviewValue.Text = "Items " + getNoteType() + " Net Value "
        txtNetPreviewValue.Text = m_CurrencySymbol & txtval.ToString("N2")
        Return txtval

    End Function

    Private Sub MouseUp_HyperLinkPreviewLocation(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        GetLocation()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Opens the location finder for the selected line's item and current LocationID. On OK, the
    ''' chosen location, warehouse and ID are written back to that line.
    ''' </summary>
    Private Sub GetLocation()
        If dtPreview.Rows.Count = 0 Then Exit Sub
        Dim drv As DataRowView = CType(dgPreview.SelectedItem, DataRowView)
        Dim frm As New inv_find_location_win_dlg(drv("ItemNumber"), drv("LocationID"))
        frm.Top = (SystemParameters.PrimaryScreenHeight - frm.Height) / 2.0
        frm.Left = (SystemParameters.PrimaryScreenWidth - frm.Width) / 2.0
        Dim dgr As Boolean? = frm.ShowDialog()

        If dgr = True Then
            drv("Location") = frm.returnLoc
            drv("Warehouse") = frm.returnWarehouse
            drv("LocationID") = frm.returnStockLocationID
            dtPreview.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' Removes the selected preview line and moves the selection to the row above, or keeps row 0.
    ''' </summary>
    Private Sub btnRemovePreview_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim deletedIndex As Integer = dgPreview.SelectedIndex
        If deletedIndex < 0 Then Exit Sub
        Dim drv As DataRowView = CType(dgPreview.SelectedItem, DataRowView)
        drv.Delete()
        dtPreview.AcceptChanges()
        If deletedIndex > 0 Then deletedIndex = deletedIndex - 1
        If dgPreview.Items.Count > 0 Then dgPreview.SelectedIndex = deletedIndex
        setPreviewtText()

    End Sub

#End Region

#Region "VALIDATE BULK ALL ROWS"

    Private Sub btnValidateAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If validatePreview() = False Then Exit Sub
    End Sub

    ''' <summary>
    ''' Goes no further without a found account, a passing validatePreview and a preview free of row
    ''' errors.
    ''' </summary>
    Private Sub btnConfirmWorkOrder_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If m_AccountID <= 0 Then Exit Sub
        If validatePreview() = False Then Exit Sub
        If dtPreview.HasErrors = True Then
            MessageBox.Show("Validation errors must be cleared ", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If


    End Sub

    ''' <summary>
    ''' Refreshes the row label and recalculates the net value on every selection change.
    ''' </summary>
    Private Sub dgPreview_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        setPreviewtText()
        getPreviewValue()
        e.Handled = True
    End Sub

    Private Sub btnNextPreview_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        MovePreviewNext()
    End Sub

    ''' <summary>
    ''' Moves down one preview row; nothing happens at the last row or in an empty grid.
    ''' </summary>
    Private Sub MovePreviewNext()
        If dgPreview.Items.Count <= 0 Then Exit Sub
        If dgPreview.SelectedIndex >= dgPreview.Items.Count - 1 Then Exit Sub
        dgPreview.SelectedIndex = dgPreview.SelectedIndex + 1
    End Sub

    ''' <summary>
    ''' Moves up one preview row; nothing happens at the first row or in an empty grid.
    ''' </summary>
    Private Sub btnPreviousPreview_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If dgPreview.Items.Count <= 0 Then Exit Sub
        If dgPreview.SelectedIndex < 1 Then Exit Sub
        dgPreview.SelectedIndex = dgPreview.SelectedIndex - 1
    End Sub

    ''' <summary>
    ''' Shows the one-based position against the grid's item count.
    ''' </summary>
    Private Sub setPreviewtText()
        txtCaptionText.Text = StatusPreview()
        Dim ind As Integer = dgPreview.SelectedIndex
        lblPreviewRow.Text = "Row " & (ind + 1).ToString & " of " & dgPreview.Items.Count.ToString
    End Sub

#End Region

    ''' <summary>
    ''' Saves the note through the confirm dialog. With preview lines, every line needs a LocationID
    ''' and must validate; an empty preview still opens the dialog, valued at 0. m_AccountID is
    ''' above 0 only after getBalance matched exactly one header row, so row 0 exists for the values
    ''' copied below.
    ''' </summary>
    Private Sub btnPrintAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            If m_AccountID <= 0 Then Exit Sub
            If dtPreview.Rows.Count > 0 Then
                If checkForLocations() = False Then
                    MessageBox.Show("Stock locations missing", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If

                If validatePreview() = False Then Exit Sub
            End If

            Dim po As New ReturnNoteConfirmDialog(m_Ledger, getPreviewValue())
            po.Top = (SystemParameters.PrimaryScreenHeight - po.Height) / 2.0
            po.Left = (SystemParameters.PrimaryScreenWidth - po.Width) / 2.0
            po.Lines = dtPreview.Copy
            po.m_CurrencyID = m_dtHdr.Rows(0).Item("CurrencyID")
            po.m_currencySymbol = m_dtHdr.Rows(0).Item("CurrencySymbol")
            po.m_ConversionRate = m_dtHdr.Rows(0).Item("ConversionRate")
            po.m_taxLocCodeID = m_dtHdr.Rows(0).Item("LocCodeID")
            po.AccountID = m_AccountID
            po.m_AccountName = m_dtHdr.Rows(0).Item("AccountName")
            po.ShowDialog()
            ' After a confirmed save, the button stays disabled until clearPreview runs for
            ' another account, which blocks a second save of the same lines. With printing on, the
            ' note prints under the saved number.
            If po.DialogResult = True And po.isSaved = True Then
                btnPrintAll.IsEnabled = False
                If chkAlwaysPrint.IsChecked = True Then
                    returnNoteNo = po.m_NoteNo 'clears when new is selected
                    If dtPreview.Rows.Count > 0 Then printInventoryNote()
                End If
            End If
        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to receive lines "
            WriteMsg(msg, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Stops at the first line whose LocationID is 0, marks it and returns False, so later lines
    ''' are not checked. Lines before it have their Location error cleared by setting empty text.
    ''' </summary>
    Private Function checkForLocations() As Boolean
        For count As Integer = 0 To dtPreview.Rows.Count - 1
            If dtPreview.Rows(count).Item("LocationID") = 0 Then
                dtPreview.Rows(count).SetColumnError("Location", "No Location")
                Return False
            Else
                dtPreview.Rows(count).SetColumnError("Location", "")
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Saves the settings and writes the history to the same file loadOEStat99 reads.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        saveIndexes()
        settings.saveSearchIndexTable(dtSearchHistory,
                                      System.IO.Path.Combine(filepaths.LocalUserProgramData(), Me.Name & m_Ledger &
                                                             "_search.xml"))
    End Sub

    ''' <summary>
    ''' Writes the same values Page_Loaded reads: booleans as "True"/"False" text and the warehouse
    ''' index as number text. When the key is missing it is created under the current user's
    ''' Software key. Any exception is ignored, so unloading never shows an error.
    ''' </summary>
    Private Sub saveIndexes()
        Try
            Dim subKeySoftware As Microsoft.Win32.RegistryKey
            Dim RegistryKey As Microsoft.Win32.RegistryKey
            Dim keyCUrrentSoftware As Microsoft.Win32.RegistryKey = _
                Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name & m_Ledger, True)


            If Not keyCUrrentSoftware Is Nothing Then
                keyCUrrentSoftware.SetValue("month", chkMonthInterval.IsChecked.ToString)
                keyCUrrentSoftware.SetValue("print", chkAlwaysPrint.IsChecked.ToString)
                keyCUrrentSoftware.SetValue("warehouse", cmbWarehouses.SelectedIndex.ToString)
                keyCUrrentSoftware.SetValue("defaultloc", txtDefaultLocation.Text.ToString)
                keyCUrrentSoftware.Close()
            Else
                subKeySoftware = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                RegistryKey = subKeySoftware.CreateSubKey("Beltevex")
                keyCUrrentSoftware = RegistryKey.CreateSubKey(Name & m_Ledger)
                keyCUrrentSoftware.SetValue("month", chkMonthInterval.IsChecked.ToString)
                keyCUrrentSoftware.SetValue("print", chkAlwaysPrint.IsChecked.ToString)
                keyCUrrentSoftware.SetValue("warehouse", cmbWarehouses.SelectedIndex.ToString)
                keyCUrrentSoftware.SetValue("defaultloc", txtDefaultLocation.Text.ToString)
                keyCUrrentSoftware.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub


End Class
