' Data access over OleDb that reads its connection string from MyDB and reports every failure
' through Common.paramo_errors. check_dbConnection probes the configured string with a trivial
' query. GetSPData and GetData each open a new connection per call, run the given command text,
' and turn rows into Anypar name/value pairs, skipping NULL columns. Check_ConsultaSQL runs
' GetData and hands the same recordset to three shared loaders. On failure the methods log an
' error and return Nothing, or False for the Boolean ones, so callers must test the result before
' using it.
Imports Common.paramo_errors
Imports Common.validations_manager
Imports System.Data.OleDb

Partial Public Class DB
'' FUNCIONES ACCESO A DATOS
#Region "DB LAYER"
    ' -----------------------------------------------------------------------------
    Public Function check_dbConnection() As Boolean

        ' Declared outside the Try so the Catch can dispose it even when Open fails.
        Dim strConn As New OleDb.OleDbConnection
        Try
            Dim result As Boolean = False

            ' An empty string is reported as a configuration error and returns False without
            ' trying to open; a Nothing connectionString throws here instead and ends in the
            ' Catch.
            If MyDB.connectionString.Length = 0 Then
                Common.paramo_errors.ErrorApp(Common.codigo.ERR_CONFIG, _
                                              Common.paramo_errors.getMessage(Common.codigo.ERR_CONFIG), _
                                              Nothing)
                Return result
            End If

            Dim cmd As Data.OleDb.OleDbCommand
            Dim strSQL As String = ""

            strConn.ConnectionString = MyDB.connectionString
            strConn.Open()

            ' Success only proves the server accepted the connection and ran a statement, not that
            ' any table or procedure exists.
            strSQL = "SELECT 1;"
            cmd = New Data.OleDb.OleDbCommand(strSQL, strConn)
            cmd.ExecuteScalar()

            strConn.Close()
            strConn.Dispose()

            Log(indentar(2) & "conexion db OK")

            result = True

            Return result

        Catch ex As Exception
            Common.paramo_errors.ErrorApp(Common.codigo.ERR_CONNECTION_DB, _
                                       Common.paramo_errors.getMessage(Common.codigo.ERR_CONNECTION_DB), _
                                       ex)
            strConn.Dispose()
            ' Nothing converted to Boolean is False, so to the caller a connection failure looks
            ' the same as a missing configuration.
            Return Nothing
        End Try

    End Function
    ' -----------------------------------------------------------------------------
    Public Function GetSPData(ByVal _spName As String, _
                               ByVal _arrParams As Dictionary(Of String, Object), _
                               ByVal _indexFile As Integer, ByVal _indexDoc As Integer) As List(Of Anypar)

        Dim cmd As Data.OleDb.OleDbCommand
        Dim strConn As New OleDb.OleDbConnection
        Dim rdr As OleDb.OleDbDataReader

        Dim result As New List(Of Anypar)
        Dim err_msg As String

        Try
            ': conexion db
            strConn.ConnectionString = MyDB.connectionString
            strConn.Open()

            ': comando
            cmd = New Data.OleDb.OleDbCommand(_spName, strConn)
            ' The name is sent as plain command text, so _spName must be a statement the provider
            ' accepts as text, and OleDb binds parameters by position, so the dictionary's
            ' enumeration order must match the placeholders.
            cmd.CommandType = Data.CommandType.Text

            ': cargo parametros buscados en el sp
            For Each kvp As KeyValuePair(Of String, Object) In _arrParams
                Dim p As New Anypar(kvp.Key, kvp.Value)
                ' Each pair is wrapped in Anypar because that is the type
                ' _factory.getOleDbParameter takes.
                cmd.Parameters.Add(_factory.getOleDbParameter(p))
            Next

            ': ejecuto
            rdr = cmd.ExecuteReader()

            While rdr.Read
                ': levanto los valores de salida del sp
                Dim _items As New List(Of Anypar)
                ' NULL columns are dropped, so a row's list can be shorter than FieldCount and
                ' values must be found by name, not by index.
                For i = 0 To rdr.FieldCount - 1
                    If Not IsDBNull(rdr.GetValue(i)) Then
                        _items.Add(New Anypar(rdr.GetName(i), rdr.GetValue(i)))
                    End If
                Next

                ' Replaces instead of appending, so only the last row survives: rows {a=1} then
                ' {a=2} give {a=2}, and with no rows the result stays the empty list created
                ' above, not Nothing.
                result = _items
            End While

            Return result

        Catch ex As OleDb.OleDbException
            err_msg = "Error al consultar el sp"
            Common.paramo_errors.ErrorApp(Common.codigo.ERR_SP_SQL, _
                                       Common.paramo_errors.getMessage(Common.codigo.ERR_SP_SQL) & vbNewLine & err_msg, ex)
            ' OleDb errors such as bad SQL or parameters report ERR_SP_SQL; any other exception
            ' goes to the next handler and reports SQL_RESULT.
            Return Nothing

        Catch ex As Exception
            err_msg = "Error al consultar el sp"
            Common.paramo_errors.ErrorApp(Common.codigo.SQL_RESULT, _
                                       Common.paramo_errors.getMessage(Common.codigo.SQL_RESULT) & vbNewLine & err_msg, ex)
            Return Nothing
        Finally
            ' VB starts rdr as Nothing, so if Open or ExecuteReader threw there is no reader to
            ' close; the connection is disposed on every path.
            If rdr IsNot Nothing Then rdr.Close()
            strConn.Dispose()
        End Try

    End Function
    ' -----------------------------------------------------------------------------
    Public Function GetData(ByVal _sqlScript As String, _
                               ByVal _indexFile As Integer, ByVal _indexDoc As Integer) As List(Of List(Of Anypar))

        Dim result As New List(Of List(Of Anypar))
        Dim cmd As Data.OleDb.OleDbCommand
        Dim strConn As New OleDb.OleDbConnection
        Dim rdr As OleDb.OleDbDataReader
        Dim err_msg As String
        ' Status record for this file and document index, built before the Try; the script text is
        ' stored into it only after the connection has opened.
        Dim interesa = toWatInfo(wat_info.WI_SQL_RESULT, _
                                    MP_INFO, _
                                    Common.codigo.NO_ERROR, _
                                    MSG_RESULT(INFO_PROCESS_RESULT.PR_SQL_RESULT), _
                                    Nothing, _
                                    _indexFile, _
                                    _indexDoc)

        Try
            ': conexion db
            strConn.ConnectionString = MyDB.connectionString
            strConn.Open()
            interesa.sql = _sqlScript

            ' -- DEBUG ----------------------------------------------------------------------------------------------
            Log(_sqlScript, False)
            '------------------------------------------------------------------------------------------------------

            ': comando
            cmd = New Data.OleDb.OleDbCommand(_sqlScript, strConn)
            cmd.CommandType = Data.CommandType.Text

            ': ejecuto
            rdr = cmd.ExecuteReader()

            While rdr.Read
                ': levanto los valores de salida del sp
                Dim _items As New List(Of Anypar)
                For i = 0 To rdr.FieldCount - 1
                    If Not IsDBNull(rdr.GetValue(i)) Then
                        _items.Add(New Anypar(rdr.GetName(i), rdr.GetValue(i)))
                    End If
                Next

                ' A row whose columns are all NULL is added as Nothing instead of being skipped,
                ' so result.Count equals the rows read: rows {x=1}, all NULL, {x=3} give [list,
                ' Nothing, list], and consumers must check each entry.
                If _items.Count > 0 Then
                    result.Add(_items)
                Else
                    result.Add(Nothing)
                End If

            End While

            Return result

            ' ------------------------------------------------------------------------------------------------------------------------------
        Catch ex As OleDb.OleDbException
            err_msg = "Error al consultar el sp"
            Common.paramo_errors.ErrorApp(Common.codigo.ERR_SP_SQL, _
                     Common.paramo_errors.getMessage(Common.codigo.ERR_SP_SQL) & vbNewLine & err_msg, ex)

            ' Unlike GetSPData, failures here also call AbortarProceso with the same code and the
            ' file and document indexes, then still return Nothing.
            AbortarProceso(Common.codigo.ERR_SP_SQL, _
                                   MP_INFO, _
                                   Common.codigo.NO_ERROR, _
                                   Common.paramo_errors.getMessage(Common.codigo.ERR_SP_SQL), _
                                   Nothing, _
                                   _indexFile, _
                                   _indexDoc)
            Return Nothing

        Catch ex As Exception
            err_msg = "Error al consultar el sp"
            Common.paramo_errors.ErrorApp(Common.codigo.SQL_RESULT, _
                     Common.paramo_errors.getMessage(Common.codigo.SQL_RESULT) & vbNewLine & err_msg, ex)

            AbortarProceso(Common.codigo.SQL_RESULT, _
                                   MP_INFO, _
                                   Common.codigo.NO_ERROR, _
                                   Common.paramo_errors.getMessage(Common.codigo.SQL_RESULT), _
                                   Nothing, _
                                   _indexFile, _
                                   _indexDoc)
            Return Nothing
        Finally
            If rdr IsNot Nothing Then rdr.Close()
            strConn.Dispose()
        End Try

    End Function
    ' -----------------------------------------------------------------------------
    Public Function Check_ConsultaSQL(ByVal _sql As String, _
                                      ByVal _params As Dictionary(Of String, Object), _
                                      ByVal _indexFile As Integer, _
                                      ByVal _indexDoc As Integer) As Boolean

        ' GetData has already logged and aborted on failure, so Nothing here only needs to become
        ' False.
        Dim sqlRecordset As List(Of List(Of Anypar)) = GetData(_sql, _
                                                   _indexFile, _
                                                   _indexDoc)

        If sqlRecordset Is Nothing Then
            Return False
        End If
        ' ------------------------------------------------------------------------------------------------------
        SharedSQL_BP.setCargo(sqlRecordset,
                                    Common.codigo.ERR_BAD_PRESENT_INF,
                                    getMessage(Common.codigo.ERR_BAD_PRESENT_INF),
                                    _indexFile,
                                    _indexDoc)
        ' The same recordset instance goes to SharedSQL_BP above, here, and SharedSQL_Saldo below,
        ' in that order, each with the ERR_BAD_PRESENT_INF code and message plus the indexes.
        SharedSQL_Distribuido.setCargo(sqlRecordset,
                                    Common.codigo.ERR_BAD_PRESENT_INF,
                                    getMessage(Common.codigo.ERR_BAD_PRESENT_INF),
                                    _indexFile,
                                    _indexDoc)
        SharedSQL_Saldo.setCargo(sqlRecordset,
                                    Common.codigo.ERR_BAD_PRESENT_INF,
                                    getMessage(Common.codigo.ERR_BAD_PRESENT_INF),
                                    _indexFile,
                                    _indexDoc)

        ' Always True at this point because Nothing returned earlier; it reports only that the
        ' query ran, not that rows were found or that the loaders accepted them.
        Return sqlRecordset IsNot Nothing
    End Function
#End Region
End Class
