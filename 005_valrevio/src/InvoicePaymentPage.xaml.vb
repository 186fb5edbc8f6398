' Records a payment against a supplier's or customer's outstanding invoices, chosen by the ledger
' code passed to the constructor, and posts it to the general ledger. Loading reads saved
' settings, the bank account and the account index; indexBinding then pulls the account balance
' and open invoices into m_dtRecords, which every later step reads and changes. The user spreads a
' bank payment or an on-account balance over the rows, with early discounts and, for foreign
' accounts, an exchange gain or loss, and setAppliedTotal keeps row values in range and totals
' current. Posting validates, adds ledger entries, builds a tax journal and a payment table, sends
' them in one server call, then optionally prints. Option Compare Text makes every string
' comparison here, including the ledger code tests, case-insensitive.
Option Compare Text
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports gartara
Imports pelrirex
Imports mireto
Partial Public Class InvoicePaymentPage
    Inherits Page

    ''' <summary>
    ''' Open invoices for the selected account as returned by the service; rows are read and written
    ''' by column name (Remaining, Applied, Discount, ConversionRate, Days, MultiRate, Tax,
    ''' OriginalAmount and others), and the table is replaced on each load, so no reference to it
    ''' should be held across indexBinding calls.
    ''' </summary>
    Dim m_dtRecords As New DataTable
    ''' <summary>
    ''' lf is 0 while the page loads or the account list is changed in code, and 1 once the
    ''' selection, decimals and discount handlers may run. lp, pc and pt carry the next row to
    ''' print, the page counter and the page total across PrintPage calls. m_trnTypeID is the chosen
    ''' payment type, 0 when none.
    ''' </summary>
    Dim lf, lp, pc, pt, m_trnTypeID As Integer
    ''' <summary>
    ''' Account index bound to cmbAccountIDs; handlers read its rows by the combo's SelectedIndex,
    ''' so its rows must stay in the same order as the combo items.
    ''' </summary>
    Dim dtList As New DataTable
    ''' <summary>
    ''' Bank account the payment is drawn from or paid into, first read from the registry and
    ''' replaced by the account dialog; ledgerBal sets it to 0 when it cannot be found, which blocks
    ''' posting.
    ''' </summary>
    Dim m_bankAccountID As Integer
    ''' <summary>
    ''' Indexes of the statement address in the company and account address tables; -1 means none
    ''' was found and makes validateAddresses refuse to print or post.
    ''' </summary>
    Dim adrFr As Integer = -1
    Dim adrTo As Integer = -1
    ''' <summary>
    ''' Address tables for the account and the company; an empty table is the signal for loadAddr
    ''' and loadCompanyAddress to fetch again, which is why clearPayments empties dtToAdr.
    ''' </summary>
    Dim dtToAdr, dtCmpAdr As New DataTable
    Dim m_Ledger As String = String.Empty
    ''' <summary>
    ''' Balance row of the selected account from the last getBalance call; clearPayments reads
    ''' ConversionRate and rtnBalance from it when it holds exactly one row.
    ''' </summary>
    Dim dtAccountBalance As New DataTable
    ''' <summary>
    ''' Decimal places and the matching number format used for every displayed and printed amount;
    ''' setDecimalPoints keeps the two in step.
    ''' </summary>
    Dim decimalsInv As Integer = 2
    Dim strRoundDec As String = "N2"
    ''' <summary>
    ''' True when the account's currency differs from the base currency in settings;
    ''' m_ConversionRate then turns base amounts into account currency, e.g. a payment of 100 at
    ''' rate 1.25 is shown as a foreign payment of 125.
    ''' </summary>
    Dim m_multiCurrency As Boolean
    Dim m_CurrencySymbol As String
    Dim m_ConversionRate As Decimal
    Dim m_CurrencyID, m_AccountID As Integer
    ''' <summary>
    ''' Totals recomputed by setAppliedTotal; m_totalOutstanding ends as the sum of Remaining less
    ''' the applied and discount totals, not the raw invoice balance.
    ''' </summary>
    Dim m_totalPayment, m_totalOutstanding, m_totalDiscount, m_totalApplied As Decimal
    ''' <summary>
    ''' Return note chosen in the on-account dialog; it is passed with each applied row when
    ''' m_UseBalance1 is set, and clearPayments resets it to 0.
    ''' </summary>
    Dim m_rtnPaymentID As Integer
    ''' <summary>
    ''' True while an on-account balance, not a bank payment, funds the allocation; it keeps the
    ''' payment equal to the applied total and makes payInvoicesDB skip the bank postings.
    ''' </summary>
    Dim m_UseBalance1 As Boolean = False
    ''' <summary>
    ''' Sum of the per-invoice exchange results in base currency, already signed for the ledger by
    ''' getInvoiceGainLoss; when posting, a positive value selects the gain account and a negative
    ''' one the loss account.
    ''' </summary>
    Dim m_ForeignGainLoss As Decimal = 0
    ''' <summary>
    ''' Transaction number returned by the last successful post and opened by the journal link; 0
    ''' before posting or when the server result carries no number.
    ''' </summary>
    Dim m_TransactionNo As Integer
    ''' <summary>
    ''' The ledger code must be stored before Loaded fires, because every load path, caption and
    ''' posting branch tests it; only PL and SL are handled, and any other code leaves most branches
    ''' doing nothing.
    ''' </summary>
    Public Sub New(ByVal Ledger As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        m_Ledger = Ledger

    End Sub

    ''' <summary>
    ''' Runs on first display and again each time navigation comes back to this page; KeepAlive is
    ''' False on first display and is set True by the links that navigate away, which selects the
    ''' short reload branch.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        statBarSettings()

        ' First display: lf is held at 0 so the combo SelectionChanged handler ignores the
        ' selections made while the index and saved settings load.
        If Me.KeepAlive = False Then
            lf = 0
            Dim regKey As Microsoft.Win32.RegistryKey

            ' This bank account key is shared rather than per page; a missing key leaves
            ' m_bankAccountID at 0, which ledgerBal then reports as not found.
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\BCJ", True)
            If regKey IsNot Nothing Then
                m_bankAccountID = Convert.ToInt32(regKey.GetValue("bankaccountID", "0"))

                regKey.Close()
            End If
            DatePickerTransaction.SelectedDate = Now
            'load account selected in Ledger balance 
            If ledgerBal() = False Then
                ' A failed bank account or index load ends loading here with lf still 0, so the
                ' account, decimals and discount handlers stay inert.
                Exit Sub
            End If
            'load account index and select account
            If loadIndex() = False Then
                Exit Sub
            End If
            Try

                ' Per-page, per-ledger settings key built from the page name and ledger code, the
                ' same key saveKeys writes on unload; stored values are strings such as True or
                ' False while the defaults here are numbers, and Convert.ToBoolean accepts both.
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_Ledger, True)
                Dim accntIDReg As Integer = -1
                If regKey IsNot Nothing Then
                    chkDecimals.IsChecked = Convert.ToBoolean(regKey.GetValue("decimals", 1))
                    chkPrint.IsChecked = Convert.ToBoolean(regKey.GetValue("print", 0))
                    ' When the key exists but lacks this value the percentage defaults to 2,
                    ' whereas a missing key sets 0 in the Else branch.
                    txtPercentageStandardTerms.Text = regKey.GetValue("standardpercentage", 2).ToString
                    txtDaysStandardTerms.Text = regKey.GetValue("standardterms", 30).ToString
                    chkApplyStandardTerms.IsChecked = Convert.ToBoolean(regKey.GetValue("applystandardterms", 1))
                    ' Saved account number, -1 when absent; it is applied after the first row is
                    ' selected so that a number no longer in the list still leaves some selection.
                    accntIDReg = Convert.ToInt32(regKey.GetValue("accountindex", -1))
                    chkDisplayAccountNameOnPrint.IsChecked = Convert.ToBoolean(regKey.GetValue("showaccountname", 0))

                    regKey.Close()
                Else
                    txtPercentageStandardTerms.Text = "0"
                    txtDaysStandardTerms.Text = "30"
                End If
                If cmbAccountIDs.Items.Count > 0 Then
                    cmbAccountIDs.SelectedIndex = 0
                End If
                If accntIDReg > 0 Then
                    ' Selecting by value fails quietly when the saved account is not in the index,
                    ' leaving SelectedIndex at -1; the next check then falls back to the first
                    ' row.
                    cmbAccountIDs.SelectedValue = accntIDReg
                End If
                If cmbAccountIDs.Items.Count > 0 And cmbAccountIDs.SelectedIndex < 0 Then
                    cmbAccountIDs.SelectedIndex = 0
                End If

                ' lf must become 1 before indexBinding, because getOsInvoices returns at once
                ' while it is 0.
                lf = 1

                ' Applies the saved decimals choice to strRoundDec before the resources below take
                ' it.
                setDecimalPoints()
                ' Page resources read by the XAML bindings for the base currency symbol and number
                ' format.
                Resources("BaseCurrencySymbol") = My.Settings.CurrencySymbol
                Resources("StrFormatDec") = strRoundDec

                If cmbAccountIDs.SelectedIndex >= 0 Then
                    ' The account number is read from dtList at the combo's index, which depends
                    ' on combo items matching dtList row order; with nothing selected indexBinding
                    ' is called with 0.
                    Me.indexBinding(Convert.ToInt32(Me.dtList.Rows(cmbAccountIDs.SelectedIndex).Item("AccountNo")))
                Else
                    Me.indexBinding(0)
                End If

            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
            End Try
        Else
            'returning from keep alive nav
            'reload balances on return as bank payment has been created 
            If m_AccountID > 0 Then
                ' Returning from another page: only the balance is reread so the user's allocation
                ' survives; if the rate changed meanwhile, every Applied value was computed at the
                ' old rate, so the allocation is cleared.
                Dim oldconvRate As Decimal = m_ConversionRate
                getBalance(m_AccountID.ToString)
                If oldconvRate <> m_ConversionRate Then
                    clearPayments()
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Sets captions and tooltips for the ledger; the bad debt button is hidden for PL, so that
    ''' action is only reachable on SL.
    ''' </summary>
    Private Sub statBarSettings()
        If m_Ledger = "PL" Then
            txtAccountName.ToolTip = "Pay from account"
            txtBalancePaymentBtn.Text = "On Account Payments"
            btnBalancePayment.ToolTip = "On Account Payments"
            sepBadDebt.Visibility = Visibility.Collapsed
            btnBadDebt.Visibility = Visibility.Collapsed

        ElseIf m_Ledger = "SL" Then
            txtAccountName.ToolTip = "Pay into account"
            txtBalancePaymentBtn.Text = "On Account Payments"
            btnBalancePayment.ToolTip = "On Account Payments"

        End If
        ' The title also heads printouts and every message box on the page.
        Me.Title = getEntityType() & " Invoice Payments"
        Me.WindowTitle = getEntityType() & " Invoice Payments"
        cmbAccountIDs.ToolTip = getEntityType() & " account"

    End Sub
    ''' <summary>
    ''' Enables or disables the on-account payment button and swaps its icon between the coloured
    ''' and grey images in the pelrirex assembly's resources, resolved from pack URIs by
    ''' ImageSourceConverter.
    ''' </summary>
    Private Sub enableReturnsButton(ByVal isEnabled As Boolean)
        If isEnabled Then
            btnBalancePayment.IsEnabled = True
            Dim iconUri As String = "pack://application:,,,/" _
 + "pelrirex;" _
 + "component/images/favourites.png"
            Dim ImageSource = TryCast(New ImageSourceConverter().ConvertFromString(iconUri), ImageSource)
            imgbtnBalancePayment.Source = ImageSource
        Else
            btnBalancePayment.IsEnabled = False
            Dim iconUri As String = "pack://application:,,,/" _
 + "pelrirex;" _
 + "component/images/favourites_grey.png"
            Dim ImageSource = TryCast(New ImageSourceConverter().ConvertFromString(iconUri), ImageSource)
            imgbtnBalancePayment.Source = ImageSource
        End If
    End Sub
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    ''' <summary>
    ''' Opens the manual at the bank index topic in a separate non-modal window titled with this
    ''' page's window title.
    ''' </summary>
    Private Sub getHelpFile()
        Dim hlpDialog = New ManualWindow(UserManual.BankIndex, WindowTitle)
        hlpDialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
        hlpDialog.Show()
    End Sub

    ''' <summary>
    ''' KeepAlive is cleared before leaving so this instance is not kept and a later visit runs the
    ''' full load.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        'close
        Me.KeepAlive = False
        Dim pgTransactions = New AccountActivityPage()
        Dim nav As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        nav.Navigate(pgTransactions)
    End Sub
    ''' <summary>
    ''' Drops the current allocation, rereads the bank account and then reloads the account balance
    ''' and invoices; a failed bank read leaves the cleared allocation in place without reloading
    ''' invoices.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        clearPayments()
        If ledgerBal() = False Then
            Exit Sub
        End If
        indexBinding(m_AccountID)
    End Sub

    ''' <summary>
    ''' Both the company and the account need a statement address before printing or posting; the
    ''' account lookup is skipped while dtToAdr still holds rows, so adrTo keeps the index from the
    ''' last fetch.
    ''' </summary>
    Private Function validateAddresses() As Boolean
        loadCompanyAddress()
        loadAddr()

        If adrFr = -1 Then
            MessageBox.Show(Addresses.FromAddressNoFound(ReportEnums.AddressTypes.Address_Statement), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        If adrTo = -1 Then
            Dim accountName As String = ""
            If cmbAccountIDs.SelectedIndex >= 0 Then
                ' Combo items are DataRowView rows of dtList, so the name comes from its Name
                ' column.
                Dim vrowSelectedAccountItem As System.Data.DataRowView = TryCast(cmbAccountIDs.SelectedItem, System.Data.DataRowView)
                accountName = vrowSelectedAccountItem.Item("Name").ToString
            End If
            MessageBox.Show(Addresses.ToAddressNoFound(accountName, ReportEnums.AddressTypes.Address_Statement), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' Company addresses come from the shared cache and are fetched once per page instance, while
    ''' the statement address index is recomputed on every call.
    ''' </summary>
    Private Sub loadCompanyAddress()
        If dtCmpAdr.Rows.Count = 0 Then
            dtCmpAdr = AttributeCache.CompanyAddresses
        End If
        adrFr = Addresses.getIndex(dtCmpAdr, ReportEnums.AddressTypes.Address_Statement)

    End Sub
    ''' <summary>
    ''' Fetches the account's addresses only when dtToAdr is empty; a failed fetch is logged and
    ''' leaves adrTo at its previous value.
    ''' </summary>
    Private Sub loadAddr()
        'load to address from DB - no cache required as updated in real time 
        Try
            If dtToAdr.Rows.Count = 0 Then

                dtToAdr = Addresses.loadAddressNoCacheDB(getSourceID(), m_AccountID)
                adrTo = Addresses.getIndex(dtToAdr, ReportEnums.AddressTypes.Address_Statement)

            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Address"), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Journal category for the ledger, passed to the balance, address and posting calls; any
    ''' ledger other than PL or SL gives 0.
    ''' </summary>
    Private Function getSourceID() As Integer
        If m_Ledger = "PL" Then
            Return DocumentEnums.glJournalCategories.SupplierPayments()
        ElseIf m_Ledger = "SL" Then
            Return DocumentEnums.glJournalCategories.CustomerPayments()
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Heading word for the ledger's account holder used in titles, tooltips, printouts and
    ''' messages; empty for any other ledger.
    ''' </summary>
    Private Function getEntityType() As String
        Dim entityType As String = ""
        If m_Ledger = "PL" Then
            entityType = Strings1.EntityHeaderSupplier()
        ElseIf m_Ledger = "SL" Then
            entityType = Strings1.EntityHeaderCustomer()
        End If
        Return entityType
    End Function
    ''' <summary>
    ''' Returns Debit for PL, Credit for SL and an empty string otherwise.
    ''' </summary>
    Private Function getBalancePaymentName() As String
        Dim name As String = ""
        If m_Ledger = "PL" Then
            name = "Debit"
        ElseIf m_Ledger = "SL" Then
            name = "Credit"

        End If
        Return name
    End Function
    ''' <summary>
    ''' Stops with a message when the system lists no installed printers, before any address check
    ''' or preview is attempted.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        If (System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count <= 0) Then
            MsgBox("No installed printers found", vbOKOnly, Me.Title)
        Else
            stdprint()
        End If
    End Sub
    ''' <summary>
    ''' Printing needs both addresses because PrintPage draws them by index; used by the print
    ''' button and after a post when the print option is checked.
    ''' </summary>
    Private Sub stdprint()
        If validateAddresses() = False Then
            Exit Sub
        End If
        setdgvPreview_Print()
    End Sub

    ''' <summary>
    ''' Builds a portrait, single-copy PrintDocument and shows it in a preview sized to 65% of the
    ''' primary screen, e.g. 1248 by 702 on a 1920 by 1080 screen. The preview renders every page
    ''' once and Print renders them again, so BeginPrint has to reset the paging state before each
    ''' pass.
    ''' </summary>
    Private Sub setdgvPreview_Print()
        Try

            Dim pd = New System.Drawing.Printing.PrintDocument()

            AddHandler pd.PrintPage, AddressOf PrintPage
            AddHandler pd.BeginPrint, AddressOf BeginPrint


            Dim ppvDlg As New VR.PrintPreview.EnhancedPrintPreviewDialog()
            ppvDlg.Width = Convert.ToInt32(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65)
            ppvDlg.Height = Convert.ToInt32(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65)
            ppvDlg.PrintPreviewControl.Zoom = 1    'set preview window to 100 % zoom

            pd.DocumentName = Me.Title

            pd.DefaultPageSettings.Landscape = False
            pd.PrinterSettings.Copies = 1

            ppvDlg.Document = pd
            Dim result As System.Windows.Forms.DialogResult = ppvDlg.ShowDialog()

            ' Printing happens only when the preview dialog returns OK; closing it any other way
            ' discards the document.
            If result = System.Windows.Forms.DialogResult.OK Then
                pd.Print()
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
        End Try

    End Sub


    ''' <summary>
    ''' Fires at the start of each rendering pass, preview and print alike; without resetting lp the
    ''' second pass would start after the last row and print no invoice rows, and pc would keep
    ''' counting from the preview.
    ''' </summary>
    Private Sub BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
        lp = 0
        pc = 0
        pt = 0
    End Sub

    ''' <summary>
    ''' Draws one page per call: logo, title, company and account addresses, payment details, then
    ''' as many invoice rows as fit from lp onward, and the totals block only on the last page.
    ''' State between calls lives in lp, pc and pt, and HasMorePages tells the print system whether
    ''' to call again.
    ''' </summary>
    Private Sub PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Try

            Dim lm As Single = 0
            Dim pFont = New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Regular)
            Dim txtFont = New System.Drawing.Font("Arial", 10)
            Dim strFont = New System.Drawing.Font("Arial", 8)
            Dim nFont = New System.Drawing.Font("Arial", 8)
            Dim aFont = New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Italic)
            Dim bFont = New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Bold)
            lm = e.MarginBounds.Left
            Dim tm As Single
            tm = e.MarginBounds.Top
            Dim nfH As Single = nFont.GetHeight(e.Graphics)
            Dim sfH As Single = strFont.GetHeight(e.Graphics)
            Dim txtH As Single = txtFont.GetHeight(e.Graphics)

            'trailing hidden columns are not printed
            Dim lnCoLabelSpace = 8
            ' Columns from index 0 up to Count minus this number are printed, leaving out the
            ' trailing columns; a foreign-currency load prints one more column than a
            ' base-currency one.
            If m_multiCurrency Then
                lnCoLabelSpace = 7
            End If
            'space reserved at the page bottom
            Dim bdLineHeightMM As Single = 35

            'determine col widths
            Dim noCols, colWidth As Integer

            ' Counts Count - lnCoLabelSpace + 1 columns and the next line subtracts one, so with
            ' 15 columns and 8 reserved the loops cover indexes 0 to 7 while the width is split
            ' into 7 shares; a Days column in that range is counted here but skipped when drawing.
            For i As Integer = 0 To m_dtRecords.Columns.Count - lnCoLabelSpace
                noCols += 1
            Next
            noCols -= 1
            ' colWidth is an Integer, so each share of the margin width is rounded: 650 units over
            ' 7 columns gives 93.
            colWidth = e.MarginBounds.Right - e.MarginBounds.Left
            colWidth = colWidth / noCols
            ' Each invoice row advances by the 10-point text height even though rows are drawn in
            ' the 8-point font.
            Dim h As Single = txtH
            'height of the totals block
            Dim totalsHeight As Single = nfH * 8

            Dim nG, nF As Single
            Dim standardBorder As System.Drawing.Pen
            Dim sf As System.Drawing.StringFormat = New System.Drawing.StringFormat
            sf.Trimming = System.Drawing.StringTrimming.EllipsisCharacter
            Dim sfC As System.Drawing.StringFormat = New System.Drawing.StringFormat
            sfC.Alignment = System.Drawing.StringAlignment.Far
            ' nG is the horizontal centre of the printable area and nF lies 110 units to its
            ' right; the logo's left edge goes at nF, one text line above the top margin.
            nG = e.MarginBounds.Right - e.MarginBounds.Left
            nG = Convert.ToSingle(nG / 2)
            nG += e.MarginBounds.Left
            nF = nG + 110


            ' The logo bytes are optional; when present they are decoded through a memory stream,
            ' drawn at the image's own size, and image and stream are both disposed within this
            ' page.
            Dim imArr() As Byte = AttributeCache.CompanyLogo
            If Not imArr Is Nothing Then

                Dim ms As New System.IO.MemoryStream(imArr)
                ms.Position = 0
                Dim im As System.Drawing.Image
                im = System.Drawing.Image.FromStream(ms)
                e.Graphics.DrawImage(im, nF, tm - txtH, im.Width, im.Height)
                im.Dispose()
                ms.Dispose()
            End If


            ' The cursor tm only moves down from here; each block below advances it by whole line
            ' heights.
            tm += txtH

            e.Graphics.DrawString(Me.Title, pFont, System.Drawing.Brushes.Black, lm, tm)
            tm += txtH
            tm += txtH

            tm += txtH
            'Company name 

            tm += nfH

            ' Company name from user settings, then its statement address drawn as one multi-line
            ' string; the cursor then moves by the fixed address line count, not by the string's
            ' measured height.
            e.Graphics.DrawString(My.Settings.AccountName, txtFont, System.Drawing.Brushes.Black, lm, tm)
            tm += txtH

            'set up company address
            e.Graphics.DrawString(Addresses.AddressString(dtCmpAdr, "", adrFr, True), nFont, System.Drawing.Brushes.Black, lm, tm)
            tm += nfH * globals1.AddressLinesInString
            'one gl space
            tm += nfH
            ' A one-unit rule across the margins separates the company block from the account
            ' block.
            Dim pleft, pRight As System.Drawing.Point
            pleft = New System.Drawing.Point(e.MarginBounds.Left, tm)
            pRight = New System.Drawing.Point(e.MarginBounds.Right, tm)
            standardBorder = New System.Drawing.Pen(System.Drawing.Brushes.Black, 1)
            e.Graphics.DrawLine(standardBorder, pleft, pRight)
            standardBorder.Dispose()
            tm += nfH
            ' Account heading with the account number taken from the last balance load.
            e.Graphics.DrawString(getEntityType() & " (" & m_AccountID.ToString & ")", aFont, System.Drawing.Brushes.Black, lm, tm)
            tm += txtH
            ' The account name is read from the combo row selected at print time and passed into
            ' the account address string.
            Dim vrowSelectedAccountItem As System.Data.DataRowView = TryCast(cmbAccountIDs.SelectedItem, System.Data.DataRowView)
            e.Graphics.DrawString(Addresses.AddressString(dtToAdr, vrowSelectedAccountItem.Item("Name").ToString, adrTo, False), nFont, System.Drawing.Brushes.Black, lm, tm)
            tm += nfH * globals1.AddressLinesInString
            'one gl space
            tm += nfH
            Dim pleftAddrLine2, pRightAddrLine2 As System.Drawing.Point
            pleftAddrLine2 = New System.Drawing.Point(e.MarginBounds.Left, tm)
            pRightAddrLine2 = New System.Drawing.Point(e.MarginBounds.Right, tm)
            e.Graphics.DrawLine(System.Drawing.Pens.Black, pleftAddrLine2, pRightAddrLine2)

            tm += nfH
            ' The bank account line is left out for XPay (on-account) payments, which post with
            ' bank account 0, and whenever the user has turned the option off.
            If ((chkDisplayAccountNameOnPrint.IsChecked) And (m_trnTypeID <> DocumentEnums.glTrnTypes.XPay)) Then
                e.Graphics.DrawString("Payment Account: ", txtFont, System.Drawing.Brushes.Black, lm, tm)
                e.Graphics.DrawString(txtAccountName.Text & " (" & m_bankAccountID.ToString & ")", txtFont, System.Drawing.Brushes.Black, lm + 150, tm)
                tm += nfH * 2
            End If
            'display currency conversion 
            If m_multiCurrency = False Then
                ' Base-currency account: the payment is shown once with the base symbol.
                e.Graphics.DrawString("Payment:", txtFont, System.Drawing.Brushes.Black, lm, tm)

                e.Graphics.DrawString(My.Settings.CurrencySymbol & m_totalPayment.ToString(strRoundDec), txtFont, System.Drawing.Brushes.Black, lm + 150, tm)
                tm += nfH * 2
            Else
                ' Foreign account: the foreign figure is the base payment times the account rate
                ' and the base line shows the inverse rate to five places, e.g. payment 100 at
                ' rate 1.25 prints 125.00 foreign and @0.80000.
                e.Graphics.DrawString("Foreign Payment:", txtFont, System.Drawing.Brushes.Black, lm, tm)

                e.Graphics.DrawString(m_CurrencySymbol & (m_ConversionRate * m_totalPayment).ToString(strRoundDec), txtFont, System.Drawing.Brushes.Black, lm + 150, tm)
                tm += txtH
                e.Graphics.DrawString("Payment:", txtFont, System.Drawing.Brushes.Black, lm, tm)

                e.Graphics.DrawString(My.Settings.CurrencySymbol & m_totalPayment.ToString(strRoundDec) & "  @" & (1 / m_ConversionRate).ToString("N5"), txtFont, System.Drawing.Brushes.Black, lm + 150, tm)
                tm += nfH * 2
            End If

            e.Graphics.DrawString("Payment Date: ", txtFont, System.Drawing.Brushes.Black, lm, tm)

            ' SelectedDate.Value needs a chosen date; Page_Loaded and clearPayments both set it to
            ' now.
            e.Graphics.DrawString(DatePickerTransaction.SelectedDate.Value.ToString(settings.getDisplayDateformat), txtFont, System.Drawing.Brushes.Black, lm + 150, tm)
            tm += nfH * 2
            e.Graphics.DrawString("Reference: ", txtFont, System.Drawing.Brushes.Black, lm, tm)

            e.Graphics.DrawString(txtPayReference1.Text, txtFont, System.Drawing.Brushes.Black, lm + 150, tm)
            tm += nfH * 2
            e.Graphics.DrawString("Method: ", txtFont, System.Drawing.Brushes.Black, lm, tm)

            e.Graphics.DrawString(txtPayMethod.Text, txtFont, System.Drawing.Brushes.Black, lm + 150, tm)
            tm += nfH * 2
            'one gl space
            tm += nfH

            e.Graphics.DrawString("Invoices Paid:", aFont, System.Drawing.Brushes.Black, lm, tm)

            ' The page total is recomputed on every page from the row count, row height, totals
            ' height, bottom reserve, the position where rows start and the bottom margin, and the
            ' footer shows it beside pc.
            pt = PrintFunctions.getPagePTCount(m_dtRecords.Rows.Count, h, totalsHeight, bdLineHeightMM, tm + txtH * 2, e.MarginBounds.Bottom)

            ' Headings are drawn only while rows remain, so a page that exists only for the totals
            ' carries no column headings.
            If lp < m_dtRecords.Rows.Count Then
                tm += txtH
                'column headings
                For i As Integer = 0 To m_dtRecords.Columns.Count - lnCoLabelSpace
                    ' Days is never printed; numeric columns get right-aligned headings, with
                    ' ConversionRate shortened to Conv Rate, and other headings go through
                    ' setMiddleSpace and are left-aligned with ellipsis trimming.
                    If Not m_dtRecords.Columns(i).ColumnName = "Days" Then

                        If m_dtRecords.Columns(i).DataType.ToString = "System.Decimal" Or m_dtRecords.Columns(i).DataType.ToString = "System.Int32" Then

                            If m_dtRecords.Columns(i).ColumnName = "ConversionRate" Then
                                Dim rect As New System.Drawing.Rectangle(lm, tm, colWidth, nfH)
                                e.Graphics.DrawString("Conv Rate", bFont, System.Drawing.Brushes.Black, rect, sfC)
                                lm += colWidth
                            Else
                                Dim rect As New System.Drawing.Rectangle(lm, tm, colWidth, nfH)
                                e.Graphics.DrawString(Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName), bFont, System.Drawing.Brushes.Black, rect, sfC)
                                lm += colWidth
                            End If

                        Else
                            Dim rect As New System.Drawing.Rectangle(lm, tm, colWidth, nfH)
                            e.Graphics.DrawString(Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName), bFont, System.Drawing.Brushes.Black, rect, sf)
                            lm += colWidth
                        End If

                    End If
                Next
                tm += txtH

                lm = e.MarginBounds.Left

                Dim iRows As Integer


                'prints  
                iRows = Fix((e.MarginBounds.Bottom - tm - bdLineHeightMM) / h)
                ' Rows that fit between the cursor and the bottom reserve: with the bottom at
                ' 1050, the cursor at 500, a reserve of 35 and a row height of 16, Fix(515 / 16)
                ' gives 32 rows on this page.
                For i As Integer = 0 To iRows - 1

                    ' Stops once every row has been printed, so the last page of rows can be
                    ' partly filled.
                    If lp = m_dtRecords.Rows.Count Then
                        Exit For
                    End If

                    For coNum As Integer = 0 To m_dtRecords.Columns.Count - lnCoLabelSpace
                        If Not m_dtRecords.Columns(coNum).ColumnName = "Days" Then

                            Dim r As New System.Drawing.RectangleF(lm, tm, colWidth, nfH)

                            If coNum < m_dtRecords.Columns.Count - 1 Then
                                sf.Trimming = System.Drawing.StringTrimming.EllipsisCharacter
                            Else
                                sf.Trimming = System.Drawing.StringTrimming.None
                            End If

                            ' Cell format follows the value's runtime type: dates as short dates,
                            ' decimals in the current number format right-aligned, and anything
                            ' else as left-aligned text; a DBNull value takes the last branch and
                            ' prints empty.
                            If m_dtRecords.Rows(lp)(coNum).GetType.ToString = "System.DateTime" Then

                                e.Graphics.DrawString(Date.Parse(m_dtRecords.Rows(lp)(coNum).ToString).ToShortDateString, nFont, System.Drawing.Brushes.Black, r, sf)
                            ElseIf m_dtRecords.Rows(lp)(coNum).GetType.ToString = "System.Decimal" Then
                                e.Graphics.DrawString(Convert.ToDecimal(m_dtRecords.Rows(lp)(coNum)).ToString(strRoundDec), nFont, System.Drawing.Brushes.Black, r, sfC)
                            ElseIf m_dtRecords.Columns(coNum).ColumnName = "Days" Then
                                e.Graphics.DrawString(m_dtRecords.Rows(lp)(coNum).ToString, nFont, System.Drawing.Brushes.Black, r, sfC)

                            Else
                                e.Graphics.DrawString(m_dtRecords.Rows(lp)(coNum).ToString, nFont, System.Drawing.Brushes.Black, r, sf)
                            End If

                            lm += colWidth
                        End If
                    Next
                    ' Each printed row moves the cursor by h, resets the left edge and advances
                    ' lp, which is what lets the next PrintPage call carry on from here.
                    tm += h
                    lm = e.MarginBounds.Left
                    lp += 1
                Next

            End If

            ' Another page is requested while rows remain or, after the last row, when the space
            ' left is smaller than the bottom reserve plus the eight-line totals block; that extra
            ' page then holds only the header, payment details and totals.
            If lp < m_dtRecords.Rows.Count Then
                e.HasMorePages = True
            Else
                If e.MarginBounds.Bottom - tm < bdLineHeightMM + totalsHeight Then
                    e.HasMorePages = True
                Else
                    e.HasMorePages = False
                End If
            End If
            'totals

            If e.HasMorePages = False Then
                ' Totals block: status and transaction number on the left, and on the right the
                ' amounts already on screen, taken from their text boxes except Remaining, which
                ' is recomputed.
                tm += nfH
                Dim pleftcontrol1, pRightcontrol1 As System.Drawing.Point
                pleftcontrol1 = New System.Drawing.Point(e.MarginBounds.Left, tm)
                pRightcontrol1 = New System.Drawing.Point(e.MarginBounds.Right, tm)
                e.Graphics.DrawLine(System.Drawing.Pens.Black, pleftcontrol1, pRightcontrol1)

                tm += nfH
                e.Graphics.DrawString("Status: " & txtCaptionText.Text, nFont, System.Drawing.Brushes.Black, lm, tm)
                e.Graphics.DrawString("Remaining:", nFont, System.Drawing.Brushes.Black, e.MarginBounds.Right - 225, tm)

                Dim p As System.Drawing.Point
                Dim s As System.Drawing.Size
                Dim r1 As System.Drawing.Rectangle
                p = New System.Drawing.Point(e.MarginBounds.Right - 110, tm)
                s = New System.Drawing.Size(110, nfH)
                r1 = New System.Drawing.Rectangle(p, s)
                ' Remaining comes from getRemaining, the invoices' Remaining column summed before
                ' this payment, with the base symbol.
                e.Graphics.DrawString(My.Settings.CurrencySymbol & getRemaining().ToString(strRoundDec), nFont, System.Drawing.Brushes.Black, r1, sfC)

                tm += txtH
                r1.Y += txtH
                e.Graphics.DrawString("Transaction No: " & txtJournalNo.Text, nFont, System.Drawing.Brushes.Black, lm, tm)
                e.Graphics.DrawString("Early Discount", nFont, System.Drawing.Brushes.Black, e.MarginBounds.Right - 225, tm)
                e.Graphics.DrawString(txtInvoicesValueTotalDiscount.Text, nFont, System.Drawing.Brushes.Black, r1, sfC)

                tm += txtH
                r1.Y += txtH
                e.Graphics.DrawString("Applied:", bFont, System.Drawing.Brushes.Black, e.MarginBounds.Right - 225, tm)
                e.Graphics.DrawString(txtAppliedTotal.Text, bFont, System.Drawing.Brushes.Black, r1, sfC)

                tm += txtH
                r1.Y += txtH
                e.Graphics.DrawString("Outstanding:", nFont, System.Drawing.Brushes.Black, e.MarginBounds.Right - 225, tm)
                e.Graphics.DrawString(txtOutstanding.Text, nFont, System.Drawing.Brushes.Black, r1, sfC)

                tm += txtH
                ' The exchange line is printed only for foreign accounts with a non-zero result.
                If m_multiCurrency AndAlso m_ForeignGainLoss <> 0 Then
                    r1.Y += txtH
                    e.Graphics.DrawString(lblForeignPlusMinus.Text, nFont, System.Drawing.Brushes.Black, e.MarginBounds.Right - 225, tm)
                    e.Graphics.DrawString(txtForeignReceipt1PlusMinus.Text, nFont, System.Drawing.Brushes.Black, r1, sfC)

                End If

            End If

            'print footer
            pc += 1
            ' pc counts pages within the current pass; since BeginPrint resets it, the preview and
            ' the printout each number from 1.
            PrintFunctions.printStandardFooter(pc, pt, e)
            pFont.Dispose()
            txtFont.Dispose()
            strFont.Dispose()
            nFont.Dispose()
            aFont.Dispose()
            bFont.Dispose()

        Catch ex As Exception
            ' Drawing errors are logged here instead of propagating into the print system.
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sums the Remaining column over all rows, ignoring Applied and Discount: rows of 100 and
    ''' 40.50 give 140.50 however much has been allocated.
    ''' </summary>
    Private Function getRemaining() As Decimal

        Dim i As Integer = 0
        Dim dlRemaining As Decimal
        For i = 0 To m_dtRecords.Rows.Count - 1
            dlRemaining += Convert.ToDecimal(m_dtRecords.Rows(i)("Remaining"))
        Next

        Return dlRemaining
    End Function

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdexcel()
    End Sub
    ''' <summary>
    ''' Exports the invoice table as currently allocated, including Applied and Discount, through
    ''' the Excel helper with an empty second argument.
    ''' </summary>
    Private Sub stdexcel()
        Dim expt As ExcelPrintData = New ExcelPrintData()

        expt.CopyToExcel(m_dtRecords, "")

    End Sub
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' Copies the invoice table as text; the True argument to SetDataObject keeps the data on
        ' the clipboard after the application exits.
        Clipboard.SetDataObject(Strings2.TableToString(m_dtRecords, True), True)
    End Sub

    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As Controls.SelectionChangedEventArgs)

        ' Marks the change handled so it goes no further up the tree; the date itself is read when
        ' posting and printing.
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Returns the page to an unposted preview: payment fields, totals, transaction number and
    ''' type, on-account mode and every row's Applied and Discount go back to zero, and the rate and
    ''' returns button are restored from the last balance row. It also empties dtToAdr so the next
    ''' address check fetches again. Because discounts are discarded, standard terms must be
    ''' reapplied afterwards where wanted, as getOsInvoices does.
    ''' </summary>
    Private Sub clearPayments()
        dtToAdr.Clear()

        txtJournalNo.Foreground = Brushes.Black
        txtJournalNo.Text = "0"

        txtCurrencyUpdate.Foreground = Brushes.Black
        stackPanelBankAccount.Background = Brushes.Transparent
        stackPanelBankAccount.IsEnabled = True
        lblEnterPayment.IsEnabled = True
        lblEnterPayment.Background = Brushes.Transparent
        m_totalPayment = 0
        m_TransactionNo = 0
        m_ForeignGainLoss = 0
        m_rtnPaymentID = 0
        DatePickerTransaction.SelectedDate = Now
        txtCaptionText.Text = Strings1.StatusPreview
        txtCaptionText.ToolTip = Strings1.StatusPreview
        btnPost.IsEnabled = True
        lblEnterPayment.IsEnabled = True
        'reset 
        If dtAccountBalance.Rows.Count = 1 Then
            ' With exactly one balance row the account's rate replaces any rate taken from a
            ' return note; otherwise the rate falls back to 1 and the returns button is disabled.
            m_ConversionRate = dtAccountBalance.Rows(0)("ConversionRate")
            If dtAccountBalance.Rows(0)("rtnBalance") > 0 Then
                enableReturnsButton(True)
            Else
                enableReturnsButton(False)
            End If
        Else
            m_ConversionRate = 1
            enableReturnsButton(False)
        End If
        txtPayReference1.Text = ""
        txtPayMethod.Text = ""
        txtTotalPayment.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(0).ToString(strRoundDec)

        txtOutstanding.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(0).ToString(strRoundDec)
        m_UseBalance1 = False
        Dim i As Integer


        ' AcceptChanges commits the zeroed values so the rows carry no pending row state.
        For i = 0 To m_dtRecords.Rows.Count - 1
            m_dtRecords.Rows(i)("Applied") = 0
            m_dtRecords.Rows(i)("Discount") = 0
        Next
        m_dtRecords.AcceptChanges()
        ' Zeroing the type means a payment method must be chosen again before validateChecksOnPost
        ' will accept a post.
        m_trnTypeID = 0
        setAppliedTotal()

    End Sub

    ''' <summary>
    ''' Checked means two decimal places and unchecked four; the format string is also pushed into
    ''' the strFormat2 data provider in the page resources and refreshed, so grid cells bound
    ''' through it reformat.
    ''' </summary>
    Private Sub setDecimalPoints()
        'toggle button settings from config user setting decimals
        If chkDecimals.IsChecked Then
            chkDecimals.Content = "2 d"
            decimalsInv = 2
            strRoundDec = "N2"
        Else
            chkDecimals.Content = "4 d"
            decimalsInv = 4
            strRoundDec = "N4"
        End If

        'recalculate datagrid decimals
        Dim SourceObject As ObjectDataProvider = TryCast(Me.Resources("strFormat2"), ObjectDataProvider)
        SourceObject.MethodParameters(0) = strRoundDec
        SourceObject.Refresh()
    End Sub
    ''' <summary>
    ''' Ignored while loading; otherwise reformats, rereads the bank and account balances and
    ''' rebinds the grid so cells pick up the new format while the allocation is kept. With no valid
    ''' account the allocation is cleared instead.
    ''' </summary>
    Private Sub chkDecimals_Click(sender As Object, e As RoutedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If
        setDecimalPoints()
        ledgerBal()
        If m_AccountID > 0 Then
            getBalance(m_AccountID.ToString)

            dg1.ItemsSource = Nothing
            dg1.ItemsSource = m_dtRecords.DefaultView
            setAppliedTotal()
            txtTotalPayment.Text = My.Settings.CurrencySymbol & m_totalPayment.ToString(strRoundDec)
        Else
            clearPayments()
        End If

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Reads the bank account's ledger balance for the tooltip and name, working on a local table
    ''' that leaves the account balance field untouched. Anything other than exactly one row marks
    ''' the account not found and sets m_bankAccountID to 0. Returns False only when the call
    ''' throws, which callers use to stop loading.
    ''' </summary>
    Private Function ledgerBal() As Boolean
        Try
            Me.Cursor = Cursors.Wait

            Dim dtAccountBalance As DataTable = New DataTable
            dtAccountBalance = Functions1.AccountBalanceGL(m_bankAccountID)
            If dtAccountBalance.Rows.Count = 1 Then


                txtAccountID.ToolTip = "Balance: " & Strings2.BalanceSuffix(My.Settings.CurrencySymbol, Convert.ToDecimal(dtAccountBalance.Rows(0)("BalanceValue")), strRoundDec)
                txtAccountID.Text = m_bankAccountID.ToString
                txtAccountName.Text = dtAccountBalance.Rows(0)("AccountName").ToString
            Else
                txtAccountID.Text = m_bankAccountID.ToString
                txtAccountName.Text = "not found"
                m_bankAccountID = 0
                txtAccountID.ToolTip = "Balance: not found"

            End If

            Me.Cursor = Cursors.Arrow

        Catch ex As Exception
            Dim msg As String = Me.Title + ",  Error - unable to get bank account details "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Opens reconciliation for the bank account while keeping this page alive, so returning
    ''' rereads balances but keeps the allocation; the link is recoloured to mark it visited.
    ''' </summary>
    Private Sub MouseUp_HyperLinkBankAccountIDTransactions(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim txt As TextBlock = e.Source
        Me.KeepAlive = True
        Dim nav As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim pgTransactions = New ReconciliationPage(m_bankAccountID, False)
        nav.Navigate(pgTransactions)
        txt.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Centres the account picker on the primary screen; a confirmed choice replaces the bank
    ''' account and refreshes its name and balance, leaving the invoice allocation untouched.
    ''' </summary>
    Private Sub ChangeBankAccount_Click(sender As Object, e As RoutedEventArgs)
        Dim bankDlg As New AccountSelectDialog(0, True)
        bankDlg.Top = (SystemParameters.PrimaryScreenHeight - bankDlg.Height) / 2
        bankDlg.Left = (SystemParameters.PrimaryScreenWidth - bankDlg.Width) / 2
        If bankDlg.ShowDialog() = True Then
            m_bankAccountID = bankDlg.rtnAccountID

            'load account selected in Ledger balance 
            ledgerBal()

        End If

    End Sub

    ''' <summary>
    ''' Opens the address editor on the selected account's statement address with a copy of the
    ''' loaded addresses; when the editor reports an update dtToAdr is emptied, so the next address
    ''' check fetches the edited data. The entity type is Customer for both ledgers.
    ''' </summary>
    Private Sub runNavigateCustomerInvoiceAddressMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim i As Integer = cmbAccountIDs.SelectedIndex
        If i < 0 Then
            Exit Sub
        End If

        Dim vrowSelectedAccountItem As System.Data.DataRowView = TryCast(cmbAccountIDs.SelectedItem, System.Data.DataRowView)
        Dim navAddrDlg As New AddressEditWindow
        navAddrDlg.Top = (SystemParameters.PrimaryScreenHeight - navAddrDlg.Height) / 2
        navAddrDlg.Left = (SystemParameters.PrimaryScreenWidth - navAddrDlg.Width) / 2
        navAddrDlg.AdrIndex = ReportEnums.AddressTypes.Address_Statement
        navAddrDlg.m_AccountID = Convert.ToInt32(cmbAccountIDs.SelectedValue)
        navAddrDlg.m_AccountName = vrowSelectedAccountItem.Item("Name").ToString
        navAddrDlg.EntityType = ReportEnums.AddressEntity.Customer
        navAddrDlg.TypeID = 1
        navAddrDlg.dtAddresses = dtToAdr.Copy

        If navAddrDlg.ShowDialog() = True Then
            If navAddrDlg.isUpdated Then
                dtToAdr.Clear()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fetches accounts with outstanding items for the ledger over a service channel, closes the
    ''' channel and binds the result to the combo by AccountNo; the first row is selected while lf
    ''' is 0, so no invoices load yet. Returns False on any error, which stops Page_Loaded.
    ''' </summary>
    Private Function loadIndex() As Boolean
        Try
            Me.Cursor = Cursors.Wait

            Dim ac As IAccountsJ = globals5.ChannelFactoryAJ.CreateChannel
            If m_Ledger = "PL" Then
                dtList = ac.pjOutstandingAccountsIndex(My.Settings.UserID, globals1.m_UserS)
            ElseIf m_Ledger = "SL" Then
                dtList = ac.sjloadOSAccounts(0, My.Settings.UserID, globals1.m_UserS)
            End If
            DirectCast(ac, ICommunicationObject).Close()
            cmbAccountIDs.SelectedValuePath = "AccountNo"
            cmbAccountIDs.ItemsSource = dtList.DefaultView

            cmbAccountIDs.ToolTip = getEntityType() & "  " & Strings1.RecordsFound(cmbAccountIDs.Items.Count)

            If cmbAccountIDs.Items.Count > 0 Then
                cmbAccountIDs.SelectedIndex = 0
            End If
            Me.Cursor = Cursors.Arrow
            Return True
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The balance is loaded first because getOsInvoices depends on the m_AccountID, rate and
    ''' currency flag that getBalance sets; returns False only if either call throws, and getBalance
    ''' logs its own errors without throwing.
    ''' </summary>
    Private Function indexBinding(AccountNo As Integer) As Boolean

        Try

            getBalance(AccountNo.ToString)
            getOsInvoices()

        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to read account index  "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Rereads the account balance and resets the currency state from it. With exactly one row it
    ''' sets the account, rate, symbol and currency, builds the balance text and, for a foreign
    ''' currency, adds the base ledger balance in grey and shows the rate link. With no row the
    ''' account becomes -1 with rate 1 and the base symbol, which makes invoice loading and posting
    ''' stop.
    ''' </summary>
    Private Sub getBalance(AccountNo As String)
        Me.Cursor = Cursors.Wait

        Try
            dtAccountBalance.Clear()
            'gl balance first
            dtAccountBalance = Functions1.AccountBalance(getSourceID(), AccountNo, "")

            txtBalance.Foreground = Brushes.Black
            txtBalance.Inlines.Clear()

            txtCurrencyUpdate.Visibility = Windows.Visibility.Hidden
            imgCurrencyUpdate.Visibility = Windows.Visibility.Hidden
            sepCurrency.Visibility = Windows.Visibility.Hidden

            m_multiCurrency = False

            If dtAccountBalance.Rows.Count = 1 Then
                m_AccountID = Convert.ToInt32(dtAccountBalance.Rows(0)("AccountID"))
                m_ConversionRate = Convert.ToDecimal(dtAccountBalance.Rows(0)("ConversionRate"))
                m_CurrencySymbol = dtAccountBalance.Rows(0)("CurrencySymbol").ToString
                m_CurrencyID = Convert.ToInt32(dtAccountBalance.Rows(0)("CurrencyID"))

                Dim runBalance As New Run
                runBalance.Text = Strings2.BalanceSuffix(dtAccountBalance.Rows(0)("CurrencySymbol").ToString, Convert.ToDecimal(dtAccountBalance.Rows(0)("BalanceValue")), "")
                txtBalance.Inlines.Add(runBalance)
                ' Foreign when the account currency differs from the base currency in settings;
                ' the rate link shows the rate to five places.
                If Convert.ToInt32(dtAccountBalance.Rows(0)("CurrencyID")) <> My.Settings.CurrencyID Then
                    'get default 
                    m_multiCurrency = True

                    runBalance.Text = runBalance.Text
                    Dim runLedgerBalance As New Run
                    runLedgerBalance.Text = "   (" & Strings2.BalanceSuffix(My.Settings.CurrencySymbol, Convert.ToDecimal(dtAccountBalance.Rows(0)("GLBalance")), "") & ")"
                    runLedgerBalance.Foreground = Brushes.Gray
                    txtBalance.Inlines.Add(runLedgerBalance)

                    sepCurrency.Visibility = Windows.Visibility.Visible
                    txtCurrencyUpdate.Visibility = Windows.Visibility.Visible
                    imgCurrencyUpdate.Visibility = Windows.Visibility.Visible
                    txtCurrencyUpdate.Text = "@ " & Convert.ToDecimal(dtAccountBalance.Rows(0)("ConversionRate")).ToString("N5")
                End If
                txtBalance.ToolTip = getEntityType() & " balance"


                ' This branch only ever enables the returns button, when the account has a
                ' positive returns balance; disabling is left to clearPayments and the no-row
                ' branch.
                If dtAccountBalance.Rows(0)("rtnBalance") > 0 Then
                    enableReturnsButton(True)
                End If

            Else
                'disable returns payment
                enableReturnsButton(False)
                m_AccountID = -1

                m_multiCurrency = False
                m_ConversionRate = 1
                m_CurrencySymbol = My.Settings.CurrencySymbol
            End If


        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Account Balance"), ex, False)
        End Try

        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Loads the chosen account's balance and invoices, except while lf is 0 during loading or the
    ''' search dialog's insert; the combo index maps to dtList rows directly.
    ''' </summary>
    Private Sub cmbAccountIDs_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)

        If lf = 0 Then
            Exit Sub
        End If
        Dim selAcID As Integer
        Dim i As Integer = -1

        i = cmbAccountIDs.SelectedIndex
        selAcID = 0

        If i >= 0 Then
            selAcID = Convert.ToInt32(Me.dtList.Rows(i).Item("AccountNo"))
        End If

        indexBinding(selAcID)

        e.Handled = True
    End Sub
    ''' <summary>
    ''' Reloads the selected account whatever lf is, though the invoice load itself still returns
    ''' early while lf is 0.
    ''' </summary>
    Private Sub btnGoIndex_Click(sender As Object, e As RoutedEventArgs)

        Dim selAcID As Integer
        Dim i As Integer = -1

        i = cmbAccountIDs.SelectedIndex
        selAcID = 0

        If i >= 0 Then
            selAcID = Convert.ToInt32(Me.dtList.Rows(i).Item("AccountNo"))
        End If

        indexBinding(selAcID)
    End Sub
    ''' <summary>
    ''' Opens the currency page while keeping this page alive; on return Page_Loaded rereads the
    ''' rate and clears the allocation if it changed.
    ''' </summary>
    Private Sub MouseUp_HyperLinkCurrencyUpdate(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim txt As TextBlock = e.Source
        Me.KeepAlive = True
        Dim nav As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim pgUpdate = New CurrencyPage
        nav.Navigate(pgUpdate)
        txt.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Opens the account's transactions, keeping this page alive so the allocation survives the
    ''' return.
    ''' </summary>
    Private Sub MouseUp_HyperLinkAccountIDTransactions(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Me.KeepAlive = True
        Dim nav As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim pgTransactions = New AccountTransactionsPage(m_Ledger, m_AccountID)
        nav.Navigate(pgTransactions)
        e.Handled = True

    End Sub


    ''' <summary>
    ''' Opens the account search for the ledger. A chosen account missing from the index is inserted
    ''' as the first row with only its number and name so the combo can show it. lf is held at 0
    ''' during the change to stop SelectionChanged loading, and one explicit indexBinding follows.
    ''' </summary>
    Private Sub btnAccount_Search(sender As Object, e As RoutedEventArgs)
        Dim accountno As Integer = 0

        Dim custDlg As New AccountIndexDialog(accountno.ToString, -1)
        If m_Ledger = "SL" Then
            custDlg.isCustomer = True
        ElseIf m_Ledger = "PL" Then
            custDlg.isCustomer = False
        End If

        custDlg.Top = (SystemParameters.PrimaryScreenHeight - custDlg.Height) / 2
        custDlg.Left = (SystemParameters.PrimaryScreenWidth - custDlg.Width) / 2

        If custDlg.ShowDialog() = True Then
            lf = 0
            cmbAccountIDs.SelectedValue = custDlg.retnAccountID

            If cmbAccountIDs.SelectedIndex < 0 Then
                Dim newAc As DataRow = Me.dtList.NewRow
                newAc("AccountNo") = custDlg.retnAccountID
                newAc("Name") = custDlg.retnAccountName
                dtList.Rows.InsertAt(newAc, 0)

                dtList.AcceptChanges()
                cmbAccountIDs.SelectedIndex = 0
            End If
            lf = 1
            indexBinding(Convert.ToInt32(cmbAccountIDs.SelectedValue))
        End If
    End Sub
    ''' <summary>
    ''' Removes the selected invoice from this payment only, then clears the whole allocation, since
    ''' the amounts spread over the rows no longer match. Selection moves to the preceding row:
    ''' removing index 3 selects index 2, and index 0 stays at 0.
    ''' </summary>
    Private Sub btnRemovePreview_Click(sender As Object, e As RoutedEventArgs)
        Dim p As Integer
        p = Me.dg1.SelectedIndex
        If p < 0 Then
            MessageBox.Show("Invoice not selected", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        Else
            If p > 0 Then
                p = p - 1
            End If

            Dim drv As DataRowView = CType(Me.dg1.SelectedItem, DataRowView)
            drv.Delete()
            Me.m_dtRecords.AcceptChanges()
            clearPayments()
            If dg1.Items.Count > 0 Then
                dg1.SelectedIndex = p
            End If

            setInvoicesBind()
        End If

    End Sub
    ''' <summary>
    ''' Requires the bank and ledger update permission, then opens the selected invoice on the
    ''' invoice page with mode argument 2 and drops this page from keep-alive, so returning starts a
    ''' full load.
    ''' </summary>
    Private Sub btnBadDebt_Click(sender As Object, e As RoutedEventArgs)

        If UserPermissions.BankAndGLUpdates() = False Then
            Exit Sub
        End If


        Dim p As Integer
        p = Me.dg1.SelectedIndex
        If p < 0 Then
            MessageBox.Show("Invoice not selected", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        Else
            Dim invPage = New InvoiceCopyPage(Convert.ToInt32(Me.dg1.SelectedValue), m_Ledger, 2)
            Me.KeepAlive = False
            Dim nav As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
            nav.Navigate(invPage)
        End If

    End Sub

    ''' <summary>
    ''' Moves the selection up one row, stopping at the first.
    ''' </summary>
    Private Sub btnPreviousPreview_Click(sender As Object, e As RoutedEventArgs)
        If dg1.Items.Count <= 0 Then
            Exit Sub
        End If
        If dg1.SelectedIndex >= 1 Then
            Me.dg1.SelectedIndex -= 1
        End If

    End Sub

    ''' <summary>
    ''' Moves the selection down one row, stopping at the last.
    ''' </summary>
    Private Sub btnNextPreview_Click(sender As Object, e As RoutedEventArgs)
        If dg1.Items.Count <= 0 Then
            Exit Sub
        End If
        If dg1.SelectedIndex < dg1.Items.Count - 1 Then
            Me.dg1.SelectedIndex += 1
        End If
    End Sub

    ''' <summary>
    ''' Each selection change refreshes the row counter and the discount percentage box.
    ''' </summary>
    Private Sub dg1_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        setInvoicesBind()
    End Sub

    ''' <summary>
    ''' Shows Row n of m and the selected invoice's discount as a percentage of its Remaining:
    ''' Discount 5 on Remaining 250 shows 2.00. A Remaining of zero or less is replaced by 1 to
    ''' avoid dividing by zero, so the box then shows the discount amount times 100.
    ''' </summary>
    Private Sub setInvoicesBind()
        Me.txtDiscountPercentage.Background = Brushes.White
        Dim vwSelInvoice As DataRowView
        Dim p As Integer = dg1.SelectedIndex
        Me.lblRowPreview.Text = "Row " & (p + 1).ToString & " of " & dg1.Items.Count.ToString
        If p < 0 Then
            Exit Sub
        End If

        vwSelInvoice = CType(dg1.SelectedItem, DataRowView)
        If vwSelInvoice Is Nothing Then

            Exit Sub
        End If
        Dim dcRemaining As Decimal = Convert.ToDecimal(vwSelInvoice("Remaining"))

        If dcRemaining <= 0 Then
            dcRemaining = 1
        End If

        txtDiscountPercentage.Text = Convert.ToDecimal((100 * Convert.ToDecimal(vwSelInvoice.Item("Discount"))) / dcRemaining).ToString(strRoundDec)

    End Sub
    ''' <summary>
    ''' Clears the allocation, fetches the account's open invoices for the ledger into m_dtRecords,
    ''' hides the internal columns, binds the grid and selects the first row, then applies standard
    ''' discount terms. Returns False without loading while lf is 0 or when no account is set; on
    ''' error the channel is aborted rather than closed.
    ''' </summary>
    Private Function getOsInvoices() As Boolean
        If lf = 0 Then
            Return False

        End If
        'return false to stop loops for cleanup
        Dim j As IAccountsJ = Nothing
        Try
            'clear settings
            clearPayments()

            If m_AccountID <= 0 Then
                Me.txtCaptionText.Text = "No outstanding invoices found"
                Return False
            End If

            Me.Cursor = Cursors.Wait

            Dim return_id As Integer = 0
            j = globals5.ChannelFactoryAJ.CreateChannel
            If m_Ledger = "PL" Then
                m_dtRecords = j.pjloadOsInvoices(m_AccountID, return_id, My.Settings.UserID, globals1.m_UserS).Tables(0)
            ElseIf m_Ledger = "SL" Then
                m_dtRecords = j.sjloadOsInvoices(m_AccountID, return_id, My.Settings.UserID, globals1.m_UserS).Tables(0)
            End If
            DirectCast(j, ICommunicationObject).Close()

            ' Hidden mapping leaves these columns in the table, and posting reads TransactionID,
            ' MultiRate, TaxRate, CodeID, LCodeID and Tax from every row.
            m_dtRecords.Columns("TransactionID").ColumnMapping = MappingType.Hidden
            m_dtRecords.Columns("MultiRate").ColumnMapping = MappingType.Hidden
            m_dtRecords.Columns("TaxRate").ColumnMapping = MappingType.Hidden
            m_dtRecords.Columns("CodeID").ColumnMapping = MappingType.Hidden
            m_dtRecords.Columns("LCodeID").ColumnMapping = MappingType.Hidden

            m_dtRecords.Columns("Tax").ColumnMapping = MappingType.Hidden

            'bind 
            Me.dg1.ItemsSource = m_dtRecords.DefaultView


            Me.Cursor = Cursors.Arrow
            If Me.dg1.Items.Count > 0 Then
                Me.dg1.SelectedIndex = 0
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
            If j IsNot Nothing Then
                DirectCast(j, ICommunicationObject).Abort()
            End If
            Me.Cursor = Cursors.Arrow

            Return False
        End Try

        'check defaults and apply discounts automatically
        Me.applyStandardDiscount()


        ' Reached only after a successful load, so standard terms have been applied to the fresh
        ' rows.
        Return True
    End Function
    ''' <summary>
    ''' After Enter in the Applied cell the row's value is read back; when it parses as a decimal
    ''' the totals are clamped and recomputed, otherwise nothing changes until the next
    ''' recalculation.
    ''' </summary>
    Private Sub AppliedEntryValidate_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)

        If e.Key = Input.Key.Return Or e.Key = Input.Key.Enter Or e.Key = Input.Key.Enter Then
            Dim drv As DataRowView = CType(dg1.SelectedItem, DataRowView)
            Dim s As String = drv.Item("Applied").ToString.Trim
            Dim d As Decimal
            If verifyDecimal.valid(s, d) Then
                setAppliedTotal()
                setInvoicesBind()
            End If

        End If

    End Sub
    ''' <summary>
    ''' Same as the Applied handler but for the Discount cell; setAppliedTotal then lowers a
    ''' discount above Remaining to Remaining.
    ''' </summary>
    Private Sub DiscountEntryValidate_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)

        If e.Key = Input.Key.Return Or e.Key = Input.Key.Enter Or e.Key = Input.Key.Enter Then
            Dim drv As DataRowView = CType(dg1.SelectedItem, DataRowView)
            Dim s As String = drv.Item("Discount").ToString.Trim
            Dim d As Decimal
            If verifyDecimal.valid(s, d) Then
                setAppliedTotal()
                setInvoicesBind()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Only the Return key applies the typed percentage to the selected invoice.
    ''' </summary>
    Private Sub txtDiscountPercentage_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Input.Key.Return Then

            setPercentageDiscount()

        End If

    End Sub
    ''' <summary>
    ''' Reapplies or removes standard terms according to the new check state.
    ''' </summary>
    Private Sub chkApplyStandardTerms_Click(sender As Object, e As RoutedEventArgs)
        applyStandardDiscount()
    End Sub
    ''' <summary>
    ''' The Checked event is only marked handled; the work is done in the Click handler.
    ''' </summary>
    Private Sub chkApplyStandardTerms_checked(sender As Object, e As RoutedEventArgs)

        e.Handled = True
    End Sub
    ''' <summary>
    ''' An empty box counts as 0, and a percentage outside 0 to 100 only colours the box. Otherwise
    ''' the selected invoice's discount becomes Remaining times the percentage over 100, e.g. 4% of
    ''' 250 gives 10, and totals are recomputed, which may lower Applied to fit.
    ''' </summary>
    Private Sub setPercentageDiscount()
        Me.txtDiscountPercentage.Background = Brushes.White
        If txtDiscountPercentage.Text = "" Then
            txtDiscountPercentage.Text = "0"
        End If
        If verifyDecimalPercentage.valid(Me.txtDiscountPercentage.Text) = False Then
            Me.txtDiscountPercentage.ToolTip = "Value must be between 0 and 100"
            txtDiscountPercentage.Background = Brushes.Yellow
            Exit Sub
        End If

        Dim vwSelInvoice As DataRowView

        Dim p As Integer = dg1.SelectedIndex

        If p < 0 Then
            MessageBox.Show("Invoice not selected", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        vwSelInvoice = CType(dg1.SelectedItem, DataRowView)
        If vwSelInvoice Is Nothing Then

            Exit Sub
        End If
        vwSelInvoice("Discount") = Convert.ToDecimal(Convert.ToDecimal(vwSelInvoice("Remaining")) * Convert.ToDecimal(txtDiscountPercentage.Text) / 100)
        setAppliedTotal()

    End Sub

    ''' <summary>
    ''' Checking pays the invoice's full Remaining and unchecking clears it; setAppliedTotal then
    ''' cuts Applied to Remaining less Discount, so Remaining 100 with Discount 2 ends at 98.
    ''' </summary>
    Private Sub chkPay_Click(sender As Object, e As RoutedEventArgs)
        Dim vwSelInvoice As DataRowView
        vwSelInvoice = CType(dg1.SelectedItem, DataRowView)
        Dim chk As CheckBox
        chk = e.OriginalSource
        If chk.IsChecked Then
            vwSelInvoice("Applied") = vwSelInvoice("Remaining")
            setAppliedTotal()
        Else
            vwSelInvoice("Applied") = 0
            setAppliedTotal()
        End If

    End Sub

    ''' <summary>
    ''' Enforces row by row that Applied and Discount are not negative, that Discount does not
    ''' exceed Remaining and that Applied does not exceed Remaining less Discount, then totals them:
    ''' Remaining 100, Discount 120 and Applied 50 become Discount 100 and Applied 0. For foreign
    ''' accounts it ends by computing the exchange result, which may call back here once.
    ''' </summary>
    Private Function setAppliedTotal() As Decimal

        'this is unique for default currency 
        Dim bsSymbol As String = My.Settings.CurrencySymbol
        Dim i As Integer
        m_totalDiscount = 0
        m_totalApplied = 0
        m_totalOutstanding = 0

        For i = 0 To m_dtRecords.Rows.Count - 1
            If CType(m_dtRecords.Rows(i)("Applied"), Decimal) < 0 Then
                m_dtRecords.Rows(i)("Applied") = 0
            End If
            If CType(m_dtRecords.Rows(i)("Discount"), Decimal) < 0 Then

                m_dtRecords.Rows(i)("Discount") = 0
            End If

            ' Discount is clamped before Applied because the Applied limit is worked out from the
            ' clamped discount.
            If CType(m_dtRecords.Rows(i)("Discount"), Decimal) > CType(m_dtRecords.Rows(i)("Remaining"), Decimal) Then
                m_dtRecords.Rows(i)("Discount") = CType(m_dtRecords.Rows(i)("Remaining"), Decimal)
            End If

            'test applied - if greater then remaining less discount set to remaining less discount
            If CType(m_dtRecords.Rows(i)("Applied"), Decimal) > CType((m_dtRecords.Rows(i)("Remaining") - m_dtRecords.Rows(i)("Discount")), Decimal) Then
                m_dtRecords.Rows(i)("Applied") = CType(m_dtRecords.Rows(i)("Remaining") - m_dtRecords.Rows(i)("Discount"), Decimal)

            End If

            'apply totals
            m_totalApplied += CType(m_dtRecords.Rows(i)("Applied"), Decimal)
            m_totalDiscount += CType(m_dtRecords.Rows(i)("Discount"), Decimal)
            m_totalOutstanding += CType(m_dtRecords.Rows(i)("Remaining"), Decimal)

        Next
        txtInvoicesValueTotalDiscount.Text = bsSymbol & m_totalDiscount.ToString(strRoundDec)

        txtAppliedTotal.Text = bsSymbol & m_totalApplied.ToString(strRoundDec)
        ' Example: Remaining 100 and 60, Applied 100 and 20, Discount 0 and 3 give outstanding 160
        ' - 120 - 3 = 37.
        m_totalOutstanding = m_totalOutstanding - m_totalApplied - m_totalDiscount
        txtOutstanding.Text = bsSymbol & m_totalOutstanding.ToString(strRoundDec)

        ' In on-account mode the payment is kept equal to the applied total.
        If m_UseBalance1 Then
            m_totalPayment = m_totalApplied
            txtTotalPayment.Text = My.Settings.CurrencySymbol & m_totalPayment.ToString(strRoundDec)
        End If

        'forex gain loss
        If m_multiCurrency Then
            lblForeignPlusMinus.Visibility = Windows.Visibility.Visible
            txtForeignReceipt1PlusMinus.Visibility = Windows.Visibility.Visible
            getForeignGainLoss()
        Else
            lblForeignPlusMinus.Visibility = Windows.Visibility.Collapsed
            txtForeignReceipt1PlusMinus.Visibility = Windows.Visibility.Collapsed
        End If

        Return m_totalOutstanding

    End Function
    ''' <summary>
    ''' Sums each row's result into m_ForeignGainLoss. If any row's Applied had to be lowered,
    ''' setAppliedTotal runs again, which calls back here and recomputes the field from the lowered
    ''' values; the text below then shows that recomputed field. Gains get a leading plus, and
    ''' losses keep the minus from formatting.
    ''' </summary>
    Private Function getForeignGainLoss() As Decimal
        m_ForeignGainLoss = 0
        Dim t As Integer
        Dim foreignLoss As String
        Dim recalcNeeded As Boolean
        For t = 0 To m_dtRecords.Rows.Count - 1
            m_ForeignGainLoss += getInvoiceGainLoss(t, recalcNeeded)

        Next
        If recalcNeeded Then
            setAppliedTotal()
        End If
        foreignLoss = "+"
        If m_ForeignGainLoss < 0 Then
            foreignLoss = ""
        End If
        txtForeignReceipt1PlusMinus.Text = foreignLoss & My.Settings.CurrencySymbol & m_ForeignGainLoss.ToString(strRoundDec)
        Return m_ForeignGainLoss
    End Function

    ''' <summary>
    ''' Compares a row at its own rate with the same row at the payment rate: FXBalance is the
    ''' unpaid foreign amount, FXApplied the applied amount at the invoice rate and FXPaid at the
    ''' payment rate. Applied beyond what FXBalance covers at the payment rate is cut to FXBalance
    ''' over the payment rate and recalc is set. Equal rates return 0, and PL flips the sign.
    ''' </summary>
    Private Function getInvoiceGainLoss(ByVal t As Integer, ByRef recalc As Boolean) As Decimal
        Dim FXPaid, FXApplied, GainLoss, FXBalance As Decimal
        FXBalance = (Convert.ToDecimal(m_dtRecords.Rows(t)("Remaining") - m_dtRecords.Rows(t)("Discount")) * m_dtRecords.Rows(t)("ConversionRate"))

        FXPaid = (m_dtRecords.Rows(t)("Applied") * m_ConversionRate)
        FXApplied = (m_dtRecords.Rows(t)("Applied") * m_dtRecords.Rows(t)("ConversionRate"))
        ' Invoice rate 1.0, payment rate 1.25, Remaining and Applied 100: FXPaid 125 exceeds
        ' FXBalance 100, so Applied becomes 80. This call still returns (100 - 125) / 1.0 = -25
        ' from the old Applied; the rerun sees 80 and gives (80 - 100) / 1.0 = -20.
        If FXPaid > FXBalance Then
            If CType(m_dtRecords.Rows(t)("Applied"), Decimal) <> FXBalance / m_ConversionRate Then
                m_dtRecords.Rows(t)("Applied") = FXBalance / m_ConversionRate
                recalc = True
            End If
        End If

        ' Remaining and Applied 100 at invoice rate 1.2 and payment rate 1.0: FXApplied 120,
        ' FXPaid 100, result (120 - 100) / 1.0 = 20, returned as 20 for SL and -20 for PL.
        If CType(m_dtRecords.Rows(t)("ConversionRate"), Decimal) > m_ConversionRate Then

            GainLoss = (FXApplied - FXPaid) / m_ConversionRate
        ElseIf CType(m_dtRecords.Rows(t)("ConversionRate"), Decimal) < m_ConversionRate Then
            GainLoss = (FXApplied - FXPaid) / m_dtRecords.Rows(t)("ConversionRate")
        End If

        'getpayment in 
        If m_Ledger = "PL" Then
            GainLoss = -GainLoss
        End If
        Return GainLoss
    End Function
    ''' <summary>
    ''' Opens the account page for the number held in the link's Tag, keeping this page alive.
    ''' </summary>
    Private Sub MouseUp_NavAccount(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        Me.KeepAlive = True
        Dim linkTextBlock As TextBlock = e.Source
        Dim nextPg As New AccountPage(m_Ledger, Convert.ToInt32(linkTextBlock.Tag))
        linkTextBlock.Foreground = Brushes.DarkRed

        NavigationService.Navigate(nextPg)
    End Sub
    ''' <summary>
    ''' Underlines a link while the pointer is over it; the Leave handler removes it.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)

        Dim linkTextBlock As TextBlock = e.Source
        linkTextBlock.TextDecorations = TextDecorations.Underline

    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)

        Dim linkTextBlock As TextBlock = e.Source
        linkTextBlock.TextDecorations = Nothing

    End Sub

    ''' <summary>
    ''' Opens the invoice identified by the grid's SelectedValue and recolours the link.
    ''' </summary>
    Private Sub Nav_InvoiceNo(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        Dim linkTextBlock As TextBlock = e.Source
        linkTextBlock.Foreground = Brushes.DarkRed
        loadInvoiceDetails(Convert.ToInt32(Me.dg1.SelectedValue), m_Ledger)

    End Sub

    ''' <summary>
    ''' Opens the invoice page with mode argument 0, keeping this page alive so the allocation
    ''' survives the return.
    ''' </summary>
    Private Sub loadInvoiceDetails(InvoiceID As Integer, Ledger As String)
        'opens the invoice page

        Dim pgInvoice = New InvoiceCopyPage(InvoiceID, Ledger, 0)
        Me.KeepAlive = True
        Dim nav As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        nav.Navigate(pgInvoice)

    End Sub
    ''' <summary>
    ''' Lets the user pick a return note or on-account balance to fund the allocation. On
    ''' confirmation the bank panel and payment entry are disabled, the type becomes XPay, the rate
    ''' becomes the note's rate and the payment is the note value in base currency, e.g. 150 at rate
    ''' 1.5 gives 100, which is then spread over the invoices.
    ''' </summary>
    Private Sub btnBalancePayment_Click(sender As Object, e As RoutedEventArgs)
        ' select return note       
        ' Open Select return  option

        Dim Dlg As New acc_inv_returnspayment_select_dlg(getSourceID(), m_AccountID, m_CurrencySymbol)
        Dlg.Top = (SystemParameters.PrimaryScreenHeight - Dlg.Height) / 2
        Dlg.Left = (SystemParameters.PrimaryScreenWidth - Dlg.Width) / 2
        Dlg.Title = txtBalancePaymentBtn.Text
        Dlg.ShowDialog()

        If Dlg.DialogResult = True Then

            m_UseBalance1 = True
            stackPanelBankAccount.Background = Brushes.LightGray
            lblEnterPayment.IsEnabled = False
            lblEnterPayment.Background = Brushes.LightGray
            stackPanelBankAccount.IsEnabled = False

            m_rtnPaymentID = Dlg.returnNoteID
            m_trnTypeID = DocumentEnums.glTrnTypes.XPay
            m_ConversionRate = Dlg.returnConversionRate
            txtPayReference1.Text = Dlg.returnNoteNo & " (" & Dlg.returnDate.ToShortDateString & ")"
            txtPayMethod.Text = FunctionsGL.TransactionCodeName(DocumentEnums.glTrnTypes.XPay)
            m_totalPayment = Dlg.returnValue / Dlg.returnConversionRate
            txtTotalPayment.Text = My.Settings.CurrencySymbol & m_totalPayment.ToString(strRoundDec)

            ApplyPayments(m_totalPayment)
            setAppliedTotal()
        End If
    End Sub

    ''' <summary>
    ''' Opens the payment method dialog seeded with the current payment or, if none, the outstanding
    ''' total from setAppliedTotal, plus the foreign total for foreign accounts. An active
    ''' on-account allocation is cleared first, so switching to a bank payment starts fresh. On
    ''' confirmation type, reference, method and amount are taken over and the amount is spread over
    ''' the invoices.
    ''' </summary>
    Private Sub runNavigatePaymentPageMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        'reinitiate payment type dlg
        If m_AccountID <= 0 Then
            Exit Sub
        End If

        If m_UseBalance1 Then
            clearPayments()
        End If
        Dim totalAmountToPay As Decimal
        If m_totalPayment > 0 Then
            totalAmountToPay = m_totalPayment
        Else
            totalAmountToPay = setAppliedTotal()
        End If
        Dim payDlg As New acc_bank_paymode_dlg(m_multiCurrency, m_CurrencySymbol, m_ConversionRate, m_Ledger, totalAmountToPay, getInitialForeignPayment(m_multiCurrency))
        payDlg.Top = (SystemParameters.PrimaryScreenHeight - payDlg.Height) / 2
        payDlg.Left = (SystemParameters.PrimaryScreenWidth - payDlg.Width) / 2
        payDlg.strRoundDec = strRoundDec
        ' The default reference names the invoice when exactly one is loaded and uses the plain
        ' label otherwise; an existing reference is offered for editing instead.
        If txtPayReference1.Text = "" Then
            If m_dtRecords.Rows.Count = 1 Then
                payDlg.txtPaymentReference.Text = CLabels.BankInvoicePayment & " " & m_dtRecords.Rows(0)("InvoiceNo").ToString
            Else
                payDlg.txtPaymentReference.Text = CLabels.BankInvoicePayment
            End If
        Else
            payDlg.txtPaymentReference.Text = txtPayReference1.Text
        End If
        payDlg.ShowDialog()

        If payDlg.DialogResult = True Then
            txtCaptionText.Text = Strings1.StatusPreview
            m_trnTypeID = payDlg.cmbPayType.SelectedValue
            txtPayReference1.Text = payDlg.txtPaymentReference.Text
            txtPayMethod.Text = payDlg.Code & "  " & payDlg.CodeName
            m_totalPayment = payDlg.m_receipt
            txtTotalPayment.Text = My.Settings.CurrencySymbol & m_totalPayment.ToString(strRoundDec)

            ApplyPayments(m_totalPayment)
            setAppliedTotal()
        End If


    End Sub

    ''' <summary>
    ''' Foreign value still due at each invoice's own rate: Remaining 100 with Discount 2 at rate
    ''' 1.2 adds 117.60. Returns 0 for base-currency accounts; the parameter shadows the field of
    ''' the same name.
    ''' </summary>
    Private Function getInitialForeignPayment(ByVal m_multiCurrency As Boolean) As Decimal
        If m_multiCurrency = False Then
            Return 0
        End If


        Dim i As Integer
        Dim dcFXPayment As Decimal
        For i = 0 To m_dtRecords.Rows.Count - 1
            dcFXPayment += (CType(m_dtRecords.Rows(i)("Remaining"), Decimal) * CType(m_dtRecords.Rows(i)("ConversionRate"), Decimal)) - (CType(m_dtRecords.Rows(i)("Discount"), Decimal) * CType(m_dtRecords.Rows(i)("ConversionRate"), Decimal))
        Next

        Return dcFXPayment

    End Function
    ''' <summary>
    ''' Spreads a base-currency payment over the invoices in table order after zeroing Applied. Each
    ''' invoice's due amount is moved from its own rate to the payment rate; an invoice is paid in
    ''' full while the payment covers it, the first one it cannot cover gets what is left, and later
    ''' rows stay at 0.
    ''' </summary>
    Private Sub ApplyPayments(payment As Decimal)
        'reset applied

        Dim i As Integer
        For i = 0 To m_dtRecords.Rows.Count - 1
            m_dtRecords.Rows(i)("Applied") = 0
        Next
        Dim invBal As Decimal
        For i = 0 To m_dtRecords.Rows.Count - 1
            ' Payment 150 over invoices due 100 and 80 at equal rates pays 100 and 50. Remaining
            ' 100 at invoice rate 1.2 and payment rate 1.5 is due 80 in base currency.
            invBal = ((CType(m_dtRecords.Rows(i)("Remaining"), Decimal) - CType(m_dtRecords.Rows(i)("Discount"), Decimal)) * CType(m_dtRecords.Rows(i)("ConversionRate"), Decimal)) / m_ConversionRate
            If invBal <= payment Then
                m_dtRecords.Rows(i)("Applied") = invBal
                payment = payment - invBal
            Else
                'readjust payment 
                m_dtRecords.Rows(i)("Applied") = payment
                Exit For

            End If
        Next

    End Sub
    ''' <summary>
    ''' Reapplies standard terms on demand with the current days and percentage.
    ''' </summary>
    Private Sub btnApplyStandardTerms_Click(sender As Object, e As RoutedEventArgs)

        applyStandardDiscount()

    End Sub
    ''' <summary>
    ''' Does nothing during loading or when the days or percentage box is invalid. Unchecked clears
    ''' every discount; checked gives each invoice whose Days is within the term a discount of
    ''' Remaining times the percentage, e.g. 2% of 500 at 25 days within 30 gives 10, while invoices
    ''' outside the term keep any discount they had. The caption shows the action the next click
    ''' takes.
    ''' </summary>
    Private Sub applyStandardDiscount()
        If lf = 0 Then
            Exit Sub
        End If

        If isWholeNumber.valid(txtDaysStandardTerms.Text) = False Then
            Exit Sub
        End If
        If verifyDecimalPercentage.valid(txtPercentageStandardTerms.Text) = False Then
            Exit Sub
        End If


        Dim days As Integer = Convert.ToInt32(txtDaysStandardTerms.Text)
        Dim percentage As Decimal = Convert.ToDecimal(txtPercentageStandardTerms.Text)
        Dim i As Integer
        Dim hasDiscount As Boolean
        For i = 0 To m_dtRecords.Rows.Count - 1
            hasDiscount = False
            If Me.chkApplyStandardTerms.IsChecked = hasDiscount Then
                m_dtRecords.Rows(i)("Discount") = 0
            Else
                If days >= CType(m_dtRecords.Rows(i)("Days"), Integer) Then
                    m_dtRecords.Rows(i)("Discount") = CType(m_dtRecords.Rows(i)("Remaining"), Decimal) * percentage / 100
                End If
            End If

        Next

        hasDiscount = False
        If Me.chkApplyStandardTerms.IsChecked = hasDiscount Then
            Me.chkApplyStandardTerms.Content = "Apply"
        Else
            Me.chkApplyStandardTerms.Content = "Remove"
        End If


        m_dtRecords.AcceptChanges()
        setAppliedTotal()
        setInvoicesBind()
    End Sub
    ''' <summary>
    ''' Marks a box that does not hold a whole number in yellow with a tooltip; entry is not
    ''' blocked.
    ''' </summary>
    Private Sub VerifyInteger_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim txt As TextBox = e.Source
        If isWholeNumber.valid(txt.Text) = False Then
            txt.ToolTip = "Entry must be a number"
            txt.Background = Brushes.Yellow
        Else
            txt.Background = Brushes.White
            txt.ToolTip = ""
        End If

    End Sub
    ''' <summary>
    ''' Same marking as VerifyInteger_TextChanged but judged by TryParsePlusZero.
    ''' </summary>
    Private Sub VerifyIntegerPlusZero_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim txt As TextBox = e.Source
        Dim val As String = txt.Text
        Dim intValue As Integer = 0
        If isWholeNumber.TryParsePlusZero(val, intValue) = False Then
            txt.ToolTip = "Entry must be a number"
            txt.Background = Brushes.Yellow
        Else
            txt.Background = Brushes.White
            txt.ToolTip = ""
        End If

    End Sub
    ''' <summary>
    ''' A valid percentage is reformatted to two places only once focus has left the box, so typing
    ''' is not disturbed; the reformat raises TextChanged again, which produces the same text and so
    ''' settles.
    ''' </summary>
    Private Sub VerifyPercentage_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim txt As TextBox = e.Source
        If verifyDecimalPercentage.valid(txt.Text) = False Then
            txt.ToolTip = "Entry must be betwwen 0 and 100"
            txt.Background = Brushes.Yellow
        Else
            txt.Background = Brushes.White
            txt.ToolTip = ""
            If Not txt.IsKeyboardFocusWithin Then
                txt.Text = Convert.ToDecimal(txt.Text).ToString("N2")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens the journal entry for the last posted transaction number, 0 before posting, keeping
    ''' this page alive.
    ''' </summary>
    Private Sub MouseUp_NavJournalNo(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Me.KeepAlive = True
        Dim linkTextBlock As TextBlock = e.Source
        Dim nextPg As New JournalEntryPage(m_TransactionNo)
        Me.KeepAlive = True
        Dim nav As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        nav.Navigate(nextPg)
        linkTextBlock.Foreground = Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' Checks in order the bank account, the account, a payment type and a non-zero payment, then
    ''' totals Applied and Discount. A discounted complex tax invoice in a batch, on-account mode
    ''' with nothing applied, or applied above payment plus discount blocks the post; no allocation
    ''' or applied below discount asks the user to confirm.
    ''' </summary>
    Private Function validateChecksOnPost() As Boolean
        If m_bankAccountID = 0 Then
            'error message
            MessageBox.Show("Bank account must be selected.", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        If m_AccountID <= 0 Then
            'error message
            MessageBox.Show(getEntityType() & " account must be selected.", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        'payment type 
        If m_trnTypeID <= 0 Then
            MessageBox.Show("Payment Type not selected", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If


        If m_totalPayment = 0 Then
            MessageBox.Show("Payment not entered", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        Dim totalPayment As String = m_totalPayment.ToString
        Dim i As Integer
        Dim totalDiscount As Decimal
        Dim totalApplied As Decimal
        Dim vMsgBoxResult As MessageBoxResult
        Dim dcPayment As Decimal

        If verifyDecimal.valid(totalPayment, dcPayment) = False Then
            MessageBox.Show("Payment must be a value.", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        'invoices totals
        For i = 0 To m_dtRecords.Rows.Count - 1
            totalApplied += CType(m_dtRecords.Rows(i)("Applied"), Decimal)
            totalDiscount += CType(m_dtRecords.Rows(i)("Discount"), Decimal)
        Next

        'test batch totals of multitaxes in the discount portion ( column 1 in tax journal) is invalid 
        'require this checking here as the no of invoices requiring tax reveral is unknown at the dg display as done before the process begins!
        If totalDiscount > 0 Then
            ' The check returns False, after its own warning, when a discounted MultiRate 4
            ' invoice is loaded with other rows.
            If hasMultipleTaxesInDiscountTaxPortionBatch() = False Then
                Return False
            End If
        End If

        If (m_UseBalance1 And totalApplied = 0) Then
            MessageBox.Show("Invoices must be selected when applying a balance payment", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        If totalApplied + totalDiscount = 0 Then
            vMsgBoxResult = MessageBox.Show("No invoices were selected", Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)

            If vMsgBoxResult = MessageBoxResult.Cancel Then
                Return False
            End If

        End If
        ' Compared at two places so sub-cent differences from converted amounts pass: applied
        ' 100.004 against payment 100 passes, 100.01 does not.
        If Math.Round(totalApplied, 2) > Math.Round(m_totalPayment + totalDiscount, 2) Then
            MessageBox.Show("Invoices paid greater the payment value.", Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
        If totalApplied < totalDiscount Then

            vMsgBoxResult = MessageBox.Show("Invoices paid less than discount.", Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)

            If vMsgBoxResult = MessageBoxResult.Cancel Then
                Return False
            End If

        End If

        ' Done last so every earlier check saw the unchanged payment.
        If m_UseBalance1 Then
            m_totalPayment = totalApplied
            txtTotalPayment.Text = My.Settings.CurrencySymbol & m_totalPayment.ToString(strRoundDec)


        End If

        Return True
    End Function
    ''' <summary>
    ''' Posting order: permission, a valid currency, both addresses, validateChecksOnPost, the
    ''' ledger's default control, discount and exchange accounts, then payInvoicesDB. A missing
    ''' default account stops here before payInvoicesDB is called. After success, posting and
    ''' payment entry stay disabled and the printout follows when requested.
    ''' </summary>
    Private Sub btnPost_Click(sender As Object, e As RoutedEventArgs)
        If UserPermissions.BankAndGLUpdates() = False Then
            Exit Sub
        End If
        If m_CurrencyID <= 0 Then
            MessageBox.Show("Account currency invalid", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If


        If validateAddresses() = False Then
            Exit Sub
        End If

        If validateChecksOnPost() = False Then
            Exit Sub
        End If
        'batch validation checks

        'totals
        Dim totalDiscount, totalApplied As Decimal
        Dim i As Integer

        For i = 0 To m_dtRecords.Rows.Count - 1
            totalApplied += CType(m_dtRecords.Rows(i)("Applied"), Decimal)
            totalDiscount += CType(m_dtRecords.Rows(i)("Discount"), Decimal)
        Next

        '***********************
        'batch addition
        '
        Dim BankAccountID As Integer = m_bankAccountID
        Dim PayAmount As Decimal = m_totalPayment
        ' Unapplied part of a bank payment, e.g. payment 500 with 420 applied leaves 80; a
        ' positive exchange gain is taken off first and the result is floored at 0.
        Dim UnappliedPayment As Decimal = m_totalPayment - totalApplied
        'not reduce unapplied amount if foreign gain on unapplied payment 

        If m_ForeignGainLoss > 0 Then
            UnappliedPayment = UnappliedPayment - m_ForeignGainLoss
        End If

        'limit unapplied to zero
        If UnappliedPayment < 0 Then
            UnappliedPayment = 0
        End If

        ' On-account mode posts no bank amount: the bank account is 0, the amount is what was
        ' applied and nothing is unapplied.
        If m_UseBalance1 Then
            BankAccountID = 0
            PayAmount = totalApplied
            UnappliedPayment = 0
        End If

        '********************************************
        'set up default credit/debit accounts
        'debit account in sales case, in purchase case is take from credit control debit account 
        Dim CrDrAcctID, DiscountAccountID, FXAccountID As Integer

        ' The same glDef serves every lookup and its AccountID is read straight after each verify
        ' call, so each read must stay next to its own verify call.
        Dim glDef As New glDefault
        If m_Ledger = "PL" Then

            If glDef.verifyCreditors() = False Then
                'no credit control account default - exit
                Exit Sub
            End If
            CrDrAcctID = glDef.AccountID

            'by default post discount control account here for all entities to both ledgers for the creditors account
            If totalDiscount > 0 Then
                If glDef.verifyDiscountReceived = False Then
                    'no discount received account default - exit
                    Exit Sub
                End If
                DiscountAccountID = glDef.AccountID

            End If
            If m_multiCurrency Then
                If m_ForeignGainLoss <> 0 Then
                    If m_ForeignGainLoss > 0 Then
                        If glDef.verifyForeignExchangeGain() = False Then
                            'no Foreign exchange Gain  account default - exit
                            Exit Sub
                        End If

                    Else
                        If glDef.verifyForeignExchangeLoss() = False Then
                            'no Foreign exchange Loss  account default - exit
                            Exit Sub
                        End If
                    End If
                    FXAccountID = glDef.AccountID
                End If

            End If

            ' PL posts the bank side as Credit and the supplier side as Debit.
            If payInvoicesDB("pj", BankAccountID, PayAmount, totalDiscount, "Credit", txtPayReference1.Text, "Debit", DiscountAccountID, CrDrAcctID, UnappliedPayment, FXAccountID) = False Then
                'db error - exit

                Exit Sub
            End If


        ElseIf m_Ledger = "SL" Then

            If glDef.verifyDebtors() = False Then
                'no debtors control account default - exit
                Exit Sub
            End If
            CrDrAcctID = glDef.AccountID


            If totalDiscount > 0 Then
                If glDef.verifyDiscountAllowed = False Then
                    'no discount allowed account default - exit
                    Exit Sub
                End If
                DiscountAccountID = glDef.AccountID
            End If
            If m_multiCurrency Then
                If m_ForeignGainLoss <> 0 Then
                    If m_ForeignGainLoss > 0 Then
                        If glDef.verifyForeignExchangeGain() = False Then
                            'no Foreign exchange Gain  account default - exit
                            Exit Sub
                        End If

                    Else
                        If glDef.verifyForeignExchangeLoss() = False Then
                            'no Foreign exchange Loss  account default - exit
                            Exit Sub
                        End If
                    End If
                    FXAccountID = glDef.AccountID
                End If

            End If

            ' SL reverses the PL sides: Debit to the bank and Credit on the customer side.
            If payInvoicesDB("sj", BankAccountID, PayAmount, totalDiscount, "Debit", txtPayReference1.Text, "Credit", DiscountAccountID, CrDrAcctID, UnappliedPayment, FXAccountID) = False Then
                'db error - exit

                Exit Sub
            End If


        End If

        ' These stay disabled after success until clearPayments runs through a refresh, an account
        ' change or a row removal.
        btnPost.IsEnabled = False
        lblEnterPayment.IsEnabled = False
        enableReturnsButton(False)
        'if chk print then print
        If chkPrint.IsChecked Then
            stdprint()
        End If
    End Sub
    ''' <summary>
    ''' Returns False after a warning when a discounted MultiRate 4 invoice is loaded with other
    ''' rows, and True otherwise, including when such an invoice is the only row.
    ''' </summary>
    Private Function hasMultipleTaxesInDiscountTaxPortionBatch() As Boolean
        'used during batch process rather than invoice by invoice
        Dim i As Integer
        For i = 0 To m_dtRecords.Rows.Count - 1
            'test invoice has a discount
            If CType(m_dtRecords.Rows(i)("Discount"), Decimal) > 0 Then
                'multirate = 4 complex multiple tax invoice - cannot be paid as a batch 
                'invoice must at minimum be processed alone
                If CType(m_dtRecords.Rows(i)("MultiRate"), Integer) = 4 And m_dtRecords.Rows.Count > 1 Then
                    MessageBox.Show("Unable to determine tax discount reversed for Invoice: " & m_dtRecords.Rows(i)("InvoiceNo").ToString & " during a batch process. Select Invoice only", Me.Title, MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return False
                End If
            End If
        Next
        Return True

    End Function
    ''' <summary>
    ''' True when any discounted row has MultiRate 4, which sends payInvoicesDB down the per-line
    ''' reversal path.
    ''' </summary>
    Private Function hasMultipleTaxesInDiscountTaxPortion() As Boolean
        Dim i As Integer
        For i = 0 To m_dtRecords.Rows.Count - 1
            'test invoice has a discount
            If CType(m_dtRecords.Rows(i)("Discount"), Decimal) > 0 Then
                'multirate = 4 complex multiple tax invoice
                If CType(m_dtRecords.Rows(i)("MultiRate"), Integer) = 4 Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Tax share of each discount for MultiRate 1 to 3 rows, in proportion to the invoice's tax
    ''' over its original amount: Tax 20 on OriginalAmount 120 with Discount 6 gives 1. Other
    ''' MultiRate values add nothing.
    ''' </summary>
    Private Function getDiscountTaxPortion() As Decimal
        Dim i As Integer
        Dim totDiscountTaxPortion As Decimal

        'use only single tax rates, complex taxes are not supported
        'retains the same invoice tax rates for each discount - prevents loss of decimals 
        For i = 0 To m_dtRecords.Rows.Count - 1
            If CType(m_dtRecords.Rows(i)("Discount"), Decimal) > 0 Then

                If CType(m_dtRecords.Rows(i)("MultiRate"), Integer) >= 1 And CType(m_dtRecords.Rows(i)("MultiRate"), Integer) <= 3 Then
                    totDiscountTaxPortion += ((CType(m_dtRecords.Rows(i)("Tax"), Decimal) * CType(m_dtRecords.Rows(i)("Discount"), Decimal)) / CType(m_dtRecords.Rows(i)("OriginalAmount"), Decimal))
                End If
            End If
        Next
        Return totDiscountTaxPortion

    End Function
    ''' <summary>
    ''' Adds ledger entries to glTransactions in sequence and then sends them with the payment table
    ''' and tax journal in one PostInvoiceBankPayment call; a False from any add returns at once. A
    ''' bank payment adds the bank, account and control entries first; discount, exchange and tax
    ''' entries follow, and the server result sets the caption and transaction number.
    ''' </summary>
    Private Function payInvoicesDB(ByVal JournalSelect As String, ByVal PaymentAccountID As Integer, ByVal payment As Decimal, ByVal discount As Decimal, ByVal debitcredit As String, ByVal payRef As String,
                              ByVal debitcredit2 As String, ByVal DiscountAccountID As Integer, ByVal SummaryAccountID As Integer, ByVal rtnValue As Decimal, ByVal ForeignLossGainAccountID As Integer) As Boolean

        'JournalSelect determines post to Credit Control - either SL or PL
        Dim GL As glTransactions = New glTransactions
        Dim payRefBulked As String = payRef

        ' The bank entry and bank payment rows use this extended reference with symbol and rate;
        ' account, control and discount entries keep the plain reference.
        If m_CurrencyID <> My.Settings.CurrencyID Then

            payRefBulked += " " & m_CurrencySymbol & "@" & m_ConversionRate.ToString(Strings2.ConversionDisplayDecimals(m_ConversionRate))

        End If

        Dim i As Integer
        Dim glDef As glDefault
        'post conversion and payment in foreign
        If m_UseBalance1 = False Then
            'payment 
            If GL.addLedgerPostGL(PaymentAccountID, payment, debitcredit, payRefBulked, getSourceID(), m_AccountID, True, m_trnTypeID) = False Then
                Return False

            End If

            ' The account entry carries the payment in account currency (payment times rate) and
            ' in base currency adjusted by FXLossGain1, with the unapplied part converted at the
            ' same rate.
            If GL.addLedgerPostExt(m_AccountID, payment * m_ConversionRate, payment + FXLossGain1(), payRef, debitcredit2, m_trnTypeID, getSourceID(), rtnValue * m_ConversionRate, m_ConversionRate) = False Then
                Return False

            End If

            ' The control account takes payment plus the signed exchange adjustment plus discount:
            ' SL payment 100, gain 5 and discount 2 give 100 - 5 + 2 = 97.
            If GL.addLedgerPostGL(SummaryAccountID, payment + FXLossGain1() + discount, debitcredit2, payRef, getSourceID(), m_AccountID, True, DocumentEnums.glTrnTypes.Journal) = False Then
                Return False

            End If

        End If

        If discount > 0 Then
            ' The discount is recorded on the account in both currencies; in on-account mode the
            ' control side of the discount is posted just after, since the block above was
            ' skipped.
            If GL.addLedgerPostExt(m_AccountID, discount * m_ConversionRate, discount, payRef, debitcredit2, DocumentEnums.glTrnTypes.DiscountEarlyPayment, getSourceID(), 0, m_ConversionRate) = False Then
                Return False

            End If
        End If
        If m_UseBalance1 And discount > 0 Then
            If GL.addLedgerPostGL(SummaryAccountID, discount, debitcredit2, payRef, getSourceID(), m_AccountID, True, DocumentEnums.glTrnTypes.Journal) = False Then
                Return False

            End If
        End If
        'post FX Gain exchange if FXGain or loss present
        If m_ForeignGainLoss <> 0 Then
            'Gain Dr for PL,SL ,Loss Cr for PL, SL
            Dim gainLossDebitCredit As String = ""
            Dim receiptIncomeDebitCredit As String = ""
            ' Both ledgers map the sign the same way: a gain credits the exchange account and a
            ' loss debits it, and the opposite side is used for the on-account adjustments.
            If m_Ledger = "SL" Then
                If m_ForeignGainLoss > 0 Then
                    gainLossDebitCredit = "Credit"
                    receiptIncomeDebitCredit = "Debit"
                Else
                    gainLossDebitCredit = "Debit"
                    receiptIncomeDebitCredit = "Credit"
                End If
            ElseIf m_Ledger = "PL" Then
                If m_ForeignGainLoss > 0 Then
                    gainLossDebitCredit = "Credit"
                    receiptIncomeDebitCredit = "Debit"
                Else
                    gainLossDebitCredit = "Debit"
                    receiptIncomeDebitCredit = "Credit"
                End If
            End If
            'post to gl summary account and customer control
            If GL.addLedgerPostGL(ForeignLossGainAccountID, Math.Abs(m_ForeignGainLoss), gainLossDebitCredit, payRef, getSourceID(), m_AccountID, True, DocumentEnums.glTrnTypes.Journal) = False Then
                Return False

            End If

            ' Only in on-account mode is the exchange result also posted to the control account
            ' and added to the account in base currency at rate 1, under the exchange adjustment
            ' label.
            If m_UseBalance1 Then
                If GL.addLedgerPostGL(SummaryAccountID, Math.Abs(m_ForeignGainLoss), receiptIncomeDebitCredit, StringsA.JRNForExchangeAdjustment, getSourceID(), m_AccountID, True, DocumentEnums.glTrnTypes.XPay) = False Then
                    Return False

                End If

                'add the FX payment the customer account in foreign
                If GL.addLedgerPostExt(m_AccountID, 0, Math.Abs(m_ForeignGainLoss), StringsA.JRNForExchangeAdjustment, receiptIncomeDebitCredit, DocumentEnums.glTrnTypes.XPay, getSourceID(), 0, 1) = False Then
                    Return False

                End If

            End If

        End If
        Dim dtTaxJournal As New DataTable("tax")
        dtTaxJournal.MinimumCapacity = 1
        If discount > 0 Then

            ' Simple tax path: the discount account gets the discount net of its tax share, and
            ' the share goes to the output (SL) or input (PL) tax account with one tax journal row
            ' per taxable invoice.
            If hasMultipleTaxesInDiscountTaxPortion() = False Then
                Dim discountTaxPortion As Decimal = getDiscountTaxPortion()
                ' Only the local copy changes, so the caller's discount is unaffected.
                discount = discount - discountTaxPortion

                If GL.addLedgerPostGL(DiscountAccountID, discount, debitcredit, payRef, getSourceID(), m_AccountID, True, DocumentEnums.glTrnTypes.DiscountEarlyPayment) = False Then
                    Return False

                End If

                If discountTaxPortion > 0 Then
                    glDef = New glDefault
                    If m_Ledger = "SL" Then

                        If glDef.verifyOutputTax = False Then
                            'no OutputTax account default - exit
                            Return False

                        End If

                    ElseIf m_Ledger = "PL" Then
                        'input tax control account
                        If glDef.verifyInputTax = False Then
                            'no InputTax account default - exit
                            Return False

                        End If

                    End If

                    'complex taxes not supported
                    Dim TaxFT As New taxForInvoices
                    dtTaxJournal = TaxFT.getTaxJrnTableSchema.Clone

                    Dim nr As DataRow

                    Dim runningTotalTax As Decimal
                    For i = 0 To m_dtRecords.Rows.Count - 1
                        If CType(m_dtRecords.Rows(i)("CodeID"), Integer) > 0 And CType(m_dtRecords.Rows(i)("Discount"), Decimal) > 0 Then
                            If FunctionsGL.recordTaxable(m_dtRecords.Rows(i)("TaxRate")) Then
                                nr = dtTaxJournal.NewRow

                                ' The taxable part of the discount is the invoice's net amount
                                ' scaled by discount over original: OriginalAmount 120, Tax 20 and
                                ' Discount 6 give 100 times 0.05 = 5, and with TaxRate 0.2 the tax
                                ' is 1.
                                nr("Taxable") = (CType(m_dtRecords.Rows(i)("OriginalAmount"), Decimal) - CType(m_dtRecords.Rows(i)("Tax"), Decimal)) * (CType(m_dtRecords.Rows(i)("Discount"), Decimal) / CType(m_dtRecords.Rows(i)("OriginalAmount"), Decimal))
                                nr("Tax") = CType(nr("Taxable"), Decimal) * CType(m_dtRecords.Rows(i)("TaxRate"), Decimal)
                                runningTotalTax += CType(nr("Tax"), Decimal)
                                nr("TaxCodeID") = m_dtRecords.Rows(i)("CodeID")
                                nr("LocationCodeID") = m_dtRecords.Rows(i)("LCodeID")
                                nr("SourceID") = getTaxSourceSourceID()
                                nr("TaxRate") = m_dtRecords.Rows(i)("TaxRate")
                                ' Each journal row links to its invoice by TransactionID and keeps
                                ' the invoice's own rate, with isBase set.
                                nr("InvoiceID") = m_dtRecords.Rows(i)("TransactionID")
                                nr("ConversionRate") = m_dtRecords.Rows(i)("ConversionRate")
                                nr("CurrencyID") = m_CurrencyID

                                'set tax as base and update conversion rates in posting 
                                nr("isBase") = True
                                dtTaxJournal.Rows.Add(nr)

                                'store output tax in a datatable
                                dtTaxJournal.AcceptChanges()

                            End If

                        End If

                    Next

                    'post tax populated here rather than in glTransaction post tax method as entry of discount in gl 
                    'and its corresponding tax reversal is limited to tax on single invoice only
                    If GL.addLedgerPostGL(glDef.AccountID, discountTaxPortion, debitcredit, payRef, getSourceID(), m_AccountID, True, DocumentEnums.glTrnTypes.DiscountEarlyPayment) = False Then
                        Return False

                    End If


                End If
            Else
                'multiple taxes in discount require a precise tax amount per tax rate code,
                'so invoices with multiple tax rates are processed individually

                'reverse complex input taxes for single invoice processing
                If setComplexDiscountTaxReversal(Convert.ToInt32(m_dtRecords.Rows(0)("TransactionID")), Convert.ToDecimal(m_dtRecords.Rows(0)("Discount")), GL, payRef, debitcredit, debitcredit2, DiscountAccountID, dtTaxJournal, Convert.ToDecimal(m_dtRecords.Rows(0)("ConversionRate")), Convert.ToDecimal(m_dtRecords.Rows(0)("OriginalAmount"))) = False Then
                    Return False
                End If


            End If

        End If
        ' Rows are committed before the payment table is built from them.
        m_dtRecords.AcceptChanges()

        'post tax functionality depends on m_dtRecords so keep after this line 

        Dim res As Integer = GL.PostInvoiceBankPayment(getInvoicePaymentTable(payRef, payRefBulked, DiscountAccountID, ForeignLossGainAccountID), dtTaxJournal, JournalSelect, Me.DatePickerTransaction.SelectedDate.Value, PaymentAccountID, m_AccountID)
        ' Server result: 1 and 11 are reported failures, 98 is a save without a transaction
        ' number, any other value from 0 to 98 is a failure, a negative value is the transaction
        ' number negated, and 99 or more counts as saved without a new number; e.g. -1532 shows
        ' transaction 1532.
        If res = 1 Then

            Me.txtCaptionText.Text = Strings1.UserValidateFailed
            Return False

        ElseIf res = 11 Then
            'credit invreturn failed
            txtCaptionText.Text = StringsE.TrnFailedAtServer() & " - unable to validate returns payment "

            Return False


        ElseIf res = 98 Then
            m_TransactionNo = 0
            Me.txtJournalNo.Text = Me.txtPayMethod.Text
            Me.txtCaptionText.Text = Strings1.TransactionSaved
            Return True
        ElseIf res >= 0 And res < 99 Then
            Me.txtCaptionText.Text = StringsE.TrnFailedAtServer()

            Return False

        End If

        If res < 0 Then
            m_TransactionNo = Math.Abs(res)
            Me.txtJournalNo.Text = m_TransactionNo.ToString
        End If

        Me.txtCaptionText.Text = Strings1.TransactionSaved
        Return True


    End Function
    ''' <summary>
    ''' Base-currency adjustment added to the payment on the account and control entries: SL
    ''' subtracts a gain, PL adds it, and other ledgers get 0.
    ''' </summary>
    Private Function FXLossGain1() As Decimal
        If m_Ledger = "SL" Then
            Return -m_ForeignGainLoss
        ElseIf m_Ledger = "PL" Then
            Return m_ForeignGainLoss
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Tax source marking the reversal as a sales or purchase discount; 0 for any other ledger.
    ''' </summary>
    Private Function getTaxSourceSourceID() As Integer
        If m_Ledger = "SL" Then
            Return DocumentEnums.TaxSource.SalesDiscount()
        ElseIf m_Ledger = "PL" Then
            Return DocumentEnums.TaxSource.PurchaseDiscount()
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Builds up to three rows per invoice: the applied amount (bank payment with the extended
    ''' reference, or XPay with the return note), the discount in base currency at rate 1 against
    ''' the discount account, and for foreign accounts an exchange row for a PL gain or an SL loss,
    ''' as a positive amount against the exchange account. Zero amounts add no row.
    ''' </summary>
    Private Function getInvoicePaymentTable(PayRef As String, BankPayRef As String, DiscountID As Integer, ForeignLossAccountID As Integer) As DataTable
        Dim dt As DataTable = glTransactions.getReturnInvoicePayTableSchema
        dt.MinimumCapacity = m_dtRecords.Rows.Count
        Dim i As Integer
        For i = 0 To m_dtRecords.Rows.Count - 1
            If m_UseBalance1 = False Then
                If CType(m_dtRecords.Rows(i)("Applied"), Decimal) > 0 Then
                    dt = glTransactions.InvoicePaymentsAddRow(dt, Convert.ToInt32(m_dtRecords.Rows(i)("TransactionID")), CType(m_dtRecords.Rows(i)("Applied"), Decimal), BankPayRef, m_trnTypeID, m_bankAccountID, m_CurrencyID, m_ConversionRate, 0, True)

                End If
            Else

                If CType(m_dtRecords.Rows(i)("Applied"), Decimal) > 0 Then
                    dt = glTransactions.InvoicePaymentsAddRow(dt, Convert.ToInt32(m_dtRecords.Rows(i)("TransactionID")), CType(m_dtRecords.Rows(i)("Applied"), Decimal), PayRef, DocumentEnums.glTrnTypes.XPay, 0, m_CurrencyID, m_ConversionRate, m_rtnPaymentID, True)

                End If
            End If


            'add discount

            If CType(m_dtRecords.Rows(i)("Discount"), Decimal) > 0 Then
                dt = glTransactions.InvoicePaymentsAddRow(dt, Convert.ToInt32(m_dtRecords.Rows(i)("TransactionID")), CType(m_dtRecords.Rows(i)("Discount"), Decimal), PayRef, DocumentEnums.glTrnTypes.DiscountEarlyPayment, DiscountID, My.Settings.CurrencyID, 1, 0, True)

            End If
            ' Each paid invoice's result is recomputed with the rule used for the on-screen total.
            If m_multiCurrency AndAlso CType(m_dtRecords.Rows(i)("Applied"), Decimal) > 0 Then
                'add row and post conversion gain or loss
                Dim invoiceFXGainLoss As Decimal = getInvoiceGainLoss(i, False)
                If m_Ledger = "PL" Then
                    If invoiceFXGainLoss > 0 Then
                        dt = glTransactions.InvoicePaymentsAddRow(dt, Convert.ToInt32(m_dtRecords.Rows(i)("TransactionID")), Math.Abs(invoiceFXGainLoss), PayRef, DocumentEnums.glTrnTypes.Journal, ForeignLossAccountID, m_CurrencyID, m_ConversionRate, 0, True)
                    End If
                ElseIf m_Ledger = "SL" Then
                    If invoiceFXGainLoss < 0 Then

                        dt = glTransactions.InvoicePaymentsAddRow(dt, Convert.ToInt32(m_dtRecords.Rows(i)("TransactionID")), Math.Abs(invoiceFXGainLoss), PayRef, DocumentEnums.glTrnTypes.Journal, ForeignLossAccountID, m_CurrencyID, m_ConversionRate, 0, True)
                    End If
                End If
            End If
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Reverses tax on a multi-rate invoice line by line: it loads the invoice's lines, scales the
    ''' tax in the third returned table by discount over original amount, posts the net discount,
    ''' adds a tax journal row per taxable line with that line's code and rate, then posts the total
    ''' tax. Refuses when more than one invoice is loaded.
    ''' </summary>
    Private Function setComplexDiscountTaxReversal(InvoiceID As Integer, Discount As Decimal, ByRef gl As glTransactions, PayRef As String, DebitCredit As String, DebitCredit2 As String, DiscountAccountID As Integer,
                                                ByRef dtTax As DataTable, ConversionRate As Decimal, OriginalAmount As Decimal) As Boolean
        'multirate 4 complex tax rate is processed for a single invoice only
        If m_dtRecords.Rows.Count > 1 Then
            MessageBox.Show("Invoices with multiple tax rates must be processesed indivdually", Me.Title, MessageBoxButton.OK)
            Return False
        End If


        'discount paid in full

        Dim ds As New DataSet
        Dim TotalTax, datio As Decimal


        Dim ac As IAccountsJ = globals5.ChannelFactoryAJ.CreateChannel
        ds = ac.sjloadInvoiceLines(InvoiceID, m_Ledger, My.Settings.UserID, globals1.m_UserS)
        DirectCast(ac, ICommunicationObject).Close()

        ' Discount 12 on OriginalAmount 600 gives a ratio of 0.02; line tax totalling 100 reverses
        ' 2, and 10 goes to the discount account.
        datio = Discount / OriginalAmount

        TotalTax = getTaxFromTaxJrnl(ds) * datio

        Discount = Discount - TotalTax

        If gl.addLedgerPostGL(DiscountAccountID, Discount, DebitCredit, PayRef, getSourceID(), m_AccountID, True, DocumentEnums.glTrnTypes.DiscountEarlyPayment) = False Then
            Return False

        End If

        Dim i As Integer
        If TotalTax > 0 Then
            Dim glDef As glDefault = New glDefault
            If m_Ledger = "SL" Then
                If glDef.verifyOutputTax = False Then
                    'no OutputTax account default - exit
                    Return False
                End If
            ElseIf m_Ledger = "PL" Then
                'input tax control account
                If glDef.verifyInputTax = False Then
                    'no InputTax account default - exit
                    Return False
                End If
            End If
            Dim TaxFT As New taxForInvoices
            ' Replaces the caller's tax table through ByRef, so the rows built here reach
            ' PostInvoiceBankPayment.
            dtTax = TaxFT.getTaxJrnTableSchema.Clone
            Dim nr As DataRow
            Dim runningTotalTax As Decimal
            For i = 0 To ds.Tables(2).Rows.Count - 1
                If FunctionsGL.recordTaxable(ds.Tables(2).Rows(i)("TaxRate")) Then
                    nr = dtTax.NewRow
                    nr("Taxable") = ds.Tables(2).Rows(i)("Taxable") * datio
                    nr("Tax") = CType(nr("Taxable"), Decimal) * CType(ds.Tables(2).Rows(i)("TaxRate"), Decimal)
                    runningTotalTax += CType(nr("Tax"), Decimal)

                    nr("TaxCodeID") = ds.Tables(2).Rows(i)("TaxCodeID")
                    nr("LocationCodeID") = ds.Tables(2).Rows(i)("LocationCodeID")
                    nr("SourceID") = getTaxSourceSourceID()
                    nr("TaxRate") = ds.Tables(2).Rows(i)("TaxRate")
                    nr("InvoiceID") = InvoiceID
                    nr("ConversionRate") = ConversionRate
                    nr("CurrencyID") = m_CurrencyID

                    'set tax as base and update conversion rates in posting 
                    nr("isBase") = True

                    dtTax.Rows.Add(nr)
                    'store output tax in a datatable
                    dtTax.AcceptChanges()
                End If
            Next
            If gl.addLedgerPostGL(glDef.AccountID, TotalTax, DebitCredit, PayRef, getSourceID(), m_AccountID, True, DocumentEnums.glTrnTypes.DiscountEarlyPayment) = False Then
                Return False

            End If


        End If

        Return True


    End Function
    ''' <summary>
    ''' Sums the Tax column of the dataset's third table.
    ''' </summary>
    Private Function getTaxFromTaxJrnl(ByRef ds As DataSet) As Decimal
        Dim i As Integer
        Dim vtax As Decimal
        For i = 0 To ds.Tables(2).Rows.Count - 1
            vtax += CType(ds.Tables(2).Rows(i)("Tax"), Decimal)
        Next
        Return vtax
    End Function
    ''' <summary>
    ''' Runs whenever the page unloads, including when it navigates away with KeepAlive set.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        'This interacts with Log registry
        saveData()
        saveKeys()


    End Sub
    ''' <summary>
    ''' Writes the page options and selected account as strings to the same key Page_Loaded reads,
    ''' creating it under Software in the current user hive when missing; -1 records no selection.
    ''' Any registry error is swallowed so leaving the page never fails on it.
    ''' </summary>
    Private Sub saveKeys()

        Try
            Dim accID As Integer = -1
            If cmbAccountIDs.SelectedIndex >= 0 Then
                accID = Convert.ToInt32(cmbAccountIDs.SelectedValue)
            End If
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_Ledger, True)
            If Not regKey Is Nothing Then
                regKey.SetValue("print", chkPrint.IsChecked.ToString)
                regKey.SetValue("decimals", chkDecimals.IsChecked.ToString)
                regKey.SetValue("standardpercentage", txtPercentageStandardTerms.Text)
                regKey.SetValue("standardterms", txtDaysStandardTerms.Text)
                regKey.SetValue("applystandardterms", chkApplyStandardTerms.IsChecked.ToString)
                regKey.SetValue("accountindex", accID.ToString)
                regKey.SetValue("showaccountname", chkDisplayAccountNameOnPrint.IsChecked.ToString)
                regKey.Close()

            Else
                Dim regKey1 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                Dim regKey2 As Microsoft.Win32.RegistryKey = regKey1.CreateSubKey("Beltevex")
                regKey = regKey2.CreateSubKey(Me.Name & m_Ledger)
                regKey2.Close()
                regKey1.Close()
                regKey.SetValue("print", chkPrint.IsChecked.ToString)
                regKey.SetValue("decimals", chkDecimals.IsChecked.ToString)
                regKey.SetValue("standardpercentage", txtPercentageStandardTerms.Text)
                regKey.SetValue("standardterms", txtDaysStandardTerms.Text)
                regKey.SetValue("applystandardterms", chkApplyStandardTerms.IsChecked.ToString)
                regKey.SetValue("accountindex", accID.ToString)
                regKey.SetValue("showaccountname", chkDisplayAccountNameOnPrint.IsChecked.ToString)
                regKey.Close()

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Called on unload before saveKeys; its body is empty.
    ''' </summary>
    Private Sub saveData()

    End Sub


End Class
