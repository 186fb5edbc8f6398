' Drives a window that backs up and restores the current database on a server reached through SMO,
' and edits the automatic-backup schedule. Loading lists the server's user databases in a combo
' box and marks the one matching settingsDL.CurrentDB. It then reads the backup folder and
' schedule from the current user's registry, and closing hands the schedule to settingsDB2. Backup
' writes a timestamped .Bak file into the chosen folder and then prunes old .Bak files. Restore,
' plain or with relocated data and log files, overwrites the current database from a chosen .Bak
' file after ending its connections. Option Compare Text makes every plain string equality test
' here case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.ComponentModel
Imports Microsoft.SqlServer
Imports Microsoft.SqlServer.Management
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo
Imports DataLayerStore


Partial Public Class DatabaseBackupWindow

    ''' <summary>
    ''' Backup folder: read from the registry, changed by the folder browser, used by backup,
    ''' pruning and the restore file dialog, and saved on unload only when not empty.
    ''' </summary>
    Private filepathbk As String = ""
    ''' <summary>
    ''' Guard flag: 0 while code fills or selects the combo or before loading finishes, so the
    ''' selection handlers ignore those changes; 1 otherwise.
    ''' </summary>
    Private lf As Integer
    ''' <summary>
    ''' Set only by a successful loadDBIndex to the current database's primary folder plus CurrentDB
    ''' &amp; ".mdf"; the relocated restore builds both target paths from it.
    ''' </summary>
    Private currentDatabaseFilePath As String = ""

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Dim workingHeight As Double = SystemParameters.WorkArea.Height
        Dim workingWidth As Double = SystemParameters.WorkArea.Width
        ' Centres on the primary screen's full bounds, so a 1920-wide screen and an 800-wide
        ' window give Left = 560.
        Me.Top = (My.Computer.Screen.Bounds.Height - Me.Height) / 2
        Me.Left = (My.Computer.Screen.Bounds.Width - Me.Width) / 2
        End Sub

    ''' <summary>
    ''' Loads the database list first; when that fails, the schedule fields are never read,
    ''' filepathbk stays empty and Page_UnLoaded then saves nothing.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            lf = 0
            If loadDBIndex() = False Then Exit Sub
            getbackupSettings()
            lf = 1
        Catch err As Exception
            Dim errmsg As String = Me.Title & " , Error - unable to load  "
            ErrorLog.WriteMsg(errmsg, err, False)
        End Try
    End Sub
    Private Sub statBarSettings()

    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
      getHelpFile()
    End Sub

    Private Sub getHelpFile()
        ' The help window is shown modeless and centred on the screen the same way as this window.
        Dim frmHelp As New ManualWindow(UserManual.SystemIndex, Me.Title)
        frmHelp.Top = (My.Computer.Screen.Bounds.Height - frmHelp.Height) / 2
        frmHelp.Left = (My.Computer.Screen.Bounds.Width - frmHelp.Width) / 2
        frmHelp.Show()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub


    ''' <summary>
    ''' Re-reads the server's database list and selection without changing settingsDL.CurrentDB.
    ''' </summary>
    Private Sub cmdChangeDB_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        loadDBIndex()
    End Sub
    ''' <summary>
    ''' Once loading is done, tab changes are marked handled so the routed event stops bubbling to
    ''' enclosing elements.
    ''' </summary>
    Private Sub tab1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Returns True only when the server answers and a user database matches CurrentDB; along the
    ''' way it refills the combo, sets the caption, tooltip and last-backup text, and records
    ''' currentDatabaseFilePath.
    ''' </summary>
    Private Function loadDBIndex() As Boolean
        Dim db As Smo.Database
        Dim dbNameOK As Boolean = False
        Dim currentDBIndex As Integer = -1
        ' Counts every database, system ones included, so Item(i) stays aligned with the For Each
        ' element.
        Dim i = 0

        Try
            Dim s As Smo.Server = New Smo.Server(settingsDL.DBInstance)

            Try
                ' Cleared and refilled with the flag at 0 so the combo's SelectionChanged handler
                ' does not write a setting or reload.
                lf = 0
                cmbDBfile.Items.Clear()

                For Each db In s.Databases

                    ' The combo holds only user databases, so combo positions and server positions
                    ' differ. With system databases at positions 0–3 and the current one at 4, the
                    ' combo index is 0 but currentDBIndex is 4.
                    If s.Databases.Item(i).IsSystemObject = False Then
                        Dim dbName As String = settingsDB1.DBFileName(s.Databases.Item(i).Name.ToString)
                        cmbDBfile.Items.Add(dbName)  'list database in combo

                        ' Parsed as (CurrentDB = dbName.ToUpper) = True, and case-insensitive
                        ' under Option Compare Text. If several names match, the last one sets
                        ' currentDBIndex.
                        If settingsDL.CurrentDB = dbName.ToUpper = True Then
                            currentDBIndex = i
                            dbNameOK = True
                        End If
                    End If
                    i = i + 1
                Next db
                lf = 1
            Catch err As Exception
                lf = 1

                Dim errmsg As String = Me.Title & " , Error  - Unable to connect to  " & settingsDL.dbType & " Server"
                ErrorLog.WriteMsg(errmsg, err, True)
                Return False
            End Try
            Dim defaultFile As String
            Try
                ' A separate step with its own logged message; any failure here makes the function
                ' return False.
                defaultFile = s.DefaultFile
            Catch err As Exception
                Dim errmsg As String = Me.Title & " , Error  - Unable to read  " & settingsDL.dbType & " Server properties"
                ErrorLog.WriteMsg(errmsg, err, True)
                Return False
            End Try

            Try

                If dbNameOK = True Then 'select current database
                    ' Selecting in code with the flag at 0 keeps cmbDBfile_SelectionChanged from
                    ' calling loadDBIndex again.
                    lf = 0
                    cmbDBfile.SelectedItem = settingsDB1.DBFileName(s.Databases.Item(currentDBIndex).Name.ToString)
                    lf = 1
                    cmbDBfile.Background = Brushes.White
                    txtLastBackup.Text = "Last Backup: " & s.Databases.Item(currentDBIndex).LastBackupDate.ToString
                    txtCaptionText.Text = "Database Connected"

                    ' The .mdf name comes from CurrentDB, not from the file on disk: a folder of
                    ' D:\Data and a CurrentDB of Sales give D:\Data\Sales.mdf.
                    currentDatabaseFilePath = System.IO.Path.Combine(s.Databases.Item(currentDBIndex).PrimaryFilePath, settingsDL.CurrentDB & ".mdf")
                    ' The same folder and database name are passed to
                    ' settingsDL.writeConnectionString.
                    settingsDL.writeConnectionString(s.Databases.Item(currentDBIndex).PrimaryFilePath, settingsDL.CurrentDB)
                    txtCaptionText.Text = "Database Connected at " & currentDatabaseFilePath
                    cmbDBfile.ToolTip = "current database"

                Else 'current database not found

                    txtCaptionText.Text = settingsDL.dbType & " connected  - no attached database files found"
                    cmbDBfile.Background = Brushes.Yellow
                    cmbDBfile.ToolTip = "current database not found"
                    ' Returning False here also makes Page_Loaded skip loading the backup
                    ' schedule.
                    Return False
                End If
            Catch err As Exception
                Dim errmsg As String = Me.Title & " , Error  - Unable to read database  " & settingsDB1.DBFileName(s.Databases.Item(currentDBIndex).Name.ToString) & " properties"
                ErrorLog.WriteMsg(errmsg, err, True)
                Return False
            End Try

        Catch err As Exception
            Dim errmsg As String = Me.Title & " , Error  - Unable to get database server "
            ErrorLog.WriteMsg(errmsg, err, True)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' A user's pick becomes the stored current database and the window reloads against it. The
    ''' reload selects in code with the flag at 0, so this handler does not run again.
    ''' </summary>
    Private Sub cmbDBfile_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If
        If cmbDBfile.SelectedIndex >= 0 Then
            settingsDL.writeCurrentDB(cmbDBfile.Items(cmbDBfile.SelectedIndex))
            loadDBIndex()

        End If
        ' Stops the combo's SelectionChanged from bubbling up to the tab control's handler.
        e.Handled = True


    End Sub

    'AUTO BACK SETTINGS CONTROLS-------------------------------------------------------------------------------------------

    Private Sub txtAutoBackupDays_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        ' Each validation runs on every keystroke; its result is not used here.
        ControlValidations.WholeNumberPlusZero(Me.txtAutoBackupDays)
    End Sub

    Private Sub txtTimeRequired_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        ControlValidations.Is24hrFormat(Me.txtTimeRequired)
    End Sub

    Private Sub txtKeepOldFiles_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        ControlValidations.WholeNumber(Me.txtKeepOldFiles)
    End Sub
    ''' <summary>
    ''' Fills the folder and schedule fields from the registry, with defaults of 1 day, a time of
    ''' 1800, and 30 days of files kept. A stored value that fails Convert.ToInt32 jumps to the
    ''' Catch, so the later fields keep their previous text.
    ''' </summary>
    Private Sub getbackupSettings()
        Try
            filepathbk = ""
            'Gets settings from the registry; the key is created when missing, so a machine that
            ' never saved a schedule shows the defaults below, which the close then saves.
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\Beltevex\database_backup")
            If Not regKey Is Nothing Then
                filepathbk = CStr(regKey.GetValue("filepathbk", ""))
                chkUseAutoBK.IsChecked = Convert.ToBoolean(regKey.GetValue("autoBk", True))

                ' The Int32 result is converted implicitly to text for the box.
                txtAutoBackupDays.Text = Convert.ToInt32(regKey.GetValue("bkFrequency", 1))
                txtTimeRequired.Text = Convert.ToInt32(regKey.GetValue("bkTime", 1800))
                txtKeepOldFiles.Text = Convert.ToInt32(regKey.GetValue("bkOldFiles", 30))
                regKey.Close()
            End If
        Catch err As Exception
            'return defaults
        End Try
        ' Runs even when the registry read failed, so the folder box is always set from
        ' filepaths.DatabaseBackup.
        filepathbk = filepaths.DatabaseBackup(filepathbk)
        txtBackUpLoc.Text = filepathbk

    End Sub
    Private Sub btnBackup_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        backupDatabase()
        ' Pruning follows the backup and runs only when the keep-days box passes WholeNumber. It
        ' runs even if the backup itself failed and was logged.
        If ControlValidations.WholeNumber(Me.txtKeepOldFiles) Then
            DeleteOldDatabaseBackUpFiles(CInt(txtKeepOldFiles.Text), filepathbk)
        End If
    End Sub


    ''' <summary>
    ''' Runs a full SMO backup of the database matching CurrentDB into a new file in filepathbk.
    ''' Errors are logged and the cursor is restored in both paths.
    ''' </summary>
    Private Sub backupDatabase()
        If My.Computer.FileSystem.DirectoryExists(filepathbk) = False Then

            MessageBox.Show("The backup filepath must be specified", "Database Backup and Restore", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Try
            Me.Cursor = System.Windows.Input.Cursors.Wait
            Dim sqlBk As New Backup
            sqlBk.Action = BackupActionType.Database
            sqlBk.BackupSetDescription = "Full backup of " & settingsDL.CurrentDB
            sqlBk.BackupSetName = settingsDL.CurrentDB & " Backup"

            Dim s As Smo.Server = New Smo.Server(settingsDL.DBInstance)
            Dim i As Integer
            ' Declared without a type, so db.IsSystemObject and db.Name are resolved at run time.
            Dim db
            For Each db In s.Databases
                If Not db.IsSystemObject Then
                    Dim dbName As String = settingsDB1.DBFileName(db.Name.ToString)
                    ' Only user databases are compared. If none matches, sqlBk.Database is left
                    ' unset before SqlBackup runs.
                    If settingsDL.CurrentDB.ToUpper = dbName.ToUpper = True Then
                        sqlBk.Database = dbName
                        Exit For
                    End If
                End If
                i = i + 1
            Next db


            'Define a Backup Device. Note that backup can be taken on multiple media
            Dim fullBkFile As String = filepathbk & "\" & settingsDL.CurrentDB _
           & "_" & Strings2.StripWhiteSpace(Now.ToString(settings.getDisplayDateformat)) _
           & "_" & Now.Hour.ToString("00") & Now.Minute.ToString("00") & ".Bak"


            ' The file name is folder\CurrentDB_date_HourMinute.Bak, with hour and minute
            ' zero-padded to two digits, so 9:05 gives "0905".
            Dim bdi As New BackupDeviceItem(fullBkFile, DeviceType.File)


            'Add the device to the Backup object.
            sqlBk.Devices.Add(bdi)

            'Set the Incremental property to False to specify that this is a full database backup.
            sqlBk.ContinueAfterError = True
           
            ' Initialize = True starts a new media set in the file, overwriting any backup sets
            ' already in it.
            sqlBk.Initialize = True

            ' With Incremental False the backup is a full database backup, not a differential one.
            sqlBk.Incremental = False

            'Set the expiration date.
            sqlBk.LogTruncation = BackupTruncateLogType.Truncate

            ' Rebuilt from its parts to drop the sub-second part of Now; the backup set then
            ' expires 15 minutes later.
            Dim sysDate As New Date(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, Now.Second)
            sqlBk.ExpirationDate = sysDate.AddMinutes(15)

            'Specify the % complete notification and hook up the PercentComplete and Complete events.
            sqlBk.PercentCompleteNotification = 10
            ' Handlers are attached to a new Backup object on each call, so they never stack up
            ' across backups.
            AddHandler sqlBk.PercentComplete, AddressOf bk_PercentComplete
            AddHandler sqlBk.Complete, AddressOf bk_Complete

            'Backup the database
            sqlBk.SqlBackup(s)

            ' Shows the written file, and the caption is set only after SqlBackup returns without
            ' an exception.
            txtbkFile.Text = fullBkFile
            txtLastBackup.Text = "Last Backup :" & Now()
            txtCaptionText.Text = "Backup Completed"
            ' Detaches the device from this Backup object; the .Bak file stays on disk.
            sqlBk.Devices.Remove(bdi)
            Me.Cursor = System.Windows.Input.Cursors.Arrow


        Catch err As Exception
            ' There is no Finally block, so the wait cursor is reset separately in each path.
            Me.Cursor = System.Windows.Input.Cursors.Arrow
            Dim errmsg As String = Me.Title & " ,  Error - unable to backup database "
            ErrorLog.WriteMsg(errmsg, err, True)
        End Try


    End Sub

    ''' <summary>
    ''' Deletes every *.Bak file in the folder, whatever database it came from, whose last write is
    ''' older than days before now. With days = 30, a file written 31 days ago compares below zero
    ''' and is deleted, while one written 29 days ago is kept. With days = 0, every .Bak written
    ''' before now is deleted. Nothing happens if the folder is missing.
    ''' </summary>
    Private Sub DeleteOldDatabaseBackUpFiles(ByVal days As Integer, ByVal filepath As String)
        If My.Computer.FileSystem.DirectoryExists(filepath) = True Then
            Dim di As New IO.DirectoryInfo(filepath)
            Dim aryFi As IO.FileInfo() = di.GetFiles("*.Bak")
            Dim fi As IO.FileInfo
            For Each fi In aryFi
                Dim x As Integer = DateTime.Compare(fi.LastWriteTime, DateTime.Now.AddDays(-days))
                If x < 0 Then 'delete
                    fi.Delete()
                End If
            Next
        End If

    End Sub


    Private Sub bk_PercentComplete(ByVal sender As Object, ByVal e As PercentCompleteEventArgs)
        ' PercentCompleteNotification = 10 raises this event roughly every ten percent.
        txtbkStatus.Text = e.Percent.ToString() + "% Processed"
    End Sub

    Private Sub bk_Complete(ByVal sender As Object, ByVal e As ServerMessageEventArgs)
        ' Shows the server's completion message in the backup status box.
        txtbkStatus.Text = e.ToString
    End Sub


    ''' <summary>
    ''' Opens at the current folder only when it exists. Cancelling leaves filepathbk unchanged, and
    ''' a chosen folder is what Page_UnLoaded later saves.
    ''' </summary>
    Private Sub runNavigateLocationMouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim frmFolderBrowserDialog As New Forms.FolderBrowserDialog


        If My.Computer.FileSystem.DirectoryExists(filepathbk) = True Then
            frmFolderBrowserDialog.SelectedPath = filepathbk
        End If
        If frmFolderBrowserDialog.ShowDialog = Forms.DialogResult.OK Then
            filepathbk = frmFolderBrowserDialog.SelectedPath
            txtBackUpLoc.Text = filepathbk
        End If

    End Sub
    Private Sub runNavigateBackUpFileLocationMouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Try

            'Set up the openfiledialog to show all databases
            Dim openFileDialogDB As New Microsoft.Win32.OpenFileDialog

            ' Set filter for file extension and default file extension
            With openFileDialogDB
                ' Starts in the backup folder so the newest .Bak files are close at hand; the
                ' chosen path goes only to txtRestoreFile, which both restore buttons read.
                .InitialDirectory = filepathbk
                .CheckPathExists = True
                .Filter = "Backup Files (*.bak)|*.bak"
                .FilterIndex = 2
                .FileName = ""
                Dim result? As Boolean = .ShowDialog()
                'Get database file to connect to
                If result = True Then

                    txtRestoreFile.Text = .FileName
                   
                End If
            End With
        Catch err As Exception
            Dim errmsg As String = Me.Title & " , Error  - unable to select backup file "
            ErrorLog.WriteMsg(errmsg, err, False)
        End Try

    End Sub

    ''' <summary>
    ''' Restores the current database in place from the selected file, to the file paths recorded in
    ''' the backup, since no RelocateFiles are given.
    ''' </summary>
    Private Sub cmdrsDB_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If My.Computer.FileSystem.FileExists(txtRestoreFile.Text) = False Then

            MessageBox.Show("The backup file must be selected", "Database Backup and Restore", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Try
            Me.Cursor = System.Windows.Input.Cursors.Wait

            Dim sqlRs As New Smo.Restore

            Dim s As Smo.Server = New Smo.Server(settingsDL.DBInstance)
            For Each db In s.Databases
                If Not db.IsSystemObject Then
                    Dim dbName As String = settingsDB1.DBFileName(db.Name.ToString)
                    If settingsDL.CurrentDB.ToUpper = dbName.ToUpper = True Then
                        sqlRs.Database = dbName
                        ' Ends every connection to the target so the restore can take the database
                        ' exclusively. Without a match, no connections are ended and
                        ' sqlRs.Database stays unset.
                        s.KillAllProcesses(dbName)
                        Exit For
                    End If

                End If
            Next db

            ' With NoRecovery False, the database is recovered and brought online when the restore
            ' ends.
            sqlRs.NoRecovery = False
            sqlRs.Action = RestoreActionType.Database
            sqlRs.Wait()
            ' Lets the restore overwrite the existing database of the same name.
            sqlRs.ReplaceDatabase = True
            sqlRs.Devices.AddDevice(txtRestoreFile.Text, DeviceType.File)

            sqlRs.PercentCompleteNotification = 10
            AddHandler sqlRs.PercentComplete, AddressOf Restore_PercentComplete
            AddHandler sqlRs.Complete, AddressOf Restore_Complete
            sqlRs.SqlRestore(s)
            txtCaptionText.Text = "Full Database Restore Complete."
            Me.Cursor = System.Windows.Input.Cursors.Arrow
        Catch err As Exception
            Me.Cursor = System.Windows.Input.Cursors.Arrow
            Dim errmsg As String = Me.Title & " ,  Error - unable to restore database "
            ErrorLog.WriteMsg(errmsg, err, True)
        End Try

    End Sub

    ''' <summary>
    ''' Restores over the current database while moving its data and log files to the current
    ''' database's folder. It relies on currentDatabaseFilePath from an earlier successful
    ''' loadDBIndex.
    ''' </summary>
    Private Sub cmdrsDBRelocatedLocation_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If My.Computer.FileSystem.FileExists(txtRestoreFile.Text) = False Then

            MessageBox.Show("The back file must be selected", "Database Relocate", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Try
            Dim databaseFile As New RelocateFile
            Dim logFile As New RelocateFile
            ' The restore expects the backup's logical files to be named CurrentDB and CurrentDB &
            ' "_Log".
            databaseFile.LogicalFileName = settingsDL.CurrentDB
            logFile.LogicalFileName = settingsDL.CurrentDB & "_Log"

            databaseFile.PhysicalFileName = currentDatabaseFilePath

            ' Keeps the folder of the data file: D:\Data\Sales.mdf with a CurrentDB of Sales gives
            ' D:\Data\Sales_log.ldf. An empty path makes Substring(0, -1) throw, which the Catch
            ' logs.
            logFile.PhysicalFileName = currentDatabaseFilePath.Substring(0, currentDatabaseFilePath.LastIndexOfAny("\")) & "\" & settingsDL.CurrentDB & "_log.ldf"


            'Restore the database
            Me.Cursor = System.Windows.Input.Cursors.Wait

            Dim sqlRs As New Smo.Restore
            Dim s As Smo.Server = New Smo.Server(settingsDL.DBInstance)

            For Each db In s.Databases
                If Not db.IsSystemObject Then
                    Dim dbName As String = settingsDB1.DBFileName(db.Name.ToString)
                    If settingsDL.CurrentDB.ToUpper = dbName.ToUpper = True Then
                        sqlRs.Database = dbName
                        ' Same exclusive-access step as the in-place restore, done before
                        ' RelocateFiles are added.
                        s.KillAllProcesses(dbName)
                        Exit For
                    End If

                End If
            Next db

            sqlRs.RelocateFiles.Add(databaseFile)
            sqlRs.RelocateFiles.Add(logFile)
            sqlRs.NoRecovery = False

            sqlRs.Action = RestoreActionType.Database

            sqlRs.ReplaceDatabase = True
            sqlRs.Devices.AddDevice(txtRestoreFile.Text, DeviceType.File)
            sqlRs.PercentCompleteNotification = 10
            AddHandler sqlRs.PercentComplete, AddressOf Restore_PercentComplete
            AddHandler sqlRs.Complete, AddressOf Restore_Complete
            sqlRs.SqlRestore(s)
            txtCaptionText.Text = "Full relocated Database Restore Complete."
            Me.Cursor = System.Windows.Input.Cursors.Arrow
        Catch err As Exception
            Me.Cursor = System.Windows.Input.Cursors.Arrow
            Dim errmsg As String = Me.Title & " ,  Error - unable to restore relocated database "
            ErrorLog.WriteMsg(errmsg, err, True)
        End Try


    End Sub
    Private Sub Restore_PercentComplete(ByVal sender As Object, ByVal e As PercentCompleteEventArgs)
        ' Restore progress goes to its own status box, kept apart from backup progress.
        txtrsStatus.Text = e.Percent.ToString() + "% Processed"
    End Sub

    Private Sub Restore_Complete(ByVal sender As Object, ByVal e As ServerMessageEventArgs)
        txtrsStatus.Text = e.ToString
    End Sub

    ''' <summary>
    ''' Saves the schedule only when a folder is set and all three boxes hold integers. A time typed
    ''' as "18:00" fails Integer.TryParse, so nothing is saved.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim bkDays, bkTime, bkOldFiles As Integer
        If filepathbk <> "" AndAlso Integer.TryParse(txtAutoBackupDays.Text, bkDays) AndAlso Integer.TryParse(txtTimeRequired.Text, bkTime) AndAlso Integer.TryParse(txtKeepOldFiles.Text, bkOldFiles) Then
            settingsDB2.SaveBackupSchedule(filepathbk, CBool(chkUseAutoBK.IsChecked), bkDays, bkTime, bkOldFiles)
        End If

    End Sub


End Class
