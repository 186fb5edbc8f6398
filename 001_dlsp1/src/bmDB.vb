' Reads and changes bill-of-materials data for an item. Each shared function opens its own
' connection from My.Settings.connectionString, runs one stored procedure or SQL batch, and closes
' the connection in Finally. Failures are logged through ErrorLog and come back as an empty table
' named "nodata" or a 0 result, never as an exception. PairUpdate writes parent–child quantities
' to bm_prs and logs each change to ar_bm_rev with TypeID 1 for an add, 2 for a removal and 3 for
' a quantity change. RevisionsLoad reads those revision rows back, and uses getSQLBomRevs when
' revisions for the whole structure below the item are wanted.
Imports System.Data.SqlClient

Public Class bmDB
    ''' <summary>
    ''' Runs the bm_assy_nos stored procedure for ItemNumber and returns whatever rows it produces.
    ''' </summary>
    Public Shared Function WhereUsed(ItemNumber As String, UserID As Integer, userS As String) As DataTable


        Dim bm_conn As SqlConnection
        Dim SQLcm As SqlCommand
        Dim SQLda As SqlDataAdapter


        ' The table is created before the query runs, so a failed Fill still gives the caller an
        ' empty, non-null table named "nodata".
        Dim dt As New DataTable("nodata")
        SQLda = New SqlDataAdapter()

        bm_conn = New SqlConnection(My.Settings.connectionString)
        SQLcm = New SqlCommand("bm_assy_nos", bm_conn)
        SQLcm.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        SQLcm.CommandType = CommandType.StoredProcedure
        SQLda.SelectCommand = SQLcm

        Try
            ' When the connection starts closed, SqlDataAdapter.Fill opens and closes it itself,
            ' so no explicit Open is needed; the Close in Finally only guards the connection.
            SQLda.Fill(dt)
        Catch ex As Exception
            ErrorLog.WriteMsg("bmDB , Error 1", ex, False)

        Finally
            If bm_conn IsNot Nothing Then
                bm_conn.Close()
            End If
        End Try
        Return dt

    End Function

    Public Shared Function ItemBomLoad(ItemNumber As String, ShowChildItemsOnly As String, UserID As Integer, userS As String) As DataTable

        Dim bm_conn As SqlConnection
        Dim SQLcm As SqlCommand
        Dim SQLda As SqlDataAdapter
        Dim dt As DataTable
        Dim str As String = ""
        Dim cont As Integer = 0

        ' The comparison is exact and case-sensitive. Any value other than "yes" or "no" leaves
        ' str empty. The command then has no text, Fill throws, and the function logs the error
        ' and returns the empty table.
        If ShowChildItemsOnly = "yes" Then
            str = "bm_childitems"
        ElseIf ShowChildItemsOnly = "no" Then
            str = "bm_basic"
        End If


        dt = New DataTable("nodata")
        SQLda = New SqlDataAdapter()


        bm_conn = New SqlConnection(My.Settings.connectionString)
        SQLcm = New SqlCommand(str, bm_conn)
        SQLcm.CommandType = CommandType.StoredProcedure
        SQLcm.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        SQLda.SelectCommand = SQLcm

        Try
            SQLda.Fill(dt)
        Catch ex As Exception
            ErrorLog.WriteMsg("bmDB , Error 2", ex, False)

        Finally
            If bm_conn IsNot Nothing Then
                bm_conn.Close()
            End If
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Pairs the update.
    ''' </summary>
    ''' <param name="ItemNumber">The item number.</param>
    ''' <param name="ChildItem">The child item.</param>
    ''' <param name="Qty">The qty.</param>
    ''' <param name="updateAction">The update action.</param>
    ''' <param name="UserID">The user identifier.</param>
    ''' <returns></returns>
    Public Shared Function PairUpdate(ItemNumber As String, ChildItem As String, Qty As Integer, updateAction As String, UserID As Integer, userS As String) As Integer
        ' Returns the code produced by the batch's final SELECT: 99 when done, 9 when parent and
        ' child are the same item, 11 when the reverse pair already exists, and 0 when anything
        ' throws.
        Dim result As Integer
        Dim bm_conn As SqlConnection
        Dim SQLcm As SqlCommand
        Dim sql As String = ""

        If updateAction = "update" Then

            ' The old quantity is read before the update so the signed difference can be logged.
            ' Example: old 4, new 6 gives a QTYINCREASED note with "2 => 6". Equal quantities log
            ' nothing. A missing pair leaves @oldQty NULL, so neither comparison is true; no
            ' revision is written, yet 99 is still returned.
            sql = "Declare @oldQty int =(Select Qty from bm_prs where ItemNumber=@ItemNumber and ChildItem=@ChildItem) " _
            & " update bm_prs set Qty=@Qty,LastUpdated=getdate() where ItemNumber=@ItemNumber and ChildItem=@ChildItem " _
            & " if (@Qty>@oldQty ) Begin " _
            & " INSERT ar_bm_rev(ItemNumber,ItemNumber2, RevNote, DateRaised,TypeID) VALUES (@ItemNumber,@ChildItem,dbo.str_change_log('QTYINCREASED')+' '+convert(nvarchar(50),@Qty-@oldQty)+ ' => '+convert(varchar(50),@Qty),getdate(),3) " _
            & " End " _
            & " if (@Qty<@oldQty ) Begin " _
            & " INSERT ar_bm_rev(ItemNumber,ItemNumber2, RevNote, DateRaised,TypeID) VALUES (@ItemNumber,@ChildItem,dbo.str_change_log('QTYDECREASED')+' '+convert(nvarchar(50),@Qty-@oldQty)+ ' => '+convert(varchar(50),@Qty),getdate(),3) " _
            & " End " _
            & " Select 99"

        ElseIf updateAction = "delete" Then
            ' The quantity is captured before the delete because the row is gone afterwards.
            ' @@ROWCOUNT is tested immediately after the delete, so a revision is written only
            ' when a row was actually removed.
            sql = "Declare @oldQty int =(Select Qty from bm_prs where ItemNumber=@ItemNumber and ChildItem=@ChildItem) " _
            & " Delete bm_prs where ItemNumber = @ItemNumber and ChildItem = @ChildItem " _
            & " if (@@ROWCOUNT>0) INSERT ar_bm_rev(ItemNumber,ItemNumber2, RevNote, DateRaised,TypeID) VALUES (@ItemNumber,@ChildItem,dbo.str_change_log('BOMITEMREMOVE')+' '+convert(nvarchar(50),@oldQty),getdate(),2) " _
            & " Select 99"
        ElseIf updateAction = "insert" Then
            ' Return ends the batch early, so neither guard case inserts anything. Only a
            ' self-reference and the direct reverse pair are checked. Example: if B already lists
            ' A as its child, adding A→B returns 11.
            sql = "If (@ItemNumber=@ChildItem) Begin " _
            & " Select 9 Return End " _
            & " if exists (Select * from bm_prs where ItemNumber=@ChildItem and ChildItem=@ItemNumber) Begin " _
            & " Select 11 Return End " _
            & " INSERT bm_prs(ItemNumber, ChildItem, Qty, LastUpdated) VALUES (@ItemNumber, @ChildItem,@Qty,getdate()) " _
            & " INSERT ar_bm_rev(ItemNumber,ItemNumber2, RevNote, DateRaised,TypeID)  VALUES (@ItemNumber,@ChildItem,dbo.str_change_log('BOMITEMADDED')+' '+convert(nvarchar(50),@Qty),getdate(),1) " _
            & " Select 99"
        End If

        bm_conn = New SqlConnection(My.Settings.connectionString)
        SQLcm = New SqlCommand(sql, bm_conn)
        SQLcm.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
        SQLcm.Parameters.Add("@ChildItem", SqlDbType.VarChar, 50).Value = ChildItem
        SQLcm.Parameters.Add("@Qty", SqlDbType.Int, 50).Value = Qty
        SQLcm.Parameters.Add("@UserID", SqlDbType.Int, 50).Value = UserID

        SQLcm.CommandType = CommandType.Text

        Try
            bm_conn.Open()
            ' Convert.ToInt32 turns a Nothing scalar into 0, so an empty result reads the same as
            ' a failure.
            result = Convert.ToInt32(SQLcm.ExecuteScalar())

        Catch ex As Exception
            result = 0
            ErrorLog.WriteMsg("bmDB , Error 3", ex, False)
        Finally
            If bm_conn IsNot Nothing Then
                bm_conn.Close()
            End If
        End Try

        Return result
    End Function


    Public Shared Function RevisionsLoad(ItemNumber As String, rptType As Integer, ShowAll As Boolean, fromDate As Date, tillDate As Date, UserID As Integer, userS As String) As DataTable
        Dim str As String = ""
        Dim dtRange As String = ""

        ' dtRange ends in "and" so it can sit directly before the item condition. With ShowAll
        ' set, the window is omitted, but @fromDate and @tillDate are still added as parameters.
        ' Example: WHERE bm.DateRaised between @fromDate and @tillDate and
        ' bm.ItemNumber=@ItemNumber.
        If Not ShowAll Then
            dtRange = " bm.DateRaised between @fromDate and @tillDate and "
        End If

        ' rptType 0 lists only the revisions recorded against this item itself, all at Depth "1".
        ' Any other value expands the structure through getSQLBomRevs.
        If rptType = 0 Then
            str = "Select convert(varchar(50),1) as Depth,bm.ItemNumber2 as ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF'))as [Description], bm.RevNote as Revision,convert(datetime2(0),bm.DateRaised) as [Date]," _
            & "case bm.TypeID when 1 then 'Add' when 2 then 'Remove' else 'Update' end as [Type]  " _
            & " from ar_bm_rev bm left join inv_in inv on bm.ItemNumber2=inv.ItemNumber " _
            & " where " & dtRange & " bm.ItemNumber=@ItemNumber order by bm.DateRaised"
        Else
            str = getSQLBomRevs(rptType, dtRange)

        End If

        Dim dt As New DataTable("nodata")
        Dim SQLda As SqlDataAdapter
        Dim SQLcm As SqlCommand

        Dim bm_conn As SqlConnection

        SQLda = New SqlDataAdapter()
        bm_conn = New SqlConnection(My.Settings.connectionString)
        SQLcm = New SqlCommand(str, bm_conn)
        SQLcm.CommandType = CommandType.Text
        SQLcm.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber

        SQLcm.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        SQLcm.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        SQLda.SelectCommand = SQLcm

        Try
            SQLda.Fill(dt)
        Catch ex As Exception
            ErrorLog.WriteMsg("bmDB , Error 5", ex, False)

        Finally
            If bm_conn IsNot Nothing Then
                bm_conn.Close()
            End If
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' filter selects the revision type, matching the TypeIDs PairUpdate writes: 1 all, 2 adds, 3
    ''' removals, 4 quantity updates. Any other number adds no type condition and behaves like 1.
    ''' </summary>
    Private Shared Function getSQLBomRevs(filter As Integer, sqlDate As String) As String
        Dim typeID As String = ""

        If filter = 1 Then
            'All
            typeID = ""
        ElseIf filter = 2 Then
            'add
            typeID = " and bm.TypeID=1 "
        ElseIf filter = 3 Then
            'rem
            typeID = " and bm.TypeID=2 "
        ElseIf filter = 4 Then
            'upd
            typeID = " and bm.TypeID=3 "
        End If

        ' The batch stores bm_basic's output in @temp; INSERT…EXEC requires @temp's columns to
        ' match that result set. The cursor fetches each row's Depth and ItemNumber into
        ' @ItemNumber itself, overwriting the parameter, so each pass collects revisions for that
        ' component one level deeper. Example: a component at depth 2 yields revision rows with
        ' Depth 3.
        Dim sql As String = "Declare @depth int " _
            & " Declare @rev table (Depth varchar(50),ItemNumber varchar(50),Revision nvarchar(250), DateRaised datetime2(1),TypeID tinyint) " _
            & " Declare @temp table (Depth varchar(50),ItemNumber varchar(50), Description nvarchar(100),Quantity int, Total int, UnitValue decimal(19,2),Unit nvarchar(50),ParentItem nvarchar(75),Path nvarchar(max),LastUpdated datetime2(2),Levels nvarchar(75)) " _
            & " insert @temp execute bm_basic @ItemNumber " _
            & " Declare c cursor fast_forward " _
            & " for select convert(int,Depth), ItemNumber from @temp " _
            & " open c " _
            & " fetch next from c into @depth,@ItemNumber " _
            & " While (@@fetch_status=0) Begin " _
            & " insert @rev Select @depth+1 as Depth,bm.ItemNumber2 as ItemNumber, bm.RevNote as Revision,bm.DateRaised,bm.typeID " _
            & " from ar_bm_rev bm where " _
            & sqlDate _
            & " bm.ItemNumber=@ItemNumber " _
            & typeID _
            & " order by bm.DateRaised " _
            & " fetch next from c into @depth,@ItemNumber End close c deallocate c " _
            & " Select bm.Depth,bm.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],bm.Revision,convert(datetime2(0),bm.DateRaised) as [Date]," _
            & " case bm.TypeID when 1 then 'Add' when 2 then 'Remove' else 'Update' end as [Type]  " _
            & " from @rev bm  left join inv_in inv On bm.ItemNumber=inv.ItemNumber"

        Return sql
    End Function


End Class
