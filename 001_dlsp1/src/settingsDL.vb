' Reads and writes persisted application settings that describe how to reach the database. The
' getters map the stored dbType ("SQLEXPRESS", "SQLSERVER" or "localDB") to an instance or service
' name. Each writer assigns one setting and calls Save at once. writeConnectionString builds its
' string from the dbType and serviceName already stored, so writedbType and writeDbSrvName must
' run before it.
Namespace Global.DataLayerStore
Public Class settingsDL
    ''' <summary>
    ''' Any other dbType, including an empty one, falls back to "localhost". SQLSERVER returns the
    ''' stored serviceName rather than a fixed instance.
    ''' </summary>
    Public Shared Function DBInstance() As String
        If My.Settings.dbType = "SQLEXPRESS" Then Return ".\SQLEXPRESS"
        If My.Settings.dbType = "SQLSERVER" Then Return My.Settings.serviceName
        If My.Settings.dbType = "localDB" Then Return "(localdb)\v11.0"

        Return "localhost"
    End Function
    ''' <summary>
    ''' No return type is declared, so this returns Object. localDB and unknown types give an empty
    ''' string.
    ''' </summary>
    Public Shared Function ServiceName()
        If My.Settings.dbType = "SQLEXPRESS" Then Return "MSSQL$SQLEXPRESS"
        If My.Settings.dbType = "SQLSERVER" Then Return "MSSQLSERVER"
        Return ""
    End Function
    Public Shared Function dbType() As String
        Return My.Settings.dbType
    End Function
    Public Shared Function dbConnectionString() As String
        Return My.Settings.connectionString
    End Function

    Public Shared Function dbServerName() As String
        Return My.Settings.serviceName
    End Function
    Public Shared Function CurrentDB() As String
        ' The name is uppercased, so a stored "myDb" comes back as "MYDB".
        Return My.Settings.dbName.ToUpper
    End Function
    Public Shared Function showErrorMsgBox() As Boolean
        Return My.Settings.ShowErrorMsgBox
    End Function


    Public Shared Sub writeCurrentDB(ByVal dbName As String)

        My.Settings.dbName = dbName
        My.Settings.Save()
    End Sub
    Public Shared Sub writeshowErrorMsgBox(ByVal show As Boolean)

        My.Settings.ShowErrorMsgBox = show
        My.Settings.Save()
    End Sub

    Public Shared Sub writedbType(ByVal dbType As String)
        My.Settings.dbType = dbType
        My.Settings.Save()
    End Sub

    Public Shared Sub writeDbSrvName(ByVal dbserverName As String)
        My.Settings.serviceName = dbserverName
        My.Settings.Save()
    End Sub

    Public Shared Sub writeErrorLogFilePath(ByVal path As String)
        My.Settings.errorLogPath = path
        My.Settings.Save()
    End Sub
    Public Shared Sub writeConnectionString(ByVal filepath As String, ByVal dbName As String)
        ' If dbType matches none of the three branches, the literal "not found" is saved as the
        ' connection string.
        Dim strCon As String = "not found"
        If My.Settings.dbType = "SQLEXPRESS" Then
            ' For SQLEXPRESS and localDB, filepath is treated as a folder: filepath "C:\data" with
            ' dbName "Shop" attaches "C:\data\Shop.mdf".
            strCon = "Data Source=.\SQLEXPRESS;AttachDbFilename=" & filepath & "\" & dbName & ".mdf;Integrated Security=True; User Instance= false ;Database=" & dbName
        ElseIf My.Settings.dbType = "SQLSERVER" Then
            ' SQLSERVER ignores filepath and uses the stored serviceName as the server.
            strCon = "Data Source= " & My.Settings.serviceName & " ;initial catalog=" & dbName & ";Integrated Security=True;"
        ElseIf My.Settings.dbType = "localDB" Then
            strCon = "Data Source=(localdb)\v11.0;Integrated Security=true;AttachDbFilename=" & filepath & "\" & dbName & ".mdf"
        End If
        'here save it
        My.Settings.connectionString = strCon
        My.Settings.Save()
    End Sub
End Class
End Namespace
