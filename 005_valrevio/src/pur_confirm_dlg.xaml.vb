' Confirms a purchase order for one supplier. It totals the passed-in order lines with shipping
' and tax, lets the user choose invoice, ship-to and supplier addresses, then commits the lines to
' a service and outputs the order. Page_Loaded restores per-user options from the registry, loads
' tax codes, ship methods and addresses, and computes totals; Page_UnLoaded writes the options
' back. Committing in btnPrintAll_Click runs preSaveChecks, fixes the required date, runs
' validateAddresses and then releasePurchaseOrderLines, which replaces the preview reference with
' the order number. The order is then printed through PrintPage, saved by SaveAsPDF, or both, and
' can also be emailed. The address tables and their row-index fields (-1 when no row applies) are
' shared by the on-screen text, the printed page, the PDF and the email step, so each of these
' reads whatever was loaded last.
Option Compare Text
Imports System.ServiceModel
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports Obmevel.Drawing.Layout
Imports gartara
Imports pelrirex
Imports mireto

''' <summary>
''' Callers set the public fields (lines table, ship method, supplier account, currency symbol and
''' rate, tax location) before the window loads, because Page_Loaded reads them at once.
''' </summary>
Public Class PurchaseOrderConfirmDialog
    ''' <summary>
    ''' Order lines. Methods read the columns UnitPrice, POQuantity, ItemNumber, Description,
    ''' ContractNo, Unit and LineNo by name, commit writes Required, and getDocPlus may replace the
    ''' whole table with the one the service returns.
    ''' </summary>
    Public m_dtLines As New DataTable
    Public ShipMethodID As Integer
    Public AccountName As String
    Public AccountID As Integer
    ''' <summary>
    ''' Prefixed to every amount shown on screen, on paper and in the PDF.
    ''' </summary>
    Public currencySymbol As String
    Public taxLocCodeID As Integer       'properties passed in

    ''' <summary>
    ''' Multiplies each ship method's standard charge in setShippingCharge; CurrencyID is sent to
    ''' the service on commit.
    ''' </summary>
    Public ConversionRate As Decimal
    Public CurrencyID As Integer
    ''' <summary>
    ''' Output folder for PDFs. It is restored from the registry, falls back to
    ''' filepaths.PurchaseOrders when empty at load or missing at save time, and is written back in
    ''' saveIndexes.
    ''' </summary>
    Private filepath As String = ""
    ''' <summary>
    ''' Path of the PDF that SaveAsPDF wrote last. The open-PDF link and the email attachment both
    ''' use it, so a PDF must be saved before either of them is useful.
    ''' </summary>
    Private fullPath As String = ""
    ''' <summary>
    ''' Holds the tax codes and the tax computed by setOrderTotals; the PDF and printed summaries
    ''' read getTotalTax and taxableCodesAsString from it, so they show the last computed figures.
    ''' </summary>
    Private tfi As New taxForInvoices  'tax object
    Private dtCmpAdr As New DataTable  ' company
    Private dtToAdr As New DataTable  'to supplier
    Private dtShippingAddress As New DataTable  'ship to 
    ''' <summary>
    ''' Account whose addresses fill dtShippingAddress: the own account normally, or the chosen
    ''' customer when drop shipping. It is also sent to the service on commit.
    ''' </summary>
    Private dsCustomerID As Integer
    Private ShippingAccountName As String
    ''' <summary>
    ''' Row indices into dtCmpAdr (invoice, purchasing), dtShippingAddress (ship-to) and dtToAdr
    ''' (supplier). -1 means no row, and validateAddresses refuses to continue while any of them is
    ''' -1.
    ''' </summary>
    Private adrFrInv As Integer = -1
    Private adrFrShipTo As Integer = -1
    Private adrFrPurchasing As Integer = -1
    Private adrTo As Integer = -1
    Dim lf As Integer  'combo load flag
    ''' <summary>
    ''' lp, pc and pt keep their values between PrintPage calls so pagination can resume; BeginPrint
    ''' zeroes them before every print run.
    ''' </summary>
    Dim lp As Integer  'print page- lpth line index
    Dim pc As Integer   ' printpage- page  counter
    Dim pt As Integer   ' print page page total calculation
    ''' <summary>
    ''' Holds the preview status until releasePurchaseOrderLines replaces it with the first line's
    ''' LineNo; it is used in the headers and in the PDF file name.
    ''' </summary>
    Dim PurchaseReference As String = Strings1.StatusPreview
    ''' <summary>
    ''' Replaced by preSaveChecks from the date picker and delivery time, and pushed into every
    ''' line's Required column on commit.
    ''' </summary>
    Dim DateRequired1 As Date = Now
    ''' <summary>
    ''' Required-date text drawn on the PDF; btnPrintAll_Click rewrites it from DateRequired1 before
    ''' any output.
    ''' </summary>
    Dim poRequired As String = "Date Required:   " + "Preview"
    ''' <summary>
    ''' Shipping in the order currency, set by setShippingCharge and added to the total in
    ''' setOrderTotals.
    ''' </summary>
    Dim decShipping As Decimal   'no add taxes at moment
    ''' <summary>
    ''' Sum of UnitPrice × POQuantity over all lines, rebuilt on each setOrderTotals call.
    ''' </summary>
    Dim net As Decimal    ' pre tax net
    ''' <summary>
    ''' One barcode control is reused for every printed line; PrintPage changes its Code for each
    ''' row before drawing.
    ''' </summary>
    Private BarcodeProfessional1 As New Neodynamic.WinControls.BarcodeProfessional.BarcodeProfessional  'barcode
    ''' <summary>
    ''' Specification rows returned by getDocPlus; filled only in specification mode (index 2).
    ''' </summary>
    Dim dtSpec As New DataTable 'specifications

    ''' <summary>
    ''' Order matters here. Tax codes and ship methods must be loaded before setShippingCharge and
    ''' setOrderTotals read the ship-method selection and the tax object. lf is raised to 1 only
    ''' after the first totals, so ship-method changes made during setup don't recompute early. Any
    ''' exception ends the load with a logged message and leaves the remaining steps undone.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ProgressBar1.Visibility = System.Windows.Visibility.Hidden
            lf = 0
            Title = "Purchase Order Confirm" + " - " + AccountName
            ' Default delivery time, overwritten by the registry value when one is present.
            txtDeliveryTime.Text = "1000"
            loadLocationCodes()
            loadoeAttributes()

            ' looks for a filepath for pdf in registry
            Dim regTest = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Name, True)
            ' if email flag found then can set else
            ' assume failure
            If regTest IsNot Nothing Then
                ' Options were saved as strings such as "True" or "2". Convert parses those, and
                ' the integer defaults cover a key that lacks a value.
                chkAlwaysEmail.IsChecked = Convert.ToBoolean(regTest.GetValue("email", 0))
                filepath = regTest.GetValue("filepath", "").ToString
                txtDeliveryTime.Text = regTest.GetValue("DeliveryTime", "1000").ToString
                cmbPrintAcrobat.SelectedIndex = Convert.ToInt32((regTest.GetValue("position", 0)))
                chkDisplayLineNos.IsChecked = Convert.ToBoolean(regTest.GetValue("lineno", 1))
                chkPrintBarCodes.IsChecked = Convert.ToBoolean(regTest.GetValue("barcodes", 0))
                cmbOrderStatusSelect.SelectedIndex = Convert.ToInt32((regTest.GetValue("catalog", 0)))
                regTest.Close()
            End If

            lblShipMethod.Text = CLabels.shipMethod
            lblInvoiceAdr.Text = CLabels.InvoiceToAddress
            lblShippingAdr.Text = CLabels.ShipToAddress


            'resets but if hasn't been set then set it
            'it is not unreasonable to assume the same default as
            'recieving
            If filepath.Length = 0 Then
                filepath = filepaths.PurchaseOrders
            End If
            lblpdfFilepath.Text = filepath

            ' determine order adjustments
            setShippingCharge()
            ' Totals come after the shipping charge because they add decShipping.
            setOrderTotals()
            ' From here on the ship-method and ship-address selection handlers act, so
            ' loadAddresses1 below runs with them active.
            lf = 1
            loadAddresses1()
            ' Shows the preview status until the order is committed.
            setOrderReferenceText(PurchaseReference)
            txtText1.Text = My.Settings.PurchaseOrderText
            txtText2.Text = My.Settings.PurchaseOrderText2

            ' Barcode setup runs even when barcodes are switched off, so ticking the option later
            ' needs no extra step before printing.
            barcodefirsttimeload()
            setInitialBarcodeProperties()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Marking these routed selection events handled stops them bubbling to handlers further up the
    ''' tree; the selections themselves are only read when output is produced or options are saved.
    ''' </summary>
    Private Sub cmbOrderStatusSelect_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    Private Sub IncremenetProgressBarDelegate()
        ProgressBar1.Value += 1
    End Sub

    ''' <summary>
    ''' Invoking at Background priority from the UI thread lets queued higher-priority work such as
    ''' rendering run first, so the bar repaints while emailUsingProgressBar keeps the thread busy
    ''' sleeping or sending.
    ''' </summary>
    Private Sub IncrementProgressBar()
        System.Windows.Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New System.Action(AddressOf IncremenetProgressBarDelegate))
    End Sub

    ''' <summary>
    ''' Replaces whatever the preview text block holds with one styled run, so calling it again
    ''' after commit swaps the preview status for the order number.
    ''' </summary>
    Private Sub setOrderReferenceText(ReferenceNo As String)
        txtPreview.Inlines.Clear()
        Dim refOrderNo As New System.Windows.Documents.Run(ReferenceNo)
        refOrderNo.Foreground = System.Windows.Media.Brushes.DarkBlue
        refOrderNo.FontFamily = New System.Windows.Media.FontFamily("Century Gothic")
        refOrderNo.FontWeight = System.Windows.FontWeights.DemiBold
        txtPreview.Inlines.Add(refOrderNo)
    End Sub

    Private Sub cmbAddTaxes_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Binds the tax-code combo to the tax object's table and initialises that object for
    ''' taxLocCodeID; setOrderTotals later depends on both. A failure is only logged and may leave
    ''' the combo empty, which setOrderTotals then flags.
    ''' </summary>
    Private Sub loadLocationCodes()
        Try
            cmbAddTaxes.ItemsSource = tfi.dtCodesSetUp.DefaultView
            tfi.initialSetup(taxLocCodeID)
            txtTaxLoc1.Text = "Tax: " + tfi.taxLocationCode
            txtTaxLoc1.ToolTip = "Tax Location"
        Catch ex As Exception
            Dim msg1 As String = Title + " , Error  - unable to read tax locations "
            ErrorLog.WriteMsg(msg1, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' SelectedValuePath is set before ItemsSource and SelectedValue so ShipMethodID is matched
    ''' against the ShipMethodID column. The combo lists ShipMethods' default view, so its indices
    ''' follow the table's row order, and setShippingCharge and SaveAsPDF rely on that.
    ''' </summary>
    Private Sub loadoeAttributes()
        Try
            cmbDefaultShipMethod.SelectedValuePath = "ShipMethodID"
            cmbDefaultShipMethod.ItemsSource = Functions1.ShipMethods.DefaultView
            cmbDefaultShipMethod.SelectedValue = ShipMethodID
        Catch ex As Exception
            Dim msg1 As String = Title + " , Error  - unable to read ship methods "
            ErrorLog.WriteMsg(msg1, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' The chosen index (0 print, 1 PDF, 2 both) is read only in btnPrintAll_Click and saveIndexes.
    ''' </summary>
    Private Sub cmbPrintAcrobat_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    Private Sub NumericPrintCopies_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Shared by time text boxes. e.Source is cast to TextBox, so this handler belongs only on
    ''' TextBox controls. While verifyTime rejects the text, the field turns yellow with a hint, and
    ''' it is restored otherwise. Nothing is blocked here; preSaveChecks enforces the format.
    ''' </summary>
    Private Sub Is24Hr_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        Dim txtfield As TextBox = e.Source
        If Not verifyTime.is24HrFormat(txtfield.Text) Then
            txtfield.ToolTip = "Entry must be in 24 hr format"
            txtfield.Background = System.Windows.Media.Brushes.Yellow
        Else
            txtfield.Background = System.Windows.Media.Brushes.White
            txtfield.ToolTip = ""
        End If
    End Sub

    'sets up calculations
    Private Sub setOrderTotals()
        ' Net, tax and grand total are recomputed from scratch each time. Example: lines of 2 ×
        ' 10.00 and 1 × 5.50 give net 25.50; with shipping 7.00 and a tax of 6.50 from
        ' setTaxesInvoiceLines, the total reads 39.00. The tax call receives decShipping, so
        ' setShippingCharge must run first.
        Dim decPostTaxTotal As Decimal
        net = 0
        For i As Integer = 0 To m_dtLines.Rows.Count - 1
            net += Convert.ToDecimal(m_dtLines.Rows(i).Item("UnitPrice")) * Convert.ToDecimal(m_dtLines.Rows(i).Item("POQuantity"))
        Next
        txtSubTotal.Text = currencySymbol + net.ToString("N2")

        ' The returned value is used as the tax amount: it is shown as Total Tax and added once to
        ' net and shipping.
        decPostTaxTotal = tfi.setTaxesInvoiceLines(m_dtLines, decShipping, 0, currencySymbol)
        cmbAddTaxes.ToolTip = "Total Tax: " + currencySymbol + decPostTaxTotal.ToString("N2")

        txtTotalInvoice.Text = currencySymbol + (net + decShipping + decPostTaxTotal).ToString("N2")
        ' With no tax code the commit button is disabled, so an order can't be released without
        ' tax setup; otherwise the first code is selected.
        If cmbAddTaxes.Items.Count > 0 Then
            cmbAddTaxes.SelectedIndex = 0
        Else
            cmbAddTaxes.Background = System.Windows.Media.Brushes.Yellow
            cmbAddTaxes.ToolTip = "no tax codes found"
            btnPrintAll.IsEnabled = False
        End If
        ' Copies whichever tooltip was set last: the tax total or the missing-codes warning.
        txtTaxLoc1.ToolTip = cmbAddTaxes.ToolTip
    End Sub

    ''' <summary>
    ''' Ignored during load (lf = 0). Afterwards a new ship method recomputes shipping and then
    ''' totals, in that order.
    ''' </summary>
    Private Sub cmbDefaultShipMethod_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then
            Return
        End If
        setShippingCharge()
        setOrderTotals()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Converts the selected method's standard charge into the order currency, using the combo
    ''' index directly as a row index into ShipMethods. Example: StdCharge 5.00 with ConversionRate
    ''' 1.20 gives 6.00. With no selection the index is -1 and the row lookup throws.
    ''' </summary>
    Private Sub setShippingCharge()
        decShipping = ConversionRate * Convert.ToDecimal(Functions1.ShipMethods.Rows(cmbDefaultShipMethod.SelectedIndex).Item("StdCharge"))
        lblShipMethod.ToolTip = "Shipping Charge: " + currencySymbol + decShipping.ToString("N2")
    End Sub

    Private Sub barcodefirsttimeload()
    End Sub

    ''' <summary>
    ''' Barcode geometry is fixed here, with zero quiet zone and margins, so each code sits tight at
    ''' the point where PrintPage draws it; the bar width comes from user settings.
    ''' </summary>
    Private Sub setInitialBarcodeProperties()
        Try
            'the "registered" values
            Neodynamic.WinControls.BarcodeProfessional.BarcodeProfessional.LicenseOwner = "LICENSE_OWNER"
            Neodynamic.WinControls.BarcodeProfessional.BarcodeProfessional.LicenseKey = "LICENSE_KEY"

            BarcodeProfessional1.BarHeight = 0.5
            BarcodeProfessional1.BarWidth = My.Settings.defBarWidth
            BarcodeProfessional1.QuietZoneWidth = 0
            BarcodeProfessional1.TopMargin = 0
            BarcodeProfessional1.BottomMargin = 0
            BarcodeTypeSetsymbology()
        Catch ex As Exception
            Dim msg1 As String = Title + " , Error  - unable to set barcode properties"
            ErrorLog.WriteMsg(msg1, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Code 128 with code set B encodes item numbers that contain letters as well as digits.
    ''' </summary>
    Private Sub BarcodeTypeSetsymbology()
        BarcodeProfessional1.Symbology = Neodynamic.WinControls.BarcodeProfessional.Symbology.Code128
        BarcodeProfessional1.Code128CharSet = Neodynamic.WinControls.BarcodeProfessional.Code128.CodeSetB
    End Sub

    ''' <summary>
    ''' The value encoded for row i is its ItemNumber text.
    ''' </summary>
    Private Function barcodeKey(i As Integer) As String
        Return m_dtLines.Rows(i).Item("ItemNumber").ToString
    End Function

#Region "Address Fucntions"
    ''' <summary>
    ''' Opens the address editor on a copy of the company addresses, positioned at the purchasing
    ''' row. The company addresses are reloaded only when the editor reports an update, which
    ''' re-reads the purchasing index and refreshes the invoice text.
    ''' </summary>
    Private Sub runNavigateCompanyPurchasingAddressMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim fex As New AddressEditWindow
        ' Centres the editor on the primary screen using its design-time size.
        fex.Top = (System.Windows.SystemParameters.PrimaryScreenHeight / 2) - (fex.Height / 2)
        fex.Left = (System.Windows.SystemParameters.PrimaryScreenWidth / 2) - (fex.Width / 2)
        fex.AdrIndex = adrFrPurchasing
        fex.m_AccountID = My.Settings.AccountID
        fex.m_AccountName = My.Settings.AccountName
        fex.EntityType = ReportEnums.AddressEntities.Company
        fex.TypeID = ReportEnums.AddressTypes.PurchasingAddress
        fex.dtAddresses = dtCmpAdr.Copy
        If fex.ShowDialog = True Then
            If fex.isUpdated Then
                dtCmpAdr.Clear()
                loadCompanyInvoiceAddress()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the purchasing link, but the editor opens at the invoice row with the invoice
    ''' address type.
    ''' </summary>
    Private Sub btnModifyInvoice_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim fex As New AddressEditWindow
        fex.Top = (System.Windows.SystemParameters.PrimaryScreenHeight / 2) - (fex.Height / 2)
        fex.Left = (System.Windows.SystemParameters.PrimaryScreenWidth / 2) - (fex.Width / 2)
        fex.AdrIndex = adrFrInv
        fex.m_AccountID = My.Settings.AccountID
        fex.m_AccountName = My.Settings.AccountName
        fex.EntityType = ReportEnums.AddressEntities.Company
        fex.TypeID = ReportEnums.AddressTypes.InvoiceAddress
        fex.dtAddresses = dtCmpAdr.Copy
        If fex.ShowDialog = True Then
            If fex.isUpdated Then
                dtCmpAdr.Clear()
                loadCompanyInvoiceAddress()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Edits the ship-to addresses of whichever account feeds dtShippingAddress: the company when
    ''' not drop shipping, otherwise the chosen customer. After an update the table is reloaded and
    ''' the combo is set to the edited AddressID, which fires cmbAddressIndexShip_SelectionChanged
    ''' and moves adrFrShipTo to that row.
    ''' </summary>
    Private Sub btnModifyShipTo_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim fex As New AddressEditWindow
        fex.Top = (System.Windows.SystemParameters.PrimaryScreenHeight / 2) - (fex.Height / 2)
        fex.Left = (System.Windows.SystemParameters.PrimaryScreenWidth / 2) - (fex.Width / 2)
        fex.AdrIndex = adrFrShipTo
        fex.m_AccountID = dsCustomerID
        fex.m_AccountName = ShippingAccountName
        If chkDropShipCustomer.IsChecked = False Then
            fex.EntityType = ReportEnums.AddressEntities.Company
        Else
            fex.EntityType = ReportEnums.AddressEntities.Customer
        End If
        fex.TypeID = ReportEnums.AddressTypes.ShipToAddress
        fex.dtAddresses = dtShippingAddress.Copy
        If fex.ShowDialog = True Then
            If fex.isUpdated Then
                dtShippingAddress.Clear()
                loadShippingAddress(Convert.ToBoolean(chkDropShipCustomer.IsChecked))
                cmbAddressIndexShip.SelectedValue = fex.m_AddressID
            End If
        End If
    End Sub

    ''' <summary>
    ''' Supplier addresses are edited on a copy and re-read from the database after an update, which
    ''' also refreshes the supplier contact fields.
    ''' </summary>
    Private Sub btnModifySupplierAdr_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim fex As New AddressEditWindow
        fex.Top = (System.Windows.SystemParameters.PrimaryScreenHeight / 2) - (fex.Height / 2)
        fex.Left = (System.Windows.SystemParameters.PrimaryScreenWidth / 2) - (fex.Width / 2)
        fex.AdrIndex = adrTo
        fex.m_AccountID = AccountID
        fex.m_AccountName = AccountName
        fex.EntityType = ReportEnums.AddressEntities.Supplier
        fex.TypeID = ReportEnums.AddressTypes.SupplierAddress
        fex.dtAddresses = dtToAdr.Copy
        If fex.ShowDialog = True Then
            If fex.isUpdated Then
                dtToAdr.Clear()
                loadSupplierAddr()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets drop shipping first, so the ship-to list starts from the company's own addresses.
    ''' </summary>
    Private Sub loadAddresses1()
        chkDropShipCustomer.IsChecked = False
        'carry out loading of addresses
        loadSupplierAddr()
        loadCompanyInvoiceAddress()
        'load datatable of shipping addresses - 
        'as it might be modified by drop ship customer
        loadShippingAddress(chkDropShipCustomer.IsChecked)
    End Sub
    'method to return from address if index is -1 if not found
    Private Function getCompanyFromAddressIndex() As Integer
        ' Looks up the purchasing row by type. The message only informs the user; the caller still
        ' receives -1.
        adrFrPurchasing = Addresses.getIndex(dtCmpAdr, ReportEnums.AddressTypes.PurchasingAddress)
        If adrFrPurchasing = -1 Then
            System.Windows.MessageBox.Show(Addresses.FromAddressNoFound(ReportEnums.AddressTypes.PurchasingAddress), Strings1.documentSetup, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
        End If
        Return adrFrPurchasing
    End Function
    'load company addresses is a set.
    Private Function loadCompanyInvoiceAddress() As Boolean
        Try
            ' Company addresses come from the cache. The purchasing index is looked up by type,
            ' and ReadType fills the invoice text box using adrFrInv with the invoice address
            ' type.
            dtCmpAdr = AttributeCache.CompanyAddresses
            adrFrPurchasing = Addresses.getIndex(dtCmpAdr, ReportEnums.AddressTypes.PurchasingAddress)

            Addresses.ReadType(txtAddress1Truncated, dtCmpAdr, My.Settings.AccountName, True, adrFrInv, ReportEnums.AddressTypes.InvoiceAddress)
        Catch ex As Exception
            Dim msg1 As String = Title + " ,  Error - unable to load company address   "
            ErrorLog.WriteMsg(msg1, ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds dtShippingAddress for the current mode. It takes either a copy of the cached
    ''' company addresses with the own account name, or the drop-ship customer's addresses read
    ''' straight from the database using dsCustomerID, which the caller must already have set.
    ''' ShippingSetup then fills the ship-to text and combo and returns the row index kept in
    ''' adrFrShipTo.
    ''' </summary>
    Private Function loadShippingAddress(ByVal dropshipCustomer As Boolean) As Boolean
        Try
            If dropshipCustomer = False Then
                dsCustomerID = My.Settings.AccountID
                ShippingAccountName = My.Settings.AccountName
                ' Copying keeps later clears and edits of dtShippingAddress away from the cached
                ' table.
                dtShippingAddress = AttributeCache.CompanyAddresses.Copy
            Else
                dtShippingAddress = Addresses.loadAddressNoCacheDB(ReportEnums.AddressEntities.Customer, dsCustomerID)
            End If
            'code used by all address types for combos
            adrFrShipTo = Addresses.ShippingSetup(txtAddress2Truncated, cmbAddressIndexShip, dtShippingAddress, ShippingAccountName, True)
        Catch ex As Exception
            Dim msg1 As String = Title + " ,  Error - unable to load address   "
            ErrorLog.WriteMsg(msg1, ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Maps the chosen combo item back to a row of dtShippingAddress by AddressID, because the
    ''' preview, print and commit code use the row index, not the ID. If no row matches, adrFrShipTo
    ''' keeps its old value. Selections made during load and cleared selections (index -1) are
    ''' ignored.
    ''' </summary>
    Private Sub cmbAddressIndexShip_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim dataRowV As DataRowView
        If lf = 0 Then
            e.Handled = True
            Return
        End If
        If cmbAddressIndexShip.SelectedIndex < 0 Then
            e.Handled = True
            Return
        End If
        ' AddedItems(0) is the newly selected row view; with SelectedIndex at 0 or above there is
        ' at least one.
        dataRowV = e.AddedItems(0)
        For i As Integer = 0 To dtShippingAddress.Rows.Count - 1
            If Convert.ToInt32(dtShippingAddress.Rows(i).Item("AddressID")) = Convert.ToInt32(dataRowV.Item("AddressID")) Then
                adrFrShipTo = i
                Addresses.ReadIndex(txtAddress2Truncated, dtShippingAddress, ShippingAccountName, True, adrFrShipTo)
                Exit For
            End If
        Next
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Supplier addresses are always read from the database, not the cache. ReadType fills the
    ''' top-line text, and readContact fills the email, phone and contact boxes from the row at
    ''' adrTo.
    ''' </summary>
    Private Function loadSupplierAddr() As Boolean
        Try
            dtToAdr = Addresses.loadAddressNoCacheDB(ReportEnums.AddressEntities.Supplier, AccountID)
            Addresses.ReadType(txtSupplierAddressTopLine, dtToAdr, AccountName, True, adrTo, ReportEnums.AddressTypes.SupplierAddress)
            Addresses.readContact(txtToeMail, txtToTelNo, txtToContact, dtToAdr, adrTo)
        Catch ex As Exception
            Dim msg1 As String = Title + " , Error  - unable to load supplier address "
            ErrorLog.WriteMsg(msg1, ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Checking the box opens the customer picker and loads that customer's addresses on OK;
    ''' Cancel unchecks it again. Unchecking it reloads the company addresses.
    ''' </summary>
    Private Sub chkDropShipCustomer_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim dialogue As AccountIndexDialog
        If chkDropShipCustomer.IsChecked Then
            dialogue = New AccountIndexDialog(0, -1)
            dialogue.isCustomer = True
            dialogue.Top = (System.Windows.SystemParameters.PrimaryScreenHeight / 2) - (dialogue.Height / 2)
            dialogue.Left = (System.Windows.SystemParameters.PrimaryScreenWidth / 2) - (dialogue.Width / 2)
            If dialogue.ShowDialog = True Then
                dsCustomerID = dialogue.retnAccountID
                ShippingAccountName = dialogue.retnAccountName
                ' IsChecked is True here, so this loads the addresses of the customer just chosen.
                loadShippingAddress(chkDropShipCustomer.IsChecked)
            Else
                chkDropShipCustomer.IsChecked = False
            End If
        Else
            loadShippingAddress(False)
        End If
    End Sub
#End Region

#Region "Underline functionality"
    ''' <summary>
    ''' These hover handlers cast e.Source to TextBlock, so they belong only on TextBlock links.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim textb As TextBlock = e.Source
        textb.TextDecorations = System.Windows.TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim textb As TextBlock = e.Source
        textb.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Starts the folder browser at the current folder when that folder exists. A chosen folder
    ''' applies to the next PDF and is saved with the other options on unload.
    ''' </summary>
    Private Sub MouseUp_DocumentFilePath(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim Fb As New System.Windows.Forms.FolderBrowserDialog
        If My.Computer.FileSystem.DirectoryExists(filepath) Then
            Fb.SelectedPath = filepath
        End If
        If Fb.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            filepath = Fb.SelectedPath
            lblpdfFilepath.Text = filepath
        End If
    End Sub
#End Region

#Region "Print Routine"

    ''' <summary>
    ''' Mode 0 (text) returns at once without contacting the service, leaving the lines and dtSpec
    ''' as they are. Modes 1 and 2 send the lines to the service and replace m_dtLines with the
    ''' first returned table, which supplies the Catalog column the PDF reads in those modes. Mode 2
    ''' keeps the second table as specification rows, and mode 1 empties dtSpec. A failure is logged
    ''' and returns False.
    ''' </summary>
    Private Function getDocPlus() As Boolean
        Dim status As ISales
        Try
            Dim documentFlag As DocumentEnums.CatalogDisplay
            If cmbOrderStatusSelect.SelectedIndex = 0 Then
                documentFlag = DocumentEnums.CatalogDisplay.AsText
                Return True
            ElseIf cmbOrderStatusSelect.SelectedIndex = 1 Then
                documentFlag = DocumentEnums.CatalogDisplay.AsIs
            Else
                documentFlag = DocumentEnums.CatalogDisplay.AsItemSpecification
            End If
            Me.Cursor = System.Windows.Input.Cursors.Wait

            status = ChannelFactoryS.CreateChannel()
            Dim ds As DataSet
            ds = status.QuotationAddToDoc(m_dtLines, documentFlag, My.Settings.UserID, m_UserS).Copy 'now as spec
            ' The channel is closed as soon as the call returns; a call that throws skips the
            ' close and goes to the catch.
            CType(status, ICommunicationObject).Close()
            m_dtLines = ds.Tables(0).Copy
            If cmbOrderStatusSelect.SelectedIndex = 2 Then
                dtSpec = ds.Tables(1).Copy
            Else
                dtSpec.Clear()
            End If
            Me.Cursor = System.Windows.Input.Cursors.Arrow
        Catch ex As Exception
            Dim msg1 As String = Title + " , Error  - unable to get DocPlus   "
            ErrorLog.WriteMsg(msg1, ex, False)
            Return False
        End Try
        Return True
    End Function

    'outpus pdf. 2 options , either file save to folder.filepath.pdf
    'or preview using acrobat 
    Private Function SaveAsPDF(ByVal isPreview As Boolean) As Boolean
        ' Builds the whole document in memory before writing it: the header and three address
        ' boxes on page one, the line table page by page, the totals block, a footer on every page
        ' and finally the file. getDocPlus runs first so catalog and specification modes have
        ' their extra data.
        Try
            getDocPlus()
            ' The file name is the supplier account's standard name with spaces stripped, an
            ' underscore and the order reference. In preview mode it is replaced by "preview", so
            ' every preview overwrites the same file.
            Dim FileNameRoot As String = StripWhiteSpace(StandardFileName(AccountName)) + "_" + PurchaseReference
            Dim doc As New Obmevel.PDF.Document
            doc.Options.Compress = True
            doc.Options.Encode = True
            doc.Info.Title = "Purchase Order"
            doc.Info.Author = My.Settings.AccountName
            doc.Info.Creator = My.Settings.AccountName
            Dim styleHead As New Style
            styleHead.Font = New Font("Arial", 16, System.Drawing.FontStyle.Bold)
            styleHead.Brush = New SolidBrush(Color.Black)

            Dim styleAddress0 As New Style  'for supplier address 
            styleAddress0.Font = New Font("Arial", 9, System.Drawing.FontStyle.Regular)
            styleAddress0.Brush = New SolidBrush(Color.Black)

            Dim styleAddress As New Style   'cells
            styleAddress.Font = New Font("Arial", 7)
            styleAddress.Brush = New SolidBrush(Color.Black)

            Dim styleStandard As New Style   'standard header for column
            styleStandard.Font = New Font("Arial", 7, System.Drawing.FontStyle.Bold)
            styleStandard.Brush = New SolidBrush(Color.Black)
            Dim styleConfirm As New Style
            'for catalog label when catalog selected
            styleConfirm.Font = New Font("Arial", 7, System.Drawing.FontStyle.Italic)
            styleConfirm.Brush = New SolidBrush(Color.Gray)

            Dim styleItalic As New Style
            styleItalic.Font = New Font("Arial", 7, System.Drawing.FontStyle.Italic)
            styleItalic.Brush = New SolidBrush(Color.Black)
            Dim styleItalicall As New Style
            styleItalicall.Font = New Font("Arial", 7, System.Drawing.FontStyle.Regular)
            styleItalicall.Brush = New SolidBrush(Color.Black)
            Dim eT As Obmevel.Drawing.Layout.Table.Table = Nothing
            Dim eR As Obmevel.Drawing.Layout.Table.Row = Nothing
            Dim eC As Obmevel.Drawing.Layout.Table.Cell = Nothing
            Dim eP As Obmevel.Drawing.Layout.Text.Text = Nothing

            ' Page-one layout: title at y 50, account name at 95, date and order line at 120,
            ' invoice and ship-to boxes from 135 to 250, and the supplier box from 250 to 365,
            ' just above where the line table starts at 367.5.
            Dim p2 As Obmevel.PDF.Page = doc.Pages.AddPage

            p2.Graphics.Brush = New SolidBrush(Color.FromArgb(250, 250, 250))
            p2.Graphics.Pen = New Pen(Color.Black)
            p2.Graphics.Font = New Font("Arial", 16, System.Drawing.FontStyle.Regular)
            p2.Graphics.Brush = New SolidBrush(Color.Black)
            p2.Graphics.DrawString(30, 50, CLabels.PurchaseOrder)
            'summary
            p2.Graphics.Font = New Font("Arial", 10, System.Drawing.FontStyle.Regular)
            p2.Graphics.DrawString(30, 95, My.Settings.AccountName)
            p2.Graphics.Font = New Font("Arial", 7, System.Drawing.FontStyle.Regular)
            p2.Graphics.DrawString(30, 120, "Order Date: " + Now.ToString(getDisplayDateformat) + "    Order No: " + PurchaseReference)
            p2.Graphics.Font = New Font("Arial", 7, System.Drawing.FontStyle.Regular)
            ' The ship method name is looked up by combo index in ShipMethods, which relies on the
            ' combo listing that table in row order.
            p2.Graphics.DrawString(313, 120, lblShipMethod.Text + ": " + Functions1.ShipMethods.Rows(cmbDefaultShipMethod.SelectedIndex).Item("ShipMethod").ToString)
            'draws logo
            Dim imgStream As System.IO.MemoryStream
            Dim image As System.Drawing.Image
            Dim byLogo As Byte() = AttributeCache.CompanyLogo
            ' The logo is drawn only when the cache holds one.
            If byLogo IsNot Nothing Then
                imgStream = New System.IO.MemoryStream(byLogo)
                imgStream.Position = 0
                image = System.Drawing.Image.FromStream(imgStream)
                p2.Graphics.DrawImage(image, 75, 410, 20, image.Width, image.Height)
            End If

            ' rectangle box
            p2.Graphics.Brush = New SolidBrush(Color.FromArgb(250, 250, 250))
            p2.Graphics.Pen = New Pen(Color.Gray)
            p2.Graphics.DrawRoundRect(20, 135, 285, 115, 5, 5)
            ' addresses
            eP = New Obmevel.Drawing.Layout.Text.Text                            ' CREATE PARAGRAPH
            eP.Interval = 2
            eP.Style = styleItalic
            eP.AddContent(lblInvoiceAdr.Text)      ' ADD TEXT WITH STANDARD STYLE
            eP.Style = styleAddress
            eP.AddContent(vbCr)
            ' Invoice address comes from the company table at adrFrInv; PrintPage makes the same
            ' call with True as the last argument.
            eP.AddContent(Addresses.AddressString(dtCmpAdr, My.Settings.AccountName, adrFrInv, False))
            eP.AddContent(vbCr)
            eP.Width = 570                                          ' SET WIDTH
            eP.Spacings.Bottom = 10                                              ' SET SPACING
            eP.Measure(p2.Graphics)                                            '  MEASURE AND DRAW

            eP.Left = 30
            eP.Top = 145
            eP.Draw(p2.Graphics)

            p2.Graphics.DrawRoundRect(305, 135, 285, 115, 5, 5)
            eP = New Obmevel.Drawing.Layout.Text.Text                            ' CREATE PARAGRAPH
            eP.Interval = 2
            eP.Style = styleItalic
            eP.AddContent(lblShippingAdr.Text)      ' ADD TEXT WITH STANDARD STYLE
            eP.Style = styleAddress
            eP.AddContent(vbCr)
            ' Ship-to uses dtShippingAddress and ShippingAccountName, so a drop-ship customer's
            ' name and address appear in this box.
            eP.AddContent(Addresses.AddressString(dtShippingAddress, ShippingAccountName, adrFrShipTo, False))
            eP.AddContent(vbCr)
            eP.Spacings.Bottom = 10                                              ' SET SPACING
            eP.Alignment = TextAlignment.Left                                    ' SET ALIGNMENT

            eP.Width = 260
            eP.Measure(p2.Graphics)                                            '  MEASURE AND DRAW

            eP.Left = 312.5
            eP.Top = 145
            eP.Draw(p2.Graphics)
            '===supplier 
            p2.Graphics.DrawRoundRect(20, 250, 570, 115, 5, 5)

            eP = New Obmevel.Drawing.Layout.Text.Text                            ' CREATE PARAGRAPH
            eP.Interval = 2
            eP.Style = styleItalic
            eP.AddContent("Supplier " + "(" + AccountID.ToString + ")")      ' ADD TEXT WITH STANDARD STYLE
            eP.AddContent(vbCr)
            eP.Style = styleAddress
            eP.AddContent(Addresses.AddressString(dtToAdr, AccountName, adrTo, False))
            eP.AddContent(vbCr)
            eP.Spacings.Bottom = 10                                              ' SET SPACING
            eP.Alignment = TextAlignment.Left                                    ' SET ALIGNMENT

            eP.Width = 570
            eP.Left = 30
            eP.Top = 260
            eP.Measure(p2.Graphics)                                           '  MEASURE AND DRAW
            eP.Draw(p2.Graphics)
            ' The Contract No column is added to every table only when at least one line has a
            ' non-empty ContractNo.
            Dim extra As Boolean = False
            For i As Integer = 0 To m_dtLines.Rows.Count - 1
                If Not m_dtLines.Rows(i).Item("ContractNo").ToString = "" Then
                    extra = True
                    Exit For
                End If
            Next
            ' first places the first table below the supplier box at 367.5 and any later table at
            ' 50, under the continuation header. Newpage makes a fresh table with a header row at
            ' the start of each page.
            Dim first As Boolean = True
            Dim pageHeight As Single = p2.Height
            Dim Newpage As Boolean = True
            Dim l As Integer = 0
            Dim pagetot As Integer = doc.Pages.Content.Size
            ' Rows are added one at a time and the table is re-measured after each one. On
            ' overflow the loop variable is stepped back, so the same line is retried on the new
            ' page.
            For l = 0 To m_dtLines.Rows.Count - 1
                If Newpage Then     ' newpage
                    eT = New Obmevel.Drawing.Layout.Table.Table

                    eT.Borders = New Borders(0.5, Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    eT.CellPaddings = New Paddings(5)
                    eT.CellBorders = New Borders(0.5, Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    eT.Left = 20
                    If first Then
                        eT.Top = 367.5
                        first = False
                    Else
                        eT.Top = 50
                    End If

                    eR = eT.AddRow
                    ' Header cells mirror the data cells below, including the optional Line No and
                    ' Contract No columns, so both rows have the same number of cells.
                    If chkDisplayLineNos.IsChecked Then
                        eC = eR.AddCell                                              ' ADD CELL
                        eC.WidthPercentage = 7                               ' SET WIDTH
                        eC.BackColor = Color.FromArgb(250, 250, 250)                          ' SET BACKGROUND COLOR
                        eP = eC.AddText                                              ' ADD PARAGRAPH TO CELL
                        eP.Style = styleAddress
                        eP.AddContent("Line No")                                 ' ADD CONTENT
                        eC.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    End If

                    eC = eR.AddCell                                              ' ADD CELL
                    eC.WidthPercentage = 10                               ' SET WIDTH
                    eC.BackColor = Color.FromArgb(250, 250, 250)                          ' SET BACKGROUND COLOR
                    eP = eC.AddText                                              ' ADD PARAGRAPH TO CELL
                    eP.Style = styleAddress
                    eP.AddContent("ItemNumber")                                 ' ADD CONTENT
                    eC.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    eC = eR.AddCell                                              ' ADD CELL
                    eC.WidthPercentage = 20                              ' SET WIDTH
                    eC.BackColor = Color.FromArgb(250, 250, 250)                          ' SET BACKGROUND COLOR
                    eP = eC.AddText                                              ' ADD PARAGRAPH TO CELL
                    eP.Style = styleAddress
                    eP.AddContent("Description")                                 ' ADD CONTENT
                    eC.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    If extra Then 'If extra then add a column 
                        eC = eR.AddCell                                              ' ADD CELL
                        eC.WidthPercentage = 8                              ' SET WIDTH
                        eC.BackColor = Color.FromArgb(250, 250, 250)                          ' SET BACKGROUND COLOR
                        eP = eC.AddText                                              ' ADD PARAGRAPH TO CELL
                        eP.Style = styleAddress
                        eP.AddContent("Contract No")                                 ' ADD CONTENT
                        eC.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    End If

                    eC = eR.AddCell                                              ' ADD CELL
                    eC.WidthPercentage = 7
                    eC.BackColor = Color.FromArgb(250, 250, 250)                          ' SET BACKGROUND COLOR
                    eP = eC.AddText                                              ' ADD PARAGRAPH TO CELL
                    eP.Style = styleAddress
                    eP.AddContent("Quantity")                               ' ADD CONTENT
                    eC.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    eC = eR.AddCell                                              ' ADD CELL
                    eC.WidthPercentage = 8                                 ' SET WIDTH
                    eC.BackColor = Color.FromArgb(250, 250, 250)                          ' SET BACKGROUND COLOR
                    eP = eC.AddText                                              ' ADD PARAGRAPH TO CELL
                    eP.Style = styleAddress
                    eP.AddContent("Unit Price")                                 ' ADD CONTENT
                    eC.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    eC = eR.AddCell                                     ' ADD CELL
                    eC.WidthPercentage = 8                                   ' SET WIDTH
                    eC.BackColor = Color.FromArgb(250, 250, 250)                          ' SET BACKGROUND COLOR
                    eP = eC.AddText                                              ' ADD PARAGRAPH TO CELL
                    eP.Style = styleAddress
                    eP.AddContent("Unit")                                 ' ADD CONTENT
                    eC.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    eC = eR.AddCell                                              ' ADD CELL
                    eC.WidthPercentage = 9                                  ' SET WIDTH
                    eC.BackColor = Color.FromArgb(250, 250, 250)                          ' SET BACKGROUND COLOR
                    eP = eC.AddText                                              ' ADD PARAGRAPH TO CELL
                    eP.Style = styleAddress
                    eP.AddContent("Line Total")                                 ' ADD CONTENT
                    eC.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    Newpage = False
                End If

                'beginof row 
                eR = eT.AddRow
                If chkDisplayLineNos.IsChecked Then
                    eC = eR.AddCell                                              ' ADD CELL
                    eC.WidthPercentage = 7                               ' SET WIDTH
                    eC.BackColor = Color.White                          ' SET BACKGROUND COLOR
                    eP = eC.AddText
                    eP.Style = styleAddress
                    eP.Alignment = TextAlignment.Left
                    eP.AddContent(m_dtLines.Rows(l).Item("LineNo").ToString)
                End If

                eC = eR.AddCell                                              ' ADD CELL
                eC.WidthPercentage = 10                              ' SET WIDTH
                eC.BackColor = Color.White                          ' SET BACKGROUND COLOR
                eP = eC.AddText                                              ' ADD PARAGRAPH TO CELL
                ' In catalog and specification modes the item number is bold, which sets each line
                ' apart from its extra row.
                If cmbOrderStatusSelect.SelectedIndex = 0 Then
                    eP.Style = styleAddress
                Else
                    eP.Style = styleStandard
                End If
                eP.Alignment = TextAlignment.Left                                    ' SET ALIGNMENT
                eP.AddContent(m_dtLines.Rows(l).Item("ItemNumber").ToString)

                eC = eR.AddCell                                              ' ADD CELL
                eC.WidthPercentage = 20                              ' SET WIDTH
                eC.BackColor = Color.White                          ' SET BACKGROUND COLOR
                eP = eC.AddText                                              ' ADD PARAGRAPH TO CELL
                eP.Style = styleAddress
                eP.Alignment = TextAlignment.Left                                    ' SET ALIGNMENT
                eP.AddContent(m_dtLines.Rows(l).Item("Description").ToString)

                If extra Then 'If extra then add a column 
                    eC = eR.AddCell                                              ' ADD CELL
                    eC.WidthPercentage = 8
                    eC.BackColor = Color.White                          ' SET BACKGROUND COLOR
                    eP = eC.AddText                                              ' ADD PARAGRAPH TO CELL
                    eP.Style = styleAddress
                    eP.Alignment = TextAlignment.Left                                    ' SET ALIGNMENT
                    eP.AddContent(m_dtLines.Rows(l).Item("ContractNo").ToString)
                End If

                eC = eR.AddCell                                              ' ADD CELL
                eC.WidthPercentage = 7
                eC.BackColor = Color.White                          ' SET BACKGROUND COLOR
                eP = eC.AddText                                              ' ADD PARAGRAPH TO CELL
                eP.Style = styleAddress
                eP.AddContent(Convert.ToDecimal(m_dtLines.Rows(l).Item("POQuantity")).ToString("N2"))
                eP.Alignment = TextAlignment.Center                                    ' SET ALIGNMENT

                eC = eR.AddCell                                              ' ADD CELL
                eC.WidthPercentage = 8                              ' SET WIDTH
                eC.BackColor = Color.White                          ' SET BACKGROUND COLOR
                eP = eC.AddText                                              ' ADD PARAGRAPH TO CELL
                eP.Style = styleAddress
                eP.AddContent(Convert.ToDecimal(m_dtLines.Rows(l).Item("UnitPrice")).ToString("N2"))
                eP.Alignment = TextAlignment.Right                                    ' SET ALIGNMENT

                eC = eR.AddCell                                              ' ADD CELL
                eC.WidthPercentage = 8
                eC.BackColor = Color.White                          ' SET BACKGROUND COLOR
                eP = eC.AddText                                              ' ADD PARAGRAPH TO CELL
                eP.Style = styleAddress
                eP.AddContent(m_dtLines.Rows(l).Item("Unit").ToString)
                eP.Alignment = TextAlignment.Center

                eC = eR.AddCell                                              ' ADD CELL
                eC.WidthPercentage = 9                               ' SET WIDTH
                eC.BackColor = Color.White                          ' SET BACKGROUND COLOR
                eP = eC.AddText                                              ' ADD PARAGRAPH TO CELL
                eP.Style = styleAddress
                ' The line total is recalculated from the row's UnitPrice × POQuantity, the same
                ' way setOrderTotals builds net.
                eP.AddContent(Convert.ToDecimal(m_dtLines.Rows(l).Item("UnitPrice") * m_dtLines.Rows(l).Item("POQuantity")).ToString("N2"))
                eP.Alignment = TextAlignment.Right                                    ' SET ALIGNMENT
                ' In modes 1 and 2 each line gets a second, full-width row headed "catalog:" with
                ' the Catalog column. Mode 1 pads that row with four breaks; mode 2 adds two
                ' breaks before the spec entries and two more after them.
                If cmbOrderStatusSelect.SelectedIndex > 0 Then
                    'add rows for confirm display and spec
                    eR = eT.AddRow
                    eC = eR.AddCell                                              ' ADD CELL
                    eC.WidthPercentage = 100
                    eC.BackColor = Color.White                        ' SET BACKGROUND COLOR
                    eP = eC.AddText                                              ' ADD PARAGRAPH TO CELL
                    eP.Style = styleConfirm
                    eP.AddContent("catalog: ")
                    eP.Style = styleAddress
                    eP.AddContent(m_dtLines.Rows(l).Item("Catalog").ToString)
                    eP.Alignment = TextAlignment.Left
                    If cmbOrderStatusSelect.SelectedIndex = 1 Then
                        eP.AddContent(vbCr)
                        eP.AddContent(vbCr)
                        eP.AddContent(vbCr)
                        eP.AddContent(vbCr)
                    Else
                        eP.AddContent(vbCr)
                        eP.AddContent(vbCr)
                    End If
                End If
                ' Specification rows whose ItemNumber text equals this line's are copied into a
                ' clone of dtSpec. Each one is appended, ending with a line break, to the same
                ' paragraph as the catalog row, so they share that row.
                If cmbOrderStatusSelect.SelectedIndex = 2 Then
                    Dim dtSpecCopy As DataTable = dtSpec.Clone
                    For Each line As Object In dtSpec.Rows
                        If line.item("ItemNumber").ToString = m_dtLines.Rows(l).Item("ItemNumber").ToString Then
                            dtSpecCopy.ImportRow(line)
                        End If
                    Next
                    For i As Integer = 0 To dtSpecCopy.Rows.Count - 1
                        eP.AddContent("  " + Chr(149) + "  " + dtSpecCopy.Rows(i).Item("LineDescription").ToString + vbCr)
                        eP.Alignment = TextAlignment.Left
                    Next
                    eP.AddContent(vbCr)
                    eP.AddContent(vbCr)
                End If

                eT.DropLayout()
                eT.Width = 570
                eT.Measure(p2.Graphics)
                ' If enough space OK to continue, BUT not enough space, then 
                ' move back a page
                If eT.Top + eT.Height + 50 > pageHeight Then
                    l -= 1
                    eT.Rows.Remove(eT.Rows.Size - 1)
                    If cmbOrderStatusSelect.SelectedIndex > 0 Then
                        eT.Rows.Remove(eT.Rows.Size - 1)
                    End If
                    eT.DropLayout()
                    eT.Width = 570
                    eT.Measure(p2.Graphics)
                    eT.Draw(p2.Graphics)
                    p2 = doc.Pages.AddPage
                    Newpage = True
                    StandardHeaderContinuation(eP, CLabels.PurchaseOrder, PurchaseReference, p2)
                End If
            Next

            ' Draws the last table, which the loop leaves undrawn because only overflowing tables
            ' are drawn inside it.
            eT.Draw(p2.Graphics)

            'if not enough space left on last page then add a page for the summary
            Dim spaceleft As Integer = eT.Top + eT.Height + 5
            If spaceleft + 120 > pageHeight Then
                p2 = doc.Pages.AddPage
                spaceleft = 50
                StandardHeaderContinuation(eP, CLabels.PurchaseOrder, PurchaseReference, p2)

            End If
            'drop visibility summary
            eP = New Obmevel.Drawing.Layout.Text.Text                            ' CREATE PARAGRAPH
            eP.Interval = 2
            eP.Style = styleAddress
            eP.AddContent("SubTotal:")      ' ADD TEXT WITH STANDARD STYLE
            eP.AddContent(vbCr)
            eP.AddContent(CLabels.shipcharge + ":")
            eP.AddContent(vbCr)
            eP.AddContent("Tax:")
            eP.AddContent(vbCr)
            eP.AddContent("Total:", styleStandard)
            eP.AddContent(vbCr)

            eP.Spacings.Bottom = 10                                              ' SET SPACING
            eP.Alignment = TextAlignment.Left                                    ' SET ALIGNMENT

            eP.Width = 70                                         ' SET WIDTH
            eP.Measure(p2.Graphics)
            ' Labels form a 70-wide column starting 170 from the right edge, and amounts form a
            ' right-aligned 70-wide column starting 100 from it, so the two sit side by side.
            eP.Left = p2.Width - 170
            eP.Top = spaceleft
            eP.Draw(p2.Graphics)

            eP = New Obmevel.Drawing.Layout.Text.Text
            eP.Interval = 2
            eP.Style = styleAddress
            eP.AddContent(txtSubTotal.Text)
            eP.AddContent(vbCr)
            eP.AddContent(currencySymbol + decShipping.ToString("N2"))
            eP.AddContent(vbCr)

            ' Tax is taken from the tax object rather than recomputed, so it matches the last
            ' setOrderTotals.
            eP.AddContent(currencySymbol + tfi.getTotalTax.ToString("N2"))
            eP.AddContent(vbCr)
            eP.AddContent(txtTotalInvoice.Text, styleStandard)
            eP.AddContent(vbCr)
            eP.Spacings.Bottom = 10                               ' SET SPACING
            eP.Alignment = TextAlignment.Right                                    ' SET ALIGNMENT

            eP.Width = 70
            eP.Measure(p2.Graphics)
            eP.Left = p2.Width - 100
            eP.Top = spaceleft
            eP.Draw(p2.Graphics)

            p2.Graphics.Font = New Font("Arial", 7, System.Drawing.FontStyle.Regular)
            p2.Graphics.Brush = New SolidBrush(Color.Black)

            ' The required-date text, the drop-ship note and the taxable codes are stacked 10
            ' points apart at the left of the totals.
            p2.Graphics.DrawString(25, spaceleft, poRequired)
            If chkDropShipCustomer.IsChecked Then
                p2.Graphics.DrawString(25, spaceleft + 10, "Drop Shipped")
            End If
            'taxable codes as string
            p2.Graphics.DrawString(25, spaceleft + 20, tfi.taxableCodesAsString.ToString)

            eP = New Obmevel.Drawing.Layout.Text.Text
            eP.Style = styleItalicall
            eP.Left = 25
            eP.Top = spaceleft + 45
            eP.AddContent(txtText1.Text)
            eP.AddContent(vbCr)
            eP.AddContent(vbCr)
            eP.AddContent(txtText2.Text)
            eP.Width = 570
            eP.Measure(p2.Graphics)
            eP.Draw(p2.Graphics)

            eP.Width = 570
            eP.Measure(p2.Graphics)
            eP.Draw(p2.Graphics)
            ' Footers are stamped only after all pages exist, so each one can show page n of the
            ' final count; Flush commits every page's graphics before Generate.
            Dim counter As Integer = 0
            Dim FlowPageCount As Integer = doc.Pages.Content.Size
            While counter < FlowPageCount
                p2 = doc.Pages.Content.Item(counter)
                pdfFunctions.StandFooter(eP, counter + 1, FlowPageCount, p2, m_dtLines.Rows.Count)
                p2.Graphics.Flush()
                counter += 1
            End While
            If isPreview Then
                FileNameRoot = "preview"   ' only ever print to preview
            End If

            ' A saved folder that no longer exists falls back to the default purchase-order
            ' folder. fullPath and the displayed name are updated before writing, so the open link
            ' and the email use this file.
            If Not My.Computer.FileSystem.DirectoryExists(filepath) Then
                filepath = filepaths.PurchaseOrders
            End If
            fullPath = filepath + "\" + FileNameRoot + ".pdf"
            lblPDFfilename.Text = FileNameRoot + ".pdf"

            ' FileMode.Create overwrites an existing file of the same name, such as an earlier
            ' preview.
            Dim stream As New System.IO.FileStream(fullPath, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            doc.Generate(stream)
            stream.Close()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToGenerateDocument(Title), ex, False)
            Return False
        End Try
        Return True
    End Function
    'for preview
    Private Sub MouseUp_HyperLinkPDF(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Opening a document path as a process lets the shell launch the associated viewer; any
        ' failure to start it is ignored.
        If Not My.Computer.FileSystem.FileExists(fullPath) Then
            System.Windows.MessageBox.Show("File not found", Title, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
            Return
        End If
        Try
            Dim myprocess As New System.Diagnostics.Process
            Dim myprocessstartinfo As New System.Diagnostics.ProcessStartInfo(fullPath)
            myprocess.StartInfo = myprocessstartinfo
            myprocess.Start()
        Catch ex As Exception
        End Try
    End Sub

#Region "send email attempt"
    ''' <summary>
    ''' Addresses and email addresses are checked before anything is sent; the file attached is the
    ''' last PDF saved, at fullPath.
    ''' </summary>
    Private Sub btneMail_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Not validateAddresses() Then
            Return
        End If
        'pdf option is only available for email
        emailUsingProgressBar()
    End Sub

    ''' <summary>
    ''' The progress is simulated: three steps 200 ms apart, then the send, then the last step,
    ''' which reaches the maximum of 4. The send runs on the UI thread, so the window waits for it.
    ''' </summary>
    Private Sub emailUsingProgressBar()
        ProgressBar1.Visibility = System.Windows.Visibility.Visible
        ProgressBar1.IsIndeterminate = False
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = 4
        ProgressBar1.Value = 0
        For i As Integer = 0 To 2
            IncrementProgressBar()
            System.Threading.Thread.Sleep(200)
        Next
        eMailSend(True)
        IncrementProgressBar()
        ProgressBar1.Visibility = System.Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Uses the purchasing row of the company table as sender and the supplier row at adrTo as
    ''' recipient, so both indices must be valid, which validateAddresses checks first. With
    ''' sendDocument False it only validates the two email addresses; with True it also sends
    ''' fullPath and shows the returned status text.
    ''' </summary>
    Private Function eMailSend(ByVal sendDocument As Boolean) As Boolean
        Dim adrFrom As Integer = adrFrPurchasing
        If Not emailer.ValidateEmail(dtCmpAdr.Rows(adrFrom).Item("eMail").ToString, ReportEnums.AddressTypes.PurchasingAddress, dtToAdr.Rows(adrTo).Item("eMail").ToString, AccountName, ReportEnums.AddressTypes.SupplierAddress) Then
            Return False
        End If
        If sendDocument Then
            lblemailStatus.Text = emailer.SetUpMessageAndSend(fullPath, AccountName, dtToAdr.Rows(adrTo).Item("Contact").ToString, dtToAdr.Rows(adrTo).Item("eMail").ToString, CLabels.PurchaseOrder, dtCmpAdr.Rows(adrFrom).Item("Contact").ToString, dtCmpAdr.Rows(adrFrom).Item("eMail").ToString, dtCmpAdr.Rows(adrFrom).Item("TelNo").ToString)
            Me.Cursor = System.Windows.Input.Cursors.Arrow
        End If
        Return True
    End Function
#End Region

    'shared print Routine
    Private Function printPO() As Boolean
        ' The preview dialog renders the document once and Print renders it again, and each run
        ' starts with BeginPrint, which is why the pagination counters are reset there. Printing
        ' happens only when the preview returns OK.
        Try
            If PrinterSettings.InstalledPrinters.Count <= 0 Then
                MsgBox("No installed printers found", MsgBoxStyle.OkOnly, Me.Title)
                Return False
            End If
            Dim myPrintDocument As New System.Drawing.Printing.PrintDocument
            AddHandler myPrintDocument.PrintPage, AddressOf PrintPage
            AddHandler myPrintDocument.BeginPrint, AddressOf BeginPrint

            Dim printPreview As New VR.PrintPreview.EnhancedPrintPreviewDialog

            ' The preview window is 65 % of the primary screen's width and height.
            printPreview.Width = CInt((System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width) * 0.65)
            printPreview.Height = CInt((System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height) * 0.65)

            printPreview.PrintPreviewControl.Zoom = 1.0
            myPrintDocument.DocumentName = Title
            myPrintDocument.DefaultPageSettings.Landscape = False
            printPreview.Document = myPrintDocument
            Dim result As System.Windows.Forms.DialogResult = printPreview.ShowDialog()
            If result = System.Windows.Forms.DialogResult.OK Then
                myPrintDocument.Print()
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Title), ex, False)
            Return False
        End Try
        Return True
    End Function

    '=====================================
    Private Sub BeginPrint(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
        ' Resets the row index, page counter and page total at the start of each render, preview
        ' or print. Without this the second run would start past the last row and print no lines.
        lp = 0
        pc = 0           '' printpage- page  counter
        pt = 0
    End Sub

#Region "Print Functions"

    ''' <summary>
    ''' Called once per page, with lp carrying the next row to draw across calls. Page one draws the
    ''' full header and later pages a continuation line. Then come the column headings and as many
    ''' rows as fit, and on the last page the totals and free texts. Every page ends with a footer
    ''' showing page pc of pt.
    ''' </summary>
    Private Sub PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        Dim fontBodytitle As Font = New Font("Arial", 18, System.Drawing.FontStyle.Bold)
        Dim fontBodytitle2 As Font = New Font("Arial", 12, System.Drawing.FontStyle.Regular)
        Dim fontBodytextregular As Font = New Font("Arial", 8, System.Drawing.FontStyle.Regular) ' For the values portion
        Dim fontBodytextregular2 As Font = New Font("Arial", 8, System.Drawing.FontStyle.Regular) ' For the values portion
        Dim fontBodytext As Font = New Font("Arial", 8, System.Drawing.FontStyle.Bold) ' For the headers
        Dim fontBodynote As Font = New Font("Arial", 8, System.Drawing.FontStyle.Italic)
        Dim fontBold As Font = New Font("Arial", 8, System.Drawing.FontStyle.Bold)
        Dim fontConfirmLineTotal As Font = New Font("Arial", 8, System.Drawing.FontStyle.Regular)
        Dim extra As Boolean = False    ' cols amended depending on this spacing
        Dim topMargin As Single = e.MarginBounds.Top

        Dim leftmargin As Single = e.MarginBounds.Left
        Dim stringHeight1 As Single = fontBodytextregular.GetHeight(e.Graphics)
        Dim stringHeight As Single = fontBodytextregular2.GetHeight(e.Graphics)
        Dim stringHeight2 As Single = fontBodytitle2.GetHeight(e.Graphics)
        Dim minSpacing As Single = 30

        Dim ad2Print As Integer
        Dim shipLines As Integer
        Dim numCols As Integer = 5
        Dim increment1 As Integer

        ' Contract numbers are shown under descriptions only if some line has one.
        For i As Integer = 0 To m_dtLines.Rows.Count - 1
            If Not m_dtLines.Rows(i).Item("ContractNo").ToString = "" Then
                extra = True
                Exit For
            End If
        Next

        ' Column widths are built from a fifth of the printable width. Example: 650 wide gives
        ' increment1 130, so ItemNumber is 150, Description 185, Quantity 70, Unit Price 130, and
        ' Line Total takes the remaining 115.
        increment1 = CInt((e.MarginBounds.Right - e.MarginBounds.Left) / numCols)

        ' Row height used to count rows: two body lines plus a title-font line, or, with barcodes,
        ' nine body lines plus two title-font lines. lineHeightPos2, twelve body lines, is the
        ' room the totals need.
        Dim lineHeightNeg30 As Single = stringHeight1 * 2 + stringHeight2
        If chkPrintBarCodes.IsChecked Then
            lineHeightNeg30 = stringHeight * 9 + stringHeight2 * 2
        End If
        Dim lineHeightPos2 As Single = stringHeight * 12

        Dim totalHeadingsRectangle As New StringFormat
        totalHeadingsRectangle.Trimming = StringTrimming.EllipsisCharacter

        Dim rightDescHeadings As New StringFormat
        rightDescHeadings.Alignment = StringAlignment.Far
        Dim CenterDescHeadings As New StringFormat
        CenterDescHeadings.Alignment = StringAlignment.Center         'This has no effect here

        Dim headingstring1 As New RectangleF(leftmargin, topMargin, increment1, stringHeight)

        ' pc is 0 only for the first page of a run.
        If pc = 0 Then
            topMargin = topMargin + stringHeight2
            e.Graphics.DrawString(CLabels.PurchaseOrder, fontBodytitle, System.Drawing.Brushes.Black, leftmargin, topMargin)
            Dim hWidth As Single
            Dim hLeft As Single
            hWidth = (e.MarginBounds.Right - e.MarginBounds.Left) / 2
            hLeft = hWidth + e.MarginBounds.Left + 25
            ' The logo sits 85 to the right of the ship-to column, raised one title line so its
            ' top meets the title.
            Dim logoLeft As Single = hLeft + 85
            'put logo
            Dim imgStream As System.IO.MemoryStream
            Dim image As System.Drawing.Image
            Dim byLogo As Byte() = AttributeCache.CompanyLogo
            If byLogo IsNot Nothing Then
                imgStream = New System.IO.MemoryStream(byLogo)
                imgStream.Position = 0
                image = System.Drawing.Image.FromStream(imgStream)
                e.Graphics.DrawImage(image, logoLeft, topMargin - stringHeight2, image.Width, image.Height)
            End If

            topMargin += stringHeight2
            topMargin += stringHeight2
            topMargin += stringHeight2
            topMargin = topMargin + stringHeight2
            e.Graphics.DrawString(My.Settings.AccountName, fontBodytitle2, System.Drawing.Brushes.Black, leftmargin, topMargin)
            topMargin += stringHeight2
            topMargin += stringHeight2
            e.Graphics.DrawString(lblInvoiceAdr.Text, fontBodynote, System.Drawing.Brushes.Black, leftmargin, topMargin)
            e.Graphics.DrawString(lblShippingAdr.Text, fontBodynote, System.Drawing.Brushes.Black, hLeft, topMargin)
            topMargin = topMargin + stringHeight
            e.Graphics.DrawString(Addresses.AddressString(dtCmpAdr, My.Settings.AccountName, adrFrInv, True), fontBodytextregular, System.Drawing.Brushes.Black, leftmargin, topMargin)
            ' The line count is read right after each AddressString call, and the taller of the
            ' invoice and ship-to blocks decides how far down to move.
            ad2Print = globals1.AddressLinesInString
            e.Graphics.DrawString(Addresses.AddressString(dtShippingAddress, ShippingAccountName, adrFrShipTo, True), fontBodytextregular, System.Drawing.Brushes.Black, hLeft, topMargin)
            shipLines = globals1.AddressLinesInString
            If ad2Print >= shipLines Then
                topMargin = topMargin + stringHeight * ad2Print
            Else
                topMargin = topMargin + stringHeight * shipLines
            End If
            topMargin = topMargin + stringHeight

            Dim leftentry As Single = 75
            Dim rightentry As Single = 85
            e.Graphics.DrawString("Order No:", fontBodytext, System.Drawing.Brushes.Black, leftmargin, topMargin)
            e.Graphics.DrawString(PurchaseReference.ToString, fontBodytextregular, System.Drawing.Brushes.Black, (leftmargin + leftentry), topMargin)
            ' Here the ship method name comes from the selected combo row itself, whereas the PDF
            ' indexes ShipMethods.
            Dim dr As DataRowView = cmbDefaultShipMethod.SelectedItem  ' Get the Selected Rows
            e.Graphics.DrawString(lblShipMethod.Text + ": ", fontBodytext, System.Drawing.Brushes.Black, hLeft, topMargin)
            e.Graphics.DrawString(CStr(dr.Item("ShipMethod")), fontBodytextregular, System.Drawing.Brushes.Black, (hLeft + rightentry), topMargin)
            topMargin = topMargin + stringHeight2
            ' Order Date: / Delivery Date
            e.Graphics.DrawString("Order Date: ", fontBodytext, System.Drawing.Brushes.Black, leftmargin, topMargin)
            e.Graphics.DrawString(Now.ToString(getDisplayDateformat), fontBodytextregular, System.Drawing.Brushes.Black, (leftmargin + leftentry), topMargin)
            e.Graphics.DrawString(lblDelivery.Text + ": ", fontBodytext, System.Drawing.Brushes.Black, hLeft, topMargin)
            ' The delivery date is DateRequired1, as set by preSaveChecks or btnPrintAll_Click.
            e.Graphics.DrawString(DateRequired1.ToString(getDisplayDateformat), fontBodytextregular, System.Drawing.Brushes.Black, hLeft + rightentry, topMargin)

            'standard address block
            topMargin += stringHeight2
            Dim pt1 As New Point(CInt(e.MarginBounds.Left), CInt(topMargin))
            Dim pt2 As New Point(CInt(e.MarginBounds.Right), CInt(topMargin))
            Dim Pen As New Pen(System.Drawing.Brushes.Black, 1)
            e.Graphics.DrawLine(Pen, pt1, pt2)
            topMargin += stringHeight
            e.Graphics.DrawString("Supplier (" + AccountID.ToString + ")", fontBodynote, System.Drawing.Brushes.Black, leftmargin, topMargin)

            topMargin += stringHeight
            e.Graphics.DrawString(Addresses.AddressString(dtToAdr, AccountName, adrTo, True), fontBodytextregular, System.Drawing.Brushes.Black, leftmargin, topMargin)

            topMargin += stringHeight * globals1.AddressLinesInString
            topMargin += stringHeight
        Else
            ' Continuation pages start with one line naming the order and a thick grey rule, then
            ' leave two title lines of gap before the headings.
            topMargin += stringHeight
            e.Graphics.DrawString("Continuation: " + CLabels.PurchaseOrder + ": " + PurchaseReference, fontBodytextregular, System.Drawing.Brushes.Black, leftmargin, topMargin)
            topMargin += stringHeight2
            topMargin += stringHeight

            Dim pt1 As New Point(CInt(e.MarginBounds.Left), CInt(topMargin))
            Dim pt2 As New Point(CInt(e.MarginBounds.Right), CInt(topMargin))
            Dim Pen As New Pen(Color.DarkGray, 3)
            e.Graphics.DrawLine(Pen, pt1, pt2)
            topMargin = topMargin + stringHeight2
            topMargin = topMargin + stringHeight2
        End If
        ' End of page one specific coding
        '====================================================================
        Dim lastlineLimit As Decimal = e.MarginBounds.Top + stringHeight + stringHeight2 + stringHeight + stringHeight2 * 2 + (stringHeight2 * 2 + stringHeight)
        Dim roundbox As Pen = New Pen(System.Drawing.Brushes.Black, 1)
        'column headings
        If lp < m_dtLines.Rows.Count Then
            ' Headings and rows are skipped on a page that carries only the totals, which happens
            ' when the rows ran out but the totals didn't fit on the previous page.
            headingstring1.Y = topMargin
            headingstring1.X = leftmargin
            ' Headings use the same x positions and widths as the data rows, advancing X by each
            ' width. Unit sits one line under Unit Price, and Line Total takes what is left up to
            ' the right margin.
            headingstring1.Width = increment1 + 20
            e.Graphics.DrawString("ItemNumber", fontBold, System.Drawing.Brushes.Black, headingstring1, totalHeadingsRectangle)
            If chkDisplayLineNos.IsChecked Then
                e.Graphics.DrawString("Line No", fontBodytextregular, System.Drawing.Brushes.Gray, headingstring1.X, headingstring1.Y + stringHeight, totalHeadingsRectangle)
            End If
            headingstring1.X = headingstring1.Width + headingstring1.X
            headingstring1.Width = increment1 + 55
            e.Graphics.DrawString("Description", fontBold, System.Drawing.Brushes.Black, headingstring1, totalHeadingsRectangle)
            If extra Then 'If extra then add a column 
                e.Graphics.DrawString("ContractNo", fontBodytextregular, System.Drawing.Brushes.Gray, headingstring1.X, headingstring1.Y + stringHeight, totalHeadingsRectangle)
            End If
            headingstring1.X = headingstring1.Width + headingstring1.X
            headingstring1.Width = 70
            e.Graphics.DrawString("Quantity", fontBold, System.Drawing.Brushes.Black, headingstring1, rightDescHeadings)
            headingstring1.X = headingstring1.Width + headingstring1.X
            headingstring1.Width = increment1
            e.Graphics.DrawString("Unit Price", fontBold, System.Drawing.Brushes.Black, headingstring1, rightDescHeadings)
            headingstring1.Y = headingstring1.Y + stringHeight
            e.Graphics.DrawString("Unit", fontBodytextregular, System.Drawing.Brushes.Gray, headingstring1, rightDescHeadings)
            headingstring1.Y = headingstring1.Y - stringHeight
            headingstring1.Width = e.MarginBounds.Right - headingstring1.X
            e.Graphics.DrawString("Line Total", fontBold, System.Drawing.Brushes.Black, headingstring1, rightDescHeadings)

            headingstring1.X = headingstring1.Width + headingstring1.X

            'draw line
            topMargin = topMargin + stringHeight2
            topMargin = topMargin + stringHeight
            leftmargin = e.MarginBounds.Left

            Dim lineStart As New Point(CInt(e.MarginBounds.Left), CInt(topMargin))
            Dim lineEnd As New Point(CInt(e.MarginBounds.Right), CInt(topMargin))
            e.Graphics.DrawLine(roundbox, lineStart, lineEnd)
            topMargin = topMargin + stringHeight

            'draw lines for datagrid
            ' Calculate the quantity of lines that will fit on the page.
            Dim pagelineno As Integer = 0

            ' The page total is computed once per run, on the first page, from the row count and
            ' the two line heights; later pages reuse it for the footer. lastlineLimit, the top
            ' margin plus three body lines and five title lines, is passed along with them.
            If pt = 0 Then
                pt = PrintFunctions.getPagePTCountWithDifferentLengths(m_dtLines.Rows.Count, lineHeightNeg30, lineHeightPos2, minSpacing, topMargin, e.MarginBounds.Bottom, lastlineLimit)
            End If

            ' Rows that fit below the headings while keeping minSpacing clear. Example: bottom
            ' 1050, top 400, minSpacing 30 and row height 40 give Fix(620 / 40) = 15 rows.
            Dim pageHasLines As Integer = Fix((e.MarginBounds.Bottom - topMargin - minSpacing) / lineHeightNeg30)

            While pagelineno < pageHasLines

                headingstring1.X = leftmargin
                headingstring1.Y = topMargin
                ' Stops early once the last row has been drawn, leaving lp equal to the row count.
                If lp = m_dtLines.Rows.Count Then Exit While
                headingstring1.Width = increment1 + 20
                e.Graphics.DrawString(m_dtLines.Rows(lp).Item("ItemNumber").ToString, fontBodytextregular, System.Drawing.Brushes.Black, headingstring1, totalHeadingsRectangle)
                If chkDisplayLineNos.IsChecked Then
                    e.Graphics.DrawString(m_dtLines.Rows(lp).Item("LineNo").ToString, fontBodytextregular, System.Drawing.Brushes.Gray, headingstring1.X, headingstring1.Y + stringHeight2, totalHeadingsRectangle)
                End If
                headingstring1.X = headingstring1.Width + headingstring1.X
                headingstring1.Width = increment1 + 55
                e.Graphics.DrawString(m_dtLines.Rows(lp).Item("Description").ToString, fontBodytextregular, System.Drawing.Brushes.Black, headingstring1, totalHeadingsRectangle)
                If extra Then 'If extra then add a column 
                    e.Graphics.DrawString(m_dtLines.Rows(lp).Item("ContractNo").ToString, fontBodytextregular, System.Drawing.Brushes.Black, headingstring1.X, headingstring1.Y + stringHeight2, totalHeadingsRectangle)
                End If
                headingstring1.X = headingstring1.Width + headingstring1.X
                headingstring1.Width = 70
                e.Graphics.DrawString(Convert.ToDecimal(m_dtLines.Rows(lp).Item("POQuantity")).ToString("N2"), fontBodytextregular, System.Drawing.Brushes.Black, headingstring1, rightDescHeadings)
                headingstring1.X = headingstring1.Width + headingstring1.X
                headingstring1.Width = increment1
                e.Graphics.DrawString(Convert.ToDecimal(m_dtLines.Rows(lp).Item("UnitPrice")).ToString("N2"), fontBodytextregular, System.Drawing.Brushes.Black, headingstring1, rightDescHeadings)
                headingstring1.Y = headingstring1.Y + stringHeight2
                e.Graphics.DrawString(m_dtLines.Rows(lp).Item("Unit").ToString, fontBodytextregular, System.Drawing.Brushes.Gray, headingstring1, rightDescHeadings)
                headingstring1.Y = headingstring1.Y - stringHeight2
                headingstring1.X = headingstring1.Width + headingstring1.X
                headingstring1.Width = e.MarginBounds.Right - headingstring1.X
                e.Graphics.DrawString(Convert.ToDecimal(m_dtLines.Rows(lp).Item("UnitPrice") * m_dtLines.Rows(lp).Item("POQuantity")).ToString("N2"), fontBodytextregular, System.Drawing.Brushes.Black, headingstring1, rightDescHeadings)
                leftmargin = e.MarginBounds.Left
                ' and code for barcode
                headingstring1.Y = topMargin  ' reset top margin as now matching barcode
                ' With barcodes, the code is drawn one title line below the row, or two when line
                ' numbers occupy that line. The row then advances by two title lines plus nine
                ' body lines, exactly lineHeightNeg30, the same height the row count assumed.
                If chkPrintBarCodes.IsChecked Then
                    topMargin = topMargin + stringHeight2
                    If chkDisplayLineNos.IsChecked Then
                        topMargin += stringHeight2
                    End If
                    ' The barcode content is the row's ItemNumber, and the text under the bars is
                    ' blanked.
                    BarcodeProfessional1.Code = barcodeKey(lp)
                    BarcodeProfessional1.Text = ""
                    Dim barcodePoint As New PointF(leftmargin, topMargin)
                    BarcodeProfessional1.DrawOnCanvas(e.Graphics, barcodePoint)
                    If chkDisplayLineNos.IsChecked Then
                        topMargin -= stringHeight2
                    End If
                    topMargin += stringHeight2
                    topMargin = topMargin + stringHeight * 9
                Else
                    topMargin = topMargin + lineHeightNeg30
                End If
                pagelineno += 1
                lp += 1
            End While
        End If

        ' Another page is requested while rows remain, or when the space left is under minSpacing
        ' plus lineHeightPos2; in that second case the next page carries only the continuation
        ' header and the totals.
        If lp < m_dtLines.Rows.Count Then
            e.HasMorePages = True
        ElseIf e.MarginBounds.Bottom - topMargin < minSpacing + lineHeightPos2 Then
            e.HasMorePages = True
        Else
            e.HasMorePages = False
            ' Code for summary design here
            leftmargin = e.MarginBounds.Left
            ' Totals columns are measured from the right margin. Example: right 750 and increment1
            ' 130 put the labels at 457.5, which CInt rounds to 458, and the amounts in a box that
            ' starts at 620 and is 130 wide.
            Dim rightPos1 As Integer = CInt(e.MarginBounds.Right - increment1 * 2.25)
            Dim rightPos2 As Integer = CInt(e.MarginBounds.Right - increment1)
            Dim rightPos4 As Integer = CInt(e.MarginBounds.Right - rightPos2)
            Dim lineStart As New Point(CInt(e.MarginBounds.Left), CInt(topMargin))
            Dim lineEnd As New Point(CInt(e.MarginBounds.Right), CInt(topMargin))
            e.Graphics.DrawLine(roundbox, lineStart, lineEnd)

            topMargin = topMargin + stringHeight
            e.Graphics.DrawString("Lines: " + m_dtLines.Rows.Count.ToString, fontBodytextregular, System.Drawing.Brushes.Black, leftmargin, topMargin)
            e.Graphics.DrawString("SubTotal:  ", fontBodytextregular, System.Drawing.Brushes.Black, rightPos1, topMargin)
            Dim location As New Point(rightPos2, CInt(topMargin))
            Dim amountArea As New Rectangle(location, New Size(rightPos4, CInt(stringHeight)))
            e.Graphics.DrawString((txtSubTotal.Text), fontBodytextregular, System.Drawing.Brushes.Black, amountArea, rightDescHeadings)
            topMargin += stringHeight
            amountArea.Y = CInt(topMargin)

            e.Graphics.DrawString(CLabels.shipcharge + ":", fontBodytextregular, System.Drawing.Brushes.Black, rightPos1, topMargin)
            e.Graphics.DrawString(currencySymbol + decShipping.ToString("N2"), fontBodytextregular, System.Drawing.Brushes.Black, amountArea, rightDescHeadings)
            If chkDropShipCustomer.IsChecked Then
                e.Graphics.DrawString("Drop Shipped", fontBodytextregular, System.Drawing.Brushes.Black, leftmargin, topMargin)
            End If
            topMargin += stringHeight
            amountArea.Y = CInt(topMargin)
            ' if tax applicable - then 
            e.Graphics.DrawString("Tax:", fontBodytextregular, System.Drawing.Brushes.Black, rightPos1, topMargin)
            e.Graphics.DrawString(currencySymbol + tfi.getTotalTax.ToString("N2"), fontBodytextregular, System.Drawing.Brushes.Black, amountArea, rightDescHeadings)
            ' The taxable codes are printed at the left of the Tax line.
            e.Graphics.DrawString(tfi.taxableCodesAsString, fontBodytextregular, System.Drawing.Brushes.Black, leftmargin, topMargin)
            topMargin += stringHeight
            amountArea.Y = CInt(topMargin)
            e.Graphics.DrawString("Total:", fontBold, System.Drawing.Brushes.Black, rightPos1, topMargin)
            e.Graphics.DrawString((txtTotalInvoice.Text), fontBold, System.Drawing.Brushes.Black, amountArea, rightDescHeadings)
            ' Print text on all pages 
            'this uses a multiline rectangle so no special font needed
            topMargin += stringHeight * 2
            Dim mydrawbox As StringFormat = New StringFormat
            mydrawbox.FormatFlags = StringFormatFlags.NoClip
            ' Free texts are drawn in an unclipped area as tall as they need. The second text
            ' starts three body lines lower only when the first is non-empty.
            Dim Textarea1 As New RectangleF(leftmargin, topMargin, e.MarginBounds.Right - e.MarginBounds.Left, 9999)
            e.Graphics.DrawString((txtText1.Text), fontBodytextregular, System.Drawing.Brushes.Black, Textarea1, mydrawbox)

            If txtText1.Text <> "" Then topMargin += stringHeight * 3
            Dim Textarea2 As New RectangleF(leftmargin, topMargin, e.MarginBounds.Right - e.MarginBounds.Left, 9999)
            e.Graphics.DrawString((txtText2.Text), fontBodytextregular, System.Drawing.Brushes.Black, Textarea2, mydrawbox)
        End If
        pc += 1
        ' The footer is drawn on every page with the incremented page number and the total pt.
        PrintFunctions.printStandardFooter(pc, pt, e)
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Blocks committing or output unless the delivery time is in 24-hour format, a ship method is
    ''' chosen and there is at least one line. It then builds DateRequired1 from the picked date and
    ''' the delivery time and accepts pending line edits.
    ''' </summary>
    Private Function preSaveChecks() As Boolean
        'delivery time
        If Not ControlValidations.is24hrFormat(txtDeliveryTime) Then
            Return False
        End If

        If Not ControlValidations.cmbSelected(cmbDefaultShipMethod) Then
            Return False
        End If

        If m_dtLines.Rows.Count = 0 Then
            System.Windows.MessageBox.Show("No Order Lines have been selected", Title, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
            Return False
        End If

        DateRequired1 = cmbDate.InPutValues(DateTimeDateReq.SelectedDate.Value, txtDeliveryTime.Text)

        m_dtLines.AcceptChanges()
        Return True
    End Function

    ''' <summary>
    ''' Each address index must point at a row; the first -1 found shows its message and stops. The
    ''' final eMailSend(False) only validates email addresses, so printing, saving and committing
    ''' also need valid purchasing and supplier email addresses.
    ''' </summary>
    Private Function validateAddresses() As Boolean

        If adrFrInv = -1 Then
            System.Windows.MessageBox.Show(Addresses.FromAddressNoFound(ReportEnums.AddressTypes.InvoiceAddress), Title, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
            Return False
        End If
        If adrFrShipTo = -1 Then
            System.Windows.MessageBox.Show(Addresses.FromAddressNoFound(ReportEnums.AddressTypes.ShipToAddress), Title, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
            Return False
        End If

        If adrFrPurchasing = -1 Then
            System.Windows.MessageBox.Show(Addresses.FromAddressNoFound(ReportEnums.AddressTypes.PurchasingAddress), Title, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
            Return False
        End If

        If adrTo = -1 Then
            System.Windows.MessageBox.Show(Addresses.ToAddressNoFound(AccountName, ReportEnums.AddressTypes.SupplierAddress), Title, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
            Return False
        End If

        'eMailSend will return false if info is incorrect at this stage
        Return eMailSend(False)
    End Function
    'print all known as commit
    Private Sub btnPrintAll_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Commit flow: checks, required date, address validation, release to the service, then
        ' output according to cmbPrintAcrobat (0 print, 1 PDF, 2 both) with optional email, and
        ' finally a documents log entry. Returning at any step leaves the later steps undone. Once
        ' the order is released, btnPrintAll stays disabled, so the order can't be committed
        ' twice.
        Dim type As String
        Dim myfile As String
        Dim dropship As Integer  ' 0 if from invoice = ship 1 if from ship = ship chkDropShipCustomer

        If Not preSaveChecks() Then
            Return
        End If
        ' A required date that is not in the future is moved to tomorrow at the entered delivery
        ' time. For example, at 15:00 with "1000" entered it becomes tomorrow 10:00. Either way
        ' the PDF's required-date text is set from it.
        If DateRequired1 <= Now Then

            DateRequired1 = cmbDate.InPutValues(New Date(Now.Year, Now.Month, Now.Day), txtDeliveryTime.Text).AddDays(1)
        End If
        ' The PDF uses this text, while PrintPage formats DateRequired1 directly.
        poRequired = Strings1.DateRequired() + DateRequired1.ToString(getDisplayDateformat)

        If Not validateAddresses() Then Return
        ' Drop-ship code sent to the service: 0 by default, 1 when the chosen ship-to row has
        ' UseName set, and 2 whenever the drop-ship box is ticked, which overrides 1.
        dropship = 0
        If dtShippingAddress.Rows(adrFrShipTo).Item("UseName") Then dropship = 1
        If chkDropShipCustomer.IsChecked Then dropship = 2
        'commit. Add lines save - using  routine
        If Not releasePurchaseOrderLines(dropship) Then
            lblemailStatus.Text = StringsE.TrnFailedAtServer
            Return
        End If

        'change reference from preview to order number
        setOrderReferenceText(PurchaseReference)
        lblemailStatus.Text = Strings1.TransactionSaved
        ' Disabling the button before output also makes SaveAsPDF below write the named file
        ' rather than the preview, since it receives btnPrintAll.IsEnabled.
        btnPrintAll.IsEnabled = False
        myfile = ""
        type = ""
        If cmbPrintAcrobat.SelectedIndex = 0 Then
            ' A cancelled or failed print returns before the documents log entry is written.
            If Not printPO() Then Return
            myfile = StandardFileName(AccountName) + "_" + PurchaseReference
            type = Strings1.documentPrinted    ' use screen reference
        ElseIf cmbPrintAcrobat.SelectedIndex = 1 Then
            If Not SaveAsPDF(btnPrintAll.IsEnabled) Then Return ' only save-as preview if not final print
            myfile = lblPDFfilename.Text
            type = filepath
            ' The email follows the PDF save, so fullPath already names the new file.
            If chkAlwaysEmail.IsChecked Then    ' send email
                emailUsingProgressBar()
            End If
        ElseIf cmbPrintAcrobat.SelectedIndex = 2 Then  ' code to both print and save
            If Not SaveAsPDF(btnPrintAll.IsEnabled) Then Return ' only save-as preview if not final print
            If Not printPO() Then Return
            myfile = lblPDFfilename.Text
            type = filepath
            If chkAlwaysEmail.IsChecked Then
                emailUsingProgressBar()
            End If
        End If
        ' The log entry holds the file name and folder for PDFs, or the order file name and
        ' printed status when the order was only printed.
        UpdateFunctions.UpdateDocumentsLog(myfile, type, DocumentEnums.DocumentTypes.PurchaseOrder, DocumentEnums.DocumentSource.Purchasing, AccountID)

    End Sub
    'committal routine to release the order lines
    Private Function releasePurchaseOrderLines(ByVal dropShip As Integer) As Boolean
        ' Stamps DateRequired1 into every line, accepts the edits, and sends the lines to the
        ' service with the ship method, supplier, currency, the ship-to row's AddressID, the
        ' drop-ship code and the customer. The order reference is then taken from the first line's
        ' LineNo, which needs at least one line, as preSaveChecks ensures. Exceptions are logged
        ' and return False; otherwise the service's result is returned.
        Dim returnCode As Boolean = True
        Dim status As IOperations
        Try
            For i As Integer = 0 To m_dtLines.Rows.Count - 1
                m_dtLines.Rows(i).Item("Required") = DateRequired1
            Next
            Me.Cursor = System.Windows.Input.Cursors.Wait
            m_dtLines.AcceptChanges()

            status = ChannelFactoryOp.CreateChannel()
            returnCode = status.poLinesPrtUpdate(m_dtLines, Strings1.PurchasingWaitSupplier, cmbDefaultShipMethod.SelectedValue, AccountID, ReportEnums.QuotationStatus.WaitingSupplier, CurrencyID, dtShippingAddress.Rows(adrFrShipTo).Item("AddressID"), dropShip, dsCustomerID, My.Settings.UserID, m_UserS)
            CType(status, ICommunicationObject).Close()
            Me.Cursor = System.Windows.Input.Cursors.Arrow
            PurchaseReference = m_dtLines.Rows(0).Item("LineNo").ToString
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToSaveTransaction(Me.Title), ex, False)
            Return False
        End Try
        Return returnCode
    End Function

#Region "PrintDoucment Mehods"
    'button routine as prints a paper in preview mode only
    Private Sub btnPrintDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Prints without committing, so before commit the reference still shows the preview
        ' status.
        If Not preSaveChecks() Then Return
        If Not validateAddresses() Then Return
        printPO()
    End Sub

#End Region

#Region "Saving as PDF-Needed for Email sending"
    Private Sub btnPDF_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Not preSaveChecks() Then Return
        If Not validateAddresses() Then Return
        ' Before commit btnPrintAll is enabled, so the PDF is written as the preview file; after
        ' commit it gets the order's name.
        SaveAsPDF(btnPrintAll.IsEnabled)
    End Sub
#End Region

    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' The commit button is enabled only while the order hasn't been released, so that is when
        ' the exit warning appears.
        If btnPrintAll.IsEnabled Then
            Dim response As String = MsgBox("Order not saved. Exit Anyway? ", MsgBoxStyle.OkCancel, Me.Title)
            If response = MsgBoxResult.Cancel Then Return
        End If
        DialogResult = True
    End Sub

    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Options are saved whenever the window unloads, whether or not the order was committed.
        saveIndexes()
    End Sub

    ''' <summary>
    ''' Writes the options back as strings, which Page_Loaded parses with Convert. When the key is
    ''' missing it is created under the current user's Software key. Any failure is ignored, and the
    ''' options are then simply not kept.
    ''' </summary>
    Private Sub saveIndexes()
        Try
            Dim saveFile As RegistryKey
            'code to set previous values
            Dim regTest = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Name, True)
            If regTest IsNot Nothing Then

                regTest.SetValue("filepath", filepath)
                regTest.SetValue("DeliveryTime", txtDeliveryTime.Text)
                regTest.SetValue("position", cmbPrintAcrobat.SelectedIndex.ToString)
                regTest.SetValue("email", chkAlwaysEmail.IsChecked.ToString)
                regTest.SetValue("lineno", chkDisplayLineNos.IsChecked.ToString)
                regTest.SetValue("barcodes", chkPrintBarCodes.IsChecked.ToString)
                regTest.SetValue("catalog", cmbOrderStatusSelect.SelectedIndex.ToString)

                regTest.Close()
            Else
                'read open sub key above
                saveFile = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim regOne As RegistryKey = saveFile.CreateSubKey("Beltevex")
                Dim regtwo = regOne.CreateSubKey(Name)
                regtwo.SetValue("filepath", filepath)
                regtwo.SetValue("DeliveryTime", txtDeliveryTime.Text)
                regtwo.SetValue("position", cmbPrintAcrobat.SelectedIndex.ToString)
                regtwo.SetValue("email", chkAlwaysEmail.IsChecked.ToString)
                regtwo.SetValue("lineno", chkDisplayLineNos.IsChecked.ToString)
                regtwo.SetValue("barcodes", chkPrintBarCodes.IsChecked.ToString)
                regtwo.SetValue("catalog", cmbOrderStatusSelect.SelectedIndex.ToString)
                regtwo.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
