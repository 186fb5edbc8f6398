' Confirms a sales quotation. It shows the company and customer addresses, ship method, tax
' location and discount for the lines in m_dtLines, and recomputes the totals whenever these
' change. From there it can save the quotation to the sales service, render it as a PDF and email
' it. The constructor picks one of two modes: an existing customer whose addresses are loaded by
' AccountID, or a new customer whose details are passed in and whose single discount percentage is
' forced onto every line. Page_Loaded restores registry settings and fills the controls before
' calling setOrderTotals, Page_UnLoaded writes the settings back, and the save, PDF and email
' paths all start with validateAddresses.
Option Compare Text
Imports System.IO
Imports System.Text
Imports System.ServiceModel.Channels
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports Obmevel.Drawing.Layout
Imports gartara
Imports pelrirex
Imports mireto


''' <summary>
''' Option Compare Text above makes every string comparison in this class case-insensitive,
''' including the quotation number and item number matches. decDiscount and decShipping, set by
''' setOrderTotals and setShippingCharge, are read back by SaveASPDF for the PDF totals.
''' </summary>
Public Class QuotationConfirmDialog
    ''' <summary>
    ''' Output folder for PDFs. It is restored from the registry, falls back to filepaths.Quotes
    ''' when empty or missing, and is written back on unload.
    ''' </summary>
    Private filePath As String = ""
    ''' <summary>
    ''' Company address table, filled from AttributeCache.CompanyAddresses by loadCompanyAddress1
    ''' only while it has no rows.
    ''' </summary>
    Private dtCmpAdr As DataTable = New DataTable
    ''' <summary>
    ''' Row index of the company dispatch address in dtCmpAdr. A value of -1 means none was found,
    ''' and that blocks saving, PDF creation and email.
    ''' </summary>
    Private adrFr As Integer = -1
    ''' <summary>
    ''' Row index of the customer purchasing address in dtToAdr, where -1 means not found. It is
    ''' handed to Addresses.ReadType and Addresses.readContact in loadToAddress.
    ''' </summary>
    Private adrTo As Integer = -1
    ''' <summary>
    ''' Full path of the last PDF written by SaveASPDF and empty until then. The open-PDF link and
    ''' eMailSend both use it as the document path.
    ''' </summary>
    Private fullPath As String = ""
    Private decTotalInvoiceValue As Decimal
    Private decSubTotal As Decimal
    Private decDiscount As Decimal
    Private decNet As Decimal
    Private decTotalTaxes As Decimal
    Private decShipping As Decimal
    ''' <summary>
    ''' Ship method name printed on the PDF; setShippingCharge sets it to "Not found" when nothing
    ''' is selected.
    ''' </summary>
    Private ShipMethod As String
    Public dtToAdr As DataTable = New DataTable
    ''' <summary>
    ''' Quote lines. The totals, discount and PDF code read the UnitPrice, Quantity and ItemDiscount
    ''' columns, and getDocPlus may replace the whole table with the server's copy.
    ''' </summary>
    Public m_dtLines As DataTable = New DataTable
    ''' <summary>
    ''' Specification rows returned by getDocPlus. They are kept only when the catalog option is
    ''' index 2 and are matched to lines by ItemNumber.
    ''' </summary>
    Private dtSpec As DataTable = New DataTable
    ''' <summary>
    ''' Starts as the preview status text and is later replaced by the number from getQuotationNo or
    ''' by "Template". Page_Loaded compares it with the preview text to decide whether the save
    ''' controls are shown.
    ''' </summary>
    Public QuotationNo As String = Strings1.StatusPreview
    Public AccountID As Integer
    ''' <summary>
    ''' Multiplies each ship method's StdCharge to give the shipping charge shown and totalled.
    ''' </summary>
    Public conversionRate As Decimal
    Public CustomerName As String
    Public currencySymbol As String
    Public ShipMethodID As Integer
    Public taxLocCodeID As Integer
    ''' <summary>
    ''' True only when the second constructor was called with CustQuote True. It selects the
    ''' new-customer address, discount and save paths throughout the class.
    ''' </summary>
    Private nc_CustQuote As Boolean = False
    Private nc_Contact As String
    Private nc_Tel As String
    Private nc_Email As String
    Private nc_AddLine1 As String
    Private nc_AddLine2 As String
    Private nc_AddLine3 As String
    Private nc_AddPostCode As String
    Private nc_AddCountry As String
    Private nc_regionID As Integer
    Private nc_PriceTypeID As Integer
    ''' <summary>
    ''' For new-customer quotes, this single percentage overwrites every line's ItemDiscount
    ''' whenever discount or netValue runs.
    ''' </summary>
    Private nc_discountpercentage As Decimal
    Public CurrencyID As Integer
    ''' <summary>
    ''' Set up for taxLocCodeID in loadLocationCodes, then asked for tax totals and taxable code
    ''' text by setOrderTotals and SaveASPDF.
    ''' </summary>
    Private tfi As taxForInvoices = New taxForInvoices
    ''' <summary>
    ''' Load flag, 0 while Page_Loaded fills the controls and 1 once it finishes. This stops the
    ''' ship-method SelectionChanged raised by loadShipMethods from recalculating before the window
    ''' is ready.
    ''' </summary>
    Private lf As Integer


    ''' <summary>
    ''' Existing-customer mode: nc_CustQuote stays False. Page_Loaded then reads AccountID,
    ''' CustomerName, ShipMethodID, conversionRate and currencySymbol, so these public fields need
    ''' values before the window loads.
    ''' </summary>
    Public Sub New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' New-customer mode stores the typed contact and address details for display, PDF and saving,
    ''' and sets taxLocCodeID directly. Region and price type are used only by
    ''' saveQuotationNewCustomer.
    ''' </summary>
    Public Sub New(ByVal CustQuote As Boolean, ByVal Contact As String, ByVal Tel As String, ByVal Email As String, ByVal AddLine1 As String, ByVal AddLine2 As String, ByVal AddLine3 As String, ByVal PostCode As String, ByVal Country As String,
                   ByVal ncdiscountpercentage As Decimal, ByVal ncRegionID As Integer, ByVal ncPriceTypeID As Integer, nctaxLocID As Integer)
        Me.InitializeComponent()
        nc_CustQuote = CustQuote
        nc_Contact = Contact
        nc_Tel = Tel
        nc_Email = Email
        nc_AddLine1 = AddLine1
        nc_AddLine2 = AddLine2
        nc_AddLine3 = AddLine3
        nc_AddPostCode = PostCode
        nc_AddCountry = Country
        nc_discountpercentage = ncdiscountpercentage
        taxLocCodeID = nctaxLocID
        nc_regionID = ncRegionID
        nc_PriceTypeID = ncPriceTypeID

    End Sub
    ''' <summary>
    ''' Order matters: addresses first, then the tax location and ship methods. Only then do
    ''' setShippingCharge and setOrderTotals run, because they read the selected ship method and the
    ''' set-up tax helper.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        lf = 0
        Try
            ' get settings 
            Dim registryKey As Microsoft.Win32.RegistryKey
            ' Settings live under a per-window subkey of the current user's software key. On first
            ' run the key is absent, so defaults apply until Page_UnLoaded creates it.
            registryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Me.Name, True)
            If Not registryKey Is Nothing Then
                ' Page_UnLoaded stores this as the text True or False; Convert.ToBoolean accepts
                ' either that text or the integer default 0.
                chkAlwaysEmail.IsChecked = Convert.ToBoolean(registryKey.GetValue("email", 0))
                filePath = registryKey.GetValue("filepath", "").ToString
                ' Restores the catalog display level that getDocPlus and SaveASPDF act on: 0 none,
                ' 1 images, 2 images and specification.
                cmbOrderStatusSelect.SelectedIndex = Convert.ToInt32(registryKey.GetValue("catalog", 0))
                registryKey.Close()
            End If
            txtQuotationName.Text = "Template"
            lblShipMethod.Text = CLabels.ShipMethod
            ' When no folder is stored, or the stored one is empty, the default quotes folder is
            ' used.
            If filePath = "" Then
                filePath = filepaths.Quotes
            End If
            lblpdfFilepath.Text = filePath
            If nc_CustQuote = False Then
                loadToAddress(AccountID, CustomerName)
            Else
                readToCustomerAddress(CustomerName)

            End If
            loadLocationCodes()
            loadShipMethods()
            setShippingCharge()
            setOrderTotals()
            txtQuotationText.Text = My.Settings.QuotationText1

            ' Shows the preview text or the passed-in quotation number until a save assigns a real
            ' one.
            setOrderReferenceText(QuotationNo.ToString)
            If nc_CustQuote Then
                txtAdrType1.IsEnabled = False
            Else
                txtAdrType1.IsEnabled = True


            End If
            ' An already numbered quotation cannot be saved again here, so the save button,
            ' auto-email option and separator are hidden. A hidden save button also means
            ' btnOK_Click does not warn about an unsaved quote.
            If QuotationNo <> Strings1.StatusPreview Then
                btnPrintAll.Visibility = Windows.Visibility.Collapsed
                chkAlwaysEmail.Visibility = Windows.Visibility.Collapsed
                sep3.Visibility = Windows.Visibility.Collapsed
            End If
            ' Set only after every step above has run without an exception. From then on,
            ' ship-method changes recalculate the totals.
            lf = 1
        Catch ex As Exception

            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    Private Sub loadLocationCodes()

        Try
            ' Must run before setOrderTotals, which asks tfi for the tax on the lines.
            tfi.initialSetup(taxLocCodeID)
            txtTaxLoc1.Text = "Tax: " & tfi.taxLocationCode
            txtTaxLoc1.ToolTip = "Tax Location"
            ' Lists the tax codes set up for this location and preselects the first one when any
            ' exist.
            cmbAddTaxes.ItemsSource = tfi.dtCodesSetUp.DefaultView
            If cmbAddTaxes.Items.Count > 0 Then
                cmbAddTaxes.SelectedIndex = 0
            End If
        Catch ex As Exception
            Dim msg As String = Title & " , Error  - unable to read tax locations "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Marks the routed event handled so it does not bubble to parent elements; choosing a tax code
    ''' triggers nothing else here.
    ''' </summary>
    Private Sub cmbAddTaxes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Only stops the event from bubbling. The catalog choice is read later by getDocPlus and
    ''' SaveASPDF and saved on unload.
    ''' </summary>
    Private Sub cmbOrderStatusSelect_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True

    End Sub
    ''' <summary>
    ''' Enter applies the typed discount percentage to every line and recalculates the totals; other
    ''' keys do nothing here.
    ''' </summary>
    Private Sub txtDiscountPercentage_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' An invalid value only highlights the box; the lines and totals keep their previous
            ' discount.
            If verifyDecimalPercentage.valid(txtDiscountPercentage.Text) = False Then
                txtDiscountPercentage.Background = Brushes.Yellow
                txtDiscountPercentage.ToolTip = "Value must be between 0 and 100"
                Exit Sub
            Else
                ' Kept for new-customer mode, where discount and netValue copy it back onto each
                ' line.
                nc_discountpercentage = Convert.ToDecimal(txtDiscountPercentage.Text)
            End If
            txtDiscountPercentage.Background = Brushes.White
            txtDiscountPercentage.ToolTip = ""
            ' Existing-customer lines also get this flat percentage, replacing any per-line
            ' discounts they had.
            For i = 0 To m_dtLines.Rows.Count - 1
                m_dtLines.Rows(i)("ItemDiscount") = Convert.ToDecimal(txtDiscountPercentage.Text)
            Next
            setOrderTotals()
            e.Handled = True


        End If

    End Sub
    ''' <summary>
    ''' Recomputes discount, net, tax and grand total from m_dtLines plus decShipping. Example: two
    ''' lines of 1 x 10.00 at 10% give discount 2.00 and net 18.00; with shipping 5.00 and tax 3.00
    ''' the total is 26.00.
    ''' </summary>
    Private Sub setOrderTotals()

        decDiscount = discount()
        txtDiscount.Text = currencySymbol & decDiscount.ToString("N2")
        ' New-customer quotes show the single stored percentage. Existing customers see an
        ' effective percentage derived from the line discounts.
        If nc_CustQuote Then
            txtDiscountPercentage.Text = nc_discountpercentage.ToString("N2")
        Else
            setInitialDiscountPercentage()
        End If
        decNet = netValue()
        txtSubTotal.Text = currencySymbol & decNet.ToString("N2")
        ' decShipping is passed to the tax helper, so it must be current. The handlers that change
        ' the ship method run setShippingCharge just before this.
        decTotalTaxes = tfi.setTaxesInvoiceLines(m_dtLines, decShipping, 0, currencySymbol)
        txtTaxLoc1.ToolTip = "Tax Total: " & currencySymbol & decTotalTaxes.ToString("N2")
        decTotalInvoiceValue = decNet + decTotalTaxes + decShipping
        txtTotalInvoice.Text = currencySymbol & decTotalInvoiceValue.ToString("N2")
        ' After each recalculation the tax code list returns to its first entry.
        If cmbAddTaxes.Items.Count > 0 Then
            cmbAddTaxes.SelectedIndex = 0
        End If
    End Sub
    ''' <summary>
    ''' Shows the total discount as a percentage of gross. Example: gross 200.00 with discount 30.00
    ''' gives 15.00. A zero gross is replaced by 1 so an empty or zero-value quote cannot divide by
    ''' zero.
    ''' </summary>
    Private Sub setInitialDiscountPercentage()
        Dim decAmount As Decimal
        For i = 0 To m_dtLines.Rows.Count - 1
            decAmount += (m_dtLines.Rows(i)("UnitPrice") * m_dtLines.Rows(i)("Quantity"))
        Next
        If decAmount = 0 Then
            decAmount = 1
        End If
        txtDiscountPercentage.Text = Convert.ToDecimal((100 * discount()) / (decAmount)).ToString("N2")
    End Sub
    ''' <summary>
    ''' Ignored while lf is 0, which covers the selection made by loadShipMethods during
    ''' Page_Loaded. After loading, a new method first updates the shipping charge and then the
    ''' totals that include it.
    ''' </summary>
    Private Sub cmbDefaultShipMethod_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        setShippingCharge()
        setOrderTotals()
    End Sub

    Private Sub setShippingCharge()

        ' No selection highlights the box and counts shipping as zero; this happens, for example,
        ' when ShipMethodID matched no row.
        If cmbDefaultShipMethod.SelectedIndex < 0 Then
            cmbDefaultShipMethod.Background = Brushes.Yellow
            lblShipMethod.ToolTip = "Shipping Charge: Not found"
            ShipMethod = "Not found"
            decShipping = 0
        Else
            ' The combo's SelectedIndex is used as a row index into Functions1.ShipMethods. That
            ' works only while its DefaultView, which the combo is bound to, keeps the table's row
            ' order. Example: StdCharge 10.00 at conversionRate 1.2 gives 12.00.
            decShipping = Functions1.ShipMethods.Rows(cmbDefaultShipMethod.SelectedIndex)("StdCharge") * conversionRate
            cmbDefaultShipMethod.Background = Brushes.White
            lblShipMethod.ToolTip = "Shipping Charge: " & currencySymbol & decShipping.ToString("N2")
            ShipMethod = Functions1.ShipMethods.Rows(cmbDefaultShipMethod.SelectedIndex)("ShipMethod")

        End If

    End Sub
    Private Sub loadShipMethods()
        Try

            ' Selecting by value lets the caller's ShipMethodID choose the row; an ID that matches
            ' no row leaves nothing selected.
            cmbDefaultShipMethod.SelectedValuePath = "ShipMethodID"
            cmbDefaultShipMethod.ItemsSource = Functions1.ShipMethods.DefaultView
            cmbDefaultShipMethod.SelectedValue = ShipMethodID

        Catch ex As Exception
            Dim msg As String = Title & " , Error  - unable to read attributes "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Gross minus total line discount. Example: 4 x 25.00 at 5% adds 100.00 to gross and 5.00 to
    ''' discount, giving 95.00. In new-customer mode it first writes nc_discountpercentage into each
    ''' line's ItemDiscount, so it changes m_dtLines as well as reading it.
    ''' </summary>
    Private Function netValue() As Decimal
        Dim decGross, decAmount As Decimal

        For i = 0 To m_dtLines.Rows.Count - 1
            If nc_CustQuote = True Then
                m_dtLines.Rows(i)("ItemDiscount") = nc_discountpercentage
            End If

            decAmount += m_dtLines.Rows(i)("UnitPrice") * Convert.ToDecimal(m_dtLines.Rows(i)("Quantity")) * (Convert.ToDecimal(m_dtLines.Rows(i)("ItemDiscount")) / 100)
            decGross += (m_dtLines.Rows(i)("UnitPrice") * m_dtLines.Rows(i)("Quantity"))
        Next
        Return decGross - decAmount

    End Function
    ''' <summary>
    ''' Sums UnitPrice x Quantity x ItemDiscount/100 over all lines, with the same new-customer
    ''' overwrite as netValue. Both functions use the same per-line formula, so gross minus this
    ''' discount equals netValue.
    ''' </summary>
    Private Function discount() As Decimal
        Dim decDiscount As Decimal = 0
        For i = 0 To m_dtLines.Rows.Count - 1
            If nc_CustQuote = True Then
                m_dtLines.Rows(i)("ItemDiscount") = nc_discountpercentage
            End If

            decDiscount += m_dtLines.Rows(i)("UnitPrice") * Convert.ToDecimal(m_dtLines.Rows(i)("Quantity")) * (Convert.ToDecimal(m_dtLines.Rows(i)("ItemDiscount")) / 100)
        Next
        Return decDiscount
    End Function
    ''' <summary>
    ''' These two shared hover handlers underline a link-style TextBlock on enter and clear the
    ''' underline on leave. The cast throws if e.Source is not a TextBlock.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)

        Dim rc As TextBlock = CType(e.Source, TextBlock)
        rc.TextDecorations = TextDecorations.Underline

    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)

        Dim rc As TextBlock = CType(e.Source, TextBlock)
        rc.TextDecorations = Nothing

    End Sub
    ''' <summary>
    ''' Lets the user pick the PDF output folder, starting in the current one when it exists.
    ''' Cancelling keeps the old folder, and the choice is saved on unload.
    ''' </summary>
    Private Sub MouseUp_DocumentFilePath(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim folderDlg As System.Windows.Forms.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog
        If My.Computer.FileSystem.DirectoryExists(filePath) Then
            folderDlg.SelectedPath = filePath
        End If


        If folderDlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            filePath = folderDlg.SelectedPath
            lblpdfFilepath.Text = filePath
        End If

    End Sub
    ''' <summary>
    ''' Opens the last generated PDF by starting a process on its path. fullPath is empty until
    ''' SaveASPDF has run, which produces the not-found message; start failures are swallowed.
    ''' </summary>
    Private Sub MouseUp_HyperLinkPDF(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If My.Computer.FileSystem.FileExists(fullPath) = False Then
            MessageBox.Show("File not found", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Try
            Dim myProcess As New Process()
            Dim myProcessStartInfo As New ProcessStartInfo(fullPath)
            myProcess.StartInfo = myProcessStartInfo
            myProcess.Start()

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' validateAddresses already runs eMailSend(False) as a check, and only after that is the
    ''' document sent. The attachment is whatever fullPath holds, and only SaveASPDF sets it.
    ''' </summary>
    Private Sub btneMail_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If validateAddresses() = False Then Exit Sub

        eMailSend(True)
    End Sub

    ''' <summary>
    ''' With sendDocument False it only validates, in order: the customer address for existing
    ''' customers, the company dispatch address, then both email addresses via
    ''' emailer.ValidateEmail. With True it also sends fullPath and shows the returned status text.
    ''' </summary>
    Private Function eMailSend(sendDocument As Boolean) As Boolean

        Dim toE As String = ""
        Dim toContact As String = ""
        Dim toTelNo As String = ""
        ' Existing customers take email, contact and phone from the chosen address row. New
        ' customers get theirs from the constructor details below, after the from-address check,
        ' so both modes reach the same ValidateEmail call.
        If nc_CustQuote = False Then
            If adrTo = -1 Then
                MessageBox.Show(Addresses.ToAddressNoFound(CustomerName, ReportEnums.AddressTypes.CustomerPurchasing), Title, MessageBoxButton.OK)
                Return False
            End If
            toE = dtToAdr.Rows(adrTo)("eMail").ToString
            toContact = dtToAdr.Rows(adrTo)("Contact").ToString
            toTelNo = dtToAdr.Rows(adrTo)("TelNo").ToString
        End If

        Dim fromType As ReportEnums.AddressTypes = ReportEnums.AddressTypes.CompanyDispatch
        If adrFr = -1 Then
            MessageBox.Show(Addresses.FromAddressNoFound(fromType), Title, MessageBoxButton.OK)
            Return False
        End If

        If nc_CustQuote = True Then
            toE = nc_Email
            toContact = nc_Contact
            toTelNo = nc_Tel
        End If
        ' The company email, contact and phone come from the dispatch row adrFr, which the check
        ' above guarantees is present.
        If emailer.ValidateEmail(dtCmpAdr.Rows(adrFr)("eMail").ToString, fromType, toE, CustomerName, ReportEnums.AddressTypes.CustomerPurchasing) = False Then Return False

        If sendDocument = True Then
            lblemailStatus.Text = emailer.SetUpMessageAndSend(fullPath, CustomerName, toContact.ToString, toE,
            CLabels.SalesQuotation, dtCmpAdr.Rows(adrFr)("Contact").ToString,
                dtCmpAdr.Rows(adrFr)("eMail").ToString, dtCmpAdr.Rows(adrFr)("TelNo").ToString)
        End If
        Return True

    End Function
    ''' <summary>
    ''' An enabled, visible save button means this quotation has not been saved, so the user must
    ''' confirm before the dialog closes with DialogResult True.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        If btnPrintAll.IsEnabled And btnPrintAll.IsVisible Then
            Dim ans As MessageBoxResult = MessageBox.Show("Quotation not saved. Exit Anyway? ", Title, MessageBoxButton.OKCancel)
            If ans = Windows.MessageBoxResult.Cancel Then Exit Sub
        End If
        Me.DialogResult = True
    End Sub

    ''' <summary>
    ''' Live character count for the quotation text printed at the bottom of the PDF.
    ''' </summary>
    Private Sub txtQuotationDetails1_TextChanged(sender As Object, e As TextChangedEventArgs)
        lblQuotationText1.Text = "Characters " & txtQuotationText.Text.Length.ToString
    End Sub

    ''' <summary>
    ''' Loads company addresses only when the table is empty; callers clear it to force a reload
    ''' after an edit. It then locates the dispatch row, giving -1 when there is none.
    ''' </summary>
    Private Sub loadCompanyAddress1()
        If dtCmpAdr.Rows.Count = 0 Then
            dtCmpAdr = AttributeCache.CompanyAddresses
        End If

        adrFr = Addresses.getIndex(dtCmpAdr, ReportEnums.AddressTypes.CompanyDispatch)

    End Sub
    ''' <summary>
    ''' Reads customer addresses from the database rather than a cache and keeps a copy of the
    ''' result. The address and contact text boxes and adrTo are then passed to the Addresses
    ''' helpers.
    ''' </summary>
    Private Sub loadToAddress(AccountID As Integer, AccountName As String)
        dtToAdr = Addresses.loadAddressNoCacheDB(ReportEnums.AddressEntities.Customer, AccountID).Copy
        Addresses.ReadType(txtToAddress, dtToAdr, AccountName, True, adrTo, ReportEnums.AddressTypes.CustomerPurchasing)
        Addresses.readContact(txtToeMail, txtToTelNo, txtToContact, dtToAdr, adrTo)
    End Sub
    Private Sub readToCustomerAddress(AccountName As String)
        If EMail.valid(nc_Email) Then
            Dim email As New Uri("mailto:" & nc_Email)
            txtToeMail.Text = nc_Email

        Else
            txtToeMail.Text = nc_Email
        End If
        txtToTelNo.Text = nc_Tel
        txtToContact.Text = nc_Contact
        Dim sb As New StringBuilder
        ' With Option Compare Text, > "" is true for any non-empty text; a Nothing contact
        ' compares as empty and is skipped.
        If nc_Contact > "" Then sb.AppendLine(nc_Contact)
        sb.AppendLine(AccountName)
        sb.AppendLine(nc_AddLine1)
        sb.AppendLine(nc_AddLine2)
        Dim lastLine As String = nc_AddPostCode
        If nc_AddLine3 > "" Then lastLine = nc_AddLine3 & "  " & nc_AddPostCode
        sb.AppendLine(lastLine)
        sb.AppendLine(nc_AddCountry)
        txtToAddress.Text = sb.ToString.TrimEnd()
    End Sub
    ''' <summary>
    ''' Edits the company dispatch address on a copy of the table. Only a confirmed dialog that
    ''' reports an update clears dtCmpAdr, so loadCompanyAddress1 reloads it from AttributeCache and
    ''' finds adrFr again.
    ''' </summary>
    Private Sub btnModifyCompanyDispatchAddress_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim frm As New AddressEditWindow
        frm.Top = (SystemParameters.PrimaryScreenHeight - frm.Height) / 2
        frm.Left = (SystemParameters.PrimaryScreenWidth - frm.Width) / 2
        frm.AdrIndex = adrFr
        frm.m_AccountID = My.Settings.AccountID
        frm.m_AccountName = My.Settings.AccountName
        frm.EntityType = 1
        frm.TypeID = ReportEnums.AddressTypes.CompanyDispatch
        frm.dtAddresses = dtCmpAdr.Copy
        Dim dlgresult As Boolean? = frm.ShowDialog()
        If dlgresult = True Then
            If frm.isUpdated Then
                dtCmpAdr.Clear()
                loadCompanyAddress1()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Follows the same pattern for the customer purchasing address: the editor works on a copy,
    ''' and when it reports an update the address is read again by the loader for the current mode.
    ''' </summary>
    Private Sub btnCustomerPurchasingAddress_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Dim frm As New AddressEditWindow
        frm.Top = (SystemParameters.PrimaryScreenHeight - frm.Height) / 2
        frm.Left = (SystemParameters.PrimaryScreenWidth - frm.Width) / 2
        frm.m_AccountID = AccountID
        frm.m_AccountName = CustomerName
        frm.dtAddresses = dtToAdr.Copy
        frm.AdrIndex = adrTo
        frm.EntityType = 3
        frm.TypeID = ReportEnums.AddressTypes.CustomerPurchasing

        Dim dlgresult As Boolean? = frm.ShowDialog()
        If dlgresult = True Then
            If frm.isUpdated Then
                dtToAdr.Clear()
                If nc_CustQuote = False Then
                    loadToAddress(AccountID, CustomerName)
                Else
                    readToCustomerAddress(CustomerName)

                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Gate for save, PDF and email. It loads the company addresses first because nothing else sets
    ''' adrFr, then requires a customer address for existing customers, and finally runs the email
    ''' checks without sending.
    ''' </summary>
    Private Function validateAddresses() As Boolean

        loadCompanyAddress1()
        If adrFr = -1 Then
            MessageBox.Show(Addresses.FromAddressNoFound(ReportEnums.AddressTypes.CompanyDispatch), Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        If adrTo = -1 And nc_CustQuote = False Then
            MessageBox.Show(Addresses.ToAddressNoFound(CustomerName, ReportEnums.AddressTypes.CustomerPurchasing), Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        Return eMailSend(False)
    End Function

    ''' <summary>
    ''' Save sequence: validate, get a number from the server (source 1 for existing customers, 2
    ''' for new), save the lines and show the number. It then writes the PDF, logs it, and emails it
    ''' when that option is ticked. Any failure stops the sequence with the status text set.
    ''' </summary>
    Private Sub btnPrintAll_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If validateAddresses() = False Then Exit Sub

        Dim SourceID As Integer = 1
        If nc_CustQuote Then
            SourceID = 2
        End If

        ' getQuotationNo returns an empty string on any error.
        QuotationNo = getQuotationNo(SourceID)
        If QuotationNo = "" Then
            lblemailStatus.Text = StringsE.TrnFailedAtServer
            Exit Sub
        End If
        ' Accepts all pending line edits, including discount overwrites, so every row is Unchanged
        ' when the table goes to the server.
        m_dtLines.AcceptChanges()

        If nc_CustQuote = False Then
            ' The server's integer result is tested against 0, which is also what the error path
            ' returns, so both count as failure.
            If saveQuotationCurrentCustomer(QuotationNo, AccountID, CInt(cmbDefaultShipMethod.SelectedValue), 1) = 0 Then
                lblemailStatus.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If
        Else
            If saveQuotationNewCustomer(QuotationNo) = False Then
                lblemailStatus.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If
        End If
        setOrderReferenceText(QuotationNo.ToString)
        lblemailStatus.Text = Strings1.TransactionSaved
        ' Disabling the save button prevents a second number and save, and tells btnOK_Click the
        ' quote is already saved.
        btnPrintAll.IsEnabled = False
        Dim result As Boolean = QuotePDFstd()

        ' The document log and email both need the PDF file, so a failed PDF stops here; the
        ' quotation itself has already been saved.
        If result = False Then Exit Sub
        UpdateFunctions.UpdateDocumentsLog(lblPDFfilename.Text, filePath, DocumentEnums.DocumentTypes.QuotationsCurrentCustomers, DocumentEnums.DocumentSource.SalesQuotations, AccountID)
        If chkAlwaysEmail.IsChecked Then
            eMailSend(True)
        End If
    End Sub


    ''' <summary>
    ''' Shared by quotation and template saves; the caller supplies account, ship method and status.
    ''' The channel is closed on success and aborted on failure, and any exception is logged and
    ''' returns 0.
    ''' </summary>
    Private Function saveQuotationCurrentCustomer(QuotationNo As String, ByVal AccountID As Integer, ByVal ShipMethodID As Integer, ByVal StatusID As Integer) As Integer
        Dim obj As ISales = Nothing
        Try
            If conversionRate = 0 Then
                conversionRate = 1
            End If
            Cursor = Cursors.Wait

            obj = globals3.ChannelFactoryS.CreateChannel

            ' Assigning to the function name sets the return value that callers test against 0.
            saveQuotationCurrentCustomer = obj.QuotationCurrentInsert(m_dtLines, AccountID, ShipMethodID, QuotationNo, txtQuotationName.Text,
             StatusID, CurrencyID, 0, My.Settings.UserID, globals1.m_UserS)

            CType(obj, IChannel).Close()
            Cursor = Cursors.Arrow

        Catch ex As Exception
            Cursor = Cursors.Arrow
            If obj IsNot Nothing Then CType(obj, IChannel).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToSaveRecord(Title), ex, False)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Sends the lines with all the typed customer details, the discount text and the selected ship
    ''' method. Non-numeric discount text makes Convert.ToDecimal throw, which lands in the catch
    ''' and returns False like any other error.
    ''' </summary>
    Private Function saveQuotationNewCustomer(QuotationNo As String) As Boolean
        Dim Result As Boolean = True
        Dim obj As ISales = Nothing
        Try
            obj = globals3.ChannelFactoryS.CreateChannel
            Result = obj.QuotationNCInsert(m_dtLines, QuotationNo, txtQuotationName.Text, CustomerName,
            Convert.ToDecimal(txtDiscountPercentage.Text), CInt(cmbDefaultShipMethod.SelectedValue), nc_Email,
            nc_Tel, nc_Contact, nc_AddLine1, nc_AddLine2, nc_AddLine3, nc_AddPostCode, nc_AddCountry,
            nc_regionID, taxLocCodeID, nc_PriceTypeID, CurrencyID, My.Settings.UserID, globals1.m_UserS)
            CType(obj, IChannel).Close()
        Catch ex As Exception
            Result = False
            If obj IsNot Nothing Then CType(obj, IChannel).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToSaveRecord(Title), ex, False)
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Asks the sales service for the next quotation number for the company account and source.
    ''' Errors abort the channel, are logged, and return an empty string, which callers treat as
    ''' failure.
    ''' </summary>
    Private Function getQuotationNo(SourceID As Integer) As String
        Dim obj As ISales = Nothing
        Try
            Cursor = Cursors.Wait
            obj = globals3.ChannelFactoryS.CreateChannel
            getQuotationNo = obj.QuotationIDget(My.Settings.AccountID, SourceID, My.Settings.UserID, globals1.m_UserS)
            CType(obj, IChannel).Close()
            Cursor = Cursors.Arrow

        Catch ex As Exception
            Cursor = Cursors.Arrow
            If obj IsNot Nothing Then CType(obj, IChannel).Abort()
            Dim msg As String = Title & " , Error  - unable to get Quotation ID  "
            ErrorLog.WriteMsg(msg, ex, False)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Saves the lines as a named template, so a name is required. The reference becomes
    ''' "Template", and the save uses the fixed account, ship method and status values passed below.
    ''' Success disables the button so the template is not saved twice.
    ''' </summary>
    Private Sub btnSaveTemplate_Click(sender As Object, e As RoutedEventArgs)
        txtQuotationName.Background = Brushes.White
        txtQuotationName.ToolTip = ""
        If txtQuotationName.Text = "" Then
            txtQuotationName.Background = Brushes.Yellow
            txtQuotationName.ToolTip = "template name must be entered"
            Exit Sub
        End If
        QuotationNo = "Template"
        If QuotationNo = "" Then Exit Sub
        setOrderReferenceText(QuotationNo.ToString)
        If saveQuotationCurrentCustomer(QuotationNo, -99, 0, 16) = 0 Then
            Exit Sub
        End If

        btnSaveTemplate.IsEnabled = False
        lblemailStatus.Text = Strings1.TransactionSaved

    End Sub

    ''' <summary>
    ''' Replaces the preview text with a single styled run showing the reference.
    ''' </summary>
    Private Sub setOrderReferenceText(ByVal ReferenceNo As String)
        txtPreview.Inlines.Clear()
        Dim run As New Run(ReferenceNo)
        run.Foreground = Brushes.DarkBlue
        run.FontFamily = New FontFamily("Century Gothic")
        run.FontWeight = FontWeights.DemiBold
        txtPreview.Inlines.Add(run)

    End Sub

    ''' <summary>
    ''' Writes the PDF without saving, so the file carries the current QuotationNo. That is the
    ''' preview text until a save or template save changes it.
    ''' </summary>
    Private Sub btnPDFNow_Click(sender As Object, e As RoutedEventArgs)
        If validateAddresses() = False Then Exit Sub

        Dim result As Boolean = QuotePDFstd()

    End Sub
    ''' <summary>
    ''' Falls back to filepaths.Quotes when the chosen folder no longer exists, then builds the PDF.
    ''' </summary>
    Private Function QuotePDFstd() As Boolean

        If My.Computer.FileSystem.DirectoryExists(filePath) = False Then
            filePath = filepaths.Quotes
        End If
        Return SaveASPDF()

    End Function

    ''' <summary>
    ''' Fetches extra catalog data for the chosen display level. Index 0 returns True without a
    ''' server call; 1 requests images and any other index requests images and specification. On
    ''' success m_dtLines becomes a copy of the returned first table, and dtSpec takes the second
    ''' table only for index 2.
    ''' </summary>
    Private Function getDocPlus() As Boolean
        Dim obj As ISales = Nothing
        Try
            Dim ip As DocumentEnums.CatalogDisplay

            If cmbOrderStatusSelect.SelectedIndex = 0 Then
                ip = DocumentEnums.CatalogDisplay.None
                Return True
            ElseIf cmbOrderStatusSelect.SelectedIndex = 1 Then
                ip = DocumentEnums.CatalogDisplay.ShowImage
            Else
                ip = DocumentEnums.CatalogDisplay.ShowImageandSpec
            End If
            Cursor = Cursors.Wait
            Dim ds As DataSet
            obj = globals3.ChannelFactoryS.CreateChannel
            ds = obj.QuotationAddToDoc(m_dtLines, ip, My.Settings.UserID, globals1.m_UserS).Copy
            CType(obj, IChannel).Close()
            m_dtLines = ds.Tables(0).Copy
            If cmbOrderStatusSelect.SelectedIndex = 2 Then
                dtSpec = ds.Tables(1).Copy
            Else
                dtSpec.Clear()
            End If
            Cursor = Cursors.Arrow

        Catch ex As Exception
            Cursor = Cursors.Arrow
            If obj IsNot Nothing Then CType(obj, IChannel).Abort()
            Dim msg As String = Title & " , Error  - unable to get DocPlus   "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False

        End Try
        Return True

    End Function
    ''' <summary>
    ''' Builds the PDF in order: the header box with company name and dispatch address, the customer
    ''' box, the line table split across pages, then totals, ship and tax notes and the quotation
    ''' text. Footers are added to every page before the file is written. Any error, including a
    ''' failed getDocPlus, is logged and returns False.
    ''' </summary>
    Private Function SaveASPDF() As Boolean
        Try
            ' get Catalog Plus if showing images or specification
            If getDocPlus() = False Then Return False
            ' The file name is the customer name in standard form plus the quotation number, for
            ' example "<name>_Q100.pdf".
            Dim fName As String = Strings2.StandardFileName(CustomerName) & "_" & QuotationNo.ToString

            ' Create new PDF document 
            Dim pdfDoc As New Obmevel.PDF.Document

            ' Set document export options 
            pdfDoc.Options.Compress = True
            pdfDoc.Options.Encode = True

            ' Set document information 
            pdfDoc.Info.Title = CLabels.SalesQuotation
            pdfDoc.Info.Author = My.Settings.AccountName
            pdfDoc.Info.Creator = My.Settings.AccountName
            ' create header style 
            Dim headerStyle As New Obmevel.Drawing.Layout.Style
            headerStyle.Font = New System.Drawing.Font("Arial", 14, System.Drawing.FontStyle.Regular)
            headerStyle.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            ' create company style 
            Dim companyStyle As New Obmevel.Drawing.Layout.Style
            companyStyle.Font = New System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Regular)
            companyStyle.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            ' create address style 
            Dim addressStyle As New Obmevel.Drawing.Layout.Style
            addressStyle.Font = New System.Drawing.Font("Arial", 7)
            addressStyle.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            ' create bold style 
            Dim boldStyle As New Obmevel.Drawing.Layout.Style
            boldStyle.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Bold)
            boldStyle.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            ' create standard text style 
            Dim txtStyle As New Obmevel.Drawing.Layout.Style
            txtStyle.Font = New System.Drawing.Font("Arial", 8)
            txtStyle.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            ' create italic style for links etc
            Dim italicStyle As New Obmevel.Drawing.Layout.Style
            italicStyle.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Italic)
            italicStyle.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            ' create gray italic style
            Dim italicStyleG As New Obmevel.Drawing.Layout.Style
            italicStyleG.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Italic)
            italicStyleG.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Gray)

            ' create arial 7 style 
            Dim rtxtStyle As New Obmevel.Drawing.Layout.Style
            rtxtStyle.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular)
            rtxtStyle.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            ' create new table 
            Dim tt As Obmevel.Drawing.Layout.Table.Table = Nothing
            Dim ttRow As Obmevel.Drawing.Layout.Table.Row = Nothing
            Dim ttCell As Obmevel.Drawing.Layout.Table.Cell = Nothing
            Dim txt As Obmevel.Drawing.Layout.Text.Text = Nothing


            ' add new page 
            Dim page As Obmevel.PDF.Page = pdfDoc.Pages.AddPage
            ' draw background for header 
            page.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(250, 250, 250))
            page.Graphics.Pen = New System.Drawing.Pen(System.Drawing.Color.Gray)
            ' Header box 170 high from y 25. The customer box below starts at 195 and is 115 high,
            ' so its bottom edge is at 310 and the line table starts just under it at 312.5.
            page.Graphics.DrawRoundRect(20, 25, 570, 170, 5, 5, Obmevel.Drawing.PaintMode.FillStroke)

            ' header
            txt = New Obmevel.Drawing.Layout.Text.Text
            txt.Interval = 2


            txt.Style = headerStyle
            txt.AddContent(CLabels.SalesQuotation & vbCr)

            ' System Logo
            Dim logo As Byte() = AttributeCache.CompanyLogo
            ' The logo is drawn only when the cache returns image bytes.
            If Not logo Is Nothing Then
                Dim m1 As System.IO.MemoryStream
                m1 = New System.IO.MemoryStream(logo)
                m1.Position = 0
                Dim bimage As System.Drawing.Image = System.Drawing.Image.FromStream(m1)
                page.Graphics.DrawImage(bimage, 100, 385, 50, bimage.Width, bimage.Height, System.Drawing.Color.White)
            End If
            ' near page heading supplier name and dispatch address
            txt.AddContent(vbCr, companyStyle)
            txt.AddContent(My.Settings.AccountName & vbCr, companyStyle)
            txt.Style = addressStyle
            ' Prints the address at index adrFr, which validateAddresses must have set before this
            ' runs.
            txt.AddContent(Addresses.AddressString(dtCmpAdr, "", adrFr, True).Trim & vbCr)
            txt.Width = 570
            txt.Measure(page.Graphics)
            txt.Spacings.Bottom = 10
            txt.Left = 30
            txt.Top = 50
            txt.Draw(page.Graphics)

            page.Graphics.Font = New System.Drawing.Font("Arial", 7)
            page.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            'date in quote

            page.Graphics.DrawString(30, 180, "Date:  " & Now.ToString(settings.getDisplayDateformat))
            page.Graphics.DrawString(312, 180, "Quotation No: " & QuotationNo.ToString)

            'inline box : to customers 
            page.Graphics.DrawRoundRect(20, 195, 570, 115, 5, 5, Obmevel.Drawing.PaintMode.FillStroke)


            ' customer address
            txt = New Obmevel.Drawing.Layout.Text.Text
            txt.Interval = 2
            txt.Style = addressStyle
            ' Existing customers are labelled with their account ID in brackets; new customers get
            ' a plain label.
            If nc_CustQuote = False Then
                txt.AddContent("Customer (" & AccountID.ToString & ")", italicStyle)
            Else
                txt.AddContent("Customer:   ", italicStyle)

            End If

            txt.AddContent(vbCr)


            txt.AddContent(txtToAddress.Text & vbCr, addressStyle)
            txt.AddContent(vbCr)
            Dim ln As String = ""
            ' An empty phone still adds a blank line, while an empty email adds nothing.
            If txtToTelNo.Text > "" Then ln = "telno: " & txtToTelNo.Text
            txt.AddContent(ln)
            txt.AddContent(vbCr)
            If txtToeMail.Text > "" Then
                txt.AddContent("email: " & txtToeMail.Text)
                txt.AddContent(vbCr)
            End If

            txt.Spacings.Bottom = 10
            txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
            txt.Width = 280
            txt.Measure(page.Graphics)
            txt.Left = 30
            txt.Top = 205
            txt.Draw(page.Graphics)

            ' now list the lines
            Dim blnFirstPage As Boolean = True
            ' Lowest usable y on a page; a table is split when its bottom plus a 50 margin passes
            ' this value.
            Dim dbl As Double = 745
            ' True whenever a new table with a header row must be started, which means at the
            ' first line and after each page break.
            Dim blnOverFlow As Boolean = True
            Dim i As Integer
            ' define table head 
            Dim blnHasDiscounts As Boolean = False
            For i = 0 To m_dtLines.Rows.Count - 1
                If Convert.ToDouble(m_dtLines.Rows(i)("ItemDiscount")) > 0 Then
                    blnHasDiscounts = True
                    Exit For
                End If
            Next
            For l = 0 To m_dtLines.Rows.Count - 1
                If blnOverFlow Then
                    tt = New Obmevel.Drawing.Layout.Table.Table
                    tt.Borders = New Borders(0.5, System.Drawing.Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    tt.CellPaddings = New Paddings(5)
                    tt.CellBorders = New Borders(0.5, System.Drawing.Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    tt.Left = 20
                    If blnFirstPage Then
                        ' The first page's table starts under the customer box; continuation pages
                        ' start at 50, below the continuation header.
                        tt.Top = 312.5
                        blnFirstPage = False

                    Else
                        tt.Top = 50
                    End If
                    ttRow = tt.AddRow
                    ttCell = ttRow.AddCell
                    ttCell.WidthPercentage = 13

                    ttCell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txt = ttCell.AddText
                    ' Item numbers use the bold style whenever a catalog level above 0 is chosen.
                    If cmbOrderStatusSelect.SelectedIndex = 0 Then
                        txt.Style = addressStyle
                    Else
                        txt.Style = boldStyle
                    End If

                    txt.AddContent("ItemNumber")
                    ttCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    ttCell = ttRow.AddCell


                    ttCell.WidthPercentage = 18
                    ttCell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txt = ttCell.AddText
                    txt.Style = addressStyle
                    txt.AddContent("Description")
                    ttCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    ttCell = ttRow.AddCell
                    ttCell.WidthPercentage = 6
                    ttCell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txt = ttCell.AddText
                    txt.Style = addressStyle
                    txt.AddContent("Quantity")
                    ttCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left


                    ttCell = ttRow.AddCell
                    ttCell.WidthPercentage = 8
                    ttCell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txt = ttCell.AddText
                    txt.Style = addressStyle
                    txt.AddContent("Unit Price")
                    ttCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right
                    If blnHasDiscounts Then
                        ttCell = ttRow.AddCell
                        ttCell.WidthPercentage = 6
                        ttCell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                        txt = ttCell.AddText
                        txt.Style = addressStyle
                        txt.AddContent("Discount (%)")
                        ttCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    End If
                    ttCell = ttRow.AddCell
                    ttCell.WidthPercentage = 6
                    ttCell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txt = ttCell.AddText
                    txt.Style = addressStyle
                    txt.AddContent("Unit")
                    ttCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    ttCell = ttRow.AddCell
                    ttCell.WidthPercentage = 8
                    ttCell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txt = ttCell.AddText
                    txt.Style = addressStyle
                    txt.AddContent("Line Total")
                    ttCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right
                    blnOverFlow = False
                End If

                ttRow = tt.AddRow
                ttCell = ttRow.AddCell
                ttCell.WidthPercentage = 13

                ttCell.BackColor = System.Drawing.Color.White
                txt = ttCell.AddText
                If cmbOrderStatusSelect.SelectedIndex = 0 Then
                    txt.Style = addressStyle
                Else
                    txt.Style = boldStyle
                End If


                txt.AddContent(m_dtLines.Rows(l)("ItemNumber").ToString)
                txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
                ttCell = ttRow.AddCell

                ttCell.WidthPercentage = 18
                ttCell.BackColor = System.Drawing.Color.White
                txt = ttCell.AddText
                txt.Style = addressStyle
                txt.AddContent(m_dtLines.Rows(l)("Description").ToString)
                txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                ttCell = ttRow.AddCell
                ttCell.WidthPercentage = 6
                ttCell.BackColor = System.Drawing.Color.White
                txt = ttCell.AddText
                txt.Style = addressStyle
                txt.AddContent(m_dtLines.Rows(l)("Quantity").ToString)
                txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center

                ttCell = ttRow.AddCell
                ttCell.WidthPercentage = 8
                ttCell.BackColor = System.Drawing.Color.White
                txt = ttCell.AddText
                txt.Style = addressStyle
                txt.AddContent(Convert.ToDecimal(m_dtLines.Rows(l)("UnitPrice")).ToString("N2"))
                txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right
                If blnHasDiscounts Then
                    ttCell = ttRow.AddCell
                    ttCell.WidthPercentage = 6
                    ttCell.BackColor = System.Drawing.Color.White
                    txt = ttCell.AddText
                    txt.Style = addressStyle
                    txt.AddContent(Convert.ToDecimal(m_dtLines.Rows(l)("ItemDiscount")).ToString("N2"))
                    txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center
                End If
                ttCell = ttRow.AddCell
                ttCell.WidthPercentage = 6
                ttCell.BackColor = System.Drawing.Color.White
                txt = ttCell.AddText
                txt.Style = addressStyle
                txt.AddContent(m_dtLines.Rows(l)("Unit").ToString)
                txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center

                ttCell = ttRow.AddCell
                ttCell.WidthPercentage = 8
                ttCell.BackColor = System.Drawing.Color.White
                txt = ttCell.AddText
                txt.Style = addressStyle
                ' Line total after discount. Example: 3 x 20.00 at 10% is 60.00 x 0.90 = 54.00.
                Dim decLinevalue As Decimal = Convert.ToDecimal(m_dtLines.Rows(l)("Quantity")) * Convert.ToDecimal(m_dtLines.Rows(l)("UnitPrice"))
                Dim mult As Decimal = (1 - (Convert.ToDecimal(m_dtLines.Rows(l)("ItemDiscount")) / 100))
                txt.AddContent(Convert.ToDecimal(decLinevalue * mult).ToString("N2"))
                txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right
                ' catalog row
                If cmbOrderStatusSelect.SelectedIndex > 0 Then
                    ' Catalog levels add a full-width row under each line, showing the catalog
                    ' text followed by four line breaks at level 1 or two at level 2.
                    ttRow = tt.AddRow
                    ttCell = ttRow.AddCell
                    ttCell.WidthPercentage = 100

                    ttCell.BackColor = System.Drawing.Color.White
                    txt = ttCell.AddText
                    txt.Style = italicStyleG
                    txt.AddContent("catalog: ")
                    txt.Style = addressStyle
                    txt.AddContent(m_dtLines.Rows(l)("Catalog").ToString)
                    txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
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
                ' Specification bullets are appended to the same catalog text block, one for each
                ' dtSpec row whose ItemNumber matches this line.
                If cmbOrderStatusSelect.SelectedIndex = 2 Then
                    Dim dtM As DataTable = dtSpec.Clone
                    For Each dt As Object In dtSpec.Rows
                        If dt.item("ItemNumber").ToString = m_dtLines.Rows(l)("ItemNumber").ToString Then
                            dtM.ImportRow(dt)
                        End If
                    Next
                    ' i is reused here, and again for the footer loop after it is reset.
                    For i = 0 To dtM.Rows.Count - 1
                        txt.AddContent("  " & Chr(149) & "  " & dtM.Rows(i)("LineDescription").ToString & vbCr)
                        txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                    Next
                    txt.AddContent(vbCr)
                    txt.AddContent(vbCr)
                End If
                ' Dropping the layout and measuring again after each added line lets the height
                ' check see the table with that line included.
                tt.DropLayout()
                tt.Width = 570
                tt.Measure(page.Graphics)
                ' If the new line pushes the table bottom plus 50 past 745, that line and its
                ' catalog row are removed and the rest is drawn. A new page with a continuation
                ' header follows, and l steps back so the same line starts the next table.
                ' Example: a table at 312.5 that grows to 400 high ends at 762.5, over the limit.
                If tt.Top + tt.Height + 50 > dbl Then
                    l = l - 1
                    tt.Rows.Remove(tt.Rows.Size - 1)
                    If cmbOrderStatusSelect.SelectedIndex > 0 Then
                        tt.Rows.Remove(tt.Rows.Size - 1)
                    End If
                    tt.DropLayout()
                    tt.Width = 570
                    tt.Measure(page.Graphics)
                    tt.Draw(page.Graphics)
                    page = pdfDoc.Pages.AddPage
                    blnOverFlow = True
                    pdfFunctions.StandardHeaderContinuation(txt, CLabels.SalesQuotation, QuotationNo.ToString, page)
                End If
            Next l

            ' Draws the last table, which the loop leaves undrawn.
            tt.Draw(page.Graphics)

            Dim currentDBLpos As Integer = tt.Top + tt.Height + 5

            ' The totals, notes and quotation text are laid out from currentDBLpos down to about
            ' 170 below it. If that would pass the limit, they move to a new page starting at 50.
            If currentDBLpos + 170 > dbl Then
                page = pdfDoc.Pages.AddPage
                pdfFunctions.StandardHeaderContinuation(txt, CLabels.SalesQuotation, QuotationNo.ToString, page)
                currentDBLpos = 50
            End If
            ' Labels and values are two separate right-side text blocks that must add lines in the
            ' same order. The Discount line is conditional in both.
            txt = New Obmevel.Drawing.Layout.Text.Text
            txt.Interval = 2
            txt.Style = addressStyle
            If decDiscount > 0 Then
                txt.AddContent("Discount:")
                txt.AddContent(vbCr)
            End If
            txt.AddContent("SubTotal:")
            txt.AddContent(vbCr)
            txt.AddContent(CLabels.ShipCharge & ":")
            txt.AddContent(vbCr)
            txt.AddContent("Tax:")
            txt.AddContent(vbCr)
            txt.AddContent("Total:", boldStyle)
            txt.Spacings.Bottom = 10
            txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
            txt.Width = 70
            txt.Measure(page.Graphics)
            txt.Left = (page.Width - 170)
            txt.Top = (currentDBLpos)
            txt.Draw(page.Graphics)

            ' now the values
            txt = New Obmevel.Drawing.Layout.Text.Text
            txt.Interval = 2
            txt.Style = addressStyle
            If decDiscount > 0 Then
                txt.AddContent(currencySymbol & decDiscount.ToString("N2"))
                txt.AddContent(vbCr)
            End If
            ' Net and the grand total are recomputed here with netValue, and tax comes from
            ' tfi.getTotalTax rather than the stored decTotalTaxes.
            txt.AddContent(currencySymbol & netValue.ToString("N2"))
            txt.AddContent(vbCr)
            txt.AddContent(currencySymbol & decShipping.ToString("N2"))
            txt.AddContent(vbCr)
            txt.AddContent(currencySymbol & tfi.getTotalTax.ToString("N2"))
            txt.AddContent(vbCr)
            txt.AddContent(currencySymbol & Convert.ToDecimal(tfi.getTotalTax + netValue() + decShipping).ToString("N2"), boldStyle)
            txt.Spacings.Bottom = 10
            txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right
            txt.Width = 70
            txt.Measure(page.Graphics)
            txt.Left = (page.Width - 100)
            txt.Top = currentDBLpos
            txt.Draw(page.Graphics)
            page.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            page.Graphics.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular)
            page.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            ' Left-side notes: the taxable codes text from tfi and the ship method name set by
            ' setShippingCharge.
            page.Graphics.DrawString(25, currentDBLpos, tfi.taxableCodesAsString)
            page.Graphics.DrawString(25, currentDBLpos + 10, lblShipMethod.Text & ": " & ShipMethod)
            txt = New Obmevel.Drawing.Layout.Text.Text
            txt.Style = rtxtStyle
            txt.Left = 25
            ' The quotation free text starts 55 below the top of the totals block.
            txt.Top = currentDBLpos + 55
            txt.AddContent(txtQuotationText.Text)
            txt.Width = 570
            txt.Measure(page.Graphics)
            txt.Draw(page.Graphics)

            ' add header and footer
            i = 0
            ' This second pass runs once the page count is known, so each footer gets a 1-based
            ' page number and the total b.
            Dim b As Integer = (pdfDoc.Pages.Content.Size)
            While i < b
                page = pdfDoc.Pages.Content(i)
                i = i + 1
                pdfFunctions.StandFooter(txt, i, b, page, m_dtLines.Rows.Count)
                page.Graphics.Flush()
            End While
            ' write file PDF 
            If My.Computer.FileSystem.DirectoryExists(filePath) = False Then
                filePath = filepaths.Quotes
            End If
            ' fullPath and the file name label are what the open link, the documents log and the
            ' email use afterwards.
            fullPath = filePath & "\" & fName & ".pdf"
            lblPDFfilename.Text = fName & ".pdf"
            ' FileMode.Create overwrites an existing file of the same name, such as an earlier
            ' preview for the same customer and number.
            Using wr As New System.IO.FileStream(fullPath, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                pdfDoc.Generate(wr)
            End Using
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToGenerateDocument(Title), ex, False)
            Return False
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Persists folder, auto-email flag and catalog level as strings for the next load. When the
    ''' key does not exist yet, it is created under Software using the window's name; any registry
    ''' error is swallowed.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            Dim registryKey As Microsoft.Win32.RegistryKey
            registryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Me.Name, True)
            If Not registryKey Is Nothing Then
                registryKey.SetValue("filepath", filePath)
                registryKey.SetValue("email", chkAlwaysEmail.IsChecked.ToString)
                registryKey.SetValue("catalog", cmbOrderStatusSelect.SelectedIndex.ToString)
                registryKey.Close()
            Else
                ' Try creating the key.
                Dim softwareKey As Microsoft.Win32.RegistryKey
                softwareKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                Dim applicationKey As Microsoft.Win32.RegistryKey
                applicationKey = softwareKey.CreateSubKey("Beltevex")
                Dim myKey As Microsoft.Win32.RegistryKey
                myKey = applicationKey.CreateSubKey(Me.Name)
                myKey.SetValue("filepath", filePath)
                myKey.SetValue("email", chkAlwaysEmail.IsChecked.ToString)
                myKey.SetValue("catalog", cmbOrderStatusSelect.SelectedIndex.ToString)
                myKey.Close()
                applicationKey.Close()
                softwareKey.Close()
            End If
        Catch
        End Try

    End Sub


End Class
