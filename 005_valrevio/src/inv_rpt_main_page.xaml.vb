' Lists the warehouse plants from a cached table and lets the user open a plant's setup, create a
' plant, open inventory reports, import item locations, or print and export the list. On load the
' page fills the status bar and binds the list view to the warehouse table held in dtindex, which
' the print and Excel buttons also read. The KeepAlive flag controls reloading: clicking a plant
' link sets it so the page is kept and not rebuilt on return, and Refresh clears it, empties the
' warehouse cache and reloads. Every navigation goes through this page's NavigationService to a
' newly created page.
Imports pelrirex
Imports mireto.MyDataFunctions
Imports mireto.MyFileFunctions
Imports gartara
Imports mireto.Reports.commonMediumReports
Imports System.Data.SqlClient
Imports cs_functions.AppFunctions
Imports cs_functions.DrawingFunctions
Imports System.Runtime.CompilerServices
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Navigation

Partial Public Class InventoryIndexPage
    Inherits System.Windows.Controls.Page

    Dim lf As Integer
    ''' <summary>
    ''' Replaced on each load, so print and Excel always export the list that was last loaded.
    ''' </summary>
    Dim dtindex As New DataTable
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Try

            ' KeepAlive is False on first display and after Refresh; when a plant link set it
            ' True, a kept page returning from navigation skips rebuilding the status bar and
            ' list.
            If KeepAlive = False Then

                statBarSettings()

                loadPage()

                e.Handled = True
            End If

        Catch ex As Exception

            ' Load failures are logged with the page title and not rethrown, so the page still
            ' shows.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)

        End Try

    End Sub

    Private Sub btnHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        getHelpFile()

    End Sub

    Private Sub getHelpFile()
        ' Opens the inventory index section of the manual as a separate window that does not block
        ' this page.
        Dim windowAbout As New ManualWindow(UserManual.InventoryIndex, WindowTitle)

        windowAbout.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        windowAbout.Show()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        ' OK leaves this list for a new inventory main page instead of going back in history.
        Dim navService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim dstn As New InventoryMainPage
        navService.Navigate(dstn)

    End Sub

    Private Sub mnuClose_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Both close menu items end the whole application, not just this page.
        Application.Current.Shutdown()
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub

    Private Sub mnuAdminHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim windowAbout As New frmAbout
        windowAbout.Show()
    End Sub

    Private Sub statBarSettings()

        ' The role name is looked up from the cache using the role ID in the saved settings.
        lblStatusUser.Text = "User: " + My.Settings.UserName + " - " + UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"
        txtHostName.Text = My.Settings.ipAddress.ToString + " " + My.Settings.hostName.ToString

        imgStatusBarAppType.Stretch = Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18
        imgStatusBarAppType.ToolTip = StringsSrv.AppType
    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim prt As New PrintGrids
        ' The printer gets a copy, so nothing done while printing can change the bound table.
        prt.SourceTable = dtindex.Copy
        prt.PrintDatatable("Inventory Warehouses", "", "", "", False, True)
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim excelPrint As New ExcelPrintData
        excelPrint.CopyToExcel(dtindex, "")
    End Sub

    Private Sub loadPage()

        Try

            dtindex = AttributeCache.WarehouseIndex(DocumentEnums.PlantTypes.Warehouse)

            ' PlantID stays in the table but is marked with a hidden mapping; the same table goes
            ' to both exports.
            dtindex.Columns("PlantID").ColumnMapping = MappingType.Hidden

            ' Binding the default view means the item count below equals the number of warehouse
            ' rows.
            lvJr.ItemsSource = dtindex.DefaultView

            Dim i As Integer = lvJr.Items.Count

            txtCaptionText.Text = Strings1.RecordsFound(lvJr.Items.Count)

        Catch ex As Exception

            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try

    End Sub
    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)

    End Sub

    Private Sub MouseUp_HyperLinkPlantID(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        Dim tb As TextBlock = CType(e.Source, TextBlock)
        ' The Tag is expected to hold the plant ID as text; CInt converts it for the setup page.
        Dim IDlv As String = CType(tb.Tag, String)
        ' Set before navigating so this page is kept and, on return, Page_Loaded does not reload
        ' it.
        KeepAlive = True

        Dim navService As NavigationService = NavigationService.GetNavigationService(Me)
        ' The clicked link turns dark red to show it was followed.
        tb.Foreground = Brushes.DarkRed

        ' The second argument 1 is the same as for the new-record button, which differs only by
        ' passing ID 0.
        Dim dstn As New PlantSetupPage(CInt(IDlv), 1)
        navService.Navigate(dstn)
        e.Handled = True
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim CurrentTextBlock As TextBlock = CType(e.Source, TextBlock)
        CurrentTextBlock.TextDecorations = Nothing
    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim CurrentTextBlock As TextBlock = CType(e.Source, TextBlock)
        ' Together with the leave handler this underlines a link only while the mouse is over it.
        CurrentTextBlock.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub btnNewRecord_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim navService As NavigationService = NavigationService.GetNavigationService(Me)

        Dim mmbr As New PlantSetupPage(0, 1)
        navService.Navigate(mmbr)
        e.Handled = True
    End Sub

    Private Sub hyperLinkInventoryItemTransactions_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim navService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim dstn As New ReportComboPage(ReportEnums.RptCombo3.InventoryItemTransactions, 0)
        navService.Navigate(dstn)
        e.Handled = True

    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        KeepAlive = False

        ' The cache must be cleared before loadPage, or WarehouseIndex would return the earlier
        ' table.
        AttributeCache.clearWarehouseIndexCaches()

        loadPage()

    End Sub
    Private Sub Click_Nav_ImportLocations(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim navService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim prln As New ImportItemLocationsPage(1)
        navService.Navigate(prln)
        e.Handled = True
    End Sub

    Private Sub lvJr_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Marked handled so selection changes in the list do not bubble to parent elements.
        e.Handled = True
    End Sub

    Private Sub hyperLotNos_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim navService As NavigationService = NavigationService.GetNavigationService(Me)
        ' The lot and serial number reports use the same ReportPage, differing only in the report
        ' kind.
        Dim dstn As New ReportPage(gartara.ReportEnums.ReportKind.LotNumbers, 0, "")
        navService.Navigate(dstn)

    End Sub

    Private Sub hyperSerialNos_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim navService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim dstn As New ReportPage(gartara.ReportEnums.ReportKind.SerialNumbers, 0, "")
        navService.Navigate(dstn)

    End Sub

End Class
