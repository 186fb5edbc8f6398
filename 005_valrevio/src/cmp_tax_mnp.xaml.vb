' Shows tax locations with their tax codes in a tree and gives links to related tax pages. When
' the page loads, it fills the status bar and then asks the company service for a DataSet whose
' first table holds locations and whose second holds codes. It links the two tables through
' LocationCodeID and binds the tree to the locations view. The remaining handlers either leave the
' page, open help or about windows, or print the grid. Option Compare Text makes string
' comparisons in this file case-insensitive.
Option Compare Text
Imports pelrirex
Imports gartara
Imports System.Net.NetworkInformation
Imports System.Data.SqlClient
Imports System.Windows.Media.Animation
Imports System.Runtime.ExceptionServices
Partial Public Class TaxLocationPage

    Dim dtTaxcode As New DataTable

    Private lp As Integer
    Private pc As Integer
    Private lf As Integer

    ''' <summary>
    ''' Replaced as a whole by each service call, so the tree always reflects the last successful
    ''' load.
    ''' </summary>
    Dim dsTreeView As New DataSet
    ''' <summary>
    ''' The status bar is filled first, so it is still set when the data load fails and only logs an
    ''' error.
    ''' </summary>
    Private Sub Page_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        statBarSettings()
        loadpage()
    End Sub
    Private Sub statBarSettings()

        ' The role ID is turned into a display name through the role cache, for example "User:
        ' name - roleName".
        lblStatusUser.Text = "User: " & My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"
        txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString

        imgStatusBarAppType.Stretch = Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18
        imgStatusBarAppType.ToolTip = StringsSrv.AppType()


    End Sub
    Private Sub mnuClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        ' Goes back when there is page history; otherwise it opens the dashboard, so Close always
        ' leaves this page.
        If NavigationService.CanGoBack = True Then
            NavigationService.GoBack()
        Else
            'Perform the default for this page's back button

            NavigationService.GetNavigationService(Me).Navigate(New DashboardPage)
        End If
    End Sub

    Private Sub mnuExit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Application.Current.Shutdown()
    End Sub

    Private Sub mnuAdminHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Dim aboutForm As New frmAbout
        aboutForm.Show()

    End Sub

    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim frm As New ManualWindow(UserManual.TaxAdministrationIndex, WindowTitle)

        frm.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen

        frm.Show()


    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If NavigationService.CanGoBack = True Then
            NavigationService.GoBack()
        Else
            'Perform the default for this page's back button

            NavigationService.GetNavigationService(Me).Navigate(New DashboardPage)
        End If
    End Sub

    Private Sub btnPrintDatatable_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Dim pd As New PrintDialog
        Dim mWidth As Decimal

        ' Nothing is measured or printed unless the user confirms the print dialog.
        If pd.ShowDialog = True Then
            mWidth = grid1.ActualWidth
            Dim mBorderThickness As Integer = 40

            ' A 40-unit margin is removed from each side, so a printable width of 816 leaves 736
            ' usable.
            Dim usablePage = New Size(pd.PrintableAreaWidth - mBorderThickness * 2, pd.PrintableAreaHeight - mBorderThickness * 2)

            Try

                ' Printing moves grid1 into a temporary parent. Afterwards that parent is emptied
                ' and grid1 goes back into mainGrid at row 2, column 1, spanning two columns, at
                ' the width saved before printing.
                pd.PrintVisual(PrintWPFFunctions.getPrintGridVisual(Me.Title, mainGrid, grid1, mBorderThickness, usablePage), Me.Title)
                Dim p As Grid = DirectCast(grid1.Parent, Grid)
                p.Children.Clear()

                p.ColumnDefinitions.Clear()
                p.RowDefinitions.Clear()

                Grid.SetRow(grid1, 2)
                Grid.SetColumn(grid1, 1)
                Grid.SetColumnSpan(grid1, 2)
                mainGrid.Children.Add(grid1)
                grid1.Width = Convert.ToDouble(mWidth)
                grid1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            Catch ex As Exception
                ' On failure, grid1 is restored to the same row, column and span as the success
                ' path, so the page layout survives.
                PrintWPFFunctions.returnPrintGrid(mainGrid, grid1, 2, 1, 2)
                ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
                Exit Sub
            End Try
        End If
    End Sub
    Private Sub loadpage()

        loadTaxLocation()

    End Sub

    Private Sub loadTaxLocation()
        Dim client As ICompany = Nothing
        Try

            client = ChannelFactoryC.CreateChannel

            ' The result must contain at least two tables, because tables 0 and 1 are renamed
            ' below.
            dsTreeView = client.loadTaxLocationsCodes("loc_treeview", 0, My.Settings.UserID, m_UserS)

            ' The channel is closed as soon as the data arrives, before the DataSet is processed.
            CType(client, System.ServiceModel.IClientChannel).Close()


            dsTreeView.Tables(0).TableName = "Locations"
            dsTreeView.Tables(1).TableName = "Codes"

            ' By default the relation adds constraints, so Add throws if location IDs repeat or if
            ' a code refers to a missing location. The catch then logs the error and the tree
            ' stays unbound.
            Dim relLocCode As New DataRelation("LocationCode", dsTreeView.Tables("Locations").Columns("LocationCodeID"), dsTreeView.Tables("Codes").Columns("LocationCodeID"))
            dsTreeView.Relations.Add(relLocCode)

            tvTax.ItemsSource = dsTreeView.Tables("Locations").DefaultView
        Catch ex As Exception
            ' Abort is used instead of Close because the channel may be faulted after an
            ' exception.
            If client IsNot Nothing Then CType(client, System.ServiceModel.IClientChannel).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Tax Tree"), ex, False)
            Exit Sub
        End Try
    End Sub

    Private Sub hyper_TaxLocationsIndexPage(sender As System.Object, e As System.Windows.RoutedEventArgs)

        NavigationService.GetNavigationService(Me).Navigate(New RptNoDatesPage(ReportEnums.RptNoDates.TaxLocations, "", 0))

    End Sub

    Private Sub hyper_TaxLocationsPurchaseInvoiceTaxPage(sender As System.Object, e As System.Windows.RoutedEventArgs)

        ' The purchase invoice link opens the shared invoice tax page with "PL", and the sales
        ' link below opens it with "SL".
        NavigationService.GetNavigationService(Me).Navigate(New TaxInvoiceTaxPage("PL"))

    End Sub

    Private Sub hyper_TaxLocationsSalesInvoiceTaxPage(sender As System.Object, e As System.Windows.RoutedEventArgs)

        NavigationService.GetNavigationService(Me).Navigate(New TaxInvoiceTaxPage("SL"))

    End Sub

    Private Sub Page_UnLoaded(sender As System.Object, e As System.Windows.RoutedEventArgs)


    End Sub

End Class
