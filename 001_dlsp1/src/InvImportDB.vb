' Writes the rows of an imported DataTable into SQL Server inventory tables, using one transaction
' for each call. Both functions first mark every row as Modified. The DataAdapter's Update then
' runs a single parameterised command once per row, filling each parameter from the DataTable
' column named as its source column. Each function returns True after a commit, or False after a
' rollback, with the exception passed to ErrorLog.WriteMsg.
Imports System.Data.SqlClient

Public Class InvImportDB


    ''' <summary>
    ''' Adds one inv_in row for each DataTable row. The table needs the columns ItemNumber,
    ''' Description, Description2, CategoryID, LevelsID, MaterialID, Buy, uomID, BarCode and
    ''' Service, since the parameters below read them by name.
    ''' </summary>
    Public Shared Function insertNewItemDatatable(ByVal dt As DataTable, ByVal UserID As Integer, ByVal userS As String) As Boolean

        Dim ReturnValue As Boolean = True

        ' A BarCode of 0 is stored as NULL and any other value is stored as it is, so 0 gives NULL
        ' and 5012345 gives 5012345. CategoryID, MaterialID and BuildBuy are filled through
        ' @ItemTypeID, @ItemMaterialID and @BuildBuyID.
        Dim MySQL As String = "INSERT inv_in(ItemNumber, ItemDesc, SupplierDesc, LevelsID, CategoryID, MaterialID, BuildBuy, uomID,EAN,NonStock,DateRaised) " &
          " VALUES (@ItemNumber, @ItemDesc, @SupplierDesc,@LevelsID,@ItemTypeID,@ItemMaterialID,@BuildBuyID,@uomID,case  when @EAN =0 then null  else @EAN end,@NonStock,getdate()) "

        ' Sets every row to Unchanged, so no row stays Added and deleted rows leave the table. The
        ' loop below then makes each row Modified. The adapter has only an UpdateCommand, and here
        ' that command holds the INSERT, so it runs only for Modified rows.
        dt.AcceptChanges()

        For i = 0 To dt.Rows.Count - 1
            dt.Rows(i).Item(0) = dt.Rows(i).Item(0) 'makes the row dirty to force an update on each row,
            'without reruning the whole datatable!

        Next
        Dim Conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Conn.Open()

        'BEGIN TRANSACTION
        Dim T As SqlClient.SqlTransaction = Conn.BeginTransaction()


        Dim da As New SqlClient.SqlDataAdapter
        ' The command is enlisted in T, so all rows share one transaction. A failure on any row
        ' undoes the rows already written in this call.
        Dim cmd As New SqlClient.SqlCommand(MySQL, Conn, T)

        ' The fourth argument names the DataTable column that supplies the value for each row as
        ' Update walks the table.
        cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50, "ItemNumber")
        cmd.Parameters.Add("@ItemDesc", SqlDbType.NVarChar, 75, "Description")
        cmd.Parameters.Add("@SupplierDesc", SqlDbType.NVarChar, 75, "Description2")

        cmd.Parameters.Add("@ItemTypeID", SqlDbType.Int, 50, "CategoryID")
        cmd.Parameters.Add("@LevelsID", SqlDbType.TinyInt, 50, "LevelsID")
        cmd.Parameters.Add("@ItemMaterialID", SqlDbType.Int, 50, "MaterialID")
        cmd.Parameters.Add("@BuildBuyID", SqlDbType.TinyInt, 50, "Buy")
        cmd.Parameters.Add("@uomID", SqlDbType.Int, 50, "uomID")
        cmd.Parameters.Add("@EAN", SqlDbType.BigInt, 50, "BarCode")
        cmd.Parameters.Add("@NonStock", SqlDbType.Bit, 50, "Service")

        cmd.CommandType = CommandType.Text

        da.UpdateCommand = cmd

        Try
            ' Runs cmd once for each Modified row. Any exception jumps to the Catch block before
            ' Commit.
            da.Update(dt)
            T.Commit()
        Catch ex As Exception
            ReturnValue = False
            T.Rollback()
            Dim msg As String
            msg = "InvImportDB , Error 1 "

            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not Conn Is Nothing Then
                Conn.Close()
            End If
        End Try

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Applies one kind of change to existing items, chosen by rptTypeID. For example, 1 sets the
    ''' reorder level and quantity, 2 the dimensions, 3 the weights, 4, 5, 6 and 8 a code column
    ''' from CodeID, and 7 replaces an image.
    ''' </summary>
    Public Shared Function ItemUpdates(ByVal dt As DataTable, ByVal rptTypeID As Integer, ByVal UserID As Integer, ByVal userS As String) As Boolean

        Dim ReturnValue As Boolean = True

        Dim mySQL As String = ""
        If rptTypeID = 1 Then
            mySQL = "Update inv_in set ReOrderLevel=@ReOrderLevel,ReOrderQty=@Quantity,LastUpdated=getdate() where ItemNumber=@ItemNumber"
        ElseIf rptTypeID = 2 Then
            mySQL = "Update inv_in set DimensionL=@SizeL,DimensionW=@SizeW,DimensionH=@SizeH,LastUpdated=getdate() where ItemNumber=@ItemNumber"
        ElseIf rptTypeID = 3 Then
            mySQL = "Update inv_in set nWeight=@Weight,gWeight=@GrossWeight,LastUpdated=getdate() where ItemNumber=@ItemNumber"
        ElseIf rptTypeID = 4 Then
            mySQL = "Update inv_in set ClrID=@CodeID, LastUpdated=getdate() where ItemNumber=@ItemNumber"
        ElseIf rptTypeID = 5 Then
            mySQL = "Update inv_in set SizeID=@CodeID, LastUpdated=getdate() where ItemNumber=@ItemNumber"
        ElseIf rptTypeID = 6 Then
            mySQL = "Update inv_in set BrdID=@CodeID, LastUpdated=getdate() where ItemNumber=@ItemNumber"
        ElseIf rptTypeID = 7 Then
            ' Removes the item's image for this view, inserts the new image and reads its identity
            ' with Scope_Identity. When the view is 1, it stores that identity as the item's
            ' DefaultImageID.
            mySQL = "Delete inv_image where ItemNumber=@ItemNumber and ViewID=@ViewID " &
                " insert inv_image(ViewID,ItemNumber,FilePath,ImageID,CaptionText,LastUpdated) " &
                " Values(@ViewID,@ItemNumber,@FilePath,@ImageID,@CaptionText,getdate()) " &
                " Declare @recordID int =Scope_Identity() " &
                " If (@ViewID=1) Begin " &
                " Update inv_in set DefaultImageID=@recordID where ItemNumber=@ItemNumber  " &
                " End "
        ElseIf rptTypeID = 8 Then
            mySQL = "Update inv_in set CategoryID=@CodeID, LastUpdated=getdate() where ItemNumber=@ItemNumber"
        End If

        dt.AcceptChanges()

        For i = 0 To dt.Rows.Count - 1
            dt.Rows(i).Item(0) = dt.Rows(i).Item(0) 'makes the row dirty to force an update on each row,
            'without reruning the whole datatable!

        Next
        Dim Conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Conn.Open()

        'BEGIN TRANSACTION
        Dim T As SqlClient.SqlTransaction = Conn.BeginTransaction()


        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand(mySQL, Conn, T)

        ' Every statement above matches rows on ItemNumber, so this parameter is bound for every
        ' rptTypeID.
        cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50, "ItemNumber")
        If rptTypeID = 1 Then
            cmd.Parameters.Add("@ReOrderLevel", SqlDbType.Int, 50, "ReOrderLevel")
            cmd.Parameters.Add("@Quantity", SqlDbType.Int, 50, "Quantity")
        ElseIf rptTypeID = 2 Then
            cmd.Parameters.Add("@SizeL", SqlDbType.Decimal, 50, "Length")
            cmd.Parameters.Add("@SizeW", SqlDbType.Decimal, 50, "Width")
            cmd.Parameters.Add("@SizeH", SqlDbType.Decimal, 50, "Height")
        ElseIf rptTypeID = 3 Then
            cmd.Parameters.Add("@Weight", SqlDbType.Decimal, 50, "NetWeight")
            cmd.Parameters.Add("@GrossWeight", SqlDbType.Decimal, 50, "GrossWeight")
        ElseIf rptTypeID = 4 Then
            cmd.Parameters.Add("@CodeID", SqlDbType.Int, 50, "CodeID")
        ElseIf rptTypeID = 5 Then
            cmd.Parameters.Add("@CodeID", SqlDbType.Int, 50, "CodeID")
        ElseIf rptTypeID = 6 Then
            cmd.Parameters.Add("@CodeID", SqlDbType.Int, 50, "CodeID")
        ElseIf rptTypeID = 7 Then
            ' ViewID is fixed at 1 instead of read from a column. Each row therefore replaces that
            ' item's view-1 image and becomes its default image.
            cmd.Parameters.Add("@ViewID", SqlDbType.Int, 50).Value = 1
            cmd.Parameters.Add("@FilePath", SqlDbType.NVarChar, 250, "RelativePath")
            cmd.Parameters.Add("@ImageID", SqlDbType.NVarChar, 75, "ImageID")
            cmd.Parameters.Add("@CaptionText", SqlDbType.NVarChar, 250, "CaptionText")
        ElseIf rptTypeID = 8 Then
            cmd.Parameters.Add("@CodeID", SqlDbType.Int, 50, "CodeID")
        End If

        cmd.CommandType = CommandType.Text

        da.UpdateCommand = cmd

        Try
            ' By default the adapter throws a DBConcurrencyException when an UPDATE affects zero
            ' rows. So one unknown ItemNumber among 100 rows makes the Catch block roll back all
            ' 100 rows.
            da.Update(dt)
            T.Commit()
        Catch ex As Exception
            ReturnValue = False
            T.Rollback()
            Dim msg As String
            msg = "InvImportDB , Error 2 "

            ' The "Error 2" tag separates these failures in the log from insert failures, which
            ' are tagged "Error 1".
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not Conn Is Nothing Then
                Conn.Close()
            End If
        End Try

        Return ReturnValue
    End Function

End Class
