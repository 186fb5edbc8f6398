Imports gartara.Enum1
Imports gartara.Enum2
Imports gartara.Class1
Imports System.Data.SqlClient
Imports mireto
''' <summary>
''' Data-access methods that run a posting session against one SQL Server connection and one
''' transaction, both held in the fields below. Callers open the session with setTransaction, run
''' any sequence of the insert, post and validate methods, and finish with commitTransaction. Most
''' methods catch their own failure, roll the transaction back, close the connection, log through
''' ErrorLog and then report the failure in their return value (False, 0, -1, 11 or an SQL error
''' number). A caller must therefore check each result and end the session instead of carrying on.
''' </summary>
Public Class TransactionsDB
    ''' <summary>
    ''' One connection per instance, built from the connectionString setting when the object is
    ''' created. It stays closed until setTransaction opens it, and commitTransaction or
    ''' rollbackTransaction close it again, so an instance runs one transaction at a time.
    ''' </summary>
    Dim pmsConn As SqlConnection = New SqlConnection(My.Settings.connectionString)
    ''' <summary>
    ''' The active transaction. Every SqlCommand in this class is created with it, so all writes
    ''' from one session commit or roll back together. It is Nothing until setTransaction runs, and
    ''' the data methods depend on that call because the connection is opened only there.
    ''' </summary>
    Dim tr As SqlTransaction


#Region "transaction"
    ''' <summary>
    ''' Opens the shared connection and starts the transaction that all later commands enlist in, so
    ''' it must run before any other data method. SqlConnection.Open throws if the connection is
    ''' already open, so each session has to end with commitTransaction or rollbackTransaction
    ''' before the next one starts.
    ''' </summary>
    Sub setTransaction()
        pmsConn.Open()
        tr = pmsConn.BeginTransaction()

    End Sub
    Function ValidateUser(ByVal UserID As Integer, ByVal UserS As String) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Commits the session, closes the connection and returns True. If Commit throws, the
    ''' transaction is rolled back, the error is logged and False is returned, so the caller should
    ''' treat the whole session as not saved.
    ''' </summary>
    Function commitTransaction() As Boolean
        Try
            tr.Commit()
            If Not pmsConn Is Nothing Then pmsConn.Close()
            Return True
        Catch ex As Exception
            rollbackTransaction()
            Dim msg As String = "TransactionsDB , Error on Commit"
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try
    End Function
    ' Rolls back and closes the connection setTransaction opened.
    Sub rollbackTransaction()
        tr.Rollback()
        pmsConn.Close()
    End Sub

#End Region

#Region "GL"
    ''' <summary>
    ''' Creates the journal header row in gl_jr and returns its new identity, which the posting
    ''' methods below take as their JournalNo. The three integer arguments are written into the SQL
    ''' text, and TransactionName is passed as a parameter of up to 150 characters. On failure the
    ''' transaction is rolled back and 0 is returned, so 0 means no journal was created and the
    ''' session is already closed.
    ''' </summary>
    Function getJournalReference(ByVal CategoryID As Integer, ByVal GLAccountIDForReference As Integer, ByVal TransactionName As String, ByVal GLTypeID As Integer) As Int64

        Dim JournalID As Int32

        Dim q As String = ""
        ' Example: CategoryID 4, GLAccountIDForReference 120 and GLTypeID 1 give the values list
        ' getdate(),120,4,1,@Reference. The trailing Select SCOPE_IDENTITY() in the same batch
        ' returns the identity created by this insert, and ExecuteScalar picks that value up.
        q = "Insert gl_jr(DateRaised,GLAccountID,CategoryID,GLTypeID,TransactionName) " & _
            " Values(getdate()," & GLAccountIDForReference.ToString & "," & CategoryID.ToString & "," & GLTypeID.ToString & ", @Reference )  Select SCOPE_IDENTITY()"
        Dim com As New SqlCommand(q, pmsConn, tr)
        com.Parameters.Add("@Reference", SqlDbType.NVarChar, 150).Value = TransactionName
        com.CommandType = CommandType.Text

        Try
            ' SCOPE_IDENTITY comes back as a decimal, so Convert.ToInt32 narrows it to Int32. The
            ' result is then widened to Int64 on return.
            JournalID = Convert.ToInt32(com.ExecuteScalar)
        Catch ex As Exception
            rollbackTransaction()
            JournalID = 0
            Dim msg As String = "TransactionsDB , Error 1a"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

        Return JournalID

    End Function
    ''' <summary>
    ''' Writes the general-ledger side of a journal. Each row whose JournalName is GL goes to the
    ''' gl_post_insert procedure, each SBD row runs a bad-debt write-off batch, and rows with any
    ''' other JournalName are passed over. All rows share JournalNo and DatePosted. Returns 99 when
    ''' every row succeeded, including for an empty table. After the first failure it returns 0, and
    ''' by then the transaction is rolled back, so rows already sent are undone as well.
    ''' </summary>
    Function insertGLLedgerRecords(ByVal dt As DataTable, ByVal DatePosted As Date, ByVal JournalNo As Int64) As Integer
        'if Error code
        Dim LedgerRecordID As Integer = 99

        For I As Integer = 0 To dt.Rows.Count - 1

            If dt.Rows(I)("JournalName").ToString = "GL" Then

                Dim com As New SqlCommand("gl_post_insert", pmsConn, tr)
                ' These values are converted outside the Try below. A missing column, or a DBNull
                ' in AccountID, Ledger, LedgerAccID or TrnTypeID, therefore throws straight to the
                ' caller without going through the rollback used for execution errors.
                com.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = Convert.ToInt32(dt.Rows(I)("AccountID"))
                com.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = dt.Rows(I)("Value")
                com.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = dt.Rows(I)("DebitCredit")
                com.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = JournalNo
                com.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = dt.Rows(I)("Reference")
                com.Parameters.Add("@DatePosted", SqlDbType.DateTime2, 50).Value = DatePosted
                com.Parameters.Add("@Ledger", SqlDbType.Int, 50).Value = Convert.ToInt32(dt.Rows(I)("Ledger"))
                com.Parameters.Add("@LedgerAccID", SqlDbType.Int, 50).Value = Convert.ToInt32(dt.Rows(I)("LedgerAccID"))
                com.Parameters.Add("@Posted", SqlDbType.Bit, 50).Value = dt.Rows(I)("Posted")
                com.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = Convert.ToInt32(dt.Rows(I)("TrnTypeID"))
                com.CommandType = CommandType.StoredProcedure

                Try
                    com.ExecuteNonQuery()
                Catch ex As Exception
                    rollbackTransaction()
                    ErrorLog.WriteMsg("TransactionsDB , Error 1", ex, False)
                    Return 0
                End Try

            ElseIf dt.Rows(I)("JournalName").ToString = "SBD" Then
                ' One batch per SBD row, with three statements. It records the write-off in
                ' gl_bd_lg under ledger 3, sets the invoice's Remaining to 0 in sj_jr_trn while
                ' adding the amount to BadValue, and inserts a matching payment row in sj_jr_py.
                ' Example: a row with Value 250 and TransactionID 812 zeroes invoice 812's
                ' Remaining, raises its BadValue by 250 and adds a 250 payment against it.
                Dim q As String = " insert gl_bd_lg (ClosedValue,ODays,AccountID,DateRaised,Ledger,InvoiceID,ConversionRate,JournalNo,CurrencyID) " & _
                    " Values(@Amount,@Days,@AccountID,getdate(),3,@InvoiceID,@ConversionRate,@JournalNo,@CurrencyID) " & _
                    " Update sj_jr_trn set Remaining=0, BadValue=BadValue+@Amount where TransactionID=@InvoiceID " & _
                    " insert sj_jr_py(InvoiceID,AccountID,Amount,TrnTypeID,DateRaised,JrNo,ConversionRate,CurrencyID,Reference) " & _
                    "  values (@InvoiceID,@GlAccountID,@Amount,@TrnTypeID,getdate(),@JournalNo,@ConversionRate,@CurrencyID,@Reference)"

                Dim com As New SqlCommand(q, pmsConn, tr)

                com.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = dt.Rows(I)("Value")
                com.Parameters.Add("@GlAccountID", SqlDbType.Int, 50).Value = Convert.ToInt32(dt.Rows(I)("LedgerAccID"))
                ' In SBD rows the Ledger column carries the day count stored in ODays. LedgerAccID
                ' carries the account written to the payment row. In the GL branch these same
                ' columns hold ledger values.
                com.Parameters.Add("@Days", SqlDbType.Int).Value = Convert.ToInt32(dt.Rows(I)("Ledger"))
                com.Parameters.Add("@AccountID", SqlDbType.Int).Value = Convert.ToInt32(dt.Rows(I)("AccountID"))
                com.Parameters.Add("@InvoiceID", SqlDbType.Int, 50).Value = Convert.ToInt32(dt.Rows(I)("TransactionID"))
                com.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = dt.Rows(I)("ConversionRate")
                com.Parameters.Add("@CurrencyID", SqlDbType.Int, 50).Value = Convert.ToInt32(dt.Rows(I)("CurrencyID"))
                com.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = dt.Rows(I)("Reference").ToString
                com.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = JournalNo
                ' Every SBD payment takes the BadDebt transaction type from glTrnTypes, whatever
                ' TrnTypeID the row holds.
                com.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = glTrnTypes.BadDebt
                com.CommandType = CommandType.Text

                Try
                    com.ExecuteNonQuery()
                Catch ex As Exception
                    rollbackTransaction()
                    ErrorLog.WriteMsg("TransactionsDB , Error 5", ex, False)
                    Return 0
                End Try
            End If

        Next

        ' 99 is a fixed success marker, not an ID from the database; the catch blocks return 0 to
        ' signal failure.
        Return LedgerRecordID

    End Function
    'The function below is used in the pj and sj for EXT , the user can insert and post automatically.  
    Function insertPersonalLedgerRecord(ByVal dt As DataTable, ByVal DatePosted As Date, ByVal JournalNo As Int32) As Integer
        ' Returns -99 when the table holds no EXT row, meaning nothing was posted. Otherwise it
        ' returns the scalar from the last EXT row's procedure call, or 0 after a rolled-back
        ' failure.
        Dim LedgerRecordID As Integer = -99

        For I As Integer = 0 To dt.Rows.Count - 1

            If dt.Rows(I)("JournalName").ToString = "EXT" Then
                Dim q As String = String.Empty
                ' Ledger 2 sends the row to pl_ledgerPost and ledger 3 to sl_ledgerPost, the same
                ' 2/3 numbering that jrTranslate maps to pj and sj. Any other ledger leaves the
                ' command text empty, so ExecuteScalar throws and the method rolls back and
                ' returns 0.
                If Convert.ToInt32(dt.Rows(I)("Ledger")) = 2 Then
                    q = "pl_ledgerPost"
                ElseIf Convert.ToInt32(dt.Rows(I)("Ledger")) = 3 Then
                    q = "sl_ledgerPost"
                End If

                Dim com As New SqlCommand(q, pmsConn, tr)

                com.Parameters.Add("@DateRaised", SqlDbType.DateTime2, 50).Value = DatePosted
                com.Parameters.Add("@AccountID", SqlDbType.Int).Value = Convert.ToInt32(dt.Rows(I)("AccountID"))
                com.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = dt.Rows(I)("Reference")
                com.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = dt.Rows(I)("Value")
                ' Amount and AmountB are taken from Value and ValueB as given. Nothing here
                ' multiplies by ConversionRate, unlike the cash-payment methods, so the caller
                ' must supply both figures already worked out.
                com.Parameters.Add("@AmountB", SqlDbType.Decimal, 50).Value = dt.Rows(I)("ValueB")
                com.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = dt.Rows(I)("DebitCredit")
                com.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = JournalNo
                com.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = Convert.ToInt32(dt.Rows(I)("TrnTypeID"))
                com.Parameters.Add("@rValue", SqlDbType.Decimal, 50).Value = dt.Rows(I)("Remaining")
                com.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = dt.Rows(I)("ConversionRate")

                com.CommandType = CommandType.StoredProcedure

                Try
                    LedgerRecordID = Convert.ToInt32(com.ExecuteScalar)
                Catch ex As Exception
                    rollbackTransaction()
                    ErrorLog.WriteMsg("TransactionsDB , Error 4", ex, False)
                    Return 0
                End Try
            End If
        Next

        Return LedgerRecordID

    End Function
    ''' <summary>
    ''' Writes one journal document (purchase invoice, return or sales invoice) linked to
    ''' LedgerRecordID and returns the ID the procedure reports. Only the first row whose
    ''' JournalName is PJ, RJ or SJ is used, because each branch returns as soon as its command runs
    ''' and later rows are never read. Returns 1 when no row matches, and 0 after a failure that has
    ''' rolled the transaction back.
    ''' </summary>
    Function insertJournalRecord(ByVal LedgerRecordID As Integer, ByVal dt As DataTable, ByVal DatePosted As Date) As Integer
        Dim JournalRecordID As Integer

        For I As Integer = 0 To dt.Rows.Count - 1

            If dt.Rows(I)("JournalName").ToString = "PJ" Then

                Dim com As New SqlCommand("pj_inv_insert", pmsConn, tr)
                com.Parameters.Add("@LedgerRecordID", SqlDbType.Int, 50).Value = LedgerRecordID
                com.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = Convert.ToInt32(dt.Rows(I)("AccountID"))
                com.Parameters.Add("@InvoiceNo", SqlDbType.NVarChar, 50).Value = dt.Rows(I)("InvoiceNo").ToString
                com.Parameters.Add("@Net", SqlDbType.Decimal, 50).Value = dt.Rows(I)("Value")
                com.Parameters.Add("@Tax", SqlDbType.Decimal, 50).Value = dt.Rows(I)("Tax")
                com.Parameters.Add("@Shipping", SqlDbType.Decimal, 50).Value = dt.Rows(I)("Shipping")
                com.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = dt.Rows(I)("ConversionRate")
                com.Parameters.Add("@CurrencyID", SqlDbType.Int, 50).Value = dt.Rows(I)("CurrencyID")
                ' Some columns supply differently named parameters: TrnTypeID feeds
                ' @ShipAddressID, TaxCodeID feeds @ShipMethodID and LedgerAccID feeds @MultiRate.
                ' The caller must fill PJ and SJ rows with that layout.
                com.Parameters.Add("@ShipAddressID", SqlDbType.Int, 50).Value = Convert.ToInt32(dt.Rows(I)("TrnTypeID"))
                com.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = Convert.ToInt32(dt.Rows(I)("TaxCodeID"))
                com.Parameters.Add("@MultiRate", SqlDbType.TinyInt, 50).Value = Convert.ToInt16(dt.Rows(I)("LedgerAccID"))
                ' For PJ, @dsAddress comes from LocationCodeID, converted to Boolean and sent as
                ' TinyInt, so any non-zero numeric value counts as True. The SJ branch takes this
                ' flag from Posted and sends it as Bit.
                com.Parameters.Add("@dsAddress", SqlDbType.TinyInt, 50).Value = Convert.ToBoolean(dt.Rows(I)("LocationCodeID"))
                com.CommandType = CommandType.StoredProcedure

                Try
                    JournalRecordID = Convert.ToInt32(com.ExecuteScalar)
                Catch ex As Exception
                    rollbackTransaction()
                    ErrorLog.WriteMsg("TransactionsDB , Error 1", ex, False)
                    Return 0
                End Try
                Return JournalRecordID

            ElseIf dt.Rows(I)("JournalName").ToString = "RJ" Then

                ' RJ rows pass most values as stored, without Convert calls. InvoiceNo is mapped
                ' to @Reference and the row's Reference to @Notes, which holds up to 250
                ' characters.
                Dim com As New SqlCommand("rj_insert", pmsConn, tr)
                com.Parameters.Add("@LedgerRecordID", SqlDbType.Int, 50).Value = LedgerRecordID
                com.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = dt.Rows(I)("AccountID")
                com.Parameters.Add("@Reference", SqlDbType.NVarChar, 50).Value = dt.Rows(I)("InvoiceNo")
                com.Parameters.Add("@Net", SqlDbType.Decimal, 50).Value = dt.Rows(I)("Value")
                com.Parameters.Add("@Tax", SqlDbType.Decimal, 50).Value = dt.Rows(I)("Tax")
                com.Parameters.Add("@Shipping", SqlDbType.Decimal, 50).Value = dt.Rows(I)("Shipping")
                com.Parameters.Add("@Notes", SqlDbType.NVarChar, 250).Value = dt.Rows(I)("Reference")
                com.Parameters.Add("@Ledger", SqlDbType.Int, 50).Value = dt.Rows(I)("Ledger")
                com.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = dt.Rows(I)("ConversionRate")

                com.Parameters.Add("@CurrencyID", SqlDbType.Int, 50).Value = dt.Rows(I)("CurrencyID")
                com.CommandType = CommandType.StoredProcedure
                Try
                    JournalRecordID = Convert.ToInt32(com.ExecuteScalar)
                Catch ex As Exception
                    rollbackTransaction()
                    ErrorLog.WriteMsg("TransactionsDB , Error 2", ex, False)
                    Return 0
                End Try
                Return JournalRecordID

            ElseIf dt.Rows(I)("JournalName").ToString = "SJ" Then

                Dim com As New SqlCommand("sj_inv_insert", pmsConn, tr)
                com.Parameters.Add("@LedgerRecordID", SqlDbType.Int, 50).Value = LedgerRecordID
                com.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = Convert.ToInt32(dt.Rows(I)("AccountID"))
                com.Parameters.Add("@InvoiceNo", SqlDbType.NVarChar, 50).Value = dt.Rows(I)("InvoiceNo").ToString
                com.Parameters.Add("@Net", SqlDbType.Decimal, 50).Value = dt.Rows(I)("Value")
                com.Parameters.Add("@Shipping", SqlDbType.Decimal, 50).Value = dt.Rows(I)("Shipping")
                com.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = dt.Rows(I)("ConversionRate")
                com.Parameters.Add("@CurrencyID", SqlDbType.Int, 50).Value = Convert.ToInt32(dt.Rows(I)("CurrencyID"))
                com.Parameters.Add("@Tax", SqlDbType.Decimal, 50).Value = dt.Rows(I)("Tax")
                com.Parameters.Add("@ShipAddressID", SqlDbType.Int, 50).Value = Convert.ToInt32(dt.Rows(I)("TrnTypeID"))
                com.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = Convert.ToInt32(dt.Rows(I)("TaxCodeID"))
                com.Parameters.Add("@MultiRate", SqlDbType.TinyInt, 50).Value = Convert.ToInt16(dt.Rows(I)("LedgerAccID"))
                com.Parameters.Add("@dsAddress", SqlDbType.Bit, 50).Value = Convert.ToBoolean(dt.Rows(I)("Posted"))
                com.CommandType = CommandType.StoredProcedure

                Try
                    JournalRecordID = Convert.ToInt32(com.ExecuteScalar)
                Catch ex As Exception
                    rollbackTransaction()
                    ErrorLog.WriteMsg("TransactionsDB , Error 3", ex, False)
                    Return 0
                End Try
                Return JournalRecordID
            End If

        Next

        ' Returns 1 when the table has no PJ, RJ or SJ row; 0 is kept for failures.
        Return 1

    End Function
    ''' <summary>
    ''' Marks journal transactions as posted under JournalNo. It first reads Posted for every row
    ''' from the table journalTableSelect picks for JournalName (sj, pj, dn or cn). If any row is
    ''' already posted, the whole session is rolled back and False is returned. Only then does
    ''' gl_jr_postupdate run once per row through a SqlDataAdapter; the method returns True once
    ''' that succeeds.
    ''' </summary>
    Function UpdateasPosted(ByVal dt As DataTable, ByVal JournalNo As Integer, ByVal JournalName As String) As Boolean
        dt.AcceptChanges()


        ' AcceptChanges above clears the row states, and writing column 0 back onto itself marks
        ' each row as Modified. SqlDataAdapter.Update only sends Modified rows through
        ' UpdateCommand, so without this step da.Update would find nothing to send.
        For i As Integer = 0 To dt.Rows.Count - 1
            dt.Rows(i)(0) = dt.Rows(i)(0) 'for ID
        Next

        Dim q As String = ""
        Dim Alert As Boolean = False

        For I As Integer = 0 To dt.Rows.Count - 1
            Alert = False

            ' The table name is spliced into the text from journalTableSelect; an unknown
            ' JournalName puts the word fail there.
            Dim com As New SqlCommand("SELECT Posted from " & journalTableSelect(JournalName) & " where TransactionID=@TransactionID", pmsConn, tr)
            com.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = dt.Rows(I)("TransactionID")
            com.CommandType = CommandType.Text
            Try
                ' ExecuteScalar returns Nothing when no row matches, and Convert.ToBoolean reads
                ' that as False. A TransactionID missing from the table therefore does not block
                ' posting.
                Alert = Convert.ToBoolean(com.ExecuteScalar)
            Catch ex As Exception
                rollbackTransaction()
                ErrorLog.WriteMsg("TransactionsDB , Error 12", ex, False)
                Return False
            End Try
            If Alert = True Then
                'Somebody has already open and Post from the database , so admin stuff 
                'The client should have prevent this , a transaction already is posted BUT the client has this transaction on screen

                'ABORT . 
                rollbackTransaction()
                Return False

            End If

        Next

        Try
            Dim da As New SqlDataAdapter
            Dim com As New SqlCommand("gl_jr_postupdate", pmsConn, tr)

            ' These two parameters name source columns rather than values, so the adapter fills
            ' @LedgerRecordID and @TransactionID from each row's columns. @JournalNo and @jrn stay
            ' the same for the whole batch.
            com.Parameters.Add("@LedgerRecordID", SqlDbType.Int, 50, "LedgerRecordID")
            com.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = JournalNo
            com.Parameters.Add("@jrn", SqlDbType.VarChar, 50).Value = JournalName
            com.Parameters.Add("@TransactionID", SqlDbType.Int, 50, "TransactionID")
            com.CommandType = CommandType.StoredProcedure
            da.UpdateCommand = com

            ' A failure on any row lands in the Catch, which rolls back the whole session,
            ' including rows already updated.
            da.Update(dt)
        Catch ex As Exception
            rollbackTransaction()
            Dim msg As String = "TransactionsDB , Error 12"
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try

        Return True
    End Function
    'The function below is used in pos and all pos records
    Function TransferCashPaymentsToLedger(ByVal dt As DataTable, ByVal BankAccountID As Integer, ByVal DebtorsAccountID As Integer, ByVal TrnTypeID As Integer, ByVal LogBankDetail As Boolean, ByVal JournalNo As Integer, ByVal Reference As String) As Integer
        ' Posts a batch of point-of-sale cash payments. Each oe_pos_trn row is flagged as posted
        ' under JournalNo, and a receivable credit is written to the sales ledger through
        ' sl_ledgerPost. The bank is debited either per row or once in total, and finally
        ' DebtorsAccountID is credited with the total. All commands share the one transaction, so
        ' a failure anywhere undoes the batch.
        Dim BankTotal As Decimal '= 0
        ' Return codes: 99 on success; 0 when a row is already posted or a non-SQL error occurs;
        ' SqlException.Number when the database raises an error.
        Dim LedgerRecordID As Integer = 99
        dt.AcceptChanges()
        

        Try

            'before start check if already posted , 1 sec window of oportunity 

            Dim q As String = ""
            Dim alert As Boolean = False

            ' Every row is checked before anything is written, so one already-posted TransactionID
            ' aborts the batch with nothing posted. A TransactionID with no oe_pos_trn row reads
            ' as not posted.
            For I As Integer = 0 To dt.Rows.Count - 1
                alert = False
                Dim com As New SqlCommand("SELECT Posted from oe_pos_trn where TransactionID=@TransactionID", pmsConn, tr)
                com.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = dt.Rows(I)("TransactionID")
                com.CommandType = CommandType.Text
                alert = Convert.ToBoolean(com.ExecuteScalar)
                If alert = True Then
                    LedgerRecordID = 0
                    'Somebody has already open and Post from the database , so admin stuff 
                    'The client should have prevent this , a transaction already is posted BUT the client has this transaction on screen

                    'ABORT . 
                    rollbackTransaction()
                    Return LedgerRecordID

                End If

            Next

            For I As Integer = 0 To dt.Rows.Count - 1

                Dim com As New SqlCommand("update oe_pos_trn set Posted=1,JournalNo=@JournalNo where TransactionID=@TransactionID", pmsConn, tr)
                com.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = dt.Rows(I)("TransactionID")
                com.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = JournalNo
                com.CommandType = CommandType.Text
                com.ExecuteNonQuery()

                ' With LogBankDetail True, the bank gets one debit per payment, referenced with
                ' the row's SalesRef and linked to the customer through LedgerAccID. With False,
                ' the payments are summed and debited once after the loop under the caller's
                ' Reference.
                If LogBankDetail Then

                    Dim com2 As New SqlCommand("gl_post_insert", pmsConn, tr)
                    com2.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = BankAccountID
                    com2.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = dt.Rows(I)("Paid")
                    com2.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Debit"
                    com2.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = JournalNo
                    com2.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = "Pre-Pay Sales Order " & dt.Rows(I)("SalesRef").ToString
                    ' Posting dates here come from Now, the clock of the machine running this
                    ' code. Rows inserted by plain SQL elsewhere in this class use the server's
                    ' getdate() instead.
                    com2.Parameters.Add("@DatePosted", SqlDbType.DateTime2, 50).Value = Now
                    com2.Parameters.Add("@Ledger", SqlDbType.Int, 50).Value = glJournalCategories.CustomerPayments  'the ledger of the LedgerAccID
                    com2.Parameters.Add("@LedgerAccID", SqlDbType.Int, 50).Value = Convert.ToInt32(dt.Rows(I)("AccountID")) ' depend on each cash 
                    com2.Parameters.Add("@Posted", SqlDbType.Bit, 50).Value = True
                    com2.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = TrnTypeID 'depends on context : cash payments in pos is "Customer Payment to Debtors Accounts" 

                    com2.CommandType = CommandType.StoredProcedure
                    com2.ExecuteNonQuery()

                End If

                'insert receivable records for future Application

                Dim com3 As New SqlCommand("sl_ledgerPost", pmsConn, tr)

                com3.Parameters.Add("@DateRaised", SqlDbType.DateTime2, 50).Value = Now
                com3.Parameters.Add("@AccountID", SqlDbType.Int).Value = Convert.ToInt32(dt.Rows(I)("AccountID"))
                com3.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = "Sales Order " & dt.Rows(I)("SalesRef").ToString
                ' Amount and rValue are the payment multiplied by ConversionRate, while AmountB
                ' keeps the raw Paid value. Example: Paid 50 at ConversionRate 1.2 gives Amount
                ' 60, rValue 60 and AmountB 50.
                com3.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = Convert.ToDecimal(dt.Rows(I)("Paid")) * Convert.ToDecimal(dt.Rows(I)("ConversionRate"))
                com3.Parameters.Add("@AmountB", SqlDbType.Decimal, 50).Value = dt.Rows(I)("Paid")
                com3.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Credit"
                com3.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = JournalNo
                com3.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = TrnTypeID 'sales order is prepay (NOT cash sale)
                com3.Parameters.Add("@rValue", SqlDbType.Decimal, 50).Value = Convert.ToDecimal(dt.Rows(I)("Paid")) * Convert.ToDecimal(dt.Rows(I)("ConversionRate"))
                com3.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = Convert.ToDecimal(dt.Rows(I)("ConversionRate"))
                com3.CommandType = CommandType.StoredProcedure
                com3.ExecuteScalar()

                ' BankTotal sums the raw Paid values, not the converted amounts. Example: rows
                ' paying 50 at rate 1.2 and 30 at rate 1 give sales-ledger credits of 60 and 30,
                ' but a BankTotal of 80. That 80 is what the bank and debtors lines below receive.
                BankTotal = BankTotal + Convert.ToDecimal(dt.Rows(I)("Paid"))

            Next

            If LogBankDetail = False Then
                'cash payments bank total 
                Dim com2 As New SqlCommand("gl_post_insert", pmsConn, tr)
                com2.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = BankAccountID
                com2.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = BankTotal
                com2.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Debit"
                com2.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = JournalNo
                com2.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = Reference
                com2.Parameters.Add("@DatePosted", SqlDbType.DateTime2, 50).Value = Now
                ' The summary lines use ledger 1 and LedgerAccID 0. The per-row bank debits
                ' instead carry CustomerPayments and the customer's account.
                com2.Parameters.Add("@Ledger", SqlDbType.Int, 50).Value = 1  'the ledger of the LedgerAccID
                com2.Parameters.Add("@LedgerAccID", SqlDbType.Int, 50).Value = 0 ' depend on each cash 
                com2.Parameters.Add("@Posted", SqlDbType.Bit, 50).Value = True
                com2.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = TrnTypeID 'depends on context : cash payments in pos is "Customer Payment to Debtors Accounts" 
                com2.CommandType = CommandType.StoredProcedure
                com2.ExecuteNonQuery()
            End If

            ' The closing credit to DebtorsAccountID is written in every successful run, whichever
            ' way the bank was debited. For an empty table the loops do nothing, and this credit
            ' is posted with 0, along with the bank total line when LogBankDetail is False.
            Dim com4 As New SqlCommand("gl_post_insert", pmsConn, tr)
            com4.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = DebtorsAccountID
            com4.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = BankTotal
            com4.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Credit"
            com4.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = JournalNo
            com4.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = Reference
            com4.Parameters.Add("@DatePosted", SqlDbType.DateTime2, 50).Value = Now
            com4.Parameters.Add("@Ledger", SqlDbType.Int, 50).Value = 1  'the ledger of the LedgerAccID
            com4.Parameters.Add("@LedgerAccID", SqlDbType.Int, 50).Value = 0 ' depend on each cash 
            com4.Parameters.Add("@Posted", SqlDbType.Bit, 50).Value = True
            com4.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = TrnTypeID 'depends on context : cash payments in pos is "Customer Payment to Debtors Accounts" 
            com4.CommandType = CommandType.StoredProcedure
            com4.ExecuteNonQuery()

        Catch ex As SqlClient.SqlException
            ' This handler has no Return, so after rolling back and logging it falls through to
            ' the final Return. The method then hands back the SQL error number instead of 0.
            LedgerRecordID = ex.Number
            rollbackTransaction()
            ErrorLog.WriteMsg("TransactionsDB , Error 18", ex, False)
        Catch ex As Exception
            LedgerRecordID = 0
            rollbackTransaction()
            ErrorLog.WriteMsg("TransactionsDB , Error 18", ex, False)
            Return LedgerRecordID
        End Try

        Return LedgerRecordID

    End Function
    ''' <summary>
    ''' This is the 3rd case which can be either InvoiceID=999 ,AccountID= negative , or InvoiceId positive AccountID
    '''  positive with negative applied totals for the AccountID side ,a credit account which could exist in the current Journal 
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <param name="DebtorsAccountID"></param>
    ''' <param name="JournalNo"></param>
    ''' <param name="Reference"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function TransferCashPaymentsToLedgerAuto(ByVal dt As DataTable, ByVal DebtorsAccountID As Integer, ByVal JournalNo As Integer, ByVal Reference As String) As Integer
        ' Variant of TransferCashPaymentsToLedger for rows that each carry their own BankAccountID
        ' and TrnTypeID. Every payment gets its own bank debit and sales-ledger credit, and only
        ' the closing debtors credit is summed. Return codes match the other method: 99 on
        ' success; 0 for an already-posted row or a non-SQL error; otherwise the SqlException
        ' number.
        Dim BankTotal As Decimal '= 0
        Dim LedgerRecordID As Integer = 99
        dt.AcceptChanges()
        Dim q As String = ""
        Dim alert As Boolean = False
        Dim TrnTypeID As Integer

        Try

            'before start check if already posted , 1 sec window of oportunity 


            For I As Integer = 0 To dt.Rows.Count - 1
                alert = False
                Dim com As New SqlCommand("SELECT Posted from oe_pos_trn where TransactionID=@TransactionID", pmsConn, tr)
                com.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = dt.Rows(I)("TransactionID")
                com.CommandType = CommandType.Text
                alert = Convert.ToBoolean(com.ExecuteScalar)
                If alert = True Then
                    LedgerRecordID = 0
                    'Somebody has already open and Post from the database , so admin stuff 
                    'The client should have prevent this , a transaction already is posted BUT the client has this transaction on screen

                    'ABORT . 
                    rollbackTransaction()
                    Return LedgerRecordID

                End If
            Next

            ' The closing debtors credit uses the first row's TrnTypeID, so a batch with mixed
            ' types is credited under that one type. An empty table makes this line throw, and the
            ' general Catch turns that into a rollback and a return of 0.
            TrnTypeID = CInt(dt.Rows(0)("TrnTypeID"))

            For I As Integer = 0 To dt.Rows.Count - 1

                Dim com As New SqlCommand("update oe_pos_trn set Posted=1,JournalNo=@JournalNo where TransactionID=@TransactionID", pmsConn, tr)
                com.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = dt.Rows(I)("TransactionID")
                com.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = JournalNo
                com.CommandType = CommandType.Text
                com.ExecuteNonQuery()


                Dim com2 As New SqlCommand("gl_post_insert", pmsConn, tr)

                ' BankAccountID and TrnTypeID come from each row here, in place of the single
                ' arguments the other transfer method takes.
                com2.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = dt.Rows(I)("BankAccountID")
                com2.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = dt.Rows(I)("Paid")
                com2.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Debit"
                com2.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = JournalNo
                com2.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = "Pre-Pay Sales Order " & dt.Rows(I)("SalesRef").ToString
                com2.Parameters.Add("@DatePosted", SqlDbType.DateTime2, 50).Value = Now
                com2.Parameters.Add("@Ledger", SqlDbType.Int, 50).Value = glJournalCategories.CustomerPayments  'the ledger of the LedgerAccID
                com2.Parameters.Add("@LedgerAccID", SqlDbType.Int, 50).Value = Convert.ToInt32(dt.Rows(I)("AccountID")) ' depend on each cash 
                com2.Parameters.Add("@Posted", SqlDbType.Bit, 50).Value = True
                com2.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = dt.Rows(I)("TrnTypeID") 'depends on context : cash payments in pos is "Customer Payment to Debtors Accounts" 

                com2.CommandType = CommandType.StoredProcedure
                com2.ExecuteNonQuery()

                'insert receivable records for future Application

                Dim com3 As New SqlCommand("sl_ledgerPost", pmsConn, tr)

                com3.Parameters.Add("@DateRaised", SqlDbType.DateTime2, 50).Value = Now
                com3.Parameters.Add("@AccountID", SqlDbType.Int).Value = Convert.ToInt32(dt.Rows(I)("AccountID"))
                com3.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = "Sales Order " & dt.Rows(I)("SalesRef").ToString
                ' Same conversion as in the other method. Example: Paid 40 at ConversionRate 1.5
                ' gives Amount and rValue 60 and AmountB 40, while BankTotal grows by 40.
                com3.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = Convert.ToDecimal(dt.Rows(I)("Paid")) * Convert.ToDecimal(dt.Rows(I)("ConversionRate"))
                com3.Parameters.Add("@AmountB", SqlDbType.Decimal, 50).Value = dt.Rows(I)("Paid")
                com3.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Credit"
                com3.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = JournalNo
                com3.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = dt.Rows(I)("TrnTypeID")
                com3.Parameters.Add("@rValue", SqlDbType.Decimal, 50).Value = Convert.ToDecimal(dt.Rows(I)("Paid")) * Convert.ToDecimal(dt.Rows(I)("ConversionRate"))
                com3.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = Convert.ToDecimal(dt.Rows(I)("ConversionRate"))
                com3.CommandType = CommandType.StoredProcedure
                com3.ExecuteScalar()

                BankTotal = BankTotal + Convert.ToDecimal(dt.Rows(I)("Paid"))

            Next

            ' The debtors credit equals the sum of raw Paid values across all rows, which matches
            ' the total of the per-row bank debits above.
            Dim com4 As New SqlCommand("gl_post_insert", pmsConn, tr)
            com4.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = DebtorsAccountID
            com4.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = BankTotal
            com4.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Credit"
            com4.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = JournalNo
            com4.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = Reference
            com4.Parameters.Add("@DatePosted", SqlDbType.DateTime2, 50).Value = Now
            com4.Parameters.Add("@Ledger", SqlDbType.Int, 50).Value = 1  'the ledger of the LedgerAccID
            com4.Parameters.Add("@LedgerAccID", SqlDbType.Int, 50).Value = 0 ' depend on each cash 
            com4.Parameters.Add("@Posted", SqlDbType.Bit, 50).Value = True
            com4.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = TrnTypeID 'depends on context : cash payments in pos is "Customer Payment to Debtors Accounts" 
            com4.CommandType = CommandType.StoredProcedure
            com4.ExecuteNonQuery()

        Catch ex As SqlClient.SqlException
            LedgerRecordID = ex.Number
            rollbackTransaction()
            ErrorLog.WriteMsg("TransactionsDB , Error 18", ex, False)
        Catch ex As Exception
            LedgerRecordID = 0
            rollbackTransaction()
            ErrorLog.WriteMsg("TransactionsDB , Error 18", ex, False)
            Return LedgerRecordID
        End Try

        Return LedgerRecordID
    End Function
#End Region
#Region "Ledger"
    ''' <summary>
    ''' Flags sales vouchers in ar_vcr_jr as posted under JournalNo, without writing any ledger
    ''' lines. All rows are checked first; if any is already posted, the session is rolled back and
    ''' 0 is returned, as on any error. Returns 99 on success, including for an empty table.
    ''' </summary>
    Function TransferSalesVouchersToLedger(ByVal dt As DataTable, ByVal JournalNo As Integer) As Integer

        dt.AcceptChanges()
        Dim LedgerRecordID As Integer = 99

        Try

            'before start check if already posted , 1 sec window of oportunity 

            Dim q As String = ""
            Dim alert As Boolean = False
            For I As Integer = 0 To dt.Rows.Count - 1
                alert = False
                Dim com As New SqlCommand("SELECT Posted from ar_vcr_jr where TransactionID=@TransactionID", pmsConn, tr)
                com.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = dt.Rows(I)("TransactionID")
                com.CommandType = CommandType.Text
                alert = Convert.ToBoolean(com.ExecuteScalar)
                If alert = True Then
                    LedgerRecordID = 0
                    ' ABORT . 
                    rollbackTransaction()
                    Return LedgerRecordID
                End If
            Next


            ' Reached only when no row was already posted; each update sets Posted and JrNo for
            ' one TransactionID.
            For I As Integer = 0 To dt.Rows.Count - 1

                Dim com As New SqlCommand("Update ar_vcr_jr set Posted =1,JrNo=@JournalNo  where TransactionID=@TransactionID", pmsConn, tr)
                com.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = dt.Rows(I)("TransactionID")
                com.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = JournalNo
                com.CommandType = CommandType.Text
                com.ExecuteNonQuery()

            Next

        Catch ex As Exception
            LedgerRecordID = 0
            rollbackTransaction()
            ErrorLog.WriteMsg("TransactionsDB , Error 19", ex, False)
            Return LedgerRecordID
        End Try

        Return LedgerRecordID

    End Function
    ''' <summary>
    ''' Same flow as TransferSalesVouchersToLedger, for discount records in ar_discsp_jr. It checks
    ''' every row and returns 0 after a rollback if any is posted; otherwise it sets Posted and JrNo
    ''' and returns 99. On failure only the logged error text differs.
    ''' </summary>
    Function TransferSalesDiscountsToLedger(ByVal dt As DataTable, ByVal JournalNo As Integer) As Integer

        dt.AcceptChanges()
        Dim LedgerRecordID As Integer = 99

        Try

            'before start check if already posted , 1 sec window of oportunity 

            Dim q As String = ""
            Dim alert As Boolean = False
            For I As Integer = 0 To dt.Rows.Count - 1
                alert = False
                Dim com As New SqlCommand("SELECT Posted from ar_discsp_jr where TransactionID=@TransactionID", pmsConn, tr)
                com.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = dt.Rows(I)("TransactionID")
                com.CommandType = CommandType.Text
                alert = Convert.ToBoolean(com.ExecuteScalar)
                If alert = True Then
                    LedgerRecordID = 0
                    ' ABORT . 
                    rollbackTransaction()
                    Return LedgerRecordID
                End If
            Next


            For I As Integer = 0 To dt.Rows.Count - 1

                Dim com As New SqlCommand("Update ar_discsp_jr set Posted =1,JrNo=@JournalNo  where TransactionID=@TransactionID", pmsConn, tr)
                com.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = dt.Rows(I)("TransactionID")
                com.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = JournalNo
                com.CommandType = CommandType.Text
                com.ExecuteNonQuery()

            Next

        Catch ex As Exception
            LedgerRecordID = 0
            rollbackTransaction()
            ErrorLog.WriteMsg("TransactionsDB , Error 19B", ex, False)
            Return LedgerRecordID
        End Try

        Return LedgerRecordID

    End Function

#End Region

#Region "CashPayments"
    Function validateInvoicePrePayments(ByVal dt As DataTable, ByVal journalSelect As String) As Integer
        Dim e As Integer = 99

        'IS PREPAY BY ACCOUNTS WHICH MAKES IT HARDER TO CATCH IT ON UNAPPLIED ,
        'BUT YOU CAN STILL CATCH IT AT tr_rtn ?

        Dim q As String = "if not exists (Select Value from " & getReturnsForPaymentTrnTable(journalSelect) & " where TransactionID= @PaymentID ) " & _
            "Begin  Select 11 return End  Select 99 "

        Try
            ' Checks that each row's PaymentID still has a record in the returns table for the
            ' journal side (sl_trn_rtn for sj, pl_trn_rtn for pj). The batch answers 11 when the
            ' record is missing and 99 when it exists, and the loop stops at the first 11. The
            ' method returns 99 when all records are found or the table is empty.
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim com As New SqlCommand(q, pmsConn, tr)
                com.Parameters.Add("@PaymentID", SqlDbType.Int, 50).Value = dt.Rows(i)("PaymentID")
                com.CommandType = CommandType.Text

                e = Convert.ToInt32(com.ExecuteScalar)

                ' A missing record returns 11 without rolling back, leaving it to the caller to
                ' end the session; only exceptions roll back here.
                If e = 11 Then
                    Return e
                End If
            Next
        Catch ex As Exception
            rollbackTransaction()
            Dim msg As String = "TransactionsDB , Error 21-A"
            ErrorLog.WriteMsg(msg, ex, False)
            ' Errors return the same 11 as a missing record, but in this case the transaction has
            ' already been rolled back and the connection closed.
            Return 11
        End Try

        Return e

    End Function
 
    ''' <summary>
    ''' Applies payments to invoices for the sj or pj side in two passes. First pass: each row with
    ''' a non-zero Applied gets a payment row, and the invoice's Remaining is lowered. Second pass:
    ''' each row drawn from a returns record (PaymentID above 0) lowers that record's Value, deletes
    ''' it once it is used up and recomputes the account's return balance. Any failure rolls back
    ''' and returns False.
    ''' </summary>
    Function PostInvoiceBankPayment(ByVal dt As DataTable, ByVal JournalSelect As String, ByVal JournalNo As Integer, ByVal LedgerAccountID As Integer) As Boolean
        Dim InvoicePayTable As String = ""
        InvoicePayTable = " insert " & getInvPaymentTable(JournalSelect) & "(InvoiceID,AccountID,Amount,TrnTypeID,DateRaised,JrNo,ConversionRate,Reference,CurrencyID) " & _
            " values (@InvoiceID,@AccountID,@Amount,@TrnTypeID,getdate(),@JrNo,@ConversionRate,@Reference,@CurrencyID) "


        For i As Integer = 0 To dt.Rows.Count - 1

            Try
                ' Rows with Applied 0 skip the payment insert and invoice update, but they still
                ' reach the second pass if they have a PaymentID.
                If dt.Rows(i)("Applied") <> 0 Then
                    If Not Convert.ToBoolean(dt.Rows(i)("isBase")) Then
                        ' Non-base rows are divided by ConversionRate, and the result is written
                        ' back into the row. The rest of this method, and the caller's table,
                        ' therefore see the converted figure. Example: Applied 120 at rate 1.2
                        ' becomes 100.
                        dt.Rows(i)("Applied") = Convert.ToDecimal(dt.Rows(i)("Applied")) / Convert.ToDecimal(dt.Rows(i)("ConversionRate"))
                    End If

                    Dim com As New SqlCommand(InvoicePayTable, pmsConn, tr)

                    com.Parameters.Add("@InvoiceID", SqlDbType.Int, 50).Value = dt.Rows(i)("InvoiceID")
                    com.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = dt.Rows(i)("GLAccountID")
                    com.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = dt.Rows(i)("Applied")
                    com.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = dt.Rows(i)("ConversionRate")
                    com.Parameters.Add("@CurrencyID", SqlDbType.Int, 50).Value = dt.Rows(i)("CurrencyID")
                    com.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = dt.Rows(i)("TrnTypeID")
                    com.Parameters.Add("@JrNo", SqlDbType.Int, 50).Value = JournalNo
                    com.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = dt.Rows(i)("PayRef")
                    com.CommandType = CommandType.Text

                    com.ExecuteNonQuery()

                    'Update invoice remaining
                    Dim qq As String = " update " & journalTableSelect(JournalSelect) & " set Remaining=Remaining - @Amount where TransactionID=@InvoiceID "
                    ' An early-payment discount both reduces Remaining and adds to the invoice's
                    ' Discount; every other transaction type only reduces Remaining. Example:
                    ' applying 15 as DiscountEarlyPayment to an invoice with Remaining 300 and
                    ' Discount 0 leaves Remaining 285 and Discount 15.
                    If glTrnTypes.DiscountEarlyPayment = Convert.ToInt32(dt.Rows(i)("TrnTypeID")) Then
                        qq = " update " & journalTableSelect(JournalSelect) & " set Remaining=Remaining - @Amount,Discount=Discount+@Amount where TransactionID=@InvoiceID "
                    End If

                    Dim com2 As New SqlCommand(qq, pmsConn, tr)
                    com2.Parameters.Add("@InvoiceID", SqlDbType.Int, 50).Value = dt.Rows(i)("InvoiceID")
                    com2.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = dt.Rows(i)("Applied")
                    com2.CommandType = CommandType.Text
                    com2.ExecuteNonQuery()

                End If

            Catch ex As Exception
                rollbackTransaction()
                Dim msg As String = "TransactionsDB , Error 13a"
                ErrorLog.WriteMsg(msg, ex, False)
                Return False
            End Try
        Next


        ' One batch per row. It subtracts the applied amount from the returns record and deletes
        ' the record if its Value is 0 or less. It then sums what remains in that table for
        ' LedgerAccountID and stores the sum, or 0 when none is left, in rBalance of the ledger
        ' account table (sl_acc or pl_acc).
        Dim qq2 As String = "Update " & getReturnsForPaymentTrnTable(JournalSelect) & " set Value=Value-@Applied where TransactionID= @PaymentID  " & _
            "delete " & getReturnsForPaymentTrnTable(JournalSelect) & " where Value<=0 and TransactionID= @PaymentID  Declare @sumRtNF decimal(19,5)=isnull((select SUM(Value) from " & getReturnsForPaymentTrnTable(JournalSelect) & "  where AccountID=@AccountID),0)  Update " & getLedgerTable(JournalSelect) & " set rBalance=@sumRtNF  where AccountID=@AccountID"
        For I As Integer = 0 To dt.Rows.Count - 1

            If Convert.ToInt32(dt.Rows(I)("PaymentID")) > 0 Then
                Try
                    Dim com As New SqlCommand(qq2, pmsConn, tr)
                    com.Parameters.Add("@PaymentID", SqlDbType.Int, 50).Value = dt.Rows(I)("PaymentID")
                    ' This runs after the first pass, so Applied has already been divided for
                    ' non-base rows, and multiplying by ConversionRate restores the original
                    ' figure. Example: Applied 120 at rate 1.2 was stored as 100, and it reduces
                    ' the returns record by 120. Base rows are multiplied as well, so their
                    ' reduction is Applied times their ConversionRate.
                    com.Parameters.Add("@Applied", SqlDbType.Decimal, 50).Value = dt.Rows(I)("Applied") * dt.Rows(I)("ConversionRate")
                    com.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = LedgerAccountID
                    com.CommandType = CommandType.Text
                    com.ExecuteNonQuery()
                Catch ex As Exception
                    rollbackTransaction()
                    Dim msg As String = "TransactionsDB , Error 13"
                    ErrorLog.WriteMsg(msg, ex, False)
                    Return False
                End Try
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' Maps sj to the payment table sj_jr_py and pj to pj_jr_py. Any other value yields the text
    ''' fail, which is then placed in the SQL as the table name.
    ''' </summary>
    Private Function getInvPaymentTable(ByVal JournalSelect As String) As String
        If JournalSelect = "sj" Then
            Return "sj_jr_py"
        ElseIf JournalSelect = "pj" Then
            Return "pj_jr_py"
        Else
            Return "fail"
        End If
    End Function
    ''' <summary>
    ''' Maps sj to sl_trn_rtn and pj to pl_trn_rtn, the return records that payments draw on; other
    ''' values give fail.
    ''' </summary>
    Private Function getReturnsForPaymentTrnTable(ByVal JournalSelect As String) As String
        If JournalSelect = "sj" Then
            Return "sl_trn_rtn"
        ElseIf JournalSelect = "pj" Then
            Return "pl_trn_rtn"
        Else
            Return "fail"
        End If
    End Function
    ''' <summary>
    ''' Maps sj to sl_acc and pj to pl_acc, the ledger account tables whose rBalance
    ''' PostInvoiceBankPayment rewrites; other values give fail.
    ''' </summary>
    Private Function getLedgerTable(ByVal JournalSelect As String) As String
        If JournalSelect = "sj" Then
            Return "sl_acc"
        ElseIf JournalSelect = "pj" Then
            Return "pl_acc"
        Else
            Return "fail"
        End If
    End Function

#End Region

#Region "CustomerInvoice"


    ''' <summary>
    ''' Maps journal codes to transaction tables: sj and pj to the invoice tables, dn to pj_rj_trn
    ''' and cn to sj_rj_trn. The names come back padded with spaces so they can be joined straight
    ''' into SQL text. Unknown codes give fail.
    ''' </summary>
    Private Function journalTableSelect(ByVal JournalName As String) As String
        Dim q As String = "fail"
        If JournalName = "sj" Then
            q = " sj_jr_trn "
        ElseIf JournalName = "pj" Then
            q = " pj_jr_trn "
        ElseIf JournalName = "dn" Then
            q = " pj_rj_trn "
        ElseIf JournalName = "cn" Then
            q = " sj_rj_trn "
        End If

        Return q
    End Function
    
    ''' <summary>
    ''' Converts ledger number 2 to pj and 3 to sj, the codes the table helpers expect. Anything
    ''' else gives n.a., which none of those helpers recognise.
    ''' </summary>
    Function jrTranslate(ByVal ledger As Integer) As String
        If ledger = 2 Then
            Return "pj"
        ElseIf ledger = 3 Then
            Return "sj"
        End If
        Return "n.a."
    End Function

#End Region

#Region "ReturnNote"
    Function rjItemsInsert(ByVal dt As DataTable, ByVal AccountID As Integer, ByVal Ledger As Integer, ByVal TransactionTypeID As Integer, ByVal NoteID As Integer, ByVal NoteNo As String, ByVal userID As Integer) As Boolean

        dt.AcceptChanges()
        ' Same Modified-marking step as in UpdateasPosted. It is what makes da.Update call the
        ' procedure for every row, because the adapter only has an UpdateCommand.
        For i As Integer = 0 To dt.Rows.Count - 1
            dt.Rows(i)(0) = dt.Rows(i)(0)
        Next


        Try
            Dim da As New SqlDataAdapter
            Dim com As New SqlCommand("rj_items_insert", pmsConn, tr)
            com.Parameters.Add("@Reference", SqlDbType.NVarChar, 50).Value = NoteNo
            com.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
            com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50, "ItemNumber")
            ' The Quantity column feeds @Qty; every other mapped column has the same name as its
            ' parameter.
            com.Parameters.Add("@Qty", SqlDbType.Int, 50, "Quantity")
            com.Parameters.Add("@Notes", SqlDbType.NVarChar, 175, "Notes")
            com.Parameters.Add("@Ledger", SqlDbType.Int, 50).Value = Ledger
            com.Parameters.Add("@LocationID", SqlDbType.Int, 50, "LocationID")
            com.Parameters.Add("@TransactionTypeID", SqlDbType.Int, 50).Value = TransactionTypeID
            com.Parameters.Add("@UnitPrice", SqlDbType.Decimal, 50, "UnitPrice")
            com.Parameters.Add("@InvoiceID", SqlDbType.Int, 50, "InvoiceID")
            com.Parameters.Add("@NoteID", SqlDbType.Int, 50).Value = NoteID
            com.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50, "ConversionRate")
            com.CommandType = CommandType.StoredProcedure
            da.UpdateCommand = com

            da.Update(dt)
        Catch ex As Exception
            rollbackTransaction()
            Dim msg As String = "TransactionsDB , Error 20"
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' This is validate only , change the totals on the client and flag up the need for client action 
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <returns>-1 for database error or the Value to be updated or continue with the update</returns>
    ''' <remarks></remarks>
    Function rjPayInvoicesValidate(ByRef dt As DataTable, ByVal JournalSelect As String) As Decimal
        ' Caps each row's Applied at the invoice's current Remaining, with a negative Remaining
        ' treated as 0. Returns the total of the capped amounts, or -1 after a rolled-back error.
        ' Example: Remaining 40 with Applied 50 gives Applied 40; Remaining -5 with Applied 10
        ' gives 0.
        Dim accTot As Decimal
        Dim q As String = "SELECT Remaining from " & journalTableSelect(JournalSelect) & " where TransactionID=@TransactionID"
        Try
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim remValue As Decimal = 0
                Dim com As New SqlCommand(q, pmsConn, tr)
                com.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = dt.Rows(i)("InvoiceID")
                com.CommandType = CommandType.Text
                ' An InvoiceID with no row returns Nothing, which Convert.ToDecimal reads as 0, so
                ' any positive Applied for that invoice is cut to 0.
                remValue = Convert.ToDecimal(com.ExecuteScalar)
                If remValue < 0 Then
                    remValue = 0
                End If
                ' Applied at or below Remaining, including negative values, is left unchanged;
                ' only amounts above Remaining are lowered.
                If remValue < dt.Rows(i)("Applied") Then 'to returned newRow or not if they have already been changed 
                    dt.Rows(i)("Applied") = remValue
                End If

                accTot = accTot + dt.Rows(i)("Applied")

            Next

            ' AcceptChanges makes the capped values the table's unchanged state, so the table
            ' handed back by reference holds them as plain values, not pending edits.
            dt.AcceptChanges()


        Catch ex As Exception
            rollbackTransaction()
            Dim msg As String = "TransactionsDB , Error 20a"
            ErrorLog.WriteMsg(msg, ex, False)
            Return -1
        End Try

        Return accTot
    End Function
    ''' <summary>
    ''' Removes the returns record behind PaymentID for the sales or purchasing side. The batch
    ''' returns 21 when no such record exists and 99 after deleting it; a database error rolls back
    ''' and gives 0.
    ''' </summary>
    Function RefundPaymentUpdate1(ByVal jr As journalName, ByVal PaymentID As Integer) As Integer
        Dim ReturnCode As Integer = 0
        'delete 
        Dim Journal As String = ""
        ' Only Sales and Purchasing are mapped. Any other journalName leaves the code empty, so
        ' the returns-table helper yields fail.
        If jr = gartara.Enum1.journalName.Sales Then
            Journal = "sj"
        ElseIf jr = gartara.Enum1.journalName.Purchasing Then
            Journal = "pj"

        End If

        Dim q As String = "if not exists (Select Value from " & getReturnsForPaymentTrnTable(Journal) & " where TransactionID= @PaymentID ) " & _
            "Begin  Select 21 return End  delete " & getReturnsForPaymentTrnTable(Journal) & " where TransactionID= @PaymentID  Select 99 "
        Try
            Dim com As New SqlCommand(q, pmsConn, tr)

            com.Parameters.Add("@PaymentID", SqlDbType.Int, 50).Value = PaymentID
            com.CommandType = CommandType.Text
            ReturnCode = Convert.ToInt32(com.ExecuteScalar)

        Catch ex As Exception
            rollbackTransaction()
            Dim msg As String = "TransactionsDB , Error 21"
            ErrorLog.WriteMsg(msg, ex, False)
            Return 0
        End Try

        Return ReturnCode

    End Function

#End Region

#Region "customerInvoice2"
    ''' <summary>
    ''' Updates the lines of sales invoice InvoiceID through sj_inv_update, one call per row of dt,
    ''' then applies shipment charges from dtShipRef through sh_pack_sj_update. Both steps use the
    ''' invoice's ConversionRate and the ship method read from the first dtShipRef row. Returns
    ''' False after a rolled-back failure, True otherwise.
    ''' </summary>
    Function sjLinesUpdate(ByVal dt As DataTable, ByVal dtShipRef As DataTable, ByVal InvoiceID As Integer, ByVal ConversionRate As Decimal) As Boolean
        Try
            dt.AcceptChanges()
            dtShipRef.AcceptChanges()

            For c As Integer = 0 To dt.Rows.Count - 1
                ' Item discounts arrive as percentages and are sent as fractions, so 15 becomes
                ' 0.15. Writing this column after the AcceptChanges above also marks every dt row
                ' as Modified, which is what makes da.Update send each line.
                dt.Rows(c)("ItemDiscount") = Convert.ToDecimal(dt.Rows(c)("ItemDiscount")) / 100
            Next
          
            For i As Integer = 0 To dtShipRef.Rows.Count - 1
                dtShipRef.Rows(i)(0) = dtShipRef.Rows(i)(0)
            Next

            ' dtShipRef needs at least one row, because the ship method comes from row 0. An empty
            ' table throws here, ending in a rollback and False.
            Dim shipMethodID As Integer = CInt(dtShipRef.Rows(0)("ShipMethodID"))

            Dim da As New SqlDataAdapter
            Dim com As New SqlCommand("sj_inv_update", pmsConn, tr)

            com.Parameters.Add("@TransactionID", SqlDbType.Int, 50, "TransactionID")
            com.Parameters.Add("@UnitPrice", SqlDbType.Decimal, 50, "UnitPrice")
            com.Parameters.Add("@ItemDiscount", SqlDbType.Decimal, 50, "ItemDiscount")
            com.Parameters.Add("@InvoiceID", SqlDbType.Int, 50).Value = InvoiceID

            com.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = ConversionRate
            com.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = shipMethodID
            com.CommandType = CommandType.StoredProcedure
            da.UpdateCommand = com

            da.Update(dt)

            'for updating shipments must be done after the pack update to reflect the packing advice only shipping
            For c As Integer = 0 To dtShipRef.Rows.Count - 1
                ' Only rows with a positive RefID refer to a packing record; the others are
                ' skipped.
                If Convert.ToInt32(dtShipRef.Rows(c)("RefID")) > 0 Then
                    Dim q As New SqlCommand("sh_pack_sj_update", pmsConn, tr)
                    q.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = dtShipRef.Rows(c)("RefID")
                    q.Parameters.Add("@InvoiceID", SqlDbType.Int, 50).Value = InvoiceID
                    q.Parameters.Add("@Charges", SqlDbType.Decimal, 50).Value = dtShipRef.Rows(c)("ShipmentCharge")
                    q.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = ConversionRate
                    q.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = shipMethodID
                    q.CommandType = CommandType.StoredProcedure
                    q.ExecuteNonQuery()
                End If
            Next

        Catch ex As Exception
            rollbackTransaction()
            Dim msg As String = "TransactionsDB , Error 14"
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try

        Return True
    End Function

#End Region

#Region "Receiving"
    ''' <summary>
    ''' Updates the lines of a purchase receipt through pj_lines_update, one call per row.
    ''' InvoiceID, ShipMethodID, ConversionRate and AccountID are the same for every line. Returns
    ''' False after a rolled-back failure, True otherwise.
    ''' </summary>
    Function updateReceiving(ByVal dt As DataTable, ByVal InvoiceID As Integer, ByVal ShipMethodID As Integer, ByVal AccountID As Integer, ByVal ConversionRate As Decimal) As Boolean
        dt.AcceptChanges()
        For c As Integer = 0 To dt.Rows.Count - 1
            dt.Rows(c)(0) = dt.Rows(c)(0)
            ' UnitPrice is turned from a price per unit of measure into a price per single item:
            ' 24 for a pack with uomMultiple 12 becomes 2. This loop runs before the Try, so a
            ' zero or missing uomMultiple raises its exception to the caller without the rollback
            ' below.
            dt.Rows(c)("UnitPrice") = Convert.ToDecimal(dt.Rows(c)("UnitPrice")) / Convert.ToDecimal(dt.Rows(c)("uomMultiple"))
        Next

        Try
            Dim da As New SqlDataAdapter
            Dim com As New SqlCommand("pj_lines_update", pmsConn, tr)

            com.Parameters.Add("@TransactionID", SqlDbType.Int, 50, "TransactionID")
            com.Parameters.Add("@UnitPrice", SqlDbType.Decimal, 50, "UnitPrice")
          
            com.Parameters.Add("@InvoiceID", SqlDbType.Int, 50).Value = InvoiceID
            com.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = ShipMethodID
            com.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = ConversionRate
            com.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID


            com.CommandType = CommandType.StoredProcedure
            da.UpdateCommand = com

            da.Update(dt)
        Catch ex As Exception
            rollbackTransaction()
            Dim msg As String = "TransactionsDB , Error 15"
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try

        Return True
    End Function


#End Region

#Region "TaxCodes"
    ''' <summary>
    ''' Inserts one tax line per row of dt into the purchase or sales tax table, linking each line
    ''' to LedgerRecordID, JournalNo and AccountID. An empty table returns True at once without
    ''' touching the database. Returns False after a rolled-back failure.
    ''' </summary>
    Function taxCodesTrnInsert(ByVal LedgerRecordID As Integer, ByVal dt As DataTable, ByVal JournalNo As Integer, ByVal AccountID As Integer) As Boolean

        dt.AcceptChanges()

        If dt.Rows.Count = 0 Then
            Return True
        End If
        Dim SS As Integer = Convert.ToInt32(dt.Rows(0)("SourceID"))
        Dim query As String
        Dim trnTable As String = ""

        ' The table is chosen once, from the first row's SourceID: 2, 21, 22 or 23 select
        ' pj_tx_trn, and 3 or 31 to 34 select sj_tx_trn. Every row must therefore belong to the
        ' same side. Any other SourceID leaves the table name empty, so the insert fails and the
        ' method rolls back and returns False.
        Select Case SS
            Case 2, 21, 22, 23
                trnTable = " pj_tx_trn"
            Case 3, 31, 32, 33, 34
                trnTable = " sj_tx_trn"
        End Select

        query = " Insert " & trnTable & "(LedgerRecordID, CodeID, Tax, InvoiceID, JournalNo, SourceID, CurrencyID, ConversionRate, DateRaised, AccountID, LCodeID, Taxable,TaxRate) " & _
        " Values(@LedgerRecordID,@TaxCodeID,@Tax,@InvoiceID,@JournalNo,@SourceID,@CurrencyID,@ConversionRate,getdate(),@AccountID,@LocationCodeID,@taxable,@TaxRate) "

        For i As Integer = 0 To dt.Rows.Count - 1
            dt.Rows(i)(0) = dt.Rows(i)(0)
            If Not Convert.ToBoolean(dt.Rows(i)("isBase")) Then
                ' Non-base rows have Taxable and Tax divided by their ConversionRate before
                ' insertion: Taxable 240 and Tax 48 at rate 1.2 become 200 and 40. The column 0
                ' assignment above has already marked every row Modified for the adapter.
                dt.Rows(i)("Taxable") = Convert.ToDecimal(dt.Rows(i)("Taxable")) / Convert.ToDecimal(dt.Rows(i)("ConversionRate"))
                dt.Rows(i)("Tax") = Convert.ToDecimal(dt.Rows(i)("Tax")) / Convert.ToDecimal(dt.Rows(i)("ConversionRate"))
            End If
        Next

        Try
            Dim da As New SqlDataAdapter
            Dim com As New SqlCommand(query, pmsConn, tr)
            com.Parameters.Add("@LedgerRecordID", SqlDbType.Int, 50).Value = LedgerRecordID
            com.Parameters.Add("@LocationCodeID", SqlDbType.Int, 50, "LocationCodeID")
            com.Parameters.Add("@TaxCodeID", SqlDbType.Int, 50, "TaxCodeID")
            com.Parameters.Add("@Tax", SqlDbType.Decimal, 50, "Tax")
            com.Parameters.Add("@TaxRate", SqlDbType.Decimal, 50, "TaxRate")
            com.Parameters.Add("@InvoiceID", SqlDbType.Int, 50, "InvoiceID")
            com.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = JournalNo
            com.Parameters.Add("@SourceID", SqlDbType.Int, 50, "SourceID")
            com.Parameters.Add("@CurrencyID", SqlDbType.Int, 50, "CurrencyID")
            com.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID

            com.Parameters.Add("@Taxable", SqlDbType.Decimal, 50, "Taxable")
            com.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50, "ConversionRate")
            com.CommandType = CommandType.Text

            ' The INSERT text is set as the adapter's UpdateCommand, and the rows are marked
            ' Modified, so da.Update runs the insert once per row with that row's column values.
            da.UpdateCommand = com
            da.Update(dt)
        Catch ex As Exception
            rollbackTransaction()
            ErrorLog.WriteMsg("TransactionsDB , Error 16", ex, False)
            Return False
        End Try

        Return True
    End Function
#End Region



End Class
