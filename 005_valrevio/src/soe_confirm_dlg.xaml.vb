' Confirms a sales order for one customer account in a WPF dialog. The caller sets the public
' fields and the Lines table before the window loads, and Page_Loaded then builds the totals,
' payment, ship-method and address state. Subtotal, discount, voucher, shipping and tax feed
' setOrderTotals, which must run again after any change to payments, vouchers or shipping.
' btnPrintAll_Click validates the input, gets an order reference from a service, numbers the lines
' and saves them with their payments. After that it can write a PDF acknowledgement, email it, or
' print a receipt through a preview. The address row indexes, the lf guard flag and the running
' totals are fields shared by all of these paths, and a few checkbox and folder choices are kept
' in the current user's registry between sessions.
Option Compare Text

Imports System.ServiceModel
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Threading
Imports Microsoft.Win32
Imports pelrirex
Imports mireto
Imports gartara
Imports Obmevel.PDF
Imports Obmevel.Drawing
Imports Obmevel.Drawing.Layout
Imports VR.PrintPreview

Partial Public Class SalesOrderConfirmDialog
    Inherits Window
    ''' <summary>
    ''' Set by the caller before the window loads. loadShipMethods uses it as the SelectedValue of
    ''' the ship-method combobox, so it must match a ShipMethodID in Functions1.ShipMethods or no
    ''' method is preselected.
    ''' </summary>
    Public m_ShipMethodID As Integer
    ''' <summary>
    ''' Used in the window title, the address text, the PDF file name and the email, so the caller
    ''' must set it before the window loads.
    ''' </summary>
    Public m_AccountName As String
    ''' <summary>
    ''' Customer account key used to load addresses, to open the voucher list and to save the order.
    ''' </summary>
    Public m_AccountID As Integer
    ''' <summary>
    ''' When greater than 0, loadAddress selects this address as the ship-to address in place of the
    ''' one that Addresses.ShippingSetup picks.
    ''' </summary>
    Public m_InitialShipAddressID As Integer
    ''' <summary>
    ''' Prefixed to every amount shown on screen, in the PDF and on the printed receipt.
    ''' </summary>
    Public m_currencySymbol As String
    ''' <summary>
    ''' Passed to tfi.initialSetup in loadLocationCodes to pick the tax location for this order.
    ''' </summary>
    Public m_taxLocCodeID As Integer
    ''' <summary>
    ''' Multiplies the ship method StdCharge and the voucher value to give account-currency amounts,
    ''' and is sent with the saved order. A rate of 0 makes both of those amounts 0.
    ''' </summary>
    Public m_ConversionRate As Decimal
    ''' <summary>
    ''' Must be greater than 0, otherwise btnPrintAll_Click refuses to save.
    ''' </summary>
    Public m_CurrencyID As Integer
    ''' <summary>
    ''' Holds the preview status text until btnPrintAll_Click replaces it with the order ID from the
    ''' service. It then forms the WorkOrder numbers, the PDF file name and the printed reference.
    ''' </summary>
    Dim SalesRef As String = Strings1.StatusPreview
    ''' <summary>
    ''' Built at save time from the date picker and the hhmm text, and printed on the PDF as the
    ''' required date.
    ''' </summary>
    Private DateReq As Date
    ''' <summary>
    ''' Path of the last PDF written by SaveAsPDF. The PDF hyperlink opens it and eMailSend attaches
    ''' it, and it stays empty until a PDF has been written.
    ''' </summary>
    Private fullPath As String = ""
    ''' <summary>
    ''' Customer addresses. adrInv, adrShipTo and adrPur are row indexes into this table, so
    ''' whenever the table is replaced, loadAddress must also rebuild those indexes.
    ''' </summary>
    Private dtToAdr As New DataTable
    ''' <summary>
    ''' Company addresses, filled from the cache by setCompanyAddressIndex1 when empty. adrFrm is a
    ''' row index into this table.
    ''' </summary>
    Private dtCmpAdr As New DataTable
    ''' <summary>
    ''' Payments entered in the dialog, newest first. tableSchema sets the columns, getAmountPaid
    ''' sums them, and the table is sent with the saved order.
    ''' </summary>
    Private dtPayment As DataTable = New System.Data.DataTable("nodata4")
    ''' <summary>
    ''' Specification rows returned by getDocPlus for the third order-status choice. SaveAsPDF
    ''' matches them to order lines by ItemNumber.
    ''' </summary>
    Private dtSpec As DataTable = New DataTable
    ''' <summary>
    ''' Page_Loaded and loadAddress set this to 0 while they fill comboboxes, so the ship-method and
    ''' ship-address handlers return at once. It is set back to 1 when the filling is done.
    ''' </summary>
    Private lf As Integer  'to control the combobox selection changed
    ''' <summary>
    ''' A value of -1 means no address of that type was found. validateAddresses and PrintPage stop
    ''' while a required index is still -1.
    ''' </summary>
    Private adrInv As Integer = -1, adrShipTo As Integer = -1, adrPur As Integer = -1, adrFrm As Integer = -1
    ''' <summary>
    ''' cmbAddTaxes is bound to its code table. setOrderTotals gets the tax amount from it, and
    ''' SaveAsPDF and PrintPage read its total tax and its taxable-codes text.
    ''' </summary>
    Private tfi As New taxForInvoices
    ''' <summary>
    ''' Only forwarded to OrderLinesInsert. The totals in this dialog do not use it.
    ''' </summary>
    Public m_spDiscountPercentage As Decimal
    Public m_spDiscID As Integer
    ''' <summary>
    ''' Already converted to the account currency and capped at the amount on account. A value of 0
    ''' means no voucher, and setOrderTotals subtracts it from the total.
    ''' </summary>
    Private m_VoucherValue As Decimal
    ''' <summary>
    ''' ID of the applied voucher. applyVoucher compares against it to reject a voucher that is
    ''' already loaded.
    ''' </summary>
    Private m_VoucherID As Integer
    ''' <summary>
    ''' Printed before the voucher amount on the PDF and the receipt.
    ''' </summary>
    Private m_VoucherCode As String = ""
    ''' <summary>
    ''' Order lines. The code reads the columns ContractNo, WorkOrder, UnitPrice, Quantity,
    ''' ItemDiscount (a percent), LeadTime, ItemNumber, Description, Unit and Catalog. getDocPlus
    ''' replaces this table with a copy returned by the service.
    ''' </summary>
    Private m_dtLines As DataTable = New DataTable("nodata")
    ''' <summary>
    ''' Must be set before the window loads. The setter keeps a reference to the caller's table, so
    ''' the Page_Loaded edits and the WorkOrder numbering change that same table until getDocPlus
    ''' replaces it.
    ''' </summary>
    Public WriteOnly Property Lines As DataTable
        Set(value As DataTable)
            m_dtLines = value
        End Set
    End Property

    ''' <summary>
    ''' The order of steps matters: lf is cleared first so that combobox events raised during setup
    ''' do nothing, the payment schema and tax codes exist before totals are computed, and ship
    ''' methods are bound before setOrderTotals reads the shipping charge.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        lf = 0 'setting the control to 0 will stop the combobox selectionchanged to run
        ProgressBar1.Visibility = Windows.Visibility.Hidden
        Me.Title = "Sales Order Confirm - " & m_AccountName
        setEnabledStatus(True)
        getTransactionTypes()
        tableSchema() 'for payemtents and invoice lines
        Dim regkey As Microsoft.Win32.RegistryKey  'attributes retained about users previous position
        ' Turns a null ContractNo and the text n.a. into an empty string, so SaveAsPDF adds the
        ' contract column only when a line has a real value. Each WorkOrder shows the preview text
        ' until a real reference exists.
        For ix = 0 To m_dtLines.Rows.Count - 1
            If IsDBNull(m_dtLines.Rows(ix)("ContractNo")) Then
                m_dtLines.Rows(ix)("ContractNo") = ""
            End If
            If m_dtLines.Rows(ix)("ContractNo").ToString = "n.a." Then
                m_dtLines.Rows(ix)("ContractNo") = ""
            End If
            m_dtLines.Rows(ix)("WorkOrder") = pelrirex.Strings1.StatusPreview
        Next
        ' Commits these edits so the rows do not count as pending changes when the table is later
        ' sent to the service.
        m_dtLines.AcceptChanges()
        loadLocationCodes()
        ' The key is opened writable. If it is missing, every control keeps its default, and
        ' saveIndexes creates the key when the window unloads.
        regkey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
        If Not regkey Is Nothing Then
            Me.txtTimeRequired.Text = regkey.GetValue("TimeReq", "1000").ToString
            ' saveIndexes stores these flags as the strings True and False, and Convert.ToBoolean
            ' reads either those strings or the integer 0 default, which gives False.
            chkAlwaysEmail.IsChecked = Convert.ToBoolean(regkey.GetValue("email", 0))
            filepath = regkey.GetValue("filepath", "").ToString
            chkAck.IsChecked = Convert.ToBoolean(regkey.GetValue("ack", "0"))
            ' The saved index comes back as a string. A stored -1 from an earlier session is
            ' corrected to 0 a few steps below.
            cmbPayMethod.SelectedIndex = Convert.ToInt32(regkey.GetValue("method", "0"))
            cmbOrderStatusSelect.SelectedIndex = Convert.ToInt32(regkey.GetValue("catalog", 0))
            regkey.Close()
        End If
        ' The policy index comes from the application settings, and its SelectedIndex is sent
        ' as-is with the saved order.
        cmbOrderPolicy.SelectedIndex = My.Settings.OrderPolicy
        lblShipMethod.Text = CLabels.ShipMethod
        lblInvoiceAdr.Text = CLabels.InvoiceToAddress
        lblShippingAdr.Text = CLabels.ShipToAddress
        ' An empty saved folder falls back to the default acknowledgement folder.
        If filepath.Length = 0 Then filepath = filepaths.SalesAcknowledgements()
        If cmbPayMethod.SelectedIndex < 0 Then cmbPayMethod.SelectedIndex = 0
        lblpdfFilepath.Text = filepath
        ' The required date is today plus the longest line lead time, which is at least 1. Lines
        ' with lead times 3 and 7 give a date seven days ahead.
        DateTimeDateReq.SelectedDate = Now.AddDays(getLongestLeadTime)
        loadShipMethods()
        ' This call only refreshes the shipping tooltip. setOrderTotals asks for the charge again.
        getShippingCharge()
        setOrderTotals()
        ' Re-enabled before loadAddress, which clears and restores lf again around its own
        ' combobox filling.
        lf = 1 'this is to restart the combobox selection changed to run
        loadAddress()
        txtAmountPaid.Text = Convert.ToDecimal(0).ToString("N2")
        setOrderReferenceText(SalesRef) 'this is the sales reference
    End Sub
    Private Sub IncremenetProgressBarDelegate()
        ProgressBar1.Value += 1
    End Sub
    Private Sub IncrementProgressBar()
        ' Invoking at Background priority from the UI thread lets queued higher-priority work such
        ' as rendering run first, so the bar can repaint while the calling code keeps the thread
        ' busy.
        Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Background, New System.Action(AddressOf IncremenetProgressBarDelegate))
    End Sub
    ''' <summary>
    ''' Opens the voucher list centred on the primary screen. Accepting it applies the chosen
    ''' voucher; cancelling removes any applied voucher and recomputes the totals.
    ''' </summary>
    Private Sub btngetVoucher_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New SoeVcrIndexDialog(m_AccountID)
        dlg.Top = ((SystemParameters.PrimaryScreenHeight - dlg.Height) / 2)
        dlg.Left = ((SystemParameters.PrimaryScreenWidth - dlg.Width) / 2)
        If dlg.ShowDialog = True Then
            applyVoucher(CInt(dlg.returnVcrNo), dlg.returnVcrCode, dlg.returnVcrName, dlg.returnVcrUsableValue)
        Else
            m_VoucherID = 0
            m_VoucherValue = 0
            m_VoucherCode = ""
            Me.txtVoucherSubTotal.Text = ""
            setOrderTotals()
        End If
    End Sub
    ''' <summary>
    ''' Rejects the voucher that is already applied. Otherwise it converts the voucher value to the
    ''' account currency and caps it at the amount on account. At a rate of 1.2 a voucher of 50
    ''' becomes 60, and with 45 on account it is cut to 45. decOnAccount already has any earlier
    ''' voucher taken off, so a replacement voucher is capped against that reduced amount.
    ''' </summary>
    Private Sub applyVoucher(ByVal VoucherID As Integer, ByVal VoucherCode As String, ByVal VoucherName As String, ByVal voucherValue As Decimal)
        If VoucherID = m_VoucherID Then
            MessageBox.Show("Voucher already loaded", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        voucherValue = voucherValue * m_ConversionRate
        If voucherValue > decOnAccount Then
            voucherValue = decOnAccount
        End If
        ' The voucher is shown as a negative amount next to its code.
        Me.txtVoucherSubTotal.Text = VoucherCode & ":   " & m_currencySymbol & Convert.ToDecimal(-voucherValue).ToString("N2")
        m_VoucherID = VoucherID
        m_VoucherValue = voucherValue
        m_VoucherCode = VoucherCode
        setOrderTotals()
    End Sub
    ''' <summary>
    ''' Replaces the reference display with a single styled run, so calling this again shows only
    ''' the newest reference.
    ''' </summary>
    Private Sub setOrderReferenceText(ByVal ReferenceNo As String)
        txtPreview.Inlines.Clear()
        Dim lnk As Run = New Run(ReferenceNo)
        lnk.Foreground = Media.Brushes.DarkBlue
        lnk.FontFamily = New Media.FontFamily("Century Gothic")
        lnk.FontWeight = FontWeights.DemiBold
        txtPreview.Inlines.Add(lnk)
    End Sub
    ''' <summary>
    ''' Unchecking acknowledgement also unchecks always-email. Together with the next handler this
    ''' keeps email checked only while acknowledgement is checked.
    ''' </summary>
    Private Sub chkAck_Click(sender As Object, e As RoutedEventArgs)
        If chkAck.IsChecked = False Then chkAlwaysEmail.IsChecked = False
    End Sub

    Private Sub chkAlwaysEmail_Click(sender As Object, e As RoutedEventArgs)
        If chkAlwaysEmail.IsChecked = True Then chkAck.IsChecked = True
    End Sub
    ''' <summary>
    ''' Written only by setOrderTotals. The payment checks in enterPayment and btnPrintAll_Click
    ''' compare against it, so it reflects the last recalculation.
    ''' </summary>
    Private m_decTotalInvoiceValue As decimal

    ''' <summary>
    ''' Marks the event as handled so the selection change stops here and does not bubble to parent
    ''' elements.
    ''' </summary>
    Private Sub cmb_SelectedChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The SelectedValue of the pay-method combobox is the CodeID, and the payment entry code sends
    ''' it as the transaction type ID.
    ''' </summary>
    Private Sub getTransactionTypes()
        cmbPayMethod.SelectedValuePath = "CodeID"
        cmbPayMethod.ItemsSource = AttributeCache.BankTransactionTypes.DefaultView
    End Sub
    ''' <summary>
    ''' These columns match what enterPayment writes and what the save service receives. Binding the
    ''' DefaultView makes new payment rows appear in cmbPayments at once.
    ''' </summary>
    Private Sub tableSchema()
        dtPayment.Columns.Clear()
        dtPayment.Columns.Add("CodeID", GetType(Integer))
        dtPayment.Columns.Add("Code", GetType(String))
        dtPayment.Columns.Add("CodeName", GetType(String))
        dtPayment.Columns.Add("Paid", GetType(Decimal))
        cmbPayments.ItemsSource = dtPayment.DefaultView
        'tax codes
        cmbAddTaxes.ItemsSource = tfi.dtCodesSetUp.DefaultView
    End Sub
    ''' <summary>
    ''' Total is subtotal − discount − voucher + shipping + tax. With subtotal 200, discount 20,
    ''' voucher 10, shipping 15 and tax 30 the total is 215. After 100 paid, 115 is on account, and
    ''' a result below 0 is shown as 0.
    ''' </summary>
    Private Sub setOrderTotals()
        Dim decDiscount As Decimal = getDiscount()
        Dim decShippingCharge As Decimal = getShippingCharge()
        Me.txtSubTotal.Text = m_currencySymbol & getSubTotal.ToString("N2")
        Me.txtDiscount.Text = m_currencySymbol & Convert.ToDecimal(-decDiscount).ToString("N2")
        ' The tax total is kept in the Tag and read back from there for the tooltip and the
        ' invoice total.
        Me.txtTaxLoc1.Tag = tfi.setTaxesInvoiceLines(m_dtLines, decShippingCharge, m_VoucherValue, m_currencySymbol)
        Me.txtTaxLoc1.ToolTip = "Tax Total: " & m_currencySymbol & Convert.ToDecimal(txtTaxLoc1.Tag).ToString("N2")
        m_decTotalInvoiceValue = getSubTotal() - decDiscount - m_VoucherValue + decShippingCharge + Me.txtTaxLoc1.Tag
        Me.txtTotalInvoice.Text = m_currencySymbol & m_decTotalInvoiceValue.ToString("N2")
        ' Runs after the total is computed. getNetValue1 can lower m_VoucherValue, and that lower
        ' value is used in the next recalculation.
        lblTotal.ToolTip = "Net Value before shpping and tax: " & m_currencySymbol & getNetValue1.ToString("N2")
        If cmbAddTaxes.Items.Count > 0 Then cmbAddTaxes.SelectedIndex = 0
        ' Remaining amount, floored at 0. applyVoucher caps new vouchers at this value.
        decOnAccount = m_decTotalInvoiceValue - getAmountPaid()
        If decOnAccount < 0 Then decOnAccount = 0
        Me.txtOnAccount.Text = m_currencySymbol & decOnAccount.ToString("N2")
    End Sub
    ''' <summary>
    ''' Amount still owed after payments, never below 0. It is shown in txtOnAccount, which the PDF
    ''' and the receipt print as the amount due.
    ''' </summary>
    Dim decOnAccount As Decimal
    ''' <summary>
    ''' Ignored while lf is 0 during loading. Otherwise a new ship method changes the charge and
    ''' every total.
    ''' </summary>
    Private Sub cmbDefaultShipMethod_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then
            e.Handled = True
            Exit Sub
        End If
        getShippingCharge()
        setOrderTotals()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' The combobox SelectedIndex is used directly as a row index into Functions1.ShipMethods. The
    ''' combobox must therefore stay bound to that table's default view in the same order. With no
    ''' selection the charge is 0. StdCharge is converted into the account currency with
    ''' m_ConversionRate.
    ''' </summary>
    Private Function getShippingCharge() As Decimal
        If Me.cmbDefaultShipMethod.SelectedIndex < 0 Then Return 0
        Dim decShippingCharge As Decimal = Convert.ToDecimal(Functions1.ShipMethods.Rows(Me.cmbDefaultShipMethod.SelectedIndex)("StdCharge")) * m_ConversionRate
        lblShipMethod.ToolTip = "Shipping Charge: " & m_currencySymbol & decShippingCharge.ToString("N2")
        Return decShippingCharge
    End Function
    ''' <summary>
    ''' Returns the line total after item discounts and the voucher. When the voucher is larger than
    ''' the discounted total, m_VoucherValue is lowered to that total. Lines of 100 with 10 discount
    ''' give 90, and a voucher of 120 becomes 90, so the function returns 0.
    ''' </summary>
    Private Function getNetValue1() As Decimal
        Dim decDiscount As Decimal = 0
        Dim decTotal As Decimal = 0
        Dim decVoucherAndDiscount As Decimal
        For ix = 0 To m_dtLines.Rows.Count - 1
            decDiscount += Convert.ToDecimal(Me.m_dtLines.Rows(ix)("UnitPrice")) * Convert.ToDecimal(Me.m_dtLines.Rows(ix)("Quantity")) * (Convert.ToDecimal(Me.m_dtLines.Rows(ix)("ItemDiscount")) / 100)
            decTotal += Convert.ToDecimal(Me.m_dtLines.Rows(ix)("UnitPrice")) * Convert.ToDecimal(Me.m_dtLines.Rows(ix)("Quantity"))
        Next
        decVoucherAndDiscount = decTotal - decDiscount
        If decVoucherAndDiscount < Me.m_VoucherValue Then Me.m_VoucherValue = decVoucherAndDiscount
        Return decTotal - decDiscount - m_VoucherValue
    End Function
    ''' <summary>
    ''' Sum of UnitPrice × Quantity before discounts. No lines gives 0.
    ''' </summary>
    Private Function getSubTotal() As Decimal
        Dim decSubTotal As Decimal = 0
        For ix = 0 To m_dtLines.Rows.Count - 1
            decSubTotal += Convert.ToDecimal(Me.m_dtLines.Rows(ix)("UnitPrice")) * Convert.ToDecimal(Me.m_dtLines.Rows(ix)("Quantity"))

        Next
        Return decSubTotal
    End Function
    ''' <summary>
    ''' ItemDiscount is a percent per line. Price 25, quantity 4 and discount 10 add 10.00 to the
    ''' result.
    ''' </summary>
    Private Function getDiscount() As Decimal
        Dim decDiscount As Decimal = 0
        For ix = 0 To m_dtLines.Rows.Count - 1
            decDiscount += Convert.ToDecimal(Me.m_dtLines.Rows(ix)("UnitPrice")) * Convert.ToDecimal(Me.m_dtLines.Rows(ix)("Quantity")) * (Convert.ToDecimal(Me.m_dtLines.Rows(ix)("ItemDiscount")) / 100)

        Next
        Return decDiscount
    End Function
    ''' <summary>
    ''' Starts at 1, so the result is never below 1, even with no lines or only zero lead times. It
    ''' also rewrites the delivery label as a side effect.
    ''' </summary>
    Private Function getLongestLeadTime() As Integer
        Dim longestLeadTime As Integer = 1
        For ix = 0 To m_dtLines.Rows.Count - 1
            If Convert.ToInt32(Me.m_dtLines.Rows(ix)("LeadTime")) > longestLeadTime Then longestLeadTime = Convert.ToInt32(Me.m_dtLines.Rows(ix)("LeadTime"))
        Next
        Me.txtMaxLeadTime2.Inlines.Clear()
        Dim lnk As Run = New Run("Delivery (" & longestLeadTime.ToString & ")")
        lnk.Foreground = Media.Brushes.Black
        txtMaxLeadTime2.Inlines.Add(lnk)
        Return longestLeadTime
    End Function
    ''' <summary>
    ''' Binds by ShipMethodID and preselects m_ShipMethodID. If no row matches, SelectedIndex stays
    ''' -1, the charge is 0 and saving is blocked until a method is chosen. A failure here is
    ''' logged, not raised.
    ''' </summary>
    Private Sub loadShipMethods()
        Try
            Me.cmbDefaultShipMethod.SelectedValuePath = "ShipMethodID"
            Me.cmbDefaultShipMethod.ItemsSource = Functions1.ShipMethods.DefaultView
            Me.cmbDefaultShipMethod.SelectedValue = m_ShipMethodID
        Catch ex As Exception
            Dim strError = Title & " , Error  - unable to read attributes "
            ErrorLog.WriteMsg(strError, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Checks each edit of a time box through ControlValidations.Is24hrFormat.
    ''' </summary>
    Private Sub Is24Hr_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        Dim tb As TextBox = DirectCast(e.Source, TextBox)
        ControlValidations.Is24hrFormat(tb)
    End Sub

    ''' <summary>
    ''' Sets up the tax codes for m_taxLocCodeID before the tax label and the first tax code are
    ''' shown. A failure is only logged, so the dialog still opens.
    ''' </summary>
    Private Sub loadLocationCodes()
        Try
            tfi.initialSetup(m_taxLocCodeID)
            txtTaxLoc1.Text = "Tax: " & tfi.taxLocationCode
            txtTaxLoc1.ToolTip = "Tax Location"
            'tax
            If Me.cmbAddTaxes.Items.Count > 0 Then
                cmbAddTaxes.SelectedIndex = 0
            End If
        Catch ex As Exception
            Dim strError = Title & " , Error  - unable to read tax locations "
            ErrorLog.WriteMsg(strError, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the order. The guards run in order (lines exist, currency set, paid not above total,
    ''' time format, ship method, addresses), each stopping without a save. It then gets the
    ''' reference, numbers the lines, saves, and afterwards optionally writes the acknowledgement
    ''' and emails it.
    ''' </summary>
    Private Sub btnPrintAll_Click(sender As Object, e As RoutedEventArgs)
        If m_dtLines.Rows.Count = 0 Then Exit Sub
        If m_CurrencyID <= 0 Then
            MessageBox.Show("Account currency invalid", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        ' Payments are capped at the invoice value, since the amount on account cannot go
        ' negative.
        If getAmountPaid() > m_decTotalInvoiceValue Then
            MessageBox.Show("Amount paid greater than invoice value", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        ' Clears earlier yellow highlights so only the field that fails this attempt is marked.
        txtTimeRequired.Background = Media.Brushes.White
        txtCustomerReference.Background = Media.Brushes.White
        cmbDefaultShipMethod.Background = Media.Brushes.White
        txtAmountPaid.Background = Media.Brushes.White
        ' The required time must be in hhmm form. On failure the box is marked yellow and nothing
        ' is saved.
        If verifyTime.is24HrFormat(txtTimeRequired.Text) = False Then
            txtTimeRequired.ToolTip = "Enter time in a hhmm format"
            txtTimeRequired.Background = Media.Brushes.Yellow
            Exit Sub
        End If
        If Me.cmbDefaultShipMethod.SelectedIndex < 0 Then
            cmbDefaultShipMethod.ToolTip = "A Ship method must be selected."
            cmbDefaultShipMethod.Background = Media.Brushes.Yellow
            Exit Sub
        End If
        ' When always-email is checked, a purchasing address is also required, and
        ' validateAddresses checks both email addresses before anything is saved.
        If validateAddresses(chkAlwaysEmail.IsChecked) = False Then
            Exit Sub
        End If
        DateReq = cmbDate.InPutValues(DateTimeDateReq.SelectedDate.Value, txtTimeRequired.Text)
        Dim IT As gartara.ICompany = Nothing
        Try
            Me.Cursor = Cursors.Wait
            ' The channel is closed after a successful call and aborted in the catch block, so a
            ' faulted channel is released without a second error. On failure SalesRef keeps its
            ' preview text and nothing is saved.
            IT = ChannelFactoryC.CreateChannel
            SalesRef = IT.oeGetOrderID(My.Settings.AccountID, My.Settings.UserID, m_UserS)
            CType(IT, ICommunicationObject).Close()
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            If IT IsNot Nothing Then CType(IT, ICommunicationObject).Abort()
            Dim strError = Title & " , Error  - unable to create new sales ref "
            ErrorLog.WriteMsg(strError, ex, False)
            Exit Sub
        End Try
        ' Each WorkOrder is the reference followed by the 1-based line number with no separator,
        ' so reference SO100 gives SO1001, SO1002 and so on.
        For ix = 0 To m_dtLines.Rows.Count - 1
            m_dtLines.Rows(ix)("WorkOrder") = SalesRef & (ix + 1).ToString
        Next
        ' A count below 99 is treated as failure. This includes the 0 returned when the service
        ' call throws.
        Dim RecordsToTable As Integer = saveSalesOrderLines()
        If RecordsToTable < 99 Then
            lblemailStatus.Text = StringsE.TrnFailedAtServer
            Exit Sub
        End If
        setOrderReferenceText(SalesRef.ToString)
        lblemailStatus.Text = Strings1.TransactionSaved
        ' Disabling btnPrintAll marks the order as saved. btnOK_Click and createAck read that
        ' state to tell a saved order from an unsaved one.
        setEnabledStatus(False)
        If chkAck.IsChecked = True Then
            ' Because the order is now saved, createAck writes the PDF under the real reference
            ' and logs it in the documents log.
            createAck()
            If chkAlwaysEmail.IsChecked = True Then emailUsingProgressBar()
        End If
        btnOK.Focus()
    End Sub
    Private Sub setEnabledStatus(ByVal status As Boolean)
        btnPrintAll.IsEnabled = status
        chkPayAll.IsEnabled = status
        txtAmountPaid.IsEnabled = status
        cmbDefaultShipMethod.IsEnabled = status
        cmbPayMethod.IsEnabled = status
    End Sub
    ''' <summary>
    ''' Commits both tables before sending them. The ship-to AddressID is read from dtToAdr at
    ''' adrShipTo, which validateAddresses has already checked is not -1. A failure is logged and
    ''' returns 0.
    ''' </summary>
    Private Function saveSalesOrderLines() As Integer
        Dim recordsToTable As Integer = 0
        Dim IS1 As gartara.ISales = Nothing
        Try
            m_dtLines.AcceptChanges()
            dtPayment.AcceptChanges()
            IS1 = ChannelFactoryS.CreateChannel
            recordsToTable = IS1.OrderLinesInsert(m_dtLines, dtPayment, m_AccountID, Convert.ToInt32(Me.dtToAdr.Rows(adrShipTo)("AddressID")), Convert.ToInt32(Me.cmbDefaultShipMethod.SelectedValue), Me.txtCustomerReference.Text, SalesRef, DateReq, Me.cmbOrderPolicy.SelectedIndex, m_CurrencyID, m_ConversionRate, m_spDiscountPercentage, m_spDiscID, m_VoucherValue, m_VoucherID, My.Settings.UserID, m_UserS)
            CType(IS1, ICommunicationObject).Close()
        Catch ex As Exception
            If IS1 IsNot Nothing Then CType(IS1, ICommunicationObject).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToSaveTransaction(Title), ex, False)
            recordsToTable = 0
        End Try

        Return recordsToTable
    End Function
    ''' <summary>
    ''' While the order is unsaved (btnPrintAll still enabled), closing asks for confirmation.
    ''' Cancel keeps the dialog open.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If Me.btnPrintAll.IsEnabled = True Then
            Dim dr As MessageBoxResult
            dr = MessageBox.Show("Order not saved. Exit Anyway? ", Me.Title, MessageBoxButton.OKCancel)
            If dr = MessageBoxResult.Cancel Then Exit Sub
        End If
        Me.DialogResult = True
    End Sub

    ''' <summary>
    ''' Enter records the typed amount with the selected pay method. Nothing happens while no method
    ''' is selected, which is the state after every recorded payment.
    ''' </summary>
    Private Sub txtAmountPaid_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Return Then
            If Me.cmbPayMethod.SelectedIndex < 0 Then Exit Sub
            Dim drv As DataRowView = CType(cmbPayMethod.SelectedItem, DataRowView)
            enterPayment(CInt(cmbPayMethod.SelectedValue), CStr(drv("Code")), CStr(drv("CodeName")))
            e.Handled = True
            txtAmountPaid.Focus()
        End If

    End Sub
    ''' <summary>
    ''' Fills in the full remaining amount and records it. With a total of 215 and 100 already paid,
    ''' 115.00 is entered.
    ''' </summary>
    Private Sub chkPayAll_Click(sender As Object, e As RoutedEventArgs)
        If Me.chkPayAll.IsChecked = True Then
            If Me.cmbPayMethod.SelectedIndex < 0 Then Exit Sub
            Me.txtAmountPaid.Text = Convert.ToDecimal(m_decTotalInvoiceValue - getAmountPaid()).ToString("N2")
            Dim drv As DataRowView = CType(cmbPayMethod.SelectedItem, DataRowView)
            enterPayment(CInt(cmbPayMethod.SelectedValue), CStr(drv("Code")), CStr(drv("CodeName")))
        End If
    End Sub

    ''' <summary>
    ''' Parses the amount, then compares paid + new against the total, both rounded to 2 decimals.
    ''' With a total of 100 and 60 paid, 40 is accepted and 40.01 is rejected. An accepted payment
    ''' goes to the top of dtPayment and the totals are recomputed.
    ''' </summary>
    Private Function enterPayment(ByVal trnTypeID As Integer, ByVal Code As String, ByVal CodeName As String) As Boolean
        txtAmountPaid.Background = Media.Brushes.White
        Dim decPaid As Decimal = 0
        If Not verifyDecimal.valid(txtAmountPaid.Text, decPaid) Then
            txtAmountPaid.ToolTip = "Payment must be a value"
            txtAmountPaid.Background = Media.Brushes.Yellow
            Return False
        End If
        'if exceeds remaining
        If Decimal.Round(getAmountPaid() + decPaid, 2) - Decimal.Round(m_decTotalInvoiceValue, 2) > 0 Then
            MessageBox.Show("Pay value greater than Remaining", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        Dim dtRow As DataRow = Me.dtPayment.NewRow
        dtRow("CodeID") = trnTypeID
        dtRow("Code") = Code
        dtRow("CodeName") = CodeName
        dtRow("Paid") = decPaid
        dtPayment.Rows.InsertAt(dtRow, 0)
        dtPayment.AcceptChanges()
        ' Clearing the method forces a fresh choice before the next payment, and selecting the
        ' first payment row shows the one just added.
        Me.cmbPayMethod.SelectedIndex = -1
        Me.cmbPayments.SelectedIndex = 0
        Me.txtAmountPaid.Text = Convert.ToDecimal(0).ToString("N2")
        setOrderTotals()
        Return True
    End Function
    ''' <summary>
    ''' Sum of all payment rows. No rows gives 0.
    ''' </summary>
    Private Function getAmountPaid() As Decimal
        Dim decPaid As Decimal = 0
        For ix = 0 To dtPayment.Rows.Count - 1
            decPaid += dtPayment.Rows(ix)("Paid")
        Next
        Return decPaid
    End Function

    ''' <summary>
    ''' Builds code, symbol and amount for each payment, separated by two spaces, newest first
    ''' because payments are inserted at the top.
    ''' </summary>
    Private Function getPaymentstring() As String
        Dim paystring As String = ""

        For ix = 0 To dtPayment.Rows.Count - 1
            paystring = paystring + dtPayment.Rows(ix)("Code") + " " + m_currencySymbol + Convert.ToDecimal(dtPayment.Rows(ix)("Paid")).ToString("N2") + "  "

        Next
        Return paystring
    End Function
#Region "other buttons and comboboxes"

    ''' <summary>
    ''' Checks ship-to, then invoice, then purchasing (only when mailDirect is true), then refreshes
    ''' and checks the company address. When always-email is checked it also validates both email
    ''' addresses without sending, whatever mailDirect says.
    ''' </summary>
    Private Function validateAddresses(ByVal mailDirect As Boolean) As Boolean
        If adrShipTo = -1 Then
            MessageBox.Show(Addresses.ToAddressNoFound(m_AccountName, ReportEnums.AddressTypes.dispatch), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        If adrInv = -1 Then
            MessageBox.Show(Addresses.ToAddressNoFound(m_AccountName, ReportEnums.AddressTypes.invoice), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        If adrPur = -1 And mailDirect = True Then
            MessageBox.Show(Addresses.ToAddressNoFound(m_AccountName, ReportEnums.AddressTypes.purchasing), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        setCompanyAddressIndex1()
        If adrFrm = -1 Then
            MessageBox.Show(Addresses.FromAddressNoFound(ReportEnums.AddressTypes.company), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        If chkAlwaysEmail.IsChecked = True Then eMailSend(False)
        Return True
    End Function
    ''' <summary>
    ''' Reloads from the cache only when the table is empty. btnModifyCompanyDispatchAddress_MouseUp
    ''' empties it after an edit so the next validation reloads it.
    ''' </summary>
    Private Sub setCompanyAddressIndex1()
        If dtCmpAdr.Rows.Count = 0 Then 'from cache
            dtCmpAdr = AttributeCache.CompanyAddresses
        End If
        adrFrm = Addresses.getIndex(dtCmpAdr, ReportEnums.AddressTypes.company)
    End Sub
    ''' <summary>
    ''' Reloads the customer addresses from the database and rebuilds adrPur, the invoice display
    ''' and the ship-to selection. adrInv is passed to Addresses.ReadType, and no other code in this
    ''' class assigns it. Errors are logged and return False.
    ''' </summary>
    Private Function loadAddress() As Boolean
        Try
            dtToAdr = Addresses.loadAddressNoCacheDB(ReportEnums.Source.Customer, m_AccountID)

            adrPur = Addresses.getIndex(dtToAdr, ReportEnums.AddressTypes.purchasing)

            Addresses.ReadType(txtAddress1, dtToAdr, m_AccountName, True, adrInv, ReportEnums.AddressTypes.invoice)

            ' Stops the ship-address handler while the shipping combobox is refilled and
            ' preselected.
            lf = 0
            adrShipTo = Addresses.ShippingSetup(txtAddress2, cmbAddressIndexShip, dtToAdr, m_AccountName, True)
            ' A caller-supplied ship address overrides the default from ShippingSetup, both in the
            ' displayed text and in the combobox.
            If m_InitialShipAddressID > 0 Then
                Addresses.ReadAddressID(txtAddress2, dtToAdr, m_AccountName, True, adrShipTo, m_InitialShipAddressID)
                cmbAddressIndexShip.SelectedValue = m_InitialShipAddressID
            End If
            lf = 1
        Catch ex As Exception
            Dim strError = Title & " ,  Error - unable to load address   "
            ErrorLog.WriteMsg(strError, ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Finds the dtToAdr row whose AddressID matches the chosen item and makes it the ship-to
    ''' address. If no row matches, adrShipTo stays unchanged.
    ''' </summary>
    Private Sub cmbAddressIndexShip_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then
            e.Handled = True
            Exit Sub
        End If
        If e.AddedItems.Count > 0 Then
            Dim drv As DataRowView = CType(e.AddedItems(0), DataRowView)
            For ix = 0 To dtToAdr.Rows.Count - 1
                If Convert.ToInt32(dtToAdr.Rows(ix)("AddressID")) = Convert.ToInt32(drv("AddressID")) Then
                    adrShipTo = ix
                    Addresses.ReadIndex(Me.txtAddress2, dtToAdr, "", True, adrShipTo)
                    Exit For
                End If
            Next
        End If
        e.Handled = True
    End Sub
    ''' <summary>
    ''' The editor gets a copy of the address table, so its edits do not touch dtToAdr. After an
    ''' update the addresses are reloaded and the address ID the editor returns is selected.
    ''' </summary>
    Private Sub btnModifyShipTo_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim dlg As New AddressEditWindow
        dlg.Top = ((SystemParameters.PrimaryScreenHeight - dlg.Height) / 2)
        dlg.Left = ((SystemParameters.PrimaryScreenWidth - dlg.Width) / 2)
        dlg.AdrIndex = adrShipTo
        dlg.m_AccountID = m_AccountID
        dlg.m_AccountName = m_AccountName
        dlg.EntityType = ReportEnums.Source.Customer
        dlg.TypeID = ReportEnums.AddressTypes.dispatch
        dlg.dtAddresses = dtToAdr.Copy
        If dlg.ShowDialog = True Then
            If dlg.isUpdated = True Then
                Me.dtToAdr.Clear()
                loadAddress()
                cmbAddressIndexShip.SelectedValue = dlg.m_AddressID
            End If
        End If
    End Sub
    ''' <summary>
    ''' Remembers the current ship-to address ID, because loadAddress resets the shipping combobox,
    ''' and selects it again after the reload.
    ''' </summary>
    Private Sub btnModifyInvoice_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim dlg As New AddressEditWindow
        Dim AddressID As Integer
        dlg.Top = ((SystemParameters.PrimaryScreenHeight - dlg.Height) / 2)
        dlg.Left = ((SystemParameters.PrimaryScreenWidth - dlg.Width) / 2)
        dlg.AdrIndex = adrInv
        dlg.m_AccountID = m_AccountID
        dlg.m_AccountName = m_AccountName
        dlg.EntityType = ReportEnums.Source.Customer
        dlg.TypeID = ReportEnums.AddressTypes.invoice
        dlg.dtAddresses = dtToAdr.Copy
        If dlg.ShowDialog = True Then
            If dlg.isUpdated = True Then
                AddressID = Convert.ToInt32(cmbAddressIndexShip.SelectedValue)
                dtToAdr.Clear()
                loadAddress()
                cmbAddressIndexShip.SelectedValue = AddressID
            End If
        End If
    End Sub
    ''' <summary>
    ''' Edits the company address with the company account settings. After an update it only empties
    ''' dtCmpAdr, and setCompanyAddressIndex1 refills it from the cache at the next validation.
    ''' </summary>
    Private Sub btnModifyCompanyDispatchAddress_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim ds As New AddressEditWindow
        ds.Top = ((SystemParameters.PrimaryScreenHeight - ds.Height) / 2)
        ds.Left = ((SystemParameters.PrimaryScreenWidth - ds.Width) / 2)
        ds.AdrIndex = adrFrm
        ds.m_AccountID = My.Settings.AccountID
        ds.m_AccountName = My.Settings.AccountName
        ds.EntityType = ReportEnums.Source.Company
        ds.TypeID = ReportEnums.AddressTypes.company
        ds.dtAddresses = dtCmpAdr.Copy
        If ds.ShowDialog = True Then
            If ds.isUpdated = True Then
                dtCmpAdr.Clear()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same reload pattern as the invoice edit, but for the purchasing address, which eMailSend
    ''' uses as the recipient.
    ''' </summary>
    Private Sub runNavigateCustomerPurchasingAddressMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim dlg As New AddressEditWindow
        Dim AddressID As Integer
        dlg.Top = ((SystemParameters.PrimaryScreenHeight - dlg.Height) / 2)
        dlg.Left = ((SystemParameters.PrimaryScreenWidth - dlg.Width) / 2)
        dlg.AdrIndex = adrPur
        dlg.m_AccountID = m_AccountID
        dlg.m_AccountName = m_AccountName
        dlg.EntityType = ReportEnums.Source.Customer
        dlg.TypeID = ReportEnums.AddressTypes.purchasing
        dlg.dtAddresses = dtToAdr.Copy
        If dlg.ShowDialog = True Then
            If dlg.isUpdated = True Then
                AddressID = Convert.ToInt32(cmbAddressIndexShip.SelectedValue)
                dtToAdr.Clear()
                loadAddress()
                cmbAddressIndexShip.SelectedValue = AddressID
            End If
        End If

    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim tb As TextBlock = DirectCast(e.Source, TextBlock)
        tb.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim tb As TextBlock = DirectCast(e.Source, TextBlock)
        tb.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Opens the last PDF by starting a process on its path. Start failures are ignored.
    ''' </summary>
    Private Sub MouseUp_HyperLinkPDF(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If My.Computer.FileSystem.FileExists(fullPath) = False Then
            MessageBox.Show("File not found", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Try
            Dim myProcess As New Process
            Dim PDFProcessInfo As New ProcessStartInfo(fullPath)
            myProcess.StartInfo = PDFProcessInfo
            myProcess.Start()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Marks the event as handled so the order-status change does not bubble further.
    ''' </summary>
    Private Sub cmbOrderStatusSelect_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

#End Region
#Region "Need to run check address before these"
    ''' <summary>
    ''' Writes the acknowledgement without saving. Address checks run first because the PDF reads
    ''' the company, invoice and ship-to address rows.
    ''' </summary>
    Private Sub cmdAck_Click(sender As Object, e As RoutedEventArgs) Handles cmdAck.Click
        If validateAddresses(False) = False Then Exit Sub
        createAck()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' btnPrintAll is enabled only before saving, so an unsaved order produces a preview file and a
    ''' saved order produces the named, logged file.
    ''' </summary>
    Private Sub createAck()
        SaveAsPDF(btnPrintAll.IsEnabled)
    End Sub
    ''' <summary>
    ''' Choice 0 returns at once, leaving lines and specifications as they are. Choice 1 asks the
    ''' service for pending catalog data, and choice 2 for confirmed data plus a specification
    ''' table. The returned lines replace m_dtLines.
    ''' </summary>
    Private Function getDocPlus() As Boolean
        Dim IS1 As gartara.ISales = Nothing
        Try
            Dim catalogType As DocumentEnums.CatalogDisplay
            If cmbOrderStatusSelect.SelectedIndex = 0 Then
                catalogType = DocumentEnums.CatalogDisplay.PipeLine
                Return True
            ElseIf cmbOrderStatusSelect.SelectedIndex = 1 Then
                catalogType = DocumentEnums.CatalogDisplay.Pending
            Else
                catalogType = DocumentEnums.CatalogDisplay.Confirmed
            End If
            Me.Cursor = Cursors.Wait
            Dim dsQuote As DataSet
            IS1 = ChannelFactoryS.CreateChannel
            ' The service result is copied, and m_dtLines and dtSpec take their own table copies
            ' from it.
            dsQuote = IS1.QuotationAddToDoc(m_dtLines, catalogType, My.Settings.UserID, m_UserS).Copy
            CType(IS1, ICommunicationObject).Close()
            Me.m_dtLines = dsQuote.Tables(0).Copy
            If cmbOrderStatusSelect.SelectedIndex = 2 Then
                dtSpec = dsQuote.Tables(1).Copy
            Else
                dtSpec.Clear()
            End If
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            If IS1 IsNot Nothing Then CType(IS1, ICommunicationObject).Abort()
            Dim strError = Title & " , Error  - unable to get DocPlus   "
            ErrorLog.WriteMsg(strError, ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Builds a multi-page PDF: a header box with addresses, a line table split across pages, a
    ''' totals block, and a footer on each page. It then writes the file to filepath. The result of
    ''' getDocPlus is not checked, so the lines held at that point are laid out.
    ''' </summary>
    Private Function SaveAsPDF(ByVal isPreview As Boolean) As Boolean
        Try
            getDocPlus()

            ' The name is account, document label and reference joined with underscores, with
            ' white space stripped. A preview later replaces the whole name with the lower-case
            ' preview text.
            Dim FileName As String = Strings2.StripWhiteSpace(Strings2.StandardFileName(m_AccountName)) & "_" & Strings2.StripWhiteSpace(CLabels.SalesOrderAcknowledgmentPDF) & "_" & SalesRef
            Dim pdfDoc As New Document
            pdfDoc.Options.Compress = True
            pdfDoc.Options.Encode = True
            pdfDoc.Info.Title = Me.Title
            pdfDoc.Info.Author = My.Settings.AccountName
            pdfDoc.Info.Creator = My.Settings.AccountName
            ' The title is 14 pt and the company name 9 pt. Headings, cells and totals are 7 pt,
            ' with bold for the amount due and gray italic for catalog labels.
            Dim pagestyle24 As New Style
            pagestyle24.Font = New System.Drawing.Font("Arial", 14, System.Drawing.FontStyle.Regular)
            pagestyle24.Brush = New SolidBrush(System.Drawing.Color.Black)
            Dim pagestyle14 As New Style
            pagestyle14.Font = New System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Regular)
            pagestyle14.Brush = New SolidBrush(System.Drawing.Color.Black)
            Dim Headingstyle As New Style
            Headingstyle.Font = New System.Drawing.Font("Arial", 7)
            Headingstyle.Brush = New SolidBrush(Color.Black)
            Dim Footingstyle As New Style
            Footingstyle.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Bold)
            Footingstyle.Brush = New SolidBrush(Color.Black)
            Dim ItalicFooting As New Style
            ItalicFooting.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Italic)
            ItalicFooting.Brush = New SolidBrush(Color.Black)
            Dim ItalicHeading As New Style
            ItalicHeading.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Italic)
            ItalicHeading.Brush = New SolidBrush(Color.Gray)
            Dim ITemStyle7 As New Style
            ITemStyle7.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular)
            ITemStyle7.Brush = New SolidBrush(Color.Black)
            Dim Table2 As Table.Table = Nothing
            Dim Tablerow As Table.Row = Nothing
            Dim Tablecell As Table.Cell = Nothing
            Dim tx1 As Layout.Text.Text = Nothing
            Dim ix As Integer
            ' The first page starts with a light rounded header box from y 25 to y 205 across the
            ' 570-point content width.
            Dim pdfPage As Page = pdfDoc.Pages.AddPage
            pdfPage.Graphics.Brush = New SolidBrush(Color.FromArgb(250, 250, 250))
            pdfPage.Graphics.Pen = New Pen(System.Drawing.Color.Gray)
            pdfPage.Graphics.DrawRoundRect(20, 25, 570, 180, 5, 5)

            tx1 = New Layout.Text.Text
            tx1.Interval = 2.0F
            tx1.AddContent(CLabels.SalesOrderAcknowledgmentPDF & vbCr, pagestyle24)
            'logo
            Dim arrLogo() As Byte = AttributeCache.CompanyLogo
            If Not arrLogo Is Nothing Then
                Dim ms As New IO.MemoryStream(arrLogo)
                ms.Position = 0
                Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                pdfPage.Graphics.DrawImage(img, 100, 385, 50, img.Width, img.Height)
            End If
            tx1.AddContent(vbCr, pagestyle14)
            tx1.AddContent(My.Settings.AccountName & vbCr, pagestyle14)
            tx1.Style = Headingstyle
            ' Reads dtCmpAdr at adrFrm, so setCompanyAddressIndex1 must have run. Both callers of
            ' createAck validate addresses first.
            tx1.AddContent(Addresses.AddressString(dtCmpAdr, "", adrFrm, False).Trim & vbCr)
            tx1.AddContent(vbCr)
            tx1.Width = 570
            tx1.Measure(pdfPage.Graphics)
            tx1.Spacings.Bottom = 10.0F
            tx1.Left = 30.0F
            tx1.Top = 50.0F
            tx1.Draw(pdfPage.Graphics)
            pdfPage.Graphics.Font = New System.Drawing.Font("Arial", 7)
            pdfPage.Graphics.Brush = New SolidBrush(System.Drawing.Color.Black)

            ' Reference fields sit at y 180 and 190, with labels at x 30 and 312 and values 60
            ' points to the right.
            pdfPage.Graphics.DrawString(30, 180, "Customer PO: ")
            pdfPage.Graphics.DrawString(90, 180, Me.txtCustomerReference.Text)
            pdfPage.Graphics.DrawString(30, 190, "Our Reference: ")
            pdfPage.Graphics.DrawString(90, 190, SalesRef)

            pdfPage.Graphics.DrawString(312, 180, "Date Required: ")
            pdfPage.Graphics.DrawString(372, 180, Me.DateReq.ToString(settings.getDisplayDateformat))
            pdfPage.Graphics.DrawString(312, 190, Me.lblShipMethod.Text & ": ")
            ' Reads the ship method name by combobox index, the same index rule getShippingCharge
            ' relies on.
            pdfPage.Graphics.DrawString(372, 190, Functions1.ShipMethods.Rows(Me.cmbDefaultShipMethod.SelectedIndex)("ShipMethod").ToString)

            'invoice
            pdfPage.Graphics.DrawRoundRect(20, 205, 282.5, 115, 5, 5)
            ' The invoice box fills the left half (x 20 to 302.5) and the ship-to box the right
            ' half, both 115 tall from y 205, with text inset by 10.
            tx1 = New Layout.Text.Text
            tx1.Interval = 2.0F
            tx1.Style = Headingstyle
            tx1.AddContent(lblInvoiceAdr.Text & "  (" & m_AccountID.ToString & ")", ItalicFooting)
            tx1.AddContent(vbCr)
            tx1.AddContent(Addresses.AddressString(dtToAdr, m_AccountName, adrInv, False).Trim & vbCr, Headingstyle)
            tx1.AddContent(vbCr)
            tx1.Spacings.Bottom = 10.0F
            tx1.Alignment = TextAlignment.Left
            tx1.Width = 280
            tx1.Measure(pdfPage.Graphics)
            tx1.Left = 30.0F
            tx1.Top = 215.0F
            tx1.Draw(pdfPage.Graphics)
            'shipping
            pdfPage.Graphics.DrawRoundRect(302.5, 205, 287.5, 115, 5, 5)
            tx1 = New Layout.Text.Text
            tx1.Interval = 2.0F
            tx1.Style = Headingstyle
            tx1.AddContent(lblShippingAdr.Text, ItalicFooting)
            tx1.AddContent(vbCr)
            tx1.AddContent(Addresses.AddressString(dtToAdr, m_AccountName, adrShipTo, False).Trim & vbCr, Headingstyle)
            tx1.AddContent(vbCr)
            tx1.Spacings.Bottom = 10.0F
            tx1.Alignment = TextAlignment.Left
            tx1.Width = 280
            tx1.Measure(pdfPage.Graphics)
            tx1.Left = 312.5F
            tx1.Top = 215.0F
            tx1.Draw(pdfPage.Graphics)

            ' The contract column appears only when some line has a non-empty ContractNo.
            Dim hasSubCode As Boolean = False
            For lineNo = 0 To m_dtLines.Rows.Count - 1
                If m_dtLines.Rows(lineNo)("ContractNo").ToString <> "" Then
                    hasSubCode = True
                    Exit For
                End If
            Next
            ' The discount column appears only when some line gives a discount above 0.
            Dim hasDiscount As Boolean = False
            If getDiscount() > 0 Then hasDiscount = True
            ' The first table starts at 322.5, below the address boxes. Tables on continuation
            ' pages start at 50.
            Dim bFirst As Boolean = True
            Dim pageHeight As Single = pdfPage.Height
            Dim CheckTable As Boolean = True
            ix = 0
            Dim ID As String = ""
            ' Each page gets its own table with a heading row. Each line is added, the table is
            ' measured, and if it no longer fits, the line is taken out, the table is drawn, a
            ' page is added, and ix is stepped back so the same line is tried again on the new
            ' page.
            For ix = 0 To m_dtLines.Rows.Count - 1

                If CheckTable = True Then
                    Table2 = New Table.Table
                    Table2.Borders = New Borders(0.5F, System.Drawing.Color.Gray, Drawing2D.DashStyle.Solid)
                    Table2.CellPaddings = New Paddings(3.0F)
                    Table2.CellBorders = New Borders(0.5F, System.Drawing.Color.Gray, Drawing2D.DashStyle.Solid)
                    Table2.Left = 20.0F
                    If bFirst = True Then
                        Table2.Top = 322.5F
                        bFirst = False
                    Else
                        Table2.Top = 50.0F
                    End If

                    ' Heading widths in percent are 9, 15, optional 9, 5, 8, optional 5, 7 and 8.
                    ' The data row below must add the same optional cells so the columns line up.
                    Tablerow = Table2.AddRow
                    Tablecell = Tablerow.AddCell
                    Tablecell.WidthPercentage = 9.0F

                    Tablecell.BackColor = Color.FromArgb(250, 250, 250)
                    tx1 = Tablecell.AddText
                    tx1.Style = Headingstyle
                    tx1.AddContent("ItemNumber")
                    Tablecell.VerticalAlignment = VerticalAlignment.Top
                    Tablecell = Tablerow.AddCell
                    Tablecell.WidthPercentage = 15.0F
                    Tablecell.BackColor = Color.FromArgb(250, 250, 250)
                    tx1 = Tablecell.AddText
                    tx1.Style = Headingstyle
                    tx1.AddContent("Description")
                    Tablecell.VerticalAlignment = VerticalAlignment.Top

                    If hasSubCode = True Then
                        Tablecell = Tablerow.AddCell
                        Tablecell.WidthPercentage = 9.0F
                        Tablecell.BackColor = Color.FromArgb(250, 250, 250)
                        tx1 = Tablecell.AddText
                        tx1.Style = Headingstyle
                        tx1.AddContent("ContractNo")
                        Tablecell.VerticalAlignment = VerticalAlignment.Top
                    End If
                    Tablecell = Tablerow.AddCell
                    Tablecell.WidthPercentage = 5.0F
                    Tablecell.BackColor = Color.FromArgb(250, 250, 250)
                    tx1 = Tablecell.AddText
                    tx1.Style = Headingstyle
                    tx1.AddContent("Quantity")
                    Tablecell.VerticalAlignment = VerticalAlignment.Top
                    Tablecell = Tablerow.AddCell
                    Tablecell.WidthPercentage = 8.0F
                    Tablecell.BackColor = Color.FromArgb(250, 250, 250)
                    tx1 = Tablecell.AddText
                    tx1.Style = Headingstyle
                    tx1.AddContent("Unit Price")
                    Tablecell.VerticalAlignment = VerticalAlignment.Top
                    If hasDiscount = True Then
                        Tablecell = Tablerow.AddCell
                        Tablecell.WidthPercentage = 5.0F
                        Tablecell.BackColor = Color.FromArgb(250, 250, 250)
                        tx1 = Tablecell.AddText
                        tx1.Style = Headingstyle
                        tx1.AddContent("Disc (%)")
                        Tablecell.VerticalAlignment = VerticalAlignment.Top
                    End If
                    Tablecell = Tablerow.AddCell
                    Tablecell.WidthPercentage = 7.0F
                    Tablecell.BackColor = Color.FromArgb(250, 250, 250)
                    tx1 = Tablecell.AddText
                    tx1.Style = Headingstyle
                    tx1.AddContent("Unit")
                    Tablecell.VerticalAlignment = VerticalAlignment.Top
                    tx1.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
                    Tablecell = Tablerow.AddCell
                    Tablecell.WidthPercentage = 8.0F
                    Tablecell.BackColor = Color.FromArgb(250, 250, 250)
                    tx1 = Tablecell.AddText
                    tx1.Style = Headingstyle
                    tx1.AddContent("Line Total")
                    Tablecell.VerticalAlignment = VerticalAlignment.Top
                    CheckTable = False
                End If

                ' The data cells mirror the heading cells one for one, including both optional
                ' columns.
                Tablerow = Table2.AddRow
                Tablecell = Tablerow.AddCell
                Tablecell.WidthPercentage = 9.0F
                Tablecell.BackColor = Color.White
                tx1 = Tablecell.AddText
                tx1.Style = Headingstyle
                tx1.AddContent(m_dtLines.Rows(ix)("ItemNumber").ToString)
                tx1.Alignment = TextAlignment.Left

                Tablecell = Tablerow.AddCell
                Tablecell.WidthPercentage = 15.0F
                Tablecell.BackColor = Color.White
                tx1 = Tablecell.AddText
                tx1.Style = Headingstyle
                tx1.AddContent(m_dtLines.Rows(ix)("Description").ToString)
                tx1.Alignment = TextAlignment.Left
                If hasSubCode = True Then
                    Tablecell = Tablerow.AddCell
                    Tablecell.WidthPercentage = 9.0F
                    Tablecell.BackColor = Color.White
                    tx1 = Tablecell.AddText
                    tx1.Style = Headingstyle
                    tx1.AddContent(m_dtLines.Rows(ix)("ContractNo").ToString)
                    tx1.Alignment = TextAlignment.Left
                End If
                Tablecell = Tablerow.AddCell
                Tablecell.WidthPercentage = 5.0F
                Tablecell.BackColor = Color.White
                tx1 = Tablecell.AddText
                tx1.Style = Headingstyle
                tx1.AddContent(m_dtLines.Rows(ix)("Quantity").ToString)
                tx1.Alignment = TextAlignment.Center
                Tablecell = Tablerow.AddCell
                Tablecell.WidthPercentage = 8.0F
                Tablecell.BackColor = Color.White
                tx1 = Tablecell.AddText
                tx1.Style = Headingstyle
                tx1.AddContent(Convert.ToDecimal(m_dtLines.Rows(ix)("UnitPrice")).ToString("N2"))
                tx1.Alignment = TextAlignment.Right
                If hasDiscount = True Then
                    Tablecell = Tablerow.AddCell
                    Tablecell.WidthPercentage = 5.0F
                    Tablecell.BackColor = Color.White
                    tx1 = Tablecell.AddText
                    tx1.Style = Headingstyle
                    tx1.AddContent(Convert.ToDecimal(m_dtLines.Rows(ix)("ItemDiscount")).ToString("N2"))
                    tx1.Alignment = TextAlignment.Right
                End If
                Tablecell = Tablerow.AddCell
                Tablecell.WidthPercentage = 7.0F
                Tablecell.BackColor = Color.White
                tx1 = Tablecell.AddText
                tx1.Style = Headingstyle
                tx1.AddContent(m_dtLines.Rows(ix)("Unit").ToString)
                tx1.Alignment = TextAlignment.Center
                Tablecell = Tablerow.AddCell
                Tablecell.WidthPercentage = 8.0F
                Tablecell.BackColor = Color.White
                tx1 = Tablecell.AddText
                tx1.Style = Headingstyle
                ' Line total is quantity × price × (1 − discount/100). Four units at 25.00 with
                ' 10% discount give 90.00.
                tx1.AddContent(Convert.ToDecimal(Convert.ToDecimal(m_dtLines.Rows(ix)("Quantity")) * Convert.ToDecimal(m_dtLines.Rows(ix)("UnitPrice")) * (1D - (Convert.ToDecimal(m_dtLines.Rows(ix)("ItemDiscount")) / 100))).ToString("N2"))
                tx1.Alignment = TextAlignment.Right
                ' For the pending and confirmed choices a full-width catalog row follows each
                ' line. Blank lines leave space below it: four for pending, two before the
                ' specification bullets for confirmed.
                If cmbOrderStatusSelect.SelectedIndex > 0 Then
                    Tablerow = Table2.AddRow
                    Tablecell = Tablerow.AddCell
                    Tablecell.WidthPercentage = 100.0F
                    Tablecell.BackColor = Color.White
                    tx1 = Tablecell.AddText
                    tx1.Style = ItalicHeading
                    tx1.AddContent("catalog: ")
                    tx1.Style = Headingstyle
                    tx1.AddContent(m_dtLines.Rows(ix)("Catalog").ToString)
                    tx1.Alignment = TextAlignment.Left
                    'this si to allow spaces for specifications
                    If cmbOrderStatusSelect.SelectedIndex = 1 Then
                        tx1.AddContent(vbCr)
                        tx1.AddContent(vbCr)
                        tx1.AddContent(vbCr)
                        tx1.AddContent(vbCr)
                    Else
                        tx1.AddContent(vbCr)
                        tx1.AddContent(vbCr)
                    End If

                End If
                ' Copies the specification rows for this ItemNumber and adds each as an indented
                ' bullet line in the catalog cell.
                If cmbOrderStatusSelect.SelectedIndex = 2 Then
                    Dim dtNew As DataTable = dtSpec.Clone
                    For Each dw In dtSpec.Rows
                        If dw.item("ItemNumber").ToString = m_dtLines.Rows(ix)("ItemNumber").ToString Then
                            dtNew.ImportRow(dw)
                        End If
                    Next
                    For i = 0 To dtNew.Rows.Count - 1
                        tx1.AddContent("  " & Chr(149) & "  " & dtNew.Rows(i)("LineDescription").ToString & vbCr)
                        tx1.Alignment = TextAlignment.Left
                    Next
                    tx1.AddContent(vbCr)
                    tx1.AddContent(vbCr)
                End If

                ' Dropping the layout and measuring again gives the table height with the row just
                ' added, which the overflow check needs.
                Table2.DropLayout()
                Table2.Width = 570.0F
                Table2.Measure(pdfPage.Graphics)

                ' With a page height of 800, a table at 322.5 that measures 430 reaches 802.5 >
                ' 800, so the line moves on. One row is removed, or two when a catalog row was
                ' added for it.
                If Table2.Top + Table2.Height + 50 > pageHeight Then
                    ix -= 1
                    Table2.Rows.Remove(Table2.Rows.Size - 1)
                    If cmbOrderStatusSelect.SelectedIndex > 0 Then Table2.Rows.Remove(Table2.Rows.Size - 1)
                    Table2.DropLayout()
                    Table2.Width = 570.0F
                    Table2.Measure(pdfPage.Graphics)
                    Table2.Draw(pdfPage.Graphics)

                    pdfPage = pdfDoc.Pages.AddPage
                    CheckTable = True
                    ' Adds the continuation header, and CheckTable makes the next pass start a new
                    ' table with headings.
                    pdfFunctions.StandardHeaderContinuation(tx1, CLabels.SalesOrderAcknowledgmentPDF, SalesRef, pdfPage)
                End If


            Next

            ' Draws the last table. The totals start 5 points below it.
            Table2.Draw(pdfPage.Graphics)
            Dim Vspace As Single = Table2.Top + Table2.Height + 5
            'this check is if the rows fit but not the discount footer
            If Vspace + 130 > pageHeight Then
                pdfPage = pdfDoc.Pages.AddPage
                Vspace = 50
                pdfFunctions.StandardHeaderContinuation(tx1, CLabels.SalesOrderAcknowledgmentPDF, SalesRef, pdfPage)
            End If

            ' Labels sit in an 80-wide column at page width − 180, and values are right-aligned in
            ' a 70-wide column at page width − 100. The discount and voucher rows are added under
            ' the same conditions in both columns so the two columns stay in step.
            tx1 = New Layout.Text.Text
            tx1.Interval = 2.0F
            tx1.Style = Headingstyle
            tx1.AddContent("SubTotal:")
            tx1.AddContent(vbCr)
            If getDiscount() > 0 Then
                tx1.AddContent("Discount:")
                tx1.AddContent(vbCr)
            End If
            If m_VoucherValue > 0 Then
                tx1.AddContent("Voucher:")
                tx1.AddContent(vbCr)
            End If
            tx1.AddContent(CLabels.ShipCharge & ":")
            tx1.AddContent(vbCr)
            tx1.AddContent("Tax:")
            tx1.AddContent(vbCr)

            tx1.AddContent("Total:", Headingstyle)
            tx1.AddContent(vbCr)
            tx1.AddContent("Paid:", Headingstyle)
            tx1.AddContent(vbCr)
            tx1.AddContent("Amount Due:", Footingstyle)
            tx1.AddContent(vbCr)
            tx1.Spacings.Bottom = 10.0F
            tx1.Alignment = TextAlignment.Left
            tx1.Width = 80.0F
            tx1.Measure(pdfPage.Graphics)
            tx1.Left = pdfPage.Width - 180
            tx1.Top = Vspace
            tx1.Draw(pdfPage.Graphics)

            tx1 = New Layout.Text.Text
            tx1.Interval = 2.0F
            tx1.Style = Headingstyle
            tx1.AddContent(m_currencySymbol & getSubTotal.ToString("N2"))
            tx1.AddContent(vbCr)
            If getDiscount() > 0 Then
                tx1.AddContent(m_currencySymbol & (-getDiscount()).ToString("N2"))
                tx1.AddContent(vbCr)
            End If
            If m_VoucherValue > 0 Then
                tx1.AddContent(m_VoucherCode & ":  " & m_currencySymbol & (-m_VoucherValue).ToString("N2"))
                tx1.AddContent(vbCr)
            End If
            tx1.AddContent(m_currencySymbol & getShippingCharge.ToString("N2"))
            tx1.AddContent(vbCr)
            tx1.AddContent(m_currencySymbol & tfi.getTotalTax.ToString("N2"))
            tx1.AddContent(vbCr)
            ' Total and amount due are copied from the on-screen text, so they match the last
            ' setOrderTotals.
            tx1.AddContent(txtTotalInvoice.Text, Headingstyle)
            tx1.AddContent(vbCr)
            tx1.AddContent(m_currencySymbol & getAmountPaid.ToString("N2"), Headingstyle)
            tx1.AddContent(vbCr)
            tx1.AddContent(txtOnAccount.Text, Headingstyle)
            tx1.Spacings.Bottom = 10.0F
            tx1.Alignment = TextAlignment.Right
            tx1.Width = 70.0F
            tx1.Measure(pdfPage.Graphics) 'necessary before drawing
            tx1.Left = pdfPage.Width - 100
            tx1.Top = Vspace
            tx1.Draw(pdfPage.Graphics)
            pdfPage.Graphics.Brush = New SolidBrush(Color.Black)
            pdfPage.Graphics.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular)
            pdfPage.Graphics.Brush = New SolidBrush(System.Drawing.Color.Black)
            ' The taxable-code text and the payment summary go at the left, level with the totals
            ' block.
            pdfPage.Graphics.DrawString(25, Vspace, tfi.taxableCodesAsString)


            If getAmountPaid() > 0 Then
                pdfPage.Graphics.DrawString(25, Vspace + 10, "Paid:  " & getPaymentstring)
            End If

            pdfPage.Graphics.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular)
            pdfPage.Graphics.Brush = New SolidBrush(System.Drawing.Color.Black)
            'footer
            ix = 0
            ' Every page gets its footer with a 1-based page number, the page count and the line
            ' count. The graphics are flushed after each footer.
            Dim lastpage As Integer = pdfDoc.Pages.Content.Size
            While ix < lastpage
                pdfPage = pdfDoc.Pages.Content(ix)
                ix += 1
                pdfFunctions.StandFooter(tx1, ix, lastpage, pdfPage, m_dtLines.Rows.Count)
                pdfPage.Graphics.Flush()
            End While
            If isPreview = True Then FileName = Strings1.StatusPreview.ToLower
            ' A missing saved folder falls back to the default acknowledgement folder before the
            ' path is built.
            If My.Computer.FileSystem.DirectoryExists(filepath) = False Then
                filepath = filepaths.SalesAcknowledgements()
            End If
            fullPath = Me.filepath & "\" & FileName & ".pdf"
            ' FileMode.Create overwrites an existing file, so repeated previews replace the same
            ' preview file.
            Using stream As New IO.FileStream(fullPath, IO.FileMode.Create, IO.FileAccess.Write)
                pdfDoc.Generate(stream)
            End Using
            lblPDFfilename.Text = FileName & ".pdf"
            ' Only a saved order (btnPrintAll disabled) is added to the documents log.
            If btnPrintAll.IsEnabled = False Then UpdateFunctions.UpdateDocumentsLog(lblPDFfilename.Text, filepath, DocumentEnums.DocumentTypes.SalesAcknowledgement, DocumentEnums.DocumentSource.Sales, m_AccountID)
        Catch ex As Exception
            ' Errors are logged and give False. No message is shown.
            ErrorLog.WriteMsg(StringsE.UnableToGenerateDocument(Title), ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Requires a purchasing address, since the email goes to it, then sends with the progress bar.
    ''' </summary>
    Private Sub btneMail_Click(sender As Object, e As RoutedEventArgs)
        If validateAddresses(True) = False Then Exit Sub
        emailUsingProgressBar()
    End Sub

    ''' <summary>
    ''' Shows three steps 100 ms apart on the UI thread, then sends. The fourth increment is held at
    ''' the Maximum of 3 by the range control, and then the bar is hidden.
    ''' </summary>
    Private Sub emailUsingProgressBar()
        ProgressBar1.Visibility = Windows.Visibility.Visible
        ProgressBar1.IsIndeterminate = False
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = 3
        ProgressBar1.Value = 0
        For i = 0 To 2
            IncrementProgressBar()
            Thread.Sleep(100)
        Next
        eMailSend(True)
        IncrementProgressBar()
        ProgressBar1.Visibility = Windows.Visibility.Hidden
    End Sub
    ''' <summary>
    ''' Checks again that purchasing and company addresses exist and that both email addresses are
    ''' valid. With sendDocument false it stops after these checks. Otherwise it attaches the file
    ''' at fullPath and shows the status text that the emailer returns.
    ''' </summary>
    Private Sub eMailSend(sendDocument As Boolean)
        Dim idxpurchase As Integer = Me.adrPur
        Dim purchasingType As ReportEnums.AddressTypes = ReportEnums.AddressTypes.purchasing
        If idxpurchase = -1 Then
            MessageBox.Show(Addresses.ToAddressNoFound(m_AccountName, purchasingType), Me.Title, MessageBoxButton.OK)
            Exit Sub
        End If
        Dim idxCmp As Integer = adrFrm
        Dim companyType As ReportEnums.AddressTypes = ReportEnums.AddressTypes.company
        If idxCmp = -1 Then
            MessageBox.Show(Addresses.FromAddressNoFound(companyType), Me.Title, MessageBoxButton.OK)
            Exit Sub
        End If
        If emailer.ValidateEmail(dtCmpAdr.Rows(idxCmp)("eMail").ToString, companyType, dtToAdr.Rows(idxpurchase)("eMail").ToString, Me.m_AccountName, purchasingType) = False Then
            Exit Sub
        End If
        If sendDocument = True Then
            lblemailStatus.Text = Strings1.EmailStarted
            Thread.Sleep(100)
            lblemailStatus.Text = emailer.SetUpMessageAndSend(fullPath, Me.m_AccountName, Me.dtToAdr.Rows(idxpurchase)("Contact").ToString, Me.dtToAdr.Rows(idxpurchase)("eMail").ToString, CLabels.SalesOrderAcknowledgmentPDF, Me.dtCmpAdr.Rows(idxCmp)("Contact").ToString, dtCmpAdr.Rows(idxCmp)("eMail").ToString, dtCmpAdr.Rows(idxCmp)("TelNo").ToString)
        End If

    End Sub
    ''' <summary>
    ''' Folder for the PDFs. It is restored from the registry, changed through the folder browser,
    ''' and saved when the window unloads.
    ''' </summary>
    Private filepath As String = ""

    ''' <summary>
    ''' The browser starts in the current folder when it exists. A chosen folder replaces filepath
    ''' and its label.
    ''' </summary>
    Private Sub MouseUp_DocumentFilePath(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim dlg As New Forms.FolderBrowserDialog
        If My.Computer.FileSystem.DirectoryExists(filepath) = True Then
            dlg.SelectedPath = filepath
        End If
        If dlg.ShowDialog = Forms.DialogResult.OK Then
            filepath = dlg.SelectedPath
            lblpdfFilepath.Text = filepath
        End If

    End Sub
    ''' <summary>
    ''' Address checks run first because the receipt prints the company, invoice and ship-to
    ''' addresses.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        If validateAddresses(False) = False Then Exit Sub
        printSN(True)
    End Sub

    ''' <summary>
    ''' Stops when no printer is installed. The preview is sized to 65% of the primary screen, and
    ''' the document is printed only when the preview returns OK. Errors are logged and give False.
    ''' </summary>
    Private Function printSN(ByVal showDialog As Boolean) As Boolean
        Try
            If PrinterSettings.InstalledPrinters.Count <= 0 Then
                MsgBox("No installed printers found", vbOKOnly, Me.Title)
                Return False
            End If
            Dim oPD As New System.Drawing.Printing.PrintDocument  'set up the document to be printed
            AddHandler oPD.PrintPage, AddressOf PrintPage
            AddHandler oPD.BeginPrint, AddressOf BeginPrint
            Dim PPV As New EnhancedPrintPreviewDialog

            PPV.Width = Convert.ToInt32(Forms.Screen.PrimaryScreen.Bounds.Width * 0.65)
            PPV.Height = Convert.ToInt32(Forms.Screen.PrimaryScreen.Bounds.Height * 0.65)
            PPV.PrintPreviewControl.Zoom = 1 'this opens it fit to screen
            oPD.DocumentName = Me.Title
            oPD.DefaultPageSettings.Landscape = False
            oPD.PrinterSettings.Copies = 1
            PPV.Document = oPD 'assign the document to the preview object
            Dim dr As Forms.DialogResult = PPV.ShowDialog() 'if ok clicked print to default printer
            If dr = Forms.DialogResult.OK Then
                oPD.Print()
            End If

            Return True
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Title), ex, False)
            Return False
        End Try
    End Function
    '
    Private lp As Integer
    ''' <summary>
    ''' Counts pages drawn in the current print run. 0 selects the full first-page header, and the
    ''' value goes to the footer as the page number.
    ''' </summary>
    Private pc As Integer = 0
    ''' <summary>
    ''' 0 until the first page computes it with the page-count helper. It is then passed to every
    ''' footer of the run.
    ''' </summary>
    Private pt As Integer = 0
    Private Sub BeginPrint(sender As Object, e As System.Drawing.Printing.PrintEventArgs)
        lp = 0
        pc = 0
        pt = 0
    End Sub
    ''' <summary>
    ''' Draws one page per call. lp carries the next line across calls, and HasMorePages asks for
    ''' another call. With any required address index at -1, nothing is drawn and printing ends.
    ''' </summary>
    Private Sub PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)
        If adrFrm = -1 Then Exit Sub
        If adrInv = -1 Then Exit Sub
        If adrShipTo = -1 Then Exit Sub
        Dim fontArial14 As System.Drawing.Font = New System.Drawing.Font("Arial", 14, System.Drawing.FontStyle.Regular)
        Dim fontArial10 As System.Drawing.Font = New System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Regular)
        Dim fontArial8Ref As System.Drawing.Font = New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Regular)
        Dim fontArial8Regular As System.Drawing.Font = New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Regular)
        Dim fontArial8 As System.Drawing.Font = New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Regular)
        Dim fontArial8Ital As System.Drawing.Font = New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Italic)
        Dim fontArial8Bold As System.Drawing.Font = New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Bold)
        Dim widthInt As Integer
        Dim fltLeft, fltTop As Single
        fltLeft = e.MarginBounds.Left
        fltTop = e.MarginBounds.Top

        Dim Height1 As Single = fontArial8Regular.GetHeight(e.Graphics)
        Dim sub1Height As Single = fontArial10.GetHeight(e.Graphics)
        Dim rowFontHeight As Single = fontArial8Ref.GetHeight(e.Graphics)
        Dim fltFooter As Single = 35.0F
        widthInt = e.MarginBounds.Right - e.MarginBounds.Left
        ' widthInt is the page width split into 5 columns, or 6 when there is a discount. A width
        ' of 650 gives 130 per column, or 108 with discount.
        Dim colNumber As Integer = 5
        Dim isDiscount As Boolean = False
        If getDiscount() > 0 Then isDiscount = True
        If isDiscount = True Then colNumber = 6
        widthInt = Convert.ToInt32(widthInt / colNumber)
        ' Each line takes two 8 pt rows plus one 10 pt row, and ten 8 pt rows are kept free for
        ' the totals block.
        Dim tableRowHeight As Single = rowFontHeight * 2.0F + sub1Height
        Dim fltNewArea As Single = Height1 * 10.0F
        Dim formatLeft As New StringFormat
        formatLeft.Trimming = StringTrimming.EllipsisCharacter
        Dim formatRight As New StringFormat
        formatRight.Alignment = StringAlignment.Far
        Dim formatRightMid As New StringFormat
        formatRightMid.Alignment = StringAlignment.Center

        Dim SubRect As RectangleF = New RectangleF(fltLeft, fltTop, widthInt, Height1)
        Dim pn As Pen = New Pen(Brushes.Black, 1.0!)

        ' The first page gets the title, logo, company address, reference and both customer
        ' addresses. Later pages get a one-line continuation header.
        If pc = 0 Then
            e.Graphics.DrawString(CLabels.SalesOrderReceipt, fontArial14, Brushes.Black, fltLeft, fltTop)
            Dim centreX, logoX As Single
            centreX = Convert.ToSingle(e.MarginBounds.Left + (e.MarginBounds.Right - e.MarginBounds.Left) / 2)
            logoX = centreX + 125.0F

            ' the company logo loaded from database do not load from disk
            Dim arr() As Byte
            arr = AttributeCache.CompanyLogo
            If Not arr Is Nothing Then
                Using ms As New IO.MemoryStream(arr)
                    ms.Position = 0
                    Using img As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                        e.Graphics.DrawImage(img, logoX, fltTop, img.Width, img.Height)
                    End Using
                End Using
            End If

            fltTop += sub1Height
            fltTop += sub1Height
            fltTop += sub1Height
            e.Graphics.DrawString(My.Settings.AccountName, fontArial10, Brushes.Black, fltLeft, fltTop)

            fltTop += Height1
            fltTop += Height1
            fltTop += Height1
            e.Graphics.DrawString(Addresses.AddressString(dtCmpAdr, "", adrFrm, True), fontArial8Regular, Brushes.Black, fltLeft, fltTop)
            ' Moves down by AddressLinesInString, read right after AddressString, plus one spare
            ' line.
            fltTop += Height1 * AddressLinesInString
            fltTop += Height1

            e.Graphics.DrawString("Our Reference:  " & SalesRef, fontArial8Ref, Brushes.Black, fltLeft, fltTop)
            fltTop += Height1
            fltTop += Height1
            e.Graphics.DrawString("Date: " & Now.ToString(settings.getDisplayDateformat), fontArial8Regular, Brushes.Black, fltLeft, fltTop)
            e.Graphics.DrawString(Me.lblShipMethod.Text & ": " & Functions1.ShipMethods.Rows(Me.cmbDefaultShipMethod.SelectedIndex)("ShipMethod").ToString, fontArial8Regular, Brushes.Black, centreX, fltTop)
            fltTop += sub1Height
            Dim p1 As Point = New Point(e.MarginBounds.Left, Convert.ToInt32(fltTop))
            Dim p2 As Point = New Point(e.MarginBounds.Right, Convert.ToInt32(fltTop))
            Dim pn2 As Pen = New Pen(Brushes.Black, 1.0F)
            e.Graphics.DrawLine(pn2, p1, p2)
            fltTop += Height1
            e.Graphics.DrawString(Me.lblInvoiceAdr.Text & "  (" & m_AccountID.ToString & ")", fontArial8Ital, Brushes.Black, fltLeft, fltTop)
            e.Graphics.DrawString(Me.lblShippingAdr.Text, fontArial8Ital, Brushes.Black, centreX, fltTop)
            fltTop += Height1
            e.Graphics.DrawString(Addresses.AddressString(dtToAdr, m_AccountName, adrInv, True), fontArial8Regular, Brushes.Black, fltLeft, fltTop)
            Dim aa As Integer = AddressLinesInString
            e.Graphics.DrawString(Addresses.AddressString(dtToAdr, m_AccountName, adrShipTo, True), fontArial8Regular, Brushes.Black, centreX, fltTop)
            Dim bb As Integer = AddressLinesInString
            ' Moves down by the taller of the invoice and ship-to address blocks, since they are
            ' printed side by side.
            If aa >= bb Then
                fltTop += Height1 * aa
            Else
                fltTop += Height1 * bb
            End If

            fltTop += Height1
            fltTop += Height1


            fltLeft = e.MarginBounds.Left

        Else
            fltTop += Height1
            e.Graphics.DrawString("Continuation: " & CLabels.SalesOrderReceipt & " - " & Me.m_AccountName & "  (" & m_AccountID.ToString & ");  No: " & SalesRef, fontArial8, Brushes.Black, fltLeft, fltTop)

            fltTop += sub1Height
            fltTop += Height1
            Dim p1 As Point = New Point(e.MarginBounds.Left, CInt(fltTop))
            Dim p2 As Point = New Point(e.MarginBounds.Right, CInt(fltTop))
            Dim pn2 As Pen = New Pen(Color.DarkGray, 3.0F)
            e.Graphics.DrawLine(pn2, p1, p2)
            fltTop += sub1Height
            fltTop += sub1Height
        End If
        ' A fixed header-height estimate built from the font heights. It is used only as an
        ' argument to the page-count helper.
        Dim y As Decimal = e.MarginBounds.Top + Height1 + sub1Height + Height1 + sub1Height * 2.0F + (sub1Height * 2.0F + Height1)
        ' The table heading and rows are drawn only while lines remain. A page that holds only the
        ' carried-over totals skips them.
        If lp < m_dtLines.Rows.Count Then

            SubRect.Y = fltTop
            SubRect.X = fltLeft
            SubRect.Width = widthInt + 10

            e.Graphics.DrawString("ItemNumber", fontArial8Bold, Brushes.Black, SubRect, formatLeft)
            e.Graphics.DrawString("Line No", fontArial8Regular, Brushes.Gray, SubRect.X, SubRect.Y + sub1Height, formatLeft)

            SubRect.X += SubRect.Width
            SubRect.Width = CSng(widthInt * 1.75)
            e.Graphics.DrawString("Description", fontArial8Bold, Brushes.Black, SubRect, formatLeft)

            SubRect.X += SubRect.Width
            SubRect.Width = 60.0F
            e.Graphics.DrawString("Quantity", fontArial8Bold, Brushes.Black, SubRect, formatRightMid)


            SubRect.X += SubRect.Width
            SubRect.Width = widthInt
            e.Graphics.DrawString("Unit Price", fontArial8Bold, Brushes.Black, SubRect, formatRight)

            SubRect.Y += sub1Height
            e.Graphics.DrawString("Unit", fontArial8Regular, Brushes.Gray, SubRect, formatRight)
            SubRect.Y -= sub1Height

            SubRect.X += SubRect.Width
            If isDiscount = True Then
                SubRect.Width = 60.0F
                e.Graphics.DrawString("Disc %", fontArial8Bold, Brushes.Black, SubRect, formatRight)
                SubRect.X += SubRect.Width
            End If

            SubRect.X += SubRect.Width
            Dim r As New RectangleF(fltLeft, fltTop, widthInt, Height1)

            r.Width = e.MarginBounds.Right - fltLeft
            e.Graphics.DrawString("Line Total", fontArial8Bold, Brushes.Black, r, formatRight)
            fltTop += sub1Height
            fltTop += sub1Height

            fltLeft = e.MarginBounds.Left

            Dim p1 As Point = New Point(e.MarginBounds.Left, CInt(fltTop))
            Dim p2 As Point = New Point(e.MarginBounds.Right, CInt(fltTop))
            e.Graphics.DrawLine(pn, p1, p2)

            fltTop += Height1

            fltLeft = e.MarginBounds.Left
            Dim i As Integer = 0
            ' Lines that fit: floor((bottom − top − footer) / row height). With bottom 1050, top
            ' 400, footer 35 and row height 40 this is 615/40, so 15 lines.
            Dim MaxlinesToPage As Integer = Convert.ToInt32(Fix((e.MarginBounds.Bottom - fltTop - fltFooter) / tableRowHeight))
            ' Computed once per run, because BeginPrint resets it to 0.
            If pt = 0 Then '-only setup for the first run through
                pt = PrintFunctions.getPagePTCountWithDifferentLengths(m_dtLines.Rows.Count, tableRowHeight, fltNewArea, fltFooter, fltTop, e.MarginBounds.Bottom, y)
            End If
            While i < MaxlinesToPage
                SubRect.X = fltLeft
                SubRect.Y = fltTop
                SubRect.Width = widthInt + 10
                If lp = m_dtLines.Rows.Count Then
                    Exit While
                End If
                e.Graphics.DrawString(m_dtLines.Rows(lp)("ItemNumber").ToString, fontArial8Regular, Brushes.Black, SubRect, formatLeft)
                ' The WorkOrder number is printed in gray under the item number, matching the Line
                ' No heading.
                e.Graphics.DrawString(m_dtLines.Rows(lp)("WorkOrder").ToString, fontArial8Regular, Brushes.Gray, SubRect.X, SubRect.Y + sub1Height, formatLeft)
                SubRect.X += SubRect.Width
                SubRect.Width = CSng(widthInt * 1.75)
                e.Graphics.DrawString(m_dtLines.Rows(lp)("Description").ToString, fontArial8Regular, Brushes.Black, SubRect, formatLeft)

                SubRect.X += SubRect.Width
                SubRect.Width = 60.0F
                e.Graphics.DrawString(m_dtLines.Rows(lp)("Quantity").ToString, fontArial8Regular, Brushes.Black, SubRect, formatRightMid)

                SubRect.X += SubRect.Width
                SubRect.Width = widthInt
                e.Graphics.DrawString(Convert.ToDecimal(m_dtLines.Rows(lp)("UnitPrice")).ToString("N2"), fontArial8Regular, Brushes.Black, SubRect, formatRight)
                SubRect.Y += sub1Height
                e.Graphics.DrawString(m_dtLines.Rows(lp)("Unit").ToString, fontArial8Regular, Brushes.Gray, SubRect, formatRight)
                SubRect.Y -= sub1Height

                'this is a potential error on totalcolums vs items since columns varies with discount
                SubRect.X += SubRect.Width
                If isDiscount = True Then
                    SubRect.Width = 60.0F
                    e.Graphics.DrawString(Convert.ToDecimal(m_dtLines.Rows(lp)("ItemDiscount")).ToString("N2"), fontArial8Regular, Brushes.Black, SubRect, formatRight)
                    SubRect.X += SubRect.Width
                End If

                SubRect.Width = e.MarginBounds.Right - SubRect.X
                ' Same line-total formula as the PDF: price × quantity × (1 − discount/100).
                e.Graphics.DrawString(Convert.ToDecimal(Convert.ToDecimal(m_dtLines.Rows(lp)("UnitPrice")) * Convert.ToDecimal(m_dtLines.Rows(lp)("Quantity")) * (1D - (Convert.ToDecimal(m_dtLines.Rows(lp)("ItemDiscount")) / 100))).ToString("N2"), fontArial8Regular, Brushes.Black, SubRect, formatRight)
                fltTop += tableRowHeight
                fltLeft = e.MarginBounds.Left
                i += 1
                lp += 1
            End While
        End If
        'footing
        If lp < m_dtLines.Rows.Count Then  'more data
            e.HasMorePages = True
        Else
            ' After the last line, the totals need footer space plus ten lines. If only 120 points
            ' remain where 165 are needed, another page follows and holds just the totals.
            If e.MarginBounds.Bottom - fltTop < fltFooter + fltNewArea Then
                e.HasMorePages = True
            Else
                e.HasMorePages = False
            End If
        End If

        ' The totals block is printed only on the final page.
        If e.HasMorePages = False Then
            fltLeft = e.MarginBounds.Left
            ' Labels start two column widths from the right margin, and values are right-aligned
            ' in the last column.
            Dim fltheadrecright As Integer = e.MarginBounds.Right - widthInt * 2

            Dim fltHead As Integer = e.MarginBounds.Right - widthInt
            Dim headingwidth As Integer = e.MarginBounds.Right - fltHead

            Dim p1 As Point = New Point(e.MarginBounds.Left, Convert.ToInt32(fltTop))
            Dim p2 As Point = New Point(e.MarginBounds.Right, Convert.ToInt32(fltTop))
            e.Graphics.DrawLine(pn, p1, p2)
            fltTop += Height1

            e.Graphics.DrawString("Customer PO: " & Me.txtCustomerReference.Text, fontArial8Regular, Brushes.Black, e.MarginBounds.Left, fltTop)
            e.Graphics.DrawString("Delivery Date: " & DateTimeDateReq.SelectedDate.Value.ToString(settings.getDisplayDateformat), fontArial8Regular, Brushes.Black, e.MarginBounds.Left, fltTop + Height1)

            e.Graphics.DrawString(tfi.taxableCodesAsString, fontArial8Regular, Brushes.Black, e.MarginBounds.Left, fltTop + Height1 * 2)

            If getAmountPaid() > 0 Then
                e.Graphics.DrawString("Paid:  " & getPaymentstring, fontArial8Regular, Brushes.Black, e.MarginBounds.Left, fltTop + Height1 * 4)
            End If

            Dim rmq As New Rectangle(New Point(fltHead, Convert.ToInt32(fltTop)), New Size(headingwidth, Convert.ToInt32(Height1)))
            rmq.Y = Convert.ToInt32(fltTop)

            e.Graphics.DrawString("SubTotal:", fontArial8Regular, Brushes.Black, fltheadrecright, fltTop)
            e.Graphics.DrawString(m_currencySymbol & getSubTotal.ToString("N2"), fontArial8Regular, Brushes.Black, rmq, formatRight)
            fltTop += Height1
            If getDiscount() > 0 Then
                rmq.Y = Convert.ToInt32(fltTop)
                e.Graphics.DrawString("Discount:", fontArial8Regular, Brushes.Black, fltheadrecright, fltTop)
                e.Graphics.DrawString(m_currencySymbol & Convert.ToDecimal(-getDiscount).ToString("N2"), fontArial8Regular, Brushes.Black, rmq, formatRight)
                fltTop += Height1
            End If
            If m_VoucherValue > 0 Then
                rmq.Y = Convert.ToInt32(fltTop)
                e.Graphics.DrawString("Voucher:", fontArial8Regular, Brushes.Black, fltheadrecright, fltTop)
                e.Graphics.DrawString(m_VoucherCode & ":  " & m_currencySymbol & Convert.ToDecimal(-m_VoucherValue).ToString("N2"), fontArial8Regular, Brushes.Black, rmq, formatRight)
                fltTop += Height1
            End If
            rmq.Y = Convert.ToInt32(fltTop)
            e.Graphics.DrawString(CLabels.ShipCharge & ":", fontArial8Regular, Brushes.Black, fltheadrecright, fltTop)
            e.Graphics.DrawString(m_currencySymbol & getShippingCharge.ToString("N2"), fontArial8Regular, Brushes.Black, rmq, formatRight)
            fltTop += Height1

            rmq.Y = Convert.ToInt32(fltTop)
            e.Graphics.DrawString("Tax:", fontArial8Regular, Brushes.Black, fltheadrecright, fltTop)
            e.Graphics.DrawString(m_currencySymbol & tfi.getTotalTax.ToString("N2"), fontArial8Regular, Brushes.Black, rmq, formatRight)
            fltTop += Height1

            rmq.Y = Convert.ToInt32(fltTop)
            e.Graphics.DrawString("Total: ", fontArial8Regular, Brushes.Black, fltheadrecright, fltTop)
            e.Graphics.DrawString(txtTotalInvoice.Text, fontArial8Regular, Brushes.Black, rmq, formatRight)
            fltTop += Height1

            rmq.Y = Convert.ToInt32(fltTop)
            e.Graphics.DrawString("Amount Due: ", fontArial8Bold, Brushes.Black, fltheadrecright, fltTop)
            e.Graphics.DrawString(txtOnAccount.Text, fontArial8Bold, Brushes.Black, rmq, formatRight)
            fltTop += Height1
            fltLeft = e.MarginBounds.Left
        End If      'more pages

        ' Counted after drawing, so the footer receives this page's 1-based number.
        pc += 1

        PrintFunctions.printStandardFooter(pc, pt, e)

    End Sub
#End Region

    ''' <summary>
    ''' Saves the user's choices each time the window unloads.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        saveIndexes()
    End Sub
    ''' <summary>
    ''' Writes to HKCU\Software\Beltevex\&lt;dialog name&gt;, creating the key on first use. Errors
    ''' are swallowed so closing is never blocked. Booleans and indexes are stored as strings and
    ''' parsed back in Page_Loaded.
    ''' </summary>
    Private Sub saveIndexes()
        Try
            Dim regkey As Microsoft.Win32.RegistryKey  'attributes retained about users position
            Dim regKeySF As Microsoft.Win32.RegistryKey  'attributes retained about users position
            Dim regkeyA As Microsoft.Win32.RegistryKey  'attributes retained about users position
            regkey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not regkey Is Nothing Then
                regkey.SetValue("TimeReq", Me.txtTimeRequired.Text)
                regkey.SetValue("filepath", Me.filepath)
                ' Booleans are stored as True or False text, which Page_Loaded reads back with
                ' Convert.ToBoolean.
                regkey.SetValue("ack", Me.chkAck.IsChecked.ToString)
                regkey.SetValue("method", Me.cmbPayMethod.SelectedIndex.ToString)
                regkey.SetValue("email", Me.chkAlwaysEmail.IsChecked.ToString)
                regkey.SetValue("catalog", Me.cmbOrderStatusSelect.SelectedIndex.ToString)
                regkey.Close()
            Else
                ' First use: the vendor key and the per-dialog key are created under Software in
                ' the current user's hive, and the same values are written.
                regkeyA = Registry.CurrentUser.OpenSubKey("Software", True)
                regKeySF = regkeyA.CreateSubKey("Beltevex")
                regkey = regKeySF.CreateSubKey(Me.Name)
                regKeySF.Close()
                regkeyA.Close()
                regkey.SetValue("TimeReq", Me.txtTimeRequired.Text)
                regkey.SetValue("filepath", Me.filepath)
                regkey.SetValue("ack", Me.chkAck.IsChecked.ToString)
                regkey.SetValue("method", Me.cmbPayMethod.SelectedIndex.ToString)
                regkey.SetValue("email", Me.chkAlwaysEmail.IsChecked.ToString)
                regkey.SetValue("catalog", Me.cmbOrderStatusSelect.SelectedIndex.ToString)
                regkey.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
