' Stages ledger lines in an in-memory DataTable and sends them, together with the caller's
' supporting tables, to an accounting service. Each add function appends one row tagged with a
' journal code (GL, SJ, PJ, SBD, EXT, RJ). Each post function copies the staged table, usually
' named "Table1", adds copies of the caller's tables under fixed names, and passes the DataSet to
' postOnChannel, which opens a channel for that call only. A post function returns the service's
' integer, or 0 after logging when anything throws. No method here clears dtTransactions, so
' staged rows stay and are sent again by later posts on the same instance.
Option Compare Text

Imports gartara
Imports pelrirex

Public Class glTransactions
    ''' <summary>
    ''' Public staging table shared by every add and post method. Callers can also read it or change
    ''' it directly.
    ''' </summary>
    Public dtTransactions As DataTable

    ''' <summary>
    ''' The "records" name stays on this table. Most post methods rename their copy before sending
    ''' it.
    ''' </summary>
    Sub New()
        'create schema for temporary table
        dtTransactions = New DataTable("records")
        tableSchema()

    End Sub

    Private Sub tableSchema()
        ' MinimumCapacity only preallocates space and does not limit the row count. Columns are
        ' typed, so a value that cannot convert to its column's type throws from the add method.
        ' Any column an add method does not set stays DBNull.
        dtTransactions.MinimumCapacity = 5

        dtTransactions.Columns.Add("TransactionID", GetType(Integer))
        dtTransactions.Columns.Add("JournalName", GetType(String))

        dtTransactions.Columns.Add("AccountID", GetType(Integer))
        dtTransactions.Columns.Add("Value", GetType(Decimal)) 'transaction value excluding tax & shipping
        dtTransactions.Columns.Add("ValueB", GetType(Decimal)) 'transaction value excluding tax & shipping
        dtTransactions.Columns.Add("DebitCredit", GetType(String))
        dtTransactions.Columns.Add("InvoiceNo", GetType(String))
        dtTransactions.Columns.Add("Shipping", GetType(Decimal))
        dtTransactions.Columns.Add("Ledger", GetType(Integer))

        dtTransactions.Columns.Add("CurrencyID", GetType(Integer))
        dtTransactions.Columns.Add("TaxCodeID", GetType(Integer)) 'actually ship method ID
        dtTransactions.Columns.Add("LocationCodeID", GetType(Integer))

        dtTransactions.Columns.Add("Reference", GetType(String))
        dtTransactions.Columns.Add("Tax", GetType(Decimal))

        dtTransactions.Columns.Add("Remaining", GetType(Decimal))
        dtTransactions.Columns.Add("LedgerAccID", GetType(Integer))
        dtTransactions.Columns.Add("TrnTypeID", GetType(Integer))
        dtTransactions.Columns.Add("ConversionRate", GetType(Decimal))
        dtTransactions.Columns.Add("Posted", GetType(Boolean))
    End Sub

    ''' <summary>
    ''' Stages a GL line with caller-chosen DebitCredit and Ledger. InvoiceNo, Shipping, Tax,
    ''' CurrencyID and ConversionRate remain DBNull. It always returns True; a failure surfaces as
    ''' an exception instead.
    ''' </summary>
    Function addLedgerPostGL(AccountID As Integer, Value As Decimal, DebitCredit As String, Reference As String, _
                                 Ledger As Integer, LedgerAccID As Integer, Posted As Boolean, TrnTypeID As Integer) As Boolean
        Dim NewRow As DataRow

        NewRow = dtTransactions.NewRow()
        NewRow("JournalName") = "GL"
        NewRow("AccountID") = AccountID
        NewRow("Value") = Value
        NewRow("DebitCredit") = DebitCredit
        NewRow("Reference") = Reference
        NewRow("Ledger") = Ledger
        NewRow("LedgerAccID") = LedgerAccID
        NewRow("Posted") = Posted
        NewRow("TrnTypeID") = TrnTypeID

        dtTransactions.Rows.Add(NewRow)
        ' Marks the new row Unchanged, so the copies that post methods send carry no Added row
        ' state.
        dtTransactions.AcceptChanges()
        Return True

    End Function


    ''' <summary>
    ''' Sends the staged lines as "Table1", the order-line updates as "Table2", plus "Tax" and
    ''' "InvoicePayments". The service call also receives the ledger and account IDs.
    ''' </summary>
    Function postRJJournal(dtOrderLinesUpdate As DataTable, dtTax As DataTable, dtInvoicePayments As DataTable, DatePosted As DateTime, _
                           Ledger As Integer, AccountID As Integer) As Integer

        ' Overwritten on every path: by the service's result, or by 0 in the Catch.
        Dim isPosted As Integer = 99 'posted unsuccessfully

        Try

            Dim dsGL As New DataSet

            Dim tmpLedgerRecord As New DataTable("Table1")
            ' Copy duplicates both schema and rows. This is needed because a DataTable can belong
            ' to only one DataSet, and the copies leave the caller's tables and the staged table
            ' untouched.
            tmpLedgerRecord = dtTransactions.Copy()
            tmpLedgerRecord.TableName = "Table1"

            Dim tmpOrderLinesUpdate As New DataTable()
            tmpOrderLinesUpdate = dtOrderLinesUpdate.Copy()
            tmpOrderLinesUpdate.TableName = "Table2"

            Dim tmpTax As New DataTable()
            tmpTax = dtTax.Copy()
            tmpTax.TableName = "Tax"

            Dim tmpinvoicePayments As New DataTable()
            tmpinvoicePayments = dtInvoicePayments.Copy()
            tmpinvoicePayments.TableName = "InvoicePayments"

            dsGL.Tables.Add(tmpLedgerRecord)
            dsGL.Tables.Add(tmpOrderLinesUpdate)
            dsGL.Tables.Add(tmpTax)
            dsGL.Tables.Add(tmpinvoicePayments)

            ' The lambda runs inside postOnChannel. getAdjustedDate is evaluated at call time, so
            ' the time of day sent is the moment of posting.
            isPosted = postOnChannel(Function(aj) aj.postRJJournal(dsGL, getAdjustedDate(DatePosted), Ledger, AccountID, My.Settings.UserID, m_UserS))

        Catch ex As Exception
            ' The exception is logged and not rethrown. Callers learn of the failure only by
            ' getting 0 back.
            isPosted = 0
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord("Returns"), ex, False)
        End Try

        Return isPosted

    End Function

    ''' <summary>
    ''' Unlike the DataSet-based posts, this sends the staged table alone. Its copy keeps the name
    ''' "records", together with the journal category.
    ''' </summary>
    Function postToGeneralLedger(DatePosted As DateTime, JrnlCategoryID As Integer) As Integer

        Dim isPosted As Integer = 99 'posted unsuccessfully

        Try


            Dim dtLedger As New DataTable
            dtLedger = dtTransactions.Copy()

            isPosted = postOnChannel(Function(aj) aj.postLedgerRecords(dtLedger, JrnlCategoryID, getAdjustedDate(DatePosted), My.Settings.UserID, m_UserS))

        Catch ex As Exception
            isPosted = 0
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord("GL Post"), ex, False)
        End Try

        Return isPosted

    End Function

    ''' <summary>
    ''' Sends a DataSet of "Table1" (staged lines) and "Tax" (a copy of dtTax), along with the
    ''' account, currency and journal category.
    ''' </summary>
    Function postRecordsPlusTaxJournal1(dtTax As DataTable, DatePosted As DateTime, AccountID As Integer, CurrencyID As Integer, _
                                       JrnlCategoryID As Integer) As Integer

        Dim isPosted As Integer = 99 'posted unsuccessfully

        Try

            Dim dsRecords As New DataSet()
            Dim dtTaxClone As DataTable


            Dim tmpLedgerRecord As New DataTable("Table1")
            tmpLedgerRecord = dtTransactions.Copy()
            tmpLedgerRecord.TableName = "Table1"

            dsRecords.Tables.Add(tmpLedgerRecord)


            dtTaxClone = New DataTable()
            dtTaxClone = dtTax.Copy()
            dtTaxClone.TableName = "Tax"

            dsRecords.Tables.Add(dtTaxClone)

            isPosted = postOnChannel(Function(aj) aj.postLedgerRecordsPlusTaxJournal(dsRecords, JrnlCategoryID, getAdjustedDate(DatePosted), AccountID, CurrencyID, _
                                                                   My.Settings.UserID, m_UserS))

        Catch ex As Exception
            isPosted = 0
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord("Journal"), ex, False)
        End Try

        Return isPosted

    End Function

    ''' <summary>
    ''' Sends the staged lines as "Table1" and the defaults as "Table2". JournalName goes to the
    ''' service and also labels the error-log message.
    ''' </summary>
    Function PostandUpdateJournal(dtDefaults As DataTable, JournalName As String, DatePosted As DateTime) As Integer

        Dim isPosted As Integer = 99 'posted unsuccessfully

        Try

            Dim dsRecords As New DataSet()
            Dim dtDefaultsClone As DataTable

            Dim tmpLedgerRecord As New DataTable("Table1")
            tmpLedgerRecord = dtTransactions.Copy()
            tmpLedgerRecord.TableName = "Table1"

            dsRecords.Tables.Add(tmpLedgerRecord)


            dtDefaultsClone = New DataTable()
            dtDefaultsClone = dtDefaults.Copy()
            dtDefaultsClone.TableName = "Table2"

            dsRecords.Tables.Add(dtDefaultsClone)

            isPosted = postOnChannel(Function(aj) aj.postandUpdateJournal(dsRecords, JournalName, getAdjustedDate(DatePosted), My.Settings.UserID, m_UserS))

        Catch ex As Exception
            isPosted = 0
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(JournalName), ex, False)
        End Try

        Return isPosted

    End Function

    ''' <summary>
    ''' Stages a sales line, always as "Credit". Several arguments are stored in columns with other
    ''' names: MultiTaxCodes in LedgerAccID, ShipAddressID in TrnTypeID, and the Boolean dsAddress
    ''' in Posted. Ledger and Reference stay DBNull.
    ''' </summary>
    Function addJournalPostSJ(AccountID As Integer, InvoiceNo As String, Value As Decimal, Shipping As Decimal, CurrencyID As Integer, _
                              ConversionRate As Decimal, TotalTax As Decimal, ShipAddressID As Integer, shipMethodID As Integer, _
                              MultiTaxCodes As Integer, dsAddress As Boolean) As Boolean
        Dim NewRow As DataRow

        NewRow = dtTransactions.NewRow()
        NewRow("JournalName") = "SJ"
        NewRow("AccountID") = AccountID
        NewRow("Value") = Value
        NewRow("DebitCredit") = "Credit"
        NewRow("InvoiceNo") = InvoiceNo
        NewRow("Shipping") = Shipping
        NewRow("CurrencyID") = CurrencyID
        NewRow("ConversionRate") = ConversionRate
        NewRow("Tax") = TotalTax
        NewRow("LedgerAccID") = MultiTaxCodes
        NewRow("TaxCodeID") = shipMethodID
        NewRow("TrnTypeID") = ShipAddressID
        NewRow("Posted") = dsAddress

        dtTransactions.Rows.Add(NewRow)
        dtTransactions.AcceptChanges()
        Return True

    End Function

    ''' <summary>
    ''' Stages a purchase line, always as "Credit". InputTax goes to Tax, MultiTaxCodes to
    ''' LedgerAccID and ShipAddressID to TrnTypeID. Unlike the sales version, the Integer dsAddress
    ''' goes to LocationCodeID and Posted stays DBNull.
    ''' </summary>
    Function addJournalPostPJ(AccountID As Integer, InvoiceNo As String, Value As Decimal, InputTax As Decimal, Shipping As Decimal, _
                              CurrencyID As Integer, ConversionRate As Decimal, ShipAddressID As Integer, ShipMethodID As Integer, _
                              MultiTaxCodes As Integer, dsAddress As Integer) As Boolean
        Dim NewRow As DataRow

        NewRow = dtTransactions.NewRow()
        NewRow("JournalName") = "PJ"
        NewRow("AccountID") = AccountID
        NewRow("Value") = Value
        NewRow("DebitCredit") = "Credit"
        NewRow("InvoiceNo") = InvoiceNo
        NewRow("Tax") = InputTax
        NewRow("Shipping") = Shipping
        NewRow("CurrencyID") = CurrencyID
        NewRow("ConversionRate") = ConversionRate
        NewRow("TaxCodeID") = ShipMethodID
        NewRow("TrnTypeID") = ShipAddressID
        NewRow("LedgerAccID") = MultiTaxCodes
        NewRow("LocationCodeID") = dsAddress

        dtTransactions.Rows.Add(NewRow)
        dtTransactions.AcceptChanges()
        Return True

    End Function

    ''' <summary>
    ''' Stages a bad-debt line with DebitCredit left DBNull. InvoiceID is stored in TransactionID,
    ''' Days in Ledger and BadDebtGLAccountID in LedgerAccID.
    ''' </summary>
    Function addSalesBadDebtPost(Value As Decimal, AccountID As Integer, InvoiceID As Integer, Days As Integer, _
                                 BadDebtGLAccountID As Integer, CurrencyID As Integer, ConversionRate As Decimal, _
                                 Reference As String) As Boolean
        Dim newRow As DataRow
        newRow = dtTransactions.NewRow()
        newRow("JournalName") = "SBD"
        newRow("Value") = Value
        newRow("AccountID") = AccountID
        newRow("TransactionID") = InvoiceID
        newRow("Ledger") = Days
        newRow("CurrencyID") = CurrencyID
        newRow("LedgerAccID") = BadDebtGLAccountID
        newRow("ConversionRate") = ConversionRate
        newRow("Reference") = Reference

        dtTransactions.Rows.Add(newRow)
        dtTransactions.AcceptChanges()
        Return True
    End Function


    ''' <summary>
    ''' Sends three tables, named "Table1", "Table2" and "Table3": the staged lines, the payment
    ''' lines and the tax portion of payment discounts. JournalSelect is passed to the service and
    ''' also labels the error log.
    ''' </summary>
    Function PostInvoiceBankPayment(dtLedgerPayments As DataTable, dtTaxPortionFromPaymentDiscounts As DataTable, JournalSelect As String, _
                                    DatePosted As DateTime, BankAccountID As Integer, AccountID As Integer) As Integer

        Dim isPosted As Integer = 99 'posted unsuccessfully

        Try

            Dim dsFinInvoice As New DataSet

            Dim ledgerRecordClone As DataTable = dtTransactions.Copy()
            ledgerRecordClone.TableName = "Table1"
            dsFinInvoice.Tables.Add(ledgerRecordClone)

            Dim ledgerPaymentClone As DataTable = dtLedgerPayments.Copy()
            ledgerPaymentClone.TableName = "Table2"
            dsFinInvoice.Tables.Add(ledgerPaymentClone)

            Dim LedgerTaxPaymentDiscsClone As DataTable = dtTaxPortionFromPaymentDiscounts.Copy()
            LedgerTaxPaymentDiscsClone.TableName = "Table3"
            dsFinInvoice.Tables.Add(LedgerTaxPaymentDiscsClone)

            isPosted = postOnChannel(Function(aj) aj.postInvoiceBankPayment(dsFinInvoice, JournalSelect, getAdjustedDate(DatePosted), BankAccountID, AccountID, My.Settings.UserID, m_UserS))

        Catch ex As Exception
            isPosted = 0
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(JournalSelect), ex, False)

        End Try

        Return isPosted

    End Function

    ''' <summary>
    ''' Only this journal fills both Value and ValueB. rtnValue is stored in the Remaining column.
    ''' </summary>
    Function addLedgerPostExt(AccountID As Integer, Value As Decimal, ValueB As Decimal, Reference As String, DebitCredit As String, _
                              TrnTypeID As Integer, Ledger As Integer, rtnValue As Decimal, _
                              ConversionRate As Decimal) As Boolean
        Dim NewRow As DataRow

        NewRow = dtTransactions.NewRow()
        NewRow("JournalName") = "EXT"
        NewRow("AccountID") = AccountID
        NewRow("Value") = Value
        NewRow("ValueB") = ValueB
        NewRow("Reference") = Reference
        NewRow("DebitCredit") = DebitCredit
        NewRow("TrnTypeID") = TrnTypeID
        NewRow("Ledger") = Ledger
        NewRow("Remaining") = rtnValue
        NewRow("ConversionRate") = ConversionRate

        dtTransactions.Rows.Add(NewRow)
        dtTransactions.AcceptChanges()
        Return True

    End Function


    ''' <summary>
    ''' Stages a return line. DebitCredit is set to an empty string rather than left DBNull, and
    ''' Notes is stored in Reference.
    ''' </summary>
    Function addJournalPostReturns(AccountID As Integer, InvoiceNo As String, Value As Decimal, ReturnsTax As Decimal, Shipping As Decimal, _
                                    Notes As String, CurrencyID As Integer, ConversionRate As Decimal, Ledger As Integer) As Boolean
        Dim NewRow As DataRow

        NewRow = dtTransactions.NewRow()
        NewRow("JournalName") = "RJ"
        NewRow("AccountID") = AccountID
        NewRow("Value") = Value
        NewRow("Reference") = Notes
        NewRow("DebitCredit") = ""
        NewRow("InvoiceNo") = InvoiceNo
        NewRow("Shipping") = Shipping
        NewRow("Tax") = ReturnsTax
        NewRow("CurrencyID") = CurrencyID
        NewRow("Ledger") = Ledger
        NewRow("ConversionRate") = ConversionRate

        dtTransactions.Rows.Add(NewRow)
        dtTransactions.AcceptChanges()
        Return True

    End Function

    ''' <summary>
    ''' Sends five tables: "Table1", "Table2" (invoice lines), "Tax", "ShipRef" and
    ''' "InvoicePayments". The posting date and account ID are sent alongside.
    ''' </summary>
    Function postSJJournal(dtInvoiceLines As DataTable, dtShipRef As DataTable, dtTax As DataTable, dtInvoicePayments As DataTable, _
                          DatePosted As DateTime, AccountID As Integer) As Integer

        Dim isPosted As Integer = 99 'posted unsuccessfully

        Try

            Dim dsFinInvoice As New DataSet
            Dim tmpOrderLinesUpdate, tmpShipRef, tmpLineTax, tmpinvoicePayments As DataTable

            Dim tmpLedgerRecord As New DataTable("Table1")
            tmpLedgerRecord = dtTransactions.Copy()
            tmpLedgerRecord.TableName = "Table1"

            tmpOrderLinesUpdate = New DataTable()
            tmpOrderLinesUpdate = dtInvoiceLines.Copy()
            tmpOrderLinesUpdate.TableName = "Table2"

            tmpLineTax = New DataTable()
            tmpLineTax = dtTax.Copy()
            tmpLineTax.TableName = "Tax"

            tmpShipRef = New DataTable()
            tmpShipRef = dtShipRef.Copy()
            tmpShipRef.TableName = "ShipRef"

            tmpinvoicePayments = New DataTable()
            tmpinvoicePayments = dtInvoicePayments.Copy()
            tmpinvoicePayments.TableName = "InvoicePayments"


            dsFinInvoice.Tables.Add(tmpLedgerRecord)
            dsFinInvoice.Tables.Add(tmpOrderLinesUpdate)
            dsFinInvoice.Tables.Add(tmpLineTax)
            dsFinInvoice.Tables.Add(tmpShipRef)
            dsFinInvoice.Tables.Add(tmpinvoicePayments)
            ' Copy keeps row states, so any Added or Modified rows in the caller's tables would
            ' still be pending. AcceptChanges turns them Unchanged before sending; only the sales
            ' and purchase posts do this.
            dsFinInvoice.AcceptChanges()


            isPosted = postOnChannel(Function(aj) aj.postSJJournal(dsFinInvoice, getAdjustedDate(DatePosted), AccountID, My.Settings.UserID, m_UserS))

        Catch ex As Exception
            isPosted = 0
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(StringsA.JRNNameSales), ex, False)
        End Try

        Return isPosted

    End Function

    ''' <summary>
    ''' Sends the staged lines, order-line updates ("Table2"), "Tax" and "InvoicePayments", with
    ''' ShipMethodID and AccountID.
    ''' </summary>
    Function postPJJournal(dtOrderLinesUpdate As DataTable, dtTax As DataTable, dtInvoicePayments As DataTable, InvoiceNo As String, _
                           DatePosted As DateTime, ShipMethodID As Integer, AccountID As Integer) As Integer

        Dim isPosted As Integer = 99 'posted unsuccessfully

        Try

            Dim dsFinInvoice As New DataSet
            Dim tmpOrderLinesUpdate, tmpTaxClone, tmpinvoicePayments As DataTable

            Dim tmpLedgerRecord As New DataTable("Table1")
            tmpLedgerRecord = dtTransactions.Copy()
            tmpLedgerRecord.TableName = "Table1"


            tmpOrderLinesUpdate = New DataTable()
            tmpOrderLinesUpdate = dtOrderLinesUpdate.Copy()
            tmpOrderLinesUpdate.TableName = "Table2"

            tmpTaxClone = New DataTable()
            tmpTaxClone = dtTax.Copy()
            tmpTaxClone.TableName = "Tax"

            tmpinvoicePayments = New DataTable()
            tmpinvoicePayments = dtInvoicePayments.Copy()
            tmpinvoicePayments.TableName = "InvoicePayments"


            dsFinInvoice.Tables.Add(tmpLedgerRecord)
            dsFinInvoice.Tables.Add(tmpOrderLinesUpdate)
            dsFinInvoice.Tables.Add(tmpTaxClone)
            dsFinInvoice.Tables.Add(tmpinvoicePayments)
            dsFinInvoice.AcceptChanges()

            isPosted = postOnChannel(Function(aj) aj.postPJJournal(dsFinInvoice, getAdjustedDate(DatePosted), ShipMethodID, AccountID, My.Settings.UserID, m_UserS))

        Catch ex As Exception
            isPosted = 0
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(StringsA.JRNNamePurchasing), ex, False)
        End Try

        Return isPosted

    End Function

    ''' <summary>
    ''' Sends the staged lines and the voucher journal ("Table2") with no posting date. Reference
    ''' goes to the service and also labels the error log.
    ''' </summary>
    Function postSalesVouchersJournal(dtJournal As DataTable, SalesVoucherAccountID As Integer, Reference As String) As Integer

        Dim isPosted As Integer = 99 'posted unsuccessfully

        Try

            Dim dsSalesVoucher As New DataSet
            Dim tmpLedgerRecord As New DataTable("Table1")
            tmpLedgerRecord = dtTransactions.Copy()
            tmpLedgerRecord.TableName = "Table1"

            Dim tmpJournal As New DataTable("Table2")
            tmpJournal = dtJournal.Copy()
            tmpJournal.TableName = "Table2"


            dsSalesVoucher.Tables.Add(tmpLedgerRecord)
            dsSalesVoucher.Tables.Add(tmpJournal)

            isPosted = postOnChannel(Function(aj) aj.postSalesVouchersJournalEntry(dsSalesVoucher, SalesVoucherAccountID, Reference, My.Settings.UserID, m_UserS))

        Catch ex As Exception
            isPosted = 0
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Reference), ex, False)
        End Try

        Return isPosted

    End Function

    ''' <summary>
    ''' Has the same layout as the vouchers post, but sends the discount account to the discounts
    ''' service call.
    ''' </summary>
    Function postSalesDiscountsJournal(dtJournal As DataTable, SalesDiscountAccountID As Integer, Reference As String) As Integer

        Dim isPosted As Integer = 99 'posted unsuccessfully

        Try

            Dim dsSalesDiscounts As New DataSet
            Dim tmpLedgerRecord As New DataTable("Table1")
            tmpLedgerRecord = dtTransactions.Copy()
            tmpLedgerRecord.TableName = "Table1"

            Dim tmpJournal As New DataTable("Table2")
            tmpJournal = dtJournal.Copy()
            tmpJournal.TableName = "Table2"


            dsSalesDiscounts.Tables.Add(tmpLedgerRecord)
            dsSalesDiscounts.Tables.Add(tmpJournal)

            isPosted = postOnChannel(Function(aj) aj.postSalesDiscountsJournalEntry(dsSalesDiscounts, SalesDiscountAccountID, Reference, My.Settings.UserID, m_UserS))

        Catch ex As Exception
            isPosted = 0
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Reference), ex, False)
        End Try

        Return isPosted

    End Function

    Private Function getAdjustedDate(datePosted As DateTime) As DateTime
        'keep the posting date, use the current time of day
        Dim postDate As Date
        ' If the posting date is day D at midnight and the call comes at 14:07:09.250, the result
        ' is day D at 14:07:09.250. The new Date has Unspecified Kind.
        postDate = New Date(datePosted.Year, datePosted.Month, datePosted.Day, Now.Hour, Now.Minute, Now.Second, Now.Millisecond)

        Return postDate

    End Function

    ''' <summary>
    ''' Runs one post on a fresh accounting channel and closes it. A failed post or close aborts the
    ''' channel and rethrows, so the calling post method logs it and returns 0.
    ''' </summary>
    Private Shared Function postOnChannel(post As Func(Of IAccountsJ, Integer)) As Integer
        ' A new channel is created on every call, and none is reused between posts.
        Dim aj As IAccountsJ = ChannelFactoryAJ.CreateChannel
        Try
            postOnChannel = post(aj)
            ' Close sits inside the Try, so a failure while closing also leads to Abort.
            CType(aj, ServiceModel.Channels.IChannel).Close()
        Catch
            ' Abort releases a faulted channel without the handshake that Close needs. The bare
            ' Throw then passes the original exception up to the caller's Catch.
            CType(aj, ServiceModel.Channels.IChannel).Abort()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the payment-row schema that InvoicePaymentsTable uses and that InvoicePaymentsAddRow
    ''' writes to. It has no rows and no keys, so duplicate InvoiceIDs are allowed.
    ''' </summary>
    Public Shared Function getReturnInvoicePayTableSchema() As DataTable
        Dim dt As New DataTable
        dt.MinimumCapacity = 1
        dt.Columns.Add("InvoiceID", GetType(Integer))
        dt.Columns.Add("Applied", GetType(Decimal))
        dt.Columns.Add("PayRef", GetType(String))
        dt.Columns.Add("TrnTypeID", GetType(Integer))
        dt.Columns.Add("GLAccountID", GetType(Integer))
        dt.Columns.Add("CurrencyID", GetType(Integer))
        dt.Columns.Add("ConversionRate", GetType(Decimal))
        dt.Columns.Add("PaymentID", GetType(Integer))
        dt.Columns.Add("isBase", GetType(Boolean))
        Return dt
    End Function

    ''' <summary>
    ''' Builds the same columns with InvoiceNo placed after InvoiceID. It is the only schema here
    ''' that InvoicePaymentsTablePlusInvoiceNo can fill.
    ''' </summary>
    Public Function getReturnInvoicePayTableSchemaPlusInvoiceNo() As DataTable
        Dim dt As New DataTable
        dt.MinimumCapacity = 1
        dt.Columns.Add("InvoiceID", GetType(Integer))
        dt.Columns.Add("InvoiceNo", GetType(String))
        dt.Columns.Add("Applied", GetType(Decimal))
        dt.Columns.Add("PayRef", GetType(String))
        dt.Columns.Add("TrnTypeID", GetType(Integer))
        dt.Columns.Add("GLAccountID", GetType(Integer))
        dt.Columns.Add("CurrencyID", GetType(Integer))
        dt.Columns.Add("ConversionRate", GetType(Decimal))
        dt.Columns.Add("PaymentID", GetType(Integer))
        dt.Columns.Add("isBase", GetType(Boolean))
        Return dt
    End Function

    ''' <summary>
    ''' Builds a new single-row payment table on each call. With Payment = 0 it returns the empty
    ''' schema, so the service still receives an "InvoicePayments" table with no rows.
    ''' </summary>
    Function InvoicePaymentsTable(InvoiceID As Integer, Payment As Decimal, PayRef As String, TrnTypeID As Integer, GLAccountID As Integer, _
                                   CurrencyID As Integer, ConversionRate As Decimal, PaymentID As Integer, isBaseCurrency As Boolean) As DataTable
        Dim NewRow As DataRow

        Dim dt As DataTable = getReturnInvoicePayTableSchema()

        If Not Payment = 0 Then

            NewRow = dt.NewRow()
            NewRow("InvoiceID") = InvoiceID
            NewRow("Applied") = Payment
            NewRow("PayRef") = PayRef
            NewRow("TrnTypeID") = TrnTypeID
            NewRow("GLAccountID") = GLAccountID
            NewRow("CurrencyID") = CurrencyID
            NewRow("ConversionRate") = ConversionRate
            NewRow("PaymentID") = PaymentID
            NewRow("isBase") = isBaseCurrency

            dt.Rows.Add(NewRow)
            dt.AcceptChanges()
        End If

        Return dt

    End Function


    ''' <summary>
    ''' Appends to the caller's table and returns that same instance. A zero payment leaves it
    ''' unchanged. dtInv needs every column named here, or the row indexer throws.
    ''' </summary>
    Shared Function InvoicePaymentsAddRow(dtInv As DataTable, InvoiceID As Integer, Payment As Decimal, PayRef As String, TrnTypeID As Integer, GLAccountID As Integer, _
                                   CurrencyID As Integer, ConversionRate As Decimal, PaymentID As Integer, isBaseCurrency As Boolean) As DataTable
        Dim NewRow As DataRow

        If Not Payment = 0 Then

            NewRow = dtInv.NewRow()
            NewRow("InvoiceID") = InvoiceID
            NewRow("Applied") = Payment
            NewRow("PayRef") = PayRef
            NewRow("TrnTypeID") = TrnTypeID
            NewRow("GLAccountID") = GLAccountID
            NewRow("CurrencyID") = CurrencyID
            NewRow("ConversionRate") = ConversionRate
            NewRow("PaymentID") = PaymentID
            NewRow("isBase") = isBaseCurrency

            dtInv.Rows.Add(NewRow)
            dtInv.AcceptChanges()
        End If

        Return dtInv

    End Function

    ''' <summary>
    ''' Works like InvoicePaymentsAddRow but also writes InvoiceNo. It therefore needs a table with
    ''' that column, such as one from getReturnInvoicePayTableSchemaPlusInvoiceNo.
    ''' </summary>
    Function InvoicePaymentsTablePlusInvoiceNo(dtInv As DataTable, InvoiceID As Integer, InvoiceNo As String, Payment As Decimal, _
                                               PayRef As String, TrnTypeID As Integer, GLAccountID As Integer, CurrencyID As Integer, _
                                               ConversionRate As Decimal, PaymentID As Integer, _
                                               isBaseCurrency As Boolean) As DataTable
        Dim NewRow As DataRow

        ' Only exactly zero is skipped; negative amounts are added as rows.
        If Not Payment = 0 Then

            NewRow = dtInv.NewRow()
            NewRow("InvoiceID") = InvoiceID
            NewRow("InvoiceNo") = InvoiceNo
            NewRow("Applied") = Payment
            NewRow("PayRef") = PayRef
            NewRow("TrnTypeID") = TrnTypeID
            NewRow("GLAccountID") = GLAccountID
            NewRow("CurrencyID") = CurrencyID
            NewRow("ConversionRate") = ConversionRate
            NewRow("PaymentID") = PaymentID
            NewRow("isBase") = isBaseCurrency

            dtInv.Rows.Add(NewRow)
            dtInv.AcceptChanges()
        End If

        Return dtInv

    End Function

    ''' <summary>
    ''' Sends only the staged lines as "Table1", with refundID, under the journal jr names. No
    ''' posting date is sent.
    ''' </summary>
    Public Function PostAccountRefunds(jr As ReportEnums.journalName, refundID As Integer) As Integer

        ' Overwritten on every path: by the service result, or by 0 after logging.
        Dim postStatus As Integer = 99

        Try

            Dim dsTrans As New DataSet
            Dim tmpLedgerRecord As DataTable = dtTransactions.Copy()
            tmpLedgerRecord.TableName = "Table1"
            dsTrans.Tables.Add(tmpLedgerRecord)

            postStatus = postOnChannel(Function(aj) aj.postAccountRefunds(dsTrans, jr, refundID, My.Settings.UserID, m_UserS))

        Catch ex As Exception
            postStatus = 0
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord("Refund"), ex, False)
        End Try

        Return postStatus
    End Function


End Class
