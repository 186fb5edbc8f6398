' Reads sales and purchase ledger data from SQL Server into DataTables and DataSets for forms, and
' runs one transactional update that moves order lines and a shipment to another account. Every
' member is Shared and stands alone: each builds its own SqlConnection from
' My.Settings.connectionString, binds parameters, lets a SqlDataAdapter fill the result, and
' closes the connection in Finally. Read failures are caught and passed to ErrorLog.WriteMsg with
' a numbered "SJ , Error" tag, so callers get back whatever was filled (often nothing) instead of
' an exception. InvoicesPaymentsLoad takes its SQL from two private builders that pick table names
' from the "SL" or "PL" ledger code, and JournalLoad hands off to a private invoice-number lookup.
' changeAccountBeforeInvoicing is the only method that writes; it returns 99 after a commit and 0
' after a rollback.
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient

''' <summary>
''' Holds no state, so callers use the Shared members directly without creating an instance.
''' </summary>
Public Class sjDB

    Public Shared Function loadShippingRefs(IssueID As Integer, UserID As Integer, userS As String) As DataTable
        Dim myConnection As New SqlConnection(My.Settings.connectionString)
        Dim myAdapter As New SqlDataAdapter
        Dim mySelectQuery As New SqlCommand("gl_sh_load", myConnection)
        mySelectQuery.Parameters.Add("@IssueID", SqlDbType.Int, 50).Value = IssueID

        mySelectQuery.CommandType = CommandType.StoredProcedure
        myAdapter.SelectCommand = mySelectQuery

        ' The "nodata" name is set whether or not rows are later filled, so callers cannot tell an
        ' empty result from a failure by the table name.
        Dim myTable As New DataTable("nodata")


        Try
            ' Fill opens the closed connection itself and closes it again afterwards, which is why
            ' no explicit Open appears; the Close in Finally also runs when Fill throws.
            myAdapter.Fill(myTable)
        Catch ex As Exception
            Dim myErrDescription As String = "SJ , Error 1 "
            ErrorLog.WriteMsg(myErrDescription, ex, False)

        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return myTable
    End Function

    ''' <summary>
    ''' Loads order lines either for one shipment or for one account, status, ship-method and
    ''' address combination. RefID takes precedence: with RefID 7 and AlternateAccountID 12 only
    ''' w.IssueID=7 filters, and the other four filter values are ignored.
    ''' </summary>
    Public Shared Function loadShippingRefDetails(RefID As Integer, AlternateAccountID As Integer, StatusID As Integer, ShipMethodID As Integer, AddressID As Integer, UserID As Integer, userS As String) As DataSet
        Dim myConnection As New SqlConnection(My.Settings.connectionString)
        Dim guide As String = ""
        Dim mySelectQuery As SqlCommand
        ' When RefID and AlternateAccountID are both 0 or less, guide stays empty and the query
        ' returns every row of ar_oe_lns.
        If RefID > 0 Then
            guide = " where w.IssueID=@RefID  "
        Else
            If AlternateAccountID > 0 Then
                guide = " where w.AccountID=@AccountID and w.StatusID=@StatusID and w.DispMethodID=@ShipMethodID and w.AddressID=@AddressID  "
            End If
        End If

        ' Quantity is Disp divided by uomMultiple and converted to int, so Disp 25 with
        ' uomMultiple 10 gives 2; UnitPrice is scaled the other way, so 1.2 × rate 1.1 × 10 gives
        ' 13.20000; ItemDiscount turns a fraction such as 0.05 into 5. The serial join only
        ' matches when SerialID is above 0, leaving SerialNo as an empty string otherwise.
        Dim SQL As String = " Select w.WorkOrder as [LineNo],w.ItemNumber,isnull(i.ItemDesc,dbo.str_label_gen('NF')) as [Description],w.ContractNo,w.OrderPO,convert(int,w.Disp/w.uomMultiple) as Quantity," _
        & "isnull(uom.uomDescription,'') as Unit," _
        & "convert(decimal(19,5),w.UnitPrice*w.ConversionRate*w.uomMultiple) as UnitPrice,w.LineDiscount*100 as ItemDiscount,w.TransactionID,w.WorkOrderID,w.SerialID, isnull(ser.RecordNo,'') as [SerialNo]  from ar_oe_lns w " _
        & " Left Join inv_in i on w.ItemNumber=i.ItemNumber " _
        & " left join inv_uom uom on w.uomID=uom.uomID " _
        & " left join inv_ser ser on w.SerialID>0 and w.SerialID=ser.RecordID " _
        & " " & guide & " order by w.WorkOrderID"
        Dim myData As New DataSet
        Dim myAdapter As New SqlDataAdapter
        mySelectQuery = New SqlCommand(SQL, myConnection)
        ' All five parameters are bound every time, though the chosen filter uses one, four or
        ' none of them; parameters the text does not reference do not cause an error.
        mySelectQuery.Parameters.Add("@RefID", SqlDbType.Int, 50).Value = RefID
        mySelectQuery.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AlternateAccountID
        mySelectQuery.Parameters.Add("@StatusID", SqlDbType.TinyInt, 50).Value = StatusID
        mySelectQuery.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = ShipMethodID
        mySelectQuery.Parameters.Add("@AddressID", SqlDbType.Int, 50).Value = AddressID

        mySelectQuery.CommandType = CommandType.Text
        myAdapter.SelectCommand = mySelectQuery
        Try
            ' Filling a DataSet creates one table per result set, named Table, Table1 and so on,
            ' so callers read this single query from Table.
            myAdapter.Fill(myData)
        Catch ex As Exception
            Dim myErrDescription As String = "SJ , Error 2 "
            ErrorLog.WriteMsg(myErrDescription, ex, False)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return myData
    End Function

    ''' <summary>
    ''' Chooses pl_inv_load for "PL" and sl_inv_load for "SL" by case-sensitive comparison; any
    ''' other Ledger leaves the command text empty, so Fill throws, the error is logged as Error 3,
    ''' and an empty DataSet is returned.
    ''' </summary>
    Public Shared Function InvoiceLinesLoad(InvoiceID As Integer, Ledger As String, UserID As Integer, userS As String) As DataSet
        Dim StoredProcedure As String = ""
        If Ledger = "PL" Then
            StoredProcedure = "pl_inv_load"
        ElseIf Ledger = "SL" Then
            StoredProcedure = "sl_inv_load"
        End If
        Dim myConnection As New SqlConnection(My.Settings.connectionString)
        Dim myAdapter As New SqlDataAdapter
        Dim mySelectQuery As New SqlCommand(StoredProcedure, myConnection)
        mySelectQuery.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = InvoiceID

        mySelectQuery.CommandType = CommandType.StoredProcedure
        myAdapter.SelectCommand = mySelectQuery

        ' Although named like a table, this is a DataSet, so each result set the procedure returns
        ' becomes a separate table.
        Dim myTable As New DataSet


        Try
            myAdapter.Fill(myTable)

        Catch ex As Exception
            Dim myErrDescription As String = "SJ , Error 3 "
            ErrorLog.WriteMsg(myErrDescription, ex, False)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return myTable
    End Function
    '-------------------------------------------------------------------------------------------------------------------------------------------------------JOURNAL------------------------------------------------------------------
    Public Shared Function JournalLoad(fromDate As DateTime, tillDate As DateTime, postfilterID As Integer, AlternateInvoiceNo As String, UserID As Integer, userS As String) As DataTable
        If AlternateInvoiceNo.Length > 0 Then
            Return getJournalByInvoiceNo(AlternateInvoiceNo)
        End If
        Dim myConnection As New SqlConnection(My.Settings.connectionString)
        Dim myAdapter As New SqlDataAdapter
        Dim myTable As New DataTable("nodata")
        Dim SQL As String
        ' postfilterID 0 filters by date with BETWEEN, which includes both ends, so a tillDate at
        ' midnight excludes entries later that same day. Total is Net+Tax+Shipping, for example
        ' 100+20+5 giving 125.
        If postfilterID = 0 Then
            SQL = " Select gl.DateRaised as [Date],gl.JournalNo as Jr,gl.AccountID as AccountNo,isnull(cu.AccountName,dbo.str_label_gen('NF')) as [Name],gl.InvoiceNo,gl.Net as SubTotal,gl.Tax as Tax,gl.Shipping,gl.Net+gl.Tax+gl.Shipping as Total,gl.Remaining,gl.Discount,gl.Posted,gl.ConversionRate,gl.TransactionID,gl.LedgerRecordID   from sj_jr_trn gl  " _
      & " left join sl_acc cu on gl.AccountID=cu.AccountID  " _
      & " where gl.DateRaised between @fromDate and @tillDate  " _
      & " order by gl.DateRaised"
            Dim mySelectQuery As New SqlCommand(SQL, myConnection)
            mySelectQuery.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
            mySelectQuery.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate

            mySelectQuery.CommandType = CommandType.Text
            myAdapter.SelectCommand = mySelectQuery
        ElseIf postfilterID = 1 Then
            ' The bit @posted is declared inside the SQL as 0, so this branch returns every
            ' unposted entry regardless of date and binds no parameters.
            SQL = "Declare @posted bit=0  " _
            & " Select gl.DateRaised as [Date],gl.JournalNo as Jr,gl.AccountID as AccountNo,isnull(cu.AccountName,dbo.str_label_gen('NF')) as [Name],gl.InvoiceNo,gl.Net as SubTotal,gl.Tax as Tax,gl.Shipping,gl.Net+gl.Tax+gl.Shipping as Total,gl.Remaining,gl.Discount,gl.Posted,gl.ConversionRate,gl.TransactionID,gl.LedgerRecordID  " _
      & " from sj_jr_trn gl   left join sl_acc cu on gl.AccountID=cu.AccountID   where Posted= @posted   " _
      & " order by gl.DateRaised"
            Dim mySelectQuery As New SqlCommand(SQL, myConnection)

            mySelectQuery.CommandType = CommandType.Text
            myAdapter.SelectCommand = mySelectQuery
        ElseIf postfilterID = 2 Then
            ' postfilterID 2 returns the same unposted rows with only the amount and ID columns,
            ' no account name join and no ordering.
            SQL = "Declare @posted bit=0  " _
      & " Select gl.AccountID as AccountNo,gl.Net as SubTotal,gl.Tax as Tax,gl.Shipping,gl.TransactionID,gl.LedgerRecordID  from sj_jr_trn gl where Posted= @posted "
            Dim mySelectQuery As New SqlCommand(SQL, myConnection)

            mySelectQuery.CommandType = CommandType.Text
            myAdapter.SelectCommand = mySelectQuery

        End If
        ' For a postfilterID other than 0, 1 or 2 no SelectCommand is set, so Fill throws, the
        ' error is logged as Error 4, and the empty "nodata" table is returned.
        Try
            myAdapter.Fill(myTable)
        Catch ex As Exception
            Dim myErrDescription As String = "SJ , Error 4 "
            ErrorLog.WriteMsg(myErrDescription, ex, False)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return myTable
    End Function

    ''' <summary>
    ''' Returns the same columns as the postfilterID 0 journal query but matched on an exact
    ''' InvoiceNo instead of dates, with no ordering; every journal entry sharing that number is
    ''' returned.
    ''' </summary>
    Private Shared Function getJournalByInvoiceNo(InvoiceNo As String) As DataTable
        Dim SQL As String = "Select gl.DateRaised as [Date],gl.JournalNo as Jr,gl.AccountID as AccountNo,isnull(cu.AccountName,dbo.str_label_gen('NF')) as [Name],gl.InvoiceNo,gl.Net as SubTotal,gl.Tax as Tax,gl.Shipping,gl.Net+gl.Tax+gl.Shipping as Total,gl.Remaining,gl.Discount,gl.Posted,gl.ConversionRate,gl.TransactionID,gl.LedgerRecordID  from sj_jr_trn gl " _
          & " left join sl_acc cu on gl.AccountID=cu.AccountID " _
          & " where gl.InvoiceNo=@InvoiceNo "
        Dim myConnection As New SqlConnection(My.Settings.connectionString)
        Dim myAdapter As New SqlDataAdapter
        Dim myTable As New DataTable("nodata")
        Dim mySelectQuery As New SqlCommand(SQL, myConnection)
        mySelectQuery.Parameters.Add("@InvoiceNo", SqlDbType.NVarChar, 50).Value = InvoiceNo

        mySelectQuery.CommandType = CommandType.Text
        myAdapter.SelectCommand = mySelectQuery

        Try
            myAdapter.Fill(myTable)
        Catch ex As Exception
            Dim myErrDescription As String = "SJ , Error 4a "
            ErrorLog.WriteMsg(myErrDescription, ex, False)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return myTable
    End Function
    ''' <summary>
    ''' Unlike its neighbours, this method builds the command inside Try, so a failure while setting
    ''' up parameters is logged as Error 5 as well as a failure during Fill.
    ''' </summary>
    Public Shared Function osInvoicesLoad(AccountID As Integer, tillDays As Integer, UserID As Integer, userS As String) As DataSet
        Dim myData As New DataSet
        Dim myConnection As New SqlConnection(My.Settings.connectionString)
        Try
            Dim myAdapter As New SqlDataAdapter
            Dim mySelectQuery As New SqlCommand("sj_os_inv_load", myConnection)
            mySelectQuery.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
            mySelectQuery.Parameters.Add("@tillDays", SqlDbType.Int, 50).Value = tillDays
            mySelectQuery.CommandType = CommandType.StoredProcedure
            myAdapter.SelectCommand = mySelectQuery
            myAdapter.Fill(myData)
        Catch ex As Exception
            Dim myErrDescription As String = "SJ , Error 5 "
            ErrorLog.WriteMsg(myErrDescription, ex, False)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return myData
    End Function

    ''' <summary>
    ''' Passes the account and an inclusive date range to sl_ledgerlog_load as DateTime2 values;
    ''' each result set of the procedure becomes a table in the returned DataSet.
    ''' </summary>
    Public Shared Function loadLedgerLog(AccountID As Integer, fromDate As DateTime, tillDate As DateTime, ShowFromLastZeroBalance As Integer, UserID As Integer, userS As String) As DataSet
        Dim myData As New DataSet

        Dim myConnection As New SqlConnection(My.Settings.connectionString)
        Dim myAdapter As New SqlDataAdapter
        Dim mySelectQuery As New SqlCommand("sl_ledgerlog_load", myConnection)
        mySelectQuery.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        mySelectQuery.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        mySelectQuery.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        mySelectQuery.CommandType = CommandType.StoredProcedure
        myAdapter.SelectCommand = mySelectQuery

        Try
            myAdapter.Fill(myData)
        Catch ex As Exception
            Dim myErrDescription As String = "SJ , Error 6 "
            ErrorLog.WriteMsg(myErrDescription, ex, False)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return myData
    End Function

    '-------------------------------------------------------------------------------------------------------------------------------------------------------GET formshelper function Query------------------------------------------------------------------
    Public Shared Function getBalanceOnly(indexKey As String, ledgerID As Integer, AlternateUserNameSearch As String, UserID As Integer, userS As String) As DataTable
        Dim SQL As String = ""
        '-----------------
        Dim guide As String = ""
        Dim myIndex As Integer = 0 '1st priority search ID
        Dim myIndexName As String = "" ' 2nd priority search Name
        If isWholeNumberDLOnly.valid(indexKey) = True Then
            guide = " where g.AccountID=@AccountID "
            myIndex = Convert.ToInt32(indexKey)
        Else
            guide = " where g.AccountName=@AccountName "
            myIndexName = indexKey
        End If
        If AlternateUserNameSearch.Length > 0 Then
            guide = " where g.UserName=@UserName "
        End If
        '-----------------
        If ledgerID = 3 Then
            SQL = " Select g.AccountName,g.AccountID,g.TypeID ,g.StatusID,g.CurrencyID,g.CreditLimit as [Limit],g.ShipMethodID,isnull(c.CurrencySymbol,'n.a.') as CurrencySymbol,g.TaxNo,g.RegionID,g.LocCodeID,isnull(c.ConversionRate,1) as ConversionRate,g.ConversionRate as GLConversionRate, g.Discount, g.Balance as BalanceValue,g.BBalance as GLBalance,isnull(g.LastUpdated,g.DateRaised) as LastUpdated,g.DateRaised,g.Website,g.UserName,g.aPassWord as [PassWord],g.rBalance as rtnBalance,g.IsActive  from sl_acc g left join cmp_cur c on g.CurrencyID = c.CurrencyID " & guide
        ElseIf ledgerID = 2 Then
            SQL = " Select g.AccountName,g.AccountID,g.TypeID,g.StatusID,g.CurrencyID,g.CreditLimit as [Limit],g.ShipMethodID ,isnull(c.CurrencySymbol,'n.a.') as CurrencySymbol,g.TaxNo,g.RegionID,g.LocCodeID ,isnull(c.ConversionRate,1) as ConversionRate,g.ConversionRate as GLConversionRate,g.Balance as BalanceValue,g.BBalance as GLBalance,isnull(g.LastUpdated,g.DateRaised) as LastUpdated,g.DateRaised,g.Website,g.UserName,g.aPassWord as [PassWord],g.rBalance as rtnBalance,g.IsActive     from pl_acc g left join cmp_cur c on g.CurrencyID = c.CurrencyID " & guide
        End If

        Dim myTable As New DataTable("nodata")
        ' MinimumCapacity only reserves space; it adds no row, so a search with no match still
        ' returns zero rows.
        myTable.MinimumCapacity = 1
        Dim myConnection As New SqlConnection(My.Settings.connectionString)
        Dim myAdapter As New SqlDataAdapter
        Dim mySelectQuery As New SqlCommand(SQL, myConnection)
        ' All three search parameters are bound on every call; the ones not named in guide carry 0
        ' or an empty string and are not used.
        mySelectQuery.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = myIndex
        mySelectQuery.Parameters.Add("@AccountName", SqlDbType.NVarChar, 100).Value = myIndexName
        mySelectQuery.Parameters.Add("@UserName", SqlDbType.NVarChar, 50).Value = AlternateUserNameSearch
        mySelectQuery.CommandType = CommandType.Text
        myAdapter.SelectCommand = mySelectQuery

        Try
            myAdapter.Fill(myTable)
        Catch ex As Exception
            Dim myErrDescription As String = "SJ , Error 7 "
            ErrorLog.WriteMsg(myErrDescription, ex, False)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return myTable
    End Function

    ''' <summary>
    ''' Binds no parameters, so the returned rows depend only on what sj_os_index produces.
    ''' </summary>
    Public Shared Function OutstandingAccountsIndex(rptType As Integer, UserID As Integer, userS As String) As DataTable
        Dim mySQL As String = "sj_os_index"
        Dim myTable As New DataTable("nodata")
        Dim myConnection As New SqlConnection(My.Settings.connectionString)
        Dim myAdapter As New SqlDataAdapter
        Dim mySelectQuery As New SqlCommand(mySQL, myConnection)
        mySelectQuery.CommandType = CommandType.StoredProcedure
        myAdapter.SelectCommand = mySelectQuery

        Try
            myAdapter.Fill(myTable)
        Catch ex As Exception
            Dim myErrDescription As String = "SJ , Error 8 "
            ErrorLog.WriteMsg(myErrDescription, ex, False)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return myTable
    End Function
    '-------------------------------------------------------------------------------------------------------------------------------------------------------INVOICES PAYMENT------------------------------------------------------------------
    Public Shared Function InvoicesPaymentsLoad(BankAccountID As Integer, AlternateByInvoiceIDOnly As Integer, fromDate As Date, tillDate As Date, Ledger As String, UserID As Integer, userS As String) As DataSet
        Dim StoredProcedure As String = ""
        ' The two tests need opposite signs of AlternateByInvoiceIDOnly, so at most one of them
        ' assigns the SQL.
        If AlternateByInvoiceIDOnly > 0 Then StoredProcedure = getSQLInvoicePaidsByInvoiceID(Ledger)
        If BankAccountID < 0 And AlternateByInvoiceIDOnly < 0 Then StoredProcedure = getSQLInvoiceAllPayments(Ledger)
        If StoredProcedure = "" Then
            ' An unrecognised Ledger puts "fail" into the FROM clauses, so the query errors at
            ' Fill and is logged as Error 9.
            Dim PaymentLedger As String = "fail" : Dim InvoiceLedger As String = "fail" : Dim sl_pl_acc As String = "fail"
            If Ledger = "SL" Then
                PaymentLedger = "sj_jr_py"
                InvoiceLedger = "sj_jr_trn"
                sl_pl_acc = "sl_acc"
            ElseIf Ledger = "PL" Then
                PaymentLedger = "pj_jr_py"
                InvoiceLedger = "pj_jr_trn"
                sl_pl_acc = "pl_acc"
            End If
            '---------------------
            StoredProcedure = " Select gl.DateRaised as [Date],isnull(ty.Code,dbo.str_label_gen('NF')) as [Type],trn.InvoiceNo,gl.JrNo as Jr,trn.AccountID as AccountNo,isnull(cu.AccountName,dbo.str_label_gen('NF')) as [Name],trn.Net+trn.Tax+trn.Shipping as InvoiceValue,gl.Amount as Paid,trn.TransactionID as InvoiceID,gl.ConversionRate " _
                  & " from " & PaymentLedger & " gl " _
                  & " join " & InvoiceLedger & " trn on gl.InvoiceID=trn.TransactionID " _
                  & " left join " & sl_pl_acc & " cu on trn.AccountID=cu.AccountID  " _
                  & " left join gl_trn_types ty on gl.TrnTypeID=ty.CodeID " _
                  & " where  gl.DateRaised between @fromDate and @tillDate and gl.AccountID=@AccountID " _
                  & " order by gl.DateRaised"
        End If

        Dim myConnection As New SqlConnection(My.Settings.connectionString)
        Dim myAdapter As New SqlDataAdapter


        Dim myTable As New DataSet
        ' The command is always sent as text, even though the variable is named StoredProcedure,
        ' and all four parameters are bound whichever of the three statements was chosen.
        Dim mySelectQuery As New SqlCommand(StoredProcedure, myConnection)
        mySelectQuery.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        mySelectQuery.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        mySelectQuery.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = BankAccountID
        mySelectQuery.Parameters.Add("@InvoiceID", SqlDbType.Int, 50).Value = AlternateByInvoiceIDOnly

        mySelectQuery.CommandType = CommandType.Text
        myAdapter.SelectCommand = mySelectQuery


        Try
            myAdapter.Fill(myTable)
        Catch ex As Exception
            Dim myErrDescription As String = "SJ , Error 9 "
            ErrorLog.WriteMsg(myErrDescription, ex, False)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return myTable
    End Function

    ''' <summary>
    ''' Lists every payment in the date range with no account filter and no ordering. PaymentAccount
    ''' joins gl_acc on the payment's account and appends its ID unless that ID is 0, so "Bank" with
    ''' AccountID 1200 becomes "Bank (1200)".
    ''' </summary>
    Private Shared Function getSQLInvoiceAllPayments(Ledger As String) As String
        Dim SQL As String = ""

        Dim PaymentLedger As String = "fail" : Dim InvoiceLedger As String = "fail"
        If Ledger = "SL" Then
            PaymentLedger = "sj_jr_py"
            InvoiceLedger = "sj_jr_trn"
        ElseIf Ledger = "PL" Then
            PaymentLedger = "pj_jr_py"
            InvoiceLedger = "pj_jr_trn"
        End If
        '---------------------
        SQL = "Select gl.DateRaised as [Date],isnull(ty.Code,dbo.str_label_gen('NF')) as [Type],trn.InvoiceNo,trn.AccountID as AccountNo,gl.JrNo as Jr,isnull(cu.AccountName,dbo.str_label_gen('NA')) +case when gl.AccountID =0 then '' else ' ('+convert(varchar(50),gl.AccountID)+')' end as [PaymentAccount],gl.Amount as [Paid],gl.InvoiceID " _
        & " from " & PaymentLedger & " gl " _
        & " join " & InvoiceLedger & " trn on gl.InvoiceID=trn.TransactionID " _
        & " left join gl_acc cu on gl.AccountID=cu.AccountID  " _
        & " left join gl_trn_types ty on gl.TrnTypeID=ty.CodeID " _
        & " where gl.DateRaised between @fromDate and @tillDate  "
        Return SQL
    End Function

    ''' <summary>
    ''' Builds two statements separated by a semicolon, so filling a DataSet gives Table holding the
    ''' invoice header with its currency and Table1 holding that invoice's payments; callers must
    ''' read the two tables by position.
    ''' </summary>
    Private Shared Function getSQLInvoicePaidsByInvoiceID(Ledger As String) As String
        Dim SQL As String = ""
        Dim PaymentLedger As String = "fail" : Dim InvoiceLedger As String = "fail" : Dim sl_pl_acc As String = "fail"
        If Ledger = "SL" Then
            PaymentLedger = "sj_jr_py"
            InvoiceLedger = "sj_jr_trn"
            sl_pl_acc = "sl_acc"
        ElseIf Ledger = "PL" Then
            PaymentLedger = "pj_jr_py"
            InvoiceLedger = "pj_jr_trn"
            sl_pl_acc = "pl_acc"
        End If
        SQL = "Select trn.DateRaised as InvoiceDate,trn.InvoiceNo,trn.AccountID as AccountNo,isnull(cu.AccountName,dbo.str_label_gen('NF')) as [Name],trn.DateRaised,trn.Net+trn.Tax+trn.Shipping as Total,isnull(cur.CurrencySymbol,dbo.str_label_gen('NF')) as [CurrencySymbol],trn.ConversionRate,trn.CurrencyID " _
            & " from " & InvoiceLedger & " trn " _
            & "  left join " & sl_pl_acc & " cu on trn.AccountID=cu.AccountID  " _
            & " left join cmp_cur cur on trn.CurrencyID=cur.CurrencyID  " _
              & " where trn.TransactionID=@InvoiceID ; " _
              & " Select gl.DateRaised as [Date],isnull(ty.Code,dbo.str_label_gen('NF')) as [Type],gl.JrNo as Jr,isnull(cu.AccountName,dbo.str_label_gen('NA')) +case when gl.AccountID =0 then '' else ' ('+convert(varchar(50),gl.AccountID)+')' end as [PaymentAccount],gl.Reference,gl.Amount as [Paid],gl.ConversionRate " _
              & " from " & PaymentLedger & " gl " _
              & " left join gl_acc cu on gl.AccountID=cu.AccountID  " _
              & " left join gl_trn_types ty on gl.TrnTypeID=ty.CodeID " _
              & " where gl.InvoiceID=@InvoiceID  "
        Return SQL
    End Function
    '-----------------------6.1----------
    Public Shared Function changeAccountBeforeInvoicing(dt As DataTable, IssueID As Integer, AccountID As Integer, UserID As Integer, userS As String) As Integer
        ' The starting value of 1.0 is always replaced by the lookup before it is used.
        Dim myConversionRate As Decimal = 1.0
        ' SalesLedger (3) selects the sales ledger, matching ledgerID 3 in getBalanceOnly. The rate is read
        ' before the transaction opens, so every row updated here gets the same rate.
        myConversionRate = dl_sp1.curDB.getAccountCurrencyConversionRate(AccountID, enum_cust_accs.SalesLedger)
        '-------------
        Dim SQL As String = "Declare @statusIDInv tinyint=21  " _
            & " update ar_oe_lns set AccountID=@AccountID, ConversionRate=@ConversionRate,AddressID=0 where TransactionID=@TransactionID and StatusID <>@statusIDInv" 'addressID 0 account primary to have the >  as default
        ' Open and BeginTransaction run outside Try, as does the rate lookup above, so a failure
        ' there reaches the caller as an exception rather than a 0 return.
        Dim myConnection As New SqlConnection(My.Settings.connectionString)
        myConnection.Open()
        Dim tmpTransaction As SqlTransaction = myConnection.BeginTransaction()
        Dim myReturnValue As Integer = 99
        Try
            For i As Integer = 0 To dt.Rows.Count - 1
                ' Each command is created with tmpTransaction because, while a transaction is
                ' pending on the connection, SqlClient refuses to execute commands that are not
                ' enlisted in it.
                Dim lineCommand As New SqlCommand(SQL, myConnection, tmpTransaction)
                lineCommand.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = dt.Rows(i).Item("TransactionID")
                lineCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
                lineCommand.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = myConversionRate
                lineCommand.CommandType = CommandType.Text


                ' The affected-row count is ignored, so a TransactionID that matches nothing or is
                ' at status 21 updates no row and is not treated as an error.
                lineCommand.ExecuteNonQuery()

            Next
            ' The shipment record is updated inside the same transaction as the lines, so lines
            ' and shipment change together or not at all.
            If IssueID > 0 Then
                Dim SQL2 As String = "Declare @statusIDInv tinyint=21  " _
               & " update ar_oe_sh set AccountID=@AccountID, ConversionRate=@ConversionRate,AddressID=0 where RecordID=@IssueID and StatusID <>@statusIDInv" 'addressID 0 account primary to have the > as default
                Dim shipmentCommand As New SqlCommand(SQL2, myConnection, tmpTransaction)
                shipmentCommand.Parameters.Add("@IssueID", SqlDbType.Int, 50).Value = IssueID
                shipmentCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
                shipmentCommand.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = myConversionRate
                shipmentCommand.CommandType = CommandType.Text

                shipmentCommand.ExecuteNonQuery()
            End If

            ' Commit runs only after every statement succeeds; any exception before it rolls back
            ' all updates already executed, including earlier lines.
            tmpTransaction.Commit()
        Catch ex As Exception
            tmpTransaction.Rollback()
            ' 0 tells the caller that nothing was saved, while the initial 99 remains as the
            ' success value.
            myReturnValue = 0
            Dim myErrDescription As String = "SJ , Error 10 "
            ErrorLog.WriteMsg(myErrDescription, ex, False)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return myReturnValue
    End Function

End Class
