' Code-behind for a WPF page that shows a plant-equipment summary and routes the user to related
' pages. When the page loads, it fills the status bar with the user, role, host and app-type icon.
' It then fills the summary list from a service channel that is opened and closed within that one
' call. Menu items and buttons open help or about windows, shut the application down, or go to a
' report or import page. Close and OK go to the company settings page after the back stack is
' emptied.
Imports System.Drawing
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports cls_process
Imports cls_about
Imports System.Windows.Media
Imports pelrirex
Imports paramo_pro_contract_srv
Imports valrevio.icUserRolesSettings


Partial Public Class PlantAssetsMainPage
    Dim lf As Integer
    Dim valMethod As String

    Dim lp As Integer
    Dim pc As Integer

#Region "Page_Loaded"
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        statBarSettings()
        loadActivitySummary()
        ' Set to 1 only after the status bar and summary have been loaded.
        lf = 1
    End Sub

    Private Sub statBarSettings()

        ' The role's display name is looked up in the cache by the stored role ID, not read from
        ' settings.
        lblStatusUser.Text = "User: " & My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"

        txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString

        ' Stretch.None shows the icon at its own pixel size instead of scaling it to the control.
        imgStatusBarAppType.Stretch = Media.Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18
        imgStatusBarAppType.ToolTip = StringsSrv.AppType
    End Sub

#End Region

#Region "Menu_Items_All_Menus"
    Private Sub mnuExit_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        System.Windows.Application.Current.Shutdown()
    End Sub

    Private Sub mnuAdminHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim xa As New frmAbout
        xa.Show()

    End Sub
    Private Sub mnuClose_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        NavigateBack()
    End Sub
#End Region

#Region "Action_Items"
    Private Sub btnHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        Dim myHelp As New ManualWindow(UserManual.HomePage, Me.WindowTitle)
        myHelp.WindowStartupLocation = WindowStartupLocation.CenterScreen
        myHelp.Show()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        NavigateBack()

    End Sub

    ''' <summary>
    ''' Removing every back entry first means the journal cannot return to this page or any earlier
    ''' one from the company settings page.
    ''' </summary>
    Private Sub NavigateBack()
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        While ns.CanGoBack
            ns.RemoveBackEntry()
        End While

        Dim m_pg As New CompanySettingsPage
        ns.Navigate(m_pg)
    End Sub

#End Region

#Region "Summary"

    Private Sub loadActivitySummary()
        '######################################################
        'PURPOSE: Populate Activity Summary List View
        '         Load "equip_type", instead of snapshot
        'PARAMETERS: None
        'RETURNS:  Nothing
        '######################################################
        Dim cf As gartara.ICompany = Nothing
        ' A new channel is created for each load. On success it is closed normally. If any step
        ' fails, including Close, it is aborted instead and the failure is logged, leaving the
        ' list without data.
        Try
            cf = ChannelFactoryC.CreateChannel

            ' The list shows each category (Category) with its count of equipment tags (EquipmentTags).
            Me.lvJr.DataContext = cf.PlantEquipSummaryload("equip_type", My.Settings.UserID, m_UserS)

            CType(cf, ICommunicationObject).Close()
        Catch ex As Exception
            If cf IsNot Nothing Then CType(cf, ICommunicationObject).Abort()
            Call ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "List"), ex, False)
        End Try

    End Sub

    Private Sub hyAssetListRpt_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        Dim xRpt As New RptNoDatesPage(gartara.ReportEnums.RptNoDates.RptEquipList, "", 0)

        ns.Navigate(xRpt)

    End Sub
#End Region
    Private Sub lnkItems_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Unlike NavigateBack, this keeps the back stack, so the user can return here.
        NavigationService.GetNavigationService(Me).Navigate(New PlantAssetsImportPage)
    End Sub
    Private Sub loadLogo()
    End Sub
    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)

    End Sub
End Class
