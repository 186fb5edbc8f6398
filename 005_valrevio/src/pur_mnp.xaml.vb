' Shows a purchasing activity page: on load it restores the receiving checkbox from the user's
' registry key, fills the status bar, then loadPage asks the service for a supplier activity
' summary and draws it as a bar chart. The returned DataSet, dsRecords, is shared by the chart,
' the supplier and value labels, and the copy, Excel and print buttons. The lf flag keeps
' SelectedDateChanged from reloading while the page sets the picker itself. KeepAlive, set true by
' the order-index links, makes Page_Loaded skip all setup on return. On unload the checkbox state
' is written back to the registry.
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Microsoft.Practices.EnterpriseLibrary.Caching
Imports Microsoft.Win32
Imports pelrirex
Imports mireto
Imports PrintPreview
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports gartara


Partial Public Class PurchasingMenuPage
    ''' <summary>
    ''' Tables(0) feeds the chart and the copy and Excel buttons, Tables(1) the top supplier rows
    ''' and Tables(2) the open and committed values. It is replaced only after a service call
    ''' succeeds.
    ''' </summary>
    Dim dsRecords As New DataSet   ' dataset holding records

    ''' <summary>
    ''' 0 while the page changes the date picker itself, so the change handler does not reload; 1
    ''' once setup is done.
    ''' </summary>
    Dim lf As Integer
    ''' <summary>
    ''' Passed with the picker to ActivitySummaryPage3.newDay to decide whether a service call is
    ''' needed. The checkbox click and Refresh reset them to Now before reloading.
    ''' </summary>
    Dim fromDatePrev As Date = Now
    Dim tillDatePrev As Date = Now

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        ' WPF raises Loaded again when a kept-alive page is shown from the journal; returning this
        ' way keeps the data and labels already shown.
        If KeepAlive Then
            Exit Sub
        End If

        ' Set before SelectedDate is assigned below, so the SelectedDateChanged raised by that
        ' assignment exits; loadPage is then called once, explicitly.
        lf = 0

        clearData()

        'see if there are registry settings to retreive:
        Dim rk As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True) ' open my registry key
        If rk IsNot Nothing Then
            Me.chkDisplayReceivingActivity.IsChecked = Convert.ToBoolean(rk.GetValue("receiving", 0))
            rk.Close()
        End If

        Me.DatePickerTransaction.SelectedDate = Now.Date
        Me.txtActivitySummary.Text = "Activity "

        statBarSettings()

        lf = 1

        loadPage()

        Me.DatePickerTransaction.Focus()
    End Sub
    Private Sub statBarSettings()

        ' The role name comes from UserRolesCache by the saved RoleID.
        Me.lblStatusUser.Text = "User: " & My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)
        Me.lblStatusUser.ToolTip = "Current User"

        Me.txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString

        imgStatusBarAppType.Stretch = Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18()
        imgStatusBarAppType.ToolTip = pelrirex.StringsSrv.AppType
    End Sub
    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs)
        System.Windows.Application.Current.Shutdown()
    End Sub
    Private Sub mnuAdminHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub mnuAdminAbout_Click(sender As Object, e As RoutedEventArgs)
        Dim frm As New frmAbout
        frm.Show()
    End Sub
    Private Sub mnuClose_Click(sender As Object, e As RoutedEventArgs)
        ' Same logic as btnOK_Click: back when the journal has an entry, otherwise a new
        ' DashboardPage.
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim nextPage As New DashboardPage()
            Me.NavigationService.Navigate(nextPage)
        End If
    End Sub
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim helpF As New ManualWindow(UserManual.PurchasingIndex, WindowTitle)
        helpF.WindowStartupLocation = WindowStartupLocation.CenterScreen
        helpF.Show()
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim nextPage As New DashboardPage
            Me.NavigationService.Navigate(nextPage)
        End If
    End Sub
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' Copies the day-by-day table; passing True keeps the data on the clipboard after the
        ' application exits.
        Clipboard.SetDataObject(TableToString(dsRecords.Tables(0), True), True)
    End Sub
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)

        Dim xl As New ExcelPrintData
        xl.CopyToExcel(dsRecords.Tables(0), "")
    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)

        Dim pd As New System.Windows.Controls.PrintDialog
        If pd.ShowDialog.GetValueOrDefault = True Then

            Dim topMargin As Integer = 40
            ' The 40 margin is taken from both sides, e.g. a printable width of 816 gives 816 - 80
            ' = 736.
            Dim newSize As New Size(pd.PrintableAreaWidth - topMargin * 2, pd.PrintableAreaHeight - topMargin * 2)

            Try
                pd.PrintVisual(PrintWPFFunctions.getPrintGridVisual(Me.Title, Me.mainGrid, Me.grid1, topMargin, newSize), Me.Title)
                'give back child controls to orig parents
                Dim newMainGrid As Grid = grid1.Parent
                newMainGrid.Children.Clear()
                newMainGrid.ColumnDefinitions.Clear()
                newMainGrid.RowDefinitions.Clear()
                Grid.SetRow(grid1, 2)
                Grid.SetColumn(grid1, 1)
                Grid.SetColumnSpan(grid1, 2)
                mainGrid.Children.Add(grid1)
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
                ' On failure returnPrintGrid restores grid1 with the same row, column and span as
                ' the success path.
                PrintWPFFunctions.returnPrintGrid(mainGrid, grid1, 2, 1, 2)
            End Try
        End If
    End Sub

    Private Sub loadPage()

        ' The chart is drawn only on True; when the call fails or the picker is empty the previous
        ' chart stays.
        If loadActivitySummary() = False Then
            Exit Sub
        End If

        DrawChart1()

    End Sub
    ''' <summary>
    ''' The week's purchase lines printed (or, with chkDisplayReceivingActivity, received) up to the
    ''' chosen day, day by day for the chart, the two suppliers with the most received (su_act_sum2)
    ''' and the open value of the orders not printed and printed.
    ''' A day already loaded is not loaded again. False when the picker holds no date or the load fails.
    ''' </summary>
    Private Function loadActivitySummary() As Boolean
        Dim gl As New serviceDataContracts.glData
        ' When newDay returns False no call is made. The result then depends only on whether the
        ' picker holds a date, so with a date the chart is redrawn from the current dsRecords.
        If Not ActivitySummaryPage3.newDay(DatePickerTransaction, gl, fromDatePrev, tillDatePrev) Then Return DatePickerTransaction.SelectedDate.HasValue
        Dim op As IOperations = Nothing
        Try
            ' The channel is closed on success and aborted on failure, because Close on a faulted
            ' WCF channel throws.
            op = ChannelFactoryOp.CreateChannel
            ' The third argument picks "su_receiving" or "su_printed" from the checkbox.
            dsRecords = op.SupplierActivitySummary(gl, 0, If(chkDisplayReceivingActivity.IsChecked, "su_receiving", "su_printed"), My.Settings.UserID, m_UserS)
            CType(op, System.ServiceModel.ICommunicationObject).Close()
        Catch ex As Exception
            If op IsNot Nothing Then CType(op, System.ServiceModel.ICommunicationObject).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
            Return False
        End Try
        ' Labels are reset only after a successful call, so a supplier slot with no row keeps " -
        ' ".
        clearData()
        Dim accounts() As TextBlock = {txtSupplier1AccountID, txtSupplier2AccountID}
        Dim values() As TextBlock = {txtSupplier1NetValue, txtSupplier2NetValue}
        If dsRecords.Tables.Count > 1 Then
            ' At most two rows: with 5 rows i runs 0 to 1, with 1 row only 0, and with 0 rows the
            ' loop does not run.
            For i As Integer = 0 To Math.Min(2, dsRecords.Tables(1).Rows.Count) - 1
                Dim dr As DataRow = dsRecords.Tables(1).Rows(i)
                accounts(i).Text = dr("AccountNo").ToString & "  " & dr("Name").ToString
                ' NavUpdate_MouseUp reads this Tag as the supplier ID to open.
                accounts(i).Tag = dr("AccountNo")
                ' "N2" groups thousands and keeps two decimals in the current culture, e.g. 1234.5
                ' shows as 1,234.50.
                values(i).Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dr("Net")).ToString("N2")
            Next
        End If
        ' Only the first row of Tables(2) is read.
        If dsRecords.Tables.Count > 2 AndAlso dsRecords.Tables(2).Rows.Count > 0 Then
            txtSupplierOpenValue.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dsRecords.Tables(2).Rows(0)("OpenValue")).ToString("N2")
            txtSupplierCommitted.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dsRecords.Tables(2).Rows(0)("Committed")).ToString("N2")
        End If
        Return True
    End Function
    Private Sub clearData()
        ' Resetting Foreground to Blue also undoes the DarkRed set by the navigation handlers.
        Me.txtSupplier1AccountID.Foreground = System.Windows.Media.Brushes.Blue
        Me.txtSupplier1AccountID.Text = " - " ' account No & name
        Me.txtSupplier1NetValue.Text = " - " 'net

        Me.txtSupplier2AccountID.Foreground = System.Windows.Media.Brushes.Blue
        Me.txtSupplier2AccountID.Text = " - "
        Me.txtSupplier2NetValue.Text = " - "
        Me.txtSupplierOpenValue.Text = " - "
        Me.txtSupplierCommitted.Text = " - "

    End Sub


    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If
        loadPage()
    End Sub

    Private Sub chkDisplayReceivingActivity_Click(sender As Object, e As RoutedEventArgs)
        ' Resets the stored range so the reload below is not skipped for the same date when the
        ' activity kind changes.
        fromDatePrev = Now ' reset
        loadPage()
    End Sub

    Private Sub DrawChart1()

        chart1.Reset()

        chart1.SmartAxisLabel = False

        ' The title follows the same checkbox that chose the activity kind in loadActivitySummary.
        If chkDisplayReceivingActivity.IsChecked Then
            chart1.Title = "Purchasing Received (Net Value)"
        Else
            chart1.Title = "Purchase Lines Committed (Net Value)"
        End If

        ' "NetValue" and "Day" must be column names in the table the chart binds to.
        chart1.ValueField.Add("NetValue")
        chart1.ToolTipText = "Net Value " & My.Settings.CurrencySymbol & "{field}"
        ' SelectedDate.Value needs a date; the callers reach here only with one set.
        chart1.XAxisText = "To " & DatePickerTransaction.SelectedDate.Value.ToLongDateString
        chart1.XAxisField = "Day"

        chart1.ShowHorizontalGridLine = True
        chart1.ShowValueOnBar = True


        chart1.DataSource = dsRecords

        chart1.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch

        ' Removing first keeps one handler after any number of redraws; without it each redraw
        ' would add another and one bar click would show several message boxes.
        RemoveHandler chart1.BarClickHandler, AddressOf BarClickHandler
        AddHandler chart1.BarClickHandler, AddressOf BarClickHandler
        chart1.Generate()
    End Sub

    Private Sub BarClickHandler(sender As Object, e As SimpleChart.Charts.BarEventArgs)

        MessageBox.Show(e.BarObject.ToString)

    End Sub

    Private Sub hyDocumentsRpt_Click(sender As Object, e As RoutedEventArgs)

        Dim nextPage As New ReportPage(ReportEnums.ReportKind.Documents, DocumentEnums.DocumentSource.Purchasing, "")
        Me.NavigationService.Navigate(nextPage)

    End Sub

    Private Sub Nav_BackOrdersIndexPrinted_Main(sender As Object, e As MouseButtonEventArgs)

        ' These handlers are bound to TextBlocks, so e.Source is cast to one.
        Dim control As System.Windows.Controls.TextBlock = e.Source
        ' Keeps this instance so coming back skips Page_Loaded's reload.
        KeepAlive = True
        Dim nextPage As New PurchaseOrderIndexPage(True, 0)
        Me.NavigationService.Navigate(nextPage)
        ' DarkRed marks the link as used until clearData restores Blue.
        control.Foreground = System.Windows.Media.Brushes.DarkRed
        e.Handled = True

    End Sub
    Private Sub Nav_BackOrdersIndexNotPrinted_Main(sender As Object, e As MouseButtonEventArgs)

        Dim control As System.Windows.Controls.TextBlock = e.Source
        KeepAlive = True
        Dim nextPage As New PurchaseOrderIndexPage(False, 0)
        Me.NavigationService.Navigate(nextPage)
        control.Foreground = System.Windows.Media.Brushes.DarkRed
        e.Handled = True

    End Sub
    Private Sub NavUpdate_MouseUp(sender As Object, e As MouseButtonEventArgs)

        Dim control As System.Windows.Controls.TextBlock = e.Source
        ' Tag holds the AccountNo set in loadActivitySummary, converted to Integer here.
        Dim selectedID As Integer = control.Tag

        KeepAlive = True
        Dim nextPage As New PurchaseOrderIndexPage(True, selectedID)
        Me.NavigationService.Navigate(nextPage)
        control.Foreground = System.Windows.Media.Brushes.DarkRed
        e.Handled = True

    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim control As System.Windows.Controls.TextBlock = e.Source
        control.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim control As System.Windows.Controls.TextBlock = e.Source
        control.TextDecorations = Nothing
    End Sub
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)

        ' lf is 0 while the picker is set, so SelectedDateChanged does not reload in the middle of
        ' the reset.
        lf = 0
        Me.DatePickerTransaction.SelectedDate = Now

        ' Both range ends are reset before loadPage.
        fromDatePrev = Now
        tillDatePrev = Now

        lf = 1
        KeepAlive = False
        ' Flushes the Enterprise Library cache named "Attributes" so the next reads come fresh.
        Dim mgr As CacheManager = CacheFactory.GetCacheManager("Attributes")
        mgr.Flush()

        loadPage()
        ' The chart is drawn again here even when loadPage did not draw it.
        DrawChart1()
    End Sub

    Private Sub Click_PurchaseReportsDaily(sender As Object, e As RoutedEventArgs)
        Dim nextPage As New PurchaseReportPage(SupplierReports.DailyOrderActivity)
        Me.NavigationService.Navigate(nextPage)
    End Sub
    Private Sub Click_PurchaseReports(sender As Object, e As RoutedEventArgs)
        Dim nextPage As New PurchaseReportPage(SupplierReports.ActivitySummary)
        Me.NavigationService.Navigate(nextPage)
    End Sub

    Private Sub Click_NavSupplierList(sender As Object, e As RoutedEventArgs)

        ' Clears KeepAlive so Page_Loaded reloads the next time Loaded is raised.
        KeepAlive = False
        Dim nextPage As New AccountListPage("PL", "orderlines")
        Me.NavigationService.Navigate(nextPage)
        e.Handled = True
    End Sub

    Private Sub Nav_BackOrdersIndexNotPrinted(sender As Object, e As RoutedEventArgs)

        KeepAlive = False
        Dim nextPage As New PurchaseOrderIndexPage(False, 0)
        Me.NavigationService.Navigate(nextPage)
        e.Handled = True
    End Sub

    Private Sub Nav_BackOrdersIndexPrinted(sender As Object, e As RoutedEventArgs)

        KeepAlive = False
        Dim nextPage As New PurchaseOrderIndexPage(True, 0)
        Me.NavigationService.Navigate(nextPage)
        e.Handled = True
    End Sub
    Private Sub CurrentOrders_Click(sender As Object, e As RoutedEventArgs)

        KeepAlive = False
        Dim nextPage As New PurchaseOrderLinesPage("")
        Me.NavigationService.Navigate(nextPage)
        e.Handled = True
    End Sub

    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)

        ' Runs when the page leaves the visual tree, including on navigation away.
        saveData()
        saveKeys()

    End Sub
    Private Sub saveKeys()
        Try
            'save these settings to registry
            Dim rk As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True) ' open my registry key
            If rk IsNot Nothing Then
                ' Stored as the text of IsChecked, which Page_Loaded reads back with
                ' Convert.ToBoolean.
                rk.SetValue("receiving", Me.chkDisplayReceivingActivity.IsChecked.ToString)
                rk.Close()
            Else 'create reg key
                ' On first use the key is created under HKCU\Software\Beltevex, named after the
                ' page. CreateSubKey also opens a key that already exists.
                Dim rk2 As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim rk3 As RegistryKey = rk2.CreateSubKey("Beltevex")
                Dim rk4 As RegistryKey = rk3.CreateSubKey(Me.Name)
                rk4.SetValue("receiving", Me.chkDisplayReceivingActivity.IsChecked.ToString)
                ' Keys are closed in reverse order of opening.
                rk4.Close()
                rk3.Close()
                rk2.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub saveData()

    End Sub
End Class
