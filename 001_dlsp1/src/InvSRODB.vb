' Builds the stock re-order queries and writes back re-order decisions. loadReOrderItems picks one
' of two T-SQL batches: a min-stock trigger report, or a demand-based requirements report from
' getRequirementsReOrderSQL. Each batch fills a table variable, trims covered items and selects
' what is left sorted by item number. sroRel turns chosen grid rows into stock-order jobs through
' int_add_jobno in one transaction, so either all rows are released or none are. sroItemUpdate
' saves an item's re-order level and quantity through inv_sro_update.
Imports System.Data.SqlClient

Public Class InvSRODB
    ''' <summary>
    ''' Returns a DataTable named nodata with ItemNumber, Description, MinStock, Quantity, OnOrder
    ''' and Stock, plus Suggested in requirements mode. A failed query is logged and the table is
    ''' returned anyway, with no exception. A LocationTypeID of 0 or less counts stock across all
    ''' location types.
    ''' </summary>
    Public Shared Function loadReOrderItems(ShowAllTriggers As Boolean, ShowRequirements As Boolean, LocationTypeID As Integer, UserID As Integer, userS As String) As DataTable
        Dim dt As New DataTable("nodata")
        Dim cmd As SqlCommand

        Dim dtAdapter As SqlDataAdapter
        Dim conn As New SqlConnection(My.Settings.connectionString)
        dtAdapter = New SqlDataAdapter

        Dim sql As String
        Dim locsql As String = ""
        ' @LocTyID is added below in every case, but only a positive type puts it into the stock
        ' subquery.
        If LocationTypeID > 0 Then
            locsql = " and LocationTypeID=@LocTyID "
        End If
        Dim wsql As String = ""
        ' Without ShowAllTriggers, items whose on-order plus stock is above ReOrderLevel are
        ' deleted. Example: level 10, on order 4, stock 7 gives 11 > 10, so the row goes; stock 6
        ' gives 10, which is not above 10, so it stays.
        If ShowAllTriggers Then
            wsql = " "
        Else
            wsql = " delete @temp where OnOrder+Stock>ReOrderLevel "
        End If

        sql = ""
        ' The requirements batch does not use wsql, so ShowAllTriggers has no effect there.
        If ShowRequirements Then
            sql = getRequirementsReOrderSQL(locsql)
        Else
            ' The insert maps columns by position, so the aliases in its select are ignored, and
            ' the final select sets the order. isnull turns items with no pro_cur or inv_sf rows
            ' into 0 instead of NULL, which keeps the delete comparison working.
            sql = " declare @temp table(ItemNumber varchar(50),ItemDesc nvarchar(75), ReOrderLevel int, ReOrder int, OnOrder int,Stock int) " _
            & " insert @temp (ItemNumber,ItemDesc, ReOrderLevel, ReOrder, OnOrder ,Stock) " _
            & " Select i.ItemNumber, i.ItemDesc as [Description],i.ReOrderLevel as MinStock,i.ReOrderQty as Quantity" _
            & ", isnull((Select isnull(sum(case when  m.StockOrderX=0 then m.OrQty else 0 end),0) from pro_cur m where m.ItemNumber=i.ItemNumber),0) as OnOrder" _
            & ", isnull((Select sum(sf.LocStock+sf.RStock) from inv_sf sf where sf.ItemNumber=i.ItemNumber " & locsql & " ),0) as Stock  " _
            & " from inv_in i  " _
            & " where i.ReOrderLevel > 0 " _
            & " order by i.ItemNumber " _
            & wsql _
            & " Select ItemNumber,ItemDesc as [Description],ReOrderLevel as MinStock, ReOrder as Quantity, OnOrder ,Stock from @temp t order by t.ItemNumber"
        End If

        cmd = New SqlCommand(sql, conn)
        ' Sent as TinyInt, so the location type is expected to lie within 0 to 255.
        cmd.Parameters.Add("@LocTyID", SqlDbType.TinyInt, 50).Value = LocationTypeID

        cmd.CommandType = CommandType.Text
        dtAdapter.SelectCommand = cmd
        Try
            dtAdapter.Fill(dt)
        Catch ex As Exception
            Dim errmsg As String = "InvSRODB , Error 1  "
            ErrorLog.WriteMsg(errmsg, ex, False)
        Finally
            ' Fill opens and closes a connection it finds closed, so this Close is only a
            ' fallback.
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Required1 starts as the summed oe_lns OrderQty per item, then adds pro_cur quantities whose
    ''' OrderSourceID is 200. OnOrder and Stock are filled as in the trigger report. Covered items
    ''' are deleted, and Suggested is Required1 - OnOrder - Stock. Example: required 20, on order 5,
    ''' stock 8 gives Suggested 7; required 13 would be deleted because 13 &lt;= 13. Only items that
    ''' have oe_lns lines and exist in inv_in can appear.
    ''' </summary>
    Private Shared Function getRequirementsReOrderSQL(locTypeFilter As String) As String
        Dim sql As String = " Declare @temp table(ItemNumber varchar(50),Required1 int,OnOrder int,Stock int)  " _
            & " insert @temp(ItemNumber,Required1) " _
            & " Select m.ItemNumber,isnull(sum(m.OrderQty),0) " _
            & " from oe_lns m   " _
            & " Group by m.ItemNumber  " _
            & " update t " _
            & " SET t.OnOrder = isnull( (select  sum(m.OrQty) from pro_cur m where m.ItemNumber=t.ItemNumber and m.StockOrderX=0),0), " _
            & " t.Required1 = t.Required1+ isnull( (select  sum(m.OrQty) from pro_cur m where m.ItemNumber=t.ItemNumber and m.StockOrderX=0 and OrderSourceID=" & 200 & "),0) " _
            & " FROM @temp t  " _
             & " update t  " _
            & " SET t.Stock = isnull((select sum(m.LocStock+m.RStock) from inv_sf m where m.ItemNumber=t.ItemNumber " & locTypeFilter & " ),0)  " _
            & " FROM @temp t " _
            & " delete @temp where Required1 <=OnOrder+Stock " _
            & " Select t.ItemNumber, inv.ItemDesc as [Description],t.Required1-t.OnOrder-t.Stock as Suggested, inv.ReOrderLevel as MinStock, inv.ReOrderQty as Quantity,t.OnOrder,t.Stock " _
            & " from @temp t   " _
            & " join inv_in inv on t.itemNumber=inv.itemNumber  " _
            & " Order by t.ItemNumber"

        Return sql
    End Function

    ''' <summary>
    ''' dt needs LineNo, ItemNumber and Quantity columns. Returns True when every row is posted, and
    ''' False after rolling back all rows on the first exception. AcceptChanges drops rows marked
    ''' deleted from Rows, so the loop only reads current rows.
    ''' </summary>
    Public Shared Function sroRel(dt As DataTable, DateRequired As Date, UserID As Integer, userS As String) As Boolean
        Dim result As Boolean = True
        dt.AcceptChanges()

        Dim conn As New SqlConnection(My.Settings.connectionString)
        ' The connection opens outside the Try, so a connection failure reaches the caller instead
        ' of returning False.
        conn.Open()
        Dim trans As SqlTransaction = conn.BeginTransaction
        Try
            Dim cmd As SqlCommand

            Dim dtAdapter As SqlDataAdapter
            Dim i As Integer


            dtAdapter = New SqlDataAdapter

            For i = 0 To dt.Rows.Count - 1
                ' Each command must be enlisted in trans, because SqlClient rejects a command on
                ' this connection without it while the transaction is open.
                cmd = New SqlCommand("int_add_jobno", conn, trans)
                ' The -2 ids, the Stock Order parent, source 100 and zero customer are the same
                ' for every row; only job number, item and quantity vary per row, and all rows
                ' share DateRequired.
                cmd.Parameters.Add("@WorkOrderID", SqlDbType.Int, 50).Value = -2
                cmd.Parameters.Add("@JobNo", SqlDbType.NVarChar, 50).Value = dt.Rows(i).Item("LineNo")
                cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = dt.Rows(i).Item("ItemNumber")
                cmd.Parameters.Add("@ParentItem", SqlDbType.NVarChar, 50).Value = "Stock Order"
                cmd.Parameters.Add("@ParentJobNoID", SqlDbType.Int, 50).Value = -2
                cmd.Parameters.Add("@AssyQty", SqlDbType.Int, 50).Value = 1
                cmd.Parameters.Add("@DateReq", SqlDbType.DateTime2, 50).Value = DateRequired
                cmd.Parameters.Add("@OrderSourceID", SqlDbType.Int, 50).Value = 100
                cmd.Parameters.Add("@CustomerID", SqlDbType.Int, 50).Value = 0
                cmd.Parameters.Add("@reserveLine", SqlDbType.TinyInt, 50).Value = 0
                cmd.Parameters.Add("@SAQ", SqlDbType.Int, 50).Value = dt.Rows(i).Item("Quantity")
                cmd.Parameters.Add("@JobNoID", SqlDbType.Int, 50).Value = 0
                cmd.CommandType = CommandType.StoredProcedure


                cmd.ExecuteNonQuery()
            Next

            trans.Commit()
        Catch ex As Exception
            trans.Rollback()
            Dim errmsg As String = "InvSRODB , Error 2 "
            ErrorLog.WriteMsg(errmsg, ex, False)
            result = False
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns 99 on success and 0 when the procedure call throws, after logging. Opening happens
    ''' before the Try, so a connection failure throws to the caller.
    ''' </summary>
    Public Shared Function sroItemUpdate(ItemNumber As String, ReOrderLevel As Integer, ReOrderQty As Integer, UserID As Integer, userS As String) As Integer
        Dim result As Integer = 99

        Dim cmd As SqlCommand

        Dim conn As New SqlConnection(My.Settings.connectionString)
        cmd = New SqlCommand("inv_sro_update", conn)

        cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        cmd.Parameters.Add("@ReOrderLevel", SqlDbType.Int, 50).Value = ReOrderLevel
        cmd.Parameters.Add("@ReOrderQty", SqlDbType.Int, 50).Value = ReOrderQty

        cmd.CommandType = CommandType.StoredProcedure

        If conn.State <> ConnectionState.Open Then
            conn.Open()
        End If
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            result = 0
            Dim errmsg As String = "InvSRODB , Error 4  "
            ErrorLog.WriteMsg(errmsg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try

        Return result
    End Function


End Class
