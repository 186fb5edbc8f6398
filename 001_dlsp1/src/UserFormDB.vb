' Data access for users, roles, permissions and user images in SQL Server, through shared
' functions that keep no state between calls, so they can be called in any order. Every function
' except Connect builds its own SqlConnection from the configured connection string and closes it
' in a Finally block. Reads fill a DataTable or DataSet with a SqlDataAdapter, and writes return
' an integer status. No exception escapes: each is passed to ErrorLog.WriteMsg with a numbered
' message, reads then return whatever was filled (often an empty table named "nodata"), and writes
' return 0.
Imports System.Data.SqlClient

Public Class UserFormDB


    ''' <summary>
    ''' Fill opens the closed connection itself and closes it again afterwards, so no Open call is
    ''' needed. On failure the returned table is empty.
    ''' </summary>
    Public Shared Function loadUserIndex(UserID As Integer, userS As String) As DataTable
        Dim dt As DataTable = New DataTable("nodata")

        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim adp As New SqlDataAdapter("users_load", conn)

        Try
            adp.Fill(dt)
        Catch ex As Exception
            Dim msg = "UserDB , Error 1  "
            Call ErrorLog.WriteMsg(msg, ex, False)

        Finally
            ' Closing a connection that Fill has already closed does nothing. The close matters in
            ' the write functions, which open the connection themselves.
            If Not (conn Is Nothing) Then
                conn.Close()
            End If
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns at most the row of us_users matching UserID, with DateCreated renamed DateStarted.
    ''' An unknown ID gives a table with columns but no rows.
    ''' </summary>
    Public Shared Function verifyUserID(UserID As Integer, includeImage As Boolean, UserIDSender As Integer, userS As String) As DataTable
        Dim ssql As String = ""
        Dim dt As DataTable

        ' Passing True adds the UserImage and ImageID columns to the result. Callers that read
        ' those columns must pass True.
        If includeImage = True Then
            ssql = "Select UserName,FirstName,LastName,RoleID,DateCreated as DateStarted, LastUpdated,LastLogin,UserImage,ImageID,TypeID from us_users where UserID=@UserID "
        Else
            ssql = "Select UserName,FirstName,LastName,RoleID,DateCreated as DateStarted, LastUpdated,LastLogin,TypeID from us_users where UserID=@UserID "
        End If

        dt = New DataTable("nodata")
        ' MinimumCapacity only sets aside storage for rows. It adds no row, so Rows.Count is still
        ' 0 when no user matches.
        dt.MinimumCapacity = 1

        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim adp As New SqlDataAdapter
        Dim cmd As New SqlCommand(ssql, conn)
        cmd.Parameters.Add("@UserID", SqlDbType.Int, 50).Value = UserID
        cmd.CommandType = CommandType.Text
        adp.SelectCommand = cmd

        Try
            adp.Fill(dt)
        Catch ex As Exception
            Dim msg = "UserDB , Error 2  "
            Call ErrorLog.WriteMsg(msg, ex, False)

        Finally
            If Not (conn Is Nothing) Then
                conn.Close()
            End If
        End Try

        Return dt
    End Function


    ''' <summary>
    ''' Returns the new ID for "insert" and 99 for the other actions. It returns 0 when anything
    ''' throws. 99 is also returned when the statement matched no row.
    ''' </summary>
    Public Shared Function UserUpdate(UserID As Integer, UserName As String, UserPassword As String, FirstName As String, LastName As String, RoleID As Integer, DateStarted As DateTime, updateAction As String, UserIDSender As Integer, userS As String) As Integer
        ' update action will be used to determine if  updating an existing user or inserting a new one
        Dim proc As String = ""
        Dim newID As Integer

        ' Any updateAction other than the four listed leaves proc empty. Running a command with
        ' empty text throws, so the call logs the error and returns 0.
        If updateAction = "update" Then
            proc = "user_update"
        ElseIf updateAction = "insert" Then
            proc = "user_insert"
        ElseIf updateAction = "delete" Then
            ' Users whose TypeID is 1 are never deleted by this statement. Asking to delete one
            ' affects no row but still returns 99.
            proc = "Delete us_users where UserID=@UserID and TypeID<>1"
        ElseIf updateAction = "delete_image" Then
            proc = "Update us_users set UserImage=null, ImageID='' where UserID=@UserID"
        Else
        End If

        newID = 99
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand(proc, conn)

        ' All seven parameters are added for every action. The two text statements refer only to
        ' @UserID, while the stored procedures receive the full set.
        cmd.Parameters.Add("@UserID", SqlDbType.Int, 50).Value = UserID
        cmd.Parameters.Add("@UserName", SqlDbType.NVarChar, 50).Value = UserName
        cmd.Parameters.Add("@UserPassword", SqlDbType.NVarChar, 50).Value = UserPassword
        cmd.Parameters.Add("@FirstName", SqlDbType.NVarChar, 75).Value = FirstName
        cmd.Parameters.Add("@LastName", SqlDbType.NVarChar, 75).Value = LastName
        cmd.Parameters.Add("@RoleID", SqlDbType.Int, 50).Value = RoleID
        cmd.Parameters.Add("@DateStarted", SqlDbType.DateTime2, 50).Value = DateStarted

        If updateAction = "delete" Or updateAction = "delete_image" Then
            cmd.CommandType = CommandType.Text
        Else
            cmd.CommandType = CommandType.StoredProcedure
        End If
        Try
            conn.Open()
            ' Convert.ToInt32 turns a Nothing result (procedure returned no rows) into 0. A DBNull
            ' result throws, which the Catch also turns into 0.
            If updateAction = "insert" Then
                newID = Convert.ToInt32(cmd.ExecuteScalar())
            Else
                cmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            newID = 0
            Dim msg = "UserDB , Error 3  "
            Call ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (conn Is Nothing) Then
                conn.Close()
            End If

        End Try

        Return newID
    End Function

    Public Shared Function loadUserRoles(UserID As Integer, userS As String) As DataSet
        ' The fourth column has no alias, so the adapter gives it a default name. Callers should
        ' read it by position.
        Dim ssql As String = "Select RoleID,RoleName,DateRaised,isnull(LastUpdated,DateRaised) from us_roles Order By RoleID"
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim adp As New SqlDataAdapter
        Dim cmd As New SqlCommand(ssql, conn)
        Dim ds As DataSet = New DataSet
        cmd.CommandType = CommandType.Text
        adp.SelectCommand = cmd


        Try
            adp.Fill(ds)
        Catch ex As Exception
            Dim msg = "UserDB , Error 4  "
            Call ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (conn Is Nothing) Then
                conn.Close()
            End If
        End Try

        Return ds
    End Function

    Public Shared Function loadRolesPermissions(filter As String, RoleID As Integer, UserID As Integer, userS As String) As DataSet
        Dim ssql As String = ""
        Dim ds As DataSet

        ' Only "role_treeview" sets any SQL. Any other filter leaves the command text empty, so
        ' Fill throws, the error is logged and an empty DataSet is returned.
        If filter = "role_treeview" Then
            ' Two SELECTs run in one batch, so Fill creates two tables. Tables(0) holds the roles
            ' and Tables(1) holds each role's permissions from us_page joined to us_rolep.
            ssql = "Select RoleName,RoleID as RoleID from us_roles order by RoleID  Select per.CodeName as [Permission],per.Code,per.CodeID,rolep.RoleID  from us_page per join us_rolep rolep on per.CodeID=rolep.CodeID  order by per.CodeName"
        Else
        End If

        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim adp As New SqlDataAdapter
        Dim cmd As New SqlCommand(ssql, conn)
        ds = New DataSet
        cmd.Parameters.Add("@RoleID", SqlDbType.Int, 50).Value = RoleID
        cmd.CommandType = CommandType.Text
        adp.SelectCommand = cmd

        Try
            adp.Fill(ds)
        Catch ex As Exception
            Dim msg = "UserDB , Error 5"
            Call ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (conn Is Nothing) Then
                conn.Close()
            End If
        End Try

        Return ds
    End Function


    Public Shared Function verifyUserName(DomainName As String, DomainUserName As String, MachineName As String,
                                          Application As String, UserName As String, UserS As String, LoginVerify As Boolean) As DataTable

        Dim dt As DataTable = New DataTable("nodata")
        dt.MinimumCapacity = 1

        Dim conn As New SqlConnection(My.Settings.connectionString)

        Try
            Dim adp As New SqlDataAdapter
            Dim cmd As New SqlCommand("user_verify", conn)
            cmd.Parameters.Add("@UserName", SqlDbType.NVarChar, 50).Value = UserName
            cmd.Parameters.Add("@updateLogin", SqlDbType.Bit, 50).Value = LoginVerify
            cmd.CommandType = CommandType.StoredProcedure
            adp.SelectCommand = cmd
            adp.Fill(dt)
            If dt.Rows.Count = 1 Then
            End If
        Catch ex As Exception
            Dim msg = "UserDB , Error 6"
            Call ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (conn Is Nothing) Then
                conn.Close()
            End If
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Builds a one-row table from assembly version, title and settings without querying the
    ''' database. If adding a column or value throws, the table may come back without its row.
    ''' </summary>
    Public Shared Function Connect() As DataTable

        Dim dt As DataTable = New DataTable("nodata")

        Try
            dt.Columns.Add("VersionNoMajor", GetType(Integer))
            dt.Columns.Add("VersionNoMinor", GetType(Integer))
            dt.Columns.Add("Build", GetType(Integer))
            dt.Columns.Add("AppName", GetType(String))
            dt.Columns.Add("dbName", GetType(String))
            dt.Columns.Add("ServerName", GetType(String))

            Dim dr = dt.NewRow

            dr("VersionNoMajor") = My.Application.Info.Version.Major
            dr("VersionNoMinor") = My.Application.Info.Version.Minor
            dr("Build") = My.Application.Info.Version.Build
            dr("AppName") = My.Application.Info.Title
            dr("dbName") = My.Settings.dbName
            ' GetHostName returns the local machine's name, not the database server's, upper-cased
            ' here.
            dr("ServerName") = System.Net.Dns.GetHostName.ToUpper

            dt.Rows.Add(dr)
            ' AcceptChanges marks the new row Unchanged instead of Added, so its RowState does not
            ' show a pending insert.
            dt.AcceptChanges()

        Catch ex As Exception
            Dim msg = "UserDB , Error 7"
            Call ErrorLog.WriteMsg(msg, ex, False)
        End Try


        Return dt

    End Function

    ''' <summary>
    ''' Writes the image bytes and ImageID onto the user's row. It returns 99 after the update runs,
    ''' even if no row matched, and 0 if it throws.
    ''' </summary>
    Public Shared Function insertUserImage(UserID As Integer, Image As Byte(), fileSize As Long, ImageID As String, UserIDSender As Integer, userS As String) As Integer

        Dim newID As Integer
        newID = 99

        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand("update us_users set UserImage=@Image1, ImageID=@ImageID1 where UserID=@UserID", conn)

        cmd.Parameters.Add("@UserID", SqlDbType.Int, 50).Value = UserID
        ' The parameter size comes from fileSize, which is expected to equal Image.Length.
        cmd.Parameters.Add("@Image1", SqlDbType.Binary, fileSize).Value = Image
        cmd.Parameters.Add("@ImageID1", SqlDbType.NVarChar, 75).Value = ImageID

        cmd.CommandType = CommandType.Text

        Try
            conn.Open()
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            newID = 0
            Dim msg = "UserDB , Error 8"
            Call ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (conn Is Nothing) Then
                conn.Close()
            End If

        End Try

        Return newID
    End Function


End Class
