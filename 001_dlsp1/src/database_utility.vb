' Supplies the SQL Server setup scripts held in the project resources and runs them against a
' given connection string. RunScript cuts a script into batches at GO lines and sends them in
' order over one connection. updatesGetListofScripts and RunTableIndexRebuildScript turn success
' or failure into integer codes, and failures are logged through ErrorLog rather than thrown.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Namespace Global.DataLayerStore
Public Class database_utility


    Public Shared Function getSQLScript_tables() As String
        Return My.Resources.database_scripts.tables
    End Function

    Public Shared Function getSQLScript_procedures() As String
        Return My.Resources.database_scripts.procedures
    End Function

    Public Shared Function getSQLScript_udf_functions() As String
        Return My.Resources.database_scripts.udf_functions
    End Function

    Public Shared Function getSQLScript_defaultproduction() As String
        Return My.Resources.database_scripts.defaultproductiondata
    End Function

    Public Shared Function getSQLScript_defaultaccounts() As String
        Return My.Resources.database_scripts.defaultaccountdata
    End Function


    ''' <summary>
    ''' Returns 51 when the update script runs through and 50 when RunScript reports failure. The
    ''' script text itself is appended to the name, so a failure log entry carries the whole script.
    ''' </summary>
    Public Shared Function updatesGetListofScripts(ByVal connectionString As String) As Object
        If database_utility.RunScript(connectionString, My.Resources.database_scripts_updates.updateto1_3_1, "Update Script: " & My.Resources.database_scripts_updates.updateto1_3_1) = False Then
            Return 50
        End If

        Return 51
    End Function
    ''' <summary>
    ''' Batches run one after another without a transaction, so if the third of five fails, the
    ''' first two stay applied and the method returns False.
    ''' </summary>
    Public Shared Function RunScript(ByVal connectionString As String, ByVal script As String, ByVal ScriptName As String) As Boolean
        Dim commandText() As String = ParseScriptToCommands(script)
        Dim conn = New System.Data.SqlClient.SqlConnection(connectionString)
        Try
            conn.Open()
            Dim sqlCommand As New System.Data.SqlClient.SqlCommand()
            sqlCommand.Connection = conn
            For Each commandText1 As String In commandText

                ' Splitting can leave empty or whitespace-only pieces, for example after a
                ' trailing GO, and those are skipped rather than sent.
                If commandText1.Trim().Length > 0 Then
                    sqlCommand.CommandText = commandText1
                    sqlCommand.ExecuteNonQuery()
                End If
            Next
        Catch ex As SqlException
            Dim errMsg As String = ex.Procedure.ToString
            If errMsg Is Nothing Then
                errMsg = ""
            End If

            ErrorLog.WriteMsgInstallSQLFailed("Database  " & ScriptName & " " & errMsg, ex)
            Return False
        Catch ex As Exception
            ErrorLog.WriteMsgInstall("Database  " & ScriptName, ex)
            Return False
        Finally
            conn.Dispose()
        End Try
        Return True
    End Function

    Private Shared Function ParseScriptToCommands(ByVal strScript As String) As String()
        ' GO separates batches for client tools and is not T-SQL, so it is cut out here. The match
        ' is GO plus CRLF in any case: "A" & vbCrLf & "go" & vbCrLf & "B" splits into "A" & vbCrLf
        ' and "B".
        Dim commandText() As String = System.Text.RegularExpressions.Regex.Split(strScript, "GO" & vbCrLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        Return commandText
    End Function

    ''' <summary>
    ''' Sends the whole rebuild script as a single command without splitting at GO, and returns 99
    ''' on success or 0 after logging a failure.
    ''' </summary>
    Public Shared Function RunTableIndexRebuildScript(ByVal connectionString As String) As Integer
        Dim conn = New System.Data.SqlClient.SqlConnection(connectionString)
        Try
            conn.Open()
            Dim sqlCommand As New System.Data.SqlClient.SqlCommand()
            sqlCommand.Connection = conn
            sqlCommand.CommandText = My.Resources.database_scripts.rebuildTableIndexes
            sqlCommand.ExecuteNonQuery()
        Catch ex As SqlException
            Dim errMsg As String = ex.Procedure.ToString
            If errMsg Is Nothing Then
                errMsg = ""
            End If

            ErrorLog.WriteMsgInstallSQLFailed("Database Index Rebuild ", ex)
            Return 0
        Catch ex As Exception
            ErrorLog.WriteMsgInstall("Database Index Rebuild ", ex)
            Return 0
        Finally
            conn.Dispose()
        End Try
        Return 99

    End Function
End Class
End Namespace
