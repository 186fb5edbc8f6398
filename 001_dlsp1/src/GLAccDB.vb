' Data access for general-ledger accounts and for the table that maps task names to default
' accounts, all against the SQL Server database named in the connectionString setting. Each shared
' method builds its own connection and command, runs one query or procedure, and closes the
' connection in Finally. Failures are not rethrown. They are logged through ErrorLog.WriteMsg with
' a numbered caption. Readers then return whatever was filled, usually nothing, and writers and
' the getDefault lookups return 0. Callers must therefore check row counts or status codes rather
' than catch exceptions.
Imports System.Data.SqlClient
Imports mireto.sharedFunctions
Imports additional_functions_contr
Public Class GLAccDB


    ''' <summary>
    ''' Returns one row per account, ordered by AccountNo. Type falls back to the database's
    ''' dbo.str_label_gen('NF') text when the account's type has no gl_types row. Balance is an
    ''' empty-string column beside the numeric BalanceValue, and nothing here fills it.
    ''' </summary>
    Public Shared Function AccountIndexLoad(UserID As Integer, ByVal userS As String) As DataTable
        Dim myConnection As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim Str As String = "Select g.AccountID as [AccountNo],g.AccountName as [Name],g.AccountTypeID,isnull(ty.TypeDesc,dbo.str_label_gen('NF')) as [Type],'' as Balance,g.Balance as BalanceValue  from gl_acc g  " _
         & " left join gl_types ty on g.AccountTypeID = ty.TypeID  " _
         & " Order By g.AccountID"

        Dim dt As New DataTable("nodata")
        Dim da As New SqlDataAdapter
        Dim myCommand As SqlCommand = New SqlCommand(Str, myConnection)
        myCommand.CommandType = CommandType.Text
        da.SelectCommand = myCommand
        ' Fill opens the connection itself when it is closed on entry and closes it again, so no
        ' Open is needed. On failure, the table named nodata comes back without rows.
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim en As String = "GlAccDB , Error 1"
            ErrorLog.WriteMsg(en, ex)
        Finally
            ' Closing an already closed connection does nothing, so this Finally is harmless after
            ' Fill has closed it.
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Loads the single account whose AccountID matches, with its dates, notes and active flag. An
    ''' unknown id gives a table with its columns but no rows.
    ''' </summary>
    Public Shared Function AccountBalance(AccountID As Integer, UserID As Integer, ByVal userS As String) As DataTable

        Dim myConnection As SqlConnection = New SqlConnection(My.Settings.connectionString)

        Dim da As New SqlDataAdapter
        Dim Str As String = "Select AccountID,AccountName,g.AccountTypeID,isnull(gl_types.TypeDesc,dbo.str_label_gen('NF')) as [Type],g.DateCreated,g.LastUpdated,'' as Balance,g.Balance as BalanceValue ,g.AddDescription,g.IsActive " _
         & "  from gl_acc g " _
         & " left join gl_types on g.AccountTypeID = gl_types.TypeID " _
         & " where g.AccountID=@AccountID"
        Dim myCommand As SqlCommand = New SqlCommand(Str, myConnection)
        myCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        myCommand.CommandType = CommandType.Text
        da.SelectCommand = myCommand
        Dim dt As New DataTable("nodata")

        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim en As String = "GlAccDB , Error  2"
            ErrorLog.WriteMsg(en, ex)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Points the default for TaskName at AccountID. It returns 99 whenever the statement runs,
    ''' even if no gl_defaults row has that TaskName, and returns 0 only when execution throws.
    ''' </summary>
    Public Shared Function DefaultUpdate(AccountID As Integer, TaskName As String, UserID As Integer, ByVal userS As String) As Integer
        Dim myConnection As SqlConnection
        Dim myCommand As SqlCommand
        Dim ReturnValue As Integer = 99
        Dim Str As String = "Update gl_defaults set AccountID =@AccountID,LastUpdated=getdate() where  TaskName =@TaskName "
        myConnection = New SqlConnection(My.Settings.connectionString)
        myCommand = New SqlCommand(Str, myConnection)
        myCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        myCommand.Parameters.Add("@TaskName", SqlDbType.VarChar, 50).Value = TaskName
        myCommand.CommandType = CommandType.Text
        Try
            myConnection.Open()
            myCommand.ExecuteNonQuery()
        Catch ex As Exception
            ReturnValue = 0
            Dim en As String = "GlAccDB , Error 3"
            ErrorLog.WriteMsg(en, ex)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return ReturnValue
    End Function

    'Used to load attributes in order to classify general 
    Public Shared Function AttributesLoad(UserID As Integer, ByVal userS As String) As DataSet


        ' Each result set that gl_attributes_load produces becomes its own table in the DataSet,
        ' in order.
        Dim attrb As New DataSet
        Dim myConnection As SqlConnection = New SqlConnection(My.Settings.connectionString)

        ' The procedure name is passed as command text, so it runs as a one-statement batch rather
        ' than through CommandType.StoredProcedure.
        Dim sqDa As New SqlDataAdapter("gl_attributes_load", myConnection)

        Try
            sqDa.Fill(attrb)
        Catch ex As Exception
            Dim en As String = "GlAccDB , Error  4"
            ErrorLog.WriteMsg(en, ex)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return attrb

    End Function

    'Updates the gl accounts table
    Public Shared Function AccountUpdate(AccountID As Integer, AccountName As String, TypeID As Integer, Notes As String, updateAction As String, IsActive As Boolean, UserID As Integer, ByVal userS As String) As Integer
        Dim myConnection As SqlConnection
        Dim myCommand As SqlCommand
        ' Status returned to the caller: 99 means success, 1 means a delete was refused because
        ' the balance is non-zero, and 0 means execution threw.
        Dim ReturnValue As Integer = 99

        Dim Str As String = ""
        ' The action string must be exactly 'delete', 'insert' or 'update'. Any other value leaves
        ' Str empty, so execution throws and the method returns 0.
        If updateAction = "delete" Then
            ' The delete refuses accounts that carry a balance by selecting 1 and returning before
            ' anything is removed. Transactions in gl_acc_trn are deleted before the account row.
            ' For an AccountID with no row, @balance is NULL, the <> test is not true, both
            ' deletes touch nothing, and 99 is still returned.
            Str = "Declare @balance decimal(19,5)=(Select Balance from gl_acc where AccountID=@AccountID) " _
             & " if (@balance <>0 ) Begin Select 1 " _
             & " Return End " _
             & " Delete gl_acc_trn where AccountID=@AccountID" _
             & " Delete gl_acc where AccountID = @AccountID" _
             & " Select 99"
        ElseIf updateAction = "insert" Then
            ' The insert sets only id, name, type and the two dates. Notes and IsActive are bound
            ' below but not referenced by this text.
            Str = "Insert gl_acc(AccountID, AccountName, AccountTypeID,  DateCreated, LastUpdated) " _
              & " Values(@AccountID,@AccountName,@AccountTypeID,getdate(),getdate())  " _
               & " Select 99"
        ElseIf updateAction = "update" Then
            Str = "Update gl_acc set AccountName=@AccountName,AddDescription=@Notes,LastUpdated=getdate()," _
             & "AccountTypeID=@AccountTypeID,IsActive=@IsActive where AccountID=@AccountID  " _
               & " Select 99"
        End If


        myConnection = New SqlConnection(My.Settings.connectionString)
        myCommand = New SqlCommand(Str, myConnection)
        ' All five parameters are bound for every action. SQL Server simply ignores those the
        ' chosen text does not reference.
        myCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        myCommand.Parameters.Add("@AccountName", SqlDbType.NVarChar, 100).Value = AccountName
        myCommand.Parameters.Add("@AccountTypeID", SqlDbType.Int, 50).Value = TypeID
        myCommand.Parameters.Add("@Notes", SqlDbType.NVarChar, 1000).Value = Notes
        myCommand.Parameters.Add("@IsActive", SqlDbType.Bit, 10).Value = IsActive
        myCommand.CommandType = CommandType.Text
        Try
            myConnection.Open()
            ' ExecuteScalar reads the first column of the first row. That is the trailing Select
            ' 99, or the delete's early Select 1 when the balance blocks it.
            ReturnValue = Convert.ToInt32(myCommand.ExecuteScalar)
        Catch ex As Exception
            ReturnValue = 0
            Dim en As String = "GlAccDB , Error 5"
            ErrorLog.WriteMsg(en, ex)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return ReturnValue
    End Function


    ''' <summary>
    ''' Lists every gl_defaults task with its assigned account. AccountNo is 0 and Name is the 'NF'
    ''' label when no gl_acc row matches, and LastUpdated falls back to DateRaised for a default
    ''' that has never been updated.
    ''' </summary>
    Public Shared Function DefaultsLoad(UserID As Integer, ByVal userS As String) As DataSet


        Dim myConnection As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim da As New SqlDataAdapter
        Dim Str As String = "Select d.TaskName,d.CLabel as [TaskDescription]," _
         & "isnull(g.AccountName,dbo.str_label_gen('NF')) as [Name],isnull(g.AccountID,0) as AccountNo,isnull(d.LastUpdated,d.DateRaised) as LastUpdated  " _
         & " from gl_defaults d " _
         & " left join gl_acc g on d.AccountID=g.AccountID " _
         & " order by d.AccountID"

        Dim myCommand As SqlCommand = New SqlCommand(Str, myConnection)
        myCommand.CommandType = CommandType.Text
        da.SelectCommand = myCommand
        Dim dt As New DataSet
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim en As String = "GlAccDB , Error  6"
            ErrorLog.WriteMsg(en, ex)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return dt
    End Function

   
    'Used to verify if a default is Set using TasName , system maintained TaskName can not be deleted or inserted
    Public Shared Function DefaultVerify(TaskName As String, UserID As Integer, ByVal userS As String) As DataTable


        Dim myConnection As SqlConnection = New SqlConnection(My.Settings.connectionString)
        ' Returns zero rows for an unknown TaskName. When the task exists but its account does
        ' not, AccountID is 0 and AccountName is empty, which tells the caller that no default is
        ' set.
        Dim Str As String = "Select isnull(gl.AccountID,0) as AccountID,isnull(gl.AccountName,'') as AccountName,def.CLabel as TaskDescription " _
         & " from gl_defaults def " _
         & " left join gl_acc gl on def.AccountID= gl.AccountID " _
         & " where  def.TaskName=@TaskName"

        Dim dt As New DataTable("nodata")
        Dim da As New SqlDataAdapter
        Dim myCommand As SqlCommand = New SqlCommand(Str, myConnection)

        myCommand.Parameters.Add("@TaskName", SqlDbType.VarChar, 50).Value = TaskName
        myCommand.CommandType = CommandType.Text
        da.SelectCommand = myCommand
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim en As String = "GlAccDB , Error  7"
            ErrorLog.WriteMsg(en, ex)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return dt
    End Function


    'Returns the selected creditor control account
    Public Shared Function getDefaultAccountCreditors() As Integer

        ' The four getDefault lookups differ only in the TaskName literal. The result is assigned
        ' through the function name, so an exception leaves it at 0. When no row matches,
        ' ExecuteScalar returns Nothing, which also converts to 0. A NULL AccountID fails the
        ' Integer conversion, is logged, and likewise yields 0.
        Dim myConnection As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim Str As String = "Select AccountID from gl_defaults where TaskName='Creditors'"
        Dim myCommand As SqlCommand = New SqlCommand(Str, myConnection)

        myCommand.CommandType = CommandType.Text

        Try
            myConnection.Open()
            getDefaultAccountCreditors = myCommand.ExecuteScalar
        Catch ex As Exception
            Dim en As String = "GlAccDB , Error  8"
            ErrorLog.WriteMsg(en, ex)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try

    End Function

    'Returns the selected Debtor control account
    Public Shared Function getDefaultAccountDebtors() As Integer

        Dim myConnection As SqlConnection = New SqlConnection(My.Settings.connectionString)
        ' Keyed on 'Debtors'; 0 comes back under the same conditions as the creditors lookup.
        Dim Str As String = "Select AccountID from gl_defaults where TaskName='Debtors'"
        Dim myCommand As SqlCommand = New SqlCommand(Str, myConnection)

        myCommand.CommandType = CommandType.Text

        Try
            myConnection.Open()
            getDefaultAccountDebtors = myCommand.ExecuteScalar
        Catch ex As Exception
            Dim en As String = "GlAccDB , Error  8.1"
            ErrorLog.WriteMsg(en, ex)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try

    End Function


    'Returns the selected foreign exchange loss control account
    Public Shared Function getDefaultForExchangeLossAccount() As Integer

        Dim myConnection As SqlConnection = New SqlConnection(My.Settings.connectionString)
        ' Keyed on 'ForeignExchangeLoss'; a separate TaskName from the gain account, so the two
        ' can point to different accounts.
        Dim Str As String = "Select AccountID from gl_defaults where TaskName='ForeignExchangeLoss'"
        Dim myCommand As SqlCommand = New SqlCommand(Str, myConnection)

        myCommand.CommandType = CommandType.Text

        Try
            myConnection.Open()
            getDefaultForExchangeLossAccount = myCommand.ExecuteScalar
        Catch ex As Exception
            Dim en As String = "GlAccDB , Error  8.2"
            ErrorLog.WriteMsg(en, ex)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try

    End Function


    'Returns the selected foreign exchange gain control account
    Public Shared Function getDefaultForExchangeGainAccount() As Integer

        Dim myConnection As SqlConnection = New SqlConnection(My.Settings.connectionString)
        ' Keyed on 'ForeignExchangeGain'; 0 means no usable default, exactly as for the other
        ' lookups.
        Dim Str As String = "Select AccountID from gl_defaults where TaskName='ForeignExchangeGain'"
        Dim myCommand As SqlCommand = New SqlCommand(Str, myConnection)

        myCommand.CommandType = CommandType.Text

        Try
            myConnection.Open()
            getDefaultForExchangeGainAccount = myCommand.ExecuteScalar
        Catch ex As Exception
            Dim en As String = "GlAccDB , Error  8.3"
            ErrorLog.WriteMsg(en, ex)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try

    End Function

    'Retrieves a general ledger account based on in account Number and the posting date range
    Public Shared Function AccountTransactionsLoad(AccountID As Integer, fromDate As DateTime, till As DateTime, UserID As Integer, ByVal userS As String) As DataSet
        ' Rows come from gl_ledgerLog_load for one account between fromDate and till. Whether each
        ' end of the range is inclusive is decided by that procedure. Each result set becomes a
        ' table in the returned DataSet.
        Dim myConnection As SqlConnection = New SqlConnection(My.Settings.connectionString)
        Dim da As New SqlDataAdapter
        Dim myCommand As SqlCommand = New SqlCommand("gl_ledgerLog_load", myConnection)
        myCommand.Parameters.Add("@AccountID", SqlDbType.Int, 50).Value = AccountID
        ' DateTime2 carries the full .NET DateTime range and precision, so the boundary times
        ' reach the procedure without rounding.
        myCommand.Parameters.Add("@fromDate", SqlDbType.DateTime2, 50).Value = fromDate
        myCommand.Parameters.Add("@tillDate", SqlDbType.DateTime2, 50).Value = till
        myCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand = myCommand
        Dim dt As New DataSet
        Try
            da.Fill(dt)
        Catch ex As Exception
            Dim en As String = "GlAccDB , Error  9"
            ErrorLog.WriteMsg(en, ex)
        Finally
            If Not myConnection Is Nothing Then
                myConnection.Close()
            End If
        End Try
        Return dt
    End Function


End Class
