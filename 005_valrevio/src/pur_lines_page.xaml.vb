' Lists the purchase order lines of one supplier account and works them in one of two modes,
' chosen by the constructor flag. In one mode, lines waiting to be printed can be trimmed, moved
' to other suppliers and confirmed as a purchase order. In the other, printed lines can be edited,
' saved, deleted and reported as an order status PDF that can also be emailed. Page_Loaded reads
' saved preferences, loads the supplier record into dtIndex and then the lines into m_dtRecords,
' which the grid edits directly. Row states in m_dtRecords drive saving and the unsaved-changes
' prompt, so every load ends with AcceptChanges. Under Option Compare Text, every string
' comparison in this file ignores case, including the ContractNo and ItemNumber checks.
Option Compare Text
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation

Partial Public Class PurchaseLinesPage

    ''' <summary>
    ''' Load guard for cmbOrderType_SelectionChanged. Page_Loaded sets it to 0 while it builds the
    ''' page, and to 1 only after the first full load succeeds, so selection changes raised during
    ''' setup do not start a second load. If the load throws, it stays 0 and later order type
    ''' changes do not reload.
    ''' </summary>
    Private lf As Integer
    ''' <summary>
    ''' Supplier account record from Functions1.AccountBalance. Exactly one row means the account
    ''' was found. Readers check Rows.Count = 1 before using it, except printNewOrders, which relies
    ''' on readIndex having set m_accountID to -1 whenever the count is not 1.
    ''' </summary>
    Private dtIndex As New DataTable
    ''' <summary>
    ''' Supplier account whose lines are shown. readIndex replaces it with -1 when the account is
    ''' not found, and printNewOrders then refuses to continue.
    ''' </summary>
    Private m_accountID As Integer
    Private m_AccountIDTemp As Integer
    ''' <summary>
    ''' The lines bound to the grid. rlines replaces it on every load, and its DataRowState values
    ''' are what HasUpdatedRow and updateAll treat as unsaved edits.
    ''' </summary>
    Private m_dtRecords As New DataTable
    Private m_isPrintMode As Boolean = False
    ''' <summary>
    ''' Supplier addresses from loadAddr. adrTo indexes the row used for the supplier box and the
    ''' email recipient.
    ''' </summary>
    Private dtToAdr As New DataTable
    ''' <summary>
    ''' Folder for generated PDFs, kept in the registry between sessions. It falls back to
    ''' filepaths.PurchaseStatus when empty or missing.
    ''' </summary>
    Private filePath As String = ""
    ''' <summary>
    ''' Path of the last PDF written by OrderStatusPDF. It stays empty until one is made, and the
    ''' PDF link and email both use it.
    ''' </summary>
    Private fullPath As String = ""

    ''' <summary>
    ''' Company addresses, copied from AttributeCache only once per page instance, then reused by
    ''' later PDF runs.
    ''' </summary>
    Private dtCmpAdr As New DataTable
    ''' <summary>
    ''' adrFr and adrTo hold -1 until the PDF button finds a matching address row; validateAddresses
    ''' refuses to continue while either is -1.
    ''' </summary>
    Private adrFr As Integer = -1
    Private adrTo As Integer = -1
    ''' <summary>
    ''' These three filters go unchanged to poLinesLoad. m_OptionalDSLine also controls how
    ''' readAdrDetails picks the ship-to name and which entity type the address dialog edits.
    ''' </summary>
    Private m_OptionalAddressIDFilter As Integer
    Private m_OptionalShipMethodIDFilter As Integer
    Private m_OptionalDSLine As Integer
    ''' <summary>
    ''' Kept so Page_UnLoaded removes the Navigating handler from the same service instance it was
    ''' added to.
    ''' </summary>
    Private m_navigationService As System.Windows.Navigation.NavigationService
    ''' <summary>
    ''' Set by the line and item drill-down links so leaving for those pages skips the
    ''' unsaved-changes prompt. Page_Loaded clears it again on return.
    ''' </summary>
    Private m_LinkPageNavigated As Boolean
    ''' <summary>
    ''' Specification lines and catalog text from getDocPlus, read row by row while the PDF table is
    ''' drawn.
    ''' </summary>
    Private dtSpec As New DataTable
    Private dtCatalog As New DataTable
    ''' <summary>
    ''' Ship-to name and account default to this company's own settings. readAdrDetails replaces
    ''' them when the address row belongs to a customer, and the address edit dialog receives them.
    ''' </summary>
    Private m_AccountnameShipTo As String = My.Settings.AccountName
    Private m_AccountIdShipTo = My.Settings.AccountID
    ''' <summary>
    ''' AccountID selects the supplier, isPrintMode picks the printed or to-print layout, and the
    ''' three optional values filter the server load. All of them are only stored here; Page_Loaded
    ''' does the loading.
    ''' </summary>
    Public Sub New(ByVal AccountID As Integer, ByVal isPrintMode As Boolean, _
                   ByVal OptionalAddressIDFilter As Integer, ByVal OptionalShipMethodIDFilter As Integer, _
                    ByVal OptionaldsLine As Integer)

        m_accountID = AccountID
        m_AccountIDTemp = AccountID
        m_isPrintMode = isPrintMode
        m_OptionalAddressIDFilter = OptionalAddressIDFilter
        m_OptionalShipMethodIDFilter = OptionalShipMethodIDFilter
        m_OptionalDSLine = OptionaldsLine
        ' This call is required by the designer.
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Runs on every load, including a return through back navigation. When a drill-down link has
    ''' set KeepAlive, the same instance comes back and the data load is skipped, so the grid and
    ''' its pending edits survive the trip.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        ProgressBar1.Visibility = Windows.Visibility.Hidden
        statBarSettings()
        m_LinkPageNavigated = False
        ' lf is reset first so that combo changes raised by the preference and data setup below do
        ' not call rlines early.
        If Not Me.KeepAlive Then
            lf = 0
            Try
                loadShipMethods()

                ' Reads the values saveIndexes wrote as strings such as "True" or "2". Defaults
                ' apply for missing values: email off, line numbers shown, detail level 0.
                Dim rk As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Me.Name, True)
                If rk IsNot Nothing Then
                    chkAlwaysEmail.IsChecked = Convert.ToBoolean(rk.GetValue("email", 0))
                    filePath = rk.GetValue("filepath", "")
                    chkDisplayLineNos.IsChecked = Convert.ToBoolean(rk.GetValue("lineno", 1))
                    cmbOrderStatusSelect.SelectedIndex = Convert.ToInt32(rk.GetValue("catalog", 0))
                    rk.Close()
                End If
                If filePath = "" Then
                    filePath = filepaths.PurchaseStatus()
                End If
                lblpdfFilepath.Text = filePath
                ' indexBinding must run before rlines, because rlines takes the currency symbol
                ' from dtIndex and passes on m_accountID, which readIndex may have changed to -1.
                indexBinding()
                rlines()
                lf = 1
            Catch ex As Exception
                ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title), ex, False)
            End Try
        End If
        ' Only printed lines can be edited and saved, so only that mode guards navigation. The
        ' handler is added on each load and removed on each unload, which keeps one subscription.
        If m_isPrintMode Then
            m_navigationService = Me.NavigationService
            AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
        End If
    End Sub
    Private Sub IncremenetProgressBarDelegate()
        ProgressBar1.Value += 1
    End Sub
    ''' <summary>
    ''' Invoke at Background priority makes the dispatcher finish higher-priority work, such as
    ''' rendering, before the increment runs. That lets the bar repaint even though the caller is
    ''' blocking the UI thread.
    ''' </summary>
    Private Sub IncrementProgressBar()
        Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(AddressOf IncremenetProgressBarDelegate))
    End Sub
    ''' <summary>
    ''' Cancels navigation only when the user answers Cancel to the unsaved-changes prompt.
    ''' Drill-down links skip the prompt because the page is kept alive for their return.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        If Not m_LinkPageNavigated Then
            If HasUpdatedRow() = MessageBoxResult.Cancel Then
                e.Cancel = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' The first row in the Modified state triggers the prompt, and its answer is returned. With no
    ''' modified rows, or no rows at all, it returns OK. Added and deleted states are not counted,
    ''' and because rlines ends with AcceptChanges, only edits made in the grid count.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult
        If m_dtRecords.Rows.Count > 0 Then
            For index As Integer = 0 To m_dtRecords.Rows.Count - 1

                If m_dtRecords.Rows(index).RowState = DataRowState.Modified Then
                    Return MessageBox.Show(pelrirex.Strings1.ChangesHaveNotBeenSavedl(), Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
                End If
            Next
        End If
        Return MessageBoxResult.OK
    End Function
    ''' <summary>
    ''' The to-print layout offers Remove and Confirm Order and hides the status columns. The
    ''' printed layout offers Delete and Save All Changes. The PDF and email header follows the same
    ''' flag through setHeaderMode.
    ''' </summary>
    Private Sub statBarSettings()
        If Not m_isPrintMode Then
            Title = "Purchasing to Print"
            WindowTitle = "Purchasing to Print"
            btnDeleteOrderLine.Visibility = Windows.Visibility.Collapsed
            btnRemovePrint.Visibility = Windows.Visibility.Visible
            rect2.Stroke = Brushes.LightGray
            toolBarConfirmOrder.Visibility = Windows.Visibility.Visible
            AcknowledgedColumn.Visibility = Windows.Visibility.Collapsed
            StatusIDColumn.Visibility = Windows.Visibility.Collapsed
            btnConfirmWorkOrder.ToolTip = "Go to step 2 - save as purchase order"
            txtBtnUpdateAll.Text = "Confirm Order"
        Else
            Title = "Purchasing Printed"
            WindowTitle = "Purchasing Printed"
            btnDeleteOrderLine.Visibility = Windows.Visibility.Visible
            btnRemovePrint.Visibility = Windows.Visibility.Collapsed

            AcknowledgedColumn.Visibility = Windows.Visibility.Visible
            StatusIDColumn.Visibility = Windows.Visibility.Visible
            btnConfirmWorkOrder.ToolTip = "Save All Changes"
            txtBtnUpdateAll.Text = "Save All Changes"
        End If
        setHeaderMode(m_isPrintMode)
    End Sub
    ''' <summary>
    ''' Shows the line-number option, ship-to address, PDF folder and file labels, and the PDF and
    ''' email controls only when isHeader is True; otherwise all of them are collapsed.
    ''' </summary>
    Private Sub setHeaderMode(ByVal isHeader As Boolean)


        If Not isHeader Then
            chkDisplayLineNos.Visibility = Windows.Visibility.Collapsed
            txtAddress.Visibility = Windows.Visibility.Collapsed
            imgShippingAddress.Visibility = Windows.Visibility.Collapsed
            lblpdfFilepath.Visibility = Windows.Visibility.Collapsed
            lblPDFfilename.Visibility = Windows.Visibility.Collapsed
            btnPDFOrderStatus.Visibility = Windows.Visibility.Collapsed
            btneMail.Visibility = Windows.Visibility.Collapsed
            chkAlwaysEmail.Visibility = Windows.Visibility.Collapsed
        Else
            chkDisplayLineNos.Visibility = Windows.Visibility.Visible
            txtAddress.Visibility = Windows.Visibility.Visible
            imgShippingAddress.Visibility = Windows.Visibility.Visible
            lblpdfFilepath.Visibility = Windows.Visibility.Visible
            lblPDFfilename.Visibility = Windows.Visibility.Visible
            btnPDFOrderStatus.Visibility = Windows.Visibility.Visible
            btneMail.Visibility = Windows.Visibility.Visible
            chkAlwaysEmail.Visibility = Windows.Visibility.Visible
        End If
    End Sub
    ''' <summary>
    ''' Shuts down the whole application, not just this page.
    ''' </summary>
    Private Sub mnuExit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub

    Private Sub mnuAdminHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim dlgAbout As New frmAbout
        dlgAbout.Show()
    End Sub
    Private Sub btnHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim window As New ManualWindow(UserManual.PurchasingIndex, WindowTitle)
        window.WindowStartupLocation = WindowStartupLocation.CenterScreen
        window.Show()
    End Sub
    ''' <summary>
    ''' Goes back when there is navigation history; otherwise it opens the dashboard in this page's
    ''' navigation host.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim nav As System.Windows.Navigation.NavigationService
            nav = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
            Dim newPage As New DashboardPage
            nav.Navigate(newPage)
        End If
    End Sub

    ''' <summary>
    ''' Works on a copy, so the Hidden mappings set for export, clipboard and printing never reach
    ''' the grid's own table. The copy still carries the row data and column errors.
    ''' </summary>
    Private Function getPrintableTable() As DataTable
        Dim dt As New DataTable
        dt = m_dtRecords.Copy
        dt.Columns("JobNoID").ColumnMapping = MappingType.Hidden
        dt.Columns("StatusID").ColumnMapping = MappingType.Hidden
        dt.Columns("OrderSourceID").ColumnMapping = MappingType.Hidden
        dt.Columns("AccountNo").ColumnMapping = MappingType.Hidden
        dt.Columns("NonStock").ColumnMapping = MappingType.Hidden
        dt.Columns("uomID").ColumnMapping = MappingType.Hidden
        dt.Columns("uomMultiple").ColumnMapping = MappingType.Hidden
        dt.Columns("dsLine").ColumnMapping = MappingType.Hidden
        dt.Columns("Quantity").ColumnMapping = MappingType.Hidden
        Return dt
    End Function


    Private Sub btnExcelDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim excel As New ExcelPrintData
        excel.CopyToExcel(getPrintableTable, "")
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Clipboard.SetDataObject(Strings2.TableToString(getPrintableTable, True), True)
    End Sub

    ''' <summary>
    ''' The ContractNo column is hidden in the printout when every line has it empty or null, the
    ''' same rule displayContractColumn applies to the grid.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim print As New PrintGrids
        print.SourceTable = getPrintableTable.Copy
        Dim hasContractNo As Boolean = False
        For ctr As Integer = 0 To print.SourceTable.Rows.Count - 1
            If print.SourceTable.Rows(ctr)("ContractNo").ToString <> "" Then hasContractNo = True
        Next
        If Not hasContractNo Then
            print.SourceTable.Columns("ContractNo").ColumnMapping = MappingType.Hidden
        End If
        print.PrintDatatable(Title, txtAccountName.Text, "Subtotal " + txtNet.Text, txtCaptionText.Text, True, True)
    End Sub


    ''' <summary>
    ''' In print mode, binds the ship method list, preselects the optional ship method filter and
    ''' shows the detail-level selector. In the other mode, hides every ship method control and
    ''' shows the order type filter instead. On error it logs and returns before the combo
    ''' validation below.
    ''' </summary>
    Private Sub loadShipMethods()
        '
        '   cmbDefaultShipMethod
        '
        Try
            If m_isPrintMode Then
                cmbShipMethod.DisplayMemberPath = "ShipMethod"
                cmbShipMethod.SelectedValuePath = "ShipMethodID"
                cmbShipMethod.ItemsSource = Functions1.ShipMethods().DefaultView
                lblShipMethod.Text = CLabels.ShipMethod()
                cmbOrderType.Visibility = Windows.Visibility.Collapsed
                cmbOrderStatusSelect.Visibility = Windows.Visibility.Visible
                cmbShipMethod.SelectedValue = m_OptionalShipMethodIDFilter
            Else
                lblShipMethod.Visibility = Windows.Visibility.Collapsed
                cmbShipMethod.Visibility = Windows.Visibility.Collapsed
                btnUpdateShipMethod.Visibility = Windows.Visibility.Collapsed
                sepShipMethod.Visibility = Windows.Visibility.Collapsed
                cmbOrderType.Visibility = Windows.Visibility.Visible
                cmbOrderStatusSelect.Visibility = Windows.Visibility.Collapsed
            End If
        Catch ex As Exception
            Dim strMessage As String = Title + " , Error  - unable to read attributes "
            ErrorLog.WriteMsg(strMessage, ex, False)
            Exit Sub
        End Try
        ControlValidations.cmbSelected(cmbShipMethod)
    End Sub
    Private Sub cmbDefaultShipMethod_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ControlValidations.cmbSelected(cmbShipMethod)
        e.Handled = True
    End Sub
    Private Sub btnUpdateShipMethod_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ModifyShipMethod()
    End Sub
    ''' <summary>
    ''' Sends the JobNoID of every line now in m_dtRecords, after the order type filter, not just
    ''' the selected one, and applies the chosen ship method to all of them. A server count of zero
    ''' is reported as a failed transaction. The grid rows are not reloaded afterwards.
    ''' </summary>
    Private Sub ModifyShipMethod()
        Try
            If cmbShipMethod.SelectedIndex < 0 Then Exit Sub
            ' list of changed jobNos
            Dim dtJobNos As New DataTable("orderlines")
            dtJobNos.Columns.Add("JobNoID", GetType(Integer))
            For ctr As Integer = 0 To m_dtRecords.Rows.Count - 1
                dtJobNos.Rows.Add(m_dtRecords.Rows(ctr)("JobNoID"))
            Next
            dtJobNos.AcceptChanges()

            Me.Cursor = Cursors.Wait
            ' update shipMethod
            Dim rows As Integer
            Dim opChannel As gartara.IOperations
            opChannel = globals2.ChannelFactoryOp.CreateChannel()
            rows = opChannel.poLinesUpdateShipMethodID(dtJobNos, CInt(cmbShipMethod.SelectedValue), My.Settings.UserID, globals1.m_UserS)
            CType(opChannel, System.ServiceModel.Channels.IChannel).Close()

            If rows = 0 Then
                txtCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer()
                Exit Sub
            End If

            txtCaptionText.Text = pelrirex.Strings1.RecordUpdated()
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToUpdateRecord(Title), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Reloads from the server on each order type change, but only after the first full load has
    ''' set lf to 1.
    ''' </summary>
    Private Sub cmbOrderType_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        rlines()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Index 0 keeps every row. Index 1 keeps OrderSourceID 100 and disables stock reservation.
    ''' Index 2 keeps OrderSourceID 200 and above. For example, sources 100, 150 and 250 give three
    ''' rows, one row and one row; a source of 150 appears only under index 0. Any other index
    ''' leaves an empty table with the right columns.
    ''' </summary>
    Private Sub filterOrderTypes(ByVal dt As DataTable)
        m_dtRecords.Clear()
        m_dtRecords = dt.Clone()
        btnStockOrder.IsEnabled = True
        If cmbOrderType.SelectedIndex = 0 Then ' All
            btnStockOrder.IsEnabled = True
            m_dtRecords = dt.Copy
        ElseIf cmbOrderType.SelectedIndex = 1 Then ' Stock Order
            btnStockOrder.IsEnabled = False
            For Each dr As DataRow In dt.Rows
                If dr("OrderSourceID") = 100 Then
                    m_dtRecords.ImportRow(dr)
                End If
            Next
        ElseIf cmbOrderType.SelectedIndex = 2 Then ' Work Orders
            For Each dr As DataRow In dt.Rows
                If dr("OrderSourceID") >= 200 Then
                    m_dtRecords.ImportRow(dr)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Loads the supplier record and shows it. Returns False after logging when the lookup throws,
    ''' which leaves dtIndex as it was.
    ''' </summary>
    Private Function indexBinding() As Boolean
        Dim strMessage As String = ""
        Try
            dtIndex = Functions1.AccountBalance(gartara.ReportEnums.Source.Supplier, CStr(m_accountID), "")
            readIndex()
        Catch ex As Exception
            strMessage = Title + " , Error  - unable to read account index  "
            ErrorLog.WriteMsg(strMessage, ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' With exactly one row, shows the account number and name, and marks inactive accounts in
    ''' yellow with a suffix. Otherwise, shows "account not found" with help text and sets
    ''' m_accountID to -1 after displaying it, with an incoming -1 shown as 0. For example, account
    ''' 0 shows "0" and then becomes -1.
    ''' </summary>
    Private Sub readIndex()
        txtHelpFile.Text = ""
        If dtIndex.Rows.Count = 1 Then
            txtAccountName.Background = Brushes.White
            txtAccountID.Text = m_accountID.ToString
            txtAccountName.Text = CStr(dtIndex.Rows(0)("AccountName"))
            If CBool(dtIndex.Rows(0)("IsActive")) Then
                txtAccountID.Background = Brushes.White
                txtAccountID.ToolTip = "Account No"
            Else
                txtAccountID.Background = Brushes.Yellow
                txtAccountID.ToolTip = "Account No inactive"
                txtAccountName.Text = txtAccountName.Text + "  * InActive*"
            End If
        Else
            If m_accountID = -1 Then m_accountID = 0
            txtAccountID.Text = m_accountID.ToString
            txtAccountName.Background = Brushes.Yellow
            txtAccountName.Text = "account not found"
            txtHelpFile.Text = " Use 'Change Supplier' to add a supplier to each item. You can also set the supplier as default."
            m_accountID = -1
        End If

    End Sub
    ''' <summary>
    ''' Setting KeepAlive keeps this instance in the journal, so returning skips the reload in
    ''' Page_Loaded. The dark red colour marks the link as visited.
    ''' </summary>
    Private Sub MouseUp_NavAccount(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        Me.KeepAlive = True
        Dim window As New AccountPage("PL", m_accountID)
        txtAccountID.Foreground = Brushes.DarkRed
        NavigationService.Navigate(window)
    End Sub
    Private Sub MouseUp_HyperLinkBankAccountIDTransactions(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim txtBlock As TextBlock = e.Source
        Me.KeepAlive = True
        Dim nav As System.Windows.Navigation.NavigationService
        nav = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim newPage As New AccountTransactionsPage("PL", m_accountID)
        nav.Navigate(newPage)
        txtBlock.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(sender As System.Object, e As System.Windows.Input.MouseEventArgs)
        Dim txtBlock As TextBlock = e.Source
        txtBlock.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As System.Object, e As System.Windows.Input.MouseEventArgs)
        Dim txtBlock As TextBlock = e.Source
        txtBlock.TextDecorations = Nothing
    End Sub
    ''' <summary>
    ''' Opens the order page for the selected grid row's JobNoID. The flag set first makes the
    ''' Navigating handler skip the unsaved-changes prompt, since the kept-alive page still holds
    ''' the edits.
    ''' </summary>
    Private Sub MouseUp_HyperLinkLineNo(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        m_LinkPageNavigated = True
        Dim txtBlock As TextBlock = e.Source
        Dim rowTrans As DataRowView = dg1.SelectedItem
        Dim nav As System.Windows.Navigation.NavigationService
        nav = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Me.KeepAlive = True
        Dim newPage As New ProdItemOrderPage(0, rowTrans("JobNoID"))
        nav.Navigate(newPage)
        txtBlock.Foreground = Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' Opens item details for the clicked item number, using the same prompt bypass and KeepAlive
    ''' as the line link.
    ''' </summary>
    Private Sub MouseUp_HyperLinkItemNumber(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        m_LinkPageNavigated = True
        Dim txtBlock As TextBlock = e.Source
        Dim nav As System.Windows.Navigation.NavigationService
        nav = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Me.KeepAlive = True
        Dim newPage As New ItemDetailsPage(txtBlock.Text)
        nav.Navigate(newPage)
        txtBlock.Foreground = Brushes.DarkRed
    End Sub
    ''' <summary>
    ''' Keeps the "Row n of m" indicator in step with the grid selection.
    ''' </summary>
    Private Sub dg1_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        BindIndex()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Moves the selection up one row, stopping at the first row; with no rows it does nothing.
    ''' </summary>
    Private Sub btnPreviousPrint_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        If dg1.Items.Count > 0 Then
            If dg1.SelectedIndex >= 1 Then
                dg1.SelectedIndex -= 1
            End If
        End If
    End Sub
    Private Sub btnNextPrint_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        MovePreviewNext()
    End Sub
    ''' <summary>
    ''' Moves the selection down one row, stopping at the last row.
    ''' </summary>
    Private Sub MovePreviewNext()
        If dg1.Items.Count > 0 Then
            If dg1.SelectedIndex < dg1.Items.Count - 1 Then
                dg1.SelectedIndex += 1
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clears the KeepAlive set by earlier links, then reloads with the current filters. Any
    ''' unsaved grid edits are discarded.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.KeepAlive = False
        rlines()
    End Sub
    ''' <summary>
    ''' Loads lines from the server, with the address in an optional second table, and applies the
    ''' order type filter. It then adds a hidden CurrencySymbol column filled from the supplier's
    ''' currency, or the default setting when the supplier was not found, and binds the result to
    ''' the grid with the first row selected.
    ''' </summary>
    Private Sub rlines()

        Try
            Dim ds As New DataSet
            Dim opChannel As gartara.IOperations
            opChannel = globals2.ChannelFactoryOp.CreateChannel()
            ds = opChannel.poLinesLoad(m_accountID, m_isPrintMode, m_OptionalAddressIDFilter, m_OptionalShipMethodIDFilter, m_OptionalDSLine, My.Settings.UserID, globals1.m_UserS)
            CType(opChannel, System.ServiceModel.Channels.IChannel).Close()
            ' Only a two-table result carries a ship-to address; otherwise the address shown from
            ' an earlier load is kept.
            If ds.Tables.Count = 2 Then
                readAdrDetails(ds.Tables(1), m_OptionalDSLine)
            End If
            filterOrderTypes(ds.Tables(0))
            m_dtRecords.TableName = "order_lines"

            If Not m_dtRecords.Columns.Contains("CurrencySymbol") Then
                m_dtRecords.Columns.Add("CurrencySymbol", GetType(String))
            End If
            m_dtRecords.Columns("CurrencySymbol").ColumnMapping = MappingType.Hidden
            Dim strCurrencySymbol As String = My.Settings.CurrencySymbol
            If dtIndex.Rows.Count = 1 Then
                strCurrencySymbol = CStr(dtIndex.Rows(0)("CurrencySymbol"))
            End If
            For ctr As Integer = 0 To m_dtRecords.Rows.Count - 1
                m_dtRecords.Rows(ctr)("CurrencySymbol") = strCurrencySymbol
            Next

            ' The to-print layout has no use for acknowledgement or status, so those columns are
            ' hidden in the table as well as in the grid.
            If Not m_isPrintMode Then
                m_dtRecords.Columns("Acknowledged").ColumnMapping = MappingType.Hidden
                m_dtRecords.Columns("Status").ColumnMapping = MappingType.Hidden
            End If
            displayContractColumn()
            dg1.ItemsSource = m_dtRecords.DefaultView
            If dg1.Items.Count > 0 Then
                dg1.SelectedIndex = 0
            End If

            ' Writing CurrencySymbol into every row above marked each one Modified. AcceptChanges
            ' returns them to Unchanged so HasUpdatedRow and updateAll see only real grid edits.
            setCaptionText()
            m_dtRecords.AcceptChanges()
            m_dtRecords.AcceptChanges()
        Catch ex As Exception
            Dim strMessage As String = Title + " , Error  - unable to load order lines"
            ErrorLog.WriteMsg(strMessage, ex, False)
        End Try
    End Sub

    Private Sub readAdrDetails(ByVal dt As DataTable, ByVal dsLine As Integer)
        txtAddress.Inlines.Clear()
        txtAddress.Tag = ""
        If dt.Rows.Count = 0 Then
            txtAddress.Text = pelrirex.Strings1.AddressNotfound()
            Exit Sub
        End If
        ' The name and account reset to this company's own settings on every call, so a customer
        ' name from an earlier load does not carry over.
        m_AccountnameShipTo = My.Settings.AccountName
        Dim strAccountName As String = My.Settings.AccountName
        m_AccountIdShipTo = My.Settings.AccountID
        Dim strContact As String = dt.Rows(0)("Contact").ToString
        Dim dtCustomer As DataTable

        ' dsLine 1 forces the address row's own Name to be used. dsLine 2 looks up the customer
        ' account named in the row and uses its name and id. Other values keep the company name
        ' unless the row's UseName is already set.
        If dsLine = 1 Then
            dt.Rows(0)("UseName") = True
        ElseIf dsLine = 2 Then
            dtCustomer = Functions1.AccountBalance(gartara.ReportEnums.Source.Customer, CStr(dt.Rows(0)("AccountID")), "")
            strAccountName = CStr(dtCustomer.Rows(0)("AccountName"))
            m_AccountnameShipTo = CStr(dtCustomer.Rows(0)("AccountName"))
            m_AccountIdShipTo = dt.Rows(0)("AccountID")
        End If

        If CBool(dt.Rows(0)("UseName")) Then strAccountName = dt.Rows(0)("Name")
        Dim contact As Run
        If strContact.Length > 0 Then
            contact = New Run(strContact + " ")
            txtAddress.Inlines.Add(contact)
        End If
        Dim strName As Run = New Run(strAccountName + "   ")
        strName.FontWeight = FontWeights.DemiBold
        Dim strAddress As Run = New Run(dt.Rows(0)("Street").ToString() + " " + dt.Rows(0)("Line2").ToString + " " + dt.Rows(0)("Line3").ToString + " " + dt.Rows(0)("PostCode").ToString + " " + dt.Rows(0)("Country").ToString())

        txtAddress.Inlines.Add(strName)
        txtAddress.Inlines.Add(strAddress)

        ' The Tag holds the formatted address that the PDF prints in the ship-to box. When no
        ' address row is found the Tag stays empty, and when the load returns no address table
        ' it is never set; either way that box is printed blank.
        txtAddress.Tag = Addresses.AddressString(dt, strAccountName, 0, False)
    End Sub
    ''' <summary>
    ''' Does nothing while the company account setting is 0. Otherwise it opens the address editor,
    ''' centred on the primary screen, for the address filter passed to the constructor. Entity type
    ''' 1 is used for dsLine values below 2 and type 3 otherwise.
    ''' </summary>
    Private Sub MouseUp_NavShipAddressID(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        If My.Settings.AccountID = 0 Then Exit Sub
        Dim dlg As New AddressEditWindow
        dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
        dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2
        dlg.m_AccountID = m_AccountIdShipTo
        dlg.m_AccountName = m_AccountnameShipTo
        dlg.AdrIndex = -1
        dlg.m_AddressID = m_OptionalAddressIDFilter
        If m_OptionalDSLine < 2 Then
            dlg.EntityType = 1
        Else
            dlg.EntityType = 3
        End If
        dlg.TypeID = 4
        If dlg.ShowDialog() = True Then
            If dlg.isUpdated Then
            End If
        End If
    End Sub
    ''' <summary>
    ''' Shows the ContractNo column when at least one line has a non-empty value; a null value reads
    ''' as empty through ToString.
    ''' </summary>
    Private Sub displayContractColumn()
        Dim blnHasContractNo As Boolean = False
        For ctr As Integer = 0 To m_dtRecords.Rows.Count - 1
            If m_dtRecords.Rows(ctr)("ContractNo").ToString <> "" Then blnHasContractNo = True
        Next
        If blnHasContractNo Then
            ContractNoColumn.Visibility = Windows.Visibility.Visible
        Else
            ContractNoColumn.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub
    ''' <summary>
    ''' Key.Enter and Key.Return are the same WPF key, so any Enter press recomputes the net total
    ''' and count.
    ''' </summary>
    Private Sub refreshEntry_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            setCaptionText()
        End If
    End Sub

    ''' <summary>
    ''' Shows the net total with the supplier's currency symbol, or the default one, for example "$"
    ''' and 42.5 giving "$42.50". It then shows the record count and refreshes the row indicator.
    ''' The count includes deleted lines, which stay in the table with starred numbers.
    ''' </summary>
    Private Sub setCaptionText()
        Dim strCurrency As String
        If dtIndex.Rows.Count = 1 Then
            strCurrency = CStr(dtIndex.Rows(0)("CurrencySymbol"))
        Else
            strCurrency = My.Settings.CurrencySymbol
        End If
        txtNet.Text = strCurrency + getNetValue.ToString("N2")
        txtCaptionText.Text = pelrirex.Strings1.RecordsFound(m_dtRecords.Rows.Count)
        BindIndex()
    End Sub
    ''' <summary>
    ''' Sums price times PO quantity over every row of m_dtRecords, including lines deleted on the
    ''' server, which stay in the table.
    ''' </summary>
    Private Function getNetValue() As Decimal
        Dim net As Decimal
        For index As Integer = 0 To m_dtRecords.Rows.Count - 1
            ' A null price adds nothing and is left null in the row, so validate still flags the
            ' line as having no price. Example: lines of 3 × 10.00 and 5 × 2.50 give a net of
            ' 42.50.
            If IsDBNull(m_dtRecords.Rows(index)("POUnitPrice")) Then Continue For
            net += m_dtRecords.Rows(index)("POUnitPrice") * m_dtRecords.Rows(index)("POQuantity")
        Next
        Return net
    End Function
    ''' <summary>
    ''' Shows the one-based position, for example "Row 3 of 10". With nothing selected the index is
    ''' -1, giving "Row 0 of 10".
    ''' </summary>
    Private Sub BindIndex()
        Dim iIndex As Integer = dg1.SelectedIndex
        lblPrintRow.Text = "Row " + (iIndex + 1).ToString + " of " + m_dtRecords.Rows.Count.ToString
    End Sub
    ''' <summary>
    ''' Deletes the selected line on the server after confirmation. A count of zero means the server
    ''' made no change. The row stays in the grid with its line number wrapped in asterisks, for
    ''' example "12" becomes "*12*".
    ''' </summary>
    Private Sub btnDeleteOrderLine_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If m_dtRecords.Rows.Count = 0 Then Exit Sub
        If dg1.SelectedIndex < 0 Then Exit Sub
        Dim strAnswer As String = MessageBox.Show("Delete Line?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If strAnswer = MessageBoxResult.OK Then
            Try
                Me.Cursor = Cursors.Wait
                Dim rowTrans As DataRowView = dg1.SelectedItem
                Dim lineNo As String = rowTrans("LineNo")
                Dim opChannel As gartara.IOperations
                opChannel = globals2.ChannelFactoryOp.CreateChannel()
                Dim rows As Integer = opChannel.deleteJobNo(rowTrans("JobNoID"), My.Settings.UserID, globals1.m_UserS)
                CType(opChannel, System.ServiceModel.Channels.IChannel).Close()
                Me.Cursor = Cursors.Arrow
                If rows = 0 Then
                    txtCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer()
                    Exit Sub
                End If
                txtCaptionText.Text = pelrirex.Strings1.RecordDeleted(lineNo)
                ' AcceptChanges right after the marker edit keeps the starred row from counting as
                ' an unsaved change in HasUpdatedRow or updateAll.
                rowTrans("LineNo") = "*" + rowTrans("LineNo") + "*"
                With rowTrans.Row
                    .AcceptChanges()
                End With
                setCaptionText()
            Catch ex As Exception
                ErrorLog.WriteMsg(pelrirex.StringsE.UnableToDelete(Me.Title), ex, False)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Removes the selected line from the to-print list on this page only; there is no server call.
    ''' AcceptChanges drops the row from the table for good. The selection then moves to the
    ''' previous row, for example from index 3 to 2, or to the new first row when index 0 was
    ''' removed.
    ''' </summary>
    Private Sub btnRemovePrint_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim index As Integer = dg1.SelectedIndex
        If index < 0 Then Exit Sub
        Dim rowTrans As DataRowView = dg1.SelectedItem
        rowTrans.Delete()
        m_dtRecords.AcceptChanges()

        If index > 0 Then index -= 1
        If dg1.Items.Count > 0 Then
            dg1.SelectedIndex = index
        End If
        setCaptionText()
    End Sub
    ''' <summary>
    ''' Saves one row through poLineUpdate, passing the page mode with the row's values. Text in
    ''' Acknowledged that parses as a date is rewritten in the display format and stored back into
    ''' the row; any other text is sent as typed. Returns False on a server refusal or an exception,
    ''' and updateAll stops at the first False.
    ''' </summary>
    Private Function SaveUpdate(ByVal dr As DataRow) As Boolean
        Me.Cursor = Cursors.Wait
        Try
            Dim strDateTime As String = dr("Acknowledged")
            Try
                strDateTime = DateTime.Parse(strDateTime).ToString(settings.getDisplayDateformat()).ToString
            Catch
                strDateTime = dr("Acknowledged")
            End Try
            dr("Acknowledged") = strDateTime
            Dim opChannel As gartara.IOperations
            opChannel = globals2.ChannelFactoryOp.CreateChannel()
            Dim bln As Boolean = opChannel.poLineUpdate(dr("JobNoID"), dr("Quantity"), dr("StatusID"), dr("Required"), _
                                                      strDateTime, dr("ContractNo"), dr("POUnitPrice"), dr("AccountNo"), _
                                                      m_isPrintMode, dr("uomID"), My.Settings.UserID, globals1.m_UserS)
            CType(opChannel, System.ServiceModel.Channels.IChannel).Close()
            If bln Then
                setCaptionText()
                txtCaptionText.Text = dr("LineNo") + " " + pelrirex.Strings1.RecordUpdated()
            Else
                txtCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer()
                Me.Cursor = Cursors.Arrow
                Return False
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToUpdateRecord(Title), ex, False)
            Return False
        End Try
        Me.Cursor = Cursors.Arrow
        Return True
    End Function
    Private Sub btnChangeSupplier_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        alternateSuppliers()
    End Sub
    ''' <summary>
    ''' Lets the user pick another supplier for the selected item. A different, positive supplier
    ''' account moves the line on the server with status 1, and the line is then dropped from this
    ''' list. Otherwise the dialog's price and contract number are applied here, unit rules are
    ''' checked, and the row is saved through SaveUpdate.
    ''' </summary>
    Private Sub alternateSuppliers()
        Dim index As Integer = dg1.SelectedIndex
        If index < 0 Then Exit Sub
        Dim rowTrans As DataRowView = dg1.SelectedItem
        Dim dlg As New su_item_altvnd_dlg(rowTrans("ItemNumber"), m_accountID)
        dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
        dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2
        dlg.ShowDialog()
        If dlg.DialogResult = True Then
            If m_accountID <> dlg.AccountID AndAlso dlg.AccountID > 0 Then
                Try
                    Dim opChannel As gartara.IOperations
                    opChannel = globals2.ChannelFactoryOp.CreateChannel()
                    Dim bln As Boolean = opChannel.poLineUpdate(rowTrans("JobNoID"), rowTrans("Quantity"), 1, rowTrans("Required"), _
                                                              rowTrans("Acknowledged"), dlg.ContractNo, dlg.UnitPrice, _
                                                              dlg.AccountID, False, dlg.uomID, My.Settings.UserID, globals1.m_UserS)
                    CType(opChannel, System.ServiceModel.Channels.IChannel).Close()
                    If bln Then
                        setCaptionText()
                        txtCaptionText.Text = rowTrans("LineNo") + " " + pelrirex.Strings1.RecordUpdated()
                        If dlg.AccountID <> m_accountID Then
                            'move
                            rowTrans.Delete()
                            m_dtRecords.AcceptChanges()
                            If index > 0 Then index -= 1
                            If dg1.Items.Count > 0 Then
                                dg1.SelectedIndex = index
                            End If
                            setCaptionText()
                        End If
                    Else
                        txtCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer()
                        Exit Sub
                    End If
                Catch ex As Exception
                    Dim strMessage As String = Title + " , Error  - unable to update order line "
                    ErrorLog.WriteMsg(strMessage, ex, False)
                End Try
            Else
                ' These values go into the row before the unit checks, so an early exit below
                ' leaves them in the grid unsaved, with the row in the Modified state.
                rowTrans("POUnitPrice") = dlg.UnitPrice
                rowTrans("ContractNo") = dlg.ContractNo
                ' With an unchanged unit, a PO quantity below the minimum is refused, and the
                ' message shows the minimum times the unit multiple as the quantity to order.
                If rowTrans("uomID") = dlg.uomID Then
                    If rowTrans("POQuantity") < dlg.MinQty Then
                        Dim strLabel As String = "LineNo less than Minimum Order Quantity, Change Quantity to:"
                        Dim Discontinued As Decimal = Convert.ToDecimal(dlg.MinQty * dlg.uomMultiple)
                        Dim strAnswer As String = MessageBox.Show(strLabel + Discontinued.ToString("N0"), Title, MessageBoxButton.OK)
                        Exit Sub
                    End If
                Else
                    ' A new unit converts the base quantity into PO units. For example, Quantity
                    ' 24 with multiple 6 gives a PO quantity of 4. Quantity 4 is refused as below
                    ' 6, and 25 is refused as not divisible by 6.
                    Dim orgQty As Integer = rowTrans("Quantity")
                    If orgQty < dlg.uomMultiple Then
                        Dim dsplyQ As String = "Bill of Material Quantity increase required from " + orgQty.ToString + " to " + dlg.uomMultiple.ToString("N0")
                        Dim rslt As MessageBoxResult = MessageBox.Show(dsplyQ, "Price Quantity Adjustment", MessageBoxButton.OK, MessageBoxImage.Question)
                        Exit Sub
                    Else
                        If Functions1.isDivisible(orgQty, dlg.uomMultiple) Then
                            rowTrans("POQuantity") = orgQty / CInt(dlg.uomMultiple)
                        Else
                            MessageBox.Show(pelrirex.Strings1.UnitQuantityConversionNotDivisible(), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit Sub
                        End If
                    End If
                    rowTrans("uomID") = dlg.uomID
                    rowTrans("uomMultiple") = dlg.uomMultiple
                    rowTrans("POUnit") = dlg.Unit
                End If
                displayContractColumn()
                setCaptionText()
                SaveUpdate(rowTrans.Row)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens stock reservation for the selected work order line, passing its item, line number, id
    ''' and base quantity. Lines from stock orders, OrderSourceID 100, cannot be reserved.
    ''' </summary>
    Private Sub btnStockOrder_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If m_dtRecords.Rows.Count = 0 Then Exit Sub
        Dim index As Integer = dg1.SelectedIndex
        If index < 0 Then Exit Sub
        Dim rowTrans As DataRowView = dg1.SelectedItem
        If rowTrans("OrderSourceID") = 100 Then
            MessageBox.Show("Stock orders cannot be reserved.", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Me.KeepAlive = False
        Dim window As New StockOrderPage(True, False)
        window.m_ItemNumber = rowTrans("ItemNumber")
        window.m_JobNo = rowTrans("LineNo")
        window.m_JobNoID = rowTrans("JobNoID")
        window.m_OrderQty = rowTrans("Quantity")
        NavigationService.Navigate(window)
    End Sub
    ''' <summary>
    ''' Returns the earliest Required date of all lines, no later than one month from now and no
    ''' earlier than now. For example, lines due in 10 and 50 days give 10 days; lines all three
    ''' months out give one month; a past date gives now. With no lines the result is one month
    ''' ahead.
    ''' </summary>
    Private Function getDateRequired() As Date
        Dim required As Date = Now.AddMonths(1)
        For ctr As Integer = 0 To m_dtRecords.Rows.Count - 1
            If m_dtRecords.Rows(ctr)("Required") < required Then required = m_dtRecords.Rows(ctr)("Required")
        Next
        If required < Now Then required = Now
        Return required
    End Function
    ''' <summary>
    ''' Totals are refreshed first. The to-print layout then confirms a new purchase order, and the
    ''' printed layout saves all edited rows.
    ''' </summary>
    Private Sub btnConfirmWorkOrder_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        setCaptionText()
        If Not m_isPrintMode Then
            printNewOrders()
        Else
            updateAll()
        End If
    End Sub
    ''' <summary>
    ''' The checks run in order: the supplier was found; every line exists on the server; no row has
    ''' a column error; a zero-value order is confirmed; every line belongs to this supplier.
    ''' validate returns True even when it flags a missing price or zero quantity, so the HasErrors
    ''' check is what stops those lines.
    ''' </summary>
    Private Sub printNewOrders()
        If m_accountID <= 0 Then Exit Sub
        If Not validate() Then Exit Sub
        If m_dtRecords.HasErrors Then
            MessageBox.Show("Errors must be cleared before preview can be saved.", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        If getNetValue() = 0 Then
            Dim strAnswer As String = MessageBox.Show("Order has no value?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            If strAnswer = MessageBoxResult.Cancel Then
                Exit Sub
            End If
        End If
        If Not verifySupplierMatch(m_accountID) Then
            MessageBox.Show("Supplier - Line No Mismatch", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        m_dtRecords.AcceptChanges()
        Dim dlg As New PurchaseOrderConfirmDialog
        dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
        dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2
        ' The dialog gets a copy whose price and unit columns are renamed to the names it reads.
        ' The supplier's currency, rate, tax location, name and ship method come from dtIndex,
        ' whose row 0 exists because m_accountID is positive here.
        dlg.m_dtLines = m_dtRecords.Copy
        dlg.m_dtLines.Columns("POUnit").ColumnName = "Unit"
        dlg.m_dtLines.Columns("POUnitPrice").ColumnName = "UnitPrice"

        dlg.CurrencyID = dtIndex.Rows(0)("CurrencyID")
        dlg.currencySymbol = dtIndex.Rows(0)("CurrencySymbol")

        dlg.ConversionRate = dtIndex.Rows(0)("ConversionRate")
        dlg.taxLocCodeID = dtIndex.Rows(0)("LocCodeID")

        dlg.DateTimeDateReq.SelectedDate = getDateRequired()

        dlg.AccountID = m_accountID
        dlg.AccountName = dtIndex.Rows(0)("AccountName")
        dlg.ShipMethodID = dtIndex.Rows(0)("ShipMethodID")


        dlg.ShowDialog()
        ' After a confirmed dialog, KeepAlive is cleared and the confirm button takes on the
        ' enabled state of the dialog's Print All button.
        If dlg.DialogResult = True Then
            Me.KeepAlive = False
            btnConfirmWorkOrder.IsEnabled = dlg.btnPrintAll.IsEnabled
        End If
    End Sub
    ''' <summary>
    ''' Stops at the first line whose AccountNo differs from accountID, flags that line's LineNo and
    ''' returns False. Later lines are not checked.
    ''' </summary>
    Private Function verifySupplierMatch(ByVal accountID As Integer) As Boolean
        For ctr As Integer = 0 To m_dtRecords.Rows.Count - 1
            If accountID <> m_dtRecords.Rows(ctr)("AccountNo") Then
                m_dtRecords.Rows(ctr).SetColumnError("LineNo", "Supplier mismatch")
                Return False
            End If
        Next
        Return True
    End Function
    Private Sub convertBasePriceToSupplier(ByVal conversionRate As Decimal)
        For ctr As Integer = 0 To m_dtRecords.Rows.Count - 1
            m_dtRecords.Rows(ctr)("POUnitPrice") = conversionRate * m_dtRecords.Rows(ctr)("POUnitPrice")
        Next
    End Sub
    ''' <summary>
    ''' Clears each row's errors, then flags a null price, a quantity of zero or less, and any line
    ''' the server cannot find. Only the unknown lines count toward a False result; price and
    ''' quantity flags are left for the caller's HasErrors check. One service channel serves every
    ''' row and is closed after the loop.
    ''' </summary>
    Private Function validate() As Boolean
        Try
            Dim errCount As Integer = 0
            Dim opChannel As gartara.IOperations
            opChannel = globals2.ChannelFactoryOp.CreateChannel()
            For Each dr As DataRow In m_dtRecords.Rows
                dr.ClearErrors()
                If IsDBNull(dr("POUnitPrice")) Then
                    dr.SetColumnError("POUnitPrice", "Order line has no price")
                End If
                If dr("Quantity") <= 0 Then
                    dr.SetColumnError("Quantity", "Quantity is zero")
                End If

                If opChannel.loadJobNoDetails(dr("JobNoID"), "", True, My.Settings.UserID, globals1.m_UserS).Tables(0).Rows.Count = 0 Then
                    dr.SetColumnError("LineNo", "invalid line number")
                    errCount += 1
                End If
            Next
            CType(opChannel, System.ServiceModel.Channels.IChannel).Close()
            If errCount > 0 Then
                txtCaptionText.Text = "Records Validated: " + m_dtRecords.Rows.Count.ToString + "  Invalid Lines" + errCount.ToString
                Return False
            Else
                txtCaptionText.Text = "Records Validated: " + m_dtRecords.Rows.Count.ToString
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToValidate(Title), ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Saves rows in the Modified state one at a time, in table order, and stops at the first save
    ''' that fails. The final count covers only saved rows, for example "Records Updated: 3".
    ''' </summary>
    Private Sub updateAll()
        Dim rows As Integer
        For Each dr As DataRow In m_dtRecords.Rows
            If dr.RowState = DataRowState.Modified Then
                If Not SaveUpdate(dr) Then
                    Exit Sub
                End If
                rows += 1
            End If
        Next
        m_dtRecords.AcceptChanges()
        m_dtRecords.AcceptChanges()
        txtCaptionText.Text = "Records Updated: " + rows.ToString
    End Sub
    ''' <summary>
    ''' Marks the event handled only. The chosen detail level is read later by getDocPlus and
    ''' OrderStatusPDF, and saved by saveIndexes.
    ''' </summary>
    Private Sub cmbOrderStatusSelect_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' The folder picker starts at the current folder when it exists; cancelling leaves the folder
    ''' unchanged.
    ''' </summary>
    Private Sub MouseUp_DocumentFilePath(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim fileDialog As New System.Windows.Forms.FolderBrowserDialog
        If My.Computer.FileSystem.DirectoryExists(filePath) Then fileDialog.SelectedPath = filePath
        If fileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            filePath = fileDialog.SelectedPath
            lblpdfFilepath.Text = filePath
        End If
    End Sub
    ''' <summary>
    ''' Opens the last generated PDF with the shell's default program. Before any PDF is made,
    ''' fullPath is empty, so the file check fails and "File not found" is shown.
    ''' </summary>
    Private Sub MouseUp_HyperLinkPDF(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        If Not My.Computer.FileSystem.FileExists(fullPath) Then
            MessageBox.Show("File not found", "Order Status", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Try
            Dim p As New Process()
            Dim info As New ProcessStartInfo(fullPath)
            p.StartInfo = info
            p.Start()
        Catch ex As Exception
            MessageBox.Show("Unable to open file with error: " + ex.ToString, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub
    ''' <summary>
    ''' The steps must run in this order: company address, folder fallback, supplier address,
    ''' address and email checks, PDF, then optional email. Because validateAddresses also validates
    ''' both email addresses, an invalid email blocks the PDF even when no email is sent.
    ''' </summary>
    Private Sub btnPDFOrderStatus_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If m_dtRecords.Rows.Count = 0 Then Exit Sub
        loadCompanyAddress()
        If Not My.Computer.FileSystem.DirectoryExists(filePath) Then filePath = filepaths.PurchaseStatus()
        loadAddr()
        If Not validateAddresses() Then
            Exit Sub
        End If
        If Not OrderStatusPDF() Then Exit Sub
        If chkAlwaysEmail.IsChecked Then
            emailUsingProgressBar()
        End If
    End Sub
    ''' <summary>
    ''' Uses the address indexes and the file from the last PDF run. Until the PDF button has run,
    ''' both indexes are -1, so the address message is shown instead of sending.
    ''' </summary>
    Private Sub btneMail_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Not validateAddresses() Then Exit Sub
        emailUsingProgressBar()

    End Sub
    ''' <summary>
    ''' Validates the company and supplier email addresses first. Only when sendDocument is True
    ''' does it attach the file at fullPath and send it, showing the mailer's result text in the
    ''' caption.
    ''' </summary>
    Private Function eMailSend(ByVal sendDocument As Boolean) As Boolean
        If Not emailer.ValidateEmail(dtCmpAdr.Rows(adrFr)("eMail").ToString, gartara.ReportEnums.AddressTypes.DefaultCompany, dtToAdr.Rows(adrTo)("eMail").ToString, txtAccountName.Text, gartara.ReportEnums.AddressTypes.AddressAccount) Then Return False
        If sendDocument Then
            txtCaptionText.Text = emailer.SetUpMessageAndSend(fullPath, txtAccountName.Text, dtToAdr.Rows(adrTo)("Contact").ToString, dtToAdr.Rows(adrTo)("eMail").ToString, _
                                                      CLabels.PurchaseOrderStatus(), dtCmpAdr.Rows(adrFr)("Contact").ToString, dtCmpAdr.Rows(adrFr)("eMail").ToString, dtCmpAdr.Rows(adrFr)("TelNo").ToString)
        End If
        Return True
    End Function
    ''' <summary>
    ''' The bar runs from 0 to 3. Two steps with 250 ms pauses come before sending, and the last
    ''' step after it; the bar is then hidden again.
    ''' </summary>
    Private Sub emailUsingProgressBar()
        txtCaptionText.Text = pelrirex.Strings1.EmailStarted()
        ProgressBar1.Visibility = Windows.Visibility.Visible

        ProgressBar1.IsIndeterminate = False
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = 3
        ProgressBar1.Value = 0
        For i = 0 To 1
            IncrementProgressBar()
            System.Threading.Thread.Sleep(250)
        Next
        eMailSend(True)
        IncrementProgressBar()
        ProgressBar1.Visibility = Windows.Visibility.Hidden
    End Sub
    ''' <summary>
    ''' Copies the cached company addresses only while the local table is empty, but looks up the
    ''' default company address index on every call.
    ''' </summary>
    Private Sub loadCompanyAddress()
        If dtCmpAdr.Rows.Count = 0 Then dtCmpAdr = AttributeCache.CompanyAddresses().Copy()
        adrFr = Addresses.getIndex(dtCmpAdr, gartara.ReportEnums.AddressTypes.DefaultCompany)
    End Sub
    ''' <summary>
    ''' The supplier's addresses are read fresh, bypassing any cache, on each PDF run.
    ''' </summary>
    Private Sub loadAddr()
        dtToAdr = Addresses.loadAddressNoCacheDB(2, m_accountID)
        adrTo = Addresses.getIndex(dtToAdr, gartara.ReportEnums.AddressTypes.AddressAccount)
    End Sub
    ''' <summary>
    ''' Returns False after showing a message when the company or supplier address is missing;
    ''' otherwise returns the email check result.
    ''' </summary>
    Private Function validateAddresses() As Boolean
        If adrFr = -1 Then
            MessageBox.Show(Addresses.FromAddressNoFound(gartara.ReportEnums.AddressTypes.DefaultCompany), Title, MessageBoxButton.OK)
            Return False
        End If
        If adrTo = -1 Then
            MessageBox.Show(Addresses.ToAddressNoFound(txtAccountName.Text, gartara.ReportEnums.AddressTypes.AddressAccount), Title, MessageBoxButton.OK)
            Return False
        End If
        Return eMailSend(False)
    End Function
    ''' <summary>
    ''' Detail level 0 returns before the server call, leaving dtCatalog and dtSpec as they were.
    ''' Level 1 asks for descriptions. Level 2 asks for descriptions and catalog data and keeps the
    ''' second returned table of specification lines; at other levels dtSpec is cleared.
    ''' </summary>
    Private Function getDocPlus() As Boolean
        Try
            Dim displayAs As gartara.DocumentEnums.CatalogDisplay
            If cmbOrderStatusSelect.SelectedIndex = 0 Then
                displayAs = gartara.DocumentEnums.CatalogDisplay.NoItemDescriptionNoCatalog
                Return True
            ElseIf cmbOrderStatusSelect.SelectedIndex = 1 Then
                displayAs = gartara.DocumentEnums.CatalogDisplay.ItemDescriptionNoCatalog
            Else
                displayAs = gartara.DocumentEnums.CatalogDisplay.ItemDescriptionCatalog
            End If
            Me.Cursor = Cursors.Wait
            Dim ds As New DataSet
            Dim opChannel As gartara.ISales
            opChannel = globals3.ChannelFactoryS.CreateChannel()
            ds = opChannel.QuotationAddToDoc(m_dtRecords, displayAs, My.Settings.UserID, globals1.m_UserS).Copy
            CType(opChannel, System.ServiceModel.Channels.IChannel).Close()
            ' For detail levels 1 and 2, the table the server returns is kept in dtCatalog, row
            ' for row with m_dtRecords, and its Catalog column is read when the PDF is drawn.
            ' m_dtRecords stays the table the grid edits and updateAll saves. Level 0 returns
            ' before this, so no Catalog column is needed.
            dtCatalog = ds.Tables(0).Copy
            If cmbOrderStatusSelect.SelectedIndex = 2 Then
                dtSpec = ds.Tables(1).Copy()
            Else
                dtSpec.Clear()
            End If
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Dim strMessage As String = Title + " , Error  - unable to get DocPlus   "
            ErrorLog.WriteMsg(strMessage, ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Builds the order status PDF. A header box holds the title, logo, company name and address,
    ''' date and ship method. Below it are a supplier box and a ship-to box, then the lines table,
    ''' split across pages as it fills. The file goes into filePath under a unique name. Any
    ''' exception is logged and gives False.
    ''' </summary>
    Private Function OrderStatusPDF() As Boolean
        Try
            ' Must run before the table is built, because the catalog row of record ctr reads row
            ' ctr of dtCatalog, which relies on the server keeping the order of m_dtRecords.
            getDocPlus()
            Dim doc As New Obmevel.PDF.Document()
            doc.Options.Compress = True
            doc.Options.Encode = True

            doc.Info.Title = Title
            doc.Info.Author = My.Settings.AccountName
            doc.Info.Creator = My.Settings.AccountName
            Dim styleHeader As New Obmevel.Drawing.Layout.Style
            styleHeader.Font = New System.Drawing.Font("Arial", 16, System.Drawing.FontStyle.Regular)
            styleHeader.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            Dim styleHeaderDetail As New Obmevel.Drawing.Layout.Style
            styleHeaderDetail.Font = New System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Regular)
            styleHeaderDetail.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            Dim stylecolHead As New Obmevel.Drawing.Layout.Style
            stylecolHead.Font = New System.Drawing.Font("Arial", 7)
            stylecolHead.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            Dim styleSupplier As New Obmevel.Drawing.Layout.Style
            styleSupplier.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Italic)
            styleSupplier.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            Dim styleSupplierGray As New Obmevel.Drawing.Layout.Style
            styleSupplierGray.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Italic)
            styleSupplierGray.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Gray)
            Dim styleShipMethod As New Obmevel.Drawing.Layout.Style
            styleShipMethod.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular)
            styleShipMethod.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            Dim styleLineTitle As New Obmevel.Drawing.Layout.Style
            styleLineTitle.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Bold)
            styleLineTitle.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim tl As Obmevel.Drawing.Layout.Table.Table = Nothing
            Dim tr As Obmevel.Drawing.Layout.Table.Row = Nothing
            Dim tc As Obmevel.Drawing.Layout.Table.Cell = Nothing
            Dim txt As Obmevel.Drawing.Layout.Text.Text = Nothing
            Dim pg As Obmevel.PDF.Page
            '->first page
            pg = doc.Pages.AddPage()
            pg.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(250, 250, 250))
            pg.Graphics.Pen = New System.Drawing.Pen(System.Drawing.Color.Gray)
            Dim strDocumentTitle = CLabels.PurchaseOrderStatus()
            pg.Graphics.DrawRoundRect(20, 25, 570, 170, 5, 5, CType(1, Obmevel.Drawing.PaintMode))
            txt = New Obmevel.Drawing.Layout.Text.Text()
            txt.Interval = 2.0F
            txt.AddContent(strDocumentTitle + vbCr, styleHeader)
            ' The logo is drawn only when the cache returns image bytes.
            Dim byImage() As Byte = AttributeCache.CompanyLogo()
            If Not (byImage Is Nothing) Then
                Dim strmImg As System.IO.MemoryStream = New System.IO.MemoryStream(byImage)
                strmImg.Position = 0
                Dim imgLogo As System.Drawing.Image = System.Drawing.Image.FromStream(strmImg)
                pg.Graphics.DrawImage(imgLogo, 100, 385, 50, imgLogo.Width, imgLogo.Height)
            End If
            txt.AddContent(vbCr, styleHeaderDetail)
            txt.AddContent(My.Settings.AccountName + vbCr, styleHeaderDetail)
            txt.Style = stylecolHead
            ' The company address comes from the row at adrFr, which validateAddresses has already
            ' checked.
            txt.AddContent(Addresses.AddressString(dtCmpAdr, "", adrFr, False).Trim() + vbCr)
            txt.Width = 570
            txt.Measure(pg.Graphics)
            txt.Spacings.Bottom = 10
            txt.Left = 30
            txt.Top = 50
            txt.Draw(pg.Graphics)

            pg.Graphics.Font = New System.Drawing.Font("Arial", 7)
            pg.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            ' Date and ship method are printed at the foot of the header box; the ship method is
            ' whatever the combo shows.
            pg.Graphics.DrawString(30, 180, "Date: ")
            pg.Graphics.DrawString(70, 180, Now.ToString(settings.getDisplayDateformat()))


            pg.Graphics.DrawString(312, 180, lblShipMethod.Text + ": ")
            pg.Graphics.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Bold)
            pg.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            pg.Graphics.DrawString(372, 180, cmbShipMethod.Text)
            pg.Graphics.DrawRoundRect(20, 195, 282.5, 115, 5, 5, CType(1, Obmevel.Drawing.PaintMode))
            txt = New Obmevel.Drawing.Layout.Text.Text()
            txt.Style = stylecolHead
            txt.Interval = 2.0F
            txt.AddContent("Supplier (" + m_accountID.ToString + ")", styleSupplier)
            txt.AddContent(vbCr)
            ' The supplier address comes from the row at adrTo, headed by the account name shown
            ' on the page.
            txt.AddContent(Addresses.AddressString(dtToAdr, txtAccountName.Text, adrTo, False).Trim + vbCr, stylecolHead)

            txt.Width = 280
            txt.Measure(pg.Graphics)

            txt.Left = 30
            txt.Top = 205
            txt.Spacings.Bottom = 10
            txt.Alignment = CType(0, Obmevel.Drawing.Layout.TextAlignment)
            txt.Draw(pg.Graphics)

            pg.Graphics.DrawRoundRect(302.5, 195, 287.5, 115, 5, 5, CType(1, Obmevel.Drawing.PaintMode))
            txt = New Obmevel.Drawing.Layout.Text.Text()
            txt.Interval = 2.0F
            txt.Style = stylecolHead
            txt.AddContent(CLabels.ShipToAddress(), styleSupplier)
            txt.AddContent(vbCr)
            txt.AddContent(Convert.ToString(txtAddress.Tag) + vbCr, stylecolHead)
            txt.AddContent(vbCr)
            txt.Spacings.Bottom = 10
            txt.Alignment = CType(0, Obmevel.Drawing.Layout.TextAlignment)
            txt.Width = 280
            txt.Measure(pg.Graphics)
            txt.Left = 312.5
            txt.Top = 205
            txt.Draw(pg.Graphics)
            Dim blnFirstPage As Boolean = True
            Dim currentH As Single = pg.Height
            Dim startNewTable As Boolean = True
            Dim blnHasContractNo As Boolean = False
            ' Whether to show the contract column is decided once for the whole document, so every
            ' page's header and data rows share the same columns.
            For ctr As Integer = 0 To m_dtRecords.Rows.Count - 1
                If m_dtRecords.Rows(ctr)("ContractNo").ToString <> "" Then
                    blnHasContractNo = True
                End If
            Next
            For ctr = 0 To m_dtRecords.Rows.Count - 1
                ' startNewTable is True for the first record and after each page break. Each page gets
                ' its own table, with a header row whose optional columns match the data rows
                ' below.
                If startNewTable Then
                    tl = New Obmevel.Drawing.Layout.Table.Table()
                    tl.Borders = New Obmevel.Drawing.Layout.Borders(0.5F, System.Drawing.Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    tl.CellPaddings = New Obmevel.Drawing.Layout.Paddings(5.0F)
                    tl.CellBorders = New Obmevel.Drawing.Layout.Borders(0.5F, System.Drawing.Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    tl.Left = 20
                    If blnFirstPage Then
                        tl.Top = 312.5
                        blnFirstPage = False
                    Else
                        tl.Top = 50
                    End If
                    tr = tl.AddRow()

                    If chkDisplayLineNos.IsChecked Then
                        tc = tr.AddCell()
                        tc.WidthPercentage = 6
                        tc.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                        txt = tc.AddText()
                        txt.Style = stylecolHead
                        txt.AddContent("Line No")
                        tc.VerticalAlignment = CType(1, Obmevel.Drawing.Layout.VerticalAlignment)
                    End If

                    tc = tr.AddCell
                    tc.WidthPercentage = 10
                    tc.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txt = tc.AddText()
                    txt.Style = stylecolHead
                    txt.AddContent("ItemNumber")
                    tc.VerticalAlignment = CType(1, Obmevel.Drawing.Layout.VerticalAlignment)
                    tc = tr.AddCell
                    tc.WidthPercentage = 15
                    tc.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txt = tc.AddText()
                    txt.Style = stylecolHead
                    txt.AddContent("Description")
                    tc.VerticalAlignment = CType(1, Obmevel.Drawing.Layout.VerticalAlignment)

                    If blnHasContractNo Then
                        tc = tr.AddCell
                        tc.WidthPercentage = 7
                        tc.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                        txt = tc.AddText()
                        txt.Style = stylecolHead
                        txt.AddContent("ContractNo")
                        tc.VerticalAlignment = CType(1, Obmevel.Drawing.Layout.VerticalAlignment)
                    End If
                    tc = tr.AddCell
                    tc.WidthPercentage = 6
                    tc.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txt = tc.AddText()
                    txt.Style = stylecolHead
                    txt.AddContent("Quantity")
                    tc.VerticalAlignment = CType(1, Obmevel.Drawing.Layout.VerticalAlignment)

                    tc = tr.AddCell
                    tc.WidthPercentage = 7
                    tc.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txt = tc.AddText()
                    txt.Style = stylecolHead
                    txt.AddContent("Unit")
                    tc.VerticalAlignment = CType(1, Obmevel.Drawing.Layout.VerticalAlignment)

                    tc = tr.AddCell
                    tc.WidthPercentage = 7
                    tc.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txt = tc.AddText()
                    txt.Style = stylecolHead
                    txt.AddContent("Required")
                    tc.VerticalAlignment = CType(1, Obmevel.Drawing.Layout.VerticalAlignment)


                    tc = tr.AddCell
                    tc.WidthPercentage = 10
                    tc.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txt = tc.AddText()
                    txt.Style = stylecolHead
                    txt.AddContent("Acknowledged")
                    tc.VerticalAlignment = CType(1, Obmevel.Drawing.Layout.VerticalAlignment)

                    startNewTable = False
                End If
                ' One data row per record, with the line-number and contract cells included under
                ' the same conditions as the header.
                tr = tl.AddRow()
                If chkDisplayLineNos.IsChecked Then
                    tc = tr.AddCell()
                    tc.WidthPercentage = 6
                    tc.BackColor = System.Drawing.Color.White
                    txt = tc.AddText()
                    txt.Style = stylecolHead
                    txt.Alignment = CType(0, Obmevel.Drawing.Layout.TextAlignment)
                    txt.AddContent(m_dtRecords.Rows(ctr)("LineNo"))
                End If

                tc = tr.AddCell
                tc.WidthPercentage = 10
                tc.BackColor = System.Drawing.Color.White
                txt = tc.AddText()
                txt.Style = stylecolHead
                txt.AddContent(m_dtRecords.Rows(ctr)("ItemNumber"))
                txt.Alignment = CType(0, Obmevel.Drawing.Layout.TextAlignment)

                tc = tr.AddCell
                tc.WidthPercentage = 15
                tc.BackColor = System.Drawing.Color.White
                txt = tc.AddText()
                txt.Style = stylecolHead
                txt.AddContent(m_dtRecords.Rows(ctr)("Description"))
                txt.Alignment = CType(0, Obmevel.Drawing.Layout.TextAlignment)

                If blnHasContractNo Then
                    tc = tr.AddCell
                    tc.WidthPercentage = 7
                    tc.BackColor = System.Drawing.Color.White
                    txt = tc.AddText()
                    txt.Style = stylecolHead
                    txt.AddContent(m_dtRecords.Rows(ctr)("ContractNo").ToString)
                    txt.Alignment = CType(0, Obmevel.Drawing.Layout.TextAlignment)
                End If
                tc = tr.AddCell
                tc.WidthPercentage = 6
                tc.BackColor = System.Drawing.Color.White
                txt = tc.AddText()
                txt.Style = stylecolHead
                ' The PO quantity is shown with two decimals, for example 4 as "4.00".
                txt.AddContent(Convert.ToDecimal(m_dtRecords.Rows(ctr)("POQuantity")).ToString("N2"))
                txt.Alignment = CType(1, Obmevel.Drawing.Layout.TextAlignment)

                tc = tr.AddCell
                tc.WidthPercentage = 7
                tc.BackColor = System.Drawing.Color.White
                txt = tc.AddText()
                txt.Style = stylecolHead
                txt.AddContent(m_dtRecords.Rows(ctr)("POUnit").ToString)
                txt.Alignment = CType(1, Obmevel.Drawing.Layout.TextAlignment)


                tc = tr.AddCell
                tc.WidthPercentage = 7
                tc.BackColor = System.Drawing.Color.White
                txt = tc.AddText()
                txt.Style = stylecolHead
                ' Required is parsed and printed as day, short month name and year.
                txt.AddContent(Date.Parse(m_dtRecords.Rows(ctr)("Required")).ToString("dd MMM yyyy"))
                txt.Alignment = CType(0, Obmevel.Drawing.Layout.TextAlignment)

                tc = tr.AddCell
                tc.WidthPercentage = 10
                tc.BackColor = System.Drawing.Color.White
                txt = tc.AddText()
                txt.Style = stylecolHead
                txt.AddContent(m_dtRecords.Rows(ctr)("Acknowledged"))
                txt.Alignment = CType(0, Obmevel.Drawing.Layout.TextAlignment)


                ' Detail levels 1 and 2 add a full-width catalog row under the record. Level 1
                ' pads it with four line breaks and level 2 with two, and at level 2 the
                ' specification lines are appended to the same text below.
                If cmbOrderStatusSelect.SelectedIndex > 0 Then
                    tr = tl.AddRow()
                    tc = tr.AddCell
                    tc.WidthPercentage = 100
                    tc.BackColor = System.Drawing.Color.White
                    txt = tc.AddText()
                    txt.Style = styleSupplierGray
                    txt.AddContent("catalog: ")
                    txt.Style = stylecolHead
                    txt.AddContent(dtCatalog.Rows(ctr)("Catalog").ToString)
                    txt.Alignment = CType(0, Obmevel.Drawing.Layout.TextAlignment)
                    If cmbOrderStatusSelect.SelectedIndex = 1 Then
                        txt.AddContent(vbCr)
                        txt.AddContent(vbCr)
                        txt.AddContent(vbCr)
                        txt.AddContent(vbCr)
                    Else

                        txt.AddContent(vbCr)
                        txt.AddContent(vbCr)
                    End If

                End If
                ' Specification lines are matched on ItemNumber, ignoring case under Option
                ' Compare Text, and each is added on its own line after a marker character.
                If cmbOrderStatusSelect.SelectedIndex = 2 Then
                    Dim dtSpec1 As DataTable = dtSpec.Clone
                    For Each itemSpec In dtSpec.Rows
                        If (CStr(itemSpec.item("ItemNumber").ToString) = m_dtRecords.Rows(ctr)("ItemNumber").ToString) Then
                            dtSpec1.ImportRow(itemSpec)
                        End If
                    Next
                    For specLine As Integer = 0 To dtSpec1.Rows.Count - 1
                        txt.AddContent("  " + CStr(Chr(149)) + "  " + dtSpec1.Rows(specLine)("LineDescription").ToString + vbCr)
                        txt.Alignment = CType(0, Obmevel.Drawing.Layout.TextAlignment)
                    Next
                    txt.AddContent(vbCr)
                    txt.AddContent(vbCr)
                End If
                tl.DropLayout()
                tl.Width = 570
                tl.Measure(pg.Graphics)
                ' After adding a record, the table is measured. If it would pass within 50 points
                ' of the page bottom, that record's rows (one, or two with a catalog row) are
                ' removed, the table is drawn, and a new page starts. ctr goes back by one so the
                ' loop's increment returns to the same record. For example, if record 7 overflows,
                ' the page ends at record 6 and record 7 opens the next page.
                If tl.Top + tl.Height + 50 > currentH Then
                    ctr = ctr - 1
                    tl.Rows.Remove(tl.Rows.Size - 1)
                    If cmbOrderStatusSelect.SelectedIndex > 0 Then
                        tl.Rows.Remove(tl.Rows.Size - 1)
                    End If
                    tl.DropLayout()
                    tl.Width = 570
                    tl.Measure(pg.Graphics)
                    tl.Draw(pg.Graphics)
                    ' The continuation header is drawn on the new page, and the next table starts
                    ' at top 50 instead of below the address boxes.
                    pg = doc.Pages.AddPage
                    startNewTable = True
                    pdfFunctions.StandardHeaderContinuation(txt, CLabels.PurchaseOrderStatus(), "", pg)
                End If
            Next
            ' Draws the table still open on the last page. btnPDFOrderStatus returns when there
            ' are no lines, so at least one table exists here.
            tl.Draw(pg.Graphics)

            'write the footer
            Dim i = 0
            ' Each page gets a footer with its one-based number, the page total and the record
            ' count, and is then flushed.
            While i < doc.Pages.Content.Size
                pg = doc.Pages.Content.Item(i)
                i = i + 1
                pdfFunctions.StandFooter(txt, i, doc.Pages.Content.Size, pg, m_dtRecords.Rows.Count)
                pg.Graphics.Flush()
            End While
            ' The name joins the account name, document title and today's date with white space
            ' removed, and GetFileName adds a counter so no existing file is overwritten.
            Dim strFileName As String = GetFileName(0, Strings2.StandardFileName(txtAccountName.Text) + "_" + strDocumentTitle + "_" & Strings2.StripWhiteSpace(Now.ToString("d MMM yyyy")))
            fullPath = System.IO.Path.Combine(filePath, strFileName & ".pdf")
            Dim stream As System.IO.Stream = New System.IO.FileStream(fullPath, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            doc.Generate(stream)
            stream.Close()

            lblPDFfilename.Text = Strings2.StripWhiteSpace(strFileName) + ".pdf"

        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToGenerateDocument(Title), ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Recursively finds a free name in filePath. If "X.pdf" and "X_1.pdf" already exist, the calls
    ''' check "X_2.pdf", find it free and return "X_2". When the plain name is free it comes back
    ''' unchanged.
    ''' </summary>
    Private Function GetFileName(ByVal ctr As Integer, ByVal fileName As String) As String
        If ctr = 0 Then
            If My.Computer.FileSystem.FileExists(System.IO.Path.Combine(filePath, fileName + ".pdf")) Then
                ctr += 1
                Return GetFileName(ctr, fileName)
            End If
        Else
            If My.Computer.FileSystem.FileExists(System.IO.Path.Combine(filePath, fileName + "_" + ctr.ToString() + ".pdf")) Then
                ctr += 1
                Return GetFileName(ctr, fileName)
            End If
        End If
        If ctr > 0 Then
            Return fileName + "_" + ctr.ToString
        End If
        Return fileName
    End Function

    ''' <summary>
    ''' Saves preferences and removes the Navigating handler that Page_Loaded added in print mode.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        saveIndexes()
        If m_isPrintMode Then
            RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
        End If

    End Sub
    ''' <summary>
    ''' The settings go under HKCU\Software\Beltevex\&lt;page name&gt;. Any failure is ignored so
    ''' that unloading the page never raises an error.
    ''' </summary>
    Private Sub saveIndexes()
        ' Values are stored as strings such as "True" or "2", which Page_Loaded converts back.
        ' When the page's key is missing, the branch below creates it under HKCU\Software before
        ' writing.
        Try
            Dim rk As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Me.Name, True)
            If Not rk Is Nothing Then
                rk.SetValue("filepath", filePath)
                rk.SetValue("email", chkAlwaysEmail.IsChecked.ToString)
                rk.SetValue("lineno", chkDisplayLineNos.IsChecked.ToString)
                rk.SetValue("catalog", cmbOrderStatusSelect.SelectedIndex.ToString)
                rk.Close()
            Else
                Dim hklm As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim app As RegistryKey = hklm.CreateSubKey("Beltevex")
                Dim rksettings As RegistryKey = app.CreateSubKey(Me.Name)
                rksettings.SetValue("filepath", filePath)
                rksettings.SetValue("email", chkAlwaysEmail.IsChecked.ToString)
                rksettings.SetValue("lineno", chkDisplayLineNos.IsChecked.ToString)
                rksettings.SetValue("catalog", cmbOrderStatusSelect.SelectedIndex.ToString)
                rksettings.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
