' Reads and writes currency rows in cmp_cur and the accounts and open transactions tied to them,
' through SQL Server. Every method is Shared and opens its own SqlConnection from
' My.Settings.connectionString, runs one statement or batch, and closes the connection in Finally,
' so calls need no set order and share no state. Failures are logged through ErrorLog.WriteMsg and
' swallowed, and the caller gets a fallback instead: an empty DataSet, a rate of 1, or an ID or
' status of 0 or -1. Ledger 2 maps to the supplier tables (pl_acc, pj_jr_trn) and ledger 3 to the
' customer tables (sl_acc, sj_jr_trn), partly through getJrnTable and getLedgerTable.
Imports System.Data.SqlClient
Public Class curDB


    ''' <summary>
    ''' Lists every currency with the base currency first (BaseCurrency DESC sorts 1 before 0), then
    ''' by Currency; the two correlated subqueries count the supplier and customer accounts that use
    ''' each currency.
    ''' </summary>
    Public Shared Function getCurrencies() As DataSet
        Dim sQuery As String = "Select c.BaseCurrency,c.RegionName,c.Currency,c.CurrencySymbol, c.ConversionRate,c.LastUpdated ,c.CurrencyID , isnull((Select count(pl.AccountID) from pl_acc pl where pl.CurrencyID=c.CurrencyID),0) as Suppliers, isnull((Select count(sl.AccountID) from sl_acc sl where sl.CurrencyID=c.CurrencyID),0) as [Customers]   from cmp_cur c  order by c.BaseCurrency DESC,c.Currency "
        Dim retDataSet As New DataSet()
        ' SqlDataAdapter.Fill opens a closed connection itself and closes it again afterwards, so
        ' the Close in Finally only matters if Fill stops partway.
        Dim objSqlConnection As New SqlConnection(My.Settings.connectionString)

        ' Create a new data adapter based on the specified query.
        Dim dscmd As New SqlDataAdapter(sQuery, objSqlConnection)
        Try
            ' Fill the dataset.
            dscmd.Fill(retDataSet)

        Catch ex As Exception
            ' On failure the DataSet comes back with no tables, so callers should check
            ' Tables.Count before reading Tables(0).
            ErrorLog.WriteMsg("curDB , Error 1", ex, False)
        Finally
            If Not objSqlConnection Is Nothing Then
                objSqlConnection.Close()
            End If
        End Try
        Return retDataSet
    End Function
    ''' <summary>
    ''' Returns the stored rate for one currency, with 1 as the fallback so amounts pass through
    ''' unchanged on error.
    ''' </summary>
    Public Shared Function getCurrencyConversionRate(ByVal currencyID As Integer) As Decimal
        Dim retValue As Decimal = 1
        Dim objSqlConnection As New SqlConnection(My.Settings.connectionString)
        Try
            Dim objSqlCommand As New SqlCommand("Select ConversionRate from  cmp_cur where CurrencyID=@CurrencyID", objSqlConnection)

            objSqlCommand.Parameters.Add("@CurrencyID", SqlDbType.Int, 50).Value = currencyID
            objSqlCommand.CommandType = CommandType.Text

            objSqlConnection.Open()
            ' If no row matches, ExecuteScalar returns Nothing and Convert.ToDecimal gives 0, not
            ' 1; a NULL rate comes back as DBNull, which throws and lands in the Catch, giving 1.
            retValue = Convert.ToDecimal(objSqlCommand.ExecuteScalar())


        Catch ex As Exception
            retValue = 1
            ErrorLog.WriteMsg("curDB , Error 2", ex, False)
        Finally
            If Not objSqlConnection Is Nothing Then
                objSqlConnection.Close()
            End If
        End Try
        Return retValue

    End Function
    ''' <summary>
    ''' Finds the rate of the currency assigned to one account; Ledger 2 reads supplier accounts
    ''' (pl_acc), 3 reads customer accounts (sl_acc).
    ''' </summary>
    Public Shared Function getAccountCurrencyConversionRate(ByVal AccountID As Integer, ByVal Ledger As Integer) As Decimal
        Dim retValue As Decimal = 1
        Dim objSqlConnection As New SqlConnection(My.Settings.connectionString)
        Dim strTable As String = ""
        ' For any other Ledger strTable stays empty, the batch fails to parse, and the Catch
        ' returns 1.
        If Ledger = 2 Then strTable = "pl_acc" Else If Ledger = 3 Then strTable = "sl_acc"
        Try
            ' The isnull turns a missing account, an account whose currency has no row, or a NULL
            ' rate into 1, so the batch always returns exactly one row; more than one matching row
            ' raises an error and the Catch returns 1.
            Dim sQuery As String = " Declare @ConversionRate decimal(19,5) " _
                                   & " Set @ConversionRate=isnull((select c.ConversionRate from " & strTable & " sl join cmp_cur c on sl.CurrencyID=c.CurrencyID where sl.AccountID=@AccountID),1) " _
                                   & " Select isnull(@ConversionRate,1) as ConversionRate"
            Dim objSqlCommand As New SqlCommand(sQuery, objSqlConnection)

            objSqlCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
            objSqlCommand.CommandType = CommandType.Text

            objSqlConnection.Open()
            retValue = Convert.ToDecimal(objSqlCommand.ExecuteScalar())


        Catch ex As Exception
            retValue = 1
            ErrorLog.WriteMsg("curDB , Error 3", ex, False)
        Finally
            If Not objSqlConnection Is Nothing Then
                objSqlConnection.Close()
            End If
        End Try
        Return retValue

    End Function
    ''' <summary>
    ''' Returns the ID of a currency flagged BaseCurrency=1; Top 1 picks one if several are flagged.
    ''' </summary>
    Public Shared Function getBaseCurrencyID() As Integer
        Dim ID As Integer
        Dim objSqlConnection As New SqlConnection(My.Settings.connectionString)
        Try
            Dim objSqlCommand As New SqlCommand("Select Top 1 CurrencyID from  cmp_cur where BaseCurrency=1", objSqlConnection)

            objSqlCommand.CommandType = CommandType.Text

            objSqlConnection.Open()
            ' With no base currency flagged, ExecuteScalar returns Nothing and Convert.ToInt32
            ' gives 0, the same value the Catch returns, so 0 means either no base currency or a
            ' failure.
            ID = Convert.ToInt32(objSqlCommand.ExecuteScalar())

        Catch ex As Exception
            ErrorLog.WriteMsg("curDB , Error 4", ex, False)
            Return (0)
        Finally
            If Not objSqlConnection Is Nothing Then
                objSqlConnection.Close()
            End If
        End Try
        Return (ID)
    End Function
    ''' <summary>
    ''' Adds a currency through the cur_insert stored procedure and returns the first column of the
    ''' first row it selects, or -1 if the call throws.
    ''' </summary>
    Public Shared Function Insert(ByVal RegionName As String, ByVal Currency As String, ByVal CurrencySymbol As String, ByVal BaseCurrency As Boolean, ByVal ConversionRate As Decimal, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim iStockReceiveID As Integer = -1
        Dim objSqlConnection As New SqlConnection(My.Settings.connectionString)
        Dim objSqlCommand As New SqlCommand("cur_insert", objSqlConnection)

        objSqlCommand.Parameters.Add("@RegionName", SqlDbType.NVarChar, 50).Value = RegionName
        objSqlCommand.Parameters.Add("@Currency", SqlDbType.NVarChar, 50).Value = Currency
        objSqlCommand.Parameters.Add("@CurrencySymbol", SqlDbType.NVarChar, 50).Value = CurrencySymbol
        objSqlCommand.Parameters.Add("@BaseCurrency", SqlDbType.Bit, 50).Value = BaseCurrency
        objSqlCommand.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = ConversionRate
        objSqlCommand.CommandType = CommandType.StoredProcedure

        Try

            objSqlConnection.Open()
            ' If the procedure selects nothing, Convert.ToInt32(Nothing) gives 0 rather than -1.
            iStockReceiveID = Convert.ToInt32(objSqlCommand.ExecuteScalar())
            ' Closing again in Finally has no effect on an already closed SqlConnection.
            objSqlConnection.Close()


        Catch ex As Exception
            ErrorLog.WriteMsg("curDB , Error 5", ex, False)

        Finally
            If Not objSqlConnection Is Nothing Then
                objSqlConnection.Close()
            End If
        End Try
        Return iStockReceiveID

    End Function
    ''' <summary>
    ''' Returns a status code: 99 when the update or delete batch ran, 49 when a delete was refused
    ''' because accounts still use the currency, and 0 on any exception.
    ''' </summary>
    Public Shared Function CurrencyUpdate(ByVal CurrencyID As Integer, ByVal CurSym As String, ByVal ConversionRate As Decimal, ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim affectedrows As Integer = 0
        Dim sQuery As String = ""
        ' Besides changing the rate and symbol, the update appends a history row to cmp_cur_lg;
        ' CurrencyUpdatesLog reads those rows back.
        If updateAction = "update" Then
            sQuery = " Update cmp_cur set ConversionRate=@ConversionRate,CurrencySymbol=@CurrencySymbol,LastUpdated =Getdate() where CurrencyID=@CurrencyID " _
                                      & " Insert cmp_cur_lg(CurrencyID,ConversionRate,DateRaised) " _
                                      & " Values (@CurrencyID,@ConversionRate,getdate()) " _
                                      & " Select 99"
        ElseIf updateAction = "delete" Then
            ' Adds customer and supplier accounts on the currency; for example 2 in sl_acc and 1
            ' in pl_acc give @Count 3, so the batch selects 49 and returns before the Delete runs.
            sQuery = " Declare @Count int" _
                                     & " set @Count=isnull((Select count(AccountID) from sl_acc where CurrencyID=@CurrencyID),0) " _
                                     & " Set @Count=@Count+isnull((Select count(AccountID) from pl_acc where CurrencyID=@CurrencyID),0) " _
                                     & " if (@Count>0) Begin Select 49 return End " _
                                     & " Delete cmp_cur where CurrencyID=@CurrencyID " _
                                     & " Select 99"

        End If

        ' The preset 99 is always replaced, either by the batch's Select or by 0 in the Catch; if
        ' updateAction is neither value, sQuery stays empty, ExecuteScalar throws, and 0 is
        ' returned.
        affectedrows = 99
        Dim objSqlConnection As New SqlConnection(My.Settings.connectionString)

        Dim objSqlCommand As New SqlCommand(sQuery, objSqlConnection)
        ' All three parameters are added for both actions; the delete batch refers only to
        ' @CurrencyID, and SQL Server accepts the extra declared parameters.
        objSqlCommand.Parameters.Add("@CurrencyID", SqlDbType.Int, 50).Value = CurrencyID
        objSqlCommand.Parameters.Add("@CurrencySymbol", SqlDbType.NVarChar, 50).Value = CurSym
        objSqlCommand.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = ConversionRate

        objSqlCommand.CommandType = CommandType.Text

        Try
            objSqlConnection.Open()
            affectedrows = Convert.ToInt32(objSqlCommand.ExecuteScalar())

        Catch ex As Exception
            affectedrows = 0
            ErrorLog.WriteMsg("curDB , Error 6", ex, False)
        Finally
            If Not objSqlConnection Is Nothing Then
                objSqlConnection.Close()
            End If
        End Try

        Return affectedrows
    End Function
    ''' <summary>
    ''' Totals, per non-base currency, the unrealised gain or loss on open sales and purchase
    ''' transactions, valuing each Remaining amount at its transaction rate against the currency's
    ''' current rate.
    ''' </summary>
    Public Shared Function ForeignAgeingInvoicesGainLoss(ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim retDataSet As New DataSet()
        ' Step one seeds @temp with one row per non-base currency and its current rate. Step two
        ' adds rows holding the sales totals, and step three adds rows holding the purchase totals
        ' with the sign flipped. The final Select sums these rows per currency. For example,
        ' Remaining 100 at transaction rate 1.2 with current rate 1.5 gives (120-150)/1.5 = -20 on
        ' sales and +20 on purchases. The purchase step also joins the rows added by the sales
        ' step, but their ConversionRate is NULL, so their terms are NULL and SUM skips them. A
        ' currency with no open items keeps its seeded row and shows 0 and 0.
        Dim sQuery As String = " Declare @temp table (SalesGainLoss decimal(19,2), PurchaseGainLoss decimal(19,2), CurrencyID int,ConversionRate decimal(19,5))" & vbCrLf _
                             & " insert @temp(CurrencyID,ConversionRate) " & vbCrLf _
                             & " Select CurrencyID,ConversionRate from cmp_cur where BaseCurrency =0 " & vbCrLf _
                             & " insert @temp(SalesGainLoss,CurrencyID) " & vbCrLf _
                             & " Select sum((sl.Remaining*sl.ConversionRate-sl.Remaining*c.ConversionRate)/c.ConversionRate),c.CurrencyID " & vbCrLf _
                             & " from @temp c " & vbCrLf _
                             & " join sj_jr_trn sl on c.CurrencyID=sl.CurrencyID " & vbCrLf _
                             & " where sl.Remaining>0.01  " & vbCrLf _
                             & " Group by c.CurrencyID " & vbCrLf _
                             & " insert @temp(PurchaseGainLoss,CurrencyID) " & vbCrLf _
                             & " Select sum(-(sl.Remaining*sl.ConversionRate-sl.Remaining*c.ConversionRate)/c.ConversionRate),c.CurrencyID " & vbCrLf _
                             & " from @temp c " & vbCrLf _
                             & " join pj_jr_trn sl on sl.Remaining>0.01 and c.CurrencyID=sl.CurrencyID " & vbCrLf _
                             & " Group by c.CurrencyID " & vbCrLf _
                             & " Select cur.Currency,cur.CurrencySymbol,isnull(sum(t.PurchaseGainLoss),0) as PurchaseGainLoss,isnull(sum(t.SalesGainLoss),0) as SalesGainLoss " & vbCrLf _
                             & " from @temp t " & vbCrLf _
                             & " join cmp_cur cur on t.CurrencyID=cur.CurrencyID " & vbCrLf _
                             & " Group by cur.Currency,cur.CurrencySymbol "

        Dim objSqlConnection As New SqlConnection(My.Settings.connectionString)

        ' Create a new data adapter based on the specified query.
        Dim dscmd As New SqlDataAdapter(sQuery, objSqlConnection)
        Try
            ' Fill the dataset.
            dscmd.Fill(retDataSet)

        Catch ex As Exception
            ErrorLog.WriteMsg("curDB , Error 7", ex, False)

        Finally
            If Not objSqlConnection Is Nothing Then
                objSqlConnection.Close()
            End If
        End Try
        Return retDataSet
    End Function
    ''' <summary>
    ''' Lists each open transaction (Remaining over 0.01) in a non-base currency with its own gain
    ''' or loss, using the formula from ForeignAgeingInvoicesGainLoss. Ledger 3 reads sales, and
    ''' Ledger 2 reads purchases with the sign negated.
    ''' </summary>
    Public Shared Function ForeignUnRealisedReport(ByVal Ledger As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim sQuery As String = ""
        If Ledger = 3 Then
            ' The left join keeps transactions whose account row is missing, labelling them with
            ' dbo.str_label_gen('NF') plus the account number in brackets.
            sQuery = " Select gl.DateRaised as [Date],gl.InvoiceNo,isnull(cu.AccountName,dbo.str_label_gen('NF'))+' ('+convert(varchar(50),gl.AccountID)+') ' as [Account],gl.Net+gl.Tax+gl.Shipping as Total,gl.Remaining,(gl.Remaining*gl.ConversionRate-gl.Remaining*c.ConversionRate)/c.ConversionRate as GainLoss,gl.AccountID as AccountNo,gl.TransactionID " & vbCrLf _
                   & " from " & getJrnTable(Ledger) & " gl " & vbCrLf _
                   & " join cmp_cur c on gl.CurrencyID=c.CurrencyID " & vbCrLf _
                   & " left join " & getLedgerTable(Ledger) & " cu on gl.AccountID=cu.AccountID " & vbCrLf _
                   & " where gl.Remaining>0.01 and c.BaseCurrency=0 " & vbCrLf _
                   & " order by gl.DateRaised"
        ElseIf Ledger = 2 Then
            sQuery = " Select gl.DateRaised as [Date],gl.InvoiceNo,isnull(cu.AccountName,dbo.str_label_gen('NF'))+' ('+convert(varchar(50),gl.AccountID)+') ' as [Account],gl.Net+gl.Tax+gl.Shipping as Total,gl.Remaining,-(gl.Remaining*gl.ConversionRate-gl.Remaining*c.ConversionRate)/c.ConversionRate as GainLoss,gl.AccountID as AccountNo,gl.TransactionID " & vbCrLf _
                   & " from " & getJrnTable(Ledger) & " gl " & vbCrLf _
                   & " join cmp_cur c on gl.CurrencyID=c.CurrencyID " & vbCrLf _
                   & " left join " & getLedgerTable(Ledger) & " cu on gl.AccountID=cu.AccountID " & vbCrLf _
                   & " where gl.Remaining>0.01 and c.BaseCurrency=0 " & vbCrLf _
                   & " order by gl.DateRaised"
        End If

        ' For any Ledger other than 2 or 3, sQuery stays empty, Fill throws, and the error is
        ' logged and an empty DataSet returned.
        Dim retDataSet As New DataSet()
        Dim objSqlConnection As New SqlConnection(My.Settings.connectionString)

        ' Create a new data adapter based on the specified query.
        Dim dscmd As New SqlDataAdapter(sQuery, objSqlConnection)
        Try
            ' Fill the dataset.
            dscmd.Fill(retDataSet)

        Catch ex As Exception
            ErrorLog.WriteMsg("curDB , Error 8", ex, False)

        Finally
            If Not objSqlConnection Is Nothing Then
                objSqlConnection.Close()
            End If
        End Try
        Return retDataSet
    End Function
    ''' <summary>
    ''' Maps a ledger number to its journal table name, with a leading space for concatenation into
    ''' SQL; any other value yields "fail", which makes the calling query error out.
    ''' </summary>
    Private Shared Function getJrnTable(ByVal sourceID As Integer) As String
        Dim retString As String = "fail"

        If sourceID = 2 Then retString = " pj_jr_trn" Else If sourceID = 3 Then retString = " sj_jr_trn"

        Return retString
    End Function
    ''' <summary>
    ''' Same mapping as getJrnTable, but to the account tables; any value other than 2 or 3 likewise
    ''' yields "fail".
    ''' </summary>
    Private Shared Function getLedgerTable(ByVal sourceID As Integer) As String
        Dim retString As String = "fail"

        If sourceID = 2 Then retString = " pl_acc" Else If sourceID = 3 Then retString = " sl_acc"

        Return retString
    End Function

    ''' <summary>
    ''' Returns the rate history written by CurrencyUpdate's update action for one currency, newest
    ''' first.
    ''' </summary>
    Public Shared Function CurrencyUpdatesLog(ByVal CurrencyID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim sQuery As String = "Select ConversionRate,DateRaised as UpdatedOn from cmp_cur_lg where CurrencyID=@CurrencyID order by DateRaised Desc"
        Dim retDataSet As New DataSet()
        Dim objSqlConnection As New SqlConnection(My.Settings.connectionString)
        ' Create a new data adapter based on the specified query.
        Dim dscmd As New SqlDataAdapter
        Dim objSqlCommand As New SqlCommand(sQuery, objSqlConnection)
        objSqlCommand.Parameters.Add("@CurrencyID", SqlDbType.Int, 50).Value = CurrencyID

        objSqlCommand.CommandType = CommandType.Text
        Try
            ' Fill opens and closes the connection given to the SelectCommand.
            dscmd.SelectCommand = objSqlCommand
            dscmd.Fill(retDataSet)

        Catch ex As Exception
            ErrorLog.WriteMsg("curDB , Error 8", ex, False)

        Finally
            If Not objSqlConnection Is Nothing Then
                objSqlConnection.Close()
            End If
        End Try
        Return retDataSet
    End Function


    ''' <summary>
    ''' Returns two tables: Tables(0) holds the accounts of ledger SourceID (2 or 3) on the
    ''' currency, ordered by AccountID, and Tables(1) holds that currency's own row.
    ''' </summary>
    Public Shared Function getForeignCurrencyAccountList(ByVal SourceID As Integer, ByVal CurrencyID As Integer) As DataSet
        ' Both statements share the single @CurrencyID parameter, and the semicolon separates them
        ' into two result sets for Fill.
        Dim sQuery As String = "Select c.AccountID as AccountNo,c.AccountName,c.Balance as BalanceValue,c.BBalance as GLBalanceValue " & _
                         " from " & getLedgerTable(SourceID) & " c " & vbCrLf & _
                                 " where c.CurrencyID=@CurrencyID " & vbCrLf & _
                        " Order by c.AccountID ; " & vbCrLf _
                    & " Select RegionName,Currency, CurrencySymbol, LastUpdated, ConversionRate " & vbCrLf _
                         & " from cmp_cur where CurrencyID=@CurrencyID "
        Dim retDataSet As New DataSet()
        Dim objSqlConnection As New SqlConnection(My.Settings.connectionString)
        ' Create a new data adapter based on the specified query.
        Dim dscmd As New SqlDataAdapter
        Dim objSqlCommand As New SqlCommand(sQuery, objSqlConnection)
        objSqlCommand.Parameters.Add("@CurrencyID", SqlDbType.Int, 50).Value = CurrencyID

        objSqlCommand.CommandType = CommandType.Text
        Try
            dscmd.SelectCommand = objSqlCommand
            dscmd.Fill(retDataSet)

        Catch ex As Exception
            ErrorLog.WriteMsg("curDB , Error 9", ex, False)

        Finally
            If Not objSqlConnection Is Nothing Then
                objSqlConnection.Close()
            End If
        End Try
        Return retDataSet
    End Function
End Class
