' Runs read-only SQL Server lookups for inventory items. Each public method opens its own
' connection from My.Settings.connectionString, fills a DataTable or DataSet through a
' SqlDataAdapter, and closes the connection in Finally. Exceptions are logged through ErrorLog and
' not rethrown, so a failed query hands the caller an empty or partly filled result.
' getHeaderString holds the item header SELECT shared by ItemHeader and ItemHeaderPlus; the latter
' appends more statements so that one round trip fills several tables.
Imports System.Data.SqlClient

Public Class IndexDB


    Public Shared Function ItemHeader(ItemNumber As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        ' A missing item or a failed query leaves this table with zero rows, so callers must check
        ' Rows.Count and not rely on an exception.
        Dim dt As New DataTable("nodata")
        dt.MinimumCapacity = 1

        Dim conn As New SqlConnection(My.Settings.connectionString)
        Try
            Dim da As New SqlDataAdapter()
            ' getHeaderString is invoked here without parentheses, and its SQL filters on
            ' @ItemNumber, so the parameter added next is required.
            Dim cmd As New SqlCommand(getHeaderString, conn)
            cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
            cmd.CommandType = CommandType.Text
            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As Exception
            ' Each method logs a distinct error number, so the log shows which lookup failed.
            Dim msg As String = "InvInDB , Error  1 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally

            If conn IsNot Nothing Then
                conn.Close()
            End If

        End Try
        Return dt
    End Function

    Private Shared Function getHeaderString() As String
           
        Dim str As String
        str = "Select inv.ItemNumber,inv.ItemDesc, inv.SupplierDesc,inv.LevelsID ,inv.CategoryID,inv.BuildBuy, inv.MaterialID, "
        ' The isnull calls give EAN 0 for items without one, and a generated label for Unit when
        ' the left join finds no inv_uom row.
        str = str & " inv.NonStock,inv.AvgVal,inv.ReOrderLevel,inv.ReOrderQty,inv.Discontinued,inv.nWeight as [Weight],inv.gWeight as [GrossWeight],inv.DimensionL as [Length],inv.DimensionW as [Width],inv.DimensionH as [Height],isnull(inv.EAN,0) as EAN,inv.DefaultLeadTime,isnull(uom.uomDescription,dbo.str_label_gen('NF')) as Unit,inv.uomID,inv.clrID,inv.SizeID,inv.LotReq,inv.BrdID as [BrandID],inv.SerReq "
        str = str & " from inv_in inv "
        str = str & " left join inv_uom uom on inv.uomID=uom.uomID "
        str = str & " where inv.ItemNumber=@ItemNumber "
        Return str
    End Function

    Public Shared Function ItemHeaderPlus(ItemNumber As String, ByVal UserID As Integer, ByVal userS As String) As DataSet

        ' The header string ends with a space, so each appended statement becomes a separate
        ' statement in one batch. Tables(0) is the header, Tables(1) is the images ordered by
        ' ViewID, and any result sets from int_inv_ord_hdr follow.
        Dim str As String = getHeaderString()

        str = str & " Select img.RecordID,img.FilePath as RelativePath, img.ViewID,img.ImageID,img.CaptionText,isnull(vw.Label,dbo.str_label_gen('NF')) as [View],img.LastUpdated "
        str = str & " from inv_image img "
        str = str & " left join app_lbl_views vw on img.ViewID=vw.CodeID "
        str = str & " where ItemNumber=@ItemNumber "
        str = str & " order by ViewID "

        str = str & " execute int_inv_ord_hdr @ItemNumber"
        Dim ds As New DataSet

        Dim conn As New SqlConnection(My.Settings.connectionString)
        Try

            Dim da As New SqlDataAdapter()
            Dim cmd As New SqlCommand(str, conn)
            cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
            cmd.CommandType = CommandType.Text
            da.SelectCommand = cmd
            ' If the batch fails, the DataSet is still returned and may hold fewer tables than
            ' expected, so check Tables.Count before indexing.
            da.Fill(ds)
        Catch ex As Exception
            Dim msg As String = "InvInDB , Error  2 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally

            If conn IsNot Nothing Then
                conn.Close()
            End If

        End Try
        Return ds


    End Function

    Public Shared Function ItemHeaderValidate(ItemNumber As String, ByVal UserID As Integer, ByVal userS As String) As DataTable

        Dim dt As New DataTable("nodata")
        dt.MinimumCapacity = 1

        Dim conn As New SqlConnection(My.Settings.connectionString)
        Try
            Dim da As New SqlDataAdapter()
            ' Returns only the three columns needed to confirm that an item exists. One row means
            ' the item is found, and an empty table means it is unknown or the query failed.
            Dim cmd As New SqlCommand("Select ItemNumber,ItemDesc,uomID from inv_in where ItemNumber=@ItemNumber ", conn)
            cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
            cmd.CommandType = CommandType.Text
            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "InvInDB , Error  3 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally

            If conn IsNot Nothing Then
                conn.Close()
            End If

        End Try
        Return dt

    End Function

    Public Shared Function EANHeaderValidate(EAN As Long, ByVal UserID As Integer, ByVal userS As String) As DataTable

        Dim dt As New DataTable("nodata")
        dt.MinimumCapacity = 1

        Dim conn As New SqlConnection(My.Settings.connectionString)
        Try
            Dim da As New SqlDataAdapter()
            ' The filter is on EAN rather than ItemNumber, and every row with that EAN comes back.
            ' Items stored with a null EAN never match, even though ItemHeader reports them as 0.
            Dim cmd As New SqlCommand("Select ItemNumber,ItemDesc,uomID from inv_in where EAN=@EAN ", conn)
            cmd.Parameters.Add("@EAN", SqlDbType.BigInt, 50).Value = EAN
            cmd.CommandType = CommandType.Text
            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "InvInDB , Error  4 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally

            If conn IsNot Nothing Then
                conn.Close()
            End If

        End Try
        Return dt

    End Function


    Public Shared Function InventoryListBasic(CategoryID As Integer, ItemNumber As String, ByVal UserID As Integer, ByVal userS As String) As DataTable

        Dim str As String
        Dim strWhere As String
        str = ""
        strWhere = ""

        ' An empty ItemNumber lists the whole category; otherwise only that exact item is returned
        ' and CategoryID is ignored. For example, ("", 3) lists every item in category 3, and (3,
        ' "A100") returns just A100.
        If ItemNumber = "" Then
            strWhere = "WHERE inv.CategoryID=@CategoryID "
        ElseIf ItemNumber <> "" Then
            strWhere = "WHERE inv.ItemNumber=@ItemNumber "
        End If

        str = "SELECT inv.ItemNumber, inv.ItemDesc as [Description],isnull(uom.uomDescription,dbo.str_label_gen('NF')) as Unit,"
        str = str & "isnull(img.FilePath,'') as RelativePath,isnull(img.ImageID,'') as Image,inv.CategoryID "
        str = str & "FROM inv_in inv "
        str = str & " left join inv_uom uom on inv.uomID=uom.uomID "
        ' The image comes from the item's DefaultImageID, and RelativePath and Image default to
        ' blank when no image row matches.
        str = str & " left join inv_image img on inv.DefaultImageID=img.RecordID "
        str = str & " " & strWhere & " Order by inv.ItemNumber"

        Dim dt As New DataTable("nodata")

        Dim conn As New SqlConnection(My.Settings.connectionString)
        Try
            ' Because the connection is opened explicitly, Fill leaves it open, and only the
            ' Finally Close releases it.
            conn.Open()
            Dim da As New SqlDataAdapter()
            Dim cmd As New SqlCommand(str, conn)
            ' Both parameters are always supplied, but the WHERE clause built above references
            ' only one of them.
            cmd.Parameters.Add("@CategoryID", SqlDbType.Int, 50).Value = CategoryID
            cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNumber
            cmd.CommandType = CommandType.Text
            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "InvInDB , Error 6 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally

            If conn IsNot Nothing Then
                conn.Close()
            End If

        End Try
        Return dt


    End Function
    Public Shared Function Iin_str(str As String) As DataTable

        Dim dt As New DataTable("nodata")
        dt.MinimumCapacity = 5

        Dim conn As New SqlConnection(My.Settings.connectionString)
        Try
            conn.Open()
            Dim da As New SqlDataAdapter()
            ' Matching is done entirely by the inv_in_match stored procedure, so the columns and
            ' row count depend on that procedure. MinimumCapacity only preallocates rows.
            Dim cmd As New SqlCommand("inv_in_match", conn)
            cmd.Parameters.Add("@str", SqlDbType.VarChar, 50).Value = str
            cmd.CommandType = CommandType.StoredProcedure
            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "InvInDB , Error 7 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally

            If conn IsNot Nothing Then
                conn.Close()
            End If

        End Try
        Return dt
    End Function
End Class
