' Loads general-ledger journal and bank data and records reconciliation flags. Each function opens
' its own connection from settings and logs failures through ErrorLog instead of throwing. loadGJR
' assembles one journal from GL lines and, optionally, purchase- and sales-ledger lines. It relies
' on GLAccDB for the default control account IDs whose GL lines it swaps for ledger detail. The
' two reconciliation functions set gl_acc_trn.Rec: one for a single transaction, one for a whole
' table inside a database transaction. Both return 99 on success and 0 on a caught failure.
Imports System.Data.SqlClient

Public Class cjDB

    Public Shared Function loadCJR(BankID As Integer, fromDate As Date, tillDate As Date, UserID As Integer, userS As String) As DataTable
        Dim age_conn As New SqlConnection(My.Settings.connectionString)
        Dim SQLda As New SqlDataAdapter()
        Dim SQLcm As New SqlCommand("gl_cjr_load", age_conn)

        SQLcm.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = BankID
        SQLcm.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        SQLcm.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        SQLcm.CommandType = CommandType.StoredProcedure

        SQLda.SelectCommand = SQLcm

        Dim dt As New DataTable("nodata")
        Try
            SQLda.Fill(dt)
        Catch ex As Exception
            ErrorLog.WriteMsg("cjDB , Error 1", ex, False)
        Finally
            If age_conn IsNot Nothing Then
                age_conn.Close()
            End If
        End Try

        Return dt
    End Function

    Public Shared Function loadJournalIndex(fromDate As Date, tilldate As Date, JournalFilter As Integer, UserID As Integer, userS As String) As DataTable
        Dim AND_conditions As String = ""
        Dim sql As String

        ' JournalFilter 0 or 1 adds no category condition. @JournalFilter is still sent, and the
        ' SQL simply ignores it.
        If JournalFilter > 1 Then
            AND_conditions = " and jr.CategoryID=@JournalFilter "
        End If

        ' Missing transaction codes and account names are replaced by the str_label_gen('NF')
        ' label. Rows come back newest first.
        sql = "Select jr.TransactionNo as JournalNo,jr.DateRaised,isnull(trn.Code,dbo.str_label_gen('NF')) as TransactionCode," _
            & "isnull(gl.AccountName,dbo.str_label_gen('NF'))+ ': '+ jr.TransactionName as TransactionName " _
            & " from gl_jr jr  " _
            & " left join gl_trn_types trn on jr.GLTypeID=trn.CodeID " _
            & " left join gl_acc gl on jr.GlAccountID=gl.AccountID " _
            & " where jr.DateRaised between @fromDate and @tillDate " _
            & AND_conditions _
            & " order by jr.DateRaised Desc "

        Dim age_conn As New SqlConnection(My.Settings.connectionString)
        Dim SQLda As New SqlDataAdapter()
        Dim SQLcm As New SqlCommand(sql, age_conn)

        SQLcm.Parameters.Add("@JournalFilter", SqlDbType.TinyInt, 50).Value = JournalFilter
        SQLcm.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        SQLcm.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tilldate
        SQLcm.CommandType = CommandType.Text

        SQLda.SelectCommand = SQLcm

        Dim dt As New DataTable("nodata")
        Try
            SQLda.Fill(dt)
        Catch ex As Exception
            ErrorLog.WriteMsg("cjDB , Error 1.5", ex, False)
        Finally
            If age_conn IsNot Nothing Then
                age_conn.Close()
            End If
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Loads the gjr.
    ''' </summary>
    ''' <param name="JournalNo">The journal no.</param>
    ''' <param name="UserID">The user identifier.</param>
    ''' <returns></returns>
    Public Shared Function loadGJR(includePL As Boolean, includeSL As Boolean, JournalNo As Long, fromDate As Date, tillDate As Date, UserID As Integer, userS As String) As DataSet
        ' With JournalNo 0 it returns one table of GL lines in the date range. With a positive
        ' JournalNo it returns two tables for that journal: the lines with Debit/Credit text, then
        ' its date and type.
        Dim sql As String = ""
        Dim rangeSQL As String = " c.DateRaised between @fromDate and @tillDate "
        Dim idLedgerexp As String = ""
        Dim sqlPl As String = ""
        Dim sqlSl As String = ""

        ' A journal number replaces the date range. In the branch that uses these fragments, lines
        ' are selected only by c.JournalNo=@JournalNo.
        If JournalNo > 0 Then
            idLedgerexp = " c.JournalNo=@JournalNo "
            rangeSQL = ""
        End If

        Dim OrderBySQL As String = " order by t.DateRaised "

        If includePL Then
            Dim tempCreditorsAccountID As Integer = GLAccDB.getDefaultAccountCreditors()
            If tempCreditorsAccountID > 0 Then
                ' GL rows on the default creditors account are deleted and replaced by this
                ' journal's purchase-ledger lines with Ledger 2, so the control total shows as
                ' supplier-level detail. The swap is skipped when the account ID is 0 or less.
                sqlPl = " Delete @temp where AccountID= " & tempCreditorsAccountID.ToString & " and  Ledger=1 " _
                     & " insert @temp(Ledger,Reference,JournalNo,AccountID,AccountName,Value,DateRaised,TrnTypeID) " _
                     & " Select 2,c.Reference,c.JournalNo,c.AccountID,isnull(gl.AccountName,dbo.str_label_gen('NF')),c.BValue,c.DateRaised,c.TrnTypeID " _
                     & " from pl_trn c  " _
                     & " left join pl_acc gl on c.AccountID=gl.AccountID " _
                     & " where " _
                     & idLedgerexp _
                     & rangeSQL _
                     & " order by c.DateRaised "

                OrderBySQL = " order by t.JournalNo "
            End If
        End If

        If includeSL Then
            Dim tempDebtorsAccountID As Integer = GLAccDB.getDefaultAccountDebtors()
            If tempDebtorsAccountID > 0 Then
                ' Same swap for the default debtors account: GL rows on it are replaced by
                ' sales-ledger lines with Ledger 3.
                sqlSl = " Delete @temp where AccountID= " & tempDebtorsAccountID.ToString & " and  Ledger=1 " _
                     & " insert @temp(Ledger,Reference,JournalNo,AccountID,AccountName,Value,DateRaised,TrnTypeID) " _
                     & " Select 3,c.Reference,c.JournalNo,c.AccountID,isnull(gl.AccountName,dbo.str_label_gen('NF')),c.BValue,c.DateRaised,c.TrnTypeID " _
                     & " from sl_trn c  " _
                     & " left join sl_acc gl on c.AccountID=gl.AccountID " _
                     & " where " _
                     & idLedgerexp _
                     & rangeSQL _
                     & " order by c.DateRaised "

                OrderBySQL = " order by t.JournalNo "
            End If
        End If
        ' @JournalNo 0 runs the plain date-range listing. A positive number runs the @temp batch,
        ' whose PL/SL fragments and final selects are appended inside the Begin opened here and
        ' closed by the End at the very end. A negative number matches neither branch and produces
        ' no tables.
        sql = " if (@JournalNo=0) Begin " _
            & " Select c.DateRaised,c.JournalNo as [Jr],isnull(tr.Code,dbo.str_label_gen('NF')) as [Type],c.AccountID as AccountNo," _
            & "isnull(gl.AccountName,dbo.str_label_gen('NF')) as [Name]," _
            & "c.Reference as [Description],c.Value " _
            & " from gl_acc_trn c  " _
            & " left join gl_acc gl on c.AccountID=gl.AccountID " _
            & " left join gl_trn_types tr on c.TrnTypeID=tr.CodeID " _
            & " where c.DateRaised between @fromDate and @tillDate " _
            & " order by c.DateRaised,c.TransactionID " _
            & " End " _
            & " else if (@JournalNo>0) Begin " _
            & " declare @temp table(Ledger int,Reference nvarchar(125),JournalNo int,AccountID int, AccountName nvarchar(125), Value decimal(19,5), DateRaised Datetime2(2), TrnTypeID int) " _
            & " insert @temp(Ledger,Reference,JournalNo,AccountID,AccountName,Value,DateRaised,TrnTypeID) " _
            & " Select 1,c.Reference,c.JournalNo,c.AccountID,isnull(gl.AccountName,dbo.str_label_gen('NF')),c.Value,c.DateRaised,c.TrnTypeID " _
            & " from gl_acc_trn c  " _
            & " left join gl_acc gl on c.AccountID=gl.AccountID " _
            & " where " _
            & rangeSQL _
            & idLedgerexp _
            & " order by c.DateRaised,c.TransactionID "

        sql = sql & sqlPl
        sql = sql & sqlSl

        ' Negative values become Debit text and others Credit. Example: −150 gives Debit
        ' "150.00000" and an empty Credit. The header SELECT takes Top 1 ordered by Ledger, so a
        ' GL row's date and type are preferred over PL or SL rows.
        sql = sql & " Select convert(varchar(50),t.AccountID) as AccountNo,t.AccountName as [Name]," _
            & " case Ledger when 1 then 'GL' when 2 then 'PL' when 3 then 'SL' end as Ledger," _
            & " Reference as [Description],case when t.Value<0 then convert(varchar(50),abs(t.Value)) else '' end as Debit, case when t.Value>=0 then convert(varchar(50),t.Value) else '' end as Credit" _
            & " from @temp t " _
            & " left join gl_trn_types tr on t.TrnTypeID=tr.CodeID " _
            & " Select Top 1 DateRaised as [Date],isnull(tr.Code,dbo.str_label_gen('NF')) as [Type] " _
            & " from @temp t " _
            & " left join gl_trn_types tr on t.TrnTypeID=tr.CodeID " _
            & " Order by t.Ledger " _
            & " End"

        Dim ds As New DataSet
        Dim age_conn As New SqlConnection(My.Settings.connectionString)
        Dim SQLda As New SqlDataAdapter()
        Dim SQLcm As New SqlCommand(sql, age_conn)

        SQLcm.Parameters.Add("@JournalNo", SqlDbType.Int, 50).Value = JournalNo
        SQLcm.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        SQLcm.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        SQLcm.CommandType = CommandType.Text

        SQLda.SelectCommand = SQLcm

        Try
            SQLda.Fill(ds)
        Catch ex As Exception
            ErrorLog.WriteMsg("cjDB , Error 2", ex, False)
        Finally
            If age_conn IsNot Nothing Then
                age_conn.Close()
            End If
        End Try

        Return ds
    End Function

    Private Shared Function deleteForExLossGainAccounts() As String
        Dim tempExchangeLossID As Integer = GLAccDB.getDefaultForExchangeLossAccount()
        Dim sqlForExLossGainAccs As String = ""
        If tempExchangeLossID > 0 Then
            sqlForExLossGainAccs = " Delete @temp where AccountID= " & tempExchangeLossID.ToString & " and  Ledger=1 "
        End If
        Dim tempExchangeGainID As Integer = GLAccDB.getDefaultForExchangeGainAccount()
        If tempExchangeGainID > 0 Then
            sqlForExLossGainAccs = sqlForExLossGainAccs & " Delete @temp where AccountID= " & tempExchangeGainID.ToString & " and  Ledger=1 "
        End If

        Return sqlForExLossGainAccs
    End Function

    ''' <summary>
    ''' Banks the mark as reconciled.
    ''' </summary>
    ''' <param name="dt">The dt.</param>
    ''' <param name="UserID">The user identifier.</param>
    ''' <returns></returns>
    Public Shared Function BankMarkAsReconciled(dt As DataTable, UserID As Integer, userS As String) As Integer
        ' 99 means every row was written and committed; 0 means the transaction was rolled back.
        Dim result As Integer = 99

        Dim bm_conn As New Data.SqlClient.SqlConnection(My.Settings.connectionString)
        ' The connection is opened and the transaction begun before the Try, so a failure at that
        ' point reaches the caller instead of returning 0.
        bm_conn.Open()
        Dim bmTransaction = bm_conn.BeginTransaction

        ' AcceptChanges makes every row Unchanged and drops rows pending deletion. Assigning
        ' column 0 to itself then marks each row Modified, so Update sends the UPDATE for every
        ' row, not only rows the user edited.
        dt.AcceptChanges()

        For i = 0 To dt.Rows.Count - 1
            dt.Rows(i)(0) = dt.Rows(i)(0)
        Next

        Dim SQLda As New SqlDataAdapter()
        Dim SQLcm As New SqlCommand("Update gl_acc_trn set Rec=@Matched where TransactionID=@TransactionID", bm_conn, bmTransaction)
        ' The parameters take their values from each row's TransactionID and Matched columns, so
        ' dt must contain both columns.
        SQLcm.Parameters.Add("@TransactionID", SqlDbType.BigInt, 50, "TransactionID")
        SQLcm.Parameters.Add("@Matched", SqlDbType.Bit, 50, "Matched")
        SQLcm.CommandType = CommandType.Text
        SQLda.UpdateCommand = SQLcm

        Try
            ' All rows are written through the same transaction, so they commit together or are
            ' all rolled back on the first error.
            SQLda.Update(dt)

            bmTransaction.Commit()

        Catch ex As Exception
            result = 0
            bmTransaction.Rollback()

            ErrorLog.WriteMsg("cjDB , Error 10", ex, False)
        Finally
            bm_conn.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Marks as reconciled.
    ''' </summary>
    ''' <param name="TransactionID">The transaction identifier.</param>
    ''' <param name="Matched">if set to <c>true</c> [matched].</param>
    ''' <param name="UserID">The user identifier.</param>
    ''' <returns></returns>
    Public Shared Function MarkAsReconciled(TransactionID As Int64, Matched As Boolean, UserID As Integer, userS As String) As Integer
        ' Returns 99 even when no transaction has that ID, because the affected-row count is not
        ' checked; 0 only when an exception is caught.
        Dim result As Integer = 99

        Dim cg_conn As New Data.SqlClient.SqlConnection(My.Settings.connectionString)
        Dim cmd As New SqlCommand("Update gl_acc_trn set Rec=@Matched where TransactionID=@TransactionID", cg_conn)
        cmd.Parameters.Add("@TransactionID", SqlDbType.BigInt, 50).Value = TransactionID
        cmd.Parameters.Add("@Matched", SqlDbType.Bit, 50).Value = Matched
        cmd.CommandType = CommandType.Text

        Try
            cg_conn.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            result = 0
            ErrorLog.WriteMsg("cjDB , Error 11", ex, False)
        Finally
            If cg_conn IsNot Nothing Then
                cg_conn.Close()
            End If
        End Try

        Return result
    End Function


End Class
