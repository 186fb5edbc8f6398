' Shared functions that read purchase-journal, delivery, outstanding-invoice and ledger data into
' DataTables or DataSets, plus one transactional update that moves order lines to another supplier
' account. Each call builds its own SqlConnection from My.Settings.connectionString, so no
' connection or other state is shared between calls, and they can run in any order. Reads run
' either a stored procedure or an inline parameterised query through a SqlDataAdapter. On any
' database error the exception is logged through ErrorLog.WriteMsg with a numbered message and
' swallowed. The caller then gets whatever was filled, usually an empty table named "nodata", so
' an empty result can mean either no data or a failure.
Imports System.Data.SqlClient


Public Class pjDB


    ''' <summary>
    ''' Delivery is either direct Or AGL: AccountID=SupplierID of needed line. AddressID For Delivery  from parent Account.
    ''' </summary>
    ''' <param name="AccountID"></param>
    ''' <param name="AddressID"></param>
    ''' <param name="ShipMethodID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function loadDelivery(ByVal AccountID As Integer, ByVal AddressID As Integer, ByVal ShipMethodID As Integer, dsLine As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        ' Runs pj_dlx_load with the account, address, ship method and line values, which match one
        ' row produced by AccountsNotInvoiced.
        Dim dbq As SqlCommand
        Dim dbAdapter As New SqlDataAdapter
        Dim dt As DataTable
        Dim dbConnection As New SqlConnection(My.Settings.connectionString)
        dbq = New SqlCommand("pj_dlx_load", dbConnection)
        ' The size argument of 50 has no effect on fixed-size types such as Int and TinyInt.
        dbq.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        dbq.Parameters.Add("@AddressID", SqlDbType.Int, 50).Value = AddressID
        dbq.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = ShipMethodID
        ' dsLine is sent as TinyInt, so only values from 0 to 255 can be converted. Any other
        ' value makes the fill fail, and the method then returns the empty table.
        dbq.Parameters.Add("@dsLine", SqlDbType.TinyInt, 50).Value = dsLine
        dbq.CommandType = CommandType.StoredProcedure
        dbAdapter.SelectCommand = dbq
        dt = New DataTable("nodata")


        Try

            ' Fill opens the closed connection itself and closes it again, so the Finally block is
            ' only a fallback for the error path.
            dbAdapter.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "pjDB , Error 1 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not (dbConnection) Is Nothing) Then
                dbConnection.Close()
            End If
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' gets journal records by date range, all unposted records or the totals of unposted records
    ''' </summary>
    ''' <param name="fromDate">used when postfilterID is 0</param>
    ''' <param name="tillDate">used when postfilterID is 0</param>
    ''' <param name="postfilterID">0 records between the dates, 1 all unposted records, 2 totals of unposted records</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function JournalLoad(ByVal fromDate As DateTime, ByVal tillDate As DateTime, ByVal postfilterID As Integer, ByVal AlternateInvoiceNo As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        ' AlternateInvoiceNo must not be Nothing, because Length is read outside any Try. Any
        ' non-empty invoice number takes priority, and the dates and postfilterID are then
        ' ignored.
        If AlternateInvoiceNo.Length > 0 Then Return getJournalByInvoiceNo(AlternateInvoiceNo)

        Dim dbq As SqlCommand
        Dim dbAdapter As New SqlDataAdapter
        Dim dt As DataTable
        Dim cmText As String
        Dim dbConnection As New SqlConnection(My.Settings.connectionString)
        dt = New DataTable("nodata")

        ' If postfilterID is not 0, 1 or 2, no SelectCommand is set. Fill then fails, the error is
        ' logged as Error 2, and an empty table is returned.
        If postfilterID = 0 Then
            'records between the dates
            cmText = " Select gl.DateRaised as [Date],gl.JournalNo as Jr,gl.AccountID as AccountNo,isnull(cu.AccountName,dbo.str_label_gen('NF')) as [Name],gl.InvoiceNo,gl.Net as SubTotal,gl.Tax as Tax,gl.Shipping,gl.Net+gl.Tax+gl.Shipping as Total,gl.Remaining,gl.Discount,gl.Posted,gl.ConversionRate,gl.TransactionID,gl.LedgerRecordID " &
                  "  from pj_jr_trn gl " &
                  "  left join pl_acc cu on gl.AccountID=cu.AccountID " &
                  "  where gl.DateRaised between @fromDate and @tillDate " &
                  "  order by gl.DateRaised"
            dbq = New SqlCommand(cmText, dbConnection)
            dbq.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
            dbq.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
            dbq.CommandType = CommandType.Text
            dbAdapter.SelectCommand = dbq

        ElseIf postfilterID = 1 Then
            'all unposted records
            cmText = "Declare @posted bit=0 " &
             "  Select gl.DateRaised as [Date],gl.JournalNo as Jr,gl.AccountID as AccountNo,isnull(cu.AccountName,dbo.str_label_gen('NF')) as [Name],gl.InvoiceNo,gl.Net as SubTotal,gl.Tax as Tax,gl.Shipping,gl.Net+gl.Tax+gl.Shipping as Total,gl.Remaining,gl.Discount,gl.Posted,gl.ConversionRate,gl.TransactionID,gl.LedgerRecordID " &
             "  from pj_jr_trn gl " &
            "  left join pl_acc cu on gl.AccountID=cu.AccountID " &
             "  where Posted= @posted  " &
             "  order by gl.DateRaised"
            dbq = New SqlCommand(cmText, dbConnection)
            dbq.CommandType = CommandType.Text
            dbAdapter.SelectCommand = dbq

        ElseIf postfilterID = 2 Then
            'totals of unposted records
            cmText = "Declare @posted bit=0 " &
             "  Select gl.Net as SubTotal,gl.Tax as Tax,gl.Shipping,gl.TransactionID,gl.LedgerRecordID " &
             " from pj_jr_trn gl where Posted= @posted "
            dbq = New SqlCommand(cmText, dbConnection)
            dbq.CommandType = CommandType.Text
            dbAdapter.SelectCommand = dbq
        End If


        Try

            dbAdapter.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "PJ , Error 2 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not (dbConnection) Is Nothing) Then
                dbConnection.Close()
            End If
        End Try
        Return dt
    End Function

    Private Shared Function getJournalByInvoiceNo(ByVal InvoiceNo As String) As DataTable
        Dim dbq As SqlCommand
        Dim dbAdapter As SqlDataAdapter
        Dim dt As DataTable
        Dim dbConnection As SqlConnection
        Dim cmText As String
        ' Uses the same columns as JournalLoad, so callers get one table shape whichever path was
        ' taken. Every journal row with that exact invoice number is returned.
        cmText = "Select gl.DateRaised as [Date],gl.JournalNo as Jr,gl.AccountID as AccountNo,isnull(cu.AccountName,dbo.str_label_gen('NF')) as [Name],gl.InvoiceNo,gl.Net as SubTotal,gl.Tax as Tax,gl.Shipping,gl.Net+gl.Tax+gl.Shipping as Total,gl.Remaining,gl.Discount,gl.Posted,gl.ConversionRate,gl.TransactionID,gl.LedgerRecordID " &
              " from pj_jr_trn gl " &
              " left join pl_acc cu on gl.AccountID=cu.AccountID " &
              " where gl.InvoiceNo=@InvoiceNo "
        dbConnection = New SqlConnection(My.Settings.connectionString)
        dbAdapter = New SqlDataAdapter
        dt = New DataTable("nodata")
        dbq = New SqlCommand(cmText, dbConnection)
        dbq.Parameters.Add("@InvoiceNo", SqlDbType.NVarChar, 50).Value = InvoiceNo
        dbq.CommandType = CommandType.Text
        dbAdapter.SelectCommand = dbq


        Try

            dbAdapter.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "PJ , Error 2a "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not (dbConnection) Is Nothing) Then
                dbConnection.Close()
            End If
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Fills a DataSet rather than a table, so each result set that pj_os_inv_load returns becomes
    ''' its own table in the set.
    ''' </summary>
    Public Shared Function osInvoicesLoad(ByVal AccountID As Integer, ByVal tillDays As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim ds As New DataSet
        Dim dbConnection As New SqlConnection(My.Settings.connectionString)

        ' Unlike the other readers, the command is built inside the Try, so errors while building
        ' it are also logged as Error 5 instead of reaching the caller.
        Try
            Dim dbq As SqlCommand
            Dim dbAdapter As New SqlDataAdapter
            dbq = New SqlCommand("pj_os_inv_load", dbConnection)
            dbq.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
            dbq.Parameters.Add("@tillDays", SqlDbType.Int, 50).Value = tillDays
            dbq.CommandType = CommandType.StoredProcedure
            dbAdapter.SelectCommand = dbq
            dbAdapter.Fill(ds)
        Catch ex As Exception
            Dim msg As String = "pjDB , Error 5 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not (dbConnection) Is Nothing) Then
                dbConnection.Close()
            End If
        End Try
        Return ds
    End Function


    Public Shared Function loadLedgerLogSu(ByVal AccountID As Integer, ByVal fromDate As Date, ByVal tillDate As Date, ByVal ShowFromLastZeroBalance As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim dbq As SqlCommand
        Dim ds As New DataSet
        Dim dbConnection As New SqlConnection(My.Settings.connectionString)
        Dim dbAdapter As New SqlDataAdapter
        ' Runs pl_ledgerlog_load with only the account and the date range. The result sets come
        ' back as tables of the returned DataSet.
        dbq = New SqlCommand("pl_ledgerlog_load", dbConnection)
        dbq.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        dbq.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        dbq.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        dbq.CommandType = CommandType.StoredProcedure
        dbAdapter.SelectCommand = dbq

        Try
            dbAdapter.Fill(ds)
        Catch ex As Exception
            Dim msg As String = "pjDB , Error 7 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not (dbConnection) Is Nothing) Then
                dbConnection.Close()
            End If
        End Try
        Return ds
    End Function


    ''' <summary>
    ''' Returns the journal rows that already carry this invoice number. A row count above zero
    ''' means the number is taken. A database error also yields zero rows, so a failure looks the
    ''' same as an unused number.
    ''' </summary>
    Public Shared Function InvoiceValidate(ByVal InvoiceNo As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim dbq As SqlCommand
        Dim dbAdapter As SqlDataAdapter
        Dim dt As New DataTable("nodata")
        Dim dbConnection As New SqlConnection(My.Settings.connectionString)
        dbAdapter = New SqlDataAdapter
        dbq = New SqlCommand("Select InvoiceNo from pj_jr_trn where InvoiceNo=@InvoiceNo", dbConnection)
        dbq.Parameters.Add("@InvoiceNo", SqlDbType.NVarChar, 50).Value = InvoiceNo
        dbq.CommandType = CommandType.Text
        dbAdapter.SelectCommand = dbq
        Try

            dbAdapter.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "pjDB , Error 8 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not (dbConnection) Is Nothing) Then
                dbConnection.Close()
            End If
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Runs pj_os_index with no parameters and returns its first result set.
    ''' </summary>
    Public Shared Function OutstandingAccountsIndex(ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim dbq As SqlCommand
        Dim dbAdapter As SqlDataAdapter
        Dim dt As New DataTable("nodata")
        Dim dbConnection As New SqlConnection(My.Settings.connectionString)
        dbAdapter = New SqlDataAdapter
        dbq = New SqlCommand("pj_os_index", dbConnection)
        dbq.CommandType = CommandType.StoredProcedure
        dbAdapter.SelectCommand = dbq
        Try

            dbAdapter.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "pjDB , Error 9 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not (dbConnection) Is Nothing) Then
                dbConnection.Close()
            End If
        End Try
        Return dt
    End Function


    Public Shared Function AccountsNotInvoiced(ByVal OptionalDirectAccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim dbq As SqlCommand
        Dim dbAdapter As SqlDataAdapter
        Dim dt As DataTable
        Dim dbConnection As SqlConnection
        Dim cmText As String = ""
        Dim optCondition As String = ""
        ' The supplier filter is added only for a positive account id. The trailing "and" joins it
        ' to the StatusID test. The @AccountID parameter is always added, even when the text does
        ' not refer to it.
        If OptionalDirectAccountID > 0 Then optCondition = " SupplierID=@AccountID and  "
        ' Lines with StatusID 20 are grouped so that each distinct supplier, address, ship method
        ' and dsLine combination gives one row. For example, three lines for supplier 7 that share
        ' all four values appear once. Suppliers missing from pl_acc keep their row with the
        ' fallback name from str_label_gen.
        cmText = "Declare @StatusID tinyint =20 " &
        " declare @temp table (AccountID int,AddressID int, ShipMethodID int,dsLine tinyint) " &
         " insert @temp(AccountID,AddressID,ShipMethodID,dsLine) " &
         " Select SupplierID,AddressID,ShipMethodID,dsLine from ar_lns where " & optCondition & " StatusID=@StatusID Group by SupplierID, AddressID, ShipMethodID,dsLine " &
         " Select t.AccountID as AccountNo, isnull(pl.AccountName,dbo.str_label_gen('NF')) as [Name], t.AddressID, t.ShipMethodID, t.dsLine " &
         " from @temp t " &
         " left join pl_acc pl on t.AccountID=pl.AccountID " &
         " order by t.AccountID"

        dt = New DataTable("nodata")
        dbConnection = New SqlConnection(My.Settings.connectionString)
        dbAdapter = New SqlDataAdapter
        dbq = New SqlCommand(cmText, dbConnection)
        dbq.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = OptionalDirectAccountID
        dbq.CommandType = CommandType.Text
        dbAdapter.SelectCommand = dbq

        Try

            dbAdapter.Fill(dt)
        Catch ex As Exception
            Dim msg As String = "pjDB , Error 10 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not (dbConnection) Is Nothing) Then
                dbConnection.Close()
            End If
        End Try
        Return dt
    End Function
    Public Shared Function changeAccountBeforeInvoicing(ByVal dt As DataTable, ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
        ' The conversion rate is fetched once for the target account and written to every line.
        ' This happens before any Try, so a failure here reaches the caller.
        Dim newConversionRate As Decimal = curDB.getAccountCurrencyConversionRate(AccountID, 2)
        Dim i As Integer
        ' 99 is returned on success and 0 after a rollback. An empty dt commits nothing and still
        ' returns 99.
        Dim retVal As Integer = 99
        Dim lineAccountUpdate As String = "Declare @statusIDInv tinyint=21 " &
           "  update ar_lns set SupplierID=@AccountID, ConversionRate=@ConversionRate,AddressID=0,PContractNo='' where TransactionID=@TransactionID and StatusID <>@statusIDInv"


        Dim dbConnection As New SqlConnection(My.Settings.connectionString)
        ' The connection is opened explicitly because the transaction needs it open. An error
        ' while opening happens before the Try, so it is thrown to the caller instead of being
        ' logged.
        dbConnection.Open()
        Dim dbTrans As SqlTransaction = dbConnection.BeginTransaction
        Try
            Dim dbq As SqlCommand

            ' Each row of dt must have a TransactionID column. Every matching ar_lns line whose
            ' status is not 21 is moved to the new supplier, and its address is reset to 0 and its
            ' contract number to an empty string.
            For i = 0 To dt.Rows.Count - 1
                ' Every command shares the one transaction, so a failure on any row rolls back the
                ' rows already updated in this call.
                dbq = New SqlCommand(lineAccountUpdate, dbConnection, dbTrans)
                dbq.Parameters.Add("@TransactionID", SqlDbType.Int, 50).Value = dt.Rows(i).Item("TransactionID")
                dbq.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
                dbq.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = newConversionRate
                dbq.CommandType = CommandType.Text
                dbq.ExecuteNonQuery()
            Next
            dbTrans.Commit()
        Catch ex As Exception
            dbTrans.Rollback()
            retVal = 0
            Dim msg As String = "SJ , Error 10 "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If (Not (dbConnection) Is Nothing) Then
                dbConnection.Close()
            End If
        End Try

        Return retVal
    End Function

End Class
