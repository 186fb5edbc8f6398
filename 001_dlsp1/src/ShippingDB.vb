' Shared data-access functions against SQL Server for a pick-and-ship workflow. They list open
' sales order groups awaiting shipment, read pick-list detail, issue shipment reference numbers,
' write a shipment and its stock moves in one transaction, and adjust order, job and pick
' statuses. Each call opens its own connection from My.Settings.connectionString and keeps no
' state between calls; the database is the only link between them. For example, pick rows set to
' status 35 by updateSalesOrderPickListStatus are what SalesOrders counts as on pick. Errors are
' logged through ErrorLog with a numbered tag and never rethrown, so callers detect failure by
' return value: an empty table or string, 0 from writers (99 means success), or a code for
' shipLines.
Imports System.Data.SqlClient
Public Class ShippingDB

    ''' <summary>
    ''' Builds one T-SQL batch that first fills a table variable with one row per open order line,
    ''' and then regroups those rows per account, address and ship method with joined names and
    ''' percentages. On error it logs and returns the empty table named "nodata".
    ''' </summary>
    Public Shared Function SalesOrders(ByVal AccountID As Integer, ByVal AlternativefromDate As DateTime, ByVal AlternativetillDate As DateTime, ByVal ForwardWindow As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable


        Dim dt As New DataTable("nodata")
        Dim mycom As SqlCommand
        Dim conn As SqlConnection
        Dim da As SqlDataAdapter
        Dim sCondition As String
        Dim sCon1 As String = ""
        Dim sCon2 As String = ""
        ' An AccountID of 0 or below adds no account filter, so every account is listed.
        If AccountID > 0 Then
            sCon1 = " and oe.AccountID=@AccountID "
        End If
        ' A positive ForwardWindow keeps lines required up to that many days from now; for
        ' example, 7 gives DateReq <= getdate()+7, since adding an int to a datetime adds days. -2
        ' filters on DateRaised between the two dates instead. -1, and any other value such as 0
        ' or -3, leave sCon2 empty, so no date filter applies. Each non-empty fragment ends in
        ' "and" because it is placed before the fixed StatusID<>99 test.
        If ForwardWindow > 0 Then
            sCon2 = "  oe.DateReq < = getdate()+@ForwardWindow and "
        ElseIf ForwardWindow = -1 Then
            sCon2 = ""
        ElseIf ForwardWindow = -2 Then
            sCon2 = "  oe.DateRaised between @fromDate and @tillDate and "
        End If
        sCondition = ""

        ' WorkOrderID and StatusID are in the inner GROUP BY so the correlated subquery can refer
        ' to oe.WorkOrderID. It sums PQty of sh_pk rows for that line at status 35. Processing
        ' counts rows with status above 1 and no job, plus rows that have a job. In the outer
        ' select each ratio is cast to two decimals before multiplying by 100. For example, OnPick
        ' 30 over OrderQty 120 gives 0.25, shown as 25.00%.
        sCondition = "Declare @temp table (AccountID int,AddressID Int,ShipMethodID int,OrderLines decimal(19,5), OrderQty decimal(19,5), OnPick decimal(19,5),Processing decimal(19,5)) " &
            " insert @temp(AccountID,AddressID,ShipMethodID,OrderLines,OrderQty ,OnPick,Processing) " &
             " Select oe.AccountID,oe.AddressID,oe.ShipMethodID,count(oe.WorkOrderID),SUM(oe.OrderQty) ,isnull((select sum(sh.PQty) from sh_pk sh where sh.LineID=oe.WorkOrderID and sh.StatusID=35),0)," &
              "isnull (count(case when oe.statusID >1 and oe.JobNoID=0 then oe.WorkOrderID else null end),0)+isnull(count(case when oe.JobNoID >0 then oe.JobNOID else null end),0) " &
              " from oe_lns oe " &
              " where " & sCon2 & " oe.StatusID<>99 " & sCon1 &
              " Group by oe.AccountID,oe.AddressID,oe.ShipMethodID,oe.WorkOrderID,oe.StatusID " &
              " Select sl.AccountName +' ('+convert(nvarchar(50),oe.AccountID)+')' as Customer,convert(varchar(50),(convert(decimal(19,2),sum(oe.OnPick)/sum(oe.OrderQty)))*100)+'%' as OnPick,convert(varchar(50),(convert(decimal(19,2),sum(oe.Processing)/sum(oe.Orderlines)))*100)+'%' as Processing, adr.AddLine3+'  '+adr.AddLine4  as ShipAddress,adr.AddPostCode as Code,isnull(sh.CodeDescription,dbo.str_label_gen('NF')) as ShipMethod,oe.ShipMethodID,oe.AccountID,oe.AddressID  from @temp oe " &
             " join add_adr adr on oe.AddressID=adr.AddressID  join sl_acc sl on oe.AccountID=sl.AccountID " &
             " left join disp_methods sh on oe.ShipMethodID=sh.CodeID " &
             " Group by oe.AccountID,oe.AddressID,oe.ShipMethodID,sl.AccountName,adr.AddLine3,adr.AddLine4,adr.AddPostCode,sh.CodeDescription " &
             " order by oe.AccountID"


        ' The connection is not opened here; SqlDataAdapter.Fill opens a closed connection itself
        ' and closes it again, and the Close in Finally covers the error path.
        conn = New SqlConnection(My.Settings.connectionString)

        da = New SqlDataAdapter
        mycom = New SqlCommand(sCondition, conn)
        ' All four parameters are always supplied, even when the chosen fragments do not reference
        ' them. SQL Server accepts unused parameters in a parameterised batch. The size argument
        ' has no effect on fixed-size int and date types.
        mycom.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        mycom.Parameters.Add("@ForwardWindow", SqlDbType.Int, 50).Value = ForwardWindow
        mycom.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = AlternativefromDate
        mycom.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = AlternativetillDate
        mycom.CommandType = CommandType.Text
        da.SelectCommand = mycom
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim exStr As String
            exStr = "ShippingDB , Error 2 "
            ErrorLog.WriteMsg(exStr, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try

        Return dt


    End Function
    ''' <summary>
    ''' Returns the next shipment reference, or an empty string if anything fails.
    ''' </summary>
    Public Shared Function getShippingRef(ByVal CompanyID As Integer, ByVal UserID As Integer, ByVal userS As String) As String
        Dim sdetails As String = ""
        Dim q1 As String
        ' Raises the counter of the cmp_dt row with the highest AccountID and reads it in the
        ' same UPDATE, then returns the parts.
        q1 = "Declare @ID int,@Prefix nvarchar(50),@Suffix nvarchar(50),@size int " &
             " Update cmp_dt set @ID=shCount=shCount+1,@Prefix=shPrefix,@Suffix=shSuffix,@size=invSize where AccountID=(Select max(AccountID) from cmp_dt) " &
             " Select @Prefix as Prefix,@ID as ID, @Suffix as Suffix, @size as Size"

        Dim cmd As SqlCommand
        Dim dr As SqlDataReader

        Try
            Using conn As New SqlConnection(My.Settings.connectionString)
                conn.Open()
                cmd = New SqlCommand(q1, conn)
                cmd.CommandType = CommandType.Text
                dr = cmd.ExecuteReader
                Do
                    While dr.Read = True
                        ' The reference is prefix, then the counter padded with zeros to Size
                        ' digits, then suffix. For example, prefix "SH", ID 42, size 6 and an
                        ' empty suffix give "SH000042". A size of 0 gives "D0", which pads
                        ' nothing, so the same ID gives "SH42". The Do/NextResult loop walks every
                        ' result set, and the last row read sets sdetails.
                        sdetails = dr(0) + Convert.ToInt32(dr(1)).ToString("D" & dr(3).ToString) + dr(2)

                    End While
                Loop While dr.NextResult
                dr.Close()
                conn.Close()
            End Using
        Catch ex As Exception
            Dim exStr As String
            exStr = "ShippingDB , Error 3 "
            ErrorLog.WriteMsg(exStr, ex, False)
        End Try

        Return sdetails


    End Function
    ''' <summary>
    ''' Writes a shipment as one transaction: the header through sh_new_pack, then a stock move per
    ''' line through sh_update_loc, then an order-line update per line through sh_update_oe. On
    ''' success it returns the new shipment ID negated. A procedure result below 99 is rolled back
    ''' and returned as it is, and an exception returns 0, so the sign tells the caller which case
    ''' happened.
    ''' </summary>
    Public Shared Function shipLines(ByVal dtLines As DataTable, ByVal TransactionTypeID As Integer, ByVal ShipmentLines As Integer, ByVal ShipmentCharges As Decimal, ByVal ShippingRefNo As String, ByVal AccountID As Integer, ByVal ShipMethodID As Integer, ByVal AddressID As Integer, ByVal TrackNo As String, ByVal Packs As Integer, ByVal NetWeight As Decimal, ByVal GrossWeight As Decimal, ByVal TypeGoods As String, ByVal PalletsCount As Decimal, ByVal TotalVolume As Decimal, ByVal dsAddress As Boolean, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim iRet As Integer = 0
        Dim scommand As SqlCommand
        Dim sLoccommand As SqlCommand
        Dim ConversionRate As Decimal
        Dim jobnoid As Integer
        Dim PickID As Integer
        Dim ShipID As Integer
        Dim conn As SqlConnection
        Dim trans As SqlTransaction
        ' AcceptChanges drops rows marked deleted from the table, so both loops see only current
        ' rows and never touch a deleted row's values.
        dtLines.AcceptChanges()

        ' The conversion rate is read through its own call before this connection opens, so it is
        ' not part of the transaction.
        ConversionRate = curDB.getAccountCurrencyConversionRate(AccountID, enum_cust_accs.SalesLedger)
        conn = New SqlConnection(My.Settings.connectionString)
        conn.Open()
        ' Every command below must be given trans. A SqlCommand on a connection with a pending
        ' local transaction throws if its Transaction is not set.
        trans = conn.BeginTransaction
        Try
            scommand = New SqlCommand("sh_new_pack", conn, trans)
            scommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
            scommand.Parameters.Add("@RefNo", SqlDbType.NVarChar, 50).Value = ShippingRefNo

            scommand.Parameters.Add("@MethodID", SqlDbType.Int, 50).Value = ShipMethodID
            scommand.Parameters.Add("@Charges", SqlDbType.Decimal, 50).Value = ShipmentCharges
            scommand.Parameters.Add("@AddressID", SqlDbType.Int, 50).Value = AddressID
            scommand.Parameters.Add("@Lines", SqlDbType.Int, 50).Value = ShipmentLines
            scommand.Parameters.Add("@StatusID", SqlDbType.TinyInt, 50).Value = 5
            scommand.Parameters.Add("@NetWeight", SqlDbType.Decimal, 50).Value = NetWeight
            scommand.Parameters.Add("@GrossWeight", SqlDbType.Decimal, 50).Value = GrossWeight
            scommand.Parameters.Add("@TrackNo", SqlDbType.NVarChar, 75).Value = TrackNo
            scommand.Parameters.Add("@Packs", SqlDbType.Int, 50).Value = Packs
            scommand.Parameters.Add("@TypeGoods", SqlDbType.NVarChar, 125).Value = TypeGoods
            scommand.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = ConversionRate
            scommand.Parameters.Add("@Pallets", SqlDbType.Decimal, 50).Value = PalletsCount
            scommand.Parameters.Add("@TotalVolume", SqlDbType.Decimal, 50).Value = TotalVolume
            scommand.Parameters.Add("@NetVolume", SqlDbType.Decimal, 50).Value = 0
            scommand.Parameters.Add("@dsAddress", SqlDbType.Bit, 50).Value = dsAddress

            scommand.CommandType = CommandType.StoredProcedure
            ' ExecuteScalar yields the first column of the first row, which is taken as the new
            ' header ID. Each later call passes it as @KeyID or @RefID to tie the lines to this
            ' shipment.
            ShipID = Convert.ToInt32(scommand.ExecuteScalar)

            ' All stock moves run before any order-line update. A failure in the second loop still
            ' rolls back the moves made in the first, because both share the transaction.
            For i As Integer = 0 To dtLines.Rows.Count - 1
                ' The "Pick" column holds the quantity shipped: it feeds @IssueQty here and @Qty
                ' in the second loop. The pick row's key comes from the separate "PickID" column.
                PickID = dtLines.Rows(i)("Pick")
                sLoccommand = New SqlCommand("sh_update_loc", conn, trans)
                jobnoid = dtLines.Rows(i)("JobNoID")
                sLoccommand.CommandType = CommandType.StoredProcedure
                sLoccommand.Parameters.Add("@WorkOrderID", SqlDbType.Int, 50).Value = dtLines.Rows(i)("WorkOrderID")
                sLoccommand.Parameters.Add("@JobNoID", SqlDbType.Int, 50).Value = dtLines.Rows(i)("JobNoID")
                sLoccommand.Parameters.Add("@IssueQty", SqlDbType.Int, 50).Value = dtLines.Rows(i)("Pick")
                sLoccommand.Parameters.Add("@LocationID", SqlDbType.Int, 50).Value = dtLines.Rows(i)("LocationID")
                sLoccommand.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = dtLines.Rows(i)("ItemNumber")
                sLoccommand.Parameters.Add("@TransactionTypeID", SqlDbType.TinyInt, 50).Value = TransactionTypeID
                sLoccommand.Parameters.Add("@UserReference", SqlDbType.NVarChar, 75).Value = ShippingRefNo
                sLoccommand.Parameters.Add("@PickID", SqlDbType.Int, 50).Value = dtLines.Rows(i)("PickID")
                sLoccommand.Parameters.Add("@SerialID", SqlDbType.Int, 50).Value = dtLines.Rows(i)("SerialID")
                sLoccommand.Parameters.Add("@KeyID", SqlDbType.Int, 50).Value = ShipID
                iRet = Convert.ToInt32(sLoccommand.ExecuteScalar)
                ' Results below 99 are failure codes. The transaction is undone and the code is
                ' returned positive, so it cannot be confused with a negated ID. Returning from
                ' inside Try still runs Finally, which closes the connection.
                If iRet < 99 Then
                    trans.Rollback()
                    Return (iRet)
                End If

            Next
            For i As Integer = 0 To dtLines.Rows.Count - 1

                Dim ordercmd As SqlCommand
                ordercmd = New SqlCommand("sh_update_oe", conn, trans)
                ordercmd.Parameters.Add("@WorkOrderID", SqlDbType.Int, 50).Value = dtLines.Rows(i)("WorkOrderID")
                ordercmd.Parameters.Add("@MethodID", SqlDbType.Int, 50).Value = ShipMethodID
                ordercmd.Parameters.Add("@Qty", SqlDbType.Int, 50).Value = dtLines.Rows(i)("Pick")
                ordercmd.Parameters.Add("@StatusID", SqlDbType.TinyInt, 50).Value = 5
                ordercmd.Parameters.Add("@RefID", SqlDbType.Int, 50).Value = ShipID
                ordercmd.Parameters.Add("@LocationID", SqlDbType.Int, 50).Value = dtLines.Rows(i)("LocationID")
                ordercmd.Parameters.Add("@LotID", SqlDbType.Int, 50).Value = dtLines.Rows(i)("LotID")
                ordercmd.Parameters.Add("@AddressID", SqlDbType.Int, 50).Value = AddressID
                ordercmd.Parameters.Add("@SerialID", SqlDbType.Int, 50).Value = dtLines.Rows(i)("SerialID")
                ordercmd.Parameters.Add("@dsAddress", SqlDbType.Bit, 50).Value = dsAddress

                ordercmd.CommandType = CommandType.StoredProcedure
                iRet = Convert.ToInt32(ordercmd.ExecuteScalar)
                If iRet < 99 Then
                    trans.Rollback()
                    Return (iRet)
                End If
            Next
            trans.Commit()
        Catch ex As Exception
            ' ShipID is zeroed so the final Return gives -0, which is 0, for any exception,
            ' including a failure during Commit.
            iRet = 0
            ShipID = iRet
            trans.Rollback()
            Dim exStr As String
            exStr = "ShippingDB , Error 4 "
            ErrorLog.WriteMsg(exStr, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try


        ' Example: a header created with ID 1532 returns -1532.
        Return -ShipID
    End Function
    ''' <summary>
    ''' Sets the ship method on each listed order line, one UPDATE per row with no transaction. An
    ''' error partway through leaves earlier rows changed and returns 0. An empty table returns 99
    ''' with nothing changed.
    ''' </summary>
    Shared Function updateShipMethodID(ByVal dt As DataTable, ByVal ShipMethodID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim iRet As Integer = 99
        Dim mycom As SqlCommand

        Dim conn As SqlConnection
        conn = New SqlConnection(My.Settings.connectionString)
        Try
            conn.Open()
            For i As Integer = 0 To dt.Rows.Count - 1
                mycom = New SqlCommand("update oe_lns set ShipMethodID=@ShipMethodID where WorkOrderID=@WorkOrderID", conn)
                mycom.Parameters.Add("@WorkOrderID", SqlDbType.Int, 50).Value = dt.Rows(i)("WorkOrderID")
                mycom.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = ShipMethodID
                mycom.CommandType = CommandType.Text
                mycom.ExecuteNonQuery()
            Next
        Catch ex As Exception
            iRet = 0
            Dim exStr As String
            exStr = "ShippingDB , Error 5 "
            ErrorLog.WriteMsg(exStr, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try
        Return iRet
    End Function
    ''' <summary>
    ''' For each row, one batch moves the order line, the job matched by JobNoID and the pick row
    ''' matched by PickID to status 35. This is the pick status that SalesOrders sums as OnPick.
    ''' Rows commit one by one, so a failure leaves earlier rows updated and returns 0.
    ''' </summary>
    Shared Function updateSalesOrderPickListStatus(ByVal dt As DataTable, ByVal UserID As Integer, ByVal userS As String) As Integer

        Dim sCondition As String = "update oe_lns set StatusID=35 where WorkOrderID=@WorkOrderID " &
                 "Update pro_cur set StatusID=35 where JobNoID=@JobNoID " &
                 "Update sh_pk set StatusID=35 where RowID=@PickID "
        Dim iRet As Integer = 99
        Dim mycom As SqlCommand
        Dim conn As SqlConnection
        conn = New SqlConnection(My.Settings.connectionString)
        Try
            conn.Open()
            For i As Integer = 0 To dt.Rows.Count - 1
                mycom = New SqlCommand(sCondition, conn)
                mycom.Parameters.Add("@WorkOrderID", SqlDbType.Int, 50).Value = dt.Rows(i)("WorkOrderID")
                mycom.Parameters.Add("@JobNoID", SqlDbType.Int, 50).Value = dt.Rows(i)("JobNoID")
                mycom.Parameters.Add("@PickID", SqlDbType.Int, 50).Value = dt.Rows(i)("PickID")
                mycom.CommandType = CommandType.Text
                mycom.ExecuteNonQuery()
            Next
        Catch ex As Exception
            iRet = 0
            Dim exStr As String
            exStr = "ShippingDB , Error 6"
            ErrorLog.WriteMsg(exStr, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try
        Return iRet
    End Function

    ''' <summary>
    ''' Overwrites the location and picked quantity of one sh_pk row. The affected-row count is not
    ''' checked, so a PickID that matches nothing still returns 99.
    ''' </summary>
    Shared Function updatePickLocation(ByVal PickID As Integer, ByVal LocationID As Integer, ByVal PickQty As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer

        Dim iRet As Integer = 99
        Dim mycom As SqlCommand
        Dim conn As SqlConnection
        conn = New SqlConnection(My.Settings.connectionString)
        Try
            conn.Open()
            mycom = New SqlCommand("Update sh_pk set LocationID=@LocationID,PQty=@PickQty where RowID=@PickID ", conn)
            mycom.Parameters.Add("@LocationID", SqlDbType.Int, 50).Value = LocationID
            mycom.Parameters.Add("@PickID", SqlDbType.Int, 50).Value = PickID
            mycom.Parameters.Add("@PickQty", SqlDbType.Int, 50).Value = PickQty
            mycom.CommandType = CommandType.Text
            mycom.ExecuteNonQuery()
        Catch ex As Exception
            iRet = 0
            Dim exStr As String
            exStr = "ShippingDB , Error 6.1"
            ErrorLog.WriteMsg(exStr, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try
        Return iRet
    End Function
    Shared Function removeSalesLineFromPickList(ByVal WorkOrderID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer

        Dim sCondition As String = ""

        ' The same ID is matched against WorkOrderID and LineID, and the line's own job is found
        ' through it. The line goes back to status 3 and all of its pick rows are deleted.
        sCondition = "update oe_lns set StatusID=3,AckDate=dbo.str_change_log('PICKREMOVE') where WorkOrderID=@WorkOrderID " &
         "Update pro_cur  set StatusID=3,AckDate=dbo.str_change_log('PICKREMOVE')  where JobNoID in (select JobNoID from oe_lns where WorkOrderID=@WorkOrderID and JobNoID>0)" &
         " delete sh_pk where LineID=@WorkOrderID "

        Dim iRet As Integer = 99
        Dim mycom As SqlCommand
        Dim conn As SqlConnection
        conn = New SqlConnection(My.Settings.connectionString)
        Try
            conn.Open()
            mycom = New SqlCommand(sCondition, conn)
            mycom.Parameters.Add("@WorkOrderID", SqlDbType.Int, 50).Value = WorkOrderID
            mycom.CommandType = CommandType.Text
            mycom.ExecuteNonQuery()
        Catch ex As Exception
            iRet = 0
            Dim exStr As String
            exStr = "ShippingDB , Error 6.5"
            ErrorLog.WriteMsg(exStr, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try
        Return iRet
    End Function

    ''' <summary>
    ''' Passes every filter straight to sh_new_detail. Fill adds one table to the DataSet for each
    ''' result set the procedure returns. On error the DataSet is returned with whatever was filled
    ''' before the failure, possibly nothing.
    ''' </summary>
    Public Shared Function getPickListDetail(ByVal AccountID As Integer, ByVal ShipMethodID As Integer, ByVal AddressID As Integer, ByVal ForwardWindow As Integer, ByVal Linesfilter As Integer, ByVal Refresh As Boolean, ByVal AlternativefromDate As DateTime, ByVal AlternativetillDate As DateTime, ByVal UserID As Integer, ByVal userS As String) As DataSet
        ' This function returns a dataset that contains  getListDetails
        Dim ds As New DataSet
        Dim conn As SqlConnection
        Dim da As SqlDataAdapter
        Dim mycom As SqlCommand
        conn = New SqlConnection(My.Settings.connectionString)
        da = New SqlDataAdapter
        mycom = New SqlCommand("sh_new_detail", conn)

        mycom.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = AlternativefromDate
        mycom.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = AlternativetillDate
        mycom.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        mycom.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = ShipMethodID
        mycom.Parameters.Add("@AddressID", SqlDbType.Int, 50).Value = AddressID
        mycom.Parameters.Add("@ForwardWindow", SqlDbType.Int, 50).Value = ForwardWindow
        mycom.Parameters.Add("@LinesFilter", SqlDbType.Int, 50).Value = Linesfilter
        mycom.Parameters.Add("@Refresh", SqlDbType.Bit, 50).Value = Refresh
        mycom.CommandType = CommandType.StoredProcedure
        da.SelectCommand = mycom
        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim exStr As String
            exStr = "ShippingDB , Error 7 "
            ErrorLog.WriteMsg(exStr, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Only the date range is sent to sh_act_sum. The connection is left closed for Fill to open
    ''' and close itself. Errors are logged and the possibly empty DataSet is returned.
    ''' </summary>
    Shared Function activitySummary(ByVal AccountID As Integer, ByVal fromDate As DateTime, ByVal tilldate As DateTime, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim ds As New DataSet
        Try
            Dim conn As SqlConnection
            Dim da As SqlDataAdapter
            Dim mycom As SqlCommand
            conn = New SqlConnection(My.Settings.connectionString)
            da = New SqlDataAdapter
            mycom = New SqlCommand("sh_act_sum", conn)
            mycom.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
            mycom.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tilldate
            mycom.CommandType = CommandType.StoredProcedure
            da.SelectCommand = mycom
            da.Fill(ds)
        Catch ex As Exception
            Dim exStr As String
            exStr = "ShippingDB , Error 8"
            ErrorLog.WriteMsg(exStr, ex, False)
        End Try
        Return ds
    End Function


    ''' <summary>
    ''' Updates tracking number, carrier reference and charge on one shipment header by RecordID. It
    ''' returns 99 even if no header matched, and 0 only when an exception is raised.
    ''' </summary>
    Shared Function updateShipTrackNo(ByVal RecordID As Integer, ByVal ShipNo As String, ByVal TrackNo As String, ByVal CarrierRef As String, ByVal ShipCharge As Decimal, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim iRet As Integer = 99
        Dim mycom As SqlCommand
        Dim conn As SqlConnection
        conn = New SqlConnection(My.Settings.connectionString)

        Try
            conn.Open()
            mycom = New SqlCommand("update ar_oe_sh set TrackNo=@TrackNo,CarrierRef=@CarrierRef,Charges=@ShipCharge where RecordID=@RecordID ", conn)
            mycom.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = RecordID
            mycom.Parameters.Add("@TrackNo", SqlDbType.NVarChar, 75).Value = TrackNo
            mycom.Parameters.Add("@CarrierRef", SqlDbType.NVarChar, 75).Value = CarrierRef
            mycom.Parameters.Add("@ShipCharge", SqlDbType.Decimal, 50).Value = ShipCharge
            mycom.CommandType = CommandType.Text
            mycom.ExecuteNonQuery()

        Catch ex As Exception
            iRet = 0
            Dim exStr As String
            exStr = "ShippingDB , Error 9"
            ErrorLog.WriteMsg(exStr, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try

        Return iRet
    End Function

    ''' <summary>
    ''' Reads one shipment header with account, invoice, method and status names. Left joins keep
    ''' the header when a lookup row is missing, showing the 'NF' label instead.
    ''' </summary>
    Public Shared Function ShippingHeader(ByVal RecordID As Integer, ByVal AlternateRecordNo As String) As DataTable
        Dim dt As DataTable

        Dim sCondition As String
        Dim sCon1 As String = " where a.RecordID=@RecordID "
        ' A non-empty AlternateRecordNo switches the lookup from RecordID to RefNo. Both
        ' parameters are always supplied, so either WHERE clause can bind. Passing Nothing raises
        ' here, outside the Try, and the exception reaches the caller.
        If AlternateRecordNo.Length > 0 Then
            sCon1 = " where a.RefNo=@RecordNo "
        End If
        sCondition = " Select a.AccountID,isnull(sl.AccountName,dbo.str_label_gen('NF')) as [AccountName],a.Lines,a.Packs,a.AccountID,a.DateRaised as DateShipped,isnull(sh.CodeDescription,dbo.str_label_gen('NF')) as ShipMethod,a.TrackNo as TrackingNo,a.AddressID,isnull(j.InvoiceNo,dbo.str_label_gen('NF')) as InvoiceNo,a.Charges as Charge,a.NetWeight ,a.GrossWeight,a.CarrierRef,a.CarrierID,isnull(st.StatusName,dbo.str_label_gen('NF')) as [Status],a.StatusID,a.RecordID,a.RefNo as RecordNo,a.InvoiceID,a.TypeGoods as TypeGoods,a.Pallets,a.TotalVolume,a.dsAddress " &
               " from ar_oe_sh a " &
               " left join sl_acc sl on a.AccountID=sl.AccountID " &
               " left join sj_jr_trn j on a.InvoiceID=j.TransactionID " &
               " left join disp_methods sh on a.MethodID= sh.CodeID " &
               " left join pro_st st on a.StatusID=st.StatusID " & sCon1

        dt = New DataTable("nodata")
        Try

            Dim conn As SqlConnection
            Dim da As SqlDataAdapter
            Dim mycom As SqlCommand
            conn = New SqlConnection(My.Settings.connectionString)
            da = New SqlDataAdapter
            mycom = New SqlCommand(sCondition, conn)
            mycom.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = RecordID
            mycom.Parameters.Add("@RecordNo", SqlDbType.NVarChar, 50).Value = AlternateRecordNo
            mycom.CommandType = CommandType.Text
            da.SelectCommand = mycom
            da.Fill(dt)

        Catch ex As Exception
            Dim exStr As String
            exStr = "ShippingDB , Error 10"
            ErrorLog.WriteMsg(exStr, ex, False)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Runs sh_pk_ser for one pick row, identified by its RowID. It returns 99 when the call
    ''' completes and 0 after logging any exception.
    ''' </summary>
    Shared Function SerialisePickLine(ByVal PickID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim iRet As Integer = 99

        Dim mycom As SqlCommand
        Dim conn As SqlConnection

        conn = New SqlConnection(My.Settings.connectionString)


        Try

            conn.Open()
            mycom = New SqlCommand("sh_pk_ser", conn)
            mycom.Parameters.Add("@RowID", SqlDbType.Int, 50).Value = PickID
            mycom.CommandType = CommandType.StoredProcedure
            mycom.ExecuteNonQuery()
        Catch ex As Exception
            iRet = 0
            Dim exStr As String
            exStr = "ShippingDB , Error 11"
            ErrorLog.WriteMsg(exStr, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try
        Return iRet
    End Function

End Class
