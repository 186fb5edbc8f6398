' Data access for the company settings screens. Each Shared method opens its own SqlConnection
' from My.Settings.connectionString and runs either a stored procedure or inline T-SQL with typed
' parameters. It then returns a DataTable or DataSet, a status flag, a new ID or a formatted
' document number. Methods share no state beyond that connection string. Most write methods return
' 99 on success and 0 after a failure, which is logged through ErrorLog.WriteMsg under a numbered
' "cpDB, Error n" tag and not rethrown. Writes that touch several tables run inside one
' SqlTransaction, and the number generators advance a counter in cmp_dt and format it in the same
' round trip.
Imports System.Data.SqlClient
''' <summary>
''' All members are Shared, so callers use cpDB.method with no instance; each call builds, uses and
''' closes its own connection.
''' </summary>
Public Class cpDB

    ''' <summary>
    ''' Loads the company detail rows through cp_details, passing only AccountID. Fill opens and
    ''' closes the still-closed connection itself, so no explicit Open or Close is needed here.
    ''' </summary>
    Public Shared Function details(AccountID As Integer, UserID As Integer, userS As String) As DataTable
        ' The table is created before the Try, so a failed query still returns this empty table
        ' named nodata; callers must test Rows.Count rather than expect Nothing.
        Dim table As New DataTable("nodata")
        Try
            Dim connection As New SqlConnection(My.Settings.connectionString)
            Dim adapter As New SqlDataAdapter
            Dim command As New SqlCommand("cp_details", connection)
            ' For fixed-size types such as Int and Bit the Size argument of Parameters.Add has no
            ' effect; the same holds for every such parameter in this class.
            command.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
            command.CommandType = CommandType.StoredProcedure
            adapter.SelectCommand = command
            adapter.Fill(table)
        Catch ex As Exception
            Dim msg As String = "cpDB, Error 1"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
        Return table
    End Function
    '5. Company Details Module
    '5.1 Settings
#Region "Company Details Module"
    ''' <summary>
    ''' Sets up a new company. It creates the base currency first, feeds the returned currency ID
    ''' into the company insert, runs both in one transaction, and returns the new company ID or -1.
    ''' </summary>
    Public Shared Function NewCompanyInsert(AccountName As String, RegionName As String, curSymb As String, curName As String, massUnit As String, PurchaseOrderText As String, PurchaseOrderText2 As String, SalesInvoiceText As String, SalesInvoiceText2 As String, dimUnit As String, UserID As Integer, UserS As String) As Integer
        Dim cmpID As Integer = -1
        Dim curID As Integer
        Dim connection As New SqlClient.SqlConnection(My.Settings.connectionString)
        ' The connection is opened and the transaction begun outside the Try, so a failure at this
        ' point reaches the caller as an exception instead of being logged and mapped to -1.
        connection.Open()
        Dim transaction As SqlTransaction = connection.BeginTransaction
        Try
            Dim cmpCommand As SqlClient.SqlCommand
            Dim curCommand As SqlClient.SqlCommand
            curCommand = New SqlCommand("cur_insert", connection, transaction)
            curCommand.Parameters.Add("@RegionName", SqlDbType.NVarChar, 50).Value = RegionName
            curCommand.Parameters.Add("@Currency", SqlDbType.NVarChar, 50).Value = curName
            curCommand.Parameters.Add("@CurrencySymbol", SqlDbType.NVarChar, 50).Value = curSymb
            ' The first currency of a new company is flagged as base currency with a conversion
            ' rate of 1, since the base currency converts to itself.
            curCommand.Parameters.Add("@BaseCurrency", SqlDbType.Bit, 50).Value = True
            curCommand.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = 1
            curCommand.CommandType = CommandType.StoredProcedure
            ' ExecuteScalar returns the first column of the first row, so whatever cur_insert
            ' selects first becomes curID; the company insert needs this ID and therefore must
            ' come after it.
            curID = Convert.ToInt32(curCommand.ExecuteScalar)
            cmpCommand = New SqlCommand("cmp_insert", connection, transaction)
            cmpCommand.Parameters.Add("@AccountName", SqlDbType.NVarChar, 125).Value = AccountName
            cmpCommand.Parameters.Add("@MassUnit", SqlDbType.NVarChar, 50).Value = massUnit
            cmpCommand.Parameters.Add("@DimUnit", SqlDbType.NVarChar, 50).Value = dimUnit
            cmpCommand.Parameters.Add("@PurchaseOrderText", SqlDbType.NVarChar, 250).Value = PurchaseOrderText
            cmpCommand.Parameters.Add("@SalesInvoiceText", SqlDbType.NVarChar, 250).Value = SalesInvoiceText
            cmpCommand.Parameters.Add("@PurchaseOrderText2", SqlDbType.NVarChar, 250).Value = PurchaseOrderText2
            cmpCommand.Parameters.Add("@SalesInvoiceText2", SqlDbType.NVarChar, 250).Value = SalesInvoiceText2
            cmpCommand.Parameters.Add("@CurrencyID", SqlDbType.Decimal, 50).Value = curID
            ' The fiscal year value is today's date with the time cut to midnight: a call at 14:30
            ' stores that same day at 00:00:00.
            cmpCommand.Parameters.Add("@FiscalYear", SqlDbType.DateTime2, 50).Value = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)
            cmpCommand.CommandType = CommandType.StoredProcedure
            ' The scalar is converted implicitly to Integer; a DBNull or non-numeric result
            ' throws, lands in the Catch and rolls back the currency insert as well.
            cmpID = cmpCommand.ExecuteScalar
            transaction.Commit()
        Catch ex As Exception
            ' Rolling back removes the currency row too, so a failed company insert leaves no base
            ' currency behind.
            transaction.Rollback()
            Dim msg As String = "cpDB , Error 2"
            ErrorLog.WriteMsg(msg, ex, False)
            ' Reset to -1 even if cmpID was already assigned, because Commit itself can fail after
            ' the insert has returned an ID.
            cmpID = -1
        Finally
            If connection IsNot Nothing Then
                connection.Close()
            End If
        End Try
        Return cmpID
    End Function
    ''' <summary>
    ''' Writes the full set of editable company settings through cmp_update. Returns 99 once the
    ''' call completes and 0 after a logged failure; the affected row count is not checked, so an
    ''' AccountID with no row still yields 99 unless the procedure raises an error.
    ''' </summary>
    Public Shared Function update(AccountID As Integer, AccountName As String, RegistrationNo As String, VatNo As String, FiscalYear As Date, ValMethodID As Integer, CatalogImagePath As String, Website As String, massUnit As String, InvoiceShip As Boolean, InvoiceRec As Boolean, BalBrackets As Integer, DimUnit As String, OrderPolicy As Integer, RecordZeroTax As Boolean, ImageDatabase As Boolean, UserID As Integer, userS As String) As Integer
        Dim comm As SqlCommand
        ' 99 is the success value used by the write methods in this class; 0 means an exception
        ' was caught and logged.
        Dim flag As Integer = 99
        Dim connection As New SqlConnection(My.Settings.connectionString)
        comm = New SqlCommand("cmp_update", connection)
        comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        comm.Parameters.Add("@AccountName", SqlDbType.NVarChar, 125).Value = AccountName
        comm.Parameters.Add("@RegistrationNo", SqlDbType.NVarChar, 125).Value = RegistrationNo
        comm.Parameters.Add("@VatNo", SqlDbType.NVarChar, 125).Value = VatNo
        comm.Parameters.Add("@FiscalYear", SqlDbType.DateTime2, 50).Value = FiscalYear
        comm.Parameters.Add("@ValMethodID", SqlDbType.Int, 50).Value = ValMethodID
        comm.Parameters.Add("@CatalogImagePath", SqlDbType.NVarChar, 150).Value = CatalogImagePath
        comm.Parameters.Add("@Website", SqlDbType.NVarChar, 150).Value = Website
        comm.Parameters.Add("@massUnit", SqlDbType.NVarChar, 50).Value = massUnit
        comm.Parameters.Add("@InvoiceShip", SqlDbType.Bit, 50).Value = InvoiceShip
        comm.Parameters.Add("@InvoiceRec", SqlDbType.Bit, 50).Value = InvoiceRec
        comm.Parameters.Add("@BalBrackets", SqlDbType.Int, 50).Value = BalBrackets
        comm.Parameters.Add("@DimUnit", SqlDbType.NVarChar, 50).Value = DimUnit
        comm.Parameters.Add("@OrderPolicy", SqlDbType.Int, 50).Value = OrderPolicy
        comm.Parameters.Add("@RecordZeroTax", SqlDbType.Bit, 50).Value = RecordZeroTax
        comm.Parameters.Add("@ImageDatabase", SqlDbType.Bit, 50).Value = ImageDatabase

        comm.CommandType = CommandType.StoredProcedure
        Try
            ' Opening inside the Try means a connection failure is logged and reported as 0
            ' instead of being thrown.
            connection.Open()
            comm.ExecuteNonQuery()
        Catch ex As Exception
            flag = 0
            Dim msg As String = "cpDB , Error 3"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If connection IsNot Nothing Then
                connection.Close()
            End If
        End Try
        Return flag
    End Function
    ''' <summary>
    ''' Changes only the catalogue image path and stamps LastUpdated, leaving the other settings
    ''' that update sends untouched. An AccountID matching no row changes nothing and still returns
    ''' 99.
    ''' </summary>
    Public Shared Function ImagePathUpdate(AccountID As Integer, CatalogImagePath As String, UserID As Integer, userS As String) As Integer
        Dim comm As SqlCommand
        Dim flag As Integer = 99
        Dim connection As New SqlConnection(My.Settings.connectionString)
        comm = New SqlCommand("Update cmp_dt Set ImagePath=@CatalogImagePath,LastUpdated=getdate() where AccountID=@AccountID", connection)
        comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        comm.Parameters.Add("@CatalogImagePath", SqlDbType.NVarChar, 150).Value = CatalogImagePath
        comm.CommandType = CommandType.Text
        Try
            connection.Open()
            comm.ExecuteNonQuery()
        Catch ex As Exception
            flag = 0
            Dim msg As String = "cpDB , Error 3.5"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If connection IsNot Nothing Then
                connection.Close()
            End If
        End Try
        Return flag
    End Function
    ''' <summary>
    ''' Stores the default barcode and its bar width for the company. Unlike ImagePathUpdate it
    ''' leaves LastUpdated unchanged, and it returns 99 even when no row matches.
    ''' </summary>
    Public Shared Function BarcodeDefaultUpdate(AccountID As Integer, defaultBarcode As String, defBarWidth As Decimal, UserID As Integer, userS As String) As Integer
        Dim comm As SqlCommand
        Dim flag As Integer = 99
        Dim commText As String = "Update cmp_dt set defBarcode=@defaultBarcode,defBarWidth=@defBarWidth where AccountID=@AccountID"
        Dim connection As New SqlConnection(My.Settings.connectionString)
        comm = New SqlCommand(commText, connection)
        comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        comm.Parameters.Add("@defaultBarcode", SqlDbType.NVarChar, 75).Value = defaultBarcode
        comm.Parameters.Add("@defBarWidth", SqlDbType.Decimal, 50).Value = defBarWidth
        comm.CommandType = CommandType.Text
        Try
            connection.Open()
            comm.ExecuteNonQuery()
        Catch ex As Exception
            flag = 0
            Dim msg As String = "cpDB , Error 4"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If connection IsNot Nothing Then
                connection.Close()
            End If
        End Try
        Return flag
    End Function
#End Region

    '5.2 Document and Label Text
#Region "Document and Label Text"

    ''' <summary>
    ''' Saves the quotation, invoice, purchase order and catalogue texts in one cp_text_update call.
    ''' Being a Sub it gives the caller no result; a failure is only written to the error log.
    ''' </summary>
    Public Shared Sub quoTextUpdate(AccountID As Integer, QuotationText1 As String, SalesInvoiceText As String, SalesInvoiceText2 As String, PurchaseOrderText As String, PurchaseOrderText2 As String, CatalogShippingText As String, UserID As Integer, userS As String)
        Dim comm As SqlCommand
        Dim connection As New SqlConnection(My.Settings.connectionString)
        comm = New SqlCommand("cp_text_update", connection)
        comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        ' The quotation text parameter allows 750 characters, three times the 250 given to each of
        ' the other document texts.
        comm.Parameters.Add("@QuoText1", SqlDbType.NVarChar, 750).Value = QuotationText1
        comm.Parameters.Add("@InvText", SqlDbType.NVarChar, 250).Value = SalesInvoiceText
        comm.Parameters.Add("@InvText2", SqlDbType.NVarChar, 250).Value = SalesInvoiceText2
        comm.Parameters.Add("@POText", SqlDbType.NVarChar, 250).Value = PurchaseOrderText
        comm.Parameters.Add("@POText2", SqlDbType.NVarChar, 250).Value = PurchaseOrderText2
        comm.Parameters.Add("@CatalogText", SqlDbType.NVarChar, 250).Value = CatalogShippingText
        comm.CommandType = CommandType.StoredProcedure
        Try
            connection.Open()
            comm.ExecuteNonQuery()
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 5"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If connection IsNot Nothing Then
                connection.Close()
            End If
        End Try
    End Sub
#End Region
    '5.3 Company Logo
#Region "Company Logo"
    ''' <summary>
    ''' Reads the stored logo bytes for an account. Returns Nothing when there is no cmp_dt row for
    ''' the account, when the Logo column is NULL, or when the query fails.
    ''' </summary>
    Public Shared Function getLogo(AccountID As Integer, UserID As Integer, userS As String) As Byte()
        Dim connection As New SqlConnection(My.Settings.connectionString)
        Dim comm As SqlCommand
        Dim image() As Byte = Nothing
        Dim adapter As New SqlDataAdapter
        Dim dt As New DataTable("nodata")
        ' MinimumCapacity only pre-sizes the table for the single row expected; it does not limit
        ' how many rows Fill may add.
        dt.MinimumCapacity = 1
        comm = New SqlCommand("Select Logo from cmp_dt where AccountID=@AccountID", connection)
        comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        comm.CommandType = CommandType.Text
        adapter.SelectCommand = comm
        Try
            adapter.Fill(dt)
            If dt.Rows.Count > 0 Then
                ' A company without a logo has NULL here; casting DBNull to Byte() would throw, so
                ' that case leaves image as Nothing.
                If Not IsDBNull(dt.Rows(0)(0)) Then
                    ' Binary columns arrive from ADO.NET as Byte arrays, so the cast yields the
                    ' raw image bytes as stored.
                    image = CType(dt.Rows(0)(0), Byte())
                End If
            End If
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 6"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If connection IsNot Nothing Then
                connection.Close()
            End If
        End Try
        Return image
    End Function
    ''' <summary>
    ''' Clears the logo by setting the column to NULL, after which getLogo returns Nothing for this
    ''' account. Failures are only logged.
    ''' </summary>
    Public Shared Sub deleteLogo(AccountID As Integer, UserID As Integer, userS As String)
        Dim connection As New SqlConnection(My.Settings.connectionString)
        Dim comm As SqlCommand
        comm = New SqlCommand("update cmp_dt set Logo= Null where AccountID=@AccountID", connection)
        comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        comm.CommandType = CommandType.Text
        Try
            connection.Open()
            comm.ExecuteNonQuery()
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 7"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If connection IsNot Nothing Then
                connection.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Stores logo bytes by updating the existing company row, not by inserting one; if no cmp_dt
    ''' row has this AccountID nothing is written and no error is raised.
    ''' </summary>
    Public Shared Sub insertLogo(AccountID As Integer, CompLogo() As Byte, fileSize As Long, UserID As Integer, userS As String)
        Dim connection As New SqlConnection(My.Settings.connectionString)
        Dim comm As SqlCommand
        comm = New SqlCommand("update cmp_dt set Logo= @CompLogo where AccountID=@AccountID", connection)
        comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        ' The binary parameter is sized by fileSize, so the caller passes the array length; a
        ' smaller size truncates the bytes sent to the server.
        comm.Parameters.Add("@CompLogo", SqlDbType.Binary, fileSize).Value = CompLogo
        comm.CommandType = CommandType.Text
        Try
            connection.Open()
            comm.ExecuteNonQuery()
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 8"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If connection IsNot Nothing Then
                connection.Close()
            End If
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Builds the dashboard figures: it computes today and yesterday boundaries on the client and
    ''' hands them, with the shipping window, to cp_act_sum, returning every result set the
    ''' procedure produces.
    ''' </summary>
    Public Shared Function activitySummary(AccountID As Integer, ShippingWindow As Integer, UserID As Integer, userS As String) As DataSet
        Dim ds As New DataSet
        Try
            Dim todayFrom As Date = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)
            ' A day is subtracted from the full current time before the time part is cut, so month
            ' and year changes are handled by DateAdd; on the first of a month this gives the last
            ' day of the previous month.
            Dim yesterdayFrom As Date = DateAdd(DateInterval.Day, -1, Now)
            yesterdayFrom = New DateTime(yesterdayFrom.Year, yesterdayFrom.Month, yesterdayFrom.Day, 0, 0, 0)
            ' Yesterday ends at 23:59:59, its last whole second, so the today and yesterday ranges
            ' do not share a boundary value.
            Dim yesterdayTill As Date = New DateTime(yesterdayFrom.Year, yesterdayFrom.Month, yesterdayFrom.Day, 23, 59, 59)
            Dim connection As New SqlConnection(My.Settings.connectionString)
            Dim adapter As New SqlDataAdapter
            Dim command As New SqlCommand("cp_act_sum", connection)
            command.Parameters.Add("@ShippingWindow", SqlDbType.Int, 50).Value = ShippingWindow
            command.Parameters.Add("@todayFrom", SqlDbType.DateTime2, 50).Value = todayFrom
            command.Parameters.Add("@yesterdayFrom", SqlDbType.DateTime2, 50).Value = yesterdayFrom
            command.Parameters.Add("@yesterdayTill", SqlDbType.DateTime2, 50).Value = yesterdayTill
            ' The location type is fixed at 1 for every call, and AccountID is not passed to the
            ' procedure.
            command.Parameters.Add("@LocTypeID", SqlDbType.TinyInt, 50).Value = 1
            command.CommandType = CommandType.StoredProcedure
            adapter.SelectCommand = command
            ' Filling a DataSet adds one DataTable per result set, named Table, Table1 and so on,
            ' in the order the procedure returns them.
            adapter.Fill(ds)
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 9"
            ErrorLog.WriteMsg(msg, ex, False)

        End Try
        Return ds
    End Function
    '5.4 TAX
#Region "TAX"
    '5.4.0 Tax Defaults, tax agents
    Public Shared Function markTaxAsPaid(SourceID As Integer, LocationCodeID As Integer, TaxCodeID As Integer, isPaid As Boolean, fromDate As Date, tillDate As Date, UserID As Integer, userS As String) As Integer
        ' Marks or unmarks as paid the tax transaction rows of one source, tax code and location
        ' inside a date range. Returns 99 or 0; how many rows changed is not reported.
        Dim comm As SqlCommand
        Dim flag As Integer = 99
        Dim ledtb As String = ""
        ' SourceID picks the ledger table: 2, 21, 22, 23 and 99901 go to the purchase tax table
        ' pj_tx_trn, while 3, 31 to 34 and 999 go to the sales one sj_tx_trn. Any other value
        ' leaves ledtb empty, the statement fails to parse, and the call returns 0.
        Select Case SourceID
            Case 2, 21, 22, 23, 99901
                ledtb = " pj_tx_trn"
            Case 3, 31, 32, 33, 34, 999
                ledtb = " sj_tx_trn"
        End Select
        ' Only the table name is concatenated, and it comes from the fixed list above; every value
        ' travels as a parameter. BETWEEN includes both end dates, and the SourceID match is
        ' exact, so SourceID 21 affects only rows stored with 21.
        Dim command As String = " Update " & ledtb & " set Paid=@Paid where DateRaised between @fromDate and @tillDate and SourceID=@SourceID and CodeID=@TaxCodeID and LCodeID=@LocationCodeID "
        Dim conn As New SqlConnection(My.Settings.connectionString)
        comm = New SqlCommand(command, conn)
        comm.Parameters.Add("@TaxCodeID", SqlDbType.Int, 50).Value = TaxCodeID
        comm.Parameters.Add("@LocationCodeID", SqlDbType.Int, 50).Value = LocationCodeID
        comm.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        comm.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        comm.Parameters.Add("@SourceID", SqlDbType.Int, 50).Value = SourceID
        ' Passing False clears the Paid flag again, so the same method reverses an earlier mark.
        comm.Parameters.Add("@Paid", SqlDbType.Bit, 50).Value = isPaid
        comm.CommandType = CommandType.Text
        Try
            conn.Open()
            comm.ExecuteNonQuery()
        Catch ex As Exception
            flag = 0
            Dim msg As String = "cpDB , Error 10"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return flag
    End Function
    '5.4.1 Tax Codes
    '5.4.1.1 Tax Locations
    Public Shared Function TaxLocationUpdate(LocationCodeID As Integer, LocCode As String, LocationName As String, updateAction As String, UserID As Integer, userS As String) As Integer
        ' Inserts, renames or deletes a tax location, chosen by updateAction being exactly insert,
        ' update or delete. Insert returns the new CodeID, the other actions 99, and any failure
        ' 0, so 0 never stands for a new ID.
        Dim comm As SqlCommand
        Dim flag As Integer = 99
        Dim comm_txt As String = ""
        If updateAction = "insert" Then
            ' Scope_Identity returns the identity created in this batch's scope, so an insert made
            ' elsewhere at the same moment is not returned in its place.
            comm_txt = " insert cmp_locs(Code, CodeName, DateRaised,LastUpdated) " & _
                " Values(@Code,@CodeName,getdate(),getdate()) " & _
                " Select Scope_Identity()"
        ElseIf updateAction = "update" Then
            comm_txt = "Update cmp_locs set Code=@Code,CodeName=@CodeName,LastUpdated=getdate() where CodeID=@LocationCodeID"
        ElseIf updateAction = "delete" Then
            ' Before the location row goes, customer and supplier accounts pointing at it are
            ' reset to LocCodeID 0, and its tax code links and item tax entries are deleted, so
            ' nothing refers to the removed CodeID.
            comm_txt = " update sl_acc set LocCodeID=0 where LocCodeID=@LocationCodeID " & _
                " update pl_acc set LocCodeID=0 where LocCodeID=@LocationCodeID " & _
                " delete cmp_ltcode where LCodeID=@LocationCodeID " & _
                " delete inv_item_tx where LCodeID=@LocationCodeID " & _
                " Delete cmp_locs where CodeID=@LocationCodeID "
        End If
        Dim conn As New SqlConnection(My.Settings.connectionString)
        ' Opened outside the Try, so an Open or BeginTransaction failure is thrown to the caller.
        ' An unknown updateAction leaves comm_txt empty, which makes execution throw inside the
        ' Try and return 0.
        conn.Open()
        Dim trans As SqlTransaction = conn.BeginTransaction
        comm = New SqlCommand(comm_txt, conn, trans)
        ' All three parameters are supplied whatever the action; a statement that does not
        ' reference one simply ignores it.
        comm.Parameters.Add("@LocationCodeID", SqlDbType.Int, 50).Value = LocationCodeID
        comm.Parameters.Add("@Code", SqlDbType.NVarChar, 50).Value = LocCode
        comm.Parameters.Add("@CodeName", SqlDbType.NVarChar, 125).Value = LocationName
        comm.CommandType = CommandType.Text
        Try
            If updateAction = "insert" Then
                ' Scope_Identity comes back as a numeric value, hence the explicit conversion
                ' before it is returned as the new location's CodeID.
                flag = Convert.ToInt32(comm.ExecuteScalar())
            Else
                comm.ExecuteNonQuery()
            End If
            ' Committing once makes the five-statement delete all-or-nothing; a failure in any
            ' step rolls every earlier step back.
            trans.Commit()
        Catch ex As Exception
            flag = 0
            trans.Rollback()
            Dim msg As String = "cpDB , Error 11"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return flag
    End Function
    ''' <summary>
    ''' Lists all tax locations by code, each with counts of linked tax codes, suppliers and
    ''' customers, and its CodeID last as LocationCodeID; these aliases are the column names callers
    ''' receive.
    ''' </summary>
    Public Shared Function TaxLocationsLoad(UserID As Integer, userS As String) As DataTable
        Dim comm As SqlCommand
        Dim dt As DataTable
        Dim textForLoading As String = "Select loc.Code as LocationCode, loc.CodeName as CodeDescription," & _
            "isnull((Select Count(tx.CodeID) from cmp_ltcode tx where tx.LCodeID=loc.CodeID),0) as TaxCodes, " & _
            "isnull((Select Count(pl.LocCodeID) from pl_acc pl where pl.LocCodeID = loc.CodeID),0) as Suppliers," & _
            "isnull((Select Count(sl.LocCodeID) from sl_acc sl where sl.LocCodeID = loc.CodeID),0) as Customers," & _
            "loc.DateRaised,loc.LastUpdated,loc.CodeID as LocationCodeID from cmp_locs loc order by loc.Code"
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim adapter As New SqlDataAdapter
        dt = New DataTable("nodata")
        comm = New SqlCommand(textForLoading, conn)
        comm.CommandType = CommandType.Text
        adapter.SelectCommand = comm
        Try
            adapter.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 12"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns two tables: first the accounts of the chosen ledger that use the location, with
    ''' balances and currency symbol, then the code and name of the location itself.
    ''' </summary>
    Public Shared Function getLocationAccountList(SourceID As Integer, LocationCodeID As Integer) As DataSet
        Dim comm As SqlCommand
        Dim adapter As New SqlDataAdapter
        Dim dt As New DataSet
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        ' The ledger table comes from getLedgerTable; a SourceID other than 2 or 3 yields the word
        ' fail as table name, the query errors and an empty DataSet is returned. An account with
        ' no matching currency row shows the str_label_gen('NF') label instead of NULL.
        Dim textForLoading As String = "Select c.AccountID as AccountNo,c.AccountName,c.Balance as BalanceValue,c.BBalance as GLBalanceValue, " & _
            "isnull(cur.CurrencySymbol,dbo.str_label_gen('NF')) as CurrencySymbol  from " & getLedgerTable(SourceID) & " c " & _
            " left join cmp_cur cur on c.CurrencyID = cur.CurrencyID where c.LocCodeID=@LocCodeID " & _
            " Order by c.AccountID ; " & _
            " Select Code,CodeName  from cmp_locs where CodeID=@LocCodeID "
        comm = New SqlCommand(textForLoading, conn)
        comm.Parameters.Add("@LocCodeID", SqlDbType.Int, 50).Value = LocationCodeID
        comm.CommandType = CommandType.Text
        Try
            adapter.SelectCommand = comm
            adapter.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 12.1"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Maps SourceID 2 to the supplier accounts table and 3 to the customer accounts table, with a
    ''' leading space so the name can be joined into SQL text; any other value returns fail.
    ''' </summary>
    Private Shared Function getLedgerTable(sourceID As Integer) As String
        Dim tb As String = "fail"
        If sourceID = 2 Then
            tb = " pl_acc"
        ElseIf sourceID = 3 Then
            tb = " sl_acc"
        End If
        Return tb
    End Function
    '5.4.1.2 Tax Locations child codes
    Public Shared Function loadTaxLocationsChildCodes(filter As String, LocationCodeID As Integer, UserID As Integer, userS As String) As DataSet
        ' Loads the location data for one screen, chosen by filter. loc_treeview returns every
        ' location and every location-to-code link. loc_calculation returns one location, its
        ' codes and its item-level entries. loc_admin adds account counts and descriptions. An
        ' unknown filter leaves the text empty, so Fill fails and an empty DataSet comes back.
        Dim comm As SqlCommand
        Dim dt As DataSet
        Dim textForLoading As String = ""
        If filter = "loc_treeview" Then
            ' Labels are built in SQL. A location reads Code: Name, and a tax code VAT at rate 20
            ' named Standard reads VAT:  20.00%  Standard, because the rate is cast to
            ' decimal(19,2) first. LocationCodeID on each code row lets the caller place it under
            ' its location.
            textForLoading = "Select loc.Code+': '+ loc.CodeName as Code,loc.CodeID as LocationCodeID from cmp_locs loc" & _
                       " order by loc.Code; " & _
                       " Select tx.Code+ ':  '+convert(nvarchar(50),convert(decimal(19,2),tx.Rate))+'%  '+ tx.CodeName as TaxCode,tx.CodeID as TaxCodeID,loc.LCodeID as LocationCodeID" & _
                       " from cmp_code tx" & _
                       " join cmp_ltcode loc on tx.CodeID=loc.CodeID " & _
                       " order by tx.Code"
        ElseIf filter = "loc_calculation" Then
            ' Three result sets in order: the location, its tax codes with rate, shipping and
            ' Accum flags, and the items that carry their own tax code for that location.
            textForLoading = "Select loc.Code, loc.CodeName,loc.CodeID from cmp_locs loc where loc.CodeID=@LocationCodeID order by loc.Code; " & _
             " Select tx.CodeID as TaxCodeID,tx.Code as TaxCode,tx.Rate as TaxRate,tx.Shipping as TaxShipping,tx.Accum " & _
             "from cmp_code tx join cmp_ltcode loc on tx.CodeID=loc.CodeID " & _
             "where loc.LCodeID=@LocationCodeID order by tx.Code ; " & _
             " Select invtax.ItemNumber,tx.Code as TaxCode,tx.Rate as TaxRate,tx.CodeID as TaxCodeID " & _
             "from inv_item_tx invtax join cmp_code tx on invtax.CodeID=tx.CodeID where invtax.LCodeID = @LocationCodeID Order By invtax.ItemNumber"
        ElseIf filter = "loc_admin" Then
            ' Same three sets as loc_calculation, plus supplier and customer counts on the
            ' location row and descriptions on the code and item rows; the item set joins inv_in,
            ' so an item entry without a matching inventory row is left out.
            textForLoading = "Select loc.Code, loc.CodeName,isnull((Select Count(pl.LocCodeID) from pl_acc pl where pl.LocCodeID = loc.CodeID),0) as SupplierCount," & _
             "isnull((Select Count(sl.LocCodeID) from sl_acc sl where sl.LocCodeID = loc.CodeID),0) as CustomerCount,loc.CodeID as LocationCodeID " & _
             "from cmp_locs loc where loc.CodeID=@LocationCodeID order by loc.Code; " & _
             " Select tx.CodeID as TaxCodeID,tx.Code as TaxCode,tx.CodeName as [Description],tx.Rate as TaxRate,tx.Shipping as TaxShipping,tx.Accum " & _
             "from cmp_code tx join cmp_ltcode loc on tx.CodeID=loc.CodeID " & _
             "where loc.LCodeID=@LocationCodeID order by tx.Code ; " & _
             " Select inv.ItemNumber,inv.ItemDesc as [Description],tx.Code as TaxCode,tx.Rate as TaxRate,tx.CodeID as TaxCodeID " & _
             "from inv_item_tx invtax join inv_in inv on invtax.ItemNumber=inv.ItemNumber join cmp_code tx on invtax.CodeID=tx.CodeID" & _
             " where invtax.LCodeID = @LocationCodeID Order By invtax.ItemNumber"
        End If
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim adapter As New SqlDataAdapter
        dt = New DataSet
        comm = New SqlCommand(textForLoading, conn)
        ' The parameter is supplied for every filter, including loc_treeview, whose text does not
        ' refer to it.
        comm.Parameters.Add("@LocationCodeID", SqlDbType.Int, 50).Value = LocationCodeID
        comm.CommandType = CommandType.Text
        adapter.SelectCommand = comm
        Try
            adapter.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 13"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Links a tax code to a location or removes that link, and stamps the location's LastUpdated
    ''' in the same batch without a transaction. An unknown updateAction leaves the text empty and
    ''' returns 0.
    ''' </summary>
    Public Shared Function TaxLocationsTaxCodesUpdate(LocationCodeID As Integer, TaxCodeID As Integer, updateAction As String, UserID As Integer, userS As String) As Integer
        Dim comm As SqlCommand
        Dim flag As Integer = 99
        Dim comm_txt As String = ""
        If updateAction = "insert" Then
            comm_txt = "insert cmp_ltcode (CodeID,LCodeID) " & _
                " Values(@TaxCodeID,@LocationCodeID) " & _
                "update cmp_locs set LastUpdated=getdate() where CodeID=@LocationCodeID"
        ElseIf updateAction = "delete" Then
            comm_txt = "delete cmp_ltcode where CodeID=@TaxCodeID and LCodeID=@LocationCodeID " & _
                " update cmp_locs set LastUpdated=getdate() where CodeID=@LocationCodeID"
        End If
        Dim conn As New SqlConnection(My.Settings.connectionString)
        comm = New SqlCommand(comm_txt, conn)
        comm.Parameters.Add("@LocationCodeID", SqlDbType.Int, 50).Value = LocationCodeID
        comm.Parameters.Add("@TaxCodeID", SqlDbType.Int, 50).Value = TaxCodeID
        comm.CommandType = CommandType.Text
        Try
            conn.Open()
            comm.ExecuteNonQuery()
        Catch ex As Exception
            flag = 0
            Dim msg As String = "cpDB , Error 14"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return flag
    End Function
    ''' <summary>
    ''' Adds or removes one item-level tax entry keyed by item number, location and tax code.
    ''' Deleting an entry that does not exist affects no row and still returns 99.
    ''' </summary>
    Public Shared Function ItemTaxCodesUpdate(ItemNumber As String, LocationCodeID As Integer, TaxCodeID As Integer, updateAction As String, UserID As Integer, userS As String) As Integer
        Dim comm As SqlCommand
        Dim flag As Integer = 99
        Dim comm_txt As String = ""
        If updateAction = "insert" Then
            comm_txt = "Insert inv_item_tx(ItemNumber,LCodeID,CodeID) Values(@ItemNumber,@LocationCodeID,@TaxCodeID)"
        ElseIf updateAction = "delete" Then
            comm_txt = "Delete inv_item_tx where ItemNumber=@ItemNumber and LCodeID=@LocationCodeID and CodeID=@TaxCodeID"
        End If
        Dim conn As New SqlConnection(My.Settings.connectionString)
        comm = New SqlCommand(comm_txt, conn)
        comm.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        comm.Parameters.Add("@LocationCodeID", SqlDbType.Int, 50).Value = LocationCodeID
        comm.Parameters.Add("@TaxCodeID", SqlDbType.Int, 50).Value = TaxCodeID
        comm.CommandType = CommandType.Text
        Try
            conn.Open()
            comm.ExecuteNonQuery()
        Catch ex As Exception
            flag = 0
            Dim msg As String = "cpDB , Error 15"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return flag
    End Function
    '5.4.1.3 Tax Codes
    Public Shared Function TaxCodeUpdate(TaxCodeID As Integer, TaxCode As String, TaxRate As Decimal, TaxDescription As String, TaxShipping As Boolean, accum As Boolean, updateAction As String, UserID As Integer, userS As String) As Integer
        ' Creates, edits or deletes a tax code inside one transaction. Insert returns the new
        ' CodeID, update and delete return 99, and any failure returns 0.
        Dim comm As SqlCommand
        Dim flag As Integer = 99
        Dim comm_txt As String = ""
        If updateAction = "insert" Then
            comm_txt = "insert cmp_code(Code, Rate, CodeName,DateRaised, LastUpdated, Shipping,Accum) Values(@TaxCode,@TaxRate,@TaxDescription,getdate(),getdate(),@TaxShipping,@Accum) " & _
                " Select Scope_Identity()"
        ElseIf updateAction = "delete" Then
            ' Deleting a code first removes its item entries, then sets CodeID to 0 on purchase
            ' and sales tax transactions so those rows remain without pointing at the code, then
            ' removes its location links, and only then deletes the code row.
            comm_txt = "Delete inv_item_tx where CodeID=@TaxCodeID " & _
                " update pj_tx_trn set CodeID=0 where CodeID=@TaxCodeID " & _
                " update sj_tx_trn set CodeID=0 where CodeID=@TaxCodeID " & _
                " delete cmp_ltcode where CodeID=@TaxCodeID " & _
                " delete cmp_code where CodeID=@TaxCodeID "
        ElseIf updateAction = "update" Then
            comm_txt = "Update cmp_code set Code=@TaxCode,Rate=@TaxRate,CodeName=@TaxDescription,LastUpdated=getdate()," & _
                "Shipping=@TaxShipping,Accum=@Accum where CodeID=@TaxCodeID"
        End If
        Dim conn As New SqlConnection(My.Settings.connectionString)
        conn.Open()
        Dim trans As SqlTransaction = conn.BeginTransaction
        comm = New SqlCommand(comm_txt, conn, trans)
        comm.Parameters.Add("@TaxCodeID", SqlDbType.Int, 50).Value = TaxCodeID
        comm.Parameters.Add("@TaxCode", SqlDbType.NVarChar, 50).Value = TaxCode
        comm.Parameters.Add("@TaxRate", SqlDbType.Decimal, 50).Value = TaxRate
        comm.Parameters.Add("@TaxDescription", SqlDbType.NVarChar, 125).Value = TaxDescription
        comm.Parameters.Add("@TaxShipping", SqlDbType.Bit, 50).Value = TaxShipping
        comm.Parameters.Add("@Accum", SqlDbType.Bit, 50).Value = accum
        comm.CommandType = CommandType.Text
        Try
            If updateAction = "insert" Then
                ' Same pattern as TaxLocationUpdate: the identity from Scope_Identity is converted
                ' and returned as the flag.
                flag = Convert.ToInt32(comm.ExecuteScalar())
            Else
                comm.ExecuteNonQuery()
            End If
            trans.Commit()
        Catch ex As Exception
            ' Rollback undoes every statement of the batch, so a failed delete leaves
            ' transactions, links and the code as they were.
            trans.Rollback()
            flag = 0
            Dim msg As String = "cpDB , Error 16"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return flag
    End Function
    ''' <summary>
    ''' Lists all tax codes by code; Usage counts the locations linked to each code, so 0 means the
    ''' code exists but is assigned to no location.
    ''' </summary>
    Public Shared Function TaxCodesLoad(UserID As Integer, userS As String) As DataTable
        Dim comm As SqlCommand
        Dim dt As DataTable
        Dim textForLoading As String = ""
        textForLoading = " Select tx.Code as TaxCode,tx.Rate as TaxRate,tx.CodeName as [Description],tx.Shipping as TaxShipping,tx.Accum,tx.LastUpdated,tx.CodeID as TaxCodeID," & _
                "isnull((Select count(loc.LCodeID) from cmp_ltcode loc where loc.CodeID=tx.CodeID),0) as Usage " & _
                " from cmp_code tx  " & _
                " order by tx.Code"
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim adapter As New SqlDataAdapter
        dt = New DataTable("nodata")
        comm = New SqlCommand(textForLoading, conn)
        comm.CommandType = CommandType.Text
        adapter.SelectCommand = comm
        Try
            adapter.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 17"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
#End Region
    '5.5 Inventory Branches
#Region "Inventory Branches"
    ''' <summary>
    ''' Adds, renames or deletes an inventory branch in a transaction. Insert returns the new
    ''' AccountID; update and delete return the row count from ExecuteNonQuery, so an update that
    ''' matches no branch returns 0, the same value as a failure.
    ''' </summary>
    Public Shared Function InventoryBranchUpdate(AccountID As Integer, AccountName As String, updateAction As String, UserID As Integer, UserS As String) As Integer
        Dim comm As SqlCommand
        Dim flag As Integer = 99
        Dim comm_txt As String = ""
        If updateAction = "insert" Then

            comm_txt = " Insert br_dt(AccountName,LastUpdated) " & _
                " Values(@AccountName,getdate()) " & _
                " Select Scope_Identity()"
        ElseIf updateAction = "update" Then
            comm_txt = "update br_dt set AccountName=@AccountName, LastUpdated=getdate() where AccountID=@AccountID"
        ElseIf updateAction = "delete" Then
            ' Deleting a branch also sets BranchID to 0 on the ext_inv_mov rows that carried its
            ' ID, so those rows remain without a branch.
            comm_txt = "Delete br_dt where AccountID=@AccountID" & _
                " Update ext_inv_mov set BranchID=0 where BranchID=@AccountID"
        End If
        Dim conn As New SqlConnection(My.Settings.connectionString)
        conn.Open()
        Dim trans As SqlTransaction = conn.BeginTransaction
        comm = New SqlCommand(comm_txt, conn, trans)
        comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        comm.Parameters.Add("@AccountName", SqlDbType.NVarChar, 125).Value = AccountName
        comm.CommandType = CommandType.Text
        Try
            If updateAction = "insert" Then
                flag = Convert.ToInt32(comm.ExecuteScalar())
            Else
                flag = comm.ExecuteNonQuery()
            End If
            trans.Commit()
        Catch ex As Exception
            flag = 0
            trans.Rollback()
            Dim msg As String = "cpDB , Error 18"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return flag
    End Function
    ''' <summary>
    ''' Lists every branch with its ID and last update, sorted by name; an empty table named nodata
    ''' comes back on failure.
    ''' </summary>
    Public Shared Function InventoryBranchIndexLoad(UserID As Integer, userS As String) As DataTable
        Dim comm As SqlCommand
        Dim dt As DataTable
        Dim textForLoading As String = "Select AccountID,AccountName,LastUpdated from br_dt order by AccountName"
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim adapter As New SqlDataAdapter
        dt = New DataTable("nodata")
        comm = New SqlCommand(textForLoading, conn)
        comm.CommandType = CommandType.Text
        adapter.SelectCommand = comm
        Try
            adapter.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 19"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
#End Region
    '5.6 Ordering and Label Text
#Region "Ordering and Label Text"
    ''' <summary>
    ''' Reads the numbering settings of the company: for each document kind a counter, prefix,
    ''' suffix and digit count. The generator methods below turn these columns into finished
    ''' numbers.
    ''' </summary>
    Public Shared Function loadPrefixDetails(AccountID As Integer, UserID As Integer, userS As String) As DataTable
        Dim cmd As String = "select oeCount,oePrefix,oeSuffix,oeSize,shCount,shPrefix,shSuffix,shSize," & _
            "soCount,soPrefix,soSuffix,soSize,invCount,invSuffix,invPrefix,invSize,qCount,qPrefix,qSize,qSuffix," & _
            "qCountP,qPrefixP,qSizeP,qSuffixP,ltCount,ltPrefix,ltSize,ltSuffix," & _
            "drPrefix,drCount,drSize,drSuffix,crPrefix,crCount,crSize,crSuffix," & _
            "serPrefix,serCount,serSize,serSuffix from cmp_dt" & _
             " where AccountID=@AccountID"
        Dim dt As New DataTable("nodata")
        Try
            Dim connection As New SqlConnection(My.Settings.connectionString)
            Dim adapter As New SqlDataAdapter
            Dim command As New SqlCommand(cmd, connection)
            command.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
            command.CommandType = CommandType.Text
            adapter.SelectCommand = command
            adapter.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "cpDB, Error 20"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Saves counter, prefix, suffix and size for the numbering kind named by category. The counter
    ''' holds the last number issued and each generator adds one first, so StartNo 100 makes the
    ''' next sales order number 101. An unknown category leaves the text empty and returns 0.
    ''' </summary>
    Public Shared Function updateCountSettings(AccountID As Integer, Prefix As String, StartNo As Long, Suffix As String, Size As Integer, category As String, UserID As Integer, userS As String) As Integer
        Dim comm As SqlCommand
        Dim flag As Integer = 99
        Dim comm_txt As String = ""
        If category = "oe" Then
            'ordering expenses
            comm_txt = "Update cmp_dt set oeCount=@StartNo, oePrefix=@Prefix,oeSuffix =@Suffix,oeSize=@Size  where AccountID=@AccountID"
        ElseIf category = "so" Then
            'sales order
            comm_txt = "Update cmp_dt set soCount=@StartNo, soPrefix=@Prefix,soSuffix=@Suffix,soSize=@Size  where AccountID=@AccountID"
        ElseIf category = "sh" Then
            'shipping
            comm_txt = "Update cmp_dt set shCount=@StartNo,shPrefix=@Prefix,shSuffix=@Suffix,shSize=@Size  where AccountID=@AccountID"
        ElseIf category = "inv" Then
            'sales invoices
            comm_txt = "Update cmp_dt set invCount=@StartNo,invPrefix=@Prefix,invSuffix=@Suffix,invSize=@Size  where AccountID=@AccountID"
        ElseIf category = "quo" Then
            ' quo and quoP keep separate counters; GetQuoID reads the q columns for SourceID 1 and
            ' the qP columns for SourceID 2.
            comm_txt = "Update cmp_dt set qCount=@StartNo,qPrefix=@Prefix,qSuffix=@Suffix,qSize=@Size  where AccountID=@AccountID"
        ElseIf category = "quoP" Then
            comm_txt = "Update cmp_dt set qCountP=@StartNo,qPrefixP=@Prefix,qSuffixP=@Suffix,qSizeP=@Size  where AccountID=@AccountID"
        ElseIf category = "lt" Then
            'lot numbers
            comm_txt = "Update cmp_dt set ltCount=@StartNo,ltPrefix=@Prefix,ltSuffix=@Suffix,ltSize=@Size  where AccountID=@AccountID"
        ElseIf category = "dr" Then
            'debit notes
            comm_txt = "Update cmp_dt set drCount=@StartNo,drPrefix=@Prefix,drSuffix=@Suffix,drSize=@Size  where AccountID=@AccountID"
        ElseIf category = "cr" Then
            'credit notes
            comm_txt = "Update cmp_dt set crCount=@StartNo,crPrefix=@Prefix,crSuffix=@Suffix,crSize=@Size  where AccountID=@AccountID"
        ElseIf category = "ser" Then
            'serial numbers 
            comm_txt = "Update cmp_dt set serCount=@StartNo,serPrefix=@Prefix,serSuffix=@Suffix,serSize=@Size  where AccountID=@AccountID"
        End If
        Dim conn As New SqlConnection(My.Settings.connectionString)
        comm = New SqlCommand(comm_txt, conn)
        comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        ' StartNo arrives as Long but is sent as Int, matching the int counters that the generator
        ' batches declare.
        comm.Parameters.Add("@StartNo", SqlDbType.Int, 50).Value = StartNo
        comm.Parameters.Add("@Prefix", SqlDbType.NVarChar, 50).Value = Prefix
        comm.Parameters.Add("@Suffix", SqlDbType.NVarChar, 50).Value = Suffix
        comm.Parameters.Add("@Size", SqlDbType.Int, 50).Value = Size
        comm.CommandType = CommandType.Text
        Try
            conn.Open()
            comm.ExecuteNonQuery()
        Catch ex As Exception
            flag = 0
            Dim msg As String = "cpDB , Error 21"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return flag
    End Function
    ''' <summary>
    ''' Issues the next sales order number as prefix, counter padded to Size digits, then suffix.
    ''' Returns an empty string when the account row is missing or anything fails.
    ''' </summary>
    Public Shared Function soGetOrderID(AccountID As Integer, UserID As Integer, userS As String) As String
        Dim comm As SqlCommand
        Dim ID As String
        ID = ""
        ' In the update, @ID=soCount=soCount+1 increments the column and copies the new value into
        ' @ID within one statement, so the read and the increment happen in a single row update
        ' and concurrent callers each get a different counter.
        Dim cmdt As String
        ' The Declare and the Update into variables produce no result set, so the
        ' final Select is the only one the reader sees.
        cmdt = "Declare @ID int,@prefix nvarchar(50),@suffix nvarchar(50),@size int " & _
        " Update cmp_dt set @ID=soCount=soCount+1,@prefix=soPrefix,@suffix=soSuffix,@size=soSize where AccountID=@AccountID " & _
        " Select @Prefix as Prefix,@ID as ID, @Suffix as Suffix, @size as Size"
        Try
            Using conn As New SqlConnection(My.Settings.connectionString)
                conn.Open()
                comm = New SqlCommand(cmdt, conn)
                comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
                comm.CommandType = CommandType.Text
                Dim dr As SqlDataReader = comm.ExecuteReader()
                ' The loop walks every result set the batch returns and keeps whatever row it read
                ' last, so the result does not depend on how many sets come before the final
                ' Select.
                Do
                    While dr.Read()
                        ' Size becomes a standard format such as D6, so prefix SO-, counter 42,
                        ' size 6 and an empty suffix give SO-000042. A NULL size gives plain D
                        ' with no padding, and a NULL counter makes Convert.ToInt32 throw, which
                        ' returns the empty string.
                        ID = dr(0).ToString() & Convert.ToInt32(dr(1)).ToString("D" & dr(3).ToString()) & dr(2).ToString()
                    End While
                Loop While dr.NextResult()
                dr.Close()
                conn.Close()
            End Using
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 22 "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
        Return ID
    End Function
    ''' <summary>
    ''' Same increment-and-format scheme as soGetOrderID, applied to the oe counter columns.
    ''' </summary>
    Public Shared Function oeGetOrderID(AccountID As Integer, UserID As Integer, userS As String) As String
        Dim comm As SqlCommand
        Dim ID As String
        ID = ""
        Dim cmdt As String
        cmdt = "Declare @ID int,@prefix nvarchar(50),@suffix nvarchar(50),@size int " & _
        " Update cmp_dt set @ID=oeCount=oeCount+1,@Prefix=oePrefix,@Suffix=oeSuffix,@size=oeSize where AccountID=@AccountID " & _
        " Select @Prefix as Prefix,@ID as ID, @Suffix as Suffix, @size as Size"
        Try
            Using conn As New SqlConnection(My.Settings.connectionString)
                conn.Open()
                comm = New SqlCommand(cmdt, conn)
                comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
                comm.CommandType = CommandType.Text
                Dim dr As SqlDataReader = comm.ExecuteReader()
                Do
                    While dr.Read()
                        ID = dr(0) + Convert.ToInt32(dr(1)).ToString("D" & dr(3).ToString()) + dr(2)
                    End While
                Loop While dr.NextResult()
                dr.Close()
                conn.Close()
            End Using
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 23 "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
        Return ID
    End Function
    ''' <summary>
    ''' Same scheme for sales invoice numbers, using the inv counter columns.
    ''' </summary>
    Public Shared Function sjGetInvID(AccountID As Integer, UserID As Integer, userS As String) As String
        Dim comm As SqlCommand
        Dim ID As String
        ID = ""
        Dim cmdt As String
        cmdt = "Declare @ID int,@prefix nvarchar(50),@suffix nvarchar(50),@size int " & _
        " Update cmp_dt set @ID=invCount=invCount+1,@prefix=invPrefix,@suffix=invSuffix,@size=invSize where AccountID=@AccountID " & _
        " Select @Prefix as Prefix,@ID as ID, @Suffix as Suffix, @size as Size"
        Try
            Using conn As New SqlConnection(My.Settings.connectionString)
                conn.Open()
                comm = New SqlCommand(cmdt, conn)
                comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
                comm.CommandType = CommandType.Text
                Dim dr As SqlDataReader = comm.ExecuteReader()
                Do
                    While dr.Read()
                        ID = dr(0) + Convert.ToInt32(dr(1)).ToString("D" & dr(3).ToString()) + dr(2)
                    End While
                Loop While dr.NextResult()
                dr.Close()
                conn.Close()
            End Using
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 24 "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
        Return ID
    End Function
    ''' <summary>
    ''' Issues the next quotation number: SourceID 1 uses the q columns and SourceID 2 the qP
    ''' columns. Any other SourceID leaves the text empty, ExecuteReader throws, and an empty string
    ''' is returned.
    ''' </summary>
    Public Shared Function GetQuoID(AccountID As Integer, SourceID As Integer, UserID As Integer, userS As String) As String
        Dim comm As SqlCommand
        Dim ID As String
        ID = ""
        Dim cmdt As String
        cmdt = ""
        If SourceID = 1 Then
            ' This batch reads the counter into @ID, adds one to the variable and writes it back
            ' in separate statements before selecting it. If no row matches, @ID stays NULL, so
            ' formatting throws and the empty string is returned.
            cmdt = "Declare @ID int,@prefix nvarchar(50),@suffix nvarchar(50),@size int " & _
            " Select @ID=qCount,@prefix=qPrefix,@suffix=qSuffix,@size=qSize from cmp_dt where AccountID=@AccountID " & _
            " Set @ID=@ID+1 " & _
            " Update cmp_dt set qCount =@ID where AccountID=@AccountID " & _
            " Select @Prefix as Prefix,@ID as ID, @Suffix as Suffix, @size as Size"
        ElseIf SourceID = 2 Then
            cmdt = "Declare @ID int,@prefix nvarchar(50),@suffix nvarchar(50),@size int " & _
             " Select @ID=qCountP,@prefix=qPrefixP,@suffix=qSuffixP,@size=qSizeP from cmp_dt where AccountID=@AccountID " & _
             " Set @ID=@ID+1 " & _
             " Update cmp_dt set qCountP =@ID where AccountID=@AccountID " & _
             " Select @Prefix as Prefix,@ID as ID, @Suffix as Suffix, @size as Size"
        End If
        Try
            Using conn As New SqlConnection(My.Settings.connectionString)
                conn.Open()
                comm = New SqlCommand(cmdt, conn)
                comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
                comm.CommandType = CommandType.Text
                Dim dr As SqlDataReader = comm.ExecuteReader()
                Do
                    While dr.Read()
                        ID = dr(0) + Convert.ToInt32(dr(1)).ToString("D" & dr(3).ToString()) + dr(2)
                    End While
                Loop While dr.NextResult()
                dr.Close()
                conn.Close()
            End Using
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 24.5 "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
        Return ID
    End Function
    ''' <summary>
    ''' Returns a lot number. With getLastUsed False it advances the counter and returns the new
    ''' value; with True it only reads it. For a counter at 57, False returns and stores 58, while
    ''' True returns 57 and leaves it unchanged.
    ''' </summary>
    Public Shared Function LotNoGetNextSystem(AccountID As Integer, getLastUsed As Boolean, UserID As Integer, userS As String) As String
        Dim comm As SqlCommand
        Dim ID As String
        ID = ""
        Dim cmdt As String
        cmdt = ""
        If getLastUsed = False Then
            cmdt = "Declare @ID int,@prefix nvarchar(50),@suffix nvarchar(50),@size int " & _
           " Select @ID=ltCount,@prefix=ltPrefix,@suffix=ltSuffix,@size=ltSize from cmp_dt where AccountID=@AccountID " & _
           " Set @ID=@ID+1 " & _
           " Update cmp_dt set ltCount =@ID where AccountID=@AccountID " & _
           " Select @Prefix as Prefix,@ID as ID, @Suffix as Suffix, @size as Size"
        Else
            cmdt = "Declare @ID int,@prefix nvarchar(50),@suffix nvarchar(50),@size int " & _
          " Select @ID=ltCount,@prefix=ltPrefix,@suffix=ltSuffix,@size=ltSize from cmp_dt where AccountID=@AccountID " & _
          " Select @Prefix as Prefix,@ID as ID, @Suffix as Suffix, @size as Size"
        End If
        Try
            Using conn As New SqlConnection(My.Settings.connectionString)
                conn.Open()
                comm = New SqlCommand(cmdt, conn)
                comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
                comm.CommandType = CommandType.Text
                Dim dr As SqlDataReader = comm.ExecuteReader()
                Do
                    While dr.Read()
                        ID = dr(0) + Convert.ToInt32(dr(1)).ToString("D" & dr(3).ToString()) + dr(2)
                    End While
                Loop While dr.NextResult()
                dr.Close()
                conn.Close()
            End Using
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 24.6 "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
        Return ID
    End Function
    ''' <summary>
    ''' Same as LotNoGetNextSystem for serial numbers, with the branches in the other order: True
    ''' reads the last used serial, False advances and returns the next.
    ''' </summary>
    Public Shared Function SerialNoGetNextSystem(AccountID As Integer, getLastUsed As Boolean, UserID As Integer, userS As String) As String
        Dim comm As SqlCommand
        Dim ID As String
        ID = ""
        Dim cmdt As String
        cmdt = ""
        If getLastUsed = True Then
            cmdt = "Declare @ID int,@prefix nvarchar(50),@suffix nvarchar(50),@size int " & _
           " Select @ID=serCount,@prefix=serPrefix,@suffix=serSuffix,@size=serSize from cmp_dt where AccountID=@AccountID " & _
           " Select @Prefix as Prefix,@ID as ID, @Suffix as Suffix, @size as Size"
        Else
            cmdt = "Declare @ID int,@prefix nvarchar(50),@suffix nvarchar(50),@size int " & _
                                " Select @ID=serCount,@prefix=serPrefix,@suffix=serSuffix,@size=serSize from cmp_dt where AccountID=@AccountID " & _
                                " Set @ID=@ID+1 " & _
                                " Update cmp_dt set serCount =@ID where AccountID=@AccountID " & _
                                " Select @Prefix as Prefix,@ID as ID, @Suffix as Suffix, @size as Size"
        End If

        Try
            Using conn As New SqlConnection(My.Settings.connectionString)
                conn.Open()
                comm = New SqlCommand(cmdt, conn)
                comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
                comm.CommandType = CommandType.Text
                Dim dr As SqlDataReader = comm.ExecuteReader()
                Do
                    While dr.Read()
                        ID = dr(0) + Convert.ToInt32(dr(1)).ToString("D" & dr(3).ToString()) + dr(2)
                    End While
                Loop While dr.NextResult()
                dr.Close()
                conn.Close()
            End Using
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 24.7 "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
        Return ID
    End Function
#End Region

    '5.7 Reporting file storing
#Region "Document Meta"
    ''' <summary>
    ''' Records a generated document with name, path, machine, user, source, ledger and account,
    ''' time-stamped on the server by getdate. Returns 99 or 0.
    ''' </summary>
    Public Shared Function documentLogInsert(docName As String, filepath As String, SourceID As Integer, MachineName As String, Ledger As Integer, AccountID As Integer, UserID As Integer, userS As String) As Integer
        Dim comm As SqlCommand
        Dim flag As Integer = 99
        Dim comm_txt = "Insert doc_log(DateRaised,DocumentName,FilePath,UserID,MachineName,SourceID,Ledger,AccountID) " & _
            " Values(getdate(),@docName,@filepath,@UserID,@MachineName,@SourceID,@Ledger,@AccountID)"
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        ' Opened before the Try, so a connection failure is thrown to the caller rather than
        ' logged.
        conn.Open()
        comm = New SqlCommand(comm_txt, conn)
        comm.Parameters.Add("@docName", SqlDbType.NVarChar, 275).Value = docName
        comm.Parameters.Add("@filepath", SqlDbType.NVarChar, 275).Value = filepath
        ' SourceID and Ledger are sent as TinyInt, so they must lie between 0 and 255.
        comm.Parameters.Add("@SourceID", SqlDbType.TinyInt, 50).Value = SourceID
        comm.Parameters.Add("@UserID", SqlDbType.Int, 50).Value = UserID
        comm.Parameters.Add("@MachineName", SqlDbType.NVarChar, 275).Value = MachineName
        comm.Parameters.Add("@Ledger", SqlDbType.TinyInt, 50).Value = Ledger
        comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        comm.CommandType = CommandType.Text
        Try
            comm.ExecuteNonQuery()
        Catch ex As Exception
            flag = 0
            ErrorLog.WriteMsg("cpDB , Error 25", ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return flag
    End Function
    ''' <summary>
    ''' Lists logged documents in a date range, narrowed by a filter chosen from SourceID, Ledger
    ''' and AccountID, with the user name joined in.
    ''' </summary>
    Public Shared Function documentsLoad(fromDate As Date, tillDate As Date, SourceID As Integer, Ledger As Integer, AccountID As Integer, UserID As Integer, userS As String) As DataTable
        Dim condition As String = ""
        ' Any SourceID above 0 filters on SourceID alone and ignores Ledger and AccountID. With
        ' SourceID 0, Ledger 99 and AccountID 0 add no filter. Another positive Ledger with
        ' AccountID 0 filters by ledger. Ledger and AccountID both positive filter by both, so
        ' Ledger 99 with account 12 filters on ledger 99 and account 12. Any other combination,
        ' such as Ledger 0, adds no filter.
        If SourceID > 0 Then
            condition = " and SourceID=@SourceID "
        ElseIf SourceID = 0 And Ledger = 99 And AccountID = 0 Then
            condition = ""
        ElseIf SourceID = 0 And Ledger > 0 And AccountID = 0 Then
            condition = "and dc.Ledger=@Ledger"
        ElseIf SourceID = 0 And Ledger > 0 And AccountID > 0 Then
            condition = "and dc.Ledger=@Ledger and dc.AccountID=@AccountID"
        End If
        ' A document whose UserID matches no user keeps its row through the left join and shows
        ' the str_label_gen('NF') label as UserName.
        Dim command As String = "Select dc.DateRaised as Date,dc.DocumentName,dc.MachineName as Computer,dc.FilePath as FilePath,isnull(us.UserName,dbo.str_label_gen('NF')) as UserName from doc_log dc " & _
            " left join us_users us on dc.UserID=us.UserID " & _
            " where dc.DateRaised Between @fromDate and @tillDate " & condition & _
            " Order By dc.DateRaised "
        Dim table As New DataTable("nodata")
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim adapter As New SqlClient.SqlDataAdapter
        Dim comm As New SqlClient.SqlCommand(command, conn)
        comm.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        comm.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        ' All five parameters are sent whatever the filter, so SourceID and Ledger must fit
        ' TinyInt on every call, even when the chosen condition ignores them.
        comm.Parameters.Add("@SourceID", SqlDbType.TinyInt, 50).Value = SourceID
        comm.Parameters.Add("@Ledger", SqlDbType.TinyInt, 50).Value = Ledger
        comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        comm.CommandType = CommandType.Text
        adapter.SelectCommand = comm
        Try
            adapter.Fill(table)
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 26"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return table
    End Function
#End Region

    '5.8 General Ledger Templates
#Region "General Ledger Transactions"
    ''' <summary>
    ''' Creates an empty template header of the given type and returns its RecordID. The caller then
    ''' passes it as TransactionID to TemplateInsert, which adds the lines and the name.
    ''' </summary>
    Public Shared Function getTemplateNo(TypeID As Integer, UserID As Integer, userS As String) As Integer
        Dim comm As SqlCommand
        Dim templateID As Integer
        Dim comm_txt As String = "Insert cmp_template(DateRaised,TypeID)" & _
                " Values(getdate(),@TemplateTypeID)" & _
                " Select scope_identity()"
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        comm = New SqlCommand(comm_txt, conn)
        comm.Parameters.Add("@TemplateTypeID", SqlDbType.TinyInt, 50).Value = TypeID
        comm.CommandType = CommandType.Text
        Try
            conn.Open()
            ' Scope_Identity is numeric and is converted implicitly to Integer here.
            templateID = comm.ExecuteScalar
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 27"
            ErrorLog.WriteMsg(msg, ex, False)
            ' Exit Function still runs the Finally block and returns the Integer default of 0, so
            ' 0 means no template was created.
            Exit Function
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return templateID
    End Function
    ''' <summary>
    ''' Lists the templates of one type; RecordID is returned as TransactionNo, the ID that
    ''' loadTemplate, deleteTemplate and TemplateInsert take.
    ''' </summary>
    Public Shared Function loadTemplateIndex(TypeID As Integer, UserID As Integer, userS As String) As DataTable
        Dim comm As SqlCommand
        Dim adapter As New SqlDataAdapter
        Dim dt As DataTable
        Dim textForLoading As String = "Select RecordID as TransactionNo,TemplateName as Template,TypeID, DateRaised from cmp_template where TypeID=@TemplateTypeID order by RecordID"
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        comm = New SqlCommand(textForLoading, conn)
        comm.Parameters.Add("@TemplateTypeID", SqlDbType.TinyInt, 50).Value = TypeID
        comm.CommandType = CommandType.Text
        adapter.SelectCommand = comm
        dt = New DataTable("nodata")
        Try
            adapter.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 28"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Loads the lines of one template in the layout of its type. Types 22 and 33 read general
    ''' ledger lines, type 1 reads lines from any of three ledgers, and type 4 reads purchase order
    ''' item lines. Any other type leaves the text empty, the fill fails and an empty table returns.
    ''' </summary>
    Public Shared Function loadTemplate(TemplateTypeID As Integer, TransactionID As Integer, UserID As Integer, userS As String) As DataTable
        Dim adapter As New SqlDataAdapter
        Dim dt As New DataTable("nodata")
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim textForLoading As String = ""
        If TemplateTypeID = 22 Or TemplateTypeID = 33 Then
            ' The signed Amount is split into two text columns. A negative amount goes to Debit as
            ' its absolute value, and zero or positive goes to Credit: -150.00 shows Debit 150.00
            ' with Credit blank, and 75 shows Credit 75 with Debit blank.
            textForLoading = "Select isnull(gl.AccountID,0) as AccountNo,isnull(gl.AccountName,dbo.str_label_gen('NF')) as [Name]," & _
                 "case when gen.Amount<0 then convert(varchar(50),abs(gen.Amount)) else '' end as Debit, " & _
                 "case when gen.Amount>=0 then convert(varchar(50),gen.Amount) else '' end as Credit,gen.Reference as [Description] " & _
                 " from gl_bl_template gen  " & _
                 "left join gl_acc gl on gen.AccountID=gl.AccountID " & _
                 " where gen.TemplateID=@TransactionID"
        ElseIf TemplateTypeID = 1 Then
            ' The Ledger code on each line, SL, GL or PL, picks the accounts table used for the
            ' name; an unknown code or a missing account shows the str_label_gen('NF') label.
            textForLoading = "Select isnull(gen.AccountID,0) as AccountNo,isnull(case when gen.Ledger='SL' then " & _
                "(Select gl.AccountName from sl_acc gl where gl.AccountID=gen.AccountID) when gen.Ledger='GL' " & _
                " then (Select gl.AccountName from gl_acc gl where gl.AccountID=gen.AccountID) " & _
                "when gen.Ledger='PL' then (Select gl.AccountName from pl_acc gl where gl.AccountID=gen.AccountID) " & _
                "end,dbo.str_label_gen('NF'))as [Name]," & _
                "case when gen.Amount<0 then convert(varchar(50),abs(gen.Amount)) else '' end as Debit, " & _
                "case when gen.Amount>=0 then convert(varchar(50),gen.Amount) else '' end as Credit" & _
                ",gen.Reference as [Description],gen.Ledger " & _
                " from gl_bl_template gen  " & _
                " where gen.TemplateID=@TransactionID"
        ElseIf TemplateTypeID = 4 Then
            ' Left joins keep a line whose item is no longer in inv_in; defaults then fill the
            ' description, unit, lead time and Discontinued flag for such lines.
            textForLoading = "Select po.ItemNumber as ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],po.Quantity" & _
                ",isnull(uom.uomDescription,'') as Unit,isnull(inv.DefaultLeadTime,0) as DefaultLeadTime,isnull(inv.Discontinued,0) as Discontinued " & _
                " from po_template po " & _
                " left join inv_in inv on po.ItemNumber=inv.ItemNumber " & _
                " left join inv_uom uom on inv.uomID=uom.uomID " & _
                " where po.TemplateID=@TransactionID"
        End If
        Try
            Dim comm As New SqlCommand(textForLoading, conn)
            comm.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = TransactionID
            comm.CommandType = CommandType.Text
            adapter.SelectCommand = comm
            adapter.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 29"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Deletes a template: type 4 removes its purchase order lines, every other type its ledger
    ''' lines, and then the header row, all in one batch.
    ''' </summary>
    Public Shared Function deleteTemplate(TransactionID As Integer, TypeID As Integer, UserID As Integer, userS As String) As Integer
        Dim comm As SqlCommand
        Dim flag As Integer = 99
        Dim comm_txt As String
        Dim temp As String = String.Empty
        If TypeID = 4 Then
            temp = "Delete po_template where TemplateID=@TransactionID  "
        Else
            temp = "Delete gl_bl_template where TemplateID =@TransactionID  "
        End If
        ' The line delete comes first and the header delete second, both using the same
        ' TransactionID parameter.
        comm_txt = temp & " Delete cmp_template where RecordID =@TransactionID"
        Dim conn As New SqlConnection(My.Settings.connectionString)
        comm = New SqlCommand(comm_txt, conn)
        comm.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = TransactionID
        comm.CommandType = CommandType.Text
        Try
            conn.Open()
            comm.ExecuteNonQuery()
        Catch ex As Exception
            flag = 0
            Dim msg As String = "cpDB , Error 30"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return flag
    End Function
    ''' <summary>
    ''' Writes every row of dt as a template line under TransactionID and sets the template name,
    ''' all in one transaction. The table must carry the columns the parameters map to: AccountNo,
    ''' Value and Description for types 22 and 33, those plus Ledger for type 1, and ItemNumber and
    ''' Quantity for type 4.
    ''' </summary>
    Public Shared Function TemplateInsert(TemplateTypeID As Integer, dt As DataTable, tempName As String, TransactionID As Integer, UserID As Integer, userS As String) As Integer
        Dim flag As Integer = 99
        Dim conn As New SqlConnection(My.Settings.connectionString)
        ' The connection, the transaction and the row marking below run before the Try, so
        ' failures there are thrown to the caller rather than logged.
        conn.Open()
        Dim transaction As SqlTransaction = conn.BeginTransaction()
        ' AcceptChanges turns every current row into an Unchanged row and drops rows already
        ' marked deleted, so the marking loop starts from a known state.
        dt.AcceptChanges()
        Dim i As Integer
        For i = 0 To dt.Rows.Count - 1
            ' Assigning a column to itself marks the row Modified. Adapter.Update only runs its
            ' UpdateCommand for Modified rows, and that command is an INSERT here, so this makes
            ' each row insert exactly once; without it Update finds no changes and writes nothing.
            dt.Rows(i)(0) = dt.Rows(i)(0)
        Next
        Try
            Dim comm_txt As String = ""
            ' Types 22 and 33 store every line with Ledger fixed to GL, while type 1 takes the
            ' ledger from each row.
            If TemplateTypeID = 22 Or TemplateTypeID = 33 Then
                comm_txt = "insert gl_bl_template(TemplateID, AccountID, Amount, " & _
                    " Reference,Ledger) " & _
                    " Values(@TransactionID,@AccountID,@Value,@Reference,'GL')"
                Dim adapter As New SqlDataAdapter
                Dim comm As New SqlCommand(comm_txt, conn, transaction)
                comm.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = TransactionID
                ' A parameter added with a source column name takes its value from that column of
                ' each row as Update processes it.
                comm.Parameters.Add("@AccountID", SqlDbType.Int, 50, "AccountNo")
                comm.Parameters.Add("@Value", SqlDbType.Decimal, 50, "Value")
                comm.Parameters.Add("@Reference", SqlDbType.NVarChar, 75, "Description")
                comm.CommandType = CommandType.Text
                adapter.UpdateCommand = comm
                ' Update also accepts the changes of each row it writes, so after success the
                ' caller's rows are left Unchanged.
                adapter.Update(dt)
            ElseIf TemplateTypeID = 1 Then
                comm_txt = "insert gl_bl_template(TemplateID, AccountID, Amount, " & _
                    " Reference,Ledger)  " & _
                " Values(@TransactionID,@AccountID,@Value,@Reference,@Ledger)"
                Dim adapter As New SqlDataAdapter
                Dim comm As New SqlCommand(comm_txt, conn, transaction)
                comm.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = TransactionID
                comm.Parameters.Add("@AccountID", SqlDbType.Int, 50, "AccountNo")
                comm.Parameters.Add("@Reference", SqlDbType.NVarChar, 75, "Description")
                comm.Parameters.Add("@Value", SqlDbType.Decimal, 50, "Value")
                comm.Parameters.Add("@Ledger", SqlDbType.VarChar, 50, "Ledger")
                comm.CommandType = CommandType.Text
                adapter.UpdateCommand = comm
                adapter.Update(dt)
            ElseIf TemplateTypeID = 4 Then
                comm_txt = "insert po_template(TemplateID, ItemNumber, Quantity) " & _
                " Values(@TransactionID,@ItemNumber,@Quantity)"
                Dim adapter As New SqlDataAdapter
                Dim comm As New SqlCommand(comm_txt, conn, transaction)
                comm.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = TransactionID
                comm.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50, "ItemNumber")
                comm.Parameters.Add("@Quantity", SqlDbType.Int, 50, "Quantity")
                comm.CommandType = CommandType.Text
                adapter.UpdateCommand = comm
                adapter.Update(dt)
            End If
            ' The name is set in the same transaction as the lines, so a failure keeps neither. An
            ' unknown TemplateTypeID writes no lines but still sets the name and returns 99.
            Dim comm2 As New SqlCommand("Update cmp_template set TemplateName=@TempName where RecordID=@TransactionID", conn, transaction)
            comm2.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = TransactionID
            comm2.Parameters.Add("@TempName", SqlDbType.NVarChar, 150).Value = tempName
            comm2.CommandType = CommandType.Text
            comm2.ExecuteNonQuery()
            transaction.Commit()
        Catch ex As Exception
            flag = 0
            ' Rollback removes every line already inserted by this call, so the template is not
            ' left half filled.
            transaction.Rollback()
            Dim msg As String = "cpDB, Error 31"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return flag
    End Function
    ''' <summary>
    ''' Renames a template without touching its lines; returns 99 or 0.
    ''' </summary>
    Public Shared Function updateTemplate(TransactionID As Integer, TemplateName As String, UserID As Integer, userS As String) As Integer
        Dim flag As Integer = 99
        Dim conn As New SqlConnection(My.Settings.connectionString)
        conn.Open()
        Try
            Dim command As String = ""
            Dim comm As New SqlCommand("Update cmp_template set TemplateName=@TempName where RecordID=@TransactionID", conn)
            comm.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = TransactionID
            comm.Parameters.Add("@TempName", SqlDbType.NVarChar, 150).Value = TemplateName
            comm.CommandType = CommandType.Text
            comm.ExecuteNonQuery()
        Catch ex As Exception
            flag = 0
            Dim msg As String = "cpDB , Error 32"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return flag
    End Function
#End Region
    '5.9 mail server Details
#Region "Mail Server details"
    ''' <summary>
    ''' Reads the outgoing mail settings of the company as one row, with columns renamed to the
    ''' names callers read.
    ''' </summary>
    Public Shared Function loadMailServerDetails(AccountID As Integer, UserID As Integer, userS As String) As DataTable
        Dim table As New DataTable("nodata")
        table.MinimumCapacity = 1
        Try
            Dim connection As New SqlConnection(My.Settings.connectionString)
            Dim adapter As New SqlDataAdapter
            Dim command As String = "Select mailServer as Server,mailUserName as UserName,mailPassword as Password,mailSSL as enableSSL," & _
                "mailHTML as bodyHTML,mailPortNo as PortNo,mailSMTPAlways as SMTPAlways from cmp_dt" & _
                " where AccountID=@AccountID"
            Dim comm As New SqlCommand(command, connection)
            comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
            comm.CommandType = CommandType.Text
            adapter.SelectCommand = comm
            adapter.Fill(table)
        Catch ex As Exception
            Dim msg As String = "cpDB, Error 33"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
        Return table
    End Function

    ''' <summary>
    ''' Saves the outgoing mail settings of the company; the FROM clause names the same table as the
    ''' update, so the same single account row is changed.
    ''' </summary>
    Public Shared Function updateMailServer(AccountID As Integer, Server As String, UserName As String, Password As String, enableSSL As Boolean, mailHTML As Boolean, PortNo As Integer, SMTPAlways As Boolean, UserID As Integer, userS As String) As Integer
        Dim flag As Integer = 99
        Dim conn As New SqlConnection(My.Settings.connectionString)
        conn.Open()
        Try
            Dim command As String = "Update cmp_dt set mailServer=@Server,mailUserName=@UserName,mailPassword = @Password," & _
                "mailSSL =@enableSSL,mailHTML=@mailHTML,mailPortNo=@PortNo,mailSMTPAlways=@SMTPAlways from cmp_dt where AccountID=@AccountID"
            Dim comm As New SqlCommand(command, conn)
            comm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
            comm.Parameters.Add("@Server", SqlDbType.NVarChar, 50).Value = Server
            comm.Parameters.Add("@UserName", SqlDbType.NVarChar, 50).Value = UserName
            comm.Parameters.Add("@Password", SqlDbType.NVarChar, 50).Value = Password
            comm.Parameters.Add("@mailHTML", SqlDbType.Bit, 50).Value = mailHTML
            comm.Parameters.Add("@enableSSL", SqlDbType.Bit, 50).Value = enableSSL
            comm.Parameters.Add("@PortNo", SqlDbType.Int, 50).Value = PortNo
            comm.Parameters.Add("@SMTPAlways", SqlDbType.Bit, 50).Value = SMTPAlways
            comm.CommandType = CommandType.Text
            comm.ExecuteNonQuery()
        Catch ex As Exception
            flag = 0
            Dim msg As String = "cpDB , Error 34"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return flag
    End Function
#End Region

    '5.10 custom labels
#Region "Custom labels"
    ''' <summary>
    ''' Lists all custom labels ordered by category and default text; Category is derived from
    ''' TypeID 1 to 4, and any other TypeID yields NULL.
    ''' </summary>
    Public Shared Function CustomLabelsLoad(UserID As Integer, userS As String) As DataTable
        Dim comm As SqlCommand
        Dim flag As Integer = 99
        Dim adapter As SqlDataAdapter
        Dim textForLoading As String = "Select RecordID, case TypeID when 1 then 'Shipping' when 2 then'Accounts' " & _
            "when 3 then'Sales' when 4 then 'Purchasing' end as Category, LabelD as DefaultLabel,LabelUD as CustomLabel,LastUpdated,Code " & _
            " from cmp_clabels " & _
            " order by TypeID, LabelD "
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        adapter = New SqlDataAdapter
        Dim dt As New DataTable("nodata")
        comm = New SqlCommand(textForLoading, conn)
        comm.CommandType = CommandType.Text
        adapter.SelectCommand = comm
        Try
            adapter.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "cpDB , Error 35"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Only the update action is handled: it replaces the custom text of one label and stamps
    ''' LastUpdated. Any other updateAction leaves the command empty, so execution throws and 0 is
    ''' returned.
    ''' </summary>
    Public Shared Function CustomLabelsLoadUpdate(RecordID As Integer, CustomLabel As String, updateAction As String, UserID As Integer, userS As String) As Integer
        Dim comm As SqlCommand
        Dim flag As Integer = 99
        Dim comm_txt = ""
        If updateAction = "update" Then
            comm_txt = "update cmp_clabels set LabelUD=@LabelUD,LastUpdated=getdate() where RecordID=@RecordID"
        End If
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        comm = New SqlCommand(comm_txt, conn)
        comm.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = RecordID
        comm.Parameters.Add("@LabelUD", SqlDbType.NVarChar, 75).Value = CustomLabel
        comm.CommandType = CommandType.Text
        Try
            conn.Open()
            comm.ExecuteNonQuery()
        Catch ex As Exception
            flag = 0
            Dim msg As String = "cpDB , Error 36"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return flag
    End Function
#End Region


End Class
