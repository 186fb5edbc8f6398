Imports System.Data.SqlClient

''' <summary>
''' Groups shared data-access functions for customer accounts and their price contracts. Each call
''' creates its own SqlConnection from My.Settings.connectionString and runs one stored procedure or
''' parameterized statement; the two insert paths run several inside one transaction. On an
''' exception it writes "cuAdminDB - Error N" through ErrorLog.WriteMsg and returns a fallback value
''' instead of rethrowing, so callers must check the returned table, count or flag. The number in
''' each message identifies which function failed.
''' </summary>
Public Class cuAdminDB
    Public Shared Function attributes(ByVal CountAssociations As Boolean) As DataSet
        Dim db As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim da As New SqlDataAdapter
        Dim cmd As SqlCommand
        Dim cuTable As New DataSet

        cmd = New SqlCommand("cu_attributes_load", db)

        ' The size argument has no effect for fixed-length types such as Bit and Int, here and in
        ' the other functions of this class.
        cmd.Parameters.Add("@Count", SqlDbType.Bit, 50).Value = CountAssociations
        cmd.CommandType = CommandType.StoredProcedure

        da.SelectCommand = cmd

        Try
            da.Fill(cuTable)
        Catch ex As Exception
            Dim msg As String = "cuAdminDB - Error 1"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            ' Close sits in Finally so the connection is released on both the success and the
            ' error path; closing an already closed connection does nothing.
            If db IsNot Nothing Then db.Close()
        End Try

        Return cuTable
    End Function

    ''' <summary>
    ''' Writes the editable account fields to cu_details_update. The result is 99 when the procedure
    ''' runs without an exception and 0 when it throws. The row count from ExecuteNonQuery is not
    ''' read, so 99 also comes back when no account has this AccountID. CreditLimit and Discount
    ''' arrive as text and are converted before the Try, so text that cannot be parsed raises a
    ''' FormatException to the caller instead of being logged.
    ''' </summary>
    Public Shared Function RecordUpdate(ByVal AccountID As Integer, ByVal AccountName As String,
                                        ByVal PriceTypeID As Integer,
                                        ByVal CustomerStatusID As Integer, ByVal RegionID As Integer,
                                        ByVal CreditLimit As String, ByVal ShipMethodID As Integer,
                                        ByVal TaxNo As String, ByVal TaxCodeID As Integer, ByVal Discount As String,
                                        ByVal Website As String, ByVal IsActive As Boolean, ByVal UserID As Integer, ByVal userS As String) As Integer
        ' 99 is the success marker this class returns from its update and delete functions; 0
        ' signals that an exception was caught.
        Dim RowsAffected As Integer = 99
        Dim db As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim cmd As SqlCommand

        cmd = New SqlCommand("cu_details_update", db)

        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        cmd.Parameters.Add("@AccountName", SqlDbType.NVarChar, 100).Value = AccountName
        cmd.Parameters.Add("@PriceTypeID", SqlDbType.Int, 50).Value = PriceTypeID
        ' The parameter is typed TinyInt, so the status ID must lie between 0 and 255 even though
        ' it is passed as an Integer.
        cmd.Parameters.Add("@StatusID", SqlDbType.TinyInt, 50).Value = CustomerStatusID
        cmd.Parameters.Add("@RegionID", SqlDbType.Int, 50).Value = RegionID
        ' Convert.ToDecimal parses the text with the current culture's separators, and a Nothing
        ' string becomes 0.
        cmd.Parameters.Add("@CreditLimit", SqlDbType.Decimal, 50).Value = Convert.ToDecimal(CreditLimit)
        cmd.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = ShipMethodID
        cmd.Parameters.Add("@TaxNo", SqlDbType.NVarChar, 125).Value = TaxNo
        ' The tax code is sent under the procedure's @LocCodeID name, the same name RecordInsert
        ' and RecordsImport use for it.
        cmd.Parameters.Add("@LocCodeID", SqlDbType.Int, 50).Value = TaxCodeID
        cmd.Parameters.Add("@Discount", SqlDbType.Decimal, 50).Value = Convert.ToDecimal(Discount)
        cmd.Parameters.Add("@Website", SqlDbType.NVarChar, 125).Value = Website
        cmd.Parameters.Add("@IsActive", SqlDbType.Bit, 10).Value = IsActive

        cmd.CommandType = CommandType.StoredProcedure

        Try
            db.Open()
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            ' Any failure from Open or ExecuteNonQuery lands here, so the caller sees only 0 and
            ' the details go to the error log.
            RowsAffected = 0
            Dim msg As String = "cuAdminDB - Error 2"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If db IsNot Nothing Then db.Close()
        End Try

        Return RowsAffected
    End Function

    ''' <summary>
    ''' Sets the login name and password of an account with inline SQL on sl_acc. The CASE
    ''' expression stores an empty UserName as NULL, so "" clears the login name while "abc" is
    ''' stored as given. The password is written as passed, and LastUpdated takes the server's
    ''' getdate(). Returns 99 when the statement runs and 0 when it throws; as in RecordUpdate, a
    ''' nonexistent AccountID still yields 99 because the affected-row count is not read.
    ''' </summary>
    Public Shared Function RecordLoginUpdate(ByVal AccountID As Integer, ByVal UserName As String, ByVal PassWord As String, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim RowsAffected As Integer = 99
        Dim db As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim cmd As SqlCommand

        cmd = New SqlCommand("Update sl_acc set UserName = case " _
                             & " when @UserName ='' then null " _
                             & " else @UserName end,aPassWord=@PassWord,LastUpdated=getdate() where AccountID=@AccountID", db)

        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        cmd.Parameters.Add("@UserName", SqlDbType.NVarChar, 100).Value = UserName
        cmd.Parameters.Add("@Password", SqlDbType.NVarChar, 50).Value = PassWord

        cmd.CommandType = CommandType.Text

        Try
            db.Open()
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            RowsAffected = 0
            Dim msg As String = "cuAdminDB - Error 2.5"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If db IsNot Nothing Then db.Close()
        End Try

        Return RowsAffected
    End Function

    ''' <summary>
    ''' Runs cu_record_delete and returns the first column of its first row as an Integer, so the
    ''' meaning of a nonzero result is set by the procedure. If the procedure selects nothing,
    ''' ExecuteScalar returns Nothing and Convert.ToInt32 turns it into 0. A DBNull value throws
    ''' InvalidCastException, which is caught, logged and also gives 0. A 0 result therefore covers
    ''' a procedure that reports zero, one that returns no row, and a failure.
    ''' </summary>
    Public Shared Function RecordDelete(ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim RowsAffected As Integer = 99
        Dim db As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim cmd As SqlCommand

        cmd = New SqlCommand("cu_record_delete", db)

        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID

        cmd.CommandType = CommandType.StoredProcedure

        Try
            db.Open()
            RowsAffected = Convert.ToInt32(cmd.ExecuteScalar)

        Catch ex As Exception
            RowsAffected = 0
            Dim msg As String = "cuAdminDB - Error 3"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If db IsNot Nothing Then db.Close()
        End Try

        Return RowsAffected
    End Function

    ''' <summary>
    ''' Builds a lookup query over sl_acc with each account's currency symbol and returns it as a
    ''' DataTable named "nodata", which is empty if the query fails. rptType adds one extra column:
    ''' "orderlines" adds Lines, the count of oe_lns rows for the account (0 when none), and
    ''' "invoices" adds BBalance as GLBalanceValue. Any other value adds neither. RestrictedSearch
    ''' caps the result at six rows through TOP 6. Only fixed SQL fragments are concatenated; the
    ''' search text and the active flag travel as parameters.
    ''' </summary>
    Public Shared Function RecordsFind(ByVal rptType As String, ByVal Column As Integer, ByVal searchString As String, ByVal RestrictedSearch As Boolean, ByVal ListActiveAccounts As Boolean, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim SQL As String
        Dim whereString As String = ""
        Dim AddStr As String = ""
        Dim addstr1 As String = ""
        If rptType = "orderlines" Then
            AddStr = ", isnull((Select count(oe.WorkOrderID) from oe_lns oe where oe.AccountID=g.AccountID),0) as Lines"
        ElseIf rptType = "invoices" Then
            addstr1 = ", BBalance as GLBalanceValue  "
        End If
        ' A search string of "0" lists every account with AccountID above zero in ID order and
        ' ignores both Column and ListActiveAccounts. Otherwise Column picks a prefix match: 0 on
        ' AccountID, 1 on AccountName and 2 on UserName, each limited to accounts whose IsActive
        ' equals ListActiveAccounts. Any other Column value leaves whereString empty, so the query
        ' returns all accounts, active or not, without ORDER BY. Example: Column 1 with "Ac" and
        ' True returns active accounts whose names start with "Ac", sorted by name.
        If searchString = "0" Then
            whereString = " where g.AccountID  >  0 Order By g.AccountID"
        Else
            If Column = 1 Then
                whereString = " where g.AccountName LIKE @searchString + '%'  and g.IsActive=@IsActive Order By g.AccountName"
            ElseIf Column = 0 Then
                ' LIKE on the integer AccountID makes SQL Server compare its text form, so a
                ' search for "12" matches accounts 12, 120 and 1250. On every column, a % or _
                ' inside the search text still acts as a LIKE wildcard.
                whereString = " where g.AccountID  LIKE @searchString + '%'  and g.IsActive=@IsActive Order By g.AccountID  "
            ElseIf Column = 2 Then
                whereString = " where g.UserName LIKE @searchString + '%'  and g.IsActive=@IsActive Order By g.UserName  "
            End If

        End If

        Dim TopNumber As String = ""

        If RestrictedSearch = True Then TopNumber = " top 6 "

        ' The currency comes through a LEFT JOIN to cmp_cur, so accounts with no matching currency
        ' row still appear, with CurrencySymbol taken from dbo.str_label_gen('NF') instead.
        SQL = " Select " & TopNumber & " g.AccountID as AccountNo,g.AccountName as [Name],g.UserName " &
            AddStr & ",g.Balance as BalanceValue" & addstr1 &
        ",isnull(c.CurrencySymbol,dbo.str_label_gen('NF')) as CurrencySymbol,g.CurrencyID from sl_acc g left join cmp_cur c on g.CurrencyID = c.CurrencyID" _
        & whereString

        Dim cuTable As DataTable = New DataTable("nodata")
        Dim db As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim da As New SqlDataAdapter
        Dim cmd As SqlCommand

        cmd = New SqlCommand(SQL, db)

        ' Both parameters are always added, even for the "0" search whose WHERE clause uses
        ' neither; SQL Server accepts declared parameters that the text does not reference.
        cmd.Parameters.Add("@IsActive", SqlDbType.Bit, 50).Value = ListActiveAccounts
        ' Nothing is replaced with "", so LIKE '' + '%' matches every non-null value of the chosen
        ' column. A Nothing search string also fails the "0" test above, because VB compares
        ' Nothing as "".
        cmd.Parameters.Add("@searchString", SqlDbType.NVarChar, 4000).Value = If(searchString, "")
        cmd.CommandType = CommandType.Text

        da.SelectCommand = cmd

        Try
            da.Fill(cuTable)

        Catch ex As Exception
            Dim msg As String = "cuAdminDB - Error 4"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If db IsNot Nothing Then db.Close()
        End Try

        Return cuTable
    End Function


    ''' <summary>
    ''' Looks up accounts whose AccountName equals accName exactly and returns AccountID,
    ''' AccountName and UserName, so a caller can detect a name already in use. Case handling
    ''' follows the column's collation. No rows means no account has that name; a failed query is
    ''' logged and also returns the empty table.
    ''' </summary>
    Public Shared Function VerifyRecordName(ByVal accName As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim SQL As String = "Select AccountID,AccountName,UserName from sl_acc where AccountName=@AccountName"
        Dim cuTable As DataTable = New DataTable("nodata")

        ' MinimumCapacity only reserves room for one row and adds none, so Rows.Count stays 0 when
        ' nothing matches.
        cuTable.MinimumCapacity = 1

        Dim db As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim da As New SqlDataAdapter
        Dim cmd As SqlCommand

        cmd = New SqlCommand(SQL, db)

        cmd.Parameters.Add("@AccountName", SqlDbType.NVarChar, 100).Value = accName
        cmd.CommandType = CommandType.Text

        da.SelectCommand = cmd

        Try
            da.Fill(cuTable)

        Catch ex As Exception
            Dim msg As String = "cuAdminDB - Error 6"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If db IsNot Nothing Then db.Close()
        End Try

        Return cuTable
    End Function
    ''' <summary>
    ''' Finds accounts whose UserName equals userName and returns their name and ID, for checking
    ''' whether a login name is already taken. RecordLoginUpdate stores an empty name as NULL, and
    ''' NULL never equals '', so a search for "" does not find those accounts. Failures are logged
    ''' and return the empty "nodata" table.
    ''' </summary>
    Public Shared Function RecordUserNameVerify(ByVal userName As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim SQL As String = " Select AccountName,AccountID from sl_acc where UserName=@userName"
        Dim cuTable As DataTable = New DataTable("nodata")

        cuTable.MinimumCapacity = 1

        Dim db As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim da As New SqlDataAdapter
        Dim cmd As SqlCommand

        cmd = New SqlCommand(SQL, db)

        cmd.Parameters.Add("@userName", SqlDbType.NVarChar, 100).Value = userName
        cmd.CommandType = CommandType.Text

        da.SelectCommand = cmd

        Try
            da.Fill(cuTable)

        Catch ex As Exception
            Dim msg As String = "cuAdminDB - Error 6.5"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If db IsNot Nothing Then db.Close()
        End Try

        Return cuTable
    End Function

    ''' <summary>
    ''' Imports every row of dt as a new customer account inside a single transaction. For each row
    ''' it inserts the account, then optionally an account address, a ship-to address and an opening
    ''' balance on the account's ledger. After the loop, one debit to the debtors control account
    ''' and one matching credit to the equity account cover all opening balances together. Any
    ''' exception, including a missing column or a failed procedure, rolls back every row and
    ''' returns False; True means the commit completed.
    ''' </summary>
    Public Shared Function RecordsImport(ByVal dt As DataTable, ByVal addressnameaccounts As String, ByVal addressnameshipto As String, ByVal journalno As Long, ByVal debitorsID As Integer, ByVal EquityAccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As Boolean
        Dim result As Boolean
        Dim basecurID As Integer
        Dim convRate As Decimal
        ' The base currency ID is read before any connection is opened; if that lookup throws, the
        ' error is logged and False is returned with nothing written.
        Try
            basecurID = curDB.getBaseCurrencyID
        Catch ex As Exception
            Dim msg As String = "Unable to get base currency ID"
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try
        result = True
        Dim db As SqlConnection = New SqlConnection(My.Settings.connectionString)
        ' Open and BeginTransaction sit outside the Try, so a connection failure here propagates
        ' to the caller instead of returning False.
        db.Open()
        'import the customers in a transaction so that error will result in rollback of the transaction without salvaging 
        Dim trans As SqlTransaction = db.BeginTransaction()
        Dim cmd As SqlCommand
        Dim stmt As String
        Dim custID As Integer
        Dim addressaccounts As SqlCommand
        Dim addressshipto As SqlCommand
        Dim OpeningBal As SqlCommand
        Dim counter As Integer
        Dim totalAccDebits As Decimal
        Dim ControlAccountID As Integer
        Dim BalanceAccountID As Integer
        Dim ControlAccountPost As SqlCommand
        Dim ControlAccountPostEquity As SqlCommand
        Dim LedgerReference As String

        Try
            ' totalAccDebits starts at 0 as a Decimal local and accumulates base-currency amounts
            ' across all rows; counter counts the rows that carry a balance.
            convRate = 1

            counter = 0
            ' Each row must carry AccountName, TypeID, CurrencyID, StatusID, RegionID,
            ' ShipMethodID, LocCodeID, Limit, TaxNo, UserName, Password, AdrTypeID, AdrShipTypeID
            ' and OpeningBal. It also needs the address or ship-to columns when the matching type
            ' ID is above zero. An empty table inserts nothing, posts nothing and commits,
            ' returning True.
            For x As Integer = 0 To dt.Rows.Count - 1
                cmd = New SqlCommand("cu_record_insert", db, trans)
                cmd.Parameters.Add("@AccountName", SqlDbType.NVarChar, 100).Value = dt.Rows(x)("AccountName")
                cmd.Parameters.Add("@TypeID", SqlDbType.Int, 50).Value = dt.Rows(x)("TypeID")
                cmd.Parameters.Add("@CurrencyID", SqlDbType.Int, 50).Value = dt.Rows(x)("CurrencyID")
                cmd.Parameters.Add("@StatusID", SqlDbType.TinyInt, 50).Value = dt.Rows(x)("StatusID")
                cmd.Parameters.Add("@RegionID", SqlDbType.Int, 50).Value = dt.Rows(x)("RegionID")
                cmd.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = dt.Rows(x)("ShipMethodID")
                cmd.Parameters.Add("@LocCodeID", SqlDbType.Int, 50).Value = dt.Rows(x)("LocCodeID")
                cmd.Parameters.Add("@CreditLimit", SqlDbType.Decimal, 50).Value = dt.Rows(x)("Limit")
                cmd.Parameters.Add("@TaxNo", SqlDbType.NVarChar, 125).Value = dt.Rows(x)("TaxNo")
                cmd.Parameters.Add("@Website", SqlDbType.NVarChar, 125).Value = ""
                cmd.Parameters.Add("@UserName", SqlDbType.NVarChar, 100).Value = dt.Rows(x)("UserName")
                cmd.Parameters.Add("@Password", SqlDbType.NVarChar, 50).Value = dt.Rows(x)("Password")
                cmd.CommandType = CommandType.StoredProcedure
                ' cu_record_insert returns the new AccountID as its scalar, and that ID feeds the
                ' address and ledger calls below. Every command on this connection is given trans,
                ' because SqlClient refuses to execute a command without it while a local
                ' transaction is pending.
                custID = cmd.ExecuteScalar()

                ' An AdrTypeID of zero or less skips the account address. Above zero, the row's
                ' address columns go to add_insert as the default address of that type, labelled
                ' with addressnameaccounts.
                If dt.Rows(x)("AdrTypeID") > 0 Then
                    ' addressaccounts
                    stmt = "add_insert"
                    addressaccounts = New SqlCommand(stmt, db, trans)

                    addressaccounts.Parameters.Add("@SourceID", SqlDbType.Int, 10).Value = 3
                    addressaccounts.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = custID
                    addressaccounts.Parameters.Add("@AddLine1", SqlDbType.NVarChar, 50).Value = dt.Rows(x)("Street")
                    addressaccounts.Parameters.Add("@AddLine2", SqlDbType.NVarChar, 50).Value = dt.Rows(x)("Town")
                    addressaccounts.Parameters.Add("@AddLine3", SqlDbType.NVarChar, 50).Value = dt.Rows(x)("State")
                    addressaccounts.Parameters.Add("@AddPostCode", SqlDbType.NVarChar, 50).Value = dt.Rows(x)("Zip")
                    addressaccounts.Parameters.Add("@AddLine4", SqlDbType.NVarChar, 50).Value = dt.Rows(x)("Country")
                    addressaccounts.Parameters.Add("@TelNo", SqlDbType.NVarChar, 50).Value = dt.Rows(x)("Tel")
                    addressaccounts.Parameters.Add("@eMail", SqlDbType.NVarChar, 100).Value = dt.Rows(x)("Email")
                    'no fax
                    addressaccounts.Parameters.Add("@FaxNo", SqlDbType.NVarChar, 50).Value = ""
                    addressaccounts.Parameters.Add("@Contact", SqlDbType.NVarChar, 50).Value = dt.Rows(x)("Contact")
                    addressaccounts.Parameters.Add("@IsDefault", SqlDbType.Bit, 50).Value = True
                    addressaccounts.Parameters.Add("@TypeName", SqlDbType.NVarChar, 50).Value = addressnameaccounts
                    addressaccounts.Parameters.Add("@TypeID", SqlDbType.Int, 50).Value = dt.Rows(x)("AdrTypeID")
                    addressaccounts.Parameters.Add("@CopyAll", SqlDbType.Bit, 50).Value = False
                    addressaccounts.CommandType = CommandType.StoredProcedure
                    addressaccounts.ExecuteNonQuery()
                End If

                ' The ship-to address follows the same pattern, using the ShipTo columns,
                ' AdrShipTypeID and the addressnameshipto label; fax is sent empty for both
                ' addresses.
                If dt.Rows(x)("AdrShipTypeID") > 0 Then
                    'addressshipto
                    addressshipto = New SqlCommand("add_insert", db, trans)

                    addressshipto.Parameters.Add("@SourceID", SqlDbType.Int, 10).Value = 3
                    addressshipto.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = custID
                    addressshipto.Parameters.Add("@AddLine1", SqlDbType.NVarChar, 50).Value = dt.Rows(x)("ShipToStreet")
                    addressshipto.Parameters.Add("@AddLine2", SqlDbType.NVarChar, 50).Value = dt.Rows(x)("ShipToTown")
                    addressshipto.Parameters.Add("@AddLine3", SqlDbType.NVarChar, 50).Value = dt.Rows(x)("ShipToState")
                    addressshipto.Parameters.Add("@AddPostCode", SqlDbType.NVarChar, 50).Value = dt.Rows(x)("ShipToZip")
                    addressshipto.Parameters.Add("@AddLine4", SqlDbType.NVarChar, 50).Value = dt.Rows(x)("ShipToCountry")
                    addressshipto.Parameters.Add("@TelNo", SqlDbType.NVarChar, 50).Value = dt.Rows(x)("ShipToTel")
                    addressshipto.Parameters.Add("@eMail", SqlDbType.NVarChar, 100).Value = dt.Rows(x)("ShipToEmail")
                    'no fax
                    addressshipto.Parameters.Add("@FaxNo", SqlDbType.NVarChar, 50).Value = ""
                    addressshipto.Parameters.Add("@Contact", SqlDbType.NVarChar, 50).Value = dt.Rows(x)("ShipToContact")
                    addressshipto.Parameters.Add("@IsDefault", SqlDbType.Bit, 50).Value = True
                    addressshipto.Parameters.Add("@TypeName", SqlDbType.NVarChar, 50).Value = addressnameshipto
                    addressshipto.Parameters.Add("@TypeID", SqlDbType.Int, 50).Value = dt.Rows(x)("AdrShipTypeID")
                    addressshipto.Parameters.Add("@CopyAll", SqlDbType.Bit, 50).Value = False
                    addressshipto.CommandType = CommandType.StoredProcedure
                    addressshipto.ExecuteNonQuery()
                End If

                ' Only positive opening balances are posted. BalanceAccountID keeps the ID of the
                ' last such account, for the single-balance case after the loop.
                If dt.Rows(x)("OpeningBal") > 0 Then
                    counter = counter + 1
                    BalanceAccountID = custID
                    ' set opening balance if any
                    If dt.Rows(x)("CurrencyID") <> basecurID Then
                        convRate = curDB.getCurrencyConversionRate(dt.Rows(x)("CurrencyID"))
                    Else
                        convRate = 1
                    End If

                    totalAccDebits = totalAccDebits + (dt.Rows(x)("OpeningBal") / convRate)
                    OpeningBal = New SqlCommand("sl_ledgerPost", db, trans)

                    ' The account ledger entry is a Debit dated now, referenced "Opening Balance",
                    ' posted under the caller's journal number and the OpeningBal transaction
                    ' type, with the rate stored alongside.
                    OpeningBal.Parameters.Add("@DateRaised", SqlDbType.DateTime2, 50).Value = Now
                    OpeningBal.Parameters.Add("@AccountID", SqlDbType.Int).Value = custID
                    OpeningBal.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = "Opening Balance"
                    OpeningBal.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = dt.Rows(x)("OpeningBal")
                    OpeningBal.Parameters.Add("@AmountB", SqlDbType.Decimal, 50).Value = CDec(dt.Rows(x)("OpeningBal")) / convRate
                    OpeningBal.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Debit"
                    OpeningBal.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = journalno
                    OpeningBal.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = Enum2.glTrnTypes.OpeningBal
                    OpeningBal.Parameters.Add("@rValue", SqlDbType.Decimal, 50).Value = 0
                    OpeningBal.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = convRate
                    OpeningBal.CommandType = CommandType.StoredProcedure
                    OpeningBal.ExecuteNonQuery()
                End If

            Next

            'also post to the sales ledger control account, and to the balance account
            'but only if the results is have any opening balances
            LedgerReference = "Opening balances (" & counter.ToString & ")"
            ' When several accounts had balances, the summary postings carry LedgerAccID 0 and the
            ' reference "Opening balances (N)". When exactly one did, they point at that account
            ' and read "Opening balance". Example: three balances give "Opening balances (3)" with
            ' 0, while one balance gives its AccountID.
            ControlAccountID = 0 'this is a record ID for the opening balance where posting to balance acc if only one opening BAL
            If counter = 1 Then
                ControlAccountID = BalanceAccountID
                LedgerReference = "Opening balance"
            End If
            ' The debtors control debit and the equity credit both use totalAccDebits in base
            ' currency, so the journal balances. With no positive balances the total stays 0 and
            ' neither posting is made.
            If totalAccDebits > 0 Then
                ControlAccountPost = New SqlCommand("gl_post_insert", db, trans)

                ControlAccountPost.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = debitorsID
                ControlAccountPost.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = totalAccDebits
                ControlAccountPost.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Debit"
                ControlAccountPost.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = journalno
                ControlAccountPost.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = LedgerReference
                ControlAccountPost.Parameters.Add("@DatePosted", SqlDbType.DateTime2, 50).Value = Now
                ControlAccountPost.Parameters.Add("@Ledger", SqlDbType.Int, 50).Value = 3
                ControlAccountPost.Parameters.Add("@LedgerAccID", SqlDbType.Int, 50).Value = ControlAccountID
                ControlAccountPost.Parameters.Add("@Posted", SqlDbType.Bit, 50).Value = True
                ControlAccountPost.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = Enum2.glTrnTypes.OpeningBal
                ControlAccountPost.CommandType = CommandType.StoredProcedure

                ControlAccountPost.ExecuteNonQuery()

                'post the credit to equity
                ControlAccountPostEquity = New SqlCommand("gl_post_insert", db, trans)

                ControlAccountPostEquity.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = EquityAccountID
                ControlAccountPostEquity.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = totalAccDebits
                ControlAccountPostEquity.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Credit"
                ControlAccountPostEquity.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = journalno
                ControlAccountPostEquity.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = LedgerReference
                ControlAccountPostEquity.Parameters.Add("@DatePosted", SqlDbType.DateTime2, 50).Value = Now
                ControlAccountPostEquity.Parameters.Add("@Ledger", SqlDbType.Int, 50).Value = 3
                ControlAccountPostEquity.Parameters.Add("@LedgerAccID", SqlDbType.Int, 50).Value = ControlAccountID
                ControlAccountPostEquity.Parameters.Add("@Posted", SqlDbType.Bit, 50).Value = True
                ControlAccountPostEquity.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = Enum2.glTrnTypes.OpeningBal
                ControlAccountPostEquity.CommandType = CommandType.StoredProcedure

                ControlAccountPostEquity.ExecuteNonQuery()

            End If


            ' The commit happens only after every row and both summary postings have succeeded.
            trans.Commit()
        Catch ex As Exception
            ' Rollback undoes all accounts, addresses and postings written by this call.
            trans.Rollback()
            Dim msg As String = "cuAdminDB - Error 7"
            ErrorLog.WriteMsg(msg, ex, False)
            result = False
        Finally
            If db IsNot Nothing Then db.Close()
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Creates one customer account, with an optional opening balance, in one transaction and
    ''' returns the new AccountID. If anything fails it rolls everything back and returns 0. It
    ''' follows the same steps as one RecordsImport row but writes no addresses. The debtors control
    ''' debit and equity credit cover this account alone, with LedgerAccID set to the new ID.
    ''' </summary>
    Public Shared Function RecordInsert(ByVal Name As String, ByVal PriceTypeID As Integer, ByVal CurrencyID As Integer,
                                        ByVal CustomerStatusID As Integer, ByVal RegionID As Integer,
                                        ByVal ShipMethodID As Integer, ByVal TaxCodeID As Integer,
                                        ByVal creditlimit As Decimal, ByVal taxno As String,
                                        ByVal journalno As Long, ByVal debitorsID As Integer, ByVal EquityAccountID As Integer, ByVal OpeningBalance As Decimal,
                                        ByVal website As String,
                                        ByVal UserName As String, ByVal PassWord As String,
                                         ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim insertedID As Integer
        Dim db As SqlConnection = New SqlConnection(My.Settings.connectionString)
        ' As in RecordsImport, Open and BeginTransaction are outside the Try, so a connection
        ' failure reaches the caller as an exception rather than a 0 result.
        db.Open()
        'import the customers in a transaction so that error will result in rollback of the transaction without salvaging 
        Dim trans As SqlTransaction = db.BeginTransaction()
        Try
            Dim cmd As New SqlCommand("cu_record_insert", db, trans)

            cmd.Parameters.Add("@AccountName", SqlDbType.NVarChar, 100).Value = Name
            cmd.Parameters.Add("@TypeID", SqlDbType.Int, 50).Value = PriceTypeID
            cmd.Parameters.Add("@CurrencyID", SqlDbType.Int, 50).Value = CurrencyID
            cmd.Parameters.Add("@StatusID", SqlDbType.TinyInt, 50).Value = CustomerStatusID
            cmd.Parameters.Add("@RegionID", SqlDbType.Int, 50).Value = RegionID
            cmd.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = ShipMethodID
            cmd.Parameters.Add("@LocCodeID", SqlDbType.Int, 50).Value = TaxCodeID
            cmd.Parameters.Add("@CreditLimit", SqlDbType.Decimal, 50).Value = creditlimit
            cmd.Parameters.Add("@TaxNo", SqlDbType.NVarChar, 125).Value = taxno
            cmd.Parameters.Add("@Website", SqlDbType.NVarChar, 125).Value = website
            cmd.Parameters.Add("@UserName", SqlDbType.NVarChar, 100).Value = UserName
            cmd.Parameters.Add("@Password", SqlDbType.NVarChar, 50).Value = PassWord

            cmd.CommandType = CommandType.StoredProcedure

            ' Convert.ToInt32 turns a Nothing scalar into 0. That skips the opening balance below,
            ' and the transaction is still committed, returning 0.
            insertedID = Convert.ToInt32(cmd.ExecuteScalar)
            'set the opening balance, if any, and post to the debtors control account, and to equity
            If OpeningBalance > 0 And insertedID > 0 Then
                Dim acctran As SqlCommand
                Dim ControlAccountPost As SqlCommand
                Dim ControlAccountPostEquity As SqlCommand
                Dim convRate As Decimal
                Dim LedgerReference As String
                ' Unlike RecordsImport, the rate is looked up even for the base currency, so
                ' AmountB and both control postings depend on what curDB returns for it. Example:
                ' OpeningBalance 200 at rate 2 posts 200 with AmountB 100 to the account, then
                ' debits 100 to debtorsID and credits 100 to EquityAccountID.
                convRate = curDB.getCurrencyConversionRate(CurrencyID)
                acctran = New SqlCommand("sl_ledgerPost", db, trans)

                acctran.Parameters.Add("@DateRaised", SqlDbType.DateTime2, 50).Value = Now
                acctran.Parameters.Add("@AccountID", SqlDbType.Int).Value = insertedID
                acctran.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = "Opening Balance"
                acctran.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = OpeningBalance
                acctran.Parameters.Add("@AmountB", SqlDbType.Decimal, 50).Value = OpeningBalance / convRate
                acctran.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Debit"
                acctran.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = journalno
                acctran.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = Enum2.glTrnTypes.OpeningBal
                acctran.Parameters.Add("@rValue", SqlDbType.Decimal, 50).Value = 0
                acctran.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = convRate
                acctran.CommandType = CommandType.StoredProcedure
                acctran.ExecuteNonQuery()

                'but only if the input has an opening balance
                'post to the debit control account, and equity
                LedgerReference = "Opening balance"
                ControlAccountPost = New SqlCommand("gl_post_insert", db, trans)

                ControlAccountPost.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = debitorsID
                ControlAccountPost.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = OpeningBalance / convRate
                ControlAccountPost.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Debit"
                ControlAccountPost.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = journalno
                ControlAccountPost.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = LedgerReference
                ControlAccountPost.Parameters.Add("@DatePosted", SqlDbType.DateTime2, 50).Value = Now
                ControlAccountPost.Parameters.Add("@Ledger", SqlDbType.Int, 50).Value = 3
                ControlAccountPost.Parameters.Add("@LedgerAccID", SqlDbType.Int, 50).Value = insertedID
                ControlAccountPost.Parameters.Add("@Posted", SqlDbType.Bit, 50).Value = True
                ControlAccountPost.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = Enum2.glTrnTypes.OpeningBal
                ControlAccountPost.CommandType = CommandType.StoredProcedure

                ControlAccountPost.ExecuteNonQuery()

                'post the credit to equity
                ControlAccountPostEquity = New SqlCommand("gl_post_insert", db, trans)

                ControlAccountPostEquity.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = EquityAccountID
                ControlAccountPostEquity.Parameters.Add("@Amount", SqlDbType.Decimal, 50).Value = OpeningBalance / convRate
                ControlAccountPostEquity.Parameters.Add("@DebitCredit", SqlDbType.VarChar, 50).Value = "Credit"
                ControlAccountPostEquity.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = journalno
                ControlAccountPostEquity.Parameters.Add("@Reference", SqlDbType.NVarChar, 100).Value = LedgerReference
                ControlAccountPostEquity.Parameters.Add("@DatePosted", SqlDbType.DateTime2, 50).Value = Now
                ControlAccountPostEquity.Parameters.Add("@Ledger", SqlDbType.Int, 50).Value = 3
                ControlAccountPostEquity.Parameters.Add("@LedgerAccID", SqlDbType.Int, 50).Value = insertedID
                ControlAccountPostEquity.Parameters.Add("@Posted", SqlDbType.Bit, 50).Value = True
                ControlAccountPostEquity.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = Enum2.glTrnTypes.OpeningBal
                ControlAccountPostEquity.CommandType = CommandType.StoredProcedure

                ControlAccountPostEquity.ExecuteNonQuery()

            End If

            trans.Commit()
        Catch ex As Exception
            trans.Rollback()
            insertedID = 0
            Dim msg As String = "cuAdminDB- Error 8"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If db IsNot Nothing Then db.Close()
        End Try

        Return insertedID
    End Function

    ''' <summary>
    ''' Reads the price contracts of one account, joined to inv_in for the item description and to
    ''' inv_uom for the unit. Ledger "PL" reads su_con and adds a DefaultContract column first; "SL"
    ''' reads cu_con without it. Any other value leaves the FROM clause empty, so the query fails,
    ''' the error is logged and an empty "nodata" table is returned. The inner join drops contracts
    ''' whose ItemNumber has no inv_in row, and a missing unit shows dbo.str_label_gen('NF')
    ''' instead.
    ''' </summary>
    Public Shared Function ContractsLoad(ByVal AccountID As Integer, ByVal Ledger As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim SQL As String = ""
        Dim FromQ1 As String = ""
        Dim _cuContracts As DataTable
        Dim db As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim da As New SqlDataAdapter
        Dim cmd As SqlCommand
        Dim selectDefault As String = " "
        If Ledger = "PL" Then
            FromQ1 = " su_con c "
            selectDefault = "c.DefaultContract, "
        ElseIf Ledger = "SL" Then
            FromQ1 = " cu_con c "
        End If
        SQL = " Select " & selectDefault & " c.ItemNumber,inv.ItemDesc as [Description],c.ContractNo,c.UnitPrice,c.LeadTime,c.MinQty as MinQuantity," _
        & "isnull(um.uomDescription,dbo.str_label_gen('NF')) as Unit ,c.LastUpdated ,c.uomID, c.TransactionID  from " _
        & FromQ1 _
        & " Join inv_in inv On c.ItemNumber = inv.ItemNumber  left join inv_uom um on c.uomID=um.uomID  where c.AccountID= @AccountID  Order By c.ItemNumber"
        _cuContracts = New DataTable("nodata")

        cmd = New SqlCommand(SQL, db)

        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        cmd.Parameters.Add("@Ledger", SqlDbType.VarChar, 50).Value = Ledger
        cmd.CommandType = CommandType.Text

        da.SelectCommand = cmd

        Try
            da.Fill(_cuContracts)

        Catch ex As Exception
            Dim msg As String = "cuAdminDB- Error 9"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If db IsNot Nothing Then db.Close()
        End Try

        Return _cuContracts
    End Function

    ''' <summary>
    ''' Runs cu_newcontr_test for the given contract number and account and returns its result set;
    ''' the procedure decides what the rows signify. A failure is logged and returns the empty
    ''' "nodata" table.
    ''' </summary>
    Public Shared Function ContractHdrVerify(ByVal AccountID As Integer, ByVal ContractNo As String, ByVal UserID As Integer, ByVal userS As String) As DataTable

        Dim _cuContract As DataTable
        Dim db As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim da As New SqlDataAdapter
        Dim cmd As SqlCommand
        _cuContract = New DataTable("nodata")

        cmd = New SqlCommand("cu_newcontr_test", db)

        cmd.Parameters.Add("@ContractNo", SqlDbType.NVarChar, 50).Value = ContractNo
        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        cmd.CommandType = CommandType.StoredProcedure
        da.SelectCommand = cmd

        Try
            da.Fill(_cuContract)

        Catch ex As Exception
            Dim msg As String = "cuAdminDB- Error 10"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If db IsNot Nothing Then db.Close()
        End Try

        Return _cuContract
    End Function

    ''' <summary>
    ''' Inserts each row of dt as a contract for AccountID through sl_pl_contr_insert, passing
    ''' Ledger along to it. There is no transaction: if row 3 of 5 fails, rows 1 and 2 stay
    ''' inserted, the loop stops, the error is logged and 0 is returned. Otherwise the result is 99,
    ''' including for an empty table. Rows need ContractNo, ItemNumber, MinQuantity, UnitPrice,
    ''' LeadTime and uomID, the column names ContractsLoad produces.
    ''' </summary>
    Public Shared Function ContractsInsert(ByVal dt As DataTable, ByVal Ledger As String, ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim RowsAffected As Integer = 99

        Dim db As SqlConnection = New SqlConnection(My.Settings.connectionString)
        ' Open is outside the Try, so a connection failure propagates to the caller.
        db.Open()

        Try
            ' Tables from the SL branch of ContractsLoad have no DefaultContract column, so one is
            ' added and set to 0 for every row. This changes the caller's DataTable in place.
            If Not dt.Columns.Contains("DefaultContract") Then
                dt.Columns.Add("DefaultContract", GetType(Integer))
                For x As Integer = 0 To dt.Rows.Count - 1
                    dt.Rows(x)("DefaultContract") = 0
                Next
            End If
            For x As Integer = 0 To dt.Rows.Count - 1
                Dim cmd As New SqlCommand("sl_pl_contr_insert", db)
                cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
                cmd.Parameters.Add("@ContractNo", SqlDbType.NVarChar, 50).Value = dt.Rows(x)("ContractNo")
                cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = dt.Rows(x)("ItemNumber")
                cmd.Parameters.Add("@MinQty", SqlDbType.Int, 50).Value = dt.Rows(x)("MinQuantity")
                cmd.Parameters.Add("@UnitPrice", SqlDbType.Decimal, 50).Value = dt.Rows(x)("UnitPrice")
                cmd.Parameters.Add("@LeadTime", SqlDbType.Int, 50).Value = dt.Rows(x)("LeadTime")
                cmd.Parameters.Add("@DefaultContract", SqlDbType.Int, 10).Value = dt.Rows(x)("DefaultContract")
                cmd.Parameters.Add("@Ledger", SqlDbType.VarChar, 50).Value = Ledger
                cmd.Parameters.Add("@uomID", SqlDbType.Int, 50).Value = dt.Rows(x)("uomID")
                cmd.CommandType = CommandType.StoredProcedure

                cmd.ExecuteNonQuery()

            Next
        Catch ex As Exception
            Dim msg As String = "cuAdminDB - Error 11"
            ErrorLog.WriteMsg(msg, ex, False)
            RowsAffected = 0
        Finally
            If db IsNot Nothing Then db.Close()
        End Try

        Return RowsAffected
    End Function

    ''' <summary>
    ''' Dispatches on updateAction. "update" runs sl_pl_contr_update for the contract identified by
    ''' TransactionID, and "delete" returns ContractDelete's result at once. Any other action leaves
    ''' the command text empty, so ExecuteNonQuery throws inside the Try, the error is logged and 0
    ''' is returned. A completed update returns 99 whatever the row count.
    ''' </summary>
    Public Shared Function ContractUpdate(ByVal TransactionID As Long, ByVal AccountID As Integer,
                                          ByVal ContractNo As String, ByVal MinQty As Integer, ByVal UnitPrice As Decimal,
                                          ByVal LeadTime As Integer, ByVal DefaultContract As Boolean, ByVal Ledger As String,
                                          ByVal uomID As Integer,
                                          ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim RowsAffected As Integer
        Dim SQL As String = ""
        If updateAction = "update" Then
            SQL = "sl_pl_contr_update"

        ElseIf updateAction = "delete" Then
            Return ContractDelete(AccountID, TransactionID, Ledger)

        End If

        RowsAffected = 99
        Dim db As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim cmd As SqlCommand

        cmd = New SqlCommand(SQL, db)

        ' The parameter is typed Int, so TransactionID must fit in 32 bits even though it arrives
        ' as a Long.
        cmd.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = TransactionID
        cmd.Parameters.Add("@ContractNo", SqlDbType.NVarChar, 50).Value = ContractNo
        cmd.Parameters.Add("@MinQty", SqlDbType.Int, 50).Value = MinQty
        cmd.Parameters.Add("@UnitPrice", SqlDbType.Decimal, 50).Value = UnitPrice
        cmd.Parameters.Add("@LeadTime", SqlDbType.Int, 10).Value = LeadTime
        cmd.Parameters.Add("@DefaultContract", SqlDbType.Bit, 10).Value = DefaultContract
        cmd.Parameters.Add("@Ledger", SqlDbType.VarChar, 50).Value = Ledger
        cmd.Parameters.Add("@uomID", SqlDbType.Int, 50).Value = uomID

        cmd.CommandType = CommandType.StoredProcedure

        Try
            db.Open()

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            RowsAffected = 0
            Dim msg As String = "cuAdminDB - Error 12"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally
            If db IsNot Nothing Then db.Close()
        End Try

        Return RowsAffected
    End Function


    ''' <summary>
    ''' Removes contracts with a text DELETE chosen by AccountID and Ledger, where "SL" targets
    ''' cu_con and "PL" targets su_con. AccountID 0 deletes the single row matching TransactionID. A
    ''' positive AccountID deletes every contract of that account and ignores TransactionID.
    ''' Example: (0, 55, "SL") removes cu_con row 55, and (12, 55, "PL") removes all su_con rows of
    ''' account 12. A negative AccountID or another ledger leaves the statement empty, which throws
    ''' and returns 0; otherwise the result is 99.
    ''' </summary>
    Private Shared Function ContractDelete(ByVal AccountID As Integer, ByVal TransactionID As Long, ByVal Ledger As String) As Integer
        Dim RowsAffected As Integer = 99
        Dim SQL As String = ""
        If AccountID = 0 Then
            If Ledger = "SL" Then
                SQL = "Delete cu_con where TransactionID=@TransactionID"
            ElseIf Ledger = "PL" Then
                SQL = "Delete su_con where TransactionID=@TransactionID"
            End If
        ElseIf AccountID > 0 Then
            If Ledger = "SL" Then
                SQL = "Delete cu_con where AccountID=@AccountID"
            ElseIf Ledger = "PL" Then
                SQL = "Delete su_con where AccountID=@AccountID"
            End If
        End If

        Dim db As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim cmd As SqlCommand

        cmd = New SqlCommand(SQL, db)

        ' Both parameters are supplied every time, although each statement references only one of
        ' them.
        cmd.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = TransactionID
        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID

        cmd.CommandType = CommandType.Text


        Try
            db.Open()

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            RowsAffected = 0
            Dim msg As String = "cuAdminDB - Error 13"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally
            If db IsNot Nothing Then db.Close()
        End Try

        Return RowsAffected
    End Function

End Class
