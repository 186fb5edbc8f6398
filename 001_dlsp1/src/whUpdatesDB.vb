' Reads and updates stock-location rows in inv_sf, the per-item, per-warehouse location records
' holding free stock (LocStock) and reserved stock (RStock). Public methods either return a
' DataTable or DataSet filled from SQL text, or run an insert, update or delete and return a
' status value. Report methods do not build SQL themselves: they pass a report selector to a
' private builder, which returns the SELECT text. The caller then binds every parameter that any
' of those builders might reference. The class keeps no state between calls; every value travels
' through the method arguments and the database.
Imports System.Data.SqlClient
Imports gartara

''' <summary>
''' Every public method opens its own connection from My.Settings.connectionString and closes it in
''' Finally. Failures go to ErrorLog.WriteMsg with a label string, and the method then returns an
''' empty "nodata" table, an empty DataSet, 0 or False instead of throwing. Callers therefore cannot
''' tell an empty result from an error by the return value alone.
''' </summary>
Public Class whUpdatesDB

    Public Shared Function verifyLocation(ItemNumber As String, Location As String, WarehouseID As Integer, AlternateUseLocationID As Integer, UserID As Integer, userS As String) As DataTable
        Dim dtLine As New DataTable("nodata")
        dtLine.MinimumCapacity = 1

        Dim cmdText As String = ""
        ' A positive AlternateUseLocationID selects the row by its key and ignores Location,
        ' ItemNumber and WarehouseID. Zero or a negative value falls back to matching all three of
        ' those together.
        If AlternateUseLocationID > 0 Then
            ' LotNo is '' when LotID is 0. Otherwise it is the lot's RecordNo, or
            ' dbo.str_label_gen('NF') when no inv_lt row matches. Warehouse and Type use the same
            ' fallback, so the left joins never yield nulls in those columns.
            cmdText = " Select s.ItemNumber,s.Location,s.LocStock as LocStock,s.RStock,s.WarehouseID as PlantID,s.LocationTypeID,isnull(p.PlantName,dbo.str_label_gen('NF')) as Warehouse,s.LocationID as LocationID,case when s.LotID>0  then isnull((Select lt.RecordNo from inv_lt lt where s.LotID=lt.RecordID),dbo.str_label_gen('NF')) else '' end as LotNo,s.LotID, isnull(ty.LocationCode,dbo.str_label_gen('NF')) as [Type]  from inv_sf s   left join plant_description p on s.WarehouseID=p.PlantID  left join inv_loc_ty ty on s.LocationTypeID=ty.LocationTypeID  where s.LocationID=@LocationID "
        Else
            cmdText = " Select s.ItemNumber,s.Location,s.LocStock as LocStock,s.RStock,s.WarehouseID as PlantID,s.LocationTypeID,isnull(p.PlantName,dbo.str_label_gen('NF')) as Warehouse,s.LocationID as LocationID,case when s.LotID>0  then isnull((Select lt.RecordNo from inv_lt lt where s.LotID=lt.RecordID),dbo.str_label_gen('NF')) else '' end as LotNo,s.LotID, isnull(ty.LocationCode,dbo.str_label_gen('NF')) as [Type]  from inv_sf s   left join plant_description p on s.WarehouseID=p.PlantID  left join inv_loc_ty ty on s.LocationTypeID=ty.LocationTypeID  where s.Location=@Location and s.ItemNumber=@ItemNumber and s.WarehouseID=@WarehouseID"
        End If

        Dim cn As New SqlConnection(My.Settings.connectionString)
        Try
            Dim da As New SqlDataAdapter
            Dim cmd As New SqlCommand(cmdText, cn)

            ' All four parameters are bound in both modes. Each query text references only the
            ' ones it needs, and the extra parameters are simply not used by the server.
            cmd.Parameters.Add("@LocationID", SqlDbType.Int, 50).Value = AlternateUseLocationID
            cmd.Parameters.Add("@Location", SqlDbType.NVarChar, 50).Value = Location
            cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
            cmd.Parameters.Add("@WarehouseID", SqlDbType.Int, 50).Value = WarehouseID
            cmd.CommandType = CommandType.Text

            da.SelectCommand = cmd
            ' Fill opens the closed connection itself and returns it to closed. On a lookup miss
            ' the table keeps its columns but has zero rows.
            da.Fill(dtLine)
        Catch ex As Exception
            Dim strS As String = "whUpdatesDB , Error 1"
            ErrorLog.WriteMsg(strS, ex, False)

        Finally
            If cn IsNot Nothing Then cn.Close()
        End Try
        Return dtLine
    End Function

    ''' <summary>
    ''' Inserts one inv_sf row per row of dtNewLocations inside a single transaction. For each row
    ''' whose Quantity is above zero, it also runs inv_dc as a 'Credit' of that quantity against the
    ''' new LocationID. Returns True when all rows commit, and False after rolling back every row
    ''' when any row fails.
    ''' </summary>
    Public Shared Function insertLocation(dtNewLocations As DataTable, Reference As String, UserID As Integer, userS As String) As Boolean
        Dim res As Boolean = True
        ' SCOPE_IDENTITY is read right after the insert, so inv_dc receives the identity of the
        ' row just added and not one created by a trigger. Example: rows with Quantity 10 and 0
        ' give two new zero-stock locations, and only the first gets a credit of 10.
        Dim cmdText As String = "Declare @LocationID int " & _
                                " insert inv_sf(ItemNumber, WarehouseID, Location, LastUpdated, LocationTypeID, LocStock,RStock)" & _
                                " Values(@ItemNumber,@WarehouseID,@Location,getdate(),@LocationTypeID,0,0)" & _
                                " set @LocationID=SCOPE_IDENTITY() " & _
                                " If (@CreditQty>0) Begin " & _
                                " execute inv_dc @ItemNumber,'Credit',@CreditQty,@LocationID,@TrnTypeID,@Reference, @UnitValue,0,0 " & _
                                " End "

        Dim cn As New SqlConnection(My.Settings.connectionString)
        ' The connection is opened outside the Try, so a failure to connect or to begin the
        ' transaction reaches the caller instead of being logged.
        cn.Open()
        Dim myTrans As SqlClient.SqlTransaction
        myTrans = cn.BeginTransaction
        Try
            ' AcceptChanges makes every row Unchanged, so no row is sent as an insert. No
            ' InsertCommand is set on the adapter.
            dtNewLocations.AcceptChanges()
            For i As Integer = 0 To dtNewLocations.Rows.Count - 1
                ' Assigning ItemNumber to itself flips each row to Modified. That makes da.Update
                ' run the UpdateCommand below once per row. Without this loop, Update would find
                ' no changed rows and insert nothing.
                dtNewLocations.Rows(i)("ItemNumber") = dtNewLocations.Rows(i)("ItemNumber")
            Next

            Dim da As New SqlDataAdapter
            Dim cmd As New SqlCommand(cmdText, cn, myTrans)
            ' Parameters built with a source column name take their value from the matching column
            ' of each row as Update walks the table. The table must therefore contain ItemNumber,
            ' WarehouseID, Location, LocationTypeID, Quantity and UnitValue.
            cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50, "ItemNumber")
            cmd.Parameters.Add("@WarehouseID", SqlDbType.Int, 50, "WarehouseID")
            cmd.Parameters.Add("@Location", SqlDbType.NVarChar, 50, "Location")
            cmd.Parameters.Add("@LocationTypeID", SqlDbType.Int, 50, "LocationTypeID")
            cmd.Parameters.Add("@CreditQty", SqlDbType.Int, 50, "Quantity")
            cmd.Parameters.Add("@UnitValue", SqlDbType.Decimal, 50, "UnitValue")

            ' The transaction type and the Reference are fixed values shared by every row in the
            ' batch, so they are set once and not mapped to columns.
            cmd.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = gartara.Enum2.InventoryTrnTypes.Distribution
            cmd.Parameters.Add("@Reference", SqlDbType.NVarChar, 75).Value = Reference
            cmd.CommandType = CommandType.Text
            da.UpdateCommand = cmd
            ' Update processes the rows in order on the same transaction. An exception in any row
            ' jumps to the rollback, which also undoes the rows already written.
            da.Update(dtNewLocations)

            myTrans.Commit()

        Catch ex As Exception
            myTrans.Rollback()
            Dim strS As String = "whUpdatesDB , Error 4"
            ErrorLog.WriteMsg(strS, ex, False)
            res = False

        Finally
            If cn IsNot Nothing Then cn.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Sets or clears the default flag on one location. Returns 99 on success and 0 after a logged
    ''' failure.
    ''' </summary>
    Public Shared Function ItemLocationDefaultUpdate(ItemNumber As String, LocationID As Integer, defaultLoc As Boolean, UserID As Integer, userS As String) As Integer
        ' When the flag is being set, the batch first clears DefaultLoc on every location of the
        ' item and then sets it on the target. This leaves at most one default per item, provided
        ' LocationID belongs to ItemNumber. Clearing the flag touches only the target row.
        Dim cmdtext As String = " if (@DefaultLoc=1) Begin update inv_sf set DefaultLoc=0 where ItemNumber=@ItemNumber End " & _
                                " update inv_sf Set DefaultLoc=@DefaultLoc where LocationID =@LocationID " & _
                                " Select 99 "
        Dim res As Long = 99
        Dim cn As New SqlConnection(My.Settings.connectionString)

        Dim cmd As New SqlCommand(cmdtext, cn)
        cmd.Parameters.Add("@LocationID", SqlDbType.Int, 50).Value = LocationID
        cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        cmd.Parameters.Add("@DefaultLoc", SqlDbType.Bit, 50).Value = defaultLoc
        cmd.CommandType = CommandType.Text

        Try
            cn.Open()
            ' The batch ends with Select 99, so ExecuteScalar returns 99 whenever both updates
            ' run. This happens even if LocationID matches no row.
            res = Convert.ToInt32(cmd.ExecuteScalar)

        Catch ex As Exception
            res = 0
            Dim strS As String = "whUpdatesDB , Error 5"
            ErrorLog.WriteMsg(strS, ex, False)

        Finally
            If cn IsNot Nothing Then cn.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' inv_no_locations is sent as command text with the default Text type. SQL Server runs a batch
    ''' whose first statement is a procedure name as a call to that procedure.
    ''' </summary>
    Public Shared Function NoLocations(UserID As Integer, userS As String) As DataTable
        Dim cn As New SqlConnection(My.Settings.connectionString)
        Dim da As New SqlDataAdapter("inv_no_locations", cn)
        Dim dtLine As New DataTable("nodata")

        Try
            da.Fill(dtLine)

        Catch ex As Exception
            Dim strS As String = "whUpdatesDB , Error 6"
            ErrorLog.WriteMsg(strS, ex, False)

        Finally
            If cn IsNot Nothing Then cn.Close()
        End Try
        Return dtLine
    End Function


    ''' <summary>
    ''' Returns 99 unless an exception occurs. The affected-row count from ExecuteNonQuery is
    ''' discarded, so an unknown LocationID still yields 99.
    ''' </summary>
    Public Shared Function ReOrderUpdate(LocationID As Integer, ReOrderLevel As Integer, ReOrderQty As Integer, UserID As Integer, userS As String) As Integer
        Dim res As Integer = 99
        Dim cn As New SqlConnection(My.Settings.connectionString)

        Dim cmd As New SqlCommand("Update inv_sf Set ReOrderLevel=@ReOrderLevel, ReOrderQty=@ReOrderQty,LastUpdated=getdate() where  LocationID=@LocationID", cn)
        cmd.Parameters.Add("@LocationID", SqlDbType.Int, 50).Value = LocationID
        cmd.Parameters.Add("@ReOrderLevel", SqlDbType.Int, 50).Value = ReOrderLevel
        cmd.Parameters.Add("@ReOrderQty", SqlDbType.Int, 50).Value = ReOrderQty
        cmd.CommandType = CommandType.Text

        Try
            cn.Open()
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            res = 0
            Dim strS As String = "whUpdatesDB , Error 8"
            ErrorLog.WriteMsg(strS, ex, False)

        Finally
            If cn IsNot Nothing Then cn.Close()
        End Try
        Return res
    End Function

    Public Shared Function getItemDefaultLocation(ItemNumber As String, UserID As Integer, userS As String) As DataTable
        Dim dt As DataTable

        Dim sqlstr As String = ""
        ' The inv_lt join also requires s.LotID>0, so locations without a lot get '' as LotNo.
        ' Several rows come back if more than one location of the item carries DefaultLoc=1.
        sqlstr = "Select s.WarehouseID,isnull(p.PlantName,dbo.str_label_gen('NF')) as Warehouse,s.Location,s.LocStock,s.RStock,s.LocationID as LocationID,isnull(ser.RecordNo,'') as LotNo,s.LotID " & _
                 " from inv_sf s " & _
                 " left join plant_description p on s.WarehouseID=p.PlantID " & _
                 " left join inv_lt ser on s.LotID=ser.RecordID and s.LotID>0 " & _
                 " where s.ItemNumber=@ItemNumber and s.DefaultLoc=1"

        dt = New DataTable("nodata")
        dt.MinimumCapacity = 1

        Dim cn As New SqlConnection(My.Settings.connectionString)
        Try

            Dim da As New SqlDataAdapter
            Dim cmd As New SqlCommand(sqlstr, cn)

            cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
            cmd.CommandType = CommandType.Text

            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As Exception
            Dim strS As String = "whUpdatesDB , Error 9"
            ErrorLog.WriteMsg(strS, ex, False)

        Finally
            If cn IsNot Nothing Then cn.Close()
        End Try

        Return dt

    End Function

    ''' <summary>
    ''' A LocationTypeID of 0 sums every location of the item, and a positive value sums only that
    ''' location type. A negative value adds no condition, so it behaves like 0.
    ''' </summary>
    Public Shared Function getItemStock(ItemNumber As String, LocationTypeID As Integer, UserID As Integer, userS As String) As DataSet
        Dim cond As String = ""
        If LocationTypeID = 0 Then
            ''no conditions
            cond = ""
        ElseIf LocationTypeID > 0 Then
            cond = "and LocationTypeID=@LocationTypeID "
        End If
        Dim sqlStr As String = ""
        ' The sums cover all matching rows, and isnull turns an empty match into 0. Example: two
        ' locations with LocStock 5 and 3 and RStock 0 and 2 give FreeStock 8 and ReservedStock 2.
        ' The single row lands in the first table of the returned DataSet.
        sqlStr = " Select isnull(sum(LocStock),0) as FreeStock,isnull(sum(RStock),0) as ReservedStock from inv_sf where ItemNumber=@ItemNumber " & cond
        Dim da As New SqlDataAdapter
        Dim ds As New DataSet
        Dim cn As New SqlConnection(My.Settings.connectionString)

        Dim cmd As New SqlCommand(sqlStr, cn)
        cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        cmd.Parameters.Add("@LocationTypeID", SqlDbType.Int, 10).Value = LocationTypeID

        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Try
            da.Fill(ds)

        Catch ex As Exception
            Dim strS As String = "whUpdatesDB , Error 10"
            ErrorLog.WriteMsg(strS, ex, False)

        Finally
            If cn IsNot Nothing Then cn.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' BasicList swaps the detailed query for a distinct, sorted list of location names in the
    ''' warehouse. The detailed query's Stock column is LocStock+RStock.
    ''' </summary>
    Public Shared Function getWarehouseLocations(BasicList As Boolean, WarehouseID As Integer, UserID As Integer, userS As String) As DataTable
        Dim cmdText As String = String.Empty
        cmdText = "Select sf.ItemNumber,inv.ItemDesc as [Description], sf.Location,isnull( ty.LocationCode,dbo.str_label_gen('NF'))  as [Type],sf.LocStock+sf.RStock as Stock,sf.LocationID,sf.LocationTypeID " & _
                  " from inv_sf sf " & _
                  " left join inv_in inv on sf.ItemNumber=inv.ItemNumber " & _
                  " left join inv_loc_ty ty on sf.LocationTypeID=ty.LocationTypeID " & _
                  " where sf.WarehouseID=@WarehouseID " & _
                  " Order By sf.Location"
        If BasicList Then
            cmdText = "Select distinct(sf.Location) " & _
                      " from inv_sf sf " & _
                      " where sf.WarehouseID=@WarehouseID " & _
                      " Order By sf.Location"
        End If

        Dim dtPaging As New DataTable("nodata")
        Dim cn As New SqlConnection(My.Settings.connectionString)
        Try


            Dim da As New SqlDataAdapter
            Dim cmd As New SqlCommand(cmdText, cn)
            cmd.Parameters.Add("@WarehouseID", SqlDbType.Int, 50).Value = WarehouseID
            cmd.CommandType = CommandType.Text
            da.SelectCommand = cmd
            da.Fill(dtPaging)


        Catch ex As Exception
            Dim strS As String = "whUpdatesDB , Error 13"
            ErrorLog.WriteMsg(strS, ex, False)

        Finally
            If cn IsNot Nothing Then cn.Close()
        End Try

        Return dtPaging
    End Function

    Public Shared Function ItemLocationUpdate(LocationID As Integer, LocationName As String, LocationTypeID As Integer, updateType As gartara.Enum2.UpdateAction, UserID As Integer, userS As String) As Integer
        Dim cmdtext As String = ""
        ' The delete batch first checks the location's total stock. If it is above zero, the batch
        ' selects 0 and returns before deleting anything. Otherwise it removes the inv_sf row and
        ' its sh_pk rows and selects 99.
        If updateType = Enum2.UpdateAction.Delete Then
            cmdtext = " If ((select RStock+LocStock from inv_sf where LocationID =@LocationID) >0) Begin  " & _
                      " Select 0 Return End  " & _
                      " Delete inv_sf  where LocationID =@LocationID  " & _
                      " delete sh_pk where LocationID=@LocationID   " & _
                      " Select 99"
        ElseIf updateType = Enum2.UpdateAction.Update Then
            cmdtext = "Update inv_sf Set Location=@LocationName, LocationTypeID=@LocationTypeID where LocationID=@LocationID"
        End If

        ' res starts at 99, so an Update call reports 99 unless it throws. A Delete reports
        ' whatever the batch selected: 0 for a stocked location, 99 otherwise.
        Dim res As Integer = 99
        Dim cn As New SqlConnection(My.Settings.connectionString)

        Dim cmd As New SqlCommand(cmdtext, cn)
        cmd.Parameters.Add("@LocationID", SqlDbType.Int, 50).Value = LocationID
        cmd.Parameters.Add("@LocationName", SqlDbType.NVarChar, 50).Value = LocationName
        ' All three parameters are bound for both actions; the delete batch uses only @LocationID.
        cmd.Parameters.Add("@LocationTypeID", SqlDbType.TinyInt, 50).Value = LocationTypeID
        cmd.CommandType = CommandType.Text

        Try
            cn.Open()
            ' Only the delete batch produces a result row, so only it is read with ExecuteScalar.
            If updateType = Enum2.UpdateAction.Delete Then
                res = Convert.ToInt32(cmd.ExecuteScalar)
            Else
                cmd.ExecuteNonQuery()
            End If

        Catch ex As Exception
            res = 0
            Dim strS As String = "whUpdatesDB , Error 8.1"
            ErrorLog.WriteMsg(strS, ex, False)

        Finally
            If cn IsNot Nothing Then cn.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Chooses a SQL builder by report kind. ItemSearch and LocationSearch share one builder. Every
    ''' kind without its own branch goes to getLocationsByFilterSQL, which applies FilterID.
    ''' ItemNo_Detailed_OnPick and WhConsignment ignore stockedLocationsOnly.
    ''' </summary>
    Public Shared Function StockLocationsRpt(ItemNo As String, rpt As gartara.Enum1.StockReport, FilterID As Integer, stockedLocationsOnly As Boolean) As DataTable
        Dim cmdText As String = ""
        If rpt = Enum1.StockReport.ItemNo Then
            cmdText = getItemStockLocationsSQL(stockedLocationsOnly)
        ElseIf rpt = Enum1.StockReport.ItemSearch Then
            cmdText = getLocationsSearchByFilterSQL(stockedLocationsOnly, rpt)
        ElseIf rpt = Enum1.StockReport.LocationSearch Then
            cmdText = getLocationsSearchByFilterSQL(stockedLocationsOnly, rpt)
        ElseIf rpt = Enum1.StockReport.ItemNo_Detailed_OnPick Then
            cmdText = getItemStockLocationsPlusPickListSQL()

        ElseIf rpt = Enum1.StockReport.WhConsignment Then
            cmdText = getConsignmentLocationsSQL()
        ElseIf rpt = Enum1.StockReport.LotNos Then
            cmdText = getLocationsLotNosSQL(stockedLocationsOnly)
        Else
            cmdText = getLocationsByFilterSQL(rpt, FilterID, stockedLocationsOnly)
        End If


        Dim da As New SqlDataAdapter
        Dim dtLine As New DataTable("nodata")

        Dim cn As New SqlConnection(My.Settings.connectionString)

        Dim cmd As New SqlCommand(cmdText, cn)
        ' @ItemNumber and @FilterID are always bound because the chosen SQL may reference either
        ' one. For the search reports, @ItemNumber holds the search prefix.
        cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNo
        cmd.Parameters.Add("@FilterID", SqlDbType.Int, 50).Value = FilterID
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd

        Try
            da.Fill(dtLine)

        Catch ex As Exception
            Dim strS As String = "whUpdatesDB , Error 11"
            ErrorLog.WriteMsg(strS, ex, False)

        Finally
            If cn IsNot Nothing Then cn.Close()
        End Try

        Return dtLine
    End Function

    ''' <summary>
    ''' Report codes below 4000 use the filter-based transfer query, and 4001 uses the
    ''' purchase-receiving query. Only the receiving query uses fromDate and tillDate, but both are
    ''' always bound.
    ''' </summary>
    Public Shared Function StockLocationsRptForTransfer(fromDate As DateTime, tillDate As DateTime, ItemNo As String, ReportType As Integer, FilterID As Integer, UserID As Integer, userS As String) As DataTable
        Dim cmdText As String = ""
        If ReportType < 4000 Then
            cmdText = getLocationsForTransferByFilterSQL(ReportType)
        ElseIf ReportType = 4001 Then

            cmdText = getLocationsForTransferByPurchaseReceivingSQL()
        End If

        Dim da As New SqlDataAdapter
        Dim dtLine As New DataTable("nodata")

        Dim cn As New SqlConnection(My.Settings.connectionString)

        Dim cmd As New SqlCommand(cmdText, cn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2).Value = tillDate

        cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNo
        cmd.Parameters.Add("@FilterID", SqlDbType.Int, 50).Value = FilterID
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd

        Try
            da.Fill(dtLine)

        Catch ex As Exception
            Dim strS As String = "whUpdatesDB , Error 11"
            ErrorLog.WriteMsg(strS, ex, False)

        Finally
            If cn IsNot Nothing Then cn.Close()
        End Try

        Return dtLine
    End Function

    Private Shared Function getLocationsForTransferByFilterSQL(reportType As Integer) As String
        Dim sqlStr As String = ""
        Dim condStr As String = ""
        If reportType = 2199 Then
            condStr = "where s.WarehouseID=@FilterID  "
        ElseIf reportType = 3001 Then
            condStr = "where  s.ItemNumber = @ItemNumber "
        ElseIf reportType = 3009 Then
            condStr = "where  inv.CategoryID=@FilterID  "
        ElseIf reportType = 3111 Then
            condStr = " where inv.LevelsID=@FilterID"
        ElseIf reportType = 3113 Then
            condStr = " where inv.brdID=@FilterID"
        ElseIf reportType = 3115 Then
            condStr = " where inv.sizeID=@FilterID"
        ElseIf reportType = 3117 Then
            condStr = " where inv.clrID=@FilterID"
        ElseIf reportType = 3119 Then
            condStr = " where inv.MaterialID=@FilterID"

        End If

        ' Every condStr begins with where, so the stock test is appended with and. LocationIDTo,
        ' [to] and Quantity are fixed starting values (0, '' and 0), not database data. The inner
        ' joins leave out locations whose item or warehouse row is missing.
        sqlStr = "Select s.ItemNumber,inv.ItemDesc as [Description],isnull(p.PlantName,dbo.str_label_gen('NF')) + ' - '+s.Location as [from],s.LocationID,s.LocStock+s.RStock as Stock,s.RStock as Reserved,0 as LocationIDTo,'' as [to], 0 as Quantity  from inv_sf s " & _
                 " join inv_in inv on s.ItemNumber=inv.ItemNumber " & _
                 " join plant_description p on s.WarehouseID=p.PlantID " & _
                 condStr & " and (s.LocStock+s.RStock) >0 " & vbTab & _
                 "order by s.ItemNumber"
        Return sqlStr
    End Function

    Private Shared Function getLocationsForTransferByPurchaseReceivingSQL() As String
        Dim sqlStr As String = ""
        ' Lists receipt lines completed in the date range with BuildBuy=1 and StockOrderX=0. The
        ' join keeps only lines whose received quantity fits within the location's total stock.
        ' Stock is the smaller of Rec and the total, and Reserved is the smaller of RStock and
        ' Rec. Example: Rec 10, LocStock 15 and RStock 4 give Stock 10 and Reserved 4. With Rec 3
        ' instead, Reserved becomes 3.
        sqlStr = "Select w.ItemNumber,inv.ItemDesc as [Description],p.PlantName + ' - '+s.Location as [from],s.LocationID, case when w.Rec <(s.LocStock+s.RStock) then w.Rec else (s.LocStock+s.RStock) end  as Stock, case when s.RStock > w.Rec then w.Rec else s.RStock end as Reserved, 0 as LocationIDTo,'' as [to], 0 as Quantity  from ar_lns w " & _
                " join inv_in inv on w.ItemNumber=inv.ItemNumber " & _
                " Join inv_sf s on w.LocationID=s.LocationID and w.Rec<=s.LocStock+s.RStock " & _
                " join plant_description p on s.WarehouseID=p.PlantID " & _
                " where w.DateCompleted between @fromDate and @tillDate and w.BuildBuy=1 and w.StockOrderX=0  " & _
                " order by w.TransactionID"
        Return sqlStr
    End Function

    Public Shared Function StockCountRpt(ReportType As Integer, FilterID As Integer) As DataTable
        Dim cmdText As String = getStockCountByFilterSQL(ReportType, FilterID)

        Dim da As New SqlDataAdapter
        Dim dtLine As New DataTable("nodata")

        Dim cn As New SqlConnection(My.Settings.connectionString)

        Dim cmd As New SqlCommand(cmdText, cn)
        cmd.Parameters.Add("@FilterID", SqlDbType.Int, 50).Value = FilterID
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd

        Try
            da.Fill(dtLine)

        Catch ex As Exception
            Dim strS As String = "whUpdatesDB , Error 12"
            ErrorLog.WriteMsg(strS, ex, False)

        Finally
            If cn IsNot Nothing Then cn.Close()
        End Try

        Return dtLine
    End Function

    Private Shared Function getItemStockLocationsSQL(hasStock As Boolean) As String
        Dim condition As String = ""
        If hasStock Then
            ' The query always has a where clause on the item, so the stock test is joined with
            ' and.
            condition = " and (s.LocStock+s.RStock)>0"
        End If
        Dim sqlStr As String = "Select s.DefaultLoc,isnull(p.PlantName,dbo.str_label_gen('NF')) as Warehouse, s.Location,s.LocStock+s.RStock as Stock ,s.LastUpdated,case when s.LotID>0  then isnull((Select lt.RecordNo from inv_lt lt where s.LotID=lt.RecordID),dbo.str_label_gen('NF')) else '' end as LotNo, isnull(loc.LocationCode,dbo.str_label_gen('NF')) as [Type],s.LocationID as LocationID,s.LocationTypeID as LocationTypeID,s.LotID " & _
                               " from inv_sf s " & _
                               " left join plant_description p on s.WarehouseID=p.PlantID " & _
                               " left join inv_loc_ty loc on s.LocationTypeID=loc.LocationTypeID " & _
                               " where s.ItemNumber =@ItemNumber " & condition & vbTab & _
                               "order by s.LocationTypeID"
        Return sqlStr
    End Function

    Private Shared Function getItemStockLocationsPlusPickListSQL() As String
        Dim sqlStr As String
        ' PickList sums PQty over the location's sh_pk rows whose StatusID equals the declared
        ' @StatusID value, and is 0 when there are none. The inner join on inv_loc_ty drops
        ' locations whose type has no row there, unlike the left join used in
        ' getItemStockLocationsSQL.
        sqlStr = "Declare @StatusID tinyint=35,@PickListR bit=1 " & _
                 " Select s.DefaultLoc,isnull(p.PlantName,dbo.str_label_gen('NF')) as Warehouse, s.Location,s.LocStock+s.RStock as Stock,s.RStock as Reserved," & _
                 " isnull((Select sum(PQty) from sh_pk sh where sh.LocationID=s.LocationID and sh.StatusID=@StatusID),0) as PickList," & _
                 " isnull(ser.RecordNo,'') as LotNo,s.LastUpdated," & _
                 " isnull(loc.LocationCode,dbo.str_label_gen('NF')) as [Type],s.LocationID as LocationID,s.LocationTypeID as LocationTypeID,s.LotID " & _
                 " from inv_sf s " & _
                 " left join plant_description p on s.WarehouseID=p.PlantID " & _
                 " join inv_loc_ty loc on s.LocationTypeID=loc.LocationTypeID " & _
                 " left join inv_lt ser on s.LotID=ser.RecordID and s.LotID>0 " & _
                 " where s.ItemNumber =@ItemNumber  " & _
                 vbTab & _
                 "order by s.LocationTypeID"
        Return sqlStr
    End Function

    Private Shared Function getConsignmentLocationsSQL() As String
        ' Stock here is LocStock only, without RStock. ItemDiscount, ContractNo, UnitPrice,
        ' PriceType, LineNo and Quantity are constant values, not data from the tables.
        ' decimal(19,2) and decimal(19,5) fix the column types of the zero values.
        Dim sqlStr As String = " Select s.ItemNumber, isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description], s.Location as Location,isnull(uom.uomDescription,dbo.str_label_gen('NF')) as Unit, convert(decimal(19,2),0) as ItemDiscount,'' as ContractNo,convert(decimal(19,5),0) as UnitPrice , dbo.str_label_gen('NF') as PriceType,'preview' as [LineNo]" & _
                               " ,s.LocStock as Stock,0 as Quantity,s.LocationID as LocationID,inv.uomID " & _
                                " from inv_sf s  " & _
                                " join inv_in inv on s.ItemNumber =inv.ItemNumber " &
                                " left join inv_uom uom on inv.uomID=uom.uomID " &
                                " where  s.WarehouseID=@FilterID order by s.Location"
        Return sqlStr
    End Function

    Private Shared Function getLocationsByFilterSQL(rpt As gartara.Enum1.StockReport, FilterID As Integer, hasStock As Boolean) As String
        Dim condition As String = ""
        If hasStock Then
            condition = " and (s.LocStock+s.RStock)>0"
        End If

        Dim condStr As String = ""
        ' Wh_Stock filters by warehouse only when FilterID is positive. Wh_ExtWarehouse applies
        ' the same warehouse clause without that check.
        If rpt = Enum1.StockReport.Wh_Stock And FilterID > 0 Then
            condStr = " where s.WarehouseID=@FilterID"
        ElseIf rpt = Enum1.StockReport.Wh_AllWarehouses Then
            FilterID = 0
            condStr = ""
            If hasStock Then
                ' Wh_AllWarehouses has no WHERE clause of its own, so the stock condition must start
                ' with WHERE instead of AND.
                condition = " where (s.LocStock+s.RStock)>0"
            End If
        ElseIf rpt = Enum1.StockReport.Wh_ExtWarehouse Then
            condStr = " where s.WarehouseID=@FilterID"
        ElseIf rpt = Enum1.StockReport.CategoryID Then
            condStr = " where inv.CategoryID=@FilterID"
        ElseIf rpt = Enum1.StockReport.BoMID Then
            condStr = " where inv.LevelsID=@FilterID"
        ElseIf rpt = Enum1.StockReport.BrandID Then
            condStr = " where inv.brdID=@FilterID"
        ElseIf rpt = Enum1.StockReport.SizeID Then
            condStr = " where inv.sizeID=@FilterID"
        ElseIf rpt = Enum1.StockReport.ColourID Then
            condStr = " where inv.clrID=@FilterID"
        ElseIf rpt = Enum1.StockReport.MaterialID Then
            condStr = " where inv.MaterialID=@FilterID"
        End If

        ' Inner joins to inv_in and inv_loc_ty leave out locations whose item or location type is
        ' missing. UnitValue is the item's AvgVal, not a per-location figure.
        Dim sqlStr As String = "Select s.ItemNumber,inv.ItemDesc as [Description],isnull(p.PlantName,dbo.str_label_gen('NF')) as Warehouse,s.Location,s.LocStock+s.RStock as Stock,inv.AvgVal as UnitValue,s.LastUpdated as LastUpdated,isnull(loc.LocationCode,dbo.str_label_gen('NF'))  as [Type],s.LocationID as LocationID " & _
                               " from inv_sf s " & _
                               " join inv_in inv on s.ItemNumber=inv.ItemNumber " & _
                               " left join plant_description p on s.WarehouseID=p.PlantID " & _
                               " join inv_loc_ty loc on s.LocationTypeID=loc.LocationTypeID " & condStr & condition & _
                               vbTab & vbTab & _
                               "order by s.ItemNumber"
        Return sqlStr
    End Function

    Private Shared Function getLocationsLotNosSQL(hasStock As Boolean) As String
        Dim condition As String = ""
        If hasStock Then
            condition = " and (s.LocStock+s.RStock)>0"
        End If

        ' The fixed where on s.LotID > 0 limits the report to lot-tracked locations, so the stock
        ' test is appended with and. Rows are grouped visually by sorting on warehouse name and
        ' then item.
        Dim sqlStr As String = "Select s.ItemNumber,inv.ItemDesc as [Description],isnull(p.PlantName,dbo.str_label_gen('NF')) as Warehouse,s.Location,s.LocStock+s.RStock as Stock,inv.AvgVal as UnitValue,isnull(ser.RecordNo,dbo.str_label_gen('NF'))  as LotNo,s.LastUpdated as LastUpdated,isnull(loc.LocationCode,dbo.str_label_gen('NF'))  as [Type], s.LotID,s.LocationID as LocationID " & _
                                " from inv_sf s " & _
                                " join inv_in inv on s.ItemNumber=inv.ItemNumber " & _
                                " left join plant_description p on s.WarehouseID=p.PlantID " & _
                                " join inv_loc_ty loc on s.LocationTypeID=loc.LocationTypeID " & _
                                 " left join inv_lt ser on s.LotID=ser.RecordID  " & _
                                 " where s.LotID > 0 " & condition & vbTab & _
                                "order by  p.PlantName, s.ItemNumber"
        Return sqlStr
    End Function

    Private Shared Function getLocationsSearchByFilterSQL(hasStock As Boolean, rpt As gartara.Enum1.StockReport) As String
        Dim condition As String = ""
        If hasStock Then
            condition = " and (s.LocStock+s.RStock)>0"
        End If

        Dim whereStr As String = ""
        If rpt = Enum1.StockReport.ItemSearch Then
            ' The LIKE pattern is the caller's text followed by '%', giving a prefix match: "AB"
            ' matches "AB100" but not "XAB". Any % or _ the caller includes acts as a wildcard.
            whereStr = "  where  s.ItemNumber  Like  @ItemNumber +'%'"
        ElseIf rpt = Enum1.StockReport.LocationSearch Then
            ' For LocationSearch, @ItemNumber carries a location prefix, not an item number.
            whereStr = "  where  s.Location  Like  @ItemNumber +'%'"
        End If

        Dim sqlStr As String = "Select s.ItemNumber,inv.ItemDesc as [Description],isnull(p.PlantName,dbo.str_label_gen('NF')) as Warehouse,s.Location,s.LocStock+s.RStock as Stock,inv.AvgVal as UnitValue,s.LastUpdated as LastUpdated,isnull(loc.LocationCode,dbo.str_label_gen('NF'))  as [Type],s.LocationID as LocationID " & _
                               " from inv_sf s " & _
                               " join inv_in inv on s.ItemNumber=inv.ItemNumber " & _
                               " left join plant_description p on s.WarehouseID=p.PlantID " & _
                               " left join inv_loc_ty loc on s.LocationTypeID=loc.LocationTypeID " & whereStr & condition & " order by s.ItemNumber" & vbTab
        Return sqlStr
    End Function

    Private Shared Function getStockCountByFilterSQL(rptType As Integer, FilterID As Integer) As String

        Dim condStr As String = ""
        If rptType = 99 And FilterID > 0 Then
            condStr = " where s.WarehouseID=@FilterID"
        ElseIf rptType = 99 And FilterID = 0 Then
            condStr = ""
        ElseIf rptType = 101 Then
            condStr = " where s.WarehouseID=@FilterID"
        ElseIf rptType = 109 Then
            condStr = " where inv.CategoryID=@FilterID"
        ElseIf rptType = 111 Then
            condStr = " where inv.LevelsID=@FilterID"
        ElseIf rptType = 113 Then
            condStr = " where inv.brdID=@FilterID"
        ElseIf rptType = 115 Then
            condStr = " where inv.sizeID=@FilterID"
        ElseIf rptType = 117 Then
            condStr = " where inv.clrID=@FilterID"
        ElseIf rptType = 119 Then
            condStr = " where inv.MaterialID=@FilterID"
        End If


        ' Stock and Reserved are summed over all of an item's locations that pass the filter.
        ' Example: locations holding 2, 5 and 0 units give Stock 7. Inner joins to inv_ty and
        ' inv_uom leave out items lacking a category or unit row. Every selected non-aggregate
        ' column appears in the Group by, as SQL Server requires.
        Dim sqlStr As String = "Select cat.Category as Category,s.ItemNumber,inv.ItemDesc as [Description], inv.SupplierDesc as [Description2],inv.AvgVal as UnitValue,sum(s.LocStock+s.RStock) as Stock,sum(s.RStock) as Reserved,um.uomDescription as Unit " & _
                                " from inv_in inv " & _
                                " join inv_sf s " & _
                                " on inv.ItemNumber=s.ItemNumber " & _
                                " join inv_ty cat on inv.CategoryID=cat.CategoryID " & _
                                " join inv_uom um on inv.uomID=um.uomID " & condStr & _
                                " Group by cat.Category,s.ItemNumber,inv.ItemDesc,inv.AvgVal " & _
                                ",inv.SupplierDesc,um.uomDescription,inv.EAN " & vbTab & vbTab &
                                "order by cat.Category,s.ItemNumber"
        Return sqlStr
    End Function

End Class
