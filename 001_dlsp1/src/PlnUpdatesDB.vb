' Updates and reads job records keyed by JobNoID, held in pro_cur with history in ar_lns. Each
' Shared function opens its own SqlConnection from My.Settings.connectionString and usually begins
' a transaction. It then runs a stored procedure or an inline T-SQL batch, commits and closes. The
' update functions report through an integer: 99, or a status the database hands back, when the
' work completed, and 0 after an exception was rolled back and passed to ErrorLog.WriteMsg with a
' per-method tag. No state is kept between calls, so the functions can be called in any order.
' loadJobNoDetails is the one reader; it returns a DataSet and appends the query from
' getSQLJobCompletedLines to its batch.
Imports System.Data
Imports System.Data.SqlClient
Imports gartara

Public Class PlnUpdatesDB
    ''' <summary>
    ''' Links job JobNoID into the batch job BatchID with one T-SQL batch run inside a transaction,
    ''' so either every update and insert lands or none does.
    ''' </summary>
    Public Shared Function BatchAddJobAllocation(ByVal JobNoID As Integer, ByVal BatchID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
        ' The function name doubles as the result variable: it starts at 99 and only the Catch
        ' lowers it to 0. The other update functions follow the same convention.
        BatchAddJobAllocation = 99
        ' The batch reads the batch row first so its JobNo, AckDate and AccountID can be copied
        ' onto the job. The job's quantity is OrQty minus RINVQty, e.g. OrQty 10 and RINVQty 4 put
        ' 6 into pro_batch.Qty. The job's uomID comes from its inv_in item, or -1 when no such
        ' item row exists. oe_lns rows are touched only when the job's OrderSourceID is 201. Two
        ' ar_lns_chgs rows are written, one under each JobNoID, each naming the other side. If a
        ' Select finds no row, its variables stay NULL.
        Dim sqlStmt As String = " Declare @OrderSourceID int,@OrderQty int,@ItemNumber varchar(50),@JobNo nvarchar(50),@WorkOrderID int,@BatchNo nvarchar(50),@BAckDate nvarchar(100),@AccountID int " & _
                                " Select @BatchNo=JobNo,@BAckDate=AckDate,@AccountID=AccountID from pro_cur where JobNoID= @BatchID " & _
                                " Select @OrderSourceID=OrderSourceID,@OrderQty=OrQty-RINVQty,@ItemNumber=ItemNumber,@JobNo=JobNo,@WorkOrderID=WorkOrderID from pro_cur where JobNoID=@JobNoID " & _
                                " Update pro_cur set StockOrderX=1,AckDate=@BAckDate,StatusID=99, uomMultiple=1,uomID=isnull((select inv.uomID from inv_in inv where inv.ItemNumber=@ItemNumber),-1),AccountID=@AccountID where JobNoID=@JobNoID " & _
                                " Update pro_cur set Batch=1 where  JobNoID=@BatchID " & _
                                " If (@OrderSourceID=201)Begin " & _
                                " Update oe_lns set AckDate=@BAckDate,StatusID=99 where WorkOrderID=@WorkOrderID " & _
                                " End " & _
                                " insert pro_batch (BatchID,JobNoID,Qty) " & _
                                " Values(@BatchID,@JobNoID,@OrderQty) " & _
                                " insert ar_lns_chgs(JobNoID,Remarks,LastUpdated) " & _
                                " values(@JobNoID,dbo.str_change_log('BATCHADD')+' '+@BatchNo,getdate()) " & _
                                " insert ar_lns_chgs(JobNoID,Remarks,LastUpdated) " & _
                                " values(@BatchID,@JobNo+' '+dbo.str_change_log('BATCHADD'),getdate())"
        ' The connection is opened and the transaction begun before Try, so a failure there
        ' reaches the caller as an exception instead of a 0 result.
        Dim con As New SqlConnection(My.Settings.connectionString)
        Dim tran As SqlTransaction
        Dim command As SqlCommand
        con.Open()
        tran = con.BeginTransaction
        ' The command must carry tran, because SqlClient refuses to run a command on a connection
        ' with a pending local transaction unless that transaction is assigned to it.
        command = New SqlCommand(sqlStmt, con, tran)
        command.Parameters.Add("@JobNoID", System.Data.SqlDbType.Int, 50).Value = JobNoID
        command.Parameters.Add("@BatchID", System.Data.SqlDbType.Int, 50).Value = BatchID
        command.CommandType = CommandType.Text
        Try
            ' Any error raised by the batch surfaces here, and the rollback in Catch then undoes
            ' whatever statements had already run.
            command.ExecuteNonQuery()
            tran.Commit()
        Catch ex As Exception
            BatchAddJobAllocation = 0
            tran.Rollback()
            Dim msg As String = "PlnUpdatesDB , Error 1 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            ' Close runs after either commit or rollback, so the connection is released on both
            ' paths.
            If Not (con Is Nothing) Then
                con.Close()
            End If
        End Try
        Return BatchAddJobAllocation
    End Function
    ''' <summary>
    ''' Runs pln_batch_alloc_rem for JobNoID inside its own transaction. All the data work is done
    ''' by that procedure, and this wrapper returns 99 on completion or 0 after a rollback.
    ''' </summary>
    Public Shared Function BatchRemoveJobAllocation(ByVal JobNoID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
        BatchRemoveJobAllocation = 99

        Dim con As New SqlConnection(My.Settings.connectionString)
        Dim tran As SqlTransaction
        Dim command As SqlCommand
        con.Open()
        tran = con.BeginTransaction
        command = New SqlCommand("pln_batch_alloc_rem", con, tran)
        command.Parameters.Add("@JobNoID", System.Data.SqlDbType.Int, 50).Value = JobNoID
        command.CommandType = CommandType.StoredProcedure
        Try
            command.ExecuteNonQuery()
            tran.Commit()
        Catch ex As Exception
            tran.Rollback()
            BatchRemoveJobAllocation = 0
            Dim msg As String = "PlnUpdatesDB , Error 1a "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (con Is Nothing) Then
                con.Close()
            End If
        End Try
        Return BatchRemoveJobAllocation
    End Function
    ''' <summary>
    ''' Runs pln_jobno_delete for JobNoID in its own transaction. It returns 99, or 0 when the
    ''' procedure raised an error and its work was rolled back.
    ''' </summary>
    Public Shared Function deleteJobNo(ByVal JobNoID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
        deleteJobNo = 99

        Dim con As New SqlConnection(My.Settings.connectionString)
        Dim tran As SqlTransaction
        Dim command As SqlCommand
        con.Open()
        tran = con.BeginTransaction
        command = New SqlCommand("pln_jobno_delete", con, tran)
        command.Parameters.Add("@JobNoID", System.Data.SqlDbType.Int, 50).Value = JobNoID
        command.CommandType = CommandType.StoredProcedure
        Try
            command.ExecuteNonQuery()
            tran.Commit()
        Catch ex As Exception
            deleteJobNo = 0
            tran.Rollback()
            Dim msg As String = "PlnUpdatesDB , Error 2 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (con Is Nothing) Then
                con.Close()
            End If
        End Try
        Return deleteJobNo
    End Function
    ''' <summary>
    ''' Dispatches on updateAction. "update_all" sends every editable field to pln_line_update in a
    ''' transaction, and "update_reserveLine" changes only pro_cur.reservLine. Any other value does
    ''' nothing and returns 99. Both branches log with the tag "Error 3".
    ''' </summary>
    Public Shared Function updateJobNo(ByVal JobNoID As Integer, ByVal NewAckDate As String, ByVal StatusID As Integer, ByVal BuildBuy As Boolean, ByVal reserveLine As Boolean, ByVal isBatch As Boolean, ByVal updateAction As String, ByVal DateReq As Date, ByVal UserID As Integer, ByVal userS As String) As Integer
        updateJobNo = 99
        If updateAction = "update_all" Then
            ' BuildBuy is turned into 0 or 1 because the procedure takes it as TinyInt, e.g. True
            ' gives 1.
            Dim BuildBuyID As Integer = 0
            If BuildBuy = True Then
                BuildBuyID = 1
            End If

            Dim con As New SqlConnection(My.Settings.connectionString)
            Dim tran As SqlTransaction
            Dim command As SqlCommand
            con.Open()
            tran = con.BeginTransaction
            Try
                command = New SqlCommand("pln_line_update", con, tran)
                command.Parameters.Add("@JobNoID", System.Data.SqlDbType.Int, 50).Value = JobNoID
                ' The acknowledgement is passed as text of up to 75 characters, not as a date, so
                ' the caller's string reaches the procedure unchanged.
                command.Parameters.Add("@AckDate", System.Data.SqlDbType.NVarChar, 75).Value = NewAckDate
                ' A StatusID outside 0 to 255 cannot be converted to TinyInt. That failure happens
                ' inside Try, so it rolls back and returns 0.
                command.Parameters.Add("@StatusID", System.Data.SqlDbType.TinyInt, 50).Value = StatusID
                command.Parameters.Add("@BuildBuy", System.Data.SqlDbType.TinyInt, 50).Value = BuildBuyID
                command.Parameters.Add("@reserveLine", System.Data.SqlDbType.Bit, 50).Value = reserveLine
                command.Parameters.Add("@isBatch", System.Data.SqlDbType.Bit, 50).Value = isBatch
                ' DateTime2 accepts the whole .NET Date range, so DateReq is not limited to the
                ' narrower datetime range.
                command.Parameters.Add("@DateReq", System.Data.SqlDbType.DateTime2, 50).Value = DateReq
                command.CommandType = CommandType.StoredProcedure
                command.ExecuteNonQuery()
                tran.Commit()
            Catch ex As Exception
                tran.Rollback()
                updateJobNo = 0
                Dim msg As String = "PlnUpdatesDB , Error 3 "
                ErrorLog.WriteMsg(msg, ex, False)
            Finally
                If Not (con Is Nothing) Then
                    con.Close()
                End If
            End Try
        End If
        If updateAction = "update_reserveLine" Then
            ' No transaction is opened here because the branch runs a single UPDATE statement,
            ' which is atomic on its own.
            Dim con As New SqlConnection(My.Settings.connectionString)
            Dim command As SqlCommand
            con.Open()
            Try
                command = New SqlCommand("update pro_cur set reservLine=@reserveLine where JobNoID=@JobNoID", con)
                command.Parameters.Add("@JobNoID", System.Data.SqlDbType.Int, 50).Value = JobNoID
                command.Parameters.Add("@reserveLine", System.Data.SqlDbType.Bit, 50).Value = reserveLine
                command.CommandType = CommandType.Text
                command.ExecuteNonQuery()
            Catch ex As Exception
                updateJobNo = 0
                Dim msg As String = "PlnUpdatesDB , Error 3 "
                ErrorLog.WriteMsg(msg, ex, False)
            Finally
                If Not (con Is Nothing) Then
                    con.Close()
                End If
            End Try
        End If
        Return updateJobNo

    End Function

    Public Shared Function updateJobNoStatus(ByVal JobNoID As Integer, ByVal StatusID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
        updateJobNoStatus = 99
        Dim con As New SqlConnection(My.Settings.connectionString)
        Dim command As SqlCommand
        con.Open()
        Try
            command = New SqlCommand("pln_job_status", con)
            command.Parameters.Add("@JobNoID", System.Data.SqlDbType.Int, 50).Value = JobNoID
            ' As in updateJobNo, a StatusID outside 0 to 255 fails the TinyInt conversion and ends
            ' in the Catch.
            command.Parameters.Add("@NewStatusID", System.Data.SqlDbType.TinyInt, 50).Value = StatusID
            command.CommandType = CommandType.StoredProcedure
            command.ExecuteNonQuery()
        Catch ex As Exception
            updateJobNoStatus = 0
            Dim msg As String = "PlnUpdatesDB , Error 4 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (con Is Nothing) Then
                con.Close()
            End If
        End Try
        Return updateJobNoStatus

    End Function
    ''' <summary>
    ''' Sends a new quantity for the job to pln_line_qtyupdate. Unlike the other updates, it returns
    ''' the value the procedure selects instead of a fixed 99.
    ''' </summary>
    Public Shared Function updateJobNoQtyOnly(ByVal JobNoID As Integer, ByVal OrderQty As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
        updateJobNoQtyOnly = 99
        Dim con As New SqlConnection(My.Settings.connectionString)
        Dim tran As SqlTransaction
        Dim command As SqlCommand
        con.Open()
        tran = con.BeginTransaction
        Try
            command = New SqlCommand("pln_line_qtyupdate", con, tran)
            command.Parameters.Add("@JobNoID", System.Data.SqlDbType.Int, 50).Value = JobNoID
            command.Parameters.Add("@NewQty", System.Data.SqlDbType.Int, 50).Value = OrderQty
            command.CommandType = CommandType.StoredProcedure
            ' ExecuteScalar reads the first column of the first row. If the procedure returns no
            ' row, Convert.ToInt32 turns Nothing into 0 and the transaction still commits, so a 0
            ' from this function does not on its own mean a rollback.
            updateJobNoQtyOnly = Convert.ToInt32(command.ExecuteScalar())
            tran.Commit()
        Catch ex As Exception
            tran.Rollback()
            updateJobNoQtyOnly = 0
            Dim msg As String = "PlnUpdatesDB , Error 5 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (con Is Nothing) Then
                con.Close()
            End If
        End Try
        Return updateJobNoQtyOnly
    End Function


    Public Shared Function AddtoAssemblyOrder(ByVal ItemNumber As String, ByVal OrderQty As Integer, ByVal ParentItem As String, ByVal ParentJobNoID As Integer, ByVal AssyQty As Integer, ByVal UserID As Integer, ByVal UserS As String) As Integer
        AddtoAssemblyOrder = 99
        Dim con As New SqlConnection(My.Settings.connectionString)
        Dim tran As SqlTransaction
        Dim command As SqlCommand
        con.Open()
        tran = con.BeginTransaction
        Try
            command = New SqlCommand("pln_add_assywo", con, tran)
            command.CommandType = CommandType.StoredProcedure
            command.Parameters.Add("@ItemNumber", System.Data.SqlDbType.VarChar, 50).Value = ItemNumber
            command.Parameters.Add("@OrderQty", System.Data.SqlDbType.Int, 50).Value = OrderQty
            command.Parameters.Add("@ParentJobID", System.Data.SqlDbType.Int, 50).Value = ParentJobNoID
            command.Parameters.Add("@AssyQty", System.Data.SqlDbType.Int, 50).Value = AssyQty

            ' CObj forces the (name, value) constructor, so 99 becomes the parameter's starting
            ' value with its type inferred as Int. If the procedure leaves @isOK alone, 99 comes
            ' back.
            Dim parameter As SqlParameter = New SqlParameter("@isOK", CObj(AddtoAssemblyOrder))
            parameter.Direction = ParameterDirection.InputOutput
            command.Parameters.Add(parameter)
            command.ExecuteNonQuery()
            ' The status is read before Commit, and whatever value the procedure reports is
            ' committed as is. Only an exception triggers the rollback and 0.
            AddtoAssemblyOrder = Integer.Parse(CStr(command.Parameters.Item("@isOK").Value))
            tran.Commit()
        Catch ex As Exception
            AddtoAssemblyOrder = 0
            tran.Rollback()
            Dim msg As String = "PlnUpdatesDB , Error 6 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (con Is Nothing) Then
                con.Close()
            End If
        End Try
        Return AddtoAssemblyOrder
    End Function
    ''' <summary>
    ''' Loads one job into a DataSet whose first table is named "record". With ValidateOnly False
    ''' the batch yields three result sets, which Fill names record, record1 and record2. They hold
    ''' the job detail row, its completed lines, and a single IsCurrent flag: 1 when the detail came
    ''' from pro_cur, 0 when it came from ar_lns. With ValidateOnly True only the pro_cur columns
    ''' for RecordID are returned.
    ''' </summary>
    Public Shared Function loadJobNoDetails(ByVal RecordID As Integer, ByVal AlternateRecordNo As String, ByVal ValidateOnly As Boolean, ByVal UserID As Integer, ByVal UserS As String) As DataSet
        Dim Ds As DataSet
        Dim command As SqlCommand
        Dim da As SqlDataAdapter
        Dim con As SqlConnection
        Dim sqlstmt As String
        Dim sqlstmtB As String = ""
        ' AlternateRecordNo must not be Nothing, and an empty string means the lookup uses
        ' RecordID alone.
        If AlternateRecordNo.Length > 0 Then
            ' A given job number replaces the passed RecordID. The lowest matching JobNoID in
            ' pro_cur wins; otherwise @isCurrent is cleared and the first ar_lns row by
            ' TransactionID is used. If neither table has the number, @RecordID ends as 0. This
            ' fragment assigns @isCurrent, so it only works spliced in after the Declare of the
            ' main batch.
            sqlstmtB = " Set @RecordID =isnull((Select Top 1 JobNoID from pro_cur where JobNo=@RecordNo order by JobNoID),0) " &
                       " If (@RecordID=0 ) Begin    " &
                       " set  @isCurrent =0    " &
                       " Set @RecordID =isnull((Select Top 1 JobNoID from ar_lns where JobNo=@RecordNo order by TransactionID),0) " &
                       " End"
        End If
        sqlstmt = ""
        If ValidateOnly = False Then
            ' A positive RecordID with no pro_cur row switches to the history branch by clearing
            ' @isCurrent. A RecordID of 0 with no job number keeps it at 1, and the detail set
            ' comes back empty. Only one detail Select runs. The current one counts pro_cur rows
            ' whose ParentJobNoID is this job and rows sharing its WorkOrderID, and its inner join
            ' drops a job whose item has no inv_in row. The history one uses left joins and Top 1
            ' by TransactionID, and looks up the parent job number in ar_lns before pro_cur.
            sqlstmt = "Declare @isCurrent bit=1 ,@RecordIDTemp int =0 " &
                        "If (@RecordID>0) Begin     " &
                            " Set @RecordIDTemp =isnull((Select Top 1 JobNoID from pro_cur where JobNoID=@RecordID order by JobNoID),0)     " &
                            " If (@RecordIDTemp=0 ) Begin         " &
                                " set @isCurrent=0     " &
                            " End " &
                        " End " &
                        sqlstmtB &
                        " If (@isCurrent=1) Begin " &
                        " Declare @BOMOnOrder int,@WorkOrderID int,@BOMChildOrders int,@uomIDOrder int " &
                        " Select @WorkOrderID=WorkOrderID,@uomIDOrder=uomID from pro_cur where JobNoID=@RecordID " &
                        " Set @BOMChildOrders=isnull((Select count(JobNoID) from pro_cur where ParentJobNoID=@RecordID),0)  " &
                        " Set @BOMOnOrder=isnull((Select count(JobNoID) from pro_cur where WorkOrderID=@WorkOrderID),0)  " &
                        " Select m.WorkOrderID,isnull(mat.Material,dbo.str_label_gen('NF')) as Material,m.ItemNumber,inv.ItemDesc,m.ParentItem,case when m.ParentJobNoID>0 then isnull((Select b.JobNo from pro_cur b where b.JobNoID=m.ParentJobNoID),'') else ' - ' end as ParentJobNo,m.RQty,m.RINVQty,m.OrQty ,m.DateReq,convert(int,m.StatusID) as StatusID,m.BuildBuy,m.DateRaised,m.AckDate as Acknowledged,m.StockOrderX,inv.ReSetCostsOnOrderComp,isnull((Select prod.ProcessID from inv_prod prod where prod.ItemNumber=m.ItemNumber),'') as ProcessID,m.OrderSourceID,m.AssyQty,inv.NonStock,inv.LotReq,inv.SerReq,m.reservLine,m.JobNo as RecordNo,m.JobNoID as RecordID,m.Batch,m.OrderLoaded,m.IQty as IssueQty, @BOMOnOrder as BOMOnOrderCount,@BOMChildOrders as BOMChildOrders,case when m.OrderSourceID=201 then isnull((Select AccountName+' ('+convert(varchar(50),AccountID)+')'  from sl_acc where AccountID=isnull(m.CustomerID,0)),dbo.str_label_gen('NF')) else '' end as ShipCustomer,isnull(uom.uomDescription,dbo.str_label_gen('NF')) as UnitSKU,m.uomMultiple,isnull((Select uomDescription  from inv_uom where uomID=@uomIDOrder),dbo.str_label_gen('NF')) as UnitOrder  " &
                        " from pro_cur m  " &
                        "join inv_in inv on m.ItemNumber=inv.ItemNumber  " &
                        "left Join inv_mat mat on inv.MaterialID= mat.MaterialID left join inv_uom uom on inv.uomID=uom.uomID  " &
                        "where JobNoID=@RecordID  " &
                        "End  " &
                        "If (@isCurrent=0) Begin  " &
                        "Declare @isBatch bit=1  " &
                        "Select Top 1 a.WorkOrderID,isnull(mat.Material,dbo.str_label_gen('NF')) as Material,a.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as ItemDesc,a.OrderQty,a.DateReq,a.DateRaised,a.ParentItem,case when a.ParentJobNoID>0 then isnull((Select Top 1 b.JobNo from ar_lns b where b.JobNoID=a.ParentJobNoID),isnull((Select b.JobNo from pro_cur b where b.JobNoID=a.ParentJobNoID),'') ) else ' -' end as ParentJobNo,a.ProcessID,a.OrderSourceID,a.BuildBuy,a.JobNo as RecordNo,a.JobNoID as RecordID,a.Batch,case when  isnull(a.OrderSourceID,0)=201 then isnull((Select AccountName+' ('+convert(varchar(50),AccountID)+')' from sl_acc where AccountID=isnull(a.CustomerID,0)),dbo.str_label_gen('NF')) else '' end as ShipCustomer,isnull(uom.uomDescription,dbo.str_label_gen('NF')) as UnitSKU,a.uomMultiple,isnull((Select uomDescription um from inv_uom um where um.uomID=a.uomID),dbo.str_label_gen('NF')) as UnitOrder  " &
                        " from ar_lns a  " &
                        "left join inv_in inv on a.ItemNumber=inv.ItemNumber  " &
                        "left Join inv_mat mat on inv.MaterialID= mat.MaterialID  " &
                        "left join inv_uom uom on a.uomIDSKU=uom.uomID  " &
                        "where JobNoID=@RecordID order by TransactionID ASC  " &
                        "End " &
                        getSQLJobCompletedLines() &
                        " Select  @isCurrent as IsCurrent "
        Else
            ' The validation query reads only @RecordID, so AlternateRecordNo has no effect on
            ' this path.
            sqlstmt = " Select *  " &
                    " from pro_cur m  " &
                    " Where m.JobNoID=@RecordID "
        End If
        Ds = New DataSet
        ' With constraints off, Fill adds rows to the new tables without any constraint checks.
        Ds.EnforceConstraints = False
        con = New SqlConnection(My.Settings.connectionString)
        da = New SqlDataAdapter
        command = New SqlCommand(sqlstmt, con)
        ' Both parameters are always supplied, though the batch refers to @RecordNo only when a
        ' job number was given; SQL Server accepts a parameter the text does not use.
        command.Parameters.Add("@RecordID", System.Data.SqlDbType.Int, 50).Value = RecordID
        command.Parameters.Add("@RecordNo", System.Data.SqlDbType.NVarChar, 50).Value = AlternateRecordNo
        command.CommandType = CommandType.Text
        da.SelectCommand = command
        Try
            ' Fill opens and closes the connection itself. If it throws, the error is logged and
            ' the DataSet is still returned, possibly with fewer tables or none, so callers
            ' receive a DataSet rather than Nothing.
            da.Fill(Ds, "record")

        Catch ex As Exception
            Dim msg As String = "PlnUpdatesDB , Error 7 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (con Is Nothing) Then
                con.Close()
            End If
        End Try
        Return Ds
    End Function
    Private Shared Function getSQLJobCompletedLines() As String
        ' Source joins the inv_bb name with the SupplierID when BuildBuy is 1, e.g. a name B and
        ' SupplierID 42 give "B-42". Batch, lot and serial numbers are looked up only for positive
        ' IDs and otherwise fall back to an empty string. The inner join to inv_bb leaves out any
        ' line whose BuildBuy has no inv_bb row.
        Return " Select DateCompleted as [Date], st.StatusName as [Status], a.OrderQty as OnOrder,a.Rec as Quantity,convert(decimal(19,4),UnitPrice) as UnitCost, " &
                    "case a.BuildBuy when 1 then bb.BuildBuy+'-'+convert(varchar(50),a.SupplierID) else bb.BuildBuy end as Source," &
                    "case when a.BatchID>0 then isnull((Select Top 1 JobNo from ar_lns bt where bt.JobNoID=a.BatchID),'') else '' end as BatchNo, " &
                    " case when a.LotID>0 then isnull((Select lt.RecordNo from inv_lt lt where a.LotID=lt.RecordID),'') else ''" &
                    " end as LotNo, " &
                    " case when a.SerialID>0 then isnull((Select ser.RecordNo from inv_ser ser where a.SerialID=ser.RecordID),'')" &
                    " else '' end as SerialNo " &
                    ",a.LotID,a.BatchID,a.Batch,a.BuildBuy,a.SerialID " &
                    "from ar_lns a " &
                    " left join pro_st st on a.StatusID=st.StatusID " &
                    " join inv_bb bb on a.BuildBuy=bb.BuildBuyID  " &
                    "where a.JobNoID=@RecordID order by a.DateCompleted"
    End Function
    ''' <summary>
    ''' Processes dt for a work order in one transaction over two passes. Every row goes through
    ''' sh_update_loc, then rows whose OrderSourceID is 201 go through sh_update_oe. Each call
    ''' returns a status, and a value below 99 rolls back all rows and is returned at once, while
    ''' Finally still closes the connection. On success the result is the last status returned, and
    ''' an empty dt commits nothing and returns 0. Rows need the columns JobNoID, Pick, LocationID,
    ''' ItemNumber, PickID, SerialID and OrderSourceID, plus LotID on 201 rows.
    ''' </summary>
    Public Shared Function StockProductionIssue(ByVal WorkOrderID As Integer, ByVal dt As DataTable, ByVal TransactionTypeID As Integer, ByVal shipMethodID As Enum2.NonStockLocations, ByVal UserID As Integer, ByVal UserS As String) As Integer
        StockProductionIssue = 0
        ' AcceptChanges removes Deleted rows from the caller's table and marks the rest unchanged,
        ' so every row the loops index can be read.
        dt.AcceptChanges()
        Dim command As SqlCommand
        Dim con As New SqlConnection(My.Settings.connectionString)
        con.Open()
        Dim tran As SqlTransaction = con.BeginTransaction
        Try
            For i As Integer = 0 To dt.Rows.Count - 1
                command = New SqlCommand("sh_update_loc", con, tran)
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.Add("@WorkOrderID", System.Data.SqlDbType.Int, 50).Value = WorkOrderID
                command.Parameters.Add("@JobNoID", System.Data.SqlDbType.Int, 50).Value = dt.Rows(i).Item("JobNoID")
                command.Parameters.Add("@IssueQty", System.Data.SqlDbType.Int, 50).Value = dt.Rows(i).Item("Pick")
                command.Parameters.Add("@LocationID", System.Data.SqlDbType.Int, 50).Value = dt.Rows(i).Item("LocationID")
                command.Parameters.Add("@ItemNumber", System.Data.SqlDbType.VarChar, 50).Value = dt.Rows(i).Item("ItemNumber")
                command.Parameters.Add("@TransactionTypeID", System.Data.SqlDbType.TinyInt, 50).Value = TransactionTypeID
                command.Parameters.Add("@UserReference", System.Data.SqlDbType.NVarChar, 75).Value = ""
                command.Parameters.Add("@PickID", System.Data.SqlDbType.Int, 50).Value = dt.Rows(i).Item("PickID")
                command.Parameters.Add("@SerialID", System.Data.SqlDbType.Int, 50).Value = dt.Rows(i).Item("SerialID")
                ' A row with JobNoID 0 is keyed by the work order instead, e.g. WorkOrderID 77
                ' with JobNoID 0 sends KeyID 77.
                If dt.Rows(i).Item("JobNoID") = 0 Then
                    command.Parameters.Add("@KeyID", System.Data.SqlDbType.Int, 50).Value = WorkOrderID
                Else
                    command.Parameters.Add("@KeyID", System.Data.SqlDbType.Int, 50).Value = dt.Rows(i).Item("JobNoID")
                End If

                ' If the procedure returns no row, Convert.ToInt32 gives 0, which is below 99 and
                ' rolls everything back.
                StockProductionIssue = Convert.ToInt32(command.ExecuteScalar())
                If StockProductionIssue < 99 Then
                    tran.Rollback()
                    Return StockProductionIssue
                End If
            Next
            'OE Command
            For i As Integer = 0 To dt.Rows.Count - 1
                ' The second pass starts only after every row's sh_update_loc call returned 99 or
                ' more, so sh_update_oe never runs for a batch whose first pass failed.
                If dt.Rows(i).Item("OrderSourceID") = 201 Then
                    command = New SqlCommand("sh_update_oe", con, tran)
                    command.Parameters.Add("@WorkOrderID", System.Data.SqlDbType.Int, 50).Value = WorkOrderID
                    ' The shipMethodID value feeds @MethodID, @RefID and @AddressID alike, while
                    ' @StatusID is fixed at 34 and @dsAddress at False.
                    command.Parameters.Add("@MethodID", System.Data.SqlDbType.Int, 50).Value = CInt(shipMethodID)
                    command.Parameters.Add("@Qty", System.Data.SqlDbType.Int, 50).Value = dt.Rows(i).Item("Pick")
                    command.Parameters.Add("@StatusID", System.Data.SqlDbType.TinyInt, 50).Value = 34
                    command.Parameters.Add("@RefID", System.Data.SqlDbType.Int, 50).Value = shipMethodID
                    command.Parameters.Add("@LocationID", System.Data.SqlDbType.Int, 50).Value = dt.Rows(i).Item("LocationID")
                    command.Parameters.Add("@LotID", System.Data.SqlDbType.Int, 50).Value = dt.Rows(i).Item("LotID")
                    command.Parameters.Add("@AddressID", System.Data.SqlDbType.Int, 50).Value = CInt(shipMethodID)
                    command.Parameters.Add("@SerialID", System.Data.SqlDbType.Int, 50).Value = dt.Rows(i).Item("SerialID")
                    command.Parameters.Add("@dsAddress", System.Data.SqlDbType.Bit, 50).Value = False

                    command.CommandType = CommandType.StoredProcedure
                    StockProductionIssue = Convert.ToInt32(command.ExecuteScalar())
                    If StockProductionIssue < 99 Then
                        tran.Rollback()
                        Return StockProductionIssue
                    End If
                End If
            Next

            ' Commit is reached only when both passes finished without a status below 99.
            tran.Commit()
        Catch ex As Exception
            ' An exception on any row undoes the work of all rows done so far, not just the
            ' failing one.
            tran.Rollback()
            Dim msg As String = "PlnUpdatesDB , Error 8 "
            ErrorLog.WriteMsg(msg, ex, False)
            StockProductionIssue = 0
        Finally
            If Not (con Is Nothing) Then
                con.Close()
            End If
        End Try
        Return StockProductionIssue
    End Function
    ''' <summary>
    ''' Passes the job, location, quantity and isComp flag to int_inv_reserve in its own
    ''' transaction. It returns 99, or 0 after a rollback.
    ''' </summary>
    Public Shared Function jobnoUseStock(ByVal JobNoID As Integer, ByVal LocationID As Long, ByVal UseQty As Integer, ByVal isComp As Boolean, ByVal UserID As Integer, ByVal userS As String) As Integer
        jobnoUseStock = 99

        Dim con As New SqlConnection(My.Settings.connectionString)
        Dim tran As SqlTransaction
        Dim command As SqlCommand
        con.Open()
        tran = con.BeginTransaction
        command = New SqlCommand("int_inv_reserve", con, tran)
        command.Parameters.Add("@JobNoID", System.Data.SqlDbType.Int, 50).Value = JobNoID
        ' LocationID is a Long but is sent as Int. A value outside the Int32 range fails when the
        ' command runs, inside Try, and yields 0.
        command.Parameters.Add("@LocationID", System.Data.SqlDbType.Int, 50).Value = LocationID
        command.Parameters.Add("@isComp", System.Data.SqlDbType.Bit, 50).Value = isComp
        command.Parameters.Add("@Qty", System.Data.SqlDbType.Int, 50).Value = UseQty
        command.CommandType = CommandType.StoredProcedure
        Try
            command.ExecuteNonQuery()
            tran.Commit()
        Catch ex As Exception
            jobnoUseStock = 0
            tran.Rollback()
            Dim msg As String = "PlnUpdatesDB , Error 9 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (con Is Nothing) Then
                con.Close()
            End If
        End Try
        Return jobnoUseStock
    End Function
    ''' <summary>
    ''' In one transaction, calls int_inv_dereserve2 for the job, detaches the oe_lns rows of its
    ''' work order, rewrites the pro_cur row with OrderSourceID 100 and no parent, and logs the
    ''' change.
    ''' </summary>
    Public Shared Function ConvertToStockOrder(ByVal JobNoID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim con As SqlConnection
        Dim tran As SqlTransaction
        Dim command As SqlCommand
        Dim sqlstmt As String = ""
        ' WorkOrderID is captured before pro_cur is rewritten, because the rewrite sets it to the
        ' negated JobNoID, e.g. 512 becomes -512. Read afterwards, it would point the oe_lns
        ' update at -512 and miss the order lines. The arguments to int_inv_dereserve2 are
        ' positional, so their order must match the procedure.
        sqlstmt = "Declare @WorkOrderID int " &
                " Select @WorkOrderID=WorkOrderID from pro_cur where JobNoID=@JobNoID " &
                " execute int_inv_dereserve2 @JobNoID,0,0,-1 " &
                " Update oe_lns set JobNoID=0,AckDate=dbo.str_change_log('BOMREMOVE'),StatusID=31 where WorkOrderID=@WorkOrderID " &
                " Update pro_cur set WorkOrderID=-@JobNoID, OrderSourceID=100,ParentItem=dbo.str_order_mgt('PARENTSTOCKORDERITEM'),AckDate=dbo.str_change_log('BOMREMOVE'),ParentJobNoID=0,OrphanOrder=0 where JobNoID=@JobNoID " &
                " insert ar_lns_chgs(JobNoID,Remarks,LastUpdated) " &
                " values(@JobNoID,dbo.str_change_log('BOMREMOVE'),getdate())"
        ConvertToStockOrder = 99
        con = New SqlConnection(My.Settings.connectionString)
        con.Open()
        tran = con.BeginTransaction
        command = New SqlCommand(sqlstmt, con, tran)
        command.Parameters.Add("@JobNoID", System.Data.SqlDbType.Int, 50).Value = JobNoID
        command.CommandType = CommandType.Text
        Try
            command.ExecuteNonQuery()
            tran.Commit()
        Catch ex As Exception
            ConvertToStockOrder = 0
            tran.Rollback()
            Dim msg As String = "PlnUpdatesDB , Error 10 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (con Is Nothing) Then
                con.Close()
            End If
        End Try
        Return ConvertToStockOrder
    End Function
    ''' <summary>
    ''' Runs pln_job_unload for JobNoID in its own transaction and, unlike the other wrappers, takes
    ''' no user arguments. It returns 99, or 0 after a rollback.
    ''' </summary>
    Public Shared Function JobNoUnload(ByVal JobNoID As Integer) As Integer
        JobNoUnload = 99
        Dim con As New SqlConnection(My.Settings.connectionString)
        Dim tran As SqlTransaction
        Dim command As SqlCommand
        con.Open()
        tran = con.BeginTransaction
        command = New SqlCommand("pln_job_unload", con, tran)
        command.Parameters.Add("@JobNoID", System.Data.SqlDbType.Int, 50).Value = JobNoID
        command.CommandType = CommandType.StoredProcedure
        Try
            command.ExecuteNonQuery()
            tran.Commit()
        Catch ex As Exception
            tran.Rollback()
            JobNoUnload = 0
            Dim msg As String = "PlnUpdatesDB , Error 11 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (con Is Nothing) Then
                con.Close()
            End If
        End Try
        Return JobNoUnload
    End Function
End Class
