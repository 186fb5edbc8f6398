' Runs a WPF page for one customer account, and Option Compare Text makes every "=" string test
' here, such as the tab names in loadPage, ignore case. On load, the page restores settings saved
' in the registry under its own Name. It builds the order-line table bound to the preview grid and
' refills the item list and search history from per-user files, then loads the account header. Tab
' data is loaded only when a tab is selected, and _dateLoadEnabled keeps this off until setup has
' finished. KeepAlive decides whether the constructor and Page_Loaded run a full setup or only
' refresh the balance, and every exit path clears it.
Option Compare Text
Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports Microsoft.Win32
Imports valrevio.ErrorLog
Imports pelrirex.Strings1
Imports pelrirex.StringsE
Imports mireto.Functions1
Imports mireto.FunctionsGlobal
Imports mireto.FunctionsAlert
Imports mireto.FunctionsBackWindows
Imports mireto.FunctionsNumericFormat
Imports mireto.FunctionsSearch
Imports mireto.functionsSerialization
Imports mireto.functionsGridPrinting
Imports Obmevel.Utils
Imports System.Windows
Imports cs_functions.csFunctions
Imports cs_functions.csFormLoader
Imports mireto.FunctionsDbCollects


Partial Public Class AccountBalancePage
    Inherits Page

    Private _headerTable As New DataTable
    Private dtSpec As New DataTable
    Private _toAddressTable As New DataTable
    Private dtLines As New DataTable("nodata")
    Private filePath As String = ""
    Private fullPath As String = ""
    ''' <summary>
    ''' Both start at -1 until an address is chosen; _toAddressIndex is passed as-is to the address
    ''' editor.
    ''' </summary>
    Private _fromAddressIndex As Integer = -1
    Private _toAddressIndex As Integer = -1
    Private _dateLoadEnabled, _linePosition, _pageCount As Integer
    Private dtSearchHistory As New DataTable("search")
    Private m_dtData As New DataTable
    Private isManualEditCommit As Boolean
    ''' <summary>
    ''' Both start as the current time, and selecting the order history tab resets them to today
    ''' before loading.
    ''' </summary>
    Private fromDate As Date = Now
    Private tillDate As Date = Now

    Private m_spDiscountPercentage As Decimal
    Private m_spDiscID As Integer


    ''' <summary>
    ''' When KeepAlive is already set, this skips InitializeComponent and leaves m_accountiD
    ''' unchanged, so only a new, non-kept page stores the given account ID.
    ''' </summary>
    Public Sub New(ByVal AccountID As Integer)
        If KeepAlive Then
        Else
            ' This call is required by the designer.
            InitializeComponent()
            ' Add any initialization after the InitializeComponent() call.
            m_accountiD = AccountID
        End If
    End Sub

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        Dim accountStartIndex As Int32
        ProgressBar1.Visibility = Visibility.Hidden
        readSpecialDiscount()
        ' A kept page only refreshes the balance for its stored account and skips all the setup
        ' below.
        If KeepAlive Then ' then carry on from where we left off
            getBalance(m_accountiD, "", True, 0)
        Else
            Try
                ' Kept at 0 until setup is done, so SelectionChanged events fired while controls
                ' are filled do not load tabs. If a step throws before it becomes 1, tab loading
                ' stays off.
                _dateLoadEnabled = 0
                lblPDFfilename.Visibility = Visibility.Hidden
                lblpdfFilepath.Visibility = Visibility.Hidden

                Dim regKey As RegistryKey
                ' A missing key leaves every control at its default. Each GetValue falls back to 0
                ' or "", so a partly written key still loads.
                regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
                If regKey Is Nothing Then
                Else
                    accountStartIndex = Convert.ToInt32(regKey.GetValue("accountID", 0))
                    chkAlwaysEmail.IsChecked = Convert.ToBoolean(regKey.GetValue("email", 0))
                    chkLoadAddress.IsChecked = Convert.ToBoolean(regKey.GetValue("importaddress", 0))
                    filePath = regKey.GetValue("filepath", "").ToString
                    chkCurrentOrderDisplayPrices.IsChecked = Convert.ToBoolean(regKey.GetValue("displayprices", 0))
                    chkPreview.IsChecked = Convert.ToBoolean(regKey.GetValue("preview", 0))
                    chkMonthInterval.IsChecked = Convert.ToBoolean(regKey.GetValue("month", 0))
                    cmbOrderStatusSelect.SelectedIndex = Convert.ToInt32(regKey.GetValue("catalog", 0))
                    regKey.Close()
                End If

                ' tableSchemas must run before readData so that dtLines has its columns when saved
                ' rows are read. loadOEStat99 must run before getSearchIndex, which counts the
                ' combo items bound to dtSearchHistory.
                tableSchemas()
                statBarSettings()
                loadOEStat99()
                loadTemplateIndex()
                If filePath.Length = 0 Then filePath = filepaths.SalesOrderStatus
                lblpdfFilepath.Text = filePath

                setDateFormat()
                DatePickerTransaction.SelectedDate = Now()

                _headerTable.MinimumCapacity = 1
                _dateLoadEnabled = 1
                ' A positive ID loads that account, and a negative one (the CRM caller) loads with
                ' 0. With 0 and a non-empty history, the first history entry's AccountNo is used,
                ' otherwise 0.
                If m_accountiD > 0 Then
                    getHdrPlus(m_accountiD, m_accountiD.ToString, 0)
                ElseIf m_accountiD < 0 Then 'call from crm
                    getHdrPlus(0, "", 0)
                ElseIf getSearchIndex() = 0 Then
                    getHdrPlus(Convert.ToInt32(dtSearchHistory.Rows(0)("AccountNo")), "", 0)
                Else
                    getHdrPlus(0, "", 0)
                End If
                ' The saved preview lines are restored only when the page opens on the same
                ' account that was stored in the registry and preview is ticked.
                If m_accountiD = accountStartIndex AndAlso chkPreview.IsChecked Then
                    readData()
                End If
                If DataGridPreview.Items.Count > 0 Then
                    DataGridPreview.SelectedIndex = 0
                End If
            Catch ex As Exception
                WriteMsg(UnableToLoad(Title), ex, False)
            End Try
        End If
        cmbNewItem.Focus()
        ' Cleared so that a later load does a full setup unless something sets KeepAlive again.
        KeepAlive = False
    End Sub

    Private Sub IncremenetProgressBarDelegate()
        ProgressBar1.Value += 1
    End Sub

    Private Sub IncrementProgressBar()
        ' Invoke is synchronous, so the calling thread waits until the UI thread has run the
        ' increment. Background priority lets pending rendering run first, so the bar visibly
        ' moves.
        Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(AddressOf IncremenetProgressBarDelegate))
    End Sub

    Private Sub statBarSettings()
        _headerTable.MinimumCapacity = 1
        btnPickNow.ToolTip = "Ship Order Lines"
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        Dim helpWindow As New ManualWindow(UserManual.SalesIndex, WindowTitle)
        helpWindow.WindowStartupLocation = WindowStartupLocation.CenterScreen
        helpWindow.Show()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        ' With KeepAlive off, the navigation journal does not hold this instance, so going back
        ' creates a new page.
        KeepAlive = False
        Dim nd As NavigationService
        nd = NavigationService.GetNavigationService(Me)
        Dim order As New SoeMnpPage
        nd.Navigate(order)
    End Sub

    Private Sub btnSpecialDiscounts_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        Dim nd As NavigationService
        nd = NavigationService.GetNavigationService(Me)
        Dim specialDiscounts As New DiscountPage
        nd.Navigate(specialDiscounts)
    End Sub

    Private Sub btnVouchers_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        Dim nd As NavigationService
        nd = NavigationService.GetNavigationService(Me)
        Dim vouchersPage As New SalesVouchersPage(m_accountiD)
        nd.Navigate(vouchersPage)
    End Sub

    Private Sub readSpecialDiscount()
        ' Reads the discount percentage and ID into the two fields. The label shows the percentage
        ' with two decimals, so 12.5 appears as "12.50%", and it is grey when the percentage is 0.
        SalesSpecialDiscount(m_spDiscountPercentage, m_spDiscID)
        lblBtnSpecialDiscount.Text = m_spDiscountPercentage.ToString("N2") & "%"
        If m_spDiscountPercentage = 0 Then
            lblBtnSpecialDiscount.Foreground = Brushes.Gray
        Else
            lblBtnSpecialDiscount.Foreground = Brushes.DarkBlue
        End If
    End Sub

    Private Sub readData()
        Try
            ' The preview file is named after the page. When it is missing, the current lines are
            ' left as they are.
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData & "\" & Me.Name & ".xml") Then
                ' Cleared first so that rows read from the file replace the grid's lines instead
                ' of being added to them.
                dtLines.Clear()
                dtLines.ReadXml(filepaths.LocalUserProgramData & "\" & Me.Name & ".xml")
                setLineEditTextPositions()
                findTotalValue()
            End If
        Catch ex As Exception
            Dim userMsg As String = Title & ", Error  - unable to read saved preview file"
            WriteMsg(userMsg, ex, False)
        End Try
    End Sub

    Private Sub loadOEStat99()
        Try
            Dim strItem As String
            Dim tr As StreamReader
            cmbNewItem.Items.Clear()
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData & "\" & Me.Name & "_items_index99.txt") Then
                ' Opened with encoding detection on. Each line of the file becomes one entry in
                ' the new-item combo.
                tr = New StreamReader(filepaths.LocalUserProgramData & "\" & Me.Name & "_items_index99.txt", True)
                While tr.Peek <> -1
                    cmbNewItem.Items.Add(tr.ReadLine)
                End While
                tr.Close()
            End If
            dtSearchHistory.Clear()
            ' The columns are dropped and re-added on each call, so ReadXml always fills a table
            ' with exactly AccountNo and Name. SelectedValuePath then makes the combo's
            ' SelectedValue the account number.
            dtSearchHistory.Columns.Clear()
            dtSearchHistory.Columns.Add("AccountNo", GetType(Integer))
            dtSearchHistory.Columns.Add("Name", GetType(String))
            cmbSearchIndex.SelectedValuePath = "AccountNo"
            strItem = IO.Path.Combine(filepaths.LocalUserProgramData, Me.Name & "_search.xml")
            If My.Computer.FileSystem.FileExists(strItem) Then
                dtSearchHistory.ReadXml(strItem)
                cmbSearchIndex.ItemsSource = dtSearchHistory.DefaultView
            Else
                cmbSearchIndex.ItemsSource = dtSearchHistory.DefaultView
            End If
        Catch ex As Exception
            WriteMsg(UnableToReadSavedIndexFile(Title), ex, False)
        End Try
    End Sub

    Private Sub tableSchemas()
        dtLines.MinimumCapacity = 10
        ' dtLines lives as long as the page, so columns are added only on the first call. Later
        ' calls only rebind the grid.
        If dtLines.Columns.Count = 0 Then
            dtLines.Columns.Add("ItemNumber", GetType(String)).DefaultValue = ""
            dtLines.Columns.Add("Description", GetType(String)).DefaultValue = ""
            dtLines.Columns.Add("Quantity", GetType(Integer)).DefaultValue = 0
            dtLines.Columns.Add("UnitPrice", GetType(Decimal)).DefaultValue = 0
            dtLines.Columns.Add("ItemDiscount", GetType(Decimal)).DefaultValue = 0
            dtLines.Columns.Add("Unit", GetType(String)).DefaultValue = ""
            dtLines.Columns.Add("ContractNo", GetType(String)).DefaultValue = ""
            dtLines.Columns.Add("PriceType", GetType(String)).DefaultValue = ""
            dtLines.Columns.Add("WorkOrder", GetType(String)).DefaultValue = ""
            ' The four columns without a default hold DBNull in new rows until a value is set.
            dtLines.Columns.Add("OrderTypeID", GetType(Integer))
            dtLines.Columns.Add("LeadTime", GetType(Integer)).DefaultValue = 2
            dtLines.Columns.Add("uomID", GetType(Integer))
            dtLines.Columns.Add("uomMultiple", GetType(Decimal))
            dtLines.Columns.Add("CurrencySymbol", GetType(String))

        End If
        DataGridPreview.ItemsSource = dtLines.DefaultView
    End Sub

    Private Function getSearchIndex() As Integer
        ' Returns 0, the index of the first history entry, when the search combo has items, and -1
        ' when it is empty.
        If cmbSearchIndex.Items.Count > 0 Then
            Return 0
        Else
            Return -1
        End If
    End Function

    Private Sub TabControl1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' SelectionChanged also bubbles up from combos and grids inside the tabs, so only changes
        ' raised by the TabControl itself are handled. Handled then stops any further bubbling.
        If e.OriginalSource IsNot TabControl1 Then Exit Sub
        If _dateLoadEnabled = 0 Then Exit Sub
        TabControl1.Focus()
        Dim selectedItem As TabItem
        selectedItem = CType(TabControl1.SelectedItem, TabItem)
        loadPage(selectedItem.Name)
        e.Handled = True
    End Sub

    Private Sub loadPage(tabname As String)
        If _dateLoadEnabled = 0 Then Exit Sub
        lblPDFfilename.Visibility = Visibility.Collapsed
        lblpdfFilepath.Visibility = Visibility.Collapsed
        ' Tabs are matched by their TabItem Name. With Option Compare Text, a name that differs
        ' only in case still matches.
        If tabname = "TabPageCustomerDetails" Then
            ' The header counts as found only when exactly one row was loaded. No rows or several
            ' rows both report not found.
            If _headerTable.Rows.Count = 1 Then
                lblStatus.Text = RecordFound
            Else
                lblStatus.Text = RecordNotFound
            End If
        ElseIf tabname = "TabPageOrderPreview" Then
            ' A disabled confirm button is taken to mean the transaction has already been saved,
            ' so the price-type lookup is skipped.
            If btnConfirmWorkOrder.IsEnabled = False Then
                lblStatus.Text = TransactionSaved()
                Exit Sub
            End If
            If _headerTable.Rows.Count = 1 Then
                lblStatus.Text = getPriceType(Convert.ToInt32(_headerTable.Rows(0)("TypeID")))
            Else
                lblStatus.Text = RecordNotFound
            End If
        ElseIf tabname = "TabPageQuote" Then
            quotationsIndex()
        ElseIf tabname = "TabPageCurrentOrders" Then
            lblPDFfilename.Visibility = Visibility.Visible
            lblpdfFilepath.Visibility = Visibility.Visible
            loadAckLines()
        ElseIf tabname = "TabPageOrderHistory" Then
            fromDate = Now
            tillDate = Now
            loadMonthlySales()
        ElseIf tabname = "TabPageContactLog" Then
            loadMonthlyContact()
        End If
        KeepAlive = False
    End Sub

    Private Sub runNavigateCustomerPurchasingAddressMouseUp(sender As Object, e As Input.MouseButtonEventArgs)
        Dim prvAddress As New AddressEditWindow
        ' Centres the dialog on the primary screen using its set size. For example, a
        ' 1080-pixel-high screen and a 600-pixel window give Top = 240.
        prvAddress.Top = (SystemParameters.PrimaryScreenHeight - prvAddress.Height) / 2
        prvAddress.Left = (SystemParameters.PrimaryScreenWidth - prvAddress.Width) / 2
        prvAddress.AdrIndex = _toAddressIndex
        prvAddress.m_AccountID = m_accountiD
        prvAddress.m_AccountName = txtAccountName.Text
        prvAddress.EntityType = gartara.ReportEnums.Source.Customer
        prvAddress.TypeID = gartara.ReportEnums.AddressTypes.Purchasing
        ' The dialog gets a copy, so its edits never reach _toAddressTable directly. Addresses are
        ' reloaded only when the dialog returns True and reports an update.
        prvAddress.dtAddresses = _toAddressTable.Copy
        If prvAddress.ShowDialog = True Then
            If prvAddress.isUpdated Then
                loadAddr()
            End If
        End If
    End Sub

    Private Sub MouseUp_DocumentFilePath(sender As Object, e As Input.MouseButtonEventArgs)
        Dim fdlg As New System.Windows.Forms.FolderBrowserDialog
        ' The current folder is preselected only if it still exists. Cancelling the dialog keeps
        ' the old path and label.
        If My.Computer.FileSystem.DirectoryExists(filePath) Then
            fdlg.SelectedPath = filePath
        End If
        If fdlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            filePath = fdlg.SelectedPath
            lblpdfFilepath.Text = filePath
        End If
    End Sub

End Class
