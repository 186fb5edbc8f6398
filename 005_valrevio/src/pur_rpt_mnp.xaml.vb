' A WPF page that serves as the purchasing report menu. It fills a status bar, shows week-to-date
' and month-to-date deliveries for a chosen date beside the same figures a year earlier, and
' offers links that navigate to report pages. The flag lf links Page_Loaded to the date-change
' handler, so the summary reloads on later date picks. Close and OK return through navigation
' history, or open the dashboard when there is none. Printing takes grid1 out of mainGrid for the
' print visual and then puts it back in the same cell.
Imports System.Data.SqlClient
Imports System.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Navigation

Imports Obmevel.PDF

Imports gartara
Imports pelrirex
Imports mireto
Imports cs_functions


Partial Public Class PurchasingReportMenuPage
    Inherits System.Windows.Controls.Page


    ''' <summary>
    ''' Stays 0 (the Integer default) until the first Page_Loaded finishes, so
    ''' DatePickerTransaction_SelectedDateChanged does nothing while the page is still being set up.
    ''' </summary>
    Private lf As Integer
    Private lp As Integer
    Private pc As Integer

    Private fromDatePrev As Date = Now
    Private tillDatePrev As Date = Now



    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        statBarSettings()
        ' On the first load, setting the date here raises SelectedDateChanged while lf is still 0.
        ' The handler returns early, so the call below does the only summary load.
        DatePickerTransaction.SelectedDate = Now.ToString(settings.getDisplayDateformat)

        txtActivitySummary.Text = "Activity Summary "
        loadActivitySummary()

        ' From here on, each date the user picks reloads the summary.
        lf = 1
    End Sub


    Private Sub statBarSettings()
        lblStatusUser.Text = "User: " + My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)

        lblStatusUser.ToolTip = "Current User"


        txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString

        imgStatusBarAppType.Stretch = Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18


        imgStatusBarAppType.ToolTip = StringsSrv.AppType()
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs)
        System.Windows.Application.Current.Shutdown()
    End Sub

    Private Sub mnuAdminHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()

    End Sub

    Private Sub mnuAdminAbout_Click(sender As Object, e As RoutedEventArgs)
        Dim frmA As New frmAbout
        frmA.Show()

    End Sub

    Private Sub mnuClose_Click(sender As Object, e As RoutedEventArgs)
        ' GoBack throws when the journal has no back entry, for example when this page was the
        ' first one shown. In that case a new DashboardPage is opened instead.
        If Not Me.NavigationService.CanGoBack Then
            Dim dashboardPage As New DashboardPage
            Dim m_NavigationService As NavigationService = NavigationService.GetNavigationService(Me)
            m_NavigationService.Navigate(dashboardPage)
        Else
            Me.NavigationService.GoBack()
        End If

    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()

        Dim frmH As New ManualWindow(UserManual.PurchasingIndex, WindowTitle)
        frmH.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        frmH.Show()

    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If Not Me.NavigationService.CanGoBack Then
            Dim dashboardPage As New DashboardPage
            Dim m_NavigationService As NavigationService = NavigationService.GetNavigationService(Me)
            m_NavigationService.Navigate(dashboardPage)
        Else
            Me.NavigationService.GoBack()
        End If
    End Sub
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)

        Dim pdia As New PrintDialog


        If pdia.ShowDialog = True Then

            ' A margin of 40 device-independent units on each side. A printable width of 816 gives
            ' a content width of 816 - 80 = 736.
            Dim vscale = 40

            Dim sz = New Size(pdia.PrintableAreaWidth - vscale * 2, pdia.PrintableAreaHeight - vscale * 2)


            Try
                pdia.PrintVisual(PrintWPFFunctions.getPrintGridVisual(Title, mainGrid, grid1, vscale, sz), Title)

                ' After printing, grid1 sits inside a temporary Grid. That grid is emptied to
                ' detach grid1, because an element can have only one parent and the Add below
                ' would fail otherwise.
                Dim pGrid = CType(grid1.Parent, Grid)
                pGrid.Children.Clear()
                pGrid.ColumnDefinitions.Clear()
                pGrid.RowDefinitions.Clear()

                ' Restores grid1 to row 2, column 1, spanning two columns, which are the same
                ' values the error path passes to returnPrintGrid.
                Grid.SetRow(grid1, 2)
                Grid.SetColumn(grid1, 1)
                Grid.SetColumnSpan(grid1, 2)

                mainGrid.Children.Add(grid1)


            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
                ' If printing fails, the helper puts grid1 back into mainGrid in the same cell, so
                ' the page keeps its table.
                PrintWPFFunctions.returnPrintGrid(mainGrid, grid1, 2, 1, 2)
            End Try



        End If
    End Sub



    Private Sub MouseUp_NavCompanyPage(sender As Object, e As MouseButtonEventArgs)
        ' Without the company administration permission, the click is ignored.
        If Not UserPermissions.NavigateCompanyAdministration Then
            Exit Sub
        End If

        Dim m_NavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim companyPage As New CompanySettingsPage
        m_NavigationService.Navigate(companyPage)

    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        ' The assignment expects the event source to be a TextBlock. These handlers only suit
        ' TextBlock links.
        Dim tBlock As TextBlock = e.Source
        tBlock.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim tBlock As TextBlock = e.Source
        tBlock.TextDecorations = Nothing
    End Sub

    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Ignores the change raised during the first Page_Loaded (see lf).
        If lf = 0 Then Exit Sub
        loadActivitySummary()
    End Sub


    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)


    End Sub

    Private Sub hyDocumentsRptDeliveries_Click(sender As Object, e As RoutedEventArgs)
        Dim m_NavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim reportPage As New ReportPage(ReportEnums.ReportKind.purchases, 0, "")
        m_NavigationService.Navigate(reportPage)
    End Sub

    Private Sub hyDocumentsRptDeliveriesLocations_Click(sender As Object, e As RoutedEventArgs)
        Dim m_NavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim comboPage As New ReportComboPage(ReportEnums.RptCombo3.purchases, 0)
        m_NavigationService.Navigate(comboPage)
    End Sub

    Private Sub hyDocumentsRptReturns_Click(sender As Object, e As RoutedEventArgs)
        Dim m_NavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim reportPage As New ReportPage(ReportEnums.ReportKind.purchasesReturns, 0, "")
        m_NavigationService.Navigate(reportPage)
    End Sub

    ''' <summary>
    ''' The deliveries of the week and month to date on the chosen day and on the same day a year
    ''' before (su_act_sum's DeliveriesWeek and DeliveriesMonth).
    ''' </summary>
    Private Sub loadActivitySummary()
        ' showWeekMonthYears is given a lambda so it can run SupplierActivitySummary with its own
        ' op and gl arguments. This page fixes the rest of the arguments: 0, "cumulative", the
        ' current user id and m_UserS. The results go to the four text blocks for this year's and
        ' last year's week and month.
        ActivitySummaryPage3.showWeekMonthYears(Me, DatePickerTransaction, Function(op, gl) op.SupplierActivitySummary(gl, 0, "cumulative", My.Settings.UserID, m_UserS), "Deliveries",
                                                txtReceivedWeekThisYear, txtReceivedMonthThisYear, txtReceivedWeekPrevYear, txtReceivedMonthPrevYear)
    End Sub

    Private Sub hyItemRptDeliveriesChart_Click(sender As Object, e As RoutedEventArgs)
        Dim m_NavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pricesPage As New ItemSalePricesPage("", "purchasing")
        m_NavigationService.Navigate(pricesPage)

    End Sub

End Class
