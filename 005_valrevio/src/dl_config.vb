Option Compare Text
Imports System.Data
Imports Microsoft.SqlServer.Management.Smo
Imports System.IO
Imports Microsoft.SqlServer.Management.Common
Imports System.Data.SqlClient
Imports DataLayerStore


''' <summary>
''' Creates, attaches, or version-checks the application database. Results reach callers through
''' StatusMsg and EnableApp rather than exceptions. Internal steps signal with the numeric codes 40
''' to 51.
''' </summary>
Public Class dl_config
    Private m_Msg As String     'status message supplied by functions
    Private m_enableApp As Boolean  ' to control whether the application can be used
    ''' <summary>
    ''' A new Version is 0.0 until getCurrentDBVersion succeeds. checkDBVersion reads this value, so
    ''' it must run after that call.
    ''' </summary>
    Private verDB As New Version

    Public ReadOnly Property StatusMsg() As String
        Get
            Return m_Msg
        End Get
    End Property

    Public ReadOnly Property EnableApp() As Boolean
        Get
            Return m_enableApp
        End Get
    End Property

    ''' <summary>
    ''' Returns createDataBase's code, where -1 (VB's value of True) means success and 0 means
    ''' failure.
    ''' </summary>
    Public Function installAdditonalDatabase(dbName As String, filepath As String) As Integer
        ' this is a wrapper function for interface to create a database programathically
        Dim i As Integer
        i = createDataBase(filepath, dbName)
        Return i
    End Function

    ''' <summary>
    ''' dbExists chooses between the upgrade check and a fresh install. The code returned by
    ''' createDataBase converts to Boolean, with 0 giving False and -1 giving True.
    ''' </summary>
    Public Sub runDatabaseSetUp(dbName As String, filepath As String, dbExists As Boolean)
        ' This function checks whether the database exists, if not if created
        ' if exists it checked for latest version



        ' application can check the value m_enable to determine if the appplication is allowed to open

        If dbExists Then
            ' check if database needs updating
            m_enableApp = checkForUpdates(settingsDL.dbConnectionString)
        Else
            ' create the database
            m_enableApp = createDataBase(filepath, dbName)

        End If


    End Sub

    ''' <summary>
    ''' Steps run in a fixed order: read the version, compare it, require a recent backup, then
    ''' apply the update scripts. Any step that returns False ends the chain before any script runs.
    ''' </summary>
    Private Function checkForUpdates(connectionString As String) As Boolean

        Select Case getCurrentDBVersion(connectionString)

            Case 40 ' unable to get database version message log and return false
                m_Msg = "Error - unable to get database version (possible login failure or wrong database)"
                Return False ' fatal error

            Case 41 ' Database version found check that db 
                m_Msg = "Database version found"

        End Select

        ' Code 44 (database older than the application) has no case here, so it falls through to
        ' the backup check. Only that path can reach the update scripts.
        Select Case checkDBVersion()

            Case 42 ' versions match
                m_Msg = "Database version OK"
                Return True

            Case 43 ' db version is newer than application
                m_Msg = "Database is newer than application"
                Return False


            Case 45 ' unable to check versiions

                m_Msg = "Database version check failed"
                Return False

            Case Else
                ' db version is lower than application and therfore can be updated
        End Select


        ' Code 47 continues to the update scripts.
        Select Case updatesBackUpCheck()
            Case 46
                m_Msg = "Database must be backed up before an update can be applied"

                Return False

            Case 47
                m_Msg = "Database has recent backup"
        End Select


        ' Reached only after the version is known to be older and the backup check has passed.
        Select Case database_utility.updatesGetListofScripts(connectionString)
            Case 50
                m_Msg = "Database update failed"
                Return False

            Case 51
                m_Msg = "Database updated succeeded"
                Return True

        End Select

        ' Reached when the script list returns a code other than 50 or 51.
        Return True
    End Function

    ''' <summary>
    ''' Loads verDB from the app_info row whose property is 'version'. If several rows match, the
    ''' last one read wins. If none match, verDB becomes 0.0.0 and the code is still 41. A NULL part
    ''' fails the Integer assignment and gives 40.
    ''' </summary>
    Private Function getCurrentDBVersion(connectionString As String) As Integer
        ' Attempt to gt the current database version     
        Dim ver1 As Integer
        Dim ver2 As Integer
        Dim ver3 As Integer

        Try

            Using cn As New SqlConnection(connectionString)
                cn.Open()
                Dim cmd As SqlCommand
                cmd = New SqlClient.SqlCommand("SELECT value,value2,value3 from app_info WHERE property = 'version'", cn)
                cmd.CommandType = Data.CommandType.Text
                Dim rdr As SqlClient.SqlDataReader = cmd.ExecuteReader

                ' The outer loop walks every result set, even though this query yields only one.
                Do
                    Do While rdr.Read()

                        ver1 = rdr(0)
                        ver2 = rdr(1)
                        ver3 = rdr(2)


                    Loop
                Loop While rdr.NextResult()
                ' clean up code here 
                rdr.Close()
                cn.Close()
            End Using

            verDB = New Version(ver1, ver2, ver3)

        Catch ex As Exception
            Dim m As String
            m = "Error - unable to get database version "
            ErrorLog.WriteMsg(m, ex, True)
            Return 40
        End Try
        ' database version found
        Return 41
    End Function

    Private Function checkDBVersion() As Integer
        Dim appVer As New Version(My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build)
        Try

            ' Any result other than -1, 0 or 1 is mapped to 45.
            Select Case appVer.CompareTo(verDB)

                Case -1
                    ' db version is newer than application
                    Return 43

                Case 0
                    ' versions match
                    Return 42

                Case 1
                    ' db version is lower than application
                    Return 44

                Case Else
                    Return 45

            End Select

        Catch ex As Exception
            Dim m As String
            m = "Error - unable to compare versions "
            ErrorLog.WriteMsg(m, ex, True)
            ' database version check failed
            Return 45
        End Try
    End Function
    ''' <summary>
    ''' A backup counts as recent only if it is at most one hour old. For example, a backup at 09:00
    ''' checked at 10:30 is 1.5 hours old and gives code 46.
    ''' </summary>
    Private Function updatesBackUpCheck() As Integer
        ' checks date of last backup ensure is it is the same date as today database instance of server

        Dim lastDBackup As DateTime
        Dim comp As Database

        Try

            Dim srv As New Server(settingsDL.DBInstance)

            comp = srv.Databases(settingsDL.CurrentDB)

            Try
                lastDBackup = comp.LastBackupDate.ToString ' get the date of the last backup of the DB
            Catch
                ' If the date cannot be read, it is set to yesterday so the one-hour test below
                ' fails and the update is refused.
                lastDBackup = Now.AddDays(-1)
            End Try

            ' A backup dated in any other year is treated as missing and forced to fail the test
            ' as well.
            If lastDBackup.Year <> Now.Year Then  ' the database is created but has not been backed up
                lastDBackup = Now.AddDays(-1)
            End If
            'ensure same date
            If Now.Subtract(lastDBackup).TotalHours > 1 Then
                Return 46 'Database must be backed up before an update can be applied'
            End If

        Catch ex As Exception
            Dim m As String
            m = "Database Update, Error - unable to check database backup date "
            ErrorLog.WriteMsg(m, ex, True)
            Return 46
        End Try

        Return 47 ' has passed

    End Function
    ''' <summary>
    ''' Returns -1 only when the database was created and every script ran, and 0 on any failure.
    ''' Boolean returns here convert the same way: False is 0 and True is -1.
    ''' </summary>
    Private Function createDataBase(filePath As String, dbName As String) As Integer
        ' Creates a brand new database of the given name within the Default Instance
        ' Paramters: filepath = physical path for the primary datafile
        '            dbName = name of database
        ' Retuurns: exitCode =  a code to designate the return condition
        ' The process is as follows:
        ' The Database is created within the DB instance specified with MSDB options
        ' The application software used is vbNET.
        ' Start by checking that the Software is running with sufficent priveleges (members of Administrator Group)
        ' Results get logged by a local function
        'Db smo objects Database  ServerConnection
        Dim srv As New Server(settingsDL.DBInstance)

        srv.Settings.LoginMode = ServerLoginMode.Integrated


        'check if the local windows user has a login profile in the instance and if not then create one

        My.User.InitializeWithWindowsUser()
        Dim lg As Login
        Try
            ' A login for the current Windows user is created only if none exists, and only when
            ' that user is an Administrator, who is also added to sysadmin.
            If Not srv.Logins.Contains(My.User.Name) Then
                ' build the login object

                lg = New Login(srv, My.User.Name)
                lg.LoginType = LoginType.WindowsUser
                If My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator) Then
                    ' ok to run 
                    lg.Create()
                    lg.AddToRole("sysadmin")
                Else
                    m_Msg = "User must be an Adminstrator to create a login to the database server "
                    MsgBox(m_Msg, , "Database Setup")
                    Return False  ' no current login exists to add user

                End If
            End If

        Catch ex As Exception
            'bypass this
            m_Msg = "Database Install, Error - unable to add database server login "
            ErrorLog.WriteMsg(m_Msg, ex, True)
            Return 0 ' returns a fail code

        End Try
        ' check here if a db file exists with same name,  ask user if they want to proceed to next step of connecting the file current file
        If My.Computer.FileSystem.FileExists(Path.Combine(filePath, dbName & ".mdf")) Then
            Dim fname As String
            fname = MsgBox("A datafile is found at" & Path.Combine(filePath, dbName & ".mdf") &
                           " The application will attach the file.  An application restart may be required", MsgBoxStyle.OkCancel, "Database Install")
            If fname = MsgBoxResult.Cancel Then
                m_Msg = "Database Install, " & Path.Combine(filePath, dbName & ".mdf") & " attach operation cancelled"
                Return 0 ' returns a fail code
            Else
                ' attach and then exit
                Return If(attachDatabase(filePath, dbName) = True, True, False)
            End If
        Else
            ' The ACL is applied in both branches, so a folder that already exists is prepared
            ' too.
            If Not My.Computer.FileSystem.DirectoryExists(filePath) Then
                My.Computer.FileSystem.CreateDirectory(filePath)
                'add the NT SERVICE\SQLSERVERAGENT to the filesystem
                filepaths.setDirectoryACL(filePath)
            Else
                ' add NT SERVICE\SQLSERVERAGENT
                filepaths.setDirectoryACL(filePath)
            End If
        End If
        ' Ensure that the database file does not already exist
        ' As a precautionary step first check to ensure the db name is not already used by an SQL instance
        For Each sysdb In srv.Databases
            ' check for a system object and exclude

            If Not sysdb.IsSystemObject Then
                Dim db As String
                ' Names are reduced to their bare file name and compared case-insensitively, so
                ' "Shop" matches an existing "shop".
                db = settingsDB1.DBFileName(sysdb.Name.ToString)
                If db.ToLower = dbName.ToLower Then
                    ' Msg to user
                    m_Msg = "A database with the name  " & db & " exists"
                    ' instance found with requested database
                    Return 0 ' returns a fail code

                End If
            End If
        Next
        ' The scripts run in order: tables, procedures, functions, production data, version row,
        ' accounts. Every failure drops the partly built database, so a retry does not hit the
        ' name clash check above.
        If CreateSqlServerDatabase(srv, filePath, filePath, dbName) Then
            'run the scripts 

            ' build this one line at a time for debugging
            If (Not database_utility.RunScript(settingsDL.dbConnectionString, database_utility.getSQLScript_tables, "Script:tables")) Then
                dropDatabaseWithScriptFailure(srv, dbName)
                m_Msg = "Database install failed - unable to add tables"
                Return 0
            End If

            If (Not database_utility.RunScript(settingsDL.dbConnectionString, database_utility.getSQLScript_procedures, "Script: procedures")) Then
                dropDatabaseWithScriptFailure(srv, dbName)
                m_Msg = "Database install failed - unable to add procedures"
                Return 0
            End If

            If (Not database_utility.RunScript(settingsDL.dbConnectionString, database_utility.getSQLScript_udf_functions, "Script: functions")) Then
                dropDatabaseWithScriptFailure(srv, dbName)
                m_Msg = "Database install failed - unable to add functions"
                Return 0
            End If

            If (Not database_utility.RunScript(settingsDL.dbConnectionString, database_utility.getSQLScript_defaultproduction, "Script: initial production data")) Then
                dropDatabaseWithScriptFailure(srv, dbName)
                m_Msg = "Database install failed - unable to add default production data"
                Return 0
            End If

            'add a row app info to the database to denote the appliction version number
            ' update the db version infomrmation here for upates

            Dim v1 As Integer = My.Application.Info.Version.Major
            Dim v2 As Integer = My.Application.Info.Version.Minor
            Dim v3 As Integer = My.Application.Info.Version.Build
            ' This row is what getCurrentDBVersion reads on later starts. For example, application
            ' 3.2.14 stores Value=3, Value2=2, Value3=14.
            If (Not database_utility.RunScript(settingsDL.dbConnectionString, "INSERT app_info (Property, Value,Value2,Value3) VALUES ('version'," & v1.ToString & "," & v2.ToString & "," & v3.ToString & " )", "Script: Insert Database Version")) Then
                dropDatabaseWithScriptFailure(srv, dbName)
                m_Msg = "Database install failed - unable to add database version no"
                Return 0
            End If

            If (Not database_utility.RunScript(settingsDL.dbConnectionString, database_utility.getSQLScript_defaultaccounts, "Script: initial accounts data")) Then
                dropDatabaseWithScriptFailure(srv, dbName)
                m_Msg = "Database install failed - unable to add default accounting data"
                Return 0
            End If
        Else
            Return 0
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Ends connections on the current database before attaching. RebuildLog has the server create
    ''' a new log, so only the .mdf path is passed.
    ''' </summary>
    Private Function attachDatabase(filepath As String, dbname As String) As Boolean
        ' This function has no scope to create a database and will attach a database to
        ' an instance of the SqlServer from an existing datafile
        ' Get the path of the datafile 

        Try
            ' add address of file datafile
            filepath = Path.Combine(filepath, dbname & ".mdf")
            Dim s As New System.Collections.Specialized.StringCollection
            s.Add(filepath)

            Dim srv As New Microsoft.SqlServer.Management.Smo.Server(settingsDL.DBInstance)
            ' kill any existing userconnections
            srv.KillAllProcesses(settingsDB1.DBFileName(settingsDL.CurrentDB))
            srv.AttachDatabase(dbname, s, AttachOptions.RebuildLog)
            m_Msg = "Database file attached to " & settingsDL.dbType
        Catch ex As Exception
            m_Msg = "Database Install, Error - unable to attach existing database file to " & settingsDL.dbType
            ErrorLog.WriteMsg(m_Msg, ex, True)
            Return False
        End Try

        Return True
    End Function

    Private Function CreateSqlExpressDatabase(filepath As String, dbname As String) As Boolean
        ' 1)  Create a database -create datafile
        ' 2) Detach the database - but ensure you have the file created else stored back in backup later
        ' a database in sqlexpress 
        Dim exCode As Integer = 99
        Try
            Const connString As String = "Data Source=.\sqlexpress;Initial Catalog=tempdb;" _
                                    & "Integrated Security=true;User Instance=false;"

            Dim dbPath As String = filepath & "\" & dbname & ".mdf"

            Using connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(connString)

                connection.Open()

                Using command As SqlClient.SqlCommand = connection.CreateCommand()
                    command.CommandText = "CREATE DATABASE [" & dbname.Replace("]", "]]") & "] ON PRIMARY (NAME=[" & dbname.Replace("]", "]]") & "], FILENAME='" & dbPath.Replace("'", "''") & "')"
                    command.ExecuteNonQuery()
                    ' detach the newly created database
                    command.CommandText = "EXEC sp_detach_db @dbname, 'true'"
                    command.Parameters.AddWithValue("@dbname", dbname)
                    command.ExecuteNonQuery()
                End Using
            End Using

        Catch ex As Exception
            m_Msg = "Database Install, Error - unable to create database "
            ErrorLog.WriteMsg(m_Msg, ex, True)
            Return False

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Checks neither existing files nor names, because createDataBase does that first. On success
    ''' it also writes the connection string that the following scripts use, so it must run before
    ''' them.
    ''' </summary>
    Private Function CreateSqlServerDatabase(ByVal srv As Server, ByVal datafilepath As String, ByVal logfilepath As String, ByVal dbname As String) As Boolean

        ' Not checking if the file exists see CreateDatabase, please refer to this before calling the funciton

        Try
            ' #1 make sure there is no db with the same name
            ' Recover  the Active Connection to the instance and its inital settings
            ' Determine the location of the datafile and logfile
            '   Get the filepath for the database activated
            ' Create  database here with SMO 
            Dim database As Database
            database = New Database(srv, dbname)
            ' setup the RX default datafilgroup with datafile
            Dim fgDefault As FileGroup
            fgDefault = New FileGroup(database, "PRIMARY")
            fgDefault.Files.Add(New DataFile(fgDefault, dbname, Path.Combine(datafilepath, dbname & ".mdf")))
            ' PHYS specs
            fgDefault.Files(0).Size = 5 * 1024  ' size parameters can only be integers in stage one
            fgDefault.Files(0).Growth = 1024
            fgDefault.Files(0).GrowthType = FileGrowthType.KB
            database.FileGroups.Add(fgDefault)
            ' Create  logfile delcaration
            Dim logfile As LogFile
            logfile = New LogFile(database, dbname & "_Log")
            ' 1.5 * 1024 = 1536 KB to start, then growth of 10 percent each time.
            logfile.Size = 1.5 * 1024
            logfile.Growth = 10
            logfile.GrowthType = FileGrowthType.Percent
            database.LogFiles.Add(logfile)
            ' Setting FileName after Add is fine, because the file is only made by
            ' database.Create.
            logfile.FileName = Path.Combine(logfilepath, dbname & "_Log.ldf")

            ' Create all the default file groups and database files and log files
            database.Create()
            ' create  the default connectionstring here
            settingsDL.writeConnectionString(datafilepath, dbname)
        Catch ex As Exception
            m_Msg = "Database Install, Error - unable to create database "
            ErrorLog.WriteMsg(m_Msg, ex, True)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Matches by bare name, case-insensitively. KillDatabase closes connections and drops the
    ''' database. Also returns True when no database matched.
    ''' </summary>
    Private Function dropDatabaseWithScriptFailure(srv As Server, dbName As String) As Boolean
        ' Drops a databse 

        Try
            ' Kill the database 
            Dim database As New Database
            For Each database In srv.Databases
                If Not database.IsSystemObject Then
                    Dim db As String
                    db = settingsDB1.DBFileName(database.Name.ToString)
                    If dbName.ToUpper = db.ToUpper Then
                        srv.KillDatabase(database.Name)
                        Return True
                    End If
                End If
            Next
        Catch ex As Exception
            m_Msg = "Database Install, Error - unable to drop database "
            ErrorLog.WriteMsg(m_Msg, ex, True)
            Return False
        End Try
        Return True

    End Function
End Class
