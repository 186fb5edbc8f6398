' Reads and writes equipment records (eq_ref) and their categories (eq_ty) in SQL Server, using
' the connection string from My.Settings. Each shared method opens its own connection, runs one
' parameterized query or stored procedure, and closes the connection in Finally, so calls share no
' state and need no order. Errors are logged through ErrorLog.WriteMsg with a numbered label and
' not rethrown: queries then return an empty or partly filled DataTable named "nodata", and writes
' return 0 instead of 99. insertNewEquipReference accepts a table whose columns match the
' single-record result of loadEquipmentHeaders.
Imports System.Data.SqlClient
Public Class eqAdminDB

    ''' <summary>
    ''' RecordID -99 selects every item as a list with its category name, falling back to
    ''' dbo.str_label_gen('NF') when no eq_ty row matches. Any other value loads one full record, by
    ''' TagNo when AlternateRecordNo is non-empty and otherwise by RecordID. For example, RecordID 7
    ''' with AlternateRecordNo "P-101" filters on TagNo = 'P-101' and ignores 7.
    ''' </summary>
    Public Shared Function loadEquipmentHeaders(ByVal RecordID As Integer, ByVal AlternateRecordNo As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim dtheaders As New DataTable("nodata")
        Dim conn As SqlConnection
        Dim strSQL As String
        Dim includedCriteria As String = " where m.RecordID=@RecordID "
        ' AlternateRecordNo must not be Nothing: its Length is read before the Try, so a Nothing
        ' value throws to the caller without being logged.
        If AlternateRecordNo.Length > 0 Then
            includedCriteria = " where m.TagNo=@RecordNo "
        End If
        strSQL = ""
        If RecordID = -99 Then
            strSQL = "Select m.TagNo,m.TagName,isnull(ty.Category,dbo.str_label_gen('NF')) as [Category], m.Location,m.RecordID as EquipID " &
                " from eq_ref m " &
                " left join eq_ty ty on m.TypeID=ty.CategoryID  " &
                " order by m.TagNo"
        Else
            strSQL = "Select m.TagNo,m.TagName,m.TypeID as EquipTypeID,m.Location,m.InputRange,m.OutputRange,m.Manufacturer,m.Supplier,m.DateInstalled,m.ElapsedHrs as ElapsedHours,m.RecordID as EquipID,m.AddDetails,m.ImageID,m.ImageData as EquipImage,NetCost,m.DateRaised,m.LastUpdated,m.RecordID " &
           " from eq_ref m " &
           includedCriteria

        End If

        conn = New SqlConnection(My.Settings.connectionString)

        Try
            Dim da As New SqlDataAdapter
            Dim cmd As New SqlCommand(strSQL, conn)
            ' Both parameters are added whichever filter was chosen; the one absent from the SQL
            ' text is sent but not referenced.
            cmd.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = RecordID
            cmd.Parameters.Add("@RecordNo", SqlDbType.NVarChar, 50).Value = AlternateRecordNo
            cmd.CommandType = CommandType.Text
            da.SelectCommand = cmd
            ' Fill opens the closed connection itself and closes it again afterwards, so no
            ' explicit Open is needed here.
            da.Fill(dtheaders)
        Catch ex As Exception
            Dim ErrString As String = "EqDB , Error 1"
            ErrorLog.WriteMsg(ErrString, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return dtheaders
    End Function

    ''' <summary>
    ''' Returns the items of one category, including their image bytes, sorted by tag number; a
    ''' category with no items gives an empty table.
    ''' </summary>
    Public Shared Function loadEquipmentIndexBasic(ByVal CategoryID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim dtheaders As New DataTable("nodata")
        Dim conn As SqlConnection
        Dim strSQL As String



        strSQL = "Select m.TagNo,m.TagName, m.Location,m.ImageID, m.ImageData as Image ,m.RecordID as EquipID " &
            " from eq_ref m " &
            " where m.TypeID=@CategoryID  " &
            " order by m.TagNo"

        conn = New SqlConnection(My.Settings.connectionString)

        Try
            Dim da As New SqlDataAdapter
            Dim cmd As New SqlCommand(strSQL, conn)
            cmd.Parameters.Add("@CategoryID", SqlDbType.Int, 50).Value = CategoryID
            cmd.CommandType = CommandType.Text
            da.SelectCommand = cmd
            da.Fill(dtheaders)
        Catch ex As Exception
            Dim ErrString As String = "EqDB , Error 1.5"
            ErrorLog.WriteMsg(ErrString, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return dtheaders
    End Function


    Public Shared Function updateEquipmentDetails(ByVal EquipID As Integer, ByVal TagNo As String, ByVal TagName As String, ByVal Manufacturer As String, ByVal Supplier As String, ByVal DateInstalled As DateTime, ByVal ElapsedHrs As Decimal, ByVal InputRange As String, ByVal OutputRange As String, ByVal AdditionalDetails As String, ByVal EquipTypeID As Integer, ByVal Location As String, ByVal NetCost As Decimal) As Integer

        ' 99 marks success and is kept unless the stored procedure call throws, in which case 0 is
        ' returned after logging.
        Dim updateResultID As Integer = 99
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand("eq_ref_update", conn)
        cmd.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = EquipID
        cmd.Parameters.Add("@TagNo", SqlDbType.NVarChar, 50).Value = TagNo
        cmd.Parameters.Add("@TagName", SqlDbType.NVarChar, 100).Value = TagName
        cmd.Parameters.Add("@Manufacturer", SqlDbType.NVarChar, 100).Value = Manufacturer
        cmd.Parameters.Add("@Supplier", SqlDbType.NVarChar, 100).Value = Supplier
        cmd.Parameters.Add("@DateInstalled", SqlDbType.DateTime2, 50).Value = DateInstalled
        cmd.Parameters.Add("@ElapsedHrs", SqlDbType.Decimal, 50).Value = ElapsedHrs
        cmd.Parameters.Add("@InputRange", SqlDbType.NVarChar, 100).Value = InputRange
        cmd.Parameters.Add("@OutputRange", SqlDbType.NVarChar, 100).Value = OutputRange
        cmd.Parameters.Add("@AdditionalDetails", SqlDbType.NVarChar, 1000).Value = AdditionalDetails
        cmd.Parameters.Add("@EquipTypeID", SqlDbType.Int, 50).Value = EquipTypeID
        cmd.Parameters.Add("@Location", SqlDbType.NVarChar, 100).Value = Location
        cmd.Parameters.Add("@NetCost", SqlDbType.Decimal, 50).Value = NetCost
        cmd.CommandType = CommandType.StoredProcedure

        Try
            conn.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            updateResultID = 0
            Dim ErrString As String = "EqDB , Error 3 "
            ErrorLog.WriteMsg(ErrString, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return updateResultID
    End Function

    ''' <summary>
    ''' attribute "ref" deletes the whole row and "image" clears only ImageData and ImageID. Any
    ''' other value leaves the command text empty, ExecuteNonQuery then throws, and the method logs
    ''' and returns 0. A RecordID that matches no row still returns 99, since the affected-row count
    ''' is not read.
    ''' </summary>
    Public Shared Function RecordDelete(ByVal RecordID As Integer, ByVal attribute As String, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim updateResultID As Integer = 99
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As SqlCommand
        Dim strSQL As String = ""
        If attribute = "ref" Then
            strSQL = "Delete eq_ref where RecordID=@EquipID"
        ElseIf attribute = "image" Then
            strSQL = "Update eq_ref set ImageData=null, ImageID='' where RecordID=@EquipID"

        End If
        cmd = New SqlCommand(strSQL, conn)
        cmd.Parameters.Add("@EquipID", SqlDbType.Int, 50).Value = RecordID
        cmd.CommandType = CommandType.Text

        Try
            conn.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            updateResultID = 0
            Dim ErrString As String = "EqDB , Error 4 "
            ErrorLog.WriteMsg(ErrString, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return updateResultID
    End Function


    Public Shared Function insertNewEquipmentImage(ByVal EquipID As Integer, ByVal EquipImage() As Byte, ByVal fileSize As Long, ByVal ImageID As String) As Integer
        Dim updateResultID As Integer = 99
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand("eq_img_insert", conn)
        cmd.Parameters.Add("@EquipID", SqlDbType.Int, 50).Value = EquipID
        ' The Binary parameter size comes from fileSize, converted with CInt before the Try, so a
        ' value above Int32.MaxValue throws OverflowException to the caller.
        cmd.Parameters.Add("@EquipImage", SqlDbType.Binary, CInt(fileSize)).Value = EquipImage
        cmd.Parameters.Add("@ImageID", SqlDbType.NVarChar, 75).Value = ImageID
        cmd.CommandType = CommandType.StoredProcedure

        Try
            conn.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            updateResultID = 0
            Dim ErrString As String = "EqDB , Error 5 "
            ErrorLog.WriteMsg(ErrString, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return updateResultID
    End Function

    ''' <summary>
    ''' Inserts every row of dt through eq_ref_insert inside one transaction, so either all rows are
    ''' stored or, on any failure, all are rolled back. Each ExecuteScalar result overwrites
    ''' NewRecordID, so the value returned is the ID from the last row, and an empty table returns
    ''' 0.
    ''' </summary>
    Public Shared Function insertNewEquipReference(ByVal dt As DataTable, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim NewRecordID As Integer
        ' AcceptChanges removes rows marked deleted and marks the rest Unchanged; the loop reads
        ' every remaining row regardless of state, so added and edited rows alike are inserted.
        dt.AcceptChanges()
        Dim conn As New SqlConnection(My.Settings.connectionString)
        ' Opening the connection and starting the transaction sit outside the Try, so a connection
        ' failure reaches the caller without logging or rollback.
        conn.Open()
        Dim trans As SqlTransaction
        trans = conn.BeginTransaction

        Try
            Dim i As Integer
            For i = 0 To dt.Rows.Count - 1
                ' Each command must be given trans, because SqlClient rejects a command on a
                ' connection with a pending local transaction unless it is enlisted in it.
                Dim cmd As New SqlCommand("eq_ref_insert", conn, trans)
                cmd.Parameters.Add("@TagNo", SqlDbType.NVarChar, 50).Value = dt.Rows(i).Item("TagNo")
                cmd.Parameters.Add("@TagName", SqlDbType.NVarChar, 100).Value = dt.Rows(i).Item("TagName")
                cmd.Parameters.Add("@TypeID", SqlDbType.Int, 50).Value = dt.Rows(i).Item("EquipTypeID")
                cmd.Parameters.Add("@Location", SqlDbType.NVarChar, 100).Value = dt.Rows(i).Item("Location")
                cmd.Parameters.Add("@InputRange", SqlDbType.NVarChar, 100).Value = dt.Rows(i).Item("InputRange")
                cmd.Parameters.Add("@OutputRange", SqlDbType.NVarChar, 100).Value = dt.Rows(i).Item("OutputRange")
                cmd.Parameters.Add("@Manufacturer", SqlDbType.NVarChar, 100).Value = dt.Rows(i).Item("Manufacturer")
                cmd.Parameters.Add("@Supplier", SqlDbType.NVarChar, 100).Value = dt.Rows(i).Item("Supplier")
                cmd.Parameters.Add("@DateInstalled", SqlDbType.DateTime2, 50).Value = dt.Rows(i).Item("DateInstalled")
                cmd.Parameters.Add("@ElapsedHours", SqlDbType.Decimal, 50).Value = dt.Rows(i).Item("ElapsedHours")
                cmd.Parameters.Add("@NetCost", SqlDbType.Decimal, 50).Value = dt.Rows(i).Item("NetCost")
                cmd.CommandType = CommandType.StoredProcedure
                NewRecordID = Convert.ToInt32(cmd.ExecuteScalar())
            Next
            trans.Commit()
        Catch ex As Exception
            trans.Rollback()
            Dim ErrString As String = "EqDB , Error 6 "
            ErrorLog.WriteMsg(ErrString, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return NewRecordID
    End Function

    ''' <summary>
    ''' updateAction picks the statement: "delete" and "rename" act on CategoryID, while "insert"
    ''' adds a child of ParentCategoryID. All three parameters are always added, and those the
    ''' chosen statement does not use are ignored.
    ''' </summary>
    Public Shared Function CategoryUpdateAction(ByVal ParentCategoryID As Integer, ByVal CategoryID As Integer, ByVal Category As String, ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim updateResultID As Integer = 99
        Dim conn As SqlConnection
        Dim cmd As SqlCommand
        Dim strSQL As String = ""
        If updateAction = "delete" Then
            strSQL = "Delete eq_ty where CategoryID=@CategoryID"
        ElseIf updateAction = "insert" Then
            ' Select @@Identity in the same batch returns the new CategoryID, which ExecuteScalar
            ' reads below.
            strSQL = "insert eq_ty(ParentCategoryID,Category)  Values(@ParentCategoryID,@Category)  Select @@Identity"
        ElseIf updateAction = "rename" Then
            strSQL = "Update eq_ty set Category=@Category where CategoryID=@CategoryID"
        End If
        conn = New SqlConnection(My.Settings.connectionString)
        cmd = New SqlCommand(strSQL, conn)
        cmd.Parameters.Add("@ParentCategoryID", SqlDbType.Int, 50).Value = ParentCategoryID
        cmd.Parameters.Add("@CategoryID", SqlDbType.Int, 50).Value = CategoryID
        cmd.Parameters.Add("@Category", SqlDbType.NVarChar, 75).Value = Category
        cmd.CommandType = CommandType.Text

        Try
            conn.Open()
            ' For "insert" the result is the new ID, for example 42, instead of 99; other actions
            ' return 99 on success. An unknown action leaves the text empty, so execution throws
            ' and 0 is returned.
            If updateAction = "insert" Then
                updateResultID = Convert.ToInt32(cmd.ExecuteScalar())
            Else
                cmd.ExecuteNonQuery()
            End If

        Catch ex As Exception
            updateResultID = 0
            Dim ErrString As String = "EqDB , Error 8 "
            ErrorLog.WriteMsg(ErrString, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return updateResultID
    End Function

    ''' <summary>
    ''' Returns every category with ChildCount, the number of categories whose ParentCategoryID
    ''' points at it, and ItemCount, the number of eq_ref rows of that type. Ordering by parent then
    ''' name keeps siblings together and alphabetical, for example all children of category 3 in one
    ''' run.
    ''' </summary>
    Public Shared Function CategoryStructureLoad(ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim sqlSelect As String = String.Empty
        sqlSelect = "select ty.ParentCategoryID,ty.CategoryID,ty.Category," &
            " isnull((Select Count(c.CategoryID) from eq_ty c where c.ParentCategoryID=ty.CategoryID),0) as ChildCount ," &
         " isnull((Select Count(c.RecordID) from eq_ref c where c.TypeID=ty.CategoryID),0) as ItemCount " &
         " from eq_ty ty " &
         " order by ty.ParentCategoryID,ty.Category"

        Dim dt As New DataTable("nodata")
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As SqlClient.SqlCommand
        Dim da As New SqlClient.SqlDataAdapter()

        cmd = New SqlClient.SqlCommand(sqlSelect, conn)
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd

        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim ErrString As String = "EqDB , Error 9 "
            ErrorLog.WriteMsg(ErrString, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns each eq_ref row carrying TagNo; zero rows means no equipment uses that tag number,
    ''' and more than one means it is shared.
    ''' </summary>
    Public Shared Function verifyTagNo(ByVal TagNo As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim sqlSelect As String = "Select RecordID,TagNo,TagName from eq_ref where TagNo=@TagNo"

        Dim dt As New DataTable("nodata")
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As SqlClient.SqlCommand
        Dim da As New SqlClient.SqlDataAdapter()

        cmd = New SqlClient.SqlCommand(sqlSelect, conn)
        cmd.Parameters.Add("@TagNo", SqlDbType.NVarChar, 50).Value = TagNo
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd

        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim ErrString As String = "EqDB , Error 13 "
            ErrorLog.WriteMsg(ErrString, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Only "equip_type" builds a query; for any other attribute the text stays empty, Fill throws,
    ''' and after logging the result is an empty table.
    ''' </summary>
    Public Shared Function PlantEquipSummaryload(ByVal attribute As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim SqlSelect As String = ""
        If attribute = "equip_type" Then
            ' The left join keeps categories with no equipment, and count(p.TagNo) skips the null
            ' tag from the unmatched row, giving 0 for them. Grouping is by category name, so two
            ' categories with the same name appear as one line with their counts summed.
            SqlSelect = "Select ty.Category as Category,isnull(count(p.TagNo),0) as EquipmentTags from eq_ty ty left join eq_ref p on ty.CategoryID =p.TypeID group by ty.Category order by ty.Category "
        End If
        Dim dt As New DataTable("nodata")
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim cmd As SqlClient.SqlCommand
        Dim da As New SqlClient.SqlDataAdapter()

        cmd = New SqlClient.SqlCommand(SqlSelect, conn)
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd

        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim ErrString As String = "EqDB , Error 14 "
            ErrorLog.WriteMsg(ErrString, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Runs the same query as loadEquipmentIndexBasic and differs only in the error label it logs.
    ''' </summary>
    Public Shared Function loadEquipmentIndexCategory(ByVal CategoryID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim dtheaders As New DataTable("nodata")
        Dim conn As SqlConnection
        Dim strSQL As String



        strSQL = "Select m.TagNo,m.TagName, m.Location,m.ImageID, m.ImageData as Image ,m.RecordID as EquipID " &
            " from eq_ref m " &
            " where m.TypeID=@CategoryID  " &
            " order by m.TagNo"

        conn = New SqlConnection(My.Settings.connectionString)

        Try
            Dim da As New SqlDataAdapter
            Dim cmd As New SqlCommand(strSQL, conn)
            cmd.Parameters.Add("@CategoryID", SqlDbType.Int, 50).Value = CategoryID
            cmd.CommandType = CommandType.Text
            da.SelectCommand = cmd
            da.Fill(dtheaders)
        Catch ex As Exception
            Dim ErrString As String = "EqDB , Error 15"
            ErrorLog.WriteMsg(ErrString, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return dtheaders
    End Function

End Class
