Option Compare Text

Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports System.IO
Imports System.ServiceModel
Imports Microsoft.Win32
Imports gartara
Imports gartara.serviceDataContracts
Imports pelrirex
Imports mireto
Imports VR.PrintPreview


Partial Public Class PaymentAdminPage
    Inherits System.Windows.Controls.Page


    ''' ***VARIABLES***************************************
    Private lf As Integer
    ''' <summary>
    ''' Reset to 0 by BeginPrint at the start of every print or preview job.
    ''' </summary>
    Private lp As Integer    ' printing idenfier 0=start printing 1=address, 2=new item
    ''' <summary>
    ''' Zeroed by BeginPrint and incremented once by each receipt page handler, so it counts pages
    ''' drawn in the current job.
    ''' </summary>
    Private pc As Integer     ' page count inc
    Private dtIndex As New DataTable     ' used as a index; holds first Account code on page, last Account code oin page
    ''' <summary>
    ''' Bank account used for the balance display, the invoice list query and the bank side of every
    ''' posting. It is read from the registry on load, replaced by the account dialogs, and set to 0
    ''' by ledgerBal when the account cannot be found.
    ''' </summary>
    Private m_bankAccountID As Int32
    Private m_Ledger As String = String.Empty
    Private m_multiCurrency As Boolean
    Private m_CurrencySymbol As String
    ''' <summary>
    ''' Multiplies home values into account currency on the invoice side and divides refund values
    ''' back to home currency, so it must be non-zero when a refund is posted or printed. It is
    ''' overwritten by btnUpdate_Click, getRefundAccountHdr and btnBalancePayment_Click, whichever
    ''' ran last.
    ''' </summary>
    Private m_ConversionRate As Decimal = 1
    Private m_CurrencyID As Integer


    ' adress var
    Private adrFr As Integer = -1
    ''' <summary>
    ''' Row indexes into the address tables; -1 means no account-type address was found.
    ''' printGetData and loadAddr stop printing on -1, while the refund receipt falls back to
    ''' printing only the name.
    ''' </summary>
    Private adrTo As Integer = -1
    Private dtToAdr As New DataTable
    Private dtCmpAdr As New DataTable

    ' invoice list  data table
    Private dtRecords As New DataTable

    ''' <summary>
    ''' Date range for the invoice list. loadPage resets both to now when asked to, and
    ''' btnSelectNewDate_Click fills them from a dialog.
    ''' </summary>
    Private fromDate As DateTime = Now
    Private tillDate As DateTime = Now

    ''' <summary>
    ''' Index into dtRecords of the first row shown on the current grid page; the pager moves it in
    ''' steps of rowspan.
    ''' </summary>
    Private pagerowstartcount As Integer ' first item outputted /page
    ''' <summary>
    ''' setBody draws rows from pagerowstartcount up to one before this value, so equal values draw
    ''' no rows.
    ''' </summary>
    Private pagerowendcount As Integer '  last item  outputted / page
    ''' <summary>
    ''' Rows per grid page. For example, 30 rows give Ceiling(30 / 12) = 3 pages, and the last page
    ''' starts at row index 24.
    ''' </summary>
    Private rowspan As Integer = 12      ' iterator
    ''' <summary>
    ''' Kept in step by setDecimalPoints: 2 with the "N2" format or 4 with "N4". strRoundDec is the
    ''' .NET numeric format used for grid amounts, balances and receipt values.
    ''' </summary>
    Private decimalsInv As Integer = 2
    Private strRoundDec As String = "N2"

    ''' <summary>
    ''' Receipt fields for an invoice reversal, copied from the selected grid row by btnUpdate_Click
    ''' before the posting and read later by InvoiceReversalReceipt.
    ''' </summary>
    Private m_paymentValue As Decimal
    Private m_PaymentReference As String
    Private m_InvoiceNo As String
    Private m_InvoiceDate As DateTime = Now
    Private tablerowX As Integer

    ''' <summary>
    ''' Account of the invoice row being reversed; loadAddr uses it to load the receipt address and
    ''' LedgerTransactionDB posts the account-side entry to it.
    ''' </summary>
    Private m_AccountID As Integer = 0
    Private m_AccountName As String = ""
    ''' <summary>
    ''' A positive value hides the date navigation controls in statBarSettings and keeps them hidden
    ''' in loadPage.
    ''' </summary>
    Private m_InvoiceIDFilter As Integer
    ' manage refund in a account
    Private m_refundAccountID As Integer
    ''' <summary>
    ''' Refund tab state. The account ID is restored from and saved to the registry and becomes -1
    ''' when its header is not found, which makes btnPostRefund_Click return at once.
    ''' </summary>
    Private m_refundAccountName As String = ""
    Private m_refundLedgerAccountID As Integer
    Private dtRefundAccountHdr As New DataTable
    Private m_refundAccountBalance As Decimal
    Private m_refundPaymentID As Integer
    ''' <summary>
    ''' Set by btnBalancePayment_Click from the selected payment's transaction type. When True the
    ''' refund's other side is the bank account and the refund receipt adds a Payment Account line;
    ''' otherwise a returns GL account is used.
    ''' </summary>
    Private m_refundBankAccountMode As Boolean = False


    ''' <summary>
    ''' Ledger is expected to be "SL" or "PL"; any other value leaves getEntityType empty and
    ''' getSourceID at 0. InvoiceIDFilter only affects which date controls are visible.
    ''' </summary>
    Public Sub New(Ledger As String, InvoiceIDFilter As Int32)
        ' This call is required to initialize the component.
        InitializeComponent()
        m_Ledger = Ledger
        m_InvoiceIDFilter = InvoiceIDFilter

    End Sub

    ''' <summary>
    ''' statBarSettings runs on every load, but a page kept alive across navigation returns before
    ''' anything is reloaded, so the grid and refund data survive a trip to a linked page and back.
    ''' </summary>
    Private Sub Page_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        statBarSettings()
        If KeepAlive = True Then
            Exit Sub
        End If
        ' lf stays 0 while saved settings are applied, so the Click, SelectionChanged and
        ' SelectedDateChanged handlers that those assignments raise return without reloading;
        ' loadPage also exits while it is 0.
        lf = 0

        lblRefundAccountAdr.Text = Addresses.Type(ReportEnums.AddressTypes.AccountAddresses)

        ' get private settings
        Try
            ' The bank account ID lives under a shared software key separate from this page's own
            ' key. When the key or value is missing the ID stays 0 and ledgerBal shows it as not
            ' found.
            Dim settingsKey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\BCJ", True)
            ' check if parko registry key exists
            If Not settingsKey Is Nothing Then
                m_bankAccountID = CType(settingsKey.GetValue("bankaccountID", "0"), Integer)
                settingsKey.Close()
            End If
            ' ledgerBal returns False only when reading the balance throws; loading stops there
            ' and the tab is not filled.
            If ledgerBal() = False Then Exit Sub

            Dim da = 0
            Try
                Dim paramokey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_Ledger, True)
                ' check if parko registry key exists
                If Not paramokey Is Nothing Then
                    ' saveIndexes writes these as the strings "True" and "False", which
                    ' Convert.ToBoolean reads back. Missing values default to 0 (False); decimals
                    ' defaults to 1, so a new user starts in 2-decimal mode.
                    chkPrint.IsChecked = Convert.ToBoolean(paramokey.GetValue("print", 0))
                    ' Setting the index raises SelectionChanged, which does nothing yet because lf
                    ' is still 0.
                    TabControl1.SelectedIndex = Convert.ToInt32(paramokey.GetValue("tabindex", 0))
                    da = Convert.ToInt32(paramokey.GetValue("index", 0))
                    chkDecimals.IsChecked = Convert.ToBoolean(paramokey.GetValue("decimals", 1))
                    chkMonthInterval.IsChecked = Convert.ToBoolean(paramokey.GetValue("month", 0))

                    ' Restores the last refund account so the refund tab reopens on it when
                    ' loadPage calls getRefundAccountHdr.
                    m_refundAccountID = Convert.ToInt32(paramokey.GetValue("refundAccountID", 0))
                    paramokey.Close()
                End If
                ' The day or month display format has to be set before the picker gets its date,
                ' so the date first appears in the right format.
                setDateFormat()
                DatePickerTransaction.SelectedDate = Now

                ' decimal points
                setDecimalPoints()

                ' Handlers may react from here on; loadPage below also needs lf = 1 to do any
                ' work.
                lf = 1
                DatePickerTransaction.Focus()

                Dim tab2 As TabItem = CType(TabControl1.SelectedItem, TabItem)
                ' Loads whichever tab the saved index selected, with the date range reset to
                ' today.
                loadPage(tab2.Name.ToString, True)

            Catch ex As Exception
                ' Error message.
                ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
            End Try
        Catch ex As Exception
            ' Error message.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the company addresses once and keeps them in dtCmpAdr for later prints. Returns False,
    ''' after telling the user, when no account-type sender address exists; both receipt paths stop
    ''' there.
    ''' </summary>
    Private Function printGetData() As Boolean
        ' local address
        If dtCmpAdr.Rows.Count = 0 Then
            dtCmpAdr = AttributeCache.CompanyAddresses()
        End If

        ' Re-evaluated on every print because the cached table may hold several address types.
        adrFr = Addresses.getIndex(dtCmpAdr, ReportEnums.AddressTypes.AccountAddresses)
        If adrFr = -1 Then
            MessageBox.Show(Addresses.FromAddressNoFound(ReportEnums.AddressTypes.AccountAddresses), Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reloads the invoice account's address from the database on each reversal receipt, using
    ''' getSourceID and m_AccountID set by btnUpdate_Click. Returns False when no account-type
    ''' address exists or loading throws; the refund receipt does not call it and uses the address
    ''' loaded by loadRefundAddress instead.
    ''' </summary>
    Private Function loadAddr() As Boolean
        Try
            'invoice to  address
            dtToAdr = Addresses.loadAddressNoCacheDB(getSourceID(), m_AccountID)
            adrTo = Addresses.getIndex(dtToAdr, ReportEnums.AddressTypes.AccountAddresses)
            If adrTo = -1 Then
                Return False
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Address"), ex, False)
            Return False
        End Try
        Return True
    End Function

    Private Sub btnPrintReceipt_Click(sender As Object, e As RoutedEventArgs)
        ' Windows Forms printing, preview included, needs at least one installed printer.
        If System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count <= 0 Then
            MsgBox("No installed printers found", MsgBoxStyle.OkOnly, Me.Title)
            Exit Sub
        End If

        Dim tab2 As TabItem = CType(TabControl1.SelectedItem, TabItem)

        ' The receipt type follows the visible tab, not the last posting made, so switching tabs
        ' after a post changes which receipt is printed.
        If (tab2.Name = "TabPageReverseInvoice") Then
            printInvoiceReversalReceipt()

        ElseIf (tab2.Name = "TabPageAccountRefunds") Then
            printAccountRefundsReceipt()

        End If

        Exit Sub

    End Sub
    Private Sub printInvoiceReversalReceipt()
        If printGetData() = False Then
            Exit Sub
        End If

        If loadAddr() = False Then
            Exit Sub
        End If

        InvoiceReversalReceipt_Print()
    End Sub

    ''' <summary>
    ''' Builds a one-page PrintDocument with InvoiceReversalReceipt as its page renderer and
    ''' BeginPrint to reset counters. The preview is sized to 65% of the primary screen, e.g. 1920 x
    ''' 1080 gives 1248 x 702.
    ''' </summary>
    Private Sub InvoiceReversalReceipt_Print()
        Dim doc As New System.Drawing.Printing.PrintDocument
        AddHandler doc.PrintPage, AddressOf InvoiceReversalReceipt
        AddHandler doc.BeginPrint, AddressOf BeginPrint
        Dim dialog = New EnhancedPrintPreviewDialog
        dialog.Width = Convert.ToInt32(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65)
        dialog.Height = Convert.ToInt32(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65)
        dialog.PrintPreviewControl.Zoom = 1.0
        doc.DocumentName = Me.Title
        doc.DefaultPageSettings.Landscape = False
        doc.PrinterSettings.Copies = 1
        dialog.Document = doc

        'with preview
        Dim result As System.Windows.Forms.DialogResult = dialog.ShowDialog()
        ' Printing to the printer happens only after the preview dialog returns OK; the preview
        ' alone runs the page handler once already.
        If result = System.Windows.Forms.DialogResult.OK Then
            doc.Print()
        End If

        Exit Sub

    End Sub
    ''' <summary>
    ''' Draws the invoice reversal receipt top to bottom, moving iTopMargin down by font line
    ''' heights after each block. The running positions here are Integer, so each Single line height
    ''' added is rounded to a whole unit as it is assigned.
    ''' </summary>
    Private Sub InvoiceReversalReceipt(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Try

            Dim font16bu As New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Regular)
            Dim font12r As New System.Drawing.Font("Arial", 10)

            Dim font10r As New System.Drawing.Font("Arial", 8)
            Dim font10ri As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Italic)
            Dim font10rb As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Bold)
            Dim font11r As New System.Drawing.Font("Arial", 8)

            ' print name and address
            Dim iLeftMargin As Integer = e.MarginBounds.Left
            Dim iTopMargin As Integer = e.MarginBounds.Top
            Dim lineHeigh10 As Single = font10r.GetHeight(e.Graphics)
            Dim lineHeigh9 As Single = font10ri.GetHeight(e.Graphics)
            Dim lineHeigh12 As Single = font12r.GetHeight(e.Graphics)

            'line 0 header
            e.Graphics.DrawString(Me.WindowTitle, font16bu, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)

            ' draw image
            Dim centerOfPage As Single = e.MarginBounds.Right - e.MarginBounds.Left
            ' Centre of the printable area: with margins at 100 and 750 the width is 650, half is
            ' 325 and the centre lands at 425.
            centerOfPage = CType((centerOfPage / 2), Single)
            centerOfPage = centerOfPage + e.MarginBounds.Left

            ' The logo's left edge sits 0.55 * 200 = 110 units right of the centre, e.g. 535 with
            ' the margins above.
            Dim pictureboxleft As Single = centerOfPage + (0.55 * 200)
            ' With no stored logo the image is skipped; otherwise it is drawn at its own pixel
            ' size, so a large logo may overlap the text beside it.
            Dim myImg As Byte() = AttributeCache.CompanyLogo() 'get image from database
            If Not myImg Is Nothing Then
                Dim ms As New MemoryStream(myImg)
                ms.Position = 0
                Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(ms)

                e.Graphics.DrawImage(img, pictureboxleft, iTopMargin, img.Width, img.Height)
                img.Dispose()
                ms.Dispose()
            End If
            ' dw
            iTopMargin = iTopMargin + lineHeigh12
            iTopMargin = iTopMargin + lineHeigh12
            iTopMargin = iTopMargin + lineHeigh10
            ' company name
            Dim AcName As String = My.Settings.AccountName
            e.Graphics.DrawString(AcName, font12r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)
            ' dw
            iTopMargin = iTopMargin + lineHeigh10
            iTopMargin = iTopMargin + lineHeigh10
            ' print from address
            e.Graphics.DrawString(Addresses.AddressString(dtCmpAdr, "", adrFr, True), font11r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)
            ' dw
            iTopMargin = iTopMargin + (lineHeigh10 * globals1.AddressLinesInString)
            ' dw
            iTopMargin = iTopMargin + lineHeigh10
            ' The sender address above was given globals1.AddressLinesInString line heights of
            ' space, a shared count that the refund receipt can lower to 1.
            e.Graphics.DrawString("Invoice Payment Reversal ", font12r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)
            ' dw
            iTopMargin = iTopMargin + lineHeigh10
            iTopMargin = iTopMargin + lineHeigh10

            ' draws line below address
            Dim p1 As New System.Drawing.Point(e.MarginBounds.Left, iTopMargin)
            ' Horizontal rule across the full margin width under the sender block.
            Dim p2 As New System.Drawing.Point(e.MarginBounds.Right, iTopMargin)
            Dim myPen As New System.Drawing.Pen(System.Drawing.Brushes.Black, 1)
            ' Drawing line to screen.
            e.Graphics.DrawLine(myPen, p1, p2)
            iTopMargin = iTopMargin + lineHeigh10

            ' Heading names the ledger's entity type and the account number of the invoice being
            ' reversed.
            e.Graphics.DrawString(getEntityType() & " " & "(" & m_AccountID.ToString & ")", font10ri, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin) 'Invoice to
            ' dw

            iTopMargin = iTopMargin + lineHeigh12
            e.Graphics.DrawString(Addresses.AddressString(dtToAdr, m_AccountName, adrTo, True).Trim, font11r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)
            ' Same shared line count as for the sender address, so a multi-line recipient address
            ' only fits if it has no more lines than that.
            iTopMargin = iTopMargin + (lineHeigh10 * globals1.AddressLinesInString)
            ' dw
            iTopMargin = iTopMargin + lineHeigh10
            ' draws line below address
            Dim tp1 As New System.Drawing.Point(e.MarginBounds.Left, iTopMargin)
            Dim tp2 As New System.Drawing.Point(e.MarginBounds.Right, iTopMargin)
            ' Drawing line to screen.
            e.Graphics.DrawLine(System.Drawing.Pens.Black, tp1, tp2)
            iTopMargin = iTopMargin + lineHeigh10

            'print payment account i.e. AccountID & name'
            e.Graphics.DrawString("Payment Account: ", font11r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)
            ' Values are offset 150 units from the labels. The bank account shown is whatever
            ' ledgerBal last placed in the textboxes.
            e.Graphics.DrawString(txtAccountID.Text & "  " & txtAccountName.Text, font11r, System.Drawing.Brushes.Black, iLeftMargin + 150, iTopMargin)
            iTopMargin = iTopMargin + lineHeigh12

            e.Graphics.DrawString("Transaction Date: ", font11r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)
            ' The date printed is the moment of printing, not the stored posting date.
            e.Graphics.DrawString(Now().ToString(settings.getDisplayDateformat()), font11r, System.Drawing.Brushes.Black, iLeftMargin + 150, iTopMargin)

            iTopMargin = iTopMargin + lineHeigh12
            e.Graphics.DrawString("Reference: ", font11r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)
            ' btnUpdate_Click sets this reference to the invoice number.
            e.Graphics.DrawString(m_PaymentReference, font11r, System.Drawing.Brushes.Black, iLeftMargin + 150, iTopMargin)

            ' print invoice  no
            iTopMargin = iTopMargin + lineHeigh12
            e.Graphics.DrawString("Invoice No: ", font11r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)
            e.Graphics.DrawString(m_InvoiceNo & "  " & "(" & m_InvoiceDate.ToString(settings.getDisplayDateformat()) & ")", font11r, System.Drawing.Brushes.Black, iLeftMargin + 150, iTopMargin)


            ' value
            iTopMargin = iTopMargin + lineHeigh12
            Dim strForeign As String = ""
            If m_multiCurrency = True Then
                ' Account-currency value is the home value times the rate: a payment of 100.00 at
                ' rate 1.25 prints "Foreign @ 1.25  Value: " followed by the account symbol and
                ' 125.00.
                strForeign = "     Foreign @ " & (m_ConversionRate.ToString) & "  " & "Value: " & m_CurrencySymbol & (m_ConversionRate * m_paymentValue).ToString(strRoundDec)
            End If

            e.Graphics.DrawString("Value:", font11r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)
            e.Graphics.DrawString(My.Settings.CurrencySymbol & m_paymentValue.ToString(strRoundDec) & " " & strForeign, font11r, System.Drawing.Brushes.Black, iLeftMargin + 150, iTopMargin)

            iTopMargin = iTopMargin + lineHeigh10
            iTopMargin = iTopMargin + lineHeigh10
            ' draws line below address
            Dim vp1 As New System.Drawing.Point(e.MarginBounds.Left, iTopMargin)
            Dim vp2 As New System.Drawing.Point(e.MarginBounds.Right, iTopMargin)
            ' Drawing line to screen.
            e.Graphics.DrawLine(System.Drawing.Pens.Black, vp1, vp2)

            iTopMargin = iTopMargin + lineHeigh10

            ' LedgerTransactionDB writes the journal number after a successful post; before any
            ' post, or after a tab change, it reads 0.
            e.Graphics.DrawString("Transaction No: " & txtJournalNo.Text, font11r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)

            font16bu.Dispose()
            font12r.Dispose()
            font10r.Dispose()
            font10ri.Dispose()
            font10rb.Dispose()
            font11r.Dispose()
            myPen.Dispose()
            ' HasMorePages is never set, so every job is one page and the footer is told page 1 of
            ' 1.
            pc = pc + 1
            PrintFunctions.printStandardFooter(1, 1, e)

        Catch ex As Exception
            ' Error message.
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)

        End Try
        Exit Sub

    End Sub

    ''' <summary>
    ''' Runs at the start of each print job, including the preview's render, so the preview and a
    ''' following real print both start from zero.
    ''' </summary>
    Private Sub BeginPrint(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
        lp = 0
        ' record count to follow body's
        pc = 0
        Exit Sub
    End Sub

    ''' <summary>
    ''' Only the sender address is checked here; the recipient address comes from the refund account
    ''' already loaded by loadRefundAddress.
    ''' </summary>
    Private Sub printAccountRefundsReceipt()
        If printGetData() = False Then
            Exit Sub
        End If

        AccountRefundsReceipt_Print()
    End Sub

    ''' <summary>
    ''' Same setup as InvoiceReversalReceipt_Print, with AccountRefundsReceipt as the page renderer.
    ''' </summary>
    Private Sub AccountRefundsReceipt_Print()
        Dim doc As New System.Drawing.Printing.PrintDocument
        AddHandler doc.PrintPage, AddressOf AccountRefundsReceipt
        AddHandler doc.BeginPrint, AddressOf BeginPrint
        Dim dialog = New EnhancedPrintPreviewDialog
        dialog.Width = CType(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65, Int32)
        dialog.Height = CType(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65, Int32)
        dialog.PrintPreviewControl.Zoom = 1.0
        doc.DocumentName = Me.Title
        doc.DefaultPageSettings.Landscape = False
        doc.PrinterSettings.Copies = 1
        dialog.Document = doc

        'with preview
        Dim result As System.Windows.Forms.DialogResult = dialog.ShowDialog()
        If result = System.Windows.Forms.DialogResult.OK Then
            doc.Print()
        End If

        Exit Sub

    End Sub

    ''' <summary>
    ''' Same layout as InvoiceReversalReceipt, but it prints the refund account, the refund
    ''' reference and value, and the payment account line only in bank mode. Positions here are
    ''' Single, so line heights are not rounded.
    ''' </summary>
    Private Sub AccountRefundsReceipt(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Try

            Dim font16bu As New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Regular)
            Dim font12r As New System.Drawing.Font("Arial", 10)

            Dim font10r As New System.Drawing.Font("Arial", 8)
            Dim font10ri As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Italic)
            Dim font10rb As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Bold)
            Dim font11r As New System.Drawing.Font("Arial", 8)

            ' print name and address
            Dim iLeftMargin As Single = e.MarginBounds.Left
            Dim iTopMargin As Single = e.MarginBounds.Top
            Dim lineHeigh10 As Single = font10r.GetHeight(e.Graphics)
            Dim lineHeigh9 As Single = font10ri.GetHeight(e.Graphics)
            Dim lineHeigh12 As Single = font12r.GetHeight(e.Graphics)

            'line 0 header
            e.Graphics.DrawString(Me.WindowTitle, font16bu, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)

            ' draw image
            Dim centerOfPage As Single
            ' The / operator divides in floating point, so an odd margin width keeps its half
            ' unit, e.g. 651 / 2 = 325.5.
            centerOfPage = (e.MarginBounds.Right - e.MarginBounds.Left) / 2
            centerOfPage = centerOfPage + e.MarginBounds.Left

            Dim pictureboxleft As Single = centerOfPage + (0.55 * 200)
            Dim myImg As Byte() = AttributeCache.CompanyLogo() 'get image from database
            If Not myImg Is Nothing Then
                Dim ms As New MemoryStream(myImg)
                ms.Position = 0
                Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(ms)

                e.Graphics.DrawImage(img, pictureboxleft, iTopMargin, img.Width, img.Height)
                img.Dispose()
                ms.Dispose()
            End If
            ' dw
            iTopMargin = iTopMargin + lineHeigh12
            iTopMargin = iTopMargin + lineHeigh12
            iTopMargin = iTopMargin + lineHeigh10
            ' company name
            Dim AcName As String = My.Settings.AccountName
            e.Graphics.DrawString(AcName, font12r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)
            ' dw
            iTopMargin = iTopMargin + lineHeigh10
            iTopMargin = iTopMargin + lineHeigh10
            ' print from address
            e.Graphics.DrawString(Addresses.AddressString(dtCmpAdr, "", adrFr, True), font11r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)
            ' dw
            iTopMargin = iTopMargin + (lineHeigh10 * globals1.AddressLinesInString)
            ' dw
            iTopMargin = iTopMargin + lineHeigh10
            e.Graphics.DrawString(getEntityType() & " Refund ", font12r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)
            ' dw
            iTopMargin = iTopMargin + lineHeigh10
            iTopMargin = iTopMargin + lineHeigh10

            ' draws line below address
            Dim p1 As New System.Drawing.Point(e.MarginBounds.Left, iTopMargin)
            Dim p2 As New System.Drawing.Point(e.MarginBounds.Right, iTopMargin)
            Dim myPen As New System.Drawing.Pen(System.Drawing.Brushes.Black, 1)
            ' Drawing line to screen.
            e.Graphics.DrawLine(myPen, p1, p2)
            iTopMargin = iTopMargin + lineHeigh10

            e.Graphics.DrawString(getEntityType() & " " & "(" & m_refundAccountID.ToString & ")", font10ri, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin) 'Invoice to
            ' dw

            iTopMargin = iTopMargin + lineHeigh12
            ' A negative index means the refund account has no account-type address. Only the name
            ' is printed then, and the shared line count drops to 1 so the spacing below leaves
            ' room for one line; that value stays in globals1 after printing.
            If adrTo >= 0 Then
                e.Graphics.DrawString(Addresses.AddressString(dtToAdr, m_refundAccountName, adrTo, True).Trim, font11r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)
            Else
                globals1.AddressLinesInString = 1
                e.Graphics.DrawString(m_refundAccountName, font11r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)
            End If

            iTopMargin = iTopMargin + (lineHeigh10 * globals1.AddressLinesInString)
            ' dw
            iTopMargin = iTopMargin + lineHeigh10
            ' draws line below address
            Dim tp1 As New System.Drawing.Point(e.MarginBounds.Left, iTopMargin)
            Dim tp2 As New System.Drawing.Point(e.MarginBounds.Right, iTopMargin)
            ' Drawing line to screen.
            e.Graphics.DrawLine(System.Drawing.Pens.Black, tp1, tp2)

            iTopMargin = iTopMargin + lineHeigh10

            'print payment account i.e. AccountID & name'
            If m_refundBankAccountMode = True Then
                ' Shown only in bank mode, because only then did the refund post against
                ' m_bankAccountID.
                e.Graphics.DrawString("Payment Account: ", font11r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)
                e.Graphics.DrawString(txtAccountID.Text & "  " & txtAccountName.Text, font11r, System.Drawing.Brushes.Black, iLeftMargin + 150, iTopMargin)
                iTopMargin = iTopMargin + lineHeigh12
            End If

            e.Graphics.DrawString("Transaction Date: ", font11r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)
            e.Graphics.DrawString(Now().ToString(settings.getDisplayDateformat()), font11r, System.Drawing.Brushes.Black, iLeftMargin + 150, iTopMargin)

            iTopMargin = iTopMargin + lineHeigh12
            e.Graphics.DrawString("Reference: ", font11r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)
            ' btnBalancePayment_Click fills this with the note number and its date, and the user
            ' may have edited it.
            e.Graphics.DrawString(txtRefundReference.Text, font11r, System.Drawing.Brushes.Black, iLeftMargin + 150, iTopMargin)

            ' value
            iTopMargin = iTopMargin + lineHeigh12
            Dim strForeign As String = ""
            Dim refundValue As Decimal = 0.0
            ' txtRefundValue.Tag holds the selected payment's value before conversion; it is
            ' parsed into refundValue for the foreign line.
            verifyDecimal.valid(CStr(txtRefundValue.Tag), refundValue)

            If m_multiCurrency = True Then
                ' The foreign line shows the stored refund value unconverted, with the account
                ' currency symbol.
                strForeign = "     Foreign @ " & (m_ConversionRate).ToString & "  " & "Value: " & m_CurrencySymbol & (refundValue).ToString(strRoundDec)
            End If

            e.Graphics.DrawString("Value:", font11r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)
            ' Home value is the stored value divided by the rate, e.g. 125 / 1.25 = 100.00 in the
            ' home symbol. Tag is an Object, so the division is late-bound.
            e.Graphics.DrawString(My.Settings.CurrencySymbol & Convert.ToDecimal(txtRefundValue.Tag / m_ConversionRate).ToString(strRoundDec) & " " & strForeign, font11r, System.Drawing.Brushes.Black, iLeftMargin + 150, iTopMargin)

            iTopMargin = iTopMargin + lineHeigh10
            iTopMargin = iTopMargin + lineHeigh10
            ' draws line below address
            Dim vp1 As New System.Drawing.Point(e.MarginBounds.Left, iTopMargin)
            Dim vp2 As New System.Drawing.Point(e.MarginBounds.Right, iTopMargin)
            ' Drawing line to screen.
            e.Graphics.DrawLine(System.Drawing.Pens.Black, vp1, vp2)

            iTopMargin = iTopMargin + lineHeigh10

            e.Graphics.DrawString("Transaction No: " & txtJournalNo.Text, font11r, System.Drawing.Brushes.Black, iLeftMargin, iTopMargin)

            font16bu.Dispose()
            font12r.Dispose()
            font10r.Dispose()
            font10ri.Dispose()
            font10rb.Dispose()
            font11r.Dispose()
            myPen.Dispose()
            pc = pc + 1
            PrintFunctions.printStandardFooter(1, 1, e)

        Catch ex As Exception
            ' Error message.
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)

        End Try
        Exit Sub

    End Sub


    Private Sub btnCopyToClipBoard_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Copies every loaded row, not just the page on screen.
        Clipboard.SetDataObject(Strings2.TableToString(dtRecords, True), True)

    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdexcel()

    End Sub

    ''' <summary>
    ''' Exports the whole invoice table, all pages.
    ''' </summary>
    Private Sub stdexcel()
        Dim ep As New ExcelPrintData
        ep.CopyToExcel(dtRecords, "")

    End Sub

    ''' <summary>
    ''' Re-reads the bank balance, reapplies the decimal mode and reloads the current tab with its
    ''' dates reset to today.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        If ledgerBal() = False Then Exit Sub

        setDecimalPoints()
        fromDate = Now
        tillDate = Now
        Dim tab2 As TabItem = CType(TabControl1.SelectedItem, TabItem)
        loadPage(tab2.Name.ToString, True)

    End Sub


    Private Sub cmdCopyListBox2ClipBoard_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Clipboard.SetDataObject(Strings2.TableToString(dtRecords, True), True) ' dt as string

    End Sub



    ''' <summary>
    ''' Sets the title from the ledger wording and, when an invoice filter was passed, hides every
    ''' date navigation control so the invoice view cannot be moved to other dates.
    ''' </summary>
    Private Sub statBarSettings()

        Me.Title = getEntityType() & " Payments Administration"
        WindowTitle = getEntityType() & " Payments Administration"

        If (m_Ledger = "SL") Then
            txtAccountID.ToolTip = "paid into account"
        ElseIf (m_Ledger = "PL") Then
            txtAccountID.ToolTip = "paid from account"
        End If

        ' hide date actions if invoice link used to call page
        If m_InvoiceIDFilter > 0 Then
            ' Hidden rather than Collapsed, so the toolbar keeps its layout.
            DatePickerTransaction.Visibility = System.Windows.Visibility.Hidden
            btnPreviousDay.Visibility = System.Windows.Visibility.Hidden
            btnNextDay.Visibility = System.Windows.Visibility.Hidden
            btnSelectNewDate.Visibility = System.Windows.Visibility.Hidden
            sep1.Visibility = System.Windows.Visibility.Hidden
            chkMonthInterval.Visibility = System.Windows.Visibility.Hidden
        End If

    End Sub


    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        ' Opens the manual at its bank section, non-modally.
        Dim window As New ManualWindow(UserManual.BankIndex, WindowTitle)
        window.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        window.Show()

    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The page is not kept alive, so the next visit builds a new instance and reloads
        ' everything.
        KeepAlive = False
        Dim nextPage As New AccountActivityPage
        Dim objNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        objNavigationService.Navigate(nextPage)

    End Sub


    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' Underlines a link-styled text block while the mouse is over it; MouseLeave removes the
        ' underline.
        Dim textblock As TextBlock = CType(e.Source, TextBlock)
        textblock.TextDecorations = TextDecorations.Underline

    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim textblock As TextBlock = CType(e.Source, TextBlock)
        textblock.TextDecorations = Nothing

    End Sub


    ''' <summary>
    ''' Checked means 2 decimal places and unchecked 4; the checkbox caption shows the active mode.
    ''' strRoundDec is applied on the next redraw, not to text already shown.
    ''' </summary>
    Private Sub setDecimalPoints()
        If chkDecimals.IsChecked = True Then
            chkDecimals.Content = "2 d"
            decimalsInv = 2
            strRoundDec = "N2"
        Else
            chkDecimals.Content = "4 d"
            decimalsInv = 4
            strRoundDec = "N4"
        End If
    End Sub

    Private Sub chkDecimals_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Ignored while settings are being applied; otherwise the grid is reloaded so amounts
        ' redraw with the new format.
        If lf = 0 Then Exit Sub
        setDecimalPoints()
        fromDate = Now
        tillDate = Now
        Dim tab2 As TabItem = CType(TabControl1.SelectedItem, TabItem)
        loadPage(tab2.Name.ToString, True)
        e.Handled = True

    End Sub


    ''' <summary>
    ''' After a new bank account is chosen only the balance and account fields are refreshed; the
    ''' invoice list stays as loaded until the next reload.
    ''' </summary>
    Private Sub ChangeBankAccount_Click(sender As Object, e As RoutedEventArgs)
        Dim window As New AccountSelectDialog(0, True)
        window.Top = (SystemParameters.PrimaryScreenHeight - window.Height) / 2
        window.Left = (SystemParameters.PrimaryScreenWidth - window.Width) / 2

        If window.ShowDialog() = True Then
            'set account Id
            m_bankAccountID = window.rtnAccountID
            'get balance
            ledgerBal()
        End If

    End Sub

    Private Sub TabControl1_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Assigning SelectedIndex during load would otherwise reload before the rest of the
        ' settings are in place.
        If lf = 0 Then Exit Sub

        TabControl1.Focus()
        fromDate = Now
        tillDate = Now
        Dim tab2 As TabItem = CType(TabControl1.SelectedItem, TabItem)

        loadPage(tab2.Name.ToString, True)

        ' Clears the journal number so a receipt printed on the new tab does not show the other
        ' tab's transaction.
        txtJournalNo.Foreground = Brushes.Blue
        txtJournalNo.Text = Convert.ToString(0)

        ' SelectionChanged bubbles, so marking it handled keeps it from reaching the page's
        ' ancestors.
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Central loader for both tabs. Dates are reset before the lf check, so they are reset even
    ''' while the page is still loading.
    ''' </summary>
    Private Sub loadPage(ByVal tabname As String, ByVal resetDates As Boolean)
        ' sets date fields when page is loaded:
        ' resetdates - false, date is as is
        ' resetdates - true, dates are set to today

        If resetDates = True Then
            fromDate = Now
            tillDate = Now
        End If

        ' lf is 0 during Page_Loaded setup and while chkMonthInterval_Click re-assigns the picker
        ' date.
        If lf = 0 Then Exit Sub

        txtPrevious.Visibility = System.Windows.Visibility.Hidden 'hide nav links
        txtNext.Visibility = System.Windows.Visibility.Hidden
        lblCurrentPage.Visibility = System.Windows.Visibility.Hidden
        lblPageOf.Visibility = System.Windows.Visibility.Hidden
        lblPageCount.Visibility = System.Windows.Visibility.Hidden

        ' Invoice tab: shows the pager and, unless an invoice filter is active, the date controls,
        ' then fetches and draws the list for the picked day or month.
        If tabname = "TabPageReverseInvoice" Then
            If m_InvoiceIDFilter <= 0 Then
                chkMonthInterval.Visibility = System.Windows.Visibility.Visible
                DatePickerTransaction.Visibility = System.Windows.Visibility.Visible
                btnPreviousDay.Visibility = System.Windows.Visibility.Visible
                btnNextDay.Visibility = System.Windows.Visibility.Visible
                sep1.Visibility = System.Windows.Visibility.Visible
                btnSelectNewDate.Visibility = System.Windows.Visibility.Visible
            End If

            txtPrevious.Visibility = System.Windows.Visibility.Visible 'show nav links
            txtNext.Visibility = System.Windows.Visibility.Visible
            lblCurrentPage.Visibility = System.Windows.Visibility.Visible
            lblPageOf.Visibility = System.Windows.Visibility.Visible
            lblPageCount.Visibility = System.Windows.Visibility.Visible

            Dim dataField As New glData
            ' A False result stops the load and leaves the previous list on screen.
            If settings.DateInterval(DatePickerTransaction, dataField, Convert.ToBoolean(chkMonthInterval.IsChecked), fromDate, tillDate, False) = False Then
                Exit Sub
            End If

            ' A new fetch always starts from the first page.
            pagerowstartcount = 0
            pagerowendcount = 0
            getInvoiceListDB(fromDate, tillDate)
            DatePickerTransaction.Focus()


            txtJournalNo.Text = Convert.ToString(0)
            txtJournalNo.Foreground = Brushes.DarkBlue

        ElseIf tabname = "TabPageAccountRefunds" Then
            ' Collapsed, unlike Hidden, frees the toolbar space, since the refund tab has no date
            ' range.
            DatePickerTransaction.Visibility = System.Windows.Visibility.Collapsed
            chkMonthInterval.Visibility = System.Windows.Visibility.Collapsed
            btnPreviousDay.Visibility = System.Windows.Visibility.Collapsed
            btnNextDay.Visibility = System.Windows.Visibility.Collapsed
            btnSelectNewDate.Visibility = System.Windows.Visibility.Collapsed
            sep1.Visibility = System.Windows.Visibility.Collapsed

            Dim tab2 As TabItem = CType(TabControl1.SelectedItem, TabItem)
            ' Tab header wording follows the ledger, e.g. the customer heading for "SL".
            tab2.Header = getEntityType() & " OverPayment Reverse"

            getRefundAccountHdr()
            ' Both status fields show the preview text until a refund is posted.
            txtRefundNo.Text = Strings1.StatusPreview()

            txtRowCount.Text = Strings1.StatusPreview()

        End If

    End Sub

    Private Sub MouseUp_NavJournalNo(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        KeepAlive = True
        Dim textblock As TextBlock = CType(e.Source, TextBlock)
        ' The text block's text is parsed as the journal number; non-numeric text throws here.
        Dim Jr As Long = CType(textblock.Text, Long)

        Dim window As New JournalEntryPage(Jr)

        ' KeepAlive keeps this page's state so navigating back returns to the same view.
        KeepAlive = True
        Dim objNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        objNavigationService.Navigate(window)
        textblock.Foreground = Brushes.DarkRed

    End Sub

    Private Sub cmbDefaultPayMethod_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Handling the event here keeps a combo box's SelectionChanged from bubbling up to
        ' TabControl1_SelectionChanged and reloading the tab.
        e.Handled = True

    End Sub

    ''' <summary>
    ''' get account source
    ''' </summary>
    Private Function getSourceID() As Int32
        ' Maps the ledger code to the account source used by address loads, postings and dialogs;
        ' any other ledger code returns 0.
        Dim src As Integer
        If m_Ledger = "PL" Then
            src = ReportEnums.Source.Supplier

        ElseIf m_Ledger = "SL" Then
            src = ReportEnums.Source.Customer

        End If

        Return src

    End Function

    ''' <summary>
    ''' get entity type wording
    ''' </summary>
    Private Function getEntityType() As String
        ' Supplier wording for "PL", customer wording for "SL", empty otherwise.
        Dim AccountTypeWording As String = ""

        If m_Ledger = "PL" Then
            AccountTypeWording = Strings1.EntityHeaderSupplier()

        ElseIf m_Ledger = "SL" Then
            AccountTypeWording = Strings1.EntityHeaderCustomer()

        End If

        Return AccountTypeWording

    End Function

    ''' <summary>
    ''' Expects exactly one row for the bank account. Any other count shows "not found" and zeroes
    ''' m_bankAccountID but still returns True; False comes only from an exception. On first load
    ''' this runs before setDecimalPoints, so the balance uses the default "N2" format.
    ''' </summary>
    Private Function ledgerBal() As Boolean
        Try
            Me.Cursor = Cursors.Wait
            Dim dtBankHeader As New DataTable
            dtBankHeader = Functions1.AccountBalanceGL(m_bankAccountID)

            txtBalance.Foreground = Brushes.Black
            If dtBankHeader.Rows.Count = 1 Then
                txtBalance.Text = Strings2.BalanceSuffix(My.Settings.CurrencySymbol, CType(dtBankHeader.Rows(0)("BalanceValue"), Decimal), strRoundDec)
                txtAccountID.Text = m_bankAccountID.ToString
                txtAccountName.Text = CType(dtBankHeader.Rows(0)("AccountName"), String)

            Else
                txtAccountID.Text = m_bankAccountID.ToString
                txtAccountName.Text = "not found"
                ' The textbox keeps the requested ID while the field is zeroed, so the display and
                ' the posting account differ until a valid account is chosen.
                m_bankAccountID = 0
                txtAccountID.ToolTip = "Balance: not found"

            End If
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            ' Error message.
            Dim errormessage As String = Me.Title & ",  Error - unable to get bank account details "
            ErrorLog.WriteMsg(errormessage, ex, False)
            Return False
        End Try

        Return True

    End Function

    Private Sub MouseUp_HyperLinkChangeAccount(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Same flow as ChangeBankAccount_Click but opens the dialog with False as its second
        ' argument and also refreshes the page title.
        Dim window As New AccountSelectDialog(0, False)
        window.Top = (SystemParameters.PrimaryScreenHeight - window.Height) / 2
        window.Left = (SystemParameters.PrimaryScreenWidth - window.Width) / 2

        If window.ShowDialog() = True Then
            'set account Id
            m_bankAccountID = window.rtnAccountID

            'get balance
            statBarSettings()
            ledgerBal()
        End If
        Exit Sub

    End Sub
    Private Sub MouseUp_HyperLinkBankAccountIDTransactions(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim textblock As TextBlock = CType(e.Source, TextBlock)
        ' show ledger
        KeepAlive = True
        Dim objNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        ' Opens reconciliation for the current bank account; KeepAlive above preserves this page
        ' for the way back.
        Dim window As New ReconciliationPage(m_bankAccountID, False)
        objNavigationService.Navigate(window)
        textblock.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub
    Private Sub MouseUp_HyperLinkAccountIDTransactions(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' The click source here is a Run inside text, not a TextBlock, so the cast differs from
        ' the other link handlers.
        Dim textblock As Documents.Run = CType(e.Source, Documents.Run)
        ' show ledger
        KeepAlive = True
        Dim objNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim window As New AccountTransactionsPage(m_Ledger, m_refundAccountID)
        objNavigationService.Navigate(window)
        textblock.Foreground = Brushes.DarkRed
        e.Handled = True

    End Sub


    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        Dim tab2 As TabItem = CType(TabControl1.SelectedItem, TabItem)
        ' Passes False so a custom range chosen through btnSelectNewDate_Click is not reset to
        ' today before loadPage runs.
        loadPage(tab2.Name.ToString, False)
        e.Handled = True
    End Sub

    Private Sub chkMonthInterval_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' lf is held at 0 so that re-assigning the date below does not reload; clearing and
        ' re-setting SelectedDate makes the picker redraw in the new day or month format. One
        ' reload follows at the end.
        lf = 0
        setDateFormat()

        Dim ca As DateTime = CType(DatePickerTransaction.SelectedDate, DateTime)
        DatePickerTransaction.SelectedDate = Nothing
        DatePickerTransaction.SelectedDate = ca
        lf = 1
        Dim tab2 As TabItem = CType(TabControl1.SelectedItem, TabItem)
        loadPage(tab2.Name.ToString, True)

    End Sub

    ''' <summary>
    ''' Switches the picker's display format by changing the first method parameter of the
    ''' ObjectDataProvider resource; Refresh re-runs the provider so bound text picks up the new
    ''' format.
    ''' </summary>
    Private Sub setDateFormat()

        Dim strFmt As ObjectDataProvider = Me.Resources("strFormat2")

        ' IsChecked is a nullable Boolean, so an indeterminate state makes this test not true and
        ' falls into the month branch.
        If chkMonthInterval.IsChecked = Not True Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"
            strFmt.MethodParameters(0) = settings.getDisplayDateformat()
        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"
            ' Month mode shows the full month name and the year.
            strFmt.MethodParameters(0) = "MMMM  yyyy"
        End If
        strFmt.Refresh()

    End Sub
    ' up and down date buttons
    Private Sub btnPreviousDay_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Steps one day or one month; the new SelectedDate raises SelectedDateChanged, which
        ' reloads the list.
        If chkMonthInterval.IsChecked = Not True Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(-1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(-1)
        End If
    End Sub

    Private Sub btnNextDay_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If chkMonthInterval.IsChecked = Not True Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(1)
        End If

    End Sub


    Private Sub btnSelectNewDate_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim window As New CmpFromToDialog()
        window.Top = (SystemParameters.PrimaryScreenHeight - window.Height) / 2
        window.Left = (SystemParameters.PrimaryScreenWidth - window.Width) / 2
        window.DateFrom.SelectedDate = fromDate
        window.DateTo.SelectedDate = tillDate
        window.ShowDialog()
        If window.DialogResult = True Then
            ' Dimming the single-date picker marks that the list now follows the custom range
            ' rather than the picker.
            DatePickerTransaction.Opacity = 0.1
            fromDate = window.DateFrom.SelectedDate
            tillDate = window.DateTo.SelectedDate
            Dim tab2 As TabItem = CType(TabControl1.SelectedItem, TabItem)
            loadPage(tab2.Name.ToString, False)
        End If
    End Sub

    ''' <summary>
    ''' enter page number in textbox
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub lblCurrentPage_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' Jumps to a typed page number when Enter is pressed. Numbers past the end are clamped to
        ' the last page: with 30 rows, typing 5 gives page 3 and start index 24.
        If (e.Key = System.Windows.Input.Key.Return Or e.Key = Key.Enter Or e.Key = Key.Return) AndAlso isWholeNumber.valid(lblCurrentPage.Text) Then
            If dtRecords.Rows.Count = 0 Then Exit Sub
            Dim pagecount As Integer = CType(lblCurrentPage.Text, Integer)
            If pagecount > Math.Ceiling(dtRecords.Rows.Count / rowspan) Then
                pagecount = Math.Ceiling(dtRecords.Rows.Count / rowspan)
            End If
            ' A typed 0 becomes -1 here and gives a start of -12; setBody draws no rows for a
            ' negative start.
            pagecount = pagecount - 1
            pagerowstartcount = rowspan * pagecount

            setContent(False)
            e.Handled = True
        End If
    End Sub
    ''' nav end page
    Private Sub MouseUp_NavEndPage(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' The page count is turned into text and back into an Int32 implicitly. With 30 rows that
        ' is 3, so the start is 24; an empty table gives -12 and no rows.
        Dim pagecount As Int32 = Math.Ceiling(dtRecords.Rows.Count / rowspan).ToString
        pagecount = pagecount - 1
        pagerowstartcount = rowspan * pagecount
        setContent(False)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Rebuilds the grid for the current page: paging state and pager labels go to
    ''' RGrid.SetUpContentGrid, then column widths, header row 0, a divider in row 1 and the body
    ''' rows from setBody.
    ''' </summary>
    Private Sub setContent(ByVal resetPageCount As Boolean)
        '' grid index row 0
        If resetPageCount = True Then
            pagerowstartcount = 0
            pagerowendcount = 0          ' the array index for each
        End If
        RGrid.SetUpContentGrid(dg1, rowspan, pagerowstartcount, pagerowendcount, dtRecords.Rows.Count, txtRowCount, lblCurrentPage, lblPageCount, hypNext, hypPrevious)

        'set number of columns required

        Dim columncount As Integer
        Dim lastcol As ColumnDefinition
        Dim colspan As Integer
        ' Columns 0 to Count - 3 are shown, so the last two table columns never appear; a 9-column
        ' table shows columns 0 to 6 plus the button column.
        Dim colOffset As Integer = 3     'reduce by for hidden columns

        For colspan = 0 To dtRecords.Columns.Count - colOffset
            columncount = columncount + 1
            Dim c8 As New ColumnDefinition
            ' Name takes the remaining width; Paid keeps at least 125 units for its editable box;
            ' all other columns size to content.
            If dtRecords.Columns(colspan).ColumnName = "Name" Then
                c8.Width = New GridLength(1, GridUnitType.Star)

                dg1.ColumnDefinitions.Add(c8)
            ElseIf dtRecords.Columns(colspan).ColumnName = "Paid" Then
                c8.Width = New GridLength(1, GridUnitType.Auto)
                c8.MinWidth = 125
                dg1.ColumnDefinitions.Add(c8)
            Else
                c8.Width = New GridLength(1, GridUnitType.Auto)
                dg1.ColumnDefinitions.Add(c8)

            End If

        Next

        ' Stays at least 1 even if the table has too few columns for the loop to run.
        If columncount = 0 Then columncount = 1
        ' last column - ie update button
        lastcol = New ColumnDefinition
        lastcol.Width = New GridLength(1, GridUnitType.Auto)
        lastcol.MinWidth = 55
        dg1.ColumnDefinitions.Add(lastcol)

        ' Counts the button column, so the divider and row backgrounds span every column including
        ' it.
        columncount = columncount + 1

        ' Header row 0; each header carries a sort menu whose items hold the column index.
        For col = 0 To dtRecords.Columns.Count - colOffset
            If dtRecords.Columns(col).ColumnName.ToString = "Discount" Then
                dg1.Children.Add(getColHeaderTextblock(0, col, dtRecords.Columns(col).ColumnName.ToString, "Invoice payment discount, if any", HorizontalAlignment.Left))

            ElseIf dtRecords.Columns(col).ColumnName.ToString = "Paid" Then
                dg1.Children.Add(getColHeaderTextblock(0, col, Strings2.setMiddleSpace(dtRecords.Columns(col).ColumnName.ToString), "Enter payment to reverse", HorizontalAlignment.Right))

            Else
                dg1.Children.Add(getColHeaderTextblock(0, col, Strings2.setMiddleSpace(dtRecords.Columns(col).ColumnName.ToString), Strings2.setMiddleSpace(dtRecords.Columns(col).ColumnName.ToString), HorizontalAlignment.Left))

            End If
        Next


        ' draw line at bottom of rows - grey
        Dim rectangle51 As New System.Windows.Shapes.Rectangle
        rectangle51.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        rectangle51.Stroke = Brushes.DarkGray
        rectangle51.StrokeThickness = 1
        Controls.Grid.SetRow(rectangle51, 1)
        Controls.Grid.SetColumn(rectangle51, 0)
        Controls.Grid.SetColumnSpan(rectangle51, columncount)
        dg1.Children.Add(rectangle51)
        ' columncount is passed on as the span for each row's background element.
        setBody(colOffset, columncount) 'include final column info


    End Sub

    ''' <summary>
    ''' Adds one grid row per table row on the current page, starting at grid row 2 below the header
    ''' and divider. Each row gets an alternating background, one cell per shown column and a
    ''' reverse button in the extra last column.
    ''' </summary>
    Private Sub setBody(ByVal columnoffset As Integer, ByVal colspan As Integer)
        ''' set up Rows
        Dim actualTableRow As Integer
        Dim currentrow As Integer = 2 ' temp_rows row start

        ' alternate rows grouped if end passed
        If pagerowstartcount < 0 Then Exit Sub
        ' Equal start and end means an empty page, so nothing is drawn.
        If pagerowstartcount = pagerowendcount Then Exit Sub

        For actualTableRow = pagerowstartcount To pagerowendcount - 1
            ' dtRecords contains ID field at 0 (hidden from view)
            If currentrow Mod 2 = 0 Then
                ' Even grid rows get RGrid.StackPanel and odd rows RGrid.Border as their
                ' background, which gives the alternating shading.
                dg1.Children.Add(RGrid.StackPanel(currentrow, 0, colspan))
            Else
                dg1.Children.Add(RGrid.Border(currentrow, 0, colspan))
            End If

            Dim colx = 0 ' table column
            ' Must use the same upper bound as setContent so every cell lands in a defined column.
            For colx = 0 To dtRecords.Columns.Count - columnoffset   ' skip first column
                Dim colName = dtRecords.Columns(colx).ColumnName.ToString

                If colName = "Date" Then
                    ' The stored date is parsed and shown in the current culture's short date
                    ' form.
                    dg1.Children.Add(RGrid.ContentTextblock(currentrow, colx, (DateTime.Parse(dtRecords.Rows(actualTableRow).Item(colx)).ToShortDateString), HorizontalAlignment.Left, True))

                ElseIf colName = "Jr" Then
                    ' hyperlink
                    dg1.Children.Add(getTextblockJournalHyperLink(currentrow, colx, dtRecords.Rows(actualTableRow).Item("Jr")))
                ElseIf colName = "InvoiceNo" Then
                    ' The Tag keeps the dtRecords row index, which the click handler uses to read
                    ' the hidden InvoiceID.
                    dg1.Children.Add(getTextblockInvoiceNoHyperLink(currentrow, colx, dtRecords.Rows(actualTableRow).Item("InvoiceNo"), actualTableRow))

                ElseIf colName = "AccountNo" Then
                    dg1.Children.Add(getTextblockAccountNoHyperLink(currentrow, colx, dtRecords.Rows(actualTableRow).Item("AccountNo"), actualTableRow))
                ElseIf colName = "InvoiceValue" Then
                    dg1.Children.Add(RGrid.ContentTextblock(currentrow, colx, Convert.ToDecimal(dtRecords.Rows(actualTableRow).Item(colx)).ToString(strRoundDec), HorizontalAlignment.Right, True))
                ElseIf colName = "Discount" Then
                    dg1.Children.Add(RGrid.ContentTextblock(currentrow, colx, Convert.ToDecimal(dtRecords.Rows(actualTableRow).Item(colx)).ToString(strRoundDec), HorizontalAlignment.Right, True))
                ElseIf colName = "Paid" Then
                    ' The Paid cell is an editable box, and it must be the last shown column:
                    ' btnUpdate_Click finds it as the child added just before the row's button.
                    dg1.Children.Add(getContentTextbox(currentrow, colx, dtRecords.Rows(actualTableRow).Item(colx), actualTableRow))
                ElseIf colName = "ConversionRate" Then
                    dg1.Children.Add(RGrid.ContentTextblock(currentrow, colx, Convert.ToDecimal(dtRecords.Rows(actualTableRow).Item(colx)).ToString(strRoundDec), HorizontalAlignment.Right, True))

                Else

                    dg1.Children.Add(RGrid.ContentTextblock(currentrow, colx, dtRecords.Rows(actualTableRow).Item(colx).ToString, HorizontalAlignment.Left, True))

                End If

            Next

            ' After the loop colx is one past the last shown column, e.g. 7 for a 9-column table,
            ' which is exactly the extra column setContent added for the button.
            dg1.Children.Add(getUpdateBtn(currentrow, colx, actualTableRow, dtRecords.Rows(actualTableRow).Item("Paid")))

            currentrow = currentrow + 1


        Next
    End Sub

    ''' <summary>
    ''' Link-style text block whose Tag is the dtRecords row index; clicking opens the account page
    ''' for that row's AccountNo.
    ''' </summary>
    Private Function getTextblockAccountNoHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBlock
        Dim tb As New TextBlock
        tb.ToolTip = "View account details"
        tb.Tag = linkrow
        tb.Foreground = Brushes.Black
        AddHandler tb.MouseUp, AddressOf HyperLinkforAccountNo_MouseUp
        AddHandler tb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler tb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        tb.Text = Text
        tb.Margin = New Thickness(5, 0, 10, 0)
        tb.HorizontalAlignment = HorizontalAlignment.Left
        tb.VerticalAlignment = VerticalAlignment.Center
        Controls.Grid.SetRow(tb, row)
        Controls.Grid.SetColumn(tb, col)
        Return tb
    End Function

    ''' <summary>
    ''' Same as the account link, but clicking opens the invoice copy for the row's InvoiceID.
    ''' </summary>
    Private Function getTextblockInvoiceNoHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBlock
        Dim tb As New TextBlock
        tb.ToolTip = "View invoice details"
        tb.Tag = linkrow
        tb.Foreground = Brushes.Black
        AddHandler tb.MouseUp, AddressOf HyperLinkforInvoiceNo_MouseUp
        AddHandler tb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler tb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        tb.Text = Text
        tb.Margin = New Thickness(5, 0, 10, 0)
        tb.HorizontalAlignment = HorizontalAlignment.Left
        tb.VerticalAlignment = VerticalAlignment.Center
        Controls.Grid.SetRow(tb, row)
        Controls.Grid.SetColumn(tb, col)
        Return tb
    End Function

    ' goto hyper link invoiceno details
    Private Sub HyperLinkforInvoiceNo_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' find invoiceID
        Dim textblock As TextBlock = CType(e.Source, TextBlock)
        Dim row As Integer = CType(textblock.Tag, Integer)
        KeepAlive = True
        ' InvoiceID is kept in the table even though the grid never displays it.
        Dim InvoiceID As Integer = CType(dtRecords.Rows(row).Item("InvoiceID"), Integer)
        loadInvoiceDetails(InvoiceID, m_Ledger)
        textblock.Foreground = Brushes.DarkRed

        Exit Sub

    End Sub

    ' goto hyper link accountno details
    Private Sub HyperLinkforAccountNo_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' find row no
        Dim textblock As TextBlock = CType(e.Source, TextBlock)
        Dim row As Integer = CType(textblock.Tag, Integer)
        KeepAlive = True
        ' The AccountNo cell must convert to Integer; the account page opens for this page's
        ' ledger.
        Dim window As New AccountPage(m_Ledger, CType(dtRecords.Rows(row).Item("AccountNo"), Integer))
        NavigationService.Navigate(window)
        textblock.Foreground = Brushes.DarkRed

        Exit Sub

    End Sub

    Private Sub TextBlockforHyperLink_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim textblock As TextBlock = CType(e.Source, TextBlock)
        textblock.TextDecorations = TextDecorations.Underline

    End Sub

    Private Sub TextBlockforHyperLink_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim textblock As TextBlock = CType(e.Source, TextBlock)
        textblock.TextDecorations = Nothing

    End Sub

    ''' <summary>
    ''' Header cell with a context menu for sorting; both menu items carry the column index in Tag
    ''' for the sort handlers.
    ''' </summary>
    Private Function getColHeaderTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal Tooltip As String, ByVal HorizontalAlignment As HorizontalAlignment) As TextBlock
        Dim tb As New TextBlock  'Invoice No header
        tb.Margin = New Thickness(8, 0, 8, 0)
        tb.Text = Text
        tb.ToolTip = Tooltip
        tb.HorizontalAlignment = HorizontalAlignment
        tb.VerticalAlignment = VerticalAlignment.Center
        tb.FontSize = 12
        tb.FontWeight = FontWeights.Normal

        ' add context menu
        Dim cm As New ContextMenu
        ' ascending
        Dim ams As New MenuItem
        ams.Tag = col
        ams.Header = "Ascending"
        AddHandler ams.Click, AddressOf ContextMenuSortAscending_Click
        ' descending
        Dim dms As New MenuItem
        dms.Tag = col
        dms.Header = "Descending"
        AddHandler dms.Click, AddressOf ContextMenuSortDescending_Click

        cm.Items.Add(ams)
        cm.Items.Add(dms)
        tb.ContextMenu = cm

        Controls.Grid.SetRow(tb, row)
        Controls.Grid.SetColumn(tb, col)
        Return tb
    End Function

    Private Sub ContextMenuSortAscending_Click(sender As Object, e As RoutedEventArgs)
        ' sort listitems ascending
        Dim mi As MenuItem = CType(e.Source, MenuItem)
        ' The sorted result is copied into dtRecords and the grid is rebuilt from page one, so
        ' every row-index Tag matches the new order.
        dtRecords = tableSort.sorted(dtRecords, CType(mi.Tag, Integer), True, Nothing).Copy()
        setContent(True)
    End Sub

    Private Sub ContextMenuSortDescending_Click(sender As Object, e As RoutedEventArgs)
        ' sort listitems descending
        Dim mi As MenuItem = CType(e.Source, MenuItem)
        dtRecords = tableSort.sorted(dtRecords, CType(mi.Tag, Integer), False, Nothing).Copy()
        setContent(True)
    End Sub

    Private Sub loadInvoiceDetails(ByVal InvoiceID As Integer, ByVal Ledger As String)
        ' Opens the invoice copy with 0 as its third argument; KeepAlive preserves this page for
        ' the way back.
        Dim window As New InvoiceCopyPage(InvoiceID, Ledger, 0)
        KeepAlive = True
        Dim objNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        objNavigationService.Navigate(window)

    End Sub
    ' goto hyper link journal
    Private Function getTextblockJournalHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Jr As Long) As TextBlock
        ' The journal number is kept in Tag as a Long and shown as text; clicking opens that
        ' journal entry.
        Dim tb As New TextBlock
        tb.ToolTip = "View journal transaction"
        tb.Tag = Jr ' jump  to Jr
        tb.Foreground = Brushes.Black
        AddHandler tb.MouseUp, AddressOf HyperLinkforJournalNo_MouseUp
        AddHandler tb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler tb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        tb.Text = CType(Jr, String)
        tb.Margin = New Thickness(5, 0, 10, 0)
        tb.HorizontalAlignment = HorizontalAlignment.Left
        tb.VerticalAlignment = VerticalAlignment.Center
        Controls.Grid.SetRow(tb, row)
        Controls.Grid.SetColumn(tb, col)
        Return tb
    End Function

    Private Sub HyperLinkforJournalNo_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        KeepAlive = True
        Dim textblock As TextBlock = CType(e.Source, TextBlock)
        Dim Jr As Long = CType(textblock.Tag, Long)

        Dim window As New JournalEntryPage(Jr)

        KeepAlive = True
        Dim objNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        objNavigationService.Navigate(window)
        textblock.Foreground = Brushes.DarkRed

    End Sub

    ' prev
    Private Sub hypPrevious_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Moves one page back or forward; setContent redraws with the new start index.
        KeepAlive = False
        pagerowstartcount = pagerowstartcount - rowspan
        setContent(False)

    End Sub
    ' next
    Private Sub hypNext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        KeepAlive = False
        pagerowstartcount = pagerowstartcount + rowspan
        setContent(False)

    End Sub

    ''' <summary>
    ''' Builds the Paid box for one row, with Tag holding the dtRecords row index. A positive amount
    ''' is styled dark blue with edit hover handlers; zero or negative is shown black as an already
    ''' reversed payment.
    ''' </summary>
    Private Function getContentTextbox(ByVal row As Integer, ByVal col As Integer, ByVal Amount As Decimal, ByVal linkrow As Integer) As TextBox
        ' shows payment on invoice
        Dim tb As New TextBox
        ' set for edit
        tb.IsUndoEnabled = False
        tb.Text = Amount.ToString(strRoundDec)
        tb.Tag = linkrow

        tb.Background = Brushes.Transparent
        If Amount > 0 Then
            tb.IsReadOnly = False
            tb.Foreground = Brushes.DarkBlue
            AddHandler tb.MouseEnter, AddressOf RGrid.TextBoxEditMode_MouseEnter
            AddHandler tb.MouseLeave, AddressOf TextBoxEditMode_MouseLeave
            tb.ToolTip = Strings1.StatusUpdate()
        Else
            tb.IsReadOnly = False
            tb.Foreground = Brushes.Black
            tb.ToolTip = "Reversed payment"
        End If
        tb.Margin = New Thickness(8, 0, 6, 0)
        tb.TextWrapping = TextWrapping.NoWrap

        tb.BorderBrush = Brushes.LightBlue
        tb.BorderThickness = New Thickness(0)
        tb.HorizontalAlignment = HorizontalAlignment.Stretch
        tb.HorizontalContentAlignment = Windows.HorizontalAlignment.Right
        tb.VerticalContentAlignment = Windows.VerticalAlignment.Center
        tb.VerticalAlignment = VerticalAlignment.Stretch
        Controls.Grid.SetRow(tb, row)
        Controls.Grid.SetColumn(tb, col)
        Return tb
    End Function

    '' end getcontenttextbox
    Private Sub TextBoxEditMode_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' On leaving an edited Paid box, a value that does not parse is marked yellow; a valid one
        ' clears the styling. The value is not written back to dtRecords; btnUpdate_Click reads
        ' the box directly.
        Dim tb As TextBox = CType(e.Source, TextBox)
        Dim Text As String = tb.Text
        Dim validValue As Decimal = 0
        If verifyDecimal.valid(Text, validValue) = False Then
            tb.Background = Brushes.Yellow
            tb.ToolTip = "invalid value"
            e.Handled = True
            Exit Sub
        End If

        tb.Background = Brushes.Transparent
        tb.BorderBrush = Brushes.Transparent
        tb.BorderThickness = New Thickness(0)


    End Sub

    ''' <summary>
    ''' True when the row's PaidIn value passes IsNumeric.
    ''' </summary>
    Private Function isPaidIn(ByVal tablerow As Integer) As Boolean
        ' true if paid in value is numeric
        If IsNumeric(dtRecords.Rows(tablerow).Item("PaidIn")) = True Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Sums the Paid column of the second returned table for one invoice, so the caller can compare
    ''' a reversal with all payments made so far; two payments of 60 and 40 give 100. Any failure
    ''' returns 0 after logging.
    ''' </summary>
    Private Function getInvoicePaymentsDB(ByVal InvoiceID As Integer) As Decimal
        Dim dsitm As New DataSet
        Dim AJ As IAccountsJ = Nothing
        Try
            Dim dataField As New glData
            dataField.fromDate = Now
            dataField.tillDate = Now

            ' One channel per call from the shared factory; it is closed on success and aborted in
            ' the Catch, because a faulted WCF channel cannot be closed cleanly.
            AJ = globals5.ChannelFactoryAJ.CreateChannel
            dsitm = AJ.sjloadInvoicesPayments(0, InvoiceID, dataField, m_Ledger, My.Settings.UserID, globals1.m_UserS)
            CType(AJ, ICommunicationObject).Close()

            ' value payments made to date
            Dim value As Decimal = 0
            For i As Integer = 0 To dsitm.Tables(1).Rows.Count - 1
                value = value + dsitm.Tables(1).Rows(i).Item("Paid")
            Next
            Return value
        Catch ex As Exception
            If AJ IsNot Nothing Then CType(AJ, ICommunicationObject).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Reverse button for one row. Tag holds the row index, and it is disabled when the Paid amount
    ''' is zero or less so reversed rows cannot be reversed again.
    ''' </summary>
    Private Function getUpdateBtn(ByVal row As Integer, ByVal col As Integer, ByVal linkrow As Integer, ByVal Amount As Decimal) As Button
        Dim bi As New Button
        bi.Style = Me.FindResource(ToolBar.ButtonStyleKey)
        bi.ToolTip = "Reverse Payment"
        Dim p3 = New Image
        Dim strP3 = "pack://application:,,,/pelrirex;component/images/Refresh.png"
        p3.Source = TryCast(New ImageSourceConverter().ConvertFromString(strP3), ImageSource)
        bi.Content = p3
        bi.Tag = linkrow
        AddHandler bi.Click, AddressOf btnUpdate_Click
        bi.Margin = New Thickness(5, 0, 5, 0)
        bi.Padding = New Thickness(8, 0, 8, 0)
        bi.HorizontalAlignment = HorizontalAlignment.Stretch
        bi.VerticalAlignment = VerticalAlignment.Stretch
        If Amount <= 0 Then
            bi.IsEnabled = False
        End If
        Controls.Grid.SetRow(bi, row)
        Controls.Grid.SetColumn(bi, col)
        Return bi

    End Function

    ''' <summary>
    ''' Reverses one invoice payment: validates the amount, copies the row into the receipt fields,
    ''' loads the account currency, asks for confirmation, checks the amount against payments made
    ''' so far, posts for the page's ledger and then locks the row.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim textblock As Button = CType(e.Source, Button)
        Dim paymentValue As Decimal
        ' Relies on the order in which setBody adds children: the Paid box is the child added just
        ' before this button.
        Dim tb As TextBox = CType(dg1.Children(dg1.Children.IndexOf(textblock) - 1), TextBox) ' get connected text box

        ' Only a positive amount can be reversed; anything else is ignored silently.
        If verifyDecimal.valid(tb.Text, paymentValue) = False OrElse paymentValue <= 0 Then
            e.Handled = True
            Exit Sub
        End If

        m_paymentValue = paymentValue

        Dim tablerow As Integer = Convert.ToInt32(tb.Tag)
        ' These defaults are replaced in both ledger branches below.
        Dim debit As String = "Credit"
        Dim credit As String = "Debit"

        m_AccountID = CType(dtRecords.Rows(tablerow).Item("AccountNo"), Integer)
        m_AccountName = CType(dtRecords.Rows(tablerow).Item("Name"), String)
        m_ConversionRate = CType(dtRecords.Rows(tablerow).Item("ConversionRate"), Decimal)
        m_InvoiceNo = CType(dtRecords.Rows(tablerow).Item("InvoiceNo"), String)
        m_InvoiceDate = CType(dtRecords.Rows(tablerow).Item("Date"), Date)
        ' The reversal receipt's reference is the invoice number.
        m_PaymentReference = CType(dtRecords.Rows(tablerow).Item("InvoiceNo"), String)
        Dim lInvoiceID As Integer = CType(dtRecords.Rows(tablerow).Item("InvoiceID"), Integer)
        ' The currency is read from this invoice's account, so a refund account loaded earlier
        ' does not leave its own currency in these fields.
        Try
            Dim dtAccount As DataTable = Functions1.AccountBalance(getSourceID, m_AccountID.ToString, "")
            m_CurrencyID = CType(dtAccount.Rows(0)("CurrencyID"), Integer)
            m_CurrencySymbol = CType(dtAccount.Rows(0)("CurrencySymbol"), String)
            m_multiCurrency = (m_CurrencyID <> My.Settings.CurrencyID)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Account"), ex, False)
            Exit Sub
        End Try

        ' Green marks the row awaiting confirmation; it is cleared again on cancel or refusal.
        tb.Background = Brushes.LightGreen

        ' The result is converted to its numeric text and compared with the enum value, so Cancel
        ' (2) matches and OK (1) goes on.
        Dim Value As String = CType(MessageBox.Show("Reverse invoice payment?", Me.Title, MessageBoxButton.OKCancel), String)
        ' test ok or cancel - if cancel exit
        If Value = MessageBoxResult.Cancel Then
            tb.Background = Brushes.Transparent
            Exit Sub
        End If

        ' The entered amount may not exceed the sum already paid: with 100 paid, entering 120 is
        ' refused.
        Dim ValuePayments As Decimal = getInvoicePaymentsDB(lInvoiceID)
        ' test for reversals already completed
        If m_paymentValue > ValuePayments Then
            MessageBox.Show("Invoice reverses have already been completed", Me.Title, MessageBoxButton.OK)
            tb.Background = Brushes.Transparent
            Exit Sub
        End If

        ' The posting reference reads "Reverse", then the invoice number, then the invoice date in
        ' short form.
        Dim strPayRef As String = CType("Reverse " + dtRecords.Rows(tablerow).Item("InvoiceNo") + " (" + (DateTime.Parse(dtRecords.Rows(tablerow).Item("Date")).ToShortDateString) + ")", String)

        ' Purchase ledger: the bank is debited and the supplier account and creditors control
        ' account are credited, as LedgerTransactionDB applies the first direction to the bank and
        ' the second to the other two.
        If m_Ledger = "PL" Then
            debit = "Debit"
            credit = "Credit"

            If postToPurchaseLedger(debit, credit, strPayRef, strPayRef, lInvoiceID, CDec(tb.Text)) = False Then Exit Sub      'payment to creditors / bank(cash) reduced
        ElseIf m_Ledger = "SL" Then '' sales ledger
            ' Sales ledger: the bank is credited and the customer account and debtors control
            ' account are debited.
            debit = "Credit"
            credit = "Debit"

            If postToSalesLedger(debit, credit, strPayRef, strPayRef, lInvoiceID, CDec(tb.Text)) = False Then Exit Sub
        End If
        ' Marks the row unchanged in the DataTable; its Paid value is not edited here.
        dtRecords.Rows(tablerow).AcceptChanges()
        tb.Foreground = Brushes.Gray
        tb.Background = Brushes.Transparent
        tb.ToolTip = Strings1.RecordUpdated()
        dtRecords.Rows(tablerow).AcceptChanges()

        ' The row cannot be reversed again from this view after a successful post.
        textblock.IsEnabled = False ' disable button on row as payment reversed
        tb.IsReadOnly = True
        ' Printing comes after the post so the receipt carries the new journal number.
        If chkPrint.IsChecked = True Then printInvoiceReversalReceipt()

        e.Handled = True

    End Sub
    Private Sub MouseUp_HyperLinkInvoiceNo(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim textblock As TextBlock = CType(e.Source, TextBlock)

        ' The text block's text is parsed as the invoice ID.
        Dim window As New InvoiceCopyPage(CType(textblock.Text, Int32), m_Ledger, 0)
        KeepAlive = True
        Dim objNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        objNavigationService.Navigate(window)

        textblock.Foreground = Brushes.DarkRed
        Exit Sub
    End Sub

    ' get invoice list
    Private Sub getInvoiceListDB(fromDate As DateTime, tillDate As DateTime)
        ' Fetches the invoice payments for the current bank account and date range into dtRecords,
        ' then redraws from page one. On failure the previous rows and grid stay as they were.
        Dim AJ As IAccountsJ = Nothing
        Try
            Dim dataField As New glData
            dataField.fromDate = fromDate
            dataField.tillDate = tillDate

            Me.Cursor = Cursors.Wait
            AJ = globals5.ChannelFactoryAJ.CreateChannel
            ' Invoice ID 0 here asks for the list by bank account, while getInvoicePaymentsDB
            ' passes bank 0 and an invoice ID.
            dtRecords = AJ.sjloadInvoicesPayments(m_bankAccountID, 0, dataField, m_Ledger, My.Settings.UserID, globals1.m_UserS).Tables(0)

            CType(AJ, ICommunicationObject).Close()
            ' make id column visible to app; but hidden on grid - prn sub mainly
            dtRecords.Columns("InvoiceID").ColumnMapping = System.Data.MappingType.Hidden

            Me.Cursor = Cursors.Arrow

        Catch ex As Exception
            ' Aborts rather than closes the channel, since it may be faulted.
            If AJ IsNot Nothing Then CType(AJ, ICommunicationObject).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Invoice List"), ex, False)
            Exit Sub
        End Try

        setContent(True)

    End Sub

    Private Function postToPurchaseLedger(ByVal DebitCredit As String, ByVal DebitCredit2 As String, ByVal payref As String, ByVal invoiceTablePayRef As String, ByVal InvoiceID As Integer, ByVal payValue As Decimal) As Boolean
        ' Checks permission, resolves the creditors control account, posts the reversal and
        ' refreshes the bank balance; any failure returns False so the caller leaves the row
        ' unchanged.
        If UserPermissions.BankAndGLUpdates() = False Then
            Return False
        End If

        'get ledger accounts
        Dim df As New glDefault
        If df.verifyCreditors() = False Then
            Return False
        End If
        ' The creditors control account becomes the summary account that receives the second
        ' direction.
        Dim m_ledgerCreditAccount As Integer = df.AccountID

        If LedgerTransactionDB(DebitCredit, payref, invoiceTablePayRef, InvoiceID, DebitCredit2, m_ledgerCreditAccount, payValue) = False Then
            txtRowCount.Text = StringsE.TrnFailedAtServer()
            Return False
        End If

        ' The bank balance shown is re-read after every successful reversal.
        ledgerBal()
        Return True

    End Function

    Private Function postToSalesLedger(ByVal DebitCredit As String, ByVal DebitCredit2 As String, ByVal payref As String, ByVal invoiceTablePayRef As String, ByVal InvoiceID As Integer, ByVal payValue As Decimal) As Boolean
        ' Sales ledger counterpart of postToPurchaseLedger, with the debtors control account as
        ' the summary account.
        If UserPermissions.BankAndGLUpdates() = False Then
            Return False
        End If
        ' get ledger account
        Dim df As New glDefault
        If df.verifyDebtors() = False Then
            Return False
        End If

        If LedgerTransactionDB(DebitCredit, payref, invoiceTablePayRef, InvoiceID, DebitCredit2, df.AccountID, payValue) = False Then
            txtRowCount.Text = StringsE.TrnFailedAtServer()
            Return False
        End If

        ledgerBal()
        Return True

    End Function

    Private Function LedgerTransactionDB(ByVal debitcredit As String, ByVal payRef As String, ByVal invoiceTablePayRef As String, ByVal InvoiceID As Integer, ByVal debitcredit2 As String, ByVal SummaryAccountID As Integer, ByVal paymentValue As Decimal) As Boolean

        Dim gl As New glTransactions
        'bank
        If paymentValue > 0 Then
            ' With a positive amount the bank GL entry, the account entry and the summary entry
            ' are added to the same glTransactions object before the post call. The account entry
            ' gets both values: the account-currency amount (payment times rate, e.g. 100 at 1.25
            ' = 125) and the home amount 100.
            If gl.addLedgerPostGL(m_bankAccountID, paymentValue, debitcredit, payRef, getSourceID(), m_AccountID, True, DocumentEnums.glTrnTypes.ReversePayment()) = False Then Return False
            'account
            If gl.addLedgerPostExt(m_AccountID, (paymentValue * m_ConversionRate), paymentValue, payRef, debitcredit2, DocumentEnums.glTrnTypes.ReversePayment(), getSourceID(), 0, m_ConversionRate) = False Then Return False
            'Summary account
            If gl.addLedgerPostGL(SummaryAccountID, paymentValue, debitcredit2, payRef, getSourceID(), m_AccountID, True, DocumentEnums.glTrnTypes.ReversePayment()) = False Then Return False
        End If

        ' create a tax datatable
        Dim dtTax As New DataTable("tax")
        ' An empty tax table is passed, since the reversal carries no tax lines.
        dtTax.MinimumCapacity = 1
        Dim jr As Integer
        Dim sourceledger As String = String.Empty
        ' Journal source for the post call; any other ledger code leaves it empty.
        If m_Ledger = "SL" Then sourceledger = "sj"
        If m_Ledger = "PL" Then sourceledger = "pj"

        Me.Cursor = Cursors.Wait
        ' The payment goes into the invoice payments table as a negative amount, e.g. 100 becomes
        ' -100, which records it as a reversal.
        Dim dtTrn As DataTable = gl.InvoicePaymentsTable(InvoiceID, (paymentValue * -1), payRef, DocumentEnums.glTrnTypes.ReversePayment(), m_bankAccountID, m_CurrencyID, m_ConversionRate, 0, True)
        ' The result is a flag or an encoded journal number: a negative value means success, its
        ' absolute value being the journal number.
        jr = gl.PostInvoiceBankPayment(dtTrn, dtTax, sourceledger, Now, m_bankAccountID, m_AccountID)
        ' bank account id, ledger account id
        Me.Cursor = Cursors.Arrow

        ' The user-validation flag is tested first so it gets its own message before the general
        ' server-failure test.
        If jr = glTrnFlags.UserError Then
            txtRowCount.Text = Strings1.UserValidateFailed()
            Return False

        ElseIf jr >= 0 Then
            ' Any other non-negative result means the post did not complete on the server.
            txtRowCount.Text = StringsE.TrnFailedAtServer()
            Return False
        Else
            ' OK
            ' get record id passed back
            txtJournalNo.Text = Math.Abs(jr).ToString
        End If

        Return True

    End Function

    ''' <summary>
    ''' Loads the refund account header and resets the refund form: value 0, no selected payment,
    ''' post button off, currency state cleared. One matching row fills the name, rate, currency and
    ''' balance and enables the returns button when a return balance exists; otherwise the account
    ''' ID becomes -1. The address is reloaded in both cases.
    ''' </summary>
    Private Function getRefundAccountHdr() As Boolean
        Try
            ' Clears both numbers so a receipt cannot show a transaction from an earlier account.
            txtRefundNo.Text = Convert.ToString(0)
            txtJournalNo.Text = Convert.ToString(0)
            dtRefundAccountHdr = Functions1.AccountBalance(getSourceID, m_refundAccountID, "")
            '  start off empty

            txtRefundBalance.Foreground = Brushes.Black
            txtRefundBalance.Background = Brushes.White
            m_refundAccountName = ""
            btnPostRefund.IsEnabled = False
            txtRefundValue.Text = Convert.ToDecimal(0).ToString(strRoundDec)
            ' Tag keeps the raw value from the payment dialog, the one posted and printed; Text is
            ' only for display.
            txtRefundValue.Tag = 0    ' tag holds original value ie before conversion
            m_refundPaymentID = 0  ' selected payment transaction id
            txtRefundBalance.Inlines.Clear()
            ' Reset before the comparison below decides again from this account's currency.
            m_multiCurrency = False
            enableReturnsButton(False)

            If dtRefundAccountHdr.Rows.Count = 1 Then
                m_refundAccountName = CType(dtRefundAccountHdr.Rows(0)("AccountName"), String)
                m_ConversionRate = CType(dtRefundAccountHdr.Rows(0)("ConversionRate"), Decimal)   ' get conversion rate
                m_CurrencySymbol = CType(dtRefundAccountHdr.Rows(0)("CurrencySymbol"), String)
                m_CurrencyID = CType(dtRefundAccountHdr.Rows(0)("CurrencyID"), Integer)
                ' Home balance is the account balance divided by its rate, e.g. 250 / 1.25 = 200;
                ' its sign is dropped further down.
                m_refundAccountBalance = CType(dtRefundAccountHdr.Rows(0)("BalanceValue"), Decimal) / CType(dtRefundAccountHdr.Rows(0)("ConversionRate"), Decimal)

                Dim rn2 As New Run
                rn2.Text = Strings2.BalanceSuffix(CType(dtRefundAccountHdr.Rows(0)("CurrencySymbol"), String), CType(dtRefundAccountHdr.Rows(0)("BalanceValue"), Decimal), "")
                txtRefundBalance.Inlines.Add(rn2)
                '  check if multi-currency condition
                If dtRefundAccountHdr.Rows(0)("CurrencyID") <> My.Settings.CurrencyID Then
                    m_multiCurrency = True
                    rn2.Text = rn2.Text
                    ' extra display text - showing gl balance in hm currency
                    Dim extraText As New Run
                    ' For a foreign account the GL balance in home currency is added in grey after
                    ' the account balance.
                    extraText.Text = "   (" & Strings2.BalanceSuffix(My.Settings.CurrencySymbol, CType(dtRefundAccountHdr.Rows(0)("GLBalance"), Decimal), "") & ")"
                    extraText.Foreground = Brushes.Gray
                    txtRefundBalance.Inlines.Add(extraText)
                End If

                txtRefundBalance.ToolTip = getEntityType() & " balance"
                ' Stored as an absolute value, so an account in credit and one in debit give the
                ' same magnitude.
                m_refundAccountBalance = Math.Abs(m_refundAccountBalance)
                txtRowCount.Text = Strings1.RecordFound()
                ' The payment picker is only enabled when the account has a positive return
                ' balance.
                If CType(dtRefundAccountHdr.Rows(0)("rtnBalance"), Decimal) > 0 Then
                    enableReturnsButton(True)
                End If

            Else
                txtRowCount.Text = Strings1.RecordNotFound()
                ' -1 makes btnPostRefund_Click return early and is what saveIndexes writes to the
                ' registry.
                m_refundAccountID = -1
                txtRefundBalance.Text = My.Settings.CurrencySymbol & " - Balance not available"
                txtRefundBalance.Background = Brushes.Yellow

            End If

            ' Runs even when the header was not found, so the address fields are cleared or
            ' refilled for the current ID.
            loadRefundAddress(getSourceID(), m_refundAccountID, m_refundAccountName)

        Catch ex As Exception
            Dim errormessage As String = Me.Title & " , Error  - unable to read refund account "
            ErrorLog.WriteMsg(errormessage, ex, False)
            Return False
        End Try

        Return True

    End Function

    Private Sub MouseUp_HyperLinkCurrencyUpdate(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim textblock As TextBlock = CType(e.Source, TextBlock)
        KeepAlive = True
        Dim window As New CurrencyPage
        Dim objNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        objNavigationService.Navigate(window)
        textblock.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub

    Private Sub btnSearchForRefundAccount_Click(sender As Object, e As RoutedEventArgs)
        SearchForRefundAccount()

    End Sub

    Private Sub SearchForRefundAccount()

        Dim customerAccountMode As Boolean = True
        ' Customer mode unless getSourceID returns 2.
        If getSourceID() = 2 Then
            customerAccountMode = False
        End If

        Dim window As New AccountIndexDialog(0, -1)
        window.isCustomer = customerAccountMode ' specifies customer / supplier mode
        window.Top = (SystemParameters.PrimaryScreenHeight - window.Height) / 2
        window.Left = (SystemParameters.PrimaryScreenWidth - window.Width) / 2
        If window.ShowDialog = True Then
            'set account Id and name
            m_refundAccountID = window.retnAccountID
            m_refundAccountName = window.retnAccountName
            ' Reloads the header and address for the chosen account, which also resets any
            ' half-prepared refund.
            getRefundAccountHdr()
        End If

    End Sub
    ' edit ledger purchasing/customer address'
    Private Sub MouseUp_NavRefundAccountEdit(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)


        ' Edits the refund account's address on a copy of dtToAdr; when the dialog reports an
        ' update the address is reloaded here, since nothing else triggers that reload.
        Dim window As New AddressEditWindow
        window.Top = (SystemParameters.PrimaryScreenHeight - window.Height) / 2
        window.Left = (SystemParameters.PrimaryScreenWidth - window.Width) / 2
        ' page specific data
        window.m_AccountID = m_refundAccountID
        ' only address that has been selected
        window.m_AccountName = m_refundAccountName
        window.dtAddresses = dtToAdr.Copy
        window.AdrIndex = adrTo
        window.EntityType = getSourceID()
        window.TypeID = 1
        If window.ShowDialog() = True Then
            If window.isUpdated = True Then
                ' reload address
                dtToAdr.Clear()
                ' as re-tabbing with tab control will not fire
                If loadRefundAddress(getSourceID, m_refundAccountID, m_refundAccountName) = False Then
                    Exit Sub
                End If

            End If

        End If
        Exit Sub

    End Sub

    ''' <summary>
    ''' Reads the account's addresses fresh from the database into dtToAdr, then fills the refund
    ''' address text and the email, phone and contact fields from it with adrTo as the row index.
    ''' The refund receipt and the address editor both use the result.
    ''' </summary>
    Private Function loadRefundAddress(ByVal sourceID As Int32, ByVal AccountID As Int32, ByVal AccountName As String) As Boolean
        ' 1 read in address for selected company
        ' 2 call function in Addresses to view data
        Try
            dtToAdr = Addresses.loadAddressNoCacheDB(sourceID, AccountID)
            ' read address to on screen object
            Addresses.ReadType(txtRefundAddress, dtToAdr, m_refundAccountName, True, adrTo, ReportEnums.AddressTypes.AccountAddresses)
            Addresses.readContact(txtToeMail, txtToTelNo, txtToContact, dtToAdr, adrTo)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Refund Address"), ex, False)
            Return False
        End Try
        Return True

    End Function

    Private Sub MouseUp_HyperLinktxtRefundBalanceAccountIDTransactions(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim textblock As TextBlock = CType(e.Source, TextBlock)
        ' show ledger
        KeepAlive = True
        Dim objNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        ' Opens the refund account's transactions for this ledger; KeepAlive keeps this page for
        ' the way back.
        Dim window As New AccountTransactionsPage(m_Ledger, m_refundAccountID)
        objNavigationService.Navigate(window)
        textblock.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub

    Private Sub btnPostRefund_Click(sender As Object, e As RoutedEventArgs)
        ' post refund from purchase/sales account - records refund as balance owing or money in bank
        If m_refundAccountID <= 0 Then Exit Sub
        ' Checks run in order: account loaded, reference and value valid, payment selected, value
        ' positive. Each failure stops before anything is posted.
        If preSaveChecksForRefunds() = False Then Exit Sub
        If m_refundPaymentID <= 0 Then
            MessageBox.Show("Refund Payment not selected", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        ' Tag is an Object compared numerically, and it starts at 0 after each header load.
        If txtRefundValue.Tag <= 0 Then
            MessageBox.Show("Refund value not specified", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        ' posts transaction to  ledger - refunds a balance on account
        If getSourceID() = ReportEnums.Source.Supplier Then  ' supplier
            If postRefundSupplier() = False Then
                Exit Sub
            End If

        ElseIf getSourceID() = ReportEnums.Source.Customer Then    ' customer
            If postRefundCustomer() = False Then
                Exit Sub
            End If

        End If
        ' After a successful post the button is disabled and the payment selection cleared, so the
        ' same payment cannot be posted twice without choosing it again.
        btnPostRefund.IsEnabled = False
        m_refundPaymentID = 0
        txtRowCount.Text = Strings1.TransactionSaved()
        ' Printed after the post so the refund and journal numbers come from the server result.
        If chkPrint.IsChecked = True Then printAccountRefundsReceipt()

    End Sub

    Private Function preSaveChecksForRefunds() As Boolean

        '' check value entered
        txtRefundReference.Background = Brushes.White
        ' An empty reference is flagged yellow and blocks the post.
        If txtRefundReference.Text = "" Then
            txtRefundReference.ToolTip = "reference required"
            txtRefundReference.Background = Brushes.Yellow
            Return False
        End If

        '' check numeric value
        Dim refundValue As Decimal
        ' The raw Tag value, not the displayed text with its currency symbol, must parse as a
        ' decimal.
        If verifyDecimal.valid(CStr(txtRefundValue.Tag), refundValue) = False Then
            txtRefundValue.ToolTip = "Entry must be a value"
            txtRefundValue.Background = Brushes.Yellow
            Return False
        End If

        Return True

    End Function

    ' refunds default to sales return account
    Private Function postRefundCustomer() As Boolean
        ' Customer refund: the debtors control account is the summary account; the other side is
        ' the bank account in bank mode or the sales returns account otherwise. The GL side is
        ' credited and the customer and debtors accounts debited.
        Dim df As New glDefault

        'get ledger debtor account for refund
        If df.verifyDebtors() = False Then
            Return False
        End If
        'account we are making the refund from'

        Dim ArtbAccountID As Integer = df.AccountID
        ' amount we are refunding'
        Dim SalesReturnAccountID As Integer
        ' df.AccountID is read again after verifySalesReturn below, so the debtors ID has to be
        ' copied first.
        If m_refundBankAccountMode = True Then
            SalesReturnAccountID = m_bankAccountID
        Else
            If df.verifySalesReturn() = False Then
                Return False
            End If
            SalesReturnAccountID = df.AccountID
        End If

        ' The Tag value is posted as entered in account currency; RefundLedgerTransactionDB
        ' converts it to home currency for the GL entries.
        Return RefundLedgerTransactionDB("Credit", "Debit", txtRefundReference.Text, CType(txtRefundValue.Tag, Decimal), ArtbAccountID, SalesReturnAccountID, ReportEnums.journalName.SalesReturn)

    End Function

    ' refund default to return account
    Private Function postRefundSupplier() As Boolean
        ' Supplier refund, the mirror of postRefundCustomer: the creditors control account is the
        ' summary account, the bank or purchasing returns account is debited, and the supplier and
        ' creditors accounts are credited.
        Dim df As New glDefault

        'get ledger creditor account for refund
        If df.verifyCreditors() = False Then
            Return False
        End If
        ' account we are making the refund from'

        Dim ArtbAccountID As Integer = df.AccountID
        ' amount we are refunding
        Dim PurchasingReturnAccountID As Integer
        ' The creditors ID was copied before verifyPurchasingReturn reuses df.
        If m_refundBankAccountMode = True Then
            PurchasingReturnAccountID = m_bankAccountID
        Else
            If df.verifyPurchasingReturn() = False Then
                Return False
            End If
            PurchasingReturnAccountID = df.AccountID
        End If

        ' Uses the purchase-return journal name and opposite directions to the customer case.
        Return RefundLedgerTransactionDB("Debit", "Credit", txtRefundReference.Text, CType(txtRefundValue.Tag, Decimal), ArtbAccountID, PurchasingReturnAccountID, ReportEnums.journalName.PurchaseReturn)


    End Function

    ''' <summary>
    ''' Adds three entries and posts them: the refund GL account gets debitcredit, the refund
    ''' account and the summary account get debitcredit2. GL entries use the home value, refundValue
    ''' / m_ConversionRate, e.g. 125 / 1.25 = 100, while the account entry carries both 125 and 100.
    ''' </summary>
    Private Function RefundLedgerTransactionDB(ByVal debitcredit As String, ByVal debitcredit2 As String, ByVal payRef As String, ByVal refundValue As Decimal, ByVal SummaryAccountID As Integer, ByVal glAccountID As Integer, ByVal jrSelect As ReportEnums.journalName) As Boolean
        ' refund readonly - you need the transaction on the ledger to operate!!
        ' refund from account - transaction in ledger (B/cash - credit)
        Me.Cursor = Cursors.Wait
        ' Each failed entry restores the cursor before returning False, so the wait cursor never
        ' stays on.
        Dim gl As New glTransactions
        ' a debit/credit for refund of overpayment
        If gl.addLedgerPostGL(glAccountID, refundValue / m_ConversionRate, debitcredit, payRef, getSourceID(), m_refundAccountID, True, DocumentEnums.glTrnTypes.ReversePayment()) = False Then Me.Cursor = Cursors.Arrow : Return False

        ' debit/credit refund account
        If gl.addLedgerPostExt(m_refundAccountID, refundValue, refundValue / m_ConversionRate, payRef, debitcredit2, DocumentEnums.glTrnTypes.Refund(), getSourceID(), 0, m_ConversionRate) = False Then Me.Cursor = Cursors.Arrow : Return False

        'Summary account
        If gl.addLedgerPostGL(SummaryAccountID, refundValue / m_ConversionRate, debitcredit2, payRef, getSourceID(), m_refundAccountID, True, DocumentEnums.glTrnTypes.ReversePayment()) = False Then Me.Cursor = Cursors.Arrow : Return False

        ' The selected payment ID ties the posting to the payment chosen in the returns dialog.
        Dim transactionNumber As Int32 = gl.PostAccountRefunds(jrSelect, m_refundPaymentID)
        Me.Cursor = Cursors.Arrow

        ' As with the invoice posting, a negative return is success and its absolute value is both
        ' the refund number and the journal number.
        If transactionNumber >= 0 Then ' failed on server
            txtRowCount.Text = StringsE.TrnFailedAtServer()
            Return False
        Else
            'saved succesfully
            txtRefundNo.Text = Math.Abs(transactionNumber).ToString
            txtJournalNo.Text = Math.Abs(transactionNumber).ToString
        End If


        Return True

    End Function

    Private Sub btnBalancePayment_Click(sender As Object, e As RoutedEventArgs)
        ' add new payment to returns account

        Dim window As New acc_inv_returnspayment_select_dlg(getSourceID, m_refundAccountID, m_CurrencySymbol)
        ' Picks a payment to refund from the account's return balance. On OK it stores the rate,
        ' reference, display value, raw value in Tag, the payment ID and the refund mode, and
        ' enables posting.
        window.Top = (SystemParameters.PrimaryScreenHeight - window.Height) / 2
        window.Left = (SystemParameters.PrimaryScreenWidth - window.Width) / 2
        window.Title = txtBalancePaymentBtn.Text
        window.ShowDialog()
        If window.DialogResult = True Then
            btnPostRefund.IsEnabled = True
            ' conversion rate
            m_ConversionRate = window.returnConversionRate

            ' Reference is the note number followed by its short date in brackets; the user may
            ' change it before posting.
            txtRefundReference.Text = window.returnNoteNo & " " & "(" & window.returnDate.ToShortDateString & ")"

            ' Always shown with two decimals regardless of the decimal mode; the Tag keeps the
            ' unrounded value that is posted.
            txtRefundValue.Text = m_CurrencySymbol.ToString & Convert.ToDecimal(window.returnValue).ToString("N2")
            ' original value untouched/ before conversion
            txtRefundValue.Tag = window.returnValue

            txtRowCount.Text = Strings1.StatusPreview()
            ' selected refund trn id - used when updating on server
            m_refundPaymentID = window.returnNoteID
            ' Transaction types up to 15 post against a returns GL account; higher types post
            ' against the bank account. Both supplier and customer get the same label text.
            If window.returnTrnTypeID <= 15 Then
                ' Gl AccountID
                m_refundBankAccountMode = False
                If getSourceID() = ReportEnums.Source.Supplier Then
                    lblBankRefundModeAccount.Text = "GL Account Mode:  "

                ElseIf getSourceID() = ReportEnums.Source.Customer Then
                    lblBankRefundModeAccount.Text = "GL Account Mode:  "
                End If

            Else
                ' bankAccounts
                m_refundBankAccountMode = True
                lblBankRefundModeAccount.Text = ""
            End If

        End If

    End Sub

    ''' <summary>
    ''' Enables or disables the payment picker and swaps its icon to the grey version when disabled.
    ''' </summary>
    Private Sub enableReturnsButton(ByVal isEnabled As Boolean)

        If isEnabled = True Then
            btnBalancePayment.IsEnabled = True
            Dim strURI5 = "pack://application:,,,/pelrirex;component/images/favourites.png"
            imgbtnBalancePayment.Source = TryCast(New ImageSourceConverter().ConvertFromString(strURI5), ImageSource)
        Else
            btnBalancePayment.IsEnabled = False
            Dim strURI5 = "pack://application:,,,/pelrirex;component/images/favourites_grey.png"
            imgbtnBalancePayment.Source = TryCast(New ImageSourceConverter().ConvertFromString(strURI5), ImageSource)
        End If

    End Sub

    ''' <summary>
    ''' Settings are saved every time the page unloads, including when navigating to a linked page.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        saveIndexes()
    End Sub

    ''' <summary>
    ''' Writes this page's settings to the current user's registry key named after the page and
    ''' ledger, so "SL" and "PL" keep separate settings. Any exception is swallowed so an unload
    ''' never fails over the registry.
    ''' </summary>
    Private Sub saveIndexes()

        Try
            '   save private string to registry
            Dim settingsKey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_Ledger, True)
            ' check if parko registry key exists
            If Not settingsKey Is Nothing Then
                ' Nullable Boolean ToString gives "True" or "False", which Convert.ToBoolean reads
                ' back on load.
                settingsKey.SetValue("print", chkPrint.IsChecked.ToString)
                settingsKey.SetValue("tabindex", TabControl1.SelectedIndex.ToString)
                settingsKey.SetValue("decimals", chkDecimals.IsChecked.ToString)
                settingsKey.SetValue("month", chkMonthInterval.IsChecked.ToString)
                ' Saved as an integer, including -1 after a failed header load; Page_Loaded then
                ' restores that -1.
                settingsKey.SetValue("refundAccountID", m_refundAccountID)
                settingsKey.Close()
            Else
                ' When the key is missing, this creates Software\Beltevex\<page name><ledger>.
                ' The bankaccountID read on load lives under another key, which this method
                ' never creates.
                Dim rk As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim sk1 As RegistryKey
                sk1 = rk.CreateSubKey("Beltevex")
                Dim paramokey4 As RegistryKey = sk1.CreateSubKey(Me.Name & m_Ledger)
                paramokey4.SetValue("print", chkPrint.IsChecked.ToString)
                paramokey4.SetValue("tabindex", TabControl1.SelectedIndex.ToString)
                paramokey4.SetValue("decimals", chkDecimals.IsChecked.ToString)
                paramokey4.SetValue("month", chkMonthInterval.IsChecked.ToString)
                paramokey4.SetValue("refundAccountID", m_refundAccountID)
                paramokey4.Close()
            End If
        Catch ex As Exception
        End Try

    End Sub


End Class
