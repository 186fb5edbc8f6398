' Builds, posts and outputs a customer sales invoice from shipping references loaded from the
' accounts service. loadIndex fills dtIndex with the shipments, and each selection runs loadPage,
' which resets per-invoice state, reads the account's currency and balance, sets the tax location,
' loads lines into dtPreview, recomputes totals and auto-applies payments; the lf flag suppresses
' that reload while the combo's source is being rebound. The Loaded column of dtIndex follows each
' shipment from preview (1) through posting (49) to its listing on the PDF (99). Computed totals
' sit in the Tag of the total text boxes, and payment capping, the amount due and posting all read
' them from there. Saving posts ledger, journal, tax and payment rows through glTransactions, then
' writes a PDF and can email it, while the folder and checkbox choices persist in a per-user
' registry key.
Option Compare Text

Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports gartara
Imports pelrirex
Imports mireto
Imports Obmevel.Drawing.Layout.Table
Imports Obmevel.Drawing.Layout
Imports System.Windows.Controls.Primitives

Partial Public Class SalesInvoicePage

#Region "variables"
    ''' <summary>
    ''' Index of shipping references the service returns for m_ShipID. Its rows are read by position
    ''' through cmbAccountIDs.SelectedIndex, so the bound DefaultView must keep the table's row
    ''' order. Columns used here include RefID, RefNo, Both, Loaded, StatusID, AccountID, AddressID,
    ''' LocCodeID, ShipMethodID, DateShipped and ShipmentCharges.
    ''' </summary>
    Private dtIndex As New DataTable
    ''' <summary>
    ''' Invoice lines shown in dg1. A normal load replaces the table and combining appends to it.
    ''' Totals, tax, the printout, hideColumns exports and the posted journal all read it.
    ''' </summary>
    Private dtPreview As New DataTable
    ''' <summary>
    ''' Folder for generated PDFs. It is read from the registry in Page_Loaded, changed through the
    ''' folder picker and written back in saveKeys, with filepaths.SalesInvoices as the fallback
    ''' when it is empty or missing.
    ''' </summary>
    Private filePath As String = String.Empty
    ''' <summary>
    ''' Full path of the last PDF written by SaveAsPDF. indexReset clears it, and the open-PDF link
    ''' and email sending use it.
    ''' </summary>
    Private fullPath As String = String.Empty
    Private m_docName As String = "Sales Invoice"
    ''' <summary>
    ''' Load gate. While it is 0, cmbAccountIDs_SelectionChanged and loadLines1 return at once, so
    ''' rebinding, filtering or editing the index does not start a reload partway through.
    ''' </summary>
    Private lf As Int32 = 0
    ''' <summary>
    ''' Single-row balance for the selected customer from Functions1.AccountBalance. Its currency
    ''' fields set the page's currency state, and its rtnBalance decides whether payments on account
    ''' are offered and auto-loaded.
    ''' </summary>
    Private dtBalance As New DataTable
    ''' <summary>
    ''' Company addresses, fetched once by loadCompanyAddress. adrFr indexes into this table for the
    ''' sender panel and email.
    ''' </summary>
    Private dtCmpAdr As New DataTable
    ''' <summary>
    ''' All addresses of the selected customer. It also acts as a cache: getAddresses skips
    ''' reloading while the selected AddressID is already present.
    ''' </summary>
    Private dtToAdr As New DataTable
    ''' <summary>
    ''' Tax calculator for the lines. initialSetup must run with a location code before
    ''' setTaxesInvoiceLines, getTotalTax and getJournalTable give results for that location.
    ''' </summary>
    Private tfi As New taxForInvoices
    ''' <summary>
    ''' Shipment ID given to the constructor and passed to the index query. When it is positive, OK
    ''' navigates back instead of to the activity summary.
    ''' </summary>
    Private m_ShipID As Int32 = -1
    ''' <summary>
    ''' Shipping charge in the account's currency. Loaded shipment charges are multiplied by
    ''' m_ConversionRate, and in combined mode each added shipment's charge is added in.
    ''' </summary>
    Private m_Shipping As Decimal
    Private m_CurrencySymbol As String
    Private m_CurrencyID As Int32
    ''' <summary>
    ''' Conversion rate from the balance row, reset to 1 by indexReset. It multiplies standard and
    ''' loaded shipping charges, and posting divides by it to get base amounts.
    ''' </summary>
    Private m_ConversionRate As Decimal
    Private m_lblShipMethod As String = "Ship Method"
    Private m_lblShipToAddressLabel As String
    ''' <summary>
    ''' Holds the preview status text until a save obtains a real number from the service. Both the
    ''' PDF filename and its header use it.
    ''' </summary>
    Private m_InvoiceNo As String = ""
    ''' <summary>
    ''' Reentrancy guard for dataGrid_CellEditEnding, because committing the row from inside the
    ''' handler raises the event again.
    ''' </summary>
    Private isManualEditCommit As Boolean
    ''' <summary>
    ''' Row index of the company invoice address in dtCmpAdr. A value of -1 makes validateAddresses
    ''' refuse PDF, save and email.
    ''' </summary>
    Private adrFr As Int32 = -1
    ''' <summary>
    ''' Row index of the customer's invoice-type address in dtToAdr. A value of -1 blocks the same
    ''' actions as adrFr.
    ''' </summary>
    Private adrTo As Int32 = -1
    ''' <summary>
    ''' Row index of the ship-to address in dtToAdr. A value of -1 only switches the ship-to text to
    ''' the alternate-address lookup.
    ''' </summary>
    Private adrShipTo As Int32 = -1
    ''' <summary>
    ''' Payments applied to this invoice. The sum of its Applied column is getPaid, which drives the
    ''' amount due and payment capping, and the whole table is posted with the invoice.
    ''' </summary>
    Private dtPayment As New DataTable("nodata4")
    Private m_ForeignGainLoss As Decimal = 0
    ''' <summary>
    ''' Ship methods bound to cmbDefaultShipMethod. getStandardShippingCharge reads this table by
    ''' the combo's SelectedIndex, so the view must stay unsorted and unfiltered.
    ''' </summary>
    Private dtShipping As New DataTable

#End Region

#Region "page attributes"
    ''' <summary>
    ''' Stores the shipment ID only. All loading waits for Page_Loaded, which reads m_ShipID through
    ''' loadIndex.
    ''' </summary>
    Sub New(ByVal ShipID As Int32)
        InitializeComponent()
        m_ShipID = ShipID
    End Sub

    ''' <summary>
    ''' On a fresh page, everything is built and the index is loaded. When the page was kept alive
    ''' by a link handler that set KeepAlive before navigating away, a return only rereads the
    ''' balance, so lines, payments and shipping edits survive.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ProgressBar1.Visibility = Windows.Visibility.Hidden
            If Not KeepAlive Then
                lf = 0
                ' Ship methods are bound before any lines load, because loadLines1 selects a
                ' method by value and reads from this list.
                loadoeAttributes()
                lblShipmentCharges.Text = CLabels.ShipCharge
                lblShipMethod.Text = CLabels.ShipMethod
                m_lblShipToAddressLabel = CLabels.ShipToAddress
                m_docName = CLabels.SalesInvoiceTitle


                statBarSettings()
                ' Binds the payment and tax-code sources before the first totals run, since
                ' linesTotals and loadPayments select items in these combos.
                tableSchema()
                Dim key As Microsoft.Win32.RegistryKey
                ' Settings live under a per-user registry key named after this page. saveKeys
                ' writes the booleans as "True"/"False" strings, which Convert.ToBoolean accepts,
                ' just as it accepts the integer defaults 0 and 1 used here when a value is
                ' absent.
                key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Me.Name, True)
                If Not (key Is Nothing) Then
                    filePath = CStr(key.GetValue("filepath", ""))
                    chkAlwaysEmail.IsChecked = Convert.ToBoolean(key.GetValue("email", 0))
                    chkDisplayLineNos.IsChecked = Convert.ToBoolean(key.GetValue("lineno", 1))
                    key.Close()
                End If
                ' An empty stored path falls back to the default sales-invoice folder.
                If filePath.Length = 0 Then
                    filePath = filepaths.SalesInvoices
                End If
                lblpdfFilepath.Text = filePath
                ' lf goes to 1 before loadIndex. loadIndex drops it to 0 while binding the combo
                ' and restores it before calling loadPage.
                lf = 1
                loadIndex()

            Else
                ' Back from another page: only the balance is refreshed, since payments or
                ' currency may have changed there.
                loadAccountBalance()
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    Private Sub IncremenetProgressBarDelegate()
        ' Steps the bar by one. It runs on the UI thread through IncrementProgressBar.
        ProgressBar1.Value += 1
    End Sub

    Private Sub IncrementProgressBar()

        ' The synchronous invoke at Background priority lets pending higher-priority dispatcher
        ' work, such as rendering, run before the increment. This is what lets the bar visibly
        ' move between the sleeps in emailUsingProgressBar.
        Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(AddressOf IncremenetProgressBarDelegate))

    End Sub

    Private Sub statBarSettings()

    End Sub
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        ' Opens the manual non-modally, centred on screen, so the page stays usable.
        Dim nForm As New ManualWindow(UserManual.AccountsIndex, WindowTitle)
        nForm.WindowStartupLocation = WindowStartupLocation.CenterScreen
        nForm.Show()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        ' With a positive ship ID the page goes back, or to SalesOrdersPage when there is no back
        ' entry. Otherwise it goes to ActivitySummaryPage2.
        If m_ShipID > 0 Then
            If NavigationService.CanGoBack Then
                NavigationService.GoBack()
            Else
                NavigationService.Navigate(New SalesOrdersPage(0))
            End If
        Else
            NavigationService.Navigate(New ActivitySummaryPage2)

        End If
    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdprint()
    End Sub
    Private Sub stdprint()
        ' Nothing is printed without a selected index row, because the print header reads the
        ' shipment, account name and ID from dtIndex.
        Dim i As Int32 = cmbAccountIDs.SelectedIndex
        If i < 0 Then Exit Sub

        Dim PG As New PrintGrids
        ' Prints a copy with the empty optional columns hidden. TaxCode is hidden only for this
        ' printout, after the copy is made.
        PG.SourceTable = hideColumns.Copy
        PG.SourceTable.Columns("TaxCode").ColumnMapping = MappingType.Hidden
        PG.PrintDatatable(Title, "Shipment: " + dtIndex.Rows(i)("Both").ToString + "   Account:  " + dtIndex.Rows(i)("AccountName").ToString + "  ( " + dtIndex.Rows(i)("AccountID").ToString + " )", "Total: " + txtTotalInvoiceValue.Text + "   Amount Due: " + txtOutstanding.Text, "Status: " + txtCaptionText.Text, True, True, 2, 0)
    End Sub
    ''' <summary>
    ''' Returns a copy of dtPreview in which ContractNo, OrderPO and SerialNo are hidden when that
    ''' column is empty on every line; one non-empty value keeps the column visible. Print, Excel
    ''' and clipboard export all use this, so dtPreview keeps its own mappings. With no lines, all
    ''' three columns are hidden.
    ''' </summary>
    Private Function hideColumns() As DataTable
        Dim dt As New DataTable
        dt = dtPreview.Copy
        Dim bCont As Boolean = False
        Dim bOpo As Boolean = False
        Dim bSeri As Boolean = False
        For i = 0 To dtPreview.Rows.Count - 1
            If Not dtPreview.Rows(i)("ContractNo").ToString = "" Then
                bCont = True
            End If
            If Not dtPreview.Rows(i)("OrderPO").ToString = "" Then
                bOpo = True
            End If
            If Not dtPreview.Rows(i)("serialNo").ToString = "" Then
                bSeri = True
            End If
        Next
        If Not bCont Then dt.Columns("ContractNo").ColumnMapping = MappingType.Hidden
        If Not bOpo Then dt.Columns("OrderPO").ColumnMapping = MappingType.Hidden
        If Not bSeri Then dt.Columns("SerialNo").ColumnMapping = MappingType.Hidden
        Return dt
    End Function

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdexcel()
    End Sub

    Private Sub stdexcel()
        Dim exad As New ExcelPrintData
        ' Sends the same filtered copy used by printing to Excel.
        exad.CopyToExcel(hideColumns, "")
    End Sub


    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' Copies the filtered lines as text, with column headers, to the clipboard, which keeps
        ' the data after the application exits.
        Dim st As String = Strings2.TableToString(hideColumns, True)
        Clipboard.SetDataObject(st, True)
    End Sub

    ''' <summary>
    ''' Refresh unchecks combining, which matters because combining narrows dtIndex. It then clears
    ''' lines and the address cache, and loadIndex refetches the full index and reloads.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim i As Int32 = cmbAccountIDs.SelectedIndex
        If i < 0 Then Return
        chkCombineShipments.IsChecked = False
        dtPreview.Clear()
        dtToAdr.Clear()
        loadIndex()
    End Sub

    ''' <summary>
    ''' Loads standard and non-standard ship methods into dtShipping and binds the method combo by
    ''' ShipMethodID. A failure is logged and leaves the combo empty.
    ''' </summary>
    Private Sub loadoeAttributes()
        Try
            cmbDefaultShipMethod.SelectedValuePath = "ShipMethodID"
            dtShipping = Functions1.ShipMethodsPlusNonStandard()
            cmbDefaultShipMethod.ItemsSource = dtShipping.DefaultView
        Catch ex As Exception
            Dim s = Title + " , Error  - unable to read ship methods "
            ErrorLog.WriteMsg(s, ex, False)
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' preview right click go to page
    ''' </summary>
    Private Sub runNavigateCustomerInvoiceAddressMouseUp(sender As Object, e As Input.MouseButtonEventArgs)

        Dim index As Int32 = cmbAccountIDs.SelectedIndex
        If index < 0 Then
            Return
        End If
        ' Account of the selected index row. The dialog edits that customer's invoice-type
        ' addresses.
        Dim actyID = Convert.ToInt32(dtIndex.Rows(index).Item("AccountID"))

        Dim fm As New AddressEditWindow

        fm.Top = (SystemParameters.PrimaryScreenHeight - fm.Height) / 2
        fm.Left = (SystemParameters.PrimaryScreenWidth - fm.Width) / 2

        fm.AdrIndex = 1
        fm.m_AccountID = actyID
        fm.m_AccountName = dtIndex.Rows(index).Item("AccountName").ToString
        fm.EntityType = ReportEnums.AddressEntities.Customer
        fm.TypeID = ReportEnums.AddressTypes.Invoice
        ' The dialog works on a copy of the cached addresses. After an update, the cache is
        ' cleared so getAddresses reloads from the database instead of returning early through
        ' isAddressCached.
        fm.dtAddresses = dtToAdr.Copy

        If fm.ShowDialog = True Then
            If fm.isUpdated Then
                dtToAdr.Clear()
                getAddresses()
            End If
        End If
    End Sub

    Private Sub MouseUp_HyperLinkItemNumber(sender As Object, e As Input.MouseButtonEventArgs)

        ' The clicked TextBlock's text is the item number. KeepAlive preserves this page instance,
        ' so coming back restores the current invoice state, and the link is recoloured after use.
        Dim tx As TextBlock = e.Source
        Dim nSvc As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim itemDetails As New ItemDetailsPage(tx.Text)
        nSvc.Navigate(itemDetails)
        tx.Foreground = Brushes.DarkRed
    End Sub

    Private Sub MouseUp_HyperLinkLineNo(sender As Object, e As Input.MouseButtonEventArgs)

        Dim tx As TextBlock = e.Source
        Dim drv As DataRowView
        ' The work order comes from the grid's selected row, not from the clicked text, so the
        ' click must land on a row that is already selected.
        drv = CType(dg1.SelectedItem, DataRowView)
        Dim nSvc As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim worko As New SalesOrderLinePage(Convert.ToInt32(drv("WorkOrderID")), True)
        nSvc.Navigate(worko)
        tx.Foreground = Brushes.DarkRed
    End Sub

    Private Sub tableSchema()

        ' dtPayment takes the schema the invoice-payment helpers expect, so InvoicePaymentsAddRow
        ' can add rows to it and postSJJournal can post it.
        dtPayment = glTransactions.getReturnInvoicePayTableSchema()
        dtPayment.MinimumCapacity = 1
        cmbPayments.ItemsSource = dtPayment.DefaultView

        ' Tax codes configured by tfi are listed. Their content changes when loadLocationCodes
        ' reinitialises tfi.
        cmbAddTaxes.ItemsSource = tfi.dtCodesSetUp.DefaultView
    End Sub

    Private Sub cmb_SelectedChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        ' Marks the routed selection event handled so it does not bubble to handlers on containing
        ' elements.
        e.Handled = True
    End Sub
#Region "load main"

    ''' <summary>
    ''' In normal mode, state is reset, the tax location set and the balance read first. loadLines1
    ''' multiplies shipping by m_ConversionRate, and linesTotals needs the currency symbol and tax
    ''' setup. When combining, these steps are skipped, so the first shipment's currency, tax
    ''' location and payments stay in force. loadPayments runs after linesTotals because it caps
    ''' payments by the total stored in txtTotalInvoiceValue.Tag.
    ''' </summary>
    Private Sub loadPage()
        If chkCombineShipments.IsChecked = False Then
            indexReset()
            loadLocationCodes()
            loadAccountBalance()
        End If
        loadLines1()
        getAddresses()
        linesTotals()
        loadPayments()
        setLineEditTextPositions()
    End Sub

    Private Sub MouseUp_HyperLinkCurrencyUpdate(sender As Object, e As Input.MouseButtonEventArgs)

        Dim tx As TextBlock = e.Source
        ' Keeps this instance alive so returning from the currency page only refreshes the
        ' balance, picking up a changed rate.
        KeepAlive = True
        Dim NavSvc As NavigationService = NavigationService.GetNavigationService(Me)
        Dim currencyPg As New CurrencyPage
        NavSvc.Navigate(currencyPg)
        tx.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Fetches the shipping references for m_ShipID and the current user. lf is 0 while the combo
    ''' is rebound, so selection changes during binding do not load anything; loadPage is then
    ''' called once explicitly. A failure is logged and leaves the previous index in place.
    ''' </summary>
    Private Sub loadIndex()
        Try
            Dim serviceChannel As IAccountsJ = globals5.ChannelFactoryAJ.CreateChannel
            dtIndex = serviceChannel.sjloadShippingRefs(m_ShipID, My.Settings.UserID, globals1.m_UserS)
            CType(serviceChannel, System.ServiceModel.Channels.IChannel).Close()
            lf = 0
            cmbAccountIDs.ItemsSource = dtIndex.DefaultView
            ' The tooltip shows how many index rows were found.
            cmbAccountIDs.ToolTip = Strings1.RecordsFound(cmbAccountIDs.Items.Count)
            lf = 1
            loadPage()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Index"), ex, False)
        End Try
    End Sub

    Private Sub cmbAccountIDs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Ignored while the index is being rebound or edited.
        If lf = 0 Then Exit Sub
        loadPage()
        e.Handled = True
    End Sub
    Private Sub btnGoIndex_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' Reloads the current selection, as a selection change would.
        loadPage()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Restores per-invoice defaults: the settings currency symbol, currency ID -1 (save refuses to
    ''' run until a balance row supplies a real one), rate 1, zero shipping, unknown address
    ''' indexes, an empty PDF path and no payments. It re-enables saving and always returns True.
    ''' </summary>
    Private Function indexReset() As Boolean
        m_CurrencySymbol = My.Settings.CurrencySymbol

        m_CurrencyID = -1
        m_ConversionRate = 1
        m_ForeignGainLoss = 0
        m_Shipping = 0
        adrFr = -1
        adrTo = -1
        adrShipTo = -1
        fullPath = ""
        m_InvoiceNo = Strings1.StatusPreview
        dtToAdr.Clear()
        lblDateShipped1.Text = ""
        lblAddress.Text = ""
        dtPayment.Clear()
        txtCaptionText.Text = Strings1.StatusPreview
        txtBalance.Text = ""
        lblPDFfilename.Text = "filename"
        btnSaveTrans.IsEnabled = True
        Return True
    End Function

#End Region

#Region "change customer"
    ''' <summary>
    ''' Only works for an unsaved, non-combined selection. The shipment's transactions are moved to
    ''' a chosen customer through the service. When it returns 99, the index row takes the new
    ''' account and, if the new account's balance query gives exactly one row, its LocCodeID; then
    ''' state is reset and the page reloaded.
    ''' </summary>
    Private Sub btnConvertCustomer_Click(sender As Object, e As RoutedEventArgs)

        If cmbAccountIDs.SelectedIndex < 0 Then Exit Sub
        If Not btnSaveTrans.IsEnabled Then Exit Sub
        If chkCombineShipments.IsChecked = True Then
            MessageBox.Show("Combine Shipments must not be selected", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Dim nForm As New AccountIndexDialog(0.ToString, -1)

        nForm.isCustomer = True


        nForm.Top = (SystemParameters.PrimaryScreenHeight - nForm.Height) / 2
        nForm.Left = (SystemParameters.PrimaryScreenWidth - nForm.Width) / 2

        If nForm.ShowDialog = True Then
            ' A dialog closed without a positive account ID changes nothing.
            If nForm.retnAccountID <= 0 Then Exit Sub
            Dim idSL = cmbAccountIDs.SelectedIndex
            Dim refID = Convert.ToInt32(dtIndex.Rows(idSL).Item("RefID"))
            Dim serviceChannel As IAccountsJ = globals5.ChannelFactoryAJ.CreateChannel
            ' The service receives the TransactionID of every line in dtPreview, plus the
            ' shipment's RefID and the new account.
            Dim i = serviceChannel.sjChangeAccountBeforeInvoicing(getUpdateCustomerTable, refID, nForm.retnAccountID, My.Settings.UserID, globals1.m_UserS)
            CType(serviceChannel, System.ServiceModel.Channels.IChannel).Close()
            If i = 99 Then
                ' lf is held at 0 while the bound index row is edited, so changes to its columns
                ' do not trigger loadPage before the row is complete.
                lf = 0
                dtIndex.Rows(idSL).Item("AccountID") = nForm.retnAccountID
                dtIndex.Rows(idSL).Item("AccountName") = nForm.retnAccountName
                Dim dt As New DataTable
                dt = Functions1.AccountBalance(ReportEnums.Source.Customer, nForm.retnAccountID.ToString, "")
                If dt.Rows.Count = 1 Then
                    dtIndex.Rows(idSL).Item("LocCodeID") = dt.Rows(0)("LocCodeID")
                End If
                lf = 1
                indexReset()
                loadPage()
                txtCaptionText.Text = Strings1.RecordUpdated
            Else
                txtCaptionText.Text = StringsE.TrnFailedAtServer
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a one-column table with the TransactionID of each preview line. AcceptChanges marks
    ''' the rows unchanged before the table is sent. With no lines, the table is empty.
    ''' </summary>
    Private Function getUpdateCustomerTable() As DataTable
        Dim dtr As DataRow
        Dim dt As New DataTable("nodata")
        dt.Columns.Add("TransactionID", GetType(Int32))
        For i = 0 To dtPreview.Rows.Count - 1
            dtr = dt.NewRow
            dtr("TransactionID") = dtPreview.Rows(i)("TransactionID")
            dt.Rows.Add(dtr)
        Next
        dt.AcceptChanges()
        Return dt
    End Function
#End Region

#Region "balance Payment"
    Private Sub btnBalancePayment_Click(sender As Object, e As RoutedEventArgs)
        Dim acctyID As Int32
        ' With no selection, acctyID stays 0 and the dialog still opens for that value.
        Dim idx As Int32 = cmbAccountIDs.SelectedIndex
        If idx >= 0 Then
            acctyID = Convert.ToInt32(dtIndex.Rows(idx).Item("AccountID"))
        End If
        ApplyCreditsAndPayments(acctyID)
    End Sub

    ''' <summary>
    ''' Opens the payment-selection dialog in the invoice's currency symbol. A chosen payment is
    ''' rejected if its note ID is already in dtPayment, is capped to the amount still due, and is
    ''' refused when its conversion rate differs from the invoice's. An accepted payment becomes an
    ''' XPay row keyed by the note ID and totals are recalculated. Example: 70.00 due and a 90.00
    ''' credit chosen, so 70.00 is applied.
    ''' </summary>
    Private Sub ApplyCreditsAndPayments(AccountID As Int32)
        Dim ctfrm As New acc_inv_returnspayment_select_dlg(3, AccountID, m_CurrencySymbol)
        ctfrm.Top = (SystemParameters.PrimaryScreenHeight - ctfrm.Height) / 2
        ctfrm.Left = (SystemParameters.PrimaryScreenWidth - ctfrm.Width) / 2
        ctfrm.Title = txtBalancePaymentBtn.Text
        ctfrm.ShowDialog()
        If ctfrm.DialogResult = True Then
            If Not checkPaymentNotLoaded(ctfrm.returnNoteID, ctfrm.returnConversionRate) Then Exit Sub
            Dim payment = checkPayment(ctfrm.returnValue, False)
            ' A capped amount of zero or less means the invoice is already fully paid;
            ' checkPayment has already told the user.
            If payment <= 0 Then Exit Sub
            If m_ConversionRate <> ctfrm.returnConversionRate Then
                MessageBox.Show("Payment conversion rate do not match. Payment can be applied from Invoice Payment", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
            dtPayment = glTransactions.InvoicePaymentsAddRow(dtPayment, 0, payment, ctfrm.returnNoteNo + " " + ctfrm.returnCode + " ", DocumentEnums.glTrnTypes.XPay, 0, m_CurrencyID, ctfrm.returnConversionRate, ctfrm.returnNoteID, False)
            If ctfrm.returnConversionRate <> m_ConversionRate Then
                fxGainLossGLAdjustment(payment, ctfrm.returnConversionRate)
            End If
            ' Selects the first payment row so the combo shows an entry.
            cmbPayments.SelectedIndex = 0
            txtCaptionText.Text = ctfrm.returnNoteNo + " " + ctfrm.returnCode + "   " + FunctionsGL.TransactionCodeName(DocumentEnums.glTrnTypes.XPay)
            linesTotals()
        End If
    End Sub


    ''' <summary>
    ''' Auto-applies available returns only when the balance row shows rtnBalance above zero.
    ''' Existing payment rows are cleared first. Each return at the invoice's rate is then capped by
    ''' checkPayment without messages, and getPaid grows as rows are added, so later returns only
    ''' get what remains. Example: total 100.00, returns of 60 and 60, applied as 60.00 then 40.00;
    ''' a third return would get 0 and be skipped.
    ''' </summary>
    Private Sub loadPayments()
        Try
            Dim idx As Int32 = cmbAccountIDs.SelectedIndex
            If idx < 0 Then
                dtPayment.Clear()
                Exit Sub
            End If
            Dim acctyID As Int32 = CInt(dtIndex.Rows(idx).Item("AccountID"))
            Dim isPayments As Boolean = False
            If dtBalance.Rows.Count = 1 AndAlso dtBalance.Rows(0)("rtnBalance") > 0 Then
                isPayments = True
            End If
            If isPayments Then
                dtPayment.Clear()

                Dim dt As New DataTable
                Dim serviceChannel As IAccountsJ = globals5.ChannelFactoryAJ.CreateChannel
                dt = serviceChannel.rjLoadAvailableReturnsForInvoicePayment(acctyID, 3, My.Settings.UserID, globals1.m_UserS).Copy
                CType(serviceChannel, System.ServiceModel.Channels.IChannel).Close()

                For idx = 0 To dt.Rows.Count - 1
                    ' Returns at another rate are skipped. ApplyCreditsAndPayments also refuses
                    ' rate mismatches, so such returns are not applied from this page.
                    If dt.Rows(idx).Item("ConversionRate") = m_ConversionRate Then
                        Dim pay As Decimal = checkPayment(CDec(dt.Rows(idx).Item("Value")), True)
                        If pay > 0 Then
                            dtPayment = glTransactions.InvoicePaymentsAddRow(dtPayment, 0, pay, dt.Rows(idx).Item("Reference") + " " + dt.Rows(idx).Item("Type") + " ", DocumentEnums.glTrnTypes.XPay, 0, m_CurrencyID, CDec(dt.Rows(idx).Item("ConversionRate")), CInt(dt.Rows(idx).Item("TransactionID")), False)
                        End If
                    End If
                Next

                cmbPayments.SelectedIndex = 0
                linesTotals()
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the payment converted at the payment's own rate minus the payment converted at the
    ''' invoice's rate. Example: payment 110 with invoice rate 1.1 gives 100, with payment rate 1.0
    ''' gives 110, so 10 is returned.
    ''' </summary>
    Private Function fxGainLossGLAdjustment(ByVal payment As Decimal, ByVal paymentConversionRate As Decimal) As Decimal
        Dim bal As Decimal = payment / m_ConversionRate
        Dim rpt As Decimal = payment / paymentConversionRate
        Dim gnls As Decimal
        m_ForeignGainLoss += gnls
        gnls = rpt - bal
        Return gnls
    End Function
    ''' <summary>
    ''' Returns False, after telling the user, when a payment with this ID is already applied, so
    ''' one note cannot be applied twice.
    ''' </summary>
    Private Function checkPaymentNotLoaded(ByVal PaymentID As Int32, ByVal ConversionRate As Decimal) As Boolean
        For i = 0 To dtPayment.Rows.Count - 1
            If Convert.ToInt32(dtPayment.Rows(i).Item("PaymentID")) = PaymentID Then
                MessageBox.Show("Payment already loaded", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Amount due is the total rounded to 2 decimals minus what is already paid, and larger
    ''' payments are cut down to it. The result can be zero or negative when the invoice is fully
    ''' paid; callers treat that as nothing to apply. suppressMsg silences the notice during
    ''' automatic loading.
    ''' </summary>
    Private Function checkPayment(ByVal Payment As Decimal, ByVal suppressMsg As Boolean) As Decimal
        Dim inv As Decimal = Decimal.Round(Convert.ToDecimal(txtTotalInvoiceValue.Tag), 2) - getPaid()
        If Payment > inv Then
            Payment = inv
        End If
        If Not suppressMsg AndAlso Payment <= 0 Then
            MessageBox.Show("No payment required", Title, MessageBoxButton.OK, MessageBoxImage.Information)
        End If
        Return Payment

    End Function
    ''' <summary>
    ''' Sum of Applied over all payment rows; 0 when there are none.
    ''' </summary>
    Private Function getPaid() As Decimal
        Dim paid As Decimal
        For i = 0 To dtPayment.Rows.Count - 1
            paid += Convert.ToDecimal(dtPayment.Rows(i).Item("Applied"))
        Next
        Return paid
    End Function
    ''' <summary>
    ''' Joins each payment as its reference, a space and the currency amount to 2 decimals, each
    ''' followed by three spaces. Example: one row "R1" applied 50 with symbol "$" gives "R1 $50.00
    ''' ".
    ''' </summary>
    Private Function getPaymentstring() As String
        Dim st As String = ""
        For i = 0 To dtPayment.Rows.Count - 1
            st = st + dtPayment.Rows(i).Item("PayRef").ToString + " " + m_CurrencySymbol + Convert.ToDecimal(dtPayment.Rows(i).Item("Applied")).ToString("N2") + "   "
        Next
        Return st
    End Function


    Private Sub runNavigateAccountEditPageMouseUp(ByVal sender As System.Object, ByVal e As Input.MouseButtonEventArgs)
        Dim idx As Int32 = cmbAccountIDs.SelectedIndex
        If idx < 0 Then Exit Sub
        ' Kept alive so that returning from the account page rereads only the balance.
        KeepAlive = True
        Dim acti = New AccountPage("SL", Convert.ToInt32(dtIndex.Rows(idx).Item("AccountID")))
        Me.NavigationService.Navigate(acti)
    End Sub


    Private Sub MouseUp_HyperLinkAccountIDUpdate(sender As Object, e As Input.MouseButtonEventArgs)

        Dim tx As TextBlock = e.Source
        ' The link's text holds the account ID that the transactions page opens with.
        Dim accountID As Int32 = Convert.ToInt32(tx.Text)
        KeepAlive = True
        Dim NavSvc As NavigationService = NavigationService.GetNavigationService(Me)
        Dim acti = New AccountTransactionsPage("SL", accountID)
        NavSvc.Navigate(acti)
        tx.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Always resets the caption and tooltip, then enables the button with the coloured icon or
    ''' disables it with the grey one. Both images are pack URIs into the pelrirex assembly's
    ''' resources.
    ''' </summary>
    Private Sub enableReturnsButton(ByVal isEnabled As Boolean)
        txtBalancePaymentBtn.Text = "Payments on Account"
        btnBalancePayment.ToolTip = "Payments on Account"
        If isEnabled Then
            btnBalancePayment.IsEnabled = True
            Dim filename = "pack://application:,,,/pelrirex;component/images/favourites.png"
            imgbtnBalancePayment.Source = TryCast(New ImageSourceConverter().ConvertFromString(filename), ImageSource)
        Else
            btnBalancePayment.IsEnabled = False
            Dim filename = "pack://application:,,,/pelrirex;component/images/favourites_grey.png"
            imgbtnBalancePayment.Source = TryCast(New ImageSourceConverter().ConvertFromString(filename), ImageSource)

        End If
    End Sub

#End Region

#Region "loadlines"
    Private Sub dg1_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        ' Keeps the "Row n of m" label in step with the grid selection.
        setLineEditTextPositions()
        e.Handled = True
    End Sub

    Private Sub refreshEntry_KeyDown(sender As Object, e As Input.KeyEventArgs)

        ' Enter recomputes totals after edits typed in the bound entry box.
        If e.Key = Key.Enter Or e.Key = Key.Enter Or e.Key = Key.Return Then
            linesTotals()
        End If
    End Sub

    ''' <summary>
    ''' Commits the whole row before totals run, so the edited value is already in dtPreview.
    ''' CommitEdit raises CellEditEnding again, and the flag keeps that nested call from committing
    ''' a second time.
    ''' </summary>
    Private Sub dataGrid_CellEditEnding(sender As Object, e As Controls.DataGridCellEditEndingEventArgs)
        If Not isManualEditCommit Then
            isManualEditCommit = True
            Dim grid As Controls.DataGrid = CType(sender, Controls.DataGrid)
            grid.CommitEdit(DataGridEditingUnit.Row, True)
            isManualEditCommit = False
            linesTotals()
        End If
    End Sub

    Private Sub chkCombineShipments_Click(sender As Object, e As RoutedEventArgs)

        ' Unchecking clears every Loaded=1 marker, resets Both to RefNo and reloads the selected
        ' shipment on its own. The narrowed index stays until Refresh reloads it.
        If chkCombineShipments.IsChecked = False Then
            For i = 0 To dtIndex.Rows.Count - 1
                If Convert.ToInt32(dtIndex.Rows(i).Item("Loaded")) = 1 Then
                    dtIndex.Rows(i).Item("Loaded") = 0
                    dtIndex.Rows(i).Item("Both") = dtIndex.Rows(i).Item("RefNo")
                End If
            Next
            loadPage()

        Else
            Dim i = cmbAccountIDs.SelectedIndex
            If i < 0 Then Exit Sub
            ' Checking keeps only the index rows with the same AddressID and AccountID as the
            ' selection, so combined shipments always share one customer and one delivery address.
            Dim adrid = Convert.ToInt32(dtIndex.Rows(i).Item("AddressID"))
            Dim acctyID = Convert.ToInt32(dtIndex.Rows(i).Item("AccountID"))
            lf = 0
            Dim drr As DataRow
            Dim dt As DataTable = dtIndex.Clone()
            For Each drr In dtIndex.Rows
                If Convert.ToInt32(drr.Item("AddressID")) = adrid And Convert.ToInt32(drr.Item("AccountID")) = acctyID Then
                    dt.ImportRow(drr)
                End If
            Next
            If dt.Rows.Count > 0 Then
                dtIndex = dt.Copy
                cmbAccountIDs.ItemsSource = dtIndex.DefaultView
                cmbAccountIDs.ToolTip = Strings1.RecordsFound(cmbAccountIDs.Items.Count)
                cmbAccountIDs.SelectedIndex = 0
                ' The box is unchecked while the first row loads so loadPage does its full reset,
                ' then checked again so later selections append through loadLines1's combined
                ' branch.
                chkCombineShipments.IsChecked = False
                lf = 1
                loadPage()
                chkCombineShipments.IsChecked = True
            Else
                ' With no rows to keep, the box is unchecked, lf is restored and the index is left
                ' as it was.
                MessageBox.Show("No shipments can be combined", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                chkCombineShipments.IsChecked = False
                lf = 1
                Exit Sub
            End If


        End If
    End Sub

    ''' <summary>
    ''' Loads lines for the selected shipment in one of two modes. Normal mode clears all load
    ''' markers, replaces dtPreview and sets shipping from this shipment. Combined mode appends a
    ''' not-yet-loaded shipment's lines and adds its shipping. Both then prepare the columns, bind
    ''' the grid and set the save button. Returns False with no selection, while lf is 0 or on a
    ''' logged error.
    ''' </summary>
    Private Function loadLines1() As Boolean
        Try
            Dim idx As Int32 = cmbAccountIDs.SelectedIndex
            If idx < 0 Then
                dtPreview.Clear()
                Return False
            End If
            If lf = 0 Then Return False
            Dim i As Int32
            If chkCombineShipments.IsChecked = False Then
                ' Clears every existing marker, so only the shipment about to load carries
                ' Loaded=1; getShippingChargesUpdate and the save step rely on this.
                For i = 0 To dtIndex.Rows.Count - 1
                    If Convert.ToInt32(dtIndex.Rows(i).Item("Loaded")) = 1 Then
                        dtIndex.Rows(i).Item("Both") = dtIndex.Rows(i).Item("RefNo")
                        dtIndex.Rows(i).Item("Loaded") = 0
                    End If
                Next

                dtPreview.Clear()
                Cursor = Cursors.Wait
                Dim serviceChannel As IAccountsJ = globals5.ChannelFactoryAJ.CreateChannel
                ' A StatusID of 5 queries details by RefID alone, and 34 queries by account,
                ' status, ship method and address. Any other status leaves dtPreview as the
                ' cleared table.
                If Convert.ToInt32(dtIndex.Rows(idx).Item("StatusID")) = 5 Then
                    dtPreview = serviceChannel.sjloadShippingRefDetails(Convert.ToInt32(dtIndex.Rows(idx).Item("RefID")), 0, 0, 0, 0, My.Settings.UserID, globals1.m_UserS).Tables(0)
                ElseIf Convert.ToInt32(dtIndex.Rows(idx).Item("StatusID")) = 34 Then
                    dtPreview = serviceChannel.sjloadShippingRefDetails(0, Convert.ToInt32(dtIndex.Rows(idx).Item("AccountID")), Convert.ToInt32(dtIndex.Rows(idx).Item("StatusID")), Convert.ToInt32(dtIndex.Rows(idx).Item("ShipMethodID")), Convert.ToInt32(dtIndex.Rows(idx).Item("AddressID")), My.Settings.UserID, globals1.m_UserS).Tables(0)
                End If
                CType(serviceChannel, System.ServiceModel.Channels.IChannel).Close()
                Cursor = Cursors.Arrow

                If Convert.ToInt32(dtIndex.Rows(idx).Item("Loaded")) = 0 Then
                    dtIndex.Rows(idx).Item("Both") = dtIndex.Rows(idx).Item("RefNo")
                    dtIndex.Rows(idx).Item("Loaded") = 1
                    ' Shipping becomes this shipment's charge in account currency. Example: charge
                    ' 20 at rate 1.25 gives 25.00.
                    m_Shipping = Convert.ToDecimal(dtIndex.Rows(idx).Item("ShipmentCharges")) * m_ConversionRate

                End If
                If cmbAccountIDs.SelectedIndex >= 0 Then

                    Dim drv As DataRowView = CType(cmbAccountIDs.SelectedItem, DataRowView)

                    ' When this value differs from the current selection, it raises
                    ' cmbDefaultShipMethod_SelectionChanged, which sets m_Shipping to the method's
                    ' standard charge and recomputes totals.
                    cmbDefaultShipMethod.SelectedValue = drv("ShipMethodID")
                    lblDateShipped1.Text = DateTime.Parse(dtIndex.Rows(idx).Item("DateShipped").ToString).ToString(settings.getDisplayDateformat)
                End If
            Else
                ' Only a shipment not yet loaded is appended, so picking an already-combined one
                ' again just rebinds the grid.
                If Convert.ToInt32(dtIndex.Rows(idx).Item("Loaded")) = 0 Then
                    Dim dt As New DataTable
                    Cursor = Cursors.Wait
                    Dim serviceChannel As IAccountsJ = globals5.ChannelFactoryAJ.CreateChannel
                    If Convert.ToInt32(dtIndex.Rows(idx).Item("StatusID")) = 5 Then
                        dt = serviceChannel.sjloadShippingRefDetails(Convert.ToInt32(dtIndex.Rows(idx).Item("RefID")), 0, 0, 0, 0, My.Settings.UserID, globals1.m_UserS).Tables(0)
                    ElseIf Convert.ToInt32(dtIndex.Rows(idx).Item("StatusID")) = 34 Then
                        dt = serviceChannel.sjloadShippingRefDetails(0, Convert.ToInt32(dtIndex.Rows(idx).Item("AccountID")), Convert.ToInt32(dtIndex.Rows(idx).Item("StatusID")), Convert.ToInt32(dtIndex.Rows(idx).Item("ShipMethodID")), Convert.ToInt32(dtIndex.Rows(idx).Item("AddressID")), My.Settings.UserID, globals1.m_UserS).Tables(0)
                    End If
                    CType(serviceChannel, System.ServiceModel.Channels.IChannel).Close()
                    Cursor = Cursors.Arrow
                    For Each drr As DataRow In dt.Rows
                        dtPreview.ImportRow(drr)
                    Next
                    dtPreview.AcceptChanges()
                    dtIndex.Rows(idx).Item("Both") = dtIndex.Rows(idx).Item("RefNo")
                    dtIndex.Rows(idx).Item("Loaded") = 1
                    ' Charges are summed across combined shipments. Example: 20 and 15 at rate 1
                    ' give 35.00.
                    m_Shipping += Convert.ToDecimal(dtIndex.Rows(idx).Item("ShipmentCharges")) * m_ConversionRate

                End If

            End If

            ' Hides IDs from the hideColumns copies used for print, Excel and clipboard.
            dtPreview.Columns("TransactionID").ColumnMapping = MappingType.Hidden
            dtPreview.Columns("WorkOrderID").ColumnMapping = MappingType.Hidden
            dtPreview.Columns("SerialID").ColumnMapping = MappingType.Hidden
            dtPreview.AcceptChanges()
            ' Added once, then filled on every line with the account's currency symbol.
            If Not dtPreview.Columns.Contains("CurrencySymbol") Then
                dtPreview.Columns.Add("CurrencySymbol", GetType(String))
            End If
            dtPreview.Columns("CurrencySymbol").ColumnMapping = MappingType.Hidden
            ' The grid's Line Total, as the printout gives it; it follows edits of price and discount.
            If Not dtPreview.Columns.Contains("lineTotal") Then
                dtPreview.Columns.Add("lineTotal", GetType(Decimal), "Quantity*UnitPrice*(1-ItemDiscount/100)")
            End If
            dtPreview.Columns("lineTotal").ColumnMapping = MappingType.Hidden

            ' Refreshes the symbol on every line, including lines appended in combined mode.
            For i = 0 To dtPreview.Rows.Count - 1
                dtPreview.Rows(i).Item("CurrencySymbol") = m_CurrencySymbol
            Next
            dg1.ItemsSource = dtPreview.DefaultView

            ' btnSaveTrans_Click sets saved shipments to 49 and SaveAsPDF raises them to 99.
            ' Either value marks the shipment as invoiced and keeps it from being saved again.
            If Convert.ToInt32(dtIndex.Rows(idx).Item("Loaded")) >= 49 Then
                txtCaptionText.Text = "Invoiced"
                btnSaveTrans.IsEnabled = False
            Else
                txtCaptionText.Text = Strings1.StatusPreview
                btnSaveTrans.IsEnabled = True
            End If
            If cmbDefaultShipMethod.SelectedIndex < 0 Then
                ' If the index row's method is not in the list, selection falls back to ship
                ' method value -4.
                cmbDefaultShipMethod.SelectedValue = -4
            End If

            Return True
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "List"), ex, False)
            Return False
        End Try
    End Function

#End Region

#Region "main totals"
    ''' <summary>
    ''' Reads the customer's balance and takes its currency symbol, rate and ID. Payments on account
    ''' are enabled only when rtnBalance is above zero. For a currency other than the settings
    ''' currency, it appends the GL rate to 2 decimals and shows the update link with the rate to 5
    ''' decimals. A result without exactly one row shows "Balance not found" and leaves the currency
    ''' state as indexReset left it.
    ''' </summary>
    Private Sub loadAccountBalance()

        Try
            Dim idx As Int32 = cmbAccountIDs.SelectedIndex
            If idx < 0 Then
                enableReturnsButton(False)
                Exit Sub
            End If
            txtCurrencyUpdate.Visibility = Windows.Visibility.Hidden
            imgCurrencyUpdate.Visibility = Windows.Visibility.Hidden

            dtBalance = Functions1.AccountBalance(ReportEnums.Source.Customer, dtIndex.Rows(idx).Item("AccountID").ToString, "")
            If dtBalance.Rows.Count = 1 Then
                m_CurrencySymbol = dtBalance.Rows(0)("CurrencySymbol").ToString
                m_ConversionRate = Convert.ToDecimal(dtBalance.Rows(0)("ConversionRate"))
                m_CurrencyID = Convert.ToInt32(dtBalance.Rows(0)("CurrencyID"))
                If Convert.ToDecimal(dtBalance.Rows(0)("rtnBalance")) > 0 Then
                    enableReturnsButton(True)
                Else
                    enableReturnsButton(False)
                End If

                Dim conv = ""
                If m_CurrencyID <> My.Settings.CurrencyID Then
                    conv = " @ " + Convert.ToDecimal(dtBalance.Rows(0)("GLConversionRate")).ToString("N2")
                    imgCurrencyUpdate.Visibility = Windows.Visibility.Visible
                    txtCurrencyUpdate.Visibility = Windows.Visibility.Visible
                    txtCurrencyUpdate.Text = "@ " + Convert.ToDecimal(dtBalance.Rows(0)("ConversionRate")).ToString("N5")
                End If
                ' The balance text gets the optional " @ rate" suffix when the currency is
                ' foreign.
                txtBalance.Text = Strings2.BalanceSuffix(m_CurrencySymbol, Convert.ToDecimal(dtBalance.Rows(0)("BalanceValue")), "") + conv
            Else
                txtBalance.Text = "Balance not found"
                enableReturnsButton(False)
            End If
            txtBalance.Foreground = Brushes.Black
        Catch ex As Exception
            Dim s = Title + " , Error  - unable to get balance "
            ErrorLog.WriteMsg(s, ex, False)
        End Try
    End Sub

    Private Sub MouseUp_HyperLinkAccountIDTransactions(sender As Object, e As Input.MouseButtonEventArgs)
        Dim idSL = cmbAccountIDs.SelectedIndex
        If idSL < 0 Then Exit Sub
        KeepAlive = True
        ' Kept alive so returning from the transactions page rereads the balance.
        Dim acct = New AccountTransactionsPage("SL", Convert.ToInt32(dtIndex.Rows(idSL).Item("AccountID")))
        NavigationService.Navigate(acct)
        txtBalance.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Recomputes every total into both the numeric Tag and the formatted Text of its box;
    ''' checkPayment, setOS and save read the Tags. Total = tax + subtotal - discount + shipping.
    ''' Example: subtotal 100, discount 10, shipping 5, tax 19 gives 114.00. Finally, it refreshes
    ''' the amount due and the discount percentage.
    ''' </summary>
    Private Sub linesTotals()
        Try
            txtShipmentCharges.Text = m_CurrencySymbol + m_Shipping.ToString("N2")
            Dim LocCodeID As Int32
            Dim i = cmbAccountIDs.SelectedIndex
            If i >= 0 Then
                LocCodeID = Convert.ToInt32(dtIndex.Rows(i)("LocCodeID"))
            End If

            txtSubtotal.Tag = returnSubtotal()
            txtSubtotal.Text = m_CurrencySymbol + Convert.ToDecimal(txtSubtotal.Tag).ToString("N2")

            txtTotalDiscount.Tag = returnTotalDiscount()
            ' The discount is displayed as a negative amount, while its Tag stays positive for
            ' subtraction.
            txtTotalDiscount.Text = m_CurrencySymbol + Convert.ToDecimal(-txtTotalDiscount.Tag).ToString("N2")

            ' Tax on the lines and shipping, for the location set up by loadLocationCodes.
            Dim taxTotal As Decimal = tfi.setTaxesInvoiceLines(dtPreview, m_Shipping, 0, m_CurrencySymbol)
            txtTotalInvoiceValue.Tag = taxTotal + txtSubtotal.Tag - txtTotalDiscount.Tag + m_Shipping

            txtTotalInvoiceValue.Text = m_CurrencySymbol + Convert.ToDecimal(txtTotalInvoiceValue.Tag).ToString("N2")
            lblTaxLocation.ToolTip = "Total Tax " + m_CurrencySymbol + taxTotal.ToString("N2")
            If cmbAddTaxes.Items.Count > 0 Then
                cmbAddTaxes.SelectedIndex = 0
            End If
            setOS(m_CurrencySymbol)
            setInitialDiscountPercentage()
        Catch ex As Exception
            Dim s = Title + ",  Error - unable to get lines totals."
            ErrorLog.WriteMsg(s, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the overall discount as a percentage of gross value. Example: two lines of 100, one at
    ''' 10% and one at 0%, give 10 / 200 = 5.00. A zero gross is replaced by 1 so the result is 0.00
    ''' instead of a division by zero.
    ''' </summary>
    Private Sub setInitialDiscountPercentage()
        txtDiscountPercentage.Background = Brushes.White
        Dim tot As Decimal
        For i = 0 To dtPreview.Rows.Count - 1
            tot += Convert.ToDecimal(dtPreview.Rows(i).Item("UnitPrice")) * Convert.ToDecimal(dtPreview.Rows(i).Item("Quantity"))
        Next
        If tot = 0 Then
            tot = 1
        End If
        txtDiscountPercentage.Text = Convert.ToDecimal(100 * returnTotalDiscount() / tot).ToString("N2")
    End Sub

    Private Sub txtDiscountPercentage_KeyDown(sender As Object, e As Input.KeyEventArgs)

        ' Enter applies the typed percentage to every line, overwriting each line's own discount.
        ' Invalid input turns the box yellow and leaves the lines unchanged.
        If e.Key = Key.Enter Or e.Key = Key.Enter Or e.Key = Key.Return Then
            txtDiscountPercentage.Background = Brushes.White
            Dim discount As Decimal = 0
            If Not verifyDecimal.valid(txtDiscountPercentage.Text, discount) Then
                txtDiscountPercentage.Background = Brushes.Yellow
                txtDiscountPercentage.ToolTip = "invalid value"
                Exit Sub
            End If
            For i = 0 To dtPreview.Rows.Count - 1
                dtPreview.Rows(i).Item("ItemDiscount") = discount
            Next
            linesTotals()
        End If
    End Sub

    ''' <summary>
    ''' Amount due is the total minus payments and never goes below zero. Example: total 100 with
    ''' 120 paid gives 0.00; 30 paid gives 70.00. With no payments, the amount due is the full total
    ''' and the payments tooltip is cleared.
    ''' </summary>
    Private Sub setOS(ByVal cursymbol As String)
        If getPaid() > 0 Then
            If getPaid() >= Convert.ToDecimal(txtTotalInvoiceValue.Tag) Then
                txtOutstanding.Tag = Convert.ToDecimal(0)
                txtOutstanding.Text = cursymbol + Convert.ToDecimal(txtOutstanding.Tag).ToString("N2")
                cmbPayments.ToolTip = "Payments: " + cursymbol + Convert.ToDecimal(getPaid).ToString("N2")
            Else
                txtOutstanding.Tag = Convert.ToDecimal(txtTotalInvoiceValue.Tag) - getPaid()
                txtOutstanding.Text = cursymbol + Convert.ToDecimal(txtOutstanding.Tag).ToString("N2")
                cmbPayments.ToolTip = "Payments: " + cursymbol + Convert.ToDecimal(getPaid).ToString("N2")
            End If
        Else
            cmbPayments.ToolTip = Nothing
            txtOutstanding.Tag = txtTotalInvoiceValue.Tag
            txtOutstanding.Text = cursymbol + Convert.ToDecimal(txtOutstanding.Tag).ToString("N2")
        End If
    End Sub

    Private Sub chkCreditBalanceApply_Click(sender As Object, e As RoutedEventArgs)
        Dim i = cmbAccountIDs.SelectedIndex
        If i < 0 Then Exit Sub

        ' Only refreshes the amount due; totals are not recalculated.
        setOS(m_CurrencySymbol)
    End Sub

    ''' <summary>
    ''' Loads the customer's addresses unless the selected AddressID is already cached. It then
    ''' shows the ship-to address and sets adrShipTo and adrTo. The plain-text ship-to address goes
    ''' into lblAddress.Tag for the PDF, while the label shows formatted runs.
    ''' </summary>
    Private Sub getAddresses()
        Dim idx As Int32 = cmbAccountIDs.SelectedIndex
        If idx < 0 Then Exit Sub
        If isAddressCached(Convert.ToInt32(dtIndex.Rows(idx).Item("AddressID"))) Then Exit Sub
        dtToAdr = Addresses.loadAddressNoCacheDB(ReportEnums.AddressEntities.Customer, Convert.ToInt32(dtIndex.Rows(idx).Item("AccountID")))

        lblAddress.Inlines.Clear()
        ' Finds the ship-to row by AddressID. When it is absent, the alternate-address text is
        ' used for both display and PDF.
        adrShipTo = Addresses.getIndex2(dtToAdr, Convert.ToInt32(dtIndex.Rows(idx).Item("AddressID")))
        If adrShipTo = -1 Then
            lblAddress.Text = Functions1.AlternateAddresses(CInt(dtIndex.Rows(idx)("AddressID")))
            lblAddress.Tag = lblAddress.Text
        Else

            Dim acctyName = CStr(dtIndex.Rows(idx)("AccountName"))
            ' A ship-to row with UseName prints its own name, padded, instead of the account name.
            If Convert.ToBoolean(dtToAdr.Rows(adrShipTo).Item("UseName")) Then
                acctyName = "  " + dtToAdr.Rows(adrShipTo).Item("Name").ToString + "  "
            End If

            Dim nameRun As New Run("  " + acctyName + "   ")
            nameRun.FontWeight = FontWeights.DemiBold
            Dim addRun As New Run(dtToAdr.Rows(adrShipTo).Item("Street").ToString + " " + dtToAdr.Rows(adrShipTo).Item("Line2").ToString + " " + dtToAdr.Rows(adrShipTo).Item("Line3").ToString + " " + dtToAdr.Rows(adrShipTo).Item("PostCode").ToString + " " + dtToAdr.Rows(adrShipTo).Item("Country").ToString)
            Dim cntRun As New Run(CStr(dtToAdr.Rows(adrShipTo).Item("Contact")))
            ' The display order is contact (only when present), bold name, then the address on one
            ' line.
            If dtToAdr.Rows(adrShipTo).Item("Contact").ToString.Length > 0 Then
                lblAddress.Inlines.Add(cntRun)
            End If
            lblAddress.Inlines.Add(nameRun)
            lblAddress.Inlines.Add(addRun)
            lblAddress.Tag = Addresses.AddressString(dtToAdr, acctyName, adrShipTo, False)
        End If
        ' The invoice address is chosen by address type, separately from the ship-to, and is what
        ' the PDF's invoice panel and email use.
        adrTo = Addresses.getIndex(dtToAdr, ReportEnums.AddressTypes.Invoice)

    End Sub

    ''' <summary>
    ''' True only when there is a selection and the cached addresses contain this AddressID.
    ''' indexReset, Refresh and address edits clear the cache to force a reload.
    ''' </summary>
    Private Function isAddressCached(ByVal AddressID As Int32) As Boolean
        Dim i = cmbAccountIDs.SelectedIndex
        If i < 0 Then Return False
        For k = 0 To dtToAdr.Rows.Count - 1
            If Convert.ToInt32(dtToAdr.Rows(k).Item("AddressID")) = AddressID Then
                Return True
            End If
        Next
        Return False
    End Function
#End Region

#Region "tax codes location "
    ''' <summary>
    ''' Lets the user pick another tax location for this index row only, then reinitialises tfi and
    ''' recomputes totals with it.
    ''' </summary>
    Private Sub TaxLocationCodeSelect_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)

        Dim idx As Int32 = cmbAccountIDs.SelectedIndex
        If idx < 0 Then Exit Sub
        Dim tf As New TaxLocationDialog(CInt(dtIndex.Rows(idx).Item("LocCodeID")))
        tf.Top = (SystemParameters.PrimaryScreenHeight - tf.Height) / 2
        tf.Left = (SystemParameters.PrimaryScreenWidth - tf.Width) / 2
        tf.ShowDialog()
        If tf.DialogResult = True Then
            dtIndex.Rows(idx).Item("LocCodeID") = tf.returnCodeID
            loadLocationCodes()
            linesTotals()
            txtCaptionText.Text = "Tax Location Updated and Recalculated"
        End If
    End Sub

    Private Sub cmbAddTaxes_SelectionChanged(sender As Object, e As RoutedEventArgs)
        e.Handled = True
    End Sub
    Private Sub cmbDefaultCodes_SelectionChanged(sender As Object, e As RoutedEventArgs)
        e.Handled = True
    End Sub

    Private Sub loadLocationCodes()
        Try
            Dim i = cmbAccountIDs.SelectedIndex
            If i < 0 Then Exit Sub
            ' Sets up tfi for the row's location code and shows its code and name. A failure is
            ' logged and keeps the previous setup.
            tfi.initialSetup(Convert.ToInt32(dtIndex.Rows(i)("LocCodeID")))
            lblTaxLocation.Text = "Tax: " + tfi.taxLocationCode
            lblTaxLocation.ToolTip = "Tax Location: " + tfi.taxLocationName
            If cmbAddTaxes.Items.Count > 0 Then
                cmbAddTaxes.SelectedIndex = 0
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Tax Location"), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Total discount in currency is the sum of price × quantity × discount percentage, divided by
    ''' 100 once at the end. Example: price 20, quantity 5 at 10% gives 1000 / 100 = 10.00.
    ''' </summary>
    Private Function returnTotalDiscount() As Decimal
        Dim tot As Decimal
        For i = 0 To dtPreview.Rows.Count - 1
            tot += Convert.ToDecimal(dtPreview.Rows(i).Item("UnitPrice")) * Convert.ToDecimal(dtPreview.Rows(i).Item("Quantity")) * Convert.ToDecimal(dtPreview.Rows(i).Item("ItemDiscount"))
        Next
        tot = tot / 100
        Return tot
    End Function

#End Region

#Region "preview grid"
    Private Sub btnPreviousPreview_Click(sender As Object, e As RoutedEventArgs)
        If dg1.Items.Count > 0 Then
            ' Stops at the first row.
            If dg1.SelectedIndex >= 1 Then
                dg1.SelectedIndex -= 1
            End If
        End If
    End Sub
    Private Sub btnNextPreview_Click(sender As Object, e As RoutedEventArgs)
        MovePreviewNext()
    End Sub
    Private Sub MovePreviewNext()
        If dg1.Items.Count > 0 Then
            ' Stops at the last row.
            If dg1.SelectedIndex < dg1.Items.Count - 1 Then
                dg1.SelectedIndex += 1
            End If
        End If
    End Sub
    ''' <summary>
    ''' Deletes the selected line and commits at once, so the deletion cannot be rejected later.
    ''' Selection moves to the previous row, or stays at 0, and totals are recomputed.
    ''' </summary>
    Private Sub btnRemovePreview_Click(sender As Object, e As RoutedEventArgs)
        Dim r As Int32 = dg1.SelectedIndex
        If r < 0 Then Exit Sub
        Dim drv As DataRowView
        drv = CType(dg1.SelectedItem, DataRowView)
        drv.Delete()
        dtPreview.AcceptChanges()
        If r > 0 Then r -= 1
        If dg1.Items.Count > 0 Then dg1.SelectedIndex = r
        linesTotals()
    End Sub
    Private Sub setLineEditTextPositions()
        Dim v = dg1.SelectedIndex
        ' Shown 1-based; with no selection the label reads "Row 0 of n".
        lblRowPreview.Text = "Row " + (v + 1).ToString + " of " + dtPreview.Rows.Count.ToString
    End Sub
    Private Sub bntModifyItemSalesPrice_Click(sender As Object, e As RoutedEventArgs)
        Dim idx As Int32 = dg1.SelectedIndex
        If idx < 0 Then Exit Sub
        Dim nSvc As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim drv As DataRowView
        drv = CType(dg1.SelectedItem, DataRowView)
        ' Opens the sale-price page for the selected line's item; the page is kept alive for the
        ' return.
        Dim content As New ItemSalePricesPage(drv("ItemNumber").ToString, "sales")
        nSvc.Navigate(content)
    End Sub
#End Region

    ''' <summary>
    ''' Gross value before discounts: price × quantity summed over all lines, 0 with no lines.
    ''' </summary>
    Private Function returnSubtotal() As Decimal
        Dim tot As Decimal
        For i = 0 To dtPreview.Rows.Count - 1
            tot += Convert.ToDecimal(dtPreview.Rows(i).Item("UnitPrice")) * Convert.ToDecimal(dtPreview.Rows(i).Item("Quantity"))
        Next
        Return tot
    End Function

#Region "manual Shipping Charges, auto load standard if blank "
    Private Sub txtShipmentCharges_KeyDown(sender As Object, e As Input.MouseEventArgs)
        ' The mouse-event overload commits the typed charge just as Enter does.
        updateShippingCharge()
    End Sub
    Private Sub cmbDefaultShipMethod_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Picking a method replaces any typed or loaded charge with that method's standard charge
        ' in account currency.
        m_Shipping = getStandardShippingCharge()
        linesTotals()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Standard charge of the selected method times the conversion rate; 0 with no selection.
    ''' Example: StdCharge 10 at rate 1.2 gives 12.00.
    ''' </summary>
    Private Function getStandardShippingCharge() As Decimal
        Dim std As Decimal = 0
        If cmbDefaultShipMethod.SelectedIndex >= 0 Then
            std = CDec(dtShipping.Rows(cmbDefaultShipMethod.SelectedIndex)("StdCharge"))
        End If
        Return std * m_ConversionRate
    End Function
    Private Sub txtShipmentCharges_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Enter Or e.Key = Key.Return Then
            updateShippingCharge()
        End If
    End Sub

    Private Sub MouseEnter_CurrencySymbol(sender As Object, e As Input.MouseEventArgs)

        ' Shows the bare number, without the symbol, and focuses the box so it can be edited and
        ' parsed.
        txtShipmentCharges.Text = m_Shipping.ToString("N2")
        txtShipmentCharges.Focus()

    End Sub

    Private Sub updateShippingCharge()
        ' Only a value that passes decimal validation replaces the charge; otherwise shipping and
        ' totals are left unchanged.
        If ControlValidations.DecimalValidate(txtShipmentCharges) Then
            m_Shipping = Convert.ToDecimal(txtShipmentCharges.Text)
            linesTotals()
        End If
    End Sub
#End Region

#Region "save"

    ''' <summary>
    ''' Posting order: require lines, a selection, a valid currency and addresses; optionally apply
    ''' payments; recompute totals; get an invoice number; post the ledger entry, then the journal
    ''' header, then lines, shipping, tax and payments. Any failure stops before later steps. After
    ''' success the loaded shipments are marked, and the PDF, document log and optional email
    ''' follow.
    ''' </summary>
    Private Sub btnSaveTrans_Click(sender As Object, e As RoutedEventArgs)
        If dtPreview.Rows.Count = 0 Then Exit Sub
        Dim idx As Int32 = cmbAccountIDs.SelectedIndex
        If idx < 0 Then Exit Sub
        ' The currency ID stays -1 after indexReset unless a balance row supplied one.
        If m_CurrencyID < 0 Then
            MessageBox.Show("Account currency invalid", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        If Not validateAddresses() Then Exit Sub

        ' An enabled payments button means the customer has a returns balance. The user is asked
        ' only when nothing is applied yet: Cancel aborts, No posts without payments.
        If btnBalancePayment.IsEnabled = True And getPaid() = 0 Then
            Dim ms = MessageBox.Show("Apply payments", Title, MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
            If ms = MessageBoxResult.Cancel Then
                Exit Sub
            End If
            If ms = MessageBoxResult.Yes Then
                ApplyCreditsAndPayments(Convert.ToInt32(dtIndex.Rows(idx).Item("AccountID")))
            End If
        End If

        Cursor = Cursors.Wait
        ' Totals are recomputed just before posting, so the Tags reflect the latest edits.
        linesTotals()
        dtPreview.AcceptChanges()

        m_InvoiceNo = getInvoiceID()
        ' An empty number means the service call failed and was logged, so nothing is posted.
        If m_InvoiceNo.Length = 0 Then Exit Sub

        Dim gl As New glTransactions
        ' The invoice amount is net lines plus shipping plus tax, and the second amount converts
        ' it to base. Example: subtotal 100, discount 10, shipping 5, tax 19 gives 114; at rate
        ' 1.2 the base amount is 95.
        Dim cd = Convert.ToDecimal(txtSubtotal.Tag - txtTotalDiscount.Tag) + m_Shipping + tfi.getTotalTax
        If Not gl.addLedgerPostExt(Convert.ToInt32(dtIndex.Rows(idx).Item("AccountID")), cd, cd / m_ConversionRate, "Invoice " + m_InvoiceNo, "Debit", DocumentEnums.glTrnTypes.Invoice, 3, 0, m_ConversionRate) Then Exit Sub
        ' The journal header carries the net line value, shipping, currency, rate, tax, delivery
        ' address, ship method, the tax display mode from hasMultiTaxCodes and the row's dsAddress
        ' flag.
        If Not gl.addJournalPostSJ(Convert.ToInt32(dtIndex.Rows(idx).Item("AccountID")), m_InvoiceNo, Convert.ToDecimal(txtSubtotal.Tag - txtTotalDiscount.Tag), Me.m_Shipping, m_CurrencyID, m_ConversionRate, tfi.getTotalTax, Convert.ToInt32(dtIndex.Rows(idx).Item("AddressID")), CInt(cmbDefaultShipMethod.SelectedValue), hasMultiTaxCodes, CBool(dtIndex.Rows(idx).Item("dsAddress"))) Then Exit Sub
        Dim dtTax As DataTable = tfi.getJournalTable(DocumentEnums.TaxSource.SalesInvoice, m_CurrencyID, m_ConversionRate, False)
        ' Posts lines, per-shipment shipping, tax journal rows and applied payments. A result of 1
        ' or 11 gets a specific message and anything else below 99 a general failure; only 99 or
        ' above continues.
        Dim i = gl.postSJJournal(dtPreview, getShippingChargesUpdate, dtTax, dtPayment, Now, Convert.ToInt32(dtIndex.Rows(idx).Item("AccountID")))
        If i = 1 Then
            txtCaptionText.Text = Strings1.UserValidateFailed
            Exit Sub
        ElseIf i = 11 Then
            txtCaptionText.Text = StringsE.TrnFailedAtServer + " - unable to validate payment "
            Exit Sub
        ElseIf i < 99 Then
            txtCaptionText.Text = StringsE.TrnFailedAtServer
            Exit Sub
        End If

        ' Loaded shipments move to 49, which disables saving them again and makes SaveAsPDF list
        ' them.
        For n = 0 To dtIndex.Rows.Count - 1
            If Convert.ToInt32(dtIndex.Rows(n).Item("Loaded")) = 1 Then
                dtIndex.Rows(n).Item("Loaded") = 49
            End If
        Next

        dtIndex.AcceptChanges()
        txtCaptionText.Text = Strings1.TransactionSaved
        btnSaveTrans.IsEnabled = False
        chkCombineShipments.IsChecked = False
        Cursor = Cursors.Arrow
        ' If the PDF fails, which is logged, the document log and email are skipped even though
        ' the invoice is posted.
        If Not SaveAsPDF() Then Exit Sub
        UpdateFunctions.UpdateDocumentsLog(lblPDFfilename.Text, filePath, DocumentEnums.DocumentTypes.SalesInvoice, DocumentEnums.DocumentSource.SalesLedger, Convert.ToInt32(dtIndex.Rows(idx).Item("AccountID")))
        If chkAlwaysEmail.IsChecked Then
            emailUsingProgressBar()
        End If
    End Sub

    ''' <summary>
    ''' Requests the next invoice number for the company account. Returns an empty string, after
    ''' logging, when the call fails.
    ''' </summary>
    Private Function getInvoiceID() As String

        Dim invID As String = ""
        Try
            Dim serviceChannel As ICompany = globals1.ChannelFactoryC.CreateChannel
            invID = serviceChannel.sjGetInvID(My.Settings.AccountID, My.Settings.UserID, globals1.m_UserS)
            CType(serviceChannel, System.ServiceModel.Channels.IChannel).Close()
        Catch ex As Exception
            Dim s = Title + " , Error  - unable to get Invoice No "
            ErrorLog.WriteMsg(s, ex, False)
            Return ""
        End Try
        Return invID
    End Function

    ''' <summary>
    ''' Picks the tax presentation mode. Any line with its own tax code above zero gives 4.
    ''' Otherwise, a single configured code gives 1 at a zero rate, 2 when it taxes shipping and 3
    ''' for any other rate. No codes or several codes give 4.
    ''' </summary>
    Private Function hasMultiTaxCodes() As Int32
        For i = 0 To dtPreview.Rows.Count - 1
            If Convert.ToInt32(dtPreview.Rows(i)("ItemtaxCodeID")) > 0 Then
                'mark to show itemised taxes
                Return 4
            End If
        Next
        If tfi.dtCodesSetUp.Rows.Count = 1 Then
            If Convert.ToDecimal(tfi.dtCodesSetUp.Rows(0)("TaxRate")) = 0 Then
                Return 1
            End If
            If Convert.ToBoolean(tfi.dtCodesSetUp.Rows(0)("TaxShipping")) Then
                Return 2
            End If
            Return 3
        Else
            Return 4
        End If
    End Function

    ''' <summary>
    ''' One row per shipment with Loaded=1, each with the current ship method and an equal share of
    ''' m_Shipping. Example: 30 over three shipments is 10 each; 10 over three is not rounded here
    ''' and gives 3.333…. With no loaded rows, the table is empty and the divisor stays 1.
    ''' </summary>
    Private Function getShippingChargesUpdate() As DataTable
        Dim dt As New DataTable
        dt.MinimumCapacity = 1
        dt.Columns.Add("RefID", GetType(Int32))
        dt.Columns.Add("ShipmentCharge", GetType(Decimal))
        dt.Columns.Add("ShipMethodID", GetType(Int32))
        Dim i As Int32
        For i = 0 To dtIndex.Rows.Count - 1
            If Convert.ToInt32(dtIndex.Rows(i).Item("Loaded")) = 1 Then
                dt.Rows.Add(dtIndex.Rows(i).Item("RefID"), 0, cmbDefaultShipMethod.SelectedValue)
            End If
        Next
        Dim ndivisions As Decimal = 1
        If dt.Rows.Count > 0 Then
            ndivisions = dt.Rows.Count
        End If
        Dim eachsc = m_Shipping / ndivisions
        For i = 0 To dt.Rows.Count - 1
            dt.Rows(i)("ShipmentCharge") = eachsc
        Next
        dt.AcceptChanges()
        Return dt
    End Function


    ''' <summary>
    ''' Company addresses are fetched only while the cached table is empty. The invoice-address
    ''' index is resolved again on every call.
    ''' </summary>
    Private Sub loadCompanyAddress()


        If dtCmpAdr.Rows.Count = 0 Then
            dtCmpAdr = AttributeCache.CompanyAddresses()
        End If
        adrFr = Addresses.getIndex(dtCmpAdr, ReportEnums.AddressTypes.Invoice)
    End Sub

    Private Sub MouseUp_NavAccount(sender As Object, e As Input.MouseButtonEventArgs)
        KeepAlive = True
        Dim tx As TextBlock = e.Source
        ' The link's Tag carries the account ID to open.
        Dim acti = New AccountPage("SL", Convert.ToInt32(tx.Tag))
        Me.NavigationService.Navigate(acti)
        tx.Foreground = Brushes.DarkRed
    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As Input.MouseEventArgs)
        Dim tx As TextBlock = e.Source
        tx.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As Input.MouseEventArgs)
        Dim tx As TextBlock = e.Source
        tx.TextDecorations = Nothing
    End Sub
    Private Sub MouseUp_DocumentFilePath(sender As Object, e As Input.MouseButtonEventArgs)
        ' Starts in the current folder when it exists. The choice lives only in memory until
        ' saveKeys writes it on unload.
        Dim folderDlg As New System.Windows.Forms.FolderBrowserDialog

        If My.Computer.FileSystem.DirectoryExists(filePath) Then
            folderDlg.SelectedPath = filePath
        End If
        If folderDlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            filePath = folderDlg.SelectedPath
            lblpdfFilepath.Text = filePath
        End If

    End Sub

    Private Sub MouseUp_HyperLinkPDF(sender As Object, e As Input.MouseButtonEventArgs)
        ' Opens the last generated PDF. Errors starting the process are swallowed, so a failed
        ' open shows nothing.
        If Not My.Computer.FileSystem.FileExists(fullPath) Then
            MessageBox.Show("File not found", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Try
            Dim p As New Process
            Dim psi As New ProcessStartInfo(fullPath)
            p.StartInfo = psi
            p.Start()
        Catch
            ' Handle errors starting process.
        End Try
    End Sub

#End Region

#Region "pdf "

    Private Sub btnPDF_Click(sender As Object, e As RoutedEventArgs)
        ' validateAddresses also checks both email addresses through eMailSend(False), so even a
        ' preview PDF needs them.
        If Not validateAddresses() Then Exit Sub
        SaveAsPDF()
    End Sub

    ''' <summary>
    ''' Draws the invoice: a header panel with the title, optional logo and company address; invoice
    ''' and ship-to panels; the line table paginated across pages; totals, tax codes, ship method,
    ''' customer POs, shipments, payments and settings texts; and a footer on every page. The file
    ''' is written to filePath. Returns False with no selection or on a logged failure.
    ''' </summary>
    Private Function SaveAsPDF() As Boolean

        Try

            Dim idx As Int32 = cmbAccountIDs.SelectedIndex
            If idx < 0 Then Return False

            ' The name is the standardised account name, "_" and m_InvoiceNo. Before a save,
            ' m_InvoiceNo holds the preview status text, so a preview file is named with that
            ' text.
            Dim fileName As String = Strings2.StandardFileName(dtIndex.Rows(idx).Item("AccountName").ToString) + "_" + m_InvoiceNo.ToString

            Dim doc As New Obmevel.PDF.Document
            doc.Options.Compress = True
            doc.Options.Encode = True
            doc.Info.Title = Title
            doc.Info.Author = My.Settings.AccountName
            doc.Info.Creator = My.Settings.AccountName
            Dim stl13 As New Obmevel.Drawing.Layout.Style

            stl13.Font = New System.Drawing.Font("Arial", 14, System.Drawing.FontStyle.Regular)

            stl13.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim lblStyle As New Obmevel.Drawing.Layout.Style

            lblStyle.Font = New System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Regular)

            lblStyle.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)


            Dim stl9 As New Obmevel.Drawing.Layout.Style
            stl9.Font = New System.Drawing.Font("Arial", 7)
            stl9.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim stl9b As New Obmevel.Drawing.Layout.Style
            stl9b.Font = New System.Drawing.Font("Arial", 7)
            stl9b.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim stl9h As New Obmevel.Drawing.Layout.Style
            stl9h.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Bold)
            stl9h.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim stl9hi As New Obmevel.Drawing.Layout.Style
            stl9hi.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Italic)
            stl9hi.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim stl9rgt As New Obmevel.Drawing.Layout.Style
            stl9rgt.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular)
            stl9rgt.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim tbl As Obmevel.Drawing.Layout.Table.Table = Nothing
            Dim row As Obmevel.Drawing.Layout.Table.Row = Nothing
            Dim cll As Obmevel.Drawing.Layout.Table.Cell = Nothing
            Dim txt As Obmevel.Drawing.Layout.Text.Text = Nothing


            ' The first page gets a light grey rounded panel behind the header text.
            Dim pg As Obmevel.PDF.Page = doc.Pages.AddPage
            pg.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(250, 250, 250))
            pg.Graphics.Pen = New System.Drawing.Pen(System.Drawing.Color.Gray)
            pg.Graphics.DrawRoundRect(20, 25, 570, 170, 5, 5, Obmevel.Drawing.PaintMode.FillStroke)

            txt = New Obmevel.Drawing.Layout.Text.Text
            txt.Interval = 2
            txt.Style = stl13
            ' Chr(13) ends each line in the text layout.
            txt.AddContent(m_docName + Chr(13))
            Dim imgin As Byte()

            imgin = AttributeCache.CompanyLogo()
            ' The logo is optional; with no image bytes, the header is text only.
            If Not imgin Is Nothing Then
                Dim mstreamimg As System.IO.MemoryStream
                mstreamimg = New System.IO.MemoryStream(imgin)
                mstreamimg.Position = 0
                Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(mstreamimg)
                pg.Graphics.DrawImage(img, 100, 385, 50, img.Width, img.Height)
            End If
            txt.AddContent(Chr(13), lblStyle)
            txt.AddContent((My.Settings.AccountName + Chr(13)), lblStyle)
            txt.Style = stl9
            txt.AddContent(Addresses.AddressString(dtCmpAdr, "", adrFr, False))
            txt.AddContent(Chr(13))

            ' Collects shipments marked 49 into a list, newest first, separated by "; ".
            Dim Shipments As String = ""
            For i = 0 To dtIndex.Rows.Count - 1
                If Convert.ToInt32(dtIndex.Rows(i).Item("Loaded")) = 49 Then
                    If Shipments.Length > 0 Then
                        Shipments = dtIndex.Rows(i).Item("RefNo").ToString + "; " + Shipments
                    Else
                        Shipments = dtIndex.Rows(i).Item("RefNo").ToString
                    End If
                    ' Raised to 99 so each saved shipment is listed on one PDF only; a later PDF
                    ' for the same index lists none.
                    dtIndex.Rows(i).Item("Loaded") = 99
                End If
            Next

            txt.Width = 570
            txt.Measure(pg.Graphics)
            txt.Spacings.Bottom = 10

            txt.Left = 30
            txt.Top = 50
            txt.Draw(pg.Graphics)

            pg.Graphics.Font = New System.Drawing.Font("Arial", 7)

            pg.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            pg.Graphics.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Bold)

            ' Date and invoice number share one baseline below the header panel, labels in bold
            ' and values regular.
            pg.Graphics.DrawString(30, 180, "Date: ")
            pg.Graphics.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular)

            pg.Graphics.DrawString(60, 180, Now.ToString(settings.getDisplayDateformat))
            pg.Graphics.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Bold)
            pg.Graphics.DrawString(312, 180, "Invoice No: ")

            pg.Graphics.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular)
            pg.Graphics.DrawString(360, 180, m_InvoiceNo)

            ' Left panel: the customer's invoice address, with the account ID in its label.
            pg.Graphics.DrawRoundRect(20, 195, 282.5, 115, 5, 5, Obmevel.Drawing.PaintMode.FillStroke)

            txt = New Obmevel.Drawing.Layout.Text.Text
            txt.Interval = 2
            txt.Style = stl9
            txt.AddContent(CLabels.InvoiceToAddress + "  (" + dtIndex.Rows(idx).Item("AccountID").ToString + ")", stl9hi)
            txt.AddContent(Chr(13))
            txt.AddContent(Addresses.AddressString(dtToAdr, dtIndex.Rows(idx).Item("AccountName").ToString, adrTo, False))
            txt.AddContent(Chr(13))
            txt.Spacings.Bottom = 10
            txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
            txt.Width = 280
            txt.Measure(pg.Graphics)

            txt.Left = 30
            txt.Top = 205
            txt.Draw(pg.Graphics)

            ' Right panel: the ship-to text kept in lblAddress.Tag by getAddresses.
            pg.Graphics.DrawRoundRect(302.5, 195, 287.5, 115, 5, 5, Obmevel.Drawing.PaintMode.FillStroke)

            txt = New Obmevel.Drawing.Layout.Text.Text
            txt.Interval = 2
            txt.Style = stl9
            txt.AddContent(m_lblShipToAddressLabel, stl9hi)
            txt.AddContent(Chr(13))

            txt.AddContent(lblAddress.Tag, stl9)
            txt.AddContent(Chr(13))
            txt.Spacings.Bottom = 10
            txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
            txt.Width = 280
            txt.Measure(pg.Graphics)

            txt.Left = 312.5
            txt.Top = 205
            txt.Draw(pg.Graphics)


            Dim first As Boolean = True
            Dim pageHeight = pg.Height
            Dim hasContractNo As Boolean = False
            Dim hasDiscount As Boolean = False
            Dim hasSerialNo As Boolean = False
            Dim o As String = ""
            Dim ocheck As String = ""

            ' Pre-scan so the optional ContractNo and Discount columns are decided once and stay
            ' the same on every page.
            For i = 0 To dtPreview.Rows.Count - 1
                ' Under Option Compare Text, > "" is true for any non-empty value.
                If dtPreview.Rows(i)("ContractNo").ToString > "" Then
                    hasContractNo = True
                End If
                ' A PO is added whenever it differs from the previous line's, newest first.
                ' Example: lines A, A, B give "B;  A  ". A blank PO on the first line is skipped,
                ' and a PO seen before but not adjacent, as in A, B, A, is listed again.
                If dtPreview.Rows(i).Item("OrderPO").ToString <> ocheck Then
                    If o.Length = 0 Then
                        ocheck = dtPreview.Rows(i).Item("OrderPO").ToString
                        o = ocheck + "  " + o
                    Else
                        ocheck = dtPreview.Rows(i).Item("OrderPO").ToString
                        o = ocheck + ";  " + o
                    End If

                End If
                If Convert.ToDecimal(dtPreview.Rows(i)("ItemDiscount")) > 0 Then
                    hasDiscount = True
                End If
                If Not dtPreview.Rows(i)("SerialNo").ToString = "" Then
                    hasSerialNo = True
                End If
            Next
            Dim newPage = True
            Dim r As Int32 = 0
            For r = 0 To dtPreview.Rows.Count - 1
                If newPage Then
                    tbl = New Obmevel.Drawing.Layout.Table.Table
                    tbl.Borders = New Obmevel.Drawing.Layout.Borders(0.5, System.Drawing.Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    tbl.CellPaddings = New Obmevel.Drawing.Layout.Paddings(5)
                    tbl.CellBorders = New Obmevel.Drawing.Layout.Borders(0.5, System.Drawing.Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)

                    tbl.Left = 20
                    ' The first table starts below the address panels; tables on continuation
                    ' pages start near the top at 50.
                    If first Then
                        tbl.Top = 312.5
                        first = False
                    Else
                        tbl.Top = 50
                    End If

                    row = tbl.AddRow

                    ' The header row is repeated on each new page. The line-number column appears
                    ' only when that option is checked.
                    If chkDisplayLineNos.IsChecked Then
                        cll = row.AddCell
                        cll.WidthPercentage = 7
                        cll.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                        txt = cll.AddText()
                        txt.Style = stl9
                        txt.AddContent("Line No")
                        cll.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    End If

                    cll = row.AddCell
                    cll.WidthPercentage = 9
                    cll.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txt = cll.AddText()
                    txt.Style = stl9
                    txt.AddContent("ItemNumber")
                    cll.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    cll = row.AddCell
                    cll.WidthPercentage = 11
                    cll.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txt = cll.AddText()
                    txt.Style = stl9
                    txt.AddContent("Description")
                    cll.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    If hasContractNo Then
                        cll = row.AddCell
                        cll.WidthPercentage = 8
                        cll.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                        txt = cll.AddText()
                        txt.Style = stl9
                        txt.AddContent("ContractNo")
                        cll.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    End If

                    cll = row.AddCell
                    cll.WidthPercentage = 5
                    cll.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txt = cll.AddText()
                    txt.Style = stl9
                    txt.AddContent("Quantity")
                    cll.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    cll = row.AddCell
                    cll.WidthPercentage = 7
                    cll.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txt = cll.AddText()
                    txt.Style = stl9
                    txt.AddContent("Unit Price")
                    cll.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    cll = row.AddCell
                    cll.WidthPercentage = 5
                    cll.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txt = cll.AddText()
                    txt.Style = stl9
                    txt.AddContent("Unit")
                    cll.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    If hasDiscount Then
                        cll = row.AddCell
                        cll.WidthPercentage = 7
                        cll.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                        txt = cll.AddText()
                        txt.Style = stl9
                        txt.AddContent("Discount %")
                        cll.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    End If
                    cll = row.AddCell
                    cll.WidthPercentage = 7
                    cll.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txt = cll.AddText()
                    txt.Style = stl9
                    txt.AddContent("Line Total")
                    cll.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    newPage = False
                End If

                ' One data row per line, with the same columns as the header.
                row = tbl.AddRow

                If chkDisplayLineNos.IsChecked Then
                    cll = row.AddCell
                    cll.WidthPercentage = 7
                    cll.BackColor = System.Drawing.Color.White
                    txt = cll.AddText()
                    txt.Style = stl9
                    txt.AddContent(dtPreview.Rows(r)("LineNo").ToString)

                    txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
                End If
                cll = row.AddCell
                cll.WidthPercentage = 9
                cll.BackColor = System.Drawing.Color.White
                txt = cll.AddText()
                txt.Style = stl9
                txt.AddContent(dtPreview.Rows(r)("ItemNumber").ToString)
                txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
                cll = row.AddCell
                cll.WidthPercentage = 11
                cll.BackColor = System.Drawing.Color.White
                txt = cll.AddText()
                txt.Style = stl9
                txt.AddContent(dtPreview.Rows(r)("Description").ToString)
                txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
                If hasContractNo Then
                    cll = row.AddCell
                    cll.WidthPercentage = 8
                    cll.BackColor = System.Drawing.Color.White
                    txt = cll.AddText()
                    txt.Style = stl9
                    txt.AddContent(dtPreview.Rows(r)("ContractNo").ToString)
                    txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center
                End If
                cll = row.AddCell
                cll.WidthPercentage = 5
                cll.BackColor = System.Drawing.Color.White
                txt = cll.AddText()
                txt.Style = stl9
                txt.AddContent(Convert.ToDecimal(dtPreview.Rows(r)("Quantity")).ToString("N0"))
                txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center
                cll = row.AddCell
                cll.WidthPercentage = 7
                cll.BackColor = System.Drawing.Color.White
                txt = cll.AddText()
                txt.Style = stl9
                txt.AddContent(Convert.ToDecimal(dtPreview.Rows(r)("UnitPrice")).ToString("N2"))
                txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right
                cll = row.AddCell
                cll.WidthPercentage = 5
                cll.BackColor = System.Drawing.Color.White
                txt = cll.AddText()
                txt.Style = stl9
                txt.AddContent(dtPreview.Rows(r)("Unit").ToString)
                txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right
                If hasDiscount Then
                    cll = row.AddCell
                    cll.WidthPercentage = 7
                    cll.BackColor = System.Drawing.Color.White
                    txt = cll.AddText()
                    txt.Style = stl9
                    txt.AddContent(Convert.ToDecimal(dtPreview.Rows(r)("ItemDiscount")).ToString("N2"))
                    txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right
                End If
                cll = row.AddCell
                cll.WidthPercentage = 7
                cll.BackColor = System.Drawing.Color.White
                txt = cll.AddText()
                txt.Style = stl9
                ' Line total as printed. Example: quantity 4, price 12.50, discount 10% gives
                ' 45.00.
                txt.AddContent(Convert.ToDecimal(Convert.ToDecimal(dtPreview.Rows(r)("Quantity")) * Convert.ToDecimal(dtPreview.Rows(r)("UnitPrice")) * (1 - Convert.ToDecimal(dtPreview.Rows(r)("ItemDiscount")) / 100)).ToString("N2"))
                txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                If hasSerialNo Then
                    ' A line with a serial number gets an extra full-width row beneath it.
                    If Not dtPreview.Rows(r)("SerialNo").ToString = "" Then
                        row = tbl.AddRow
                        cll = row.AddCell
                        cll.WidthPercentage = 100
                        txt = cll.AddText()
                        txt.Style = stl9
                        txt.AddContent("Serial No:  ")
                        txt.AddContent(dtPreview.Rows(r)("SerialNo").ToString)
                        txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
                    End If
                End If

                ' Layout is dropped before re-measuring, because rows were added and the table
                ' height has changed.
                tbl.DropLayout()
                tbl.Width = 570

                tbl.Measure(pg.Graphics)
                ' When the table would end within 50 points of the page bottom, the last row is
                ' removed and r stepped back so the loop revisits that line. The shortened table
                ' is drawn, a new page with a continuation header is started, and a fresh table
                ' with headers is begun there.
                If tbl.Top + tbl.Height + 50 > pageHeight Then
                    r -= 1
                    tbl.Rows.Remove(tbl.Rows.Size - 1)
                    tbl.DropLayout()
                    tbl.Width = 570
                    tbl.Measure(pg.Graphics)
                    tbl.Draw(pg.Graphics)
                    pg = doc.Pages.AddPage
                    newPage = True
                    pdfFunctions.StandardHeaderContinuation(txt, m_docName, m_InvoiceNo, pg)
                End If
            Next

            ' The final table is drawn; totals start 5 points below it.
            tbl.Draw(pg.Graphics)
            Dim y As Single = tbl.Top + tbl.Height + 5
            ' The totals block needs 180 points; when less remains, it moves to a new page at 50.
            If y + 180 > pageHeight Then
                pg = doc.Pages.AddPage
                y = 50
                pdfFunctions.StandardHeaderContinuation(txt, m_docName, m_InvoiceNo, pg)
            End If

            ' Discount, shipping, sub totals

            txt = New Obmevel.Drawing.Layout.Text.Text

            ' Labels column of the totals block; the Discount line appears only when some line has
            ' a discount.
            txt.Interval = 2

            txt.Style = stl9
            txt.AddContent("SubTotal:")
            txt.AddContent(Chr(13))
            If hasDiscount Then
                txt.AddContent("Discount:")
                txt.AddContent(Chr(13))
            End If
            txt.AddContent(CLabels.ShipCharge + ":")
            txt.AddContent(Chr(13))
            txt.AddContent("Tax:")
            txt.AddContent(Chr(13))
            txt.AddContent("Total:", stl9)
            txt.AddContent(Chr(13))
            txt.AddContent("Paid:", stl9)
            txt.AddContent(Chr(13))
            txt.AddContent("Amount Due:", stl9h)
            txt.AddContent(Chr(13))
            txt.Spacings.Bottom = 10
            txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
            txt.Width = 70
            txt.Measure(pg.Graphics)

            txt.Left = pg.Width - 170
            txt.Top = y
            txt.Draw(pg.Graphics)

            ' Values column, right-aligned, matched line for line with the labels.
            txt = New Obmevel.Drawing.Layout.Text.Text

            txt.Interval = 2
            txt.Style = stl9
            txt.AddContent(txtSubtotal.Text)
            txt.AddContent(Chr(13))
            If hasDiscount Then
                txt.AddContent(txtTotalDiscount.Text)
                txt.AddContent(Chr(13))
            End If
            txt.AddContent(m_CurrencySymbol + m_Shipping.ToString("N2"))
            txt.AddContent(Chr(13))
            ' Tax is taken from tfi rather than from a text box.
            txt.AddContent(m_CurrencySymbol + Convert.ToDecimal(tfi.getTotalTax).ToString("N2"))
            txt.AddContent(Chr(13))
            txt.AddContent(txtTotalInvoiceValue.Text, stl9)
            txt.AddContent(Chr(13))
            txt.AddContent(m_CurrencySymbol + getPaid.ToString("N2"), stl9)
            txt.AddContent(Chr(13))
            txt.AddContent(txtOutstanding.Text, stl9)
            txt.Spacings.Bottom = 10
            txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right
            txt.Width = 70
            txt.Measure(pg.Graphics)

            txt.Left = pg.Width - 97
            txt.Top = y
            txt.Draw(pg.Graphics)


            pg.Graphics.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular)
            pg.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            ' The left side lists the taxable codes, the ship method and the collected customer
            ' POs.
            pg.Graphics.DrawString(25, y, tfi.taxableCodesAsString)
            Dim drv As DataRowView
            drv = CType(cmbDefaultShipMethod.SelectedItem, DataRowView)

            pg.Graphics.DrawString(25, y + 10, m_lblShipMethod + ": " + drv("ShipMethod").ToString)
            pg.Graphics.DrawString(25, y + 20, "Customer PO: " + o)

            txt = New Obmevel.Drawing.Layout.Text.Text
            txt.Style = stl9rgt
            txt.Left = 25

            txt.Top = y + 30
            txt.AddContent("Shipments: " + Shipments)
            txt.Width = 400
            txt.Measure(pg.Graphics)

            txt.Draw(pg.Graphics)

            ' A payment breakdown is printed only when something has been applied.
            If getPaid() > 0 Then
                txt = New Obmevel.Drawing.Layout.Text.Text
                txt.Style = stl9rgt
                txt.Left = 25
                txt.Top = y + 50
                txt.AddContent("Paid: " + getPaymentstring())
                txt.Width = 400
                txt.Measure(pg.Graphics)

                txt.Draw(pg.Graphics)
            End If

            txt = New Obmevel.Drawing.Layout.Text.Text
            txt.Style = stl9rgt
            txt.Left = 25

            txt.Top = y + 70
            ' Two configurable closing texts from settings.
            txt.AddContent(My.Settings.SalesInvoiceText)
            txt.AddContent(Chr(13))
            txt.AddContent(My.Settings.SalesInvoiceText2)

            txt.Width = 570
            txt.Measure(pg.Graphics)
            txt.Draw(pg.Graphics)
            Dim page As Int32 = 0
            ' Adds the footer to every page with its number, the page count and the line count,
            ' then flushes each page's graphics.
            While page < doc.Pages.Content.Size
                pg = doc.Pages.Content.Item(page)
                page += 1
                pdfFunctions.StandFooter(txt, page, doc.Pages.Content.Size, pg, dtPreview.Rows.Count)

                pg.Graphics.Flush()
            End While

            ' Falls back to the default folder when the chosen folder no longer exists.
            If Not My.Computer.FileSystem.DirectoryExists(filePath) Then
                filePath = filepaths.SalesInvoices
            End If
            lblPDFfilename.Text = fileName + ".pdf"

            fullPath = filePath + "\" + fileName + ".pdf"
            ' FileMode.Create overwrites an existing file of the same name.
            Dim stream As New IO.FileStream(fullPath, IO.FileMode.Create, IO.FileAccess.Write)
            doc.Generate(stream)
            stream.Close()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToGenerateDocument(Title), ex, False)
            Return False
        End Try
        Return True
    End Function
    Private Sub clearfields()

        ' Restores the default ship method and ship-to labels and clears the shipped date.
        lblShipMethod.Text = m_lblShipMethod
        lblAddress.Text = m_lblShipToAddressLabel
        lblDateShipped1.Text = ""

    End Sub

#End Region

#Region "email"

    Private Sub btneMail_Click(sender As Object, e As RoutedEventArgs)
        If Not validateAddresses() Then Exit Sub
        ' Sends whatever file fullPath names; it does not generate a new PDF first.
        emailUsingProgressBar()

    End Sub
    ''' <summary>
    ''' Shows a three-step bar with 200 ms pauses, then sends on the UI thread and hides the bar.
    ''' </summary>
    Private Sub emailUsingProgressBar()
        ProgressBar1.IsIndeterminate = False
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = 3
        ProgressBar1.Value = 0
        ProgressBar1.Visibility = Windows.Visibility.Visible

        For i = 0 To 2
            IncrementProgressBar()
            System.Threading.Thread.Sleep(200)
        Next
        eMailSend(True)
        ProgressBar1.Visibility = Windows.Visibility.Hidden
    End Sub


    ''' <summary>
    ''' Requires a selection, a company invoice address and a customer invoice address, telling the
    ''' user which one is missing. It then checks both email addresses without sending.
    ''' </summary>
    Private Function validateAddresses() As Boolean
        Dim idx As Int32 = cmbAccountIDs.SelectedIndex
        If idx < 0 Then Return False

        loadCompanyAddress()
        If adrFr = -1 Then
            MessageBox.Show(Addresses.FromAddressNoFound(ReportEnums.AddressTypes.Invoice), Title, MessageBoxButton.OK)
            Return False
        End If

        If adrTo = -1 Then
            MessageBox.Show(Addresses.ToAddressNoFound(dtIndex.Rows(idx)("AccountName").ToString, ReportEnums.AddressTypes.Invoice), Title, MessageBoxButton.OK)
            Return False
        End If
        Return eMailSend(False)

    End Function

    ''' <summary>
    ''' Validates the company and customer invoice email addresses; with sendDocument, it also sends
    ''' the PDF at fullPath with the contact details and shows the result in the caption. Returns
    ''' False with no selection or when validation fails.
    ''' </summary>
    Private Function eMailSend(ByVal sendDocument As Boolean) As Boolean

        Dim i = cmbAccountIDs.SelectedIndex
        If i < 0 Then Return False

        If Not emailer.ValidateEmail(dtCmpAdr.Rows(adrFr).Item("eMail").ToString, ReportEnums.AddressTypes.Invoice, _
                        dtToAdr.Rows(adrTo).Item("eMail").ToString, dtIndex.Rows(i).Item("AccountName").ToString, ReportEnums.AddressTypes.Invoice) Then
            Return False
        End If

        If sendDocument Then
            txtCaptionText.Text = emailer.SetUpMessageAndSend(fullPath, dtIndex.Rows(i).Item("AccountName").ToString, _
                                          dtToAdr.Rows(adrTo).Item("Contact").ToString, dtToAdr.Rows(adrTo).Item("eMail").ToString, _
                                          m_docName, dtCmpAdr.Rows(adrFr).Item("Contact").ToString, _
                                          dtCmpAdr.Rows(adrFr).Item("eMail").ToString, dtCmpAdr.Rows(adrFr).Item("TelNo").ToString)
        End If

        Return True
    End Function


#End Region


    Private Sub BackKey_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Key.Back Then
            ' Marks Backspace handled so it goes no further up the element tree, such as to page
            ' navigation.
            e.Handled = True
        End If
    End Sub

    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Saves the folder and checkbox settings each time the page unloads.
        saveKeys()
    End Sub

    ''' <summary>
    ''' Writes the folder and both checkbox states as strings to the page's per-user key, creating
    ''' the key path when it is missing. Any registry error is ignored.
    ''' </summary>
    Private Sub saveKeys()
        Try
            Dim key As Microsoft.Win32.RegistryKey
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Me.Name, True)
            If Not (key Is Nothing) Then
                key.SetValue("filepath", filePath)
                key.SetValue("email", chkAlwaysEmail.IsChecked.ToString)
                key.SetValue("lineno", chkDisplayLineNos.IsChecked.ToString)
                key.Close()
            Else
                Dim regKey As Microsoft.Win32.RegistryKey
                Dim regSubKey1 As Microsoft.Win32.RegistryKey
                Dim regSubKey2 As Microsoft.Win32.RegistryKey
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                regSubKey1 = regKey.CreateSubKey("Beltevex")
                regSubKey2 = regSubKey1.CreateSubKey(Me.Name)
                regSubKey2.SetValue("filepath", filePath)
                regSubKey2.SetValue("email", chkAlwaysEmail.IsChecked.ToString)
                regSubKey2.SetValue("lineno", chkDisplayLineNos.IsChecked.ToString)
                regSubKey2.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
