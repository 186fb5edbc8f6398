Imports gartara
Imports System.ServiceModel.Channels
Imports System.Windows.Navigation

''' <summary>
''' The main window (My.Windows.mn_gp), opened by Application_startUp. It signs the user in,
''' connects and loads the company, then shows DashboardPage, in which every page navigates. Its
''' menu opens the administration windows that no page opens.
''' </summary>
Partial Public Class MnGpWindow
    Inherits NavigationWindow

    Private signedIn As Boolean

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' The last user to sign in on this machine, or the name a new company starts with.
        txtUserName.Text = If(My.Settings.UserName <> "", My.Settings.UserName, My.Settings.NoCompanyUserName)
        txtPassword.Focus()
        If My.Settings.isServer Then setUpDatabase()
    End Sub

    Private Sub setUpDatabase()
        ' On the server, before sign-in: dl_config.runDatabaseSetUp updates the current database to
        ' the program's version, or creates it in the server's data folder when the server has none
        ' of that name. Sign-in stays closed when it does not enable the program.
        Dim config As New dl_config
        Try
            Dim srv As New Microsoft.SqlServer.Management.Smo.Server(DataLayerStore.settingsDL.DBInstance)
            Dim db = srv.Databases.Cast(Of Microsoft.SqlServer.Management.Smo.Database).FirstOrDefault(Function(d) Not d.IsSystemObject AndAlso settingsDB1.DBFileName(d.Name).ToUpper = DataLayerStore.settingsDL.CurrentDB)
            ' As the database windows, the connection string points at the database found first.
            If db IsNot Nothing Then DataLayerStore.settingsDL.writeConnectionString(db.PrimaryFilePath, DataLayerStore.settingsDL.CurrentDB)
            config.runDatabaseSetUp(DataLayerStore.settingsDL.CurrentDB, If(srv.DefaultFile <> "", srv.DefaultFile, srv.MasterDBPath), db IsNot Nothing)
        Catch ex As Exception
            ErrorLog.WriteMsg(Title & ", Error - unable to set up the database", ex, False)
            Exit Sub
        End Try
        If Not config.EnableApp Then
            txtSignInMsg.Text = "The database is not ready: " & config.StatusMsg
            btnSignIn.IsEnabled = False
        End If
    End Sub

    Private Sub btnSignIn_Click(sender As Object, e As RoutedEventArgs)
        Dim icProxy As ICompany = globals1.ChannelFactoryC.CreateChannel
        Try
            Me.Cursor = Cursors.Wait
            Dim dt As DataTable = icProxy.verifyUserName(Environment.UserDomainName, Environment.UserName, Environment.MachineName, My.Application.Info.ProductName, txtUserName.Text, globals1.m_UserS, False).Copy
            If Not SignIn.Accept(dt, txtPassword.Password) Then
                DirectCast(icProxy, IChannel).Close()
                Me.Cursor = Cursors.Arrow
                txtSignInMsg.Text = "Wrong user name or password."
                txtPassword.Clear()
                txtPassword.Focus()
                Exit Sub
            End If
            ' The second call records this sign-in as the user's last login.
            icProxy.verifyUserName(Environment.UserDomainName, Environment.UserName, Environment.MachineName, My.Application.Info.ProductName, txtUserName.Text, globals1.m_UserS, True)
            DirectCast(icProxy, IChannel).Close()
        Catch ex As Exception
            DirectCast(icProxy, IChannel).Abort()
            Me.Cursor = Cursors.Arrow
            txtSignInMsg.Text = "Unable to sign in: the server did not answer. Check the server connection (Administration menu)."
            ErrorLog.WriteMsg(Title & ", Error - unable to sign in", ex, False)
            Exit Sub
        End Try
        My.Settings.Save()
        loadCompany()
        Me.Cursor = Cursors.Arrow
        Title = My.Application.Info.ProductName
        ' DashboardPage, the Home page (hmp_mnp.xaml), as the pages that return home reach it.
        Navigate(New Uri("hmp_mnp.xaml", UriKind.Relative))
    End Sub

    Private Sub loadCompany()
        ' As DashboardPage's refresh (connectStat, then loadBse): the service answers with the
        ' database it works on, then with the company and user details every page reads from
        ' My.Settings.
        Dim icProxy As ICompany = globals1.ChannelFactoryC.CreateChannel
        Try
            If icProxy.Connect.Rows.Count = 0 Then
                DirectCast(icProxy, IChannel).Close()
                MessageBox.Show("Current Database file: " & DataLayerStore.settingsDL.CurrentDB() & " not found", Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            settings.SetUserSettings(icProxy.loadDetails(My.Settings.AccountID, My.Settings.UserID, globals1.m_UserS))
            DirectCast(icProxy, IChannel).Close()
        Catch ex As Exception
            DirectCast(icProxy, IChannel).Abort()
            ErrorLog.WriteMsg(Title & ", Error - unable to load company details", ex, False)
        End Try
    End Sub

    Private Sub Window_Navigated(sender As Object, e As NavigationEventArgs)
        ' Once the Dashboard stands, the sign-in form is dropped from the journal so that Back
        ' cannot return to it.
        If Not signedIn AndAlso e.Content IsNot gridSignIn Then
            signedIn = True
            RemoveBackEntry()
        End If
    End Sub

#Region "Menu"
    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub

    Private Sub mnuServerSetUp_Click(sender As Object, e As RoutedEventArgs)
        Call New frmDatabaseServerSetUp1().ShowDialog()
    End Sub

    Private Sub mnuDatabaseServer_Click(sender As Object, e As RoutedEventArgs)
        Call New database_server().ShowDialog()
    End Sub

    Private Sub mnuDatabaseUpdate_Click(sender As Object, e As RoutedEventArgs)
        Call New DatabaseUpdateWindow().ShowDialog()
    End Sub

    Private Sub mnuDatabaseBackup_Click(sender As Object, e As RoutedEventArgs)
        Call New DatabaseBackupWindow().ShowDialog()
    End Sub

    Private Sub mnuCompanySettings_Click(sender As Object, e As RoutedEventArgs)
        ' The company hub (CompanySettingsPage: users, roles, program settings), for the signed-in
        ' administrator only, as the Dashboard's company link.
        If Not signedIn Then Exit Sub
        If UserPermissions.NavigateCompanyAdministration Then
            Navigate(New Uri("cmp_mnp.xaml", UriKind.Relative))
        Else
            UserPermissions.PermissionDenied()
        End If
    End Sub

    Private Sub mnuAdminHelp_Click(sender As Object, e As RoutedEventArgs)
        Dim frmHelp As New ManualWindow(UserManual.HomePage, Title)
        frmHelp.WindowStartupLocation = WindowStartupLocation.CenterScreen
        frmHelp.Show()
    End Sub

    Private Sub mnuAdminAbout_Click(sender As Object, e As RoutedEventArgs)
        Dim abt As New frmAbout
        abt.Show()
    End Sub
#End Region
End Class
