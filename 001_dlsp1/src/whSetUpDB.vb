' Data access for plant setup: attribute lists, the plant index by plant type, one plant's details
' and work centres, and inserting, updating and deleting plant rows. Each function builds its own
' SqlConnection from the configured connection string and closes it in Finally, so calls share no
' state and need no order. Loads fill a DataTable or DataSet with a SqlDataAdapter, which opens
' the connection itself. Writes open the connection explicitly and return a status integer.
' Exceptions are logged with ErrorLog.WriteMsg and not rethrown: loads return what was filled,
' usually nothing, and writes return 0.
Imports System.Data.SqlClient
Imports mireto
Imports gartara
Public Class whSetUpDB

    ' plant setup

    Public Shared Function loadPlantAttributes(UserID As Integer, userS As String) As DataSet

        Dim conn As New SqlConnection(My.Settings.connectionString)
        ' The procedure name is sent as the adapter's command text. Filling a DataSet turns each
        ' result set the procedure returns into its own table.
        Dim adp As New SqlDataAdapter("plant_attributes_load", conn)
        Dim dt As DataSet
        dt = New DataSet

        Try
            adp.Fill(dt)
        Catch ex As Exception
            Dim msg = "PlantSetUpDB , DB error1  "
            Call ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (conn Is Nothing) Then
                conn.Close()
            End If
        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Returns one row per plant. Warehouse and production listings count stock locations from
    ''' inv_sf, while the consignment listing shows the customer account instead.
    ''' </summary>
    Public Shared Function loadPlantIndex(rpt As Enum2.PlantTypes, UserID As Integer, userS As String) As DataTable
        Dim dt As DataTable
        Dim ssql As String = ""
        Dim where As String = ""

        ' Warehouse filters on TypeID 1 and Production on TypeID 2. Any other value except
        ' Consignment lists plants of every type.
        If rpt = Enum2.PlantTypes.Warehouse Then
            ' The where clause is spliced in before Group By. An empty string leaves the query
            ' unfiltered.
            where = " where pd.TypeID=1 "
        ElseIf rpt = Enum2.PlantTypes.Production Then
            where = " where pd.TypeID=2 "
        Else
        End If

        ' The left join keeps plants with no stock, which count 0. For example, inv_sf rows at
        ' locations A, A and B give StockLocations 2 (distinct) and ItemLocations 3 (all rows).
        ssql = "Select pd.PlantID,pd.PlantName as [Name],pd.Area,isnull(Count(distinct(sf.Location)),0) as StockLocations,isnull(Count(sf.Location),0) as ItemLocations  from plant_description pd  left join inv_sf sf on pd.PlantID=sf.WarehouseID " _
            + where + " Group By pd.PlantID,pd.PlantName,pd.Area  order by pd.PlantName"

        ' Consignment replaces the whole query, so the where built above is ignored. Only TypeID 3
        ' plants are listed.
        If rpt = Enum2.PlantTypes.ConsignmentWarehouse Then
            ' When no sl_acc row matches the plant's AccountID, CustomerName falls back to
            ' dbo.str_label_gen('NF').
            ssql = "  Select pd.PlantID,pd.PlantName as [Name],pd.Area,isnull(sl.AccountName,dbo.str_label_gen('NF')) as CustomerName,pd.AccountID as AccountNo  from plant_description pd  " _
                + " left join sl_acc sl on pd.AccountID=sl.AccountID  " _
                + " where pd.TypeID=3 order by pd.PlantName"
        End If

        Dim conn As New SqlConnection(My.Settings.connectionString)
        dt = New DataTable("nodata")

        Try
            Dim adp As New SqlDataAdapter
            Dim cmd As New SqlCommand(ssql, conn)
            cmd.CommandType = CommandType.Text
            adp.SelectCommand = cmd
            adp.Fill(dt)
        Catch ex As Exception
            Dim msg = "PlantSetUpDB , Db Error 2 "
            Call ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (conn Is Nothing) Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns the value the plant_index_insert procedure yields as its first column of its first
    ''' row, or 0 on any error.
    ''' </summary>
    Public Shared Function insertNewPlant(PlantName As String, PlantArea As String, PlantTypeID As Integer, notes As String,
                                          labourrate As Decimal, plantexpensesrate As Decimal, ConsignmentCustomer As Integer, UserID As Integer, userS As String) As Integer

        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand("plant_index_insert", conn)
        Dim newID As Integer

        cmd.Parameters.Add("@PlantName", SqlDbType.NVarChar, 50).Value = PlantName
        cmd.Parameters.Add("@Area", SqlDbType.NVarChar, 100).Value = PlantArea
        cmd.Parameters.Add("@TypeID", SqlDbType.Int, 50).Value = PlantTypeID
        cmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 500).Value = notes
        cmd.Parameters.Add("@LabourRate", SqlDbType.Decimal, 50).Value = labourrate
        cmd.Parameters.Add("@ExpenseRate", SqlDbType.Decimal, 50).Value = plantexpensesrate
        cmd.Parameters.Add("@ConsignmentCustomer", SqlDbType.Int, 50).Value = ConsignmentCustomer
        cmd.CommandType = CommandType.StoredProcedure

        Try
            conn.Open()
            ' The implicit conversion turns a Nothing result into 0. A DBNull result throws and is
            ' caught, which also returns 0.
            newID = cmd.ExecuteScalar()
        Catch ex As Exception
            newID = 0
            Dim msg = "PlantSetUpDB , DB Error 3 "
            Call ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (conn Is Nothing) Then
                conn.Close()
            End If
        End Try

        Return newID
    End Function

    ''' <summary>
    ''' Returns 99 once the update runs, even when no row has that PlantID, and 0 if it throws.
    ''' </summary>
    Public Shared Function updatePlantDetails(PlantID As Integer, PlantName As String, PlantArea As String, PlantTypeID As Integer,
                                              notes As String, labourrate As Decimal, plantexpensesrate As Decimal, ConsignmentCustomer As Integer,
                                              UserID As Integer, userS As String) As Integer

        Dim newID As Integer = 99
        ' LastUpdated is set from the database server's clock via getdate(), not from the client.
        Dim ssql As String = "  Update plant_description Set PlantName=@PlantName,Area=@Area,TypeID=@TypeID,Notes=@Notes,LabourRate=@LabourRate,ExpenseRate=@ExpenseRate,LastUpdated=getdate(),AccountID=@AccountID  Where PlantID=@PlantID"
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand(ssql, conn)
        cmd.Parameters.Add("@PlantID", SqlDbType.Int, 50).Value = PlantID
        cmd.Parameters.Add("@PlantName", SqlDbType.NVarChar, 50).Value = PlantName
        cmd.Parameters.Add("@Area", SqlDbType.NVarChar, 100).Value = PlantArea
        cmd.Parameters.Add("@TypeID", SqlDbType.Int, 50).Value = PlantTypeID
        cmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 500).Value = notes
        cmd.Parameters.Add("@LabourRate", SqlDbType.Decimal, 50).Value = labourrate
        cmd.Parameters.Add("@ExpenseRate", SqlDbType.Decimal, 50).Value = plantexpensesrate
        ' The consignment customer is stored in the AccountID column, which loadPlantIndex joins
        ' to sl_acc for the customer name.
        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = ConsignmentCustomer
        cmd.CommandType = CommandType.Text

        Try
            conn.Open()
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            newID = 0
            Dim msg = "PlantSetUpDB , DB Error 4 "
            Call ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (conn Is Nothing) Then
                conn.Close()
            End If
        End Try
        Return newID
    End Function

    ''' <summary>
    ''' Returns 99 when the delete runs, including when no row matched, and 0 when it throws.
    ''' </summary>
    Public Shared Function deletePlant(PlantID As Integer, UserID As Integer, userS As String) As Integer
        Dim newID As Integer = 99
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand("Delete plant_description Where PlantID = @PlantID", conn)
        cmd.Parameters.Add("@PlantID", SqlDbType.Int, 50).Value = PlantID
        cmd.CommandType = CommandType.Text

        Try
            conn.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            newID = 0
            Dim msg = "PlantSetUpDB , DB Error 5 "
            Call ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (conn Is Nothing) Then
                conn.Close()
            End If
        End Try
        Return newID
    End Function

    ''' <summary>
    ''' Loads one plant's details through the plant_details procedure. An unknown PlantID or an
    ''' error gives a table with no rows.
    ''' </summary>
    Public Shared Function loadPlantDetails(PlantID As Integer, UserID As Integer, userS As String) As DataTable
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim adp As New SqlDataAdapter
        Dim cmd As New SqlCommand("plant_details", conn)
        cmd.Parameters.Add("@PlantID", SqlDbType.Int, 50).Value = PlantID
        cmd.CommandType = CommandType.StoredProcedure
        adp.SelectCommand = cmd

        Dim dt As DataTable = New DataTable("nodata")
        ' MinimumCapacity only sets aside storage for rows, so Rows.Count still shows whether the
        ' plant was found.
        dt.MinimumCapacity = 1

        Try
            adp.Fill(dt)
        Catch ex As Exception
            Dim msg = "PlantSetUpDB , DB Error 6  "
            Call ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (conn Is Nothing) Then
                conn.Close()
            End If
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Loads the work centres linked to a plant through plant_details_wrc_load. Errors leave the
    ''' table empty.
    ''' </summary>
    Public Shared Function loadPlantDetailsWorkCentres(PlantID As Integer, UserID As Integer, userS As String) As DataTable
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim adp As New SqlDataAdapter
        Dim cmd As New SqlCommand("plant_details_wrc_load", conn)
        cmd.Parameters.Add("@PlantID", SqlDbType.Int, 50).Value = PlantID
        cmd.CommandType = CommandType.StoredProcedure
        adp.SelectCommand = cmd

        Dim dt As DataTable = New DataTable("nodata")

        Try
            adp.Fill(dt)
        Catch ex As Exception
            Dim msg = "PlantSetUpDB , DB Error 7 "
            Call ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If Not (conn Is Nothing) Then
                conn.Close()
            End If
        End Try

        Return dt
    End Function

End Class
