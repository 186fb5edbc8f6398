Imports System.Data.SqlClient
Imports mireto
Imports additional_functions_contr
Public Class suRptDB
    ''' <summary>
    ''' Lists accounts from pl_acc for the chosen layout, filtered on IsActive and optionally on
    ''' StatusID. Any rptType other than the four handled leaves sql empty, so Fill fails, the error
    ''' is logged, and an empty table named "nodata" comes back, just as if there were no rows.
    ''' </summary>
    Public Shared Function RecordsListLoad(ByVal rptType As String, ByVal StatusID As Integer, ByVal ListActiveAccounts As Boolean, ByVal UserID As Integer, userS As String) As DataTable
        Dim sql As String = ""
        Dim SqlIsActive As String = ""
        ' A StatusID of zero or less adds no status filter, so every status is listed; the
        ' "stripped" query never appends this clause and ignores StatusID.
        If StatusID > 0 Then SqlIsActive = " and g.StatusID=@StatusID"
        If rptType = "orderlines" Then

            ' Lines counts, per account, the pro_cur rows with BuildBuy=1, OrderLoaded=1 and a
            ' positive outstanding quantity (OrQty-RINVQty). An account with an order of 10 and 10
            ' invoiced contributes nothing. isnull turns a missing count into 0.
            sql = "Select g.AccountID as AccountNo ,g.AccountName as [Name], isnull((Select count(oe.JobNo) from pro_cur oe where oe.AccountID=g.AccountID and oe.BuildBuy=1 and (oe.OrQty-oe.RINVQty)>0  and oe.OrderLoaded=1),0) as Lines,g.UserName,isnull(cur.CurrencySymbol,dbo.str_label_gen('NF')) as CurrencySymbol, Balance as BalanceValue  from pl_acc g  left join cmp_cur cur on g.CurrencyID = cur.CurrencyID where g.IsActive=@IsActive " &
            SqlIsActive & " Order By g.AccountID"

        ElseIf rptType = "detail" Then
            sql = "Select g.AccountID as AccountNo ,g.AccountName as [Name],g.UserName,isnull(ct.TypeName,dbo.str_label_gen('NF')) as [Type] ,isnull(r.Region,dbo.str_label_gen('NF')) as Region,g.Discount,isnull(tx.Code,dbo.str_label_gen('NF')) as Code,g.TaxNo,isnull(cur.CurrencySymbol,dbo.str_label_gen('NF')) as CurrencySymbol, Balance as BalanceValue  from pl_acc g left join cmp_cur cur on g.CurrencyID = cur.CurrencyID left join su_types ct on g.TypeID=ct.TypeID left join cu_rg r on g.RegionID=r.RegionID left join cmp_locs tx on g.LocCodeID=tx.CodeID  where g.IsActive=@IsActive " & SqlIsActive & " Order By g.AccountID"
        ElseIf rptType = "invoices" Then
            sql = "Select g.AccountID as AccountNo ,g.AccountName as [Name],g.UserName,  isnull(cur.CurrencySymbol,dbo.str_label_gen('NF')) as CurrencySymbol, Balance as BalanceValue, BBalance as GLBalanceValue   from pl_acc g left join cmp_cur cur on g.CurrencyID = cur.CurrencyID where g.IsActive=@IsActive " & SqlIsActive & " Order By g.AccountID"
        ElseIf rptType = "stripped" Then
            sql = "Select g.AccountID as AccountNo,g.AccountName as [Name],g.UserName,g.CurrencyID, isnull(c.CurrencySymbol,dbo.str_label_gen('NF')) as CurrencySymbol,g.Balance as BalanceValue from pl_acc g  left join cmp_cur c on g.CurrencyID = c.CurrencyID where g.IsActive=@IsActive  order by g.AccountID"
        End If
        Dim dt As New DataTable("nodata")
        Dim cn As New SqlConnection(My.Settings.connectionString)
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand(sql, cn)
        ' Negative StatusIDs are sent as 0. The parameter is always bound, even when the SQL text
        ' does not reference it.
        cmd.Parameters.Add("@StatusID", SqlDbType.TinyInt, 50).Value = If(StatusID > 0, StatusID, 0)
        cmd.Parameters.Add("@IsActive", SqlDbType.Bit, 50).Value = ListActiveAccounts
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Try
            ' A SQL error is swallowed after logging, so a caller sees the same empty "nodata"
            ' table it would get for a report with no rows.
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "suRptDB , Error 1"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not cn Is Nothing Then cn.Close()
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Runs a purchase summary over a date range. Four report types map to stored procedure names,
    ''' and two carry inline SQL. All three parameters are bound for every type, and the inline
    ''' queries use only the two dates.
    ''' </summary>
    Public Shared Function rptPurchaseSummary(ByVal rptType As String, ByVal from As Date, ByVal Till As Date, ByVal AccountID As Integer, ByVal UserID As Integer, userS As String) As DataTable
        Dim sql As String = ""
        If rptType = "invoiced_byregion" Then
            sql = "rpt_bght_reg"
        ElseIf rptType = "item_type" Then
            sql = "rpt_bght_itemty"
        ElseIf rptType = "top_purchaseprices" Then
            sql = "rpt_bght_load2"
        ElseIf rptType = "countnew" Then
            sql = "rpt_bght_load_ct"
        ElseIf rptType = "debitnotes_byregion" Then
            ' BETWEEN includes both end dates. Because pj_rj_trn is inner-joined after the left
            ' join, regions with no debit note rows in the range do not appear rather than showing
            ' zeros.
            sql = "Select ty.Region,isnull(sum(a.Net),0) as Net,isnull(sum(a.Shipping),0) as Shipping,isnull(sum(a.Tax),0) as Tax  from cu_rg ty  left join pl_acc cu on ty.RegionID = cu.RegionID  join pj_rj_trn a on cu.AccountID=a.AccountID  where a.DateRaised between @DateFrom and @DateTill  group by ty.Region  order by ty.Region"
        ElseIf rptType = "rpt_bght_received" Then
            ' Local variables fix the filter to bought-in (BuildBuy=1), non-stock-order receipts.
            ' Quantity and Net are summed per item over DateCompleted, so 3 received at 4.00 and 2
            ' at 5.00 give Quantity 5 and Net 22.00.
            sql = "declare @BuildBuy tinyint=1,@StockOrderX bit=0 Select ar.ItemNumber,inv.ItemDesc as [Description],sum(ar.Rec) as [Quantity],sum(ar.Rec*ar.UnitPrice) as Net " &
                    " from ar_lns ar  join  inv_in inv on ar.ItemNumber=inv.ItemNumber " &
                    " where ar.DateCompleted Between @DateFrom and @DateTill and ar.BuildBuy=@BuildBuy and ar.StockOrderX=@StockOrderX  group by ar.ItemNumber,inv.itemDesc  Order By ar.ItemNumber"
        End If
        Dim dt As New DataTable("nodata")
        Dim cn As New SqlConnection(My.Settings.connectionString)
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand(sql, cn)
        cmd.Parameters.Add("@DateFrom", SqlDbType.DateTime2).Value = from
        cmd.Parameters.Add("@DateTill", SqlDbType.DateTime2).Value = Till
        cmd.Parameters.Add("@AccountID", SqlDbType.Int).Value = AccountID
        ' The command type has to match what sql holds: inline batches run as Text, and any other
        ' type is treated as a stored procedure name.
        If rptType = "debitnotes_byregion" Then
            cmd.CommandType = CommandType.Text
        ElseIf rptType = "rpt_bght_received" Then
            cmd.CommandType = CommandType.Text
        ElseIf rptType = "rpt_bght_printed" Then
            cmd.CommandType = CommandType.Text
        Else
            cmd.CommandType = CommandType.StoredProcedure
        End If
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "suRptDB , Error 2"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not cn Is Nothing Then cn.Close()
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Reports each account's balance as of tillDate, optionally dropping zero balances and
    ''' optionally adding accounts in debit. The result is a DataSet whose only table comes from the
    ''' final SELECT, because the insert and delete return no rows.
    ''' </summary>
    Public Shared Function indexRptByBalance(ByVal fromDate As Date, ByVal tillDate As Date, ByVal Balance As Decimal, ByVal excludeZeroBalance As Boolean, ByVal IncludeDebit As Boolean, ByVal UserID As Integer, userS As String) As DataSet
        Dim sqlBalanceFilter As String = ""
        Dim sqlZeroFilter As String = ""
        ' The OR widens the threshold test. With Balance 100 and IncludeDebit set, balances of 150
        ' and -20 are listed and 50 is not.
        If IncludeDebit = True Then sqlBalanceFilter = " Or t.BalanceValue<0 "
        ' The delete runs between the insert and the final SELECT, so zero rows are removed before
        ' the threshold is applied.
        If excludeZeroBalance = True Then sqlZeroFilter = " delete @temp where BalanceValue=0 "
        ' The balance for each account is the BBalance of its latest pl_trn row raised on or
        ' before @tillDate, or 0 if it has none. Contact details come from the address row with
        ' SourceID 2 and TypeID 1, and accounts with no such address still appear. Accounts whose
        ' currency has no cmp_cur row drop out, because that join is inner.
        Dim sql As String = "Declare @temp table(AccountID int,BalanceValue decimal(19,5))  insert @temp(AccountID,BalanceValue)  " &
            "Select c.AccountID,isnull((select top 1 trn.BBalance from pl_trn trn where trn.DateRaised<=@tilldate and trn.AccountID=c.AccountID Order by trn.DateRaised DESC),0)  from pl_acc c  order by c.AccountID  " & sqlZeroFilter & _
            "  Select t.AccountID as AccountNo,sl.AccountName as [Name],adr.Contact as [Contact], isnull(adr.eMail,dbo.str_label_gen('NF')) as eMail,adr.TelNo as TelNo,t.BalanceValue,cur.CurrencySymbol" &
            "  from @temp t  join pl_acc sl on t.AccountID=sl.AccountID  join cmp_cur cur on sl.CurrencyID=cur.CurrencyID  left join add_adr adr on t.AccountID=adr.AccountID and adr.SourceID=2 and adr.TypeID=1  where t.BalanceValue>= @Balancefilter " & sqlBalanceFilter &
            " Order By t.AccountID"

        Dim ds As New DataSet
        Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand(sql, cn)
        cmd.Parameters.Add("@BalanceFilter", SqlDbType.Decimal, 50).Value = Balance
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2).Value = tillDate
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim msg As String = "surptDB , Error  3"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not cn Is Nothing Then cn.Close()
        End Try
        Return ds
    End Function


    ''' <summary>
    ''' Builds an activity DataSet. "cumulative" calls su_act_sum with period start dates derived
    ''' from tillDate. "su_receiving" and "su_printed" combine a daily trend table with the result
    ''' sets of su_act_sum2. Connection, parameter and fill errors are logged inside each branch.
    ''' </summary>
    Public Shared Function activitySummary(ByVal fromDate As Date, ByVal tillDate As Date, ByVal AccountID As Integer, ByVal rptType As String, ByVal UserID As Integer, userS As String) As DataSet
        Dim sql As String = ""
        Dim ds As New DataSet
        If rptType = "cumulative" Then
            sql = "su_act_sum"
            Try
                ' Week, month and year starts are all taken from tillDate, so a Thursday tillDate
                ' gives that week's Monday, the first of its month and the first of its year, and
                ' @YearEnd is tillDate itself.
                Dim WeekDay As Date = getMondayStart(tillDate)
                Dim MonthStart As Date = New Date(tillDate.Year, tillDate.Month, 1)
                Dim YearStart As Date = New Date(tillDate.Year, 1, 1)
                Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)
                Dim da As New SqlClient.SqlDataAdapter
                Dim cmd As New SqlClient.SqlCommand(sql, cn)
                cmd.Parameters.Add("@WeekStart", SqlDbType.DateTime2, 50).Value = WeekDay
                cmd.Parameters.Add("@MonthStart", SqlDbType.DateTime2, 50).Value = MonthStart
                cmd.Parameters.Add("@YearStart", SqlDbType.DateTime2, 50).Value = YearStart
                cmd.Parameters.Add("@YearEnd", SqlDbType.DateTime2, 50).Value = tillDate
                cmd.CommandType = CommandType.StoredProcedure
                da.SelectCommand = cmd
                da.Fill(ds)
            Catch ex As Exception
                Dim msg As String = "surptDB , Error  4"
                ErrorLog.WriteMsg(msg, ex, False)
            End Try
        ElseIf rptType = "su_receiving" Or rptType = "su_printed" Then
            sql = "su_act_sum2"
            Try
                Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)
                Dim da As New SqlClient.SqlDataAdapter
                Dim cmd As New SqlClient.SqlCommand(sql, cn)
                cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
                cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
                cmd.CommandType = CommandType.StoredProcedure
                da.SelectCommand = cmd
                ' The trend table is added before Fill, so it is Tables(0) and the procedure's
                ' result sets follow it. It is always the weekly, all-accounts, all-items form.
                ds.Tables.Add(loadPurchasingTrends("", fromDate, tillDate, 0, True, rptType, UserID, userS))
                da.Fill(ds)
            Catch ex As Exception
                Dim msg As String = "surptDB , Error  4"
                ErrorLog.WriteMsg(msg, ex, False)
            End Try
        Else
            ' An unknown type is thrown to the caller rather than logged, unlike the database
            ' errors above.
            Throw New Exception("Supplier Reports - incorrect report type requested")
        End If
        Return ds
    End Function

    ''' <summary>
    ''' Returns midnight on the Monday of tilldate's week, counting Monday to Sunday. A Sunday at
    ''' 18:30 goes back 6 days to the previous Monday at 00:00, and a Monday returns itself at
    ''' 00:00.
    ''' </summary>
    Public Shared Function getMondayStart(ByVal tilldate As Date) As Date
        Dim daysBack As Integer
        If tilldate.DayOfWeek = DayOfWeek.Sunday Then
            daysBack = 6
        ElseIf tilldate.DayOfWeek = DayOfWeek.Saturday Then
            daysBack = 5
        ElseIf tilldate.DayOfWeek = DayOfWeek.Friday Then
            daysBack = 4
        ElseIf tilldate.DayOfWeek = DayOfWeek.Thursday Then
            daysBack = 3
        ElseIf tilldate.DayOfWeek = DayOfWeek.Wednesday Then
            daysBack = 2
        ElseIf tilldate.DayOfWeek = DayOfWeek.Tuesday Then
            daysBack = 1
        ElseIf tilldate.DayOfWeek = DayOfWeek.Monday Then
            daysBack = 0
        End If
        ' Rebuilding the date from its parts drops the time of day before the days are subtracted.
        Dim LastDay As New Date(tilldate.Year, tilldate.Month, tilldate.Day, 0, 0, 0)
        Return LastDay.AddDays(0 - daysBack)

    End Function

    Public Shared Function loadPurchasingTrends(ByVal OptionalItemNo As String, ByVal fromDate As Date, ByVal tillDate As Date, ByVal AccountID As Integer, ByVal isWeek As Boolean, ByVal rpt As String, ByVal UserID As Integer, userS As String) As DataTable
        Dim sql As String = ""
        Dim sqlItemNoFilter As String = ""
        Dim sqlAccountID As String = ""
        Dim sqlConversionRate As String = ""
        If rpt = "su_receiving" Then
            If OptionalItemNo <> "" Then sqlItemNoFilter = " and c.ItemNumber=@ItemNumber "
            If AccountID > 0 Then
                sqlAccountID = " and c.AccountID=@AccountID "
                sqlConversionRate = "c.ConversionRate* "
            End If
            ' Only the weekly form builds SQL; with isWeek False or an unknown rpt, sql stays
            ' empty and the call returns an empty logged-failure table.
            If isWeek = True Then sql = sqlPurchasingActSumWk(sqlItemNoFilter, sqlAccountID, sqlConversionRate)
        ElseIf rpt = "su_printed" Then
            If OptionalItemNo <> "" Then sqlItemNoFilter = " and c.ItemNumber=@ItemNumber "
            If AccountID > 0 Then
                sqlAccountID = " and c.AccountID=@AccountID "
                sqlConversionRate = "c.ConversionRate* "
            End If
            If isWeek = True Then sql = sqlPurchasingActSumWk(sqlItemNoFilter, sqlAccountID, sqlConversionRate)
        End If
        Dim dt As New DataTable("nodata")
        Dim cn As New SqlConnection(My.Settings.connectionString)
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand(sql, cn)
        cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = OptionalItemNo
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        ' The batch from sqlPurchasingActSumWk branches on this value, so it must be exactly
        ' "su_receiving" or "su_printed".
        cmd.Parameters.Add("@rptType", SqlDbType.VarChar, 50).Value = rpt
        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "oeDB , Error 5 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not cn Is Nothing Then cn.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Builds the daily-trend batch by prefixing the text from oeDB.GraphTableSelect("7Day", …) to
    ''' the insert and select statements that follow.
    ''' </summary>
    Private Shared Function sqlPurchasingActSumWk(ByVal sqlItemNoFilter As String, ByVal sqlAccountID As String, ByVal sqlConversionRate As String) As String
        ' The batch inserts into @temp without declaring it, so it depends on the prefix to
        ' declare @temp with Yr, Mth and MthDay plus the two netvalue columns passed in. Receiving
        ' puts Rec*UnitPrice per completion day into netvalueOld, and printed puts outstanding
        ' quantity times UnitPrice per raised day into netvalueNew. The final select groups by day
        ' and adds both columns with isnull, so a day holding only one of them still sums: 2
        ' received at 5.00 gives NetValue 10.00.
        Dim sql As String = oeDB.GraphTableSelect("7Day", "netvalueOld decimal(19,2),netvalueNew decimal(19,2)") &
            "  Declare @BuildBuy tinyint=1 " &
            "  if (@rptType='su_receiving') " &
            "Begin" &
            "   insert @temp(Yr,Mth,MthDay,netvalueOld)  " &
            " Select datepart(yy,a.DateCompleted),datepart(m,a.DateCompleted),datepart(d,a.DateCompleted) ,sum(a.Rec*a.UnitPrice)      " &
            "from ar_lns a" &
            "      where a.DateCompleted Between @fromDate and @tillDate and a.BuildBuy=@BuildBuy      " &
            "Group by datepart(yy,DateCompleted),datepart(m,DateCompleted),datepart(d,DateCompleted)   " &
            "End  " &
            " else if (@rptType='su_printed') " &
            "Begin " &
            "     insert @temp(Yr,Mth,MthDay,netvalueNew) " &
            "     Select datepart(yy,DateRaised),datepart(m,DateRaised),datepart(d,DateRaised),sum((a.OrQty-a.RINVQty)*UnitPrice) " &
            "     from pro_cur a" &
            "      where a.DateRaised Between @fromDate and @tillDate and a.OrderLoaded=1 and a.BuildBuy=@BuildBuy " &
            "     Group by datepart(yy,a.DateRaised),datepart(m,a.DateRaised),datepart(d,a.DateRaised) " &
            " End " &
            " Select dbo.str_datefromparts_wkDay(yr,Mth,MthDay) as [Day],sum(isnull(NetValueOld,0)+isnull(NetValueNew,0)) as NetValue " &
            " from @temp" & vbTab &
            " Group by Yr,Mth,MthDay " &
            " Order By Yr,Mth,MthDay"

        Return sql
    End Function

    ''' <summary>
    ''' Fills one table from the su_act_receiving procedure for the date range, logging and
    ''' returning an empty table on failure.
    ''' </summary>
    Public Shared Function SupplierActivityReceiving(ByVal fromDate As Date, tillDate As Date, ByVal UserID As Integer, userS As String) As DataTable
        Dim dt As New DataTable("nodata")
        Dim cn As New SqlConnection(My.Settings.connectionString)
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand("su_act_receiving", cn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2).Value = tillDate
        cmd.CommandType = CommandType.StoredProcedure
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "surptDB , Error  5"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not cn Is Nothing Then cn.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Same pattern as SupplierActivityReceiving, but calls rpt_receiving_items and also passes the
    ''' supplier AccountID.
    ''' </summary>
    Public Shared Function SupplierActivityItemsReceived(ByVal fromDate As Date, Till As Date, ByVal AccountID As Integer, ByVal UserID As Integer, userS As String) As DataTable
        Dim dt As New DataTable("nodata")
        Dim cn As New SqlConnection(My.Settings.connectionString)
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand("rpt_receiving_items", cn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2).Value = Till
        cmd.Parameters.Add("@AccountID", SqlDbType.Int).Value = AccountID
        cmd.CommandType = CommandType.StoredProcedure
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "surptDB , Error  6"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not cn Is Nothing Then cn.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Runs pl_rpt_dc with a day count and returns every result set it produces. Errors are logged,
    ''' and whatever was filled before the failure is returned.
    ''' </summary>
    Public Shared Function debitControlAnaysis(ByVal Days As Integer, ByVal UserID As Integer, userS As String) As DataSet
        Dim ds As New DataSet
        Try
            Dim cn As New SqlConnection(My.Settings.connectionString)
            Dim da As New SqlDataAdapter
            Dim cmd As New SqlCommand("pl_rpt_dc", cn)
            cmd.Parameters.Add("@days", SqlDbType.Int, 50).Value = Days
            cmd.CommandType = CommandType.StoredProcedure
            da.SelectCommand = cmd
            da.Fill(ds)
        Catch ex As Exception
            Dim msg As String = "surptDB , Error  7"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
        Return ds
    End Function

#Region "rpt"
    ''' <summary>
    ''' Lists purchase order lines. By default it returns every bought-in pro_cur line with quantity
    ''' still outstanding, ordered by item and required date, and the two dates are ignored. The
    ''' "dateraised", "lineno_search" and "itemno_list" types replace that query with the
    ''' received-plus-open batch from getSQLForLineNoSearch.
    ''' </summary>
    Public Shared Function loadCurrentOrders(ByVal fromDate As Date, ByVal tillDate As Date, ByVal rpttype As String, ByVal AlternateLineNoSearch As String, ByVal UserID As Integer, userS As String) As DataTable
        Dim sqlC As String = ""
        Dim sqlItemNoFilter As String = ""
        Dim sqlPrice As String = ""
        ' Inserts an extra UnitPrice column after OnOrder, so column positions differ from the
        ' other layouts.
        If rpttype = "lineno_withprices" Then sqlPrice = " ,oe.UnitPrice as UnitPrice "
        Dim sqlNonStock = ""
        ' The clause is appended to the inner join's ON condition, which still filters the
        ' results, because items that are not NonStock fail the join.
        If rpttype = "lineno_nonstock" Then sqlNonStock = " and i.NonStock=1 "
        sqlC = "Declare @Buildbuy tinyint=1 " &
               " Select  oe.DateReq as [Required], oe.JobNo as [LineNo], oe.AccountID as AccountNo, oe.ItemNumber, i.ItemDesc as [Description], oe.OrQty-oe.RINVQty as OnOrder " & sqlPrice &
               ",isnull(ps.StatusName,dbo.str_label_gen('NF')) as [Status], oe.AckDate as Acknowledged,oe.JobNoID  from pro_cur oe  join inv_in i on oe.ItemNumber=i.ItemNumber " & sqlNonStock &
               " left join pro_st ps on oe.StatusID=ps.StatusID  where oe.BuildBuy=@BuildBuy and oe.OrQty-oe.RINVQty>0  order by oe.ItemNumber,oe.DateReq "

        ' Each filter text is spliced twice into the batch, once against ar_lns and once against
        ' pro_cur, both aliased a. It may therefore use only columns both tables have, such as
        ' DateRaised, JobNo and ItemNumber.
        If rpttype = "dateraised" Then sqlC = getSQLForLineNoSearch(" a.DateRaised between @fromDate and @tillDate ")
        ' The search text is wrapped in % on both sides, so "12" matches line numbers such as
        ' "A120" and "312". Any % or _ typed by the user also acts as a wildcard.
        If rpttype = "lineno_search" Then sqlC = getSQLForLineNoSearch("a.JobNo Like '%' + @SearchText + '%'")
        If rpttype = "itemno_list" Then sqlC = getSQLForLineNoSearch(" a.DateRaised between @fromDate and @tillDate and a.ItemNumber = @SearchText")
        Dim dt As New DataTable("nodata")
        Dim cn As New SqlConnection(My.Settings.connectionString)
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand(sqlC, cn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        ' A Nothing search string is sent as an empty string; with "lineno_search" that becomes
        ' '%%' and matches every line.
        cmd.Parameters.Add("@SearchText", SqlDbType.NVarChar, 255).Value = If(AlternateLineNoSearch, "")
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "oeDB , Error 15 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not cn Is Nothing Then cn.Close()
        End Try
        Return dt
    End Function

    Private Shared Function getSQLForLineNoSearch(ByVal SqlFilter As String) As String
        ' Received lines are grouped, with OrderQty taken as max(OrderQty)/max(uomMultiple) and
        ' RecQty as sum(Rec/uomMultiple). An order of 24 with a multiple of 12 and receipts of 12
        ' and 6 gives OnOrder 2 and Received 1.5. pro_cur lines are added only when their JobNoID
        ' is not already in @temp, with OnOrder set to the outstanding quantity divided by the
        ' multiple and Received set to 0. ItemNumber is read from inv_in, so it is empty when the
        ' item record is missing.
        Dim sqlC As String = "Declare @Buildbuy tinyint=1 " &
             "  declare @temp table(DateRaised Datetime2(2),JobNo nvarchar(50),AccountID int,ItemNumber varchar(50)," &
             "OrderQty decimal(19,2),RecQty decimal(19,2),StatusID tinyint,RequiredD Datetime2(2), JobNoID int,uomID int)" &
             "  insert  @temp(DateRaised,JobNo,AccountID ,ItemNumber, OrderQty,RecQty,StatusID,RequiredD,JobNoID,uomID) " &
             " Select a.DateRaised,a.JobNo,a.SupplierID,a.ItemNumber,Max(a.OrderQty)/max(a.uomMultiple), sum(a.Rec/a.uomMultiple),a.StatusID ,a.DateReq,a.JobNoID,a.uomID from ar_lns a " &
             " where " & SqlFilter & " and a.BuildBuy=@BuildBuy " &
             "  Group By a.DateRaised,a.JobNo,a.SupplierID,a.ItemNumber, a.StatusID,a.DateReq, a.JobNoID,a.uomID " &
             " insert @temp(DateRaised,JobNo,AccountID ,ItemNumber, OrderQty ,RecQty,StatusID,RequiredD, JobNoID,uomID) " &
             " Select a.DateRaised,a.JobNo,a.AccountID,a.ItemNumber, (a.OrQty-a.RINVQty)/a.uomMultiple,0,a.StatusID,a.DateReq,a.JobNoID,a.uomID " &
             " from pro_cur a" &
             "  where " & SqlFilter & " and a.BuildBuy=@BuildBuy" &
             "   and a.JobNoID not in (Select JobNoID from @temp)  " &
             " Select a.RequiredD as [Required],a.JobNo as [LineNo],a.AccountID as AccountNo,inv.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],a.OrderQty as OnOrder,a.RecQty as Received,a.DateRaised as [Printed],isnull(st.StatusName,dbo.str_label_gen('NF')) as [Status],isnull(uom.uomDescription,dbo.str_label_gen('NF')) as Unit,a.JobNoID  " &
             " from @temp a " &
             " Left Join inv_in inv  On a.ItemNumber=inv.ItemNumber " &
             " left join inv_uom uom on a.uomID=uom.uomID " &
             " left join pro_st st on a.StatusID=st.StatusID " &
             " order by a.ItemNumber,a.RequiredD"
        Return sqlC
    End Function

#End Region
End Class
