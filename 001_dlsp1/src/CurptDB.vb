''' <summary>
''' Builds customer and sales report result sets by running inline SQL or stored procedures against
''' the database in My.Settings.connectionString, and returns the filled DataTable or DataSet. Every
''' method is Shared and follows the same path: pick a query from a report-type argument, create a
''' connection, command and adapter, bind parameters, call Fill, then return the result. When an
''' exception is raised inside a Try block, it is passed to ErrorLog.WriteMsg with a numbered
''' message, and the empty or partly filled result is still returned, so callers get no exception to
''' catch. No state is kept between calls. Some methods draw on oeDB and suRptDB for part of their
''' work.
''' </summary>
Public Class curptDB

    ''' <summary>
    ''' Returns one row per sl_acc account, filtered by the active flag and an optional status.
    ''' rptType chooses the extra columns. "orderlines" adds a per-account count of oe_lns rows.
    ''' "detail" adds type, region, discount, location code and tax number. "invoices" adds BBalance
    ''' as GLBalanceValue. "stripped" adds CurrencyID. Any other rptType leaves SQL empty, so Fill
    ''' throws, the error is logged and the empty "nodata" table comes back.
    ''' </summary>
    Public Shared Function RecordsListLoad(ByVal rptType As String, ByVal StatusID As Int32, ByVal ListActiveAccounts As Boolean, ByVal UserID As Integer, userS As String) As DataTable
        Dim SQL As String = ""
        Dim AdditionalSQL As String = ""
        Dim StatusSQL As String = ""
        ' A StatusID of zero or less means no status filter. Only the first three query texts
        ' append StatusSQL, so "stripped" never filters by status.
        If StatusID > 0 Then StatusSQL = " and g.StatusID=@StatusID"
        If rptType = "orderlines" Then
            ' Accounts with no currency row still appear, because the left join to cmp_cur is used
            ' and isnull puts the dbo.str_label_gen('NF') label in CurrencySymbol.
            SQL = "Select g.AccountID as AccountNo ,g.AccountName as [Name], isnull((Select count(oe.WorkOrderID) from oe_lns oe where oe.AccountID=g.AccountID),0) as Lines,g.UserName,isnull(cur.CurrencySymbol,dbo.str_label_gen('NF')) as CurrencySymbol, Balance as BalanceValue  from sl_acc g  left join cmp_cur cur on g.CurrencyID = cur.CurrencyID where g.IsActive=@IsActive " & StatusSQL & " Order By g.AccountID"
        ElseIf rptType = "detail" Then
            SQL = "Select g.AccountID as AccountNo ,g.AccountName as [Name],g.UserName,isnull(ct.TypeName,dbo.str_label_gen('NF')) as [Type] ,isnull(r.Region,dbo.str_label_gen('NF')) as Region,g.Discount,isnull(tx.Code,dbo.str_label_gen('NF')) as Code,g.TaxNo,isnull(cur.CurrencySymbol,dbo.str_label_gen('NF')) as CurrencySymbol, Balance as BalanceValue  from sl_acc g left join cmp_cur cur on g.CurrencyID = cur.CurrencyID left join inv_sp_ty ct on g.TypeID=ct.TypeID left join cu_rg r on g.RegionID=r.RegionID left join cmp_locs tx on g.LocCodeID=tx.CodeID  where g.IsActive=@IsActive " & StatusSQL & " Order By g.AccountID"
        ElseIf rptType = "invoices" Then
            SQL = "Select g.AccountID as AccountNo ,g.AccountName as [Name],g.UserName, isnull(cur.CurrencySymbol,dbo.str_label_gen('NF')) as CurrencySymbol, Balance as BalanceValue, BBalance as GLBalanceValue   from sl_acc g left join cmp_cur cur on g.CurrencyID = cur.CurrencyID where g.IsActive=@IsActive " & StatusSQL & " Order By g.AccountID"
        ElseIf rptType = "stripped" Then
            SQL = "Select g.AccountID as AccountNo,g.AccountName as [Name],g.UserName,g.CurrencyID, isnull(c.CurrencySymbol,dbo.str_label_gen('NF')) as CurrencySymbol,g.Balance as BalanceValue from sl_acc g  left join cmp_cur c on g.CurrencyID = c.CurrencyID where g.IsActive=@IsActive  order by g.AccountID"
        End If
        ' This table is returned even when Fill fails, so callers must treat an empty "nodata"
        ' table as a possible error as well as an empty result.
        Dim dt As New DataTable("nodata")
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand(SQL, conn)
        ' @StatusID is always bound, even when no query text refers to it. TinyInt holds 0 to 255,
        ' so a StatusID above 255 makes the fill fail and is logged.
        cmd.Parameters.Add("@StatusID", SqlDbType.TinyInt, 50).Value = If(StatusID > 0, StatusID, 0)
        ' True lists rows with IsActive = 1 and False lists only inactive rows. There is no value
        ' that lists both.
        cmd.Parameters.Add("@IsActive", SqlDbType.Bit, 50).Value = ListActiveAccounts
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim strMessage As String = "Customer and Sales Reports , Error  1"
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            ' Fill opens the closed connection itself and closes it again after reading. This
            ' Close also covers the case where Fill failed part way.
            If Not conn Is Nothing Then conn.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists accounts raised within the date range, oldest first, with region and currency.
    ''' </summary>
    Public Shared Function NewCustomersAdded(ByVal fromDate As DateTime, ByVal tillDate As DateTime, ByVal UserID As Integer, userS As String) As DataTable
        ' The Balance column is always an empty string literal. The numeric balance is returned
        ' separately as BalanceValue.
        Dim strSQLCurrency As String = ",isnull(c.CurrencySymbol,dbo.str_label_gen('NF')) as CurrencySymbol ,'' as Balance,Balance as BalanceValue "
        ' BETWEEN includes both ends. A tillDate at midnight therefore excludes accounts raised
        ' later that same day.
        Dim SQL As String = "Select g.DateRaised as [Date], g.AccountID as AccountNo ,g.AccountName as [Name],isnull(r.Region,dbo.str_label_gen('NF')) as Region " & strSQLCurrency & " from sl_acc g left join cmp_cur c on g.CurrencyID = c.CurrencyID left join cu_rg r on g.RegionID=r.RegionID where g.DateRaised Between @fromDate and @tillDate  Order By g.DateRaised"
        Dim dt As New DataTable("nodata")
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand(SQL, conn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2 ).Value = fromdate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2 ).Value = tillDate
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim strMessage As String = "Customer and Sales Reports , Error  2"
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If Not conn Is Nothing Then conn.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns sales totals grouped by one attribute. "invoiced_bypricetype" and
    ''' "creditnotes_byregion" run inline SQL. Four other names map to stored procedures. An
    ''' unrecognised name leaves SQL empty, so the logged failure returns an empty table.
    ''' </summary>
    Public Shared Function loadAttributeSale(ByVal Attribute As String, ByVal fromDate As DateTime, ByVal Till As DateTime, ByVal AccountID As Int32, ByVal UserID As Integer, userS As String) As DataTable
        Dim SQL As String = ""
        If Attribute = "invoiced_bypricetype" Then
            ' Net, Shipping and Tax from sj_jr_trn are summed per inv_sp_ty type name. The inner
            ' join to the transactions means types with no transactions in the range do not
            ' appear. The text never uses @AccountID, so totals cover every account.
            SQL = "Select ty.TypeName as PriceType,isnull(sum(a.Net),0) as Net,isnull(sum(a.Shipping),0) as Shipping,isnull(sum(a.Tax),0) as Tax  from inv_sp_ty ty  left join sl_acc cu on ty.TypeID = cu.TypeID  join sj_jr_trn a on cu.AccountID=a.AccountID  where a.DateRaised between @DateFrom and @DateTill  group by ty.TypeName  order by ty.TypeName"
        ElseIf Attribute = "creditnotes_byregion" Then
            ' Same shape as above, but over sj_rj_trn and grouped by cu_rg region. Regions without
            ' rows in the range are absent, and AccountID is ignored here too.
            SQL = "Select ty.Region,isnull(sum(a.Net),0) as Net,isnull(sum(a.Shipping),0) as Shipping,isnull(sum(a.Tax),0) as Tax  from cu_rg ty  left join sl_acc cu on ty.RegionID = cu.RegionID  join sj_rj_trn a on cu.AccountID=a.AccountID  where a.DateRaised between @DateFrom and @DateTill  group by ty.Region  order by ty.Region"
        ElseIf Attribute = "invoiced_byregion" Then
            SQL = "rpt_desp_reg"
        ElseIf Attribute = "item_type" Then
            SQL = "rpt_desp_itemty"
        ElseIf Attribute = "username" Then
            SQL = "rpt_desp_us"
        ElseIf Attribute = "ordertype" Then
            SQL = "rpt_desp_ty"
        End If

        Dim dt As New DataTable("nodata")
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand(SQL, conn)
        cmd.Parameters.Add("@DateFrom", SqlDbType.DateTime2 ).Value = fromDate
        cmd.Parameters.Add("@DateTill", SqlDbType.DateTime2 ).Value = Till
        ' All three parameters are sent for every attribute. Each named procedure must therefore
        ' declare @DateFrom, @DateTill and @AccountID, or SQL Server rejects the call for having
        ' too many arguments.
        cmd.Parameters.Add("@AccountID", SqlDbType.Int).Value = AccountID
        ' Only the two inline queries run as text. Every other value, including an unrecognised
        ' name with empty SQL, is sent as a procedure call.
        If Attribute = "invoiced_bypricetype" Or Attribute = "creditnotes_byregion" Then
            cmd.CommandType = CommandType.Text
        Else
            cmd.CommandType = CommandType.StoredProcedure
        End If
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim strMessage As String = "Customer and Sales Reports , Error  3"
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If Not conn Is Nothing Then conn.Close()
        End Try
        Return dt
    End Function

    Public Shared Function CustomerActivityItemShipments(ByVal fromDate As DateTime, ByVal Till As DateTime, ByVal OptionalAccountID As Integer, ByVal UserID As Integer, userS As String) As DataTable
        Dim dt As New DataTable("nodata")
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand("rpt_desp_item", conn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2 ).Value = fromdate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2 ).Value = Till
        cmd.Parameters.Add("@AccountID", SqlDbType.Int).Value = OptionalAccountID
        cmd.CommandType = CommandType.StoredProcedure
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim strMessage As String = "Customer and Sales Reports , Error  4"
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If Not conn Is Nothing Then conn.Close()
        End Try
        Return dt
    End Function


    Public Shared Function indexRptByBalance(ByVal fromDate As DateTime, ByVal tillDate As DateTime, ByVal Balance As Decimal, ByVal excludeZeroBalance As Boolean, ByVal IncludeCredit As Boolean, ByVal UserID As Integer, userS As String) As DataSet
        Dim filterSQL As String = ""
        Dim BalancefilterSQL As String = ""
        If IncludeCredit = True Then filterSQL = " Or t.BalanceValue>0 "
        ' The delete runs after the insert and before the final select. With this flag set, a zero
        ' balance is dropped even when Balance is 0 or more.
        If excludeZeroBalance = True Then BalancefilterSQL = " delete @temp where BalanceValue=0 "
        ' @temp lives only for this one command. The ORDER BY on the insert does not order the
        ' output; the final ORDER BY does. The inner join to cmp_cur drops accounts with no
        ' currency row. Several matching add_adr rows for one account repeat that account.
        Dim SQL As String = "Declare @temp table(AccountID int,BalanceValue decimal(19,5))  insert @temp(AccountID,BalanceValue)  Select c.AccountID,isnull((select top 1 trn.BBalance from sl_trn trn where trn.DateRaised<=@tilldate and trn.AccountID=c.AccountID Order by trn.DateRaised DESC),0)  from sl_acc c  order by c.AccountID " & BalancefilterSQL & "Select t.AccountID as AccountNo,sl.AccountName as [Name],adr.Contact as [Contact], isnull(adr.eMail,dbo.str_label_gen('NF')) as eMail,adr.TelNo as TelNo,t.BalanceValue,cur.CurrencySymbol  from @temp t  join sl_acc sl on t.AccountID=sl.AccountID  join cmp_cur cur on sl.CurrencyID=cur.CurrencyID  left join add_adr adr on t.AccountID=adr.AccountID and adr.SourceID=3 and adr.TypeID=1  where t.BalanceValue<= @Balancefilter " & filterSQL & " Order By t.AccountID"


        Dim ds As New DataSet
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand(SQL, conn)
        cmd.Parameters.Add("@BalanceFilter", SqlDbType.Decimal, 50).Value = Balance
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2 ).Value = fromdate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2 ).Value = tillDate
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Try
            ' The insert and delete return no rows, so the final select is the only table in ds,
            ' named "Table".
            da.Fill(ds)
        Catch ex As Exception
            Dim strMessage As String = "Customer and Sales Reports , Error  5"
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If Not conn Is Nothing Then conn.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Sends four period boundaries to cu_act_sum, all derived from tillDate. fromDate and
    ''' AccountID are not passed to the procedure. Each result set it returns becomes its own table
    ''' in ds.
    ''' </summary>
    Public Shared Function activitySummary(ByVal fromDate As DateTime, ByVal tillDate As DateTime, ByVal AccountID As Integer, ByVal UserID As Integer, userS As String) As DataSet
        Dim ds As New DataSet
        Try
            ' For a tillDate on the 17th of a month, MonthStart is the 1st of that month at
            ' midnight. YearStart is the 1st of January of the same year, and YearEnd keeps
            ' tillDate's own time of day.
            Dim MonthStart As DateTime = New DateTime(tillDate.Year, tillDate.Month, 1)
            Dim YearStart As DateTime = New DateTime(tillDate.Year, 1, 1)
            Dim YearEnd As DateTime = tillDate
            Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
            Dim da As New SqlClient.SqlDataAdapter
            Dim cmd As New SqlClient.SqlCommand("cu_act_sum", conn)
            ' The week boundary comes from suRptDB.getMondayStart, so all three period starts
            ' share the same tillDate anchor.
            cmd.Parameters.Add("@WeekStart", SqlDbType.DateTime2, 50).Value = suRptDB.getMondayStart(tillDate)
            cmd.Parameters.Add("@MonthStart", SqlDbType.DateTime2, 50).Value = MonthStart
            cmd.Parameters.Add("@YearStart", SqlDbType.DateTime2, 50).Value = YearStart
            cmd.Parameters.Add("@YearEnd", SqlDbType.DateTime2, 50).Value = YearEnd
            cmd.CommandType = CommandType.StoredProcedure
            da.SelectCommand = cmd
            da.Fill(ds)
        Catch ex As Exception
            Dim strMessage As String = "Customer and Sales Reports , Error  6"
            ErrorLog.WriteMsg(strMessage, ex, False)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Runs cu_act_sales for the date range only. Any result set after the first is not kept,
    ''' because Fill targets a single DataTable.
    ''' </summary>
    Public Shared Function CustomerActivityShipments(ByVal fromDate As DateTime, ByVal tillDate As DateTime, ByVal UserID As Integer, userS As String) As DataTable
        Dim dt As New DataTable("nodata")
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand("cu_act_sales", conn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2 ).Value = fromdate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2 ).Value = tillDate
        cmd.CommandType = CommandType.StoredProcedure
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim strMessage As String = "Customer and Sales Reports , Error  7"
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If Not conn Is Nothing Then conn.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Combines a quotations trend table with the oe_quo_act_sum result sets in one DataSet. The
    ''' AccountID argument is not used.
    ''' </summary>
    Public Shared Function activitySummaryQuotes(ByVal AccountID As Int32, ByVal fromDate As DateTime, ByVal tillDate As DateTime, ByVal UserID As Integer, userS As String) As DataSet
        Dim ds As New DataSet
        Try
            Dim MonthStart As DateTime = New DateTime(tillDate.Year, tillDate.Month, 1)
            Dim YearStart As DateTime = New DateTime(tillDate.Year, 1, 1)
            Dim YearEnd As DateTime = tillDate
            ' This table is added first, so it is ds.Tables(0), and the procedure's result sets
            ' follow it. If this call throws, the procedure is never run.
            ds.Tables.Add(oeDB.loadSalesTrends("", fromDate, tillDate, 0, True, "quotations", UserID, userS))
            Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
            Dim da As New SqlClient.SqlDataAdapter
            Dim cmd As New SqlClient.SqlCommand("oe_quo_act_sum", conn)
            cmd.Parameters.Add("@WeekStart", SqlDbType.DateTime2, 50).Value = suRptDB.getMondayStart(tillDate)
            cmd.Parameters.Add("@MonthStart", SqlDbType.DateTime2, 50).Value = MonthStart
            cmd.Parameters.Add("@YearStart", SqlDbType.DateTime2, 50).Value = YearStart
            cmd.Parameters.Add("@YearEnd", SqlDbType.DateTime2, 50).Value = YearEnd
            cmd.CommandType = CommandType.StoredProcedure
            da.SelectCommand = cmd
            da.Fill(ds)
        Catch ex As Exception
            Dim strMessage As String = "Customer and Sales Reports , Error  8"
            ErrorLog.WriteMsg(strMessage, ex, False)
        End Try
        Return ds
    End Function


    ''' <summary>
    ''' Passes Days straight to sl_rpt_cc and keeps every result set it returns as a table. Its log
    ''' message uses a different prefix from the other methods.
    ''' </summary>
    Public Shared Function creditControlAnaysis(ByVal Days As Integer, ByVal UserID As Integer, userS As String) As DataSet
        Dim ds As New DataSet
        Try
            Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
            Dim da As New SqlClient.SqlDataAdapter
            Dim cmd As New SqlClient.SqlCommand("sl_rpt_cc", conn)
            cmd.Parameters.Add("@days", SqlDbType.Int, 50).Value = Days
            cmd.CommandType = CommandType.StoredProcedure
            da.SelectCommand = cmd
            da.Fill(ds)
        Catch ex As Exception
            Dim strMessage As String = "CurptDB , Error  9"
            ErrorLog.WriteMsg(strMessage, ex, False)
        End Try
        Return ds
    End Function

'// Sales by date,(ordered/despatched) . . Filter by accountno and Statusid
    Public Shared Function loadPeriodSales(ByVal fromDate As DateTime, ByVal Till As DateTime, ByVal OptionalStatusID As Integer,ByVal OptionalAccountID As Integer, ByVal OptionalItemNo As String,ByVal rptType As Integer,ByVal UserID As Integer, userS As String) As DataSet
        Dim SQL As String = ""
        If rptType = 0 Then
            'Invoiced
            SQL = "rpt_desp_load"
        ElseIf rptType = 1 Then
            'creditnotes
            SQL = "rpt_desp_load2"
        ElseIf rptType = 3 Then
            'orders
            SQL = "rpt_desp_load3"
        End If
        Dim  ds As New DataSet
        Dim  conn As New SqlClient.SqlConnection (My.Settings.connectionString) 
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand(SQL,conn)
        cmd.Parameters.Add("@from", SqlDbType.DateTime2 ).Value = fromDate
        cmd.Parameters.Add("@till", SqlDbType.DateTime2 ).Value = Till
        cmd.Parameters.Add("@AccountID", SqlDbType.Int).Value = OptionalAccountID
        ' TinyInt limits OptionalStatusID to 0 through 255. A larger value makes the fill fail and
        ' is logged.
        cmd.Parameters.Add("@StatusID", SqlDbType.TinyInt ).Value = OptionalStatusID
        ' With Size 50, a longer item number is cut to 50 characters before it is sent. Nothing
        ' instead of a string leaves the value unset, and SQL Server then treats the argument as
        ' missing.
        cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar,50 ).Value = OptionalItemNo
        cmd.CommandType = CommandType.StoredProcedure
        da.SelectCommand = cmd
        Try
            da.Fill(ds)
        Catch  ex As Exception
            Dim strMessage As String = "Customer and Sales Reports , Error  10"
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If Not conn Is Nothing Then conn.Close 
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Lists shipments from ar_oe_sh for the range. AccountID 0 gives every account with raw
    ''' Charges and an AccountNo column. A positive AccountID gives one account, with no AccountNo
    ''' column and Charges multiplied by ConversionRate: Charges 10 at rate 1.2 shows as 12. A
    ''' negative AccountID leaves SQL empty, so the result is an empty, logged failure.
    ''' </summary>
    Public Shared Function loadSalesSC(ByVal fromDate As DateTime, ByVal Till As DateTime, ByVal AccountID As Int32, ByVal UserID As Integer, userS As String) As DataSet
        Dim SQL As String = ""

        If AccountID = 0 Then
            SQL = " Select  w.DateRaised as [Date],w.RefNo as [ShipNo],w.AccountID as AccountNo,isnull(sh.CodeDescription,dbo.str_label_gen('NF')) as ShipMethod,w.Charges as Charge, w.Lines,w.Packs,w.TrackNo as TrackingNo, w.RecordID  from ar_oe_sh w   left join disp_methods sh on w.MethodID=sh.CodeID  where w.DateRaised between @fromDate and @tillDate  order by w.DateRaised "
        ElseIf AccountID > 0 Then
            SQL = " Select  w.DateRaised as [Date],w.RefNo as [ShipNo], isnull(sh.CodeDescription,dbo.str_label_gen('NF')) as ShipMethod, w.Charges*w.ConversionRate as Charge,w.Lines,w.Packs,w.TrackNo as TrackingNo,w.RecordID  from ar_oe_sh w   left join disp_methods sh on w.MethodID=sh.CodeID  where w.DateRaised between @fromDate and @tillDate and w.AccountID=@AccountID  order by w.DateRaised "
        End If

        Dim  ds As New DataSet
        Dim  conn As New SqlClient.SqlConnection (My.Settings.connectionString) 
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand(SQL,conn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2 ).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2 ).Value = Till
        ' Bound in both cases, although the all-accounts text does not refer to it.
        cmd.Parameters.Add("@AccountID", SqlDbType.Int).Value = AccountID
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Try
            da.Fill(ds)
        Catch  ex As Exception
            Dim strMessage As String = "Customer and Sales Reports , Error  11"
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If Not conn Is Nothing Then conn.Close 
        End Try
        Return ds
    End Function

'// Orders/Shipments  by received  date Filter by accountno
    Public Shared Function loadPeriodOrdersReceived(ByVal FromDate As DateTime, ByVal TillDate As DateTime,  ByVal AccountID As Int32,  ByVal rpttype As String, ByVal AlternateLineNoSearch As String, ByVal UserID As Integer, userS As String ) As DataTable
        Dim SQL As String = ""
        If rpttype = "all" Then Return oeDB.loadAckByLineNo(FromDate, TillDate, "dateraised", AccountID, AlternateLineNoSearch,UserID,userS) 
        If rpttype = "count" Then  SQL = "rpt_oer_load_ct" 

        Dim dt As New DataTable("nodata")
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand(SQL, conn)
        cmd.Parameters.Add("@DateFrom", SqlDbType.DateTime2 ).Value = FromDate
        cmd.Parameters.Add("@DateTill", SqlDbType.DateTime2 ).Value = TillDate
        cmd.Parameters.Add("@AccountID", SqlDbType.Int).Value = AccountID
        cmd.CommandType = CommandType.StoredProcedure
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim strMessage As String = "Customer and Sales Reports , Error  12"
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If Not conn Is Nothing Then conn.Close()
        End Try
        Return dt
    End Function


End Class
