' Shows a sales activity summary for a picked date. loadPage calls loadActivitySummary, which
' fills dsRecords from the sales service, and only then DrawChart1 plots its first table.
' dsRecords is shared page state: table 0 feeds the chart and the clipboard, Excel and print
' actions, while row 0 of table 1 fills the open-value and lines-shipped fields. The lf flag lets
' code set the date picker without the change event triggering a second load. autoTransferPayments
' runs a server posting call when m_postBK tests true and reloads afterwards; the other handlers
' navigate or open windows.
Imports System.Data.SqlClient
Imports System.IO.Path
Imports System.IO.File
Imports System.ServiceModel
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Xps.Packaging
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Controls.DataVisualization
Imports valrevio.SimpleChart.Charts
Imports valrevio.SimpleChart.Charts.ColorHelper
Imports gartara.ReportEnums
Imports gartara.DocumentEnums
Imports Microsoft.VisualBasic.Strings
Imports valrevio.My.Resources
Imports gartara.Enum6
Imports pelrirex
Imports mireto
Imports Microsoft.Practices.EnterpriseLibrary
Partial Public Class SoeMnpPage
    ''' <summary>
    ''' Replaced on every service call that returns. The copy, Excel and print handlers read
    ''' Tables(0), so they rely on a load having filled it.
    ''' </summary>
    Dim dsRecords As New DataSet
    ''' <summary>
    ''' Reload gate: while 0, date picker changes are ignored; at 1, each change calls loadPage.
    ''' </summary>
    Dim lf As Integer
    ''' <summary>
    ''' Set to the current time after a successful payment transfer, together with tillDatePrev.
    ''' </summary>
    Dim fromDatePrev As DateTime
    Dim tillDatePrev As DateTime
    ''' <summary>
    ''' Read through late binding as a Boolean condition in autoTransferPayments.
    ''' </summary>
    Dim m_postBK As Object
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' lf stays 0 while the picker date is set, so the change handler does not load. It is then
        ' set to 1, and loadPage runs once explicitly.
        lf = 0
        statBarSettings()
        DatePickerTransaction.SelectedDate = Now.ToString(getDisplayDateformat)
        txtActivitySummary.Text = "Activity "
        lf = 1
        loadPage()
        DatePickerTransaction.Focus()
    End Sub
    Private Sub statBarSettings()
        lblStatusUser.Text = "User: " + My.Settings.UserName + " - " + UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"
        txtHostName.Text = My.Settings.ipAddress.ToString + " " + My.Settings.hostName.ToString
        imgStatusBarAppType.Stretch = Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18
        imgStatusBarAppType.ToolTip = StringsSrv.AppType
    End Sub
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub
    Private Sub mnuAdminHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub mnuAdminAbout_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim abt As New frmAbout
        abt.Show()
    End Sub
    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
#Region "Navigation"
    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) 'Close Window
        ' Returns to the previous page when there is history, and otherwise opens the dashboard.
        If Me.NavigationService.CanGoBack Then Me.NavigationService.GoBack() Else Me.NavigationService.Navigate(New DashboardPage)
    End Sub
    Private Sub getHelpFile()
        Dim hlp As New ManualWindow(UserManual.SalesIndex, Me.WindowTitle)
        hlp.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        hlp.Show()
    End Sub
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.NavigationService.Navigate(New DashboardPage)
    End Sub
    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Clipboard.SetDataObject(Strings2.TableToString(dsRecords.Tables(0), True), True)
    End Sub
    Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim excel As New ExcelPrintData()
        excel.CopyToExcel(dsRecords.Tables(0), "")
    End Sub
    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim pd As New PrintDialog
        If pd.ShowDialog = True Then
            Dim m As Integer = 40
            ' The 40-unit margin is taken from each side. For example, a printable width of 816
            ' leaves 816 - 80 = 736.
            Dim area = New Size(pd.PrintableAreaWidth - m * 2, pd.PrintableAreaHeight - m * 2)
            Try
                Dim p = PrintWPFFunctions.getPrintGridVisual(Title, mainGrid, grid1, m, area)
                pd.PrintVisual(p, Title)
                ' After printing, grid1's current parent Grid is emptied, which detaches grid1.
                ' grid1 is then put back into mainGrid at row 2, column 1, spanning two columns.
                ' The catch restores the same position through returnPrintGrid.
                Dim g As Grid = DirectCast(grid1.Parent, Grid)
                g.Children.Clear()
                g.ColumnDefinitions.Clear()
                g.RowDefinitions.Clear()
                Grid.SetRow(grid1, 2)
                Grid.SetColumn(grid1, 1)
                Grid.SetColumnSpan(grid1, 2)
                mainGrid.Children.Add(grid1)
                txtActivitySummary.Text = "Sales on "
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
                PrintWPFFunctions.returnPrintGrid(mainGrid, grid1, 2, 1, 2)
            End Try
        End If
    End Sub
#End Region
    Private Sub loadPage()
        ' The chart is redrawn only when the load succeeds. A failed load leaves the chart as it
        ' was.
        If Not loadActivitySummary() Then Exit Sub
        DrawChart1()
    End Sub
    ''' <summary>
    ''' Orders entered day by day in the week to the picked date for the chart (dsRecords, table 0),
    ''' and from oe_act_sum the open orders' value and the lines shipped that day
    ''' (activitySummaryOE).
    ''' </summary>
    Private Function loadActivitySummary() As Boolean
        Dim gl As New gartara.serviceDataContracts.glData
        ' DateInterval builds the request interval from the picker. When it returns False, no
        ' service call is made and nothing is logged.
        If Not settings.DateInterval(DatePickerTransaction, gl) Then Return False
        Try
            ' A new channel is created for each load and closed after the call.
            Dim s As gartara.ISales = ChannelFactoryS.CreateChannel
            dsRecords = s.activitySummaryOE(gl, My.Settings.UserID, m_UserS)
            CType(s, System.ServiceModel.ICommunicationObject).Close()
            ' Table 1 must have at least one row. If it does not, the exception is caught and
            ' logged, and the load returns False.
            Dim sums As DataRow = dsRecords.Tables(1).Rows(0)
            ' For example, an OpenValue of 1234.5 with the symbol "$" shows as "$1,234.50" under a
            ' culture that uses comma grouping.
            txtSalesOrdersOpenNetValue.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(sums("OpenValue")).ToString("N2")
            txtShipmentConsignmentsCountToday.Text = sums("LinesShipped").ToString
            Return True
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title), ex, False)
            Return False
        End Try
    End Function

    Private Sub DatePickerTransaction_SelectedDateChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Ignores changes made by code while lf is 0.
        If lf = 0 Then Exit Sub
        loadPage()
    End Sub
    Private Sub DrawChart1()
        ' Every reload rebuilds the chart settings from Reset. Bar heights come from the Total
        ' column of dsRecords, and x-axis labels come from the Day column.
        chart1.Reset()
        chart1.SmartAxisLabel = False
        chart1.Title = "New Sales (Net Value)"
        chart1.ValueField.Add("Total")
        chart1.ToolTipText = "Net Value " + My.Settings.CurrencySymbol + "{field}"
        chart1.XAxisText = "To " + DatePickerTransaction.SelectedDate.Value.ToString(getDisplayDateformat)
        chart1.XAxisField = "Day"
        chart1.ShowHorizontalGridLine = True
        chart1.ShowValueOnBar = True
        chart1.DataSource = dsRecords
        chart1.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        ' Removing before adding keeps exactly one subscription across repeated redraws. Without
        ' it, each reload would add another handler, and one click would show several message
        ' boxes.
        RemoveHandler chart1.BarClickHandler, AddressOf BarClickHandler
        AddHandler chart1.BarClickHandler, AddressOf BarClickHandler
        chart1.Generate()
    End Sub

    Private Sub BarClickHandler(ByVal sender As Object, ByVal e As BarEventArgs)
        ' Shows the clicked bar's object as text.
        MessageBox.Show(e.BarObject.ToString)
    End Sub

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
    End Sub

    Private Sub hyDocumentsRpt_Click(sender As Object, e As RoutedEventArgs)
        Me.NavigationService.Navigate(New ReportPage(ReportKind.deliveryNote, DocumentSource.Sales, ""))
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The same lf gate as in Page_Loaded: the date is reset to today without triggering a
        ' load, then one explicit load runs.
        lf = 0
        Me.DatePickerTransaction.SelectedDate = Now()
        lf = 1
        loadPage()
        ' After the reload, every item in the "Attributes" cache is flushed, so later reads fetch
        ' fresh data.
        Dim cacheManager1 As Caching.CacheManager = Caching.CacheFactory.GetCacheManager("Attributes")
        cacheManager1.Flush()
    End Sub

    Private Sub Click_SaleReports_Daily(sender As Object, e As RoutedEventArgs)
        Me.NavigationService.Navigate(New SalesReportPage2(SalesReportPage2.CustomerReports.DailyShippingAndOrders))
    End Sub
    Private Sub Click_SaleReports(sender As Object, e As RoutedEventArgs)
        Me.NavigationService.Navigate(New SalesReportPage2(SalesReportPage2.CustomerReports.ActivitySummary))
    End Sub
    Private Sub CurrentOrders_Click(sender As Object, e As RoutedEventArgs)
        Me.NavigationService.Navigate(New OrderLinesReportPage(""))
    End Sub
    Private Sub HyperLinkOrderEntry_click(sender As Object, e As RoutedEventArgs)
        Me.NavigationService.Navigate(New AccountBalancePage(0))
    End Sub

    Private Sub Click_NavCustomerList(sender As Object, e As RoutedEventArgs)
        Me.NavigationService.Navigate(New AccountListPage("SL", "orderlines"))
        ' Marking the event handled stops it from bubbling further up the element tree.
        e.Handled = True
    End Sub

    Private Sub Click_SalesCharts(sender As Object, e As RoutedEventArgs)
        Me.NavigationService.Navigate(New TrendChartPage(ChartMainCategories.Sales))
        e.Handled = True
    End Sub
    Private Sub btnTransferPayments_Click(sender As Object, e As RoutedEventArgs)
        ' A False result skips the reload. The transfer function also returns True when posting is
        ' off, so then the click only reloads.
        If Not autoTransferPayments() Then Exit Sub
        Me.fromDatePrev = Now
        Me.tillDatePrev = Now
        loadPage()
    End Sub
    Private Function autoTransferPayments() As Boolean
        If m_postBK Then
            Try
                ' A user without permission gets False without any message, before the cursor has
                ' changed.
                If Not UserPermissions.CompanySettingsUpdate Then Return False
                Me.Cursor = Cursors.Wait
                Dim r As Integer
                Dim channel = globals3.ChannelFactoryS.CreateChannel
                Try
                    ' If the call throws, the channel is aborted and the exception is rethrown to
                    ' the outer catch.
                    r = channel.AutoPayUnpostedPrePayments(StringsA.JRNNamePrePayments, My.Settings.UserID, globals1.m_UserS)
                Catch
                    DirectCast(channel, Channels.IChannel).Abort()
                    Throw
                End Try
                ' The channel is closed before the result is checked; a failed call aborts it
                ' instead.
                DirectCast(channel, Channels.IChannel).Close()
                Me.Cursor = Cursors.Arrow
                ' Results from 0 to 98 count as a server failure. Any other value counts as
                ' success, for example r = 5 fails and r = 120 or r = -1 succeeds.
                If r >= 0 And r < 99 Then
                    lblStatusUser.Text = StringsE.TrnFailedAtServer
                    Return False
                Else
                    lblStatusUser.Text = Strings1.RecordUpdated
                    Return True
                End If
            Catch ex As Exception
                ' Restores the cursor here as well, because the exception may come after it was
                ' set to Wait.
                Me.Cursor = Cursors.Arrow
                ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Me.Title), ex, False)
                Return False
            End Try
        Else
            ' No posting is attempted, and True lets the caller reload.
            Return True
        End If
    End Function
End Class
