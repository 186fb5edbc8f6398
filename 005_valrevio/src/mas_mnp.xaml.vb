' Shows received week-to-date and month-to-date figures for a chosen day beside the same day a
' year earlier, with menu, help, print and navigation links around them. Page_Loaded fills the
' status bar, sets the date picker to today and loads the figures. Later picker changes reload
' only after the loading flag is set and newDay sees a day other than the last one loaded. The
' helpers newDay and showWeekMonthYears are Friend Shared, so they take the page, picker and text
' blocks as parameters instead of reading instance state. Printing moves grid1 into a print layout
' and then puts it back into mainGrid.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Media
Imports gartara
Imports pelrirex

Partial Public Class ActivitySummaryPage3 : Inherits Page

    ''' <summary>
    ''' Stays 0 until Page_Loaded finishes, so the SelectedDateChanged raised while the page sets
    ''' its own initial date is ignored instead of loading the figures twice.
    ''' </summary>
    Dim lf As Integer
    Dim valMethod As String
    Dim lp As Integer
    Dim pc As Integer
    ''' <summary>
    ''' These two hold the last day interval loaded through a picker change, and start at the page's
    ''' creation time. newDay compares against them and updates them through ByRef.
    ''' </summary>
    Dim fromDatePrev As Date = Now
    Dim tillDatePrev As Date = Now


    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        statBarSettings()

        ' The current time goes out as text in the display date format and comes back through
        ' CDate, so the picker gets only the parts of the time that format keeps.
        DatePickerTransaction.SelectedDate = CDate(Now.ToString(settings.getDisplayDateformat))
        txtActivitySummary.Text = "Activity "
        loadActivitySummaryShipments()
        ' This is set after the first load, so the date assignment above does not trigger a second
        ' load.
        lf = 1 ' loading flag
    End Sub
    ''' <summary>
    ''' Displays user info on statung bar
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub statBarSettings()
        lblStatusUser.Text = "User: " & My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"
        txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString
        imgStatusBarAppType.Stretch = Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18
        imgStatusBarAppType.ToolTip = StringsSrv.AppType
    End Sub

    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub

    Private Sub mnuAdminHelp_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim aboutwindow As New frmAbout
        aboutwindow.Show()
    End Sub
    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        getHelpFile()

    End Sub
    Private Sub mnuClose_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            NavigationService.GetNavigationService(Me).Navigate(New DashboardPage)
        End If
    End Sub
    Private Sub getHelpFile()
        Dim win As New ManualWindow(UserManual.HomePage, Me.WindowTitle)
        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        win.Show()
    End Sub
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            NavigationService.GetNavigationService(Me).Navigate(New DashboardPage)
        End If
    End Sub


    Private Sub btnPrintDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Create the printing dialog
        Dim printDialog1 As New PrintDialog()

        If printDialog1.ShowDialog() Then
            'Compute the scaling for the page size
            Dim margin As Integer = 40
            ' The margin comes off each side, so a printable width of 816 gives 816 - 80 = 736.
            Dim printSize As New Size(printDialog1.PrintableAreaWidth - margin * 2, printDialog1.PrintableAreaHeight - margin * 2)
            Try
                'Print the page
                printDialog1.PrintVisual(PrintWPFFunctions.getPrintGridVisual(Me.Title, mainGrid, grid1, margin, printSize), Me.Title)
                ' After printing, grid1 sits inside the grid built for printing. Clearing that
                ' grid's children detaches grid1, because a WPF element can have only one parent.
                ' grid1 can then return to mainGrid at row 2, column 1, spanning 2 columns.
                Dim parentGrid As Grid = grid1.Parent
                parentGrid.Children.Clear()
                parentGrid.ColumnDefinitions.Clear()
                parentGrid.RowDefinitions.Clear()
                Grid.SetRow(grid1, 2)
                Grid.SetColumn(grid1, 1)
                Grid.SetColumnSpan(grid1, 2)
                mainGrid.Children.Add(grid1)
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
                ' On failure the helper restores grid1 to the same position: row 2, column 1, span
                ' 2.
                PrintWPFFunctions.returnPrintGrid(mainGrid, grid1, 2, 1, 2)
            End Try
        End If
    End Sub
    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        ' Reloads only when the picker holds a date whose interval differs from the last loaded
        ' one. Picking the same day again does nothing.
        If Not ValidateDatePickerSelectionChanged() Then Exit Sub
        loadActivitySummaryShipments()
    End Sub
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)

    End Sub
    ' ** Orders
    Private Sub HyperLink_Click_OrdersCompleted(sender As Object, e As RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New ReportComboPage(ReportEnums.RptCombo3.TrackingCodes, 0))
    End Sub

    Private Sub MouseUp_NavCompanyPage(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Navigation depends on the permission check; when it fails, the page stays where it is.
        If Not UserPermissions.NavigateCompanyAdministration() Then Exit Sub
        NavigationService.GetNavigationService(Me).Navigate(New CompanySettingsPage)
    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' e.Source is cast to TextBlock, so these two handlers are meant for TextBlock links.
        ' Leave clears the underline that enter set.
        Dim cnt As TextBlock = CType(e.Source, TextBlock)
        cnt.TextDecorations = System.Windows.TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim cnt As TextBlock = CType(e.Source, TextBlock)
        cnt.TextDecorations = Nothing
    End Sub

    Private Sub Click_SalesCharts(sender As Object, e As RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New TrendChartPage(ReportEnums.ChartMainCategories.reportExecutiveDashboards))
        ' Marks the click handled so it does not go on to handlers further up the element tree.
        e.Handled = True
    End Sub

    Private Sub hyDocumentsRpt_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New ReportPage(ReportEnums.ReportKind.Documents, DocumentEnums.DocumentSource.cmb_SalesPurchasing, ""))
    End Sub

    Private Sub hyperLinkBatch_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New StockOrderPage(False, True))
    End Sub

    Private Sub hyperLinkStockOrders_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New ProductionOrderPage("", 0))
    End Sub

    Private Sub hyperLinkOrderStatus_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New ProdOrderStatPage(""))
    End Sub

    ''' <summary>
    ''' The week and month to date received on the chosen day and on the same day a year before
    ''' (mas_act_sum's ReceivedWeek and ReceivedMonth).
    ''' </summary>
    Private Sub loadActivitySummaryShipments()
        ' The lambda receives the channel and glData handed out by showWeekMonthYears and
        ' YearOnYear. It calls masActSum with "cumulative" and the current user once for each of
        ' the two years.
        showWeekMonthYears(Me, DatePickerTransaction, Function(op, gl) op.masActSum(gl, "cumulative", My.Settings.UserID, m_UserS), "Received",
                           txtReceivedWeekThisYear, txtReceivedMonthThisYear, txtReceivedWeekPrevYear, txtReceivedMonthPrevYear)
    End Sub

    Private Function ValidateDatePickerSelectionChanged() As Boolean
        ' A new glData is filled by the date check and then dropped. Only the ByRef previous dates
        ' outlast the call.
        Return newDay(DatePickerTransaction, New serviceDataContracts.glData, fromDatePrev, tillDatePrev)
    End Function

    ''' <summary>
    ''' Puts the picker dp's day into gl and gives True when it differs from the day last loaded
    ''' (fromPrev to tillPrev), which it then becomes; False when the picker holds no date or that day.
    ''' </summary>
    Friend Shared Function newDay(dp As DatePicker, ByRef gl As serviceDataContracts.glData, ByRef fromPrev As Date, ByRef tillPrev As Date) As Boolean
        Dim fromDate, tillDate As Date
        ' When DateInterval fails, the previous interval is left as it is, so the next valid pick
        ' is still compared with the last loaded day.
        If Not settings.DateInterval(dp, gl, False, fromDate, tillDate) Then Return False
        ' Both ends of the interval must match for the day to count as the same.
        If fromDate = fromPrev AndAlso tillDate = tillPrev Then Return False
        fromPrev = fromDate
        tillPrev = tillDate
        Return True
    End Function

    ''' <summary>
    ''' Loads a cumulative summary for the picker dp's day and for the same day a year before
    ''' (settings.YearOnYear), and shows the first row's prefix &amp; "Week" and prefix &amp; "Month" of
    ''' each; an empty answer shows " - ".
    ''' </summary>
    Friend Shared Sub showWeekMonthYears(pg As System.Windows.Controls.Page, dp As DatePicker, load As Func(Of IOperations, serviceDataContracts.glData, DataSet), prefix As String,
                                         weekThis As TextBlock, monthThis As TextBlock, weekPrev As TextBlock, monthPrev As TextBlock)
        ' With no date chosen, the text blocks keep what they already showed.
        If Not dp.SelectedDate.HasValue Then Exit Sub
        ' One new channel per call is shared by both years' loads through the lambda.
        Dim op As IOperations = ChannelFactoryOp.CreateChannel
        Dim y() As DataSet = settings.YearOnYear(pg.Title, dp.SelectedDate.Value, op, Function(gl) load(op, gl))
        ' Index 0 of y is the chosen day and index 1 the year before. Each tuple pairs that index
        ' with its week and month text blocks.
        For Each yr In {Tuple.Create(0, weekThis, monthThis), Tuple.Create(1, weekPrev, monthPrev)}
            ' If YearOnYear returns Nothing, both years show " - ". Only the first table's first
            ' row is read.
            Dim found As Boolean = y IsNot Nothing AndAlso y(yr.Item1).Tables(0).Rows.Count > 0
            ' N0 rounds to a whole number with the current culture's digit grouping, so 1234.6
            ' shows as "1,235" under en-US.
            yr.Item2.Text = If(found, Convert.ToDecimal(y(yr.Item1).Tables(0).Rows(0)(prefix & "Week")).ToString("N0"), " - ")
            yr.Item3.Text = If(found, Convert.ToDecimal(y(yr.Item1).Tables(0).Rows(0)(prefix & "Month")).ToString("N0"), " - ")
        Next
    End Sub
End Class
