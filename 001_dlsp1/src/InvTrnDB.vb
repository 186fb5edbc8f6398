' Posts inventory movements: debits and credits through inv_dc, location transfers through
' inv_dc_tr, stock-take overwrites through inv_stk_var, and stock-take record upkeep through
' inline SQL on inv_var. Each method opens its own connection and closes it in Finally. Most
' methods run inside one local transaction. Results share a convention: 99 means success, and 0
' follows a logged exception and rollback. In the batch methods, a procedure result below 99 rolls
' back the whole batch and is returned at once.
Imports System.Data.SqlClient
Imports gartara

Public Class InvTrnDB

    Public Shared Function StockDebitCredit(ItemNo As String, dc As String, Qty As Integer, LocationID As Integer, TransactionTypeID As Integer, Reference As String, OpeningValue As Decimal, UserID As Integer, UserS As String) As Integer
        Dim result As Integer = 99
        Dim cmd As SqlCommand

        Dim conn As New SqlConnection(My.Settings.connectionString)
        conn.Open()
        Dim trans As SqlTransaction = conn.BeginTransaction
        Try

            cmd = New SqlCommand("inv_dc", conn, trans)
            cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNo
            cmd.Parameters.Add("@LogType", SqlDbType.VarChar, 50).Value = dc
            cmd.Parameters.Add("@Qty", SqlDbType.Int, 50).Value = Qty
            cmd.Parameters.Add("@LocationID", SqlDbType.Int, 50).Value = LocationID
            ' TinyInt limits transaction type ids to 0 through 255.
            cmd.Parameters.Add("@TransactionTypeID", SqlDbType.TinyInt, 10).Value = TransactionTypeID
            cmd.Parameters.Add("@Reference", SqlDbType.NVarChar, 75).Value = Reference
            cmd.Parameters.Add("@UnitCreditValue", SqlDbType.Decimal, 50).Value = OpeningValue
            cmd.Parameters.Add("@BranchID", SqlDbType.Int, 50).Value = 0
            cmd.Parameters.Add("@KeyID", SqlDbType.Int, 50).Value = 0

            cmd.CommandType = CommandType.StoredProcedure

            cmd.ExecuteNonQuery()

            trans.Commit()
        Catch ex As Exception
            trans.Rollback()
            Dim errmsg As String = "Inventory Transactions DataBase , Error  3 "
            ErrorLog.WriteMsg(errmsg, ex, False)
            result = 0
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Moves each row's Quantity of ItemNumber from LocationID to LocationIDTo, with all rows in
    ''' one transaction. The scalar from inv_dc_tr is the per-row status. Example: three rows
    ''' returning 99, 99 and 5 leave no transfer applied and return 5. An empty table commits
    ''' nothing and returns 99. AcceptChanges removes rows marked deleted before the loop reads
    ''' Rows.
    ''' </summary>
    Public Shared Function ItemLocationTransfer(dt As DataTable, Reference As String, TransactionTypeID As Integer, UserID As Integer, UserS As String) As Integer
        dt.AcceptChanges()
        Dim result As Integer = 99
        Dim cmd As SqlCommand
        Dim i As Integer

        Dim conn As New SqlConnection(My.Settings.connectionString)
        conn.Open()
        Dim trans As SqlTransaction = conn.BeginTransaction
        Try


            For i = 0 To dt.Rows.Count - 1
                cmd = New SqlCommand("inv_dc_tr", conn, trans)
                cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = dt.Rows(i).Item("ItemNumber")
                cmd.Parameters.Add("@Qty", SqlDbType.Int, 50).Value = dt.Rows(i).Item("Quantity")
                cmd.Parameters.Add("@LocationID", SqlDbType.Int, 50).Value = dt.Rows(i).Item("LocationID")
                cmd.Parameters.Add("@LocationIDTo", SqlDbType.Int, 50).Value = dt.Rows(i).Item("LocationIDTo")
                cmd.Parameters.Add("@TransactionTypeID", SqlDbType.TinyInt, 50).Value = TransactionTypeID
                cmd.Parameters.Add("@Reference", SqlDbType.NVarChar, 75).Value = Reference

                cmd.CommandType = CommandType.StoredProcedure

                ' If the procedure returns no rows, ExecuteScalar gives Nothing, which converts to
                ' 0 and counts as a failure. A NULL value throws instead, and the Catch also
                ' yields 0.
                result = Convert.ToInt32(cmd.ExecuteScalar)
                If result < 99 Then
                    ' Returning inside Try still runs Finally, so the connection is closed on this
                    ' early exit.
                    trans.Rollback()
                    Return result
                End If
            Next
            trans.Commit()
        Catch ex As Exception
            result = 0
            trans.Rollback()
            Dim errmsg As String = "InvDB , Error 4"
            ErrorLog.WriteMsg(errmsg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Uses the same all-or-nothing loop as ItemLocationTransfer, but posts each row as a debit or
    ''' credit through inv_dc with that row's UnitValue. dt needs ItemNumber, Quantity, LocationID
    ''' and UnitValue columns. The branch id is fixed at 0.
    ''' </summary>
    Public Shared Function StockTrnDatatable(dt As DataTable, dc As String, TransactionTypeID As Integer, Reference As String, UserID As Integer, UserS As String) As Integer
        Dim result As Integer = 99
        dt.AcceptChanges()
        Dim conn As New SqlConnection(My.Settings.connectionString)
        conn.Open()
        Dim trans As SqlTransaction = conn.BeginTransaction
        Try
            Dim cmd As SqlCommand
            Dim i As Integer

            For i = 0 To dt.Rows.Count - 1
                cmd = New SqlCommand("inv_dc", conn, trans)
                cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = dt.Rows(i).Item("ItemNumber")
                cmd.Parameters.Add("@LogType", SqlDbType.VarChar, 50).Value = dc
                cmd.Parameters.Add("@Qty", SqlDbType.Int, 50).Value = dt.Rows(i).Item("Quantity")
                cmd.Parameters.Add("@LocationID", SqlDbType.Int, 50).Value = dt.Rows(i).Item("LocationID")
                cmd.Parameters.Add("@TransactionTypeID", SqlDbType.TinyInt, 50).Value = TransactionTypeID
                cmd.Parameters.Add("@Reference", SqlDbType.NVarChar, 75).Value = Reference
                cmd.Parameters.Add("@UnitCreditValue ", SqlDbType.Decimal, 50).Value = dt.Rows(i).Item("UnitValue")
                cmd.Parameters.Add("@BranchID", SqlDbType.Int, 50).Value = 0
                cmd.Parameters.Add("@KeyID", SqlDbType.Int, 50).Value = 0

                cmd.CommandType = CommandType.StoredProcedure

                ' The first row whose status is below 99 undoes the rows already posted in this
                ' call, and its code is returned unchanged.
                result = Convert.ToInt32(cmd.ExecuteScalar)
                If result < 99 Then
                    trans.Rollback()
                    Return result
                End If
            Next

            trans.Commit()
        Catch ex As Exception
            result = 0
            trans.Rollback()
            Dim errmsg As String = "Inventory Transactions DataBase , Error  5 "
            ErrorLog.WriteMsg(errmsg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Works like StockTrnDatatable, except that the caller's BranchID goes to every row instead of
    ''' 0. Any row status below 99 rolls back the whole batch and is returned. A logged exception
    ''' returns 0.
    ''' </summary>
    Public Shared Function StockOutNonSale(dt As DataTable, dc As String, TransactionTypeID As Integer, Reference As String, BranchID As Integer, UserID As Integer, UserS As String) As Integer
        Dim result As Integer = 99
        dt.AcceptChanges()
        Dim conn As New SqlConnection(My.Settings.connectionString)
        conn.Open()
        Dim trans As SqlTransaction = conn.BeginTransaction
        Try
            Dim i As Integer

            Dim cmd As SqlCommand

            For i = 0 To dt.Rows.Count - 1
                cmd = New SqlCommand("inv_dc", conn, trans)
                cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = dt.Rows(i).Item("ItemNumber")
                cmd.Parameters.Add("@LogType", SqlDbType.VarChar, 50).Value = dc
                cmd.Parameters.Add("@Qty", SqlDbType.Int, 50).Value = dt.Rows(i).Item("Quantity")
                cmd.Parameters.Add("@LocationID", SqlDbType.Int, 50).Value = dt.Rows(i).Item("LocationID")
                cmd.Parameters.Add("@TransactionTypeID", SqlDbType.TinyInt, 50).Value = TransactionTypeID
                cmd.Parameters.Add("@Reference", SqlDbType.NVarChar, 75).Value = Reference
                cmd.Parameters.Add("@UnitCreditValue", SqlDbType.Decimal, 50).Value = dt.Rows(i).Item("UnitValue")
                cmd.Parameters.Add("@BranchID", SqlDbType.Int, 50).Value = BranchID
                cmd.Parameters.Add("@KeyID", SqlDbType.Int, 50).Value = 0

                cmd.CommandType = CommandType.StoredProcedure

                result = Convert.ToInt32(cmd.ExecuteScalar)
                If result < 99 Then
                    trans.Rollback()
                    Return result
                End If
            Next

            trans.Commit()
        Catch ex As Exception
            result = 0
            trans.Rollback()
            Dim errmsg As String = "Inventory Transactions DataBase , Error  6 "
            ErrorLog.WriteMsg(errmsg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Overwrites the counted quantity for a stock-take record line through inv_stk_var, tagged
    ''' with the stock-take transaction type. The procedure's scalar replaces the default 99, so
    ''' callers get whatever code it reports, or 0 after a logged exception and rollback.
    ''' </summary>
    Public Shared Function overwriteItemStock(RecordID As Integer, qty As Integer, locationID As Integer, UserID As Integer, userS As String) As Integer
        Dim result As Integer = 99

        Dim conn As New SqlConnection(My.Settings.connectionString)
        conn.Open()
        Dim trans As SqlTransaction = conn.BeginTransaction
        Dim cmd As SqlCommand

        ' The command is built before the Try, but nothing runs on the server until ExecuteScalar
        ' inside it.
        cmd = New SqlCommand("inv_stk_var", conn, trans)
        cmd.Parameters.Add("@Qty", SqlDbType.Int, 50).Value = qty
        cmd.Parameters.Add("@LocationID", SqlDbType.Int, 50).Value = locationID
        cmd.Parameters.Add("@TypeID", SqlDbType.TinyInt, 50).Value = Enum2.InventoryTrnTypes.StockTake()


        cmd.Parameters.Add("RecordID", SqlDbType.Int, 50).Value = RecordID

        cmd.CommandType = CommandType.StoredProcedure
        Try
            result = Convert.ToInt32(cmd.ExecuteScalar)
            trans.Commit()
        Catch ex As Exception
            result = 0
            trans.Rollback()
            ErrorLog.WriteMsg("Inventory Transactions DataBase , Error  7", ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If

        End Try

        Return result
    End Function

    ''' <summary>
    ''' updateAction selects the statement. insert adds a record with StatusID 12 and the server's
    ''' current time. update_status sets the status of recordID. remove_duplicates removes repeated
    ''' lines of recordID. All three parameters are always added, and each statement reads only the
    ''' ones it names. No transaction is used. Returns 99, or 0 after a logged error. Any other
    ''' action leaves the command text empty, so execution throws and returns 0.
    ''' </summary>
    Public Shared Function StockTakeRecordUpdate(recordID As Integer, StatusID As Integer, RecordName As String, updateAction As String, UserID As Integer, userS As String) As Integer
        Dim result As Integer = 99
        Dim cmd As SqlCommand
        Dim sql As String = ""

        If updateAction = "insert" Then
            sql = "insert inv_var(RecordName,StatusID,DateRaised) " _
                & " Values(@RecordName,12,getdate()) "
        ElseIf updateAction = "update_status" Then
            sql = "update inv_var set StatusID=@StatusID where RecordID=@RecordID "
        ElseIf updateAction = "remove_duplicates" Then

            ' ROW_NUMBER numbers the record's lines within each group with equal ItemNumber,
            ' LocationID, Qty and Stock, in arbitrary order. Deleting through the CTE removes
            ' every row numbered above 1. Example: three identical lines get RN 1, 2 and 3, and
            ' two are deleted. ItemsCount is then recounted from the lines that remain.
            sql = ";with cte as (select ROW_NUMBER() OVER (PARTITION BY ItemNumber,LocationID,Qty,Stock ORDER BY ( SELECT 0)) RN   from  ar_inv_var where RecordID=@RecordID) " _
                & "  delete from cte where(RN > 1) " _
                & " Declare @itemscount int =(Select Count(transactionID) from  ar_inv_var where RecordID=@RecordID) " _
                & " update inv_var set ItemsCount=@itemscount where RecordID=@RecordID"
        End If

        Dim conn As New SqlConnection(My.Settings.connectionString)

        cmd = New SqlCommand(sql, conn)
        cmd.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = recordID
        cmd.Parameters.Add("@RecordName", SqlDbType.NVarChar, 75).Value = RecordName
        cmd.Parameters.Add("@StatusID", SqlDbType.TinyInt, 50).Value = StatusID

        cmd.CommandType = CommandType.Text
        conn.Open()
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            result = 0
            ErrorLog.WriteMsg("Inventory Transactions DataBase , Error  8", ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try

        Return result
    End Function

End Class
