' Edits one ledger account's header and shows its balance. Ledger "SL" is treated as customers and
' any other ledger as suppliers. Attribute lists are bound into the combo boxes before the saved
' selections are restored from the registry. A lookup by account number, display key or user name
' fills _headerTable, and the page then binds every header control two-way to that single row and
' moves the account to the top of the dtSearchHistory list. _isReady is set to 0 while that list
' is rebuilt so the search combo ignores its own events, and Option Compare Text makes the ledger
' and tab-name comparisons case-insensitive.
Option Compare Text

Imports System.Data
Imports System.Data.SqlClient
Imports System.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports valrevio.FlowDocument_ToImage
Imports Microsoft.Win32
Imports System.Net.Mail
Imports pelrirex.StringsE
Imports pelrirex.Strings1
Imports pelrirex.Strings2
Imports mireto
Imports valrevio.DataGridUserControl3


Partial Public Class AccountPage
    Inherits Page

    ''' <summary>
    ''' Saved selections live under a current-user key named from the page Name plus m_Ledger, so
    ''' each page and ledger pair keeps its own set. When the key is missing the combos are left as
    ''' they are, and a missing value falls back to index 0. The exception handler swallows
    ''' everything, so if an earlier step throws, the blank-account defaults below are not applied.
    ''' </summary>
    Private Sub readRegistryKeys()
        Try
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_Ledger, True)
            If key IsNot Nothing Then
                cmbType.SelectedIndex = Convert.ToInt32(key.GetValue("type", 0))
                cmbStatus.SelectedIndex = Convert.ToInt32(key.GetValue("status", 0))
                cmbRegion.SelectedIndex = Convert.ToInt32(key.GetValue("region", 0))
                cmbTaxLocation.SelectedIndex = Convert.ToInt32(key.GetValue("tax", 0))
                cmbDefaultShipMethod.SelectedIndex = Convert.ToInt32(key.GetValue("ship", 0))
                ' The value is stored as a number: 0 leaves the box unchecked and any non-zero
                ' value checks it.
                chk6Months.IsChecked = Convert.ToBoolean((key.GetValue("month", 0)))
            End If
            End Using

            ' These defaults describe a page with no account loaded yet; the balance text uses the
            ' currency symbol from settings until a lookup supplies the account's own.
            chkIsActive.IsChecked = True
            m_CurrencySymbol = My.Settings.CurrencySymbol
            txtBalance.Text = My.Settings.CurrencySymbol & " - Balance not available"
            txtDiscount.Text = "0"
            txtCreditLimit.Text = "0"
            txtOpeningBalance.Text = "0"
            txtAccountCreated.Text = " - "
            lblCreditLimit.Text = "Credit Limit " & My.Settings.CurrencySymbol

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Table 0 of the supplier attribute cache supplies types, table 1 statuses and table 2
    ''' regions. Each source has its own Try so the log names the source that failed. The first
    ''' failure returns False, which skips the remaining sources and the registry restore.
    ''' </summary>
    Private Function detailsSectionLoadforSuppliers() As Boolean
        Try
            cmbType.SelectedValuePath = "TypeID"
            cmbType.DisplayMemberPath = "Type"
            cmbType.ItemsSource = AttributeCache.SupplierAttributes.Tables(0).DefaultView
            cmbStatus.DisplayMemberPath = "Status"
            cmbStatus.SelectedValuePath = "StatusID"
            cmbStatus.ItemsSource = AttributeCache.SupplierAttributes.Tables(1).DefaultView
            cmbRegion.SelectedValuePath = "RegionID"
            cmbRegion.DisplayMemberPath = "Region"
            cmbRegion.ItemsSource = AttributeCache.SupplierAttributes.Tables(2).DefaultView

        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Me.Title, "Supplier Attributes"), ex, False)
            Return False
        End Try

        '/// location/tax codes, default shipping methods

        Try
            ' SelectedValue comes from each item's LocationCodeID and is written to the header
            ' row's LocCodeID column through bindingTaxLoc.
            cmbTaxLocation.SelectedValuePath = "LocationCodeID"
            cmbTaxLocation.ItemsSource = AttributeCache.TaxLocations.DefaultView

        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Me.Title, "Tax Locations"), ex, False)
            Return False
        End Try

        Try
            cmbDefaultShipMethod.SelectedValuePath = "ShipMethodID"
            cmbDefaultShipMethod.DisplayMemberPath = "ShipMethod"
            cmbDefaultShipMethod.ItemsSource = ShipMethods.DefaultView
        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Me.Title, "Ship Methods"), ex, False)
            Return False
        End Try
        ' The restore must come after every ItemsSource is set, because the saved SelectedIndex
        ' values only select something once the lists hold items.
        readRegistryKeys()
        Return True
    End Function
    Private Sub btnAccount_Search(ByVal sender As Object, ByVal e As RoutedEventArgs)
        searchIndex()
    End Sub
    ''' <summary>
    ''' The dialog is centred on the primary screen and told whether to list customers or suppliers.
    ''' A returned account ID of 0 means nothing was chosen, and the page is left unchanged.
    ''' </summary>
    Private Sub searchIndex()
        Dim fdAccountSearch As AccountIndexDialog = New AccountIndexDialog("0", -1)
        If m_Ledger = "SL" Then
            fdAccountSearch.isCustomer = True
        Else
            fdAccountSearch.isCustomer = False
        End If
        fdAccountSearch.Top = (SystemParameters.PrimaryScreenHeight - fdAccountSearch.Height) / 2
        fdAccountSearch.Left = (SystemParameters.PrimaryScreenWidth - fdAccountSearch.Width) / 2
        If fdAccountSearch.ShowDialog = True Then
            If fdAccountSearch.retnAccountID = 0 Then Exit Sub
            cmbSearchIndex.Text = ""
            ' The user-name lookup (mode 2) is used only when the dialog's user-name box is
            ' checked and a non-empty name came back; otherwise the lookup is by account number
            ' (mode 0).
            If fdAccountSearch.chkUserName.IsChecked And fdAccountSearch.retnUserName.Length > 0 Then
                getHdrPlus(fdAccountSearch.retnAccountID, fdAccountSearch.retnUserName, 2)
            Else
                getHdrPlus(fdAccountSearch.retnAccountID, "", 0)
            End If
        End If
    End Sub
    ''' <summary>
    ''' _isReady is 0 while storeSearchValue rebuilds the history, and selection changes made with
    ''' the drop-down closed are ignored too. A lookup therefore fires only on a real pick from the
    ''' open list.
    ''' </summary>
    Private Sub cmbSearchIndex_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        If _isReady = 0 Then
            e.Handled = True
            Exit Sub
        End If
        If cmbSearchIndex.IsDropDownOpen = False Then
            e.Handled = True
            Exit Sub
        End If
        Dim intIndex As Integer
        intIndex = cmbSearchIndex.SelectedIndex
        If intIndex < 0 Then Exit Sub
        ' The selected index is used directly as a dtSearchHistory row index, so the combo's items
        ' must stay in the same order as that table's rows.
        getHdrPlus(dtSearchHistory.Rows(intIndex).Item("AccountNo"), "", 0)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Text accepted by isWholeNumberPlusZero.valid is looked up as an account number: "1042"
    ''' becomes getHdrPlus(1042, "1042", 0). Any other text is looked up by display key: "Smith"
    ''' becomes getHdrPlus(0, "Smith", 1).
    ''' </summary>
    Private Sub cmbSearchIndex_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If _isReady = 0 Then Exit Sub
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            If isWholeNumberPlusZero.valid(cmbSearchIndex.Text) Then
                getHdrPlus(cmbSearchIndex.Text, cmbSearchIndex.Text, 0)
            Else
                getHdrPlus(0, cmbSearchIndex.Text, 1)
            End If
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' The address table is cleared first so the previous account's addresses cannot show. After
    ''' the header lookup, the tab that is currently selected is reloaded by name. getBalance
    ''' handles its own errors, so False here comes only from the clear, the tab lookup or loadPage.
    ''' </summary>
    Private Function getHdrPlus(ByVal AccountNo As Integer, ByVal DisplayKey As String, ByVal searchCol As Integer) As Boolean
        Try
            dtAddress.Clear()
            getBalance(AccountNo, DisplayKey, False, searchCol)
            Dim ti As TabItem = TabControl1.SelectedItem
            Dim sPageName As String = ti.Name
            loadPage(sPageName)
        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to read account index  "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' searchCol picks the lookup. 0 searches by account number, 1 by the display key passed as the
    ''' second argument, and 2 by user name with account number 0. Any other value keeps the
    ''' previous _headerTable. The styling reset below clears any state left from the last lookup.
    ''' </summary>
    Private Sub getBalance(ByVal AccountNo As Integer, ByVal DisplayKey As String, ByVal refresh As Boolean, ByVal searchCol As Integer)
        Try
            If searchCol = 0 Then
                _headerTable = AccountBalance(getSourceID, AccountNo, "")
            ElseIf searchCol = 1 Then
                _headerTable = AccountBalance(getSourceID, DisplayKey, "")
            ElseIf searchCol = 2 Then
                _headerTable = AccountBalance(getSourceID, 0, DisplayKey)
            End If

            txtAccountID.Foreground = Brushes.Black
            txtBalance.Foreground = Brushes.Black
            txtBalance.Background = Brushes.White
            txtBalance.Inlines.Clear()
            txtCurrencyUpdate.Visibility = Windows.Visibility.Hidden
            imgCurrencyUpdate.Visibility = Windows.Visibility.Hidden
            txtAccountID.Background = Brushes.White
            txtAccountName.ToolTip = Nothing
            txtAccountID.ToolTip = Nothing

            ' Exactly one row counts as found; zero rows, or more than one, takes the not-found
            ' branch.
            If _headerTable.Rows.Count = 1 Then
                m_CurrencySymbol = _headerTable.Rows(0).Item("CurrencySymbol")
                m_accountID = CType(_headerTable.Rows(0).Item("AccountID"), Integer)

                Dim runValue As New Run
                runValue.Text = BalanceSuffix(_headerTable.Rows(0).Item("CurrencySymbol"), CType(_headerTable.Rows(0).Item("BalanceValue"), Decimal), "")
                txtBalance.Inlines.Add(runValue)

                ' //// add currency conversion as appropriate
                If _headerTable.Rows(0).Item("CurrencyID") <> My.Settings.CurrencyID Then
                    runValue.Text &= " @ " & Convert.ToDecimal(_headerTable.Rows(0).Item("GLConversionRate")).ToString("N5")
                    Dim runValueSC As New Run
                    runValueSC.Text = "   (" & BalanceSuffix(My.Settings.CurrencySymbol, CType(_headerTable.Rows(0).Item("GLBalance"), Decimal), "") & ")"
                    runValueSC.Foreground = Brushes.Gray
                    txtBalance.Inlines.Add(runValueSC)

                    imgCurrencyUpdate.Visibility = Windows.Visibility.Visible
                    txtCurrencyUpdate.Visibility = Windows.Visibility.Visible
                    txtCurrencyUpdate.Text = "@ " & Convert.ToDecimal(_headerTable.Rows(0).Item("ConversionRate")).ToString("N5")
                End If

                txtAccountID.Text = m_accountID.ToString
                txtAccountID.ToolTip = RecordFound()
                txtAccountID.Foreground = Brushes.Gray
                ' This moves the found account to the top of the search history.
                storeSearchValue(m_accountID, _headerTable.Rows(0).Item("AccountName"))
                txtBalance.ToolTip = "balance details"
                ' The column-path bindings below resolve against the current row of this view.
                ' They are re-applied on every lookup, and each SetBinding replaces the control's
                ' earlier binding. Discount is bound only for the "SL" ledger, so for other
                ' ledgers txtDiscount keeps its default text.
                DataContext = _headerTable.DefaultView
                If m_Ledger = "SL" Then bindingDiscount()
                bindingAccountName()
                bindingDateCreated()
                bindingCredit()
                bindingPriceType()
                bindingStatus()
                bindingRegion()
                bindingTaxLoc()
                bindingTaxNo()
                bindingShipMethod()
                bindingWebsite()
                bindingUserName()
                bindingPassword()
                bindingActive()

                m_CurrencySymbol = _headerTable.Rows(0).Item("CurrencySymbol")
                txtRowCount.Text = "Last Updated: " + _headerTable.Rows(0).Item("LastUpdated")
                lblCreditLimit.Text = "Credit Limit " + _headerTable.Rows(0).Item("CurrencySymbol")
            Else
                ' Clearing DataContext empties the bound controls. m_accountID becomes 0, so the
                ' transactions link then opens with account 0.
                DataContext = Nothing
                txtAccountID.Text = "-"
                txtAccountName.Text = ""
                m_CurrencySymbol = My.Settings.CurrencySymbol
                txtBalance.Text = RecordNotFound()
                m_accountID = 0
                txtBalance.Background = Brushes.Yellow
                txtRowCount.Text = RecordNotFound()
            End If
            ' Marking the fetched row unchanged means the only pending changes on _headerTable are
            ' edits made afterwards through the two-way bindings.
            _headerTable.AcceptChanges()

        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to get balance "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' KeepAlive keeps this page instance in the navigation journal, so going back returns to the
    ''' same loaded account rather than a new page. The link is then recoloured dark red as visited.
    ''' </summary>
    Private Sub MouseUp_HyperLinkCurrencyUpdate(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim tb As TextBlock = DirectCast(e.Source, TextBlock)
        KeepAlive = True
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)

        Dim p As New CurrencyPage
        ns.Navigate(p)
        tb.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub
    ''' <summary>
    ''' _isReady is held at 0 while the history table changes, so the search combo's
    ''' SelectionChanged and KeyDown handlers ignore the events those changes raise. Earlier entries
    ''' for the account are removed before the new row goes in at index 0, so each account appears
    ''' once, most recent first.
    ''' </summary>
    Private Sub storeSearchValue(ByVal AccountNo As Integer, ByVal AccountName As String)
        Dim drSearchValue As DataRow
        _isReady = 0
        removeAccountSearchValue(AccountNo)
        drSearchValue = dtSearchHistory.NewRow
        drSearchValue("Name") = AccountName
        drSearchValue("AccountNo") = AccountNo
        dtSearchHistory.Rows.InsertAt(drSearchValue, 0)
        dtSearchHistory.AcceptChanges()
        cmbSearchIndex.Text = ""
        cmbSearchIndex.Text = ""
        _isReady = 1
    End Sub
    ''' <summary>
    ''' The scan deletes the first row whose AccountNo is null or equal to the target, then calls
    ''' AcceptChanges so the row is really removed. It then restarts from the top by recursion and
    ''' leaves the loop, because the row indices have shifted. Reading a deleted but unaccepted row
    ''' would throw. Example for target 5 over [5, null, 5, 7]: the first pass gives [null, 5, 7],
    ''' then [5, 7], then [7], and the last pass finds nothing. The function always returns True.
    ''' </summary>
    Private Function removeAccountSearchValue(ByVal AccountNo As Integer) As Boolean
        For i As Integer = 0 To dtSearchHistory.Rows.Count - 1
            If IsDBNull(dtSearchHistory.Rows(i).Item("AccountNo")) Then
                dtSearchHistory.Rows(i).Delete()
                dtSearchHistory.AcceptChanges()
                removeAccountSearchValue(AccountNo)
                Exit For
            End If
            If dtSearchHistory.Rows(i).Item("AccountNo") = AccountNo Then
                dtSearchHistory.Rows(i).Delete()
                dtSearchHistory.AcceptChanges()
                removeAccountSearchValue(AccountNo)
                Exit For
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Read-only text boxes get no hover highlight, so only editable fields signal that they can be
    ''' changed.
    ''' </summary>
    Private Sub MouseEnter_UpdateMode(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim tb As TextBox = DirectCast(e.Source, TextBox)
        If tb.IsReadOnly = True Then Exit Sub
        tb.BorderBrush = Brushes.LightBlue
        tb.BorderThickness = New Thickness(1)
    End Sub
    Private Sub MouseLeave_UpdateModeLeave(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim tb As TextBox = DirectCast(e.Source, TextBox)
    End Sub
    ''' <summary>
    ''' This opens the transactions page for the current ledger and m_accountID, keeping this page
    ''' alive in the journal as the currency link does.
    ''' </summary>
    Private Sub MouseUp_HyperLinkBankAccountIDTransactions(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim tb As Run = DirectCast(e.Source, Run)
        KeepAlive = True
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        Dim p As New AccountTransactionsPage(m_Ledger, m_accountID)
        ns.Navigate(p)
        tb.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim tb As TextBlock = DirectCast(e.Source, TextBlock)
        tb.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim tb As TextBlock = DirectCast(e.Source, TextBlock)
        tb.TextDecorations = Nothing
    End Sub


#Region "binding"

    ''' <summary>
    ''' With TwoWay and PropertyChanged, each keystroke is written straight into the header row's
    ''' column. NotifyOnSourceUpdated raises SourceUpdated for every such write.
    ''' </summary>
    Private Sub bindingAccountName()
        Dim myBinding As Binding = New Binding("AccountName")
        myBinding.Mode = BindingMode.TwoWay
        myBinding.NotifyOnSourceUpdated = True
        myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtAccountName.SetBinding(TextBox.TextProperty, myBinding)
    End Sub
    Private Sub bindingDateCreated()
        ' OneTime reads the creation date once when bound and never writes it back.
        Dim myBinding As Binding = New Binding("DateRaised")
        myBinding.Mode = BindingMode.OneTime
        txtAccountCreated.SetBinding(TextBox.TextProperty, myBinding)
    End Sub
    Private Sub bindingDiscount()
        Dim myBinding As Binding = New Binding("Discount")
        myBinding.Mode = BindingMode.TwoWay
        myBinding.NotifyOnSourceUpdated = True
        myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtDiscount.SetBinding(TextBox.TextProperty, myBinding)
    End Sub
    Private Sub bindingCredit()
        Dim myBinding As Binding = New Binding("Limit")
        myBinding.Mode = BindingMode.TwoWay
        ' N2 shows two decimals with grouping, e.g. 1500 displays as 1,500.00 in cultures that use
        ' comma grouping.
        myBinding.StringFormat = "N2"
        myBinding.NotifyOnSourceUpdated = True
        myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtCreditLimit.SetBinding(TextBox.TextProperty, myBinding)
    End Sub
    Private Sub bindingPriceType()
        ' The combo bindings set SelectedValue, so each ID column must match the value path set on
        ' that combo's items; the type combo's path is TypeID.
        Dim myBinding As Binding = New Binding("TypeID")
        myBinding.Mode = BindingMode.TwoWay
        myBinding.NotifyOnSourceUpdated = True
        myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        cmbType.SetBinding(Selector.SelectedValueProperty, myBinding)
    End Sub
    Private Sub bindingStatus()
        Dim myBinding As Binding = New Binding("StatusID")
        myBinding.Mode = BindingMode.TwoWay
        myBinding.NotifyOnSourceUpdated = True
        myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        cmbStatus.SetBinding(Selector.SelectedValueProperty, myBinding)
    End Sub
    Private Sub bindingRegion()
        Dim myBinding As Binding = New Binding("RegionID")
        myBinding.Mode = BindingMode.TwoWay
        myBinding.NotifyOnSourceUpdated = True
        myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        cmbRegion.SetBinding(Selector.SelectedValueProperty, myBinding)
    End Sub
    Private Sub bindingTaxLoc()
        Dim myBinding As Binding = New Binding("LocCodeID")
        myBinding.Mode = BindingMode.TwoWay
        myBinding.NotifyOnSourceUpdated = True
        myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        cmbTaxLocation.SetBinding(Selector.SelectedValueProperty, myBinding)
    End Sub
    Private Sub bindingTaxNo()
        Dim myBinding As Binding = New Binding("TaxNo")
        myBinding.Mode = BindingMode.TwoWay
        myBinding.NotifyOnSourceUpdated = True
        myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtTaxNo.SetBinding(TextBox.TextProperty, myBinding)
    End Sub
    Private Sub bindingShipMethod()
        Dim myBinding As Binding = New Binding("ShipMethodID")
        myBinding.Mode = BindingMode.TwoWay
        myBinding.NotifyOnSourceUpdated = True
        myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        cmbDefaultShipMethod.SetBinding(Selector.SelectedValueProperty, myBinding)
    End Sub
    Private Sub bindingWebsite()
        Dim myBinding As Binding = New Binding("Website")
        myBinding.Mode = BindingMode.TwoWay
        myBinding.NotifyOnSourceUpdated = True
        myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtWebsite.SetBinding(TextBox.TextProperty, myBinding)
    End Sub
    Private Sub bindingUserName()
        Dim myBinding As Binding = New Binding("UserName")
        myBinding.Mode = BindingMode.TwoWay
        myBinding.NotifyOnSourceUpdated = True
        myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtUserName.SetBinding(TextBox.TextProperty, myBinding)
    End Sub
    Private Sub bindingPassword()
        Dim myBinding As Binding = New Binding("PassWord")
        myBinding.Mode = BindingMode.TwoWay
        myBinding.NotifyOnSourceUpdated = True
        myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtPassword.SetBinding(TextBox.TextProperty, myBinding)
    End Sub
    Private Sub bindingActive()
        Dim myBinding As Binding = New Binding("IsActive")
        myBinding.Mode = BindingMode.TwoWay
        myBinding.NotifyOnSourceUpdated = True
        myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        ' This ties the row's IsActive column to the checkbox state, replacing the default of
        ' checked set in readRegistryKeys.
        chkIsActive.SetBinding(ToggleButton.IsCheckedProperty, myBinding)
    End Sub

#End Region


#Region "print and print preview"
    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        stdprint()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The output is chosen by the selected tab's name, and any other tab prints nothing. The price
    ''' list prints a copy of dtContracts, so renaming DefaultContract to "d" and hiding columns
    ''' leaves the on-screen table untouched. LeadTime is hidden only if present, but LastUpdated is
    ''' hidden unconditionally and so must exist.
    ''' </summary>
    Private Sub stdprint()
        Dim ti As TabItem = TabControl1.SelectedItem
        Dim sPageName As String = ti.Name
        If sPageName = "TabPagePriceList" Then
            Dim p As New PrintGrids
            p.SourceTable = dtContracts.Copy
            If p.SourceTable.Columns.Contains("DefaultContract") Then
                p.SourceTable.Columns("DefaultContract").ColumnName = "d"
            End If

            If p.SourceTable.Columns.Contains("LeadTime") Then
                p.SourceTable.Columns("LeadTime").ColumnMapping = MappingType.Hidden
            End If
            p.SourceTable.Columns("LastUpdated").ColumnMapping = MappingType.Hidden
            p.PrintDatatable(getEntityType() & " Catalog ", "Account: " & txtAccountName.Text & "  (" & m_accountID.ToString & ")", "", "", False, True)

        ElseIf sPageName = "TabPageAddresses" Then
            printAddresses()
        ElseIf sPageName = "TabPageGraph" Then
            Dim p As New PrintGrids
            p.SourceTable = dtChart.Copy
            p.PrintDatatable(Title, cmbChartReport.Text, txtChart1Title.Text, txtChartSubTitle.Text, False, False)
        End If
    End Sub
    Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        stdexcel()
    End Sub

    ''' <summary>
    ''' The Excel export uses the same tab mapping but passes the live tables with all their
    ''' columns, without the renaming done for printing.
    ''' </summary>
    Private Sub stdexcel()
        Dim ti As TabItem = TabControl1.SelectedItem
        Dim sPageName As String = ti.Name
        If sPageName = "TabPagePriceList" Then
            Dim l As New ExcelPrintData
            l.CopyToExcel(dtContracts, "")
        ElseIf sPageName = "TabPageAddresses" Then
            Dim l As New ExcelPrintData
            l.CopyToExcel(dtAddress, "")
        ElseIf sPageName = "TabPageGraph" Then
            Dim l As New ExcelPrintData
            l.CopyToExcel(dtChart, "")

        End If
    End Sub
    ''' <summary>
    ''' A second argument of True to SetDataObject keeps the text on the clipboard after the
    ''' application exits.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim ti As TabItem = TabControl1.SelectedItem
        Dim sPageName As String = ti.Name
        If sPageName = "TabPagePriceList" Then
            Clipboard.SetDataObject(TableToString(dtContracts, True), True)
        ElseIf sPageName = "TabPageAddresses" Then
            Clipboard.SetDataObject(TableToString(dtAddress, True), True)
        ElseIf sPageName = "TabPageGraph" Then
            Clipboard.SetDataObject(TableToString(dtChart, True), True)
        End If
    End Sub

    ''' <summary>
    ''' This uses a System.Drawing PrintDocument inside a preview dialog sized to 65% of the primary
    ''' screen at zoom 1. The paging counters are reset before the real print so it starts from the
    ''' first address, not from where the preview's render pass stopped.
    ''' </summary>
    Private Sub printAddresses()
        Dim pr As System.Drawing.Printing.PrintDocument = New System.Drawing.Printing.PrintDocument()
        pr.DefaultPageSettings.Landscape = False
        pr.DocumentName = "Addresses"
        AddHandler pr.BeginPrint, AddressOf BeginPrint
        AddHandler pr.PrintPage, AddressOf printAddresses_PrintPage

        Dim pp As New VR.PrintPreview.EnhancedPrintPreviewDialog
        pp.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65
        pp.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65
        pp.PrintPreviewControl.Zoom = 1

        pp.Document = pr
        Dim result As Forms.DialogResult = pp.ShowDialog()
        If result = Forms.DialogResult.OK Then
            _listPosition = 0
            _pageCount = 0
            _pageTotal = 0
            pr.Print()
        End If
    End Sub
#End Region
    ''' <summary>
    ''' BeginPrint is raised at the start of every print run, including the preview's own render, so
    ''' each run starts at list position 0 and page 0.
    ''' </summary>
    Private Sub BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
        _listPosition = 0
        _pageCount = 0
        _pageTotal = 0
    End Sub

End Class
