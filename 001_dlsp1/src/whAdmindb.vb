Imports System.Data.SqlClient
Imports mireto
''' <summary>
''' Calls for adding and removing plant attribute types. Both log failures and return nothing, so a
''' caller cannot tell whether the change was made.
''' </summary>
Public Class whAdminDB

    Public Shared Sub RemoveTypeAttributePlant(ByVal AttributeTypeID As Integer,
                                               ByVal Attribute As String, ByVal UserID As Integer, ByVal userS As String)
        ' Each call builds its own connection from the configured connection string, so the two
        ' methods share no connection or state.
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand("admin_attribute_plant_delete", conn)
        cmd.Parameters.Add("@AttributeTypeID", SqlDbType.Int, 10).Value = AttributeTypeID
        cmd.Parameters.Add("@Attribute", SqlDbType.VarChar, 50).Value = Attribute
        ' The command text is run as a stored procedure name because of this setting, and the two
        ' parameters are its only inputs.
        cmd.CommandType = CommandType.StoredProcedure

        Try
            ' Open sits inside the Try, so a connection failure is logged and swallowed like a
            ' failed delete.
            conn.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' The attribute name is appended so the log shows which removal failed.
            Dim msg = "PlantAdministrationDB , Error   - unable to remove attribute type for- " + Attribute
            Call ErrorLog.WriteMsg(msg, ex, False)
        Finally
            ' Close runs on success and on failure, including when Open failed, which
            ' SqlConnection allows.
            If Not (conn Is Nothing) Then
                conn.Close()
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Passes the new attribute name and target table name to the insert procedure, with the same
    ''' catch-and-log handling as the removal.
    ''' </summary>
    Public Shared Sub insertTypeAttributePlant(ByVal NewAttributeName As String, ByVal tableName As String, ByVal UserID As Integer, ByVal userS As String)
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand("admin_attribute_plant_insert", conn)
        cmd.Parameters.Add("@attributename", SqlDbType.VarChar, 50).Value = NewAttributeName
        cmd.Parameters.Add("@tablename", SqlDbType.VarChar, 50).Value = tableName
        cmd.CommandType = CommandType.StoredProcedure

        Try
            conn.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' This message names the table rather than the new attribute.
            Dim msg = "PlantAdministrationDB , Error   - unable to insert new attribute type " + tableName
            Call ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (conn Is Nothing) Then
                conn.Close()
            End If
        End Try


    End Sub

End Class
