' Builds the SQL for the inventory reports and runs it against SQL Server. Each shared method
' returns its rows as a DataTable, or as a DataSet when a stock take needs both its header and its
' lines. A method turns its report selector and filter arguments into either an inline T-SQL
' batch, assembled from fixed fragments, or a stored procedure name. It binds the dates and IDs as
' typed parameters and lets a SqlDataAdapter fill the result. Every method opens its own
' connection from My.Settings.connectionString and keeps no state, so calls are independent. When
' Fill fails, the error is logged through ErrorLog.WriteMsg with a fixed tag and the unfilled
' table comes back instead of an exception.
Imports System.Data.SqlClient
Imports gartara.Enum1
Public Class InvRptDB
    Public Shared Function rptInventoryLists(ByVal rpt As InventoryLists, ByVal fromDate As Date, ByVal tillDate As Date, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmdstr As String = ""
        Dim filter As String = ""
        ' Only the three stock-valuation lists use this WHERE fragment. It is spliced into their
        ' shared query after the inv_sf join, so it filters individual location rows before GROUP
        ' BY runs.
        If rpt = InventoryLists.AverageInventoryValue Then
            filter = " where inv.NonStock=0 "
        ElseIf rpt = InventoryLists.ItemsWithStock Then
            ' The test runs on each inv_sf row, not on the item's total. An item with locations
            ' holding 5 and -2 keeps only the 5 row, so its summed stock is 5. Items with no
            ' inv_sf row drop out because the NULL sum fails the comparison.
            filter = " where s.LocStock+s.RStock>0"
        ElseIf rpt = InventoryLists.ItemsDiscontinued Then
            filter = " where inv.Discontinued=1 and inv.NonStock=0 "
        End If
        Select Case rpt
            ' These three lists share one query: inv_in left-joined to category, unit and
            ' stock-location rows, grouped per item so SUM adds LocStock+RStock across all
            ' locations. That sum and @tillDate go to dbo.fnc_cls_stk_offset to produce Stock.
            ' With AvgVal, they also go to dbo.fnc_inv_avgval_offset for UnitValue, which isnull
            ' turns into 0 when the function yields NULL. A missing category shows the
            ' dbo.str_label_gen('NF') value.
            Case InventoryLists.AverageInventoryValue, InventoryLists.ItemsDiscontinued, InventoryLists.ItemsWithStock
                cmdstr = " Select isnull(cat.Category,dbo.str_label_gen('NF')) as Category,inv.ItemNumber,inv.ItemDesc as [Description], inv.SupplierDesc as [Description2]," _
                & "isnull(um.uomDescription,'') as Unit, dbo.fnc_cls_stk_offset(@tillDate,inv.ItemNumber,SUM(s.LocStock+s.RStock)) as Stock," _
                & "isnull(dbo.fnc_inv_avgval_offset(@tillDate,inv.ItemNumber,sum(s.LocStock+s.RStock),inv.AvgVal),0) as UnitValue " _
                & " from inv_in inv " _
                & " left join inv_ty cat on inv.CategoryID=cat.CategoryID " _
                & " left join inv_uom um on inv.uomID=um.uomID " _
                & " left join inv_sf s on inv.ItemNumber =s.ItemNumber " & filter _
                & " Group by cat.Category,inv.ItemNumber,inv.ItemDesc, inv.SupplierDesc,inv.AvgVal,um.uomDescription " _
                & " Order by inv.ItemNumber"
            ' This batch runs an UPDATE before its SELECT: every inv_in row with NonStock=1 has
            ' AvgVal set to 0, so running this report writes to the table each time. The UPDATE
            ' yields no result set, so the adapter fills from the SELECT, the list of non-stock
            ' items.
            Case InventoryLists.NonStockItems
                cmdstr = "Update inv_in set AvgVal=0 where NonStock=1 " _
               & " Select isnull(cat.Category,dbo.str_label_gen('NF')) as Category,inv.ItemNumber,inv.ItemDesc as [Description], inv.SupplierDesc as [Description2]," _
               & "isnull(uomDescription,'') as Unit from inv_in inv " _
               & " left join inv_ty cat on inv.CategoryID=cat.CategoryID " _
               & " left join inv_uom um on inv.uomID=um.uomID " _
               & " where inv.NonStock=1 " _
               & " Order by inv.ItemNumber"
            ' Same columns as the non-stock list, limited to items that are both non-stock and
            ' discontinued. A missing category here shows the literal 'n.a.' rather than the
            ' dbo.str_label_gen value the other lists use.
            Case InventoryLists.NonStockDiscontinuedItems
                cmdstr = " Select isnull(cat.Category,'n.a.') as Category,inv.ItemNumber,inv.ItemDesc as [Description], inv.SupplierDesc as [Description2]," _
               & "isnull(uomDescription,'') as Unit from inv_in inv " _
               & " left join inv_ty cat on inv.CategoryID=cat.CategoryID " _
               & " left join inv_uom um on inv.uomID=um.uomID " _
               & " where inv.NonStock=1 and inv.Discontinued=1 " _
               & " Order by inv.ItemNumber"
            ' Keeps only items with EAN above zero, so items whose EAN is 0 or NULL are left out.
            ' EAN comes back under the column name BarCode.
            Case InventoryLists.BarCodeNos
                cmdstr = " Select isnull(cat.Category,dbo.str_label_gen('NF')) as Category,inv.ItemNumber,inv.ItemDesc as [Description], inv.SupplierDesc as [Description2],inv.EAN as BarCode," _
              & "isnull(uomDescription,'') as Unit " _
              & " from inv_in inv " _
              & " left join inv_ty cat on inv.CategoryID=cat.CategoryID " _
              & " left join inv_uom um on inv.uomID=um.uomID " _
              & " where inv.EAN>0 " _
              & " Order by inv.ItemNumber"
            ' Keeps items that have no ar_lns row with DateCompleted after @tillDate. The subquery
            ' is correlated on ItemNumber, so it checks only the current item's lines. An item
            ' whose lines all completed on or before @tillDate, or that has no lines at all, is
            ' listed.
            Case InventoryLists.ZeroActivitySalesPurchasing
                cmdstr = " Select isnull(cat.Category,dbo.str_label_gen('NF')) as Category,inv.ItemNumber,inv.ItemDesc as [Description], inv.SupplierDesc as [Description2]," _
               & "isnull(uomDescription,'') as Unit from inv_in inv " _
               & " left join inv_ty cat on inv.CategoryID=cat.CategoryID " _
               & "  left join inv_uom um on inv.uomID=um.uomID " _
               & "  where inv.ItemNumber not in (Select ar.ItemNumber from ar_lns ar where ar.DateCompleted>@tillDate and ar.ItemNumber=inv.ItemNumber) " _
               & " Order by inv.ItemNumber"
            ' Same test as the previous list, but only ar_lns rows with OrderSourceID of 200 or
            ' more count as activity. Lines below that value therefore do not keep an item off
            ' this list.
            Case InventoryLists.ZeroActivitySales
                cmdstr = " Select isnull(cat.Category,dbo.str_label_gen('NF')) as Category,inv.ItemNumber,inv.ItemDesc as [Description], inv.SupplierDesc as [Description2]," _
               & "isnull(uomDescription,'') as Unit from inv_in inv " _
               & " left join inv_ty cat on inv.CategoryID=cat.CategoryID " _
               & "  left join inv_uom um on inv.uomID=um.uomID " _
               & "  where inv.ItemNumber not in (Select ar.ItemNumber from ar_lns ar where ar.DateCompleted>@tillDate and ar.ItemNumber=inv.ItemNumber and OrderSourceID>=200) " _
               & " Order by inv.ItemNumber"
            ' The batch declares a local bit @filter set to 1 and compares LotReq to it, so only
            ' items with LotReq set appear. @filter is a server-side variable, not one of the
            ' bound parameters.
            Case InventoryLists.LotNoRequired
                cmdstr = "Declare @filter bit =1  " _
               & " Select isnull(cat.Category,dbo.str_label_gen('NF')) as Category,inv.ItemNumber,inv.ItemDesc as [Description], inv.SupplierDesc as [Description2]," _
               & "isnull(uomDescription,'') as Unit from inv_in inv " _
               & " left join inv_ty cat on inv.CategoryID=cat.CategoryID " _
               & "  left join inv_uom um on inv.uomID=um.uomID " _
               & "  where inv.LotReq=@filter " _
               & " Order by inv.ItemNumber"
            ' Same pattern as the lot list, testing SerReq instead of LotReq.
            Case InventoryLists.SerialNoRequired
                cmdstr = "Declare @filter bit =1  " _
               & " Select isnull(cat.Category,dbo.str_label_gen('NF')) as Category,inv.ItemNumber,inv.ItemDesc as [Description], inv.SupplierDesc as [Description2]," _
               & "isnull(uomDescription,'') as Unit from inv_in inv " _
               & " left join inv_ty cat on inv.CategoryID=cat.CategoryID " _
               & "  left join inv_uom um on inv.uomID=um.uomID " _
               & "  where inv.SerReq=@filter " _
               & " Order by inv.ItemNumber"
            ' BETWEEN includes both bounds and compares against the full DateTime2 value. A
            ' tillDate at midnight therefore covers only the first instant of its day. Rows are
            ' ordered by DateRaised rather than by item number.
            Case InventoryLists.DateCreated
                cmdstr = "Select inv.DateRaised as [Date], isnull(cat.Category,dbo.str_label_gen('NF')) as Category,inv.ItemNumber,inv.ItemDesc as [Description], inv.SupplierDesc as [Description2]," _
               & "isnull(uomDescription,'') as Unit from inv_in inv " _
               & " left join inv_ty cat on inv.CategoryID=cat.CategoryID " _
               & "  left join inv_uom um on inv.uomID=um.uomID " _
               & "  where inv.DateRaised between @fromDate and @tillDate " _
               & " Order by inv.DateRaised"
        End Select
        ' A report value not handled above leaves cmdstr empty. Fill then throws, the catch logs
        ' it, and the empty table is returned.
        Dim cmd As SqlCommand
        Dim da As New SqlDataAdapter
        ' The table is named "nodata" whether or not rows arrive. After a failure the caller
        ' receives this same object with no rows.
        Dim dt As DataTable = New DataTable("nodata")
        Try
            cmd = New SqlCommand(cmdstr, conn)
            cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
            cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
            cmd.CommandType = CommandType.Text
            da.SelectCommand = cmd
            ' Fill opens the closed connection, runs the batch, loads the first result set into dt
            ' under the SELECT's column aliases, and closes the connection again.
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "InvRptDB , Error 1"
            ' The exception is logged with a fixed tag and not rethrown, so a failure reaches the
            ' caller only as an empty table.
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not conn Is Nothing) Then
                ' Close runs on every path; closing a connection that is already closed does
                ' nothing.
                conn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Lists items whose attribute column equals FilterID, with the column chosen by the RptNoDates
    ''' value. The SKU report instead builds a sectioned list of where one unit ID is used. A report
    ''' value matched by none of these branches leaves the filter empty, so the plain query returns
    ''' every item.
    ''' </summary>
    Public Shared Function rptInventoryItemFilterList(ByVal rpt As RptNoDates, ByVal FilterID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmdstr As String = ""
        Dim filter As String = ""
        If rpt = RptNoDates.ItemListforMaterialCode Then
            filter = " where inv.MaterialID=@FilterID"
        ElseIf rpt = RptNoDates.ItemListforBillOfMaterialLevel Then
            filter = " where inv.LevelsID=@FilterID"
        ElseIf rpt = RptNoDates.ItemListforBrandCode Then
            filter = " where inv.brdID=@FilterID"
        ElseIf rpt = RptNoDates.ItemListforSizeCode Then
            filter = " where inv.sizeID=@FilterID"
        ElseIf rpt = RptNoDates.ItemListforColourCode Then
            filter = " where inv.clrID=@FilterID"
        ElseIf rpt = RptNoDates.ItemListforSKUCode Then
            filter = " where inv.uomID=@FilterID"
        End If
        ' The left join to inv_uom keeps items whose unit is missing and shows the
        ' dbo.str_label_gen('NF') value as Unit. The filter fragment sits between the join and
        ' ORDER BY.
        cmdstr = " Select inv.ItemNumber,inv.ItemDesc as [Description], isnull(um.uomDescription,dbo.str_label_gen('NF')) as Unit " _
               & " from inv_in inv " _
               & " left join inv_uom um on inv.uomID=um.uomID " & filter _
               & " Order by inv.ItemNumber"
        ' For the SKU report, the plain query is replaced by a batch that fills a table variable
        ' in sections, each limited to rows whose uomID equals @FilterID. The sections are inv_in
        ' under 'Inventory SKU', then pro_cur, oe_lns, inv_sp, su_con and cu_con under the
        ' headings written in the text.
        If rpt = RptNoDates.ItemListforSKUCode Then
            ' Tag marks row state: 1 for the current section's separator and heading, 2 for its
            ' item rows, and 3 for finished rows. After each section, if no Tag 2 rows exist, the
            ' Tag 1 rows are deleted, then everything is set to 3, so an empty section leaves no
            ' heading. Example: two inv_in items, no pro_cur rows and one oe_lns item give
            ' 'Inventory SKU', two items, a separator, 'Sales Orders' and one item. Only
            ' ItemNumber and the description reach the result.
            cmdstr = "  Declare @temp table (Tag tinyint, ItemNumber varchar(50), ItemDescription nvarchar(75) ) " _
                   & "Insert @temp(Tag,ItemNumber,ItemDescription) " _
                   & " Values(1,'Inventory SKU','') " _
                   & " Insert @temp(Tag,ItemNumber,ItemDescription) " _
                   & " Select 2,inv.ItemNumber,inv.ItemDesc " _
                   & " from inv_in inv " _
                   & " where inv.uomID=@FilterID " _
                   & " Order by inv.ItemNumber " _
                   & " If ((Select Count(Tag) from @temp where tag=2)=0) " _
                   & "Begin " _
                   & "Delete @temp where Tag=1  " _
                   & " End " _
                   & " update @temp set Tag=3 " _
                   & " Insert @temp(Tag,ItemNumber,ItemDescription) " _
                   & " Values(1,'_________','_________') " _
                   & " Insert @temp(Tag,ItemNumber,ItemDescription) " _
                   & " Values(1,'Back Orders ','') " _
                   & " Insert @temp(Tag,ItemNumber,ItemDescription) " _
                   & " Select 2,m.ItemNumber,inv.ItemDesc " _
                   & " from  pro_cur m " _
                   & " join inv_in inv on m.ItemNumber=inv.ItemNumber " _
                   & " where m.uomID=@FilterID " _
                   & " group by m.ItemNumber,inv.ItemDesc " _
                   & " If ((Select Count(Tag) from @temp where tag=2)=0) " _
                   & "Begin " _
                   & "Delete @temp where Tag=1  " _
                   & " End " _
                   & " update @temp set Tag=3 " _
                   & " Insert @temp(Tag,ItemNumber,ItemDescription) " _
                   & " Values(1,'_________','_________') " _
                   & " Insert @temp(Tag,ItemNumber,ItemDescription) " _
                   & " Values(1,'Sales Orders ','') " _
                   & " Insert @temp(Tag,ItemNumber,ItemDescription) " _
                   & " Select 2,m.ItemNumber,inv.ItemDesc " _
                   & " from  oe_lns m " _
                   & " join inv_in inv on m.ItemNumber=inv.ItemNumber " _
                   & " where m.uomID=@FilterID " _
                   & " group by m.ItemNumber,inv.ItemDesc " _
                   & " If ((Select Count(Tag) from @temp where tag=2)=0) " _
                   & "Begin " _
                   & "Delete @temp where Tag=1  " _
                   & " End " _
                   & " update @temp set Tag=3 " _
                   & " Insert @temp(Tag,ItemNumber,ItemDescription) " _
                   & " Values(1,'_________','_________') " _
                   & " Insert @temp(Tag,ItemNumber,ItemDescription) " _
                   & " Values(1,'Sale Prices ','') " _
                   & " Insert @temp(Tag,ItemNumber,ItemDescription) " _
                   & " Select 2,m.ItemNumber,inv.ItemDesc " _
                   & " from  inv_sp m " _
                   & " join inv_in inv on m.ItemNumber=inv.ItemNumber " _
                   & " where m.uomID=@FilterID " _
                   & " Order by m.ItemNumber " _
                   & " If ((Select Count(Tag) from @temp where tag=2)=0) " _
                   & "Begin " _
                   & "Delete @temp where Tag=1  " _
                   & " End " _
                   & " update @temp set Tag=3 " _
                   & " Insert @temp(Tag,ItemNumber,ItemDescription) " _
                   & " Values(1,'_________','_________') " _
                   & " Insert @temp(Tag,ItemNumber,ItemDescription) " _
                   & " Values(1,'Purchase Contracts ','') " _
                   & " Insert @temp(Tag,ItemNumber,ItemDescription) " _
                   & " Select 2,m.ItemNumber,inv.ItemDesc " _
                   & " from  su_con m " _
                   & " join inv_in inv on m.ItemNumber=inv.ItemNumber " _
                   & " where m.uomID=@FilterID " _
                   & " Order by m.ItemNumber " _
                   & " If ((Select Count(Tag) from @temp where tag=2)=0) " _
                   & "Begin " _
                   & "Delete @temp where Tag=1  " _
                   & " End " _
                   & " update @temp set Tag=3 " _
                   & " Insert @temp(Tag,ItemNumber,ItemDescription) " _
                   & " Values(1,'_________','_________') " _
                   & " Insert @temp(Tag,ItemNumber,ItemDescription) " _
                   & " Values(1,'Sales Contracts ','') " _
                   & " Insert @temp(Tag,ItemNumber,ItemDescription) " _
                   & " Select 2,m.ItemNumber,inv.ItemDesc " _
                   & " from  cu_con m " _
                   & " join inv_in inv on m.ItemNumber=inv.ItemNumber " _
                   & " where m.uomID=@FilterID " _
                   & " Order by m.ItemNumber " _
                   & " If ((Select Count(Tag) from @temp where tag=2)=0) " _
                   & "Begin " _
                   & "Delete @temp where Tag=1  " _
                   & " End " _
                   & " update @temp set Tag=3 " _
                   & " Select ItemNumber, ItemDescription as [Description] from @temp"
        End If
        Dim cmd As SqlCommand
        Dim da As New SqlDataAdapter
        Dim dt As DataTable = New DataTable("nodata")
        Try
            cmd = New SqlCommand(cmdstr, conn)
            ' @FilterID is the only parameter, and both the plain query and the SKU batch use it.
            ' It is bound as int.
            cmd.Parameters.Add("@FilterID", SqlDbType.Int, 50).Value = FilterID

            cmd.CommandType = CommandType.Text
            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "InvRptDB , Error 1.5"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not conn Is Nothing) Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Runs one of three stored procedures chosen by valMethod, matched against "lifo", "fifo" and
    ''' "avg". Any other text leaves the command empty, so Fill fails, the error is logged, and an
    ''' empty table is returned. The result columns are whatever the chosen procedure returns.
    ''' </summary>
    Public Shared Function loadVal(ByVal filterBy As String, ByVal valMethod As String, ByVal fromDate As Date, ByVal tillDate As Date, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmdstr As String = ""
        If valMethod = "lifo" Then
            cmdstr = "inv_rpt_li"
        ElseIf valMethod = "fifo" Then
            cmdstr = "inv_rpt_fi"
        ElseIf valMethod = "avg" Then
            cmdstr = "inv_rpt_av"
        End If
        Dim cmd As SqlCommand
        Dim da As New SqlDataAdapter
        Dim dt As DataTable = New DataTable("nodata")
        Try
            cmd = New SqlCommand(cmdstr, conn)
            ' filterBy is declared as varchar(50), and both dates are passed as DateTime2 by the
            ' names the procedures expect.
            cmd.Parameters.Add("@filterBy", SqlDbType.VarChar, 50).Value = filterBy
            cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
            cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
            ' StoredProcedure makes the command text a procedure name and passes each parameter by
            ' name, so the names above must match the procedure's parameter names.
            cmd.CommandType = CommandType.StoredProcedure
            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "InvRptDB , Error 2"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not conn Is Nothing) Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Totals quantity per item over a date range. "sales" sums Disp from ar_oe_lns by DateShipped,
    ''' and "prod" counts JobNo and sums rec from ar_lns by DateCompleted. Unlike most methods here,
    ''' the query choice sits inside the Try, so an unknown rpttype ends in the same logged failure
    ''' and empty table.
    ''' </summary>
    Public Shared Function loadUsage(ByVal fromDate As Date, ByVal tillDate As Date, ByVal rpttype As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim cmdstr As String = ""
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim dt As DataTable = New DataTable("nodata")
        Try
            If rpttype = "sales" Then
                ' The inner joins to inv_in and inv_ty drop shipped lines whose item or category
                ' has no match, so their quantities are left out of the totals.
                cmdstr = "Select inv.ItemNumber,inv.ItemDesc as [Description],ty.Category,sum(ar.Disp) as Quantity " _
                & " from ar_oe_lns ar " _
                & " join  inv_in inv on ar.ItemNumber=inv.ItemNumber " _
                & " join inv_ty ty on inv.CategoryID=ty.CategoryID " _
                & " where ar.DateShipped Between @fromDate and @tillDate " _
                & " group by inv.ItemNumber,inv.itemDesc,ty.Category"
            ElseIf rpttype = "prod" Then
                cmdstr = "Select inv.ItemNumber,inv.ItemDesc as [Description],count(ar.JobNo) as [Lines],sum(ar.rec) as [Quantity] " _
                & " from ar_lns ar " _
                & " join  inv_in inv on ar.ItemNumber=inv.ItemNumber " _
                & " where ar.DateCompleted Between @fromDate and @tillDate and ar.BuildBuy=0 and ar.StockOrderX=0" _
                & " group by inv.ItemNumber,inv.itemDesc"
            End If
            Dim cmd As SqlCommand
            Dim da As New SqlDataAdapter

            cmd = New SqlCommand(cmdstr, conn)
            cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
            cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
            cmd.CommandType = CommandType.Text
            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "InvRptDB , Error 3"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not conn Is Nothing) Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
    ' Load attriburte ItemNumbers for PricingList
    Public Shared Function loadAttrib(ByVal typeclassmatID As Integer, ByVal TypeClassMat As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim dt As DataTable = New DataTable("nodata")
        Try
            Dim cmd As SqlCommand
            Dim da As New SqlDataAdapter
            ' Passes the ID and its kind straight to inv_rpt_attrib. The procedure alone decides
            ' which rows and columns come back.
            cmd = New SqlCommand("inv_rpt_attrib", conn)
            cmd.Parameters.Add("@typeclassmatID", SqlDbType.Int, 50).Value = typeclassmatID
            cmd.Parameters.Add("@TypeClassMat", SqlDbType.VarChar, 50).Value = TypeClassMat
            cmd.CommandType = CommandType.StoredProcedure
            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "InvRptDB , Error 4"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not conn Is Nothing) Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' With rptType 1, the bill join becomes a left join, so every item at the level appears, with
    ''' Level1Items 0 when it has no bm_prs rows, because COUNT skips the NULL ChildItem. Any other
    ''' value keeps the inner join and lists only items that have bill rows. Level1Items counts that
    ''' item's bm_prs rows with a ChildItem.
    ''' </summary>
    Public Shared Function assyNos(ByVal rptType As Integer, ByVal LevelsID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim joinString = " join bm_prs bm on i.ItemNumber = bm.ItemNumber "
        If rptType = 1 Then
            joinString = " left join bm_prs bm on i.ItemNumber = bm.ItemNumber  "
        End If
        ' The inner join to inv_bb drops items whose BuildBuy has no inv_bb match. Grouping by
        ' item, description, BuildBuy label and unit gives one row per item.
        Dim cmdstr As String = " Select i.ItemNumber, i.ItemDesc as [Description], bb.BuildBuy,isnull(uom.uomDescription,'') as Unit,isnull(count(bm.ChildItem),0) as [Level1Items] " _
                               & " from inv_in i " _
                               & joinString _
                               & " join inv_bb bb on i.BuildBuy = bb.BuildBuyID " _
                               & " left join inv_uom uom on i.uomID=uom.uomID " _
                               & " where i.LevelsID=@LevelsID " _
                               & " Group by i.ItemNumber, i.ItemDesc, bb.BuildBuy,uom.uomDescription order by i.ItemNumber"



        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim dt As DataTable = New DataTable("nodata")
        Try
            Dim cmd As SqlCommand
            Dim da As New SqlDataAdapter
            cmd = New SqlCommand(cmdstr, conn)
            ' LevelsID is sent as tinyint, so it must lie between 0 and 255 for the command to
            ' run.
            cmd.Parameters.Add("@LevelsID", SqlDbType.TinyInt, 50).Value = LevelsID
            cmd.CommandType = CommandType.Text
            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "InvRptDB , Error 5"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not conn Is Nothing) Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Reports stock movements from ar_inv_mov between two dates, either as one total row per item
    ''' or, when isSummary is False, as each movement. A TransactionTypeID of 0 or less adds no type
    ''' filter; a value above 0 keeps only that type.
    ''' </summary>
    Public Shared Function loadDebitCreditSummary(ByVal fromDate As Date, ByVal tillDate As Date, ByVal isSummary As Boolean, ByVal TransactionTypeID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim filter As String = ""
        If TransactionTypeID = 0 Then
            filter = ""
        ElseIf TransactionTypeID > 0 Then
            filter = " and mov.TypeID=@TransactionTypeID "
        End If

        ' A negative Qty counts as a debit and a positive one as a credit, each summed as a
        ' positive number. Moves of -5, +3 and -2 give Debits 7 and Credits 3, and a zero quantity
        ' adds to neither. The left join keeps moves whose item is missing from inv_in and labels
        ' them with the dbo.str_label_gen value.
        Dim cmdstr As String = "Select mov.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description], " _
            & "Debits=sum(case when mov.Qty <0 then abs(mov.Qty) else 0  end), " _
            & "Credits =sum(case when mov.Qty >0 then mov.Qty else 0 end) " _
            & " from ar_inv_mov mov " _
            & " left join  inv_in inv on mov.ItemNumber=inv.ItemNumber " _
            & " where mov.DateLogged Between @fromDate and @tillDate " & filter _
            & " group by mov.ItemNumber,inv.itemDesc "

        ' Detail mode replaces the summary text entirely but reuses the same date range and type
        ' filter. DateLogged is converted to datetime2(1), which keeps one fractional digit of
        ' seconds, and rows come out in DateLogged order.
        If isSummary = False Then
            cmdstr = "Select convert(datetime2(1),mov.DateLogged) as [Date],isnull(ty.TransactionType,dbo.str_label_gen('NF')) as [Type], mov.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description], mov.Qty as Quantity,mov.Reference,mov.KeyID,mov.TypeID " _
                    & " from ar_inv_mov mov " _
                    & " left join  inv_in inv on mov.ItemNumber=inv.ItemNumber " _
                    & " left join  inv_trn_ty ty on mov.TypeID=ty.TransactionTypeID " _
                    & " where mov.DateLogged Between @fromDate and @tillDate " & filter _
                    & " Order by mov.DateLogged "
        End If

        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim dt As DataTable = New DataTable("nodata")
        Try
            Dim cmd As SqlCommand
            Dim da As New SqlDataAdapter
            cmd = New SqlCommand(cmdstr, conn)
            cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
            cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
            ' The type is bound as tinyint even when no filter was added; in that case the query
            ' text simply does not reference it.
            cmd.Parameters.Add("@TransactionTypeID", SqlDbType.TinyInt, 50).Value = TransactionTypeID
            cmd.CommandType = CommandType.Text
            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "InvRptDB , Error 7"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not conn Is Nothing) Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Lists each movement with its warehouse and location, optionally narrowed to one item and one
    ''' transaction type. An empty ItemNo, or Nothing, which VB compares equal to "", adds no item
    ''' filter. Rows are ordered by DateLogged, then TransactionID.
    ''' </summary>
    Public Shared Function loadDebitCreditLineItems(ByVal fromDate As Date, ByVal tillDate As Date, ByVal TransactionTypeID As Integer, ByVal ItemNo As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim item As String = ""
        Dim conn As SqlConnection
        Dim cmdstr As String = ""
        Dim filterItem As String = ""
        If ItemNo <> "" Then
            filterItem = " and mov.ItemNumber = @ItemNumber "
        End If
        Dim filterType As String = ""
        If TransactionTypeID = 0 Then
            filterType = ""
        ElseIf TransactionTypeID > 0 Then
            filterType = " and mov.TypeID=@TransactionTypeID "
        End If


        ' Date is converted to varchar(50), so it reaches the table as text, while the ordering on
        ' the server still uses the original DateLogged. Location comes from inv_sf by LocationID,
        ' and the warehouse name from its WarehouseID. Any missing match shows the
        ' dbo.str_label_gen value.
        cmdstr = "Select isnull(ty.TransactionType,dbo.str_label_gen('NF')) as [Type],convert(varchar(50),mov.DateLogged) as [Date],mov.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description]," _
            & "isnull(p.PlantName,dbo.str_label_gen('NF')) as Warehouse,isnull(sf.Location,dbo.str_label_gen('NF')) as Location, mov.Qty as Quantity ,mov.Reference " _
            & " from ar_inv_mov mov " _
            & " left join inv_in inv on mov.ItemNumber=inv.ItemNumber " _
            & " left join inv_trn_ty ty on mov.TypeID=ty.TransactionTypeID " _
            & " left join inv_sf sf on mov.LocationID=sf.LocationID " _
            & " left join plant_description p on sf.WarehouseID=p.PlantID " _
            & " where mov.DateLogged Between @fromDate and @tillDate " & filterItem & filterType _
            & " Order By mov.DateLogged,mov.TransactionID"

        Dim cmd As SqlCommand
        Dim da As New SqlDataAdapter
        Dim dt As DataTable = New DataTable("nodata")
        ' The connection, command and parameters are built before the Try. Only errors raised by
        ' Fill are logged here; anything thrown while building the command goes to the caller.
        conn = New SqlConnection(My.Settings.connectionString)
        cmd = New SqlCommand(cmdstr, conn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        cmd.Parameters.Add("@TransactionTypeID", SqlDbType.TinyInt, 50).Value = TransactionTypeID
        cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNo
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "InvRptDB , Error 8"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not conn Is Nothing) Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Reads ext_inv_mov for one BranchID and date range. "items" gives one row per movement in log
    ''' order, and "count" gives debit and credit totals per item. Any other rpt value leaves the
    ''' command empty, and its Fill error is logged before the empty table is returned.
    ''' </summary>
    Public Shared Function loadTransferLog(ByVal fromDate As Date, ByVal tillDate As Date, ByVal BranchID As Integer, ByVal rpt As String, ByVal debitcredit As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim cmdstr As String = ""
        If rpt = "items" Then
            ' Quantity is shown as an absolute value, so each row's direction does not appear in
            ' this result. The left joins keep movements whose item or location has no match.
            cmdstr = "Select rpt.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as Description, isnull(p.PlantName,dbo.str_label_gen('NF')) as Warehouse,isnull(sf.Location,dbo.str_label_gen('NF')) as Location," _
                   & "abs(rpt.Qty) as Quantity,rpt.UnitValue,rpt.Reference " _
                   & " from ext_inv_mov rpt " _
                   & " left join inv_in inv on rpt.ItemNumber=inv.ItemNumber " _
                   & " left join inv_sf sf on rpt.LocationID=sf.LocationID " _
                   & " left join plant_description p on sf.WarehouseID=p.PlantID " _
                   & " where rpt.DateLogged between @fromDate and @tillDate and BranchID=@BranchID " _
                   & " order by rpt.DateLogged,rpt.TransactionID"
        ElseIf rpt = "count" Then
            ' Uses the same sign rule as the debit and credit summary: -4 and +1 give Debit 4 and
            ' Credit 1. The inner join to inv_in leaves out movements whose item is not in inv_in.
            cmdstr = "Select rpt.ItemNumber,inv.ItemDesc as Description,sum(case when rpt.Qty <0 then abs(rpt.Qty) else 0 end) as Debit,sum(case when rpt.Qty >0 then abs(rpt.Qty) else 0 end) as Credit " _
                   & " from ext_inv_mov rpt " _
                   & " join inv_in inv on rpt.ItemNumber=inv.ItemNumber " _
                   & " where rpt.DateLogged between @fromDate and @tillDate and BranchID=@BranchID " _
                   & " Group By rpt.ItemNumber,inv.ItemDesc " _
                   & " order by rpt.ItemNumber"
        End If

        Dim dt As New DataTable("nodata")
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand(cmdstr, conn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2).Value = tillDate
        cmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = BranchID
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "InvRptDB , Error 9"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not conn Is Nothing) Then
                conn.Close()
            End If
        End Try

        Return dt
    End Function
    Public Shared Function rptItemPrices(ByVal fromDate As Date, ByVal tillDate As Date, ByVal rptType As String, ByVal ItemNo As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim cmdstr As String = ""
        If rptType = "purchaselineprices" Then
            ' Keeps ar_lns rows with BuildBuy below 2 and StockOrderX 0. Source is the inv_bb
            ' label, with '-' and the SupplierID appended when BuildBuy is 1. TurnAround is
            ' DATEDIFF in days from DateRaised to DateCompleted, so a line raised on the 3rd and
            ' completed on the 10th gives 7.
            cmdstr = "Select ar.DateCompleted as [Date],ar.JobNo as [LineNo], ar.Rec as Quantity,ar.UnitPrice, case ar.BuildBuy when 1 then bb.BuildBuy+'-'+convert(varchar(50),ar.SupplierID) else bb.BuildBuy end as Source,ar.ParentItem,st.StatusName as [Status],DateDiff(dd,ar.DateRaised,ar.DateCompleted) as TurnAround,ar.JobNoID " _
                    & " from ar_lns ar " _
                    & " join pro_st st on ar.StatusID=st.StatusID " _
                    & " join inv_bb bb on ar.BuildBuy=bb.BuildBuyID " _
                    & " where ar.DateCompleted between @fromDate and @tillDate and ItemNumber=@ItemNumber and ar.BuildBuy<2 and ar.StockOrderX=0 " _
                    & " order by ar.DateCompleted,ar.TransactionID"
        ElseIf rptType = "soldfromstock" Then
            ' Same columns as the purchase list but without TurnAround, and limited to BuildBuy =
            ' 2. Source therefore never gets the supplier suffix here.
            cmdstr = "Select ar.DateCompleted as [Date],ar.JobNo as [LineNo], ar.Rec as Quantity,ar.UnitPrice, case ar.BuildBuy when 1 then bb.BuildBuy+'-'+convert(varchar(50),ar.SupplierID) else bb.BuildBuy end as Source,ar.ParentItem,st.StatusName as [Status],ar.JobNoID " _
                    & " from ar_lns ar " _
                    & " join pro_st st on ar.StatusID=st.StatusID " _
                    & " join inv_bb bb on ar.BuildBuy=bb.BuildBuyID " _
                    & " where ar.DateCompleted between @fromDate and @tillDate and ItemNumber=@ItemNumber and ar.BuildBuy=2  and ar.StockOrderX=0 " _
                    & " order by ar.DateCompleted,ar.TransactionID"
        ElseIf rptType = "salelineprices" Then
            ' Reads ar_oe_lns by DispDate, showing LineDiscount and the AccountID as CustomerNo.
            ' TurnAround counts days from DateRaised to DispDate.
            cmdstr = "Select ar.DispDate as [Date],ar.WorkOrder as [LineNo], ar.Disp as Quantity,ar.UnitPrice,ar.LineDiscount,ar.AccountID as CustomerNo,st.StatusName as [Status],DateDiff(dd,ar.DateRaised,ar.DispDate) as TurnAround,ar.WorkOrderID " _
                   & " from ar_oe_lns ar " _
                   & " join pro_st st on ar.StatusID=st.StatusID " _
                   & " where ar.DispDate between @fromDate and @tillDate and ItemNumber=@ItemNumber " _
                   & " order by ar.DispDate,ar.TransactionID"
        ElseIf rptType = "orderentry" Then
            ' Merges two tables in a table variable. ar_oe_lns rows put Disp into Gorne with
            ' OrderQty 0, and oe_lns rows put OrderQty in with Gorne 0, so each output row has a
            ' quantity in only one of OnOrder and Shipped. Both sources are matched on DateRaised
            ' in range. ar_oe_lns supplies LineTypeID and oe_lns supplies OrderTypeID to the same
            ' column, which is then labelled from oe_ty.
            cmdstr = "declare @ordersreceived table(DateRaised Datetime2(2),WorkOrder nvarchar(50),LineTypeID int,AccountID int,ContractNo nvarchar(50),OrderQty int,Gorne int,StatusID int,WorkOrderID int) " _
                  & " insert  @ordersreceived(a.DateRaised,a.WorkOrder,LineTypeID,AccountID,ContractNo,OrderQty, Gorne ,StatusID,WorkOrderID) " _
                  & " Select a.DateRaised,a.WorkOrder,a.LineTypeID,a.AccountID,a.ContractNo,0,a.Disp,a.StatusID,a.WorkOrderID " _
                  & " from ar_oe_lns a " _
                  & " where a.DateRaised between @fromDate and @tillDate " _
                  & " and a.ItemNumber=@ItemNumber " _
                  & " insert @ordersreceived(DateRaised,WorkOrder,LineTypeID, AccountID,ContractNo,OrderQty,Gorne,StatusID,WorkOrderID) " _
                  & " Select w.DateRaised,w.WorkOrder,w.OrderTypeID,w.AccountID,w.ContractNo,w.OrderQty,0,w.StatusID,w.WorkOrderID " _
                  & " from oe_lns w " _
                  & " where w.DateRaised between @fromDate and @tillDate " _
                  & " and w.ItemNumber=@ItemNumber " _
                  & " Select t.DateRaised as [Date],t.WorkOrder as [LineNo],t.AccountID as AccountNo,isnull(ty.OrderType,dbo.str_label_gen('NF')) as OrderType,t.ContractNo,t.OrderQty as OnOrder,t.Gorne as Shipped ,isnull(StatusName,dbo.str_label_gen('NF')) as [Status],t.WorkOrderID " _
                  & " from @ordersreceived t  " _
                  & " left join pro_st st on t.StatusID=st.StatusID  " _
                  & " left join oe_ty ty on t.LineTypeID=ty.OrderTypeID  " _
                  & " Order by t.DateRaised"

        End If
        Dim dt As New DataTable("nodata")
        Dim da As New SqlDataAdapter
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand(cmdstr, conn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2).Value = tillDate
        ' @ItemNumber has no declared size, so the provider takes it from the value passed.
        cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar).Value = ItemNo
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "InvRptDB , Error 10"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not conn Is Nothing) Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns a DataSet because the batch holds two SELECTs. Fill loads them as tables named Table
    ''' and Table1: first the header row from inv_var, then the counted lines from ar_inv_var, both
    ''' for one RecordID. A RecordID with no header row still runs the line query and yields an
    ''' empty first table.
    ''' </summary>
    Public Shared Function loadStockTakeVariance(ByVal RecordID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet
        ' System is the quantity before adjustment, Counted minus Adjusted. Counted 10 with Qty +3
        ' gives System 7, and at a UnitValue of 2.5 the Variance is 7.5. The header converts
        ' StatusID to int, so callers read it as an integer.
        Dim cmdstr As String = "Select mov.DateRaised as [DateRaised],mov.RecordName ,st.StatusName as [Status],AdjustValue as VarianceValue,mov.ItemsCount,convert(int,mov.StatusID) as StatusID " _
                & " from inv_var mov " _
                & " left join pro_st st on mov.StatusID=st.StatusID " _
                & " where mov.RecordID=@RecordID " _
                & " Select mov.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description]," _
                & "isnull(p.PlantName,dbo.str_label_gen('NF')) as Warehouse,isnull(sf.Location,dbo.str_label_gen('NF')) as Location, " _
                & "mov.Stock-mov.Qty as System ,mov.Stock as Counted,mov.Qty as Adjusted,mov.Qty*mov.UnitValue as [Variance] " _
                & " from ar_inv_var mov " _
                & " left join inv_in inv on mov.ItemNumber=inv.ItemNumber " _
                & " left join inv_sf sf on mov.LocationID=sf.LocationID " _
                & " left join plant_description p on sf.WarehouseID=p.PlantID " _
                & " where mov.RecordID=@RecordID " _
                & " Order By mov.DateRaised"

        Dim ds As New DataSet()
        Dim da As New SqlDataAdapter
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand(cmdstr, conn)
        cmd.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = RecordID
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim msg As String = "InvRptDB , Error 11"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not conn Is Nothing) Then
                conn.Close()
            End If
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Lists stock-take headers raised in the date range, oldest first. The No column carries
    ''' RecordID, the key loadStockTakeVariance takes to load a single stock take's header and
    ''' lines.
    ''' </summary>
    Public Shared Function loadStockTakes(ByVal fromDate As Date, ByVal tillDate As Date, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim cmdstr As String = "Select mov.RecordID as [No],mov.DateRaised as [Date],mov.RecordName as [StockTake],st.StatusName as [Status],AdjustValue as [Variance],mov.ItemsCount as Items,mov.StatusID " _
                & " from inv_var mov " _
                & " left join pro_st st on mov.StatusID=st.StatusID " _
                & " where mov.DateRaised Between @fromDate and @tillDate " _
                & " Order By mov.DateRaised"
        Dim dt As New DataTable("nodata")
        Dim da As New SqlDataAdapter
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand(cmdstr, conn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "InvRptDB , Error 12"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not conn Is Nothing) Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
End Class
