' Previews and posts a summary transfer of unposted journal totals to the general ledger, with the
' journal chosen by the constructor. Page_Loaded runs the steps in a fixed order: in the stripped
' version it loads dtTransactions from a service, then sums that table into m_Net, m_Tax and
' m_Shipping, builds the dtAccount schema, and adds the debit and credit preview lines for the
' journal. Clicking the posting button sends dtAccount's positive lines and dtTransactions to the
' matching posting routine. Every posting routine reads its result code the same way: 1 means user
' validation failed, any other non-negative value is a failure, and a negative value is success
' whose absolute value is the journal number. Option Compare Text makes the string tests here
' case-insensitive, so "debit" matches "Debit".
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.ServiceModel
Imports pelrirex
Imports gartara.serviceDataContracts
Partial Public Class acc_ledger_trs_dlg
    Inherits Window


    ''' <summary>
    ''' Running totals that the getTotalsNotPosted routines fill from dtTransactions. The
    ''' verifyAccountDefaults routines then use them as line amounts.
    ''' </summary>
    Private m_Net As Decimal
    Private m_Tax As Decimal
    Private m_Shipping As Decimal
    Private m_TotalPayments As Decimal
    Private m_TotalPaymentsReturns As Decimal
    Private m_TotalDeposits As Decimal
    Private m_TotalDepositsReturns As Decimal


    ''' <summary>
    ''' Bank account that ledgerBal debits and postPOSPaymentsSummary sends to the service.
    ''' ledgerBal sets it to 0 when the lookup fails.
    ''' </summary>
    Public BankAccountID As Integer
    ''' <summary>
    ''' Amount that ledgerBal puts on both the debtors credit and the bank debit for prepayments.
    ''' </summary>
    Public decCashtoBankAccount As Decimal
    Public LogBankDetail As Boolean
    Public TrnTypeID As Integer
    ''' <summary>
    ''' Source rows for the posting. Only the stripped version loads them here; otherwise the public
    ''' table is used as it stands. The posting calls pass the whole table along.
    ''' </summary>
    Public dtTransactions As New DataTable
    ''' <summary>
    ''' Preview lines shown in lv1. The posting routines read them back, and the clipboard button
    ''' copies them.
    ''' </summary>
    Dim dtAccount As New DataTable
    ''' <summary>
    ''' Set when the dialog closes without saving or a post fails. btnOK_Click sets DialogResult to
    ''' True even when nothing was posted, so this flag is what marks that case.
    ''' </summary>
    Public cancel As Boolean = False

    ''' <summary>
    ''' Display format for the Dr and Cr text. With "N4", 1234.5 shows as 1,234.5000 in a culture
    ''' that uses commas for grouping.
    ''' </summary>
    Public strRoundDec As String = "N4"
    ''' <summary>
    ''' Journal number taken from a successful post: a service result of -57 stores 57.
    ''' </summary>
    Private m_JournalNo As Integer

    Public ReadOnly Property JournalNo() As Integer
        Get
            Return m_JournalNo
        End Get
    End Property

    Private m_strippedVersion As Boolean = False
    Private m_jr As gartara.ReportEnums.journalName

    ''' <summary>
    ''' The flag decides whether Page_Loaded loads the transactions itself. The journal type chooses
    ''' the loader, the totals, the account lines and the posting routine.
    ''' </summary>
    Sub New(ByVal StrippedVersion As Boolean, jr As gartara.ReportEnums.journalName)
        InitializeComponent()

        m_jr = jr
        m_strippedVersion = StrippedVersion

    End Sub

    ''' <summary>
    ''' The order matters: the totals must exist before enableForm builds lines from them, and
    ''' tableSchema must add the columns before addNewRow writes to them by name.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)


        lblCaptionText.Text = Strings1.StatusPreview()

        ' Journals not matched below, such as PrePayments, go through getPostingData_DB, which
        ' loads nothing for them, so dtTransactions keeps its current contents.
        If m_strippedVersion Then
            If m_jr = gartara.ReportEnums.journalName.SalesVouchers Then
                getPostingDataSVCR_DB()
            ElseIf m_jr = gartara.ReportEnums.journalName.SalesDiscounts Then
                getPostingDataSDisc_DB()
            Else
                getPostingData_DB()
            End If
        End If


        ' When there is nothing to post, the method stops here: lv1 is never bound, dtAccount has
        ' no columns, and the posting button is already disabled.
        If getTotalsNotPosted1() = False Then Exit Sub

         
        tableSchema()

        If Not enableForm() Then Exit Sub

    End Sub


    ''' <summary>
    ''' Display name stored in each preview line's Post column as the reference. Journals not listed
    ''' get an empty string.
    ''' </summary>
    Private Function getjournalName() As String
        Select Case m_jr
            Case gartara.ReportEnums.journalName.Sales : Return StringsA.JRNNameSales()
            Case gartara.ReportEnums.journalName.Purchasing : Return StringsA.JRNNamePurchasing()
            Case gartara.ReportEnums.journalName.CreditNotes : Return StringsA.JRNNameCreditNotes()
            Case gartara.ReportEnums.journalName.DebitNotes : Return StringsA.JRNNameDebitNotes()
            Case gartara.ReportEnums.journalName.PrePayments : Return StringsA.JRNNamePrePayments()
            Case gartara.ReportEnums.journalName.SalesVouchers : Return StringsA.JRNNameSalesVouchers()
            Case gartara.ReportEnums.journalName.SalesDiscounts : Return StringsA.JRNNameSalesDiscounts()
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' The code the service's posting takes for the journal's table (sj, pj, cn or dn); the other
    ''' journals have none.
    ''' </summary>
    Private Function getjournalNameAbrv() As String
        If m_jr = gartara.ReportEnums.journalName.Sales Then Return StringsA.JRNNameSalesAbrv()
        If m_jr = gartara.ReportEnums.journalName.Purchasing Then Return StringsA.JRNNamePurchasingAbrv()
        If m_jr = gartara.ReportEnums.journalName.CreditNotes Then Return StringsA.JRNNameCreditNotesAbrv()
        If m_jr = gartara.ReportEnums.journalName.DebitNotes Then Return StringsA.JRNNameDebitNotesAbrv()
        Return ""
    End Function

    ''' <summary>
    ''' Loads the unposted rows of the sales, purchasing, credit note or debit note journal. Both
    ''' dates are set to Now. Credit notes and debit notes share rjJournalLoad and differ only in
    ''' the fourth argument, 3 or 2. Any other journal leaves dtTransactions untouched.
    ''' </summary>
    Private Function getPostingData_DB() As Boolean

        Dim pRule As New glData

        pRule.fromDate = Now
        pRule.tillDate = Now

        Dim listdataClient As gartara.IAccountsJ = Nothing
        Try

            listdataClient = ChannelFactoryAJ.CreateChannel

            If m_jr = gartara.ReportEnums.journalName.Sales Then
                dtTransactions = listdataClient.sjJournalLoad(pRule, 2, "", My.Settings.UserID, m_UserS)
            ElseIf m_jr = gartara.ReportEnums.journalName.Purchasing Then
                dtTransactions = listdataClient.pjJournalLoad(pRule, 2, "", My.Settings.UserID, m_UserS)
            ElseIf m_jr = gartara.ReportEnums.journalName.CreditNotes Then
                dtTransactions = listdataClient.rjJournalLoad(pRule, 2, "", 3, My.Settings.UserID, m_UserS)
            ElseIf m_jr = gartara.ReportEnums.journalName.DebitNotes Then
                dtTransactions = listdataClient.rjJournalLoad(pRule, 2, "", 2, My.Settings.UserID, m_UserS)
            End If

            ' The channel is closed only after a good load. On an exception it is aborted instead,
            ' because closing a faulted WCF channel throws.
            CType(listdataClient, ICommunicationObject).Close()

        Catch ex As Exception
            If listdataClient IsNot Nothing Then CType(listdataClient, ICommunicationObject).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
            ' Nothing converts to False for a Boolean function. Page_Loaded ignores the result, so
            ' after a failed load the totals are taken from whatever dtTransactions already held.
            Return Nothing

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Loads the voucher rows for any customer. The result is handled the same way as in
    ''' getPostingData_DB.
    ''' </summary>
    Private Function getPostingDataSVCR_DB() As Boolean

        Dim pRule As New glData

        pRule.fromDate = Now
        pRule.tillDate = Now

        Dim listdataClient As gartara.ISales = Nothing
        Try
            listdataClient = ChannelFactoryS.CreateChannel
            dtTransactions = listdataClient.VoucherJournalLoad(pRule, 0, gartara.ReportEnums.jrSummaryFilter.AnyCustomer, My.Settings.UserID, m_UserS)


            CType(listdataClient, ICommunicationObject).Close()

        Catch ex As Exception
            If listdataClient IsNot Nothing Then CType(listdataClient, ICommunicationObject).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
            Return Nothing

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Loads the sales discount rows, passing 3 as the second argument. It closes or aborts the
    ''' channel the same way as the other loaders.
    ''' </summary>
    Private Function getPostingDataSDisc_DB() As Boolean

        Dim pRule As New glData

        pRule.fromDate = Now
        pRule.tillDate = Now

        Dim listdataClient As gartara.ISales = Nothing
        Try
            listdataClient = ChannelFactoryS.CreateChannel
            dtTransactions = listdataClient.DiscountIndex(pRule, 3, My.Settings.UserID, m_UserS)

            CType(listdataClient, ICommunicationObject).Close()

        Catch ex As Exception
            If listdataClient IsNot Nothing Then CType(listdataClient, ICommunicationObject).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
            Return Nothing

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Sends each journal type to its totals routine. PrePayments and any other type return True
    ''' without totals, because ledgerBal takes its amount from decCashtoBankAccount.
    ''' </summary>
    Private Function getTotalsNotPosted1() As Boolean

        If m_jr = gartara.ReportEnums.journalName.DebitNotes OrElse m_jr = gartara.ReportEnums.journalName.CreditNotes OrElse m_jr = gartara.ReportEnums.journalName.Sales OrElse m_jr = gartara.ReportEnums.journalName.Purchasing Then
            Return getTotalsNotPostedJournals()

        ElseIf m_jr = gartara.ReportEnums.journalName.SalesVouchers Then
            Return getTotalsNotPostedSV()

        ElseIf m_jr = gartara.ReportEnums.journalName.SalesDiscounts Then

            Return getTotalsNotPostedSDisc()

        End If

        Return True

    End Function
    ''' <summary>
    ''' Resets the totals first, so a second call does not add onto the first. The check below uses
    ''' the sum of all three: net 100 with tax -100 and no shipping sums to 0 and counts as nothing
    ''' to post.
    ''' </summary>
    Private Function getTotalsNotPostedJournals() As Boolean

        m_Net = 0
        m_Tax = 0
        m_Shipping = 0

        For i = 0 To dtTransactions.Rows.Count - 1

            m_Net += dtTransactions.Rows(i)("SubTotal")
            m_Tax += dtTransactions.Rows(i)("Tax")
            m_Shipping += dtTransactions.Rows(i)("Shipping")

        Next

        If m_Shipping + m_Tax + m_Net <> 0 Then Return True


        lblCaptionText.Text = StringsA.NoPostingRequired
        btnMakePayment.IsEnabled = False
        Return False


    End Function


    ''' <summary>
    ''' Only the Used column counts for vouchers. Tax and shipping are reset to zero so no stale
    ''' value can reach the preview lines.
    ''' </summary>
    Private Function getTotalsNotPostedSV() As Boolean

        m_Net = 0
        m_Tax = 0
        m_Shipping = 0

        For i = 0 To dtTransactions.Rows.Count - 1

            m_Net += dtTransactions.Rows(i)("Used")

        Next

        If m_Net <> 0 Then Return True


        lblCaptionText.Text = StringsA.NoPostingRequired
        btnMakePayment.IsEnabled = False
        Return False


    End Function

    ''' <summary>
    ''' Sums the Value column into m_Net. Tax and shipping are zeroed for the same reason as in the
    ''' vouchers routine.
    ''' </summary>
    Private Function getTotalsNotPostedSDisc() As Boolean

        m_Net = 0
        m_Tax = 0
        m_Shipping = 0

        For i = 0 To dtTransactions.Rows.Count - 1

            m_Net += dtTransactions.Rows(i)("Value")

        Next

        If m_Net <> 0 Then Return True


        lblCaptionText.Text = StringsA.NoPostingRequired
        btnMakePayment.IsEnabled = False
        Return False


    End Function
    ''' <summary>
    ''' Marks the selection event handled so it does not bubble up to parent elements.
    ''' </summary>
    Private Sub lv1_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' With True as the second argument, the text stays on the clipboard after the application
        ' exits.
        Clipboard.SetDataObject(TableToString(dtAccount, True), True)
    End Sub


    ''' <summary>
    ''' Dr and Cr hold formatted text for display only. The posting routines read the raw Decimal
    ''' from Amount and the side from DebitCredit; both columns have their mapping set to Hidden.
    ''' </summary>
    Private Sub tableSchema()

        dtAccount.Columns.Add("AccountNo", GetType(Integer))
        dtAccount.Columns.Add("Name", GetType(String))
        dtAccount.Columns.Add("Dr", GetType(String))
        dtAccount.Columns.Add("Cr", GetType(String))
        dtAccount.Columns.Add("DebitCredit", GetType(String))
        dtAccount.Columns.Add("Post", GetType(String))
        dtAccount.Columns.Add("Amount", GetType(Decimal))

        dtAccount.Columns("Amount").ColumnMapping = MappingType.Hidden
        dtAccount.Columns("DebitCredit").ColumnMapping = MappingType.Hidden

        lv1.ItemsSource = dtAccount.DefaultView

    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        ' The posting button is enabled only while a valid, unsaved transfer exists. In that case
        ' the user must confirm before the dialog closes.
        If btnMakePayment.IsEnabled = True Then

            Dim strQuery As String = CStr(System.Windows.MessageBox.Show("Close without saving transaction?", Me.Title, MessageBoxButton.OKCancel))

            ' The message box result goes through CStr before it is compared with OK. Any other
            ' answer keeps the dialog open.
            If strQuery <> MessageBoxResult.OK Then Exit Sub
            cancel = True

        End If

        Me.DialogResult = True

    End Sub
    ''' <summary>
    ''' Builds the preview lines for the current journal. If an account default fails verification,
    ''' posting is disabled, and lines added before the failure stay visible. The function returns
    ''' True on every path.
    ''' </summary>
    Private Function enableForm()

        If m_jr = gartara.ReportEnums.journalName.Sales Then

            If Not verifyAccountDefaultsSJ() Then

                btnMakePayment.IsEnabled = False

            End If

        ElseIf m_jr = gartara.ReportEnums.journalName.Purchasing Then

            If Not verifyAccountDefaultsPJ() Then

                btnMakePayment.IsEnabled = False

            End If


        ElseIf m_jr = gartara.ReportEnums.journalName.CreditNotes Then

            If Not verifyAccountDefaultsCN() Then

                btnMakePayment.IsEnabled = False

            End If

        ElseIf m_jr = gartara.ReportEnums.journalName.DebitNotes Then

            If Not verifyAccountDefaultsDN() Then

                btnMakePayment.IsEnabled = False

            End If

        ElseIf m_jr = gartara.ReportEnums.journalName.SalesVouchers Then

            If Not verifyAccountDefaultsSV() Then

                btnMakePayment.IsEnabled = False

            End If

        ElseIf m_jr = gartara.ReportEnums.journalName.SalesDiscounts Then

            If Not verifyAccountDefaultsSDisc() Then

                btnMakePayment.IsEnabled = False

            End If

        ElseIf m_jr = gartara.ReportEnums.journalName.PrePayments Then

            If Not ledgerBal() Then

                btnMakePayment.IsEnabled = False

            End If

        End If

        Return True

    End Function


    ''' <summary>
    ''' Writes the formatted value into Dr or Cr and leaves the other blank. A side other than Debit
    ''' or Credit leaves both unset. AcceptChanges commits each row as it is added. On an error the
    ''' method logs it and returns False, which its callers ignore.
    ''' </summary>
    Private Function addNewRow(ByVal AccountID As Integer, ByVal AccountName As String, ByVal DebitCredit As String, ByVal Reference As String, ByVal value As Decimal) As Boolean

        Try
            Dim newRow As DataRow = dtAccount.NewRow

            If DebitCredit = "Debit" Then

                newRow("Dr") = value.ToString(strRoundDec)
                newRow("Cr") = ""

            ElseIf DebitCredit = "Credit" Then

                newRow("Dr") = ""
                newRow("Cr") = value.ToString(strRoundDec)

            End If

            newRow("DebitCredit") = DebitCredit
            newRow("Post") = Reference
            newRow("Amount") = value
            newRow("AccountNo") = AccountID
            newRow("Name") = AccountName

            dtAccount.Rows.Add(newRow)
            dtAccount.AcceptChanges()


            Return True

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToAddRecord(Title), ex, False)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Prepayments, vouchers and discounts have their own posting routines. The other journals
    ''' queue each line with a positive Amount through glTransactions, then post them together with
    ''' dtTransactions under the journal's short code.
    ''' </summary>
    Private Function PostSummaryTransfer() As Boolean

        If m_jr = gartara.ReportEnums.journalName.PrePayments Then

            Return postPOSPaymentsSummary()

        ElseIf m_jr = gartara.ReportEnums.journalName.SalesVouchers Then

            Return postSalesVouchers()

        ElseIf m_jr = gartara.ReportEnums.journalName.SalesDiscounts Then

            Return postSalesDiscounts()

        Else

            Dim glTrn As New glTransactions

            Dim LedgerPosted As Boolean = False

            For i = 0 To dtAccount.Rows.Count - 1

                ' A line with Amount zero or below is skipped. If every line is skipped, nothing
                ' is queued, the service is never called, and the method returns False.
                If dtAccount.Rows(i)("Amount") > 0 Then

                    If Not glTrn.addLedgerPostGL(CInt(dtAccount.Rows(i)("AccountNo")), CDec(dtAccount.Rows(i)("Amount")), CStr(dtAccount.Rows(i)("DebitCredit")), CStr(dtAccount.Rows(i)("Post")), 1, 0, True, gartara.DocumentEnums.glTrnTypes.SummaryTransfer) Then Return False
                    LedgerPosted = True

                End If

            Next

            If LedgerPosted Then

                Dim iResults As Integer

                iResults = glTrn.PostandUpdateJournal(dtTransactions, getjournalNameAbrv, Now)

                ' Decodes the shared result code: 1 shows the validation message, other
                ' non-negative values fail silently here, and negative values give the journal
                ' number.
                If iResults = 1 Then

                    lblCaptionText.Text = Strings1.UserValidateFailed
                    Return False

                ElseIf iResults >= 0 Then

                    Return False

                Else

                    m_JournalNo = Math.Abs(iResults)
                    Return True

                End If

            Else
                Return False
            End If

        End If

    End Function

    ''' <summary>
    ''' Posts prepayments straight through the service. It calls verifyDebtors again to get the
    ''' debtor account and sends that with the bank account, transaction type, logging flag and
    ''' title.
    ''' </summary>
    Private Function postPOSPaymentsSummary() As Boolean

        Dim iDefault As New glDefault

        ' Fails before any service call when no debtors default is set.
        If Not iDefault.verifyDebtors Then Return False

        Dim iResults As Integer

        Dim listdataClient As gartara.IAccountsJ = Nothing
        Try
            listdataClient = ChannelFactoryAJ.CreateChannel
            iResults = listdataClient.postCashJournalEntry(dtTransactions, BankAccountID, iDefault.AccountID, TrnTypeID, LogBankDetail, Title, My.Settings.UserID, m_UserS)
            CType(listdataClient, ICommunicationObject).Close()
        Catch ex As Exception
            If listdataClient IsNot Nothing Then CType(listdataClient, ICommunicationObject).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToSaveTransaction(Title), ex, False)
            Return False
        End Try

        If iResults = 1 Then

            lblCaptionText.Text = Strings1.UserValidateFailed
            Return False

        ElseIf iResults >= 0 Then

            lblCaptionText.Text = StringsE.TrnFailedAtServer
            Return False

        Else

            m_JournalNo = Math.Abs(iResults)
            Return True

        End If

    End Function


    ''' <summary>
    ''' Queues each positive voucher line the same way as PostSummaryTransfer, then posts the
    ''' voucher journal against an account read from the queued table.
    ''' </summary>
    Private Function postSalesVouchers() As Boolean

        Dim glTrn As New glTransactions

        Dim LedgerPosted As Boolean = False

        For i = 0 To dtAccount.Rows.Count - 1

            ' If m_Net is negative, both voucher lines carry the same negative amount and both are
            ' skipped. For example, a total of -20 queues nothing and the method returns False.
            If dtAccount.Rows(i)("Amount") > 0 Then

                If Not glTrn.addLedgerPostGL(CInt(dtAccount.Rows(i)("AccountNo")), CDec(dtAccount.Rows(i)("Amount")), CStr(dtAccount.Rows(i)("DebitCredit")), CStr(dtAccount.Rows(i)("Post")), 1, 0, True, gartara.DocumentEnums.glTrnTypes.SummaryTransfer) Then Return False
                LedgerPosted = True

            End If

        Next


        Dim AccountID


        If LedgerPosted Then

            ' Read only once a line was queued, so the table holds a row.
            AccountID = glTrn.dtTransactions.Rows(0)("AccountID")

            Dim iResults As Integer

            iResults = glTrn.postSalesVouchersJournal(dtTransactions, CInt(AccountID), Title)

            If iResults = 1 Then

                lblCaptionText.Text = Strings1.UserValidateFailed
                Return False

            ElseIf iResults >= 0 Then

                Return False

            Else

                m_JournalNo = Math.Abs(iResults)
                Return True

            End If

        Else
            Return False
        End If


    End Function
    ''' <summary>
    ''' Handles discounts the same way as postSalesVouchers, but calls postSalesDiscountsJournal.
    ''' </summary>
    Private Function postSalesDiscounts() As Boolean

        Dim glTrn As New glTransactions

        Dim LedgerPosted As Boolean = False

        For i = 0 To dtAccount.Rows.Count - 1

            If dtAccount.Rows(i)("Amount") > 0 Then

                If Not glTrn.addLedgerPostGL(CInt(dtAccount.Rows(i)("AccountNo")), CDec(dtAccount.Rows(i)("Amount")), CStr(dtAccount.Rows(i)("DebitCredit")), CStr(dtAccount.Rows(i)("Post")), 1, 0, True, gartara.DocumentEnums.glTrnTypes.SummaryTransfer) Then Return False
                LedgerPosted = True

            End If

        Next


        Dim AccountID


        If LedgerPosted Then

            ' Row 0 is read only inside this branch, after at least one line has been queued.
            AccountID = glTrn.dtTransactions.Rows(0)("AccountID")

            Dim iResults As Integer

            iResults = glTrn.postSalesDiscountsJournal(dtTransactions, CInt(AccountID), Title)

            If iResults = 1 Then

                lblCaptionText.Text = Strings1.UserValidateFailed
                Return False

            ElseIf iResults >= 0 Then

                Return False

            Else

                m_JournalNo = Math.Abs(iResults)
                Return True

            End If

        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' The post runs on the UI thread, so a wait cursor is shown while it runs.
    ''' </summary>
    Private Sub btnMakePayment_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Me.Cursor = Input.Cursors.Wait
        Dim rSave As Boolean = PostSummaryTransfer()
        Me.Cursor = Input.Cursors.Arrow

        ' On failure the dialog stays open with cancel set. On success the button is disabled
        ' first, so closing does not ask for confirmation, and DialogResult closes the dialog.
        If Not rSave Then
            cancel = True
            lblCaptionText.Text = StringsE.TrnFailedAtServer
        Else
            btnMakePayment.IsEnabled = False
            lblCaptionText.Text = Strings1.TransactionSaved
            Me.DialogResult = True

        End If

    End Sub


    ''' <summary>
    ''' Credits sales with the net total and adds shipping and output tax credits only when
    ''' positive, then debits debtors with the full total. For example, net 100, shipping 10 and tax
    ''' 15 give credits of 100, 10 and 15 and a debit of 125. Each verify call sets AccountID and
    ''' AccountName on glPostData1, and they are read straight after it.
    ''' </summary>
    Private Function verifyAccountDefaultsSJ() As Boolean


        Dim glPostData1 As New glDefault

        If Not glPostData1.verifySales Then Return False
        addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Credit", getjournalName, m_Net)

        If m_Shipping > 0 Then

            If Not glPostData1.verifyShippingSales Then Return False
            addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Credit", getjournalName, m_Shipping)

        End If

        If m_Tax > 0 Then

            If Not glPostData1.verifyOutputTax Then Return False
            addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Credit", getjournalName, m_Tax)

        End If


        If Not glPostData1.verifyDebtors Then Return False
        addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Debit", getjournalName, m_Net + m_Tax + m_Shipping)


        Return True
    End Function

    ''' <summary>
    ''' Mirrors the sales lines: debits purchasing, shipping and input tax, and credits creditors
    ''' with the full total. For example, net 200 and tax 30 give debits of 200 and 30 and a credit
    ''' of 230.
    ''' </summary>
    Private Function verifyAccountDefaultsPJ() As Boolean

        Dim glPostData1 As New glDefault

        If Not glPostData1.verifyPurchasingDirect Then Return False
        addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Debit", getjournalName, m_Net)

        If m_Shipping > 0 Then

            If Not glPostData1.verifyPurchasingShipping Then Return False
            addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Debit", getjournalName, m_Shipping)

        End If

        If m_Tax > 0 Then

            If Not glPostData1.verifyInputTax Then Return False
            addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Debit", getjournalName, m_Tax)

        End If


        If Not glPostData1.verifyCreditors Then Return False
        addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Credit", getjournalName, m_Net + m_Tax + m_Shipping)

        Return True
    End Function
    ''' <summary>
    ''' Shipping has no line here. Sales returns and output tax are debited and debtors credited
    ''' with net plus tax, so net 50 and tax 7.5 give a credit of 57.5.
    ''' </summary>
    Private Function verifyAccountDefaultsCN() As Boolean


        Dim glPostData1 As New glDefault

        If Not glPostData1.verifySalesReturn Then Return False
        addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Debit", getjournalName, m_Net)

        If m_Tax > 0 Then

            If Not glPostData1.verifyOutputTax Then Return False
            addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Debit", getjournalName, m_Tax)

        End If


        If Not glPostData1.verifyDebtors Then Return False
        addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Credit", getjournalName, m_Net + m_Tax)


        Return True
    End Function

    ''' <summary>
    ''' Reverses the credit note sides for purchasing: the purchasing return and input tax are
    ''' credited, and creditors are debited with net plus tax.
    ''' </summary>
    Private Function verifyAccountDefaultsDN() As Boolean

        Dim glPostData1 As New glDefault

        If Not glPostData1.verifyPurchasingReturn Then Return False
        addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Credit", getjournalName, m_Net)

        If m_Tax > 0 Then

            If Not glPostData1.verifyInputTax Then Return False
            addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Credit", getjournalName, m_Tax)

        End If


        If Not glPostData1.verifyCreditors Then Return False
        addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Debit", getjournalName, m_Net + m_Tax)


        Return True
    End Function


    ''' <summary>
    ''' Debits the vouchers account and credits profit and loss with the same m_Net, so the two
    ''' lines always balance.
    ''' </summary>
    Private Function verifyAccountDefaultsSV() As Boolean

        Dim glPostData1 As New glDefault

        If Not glPostData1.verifySalesVouchers Then Return False
        addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Debit", getjournalName, m_Net)

        If Not glPostData1.verifyProfitLoss Then Return False
        addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Credit", getjournalName, m_Net)

        Return True
    End Function


    ''' <summary>
    ''' Uses the same two-line pattern as vouchers, with the discount promotions account as the
    ''' debit side.
    ''' </summary>
    Private Function verifyAccountDefaultsSDisc() As Boolean

        Dim glPostData1 As New glDefault

        If Not glPostData1.verifyDiscountPromotions Then Return False
        addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Debit", getjournalName, m_Net)

        If Not glPostData1.verifyProfitLoss Then Return False
        addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Credit", getjournalName, m_Net)

        Return True
    End Function

    ''' <summary>
    ''' Credits debtors with decCashtoBankAccount, then debits the bank account with the same amount
    ''' once the account is found. If the bank lookup fails, the debtors line already added stays in
    ''' the preview. After an exception the function falls off its end and returns False.
    ''' </summary>
    Private Function ledgerBal() As Boolean

        Try

            Dim glPostData1 As New glDefault

            If Not glPostData1.verifyDebtors Then Return False
            addNewRow(glPostData1.AccountID, glPostData1.AccountName, "Credit", getjournalName, decCashtoBankAccount)

            Dim dt As New DataTable
            dt = AccountBalanceGL(BankAccountID).Copy

            ' The bank account must resolve to exactly one row. Otherwise the user is told and
            ' BankAccountID is set to 0, since Nothing is 0 for an Integer.
            If dt.Rows.Count = 1 Then
                addNewRow(BankAccountID, CStr(dt.Rows(0)("AccountName")), "Debit", getjournalName, decCashtoBankAccount)
                Return True
            Else
                MessageBox.Show("Bank Account: " + BankAccountID.ToString + "  not valid", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                BankAccountID = Nothing
                Return False
            End If


        Catch ex As Exception
            Dim errMsg As String = Me.Title & ",  Error - unable to get details "
            ErrorLog.WriteMsg(errMsg, ex, False)

        End Try

    End Function

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)


    End Sub

End Class
