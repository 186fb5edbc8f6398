Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports gartara
Imports gartara.serviceDataContracts
Imports gartara.Enum1
Imports gartara.Enum2
Imports functions


Namespace Global.DataLayerStore
''' <summary>
''' Implements IAccounts, IAccountsJ, ICompany, ISales and IOperations on one class. Nearly every
''' member forwards its arguments in a single line to a data class called by type name, such as
''' GLAccDB, sjDB, cpDB, InvBsDB or PlnReportsDB, and usually passes UserID and userS on with them.
''' glData arguments are unpacked here into their fromDate and tillDate fields. The posting methods
''' of IAccountsJ work differently: each builds its own TransactionsDB, validates the user, opens a
''' transaction and runs a fixed chain of inserts. Each reaches commitTransaction only when every
''' earlier step has passed, and returns a numeric status code.
''' </summary>
Public Class ServiceType1
    Implements IAccounts, IAccountsJ, ICompany, ISales, IOperations

    ''' <summary>
    ''' Returns whatever AccAdmininstrationDB.AdminAttributesUpdate returns, unchanged. That method
    ''' decides which table is touched and what kind of change is made, from tableName and
    ''' updateAction. intValue1, intValue2 and strCode are passed through in the same order, with no
    ''' checking at this layer.
    ''' </summary>
    Public Function AdminAttributesUpdate(ByVal TypeID As Integer, tableName As String, Description As String, intValue1 As Integer, _
                                            intValue2 As Integer, strCode As String, updateAction As String, UserID As Integer, userS As String) As Integer Implements IAccounts.AdminAttributesUpdate


        Return AccAdmininstrationDB.AdminAttributesUpdate(TypeID, tableName, Description, intValue1, intValue2, strCode, updateAction, UserID, userS)
    End Function

    ''' <summary>
    ''' Loads attributes through GLAccDB, not through AccAdmininstrationDB, which
    ''' AdminAttributesUpdate above writes with. Reads and writes of these attributes therefore go
    ''' through two different data classes.
    ''' </summary>
    Public Function AdminAttributesLoad(UserID As Integer, userS As String) As DataSet Implements IAccounts.AdminAttributesLoad
        Return GLAccDB.AttributesLoad(UserID, userS)
    End Function

    ''' <summary>
    ''' Returns GLAccDB.DefaultsLoad's DataSet unchanged. glDefaultVerify and glDefaultUpdate below
    ''' work on single defaults through the same class.
    ''' </summary>
    Public Function glDefaultsLoad(UserID As Integer, UserS As String) As DataSet Implements IAccounts.glDefaultsLoad
        Return GLAccDB.DefaultsLoad(UserID, UserS)
    End Function

    ''' <summary>
    ''' The account code arrives as a String, and the DataTable holds whatever GLAccDB finds for it.
    ''' Deciding whether the code is acceptable is left to the caller, by reading that table.
    ''' </summary>
    Public Function glDefaultVerify(glDefaultAccount As String, UserID As Integer, UserS As String) As DataTable Implements IAccounts.glDefaultVerify
        Return GLAccDB.DefaultVerify(glDefaultAccount, UserID, UserS)
    End Function

    ''' <summary>
    ''' Takes no filter beyond the user pair, so any narrowing of the index happens inside
    ''' GLAccDB.AccountIndexLoad.
    ''' </summary>
    Public Function glAccountIndexLoad(UserID As Integer, UserS As String) As DataTable Implements IAccounts.glAccountIndexLoad
        Return GLAccDB.AccountIndexLoad(UserID, UserS)
    End Function

    ''' <summary>
    ''' One method serves several kinds of change. updateAction is forwarded as text and interpreted
    ''' in GLAccDB.AccountUpdate, together with TypeID and IsActive. The integer result is handed
    ''' back without any mapping.
    ''' </summary>
    Public Function glAccountUpdate(AccountID As Integer, AccountName As String, TypeID As Integer,
                                   Notes As String, updateAction As String, IsActive As Boolean,
                                   UserID As Integer, userS As String) As Integer Implements IAccounts.glAccountUpdate
        Return GLAccDB.AccountUpdate(AccountID, AccountName, TypeID, Notes, updateAction, IsActive, UserID, userS)

    End Function

    ''' <summary>
    ''' Gives the balance for a single AccountID as a DataTable rather than a scalar, exactly as
    ''' GLAccDB builds it.
    ''' </summary>
    Public Function glAccountBalance(AccountID As Integer,
                                   UserID As Integer, userS As String) As DataTable Implements IAccounts.glAccountBalance
        Return GLAccDB.AccountBalance(AccountID, UserID, userS)
    End Function

    ''' <summary>
    ''' Has no As clause, so the function's return type is Object and GLAccDB.DefaultUpdate's result
    ''' comes back without any conversion.
    ''' </summary>
    Public Function glDefaultUpdate(AccountID As Integer, TaskName As String,
                                   UserID As Integer, userS As String) Implements IAccounts.glDefaultUpdate
        Return GLAccDB.DefaultUpdate(AccountID, TaskName, UserID, userS)
    End Function

    ''' <summary>
    ''' Only the two dates of gl are used. GLAccdb here and GLAccDB elsewhere are the same
    ''' identifier, because Visual Basic names are not case-sensitive.
    ''' </summary>
    Public Function glAccountTransactions(AccountID As Integer, gl As glData,
                                UserID As Integer, userS As String) As DataSet Implements IAccounts.glAccountTransactions
        Return GLAccdb.AccountTransactionsLoad(AccountID, gl.fromDate, gl.tillDate, UserID, userS)
    End Function

    ''' <summary>
    ''' Starts a run of report methods that call accRptDB under varying capitalisation (accRptdb,
    ''' accrptDB, accRptDB). All of these name the same class. This one takes an account and no
    ''' period.
    ''' </summary>
    Public Function activitySummary3(AccountID As Integer, UserID As Integer, userS As String) As DataSet Implements IAccounts.activitySummary3
        Return accRptdb.activitySummary(AccountID, UserID, userS)
    End Function

    ''' <summary>
    ''' filter is a BankReports value that selects the kind of bank or card report inside accRptDB.
    ''' The period comes from gl's fromDate and tillDate.
    ''' </summary>
    Public Function rptBankCreditCardTransactions(filter As Enum1.BankReports, gl As glData, UserID As Integer, userS As String) As DataSet Implements IAccounts.rptBankCreditCardTransactions
        Return accRptDB.BankCreditCardTransactions(filter, gl.fromDate, gl.tillDate, UserID, userS)
    End Function

    ''' <summary>
    ''' Passes both AccountID and TypeID, together with the gl period, so the DataSet covers that
    ''' account and type combination as glStatus defines it.
    ''' </summary>
    Public Function glStatus(AccountID As Integer, TypeID As Integer, gl As glData, UserID As Integer, userS As String) As DataSet Implements IAccounts.glStatus
        Return accrptDB.glStatus(AccountID, TypeID, gl.fromDate, gl.tillDate, UserID, userS)
    End Function

    ''' <summary>
    ''' The call puts the dates first and TypeID after them, which follows glTypeStatus's parameter
    ''' order rather than this method's own.
    ''' </summary>
    Public Function loadglRpt2Yr(gl As glData, TypeID As Integer, UserID As Integer, userS As String) As DataSet Implements IAccounts.loadglRpt2Yr
        Return accrptDB.glTypeStatus(gl.fromDate, gl.tillDate, TypeID, UserID, userS)
    End Function

    ''' <summary>
    ''' Trend data for the gl period. rptType, OptionalAccountID and isWeek are forwarded unchanged,
    ''' so JournalTrends decides what a zero OptionalAccountID means.
    ''' </summary>
    Public Function jrTrendsload(gl As glData, rptType As String, OptionalAccountID As Integer, isWeek As Boolean, UserID As Integer, userS As String) As DataTable Implements IAccounts.jrTrendsload
        Return accrptDB.JournalTrends(gl.fromDate, gl.tillDate, rptType, OptionalAccountID, isWeek, UserID, userS)
    End Function

    ''' <summary>
    ''' Same shape as jrTrendsload, but narrowed by a BankReports value instead of a report-type
    ''' string and an account.
    ''' </summary>
    Public Function bankTrendsload(filter As Enum1.BankReports, gl As glData, isWeek As Boolean, UserID As Integer, userS As String) As DataTable Implements IAccounts.bankTrendsload
        Return accrptDB.BankTrends(filter, gl.fromDate, gl.tillDate, isWeek, UserID, userS)
    End Function



    ''' <summary>
    ''' rptType is a String that glEOYSheet interprets; only the two gl dates go with it.
    ''' </summary>
    Public Function glEOYSheet(rptType As String, gl As glData, UserID As Integer, userS As String) As DataSet Implements IAccounts.glEOYSheet
        Return accRptDB.glEOYSheet(rptType, gl.fromDate, gl.tillDate, UserID, userS)
    End Function

    ''' <summary>
    ''' Tax-location summary for the period, narrowed by SourceID and ledger. Both are integers
    ''' forwarded without checks.
    ''' </summary>
    Public Function rpTaxLocationsSummary(gl As glData, SourceID As Integer, ledger As Integer, UserID As Integer, userS As String) As DataTable Implements IAccounts.rpTaxLocationsSummary
        Return accrptDB.rpTaxLocationsSummary(gl.fromDate, gl.tillDate, SourceID, ledger, UserID, userS)
    End Function

    ''' <summary>
    ''' rptBD and rptTxDetail below follow the same pattern: unpack the period and forward.
    ''' InputOutput in rptTxDetail is an integer selector passed straight through.
    ''' </summary>
    Public Function rptBD(gl As glData, UserID As Integer, userS As String) As DataSet Implements IAccounts.rptBD
        Return accrptDB.rptBD(gl.fromDate, gl.tillDate, UserID, userS)
    End Function

    Public Function rptTxDetail(gl As glData, InputOutput As Integer, UserID As Integer, userS As String) As DataTable Implements IAccounts.rptTxDetail
        Return accrptDB.rptTxDetail(gl.fromDate, gl.tillDate, InputOutput, UserID, userS)
    End Function

    ''' <summary>
    ''' tradingPreview and trialBalSheetLedgerPost1 take no period at all, so any range they cover
    ''' is fixed inside accRptDB.
    ''' </summary>
    Public Function tradingPreview(UserID As Integer, userS As String) As DataSet Implements IAccounts.tradingPreview
        Return accrptDB.tradingPreviewLoad(UserID, userS)
    End Function

    Public Function trialBalSheetLedgerPost1(UserID As Integer, userS As String) As DataSet Implements IAccounts.trialBalSheetLedgerPost1
        Return accRptDB.trialBalSheetLedgerPost(UserID, userS)
    End Function

    ''' <summary>
    ''' The PL and SL variants differ only in the accRptDB method they call. Both take an AccountID
    ''' and return a DataSet.
    ''' </summary>
    Public Function activitySummaryPL(AccountID As Integer, UserID As Integer, userS As String) As DataSet Implements IAccounts.activitySummaryPL
        Return accRptDB.activitySummaryPL(AccountID, UserID, userS)
    End Function

    Public Function activitySummarySL(AccountID As Integer, UserID As Integer, userS As String) As DataSet Implements IAccounts.activitySummarySL
        Return accRptDB.activitySummarySL(AccountID, UserID, userS)
    End Function

    ''' <summary>
    ''' Unlike the other reports here, fromDate arrives as a plain Date and ledger as a String. A
    ''' single Decimal comes back instead of a table.
    ''' </summary>
    Public Function loadPreviousBalance(ledger As String, fromDate As Date, AccountID As Integer, UserID As Integer, userS As String) As Decimal Implements IAccounts.loadPreviousBalance
        Return accRptDB.loadPreviousBalance(ledger, fromDate, AccountID, UserID, userS)
    End Function

    ''' <summary>
    ''' The general journal index is read through cjDB. JournalFilter is an integer forwarded
    ''' unchanged after the gl dates.
    ''' </summary>
    Public Function gjIndex(gl As serviceDataContracts.glData, JournalFilter As Integer, UserID As Integer, userS As String) As DataTable Implements IAccountsJ.gjIndex
        Return cjDB.loadJournalIndex(gl.fromDate, gl.tillDate, JournalFilter, UserID, userS)
    End Function

    ''' <summary>
    ''' Returns the lines of one InvoiceID. Ledger is a String here, while rjJournalLoad and
    ''' rjItemsLoad below take their ledger as an Integer.
    ''' </summary>
    Public Function sjloadInvoiceLines(InvoiceID As Integer, Ledger As String, UserID As Integer, userS As String) As DataSet Implements IAccountsJ.sjloadInvoiceLines
        Return sjDB.InvoiceLinesLoad(InvoiceID, Ledger, UserID, userS)
    End Function

    ''' <summary>
    ''' Both postfilterID and AlternateInvoiceNo are forwarded. sjDB.JournalLoad decides which of
    ''' them narrows the result.
    ''' </summary>
    Public Function sjJournalLoad(gl As glData, postfilterID As Integer, AlternateInvoiceNo As String, UserID As Integer, userS As String) As DataTable Implements IAccountsJ.sjJournalLoad
        Return sjDB.JournalLoad(gl.fromDate, gl.tillDate, postfilterID, AlternateInvoiceNo, UserID, userS)
    End Function

    ''' <summary>
    ''' ShowFromLastZeroBalance is an Integer flag forwarded to sjDB.loadLedgerLog along with the gl
    ''' period.
    ''' </summary>
    Public Function sjloadStatement(AccountID As Integer, gl As serviceDataContracts.glData, ShowFromLastZeroBalance As Integer, UserID As Integer, userS As String) As DataSet Implements IAccountsJ.sjloadStatement
        Return sjDB.loadLedgerLog(AccountID, gl.fromDate, gl.tillDate, ShowFromLastZeroBalance, UserID, userS)
    End Function

    ''' <summary>
    ''' Lists shipping references for one IssueID. sjloadShippingRefDetails below drills into a
    ''' single RefID, using account, status, order-type and address filters.
    ''' </summary>
    Public Function sjloadShippingRefs(IssueID As Integer, UserID As Integer, userS As String) As DataTable Implements IAccountsJ.sjloadShippingRefs
        Return sjDB.loadShippingRefs(IssueID, UserID, userS)
    End Function

    Public Function sjloadShippingRefDetails(RefID As Integer, AccountID As Integer, StatusID As Integer, OrderTypeID As Integer, AddressID As Integer, UserID As Integer, userS As String) As DataSet Implements IAccountsJ.sjloadShippingRefDetails
        Return sjDB.loadShippingRefDetails(RefID, AccountID, StatusID, OrderTypeID, AddressID, UserID, userS)
    End Function

    ''' <summary>
    ''' tilldays is a count of days forwarded as an integer. pjloadOsInvoices below has the same
    ''' signature but calls pjDB.
    ''' </summary>
    Public Function sjloadOsInvoices(AccountID As Integer, tilldays As Integer, UserID As Integer, userS As String) As DataSet Implements IAccountsJ.sjloadOsInvoices
        Return sjDB.osInvoicesLoad(AccountID, tilldays, UserID, userS)
    End Function

    ''' <summary>
    ''' rptType is an Integer here, unlike the String report types used by most ledger reports in
    ''' this class.
    ''' </summary>
    Public Function sjloadOSAccounts(rptType As Integer, UserID As Integer, userS As String) As DataTable Implements IAccountsJ.sjloadOSAccounts
        Return sjDB.OutstandingAccountsIndex(rptType, UserID, userS)
    End Function

    ''' <summary>
    ''' BankAccountID and AlternateByInvoiceIDOnly come before the dates in the call, matching
    ''' InvoicesPaymentsLoad's order. Ledger is passed last, as a String.
    ''' </summary>
    Public Function sjloadInvoicesPayments(BankAccountID As Integer, AlternateByInvoiceIDOnly As Integer, gl As serviceDataContracts.glData, Ledger As String, UserID As Integer, userS As String) As DataSet Implements IAccountsJ.sjloadInvoicesPayments
        Return sjDB.InvoicesPaymentsLoad(BankAccountID, AlternateByInvoiceIDOnly, gl.fromDate, gl.tillDate, Ledger, UserID, userS)
    End Function

    ''' <summary>
    ''' Sends the DataTable of lines and the IssueID to sjDB together with the new AccountID. The
    ''' pjDB counterpart below takes no IssueID.
    ''' </summary>
    Public Function sjChangeAccountBeforeInvoicing(dt As DataTable, IssueID As Integer, AccountID As Integer, UserID As Integer, userS As String) As Integer Implements IAccountsJ.sjChangeAccountBeforeInvoicing
        Return sjDB.changeAccountBeforeInvoicing(dt, IssueID, AccountID, UserID, userS)
    End Function

    Public Function rjJournalLoad(gl As glData, postfilterID As Integer, AlternateInvoiceNo As String, Ledger As Integer, UserID As Integer, userS As String) As DataTable Implements IAccountsJ.rjJournalLoad
        Return rjDB.JournalLoad(gl.fromDate, gl.tillDate, postfilterID, AlternateInvoiceNo, Ledger, UserID, userS)
    End Function

    Public Function rjgetreturnID(Ledger As String, CompanyID As Integer, UserID As Integer, userS As String) As String Implements IAccountsJ.rjgetreturnID
        Return rjDB.getreturnID(Ledger, CompanyID, UserID, userS)
    End Function

    ''' <summary>
    ''' Lists the returns available to an account. rjLoadAvailableReturnsRecordUpdate below then
    ''' changes one of them by TransactionID, with updateAction given as text.
    ''' </summary>
    Public Function rjLoadAvailableReturnsForInvoicePayment(AccountID As Integer, Ledger As Integer, UserID As Integer, userS As String) As DataTable Implements IAccountsJ.rjLoadAvailableReturnsForInvoicePayment
        Return rjDB.rjLoadAvailableReturnsForInvoicePayment(AccountID, Ledger, UserID, userS)
    End Function

    Public Function rjLoadAvailableReturnsRecordUpdate(TransactionID As Integer, Ledger As Integer, updateAction As String,
                                                       UserID As Integer, userS As String) As Integer Implements IAccountsJ.rjLoadAvailableReturnsRecordUpdate
        Return rjDB.rjLoadAvailableReturnsRecordUpdate(TransactionID, Ledger, updateAction, UserID, userS)
    End Function

    ''' <summary>
    ''' Count is a Boolean forwarded after LedgerID. AccountID and the gl period narrow the item
    ''' list.
    ''' </summary>
    Public Function rjItemsLoad(AccountID As Integer, gl As glData, LedgerID As Integer, Count As Boolean, UserID As Integer, userS As String) As DataTable Implements IAccountsJ.rjItemsLoad
        Return rjDB.ItemsLoad(AccountID, gl.fromDate, gl.tillDate, LedgerID, Count, UserID, userS)
    End Function

    Public Function rjNoteJrCopyLoad(NoteID As Integer, LedgerID As Integer, UserID As Integer, userS As String) As DataSet Implements IAccountsJ.rjNoteJrCopyLoad
        Return rjDB.NoteJrCopyLoad(NoteID, LedgerID, UserID, userS)
    End Function

    ''' <summary>
    ''' Same argument pattern as sjJournalLoad but served by pjDB, and without the Integer Ledger
    ''' that rjJournalLoad adds.
    ''' </summary>
    Public Function pjJournalLoad(gl As glData, postfilterID As Integer, AlternateInvoiceNo As String, UserID As Integer, userS As String) As DataTable Implements IAccountsJ.pjJournalLoad
        Return pjDB.JournalLoad(gl.fromDate, gl.tillDate, postfilterID, AlternateInvoiceNo, UserID, userS)
    End Function

    Public Function pjChangeAccountBeforeInvoicing(dt As DataTable, AccountID As Integer, UserID As Integer, userS As String) As Integer Implements IAccountsJ.pjChangeAccountBeforeInvoicing
        Return pjDB.changeAccountBeforeInvoicing(dt, AccountID, UserID, userS)
    End Function

    ''' <summary>
    ''' dsLine is the last filter before the user pair. The DataTable is whatever pjDB.loadDelivery
    ''' returns for that account, address and ship method.
    ''' </summary>
    Public Function pjloadDeliveryDetails(AccountID As Integer, AddressID As Integer, ShipMethodID As Integer, dsLine As Integer, UserID As Integer, userS As String) As DataTable Implements IAccountsJ.pjloadDeliveryDetails
        Return pjDB.loadDelivery(AccountID, AddressID, ShipMethodID, dsLine, UserID, userS)
    End Function

    Public Function pjloadOsInvoices(AccountID As Integer, tillDays As Integer, UserID As Integer, userS As String) As DataSet Implements IAccountsJ.pjloadOsInvoices
        Return pjDB.osInvoicesLoad(AccountID, tillDays, UserID, userS)
    End Function

    ''' <summary>
    ''' Served by loadLedgerLogSu, a different pjDB method name from the loadLedgerLog used by
    ''' sjloadStatement, but with the same argument shape.
    ''' </summary>
    Public Function pjloadStatement(AccountID As Integer, gl As serviceDataContracts.glData, ShowFromLastZeroBalance As Integer, UserID As Integer, userS As String) As DataSet Implements IAccountsJ.pjloadStatement
        Return pjDB.loadLedgerLogSu(AccountID, gl.fromDate, gl.tillDate, ShowFromLastZeroBalance, UserID, userS)
    End Function

    Public Function pjOutstandingAccountsIndex(UserID As Integer, userS As String) As DataTable Implements IAccountsJ.pjOutstandingAccountsIndex
        Return pjDB.OutstandingAccountsIndex(UserID, userS)
    End Function

    ''' <summary>
    ''' OptionalDirectAccountID is the only filter. pjDB decides how a zero value is treated.
    ''' </summary>
    Public Function pjAccountsNotInvoiced(OptionalDirectAccountID As Integer, UserID As Integer, userS As String) As DataTable Implements IAccountsJ.pjAccountsNotInvoiced
        Return pjDB.AccountsNotInvoiced(OptionalDirectAccountID, UserID, userS)
    End Function

    ''' <summary>
    ''' pjDB.InvoiceValidate performs the uniqueness test. This method only returns the resulting
    ''' DataTable, so the caller must inspect its rows.
    ''' </summary>
    Public Function pjVerifyInvoiceUnique(InvoiceNo As String, UserID As Integer, userS As String) As DataTable Implements IAccountsJ.pjVerifyInvoiceUnique
        Return pjDB.InvoiceValidate(InvoiceNo, UserID, userS)
    End Function

    ''' <summary>
    ''' The glData here is named sAd. Only its two dates go to cjDB.loadCJR, along with the bank ID.
    ''' </summary>
    Public Function cjTrnsLoad(BankID As Integer, sAd As serviceDataContracts.glData, UserID As Integer, userS As String) As DataTable Implements IAccountsJ.cjTrnsLoad
        Return cjDB.loadCJR(BankID, sAd.fromDate, sAd.tillDate, UserID, userS)
    End Function

    ''' <summary>
    ''' includePL and includeSL are forwarded as flags with a Long JournalNo. gjIndex above reads
    ''' its index through the same cjDB class.
    ''' </summary>
    Public Function gjTrnsLoad(includePL As Boolean, includeSL As Boolean, JournalNo As Long, sAd As serviceDataContracts.glData,
                               UserID As Integer, userS As String) As DataSet Implements IAccountsJ.gjTrnsLoad
        Return cjDB.loadGJR(includePL, includeSL, JournalNo, sAd.fromDate, sAd.tillDate, UserID, userS)
    End Function


    ''' <summary>
    ''' Bulk form: cjDB handles every row of dt in one call. MarkAsReconciled below works on a
    ''' single TransactionID with its Matched flag.
    ''' </summary>
    Public Function BankMarkAsReconciled(dt As DataTable, UserID As Integer, userS As String) As Integer Implements IAccountsJ.BankMarkAsReconciled
        Return cjDB.BankMarkAsReconciled(dt, UserID, userS)
    End Function

    Public Function MarkAsReconciled(TransactionID As Long, Matched As Boolean, UserID As Integer, userS As String) As Integer Implements IAccountsJ.MarkAsReconciled
        Return cjDB.MarkAsReconciled(TransactionID, Matched, UserID, userS)
    End Function

    ''' <summary>
    ''' Posts a returns journal inside one TransactionsDB transaction. The DataSet must have tables
    ''' named Table1, Table2, Tax and InvoicePayments, because each is read by name; Table1 row 0
    ''' supplies InvoiceNo. Return codes: 1 user rejected, 9 payment validation refused, 12 ledger
    ''' record failed, 13 journal record failed, 14 tax insert failed, 16 payment post failed, 29
    ''' item insert failed, 33 commit failed, 99 success. Every early return leaves
    ''' commitTransaction uncalled.
    ''' </summary>
    Public Function postRJJournal(ds As DataSet,
                                 DatePosted As Date,
                                 Ledger As Integer,
                                 AccountID As Integer,
                                 UserID As Integer, userS As String) As Integer Implements IAccountsJ.postRJJournal
        ' A new TransactionsDB for each call. Validation, setTransaction, every insert and the
        ' final commit all run through this one instance.
        Dim dbConv = New TransactionsDB
        ' Validation happens before setTransaction, so a rejected user gets 1 without a
        ' transaction ever being opened.
        If dbConv.ValidateUser(UserID, userS) = False Then Return 1

        ' After this point, any exit before commitTransaction leaves the transaction uncommitted.
        ' The returned code is the only sign of which step stopped the post.
        dbConv.setTransaction()

        ' When InvoicePayments has no rows, the whole payment block is skipped: no validation runs
        ' and no EXT row is adjusted.
        If ds.Tables("InvoicePayments").Rows.Count > 0 Then
            ' jrTranslate maps the numeric Ledger to the value the payment routines take;
            ' postPJJournal and postSJJournal pass the literals "pj" and "sj" in that position. X
            ' is later used as an amount, and -1 is the refusal signal.
            Dim X As Decimal = dbConv.rjPayInvoicesValidate(ds.Tables("InvoicePayments"), dbConv.jrTranslate(Ledger))
            ' A refusal stops the post with 9 before any ledger, journal, tax or item record is
            ' written.
            If X = -1 Then Return 9
            ' Only the first Table1 row whose JournalName is "EXT" is changed. Exit For ends the
            ' scan, and if no row matches, Table1 is left as it was.
            For i = 0 To ds.Tables("Table1").Rows.Count - 1
                If ds.Tables("Table1").Rows(i)("JournalName").ToString = "EXT" Then
                    ' Remaining is reduced by X converted with that row's own ConversionRate. For
                    ' example, Remaining 100, X 20 and ConversionRate 1.5 give 100 - 30 = 70. The
                    ' reduced figure is already in Table1 when the table is handed to
                    ' insertPersonalLedgerRecord.
                    ds.Tables("Table1").Rows(i)("Remaining") = ds.Tables("Table1").Rows(i)("Remaining") - (X * ds.Tables("Table1").Rows(i)("ConversionRate"))
                    Exit For
                End If
            Next
        End If


        ' Passes 0 as the journal number; this path never asks getJournalReference for one, unlike
        ' postLedgerRecords. A returned ID of zero is treated as failure.
        Dim invoiceID = dbConv.insertPersonalLedgerRecord(ds.Tables("Table1"), DatePosted, 0)
        If invoiceID = 0 Then Return 12
        ' The journal record is linked to the new ledger ID. Its own ID, RejectID, is what the Tax
        ' rows and the item insert are tied to below.
        Dim RejectID = dbConv.insertJournalRecord(invoiceID, ds.Tables("Table1"), DatePosted)
        If RejectID = 0 Then Return 13

        ' Every Tax row gets RejectID in its InvoiceID column, overwriting any value it carried,
        ' before the tax insert reads the table.
        For i = 0 To ds.Tables("Tax").Rows.Count - 1
            ds.Tables("Tax").Rows(i)("InvoiceID") = RejectID
        Next
        ' AcceptChanges commits the pending edits in every table of the DataSet, including the
        ' Remaining change and the InvoiceID stamps, so those rows become Unchanged before the
        ' tables are handed on.
        ds.AcceptChanges()

        ' The first argument is the ledger ID (invoiceID), while the rows themselves now hold
        ' RejectID. The third argument, 0, is the position where the ledger-posting methods pass
        ' their journal number.
        If dbConv.taxCodesTrnInsert(invoiceID, ds.Tables("Tax"), 0, AccountID) = False Then Return 14

        ' Runs even when InvoicePayments is empty. Whether an empty table counts as success is
        ' decided inside PostInvoiceBankPayment.
        If dbConv.PostInvoiceBankPayment(ds.Tables("InvoicePayments"), dbConv.jrTranslate(Ledger), 0, AccountID) = False Then Return 16

        ' Returned items are recorded as InventoryTrnTypes.Returns against RejectID. The invoice
        ' number is read from Table1 row 0, so Table1 must have at least one row.
        If dbConv.rjItemsInsert(ds.Tables("Table2"), AccountID, Ledger, Enum2.InventoryTrnTypes.Returns, RejectID, ds.Tables("Table1").Rows(0)("InvoiceNo"), UserID) = False Then Return 29

        If dbConv.commitTransaction() = False Then Return 33
        ' 99 is the success code of the invoice-style posts (RJ, PJ and SJ). The ledger posts
        ' below return a negated journal number instead.
        Return 99


    End Function


    ''' <summary>
    ''' Posts a purchase invoice in one transaction, in this order: ledger record, journal record,
    ''' tax, receiving update, payments, then commit. It uses Table1, Table2, Tax and
    ''' InvoicePayments. Codes: 1 user rejected, 12 ledger record, 13 journal record, 14 tax, 15
    ''' receiving update, 16 payment post, 33 commit, 99 success.
    ''' </summary>
    Public Function postPJJournal(ds As DataSet,
                             DatePosted As Date,
                             ShipMethodID As Integer,
                             AccountID As Integer,
                             UserID As Integer, userS As String) As Integer Implements IAccountsJ.postPJJournal
        Dim dbConv = New TransactionsDB

        ' User validation comes first, so a rejected call returns 1 before setTransaction runs.
        If dbConv.ValidateUser(UserID, userS) = False Then Return 1
        dbConv.setTransaction()

        ' Read from Table1 row 0 once, before any insert, and used as the single rate for all of
        ' Table2. CDec throws on DBNull or non-numeric values, and an empty Table1 throws here
        ' after the transaction has been opened.
        Dim ConversionRate = CDec(ds.Tables("Table1").Rows(0)("ConversionRate"))
        Dim invoiceID, PJID As Integer

        invoiceID = dbConv.insertPersonalLedgerRecord(ds.Tables("Table1"), DatePosted, 0)
        If invoiceID = 0 Then Return 12
        ' PJID, the journal record's ID, is the key stamped onto both the Tax rows and the
        ' InvoicePayments rows; invoiceID is used only for the tax insert call.
        PJID = dbConv.insertJournalRecord(invoiceID, ds.Tables("Table1"), DatePosted)
        If PJID = 0 Then Return 13
        For i = 0 To ds.Tables("Tax").Rows.Count - 1
            ds.Tables("Tax").Rows(i)("InvoiceID") = PJID
        Next
        ' Commits the Tax stamps and any other pending row edits in the DataSet before the tax
        ' insert.
        ds.AcceptChanges()

        If dbConv.taxCodesTrnInsert(invoiceID, ds.Tables("Tax"), 0, AccountID) = False Then Return 14
        ' updateReceiving takes the purchase lines in Table2, along with the journal ID, the ship
        ' method, the supplier account and the rate read from row 0. ShipMethodID is used nowhere
        ' else in this method. Failure returns 15.
        If dbConv.updateReceiving(ds.Tables("Table2"), PJID, ShipMethodID, AccountID, ConversionRate) = False Then Return 15

        ' Payment rows get PJID only after the receiving update has succeeded, just before
        ' PostInvoiceBankPayment reads them. The literal "pj" takes the place of jrTranslate here.
        For i = 0 To ds.Tables("InvoicePayments").Rows.Count - 1
            ds.Tables("InvoicePayments").Rows(i)("InvoiceID") = PJID
        Next

        If dbConv.PostInvoiceBankPayment(ds.Tables("InvoicePayments"), "pj", 0, AccountID) = False Then Return 16
        If dbConv.commitTransaction() = False Then Return 33
        Return 99
    End Function

    ''' <summary>
    ''' Posts a sales invoice in one transaction. It follows the same sequence as postPJJournal, but
    ''' first runs a prepayment check (code 11), and the lines step uses sjLinesUpdate with an extra
    ''' ShipRef table. Codes: 1, 11, 12, 13, 14, 15, 16, 33, or 99 on success.
    ''' </summary>
    Public Function postSJJournal(ds As DataSet, DatePosted As Date, AccountID As Integer, UserID As Integer, userS As String) As Integer Implements IAccountsJ.postSJJournal

        Dim dbConv = New TransactionsDB

        ' Validation comes before setTransaction, so 1 is returned without opening a transaction.
        If dbConv.ValidateUser(UserID, userS) = False Then Return 1
        dbConv.setTransaction()

        ' Only the exact value 11 stops the post; any other result continues. The check runs after
        ' setTransaction, before any ledger record exists.
        If dbConv.validateInvoicePrePayments(ds.Tables("InvoicePayments"), "sj") = 11 Then Return 11
        ' Taken from Table1 row 0 and used as the single conversion rate for every line in Table2.
        ' CDec throws if the value is DBNull.
        Dim ConversionRate = CDec(ds.Tables("Table1").Rows(0)("ConversionRate"))
        Dim invoiceID, SJID As Integer

        invoiceID = dbConv.insertPersonalLedgerRecord(ds.Tables("Table1"), DatePosted, 0)
        If invoiceID = 0 Then Return 12
        ' SJID links the Tax rows and the InvoicePayments rows to this journal record; invoiceID
        ' only feeds the tax insert call.
        SJID = dbConv.insertJournalRecord(invoiceID, ds.Tables("Table1"), DatePosted)
        If SJID = 0 Then Return 13
        For i = 0 To ds.Tables("Tax").Rows.Count - 1
            ds.Tables("Tax").Rows(i)("InvoiceID") = SJID
        Next
        ' Commits the InvoiceID stamps on the Tax rows before the tax table is handed to
        ' taxCodesTrnInsert.
        ds.AcceptChanges()

        If dbConv.taxCodesTrnInsert(invoiceID, ds.Tables("Tax"), 0, AccountID) = False Then Return 14
        ' sjLinesUpdate takes the sales lines and the ShipRef table together with SJID and the
        ' row-0 rate. ShipRef is read only on this sales path.
        If dbConv.sjLinesUpdate(ds.Tables("Table2"), ds.Tables("ShipRef"), SJID, ConversionRate) = False Then Return 15

        ' Payment rows are stamped with SJID only after the line update has succeeded, so a
        ' failure at 15 leaves them untouched.
        For i = 0 To ds.Tables("InvoicePayments").Rows.Count - 1
            ds.Tables("InvoicePayments").Rows(i)("InvoiceID") = SJID
        Next

        If dbConv.PostInvoiceBankPayment(ds.Tables("InvoicePayments"), "sj", 0, AccountID) = False Then Return 16

        If dbConv.commitTransaction() = False Then Return 33
        Return 99
    End Function

    ''' <summary>
    ''' Writes a batch of rows as GL records and then as a personal ledger record, both under one
    ''' journal number fetched for the category. Codes: 1 user rejected, 12 no journal number, any 0
    ''' to 98 code from the GL insert passed back unchanged, 0 when the ledger record or the commit
    ''' fails. Success returns the journal number negated.
    ''' </summary>
    Public Function postLedgerRecords(dt As DataTable,
                                      JrnlCategoryID As Integer,
                                      DatePosted As Date,
                                      UserID As Integer, userS As String) As Integer Implements IAccountsJ.postLedgerRecords


        Dim dbConv = New TransactionsDB

        If dbConv.ValidateUser(UserID, userS) = False Then Return 1

        dbConv.setTransaction()

        ' The journal number depends on the category and on row 0's AccountID, Reference and
        ' TrnTypeID. dt must have at least one row with those columns. A result of 0 means no
        ' number was issued.
        Dim JournalNo As Integer = dbConv.getJournalReference(JrnlCategoryID, dt.Rows(0)("AccountID"), dt.Rows(0)("Reference"), dt.Rows(0)("TrnTypeID"))
        If JournalNo = 0 Then Return 12
        Dim X = dbConv.insertGLLedgerRecords(dt, DatePosted, JournalNo)

        ' Codes 0 to 98 from insertGLLedgerRecords are returned as they are; any other value, such
        ' as 99, lets the post continue. For example, X = 7 returns 7, while X = 99 goes on. VB's
        ' And evaluates both sides, which gives the same result for these two comparisons.
        If 0 <= X And X < 99 Then Return X

        ' The same rows go into the personal ledger under the journal number just used for the GL
        ' records, so both sets share one journal.
        Dim LedgerRecordID = dbConv.insertPersonalLedgerRecord(dt, DatePosted, JournalNo)
        If LedgerRecordID = 0 Then Return 0

        If dbConv.commitTransaction() = False Then Return 0
        ' Negating the number keeps success apart from the positive codes returned on failure;
        ' journal 4521 comes back as -4521. A journal number of 0 cannot reach this line, because
        ' the zero check above returns 12 first.
        Return JournalNo * -1


    End Function


    ''' <summary>
    ''' Same sequence as postLedgerRecords, with Table1 playing the part of dt, followed by a tax
    ''' insert from the Tax table. A tax failure returns 14 and a commit failure returns 15;
    ''' postLedgerRecords returns 0 for a commit failure.
    ''' </summary>
    Public Function postLedgerRecordsPlusTaxJournal(ds As DataSet,
                                                    JrnlCategoryID As Integer,
                                                    DatePosted As Date, AccountID As Integer, CurrencyID As Integer, UserID As Integer,
                                                    userS As String) As Integer Implements IAccountsJ.postLedgerRecordsPlusTaxJournal
        Dim dbConv = New TransactionsDB

        If dbConv.ValidateUser(UserID, userS) = False Then Return 1
        dbConv.setTransaction()

        ' The category is the caller's; AccountID, Reference and TrnTypeID come from Table1 row 0,
        ' so an empty Table1 throws here after the transaction has been opened.
        Dim JournalNo As Integer = dbConv.getJournalReference(JrnlCategoryID, ds.Tables("Table1").Rows(0)("AccountID"), ds.Tables("Table1").Rows(0)("Reference"), ds.Tables("Table1").Rows(0)("TrnTypeID"))

        If JournalNo = 0 Then Return 12
        Dim X = dbConv.insertGLLedgerRecords(ds.Tables("Table1"), DatePosted, JournalNo)

        ' GL result codes 0 to 98 are passed back unchanged; anything else continues to the ledger
        ' record.
        If 0 <= X And X < 99 Then Return X


        Dim LedgerRecordID = dbConv.insertPersonalLedgerRecord(ds.Tables("Table1"), DatePosted, JournalNo)

        If LedgerRecordID = 0 Then Return 0


        ' Tax rows are tied to the journal number, with 0 in the first argument, where the
        ' invoice-posting methods pass a ledger ID.
        If dbConv.taxCodesTrnInsert(0, ds.Tables("Tax"), JournalNo, AccountID) = False Then Return 14
        If dbConv.commitTransaction() = False Then Return 15


        ' Success comes back as the negated journal number, the same convention as
        ' postLedgerRecords.
        Return JournalNo * -1


    End Function

    ''' <summary>
    ''' Has two modes, chosen by whether Table1 has rows. With no rows, it posts only the Table2
    ''' payments with journal number 0 and returns 98. Otherwise it fetches a journal number, posts
    ''' the payments, writes GL and ledger records from Table1 and tax from Table3, and returns the
    ''' negated journal number. Failure codes: 1, 12, 13, 14, 15, 33, or a 0 to 98 GL code.
    ''' </summary>
    Public Function postInvoiceBankPayment(sAd As DataSet, whatJournal As String, DatePosted As Date,
                                           BankAccountID As Integer, AccountID As Integer, UserID As Integer, userS As String) As Integer Implements IAccountsJ.postInvoiceBankPayment

        Dim dbConv = New TransactionsDB

        If dbConv.ValidateUser(UserID, userS) = False Then Return 1
        dbConv.setTransaction()
        ' Stays 0 on the payment-only path, and that 0 is what PostInvoiceBankPayment then
        ' receives as its journal number.
        Dim JournalNo = 0


        If sAd.Tables("Table1").Rows.Count > 0 Then
            ' Table1 row 0's Ledger value is passed where the other posts pass a journal category,
            ' and the reference is empty.
            JournalNo = dbConv.getJournalReference(sAd.Tables("Table1").Rows(0)("Ledger"), sAd.Tables("Table1").Rows(0)("AccountID"),
                                                "", sAd.Tables("Table1").Rows(0)("TrnTypeID"))
            If JournalNo = 0 Then Return 12

            ' Payments are posted before the GL and ledger records. If a later step fails, its
            ' code is returned after PostInvoiceBankPayment has already run inside the open
            ' transaction.
            If dbConv.PostInvoiceBankPayment(sAd.Tables("Table2"), whatJournal, JournalNo, AccountID) = False Then Return 13
        Else
            If dbConv.PostInvoiceBankPayment(sAd.Tables("Table2"), whatJournal, JournalNo, AccountID) = False Then Return 13

            If dbConv.commitTransaction() = False Then Return 33
            ' 98 marks success without a journal. A post that does write GL records returns a
            ' negative journal number instead.
            Return 98
        End If


        ' GL rows from Table1 are dated with the caller's DatePosted, under the journal number
        ' fetched above.
        Dim X = dbConv.insertGLLedgerRecords(sAd.Tables("Table1"), DatePosted, JournalNo)
        If 0 <= X And X < 99 Then Return X

        ' The personal ledger record uses the same Table1 rows and journal number. Its ID then
        ' keys the tax rows.
        Dim LedgerRecordID = dbConv.insertPersonalLedgerRecord(sAd.Tables("Table1"), DatePosted, JournalNo)

        If LedgerRecordID = 0 Then Return 14
        ' Tax rows from Table3 are linked to both the new ledger record ID and the journal number.
        If dbConv.taxCodesTrnInsert(LedgerRecordID, sAd.Tables("Table3"), JournalNo, AccountID) = False Then Return 15
        If 0 <= X And X < 99 Then Return X

        If dbConv.commitTransaction() = False Then Return 33
        Return JournalNo * -1

    End Function




    ''' <summary>
    ''' Transfers a summary into the GL. It fetches a journal number in the summary-transfer
    ''' category, marks the Table2 rows as posted under that number with JournalName, and then
    ''' writes Table1 as GL records. Codes: 1 user rejected, 12 no journal number, 0 when marking or
    ''' the commit fails, any 0 to 98 GL code, otherwise the negated journal number.
    ''' </summary>
    Public Function postandUpdateJournal(ds As DataSet,
                                         JournalName As String,
                                         DatePosted As Date, UserID As Integer, userS As String) As Integer Implements IAccountsJ.postandUpdateJournal


        ' Read before ValidateUser, so Table1 must have a row even for a call that will be
        ' rejected. Without an As clause these locals are Object and are passed on as they came
        ' from the row.
        Dim DebtorsAccountID = ds.Tables("Table1").Rows(0)("AccountID")
        Dim Reference = ds.Tables("Table1").Rows(0)("Reference")
        Dim dbConv As New TransactionsDB
        If dbConv.ValidateUser(UserID, userS) = False Then Return 1
        dbConv.setTransaction()

        ' The category and the transaction type are fixed here as summary-transfer values. In
        ' postLedgerRecords the caller chooses the category.
        Dim JournalNo As Integer = dbConv.getJournalReference(glJournalCategories.JournalSummaryTransfer,
                                                   DebtorsAccountID,
                                                   Reference,
                                                   glTrnTypes.SummaryTransfer)

        If JournalNo = 0 Then Return 12

        ' Table2 rows are flagged as posted under the journal number before the GL rows are
        ' written. A failure returns 0, the same value the GL check below forwards when the GL
        ' insert returns 0.
        If dbConv.UpdateasPosted(ds.Tables("Table2"), JournalNo, JournalName) = False _
            Then Return 0

        Dim X = dbConv.insertGLLedgerRecords(ds.Tables("Table1"), DatePosted, JournalNo)

        If 0 <= X And X < 99 _
        Then Return X

        If dbConv.commitTransaction() _
        = False Then Return 0
        Return JournalNo * -1

    End Function

    ''' <summary>
    ''' Moves cash payment rows into the ledger under one CustomerPayments journal. TrnTypeID and
    ''' Reference come from the parameters rather than from a row, so dt needs no particular first
    ''' row here. TransferCashPaymentsToLedger does all the writing. A result of 0 to 98 from it is
    ''' returned; otherwise the commit decides between 0 and the negated journal number.
    ''' </summary>
    Public Function postCashJournalEntry(dt As DataTable, BankAccountID As Integer,
                                         DebtorsAccountID As Integer,
                                         TrnTypeID As Integer,
                                         LogBankDetail As Boolean,
                                         Reference As String,
                                         UserID As Integer, userS As String) As Integer Implements IAccountsJ.postCashJournalEntry


        Dim dbConv = New TransactionsDB

        If dbConv.ValidateUser(UserID, userS) = False Then Return 1

        dbConv.setTransaction()

        Dim JournalNo As Integer = dbConv.getJournalReference(glJournalCategories.CustomerPayments, DebtorsAccountID, Reference, TrnTypeID)
        If JournalNo = 0 Then Return 12
        ' Receives the journal number fetched above together with every caller value: bank
        ' account, debtors account, transaction type, the LogBankDetail flag and the reference.
        Dim myReturnID = dbConv.TransferCashPaymentsToLedger(dt, BankAccountID, DebtorsAccountID, TrnTypeID, LogBankDetail, JournalNo, Reference)
        If 0 <= myReturnID And myReturnID < 99 Then Return myReturnID

        If dbConv.commitTransaction() = False Then Return 0
        Return JournalNo * -1


    End Function

    ''' <summary>
    ''' Writes voucher lines from Table2, then GL rows from Table1, under one GeneralJournal number
    ''' tagged SalesVoucher. Both steps pass back codes 0 to 98. A missing journal number returns 1,
    ''' the same code as a rejected user, and success is the negated journal number.
    ''' </summary>
    Public Function postSalesVouchersJournalEntry(ds As DataSet, SalesVoucherAccID As Integer, Reference As String,
                                                          UserID As Integer, userS As String) As Integer Implements IAccountsJ.postSalesVouchersJournalEntry
        Dim dbConv = New TransactionsDB

        If dbConv.ValidateUser(UserID, userS) = False Then Return 1

        dbConv.setTransaction()

        Dim JournalNo As Integer = dbConv.getJournalReference(glJournalCategories.GeneralJournal, SalesVoucherAccID, Reference, glTrnTypes.SalesVoucher)
        ' Returns 1 here, not the 12 used by most other posts, so a caller cannot tell this
        ' failure from a rejected user by the code alone.
        If JournalNo = 0 Then Return 1
        Dim myReturnID = dbConv.TransferSalesVouchersToLedger(ds.Tables("Table2"), JournalNo)
        If 0 <= myReturnID And myReturnID < 99 Then Return myReturnID
        ' GL rows are dated Now, the local clock at this moment, because the method takes no
        ' posting date. myReturnID is reused for the second result.
        myReturnID = dbConv.insertGLLedgerRecords(ds.Tables("Table1"), Now, JournalNo)
        If 0 <= myReturnID And myReturnID < 99 Then Return myReturnID

        If dbConv.commitTransaction() = False Then Return 0
        Return JournalNo * -1

    End Function

    ''' <summary>
    ''' Same shape as postSalesVouchersJournalEntry, but the Table2 rows go through
    ''' TransferSalesDiscountsToLedger. The journal is also tagged glTrnTypes.SalesVoucher. A
    ''' missing journal number likewise returns 1, and GL rows are dated Now.
    ''' </summary>
    Public Function postSalesDiscountsJournalEntry(ds As DataSet, SalesdiscountAccID As Integer, Reference As String, UserID As Integer, userS As String) As Integer Implements IAccountsJ.postSalesDiscountsJournalEntry
        Dim dbConv = New TransactionsDB
        If dbConv.ValidateUser(UserID, userS) = False Then Return 1
        dbConv.setTransaction()

        Dim JournalNo As Integer = dbConv.getJournalReference(glJournalCategories.GeneralJournal, SalesdiscountAccID, Reference, glTrnTypes.SalesVoucher)
        If JournalNo = 0 Then Return 1
        Dim myReturnID = dbConv.TransferSalesDiscountsToLedger(ds.Tables("Table2"), JournalNo)
        If 0 <= myReturnID And myReturnID < 99 Then Return myReturnID
        myReturnID = dbConv.insertGLLedgerRecords(ds.Tables("Table1"), Now, JournalNo)
        If 0 <= myReturnID And myReturnID < 99 Then Return myReturnID

        If dbConv.commitTransaction() = False Then Return 0
        Return JournalNo * -1
    End Function

    ''' <summary>
    ''' Updates the refund first, through RefundPaymentUpdate1 with jr and refundID. It then fetches
    ''' a journal number from Table1 row 0's Ledger, AccountID and TrnTypeID, writes GL and personal
    ''' ledger rows dated Now, and commits. Codes 0 to 98 from the refund update or the GL insert
    ''' are returned; 12, 0 and 33 mark the later failures; success is the negated journal number.
    ''' </summary>
    Public Function postAccountRefunds(ds As DataSet, jr As journalName, refundID As Integer, UserID As Integer, userS As String) As Integer Implements IAccountsJ.postAccountRefunds
        Dim dbConv = New TransactionsDB
        If dbConv.ValidateUser(UserID, userS) = False Then Return 1
        dbConv.setTransaction()

        ' Runs before any journal number exists, so the refund update cannot carry JournalNo. A
        ' code from it stops the post before Table1 is read.
        Dim myReturnID = dbConv.RefundPaymentUpdate1(jr, refundID)
        If 0 <= myReturnID And myReturnID < 99 Then Return myReturnID

        Dim JournalNo As Integer = dbConv.getJournalReference(ds.Tables("Table1").Rows(0)("Ledger"), ds.Tables("Table1").Rows(0)("AccountID"),
                                            "", ds.Tables("Table1").Rows(0)("TrnTypeID"))

        If JournalNo = 0 Then Return 12
        myReturnID = dbConv.insertGLLedgerRecords(ds.Tables("Table1"), Now, JournalNo)
        If 0 <= myReturnID And myReturnID < 99 Then Return myReturnID

        Dim LedgerRecordID = dbConv.insertPersonalLedgerRecord(ds.Tables("Table1"), Now, JournalNo)
        If LedgerRecordID = 0 Then Return 0
        If dbConv.commitTransaction() = False Then Return 33
        Return JournalNo * -1
    End Function

    ''' <summary>
    ''' Start of the ICompany template members, all served by cpDB: getting a template number,
    ''' listing, inserting, loading, deleting and renaming templates.
    ''' </summary>
    Public Function TransactionsTemplateID(Template As Integer, UserID As Integer, userS As String) As Integer Implements ICompany.TransactionsTemplateID
        Return cpDB.getTemplateNo(Template, UserID, userS)
    End Function

    Public Function TransactionsTemplateIndex(TemplateType As Integer, UserID As Integer, userS As String) As DataTable Implements ICompany.TransactionsTemplateIndex
        Return cpDB.loadTemplateIndex(TemplateType, UserID, userS)
    End Function

    ''' <summary>
    ''' TemplateData is unwrapped here: only its dt member reaches cpDB.TemplateInsert, along with
    ''' the template type, name and transID.
    ''' </summary>
    Public Function TransactionsTemplateInsert(TemplateTypeID As Integer, dt As serviceDataContracts.TemplateData, tempName As String,
                                                   transID As Integer, UserID As Integer, userS As String) As Integer Implements ICompany.TransactionsTemplateInsert
        Return cpDB.TemplateInsert(TemplateTypeID, dt.dt, tempName, transID, UserID, userS)
    End Function

    Public Function TransactionsTemplateLoad(TemplateTypeID As Integer, TransactionID As Integer, UserID As Integer, userS As String) As DataTable Implements ICompany.TransactionsTemplateLoad
        Return cpDB.loadTemplate(TemplateTypeID, TransactionID, UserID, userS)
    End Function

    ''' <summary>
    ''' The row is selected by TransactionID and TypeID together, so a delete needs both.
    ''' </summary>
    Public Function TransactionsTemplateDelete(TransactionID As Integer, TypeID As Integer, UserID As Integer, userS As String) As Integer Implements ICompany.TransactionsTemplateDelete
        Return cpDB.deleteTemplate(TransactionID, TypeID, UserID, userS)
    End Function

    Public Function TemplateUpdate(TransactionID As Integer, TemplateName As String, UserID As Integer, userS As String) As Integer Implements ICompany.TemplateUpdate
        Return cpDB.updateTemplate(TransactionID, TemplateName, UserID, userS)
    End Function
    ''' <summary>
    ''' Takes only CountAssociations; no user pair is part of this interface member.
    ''' </summary>
    Public Function getAttributesCU(ByVal CountAssociations As Boolean) As DataSet Implements ICompany.getAttributesCU
        Return cuAdminDB.attributes(CountAssociations)
    End Function
    ''' <summary>
    ''' UserID and userS come first in this signature and are passed in that order to
    ''' AdminDB.attribInsert. Value is a Decimal here, while updateTypeAttribute takes Value as a
    ''' String.
    ''' </summary>
    Public Function attribInsert(UserID As Integer, userS As String, CodeDescription As String, tableName As String, Value As Decimal, Code As String) As Integer Implements ICompany.attribInsert
        Return AdminDB.attribInsert(UserID, userS, CodeDescription, tableName, Value, Code)
    End Function

    ''' <summary>
    ''' The editable and non-editable inventory attribute sets are read by two separate InvBsDB
    ''' methods. Only the editable one takes CountAssociations.
    ''' </summary>
    Public Function loadInventoryAttributesEditable(CountAssociations As Boolean) As DataSet Implements ICompany.loadInventoryAttributesEditable
        Return InvBsDB.loadAttributesEditable(CountAssociations)
    End Function

    Public Function loadInventoryAttributesNonEditable() As DataSet Implements ICompany.loadInventoryAttributesNonEditable
        Return InvBsDB.loadAttributesNonEditable()
    End Function
    ''' <summary>
    ''' Supplier attributes come from suAdminDB; the customer set is read by getAttributesCU from
    ''' cuAdminDB.
    ''' </summary>
    Public Function loadSuppAttributes(UserID As Integer, userS As String) As DataSet Implements ICompany.loadSuppAttributes
        Return suAdminDB.loadAttributes(UserID, userS)
    End Function


    Public Function oeAttributesload(ByVal CountAssociations As Boolean) As DataSet Implements ICompany.oeAttributesload
        Return oeDB.oeAttributes(CountAssociations)
    End Function

    Public Function AppLabelsLoad(UserID As Integer, userS As String) As DataSet Implements ICompany.AppLabelsLoad
        Return AdminDB.loadAppLabels(UserID, userS)
    End Function

    ''' <summary>
    ''' Removes and updates attributes by AttributeTypeID plus the Attribute text, both through
    ''' AdminDB.
    ''' </summary>
    Public Function removeTypeAttribute(AttributeTypeID As Integer, Attribute As String, UserID As Integer, userS As String) As Integer Implements ICompany.removeTypeAttribute
        Return AdminDB.attribDel(AttributeTypeID, Attribute, UserID, userS)
    End Function

    Public Function updateTypeAttribute(AttributeTypeID As Integer, Attribute As String, Description As String, Value As String, Code As String, UserID As Integer, userS As String) As Integer Implements ICompany.updateTypeAttribute
        Return AdminDB.attribUpdate(AttributeTypeID, Attribute, Description, Value, Code, UserID, userS)
    End Function


    ''' <summary>
    ''' The kind of change is an Enum2.UpdateAction value here, not the updateAction string most
    ''' other update methods take. TypeID is a UOMType, and multiple and ParentID are passed on for
    ''' the unit relationship.
    ''' </summary>
    Public Function uomUpdate(uomID As Integer, uomDescription As String, multiple As Decimal, ParentID As Integer, ua As Enum2.UpdateAction, TypeID As UOMType, UserID As Integer, userS As String) As Integer Implements ICompany.uomUpdate
        Return AdminDB.uomUpdate(uomID, uomDescription, multiple, ParentID, ua, TypeID, UserID, userS)
    End Function


    ''' <summary>
    ''' updateAction is text here; CodeID, Code and CodeName are forwarded unchanged to
    ''' AdminDB.clrUpdate.
    ''' </summary>
    Public Function clrUpdate(ByVal CodeID As Integer, ByVal Code As String, ByVal CodeName As String, updateAction As String, UserID As Integer, userS As String) As Integer Implements ICompany.clrUpdate
        Return AdminDB.clrUpdate(CodeID, Code, CodeName, updateAction, UserID, userS)
    End Function


    Public Function AdminAdditionalSettingsLoad(UserID As Integer, userS As String) As DataSet Implements IAccounts.AdminAdditionalSettingsLoad
        Return AdminDB.loadAdditionalSettings(UserID, userS)
    End Function

    ''' <summary>
    ''' The whole glUpdateData object is passed to AdminDB, not unpacked into fields the way glData
    ''' is elsewhere.
    ''' </summary>
    Public Function AdminAdditionalSettingsUpdate(gl As glUpdateData, UserID As Integer, userS As String) As Integer Implements IAccounts.AdminAdditionalSettingsUpdate
        Return AdminDB.AdditionalSettingsUpdate(gl, UserID, userS)
    End Function

    ''' <summary>
    ''' oeGetOrderID, soGetOrderID and sjGetInvID below each return a String identifier from cpDB
    ''' for the given account. Their format and numbering are decided there.
    ''' </summary>
    Public Function oeGetOrderID(AccountID As Integer, UserID As Integer, userS As String) As String Implements ICompany.oeGetOrderID
        Return cpDB.oeGetOrderID(AccountID, UserID, userS)
    End Function

    Public Function soGetOrderID(AccountID As Integer, UserID As Integer, userS As String) As String Implements ICompany.soGetOrderID
        Return cpDB.soGetOrderID(AccountID, UserID, userS)
    End Function

    Public Function sjGetInvID(AccountID As Integer, UserID As Integer, userS As String) As String Implements ICompany.sjGetInvID
        Return cpDB.sjGetInvID(AccountID, UserID, userS)
    End Function

    ''' <summary>
    ''' getLastUsed is forwarded as given. The same pattern repeats for serial numbers in
    ''' SerialNoGetNextSystem.
    ''' </summary>
    Public Function LotNoGetNextSystem(AccountID As Integer, getLastUsed As Boolean, UserID As Integer, userS As String) As String Implements ICompany.LotNoGetNextSystem
        Return cpDB.LotNoGetNextSystem(AccountID, getLastUsed, UserID, userS)
    End Function

    Public Function SerialNoGetNextSystem(AccountID As Integer, getLastUsed As Boolean, UserID As Integer, userS As String) As String Implements ICompany.SerialNoGetNextSystem
        Return cpDB.SerialNoGetNextSystem(AccountID, getLastUsed, UserID, userS)
    End Function

    ''' <summary>
    ''' Exposed on ICompany but served by sjDB. indexKey, ledger and OptionalUserNameSearch are
    ''' forwarded unchanged.
    ''' </summary>
    Public Function getBalanceOnly(indexKey As String, ledger As Integer, OptionalUserNameSearch As String, UserID As Integer, userS As String) As DataTable Implements ICompany.getBalanceOnly
        Return sjDB.getBalanceOnly(indexKey, ledger, OptionalUserNameSearch, UserID, userS)
    End Function

    ''' <summary>
    ''' ShippingWindow is an Integer forwarded with the account to cpDB.activitySummary.
    ''' </summary>
    Public Function activitySummary(AccountID As Integer, ShippingWindow As Integer, UserID As Integer, userS As String) As DataSet Implements ICompany.activitySummary
        Return cpDB.activitySummary(AccountID, ShippingWindow, UserID, userS)
    End Function

    Public Function loadDetails(ByVal AccountID As Integer, UserID As Integer, userS As String) As DataTable Implements ICompany.loadDetails
        Return cpDB.details(AccountID, UserID, userS)
    End Function

    ''' <summary>
    ''' Of gl, only fromDate is forwarded; tillDate plays no part in the company update. All other
    ''' settings pass through positionally to cpDB.update.
    ''' </summary>
    Public Function cmpUpdate(AccountID As Integer, AccountName As String,
                             RegistrationNo As String, VatNo As String, gl As glData,
                              ValMethodID As Integer, CatalogImagePath As String, Website As String,
                              massUnit As String, InvoiceShip As Boolean, InvoiceRec As Boolean, BalBrackets As Integer,
                              dimUnit As String, orderPolicy As Integer, RecordZeroTax As Boolean,
                              ImageDatabase As Boolean, UserID As Integer, userS As String) As Integer Implements ICompany.cmpUpdate
        Return cpDB.update(AccountID, AccountName, RegistrationNo, VatNo, gl.fromDate,
                           ValMethodID, CatalogImagePath, Website, massUnit, InvoiceShip, InvoiceRec, BalBrackets, dimUnit, orderPolicy, RecordZeroTax, ImageDatabase, UserID, userS)
    End Function


    Public Function ImagePathUpdate(AccountID As Integer, CatalogImagePath As String, UserID As Integer, userS As String) As Integer Implements ICompany.ImagePathUpdate
        Return cpDB.ImagePathUpdate(AccountID, CatalogImagePath, UserID, userS)
    End Function

    ''' <summary>
    ''' defBarWidth is a Decimal and defaultBarcode a String; both are stored through cpDB for the
    ''' account.
    ''' </summary>
    Public Function BarcodeDefaultUpdate(AccountID As Integer, defaultBarcode As String, defBarWidth As Decimal, UserID As Integer, userS As String) As Integer Implements ICompany.BarcodeDefaultUpdate
        Return cpDB.BarcodeDefaultUpdate(AccountID, defaultBarcode, defBarWidth, UserID, userS)
    End Function

    ''' <summary>
    ''' A Sub, so the caller gets no result back. Six text blocks are written in one cpDB call.
    ''' </summary>
    Public Sub updateCompanyDetailsQuotationText(AccountID As Integer, QuotationText1 As String, SalesInvoiceText As String, SalesInvoiceText2 As String,
                                                 PurchaseOrderText As String, PurchaseOrderText2 As String, CatalogShippingText As String, UserID As Integer, userS As String) Implements ICompany.updateCompanyDetailsQuotationText
        cpDB.quoTextUpdate(AccountID, QuotationText1, SalesInvoiceText, SalesInvoiceText2, PurchaseOrderText, PurchaseOrderText2, CatalogShippingText, UserID, userS)
    End Sub

    ''' <summary>
    ''' Creates a company record through cpDB from names, currency and unit text. The integer result
    ''' is returned as cpDB produces it.
    ''' </summary>
    Public Function NewCompanyInsert(ByVal AccountName As String, ByVal RegionName As String, ByVal curSymb As String, ByVal curName As String,
                                    ByVal massUnit As String, ByVal PurchaseOrderText As String, ByVal PurchaseOrderText2 As String,
                                    ByVal SalesInvoiceText As String, ByVal SalesInvoiceText2 As String, dimUnit As String,
                                    UserID As Integer, UserS As String) As Integer Implements ICompany.NewCompanyInsert

        Return cpDB.NewCompanyInsert(AccountName, RegionName, curSymb, curName, massUnit, PurchaseOrderText, PurchaseOrderText2, SalesInvoiceText, SalesInvoiceText2, dimUnit, UserID, UserS)


    End Function

    Public Sub deleteLogo(ByVal AccountID As Integer, UserID As Integer, userS As String) Implements ICompany.deleteLogo

        cpDB.deleteLogo(AccountID, UserID, userS)


    End Sub

    ''' <summary>
    ''' Only imageData.image and imageData.filesize are passed. insertUserImage below also passes
    ''' imageData.FileName.
    ''' </summary>
    Public Sub insertLogo(ByVal AccountID As Integer, imageData As imageData, UserID As Integer, userS As String) Implements ICompany.insertLogo

        cpDB.insertLogo(AccountID, imageData.image, imageData.filesize, UserID, userS)

    End Sub


    ''' <summary>
    ''' The logo comes back as raw bytes from cpDB.getLogo, not wrapped in imageData.
    ''' </summary>
    Public Function loadLogo(ByVal AccountID As Integer, UserID As Integer, userS As String) As Byte() Implements ICompany.loadLogo

        Return cpDB.getLogo(AccountID, UserID, userS)


    End Function

    ''' <summary>
    ''' Numbering settings for a category: Prefix, StartNo (a Long), Suffix and Size are stored
    ''' together through cpDB.
    ''' </summary>
    Public Function updateCountSettings(ByVal AccountID As Integer, ByVal Prefix As String,
                                        ByVal StartNo As Long, ByVal Suffix As String,
                                        ByVal Size As Integer, ByVal category As String,
                                        UserID As Integer, userS As String) As Integer Implements ICompany.updateCountSettings

        Return cpDB.updateCountSettings(AccountID, Prefix, StartNo, Suffix, Size, category, UserID, userS)


    End Function

    Public Function loadPrefixDetails(ByVal AccountID As Integer, UserID As Integer, userS As String) As DataTable Implements ICompany.loadPrefixDetails

        Return cpDB.loadPrefixDetails(AccountID, UserID, userS)

    End Function

    ''' <summary>
    ''' Returns Object, so the caller gets cpDB.documentLogInsert's result untyped.
    ''' </summary>
    Public Function documentSave(ByVal docName As String, ByVal filepath As String, SourceID As Integer, ByVal MachineName As String,
                                    ByVal Ledger As Integer, AccountID As Integer,
                                    UserID As Integer, userS As String) As Object Implements ICompany.documentSave

        Return cpDB.documentLogInsert(docName, filepath, SourceID, MachineName, Ledger, AccountID, UserID, userS)

    End Function

    ''' <summary>
    ''' Document log for the gl period, narrowed by SourceID, Ledger and AccountID.
    ''' </summary>
    Public Function documentsLoad(ByVal gl As glData, ByVal SourceID As Integer, ByVal Ledger As Integer, ByVal AccountID As Integer, UserID As Integer,
                userS As String) As DataTable Implements ICompany.documentsLoad

        Return cpDB.documentsLoad(gl.fromDate, gl.tillDate, SourceID, Ledger, AccountID, UserID, userS)
    End Function

    Public Function InventoryBranchIndexLoad(UserID As Integer, userS As String) As DataTable Implements ICompany.InventoryBranchIndexLoad
        Return cpDB.InventoryBranchIndexLoad(UserID, userS)
    End Function

    ''' <summary>
    ''' updateAction is text, interpreted in cpDB.InventoryBranchUpdate, for the branch given by
    ''' AccountID.
    ''' </summary>
    Public Function InventoryBranchUpdate(AccountID As Integer, AccountName As String, updateAction As String,
                                          UserID As Integer, UserS As String) As Integer Implements ICompany.InventoryBranchUpdate
        Return cpDB.InventoryBranchUpdate(AccountID, AccountName, updateAction, UserID, UserS)
    End Function


    Public Function loadMailServerDetails(ByVal AccountID As Integer, UserID As Integer, userS As String) As DataTable Implements ICompany.loadMailServerDetails
        Return cpDB.loadMailServerDetails(AccountID, UserID, userS)
    End Function

    ''' <summary>
    ''' All the mail-server settings are written in one call; Password, enableSSL, mailHTML, PortNo
    ''' and SMTPAlways go to cpDB.updateMailServer as given.
    ''' </summary>
    Public Function updateMailServer(ByVal AccountID As Integer, ByVal Server As String, ByVal UserName As String,
                                     ByVal Password As String, enableSSL As Boolean,
                                     mailHTML As Boolean,
                                     PortNo As Integer,
                                     SMTPAlways As Boolean,
                                     UserID As Integer, userS As String) As Integer Implements ICompany.updateMailServer
        Return cpDB.updateMailServer(AccountID, Server, UserName, Password, enableSSL, mailHTML, PortNo, SMTPAlways, UserID, userS)

    End Function
    Public Function getCurrencies(UserID As Integer, userS As String) As DataSet Implements ICompany.getCurrencies
        Return curDB.getCurrencies()
    End Function

    ''' <summary>
    ''' BaseCurrency and ConversionRate are passed together, so the rate and the base flag are set
    ''' in the same insert.
    ''' </summary>
    Public Function insertCurrency(RegionName As String, Currency As String, CurrencySymbol As String,
                                   BaseCurrency As Boolean, ConversionRate As Decimal, UserID As Integer, userS As String) As Integer Implements ICompany.insertCurrency
        Return curDB.Insert(RegionName, Currency, CurrencySymbol,
                            BaseCurrency, ConversionRate, UserID, userS)
    End Function

    ''' <summary>
    ''' Currency changes by CurrencyID use updateAction text. CurrencyUpdatesLog below reads the
    ''' history for one CurrencyID.
    ''' </summary>
    Public Function CurrencyUpdate(ByVal CurrencyID As Integer, ByVal CurSym As String, ByVal ConversionRate As Decimal,
                                        updateAction As String, UserID As Integer, userS As String) As Integer Implements ICompany.CurrencyUpdate
        Return curDB.CurrencyUpdate(CurrencyID, CurSym, ConversionRate, updateAction, UserID, userS)
    End Function

    Public Function CurrencyForeignAgeingInvoicesGainLoss(UserID As Integer, userS As String) As DataSet Implements ICompany.CurrencyForeignAgeingInvoicesGainLoss
        Return curDB.ForeignAgeingInvoicesGainLoss(UserID, userS)
    End Function


    ''' <summary>
    ''' The unrealised report is narrowed by Ledger; CurrencyForeignAccountList below adds
    ''' CurrencyID.
    ''' </summary>
    Public Function CurrencyForeignUnRealisedReport(Ledger As Integer, UserID As Integer, userS As String) As DataSet Implements ICompany.CurrencyForeignUnRealisedReport
        Return curDB.ForeignUnRealisedReport(Ledger, UserID, userS)
    End Function

    Public Function CurrencyUpdatesLog(CurrencyID As Integer, UserID As Integer, userS As String) As DataSet Implements ICompany.CurrencyUpdatesLog
        Return curDB.CurrencyUpdatesLog(CurrencyID, UserID, userS)
    End Function

    Public Function CurrencyForeignAccountList(Ledger As Integer, CurrencyID As Integer, UserID As Integer, userS As String) As DataSet Implements ICompany.CurrencyForeignAccountList
        Return curDB.getForeignCurrencyAccountList(Ledger, CurrencyID)
    End Function

    Public Function CustomLabelsLoad(UserID As Integer, userS As String) As DataTable Implements ICompany.CustomLabelsLoad
        Return cpDB.CustomLabelsLoad(UserID, userS)
    End Function

    ''' <summary>
    ''' RecordID selects the label, and updateAction text says what to do with CustomLabel.
    ''' </summary>
    Public Function CustomLabelsLoadUpdate(RecordID As Integer, CustomLabel As String,
                                          updateAction As String, UserID As Integer, userS As String) As Integer Implements ICompany.CustomLabelsLoadUpdate
        Return cpDB.CustomLabelsLoadUpdate(RecordID, CustomLabel, updateAction, UserID, userS)
    End Function

    ''' <summary>
    ''' A non-empty filepath rebuilds the connection string for the configured dbType, saves it to
    ''' My.Settings.connectionString and returns an empty string; an empty filepath returns the
    ''' saved value. A filepath of Nothing throws at the Length check.
    ''' </summary>
    Public Function DBconnString(filepath As String) As String Implements ICompany.DBconnString
        'This function stores the connection for all other functions to use during an application instance
        ' with filepath = "" (blank), the function will simply return the existing connection. Useful
        'during verification stage


        If filepath.Length > 0 Then
            ' Remains "not found" when dbType matches none of the three names, and that text is
            ' then saved as the connection string.
            Dim serverString As String = "not found"


            ' SQLEXPRESS and localDB attach a database file built from filepath and the configured
            ' name. For example, filepath C:\Data with dbName Acc gives C:\Data\Acc.mdf.
            If My.Settings.dbType = "SQLEXPRESS" Then
                'SQLEXPRESS Instance
                'Connection used if installed without specifying a SQL Server instance
                serverString = "Data Source=.\SQLEXPRESS;" + AttachDbFileEntry(filepath + "\" + DBname() + ".mdf") +
                    ";Integrated Security=True; User Instance= false ;Database=" + DBname()


            ElseIf My.Settings.dbType = "SQLSERVER" Then
                ' The server name comes from My.Settings.serviceName and DBname() is the catalog.
                ' No file is attached, so filepath only triggers the rebuild. For example,
                ' serviceName SRV1 and dbName Acc give "Data Source= SRV1 ;initial
                ' catalog=Acc;Integrated Security=True;".
                serverString = "Data Source= " + My.Settings.serviceName + " ;initial catalog=" + DBname() +
                    ";Integrated Security=True;"
            ElseIf My.Settings.dbType = "localDB" Then
                'localDB Instance
                '(localdb)\v11.0
                serverstring = "Data Source=(localdb)\v11.0;Integrated Security=true;" + AttachDbFileEntry(filepath + "\" + DBname() + ".mdf")
            End If


            ' Persisted so that a later call with an empty filepath returns the same string. Save
            ' writes the changed user setting out so that it outlasts this run.
            My.Settings.connectionString = serverString
            My.Settings.Save()

            ' A non-empty filepath always returns an empty string, whichever branch ran, so
            ' callers read the result back with a second, empty-path call.
            Return ""
        Else
            Return My.Settings.connectionString

        End If
    End Function

    ''' <summary>
    ''' Returns only the AttachDbFilename key and value, formatted by SqlConnectionStringBuilder.
    ''' The builder quotes the path when it contains characters such as ';' or '=', so the path
    ''' cannot split the string it is concatenated into.
    ''' </summary>
    Private Function AttachDbFileEntry(fileName As String) As String
        Dim csb As New SqlConnectionStringBuilder()
        csb.AttachDBFilename = fileName
        Return csb.ConnectionString
    End Function

    ''' <summary>
    ''' Maps the dbType setting to a fixed instance name; nothing else is read. Any value other than
    ''' the three names yields "localhost".
    ''' </summary>
    Public Function DBInstance() As String Implements ICompany.DBInstance

        If My.Settings.dbType = "SQLEXPRESS" Then

            Return ".\SQLEXPRESS"

        ElseIf My.Settings.dbType = "SQLSERVER" Then

            Return "MSSQL$SQLEXPRESS"

        ElseIf My.Settings.dbType = "localDB" Then
            'localDB Instance
            '(localdb)\v11.0
            Return "(localdb)\v11.0"
        Else
            Return "localhost"
        End If

    End Function

    ''' <summary>
    ''' Read fresh from My.Settings.dbName on each call. DBconnString uses it both as the catalog
    ''' and as the .mdf file name.
    ''' </summary>
    Public Function DBname() As String Implements ICompany.DBname
        Return My.Settings.dbName
    End Function


    Public Function DBServiceName(serviceName As String) As String Implements ICompany.DBServiceName
        'ServiceName never used in this form 
        Return ""
    End Function

    ''' <summary>
    ''' Ignores serverName and returns an empty string, like DBType below.
    ''' </summary>
    Public Function DBSQLServerName(serverName As String) As String Implements ICompany.DBSQLServerName
        Return ""
    End Function

    Public Function DBType(type As String) As String Implements ICompany.DBType
        Return ""
    End Function

    ''' <summary>
    ''' Address members are all served by AdrDB. delete, update and updateDefault return Boolean,
    ''' while insert returns an Integer.
    ''' </summary>
    Public Function address_adrID(AddressID As Integer, UserID As Integer, userS As String) As DataTable Implements ICompany.address_adrID
        Return AdrDB.byID(AddressID, UserID, userS)
    End Function

    Public Function address_delete(adrID As Integer, UserID As Integer, userS As String) As Boolean Implements ICompany.address_delete
        Return AdrDB.delete(adrID, UserID, userS)
    End Function

    ''' <summary>
    ''' CopyToAll is forwarded with the new address; AdrDB decides what copying to all covers.
    ''' </summary>
    Public Function address_insert(sourceID As Integer, AccountID As Integer, addLine1 As String, addLine2 As String, addline3 As String, postcode As String, country As String,
                                   telno As String, email As String, FaxNo As String, contact As String, DefaultA As Boolean, TypeName As String, TypeID As Integer,
                                   CopyToAll As Boolean, UserID As Integer, userS As String) As Integer Implements ICompany.address_insert
        Return AdrDB.insert(sourceID, AccountID, addLine1, addLine2, addline3, postcode, country, telno, email, FaxNo, contact, DefaultA, TypeName,
                            TypeID, CopyToAll, UserID, userS)
    End Function

    ''' <summary>
    ''' The list is narrowed by sourceID, an AddressTypes value, StatusID and isActive, all
    ''' forwarded unchanged.
    ''' </summary>
    Public Function address_list(sourceID As Integer, adr As Enum1.AddressTypes, StatusID As Integer,
                                 isActive As Boolean, UserID As Integer, userS As String) As DataTable Implements ICompany.address_list
        Return AdrDB.loadList(sourceID, adr, StatusID, isActive, UserID, userS)
    End Function

    Public Function address_load(sourceID As Integer, accID As Integer, UserID As Integer, userS As String) As DataTable Implements ICompany.address_load
        Return AdrDB.load(sourceID, accID, UserID, userS)
    End Function

    ''' <summary>
    ''' Updates by AddressID alone. CopyInvoiceToAll and UseName are extra flags not taken by
    ''' address_insert.
    ''' </summary>
    Public Function address_update(AddressID As Integer, addLine1 As String, addLine2 As String, addline3 As String, postcode As String, country As String,
                                   telno As String, email As String, FaxNo As String, contact As String, DefaultA As Boolean, TypeName As String, TypeID As Integer,
                                   CopyInvoiceToAll As Boolean, UseName As Boolean, UserID As Integer, userS As String) As Boolean Implements ICompany.address_update
        Return AdrDB.update(AddressID, addLine1, addLine2, addline3, postcode, country, telno, email, FaxNo, contact, DefaultA, TypeName, TypeID,
                            CopyInvoiceToAll, UseName, UserID, userS)
    End Function

    ''' <summary>
    ''' The default is set for the pair of sourceID and AccountID, pointing it at AddressID.
    ''' </summary>
    Public Function address_updateDefault(sourceID As Integer, ByVal AccountID As Integer, ByVal AddressID As Integer, UserID As Integer, userS As String) As Boolean Implements ICompany.address_updateDefault
        Return AdrDB.updateDefault(sourceID, AccountID, AddressID, UserID, userS)
    End Function

    ''' <summary>
    ''' isPaid is forwarded with the location, the tax code and the gl period, so the paid mark
    ''' applies to that location, code and date range together.
    ''' </summary>
    Public Function markTaxAsPaid(SourceID As Integer, LocationCodeID As Integer, TaxCodeID As Integer, isPaid As Boolean, gl As glData, UserID As Integer, userS As String) As Integer Implements ICompany.markTaxAsPaid
        Return cpDB.markTaxAsPaid(SourceID, LocationCodeID, TaxCodeID, isPaid, gl.fromDate, gl.tillDate, UserID, userS)
    End Function

    Public Function TaxCodesLoad(UserID As Integer, userS As String) As DataTable Implements ICompany.TaxCodesLoad
        Return cpDB.TaxCodesLoad(UserID, userS)
    End Function

    ''' <summary>
    ''' TaxShipping and accum are Boolean flags stored with the rate and description. updateAction
    ''' text chooses the operation.
    ''' </summary>
    Public Function TaxCodeUpdate(TaxCodeID As Integer, TaxCode As String, TaxRate As Decimal, TaxDescription As String, TaxShipping As Boolean, accum As Boolean,
                                  updateAction As String, UserID As Integer, userS As String) As Integer Implements ICompany.TaxCodeUpdate
        Return cpDB.TaxCodeUpdate(TaxCodeID, TaxCode, TaxRate, TaxDescription, TaxShipping, accum, updateAction, UserID, userS)
    End Function

    Public Function TaxLocationsLoad(UserID As Integer, userS As String) As DataTable Implements ICompany.TaxLocationsLoad
        Return cpDB.TaxLocationsLoad(UserID, userS)
    End Function

    Public Function TaxLocationUpdate(LocationCodeID As Integer, LocCode As String, LocationName As String, updateAction As String,
                                      UserID As Integer, userS As String) As Integer Implements ICompany.TaxLocationUpdate
        Return cpDB.TaxLocationUpdate(LocationCodeID, LocCode, LocationName, updateAction, UserID, userS)
    End Function

    ''' <summary>
    ''' Served by cpDB.loadTaxLocationsChildCodes, with filter text and a LocationCodeID.
    ''' </summary>
    Public Function loadTaxLocationsCodes(filter As String, LocationCodeID As Integer, UserID As Integer, userS As String) As DataSet Implements ICompany.loadTaxLocationsCodes
        Return cpDB.loadTaxLocationsChildCodes(filter, LocationCodeID, UserID, userS)
    End Function

    ''' <summary>
    ''' Links an item to a tax code at a location. TaxLocationsTaxCodesUpdate below does the same
    ''' for a location without an item.
    ''' </summary>
    Public Function ItemTaxCodesUpdate(ItemNumber As String, LocationCodeID As Integer, TaxCodeID As Integer, updateAction As String, UserID As Integer, userS As String) As Integer Implements ICompany.ItemTaxCodesUpdate
        Return cpDB.ItemTaxCodesUpdate(ItemNumber, LocationCodeID, TaxCodeID, updateAction, UserID, userS)
    End Function

    Public Function TaxLocationsTaxCodesUpdate(LocationCodeID As Integer, TaxCodeID As Integer, updateAction As String, UserID As Integer, userS As String) As Integer Implements ICompany.TaxLocationsTaxCodesUpdate
        Return cpDB.TaxLocationsTaxCodesUpdate(LocationCodeID, TaxCodeID, updateAction, UserID, userS)
    End Function

    Public Function TaxLocationsAccountList(SourceID As Integer, LocationCodeID As Integer, UserID As Integer, userS As String) As DataSet Implements ICompany.TaxLocationsAccountList

        Return cpDB.getLocationAccountList(SourceID, LocationCodeID)
    End Function


    ''' <summary>
    ''' Creates a plant through whSetUpDB.insertNewPlant. ConsignmentCustomer sits in the same
    ''' position that PlantDetailsUpdate gives IsConsignmentStore.
    ''' </summary>
    Public Function WarehouseRecordInsert(ByVal PlantName As String, ByVal PlantLocation As String, ByVal PlantTypeID As Integer, ByVal notes As String,
                               ByVal labourrate As Decimal, ByVal plantexpensesrate As Decimal, ByVal ConsignmentCustomer As Integer, UserID As Integer, userS As String) As Integer Implements ICompany.WarehouseRecordInsert
        Return whSetUpDB.insertNewPlant(PlantName, PlantLocation, PlantTypeID, notes, labourrate, plantexpensesrate, ConsignmentCustomer, UserID, userS)
    End Function


    ''' <summary>
    ''' Returns Object, so whSetUpDB.deletePlant's result reaches the caller untyped.
    ''' </summary>
    Public Function PlantDelete(ByVal PlantID As Integer, UserID As Integer, userS As String) As Object Implements ICompany.PlantDelete
        Return whSetUpDB.deletePlant(PlantID, UserID, userS)
    End Function

    Public Function PlantDetailsload(ByVal PlantID As Integer, UserID As Integer, userS As String) As DataTable Implements ICompany.PlantDetailsload
        Return whSetUpDB.loadPlantDetails(PlantID, UserID, userS)
    End Function

    Public Function PlantDetailsUpdate(ByVal PlantID As Integer, ByVal PlantName As String, ByVal PlantLocation As String, ByVal PlantTypeID As Integer, ByVal notes As String,
                                  ByVal labourrate As Decimal, ByVal plantexpensesrate As Decimal, ByVal IsConsignmentStore As Integer, UserID As Integer,
                                  userS As String) As Integer Implements ICompany.PlantDetailsUpdate
        Return whSetUpDB.updatePlantDetails(PlantID, PlantName, PlantLocation, PlantTypeID, notes, labourrate, plantexpensesrate,
                                          IsConsignmentStore, UserID, userS)
    End Function

    ''' <summary>
    ''' rpt is a PlantTypes value that selects which plants whSetUpDB lists.
    ''' </summary>
    Public Function PlantIndexLoad(rpt As Enum2.PlantTypes, UserID As Integer, userS As String) As DataTable Implements ICompany.PlantIndexLoad
        Return whSetUpDB.loadPlantIndex(rpt, UserID, userS)
    End Function

    ''' <summary>
    ''' Served by whUpdatesDB.getWarehouseLocations rather than whSetUpDB. BasicList is forwarded as
    ''' a flag.
    ''' </summary>
    Public Function PlantLocationsLoad(BasicList As Boolean, WarehouseID As Integer, UserID As Integer, userS As String) As DataTable Implements ICompany.PlantLocationsLoad
        Return whUpdatesDB.getWarehouseLocations(BasicList, WarehouseID, UserID, userS)
    End Function
    Public Function PlantWorkCentresload(PlantID As Integer, UserID As Integer, userS As String) As DataTable Implements ICompany.PlantWorkCentresload

        Return whSetUpDB.loadPlantDetailsWorkCentres(PlantID, UserID, userS)
    End Function

    ''' <summary>
    ''' defaultLoc marks or unmarks the item's default LocationID through whUpdatesDB.
    ''' </summary>
    Public Function ItemLocationDefaultUpdate(ItemNumber As String, LocationID As Integer, defaultLoc As Boolean, UserID As Integer, userS As String) As Integer Implements ICompany.ItemLocationDefaultUpdate
        Return whUpdatesDB.ItemLocationDefaultUpdate(ItemNumber, LocationID, defaultLoc, UserID, userS)
    End Function


    ''' <summary>
    ''' updateType is an UpdateAction enum value here, not text.
    ''' </summary>
    Public Function ItemLocationUpdate(LocationID As Integer, LocationName As String, LocationTypeID As Integer, updateType As UpdateAction, UserID As Integer, userS As String) As Integer Implements ICompany.ItemLocationUpdate
        Return whUpdatesDB.ItemLocationUpdate(LocationID, LocationName, LocationTypeID, updateType, UserID, userS)
    End Function

    ''' <summary>
    ''' AlternateUseLocationID is forwarded with the location text and warehouse. The resulting
    ''' DataTable is the verification result.
    ''' </summary>
    Public Function ItemLocationVerify(ItemNumber As String, Location As String, WarehouseID As Integer,
                                       AlternateUseLocationID As Integer, UserID As Integer, userS As String) As DataTable Implements ICompany.ItemLocationVerify
        Return whUpdatesDB.verifyLocation(ItemNumber, Location, WarehouseID, AlternateUseLocationID, UserID, userS)
    End Function

    Public Function ItemLocationsMissing(UserID As Integer, userS As String) As DataTable Implements ICompany.ItemLocationsMissing
        Return whUpdatesDB.NoLocations(UserID, userS)
    End Function

    ''' <summary>
    ''' Returns Boolean. The rows of dt and one Reference go to whUpdatesDB.insertLocation in a
    ''' single call.
    ''' </summary>
    Public Function ItemLocationsInsert(dt As DataTable, Reference As String, UserID As Integer, userS As String) As Boolean Implements ICompany.ItemLocationsInsert
        Return whUpdatesDB.insertLocation(dt, Reference, UserID, userS)
    End Function

    Public Function ItemLocationReOrderUpdate(LocationID As Integer, ReOrderLevel As Integer, ReOrderQty As Integer, UserID As Integer, userS As String) As Integer Implements ICompany.ItemLocationReOrderUpdate
        Return whUpdatesDB.ReOrderUpdate(LocationID, ReOrderLevel, ReOrderQty, UserID, userS)
    End Function

    Public Function ItemDefaultLocationLoad(ItemNumber As String, UserID As Integer, userS As String) As DataTable Implements ICompany.ItemDefaultLocationLoad
        Return whUpdatesDB.getItemDefaultLocation(ItemNumber, UserID, userS)
    End Function

    ''' <summary>
    ''' Implements IOperations although it sits among ICompany members. LocationTypeID narrows the
    ''' stock that is returned.
    ''' </summary>
    Public Function ItemStockLoad(ItemNumber As String, LocationTypeID As Integer, UserID As Integer, userS As String) As DataSet Implements IOperations.ItemStockLoad
        Return whUpdatesDB.getItemStock(ItemNumber, LocationTypeID, UserID, userS)
    End Function


    ''' <summary>
    ''' rpt is a StockReport value. FilterID and stockedLocationsOnly are forwarded with the item
    ''' number.
    ''' </summary>
    Public Function StockLocationsRpt(ItemNo As String, rpt As Enum1.StockReport, FilterID As Integer,
                                      stockedLocationsOnly As Boolean, UserID As Integer, userS As String) As DataTable Implements ICompany.StockLocationsRpt
        Return whUpdatesDB.StockLocationsRpt(ItemNo, rpt, FilterID, stockedLocationsOnly)


    End Function

    Public Function StockCountRpt(ReportType As Integer, FilterID As Integer, UserID As Integer, userS As String) As DataTable Implements ICompany.StockCountRpt
        Return whUpdatesDB.StockCountRpt(ReportType, FilterID)
    End Function

    ''' <summary>
    ''' The glData here is named itd; only its two dates are forwarded, ahead of the item and
    ''' filters.
    ''' </summary>
    Public Function StockLocationsRptForTransfer(itd As glData, ItemNo As String, ReportType As Integer,
                                                 FilterID As Integer, UserID As Integer, userS As String) As DataTable Implements ICompany.StockLocationsRptForTransfer
        Return whUpdatesDB.StockLocationsRptForTransfer(itd.fromDate, itd.tillDate, ItemNo, ReportType, FilterID, UserID, userS)
    End Function


    ''' <summary>
    ''' Every row of dt is handed to eqAdminDB.insertNewEquipReference in one call.
    ''' </summary>
    Public Function PlantEquipNewRecords(dt As DataTable, UserID As Integer, userS As String) As Integer Implements ICompany.PlantEquipNewRecords
        Return eqAdminDB.insertNewEquipReference(dt, UserID, userS)
    End Function

    Public Function PlantEquipSummaryload(attribute As String, UserID As Integer, userS As String) As DataTable Implements ICompany.PlantEquipSummaryload
        Return eqAdminDB.PlantEquipSummaryload(attribute, UserID, userS)
    End Function

    Public Function PlantEquipCategoryStructure(UserID As Integer, userS As String) As DataTable Implements ICompany.PlantEquipCategoryStructure
        Return eqAdminDB.CategoryStructureLoad(UserID, userS)
    End Function

    ''' <summary>
    ''' Category changes take both ParentCategoryID and CategoryID, with updateAction text.
    ''' </summary>
    Public Function PlantEquipHdrCategoryUpdateAction(ParentCategoryID As Integer, CategoryID As Integer, Category As String, updateAction As String, UserID As Integer, userS As String) As Integer Implements ICompany.PlantEquipHdrCategoryUpdateAction
        Return eqAdminDB.CategoryUpdateAction(ParentCategoryID, CategoryID, Category, updateAction, UserID, userS)
    End Function

    Public Function PlantEquipHdrDelete(EquipID As Integer, attribute As String, UserID As Integer, userS As String) As Integer Implements ICompany.PlantEquipHdrDelete
        Return eqAdminDB.RecordDelete(EquipID, attribute, UserID, userS)
    End Function

    ''' <summary>
    ''' Every header field is written in one call, from TagNo through netCost; this interface member
    ''' takes no user pair.
    ''' </summary>
    Public Function PlantEquipHdrUpdate(EquipID As Integer, TagNo As String, TagName As String, Manufacturer As String, Supplier As String, DateInstalled As Date, ElapsedHrs As Decimal,
                                     InputRange As String, OutputRange As String, AdditionalDetails As String,
                                     EquipTypeID As Integer, Location As String, netCost As Decimal) As Integer Implements ICompany.PlantEquipHdrUpdate
        Return eqAdminDB.updateEquipmentDetails(EquipID, TagNo, TagName, Manufacturer, Supplier, DateInstalled, ElapsedHrs, InputRange, OutputRange, AdditionalDetails, EquipTypeID,
                                                Location, netCost)
    End Function

    ''' <summary>
    ''' Stores the raw image bytes with their size and an ImageID string for EquipID.
    ''' </summary>
    Public Function PlantEquipImageinsert(EquipID As Integer, EquipImage As Byte(), fileSize As Long, ImageID As String) As Integer Implements ICompany.PlantEquipImageinsert
        Return eqAdminDB.insertNewEquipmentImage(EquipID, EquipImage, fileSize, ImageID)
    End Function

    ''' <summary>
    ''' The header is looked up by RecordID or AlternateRecordNo; eqAdminDB decides which one
    ''' applies.
    ''' </summary>
    Public Function PlantEquipmentHdr(RecordID As Integer, AlternateRecordNo As String, UserID As Integer, userS As String) As DataTable Implements ICompany.PlantEquipmentHdr
        Return eqAdminDB.loadEquipmentHeaders(RecordID, AlternateRecordNo, UserID, userS)
    End Function

    Public Function PlantEquipTagValidate(TagNo As String, UserID As Integer, userS As String) As DataTable Implements ICompany.PlantEquipTagValidate
        Return eqAdminDB.verifyTagNo(TagNo, UserID, userS)
    End Function

    Public Function PlantEquipIndexByCategory(CategoryID As Integer, UserID As Integer, userS As String) As DataTable Implements ICompany.PlantEquipIndexByCategory
        Return eqAdminDB.loadEquipmentIndexBasic(CategoryID, UserID, userS)
    End Function

    ''' <summary>
    ''' bmdb and bmDB are the same identifier, because names are case-insensitive.
    ''' </summary>
    Public Function bmWhereUsed(ItemNumber As String, UserID As Integer, UserS As String) As DataTable Implements IOperations.bmWhereUsed
        Return bmdb.WhereUsed(ItemNumber, UserID, UserS)
    End Function

    ''' <summary>
    ''' ShowChildItemsOnly is a String, not a Boolean, and is forwarded as text.
    ''' </summary>
    Public Function bmLoad(ItemNumber As String, ShowChildItemsOnly As String, UserID As Integer, userS As String) As DataTable Implements IOperations.bmLoad
        Return bmDB.ItemBomLoad(ItemNumber, ShowChildItemsOnly, UserID, userS)
    End Function

    Public Function bmRevisionsLoad(ItemNumber As String, rptType As Integer, ShowAll As Boolean, gl As glData, UserID As Integer, userS As String) As DataTable Implements IOperations.bmRevisionsLoad
        Return bmDB.RevisionsLoad(ItemNumber, rptType, ShowAll, gl.fromDate, gl.tillDate, UserID, userS)
    End Function
    ''' <summary>
    ''' One parent and child pair with its Qty; updateAction text chooses insert, update or removal
    ''' in bmDB.PairUpdate.
    ''' </summary>
    Public Function bmRecordUpdate(ItemNumber As String, ChildItem As String, Qty As Integer, updateAction As String, UserID As Integer, userS As String) As Integer Implements IOperations.bmRecordUpdate
        Return bmDB.PairUpdate(ItemNumber, ChildItem, Qty, updateAction, UserID, userS)
    End Function

    ''' <summary>
    ''' ValidateHeaderOnly switches between two IndexDB queries. The first return exits before the
    ''' full header is ever read.
    ''' </summary>
    Public Function ItemHeader(ItemNumber As String, ValidateHeaderOnly As Boolean, UserID As Integer, userS As String) As DataTable Implements IOperations.ItemHeader
        If ValidateHeaderOnly Then Return IndexDB.ItemHeaderValidate(ItemNumber, UserID, userS)
        Return IndexDB.ItemHeader(ItemNumber, UserID, userS)

    End Function


    Public Function ItemHeaderPlus(ItemNumber As String, UserID As Integer, userS As String) As DataSet Implements IOperations.ItemHeaderPlus
        Return IndexDB.ItemHeaderPlus(ItemNumber, UserID, userS)
    End Function

    ''' <summary>
    ''' EAN is a Long here, while ItemDetailsUpdate takes EAN as a String.
    ''' </summary>
    Public Function EANHeader(EAN As Long, UserID As Integer, userS As String) As DataTable Implements IOperations.EANHeader
        Return IndexDB.EANHeaderValidate(EAN, UserID, userS)
    End Function


    Public Function ItemMatch(matchString As String, UserID As Integer, userS As String) As DataTable Implements IOperations.ItemMatch
        Return IndexDB.Iin_str(matchString)
    End Function

    ''' <summary>
    ''' AttributeID, PrimarySearch and getNextset are forwarded unchanged to InvBsDB.ItemSearch.
    ''' </summary>
    Public Function ItemMultiColumnSearch(AttributeID As Integer, ItemString As String, PrimarySearch As Integer, getNextset As Boolean, UserID As Integer, userS As String) As DataTable Implements IOperations.ItemMultiColumnSearch
        Return InvBsDB.ItemSearch(AttributeID, ItemString, PrimarySearch, getNextset, UserID, userS)
    End Function

    Public Function ItemListBasic(CategoryID As Integer, ItemNumber As String, UserID As Integer, userS As String) As DataTable Implements IOperations.ItemListBasic
        Return IndexDB.InventoryListBasic(CategoryID, ItemNumber, UserID, userS)
    End Function

    ''' <summary>
    ''' Writes every item header field in one call, from weights and reorder figures through the lot
    ''' and serial flags. This interface member takes no user pair.
    ''' </summary>
    Public Function ItemDetailsUpdate(ItemNo As String, Weight As Decimal, GrossWeight As Decimal, ReOrderLevel As Integer, ReOrderQty As Integer,
                                      BaseUnitID As Integer, NonStock As Boolean, Itemdesc As String, SupplierDesc As String,
                                      BuildBuy As Integer, LevelsID As Integer, ItemTypeID As Integer, ItemMaterialID As Integer,
                                      SizeL As Decimal, SizeW As Decimal, SizeH As Decimal, EAN As String, clrID As Integer, sizeID As Integer, brdID As Integer,
                                      LotReq As Boolean, SerReq As Boolean) As Integer Implements IOperations.ItemDetailsUpdate
        Return InvBsDB.DetailsUpdate(ItemNo, Weight, GrossWeight, ReOrderLevel, ReOrderQty, BaseUnitID, NonStock, Itemdesc, SupplierDesc, BuildBuy, LevelsID,
                                     ItemTypeID, ItemMaterialID, SizeL, SizeW, SizeH, EAN, clrID, sizeID, brdID, LotReq, SerReq)

    End Function

    Public Function ItemBuildDetailsLoad(ItemNumber As String, UserID As Integer, userS As String) As DataTable Implements IOperations.ItemBuildDetailsLoad
        Return InvBsDB.ItemBuild(ItemNumber, UserID, userS)
    End Function

    Public Function ItemSourceDetailsLoad(ItemNumber As String, UserID As Integer, userS As String) As DataSet Implements IOperations.ItemSourceDetailsLoad
        Return InvBsDB.ItemSource(ItemNumber, UserID, userS)
    End Function

    Public Function ItemBuildDetailsUpdate(ItemNo As String, BuildDetails As String, RevisionNo As String, ProcessID As String, UserID As Integer, userS As String) As Integer Implements IOperations.ItemBuildDetailsUpdate
        Return InvBsDB.BuildDetailsUpdate(ItemNo, ProcessID, BuildDetails, RevisionNo, UserID, userS)
    End Function

    Public Function ItemSourceDetailsUpdate(ItemNo As String, LeadTime As Integer, ResetCosts As Integer, Discontinued As Boolean, Manufacturer As String, UserID As Integer, userS As String) As Integer Implements IOperations.ItemSourceDetailsUpdate
        Return InvBsDB.SourceDetailsUpdate(ItemNo, LeadTime, ResetCosts, Discontinued, Manufacturer, UserID, userS)
    End Function

    ''' <summary>
    ''' ShowSales is forwarded with the gl period and the item to InvBsDB.ViewOrders.
    ''' </summary>
    Public Function ItemMasterScheduleOrdersLoad(gl As glData, ItemNumber As String, ShowSales As Boolean, UserID As Integer, userS As String) As DataSet Implements IOperations.ItemMasterScheduleOrdersLoad
        Return InvBsDB.ViewOrders(gl.fromDate, gl.tillDate, ItemNumber, ShowSales, UserID, userS)
    End Function

    ''' <summary>
    ''' Returns Object, so the caller gets InvBsDB.deleteItem's result untyped.
    ''' </summary>
    Public Function ItemDelete(ItemNumber As String, UserID As Integer, userS As String) As Object Implements IOperations.ItemDelete
        Return InvBsDB.deleteItem(ItemNumber, UserID, userS)
    End Function

    Public Function ItemSimilarUpdate(ItemNumber As String, Similar As String, updateAction As String, UserID As Integer, userS As String) As Integer Implements IOperations.ItemSimilarUpdate
        Return InvBsDB.SimilarUpdate(ItemNumber, Similar, updateAction, UserID, userS)
    End Function

    Public Function ItemloadSimilar(ItemNumber As String, UserID As Integer, userS As String) As DataSet Implements IOperations.ItemloadSimilar
        Return InvBsDB.loadSimilarLinked(ItemNumber, UserID, userS)
    End Function

    ''' <summary>
    ''' PickID is a String here, while the pick members on ShippingDB take an Integer PickID.
    ''' </summary>
    Public Function ItemRemovePickLines(PickID As String, AlternateByItemNumber As String, UserID As Integer, userS As String) As Integer Implements IOperations.ItemRemovePickLines
        Return InvBsDB.RemovePickLines(PickID, AlternateByItemNumber, UserID, userS)
    End Function

    Public Function ItemAvgInvValUpdate(ItemNumber As String, unitPrice As Decimal, UserID As Integer, userS As String) As Integer Implements IOperations.ItemAvgInvValUpdate
        Return InvbsDB.AvgInvValUpdate(ItemNumber, unitPrice, UserID, userS)
    End Function


    ''' <summary>
    ''' all is an Integer forwarded after the gl dates to InvbsDB.Count, one of several case
    ''' spellings of InvBsDB.
    ''' </summary>
    Public Function ItemCount(gl As glData, all As Integer, UserID As Integer, userS As String) As DataSet Implements IOperations.ItemCount
        Return InvbsDB.Count(gl.fromDate, gl.tillDate, all, UserID, userS)
    End Function

    ''' <summary>
    ''' TemplateData is unwrapped; only its dt member reaches InvTrnDB.StockTrnDatatable.
    ''' </summary>
    Public Function StockTrnDatatable(dt As serviceDataContracts.TemplateData, dc As String, TransactionTypeID As Integer, Reference As String,
                                      UserID As Integer, UserS As String) As Integer Implements IOperations.StockTrnDatatable
        Return InvTrnDB.StockTrnDatatable(dt.dt, dc, TransactionTypeID, Reference, UserID, UserS)
    End Function

    ''' <summary>
    ''' Served by InvTrnDB.StockOutNonSale, with the same unwrapped table plus a BranchID.
    ''' </summary>
    Public Function ItemBranchDebits(dt As serviceDataContracts.TemplateData, dc As String, TransactionTypeID As Integer, Reference As String, BranchID As Integer,
                                  UserID As Integer, UserS As String) As Integer Implements IOperations.ItemBranchDebits
        Return InvTrnDB.StockOutNonSale(dt.dt, dc, TransactionTypeID, Reference, BranchID, UserID, UserS)


    End Function

    ''' <summary>
    ''' The three reservation removals below take different keys: item number, job, or job with
    ''' location and quantity.
    ''' </summary>
    Public Function ReservationUnReserveItem(ItemNumber As String, UserID As Integer, userS As String) As Integer Implements IOperations.ReservationUnReserveItem
        Return InvBsDB.reservedStockRemoveItemReservation(ItemNumber)
    End Function

    Public Function ReservationUnReserveJob(JobNoID As Integer, UserID As Integer, userS As String) As Integer Implements IOperations.ReservationUnReserveJob
        Return InvBsDB.reservedStockRemoveJobReservation(JobNoID)
    End Function

    Public Function ReservationUnReserveJobLoc(JobNoID As Integer, LocationID As Integer, RQty As Integer,
                                               UserID As Integer, userS As String) As Integer Implements IOperations.ReservationUnReserveJobLoc
        Return InvBsDB.reservedJobNoLocRemove(JobNoID, RQty, LocationID)
    End Function

    Public Function CostCodesLoad(ItemNumber As String, CodeTypeID As Integer, UserID As Integer, userS As String) As DataTable Implements IOperations.CostCodesLoad
        Return InvBsDB.FixedCostsLoadItem(ItemNumber, CodeTypeID, UserID, userS)
    End Function

    ''' <summary>
    ''' Returns a Long from InvBsDB.FixedCostsUpdateItem. ItemNoInsertOnly, as its name says, is
    ''' meant for inserts.
    ''' </summary>
    Public Function CostCodesUpdate(ByVal RecordID As Integer, ByVal ItemNoInsertOnly As String, ByVal CodeID As Integer,
                                       ByVal UnitValue As Decimal, ByVal Units As Decimal, updateAction As String,
                                       UserID As Integer, userS As String) As Long Implements IOperations.CostCodesUpdate
        Return InvBsDB.FixedCostsUpdateItem(RecordID, ItemNoInsertOnly, CodeID, UnitValue, Units, updateAction, UserID, userS)
    End Function

    ''' <summary>
    ''' Applies one Percentage to a CategoryID and PriceTypeID pair in InvBsDB.
    ''' </summary>
    Public Function SalePricePercentageUpdate(CategoryID As Integer, PriceTypeID As Integer, Percentage As Decimal, UserID As Integer, userS As String) As Integer Implements IOperations.SalePricePercentageUpdate
        Return InvBsDB.SalePricePercentageUpdate(CategoryID, PriceTypeID, Percentage, UserID, userS)
    End Function

    Public Function SalePricesLoad(ItemNumber As String, CategoryID As Integer, PriceTypeID As Integer, UserID As Integer, userS As String) As DataSet Implements IOperations.SalePricesLoad
        Return InvBsDB.SalePricesLoad(ItemNumber, CategoryID, PriceTypeID, UserID, userS)
    End Function

    Public Function SalePriceTableInsert(ds As DataTable, UserID As Integer, userS As String) As Boolean Implements IOperations.SalePriceTableInsert
        Return InvbsDB.SalePriceTableInsert(ds, UserID, userS)
    End Function

    ''' <summary>
    ''' ua is an UpdateAction enum value. The insert-only item and price-type arguments are
    ''' forwarded on every action.
    ''' </summary>
    Public Function SalePriceUpdate(ByVal RecordID As Integer, ByVal ItemNoInsertOnly As String, ByVal PriceTypeIDInsertOnly As Integer,
                                    ByVal uomID As Integer, ByVal UnitPrice As Decimal, ByVal LeadTime As Integer, ByVal QtyBreak As Integer,
                                    ua As Enum2.UpdateAction, UserID As Integer, userS As String) As Integer Implements IOperations.SalePriceUpdate
        Return InvbsDB.SalePriceUpdate(RecordID, ItemNoInsertOnly, PriceTypeIDInsertOnly, uomID, UnitPrice, LeadTime, QtyBreak, ua, UserID, userS)
    End Function

    Public Function CatItemLoad(ItemNumber As String, PriceTypeID As Integer, UserID As Integer, userS As String) As DataSet Implements IOperations.CatItemLoad
        Return InvbsDB.CatalogDetailsLoad(ItemNumber, PriceTypeID, UserID, userS)
    End Function

    ''' <summary>
    ''' RecordID and the result are Longs; updateAction text chooses what happens to the image
    ''' record.
    ''' </summary>
    Public Function CatImgUpdate(ByVal RecordID As Long, ByVal ItemNumber As String, ByVal ImageID As String, ByVal CaptionText As String,
                                 ByVal ViewID As Integer, ByVal updateAction As String, UserID As Integer, userS As String) As Long Implements IOperations.CatImgUpdate
        Return InvbsDB.CatalogImageUpdate(RecordID, ItemNumber, ImageID, CaptionText, ViewID, updateAction, UserID, userS)
    End Function

    Public Function CatSpecUpdate(ItemNumber As String, LineDescription As String, RecordID As Long, updateAction As String, UserID As Integer, userS As String) As Long Implements IOperations.CatSpecUpdate
        Return InvbsDB.CatalogSpecificationUpdate(ItemNumber, LineDescription, RecordID, updateAction, UserID, userS)
    End Function

    Public Function CatTextUpdate(ByVal ItemNumber As String, displaytitle As String, DisplayDescription As String,
                                  ByVal BodyText As String, UserID As Integer, userS As String) As Integer Implements IOperations.CatTextUpdate
        Return InvbsDB.CatalogTextUpdate(ItemNumber, displaytitle, DisplayDescription, BodyText, UserID, userS)
    End Function

    Public Function CatPriceList(ItemTypeID As Integer, PriceTypeID As Integer, ItemNo As String, UserID As Integer, userS As String) As DataTable Implements IOperations.CatPriceList
        Return InvbsDB.CatalogPriceList(ItemTypeID, PriceTypeID, ItemNo, UserID, userS)
    End Function

    Public Function CatItemImageFileNamesLoad(OptionalItemNumberFilter As String, UserID As Integer, userS As String) As DataTable Implements IOperations.CatItemImageFileNamesLoad
        Return InvbsDB.CatalogImageRecordsLoad(OptionalItemNumberFilter, UserID, userS)
    End Function

    ''' <summary>
    ''' SaveImageToDatabase is forwarded with the file-name table to
    ''' InvbsDB.CatalogImageImportFileNames.
    ''' </summary>
    Public Function CatImageImportFileNames(dt As DataTable, SaveImageToDatabase As Boolean, UserID As Integer, userS As String) As Integer Implements IOperations.CatImageImportFileNames
        Return InvbsDB.CatalogImageImportFileNames(dt, SaveImageToDatabase, UserID, userS)
    End Function

    ''' <summary>
    ''' invBSdb is the same identifier as InvBsDB.
    ''' </summary>
    Public Function CategoryBranchLoad(CategoryID As Integer, UserID As Integer, userS As String) As DataSet Implements IOperations.CategoryBranchLoad
        Return invBSdb.CategoryBranchLoad(CategoryID, UserID, userS)
    End Function

    Public Function CategoryUpdateAction(ParentCategoryID As Integer, CategoryID As Integer, Category As String,
                                    updateAction As String, UserID As Integer, userS As String) As Integer Implements IOperations.CategoryUpdateAction
        Return invBSdb.CategoryUpdateAction(ParentCategoryID, CategoryID, Category, updateAction, UserID, userS)

    End Function

    ''' <summary>
    ''' Item import and batch updates go through InvImportDB, both returning Boolean.
    ''' </summary>
    Public Function ItemsInsert(dt As DataTable, UserID As Integer, userS As String) As Boolean Implements IOperations.ItemsInsert
        Return InvImportDB.insertNewItemDatatable(dt, UserID, userS)
    End Function

    Public Function ItemsBatchUpdates(dt As DataTable, rptTypeID As Integer, UserID As Integer, userS As String) As Boolean Implements IOperations.ItemsBatchUpdates
        Return InvImportDB.ItemUpdates(dt, rptTypeID, UserID, userS)
    End Function

    ''' <summary>
    ''' One stock movement at a location. Qty, the transaction type, Reference and OpeningValue are
    ''' forwarded with dc to InvTrnDB.StockDebitCredit.
    ''' </summary>
    Public Function ItemLocationDebitCredit(ItemNo As String, dc As String, Qty As Integer, LocationID As Integer,
                                            TransactionTypeID As Integer, Reference As String, OpeningValue As Decimal,
                                            UserID As Integer, UserS As String) As Integer Implements IOperations.ItemLocationDebitCredit
        Return InvTrnDB.StockDebitCredit(ItemNo, dc, Qty, LocationID, TransactionTypeID, Reference, OpeningValue, UserID, UserS)
    End Function

    Public Function ItemLocationTransfer(dt As DataTable, Reference As String, TransactionTypeID As Integer,
                                         UserID As Integer, UserS As String) As Integer Implements IOperations.ItemLocationTransfer
        Return InvTrnDB.ItemLocationTransfer(dt, Reference, TransactionTypeID, UserID, UserS)
    End Function

    ''' <summary>
    ''' Sets stock for a RecordID at locationID to qty through InvTrnDB.overwriteItemStock.
    ''' </summary>
    Public Function ItemLocationOverWriteStock(RecordID As Integer, qty As Integer, locationID As Integer, UserID As Integer, userS As String) As Integer Implements IOperations.ItemLocationOverWriteStock
        Return InvTrnDB.overwriteItemStock(RecordID, qty, locationID, UserID, userS)
    End Function

    Public Function StockTakeRecordUpdate(recordID As Integer, StatusID As Integer, RecordName As String,
                                          updateAction As String, UserID As Integer, userS As String) As Integer Implements IOperations.StockTakeRecordUpdate
        Return InvtrnDB.StockTakeRecordUpdate(recordID, StatusID, RecordName, updateAction, UserID, userS)
    End Function

    ''' <summary>
    ''' Lot and serial members below all use InvBsDB. Record loads take RecordID or
    ''' AlternativeRecordNo with a text rptType.
    ''' </summary>
    Public Function LotRecord(RecordID As Integer, AlternativeRecordNo As String, rptType As String, UserID As Integer, userS As String) As DataSet Implements IOperations.LotRecord
        Return InvBsDB.LotRecord(RecordID, AlternativeRecordNo, rptType, UserID, userS)
    End Function

    Public Function LotHeaderList(gl As glData, ItemNo As String, UserID As Integer, userS As String) As DataTable Implements IOperations.LotHeaderList
        Return InvBsDB.LotHeaderList(gl.fromDate, gl.tillDate, ItemNo, UserID, userS)
    End Function

    Public Function LotHeaderUpdate(ByVal RecordID As Integer, ByVal LocationID As Integer, ByVal ItemNumber As String, ByVal RecordNo As String,
                                    updateAction As String, UserID As Integer, userS As String) As Integer Implements IOperations.LotHeaderUpdate
        Return InvBsDB.LotHeaderUpdate(RecordID, LocationID, ItemNumber, RecordNo, updateAction, UserID, userS)
    End Function

    Public Function SerialHeaderList(gl As glData, ItemNoFilter As String, UserID As Integer, userS As String) As DataTable Implements IOperations.SerialHeaderList
        Return InvBsDB.SerialHeaderList(gl.fromDate, gl.tillDate, ItemNoFilter, UserID, userS)
    End Function

    Public Function SerialHeaderUpdate(ByVal RecordID As Integer, ByVal LocationID As Integer, ByVal ItemNumber As String, ByVal RecordNo As String,
                                        ByVal StatusID As Integer, updateAction As String, UserID As Integer, userS As String) As Integer Implements IOperations.SerialHeaderUpdate
        Return InvBsDB.SerialHeaderUpdate(RecordID, LocationID, ItemNumber, RecordNo, StatusID, updateAction, UserID, userS)
    End Function

    Public Function SerialRecord(RecordID As Integer, AlternativeRecordNo As String, rptType As String, UserID As Integer, userS As String) As DataSet Implements IOperations.SerialRecord
        Return InvBsDB.SerialRecord(RecordID, AlternativeRecordNo, rptType, UserID, userS)
    End Function

    Public Function SerialHeaderbyLocation(LocationID As Integer, ItemNumber As String, StatusID As Integer,
                                           UserID As Integer, userS As String) As DataTable Implements IOperations.SerialHeaderbyLocation
        Return InvBsDB.SerialHeaderbyLocation(LocationID, ItemNumber, StatusID, UserID, userS)
    End Function

    ''' <summary>
    ''' All rows of dt go to LocationID in a single InvBsDB call.
    ''' </summary>
    Public Function SerialMoveLocations(dt As DataTable, LocationID As Integer, UserID As Integer, userS As String) As Integer Implements IOperations.SerialMoveLocations
        Return InvBsDB.SerialMoveLocations(dt, LocationID, UserID, userS)
    End Function

    Public Function SerialShippingSerialisedLoad(WorkOrderID As Integer, AlternateShipRecordID As Integer,
                                        SerialID As Integer, UserID As Integer, userS As String) As DataTable Implements IOperations.SerialShippingSerialisedLoad
        Return InvBsDB.SerialShippingSerialisedLoad(WorkOrderID, AlternateShipRecordID, SerialID, UserID, userS)
    End Function

    ''' <summary>
    ''' rpt is a RptNoDates value, so this list takes no period.
    ''' </summary>
    Public Function rptInventoryItemFilterList(rpt As RptNoDates, FilterID As Integer, UserID As Integer, userS As String) As DataTable Implements IOperations.rptInventoryItemFilterList
        Return InvRptDB.rptInventoryItemFilterList(rpt, FilterID, UserID, userS)
    End Function

    Public Function rptInventoryLists(rpt As InventoryLists, gl As glData, UserID As Integer, userS As String) As DataTable Implements IOperations.rptInventoryLists
        Return InvRptDB.rptInventoryLists(rpt, gl.fromDate, gl.tillDate, UserID, userS)
    End Function

    ''' <summary>
    ''' filterBy and valMethod are text selectors forwarded with the gl period to InvRptDB.loadVal.
    ''' </summary>
    Public Function rptInvValuation(filterBy As String, valMethod As String, gl As glData, UserID As Integer, userS As String) As DataTable Implements IOperations.rptInvValuation
        Return InvRptDB.loadVal(filterBy, valMethod, gl.fromDate, gl.tillDate, UserID, userS)
    End Function

    Public Function Attributes(typeclassmatID As Integer, TypeClassMat As String, UserID As Integer, userS As String) As DataTable Implements IOperations.Attributes
        Return InvRptDB.loadAttrib(typeclassmatID, TypeClassMat, UserID, userS)
    End Function

    Public Function rptInvUsage(itd As glData, rpttype As String, UserID As Integer, userS As String) As DataTable Implements IOperations.rptInvUsage
        Return InvRptDB.loadUsage(itd.fromDate, itd.tillDate, rpttype, UserID, userS)
    End Function

    Public Function rptInvAssyItemsIndex(CategoryID As Integer, LevelsID As Integer, UserID As Integer, userS As String) As DataTable Implements IOperations.rptInvAssyItemsIndex
        Return InvRptDB.assyNos(CategoryID, LevelsID, UserID, userS)
    End Function

    Public Function rptInvDebitCreditSummary(itd As glData, isSummary As Boolean, TransactionTypeID As Integer, UserID As Integer, userS As String) As DataTable Implements IOperations.rptInvDebitCreditSummary
        Return InvRptDB.loadDebitCreditSummary(itd.fromDate, itd.tillDate, isSummary, TransactionTypeID, UserID, userS)
    End Function

    Public Function rptInvDebitLineDetail(itd As glData, TransactionTypeID As Integer, ItemNo As String, UserID As Integer, userS As String) As DataTable Implements IOperations.rptInvDebitLineDetail
        Return InvRptDB.loadDebitCreditLineItems(itd.fromDate, itd.tillDate, TransactionTypeID, ItemNo, UserID, userS)
    End Function

    ''' <summary>
    ''' BranchID, rpt and debitcredit are forwarded with itd's dates to InvRptDB.loadTransferLog.
    ''' </summary>
    Public Function rptInvStockTransferLog(itd As glData, BranchID As Integer, rpt As String, debitcredit As String, UserID As Integer, userS As String) As DataTable Implements IOperations.rptInvStockTransferLog

        Return InvRptDB.loadTransferLog(itd.fromDate, itd.tillDate, BranchID, rpt, debitcredit, UserID, userS)
    End Function

    Public Function rptOrderLineDetails(gl As serviceDataContracts.glData, rptType As String, ItemNo As String, UserID As Integer, userS As String) As DataTable Implements IOperations.rptOrderLineDetails
        Return InvRptDB.rptItemPrices(gl.fromDate, gl.tillDate, rptType, ItemNo, UserID, userS)
    End Function

    Public Function rptStockTake(RecordID As Integer, UserID As Integer, userS As String) As DataSet Implements IOperations.rptStockTake
        Return InvRptDB.loadStockTakeVariance(RecordID, UserID, userS)
    End Function

    Public Function rptStockTakes(gl As serviceDataContracts.glData, UserID As Integer, userS As String) As DataTable Implements IOperations.rptStockTakes
        Return InvRptDB.loadStockTakes(gl.fromDate, gl.tillDate, UserID, userS)
    End Function

    ''' <summary>
    ''' Receipt of order lines for an account under one AdviceNoteNo, handled entirely by
    ''' recDB.insert.
    ''' </summary>
    Public Function receiveOrderLines(dt As DataTable, AccountID As Integer, AdviceNoteNo As String, TransactionTypeID As Integer, UserID As Integer, userS As String) As Integer Implements IOperations.receiveOrderLines
        Return recDB.insert(dt, AccountID, AdviceNoteNo, TransactionTypeID, UserID, userS)
    End Function

    ''' <summary>
    ''' Rows of dt are released through InvSRODB.sroRel with one DateRequired for all of them.
    ''' </summary>
    Public Function releaseReOrderItemsAsJobNos(dt As DataTable, DateRequired As Date, UserID As Integer, userS As String) As Boolean Implements IOperations.releaseReOrderItemsAsJobNos
        Return InvSRODB.sroRel(dt, DateRequired, UserID, userS)
    End Function

    Public Function loadReOrderItems(ShowAllTriggers As Boolean, ShowNegativeRequirements As Boolean,
                                     LocationTypeID As Integer, UserID As Integer, userS As String) As DataTable Implements IOperations.loadReOrderItems
        Return InvSRODB.loadReOrderItems(ShowAllTriggers, ShowNegativeRequirements, LocationTypeID, UserID, userS)
    End Function

    Public Function StockReOrderItemUpdate(ItemNumber As String, ReOrderLevel As Integer, ReOrderQty As Integer,
                                           UserID As Integer, userS As String) As Integer Implements IOperations.StockReOrderItemUpdate
        Return InvSRODB.sroItemUpdate(ItemNumber, ReOrderLevel, ReOrderQty, UserID, userS)
    End Function

    ''' <summary>
    ''' Has no access keyword, and class members without one are Public in Visual Basic. Served by
    ''' masDB.forecast.
    ''' </summary>
    Function Planned(gl As glData, ShowRequirements As Boolean, RequirementsLocationTypeID As Integer, UserID As Integer, userS As String) As DataTable Implements IOperations.Planned
        Return masDB.forecast(gl.fromDate, gl.tillDate, ShowRequirements, RequirementsLocationTypeID, UserID, userS)

    End Function


    Public Function masActSum(gl As glData, rptType As String, UserID As Integer, userS As String) As DataSet Implements IOperations.masActSum
        Return masDB.activitySummary(gl.fromDate, gl.tillDate, rptType, UserID, userS)
    End Function

    ''' <summary>
    ''' The purchase-order version of the ship-method change, through poDB. updateShipMethodID
    ''' further down uses ShippingDB.
    ''' </summary>
    Public Function poLinesUpdateShipMethodID(dt As DataTable, ShipMethodID As Integer, UserID As Integer, userS As String) As Integer Implements IOperations.poLinesUpdateShipMethodID
        Return poDB.updateShipMethodID(dt, ShipMethodID, UserID, userS)
    End Function

    Public Function ItemAltSuppliersLoad(ItemNumber As String, UserID As Integer, userS As String) As DataSet Implements IOperations.ItemAltSuppliersLoad
        Return podb.AlternateSupplier(ItemNumber, UserID, userS)
    End Function

    Public Function poLinesAccountIndex(rptType As String, ShowPrintedList As Boolean, AccountID As Integer, UserID As Integer, userS As String) As DataTable Implements IOperations.poLinesAccountIndex
        Return poDB.LinesAccountIndex(rptType, ShowPrintedList, AccountID, UserID, userS)
    End Function

    Public Function poLinesLoad(AccountID As Integer, OrderLoaded As Boolean, OptionalAddressIDFilter As Integer, OptionalShipMethodIFilter As Integer, OptionalDSFilter As Integer, UserID As Integer, userS As String) As DataSet Implements IOperations.poLinesLoad
        Return poDB.LinesLoad(AccountID, OrderLoaded, OptionalAddressIDFilter, OptionalShipMethodIFilter, OptionalDSFilter, UserID, userS)
    End Function

    ''' <summary>
    ''' Updates the printed lines of dt with the acknowledgement, ship method, status, currency,
    ''' address and drop-ship values in one poDB call.
    ''' </summary>
    Public Function poLinesPrtUpdate(dt As DataTable, AckDate As String, ShipMethodID As Integer, AccountID As Integer, StatusID As Integer,
                                     CurrencyID As Integer, AddressID As Integer, dsLine As Integer,
                                     dsCustomerID As Integer, UserID As Integer, userS As String) As Boolean Implements IOperations.poLinesPrtUpdate
        Return poDB.LinesPrtUpdate(dt, AckDate, ShipMethodID, AccountID, StatusID, CurrencyID, AddressID, dsLine, dsCustomerID, UserID, userS)
    End Function

    ''' <summary>
    ''' Changes one JobNoID's quantity, status, dates, contract, price, supplier and unit together
    ''' through poDB.LineUpdate.
    ''' </summary>
    Public Function poLineUpdate(JobNoID As Integer, OrderQty As Integer, StatusID As Integer, Daterequired As Date, AckDate As String,
                          ContractNo As String, UnitPrice As Decimal, AccountID As Integer, OrderLoaded As Boolean,
                          uomID As Integer, UserID As Integer, userS As String) As Boolean Implements IOperations.poLineUpdate
        Return poDB.LineUpdate(JobNoID, OrderQty, StatusID, Daterequired, AckDate, ContractNo, UnitPrice, AccountID, OrderLoaded, uomID, UserID, userS)
    End Function

    Public Function poLineAddressUpdate(JobNoID As Integer, AddressID As Integer, ShipMethodID As Integer, isDropShip As Integer, CustomerID As Integer, UserID As Integer, userS As String) As Boolean Implements IOperations.poLineAddressUpdate
        Return poDB.LineAddessUpdate(JobNoID, AddressID, ShipMethodID, isDropShip, CustomerID, UserID, userS)
    End Function


    ''' <summary>
    ''' Exposed on IOperations but served by suRptDB.loadCurrentOrders.
    ''' </summary>
    Public Function poCurrentOrdersLoad(gl As glData, rpttype As String, AlternateLineNoSearch As String, UserID As Integer, userS As String) As DataTable Implements IOperations.poCurrentOrdersLoad
        Return suRptDB.loadCurrentOrders(gl.fromDate, gl.tillDate, rpttype, AlternateLineNoSearch, UserID, userS)
    End Function

    Public Function poJobDetailsLoad(JobNoID As Integer, UserID As Integer, UserS As String) As DataSet Implements IOperations.poJobDetailsLoad
        Return PlnReportsDB.PurchasingJobDetailsLoad(JobNoID, UserID, UserS)
    End Function

    Public Function CustomerNameVerify(accName As String, UserID As Integer, userS As String) As DataTable Implements ISales.CustomerNameVerify
        Return cuAdminDB.VerifyRecordName(accName, UserID, userS)
    End Function
    Public Function CustomerUserNameVerify(userName As String, UserID As Integer, userS As String) As DataTable Implements ISales.CustomerUserNameVerify
        Return cuAdminDB.RecordUserNameVerify(userName, UserID, userS)
    End Function

    Public Function CustomerDelete(AccountID As Integer, UserID As Integer, userS As String) As Integer Implements ISales.CustomerDelete
        Return cuAdminDB.RecordDelete(AccountID, UserID, userS)
    End Function

    ''' <summary>
    ''' Creates a customer. A positive OpeningBalance first fetches a GeneralJournal number for the
    ''' debtors account, in a short transaction of its own. cuAdminDB.RecordInsert then receives
    ''' that number, or 0 when there is no balance. If no number can be fetched, 0 is returned and
    ''' no customer is written.
    ''' </summary>
    Public Function CustomerInsert(Name As String, PriceTypeID As Integer, CurrencyID As Integer, CustomerStatusID As Integer,
                                   RegionID As Integer, ShipMethodID As Integer, TaxCodeID As Integer,
                                   creditlimit As Decimal, taxno As String, debitorsID As Integer, EquityAccountID As Integer,
                                   OpeningBalance As Decimal, WebSite As String, UserName As String, PassWord As String,
                                   UserID As Integer, userS As String) As Integer Implements ISales.CustomerInsert


        Dim JournalNo = 0
        ' Only a balance above zero asks for a journal; a zero or negative OpeningBalance goes
        ' through with JournalNo 0.
        If OpeningBalance > 0 Then
            ' A separate TransactionsDB whose transaction covers only the journal-number request.
            Dim db2 = New TransactionsDB
            db2.setTransaction()
            JournalNo = db2.getJournalReference(glJournalCategories.GeneralJournal, debitorsID, "Opening Balance", glTrnTypes.OpeningBal)
            ' Committed straight away, before RecordInsert runs, so the journal number stays
            ' issued whether or not the customer insert later succeeds.
            db2.commitTransaction()
            If JournalNo = 0 Then Return 0

        End If

        Return cuAdminDB.RecordInsert(Name, PriceTypeID, CurrencyID, CustomerStatusID, RegionID,
                                 ShipMethodID, TaxCodeID, creditlimit, taxno, JournalNo,
                                 debitorsID, EquityAccountID, OpeningBalance, WebSite, UserName, PassWord, UserID, userS)
    End Function

    ''' <summary>
    ''' Imports customers from dt. One GeneralJournal number is fetched for the whole batch when the
    ''' total of positive opening balances is above zero. Returns False if that number cannot be
    ''' fetched, otherwise cuAdminDB.RecordsImport's result.
    ''' </summary>
    Public Function CustomerImport(dt As DataTable, addressnameaccounts As String, addressnameshipto As String,
                                   debitorsID As Integer, EquityAccountID As Integer, UserID As Integer, userS As String) As Boolean Implements ISales.CustomerImport
        Dim JournalNo = 0


        ' Nothing for a Decimal is zero, so the running total starts at 0.
        Dim openingBal As Decimal = Nothing
        For i = 0 To dt.Rows.Count - 1
            ' Only positive OpeningBal values count. For rows with 100, -20 and 50, the total is
            ' 150. The total only decides whether a journal is needed; the rows themselves go to
            ' RecordsImport unchanged.
            If dt.Rows(i)("OpeningBal") > 0 Then
                openingBal = openingBal + dt.Rows(i)("OpeningBal")
            End If
        Next
        If openingBal > 0 Then
            Dim db2 = New TransactionsDB
            db2.setTransaction()
            JournalNo = db2.getJournalReference(glJournalCategories.GeneralJournal, debitorsID, "Opening Balance", glTrnTypes.OpeningBal)
            db2.commitTransaction()
            If JournalNo = 0 Then Return False

        End If

        ' Every imported row shares the single JournalNo, which is 0 when no row has a positive
        ' opening balance.
        Return cuAdminDB.RecordsImport(dt, addressnameaccounts, addressnameshipto, JournalNo, debitorsID, EquityAccountID, UserID, userS)
    End Function

    Public Function CustomerFind(rptType As String, Column As Integer, searchString As String,
                                 RestrictedSearch As Boolean, ListActiveAccounts As Boolean, UserID As Integer, userS As String) As DataTable Implements ISales.CustomerFind
        Return cuAdminDB.RecordsFind(rptType, Column, searchString, RestrictedSearch, ListActiveAccounts, UserID, userS)
    End Function

    ''' <summary>
    ''' Crux and CeeFer are forwarded unchanged to cuAdminDB.RecordLoginUpdate.
    ''' </summary>
    Public Function CustomerLoginUpdate(AccountID As Integer, Crux As String,
                                        CeeFer As String, UserID As Integer, userS As String) As Integer Implements ISales.CustomerLoginUpdate
        Return cuAdminDB.RecordLoginUpdate(AccountID, Crux, CeeFer, UserID, userS)
    End Function

    ''' <summary>
    ''' CreditLimit and Discount arrive as Strings and are handed on as text, so any conversion
    ''' happens in cuAdminDB.
    ''' </summary>
    Public Function CustomerUpdate(AccountID As Integer, AccountName As String, PriceTypeID As Integer, CustomerStatusID As Integer,
                                   RegionID As Integer, CreditLimit As String, ShipMethodID As Integer, TaxNo As String, TaxCodeID As Integer,
                                   Discount As String, Website As String, IsActive As Boolean, UserID As Integer, userS As String) As Integer Implements ISales.CustomerUpdate

        Return cuAdminDB.RecordUpdate(AccountID, AccountName, PriceTypeID, CustomerStatusID, RegionID, CreditLimit, ShipMethodID, TaxNo, TaxCodeID,
                                      Discount, Website, IsActive, UserID, userS)


    End Function

    Public Function ContractHdrVerify(AccountID As Integer, ContractNo As String, UserID As Integer, userS As String) As DataTable Implements ISales.ContractHdrVerify
        Return cuAdminDB.ContractHdrVerify(AccountID, ContractNo, UserID, userS)
    End Function

    ''' <summary>
    ''' Contract rows for an account are inserted in one call, with Ledger as a String.
    ''' </summary>
    Public Function ContractsInsert(dt As DataTable, Ledger As String,
                                    AccountID As Integer, UserID As Integer, userS As String) As Integer Implements ISales.ContractsInsert
        Return cuAdminDB.ContractsInsert(dt, Ledger, AccountID, UserID, userS)
    End Function


    Public Function ContractsLoad(AccountID As Integer, Ledger As String, UserID As Integer, userS As String) As DataTable Implements ISales.ContractsLoad
        Return cuAdminDB.ContractsLoad(AccountID, Ledger, UserID, userS)
    End Function
    ''' <summary>
    ''' One contract line by TransactionID. DefaultContract, uomID and updateAction text go with the
    ''' price and quantity fields.
    ''' </summary>
    Public Function ContractUpdate(TransactionID As Long, AccountID As Integer, ContractNo As String, MinQty As Integer,
                        UnitPrice As Decimal, LeadTime As Integer, DefaultContract As Boolean, Ledger As String, uomID As Integer, updateAction As String,
                        UserID As Integer, userS As String) As Integer Implements ISales.ContractUpdate
        Return cuAdminDB.ContractUpdate(TransactionID, AccountID, ContractNo, MinQty, UnitPrice, LeadTime, DefaultContract, Ledger, uomID, updateAction, UserID, userS)
    End Function

    ''' <summary>
    ''' Customer reports from here on use curptDB, spelled variously as CurptDB, curptdb and
    ''' CurPTDB, which are all the same identifier.
    ''' </summary>
    Public Function CustomerListLoad(rptType As String, StatusID As Integer, ListActiveAccounts As Boolean, UserID As Integer, userS As String) As DataTable Implements ISales.CustomerListLoad
        Return curptDB.RecordsListLoad(rptType, StatusID, ListActiveAccounts, UserID, userS)
    End Function

    Function rptAttributesSL(Attribute As String, gl As serviceDataContracts.glData, AccountID As Integer, UserID As Integer, userS As String) As DataTable Implements ISales.rptAttributesSL
        Return curptDB.loadAttributeSale(Attribute, gl.fromDate, gl.tillDate, AccountID, UserID, userS)
    End Function

    Public Function CustomerActivityItemShipments(gl As serviceDataContracts.glData, OptionalAccountID As Integer, UserID As Integer, userS As String) As DataTable Implements ISales.CustomerActivityItemShipments
        Return curptDB.CustomerActivityItemShipments(gl.fromDate, gl.tillDate, OptionalAccountID, UserID, userS)
    End Function

    ''' <summary>
    ''' IncludeCredit is the customer-side flag; the supplier version, indexRptByBalance, takes
    ''' IncludeDebit instead.
    ''' </summary>
    Public Function indexRptByBalanceSL(gl As glData, Balance As Decimal, excludeZeroBalance As Boolean, IncludeCredit As Boolean, UserID As Integer, userS As String) As DataSet Implements ISales.indexRptByBalanceSL
        Return curptdb.indexRptByBalance(gl.fromDate, gl.tillDate, Balance, excludeZeroBalance, IncludeCredit, UserID, userS)
    End Function

    Public Function NewCustomersAdded(gl As glData, UserID As Integer, userS As String) As DataTable Implements ISales.NewCustomersAdded
        Return curptDB.NewCustomersAdded(gl.fromDate, gl.tilldate, UserID, userS)
    End Function

    Public Function activitySummaryMainPage(gl As glData, AccountID As Integer, UserID As Integer, userS As String) As DataSet Implements ISales.activitySummaryMainPage
        Return CurPTDB.activitySummary(gl.fromDate, gl.tillDate, AccountID, UserID, userS)
    End Function

    Public Function CustomerActivityShipments(gl As serviceDataContracts.glData, UserID As Integer, userS As String) As DataTable Implements ISales.CustomerActivityShipments
        Return curptDB.CustomerActivityShipments(gl.fromDate, gl.tillDate, UserID, userS)
    End Function

    Public Function activitySummaryQuotes(AccountID As Integer, gl As glData, UserID As Integer, userS As String) As DataSet Implements ISales.activitySummaryQuotes
        Return CurptDB.activitySummaryQuotes(AccountID, gl.fromDate, gl.tillDate, UserID, userS)
    End Function

    Public Function creditControlAnaysis(Days As Integer, UserID As Integer, userS As String) As DataSet Implements ISales.creditControlAnaysis
        Return curptDB.creditControlAnaysis(Days, UserID, userS)
    End Function

    Public Function rptSalesShipmentsPeriod(gl As serviceDataContracts.glData, OptionalStatusID As Integer, OptionalAccountID As Integer,
                                            OptionalItemNo As String, rptType As Integer, UserID As Integer, userS As String) As DataSet Implements ISales.rptSalesShipmentsPeriod
        Return curptDB.loadPeriodSales(gl.fromDate, gl.tillDate, OptionalStatusID, OptionalAccountID, OptionalItemNo,
                                   rptType, UserID, userS)
    End Function

    Public Function rptPeriodSalesOrdersReceived(gl As serviceDataContracts.glData, AccountID As Integer, rpttype As String, AlternateLineNoSearch As String, UserID As Integer, userS As String) As DataTable Implements ISales.rptPeriodSalesOrdersReceived
        Return CurptDB.loadPeriodOrdersReceived(gl.fromDate, gl.tillDate, AccountID, rpttype, AlternateLineNoSearch, UserID, userS)
    End Function

    ''' <summary>
    ''' The journal category is fixed to CustomerPayments here; only Reference comes from the
    ''' caller.
    ''' </summary>
    Public Function AutoPayUnpostedPrePayments(Reference As String, UserID As Integer, userS As String) As Integer Implements ISales.AutoPayUnpostedPrePayments
        Return oeDB.AutoPayUnpostedPayments(Reference, glJournalCategories.CustomerPayments, UserID, userS)
    End Function

    Public Function activitySummaryOE(gl As glData, UserID As Integer, userS As String) As DataSet Implements ISales.activitySummaryOE
        Return oeDB.activitySummaryOE(gl.fromDate, gl.tillDate, UserID, userS)
    End Function

    Public Function activitySummarySP(gl As glData, rptType As String, UserID As Integer, userS As String) As DataSet Implements ISales.activitySummarySP
        'prePayments ActivitySummary

        Return oeDB.activitySummarySP(gl.fromDate, gl.tillDate, rptType, UserID, userS)
    End Function

    ''' <summary>
    ''' trnTypeID and NotPosted narrow the prepaid report for the gl period.
    ''' </summary>
    Public Function loadPrePaidTrnReport(gl As glData, trnTypeID As Integer, NotPosted As Boolean, UserID As Integer, userS As String) As DataSet Implements ISales.loadPrePaidTrnReport
        Return oeDB.loadPrePaidTrnReport(gl.fromDate, gl.tillDate, trnTypeID, NotPosted, UserID, userS)
    End Function

    Public Function DeletePrepaidRecordBeforePosting(TransactionID As Integer, UserID As Integer, userS As String) As Integer Implements ISales.DeletePrepaidRecordBeforePosting
        Return oeDB.DeletePrepaidRecordBeforePosting(TransactionID, UserID, userS)
    End Function

    Public Function oeGetPrices(AccountID As Integer, ItemNo As String, UserID As Integer, userS As String) As DataTable Implements ISales.oeGetPrices
        Return oedb.GetPrices(AccountID, ItemNo, UserID, userS)
    End Function

    Public Function oeAckload(AccountID As Integer, rpttype As String, UserID As Integer, userS As String) As DataTable Implements ISales.oeAckload
        Return oedb.loadAck(AccountID, rpttype, UserID, userS)
    End Function

    Public Function oeAckloadByLineNo(gl As glData, rpttype As String, AccountID As Integer, AlternateLineNoSearch As String, UserID As Integer, userS As String) As DataTable Implements ISales.oeAckloadByLineNo
        Return oeDB.loadAckByLineNo(gl.fromDate, gl.tillDate, rpttype, AccountID, AlternateLineNoSearch, UserID, userS)
    End Function

    ''' <summary>
    ''' Of gl, only fromDate is forwarded. tillDate is not used by the acknowledgement update.
    ''' </summary>
    Public Function oeAckUpdate(WorkOrderID As Integer, gl As glData, OrderQty As Integer, CustOrderRef As String, UnitPrice As Decimal, ItemDiscount As Decimal,
                                AckDate As String, ShipMethodID As Integer, StatusID As Integer, ContractNo As String,
                                OrderTypeID As Integer, UserID As Integer, userS As String) As Integer Implements ISales.oeAckUpdate

        Return oeDB.updateAck(WorkOrderID, gl.fromDate, OrderQty, CustOrderRef, UnitPrice, ItemDiscount, AckDate, ShipMethodID, StatusID, ContractNo, OrderTypeID,
                              UserID, userS)
    End Function

    Public Function oeAckChgAccount(WorkOrderID As Integer, AccountID As Integer, UserID As Integer, userS As String) As Integer Implements ISales.oeAckChgAccount
        Return oeDB.updateAckChgAccount(WorkOrderID, AccountID, UserID, userS)
    End Function

    Public Function oeAckAdrUpdate(WorkOrderID As Integer, AddressID As Integer, UserID As Integer, userS As String) As Integer Implements ISales.oeAckAdrUpdate
        Return oeDB.updateAckAdr(WorkOrderID, AddressID, UserID, userS)
    End Function

    Public Function oeAckDel(WorkOrderID As Integer, UserID As Integer, userS As String) As Integer Implements ISales.oeAckDel
        Return oeDB.deleteAck(WorkOrderID, UserID, userS)
    End Function

    ''' <summary>
    ''' Returns the WorkOrderID produced by oeDB.InsertWO. The order lines and the point-of-sale
    ''' payments are passed as two separate tables.
    ''' </summary>
    Public Function OrderLinesInsert(dtOrderLines As DataTable, dtPosPayments As DataTable, AccountID As Integer, AddressID As Integer, ShipMethodID As Integer, CustomerOrderRef As String, SalesOrderRef As String,
                                     datereq As Date, orderPolicy As Integer, CurrencyID As Integer, ConversionRate As Decimal, spDiscountPercentage As Decimal, spDiscountID As Integer,
                                     vcrValue As Decimal, vcrID As Integer, UserID As Integer, userS As String) As Integer Implements ISales.OrderLinesInsert

        Dim WorkOrderID As Integer
        WorkOrderID = oeDB.InsertWO(dtOrderLines, dtPosPayments, AccountID, AddressID, ShipMethodID, CustomerOrderRef, SalesOrderRef,
                                    datereq, CurrencyID, ConversionRate, orderPolicy, spDiscountPercentage, spDiscountID, vcrValue, vcrID, UserID, userS)
        Return WorkOrderID
    End Function

    ''' <summary>
    ''' Served by oeDB.IssueUnreservedStock; the rows of dt are issued for the account and warehouse
    ''' under the two references.
    ''' </summary>
    Public Function consIssue(dt As DataTable, SalesOrderRef As String, CustomerRef As String,
                                  AccountID As Integer, tranTypeID As Integer, OrderTypeID As Integer,
                                  AddressID As Integer, WarehouseID As Integer, UserID As Integer, userS As String) As Integer Implements ISales.consIssue

        Return oeDB.IssueUnreservedStock(dt, SalesOrderRef, CustomerRef, AccountID, tranTypeID, OrderTypeID, AddressID, WarehouseID, UserID, userS)

    End Function

    Public Function loadConsHistory(gl As glData, AccountID As Integer, OrderTypeID As Integer, UserID As Integer, userS As String) As DataTable Implements ISales.loadConsHistory
        Return oeDB.loadConsHistory(gl.fromDate, gl.tillDate, AccountID, OrderTypeID, UserID, userS)


    End Function
    ''' <summary>
    ''' TransactionID and the result are Longs; updateAction text chooses the change to the contact
    ''' log entry.
    ''' </summary>
    Public Function ContactLogUpdate(ByVal TransactionID As Long, ByVal AccountID As Integer, ByVal Description As String, ByVal Contact As String, updateAction As String,
                                     UserID As Integer, userS As String) As Long Implements ISales.ContactLogUpdate
        Return oeDB.ContactLogUpdate(TransactionID, AccountID, Description, Contact, updateAction, UserID, userS)

    End Function
    Public Function loadContactLog(AccountID As Integer, UserID As Integer, userS As String) As DataTable Implements ISales.loadContactLog
        Return oeDB.loadContactLog(AccountID, UserID, userS)
    End Function

    Public Function loadSalesTrends(OPtionalItemNo As String, gl As serviceDataContracts.glData, AccountID As Integer,
                                    isWeek As Boolean, rpt As String, UserID As Integer, userS As String) As DataTable Implements ISales.loadSalesTrends
        Return oedb.loadSalesTrends(OPtionalItemNo, gl.fromDate, gl.tillDate, accountID, isWeek, rpt, UserID, userS)
    End Function

    ''' <summary>
    ''' cat is a CatalogDisplay value forwarded with the rows; a DataSet comes back.
    ''' </summary>
    Public Function QuotationAddToDoc(dt As DataTable, cat As CatalogDisplay, UserID As Integer, userS As String) As DataSet Implements ISales.QuotationAddToDoc

        Return oeDB.QuotationAddToDoc(dt, cat, UserID, userS)
    End Function

    ''' <summary>
    ''' Quotation IDs come from cpDB.GetQuoID, not from oeDB like the other quotation members.
    ''' </summary>
    Public Function QuotationIDget(AccountID As Integer, SourceID As Integer, UserID As Integer, userS As String) As String Implements ISales.QuotationIDget

        Return cpDB.GetQuoID(AccountID, SourceID, UserID, userS)

    End Function

    ''' <summary>
    ''' A Sub, so the caller gets no result back.
    ''' </summary>
    Public Sub QuotationCurrentHdrUpdate(QuotationID As Integer, QuotationName As String, StatusID As Integer, UserID As Integer, userS As String) Implements ISales.QuotationCurrentHdrUpdate
        oeDB.QuotationCurrentHdrUpdate(QuotationID, QuotationName, StatusID, UserID, userS)
    End Sub

    ''' <summary>
    ''' TransferOnlyQuotatonID is forwarded last, before the user pair, with the quotation rows and
    ''' header fields.
    ''' </summary>
    Public Function QuotationCurrentInsert(dtRecords As DataTable, AccountID As Integer, ShipMethodID As Integer, QuotationNo As String,
                                           QuotationName As String, StatusID As Integer, CurrencyID As Integer,
                                           TransferOnlyQuotatonID As Integer, UserID As Integer, userS As String) As Integer Implements ISales.QuotationCurrentInsert
        Return oeDB.QuotationCurrentInsert(dtRecords, AccountID, ShipMethodID, QuotationNo, QuotationName, StatusID, CurrencyID, TransferOnlyQuotatonID, UserID, userS)
    End Function

    Public Function QuotationHdrs(gl As glData, rpt As Quotations, OptionalAccountID As Integer, OptionalQuotationID As Integer, UserID As Integer,
                                  userS As String) As DataTable Implements ISales.QuotationHdrs

        Return oeDB.QuotationHdrs(gl.fromDate, gl.tillDate, rpt, OptionalAccountID, OptionalQuotationID, UserID, userS)

    End Function

    Public Function QuotationItemsLoad(QuotationID As Integer, UserID As Integer, userS As String) As DataTable Implements ISales.QuotationItemsLoad
        Return oeDB.QuotationItemsLoad(QuotationID, UserID, userS)
    End Function
    ''' <summary>
    ''' Inserts a quotation for a prospect, with the full contact and address details, in one call
    ''' returning Boolean.
    ''' </summary>
    Public Function QuotationNCInsert(dtRecords As DataTable, QuotationNo As String, QuotationName As String, CustomerName As String,
                                      DiscountPercentage As Decimal, ShipMethodID As Integer, eMail As String, TelNo As String,
                                      Contact As String, AddLine1 As String, AddLine2 As String, AddLine3 As String, AddPostCode As String,
                                      AddCountry As String, RegionID As Integer, taxLocationID As Integer, TypeID As Integer,
                                      CurrencyID As Integer, UserID As Integer, userS As String) As Boolean Implements ISales.QuotationNCInsert
        Return oeDB.QuotationNCInsert(dtRecords, QuotationNo, QuotationName, CustomerName, DiscountPercentage, ShipMethodID, eMail, TelNo,
                                      Contact, AddLine1, AddLine2, AddLine3, AddPostCode, AddCountry, RegionID, taxLocationID, TypeID, CurrencyID, UserID, userS)
    End Function

    Public Function QuotationProspectiveHdrUpdate(QuoID As Integer, QuotationName As String, Contact As String, eMail As String, telNo As String,
                                                      CustomerName As String, UserID As Integer, userS As String) As Integer Implements ISales.QuotationProspectiveHdrUpdate
        Return oeDB.QuotationProspectiveHdrUpdate(QuoID, QuotationName, Contact, eMail, telNo,
                                         CustomerName, UserID, userS)

    End Function

    ''' <summary>
    ''' Delete is an Integer, not a Boolean, and this Sub returns nothing.
    ''' </summary>
    Public Sub QuotationStatusUpdate(QuotationID As Integer, Delete As Integer, UserID As Integer, userS As String) Implements ISales.QuotationStatusUpdate
        oeDB.QuotationStatusUpdate(QuotationID, Delete, UserID, userS)
    End Sub

    Public Function DiscountUpdate(DiscountID As Integer, discName As String, disDescription As String, StatusID As Integer, Percentage As Decimal, updateAction As String,
                                      UserID As Integer, userS As String) As Integer Implements ISales.DiscountUpdate
        Return oeDB.DiscountUpdate(DiscountID, discName, disDescription, StatusID, Percentage, updateAction, UserID, userS)
    End Function

    ''' <summary>
    ''' rptType is an Integer selector forwarded with the gl period to oeDB.loadDiscounts.
    ''' </summary>
    Public Function DiscountIndex(gl As serviceDataContracts.glData, rptType As Integer, UserID As Integer, userS As String) As DataTable Implements ISales.DiscountIndex
        Return oeDB.loadDiscounts(gl.fromDate, gl.tillDate, rptType, UserID, userS)

    End Function

    Public Function loadWOLineCurrentHeader(WorkOrderID As Integer, UserID As Integer, userS As String) As DataTable Implements ISales.loadWOLineCurrentHeader
        Return oedb.loadWOCurrentHeader(WorkOrderID, UserID, userS)
    End Function

    ''' <summary>
    ''' The work-order line is found by RecordID or AlternateRecordNo.
    ''' </summary>
    Public Function loadWOLineDetails(RecordID As Integer, AlternateRecordNo As String, UserID As Integer, UserS As String) As DataSet Implements ISales.loadWOLineDetails
        Return oedb.loadWOLineDetails(RecordID, AlternateRecordNo, UserID, UserS)
    End Function

    Public Function reInstateWorkOrderID(WorkOrderID As Integer, UserID As Integer, UserS As String) As Integer Implements ISales.reInstateWorkOrderID
        Return oeDB.reInstateWorkOrderID(WorkOrderID, UserID, UserS)
    End Function

    Public Function VoucherJournalLoad(gl As glData, AccountID As Integer, filterID As Integer, UserID As Integer, userS As String) As DataTable Implements ISales.VoucherJournalLoad
        Return oeDB.VoucherJournalLoad(gl.fromDate, gl.tillDate, AccountID, filterID, UserID, userS)
    End Function

    ''' <summary>
    ''' Days is forwarded with CodeID and AccountID; updateAction text chooses the change to the
    ''' voucher record.
    ''' </summary>
    Public Function VoucherRecordUpdate(RecordID As Integer, CodeID As Integer, AccountID As Integer, Days As Integer, updateAction As String, UserID As Integer, userS As String) As Integer Implements ISales.VoucherRecordUpdate
        Return oeDB.VoucherRecordUpdate(RecordID, CodeID, AccountID, Days, updateAction, UserID, userS)

    End Function


    Public Function VoucherVerify(RecordID As Long, UserID As Integer, userS As String) As DataTable Implements ISales.VoucherVerify

        Return oeDB.VoucherVerify(RecordID, UserID, userS)
    End Function

    ''' <summary>
    ''' Planning updates from here on go through plnUpdatesDB. Job allocation to a batch is added by
    ''' BatchID and removed by JobNoID alone.
    ''' </summary>
    Public Function BatchAddJobAllocation(JobNoID As Integer, BatchID As Integer, UserID As Integer, userS As String) As Integer Implements IOperations.BatchAddJobAllocation
        Return plnUpdatesDB.BatchAddJobAllocation(JobNoID, BatchID, UserID, userS)
    End Function

    Public Function BatchRemoveJobAllocation(JobNoID As Integer, UserID As Integer, userS As String) As Integer Implements IOperations.BatchRemoveJobAllocation
        Return plnUpdatesDB.BatchRemoveJobAllocation(JobNoID, UserID, userS)
    End Function

    Public Function deleteJobNo(JobNoID As Integer, UserID As Integer, userS As String) As Integer Implements IOperations.deleteJobNo
        Return plnUpdatesDB.deleteJobNo(JobNoID, UserID, userS)
    End Function

    ''' <summary>
    ''' Adds ItemNumber with OrderQty under a parent item and its job, passing AssyQty along.
    ''' </summary>
    Public Function AddItemToAssemblyOrder(ItemNumber As String, OrderQty As Integer, ParentItem As String, ParentJobNoID As Integer, AssyQty As Integer, UserID As Integer, UserS As String) As Integer Implements IOperations.AddItemToAssemblyOrder
        Return plnUpdatesDB.AddtoAssemblyOrder(ItemNumber, OrderQty, ParentItem, ParentJobNoID, AssyQty, UserID, UserS)
    End Function


    ''' <summary>
    ''' NewAckDate is text while DateReq is a Date. updateAction text chooses the change.
    ''' </summary>
    Public Function updateJobNo(ByVal JobNoID As Integer, ByVal NewAckDate As String, ByVal StatusID As Integer, ByVal BuildBuy As Boolean,
                                ByVal reserveLine As Boolean, ByVal IsBatch As Boolean,
                                updateAction As String, DateReq As Date, UserID As Integer, userS As String) As Integer Implements IOperations.updateJobNo
        Return plnUpdatesDB.updateJobNo(JobNoID, NewAckDate, StatusID, BuildBuy, reserveLine, IsBatch, updateAction, DateReq, UserID, userS)
    End Function
    Public Function updateJobNoStatus(JobNoID As Integer, StatusID As Integer, UserID As Integer, userS As String) As Integer Implements IOperations.updateJobNoStatus

        Return plnUpdatesDB.updateJobNoStatus(JobNoID, StatusID, UserID, userS)
    End Function

    Public Function updateJobNoQty(JobNoID As Integer, OrderQty As Integer, UserID As Integer, userS As String) As Integer Implements IOperations.updateJobNoQty
        Return plnUpdatesDB.updateJobNoQtyOnly(JobNoID, OrderQty, UserID, userS)
    End Function

    Public Function loadJobNoDetails(ByVal RecordID As Integer, ByVal AlternateRecordNo As String, ByVal ValidateOnly As Boolean, UserID As Integer, UserS As String) As DataSet Implements IOperations.loadJobNoDetails
        Return plnUpdatesDB.loadJobNoDetails(RecordID, AlternateRecordNo, ValidateOnly, UserID, UserS)
    End Function

    ''' <summary>
    ''' shipMethodID is typed NonStockLocations and forwarded after the transaction type.
    ''' </summary>
    Public Function StockProductionIssue(WorkOrderID As Integer, dt As DataTable, TransactionTypeID As Integer, shipMethodID As NonStockLocations, UserID As Integer, UserS As String) As Integer Implements IOperations.StockProductionIssue
        Return PlnUpdatesDB.StockProductionIssue(WorkOrderID, dt, TransactionTypeID, shipMethodID, UserID, UserS)
    End Function

    ''' <summary>
    ''' LocationID is a Long here; isComp is forwarded as a flag.
    ''' </summary>
    Public Function jobnoUseStock(JobNoID As Integer, LocationID As Long, UseQty As Integer, isComp As Boolean, UserID As Integer, userS As String) As Integer Implements IOperations.jobnoUseStock
        Return plnUpdatesDB.jobnoUseStock(JobNoID, LocationID, UseQty, isComp, UserID, userS)
    End Function
    Public Function ConvertToStockOrder(JobNoID As Integer, UserID As Integer, userS As String) As Integer Implements IOperations.ConvertToStockOrder
        ' users and userS are the same identifier.
        Return plnUpdatesDB.ConvertToStockOrder(JobNoID, UserID, users)
    End Function
    Public Function JobNoUnLoad(JobNoID As Integer, UserID As Integer, userS As String) As Integer Implements IOperations.JobNoUnLoad

        Return plnUpdatesDB.JobNoUnload(JobNoID)
    End Function


    ''' <summary>
    ''' Planning reports from here on go through PlnReportsDB, in any case spelling.
    ''' </summary>
    Public Function plnActSum(gl As glData, rptType As String, UserID As Integer, userS As String) As DataSet Implements IOperations.plnActSum

        Return PlnReportsDB.activitySummary(gl.fromDate, gl.tillDate, rptType, UserID, userS)
    End Function


    Public Function rptProductionTrends(OptionalItemNo As String, gl As glData, rptType As String, OptionalAccountID As Integer,
                                        IsWeek As Boolean, UserID As Integer, userS As String) As DataTable Implements IOperations.rptProductionTrends
        Return PlnReportsDB.ProductionTrends(OptionalItemNo, gl.fromDate, gl.tillDate, rptType, OptionalAccountID, IsWeek, UserID, userS)
    End Function

    Public Function loadDeletedOrders(gl As glData, UserID As Integer, userS As String) As DataTable Implements IOperations.loadDeletedOrders
        Return PlnReportsDB.loadDeletedOrders(gl.fromDate, gl.tillDate, UserID, userS)
    End Function

    Public Function JobNoChangeLog(JobNoID As Integer, UserID As Integer, userS As String) As DataTable Implements IOperations.JobNoChangeLog
        Return PlnReportsDB.JobNoChangeLog(JobNoID, UserID, userS)
    End Function

    Public Function BackOrdersInBatch(BatchID As Integer, UserID As Integer, userS As String) As DataTable Implements IOperations.BackOrdersInBatch
        Return PlnReportsDB.BackOrdersInBatch(BatchID, UserID, userS)
    End Function

    Public Function loadCompletedJobNoIssueDetails(WorkOrderID As Integer, UserID As Integer,
                                     UserS As String) As DataSet Implements IOperations.loadCompletedJobNoIssueDetails
        Return PlnReportsDB.loadCompletedJobNoIssueDetails(WorkOrderID, UserID, UserS)
    End Function

    Public Function rptloadBatchedOrders(rptType As Integer, gl As glData, ItemNumber As String, UserID As Integer, userS As String) As DataTable Implements IOperations.rptloadBatchedOrders
        Return PlnReportsDB.rptloadBatchedOrders(rptType, gl.fromDate, gl.tillDate, ItemNumber, UserID, userS)
    End Function

    ''' <summary>
    ''' OptionalKey1 and AlternateLineNoSearch2 are forwarded around the filters and the gl dates in
    ''' PlnReportsDB.loadCurrentOrders's order.
    ''' </summary>
    Public Function loadCurrentOrders(OptionalKey1 As String,
                                      BomFilterID As Integer, StatusFilterID As Integer, rptType As String,
                                      FilterID As Integer, gl As glData, AlternateLineNoSearch2 As String,
                                      UserID As Integer, userS As String) As DataTable Implements IOperations.loadCurrentOrders

        Return PlnReportsDB.loadCurrentOrders(OptionalKey1, BomFilterID, StatusFilterID, rptType, FilterID, gl.fromDate, gl.tillDate, AlternateLineNoSearch2,
                                          UserID, userS)
    End Function

    Public Function currentBackOrdersReservedLocation(WorkOrderID As Integer, Linesfilter As Integer, Refresh As Boolean, UserID As Integer, userS As String) As DataSet Implements IOperations.currentBackOrdersReservedLocation
        Return PlnReportsDB.currentBackOrdersReservedLocation(WorkOrderID, Linesfilter, Refresh, UserID, userS)
    End Function

    Public Function rptPurchasingPeriod(gl As glData, OptionalStatusID As Integer, OptionalItemNo As String, OptionalAccountID As Integer,
                                            rpttype As String, UserID As Integer, userS As String) As DataTable Implements IOperations.rptPurchasingPeriod
        Return PlnReportsDB.loadPeriodPurchasing(gl.fromDate, gl.tillDate, OptionalStatusID, OptionalItemNo, OptionalAccountID, rpttype, UserID, userS)
    End Function

    Public Function rptAssemblyDirectCost(RecordID As Integer, AlternateRecordNo As String, OptionalStockOrderID As Integer, UserID As Integer, userS As String) As DataSet Implements IOperations.rptAssemblyDirectCost
        Return PlnReportsDB.rptAssyDirectCost(RecordID, AlternateRecordNo, OptionalStockOrderID, UserID, userS)
    End Function

    Public Function loadSaleGrossProfit(gl As glData, AccountID As Integer, UserID As Integer, userS As String) As DataTable Implements IOperations.loadSaleGrossProfit
        Return PlnReportsDB.loadSaleGrossProfit(gl.fromDate, gl.tillDate, AccountID, UserID, userS)
    End Function

    Public Function masOrdersCompleted(gl As serviceDataContracts.glData, rptType As Integer, UserID As Integer, userS As String) As DataTable Implements IOperations.masOrdersCompleted
        Return PlnReportsDB.masOrdersCompleted(gl.fromDate, gl.tillDate, rptType, UserID, userS)
    End Function

    ''' <summary>
    ''' Only the gl dates and the user pair reach ProductionLinesCompleted; rptType is not
    ''' forwarded.
    ''' </summary>
    Public Function rptProductionPeriod(gl As glData, rptType As String, UserID As Integer, userS As String) As DataTable Implements IOperations.rptProductionPeriod
        Return PlnReportsDB.ProductionLinesCompleted(gl.fromDate, gl.tillDate, UserID, userS)
    End Function


    Public Function rptSalesOrdersCompletedLocations(gl As serviceDataContracts.glData, rptType As Integer, UserID As Integer, userS As String) As DataTable Implements IOperations.rptSalesOrdersCompletedLocations
        Return PlnReportsDB.SalesOrdersCompletedLocations(gl.fromDate, gl.tillDate, rptType, UserID, userS)
    End Function

    Public Function rptReceivingLocations(gl As serviceDataContracts.glData, rptType As Integer, AccountID As Integer, UserID As Integer, userS As String) As DataTable Implements IOperations.rptReceivingLocations
        Return PlnReportsDB.ReceivingLocations(gl.fromDate, gl.tillDate, rptType, AccountID, UserID, userS)
    End Function

    Public Function rptProductionOrphanBackOrders(UserID As Integer, userS As String) As DataTable Implements IOperations.rptProductionOrphanBackOrders

        Return PlnReportsDB.ProductionOrphanBackOrders(UserID, userS)
    End Function

    ''' <summary>
    ''' Exposed on IOperations but served by CurptDB.loadSalesSC.
    ''' </summary>
    Public Function rptloadSalesShippingConsignments(gl As glData, AccountID As Integer, UserID As Integer, userS As String) As DataSet Implements IOperations.rptloadSalesShippingConsignments
        Return CurptDB.loadSalesSC(gl.fromDate, gl.tillDate, AccountID, UserID, userS)
    End Function

    Public Function rptloadPeriodProductionRejects(gl As glData, rptType As String, OptionalKeyID As Integer, OptionalItemKey As String, UserID As Integer, userS As String) As DataSet Implements IOperations.rptloadPeriodProductionRejects
        Return PlnReportsDB.loadPeriodRJ(gl.fromDate, gl.tillDate, rptType, OptionalKeyID, OptionalItemKey, UserID, userS)
    End Function

    Public Function rptloadPeriodBuildVarCostCodeDetail(OptionalJobNoIDFilter As Integer, OptionalItemNumber As String, gl As glData, UserID As Integer, userS As String) As DataSet Implements IOperations.rptloadPeriodBuildVarCostCodeDetail
        Return PlnReportsDB.loadPeriodBuildVarCostCodeDetail(OptionalJobNoIDFilter, OptionalItemNumber, gl.fromDate, gl.tillDate, UserID, userS)
    End Function

    Public Function rptloadPeriodBuildVarCostCodeSummary(gl As glData, UserID As Integer, userS As String) As DataSet Implements IOperations.rptloadPeriodBuildVarCostCodeSummary
        Return PlnReportsDB.loadPeriodBuildVarCostCodeSummary(gl.fromDate, gl.tillDate, UserID, userS)
    End Function

    Public Function rptRawMaterialDemand(UserID As Integer, userS As String) As DataTable Implements IOperations.rptRawMaterialDemand
        Return PlnReportsdb.RptRawMaterialDemand(UserID, userS)

    End Function

    Public Function rptProductionSimplifiedBom(WorkOrderID As Integer, OptionalStockOrderID As Integer, OutstandingOnly As Integer, UserID As Integer, userS As String) As DataSet Implements IOperations.rptProductionSimplifiedBom
        Return PlnReportsDB.rptProductionSimplifiedBom(WorkOrderID, OptionalStockOrderID, OutstandingOnly, UserID, userS)
    End Function

    Public Function currentBackOrdersReservedList(ItemNumber As String, ReportType As Integer, UserID As Integer, userS As String) As DataTable Implements IOperations.currentBackOrdersReservedList
        Return PlnReportsDB.currentBackOrdersReservedList(ItemNumber, ReportType, UserID, userS)
    End Function

    Public Function currentOrdersPickList(ItemNumber As String, UserID As Integer, userS As String) As DataTable Implements IOperations.currentOrdersPickList
        Return PlnReportsDB.currentOrdersPickList(ItemNumber, UserID, userS)
    End Function

    Public Function rptloadCompletedLineLocations(WorkOrderID As Integer, UserID As Integer, UserS As String) As DataSet Implements IOperations.rptloadCompletedLineLocations
        Return PlnReportsDB.loadCompletedLineLocations(WorkOrderID, UserID, UserS)
    End Function


    Public Function updateShipMethodID(dt As DataTable, ShipMethodID As Integer, UserID As Integer, userS As String) As Integer Implements IOperations.updateShipMethodID
        Return ShippingDB.updateShipMethodID(dt, ShipMethodID, UserID, userS)
    End Function

    Public Function getShippingRef(CompanyID As Integer, UserID As Integer, userS As String) As String Implements IOperations.getShippingRef
        Return ShippingDB.getShippingRef(CompanyID, UserID, userS)
    End Function

    ''' <summary>
    ''' From ds, only the table named "stocklines" is passed on. The shipment figures, references
    ''' and address flag go with it to ShippingDB.shipLines.
    ''' </summary>
    Public Function updateShipping(ds As DataSet, TransactionTypeID As Integer, ShipmentLines As Integer, ShipmentCharges As Decimal, ShippingRefNo As String, AccountID As Integer, ShipMethodID As Integer,
                                       AddressID As Integer, TrackNo As String,
                                       Packs As Integer, NetWeight As Decimal, GrossWeight As Decimal, TypeGoods As String,
                                       Pallets As Decimal, TotalVolume As Decimal, dsAddress As Boolean,
                                       UserID As Integer, userS As String) As Integer Implements IOperations.updateShipping

        Return ShippingDB.shipLines(ds.Tables("stocklines"), TransactionTypeID, ShipmentLines, ShipmentCharges, ShippingRefNo, AccountID, ShipMethodID, AddressID, TrackNo,
                                Packs, NetWeight, GrossWeight, TypeGoods, Pallets, TotalVolume, dsAddress, UserID, userS)
    End Function

    Public Function loadSalesOrders(AccountID As Integer, gl As glData, ForwardWindow As Integer, UserID As Integer, userS As String) As DataTable Implements IOperations.loadSalesOrders
        Return ShippingDB.SalesOrders(AccountID, gl.fromDate, gl.tillDate, ForwardWindow, UserID, userS)
    End Function

    ''' <summary>
    ''' Refresh and Linesfilter are forwarded with the account, ship method, address, forward window
    ''' and period.
    ''' </summary>
    Public Function getPickListDetail(AccountID As Integer, ShipMethodID As Integer, AddressID As Integer, ForwardWindow As Integer,
                                          Linesfilter As Integer, Refresh As Boolean, gl As glData, UserID As Integer, userS As String) As DataSet Implements IOperations.getPickListDetail
        Return ShippingDB.getPickListDetail(AccountID, ShipMethodID, AddressID, ForwardWindow, Linesfilter, Refresh, gl.fromDate, gl.tillDate, UserID, userS)
    End Function

    Public Function activitySummaryShipping(AccountID As Integer, gl As glData, UserID As Integer, userS As String) As DataSet Implements IOperations.activitySummaryShipping
        Return ShippingDB.activitySummary(AccountID, gl.fromDate, gl.tillDate, UserID, userS)
    End Function

    ''' <summary>
    ''' Updates tracking, carrier reference and ShipCharge for one RecordID.
    ''' </summary>
    Public Function updateShipTrackNo(RecordID As Integer, ShipNo As String, TrackNo As String, CarrierRef As String, ShipCharge As Decimal, UserID As Integer, userS As String) As Integer Implements IOperations.updateShipTrackNo
        Return ShippingDB.updateShipTrackNo(RecordID, ShipNo, TrackNo, CarrierRef, ShipCharge, UserID, userS)
    End Function

    Public Function ShippingHeader(RecordID As Integer, AlternateRecordNo As String, UserID As Integer, userS As String) As DataTable Implements IOperations.ShippingHeader
        Return ShippingDB.ShippingHeader(RecordID, AlternateRecordNo)
    End Function

    Public Function PickremoveSalesLineFromPickList(WorkOrderID As Integer, UserID As Integer, userS As String) As Integer Implements IOperations.PickremoveSalesLineFromPickList
        Return ShippingDB.removeSalesLineFromPickList(WorkOrderID, UserID, userS)

    End Function

    Public Function PickupdatePickLocation(PickID As Integer, LocationID As Integer, PickQty As Integer, UserID As Integer, userS As String) As Integer Implements IOperations.PickupdatePickLocation
        Return ShippingDB.updatePickLocation(PickID, LocationID, PickQty, UserID, userS)

    End Function

    Public Function PickupdateSalesOrderPickListStatus(dt As DataTable, UserID As Integer, userS As String) As Integer Implements IOperations.PickupdateSalesOrderPickListStatus
        Return ShippingDB.updateSalesOrderPickListStatus(dt, UserID, userS)


    End Function

    Public Function PickSerialiseLine(PickID As Integer, UserID As Integer, userS As String) As Integer Implements IOperations.PickSerialiseLine
        Return ShippingDB.SerialisePickLine(PickID, UserID, userS)


    End Function


    ''' <summary>
    ''' Creates a supplier, following the same pattern as CustomerInsert but keyed on CreditorsID. A
    ''' positive OpeningBalance fetches and commits a GeneralJournal number first. If none can be
    ''' fetched, 0 is returned and no supplier is written.
    ''' </summary>
    Public Function SupplierInsert(Name As String, SupplierTypeID As Integer, CurrencyID As Integer, SupplierStatusID As Integer, RegionID As Integer, ShipMethodID As Integer,
                                   TaxCodeID As Integer, creditlimit As Decimal, taxno As String, CreditorsID As Integer, EquityAccountID As Integer, OpeningBalance As Decimal,
                                   webSite As String, UserName As String, PassWord As String, UserID As Integer, userS As String) As Integer Implements IOperations.SupplierInsert

        Dim JournalNo = 0
        If OpeningBalance > 0 Then
            Dim db2 = New TransactionsDB
            ' This transaction only covers the journal-number request, and it is committed before
            ' RecordInsert runs.
            db2.setTransaction()
            JournalNo = db2.getJournalReference(glJournalCategories.GeneralJournal, CreditorsID, "Opening Balance", glTrnTypes.OpeningBal)
            db2.commitTransaction()
            If JournalNo = 0 Then Return 0
        End If

        Return suAdminDB.RecordInsert(Name, SupplierTypeID, CurrencyID, SupplierStatusID, RegionID, ShipMethodID, TaxCodeID, creditlimit, taxno,
                                      JournalNo, CreditorsID, EquityAccountID, OpeningBalance, webSite, UserName, PassWord, UserID, userS)

    End Function


    ''' <summary>
    ''' Creditlimit is a String. updateAction text and IsActive are forwarded with the other
    ''' supplier fields.
    ''' </summary>
    Public Function SupplierUpdate(AccountID As Integer, AccountName As String, StatusID As Integer, TypeID As Integer,
                                   Creditlimit As String, ShipMethodID As Integer, TaxNo As String, LocCodeID As Integer,
                                   RegionID As Integer,
                                   Website As String, updateAction As String, IsActive As Boolean,
                                   UserID As Integer, userS As String) As Integer Implements IOperations.SupplierUpdate
        Return suAdminDB.RecordUpdate(AccountID, AccountName, StatusID, TypeID, Creditlimit, ShipMethodID, TaxNo, LocCodeID, RegionID, Website, updateAction, IsActive,
                                         UserID, userS)

    End Function

    ''' <summary>
    ''' crux and ceefer are forwarded unchanged to suAdminDB.RecordLoginUpdate.
    ''' </summary>
    Public Function SupplierLoginUpdate(ByVal AccountID As Integer, crux As String, ByVal ceefer As String, UserID As Integer, userS As String) As Integer Implements IOperations.SupplierLoginUpdate
        Return suAdminDB.RecordLoginUpdate(AccountID, crux, ceefer, UserID, userS)
    End Function

    Public Function SupplierFind(rptType As String, Column As Integer, searchString As String,
                                 RestrictedSearch As Boolean, ListActiveAccounts As Boolean, UserID As Integer, userS As String) As DataTable Implements IOperations.SupplierFind
        Return suAdminDB.RecordsFind(rptType, Column, searchString, RestrictedSearch, ListActiveAccounts, UserID, userS)
    End Function

    Public Function SupplierNameVerify(accName As String, UserID As Integer, userS As String) As DataTable Implements IOperations.SupplierNameVerify
        Return suAdminDB.RecordNameVerify(accName, UserID, userS)
    End Function

    Public Function SupplierUserNameVerify(userName As String, UserID As Integer, userS As String) As DataTable Implements IOperations.SupplierUserNameVerify
        Return suAdminDB.RecordUserNameVerify(userName, UserID, userS)
    End Function

    ''' <summary>
    ''' Supplier version of CustomerImport. Positive OpeningBal values are summed; for 100, -20 and
    ''' 50 the total is 150. One GeneralJournal number is fetched for the batch when that total is
    ''' above zero. All rows share that number, or 0.
    ''' </summary>
    Public Function SupplierImport(dt As DataTable, addressname As String, creditorsID As Integer, EquityAccountID As Integer, CopyInvoiceAddressToAll As Boolean, UserID As Integer, userS As String) As Boolean Implements IOperations.SupplierImport

        Dim JournalNo = 0


        ' Nothing gives a Decimal zero, so the sum starts at 0.
        Dim openingBal As Decimal = Nothing
        For i = 0 To dt.Rows.Count - 1
            If dt.Rows(i)("OpeningBal") > 0 Then
                openingBal = openingBal + dt.Rows(i)("OpeningBal")
            End If
        Next

        If openingBal > 0 Then
            Dim db2 = New TransactionsDB
            db2.setTransaction()
            JournalNo = db2.getJournalReference(glJournalCategories.GeneralJournal, creditorsID, "Opening Balance", glTrnTypes.OpeningBal)
            db2.commitTransaction()
            ' No journal number means False, and nothing is imported.
            If JournalNo = 0 Then Return False
        End If

        Return suAdminDB.RecordsImport(dt, addressname, JournalNo, creditorsID, EquityAccountID, CopyInvoiceAddressToAll, UserID, userS)
    End Function


    Public Function SupplierListLoad(rptType As String, StatusID As Integer, ListActiveAccounts As Boolean, UserID As Integer, userS As String) As DataTable Implements IOperations.SupplierListLoad
        Return suRptDB.RecordsListLoad(rptType, StatusID, ListActiveAccounts, UserID, userS)
    End Function

    Public Function rptPurchaseSummary(Attribute As String, gl As glData, AccountID As Integer, UserID As Integer, userS As String) As DataTable Implements IOperations.rptPurchaseSummary
        Return suRptDB.rptPurchaseSummary(Attribute, gl.fromDate, gl.tillDate, AccountID, UserID, userS)
    End Function

    ''' <summary>
    ''' IncludeDebit is the supplier-side counterpart of indexRptByBalanceSL's IncludeCredit.
    ''' </summary>
    Public Function indexRptByBalance(gl As glData, Balance As Decimal, excludeZeroBalance As Boolean,
                                      IncludeDebit As Boolean, UserID As Integer, userS As String) As DataSet Implements IOperations.indexRptByBalance
        Return suRptDB.indexRptByBalance(gl.fromDate, gl.tillDate, Balance, excludeZeroBalance, IncludeDebit, UserID, userS)
    End Function

    Public Function SupplierActivitySummary(gl As glData, AccountID As Integer, rptType As String, UserID As Integer, userS As String) As DataSet Implements IOperations.SupplierActivitySummary
        Return SuRptDB.activitySummary(gl.fromDate, gl.tillDate, AccountID, rptType, UserID, userS)
    End Function

    Public Function SupplierActivityReceiving(gl As glData, UserID As Integer, userS As String) As DataTable Implements IOperations.SupplierActivityReceiving
        Return suRptDB.SupplierActivityReceiving(gl.fromDate, gl.tillDate, UserID, userS)
    End Function

    Public Function SupplierActivityItemsReceived(gl As glData, AccountID As Integer, UserID As Integer, userS As String) As DataTable Implements IOperations.SupplierActivityItemsReceived
        Return suRptdb.SupplierActivityItemsReceived(gl.fromDate, gl.tillDate, AccountID, UserID, userS)
    End Function

    Public Function debitControlAnaysis(Days As Integer, UserID As Integer, userS As String) As DataSet Implements IOperations.debitControlAnaysis
        Return suRptDB.debitControlAnaysis(Days, UserID, userS)
    End Function

    ''' <summary>
    ''' User members from here on go through UserFormDB, also spelled UserformDB.
    ''' </summary>
    Public Function loadUserRoles(UserID As Integer, userS As String) As DataSet Implements ICompany.loadUserRoles
        Return UserformDB.loadUserRoles(UserID, userS)

    End Function

    ''' <summary>
    ''' UserID is the user being checked, while UserIDSender identifies the caller. includeImage is
    ''' forwarded as a flag.
    ''' </summary>
    Public Function verifyUserID(UserID As Integer, includeImage As Boolean, UserIDSender As Integer, userS As String) As DataTable Implements ICompany.verifyUserID
        Return UserFormDB.verifyUserID(UserID, includeImage, UserIDSender, userS)
    End Function

    ''' <summary>
    ''' LoginVerify is forwarded with the domain, machine, application and user name details.
    ''' </summary>
    Public Function verifyUserName(DomainName As String, DomainUserName As String, MachineName As String, Application As String, UserName As String, UserS As String, LoginVerify As Boolean) As DataTable Implements ICompany.verifyUserName

        Return UserFormDB.verifyUserName(DomainName, DomainUserName, MachineName, Application, UserName, UserS, LoginVerify)

    End Function

    ''' <summary>
    ''' Takes no arguments and returns UserFormDB.Connect's DataTable.
    ''' </summary>
    Public Function Connect() As DataTable Implements ICompany.Connect

        Return UserFormDB.Connect
    End Function

    Public Function loadUserIndex(UserID As Integer, userS As String) As DataTable Implements ICompany.loadUserIndex
        Return UserFormDB.loadUserIndex(UserID, userS)
    End Function

    ''' <summary>
    ''' UserID names the account being changed, while UserIDSender is the caller. updateAction text
    ''' chooses the change.
    ''' </summary>
    Public Function UserUpdate(ByVal UserID As Integer, ByVal UserName As String, ByVal UserPassword As String, ByVal FirstName As String,
                               ByVal LastName As String, ByVal RoleID As Integer, ByVal DateStarted As Date,
                               ByVal updateAction As String, ByVal UserIDSender As Integer, userS As String) As Integer Implements ICompany.UserUpdate
        Return UserFormDB.UserUpdate(UserID, UserName, UserPassword, FirstName, LastName, RoleID, DateStarted, updateAction, UserIDSender, userS)

    End Function

    ''' <summary>
    ''' Passes imageData.FileName in addition to the image bytes and size, which insertLogo does
    ''' not.
    ''' </summary>
    Public Function insertUserImage(ByVal UserID As Integer, imageData As imageData, UserIDSender As Integer, userS As String) As Integer Implements ICompany.insertUserImage

        Return UserFormDB.insertUserImage(UserID, imageData.image, imageData.filesize, imageData.FileName, UserIDSender, userS)
    End Function

    ''' <summary>
    ''' filter text and RoleID narrow the roles and permissions returned.
    ''' </summary>
    Public Function loadRolesPermissions(filter As String, RoleID As Integer, UserID As Integer, userS As String) As DataSet Implements ICompany.loadRolesPermissions
        Return UserFormDB.loadRolesPermissions(filter, RoleID, UserID, userS)
    End Function
End Class
End Namespace
