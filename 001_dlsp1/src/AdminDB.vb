' Shared helpers run administrative writes and lookups against SQL Server: admin stored
' procedures, unit-of-measure rows in inv_uom, code rows in inv_clr, label lists and the JR_AGE
' row of app_info. Each method opens its own connection from My.Settings.connectionString, runs
' one stored procedure or inline batch, and closes the connection in Finally. Integer results use
' 99 for success and 0 when an exception is caught. Inserts in uomUpdate and clrUpdate return the
' new identity instead. Exceptions are never rethrown; they are passed to ErrorLog.WriteMsg with a
' per-method tag, and loaders return whatever their DataSet holds.
Imports System.Data.SqlClient
Imports gartara.serviceDataContracts

Public Class AdminDB

    ''' <summary>
    ''' Runs admin_delete for the code ID and attribute name. The result stays 99 unless opening or
    ''' executing throws, in which case it becomes 0.
    ''' </summary>
    Public Shared Function attribDel(ByVal AttributeTypeID As Integer, ByVal Attribute As String, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim result As Integer = 99

        Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand("admin_delete", cn)
        cmd.Parameters.Add("@CodeID", SqlDbType.Int, 50).Value = AttributeTypeID
        cmd.Parameters.Add("@Attribute", SqlDbType.VarChar, 50).Value = Attribute

        cmd.CommandType = CommandType.StoredProcedure

        Try
            cn.Open()
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            result = 0
            ErrorLog.WriteMsg("AdminDB , Error 1", ex, False)
        Finally
            If cn IsNot Nothing Then
                cn.Close()
            End If
        End Try


        Return result
    End Function
    Public Shared Function attribUpdate(ByVal AttributeTypeID As Integer, ByVal tableName As String, ByVal Description As String, ByVal Value As Decimal, ByVal Code As String, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim result As Integer = 99

        Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand("admin_update", cn)
        cmd.Parameters.Add("@CodeID", SqlDbType.Int, 50).Value = AttributeTypeID
        cmd.Parameters.Add("@Attribute", SqlDbType.VarChar, 50).Value = tableName
        cmd.Parameters.Add("@Description", SqlDbType.NVarChar, 75).Value = Description
        cmd.Parameters.Add("@Value", SqlDbType.Decimal, 50).Value = Value
        cmd.Parameters.Add("@Code", SqlDbType.NVarChar, 50).Value = Code

        cmd.CommandType = CommandType.StoredProcedure

        Try
            cn.Open()
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            result = 0
            ErrorLog.WriteMsg("AdminDB , Error 2", ex, False)
        Finally
            If cn IsNot Nothing Then
                cn.Close()
            End If
        End Try

        Return result
    End Function
    ''' <summary>
    ''' As a Sub it returns nothing and only logs failures, so callers cannot tell whether
    ''' admin_attribute_delete_verify ran.
    ''' </summary>
    Public Shared Sub attribDelVerify(ByVal AttributeTypeID As Integer, ByVal Attribute As String, ByVal UserID As Integer, ByVal userS As String)
        Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)

        Dim cmd As New SqlCommand("admin_attribute_delete_verify", cn)
        cmd.Parameters.Add("@AttributeTypeID", SqlDbType.Int, 10).Value = AttributeTypeID
        cmd.Parameters.Add("@Attribute", SqlDbType.VarChar, 50).Value = Attribute

        cmd.CommandType = CommandType.StoredProcedure

        Try
            cn.Open()
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            ErrorLog.WriteMsg("AdminDB , Error 3", ex, False)
        Finally
            If cn IsNot Nothing Then
                cn.Close()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Unlike the identity-returning inserts below, this does not read back a new ID, so the result
    ''' is only 99 or 0.
    ''' </summary>
    Public Shared Function attribInsert(ByVal UserID As Integer, ByVal userS As String, ByVal CodeDescription As String, ByVal tableName As String, ByVal Value As Decimal, ByVal Code As String) As Integer
        Dim result As Integer = 99

        Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand("admin_insert", cn)
        cmd.Parameters.Add("@CodeDescription", SqlDbType.NVarChar, 75).Value = CodeDescription
        cmd.Parameters.Add("@tablename", SqlDbType.VarChar, 50).Value = tableName
        cmd.Parameters.Add("@Value", SqlDbType.Decimal, 50).Value = Value
        cmd.Parameters.Add("@Code", SqlDbType.NVarChar, 50).Value = Code

        cmd.CommandType = CommandType.StoredProcedure

        Try
            cn.Open()
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            result = 0
            ErrorLog.WriteMsg("AdminDB , Error 4", ex, False)
        Finally
            If cn IsNot Nothing Then
                cn.Close()
            End If
        End Try

        Return result
    End Function



    ''' <summary>
    ''' Builds one of three inline batches from ua. It returns the new uomID on insert, 99 after an
    ''' update or delete, and 0 if execution throws. Any other ua value leaves SQL empty, so
    ''' execution throws inside Try and 0 is returned.
    ''' </summary>
    Public Shared Function uomUpdate(ByVal uomID As Integer, ByVal uomDescription As String, ByVal multiple As Decimal, ByVal ParentID As Integer, ByVal ua As Enum2.UpdateAction, ByVal TypeID As Enum2.UOMType, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim typeIdn As Integer = TypeID
        Dim SQL As String = ""
        If ua = Enum2.UpdateAction.Update Then
            ' If inv_in rows already use this unit, the caller's multiple and parent are
            ' overridden. Example: uomID 7 with 3 inv_in rows, sent with multiple 12 and parent 4,
            ' is stored with multiple 1 and parent 7.
            SQL = "declare @invCount int set @invCount=isnull((Select count(ItemNumber) from inv_in where uomID=@uomID),0) "
            SQL &= " If (@invCount>0) Begin set @multiple=1 set @parentID=@uomID end "
            SQL &= " update inv_uom set uomMultiple=@multiple,parentID=@ParentID,uomDescription= @uomDescription,LastUpdated=getdate(),TypeID=@TypeID where uomID=@uomID "
            SQL &= " update inv_uom set uomMultiple=1,LastUpdated=getdate() where ParentID=uomID "
        ElseIf ua = Enum2.UpdateAction.Delete Then
            SQL = "Delete  inv_uom where uomID=@uomID "
        ElseIf ua = Enum2.UpdateAction.Insert Then
            ' New units always start with uomMultiple 1 whatever multiple is passed. For TypeID 1
            ' the row becomes its own parent via SCOPE_IDENTITY, and the final Select hands that
            ' ID to ExecuteScalar.
            SQL = "INSERT inv_uom(uomDescription,uomMultiple,LastUpdated,TypeID,ParentID)VALUES (@uomDescription, 1,getdate(),@TypeID,@ParentID) "
            SQL &= " declare @uomIDNew int= SCOPE_IDENTITY() "
            SQL &= " If (@TypeID=1) Begin "
            SQL &= " Update inv_uom set ParentID=@uomIDNew where uomID=@uomIDNew "
            SQL &= " End "
            SQL &= " Select @uomIDNew"
        End If
        Dim result As Integer = 99
        Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand(SQL, cn)
        ' uomID and ParentID are bound as SmallInt, so they must fit in -32768 to 32767. Every
        ' parameter is bound for every branch; the server ignores those a batch does not
        ' reference.
        cmd.Parameters.Add("@uomID", SqlDbType.SmallInt, 50).Value = uomID
        cmd.Parameters.Add("@uomDescription", SqlDbType.NVarChar, 50).Value = uomDescription
        cmd.Parameters.Add("@ParentID", SqlDbType.SmallInt, 50).Value = ParentID
        cmd.Parameters.Add("@multiple", SqlDbType.Decimal, 50).Value = multiple
        cmd.Parameters.Add("@TypeID", SqlDbType.Int, 50).Value = typeIdn

        cmd.CommandType = CommandType.Text

        Try
            cn.Open()
            ' Only the insert batch ends in a Select, so only it is read with ExecuteScalar.
            If ua = Enum2.UpdateAction.Insert Then
                result = Convert.ToInt32(cmd.ExecuteScalar)
            Else
                cmd.ExecuteNonQuery()
            End If

        Catch ex As Exception
            result = 0
            ErrorLog.WriteMsg("AdminDB , Error 5", ex, False)
        Finally
            If cn IsNot Nothing Then
                cn.Close()
            End If
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Uses the same dispatch as uomUpdate, chosen by the literal strings update, insert and delete
    ''' against inv_clr. Any other string leaves SQL empty and yields 0.
    ''' </summary>
    Public Shared Function clrUpdate(ByVal CodeID As Integer, ByVal Code As String, ByVal CodeName As String, ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim SQL As String = ""

        If updateAction = "update" Then
            SQL = " update inv_clr set Code=@Code,CodeName=@CodeName,LastUpdated=getdate() where CodeID=@CodeID "

        ElseIf updateAction = "insert" Then
            ' SCOPE_IDENTITY yields a numeric value, which Convert.ToInt32 in the Try turns into
            ' the returned CodeID.
            SQL = "INSERT inv_clr(Code,CodeName,LastUpdated)VALUES (@Code, @CodeName,getdate())  Select SCOPE_IDENTITY() as CodeID"

        ElseIf updateAction = "delete" Then
            SQL = "Delete inv_clr where CodeID=@CodeID "

        End If
        Dim result As Integer = 99
        Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand(SQL, cn)
        cmd.Parameters.Add("@CodeID", SqlDbType.Int, 50).Value = CodeID
        cmd.Parameters.Add("@Code", SqlDbType.NVarChar, 50).Value = Code
        cmd.Parameters.Add("@CodeName", SqlDbType.NVarChar, 50).Value = CodeName

        cmd.CommandType = CommandType.Text

        Try
            cn.Open()
            If updateAction = "insert" Then
                result = Convert.ToInt32(cmd.ExecuteScalar)
            Else
                cmd.ExecuteNonQuery()
            End If


        Catch ex As Exception
            result = 0
            ErrorLog.WriteMsg("AdminDB , Error 6", ex, False)
        Finally
            If cn IsNot Nothing Then
                cn.Close()
            End If
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Fills five SELECT results into one DataSet. The adapter names them Table through Table4 in
    ''' statement order: statuses, TypeID 3 labels, TypeID 2 labels, view labels, TypeID 1 labels.
    ''' Callers index by that order.
    ''' </summary>
    Public Shared Function loadAppLabels(ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim SQL As String = ""

        ' Only statuses with Display=1 are returned, newest UserUpdate first and then by StatusID.
        ' Where a semicolon is missing, the space between statements is enough for T-SQL.
        SQL = "Select convert(int,StatusID) as StatusID, StatusName as [Status], Display,UserUpdate " & " from pro_st where Display=1 order by UserUpdate Desc, StatusID; " &
            " Select CodeID, Label " & " from app_lbl_str3 Where TypeID=3  order by Label; " &
            " Select CodeID, Label " & " from app_lbl_str3 Where TypeID=2 order by Label " &
            " Select CodeID, Label " & " from app_lbl_views order by CodeID  " &
             " Select CodeID, Label " & " from app_lbl_str3 Where TypeID=1  order by Label; "
        Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter

        Dim cmd As New SqlCommand(SQL, cn)

        cmd.CommandType = CommandType.Text

        da.SelectCommand = cmd

        Try
            ' Fill opens and closes the closed connection itself. On failure the DataSet may hold
            ' some tables or none.
            da.Fill(ds)
        Catch ex As Exception
            ErrorLog.WriteMsg("AdminDB , Error 7", ex, False)
        Finally
            If cn IsNot Nothing Then
                cn.Close()
            End If
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Returns the app_info row whose Property is JR_AGE, with Value, Value2 and Value3 renamed to
    ''' Days, Interval and LastUpdated. The Property text itself appears in a column called JR_AGE.
    ''' </summary>
    Public Shared Function loadAdditionalSettings(ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim SQL As String = ""

        SQL = "Select Property as JR_AGE , Value as [Days], Value2 as [Interval],Value3 as [LastUpdated] from app_info where Property='JR_AGE' "

        Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter

        Dim cmd As New SqlCommand(SQL, cn)

        cmd.CommandType = CommandType.Text

        da.SelectCommand = cmd

        Try
            da.Fill(ds)
        Catch ex As Exception
            ErrorLog.WriteMsg("AdminDB , Error 8", ex, False)
        Finally
            If cn IsNot Nothing Then
                cn.Close()
            End If
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Writes gl.int and gl.int2 into Value and Value2 of the app_info row whose Property equals
    ''' gl.key, and stamps Value3 with server time. Only updateName AGE_INVOICE builds a statement;
    ''' any other name leaves SQL empty and returns 0.
    ''' </summary>
    Public Shared Function AdditionalSettingsUpdate(gl As glUpdateData, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim SQL As String = ""
        Select Case gl.updateName
            Case "AGE_INVOICE"
                ' The two values enter the SQL text as their ToString forms, not as parameters.
                ' For example, 30 and 7 give Value=30,Value2=7.
                SQL = "  update app_info set Value=" & gl.int.ToString & ",Value2=" & gl.int2.ToString & ",Value3=getdate() where Property=@Key"

        End Select


        Dim result As Integer = 99
        Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand(SQL, cn)
        cmd.Parameters.Add("@Key", SqlDbType.NVarChar, 75).Value = gl.key

        cmd.CommandType = CommandType.Text

        Try
            cn.Open()
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            result = 0
            ErrorLog.WriteMsg("AdminDB , Error 9", ex, False)
        Finally
            If cn IsNot Nothing Then
                cn.Close()
            End If
        End Try

        Return result
    End Function
End Class
