' Runs SQL Server queries for planning, purchasing, production, sales-dispatch, reject and stock
' reports, and returns each result as a DataTable or DataSet. Most public methods share one
' pattern. They pick a stored procedure name or assemble a T-SQL batch from fragments chosen by a
' report-type argument, bind dates and keys as parameters, and fill the result through a
' SqlDataAdapter. Any failure is logged through ErrorLog.WriteMsg, and whatever was filled is
' returned. ProductionTrends writes the shared graphInterval and StringIntervalName fields and
' only then calls the private sqlGraph builders, which read those fields, so the builders depend
' on that call order. loadCurrentOrders hands several report types to private helpers that return
' finished tables, and getmasUnionSales merges two of those tables in memory.
Partial Public Class PlnReportsDB

    ''' <summary>
    ''' Holds "7Day" or "6Month" once ProductionTrends has run. It is passed to
    ''' oeDB.GraphTableSelect by every graph builder, and the two stock builders use it to choose
    ''' their loop length and date step. Being Shared, the value outlives the call that set it and
    ''' is common to every caller of this class.
    ''' </summary>
    Private Shared graphInterval As String = ""
    Private Shared StringIntervalName As String = ""


    ''' <summary>
    ''' "all" runs stored procedure rpt_bght_load with the date range and the optional account,
    ''' status and item filters. "new_suppliers_added" is answered by NewSuppliersAdded instead. For
    ''' any other rpttype the command text stays empty, so Fill throws. The error is logged and the
    ''' empty table named "nodata" comes back.
    ''' </summary>
    Public Shared Function loadPeriodPurchasing(ByVal fromDate As Date, ByVal Till As Date, ByVal OptionalStatusID As Integer, ByVal OptionalItemNo As String, ByVal OptionalAccountID As Integer, ByVal rpttype As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim sql As String = ""

        If rpttype = "all" Then
            sql = "rpt_bght_load"
        ElseIf rpttype = "new_suppliers_added" Then
            ' The early return skips the stored-procedure path, so the status, item and account
            ' arguments play no part in this report.
            Return NewSuppliersAdded(fromDate, Till, UserID, userS)

        End If
        ' The table is created and named before Fill, so a failed query still hands the caller an
        ' empty table called "nodata" rather than Nothing.
        Dim dt As New DataTable("nodata")
        ' A SqlDataAdapter opens a closed connection for Fill and closes it again afterwards. The
        ' Close in the Finally block repeats that step and also covers the case where Fill failed
        ' part way.
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@DateFrom", SqlDbType.DateTime2).Value = fromDate
        dc.Parameters.Add("@DateTill", SqlDbType.DateTime2).Value = Till
        dc.Parameters.Add("@AccountID", SqlDbType.Int).Value = OptionalAccountID
        ' The status is sent as TinyInt although the argument is an Integer. Only 0 to 255 fit;
        ' any other value makes the command fail and lands in the Catch.
        dc.Parameters.Add("@StatusID", SqlDbType.TinyInt).Value = OptionalStatusID
        dc.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = OptionalItemNo

        dc.CommandType = CommandType.StoredProcedure

        da.SelectCommand = dc
        Try
            da.Fill(dt)
        Catch ex As Exception
            ' The message text names this class and a per-method error number, which is how log
            ' entries are traced back to a report. Keep each number distinct when copying this
            ' block.
            Dim msg As String = " PlnReportsDB , Error 1 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            ' The Nothing test cannot fail here, since the connection was created unconditionally
            ' above. Close on an already closed connection does nothing, so running it after a
            ' successful Fill is harmless.
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Lists pl_acc accounts whose DateRaised falls inside the range, oldest first. Currency and
    ''' region come through left joins, so an account lacking either still appears, with a label
    ''' from dbo.str_label_gen in its place.
    ''' </summary>
    Private Shared Function NewSuppliersAdded(ByVal fromDate As Date, ByVal tillDate As Date, ByVal UserID As Integer, ByVal userS As String) As DataTable
        ' Fragment spliced after the Region column. The currency symbol falls back to a generated
        ' label, Balance is returned as an empty string, and the stored amount travels separately
        ' as BalanceValue.
        Dim sqlBalances As String = ",isnull(c.CurrencySymbol,dbo.str_label_gen('NF')) as CurrencySymbol ,'' as Balance,Balance as BalanceValue "

        ' Between is inclusive at both ends, so an account raised exactly at tillDate, to the
        ' DateTime2 precision, is included.
        Dim sql As String = "Select g.DateRaised as [Date],g.AccountID as AccountNo ,g.AccountName as [Name],isnull(r.Region,dbo.str_label_gen('NF')) as Region " & sqlBalances & " from pl_acc g left join cmp_cur c on g.CurrencyID = c.CurrencyID left join cu_rg r on g.RegionID=r.RegionID where g.DateRaised Between @fromDate and @tillDate  Order By g.DateRaised"

        Dim dt As New DataTable("nodata")
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@fromDate", SqlDbType.DateTime2).Value = fromDate
        dc.Parameters.Add("@tillDate", SqlDbType.DateTime2).Value = tillDate
        dc.CommandType = CommandType.Text
        da.SelectCommand = dc
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 1-a"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Returns received lines from ar_lns completed within the range. Types 1 to 4 keep the general
    ''' warehouse and location layout and add one LocationID condition. Types 5 and 6 switch to a
    ''' lot or a serial layout. Any other value, 7 included, runs the general layout with no
    ''' location condition.
    ''' </summary>
    Public Shared Function ReceivingLocations(ByVal fromDate As Date, ByVal Till As Date, ByVal rptType As Integer, ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim SqlLocParam As String = ""
        Dim sql As String = ""

        ' A positive LocationID is matched to inv_sf and plant_description in the general query. A
        ' negative one is shown through dbo.str_alternate_locs, and each of types 2 to 4 selects a
        ' single negative value.
        If rptType = 1 Then 'warehouse selected
            SqlLocParam = " and w.LocationID>0 "
        ElseIf rptType = 2 Then 'quality
            SqlLocParam = " and w.LocationID=-3 "
        ElseIf rptType = 3 Then
            SqlLocParam = " and w.LocationID=-2 "
        ElseIf rptType = 4 Then 'unallocated
            SqlLocParam = " and w.LocationID=-1 "
        ElseIf rptType = 5 Then 'lot numbered lines
            ' Lot layout: BuildBuy 1 and StockOrderX 0 are written as literals in the where
            ' clause, and only lines with LotID above zero are kept. The delivery note and
            ' supplier columns appear only in this and the serial layout, and the lot record
            ' number comes from inv_lt.
            sql = "Declare @BuildBuy tinyint =1,@StockOrderX bit=0 " _
                & " Select w.DateCompleted as [Date],w.JobNo  as [LineNo],w.JobNoID,w.DelNoteNo as DeliveryNote,w.SupplierID as AccountNo,w.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],w.Rec as Quantity,isnull(ser.RecordNo,dbo.str_label_gen('NF')) as [LotNo],w.LotID as LotID  " _
                & " from ar_lns w " _
                & " left join inv_in inv On w.ItemNumber=inv.ItemNumber " _
                & " left join inv_lt ser on w.LotID=ser.RecordID " _
                & " where  w.DateCompleted between @fromDate and @tillDate  and w.LotID>0 and w.BuildBuy=1 " _
                & " and w.StockOrderX=0 " _
                & " order by w.DateCompleted,w.TransactionID"
        ElseIf rptType = 6 Then 'serialised lines
            ' Serial layout: the same shape as the lot layout, but it joins inv_ser on SerialID,
            ' keeps lines with SerialID above zero and returns SerialNo and SerialID.
            sql = "Declare @BuildBuy tinyint =1,@StockOrderX bit=0 " _
                & " Select w.DateCompleted as [Date],w.JobNo  as [LineNo],w.JobNoID,w.DelNoteNo as DeliveryNote,w.SupplierID as AccountNo,w.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],w.Rec as Quantity,isnull(ser.RecordNo,dbo.str_label_gen('NF')) as [SerialNo],w.SerialID as SerialID  " _
                & " from ar_lns w " _
                & " left join inv_in inv On w.ItemNumber=inv.ItemNumber " _
                & " left join inv_ser ser on w.SerialID=ser.RecordID " _
                & " where  w.DateCompleted between @fromDate and @tillDate  and w.SerialID>0 and w.BuildBuy=1 " _
                & " and w.StockOrderX=0 " _
                & " order by w.DateCompleted,w.TransactionID"
        ElseIf rptType = 7 Then 'sub contractors
        End If

        ' This test is the complement of the two branches above. For 5 and 6 the text already
        ' built is kept; every other value gets the general layout here. SqlLocParam is appended
        ' after the fixed conditions, so rptType 3 ends the where clause with " and
        ' w.LocationID=-2 ", while an unlisted type appends an empty string.
        If rptType < 5 OrElse rptType > 6 Then
            ' Location uses dbo.str_alternate_locs for a negative LocationID and the inv_sf name
            ' otherwise. Warehouse is reached only through inv_sf, so it is blank whenever no
            ' location row matches.
            sql = "Declare @BuildBuy tinyint =1,@StockOrderX bit=0 " _
                & " Select w.DateCompleted as [Date],w.JobNo  as [LineNo],w.JobNoID,w.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],w.Rec as Quantity,isnull(p.PlantName,'') as Warehouse, case when w.LocationID<0 then dbo.str_alternate_locs(w.LocationID) else isnull(sf.Location,dbo.str_label_gen('NF')) end as Location  " _
                & " from ar_lns w " _
                & " left join inv_in inv On w.ItemNumber=inv.ItemNumber " _
                & " left join inv_sf sf on w.LocationID=sf.LocationID " _
                & " left join plant_description p on sf.WarehouseID=p.PlantID " _
                & " where w.DateCompleted between @fromDate and @tillDate and w.BuildBuy=@BuildBuy and w.StockOrderX=@StockOrderX   " & SqlLocParam _
                & " order by w.DateCompleted,w.TransactionID"

        End If

        Dim dt As New DataTable("nodata")
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@fromDate", SqlDbType.DateTime2).Value = fromDate
        dc.Parameters.Add("@tillDate", SqlDbType.DateTime2).Value = Till
        dc.CommandType = CommandType.Text
        da.SelectCommand = dc
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 2 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns dispatched sales lines from ar_oe_lns with DispDate inside the range. Type 1 keeps
    ''' lines with a positive LocationID. Types 2 to 5 pick one negative DispMethodID each, type 6
    ''' switches to a lot layout, and any other value returns every dispatch in the range.
    ''' </summary>
    Public Shared Function SalesOrdersCompletedLocations(ByVal fromDate As Date, ByVal Till As Date, ByVal rptType As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim sqlLocParam As String = ""
        Dim sqlShip As String = ""
        Dim SqlAgents As String = ""
        Dim sql As String = ""

        If rptType = 1 Then 'warehouse selected

            sqlLocParam = " and w.LocationID>0 "
        ElseIf rptType = 2 Then 'quality

            ' Types 2 to 5 filter on DispMethodID, not LocationID, while the Location column in
            ' the result is still derived from LocationID.
            sqlLocParam = " and w.DispMethodID=-3 "
        ElseIf rptType = 3 Then ' production

            sqlLocParam = " and w.DispMethodID=-4 "
        ElseIf rptType = 4 Then ' Subcontractors

            sqlLocParam = " and w.DispMethodID=-2 "
        ElseIf rptType = 5 Then 'unallocated

            sqlLocParam = " and w.DispMethodID=-1 "
        ElseIf rptType = 6 Then 'lot numbered lines

            ' Lot layout: lines with LotID above zero, with the lot record number from inv_lt. It
            ' has no warehouse or location columns, and it keeps WorkOrderID at the end as the
            ' other layout does.
            sqlLocParam = ""
            sql = "Select w.DispDate as [Date],w.WorkOrder  as [LineNo],w.AccountID as AccountNo,w.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],w.Disp as Quantity,isnull(ser.RecordNo,dbo.str_label_gen('NF'))  as [LotNo],w.LotID as LotID ,w.WorkOrderID  " _
                & " from ar_oe_lns w " _
                & " left join inv_in inv On w.ItemNumber=inv.ItemNumber " _
                & " left join inv_lt ser on w.LotID=ser.RecordID " _
                & " where w.DispDate between @fromDate and @tillDate  and w.LotID>0  " _
                & " order by w.DispDate,w.TransactionID"
        ElseIf rptType = 7 Then 'sub contractors

        End If

        ' Every type except 6 gets the general layout. sqlLocParam is still empty for unlisted
        ' types, so the where clause then holds only the date range.
        If rptType <> 6 Then
            ' WorkOrderID closes both layouts so a caller can open the sales order behind a row,
            ' for example through loadCompletedJobNoIssueDetails.
            sql = "Select w.DispDate as [Date],w.WorkOrder  as [LineNo],w.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],w.Disp as Quantity,isnull(p.PlantName,'') as Warehouse, case when w.LocationID<0 then dbo.str_alternate_locs(w.LocationID) else isnull(sf.Location,dbo.str_label_gen('NF')) end as Location,w.WorkOrderID  " _
                & " from ar_oe_lns w " _
                & " left join inv_in inv On w.ItemNumber=inv.ItemNumber " _
                & " left join inv_sf sf on w.LocationID=sf.LocationID " _
                & " left join plant_description p on sf.WarehouseID=p.PlantID " _
                & " where w.DispDate between @fromDate and @tillDate  " & sqlLocParam _
                & " order by w.DispDate,w.TransactionID"
        End If

        Dim dt As New DataTable("nodata")
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@fromDate", SqlDbType.DateTime2).Value = fromDate
        dc.Parameters.Add("@tillDate", SqlDbType.DateTime2).Value = Till
        dc.CommandType = CommandType.Text
        da.SelectCommand = dc
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 3 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Lists ar_lns lines completed within the range with BuildBuy 0 and StockOrderX 0, showing
    ''' warehouse, location and lot together. SqlLocParam is never assigned anything but the empty
    ''' string here, so the where clause holds only the date range and the two declared values.
    ''' </summary>
    Public Shared Function ProductionLinesCompleted(ByVal fromDate As Date, ByVal Till As Date, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim SqlLocParam As String = ""
        Dim sql As String = ""
        ' @BuildBuy and @StockOrderX are declared inside the batch with fixed values rather than
        ' bound from the code. The lot, location and warehouse joins are all left joins, so a line
        ' with none of them still appears, carrying generated labels.
        sql = "Declare @BuildBuy tinyint=0,@StockOrderX bit=0 " _
            & " Select w.DateCompleted as [Date],w.JobNo  as [LineNo],w.JobNoID,w.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],w.Rec as Quantity,isnull(p.PlantName,'') as Warehouse, case when w.LocationID<0 then dbo.str_alternate_locs(w.LocationID) else isnull(sf.Location,dbo.str_label_gen('NF')) end as Location,isnull(ser.RecordNo,dbo.str_label_gen('NF')) as [LotNo],w.LotID as LotID  " _
            & " from ar_lns w " _
            & " left join inv_in inv On w.ItemNumber=inv.ItemNumber " _
            & " left join inv_lt ser on w.LotID=ser.RecordID " _
            & " left join inv_sf sf on w.LocationID=sf.LocationID " _
            & " left join plant_description p on sf.WarehouseID=p.PlantID " _
            & " where w.DateCompleted between @fromDate and @tillDate and w.BuildBuy= @BuildBuy and w.StockOrderX=@StockOrderX    " & SqlLocParam _
            & " order by w.DateCompleted,w.TransactionID"
        Dim dt As New DataTable("nodata")
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@fromDate", SqlDbType.DateTime2).Value = fromDate
        dc.Parameters.Add("@tillDate", SqlDbType.DateTime2).Value = Till
        dc.CommandType = CommandType.Text
        da.SelectCommand = dc
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 4 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return dt

    End Function
    ''' <summary>
    ''' "cumulative" runs pln_act_sum and returns every result set it produces. Any other rptType
    ''' throws at once. A database failure, by contrast, is only logged, and the caller receives the
    ''' empty DataSet.
    ''' </summary>
    Public Shared Function activitySummary(ByVal fromDate As Date, ByVal tillDate As Date, ByVal rptType As String, ByVal UserID As Integer, ByVal userS As String) As DataSet

        Dim sql As String = ""
        Dim dsGraph As New DataSet

        If rptType = "cumulative" Then
            sql = "pln_act_sum"

            Try
                Dim dcg As SqlClient.SqlCommand
                Dim dag As SqlClient.SqlDataAdapter
                ' All period boundaries come from tillDate. For a tillDate on day 15 of month 5,
                ' MonthStart is day 1 of month 5 and YearStart is day 1 of month 1 of the same
                ' year. @YearEnd is tillDate itself, time included, and @WeekStart comes from
                ' suRptDB.getMondayStart(tillDate).
                Dim monthStart As Date = New Date(tillDate.Year, tillDate.Month, 1)
                Dim dbconng As SqlClient.SqlConnection
                Dim yearStart As Date = New Date(tillDate.Year, 1, 1)
                dbconng = New SqlClient.SqlConnection(My.Settings.connectionString)
                dag = New SqlClient.SqlDataAdapter
                dcg = New SqlClient.SqlCommand(sql, dbconng)

                dcg.Parameters.Add("@WeekStart", SqlDbType.DateTime2, 50).Value = suRptDB.getMondayStart(tillDate)
                dcg.Parameters.Add("@MonthStart", SqlDbType.DateTime2, 50).Value = monthStart
                dcg.Parameters.Add("@YearStart", SqlDbType.DateTime2, 50).Value = yearStart
                dcg.Parameters.Add("@YearEnd", SqlDbType.DateTime2, 50).Value = tillDate
                dcg.CommandType = CommandType.StoredProcedure

                dag.SelectCommand = dcg
                ' Fill on a DataSet adds one table per result set, named Table, Table1 and so on,
                ' so callers index the results by position.
                dag.Fill(dsGraph)
            Catch ex As Exception
                Dim msg As String = " PlnReportsDB , Error 4 b"
                ErrorLog.WriteMsg(msg, ex, False)
            End Try
        Else
            ' The exception text matches the message the Catch above logs, so the two cases read
            ' alike in messages even though only this one reaches the caller.
            Throw New Exception(" PlnReportsDB , Error 4 b")
        End If


        Return dsGraph

    End Function
    ''' <summary>
    ''' Builds one graph series. isWeek fixes seven daily or six monthly buckets in the shared
    ''' fields, and rptType selects a sqlGraph builder. OptionalAccountID either adds an account
    ''' filter or, for rejects, chooses among three builders. Every query then runs with the same
    ''' five bound parameters, whether or not its text refers to them.
    ''' </summary>
    Public Shared Function ProductionTrends(ByVal OptionalItemNo As String, ByVal fromDate As Date, ByVal tillDate As Date, ByVal rptType As String, ByVal OptionalAccountID As Integer, ByVal isWeek As Boolean, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim dt As New DataTable("data")

        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim sql As String = ""
        Dim sqlNo As String = ""
        Dim sqlAccountID As String = ""
        Dim sqlConversionRate As String = ""

        Dim sqlBuildBuy As String = ""
        Dim IsWeekP As Integer = 0


        If isWeek Then
            ' MinimumCapacity only reserves room for rows. It creates no buckets; the number of
            ' rows returned depends entirely on the query.
            dt.MinimumCapacity = 7
            IsWeekP = 1
            ' The interval fields must be set before any builder runs, because each builder reads
            ' graphInterval and StringIntervalName while it assembles its text.
            graphInterval = "7Day"
            StringIntervalName = "dbo.str_datefromparts_wkDay(yr,Mth,MthDay) as [Day]"
        Else
            dt.MinimumCapacity = 6
            graphInterval = "6Month"
            StringIntervalName = "  dbo.str_mthname_abrv(Mth) as [Month]"
        End If
        ' An empty item number leaves sqlNo empty, so every item is counted; @ItemNumber is still
        ' bound further down. Each fragment starts with " and " because builders append it after a
        ' complete condition.
        If OptionalItemNo.Length > 0 Then sqlNo = " and c.ItemNumber=@ItemNumber "

        If rptType = "purchasing_value" Then
            sqlBuildBuy = " and c.BuildBuy=1 " ' 1=purchased  and 0=manufactured and 2=Stock
            ' With a supplier, values are restricted to that SupplierID and each price is
            ' multiplied by c.ConversionRate. The fragment ends in "* " so that it prefixes
            ' c.UnitPrice*c.Rec inside the builder. Without a supplier the values are plain
            ' UnitPrice*Rec.
            If OptionalAccountID > 0 Then
                sqlConversionRate = "c.ConversionRate* "
                sqlAccountID = " and c.SupplierID=@AccountID "
            End If
            sql = sqlGraphProductionandPurchasing(sqlNo, sqlAccountID, sqlConversionRate, sqlBuildBuy)
        ElseIf rptType = "production_value" Then
            sqlBuildBuy = " and c.BuildBuy=0 " ' 0=manufactured and 1=purchased and 2=Stock
            sql = sqlGraphProductionandPurchasing(sqlNo, sqlAccountID, sqlConversionRate, sqlBuildBuy)
        ElseIf rptType = "stock_value" Then
            ' The stock graph keeps only BuildBuy 2 lines whose OrderSourceID is 201.
            sqlBuildBuy = " and c.BuildBuy=2 and c.OrderSourceID=201 " ' 0=manufactured and 1=purchased and 2=Stock
            sql = sqlGraphProductionandPurchasing(sqlNo, sqlAccountID, sqlConversionRate, sqlBuildBuy)

        ElseIf rptType = "skx" Then 'Back Orders reserved from Stock
            ' No BuildBuy fragment is passed here, because the builder splits quantities by
            ' BuildBuy itself.
            If OptionalAccountID > 0 Then
                sqlAccountID = " and c.SupplierID=@AccountID "
            End If
            sql = sqlGraphBackOrdersRservedFromStock(sqlNo, sqlAccountID)

        ElseIf rptType = "sales_turnaround" Then
            ' Sales turnaround reads ar_oe_lns, where the account column is AccountID rather than
            ' SupplierID.
            If OptionalAccountID > 0 Then
                sqlAccountID = " and c.AccountID=@AccountID "
            End If
            sql = sqlGraphSalesTurnAround(sqlNo, sqlAccountID)
        ElseIf rptType = "stockorders_turnaround" Then
            ' Stock-order turnaround takes only the item filter; OptionalAccountID has no effect
            ' on this graph.
            sql = sqlGraphStockOrdersTurnAround(sqlNo)
        ElseIf rptType = "production_rejects_by_rejectcode" Then
            ' OptionalAccountID acts as a selector here. Above zero it is the reject CodeID
            ' written into the text, zero gives totals across all codes, and -1 also brings in
            ' completed production. Any value below -1 leaves sql empty, and the Catch below
            ' handles the failed Fill.
            If OptionalAccountID > 0 Then
                sql = sqlGraphProductionRejectsByRefectCode(sqlNo, OptionalAccountID)
            ElseIf OptionalAccountID = 0 Then
                sql = sqlGraphProductionRejectsByQuantity(sqlNo)
            ElseIf OptionalAccountID = -1 Then
                sql = sqlGraphProductionRejectsNonConforming(sqlNo)
            End If

        ElseIf rptType = "production_lines" Then
            Dim sqlBB As String = ""
            ' With a supplier, only BuildBuy 1 lines are counted, at converted values. Without
            ' one, BuildBuy 0 and 1 are both included through BuildBuy<2, and values stay
            ' unconverted.
            If OptionalAccountID > 0 Then
                sqlConversionRate = "c.ConversionRate* "
                sqlAccountID = " and c.SupplierID=@AccountID "
                sqlBB = " and c.BuildBuy=1 "
            Else
                sqlBB = " and c.BuildBuy<2 "
            End If
            sql = sqlGraphProductionandPurchasing(sqlNo, sqlAccountID, sqlConversionRate, sqlBB)
        ElseIf rptType = "shippedlines_grossprofit" Then
            If OptionalAccountID > 0 Then
                sqlConversionRate = " "
                sqlAccountID = " and c.AccountID=@AccountID "
            End If
            ' Gross profit filters on the sales AccountID when one is given, otherwise it covers
            ' all accounts.
            sql = sqlGraphGrossProfit(sqlNo, sqlAccountID)
        ElseIf rptType = "item_stock_value" Then
            ' With an item, the per-item stock history builder runs. Without one,
            ' sqlGraphStockValueAllItems walks every item with a cursor and adds the per-item
            ' results together.
            If OptionalItemNo.Length > 0 Then
                sql = sqlGraphStockItemValue(sqlNo, False)
            Else
                sql = sqlGraphStockValueAllItems()
            End If
        ElseIf rptType = "stockorders_stocklevels" Then
            ' Stock levels for stock orders reuse the per-item builder with the order comparison
            ' columns added. When no item was given sqlNo is empty, so that builder reads every
            ' ar_inv_avg row in the window as one series.
            sql = sqlGraphStockItemValue(sqlNo, True)
        End If
        ' If rptType matched no branch, sql is still empty, Fill fails into the Catch, and the
        ' empty table named "data" is returned.
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = OptionalItemNo
        dc.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        dc.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        dc.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = OptionalAccountID
        ' @IsWeek is 1 or 0. Every builder keeps the day of month only when it is 1 and otherwise
        ' uses 1 for MthDay, so each month collapses into a single bucket.
        dc.Parameters.Add("@IsWeek", SqlDbType.TinyInt, 50).Value = IsWeekP
        dc.CommandType = CommandType.Text

        da.SelectCommand = dc
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 5 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return dt

    End Function
    Private Shared Function sqlGraphBackOrdersRservedFromStock(ByVal sqlItemNoFilter As String, ByVal sqlSupplierAccountID As String) As String

        ' Bucket example: with @isWeek 1, a line completed on day 14 of month 3 is stored under
        ' that year, 3 and 14. With @isWeek 0 it goes under the year, 3 and 1, together with every
        ' other day of that month. The final Select groups by the same three keys and orders by
        ' them.
        Dim sql As String = oeDB.GraphTableSelect(graphInterval, "FrmQty int,TotalQty int") _
                & " Declare @StockOrderX bit =0 " _
                & " insert @temp(Yr,Mth,MthDay,FrmQty,TotalQty) " _
                & " Select datepart(yy,c.DateCompleted),datepart(m,c.DateCompleted),case when @isWeek=1 then  datepart(d,c.DateCompleted) else 1 end ,sum(case when c.BuildBuy=2 then c.Rec else 0 end), SUM(c.Rec)  from ar_lns c " _
                & " where c.DateCompleted  between @fromDate and @tillDate " & sqlItemNoFilter & sqlSupplierAccountID _
                & " and c.StockOrderX=@StockOrderX " _
                & " Group by datepart(yy,c.DateCompleted),datepart(m,c.DateCompleted), case when @isWeek=1 then datepart(d,c.DateCompleted) else 1 end 	" _
                & " Select  " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(sum(FrmQty),0) as Stock,isnull(sum(TotalQty),0) as Total	 from @temp	" _
                & " Group by Yr,Mth,MthDay  Order By Yr,Mth,MthDay"


        Return sql
    End Function
    ''' <summary>
    ''' Builds the quantity and value series for the purchasing, production, stock and
    ''' production-lines graphs. The caller's fragments are appended to the where clause in the
    ''' order item, account, BuildBuy, so each must be empty or begin with " and ".
    ''' sqlConversionRate is placed directly in front of c.UnitPrice in both value sums.
    ''' </summary>
    Private Shared Function sqlGraphProductionandPurchasing(ByVal sqlItemNoFilter As String, ByVal sqlSupplierAccountID As String, ByVal sqlConversionRate As String, ByVal sqlBuildBuy As String) As String

        ' Lines with OrderSourceID 100 feed StockOrder, lines above 100 feed BackOrder, and lines
        ' below 100 feed neither. Example: in one bucket, a line with source 100, Rec 5 and
        ' UnitPrice 2, and a line with source 150, Rec 3 and UnitPrice 4. They give StockOrder 5,
        ' BackOrder 3, StockOrderNetValue 10 and BackOrderNetValue 12.
        Dim sql As String = oeDB.GraphTableSelect(graphInterval, "StockOrder int,BackOrder int,StockOrderValue decimal(19,2),BackOrderValue decimal(19,2)") _
                & " Declare @StockOrderX bit=0 " _
                & " insert @temp(Yr,Mth,MthDay,StockOrder,BackOrder,StockOrderValue,BackOrderValue) " _
                & " Select datepart(yy,c.DateCompleted),datepart(m,c.DateCompleted),case when @isWeek=1 then  datepart(d,c.DateCompleted) else 1 end ,sum(case when c.OrderSourceID=100 then c.Rec else 0 end),sum(case when c.OrderSourceID>100 then c.Rec else 0 end), sum(case when c.OrderSourceID=100  then " & sqlConversionRate & "c.UnitPrice*c.Rec else 0 end), sum(case when c.OrderSourceID>100  then " & sqlConversionRate & "c.UnitPrice*c.Rec else 0 end) from ar_lns c " _
                & " where c.DateCompleted  between @fromDate and @tillDate  " & sqlItemNoFilter & sqlSupplierAccountID & sqlBuildBuy _
                & " and c.StockOrderX=@StockOrderX " _
                & " Group by datepart(yy,c.DateCompleted),datepart(m,c.DateCompleted), case when @isWeek=1 then datepart(d,c.DateCompleted) else 1 end 	" _
                & " Select  " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(sum(StockOrder),0) as StockOrder, isnull(sum(BackOrder),0) as BackOrder,isnull(sum(StockOrderValue),0) as StockOrderNetValue,isnull(sum(BackOrderValue),0) as BackOrderNetValue  from @temp	 Group by Yr,Mth,MthDay "


        Return sql
    End Function
    ''' <summary>
    ''' Measures the days from DateRaised to DispDate for dispatched sales lines and keeps average,
    ''' maximum, minimum and line count per bucket. DateDiff with dd counts day boundaries crossed,
    ''' so a line raised in the evening and dispatched the next morning counts as 1. Avg over
    ''' integers truncates: 2, 3 and 5 days average to 3.
    ''' </summary>
    Private Shared Function sqlGraphSalesTurnAround(ByVal sqlItemNoFilter As String, ByVal sqlAccountID As String) As String

        ' The insert names TurnAround, Lines, MaxTurn, MinTurn in the same order as the select's
        ' Avg, count, max and Min. That order differs from the column order handed to
        ' GraphTableSelect, so edit the two lists together.
        Dim sql As String = oeDB.GraphTableSelect(graphInterval, "TurnAround int,MaxTurn int, MinTurn int, Lines int ") _
                 & " insert @temp(Yr,Mth,MthDay,TurnAround,Lines,MaxTurn,MinTurn) " _
                 & " Select datepart(yy,c.DispDate),datepart(m,c.DispDate),case when @isWeek=1 then  datepart(d,c.DispDate) else 1 end ,Avg(DateDiff(dd,c.DateRaised,c.DispDate)),count(c.TransactionID),max(DateDiff(dd,c.DateRaised,c.DispDate)),Min(DateDiff(dd,c.DateRaised,c.DispDate))   from ar_oe_lns c " _
                 & " where c.DispDate  between @fromDate and @tillDate " & sqlItemNoFilter & sqlAccountID _
                 & " Group by datepart(yy,c.DispDate),datepart(m,c.DispDate), case when @isWeek=1 then datepart(d,c.DispDate) else 1 end 	" _
                & " Select  " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(Min(MinTurn),0) as MinTurnAround, isnull(Avg(TurnAround),0) as AvgTurnAround,isnull(Max(MaxTurn),0) as MaxTurnAround, isnull(sum(Lines),0) as Lines		 from @temp	 Group by Yr,Mth,MthDay "

        Return sql
    End Function
    ''' <summary>
    ''' Same measures as the sales version, but over ar_lns from DateRaised to DateCompleted, and
    ''' only for OrderSourceID 100. It filters by item alone.
    ''' </summary>
    Private Shared Function sqlGraphStockOrdersTurnAround(ByVal sqlItemNoFilter As String) As String

        Dim sql As String = oeDB.GraphTableSelect(graphInterval, "TurnAround int,MaxTurn int, MinTurn int, Lines int") _
                 & " Declare @OrderSourceID tinyint=100 " _
                 & " insert @temp(Yr,Mth,MthDay,TurnAround,Lines,MaxTurn,MinTurn) " _
                & " Select datepart(yy,c.DateCompleted),datepart(m,c.DateCompleted),case when @isWeek=1 then  datepart(d,c.DateCompleted) else 1 end, Avg(DateDiff(dd,c.DateRaised,c.DateCompleted)),count(c.TransactionID),max(DateDiff(dd,c.DateRaised,c.DateCompleted)),Min(DateDiff(dd,c.DateRaised,c.DateCompleted))   from ar_lns c" _
                & " where c.DateCompleted   between @fromDate  and @tillDate and c.OrderSourceID=@OrderSourceID " & sqlItemNoFilter _
                & " Group by datepart(yy,c.DateCompleted),datepart(m,c.DateCompleted), case when @isWeek=1 then datepart(d,c.DateCompleted) else 1 end 	" _
                & " Select  " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(Min(MinTurn),0) as MinTurnAround, isnull(Avg(TurnAround),0) as AvgTurnAround,isnull(Max(MaxTurn),0) as MaxTurnAround, isnull(sum(Lines),0) as Lines		 from @temp	 Group by Yr,Mth,MthDay "

        Return sql
    End Function
    ''' <summary>
    ''' Totals rejects from ar_rj per DateRaised bucket: Rejected is Qty and RejectBatch is
    ''' CompletedQty+Qty. Example: a record with CompletedQty 45 and Qty 5 adds 5 to Rejected and 50
    ''' to RejectBatch. The update sets MthDay to 1 on any row where it is null before
    ''' dbo.fnc_datefromparts builds the Date column.
    ''' </summary>
    Private Shared Function sqlGraphProductionRejectsByQuantity(ByVal sqlItemNoFilter As String) As String

        ' Every bucket row in @temp comes from a single insert here, so the final Group By only
        ' regroups rows that are already unique per bucket.
        Dim sql As String = oeDB.GraphTableSelect(graphInterval, "Quantity int,BatchQty int") _
                & " insert @temp(Yr,Mth,MthDay,Quantity,BatchQty) " _
                & " Select datepart(yy,c.DateRaised),datepart(m,c.DateRaised),case when @isWeek=1 then  datepart(d,c.DateRaised) else 1 end ,sum(Qty),sum(CompletedQty+Qty)   from ar_rj c" _
                & " where c.DateRaised  between @fromDate and @tillDate " & sqlItemNoFilter _
                & " Group by datepart(yy,c.DateRaised),datepart(m,c.DateRaised), case when @isWeek=1 then datepart(d,c.DateRaised) else 1 end 	" _
                & " update @temp set MthDay=1 where MthDay is null " _
                & " Select  " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(sum(Quantity),0) as Rejected, isnull(sum(BatchQty),0) as [RejectBatch]	 from @temp	" _
                & " Group by Yr,Mth,MthDay "

        Return sql
    End Function
    Private Shared Function sqlGraphProductionRejectsNonConforming(ByVal sqlItemNoFilter As String) As String

        Dim sql As String = oeDB.GraphTableSelect(graphInterval, "Quantity int,BatchQty int, ReceivedQty int") _
                & " Declare @BuildBuy tinyint =0 " _
                & " insert @temp(Yr,Mth,MthDay,Quantity,BatchQty) " _
                & " Select datepart(yy,c.DateRaised),datepart(m,c.DateRaised),case when @isWeek=1 then  datepart(d,c.DateRaised) else 1 end ,sum(Qty),sum(CompletedQty+Qty)   from ar_rj c" _
                & " where c.DateRaised  between @fromDate and @tillDate " & sqlItemNoFilter _
                & " Group by datepart(yy,c.DateRaised),datepart(m,c.DateRaised), case when @isWeek=1 then datepart(d,c.DateRaised) else 1 end 	" _
                & " insert @temp(Yr,Mth,MthDay,ReceivedQty) " _
                & " Select datepart(yy,c.DateCompleted),datepart(m,c.DateCompleted),case when @isWeek=1 then  datepart(d,c.DateCompleted) else 1 end ,sum(Rec)   from ar_lns c" _
                & " where c.DateCompleted  between @fromDate and @tillDate and c.BuildBuy= @BuildBuy " & sqlItemNoFilter _
                & " Group by datepart(yy,c.DateCompleted),datepart(m,c.DateCompleted), case when @isWeek=1 then datepart(d,c.DateCompleted) else 1 end 	" _
                & " update @temp set MthDay=1 where MthDay is null " _
                & " Select  " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(sum(Quantity),0) as Rejected, isnull(sum(BatchQty),0) as [RejectBatch], isnull(sum(Quantity),0)+isnull(sum(ReceivedQty),0) as [Completed]	 from @temp	" _
                & " Group by Yr,Mth,MthDay "

        Return sql
    End Function
    ''' <summary>
    ''' Same totals as the by-quantity builder, limited to one reject code. CodeID is an Integer
    ''' turned into text with ToString and written into the where clause, so only digits and a sign
    ''' can reach the SQL. The item fragment that follows starts with a space, which keeps the two
    ''' apart.
    ''' </summary>
    Private Shared Function sqlGraphProductionRejectsByRefectCode(ByVal sqlItemNoFilter As String, ByVal CodeID As Integer) As String


        Dim sql As String = oeDB.GraphTableSelect(graphInterval, "Quantity int,BatchQty int") _
                & " insert @temp(Yr,Mth,MthDay,Quantity,BatchQty) " _
                & " Select datepart(yy,c.DateRaised),datepart(m,c.DateRaised),case when @isWeek=1 then  datepart(d,c.DateRaised) else 1 end ,sum(Qty),sum(CompletedQty+Qty)   from ar_rj c" _
                & " where c.DateRaised  between @fromDate and @tillDate and CodeID =" & CodeID.ToString & sqlItemNoFilter _
                & " Group by datepart(yy,c.DateRaised),datepart(m,c.DateRaised), case when @isWeek=1 then datepart(d,c.DateRaised) else 1 end 	" _
                & " update @temp set MthDay=1 where MthDay is null " _
                & " Select  " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(sum(Quantity),0) as Rejected, isnull(sum(BatchQty),0) as [RejectBatch]	 from @temp	" _
                & " Group by Yr,Mth,MthDay "

        Return sql
    End Function
    Private Shared Function sqlGraphGrossProfit(ByVal sqlItemNoFilter As String, ByVal sqlAccountID As String) As String
        Dim sql As String = oeDB.GraphTableSelect(graphInterval, "NetSale decimal(19,2),DirectCosts decimal(19,2)") _
                & " insert @temp(Yr,Mth,MthDay,NetSale,DirectCosts) " _
                & " Select datepart(yy,c.DispDate),datepart(m,c.DispDate),case when @isWeek=1 then  datepart(d,c.DispDate) else 1 end ,sum(c.Disp*c.UnitPrice*(1-c.LineDiscount) ),isnull((Select SUM(u.UnitPrice*u.Rec) from ar_lns u where u.WorkOrderID=c.WorkOrderID),0)   from ar_oe_lns c" _
                & " where c.DispDate between @fromDate and @tillDate  " & sqlItemNoFilter & sqlAccountID _
                & " Group by datepart(yy,c.DispDate),datepart(m,c.DispDate), case when @isWeek=1 then datepart(d,c.DispDate) else 1 end ,c.WorkOrderID	" _
                & " update @temp set MthDay=1 where MthDay is null " _
                & " Select " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(sum(NetSale),0) as NetSales, isnull(sum(DirectCosts),0) as DirectCosts	 from @temp	" _
                & " Group by Yr,Mth,MthDay "

        Return sql
    End Function
    Private Shared Function sqlGraphStockItemValue(ByVal sqlItemNoFilter As String, ByVal includeSOComparison As Boolean) As String

        Dim ctr As String = ""
        Dim startLoopDates As String = ""
        Dim AddEndLoopDates As String = ""
        ' The start is moved back by one less than the pass count, so the last pass lands on the
        ' fromDate the caller supplied. Weekly mode covers that day and the six before it; monthly
        ' mode covers that month and the five before it.
        If graphInterval = "7Day" Then
            startLoopDates = " set @fromDate=DateAdd(dd,-6, @fromdate) "
            ctr = " while(@Ctr < 7 ) Begin "
            AddEndLoopDates = "set @fromDate=DateAdd(dd,1,@fromDate) "
        ElseIf graphInterval = "6Month" Then
            startLoopDates = " set @fromDate=DateAdd(m,-5, @fromdate) "
            ctr = " while(@Ctr < 6 ) Begin "
            AddEndLoopDates = "  set @fromDate=DateAdd(m,1,@fromDate) "
        End If

        Dim sqlsoCheck As String = ""
        Dim sqlSoCheckInterval As String = ""
        Dim sqlSoCheckSum As String = ""
        ' The comparison rows count order lines by DateRaised from @fromDate2, the window start
        ' saved before the loop advanced @fromDate, so they fall into the same buckets as the
        ' stock rows. sqlsoCheck adds their two columns to @temp and sqlSoCheckSum adds them to
        ' the output.
        If includeSOComparison Then
            sqlsoCheck = ",StockOrders int,BackOrders int"
            sqlSoCheckSum = ",isnull(sum(StockOrders),0) as StockOrder,isnull(sum(BackOrders),0) as BackOrder "
            ' The case expressions wrap sum rather than sit inside it because OrderSourceID is in
            ' the Group By. Each group holds one source value, so its total goes wholly to
            ' StockOrders or wholly to BackOrders. These rows leave Stock and StockValue null, and
            ' Avg skips nulls, so they do not dilute the stock averages.
            sqlSoCheckInterval = " Declare @OrderSourceID tinyint=100,  " _
                                    & " @stockOrderX bit=0 " _
                                    & " insert @temp(Yr,Mth,MthDay,StockOrders,BackOrders) " _
                                    & " Select datepart(yy,c.DateRaised),datepart(m,c.DateRaised),case when @isWeek=1 then  datepart(d,c.DateRaised) else 1 end , case when c.OrderSourceID=@OrderSourceID then sum(c.Rec) else 0 end, case when c.OrderSourceID>@OrderSourceID  then sum(c.Rec) else 0 end   from ar_lns c" _
                                    & " where c.DateRaised   between @fromDate2  and @tillDate" & sqlItemNoFilter _
                                    & " Group by datepart(yy,c.DateRaised),datepart(m,c.DateRaised), case when @isWeek=1 then datepart(d,c.DateRaised) else 1 end,c.OrderSourceID 	"
        End If

        ' @tempValues holds the in-window history with its bucket keys computed once. The identity
        ' ID in @temp records insertion order, which lets "Top 1 … Order by ID Desc" find the last
        ' level written in the previous pass. When no record precedes the window, pass 0 writes a
        ' row of nulls so the first bucket still exists; isnull later reports it as 0.
        Dim sql As String = startLoopDates _
                & " Declare @tempValues table (DateRaised Datetime2(2),Yr int,Mth tinyint,MthDay tinyint, Stock int, StockValue decimal(19,2) ) " _
                & " Declare @StockInitial int,@StockValue decimal(19,2) ,@fromDate2 Datetime2(2)=@fromDate " _
                & " insert @tempValues(DateRaised,yr,Mth,MthDay, Stock, StockValue) " _
                & " Select c.DateRaised,datepart(yy,c.DateRaised),datepart(m,c.DateRaised),case when @isWeek=1 then  datepart(d,c.DateRaised) else 1 end,c.Stock,c.AvgVal*c.Stock  from ar_inv_avg c " _
                & " where  c.DateRaised between @fromDate and @tillDate " & sqlItemNoFilter _
                & " order by c.DateRaised " _
                & " Declare @temp table (ID  int Identity,Yr int,Mth tinyint,MthDay tinyint, Stock int, StockValue decimal(19,2) " & sqlsoCheck & ") " _
                & " Declare @Ctr int =0 " & ctr _
                & " set  @StockInitial=null " _
                & " set  @StockValue=null " _
                & " if ( @Ctr>0) Begin " _
                & "     Select Top 1 @StockInitial=Stock,@StockValue=StockValue from @temp Order by ID Desc " _
                & "     insert @temp(Yr,Mth,MthDay,Stock,StockValue)  " _
                & "      Values(datepart(yy,@fromDate),datepart(m,@fromDate),case when @isWeek=1 then  datepart(d,@fromDate) else 1 end ,@StockInitial,@StockValue) " _
                & " End " _
                & " if ( @Ctr=0) Begin " _
                & "     insert @temp (yr,Mth,MthDay,Stock, StockValue) " _
                & "     Select Top 1 datepart(yy,@fromDate),datepart(m,@fromDate),case when @isWeek=1 then  datepart(d,@fromDate) else 1 end ,c.Stock,c.AvgVal*c.Stock " _
                & "     from ar_inv_avg c where  c.DateRaised <@fromDate " & sqlItemNoFilter _
                & " order by c.DateRaised Desc   " _
                & "     IF not EXISTS (SELECT * FROM @temp)  " _
                & "         BEGIN insert @temp (yr,Mth,MthDay,Stock, StockValue) Values (datepart(yy,@fromDate),datepart(m,@fromDate),case when @isWeek=1 then  datepart(d,@fromDate) else 1 end,@StockInitial,@StockValue) END " _
                & "     End " _
                & "     Insert @temp(yr,Mth,MthDay,Stock,StockValue) " _
                & "     Select yr,Mth,MthDay ,c.Stock,c.StockValue " _
                & "     from @tempValues c " _
                & "     where yr=datepart(yy,@fromDate) and Mth=datepart(m,@fromDate) and MthDay=case when @isWeek=1 then datepart(d,@fromDate) else 1 end order by c.DateRaised asc " & AddEndLoopDates _
                & " set @Ctr=@Ctr+1 " _
                & " End " _
                & sqlSoCheckInterval _
                & " Select " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(Avg(Stock),0) as Stock ,isnull(avg(StockValue),0) as StockValue " & sqlSoCheckSum & " from @temp  Group by Yr,Mth,MthDay "

        Return sql
    End Function
    Private Shared Function sqlGraphStockValueAllItems() As String
        Dim startLoopDates As String = ""
        Dim ctr As String = ""
        Dim AddEndLoopDates As String = ""
        If graphInterval = "7Day" Then
            startLoopDates = "set @fromDate=DateAdd(dd,-6, @fromdate) "
            ctr = " while(@Ctr < 7 ) Begin "
            AddEndLoopDates = " Set @fromDate=DateAdd(dd,1,@fromDate) "
        ElseIf graphInterval = "6Month" Then
            startLoopDates = "set @fromDate=DateAdd(m,-5, @fromdate) "
            ctr = " while(@Ctr < 6 ) Begin "
            AddEndLoopDates = " Set @fromDate=DateAdd(m,1,@fromDate) "
        End If
        ' @fromDateReset keeps the shifted window start, and each item restores @fromDate from it
        ' and resets @Ctr. Both tables are cleared per item as well, otherwise one item's last
        ' level would be carried into the next. The cursor fetches into @ItemNumber, which is the
        ' parameter bound in ProductionTrends, overwritten for each item.
        Dim sql As String = startLoopDates _
            & " Declare @fromDateReset Datetime2(2)=@fromDate " _
            & " Declare @tempValues table (DateRaised Datetime2(2),Yr int,Mth tinyint,MthDay tinyint, Stock int, StockValue decimal(19,2)) " _
            & " Declare @StockInitial int=null,@StockValue decimal(19,2)=null " _
            & " Declare @Ctr int =0 " _
            & " Declare @tempFinal table (Yr int,Mth tinyint,MthDay tinyint,Stock int, StockValue decimal(19,2)) " _
            & " Declare @temp table (ID  int Identity,Yr int,Mth tinyint,MthDay tinyint, Stock int, StockValue decimal(19,2)) " _
            & " Declare itemList  cursor fast_forward  for Select c.ItemNumber  from ar_inv_avg c where  c.DateRaised <=@tillDate Group By ItemNumber  " _
            & " open itemList   fetch next from itemList into @ItemNumber  " _
            & "  While (@@fetch_status=0) Begin " _
            & "  Delete @temp" _
            & "  set @fromDate=@fromDateReset " _
            & "  Delete @tempValues" _
            & "  set @Ctr= 0" _
            & "  insert @tempValues(DateRaised,yr,Mth,MthDay, Stock, StockValue) " _
            & "  Select c.DateRaised,datepart(yy,c.DateRaised),datepart(m,c.DateRaised),case when @isWeek=1 then  datepart(d,c.DateRaised) else 1 end,c.Stock,c.AvgVal*c.Stock  from ar_inv_avg c  where  c.DateRaised between @fromDate and @tillDate and c.ItemNumber=@ItemNumber order by c.DateRaised " _
            & ctr _
            & " set @StockInitial =null " _
            & " set @StockValue =null " _
            & " if ( @Ctr>0) Begin " _
            & "     Select Top 1 @StockInitial=Stock,@StockValue=StockValue from @temp Order by ID Desc " _
            & "     insert @temp(Yr,Mth,MthDay,Stock,StockValue)  " _
            & "      Values(datepart(yy,@fromDate),datepart(m,@fromDate),case when @isWeek=1 then  datepart(d,@fromDate) else 1 end ,@StockInitial,@StockValue) " _
            & " End " _
            & " if ( @Ctr=0) Begin " _
            & "     insert @temp (yr,Mth,MthDay,Stock, StockValue) " _
            & "     Select Top 1 datepart(yy,@fromDate),datepart(m,@fromDate),case when @isWeek=1 then  datepart(d,@fromDate) else 1 end ,c.Stock,c.AvgVal*c.Stock " _
            & "     from ar_inv_avg c where  c.DateRaised <=@fromDate and c.ItemNumber=@ItemNumber order by c.DateRaised Desc   " _
            & "     IF not EXISTS (SELECT * FROM @temp)  " _
            & "         BEGIN insert @temp (yr,Mth,MthDay,Stock, StockValue) Values (datepart(yy,@fromDate),datepart(m,@fromDate),case when @isWeek=1 then  datepart(d,@fromDate) else 1 end,@StockInitial,@StockValue) END " _
            & "     End " _
            & "     Insert @temp(yr,Mth,MthDay,Stock,StockValue) " _
            & "     Select yr,Mth,MthDay ,c.Stock,c.StockValue " _
            & "     from @tempValues c " _
            & "     where yr=datepart(yy,@fromDate) and Mth=datepart(m,@fromDate) and MthDay=case when @isWeek=1 then datepart(d,@fromDate) else 1 end order by c.DateRaised asc " _
            & AddEndLoopDates _
            & " set @Ctr=@Ctr+1 " _
            & " End " _
             & " insert @tempFinal Select  Yr,Mth,MthDay,avg(Stock), avg(StockValue) from @temp Group By Yr,Mth,MthDay Order By Yr,Mth,MthDay fetch next from itemList into @ItemNumber " _
             & " End  close itemList  deallocate itemList " _
             & " Select " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(sum(Stock),0) as Stock ,isnull(sum(StockValue),0) as StockValue  from @tempFinal " _
             & " Group by Yr,Mth,MthDay  Order By Yr,Mth,MthDay"
        Return sql
    End Function


    ''' <summary>
    ''' Lists ar_lns lines completed within the range with status, unit price and a Source label.
    ''' For BuildBuy 1 the label has a hyphen and the SupplierID appended. BuildBuy values other
    ''' than 0, 1 and 2 give a null Source, because the case has no else.
    ''' </summary>
    Public Shared Function masOrdersCompleted(ByVal fromDate As Date, ByVal TillDate As Date, ByVal rptType As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable


        Dim sqlSource As String = ""
        Dim sqlF As String = ""
        Dim sqlW As String = ""


        Dim sql As String = ""
        Dim sqlDeclare As String = ""


        ' Type 1 keeps OrderSourceID 100 only and type 2 keeps 200 and above. Any other value
        ' leaves both fragments empty, so every completed line in the range is returned.
        If rptType = 1 Then
            sqlDeclare = " Declare @OrderSourceID  tinyint=100 "
            sqlSource = " and a.OrderSourceID=@OrderSourceID "
        ElseIf rptType = 2 Then
            sqlDeclare = " Declare @OrderSourceID tinyint =200 "
            sqlSource = " and a.OrderSourceID>=@OrderSourceID " 'backs or child
        End If
        sql = sqlDeclare & sqlF & sqlW _
             & " Select a.DateCompleted as [Completed],a.JobNo as [LineNo],a.JobNoID,a.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],a.Rec as Quantity,ps.StatusName as [Status] ,a.UnitPrice,case a.BuildBuy when 0 then isnull(bb.BuildBuy,dbo.str_label_gen('NF')) when 1 then isnull(bb.BuildBuy,dbo.str_label_gen('NF'))+'-'+convert(varchar(50),SupplierID) when 2 then isnull(bb.BuildBuy,dbo.str_label_gen('NF')) end as [Source] " _
             & " from ar_lns a " _
             & " left join pro_st ps on a.StatusID=ps.StatusID " _
             & " left join inv_bb bb on a.BuildBuy=bb.BuildBuyID " _
             & " left join inv_in inv on a.ItemNumber=inv.ItemNumber " _
             & " where a.DateCompleted between @fromDate and @tillDate " & sqlSource _
             & " order by a.DateCompleted,a.TransactionID"
        Dim dt As New DataTable("nodata")
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@fromDate", SqlDbType.DateTime2).Value = fromDate
        dc.Parameters.Add("@tillDate", SqlDbType.DateTime2).Value = TillDate
        dc.CommandType = CommandType.Text
        da.SelectCommand = dc
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 8 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Type 1 runs rpt_pro_batch_load and type 2 runs rpt_comp_batch_load, both with the date range
    ''' and the item number. Any other value leaves the procedure name empty, so Fill fails, the
    ''' error is logged and the empty table is returned.
    ''' </summary>
    Public Shared Function rptloadBatchedOrders(ByVal rptType As Integer, ByVal fromDate As Date, ByVal Till As Date, ByVal ItemNumber As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim sql As String = ""

        If rptType = 1 Then

            sql = "rpt_pro_batch_load"


        ElseIf rptType = 2 Then

            sql = "rpt_comp_batch_load"

        End If
        Dim dt As New DataTable("nodata")
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@fromDate", SqlDbType.DateTime2).Value = fromDate
        dc.Parameters.Add("@tillDate", SqlDbType.DateTime2).Value = Till
        dc.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        dc.CommandType = CommandType.StoredProcedure
        da.SelectCommand = dc
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 9 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Serves the current-order views. Six rptType values return at once through helpers. The rest
    ''' build a filtered query on pro_cur, appending conditions in a fixed order: status, then at
    ''' most one FilterID condition, then item, then planning week. Each condition opens with "
    ''' where " when sqlW is still empty and with " and " otherwise. A negative FilterID skips the
    ''' FilterID stage altogether.
    ''' </summary>
    Public Shared Function loadCurrentOrders(ByVal OptionalKey1 As String, ByVal PlanWk As Integer, ByVal StatusFilterID As Integer, ByVal rptType As String, ByVal FilterID As Integer, ByVal AlternativefromDate As Date, ByVal AlternativetillDate As Date, ByVal AlternateLineNoSearch2 As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        If rptType = "backorders" Then

            ' The two backorders helpers fill without a Try block. A database error on these paths
            ' reaches the caller as an exception, unlike the logged failures elsewhere in this
            ' method.
            Return getBackOrdersSQLString(StatusFilterID)

        ElseIf rptType = "backorders_plansummary" Then
            Return getBackOrdersPlanSummarySQLString(StatusFilterID)
        ElseIf rptType = "currentplan_requiredby" Then
            Return oeDB.getOrderPlanSummarySQLString(StatusFilterID)

        ElseIf rptType = "currentplan_requiredby_union_mas_sales" Then
            Return getmasUnionSales(StatusFilterID)

        ElseIf rptType = "entry_date" Then
            ' The filter text is placed after where in both of the helper's selects, over ar_lns
            ' and over pro_cur. The alternative dates bind to @fromDate and @tillDate there.
            Return getSQLForLineNoSearch(StatusFilterID, AlternativefromDate, AlternativetillDate, " a.DateRaised between @fromDate and @tillDate ")
        ElseIf rptType = "lineno_search" Then
            ' The search ignores status by passing 0 and matches JobNo containing the text
            ' anywhere, through the bound @LineNoSearch. If() turns Nothing into an empty string,
            ' and an empty search becomes '%%', which matches every line with a JobNo.
            Return getSQLForLineNoSearch(0, Now, Now, "a.JobNo Like '%' + @LineNoSearch + '%'", If(AlternateLineNoSearch2, ""))
        End If

        Dim sql As String = ""
        Dim sqlW As String = ""
        ' A StatusFilterID of 0 means all statuses.
        If StatusFilterID <> 0 Then
            sqlW = " where m.StatusID=@StatusFilterID "
        End If
        ' Example: rptType "buildbuy" with StatusFilterID 3, FilterID 1, an empty OptionalKey1 and
        ' PlanWk 2 produces " where m.StatusID=@StatusFilterID  and m.BuildBuy=@FilterID  and
        ' m.DateReq between @Week2Start and @Week2End ".
        If FilterID >= 0 Then
            If rptType = "buildbuy" And sqlW.Length > 0 Then
                sqlW = sqlW & " and m.BuildBuy=@FilterID "
            ElseIf rptType = "buildbuy" And sqlW.Length = 0 Then
                sqlW = " where m.BuildBuy=@FilterID "
            End If
            If rptType = "nonstock" And sqlW.Length > 0 Then
                sqlW = sqlW & " and inv.NonStock=@FilterID "
            ElseIf rptType = "nonstock" And sqlW.Length = 0 Then
                sqlW = " where inv.NonStock=@FilterID "
            End If
            If rptType = "ordersourceid" And sqlW.Length > 0 Then
                sqlW = sqlW & " and m.OrderSourceID=@FilterID "
            ElseIf rptType = "ordersourceid" And sqlW.Length = 0 Then
                sqlW = " where m.OrderSourceID=@FilterID "
            End If
            If rptType = "ordersourceid_allback" And sqlW.Length > 0 Then
                sqlW = sqlW & " and m.OrderSourceID>=@FilterID "
            ElseIf rptType = "ordersourceid_allback" And sqlW.Length = 0 Then
                sqlW = " where m.OrderSourceID>=@FilterID "
            End If
        End If

        If OptionalKey1.Length > 0 And sqlW.Length > 0 Then
            sqlW = sqlW & " and m.ItemNumber=@Key1"
        End If

        If OptionalKey1.Length > 0 And sqlW.Length = 0 Then
            sqlW = " where m.ItemNumber=@Key1"
        End If

        ' PlanWk 1 keeps lines required by the end of this week, overdue ones included. PlanWk 2
        ' keeps the following Monday-to-Sunday week, and 3 keeps dates from Week2End on. Any other
        ' value adds no date condition.
        If PlanWk = 1 Then
            If sqlW.Length > 0 Then
                sqlW = sqlW & " and m.DateReq<=@WeekEnd1"
            Else
                sqlW = " where m.DateReq<=@WeekEnd1"
            End If
        ElseIf PlanWk = 2 Then
            If sqlW.Length > 0 Then
                sqlW = sqlW & " and m.DateReq between @Week2Start and @Week2End "
            Else
                sqlW = " where m.DateReq between @Week2Start and @Week2End"
            End If
        ElseIf PlanWk = 3 Then
            If sqlW.Length > 0 Then
                sqlW = sqlW & " and m.DateReq >= @Week2End "
            Else
                sqlW = " where m.DateReq >= @Week2End"
            End If
        End If
        ' With an item key, every row is that item, so the item columns give way to the order type
        ' from dbo.str_order_types. This branch inner-joins inv_in, so lines whose item is absent
        ' from inv_in drop out. The general branch keeps them through a left join and sorts by
        ' item first.
        If OptionalKey1.Length > 0 Then
            sql = "Select m.DateReq as [Required],m.JobNo as [LineNo],isnull(st.StatusName,dbo.str_label_gen('NF')) as [Status] ,m.OrQty as OnOrder,m.ArQty as Completed,m.AckDate as Acknowledged,dbo.str_order_types(m.OrderSourceID) as [Type],m.JobNoID  from pro_cur m  left join pro_st st on m.StatusID=st.StatusID  join inv_in inv on m.ItemNumber = inv.ItemNumber " & sqlW & " order by m.DateReq "
        Else
            sql = "Select m.DateReq as [Required],m.JobNo as [LineNo],m.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],isnull(st.StatusName,dbo.str_label_gen('NF')) as [Status] ,m.OrQty as OnOrder,m.ArQty as Completed,m.AckDate as Acknowledged,m.JobNoID  from pro_cur m  left join pro_st st on m.StatusID=st.StatusID  left join inv_in inv on m.ItemNumber = inv.ItemNumber " & sqlW & " order by m.ItemNumber,m.DateReq "
        End If
        ' The dates start at Now and are moved to the current week's boundaries by
        ' setRequiredByDates before binding. All three are bound even when PlanWk adds no
        ' condition.
        Dim WeekEnd1 As Date = Now
        Dim Week2Start As Date = Now
        Dim Week2End As Date = Now
        setRequiredByDates(WeekEnd1, Week2Start, Week2End)

        Dim dt As New DataTable("nodata")
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)

        Dim da As New SqlClient.SqlDataAdapter

        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@Key1", SqlDbType.VarChar, 50).Value = OptionalKey1
        ' StatusFilterID is sent as TinyInt, so it must lie between 0 and 255 or the command fails
        ' into the Catch.
        dc.Parameters.Add("@StatusFilterID", SqlDbType.TinyInt, 50).Value = StatusFilterID
        dc.Parameters.Add("@FilterID", SqlDbType.Int, 50).Value = FilterID
        dc.Parameters.Add("@WeekEnd1", SqlDbType.DateTime2, 50).Value = WeekEnd1
        dc.Parameters.Add("@Week2Start", SqlDbType.DateTime2, 50).Value = Week2Start
        dc.Parameters.Add("@Week2End", SqlDbType.DateTime2, 50).Value = Week2End


        dc.CommandType = CommandType.Text

        da.SelectCommand = dc
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 10 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Merges two plan summaries into display strings. The first pass copies each item from
    ''' getBackOrdersPlanSummarySQLString, with ThisWeek, NextWeek and Ahead reduced by their child
    ''' parts. The second pass appends the matching value from oeDB.getOrderPlanSummarySQLString
    ''' after a hyphen. Example: 1200 ordered this week including 200 child, against 300 from the
    ''' second source, shows 1,000-300 under the current culture's N0 grouping.
    ''' </summary>
    Private Shared Function getmasUnionSales(ByVal StatusFilterID As Integer) As DataTable
        Dim dtON As DataTable
        Dim dtErrors As New DataTable
        dtErrors.TableName = "nodata"
        dtErrors.Columns.Add("ItemNumber", GetType(String))
        dtErrors.Columns.Add("Description", GetType(String))
        dtErrors.Columns.Add("Stock", GetType(Integer))
        dtErrors.Columns.Add("ThisWeek", GetType(String))
        dtErrors.Columns.Add("NextWeek", GetType(String))
        dtErrors.Columns.Add("Ahead", GetType(String))

        dtON = getBackOrdersPlanSummarySQLString(StatusFilterID)
        For Each drON As DataRow In dtON.Rows

            Dim drError As DataRow = dtErrors.NewRow
            drError("ItemNumber") = drON("ItemNumber")
            drError("Description") = drON("Description")
            drError("Stock") = drON("Stock")
            Dim thisWeekV1 As Decimal = CDec(drON("ThisWeek"))
            Dim thisWeek As String = thisWeekV1.ToString("N0")
            ' Both operands come from isnull(sum(...),0) in the helper's query, so the subtraction
            ' never meets DBNull.
            drError("ThisWeek") = CDec(drON("ThisWeek") - drON("ThisWeekChild")).ToString("N0")
            drError("NextWeek") = CDec(drON("NextWeek") - drON("NextWeekChild")).ToString("N0")
            drError("Ahead") = CDec(drON("Ahead") - drON("AheadChild")).ToString("N0")
            dtErrors.Rows.Add(drError)

        Next
        Dim dtBB As DataTable = oeDB.getOrderPlanSummarySQLString(StatusFilterID)
        Dim NewAdd As Boolean = False 'create sorted table if new add
        For Each dr As DataRow In dtBB.Rows

            Dim i As Integer
            ' Linear search. i ends equal to Rows.Count only when the loop ran to its end without
            ' Exit For, and that is the not-found test below. The cost grows with the product of
            ' the two tables' row counts.
            For i = 0 To dtErrors.Rows.Count - 1
                If dr("ItemNumber") = dtErrors.Rows(i).Item("ItemNumber") Then Exit For
            Next
            If (i = dtErrors.Rows.Count) Then 'item number not in list, so add a new row
                NewAdd = True
                Dim drError As DataRow = dtErrors.NewRow
                drError("ItemNumber") = dr("ItemNumber")
                drError("Description") = dr("Description")
                drError("Stock") = dr("Stock")
                ' Items found only in the second source get 0 as their first part, so every cell
                ' keeps the first-second shape.
                drError("ThisWeek") = "0-" & CDec(dr("ThisWeek")).ToString("N0")
                drError("NextWeek") = "0-" & CDec(dr("NextWeek")).ToString("N0")
                drError("Ahead") = "0-" & CDec(dr("Ahead")).ToString("N0")
                dtErrors.Rows.Add(drError)
            Else

                ' The existing cell already holds a string written in the first pass, so +
                ' concatenates text here rather than adding numbers.
                dtErrors.Rows(i).Item("ThisWeek") = dtErrors.Rows(i).Item("ThisWeek") + "-" + CDec(dr("ThisWeek")).ToString("N0")
                dtErrors.Rows(i).Item("NextWeek") = dtErrors.Rows(i).Item("NextWeek") + "-" + CDec(dr("NextWeek")).ToString("N0")
                dtErrors.Rows(i).Item("Ahead") = dtErrors.Rows(i).Item("Ahead") + "-" + CDec(dr("Ahead")).ToString("N0")
            End If
        Next
        ' Rows added in the second pass sit after all first-pass rows, so the table goes through
        ' mireto.tableSort.sorted on column index 0 only when such a row exists. The first source
        ' already arrives ordered by ItemNumber.
        If NewAdd Then
            dtErrors = mireto.tableSort.sorted(dtErrors, 0, True, Nothing)
        End If
        ' AcceptChanges marks every added row as unchanged, so the returned table reports no
        ' pending changes.
        dtErrors.AcceptChanges()

        Return dtErrors
    End Function
    Private Shared Function getSQLForLineNoSearch(ByVal StatusFilterID As Integer, ByVal fromDate As Date, ByVal tillDate As Date, ByVal SqlFilter As String, Optional ByVal LineNoSearch As String = "") As DataTable
        Dim sqlW As String = ""
        Dim sql As String
        ' The status condition is applied in the outer Select over @temp, after both sources have
        ' been merged.
        If StatusFilterID <> 0 Then 'not all current lines
            sqlW = " where a.StatusID=@StatusFilterID "
        End If

        sql = " declare @temp table(DateRaised Datetime2(1),JobNo nvarchar(50),ItemNumber varchar(50),OrderQty int,RecQty int,StatusID tinyint,RequiredD Datetime2(1), JobNoID int,OrderSourceID tinyint,BuildBuyID tinyint) " _
        & " insert  @temp(DateRaised,JobNo ,ItemNumber, OrderQty,RecQty,StatusID,RequiredD,JobNoID,OrderSourceID,BuildBuyID) " _
        & " Select a.DateRaised,a.JobNo,a.ItemNumber,max(OrderQty), sum(a.Rec),a.StatusID ,a.DateReq,a.JobNoID,a.OrderSourceID,a.BuildBuy from ar_lns a " _
        & " where " & SqlFilter _
        & " Group By a.DateRaised,a.JobNo,a.ItemNumber, a.StatusID,a.DateReq, a.JobNoID,a.OrderSourceID,a.BuildBuy " _
        & " insert @temp(DateRaised,JobNo,ItemNumber, OrderQty ,RecQty,StatusID,RequiredD,JobNoID,OrderSourceID,BuildBuyID) " _
        & " Select a.DateRaised,a.JobNo,a.ItemNumber, a.OrQty,0,a.StatusID,a.DateReq,a.JobNoID,a.OrderSourceID,a.BuildBuy from pro_cur a " _
        & " where " & SqlFilter & " and a.JobNoID not in (Select JobNoID from @temp) " _
        & " Order by a.DateRaised " _
        & " Select a.RequiredD as [Required],a.JobNo as [LineNo],inv.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],isnull(st.StatusName,dbo.str_label_gen('NF')) as [Status],a.OrderQty as OnOrder,a.RecQty as Completed,isnull(uom.uomDescription,dbo.str_label_gen('NF')) as Unit,a.JobNoID " _
         & "  from @temp a " _
         & " Left Join inv_in inv  On a.ItemNumber=inv.ItemNumber " _
         & " left join pro_st st on a.StatusID=st.StatusID " _
         & " left join inv_uom uom on inv.uomID=uom.uomID " _
         & sqlW _
         & " order by a.ItemNumber,a.RequiredD"

        Dim dt As New DataTable("nodata")
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)

        dc.Parameters.Add("@StatusFilterID", SqlDbType.TinyInt, 50).Value = StatusFilterID
        dc.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        dc.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        ' @LineNoSearch is always bound, as an empty string when not supplied. That lets the same
        ' command text serve both the date filter and the line-number filter.
        dc.Parameters.Add("@LineNoSearch", SqlDbType.NVarChar).Value = If(LineNoSearch, "")
        dc.CommandType = CommandType.Text

        da.SelectCommand = dc
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 10a"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Sets the planning weeks from the date that WeekEnd1 holds on entry: WeekEnd1 becomes the
    ''' end (23:59:59.999) of that week's Sunday, the same day when it is a Sunday; Week2Start the
    ''' following Monday at midnight and Week2End the Sunday after it at 23:59:59.999.
    ''' </summary>
    Public Shared Sub setRequiredByDates(ByRef WeekEnd1 As Date, ByRef Week2Start As Date, ByRef Week2End As Date)
        ' (7 - DayOfWeek) Mod 7 counts the days to the next Sunday. Wednesday (3) gives 4,
        ' Saturday (6) gives 1, and Sunday (0) gives 0 because 7 Mod 7 is 0.
        Dim daysToSunday As Integer = (7 - WeekEnd1.DayOfWeek) Mod 7
        ' 86399999 ms is one day less one millisecond. Added to the date with its time stripped,
        ' it yields 23:59:59.999.
        WeekEnd1 = WeekEnd1.Date.AddDays(daysToSunday).AddMilliseconds(86399999)
        Week2Start = WeekEnd1.Date.AddDays(1)
        ' Adding seven days to WeekEnd1 carries its 23:59:59.999 time into Week2End.
        Week2End = WeekEnd1.AddDays(7)
    End Sub
    ''' <summary>
    ''' Sums pro_cur OrQty per item into this week, next week and later, and gives each a child
    ''' total restricted to OrderSourceID 200. It also adds current stock from inv_sf.
    ''' StatusFilterID is reused as a LocationTypeID: above zero it limits the stock subquery to
    ''' that type. Only StockOrderX 0 lines count, and inv_in is an inner join, so unknown items are
    ''' left out.
    ''' </summary>
    Private Shared Function getBackOrdersPlanSummarySQLString(ByVal StatusFilterID As Integer) As DataTable
        Dim sqlLocType As String = ""
        If StatusFilterID > 0 Then 'warehouse selected
            sqlLocType = " and LocationTypeID=@LocationTypeID "
        End If

        ' WeekEnd1 comes from its own branch chain but lands on the same Sunday as
        ' setRequiredByDates: Monday adds 6 days, Saturday 1, Sunday 0.
        Dim WeekEnd1 As Date = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59, 999)
        If Now.DayOfWeek = DayOfWeek.Monday Then
            WeekEnd1 = WeekEnd1.AddDays(6)
        ElseIf Now.DayOfWeek = DayOfWeek.Tuesday Then
            WeekEnd1 = WeekEnd1.AddDays(5)
        ElseIf Now.DayOfWeek = DayOfWeek.Wednesday Then
            WeekEnd1 = WeekEnd1.AddDays(4)
        ElseIf Now.DayOfWeek = DayOfWeek.Thursday Then
            WeekEnd1 = WeekEnd1.AddDays(3)
        ElseIf Now.DayOfWeek = DayOfWeek.Friday Then
            WeekEnd1 = WeekEnd1.AddDays(2)
        ElseIf Now.DayOfWeek = DayOfWeek.Saturday Then
            WeekEnd1 = WeekEnd1.AddDays(1)
        ElseIf Now.DayOfWeek = DayOfWeek.Sunday Then
        End If
        Dim Week2Start As Date = New Date(WeekEnd1.Year, WeekEnd1.Month, WeekEnd1.Day).AddDays(1)
        ' Week2End is the Sunday after WeekEnd1 at 23:59:59.999. A DateReq on or before WeekEnd1,
        ' overdue ones included, counts as ThisWeek, one after Week2End as Ahead, and one in
        ' between as NextWeek.
        Dim Week2End As Date = New Date(WeekEnd1.Year, WeekEnd1.Month, WeekEnd1.Day, 23, 59, 59, 999).AddDays(7)

        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim dt As New DataTable("nodata")
        ' A sum over a case with no else is null when no line falls in the bucket; isnull turns
        ' that into 0.
        Dim sql As String = " Select m.ItemNumber, inv.ItemDesc as [Description],isnull((select sum(sf.LocStock+sf.RStock) from inv_sf sf where sf.itemNumber=m.ItemNumber  " & sqlLocType & " ),0) as Stock, " _
            & " isnull(sum(case when m.DateReq<=@WeekEnd1 then m.OrQty end),0) as [ThisWeek], isnull(sum( case when m.DateReq between @Week2Start and @Week2End then m.OrQty end),0) as [NextWeek], isnull(sum(case when m.DateReq > @Week2End then m.OrQty End),0) as [Ahead]  " _
            & "    ,  isnull(sum(case when m.DateReq<=@WeekEnd1 and m.OrderSourceID=200 then m.OrQty end),0) as [ThisWeekChild], isnull(sum( case when m.DateReq between @Week2Start and @Week2End and m.OrderSourceID=200 then m.OrQty end),0) as [NextWeekChild], isnull(sum(case when m.DateReq > @Week2End and m.OrderSourceID=200 then m.OrQty End),0) as [AheadChild]  " _
            & " from pro_cur m " _
            & "  join inv_in inv on m.itemNumber=inv.itemNumber " _
            & "  where m.StockOrderX=0 " _
            & " group by m.ItemNumber, inv.ItemDesc  " _
            & " Order by m.ItemNumber"

        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@WeekEnd1", SqlDbType.DateTime2, 50).Value = WeekEnd1
        dc.Parameters.Add("@Week2Start", SqlDbType.DateTime2, 50).Value = Week2Start
        dc.Parameters.Add("@Week2End", SqlDbType.DateTime2, 50).Value = Week2End
        dc.Parameters.Add("@LocationTypeID", SqlDbType.TinyInt, 50).Value = StatusFilterID
        dc.CommandType = CommandType.Text

        da.SelectCommand = dc
        ' There is no Try block here, so a query failure propagates to loadCurrentOrders, or to
        ' getmasUnionSales, and on to their callers.
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Builds per-item totals from two sources in one table variable. pro_cur lines with
    ''' StockOrderX 0 give on-order and child quantities, and oe_lns gives the required quantity.
    ''' StatusFilterID again acts as a LocationTypeID for the stock subquery when above zero.
    ''' </summary>
    Private Shared Function getBackOrdersSQLString(ByVal StatusFilterID As Integer) As DataTable
        Dim sqlLocType As String = ""
        If StatusFilterID > 0 Then 'warehouse selected
            sqlLocType = " and LocationTypeID=@LocationTypeID "
        End If
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim dt As New DataTable("nodata")
        ' Each insert fills only its own columns and leaves the others null. The final Group By
        ' with isnull folds both into one row per item. Example: pro_cur gives OrderQty 40 with 10
        ' child, and oe_lns gives 25, so the row shows OnOrder 40, ChildOrders 10 and Required 25.
        ' An item found in only one source shows 0 for the other.
        Dim sql As String = " Declare @temp table(ItemNumber varchar(50),OrderQty int, Required int,ChildOrders int)  " _
            & " Insert @temp(ItemNumber,OrderQty,ChildOrders)  " _
            & " Select m.ItemNumber,sum(m.OrQty), sum(case when m.OrderSourceID=200 then m.OrQty else 0 end)   " _
            & "  from pro_cur m  " _
            & "  where m.StockOrderX=0  " _
            & " group by m.ItemNumber  " _
            & " Insert @temp(ItemNumber,Required)  " _
            & " Select m.ItemNumber,sum(m.OrderQty)   " _
            & " from oe_lns m   " _
            & " group by m.ItemNumber  " _
            & " Select t.ItemNumber, inv.ItemDesc as [Description],sum(isnull(t.OrderQty,0)) as [OnOrder],isnull((select sum(sf.LocStock+sf.RStock) from inv_sf sf where sf.itemNumber=t.ItemNumber  " & sqlLocType & " ),0) as Stock,sum(isnull(t.ChildOrders,0)) as ChildOrders ,sum(isnull(t.Required,0)) as [Required]  " _
            & " from @temp t   " _
            & " join inv_in inv on t.itemNumber=inv.itemNumber  " _
            & " Group by t.ItemNumber,inv.ItemDesc " _
            & " Order by t.ItemNumber"

        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@LocationTypeID", SqlDbType.TinyInt, 50).Value = StatusFilterID
        dc.CommandType = CommandType.Text
        da.SelectCommand = dc
        ' As in the plan summary, a fill error here is not caught and reaches the caller.
        da.Fill(dt)
        Return dt

    End Function


    ''' <summary>
    ''' Lists every dispatch of one sales order line with issue reference, status, customer,
    ''' quantities, ship method and address, in dispatch order. Negative IssueID or DispMethodID
    ''' values are named through dbo.str_alternate_locs instead of being looked up. The customer
    ''' shows as the account name followed by the AccountID in parentheses.
    ''' </summary>
    Public Shared Function loadCompletedJobNoIssueDetails(ByVal WorkOrderID As Integer, ByVal UserID As Integer, ByVal UserS As String) As DataSet
        ' The address parts are joined with +, so under SQL Server's default null handling a
        ' single null part makes the whole expression null. isnull then shows an empty Address.
        Dim sql As String = "Select oe.DispDate as [Date],case when oe.IssueID<0 then dbo.str_alternate_locs(oe.IssueID) else isnull(r.RefNo,dbo.str_label_gen('NF')) end as IssueNo,isnull(ps.StatusName,dbo.str_label_gen('NF')) as [Status],isnull(sl.AccountName,dbo.str_label_gen('NF'))+' ('+convert(varchar(50),oe.AccountID)+')' as Customer,oe.OrderQty as OnOrder, oe.Disp as Quantity, case when oe.DispMethodID<0 then dbo.str_alternate_locs(oe.DispMethodID) else isnull(sh.CodeDescription,dbo.str_label_gen('NF')) end as ShipMethod,isnull(adr.AddLine1+' ' +adr.AddLine2+' ' +adr.AddLine3+' - '+adr.AddPostCode,'') as [Address],oe.IssueID  " _
            & " from ar_oe_lns oe " _
            & "  left join ar_oe_sh r on oe.IssueID=r.RecordID  " _
            & "  left join sl_acc sl on oe.accountID=sl.AccountID  " _
            & "  left join pro_st ps on  oe.StatusID=ps.StatusID  " _
            & "  left join disp_methods sh on oe.DispMethodID=sh.CodeID  " _
            & "  left join add_adr adr on oe.AddressID=adr.AddressID  " _
                & " where oe.WorkOrderID=@WorkOrderID " _
    & " order by oe.DispDate,oe.TransactionID "


        Dim ds As New DataSet
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@WorkOrderID", SqlDbType.Int).Value = WorkOrderID
        dc.CommandType = CommandType.Text
        da.SelectCommand = dc
        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 12 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Lists completed ar_lns lines of one sales order line with warehouse, location and lot. The
    ''' lot join also requires LotID above zero, so lines without a lot get the generated label
    ''' rather than a lookup.
    ''' </summary>
    Public Shared Function loadCompletedLineLocations(ByVal WorkOrderID As Integer, ByVal UserID As Integer, ByVal UserS As String) As DataSet
        Dim sql As String = " Select DateCompleted as [Date], a.JobNo as [LineNo],a.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description], a.OrderQty as OnOrder,a.Rec as Completed,isnull(p.PlantName,'') as Warehouse, case when a.LocationID<0 then dbo.str_alternate_locs(a.LocationID) else isnull(sf.Location,dbo.str_label_gen('NF')) end as Location, " _
    & " isnull(ser.RecordNo,dbo.str_label_gen('NF')) as LotNo,a.LotID,a.JobNoID " _
    & " from ar_lns a " _
    & " left join inv_in inv On a.ItemNumber=inv.ItemNumber " _
    & " left join inv_sf sf on a.LocationID=sf.LocationID " _
    & " left join plant_description p on sf.WarehouseID=p.PlantID " _
    & " left join inv_lt ser on a.LotID=ser.RecordID and a.LotID>0 " _
    & " where a.WorkOrderID=@WorkOrderID  " _
& " order by a.DateCompleted,a.TransactionID "

        Dim ds As New DataSet
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@WorkOrderID", SqlDbType.Int).Value = WorkOrderID
        dc.CommandType = CommandType.Text
        da.SelectCommand = dc
        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 12.5 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return ds

    End Function
    ''' <summary>
    ''' Returns three result sets for one line. First comes a purchase header, taken from pro_cur
    ''' when the line is current and otherwise from its earliest completed ar_lns row. Then come the
    ''' purchase receipts, and last a one-row IsCurrent flag. Quantities and prices are converted to
    ''' purchase units: OrQty 120 with RInvQty 0 and uomMultiple 12 gives POOrderQuantity 10, and
    ''' UnitPrice*ConversionRate*uomMultiple gives the price per purchase unit.
    ''' </summary>
    Public Shared Function PurchasingJobDetailsLoad(ByVal JobNoID As Integer, ByVal UserID As Integer, ByVal UserS As String) As DataSet
        Dim sql As String = ""
        ' @RecordIDTemp stays 0 when pro_cur has no row with this JobNoID, which switches
        ' @isCurrent to 0 and the header to ar_lns. A JobNoID of 0 or less skips that check, so
        ' @isCurrent stays 1 and the header is read from pro_cur.
        sql = "Declare @isCurrent bit=1 ,@RecordIDTemp int =0 " _
        & "If (@RecordID>0) Begin   " _
        & "   Set @RecordIDTemp =isnull((Select Top 1 JobNoID from pro_cur where JobNoID=@RecordID order by JobNoID),0)   " _
        & "   If (@RecordIDTemp=0 ) Begin       " _
        & "       set @isCurrent=0  " _
         & "  End " _
        & " End " _
        & " If (@isCurrent=1) Begin " _
        & " Select m.AccountID as SupplierID,m.dsLine ,(m.OrQty-m.RInvQty)/m.uomMultiple as POOrderQuantity,isnull(uom.uomDescription,dbo.str_label_gen('NF')) as POUnit,m.uomMultiple as POMultiple,m.dsLine,m.CustomerID,m.AddressID as shAddressID,m.ShipMethodID,m.OrderLoaded, m.UnitPrice*m.ConversionRate*m.uomMultiple as POUnitPrice " _
        & " from pro_cur m " _
        & " left join inv_uom uom on m.uomID=uom.uomID " _
        & " where JobNoID=@RecordID " _
        & " End " _
        & " If (@isCurrent=0) Begin " _
        & " Select Top 1 a.SupplierID as SupplierID,a.OrderQty/a.uomMultiple as POOrderQuantity,isnull(uom.uomDescription,dbo.str_label_gen('NF')) as POUnit,a.uomMultiple as POMultiple,a.CustomerID,a.dsLine,a.AddressID as shAddressID,a.ShipMethodID, a.UnitPrice*a.ConversionRate*a.uomMultiple as POUnitPrice " _
        & " from ar_lns a " _
        & " left join inv_uom uom on a.uomID=uom.uomID " _
        & " where JobNoID=@RecordID order by a.DateCompleted  " _
        & " End " _
        & getSQLPurchasCompletedLines() _
        & " Select  @isCurrent as IsCurrent "


        Dim ds As New DataSet
        ' Constraint checking is turned off for the whole DataSet while Fill loads the several
        ' result sets into Table, Table1 and Table2.
        ds.EnforceConstraints = False


        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = JobNoID
        dc.CommandType = CommandType.Text
        da.SelectCommand = dc
        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 12.6 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return ds

    End Function
    Private Shared Function getSQLPurchasCompletedLines() As String
        Dim sql As String = ""
        sql = "Declare @buildBuy tinyint=1 " _
                & " Select a.DateCompleted as [Date],a.DelNoteNo as DeliveryNote, a.UnitPrice*a.ConversionRate*a.uomMultiple as POUnitPrice ,a.Rec/a.uomMultiple as POQuantity,a.PContractNo as ContractNo,isnull(adr.AddPostCode,dbo.str_label_gen('NF')) as [Address], case when a.ShipMethodID<0 then dbo.str_alternate_locs(a.ShipMethodID) else isnull(sh.CodeDescription,dbo.str_label_gen('NF')) end as ShipMethod " _
                & " from ar_lns a " _
                & " left join add_adr adr on a.AddressID=adr.AddressID  " _
                & " left join disp_methods sh on a.ShipMethodID=sh.CodeID  " _
                & " where a.JobNoID=@RecordID and BuildBuy=@BuildBuy " _
                & " order by a.DateCompleted "
        Return sql
    End Function
    ''' <summary>
    ''' Lists the lines of one batch. Completed ar_lns rows with that BatchID and StockOrderX 1
    ''' contribute their received Rec. Current pro_cur rows linked through pro_batch contribute the
    ''' batch's Qty. Both go into one table variable and come back ordered by JobNo with status
    ''' names looked up.
    ''' </summary>
    Public Shared Function BackOrdersInBatch(ByVal BatchID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim sql As String = ""

        sql = "Declare @StockOrderX bit=1 " _
           & " Declare @temp table(JobNo nvarchar(50),StatusID tinyint,Quantity int,ParentItem nvarchar(50),JobNoID int) " _
           & " insert @temp(JobNo,StatusID,Quantity,ParentItem,JobNoID) " _
           & " Select ar.JobNo as [LineNo], ar.StatusID, ar.Rec as Quantity,ar.ParentItem,ar.JobNoID " _
           & " from ar_lns ar " _
            & " where ar.BatchID=@BatchID and StockOrderX=@StockOrderX " _
           & " Order by ar.TransactionID " _
           & " insert @temp(JobNo,StatusID,Quantity,ParentItem,JobNoID) " _
           & " Select ar.JobNo as [LineNo], ar.StatusID, bt.Qty as Quantity,ar.ParentItem,ar.JobNoID " _
           & " from pro_cur ar " _
           & " join pro_batch bt on ar.JobNoID=bt.JobNoID " _
            & " where bt.BatchID=@BatchID " _
           & " Order by ar.JobNoID " _
           & " Select t.JobNo as [LineNo], isnull(st.StatusName,dbo.str_label_gen('NF')) as [Status],t.Quantity,t.ParentItem,t.JobNoID  " _
           & " from @temp t " _
           & " left join pro_st st on t.StatusID=st.StatusID  " _
            & " order by t.JobNo"
        Dim dt As New DataTable("nodata")
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@BatchID", SqlDbType.Int, 50).Value = BatchID
        dc.CommandType = CommandType.Text
        da.SelectCommand = dc
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 13 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Runs pln_assy_rmdr without parameters. Fill on a DataTable keeps only the procedure's first
    ''' result set.
    ''' </summary>
    Public Shared Function ProductionOrphanBackOrders(ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim dt As New DataTable("nodata")
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand("pln_assy_rmdr", dbconn)
        dc.CommandType = CommandType.StoredProcedure
        da.SelectCommand = dc
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 14 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return dt

    End Function
    ''' <summary>
    ''' Reject reports from ar_rj; Quantity is always CompletedQty+Qty and Rejected is Qty. "all"
    ''' lists the range newest first, and "all_summary" totals per code and item. "key_jobno" and
    ''' "key_bom" list the records of one line or one order given in OptionalKeyID, with no date
    ''' limit. "all_summary_itemno" totals per code for one item within the range.
    ''' </summary>
    Public Shared Function loadPeriodRJ(ByVal fromDate As Date, ByVal TillDate As Date, ByVal rptType As String, ByVal OptionalKeyID As Integer, ByVal OptionalItemKey As String, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim ds As New DataSet
        Dim sql As String = ""

        If rptType = "all" Then
            sql = "Select rj.DateRaised as Date,rj.JobNo as [LineNo],isnull(ty.Code,dbo.str_label_gen('NF')) as [Code],rj.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],rj.CompletedQty+rj.Qty as [Quantity],rj.Qty as Rejected,rj.JobNoID " _
            & " from ar_rj rj " _
            & " left join inv_in inv on rj.ItemNumber=inv.ItemNumber " _
            & " left join inv_rj_ty ty on rj.CodeID=ty.CodeID " _
            & " where rj.DateRaised Between @DateFrom and @DateTill " _
            & " Order By rj.DateRaised DESC"

        ElseIf rptType = "all_summary" Then
            ' Records whose code has no inv_rj_ty row group together under a null code and show
            ' the generated label.
            sql = "Select isnull(ty.Code,dbo.str_label_gen('NF')) as [Code],rj.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],sum(rj.CompletedQty+rj.Qty ) as [Quantity],sum(rj.Qty) as Rejected " _
            & " from ar_rj rj " _
            & " left join inv_in inv on rj.ItemNumber=inv.ItemNumber " _
            & " left join inv_rj_ty ty on rj.CodeID=ty.CodeID " _
            & " where rj.DateRaised Between @DateFrom and @DateTill" _
            & " Group By ty.Code,rj.ItemNumber,inv.ItemDesc "

        ElseIf rptType = "key_jobno" Then
            sql = "Select rj.DateRaised as Date, isnull(ty.Code,dbo.str_label_gen('NF')) as [Code],isnull(ty.CodeDescription,dbo.str_label_gen('NF')) as [Description],rj.CompletedQty+rj.Qty  as [Quantity],rj.Qty as Rejected " _
              & " from ar_rj rj " _
              & " left join inv_rj_ty ty on rj.CodeID=ty.CodeID " _
              & " where rj.JobNoID=@OptionalKeyID  " _
              & " Order By rj.DateRaised "

        ElseIf rptType = "key_bom" Then
            sql = "Select rj.DateRaised as Date,rj.JobNo as [LineNo], isnull(ty.Code,dbo.str_label_gen('NF')) as [Code],rj.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],rj.CompletedQty+rj.Qty as [Quantity] ,rj.Qty as Rejected " _
             & " from ar_rj rj " _
             & " left join inv_in inv on rj.ItemNumber=inv.ItemNumber " _
              & " left join inv_rj_ty ty on rj.CodeID=ty.CodeID" _
              & " where rj.WorkOrderID=@OptionalKeyID " _
              & " Order By rj.DateRaised "
        ElseIf rptType = "all_summary_itemno" Then
            sql = "Select isnull(ty.Code,dbo.str_label_gen('NF')) as [Code],isnull(ty.CodeDescription,dbo.str_label_gen('NF')) as [Description],sum(rj.CompletedQty+rj.Qty )  as [Quantity],sum(rj.Qty) as Rejected " _
                & " from ar_rj rj " _
                & " left join inv_rj_ty ty on rj.CodeID=ty.CodeID " _
                & " where rj.DateRaised Between @DateFrom and @DateTill and rj.ItemNumber=@Key" _
                & " Group By ty.Code,ty.CodeDescription"
        End If

        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@DateFrom", SqlDbType.DateTime2).Value = fromDate
        dc.Parameters.Add("@DateTill", SqlDbType.DateTime2).Value = TillDate
        dc.Parameters.Add("@Key", SqlDbType.VarChar).Value = OptionalItemKey
        dc.Parameters.Add("@OptionalKeyID ", SqlDbType.Int).Value = OptionalKeyID
        dc.CommandType = CommandType.Text
        da.SelectCommand = dc
        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 15 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Runs pln_pro_rawmat_load without parameters and returns its first result set.
    ''' </summary>
    Public Shared Function RptRawMaterialDemand(ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim dt As New DataTable("nodata")
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand("pln_pro_rawmat_load", dbconn)
        dc.CommandType = CommandType.StoredProcedure
        da.SelectCommand = dc
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 16 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Passes the order, the line filter and the refresh flag to pln_resrv_lines_load and returns
    ''' every result set it produces, one table each.
    ''' </summary>
    Public Shared Function currentBackOrdersReservedLocation(ByVal WorkOrderID As Integer, ByVal Linesfilter As Integer, ByVal Refresh As Boolean, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim ds As New DataSet
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand("pln_resrv_lines_load", dbconn)
        dc.Parameters.Add("@WorkOrderID", SqlDbType.Int, 50).Value = WorkOrderID
        dc.Parameters.Add("@LinesFilter", SqlDbType.Int, 50).Value = Linesfilter
        dc.Parameters.Add("@Refresh", SqlDbType.Bit, 50).Value = Refresh
        dc.CommandType = CommandType.StoredProcedure
        da.SelectCommand = dc
        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 17 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' ReportType 1 lists the item's current pro_cur lines that hold reserved quantity, with
    ''' RQty+RInvQty above zero shown as Reserved. Other values leave the text empty, so Fill fails
    ''' and the logged empty table is returned.
    ''' </summary>
    Public Shared Function currentBackOrdersReservedList(ByVal ItemNumber As String, ByVal ReportType As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim sql As String = ""
        If ReportType = 1 Then
            sql = "Select m.JobNo as [LineNo],isnull(st.StatusName,dbo.str_label_gen('NF')) as [Status] ,m.OrQty  as OnOrder,m.RQty+m.RInvQty as Reserved,m.ArQty as Completed,m.ParentItem,m.JobNoID  from pro_cur m  left join pro_st st on m.StatusID=st.StatusID  where m.ItemNumber=@ItemNumber  and m.RQty+m.RINVQty>0 Order By  m.JobNoID"
        End If

        Dim dt As New DataTable("nodata")
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        dc.CommandType = CommandType.Text
        da.SelectCommand = dc
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 18 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Lists sh_pk pick records for one item with StatusID 35. With BomMode 0, the line number is
    ''' the sales line's WorkOrder, reached through an oe_lns join that matches only in that mode.
    ''' In any other mode it is the JobNo of the pro_cur line whose JobNoID equals sh.LineID. LineID
    ''' therefore holds a WorkOrderID or a JobNoID depending on BomMode.
    ''' </summary>
    Public Shared Function currentOrdersPickList(ByVal ItemNumber As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim sql As String = ""
        sql = "Select isnull(case when sh.BomMode=0 then w.WorkOrder else (Select Top 1 p.JobNo from pro_cur p where p.JobNoID=sh.LineID) end,dbo.str_label_gen('NF')) as [LineNo],isnull(st.StatusName,dbo.str_label_gen('NF')) as [Status] ,sh.OrderQty as OnOrder,isnull(wh.PlantName,dbo.str_label_gen('NF')) as Warehouse,isnull(sf.Location,dbo.str_label_gen('NF')) as Location,sh.PQty as OnPick,sh.LineID,sh.RefNo as [PickID],sh.BomMode " _
            & " from sh_pk sh  left join oe_lns w on sh.LineID=w.WorkOrderID and sh.BomMode=0 " _
            & " left join pro_st st on sh.StatusID=st.StatusID " _
            & " left join inv_sf sf  on sh.LocationID=sf.LocationID" _
            & " left join plant_description wh on sf.WarehouseID=wh.PlantID  where sh.ItemNumber=@ItemNumber and sh.StatusID=35 Order By  sh.RowID"

        Dim dt As New DataTable("nodata")

        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        dc.CommandType = CommandType.Text
        da.SelectCommand = dc
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 18.5 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return dt

    End Function
    ''' <summary>
    ''' Returns the change remarks of one line in TransactionID order, with LastUpdated converted to
    ''' text. JobNoID arrives as a string for an Int parameter, so a value that is not a number
    ''' makes the command fail into the Catch.
    ''' </summary>
    Public Shared Function JobNoChangeLog(ByVal JobNoID As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim param As String = " Select convert(varchar(50),LastUpdated) as [Date],m.Remarks as [Description]  from ar_lns_chgs m  where m.JobNoID=@JobNoID order by m.TransactionID"
        Dim dt As New DataTable("nodata")

        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(param, dbconn)
        dc.Parameters.Add("@JobNoID", SqlDbType.Int, 50).Value = JobNoID
        dc.CommandType = CommandType.Text
        da.SelectCommand = dc
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 19"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Lists deleted lines from ar_lns_del by deletion date. Source shows the build/buy label, with
    ''' AccountID appended for BuildBuy 1. It is null for BuildBuy values other than 0 and 1,
    ''' because the case has no else.
    ''' </summary>
    Public Shared Function loadDeletedOrders(ByVal fromDate As Date, ByVal Till As Date, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim sql As String = ""

        sql = "Select a.DelDate as [Date Deleted],a.JobNo as [LineNo],a.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],a.OrderQty as OnOrder,a.DateReq as [Required],a.DateRaised as [Raised], case a.BuildBuy when 0 then isnull(bb.BuildBuy,dbo.str_label_gen('NF')) when 1 then isnull(bb.BuildBuy,dbo.str_label_gen('NF'))+'-'+convert(varchar(50),AccountID)  end as [Source]  " _
            & " from ar_lns_del a  " _
            & " left join inv_bb bb on a.BuildBuy=bb.BuildBuyID " _
            & " left join inv_in inv on a.ItemNumber=inv.ItemNumber " _
            & " where a.DelDate between @fromDate and @tillDate " _
            & " order by a.DelDate"

        Dim dt As New DataTable("nodata")
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@fromDate", SqlDbType.DateTime2).Value = fromDate
        dc.Parameters.Add("@tillDate", SqlDbType.DateTime2).Value = Till
        dc.CommandType = CommandType.Text
        da.SelectCommand = dc
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 20"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return dt

    End Function
    ''' <summary>
    ''' Runs rpt_gp_load with the date range and AccountID and returns its first result set.
    ''' </summary>
    Public Shared Function loadSaleGrossProfit(ByVal fromDate As Date, ByVal tillDate As Date, ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim dt As New DataTable("nodata")
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand("rpt_gp_load", dbconn)
        dc.Parameters.Add("@fromDate", SqlDbType.DateTime2).Value = fromDate
        dc.Parameters.Add("@tillDate", SqlDbType.DateTime2).Value = tillDate
        dc.Parameters.Add("@AccountID", SqlDbType.Int).Value = AccountID
        dc.CommandType = CommandType.StoredProcedure
        da.SelectCommand = dc
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 21 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Lists direct-cost journal rows from ar_dc_jr, choosing by the most specific key given. A
    ''' positive OptionalJobNoID lists that line with no date limit. Otherwise a non-empty item
    ''' lists that item within the dates, and otherwise all items within the dates, with unknown
    ''' items dropped by the inner join. StandardCost is Qty*Unit*UnitCost at four decimals: Qty 2,
    ''' Unit 1.5 and UnitCost 10 give 30.0000.
    ''' </summary>
    Public Shared Function loadPeriodBuildVarCostCodeDetail(ByVal OptionalJobNoID As Integer, ByVal OptionalItemNumber As String, ByVal fromDate As Date, ByVal TillDate As Date, ByVal UserID As Integer, ByVal userS As String) As DataSet

        Dim sql As String = ""
        Dim ds As New DataSet
        Dim sqlSpecificWhere As String = ""


        If OptionalJobNoID > 0 Then
            sql = "Select rj.DateRaised as [Date],isnull(ty.Code,dbo.str_label_gen('NF')) as Code,ty.CodeDescription as [Description],rj.Qty as Quantity,convert(decimal(19,4),rj.Unit) as [Unit],rj.UnitCost,convert(decimal(19,4),rj.Qty*rj.Unit*rj.UnitCost) as StandardCost " _
                & " from ar_dc_jr rj " _
                & " left join inv_dc_ty ty on rj.CodeID=ty.CodeID" _
                & " where rj.JobNoID=@JobNoID " _
                & " Order By rj.DateRaised "
        ElseIf OptionalItemNumber <> "" Then
            sql = "Select rj.DateRaised as [Date],isnull(ty.Code,dbo.str_label_gen('NF')) as Code,ty.CodeDescription as [Description],rj.JobNo as [LineNo],rj.Qty as Quantity,convert(decimal(19,4),rj.Unit) as Unit,convert(decimal(19,4),rj.UnitCost) as UnitCost,convert(decimal(19,4),rj.Qty*rj.Unit*rj.UnitCost) as StandardCost,rj.JobNoID " _
             & " from ar_dc_jr rj " _
             & " left join inv_dc_ty ty on rj.CodeID=ty.CodeID " _
             & " where rj.DateRaised Between @DateFrom and @DateTill and rj.ItemNumber=@ItemNumber " _
             & " Order By rj.DateRaised"
        Else
            sql = "Select rj.DateRaised as [Date],isnull(ty.Code,dbo.str_label_gen('NF')) as Code,rj.JobNo as [LineNo],rj.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as Description,rj.Qty as Quantity,convert(decimal(19,4),rj.Unit) as Unit,convert(decimal(19,4),rj.UnitCost) as UnitCost,convert(decimal(19,4),rj.Qty*rj.Unit*rj.UnitCost) as StandardCost,rj.JobNoID " _
             & " from ar_dc_jr rj " _
             & " join inv_in inv on rj.ItemNumber=inv.ItemNumber " _
             & " left join inv_dc_ty ty on rj.CodeID=ty.CodeID " _
             & " where rj.DateRaised Between @DateFrom and @DateTill " _
             & " Order By rj.DateRaised"
        End If
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@DateFrom", SqlDbType.DateTime2).Value = fromDate
        dc.Parameters.Add("@DateTill", SqlDbType.DateTime2).Value = TillDate
        dc.Parameters.Add("@JobNoID", SqlDbType.Int, 50).Value = OptionalJobNoID
        dc.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = OptionalItemNumber
        dc.CommandType = CommandType.Text
        da.SelectCommand = dc
        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 22 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Totals Unit and Qty*Unit*UnitCost per cost code over the range, ordered by code. The inner
    ''' join to inv_dc_ty means only journal rows with a matching type record are totalled.
    ''' </summary>
    Public Shared Function loadPeriodBuildVarCostCodeSummary(ByVal fromDate As Date, ByVal Till As Date, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim ds As New DataSet
        Dim sql As String = "Select isnull(ty.Code,dbo.str_label_gen('NF')) as Code,isnull(ty.CodeDescription,dbo.str_label_gen('NF')) as [Description],sum(rj.Unit) as Units,sum(rj.Qty*rj.Unit*rj.UnitCost) as Amount " _
                & " from ar_dc_jr rj " _
                & " join inv_dc_ty ty on rj.CodeID=ty.CodeID " _
                & " where rj.DateRaised Between @DateFrom and @DateTill " _
                & " Group By ty.Code,ty.CodeDescription " _
                & " Order By ty.Code"
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@DateFrom", SqlDbType.DateTime2).Value = fromDate
        dc.Parameters.Add("@DateTill", SqlDbType.DateTime2).Value = Till
        dc.CommandType = CommandType.Text
        da.SelectCommand = dc
        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 23 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Builds a cost breakdown for a sales order line or, with a positive OptionalJobNoID, for one
    ''' production line. The first result set is a header with account, order number, quantity and
    ''' item. The second holds 'H1' section rows, each followed by its 'H2' lines. The sections are:
    ''' on order at unit price, reserved from stock at the item's AvgVal, and completed at unit
    ''' price. LineTypeID carries -1, -2 or 99 for the sections and BuildBuy for completed lines.
    ''' </summary>
    Public Shared Function rptAssyDirectCost(ByVal RecordID As Integer, ByVal AlternateRecordNo As String, ByVal OptionalJobNoID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim top As String = ""
        ' When an order number is given, the batch replaces @RecordID with the WorkOrderID of the
        ' first matching ar_oe_lns row, or 0 when none matches.
        If AlternateRecordNo.Length > 0 Then
            top = " Set @RecordID =isnull((Select Top 1 WorkOrderID from ar_oe_lns where WorkOrder=@RecordNo),0) "
        End If
        Dim sqlParamWhere As String = "where w.WorkOrderID =@RecordID "
        ' A positive JobNoID sends -99 as @RecordID, which fails the batch's @RecordID>0 test. The
        ' header then holds only fallbacks: account -1, a generated order label and quantity 0.
        ' Every section filters on JobNoID instead of WorkOrderID.
        If OptionalJobNoID > 0 Then
            RecordID = -99
            sqlParamWhere = "where w.JobNoID =@JobNoID "
        End If
        ' Header values come from oe_lns first, then from the earliest ar_oe_lns row. @temp keeps
        ' quantities and costs as varchar so section rows can hold empty strings in those columns.
        ' After the on-order insert, @@RowCount 0 clears @temp, which at that point holds only the
        ' 'On Order' header. The reserved header is removed when it is the only -2 row. Both
        ' sections run only if pro_cur has a line for the key; the Completed header is always
        ' written.
        Dim sql As String = top _
            & " declare @accountIDHeader int, @WorkOrder nvarchar(50),@OrderQty int,@ItemNumber varchar(50)  " _
            & " If (@RecordID>0) Begin  " _
            & "     Select @accountIDHeader=AccountID,@WorkOrder=WorkOrder,@OrderQty=OrderQty,@ItemNumber=ItemNumber from oe_lns where WorkOrderID =@RecordID " _
            & "     if (@accountIDHeader is null) Begin Select Top 1 @accountIDHeader=AccountID,@WorkOrder=WorkOrder,@OrderQty=OrderQty,@ItemNumber=ItemNumber from ar_oe_lns where WorkOrderID =@RecordID order by TransactionID ASC End " _
            & " End  " _
            & " Select isnull(@accountIDHeader,-1) as AccountNo,isnull(@WorkOrder,dbo.str_label_gen('NF')) as WorkOrder,isnull(@OrderQty,0) as OrderQty,  @ItemNumber as ItemNumber, isnull((select ItemDesc from inv_in where ItemNumber=@ItemNumber),dbo.str_label_gen('NF')) as ItemDescription " _
            & " Declare @temp table(H1 varchar(50),JobNo nvarchar(75),ItemNumber varchar(50),OrderQty varchar(50),UnitCost varchar(50),bomKey varchar(50), rowDeleteFlg int,JobNoID int,bomDepth varchar(50),source1 nvarchar(50) ) " _
            & " if exists( Select w.JobNo from pro_cur w " & sqlParamWhere & ")  " _
            & " Begin " _
            & " insert @temp(H1,bomDepth,JobNo,ItemNumber,OrderQty,UnitCost,bomKey,rowDeleteFlg,JobNoID) " _
            & " values('H1','On Order','','','','','',-1,0) " _
            & " insert @temp(H1,JobNo,ItemNumber,OrderQty,UnitCost,bomKey,rowDeleteFlg,JobNoID,bomDepth,Source1) " _
            & " Select 'H2',w.JobNo,w.ItemNumber,w.OrQty-w.RInvQty,isnull( w.UnitPrice,0),w.bomKey,-1,w.JobNoID,w.bomDepth,bb.BuildBuy from pro_cur w " _
            & " left join inv_bb bb on w.BuildBuy=bb.BuildBuyID " & sqlParamWhere _
            & "  and w.OrQty-w.RInvQty>0  Order by w.BomKey,w.JobNoID " _
            & " if (@@RowCount=0 ) Begin delete @temp end " _
            & " insert @temp(H1,bomDepth,JobNo,ItemNumber,OrderQty,UnitCost,bomKey,rowDeleteFlg,JobNoID) " _
            & " values('H1','Reserved from Stock','','','','','',-2,0) " _
            & " insert @temp(H1,JobNo,ItemNumber,OrderQty,UnitCost,bomKey,rowDeleteFlg,JobNoID,bomDepth,Source1) " _
            & " Select 'H2',w.JobNo,w.ItemNumber,(w.RInvQty),isnull((Select AvgVal from inv_in inv where inv.ItemNumber=w.ItemNumber),0 ),w.bomKey,-2,w.JobNoID,w.bomDepth,bb.BuildBuy from pro_cur w " _
            & " left join inv_bb bb on w.BuildBuy=bb.BuildBuyID " & sqlParamWhere _
            & "  and (w.RInvQty)>0  Order by w.BomKey,w.JobNoID" _
            & " If (Select Count(JobNoID) from @temp where rowDeleteFlg=-2)=1 Begin delete @temp where rowDeleteFlg=-2 End  End" _
            & " insert @temp(H1,bomDepth,JobNo,ItemNumber,OrderQty,UnitCost,bomKey,rowDeleteFlg,JobNoID) " _
            & " values('H1','Completed','','','','','',99,0) " _
            & " insert @temp(H1,JobNo,ItemNumber,OrderQty,UnitCost,bomKey,rowDeleteFlg,JobNoID,bomDepth,Source1) " _
            & " Select 'H2',w.JobNo,w.ItemNumber,w.Rec, w.UnitPrice,w.bomKey,w.BuildBuy,w.JobNoID,w.bomDepth,bb.BuildBuy " _
            & " from ar_lns w " _
            & " left join inv_bb bb on w.BuildBuy=bb.BuildBuyID " & sqlParamWhere _
            & " Order by w.BomKey,w.JobNoID " _
            & " Select convert(varchar(50), t.bomDepth) as [Depth],t.H1,t.JobNo as [LineNo],t.ItemNumber,case when t.JobNoID=0 then '' else isnull(inv.ItemDesc,dbo.str_label_gen('NF')) end as [Description],t.OrderQty as Quantity,t.UnitCost,isnull(t.Source1,'') as [Source],t.JobNoID,t.rowDeleteFlg as LineTypeID  " _
            & " from @temp t " _
            & " left join inv_in inv on t.ItemNumber=inv.ItemNumber  and t.JobNoID>0"
        Dim ds As New DataSet
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = RecordID
        dc.Parameters.Add("@RecordNo", SqlDbType.NVarChar, 50).Value = AlternateRecordNo
        dc.Parameters.Add("@JobNoID", SqlDbType.Int).Value = OptionalJobNoID
        dc.CommandType = CommandType.Text
        da.SelectCommand = dc
        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 24 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return ds

    End Function
    Public Shared Function rptProductionSimplifiedBom(ByVal WorkOrderID As Integer, ByVal OptionalJobNoID As Integer, ByVal ViewLinesFilter As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim sqlParamWhere As String = "where w.WorkOrderID =@WorkOrderID"
        If OptionalJobNoID > 0 Then
            WorkOrderID = -99
            sqlParamWhere = "where w.JobNoID =@JobNoID"
        End If

        ' The first Select inner-joins inv_bb, so pro_cur lines whose BuildBuy has no inv_bb row
        ' are omitted. The second uses a left join and keeps them, and for BuildBuy 1 it appends
        ' the SupplierID to the label.
        Dim sql As String = " Select convert(varchar(50),w.bomDepth) as [Depth],w.JobNo as [LineNo],isnull(st.StatusName,'') as [Status],w.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],w.OrQty as Quantity,w.RINVQty as Reserved,w.JobNoID,w.OrderSourceID " _
                            & " from pro_cur w " _
                            & " left join inv_in inv on w.ItemNumber=inv.ItemNumber " _
                            & " left join pro_st st on w.StatusID=st.StatusID " _
                            & " join inv_bb bb on w.BuildBuy=bb.BuildBuyID " & sqlParamWhere _
                            & " order by w.bomKey,w.JobNoID " _
                            & " Select convert(varchar(50),w.bomDepth) as [Depth], w.JobNo as [LineNo],isnull(st.StatusName,'') as [Status],w.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],w.Rec as Quantity,case w.BuildBuy when 1 then bb.BuildBuy+'-'+convert(nvarchar(50),w.SupplierID) else bb.BuildBuy end as [Source],w.JobNoID  " _
                            & " from ar_lns w  " _
                            & " left join inv_in inv on w.ItemNumber=inv.ItemNumber " _
                            & " left join pro_st st on w.StatusID=st.StatusID " _
                            & " left join inv_bb bb on w.BuildBuy=bb.BuildBuyID " & sqlParamWhere _
                            & " order by w.bomKey,w.JobNoID "
        Dim ds As New DataSet
        Dim dbconn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dc As New SqlClient.SqlCommand(sql, dbconn)
        dc.Parameters.Add("@WorkOrderID", SqlDbType.Int).Value = WorkOrderID
        dc.Parameters.Add("@JobNoID", SqlDbType.Int).Value = OptionalJobNoID
        dc.CommandType = CommandType.Text

        da.SelectCommand = dc
        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim msg As String = " PlnReportsDB , Error 25 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If dbconn IsNot Nothing Then
                dbconn.Close()
            End If
        End Try

        Return ds


    End Function

End Class
