' Shows a sales activity summary for a picked date, with status bar details, printing, help, and
' links that open report pages. Page_Loaded fills the status bar, sets the date picker to today
' and loads the summary; it sets lf to 1 only at the end, so the date-change handler skips the
' load that setting the date would trigger. loadActivitySummary gets this year's and last year's
' data through a sales channel and writes four currency fields. The close and OK actions go back
' in the journal, or open the dashboard when there is no history.
Imports gartara
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.ComponentModel
Imports System.Collections.Generic
Imports pelrirex
Imports System.Runtime.CompilerServices


Partial Public Class ActivitySummaryPage4

#Region "Variables"

    ''' <summary>
    ''' Stays 0 until Page_Loaded has finished; DatePickerTransaction_SelectedDateChanged returns
    ''' early while it is 0, so setting the date during loading does not run a second load.
    ''' </summary>
    Private lf As Integer
    Private lp As Integer
    Private pc As Integer
    Private fromDatePrev As Date = Now
    Private tillDatePrev As Date = Now
#End Region

#Region "Page"

    Sub New()

        ' Dies ist für den Designer erforderlich.
        InitializeComponent()


    End Sub

    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        statBarSettings()


        ' Formatting now with the display date format and parsing it back with CDate drops any
        ' part of the current time that the format does not show.
        DatePickerTransaction.SelectedDate = CDate(Now.ToString(settings.getDisplayDateformat))

        txtActivitySummary.Text = "Activity Summary "

        ' Called directly because the date-change handler is still suppressed at this point.
        loadActivitySummary()


        ' From here on, each date the user picks reloads the summary through the date-change
        ' handler.
        lf = 1

    End Sub

    Private Sub statBarSettings()
        lblStatusUser.Text = "User: " & My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"

        txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString

        imgStatusBarAppType.Stretch = Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18
        imgStatusBarAppType.ToolTip = StringsSrv.AppType

    End Sub

#End Region

#Region "General"

    Private Sub mnuClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim nMenuPage As New valrevio.DashboardPage
            NavigationService.GetNavigationService(Me).Navigate(nMenuPage)
        End If
    End Sub

    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Ends the whole application, not just this page.
        Application.Current.Shutdown()
    End Sub

    Private Sub mnuAdminHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim abt As New valrevio.frmAbout
        abt.Show()

    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    ''' <summary>
    ''' Opens the manual at the sales index in a modeless window, titled with this page's window
    ''' title; each call opens a new window.
    ''' </summary>
    Private Sub getHelpFile()

        Dim dsp As New ManualWindow(UserManual.SalesIndex, Me.WindowTitle)
        dsp.WindowStartupLocation = WindowStartupLocation.CenterScreen
        dsp.Show()

    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim nMenuPage As New valrevio.DashboardPage
            NavigationService.GetNavigationService(Me).Navigate(nMenuPage)
        End If
    End Sub

    ''' <summary>
    ''' Prints grid1 inside margins of 40 on each side; if the dialog is cancelled or closed,
    ''' GetValueOrDefault gives False and nothing is printed.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim pd As New PrintDialog
        If pd.ShowDialog().GetValueOrDefault() Then

            Dim margin As Integer = 40
            ' Subtracts both margins, e.g. a printable width of 816 gives a content width of 816 -
            ' 80 = 736.
            Dim sz As New System.Windows.Size(pd.PrintableAreaWidth - margin * 2, pd.PrintableAreaHeight - margin * 2)

            Try
                Dim sGrid As Grid = PrintWPFFunctions.getPrintGridVisual(Me.Title, mainGrid, grid1, margin, sz)
                pd.PrintVisual(sGrid, Me.Title)

                ' After getPrintGridVisual, grid1 sits in the print grid, so this is the print
                ' grid rather than mainGrid.
                Dim grdParent As Grid = grid1.Parent


                'Clean up from the preview - have to do it this way as the actual grid could not be used as visiual brush
                'trashes everything inside of it, the grid has to be contructed again as it has been here.
                grdParent.Children.Clear()
                ' Clearing the children detaches grid1 first; WPF will not add an element that
                ' still has a parent, so mainGrid.Children.Add would fail without it.
                grdParent.ColumnDefinitions.Clear()
                grdParent.RowDefinitions.Clear()

                'Re-insert the grid into the main layout
                Grid.SetRow(grid1, 2)
                Grid.SetColumn(grid1, 1)
                Grid.SetColumnSpan(grid1, 2)

                mainGrid.Children.Add(grid1)

            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
                ' On failure the grid is put back at the same row 2, column 1, column span 2 used
                ' in the success path.
                PrintWPFFunctions.returnPrintGrid(mainGrid, grid1, 2, 1, 2)
            End Try

        Else
            Exit Sub
        End If

    End Sub

#End Region

#Region "MouseClick"

    Private Sub MouseUp_NavCompanyPage(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        ' Without the permission the click does nothing and shows no message.
        If Not UserPermissions.NavigateCompanyAdministration() Then
            Exit Sub
        End If

        Dim srp As New valrevio.CompanySettingsPage()
        NavigationService.GetNavigationService(Me).Navigate(srp)

    End Sub

#End Region

#Region "Activity Summary"

    Private Sub MouseEnter_HyperLinkUnderline(sender As System.Object, e As System.Windows.Input.MouseEventArgs)
        ' Works only for handlers on TextBlock elements; any other event source makes DirectCast
        ' throw.
        Dim senderLinkLabel As TextBlock = DirectCast(e.Source, TextBlock)
        senderLinkLabel.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As System.Object, e As System.Windows.Input.MouseEventArgs)
        Dim senderLinkLabel As TextBlock = DirectCast(e.Source, TextBlock)
        senderLinkLabel.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Sales invoiced in the week and the month to the picked date, this year and the year before
    ''' (cu_act_sum through activitySummaryMainPage, all customers).
    ''' </summary>
    Private Function loadActivitySummary() As Boolean
        ' With no date picked it returns False and the four fields keep their earlier text.
        If Not DatePickerTransaction.SelectedDate.HasValue Then Return False
        Dim s As ISales = ChannelFactoryS.CreateChannel
        ' Passes the picked date, the channel and a lambda that calls activitySummaryMainPage with
        ' 0, the current user ID and m_UserS; the loop reads element 0 as this year and element 1
        ' as last year.
        Dim y() As DataSet = settings.YearOnYear(Title, DatePickerTransaction.SelectedDate.Value, s, Function(gl) s.activitySummaryMainPage(gl, 0, My.Settings.UserID, m_UserS))
        ' When YearOnYear gives Nothing, the fields are left unchanged and the result is False.
        If y Is Nothing Then Return False
        Dim fields() As TextBlock = {txtSalesWeekThisYear, txtSalesWeekPrevYear, txtSalesMonthThisYear, txtSalesMonthPrevYear}
        ' i Mod 2 alternates the year and i < 2 picks the column: 0 gives this year's week, 1 last
        ' year's week, 2 this year's month, 3 last year's month, matching the order of fields.
        For i As Integer = 0 To 3
            ' Reads only the first row of the first table of each dataset.
            Dim value As Object = y(i Mod 2).Tables(0).Rows(0)(If(i < 2, "InvoicedWeek", "InvoicedMonth"))
            ' N2 gives two decimals with group separators, e.g. 1234.5 becomes the currency symbol
            ' followed by 1,234.50 under an English culture.
            fields(i).Text = My.Settings.CurrencySymbol & Convert.ToDecimal(value).ToString("N2")
        Next
        Return True
    End Function

    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As Controls.SelectionChangedEventArgs)

        If lf = 0 Then Exit Sub
        loadActivitySummary()

    End Sub

#End Region

#Region "Direct Costs"
    Private Sub hyDocumentsRptReturns_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' Each report link builds a new target page for one report kind and navigates to it;
        ' ReportPage gets 0 and an empty string as its extra arguments.
        Dim map1 As New ReportPage(ReportEnums.ReportKind.rptCustomerReturns, 0, "")
        NavigationService.GetNavigationService(Me).Navigate(map1)

    End Sub

    Private Sub hyDocumentsRptShipments_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim map1 As New SalesReportPage(ReportEnums.ReportType2.SalesShipments)
        NavigationService.GetNavigationService(Me).Navigate(map1)

    End Sub

    Private Sub hyDocumentsRptNewSales_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim map1 As New ReportPage(ReportEnums.ReportKind.SalesNewJobs, 0, "")
        NavigationService.GetNavigationService(Me).Navigate(map1)

    End Sub

    Private Sub hyDocumentsRptSalesShipped_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim map1 As New ReportPage(ReportEnums.ReportKind.SalesJobsShipped, 0, "")
        NavigationService.GetNavigationService(Me).Navigate(map1)

    End Sub

    Private Sub hyDocumentsRptSalesPerformance_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim map1 As New SalesReportPage(ReportEnums.ReportType2.SalesPerformance)
        NavigationService.GetNavigationService(Me).Navigate(map1)

    End Sub

    Private Sub hyperLinkDirectCosts_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim map1 As New ReportComboPage(ReportEnums.RptCombo3.DirectCosts, 0)
        NavigationService.GetNavigationService(Me).Navigate(map1)

    End Sub

#End Region

#Region "Delivery Chart"

    Private Sub hyItemRptDeliveriesChart_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' Opens ItemSalePricesPage with an empty first argument and "sales" as the second.
        Dim map1 As New ItemSalePricesPage("", "sales")
        NavigationService.GetNavigationService(Me).Navigate(map1)

    End Sub

#End Region

#Region "Locations"

    Private Sub hyDocumentsRptLocations_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim map1 As New ReportComboPage(ReportEnums.RptCombo3.LocationsWithItemCounts, 0)
        NavigationService.GetNavigationService(Me).Navigate(map1)

    End Sub

#End Region

#Region "Unload"
    ''' <summary>
    ''' Empty handler, so leaving the page runs no cleanup.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub

#End Region

End Class
