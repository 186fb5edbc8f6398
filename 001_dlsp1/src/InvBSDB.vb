' Wraps the inventory database behind Shared methods: most open their own SqlConnection from
' My.Settings.connectionString, bind typed parameters, and run either a stored procedure or an
' inline T-SQL batch built from string fragments. Reads return a DataSet with one table per result
' set, or a single DataTable. Writes return a status: 99 means the command completed, 0 means it
' threw, and inserts return the new identity instead. Errors are mostly caught and handed to
' ErrorLog.WriteMsg with a numbered tag, so callers detect failure by a 0 or an empty result
' rather than an exception. No state is kept between calls; private helpers only return SQL text
' that public methods concatenate into their batches, and SerialHeaderUpdate can run inside a
' transaction the caller owns.
Imports System.Data.SqlClient
''' <summary>
''' The class holds no fields and all its members are Shared, so callers use it without creating an
''' instance and no call depends on an earlier one.
''' </summary>
Public Class InvBsDB

    Public Shared Function loadattributesEditable(ByVal Count As Boolean) As DataSet

        Dim con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim ds As DataSet = New DataSet()
        Dim sa As New SqlDataAdapter()
        Dim com As SqlCommand

        com = New SqlCommand("inv_admin_edit_load", con)
        com.Parameters.Add("@Count", SqlDbType.Int, 50).Value = Count
        com.CommandType = CommandType.StoredProcedure

        sa.SelectCommand = com
        Try
            sa.Fill(ds)
        Catch ex As Exception

            ' On failure the error is logged under this tag and the DataSet is returned as Fill
            ' left it, which may hold no tables; callers get no other sign of the failure.
            Dim msg As String = " InvBsDB , Error 1"
            ErrorLog.WriteMsg(msg, ex, False)

        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Loads the result sets of inv_admin_nonedit_load without parameters; like
    ''' loadattributesEditable it relies on Fill to open and close the connection and reports
    ''' failure only through the log and a DataSet that may hold no tables.
    ''' </summary>
    Public Shared Function loadattributesNonEditable() As DataSet

        Dim con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim ds As DataSet = New DataSet()
        Dim sa As New SqlDataAdapter()
        Dim com As SqlCommand

        com = New SqlCommand("inv_admin_nonedit_load", con)

        com.CommandType = CommandType.StoredProcedure

        sa.SelectCommand = com
        Try
            sa.Fill(ds)
        Catch ex As Exception

            Dim msg As String = "InvBsDB , Error 2"
            ErrorLog.WriteMsg(msg, ex, False)

        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Loads the result sets of inv_source_load for one item number into a DataSet.
    ''' </summary>
    Public Shared Function ItemSource(ByVal ItemNo As String, ByVal UserID As Integer, ByVal userS As String) As DataSet

        Dim ds As DataSet = New DataSet()

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Try

            ' Because the connection is opened explicitly here, Fill leaves it open afterwards,
            ' which is why the Finally block must close it; a failed Open is caught by the same
            ' handler and yields the empty DataSet.
            If Con.State <> ConnectionState.Open Then
                Con.Open()
            End If

            Dim sa As New SqlDataAdapter()
            Dim com As SqlCommand = New SqlCommand("inv_source_load", Con)
            ' ItemNo goes in as VarChar(50); a longer value is cut to 50 characters by the
            ' parameter size before it reaches the server.
            com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNo
            com.CommandType = CommandType.StoredProcedure

            sa.SelectCommand = com

            sa.Fill(ds)

        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error 5"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Fills a DataTable rather than a DataSet, so only the first result set of inv_build_m_load is
    ''' kept. The table is named nodata even when rows arrive, and after a logged failure it is
    ''' returned as Fill left it.
    ''' </summary>
    Public Shared Function ItemBuild(ByVal ItemNo As String, ByVal UserID As Integer, ByVal userS As String) As DataTable

        Dim dt As DataTable = New DataTable("nodata")

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Try

            If Con.State <> ConnectionState.Open Then
                Con.Open()
            End If

            Dim sa As New SqlDataAdapter()
            Dim com As SqlCommand = New SqlCommand("inv_build_m_load", Con)
            com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNo
            com.CommandType = CommandType.StoredProcedure

            sa.SelectCommand = com

            sa.Fill(dt)

        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error 6"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Writes the item's editable fields through inv_details_update in a single call and returns 99
    ''' when it completes or 0 when execution throws; the affected row count is not inspected, so an
    ''' unmatched ItemNo still yields 99 unless the procedure raises an error.
    ''' </summary>
    Public Shared Function DetailsUpdate(ByVal ItemNo As String, ByVal Weight As Decimal, ByVal GrossWeight As Decimal _
                                         , ByVal ReOrderLevel As Integer _
                                         , ByVal ReOrderQty As Integer, ByVal BaseUnitID As Integer, ByVal NonStock As Boolean _
                                         , ByVal Itemdesc As String, ByVal SupplierDesc As String, ByVal BuildBuy As Integer _
                                         , ByVal LevelsID As Integer, ByVal ItemTypeID As Integer, ByVal ItemMaterialID As Integer _
                                         , ByVal SizeL As Decimal, ByVal SizeW As Decimal, ByVal SizeH As Decimal, ByVal EAN As String, ByVal clrID As Integer _
                                         , ByVal sizeID As Integer, ByVal brdID As Integer, ByVal LotReq As Boolean, ByVal SerReq As Boolean) As Integer
        Dim result As Integer = 99
        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim com As SqlCommand

        com = New SqlCommand("inv_details_update", Con)
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNo
        ' The size argument has no effect on Decimal, Int, Bit and the other fixed-length types
        ' used here; it only limits string and binary values.
        com.Parameters.Add("@Weight", SqlDbType.Decimal, 50).Value = Weight
        com.Parameters.Add("@GrossWeight", SqlDbType.Decimal, 50).Value = GrossWeight
        com.Parameters.Add("@ReOrderLevel", SqlDbType.Int, 50).Value = ReOrderLevel
        com.Parameters.Add("@ReOrderQty", SqlDbType.Int, 50).Value = ReOrderQty
        com.Parameters.Add("@BaseUnit", SqlDbType.Int, 50).Value = BaseUnitID
        com.Parameters.Add("@NonStock", SqlDbType.Bit, 50).Value = NonStock
        ' Descriptions longer than 75 characters are cut by the parameter size before they reach
        ' the procedure.
        com.Parameters.Add("@ItemDesc", SqlDbType.NVarChar, 75).Value = Itemdesc
        com.Parameters.Add("@SupplierDesc", SqlDbType.NVarChar, 75).Value = SupplierDesc
        ' BuildBuy and LevelsID travel as TinyInt, so the Integer arguments must lie between 0 and
        ' 255; a value outside that range fails when the command runs and the method returns 0.
        com.Parameters.Add("@BuildBuy", SqlDbType.TinyInt, 10).Value = BuildBuy
        com.Parameters.Add("@LevelsID", SqlDbType.TinyInt, 50).Value = LevelsID
        com.Parameters.Add("@ItemTypeID", SqlDbType.Int, 50).Value = ItemTypeID
        com.Parameters.Add("@ItemMaterialID", SqlDbType.Int, 50).Value = ItemMaterialID
        com.Parameters.Add("@SizeL", SqlDbType.Decimal, 50).Value = SizeL
        com.Parameters.Add("@SizeW", SqlDbType.Decimal, 50).Value = SizeW
        com.Parameters.Add("@SizeH", SqlDbType.Decimal, 50).Value = SizeH
        ' EAN is a String bound to a BigInt parameter and is converted when the command executes,
        ' so text that is not a whole number in the Int64 range makes ExecuteNonQuery throw and
        ' the method return 0.
        com.Parameters.Add("@EAN", SqlDbType.BigInt, 50).Value = EAN
        com.Parameters.Add("@ClrID", SqlDbType.Int, 50).Value = clrID
        com.Parameters.Add("@SizeID", SqlDbType.Int, 50).Value = sizeID
        com.Parameters.Add("@brdID", SqlDbType.Int, 50).Value = brdID
        com.Parameters.Add("@LotReq", SqlDbType.Bit, 50).Value = LotReq
        com.Parameters.Add("@SerReq", SqlDbType.Bit, 50).Value = SerReq


        com.CommandType = CommandType.StoredProcedure


        ' Open sits outside the Try, so a connection failure reaches the caller as an exception
        ' instead of the 0 status.
        If Con.State <> ConnectionState.Open Then
            Con.Open()
        End If

        Try

            com.ExecuteNonQuery()

        Catch ex As Exception
            result = 0
            Dim msg As String = "InvBsDB, Error 7"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Updates four sourcing columns of the inv_in row for ItemNo with an inline statement; 99 is
    ''' returned whenever the statement runs, even if no row matched, and 0 when it throws.
    ''' </summary>
    Public Shared Function SourceDetailsUpdate(ByVal ItemNo As String, ByVal LeadTime As Integer, ByVal ResetCosts As Integer _
                                               , ByVal Discontinued As Boolean, ByVal Manufacturer As String _
                                               , ByVal UserID As Integer, ByVal userS As String) As Integer

        Dim result As Integer = 99

        ' ResetCosts is stored as given in ReSetCostsOnOrderComp and Discontinued as a bit; a
        ' Manufacturer longer than 50 characters is cut by the parameter size.
        Dim query As String = "Update inv_in Set DefaultLeadTime=@LeadTime,ReSetCostsOnOrderComp=@ResetCosts,Discontinued=@Discontinued,Manufacturer=@Manufacturer   where ItemNumber =@ItemNumber "

        Dim con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim com As SqlCommand
        com = New SqlCommand(query, con)
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNo
        com.Parameters.Add("@LeadTime", SqlDbType.Int, 50).Value = LeadTime
        com.Parameters.Add("@ResetCosts", SqlDbType.Int, 50).Value = ResetCosts
        com.Parameters.Add("@Discontinued", SqlDbType.Bit, 1).Value = Discontinued
        com.Parameters.Add("@Manufacturer", SqlDbType.NVarChar, 50).Value = Manufacturer

        com.CommandType = CommandType.Text

        Try
            If con.State <> ConnectionState.Open Then
                con.Open()
            End If
            com.ExecuteNonQuery()
        Catch ex As Exception
            result = 0
            Dim msg As String = "InvBsDB, Error 8"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If con IsNot Nothing Then
                con.Close()
            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Upserts the build-instruction row of inv_prod for ItemNo in one batch, stamping LastUpdated
    ''' with the server's getdate() whether it updates or inserts; returns 99 on completion and 0
    ''' when the batch throws.
    ''' </summary>
    Public Shared Function BuildDetailsUpdate(ByVal ItemNo As String, ByVal ProcessID As String _
                                              , ByVal BuildDetails As String, ByVal BuildDetailsRevisionNo As String _
                                              , ByVal UserID As Integer, ByVal userS As String) As Integer

        Dim result As Integer = 99

        Dim query As String


        ' The Return inside the Begin block ends the batch after the update, so the trailing
        ' Insert is reached only when no inv_prod row has this ItemNumber; without the Return an
        ' existing item would also be inserted.
        query = "If exists( Select ItemNumber from inv_prod where ItemNumber=@ItemNumber)  " _
               & "Begin  Update inv_prod Set BuildInstr=@BuildDetails,RevisionNo=@RevisionNo, LastUpdated=getdate()" _
               & ",ProcessID=@ProcessID where ItemNumber =@ItemNumber Return End  Insert" _
               & "  inv_prod(ItemNumber,BuildInstr,RevisionNo,LastUpdated,ProcessID ) " _
               & " Values (@ItemNumber,@BuildDetails,@RevisionNo,getdate(),@ProcessID) "

        Dim con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim com As SqlCommand
        com = New SqlCommand(query, con)
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNo
        com.Parameters.Add("@ProcessID", SqlDbType.NVarChar, 50).Value = ProcessID
        ' BuildDetails is bound as NVarChar(4000), so text beyond 4000 characters is cut off by
        ' the parameter before it is stored.
        com.Parameters.Add("@BuildDetails", SqlDbType.NVarChar, 4000).Value = BuildDetails
        com.Parameters.Add("@RevisionNo", SqlDbType.NVarChar, 50).Value = BuildDetailsRevisionNo

        com.CommandType = CommandType.Text

        Try
            If con.State <> ConnectionState.Open Then
                con.Open()
            End If
            com.ExecuteNonQuery()
        Catch ex As Exception
            result = 0
            Dim msg As String = "InvBsDB, Error 8.1"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If con IsNot Nothing Then
                con.Close()
            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns the result sets of one of two procedures for an item and date range:
    ''' inv_order_details2 when SaleOrders is True, otherwise inv_order_details. Both receive the
    ''' same three parameters, so either procedure must accept those names.
    ''' </summary>
    Public Shared Function ViewOrders(ByVal fromDate As Date, ByVal tillDate As Date, ByVal ItemNo As String, ByVal SaleOrders As Boolean, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim SQLc As String


        SQLc = "inv_order_details"
        If SaleOrders = True Then SQLc = "inv_order_details2"

        Dim con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim sa As New SqlDataAdapter()
        Dim com As SqlCommand = New SqlCommand(SQLc, con)
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNo
        ' DateTime2 carries the full range of the .NET Date, including dates before 1753 that the
        ' older DateTime type would reject.
        com.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        com.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate

        com.CommandType = CommandType.StoredProcedure
        sa.SelectCommand = com

        Dim ds As DataSet = New DataSet

        Try

            sa.Fill(ds)

        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error 9"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If con IsNot Nothing Then
                con.Close()
            End If

        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Returns up to ten items as a list starting at the position given by ItemString in the chosen
    ''' sort column. PrimarySearch picks the filter, and AttributeID either picks the text column
    ''' (PrimarySearch 0) or supplies the value a column must equal (PrimarySearch 1 to 5).
    ''' </summary>
    Public Shared Function ItemSearch(ByVal AttributeID As Integer, ByVal ItemString As String, ByVal PrimarySearch As Integer _
                                 , ByVal getNextset As Boolean, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim sa As New SqlDataAdapter()
        Dim sql As String
        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        ' The % is appended before any branch runs, and the clauses below compare with >= rather
        ' than LIKE, so it is compared as an ordinary character; for input AB the bound becomes
        ' AB% and rows start at the first value that sorts at or after it.
        ItemString = ItemString & "%"

        Dim SrchString As String = ""
        Dim orderby As String = " order by inv.ItemNumber"

        ' PrimarySearch 0 searches a text column chosen by AttributeID: 0 item number, 1 ItemDesc,
        ' 2 SupplierDesc, each ordered by that same column so the >= bound and Top 10 walk one
        ' sequence. Another AttributeID leaves no WHERE, giving the first ten items by number.
        If PrimarySearch = 0 Then
            If AttributeID = 0 Then
                SrchString = " where inv.itemNumber >= @ItemNumberString "
            ElseIf AttributeID = 1 Then
                SrchString = " where inv.ItemDesc  >=  @NVarcharString "
                orderby = " order by inv.ItemDesc"
            ElseIf AttributeID = 2 Then
                SrchString = " where inv.SupplierDesc  >=  @NVarcharString  "
                orderby = " order by inv.SupplierDesc"
            End If
        ElseIf PrimarySearch = 1 Then
            SrchString = " where inv.itemNumber >= @ItemNumberString and inv.CategoryID =@AttributeID  "
        ElseIf PrimarySearch = 2 Then
            SrchString = " where inv.itemNumber >= @ItemNumberString and inv.MaterialID =@AttributeID  "
        ElseIf PrimarySearch = 3 Then
            SrchString = " where inv.itemNumber >= @ItemNumberString and inv.LevelsID =@AttributeID  "
        ElseIf PrimarySearch = 4 Then
            SrchString = " where inv.itemNumber >= @ItemNumberString and " _
                 & " inv.BuildBuy =@AttributeID   "

        ElseIf PrimarySearch = 5 Then
            SrchString = " where inv.itemNumber >= @ItemNumberString and " _
                & " inv.NonStock =@AttributeID  "

        ElseIf PrimarySearch = 6 Then
            ' PrimarySearch 6 ignores ItemString and AttributeID and returns the first ten
            ' discontinued items by number; a PrimarySearch outside 0 to 6 leaves SrchString empty
            ' and applies no filter.
            SrchString = " where inv.Discontinued=1 "
        End If

        ' Top 10 caps the list; the left join keeps items without a unit of measure, whose Unit
        ' then comes from dbo.str_label_gen('NF').
        sql = "Select Top 10 inv.ItemNumber,Inv.ItemDesc as Description,inv.SupplierDesc as Description2,isnull(uom.uomDescription,dbo.str_label_gen('NF')) as Unit,inv.Discontinued " _
                        & " from inv_in inv left join inv_uom uom on inv.uomID=uom.uomID" _
                        & SrchString _
                        & orderby

        ' All three parameters are bound whatever branch ran; one the text does not mention is
        ' sent and ignored by the server, so the branches need no parameter setup of their own.
        ' ItemString goes as VarChar(50) and NVarChar(75), so a longer search text is cut to those
        ' lengths.
        Dim com As SqlCommand = New SqlCommand(sql, Con)

        'Apply to both
        com.Parameters.Add("@AttributeID", SqlDbType.Int, 50).Value = AttributeID

        'Apply to item number
        com.Parameters.Add("@ItemNumberString", SqlDbType.VarChar, 50).Value = ItemString

        'Apply to Itemdescriptions /long searches
        com.Parameters.Add("@NVarcharString", SqlDbType.NVarChar, 75).Value = ItemString

        com.CommandType = CommandType.Text
        sa.SelectCommand = com

        Dim data As DataTable = New DataTable("nodata")
        Try

            sa.Fill(data)

            ' With getNextset the first row is removed when its ItemNumber equals ItemString as
            ' modified above. Delete only marks the row; AcceptChanges takes it out of Rows, so
            ' callers then see nine or fewer rows.
            If getNextset = True AndAlso data.Rows.Count > 0 Then
                If data.Rows(0).Item("ItemNumber") = ItemString Then
                    data.Rows(0).Delete()
                    data.AcceptChanges()
                End If
            End If

        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error 10"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try
        'Return items
        Return data

    End Function

    ''' <summary>
    ''' Removes an item together with the rows keyed to it in the other tables named in the batch,
    ''' deleting inv_in last; returns 99 when the batch runs and 0 when it throws.
    ''' </summary>
    Public Shared Function deleteItem(ByVal ItemNo As String, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim result As Integer = 99

        ' NonStock is read before inv_in is touched, so ar_inv_avg rows go only for items flagged
        ' NonStock=1; for an unknown ItemNo the variable stays NULL, that delete is skipped and
        ' the rest match nothing. bm_prs loses rows where the item is parent or ChildItem. No
        ' transaction wraps the batch, so statements completed before a failing one are not
        ' undone.
        Dim query As String = "Declare @NonStock bit" _
                              & " set @NonStock=(Select NonStock from inv_in where ItemNumber=@ItemNumber) " _
                              & " If (@NonStock=1 ) Begin Delete ar_inv_avg where ItemNumber=@ItemNumber End " _
                              & " Delete bm_prs Where ItemNumber = @ItemNumber or ChildItem=@ItemNumber delete oe_quo_ln where ItemNumber = @ItemNumber " _
                              & " delete pro_cur where ItemNumber = @ItemNumber " _
                              & " Delete oe_lns where ItemNumber = @ItemNumber Delete inv_prod where ItemNumber = @ItemNumber Delete cu_con where ItemNumber = @ItemNumber" _
                              & " Delete inv_sim where ItemNumber = @ItemNumber " _
                              & " Delete inv_item_tx where ItemNumber = @ItemNumber " _
                              & " Delete inv_sf where ItemNumber = @ItemNumber" _
                              & " Delete su_con where ItemNumber = @ItemNumber Delete inv_image Where ItemNumber = @ItemNumber Delete inv_spec Where ItemNumber = @ItemNumber Delete sh_pk Where ItemNumber = @ItemNumber Delete inv_in Where ItemNumber = @ItemNumber"
        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim com As SqlCommand = New SqlCommand(query, Con)
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNo

        com.CommandType = CommandType.Text


        Try

            ' Open is inside the Try here, so a connection failure returns 0 rather than throwing.
            Con.Open()
            com.ExecuteNonQuery()
        Catch ex As Exception
            result = 0
            Dim msg As String = "InvBsDB, Error 12"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Lists the items linked to ItemNumber through inv_sim in either direction, with description,
    ''' colour, material, size, brand and stock, as one result table ordered by item number.
    ''' </summary>
    Public Shared Function loadSimilarLinked(ByVal ItemNumber As String, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim ds As DataSet = New DataSet

        Dim sa As New SqlDataAdapter()

        ' @temp gathers links from both columns of inv_sim; the Delete then drops the seed row and
        ' any self-link, so the item never lists itself. A pair stored as both (A,B) and (B,A)
        ' puts B into @temp twice, and it is listed twice. Inner joins to inv_in and inv_mat drop
        ' linked items lacking those rows, while colour, size and brand fall back when missing.
        ' Stock sums LocStock+RStock over the item's inv_sf rows, 0 when it has none.
        Dim SQL As String = " declare @temp table(ItemNumber varchar(50)) " _
                            & " insert @temp(ItemNumber)  Values(@ItemNumber) " _
                            & " insert @temp(ItemNumber)  Select sim.ItemNumber2  " _
                               & " from inv_sim sim " _
                               & " where sim.ItemNumber = @ItemNumber " _
                            & " insert @temp(ItemNumber)  Select sim.ItemNumber  " _
                               & " from inv_sim sim " _
                               & " where sim.ItemNumber2 = @ItemNumber " _
                            & " Delete @temp where ItemNumber=@ItemNumber " _
                            & " Select sim.ItemNumber, " _
                               & " isnull(i.ItemDesc,dbo.str_label_gen('NF')) as [Description],isnull(clr.Code,'#FFFFFF') as Code,isnull(clr.CodeName,dbo.str_label_gen('NF')) as [Color],mat.Material,isnull(sz.CodeName,dbo.str_label_gen('NF')) as [Size],isnull(brd.CodeName,dbo.str_label_gen('NF')) as [Brand],isnull((Select sum(sf.LocStock+sf.RStock) from inv_sf sf where sf.ItemNumber=sim.ItemNumber),0) as Stock  " _
                               & " from @temp sim " _
                            & " Join inv_in i on sim.ItemNumber = i.ItemNumber  join inv_mat mat on i.MaterialID=mat.MaterialID " _
                            & " left join inv_clr clr on i.clrID=clr.CodeID " _
                            & " left join inv_sz sz on i.SizeID=sz.CodeID " _
                            & " left join inv_brd brd on i.BrdID=brd.CodeID " _
                            & " Order by sim.ItemNumber"

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim com As SqlCommand = New SqlCommand(SQL, Con)
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        com.CommandType = CommandType.Text
        sa.SelectCommand = com
        Try

            sa.Fill(ds)

        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error 14"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try


        Return ds

    End Function

    ''' <summary>
    ''' Adds or removes one inv_sim link in the stated direction: insert stores (ItemNumber,
    ''' Similar) and delete removes only a row in exactly that order, so a link stored as (Similar,
    ''' ItemNumber) is left in place. Returns 99 on success and 0 when the command throws.
    ''' </summary>
    Public Shared Function SimilarUpdate(ByVal ItemNumber As String, ByVal Similar As String, ByVal updateAction As String _
                                              , ByVal UserID As Integer, ByVal userS As String) As Integer

        Dim SQL As String = ""
        ' An updateAction other than insert or delete leaves SQL empty, and ExecuteNonQuery then
        ' throws because CommandText is not set, so the method logs and returns 0.
        If updateAction = "insert" Then
            SQL = "Insert inv_sim(ItemNumber, ItemNumber2) " _
               & " Values(@ItemNumber,@Similar) "
        ElseIf updateAction = "delete" Then
            SQL = "Delete inv_sim where ItemNumber = @ItemNumber and ItemNumber2 = @Similar "
        End If

        Dim result As Integer = 99
        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        ' Open and BeginTransaction run before the Try, so their failures reach the caller as
        ' exceptions.
        Con.Open()
        Dim tran As SqlTransaction
        tran = Con.BeginTransaction
        Dim com As SqlCommand = New SqlCommand(SQL, Con, tran)
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        com.Parameters.Add("@Similar", SqlDbType.VarChar, 50).Value = Similar

        com.CommandType = CommandType.Text
        Try
            com.ExecuteNonQuery()
            tran.Commit()

        Catch ex As Exception
            result = 0
            Dim msg As String = "InvBsDB, Error 15"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally

            ' There is no Rollback in the Catch; closing the connection discards the uncommitted
            ' transaction, so a failed insert or delete leaves nothing behind.
            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Runs pln_inv_sa_rem for ItemNumber inside its own transaction: commit and 99 on success,
    ''' explicit rollback and 0 on failure. Open and BeginTransaction precede the Try, so their
    ''' failures propagate to the caller.
    ''' </summary>
    Public Shared Function ReservedStockRemoveItemReservation(ByVal ItemNumber As String) As Integer
        Dim result As Integer = 99

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)

        Con.Open()
        Dim tran As SqlTransaction
        tran = Con.BeginTransaction
        Dim com As SqlCommand = New SqlCommand("pln_inv_sa_rem", Con, tran)
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber

        com.CommandType = CommandType.StoredProcedure
        Try
            com.ExecuteNonQuery()
            tran.Commit()
        Catch ex As Exception
            tran.Rollback()
            result = 0
            Dim msg As String = "InvBsDB, Error 16a"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try
        Return result

    End Function

    Public Shared Function ReservedStockRemoveJobReservation(ByVal JobNoID As Integer) As Integer
        Dim result As Integer = 99

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)

        Con.Open()
        Dim tran As SqlTransaction
        tran = Con.BeginTransaction
        Dim com As SqlCommand = New SqlCommand("int_inv_dereserve2", Con, tran)
        com.Parameters.Add("@JobNoID", SqlDbType.Int, 50).Value = JobNoID
        com.Parameters.Add("@UpdateOrder", SqlDbType.Bit, 50).Value = False
        com.Parameters.Add("@DrLocationID", SqlDbType.Int, 50).Value = 0
        com.Parameters.Add("@DrQty", SqlDbType.Int, 50).Value = -1

        com.CommandType = CommandType.StoredProcedure
        Try
            com.ExecuteNonQuery()
            tran.Commit()
        Catch ex As Exception
            tran.Rollback()
            result = 0
            Dim msg As String = "InvBsDB, Error 16b"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try
        Return result

    End Function

    Public Shared Function ReservedJobNoLocRemove(ByVal JobNoID As Integer, ByVal RQty As Integer, ByVal LocationID As Integer) As Integer
        Dim result As Integer = 99

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)

        Con.Open()
        Dim tran As SqlTransaction
        tran = Con.BeginTransaction
        Dim com As SqlCommand = New SqlCommand("int_inv_dereserve2", Con, tran)
        com.Parameters.Add("@JobNoID", SqlDbType.Int, 50).Value = JobNoID
        com.Parameters.Add("@UpdateOrder", SqlDbType.Bit, 50).Value = False
        com.Parameters.Add("@DrLocationID", SqlDbType.Int, 50).Value = LocationID
        com.Parameters.Add("@DrQty", SqlDbType.Int, 50).Value = RQty

        com.CommandType = CommandType.StoredProcedure
        Try
            com.ExecuteNonQuery()
            tran.Commit()
        Catch ex As Exception
            tran.Rollback()
            result = 0
            Dim msg As String = "InvBsDB, Error 16c"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Updates and deletes rows for one item: oe_lns and pro_cur rows at StatusID 35 move to
    ''' StatusID 3 with AckDate from dbo.str_change_log('PICKREMOVE'), then every sh_pk row of the
    ''' item is deleted whatever its status. The item number bound comes from AlternateByItemNumber.
    ''' </summary>
    Public Shared Function RemovePickLines(ByVal PickID As String, ByVal AlternateByItemNumber As String _
                                     , ByVal UserID As Integer _
                                     , ByVal userS As String) As Integer

        Dim sql As String = ""

        sql = "update oe_lns set StatusID=3,AckDate=dbo.str_change_log('PICKREMOVE')" _
             & " where ItemNumber=@ItemNumber and StatusID=35" _
             & " Update pro_cur " _
             & " set StatusID=3,AckDate=dbo.str_change_log('PICKREMOVE') " _
             & " where ItemNumber=@ItemNumber and StatusID=35  " _
             & "delete sh_pk where ItemNumber=@ItemNumber "


        Dim result As Integer = 99

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)


        Con.Open()
        Dim tran As SqlTransaction
        ' The three statements share one transaction, so a failure in the sh_pk delete also undoes
        ' the status changes through the Rollback in the Catch.
        tran = Con.BeginTransaction
        Dim com As SqlCommand = New SqlCommand(sql, Con, tran)
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = AlternateByItemNumber

        com.CommandType = CommandType.Text
        Try
            com.ExecuteNonQuery()
            tran.Commit()
        Catch ex As Exception
            tran.Rollback()
            result = 0
            Dim msg As String = "InvBsDB, Error 16.5"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try
        Return result

    End Function

    ''' <summary>
    ''' Stores AvgUnitVal in inv_in.AvgVal, then runs int_inv_avg_item_val with the item, 0, 0 and
    ''' the same value as positional arguments. Both run in one transaction, so the stored value and
    ''' whatever the procedure writes commit or roll back together.
    ''' </summary>
    Public Shared Function AvgInvValUpdate(ByVal ItemNumber As String, ByVal AvgUnitVal As Decimal _
                                          , ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim sql As String


        sql = "update inv_in set AvgVal=@AvgInvPrice where ItemNumber=@ItemNumber " _
              & " execute int_inv_avg_item_val @ItemNumber,0,0,@AvgInvPrice"

        Dim result As Integer = 99

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)


        Con.Open()
        Dim tran As SqlTransaction
        tran = Con.BeginTransaction
        Dim com As SqlCommand = New SqlCommand(sql, Con, tran)
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        com.Parameters.Add("@AvgInvPrice", SqlDbType.Decimal, 50).Value = AvgUnitVal

        com.CommandType = CommandType.Text
        Try
            com.ExecuteNonQuery()
            tran.Commit()

        Catch ex As Exception
            tran.Rollback()
            result = 0
            ErrorLog.WriteMsg("InvBsDB, Error 17", ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns two tables when All is 1: Tables(0) holds InvCount and the inv_sf counts for
    ''' LocationTypeID 1, 2 and 4, and Tables(1) holds slCount, plCount, plPricesCount and
    ''' slContracts.
    ''' </summary>
    Public Shared Function Count(ByVal fromDate As Date, ByVal tillDate As Date _
                                        , ByVal All As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet

        Dim sql As String = ""


        ' Any All other than 1 leaves sql empty, so Fill throws, the error is logged and an empty
        ' DataSet comes back.
        If All = 1 Then
            ' Count(Location) counts only rows whose Location is not NULL, while the
            ' LocationTypeID 4 figure counts ItemNumber values instead.
            sql = "Declare @InvCount int,@LocCountInv int,@LocCountQA int" _
                & ", @LocCountVMI int,@slCount int,@plCount int,@plPricesCount int,@slContracts int " _
                & " Select @InvCount=Count(ItemNumber) " _
                & " from inv_in " _
                & " Select @LocCountInv=Count(Location) from inv_sf where LocationTypeID=1 " _
                & " Select @LocCountQA=Count(Location) from inv_sf where LocationTypeID=2 " _
                & " Select @LocCountVMI=Count(ItemNumber) from inv_sf where LocationTypeID=4 " _
                & " Select @plCount=Count(AccountID) from pl_acc " _
                & " Select @slCount=Count(AccountID) from sl_acc " _
                & " Select @plPricesCount=Count(TransactionID) from su_con " _
                & " Select @slContracts=Count(TransactionID) from cu_con " _
                & " Select isnull(@InvCount,0) as InvCount,isnull(@LocCountInv,0) as LocCountInv,isnull(@LocCountQA,0) as LocCountQA,isnull(@LocCountVMI,0) as LocCountVMI " _
                & " Select isnull(@slCount,0) as slCount,isnull(@plCount,0) as plCount,isnull(@plPricesCount,0) as plPricesCount, isnull(@slContracts,0) as slContracts "

        End If

        Dim ds As DataSet = New DataSet

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Try

            If Con.State <> ConnectionState.Open Then
                Con.Open()
            End If

            Dim sa As New SqlDataAdapter()
            Dim com As SqlCommand = New SqlCommand(sql, Con)
            com.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
            com.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate

            com.CommandType = CommandType.Text
            sa.SelectCommand = com

            sa.Fill(ds)

        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error 18"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Two views of inv_bc: with an ItemNumber, every cost row of that item with code and
    ''' description from inv_dc_ty, a left join so unknown codes still show; with an empty
    ''' ItemNumber, the rows of CodeTypeID across items, inner-joined to inv_in so rows for items
    ''' missing there drop out.
    ''' </summary>
    Public Shared Function FixedCostsLoadItem(ByVal ItemNumber As String, ByVal CodeTypeID As Integer _
                                             , ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim sql As String = ""

        ' VB treats Nothing as equal to an empty string here, so a Nothing ItemNumber takes the
        ' CodeTypeID branch. Both parameters are bound in either case; the one the chosen text
        ' does not name is ignored by the server.
        If ItemNumber <> "" Then
            sql = "Select isnull(ty.Code,dbo.str_label_gen('NF')) as Code,isnull(ty.CodeDescription,dbo.str_label_gen('NF')) as [Description], bc.UnitValue, bc.Units,bc.LastUpdated,bc.RecordID " _
                & " from inv_bc bc " _
                & " left join inv_dc_ty ty on bc.CodeID=ty.CodeID " _
                & " where bc.ItemNumber=@ItemNumber " _
                & " order by bc.CodeID"

        Else
            sql = "Select c.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description], c.UnitValue, c.Units ,c.LastUpdated,c.RecordID " _
                & " from inv_bc c " _
                & " join inv_in inv on c.itemNumber =inv.ItemNumber " _
                & " where c.CodeID=@CodeTypeID  " _
                & " order by c.ItemNumber"

        End If
        Dim dt1 As DataTable = New DataTable("nodata")
        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim sa As New SqlDataAdapter()

        Dim com As SqlCommand = New SqlCommand(sql, Con)
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        com.Parameters.Add("@CodeTypeID", SqlDbType.Int, 50).Value = CodeTypeID

        com.CommandType = CommandType.Text
        sa.SelectCommand = com
        Try

            sa.Fill(dt1)

        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error 19"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return dt1


    End Function

    ''' <summary>
    ''' Applies one change to inv_bc chosen by updateAction and returns the new RecordID for insert,
    ''' 99 for a completed update or delete, and 0 when the command throws, including for an
    ''' unrecognised action whose empty text cannot execute.
    ''' </summary>
    Public Shared Function FixedCostsUpdateItem(ByVal RecordID As Long, ByVal ItemNoInsertOnly As String,
                                                ByVal CodeID As Integer _
                                                 , ByVal UnitValue As Decimal, ByVal Units As Decimal _
                                                 , ByVal updateAction As String _
                                                 , ByVal UserID As Integer, ByVal userS As String) As Long

        Dim result As Long = 99
        Dim query As String = ""

        If updateAction = "delete" Then
            query = "delete  inv_bc where RecordID=@RecordID"
        ElseIf updateAction = "update" Then
            ' update with RecordID above 0 sets UnitValue and Units on that record; with RecordID
            ' 0 or less it sets UnitValue on every row with the given CodeID and leaves Units
            ' alone, so RecordID 0 and CodeID 4 reprices all code-4 rows at once.
            If RecordID > 0 Then
                query = "update inv_bc set UnitValue=@UnitValue,Units=@Units,LastUpdated=getdate() where RecordID =@RecordID "
            Else
                query = "update  inv_bc set UnitValue=@UnitValue,LastUpdated=getdate() where CodeID=@CodeTypeID"
            End If

        ElseIf updateAction = "insert" Then

            ' Select Scope_Identity() returns this insert's identity as the batch's only result,
            ' which ExecuteScalar reads and Convert.ToInt64 turns into the returned RecordID;
            ' ItemNoInsertOnly is referenced only by this text.
            query = "insert inv_bc(ItemNumber, UnitValue, Units,CodeID, LastUpdated) " _
                  & " Values(@ItemNumber,@UnitValue,@Units,@CodeTypeID,getdate())Select Scope_Identity()"
        End If


        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim com As SqlCommand = New SqlCommand(query, Con)
        com.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = RecordID
        com.Parameters.Add("@CodeTypeID", SqlDbType.Int, 50).Value = CodeID
        com.Parameters.Add("@UnitValue", SqlDbType.Decimal, 50).Value = UnitValue
        com.Parameters.Add("@Units", SqlDbType.Decimal, 50).Value = Units
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNoInsertOnly

        com.CommandType = CommandType.Text
        Try
            Con.Open()
            If updateAction = "insert" Then
                result = Convert.ToInt64(com.ExecuteScalar())
            Else
                com.ExecuteNonQuery()
            End If

        Catch ex As Exception
            result = 0
            Dim msg As String = "InvBsDB, Error 20"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Builds one SELECT over inv_sp from fragments chosen by which filters are set, returning
    ''' price rows with minimum quantity, lead time, unit and unit multiple; item, category and
    ''' price-type views differ in the descriptive columns and joins they add and in their ordering.
    ''' </summary>
    Public Shared Function SalePricesLoad(ByVal ItemNumber As String, ByVal CategoryID As Integer _
                                           , ByVal PriceTypeID As Integer _
                                           , ByVal UserID As Integer, ByVal userS As String) As DataSet

        Dim SQL As String
        Dim ds As DataSet = New DataSet
        If ItemNumber Is Nothing Then ItemNumber = ""
        Dim qryTop As String = ""
        Dim qryBottom As String = ""
        Dim Ptype As String = ""
        Dim joinInvTy As String = ""
        Dim joinPtype As String = ""
        Dim qryCategory As String = ""

        ' A non-empty ItemNumber wins: CategoryID and PriceTypeID are reset to 0, so neither
        ' filter applies and both name columns are added below, and rows are ordered by price per
        ' unit multiple, e.g. 12.00 with multiple 6 sorts as 2.00, ahead of 2.50 for a single
        ' unit.
        If ItemNumber <> "" Then
            qryBottom = " where s.ItemNumber=@ItemNumber " _
                & " order by s.UnitPrice/convert(int,isnull(uom.uomMultiple,1))"
            CategoryID = 0 : PriceTypeID = 0
        End If

        ' Without an item, ItemNumber and Description are selected and the WHERE follows the
        ' filters set: category only, both, type only, or none. Ordering by cat columns occurs
        ' only where CategoryID is 0, exactly the cases that add the inv_ty join below. A negative
        ' CategoryID or PriceTypeID matches no branch, leaving no WHERE or ORDER BY.
        If ItemNumber = "" Then
            qryTop = " s.ItemNumber,inv.itemDesc as [Description], "
            If CategoryID > 0 And PriceTypeID = 0 Then

                qryBottom = " where inv.CategoryID=@CategoryID " _
                          & " order by  s.ItemNumber,s.UnitPrice"
            ElseIf CategoryID > 0 And PriceTypeID > 0 Then

                qryBottom = "  where inv.CategoryID=@CategoryID and s.TypeID=@PriceTypeID " _
                         & " order by  s.ItemNumber,s.UnitPrice"

            ElseIf CategoryID = 0 And PriceTypeID > 0 Then
                qryBottom = " where s.TypeID=@PriceTypeID " _
                        & " order by cat.ParentCategoryID,cat.Category,s.ItemNumber,s.UnitPrice"
            ElseIf CategoryID = 0 And PriceTypeID = 0 Then
                qryBottom = " order by cat.ParentCategoryID,cat.Category,s.ItemNumber,s.UnitPrice"
            End If
        End If


        ' The price type name is added whenever no single type is filtered, and the category name
        ' whenever no single category is. Both joins are inner, so price rows whose TypeID or
        ' CategoryID has no match are dropped despite the isnull fallbacks.
        If ItemNumber <> "" OrElse PriceTypeID = 0 Then 'Build price type
            Ptype = " isnull(t.TypeName,dbo.str_label_gen('NF')) as PriceType,"
            joinPtype = "  join inv_sp_ty t on s.TypeID=t.TypeID "
        End If

        If CategoryID = 0 Then 'build category names
            qryCategory = " isnull(cat.Category,dbo.str_label_gen('NF')) as Category,"
            joinInvTy = "  join inv_ty cat on inv.CategoryID=cat.CategoryID "
        End If


        ' For CategoryID 5, PriceTypeID 0 and no item the text becomes: Select the PriceType
        ' column, ItemNumber and Description, then the fixed columns, from inv_sp joined to
        ' inv_sp_ty and inv_in, left joined to inv_uom, where inv.CategoryID=@CategoryID order by
        ' s.ItemNumber,s.UnitPrice.
        SQL = "Select " & qryCategory & Ptype & qryTop & "inv.CategoryID, s.QtyBreak as MinQuantity" _
             & ",LeadTime,UnitPrice,isnull(uom.uomDescription,'') as Unit" _
             & ",s.LastUpdated ,isnull(uom.uomMultiple,1) as UnitMultiple,s.uomID,s.RecordID " _
             & " from inv_sp s " & joinPtype _
             & " join inv_in inv on s.ItemNumber=inv.ItemNumber " _
             & joinInvTy _
             & " left join inv_uom uom on s.uomID=uom.uomID " _
             & qryBottom


        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim sa As New SqlDataAdapter()
        Dim com As SqlCommand = New SqlCommand(SQL, Con)

        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        com.Parameters.Add("@CategoryID", SqlDbType.Int, 50).Value = CategoryID
        com.Parameters.Add("@PriceTypeID", SqlDbType.Int, 50).Value = PriceTypeID

        com.CommandType = CommandType.Text
        sa.SelectCommand = com
        ' No Finally close is needed because the connection is never opened here; Fill opens and
        ' closes it.
        Try

            sa.Fill(ds)

        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error 23"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try


        Return ds

    End Function

    ''' <summary>
    ''' Inserts one inv_sp row per row of dt through SpInsert on one open connection, reading
    ''' columns ItemNumber, UnitPrice, PriceTypeID, LeadTime, MinQuantity and uomID; the returned
    ''' identities are discarded. Without a transaction, the first failing row stops the loop, rows
    ''' already inserted stay, and False is returned. An empty table returns True once the
    ''' connection opens.
    ''' </summary>
    Public Shared Function SalePriceTableInsert(ByVal dt As DataTable, ByVal UserID As Integer, ByVal userS As String) As Boolean

        Dim success As Boolean = True

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)

        Try

            Con.Open()


            For i = 0 To dt.Rows.Count - 1

                Dim com As SqlCommand = New SqlCommand(SpInsert(), Con)

                com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = dt.Rows(i).Item("ItemNumber")
                com.Parameters.Add("@UnitPrice", SqlDbType.Decimal, 50).Value = dt.Rows(i).Item("UnitPrice")
                com.Parameters.Add("@PriceTypeID", SqlDbType.Int, 50).Value = dt.Rows(i).Item("PriceTypeID")
                com.Parameters.Add("@LeadTime", SqlDbType.Int, 50).Value = dt.Rows(i).Item("LeadTime")
                com.Parameters.Add("@QtyBreak", SqlDbType.Int, 50).Value = dt.Rows(i).Item("MinQuantity")
                com.Parameters.Add("@uomID", SqlDbType.Int, 50).Value = dt.Rows(i).Item("uomID")

                com.CommandType = CommandType.Text
                com.ExecuteScalar()
            Next

        Catch ex As Exception
            Dim msg As String = "InvBsDB, Error 24"
            ErrorLog.WriteMsg(msg, ex, False)
            success = False


        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return success

    End Function

    ''' <summary>
    ''' Passes a category, price type and percentage to inv_sp_percent_update; returns 99 on
    ''' completion and 0 when Open or execution throws, since both are inside the Try.
    ''' </summary>
    Public Shared Function SalePricePercentageUpdate(ByVal CategoryID As Integer, ByVal PriceTypeID As Integer _
                                                     , ByVal Percentage As Decimal _
                                                     , ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim Result As Integer = 99

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim com As SqlCommand = New SqlCommand("inv_sp_percent_update", Con)
        com.Parameters.Add("@CategoryID", SqlDbType.Int, 50).Value = CategoryID
        com.Parameters.Add("@PriceTypeID", SqlDbType.Int, 50).Value = PriceTypeID
        com.Parameters.Add("@Percentage", SqlDbType.Decimal, 50).Value = Percentage

        com.CommandType = CommandType.StoredProcedure
        Try

            Con.Open()
            com.ExecuteNonQuery()
        Catch ex As Exception
            Dim msg As String = "InvBsDB, Error 25"
            ErrorLog.WriteMsg(msg, ex, False)
            Result = 0
        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Deletes, updates or inserts one inv_sp row according to ua; insert returns the new RecordID,
    ''' the others 99, failures 0. ItemNoInsertOnly and PriceTypeIDInsertOnly reach only the insert
    ''' text, so an update cannot move a price to another item or type.
    ''' </summary>
    Public Shared Function SalePriceUpdate(ByVal RecordID As Integer, ByVal ItemNoInsertOnly As String, ByVal PriceTypeIDInsertOnly As Integer _
                                           , ByVal uomID As Integer, ByVal UnitPrice As Decimal, ByVal LeadTime As Integer _
                                           , ByVal QtyBreak As Integer, ByVal ua As gartara.Enum2.UpdateAction _
                                           , ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim result As Integer = 99
        Dim query As String = ""

        ' A ua value other than Delete, Update or Insert leaves query empty, which fails on
        ' execution and returns 0.
        If ua = gartara.Enum2.UpdateAction.Delete Then
            query = "delete inv_sp where RecordID=@RecordID"
        ElseIf ua = gartara.Enum2.UpdateAction.Update Then
            query = "Update inv_sp set UnitPrice= @UnitPrice,LeadTime=@LeadTime,QtyBreak=@QtyBreak,uomID=@uomID, LastUpdated=getdate() where RecordID=@RecordID"
        ElseIf ua = gartara.Enum2.UpdateAction.Insert Then
            query = SpInsert()
        End If

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim com As SqlCommand = New SqlCommand(query, Con)
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNoInsertOnly
        com.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = RecordID

        com.Parameters.Add("@UnitPrice", SqlDbType.Decimal, 50).Value = UnitPrice
        com.Parameters.Add("@LeadTime", SqlDbType.Int, 50).Value = LeadTime
        com.Parameters.Add("@QtyBreak", SqlDbType.Int, 50).Value = QtyBreak
        com.Parameters.Add("@PriceTypeID", SqlDbType.Int, 50).Value = PriceTypeIDInsertOnly
        com.Parameters.Add("@uomID", SqlDbType.Int, 50).Value = uomID
        com.CommandType = CommandType.Text
        Try
            Con.Open()
            If ua = gartara.Enum2.UpdateAction.Insert Then
                ' Scope_Identity comes back as a decimal and Convert.ToInt32 narrows it; an
                ' identity beyond the Int32 range makes the conversion throw and the method return
                ' 0.
                result = Convert.ToInt32(com.ExecuteScalar())
            Else
                com.ExecuteNonQuery()
            End If

        Catch ex As Exception
            result = 0
            Dim msg As String = "InvBsDB, Error 26"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Shared INSERT text for SalePriceUpdate and SalePriceTableInsert; both callers must bind the
    ''' six parameters named in the Values list, and the trailing SELECT SCOPE_IDENTITY() makes the
    ''' new RecordID the command's scalar result.
    ''' </summary>
    Private Shared Function SpInsert() As String
        Dim q As String

        q = "insert inv_sp(ItemNumber,UnitPrice,TypeID,LastUpdated,LeadTime,QtyBreak,uomID)" _
              & " Values(@itemNumber,@UnitPrice,@PriceTypeID,getdate(),@LeadTime,@QtyBreak,@uomID) " _
              & " Select SCOPE_IDENTITY()"

        Return q

    End Function

    ''' <summary>
    ''' Returns the result sets of inv_cat_load for an item and price type; Fill opens and closes
    ''' the connection.
    ''' </summary>
    Public Shared Function CatalogDetailsLoad(ByVal ItemNumber As String, ByVal PriceTypeID As Integer _
                                           , ByVal UserID As Integer, ByVal userS As String) As DataSet

        Dim sa As New SqlDataAdapter()
        Dim com As SqlCommand
        Dim ds As DataSet = New DataSet

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        com = New SqlCommand("inv_cat_load", Con)
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        com.Parameters.Add("@PriceTypeID", SqlDbType.Int, 50).Value = PriceTypeID
        com.CommandType = CommandType.StoredProcedure
        sa.SelectCommand = com
        Try

            sa.Fill(ds)

        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error 27"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try


        Return ds

    End Function

    ''' <summary>
    ''' insert replaces the image of ItemNumber for ViewID and returns the new RecordID; delete
    ''' removes one inv_image row by RecordID and returns 99; 0 signals a thrown error, including
    ''' for an unrecognised updateAction.
    ''' </summary>
    Public Shared Function CatalogImageUpdate(ByVal RecordID As Integer, ByVal ItemNumber As String _
                                                    , ByVal ImageID As String _
                                                    , ByVal CaptionText As String, ByVal ViewID As Integer _
                                                    , ByVal updateAction As String, ByVal UserID As Integer _
                                                    , ByVal userS As String) As Long

        Dim query As String = ""
        If updateAction = "insert" Then
            ' Deleting the same item and view first leaves this method storing one image per item
            ' and view. The identity is written into @RecordID and, for ViewID 1, into
            ' inv_in.DefaultImageID; the final SELECT returns it. Example: inserting view 1 with
            ' new id 210 removes the old view-1 image, sets DefaultImageID to 210 and returns 210.
            query = " Delete inv_image where ItemNumber=@ItemNumber and ViewID=@ViewID " _
                    & " Insert inv_image(ItemNumber, ImageID, ViewID, CaptionText, LastUpdated) " _
                    & " Values(@ItemNumber,@ImageID,@ViewID,@CaptionText,getdate())  " _
                    & " set @RecordID =Scope_Identity()  If (@ViewID=1) Begin " _
                    & " Update inv_in set DefaultImageID=@recordID where ItemNumber=@ItemNumber  " _
                    & " End  Select @recordID"

        ElseIf updateAction = "delete" Then

            query = " Delete inv_image where RecordID= @RecordID  "
        End If

        Dim result As Long = 99

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim com As SqlCommand = New SqlCommand(query, Con)
        com.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = RecordID
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        com.Parameters.Add("@ImageID", SqlDbType.NVarChar, 75).Value = ImageID
        ' ViewID is sent as TinyInt, so it must lie between 0 and 255.
        com.Parameters.Add("@ViewID", SqlDbType.TinyInt, 50).Value = ViewID
        com.Parameters.Add("@CaptionText", SqlDbType.NVarChar, 250).Value = CaptionText

        com.CommandType = CommandType.Text
        Try
            Con.Open()
            If updateAction = "insert" Then
                result = Convert.ToInt64(com.ExecuteScalar())
            Else
                com.ExecuteNonQuery()
            End If


        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error 28"
            ErrorLog.WriteMsg(msg, ex, False)
            result = 0

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Replaces every inv_image row of one item with the rows of dt in a single transaction: the
    ''' delete runs first, then the data adapter executes the insert text once per row. Returns 99
    ''' after commit and 0 after a logged rollback.
    ''' </summary>
    Public Shared Function CatalogImageImportFileNames(ByVal dt As DataTable, ByVal SaveImageToDatabase As Boolean _
                                                       , ByVal UserID As Integer, ByVal userS As String) As Integer

        Dim result As Integer = 99

        Dim query As String

        ' AcceptChanges sets every row to Unchanged and the self-assignment then marks each one
        ' Modified, so sa.Update sends all rows to UpdateCommand, which here holds an INSERT; rows
        ' left Added would need an InsertCommand, which is not set.
        dt.AcceptChanges()
        For i = 0 To dt.Rows.Count - 1
            dt.Rows(i).Item(0) = dt.Rows(i).Item(0)

        Next
        ' The item to clear comes from the first row only, so dt is expected to hold rows of one
        ' item; an empty dt throws here before any connection is made.
        Dim ItemNo As String = dt.Rows(0).Item("ItemNumber")
        'SqlCommand will complete the update here

        query = " Insert inv_image(ItemNumber, ImageID, ViewID, CaptionText,FilePath, LastUpdated) " _
                    & " Values(@ItemNumber,@ImageID,@ViewID,@CaptionText,@FilePath,getdate())  " _
                    & " Declare @recordID int =Scope_Identity()  If (@ViewID=1) Begin " _
                    & " Update inv_in set DefaultImageID=@recordID where ItemNumber=@ItemNumber  " _
                    & " End  Select @recordID"

        ' With SaveImageToDatabase the bytes go into ImageData and FilePath is left out; otherwise
        ' only the path is stored. In both texts a row with ViewID 1 sets DefaultImageID, so the
        ' last such row processed wins.
        If SaveImageToDatabase = True Then
            query = " Insert inv_image(ItemNumber, ImageID, ViewID, CaptionText, LastUpdated,ImageData) " _
                    & " Values(@ItemNumber,@ImageID,@ViewID,@CaptionText,getdate(),@ImageData)  " _
                    & " Declare @recordID int =Scope_Identity()  If (@ViewID=1) Begin " _
                    & " Update inv_in set DefaultImageID=@recordID where ItemNumber=@ItemNumber  " _
                    & " End  Select @recordID"
        End If

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        ' Open, BeginTransaction and the delete all run before the Try, so their failures reach
        ' the caller as exceptions; a failed delete first rolls back and closes the connection.
        Con.Open()
        Dim tran As SqlTransaction
        tran = Con.BeginTransaction
        Dim com As SqlCommand
        com = New SqlCommand("Delete inv_image where ItemNumber=@ItemNumber ", Con, tran)
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNo
        com.CommandType = CommandType.Text
        Try
            com.ExecuteNonQuery()
        Catch
            tran.Rollback()
            Con.Close()
            Throw
        End Try

        Dim sa As New SqlDataAdapter()

        com = New SqlCommand(query, Con, tran)
        ' These parameters take their values from the named source columns of each row during
        ' sa.Update. dt needs ItemNumber, RelativePath, ImageID, ViewID and CaptionText columns, and
        ' ImageData when the images are kept in the database.
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50, "ItemNumber")
        com.Parameters.Add("@FilePath", SqlDbType.NVarChar, 250, "RelativePath")

        com.Parameters.Add("@ImageID", SqlDbType.NVarChar, 75, "ImageID")

        com.Parameters.Add("@ViewID", SqlDbType.Int, 50, "ViewID")
        com.Parameters.Add("@CaptionText", SqlDbType.NVarChar, 250, "CaptionText")
        ' Size -1 sends VarBinary(max), so image data of any length is passed without truncation.
        If SaveImageToDatabase = True Then com.Parameters.Add("@ImageData", SqlDbType.VarBinary, -1, "ImageData")
        com.CommandType = CommandType.Text
        sa.UpdateCommand = com
        Try

            ' Every row insert runs inside tran, so a failure on any row rolls back the earlier
            ' inserts and the delete as well, leaving the item's previous images as they were.
            sa.Update(dt)

            tran.Commit()

        Catch ex As Exception
            result = 0
            tran.Rollback()
            Dim msg As String = "InvBsDB, Error 28.5 "
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Sends raw image bytes for RecordID to eq_img_insert. As a Sub it returns nothing, so a
    ''' failed execution shows only in the log.
    ''' </summary>
    Public Shared Sub CatalogImageInsert(ByVal RecordID As Integer, ByVal ItemImage() As Byte, ByVal fileSize As Long _
                                         , ByVal ImageID As String, ByVal CaptionText As String)

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim com As SqlCommand
        com = New SqlCommand("eq_img_insert", Con)
        com.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = RecordID
        ' CInt runs before the Try, so a fileSize above Int32.MaxValue throws to the caller
        ' instead of being logged.
        com.Parameters.Add("@ItemImage", SqlDbType.Binary, CInt(fileSize)).Value = ItemImage
        com.Parameters.Add("@ImageID", SqlDbType.NVarChar, 75).Value = ImageID
        com.CommandType = CommandType.StoredProcedure
        Try
            Con.Open()
            com.ExecuteNonQuery()

        Catch ex As Exception
            Dim msg As String = "InvBsDB, Error 28.6 "
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try


    End Sub

    ''' <summary>
    ''' Upserts the catalogue text row of inv_cat for ItemNumber: an existing row gets new title,
    ''' description, body and LastUpdated; otherwise a row is inserted with DateRaised and
    ''' LastUpdated both set to getdate(). Returns 99 or 0.
    ''' </summary>
    Public Shared Function CatalogTextUpdate(ByVal ItemNumber As String, ByVal displaytitle As String _
                                              , ByVal DisplayDescription As String, ByVal BodyText As String _
                                              , ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim result As Integer = 99

        Dim query As String = ""

        query = "If exists(Select DisplayTitle from inv_cat where ItemNumber=@ItemNumber)" _
                & " Begin  Update inv_cat set DisplayTitle=@DisplayTitle,DisplayDescription=@DisplayDescription" _
                & ",BodyText=@BodyText,LastUpdated=getdate() where ItemNumber=@ItemNumber " _
                & " End  else " _
                & " Begin  Insert inv_cat(ItemNumber,DisplayTitle,DisplayDescription,BodyText,DateRaised,LastUpdated) " _
                & " Values(@ItemNumber,@DisplayTitle,@DisplayDescription,@BodyText,getdate(),getdate()) " _
                & " End "

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim com As SqlCommand = New SqlCommand(query, Con)
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        ' Text is bound with fixed sizes, so a title past 250 characters or a description or body
        ' past 1750 is cut by the parameter before storage.
        com.Parameters.Add("@DisplayTitle", SqlDbType.NVarChar, 250).Value = displaytitle
        com.Parameters.Add("@DisplayDescription", SqlDbType.NVarChar, 1750).Value = DisplayDescription
        com.Parameters.Add("@BodyText", SqlDbType.NVarChar, 1750).Value = BodyText

        com.CommandType = CommandType.Text
        Try
            If Con.State <> ConnectionState.Open Then
                Con.Open()
            End If
            com.ExecuteNonQuery()
        Catch ex As Exception
            result = 0

            Dim msg As String = "InvBsDB, Error 29"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally


            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Lists sale prices with unit and default image path either for one item, when ItemNo is
    ''' given, or for every item of category ItemTypeID, limited to PriceTypeID when above 0 and
    ''' otherwise labelled with each row's type name.
    ''' </summary>
    Public Shared Function CatalogPriceList(ByVal ItemTypeID As Integer, ByVal PriceTypeID As Integer, ByVal ItemNo As String _
                                              , ByVal UserID As Integer, ByVal userS As String) As DataTable

        Dim sqlWhere As String = ""
        ' A Nothing ItemNo compares equal to an empty string in VB, so it selects the category
        ' filter; sqlWhere always starts a WHERE clause, which typeJoinOn relies on when it
        ' appends its and-condition.
        If ItemNo = "" Then
            sqlWhere = "WHERE inv.CategoryID=@ItemTypeID "
        ElseIf ItemNo <> "" Then
            sqlWhere = "WHERE inv.ItemNumber=@ItemNumber "
        End If

        Dim sql As String = ""
        Dim typeJoin As String = ""
        Dim typeJoinField As String = ""
        Dim typeJoinOn As String = ""
        ' With PriceTypeID 3 the query gains and s.TypeID=@PriceTypeID and no Type column; with 0
        ' it inner-joins inv_sp_ty, adding Type and dropping rows whose TypeID has no match.
        If PriceTypeID > 0 Then
            typeJoinOn = "  and s.TypeID=@PriceTypeID "
        Else
            typeJoin = " join inv_sp_ty ty on s.TypeID=ty.TypeID "
            typeJoinField = ", ty.TypeName as [Type]"
        End If


        ' The leading tab is only whitespace. Image and RelativePath come from the image named by
        ' inv_in.DefaultImageID and are empty strings when the item has none.
        sql = vbTab & "SELECT s.ItemNumber,inv.itemDesc as [Description],s.UnitPrice,s.QtyBreak as MinQuantity" _
              & typeJoinField _
            & ",isnull(uom.uomDescription,dbo.str_label_gen('NF')) as Unit,isnull(img.FilePath,'') as RelativePath,isnull(img.ImageID,'') as Image,inv.CategoryID from inv_sp s " _
            & typeJoin _
            & " join inv_in inv on s.ItemNumber=inv.ItemNumber " _
            & " left join inv_image img on inv.DefaultImageID=img.RecordID " _
            & " left join inv_uom uom on inv.uomID=uom.uomID " _
            & sqlWhere _
            & typeJoinOn _
            & " order by s.ItemNumber,s.UnitPrice "


        Dim dt As DataTable = New DataTable("nodata")
        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim sa As New SqlDataAdapter()
        Dim com As SqlCommand = New SqlCommand(sql, Con)
        com.Parameters.Add("@ItemTypeID", SqlDbType.Int, 50).Value = ItemTypeID
        com.Parameters.Add("@PriceTypeID", SqlDbType.Int, 50).Value = PriceTypeID
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNo

        com.CommandType = CommandType.Text
        sa.SelectCommand = com
        Try

            sa.Fill(dt)

        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error 30"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Inserts, updates or deletes one inv_spec line; insert returns the new RecordID from
    ''' Scope_Identity, update and delete return 99 even when no row matched, and a thrown error or
    ''' unknown action returns 0.
    ''' </summary>
    Public Shared Function CatalogSpecificationUpdate(ByVal ItemNumber As String _
                                                      , ByVal LineDescription As String _
                                                      , ByVal RecordID As Long _
                                                      , ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Long

        Dim result As Long = 99
        Dim query As String = ""

        If updateAction = "insert" Then
            query = "insert inv_spec (ItemNumber,LineDescription) " _
                & " Values(@ItemNumber,@LineDescription) " _
                & " Select Scope_Identity()"
        ElseIf updateAction = "update" Then
            query = "update inv_spec set LineDescription=@LineDescription where RecordID=@RecordID "
        ElseIf updateAction = "delete" Then
            query = "delete inv_spec where RecordID=@RecordID "
        End If


        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim com As SqlCommand = New SqlCommand(query, Con)
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        com.Parameters.Add("@LineDescription", SqlDbType.NVarChar, 250).Value = LineDescription
        com.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = RecordID

        com.CommandType = CommandType.Text
        Try
            If Con.State <> ConnectionState.Open Then
                Con.Open()
            End If
            If updateAction = "insert" Then
                result = Convert.ToInt64(com.ExecuteScalar())
            Else
                com.ExecuteNonQuery()
            End If

        Catch ex As Exception
            result = 0


            Dim msg As String = "InvBsDB, Error 31"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally


            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns inv_image rows with their view label from app_lbl_views as one table, either for all
    ''' items or for one item.
    ''' </summary>
    Public Shared Function CatalogImageRecordsLoad(ByVal OptionalItemNumberFilter As String _
                                             , ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim sql As String
        sql = ""

        ' This text is the unfiltered default and is replaced below when a filter is given; a
        ' Nothing filter compares equal to an empty string in VB and keeps it.
        sql = " Select img.ItemNumber,inv.ItemDesc as [Description],isnull(vw.Label,dbo.str_label_gen('NF')) as [View],img.FilePath as RelativePath, img.ImageID as [ImageID],img.CaptionText " _
            & " from inv_image img " _
            & " join inv_in inv on img.ItemNumber=inv.ItemNumber " _
            & " left join app_lbl_views vw on img.ViewID=vw.CodeID " _
            & " order by img.ItemNumber, img.ViewID "


        ' With a filter, the item and description columns are left out and ViewID, LastUpdated, RecordID and
        ' ImageData are added. Without one, images of every item present in inv_in are listed.
        If OptionalItemNumberFilter <> "" Then
            sql = " Select isnull(vw.Label,dbo.str_label_gen('NF')) as [View],isnull(img.FilePath,'') as RelativePath,img.ImageID as [ImageID],img.CaptionText,img.ViewID,img.LastUpdated,img.RecordID,img.ImageData " _
             & " from inv_image img " _
             & " left join app_lbl_views vw on img.ViewID=vw.CodeID " _
             & " where img.ItemNumber=@ItemNumber " _
             & " order by img.ViewID "
        End If


        Dim dt As DataTable = New DataTable("nodata")

        Dim sa As New SqlDataAdapter()
        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)

        Dim com As SqlCommand = New SqlCommand(sql, Con)

        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = OptionalItemNumberFilter


        com.CommandType = CommandType.Text
        sa.SelectCommand = com
        Try
            sa.Fill(dt)

        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error 32"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Returns the result sets of inv_cat_br_load for CategoryID; Fill handles opening and closing.
    ''' </summary>
    Public Shared Function CategoryBranchLoad(ByVal CategoryID As Integer _
                                           , ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim ds As DataSet = New DataSet
        Dim sa As New SqlDataAdapter()

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim com As SqlCommand
        com = New SqlCommand("inv_cat_br_load", Con)
        com.Parameters.Add("@CategoryID", SqlDbType.Int, 50).Value = CategoryID
        com.CommandType = CommandType.StoredProcedure
        sa.SelectCommand = com
        Try

            sa.Fill(ds)

        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error 33"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try
        Return ds

    End Function

    ''' <summary>
    ''' Changes the inv_ty category tree: delete removes the CategoryID row, insert adds a child of
    ''' ParentCategoryID and returns its new CategoryID, rename changes the name. Completed deletes
    ''' and renames return 99; other actions and thrown errors return 0.
    ''' </summary>
    Public Shared Function CategoryUpdateAction(ByVal ParentCategoryID As Integer _
                                                , ByVal CategoryID As Integer, ByVal Category As String _
                                                , ByVal updateAction As String _
                                                , ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim result As Integer
        Dim query As String = ""
        result = 99
        If updateAction = "delete" Then
            query = "Delete inv_ty where CategoryID=@CategoryID"
        ElseIf updateAction = "insert" Then
            query = "insert inv_ty(ParentCategoryID,Category) " _
                  & " Values(@ParentCategoryID,@Category) " _
                  & " Select Scope_Identity()"
        ElseIf updateAction = "rename" Then
            query = "Update inv_ty set Category=@Category where CategoryID=@CategoryID"

        End If

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim com As SqlCommand = New SqlCommand(query, Con)

        com.Parameters.Add("@ParentCategoryID", SqlDbType.Int, 50).Value = ParentCategoryID
        com.Parameters.Add("@CategoryID", SqlDbType.Int, 50).Value = CategoryID
        com.Parameters.Add("@Category", SqlDbType.NVarChar, 75).Value = Category


        com.CommandType = CommandType.Text
        Try
            If Con.State <> ConnectionState.Open Then
                Con.Open()
            End If

            If updateAction = "insert" Then
                result = Convert.ToInt32(com.ExecuteScalar())
            Else
                com.ExecuteNonQuery()
            End If

        Catch ex As Exception
            result = 0

            Dim msg As String = "InvBsDB , Error 34"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try
        Return result

    End Function

    ''' <summary>
    ''' Every branch ends in a SELECT, so ExecuteScalar yields the status: 99 for completed changes,
    ''' the new lot RecordID for insert, -99 when update_location declines, and 0 when anything
    ''' throws, including an unknown action.
    ''' </summary>
    Public Shared Function LotHeaderUpdate(ByVal RecordID As Integer, ByVal LocationID As Integer _
                                           , ByVal ItemNumber As String _
                                           , ByVal RecordNo As String, ByVal updateAction As String _
                                           , ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim result As Integer
        Dim query As String = ""
        result = 99
        If updateAction = "delete_record_all" Then
            ' delete_record_all removes the lot and sets LotID to -1 wherever this lot was
            ' referenced in ar_inv_mov, ar_oe_lns, inv_sf and ar_lns, so those rows stay but no
            ' longer carry the deleted RecordID.
            query = "Delete inv_lt where RecordID=@RecordID " _
            & " update ar_inv_mov set LotID=-1 where LotID=@RecordID " _
            & " update ar_oe_lns set LotID=-1 where  LotID=@RecordID " _
            & " update inv_sf set LotID=-1 where  LotID=@RecordID " _
            & " update ar_lns set LotID=-1 where  LotID=@RecordID " _
            & " Select 99"
        ElseIf updateAction = "delete_location" Then
            ' delete_location sets LotID to -1 on the location's inv_sf row whatever lot it held;
            ' RecordID plays no part in this text.
            query = "Update inv_sf set LotID=-1 where LocationID=@LocationID  Select 99"
        ElseIf updateAction = "insert" Then
            ' insert creates the lot with StatusID 34 and returns Scope_Identity as the new
            ' RecordID.
            query = "insert inv_lt(RecordNo,ItemNumber,DateRaised,StatusID) " _
                & " Values(@RecordNo,@ItemNumber,getdate(),34)  Select Scope_Identity()"
        ElseIf updateAction = "update" Then
            query = "update inv_lt set LotNo=@RecordNo where RecordID=@RecordID  Select 99"
        ElseIf updateAction = "update_location" Then
            ' update_location will not overwrite another lot: if the location holds a positive
            ' LotID different from RecordID it returns -99 and stops. Example: LotID 12 with
            ' RecordID 15 gives -99; RecordID 12, or a current LotID of 0 or -1, sets LotID to
            ' RecordID and returns 99. No inv_sf row gives -1, updates nothing and still returns
            ' 99; several rows make the subquery fail and return 0.
            query = " declare @LotExists int=isnull((Select LotID from inv_sf where LocationID=@LocationID),-1) " _
                   & "  If (@LotExists>0 and @LotExists<>@RecordID) Begin  Select -99 " _
                   & " Return End  Update inv_sf set LotID=@RecordID where LocationID=@LocationID  Select 99"
        ElseIf updateAction = "update_completed" Then
            query = "update inv_lt set StatusID=13 where RecordID=@RecordID  update inv_sf set LotID=0 where  RecordID=@RecordID  " _
                & " Select 99"
        End If

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim com As SqlCommand = New SqlCommand(query, Con)

        com.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = RecordID
        com.Parameters.Add("@LocationID", SqlDbType.Int, 50).Value = LocationID
        com.Parameters.Add("@RecordNo", SqlDbType.NVarChar, 50).Value = RecordNo
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber

        com.CommandType = CommandType.Text
        Try
            If Con.State <> ConnectionState.Open Then
                Con.Open()
            End If
            ' Convert.ToInt32 handles both the integer literals and the decimal returned by
            ' Scope_Identity.
            result = Convert.ToInt32(com.ExecuteScalar())


        Catch ex As Exception
            result = 0


            Dim msg As String = "InvBsDB, Error 35"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Lists lots raised within the date range, oldest first, optionally for one item. ItemNoFilter
    ''' must not be Nothing: its Length is read before the Try, so Nothing throws to the caller;
    ''' pass an empty string for no filter.
    ''' </summary>
    Public Shared Function LotHeaderList(ByVal fromDate As Date, ByVal tillDate As Date _
                                        , ByVal ItemNoFilter As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim sql As String = ""
        Dim filterString As String = ""

        If ItemNoFilter.Length > 0 Then
            filterString = " and ser.ItemNumber=@ItemNumber "
        End If

        ' BETWEEN includes both ends but compares full date-time values, so a tillDate at midnight
        ' leaves out lots raised later that day.
        sql = "Select ser.DateRaised as [Date],ser.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF'))as [Description],ser.RecordNo as LotNo,isnull(st.StatusName,dbo.str_label_gen('NF')) as [Status],ser.RecordID as LotID " _
             & " from inv_lt ser " _
             & " left join inv_in inv on ser.ItemNumber=inv.ItemNumber " _
             & " left join pro_st st on ser.StatusID=st.StatusID " _
             & " where ser.DateRaised between @fromDate and @tillDate " & filterString _
             & " order by ser.DateRaised "

        Dim dt As DataTable = New DataTable("nodata")
        ' MinimumCapacity only reserves space; it adds no row, so an empty result still has zero
        ' rows.
        dt.MinimumCapacity = 1
        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Try

            Dim sa As New SqlDataAdapter()
            Dim com As SqlCommand = New SqlCommand(sql, Con)
            com.Parameters.Add("@fromDate", SqlDbType.DateTime2).Value = fromDate
            com.Parameters.Add("@tillDate", SqlDbType.DateTime2).Value = tillDate
            com.Parameters.Add("@ItemNumber", SqlDbType.VarChar).Value = ItemNoFilter

            com.CommandType = CommandType.Text
            sa.SelectCommand = com

            sa.Fill(dt)

        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error  37 "
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Builds a multi-result batch for a lot chosen by RecordID or, failing that, by lot number,
    ''' and returns one DataSet table per SELECT for the report kind in rptType.
    ''' </summary>
    Public Shared Function LotRecord(ByVal RecordID As Integer, ByVal AlternativeRecordNo As String _
                               , ByVal rptType As String, ByVal UserID As Integer, ByVal userS As String) As DataSet

        'rpt type could be
        'header_validate
        'header_locations_activity
        'customer_shipments
        'supplier_deliveries
        Dim sql As String = ""
        Dim sql1 As String = ""


        ' RecordID 0 is replaced by -9909, the value the lot-number lookup also falls back to. The
        ' lookup prefix is added when AlternativeRecordNo has text and RecordID is 0 or less;
        ' AlternativeRecordNo must not be Nothing, as its Length is read outside the Try. Example:
        ' RecordID 0 with number L-100 sets @LotID to an inv_lt RecordID having that RecordNo, or
        ' leaves -9909 when none matches.
        If RecordID = 0 Then RecordID = -9909
        If AlternativeRecordNo.Length > 0 And RecordID <= 0 Then
            sql1 = getLotIDFromLotNo()
        End If

        ' header_validate returns the lot header alone as Tables(0).
        If rptType = "header_validate" Then
            sql = sql1 & getLotHeaderBasic()

        End If

        ' header_locations_activity returns three tables: the header; the inv_sf locations holding
        ' the lot, with Stock as LocStock+RStock and the summed sh_pk PQty at StatusID 35; and the
        ' lot's ar_inv_mov movements by date with quantities made positive by abs.
        If rptType = "header_locations_activity" Then
            sql = sql1 & getLotHeaderBasic() _
                    & " Declare @StatusID tinyint=35 " _
                    & " Select s.DefaultLoc,s.WarehouseID,isnull(p.PlantName,dbo.str_label_gen('NF')) as Warehouse,s.Location,s.LocStock+s.RStock as Stock,s.RStock as Reserved," _
                    & " isnull((Select sum(PQty) from sh_pk sh where sh.LocationID=s.LocationID and sh.StatusID=@StatusID),0) as PickList," _
                    & " isnull(loc.LocationCode,dbo.str_label_gen('NF')) as [Type],s.LocationID as LocationID " _
                    & " from inv_sf s " _
                    & " left join plant_description p on s.WarehouseID=p.PlantID " _
                    & " left join inv_loc_ty loc on s.LocationTypeID=loc.LocationTypeID " _
                    & " where s.LotID=@LotID " _
                    & " Select isnull(ty.TransactionType,dbo.str_label_gen('NF')) as [Type],mov.DateLogged as [Date],isnull(p.PlantName,dbo.str_label_gen('NF')) as Warehouse,isnull(sf.Location,dbo.str_label_gen('NF')) as Location, abs(mov.Qty) as Quantity ,mov.Reference " _
                    & " from ar_inv_mov mov " _
                    & " left join inv_trn_ty ty on mov.TypeID=ty.TransactionTypeID " _
                    & " left join inv_sf sf on mov.LocationID=sf.LocationID " _
                    & " left join plant_description p on sf.WarehouseID=p.PlantID " _
                    & " where mov.LotID=@LotID " _
                    & " Order By mov.DateLogged"


            ' Customer Shipments

        ElseIf rptType = "customer_shipments" Then
            ' The shipment and delivery reports do not include the lot-number prefix, so they
            ' filter on RecordID as passed, with 0 turned into -9909, and ignore
            ' AlternativeRecordNo. An rptType outside the four kinds leaves sql empty, Fill
            ' throws, and an empty DataSet is returned.
            sql = "Select w.DispDate as [Date],w.WorkOrder  as [LineNo],w.AccountID as AccountNo,isnull(pl.AccountName,dbo.str_label_gen('NF')) as [Name],w.Disp as Quantity,w.WorkOrderID,w.IssueID" _
               & ",case when w.IssueID<0 then dbo.str_alternate_locs(w.IssueID) else isnull(sh.RefNo,dbo.str_label_gen('NF')) end as IssueNo " _
                & " from ar_oe_lns w " _
                & " left join sl_acc pl on w.AccountID=pl.AccountID " _
                & " left join ar_oe_sh sh on w.IssueID=sh.RecordID  " _
                & " where w.LotID=@LotID " _
                & " order by w.TransactionID"

        ElseIf rptType = "supplier_deliveries" Then
            ' Only ar_lns rows with BuildBuy 1 are listed for the lot, ordered by completion date.
            sql = "Declare @BuildBuy tinyint =1 " _
               & " Select w.DateCompleted as [Date],w.JobNo  as [LineNo],w.SupplierID as AccountNo," _
               & "isnull(pl.AccountName,dbo.str_label_gen('NF')) as [Name],w.Rec as Quantity,w.JobNoID " _
                & " from ar_lns w " _
                & " left join pl_acc pl on w.SupplierID=pl.AccountID " _
                & " where w.LotID=@LotID and BuildBuy=@BuildBuy " _
                & " order by w.DateCompleted"

        End If

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim dt As DataSet = New DataSet
        Try

            Dim sa As New SqlDataAdapter()
            Dim com As SqlCommand = New SqlCommand(sql, Con)
            com.Parameters.Add("@LotID", SqlDbType.Int, 50).Value = RecordID
            com.Parameters.Add("@RecordNo", SqlDbType.NVarChar, 50).Value = AlternativeRecordNo

            com.CommandType = CommandType.Text
            sa.SelectCommand = com

            sa.Fill(dt)

        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error  38 "
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return dt

    End Function

    Private Shared Function getLotIDFromLotNo() As String
        Dim ret As String

        ret = "Set @LotID=isnull((Select Top 1 RecordID from inv_lt where RecordNo=@RecordNo),-9909) "
        Return ret
    End Function

    Private Shared Function getLotHeaderBasic() As String
        Dim ret As String

        ret = " Select ser.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],ser.DateRaised,ser.RecordNo as LotNo,ser.RecordID as LotID,ser.StatusID,isnull(ps.StatusName,dbo.str_label_gen('NF')) as [Status] " _
            & " from inv_lt ser " _
            & " left join inv_in inv on ser.ItemNumber = inv.ItemNumber " _
            & " left join pro_st ps  on ser.StatusID = ps.StatusID " _
            & " where ser.RecordID=@LotID "

        Return ret
    End Function

    ''' <summary>
    ''' Applies one serial-number change chosen by updateAction and returns the scalar from its
    ''' trailing SELECT: 99, or the new serial RecordID for insert, and 0 on a thrown error or
    ''' unknown action.
    ''' </summary>
    Public Shared Function SerialHeaderUpdate(ByVal RecordID As Integer, ByVal LocationID As Integer _
                                           , ByVal ItemNumber As String _
                                           , ByVal RecordNo As String _
                                           , ByVal statusID As Integer, ByVal updateAction As String _
                                           , ByVal UserID As Integer, ByVal userS As String _
                                           , Optional ByVal tran As SqlTransaction = Nothing) As Integer
        Dim result As Integer
        Dim query As String = ""
        result = 99


        If updateAction = "delete" Then
            query = "Delete inv_ser where RecordID=@RecordID Select 99"
        ElseIf updateAction = "insert" Then
            ' insert stores the serial at LocationID with StatusID 34 and returns its identity.
            query = "insert inv_ser(RecordNo,ItemNumber,DateRaised,LocationID,StatusID) " _
                & " Values(@RecordNo,@ItemNumber,getdate(),@LocationID,34)  Select Scope_Identity()"
        ElseIf updateAction = "update_pickstatus" Then
            ' update_pickstatus reuses two inputs: statusID becomes inv_ser.OnPick, and LocationID
            ' is the sh_pk rowID that receives this serial as SerialID; both updates run in the
            ' one batch.
            query = "Update inv_ser set OnPick=@statusID where " & _
                    " RecordID=@RecordID Update sh_pk set SerialID=@RecordID where rowID=@LocationID  Select 99"
        ElseIf updateAction = "update_serial_location" Then
            query = "Update inv_ser set LocationID=@LocationID where " & _
                    " RecordID=@RecordID   Select 99 "

        End If

        ' With tran the command joins the caller's open transaction and leaves its connection open.
        Dim Con As SqlConnection = If(tran Is Nothing, New SqlConnection(My.Settings.connectionString), tran.Connection)
        Dim com As SqlCommand = New SqlCommand(query, Con, tran)

        com.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = RecordID

        com.Parameters.Add("@LocationID", SqlDbType.Int, 50).Value = LocationID
        com.Parameters.Add("@RecordNo", SqlDbType.NVarChar, 50).Value = RecordNo
        com.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        ' statusID is sent as TinyInt and must fit 0 to 255; only the update_pickstatus text reads
        ' it.
        com.Parameters.Add("@StatusID", SqlDbType.TinyInt, 50).Value = statusID
        com.CommandType = CommandType.Text
        Try
            If Con.State <> ConnectionState.Open Then
                Con.Open()
            End If
            result = Convert.ToInt32(com.ExecuteScalar())


        Catch ex As Exception
            result = 0


            Dim msg As String = "InvBsDB, Error 39"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            ' When the caller supplied tran, the connection stays open and nothing is committed or
            ' rolled back here; after a 0 return the caller decides the outcome of its
            ' transaction.
            If Con IsNot Nothing AndAlso tran Is Nothing Then
                Con.Close()
            End If

        End Try


        Return result

    End Function

    Public Shared Function SerialMoveLocations(ByVal dt As DataTable, ByVal LocationID As Integer, ByVal UserID As Integer _
                                               , ByVal userS As String) As Integer
        Dim result As Integer = 99
        Dim query As String = "update inv_ser set LocationID=@LocationID where RecordID=@RecordID"

        ' As in CatalogImageImportFileNames, AcceptChanges followed by the self-assignment marks
        ' every row Modified so sa.Update runs UpdateCommand for each; rows already deleted in dt
        ' are discarded by AcceptChanges and not sent.
        dt.AcceptChanges()
        For i = 0 To dt.Rows.Count - 1
            dt.Rows(i).Item(0) = dt.Rows(i).Item(0)

        Next

        'SqlCommand will complete the update here
        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim sa As New SqlDataAdapter()
        Dim com1 As SqlCommand
        com1 = New SqlCommand(query, Con)
        com1.Parameters.Add("@RecordID", SqlDbType.Int, 50, "SerialID")
        com1.Parameters.Add("@LocationID", SqlDbType.Int, 50).Value = LocationID
        com1.CommandType = CommandType.Text

        Try
            If Con.State <> ConnectionState.Open Then
                Con.Open()
            End If


            sa.UpdateCommand = com1
            ' No transaction wraps the rows, so serials updated before a failing row stay moved. A
            ' SerialID that matches no inv_ser record affects zero rows, which the adapter reports
            ' as a concurrency exception, so the method returns 0 and later rows are not sent.
            sa.Update(dt)

        Catch ex As Exception
            result = 0


            Dim msg As String = "InvBsDB, Error 39.1"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try


        Return result
    End Function

    ''' <summary>
    ''' Lists serials raised in the date range, oldest first. With an item filter the item number
    ''' and description columns and the inv_in join are dropped, since every row then shares that
    ''' item. ItemNoFilter must not be Nothing, because its Length is read before the Try.
    ''' </summary>
    Public Shared Function SerialHeaderList(ByVal fromDate As Date, ByVal tillDate As Date _
                                        , ByVal ItemNoFilter As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim sql As String = ""
        Dim joinItem As String = "ser.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF'))as [Description],"
        Dim joinInv As String = " left join inv_in inv on ser.ItemNumber=inv.ItemNumber "
        Dim filterString As String = ""

        If ItemNoFilter.Length > 0 Then
            filterString = " and ser.ItemNumber=@ItemNumber "
            joinInv = ""
            joinItem = ""

        End If

        sql = "Select ser.DateRaised as [Date Created],ser.RecordNo as SerialNo, " _
            & joinItem _
            & "isnull(ps.StatusName,dbo.str_label_gen('NF')) as [Status], ser.RecordID as SerialID " _
             & " from inv_ser ser " _
             & joinInv _
             & " left join pro_st ps  on ser.StatusID = ps.StatusID " _
             & " where ser.DateRaised between @fromDate and @tillDate " & filterString _
             & " order by ser.DateRaised "

        Dim dt As DataTable = New DataTable("nodata")
        dt.MinimumCapacity = 1
        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Try

            Dim sa As New SqlDataAdapter()
            Dim com As SqlCommand = New SqlCommand(sql, Con)
            com.Parameters.Add("@fromDate", SqlDbType.DateTime2).Value = fromDate
            com.Parameters.Add("@tillDate", SqlDbType.DateTime2).Value = tillDate
            com.Parameters.Add("@ItemNumber", SqlDbType.VarChar).Value = ItemNoFilter

            com.CommandType = CommandType.Text
            sa.SelectCommand = com

            sa.Fill(dt)

        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error  40 "
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Lists the serials of ItemNumber at StatusID, oldest first, with warehouse, location, issue
    ''' date and OnPick.
    ''' </summary>
    Public Shared Function SerialHeaderbyLocation(ByVal LocationID As Integer, ByVal ItemNumber As String _
                                                  , ByVal StatusID As Integer, ByVal UserID As Integer _
                                                  , ByVal userS As String) As DataTable
        Dim sql As String


        ' A negative ser.LocationID is shown through dbo.str_alternate_locs instead of an inv_sf
        ' location name.
        sql = "Select ser.RecordNo as SerialNo,isnull(p.PlantName,dbo.str_label_gen('NF')) as Warehouse, " _
                & "case when ser.LocationID<0 then dbo.str_alternate_locs(ser.LocationID)" _
                & " else isnull(sf.Location,dbo.str_label_gen('NF')) end as Location,ser.DateRaised as [DateIssued],ser.OnPick,ser.RecordID as SerialID,ser.LocationID " _
                & " from inv_ser ser " _
                & " left join inv_sf sf on ser.LocationID=sf.LocationID " _
                & " left join plant_description p on sf.WarehouseID=p.PlantID " _
                & " where ser.ItemNumber=@ItemNumber and ser.StatusID=@StatusID " _
                & " order by ser.DateRaised "


        Dim dt As DataTable = New DataTable("nodata")
        dt.MinimumCapacity = 1
        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Try

            Dim sa As New SqlDataAdapter()
            Dim com As SqlCommand = New SqlCommand(sql, Con)
            com.Parameters.Add("@LocationID", SqlDbType.Int).Value = LocationID
            com.Parameters.Add("@StatusID", SqlDbType.TinyInt).Value = StatusID
            com.Parameters.Add("@ItemNumber", SqlDbType.VarChar).Value = ItemNumber

            com.CommandType = CommandType.Text
            sa.SelectCommand = com

            sa.Fill(dt)

        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error  40.1 "
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return dt

    End Function

    Public Shared Function SerialRecord(ByVal RecordID As Integer, ByVal AlternativeRecordNo As String _
                               , ByVal rptType As String, ByVal UserID As Integer, ByVal userS As String) As DataSet

        'rpt type could be
        'header_validate
        'header_full
        Dim sql As String = ""
        Dim sql1 As String = ""


        ' 0 is replaced by -9909, the fallback of the serial-number lookup, and the lookup is
        ' prepended when AlternativeRecordNo has text and RecordID is 0 or less;
        ' AlternativeRecordNo must not be Nothing. An unknown rptType leaves sql empty and returns
        ' an empty DataSet after logging.
        If RecordID = 0 Then RecordID = -9909
        If AlternativeRecordNo.Length > 0 And RecordID <= 0 Then
            sql1 = getSerialIDFromSerialNo()
        End If

        If rptType = "header_validate" Then
            sql = sql1 & " Select ser.ItemNumber,ser.DateRaised,ser.RecordNo as SerialNo,ser.RecordID as SerialID,ser.LocationID,ser.OnPick " _
                & " from inv_ser ser" _
                & " where ser.RecordID=@RecordID "

        ElseIf rptType = "header_full" Then
            sql = sql1 & getSerialHeader()

        End If

        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim dt As DataSet = New DataSet
        Try

            Dim sa As New SqlDataAdapter()
            Dim com As SqlCommand = New SqlCommand(sql, Con)
            com.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = RecordID
            com.Parameters.Add("@RecordNo", SqlDbType.NVarChar, 50).Value = AlternativeRecordNo

            com.CommandType = CommandType.Text
            sa.SelectCommand = com

            sa.Fill(dt)

        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error  41 "
            ErrorLog.WriteMsg(msg, ex, False)

        Finally

            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return dt

    End Function

    Private Shared Function getSerialIDFromSerialNo() As String
        Dim ret As String

        ret = "Set @RecordID=isnull((Select Top 1 RecordID from inv_ser where RecordNo=@RecordNo),-9909) "
        Return ret
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Object, which the &amp; in SerialRecord
    ''' converts back to text. The text holds three SELECTs: Tables(0) the serial header, Tables(1)
    ''' ar_lns rows for the serial, Tables(2) ar_oe_lns rows, both ordered by TransactionID. A
    ''' negative LocationID or IssueID is shown through dbo.str_alternate_locs.
    ''' </summary>
    Private Shared Function getSerialHeader()
        Dim ret As String

        ret = " Select ser.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],ser.DateRaised,ser.RecordNo as SerialNo,ser.RecordID as SerialID,isnull(p.PlantName,'') as Warehouse, " _
                & "case when ser.LocationID<0 then dbo.str_alternate_locs(ser.LocationID) else isnull(sf.Location,dbo.str_label_gen('NF')) end as Location,isnull(ps.StatusName,dbo.str_label_gen('NF')) as [Status],ser.OnPick " _
                & " from inv_ser ser " _
                & " left join pro_st ps  on ser.StatusID = ps.StatusID " _
                & " left join inv_in inv on ser.ItemNumber = inv.ItemNumber " _
                & " left join inv_sf sf on ser.LocationID=sf.LocationID " _
                & " left join plant_description p on sf.WarehouseID=p.PlantID " _
                & " where ser.RecordID=@RecordID " _
                & " Select w.DateCompleted as [DateReceived],w.JobNo  as [LineNo],w.SupplierID as AccountNo,w.DelNoteNo," _
                & "isnull(pl.AccountName,dbo.str_label_gen('NF')) as [Name],w.Rec as Quantity,w.JobNoID,isnull(p.PlantName,'') as Warehouse," _
                & " case when w.LocationID<0 then dbo.str_alternate_locs(w.LocationID) else isnull(sf.Location,dbo.str_label_gen('NF')) end as Location  from ar_lns w " _
                & " left join pl_acc pl on w.SupplierID=pl.AccountID " _
                & " left join inv_sf sf on w.LocationID=sf.LocationID " _
                & " left join plant_description p on sf.WarehouseID=p.PlantID " _
                & " where w.SerialID=@RecordID " _
                & " order by w.TransactionID " _
                & " Select w.DispDate as [DateShipped],w.WorkOrder  as [LineNo],w.AccountID as AccountNo" _
                & ",isnull(pl.AccountName,dbo.str_label_gen('NF')) as [Name],w.Disp as Quantity,w.WorkOrderID" _
                & ",isnull(p.PlantName,'') as Warehouse, case when w.LocationID<0 then dbo.str_alternate_locs(w.LocationID)" _
                & " else isnull(sf.Location,dbo.str_label_gen('NF')) end as Location" _
                & ",case when w.IssueID<0 then dbo.str_alternate_locs(w.IssueID) else isnull(r.RefNo,dbo.str_label_gen('NF'))" _
                & " end as ShipNo,w.IssueID as ShipRecordID,w.WorkOrderID " _
                & " from ar_oe_lns w " _
                & " left join sl_acc pl on w.AccountID=pl.AccountID " _
                & " left join inv_sf sf on w.LocationID=sf.LocationID " _
                & " left join plant_description p on sf.WarehouseID=p.PlantID " _
                & " left join ar_oe_sh r on w.IssueID=r.RecordID  " _
                & " where w.SerialID=@RecordID " _
                & " order by w.TransactionID"

        Return ret
    End Function

    ''' <summary>
    ''' Lists the serialised lines of one shipment: ar_oe_lns rows whose IssueID equals
    ''' AlternateShipRecordID, inner-joined to inv_ser so lines without a matching serial are left
    ''' out.
    ''' </summary>
    Public Shared Function SerialShippingSerialisedLoad(ByVal WorkOrderID As Integer _
                                              , ByVal AlternateShipRecordID As Integer _
                                              , ByVal SerialID As Integer _
                                              , ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim sql As String
        sql = " Select oe.WorkOrder as [LineNo],ser.RecordNo as SerialNo,ser.RecordID as SerialID,oe.WorkOrderID,oe.IssueID " _
            & " from ar_oe_lns oe " _
            & " join inv_ser ser on oe.SeriaLID = ser.RecordID " _
            & " where oe.IssueID=@ShipRecordID "


        Dim Con As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim sa As New SqlDataAdapter()
        Dim dt As DataTable = New DataTable("nodata")
        ' MinimumCapacity 25 only pre-sizes the table; it adds no rows.
        dt.MinimumCapacity = 25

        Dim com As SqlCommand = New SqlCommand(sql, Con)
        com.Parameters.Add("@WorkOrderID", SqlDbType.Int, 50).Value = WorkOrderID
        com.Parameters.Add("@ShipRecordID", SqlDbType.Int, 50).Value = AlternateShipRecordID
        com.Parameters.Add("@SerialID", SqlDbType.Int, 50).Value = SerialID

        com.CommandType = CommandType.Text
        Try
            If Con.State <> ConnectionState.Open Then
                Con.Open()
            End If
            sa.SelectCommand = com
            sa.Fill(dt)

        Catch ex As Exception

            Dim msg As String = "InvBsDB, Error 42"
            ErrorLog.WriteMsg(msg, ex, False)

        Finally


            If Con IsNot Nothing Then
                Con.Close()
            End If

        End Try

        Return dt

    End Function

End Class
