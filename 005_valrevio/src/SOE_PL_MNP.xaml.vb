' A WPF page that shows the twelve highest-priced shipment lines for one day or one month, fetched
' from a sales service, with buttons to copy, export or print the fetched table and links to
' related pages. Page_Loaded restores the day/month choice from a per-page registry key under the
' current user, sets the date display format, seeds the date picker and calls loadPage. Later date
' or interval changes reload through the same path. The flag lf tells the picker's change handler
' whether to reload, so that setup steps which set the date themselves do not start extra service
' calls. The field ds holds the last fetched DataSet, which the copy, Excel and print buttons
' read, and saveKeys writes the interval choice back when the page unloads.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports System.ServiceModel.Channels
Imports pelrirex
Imports gartara
Imports gartara.serviceDataContracts
Imports Microsoft.Win32

Public Class SoePlMnpPage

    ''' <summary>
    ''' lf is the load gate read by DatePickerTransaction_SelectedDateChanged: 0 ignores date
    ''' changes, 1 reloads on each change.
    ''' </summary>
    Dim lf, lp, pc As Integer
    ''' <summary>
    ''' fromDate and tillDate start at the current time and go to settings.DateInterval with the
    ''' picker on every load; chkMonthInterval_Click sets both back to Now before reloading.
    ''' </summary>
    Dim fromDate As DateTime = Now
    Dim tillDate As DateTime = Now
    ''' <summary>
    ''' Starts as an empty DataSet, so the copy, Excel and print handlers exit early until a service
    ''' call has returned a table.
    ''' </summary>
    Dim ds As New DataSet

    ''' <summary>
    ''' When KeepAlive is set, the page kept its controls while away, so the setup and reload are
    ''' skipped and only focus is restored.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)

        If Not KeepAlive Then
            ' Keep the change handler idle while the checkbox, format and date are set up below;
            ' loadPage is then called once, explicitly, at the end.
            lf = 0

            ' OpenSubKey returns Nothing when the key does not exist yet, so on first use the
            ' checkbox keeps its markup default.
            Dim rkApp As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Name, True)

            If rkApp IsNot Nothing Then
                ' saveKeys stores the flag as the text "True" or "False"; Convert.ToBoolean parses
                ' that text, and the default 0 becomes False.
                Dim s = rkApp.GetValue("month", 0)
                chkMonthInterval.IsChecked = Convert.ToBoolean(s)
                rkApp.Close()
            End If

            ' Must follow the checkbox restore, because setDateFormat picks day or month format
            ' from IsChecked.
            setDateFormat()
            statBarSettings()
            ' Today's date goes through the display format string and back through CDate, so this
            ' relies on that format being parsable under the current culture.
            DatePickerTransaction.SelectedDate = CDate(Now.ToString(settings.getDisplayDateformat))
            txtActivitySummary.Text = "Shipments Top Prices"
            lf = 1
            loadPage()
        End If
        DatePickerTransaction.Focus()
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        If ds.Tables.Count = 0 Then Exit Sub
        ' The table is turned into text by TableToString; passing True to SetDataObject keeps the
        ' clipboard data after the application exits.
        Clipboard.SetDataObject(TableToString(ds.Tables(0), True), True)
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        If ds.Tables.Count = 0 Then Exit Sub
        Dim lExcelPrintData As New ExcelPrintData
        ' Sends the first table of the last fetched DataSet to Excel.
        lExcelPrintData.CopyToExcel(ds.Tables(0), "")
    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        If ds.Tables.Count = 0 Then Exit Sub
        Dim p As New PrintGrids
        ' The printer gets a copy of the table, so the printout is separate from ds, which the
        ' next load replaces.
        p.SourceTable = ds.Tables(0).Copy
        ' The heading line uses the interval caption already shown in txtInterval and the row
        ' count of the fetched table.
        p.PrintDatatable(Me.Title, "Shipments Top Prices", Strings1.DateInterval(txtInterval.Text), Strings1.RecordsFound(ds.Tables(0).Rows.Count), False, False, True)
    End Sub


    Private Sub statBarSettings()
        ' The status bar shows the user name with the role name looked up from the saved role ID,
        ' plus the saved address and host name.
        lblStatusUser.Text = "User: " + My.Settings.UserName + " - " + UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"
        txtHostName.Text = My.Settings.ipAddress.ToString + " " + My.Settings.hostName.ToString
        imgStatusBarAppType.Stretch = Media.Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18()
        imgStatusBarAppType.ToolTip = StringsSrv.AppType()
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub

    Private Sub mnuClose_Click(sender As Object, e As RoutedEventArgs)
        ' Goes back when there is history; otherwise, for example after a direct start on this
        ' page, it opens the dashboard.
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim nxtPage As NavigationService = NavigationService.GetNavigationService(Me)
            nxtPage.Navigate(New DashboardPage())
        End If
    End Sub

    Private Sub mnuAdminHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(sender As Object, e As RoutedEventArgs)
        Dim frm As New frmAbout
        frm.Show()
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        ' Opens the user manual at the sales index, centred on screen; both help entries share
        ' this method.
        Dim frm As New ManualWindow(UserManual.SalesIndex, WindowTitle)
        frm.WindowStartupLocation = WindowStartupLocation.CenterScreen
        frm.Show()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        Dim NextPage As NavigationService = NavigationService.GetNavigationService(Me)
        ' Turning KeepAlive off before leaving means a later return builds this page again, so
        ' Page_Loaded runs its full setup.
        KeepAlive = False
        Dim app As New SoeMnpPage()
        NextPage.Navigate(app)
    End Sub

    ''' <summary>
    ''' Switches the checkbox label and the first parameter of the strFormat2 ObjectDataProvider
    ''' between the display date format and a month-and-year pattern, then calls Refresh so that
    ''' bindings using the provider format the date again.
    ''' </summary>
    Private Sub setDateFormat()
        Dim ObSP As ObjectDataProvider = CType(Me.Resources.Item("strFormat2"), ObjectDataProvider)
        ' The comparison holds only when IsChecked is False; if IsChecked is Nothing, the If
        ' treats the result as false and the month branch runs.
        If chkMonthInterval.IsChecked = Not True Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"
            ObSP.MethodParameters.Item(0) = getDisplayDateformat()
        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"
            ObSP.MethodParameters.Item(0) = "MMMM  yyyy"
        End If
        ObSP.Refresh()
    End Sub

    Private Sub chkMonthInterval_Click(sender As Object, e As RoutedEventArgs)
        ' Gate off first: resetting the picker below raises SelectedDateChanged twice, and neither
        ' event should start a load.
        lf = 0
        fromDate = Now
        tillDate = Now
        setDateFormat()
        ' Clearing the date and setting it back makes the picker redraw its text in the format
        ' setDateFormat has just chosen.
        Dim currentSelectedDate As DateTime = DatePickerTransaction.SelectedDate
        DatePickerTransaction.SelectedDate = Nothing
        DatePickerTransaction.SelectedDate = currentSelectedDate
        ' With the gate on again, a single explicit load fetches data for the new interval.
        lf = 1
        loadPage()
        e.Handled = True
    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        ' e.Source is cast to TextBlock, so these hover handlers fit only TextBlock elements
        ' styled as links.
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = Nothing
    End Sub
    Private Sub MouseUp_NavItemNumber(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Keeping this page alive means that coming back from the item page shows the same figures
        ' without a reload, because Page_Loaded skips its setup.
        KeepAlive = True
        Dim textBlock As TextBlock = CType(e.Source, TextBlock)
        Dim NextPage As NavigationService = NavigationService.GetNavigationService(Me)
        ' The clicked slot's text, the item number written by loadActivitySummary, is passed to
        ' the price history page together with "sales".
        Dim app As New ItemSalePricesPage(textBlock.Text, "sales")
        NextPage.Navigate(app)
        ' Marks the visited item; resetLocalDisplayedTotals turns it black again on the next load.
        textBlock.Foreground = Media.Brushes.DarkRed
    End Sub

    Private Sub loadPage()
        ' Only step of a page load; a False result means the load was stopped or failed and has
        ' already been reported.
        If Not loadActivitySummary() Then Exit Sub

    End Sub


    ''' <summary>
    ''' Returns False without touching the display when settings.DateInterval rejects the picker
    ''' state. Otherwise it clears the twelve slots, calls the service with the filled glData,
    ''' closes the channel and copies rows into the slots by position. Any exception restores the
    ''' cursor, aborts the channel, writes a message and returns False.
    ''' </summary>
    Private Function loadActivitySummary() As Boolean
        Dim wcfClient As ISales = Nothing
        Try
            Dim dt = New glData()
            ' DateInterval takes the picker, the month flag and the stored dates and fills dt; the
            ' service query and the interval caption below both use dt.
            If Not settings.DateInterval(DatePickerTransaction, dt, Convert.ToBoolean(chkMonthInterval.IsChecked), fromDate, tillDate, False) Then Return False
            resetLocalDisplayedTotals()
            Cursor = Cursors.Wait

            wcfClient = ChannelFactoryS.CreateChannel()

            ' The result replaces ds at once, so the copy, Excel and print buttons act on this
            ' table from here on.
            ds = wcfClient.activitySummarySP(dt, "oe", My.Settings.UserID, m_UserS)
            CType(wcfClient, IChannel).Close()
            ' Row index picks the slot: row 0 goes to slot 1, and so on up to row 11 in slot 12.
            ' Rows beyond twelve are not shown. With fewer rows, the remaining slots keep the
            ' placeholders set by resetLocalDisplayedTotals.
            For i = 0 To ds.Tables(0).Rows.Count - 1
                If i = 0 Then
                    Me.txtItemNo1.Text = CType(ds.Tables(0).Rows(i).Item("ItemNumber"), String)
                    Me.txtItemNo1Desc.Text = CType(ds.Tables(0).Rows(i).Item("Description"), String)
                    Me.txtItemNo1Quantity.Text = CType(ds.Tables(0).Rows(i).Item("Quantity"), String)
                    ' The price is converted to Decimal and formatted with two decimals and group
                    ' separators after the currency symbol, e.g. 1234.5 with symbol "$" shows as
                    ' "$1,234.50" under a culture that uses commas for grouping.
                    Me.txtItemNo1UnitPrice.Text = My.Settings.CurrencySymbol + Convert.ToDecimal(ds.Tables(0).Rows(i).Item("UnitPrice")).ToString("N2")
                ElseIf i = 1 Then
                    Me.txtItemNo2.Text = CType(ds.Tables(0).Rows(i).Item("ItemNumber"), String)
                    Me.txtItemNo2Desc.Text = CType(ds.Tables(0).Rows(i).Item("Description"), String)
                    Me.txtItemNo2Quantity.Text = CType(ds.Tables(0).Rows(i).Item("Quantity"), String)
                    Me.txtItemNo2UnitPrice.Text = My.Settings.CurrencySymbol + Convert.ToDecimal(ds.Tables(0).Rows(i).Item("UnitPrice")).ToString("N2")
                ElseIf i = 2 Then
                    Me.txtItemNo3.Text = CType(ds.Tables(0).Rows(i).Item("ItemNumber"), String)
                    Me.txtItemNo3Desc.Text = CType(ds.Tables(0).Rows(i).Item("Description"), String)
                    Me.txtItemNo3Quantity.Text = CType(ds.Tables(0).Rows(i).Item("Quantity"), String)
                    Me.txtItemNo3UnitPrice.Text = My.Settings.CurrencySymbol + Convert.ToDecimal(ds.Tables(0).Rows(i).Item("UnitPrice")).ToString("N2")
                ElseIf i = 3 Then
                    Me.txtItemNo4.Text = CType(ds.Tables(0).Rows(i).Item("ItemNumber"), String)
                    Me.txtItemNo4Desc.Text = CType(ds.Tables(0).Rows(i).Item("Description"), String)
                    Me.txtItemNo4Quantity.Text = CType(ds.Tables(0).Rows(i).Item("Quantity"), String)
                    Me.txtItemNo4UnitPrice.Text = My.Settings.CurrencySymbol + Convert.ToDecimal(ds.Tables(0).Rows(i).Item("UnitPrice")).ToString("N2")
                ElseIf i = 4 Then
                    Me.txtItemNo5.Text = CType(ds.Tables(0).Rows(i).Item("ItemNumber"), String)
                    Me.txtItemNo5Desc.Text = CType(ds.Tables(0).Rows(i).Item("Description"), String)
                    Me.txtItemNo5Quantity.Text = CType(ds.Tables(0).Rows(i).Item("Quantity"), String)
                    Me.txtItemNo5UnitPrice.Text = My.Settings.CurrencySymbol + Convert.ToDecimal(ds.Tables(0).Rows(i).Item("UnitPrice")).ToString("N2")
                ElseIf i = 5 Then
                    Me.txtItemNo6.Text = CType(ds.Tables(0).Rows(i).Item("ItemNumber"), String)
                    Me.txtItemNo6Desc.Text = CType(ds.Tables(0).Rows(i).Item("Description"), String)
                    Me.txtItemNo6Quantity.Text = CType(ds.Tables(0).Rows(i).Item("Quantity"), String)
                    Me.txtItemNo6UnitPrice.Text = My.Settings.CurrencySymbol + Convert.ToDecimal(ds.Tables(0).Rows(i).Item("UnitPrice")).ToString("N2")
                ElseIf i = 6 Then
                    Me.txtItemNo7.Text = CType(ds.Tables(0).Rows(i).Item("ItemNumber"), String)
                    Me.txtItemNo7Desc.Text = CType(ds.Tables(0).Rows(i).Item("Description"), String)
                    Me.txtItemNo7Quantity.Text = CType(ds.Tables(0).Rows(i).Item("Quantity"), String)
                    Me.txtItemNo7UnitPrice.Text = My.Settings.CurrencySymbol + Convert.ToDecimal(ds.Tables(0).Rows(i).Item("UnitPrice")).ToString("N2")
                ElseIf i = 7 Then
                    Me.txtItemNo8.Text = CType(ds.Tables(0).Rows(i).Item("ItemNumber"), String)
                    Me.txtItemNo8Desc.Text = CType(ds.Tables(0).Rows(i).Item("Description"), String)
                    Me.txtItemNo8Quantity.Text = CType(ds.Tables(0).Rows(i).Item("Quantity"), String)
                    Me.txtItemNo8UnitPrice.Text = My.Settings.CurrencySymbol + Convert.ToDecimal(ds.Tables(0).Rows(i).Item("UnitPrice")).ToString("N2")
                ElseIf i = 8 Then
                    Me.txtItemNo9.Text = CType(ds.Tables(0).Rows(i).Item("ItemNumber"), String)
                    Me.txtItemNo9Desc.Text = CType(ds.Tables(0).Rows(i).Item("Description"), String)
                    Me.txtItemNo9Quantity.Text = CType(ds.Tables(0).Rows(i).Item("Quantity"), String)
                    Me.txtItemNo9UnitPrice.Text = My.Settings.CurrencySymbol + Convert.ToDecimal(ds.Tables(0).Rows(i).Item("UnitPrice")).ToString("N2")
                ElseIf i = 9 Then
                    Me.txtItemNo10.Text = CType(ds.Tables(0).Rows(i).Item("ItemNumber"), String)
                    Me.txtItemNo10Desc.Text = CType(ds.Tables(0).Rows(i).Item("Description"), String)
                    Me.txtItemNo10Quantity.Text = CType(ds.Tables(0).Rows(i).Item("Quantity"), String)
                    Me.txtItemNo10UnitPrice.Text = My.Settings.CurrencySymbol + Convert.ToDecimal(ds.Tables(0).Rows(i).Item("UnitPrice")).ToString("N2")
                ElseIf i = 10 Then
                    Me.txtItemNo11.Text = CType(ds.Tables(0).Rows(i).Item("ItemNumber"), String)
                    Me.txtItemNo11Desc.Text = CType(ds.Tables(0).Rows(i).Item("Description"), String)
                    Me.txtItemNo11Quantity.Text = CType(ds.Tables(0).Rows(i).Item("Quantity"), String)
                    Me.txtItemNo11UnitPrice.Text = My.Settings.CurrencySymbol + Convert.ToDecimal(ds.Tables(0).Rows(i).Item("UnitPrice")).ToString("N2")
                ElseIf i = 11 Then
                    Me.txtItemNo12.Text = CType(ds.Tables(0).Rows(i).Item("ItemNumber"), String)
                    Me.txtItemNo12Desc.Text = CType(ds.Tables(0).Rows(i).Item("Description"), String)
                    Me.txtItemNo12Quantity.Text = CType(ds.Tables(0).Rows(i).Item("Quantity"), String)
                    Me.txtItemNo12UnitPrice.Text = My.Settings.CurrencySymbol + Convert.ToDecimal(ds.Tables(0).Rows(i).Item("UnitPrice")).ToString("N2")
                End If
            Next
            ' The caption is built from the dates DateInterval stored in dt, not from the picker
            ' text.
            txtInterval.Text = DateCaption(dt.fromDate, dt.tillDate)
            Cursor = Cursors.Arrow

        Catch ex As Exception
            Cursor = Cursors.Arrow
            ' wcfClient is Nothing if channel creation itself failed; otherwise Abort tears the
            ' channel down whatever state it reached.
            If wcfClient IsNot Nothing Then CType(wcfClient, IChannel).Abort()
            Dim errorMsg = Title + "  Error - unable to load summary  "
            WriteMsg(errorMsg, ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sets all twelve slots back to their empty state before each fetch: slot 1 shows "top price",
    ''' the rest show " - ", the description, quantity and price fields are cleared, and the
    ''' foreground returns to black, removing any dark red visited mark.
    ''' </summary>
    Private Sub resetLocalDisplayedTotals()
        For i = 0 To 11
            If i = 0 Then
                Me.txtItemNo1.Foreground = Media.Brushes.Black
                Me.txtItemNo1.Text = "top price"
                Me.txtItemNo1Desc.Text = ""
                Me.txtItemNo1Quantity.Text = ""
                Me.txtItemNo1UnitPrice.Text = ""
            ElseIf i = 1 Then
                Me.txtItemNo2.Foreground = Media.Brushes.Black
                Me.txtItemNo2.Text = " - "
                Me.txtItemNo2Desc.Text = ""
                Me.txtItemNo2Quantity.Text = ""
                Me.txtItemNo2UnitPrice.Text = ""
            ElseIf i = 2 Then
                Me.txtItemNo3.Foreground = Media.Brushes.Black
                Me.txtItemNo3.Text = " - "
                Me.txtItemNo3Desc.Text = ""
                Me.txtItemNo3Quantity.Text = ""
                Me.txtItemNo3UnitPrice.Text = ""
            ElseIf i = 3 Then
                Me.txtItemNo4.Foreground = Media.Brushes.Black
                Me.txtItemNo4.Text = " - "
                Me.txtItemNo4Desc.Text = ""
                Me.txtItemNo4Quantity.Text = ""
                Me.txtItemNo4UnitPrice.Text = ""
            ElseIf i = 4 Then
                Me.txtItemNo5.Foreground = Media.Brushes.Black
                Me.txtItemNo5.Text = " - "
                Me.txtItemNo5Desc.Text = ""
                Me.txtItemNo5Quantity.Text = ""
                Me.txtItemNo5UnitPrice.Text = ""
            ElseIf i = 5 Then
                Me.txtItemNo6.Foreground = Media.Brushes.Black
                Me.txtItemNo6.Text = " - "
                Me.txtItemNo6Desc.Text = ""
                Me.txtItemNo6Quantity.Text = ""
                Me.txtItemNo6UnitPrice.Text = ""
            ElseIf i = 6 Then
                Me.txtItemNo7.Foreground = Media.Brushes.Black
                Me.txtItemNo7.Text = " - "
                Me.txtItemNo7Desc.Text = ""
                Me.txtItemNo7Quantity.Text = ""
                Me.txtItemNo7UnitPrice.Text = ""
            ElseIf i = 7 Then
                Me.txtItemNo8.Foreground = Media.Brushes.Black
                Me.txtItemNo8.Text = " - "
                Me.txtItemNo8Desc.Text = ""
                Me.txtItemNo8Quantity.Text = ""
                Me.txtItemNo8UnitPrice.Text = ""
            ElseIf i = 8 Then
                Me.txtItemNo9.Foreground = Media.Brushes.Black
                Me.txtItemNo9.Text = " - "
                Me.txtItemNo9Desc.Text = ""
                Me.txtItemNo9Quantity.Text = ""
                Me.txtItemNo9UnitPrice.Text = ""
            ElseIf i = 9 Then
                Me.txtItemNo10.Foreground = Media.Brushes.Black
                Me.txtItemNo10.Text = " - "
                Me.txtItemNo10Desc.Text = ""
                Me.txtItemNo10Quantity.Text = ""
                Me.txtItemNo10UnitPrice.Text = ""
            ElseIf i = 10 Then
                Me.txtItemNo11.Foreground = Media.Brushes.Black
                Me.txtItemNo11.Text = " - "
                Me.txtItemNo11Desc.Text = ""
                Me.txtItemNo11Quantity.Text = ""
                Me.txtItemNo11UnitPrice.Text = ""
            ElseIf i = 11 Then
                Me.txtItemNo12.Foreground = Media.Brushes.Black
                Me.txtItemNo12.Text = " - "
                Me.txtItemNo12Desc.Text = ""
                Me.txtItemNo12Quantity.Text = ""
                Me.txtItemNo12UnitPrice.Text = ""
            End If
        Next
    End Sub

    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Skips changes made while the page sets the date itself; see lf.
        If lf = 0 Then Exit Sub
        loadPage()
        DatePickerTransaction.Focus()
    End Sub


    Private Sub btnPreviousDay_Click(sender As Object, e As RoutedEventArgs)
        ' In day mode this moves back one day, in month mode one calendar month. AddMonths clamps
        ' to the month's length, so going back from the 31st into a 30-day month lands on the
        ' 30th. Setting SelectedDate raises SelectedDateChanged, which reloads.
        If chkMonthInterval.IsChecked = Not True Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(-1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(-1)
        End If
    End Sub

    Private Sub btnNextDay_Click(sender As Object, e As RoutedEventArgs)
        ' Moves forward in the same way as the previous button, by one day or one month; the
        ' change handler reloads.
        If chkMonthInterval.IsChecked = Not True Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(1)
        End If
    End Sub

    Private Sub HyperLinkNavBasicList_Click(sender As Object, e As RoutedEventArgs)
        Dim NextPage As NavigationService = NavigationService.GetNavigationService(Me)
        ' The links below each open another page in the same navigation frame, passing the
        ' arguments those pages expect.
        Dim app As New InventoryCatalogPage("catalog")
        NextPage.Navigate(app)
    End Sub

    Private Sub CatalogItemImageRecords_Click(sender As Object, e As RoutedEventArgs)
        Dim NextPage As NavigationService = NavigationService.GetNavigationService(Me)
        Dim app As New RptNoDatesPage(ReportEnums.RptNoDates.rptCatalogImages, "", 0)
        NextPage.Navigate(app)
    End Sub

    Private Sub HyperLinkImageUpdate_Click(sender As Object, e As RoutedEventArgs)
        Dim NextPage As NavigationService = NavigationService.GetNavigationService(Me)
        Dim app As New BatchItemMaintenancePage(7)
        NextPage.Navigate(app)
    End Sub

    Private Sub HyperLinkDiscountsIndexPage_Click(sender As Object, e As RoutedEventArgs)
        Dim NextPage As NavigationService = NavigationService.GetNavigationService(Me)
        Dim app As New DiscountPage()
        NextPage.Navigate(app)
    End Sub

    Private Sub Click_NavSalesVouchers(sender As Object, e As RoutedEventArgs)
        Dim nxtPage As NavigationService = NavigationService.GetNavigationService(Me)
        Dim app As New SalesVouchersPage(0)
        nxtPage.Navigate(app)
        ' Handled stops the click from bubbling up to parent elements after navigation has
        ' started.
        e.Handled = True
    End Sub

    Private Sub Click_NavVoucherMaster(sender As Object, e As RoutedEventArgs)
        Dim NextPage As NavigationService = NavigationService.GetNavigationService(Me)
        Dim app As New VoucherTypePage()
        NextPage.Navigate(app)
        e.Handled = True
    End Sub


    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        ' The interval choice is stored on every unload, including when the page is kept alive and
        ' left.
        saveKeys()
    End Sub

    ''' <summary>
    ''' Writes IsChecked as text under the page's own key, named by the page's Name. When that key
    ''' is missing, it creates the parent key and then the page key, and CreateSubKey opens a key
    ''' that already exists. Any registry error is swallowed, so unloading never fails because of
    ''' this method.
    ''' </summary>
    Private Sub saveKeys()
        Try
            Dim rkApp As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Name, True)


            If rkApp IsNot Nothing Then
                ' Page_Loaded reads this value back through Convert.ToBoolean.
                rkApp.SetValue("month", chkMonthInterval.IsChecked.ToString)
                rkApp.Close()
            Else
                Dim regKey As RegistryKey
                regKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim newKey As RegistryKey = regKey.CreateSubKey("Beltevex")
                Dim rkAppName As RegistryKey = newKey.CreateSubKey(Name)
                rkAppName.SetValue("month", chkMonthInterval.IsChecked.ToString)
                rkAppName.Close()
                newKey.Close()
                regKey.Close()
            End If
        Catch ex As System.Exception
        End Try
    End Sub

End Class
