' Reads and changes the return journal data of two ledgers in SQL Server and hands results back as
' DataTable or DataSet objects. Ledger number 2 goes with the purchase debit note tax source and 3
' with the sales credit note source. The private helpers turn that number into table names that
' are concatenated into the SQL text, while caller values such as dates, invoice numbers and ids
' are sent as typed parameters. Each public method builds its own connection from
' My.Settings.connectionString and runs one command or batch. On any exception it logs a tagged
' message through ErrorLog.WriteMsg and still returns what it has, so callers get an empty or
' partial result instead of an exception. No fields hold state between calls.
Imports additional_functions_contr.Class1
Imports mireto
Imports System.Data.SqlClient
Imports System.Data
Imports gartara
Public Class rjDB
    ''' <summary>
    ''' Returns journal rows for one ledger. A non-empty AlternateInvoiceNo takes precedence over
    ''' every other argument. Otherwise postfilterID picks one of three queries: 0 gives all rows
    ''' raised between fromDate and tillDate, with both ends included as SQL BETWEEN does; 1 gives
    ''' unposted rows of any date with the display columns; 2 gives unposted rows with only amount
    ''' and id columns.
    ''' </summary>
    Public Shared Function JournalLoad(ByVal fromDate As Date, ByVal tillDate As Date, ByVal postfilterID As Integer, ByVal AlternateInvoiceNo As String, ByVal Ledger As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        'postfilterID is actually just an integer ID corresponding to the FilterID list in the contract i.e. the "label filter"
        If AlternateInvoiceNo.Length > 0 Then
            ' In this path the dates and the label filter are ignored, and the invoice number
            ' alone selects the rows.
            Return getJournalByInvoiceNo( Ledger , AlternateInvoiceNo )
        End If
        Dim sqc_str As String
        Dim cnn As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim da As SqlDataAdapter = New SqlDataAdapter()
        ' The table is created before the query runs, so a failed Fill still returns an empty
        ' table named nodata.
        Dim dt As DataTable = New DataTable("nodata")
        Dim cmd As SqlCommand
        If postfilterID = 0 Then  'for posted and unposted invoices
            ' Name falls back to dbo.str_label_gen('NF') when the left join finds no account row.
            ' Total is computed in SQL as Net+Tax+Shipping and comes out NULL if any of the three
            ' is NULL.
            sqc_str = "Select gl.DateRaised as [Date]," + _
                                     "gl.JournalNo as Jr," + _
                                     "gl.AccountID as AccountNo," + _
                                     "isnull(cu.AccountName,dbo.str_label_gen('NF')) as [Name]," + _
                                     "gl.InvoiceNo as NoteNo," + _
                                    "gl.Notes as [Description]," + _
                                     "gl.Net as SubTotal," + _
                                      "gl.Tax," + _
                                    "(gl.Net+gl.Tax+gl.Shipping) as Total ," + _
                                    "gl.Posted," + _
                                    "gl.ConversionRate," + _
                                    "gl.LedgerRecordID," + _
                                    "gl.TransactionID " + _
                                        " from " + getTableName(Ledger) + _
                                           " gl " + _
                                         " left join " + getLedgerTableName(Ledger) + " cu on gl.AccountID=cu.AccountID  " + _
                                                " where gl.DateRaised between @fromDate and @tillDate  " + _
                                                " order by gl.DateRaised"
            cmd = New SqlCommand(sqc_str, cnn)
            ' DateTime2 keeps the time part of the Date values, so a tillDate at midnight excludes
            ' rows raised later that same day.
            cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
            cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
            cmd.CommandType = CommandType.Text
            da.SelectCommand = cmd
        ElseIf postfilterID = 1 Then  'for unposted invoices
            ' The posted flag is declared inside the batch as 0, so this query needs no client
            ' parameter and applies no date range.
            sqc_str = "Declare @posted bit=0  " + _
                                "Select gl.DateRaised as [Date]," + _
                                        "gl.JournalNo as Jr," + _
                                        "gl.AccountID as AccountNo," + _
                                       "isnull(cu.AccountName,dbo.str_label_gen('NF')) as [Name]," + _
                                       "gl.InvoiceNo as NoteNo," + _
                                     "gl.Notes as [Description]," + _
                                     "gl.Net as SubTotal," + _
                                      "gl.Tax," + _
                                    "(gl.Net+gl.Tax+gl.Shipping) as Total ," + _
                                    "gl.Posted," + _
                                     "gl.ConversionRate," + _
                                    "gl.LedgerRecordID," + _
                                    "gl.TransactionID " + _
                                        " from " + getTableName(Ledger) + " gl  left join " + getLedgerTableName(Ledger) + " cu on gl.AccountID=cu.AccountID  " + _
                                        "where Posted= @posted " +
                                    "  order by gl.DateRaised"
            cmd = New SqlCommand(sqc_str, cnn)
            cmd.CommandType = CommandType.Text
            da.SelectCommand = cmd
        ElseIf postfilterID = 2 Then  'for historical invoices  
            ' Returns only amount and id columns, with Shipping as its own column, no account join
            ' and no ordering. Rows are still limited to unposted entries.
            sqc_str = "Declare @posted bit=0   " + _
                    "Select gl.AccountID as AccountNo," + _
                     "gl.Net as SubTotal," + _
                     "gl.Tax as Tax," + _
                     "gl.Shipping," + _
                     "gl.TransactionID," + _
                     "gl.LedgerRecordID  " + _
                     "from " + getTableName(Ledger) + " gl where Posted= @posted "
            cmd = New SqlClient.SqlCommand(sqc_str, cnn)
            cmd.CommandType = CommandType.Text
            da.SelectCommand = cmd
        End If
        Try
            ' Fill opens the closed connection itself and puts it back to closed when done; the
            ' Close in Finally is a second guard.
            da.Fill(dt)
        Catch ex As Exception
            Dim msg as string
            msg = "rjDB , Error  1"
            ' The exception is logged and swallowed here, so the caller only sees an empty or
            ' partly filled table.
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If cnn IsNot Nothing Then
                cnn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Finds journal rows whose InvoiceNo matches exactly, across all dates and posted states. It
    ''' uses the same columns as the postfilterID 0 query, so callers can bind either result in the
    ''' same way.
    ''' </summary>
    Private Shared Function getJournalByInvoiceNo(ByVal Ledger As Integer, ByVal InvoiceNo As String) As DataTable
        Dim sqc_str As String
        sqc_str = "Select gl.DateRaised as [Date]," + _
                                     "gl.JournalNo as Jr," + _
                                     "gl.AccountID as AccountNo," + _
                                     "isnull(cu.AccountName,dbo.str_label_gen('NF')) as [Name]," + _
                                     "gl.InvoiceNo as NoteNo," + _
                                     "gl.Notes as [Description]," + _
                                     "gl.Net as SubTotal," + _
                                      "gl.Tax," + _
                                     "(gl.Net+gl.Tax+gl.Shipping) as Total ," + _
                                     "gl.Posted," + _
                                     "gl.ConversionRate," + _
                                     "gl.LedgerRecordID," + _
                                     "gl.TransactionID " + _
                                        " from " + getTableName(Ledger) + _
                                           " gl " + _
                                         " left join " + getLedgerTableName(Ledger) + " cu on gl.AccountID=cu.AccountID  " + _
                                                "where gl.InvoiceNo=@InvoiceNo "
        Dim cnn As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim da As SqlDataAdapter = New SqlDataAdapter()
        Dim dt As DataTable = New DataTable("nodata")
        Dim cmd As SqlCommand
        cmd = New SqlClient.SqlCommand(sqc_str, cnn)
        ' The parameter is sized at 50 characters, so a longer invoice number is truncated to that
        ' size before it is compared.
        cmd.Parameters.Add("@InvoiceNo", SqlDbType.NVarChar, 50).Value = InvoiceNo
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg As String
            msg = "RJ , Error 1a "
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If cnn IsNot Nothing Then
                cnn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Maps ledger 2 and 3 to their journal tables; any other value returns the literal fail, which
    ''' is then spliced into the SQL as a table name.
    ''' </summary>
    Private Shared Function getTableName(ByVal ledger As Integer) As String
        If ledger = 2 Then Return "pj_rj_trn"
        If ledger = 3 Then Return "sj_rj_trn"
        Return "fail"
    End Function
    ''' <summary>
    ''' Pairs with getTableName and uses the same ledger numbers, returning the account table that
    ''' is joined for AccountName. The two mappings must stay in step.
    ''' </summary>
    Private Shared Function getLedgerTableName(ByVal ledger As Integer) As String
        If ledger = 2 Then Return "pl_acc"
        If ledger = 3 Then Return "sl_acc"
        Return "fail"
    End Function
    ''' <summary>
    ''' Lists the return transactions of one account from the ledger's returns table, oldest first.
    ''' The type code is joined from gl_trn_types, with NF put in its place when no type matches.
    ''' </summary>
    Public Shared Function rjLoadAvailableReturnsForInvoicePayment(ByVal AccountID As Integer, ByVal Ledger As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim sqc_str As String = ""
        ' For a ledger other than 2 or 3, getRtnsTable returns an empty string, which leaves from
        ' followed directly by the jr alias.
        sqc_str = "Select jr.DateRaised as [Date]," + _
                                        "jr.TransactionID," + _
                                        "jr.Reference," + _
                                        "jr.Value," + _
                                        "jr.TrnTypeID," + _
                                        "isnull(trn.Code,dbo.str_label_gen('NF')) as [Type]," + _
                                        "jr.ConversionRate " + _
                                            " from " + getRtnsTable(Ledger) + _
                                            " jr " + _
                                             " left join gl_trn_types trn on jr.TrnTypeID=trn.CodeID " + _
                                             " where jr.AccountID=@AccountID" + _
                                             " order by jr.DateRaised "
        Dim dt As DataTable = New DataTable("nodata")
        Dim cnn As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim da As SqlDataAdapter = New SqlDataAdapter()
        Dim cmd As SqlCommand = New SqlCommand(sqc_str, cnn)
        ' AccountID is the only filter, so returns of every date and type for that account are
        ' listed.
        cmd.Parameters.Add("@AccountID", SqlDbType.Int).Value = AccountID
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim msg as string
            msg = "rjDB , Error  2"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If cnn IsNot Nothing Then
                cnn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns 99 when the command ran without an exception and 0 when it failed. The number of
    ''' rows removed is not reported, so deleting a TransactionID that no longer exists still gives
    ''' 99.
    ''' </summary>
    Public Shared Function rjLoadAvailableReturnsRecordUpdate(ByVal TransactionID As Integer, ByVal Ledger As Integer, ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Integer
        Dim sqc_str As String = "" 'SP
        Dim Stage As Integer
        ' Only the exact lowercase value delete builds a statement, since string comparison is
        ' case-sensitive under the default Option Compare Binary.
        If updateAction = "delete" Then
            sqc_str = "Delete " + getRtnsTable(Ledger) + " Where TransactionID=@TransactionID"
        End If
        Stage = 99
        Dim cnn As SqlConnection = New SqlConnection(My.Settings.connectionString) 'connection
        Dim cmd As SqlCommand = New SqlCommand(sqc_str, cnn)
        cmd.Parameters.Add("@TransactionID", SqlDbType.Int).Value = TransactionID
        cmd.CommandType = CommandType.Text
        Try
            ' The connection is opened here by hand because ExecuteNonQuery, unlike Fill, needs an
            ' open connection.
            cnn.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Stage = 0
            Dim msg as string
            msg = "rjDB , Error  3"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If cnn IsNot Nothing Then
                cnn.Close()
            End If
        End Try
        Return Stage
    End Function
    ''' <summary>
    ''' Maps ledger 2 and 3 to their returns tables; any other value gives an empty string.
    ''' </summary>
    Private Shared Function getRtnsTable(ByVal Ledger As Integer) As String
        If Ledger = 2 Then Return "pl_trn_rtn"
        If Ledger = 3 Then Return "sl_trn_rtn"
        Return ""
    End Function
    ''' <summary>
    ''' Loads all the data needed to copy one note in a single round trip: a batch of three SELECTs.
    ''' The note lines, with item descriptions, come first; then the note header, with account name
    ''' and currency symbol; then the tax rows in TransactionID order. The header is matched on
    ''' TransactionID and the tax rows on InvoiceID plus SourceID, both against NoteID.
    ''' </summary>
    Public Shared Function NoteJrCopyLoad(ByVal NoteID As Integer, ledgerID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet
        Dim sqc_str As String = ""
        Dim sourceID As Integer
        If ledgerID = 2 Then
            ' The tax query also filters on SourceID, so this value keeps out tax rows of other
            ' sources that share the same InvoiceID.
            sourceID = Enum2.TaxSource.PurchaseDebitNote
            sqc_str = "Select r.InvoiceNo, " + _
                        "r.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description], " + _
                        "r.Qty as Quantity,r.UnitPrice,r.Notes,r.InvoiceID  from  pj_rj_inv r  " + _
                        "left join inv_in inv on r.ItemNumber=Inv.ItemNumber  " + _
                        "where r.NoteID=@NoteID  " + _
                        "Select j.InvoiceNo,j.DateRaised,j.Net,j.Tax,j.Shipping,j.Net+j.Tax+j.Shipping as Total,j.ConversionRate,j.JournalNo,j.Notes,j." + _
                            "AccountID,j.CurrencyID ,isnull(l.AccountName,dbo.str_label_gen('NF')) as AccountName," + _
                            "isnull(cur.CurrencySymbol,dbo.str_label_gen('NF')) as [CurrencySymbol]  " + _
                            "from pj_rj_trn j  " + _
                           "left join pl_acc l on j.AccountID=l.AccountID  " + _
                            "left join cmp_cur cur on j.CurrencyID=cur.CurrencyID   " + _
                            "where j.TransactionID=@NoteID  " + _
                            "Select jr.CodeID as TaxCodeID,isnull(cmp.Code,dbo.str_label_gen('NF'))  as TaxCode,jr.Tax,jr.TaxRate,jr.Taxable,jr.LCodeID as LocationCodeID   from pj_tx_trn jr  " + _
                            " left join cmp_code cmp on jr.CodeID=cmp.CodeID  " + _
                             " where jr.InvoiceID=@NoteID and jr.SourceID=@SourceID   " + _
                             "order by jr.TransactionID"
        ElseIf ledgerID = 3 Then
            sourceID = Enum2.TaxSource.SalesCreditNote
            sqc_str = "Select r.InvoiceNo, " + _
                        "r.ItemNumber,isnull(inv.ItemDesc,dbo.str_label_gen('NF')) as [Description], " + _
                        "r.Qty as Quantity,r.UnitPrice,r.Notes, r.InvoiceID  from  sj_rj_inv r  " + _
                        "left join inv_in inv on r.ItemNumber=Inv.ItemNumber  " + _
                        "where r.NoteID=@NoteID  " + _
                        "Select j.InvoiceNo,j.DateRaised,j.Net,j.Tax,j.Shipping,j.Net+j.Tax+j.Shipping as Total,j.ConversionRate,j.JournalNo,j.Notes,j.AccountID,j." + _
                        "CurrencyID ,isnull(l.AccountName,dbo.str_label_gen('NF')) as AccountName," + _
                        "isnull(cur.CurrencySymbol,dbo.str_label_gen('NF')) as [CurrencySymbol]  " + _
                            "from sj_rj_trn j  " + _
                            "left join sl_acc l on j.AccountID=l.AccountID  " + _
                            "left join cmp_cur cur on j.CurrencyID=cur.CurrencyID  " + _
                            "where j.TransactionID=@NoteID  " + _
                            "Select jr.CodeID as TaxCodeID,isnull(cmp.Code,dbo.str_label_gen('NF'))  as TaxCode,jr.Tax,jr.TaxRate,jr.Taxable,jr.LCodeID as LocationCodeID " + _
                            "  from sj_tx_trn jr  " + _
                             "left join cmp_code cmp on jr.CodeID=cmp.CodeID  " + _
                             "where jr.InvoiceID=@NoteID and jr.SourceID=@SourceID  " + _
                             "order by jr.TransactionID"
        End If
        Dim cnn As SqlConnection = New SqlConnection(My.Settings.connectionString)           'connection
        Dim ds As DataSet = New DataSet()                              'sets new dataset
        Dim da As SqlDataAdapter = New SqlDataAdapter()                'sets new sdadapter
        Dim cmd As SqlCommand = New SqlCommand(sqc_str, cnn)           'command
        cmd.Parameters.Add("@NoteID", SqlDbType.Int, 50).Value = NoteID
        ' Sent as TinyInt, so the enum value must fall between 0 and 255.
        cmd.Parameters.Add("@SourceID", SqlDbType.TinyInt, 50).Value = sourceID
        cmd.CommandType = CommandType.Text
        da.SelectCommand = cmd                                         'sets the commands
        Try
            da.Fill(ds)
        Catch ex As Exception
            Dim msg as string
            msg = "rjDB , Error  4"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If cnn IsNot Nothing Then
                cnn.Close()
            End If
        End Try
        ' Fill names the three result tables Table, Table1 and Table2 in batch order, so callers
        ' read them by position.
        Return ds
    End Function
    ''' <summary>
    ''' Hands the work to the stored procedure rj_items_load. The ledger goes as TinyInt and Count
    ''' as a bit, and the procedure decides which columns come back.
    ''' </summary>
    Public Shared Function ItemsLoad(ByVal AccountID As Integer, ByVal fromDate As Date, ByVal tillDate As Date, ByVal LedgerID As Integer, ByVal Count As Boolean, ByVal UserID As Integer, ByVal userS As String) As DataTable
        Dim cnn As SqlConnection = New SqlConnection(My.Settings.connectionString)      'connection
        Dim dt As DataTable = New DataTable("nodata")                'sets a new datatable
        Dim da As SqlDataAdapter = New SqlDataAdapter()           'sets the dataadapter
        Dim cmd As SqlCommand = New SqlCommand("rj_items_load", cnn) 'creates the new SQL CMD and defines the connection and SP
        cmd.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        cmd.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        cmd.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = tillDate
        cmd.Parameters.Add("@Ledger", SqlDbType.TinyInt, 50).Value = LedgerID
        cmd.Parameters.Add("@Count", SqlDbType.Bit, 50).Value = Count
        cmd.CommandType = CommandType.StoredProcedure         'defines the SP type
        da.SelectCommand = cmd       'sets the sdadapter to the command
        Try
            da.Fill(dt)       'executes the command
        Catch ex As Exception
            Dim msg as string
            msg = "rjDB , Error  5"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If cnn IsNot Nothing Then
                cnn.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Reserves the next return note number for an account and formats it. SL reads the cr counter
    ''' columns of cmp_dt and PL the dr ones. The batch adds 1, stores the new count, then selects
    ''' the prefix, new count, suffix and size, so each successful call uses up a number. Any other
    ''' Ledger string leaves the SQL empty; the command then fails, and an empty string is returned.
    ''' </summary>
    Public Shared Function getreturnID(ByVal Ledger As String, ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As String
        Dim sqc_str As String = ""
        Dim value As String = ""
        Dim dr As SqlDataReader
        Dim cnn As SqlConnection
        If Ledger = "SL" Then
            sqc_str = "Declare @ID int,@prefix nvarchar(50),@suffix nvarchar(50),@size int  " + _
                                                              "Select @ID=crCount,@prefix=crPrefix,@suffix=crSuffix,@size=crSize from cmp_dt where AccountID=@AccountID  " + _
                                                             "Set @ID=@ID+1  Update cmp_dt set crCount =@ID where AccountID=@AccountID  " + _
                                                              "Select @Prefix as Prefix,@ID as ID, @Suffix as Suffix, @size as Size"
        ElseIf Ledger = "PL" Then
            sqc_str = "Declare @ID int,@prefix nvarchar(50),@suffix nvarchar(50),@size int  " + _
                                                               "Select @ID=drCount,@prefix=drPrefix,@suffix=drSuffix,@size=drSize from cmp_dt where AccountID=@AccountID  " + _
                                                               "Set @ID=@ID+1  Update cmp_dt set drCount =@ID where AccountID=@AccountID  " + _
                                                               "Select @Prefix as Prefix,@ID as ID, @Suffix as Suffix, @size as Size"
        End If
        cnn = New SqlConnection(My.Settings.connectionString) 'connection
        Dim cmd As SqlCommand = New SqlCommand(sqc_str, cnn) 'command
        cmd.Parameters.Add("@CompanyID", SqlDbType.Int, 50).Value = AccountID
        cmd.CommandType = CommandType.Text
        Try
            ' The batch runs on ConnectionX, and the Using block disposes it even when the reader
            ' throws.
            Using ConnectionX As New SqlConnection(My.Settings.connectionString)
                ConnectionX.Open()
                Dim CommandX As New SqlClient.SqlCommand(sqc_str, ConnectionX)
                CommandX.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
                CommandX.CommandType = CommandType.Text
                dr = CommandX.ExecuteReader()
                ' Walks every result set and every row. Only the final SELECT returns rows, and
                ' the last row read sets the value.
                Do
                    While dr.Read
                        ' The value is prefix, then ID zero-padded to Size digits, then suffix.
                        ' For example, prefix CR, ID 42, Size 5 and suffix -A give CR00042-A. An
                        ' ID with more digits than Size is not cut short.
                        value = dr(0) + Convert.ToInt32(dr(1)).ToString("D" & dr(3).ToString()) + dr(2)
                    End While
                Loop While dr.NextResult()
                dr.Close()
                ConnectionX.Close()
            End Using
        Catch ex As Exception
            Dim msg as string
            msg = "rjDB , Error  6"
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            If cnn IsNot Nothing Then
                cnn.Close()
            End If
        End Try
        Return value
    End Function
End Class
