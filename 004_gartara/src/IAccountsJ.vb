' Declares the WCF service contract for journal work, grouped into purchase ledger, sales returns,
' sales, general journal and posting regions. Every operation again ends with UserID and userS.
' Load operations take account or document ids, often with a glData date range, and return a
' DataTable or DataSet. Posting and update operations take caller-built DataSet or DataTable
' objects plus a DatePosted or ids, and return Integer. Because DataTable and DataSet are untyped
' on the wire, the table and column layout a posting call expects is part of the agreement between
' client and service, even though the interface does not spell it out.
Imports System.ServiceModel
Imports System.Data

Imports gartara.Enum1

''' <summary>
''' DataContractFormat selects the DataContractSerializer for this contract as well, and that
''' serializer carries the DataTable and DataSet arguments used throughout.
''' </summary>
<ServiceContract()>
<DataContractFormat()>
Public Interface IAccountsJ

#Region ".............................................PURCHASE LEDGER"

    ''' <summary>
    ''' pjJournalLoad, sjJournalLoad and rjJournalLoad take the same glData range, postfilterID and
    ''' AlternateInvoiceNo; rjJournalLoad also adds an Integer Ledger.
    ''' </summary>
    <OperationContract()>
    Function pjJournalLoad(ByVal gl As gartara.serviceDataContracts.glData,
                                    ByVal postfilterID As Integer,
                           ByVal AlternateInvoiceNo As String,
                              ByVal UserID As Integer,
                                    ByVal userS As String) As DataTable


    <OperationContract()>
    Function pjloadDeliveryDetails(ByVal AccountID As Integer,
                                    ByVal AddressID As Integer,
                                    ByVal ShipMethodID As Integer,
                                    ByVal dsLine As Integer,
                                     ByVal UserID As Integer,
                                     ByVal userS As String) As DataTable
    ''' <summary>
    ''' pjloadOsInvoices and sjloadOsInvoices share one shape: an account id and an Integer day
    ''' count (tillDays, spelt tilldays in the sales version), returning a DataSet.
    ''' </summary>
    <OperationContract()>
    Function pjloadOsInvoices(ByVal AccountID As Integer,
                                 ByVal tillDays As Integer,
                                 ByVal UserID As Integer,
                                 ByVal userS As String) As DataSet

    ''' <summary>
    ''' ShowFromLastZeroBalance is declared Integer, not Boolean, in both pjloadStatement and
    ''' sjloadStatement, so the flag crosses the wire as a number.
    ''' </summary>
    <OperationContract()>
    Function pjloadStatement(ByVal AccountID As Integer,
                                     ByVal gl As gartara.serviceDataContracts.glData,
                             ByVal ShowFromLastZeroBalance As Integer,
                              ByVal UserID As Integer,
                              ByVal userS As String) As DataSet

    ''' <summary>
    ''' Uniqueness comes back as a DataTable rather than a Boolean, so the caller has to inspect the
    ''' returned rows to decide.
    ''' </summary>
    <OperationContract()>
    Function pjVerifyInvoiceUnique(ByVal InvoiceNo As String,
                                ByVal UserID As Integer,
                                 ByVal userS As String) As DataTable

    <OperationContract()>
    Function pjOutstandingAccountsIndex(ByVal UserID As Integer,
                                        ByVal userS As String) As DataTable

    ''' <summary>
    ''' OptionalDirectAccountID is a non-nullable Integer, so "no account" cannot be sent as
    ''' Nothing.
    ''' </summary>
    <OperationContract()>
    Function pjAccountsNotInvoiced(ByVal OptionalDirectAccountID As Integer,
                                   ByVal UserID As Integer,
                                   ByVal userS As String) As DataTable

    ''' <summary>
    ''' Sends a whole DataTable with the new AccountID and returns an Integer. The sales
    ''' counterpart, sjChangeAccountBeforeInvoicing, additionally takes an IssueID.
    ''' </summary>
    <OperationContract()>
    Function pjChangeAccountBeforeInvoicing(ByVal dt As DataTable,
                                            ByVal AccountID As Integer,
                                            ByVal UserID As Integer,
                                            ByVal userS As String) As Integer

#End Region

#Region ".................................................SALES RETURNS"

    ''' <summary>
    ''' updateAction is a free String, so the contract does not reject an unexpected value.
    ''' TransactionID is an Integer here but a Long in MarkAsReconciled.
    ''' </summary>
    <OperationContract()>
    Function rjLoadAvailableReturnsRecordUpdate(ByVal TransactionID As Integer,
                            ByVal Ledger As Integer,
                               ByVal updateAction As String,
                            ByVal UserID As Integer,
                              ByVal userS As String) As Integer

    ''' <summary>
    ''' Ledger has no single type across the contract. It is an Integer in rjJournalLoad,
    ''' rjLoadAvailableReturnsForInvoicePayment and postRJJournal, and a String in rjgetreturnID,
    ''' sjloadInvoiceLines and sjloadInvoicesPayments; rjNoteJrCopyLoad and rjItemsLoad name it
    ''' LedgerID instead.
    ''' </summary>
    <OperationContract()>
    Function rjJournalLoad(ByVal gl As gartara.serviceDataContracts.glData,
                                         ByVal postfilterID As Integer,
                            ByVal AlternateInvoiceNo As String,
                            ByVal Ledger As Integer,
                              ByVal UserID As Integer,
                                     ByVal userS As String) As DataTable

    <OperationContract()>
    Function rjNoteJrCopyLoad(ByVal NoteID As Integer,
                                  ByVal LedgerID As Integer,
                                  ByVal UserID As Integer,
                                     ByVal userS As String) As DataSet

    ''' <summary>
    ''' Count is a Boolean placed next to the date range, so one operation serves both settings with
    ''' the same DataTable result type.
    ''' </summary>
    <OperationContract()>
    Function rjItemsLoad(ByVal AccountID As Integer,
                                     ByVal gl As gartara.serviceDataContracts.glData,
                             ByVal LedgerID As Integer,
                             ByVal Count As Boolean,
                              ByVal UserID As Integer,
                                     ByVal userS As String) As DataTable

    ''' <summary>
    ''' rjgetreturnID returns a String rather than an Integer, and it takes Ledger as a String.
    ''' </summary>
    <OperationContract()>
    Function rjgetreturnID(ByVal Ledger As String,
                                ByVal AccountID As Integer,
                                  ByVal UserID As Integer,
                                     ByVal userS As String) As String

    <OperationContract()>
    Function rjLoadAvailableReturnsForInvoicePayment(ByVal AccountID As Integer,
                            ByVal Ledger As Integer,
                               ByVal UserID As Integer,
                                     ByVal userS As String) As DataTable

#End Region

#Region ".......................................................SALES SALE"
    <OperationContract()>
    Function sjloadInvoiceLines(ByVal InvoiceID As Integer,
                           ByVal Ledger As String,
                              ByVal UserID As Integer,
                           ByVal userS As String) As DataSet

    <OperationContract()>
    Function sjJournalLoad(ByVal gl As gartara.serviceDataContracts.glData,
                                     ByVal postfilterID As Integer,
                            ByVal AlternateInvoiceNo As String,
                           ByVal UserID As Integer,
                                  ByVal userS As String) As DataTable

    ''' <summary>
    ''' AlternateByInvoiceIDOnly is an Integer placed between BankAccountID and the date range, and
    ''' the result is a DataSet.
    ''' </summary>
    <OperationContract()>
    Function sjloadInvoicesPayments(ByVal BankAccountID As Integer,
                                    ByVal AlternateByInvoiceIDOnly As Integer,
                                    ByVal gl As gartara.serviceDataContracts.glData,
                                    ByVal Ledger As String,
                              ByVal UserID As Integer,
                                    ByVal userS As String) As DataSet
    <OperationContract()>
    Function sjloadStatement(ByVal AccountID As Integer,
                                     ByVal gl As gartara.serviceDataContracts.glData,
                             ByVal ShowFromLastZeroBalance As Integer,
                              ByVal UserID As Integer,
                              ByVal userS As String) As DataSet

    ''' <summary>
    ''' sjloadShippingRefs returns a DataTable for an IssueID. sjloadShippingRefDetails takes a
    ''' RefID plus account, status, order-type and address ids, and returns a DataSet.
    ''' </summary>
    <OperationContract()>
    Function sjloadShippingRefs(ByVal IssueID As Integer,
                                 ByVal UserID As Integer,
                                 ByVal userS As String) As DataTable

    <OperationContract()>
    Function sjloadShippingRefDetails(ByVal RefID As Integer,
                                         ByVal AccountID As Integer,
                                         ByVal StatusID As Integer,
                                             ByVal OrderTypeID As Integer,
                                         ByVal AddressID As Integer,
                                          ByVal UserID As Integer,
                                 ByVal userS As String) As DataSet

    <OperationContract()>
    Function sjloadOsInvoices(ByVal AccountID As Integer,
                                 ByVal tilldays As Integer,
                                 ByVal UserID As Integer,
                                 ByVal userS As String) As DataSet


    ''' <summary>
    ''' rptType is an Integer here but a String in jrTrendsload and glEOYSheet, so report types are
    ''' not passed in one consistent form.
    ''' </summary>
    <OperationContract()>
    Function sjloadOSAccounts(ByVal rptType As Integer,
                             ByVal UserID As Integer,
                             ByVal userS As String) As DataTable


    <OperationContract()>
    Function sjChangeAccountBeforeInvoicing(ByVal dt As DataTable,
                                            ByVal IssueID As Integer,
                                            ByVal AccountID As Integer,
                                            ByVal UserID As Integer,
                                            ByVal userS As String) As Integer

#End Region

#Region "........................................................GENERAL JOURNAL"
    ''' <summary>
    ''' JournalFilter is a plain Integer, so the contract places no limit on its values.
    ''' </summary>
    <OperationContract()>
    Function gjIndex(ByVal gl As gartara.serviceDataContracts.glData,
                             ByVal JournalFilter As Integer,
                             ByVal UserID As Integer,
                             ByVal userS As String) As DataTable

    ''' <summary>
    ''' The parameter name sAd is reused with different types: it is a glData here and in
    ''' gjTrnsLoad, but a DataSet in postInvoiceBankPayment.
    ''' </summary>
    <OperationContract()>
    Function cjTrnsLoad(ByVal BankID As Integer,
                         ByVal sAd As gartara.serviceDataContracts.glData,
                           ByVal UserID As Integer,
                           ByVal userS As String) As DataTable

    ''' <summary>
    ''' JournalNo is a Long, wider than the Integer ids used elsewhere. includePL and includeSL are
    ''' independent flags, so all four combinations can be sent.
    ''' </summary>
    <OperationContract()>
    Function gjTrnsLoad(ByVal includePL As Boolean,
                                ByVal includeSL As Boolean,
                            ByVal JournalNo As Long,
                            ByVal sAd As gartara.serviceDataContracts.glData,
                            ByVal UserID As Integer,
                            ByVal userS As String) As DataSet

    ''' <summary>
    ''' BankMarkAsReconciled takes a whole DataTable in one call, whereas MarkAsReconciled handles a
    ''' single TransactionID with a Matched flag.
    ''' </summary>
    <OperationContract()>
    Function BankMarkAsReconciled(ByVal dt As DataTable,
                            ByVal UserID As Integer,
                              ByVal userS As String) As Integer

    <OperationContract()>
    Function MarkAsReconciled(ByVal TransactionID As Long,
                            ByVal Matched As Boolean,
                              ByVal UserID As Integer,
                              ByVal userS As String) As Integer


#End Region


#Region "....................POSTING"

    ''' <summary>
    ''' postRJJournal, postSJJournal and postPJJournal each take a DataSet plus DatePosted and an
    ''' AccountID, and each returns Integer. RJ adds an Integer Ledger and PJ adds a ShipMethodID.
    ''' </summary>
    <OperationContract()>
    Function postRJJournal(ByVal ds As DataSet,
                           ByVal DatePosted As Date,
                           ByVal Ledger As Integer,
                           ByVal AccountID As Integer,
                           ByVal UserID As Integer,
                           ByVal userS As String) As Integer


    <OperationContract()>
    Function postSJJournal(ByVal ds As DataSet,
                           ByVal DatePosted As Date,
                           ByVal AccountID As Integer,
                           ByVal UserID As Integer,
                           ByVal userS As String) As Integer

    <OperationContract()>
    Function postPJJournal(ByVal ds As DataSet,
                           ByVal DatePosted As Date,
                           ByVal ShipMethodID As Integer,
                           ByVal AccountID As Integer,
                           ByVal UserID As Integer,
                           ByVal userS As String) As Integer


    ''' <summary>
    ''' postLedgerRecords takes a single DataTable. postLedgerRecordsPlusTaxJournal takes a DataSet
    ''' and adds AccountID and CurrencyID; both share JrnlCategoryID and DatePosted.
    ''' </summary>
    <OperationContract()>
    Function postLedgerRecords(ByVal dt As DataTable,
                           ByVal JrnlCategoryID As Integer,
                           ByVal DatePosted As Date,
                           ByVal UserID As Integer,
                           ByVal userS As String) As Integer

    <OperationContract()>
    Function postLedgerRecordsPlusTaxJournal(ByVal ds As DataSet,
                    ByVal JrnlCategoryID As Integer,
                    ByVal DatePosted As Date,
                    ByVal AccountID As Integer,
                    ByVal CurrencyID As Integer,
                    ByVal UserID As Integer,
                           ByVal userS As String) As Integer

    ''' <summary>
    ''' whatJournal is a String, while postAccountRefunds names its journal with the typed
    ''' Enum1.journalName and postandUpdateJournal with a JournalName String, so journal selection
    ''' is not passed uniformly.
    ''' </summary>
    <OperationContract()>
    Function postInvoiceBankPayment(ByVal sAd As DataSet,
                            ByVal whatJournal As String,
                              ByVal DatePosted As Date,
                           ByVal BankAccountID As Integer,
                           ByVal AccountID As Integer,
                              ByVal UserID As Integer,
                           ByVal userS As String) As Integer

    <OperationContract()>
    Function postandUpdateJournal(ByVal ds As DataSet,
                                 ByVal JournalName As String,
                          ByVal DatePosted As Date,
                              ByVal UserID As Integer,
                           ByVal userS As String) As Integer

    ''' <summary>
    ''' Takes a DataTable of transactions with bank and debtors account ids, an Integer TrnTypeID, a
    ''' LogBankDetail flag and a Reference string. Unlike postLedgerRecords and the post*Journal
    ''' operations, it has no DatePosted argument.
    ''' </summary>
    <OperationContract()>
    Function postCashJournalEntry(ByVal dtTransactions As DataTable,
                    ByVal BankAccountID As Integer,
                    ByVal DebtorsAccountID As Integer,
                    ByVal TrnTypeID As Integer,
                    ByVal LogBankDetail As Boolean,
                    ByVal Reference As String,
                               ByVal UserID As Integer,
                           ByVal userS As String) As Integer

    ''' <summary>
    ''' postSalesVouchersJournalEntry and postSalesDiscountsJournalEntry have the same shape; they
    ''' differ only in whether the account id is named SalesVoucherAccID or SalesdiscountAccID.
    ''' </summary>
    <OperationContract()>
    Function postSalesVouchersJournalEntry(ByVal ds As DataSet,
                                           ByVal SalesVoucherAccID As Integer,
                                           ByVal Reference As String,
                                           ByVal UserID As Integer,
                                           ByVal userS As String) As Integer
    <OperationContract()>
    Function postAccountRefunds(ByVal ds As DataSet,
                                 ByVal jr As Enum1.journalName,
                                 ByVal refundID As Integer,
                                ByVal UserID As Integer,
                              ByVal userS As String) As Integer

    <OperationContract()>
    Function postSalesDiscountsJournalEntry(ByVal ds As DataSet,
                                           ByVal SalesdiscountAccID As Integer,
                                           ByVal Reference As String,
                                           ByVal UserID As Integer,
                                           ByVal userS As String) As Integer

#End Region
End Interface
