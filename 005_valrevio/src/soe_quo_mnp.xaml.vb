' Shows a week of sales quotation activity for a date the user picks. On load it fills the status
' bar and sets the date picker to today. It then calls loadPage, which asks the sales service for
' this year's and last year's figures, writes four currency totals and draws a bar chart. The
' shared DataSet ds holds the current-year week and feeds the chart, the clipboard copy and the
' Excel export. The flag lf keeps the date and chart-type handlers idle until setup is done, so
' the first load runs once.
Imports System.Windows
Imports System.Drawing.Printing
Imports System.Drawing
Imports gartara
Imports System.Windows.Media
Imports System.Windows.Controls
Imports ScribeClasses

Partial Public Class SalesQuotationsPage

    ''' <summary>
    ''' Load flag. It is 0 while Page_Loaded sets up controls, so SelectedDateChanged and the chart
    ''' combo's SelectionChanged return early. It is set to 1 just before the first loadPage.
    ''' </summary>
    Dim lf As Integer
    ''' <summary>
    ''' Current-year result of the last successful load, replaced by y(0) each time. The chart,
    ''' clipboard and Excel handlers all read its first table.
    ''' </summary>
    Dim ds As New DataSet
    Dim fromDate As Date = Now
    Dim tillDate As Date = Now

    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        lf = 0

        statBarSettings()

        DatePickerTransaction.SelectedDate = Now
        txtActivitySummary.Text = "Activity "
        lf = 1
        loadPage()

        DatePickerTransaction.Focus()

    End Sub

    Private Sub statBarSettings()
        lblStatusUser.Text = "User: " & My.MySettings.Default.UserName & " - " & UserRolesCache.Name(My.MySettings.Default.RoleID)
        lblStatusUser.ToolTip = "Current User"
        txtHostName.Text = My.MySettings.Default.ipAddress.ToString & " " & My.MySettings.Default.hostName.ToString
        imgStatusBarAppType.Stretch = Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18
        imgStatusBarAppType.ToolTip = pelrirex.StringsSrv.AppType
    End Sub

    Private Sub mnuClose_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Returns to the previous page when there is history, otherwise opens the dashboard so
        ' Close always leaves the page.
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            NavigationService.GetNavigationService(Me).Navigate(New DashboardPage)
        End If
    End Sub

    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub

    Private Sub mnuAdminHelp_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim about As New frmAbout
        about.Show()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        Dim hf = New ManualWindow(UserManual.SalesIndex, WindowTitle)
        hf.WindowStartupLocation = WindowStartupLocation.CenterScreen
        hf.Show()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New SoeMnpPage)
    End Sub

    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim s As String = Strings2.TableToString(ds.Tables(0), True)
        Clipboard.SetDataObject(s, True)
    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim xlsApp As New ExcelPrintData
        xlsApp.CopyToExcel(ds.Tables(0), "")
    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim d As New System.Windows.Controls.PrintDialog()

        If d.ShowDialog().GetValueOrDefault() Then
            Dim marg As Integer = 40

            ' The printable area less the margin on both sides. For example, a printable width of
            ' 816 with marg 40 gives 816 - 80 = 736.
            Dim myPageSize As New System.Windows.Size(d.PrintableAreaWidth - (marg * 2), d.PrintableAreaHeight - (marg * 2))

            Try
                d.PrintVisual(PrintWPFFunctions.getPrintGridVisual(Title,
                                                                   mainGrid, grid1, marg, myPageSize), Title)
                ' After printing, grid1 sits inside a print container grid. Clearing that
                ' container detaches grid1, which WPF needs before the element can be added to
                ' mainGrid again.
                Dim g3p As Grid = DirectCast(grid1.Parent, Grid)
                g3p.Children.Clear()
                g3p.ColumnDefinitions.Clear()
                g3p.RowDefinitions.Clear()

                ' Puts grid1 back at row 2, column 1, spanning 2 columns, the same place the catch
                ' branch restores through returnPrintGrid.
                Grid.SetRow(grid1, 2)
                Grid.SetColumn(grid1, 1)
                Grid.SetColumnSpan(grid1, 2)
                mainGrid.Children.Add(grid1)

            Catch ex As Exception
                ErrorLog.WriteMsg(pelrirex.StringsE.UnableToPrint(Me.Title), ex, False)
                PrintWPFFunctions.returnPrintGrid(mainGrid, grid1, 2, 1, 2)
            End Try
        End If
    End Sub

    Private Sub cmbChartTitle_Selectionchanged(sender As Object, e As SelectionChangedEventArgs)
        ' Ignores selection changes raised while the page is still initialising.
        If lf = 0 Then
            e.Handled = True
            Exit Sub
        End If
        DrawChart1()
        e.Handled = True
    End Sub

    Private Sub HyperLink_New_Quotation_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New QuotePage)
    End Sub

    Private Sub HyperLink_New_Template_Click(sender As Object, e As RoutedEventArgs)

        NavigationService.GetNavigationService(Me).Navigate(New AccountBalancePage(0))
    End Sub

    Private Sub loadPage()

        ' A failed load leaves the old totals and chart on screen, because DrawChart1 is skipped.
        If Not loadActivitySummary() Then Exit Sub

        DrawChart1()

    End Sub


    ''' <summary>
    ''' Quotations issued in the week to the picked date, day by day for the chart (ds), and their
    ''' value for new and current accounts, this year and the year before (activitySummaryQuotes,
    ''' all accounts).
    ''' </summary>
    Private Function loadActivitySummary() As Boolean
        If Not DatePickerTransaction.SelectedDate.HasValue Then Return False
        Dim s As ISales = ChannelFactoryS.CreateChannel
        ' YearOnYear supplies each gl value to the lambda, which passes it to
        ' activitySummaryQuotes with 0, the user ID and m_UserS. The code reads y(0) as the picked
        ' year and y(1) as the year before.
        Dim y() As DataSet = settings.YearOnYear(Title, DatePickerTransaction.SelectedDate.Value, s, Function(gl) s.activitySummaryQuotes(0, gl, My.Settings.UserID, m_UserS))
        If y Is Nothing Then Return False
        ds = y(0)
        txtProspectiveThisYear.Text = quotedValue(y(0), "Prospective")
        txtProspectivePrevYear.Text = quotedValue(y(1), "Prospective")
        txtCurrentThisYear.Text = quotedValue(y(0), "Current")
        txtCurrentPrevYear.Text = quotedValue(y(1), "Current")
        Return True
    End Function

    ''' <summary>
    ''' Adds up one column over every row of the week's first table and formats the total with two
    ''' decimals after the currency symbol. For example, rows 100.5, 200 and 0 give symbol &amp;
    ''' "300.50", and an empty table gives symbol &amp; "0.00".
    ''' </summary>
    Private Function quotedValue(week As DataSet, column As String) As String
        Dim total As Decimal = 0
        For Each r As DataRow In week.Tables(0).Rows
            total += Convert.ToDecimal(r(column))
        Next
        Return My.Settings.CurrencySymbol & total.ToString("N2")
    End Function

    Private Sub DatePickerTransaction_SelectedDateChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        loadPage()
    End Sub

    Private Sub DrawChart1()

        ' Reset runs first because ValueField is appended to on every redraw. Changing the combo
        ' should show one series, not pile them up.
        chart1.Reset()
        chart1.SmartAxisLabel = False

        ' Index 0 charts the combined value, 1 the new-account (Prospective) column and 2 the
        ' current-account column. Any other index adds no value field.
        If cmbChartTitle.SelectedIndex = 0 Then
            chart1.Title = "Quotations Issued (Net Value)"
            chart1.ValueField.Add("CombinedValue")

        ElseIf cmbChartTitle.SelectedIndex = 1 Then
            chart1.Title = "Quotations Issued - New Accounts (Net Value)"
            chart1.ValueField.Add("Prospective")

        ElseIf cmbChartTitle.SelectedIndex = 2 Then
            chart1.Title = "Quotations Issued - Current Accounts (Net Value)"
            chart1.ValueField.Add("Current")
        End If

        ' {field} is left in the text as a placeholder for the chart to fill in for each bar.
        chart1.ToolTipText = "Net Value " & My.MySettings.Default.CurrencySymbol & "{field}"
        ' The axis label shows the end of the week using the app's display date format. The Day
        ' column supplies one bar per day.
        chart1.XAxisText = "To " & DatePickerTransaction.SelectedDate.Value.ToString(settings.getDisplayDateformat)
        chart1.XAxisField = "Day"
        chart1.ShowHorizontalGridLine = True
        chart1.ShowValueOnBar = True
        chart1.DataSource = ds
        chart1.HorizontalAlignment = HorizontalAlignment.Stretch
        ' The handler is removed, then added, so it stays attached exactly once even though
        ' DrawChart1 runs on every reload. Without this, each redraw would add another
        ' subscription, and one click would open several message boxes.
        RemoveHandler chart1.BarClickHandler, AddressOf BarClickHandler
        AddHandler chart1.BarClickHandler, AddressOf BarClickHandler
        chart1.Generate()
    End Sub

    Private Sub BarClickHandler(sender As Object, e As SimpleChart.Charts.BarEventArgs)
        ' Shows the clicked bar's object as text.
        MessageBox.Show(e.BarObject.ToString)
    End Sub

    Private Sub hyDocumentsRpt_Click(sender As Object, e As RoutedEventArgs)

        ' Opens the orders report limited to documents from sales quotations, with an empty string
        ' as the third argument.
        NavigationService.GetNavigationService(Me).Navigate(New ReportPage(ReportEnums.ReportKind.Orders, DocumentEnums.DocumentSource.SalesQuotations, ""))
    End Sub

    Private Sub HyperLink_ProspectiveQuotations_Click(sender As Object, e As RoutedEventArgs)

        ' Each template index link passes its own Quotations enum value, which chooses the list
        ' that opens.
        NavigationService.GetNavigationService(Me).Navigate(New TemplateIndexPage(ReportEnums.Quotations.ProspectiveQuotations))
    End Sub

    Private Sub HyperLink_CurrentCustomerQuotations_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New TemplateIndexPage(ReportEnums.Quotations.CurrentCustomerQuotations))
    End Sub

    Private Sub HyperLink_Templates_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New TemplateIndexPage(ReportEnums.Quotations.Templates))
    End Sub

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub


    Private Sub Click_SalesCharts(sender As Object, e As RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New TrendChartPage(ReportEnums.ChartMainCategories.Sales))
        ' Marks the click handled so the routed event does not bubble further up the tree.
        e.Handled = True
    End Sub
End Class
