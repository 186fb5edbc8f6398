' Runs the accounting report and graph queries and hands back their rows as DataSets or
' DataTables. Each public method builds a connection from My.Settings.connectionString and either
' names a stored procedure or assembles SQL text from fixed fragments picked by its arguments. It
' binds dates and ids as parameters, then fills the result through a SqlDataAdapter, or reads a
' single scalar for the previous-balance lookup. Failures are written to ErrorLog under a numbered
' tag and swallowed, so callers receive whatever was filled, often nothing. The trend methods
' first store an interval choice in two shared fields, which the private SQL builders then read,
' so those fields must be set before a builder runs. The ageing path reads its band sizes from
' AdminDB settings, and the ledger activity summaries put an ageing table in front of their
' procedure results.
Imports gartara

''' <summary>
''' Every member is Shared, so the class is used without instances. Apart from the two interval
''' fields, nothing persists between calls, and each method builds and discards its own connection,
''' adapter and command.
''' </summary>
Public Class accRptDB
    ''' <summary>
    ''' Interval key passed to oeDB.GraphTableSelect: "7Day" when a trend is weekly and "6Month"
    ''' otherwise. BankTrends and JournalTrends write it before calling a graph SQL builder, and
    ''' those builders read it, so the value in use is whatever the most recent trend call stored.
    ''' </summary>
    Private Shared graphInterval As String = ""
    ''' <summary>
    ''' Select-list fragment that produces the label column of a graph result: [Day] through
    ''' dbo.str_datefromparts_wkDay or [Month] through dbo.str_mthname_abrv. It is spliced verbatim
    ''' into the final Select of the five graph builders and is set alongside graphInterval.
    ''' </summary>
    Private Shared StringIntervalName As String = ""


    ''' <summary>
    ''' Loads the ledger status report from gl_rpt_gl_load. The procedure receives the date range
    ''' and TypeID, and every result set it returns becomes a table of the returned DataSet.
    ''' </summary>
    Public Shared Function glStatus(ByVal AccountID As Integer, ByVal TypeID As Integer, ByVal fromDate As Date, ByVal tillDate As Date, ByVal UserID As Integer, ByVal userS As String) As DataSet


        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("gl_rpt_gl_load", conn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate

        cmd.Parameters.Add("@TypeID", SqlDbType.Int, 50).Value = TypeID
        cmd.CommandType = CommandType.StoredProcedure
        da.SelectCommand = cmd

        Dim ds As New DataSet
        Try
            ' Fill opens the closed connection itself and closes it when done, so the method never
            ' calls Open.
            da.Fill(ds)
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "accRptDB , Error 1"
            ' Errors are logged under this tag and not rethrown. The DataSet returned below is
            ' then empty or holds only the tables filled before the failure, and the caller cannot
            ' tell that apart from a report with no rows.
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        Finally
            conn.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Picks the year-end procedure from rptType: "trial" runs gl_rpt_trb_load, "prftl" runs
    ''' gl_rpt_prls_load and "balsh" runs gl_rpt_balsh_load, each with the same date range. Any
    ''' other value leaves the command text empty, so Fill fails, the error is logged as Error 2 and
    ''' an empty DataSet comes back.
    ''' </summary>
    Public Shared Function glEOYSheet(ByVal rptType As String, ByVal fromDate As Date, ByVal tillDate As Date, ByVal UserID As Integer, ByVal userS As String) As DataSet

        Dim sqlstring As String = ""
        If rptType = "trial" Then
            sqlstring = "gl_rpt_trb_load"
        ElseIf rptType = "prftl" Then
            sqlstring = "gl_rpt_prls_load"
        ElseIf rptType = "balsh" Then
            sqlstring = "gl_rpt_balsh_load"

        End If
        Dim conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlstring, conn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        cmd.CommandType = CommandType.StoredProcedure
        da.SelectCommand = cmd


        Dim ds As New DataSet
        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "accRptDB , Error 2"
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try

        Return ds
    End Function


    ''' <summary>
    ''' Runs gl_rpt_topost with no parameters, so its result depends solely on the data the
    ''' procedure reads.
    ''' </summary>
    Public Shared Function trialBalSheetLedgerPost(ByVal UserID As Integer, ByVal userS As String) As DataSet


        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter

        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("gl_rpt_topost", conn)
        cmd.CommandType = CommandType.StoredProcedure
        da.SelectCommand = cmd

        Dim ds As New DataSet
        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "accRptDB , Error 3"
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Returns the result of gl_rpt_bal for one account as a table created with the name "nodata".
    ''' Filling a DataTable keeps that name and loads only the first result set into it. On failure
    ''' the same empty, named table is returned.
    ''' </summary>
    Public Shared Function rptBal(ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter

        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("gl_rpt_bal", conn)
        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        cmd.CommandType = CommandType.StoredProcedure
        Dim dt As New DataTable("nodata")
        Try
            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "accRptDB , Error 5"
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function

    Public Shared Function BankTrends(ByVal filter As gartara.Enum1.BankReports, ByVal fromDate As Date, ByVal tillDate As Date, ByVal isWeek As Boolean, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim iw As Integer = 0
        Dim dt As New DataTable("nodata")
        ' The weekly branch writes the shared fields that sqlGraphBankTrends reads and sets iw to
        ' 1, which makes the SQL keep the day of month in its grouping. The monthly branch leaves
        ' iw at 0, so all days of a month fall into day 1. MinimumCapacity only reserves room for
        ' the expected 7 or 6 rows and does not limit how many rows Fill adds.
        If isWeek = True Then
            dt.MinimumCapacity = 7
            iw = 1
            graphInterval = "7Day"
            StringIntervalName = "dbo.str_datefromparts_wkDay(yr,Mth,MthDay) as [Day]"
        Else
            dt.MinimumCapacity = 6
            graphInterval = "6Month"
            StringIntervalName = "  dbo.str_mthname_abrv(Mth) as [Month]"
        End If
        ' Maps the report filter onto a condition on gl_acc_trn, aliased c. The four ledger
        ' filters each select a single Ledger value; the three all-transaction filters exclude
        ' TrnTypeID 8, with payments out also requiring a negative Value and payments in a
        ' positive one. A filter not listed leaves the fragment empty, so every transaction in the
        ' range on accounts of type 9 or 10 is counted.
        Dim sqlLedgerFilter As String = ""
        If filter = Enum1.BankReports.PaymentsToSuppliers Then
            sqlLedgerFilter = " and c.Ledger= 2"
        ElseIf filter = Enum1.BankReports.PaymentsFromCustomers Then
            sqlLedgerFilter = " and c.Ledger= 3"
        ElseIf filter = Enum1.BankReports.OtherExpenses Then
            sqlLedgerFilter = " and c.Ledger= 22"
        ElseIf filter = Enum1.BankReports.OtherIncomeAndDeposits Then
            sqlLedgerFilter = " and c.Ledger= 33"
        ElseIf filter = Enum1.BankReports.AllTransactionsExludeTransfers Then
            sqlLedgerFilter = " and c.TrnTypeID<>8 "
        ElseIf filter = Enum1.BankReports.AllPaymentsOutExludeTransfers Then
            sqlLedgerFilter = " and c.TrnTypeID<>8 and c.Value<0 "
        ElseIf filter = Enum1.BankReports.AllPaymentsInExludeTransfers Then
            sqlLedgerFilter = " and c.TrnTypeID<>8 and c.Value>0 "
        End If

        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        ' sqlGraphBankTrends is called here, after the interval branch above, because it reads
        ' graphInterval and StringIntervalName. Building the text before setting them would use
        ' the values left by a previous call.
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlGraphBankTrends(sqlLedgerFilter), conn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        ' Bound as TinyInt 0 or 1 and compared with 1 inside the SQL case expressions, which
        ' decide whether the day of month is part of the period key.
        cmd.Parameters.Add("@IsWeek", SqlDbType.TinyInt, 50).Value = iw
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd

        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "accRptDB , Error 6"
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function

    Private Shared Function sqlGraphBankTrends(ByVal sqlLedgerFilter As String) As String

        Dim strSQL As String
        strSQL = oeDB.GraphTableSelect(graphInterval, "PaidIn decimal(19,2),PaidOut decimal(19,2)") _
        & " insert @temp(Yr,Mth,MthDay,PaidIn,PaidOut) " _
        & " Select datepart(yy,c.DateRaised),datepart(m,c.DateRaised)," _
        & "case when @isWeek=1 then  datepart(d,c.DateRaised) else 1 end ," _
         & "sum(case when c.Value <0 then abs(c.Value) end),sum(case when c.Value >0 then c.Value end) " _
         & " from gl_acc_trn c " _
         & " join gl_acc gl on c.AccountID=gl.AccountID  " _
         & " where c.DateRaised  between @fromDate and @tillDate " _
         & " and (gl.AccountTypeID between 9 and  10) " _
         & sqlLedgerFilter _
         & " Group by datepart(yy,c.DateRaised),datepart(m,c.DateRaised), case when @isWeek=1 then datepart(d,c.DateRaised) else 1 end  " _
        & "	Select  " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(sum(PaidIn),0) as [PaidIn],isnull(sum(PaidOut),0) as PaidOut	 from @temp	 Group by Yr,Mth,MthDay  Order By Yr,Mth,MthDay"

        Return strSQL
    End Function

    ''' <summary>
    ''' Returns a chart series for the journal type named by rptType, or an ageing table for the
    ''' three ageing types. For the period types it sets the shared interval fields, asks one of the
    ''' graph builders for SQL, and runs it with the date range, account id and week flag bound as
    ''' parameters. The result has a label column, [Date] and the value columns of the chosen
    ''' builder.
    ''' </summary>
    Public Shared Function JournalTrends(ByVal fromDate As Date, ByVal tillDate As Date, ByVal rptType As String, ByVal OptionalAccountID As Integer, ByVal isWeek As Boolean, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim sqlstring As String = ""
        Dim sqlstringAccID As String = ""
        Dim sqlConversionRate As String = ""
        ' A nonzero account id restricts rows to that account and multiplies each amount by its
        ' c.ConversionRate before summing. With 0, all accounts are summed on their stored amounts
        ' with no rate applied. For example, Net 100 at rate 1.2 on the chosen account contributes
        ' 120 instead of 100.
        If OptionalAccountID <> 0 Then
            sqlstringAccID = " and c.AccountID=@AccountID "
            sqlConversionRate = "c.ConversionRate*"
        End If
        Dim iw As Integer = 0
        Dim dt As New DataTable("nodata")
        If isWeek = True Then
            dt.MinimumCapacity = 7
            iw = 1
            graphInterval = "7Day"
            StringIntervalName = "dbo.str_datefromparts_wkDay(yr,Mth,MthDay) as [Day]"
        Else
            dt.MinimumCapacity = 6
            graphInterval = "6Month"
            StringIntervalName = "  dbo.str_mthname_abrv(Mth) as [Month]"
        End If
        ' Dispatch on rptType: "sj", "pj", "cn" and "dn" chart one table each (sj_jr_trn,
        ' pj_jr_trn, sj_rj_trn, pj_rj_trn), while "sjpj", "sjcn" and "pjdn" chart two tables side
        ' by side. An unrecognised value leaves sqlstring empty, so Fill fails, Error 6 is logged
        ' and the empty table is returned.
        If rptType = "sj" Then
            sqlstring = sqlGraphJournal("sj_jr_trn", sqlstringAccID, sqlConversionRate)
        ElseIf rptType = "pj" Then
            sqlstring = sqlGraphJournal("pj_jr_trn", sqlstringAccID, sqlConversionRate)
        ElseIf rptType = "cn" Then
            sqlstring = sqlGraphJournal("sj_rj_trn", sqlstringAccID, sqlConversionRate)
        ElseIf rptType = "dn" Then
            sqlstring = sqlGraphJournal("pj_rj_trn", sqlstringAccID, sqlConversionRate)
        ElseIf rptType = "sjpj" Then
            ' The combined sj/pj chart passes empty fragments, so the account filter and
            ' conversion rate are dropped even when an account id was given.
            sqlstring = sqlGraph2Journal("sj_jr_trn", "pj_jr_trn", "", "")
        ElseIf rptType = "sjcn" Then
            sqlstring = sqlGraph2Journal("sj_jr_trn", "sj_rj_trn", sqlstringAccID, sqlConversionRate)
        ElseIf rptType = "pjdn" Then
            sqlstring = sqlGraph2Journal("pj_jr_trn", "pj_rj_trn", sqlstringAccID, sqlConversionRate)
        ElseIf rptType = "sj_age" Then
            ' The ageing types return straight away with the table from JournalAgeingTrends. The
            ' date range, isWeek and the interval fields set above play no part in them, and
            ' "sjpj_age" is always run across all accounts.
            Return JournalAgeingTrends(rptType, OptionalAccountID, UserID, userS)
        ElseIf rptType = "pj_age" Then
            Return JournalAgeingTrends(rptType, OptionalAccountID, UserID, userS)
        ElseIf rptType = "sjpj_age" Then
            Return JournalAgeingTrends(rptType, 0, UserID, userS)
        ElseIf rptType = "gl_summary" Then
            ' "gl_summary" and "gl_summary_2y" build identical SQL here. sqlGraphGL filters on
            ' @AccountID unconditionally, so these types chart the account passed in, and with 0
            ' they match account id 0 only.
            sqlstring = sqlGraphGL()
        ElseIf rptType = "gl_summary_2y" Then
            sqlstring = sqlGraphGL()
        ElseIf rptType = "bad_debt" Then
            sqlstring = sqlGraphBadDebt(sqlstringAccID, sqlConversionRate)
        End If

        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlstring, conn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        ' @AccountID and @IsWeek are bound for every type, including texts that never mention
        ' them; only the SQL text decides whether they take effect.
        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = OptionalAccountID
        cmd.Parameters.Add("@IsWeek", SqlDbType.TinyInt, 50).Value = iw
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd

        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "accRptDB , Error 6"
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function

    Private Shared Function sqlGraphJournal(ByVal sqlJournalTable As String, ByVal sqlAccountID As String, ByVal sqlConversionRate As String) As String
        Dim strSQL As String
        strSQL = oeDB.GraphTableSelect(graphInterval, "NetValue decimal(19,2),Shipping decimal(19,2),Tax decimal(19,2)") _
        & " insert @temp(Yr,Mth,MthDay,NetValue,Shipping,Tax) " _
        & " Select datepart(yy,c.DateRaised),datepart(m,c.DateRaised)," _
        & "case when @isWeek=1 then  datepart(d,c.DateRaised) else 1 end ," _
         & "Sum(" & sqlConversionRate & "c.Net),sum(" & sqlConversionRate & "c.Shipping), sum(" & sqlConversionRate & "c.Tax) " _
         & " from " & sqlJournalTable & " c " _
         & " where c.DateRaised  between @fromDate and @tillDate " _
         & sqlAccountID _
         & " Group by datepart(yy,c.DateRaised),datepart(m,c.DateRaised), case when @isWeek=1 then datepart(d,c.DateRaised) else 1 end  " _
        & "	Select  " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(sum(NetValue),0) as [Net],isnull(sum(Shipping),0) as Shipping,isnull(sum(Tax),0) as Tax	 from @temp	 Group by Yr,Mth,MthDay  Order By Yr,Mth,MthDay"

        Return strSQL
    End Function
    Private Shared Function sqlGraph2Journal(ByVal sqlJournalTable As String, ByVal sqlJournalTable2 As String, ByVal sqlAccountID As String, ByVal sqlConversionRate As String) As String
        Dim strSQL As String
        strSQL = oeDB.GraphTableSelect(graphInterval, "NetValue decimal(19,2),Shipping decimal(19,2),Tax decimal(19,2),NetValue2 decimal(19,2),Shipping2 decimal(19,2),Tax2 decimal(19,2)") _
        & " insert @temp(Yr,Mth,MthDay,NetValue,Shipping,Tax) " _
        & " Select datepart(yy,c.DateRaised),datepart(m,c.DateRaised)," _
        & "case when @isWeek=1 then  datepart(d,c.DateRaised) else 1 end ," _
         & "Sum(" & sqlConversionRate & "c.Net),sum(" & sqlConversionRate & "c.Shipping), sum(" & sqlConversionRate & "c.Tax) " _
         & " from " & sqlJournalTable & " c " _
         & " where c.DateRaised  between @fromDate and @tillDate  " _
         & sqlAccountID _
         & " Group by datepart(yy,c.DateRaised),datepart(m,c.DateRaised), case when @isWeek=1 then datepart(d,c.DateRaised) else 1 end  " _
        & " insert @temp(Yr,Mth,MthDay,NetValue2,Shipping2,Tax2) " _
        & " Select datepart(yy,c.DateRaised),datepart(m,c.DateRaised)," _
        & "case when @isWeek=1 then  datepart(d,c.DateRaised) else 1 end ," _
         & "Sum(" & sqlConversionRate & "c.Net),sum(" & sqlConversionRate & "c.Shipping), sum(" & sqlConversionRate & "c.Tax) " _
         & " from " & sqlJournalTable2 & " c " _
         & " where c.DateRaised  between @fromDate and @tillDate  " _
         & sqlAccountID _
         & " Group by datepart(yy,c.DateRaised),datepart(m,c.DateRaised), case when @isWeek=1 then datepart(d,c.DateRaised) else 1 end  " _
        & "	Select  " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(sum(NetValue),0) as [Net],isnull(sum(Shipping),0) as Shipping,isnull(sum(Tax),0) as Tax,isnull(sum(NetValue2),0) as [Net2],isnull(sum(Shipping2),0) as Shipping2,isnull(sum(Tax2),0) as Tax2	 from @temp	 Group by Yr,Mth,MthDay  Order By Yr,Mth,MthDay"

        Return strSQL
    End Function
    ''' <summary>
    ''' Returns debit and credit chart SQL for one general ledger account from gl_acc_trn. Negative
    ''' values are summed and made positive as [Debits], and zero and positive values are summed as
    ''' [Credits]. For example, -30, -10 and 25 in one week give Debits 40 and Credits 25.
    ''' </summary>
    Private Shared Function sqlGraphGL() As String

        Dim strSQL As String
        strSQL = oeDB.GraphTableSelect(graphInterval, "AmountDr decimal(19,2),AmountCr decimal(19,2)") _
        & " insert @temp(Yr,Mth,MthDay,AmountDr,AmountCr) " _
        & " Select datepart(yy,c.DateRaised),datepart(m,c.DateRaised)," _
        & "case when @isWeek=1 then  datepart(d,c.DateRaised) else 1 end ," _
         & "abs(sum(Case when c.Value<0 then c.Value else 0 end)),sum(Case when c.Value>=0 then c.Value else 0 end) " _
         & " from gl_acc_trn c where c.DateRaised between @fromDate  and @tillDate and c.AccountID=@AccountID " _
          & "  Group by datepart(yy,c.DateRaised),datepart(m,c.DateRaised), case when @isWeek=1 then datepart(d,c.DateRaised) else 1 end  " _
        & "	Select  " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(sum(AmountDr),0) as [Debits],isnull(sum(AmountCr),0) as [Credits]  from @temp	 Group by Yr,Mth,MthDay  Order By Yr,Mth,MthDay"

        Return strSQL
    End Function
    ''' <summary>
    ''' Returns bad debt chart SQL over gl_bd_lg. Per period it gives the sum of ClosedValue as
    ''' [Total], scaled by the conversion rate when an account is chosen, and the average of ODays
    ''' as [AvgInvoiceDays]. AvgDays is an int column, so the averages are whole numbers with the
    ''' fraction dropped; ODays of 10 and 15 average to 12.
    ''' </summary>
    Private Shared Function sqlGraphBadDebt(ByVal sqlAccountID As String, ByVal sqlConversionRate As String) As String
        Dim strSQL As String
        strSQL = oeDB.GraphTableSelect(graphInterval, "Value decimal(19,2),AvgDays int") _
         & " insert @temp(Yr,Mth,MthDay,Value,AvgDays) " _
         & " Select datepart(yy,c.DateRaised),datepart(m,c.DateRaised)," _
         & "case when @isWeek=1 then  datepart(d,c.DateRaised) else 1 end ," _
         & "sum(" & sqlConversionRate & " c.ClosedValue),Avg(c.ODays)  " _
         & " from gl_bd_lg c where c.DateRaised between @fromDate  and @tillDate " _
         & sqlAccountID _
         & " Group by datepart(yy,c.DateRaised),datepart(m,c.DateRaised), case when @isWeek=1 then datepart(d,c.DateRaised) else 1 end  " _
        & "	Select  " & StringIntervalName & ",dbo.fnc_datefromparts(Yr,Mth,MthDay) as [Date],isnull(sum(Value),0) as [Total],isnull(Avg(AvgDays),0) as [AvgInvoiceDays] " _
        & " from @temp	 Group by Yr,Mth,MthDay  Order By Yr,Mth,MthDay"

        Return strSQL
    End Function

    ''' <summary>
    ''' Builds an ageing table of outstanding journal amounts grouped into day bands. It reads the
    ''' band width (Days) and band count (Interval) from the additional settings, chooses the
    ''' journal table from rptType, and runs the SQL from sqlAgeing. The table holds a [Days] label
    ''' plus either [Total] or [Sales] and [Purchasing].
    ''' </summary>
    Private Shared Function JournalAgeingTrends(ByVal rptType As String, ByVal OptionalAccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim sqlstring As String = ""
        Dim days As Integer = 0
        Dim interval As Integer = 0
        Dim sqlstringAccID As String = ""
        Dim sqlConversionRate As String = ""
        Dim dtSett As New DataTable

        ' Settings are used only when the first table of the settings DataSet has exactly one row.
        ' With none or several rows, days and interval stay 0 and the defaults below apply.
        dtSett = AdminDB.loadAdditionalSettings(UserID, userS).Tables(0).Copy
        If dtSett.Rows.Count = 1 Then
            days = CInt(dtSett.Rows(0)("Days"))
            interval = CInt(dtSett.Rows(0)("Interval"))
        End If
        ' Non-positive or missing values fall back to 30-day bands and 4 bands, which produce the
        ' four bands traced in sqlAgeing.
        If days <= 0 Then
            days = 30
        End If
        If interval <= 0 Then
            interval = 4
        End If

        ' As in JournalTrends, a nonzero account id adds the account condition and scales
        ' Remaining by c.ConversionRate. "sjpj_age" passes empty fragments and so always covers
        ' all accounts.
        If OptionalAccountID <> 0 Then
            sqlstringAccID = " and c.AccountID=@AccountID "
            sqlConversionRate = "c.ConversionRate*"
        End If
        If rptType = "sj_age" Then
            sqlstring = sqlAgeing("sj_jr_trn", "", sqlstringAccID, sqlConversionRate)
        ElseIf rptType = "pj_age" Then
            sqlstring = sqlAgeing("pj_jr_trn", "", sqlstringAccID, sqlConversionRate)
        ElseIf rptType = "sjpj_age" Then
            sqlstring = sqlAgeing("sj_jr_trn", "pj_jr_trn", "", "")
        End If

        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim dt As New DataTable("nodata")
        dt.MinimumCapacity = 10
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlstring, conn)
        ' @Days seeds both the first band's upper edge and the band width inside the SQL, and
        ' @Interval sets how many bands are produced. No date range is bound, because age is
        ' measured against the server's current date.
        cmd.Parameters.Add("@Days", SqlDbType.Int, 50).Value = days
        cmd.Parameters.Add("@Interval", SqlDbType.Int, 50).Value = interval

        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = OptionalAccountID
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd

        Try

            da.Fill(dt)
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "accRptDB , Error 6"
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
    Private Shared Function sqlAgeing(ByVal sqlJournalTable As String, ByVal sqlJournalTable2 As String, ByVal sqlAccountID As String, ByVal sqlConversionRate As String) As String
        Dim strSQL As String
        Dim str2 As String = ""
        ' Single-table output has [Days] and [Total]. Naming a second table switches it to [Sales]
        ' for the first table and [Purchasing] for the second.
        Dim strReturn As String = "Select oDays as [Days],Remaining as [Total] from @temp2 order by TranID"
        ' The second table's insert carries no account filter and no conversion rate, whatever
        ' fragments were passed. Its rows have Remaining2 set and Remaining null, and the band
        ' sums merge them.
        If sqlJournalTable2 <> "" Then
            str2 = " insert @temp(oDays,Remaining2) " _
         & " Select DateDiff(dd,c.DateRaised,getdate())," _
         & "sum(c.Remaining) " _
         & " from " & sqlJournalTable2 & " c " _
         & " where(c.Remaining > 0) " _
         & " Group by DateDiff(dd,c.DateRaised,getdate()) "

            strReturn = "Select oDays as [Days],Remaining as [Sales],Remaining2 as [Purchasing] from @temp2 order by TranID"

        End If
        ' Worked example with @Days 30 and @Interval 4: @StandardDays stays 30. TranID 1 writes
        ' label 0-30 for ages up to 30, and @Days becomes 60. TranID 2 writes 30-60 for ages above
        ' 30 up to 60, and TranID 3 writes 60-90. The loop stops at TranID 4, @Days steps back
        ' from 120 to 90, and the last row, TranID 4, is labelled > 90 for ages above 90. Interval
        ' therefore counts all bands including the open-ended one, and isnull keeps empty bands at
        ' 0.
        strSQL = "Declare @temp table (oDays int,Remaining decimal(19,2),Remaining2 decimal(19,2))" _
        & " Declare @tranID int " _
        & " Declare @StandardDays int " _
        & " set @StandardDays=@Days " _
        & " Declare @temp2 table (TranID int,oDays nvarchar(50),Remaining decimal(19,2),Remaining2 decimal(19,2))" _
        & " insert @temp(oDays,Remaining) " _
         & " Select DateDiff(dd,c.DateRaised,getdate())," _
         & "sum(" & sqlConversionRate & " c.Remaining) " _
         & " from " & sqlJournalTable & " c " _
         & " where(c.Remaining > 0) " _
         & sqlAccountID _
         & " Group by DateDiff(dd,c.DateRaised,getdate()) " _
         & str2 _
          & " set @tranID=1 " _
          & " While (@tranID<@Interval) " _
          & " Begin " _
          & " If (@tranID=1) Begin     " _
          & " insert @temp2(TranID,oDays, Remaining,Remaining2) " _
          & "     Select @TranID, convert(varchar(50),@Days-@StandardDays)+'-'+convert(varchar(50),@Days),isnull(sum(Remaining),0),isnull(sum(Remaining2),0)" _
          & "     from @temp where oDays<=@Days " _
          & " End " _
          & " else If (@tranID>1) Begin  " _
          & "    insert @temp2(TranID,oDays, Remaining,Remaining2) " _
          & "     Select @TranID, convert(varchar(50),@Days-@StandardDays)+'-'+convert(varchar(50),@Days),isnull(sum(Remaining),0),isnull(sum(Remaining2),0)" _
          & "     from @temp where oDays >@Days-@StandardDays and oDays<=@Days " _
          & " End     " _
          & "  set @tranID=@tranID+1 " _
          & "  set @Days=@Days+@StandardDays " _
          & " End     " _
          & "  set @Days=@Days-@StandardDays " _
          & "    insert @temp2(TranID,oDays, Remaining,Remaining2) " _
          & "  Select @TranID, ' > ' +convert(varchar(50),@Days),isnull(sum(Remaining),0),isnull(sum(Remaining2),0) " _
          & "  from @temp where oDays >@Days " & strReturn

        Return strSQL
    End Function

    ''' <summary>
    ''' Lists bank transactions for a date range, one row per gl_acc_trn entry on accounts of type 9
    ''' or 10, narrowed by the report filter. The SQL comes from getSQLStringForBankTransactions,
    ''' only the two dates are bound, and the rows land in the first table of the returned DataSet.
    ''' </summary>
    Public Shared Function BankCreditCardTransactions(ByVal filter As gartara.Enum1.BankReports, ByVal fromDate As Date, ByVal till As Date, ByVal UserID As Integer, ByVal userS As String) As DataSet

        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet

        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(getSQLStringForBankTransactions(filter), conn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = till

        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd

        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "accRptDB , Error 10"
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try
        Return ds

    End Function
    ''' <summary>
    ''' Builds the transaction listing SQL for BankCreditCardTransactions. The filter maps to the
    ''' same conditions as in BankTrends, here on alias t. An unlisted filter adds nothing, so all
    ''' transactions on those accounts in the range are listed.
    ''' </summary>
    Private Shared Function getSQLStringForBankTransactions(ByVal filter As gartara.Enum1.BankReports) As String
        Dim sqlstring As String = ""
        Dim sqlLedgerFilter As String = ""
        If filter = Enum1.BankReports.PaymentsToSuppliers Then
            sqlLedgerFilter = " and t.Ledger= 2"
        ElseIf filter = Enum1.BankReports.PaymentsFromCustomers Then
            sqlLedgerFilter = " and t.Ledger= 3"
        ElseIf filter = Enum1.BankReports.OtherExpenses Then
            sqlLedgerFilter = " and t.Ledger= 22"
        ElseIf filter = Enum1.BankReports.OtherIncomeAndDeposits Then
            sqlLedgerFilter = " and t.Ledger= 33"
        ElseIf filter = Enum1.BankReports.AllTransactionsExludeTransfers Then
            sqlLedgerFilter = " and t.TrnTypeID<>8 "
        ElseIf filter = Enum1.BankReports.AllPaymentsOutExludeTransfers Then
            sqlLedgerFilter = " and t.TrnTypeID<>8 and t.Value<0 "
        ElseIf filter = Enum1.BankReports.AllPaymentsInExludeTransfers Then
            sqlLedgerFilter = " and t.TrnTypeID<>8 and t.Value>0 "
        End If

        ' Narrative resolves t.LedgerAccID against a different account table per ledger: pl_acc
        ' for 2, sl_acc for 3, and gl_acc for 22, 33 and 1. It is an empty string for any other
        ' ledger or when no name is found. The transaction type is a left join, so entries whose
        ' TrnTypeID has no gl_trn_types row still appear, labelled through str_label_gen('NF').
        ' Ordering by DateRaised then TransactionID keeps entries on the same date in a fixed
        ' sequence.
        sqlstring = " Select t.DateRaised as [Date],t.JournalNo as Jr,isnull(tr.Code,dbo.str_label_gen('NF')) as [Type],t.AccountID as [AccountNo],gl.AccountName as [Name],t.Reference as [Description], " _
        & " case when t.Ledger =2 then isnull((Select e.AccountName from pl_acc e where e.AccountID=t.LedgerAccID),'') " _
        & "when t.Ledger =3 then isnull((Select e.AccountName from sl_acc e where e.AccountID=t.LedgerAccID),'') " _
        & "when t.Ledger =22 then isnull((Select e.AccountName from gl_acc e where e.AccountID=t.LedgerAccID),'')  " _
        & "when t.Ledger =33 then isnull((Select e.AccountName from gl_acc e where e.AccountID=t.LedgerAccID),'')   " _
        & "when t.Ledger =1 then isnull((Select e.AccountName from gl_acc e where e.AccountID=t.LedgerAccID),'') " _
        & "else '' end as Narrative,t.Value  from gl_acc_trn t  " _
        & " join gl_acc gl on t.AccountID=gl.AccountID  " _
        & " left join gl_trn_types tr on t.TrnTypeID=tr.CodeID  " _
        & " where t.DateRaised between @fromDate and @tillDate and (gl.AccountTypeID between 9 and  10) " _
        & sqlLedgerFilter _
        & " order by t.DateRaised,t.TransactionID  "


        Return sqlstring
    End Function

    ''' <summary>
    ''' Runs gl_rpt_bd for the date range and returns all its result sets; failures are logged as
    ''' Error 11.
    ''' </summary>
    Public Shared Function rptBD(ByVal fromDate As Date, ByVal tillDate As Date, ByVal UserID As Integer, ByVal userS As String) As DataSet

        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter

        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("gl_rpt_bd", conn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        cmd.CommandType = CommandType.StoredProcedure
        da.SelectCommand = cmd

        Dim ds As New DataSet
        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "accRptDB , Error 11"
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Summarises tax per location and tax code from one ledger's tax table: ledger 2 reads
    ''' pj_tx_trn and ledger 3 reads sj_tx_trn. Any other ledger leaves the table name empty, so the
    ''' SQL is invalid, Fill fails, Error 13 is logged and the empty table is returned.
    ''' </summary>
    Public Shared Function rpTaxLocationsSummary(ByVal fromDate As Date, ByVal tillDate As Date, ByVal SourceID As Integer, ByVal ledger As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

        Dim sqlJPTable As String = ""
        If ledger = 2 Then
            sqlJPTable = " pj_tx_trn"
        ElseIf ledger = 3 Then
            sqlJPTable = " sj_tx_trn"
        End If
        ' Default query for one SourceID. Its inner joins to cmp_locs and cmp_code leave out tax
        ' rows whose location or code has no match. Totals are grouped by location, code, Paid and
        ' source, and ordered by location then code.
        Dim sqlstring As String = "Select Paid,isnull(loc.Code,dbo.str_label_gen('NF')) as Location, isnull(code.Code,dbo.str_label_gen('NF')) as TaxCode,sum(taxable) as Taxable,sum(g.Tax) as Tax ,loc.CodeID as LocationCodeID,g.CodeID as TaxCodeID,g.SourceID " _
        & " from cmp_locs loc " _
         & " join  " & sqlJPTable & " g on loc.CodeID=g.LCodeID " _
          & " join cmp_code code on g.CodeID=code.CodeID " _
            & " where g.DateRaised between @fromDate and @tillDate and g.SourceID=@SourceID " _
        & " group by loc.CodeID,g.CodeID,g.Paid,loc.Code,code.Code,g.SourceID " _
        & " order by loc.Code,code.Code"

        ' A SourceID of 999 or more switches to a query across all sources. Its left joins keep
        ' rows with an unmatched location or code, Paid and the totals come back as varchar text,
        ' and the rows carry no ORDER BY. SourceID is reset to 0 because the parameter below is
        ' declared TinyInt, which holds 0 to 255, so 999 could not be bound; this query does not
        ' reference @SourceID.
        If SourceID >= 999 Then
            SourceID = 0
            sqlstring = "Select convert(varchar(50),g.Paid) as Paid ,isnull(locs.Code,dbo.str_label_gen('NF')) as Location, isnull(tx.Code,dbo.str_label_gen('NF')) as Taxcode,convert(varchar(50),sum(taxable)) as Taxable,convert(varchar(50),sum(g.Tax)) as Tax, g.LCodeID as LocationCodeID,g.CodeID as TaxcodeID,g.SourceID " _
        & " from  " & sqlJPTable & " g  " _
        & " left join cmp_locs locs on ( g.LCodeID=locs.CodeID)  " _
        & " left join cmp_code tx on ( g.CodeID=tx.CodeID)  " _
        & " where g.DateRaised between @fromDate and @tillDate " _
        & " group by g.SourceID,g.LCodeID,g.CodeID,locs.Code,tx.Code,g.Paid  "

        End If

        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter

        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlstring, conn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        cmd.Parameters.Add("@SourceID", SqlDbType.TinyInt, 50).Value = SourceID
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Dim dt As New DataTable("nodata")
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "accRptDB , Error 13"
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Runs gl_rpt_trading_load without parameters and returns all its result sets; failures are
    ''' logged as Error 16.
    ''' </summary>
    Public Shared Function tradingPreviewLoad(ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter

        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("gl_rpt_trading_load", conn)
        cmd.CommandType = CommandType.StoredProcedure
        da.SelectCommand = cmd

        Dim ds As New DataSet
        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "accRptDB , Error 16"
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Runs gl_rpt_stat for an account type over a date range, also passing the start of the from
    ''' date's year.
    ''' </summary>
    Public Shared Function glTypeStatus(ByVal from As Date, ByVal till As Date, ByVal AccountTypeID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet


        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("gl_rpt_stat", conn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = from
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = till
        ' A from date anywhere in year Y gives @yrStart of 1 January Y at 01:01:01. The time part
        ' is fixed by the constructor arguments, not taken from the from date.
        cmd.Parameters.Add("@yrStart", SqlDbType.DateTime2, 50).Value = New Date(from.Year, 1, 1, 1, 1, 1)
        cmd.Parameters.Add("@AccountTypeID", SqlDbType.Int, 50).Value = AccountTypeID
        cmd.CommandType = CommandType.StoredProcedure
        da.SelectCommand = cmd
        Dim ds As New DataSet

        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "accRptDB , Error 17"
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        Finally
            conn.Close()
        End Try
        Return ds
    End Function
    Public Shared Function rptTxDetail(ByVal fromDate As Date, ByVal tillDate As Date, ByVal inputOut As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

        Dim sqlTradingTable As String = ""
        Dim sqlInvoiceTable As String = ""
        Dim sqlstring As String = ""

        ' Codes 2, 21 and 23 use pj_tx_trn with pj_jr_trn; 22 uses pj_tx_trn with pj_rj_trn; 3,
        ' 31, 33 and 34 use sj_tx_trn with sj_jr_trn; 32 uses sj_tx_trn with sj_rj_trn. The
        ' journal join is an inner join aliased sj, so wherever it is used, tax rows without a
        ' matching transaction are dropped.
        Select Case inputOut
            Case 2, 21, 23
                sqlTradingTable = " join pj_jr_trn sj on g.InvoiceID=sj.TransactionID "
                sqlInvoiceTable = " pj_tx_trn "
            Case 22
                sqlTradingTable = " join pj_rj_trn sj on g.InvoiceID=sj.TransactionID "
                sqlInvoiceTable = " pj_tx_trn "
            Case 3, 31, 33, 34
                sqlTradingTable = " join sj_jr_trn sj on g.InvoiceID=sj.TransactionID "
                sqlInvoiceTable = " sj_tx_trn "
            Case 32
                sqlTradingTable = " join sj_rj_trn sj on g.InvoiceID=sj.TransactionID "
                sqlInvoiceTable = " sj_tx_trn "
        End Select

        ' Codes 2, 23, 3, 33 and 34 list each tax row with the joined document number as
        ' InvoiceNo; 22 and 32 give the same columns with it named NoteNo. Both shapes add
        ' ConversionRate and InvoiceID and order by DateRaised.
        Select Case inputOut
            Case 2, 23, 3, 33, 34
                sqlstring = "Select g.DateRaised as [Date],g.JournalNo as Jr,isnull(sj.InvoiceNo,dbo.str_label_gen('NF'))as InvoiceNo ,isnull(g.AccountID,'0') as AccountNo,isnull(loc.Code,dbo.str_label_gen('NF')) as Location,isnull(tx.Code,dbo.str_label_gen('NF')) as TaxCode,g.Taxable, g.Tax, g.ConversionRate,g.InvoiceID  from " & sqlInvoiceTable & " g " _
                & " left join cmp_code tx on g.CodeID=tx.CodeID " _
                & sqlTradingTable _
        & " left join cmp_locs loc on g.LCodeID=loc.CodeID " _
                    & " where g.DateRaised between @fromDate and @tillDate and g.SourceID=@SourceID " _
                  & " Order by g.DateRaised"
            Case 22, 32
                sqlstring = "Select g.DateRaised as [Date],g.JournalNo as Jr,isnull(sj.InvoiceNo,dbo.str_label_gen('NF'))as NoteNo ,isnull(g.AccountID,'0') as AccountNo,isnull(loc.Code,dbo.str_label_gen('NF')) as Location,isnull(tx.Code,dbo.str_label_gen('NF')) as TaxCode,g.Taxable, g.Tax, g.ConversionRate,g.InvoiceID  from " & sqlInvoiceTable & " g " _
                & " left join cmp_code tx on g.CodeID=tx.CodeID " _
                & sqlTradingTable _
        & " left join cmp_locs loc on g.LCodeID=loc.CodeID " _
                    & " where g.DateRaised between @fromDate and @tillDate and g.SourceID=@SourceID " _
                  & " Order by g.DateRaised"
                'totals
            Case 21, 31
                ' Codes 21 and 31 return a shorter list without the journal join: date, journal
                ' number, location, tax code, Taxable and Tax. Rows are therefore kept even when
                ' no matching transaction exists.
                sqlstring = "Select g.DateRaised as [Date],g.JournalNo as Jr,isnull(loc.Code,dbo.str_label_gen('NF'))as Location,isnull(tx.Code,dbo.str_label_gen('NF')) as TaxCode,g.Taxable,g.Tax  from " & sqlInvoiceTable & " g " _
                & " left join cmp_code tx on g.CodeID=tx.CodeID " _
        & " left join cmp_locs loc on g.LCodeID=loc.CodeID " _
                    & " where g.DateRaised between @fromDate and @tillDate and g.SourceID=@SourceID " _
                  & " Order by g.DateRaised"
        End Select

        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlstring, conn)
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        ' The TinyInt parameter receives the case values used above, all of which lie within 0 to
        ' 255.
        cmd.Parameters.Add("@SourceID", SqlDbType.TinyInt, 50).Value = inputOut

        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Dim dt As New DataTable("nodata")
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "accRptDB , Error 18"
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Loads today's and yesterday's general ledger activity from gl_act_sum into a DataSet. The
    ''' whole body, including building the connection, sits in the Try, so any failure is logged as
    ''' Error 21 and an empty or partly filled DataSet is returned.
    ''' </summary>
    Public Shared Function activitySummary(ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim ds As New DataSet
        Try

            ' The bounds come from the local clock. If Now is 10:15 on day D, todayFrom is D at
            ' 00:00:00 and yesterday runs from D-1 at 00:00:00 to D-1 at 23:59:59. Calling
            ' AddDays(-1) before taking the date parts makes month and year boundaries roll back,
            ' so day 1 of a month yields the last day of the previous month.
            Dim todayFrom As New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
            Dim yesterdayBase As Date = Now.AddDays(-1)
            Dim yesterdayFrom As New Date(yesterdayBase.Year, yesterdayBase.Month, yesterdayBase.Day, 0, 0, 0)
            Dim yesterdayTill As New Date(yesterdayBase.Year, yesterdayBase.Month, yesterdayBase.Day, 23, 59, 59)
            Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
            Dim da As New SqlClient.SqlDataAdapter
            Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("gl_act_sum", conn)
            cmd.Parameters.Add("@todayFrom", SqlDbType.DateTime2, 50).Value = todayFrom
            cmd.Parameters.Add("@yesterdayFrom", SqlDbType.DateTime2, 50).Value = yesterdayFrom
            cmd.Parameters.Add("@yesterdayTill", SqlDbType.DateTime2, 50).Value = yesterdayTill

            cmd.CommandType = CommandType.StoredProcedure
            da.SelectCommand = cmd
            da.Fill(ds)
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "accRptDB , Error 21"
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Purchase ledger counterpart of activitySummary: returns the pl_act_sum results plus a
    ''' purchase ageing table, built by JournalAgeingTrends with "pj_age" across all accounts.
    ''' </summary>
    Public Shared Function activitySummaryPL(ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim ds As New DataSet
        Try

            Dim todayFrom As New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
            Dim yesterdayBase As Date = Now.AddDays(-1)
            Dim yesterdayFrom As New Date(yesterdayBase.Year, yesterdayBase.Month, yesterdayBase.Day, 0, 0, 0)
            Dim yesterdayTill As New Date(yesterdayBase.Year, yesterdayBase.Month, yesterdayBase.Day, 23, 59, 59)
            Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
            Dim da As New SqlClient.SqlDataAdapter
            Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("pl_act_sum", conn)
            cmd.Parameters.Add("@todayFrom", SqlDbType.DateTime2, 50).Value = todayFrom
            cmd.Parameters.Add("@yesterdayFrom", SqlDbType.DateTime2, 50).Value = yesterdayFrom
            cmd.Parameters.Add("@yesterdayTill", SqlDbType.DateTime2, 50).Value = yesterdayTill

            cmd.CommandType = CommandType.StoredProcedure
            da.SelectCommand = cmd
            ' The ageing table is added before Fill, so it sits at Tables(0) under the name
            ' "nodata", and the procedure's result sets follow as new tables after it; callers
            ' reading by index rely on this order. If building the ageing table throws, Fill is
            ' skipped and the DataSet comes back empty after Error 23 is logged.
            ds.Tables.Add(JournalAgeingTrends("pj_age", 0, UserID, userS))
            da.Fill(ds)
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "accRptDB , Error 23"
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Sales ledger counterpart: returns the sl_act_sum results after a sales ageing table from
    ''' JournalAgeingTrends with "sj_age". The table order and error handling match
    ''' activitySummaryPL, logged here as Error 24.
    ''' </summary>
    Public Shared Function activitySummarySL(ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim ds As New DataSet
        Try

            Dim todayFrom As New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
            Dim yesterdayBase As Date = Now.AddDays(-1)
            Dim yesterdayFrom As New Date(yesterdayBase.Year, yesterdayBase.Month, yesterdayBase.Day, 0, 0, 0)
            Dim yesterdayTill As New Date(yesterdayBase.Year, yesterdayBase.Month, yesterdayBase.Day, 23, 59, 59)
            Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)
            Dim da As New SqlClient.SqlDataAdapter
            Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("sl_act_sum", conn)
            cmd.Parameters.Add("@todayFrom", SqlDbType.DateTime2, 50).Value = todayFrom
            cmd.Parameters.Add("@yesterdayFrom", SqlDbType.DateTime2, 50).Value = yesterdayFrom
            cmd.Parameters.Add("@yesterdayTill", SqlDbType.DateTime2, 50).Value = yesterdayTill

            cmd.CommandType = CommandType.StoredProcedure
            da.SelectCommand = cmd
            ds.Tables.Add(JournalAgeingTrends("sj_age", 0, UserID, userS))
            da.Fill(ds)
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "accRptDB , Error 24"
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Returns an account's running balance as it stood before fromDate, read from the Balance
    ''' column of the latest earlier transaction. Ledger "gl", "sl" or "pl" picks gl_acc_trn, sl_trn
    ''' or pl_trn. Any other value leaves the table name empty, so the SQL fails, Error 25 is logged
    ''' and 0 is returned.
    ''' </summary>
    Public Shared Function loadPreviousBalance(ByVal ledger As String, ByVal fromDate As Date, ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As Decimal

        Dim gl_trnTable As String = ""
        If ledger = "gl" Then
            gl_trnTable = " gl_acc_trn "
        ElseIf ledger = "sl" Then
            gl_trnTable = " sl_trn "
        ElseIf ledger = "pl" Then
            gl_trnTable = " pl_trn "
        End If
        Dim conn As New SqlClient.SqlConnection(My.Settings.connectionString)


        ' The latest row strictly before @fromDate wins, with TransactionID breaking ties between
        ' rows that share a DateRaised. When the account has no earlier row, isnull yields 0. For
        ' example, earlier rows with balances 200 and then 150, in that order, return 150.
        Dim strSql As String = "Declare @Balance decimal(19,5) set @Balance=isnull((Select Top 1 Balance from " & gl_trnTable & " " _
                              & " where DateRaised <@fromDate and AccountID=@AccountID   Order by DateRaised DESC,TransactionID DESC),0) " _
                              & " Select @Balance as Balance "
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSql, conn)
        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate

        cmd.CommandType = CommandType.Text

        Dim amt As Decimal
        Try
            ' ExecuteScalar, unlike Fill, needs an open connection, so it is opened here.
            conn.Open()

            ' Convert.ToDecimal turns the scalar into the Decimal result. Because of the SQL's
            ' isnull, the no-row case arrives as 0 rather than DBNull.
            amt = Convert.ToDecimal(cmd.ExecuteScalar())
            conn.Close()
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "accRptDB , Error 25"
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        Finally
            If Not conn Is Nothing Then
                conn.Close()
            End If
        End Try
        Return amt
    End Function
End Class
