' A WPF page that shows counts of inventory items, stock locations, customer and supplier records,
' purchase prices and customer contracts, fetched from a service channel when the page loads and
' again on refresh. The counts arrive as a DataSet: its first table holds inventory and location
' counts and its second holds ledger counts, each read from row zero. The other handlers send
' menu, button, hyperlink and mouse clicks to other pages through the navigation service, open
' help or about windows, or shut the application down. Loading also fills the status bar with
' user, role, host and an application-type image.
Imports System.Windows.Controls.Primitives
Imports gartara

Public Class NewRecordsPage

    Dim lf As Integer
    ''' <summary>
    ''' The status bar is filled before the service call, so user and host details still show when
    ''' the count request fails and is only logged.
    ''' </summary>
    Private Sub NewRecordsPage_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        statBarSettings()
        getRecordsCount()
 
    End Sub
    ''' <summary>
    ''' Opens a channel, asks ItemCount for both result tables, closes the channel, then writes
    ''' eight labels. Any exception, including a reply with a missing table, row or column, goes to
    ''' the catch block. That block restores the cursor, aborts the channel and logs the error, and
    ''' the labels keep their previous text.
    ''' </summary>
    Private Sub getRecordsCount()
        Dim objClient As IOperations = Nothing
        Try
         
            Me.Cursor = System.Windows.Input.Cursors.Wait
            Dim ds As DataSet
            Dim idates As serviceDataContracts.glData
            ' Both ends of the date range are set to the same moment and are passed to the service
            ' unchanged.
            idates = New serviceDataContracts.glData() With {.fromDate = Now, .tillDate = Now}
            ' This empty DataSet is replaced by the service reply two steps later.
            ds = New DataSet
            objClient = ChannelFactoryOp.CreateChannel

            ds = objClient.ItemCount(idates, 1, My.Settings.UserID, m_UserS)
            CType(objClient, System.ServiceModel.Channels.IChannel).Close()

            ' Table 0, row 0 carries InvCount, LocCountInv, LocCountQA and LocCountVMI. If that
            ' table has no rows, this line throws and nothing below it runs.
            Me.txtBk_InvRecords.Text = "Inventory Items: " & ds.Tables(0).Rows(0).Item("InvCount").ToString
            Me.txtBk_LocCount_Inv.Text = "Stock Locations (INV): " & ds.Tables(0).Rows(0).Item("LocCountInv").ToString
            Me.txtBk_LocCount_QA.Text = "Stock Locations (QA): " & ds.Tables(0).Rows(0).Item("LocCountQA").ToString
            Me.txtBk_LocCount_VMI.Text = "Stock Locations (EXT): " & ds.Tables(0).Rows(0).Item("LocCountVMI").ToString
            ' Table 1, row 0 carries the customer, supplier, purchase price and contract counts.
            Me.txtSLCount.Text = "Customer Records: " & ds.Tables(1).Rows(0).Item("slCount").ToString
            Me.txtPLCount.Text = "Supplier Records: " & ds.Tables(1).Rows(0).Item("plCount").ToString
            Me.txtPLPriceCount.Text = "Purchase Prices: " & ds.Tables(1).Rows(0).Item("plPricesCount").ToString
            Me.txtSLPriceCount.Text = "Customer Contracts: " & ds.Tables(1).Rows(0).Item("slContracts").ToString

            ' The wait cursor set at the start is reset here on success and in the catch block on
            ' failure.
            Me.Cursor = System.Windows.Input.Cursors.Arrow

        Catch ex As Exception
            Me.Cursor = System.Windows.Input.Cursors.Arrow
            ' objClient is still Nothing when CreateChannel itself threw, so the channel is
            ' aborted only if one was created.
            If objClient IsNot Nothing Then CType(objClient, System.ServiceModel.Channels.IChannel).Abort()
            ' The page title starts the message, so the log shows which page made the failed
            ' request.
            Dim strMessage As String = Me.Title & "   Error - unable to get records count "
            ErrorLog.WriteMsg(strMessage, ex, False)
        End Try
       
    End Sub


    ''' <summary>
    ''' Reads user, role, IP address and host name from the application settings. The role name
    ''' comes from UserRolesCache using the stored RoleID.
    ''' </summary>
    Private Sub statBarSettings()
        Me.lblStatusUser.Text = "User: " & My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)
        Me.lblStatusUser.ToolTip = "Current User"
        Me.txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString
        Me.imgStatusBarAppType.Stretch = System.Windows.Media.Stretch.None
        Me.imgStatusBarAppType.Source = ImageCache.ServerImage18
        Me.imgStatusBarAppType.ToolTip = pelrirex.StringsSrv.AppType
    End Sub

    ''' <summary>
    ''' Returns to the previous journal entry when there is one. Otherwise it opens a new
    ''' DashboardPage. btnOK_Click does the same.
    ''' </summary>
    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Me.NavigationService.Navigate(New DashboardPage)
        End If
    End Sub

    ''' <summary>
    ''' Shuts down the whole application, not just this page.
    ''' </summary>
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        System.Windows.Application.Current.Shutdown()
    End Sub
    Private Sub mnuAdminHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim m_frmAbout As New frmAbout
        m_frmAbout.Show()
    End Sub


    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    ''' <summary>
    ''' Opens the manual at the index for this page, titled with this page's window title. The
    ''' window is shown without blocking and centred on the screen.
    ''' </summary>
    Private Sub getHelpFile()
        Dim myW As New ManualWindow(UserManual.NewRecordsIndex, Me.WindowTitle)
        myW.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        myW.Show()
    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Me.NavigationService.Navigate(New DashboardPage)
        End If
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' With KeepAlive off, navigation does not keep this instance, so a later return builds a
        ' new page and Loaded fetches the counts again.
        Me.KeepAlive = False
        getRecordsCount()
    End Sub

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub


    Private Sub Click_Nav_ImportLocations(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.NavigationService.Navigate(New ImportItemLocationsPage(1))
        ' Only this handler marks the routed event handled, which stops it from travelling further
        ' up the element tree.
        e.Handled = True
    End Sub
    Private Sub Click_Nav_ImportItems(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.NavigationService.Navigate(New ImportItemsPage)
    End Sub
    Private Sub Click_Nav_ImportSalePrices(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.NavigationService.Navigate(New SalePriceImportPage)
    End Sub
    Private Sub HyperLinkCredit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.NavigationService.Navigate(New StockBatchPage("Credit", ""))
    End Sub

    Private Sub Nav_ExternalAccountsImport_SL(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.NavigationService.Navigate(New ImportAccountsPage("SL"))
    End Sub
    Private Sub Nav_ExternalAccountsImport_PL(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.NavigationService.Navigate(New ImportAccountsPage("PL"))
    End Sub

    ''' <summary>
    ''' Each batch-maintenance link passes its own integer mode: 1 to 6, then 8 for categories.
    ''' </summary>
    Private Sub HyperLinkReOrderLevels_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.NavigationService.Navigate(New BatchItemMaintenancePage(1))
    End Sub
    Private Sub HyperLinkDimensions_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.NavigationService.Navigate(New BatchItemMaintenancePage(2))
    End Sub
    Private Sub HyperLinkWeights_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.NavigationService.Navigate(New BatchItemMaintenancePage(3))
    End Sub
    Private Sub HyperLinkColours_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.NavigationService.Navigate(New BatchItemMaintenancePage(4))
    End Sub
    Private Sub HyperLinkSize_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.NavigationService.Navigate(New BatchItemMaintenancePage(5))
    End Sub
    Private Sub HyperLinkBrand_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.NavigationService.Navigate(New BatchItemMaintenancePage(6))
    End Sub
    Private Sub HyperLinkCategory_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.NavigationService.Navigate(New BatchItemMaintenancePage(8))
    End Sub

    ''' <summary>
    ''' These three mouse handlers open reports of records added per day for items, customers and
    ''' suppliers.
    ''' </summary>
    Private Sub Click_ItemrecordsCreated(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Me.NavigationService.Navigate(New ReportPage(ReportEnums.ReportKind.ItemsCreatedDaily, 0, ""))
    End Sub
    Private Sub Click_CustomerrecordsCreated(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Me.NavigationService.Navigate(New SalesReportPage2(SalesReportPage2.CustomerReports.DailyCustomersAdded))
    End Sub
    Private Sub Click_SupplierrecordsCreated(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Me.NavigationService.Navigate(New PurchaseReportPage(SupplierReports.DailySuppliersAdded))
    End Sub
End Class
