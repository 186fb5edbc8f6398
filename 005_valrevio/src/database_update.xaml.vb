' Manages the SQL Server databases the application uses, from one WPF window. It lists the
' server's user databases and shows the current one's file location, size, creation and backup
' dates and version row; it also lets the user switch, detach, attach, create, check, reindex,
' shrink or run a script against a database. SMO Server objects are built from
' settingsDL.DBInstance, while ADO.NET commands use settingsDL.dbConnectionString, which
' loadDBIndex rewrites whenever it finds the current database. The lf field keeps
' cmbDBfile_SelectionChanged from reacting to items and selections set by code. Option Compare
' Text makes every = and <> between strings in this file case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Input
Imports Microsoft.SqlServer.Management.Smo
Imports DataLayerStore
Imports mireto

Public Class DatabaseUpdateWindow

    ''' <summary>
    ''' Starting folder for the update-script file picker; an empty string leaves the choice of
    ''' start folder to the dialog.
    ''' </summary>
    Dim filepathbk As String = ""
    ''' <summary>
    ''' Reentrancy gate for cmbDBfile_SelectionChanged: 0 while code is filling or selecting combo
    ''' items, 1 once user selections should switch the database. Without it, the Clear and
    ''' SelectedItem calls in loadDBIndex would fire SelectionChanged, which calls loadDBIndex
    ''' again.
    ''' </summary>
    Private lf As Integer

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        Dim desktopHeight = SystemParameters.WorkArea.Height
        Dim desktopWidth = SystemParameters.WorkArea.Width

        ' Centres the window on the full primary screen bounds, not the work area, so a taskbar
        ' can make it sit slightly off the visible centre.
        Me.Top = (My.Computer.Screen.Bounds.Height - Me.Height) / 2
        Me.Left = (My.Computer.Screen.Bounds.Width - Me.Width) / 2

    End Sub

    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try

            ' Keeps the combo gate closed for the whole first load; it only opens at the end if
            ' loading and the version read both succeed without throwing.
            lf = 0
            If Not loadDBIndex() Then
                Exit Sub
            End If
            ' loadDBIndex already ends by reading the version, so this reads it a second time and
            ' refreshes txtDBVersion again.
            Call getdataBaseVersion()
            lf = 1
        Catch ex As Exception
            Dim strError As String = Me.Title + " , Error - unable to load  "
            Call ErrorLog.WriteMsg(strError, ex, False)
        End Try
    End Sub

    Private Sub statBarSettings()

    End Sub

    Private Sub cmdServerDBAdmin_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Opens the server administration window modally, centred on the primary screen; this
        ' window is not refreshed when it closes.
        Dim win1 As New database_server
        win1.Top = (SystemParameters.PrimaryScreenHeight - win1.Height) / 2
        win1.Left = (SystemParameters.PrimaryScreenWidth - win1.Width) / 2
        win1.ShowDialog()
    End Sub


    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Call getHelpFile()
    End Sub

    Private Sub getHelpFile()
        ' Opens the manual non-modally at the system index, so the user can keep working in this
        ' window while it stays open.
        Dim win1 As New ManualWindow(UserManual.SystemIndex, Me.Title)
        win1.Top = (My.Computer.Screen.Bounds.Height - win1.Height) / 2
        win1.Left = (My.Computer.Screen.Bounds.Width - win1.Width) / 2
        win1.Show()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub
    Private Sub tab1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True 'handled as bubbles up from combobox 
    End Sub

    ''' <summary>
    ''' Fills cmbDBfile with every non-system database, finds the one matching settingsDL.CurrentDB
    ''' and shows its details. It returns False if the server can't be read, if the current database
    ''' isn't among them, or if any property read fails. Otherwise it returns the result of
    ''' getdataBaseVersion. When the database is found, the stored connection string is rewritten to
    ''' point at its primary file path.
    ''' </summary>
    Private Function loadDBIndex() As Boolean
        Dim dt As Database
        Dim fileFound As Boolean = False
        Dim count As Integer = 0
        Dim index As Integer = 0

        Try
            ' The SMO Server is built from the configured instance name; connection failures only
            ' surface when a property or collection is first touched, inside the inner Try blocks.
            Dim srv As New Microsoft.SqlServer.Management.Smo.Server(settingsDL.DBInstance)
            Try
                lf = 0
                cmbDBfile.Items.Clear()
                For Each dt In srv.Databases
                    'Display all databases list in combo box
                    If Not srv.Databases(index).IsSystemObject Then
                        Dim databaseFileName As String = settingsDB1.DBFileName(srv.Databases(index).Name.ToString)
                        cmbDBfile.Items.Add(databaseFileName)
                        ' Under Option Compare Text this match is case-insensitive on both sides,
                        ' so "Sales" and "SALES" both match. If several names match, the last one
                        ' wins because count is overwritten.
                        If settingsDL.CurrentDB = databaseFileName.ToUpper Then 'not case sensitive 
                            count = index
                            fileFound = True
                        End If
                    End If
                    index = index + 1
                Next
                lf = 1
            Catch ex As Exception
                lf = 1
                Dim strError As String = Me.Title + " , Error  - Unable to connect to  " + settingsDL.dbType + " Server"
                Call ErrorLog.WriteMsg(strError, ex, True)
                Return False
            End Try

            Dim defaultdatabase As String
            Try
                ' Reading DefaultFile is a probe of the server properties; its value is not shown,
                ' but if reading it throws, loading stops and returns False.
                defaultdatabase = srv.DefaultFile
            Catch ex As Exception
                Dim strError As String = Me.Title + " , Error  - Unable to read  " + settingsDL.dbType + " Server properties"
                Call ErrorLog.WriteMsg(strError, ex, True)
                Return False
            End Try
            Try
                ' If no database matched, count is still 0, so these fields describe whichever
                ' database is at position 0 of the collection, which may be a system database.
                txtFileLocationNewDB.Text = srv.Databases(count).PrimaryFilePath
                txtFileLoc.Text = System.IO.Path.Combine(srv.Databases(count).PrimaryFilePath, settingsDL.CurrentDB + ".mdf") 'need the updated count from search

                txtLastBackup.Text = "Last Backup: " + srv.Databases(count).LastBackupDate.ToString
                txtDBSize.Text = srv.Databases(count).Size.ToString + " MB"
                txtDBInstalled.Text = srv.Databases(count).CreateDate.ToString
                ' Only a matched database rewrites the connection string, so a failed match leaves
                ' the previous connection string in place.
                If fileFound Then settingsDL.writeConnectionString(srv.Databases(count).PrimaryFilePath, settingsDL.CurrentDB)
                txtCaptionText.Text = "Database Connected at " + txtFileLoc.Text
            Catch ex As Exception
                lf = 1
                Dim strError As String = Me.Title + " , Error  - Unable to read database  " + settingsDB1.DBFileName(srv.Databases(count).Name.ToString) + " properties"
                Call ErrorLog.WriteMsg(strError, ex, True)
                Return False
            End Try

            ' Display others database files
            Try
                If fileFound = True Then
                    ' The gate is closed around the programmatic selection so that
                    ' SelectionChanged doesn't write CurrentDB and call loadDBIndex recursively.
                    lf = 0
                    cmbDBfile.SelectedItem = settingsDB1.DBFileName(srv.Databases(count).Name.ToString)
                    lf = 1
                    cmbDBfile.Background = System.Windows.Media.Brushes.White
                    txtLastBackup.Text = "Last Backup: " + srv.Databases(count).LastBackupDate.ToString
                    txtCaptionText.Text = "Database Connected"
                    txtFileLoc.Text = System.IO.Path.Combine(srv.Databases(count).PrimaryFilePath, settingsDL.CurrentDB + ".mdf")
                    settingsDL.writeConnectionString(srv.Databases(count).PrimaryFilePath, settingsDL.CurrentDB)
                    txtCaptionText.Text = "Database Connected at " + txtFileLoc.Text
                    cmbDBfile.ToolTip = "current database"
                Else
                    ' No match: the list stays filled for the user to pick from, the combo turns
                    ' yellow, and False skips the version read.
                    txtCaptionText.Text = settingsDL.dbType + " connected  - current database not found"
                    cmbDBfile.ToolTip = "current database not found"
                    cmbDBfile.Background = System.Windows.Media.Brushes.Yellow
                    Return False
                End If
            Catch ex As Exception
                Dim strError As String = Me.Title + " , Error  - Unable to read database  " + settingsDB1.DBFileName(srv.Databases(count).Name.ToString) + " properties"
                Call ErrorLog.WriteMsg(strError, ex, True)
                Return False
            End Try
            ' A found database still counts as a failure if its app_info version row can't be
            ' read.
            Return getdataBaseVersion()
        Catch ex As Exception
            Dim strError As String = Me.Title + " , Error  - Unable to get database server "
            Call ErrorLog.WriteMsg(strError, ex, True)
            Return False
        End Try
    End Function

    Private Sub cmdChangeDB_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Call loadDBIndex()
    End Sub

    Private Sub cmbDBfile_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Ignores selection changes made while loadDBIndex is clearing or setting items.
        If lf = 0 Then
            Exit Sub
        End If

        If cmbDBfile.SelectedIndex >= 0 Then
            ' userdb = DBname = current db to go to 
            settingsDL.writeCurrentDB(cmbDBfile.Items(cmbDBfile.SelectedIndex))
            Call loadDBIndex()
        End If
        e.Handled = True 'handled as bubbles up from combobox 

    End Sub

    ''' <summary>
    ''' Reads value, value2 and value3 from the app_info row whose property is 'version' and shows
    ''' them joined by hyphens. For example 2, 5 and 1 become "2-5-1". Returns True on success. A
    ''' DBNull or non-numeric value makes CInt throw, which is logged and returns False.
    ''' </summary>
    Private Function getdataBaseVersion() As Boolean
        Dim dp As Integer
        Dim sv As Integer
        Dim ch As Integer
        Try

            Using cn As New SqlClient.SqlConnection(settingsDL.dbConnectionString)
                cn.Open()
                Dim sqlDR As SqlClient.SqlDataReader
                Dim cmd As SqlClient.SqlCommand

                cmd = New SqlClient.SqlCommand("SELECT value,value2,value3 from app_info WHERE property = 'version'", cn)
                cmd.CommandType = CommandType.Text
                sqlDR = cmd.ExecuteReader
                ' The loops walk every row of every result set, so if several version rows exist
                ' the last one read is shown. If none exist, the three values stay 0 and "0-0-0"
                ' is displayed.
                Do
                    Do While sqlDR.Read

                        dp = CInt(sqlDR.Item(0))
                        sv = CInt(sqlDR.Item(1))
                        ch = CInt(sqlDR.Item(2))

                    Loop
                Loop While sqlDR.NextResult
                sqlDR.Close()
                cn.Close()
            End Using
            txtDBVersion.Text = dp.ToString + "-" + sv.ToString + "-" + ch.ToString

            Return True
        Catch ex As Exception
            Dim strError As String = Me.Title + " Unable to get version"
            Call ErrorLog.WriteMsg(strError, ex, True)
        End Try
        Return False
    End Function

    Private Sub cmdDetachDatabase_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Try
            ' Cancel stops before any server connection is made.
            Dim msg As String = MessageBox.Show("Detach database?", Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            If msg = MessageBoxResult.Cancel Then
                Exit Sub
            End If
            Me.Cursor = Cursors.Wait
            Dim srv As New Server(settingsDL.DBInstance)
            srv.KillAllProcesses(settingsDB1.DBFileName(settingsDL.CurrentDB)) 'kill any 
            srv.DetachDatabase(settingsDB1.DBFileName(settingsDL.CurrentDB), False) 'database name

            txtCaptionText.Text = "Database " + settingsDL.CurrentDB + " Detached"
            Me.Cursor = Cursors.Arrow

        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            Dim strError As String = Me.Title + " ,  Error - unable to detach database"
            Call ErrorLog.WriteMsg(strError, ex, True)
        End Try


    End Sub

    Private Sub cmdCheckDatabaseTables_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' db is declared outside the Try so the Catch can put the database back into multi-user
        ' mode if a step fails after it was made single-user.
        Dim db As Database = Nothing
        Try
            Dim msg As String = MessageBox.Show("Run Check Tables function?", Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            If msg = MessageBoxResult.Cancel Then
                Exit Sub
            End If
            Me.Cursor = Cursors.Wait
            txtOutput.Text = "Check Tables function started..."

            Dim srv As New Server(settingsDL.DBInstance)
            Dim databaseFileName As String = settingsDB1.DBFileName(settingsDL.CurrentDB)
            db = srv.Databases(databaseFileName)
            ' Killing existing processes and altering with immediate rollback lets the switch to
            ' single-user mode succeed without waiting on open sessions. Repairing with
            ' RepairType.Rebuild requires single-user mode.
            srv.KillAllProcesses(db.Name) 'kill any processes running 

            'sets database to single user mode
            db.DatabaseOptions.UserAccess = DatabaseUserAccess.Single
            db.Alter(TerminationClause.RollbackTransactionsImmediately)

            Dim strError As Specialized.StringCollection
            strError = New Specialized.StringCollection()
            ' CheckTables returns the server's check messages as strings; the preceding New
            ' collection is replaced by this result.
            strError = db.CheckTables(RepairType.Rebuild)


            txtOutput.Text = ""
            ' Each message goes both to the output box and to the error log. The log call gets a
            ' fresh, empty Exception only to fill its exception parameter.
            For Each s As Object In strError
                txtOutput.AppendText(s.ToString)
                txtOutput.AppendText(Environment.NewLine)
                Dim ex As New Exception()
                ErrorLog.WriteMsg("Database " + settingsDL.CurrentDB + " Check Table Function, " + s.ToString, ex, False)
            Next

            ' An empty output after the loop means the check returned no messages.
            If txtOutput.Text = "" Then
                txtOutput.Text = "No errors found"
            End If
            txtCaptionText.Text = "Database " + settingsDL.CurrentDB + " Check Table Function Completed"

            'set back to multi user
            srv.KillAllProcesses(db.Name) 'kill any 
            ' The restore to multi-user runs only when the check succeeds; the Catch below repeats
            ' it for failures.
            db.DatabaseOptions.UserAccess = DatabaseUserAccess.Multiple
            db.Alter(TerminationClause.RollbackTransactionsImmediately)

            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            ' A failure before db was assigned, for example a name not found, leaves nothing to
            ' restore. Errors while restoring are swallowed so the original exception is still the
            ' one logged.
            If db IsNot Nothing Then
                Try
                    db.DatabaseOptions.UserAccess = DatabaseUserAccess.Multiple
                    db.Alter(TerminationClause.RollbackTransactionsImmediately)
                Catch
                End Try
            End If
            Dim strError As String = Me.Title + " ,  Error - unable to repair database"
            Call ErrorLog.WriteMsg(strError, ex, True)
        End Try


    End Sub

    ''' <summary>
    ''' Rebuilds the table indexes through database_utility on the current connection string. The
    ''' return value 99 is treated as success and any other value as failure.
    ''' </summary>
    Private Sub cmdRebuildIndexes_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim msg As String = MessageBox.Show("Run reset index function?", Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            If msg = MessageBoxResult.Cancel Then
                Exit Sub
            End If
            txtOutput.Text = "Reset Index started..."
            Me.Cursor = Cursors.Wait
            Dim errValue As Integer
            errValue = database_utility.RunTableIndexRebuildScript(settingsDL.dbConnectionString)
            Me.Cursor = Cursors.Arrow
            If errValue = 99 Then
                txtOutput.Text = "Reset Index successful"
                txtCaptionText.Text = "Reset Index successful"
            Else
                txtOutput.Text = "Reset Index failed"
                txtCaptionText.Text = "Reset Index failed"
            End If

        Catch ex As Exception
            Dim strError As String = Me.Title + " ,  Error - unable to reset indexes"
            Call ErrorLog.WriteMsg(strError, ex, True)
        End Try
    End Sub

    Private Sub cmdDatabaseShrink_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Shrinking is allowed only when the current database was backed up less than 30 minutes
        ' ago. For example, a backup 45 minutes old gives TotalMinutes 45, which is over 30, so
        ' the user is told and nothing is shrunk.
        Dim db As Database
        'insure that  backup has been created 
        Try
            Dim srv As New Server(settingsDL.DBInstance)
            Dim count As Integer = 0
            ' count is the position of the current database in srv.Databases, counting system
            ' databases too, so srv.Databases(count) fetches the matched entry.
            For Each dt In srv.Databases
                'Display all databases list in combo box
                If Not dt.IsSystemObject Then
                    Dim databaseFileName As String = settingsDB1.DBFileName(dt.Name.ToString)
                    If settingsDL.CurrentDB.ToUpper = databaseFileName.ToUpper Then 'not case sensitive 
                        Exit For
                    End If
                End If
                count = count + 1
            Next
            db = srv.Databases(count)


            Dim backupDate As DateTime = db.LastBackupDate
            Dim backupTimeSpan As TimeSpan = DateTime.Now.Subtract(backupDate)
            If backupTimeSpan.TotalMinutes > 30 Then
                MessageBox.Show("A recent backup must exist before running this function (< 30 minutes)", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If

            Me.Cursor = Cursors.Wait

            ' Under Option Compare Text the ToUpper makes no difference; this rechecks that the
            ' located database really is the current one before shrinking it.
            If settingsDB1.DBFileName(db.Name.ToString) = settingsDL.CurrentDB.ToUpper Then 'not case sensitive 
                ' The default method moves data pages toward the front of the file, aiming at 20
                ' percent free space, and releases the freed space from the file.
                db.Shrink(20, ShrinkMethod.Default)
            End If
            Me.Cursor = Cursors.Arrow
            ' The completion text is set even when the name check above skipped the shrink.
            txtOutput.Text = "Database shrink compeleted"
            txtCaptionText.Text = "Database shrink compeleted"
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            Dim strError As String = Me.Title + " ,  Error - unable to backup database "
            Call ErrorLog.WriteMsg(strError, ex, True)
        End Try
    End Sub


    Private Sub txtOutput_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        e.Handled = True
    End Sub
#Region " Database "
    ''' <summary>
    ''' The chosen folder becomes the target for a new database and the start folder for the attach
    ''' file picker; Cancel leaves the box unchanged.
    ''' </summary>
    Private Sub runNavigateNewDBDatabaseFolderMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim fd As New Forms.FolderBrowserDialog
        fd.ShowNewFolderButton = False
        If fd.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            txtFileLocationNewDB.Text = fd.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Validates the folder and name, then creates the database through dl_config and maps its
    ''' numeric result to a caption. Results 27 to 37 each have their own message, 37 meaning the
    ''' database was created; any other number leaves the caption as it was.
    ''' </summary>
    Private Sub cmdNewDB_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        txtNewDBName.Background = System.Windows.Media.Brushes.White
        txtNewDBName.ToolTip = ""

        If Not My.Computer.FileSystem.DirectoryExists(txtFileLocationNewDB.Text) Then
            MessageBox.Show("Database folder invalid", "New Database", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        If txtNewDBName.Text = "" Then
            MessageBox.Show("Name must be entered", "New Database", MessageBoxButton.OK, MessageBoxImage.Information)
            txtNewDBName.Background = System.Windows.Media.Brushes.Yellow
            txtNewDBName.ToolTip = "Name must be entered"
            Exit Sub
        End If

        ' Checks the folder joined with the name exactly as typed, with no extension added, so an
        ' existing "Sales.mdf" does not block the name "Sales".
        If My.Computer.FileSystem.FileExists(txtFileLocationNewDB.Text & "\" & txtNewDBName.Text) Then
            MessageBox.Show("Database file name exists", "New Database", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        ' The whitespace test runs after the existence check, so a name with spaces that matches
        ' an existing file reports the existing file first.
        If Not verifyWhiteSpace.hasNoWhiteSpace(txtNewDBName.Text) Then
            MessageBox.Show("White space not allowed", "New Database", MessageBoxButton.OK, MessageBoxImage.Information)
            txtNewDBName.Background = System.Windows.Media.Brushes.Yellow
            txtNewDBName.ToolTip = "White space not allowed"
            Exit Sub
        End If

        Me.Cursor = Cursors.Wait

        Dim config As New dl_config
        Dim errString As Integer = config.installAdditonalDatabase(txtNewDBName.Text, txtFileLocationNewDB.Text)
        If errString = 27 Then
            txtCaptionText.Text = "Refresh database connection"
        ElseIf errString = 28 Then
            txtCaptionText.Text = "Unable to create database " + txtNewDBName.Text + " - logical file name already exists"
        ElseIf errString = 29 Then
            txtCaptionText.Text = "Unable to create database " + txtNewDBName.Text
        ElseIf errString = 30 Then
            txtCaptionText.Text = "Database file found and unable to attach to " + settingsDL.dbType
        ElseIf errString = 31 Then
            txtCaptionText.Text = "Unable to create a " + settingsDL.dbType + " Login "
        ElseIf errString = 32 Then
            txtCaptionText.Text = "Unable to script database tables"
        ElseIf errString = 33 Then
            txtCaptionText.Text = "Unable to script procedures"
        ElseIf errString = 34 Then
            txtCaptionText.Text = "Unable to add default production data "
        ElseIf errString = 35 Then
            txtCaptionText.Text = "Unable to add version no "
        ElseIf errString = 36 Then
            txtCaptionText.Text = "Unable to add default accounts data "
        ElseIf errString = 37 Then
            txtCaptionText.Text = "New Database Created - filename: " + txtNewDBName.Text
        End If

        Me.Cursor = Cursors.Arrow
    End Sub

#End Region

#Region " Misc "
    ''' <summary>
    ''' Only fills txtScriptFileLoc; the file is read and run later by cmdRunUpdateScript_Click.
    ''' </summary>
    Private Sub runNavigateUpDateScripSelectFile_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            Dim dlg As New Microsoft.Win32.OpenFileDialog()

            With dlg
                .InitialDirectory = filepathbk
                .CheckPathExists = True
                .Filter = "Script file (*.txt;*.sql)|*.txt;*.sql"
                .FilterIndex = 2
                .FileName = ""
                If .ShowDialog() = True Then
                    txtScriptFileLoc.Text = .FileName
                End If
            End With


        Catch ex As Exception
            Dim strError As String = Me.Title + " , Error  - unable to select file "
            Call ErrorLog.WriteMsg(strError, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the selected script line by line; the True argument lets the reader detect the
    ''' encoding from a byte order mark.
    ''' </summary>
    Private Function ReadUpdateScript() As String
        Dim stb As New System.Text.StringBuilder
        Dim s As IO.StreamReader = New IO.StreamReader(txtScriptFileLoc.Text, True)

        While s.Peek <> -1
            ' AppendLine ends every line with Environment.NewLine (CR LF on Windows), whatever
            ' line endings the file uses. This is what lets ParseScriptToCommands match GO
            ' followed by CR LF, including a final GO with no line break after it.
            stb.AppendLine(s.ReadLine())
        End While
        s.Close()

        Return stb.ToString
    End Function

    ''' <summary>
    ''' The script runs only if the path names an existing file. Success or failure is shown in the
    ''' caption, and RunScript itself shows the error text.
    ''' </summary>
    Private Sub cmdRunUpdateScript_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        If Not My.Computer.FileSystem.FileExists(txtScriptFileLoc.Text) Then
            MessageBox.Show("An update script file must be selected", "Database Update", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Me.Cursor = Cursors.Wait
        If RunScript(ReadUpdateScript()) = False Then
            txtCaptionText.Text = "Database  Failed"

        Else
            txtCaptionText.Text = "Database Altered Successfully"
        End If

        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Runs every GO-separated batch on one connection inside one transaction, so the script either
    ''' commits completely or leaves no changes. Returns True only after the commit.
    ''' </summary>
    Private Function RunScript(ByVal script As String) As Boolean
        'Break up script into individual commands
        Dim arrCommands() As String = ParseScriptToCommands(script)

        ' Now execute each command in sequence
        Dim cn As New SqlClient.SqlConnection(settingsDL.dbConnectionString)
        Dim trans As SqlClient.SqlTransaction = Nothing

        Try
            cn.Open()
            ' Each command must carry the transaction explicitly, because SqlClient rejects
            ' commands on a connection that has an open transaction they are not enlisted in.
            trans = cn.BeginTransaction
            Dim cmd As New SqlClient.SqlCommand
            cmd.Connection = cn
            cmd.Transaction = trans

            For Each command As String In arrCommands
                ' Blank pieces, such as the empty piece after a trailing GO, are skipped because
                ' executing empty text raises an error.
                If command.Trim.Length > 0 Then
                    cmd.CommandText = command
                    cmd.ExecuteNonQuery()
                End If
            Next
            trans.Commit() ' commit transaction
        Catch ex As SqlClient.SqlException
            ' SqlException is reported with its number; the caller shows "Database  Failed" when
            ' False is returned. An error that ends the batch can also end the transaction at the
            ' server, and Connection is then Nothing: Rollback would throw out of this Catch.
            If trans IsNot Nothing AndAlso trans.Connection IsNot Nothing Then trans.Rollback() ' roll back if fails
            MessageBox.Show(ex.Number.ToString + " " + ex.Message, "Update Script")
            Return False
        Catch ex As Exception
            ' Non-SQL errors do not roll back here; disposing the connection in Finally rolls back
            ' any transaction that was not committed.
            MessageBox.Show(ex.Message, "Update Script")
            Return False
        Finally
            ' Runs on every path, including the Return statements inside the Catch blocks, so the
            ' connection is always released.
            cn.Dispose()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Splits the script into batches because GO is a client-side separator; sending it to the
    ''' server as part of the text would fail.
    ''' </summary>
    Private Function ParseScriptToCommands(ByVal strScript As String) As String()
        Dim arrCommands() As String
        ' The split point is GO, in any case, alone on its line after any spaces or tabs and
        ' followed directly by CR LF. For example "A" CR LF "GO" CR LF "B" CR LF "GO" CR LF yields
        ' "A" CR LF, then "B" CR LF, then an empty last piece. RunScript skips that empty piece.
        arrCommands = System.Text.RegularExpressions.Regex.Split(strScript, "^[ \t]*GO" & vbCrLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Multiline)
        Return arrCommands
    End Function

#End Region

#Region " Attach database "

    ''' <summary>
    ''' Restricts the picker to primary data files, starting in the folder shown for new databases.
    ''' </summary>
    Private Sub runNavigateSelectDatabaseFileToAttachMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            Dim dlg As New Microsoft.Win32.OpenFileDialog()

            With dlg
                .ReadOnlyChecked = True
                .InitialDirectory = txtFileLocationNewDB.Text
                .CheckPathExists = True
                .Filter = "Primary DataFile (*.mdf)|*.mdf"
                .FilterIndex = 2
                If .ShowDialog() = True Then
                    txtAttachDatabaseFileLoc.Text = .FileName
                End If
            End With


        Catch ex As Exception
            Dim strError As String = Me.Title + " , Error  - unable to select file "
            Call ErrorLog.WriteMsg(strError, ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Attaches the selected .mdf under the name settingsDB1.DBFileName derives from its path.
    ''' RebuildLog lets the attach proceed by building a new log when none is supplied.
    ''' </summary>
    Private Sub btnAttachDatabase_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If Not My.Computer.FileSystem.FileExists(txtAttachDatabaseFileLoc.Text) Then
                MessageBox.Show("A database file must be selected", "Database Attach", MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If

            Me.Cursor = Cursors.Wait
            Dim dtName As String = settingsDB1.DBFileName(txtAttachDatabaseFileLoc.Text)
            Dim fileName As New Specialized.StringCollection()
            fileName.Add(txtAttachDatabaseFileLoc.Text)

            Dim srv As New Server(settingsDL.DBInstance)
            ' Processes are killed on the current database, not on the file being attached, before
            ' the attach runs.
            srv.KillAllProcesses(settingsDB1.DBFileName(settingsDL.CurrentDB))
            srv.AttachDatabase(dtName, fileName, AttachOptions.RebuildLog) 'database name and 
            txtCaptionText.Text = "Database " + txtAttachDatabaseFileLoc.Text + " Attached"
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            Dim strError As String = Me.Title + " , Error  - unable to attach file"
            Call ErrorLog.WriteMsg(strError, ex, True)
        End Try
    End Sub
#End Region

    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        Call saveIndex()
    End Sub

    Private Sub saveIndex()

    End Sub

End Class
