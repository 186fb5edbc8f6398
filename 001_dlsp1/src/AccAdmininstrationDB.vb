' Writes administrative lookup rows for the general-ledger type tables in SQL Server.
' AdminAttributesUpdate dispatches on updateAction: update and delete build parameterized commands
' inline, while insert is handed to insertTypeAttribute. Each call opens its own connection from
' My.Settings.connectionString and closes it in Finally. Both methods return 99 when the command
' ran and 0 when an exception was caught and logged through ErrorLog.WriteMsg.
Imports System.Data.SqlClient

Public Class AccAdmininstrationDB

    Public Shared Function AdminAttributesUpdate(TypeID As Integer, tableName As String, Description As String, intValue1 As Integer, _
    intValue2 As Integer, strCode As String, updateAction As String, UserID As Integer, userS As String) As Integer
        ' ExecuteNonQuery's row count is ignored, so 99 comes back even when no row matches
        ' TypeID; only a caught exception changes it to 0.
        Dim res As Integer = 99
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As SqlCommand
        Dim sSQL As String = ""
        ' An updateAction other than update, delete or insert runs nothing and returns 99.
        If updateAction = "update" Then
            If tableName = "gl_types" Then
                sSQL = "Update gl_Types set TypeDesc =@Description,LowerLimit=@intValue1,UpperLimit=@intValue2  where TypeID=@AttributeTypeID"
            ElseIf tableName = "gl_trn_types" Then
                sSQL = "Update gl_trn_types set CodeName =@Description,Code=@strCode where CodeID=@AttributeTypeID"
            ElseIf tableName = "gl_trn_types_defaults" Then
                sSQL = "Update gl_trn_types set AccountID =@intValue1 where CodeID=@AttributeTypeID"
            End If
            cmd = New SqlCommand(sSQL, conn)
            ' All five parameters are added whichever statement was chosen; each statement
            ' references only the ones it needs, and the unused ones are simply declared in the
            ' batch.
            cmd.Parameters.Add("@AttributeTypeID", SqlDbType.Int, 50).Value = TypeID
            cmd.Parameters.Add("@Description", SqlDbType.NVarChar, 75).Value = Description
            cmd.Parameters.Add("@intValue1", SqlDbType.Int, 50).Value = intValue1
            cmd.Parameters.Add("@intValue2", SqlDbType.Int, 50).Value = intValue2
            cmd.Parameters.Add("@strCode", SqlDbType.NVarChar, 50).Value = strCode
            cmd.CommandType = CommandType.Text
            Try
                conn.Open()
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                res = 0
                Dim message As String
                message = "AccAdministrationDB , Error 1"
                Call ErrorLog.WriteMsg(message, ex, False)
            Finally
                If (Not conn Is Nothing) Then
                    conn.Close()
                End If
            End Try

        ElseIf updateAction = "delete" Then
            ' Only gl_trn_types rows can be deleted; any other tableName skips the command and
            ' returns 99.
            If tableName = "gl_trn_types" Then
                sSQL = "Delete gl_trn_types where CodeID=@TypeID"
                cmd = New SqlCommand(sSQL, conn)
                cmd.Parameters.Add("@TypeID", SqlDbType.Int, 50).Value = TypeID
                cmd.CommandType = CommandType.Text
                Try
                    conn.Open()
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    res = 0
                    Dim message As String
                    message = "AccAdministrationDB , Error 1"
                    Call ErrorLog.WriteMsg(message, ex, False)
                Finally
                    If (Not conn Is Nothing) Then
                        conn.Close()
                    End If
                End Try
            End If

        ElseIf updateAction = "insert" Then
            ' The result comes entirely from insertTypeAttribute, so TypeID, intValue1, intValue2,
            ' UserID and userS play no part in an insert.
            res = insertTypeAttribute(tableName, Description, strCode)
        End If

        Return res

    End Function

    Private Shared Function insertTypeAttribute(tableName As String, Description As String, strCode As String) As Integer
        Dim conn As SqlConnection
        Dim cmd As SqlCommand
        Dim res As Integer = 99
        conn = New SqlConnection(My.Settings.connectionString)
        Dim sSQL As String = ""
        If tableName = "gl_defaults" Then
            ' getdate() stamps DateRaised with the server's clock, and strCode is not written to
            ' this table.
            sSQL = " Insert gl_defaults(Description, DateRaised) Values(@Description,getdate())"
        ElseIf tableName = "gl_trn_types" Then
            ' The new CodeID is one more than the current maximum, worked out in the same batch;
            ' for example, a maximum of 7 gives 8. isnull supplies 1 when the table has no rows.
            sSQL = "Declare @CodeID int " & _
                   " Set @CodeID=isnull((Select max(CodeID) from gl_trn_types),1) " & _
                   " Insert gl_trn_types(CodeID,Code,CodeName) Values(@CodeID+1,@strCode,@Description)"
        End If

        cmd = New SqlCommand(sSQL, conn)
        cmd.Parameters.Add("@Attribute", SqlDbType.VarChar, 50).Value = tableName
        cmd.Parameters.Add("@Description", SqlDbType.NVarChar, 75).Value = Description
        cmd.Parameters.Add("@strCode", SqlDbType.NVarChar, 50).Value = strCode
        cmd.CommandType = CommandType.Text
        Try
            conn.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' As in AdminAttributesUpdate, 0 signals failure and the exception is logged rather
            ' than rethrown.
            res = 0
            Dim message As String
            message = "AccAdministrationDB , Error 2"
            Call ErrorLog.WriteMsg(message, ex, False)
        Finally
            If (Not conn Is Nothing) Then
                conn.Close()
            End If
        End Try
        Return res
    End Function
End Class
