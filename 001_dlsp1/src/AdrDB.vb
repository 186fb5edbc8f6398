' Shared data-access methods read and write address rows in add_adr, keyed by a source ID; in
' loadList, source 2 joins pl_acc and source 3 joins sl_acc. Each method opens its own connection
' from My.Settings.connectionString and runs a stored procedure or inline SQL. Any exception is
' logged through ErrorLog.WriteMsg without rethrowing, and the connection is closed in Finally.
' Readers return a DataTable that is empty on failure, insert returns the new ID or 0, and the
' other writers return True unless an exception was caught. delete keeps the row but moves its
' SourceID to 11, 22 or 33, so loadList, which filters on SourceID, no longer lists it.
Imports System.Data.SqlClient
Imports gartara.serviceDataContracts

Public Class AdrDB

    ''' <summary>
    ''' Reads one account's addresses under one source through add_load. SourceID is TinyInt, so it
    ''' must be 0 to 255. The table keeps the name nodata even when filled.
    ''' </summary>
    Public Overloads Shared Function load(ByVal sourceID As Integer, AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As SqlDataAdapter
        Dim cmd As SqlCommand
        Dim dt = New DataTable("nodata")

        da = New SqlDataAdapter

        cmd = New SqlCommand("add_load", cn)
        cmd.Parameters.Add("@SourceID", SqlDbType.TinyInt, 10).Value = sourceID
        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        cmd.CommandType = CommandType.StoredProcedure

        da.SelectCommand = cmd

        Try
            da.Fill(dt)
        Catch ex As Exception
            ErrorLog.WriteMsg("AdrDB , Error 1", ex, False)
        Finally
            If cn IsNot Nothing Then
                cn.Close()
            End If
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Lists addresses of one address type and source, ordered by AccountID. Each row carries the
    ''' account's ID and name from the joined account table.
    ''' </summary>
    Public Overloads Shared Function loadList(ByVal sourceID As Integer, ByVal adr As Enum1.AddressTypes, ByVal StatusID As Integer, ByVal isActive As Boolean, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim typeID As Integer = adr
        Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As SqlDataAdapter
        Dim cmd As SqlCommand
        Dim dt = New DataTable("nodata")

        Dim SQL As String
        Dim part As String = ""
        ' Only sourceID 3 and 2 define the ent alias used by the SELECT. With any other value the
        ' server cannot resolve ent, Fill throws, and an empty table is returned.
        If sourceID = 3 Then
            ' StatusID 0 means no status filter. Example: sourceID 2, StatusID 0 and isActive True
            ' lists addresses of active pl_acc accounts of every status.
            If StatusID = 0 Then
                part = " join sl_acc ent on addr.AccountID=ent.AccountID and ent.IsActive=@IsActive "
            Else
                part = " join sl_acc ent on addr.AccountID=ent.AccountID and ent.StatusID=@StatusID and ent.IsActive=@IsActive "
            End If
        ElseIf sourceID = 2 Then
            If StatusID = 0 Then
                part = " join pl_acc ent on addr.AccountID=ent.AccountID and ent.IsActive=@IsActive "
            Else
                part = " join pl_acc ent on addr.AccountID=ent.AccountID and ent.StatusID=@StatusID and ent.IsActive=@IsActive "
            End If

        End If

        da = New SqlDataAdapter
        SQL = ""
        SQL = "Select ent.AccountID as AccountNo, ent.AccountName as [Name],  addr.AddLine1 as Street,addr.AddLine2 as Line2,addr.AddLine3 as Line3,addr.AddPostCode as Postcode,addr.AddLine4 as Country, addr.TelNo,addr.eMail,addr.Contact  from add_adr addr" & part & " where addr.TypeID=@AdrTypeID and addr.SourceID=@SourceID order by ent.AccountID"
        cmd = New SqlCommand(SQL, cn)
        ' @StatusID is bound even when the join does not use it; the server ignores it then.
        cmd.Parameters.Add("@SourceID", SqlDbType.TinyInt, 50).Value = sourceID
        cmd.Parameters.Add("@AdrTypeID", SqlDbType.TinyInt, 50).Value = typeID
        cmd.Parameters.Add("@StatusID", SqlDbType.TinyInt, 50).Value = StatusID
        cmd.Parameters.Add("@IsActive", SqlDbType.Bit, 50).Value = isActive

        cmd.CommandType = CommandType.Text

        da.SelectCommand = cmd

        Try
            da.Fill(dt)
        Catch ex As Exception
            ErrorLog.WriteMsg("AdrDB , Error 2", ex, False)
        Finally
            If cn IsNot Nothing Then
                cn.Close()
            End If
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Loads one address through add_load_ID. MinimumCapacity 1 only pre-sizes the table for the
    ''' single expected row.
    ''' </summary>
    Public Overloads Shared Function byID(ByVal AddressID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As SqlDataAdapter
        Dim cmd As SqlCommand
        Dim dt = New DataTable("addresses")
        dt.MinimumCapacity = 1

        da = New SqlDataAdapter

        cmd = New SqlCommand("add_load_ID", cn)
        cmd.Parameters.Add("@AddressID", SqlDbType.Int, 50).Value = AddressID

        cmd.CommandType = CommandType.StoredProcedure


        da.SelectCommand = cmd

        Try
            da.Fill(dt)
        Catch ex As Exception
            ErrorLog.WriteMsg("AdrDB , Error 3", ex, False)
        Finally
            If cn IsNot Nothing Then
                cn.Close()
            End If
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Returns the value add_insert selects, converted to Integer, as the new address ID. If the
    ''' call throws, NewID keeps its default 0, so 0 signals failure.
    ''' </summary>
    Public Overloads Shared Function insert(ByVal sourceID As Integer, ByVal AccountID As Integer, ByVal addLine1 As String, ByVal addLine2 As String, ByVal addline3 As String, ByVal postcode As String, ByVal country As String, ByVal telno As String, ByVal email As String, ByVal FaxNo As String, ByVal contact As String, ByVal DefaultA As Boolean, ByVal TypeName As String, ByVal TypeID As Integer, ByVal CopyToAll As Boolean, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)

        Dim cmd As New SqlCommand("add_insert", cn)
        cmd.Parameters.Add("@SourceID", SqlDbType.TinyInt, 10).Value = sourceID
        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        cmd.Parameters.Add("@AddLine1", SqlDbType.NVarChar, 50).Value = addLine1
        cmd.Parameters.Add("@AddLine2", SqlDbType.NVarChar, 50).Value = addLine2
        cmd.Parameters.Add("@AddLine3", SqlDbType.NVarChar, 50).Value = addline3
        cmd.Parameters.Add("@AddPostCode", SqlDbType.NVarChar, 50).Value = postcode
        cmd.Parameters.Add("@AddLine4", SqlDbType.NVarChar, 50).Value = country
        cmd.Parameters.Add("@TelNo", SqlDbType.NVarChar, 125).Value = telno
        cmd.Parameters.Add("@eMail", SqlDbType.NVarChar, 125).Value = email
        cmd.Parameters.Add("@FaxNo", SqlDbType.NVarChar, 125).Value = FaxNo
        cmd.Parameters.Add("@Contact", SqlDbType.NVarChar, 125).Value = contact
        cmd.Parameters.Add("@IsDefault", SqlDbType.Bit, 50).Value = DefaultA
        cmd.Parameters.Add("@TypeName", SqlDbType.NVarChar, 125).Value = TypeName
        cmd.Parameters.Add("@TypeID", SqlDbType.TinyInt, 50).Value = TypeID
        ' CopyAll is sent as given here, whereas update clears it for TypeID other than 1.
        cmd.Parameters.Add("@CopyAll", SqlDbType.Bit, 50).Value = CopyToAll

        cmd.CommandType = CommandType.StoredProcedure

        Dim NewID As Integer
        Try
            cn.Open()
            NewID = Convert.ToInt32(cmd.ExecuteScalar)
        Catch ex As Exception
            ErrorLog.WriteMsg("AdrDB , Error 5", ex, False)
        Finally
            If cn IsNot Nothing Then
                cn.Close()
            End If
        End Try

        Return NewID
    End Function

    Public Overloads Shared Function update(ByVal AddressID As Integer, ByVal addLine1 As String, ByVal addLine2 As String, ByVal addline3 As String, ByVal postcode As String, ByVal country As String, ByVal telno As String, ByVal email As String, ByVal FaxNo As String, ByVal contact As String, ByVal DefaultA As Boolean, ByVal TypeName As String, ByVal TypeID As Integer, ByVal CopyToAll As Boolean, ByVal UseName As Boolean, ByVal UserID As Integer, ByVal userS As String) As Boolean
        ' CopyToAll is honoured only for TypeID 1. For example, TypeID 2 with CopyToAll True sends
        ' @CopyAll 0.
        If TypeID <> 1 Then CopyToAll = False
        Dim result As Boolean = True
        Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand("add_update", cn)
        cmd.Parameters.Add("@AddressID", SqlDbType.Int, 50).Value = AddressID
        cmd.Parameters.Add("@AddLine1", SqlDbType.NVarChar, 50).Value = addLine1
        cmd.Parameters.Add("@AddLine2", SqlDbType.NVarChar, 50).Value = addLine2
        cmd.Parameters.Add("@AddLine3", SqlDbType.NVarChar, 50).Value = addline3
        cmd.Parameters.Add("@AddPostCode", SqlDbType.NVarChar, 50).Value = postcode
        cmd.Parameters.Add("@AddLine4", SqlDbType.NVarChar, 50).Value = country
        cmd.Parameters.Add("@TelNo", SqlDbType.NVarChar, 50).Value = telno
        cmd.Parameters.Add("@eMail", SqlDbType.NVarChar, 125).Value = email
        cmd.Parameters.Add("@FaxNo", SqlDbType.NVarChar, 125).Value = FaxNo
        cmd.Parameters.Add("@Contact", SqlDbType.NVarChar, 125).Value = contact
        cmd.Parameters.Add("@IsDefault", SqlDbType.Bit, 50).Value = DefaultA
        cmd.Parameters.Add("@TypeName", SqlDbType.NVarChar, 125).Value = TypeName
        cmd.Parameters.Add("@TypeID", SqlDbType.TinyInt, 50).Value = TypeID
        cmd.Parameters.Add("@CopyAll", SqlDbType.Bit, 50).Value = CopyToAll
        cmd.Parameters.Add("@UseName", SqlDbType.Bit, 50).Value = UseName


        cmd.CommandType = CommandType.StoredProcedure

        Try

            cn.Open()
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            ErrorLog.WriteMsg("AdrDB , Error 6", ex, False)
            result = False
        Finally
            If cn IsNot Nothing Then
                cn.Close()
            End If
        End Try


        Return result

    End Function
    Public Overloads Shared Function delete(ByVal AddressID As Integer, ByVal UserID As Integer, ByVal userS As String) As Boolean
        Dim result As Boolean = True
        Dim SQL As String
        ' Reads the current SourceID and maps 1 to 11, 2 to 22 and 3 to 33. Any other value,
        ' including an already mapped one, is written back unchanged, so a second call changes
        ' nothing. An unknown AddressID updates no row and still returns True.
        SQL = "Declare @SourceID tinyint =(Select SourceID from add_adr where AddressID=@AddressID) Update add_adr set SourceID= case when @SourceID=1 then 11 when @SourceID=2 then 22 when @sourceID=3 then 33 else SourceID end  where AddressID=@AddressID"

        Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand(SQL, cn)
        cmd.Parameters.Add("@AddressID", SqlDbType.Int, 50).Value = AddressID


        cmd.CommandType = CommandType.Text

        Try

            cn.Open()
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            ErrorLog.WriteMsg("AdrDB , Error 7", ex, False)
            result = False
        Finally
            If cn IsNot Nothing Then
                cn.Close()
            End If
        End Try
        Return result
    End Function
    Public Overloads Shared Function updateDefault(ByVal sourceID As Integer, ByVal AccountID As Integer, ByVal AddressID As Integer, ByVal UserID As Integer, ByVal userS As String) As Boolean
        Dim SQL As String
        Dim result As Boolean = True

        ' The clear must run before the set; in the reverse order the first statement would also
        ' clear the newly marked address. If AddressID belongs to another account, this account
        ' ends with no default.
        SQL = "Update add_adr set IsDefault=0 where AccountID=@AccountID and SourceID=@SourceID  Update add_adr set IsDefault=1 where AddressID=@AddressID "

        Dim cn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand(SQL, cn)
        cmd.Parameters.Add("@SourceID", SqlDbType.TinyInt, 10).Value = sourceID
        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        cmd.Parameters.Add("@AddressID", SqlDbType.Int, 50).Value = AddressID


        cmd.CommandType = CommandType.Text

        Try

            cn.Open()
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            ErrorLog.WriteMsg("AdrDB , Error 8", ex, False)
            result = False
        Finally
            If cn IsNot Nothing Then
                cn.Close()
            End If
        End Try
        Return result
    End Function

End Class
