' Loads planning and activity data as tables for display. forecast either runs mas_pln_load for a
' date range or, in requirements mode, hands off to getRequirementsForOrder, which computes unmet
' demand as preview lines. activitySummary fills a DataSet from mas_act_sum using week, month and
' year start dates derived from tillDate. Failures are logged and the possibly empty result is
' returned, with no exception.
Imports System.Data.SqlClient

Public Class masDB
    ''' <summary>
    ''' In requirements mode fromDate and tillDate are ignored, and RequirementsLocationTypeID
    ''' decides which stock is counted, with 0 or less meaning all types.
    ''' </summary>
    Public Shared Function forecast(fromDate As Date, tillDate As Date, ShowRequirements As Boolean, RequirementsLocationTypeID As Integer, UserID As Integer, userS As String) As DataTable
        If ShowRequirements Then
            Return getRequirementsForOrder(RequirementsLocationTypeID)
        End If
        Dim dt As New DataTable("nodata")
        Dim cmd As SqlCommand

        Dim dtAdapter As SqlDataAdapter
        Dim conn As New SqlConnection(My.Settings.connectionString)
        dtAdapter = New SqlDataAdapter

        cmd = New SqlCommand("mas_pln_load", conn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2).Value = tillDate
        cmd.CommandType = CommandType.StoredProcedure
        dtAdapter.SelectCommand = cmd
        Try
            dtAdapter.Fill(dt)
        Catch ex As Exception
            Dim errmsg As String = "masDB , Error 1 "
            ErrorLog.WriteMsg(errmsg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If

        End Try

        Return dt
    End Function

    ''' <summary>
    ''' The parameter has no declared type, so it is an Object and the comparison below is
    ''' late-bound. The demand calculation matches the re-order requirements batch, but each
    ''' shortfall is shaped as a preview line: LineNo and Status read Preview, JobNoID is -1,
    ''' Quantity is 0, and Suggested holds the shortfall.
    ''' </summary>
    Private Shared Function getRequirementsForOrder(RequirementsLocationTypeID) As DataTable
        Dim locsql As String = ""
        If RequirementsLocationTypeID > 0 Then
            locsql = " and m.LocationTypeID=@LocTyID "
        End If

        ' Example: an item needing 30 with 10 on order and 12 in stock is kept with Suggested 8,
        ' while one needing 22 against the same supply is deleted, because 22 <= 22.
        Dim strsql As String = " Declare @temp table(ItemNumber varchar(50),Required1 int,OnOrder int,Stock int)  " _
            & " insert @temp(ItemNumber,Required1) " _
            & " Select m.ItemNumber,isnull(sum(m.OrderQty),0) " _
            & " from oe_lns m   " _
            & " Group by m.ItemNumber  " _
            & " update t " _
            & " SET t.OnOrder = isnull( (select  sum(m.OrQty) from pro_cur m where m.ItemNumber=t.ItemNumber and m.StockOrderX=0),0), " _
            & " t.Required1 = t.Required1+ isnull( (select  sum(m.OrQty) from pro_cur m where m.ItemNumber=t.ItemNumber and m.StockOrderX=0 and OrderSourceID=" & 200 & "),0) " _
            & " FROM @temp t  " _
             & " update t  " _
            & " SET t.Stock = isnull((select sum(m.LocStock+m.RStock) from inv_sf m where m.ItemNumber=t.ItemNumber " & locsql & " ),0)  " _
            & " FROM @temp t " _
            & " delete @temp where Required1 <=OnOrder+Stock " _
            & " Select getdate() as [Raised],'Preview' as [LineNo], t.ItemNumber, inv.ItemDesc as [Description],t.Required1-t.OnOrder-t.Stock as Suggested , 0 as Quantity,'Preview' as [Status],-1 as JobNoID " _
            & " from @temp t   " _
            & " join inv_in inv on t.itemNumber=inv.itemNumber  " _
            & " Order by t.ItemNumber"

        Dim dt As New DataTable("nodata")
        Dim cmd As SqlCommand

        Dim dtAdapter As SqlDataAdapter
        Dim conn As New SqlConnection(My.Settings.connectionString)
        dtAdapter = New SqlDataAdapter

        cmd = New SqlCommand(strsql, conn)
        ' Sent as TinyInt, so a positive location type is expected to lie within 0 to 255.
        cmd.Parameters.Add("@LocTyID", SqlDbType.TinyInt, 50).Value = RequirementsLocationTypeID

        cmd.CommandType = CommandType.Text
        dtAdapter.SelectCommand = cmd
        Try
            dtAdapter.Fill(dt)
        Catch ex As Exception
            Dim errmsg As String = "masDB , Error 1a"
            ErrorLog.WriteMsg(errmsg, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If

        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Only rptType cumulative runs a query; any other value returns an empty DataSet. MonthStart
    ''' is the first day of tillDate's month, YearStart is the first day of its year, WeekStart
    ''' comes from suRptDB.getMondayStart, and tillDate itself is passed as YearEnd.
    ''' </summary>
    Public Shared Function activitySummary(fromDate As Date, tillDate As Date, rptType As String, UserID As Integer, userS As String) As DataSet
        Dim sql As String = ""

        Dim dsReturn As New DataSet

        If rptType = "cumulative" Then
            sql = "mas_act_sum"
            Try
                Dim cmd As SqlCommand


                Dim monthStart As New Date(tillDate.Year, tillDate.Month, 1)
                Dim weekStart As Date = suRptDB.getMondayStart(tillDate)
                Dim yearStart As New Date(tillDate.Year, 1, 1)

                Dim conn As New SqlConnection(My.Settings.connectionString)
                Dim dtAdapter As New SqlDataAdapter


                cmd = New SqlCommand(sql, conn)
                cmd.Parameters.Add("@WeekStart", SqlDbType.DateTime2, 50).Value = suRptDB.getMondayStart(tillDate)
                cmd.Parameters.Add("@MonthStart", SqlDbType.DateTime2, 50).Value = monthStart
                cmd.Parameters.Add("@YearStart", SqlDbType.DateTime2, 50).Value = yearStart
                cmd.Parameters.Add("@YearEnd", SqlDbType.DateTime2, 50).Value = tillDate


                cmd.CommandType = CommandType.StoredProcedure
                dtAdapter.SelectCommand = cmd
                ' Fill opens the closed connection and closes it again, and each result set from
                ' mas_act_sum becomes its own table in dsReturn.
                dtAdapter.Fill(dsReturn)

            Catch ex As Exception
                Dim errmsg As String = "masDB , Error 2"
                ErrorLog.WriteMsg(errmsg, ex, False)
            End Try
        End If


        Return dsReturn

    End Function

End Class
