' Builds and posts a supplier purchase invoice from delivery lines that the accounts service
' reports as not yet invoiced for the selected account. Choosing an account drives loadPage, which
' resets the currency and shipping state and then reloads, in order, the balance, tax location,
' lines, delivery address and standard shipping charge. linesTotals recomputes net, tax, total and
' outstanding from dtPreview, m_Shipping and the payments in dtPayment. The lf flag is held at 0
' while the page changes the account selection itself, so the selection handler does not reload.
' Posting validates the inputs and then calls glTransactions three times in sequence: journal
' header, ledger credit, then journal lines with taxes and payments. Option Compare Text makes the
' string comparisons here, such as ContractNo <> "", case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports gartara
Imports pelrirex
Imports PARAMO_PRO_SHARED_FUNCTIONS
Imports PARAMO_PRO_SHARED_FUNCTIONS.ControlPosition
Imports SD = System.Drawing
Imports Forms = System.Windows.Forms
Imports pro_db_instance
Imports System.Printing
Imports PrintPreview
Imports System.Data.OleDb
Imports System.Windows.Interop
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports System.Windows.Markup.XmlnsDictionary
Imports System.Windows.Threading

Public Partial Class PurchaseInvoicePage
    Inherits Page

    ''' <summary>
    ''' Invoice lines shown in dg1. loadRecords replaces this with the service result, and totals,
    ''' printing, export, supplier change and posting all read it.
    ''' </summary>
    Private dtPreview As New DataTable("records")
    ''' <summary>
    ''' Load flag. It is 0 while the page sets cmbAccountIDs itself, so
    ''' cmbAccountIDs_SelectionChanged skips loadPage, and 1 otherwise.
    ''' </summary>
    Private lf As Integer = 0
    Private lp As Integer
    Private pc As Integer
    Private dtShipping As New DataTable
    Private decimalsInv As Integer = 2
    ''' <summary>
    ''' Format for most displayed amounts: two decimals with group separators, so 1234.5 shows as
    ''' 1,234.50.
    ''' </summary>
    Private strRoundDec As String = "N2"
    ''' <summary>
    ''' Holds the tax codes for the current tax location. It computes line tax and total tax and
    ''' builds the tax journal table used at posting.
    ''' </summary>
    Private tfi As taxForInvoices = New taxForInvoices

    ''' <summary>
    ''' Balance row for the selected account. Readers require exactly one row before taking
    ''' currency, conversion rate, tax location or returns balance from it.
    ''' </summary>
    Private dtBalance As New DataTable("nodata")
    ''' <summary>
    ''' Payments on account applied to this invoice. getAmountPaid sums its Applied column, and
    ''' loadPage clears it whenever the account is reloaded.
    ''' </summary>
    Private dtPayment As New DataTable("nodata4")
    ''' <summary>
    ''' Last delivery address loaded. It also serves as a one-entry cache for isAddressCached.
    ''' </summary>
    Private dtDelAddress As New DataTable

    ''' <summary>
    ''' Shipping charge in the account's currency. Totals and posting add it to the net and tax.
    ''' </summary>
    Private m_Shipping As Decimal
    Private m_CurrencySymbol As String
    ''' <summary>
    ''' loadPage sets this to -1 and loadAccountBalance replaces it from the balance row. A value
    ''' still at -1 makes btnPost_Click refuse to post.
    ''' </summary>
    Private m_CurrencyID As Integer
    ''' <summary>
    ''' Units of account currency per unit of base currency. Base amounts are found by dividing by
    ''' it, so it must not be zero.
    ''' </summary>
    Private m_ConversionRate As Decimal
    ''' <summary>
    ''' Re-entrancy guard, because CommitEdit inside CellEditEnding raises CellEditEnding again.
    ''' </summary>
    Private isManualEditCommit As Boolean
    ''' <summary>
    ''' Running total of differences from payments whose rate differs from the invoice rate.
    ''' loadPage resets it to zero.
    ''' </summary>
    Private m_ForeignGainLoss As Decimal = 0
    ''' <summary>
    ''' Passed to the service when listing accounts, so the account list depends on the value given
    ''' to the constructor.
    ''' </summary>
    Private m_directAccountID As Integer

    Sub New(ByVal DirectAccountID As Integer)
        InitializeComponent()
        m_directAccountID = DirectAccountID
    End Sub

    ''' <summary>
    ''' Runs each time the page is shown. Child-page navigations set KeepAlive first, so on return
    ''' only the balance is refreshed and the entered invoice data stays in place.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        If Not KeepAlive Then
            Try
                ' Loading is suspended so that loadIndex selecting the first account does not
                ' trigger loadPage before the ship methods and payment schema exist. loadPage is
                ' then called once explicitly.
                lf = 0

                m_CurrencySymbol = My.Settings.CurrencySymbol

                ' Ship methods must be loaded before loadPage, because loadPage sets
                ' cmbDefaultShipMethod and getStandardShippingCharge indexes dtShipping.
                loadoeAttributes()
                loadIndex()
                lblShipmentCharges.Text = CLabels.ShipCharge
                lblShipMethod.Text = CLabels.ShipMethod
                statBarSettings()
                ' Must run before loadPage, because loadPage clears dtPayment and linesTotals
                ' reads the tax code list bound here.
                tableSchema()

                ' Restores the print-after-post choice from a per-user registry key named after
                ' the page. saveIndexes writes it as "True" or "False". When the key is missing,
                ' the checkbox keeps its default.
                Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)
                If key IsNot Nothing Then
                    ' When the value is absent, the default 0 converts to False.
                    chkPrint.IsChecked = Convert.ToBoolean(key.GetValue("print", 0))
                    key.Close()
                End If

                loadPage(False)
                lf = 1
            Catch ex As Exception
                ' Load failures are logged rather than thrown, so the page stays open with
                ' whatever was loaded before the error.
                ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
            End Try
        Else
            'back Button returns to none New entry there is a Problem returning from child page
            loadAccountBalance()
        End If

    End Sub

    Private Sub statBarSettings()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        ' Opens the help window modeless and centred, leaving this page usable.
        Dim fn As New ManualWindow(UserManual.AccountsIndex, WindowTitle)
        fn.WindowStartupLocation = WindowStartupLocation.CenterScreen
        fn.Show()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Returns to the previous page when the journal allows it. Otherwise it opens the
        ' dashboard.
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim NavService As NavigationService = NavigationService.GetNavigationService(Me)
            Dim nextPage As Page = New DashboardPage()
            NavService.Navigate(nextPage)
        End If
    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Printing is attempted only when at least one printer is installed.
        If PrinterSettings.InstalledPrinters.Count > 0 Then
            stdprint()
        Else
            MsgBox("No installed printers found", MsgBoxStyle.OkOnly, Me.Title)
        End If
    End Sub

    ''' <summary>
    ''' Prints a copy of the lines, so hiding columns on the copy leaves dtPreview and the grid
    ''' unchanged. Nothing is printed when no account is selected.
    ''' </summary>
    Private Sub stdprint()
        If cmbAccountIDs.SelectedIndex < 0 Then
            Exit Sub
        End If

        Dim i As Integer
        Dim p As DataRowView
        Dim pg As New PrintGrids
        pg.SourceTable = dtPreview.Copy
        Dim colClear As Boolean = False

        ' ContractNo stays in the printout only if at least one row has a non-empty value.
        ' TaxCode, when present, is always hidden.
        For i = 0 To pg.SourceTable.Rows.Count - 1
            If pg.SourceTable.Rows(i).Item("ContractNo") <> "" Then colClear = True
        Next

        If Not colClear Then pg.SourceTable.Columns("ContractNo").ColumnMapping = MappingType.Hidden

        If pg.SourceTable.Columns.Contains("TaxCode") Then
            pg.SourceTable.Columns("TaxCode").ColumnMapping = MappingType.Hidden
        End If

        p = CType(cmbAccountIDs.SelectedItem, DataRowView)

        ' Heading lines show the account name and number, the invoice number, total and amount due
        ' as currently displayed, and the status caption. The displayed texts are used, so the
        ' printout matches the screen.
        pg.PrintDatatable(Title.ToString, "Account:  " + p("Name") + "  (" + cmbAccountIDs.SelectedValue.ToString + ")", "Invoice No: " + txtPurchaseJournalInvoiceNo.Text + "     Total: " + txtTotalInvoiceValue.Text + "   Amount Due: " & txtOutstanding.Text, "Status: " + txtCaptionText.Text, True, True)
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdexcel()
    End Sub

    Private Sub stdexcel()
        Dim ec As New ExcelPrintData
        ' Exports the whole lines table, including its hidden-mapped columns, to a spreadsheet.
        ec.CopyToExcel(dtPreview, "")
    End Sub

    ''' <summary>
    ''' Reloads the account list and reselects by position, not by account number. If the list has
    ''' changed, the same index can land on another account.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If cmbAccountIDs.SelectedIndex < 0 Then
            Exit Sub
        End If

        ' Loading is held off while the list is rebuilt and the index restored, so loadPage runs
        ' once, below.
        lf = 0

        Dim UndoDirectCustomerIndex As Integer = cmbAccountIDs.SelectedIndex

        loadIndex()

        cmbAccountIDs.SelectedIndex = UndoDirectCustomerIndex

        loadPage(False)

        lf = 1
    End Sub

    Private Sub btnCopyToClipBoard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Passing True keeps the text on the clipboard after the application exits.
        Clipboard.SetDataObject(TableToString(dtPreview, True), True)
    End Sub

    Private Sub loadoeAttributes()

        Try

            ' Setting the value path lets loadPage select the method by ShipMethodID.
            ' getStandardShippingCharge relies on SelectedIndex matching the dtShipping row order,
            ' since the combo shows dtShipping.DefaultView.
            cmbDefaultShipMethod.SelectedValuePath = "ShipMethodID"
            dtShipping = ShipMethodsPlusNonStandard()
            cmbDefaultShipMethod.ItemsSource = dtShipping.DefaultView

        Catch ex As Exception
            Dim msg As String = Me.Title + " , Error  - unable to read ship methods "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

    End Sub

    Private Sub dg1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        setLineEditTextPositions()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Commits the whole row so the edited price or quantity reaches dtPreview before linesTotals
    ''' recalculates. The flag stops the nested CellEditEnding raised by CommitEdit from committing
    ''' and totalling a second time.
    ''' </summary>
    Private Sub dataGrid_CellEditEnding(ByVal sender As Object, ByVal e As DataGridCellEditEndingEventArgs)

        If Not isManualEditCommit Then
            isManualEditCommit = True
            Dim grid As DataGrid = CType(sender, DataGrid)
            grid.CommitEdit(DataGridEditingUnit.Row, True)
            isManualEditCommit = False
            linesTotals()
        End If

    End Sub

    Private Sub tableSchema()
        ' Starts with an empty payment table that has the service's schema. Payments added by
        ' applyDebits are posted with the invoice.
        dtPayment = glTransactions.getReturnInvoicePayTableSchema()
        dtPayment.MinimumCapacity = 1

        cmbPayments.ItemsSource = dtPayment.DefaultView
        ' Tax code list for the current location. btnPost_Click requires at least one entry.
        cmbAddTaxes.ItemsSource = tfi.dtCodesSetUp.DefaultView

    End Sub

    Private Sub MouseUp_HyperLinkCurrencyUpdate(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim hyperlink As TextBlock = CType(e.Source, TextBlock)
        ' KeepAlive keeps this page's state for when the user navigates back, and Page_Loaded then
        ' only refreshes the balance.
        KeepAlive = True

        Dim NavService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim nextPage As Page = New CurrencyPage()
        NavService.Navigate(nextPage)

        hyperlink.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub

#Region "indices"
    ''' <summary>
    ''' Lists accounts with uninvoiced deliveries. The channel is closed on success; on failure it
    ''' is aborted and the error rethrown, since a faulted channel cannot be closed normally.
    ''' Selecting the first row raises SelectionChanged, so callers set lf to 0 first.
    ''' </summary>
    Private Sub loadIndex()   'account ids

        cmbAccountIDs.ItemsSource = Nothing
        cmbAccountIDs.SelectedValuePath = "AccountNo"

        Dim obj As IAccountsJ = ChannelFactoryAJ.CreateChannel()
        Try
            cmbAccountIDs.ItemsSource = obj.pjAccountsNotInvoiced(m_directAccountID, My.Settings.UserID, m_UserS).DefaultView
            CType(obj, IChannel).Close()
        Catch
            CType(obj, IChannel).Abort()
            Throw
        End Try

        If cmbAccountIDs.Items.Count > 0 Then
            cmbAccountIDs.SelectedIndex = 0
        End If

        ' Tooltip shows how many accounts were found.
        cmbAccountIDs.ToolTip = Strings1.RecordsFound(cmbAccountIDs.Items.Count)
    End Sub

    Private Sub cmbAccountIDs_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)

        ' Skipped while the page sets the selection itself.
        If lf = 0 Then
            e.Handled = True
            Exit Sub
        End If

        loadPage(False)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Moves the current preview lines to another supplier on the server. It runs only while
    ''' posting is enabled, that is while lines are loaded and not yet posted.
    ''' </summary>
    Private Sub btnConvertSupplier_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        If cmbAccountIDs.SelectedIndex < 0 Then
            Exit Sub
        End If
        If Not btnPost1.IsEnabled Then
            Exit Sub
        End If

        Dim p As New AccountIndexDialog(0, -1)
        p.isCustomer = False
        p.Top = (SystemParameters.PrimaryScreenHeight - p.Height) / 2
        p.Left = (SystemParameters.PrimaryScreenWidth - p.Width) / 2

        Dim y As Integer
        Dim obj As IAccountsJ
        Dim dt As DataTable
        If p.ShowDialog = True Then

            obj = ChannelFactoryAJ.CreateChannel()
            Try
                ' The server returns 99 for success. The table passed in holds only the
                ' TransactionIDs of the lines being moved.
                y = obj.pjChangeAccountBeforeInvoicing(getUpdateSupplierTable, p.retnAccountID, My.Settings.UserID, m_UserS)
                CType(obj, IChannel).Close()
            Catch
                CType(obj, IChannel).Abort()
                Throw
            End Try

            If y = 99 Then

                ' Replaces the account list with a single row for the chosen supplier. The columns
                ' that loadPage reads from an account row are added to it.
                lf = 0
                cmbAccountIDs.SelectedValuePath = "AccountNo"

                dt = New DataTable
                ' Columns are added to a copy, leaving the table returned by the lookup unchanged.
                dt = SupplierIndexFind("", 0, p.retnAccountID, True, True).Copy

                dt.Columns.Add("AddressID", GetType(Integer))
                dt.Columns.Add("ShipMethodID", GetType(Integer))
                dt.Columns.Add("dsLine", GetType(Boolean))

                ' Assumes the lookup returned at least one row; an empty result throws here.
                ' loadPage converts dsLine True with CInt, which gives -1, so getAddresses takes
                ' neither its 1 nor its 2 branch.
                dt.Rows(0)("AddressID") = 0
                dt.Rows(0)("ShipMethodID") = -2
                dt.Rows(0)("dsLine") = True

                cmbAccountIDs.ItemsSource = dt.DefaultView
                If cmbAccountIDs.Items.Count > 0 Then
                    cmbAccountIDs.SelectedIndex = 0
                End If
                lf = 1
                ' Passing True keeps dtPreview, because the same lines now belong to the new
                ' supplier.
                loadPage(True)
                cmbAccountIDs.ToolTip = Strings1.RecordsFound(cmbAccountIDs.Items.Count)
                txtCaptionText.Text = Strings1.RecordUpdated
            Else
                txtCaptionText.Text = StringsE.TrnFailedAtServer
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds a one-column table with the TransactionID of every preview line. AcceptChanges marks
    ''' the rows Unchanged before they are sent.
    ''' </summary>
    Private Function getUpdateSupplierTable() As DataTable
        Dim dt As New DataTable("nodata")
        dt.Columns.Add("TransactionID", GetType(Integer))
        Dim dr As DataRow
        For i As Integer = 0 To dtPreview.Rows.Count - 1
            dr = dt.NewRow
            dr.Item("TransactionID") = dtPreview.Rows(i).Item("TransactionID")
            dt.Rows.Add(dr)
        Next
        dt.AcceptChanges()
        Return dt
    End Function

    ''' <summary>
    ''' Resets the currency to base with rate 1 and the shipping to zero. If no account is selected
    ''' or the balance lookup fails, the totals are then shown in base currency. accountno stays -2
    ''' when nothing is selected. Returns False after logging any error.
    ''' </summary>
    Private Function loadPage(ByVal changeSupplier As Boolean) As Boolean

        Try
            m_CurrencySymbol = My.Settings.CurrencySymbol
            m_CurrencyID = -1
            m_ConversionRate = 1
            m_Shipping = 0

            Dim accountno As Integer = -2
            Dim AddressID As Integer
            Dim dsLine As Integer
            Dim ShipMethodID As Integer

            If cmbAccountIDs.SelectedIndex >= 0 Then

                accountno = CInt(cmbAccountIDs.SelectedValue)
                Dim p As DataRowView = CType(cmbAccountIDs.SelectedItem, DataRowView)

                ' AddressID, ShipMethodID and dsLine come from the account row. They select which
                ' deliveries are loaded and are passed again at posting.
                AddressID = CInt(p("AddressID"))
                ShipMethodID = CInt(p("ShipMethodID"))
                dsLine = CInt(p("dsLine"))

                lf = 0
                cmbDefaultShipMethod.SelectedValue = p("ShipMethodID")
                lf = 1

            End If

            ' Payments and gain/loss belong to the previous account, so both are cleared.
            m_ForeignGainLoss = 0
            dtPayment.Clear()

            ' Balance must load first. loadLocationCodes takes the tax location from dtBalance,
            ' and loadRecords takes the currency symbol from it.
            loadAccountBalance()
            loadLocationCodes()
            txtCaptionText.Text = Strings1.StatusPreview
            txtPurchaseJournalInvoiceNo.Text = ""

            ' When the supplier has just been changed, the existing lines are kept and not fetched
            ' again.
            If Not changeSupplier Then
                dtPreview.Clear()
                loadRecords(accountno, AddressID, ShipMethodID, dsLine)
            End If

            ' Posting is enabled only when there are lines.
            If dtPreview.Rows.Count > 0 Then
                btnPost1.IsEnabled = True
            Else
                btnPost1.IsEnabled = False
            End If

            getAddresses(AddressID, dsLine)

            ' Replaces any manually entered shipping with the standard charge for the selected
            ' method, converted at the account's rate.
            m_Shipping = getStandardShippingCharge()

            linesTotals()
            txtPurchaseJournalInvoiceNo.Focus()

        Catch ex As Exception
            Dim msg As String = Me.Title + " , Error  - unable to read account index  "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Requires exactly one balance row. It sets the currency fields and enables payments on
    ''' account only when rtnBalance is above zero. For a foreign-currency account it shows the GL
    ''' rate in the balance (N2) and the current rate beside the currency link (N5), so a rate of
    ''' 1.234567 shows as "@ 1.23457".
    ''' </summary>
    Private Sub loadAccountBalance()

        Dim SelectedIndex As Integer
        Dim cust As String
        Dim msg As String

        Try
            SelectedIndex = cmbAccountIDs.SelectedIndex
            If SelectedIndex < 0 Then
                enableReturnsButton(False)
                Exit Sub
            End If

            ' The currency link is hidden by default and shown again only for a foreign-currency
            ' account.
            txtCurrencyUpdate.Visibility = Windows.Visibility.Hidden
            imgCurrencyUpdate.Visibility = Windows.Visibility.Hidden

            dtBalance = AccountBalance(ReportEnums.Source.Supplier, cmbAccountIDs.SelectedValue, "")

            If dtBalance.Rows.Count = 1 Then

                m_CurrencySymbol = dtBalance.Rows(0).Item("CurrencySymbol")
                m_ConversionRate = dtBalance.Rows(0).Item("ConversionRate")
                m_CurrencyID = dtBalance.Rows(0).Item("CurrencyID")

                If dtBalance.Rows(0).Item("rtnBalance") > 0 Then
                    enableReturnsButton(True)
                Else
                    enableReturnsButton(False)
                End If

                cust = ""
                If m_CurrencyID <> My.Settings.CurrencyID Then
                    cust = " @ " + Convert.ToDecimal(dtBalance.Rows(0).Item("GLConversionRate")).ToString("N2")
                    imgCurrencyUpdate.Visibility = Windows.Visibility.Visible
                    txtCurrencyUpdate.Visibility = Windows.Visibility.Visible
                    txtCurrencyUpdate.Text = "@ " + Convert.ToDecimal(dtBalance.Rows(0).Item("ConversionRate")).ToString("N5")
                End If

                txtBalance.Text = BalanceSuffix(m_CurrencySymbol, Convert.ToDecimal(dtBalance.Rows(0).Item("BalanceValue")), "") + cust

            Else
                ' In this case the currency fields keep loadPage's values: base symbol, rate 1 and
                ' ID -1. The ID of -1 blocks posting.
                txtBalance.Text = "Balance not found"
                enableReturnsButton(False)
            End If

            ' Resets the colour set when the transactions link was followed.
            txtBalance.Foreground = Brushes.Black

        Catch ex As Exception
            msg = Me.Title + " , Error  - unable to get balance "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

    End Sub

    Private Sub MouseUp_NavAccountEdit(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        KeepAlive = True
        Dim nextPage As Page = New AccountPage("PL", CInt(cmbAccountIDs.SelectedValue))

        Me.NavigationService.Navigate(nextPage)

    End Sub

    Private Sub MouseUp_HyperLinkAccountIDTransactions(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim NavService As NavigationService

        KeepAlive = True
        NavService = NavigationService.GetNavigationService(Me)
        Dim nextPage As Page = New AccountTransactionsPage("PL", CInt(cmbAccountIDs.SelectedValue))
        NavService.Navigate(nextPage)
        txtBalance.Foreground = Brushes.DarkRed
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Renders the delivery address as contact, name and address runs, skipping the lookup when
    ''' this AddressID is already loaded. With no address rows it shows AlternateAddresses text
    ''' instead. The name defaults to the user's configured account name; dsLine 2 uses the name of
    ''' the customer account linked to the address; dsLine 1, or UseName on the address, uses the
    ''' address's own name.
    ''' </summary>
    Private Sub getAddresses(ByVal AddressID As Integer, ByVal dsLine As Integer)

        If isAddressCached(AddressID) Then Exit Sub

        lblAddress.Inlines.Clear()
        dtDelAddress = Addresses.loadAddressNoCacheDB(AddressID)

        If dtDelAddress.Rows.Count = 0 Then
            lblAddress.Text = AlternateAddresses(AddressID)
            Exit Sub
        End If

        Dim accountName As String = My.Settings.AccountName
        If dsLine = 1 Then
            dtDelAddress.Rows(0).Item("UseName") = True
        ElseIf dsLine = 2 Then
            ' Assumes the customer balance lookup returns a row.
            Dim dt As DataTable = AccountBalance(ReportEnums.Source.Customer, dtDelAddress.Rows(0).Item("AccountID"), "")
            accountName = dt.Rows(0).Item("AccountName")
        End If

        If dtDelAddress.Rows(0).Item("UseName") Then
            accountName = dtDelAddress.Rows(0).Item("Name")
        End If

        Dim runName As New Run("  " + accountName + "   ")
        runName.FontWeight = FontWeights.DemiBold

        Dim runAddress As New Run(dtDelAddress.Rows(0).Item("Street").ToString + " " + dtDelAddress.Rows(0).Item("Line2").ToString + " " + dtDelAddress.Rows(0).Item("Line3").ToString + " " + dtDelAddress.Rows(0).Item("PostCode").ToString + " " + dtDelAddress.Rows(0).Item("Country").ToString)

        Dim runContact As New Run(CType(dtDelAddress.Rows(0).Item("Contact"), String))
        ' The contact run is added first, and only when the contact text is non-empty.
        If dtDelAddress.Rows(0).Item("Contact").ToString.Length > 0 Then
            lblAddress.Inlines.Add(runContact)
        End If

        lblAddress.Inlines.Add(runName)
        lblAddress.Inlines.Add(runAddress)

    End Sub

    ''' <summary>
    ''' Returns True only when an account is selected and dtDelAddress already holds a row with this
    ''' AddressID. For example, reselecting an account whose AddressID is 7 when address 7 is loaded
    ''' skips the database call.
    ''' </summary>
    Private Function isAddressCached(ByVal AddressID As Integer) As Boolean
        Dim SelectedIndex As Integer

        SelectedIndex = cmbAccountIDs.SelectedIndex
        If SelectedIndex < 0 Then Return False

        For i As Integer = 0 To dtDelAddress.Rows.Count - 1
            If Convert.ToInt32(dtDelAddress.Rows(i).Item("AddressID")) = AddressID Then
                Return True
            End If
        Next i

        Return False
    End Function

#End Region

#Region "payments"
    Private Sub cmb_SelectedChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Marks the event handled so the selection change does not bubble to parent handlers.
        e.Handled = True
    End Sub

    Private Sub btnBalancePayment_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        If cmbAccountIDs.SelectedIndex < 0 Then
            Exit Sub
        End If

        applyDebits(CInt(cmbAccountIDs.SelectedValue))

    End Sub

    ''' <summary>
    ''' Opens the payment selection dialog in mode 2 for this account. On OK it rejects a payment
    ''' already added, caps the amount to what is outstanding, warns on a rate mismatch but still
    ''' adds the row, and records any foreign exchange difference.
    ''' </summary>
    Private Sub applyDebits(ByVal accountID As Integer)
        Dim Payment As Decimal
        Dim p As New acc_inv_returnspayment_select_dlg(2, accountID, m_CurrencySymbol)
        p.Top = (SystemParameters.PrimaryScreenHeight - p.Height) / 2
        p.Left = (SystemParameters.PrimaryScreenWidth - p.Width) / 2
        p.Title = txtBalancePaymentBtn.Text

        p.ShowDialog()
        If p.DialogResult = True Then

            If Not checkPaymentNotLoaded(p.returnNoteID, p.returnConversionRate) Then Exit Sub

            ' Example: with a total of 500 and 200 already applied, a selected 400 is capped to
            ' 300. An amount of zero or less stops here.
            Payment = checkPayment(p.returnValue)

            If Payment <= 0 Then Exit Sub

            If m_ConversionRate <> p.returnConversionRate Then
                MessageBox.Show("Payment conversion rate does not match", Me.Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            End If

            ' The capped amount is added with the payment's own conversion rate and note ID.
            ' Posting later sends this row.
            dtPayment = glTransactions.InvoicePaymentsAddRow(dtPayment, 0, Payment, p.returnNoteNo & " " & p.returnCode & " ", DocumentEnums.glTrnTypes.XPay, 0, m_CurrencyID, p.returnConversionRate, p.returnNoteID, False)

            If p.returnConversionRate <> m_ConversionRate Then
                ' Only payments at a rate different from the invoice rate produce a gain or loss.
                fxGainLossGLAdjustment(Payment, p.returnConversionRate)
            End If

            ' Shows the newest payment first and puts its reference in the status caption.
            cmbPayments.SelectedIndex = 0
            txtCaptionText.Text = p.returnNoteNo & " " & p.returnCode & "   " & TransactionCodeName(DocumentEnums.glTrnTypes.XPay)

            linesTotals()
        End If
    End Sub

    ''' <summary>
    ''' Converts the payment to base currency at both the invoice rate and the payment rate and
    ''' accumulates the difference. Example: a payment of 110 at an invoice rate of 1.10 gives 100,
    ''' at a payment rate of 1.00 gives 110, so 10 is added. Both rates must be non-zero.
    ''' </summary>
    Private Function fxGainLossGLAdjustment(ByVal payment As Decimal, ByVal paymentConversionRate As Decimal) As Decimal
        Dim PayBase As Decimal = payment / m_ConversionRate
        Dim PayForeign As Decimal = payment / paymentConversionRate
        Dim GainLoss As Decimal

        GainLoss = (PayForeign - PayBase)

        m_ForeignGainLoss += GainLoss
        Return GainLoss
    End Function

    ''' <summary>
    ''' Rejects a payment whose PaymentID is already in dtPayment, so one payment cannot be applied
    ''' twice.
    ''' </summary>
    Private Function checkPaymentNotLoaded(ByVal PaymentID As Integer, ByVal ConversionRate As Decimal) As Boolean

        For i As Integer = 0 To dtPayment.Rows.Count - 1
            If Convert.ToInt32(dtPayment.Rows(i).Item("PaymentID")) = PaymentID Then
                MessageBox.Show("Payment already loaded", Me.Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                Return False
            End If
        Next i

        Return True
    End Function

    ''' <summary>
    ''' Outstanding is the total rounded to two decimals minus the payments so far. The payment is
    ''' capped to that amount. A result of zero or less shows a message, and the caller then stops.
    ''' </summary>
    Private Function checkPayment(ByVal Payment As Decimal) As Decimal
        Dim res As Decimal

        res = Math.Round(Convert.ToDecimal(txtTotalInvoiceValue.Tag), 2) - getAmountPaid()

        If Payment > res Then Payment = res

        If Payment <= 0 Then
            MessageBox.Show("No payment required", Me.Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
        End If

        Return Payment
    End Function

    ''' <summary>
    ''' Sum of Applied over all payment rows. Zero when none have been added.
    ''' </summary>
    Private Function getAmountPaid() As Decimal
        Dim TotalPaid As Decimal

        For i As Integer = 0 To dtPayment.Rows.Count - 1
            TotalPaid = TotalPaid + Convert.ToDecimal(dtPayment.Rows(i).Item("Applied"))
        Next

        Return TotalPaid

    End Function

    ''' <summary>
    ''' Concatenates reference, currency symbol and two-decimal amount for each payment, for example
    ''' "REF $50.00   ".
    ''' </summary>
    Private Function getPaymentstring() As String
        Dim res As String = ""
        For i As Integer = 0 To dtPayment.Rows.Count - 1
            res = res & dtPayment.Rows(i).Item("PayRef").ToString & " " & m_CurrencySymbol & Convert.ToDecimal(dtPayment.Rows(i).Item("Applied")).ToString("N2") + "   "
        Next
        Return res
    End Function

    ''' <summary>
    ''' Dims the payment controls and swaps the button icon to match its enabled state. The label
    ''' and tooltip text are reset on every call.
    ''' </summary>
    Private Sub enableReturnsButton(ByVal isEnabled As Boolean)
        txtBalancePaymentBtn.Text = "Payments on Account"
        btnBalancePayment.ToolTip = "Payments on Account"

        If Not isEnabled Then
            lblPaid.Opacity = 0.25
            cmbPayments.Opacity = 0.25
            btnBalancePayment.IsEnabled = False

            ' Pack URIs load the icon images from a referenced assembly's resources.
            Dim uriSourceNo As String = "pack://application:,,,/pelrirex;component/images/favourites_grey.png"
            imgbtnBalancePayment.Source = TryCast(New ImageSourceConverter().ConvertFromString(uriSourceNo), ImageSource)
        Else
            lblPaid.Opacity = 0.9
            cmbPayments.Opacity = 0.9
            btnBalancePayment.IsEnabled = True

            Dim uriSource As String = "pack://application:,,,/pelrirex;component/images/favourites.png"
            imgbtnBalancePayment.Source = TryCast(New ImageSourceConverter().ConvertFromString(uriSource), ImageSource)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Stores the outstanding amount as a Decimal in Tag and shows it formatted. It never goes
    ''' below zero: with a total of 120, paying 50 leaves 70 and paying 150 leaves 0. The tooltip
    ''' shows the total paid, and is cleared when there are no payments.
    ''' </summary>
    Private Sub setOS(ByVal cursymbol As String)

        If getAmountPaid() > 0 Then
            If getAmountPaid() >= Convert.ToDecimal(txtTotalInvoiceValue.Tag) Then
                txtOutstanding.Tag = Convert.ToDecimal(0)
                txtOutstanding.Text = cursymbol + Convert.ToDecimal(txtOutstanding.Tag).ToString(strRoundDec)
                cmbPayments.ToolTip = "Payments: " + cursymbol + Convert.ToDecimal(getAmountPaid()).ToString("N2")
            Else
                ' Tag values are Objects, so this subtraction is resolved at run time.
                txtOutstanding.Tag = txtTotalInvoiceValue.Tag - getAmountPaid()
                txtOutstanding.Text = cursymbol + Convert.ToDecimal(txtOutstanding.Tag).ToString(strRoundDec)
                cmbPayments.ToolTip = "Payments: " + cursymbol + Convert.ToDecimal(getAmountPaid()).ToString("N2")
            End If
        Else
            cmbPayments.ToolTip = Nothing
            txtOutstanding.Tag = txtTotalInvoiceValue.Tag
            txtOutstanding.Text = cursymbol + Convert.ToDecimal(txtOutstanding.Tag).ToString("N2")
        End If

    End Sub

#Region "navigation"
    ''' <summary>
    ''' Opens the order lines for the selected grid row's job. This requires a selected row, because
    ''' p is read from SelectedItem.
    ''' </summary>
    Private Sub MouseUp_HyperLinkLineNo(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim hyperlink As TextBlock = CType(e.Source, TextBlock)
        Dim p As DataRowView = CType(dg1.SelectedItem, DataRowView)

        Dim NavService As NavigationService = NavigationService.GetNavigationService(Me)

        KeepAlive = True
        Dim nextPage As Page = New ProdItemOrderPage(CriteriaOrderLines.Job, CInt(p("JobNoID")))
        NavService.Navigate(nextPage)
        hyperlink.Foreground = Brushes.DarkRed
    End Sub

    Private Sub MouseUp_HyperLinkItemNumber(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim hyperlink As TextBlock = CType(e.Source, TextBlock)

        Dim NavService As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        ' The link text itself is the item number passed to the details page.
        Dim nextPage As Page = New ItemDetailsPage(hyperlink.Text)
        NavService.Navigate(nextPage)
        hyperlink.Foreground = Brushes.DarkRed
    End Sub

    Private Sub MouseUp_NavAccount(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        KeepAlive = True
        Dim hyperlink As TextBlock = CType(e.Source, TextBlock)
        ' The account number comes from the link's Tag.
        Dim nextPage As Page = New AccountPage("PL", Convert.ToInt32(hyperlink.Tag))
        Me.NavigationService.Navigate(nextPage)
        hyperlink.Foreground = Brushes.DarkRed
    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim hyperlink As TextBlock = CType(e.Source, TextBlock)
        hyperlink.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim hyperlink As TextBlock = CType(e.Source, TextBlock)
        hyperlink.TextDecorations = Nothing
    End Sub
#End Region

#Region "lines"
    ''' <summary>
    ''' Fetches the deliveries that match the account, address, ship method and dsLine. The result
    ''' becomes the new dtPreview, so the grid is rebound to it. Internal columns are marked Hidden,
    ''' as stdprint does for ContractNo and TaxCode. On failure the channel is aborted and the error
    ''' logged.
    ''' </summary>
    Private Sub loadRecords(ByVal AccountID As Integer, ByVal AddressID As Integer, ByVal ShipMethodID As Integer, ByVal dsLine As Integer)
        Dim symbol As String
        Dim obj As IAccountsJ
        Try
            Me.Cursor = Cursors.Wait

            obj = ChannelFactoryAJ.CreateChannel()
            dtPreview = obj.pjloadDeliveryDetails(AccountID, AddressID, ShipMethodID, dsLine, My.Settings.UserID, m_UserS)
            CType(obj, IChannel).Close()

            dtPreview.Columns("TransactionID").ColumnMapping = MappingType.Hidden
            dtPreview.Columns("uomMultiple").ColumnMapping = MappingType.Hidden
            dtPreview.Columns("JobNoID").ColumnMapping = MappingType.Hidden

            ' The service result may lack this column, so it is added when missing and filled with
            ' the account's symbol on every row. The base symbol is used when no balance row was
            ' found.
            If Not dtPreview.Columns.Contains("CurrencySymbol") Then
                dtPreview.Columns.Add("CurrencySymbol", GetType(String))
            End If
            dtPreview.Columns("CurrencySymbol").ColumnMapping = MappingType.Hidden
            symbol = My.Settings.CurrencySymbol
            If dtBalance.Rows.Count = 1 Then
                symbol = dtBalance.Rows(0).Item("CurrencySymbol")
            End If

            For i As Integer = 0 To dtPreview.Rows.Count - 1
                dtPreview.Rows(i)("CurrencySymbol") = symbol
            Next

            dg1.ItemsSource = dtPreview.DefaultView
            displayContractColumn()
            setLineEditTextPositions()
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            If obj IsNot Nothing Then CType(obj, IChannel).Abort()
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Records"), ex, False)

        End Try

    End Sub

    ''' <summary>
    ''' Shows the ContractNo column only when at least one line has a contract number.
    ''' </summary>
    Private Sub displayContractColumn()
        Dim displayCol As Boolean = False
        For i As Integer = 0 To dtPreview.Rows.Count - 1
            If dtPreview.Rows(i).Item("ContractNo") <> "" Then displayCol = True
        Next

        If displayCol Then
            ContractNoColumn.Visibility = Windows.Visibility.Visible
        Else
            ContractNoColumn.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub btnPreviousPreview_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Moves up one row, stopping at the first row.
        If dg1.Items.Count > 0 AndAlso (dg1.SelectedIndex >= 1) Then dg1.SelectedIndex -= 1
    End Sub

    Private Sub btnNextPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        MovePreviewNext()
    End Sub

    Private Sub MovePreviewNext()
        ' Moves down one row, stopping at the last row.
        If dg1.Items.Count > 0 AndAlso (dg1.SelectedIndex < dg1.Items.Count - 1) Then dg1.SelectedIndex += 1
    End Sub

    ''' <summary>
    ''' Removes the selected line from the preview only. AcceptChanges makes the deletion final, so
    ''' counts and totals exclude it. The row above is selected next: deleting index 3 selects 2,
    ''' and deleting 0 selects the new first row.
    ''' </summary>
    Private Sub btnRemovePreview_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim p As DataRowView
        Dim i As Integer = dg1.SelectedIndex
        If i < 0 Then
            Exit Sub
        End If
        p = CType(dg1.SelectedItem, DataRowView)
        p.Delete()
        dtPreview.AcceptChanges()
        If i > 0 Then i -= 1
        If dg1.Items.Count > 0 Then
            dg1.SelectedIndex = i
        End If
        linesTotals()
    End Sub

    Private Sub setLineEditTextPositions()
        Dim p As Integer = dg1.SelectedIndex
        ' Shows "Row 0 of n" when no row is selected, since SelectedIndex is then -1.
        lblRowPreview.Text = "Row " + (p + 1).ToString + " of " & dtPreview.Rows.Count.ToString

    End Sub
#End Region

#Region "shipping"
    ''' <summary>
    ''' Any change of ship method replaces the shipping charge with that method's standard charge.
    ''' </summary>
    Private Sub cmbDefaultShipMethod_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        m_Shipping = getStandardShippingCharge()
        linesTotals()
        e.Handled = True
    End Sub

    Private Sub updateShippingCharge()
        ' Applies a manually typed charge only when DecimalValidate accepts the text.
        ' MouseEnter_CurrencySymbol removes the symbol first so the text can parse.
        If DecimalValidate(txtShipmentCharges) Then
            m_Shipping = Convert.ToDecimal(txtShipmentCharges.Text)
            linesTotals()
        End If
    End Sub
#End Region

#Region "totals"
    ''' <summary>
    ''' Clears the validation highlights and shows shipping and net. It asks tfi for the tax on the
    ''' lines plus shipping, then stores total = tax + net + shipping as a Decimal in Tag. Example:
    ''' net 200, shipping 10 and tax 42 give 252. Outstanding is recomputed at the end.
    ''' </summary>
    Private Sub linesTotals()
        Try

            txtPurchaseJournalInvoiceNo.Background = Brushes.White
            cmbAddTaxes.Background = Brushes.White
            txtNet1.Background = Brushes.White

            txtShipmentCharges.Text = m_CurrencySymbol & m_Shipping.ToString(strRoundDec)
            txtNet1.Text = m_CurrencySymbol & NetValue.ToString(strRoundDec)
            Dim TaxValue As Decimal = tfi.setTaxesInvoiceLines(dtPreview, m_Shipping, 0, m_CurrencySymbol)
            txtTotalInvoiceValue.Tag = TaxValue + NetValue() + m_Shipping
            txtTotalInvoiceValue.Text = m_CurrencySymbol & Convert.ToDecimal(txtTotalInvoiceValue.Tag).ToString(strRoundDec)

            lblTaxLocation.ToolTip = "Total Tax " & m_CurrencySymbol + TaxValue.ToString(strRoundDec)
            If cmbAddTaxes.Items.Count > 0 Then
                ' Reselects the first tax code so the combo shows a value after the tax codes are
                ' recalculated.
                cmbAddTaxes.SelectedIndex = 0
            End If

            setOS(m_CurrencySymbol)
        Catch ex As Exception
            Dim msg As String
            msg = Me.Title + ",  Error - unable to get lines totals."
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Standard charge of the selected method, taken from the dtShipping row at the same index and
    ''' multiplied by the account rate. A StdCharge of 5 at rate 1.2 gives 6. The result is 0 when
    ''' nothing is selected.
    ''' </summary>
    Private Function getStandardShippingCharge() As Decimal
        Dim sc As Decimal = 0
        If cmbDefaultShipMethod.SelectedIndex >= 0 Then
            sc = CType(dtShipping.Rows(cmbDefaultShipMethod.SelectedIndex)("StdCharge"), Decimal)
        End If
        Return sc * m_ConversionRate
    End Function

    ''' <summary>
    ''' Sum of UnitPrice × POQuantity over all lines. Example: 3 × 12.50 plus 2 × 5 gives 47.50.
    ''' </summary>
    Private Function NetValue() As Decimal
        Dim tot As Decimal

        For i As Integer = 0 To dtPreview.Rows.Count - 1
            tot += dtPreview.Rows(i).Item("UnitPrice") * dtPreview.Rows(i).Item("POQuantity")
        Next
        Return tot
    End Function

    ''' <summary>
    ''' Marks the invoice number yellow when the server already has it.
    ''' </summary>
    Private Sub btnVerifyInvUnique_Click(sender As Object, e As RoutedEventArgs)
        If verifyInvoiceUnique(txtPurchaseJournalInvoiceNo.Text) Then
            txtPurchaseJournalInvoiceNo.ToolTip = "Invoice No ok"
            txtPurchaseJournalInvoiceNo.Background = Brushes.White
        Else
            txtPurchaseJournalInvoiceNo.ToolTip = "Invoice No not unique"
            txtPurchaseJournalInvoiceNo.Background = Brushes.Yellow
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when the server finds no invoice with this number. A service failure is
    ''' logged and returns False, so the number is then shown as not unique.
    ''' </summary>
    Private Function verifyInvoiceUnique(ByVal InvoiceNo As String) As Boolean

        Dim obj As IAccountsJ
        Dim dt As DataTable

        Me.Cursor = Cursors.Wait

        obj = ChannelFactoryAJ.CreateChannel()
        Try
            dt = New DataTable
            dt = obj.pjVerifyInvoiceUnique(InvoiceNo, My.Settings.UserID, m_UserS).Copy
            CType(obj, IChannel).Close()
        Catch ex As Exception
            CType(obj, IChannel).Abort()
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Invoice No"), ex, False)
            Return False
        End Try

        Me.Cursor = Cursors.Arrow

        If dt.Rows.Count = 0 Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Checks come first: the balance row, the selected account and a valid currency, then
    ''' confirmation when there are no lines. Invalid fields are collected and highlighted. A
    ''' negative net or shipping, or cancelling the zero-price prompt, stops at once. When payments
    ''' on account are available but none are applied, the user can add them before posting.
    ''' </summary>
    Private Sub btnPost_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        If dtBalance.Rows.Count = 0 Then Exit Sub

        If cmbAccountIDs.SelectedIndex < 0 Then
            Exit Sub
        End If

        If m_CurrencyID < 0 Then
            MessageBox.Show("Account currency invalid", Me.Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Exit Sub
        End If

        If dtPreview.Rows.Count = 0 Then
            Dim mb As String = MessageBox.Show("Post Invoice without selecting Orderlines? ", "Journal Entry", MessageBoxButton.OKCancel, MessageBoxImage.Question)
            If mb = MessageBoxResult.Cancel Then
                Exit Sub
            End If
        End If

        ' Switches the tax combo to its read-only style once posting starts.
        cmbAddTaxes.Style = CType(Application.Current.FindResource("ReadOnlyComboBoxforTotals"), Style)

        ' Commits pending grid edits, and linesTotals refreshes tfi, before the tax totals are
        ' read for posting.
        dtPreview.AcceptChanges()
        linesTotals()

        Dim PostOk As Boolean = True

        If cmbAddTaxes.Items.Count = 0 Then
            cmbAddTaxes.ToolTip = "At least one tax code must be specified"
            cmbAddTaxes.Background = Brushes.Yellow
            PostOk = False
        End If

        If (txtPurchaseJournalInvoiceNo.Text = "") Then
            txtPurchaseJournalInvoiceNo.ToolTip = "Invoice No must be entered."
            txtPurchaseJournalInvoiceNo.Background = Brushes.Yellow
            PostOk = False
        End If

        If (NetValue() < 0) Then
            txtNet1.ToolTip = "Amount must be a positive value"
            txtNet1.Background = Brushes.Yellow
            PostOk = False
            Exit Sub
        End If

        If (NetValue() = 0) Then
            Dim mb As String = MessageBox.Show("Item records have no prices", Me.Title, MessageBoxButton.OKCancel)
            txtNet1.Background = Brushes.Yellow
            If mb = MessageBoxResult.Cancel Then
                PostOk = False
                Exit Sub
            End If
        End If

        If (m_Shipping < 0) Then
            txtShipmentCharges.ToolTip = "Amount must be a value"
            txtShipmentCharges.Background = Brushes.Yellow
            PostOk = False
            Exit Sub
        End If

        ' Choosing Yes opens the payment dialog and then continues posting. Choosing No posts
        ' without payments.
        If btnBalancePayment.IsEnabled And getAmountPaid() = 0 Then
            Dim mb As String = MessageBox.Show("Apply payments", Me.Title, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)

            If mb = MessageBoxResult.Cancel Then Exit Sub
            If mb = MessageBoxResult.Yes Then
                applyDebits(CInt(cmbAccountIDs.SelectedValue))
            End If
        End If

        If PostOk Then

            Dim p As DataRowView
            p = CType(cmbAccountIDs.SelectedItem, DataRowView)

            Me.Cursor = Cursors.Wait

            Dim gl As New glTransactions()

            ' First step posts the journal header. If it fails, nothing further is attempted.
            If Not gl.addJournalPostPJ(cmbAccountIDs.SelectedValue, txtPurchaseJournalInvoiceNo.Text, NetValue(), tfi.getTotalTax(), m_Shipping, m_CurrencyID, m_ConversionRate, p("AddressID"), p("ShipMethodID"), hasMultiTaxCodes, p("dsLine")) Then
                Me.Cursor = Cursors.Arrow
                Exit Sub
            End If

            Dim value As Decimal = NetValue() + tfi.getTotalTax() + m_Shipping
            ' Credits the supplier ledger with the gross amount and its base equivalent at the
            ' invoice rate. A gross of 120 at rate 1.2 gives 100.
            If Not gl.addLedgerPostExt(cmbAccountIDs.SelectedValue, value, value / m_ConversionRate, "Invoice " + txtPurchaseJournalInvoiceNo.Text, "Credit", DocumentEnums.glTrnTypes.Invoice, 2, 0, m_ConversionRate) Then
                Me.Cursor = Cursors.Arrow
                Exit Sub
            End If

            dtPreview.AcceptChanges()

            Dim dtJ As DataTable = tfi.getJournalTable(2, m_CurrencyID, m_ConversionRate, False)
            ' Final step sends the lines, the tax journal table and the payments together.
            Dim res As Integer = gl.postPJJournal(dtPreview, dtJ, dtPayment, txtPurchaseJournalInvoiceNo.Text, Now, p("ShipMethodID"), cmbAccountIDs.SelectedValue)

            Me.Cursor = Cursors.Arrow

            ' Result codes: 1 is a user validation failure, 11 a returns-payment validation
            ' failure, any other value below 99 a server failure, and 99 or more success. Success
            ' disables Post so the same lines cannot be posted again, and prints if chosen.
            If res = 1 Then
                txtCaptionText.Text = Strings1.UserValidateFailed
            ElseIf res = 11 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer + " - unable to validate returns payment "
            ElseIf res < 99 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
            Else
                txtCaptionText.Text = Strings1.TransactionSaved
                btnPost1.IsEnabled = False
                If chkPrint.IsChecked Then stdprint()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns 4 when any line carries its own tax code or more than one location code exists. With
    ''' exactly one code it returns 1 for a zero rate, 2 when shipping is taxed, and 3 otherwise.
    ''' For example, a single code at 20% that taxes shipping gives 2.
    ''' </summary>
    Private Function hasMultiTaxCodes() As Integer
        For i As Integer = 0 To dtPreview.Rows.Count - 1
            If dtPreview.Rows(i).Item("ItemtaxCodeID") > 0 Then Return 4
        Next

        If tfi.dtCodesSetUp.Rows.Count = 1 Then
            If tfi.dtCodesSetUp.Rows(0).Item("TaxRate") = 0 Then
                Return 1
            ElseIf tfi.dtCodesSetUp.Rows(0).Item("TaxShipping") = True Then
                Return 2
            Else
                Return 3
            End If
        Else
            Return 4
        End If

    End Function

    ''' <summary>
    ''' Opens the tax location dialog at the account's current location. On OK it changes only the
    ''' in-memory balance row and then reloads the tax codes and totals. A later loadAccountBalance
    ''' replaces dtBalance from the server and drops this choice.
    ''' </summary>
    Private Sub TaxLocationCodeSelect_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim locCodeID As Integer = 0

        If dtBalance.Rows.Count = 1 Then
            locCodeID = dtBalance.Rows(0).Item("LocCodeID")
        End If

        Dim p As New TaxLocationDialog(locCodeID)
        p.Top = (SystemParameters.PrimaryScreenHeight - p.Height) / 2
        p.Left = (SystemParameters.PrimaryScreenWidth - p.Width) / 2

        p.ShowDialog()
        If p.DialogResult = True Then
            If dtBalance.Rows.Count = 0 Then
                Exit Sub
            End If
            dtBalance.Rows(0).Item("LocCodeID") = p.returnCodeID
            loadLocationCodes()
            linesTotals()
            txtCaptionText.Text = "Tax Location Updated and Recalculated"
        End If

    End Sub

    Private Sub cmbAddTaxes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Rebuilds tfi's tax codes for the account's location, using 0 when no balance row exists, and
    ''' shows the location code. Errors are logged and the previous codes stay in place.
    ''' </summary>
    Private Sub loadLocationCodes()
        Try

            Dim LocCodeID As Integer = 0

            If dtBalance.Rows.Count = 1 Then
                LocCodeID = dtBalance.Rows(0).Item("LocCodeID")
            End If

            tfi.initialSetup(LocCodeID)

            lblTaxLocation.Text = "Tax: " + tfi.taxLocationCode
            lblTaxLocation.ToolTip = "Tax Location"
            If cmbAddTaxes.Items.Count > 0 Then cmbAddTaxes.SelectedIndex = 0

        Catch ex As Exception
            Dim msg As String = Me.Title + " , Error  - unable to read tax locations "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Shows the bare number without the currency symbol so DecimalValidate can parse it when the
    ''' user edits and presses Enter.
    ''' </summary>
    Private Sub MouseEnter_CurrencySymbol(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        txtShipmentCharges.Text = m_Shipping.ToString(strRoundDec)
        txtShipmentCharges.Focus()
    End Sub

    Private Sub txtShipmentCharges_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' Key.Return and Key.Enter are the same WPF key value, so Enter applies the typed charge.
        If (e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Return) Then updateShippingCharge()
    End Sub
#End Region

    ''' <summary>
    ''' Saves the print preference whenever the page unloads, including when it navigates to child
    ''' pages.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        saveIndexes()
    End Sub

    ''' <summary>
    ''' Writes the print choice into the existing per-user key, or creates the key path under
    ''' Software when it is missing. IsChecked is stored as text, and Page_Loaded converts it back.
    ''' Any exception is ignored, so a save failure never interrupts leaving the page.
    ''' </summary>
    Private Sub saveIndexes()

        Try

            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)
            If key IsNot Nothing Then
                key.SetValue("print", chkPrint.IsChecked.ToString)
                key.Close()
                Exit Sub
            End If

            Dim adminKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
            Dim newkey As RegistryKey = adminKey.CreateSubKey("Beltevex")
            Dim nd As RegistryKey = newkey.CreateSubKey(Name)
            nd.SetValue("print", chkPrint.IsChecked.ToString)
            nd.Close()
            newkey.Close()
            adminKey.Close()

        Catch ex As Exception

        End Try
    End Sub

End Class
