Imports System.Data.SqlClient

''' <summary>
''' Holds shared data-access routines for the account records in pl_acc: prefix searches, attribute
''' loading, update or guarded delete, login changes, exact-name checks, and creating accounts one
''' at a time or in bulk with opening-balance postings. Each method builds its own SqlConnection
''' from My.Settings.ConnectionString and runs parameterised SQL or a stored procedure. Exceptions
''' inside the Try blocks are logged through ErrorLog.WriteMsg and the connection is closed in
''' Finally, so callers see failure only as an empty result, 0 or False. The two insert paths work
''' inside one SqlTransaction, so an account row, its address and its ledger and GL postings are
''' committed or rolled back together.
''' </summary>
Public Class suAdminDB

    ''' <summary>
    ''' Returns matching pl_acc rows, left-joined to cmp_cur for the currency symbol, as a DataTable
    ''' named "nodata". Column picks the field matched as a prefix: 0 is AccountID, 1 is AccountName
    ''' and 2 is UserName. A searchString of exactly "0" overrides Column and returns every account
    ''' with an ID above 0, whatever its IsActive flag. rptType only decides whether the BBalance
    ''' column is added.
    ''' </summary>
    Public Shared Function RecordsFind(ByVal rptType As String, ByVal Column As Integer, ByVal searchString As String, ByVal RestrictedSearch As Boolean, _
                                         ByVal ListActiveAccounts As Boolean, ByVal UserID As Integer, ByVal userS As String) As DataTable

        Dim readCommand As SqlCommand
        Dim adapter As SqlDataAdapter
        Dim tableData As DataTable
        Dim SSQL As String = ""
        Dim SQLCriteria As String

        Dim conn As SqlConnection
        Dim SQL1, topstring As String

        'AR & AP Extra
        Dim Extras As String = "" 'Ar and Ap totals

        'GL used to have a component here - changed to Ap and  Ar equiv 
        Dim GLExtras As String = ""

        ' Any rptType other than "invoices" leaves GLExtras empty, so the GLBalanceValue column is
        ' absent and callers must not expect it.
        If rptType = "invoices" Then
            GLExtras = ", BBalance as GLBalanceValue  "
        End If
        ' If Column is not 0, 1 or 2 and searchString is not "0", SQLCriteria stays empty, so the
        ' query has no WHERE or ORDER BY and returns all rows, still capped by topstring.
        SQLCriteria = ""
        If searchString = "0" Then
            SQLCriteria = " where g.AccountID  >  0 Order By g.AccountID"
        ElseIf Column = 1 Then
            ' The search text is bound as a parameter and joined to '%' inside SQL, so "Sm"
            ' matches names that start with Sm. Any % or _ typed into the text still acts as a
            ' wildcard.
            SQLCriteria = " where g.AccountName  LIKE @searchString + '%'  and g.IsActive=@IsActive  Order By g.AccountName"
        ElseIf Column = 0 Then
            ' AccountID is compared with LIKE through its text form, so "12" matches 12, 120 and
            ' 1234, ordered numerically.
            SQLCriteria = " where g.AccountID  LIKE @searchString + '%'  and g.IsActive=@IsActive Order By g.AccountID"
        ElseIf Column = 2 Then
            'UserName
            SQLCriteria = " where g.UserName LIKE @searchString + '%'  and g.IsActive=@IsActive  Order By g.UserName"

        End If

        ' The statement is assembled as Select, then topstring, the account columns, Extras
        ' (always empty here), BalanceValue, GLExtras, the currency columns and SQLCriteria. When
        ' the left join finds no currency row, CurrencySymbol falls back to
        ' dbo.str_label_gen('NF').
        topstring = ""
        If RestrictedSearch Then
            ' A restricted search returns at most the first six rows in the chosen order.
            topstring = " top 6 "
        End If

        '   Ar and Ap totals
        SQL1 = " Select " + topstring + " g.AccountID as AccountNo,g.AccountName as [Name],g.UserName " + Extras + ",g.Balance as BalanceValue" + GLExtras + ",isnull(c.CurrencySymbol,dbo.str_label_gen('NF')) as CurrencySymbol,g.CurrencyID from pl_acc g left join cmp_cur c on g.CurrencyID = c.CurrencyID" + SQLCriteria


        tableData = New DataTable("nodata")
        conn = New SqlConnection(My.Settings.ConnectionString)
        ' The connection is opened before the Try, so a failure to connect reaches the caller as
        ' an exception instead of being logged.
        conn.Open()
        adapter = New SqlDataAdapter
        readCommand = New SqlCommand(SQL1, conn)

        ' Both parameters are always added, whichever criteria were chosen; the "0" branch refers
        ' to neither of them.
        readCommand.Parameters.Add("@IsActive", SqlDbType.Bit, 50).Value = ListActiveAccounts
        ' A Nothing searchString becomes "", so with Column 0 to 2 the pattern is just '%' and
        ' every row with the requested IsActive value matches.
        readCommand.Parameters.Add("@searchString", SqlDbType.NVarChar, 100).Value = If(searchString, "")
        readCommand.CommandType = CommandType.Text
        adapter.SelectCommand = readCommand

        Try
            ' On a SQL error the message is logged and the empty or partly filled table is still
            ' returned, so callers cannot tell a failure from an empty result.
            adapter.Fill(tableData)

        Catch ex As Exception
            Dim strerr As String = "suAdminDB - Error 1"
            ErrorLog.WriteMsg(strerr, ex, False)

        Finally
            If Not conn Is Nothing Then conn.Close()
        End Try
        RecordsFind = tableData
    End Function

    ''' <summary>
    ''' Fills a DataSet from pl_attributes, one DataTable per result set. The command type stays at
    ''' its default of text, and SQL Server runs a batch that is only a procedure name as a call to
    ''' that procedure. Fill opens and closes the connection itself. On error the DataSet is
    ''' returned with whatever was filled before the failure.
    ''' </summary>
    Public Shared Function loadAttributes(ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim attributes As New DataSet()
        Dim conn As New SqlConnection(My.Settings.ConnectionString)


        Dim adapter0 As New SqlClient.SqlDataAdapter("pl_attributes", conn)
        Try

            adapter0.Fill(attributes)
        Catch ex As Exception
            Dim strerr As String = "suAdminDB , Error 3 "
            ErrorLog.WriteMsg(strerr, ex, False)

        Finally
            If Not conn Is Nothing Then conn.Close()
        End Try
        loadAttributes = attributes
    End Function


    ''' <summary>
    ''' Updates or deletes one account according to updateAction. It returns 99 on success, 1 when a
    ''' delete is refused because the balance is not zero, 2 when it is refused because orders are
    ''' loaded, and 0 when any exception occurs inside the Try. An updateAction other than "update"
    ''' or "delete" leaves the command text empty, so execution throws and 0 is returned.
    ''' </summary>
    Public Shared Function RecordUpdate(ByVal AccountID As Integer, ByVal AccountName As String, ByVal StatusID As Integer, ByVal TypeID As Integer, _
                                            ByVal Creditlimit As String, ByVal ShipMethodID As Integer, ByVal SupplierVatNo As String, _
                                          ByVal TaxCodeID As Integer, ByVal RegionID As Integer, ByVal Website As String, ByVal updateAction As String, ByVal IsActive As Boolean, ByVal UserID As Integer, ByVal userS As String) As Integer


        Dim readCommand As SqlCommand
        Dim sSQL As String = ""
        ' Starts at 99 because the update path ignores the rows-affected count, so a successful
        ' update, even one that matches no row, returns this value.
        Dim retValue As Integer = 99
        Dim conn As SqlConnection

        ' The delete batch exits early with Select 1 when Balance is not zero, or with Select 2
        ' when any pro_cur job for the account has OrderLoaded=1. Otherwise it removes su_con
        ' rows, logs a change entry for each BuildBuy job, detaches those jobs (AccountID 0,
        ' StatusID 25, ConversionRate 1), clears SupplierID on ar_lns lines with StatusID 20,
        ' deletes SourceID 2 addresses and the account, then selects 99. An unknown AccountID
        ' gives a NULL balance, so NULL <> 0 is not true and the batch runs through to 99.
        If updateAction = "update" Then
            sSQL = "pl_details_update"
        ElseIf updateAction = "delete" Then

            '1 : Account has a balance so cannot be deleted
            '2 : Account has loaded orders so cannot be deleted
            sSQL = " Declare @balance decimal(19,5)=(Select Balance from pl_acc where AccountID=@AccountID) " & _
               " if (@balance <>0 )" & _
               " Begin" & _
               " Select 1 " & _
               " Return" & _
               " End " & _
               " Declare @OC int =isnull((Select Count(JobNoID) from pro_cur where AccountID=@AccountID and OrderLoaded=1),0) " & _
               " if (@OC>0)" & _
               " Begin" & _
               " Select 2" & _
               " Return" & _
               " End " & _
               " Delete su_con where AccountID = @AccountID " & _
               " insert ar_lns_chgs(JobNoID,Remarks,LastUpdated) " & _
               " Select JobNoID,dbo.str_change_log('ACCOUNTDEL')+'-'+convert(nvarchar(50),@AccountID),getdate() from pro_cur " & _
               " where AccountID=@AccountID and BuildBuy=1 " & _
               " Update pro_cur set AccountID=0,Ackdate='',StatusID=25,OrderLoaded=0,ConversionRate=1 where AccountID=@AccountID and BuildBuy=1 " & _
               " Update ar_lns set SupplierID=0 where SupplierID=@AccountID and BuildBuy=1 and StatusID=20" & _
               " Delete add_adr where AccountID = @AccountID and SourceID=2 " & _
               " Delete pl_acc where AccountID = @AccountID " & _
               " Select 99 return"

        End If


        conn = New SqlConnection(My.Settings.ConnectionString)
        readCommand = New SqlCommand(sSQL, conn)

        ' All eleven parameters are added in both modes; the delete batch refers only to
        ' @AccountID, while the stored procedure receives them all.
        readCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        readCommand.Parameters.Add("@AccountName", SqlDbType.NVarChar, 100).Value = AccountName
        readCommand.Parameters.Add("@StatusID", SqlDbType.Int, 50).Value = StatusID
        readCommand.Parameters.Add("@TypeID", SqlDbType.Int, 50).Value = TypeID
        ' This conversion runs before the Try, so a Creditlimit that is empty or not numeric
        ' throws a format exception to the caller instead of returning 0.
        readCommand.Parameters.Add("@CreditLimit", SqlDbType.Decimal, 50).Value = Convert.ToDecimal(Creditlimit)
        readCommand.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = ShipMethodID
        readCommand.Parameters.Add("@TaxNo", SqlDbType.NVarChar, 125).Value = SupplierVatNo
        ' TaxCodeID is sent under the name @LocCodeID, the same name RecordInsert and
        ' RecordsImport use for the tax code.
        readCommand.Parameters.Add("@LocCodeID", SqlDbType.Int, 50).Value = TaxCodeID
        readCommand.Parameters.Add("@RegionID", SqlDbType.Int, 50).Value = RegionID
        readCommand.Parameters.Add("@Website", SqlDbType.NVarChar, 125).Value = Website
        readCommand.Parameters.Add("@IsActive", SqlDbType.Bit, 10).Value = IsActive
        Try
            If updateAction = "update" Then
                readCommand.CommandType = CommandType.StoredProcedure
                conn.Open()
                readCommand.ExecuteNonQuery()
            Else
                readCommand.CommandType = CommandType.Text
                conn.Open()
                ' ExecuteScalar returns the first column of the first result set: the early 1 or
                ' 2, or the final 99. Inside the batch, the ar_lns_chgs insert must run before the
                ' pro_cur update, because it finds jobs by AccountID, which the update then resets
                ' to 0.
                retValue = Convert.ToInt32(readCommand.ExecuteScalar())

            End If

        Catch ex As Exception
            ' 0 marks an exception so callers can tell it apart from the 1, 2 and 99 outcomes.
            retValue = 0
            Dim strerr As String = "suAdminDB , Error 4 "
            ErrorLog.WriteMsg(strerr, ex, False)

        Finally
            If Not conn Is Nothing Then conn.Close()

        End Try
        RecordUpdate = retValue
    End Function

    ''' <summary>
    ''' Sets the login name and password of one account and stamps LastUpdated. It returns 99 when
    ''' the statement runs and 0 when it throws. An AccountID that matches no row still returns 99,
    ''' because the affected-row count is not checked.
    ''' </summary>
    Public Shared Function RecordLoginUpdate(ByVal AccountID As Integer, ByVal UserName As String, ByVal PassWord As String, ByVal UserID As Integer, ByVal userS As String) As Integer

        Dim readCommand As SqlCommand
        Dim sSQL As String = ""
        Dim retValue As Integer = 99
        Dim conn As SqlConnection = New SqlConnection(My.Settings.ConnectionString)
        ' An empty UserName is stored as NULL instead of ''. Because NULL never equals '', an
        ' equality lookup such as RecordUserNameVerify with "" cannot match accounts whose login
        ' was cleared.
        sSQL = "Update pl_acc set UserName = case " & _
                    " when @UserName ='' then null " & _
                    " else @UserName end,aPassWord=@PassWord,LastUpdated=getdate() where AccountID=@AccountID"
        readCommand = New SqlCommand(sSQL, conn)

        readCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        readCommand.Parameters.Add("@UserName", SqlDbType.NVarChar, 100).Value = UserName
        readCommand.Parameters.Add("@Password", SqlDbType.NVarChar, 50).Value = PassWord

        readCommand.CommandType = CommandType.Text
        Try
            conn.Open()
            readCommand.ExecuteNonQuery()

        Catch ex As Exception
            retValue = 0
            Dim strerr As String = "suAdminDB , Error 4.5 "
            ErrorLog.WriteMsg(strerr, ex, False)

        Finally
            If Not conn Is Nothing Then conn.Close()

        End Try

        RecordLoginUpdate = retValue
    End Function

    ' Returns the account records with a matching user name.
    Public Shared Function RecordUserNameVerify(ByVal userName As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim readCommand As SqlCommand
        Dim adapter As SqlDataAdapter
        Dim tableData As DataTable
        Dim conn As SqlConnection
        Dim sSQL As String

        ' The match is exact equality under the database collation, not a prefix. Callers read the
        ' returned rows to see whether, and by which AccountID, a user name is already taken.
        sSQL = " Select AccountName,AccountID from pl_acc g where UserName=@userName"
        tableData = New DataTable("nodata")
        ' MinimumCapacity only reserves room for rows; an unmatched name still yields a table with
        ' zero rows.
        tableData.MinimumCapacity = 1

        conn = New SqlConnection(My.Settings.ConnectionString)
        adapter = New SqlDataAdapter()

        readCommand = New SqlCommand(sSQL, conn)

        readCommand.Parameters.Add("@userName", SqlDbType.NVarChar, 100).Value = userName
        readCommand.CommandType = CommandType.Text
        adapter.SelectCommand = readCommand

        Try
            ' On error the message is logged and the empty table is returned, which looks the same
            ' as "no account uses this name".
            adapter.Fill(tableData)
        Catch ex As Exception
            Dim strerr As String = "suAdminDB - Error 4.6"
            ErrorLog.WriteMsg(strerr, ex, False)

        Finally
            If Not conn Is Nothing Then conn.Close()


        End Try
        RecordUserNameVerify = tableData
    End Function
    ''' <summary>
    ''' Returns AccountName and AccountID of every account whose name equals accName exactly under
    ''' the database collation. An empty table means the name is unused or the query failed, which
    ''' is logged.
    ''' </summary>
    Public Shared Function RecordNameVerify(ByVal accName As String, ByVal UserID As Integer, ByVal userS As String) As DataTable


        Dim readCommand As SqlCommand
        Dim adapter As SqlDataAdapter
        Dim tableData As DataTable
        Dim conn As SqlConnection
        Dim sSQL As String

        sSQL = " Select AccountName,AccountID from pl_acc g where AccountName=@AccountName"
        tableData = New DataTable("nodata")
        ' As in RecordUserNameVerify, this only preallocates; it adds no rows.
        tableData.MinimumCapacity = 1

        conn = New SqlConnection(My.Settings.ConnectionString)
        adapter = New SqlDataAdapter()

        readCommand = New SqlCommand(sSQL, conn)

        readCommand.Parameters.Add("@AccountName", SqlDbType.NVarChar, 100).Value = accName
        readCommand.CommandType = CommandType.Text
        adapter.SelectCommand = readCommand


        Try
            adapter.Fill(tableData)
        Catch ex As Exception
            Dim strerr As String = "suAdminDB - Error 7"
            ErrorLog.WriteMsg(strerr, ex, False)
        Finally
            If Not conn Is Nothing Then conn.Close()


        End Try
        RecordNameVerify = tableData
    End Function

    ''' <summary>
    ''' Creates one account per row of dt. Rows with an AdrTypeID above 0 also get an address, and
    ''' rows with an OpeningBal above 0 get an opening-balance ledger post. All rows share one
    ''' transaction, followed by a single credit to creditorsID and a debit to EquityAccountID for
    ''' the combined base-currency total. It returns True only when everything commits; any
    ''' exception in the loop rolls back every row and returns False. Each row must supply the
    ''' columns read below, since a missing column also throws and rolls back.
    ''' </summary>
    Public Shared Function RecordsImport(ByVal dt As DataTable, ByVal addressname As String, ByVal journalno As Long, _
                         ByVal creditorsID As Integer, ByVal EquityAccountID As Integer, ByVal CopyInvoiceAddressToAll As Boolean, _
                         ByVal UserID As Integer, ByVal userS As String) As Boolean

        Dim ids As Integer

        Dim conn As SqlConnection
        Dim command0, command1, command2 As SqlCommand
        Dim trans As SqlTransaction

        Dim rowindex As Integer

        Dim LedgerAccID As Integer
        Dim openingbalcount As Integer
        Dim baseCurrencyID As Integer
        Dim currencyConversionRate As Decimal
        Dim openingAccountID As Integer
        Dim conversionFactorAmounts As Decimal

        '
        'Extract base currency details
        '
        Try
            ' The base currency is read before any connection is opened, so if this fails the
            ' method returns False without touching the database.
            baseCurrencyID = curDB.getBaseCurrencyID
        Catch ex As Exception
            Dim strerr As String = "Unable to get base currency ID"
            ErrorLog.WriteMsg(strerr, ex, False)
            Return False
        End Try

        'also need the equity  account for financing
        RecordsImport = True

        ' The result is preset to True. Opening the connection and starting the transaction happen
        ' outside the Try, so failures there propagate to the caller.
        conn = New SqlConnection(My.Settings.ConnectionString)
        conn.Open()
        trans = conn.BeginTransaction
        Try

            'Create Customer

            openingbalcount = 0
            ' conversionFactorAmounts is not reset here and starts at its Decimal default of 0; it
            ' gathers the base-currency value of every opening balance.
            currencyConversionRate = 1.0
            openingAccountID = 0

            ' An empty dt skips the loop, leaves the count and the total at 0, posts nothing to
            ' the GL, commits and returns True.
            For rowindex = 0 To dt.Rows.Count - 1

                ' pl_record_insert's scalar result is taken as the new AccountID (ids), which
                ' later links the address and the ledger post to this row.
                command0 = New SqlCommand("pl_record_insert", conn, trans)
                command0.Parameters.Add("@AccountName", SqlDbType.NVarChar, 100).Value = dt.Rows(rowindex)("AccountName")
                command0.Parameters.Add("@TypeID", SqlDbType.Int, 50).Value = dt.Rows(rowindex)("TypeID")
                command0.Parameters.Add("@CurrencyID", SqlDbType.Int, 50).Value = dt.Rows(rowindex)("CurrencyID")
                command0.Parameters.Add("@StatusID", SqlDbType.Int, 50).Value = dt.Rows(rowindex)("StatusID")
                command0.Parameters.Add("@RegionID", SqlDbType.Int, 10).Value = dt.Rows(rowindex)("RegionID")
                command0.Parameters.Add("@ShipMethodID", SqlDbType.Int, 10).Value = dt.Rows(rowindex)("ShipMethodID")
                command0.Parameters.Add("@LocCodeID", SqlDbType.Int, 10).Value = dt.Rows(rowindex)("LocCodeID")
                command0.Parameters.Add("@CreditLimit", SqlDbType.Decimal, 50).Value = dt.Rows(rowindex)("Limit")
                command0.Parameters.Add("@TaxNo", SqlDbType.NVarChar, 125).Value = ""
                command0.Parameters.Add("@Website", SqlDbType.NVarChar, 125).Value = ""
                command0.Parameters.Add("@UserName", SqlDbType.NVarChar, 100).Value = dt.Rows(rowindex)("UserName")
                command0.Parameters.Add("@Password", SqlDbType.NVarChar, 50).Value = dt.Rows(rowindex)("Password")

                command0.CommandType = CommandType.StoredProcedure

                'We are now executing SQL through a transaction...

                ids = CType(command0.ExecuteScalar, Integer)


                '
                ' Add address to the system if required
                '
                If dt.Rows(rowindex)("AdrTypeID") > 0 Then
                    ' SourceID 2 tags the address as belonging to this kind of account;
                    ' RecordUpdate's delete batch removes addresses with the same SourceID. Every
                    ' row gets the same addressname and CopyAll flag.
                    command0 = New SqlCommand("add_insert", conn, trans)
                    command0.Parameters.Add("@SourceID", SqlDbType.Int, 10).Value = 2
                    command0.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = ids
                    command0.Parameters.Add("@AddLine1", SqlDbType.NVarChar, 50).Value = dt.Rows(rowindex)("Street") 'Invoice address
                    command0.Parameters.Add("@AddLine2", SqlDbType.NVarChar, 50).Value = dt.Rows(rowindex)("Town") 'Invoice address
                    command0.Parameters.Add("@AddLine3", SqlDbType.NVarChar, 50).Value = dt.Rows(rowindex)("State") 'Invoice address
                    command0.Parameters.Add("@AddPostCode", SqlDbType.NVarChar, 50).Value = dt.Rows(rowindex)("Zip") 'Invoice address
                    command0.Parameters.Add("@AddLine4", SqlDbType.NVarChar, 50).Value = dt.Rows(rowindex)("Country") 'Invoice address
                    command0.Parameters.Add("@TelNo", SqlDbType.NVarChar, 50).Value = dt.Rows(rowindex)("Tel") 'Invoice address
                    command0.Parameters.Add("@eMail", SqlDbType.NVarChar, 100).Value = dt.Rows(rowindex)("Email") 'Invoice address
                    command0.Parameters.Add("@FaxNo", SqlDbType.NVarChar, 50).Value = ""
                    command0.Parameters.Add("@Contact", SqlDbType.NVarChar, 50).Value = dt.Rows(rowindex)("Contact") 'Invoice address

                    command0.Parameters.Add("@IsDefault", SqlDbType.Bit, 50).Value = False
                    command0.Parameters.Add("@TypeName", SqlDbType.NVarChar, 50).Value = addressname
                    command0.Parameters.Add("@TypeID", SqlDbType.Int, 50).Value = dt.Rows(rowindex)("AdrTypeID")
                    command0.Parameters.Add("@CopyAll", SqlDbType.Bit, 50).Value = CopyInvoiceAddressToAll
                    command0.CommandType = CommandType.StoredProcedure
                    command0.ExecuteNonQuery()
                End If

                If dt.Rows(rowindex)("OpeningBal") > 0 Then

                    ' openingAccountID keeps the ID of the last row with a balance; it is used
                    ' only when exactly one row had one.
                    openingbalcount = openingbalcount + 1
                    openingAccountID = ids

                    'Get currency conversion factor
                    If dt.Rows(rowindex)("CurrencyID") <> baseCurrencyID Then
                        ' A non-base currency takes its rate from curDB, while the base currency
                        ' uses 1. The rate is set on every balance row, so no rate carries over
                        ' from the previous row.
                        currencyConversionRate = curDB.getCurrencyConversionRate(dt.Rows(rowindex)("CurrencyID"))
                    Else
                        currencyConversionRate = 1.0
                    End If

                    'store off conversion amount to transfer to capital a/c
                    conversionFactorAmounts += dt.Rows(rowindex)("OpeningBal") / currencyConversionRate

                    ' Each balance is added to the total after dividing by the rate: a row of 150
                    ' at rate 1.5 adds 100, and a base row of 200 adds 200, giving 300.
                    ' pl_ledgerPost then credits the account with @Amount in its own currency and
                    ' @AmountB in base currency.
                    command1 = New SqlCommand("pl_ledgerPost", conn, trans)
                    command1.Parameters.Add("@DateRaised", SqlDbType.DateTime2, 50).Value = Now
                    command1.Parameters.Add("@AccountID", SqlDbType.Int).Value = ids
                    command1.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = "Opening Balance"
                    command1.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = dt.Rows(rowindex)("OpeningBal")
                    'conversion at this point
                    command1.Parameters.Add("@AmountB", SqlDbType.Decimal, 50).Value = CDec(dt.Rows(rowindex)("OpeningBal")) / currencyConversionRate

                    command1.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Credit"
                    command1.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = journalno 'New Number 
                    command1.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = Enum2.glTrnTypes.OpeningBal
                    command1.Parameters.Add("@rValue", SqlDbType.Decimal, 50).Value = 0
                    command1.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = currencyConversionRate

                    command1.CommandType = CommandType.StoredProcedure
                    command1.ExecuteNonQuery()

                End If

            Next

            ' For three balance rows the reference reads "Opening balances (3)".
            Dim reference As String = "Opening balances" + " (" + openingbalcount.ToString + ")"

            ' With several balance rows (or none), LedgerAccID stays 0 because the GL pair covers
            ' many accounts. With exactly one, it points at that account and the reference drops
            ' the count.
            LedgerAccID = 0
            '
            ' If only 1 opening balance record then use the account and put name in the journal
            '
            If openingbalcount = 1 Then
                LedgerAccID = openingAccountID
                reference = "Opening balance"
            End If

            '
            'Post conversion amounts to capital etc...
            '
            If conversionFactorAmounts > 0 Then

                'Post to the creditors a/c
                command2 = New SqlCommand("gl_post_insert", conn, trans)
                ' The two gl_post_insert calls form a balanced pair: the combined total is
                ' credited to creditorsID and the same amount debited to EquityAccountID, under
                ' one journal number and ledger 2. Both are skipped when no row had a positive
                ' opening balance.
                command2.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = creditorsID
                command2.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = conversionFactorAmounts
                command2.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Credit"
                command2.Parameters.Add("@JournalNo", SqlDbType.BigInt, 50).Value = journalno 'New Number 
                command2.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = reference
                command2.Parameters.Add("@DatePosted", SqlDbType.DateTime2, 50).Value = Now
                command2.Parameters.Add("@Ledger", SqlDbType.Int, 50).Value = 2
                command2.Parameters.Add("@LedgerAccID", SqlDbType.Int, 50).Value = LedgerAccID
                command2.Parameters.Add("@Posted", SqlDbType.Bit, 50).Value = True
                command2.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = Enum2.glTrnTypes.OpeningBal

                command2.CommandType = CommandType.StoredProcedure
                command2.ExecuteNonQuery()

                command2 = New SqlCommand("gl_post_insert", conn, trans)
                command2.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = EquityAccountID
                command2.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = conversionFactorAmounts
                command2.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Debit"
                command2.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = journalno 'New Number 
                command2.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = reference
                command2.Parameters.Add("@DatePosted", SqlDbType.DateTime2, 50).Value = Now
                command2.Parameters.Add("@Ledger", SqlDbType.Int, 50).Value = 2
                command2.Parameters.Add("@LedgerAccID", SqlDbType.Int, 50).Value = LedgerAccID
                command2.Parameters.Add("@Posted", SqlDbType.Bit, 50).Value = True
                command2.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = Enum2.glTrnTypes.OpeningBal

                command2.CommandType = CommandType.StoredProcedure
                command2.ExecuteNonQuery()


            End If



            ' Commit happens only after every row and both GL postings have succeeded, so a
            ' partial import never persists.
            trans.Commit()

        Catch ex As Exception
            ' The True preset is overwritten here, and the rollback discards every account,
            ' address and posting made so far in this call.
            RecordsImport = False

            trans.Rollback()
            Dim strerr As String = "suAdminDB - Error 8"
            ErrorLog.WriteMsg(strerr, ex, False)

        Finally

            If Not conn Is Nothing Then conn.Close()

        End Try


    End Function

    ''' <summary>
    ''' Creates a single account and, when OpeningBalance is above 0, posts it to the account ledger
    ''' and as a creditors/equity GL pair, all in one transaction. It returns the new AccountID, or
    ''' 0 after an exception and rollback. The rate is fetched for every currency, base included,
    ''' and all GL amounts are OpeningBalance divided by it. For example, 500 at rate 2 gives a
    ''' ledger Amount of 500 with AmountB 250, then a credit and a debit of 250 each.
    ''' </summary>
    Public Shared Function RecordInsert(ByVal Name As String, ByVal TypeID As Integer, ByVal CurrencyID As Integer, ByVal StatusID As Integer, ByVal RegionID As Integer, _
                                            ByVal ShipMethodID As Integer, ByVal TaxCodeID As Integer, ByVal creditlimit As Decimal, _
                                            ByVal taxno As String, ByVal journalno As Long, ByVal CreditorsID As Integer, ByVal EquityAccountID As Integer, ByVal OpeningBalance As Decimal, ByVal website As String, _
                                            ByVal UserName As String, ByVal PassWord As String, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim insertedID As Integer

        Dim conn As New SqlConnection(My.Settings.ConnectionString)
        Dim command0, command1, command2 As SqlCommand
        Dim trans As SqlTransaction

        Dim currencyConversionRate As Decimal

        Dim reportingEntity As String

        ' Opening the connection and starting the transaction sit outside the Try, so failures
        ' there reach the caller instead of returning 0.
        conn.Open()
        trans = conn.BeginTransaction
        Try

            'Create Customer
            command0 = New SqlCommand("pl_record_insert", conn, trans)
            command0.Parameters.Add("@AccountName", SqlDbType.NVarChar, 100).Value = Name
            command0.Parameters.Add("@TypeID", SqlDbType.Int, 50).Value = TypeID
            command0.Parameters.Add("@CurrencyID", SqlDbType.Int, 50).Value = CurrencyID
            command0.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = ShipMethodID
            command0.Parameters.Add("@StatusID", SqlDbType.Int, 50).Value = StatusID
            command0.Parameters.Add("@LocCodeID", SqlDbType.Decimal, 50).Value = TaxCodeID
            command0.Parameters.Add("@RegionID", SqlDbType.Decimal, 50).Value = RegionID
            command0.Parameters.Add("@CreditLimit", SqlDbType.Decimal, 50).Value = creditlimit
            command0.Parameters.Add("@TaxNo", SqlDbType.NVarChar, 125).Value = taxno
            command0.Parameters.Add("@Website", SqlDbType.NVarChar, 125).Value = website
            command0.Parameters.Add("@UserName", SqlDbType.NVarChar, 50).Value = UserName
            command0.Parameters.Add("@Password", SqlDbType.NVarChar, 50).Value = PassWord

            command0.CommandType = CommandType.StoredProcedure
            ' If the procedure returns no row, the result converts to 0, so the balance postings
            ' are skipped and 0 is returned even though the transaction still commits.
            insertedID = Convert.ToInt32(command0.ExecuteScalar())

            'Main bit follows..

            If OpeningBalance > 0 And insertedID > 0 Then
                '
                'Get currency conversion factor
                '
                currencyConversionRate = curDB.getCurrencyConversionRate(CurrencyID)


                command1 = New SqlCommand("pl_ledgerPost", conn, trans)
                command1.Parameters.Add("@DateRaised", SqlDbType.DateTime2, 50).Value = Now
                command1.Parameters.Add("@AccountID", SqlDbType.Int).Value = insertedID
                command1.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = "Opening Balance"
                command1.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = OpeningBalance
                command1.Parameters.Add("@AmountB", SqlDbType.Decimal, 50).Value = OpeningBalance / currencyConversionRate
                command1.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Credit"
                command1.Parameters.Add("@JournalNo", SqlDbType.BigInt, 50).Value = journalno 'New Number 
                command1.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = Enum2.glTrnTypes.OpeningBal
                command1.Parameters.Add("@rValue", SqlDbType.Decimal, 50).Value = 0
                command1.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = currencyConversionRate
                command1.CommandType = CommandType.StoredProcedure
                command1.ExecuteNonQuery()

                ' Unlike RecordsImport, both GL postings always carry the new account as
                ' LedgerAccID and the singular reference, because only one account is involved.
                reportingEntity = "Opening balance"

                'Post to the creditors acc.
                command2 = New SqlCommand("gl_post_insert", conn, trans)
                ' Credits creditors with the base-currency value; the equity debit below uses the
                ' same amount so the journal balances.
                command2.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = CreditorsID
                command2.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = OpeningBalance / currencyConversionRate
                command2.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Credit"
                command2.Parameters.Add("@JournalNo", SqlDbType.BigInt, 50).Value = journalno 'New Number 
                command2.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = reportingEntity
                command2.Parameters.Add("@DatePosted", SqlDbType.DateTime2, 50).Value = Now
                command2.Parameters.Add("@Ledger", SqlDbType.Int, 50).Value = 2
                command2.Parameters.Add("@LedgerAccID", SqlDbType.Int, 50).Value = insertedID
                command2.Parameters.Add("@Posted", SqlDbType.Bit, 50).Value = True
                command2.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = Enum2.glTrnTypes.OpeningBal

                command2.CommandType = CommandType.StoredProcedure
                command2.ExecuteNonQuery()

                'And on to the capital

                command2 = New SqlCommand("gl_post_insert", conn, trans)
                command2.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = EquityAccountID
                command2.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = OpeningBalance / currencyConversionRate
                command2.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Debit"
                command2.Parameters.Add("@JournalNo", SqlDbType.BigInt, 50).Value = journalno 'New Number 
                command2.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = reportingEntity
                command2.Parameters.Add("@DatePosted", SqlDbType.DateTime2, 50).Value = Now
                command2.Parameters.Add("@Ledger", SqlDbType.Int, 50).Value = 2
                command2.Parameters.Add("@LedgerAccID", SqlDbType.Int, 50).Value = insertedID
                command2.Parameters.Add("@Posted", SqlDbType.Bit, 50).Value = True
                command2.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = Enum2.glTrnTypes.OpeningBal

                command2.CommandType = CommandType.StoredProcedure
                command2.ExecuteNonQuery()

            End If


            ' Commit only after the account row and any postings have all succeeded.
            trans.Commit()

        Catch ex As Exception

            ' Resetting to 0 tells the caller nothing was created, since the rollback discards the
            ' account row inserted above.
            insertedID = 0
            trans.Rollback()
            Dim strerr As String = "suAdminDB , Error 9 "
            ErrorLog.WriteMsg(strerr, ex, False)

        Finally
            If Not conn Is Nothing Then conn.Close()

        End Try

        RecordInsert = insertedID
    End Function

End Class
