' Shows a list of stock takes for the day or month around the date picker's date. The list is
' fetched from a service and can be printed, copied, exported or opened in other pages.
' Page_Loaded restores the day/month choice from the current user's registry, sets the date
' display format and calls loadPage. loadPage builds the filter from the picker and the
' fromDate/tillDate fields, fills dtRecords and binds it to lv1. The lf flag gates the picker's
' change handler so that date changes made during setup do not start extra loads. Page_UnLoaded
' writes the day/month choice back for the next visit.
Option Compare Text
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports gartara
Imports pelrirex

Partial Public Class StockTakePage2
    ''' <summary>
    ''' Replaced by each successful load. Handlers index its rows by lv1.SelectedIndex, so they
    ''' assume the list shows rows in table order.
    ''' </summary>
    Dim dtRecords As New DataTable
    ''' <summary>
    ''' 0 makes DatePickerTransaction_SelectedDateChanged ignore changes; 1 lets them trigger
    ''' loadPage.
    ''' </summary>
    Dim lf As Integer
    ''' <summary>
    ''' Passed with the picker to settings.DateInterval on every load, and reset to Now whenever the
    ''' interval type changes or a new stock take is saved.
    ''' </summary>
    Dim fromDate As DateTime = Now
    Dim tillDate As DateTime = Now

    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' Once MouseUp_HyperLinkItemNumber sets KeepAlive, later Loaded events skip this
            ' setup, so the list and date stay as the user left them.
            If KeepAlive = False Then
                ' Held at 0 so that setting SelectedDate below does not load. The explicit
                ' loadPage after lf becomes 1 does the single initial load.
                lf = 0
                With Me
                    ' One key per page, named after the page's Name. If the key is missing, the
                    ' checkbox keeps its markup value.
                    Dim rkeys As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & .Name, True)
                    If rkeys IsNot Nothing Then
                        ' saveKeys stores "True"/"False" strings, which Convert.ToBoolean parses.
                        ' The default 0 gives False when the value is absent.
                        chkMonthInterval.IsChecked = Convert.ToBoolean(rkeys.GetValue("month", 0))
                        rkeys.Close()
                    End If
                End With
                ' Must follow the registry read, since setDateFormat branches on the restored
                ' checkbox.
                setDateFormat()
                statBarSettings()
                DatePickerTransaction.SelectedDate = Now
                txtActivitySummary.Text = "Stock Takes "
                lf = 1
                loadPage()
                DatePickerTransaction.Focus()
            End If   '<keepalive

        Catch ex As Exception
            ' Load failures are logged, not rethrown, so the page still opens.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub
    Private Sub statBarSettings()
        'show useraccount name and role
        lblStatusUser.Text = "User: " & My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"
        txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString
        'show application type
        imgStatusBarAppType.Stretch = Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18
        imgStatusBarAppType.ToolTip = StringsSrv.AppType
    End Sub
#Region "Toolbar actions:menu, print, export buttons"
    Private Sub mnuClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        NavigateBack()

    End Sub
    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub
    Private Sub mnuAdminHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub mnuAdminAbout_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim m As New frmAbout
        m.Show()
    End Sub
    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim myqh As New ManualWindow(UserManual.InventoryIndex, WindowTitle) With {.WindowStartupLocation = WindowStartupLocation.CenterScreen}
        myqh.Show()
    End Sub
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        NavigateBack()
    End Sub

    ''' <summary>
    ''' Empties the back stack before going to a fresh dashboard, so kept-alive pages in the journal
    ''' are released instead of being revisited.
    ''' </summary>
    Private Sub NavigateBack()
        'close KeepAlive, with backtrace
        Dim n As NavigationService = NavigationService.GetNavigationService(Me)
        Do While n.CanGoBack
            n.RemoveBackEntry()
        Loop
        Dim myobjectrecord As New DashboardPage
        n.Navigate(myobjectrecord)
    End Sub
#End Region
#Region "Print,export"
    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        stdprint()
    End Sub
    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Copies whatever the last successful load returned.
        Clipboard.SetDataObject(Strings2.TableToString(dtRecords, True), True)
    End Sub

    Private Sub stdprint()
        'print reports/graphs using button
        Dim myprintreport As New PrintGrids With {.SourceTable = dtRecords.Copy()}
        myprintreport.PrintDatatable(Me.Title, txtActivitySummary.Text, Strings1.DateInterval(txtInterval.Text), Strings1.RecordsFound(dtRecords.Rows.Count), False, False)
    End Sub
    Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        stdexcel()
    End Sub
    Private Sub stdexcel()
        'Export reports/graphs using button
        Dim myexportreport As New ExcelPrintData
        myexportreport.CopyToExcel(dtRecords, "")
    End Sub
#End Region
    Private Sub setDateFormat()
        'set day/month interval
        Dim od = DirectCast(Me.Resources("strFormat2"), ObjectDataProvider)
        ' The day branch runs only when IsChecked is exactly False.
        If chkMonthInterval.IsChecked = Not True Then
            'day intervals selected
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"
            ' Day mode uses the application's configured display format.
            od.MethodParameters(0) = settings.getDisplayDateformat()
        Else
            'month intervals selected
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"
            od.MethodParameters(0) = "MMMM  yyyy"
        End If
        od.Refresh()
    End Sub
    Private Sub chkMonthInterval_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'reload request
        lf = 0
        fromDate = Now
        tillDate = Now
        setDateFormat()
        'next step forces a refresh if the datediff has not changed, i.e enter 'march 2010' - 'jan 2010' and then 'apr 2010'- 'feb 2010'. the control does not fire if it selects the second input (same datediff by choice)
        Dim p As Date = DatePickerTransaction.SelectedDate
        DatePickerTransaction.SelectedDate = Nothing
        DatePickerTransaction.SelectedDate = p
        lf = 1
        loadPage()
        e.Handled = True
    End Sub
    Private Sub btnNewRecord_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'create a new STOCK-TAKE, check for DIALOG-RESULT on Close
        Dim w As New InvStocktakeDlg
        ' Centres the dialog on the primary screen from its declared Height and Width.
        w.Top = (SystemParameters.PrimaryScreenHeight - w.Height) / 2
        w.Left = (SystemParameters.PrimaryScreenWidth - w.Width) / 2
        w.ShowDialog()
        ' DialogResult is nullable, so only an explicit True reloads; cancelling or closing the
        ' dialog leaves the list untouched.
        If w.DialogResult = True Then
            fromDate = Now
            tillDate = Now
            loadPage()
        End If
    End Sub
    ''' <summary>
    ''' Each call opens a new service channel, replaces dtRecords, rebinds lv1 and updates the
    ''' caption and interval text.
    ''' </summary>
    Private Sub loadPage()
        Dim myservice As IOperations = Nothing
        Try
            Dim myfilters As New serviceDataContracts.glData
            ' A False result ends the load before the cursor or list changes.
            If Not settings.DateInterval(DatePickerTransaction, myfilters, Convert.ToBoolean(chkMonthInterval.IsChecked), fromDate, tillDate, False) Then
                Exit Sub
            End If
            Me.Cursor = Cursors.Wait
            ' A faulted channel is aborted in the Catch rather than closed; only the success path
            ' closes it.
            myservice = globals2.ChannelFactoryOp.CreateChannel
            dtRecords = myservice.rptStockTakes(myfilters, My.Settings.UserID, globals1.m_UserS)
            ' The column stays in the table, where hyperLink_StockItemUpdatePage reads it. If the
            ' column is missing, this throws and the Catch logs it.
            dtRecords.Columns("StatusID").ColumnMapping = MappingType.Hidden
            DirectCast(myservice, ICommunicationObject).Close()
            'set source
            lv1.DataContext = dtRecords
            ' "No" is the stock take number that the navigation handlers read through
            ' SelectedValue.
            lv1.SelectedValuePath = "No"
            txtCaptionText.Text = Strings1.RecordsFound(dtRecords.Rows.Count)
            Me.Cursor = Cursors.Arrow
            ' Uses the dates settings.DateInterval placed in the filter, so the caption matches
            ' the range actually queried.
            txtInterval.Text = Strings2.DateCaption(myfilters.fromDate, myfilters.tillDate)
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            ' Nothing when the failure happened before the channel was created.
            If myservice IsNot Nothing Then
                DirectCast(myservice, ICommunicationObject).Abort()
            End If
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try

    End Sub
    Private Sub DatePickerTransaction_SelectedDateChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then
            Return
        End If
        loadPage()
    End Sub
    Private Sub btnPreviousDay_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not DatePickerTransaction.SelectedDate.HasValue Then
            Return
        End If
        ' Assigning SelectedDate fires SelectedDateChanged, which reloads. In month mode AddMonths
        ' clamps the day, e.g. 31 Jan moves to 28 or 29 Feb.
        If chkMonthInterval.IsChecked = Not True Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(-1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(-1)
        End If
    End Sub

    Private Sub btnNextDay_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not DatePickerTransaction.SelectedDate.HasValue Then
            Return
        End If
        If chkMonthInterval.IsChecked = Not True Then
            ' Same stepping as btnPreviousDay_Click, forward.
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(1)
        End If
    End Sub
    Private Sub lv1_SelectionChanged(ByVal Sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lv1.SelectedIndex >= 0 Then
            ' SelectedValue gives the number and the row at the same index gives the stock take
            ' name.
            txtCaptionText.Text = "   >> Selected Stock Take: " + lv1.SelectedValue.ToString + " " + dtRecords.Rows(lv1.SelectedIndex).Item("StockTake")
        End If
        e.Handled = True
    End Sub
    Private Sub MouseUp_HyperLinkItemNumber(sender As Object, e As MouseButtonEventArgs)
        'open page summarizing variances
        Dim t As TextBlock = DirectCast(e.Source, TextBlock)
        Dim ct As String = t.Text
        ' Keeps this instance in the journal, so returning from the report skips Page_Loaded
        ' setup.
        KeepAlive = True
        Dim n As NavigationService = NavigationService.GetNavigationService(Me)
        ' The clicked text must parse as an integer stock take number.
        Dim myObject As New StockTakeReportPage(CInt(t.Text))
        n.Navigate(myObject)
        'set color
        t.Foreground = Brushes.Red
        e.Handled = True
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim t As TextBlock = DirectCast(e.Source, TextBlock)
        ' Underline shows only while the pointer is over the link text.
        t.TextDecorations = Nothing
    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim t As TextBlock = DirectCast(e.Source, TextBlock)
        t.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub Click_StockList(sender As Object, e As RoutedEventArgs)
    End Sub
    Private Sub hyperLink_StockItemUpdatePage(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'open stock items page
        Dim myselectedRowIndex As Int32 = lv1.SelectedIndex
        If myselectedRowIndex < 0 Then
            MessageBox.Show("No StockTake selected", Me.Title, MessageBoxButton.OK)
            Exit Sub
        End If
        'check for STATUS = 'completed'
        If dtRecords.Rows(myselectedRowIndex).Item("StatusID") = 13 Then
            MessageBox.Show("Stock Take is Completed", Me.Title, MessageBoxButton.OK)
            Exit Sub
        End If
        Dim l = DirectCast(lv1.SelectedItem, System.Data.DataRowView)

        Dim n As NavigationService = NavigationService.GetNavigationService(Me)
        ' Passes an empty first argument, the selected number and the row's StockTake value.
        Dim targetPage As New ItemLocationsPage("", CInt(lv1.SelectedValue), l.Item("StockTake"))
        n.Navigate(targetPage)
    End Sub

    Private Sub hyperLineStockTakeVariances_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'open variances for selected stock take
        Dim i As Int32 = lv1.SelectedIndex
        If i < 0 Then
            MessageBox.Show("No StockTake selected", Me.Title, MessageBoxButton.OK)
            Exit Sub
        End If
        'open frame
        Dim n As NavigationService = NavigationService.GetNavigationService(Me)
        ' Same target as MouseUp_HyperLinkItemNumber, but taken from the selection and without
        ' keeping this page alive.
        Dim targetPage As New StockTakeReportPage(CInt(lv1.SelectedValue))
        n.Navigate(targetPage)
    End Sub
    Private Sub MouseUp_HyperLinkStockTake(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        'open item Summary
        Dim i As Int32 = lv1.SelectedIndex
        If i < 0 Then
            MessageBox.Show("No StockTake selected", Me.Title, MessageBoxButton.OK)
            Exit Sub
        End If
        Dim l = DirectCast(lv1.SelectedItem, System.Data.DataRowView)
        Dim p As NavigationService = NavigationService.GetNavigationService(Me)
        ' Opens with the selected number and StockTake value from the row view.
        Dim myobject As New StockTakePage(True, CInt(lv1.SelectedValue), l.Item("StockTake"))
        p.Navigate(myobject)
    End Sub
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'record state of controls user is requered after this page reloads
        saveKeys()
    End Sub
    ''' <summary>
    ''' Writes IsChecked as text under the same per-page key Page_Loaded reads. All exceptions are
    ''' swallowed so unloading never fails.
    ''' </summary>
    Private Sub saveKeys()
        Try
            Dim a As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If a IsNot Nothing Then
                a.SetValue("month", chkMonthInterval.IsChecked.ToString)
                a.Close()
            Else
                ' Builds Software\Beltevex\<page Name> when missing; CreateSubKey also opens keys
                ' that already exist.
                Dim b As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                Dim c As Microsoft.Win32.RegistryKey = b.CreateSubKey("Beltevex")
                Dim k As Microsoft.Win32.RegistryKey = c.CreateSubKey(Me.Name)
                k.SetValue("month", chkMonthInterval.IsChecked.ToString)
                k.Close()
                c.Close()
                b.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
