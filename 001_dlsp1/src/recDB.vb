' Records goods received against purchase-order lines inside one transaction. insert validates
' lots and creates serial headers first, then writes reject records, then sends every row to
' rec_ins through a data adapter. A commit happens only when all three stages succeed.
Imports System.Data.SqlClient
Public Class recDB
    ''' <summary>
    ''' Returns 99 on success, 33 for an unknown LotNo, 34 when no serial header was created, and 0
    ''' after rollback on any exception. Either early return ends without a commit.
    ''' </summary>
    Public Shared Function insert(ByVal dt As DataTable, ByVal AccountID As Integer, ByVal AdviceNoteNo As String, ByVal TransactionTypeID As Integer, ByVal UserID As Integer, userS As String) As Integer

        Dim rc As Integer = 99
        Dim conn As New SqlConnection(My.Settings.connectionString)
        conn.Open()
        Dim tran As SqlTransaction
        tran = conn.BeginTransaction
        Try
            ' The reject columns are optional on input and are added when missing, so the checks
            ' and the rec_ins mapping always find them.
            If Not dt.Columns.Contains("rjTypeID") Then
                dt.Columns.Add("rjTypeID", GetType(Integer))
            End If

            If Not dt.Columns.Contains("rjQty") Then
                dt.Columns.Add("rjQty", GetType(Integer))
            End If

            dt.AcceptChanges()


            For i = 0 To dt.Rows.Count - 1
                ' A non-empty LotNo must match an existing lot header, or the receipt stops with
                ' 33.
                If dt.Rows(i)("LotNo").ToString <> "" Then
                    If InvBsDB.LotRecord(0, dt.Rows(i)("LotNo").ToString, "header_validate", UserID, userS).Tables(0).Rows.Count = 0 Then
                        Return 33
                    End If
                End If
                If dt.Rows(i)("SerialNo").ToString <> "" Then
                    ' The new serial header is inserted in the receipt's transaction; its ID is stored
                    ' on the row and passed to rec_ins. A returned 0 stops the receipt.
                    dt.Rows(i)("SerialID") = InvBsDB.SerialHeaderUpdate(0, Convert.ToInt32(dt.Rows(i)("LocationID")), dt.Rows(i)("ItemNumber").ToString, dt.Rows(i)("SerialNo").ToString _
                                                                  , 0, "insert", UserID, userS, tran)
                    If Convert.ToInt32(dt.Rows(i)("SerialID")) = 0 Then
                        Return 34
                    End If
                Else
                    ' Rows without a serial number get SerialID 0, so rec_ins always receives a
                    ' value.
                    dt.Rows(i)("SerialID") = 0
                End If

            Next

            dt.AcceptChanges()


            For i = 0 To dt.Rows.Count - 1
                ' Missing reject values default to 0, which skips the reject insert and sends 0 as
                ' @rejectQty.
                If IsDBNull(dt.Rows(i)("rjTypeID")) Then
                    dt.Rows(i)("rjTypeID") = 0
                End If

                If IsDBNull(dt.Rows(i)("rjQty")) Then
                    dt.Rows(i)("rjQty") = 0
                End If

                ' After the second AcceptChanges, assigning the first column to itself leaves
                ' every row Modified, so da.Update calls rec_ins once per row.
                dt.Rows(i)(0) = dt.Rows(i)(0)

                ' A reject record is written only when both the reject type and the quantity are
                ' positive, for example type 2 with 3 rejected out of 10 received.
                If Convert.ToInt32(dt.Rows(i)("rjTypeID")) > 0 And Convert.ToInt32(dt.Rows(i)("rjQty")) > 0 Then
                    Dim rjcmd As New SqlCommand("inv_rj_insert", conn, tran)

                    rjcmd.Parameters.Add("@TypeID", SqlDbType.Int, 50).Value = dt.Rows(i)("rjTypeID")
                    rjcmd.Parameters.Add("@Qty", SqlDbType.Int, 50).Value = dt.Rows(i)("rjQty")
                    rjcmd.Parameters.Add("@JobNoID", SqlDbType.Int, 50).Value = dt.Rows(i)("JobNoID")
                    rjcmd.Parameters.Add("@QtyReceived", SqlDbType.Int, 50).Value = dt.Rows(i)("Quantity")
                    rjcmd.CommandType = CommandType.StoredProcedure
                    rjcmd.ExecuteNonQuery()

                End If
            Next

            Dim da As New SqlDataAdapter
            Dim cmd As New SqlCommand("rec_ins", conn, tran)
            cmd.Parameters.Add("@JobNoID", SqlDbType.Int, 50, "JobNoID")
            cmd.Parameters.Add("@AdviceNoteNo", SqlDbType.NVarChar, 50).Value = AdviceNoteNo
            cmd.Parameters.Add("@QtyReceived", SqlDbType.Int, 50, "Quantity")
            cmd.Parameters.Add("@LocationID", SqlDbType.Int, 50, "LocationID")
            cmd.Parameters.Add("@TransactionTypeID", SqlDbType.Int, 50).Value = TransactionTypeID
            cmd.Parameters.Add("@rejectQty", SqlDbType.Int, 50, "rjQty")
            cmd.Parameters.Add("@LotID", SqlDbType.Int, 50, "LotID")
            cmd.Parameters.Add("@SerialID", SqlDbType.Int, 50, "SerialID")
            cmd.CommandType = CommandType.StoredProcedure
            da.UpdateCommand = cmd

            da.Update(dt)
            tran.Commit()

        Catch ex As Exception
            rc = 0
            tran.Rollback()
            ErrorLog.WriteMsg("recDB , Error  1", ex, False)
        Finally
            If conn IsNot Nothing Then conn.Close()
        End Try
        Return rc
    End Function
End Class
