' Builds and posts a summary general-ledger journal for one of several journal kinds: sales,
' purchasing, credit notes, debit notes, prepayments, sales vouchers or sales discounts. The
' constructor can load unposted transactions from a service into dtTransactions. It then totals
' them into m_Net, m_Tax and m_Shipping, creates the dtAccount schema and fills dtAccount with
' balancing debit and credit rows taken from the ledger defaults. btnMakePayment_Click later posts
' those rows together with dtTransactions and keeps the returned journal number. Option Compare
' Text makes the "Debit"/"Credit" string checks case-insensitive.
Option Compare Text
Imports gartara.ReportEnums
Imports gartara.serviceDataContracts
Imports System.ServiceModel
Imports gartara.DocumentEnums
Imports gartara
Imports pelrirex

Public Class JournalTrs
    ''' <summary>
    ''' Totals refilled by the getTotalsNotPosted functions. For vouchers and discounts only m_Net
    ''' is summed, and tax and shipping are reset to zero.
    ''' </summary>
    Private m_Net As Decimal
    Private m_Tax As Decimal
    Private m_Shipping As Decimal
    Private m_TotalPayments As Decimal
    Private m_TotalPaymentsReturns As Decimal
    Private m_TotalDeposits As Decimal
    Private m_TotalDepositsReturns As Decimal
    ''' <summary>
    ''' Read by ledgerBal and postPOSPaymentsSummary. ledgerBal sets it back to 0 when the bank
    ''' account lookup does not return exactly one row.
    ''' </summary>
    Public BankAccountID As Integer
    ''' <summary>
    ''' Amount used for both the debtors credit row and the bank debit row that ledgerBal adds for
    ''' prepayments.
    ''' </summary>
    Public decCashtoBankAccount As Decimal
    Public LogBankDetail As Boolean
    Public TrnTypeID As Integer
    ''' <summary>
    ''' Unposted source rows from the service. They are summed for the totals and passed whole to
    ''' each posting call.
    ''' </summary>
    Public dtTransactions As New DataTable

    ''' <summary>
    ''' Preview of the journal, one row per ledger line, filled by addNewRow and read when posting.
    ''' </summary>
    Private dtAccount As New DataTable
    Public cancel As Boolean = False
    ''' <summary>
    ''' Format string for the Dr/Cr display text. "N4" shows four decimals with group separators,
    ''' for example 1234.5 as 1,234.5000 under a comma-grouping culture.
    ''' </summary>
    Public strRoundDec As String = "N4"
    ''' <summary>
    ''' Set only after a successful post, from the absolute value of a negative reference number.
    ''' </summary>
    Private m_JournalNo As Integer
    Public ReadOnly Property JournalNo() As Integer
        Get
            Return m_JournalNo
        End Get
    End Property
    Private m_strippedVersion As Boolean = False
    Private m_jr As journalName

    ''' <summary>
    ''' Order matters here: load the rows, total them, create the schema, then build the rows. The
    ''' totals need the loaded rows, and addNewRow needs the columns from tableSchema.
    ''' </summary>
    Public Sub New(StrippedVersion As Boolean, jr As journalName)
        MyBase.New()
        m_jr = jr
        m_strippedVersion = StrippedVersion
        ' When StrippedVersion is False nothing is loaded here, so the totals are taken from the
        ' still-empty dtTransactions.
        If m_strippedVersion Then
            If m_jr = journalName.SalesVouchers Then
                getPostingDataSVCR_DB()
            ElseIf m_jr = journalName.SalesDiscounts Then
                getPostingDataSDisc_DB()
            Else
                getPostingData_DB()
            End If
        End If
        ' A zero total stops construction before tableSchema. dtAccount then has no columns or
        ' rows, so the dtAccount-based posting paths find nothing and return False.
        If getTotalsNotPosted1() = False Then
            Exit Sub
        End If

        tableSchema()
        If Not enableForm() Then Exit Sub
    End Sub

#Region "FORM SWITCHES"
    ''' <summary>
    ''' Display name of the current journal, also used as the row reference and in messages. Returns
    ''' "" for a kind not listed.
    ''' </summary>
    Private Function getjournalName() As String
        Select Case m_jr
            Case journalName.Sales
                Return StringsA.JRNNameSales()
            Case journalName.Purchasing
                Return StringsA.JRNNamePurchasing()
            Case journalName.CreditNotes
                Return StringsA.JRNNameCreditNotes()
            Case journalName.DebitNotes
                Return StringsA.JRNNameDebitNotes()
            Case journalName.PrePayments
                Return StringsA.JRNNamePrePayments()
            Case journalName.SalesVouchers
                Return StringsA.JRNNameSalesVouchers()
            Case journalName.SalesDiscounts
                Return StringsA.JRNNameSalesDiscounts()

        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Only the four ledger journals have an abbreviation. These are exactly the kinds that reach
    ''' PostandUpdateJournal.
    ''' </summary>
    Private Function getjournalNameAbrv() As String
        Select Case m_jr
            Case journalName.Sales
                Return StringsA.JRNNameSalesAbrv()
            Case journalName.Purchasing
                Return StringsA.JRNNamePurchasingAbrv()
            Case journalName.CreditNotes
                Return StringsA.JRNNameCreditNotesAbrv()
            Case journalName.DebitNotes
                Return StringsA.JRNNameDebitNotesAbrv()

        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Loads the unposted rows for the sales, purchasing, credit-note or debit-note journal. On
    ''' failure it logs the error, returns False and leaves dtTransactions as it was. No branch
    ''' matches prepayments, so they load nothing here.
    ''' </summary>
    Private Function getPostingData_DB() As Boolean
        Dim glDT As New glData
        ' Both the from and till dates are the current moment.
        glDT.fromDate = Now()
        glDT.tillDate = Now()
        Dim a1 As IAccountsJ = Nothing
        Try
            a1 = ChannelFactoryAJ.CreateChannel()
            If m_jr = journalName.Sales Then
                dtTransactions = a1.sjJournalLoad(glDT, 2, "", My.MySettings.Default.UserID, m_UserS)
            ElseIf m_jr = journalName.Purchasing Then
                dtTransactions = a1.pjJournalLoad(glDT, 2, "", My.MySettings.Default.UserID, m_UserS)
            ElseIf m_jr = journalName.CreditNotes Then
                ' Credit and debit notes share rjJournalLoad and differ only by the argument 3 or
                ' 2.
                dtTransactions = a1.rjJournalLoad(glDT, 2, "", 3, My.MySettings.Default.UserID, m_UserS)
            ElseIf m_jr = journalName.DebitNotes Then
                dtTransactions = a1.rjJournalLoad(glDT, 2, "", 2, My.MySettings.Default.UserID, m_UserS)
            End If

            ' The channel is closed on success and aborted on any exception, so a faulted channel
            ' is never closed normally.
            a1.Close()
        Catch ex As Exception
            If a1 IsNot Nothing Then CType(a1, ICommunicationObject).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(getjournalName), ex, False)
            Return False
        End Try
        Return True
    End Function
    Private Function getPostingDataSVCR_DB() As Boolean
        Dim glDT As New glData
        glDT.fromDate = Now()
        glDT.tillDate = Now()
        Dim a1 As ISales = Nothing
        Try
            a1 = ChannelFactoryS.CreateChannel()
            dtTransactions = a1.VoucherJournalLoad(glDT, 0, jrSummaryFilter.AnyCustomer, My.MySettings.Default.UserID, m_UserS)
            a1.Close()
        Catch ex As Exception
            If a1 IsNot Nothing Then CType(a1, ICommunicationObject).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(getjournalName), ex, False)
            Return False
        End Try
        Return True
    End Function
    Private Function getPostingDataSDisc_DB() As Boolean
        Dim glDT As New glData
        glDT.fromDate = Now()
        glDT.tillDate = Now()
        Dim a1 As ISales = Nothing
        Try
            a1 = ChannelFactoryS.CreateChannel()
            dtTransactions = a1.DiscountIndex(glDT, 3, My.MySettings.Default.UserID, m_UserS)
            a1.Close()
        Catch ex As Exception
            If a1 IsNot Nothing Then CType(a1, ICommunicationObject).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(getjournalName), ex, False)
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Chooses which column is summed for the current journal. Prepayments fall through to True, so
    ''' they are never stopped by a zero total.
    ''' </summary>
    Private Function getTotalsNotPosted1() As Boolean
        If m_jr = journalName.DebitNotes OrElse m_jr = journalName.CreditNotes OrElse m_jr = journalName.Sales OrElse m_jr = journalName.Purchasing Then
            Return getTotalsNotPostedJournals()
        ElseIf m_jr = journalName.SalesVouchers Then
            Return getTotalsNotPostedSV()
        ElseIf m_jr = journalName.SalesDiscounts Then
            Return getTotalsNotPostedSDisc()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Sums SubTotal, Tax and Shipping over every loaded row. The item values are Objects converted
    ''' implicitly when added to the Decimal totals.
    ''' </summary>
    Private Function getTotalsNotPostedJournals() As Boolean

        m_Net = 0
        m_Tax = 0
        m_Shipping = 0
        For i As Integer = 0 To dtTransactions.Rows.Count - 1
            m_Net += dtTransactions.Rows(i).Item("SubTotal")
            m_Tax += dtTransactions.Rows(i).Item("Tax")
            m_Shipping += dtTransactions.Rows(i).Item("Shipping")

        Next
        ' Fails only when the three totals together are zero. For example, rows with SubTotal 100
        ' and −100 and no tax or shipping give 0 and stop the journal.
        If m_Shipping + m_Tax + m_Net = 0 Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Vouchers total the Used column into m_Net only.
    ''' </summary>
    Private Function getTotalsNotPostedSV() As Boolean
        m_Net = 0
        m_Tax = 0
        m_Shipping = 0
        For i As Integer = 0 To dtTransactions.Rows.Count - 1
            m_Net += dtTransactions.Rows(i).Item("Used")
        Next
        If m_Net = 0 Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Discounts total the Value column into m_Net only.
    ''' </summary>
    Private Function getTotalsNotPostedSDisc() As Boolean
        m_Net = 0
        m_Tax = 0
        m_Shipping = 0
        For i As Integer = 0 To dtTransactions.Rows.Count - 1
            m_Net += dtTransactions.Rows(i).Item("Value")
        Next
        If m_Net = 0 Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Copies the preview table as text. The True argument keeps the data on the clipboard after
    ''' the application exits.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As Windows.RoutedEventArgs)
        Windows.Clipboard.SetDataObject(TableToString(dtAccount, True), True)
    End Sub
#End Region
#Region "GENERAL JOURNAL ENTRY"

    ''' <summary>
    ''' Must run only once, because adding a column name that already exists throws.
    ''' </summary>
    Private Sub tableSchema()
        dtAccount.Columns.Add("AccountNo", GetType(Integer))
        dtAccount.Columns.Add("Name", GetType(String))
        dtAccount.Columns.Add("Dr", GetType(String))
        dtAccount.Columns.Add("Cr", GetType(String))

        dtAccount.Columns.Add("DebitCredit", GetType(String))
        dtAccount.Columns.Add("Post", GetType(String))

        dtAccount.Columns.Add("Amount", GetType(Decimal))
        ' Amount and DebitCredit keep the raw value and side for posting. They are marked Hidden,
        ' while Dr and Cr hold only the formatted text.
        dtAccount.Columns("Amount").ColumnMapping = Data.MappingType.Hidden
        dtAccount.Columns("DebitCredit").ColumnMapping = Data.MappingType.Hidden

    End Sub
    ''' <summary>
    ''' Builds the preview rows for the current kind and returns False as soon as a required ledger
    ''' default or bank account fails. Rows added before that failure stay in dtAccount.
    ''' </summary>
    Private Function enableForm()
        If m_jr = journalName.Sales Then
            If Not verifyAccountDefaultsSJ() Then Return False
        ElseIf m_jr = journalName.Purchasing Then
            If Not verifyAccountDefaultsPJ() Then Return False
        ElseIf m_jr = journalName.CreditNotes Then
            If Not verifyAccountDefaultsCN() Then Return False
        ElseIf m_jr = journalName.DebitNotes Then
            If Not verifyAccountDefaultsDN() Then Return False
        ElseIf m_jr = journalName.SalesVouchers Then
            If Not verifyAccountDefaultsSV() Then Return False
        ElseIf m_jr = journalName.SalesDiscounts Then
            If Not verifyAccountDefaultsSDisc() Then Return False
        ElseIf m_jr = journalName.PrePayments Then
            If Not ledgerBal() Then Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Adds one preview row. It puts the formatted value in Dr or Cr according to the side and
    ''' keeps the unformatted value in Amount for posting. A side other than Debit or Credit leaves
    ''' both Dr and Cr unset. Always returns True.
    ''' </summary>
    Private Function addNewRow(ByVal AccountID As Integer, ByVal AccountName As String, ByVal DebitCredit As String, ByVal Reference As String, value As Decimal) As Boolean
        Dim dRow As DataRow = dtAccount.NewRow()
        If DebitCredit = "Debit" Then
            dRow("Dr") = value.ToString(strRoundDec)

            dRow("Cr") = ""
        ElseIf DebitCredit = "Credit" Then
            dRow("Dr") = ""

            dRow("Cr") = value.ToString(strRoundDec)

        End If
        dRow("DebitCredit") = DebitCredit
        dRow("Post") = Reference
        dRow("Amount") = value
        dRow("AccountNo") = AccountID
        dRow("Name") = AccountName
        dtAccount.Rows.Add(dRow)
        ' Marks the new row unchanged, so the table shows no pending edits.
        dtAccount.AcceptChanges()
        Return True
    End Function

    ''' <summary>
    ''' Prepayments, vouchers and discounts use their own posting routines. The other four journals
    ''' send each positive-amount row to glTransactions and then post the whole journal.
    ''' </summary>
    Private Function PostSummaryTransfer() As Boolean
        If m_jr = journalName.PrePayments Then
            Return postPOSPaymentsSummary()
        ElseIf m_jr = journalName.SalesVouchers Then
            Return postSalesVouchers()
        ElseIf m_jr = journalName.SalesDiscounts Then
            Return postSalesDiscounts()
        End If

        Dim a1 As New glTransactions
        Dim journalHas As Boolean = False
        For i As Integer = 0 To dtAccount.Rows.Count - 1
            ' Rows with a zero amount, such as a tax line when no tax was summed, are not posted.
            If dtAccount.Rows(i).Item("Amount") > 0 Then
                ' Any single ledger line that is refused aborts the whole post with False.
                If Not a1.addLedgerPostGL(dtAccount.Rows(i).Item("AccountNo"), dtAccount.Rows(i).Item("Amount"), dtAccount.Rows(i).Item("DebitCredit"), dtAccount.Rows(i).Item("Post"), 1, 0, True, glTrnTypes.SummaryTransfer) Then Return False
                journalHas = True
            End If
        Next
        If journalHas Then
            ' Posting succeeds only when the reference is negative. For example, −57 gives journal
            ' number 57, while 1, 0 or any positive value returns False.
            Dim refno As Integer = a1.PostandUpdateJournal(dtTransactions, getjournalNameAbrv, Now())
            If refno = 1 Then
                Return False
            ElseIf refno >= 0 Then
                Return False
            End If
            m_JournalNo = Math.Abs(refno)
            Return True
        End If
        ' Reached when no row had a positive amount, so nothing was posted.
        Return False

    End Function

    ''' <summary>
    ''' Posts prepayments in one service call using the debtors default account. Unlike the loaders,
    ''' a service failure aborts the channel and rethrows the exception instead of logging it.
    ''' </summary>
    Private Function postPOSPaymentsSummary() As Boolean
        Dim gls As New glDefault
        If Not gls.verifyDebtors Then Return False

        Dim refno As Integer
        Dim a1 As IAccountsJ = ChannelFactoryAJ.CreateChannel()
        Try
            refno = a1.postCashJournalEntry(dtTransactions, BankAccountID, gls.AccountID, TrnTypeID, LogBankDetail, getjournalName, My.MySettings.Default.UserID, m_UserS) ' DataTable, BankAccountID, DebtorsAccountID
            a1.Close()
        Catch
            CType(a1, ICommunicationObject).Abort()
            Throw
        End Try

        ' Same rule as for the other journals: only a negative reference means success.
        If refno = 1 Then
            Return False
        ElseIf refno >= 0 Then
            Return False
        End If
        m_JournalNo = Math.Abs(refno)
        Return True

    End Function
    ''' <summary>
    ''' Queues the positive voucher rows, then posts the voucher journal against the AccountID of
    ''' the first queued ledger row.
    ''' </summary>
    Private Function postSalesVouchers() As Boolean
        Dim a1 As New glTransactions
        Dim journalHas As Boolean = False
        For i As Integer = 0 To dtAccount.Rows.Count - 1
            If dtAccount.Rows(i).Item("Amount") > 0 Then
                If Not a1.addLedgerPostGL(dtAccount.Rows(i).Item("AccountNo"), dtAccount.Rows(i).Item("Amount"), dtAccount.Rows(i).Item("DebitCredit"), dtAccount.Rows(i).Item("Post"), 1, 0, True, glTrnTypes.SummaryTransfer) Then Return False
                journalHas = True
            End If
        Next
        If journalHas Then
            ' This is read only once journalHas is set, so a1.dtTransactions holds at least one
            ' row here.
            Dim Revenue = a1.dtTransactions.Rows(0)("AccountID")
            Dim refno As Integer = a1.postSalesVouchersJournal(dtTransactions, Revenue, getjournalName)
            If refno = 1 Then
                Return False
            ElseIf refno >= 0 Then
                Return False
            End If
            m_JournalNo = Math.Abs(refno)
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Works like postSalesVouchers but calls postSalesDiscountsJournal.
    ''' </summary>
    Private Function postSalesDiscounts() As Boolean
        Dim a1 As New glTransactions
        Dim journalHas As Boolean = False
        For i As Integer = 0 To dtAccount.Rows.Count - 1
            If dtAccount.Rows(i).Item("Amount") > 0 Then
                If Not a1.addLedgerPostGL(dtAccount.Rows(i).Item("AccountNo"), dtAccount.Rows(i).Item("Amount"), dtAccount.Rows(i).Item("DebitCredit"), dtAccount.Rows(i).Item("Post"), 1, 0, True, glTrnTypes.SummaryTransfer) Then Return False
                journalHas = True
            End If
        Next
        If journalHas Then
            ' This is read only once journalHas is set, so a1.dtTransactions holds at least one
            ' row here.
            Dim Revenue = a1.dtTransactions.Rows(0)("AccountID")
            Dim refno As Integer = a1.postSalesDiscountsJournal(dtTransactions, Revenue, getjournalName)
            If refno = 1 Then
                Return False
            ElseIf refno >= 0 Then
                Return False
            End If
            m_JournalNo = Math.Abs(refno)
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' Public entry point for posting after construction. Returns True only when a journal number
    ''' was stored.
    ''' </summary>
    Public Function btnMakePayment_Click() As Boolean
        Return PostSummaryTransfer()
    End Function

    ''' <summary>
    ''' Sales: credit sales with net, shipping and output tax, and debit debtors with the sum. For
    ''' example, net 100, tax 15 and shipping 10 give credits of 100, 10 and 15 and a debtors debit
    ''' of 125. The same gls is reused, and each row reads AccountID and AccountName right after its
    ''' matching verify call.
    ''' </summary>
    Private Function verifyAccountDefaultsSJ() As Boolean
        Dim gls As New glDefault
        If Not gls.verifySales Then Return False
        addNewRow(gls.AccountID, gls.AccountName, "Credit", getjournalName(), m_Net)
        ' The shipping and tax lines, and their default checks, apply only when those totals are
        ' positive.
        If m_Shipping > 0 Then
            If Not gls.verifyShippingSales Then Return False
            addNewRow(gls.AccountID, gls.AccountName, "Credit", getjournalName(), m_Shipping)
        End If
        If m_Tax > 0 Then
            If Not gls.verifyOutputTax Then Return False
            addNewRow(gls.AccountID, gls.AccountName, "Credit", getjournalName(), m_Tax)
        End If

        If Not gls.verifyDebtors Then Return False
        addNewRow(gls.AccountID, gls.AccountName, "Debit", getjournalName(), m_Net + m_Tax + m_Shipping)
        Return True
    End Function
    ''' <summary>
    ''' Purchasing mirrors sales: debit direct purchases, shipping and input tax, and credit
    ''' creditors with the total.
    ''' </summary>
    Private Function verifyAccountDefaultsPJ() As Boolean
        Dim gls As New glDefault
        If Not gls.verifyPurchasingDirect Then Return False
        addNewRow(gls.AccountID, gls.AccountName, "Debit", getjournalName(), m_Net)
        If m_Shipping > 0 Then
            If Not gls.verifyPurchasingShipping Then Return False
            addNewRow(gls.AccountID, gls.AccountName, "Debit", getjournalName(), m_Shipping)
        End If

        If m_Tax > 0 Then
            If Not gls.verifyInputTax Then Return False
            addNewRow(gls.AccountID, gls.AccountName, "Debit", getjournalName(), m_Tax)
        End If

        If Not gls.verifyCreditors Then Return False
        addNewRow(gls.AccountID, gls.AccountName, "Credit", getjournalName(), m_Net + m_Tax + m_Shipping)
        Return True
    End Function
    ''' <summary>
    ''' Credit notes have no shipping line. For example, net 200 and tax 30 give debits to sales
    ''' returns of 200 and to output tax of 30, and a debtors credit of 230.
    ''' </summary>
    Private Function verifyAccountDefaultsCN() As Boolean
        Dim gls As New glDefault
        If Not gls.verifySalesReturn Then Return False
        addNewRow(gls.AccountID, gls.AccountName, "Debit", getjournalName(), m_Net)

        If m_Tax > 0 Then
            If Not gls.verifyOutputTax Then Return False
            addNewRow(gls.AccountID, gls.AccountName, "Debit", getjournalName(), m_Tax)
        End If

        If Not gls.verifyDebtors Then Return False
        addNewRow(gls.AccountID, gls.AccountName, "Credit", getjournalName(), m_Net + m_Tax)
        Return True
    End Function
    ''' <summary>
    ''' Debit notes mirror credit notes: credit purchase returns and input tax, and debit creditors
    ''' with net plus tax.
    ''' </summary>
    Private Function verifyAccountDefaultsDN() As Boolean
        Dim gls As New glDefault
        If Not gls.verifyPurchasingReturn Then Return False
        addNewRow(gls.AccountID, gls.AccountName, "Credit", getjournalName(), m_Net)

        If m_Tax > 0 Then
            If Not gls.verifyInputTax Then Return False
            addNewRow(gls.AccountID, gls.AccountName, "Credit", getjournalName(), m_Tax)
        End If

        If Not gls.verifyCreditors Then Return False
        addNewRow(gls.AccountID, gls.AccountName, "Debit", getjournalName(), m_Net + m_Tax)
        Return True
    End Function
    ''' <summary>
    ''' Vouchers debit the voucher account and credit profit and loss with the same m_Net, so the
    ''' two rows always balance.
    ''' </summary>
    Private Function verifyAccountDefaultsSV() As Boolean
        Dim gls As New glDefault
        If Not gls.verifySalesVouchers Then Return False
        addNewRow(gls.AccountID, gls.AccountName, "Debit", getjournalName(), m_Net)

        If Not gls.verifyProfitLoss Then Return False
        addNewRow(gls.AccountID, gls.AccountName, "Credit", getjournalName(), m_Net)
        Return True
    End Function
    ''' <summary>
    ''' Discounts debit the discount/promotions account and credit profit and loss with m_Net.
    ''' </summary>
    Private Function verifyAccountDefaultsSDisc() As Boolean
        Dim gls As New glDefault
        If Not gls.verifyDiscountPromotions Then Return False
        addNewRow(gls.AccountID, gls.AccountName, "Debit", getjournalName(), m_Net)

        If Not gls.verifyProfitLoss Then Return False
        addNewRow(gls.AccountID, gls.AccountName, "Credit", getjournalName(), m_Net)
        Return True

    End Function
    ''' <summary>
    ''' To add Debtors then cash to be posted
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ledgerBal() As Boolean

        ' Any exception is logged and the function returns False. A debtors row added before the
        ' exception stays in the preview.
        Try
            Dim gls As New glDefault

            If Not gls.verifyDebtors Then Return False
            ' The debtors credit row is added before the bank account is checked, so it remains
            ' even if the bank check fails.
            addNewRow(gls.AccountID, gls.AccountName, "Credit", getjournalName(), decCashtoBankAccount)

            ' This local table hides the field only inside this method. addNewRow still writes to
            ' the field-level dtAccount.
            Dim dtAccount As New DataTable
            dtAccount = AccountBalanceGL(BankAccountID).Copy
            ' The bank account is accepted only when the lookup returns exactly one row. That row
            ' supplies the account name for the debit line.
            If dtAccount.Rows.Count = 1 Then
                addNewRow(BankAccountID, dtAccount.Rows(0)("AccountName"), "Debit", getjournalName(), decCashtoBankAccount)
                Return True
            Else
                ' For any other row count the user is told the account is invalid, and
                ' BankAccountID is cleared.
                Windows.MessageBox.Show("Bank Account: " + BankAccountID.ToString + "  not valid", getjournalName, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Information)
                BankAccountID = 0
                Return False
            End If

        Catch ex As Exception
            Dim msg As String = getjournalName() + ",  Error - unable to get details "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
        Return False
    End Function
#End Region

End Class
