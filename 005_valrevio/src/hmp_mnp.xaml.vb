' Implements the home dashboard page, which shows company activity counts, the company logo and a
' status bar, and links to the program's other pages. On load it fills the activity counts from a
' company service channel, then the status bar, then the logo, and finally hides or restyles menu
' panels according to the user's role ID. Each service call opens a fresh channel from the shared
' channel factory. That channel is closed after a successful call and aborted when the call fails.
' The refresh button flushes the attribute caches and checks the connection. It then reloads
' company details before repeating the status-bar, summary and logo steps. The page can also print
' its grid, open help or about windows, and shut the application down.
Imports gartara
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports System.IO
Imports DataLayerStore
Imports DataLayerStore.settingsDL
Imports System.Windows.Xps.Packaging
Imports System.IO.Packaging
Imports pelrirex

Partial Public Class DashboardPage
    'hmp_mnp.xaml - home menu page
    Inherits Page

    ''' <summary>
    ''' Runs the page's loaders in a fixed order and ignores the Boolean returned by userMgt.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        WindowTitle = My.Application.Info.ProductName & " Home"
        txtActivitySummary.Text = "Company Activity " & Now.ToString(settings.getDisplayDateformat)
        loadActivitySummary()
        statBarSettings()
        loadLogo()
        userMgt()
    End Sub

    ''' <summary>
    ''' Prints the grid through the chosen print dialog and then puts grid1 back in its place on the
    ''' page.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        'note: called by 'save as' xps button
        Dim dlgPrint As New PrintDialog
        ' ShowDialog returns a nullable Boolean, so comparing with True treats both a cancel and a
        ' Nothing result as "do not print".
        If dlgPrint.ShowDialog() = True Then
            ' The width is captured before printing so that the same on-screen width can be
            ' restored afterwards.
            Dim gridWidth As Decimal = CDec(grid1.ActualWidth)
            Dim margin As Integer = 40
            ' The printable area is reduced by the margin on each side. For example, a printable
            ' width of 816 with a margin of 40 gives a page width of 816 - 80 = 736.
            Dim pageSize As New Size(dlgPrint.PrintableAreaWidth - margin * 2, dlgPrint.PrintableAreaHeight - margin * 2)
            Try
                dlgPrint.PrintVisual(PrintWPFFunctions.getPrintGridVisual(Title, mainGrid, grid1, margin, pageSize), Title)
                ' After PrintVisual, the element that holds grid1 is emptied of its children,
                ' columns and rows. This detaches grid1, because a WPF element can have only one
                ' parent and Children.Add would fail while the old parent still held it.
                Dim parentGrid As Grid = grid1.Parent
                parentGrid.Children.Clear()
                parentGrid.ColumnDefinitions.Clear()
                parentGrid.RowDefinitions.Clear()
                ' Row 2, column 1 of mainGrid is where grid1 is placed again. The error path
                ' passes the same position to returnPrintGrid.
                Grid.SetRow(grid1, 2)
                Grid.SetColumn(grid1, 1)
                mainGrid.Children.Add(grid1)
                grid1.Width = gridWidth
                grid1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
                ' If printing fails, the error is logged and returnPrintGrid is handed mainGrid
                ' and grid1 with the same row 2, column 1 position.
                PrintWPFFunctions.returnPrintGrid(mainGrid, grid1, 2, 1, 1)
            End Try
        End If
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    ''' <summary>
    ''' Show is non-modal and returns at once, so each click on help opens another manual window.
    ''' The page title is passed to that window.
    ''' </summary>
    Private Sub getHelpFile()
        'SEE ALSO : frmAbout, and Mainwindow.xaml.vb for mnuAdminHelp_Click sub
        Dim frmHelp As New ManualWindow(UserManual.HomePage, WindowTitle)
        frmHelp.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        frmHelp.Show()
    End Sub
#Region "Pages load functions"

    ''' <summary>
    ''' Shutdown ends the whole application, not only this page. The close and exit menu items do
    ''' the same.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        'App will not normally quit to main menu unless exit button is clicked
        Application.Current.Shutdown()
    End Sub


    ''' <summary>
    ''' Fetches three tables from the service for the current account, shipping window and user, and
    ''' copies the values in row 0 of each table into the dashboard text blocks. Any exception
    ''' aborts the channel and is logged.
    ''' </summary>
    Private Sub loadActivitySummary()
        Dim errMsg As String = "Error - unable to load summary"
        Dim icProxy As ICompany = globals1.ChannelFactoryC.CreateChannel
        Try
            Dim ds As New DataSet
            ' The shipping window setting goes to the service here and is also quoted in the
            ' tooltip below, so the tooltip's number of days matches the count that was requested.
            ds = icProxy.activitySummary(My.Settings.AccountID, My.Settings.ShippingWindow, My.Settings.UserID, globals1.m_UserS)
            DirectCast(icProxy, IChannel).Close()
            ' Only the table count is tested. Each read that follows takes row 0 of tables 0, 1
            ' and 2 directly.
            If ds.Tables.Count > 0 Then
                txtMinStockReOrderBuy.Text = ds.Tables(0).Rows(0)("MinStockReOrderBuy").ToString    'buy qty
                txtMinStockReOrderBuild.Text = ds.Tables(0).Rows(0)("MinStockReOrderBuild").ToString    'build qty
                txtShippingLateOrders.Text = ds.Tables(0).Rows(0)("ShippingLate").ToString
                ' A count of zero is shown in dark green and any other count in red. The purchase
                ' and production "not printed" counts below use the same rule.
                If CInt(ds.Tables(0).Rows(0)("ShippingLate")) = 0 Then
                    txtShippingLateOrders.Foreground = Brushes.DarkGreen
                Else
                    txtShippingLateOrders.Foreground = Brushes.Red
                End If
                txtShippingNextOrders.Text = ds.Tables(0).Rows(0)("ShippingNext").ToString
                txtShippingNextOrders.ToolTip = "shipping lines due in the next " & My.Settings.ShippingWindow.ToString & " days"
                txtShipmentsToday.Text = ds.Tables(0).Rows(0)("ShippingConsignmentsToday").ToString
                txtShipmentsYesterday.Text = ds.Tables(0).Rows(0)("ShippingConsignmentsYesterday").ToString

                ' Table 1 holds the buy and build order counts, the received counts and the
                ' backlog. Table 2 holds the new sales order counts and the pick lines.
                If CInt(ds.Tables(1).Rows(0)("buyNotPrinted")) = 0 Then
                    txtPurchaseOrdersCountNP.Foreground = Brushes.DarkGreen
                Else
                    txtPurchaseOrdersCountNP.Foreground = Brushes.Red
                End If
                txtPurchaseOrdersCountNP.Text = ds.Tables(1).Rows(0)("buyNotPrinted").ToString
                txtPurchaseOrdersCountP.Text = ds.Tables(1).Rows(0)("buyPrinted").ToString
                txtProductionOrdersNotPrinted.Text = ds.Tables(1).Rows(0)("BuildNotPrinted").ToString
                If CInt(ds.Tables(1).Rows(0)("BuildNotPrinted")) = 0 Then
                    txtProductionOrdersNotPrinted.Foreground = Brushes.DarkGreen
                Else
                    txtProductionOrdersNotPrinted.Foreground = Brushes.Red
                End If
                txtProductionOrders.Text = ds.Tables(1).Rows(0)("BuildPrinted").ToString
                txtPurchaseReceivedToday.Text = ds.Tables(1).Rows(0)("ReceivedToday").ToString
                txtPurchaseReceivedYesterday.Text = ds.Tables(1).Rows(0)("ReceivedYesterday").ToString

                txtNewSalesOrdersToday.Text = ds.Tables(2).Rows(0)("NewSalesOrdersTodayCount").ToString
                txtNewSalesOrdersYesterday.Text = ds.Tables(2).Rows(0)("NewSalesOrdersYesterdayCount").ToString

                txtSalesOrderBackLog.Text = ds.Tables(1).Rows(0)("BackLogGr").ToString
                ' A negative backlog shows the number in red and hides the OK image. Zero or above
                ' hides the number and shows the OK image instead. For example, -3 appears as a
                ' red "-3", while 0 shows only the image.
                If CInt(ds.Tables(1).Rows(0)("BackLogGr")) < 0 Then
                    txtSalesOrderBackLog.ToolTip = "Requirements not met"
                    txtSalesOrderBackLog.Visibility = Windows.Visibility.Visible
                    txtSalesOrderBackLog.Foreground = Brushes.Red
                    imgSalesBackLogOK.Visibility = Windows.Visibility.Collapsed
                Else
                    imgSalesBackLogOK.Visibility = Windows.Visibility.Visible
                    imgSalesBackLogOK.ToolTip = "Requirements OK"
                    txtSalesOrderBackLog.Visibility = Windows.Visibility.Collapsed
                    txtSalesOrderBackLog.Foreground = Brushes.DarkGreen
                End If
                txtCurrentPickLists.Text = ds.Tables(2).Rows(0)("ShippingPickLines").ToString

            End If
        Catch ex As Exception
            ' Abort is used instead of Close in the failure path. The exception is then logged
            ' through ErrorLog.
            DirectCast(icProxy, IChannel).Abort()
            ErrorLog.WriteMsg(Me.Title & ", " & errMsg, ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the cached company logo when the cache returns bytes. Otherwise it loads
    ''' images\default_logo.jpg from the application's directory.
    ''' </summary>
    Private Sub loadLogo()
        Dim errMsg As String = "Error - unable to load logo"
        Try
            Dim DBytes() As Byte = AttributeCache.CompanyLogo
            If DBytes IsNot Nothing Then
                ' Stretch None shows the logo at its own pixel size.
                imgDefImage.Stretch = Media.Stretch.None
                imgDefImage.Source = ImageCache.FromImageBytes(DBytes)
            Else
                ' BeginInit and EndInit bracket the UriSource assignment, so the bitmap loads from
                ' the file path only once the source is set.
                Dim imageSource As New Imaging.BitmapImage()
                imageSource.BeginInit()
                imageSource.UriSource = New Uri(IO.Path.Combine(My.Application.Info.DirectoryPath, "images", "default_logo.jpg"))
                imageSource.EndInit()
                imgDefImage.Stretch = Media.Stretch.None
                imgDefImage.Source = imageSource
                imgDefImage.ToolTip = "Default logo image"
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(Me.Title & ", " & errMsg, ex, True)
        End Try
    End Sub

    Private Sub mnuClose_Click(sender As Object, e As RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub

    Private Sub mnuAdminHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(sender As Object, e As RoutedEventArgs)
        Dim abt As New frmAbout
        abt.Show()
    End Sub

    ''' <summary>
    ''' Fills the status bar with the user name and role name, the company name and the host. An
    ''' account ID of zero or less marks the company as not yet set up.
    ''' </summary>
    Private Sub statBarSettings()
        txtCompanyNameMain.Foreground = Brushes.Gray
        lblStatusUser.Text = "User: " & My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"
        ' A positive account ID shows the account name. Otherwise the underlined dark red "Company
        ' Setup Required" text appears, with the current database in the tooltip. Both branches
        ' start from the gray foreground set above.
        If My.Settings.AccountID > 0 Then
            txtCompanyNameMain.Text = My.Settings.AccountName
            txtCompanyNameMain.ToolTip = "Company database file name: " & settingsDL.CurrentDB
        Else
            txtCompanyNameMain.TextDecorations = TextDecorations.Underline
            txtCompanyNameMain.Foreground = Brushes.DarkRed
            txtCompanyNameMain.Text = "Company Setup Required"
            txtCompanyNameMain.ToolTip = "Database: " & settingsDL.CurrentDB

        End If
        ' ToString is called on both settings, so the line shows the IP address and host name
        ' separated by a space.
        txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString
        imgStatusBarAppType.Stretch = Media.Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18
        imgStatusBarAppType.ToolTip = StringsSrv.AppType
    End Sub

    ''' <summary>
    ''' Reloads the page data in place instead of navigating away and back.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        'added in version 1.1 - enable users to update information without exiting/calling menu again from login/logout page
        Me.KeepAlive = False 'enable window garbage collection
        Me.Cursor = Cursors.Wait
        ' The three caches are flushed before any reload step runs, so everything that follows
        ' runs after the flush.
        AttributeCache.flushAllCaches() 'added ver 1.1
        AttributeCache.flushAppLabels() 'added ver 1.3
        AttributeCache.flushItemImages()
        ' The connection check comes before loading company details. If either step fails, the
        ' cursor goes back to the arrow and the page keeps the values it already shows.
        If Not connectStat() Then
            Me.Cursor = Cursors.Arrow
            Exit Sub
        End If
        If Not loadBse() Then  'added in ver 1.3
            Me.Cursor = Cursors.Arrow
            Exit Sub
        End If
        statBarSettings()
        loadActivitySummary()
        loadLogo()
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Returns False when the service returns no rows or the call throws, and True otherwise. On
    ''' the exception path the cursor is left as Wait, and btnRefresh resets it.
    ''' </summary>
    Private Function connectStat() As Boolean
        'utility function to connect and get version from database to ensure compatibility
        Dim errMsg As String = "Error - Check for server version incompatability"
        Dim icProxy As ICompany = globals1.ChannelFactoryC.CreateChannel
        Try
            Me.Cursor = Cursors.Wait
            Dim dt As New DataTable
            dt = icProxy.Connect.Copy
            DirectCast(icProxy, IChannel).Close()
            Me.Cursor = Cursors.Arrow
            '.copy allows the service channel to close
            If dt.Rows.Count > 0 Then
                Dim serverDB As String = dt.Rows(0)("dbName").ToString
                Dim clntDBname As String = currentDB()
            ElseIf dt.Rows.Count = 0 Then
                MessageBox.Show("Current Database file: " & currentDB() & " not found", Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Return False
            End If
        Catch ex As Exception
            ' Failures are logged, the channel is aborted and the function returns False, which
            ' stops btnRefresh before loadBse.
            DirectCast(icProxy, IChannel).Abort()
            ErrorLog.WriteMsg(Me.Title & ", " & errMsg, ex, False)
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "On Load"

    ''' <summary>
    ''' Passes the company details returned by the service straight to settings.SetUserSettings.
    ''' Returns False on any exception after aborting the channel and logging.
    ''' </summary>
    Private Function loadBse() As Boolean
        ' The form does not have navigation paging
        Dim errMsg As String = "Error - unable to load company details"
        Dim icProxy As ICompany = globals1.ChannelFactoryC.CreateChannel
        Try
            settings.SetUserSettings(icProxy.loadDetails(My.Settings.AccountID, My.Settings.UserID, globals1.m_UserS))
            DirectCast(icProxy, IChannel).Close()
        Catch ex As Exception
            DirectCast(icProxy, IChannel).Abort()
            ErrorLog.WriteMsg(Me.Title & ", " & errMsg, ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Adjusts the menu by role ID. Role 0 returns before any change, and role IDs other than 0, 3
    ''' and 4 leave the layout exactly as the XAML defines it. The function returns True on every
    ''' path.
    ''' </summary>
    Private Function userMgt() As Boolean
        If My.Settings.RoleID = 0 Then
            Return True
        ElseIf My.Settings.RoleID = 4 Then
            stkPanelCompany.Visibility = Windows.Visibility.Collapsed
            stkPanelNewRecords.Visibility = Windows.Visibility.Collapsed
            stkPanelAccounts.Visibility = Windows.Visibility.Collapsed
            stkPanelSales.Visibility = Windows.Visibility.Collapsed
            stkPanelPurchasing.Visibility = Windows.Visibility.Collapsed
            stkPanelReports.Visibility = Windows.Visibility.Collapsed
            stkPanelInventory.Background = Brushes.AliceBlue
            stkPanelShipping.Background = Brushes.White
            stkPanelProduction.Background = Brushes.AliceBlue
            gridSales.Visibility = Windows.Visibility.Collapsed
            gridPurchasing.Visibility = Windows.Visibility.Collapsed
        ElseIf My.Settings.RoleID = 3 Then
            stkPanelCompany.Visibility = Windows.Visibility.Collapsed
            stkPanelAccounts.Visibility = Windows.Visibility.Collapsed
            stkPanelNewRecords.Background = Brushes.AliceBlue
            stkPanelInventory.Background = Brushes.White
            stkPanelPurchasing.Background = Brushes.AliceBlue
            stkPanelSales.Background = Brushes.White
            stkPanelShipping.Background = Brushes.AliceBlue
            stkPanelProduction.Background = Brushes.White
        End If
        Return True
    End Function

#End Region

    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)

    End Sub

#Region "Hyperlink Companies, accounts, items etc"
    ''' <summary>
    ''' Opens the company settings page only when UserPermissions.NavigateCompanyAdministration is
    ''' true. Otherwise the click does nothing. Neither sender nor e is read, so callers may pass
    ''' Nothing.
    ''' </summary>
    Private Sub MouseUp_NavCompanyPage(sender As Object, e As MouseButtonEventArgs)
        'Used As a Mousedown on the Hyperlink Text (uses txtCompanyNameMain.MouseEnter := MouseEnter_HyperLinkUnderline to highlight with underline)
        If UserPermissions.NavigateCompanyAdministration Then
            Dim navService As NavigationService = Navigation.NavigationService.GetNavigationService(Me)
            Dim dataEntry As New CompanySettingsPage
            navService.Navigate(dataEntry)
        End If
    End Sub

    Private Sub lnkCompanyNav_Click(sender As Object, e As RoutedEventArgs)
        ' Reuses the mouse-up handler so the link follows the same permission check.
        MouseUp_NavCompanyPage(sender, Nothing)
    End Sub

    Private Sub lnkInventoryNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New InventoryMainPage)
    End Sub

    Private Sub lnkPlantAssetsNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New PlantAssetsMainPage)
    End Sub

    Private Sub lnkNewRecordsNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New NewRecordsPage)
    End Sub

    Private Sub lnkAccountsNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New ActivitySummaryPage)
    End Sub

    Private Sub lnkSalesNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New SoeMnpPage)
    End Sub

    Private Sub lnkQuotationsNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New SalesQuotationsPage)
    End Sub

    Private Sub lnkSalePricesNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New SoePlMnpPage)
    End Sub

    Private Sub lnkSalesReportsNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New ActivitySummaryPage4)
    End Sub

    Private Sub lnkShippingNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New DispMnpPage)
    End Sub

    Private Sub lnkSettingsNav_Click(sender As Object, e As RoutedEventArgs)
        ' Uses the same permission gate as the company link. Without permission the click is
        ' ignored and no message is shown.
        If UserPermissions.NavigateCompanyAdministration Then
            NavigationService.Navigate(New SettingsPage)
        End If
    End Sub

    Private Sub lnkImportItemsNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New ImportItemsPage)
    End Sub

    Private Sub lnkImportSalePricesNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New SalePriceImportPage)
    End Sub

    Private Sub lnkImportPlantAssetsNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New PlantAssetsImportPage)
    End Sub

    Private Sub lnkStockTakesNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New StockTakePage2)
    End Sub

    Private Sub lnkAssembliesNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New InventoryAssyIndexPage)
    End Sub

    Private Sub lnkReceivingNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New InventoryReceivingPage)
    End Sub

    Private Sub lnkStockValuationNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New StockValuationPage)
    End Sub

    Private Sub lnkCostCodesNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New CostCodesPage)
    End Sub

    Private Sub lnkNewQuotationNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New QuotePage)
    End Sub

    ''' <summary>
    ''' Pick lists open the sales orders page with the argument 0, not a dedicated pick list page.
    ''' </summary>
    Private Sub lnkPickListsNav_Click(sender As Object, e As RoutedEventArgs)
        ' A pick list is made for a sales order chosen on this page.
        NavigationService.Navigate(New SalesOrdersPage(0))
    End Sub

    Private Sub lnkStockOrdersNav_Click(sender As Object, e As RoutedEventArgs)
        ' Both production pages are constructed with an empty string as their first argument.
        NavigationService.Navigate(New ProductionOrderPage("", 0))
    End Sub

    Private Sub lnkOrderStatusNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New ProdOrderStatPage(""))
    End Sub

    Private Sub lnkSalesChartsNav_Click(sender As Object, e As RoutedEventArgs)
        ' The trend chart page is opened for the Sales main category.
        NavigationService.Navigate(New TrendChartPage(ReportEnums.ChartMainCategories.Sales))
    End Sub

    Private Sub lnkJournalsToPostNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New AccGlPostPage)
    End Sub

    Private Sub lnkGeneralJournalNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New GeneralJournalPage)
    End Sub

    Private Sub lnkAccountComparisonNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New AccountComparisonPage)
    End Sub

    Private Sub lnkAccountDefaultsNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New AccountDefaultsPage)
    End Sub

    Private Sub lnkAccountAttributesNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New AccountAttributesPage)
    End Sub

    Private Sub lnkTaxNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New TaxLocationPage)
    End Sub

    Private Sub lnkVatReturnNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New VatReturnPage)
    End Sub

    Private Sub lnkCurrenciesNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New ForeignAgeingLossGainPage)
    End Sub

    Private Sub lnkAgeingSLNav_Click(sender As Object, e As RoutedEventArgs)
        ' The two ageing links open the same page type and differ only in the string passed, "SL"
        ' or "PL".
        NavigationService.Navigate(New AgeingInvoicesPage("SL"))
    End Sub

    Private Sub lnkAgeingPLNav_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New AgeingInvoicesPage("PL"))
    End Sub

    ''' <summary>
    ''' Underlines the text block under the mouse. e.Source is cast with DirectCast, so this handler
    ''' must only be attached to TextBlock elements, or it throws InvalidCastException.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim gotHere As TextBlock = DirectCast(e.Source, TextBlock)
        gotHere.TextDecorations = TextDecorations.Underline
    End Sub

    ''' <summary>
    ''' Clears the underline set on mouse enter. It carries the same TextBlock-only requirement on
    ''' e.Source.
    ''' </summary>
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim gotHere As TextBlock = DirectCast(e.Source, TextBlock)
        gotHere.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Navigates on mouse up with no permission check, unlike the company link.
    ''' </summary>
    Private Sub MouseUp_NavProduction(sender As Object, e As MouseButtonEventArgs)
        NavigationService.Navigate(New ProductionPage)
    End Sub

#End Region

End Class
