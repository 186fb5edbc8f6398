' Reads and writes purchase-order lines held in the pro_cur table. LinesLoad and LinesAccountIndex
' return open lines, which are lines whose ordered quantity exceeds the received-and-invoiced
' quantity. LinesPrtUpdate, LineUpdate, LineAddessUpdate and updateShipMethodID write changes back
' through stored procedures or text UPDATE statements. Every method opens its own connection from
' My.Settings.connectionString and closes it in a Finally block, so calls share no state. Failures
' are written to ErrorLog and reported through the return value instead of being thrown.
Imports System.Data.SqlClient
Public Class poDB
    ''' <summary>
    ''' Returns the open lines as the first table of the DataSet, ordered by JobNoID. AccountID sets
    ''' which suppliers are included, and OrderLoaded chooses between loaded and unloaded lines. The
    ''' optional address, ship method and drop-ship filters take effect only when both the address
    ''' and the ship method are above zero.
    ''' </summary>
    Public Shared Function LinesLoad(ByVal AccountID As Integer, OrderLoaded As Boolean _
                                              , OptionalAddressIDFilter As Integer, OptionalShipMethodIFilter As Integer, OptionalDSFilter As Integer _
                                              , UserID As Integer, userS As String) As DataSet

        Dim sql As String = String.Empty
        Dim v, a As String
        Dim Supplier As String = ""
        ' For a single supplier the price is given in order currency and order units. For example,
        ' a UnitPrice of 2.00 with ConversionRate 1.5 and uomMultiple 10 gives a POUnitPrice of
        ' 30.00.
        Dim up As String = " m.UnitPrice*m.ConversionRate*m.uomMultiple as POUnitPrice, "
        v = "" : a = ""
        Dim b As String = ""
        Dim c As String = " and m.AccountID=@AccountID "

        ' AccountID 0 lists lines for all suppliers. It drops the account restriction, adds a
        ' Supplier column from a left join on pl_acc ('No Supplier' when unmatched), and returns
        ' the unconverted UnitPrice.
        If AccountID = 0 Then
            Supplier = " isnull(su.AccountName,'No Supplier') as Supplier, "
            up = "m.UnitPrice as POUnitPrice, "
            v = " left Join pl_acc su on m.AccountID=su.AccountID "
            c = ""
        End If

        ' AccountID -1 restricts to lines with no supplier (AccountID 0), also with the
        ' unconverted UnitPrice.
        If AccountID = -1 Then
            up = "m.UnitPrice as POUnitPrice, "
            c = " and m.AccountID=0 "
        End If

        ' Quantity is OrQty minus RINVQty, and POQuantity divides that by uomMultiple. For
        ' example, 120 ordered with 60 received and a multiple of 12 gives Quantity 60 and
        ' POQuantity 5. Only BuildBuy 1, StockOrderX 0 lines with a positive outstanding amount
        ' are returned.
        sql = " Select " & Supplier &
            " m.JobNo as [LineNo], m.ItemNumber, isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description], isnull(m.ContractNo,'') as ContractNo,m.OrQty-m.RINVQty as Quantity,(m.OrQty-m.RINVQty)/m.uomMultiple as POQuantity,st.StatusName as [Status]," &
            up &
            "isnull(uom.uomDescription,dbo.str_label_gen('NF')) as POUnit,m.DateReq as [Required],m.AckDate as [Acknowledged]," &
            "isnull(m.AccountID,0) as AccountNo,inv.NonStock,m.OrderSourceID,convert(int,m.StatusID) as StatusID,m.uomMultiple,m.uomID,m.dsLine,m.JobNoID " &
            " from pro_cur m " &
            " Left Join inv_in inv  On m.ItemNumber = inv.ItemNumber " & v &
            " left join pro_st st on m.StatusID=st.StatusID " & a &
            " left join inv_uom uom on m.uomID=uom.uomID " &
            " Where m.BuildBuy =1  and m.OrderLoaded=@OrderLoaded" & c &
            " and m.StockOrderX=0 and m.OrQty-m.RINVQty >0 " & sqlAdditionalFilter(OptionalAddressIDFilter, OptionalShipMethodIFilter, OptionalDSFilter) &
            " order by m.JobNoID"

        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand(sql, conn)
        ' All five parameters are bound on every call. The query text refers to @AddressID,
        ' @ShipMethodID and @dsLine only when sqlAdditionalFilter adds its clause, and to
        ' @AccountID only when c keeps its default.
        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        cmd.Parameters.Add("@OrderLoaded", SqlDbType.Bit, 50).Value = OrderLoaded
        cmd.Parameters.Add("@AddressID", SqlDbType.Int, 50).Value = OptionalAddressIDFilter
        cmd.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = OptionalShipMethodIFilter
        cmd.Parameters.Add("@dsLine", SqlDbType.TinyInt, 50).Value = OptionalDSFilter
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Dim ds As New DataSet

        Try
            da.Fill(ds)
            ' A positive address filter appends that address's table from AdrDB.byID after the
            ' lines table. This happens even when a zero ship method left the lines unfiltered.
            If OptionalAddressIDFilter > 0 Then ds.Tables.Add(AdrDB.byID(OptionalAddressIDFilter, UserID, userS))
        Catch ex As Exception
            ' On error the DataSet is still returned, either empty or partly filled, so callers
            ' cannot tell a failure from having no rows.
            ErrorLog.WriteMsg("poDB , Error 1 ", ex, False)
        Finally
            If conn IsNot Nothing Then conn.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Builds the extra WHERE fragment for LinesLoad. It is empty unless both AddressID and
    ''' ShipMethodID are above zero. When added, it also matches dsline exactly, so a DSFilter of 0
    ''' keeps only lines whose dsline is 0.
    ''' </summary>
    Private Shared Function sqlAdditionalFilter(ByVal AddressID As Integer, ByVal ShipMethodID As Integer, ByVal DSFilter As Integer) As String
        Dim f As String
        f = ""
        If AddressID > 0 And ShipMethodID > 0 Then
            f = " and m.AddressID=@AddressID and m.ShipMethodID=@ShipMethodID and m.dsline=@dsLine "
        End If
        Return f
    End Function

    ''' <summary>
    ''' Sends every row of dt to po_prtlines_update inside one transaction. Each call combines
    ''' per-row values with header values that are the same for all rows (supplier, status, ship
    ''' method, address, drop-ship data and the currency rate). Returns True after commit and False
    ''' after rollback.
    ''' </summary>
    Public Shared Function LinesPrtUpdate(ByVal dt As DataTable, ByVal AckDate As String, ByVal ShipMethodID As Integer, ByVal AccountID As Integer, ByVal StatusID As Integer _
                                                    , ByVal CurrencyID As Integer, AddressID As Integer, dsLine As Integer, dsCustomerID As Integer _
                                                    , ByVal UserID As Integer, userS As String) As Boolean

        ' AcceptChanges marks every row Unchanged, including rows still flagged Added. Without it,
        ' the adapter would need an InsertCommand, and none is set.
        dt.AcceptChanges()
        For i = 0 To dt.Rows.Count - 1

            ' Assigning the first column to itself turns the row Modified. Otherwise the adapter
            ' finds no changed rows and calls nothing.
            dt.Rows(i)(0) = dt.Rows(i)(0)

        Next

        Dim returnValue As Boolean = True
        Dim cr As Decimal = curDB.getCurrencyConversionRate(CurrencyID)

        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim tran As SqlTransaction
        conn.Open()
        tran = conn.BeginTransaction
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand("po_prtlines_update", conn, tran)
        ' Parameters given a source column read that column from each row, so dt must contain
        ' JobNoID, Quantity, UnitPrice, ContractNo, uomID and Required.
        cmd.Parameters.Add("@JobNoID", SqlDbType.Int, 50, "JobNoID")
        cmd.Parameters.Add("@OrderQty", SqlDbType.Int, 50, "Quantity")
        cmd.Parameters.Add("@AckDate", SqlDbType.NVarChar, 75).Value = AckDate
        cmd.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = ShipMethodID
        cmd.Parameters.Add("@UnitPrice", SqlDbType.Decimal, 50, "UnitPrice")
        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        cmd.Parameters.Add("@StatusID", SqlDbType.TinyInt, 50).Value = StatusID
        cmd.Parameters.Add("@ContractNo", SqlDbType.NVarChar, 50, "ContractNo")
        cmd.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = cr
        cmd.Parameters.Add("@uomID", SqlDbType.Int, 50, "uomID")
        cmd.Parameters.Add("@AddressID", SqlDbType.Int, 50).Value = AddressID
        cmd.Parameters.Add("@dsLine", SqlDbType.TinyInt, 50).Value = dsLine
        cmd.Parameters.Add("@dsAccountID", SqlDbType.Int, 50).Value = dsCustomerID
        cmd.Parameters.Add("@DateReq", SqlDbType.DateTime2, 50, "Required")
        cmd.CommandType = CommandType.StoredProcedure
        da.UpdateCommand = cmd
        Try
            ' If any row fails, the rollback undoes the rows already sent, so the batch is applied
            ' entirely or not at all.
            da.Update(dt)
            tran.Commit()
        Catch ex As Exception
            returnValue = False
            tran.Rollback()
            ErrorLog.WriteMsg("poDB , Error 3 ", ex, False)
        Finally
            If conn IsNot Nothing Then conn.Close()
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Updates one line by JobNoID through po_line_update without a transaction. Returns False and
    ''' logs if opening the connection or the call fails.
    ''' </summary>
    Public Shared Function LineUpdate(ByVal JobNoID As Integer, ByVal OrderQty As Integer, ByVal StatusID As Integer, ByVal DateRequired As DateTime, ByVal AckDate As String _
                                      , ByVal ContractNo As String, ByVal UnitPrice As Decimal, ByVal AccountID As Integer, ByVal OrderLoaded As Boolean, ByVal uomID As Integer _
                                      , ByVal UserID As Integer, userS As String) As Boolean

        Dim returnValue As Boolean = True
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand("po_line_update", conn)

        cmd.Parameters.Add("@JobNoID", SqlDbType.Int, 50).Value = JobNoID
        cmd.Parameters.Add("@OrderQty", SqlDbType.Int, 50).Value = OrderQty
        cmd.Parameters.Add("@AckDate", SqlDbType.NVarChar, 75).Value = AckDate
        cmd.Parameters.Add("@UnitPrice", SqlDbType.Decimal, 50).Value = UnitPrice
        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        cmd.Parameters.Add("@StatusID", SqlDbType.TinyInt, 50).Value = StatusID
        cmd.Parameters.Add("@ContractNo", SqlDbType.NVarChar, 50).Value = ContractNo
        cmd.Parameters.Add("@OrderLoaded", SqlDbType.Bit, 50).Value = OrderLoaded
        cmd.Parameters.Add("@uomID", SqlDbType.Int, 50).Value = uomID
        cmd.Parameters.Add("@DateReq", SqlDbType.DateTime2, 50).Value = DateRequired
        cmd.CommandType = CommandType.StoredProcedure
        Try
            conn.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            returnValue = False
            ErrorLog.WriteMsg("poDB  , Error 4 ", ex, False)
        Finally
            If conn IsNot Nothing Then conn.Close()
        End Try
        Return returnValue

    End Function

    ''' <summary>
    ''' Sets one line's address, ship method, customer and drop-ship flag with a direct UPDATE. The
    ''' isDropShip argument is stored in dsLine, which LinesLoad matches against its DS filter.
    ''' </summary>
    Public Shared Function LineAddessUpdate(ByVal JobNoID As Integer, ByVal AddressID As Integer, ByVal ShipMethodID As Integer _
                                       , ByVal isDropShip As Integer, ByVal CustomerID As Integer _
                                      , ByVal UserID As Integer, userS As String) As Boolean

        Dim sql As String
        sql = "Update pro_cur set AddressID=@AddressID,ShipMethodID=@ShipMethodID,CustomerID=@CustomerID,dsLine=@isDropShipped where JobNoID=@JobNoID "
        Dim returnValue As Boolean = True
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand(sql, conn)

        cmd.Parameters.Add("@JobNoID", SqlDbType.Int, 50).Value = JobNoID
        cmd.Parameters.Add("@AddressID", SqlDbType.Int, 50).Value = AddressID
        cmd.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = ShipMethodID
        cmd.Parameters.Add("@isDropShipped", SqlDbType.TinyInt, 50).Value = isDropShip
        cmd.Parameters.Add("@CustomerID", SqlDbType.Int, 50).Value = CustomerID
        cmd.CommandType = CommandType.Text
        Try
            conn.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            returnValue = False
            ErrorLog.WriteMsg("poDB  , Error 4.1 ", ex, False)
        Finally
            If conn IsNot Nothing Then conn.Close()
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Loads the rows that inv_alt_sources_load returns for one item number. On error the empty
    ''' DataSet is still returned.
    ''' </summary>
    Public Shared Function AlternateSupplier(ByVal ItemNo As String, ByVal UserID As Integer, userS As String) As DataSet
        Dim da As New SqlDataAdapter
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand("inv_alt_sources_load", conn)
        cmd.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNo
        cmd.CommandType = CommandType.StoredProcedure
        da.SelectCommand = cmd
        Dim ds As New DataSet
        Try
            da.Fill(ds)
        Catch ex As Exception
            ErrorLog.WriteMsg("poDB  , Error 5 ", ex, False)
        Finally
            If conn IsNot Nothing Then conn.Close()
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Lists supplier accounts with open lines in one of two shapes. rptType 'byvalue' runs
    ''' po_ordersvalue_index, and 'simple' runs a grouped query that returns one row per AccountID
    ''' with its name, matching ShowPrintedList against OrderLoaded.
    ''' </summary>
    Public Shared Function LinesAccountIndex(ByVal rptType As String, ByVal ShowPrintedList As Boolean, ByVal AccountID As Integer, ByVal UserID As Integer, userS As String) As DataTable
        Dim sql As String = ""
        If rptType = "byvalue" Then sql = "po_ordersvalue_index"
        If rptType = "simple" Then sql = "Select ar.AccountID as [AccountNo], isnull(pl.AccountName,dbo.str_label_gen('NF')) as [Name] " &
            " from pro_cur ar " &
            " left join pl_acc pl on ar.AccountID=pl.AccountID " &
            " where ar.StockOrderX= 0 and ar.BuildBuy=1 and ar.OrderLoaded= @ShowPrintedList and ar.OrQty-ar.RINVQty>0 " &
            " Group By ar.AccountID,pl.AccountName " &
            " Order By ar.AccountID"

        Dim da As New SqlDataAdapter

        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand(sql, conn)
        cmd.Parameters.Add("@ShowPrintedList", SqlDbType.Bit, 50).Value = ShowPrintedList
        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        ' Any other rptType leaves the command text empty, so Fill fails, the error is logged, and
        ' an empty table named "nodata" is returned. The simple query does not refer to
        ' @AccountID.
        If rptType = "byvalue" Then cmd.CommandType = CommandType.StoredProcedure
        If rptType = "simple" Then cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Dim dt As New DataTable("nodata")
        Try
            da.Fill(dt)
        Catch ex As Exception
            ErrorLog.WriteMsg("poDB  , Error 6 ", ex, False)
        Finally
            If conn IsNot Nothing Then conn.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Sets the same ShipMethodID on each JobNoID in dt, using one UPDATE per row on a shared
    ''' connection. Returns 99 when all rows succeed and 0 at the first error. Because no
    ''' transaction is used, rows updated before that error keep the new value.
    ''' </summary>
    Public Shared Function updateShipMethodID(ByVal dt As DataTable, ByVal ShipMethodID As Integer, ByVal UserID As Integer, userS As String) As Integer
        Dim rc As Integer = 99

        Dim conn As New SqlConnection(My.Settings.connectionString)


        Try
            conn.Open()


            For i = 0 To dt.Rows.Count - 1

                Dim cmd As New SqlCommand("update pro_cur set ShipMethodID=@ShipMethodID where JobNoID=@JobNoID", conn)
                cmd.Parameters.Add("@JobNoID", SqlDbType.Int, 50).Value = dt.Rows(i)("JobNoID")
                cmd.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = ShipMethodID
                cmd.CommandType = CommandType.Text
                cmd.ExecuteNonQuery()

            Next

        Catch ex As Exception
            rc = 0
            ErrorLog.WriteMsg("poDB  , Error 7 ", ex, False)
        Finally
            If conn IsNot Nothing Then conn.Close()
        End Try

        Return rc
    End Function

End Class
