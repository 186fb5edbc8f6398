' Shows each role and its permissions in a tree, with a status bar, navigation, help and printing
' around it. On load the page fills the status bar and then asks the company service for a DataSet
' with two tables. It names those tables, links them by RoleID and binds the role rows to the
' tree. Printing moves grid1 into a print visual and then puts it back in mainGrid.
Option Compare Text
Imports System.ServiceModel
Imports gartara.ReportEnums
Imports gartara.Enum2
Imports System.Windows.Controls.Primitives
Imports mireto.Constants
Imports gartara.StructLib

Partial Public Class RolePermissionsPage
    Dim lp, pc, lf As Integer
    ''' <summary>
    ''' Replaced by the DataSet the service returns on each call to loadRolePermissions.
    ''' </summary>
    Dim dsTreeView As New DataSet

    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The status bar is filled before the service call, so it still shows when loading fails
        ' and the error is only logged.
        statBarSettings()
        loadpage()
    End Sub

    Private Sub statBarSettings()
        '-- SET STATUS BAR SETTINGS --
        lblStatusUser.Text = "User: " & My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"
        txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString
        imgStatusBarAppType.Stretch = Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18()
        imgStatusBarAppType.ToolTip = pelrirex.StringsSrv.AppType()

    End Sub

    Private Sub mnuClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' If there is navigation history the page goes back; otherwise it opens the dashboard, so
        ' Close always leaves this page.
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            NavigationService.GetNavigationService(Me).Navigate(New valrevio.DashboardPage())
        End If
    End Sub

    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub

    Private Sub mnuAdminHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim frm As New frmAbout
        frm.Show()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        ' The help window is modeless, so the page stays usable while it is open.
        Dim mainHelp As Window = New ManualWindow(UserManual.CompanyIndex, WindowTitle)
        mainHelp.WindowStartupLocation = WindowStartupLocation.CenterScreen
        mainHelp.Show()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Same exit rule as mnuClose_Click.
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            NavigationService.GetNavigationService(Me).Navigate(New valrevio.DashboardPage())
        End If
    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        ' A print dialog box appears when this button is clicked.
        ' You can print the Datatable to the printer/file of your choice. 

        Dim pdi As New PrintDialog
        Dim dW As Decimal
        ' GetValueOrDefault turns a null dialog result into False, so cancelling or closing the
        ' dialog skips printing.
        If pdi.ShowDialog().GetValueOrDefault() = True Then
            '--IF user did not cancel--
            ' Set the border to 40 pixels.
            dW = CDec(grid1.ActualWidth)
            Dim bs As Integer = 40
            ' Create a Size to pass to our fixed document pagination component.
            Dim pagesize As New Size(pdi.PrintableAreaWidth - bs * 2, pdi.PrintableAreaHeight - bs * 2)

            Try
                pdi.PrintVisual(PrintWPFFunctions.getPrintGridVisual(Me.Title, mainGrid, grid1, bs, pagesize), Me.Title)

                ' This expects getPrintGridVisual to have left grid1 inside a host Grid. The host
                ' is emptied and grid1 goes back to mainGrid at row 2, column 1, span 2, with the
                ' width saved in dW before printing.
                Dim hostparent As Grid = CType(grid1.Parent, Grid)
                hostparent.Children.Clear()
                hostparent.ColumnDefinitions.Clear() : hostparent.RowDefinitions.Clear()
                Grid.SetRow(grid1, 2) : Grid.SetColumn(grid1, 1) : Grid.SetColumnSpan(grid1, 2)
                mainGrid.Children.Add(grid1)

                grid1.Width = Convert.ToDouble(dW)
                grid1.HorizontalAlignment = HorizontalAlignment.Left
            Catch ex As Exception
                ' On any failure grid1 is put back in the same cell so the page layout survives,
                ' and the error is logged.
                PrintWPFFunctions.returnPrintGrid(mainGrid, grid1, 2, 1, 2)
                ErrorLog.WriteMsg(pelrirex.StringsE.UnableToPrint(Me.Title), ex, False)
            End Try

        End If

    End Sub


    ''' <summary>
    ''' Opens the no-dates report page for the current users report, passing an empty string and 0.
    ''' </summary>
    Private Sub hyper_CurrentUsersIndexPage(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        'CurrentUsersIndexPage
        NavigationService.GetNavigationService(Me).Navigate(New valrevio.RptNoDatesPage(RptNoDates.CurrentUsersIndexPage, "", 0))
    End Sub

    Private Sub loadpage()
        '-- LOAD PERMISSIONS --
        loadRolePermissions()
    End Sub

    Private Sub loadRolePermissions()
        Try
            Dim ch As ChannelFactory(Of gartara.ICompany) = globals1.ChannelFactoryC
            Dim RF As gartara.ICompany = ch.CreateChannel()
            ' On failure the channel is aborted rather than closed, and the rethrow lets the outer
            ' Catch log the error.
            Try
                dsTreeView = RF.loadRolesPermissions("role_treeview", 0, My.Settings.UserID, globals1.m_UserS)
                CType(RF, ICommunicationObject).Close()
            Catch
                CType(RF, ICommunicationObject).Abort()
                Throw
            End Try
            ' The tables are renamed so the relation and the binding can refer to them by name.
            ' The service must return at least two tables, each with a RoleID column. If it does
            ' not, the error is logged and the tree stays unbound.
            dsTreeView.Tables(0).TableName = "RoleName"
            dsTreeView.Tables(1).TableName = "Permission"
            '--Create relation between two tables
            Dim dr As New DataRelation("RolePermission", dsTreeView.Tables("RoleName").Columns("RoleID"), _
                                dsTreeView.Tables("Permission").Columns("RoleID"))

            ' The relation links each role row to the Permission rows that share its RoleID.
            dsTreeView.Relations.Add(dr)

            ' The tree binds to the role table's DefaultView.
            tvTax.ItemsSource = dsTreeView.Tables("RoleName").DefaultView

        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub


    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    End Sub


End Class
