' Reads and writes the sales-order side of the database through ADO.NET. It covers report and
' chart queries, order-line and quotation maintenance, prepaid payments, contact logs, special
' discounts and vouchers. Every method is Shared and opens its own SqlConnection from
' My.Settings.connectionString. The only state shared between calls is the pair of Shared interval
' fields: loadSalesTrends sets them, and the private chart builders read them afterwards. Command
' text is either a stored procedure name or a T-SQL batch built by a private helper, and caller
' values are bound as parameters. Most failures are caught, logged through ErrorLog.WriteMsg with
' a numbered tag, and returned to the caller as an empty table or a status number.
Imports System.Data
Imports System.Data.SqlClient
Imports gartara
''' <summary>
''' Most writers follow one result convention. They start from 99, drop to 0 (or an enumWRes code)
''' when their Catch runs, and inserts return the new identity instead. Readers return whatever the
''' adapter filled, which after an error is an empty table or DataSet. Many methods accept UserID
''' and userS, but only a few use them. AutoPayUnpostedPayments validates them, and InsertWO and
''' IssueUnreservedStock store UserID with the rows they write.
''' </summary>
Public Class oeDB
    ''' <summary>
    ''' Holds "7Day" or "6Month" once loadSalesTrends has run. The sqlGraph builders hand it to
    ''' GraphTableSelect to pick the bucket-seeding script, so it must be set before any builder is
    ''' called.
    ''' </summary>
    Private Shared graphInterval As String = ""
    ''' <summary>
    ''' Select-list fragment for the first chart column, aliased [Day] in week mode and [Month] in
    ''' month mode. The builders splice it verbatim into their final Select, in front of the [Date]
    ''' column.
    ''' </summary>
    Private Shared StringIntervalName As String = ""

    Shared Function oeAttributes(ByVal CountAssociations As Boolean) As DataSet
        Dim tbl As New DataSet
        ' The adapter opens this connection for Fill and closes it again because it starts closed.
        ' The Close in Finally covers the error path.
        Dim cnSQL As New SqlConnection(My.Settings.connectionString)
        Dim dataAdapter As New SqlDataAdapter
        Dim commandSql As New SqlCommand("oe_attributes_load", cnSQL)
        ' Size is ignored for fixed-length types such as Bit; only the type and value reach the
        ' server.
        commandSql.Parameters.Add("@Count", SqlDbType.Bit, 50).Value = CountAssociations
        commandSql.CommandType = CommandType.StoredProcedure
        dataAdapter.SelectCommand = commandSql
        Try
            dataAdapter.Fill(tbl)
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 1 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSQL IsNot Nothing Then
                cnSQL.Close()
            End If
        End Try
        Return tbl
    End Function

    ''' <summary>
    ''' Lists oe_pos_trn payment rows with their customer label, ordered by DateRaised. A trnTypeID
    ''' of -1 selects all payment types through getSQLPrePaidAll. A positive trnTypeID restricts the
    ''' rows to that type through getSQLPrePaidFilter. NotPosted chooses between a date-range filter
    ''' and an unposted-only filter inside those helpers.
    ''' </summary>
    Shared Function loadPrePaidTrnReport(ByVal fromDate As Date, ByVal tillDate As Date, ByVal trnTypeID As Integer, ByVal NotPosted As Boolean, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim dsql As String = ""

        ' A trnTypeID of 0, or one below -1, matches neither branch and leaves dsql empty. Fill
        ' then fails, the error is logged, and an empty DataSet is returned.
        If trnTypeID = -1 Then
            dsql = getSQLPrePaidAll(NotPosted)
        ElseIf trnTypeID > 0 Then
            dsql = getSQLPrePaidFilter(NotPosted)
        End If

        Dim jrDataSet As New DataSet
        Dim cnSQL As New SqlConnection(My.Settings.connectionString)
        Dim JRDataAdapter As New SqlDataAdapter
        Dim jrCommand As New SqlCommand(dsql, cnSQL)
        jrCommand.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        jrCommand.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        jrCommand.Parameters.Add("@trnTypeID", SqlDbType.Int, 50).Value = trnTypeID
        ' @Posted carries NotPosted itself. The helpers only reference it when NotPosted is False,
        ' so the comparison is always against 0 and keeps the unposted rows.
        jrCommand.Parameters.Add("@Posted", SqlDbType.Bit, 50).Value = NotPosted
        jrCommand.CommandType = CommandType.Text
        JRDataAdapter.SelectCommand = jrCommand
        Try
            JRDataAdapter.Fill(jrDataSet)
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 2 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSQL IsNot Nothing Then
                cnSQL.Close()
            End If
        End Try
        Return jrDataSet
    End Function

    Private Shared Function getSQLPrePaidAll(ByVal NotPosted As Boolean) As String
        Dim strSQLString As String
        Dim filterstr As String = " where p.DateRaised between @fromDate and @tillDate "
        If Not NotPosted Then filterstr = " where p.Posted=@Posted "

        ' Both joins are left joins, so a payment with an unknown account or type still appears.
        ' PayMethod is the gl_trn_types Code, or the 'NF' label when the type is missing.
        strSQLString = " Select p.DateRaised as [Date],p.JournalNo as Jr,p.SalesRef as [SalesRef],isnull(sl.AccountName,dbo.str_label_gen('NF'))+' ('+convert(nvarchar(50),p.AccountID)+')' as Customer,isnull(tr.Code,dbo.str_label_gen('NF')) as PayMethod,p.Paid as Paid,p.Posted,p.ConversionRate,p.AccountID as AccountNo,p.TransactionID,p.TrnTypeID  from oe_pos_trn p  left join sl_acc sl on p.AccountID=sl.AccountID  left join gl_trn_types tr on p.TrnTypeID=tr.CodeID " + filterstr + " order by p.DateRaised"

        Return strSQLString
    End Function
    ''' <summary>
    ''' Same shape and filters as getSQLPrePaidAll, plus a TrnTypeID match. It has no join to
    ''' gl_trn_types, so this result has no PayMethod column, and callers that bind columns by name
    ''' see one column fewer.
    ''' </summary>
    Private Shared Function getSQLPrePaidFilter(ByVal NotPosted As Boolean) As String
        Dim strSQLString As String
        Dim filterstr As String = " where p.DateRaised between @fromDate and @tillDate  and p.TrnTypeID=@TrnTypeID "
        If Not NotPosted Then filterstr = " where p.Posted=@Posted  and p.TrnTypeID=@TrnTypeID "
        strSQLString = "  Select p.DateRaised as [Date],p.JournalNo as Jr,p.SalesRef as [SalesRef],isnull(sl.AccountName,dbo.str_label_gen('NF')) +' ('+convert(nvarchar(50),p.AccountID)+')' as Customer,p.Paid as Paid,p.Posted,p.ConversionRate,p.AccountID as AccountNo,p.TransactionID,p.TrnTypeID  from oe_pos_trn p  left join sl_acc sl on p.AccountID=sl.AccountID " + filterstr + " order by p.DateRaised"
        Return strSQLString
    End Function

    ''' <summary>
    ''' Posts every unposted oe_pos_trn payment whose type carries a bank account
    ''' (gl_trn_types.AccountID above 0) to the ledger through one TransactionsDB transaction. The
    ''' steps must run in this order: load the rows, find the default debtors account, check there
    ''' is work, validate the user, start the transaction, get a customer-payment journal header,
    ''' then transfer. Each early stop returns an enumWRes code. A failed commit returns
    ''' JournalPostFailure. Success returns the journal header id negated, and an exception returns
    ''' 0.
    ''' </summary>
    Shared Function AutoPayUnpostedPayments(ByVal Reference As String, ByVal trnTypeID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
        ' 99 is the neutral value. A transfer result of 99 or more counts as success and falls
        ' through to the commit.
        Dim LastJrNo As Integer = 99
        ' @posted is declared inside the batch rather than bound, so this command carries no
        ' parameters. The inner join drops payments whose type is unknown or has no bank account.
        Dim strSQLString As String = "Declare @posted bit=0  Select p.DateRaised as [Date],p.JournalNo as Jr,p.SalesRef as [SalesRef],p.Paid as Paid,p.Posted,p.ConversionRate,p.AccountID as AccountID,p.TransactionID,p.TrnTypeID,isnull(tr.AccountID,0) as BankAccountID  from oe_pos_trn p  join gl_trn_types tr on p.TrnTypeID=tr.CodeID and tr.AccountID>0  where  Posted=@posted  order by p.DateRaised "
        Dim jrDataTable As New DataTable
        Dim cnSQL As New SqlConnection(My.Settings.connectionString)
        Dim JRDataAdapter As New SqlDataAdapter
        Dim jrCommand As New SqlCommand(strSQLString, cnSQL)
        jrCommand.CommandType = CommandType.Text
        JRDataAdapter.SelectCommand = jrCommand
        Try
            JRDataAdapter.Fill(jrDataTable)
            ' The debtors check comes before the row-count check. With no default debtors account,
            ' the caller sees NoDebtorAccount even when there is nothing to post.
            Dim DebtorAccount As Integer = GLAccDB.getDefaultAccountDebtors()
            If DebtorAccount = 0 Then Return enumWRes.NoDebtorAccount  'set debtors account
            If jrDataTable.Rows.Count = 0 Then Return enumWRes.NoUnPaidBankPayments
            Dim tmpDB As New TransactionsDB
            If Not tmpDB.ValidateUser(UserID, userS) Then Return enumWRes.InvalidUserCredentials
            tmpDB.setTransaction()
            Dim jrHDRID As Integer = tmpDB.getJournalReference(Enum2.glJournalCategories.CustomerPayments(), DebtorAccount, Reference, trnTypeID)
            If jrHDRID = 0 Then Return enumWRes.JrReferenceNotFound
            LastJrNo = tmpDB.TransferCashPaymentsToLedgerAuto(jrDataTable, DebtorAccount, jrHDRID, Reference)
            ' A transfer result from 0 to 98 goes back as it is, without calling
            ' commitTransaction. A result of 99 goes on to commit, and if that succeeds, jrHDRID
            ' 57 is returned as -57. Callers can therefore tell a header id from a status code by
            ' its sign.
            If (LastJrNo >= 0 And LastJrNo < 99) Then
                Return LastJrNo
            ElseIf Not tmpDB.commitTransaction() Then
                Return enumWRes.JournalPostFailure
            End If
            Return 0 - jrHDRID
        Catch ex As Exception
            ' Any exception, including one raised inside TransactionsDB, yields 0. The Return
            ' statements in the Try still pass through Finally, so the connection is closed on
            ' every path.
            LastJrNo = 0
            Dim strMessage As String = "oeDB , Error 2-1 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSQL IsNot Nothing Then cnSQL.Close()
        End Try
        Return LastJrNo
    End Function

    ''' <summary>
    ''' Deletes one prepaid payment row, but only while its Posted flag is 0, so a posted record is
    ''' left alone. The affected-row count is not read. The method returns 99 whether or not a row
    ''' matched, and 0 only when the command throws.
    ''' </summary>
    Shared Function DeletePrepaidRecordBeforePosting(ByVal TransactionID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim HDRID As Integer = 99
        Dim strSQLString As String = "Delete oe_pos_trn where TransactionID=@TransactionID and Posted=0"
        Dim cnSQL As New SqlConnection(My.Settings.connectionString)
        Dim jrCommand As New SqlCommand(strSQLString, cnSQL)
        jrCommand.Parameters.Add("TransactionID", SqlDbType.Int, 50).Value = TransactionID
        jrCommand.CommandType = CommandType.Text
        Try

            ' ExecuteNonQuery needs an open connection, unlike the adapter calls elsewhere, so
            ' Open is called explicitly inside the Try.
            cnSQL.Open()
            jrCommand.ExecuteNonQuery()

        Catch ex As Exception
            HDRID = 0
            Dim strMessage As String = "oeDB , Error 2.5 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSQL IsNot Nothing Then cnSQL.Close()
        End Try
        Return HDRID
    End Function


    ''' <summary>
    ''' Returns the cu_crm contact notes for one account, newest first. RecordID is included so a
    ''' row can be handed back to ContactLogUpdate.
    ''' </summary>
    Shared Function loadContactLog(ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim tblContact As New DataTable("nodata")
        Dim cnSQL As New SqlConnection(My.Settings.connectionString)
        Dim ContactLogDataAdapter As New SqlDataAdapter
        Dim strSQLString As String = " Select cu.RecordID,cu.DateRaised as [Date], cu.Description,cu.Contact  from cu_crm cu  where cu.AccountID=@AccountID order by cu.DateRaised desc"
        Dim ContactLogCommand As New SqlCommand(strSQLString, cnSQL)
        ContactLogCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        ContactLogCommand.CommandType = CommandType.Text
        ContactLogDataAdapter.SelectCommand = ContactLogCommand
        Try
            ContactLogDataAdapter.Fill(tblContact)
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 3 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSQL IsNot Nothing Then
                cnSQL.Close()
            End If
        End Try
        Return tblContact
    End Function

    ''' <summary>
    ''' Applies one contact-log change chosen by updateAction: delete, update_date (DateRaised
    ''' becomes the server's current time), update (description and contact), or insert. All four
    ''' parameters are bound every time; each statement uses the ones it names, and SQL Server
    ''' ignores the rest. Insert returns the new RecordID, the other actions return 99, and an
    ''' exception returns 0.
    ''' </summary>
    Shared Function ContactLogUpdate(ByVal TransactionID As Long, ByVal AccountID As Integer, ByVal Description As String, ByVal Contact As String, ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Long

        Dim affecteRowCount As Long = 99
        Dim tblPayments As New DataTable("nodata")
        Dim cnSQL As New SqlConnection(My.Settings.connectionString)

        ' Placeholder for an unrecognised updateAction. It is not valid T-SQL, so execution fails,
        ' is logged, and the method returns 0.
        Dim strSQLString As String = " @"
        If updateAction = "delete" Then
            strSQLString = " Delete cu_crm where RecordID=@RecordID "
        ElseIf updateAction = "update_date" Then
            strSQLString = "Update cu_crm set DateRaised =getdate() where RecordID=@RecordID "
        ElseIf updateAction = "update" Then
            strSQLString = "Update cu_crm set Description=@Description, Contact=@Contact where RecordID=@RecordID "
        ElseIf updateAction = "insert" Then
            strSQLString = " insert cu_crm(AccountID,Description,Contact,DateRaised)  values(@AccountID,@Description,@Contact,getdate())  Select SCOPE_IDENTITY()"
        End If

        Dim ContactLogCommand As New SqlCommand(strSQLString, cnSQL)
        ' TransactionID is a Long but is bound as Int, so its value has to fit in 32 bits when the
        ' command runs.
        ContactLogCommand.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = TransactionID
        ContactLogCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        ContactLogCommand.Parameters.Add("@Description", SqlDbType.NVarChar, 250).Value = Description
        ContactLogCommand.Parameters.Add("@Contact", SqlDbType.NVarChar, 50).Value = Contact
        ContactLogCommand.CommandType = CommandType.Text

        ' Open sits before the Try, so a connection failure reaches the caller as an exception
        ' instead of a 0 result.
        cnSQL.Open()

        Try
            If updateAction = "insert" Then
                ' SCOPE_IDENTITY comes back as a decimal, and Convert.ToInt32 narrows it to the
                ' new RecordID.
                affecteRowCount = Convert.ToInt32(ContactLogCommand.ExecuteScalar())
            Else
                ContactLogCommand.ExecuteNonQuery()
            End If
        Catch ex As Exception
            affecteRowCount = 0
            Dim strMessage As String = "oeDB , Error 4 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSQL IsNot Nothing Then
                cnSQL.Close()
            End If
        End Try
        Return affecteRowCount
    End Function

    ''' <summary>
    ''' Returns chart rows for one report named by rpt: order_entry, quotations,
    ''' quotations_prospective_converted, quotations_current_converted, sale_prices or
    ''' shipping_value. isWeek picks seven daily buckets or six monthly ones. The choice is written
    ''' to the Shared graphInterval and StringIntervalName fields, which the sqlGraph builders read,
    ''' so the fields are set before any builder runs. An unrecognised rpt leaves the SQL empty, and
    ''' the table comes back empty after a logged error.
    ''' </summary>
    Shared Function loadSalesTrends(ByVal OptionalItemNo As String, ByVal fromDate As Date, ByVal tillDate As Date, ByVal AccountID As Integer, ByVal isWeek As Boolean, ByVal rpt As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim strSQLString As String = ""
        Dim ItemNoFilter1 As String = ""
        Dim ItemNoFilter2 As String = ""
        Dim accFilter As String = ""
        Dim conRate As String = ""
        Dim tblSALES As New DataTable("nodata")
        Dim intIsWeek As Integer = 0
        If isWeek Then
            ' MinimumCapacity only pre-sizes storage for the expected seven or six rows; it adds
            ' no rows.
            tblSALES.MinimumCapacity = 7
            intIsWeek = 1
            graphInterval = "7Day"
            StringIntervalName = " dbo.str_datefromparts_wkDay(yr,Mth,MthDay) as [Day]"
        Else
            tblSALES.MinimumCapacity = 6
            graphInterval = "6Month"
            StringIntervalName = "  dbo.str_mthname_abrv(Mth) as [Month]"
        End If
        ' Item and account filters apply only to the three reports built from order lines; the
        ' quotation charts ignore OptionalItemNo and AccountID. With one account chosen, conRate
        ' makes each value sum multiply by that line's own ConversionRate. Across all accounts,
        ' the stored amounts are summed unconverted.
        If rpt = "order_entry" Then
            If OptionalItemNo <> "" Then ItemNoFilter1 = " and c.ItemNumber=@ItemNumber "
            If AccountID > 0 Then
                accFilter = " and c.AccountID=@AccountID "
                conRate = "c.ConversionRate* "
            End If
            strSQLString = sqlGraphOrderEntry(ItemNoFilter1, accFilter, conRate)
        ElseIf rpt = "quotations" Then
            strSQLString = sqlGraphQuotations()
        ElseIf rpt = "quotations_prospective_converted" Then
            strSQLString = sqlGraphQuotationsConverted(Enum1.QuotationSourceID.Prospective)
        ElseIf rpt = "quotations_current_converted" Then
            strSQLString = sqlGraphQuotationsConverted(Enum1.QuotationSourceID.CurrentCATID)
        ElseIf rpt = "sale_prices" Then
            If OptionalItemNo <> "" Then ItemNoFilter1 = " and c.ItemNumber=@ItemNumber "
            If AccountID > 0 Then
                accFilter = " and c.AccountID=@AccountID "
                conRate = "c.ConversionRate* "
            End If
            strSQLString = sqlGraphSalesPrices(ItemNoFilter1, accFilter, conRate)
        ElseIf rpt = "shipping_value" Then
            If OptionalItemNo <> "" Then ItemNoFilter1 = " and c.ItemNumber=@ItemNumber "
            If AccountID > 0 Then
                accFilter = " and c.AccountID=@AccountID "
                conRate = "c.ConversionRate* "
            End If
            strSQLString = sqlGraphShipmentsValue(ItemNoFilter1, accFilter, conRate)
        End If

        Dim cnSQL As New SqlConnection(My.Settings.connectionString)
        Dim tblSOAdataAdapter As New SqlDataAdapter
        Dim tblSqlCommand As New SqlCommand(strSQLString, cnSQL)
        ' Every parameter is bound whatever the report. Each batch references only @fromDate,
        ' @tillDate, @isWeek and whichever filters were spliced in, and SQL Server ignores the
        ' unused ones.
        tblSqlCommand.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = OptionalItemNo
        tblSqlCommand.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        tblSqlCommand.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        tblSqlCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        tblSqlCommand.Parameters.Add("@IsWeek", SqlDbType.TinyInt, 50).Value = intIsWeek
        tblSqlCommand.CommandType = CommandType.Text
        tblSOAdataAdapter.SelectCommand = tblSqlCommand
        Try
            tblSOAdataAdapter.Fill(tblSALES)
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 5 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSQL IsNot Nothing Then
                cnSQL.Close()
            End If
        End Try
        Return tblSALES
    End Function

    Private Shared Function sqlGraphOrderEntry(ByVal sqlItemNoFilter As String, ByVal sqlAccountID As String, ByVal sqlConversionRate As String) As String

        ' A line's value is quantity times UnitPrice times one minus the discount: 4 units at 25
        ' with 0.1 give 90. In week mode the key keeps the day of the month; in month mode the day
        ' is forced to 1, so every line of a month lands on the seeded (Yr, Mth, 1) row. Lines
        ' inside the date range but outside the seeded buckets still appear as extra rows. vbTab
        ' only separates statements as whitespace.
        Dim sqlOrderEntry As String = GraphTableSelect(graphInterval, "Outstanding decimal(19,2),OutstandingQty int, Shipped decimal(19,2),ShippedQty int") & _
            " insert @temp(Yr,Mth,MthDay,Shipped,ShippedQty)  Select datepart(yy,c.DateRaised),datepart(m,c.DateRaised)," & _
            "case when @isWeek=1 then  datepart(d,c.DateRaised) else 1 end ,sum(" & sqlConversionRate & "c.Disp*c.UnitPrice*(1-c.LineDiscount))," & _
            "sum(c.Disp)   from ar_oe_lns c   where c.DateRaised   between @fromDate and @tillDate " & sqlItemNoFilter & sqlAccountID & _
            " Group by datepart(yy,c.DateRaised),datepart(m,c.DateRaised), case when @isWeek=1 then datepart(d,c.DateRaised) else 1 end " & _
            vbTab & " insert @temp(Yr,Mth,MthDay,Outstanding,OutstandingQty)  Select datepart(yy,c.DateRaised),datepart(m,c.DateRaised),case when @isWeek=1 then " & _
            " datepart(d,c.DateRaised) else 1 end ,sum(" & sqlConversionRate & "c.OrderQty*c.UnitPrice*(1-c.ItemDiscount)),sum(c.OrderQty)   " & _
            "from oe_lns c   where c.DateRaised   between @fromDate and @tillDate " & sqlItemNoFilter & sqlAccountID & _
            " Group by datepart(yy,c.DateRaised),datepart(m,c.DateRaised), case when @isWeek=1 then datepart(d,c.DateRaised) " & _
            "else 1 end " & vbTab & " Select  " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],sum(isnull(Outstanding,0)+isnull(Shipped,0)) as " & _
            "[Total],sum(isnull(Shipped,0)) as [Shipped],sum(isnull(OutstandingQty,0)+isnull(ShippedQty,0)) as [TotalQuantity]," & _
            "isnull(sum(Shipped),0) as Shipped,isnull(sum(ShippedQty),0) as ShippedQuantity" & vbTab & " from @temp" & vbTab & " Group by Yr,Mth,MthDay  Order By Yr,Mth,MthDay"
        Return sqlOrderEntry

    End Function

    ''' <summary>
    ''' Builds the shipment chart from ar_oe_lns, bucketed by DispDate. Total sums the value of
    ''' every dispatched line, and Invoiced sums only lines with StatusID 21. Quantity sums Disp and
    ''' Lines counts rows. The final Select wraps each sum in isnull, so seeded buckets without
    ''' lines show zeros.
    ''' </summary>
    Private Shared Function sqlGraphShipmentsValue(ByVal sqlItemNoFilter As String, ByVal sqlAccountID As String, ByVal sqlConversionRate As String) As String
        Dim sqlGraphShipmentValue As String = GraphTableSelect(graphInterval, "Invoiced decimal(19,2),Total decimal(19,2),Quantity int, Lines int") & _
        " Declare @StatusID tinyint=21  insert @temp(Yr,Mth,MthDay,Invoiced,Total,Quantity,Lines)  Select datepart(yy,c.DispDate),datepart(m,c.DispDate)," & _
        "case when @isWeek=1 then  datepart(d,c.DispDate) else 1 end , sum(case when c.StatusID=@StatusID then " & _
        sqlConversionRate & "c.Disp*c.UnitPrice*(1-c.LineDiscount) else 0 end),sum(" & sqlConversionRate & "c.Disp*c.UnitPrice*(1-c.LineDiscount))," & _
        "sum(Disp),Count(TransactionID)   from ar_oe_lns c   where c.DispDate  between @fromDate and @tillDate " & sqlItemNoFilter & _
        sqlAccountID & " Group by datepart(yy,c.DispDate),datepart(m,c.DispDate), case when @isWeek=1 then datepart(d,c.DispDate) else 1 end " & vbTab & _
        " Select  " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(sum(Invoiced),0) as Invoiced,isnull(sum(Total),0) " & _
        "as Total,isnull(sum(Quantity),0) as Quantity,isnull(Sum(Lines),0) as Lines" & vbTab & " from @temp" & vbTab & " Group by Yr,Mth,MthDay  Order By Yr,Mth,MthDay"

        Return sqlGraphShipmentValue
    End Function

    ''' <summary>
    ''' Builds the sale-price chart from dispatched lines. Each bucket gets total quantity, a
    ''' quantity-weighted average price (value sum divided by dbo.fnc_int_isZero of the quantity
    ''' sum), and the highest and lowest discounted unit price.
    ''' </summary>
    Private Shared Function sqlGraphSalesPrices(ByVal sqlItemNoFilter As String, ByVal sqlAccountID As String, ByVal sqlConversionRate As String) As String
        ' Example: 2 units at 10 and 3 at 15, undiscounted, give (20 + 45) / 5 = 13 as the
        ' average, with max 15 and min 10. The final Select's Avg, Min and Max see one data row
        ' per bucket plus a seeded row whose NULLs they skip, so they return those values, or 0
        ' for an empty bucket.
        Dim sqlGraphSalesPrice As String = GraphTableSelect(graphInterval, "Qty int, UnitPrice decimal(19,2),MaxPrice decimal(19,2),MinPrice decimal(19,2)") & _
                " insert @temp(Yr,Mth,MthDay,Qty,UnitPrice,MaxPrice,MinPrice)  Select datepart(yy,c.DispDate),datepart(m,c.DispDate),case when @isWeek=1 then " & _
                " datepart(d,c.DispDate) else 1 end ,sum(c.Disp),sum(" & sqlConversionRate & "c.Disp*c.UnitPrice*(1-c.LineDiscount))/dbo.fnc_int_isZero(SUM(c.Disp)),MAX(" & _
                sqlConversionRate & "c.UnitPrice*(1-c.LineDiscount)) ,MIN(" & sqlConversionRate & "c.UnitPrice*(1-c.LineDiscount))   from ar_oe_lns c   where c.DispDate  " & _
                "between @fromDate and @tillDate " & sqlItemNoFilter & sqlAccountID & " Group by datepart(yy,c.DispDate),datepart(m,c.DispDate), " & _
                "case when @isWeek=1 then datepart(d,c.DispDate) else 1 end " & vbTab & " Select  " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(sum(Qty),0) " & _
                "as Quantity,isnull(Min(MinPrice),0) as MinPrice,isnull(Avg(UnitPrice),0) as AvgPrice,isnull(Max(MaxPrice),0) as MaxPrice" & vbTab & " " & _
                "from @temp" & vbTab & " Group by Yr,Mth,MthDay  Order By Yr,Mth,MthDay"
        Return sqlGraphSalesPrice
    End Function
    ''' <summary>
    ''' Builds the quotation chart from oe_quo, bucketed by DateRaised. SourceID 2 values go to
    ''' Prospective, SourceID 1 values to Current, and CombinedValue adds the two. Only the date
    ''' range filters the rows.
    ''' </summary>
    Private Shared Function sqlGraphQuotations() As String
        Dim sqlQuotationOverview As String = GraphTableSelect(graphInterval, "ProspectiveValue decimal(19,2),CurrentValue decimal(19,2)") & _
      " insert @temp(Yr,Mth,MthDay,ProspectiveValue,CurrentValue)  Select datepart(yy,c.DateRaised),datepart(m,c.DateRaised),case when " & _
      "@isWeek=1 then  datepart(d,c.DateRaised) else 1 end ,isnull(sum(case when c.SourceID=2 then c.Value else 0 end),0),isnull(sum(case when c.SourceID=1 " & _
      "then c.Value else 0 end),0)  from oe_quo c   where c.DateRaised Between @fromDate and @tillDate" & _
      " Group by datepart(yy,c.DateRaised),datepart(m,c.DateRaised), case when @isWeek=1 then datepart(d,c.DateRaised) else 1 end " & _
      vbTab & " Select  " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(sum(ProspectiveValue),0) as Prospective, isnull(sum" & _
      "(CurrentValue),0) as [Current],sum(isnull(ProspectiveValue,0)+isnull(CurrentValue,0))  as CombinedValue  " & _
      "from @temp   Group by Yr,Mth,MthDay  Order By Yr,Mth,MthDay"
        Return sqlQuotationOverview
    End Function

    Private Shared Function sqlGraphQuotationsConverted(ByVal SourceID As Integer) As String
        Dim sqlVarSourceID As String = " @SourceID tinyint=" & SourceID.ToString
        Dim sqlQuotationOverview As String = GraphTableSelect(graphInterval, "ProspectiveValue decimal(19,2),Converted decimal(19,2)") & _
  " Declare @Converted bit=1," & sqlVarSourceID & " insert @temp(Yr,Mth,MthDay,ProspectiveValue,Converted)  Select datepart(yy,c.DateRaised),datepart(m,c.DateRaised),case when " & _
  "@isWeek=1 then  datepart(d,c.DateRaised) else 1 end ,isnull(sum(case when c.SourceID=@SourceID then c.Value else 0 end),0),isnull(sum(case when " & _
  "c.SourceID=@SourceID and c.Converted=@Converted then c.Value else 0 end),0)  from oe_quo c   where c.DateRaised Between @fromDate and @tillDate" & _
  " Group by datepart(yy,c.DateRaised),datepart(m,c.DateRaised), case when @isWeek=1 then datepart(d,c.DateRaised) else 1 end " & _
  vbTab & " Select  " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(sum(ProspectiveValue),0) as Total, isnull(sum" & _
  "(Converted),0) as [Converted]  from @temp   Group by Yr,Mth,MthDay  Order By Yr,Mth,MthDay"

        Return sqlQuotationOverview
    End Function

    Private Shared Function setUp7DayTable(ByVal additionalcolumns As String) As String

        ' The loop leaves @fromdateTemp one day before the last seeded day, so adding a day moves
        ' @fromdate to the earliest bucket. From day D, rows D down to D-6 are seeded and
        ' @fromdate becomes D-6, keeping its time of day. @fromdate is a command parameter, which
        ' the batch may reassign like any variable. The data inserts that follow filter from this
        ' shifted value, so the chart covers the seven days ending at the caller's fromDate.
        Dim sqlToCreate7dTable As String = "Declare @temp table" & _
            " (Yr int,Mth tinyint,MthDay tinyint," & additionalcolumns & ")" & _
            "  Declare @fromdateTemp Datetime2(2)=@fromdate, @Ctr int =0" & _
            "  while(@Ctr < 7 ) Begin" & _
            "  insert @temp(Yr,Mth,MthDay)  " & _
            " values(datepart(yy,@fromdateTemp),datepart(m,@fromdateTemp),datepart(d,@fromdateTemp))" & _
            "  Set @fromdateTemp=DateAdd(dd,-1,@fromdateTemp)" & _
            "  set @Ctr=@Ctr+1" & _
            "  End" & _
            "  Set @fromdate=DateAdd(dd,1, @fromdateTemp) "


        Return sqlToCreate7dTable
    End Function

    Private Shared Function setUp6MonthTable(ByVal additionalcolumns As String) As String

        Dim sqlToCreate6mTable As String = "Declare @temp table" & _
            " (Yr int,Mth tinyint,MthDay tinyint," & additionalcolumns & ")" & _
            "  Declare @fromdateTemp Datetime2(2)=@fromdate, @Ctr int =0" & _
            "  while(@Ctr < 6 ) Begin" & _
            "  insert @temp(Yr,Mth,MthDay)  " & _
            " values(datepart(yy,@fromdateTemp),datepart(m,@fromdateTemp),1)" & _
            "  Set @fromdateTemp=DateAdd(m,-1,@fromdateTemp)" & _
            "  set @Ctr=@Ctr+1" & _
            "  End" & _
            "  Set @fromdate=DateAdd(m,1,@fromdateTemp) "

        Return sqlToCreate6mTable
    End Function

    Public Shared Function GraphTableSelect(ByVal graphInterval As String, ByVal additionalcolumns As String) As String
        If graphInterval = "7Day" Then
            Return setUp7DayTable(additionalcolumns)
        ElseIf graphInterval = "6Month" Then
            Return setUp6MonthTable(additionalcolumns)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns a DataSet whose first table is the seven-day order-entry trend for all accounts,
    ''' followed by the result sets of oe_act_sum for the same dates. Calling it leaves
    ''' graphInterval set to 7Day.
    ''' </summary>
    Shared Function activitySummaryOE(ByVal fromDate As Date, ByVal tillDate As Date, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim tblAct As New DataSet("nodata")
        Dim cnSQL As New SqlConnection(My.Settings.connectionString)
        Dim tblQDataAdapter As New SqlDataAdapter
        Dim tblQCommand As New SqlCommand("oe_act_sum", cnSQL)
        tblQCommand.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        tblQCommand.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        tblQCommand.CommandType = CommandType.StoredProcedure
        tblQDataAdapter.SelectCommand = tblQCommand
        Try
            ' loadSalesTrends catches its own errors, so even a failed trend adds an empty table
            ' here. The trend therefore always sits at Tables(0), with the procedure's tables
            ' after it.
            tblAct.Tables.Add(loadSalesTrends("", fromDate, tillDate, 0, True, "order_entry", UserID, userS))
            tblQDataAdapter.Fill(tblAct)
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 6 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSQL IsNot Nothing Then
                cnSQL.Close()
            End If
        End Try
        Return tblAct
    End Function

    ''' <summary>
    ''' An rptType of oe_allPrices selects oe_sp_act_sum2; every other value selects oe_sp_act_sum.
    ''' Each result set of the procedure becomes one table of the returned DataSet.
    ''' </summary>
    Shared Function activitySummarySP(ByVal fromDate As Date, ByVal tillDate As Date, ByVal rptType As String, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim strSQL As String = ""
        If rptType = "oe_allPrices" Then
            strSQL = "oe_sp_act_sum2"
        Else
            strSQL = "oe_sp_act_sum"
        End If

        Dim actDataSet As New DataSet("nodata")
        Dim cnSQL As New SqlConnection(My.Settings.connectionString)
        Dim tblQDataAdapter As New SqlDataAdapter
        Dim tblQCommand As New SqlCommand(strSQL, cnSQL)
        tblQCommand.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        tblQCommand.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        tblQCommand.CommandType = CommandType.StoredProcedure
        tblQDataAdapter.SelectCommand = tblQCommand
        Try
            tblQDataAdapter.Fill(actDataSet)
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 6.5 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSQL IsNot Nothing Then
                cnSQL.Close()
            End If
        End Try
        Return actDataSet
    End Function

    ''' <summary>
    ''' Returns every column of the oe_lns rows with this WorkOrderID. A work order found only in
    ''' ar_oe_lns yields an empty table here, whereas loadWOLineDetails falls back to that table.
    ''' </summary>
    Shared Function loadWOCurrentHeader(ByVal WorkOrderID As Integer, ByVal UserID As Integer, ByVal UserS As String) As DataTable

        Dim strSQLString As String = "Select * from oe_lns where WorkOrderID=@WorkOrderID"
        Dim tblWO As New DataTable("nodata")
        Dim cnSQL As New SqlConnection(My.Settings.connectionString)
        Dim WODataAdapter As New SqlDataAdapter
        Dim WOCommand As New SqlCommand(strSQLString, cnSQL)
        WOCommand.Parameters.Add("@WorkOrderID", SqlDbType.Int, 50).Value = WorkOrderID
        WOCommand.CommandType = CommandType.Text
        WODataAdapter.SelectCommand = WOCommand
        Try
            WODataAdapter.Fill(tblWO)
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 8 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSQL IsNot Nothing Then
                cnSQL.Close()
            End If
        End Try
        Return tblWO

    End Function

    Shared Function loadWOLineDetails(ByVal RecordID As Integer, ByVal AlternateRecordNo As String, ByVal UserID As Integer, ByVal UserS As String) As DataSet

        Dim strSearchNumber As String = " where oe.WorkOrderID=@RecordID  "

        Dim FirstRecNo As String = ""
        ' The number lookup replaces @RecordID. It first tries the lowest matching WorkOrderID in
        ' oe_lns; if none is found, it takes the first ar_oe_lns match by TransactionID and clears
        ' @isCurrent. An unknown number leaves @RecordID at 0 and the header and history tables
        ' empty. AlternateRecordNo must not be Nothing, because its Length is read.
        If AlternateRecordNo.Length > 0 Then FirstRecNo = " Set @RecordID =isnull((Select Top 1 WorkOrderID from oe_lns where WorkOrder=@RecordNo order by WorkOrderID),0)  If (@RecordID=0 ) Begin   " & _
           "  set  @isCurrent =0     Set @RecordID =isnull((Select Top 1 WorkOrderID from ar_oe_lns where WorkOrder=@RecordNo order by TransactionID),0)  End"
        Dim strSQL As String = ""

        ' Runs before the number lookup. A positive RecordID missing from oe_lns switches to the
        ' archived branch. With RecordID 0 this check is skipped, and @isCurrent stays 1 until the
        ' lookup decides.
        Dim IsCurrent As String = "Declare @isCurrent bit=1 ,@RecordIDTemp int =0 If (@RecordID>0) Begin      Set @RecordIDTemp =isnull((Select Top 1 WorkOrderID from " & _
            "oe_lns where WorkOrderID=@RecordID order by WorkOrderID),0)      If (@RecordIDTemp=0 ) Begin          set @isCurrent=0  " & _
            "    End  End "
        ' The current branch inner-joins inv_in, so a line whose item has no inv_in row returns no
        ' header; the archived branch left-joins it. UnitPrice is shown as stored price times
        ' ConversionRate times uomMultiple, and ItemDiscount as a percentage. TimeRequired takes
        ' style 108, keeps five characters and drops the colon, so 14:30:00 becomes 1430. Only the
        ' current branch returns reservation and completion quantities, and only the archived
        ' branch returns dsAddress.
        strSQL = IsCurrent & FirstRecNo & _
             " If (@isCurrent=1) Begin" & _
             "  Select oe.WorkOrder as RecordNo,oe.AccountID, isnull(sl.AccountName,dbo.str_label_gen('NF')) as AccountName, oe.OrderPO,oe.SalesOrder," & _
             "oe.ItemNumber, isnull(i.ItemDesc,dbo.str_label_gen('NF')) as [Description],oe.ContractNo, oe.OrderQty,isnull(m.RQty,0)+isnull(m.RINVQty,0) as " & _
             "[Reserved],isnull(m.RINVQty,0) as RINVQty,isnull(m.OrQty,0) as [OrQty],oe.ArQty as [Completed],oe.UnitPrice*oe.ConversionRate*oe.uomMultiple as UnitPrice," & _
             "oe.ItemDiscount*100 as ItemDiscount,oe.DateReq,replace(convert(varchar(5),oe.DateReq,108),':','') as TimeRequired,oe.DateRaised, oe.AckDate,oe.ShipMethodID,isnull(cur.CurrencySymbol,dbo.str_label_gen('NF')) as " & _
             "CurrencySymbol,oe.AddressID,convert(int,oe.OrderTypeID) as OrderTypeID,oe.JobNoID,convert(int,oe.StatusID) as StatusID,oe.WorkOrderID as RecordID," & _
             "isnull(uom.uomDescription,dbo.str_label_gen('NF')) as UnitSKU,oe.uomMultiple,isnull((Select uom.uomDescription  from inv_uom uom where uom.uomID=oe.uomID),dbo.str_label_gen('NF')) as SaleUnit   from oe_lns oe  left join sl_acc sl on " & _
             "oe.AccountID=sl.AccountID  left join cmp_cur cur on sl.CurrencyID=cur.CurrencyID  left join pro_cur m on oe.JobNoID=m.JobNoID  join inv_in i on " & _
             "oe.ItemNumber=i.ItemNumber  left join inv_uom uom on i.uomID=uom.uomID  where oe.WorkOrderID=@RecordID   Order by oe.WorkOrderID;" & _
             "  End " & _
             " If (@isCurrent=0) Begin  Select  Top 1 oe.WorkOrder as RecordNo,oe.AccountID, isnull(sl.AccountName,dbo.str_label_gen('NF')) as AccountName, oe.OrderPO,oe.SalesOrder,oe.ItemNumber," & _
             " isnull(i.ItemDesc,dbo.str_label_gen('NF')) as [Description],oe.ContractNo, oe.OrderQty,oe.UnitPrice*oe.ConversionRate*oe.uomMultiple as UnitPrice," & _
             "oe.StatusID,oe.LineDiscount*100 as ItemDiscount,oe.DateReq,replace(convert(varchar(5),oe.DateReq,108),':','') as TimeRequired,oe.DateRaised, oe.AckDate,oe.DispMethodID as ShipMethodID,isnull(cur.CurrencySymbol," & _
             "dbo.str_label_gen('NF')) as CurrencySymbol,oe.AddressID,oe.JobNoID,convert(int,oe.LineTypeID) as OrderTypeID,oe.WorkOrderID as RecordID," & _
             "isnull(uom.uomDescription,dbo.str_label_gen('NF')) as UnitSKU,oe.uomMultiple,isnull((Select uom.uomDescription  " & _
             "from inv_uom uom where uom.uomID=oe.uomID),dbo.str_label_gen('NF')) as SaleUnit,oe.dsAddress   " & _
             " from ar_oe_lns oe  left join sl_acc sl on oe.AccountID=sl.AccountID  left join cmp_cur cur on sl.CurrencyID=cur.CurrencyID  left join inv_in i on " & _
             "oe.ItemNumber=i.ItemNumber  left join inv_uom uom on oe.uomIDSKU=uom.uomID  where oe.WorkOrderID=@RecordID   Order by oe.TransactionID; " & _
             " End " & getSQLWOCompletedLinesWithLocations() & _
             " Select  @isCurrent as IsCurrent "

        Dim itmDataSet As New DataSet
        Dim cnSQL As New SqlConnection(My.Settings.connectionString)
        Dim WOItemsDataAdapter As New SqlDataAdapter

        Dim WOItemsCommand As New SqlCommand(strSQL, cnSQL)
        ' @RecordNo is bound even when unused; the batch references it only when FirstRecNo was
        ' added.
        WOItemsCommand.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = RecordID
        WOItemsCommand.Parameters.Add("@RecordNo", SqlDbType.NVarChar, 50).Value = AlternateRecordNo
        WOItemsCommand.CommandType = CommandType.Text
        WOItemsDataAdapter.SelectCommand = WOItemsCommand
        Try
            WOItemsDataAdapter.Fill(itmDataSet)
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 8.5 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSQL IsNot Nothing Then
                cnSQL.Close()
            End If
        End Try
        Return itmDataSet

    End Function

    Private Shared Function getSQLWOCompletedLinesWithLocations() As String
        Dim sqlWOHistoryWithLocations As String = "Select oe.DispDate as [Date],isnull(ps.StatusName,dbo.str_label_gen('NF')) as [Status],oe.OrderQty as OnOrder, " & _
            "oe.Disp as Quantity," & _
            "case when oe.IssueID<0 then dbo.str_alternate_locs(oe.IssueID) else isnull(r.RefNo,dbo.str_label_gen('NF')) end as IssueNo," & _
            "case when oe.DispMethodID<0 then dbo.str_alternate_locs(oe.DispMethodID) else isnull(sh.CodeDescription,'-') end as ShipMethod," & _
            "isnull(p.PlantName,'') +' - ' + case when oe.LocationID<0 then dbo.str_alternate_locs(oe.LocationID) else isnull(sf.Location,dbo.str_label_gen('NF')) end as IssuedFrom ,oe.IssueID, " & _
            " case when oe.LotID>0 then isnull((Select lt.RecordNo from inv_lt lt where oe.LotID=lt.RecordID),'') else '' end as LotNo, " & _
            " case when oe.SerialID>0 then isnull((Select ser.RecordNo from inv_ser ser where oe.SerialID=ser.RecordID),'') else '' end as " & _
            "SerialNo ,oe.LotID,oe.SerialID  " & _
            "from ar_oe_lns oe  join pro_st ps on oe.StatusID=ps.StatusID " & _
            " left join ar_oe_sh r on oe.IssueID=r.RecordID  " & _
            " left join disp_methods sh on oe.DispMethodID= sh.CodeID   " & _
            " left join inv_sf sf on oe.LocationID=sf.LocationID " & _
            " left join plant_description p on sf.WarehouseID=p.PlantID " & _
            " where oe.WorkOrderID=@RecordID   Order By oe.DispDate "
        Return sqlWOHistoryWithLocations
    End Function

    ''' <summary>
    ''' Rebuilds the job link for a work order still in oe_lns, inside one transaction. It logs a
    ''' change in ar_lns_chgs, creates the pro_cur job through int_add_jobno only when no job with
    ''' that id exists, then stamps pro_cur and oe_lns. It commits and returns 99 only when the
    ''' batch's returned value equals WorkOrderID. Otherwise it rolls back and returns
    ''' ReinstateError, and an exception rolls back and returns 0.
    ''' </summary>
    Public Shared Function reInstateWorkOrderID(ByVal WorkOrderID As Integer, ByVal UserID As Integer, ByVal UserS As String) As Integer
        Dim nwJobNoID As Integer = 0
        Dim strSQLString As String = ""

        ' Select 0 in the existence check does not end the batch; the later statements still run.
        ' @JobNoID starts equal to @WorkOrderID and is only replaced by int_add_jobno's output
        ' when a new job is created. The closing Select @JobNoID is what the commit check
        ' compares, provided no earlier statement returns rows.
        strSQLString = "Declare @ItemNumber varchar(50),@DateReq Datetime2(2),@AccountID int,@WorkOrder nvarchar(50),@JobNoID int," & _
            "@OrderQty int, @ParSalesItem nvarchar(50)  Set @JobNoID=@WorkOrderID  " & _
            "if not exists (Select WorkOrderID from oe_lns where WorkOrderID=@WorkOrderID) Begin Select 0 end  " & _
            "set @ParSalesItem=dbo.str_order_mgt('PARENTSALEITEM')  " & _
            "insert ar_lns_chgs(JobNoID,Remarks,LastUpdated)  " & _
            "values(@JobNoID,dbo.str_change_log('BOREINSTATE'),getdate())  " & _
            "Select @ItemNumber=ItemNumber,@DateReq=DateReq,@AccountID=AccountID,@OrderQty=OrderQty,@WorkOrder=WorkOrder from oe_lns " & _
            "where WorkOrderID=@WorkOrderID  " & _
            "if not exists (Select JobNoID from pro_cur where JobNoID=@JobNoID) Begin  " & _
            "execute int_add_jobno @WorkOrderID," & _
            "@WorkOrder,@ItemNumber,@ParSalesItem,-1,1,@DateReq,201,@AccountID,1,@OrderQty,@JobNoID OUTPUT " & _
            "end  " & _
            "update pro_cur set AckDate=dbo.str_change_log('BOREINSTATE'), OrderSourceID=201,ParentItem=@ParSalesItem where JobNoID=@JobNoID  " & _
            "update oe_lns set AckDate=dbo.str_change_log('BOREINSTATE'),JobNoID=@JobNoID where WorkOrderID=@WorkOrderID  Select @JobNoID "


        Dim cnSQL As New SqlConnection(My.Settings.connectionString)
        ' Open and BeginTransaction sit before the Try, so a failure here reaches the caller as an
        ' exception.
        cnSQL.Open()
        Dim tran As SqlTransaction = cnSQL.BeginTransaction()

        Dim ItemsCommand As New SqlCommand(strSQLString, cnSQL, tran)
        ItemsCommand.Parameters.Add("@WorkOrderID", SqlDbType.Int, 50).Value = WorkOrderID
        ItemsCommand.CommandType = CommandType.Text

        Try
            ' ExecuteScalar reads the first value the batch returns. For a positive WorkOrderID
            ' with no oe_lns row, that is the 0 from the existence check, which differs from
            ' WorkOrderID, so everything the batch did is rolled back.
            nwJobNoID = Convert.ToInt32(ItemsCommand.ExecuteScalar())
            If nwJobNoID <> WorkOrderID Then
                tran.Rollback()
                nwJobNoID = enumWRes.ReinstateError
            Else
                nwJobNoID = 99
                tran.Commit()
            End If
        Catch ex As Exception
            tran.Rollback()
            Dim strMessage As String = "oeDB , Error 9 "
            ErrorLog.WriteMsg(strMessage, ex, False)
            nwJobNoID = 0
        Finally
            If cnSQL IsNot Nothing Then
                cnSQL.Close()
            End If
        End Try
        Return nwJobNoID
    End Function

    ''' <summary>
    ''' Runs oe_contract_check for one account and item and returns its first result set; which rows
    ''' come back is decided by the procedure.
    ''' </summary>
    Shared Function GetPrices(ByVal AccountID As Integer, ByVal ItemNo As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim DataAdapter As New SqlDataAdapter
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim Command As New SqlCommand("oe_contract_check", conn)
        Command.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        Command.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = ItemNo
        Command.CommandType = CommandType.StoredProcedure
        DataAdapter.SelectCommand = Command
        Dim tmpData As New DataTable("nodata")
        Try
            DataAdapter.Fill(tmpData)
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 11 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return tmpData
    End Function

    ''' <summary>
    ''' Creates a sales order in one transaction. Each line in dtRecords goes through oe_insert_wo
    ''' and each payment in dtPayments through oe_insert_pos_trn. The special-discount and voucher
    ''' journals follow when their amounts are positive. Prices arrive in the customer's currency
    ''' and are divided by ConversionRate before storing. dtRecords is rewritten in place, so
    ''' afterwards the caller sees converted prices, base-unit quantities and fractional discounts.
    ''' Returns 99 after commit, or InsertFailure after rollback.
    ''' </summary>
    Shared Function InsertWO(ByVal dtRecords As DataTable, ByVal dtPayments As DataTable, ByVal AccountID As Integer, ByVal AddressID As Integer, _
                                ByVal ShipMethodID As Integer, ByVal CustomerOrderRef As String, ByVal SalesOrderRef As String, ByVal datereq As DateTime, _
                                ByVal CurrencyID As Integer, ByVal ConversionRate As Decimal, ByVal orderPolicy As Integer, _
                                ByVal spDiscountPercentage As Decimal, ByVal spDiscountID As Integer, _
                                ByVal vcrValue As Decimal, ByVal vcrID As Integer, _
                                ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim intJobNo As Integer = 99
        Dim SPValue As Decimal
        Dim col As Integer
        ' AcceptChanges marks every row Unchanged, and the edits in the loop then mark them
        ' Modified. That is why dataAd.Update sends each row through UpdateCommand, and no
        ' InsertCommand is needed for new rows.
        dtRecords.AcceptChanges()
        Dim LineDiscount As Decimal
        Dim preDiscountValue As Decimal = 0
        Dim postDiscountValue As Decimal = 0
        Dim cnSQL As New SqlConnection(My.Settings.connectionString)
        ' Open and BeginTransaction come before the Try, so a failure here propagates as an
        ' exception rather than InsertFailure.
        cnSQL.Open()
        Dim tran As SqlTransaction = cnSQL.BeginTransaction()

        Try
            Dim dataAd As SqlDataAdapter
            Dim RecordsCommand As SqlCommand
            For col = 0 To dtRecords.Rows.Count - 1

                ' Converts the price into stored currency. A ConversionRate of 0 raises
                ' DivideByZeroException, which the Catch turns into a rollback and InsertFailure.
                dtRecords.Rows(col)("UnitPrice") = CDec(dtRecords.Rows(col)("UnitPrice")) / ConversionRate
                ' The special discount is measured after conversion but before the unit rewrite,
                ' while ItemDiscount is still a percentage. A line whose discount is at least
                ' spDiscountPercentage adds that percentage of quantity times price. With a 10%
                ' special, a line of 3 at 40 with a 15% discount adds 0.10 × 3 × 40 = 12.
                If spDiscountPercentage > 0 Then
                    If dtRecords.Rows(col)("ItemDiscount") >= spDiscountPercentage Then SPValue = SPValue + ((spDiscountPercentage / 100) * dtRecords.Rows(col)("Quantity") * dtRecords.Rows(col)("UnitPrice"))
                End If
                ' Quantity becomes base units and UnitPrice a per-base-unit price, so the line
                ' value is unchanged: 2 packs of 6 at 12 each become 12 units at 2. ItemDiscount
                ' turns from a percentage into a fraction, so 15 becomes 0.15.
                dtRecords.Rows(col)("Quantity") = CDec(dtRecords.Rows(col)("Quantity")) * CDec(dtRecords.Rows(col)("uomMultiple"))
                dtRecords.Rows(col)("ItemDiscount") = CDec(dtRecords.Rows(col)("ItemDiscount")) / 100
                dtRecords.Rows(col)("UnitPrice") = CDec(dtRecords.Rows(col)("UnitPrice")) / CDec(dtRecords.Rows(col)("uomMultiple"))

                ' These running totals hold the order value before and after line discounts. They
                ' are used only to work out the voucher discount below.
                preDiscountValue = preDiscountValue + (dtRecords.Rows(col)("UnitPrice") * dtRecords.Rows(col)("Quantity"))
                postDiscountValue = postDiscountValue + ((dtRecords.Rows(col)("UnitPrice") * dtRecords.Rows(col)("Quantity")) * (1 - dtRecords.Rows(col)("ItemDiscount")))

            Next
            ' Guards the division below against an order with no value. With both totals set to 1,
            ' the voucher discount fraction equals the converted voucher amount itself.
            If preDiscountValue = 0 Then preDiscountValue = 1
            If postDiscountValue = 0 Then postDiscountValue = 1
            ' The voucher is converted like the prices, and this converted amount is what the
            ' voucher journal records below.
            vcrValue = vcrValue / ConversionRate
            If vcrValue > 0 Then
                ' A voucher replaces every line's discount with one order-wide fraction covering
                ' the existing discounts and the voucher. With pre 200, post 180 and voucher 30,
                ' the fraction is (30 + 20) / 200 = 0.25. The lines then total 150, which is 200
                ' less the 20 of line discounts and the 30 voucher.
                LineDiscount = (vcrValue + (preDiscountValue - postDiscountValue)) / preDiscountValue
                For col = 0 To dtRecords.Rows.Count - 1
                    dtRecords.Rows(col)("ItemDiscount") = LineDiscount
                Next
            End If

            dataAd = New SqlDataAdapter
            ' Parameters given a source column take each row's value during Update; the rest hold
            ' one value for every line. The procedure runs once per modified row, inside the
            ' transaction.
            RecordsCommand = New SqlCommand("oe_insert_wo", cnSQL, tran)
            RecordsCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
            RecordsCommand.Parameters.Add("@UserID", SqlDbType.Int, 50).Value = UserID
            RecordsCommand.Parameters.Add("@ItemDiscount", SqlDbType.Decimal, 50, "ItemDiscount")
            RecordsCommand.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50, "ItemNumber")
            RecordsCommand.Parameters.Add("@ItemOrderTypeID", SqlDbType.Int, 10, "OrderTypeID")
            RecordsCommand.Parameters.Add("@ContractNo", SqlDbType.NVarChar, 50, "ContractNo")
            RecordsCommand.Parameters.Add("@OrderQty", SqlDbType.Int, 50, "Quantity")
            RecordsCommand.Parameters.Add("@UnitPrice", SqlDbType.Decimal, 50, "UnitPrice")
            RecordsCommand.Parameters.Add("@DateReq", SqlDbType.DateTime2).Value = datereq
            RecordsCommand.Parameters.Add("@WorkOrder", SqlDbType.NVarChar, 50, "WorkOrder")
            RecordsCommand.Parameters.Add("@ShipMethodID", SqlDbType.Int, 10).Value = ShipMethodID
            RecordsCommand.Parameters.Add("@AddressID", SqlDbType.Int, 50).Value = AddressID
            RecordsCommand.Parameters.Add("@CustOrderRef", SqlDbType.NVarChar, 75).Value = CustomerOrderRef
            RecordsCommand.Parameters.Add("@SalesOrderRef", SqlDbType.NVarChar, 50).Value = SalesOrderRef
            RecordsCommand.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = ConversionRate
            RecordsCommand.Parameters.Add("@op", SqlDbType.TinyInt, 50).Value = orderPolicy
            RecordsCommand.Parameters.Add("@SourceID", SqlDbType.TinyInt, 50).Value = 1
            RecordsCommand.Parameters.Add("@uomID", SqlDbType.Int, 50, "uomID")
            RecordsCommand.Parameters.Add("@uomMultiple", SqlDbType.Decimal, 50, "uomMultiple")

            RecordsCommand.CommandType = CommandType.StoredProcedure
            dataAd.UpdateCommand = RecordsCommand
            dataAd.Update(dtRecords)

            Dim payCommand As SqlCommand
            ' Each payment row supplies CodeID as its transaction type and Paid as the amount. All
            ' payments share the order's SalesOrderRef, account, currency and rate.
            For col = 0 To dtPayments.Rows.Count - 1
                payCommand = New SqlCommand("oe_insert_pos_trn", cnSQL, tran)
                payCommand.Parameters.Add("@SalesRef", SqlDbType.NVarChar, 50).Value = SalesOrderRef
                payCommand.Parameters.Add("@TrnTypeID", SqlDbType.Int, 50).Value = dtPayments.Rows(col)("CodeID")
                payCommand.Parameters.Add("@Paid", SqlDbType.Decimal, 50).Value = dtPayments.Rows(col)("Paid")
                payCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
                payCommand.Parameters.Add("@UserID", SqlDbType.Int, 50).Value = UserID
                payCommand.Parameters.Add("@CurrencyID", SqlDbType.Int, 50).Value = CurrencyID
                payCommand.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = ConversionRate
                payCommand.CommandType = CommandType.StoredProcedure
                payCommand.ExecuteNonQuery()
            Next

            ' Runs only when at least one line qualified in the loop; SPValue is already in stored
            ' currency.
            If SPValue > 0 Then
                Dim discCommand As New SqlCommand(getSQLSpDiscount, cnSQL, tran)
                discCommand.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = spDiscountID
                discCommand.Parameters.Add("@spTotal", SqlDbType.Decimal, 50).Value = SPValue
                discCommand.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = ConversionRate
                discCommand.Parameters.Add("@CurrencyID", SqlDbType.Int, 50).Value = CurrencyID
                discCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
                discCommand.Parameters.Add("@SalesRef", SqlDbType.NVarChar, 50).Value = SalesOrderRef
                discCommand.CommandType = CommandType.Text
                discCommand.ExecuteNonQuery()
            End If

            ' vcrValue is the converted amount here. A voucher that converts to zero or less skips
            ' both the discount spread above and this journal.
            If vcrValue > 0 Then
                Dim vcrCommand As New SqlCommand(getSqlVcrJrInsertStr, cnSQL, tran)
                vcrCommand.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = vcrID
                vcrCommand.Parameters.Add("@VcrValue", SqlDbType.Decimal, 50).Value = vcrValue
                vcrCommand.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = ConversionRate
                vcrCommand.Parameters.Add("@CurrencyID", SqlDbType.Int, 50).Value = CurrencyID
                vcrCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
                vcrCommand.Parameters.Add("@SalesRef", SqlDbType.NVarChar, 50).Value = SalesOrderRef
                vcrCommand.CommandType = CommandType.Text
                vcrCommand.ExecuteNonQuery()
            End If
            ' The commit covers lines, payments, discount and voucher together. An exception
            ' anywhere before it undoes all of them.
            tran.Commit()
        Catch ex As Exception
            intJobNo = enumWRes.InsertFailure
            tran.Rollback()
            Dim strMessage As String = "oeDB , Error 12 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSQL IsNot Nothing Then
                cnSQL.Close()
            End If
        End Try
        Return intJobNo
    End Function

    ''' <summary>
    ''' Adds the special-discount amount to the discount record's TotalCost and writes a matching
    ''' ar_discsp_jr row that references the sales order. It runs inside the caller's transaction.
    ''' </summary>
    Private Shared Function getSQLSpDiscount() As String
        Dim sqlStr As String = "update oe_disc set TotalCost=TotalCost+@spTotal,LastUpdated=getdate() where RecordID=@RecordID   " & _
            "insert ar_discsp_jr(AccountID,ConversionRate,DateRaised,Value,CodeID,CurrencyID,Reference)   " & _
            "values ( @AccountID,@ConversionRate,getdate(),@spTotal,@RecordID,@CurrencyID,@SalesRef )"

        Return sqlStr
    End Function

    Private Shared Function getSqlVcrJrInsertStr() As String
        Dim sqlStrInsert As String = "update oe_vcr set Used=Used+@VcrValue where RecordID=@RecordID " & _
            " Declare @typeID int set @TypeID=(select CodeID from oe_vcr where RecordID=@RecordID) " & _
            " update oe_vcr_ty set Used=Used+@VcrValue where CodeID=@typeID " & _
            " insert ar_vcr_jr(IssueID,AccountID,Code,Value,Used,UsageDate,ConversionRate,Reference,CodeID,CurrencyID) " & _
            " Select vcr.RecordID,@AccountID,isnull(ty.Code,dbo.str_label_gen('NF')),vcr.Value,@VcrValue,getdate(),@ConversionRate,@SalesRef,vcr.CodeID,@CurrencyID " & _
            " from oe_vcr vcr " & _
            " left join oe_vcr_ty ty on vcr.CodeID=ty.CodeID " & _
            " where RecordID=@RecordID " & _
            " delete oe_vcr where Value=Used and RecordID=@RecordID and AccountID>0"
        Return sqlStrInsert
    End Function

    ''' <summary>
    ''' An rpttype of "count" runs oe_ack_load_count and "customer" runs oe_ack_load_cu. Any other
    ''' value leaves the procedure name empty, so Fill fails, is logged, and the table comes back
    ''' empty.
    ''' </summary>
    Shared Function loadAck(ByVal AccountID As Integer, ByVal rpttype As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim DataAdapter As New SqlDataAdapter
        Dim spName As String = ""
        If rpttype = "count" Then
            spName = "oe_ack_load_count"
        ElseIf rpttype = "customer" Then
            spName = "oe_ack_load_cu"
        End If
        Dim tmpData As New DataTable("nodata")
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim Command As New SqlCommand(spName, conn)
        Command.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        Command.CommandType = CommandType.StoredProcedure
        DataAdapter.SelectCommand = Command

        Try
            DataAdapter.Fill(tmpData)
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 14 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return tmpData
    End Function

    ''' <summary>
    ''' Lists order lines for several report kinds. Any rpttype not replaced further down uses the
    ''' default oe_lns query built first. dateraised and lineno_search swap in
    ''' getSQLForLineNoSearch, and currentplan_requiredby returns the weekly plan summary instead.
    ''' AlternateLineNoSearch serves as the item number for item_currentorders and as the search
    ''' text for lineno_search.
    ''' </summary>
    Shared Function loadAckByLineNo(ByVal fromDate As Date, ByVal tillDate As Date, ByVal rpttype As String, ByVal AccountID As Integer, ByVal AlternateLineNoSearch As String, ByVal UserID As Integer, ByVal userS As String) As DataTable

        Dim strSQLstring As String = ""
        Dim wherePhrase As String = ""
        Dim addFields As String = ""
        Dim priceFields As String = ""

        ' With an account, rows are limited to it. Without one, an AccountNo column is added
        ' instead so the caller can tell accounts apart.
        If AccountID > 0 Then
            wherePhrase = " where oe.AccountID=@AccountID "
        Else
            addFields = ", oe.AccountID as AccountNo"
        End If

        ' With an account, prices are converted by each line's ConversionRate and rounded to five
        ' places; across accounts they stay in stored currency. Both are multiplied by uomMultiple
        ' to give the price per sale unit.
        If rpttype = "lineno_withprices" Then
            If AccountID > 0 Then
                priceFields = ", oe.ContractNo,round(oe.UnitPrice*oe.ConversionRate*oe.uomMultiple,5) as UnitPrice,oe.ItemDiscount "
            Else
                priceFields = " ,oe.UnitPrice*oe.uomMultiple as UnitPrice,oe.ItemDiscount "
            End If
        End If

        Dim WhereStockCode As String = ""
        ' The non-stock condition goes into the inner join with inv_in, which filters like a WHERE
        ' clause: only items with NonStock 1 remain.
        If rpttype = "lineno_nonstock" Then
            WhereStockCode = " and i.NonStock=1 "
        End If

        ' item_currentorders replaces any account filter with a match on the item number.
        If rpttype = "item_currentorders" Then wherePhrase = " where oe.ItemNumber= @ItemNumber"

        ' OnOrder divides by uomMultiple to show the quantity in sale units, converted to int.
        ' Lines whose item has no inv_in row are dropped by the inner join.
        strSQLstring = " Select oe.DateReq as [Required],oe.WorkOrder as [LineNo]" & addFields & ", oe.ItemNumber, i.ItemDesc as [Description] ,convert(int, oe.OrderQty/oe.uomMultiple) as OnOrder,isnull(uom.uomDescription,dbo.str_label_gen('NF')) as Unit " & _
                    priceFields & ",isnull(ps.StatusName,dbo.str_label_gen('NF')) as [Status], oe.AckDate as Acknowledged,oe.WorkOrderID " & _
                    " from oe_lns oe  join inv_in i on oe.ItemNumber=i.ItemNumber " & WhereStockCode & _
                     " left join inv_uom uom on oe.uomID=uom.uomID" & _
                     "  left join pro_st ps on oe.StatusID=ps.StatusID " & wherePhrase & _
                    " order by oe.ItemNumber,oe.DateReq  "

        ' These three report kinds discard the query built above. currentplan_requiredby returns
        ' at once with the plan summary for all location types, before any command is set up here.
        If rpttype = "dateraised" Then
            Dim whereFilter As String = " a.DateRaised between @fromDate and @tillDate "
            If AccountID > 0 Then whereFilter = whereFilter & " and a.AccountID=@AccountID"
            strSQLstring = getSQLForLineNoSearch(whereFilter)
        ElseIf rpttype = "lineno_search" Then
            ' @SearchText is bound, so it is matched as a substring of WorkOrder. Any % or _ it
            ' contains still acts as a LIKE wildcard.
            strSQLstring = getSQLForLineNoSearch("a.WorkOrder Like '%' + @SearchText + '%'")
        ElseIf rpttype = "currentplan_requiredby" Then
            Return getOrderPlanSummarySQLString(0)
        End If
        Dim tmpData As New DataTable("nodata")
        Dim DataAdapter As New SqlDataAdapter
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim Command As New SqlCommand(strSQLstring, conn)
        Command.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        Command.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        Command.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        ' If(AlternateLineNoSearch, "") sends an empty string in place of Nothing, so both search
        ' parameters always carry a value.
        Command.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 255).Value = If(AlternateLineNoSearch, "")
        Command.Parameters.Add("@SearchText", SqlDbType.NVarChar, 255).Value = If(AlternateLineNoSearch, "")
        Command.CommandType = CommandType.Text
        DataAdapter.SelectCommand = Command
        Try
            DataAdapter.Fill(tmpData)
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 15 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return tmpData

    End Function

    ''' <summary>
    ''' Combines archived and current lines for a search. ar_oe_lns rows matching SqlFilter are
    ''' grouped first. oe_lns rows matching the same filter are then added only for work orders not
    ''' already collected, with Shipped 0. SqlFilter is spliced into both WHERE clauses, so it may
    ''' use only the alias a and columns present in both tables.
    ''' </summary>
    Private Shared Function getSQLForLineNoSearch(ByVal SqlFilter As String) As String
        ' Archived lines of one work order that differ in status or required date give separate
        ' rows. OrderQty is the largest order quantity over the largest uomMultiple, and Shipped
        ' sums each Disp over its own uomMultiple: dispatches of 4 and 6 with multiple 2 give
        ' Shipped 5.
        Dim sqlStr As String = "  declare @temp table(DateRaised Datetime2(2),WorkOrder nvarchar(50),AccountID int,ItemNumber varchar(50),OrderQty decimal(19,5),ShippedQty decimal(19,5)," & _
            "StatusID tinyint,RequiredD Datetime2(2), WorkOrderID int,uomID int)  insert  @temp(DateRaised,WorkOrder,AccountID ,ItemNumber, OrderQty,ShippedQty,StatusID,RequiredD,WorkOrderID,uomID)  " & _
            "Select a.DateRaised,a.WorkOrder,a.AccountID,a.ItemNumber,Max(a.OrderQty)/max(a.uomMultiple), sum(a.Disp/a.uomMultiple),a.StatusID ,a.DateReq,a.WorkOrderID,a.uomID from ar_oe_lns a  where  " & _
            SqlFilter & " Group By a.DateRaised,a.WorkOrder,a.AccountID,a.ItemNumber, a.StatusID,a.DateReq, a.WorkOrderID,a.uomID " & _
            " insert @temp(DateRaised,WorkOrder,AccountID ,ItemNumber, OrderQty ,ShippedQty,StatusID,RequiredD, WorkOrderID,uomID)  " & _
            "Select a.DateRaised,a.WorkOrder,a.AccountID,a.ItemNumber, a.OrderQty/a.uomMultiple,0,a.StatusID,a.DateReq,a.WorkOrderID,a.uomID  from oe_lns a  where " & _
            SqlFilter & " and a.WorkOrderID not in (Select WorkOrderID from @temp) " & _
             " Select a.RequiredD as [Required],a.WorkOrder as [LineNo],a.AccountID as AccountNo,inv.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description],convert(int,a.OrderQty) as OnOrder,convert(int,a.ShippedQty) as Shipped,isnull(st.StatusName,dbo.str_label_gen('NF')) as [Status],isnull(uom.uomDescription,dbo.str_label_gen('NF')) as Unit,a.WorkOrderID  " & _
             " from @temp a  Left Join inv_in inv  On a.ItemNumber=inv.ItemNumber  left join inv_uom uom on a.uomID=uom.uomID  left join pro_st st on a.StatusID=st.StatusID " & _
             " order by a.ItemNumber,a.RequiredD"
        Return sqlStr
    End Function


    ''' <summary>
    ''' Runs the weekly demand summary and returns the filled table. For each item in oe_lns it
    ''' gives stock from inv_sf and the order quantity split by DateReq into this week, next week
    ''' and later. Weeks run Monday to Sunday. ThisWeek has no lower bound, so overdue lines count
    ''' in it. Items without an inv_in row are left out by the inner join.
    ''' </summary>
    Shared Function getOrderPlanSummarySQLString(ByVal LocationTypeID As Integer) As DataTable
        Dim filterTypeID As String = ""
        ' A LocationTypeID of 0, as loadAckByLineNo passes, counts stock in every location; a
        ' positive value limits the stock subquery to that type.
        If LocationTypeID > 0 Then _
            filterTypeID = " and LocationTypeID=@LocationTypeID "

        Dim aDate As DateTime = Now
        Dim WeekEnd1 As New DateTime(aDate.Year, Now.Month, Now.Day, 23, 59, 59, 999)
        ' Moves WeekEnd1 forward to the coming Sunday at 23:59:59.999; on a Sunday it stays today.
        ' For example, a Wednesday adds 4 days.
        Select Case Now.DayOfWeek
            Case Is = DayOfWeek.Monday
                WeekEnd1 = WeekEnd1.AddDays(6)
            Case Is = DayOfWeek.Tuesday
                WeekEnd1 = WeekEnd1.AddDays(5)
            Case Is = DayOfWeek.Wednesday
                WeekEnd1 = WeekEnd1.AddDays(4)
            Case Is = DayOfWeek.Thursday
                WeekEnd1 = WeekEnd1.AddDays(3)
            Case Is = DayOfWeek.Friday
                WeekEnd1 = WeekEnd1.AddDays(2)
            Case Is = DayOfWeek.Saturday
                WeekEnd1 = WeekEnd1.AddDays(1)
            Case Is = DayOfWeek.Sunday
        End Select
        ' Week2Start is the Monday after WeekEnd1 at midnight, and Week2End is the Sunday after
        ' that at 23:59:59.999. DateTime2 parameters keep the milliseconds, so a line due at
        ' 23:59:59.5 on a Sunday stays in that week.
        Dim Week2Start As DateTime = New DateTime(WeekEnd1.Year, WeekEnd1.Month, WeekEnd1.Day).AddDays(1)
        Dim Week2End As DateTime = New DateTime(WeekEnd1.Year, WeekEnd1.Month, WeekEnd1.Day, 23, 59, 59, 999).AddDays(7)
        Dim tmpDataTable As New DataTable("nodata")

        ' Each sum has no else branch, so lines outside its window add NULL and are skipped.
        ' isnull turns an empty window into 0, and convert(int) drops any fraction.
        Dim sqlStr As String = " Select m.ItemNumber, inv.ItemDesc as [Description]," & _
            "isnull((select sum(sf.LocStock+sf.RStock) from inv_sf sf where sf.itemNumber=m.ItemNumber  " & filterTypeID & " ),0) as Stock," & _
        " convert(int,isnull(sum(case when m.DateReq<=@WeekEnd1 then m.OrderQty end),0)) as [ThisWeek], " & _
        " convert(int,isnull(sum( case when m.DateReq between @Week2Start and @Week2End then m.OrderQty end),0)) as [NextWeek], " & _
        " convert(int,isnull(sum(case when m.DateReq > @Week2End then m.OrderQty End),0)) as [Ahead] " & _
        " from oe_lns m    join inv_in inv on m.itemNumber=inv.itemNumber   group by m.ItemNumber,inv.ItemDesc   Order by m.ItemNumber"

        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim DataAdapter As New SqlDataAdapter
        Dim Command As New SqlCommand(sqlStr, conn)
        Command.Parameters.Add("@WeekEnd1", SqlDbType.DateTime2, 50).Value = WeekEnd1
        Command.Parameters.Add("@Week2Start", SqlDbType.DateTime2, 50).Value = Week2Start
        Command.Parameters.Add("@Week2End", SqlDbType.DateTime2, 50).Value = Week2End
        Command.Parameters.Add("@LocationTypeID", SqlDbType.TinyInt, 50).Value = LocationTypeID
        Command.CommandType = CommandType.Text
        DataAdapter.SelectCommand = Command
        Try
            DataAdapter.Fill(tmpDataTable)
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 15 a "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return tmpDataTable
    End Function


    ''' <summary>
    ''' Runs oe_line_update for one work-order line inside its own transaction. It returns 99 after
    ''' commit and 0 after rollback. AckDate is passed as text, not as a date. Open and
    ''' BeginTransaction come before the Try, so a connection failure throws to the caller.
    ''' </summary>
    Shared Function updateAck(ByVal WorkOrderID As Integer, ByVal RequiredDate As Date, ByVal OrderQty As Integer, ByVal CustOrderRef As String, ByVal UnitPrice As Decimal, ByVal ItemDiscount As Decimal, ByVal AckDate As String, ByVal ShipMethodID As Integer, ByVal StatusID As Integer, ByVal ContractNo As String, ByVal OrderTypeID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer

        Dim affectedRowsCount As Integer = 99
        Dim cnSql As New SqlConnection(My.Settings.connectionString)
        cnSql.Open()
        Dim tran As SqlTransaction = cnSql.BeginTransaction()
        Dim Command As New SqlCommand("oe_line_update", cnSql, tran)
        Command.Parameters.Add("@WorkOrderID", SqlDbType.Int, 50).Value = WorkOrderID
        Command.Parameters.Add("@RequiredDate", SqlDbType.DateTime2, 50).Value = RequiredDate
        Command.Parameters.Add("@OrderQty", SqlDbType.Int, 50).Value = OrderQty
        Command.Parameters.Add("@CustOrderRef", SqlDbType.NVarChar, 75).Value = CustOrderRef
        Command.Parameters.Add("@UnitPrice", SqlDbType.Decimal, 50).Value = UnitPrice
        Command.Parameters.Add("@ItemDiscount", SqlDbType.Decimal, 50).Value = ItemDiscount
        Command.Parameters.Add("@AckDate", SqlDbType.NVarChar, 75).Value = AckDate
        Command.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = ShipMethodID
        Command.Parameters.Add("@StatusID", SqlDbType.Int, 50).Value = StatusID
        Command.Parameters.Add("@ContractNo", SqlDbType.NVarChar, 50).Value = ContractNo
        Command.Parameters.Add("@OrderTypeID", SqlDbType.Int, 50).Value = OrderTypeID
        Command.CommandType = CommandType.StoredProcedure
        Try
            Command.ExecuteNonQuery()
            tran.Commit()
        Catch ex As Exception
            affectedRowsCount = 0
            tran.Rollback()
            Dim strMessage As String = "oeDB , Error 16 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSql IsNot Nothing Then
                cnSql.Close()
            End If
        End Try
        Return affectedRowsCount

    End Function

    ''' <summary>
    ''' Sets the AddressID of one oe_lns line, returning 99 after commit or 0 after rollback.
    ''' </summary>
    Shared Function updateAckAdr(ByVal WorkOrderID As Integer, ByVal AddressID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim affectedRowsCount As Integer = 99
        Dim cnSql As New SqlConnection(My.Settings.connectionString)
        cnSql.Open()
        Dim tran As SqlTransaction = cnSql.BeginTransaction()
        Dim Command As New SqlCommand("Update oe_lns set AddressID=@AddressID where WorkOrderID=@WorkOrderID", cnSql, tran)
        Command.Parameters.Add("@WorkOrderID", SqlDbType.Int, 50).Value = WorkOrderID
        Command.Parameters.Add("@AddressID", SqlDbType.Int, 50).Value = AddressID
        Command.CommandType = CommandType.Text
        Try
            Command.ExecuteNonQuery()
            tran.Commit()
        Catch ex As Exception
            affectedRowsCount = 0
            tran.Rollback()
            Dim strMessage As String = "oeDB , Error 16.1 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSql IsNot Nothing Then
                cnSql.Close()
            End If
        End Try
        Return affectedRowsCount
    End Function

    ''' <summary>
    ''' Moves a work order to another account. The oe_lns line takes the new account and its
    ''' conversion rate, its AddressID is reset to 0, and pro_cur's CustomerID follows; both updates
    ''' commit together. The rate is read before the connection opens and outside the Try, so an
    ''' exception from it reaches the caller.
    ''' </summary>
    Shared Function updateAckChgAccount(ByVal WorkOrderID As Integer, ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim conversionRate As Decimal = curDB.getAccountCurrencyConversionRate(AccountID, enum_cust_accs.SalesLedger)

        Dim affectedRowsCount As Integer = 99
        Dim sqlStr As String = "Update oe_lns set AccountID=@AccountID,AddressID=0,ConversionRate=@ConversionRate " & _
            "where WorkOrderID=@WorkOrderID  " & _
            "Update pro_cur set CustomerID=@AccountID where WorkOrderID=@WorkOrderID "

        Dim cnSql As New SqlConnection(My.Settings.connectionString)
        cnSql.Open()
        Dim tran As SqlTransaction = cnSql.BeginTransaction()
        Dim Command As New SqlCommand(sqlStr, cnSql, tran)
        Command.Parameters.Add("@WorkOrderID", SqlDbType.Int, 50).Value = WorkOrderID
        Command.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        Command.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = conversionRate
        Command.CommandType = CommandType.Text
        Try
            Command.ExecuteNonQuery()
            tran.Commit()
        Catch ex As Exception
            affectedRowsCount = 0
            tran.Rollback()
            Dim strMessage As String = "oeDB , Error 16.2 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSql IsNot Nothing Then
                cnSql.Close()
            End If
        End Try
        Return affectedRowsCount
    End Function

    ''' <summary>
    ''' Runs oe_line_delete for one work order, with no transaction opened here. Returns 99 unless
    ''' the call throws, then 0.
    ''' </summary>
    Shared Function deleteAck(ByVal WorkOrderID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim affectedRowsCount As Integer = 99

        Dim cnSql As New SqlConnection(My.Settings.connectionString)
        Dim Command As New SqlCommand("oe_line_delete", cnSql)
        Command.Parameters.Add("@WorkOrderID", SqlDbType.Int, 50).Value = WorkOrderID
        Command.CommandType = CommandType.StoredProcedure
        Try
            cnSql.Open()
            Command.ExecuteNonQuery()
        Catch ex As Exception
            affectedRowsCount = 0
            Dim strMessage As String = "oeDB , Error 17 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSql IsNot Nothing Then
                cnSql.Close()
            End If
        End Try
        Return affectedRowsCount

    End Function

    ''' <summary>
    ''' Saves a quotation for an existing customer. When QuotatonID is positive, it instead marks
    ''' that quotation as converted to AccountID with StatusID 16, inserting no lines. For a new
    ''' quotation, oe_insert_quo's scalar result becomes the id, and each line goes through
    ''' oe_quo_itemsinsert in the same transaction. AccountID -99 stores SourceID 99, any other
    ''' account SourceID 1. The Integer status is returned as a String, "99" or "0".
    ''' </summary>
    Shared Function QuotationCurrentInsert(ByVal dtRecords As DataTable, ByVal AccountID As Integer, _
                                             ByVal ShipMethodID As Integer, ByVal QuotationNo As String, ByVal QuotationName As String, ByVal StatusID As Integer, ByVal CurrencyID As Integer, ByVal QuotatonID As Integer, _
                                             ByVal UserID As Integer, ByVal userS As String) As String

        Dim intJobNo As Integer = 99
        Dim Total As Decimal
        ' AcceptChanges plus the edits below leave every row Modified, so dataAd.Update runs the
        ' UpdateCommand once per line.
        dtRecords.AcceptChanges()
        Dim CreateNewQuotation As Boolean = False
        Dim SourceID As Integer = 1
        If QuotatonID > 0 Then
            CreateNewQuotation = True
        ElseIf AccountID = -99 Then
            SourceID = 99
        End If
        ' The rate lookup and the conversion loop run before any Try, so their exceptions reach
        ' the caller, including division by a zero rate. dtRecords is rewritten in place even on
        ' the conversion path, where its lines are not saved.
        Dim ConversionRate As Decimal = curDB.getCurrencyConversionRate(CurrencyID)

        For col = 0 To dtRecords.Rows.Count - 1
            dtRecords.Rows(col)("UnitPrice") = CDec(dtRecords.Rows(col)("UnitPrice")) / ConversionRate
            dtRecords.Rows(col)("ItemDiscount") = CDec(dtRecords.Rows(col)("ItemDiscount")) / 100
            ' Total is the header value in stored currency after line discounts: 2 units at 50
            ' with a 10% discount give 90.
            Total = Total + (dtRecords.Rows(col)("UnitPrice") * dtRecords.Rows(col)("Quantity") * (1 - dtRecords.Rows(col)("ItemDiscount")))
        Next

        Dim conn As New SqlConnection(My.Settings.connectionString)
        conn.Open()
        Dim tran As SqlTransaction = conn.BeginTransaction()
        If Not CreateNewQuotation Then
            Dim Command As New SqlCommand("oe_insert_quo", conn, tran)
            Command.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
            Command.Parameters.Add("@QNo", SqlDbType.NVarChar, 50).Value = QuotationNo
            Command.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = ShipMethodID
            Command.Parameters.Add("@QName", SqlDbType.NVarChar, 150).Value = QuotationName
            Command.Parameters.Add("@StatusID", SqlDbType.TinyInt, 50).Value = StatusID
            Command.Parameters.Add("@tv", SqlDbType.Decimal, 50).Value = Total
            Command.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = ConversionRate
            Command.Parameters.Add("@SourceID", SqlDbType.TinyInt, 50).Value = SourceID
            Command.Parameters.Add("@CurrencyID", SqlDbType.Int, 50).Value = CurrencyID
            Command.Parameters.Add("@Converted", SqlDbType.Bit, 50).Value = 0
            Command.CommandType = CommandType.StoredProcedure
            Try
                ' There is no Finally. Each failing step rolls back, closes the connection and
                ' returns 0 itself.
                QuotatonID = Convert.ToInt32(Command.ExecuteScalar())
            Catch ex As Exception
                intJobNo = 0
                tran.Rollback()
                Dim strMessage As String = "oeDB , Error 18A "
                ErrorLog.WriteMsg(strMessage, ex, False)
                conn.Close()
                Return intJobNo
            End Try

            Dim dataAd As New SqlDataAdapter

            Dim RecordsCommand As New SqlCommand("oe_quo_itemsinsert", conn, tran)
            RecordsCommand.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50, "ItemNumber")
            RecordsCommand.Parameters.Add("@UnitPrice", SqlDbType.Decimal, 50, "UnitPrice")
            RecordsCommand.Parameters.Add("@Quantity", SqlDbType.Int, 50, "Quantity")
            RecordsCommand.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = QuotatonID
            RecordsCommand.Parameters.Add("@ItemDiscount", SqlDbType.Decimal, 50, "ItemDiscount")
            RecordsCommand.Parameters.Add("@uomID", SqlDbType.Int, 50, "uomID")
            RecordsCommand.CommandType = CommandType.StoredProcedure
            dataAd.UpdateCommand = RecordsCommand
            Try
                dataAd.Update(dtRecords)
                tran.Commit()
            Catch ex As Exception
                intJobNo = 0
                tran.Rollback()
                Dim strMessage As String = "oeDB , Error 18B "
                ErrorLog.WriteMsg(strMessage, ex, False)
                conn.Close()
                Return intJobNo
            End Try
        End If

        ' On conversion only the header row changes; the existing quotation lines stay as they
        ' were.
        If CreateNewQuotation Then
            Dim strSqlQNC As String = " Update oe_quo set Converted=1,AccountID=@AccountID,StatusID=16 where RecordID=@QuoID "
            Dim QNCCommand As New SqlCommand(strSqlQNC, conn, tran)
            QNCCommand.Parameters.Add("@QuoID", SqlDbType.Int, 50).Value = QuotatonID
            QNCCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
            QNCCommand.CommandType = CommandType.Text
            Try
                QNCCommand.ExecuteNonQuery()
                tran.Commit()
            Catch ex As Exception
                intJobNo = 0
                tran.Rollback()
                Dim strMessage As String = "oeDB , Error 18B "
                ErrorLog.WriteMsg(strMessage, ex, False)
                conn.Close()
                Return intJobNo
            End Try
        End If
        conn.Close()
        Return intJobNo
    End Function

    ''' <summary>
    ''' Saves a quotation for a customer with no account, using AccountID 0, SourceID 2 and StatusID
    ''' 1. The header, the lines, and the contact details in oe_quo_nc commit together, only after
    ''' all three succeed. Discount is one percentage for the whole quotation rather than per line.
    ''' Returns True after commit and False after any rollback.
    ''' </summary>
    Shared Function QuotationNCInsert(ByVal dtRecords As DataTable, ByVal QuotationNo As String, ByVal QuotationName As String, ByVal CustomerName As String, ByVal Discount As Decimal, ByVal ShipMethodID As Integer, ByVal eMail As String, ByVal TelNo As String, ByVal Contact As String, ByVal AddLine1 As String, ByVal AddLine2 As String, ByVal AddLine3 As String, ByVal AddPostCode As String, ByVal AddCountry As String, ByVal RegionID As Integer, ByVal taxLocationID As Integer, ByVal TypeID As Integer, ByVal CurrencyID As Integer, ByVal UserID As Integer, ByVal UserS As String) As Boolean
        Dim TotalValue As Decimal
        Dim boolSuccess As Boolean = True
        dtRecords.AcceptChanges()
        Dim ConversionRate As Decimal = curDB.getCurrencyConversionRate(CurrencyID)
        ' A zero or negative rate falls back to 1, so prices are stored unconverted instead of
        ' failing the division.
        If ConversionRate <= 0 Then ConversionRate = 1
        For col = 0 To dtRecords.Rows.Count - 1
            dtRecords.Rows(col)("UnitPrice") = CDec(dtRecords.Rows(col)("UnitPrice")) / ConversionRate
            TotalValue = TotalValue + (dtRecords.Rows(col)("UnitPrice") * dtRecords.Rows(col)("Quantity"))
        Next

        ' Discount becomes a fraction applied once to the total: lines worth 500 with Discount 10
        ' give 450. The same fraction is sent as @ItemDiscount for every line.
        Discount = Discount / 100
        TotalValue = TotalValue - (Discount * TotalValue)

        Dim dataAd As New SqlDataAdapter
        Dim conn As New SqlConnection(My.Settings.connectionString)

        conn.Open()
        Dim tran As SqlTransaction = conn.BeginTransaction()
        Dim QuoteCommand As New SqlCommand("oe_insert_quo", conn, tran)
        QuoteCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = 0
        QuoteCommand.Parameters.Add("@QNo", SqlDbType.NVarChar, 50).Value = QuotationNo
        QuoteCommand.Parameters.Add("@ShipMethodID", SqlDbType.Int, 50).Value = ShipMethodID
        QuoteCommand.Parameters.Add("@QName", SqlDbType.NVarChar, 150).Value = QuotationName
        QuoteCommand.Parameters.Add("@StatusID", SqlDbType.TinyInt, 50).Value = 1
        QuoteCommand.Parameters.Add("@tv", SqlDbType.Decimal, 50).Value = TotalValue
        QuoteCommand.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = ConversionRate
        QuoteCommand.Parameters.Add("@SourceID", SqlDbType.TinyInt, 50).Value = 2
        QuoteCommand.Parameters.Add("@CurrencyID", SqlDbType.Int, 50).Value = CurrencyID
        QuoteCommand.Parameters.Add("@Converted", SqlDbType.Bit, 50).Value = 0

        QuoteCommand.CommandType = CommandType.StoredProcedure
        Dim QuoID As Integer
        Try
            ' The scalar result of oe_insert_quo is taken as the new quotation id, and it ties the
            ' lines and contact details to the header.
            QuoID = Convert.ToInt32(QuoteCommand.ExecuteScalar())
        Catch ex As Exception
            boolSuccess = False
            tran.Rollback()
            Dim strMessage As String = "oeDB , Error 19a "
            ErrorLog.WriteMsg(strMessage, ex, False)
            conn.Close()
            Return False
        End Try

        Dim RecordsCommand As New SqlCommand("oe_quo_itemsinsert", conn, tran)
        RecordsCommand.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50, "ItemNumber")
        RecordsCommand.Parameters.Add("@UnitPrice", SqlDbType.Decimal, 50, "UnitPrice")
        RecordsCommand.Parameters.Add("@Quantity", SqlDbType.Int, 50, "Quantity")
        RecordsCommand.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = QuoID
        RecordsCommand.Parameters.Add("@ItemDiscount", SqlDbType.Decimal, 50).Value = Discount
        RecordsCommand.Parameters.Add("@uomID", SqlDbType.Int, 50, "uomID")
        RecordsCommand.CommandType = CommandType.StoredProcedure
        dataAd.UpdateCommand = RecordsCommand
        Try
            dataAd.Update(dtRecords)
        Catch ex As Exception
            tran.Rollback()
            Dim strMessage As String = "oeDB , Error 19B "
            ErrorLog.WriteMsg(strMessage, ex, False)
            conn.Close()
            Return False
        End Try

        ' The contact details are keyed by the same QuoID. A failure here still rolls back the
        ' header and lines written earlier in the transaction.
        Dim NCCommand As New SqlCommand("oe_quo_nc_insert", conn, tran)
        NCCommand.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = QuoID
        NCCommand.Parameters.Add("@CustomerName", SqlDbType.NVarChar, 125).Value = CustomerName
        NCCommand.Parameters.Add("@email", SqlDbType.NVarChar, 125).Value = eMail
        NCCommand.Parameters.Add("@TelNo", SqlDbType.NVarChar, 75).Value = TelNo
        NCCommand.Parameters.Add("@Contact", SqlDbType.NVarChar, 75).Value = Contact
        NCCommand.Parameters.Add("@AddLine1", SqlDbType.NVarChar, 75).Value = AddLine1
        NCCommand.Parameters.Add("@AddLine2", SqlDbType.NVarChar, 75).Value = AddLine2
        NCCommand.Parameters.Add("@AddLine3", SqlDbType.NVarChar, 75).Value = AddLine3
        NCCommand.Parameters.Add("@AddPostCode", SqlDbType.NVarChar, 75).Value = AddPostCode
        NCCommand.Parameters.Add("@AddCountry", SqlDbType.NVarChar, 75).Value = AddCountry
        NCCommand.Parameters.Add("@RegionID", SqlDbType.Int, 50).Value = RegionID
        NCCommand.Parameters.Add("@TaxLocationID", SqlDbType.Int, 50).Value = taxLocationID
        NCCommand.Parameters.Add("@TypeID", SqlDbType.Int, 50).Value = TypeID
        NCCommand.CommandType = CommandType.StoredProcedure

        Try
            NCCommand.ExecuteNonQuery()
            tran.Commit()
        Catch ex As Exception
            tran.Rollback()
            ErrorLog.WriteMsg("oeDB , Error 19 ", ex, False)
            conn.Close()
            Return False
        End Try

        conn.Close()
        Return True
    End Function

    ''' <summary>
    ''' Loads the lines of one quotation through oe_quo_itemsload.
    ''' </summary>
    Shared Function QuotationItemsLoad(ByVal QuotationID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim tbl As New DataTable("nodata")
        Dim cnSQL As New SqlConnection(My.Settings.connectionString)
        Dim DataAdapter As New SqlDataAdapter
        Dim Command As New SqlCommand("oe_quo_itemsload", cnSQL)
        Command.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = QuotationID
        Command.CommandType = CommandType.StoredProcedure
        DataAdapter.SelectCommand = Command
        Try
            DataAdapter.Fill(tbl)
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 20 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSQL IsNot Nothing Then
                cnSQL.Close()
            End If
        End Try
        Return tbl
    End Function

    Shared Function QuotationHdrs(ByVal fromDate As Date, ByVal tillDate As Date, ByVal rpt As Enum1.Quotations, ByVal AccountID As Integer, ByVal QuoID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim tbl As New DataTable("nodata")
        Dim cnSQL As New SqlConnection(My.Settings.connectionString)
        Dim DataAdapter As New SqlDataAdapter
        Dim Command As New SqlCommand("oe_quo_index_load", cnSQL)
        Command.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        Command.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        Command.Parameters.Add("@SourceID", SqlDbType.Int, 50).Value = rpt
        Command.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        Command.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = QuoID
        Command.CommandType = CommandType.StoredProcedure
        DataAdapter.SelectCommand = Command
        Try
            DataAdapter.Fill(tbl)
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 21 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSQL IsNot Nothing Then
                cnSQL.Close()
            End If
        End Try
        Return tbl
    End Function

    ''' <summary>
    ''' Renames a quotation and, only for SourceID 1 quotations, sets its status. A status of 16 on
    ''' such a quotation also sets Converted to 1. Other sources keep their status and Converted
    ''' flag. Being a Sub, it reports failures only to the log.
    ''' </summary>
    Shared Sub QuotationCurrentHdrUpdate(ByVal QuoID As Integer, ByVal QuotationName As String, ByVal StatusID As Integer, ByVal UserID As Integer, ByVal userS As String)
        Dim sqlStr As String = "Update oe_quo set QName=@QuotationName,StatusID=case when SourceID=1 then @StatusID else StatusID end, Converted =Case when @StatusID=16 and SourceID=1 then 1 else  Converted end where RecordID=@QuoID "
        Dim dataAdp As New SqlDataAdapter
        Dim conn As New SqlConnection(My.Settings.connectionString)
        conn.Open()
        Dim tran As SqlTransaction = conn.BeginTransaction()
        Dim Command As New SqlCommand(sqlStr, conn, tran)

        Command.Parameters.Add("@QuoID", SqlDbType.Int, 50).Value = QuoID
        Command.Parameters.Add("@QuotationName", SqlDbType.NVarChar, 150).Value = QuotationName
        Command.Parameters.Add("@StatusID", SqlDbType.TinyInt, 50).Value = StatusID
        Command.CommandType = CommandType.Text
        Try
            Command.ExecuteNonQuery()
            tran.Commit()
        Catch ex As Exception
            tran.Rollback()
            Dim strMessage As String = "oeDB , Error 22 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Updates the name in oe_quo and the contact fields in oe_quo_nc for the same RecordID. The
    ''' two statements run as one batch with no transaction, so each commits on its own. Returns 99,
    ''' or 0 after an exception. Open sits before the Try.
    ''' </summary>
    Shared Function QuotationProspectiveHdrUpdate(ByVal QuoID As Integer, ByVal QuotationName As String, ByVal Contact As String, ByVal eMail As String, ByVal telNo As String, ByVal CustomerName As String, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim affectedRowsCount As Integer = 99
        Dim sqlStr As String = "Update oe_quo set QName=@QuotationName where RecordID=@QuoID " & _
            "Update oe_quo_nc set Contact=@Contact, TelNo=@TelNo,eMail=@eMail,AccountName=@CustomerName where RecordID=@QuoID "
        Dim dataAdp As New SqlDataAdapter
        Dim conn As New SqlConnection(My.Settings.connectionString)
        conn.Open()
        Dim Command As New SqlCommand(sqlStr, conn)
        Command.Parameters.Add("@QuoID", SqlDbType.Int, 50).Value = QuoID
        Command.Parameters.Add("@QuotationName", SqlDbType.NVarChar, 150).Value = QuotationName
        Command.Parameters.Add("@Contact", SqlDbType.NVarChar, 75).Value = Contact
        Command.Parameters.Add("@TelNo", SqlDbType.NVarChar, 75).Value = telNo
        Command.Parameters.Add("@eMail", SqlDbType.NVarChar, 75).Value = eMail
        Command.Parameters.Add("@CustomerName", SqlDbType.NVarChar, 125).Value = CustomerName
        Command.CommandType = CommandType.Text
        Try
            Command.ExecuteNonQuery()
        Catch ex As Exception
            affectedRowsCount = 0
            Dim strMessage As String = "oeDB , Error 22-1 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return affectedRowsCount
    End Function
    ''' <summary>
    ''' Calls oe_quo_nc_update with the local current time as LastContacted and the Delete value as
    ''' given, committing in its own transaction. Failures are only logged.
    ''' </summary>
    Shared Sub QuotationStatusUpdate(ByVal QuoID As Integer, ByVal Delete As Integer, ByVal UserID As Integer, ByVal userS As String)
        Dim conn As New SqlConnection(My.Settings.connectionString)
        conn.Open()
        Dim tran As SqlTransaction = conn.BeginTransaction()
        Dim Command As New SqlCommand("oe_quo_nc_update", conn, tran)
        Command.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = QuoID
        Command.Parameters.Add("@LastContacted", SqlDbType.DateTime2, 50).Value = Now()
        Command.Parameters.Add("@Delete", SqlDbType.Int, 50).Value = Delete
        Command.CommandType = CommandType.StoredProcedure

        Try
            Command.ExecuteNonQuery()
            tran.Commit()
        Catch ex As Exception
            tran.Rollback()
            Dim strMessage As String = "oeDB , Error 23 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' ItemsOnly returns dt untouched, without opening a connection. CatalogSpec is handled as
    ''' CatalogText and also loads each item's inv_spec lines into a second table. dt
    ''' must not already belong to a DataSet, because Tables.Add rejects a table owned by another
    ''' one.
    ''' </summary>
    Shared Function QuotationAddToDoc(ByVal dt As DataTable, ByVal cat As Enum2.CatalogDisplay, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim tblSelectedItems As New DataSet
        Dim cnSQL As New SqlConnection(My.Settings.connectionString)
        Dim IsComposite As Boolean = False
        If cat = Enum2.CatalogDisplay.ItemsOnly Then
            tblSelectedItems.Tables.Add(dt)
            Return tblSelectedItems
        ElseIf cat = Enum2.CatalogDisplay.CatalogSpec Then
            IsComposite = True
            cat = Enum2.CatalogDisplay.CatalogText
        End If
        Try
            ' One open connection serves every per-row lookup below.
            cnSQL.Open()
            If cat = Enum2.CatalogDisplay.CatalogText Then
                If Not dt.Columns.Contains("Catalog") Then dt.Columns.Add("Catalog", GetType(String))

                ' isnull around the subquery gives '' when inv_cat has no row for the item. More
                ' than one row makes the subquery fail; the Catch logs it, and the DataSet is
                ' returned without dt.
                Dim getItemNoSQLStr As String = "select isnull((Select DisplayDescription from inv_cat where ItemNumber=@ItemNumber),'')"
                Dim ItmNoCommand As SqlCommand
                For Each row As DataRow In dt.Rows
                    ItmNoCommand = New SqlCommand(getItemNoSQLStr, cnSQL)
                    ItmNoCommand.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = row("ItemNumber")
                    ItmNoCommand.CommandType = CommandType.Text
                    row("Catalog") = ItmNoCommand.ExecuteScalar().ToString
                Next
            End If
            ' Commits the added Catalog values, so the returned table carries no pending edits.
            dt.AcceptChanges()
            tblSelectedItems.Tables.Add(dt)
            If IsComposite Then
                Dim sqlStringSpecs As String = " Select ItemNumber, LineDescription from inv_spec where ItemNumber=@ItemNumber  order by recordID"
                Dim tblSpec As New DataTable
                Dim SpecDataAdapter As New SqlDataAdapter
                Dim itmFound As Boolean = False
                ' Spec lines are fetched once per distinct item, by checking tblSpec for rows
                ' already loaded. An item with no spec lines leaves no trace there and is queried
                ' again for each repeated row. Fill appends each item's lines to the same table,
                ' ordered by recordID within the item.
                For Each row As DataRow In dt.Rows
                    itmFound = False
                    Dim itmStr As String = row("ItemNumber").ToString
                    For i = 0 To tblSpec.Rows.Count - 1
                        If itmStr = tblSpec.Rows(i)("ItemNumber") Then itmFound = True
                    Next
                    If Not itmFound Then
                        Dim SpecCommand As New SqlCommand(sqlStringSpecs, cnSQL)
                        SpecCommand.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = itmStr
                        SpecCommand.CommandType = CommandType.Text
                        SpecDataAdapter.SelectCommand = SpecCommand
                        SpecDataAdapter.Fill(tblSpec)
                    End If
                Next
                tblSelectedItems.Tables.Add(tblSpec)
            End If
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 23 - 1"
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSQL IsNot Nothing Then
                cnSQL.Close()
            End If
        End Try
        Return tblSelectedItems
    End Function

    ''' <summary>
    ''' Issues stock directly to a customer. For each row with a positive Quantity, it takes a new
    ''' work order id, writes an ar_oe_lns line with Disp and DispDate already filled plus a
    ''' matching ar_lns record, then debits inventory through inv_dc. All rows share one
    ''' transaction. The first inv_dc result below 99 rolls everything back and is returned.
    ''' Otherwise the method commits and returns 99, or 0 after an exception; a table with no
    ''' positive quantities commits nothing and still returns 99.
    ''' </summary>
    Shared Function IssueUnreservedStock(ByVal dt As DataTable, ByVal SalesOrder As String, ByVal CustomerRef As String, ByVal AccountID As Integer, ByVal tranTypeID As Integer, ByVal OrderTypeID As Integer, ByVal AddressID As Integer, ByVal WarehouseID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim res As Integer = 99
        Dim ConversionRate As Decimal = curDB.getAccountCurrencyConversionRate(AccountID, enum_cust_accs.SalesLedger)
        Dim strSqlInsert As String = ""

        ' Per-row batch. It reads the item's AvgVal and uomID from inv_in, converts @UnitPrice
        ' into stored currency, and takes a fresh id from pro_id's identity for WorkOrderID and
        ' JobNoID in both inserts. ar_lns records the average inventory value as its price. The
        ' closing Select returns the id, which becomes inv_dc's @KeyID.
        strSqlInsert = " Declare  @AvgInvPrice decimal(19,5),@uomID int  Select @AvgInvPrice=AvgVal ,@uomID=uomID from inv_in where ItemNumber=@ItemNumber  " & _
            "Set @UnitPrice=@UnitPrice/@ConversionRate  Declare @WorkOrderID int  insert pro_id(DateRaised)  Values(GETDATE())  set @WorkOrderID=SCOPE_IDENTITY()  " & _
            "Insert ar_oe_lns(SalesOrder, AccountID, UserID, LineDiscount, ItemNumber, LineTypeID, ContractNo, " & _
            " Disp, UnitPrice, DateReq, WorkOrderID, StatusID, DispMethodID, DateRaised, " & _
            " DispDate, OrderPO, AckDate, InvoiceID, ConversionRate,AddressID,IssueID,LocationID,LotID,WorkOrder,SourceID,OrderQty,JobNoID,uomID,uomMultiple,SerialID,uomIDSKU)  " & _
            "Select @SalesOrder,@AccountID,@UserID,@ItemDiscount,@ItemNumber,@OrderTypeID,@ContractNo,@Qty,@UnitPrice,getdate(),@WorkOrderID, 34,-99,getdate(),getdate()," & _
            "@CustomerRef,isnull((Select OrderType from oe_ty where OrderTypeID=@OrderTypeID),0),0,@ConversionRate,@ShipAddressID,-99,@LocationID,@LotID,@WorkOrder,2,@Qty,@WorkOrderID,@uomID,1,0,@uomID " & _
            " Insert  ar_lns(WorkOrderID,StatusID,JobNo,ItemNumber,Rec,UnitPrice,DateRaised,DateCompleted,DateReq,ParentItem,ParentJobNoID," & _
            "OrderQty,ConversionRate,BuildBuy,OrderSourceID,AckDate,SupplierID,CustomerID,PContractNo,AssyQty,LocationID,uomID,uomMultiple,AddressID,LotID,JobNoID,SerialID,uomIDSKU)  " & _
            "values(@WorkOrderID,34,@WorkOrder,@ItemNumber,@Qty,@AvgInvPrice,getdate(),getdate(),getdate(),isnull((Select OrderType from oe_ty where OrderTypeID=@OrderTypeID),0)" & _
            ",0,@Qty,1,2,201,'',-1,@AccountID,'',1,@LocationID,@uomID,1,@ShipAddressID,@LotID,@WorkOrderID,0,@uomID)  Select @WorkOrderID "

        Dim conn As New SqlConnection(My.Settings.connectionString)
        conn.Open()
        Dim tran As SqlTransaction = conn.BeginTransaction()
        Try
            For col = 0 To dt.Rows.Count - 1
                ' Rows with zero or negative Quantity are skipped. ItemDiscount is turned into a
                ' fraction inside dt, so the caller's table changes too.
                If dt.Rows(col)("Quantity") > 0 Then
                    dt.Rows(col)("ItemDiscount") = dt.Rows(col)("ItemDiscount") / 100
                    Dim oeCommand As New SqlCommand(strSqlInsert, conn, tran)
                    oeCommand.Parameters.Add("@SalesOrder", SqlDbType.NVarChar, 50).Value = SalesOrder
                    oeCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
                    oeCommand.Parameters.Add("@UserID", SqlDbType.Int, 50).Value = UserID
                    oeCommand.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = dt.Rows(col)("ItemNumber")
                    oeCommand.Parameters.Add("@OrderTypeID", SqlDbType.TinyInt, 50).Value = OrderTypeID
                    oeCommand.Parameters.Add("@ContractNo", SqlDbType.NVarChar, 50).Value = dt.Rows(col)("ContractNo")
                    oeCommand.Parameters.Add("@Qty", SqlDbType.Int, 50).Value = dt.Rows(col)("Quantity")
                    oeCommand.Parameters.Add("@UnitPrice", SqlDbType.Decimal, 50).Value = dt.Rows(col)("UnitPrice")
                    oeCommand.Parameters.Add("@ItemDiscount", SqlDbType.Decimal, 50).Value = dt.Rows(col)("ItemDiscount")
                    oeCommand.Parameters.Add("@WorkOrder", SqlDbType.NVarChar, 50).Value = dt.Rows(col)("LineNo")
                    oeCommand.Parameters.Add("@CustomerRef", SqlDbType.NVarChar, 75).Value = CustomerRef
                    oeCommand.Parameters.Add("@LocationID", SqlDbType.Int, 50).Value = dt.Rows(col)("LocationID")
                    oeCommand.Parameters.Add("@ShipAddressID", SqlDbType.Int, 50).Value = AddressID
                    oeCommand.Parameters.Add("@LotID", SqlDbType.Int, 50).Value = 0
                    oeCommand.Parameters.Add("@ConversionRate", SqlDbType.Decimal, 50).Value = ConversionRate
                    oeCommand.CommandType = CommandType.Text
                    Dim intKeyID As Integer = Convert.ToInt32(oeCommand.ExecuteScalar())
                    Dim inventoryCommand As New SqlCommand("inv_dc", conn, tran)
                    inventoryCommand.Parameters.Add("@ItemNumber", SqlDbType.VarChar, 50).Value = dt.Rows(col)("ItemNumber")
                    inventoryCommand.Parameters.Add("@LogType", SqlDbType.VarChar, 50).Value = "Debit"
                    inventoryCommand.Parameters.Add("@Qty", SqlDbType.Int, 50).Value = dt.Rows(col)("Quantity")
                    inventoryCommand.Parameters.Add("@LocationID", SqlDbType.Int, 50).Value = dt.Rows(col)("LocationID")
                    inventoryCommand.Parameters.Add("@TransactionTypeID", SqlDbType.TinyInt, 50).Value = tranTypeID
                    inventoryCommand.Parameters.Add("@Reference", SqlDbType.NVarChar, 75).Value = dt.Rows(col)("LineNo")
                    inventoryCommand.Parameters.Add("@UnitCreditValue", SqlDbType.Decimal, 50).Value = 0
                    inventoryCommand.Parameters.Add("@BranchID", SqlDbType.Int, 50).Value = 0
                    inventoryCommand.Parameters.Add("@KeyID", SqlDbType.Int, 50).Value = intKeyID
                    inventoryCommand.CommandType = CommandType.StoredProcedure
                    ' inv_dc's scalar result is a status: 99 or more continues, anything lower
                    ' aborts the whole issue. The Return inside the Try still runs Finally, which
                    ' closes the connection.
                    res = Convert.ToInt32(inventoryCommand.ExecuteScalar())
                    If res < 99 Then
                        tran.Rollback()
                        Return res
                    End If
                End If
            Next
            tran.Commit()
        Catch ex As Exception
            res = 0
            tran.Rollback()
            Dim strMessage As String = "oeDB , Error 24 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If conn IsNot Nothing Then conn.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Lists dispatched lines of one LineTypeID in the date range, with the invoice number when
    ''' linked, ordered by WorkOrderID. With an account, rows are limited to it, and UnitPrice is
    ''' multiplied by ConversionRate because AccountSelect sits between w.UnitPrice and its alias.
    ''' Without one, stored prices are shown for every account.
    ''' </summary>
    Shared Function loadConsHistory(ByVal fromDate As Date, ByVal tillDate As Date, ByVal AccountID As Integer, ByVal OrderTypeID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim tblCons As New DataTable("nodata")
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim consDataAdapter As New SqlDataAdapter

        Dim strSQL As String
        Dim accountFilter As String = ""
        Dim AccountSelect As String = ""

        If AccountID > 0 Then
            accountFilter = " and w.AccountID=@AccountID"
            AccountSelect = "*w.ConversionRate "
        End If

        strSQL = " Select w.DispDate as [Date],w.WorkOrder as [LineNo],w.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as Description,w.ContractNo,w.Disp as Quantity,w.UnitPrice " & _
        AccountSelect & " as UnitPrice,w.LineDiscount,isnull(sj.InvoiceNo,dbo.str_label_gen('NF')) as InvoiceNo,w.WorkOrderID " & _
        " from ar_oe_lns w   left join sj_jr_trn sj on w.InvoiceID=sj.TransactionID " & _
        " left join inv_in inv on w.ItemNumber=inv.ItemNumber " & _
        " where w.DispDate between @fromDate and @tillDate and w.LineTypeID=@OrderTypeID " & accountFilter & _
        " order by w.WorkOrderID "
        Dim tblQCommand As New SqlCommand(strSQL, conn)
        tblQCommand.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        tblQCommand.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        tblQCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        tblQCommand.Parameters.Add("@OrderTypeID", SqlDbType.TinyInt, 50).Value = OrderTypeID
        tblQCommand.CommandType = CommandType.Text
        consDataAdapter.SelectCommand = tblQCommand
        Try
            consDataAdapter.Fill(tblCons)
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 25 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return tblCons
    End Function

    Shared Function loadDiscounts(ByVal fromDate As Date, ByVal tillDate As Date, ByVal rptType As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

        Dim strSqlDisc As String = ""
        If rptType = 1 Then
            strSqlDisc = " Select Code,CodeDescription as [Description],Percentage,TotalCost ,isnull(LastUpdated,DateRaised) as LastUpdated,DateRaised as Created,RecordID,convert(int,StatusID) as StatusID " & _
                " from oe_disc  order by StatusID desc,RecordID desc"
        ElseIf rptType = 2 Then
            strSqlDisc = " Select jr.DateRaised as [Date],isnull(disc.Code,dbo.str_label_gen('NF')) as [Code],jr.JrNo as Jr,jr.Reference as SalesRef,jr.Value" & _
                ", jr.Posted,jr.TransactionID " & _
                " from ar_discsp_jr jr " & _
                " left join oe_disc disc on jr.codeID=disc.RecordID " & _
                " order by jr.DateRaised"
        ElseIf rptType = 3 Then
            strSqlDisc = "Declare @posted bit=0  Select isnull(disc.Code,dbo.str_label_gen('NF')) as [Code],jr.JrNo as Jr,jr.Reference as SalesRef,jr.Value" & _
                ", jr.Posted,jr.TransactionID " & _
                " from ar_discsp_jr jr " & _
                " left join oe_disc disc on jr.codeID=disc.RecordID " & _
                " where jr.Posted= @posted " & _
                " order by jr.DateRaised"
        End If

        Dim tblDisc As New DataTable("nodata")
        Dim conn As New SqlConnection(My.Settings.connectionString)
        Dim discDataAdapter As New SqlDataAdapter
        Dim tblQCommand As New SqlCommand(strSqlDisc, conn)
        tblQCommand.CommandType = CommandType.Text
        discDataAdapter.SelectCommand = tblQCommand
        Try
            discDataAdapter.Fill(tblDisc)
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 26 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return tblDisc
    End Function
    ''' <summary>
    ''' Maintains oe_disc records by updateAction: update, delete or insert. Insert stores the name
    ''' and description with StatusID 23 and returns the new RecordID; update and delete return 99.
    ''' An exception, including from an unrecognised action whose SQL stays empty, returns 0. Open
    ''' sits before the Try, so a connection error throws to the caller.
    ''' </summary>
    Shared Function DiscountUpdate(ByVal recordID As Integer, ByVal discName As String, ByVal disDescription As String, ByVal StatusID As Integer, ByVal Percentage As Decimal, ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim affectedRowsCount As Integer = 99

        Dim strSQLString As String = ""
        If updateAction = "update" Then
            strSQLString = " update oe_disc set Code=@discName,StatusID=@StatusID,CodeDescription=@discDescription,Percentage=@Percentage,LastUpdated=getdate() where RecordID=@RecordID " & _
                " if (@StatusID=22) Begin update oe_disc_jr set StatusID=23 where RecordID<>@RecordID End"
        ElseIf updateAction = "delete" Then
            strSQLString = " Delete oe_disc where RecordID=@RecordID"
        ElseIf updateAction = "insert" Then
            strSQLString = " insert oe_disc(Code,StatusID,CodeDescription,LastUpdated,DateRaised) " & _
                " Values(@discName,23,@discDescription,getdate(),getdate()) " & _
                " Select Scope_Identity() "
        End If

        Dim conn As New SqlConnection(My.Settings.connectionString)
        conn.Open()
        Dim discCommand As New SqlCommand(strSQLString, conn)
        discCommand.Parameters.Add("@discName", SqlDbType.NVarChar, 50).Value = discName
        discCommand.Parameters.Add("@discDescription", SqlDbType.NVarChar, 250).Value = disDescription
        discCommand.Parameters.Add("@StatusID", SqlDbType.TinyInt, 50).Value = StatusID
        discCommand.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = recordID
        discCommand.Parameters.Add("@Percentage", SqlDbType.Decimal, 50).Value = Percentage
        discCommand.CommandType = CommandType.Text
        Try
            If updateAction = "insert" Then
                affectedRowsCount = Convert.ToInt32(discCommand.ExecuteScalar())
            Else
                discCommand.ExecuteNonQuery()
            End If
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 27 "
            ErrorLog.WriteMsg(strMessage, ex, False)
            affectedRowsCount = 0
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return affectedRowsCount
    End Function

    ''' <summary>
    ''' Returns the oe_vcr_jr row for one RecordID, with its value, amount used and EffectiveTill.
    ''' </summary>
    Shared Function VoucherVerify(ByVal RecordID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

        Dim strSQLString As String = " Select v.DateRaised as [Date],v.RecordID as [No],v.CodeDescription as [Description],v.Code " & _
            ",v.AccountNo, v.Value,v.Used, v.EffectiveTill " & _
            " from oe_vcr_jr v " & _
            " where v.RecordID=@RecordID"
        Dim dataTable As New DataTable("nodata")
        Dim sqlConn As New SqlConnection(My.Settings.connectionString)
        Dim dataAdapter As New SqlDataAdapter
        Dim dataCommand As New SqlCommand(strSQLString, sqlConn)

        dataCommand.Parameters.Add("@RecordID", SqlDbType.Int, 50).Value = RecordID
        dataCommand.CommandType = CommandType.Text
        dataAdapter.SelectCommand = dataCommand
        Try
            dataAdapter.Fill(dataTable)
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 31 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If sqlConn IsNot Nothing Then
                sqlConn.Close()
            End If
        End Try
        Return dataTable
    End Function

    ''' <summary>
    ''' Loads voucher data selected by filterID. 0 and 1 list issued vouchers from oe_vcr.
    ''' DateRange, Unposted and AnyCustomer read the ar_vcr_jr usage journal. 5 lists the voucher
    ''' types in oe_vcr_ty. Any other value leaves the SQL empty and the table empty after a logged
    ''' error.
    ''' </summary>
    Shared Function VoucherJournalLoad(ByVal fromDate As Date, ByVal tillDate As Date, ByVal AccountID As Integer, ByVal filterID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim strSQLString As String = ""
        If filterID = 0 Then
            Dim VoucherReportFilter As String = ""
            ' Vouchers with AccountID 0 belong to no single account, so a chosen account's list
            ' includes them. Customer shows them as 'Any Customer', and AccountNo shows -1.
            If AccountID > 0 Then VoucherReportFilter = " where v.AccountID=@AccountID or v.AccountID=0 "
            strSQLString = " Select v.DateRaised as [Date],isnull(ty.Code,dbo.str_label_gen('NF')) as [Code] " & _
            ",isnull(ty.CodeDescription,dbo.str_label_gen('NF')) as [Description] ,case when v.AccountID >0 then isnull(sl.AccountName,dbo.str_label_gen('NF'))+' ('" & _
            "+convert(varchar(50),v.AccountID)+')' else 'Any Customer' end as Customer " & _
            ",v.Value,v.Used, v.EffectiveTill, case when v.AccountID=0 then -1 else v.AccountID end as AccountNo,v.RecordID " & _
            " from oe_vcr v  left join oe_vcr_ty ty on v.CodeID=ty.CodeID " & _
            " left join sl_acc sl on v.AccountId=sl.AccountID " & VoucherReportFilter & _
            " order by v.DateRaised desc"
        ElseIf filterID = 1 Then
            strSQLString = " Select v.DateRaised as [Date],isnull(ty.Code,dbo.str_label_gen('NF')) as [Code] " & _
            ",isnull(ty.CodeDescription,dbo.str_label_gen('NF')) as [Description], v.Value,v.Used, v.EffectiveTill, v.RecordID,v.AccountID as AccountNo " & _
            " from oe_vcr v  left join oe_vcr_ty ty on v.CodeID=ty.CodeID " & _
            " where v.AccountID=@AccountID OR v.AccountID=0 " & _
            " order by v.DateRaised"
        ElseIf filterID = Enum1.jrSummaryFilter.DateRange OrElse filterID = Enum1.jrSummaryFilter.Unposted Then
            Dim whereFilter As String = ""
            Dim whereFilterAccount As String = ""
            If AccountID > 0 Then whereFilterAccount = " and v.AccountID=@AccountID"
            ' Unposted ignores the dates, while DateRange filters on UsageDate; both can be
            ' narrowed to one account. @posted is a batch variable fixed at 0, not a bound
            ' parameter.
            If filterID = Enum1.jrSummaryFilter.Unposted Then
                whereFilter = " where v.Posted= @posted" & whereFilterAccount
            ElseIf filterID = Enum1.jrSummaryFilter.DateRange Then
                whereFilter = " where v.UsageDate between @fromDate and @tillDate " & whereFilterAccount
            End If

            strSQLString = "Declare @posted bit=0  Select v.UsageDate as [Date],v.JrNo as Jr,v.Code,isnull(sl.AccountName,dbo.str_label_gen('NF'))+' ('+convert" & _
                "(varchar(50),v.AccountID)+')' " & _
                " as Customer, v.Reference as SalesRef ,v.Value,v.Used,v.Posted,v.AccountID as AccountNo,v.TransactionID " & _
                " from ar_vcr_jr v " & _
                " left join sl_acc sl on v.AccountId=sl.AccountID " & whereFilter & _
                " order by v.UsageDate"
        ElseIf filterID = Enum1.jrSummaryFilter.AnyCustomer Then
            ' Lists every unposted journal row without an account filter or customer name.
            strSQLString = "Declare @posted bit=0  Select v.UsageDate as [Date],v.JrNo as Jr,v.Code, v.Reference as SalesRef " & _
            ",v.Value,v.Used,v.Posted,v.AccountID as AccountNo,v.TransactionID " & _
            " from ar_vcr_jr v " & _
            " where v.Posted= @posted "

        ElseIf filterID = 5 Then
            strSQLString = " Select CodeID,Code,CodeDescription as VoucherName,Value,Used as Usage, Archived" & _
            ",DateRaised as Created,LastUpdated from oe_vcr_ty order by DateRaised desc"
        End If
        Dim jrDataTable As New DataTable("nodata")
        Dim cnSQL As New SqlConnection(My.Settings.connectionString)
        Dim jrDataAdapter As New SqlDataAdapter
        Dim jrCommand As New SqlCommand(strSQLString, cnSQL)
        jrCommand.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        jrCommand.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        jrCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        jrCommand.CommandType = CommandType.Text
        jrDataAdapter.SelectCommand = jrCommand
        Try
            jrDataAdapter.Fill(jrDataTable)
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 32 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSQL IsNot Nothing Then
                cnSQL.Close()
            End If
        End Try
        Return jrDataTable
    End Function
    ''' <summary>
    ''' For insert, issues a new voucher of type CodeID to AccountID, copying the type's Value, and
    ''' returns the new RecordID. For delete, removes the voucher and returns RecordID unchanged.
    ''' Failures, and any other updateAction (which executes nothing), return the RecordID passed
    ''' in.
    ''' </summary>
    Shared Function VoucherRecordUpdate(ByVal RecordID As Integer, ByVal CodeID As Integer, ByVal AccountID As Integer, ByVal Days As Integer, ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim strSQLString As String = ""
        Dim aDate As DateTime = Now
        Dim endOfDay As New DateTime(aDate.Year, Now.Month, Now.Day, 23, 59, 59, 999)

        If updateAction = "insert" Then
            ' EffectiveTill is the end of today plus Days: Days 30 gives 23:59:59.999 thirty days
            ' from today, and Days 0 expires tonight.
            endOfDay = endOfDay.AddDays(Days)
            ' With no oe_vcr_ty row for CodeID, nothing is inserted and SCOPE_IDENTITY is NULL.
            ' The conversion below then throws, and the caller gets its own RecordID back after a
            ' logged error.
            strSQLString = "insert oe_vcr (AccountID,Value,Used,DateRaised,EffectiveTill,CodeID ) " & _
                " Select @AccountID,Value,0,getdate(),@EffectiveTill,@CodeID from oe_vcr_ty where CodeID=@CodeID " & _
                " Select Scope_Identity()"
        ElseIf updateAction = "delete" Then
            strSQLString = "delete oe_vcr where RecordID=@RecordID"
        End If

        Dim cnSQL As New SqlConnection(My.Settings.connectionString)
        Dim vcrCommand As New SqlCommand(strSQLString, cnSQL)

        vcrCommand.Parameters.Add("@RecordID", SqlDbType.BigInt, 50).Value = RecordID
        vcrCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        vcrCommand.Parameters.Add("@CodeID", SqlDbType.Int, 50).Value = CodeID
        vcrCommand.Parameters.Add("@EffectiveTill", SqlDbType.DateTime2, 50).Value = endOfDay
        vcrCommand.CommandType = CommandType.Text
        Try
            cnSQL.Open()
            If updateAction = "insert" Then
                ' The new id arrives as a decimal, is converted to Long, and is then stored in the
                ' Integer RecordID.
                RecordID = Convert.ToInt64(vcrCommand.ExecuteScalar())
            ElseIf updateAction = "delete" Then
                vcrCommand.ExecuteNonQuery()
            End If
        Catch ex As Exception
            Dim strMessage As String = "oeDB , Error 33 "
            ErrorLog.WriteMsg(strMessage, ex, False)
        Finally
            If cnSQL IsNot Nothing Then
                cnSQL.Close()
            End If
        End Try
        Return RecordID
    End Function

End Class
