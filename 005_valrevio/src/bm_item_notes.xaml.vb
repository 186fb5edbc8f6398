' Shows the revision records of one item for a day, a month, a custom range or all dates, fetched
' from a service and bound to a list view. Opening the page reads the stored Day/Month choice,
' sets up the date controls, looks up the item header and then calls loadRecords. After that,
' picker, filter, range and refresh actions each call loadRecords again. The flag lf gates the
' change handlers so that setting controls in code does not start extra loads, and KeepAlive lets
' the page keep its state when the user follows a link and comes back. The loaded table is shared
' by the grid, printing, Excel export and the clipboard, and the Day/Month choice is written to
' the registry when the page unloads.
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Navigation
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Xps.Packaging
Imports Microsoft.Win32
Imports gartara
Imports pelrirex.Strings1
Imports pelrirex.StringsE

Partial Public Class ItemNotesPage
    ''' <summary>
    ''' Gate for the change handlers and getItemSetUp: 0 makes them return without loading, 1 lets
    ''' them reload. Code sets it to 0 before changing controls itself and back to 1 afterwards.
    ''' </summary>
    Dim lf As Integer = 0
    ''' <summary>
    ''' Latest result of loadRecords, used by the list view, print, Excel and clipboard actions.
    ''' </summary>
    Dim dtrecords As New DataTable
    Dim m_dtHdr As New DataTable
    ''' <summary>
    ''' Custom range chosen in the range dialog and passed to settings.DateInterval. The filter,
    ''' Show All and Refresh actions set both back to Now.
    ''' </summary>
    Dim fromDate As DateTime = Now, tillDate As DateTime = Now

    ''' <summary>
    ''' Only stores the item number; the header and records are loaded later in Page_Loaded.
    ''' </summary>
    Public Sub New(ItemNo As String)
        InitializeComponent()
        txtSelectedItem.Text = ItemNo
    End Sub

    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        lf = 0
        ' KeepAlive is set to True just before navigating to a linked page, so on the way back
        ' this set-up is skipped and the page shows what it had.
        If Not KeepAlive Then
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)
            If regKey IsNot Nothing Then
                ' The value is stored as the text "True" or "False" by saveKeys; with no key
                ' stored the default 0 gives False, i.e. Day mode.
                chkMonthInterval.IsChecked = Convert.ToBoolean(regKey.GetValue("month", 0))
                regKey.Close()
            End If
            setDateFilter()
            setDateFormat()
            ' lf is still 0 here, so this selection does not start a load; getItemSetUp below
            ' loads once.
            DatePickerTransaction.SelectedDate = Now
            statBarSettings()
            ' getItemSetUp exits at once while lf is 0, so the flag must be raised before the
            ' call.
            lf = 1
            getItemSetUp(txtSelectedItem.Text)
        End If
        lf = 1
    End Sub

    Private Sub statBarSettings()

    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim s As New ManualWindow(UserManual.InventoryIndex, WindowTitle)
        s.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        s.Show()
    End Sub

    ''' <summary>
    ''' Goes back in the navigation history if there is one, otherwise opens the dashboard.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim navigation As NavigationService = NavigationService.GetNavigationService(Me)
            Dim mainMenu = New DashboardPage()
            navigation.Navigate(mainMenu)
        End If
    End Sub

    Private Sub chkShowAll_Click(sender As Object, e As RoutedEventArgs)
        fromDate = Now : tillDate = Now
        setDateFilter()
        loadRecords()
    End Sub

    ''' <summary>
    ''' With Show All checked every date control is disabled and the interval text hidden, which
    ''' also drops the interval from the print heading in stdprint.
    ''' </summary>
    Private Sub setDateFilter()
        If chkShowAll.IsChecked Then
            DatePickerTransaction.IsEnabled = False
            txtInterval.Visibility = Windows.Visibility.Hidden
            btnPreviousDay.IsEnabled = False
            btnNextDay.IsEnabled = False
            chkMonthInterval.IsEnabled = False
            btnSelectNewDate.IsEnabled = False
        Else
            DatePickerTransaction.IsEnabled = True
            txtInterval.Visibility = Windows.Visibility.Visible
            btnPreviousDay.IsEnabled = True
            btnNextDay.IsEnabled = True
            chkMonthInterval.IsEnabled = True
            btnSelectNewDate.IsEnabled = True
        End If
    End Sub
    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        loadRecords()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' With lf at 0, clearing and restoring the same date puts the picker's value back under the
    ''' new format without any change handler loading; loadRecords then runs once at the end.
    ''' </summary>
    Private Sub chkMonthInterval_Click(sender As Object, e As RoutedEventArgs)
        lf = 0
        setDateFormat()
        Dim tempDate As Date = DatePickerTransaction.SelectedDate.Value
        DatePickerTransaction.SelectedDate = Nothing
        DatePickerTransaction.SelectedDate = tempDate
        lf = 1
        loadRecords()
    End Sub

    ''' <summary>
    ''' The picker's displayed text is formatted through the ObjectDataProvider resource; Refresh
    ''' makes it call its method again with the new format, either the configured display format or
    ''' month name and four-digit year.
    ''' </summary>
    Private Sub setDateFormat()
        Dim odp As System.Windows.Data.ObjectDataProvider
        odp = Me.Resources("strFormat2")
        If Not chkMonthInterval.IsChecked Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"
            odp.MethodParameters(0) = settings.getDisplayDateformat
        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"
            odp.MethodParameters(0) = "MMMM  yyyy"
        End If
        odp.Refresh()
    End Sub
    ''' <summary>
    ''' Changing SelectedDate raises DatePickerTransaction_SelectedDateChanged, which does the
    ''' reload. AddMonths clamps to the month's length, so the 31st minus one month in a month of 30
    ''' days lands on the 30th.
    ''' </summary>
    Private Sub btnPreviousDay_Click(sender As Object, e As RoutedEventArgs)
        If Not chkMonthInterval.IsChecked Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(-1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(-1)
        End If
    End Sub
    Private Sub btnNextDay_Click(sender As Object, e As RoutedEventArgs)
        If Not chkMonthInterval.IsChecked Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(1)
        End If
    End Sub

    Private Sub btnSelectNewDate_Click(sender As Object, e As RoutedEventArgs)
        Dim p As New CmpFromToDialog
        ' Centres the dialog on the primary screen, e.g. a screen height of 1080 and a dialog
        ' height of 300 give Top = 390.
        p.Top = (SystemParameters.PrimaryScreenHeight - p.Height) / 2
        p.Left = (SystemParameters.PrimaryScreenWidth - p.Width) / 2
        p.DateFrom.SelectedDate = fromDate
        p.DateTo.SelectedDate = tillDate
        p.ShowDialog()
        If p.DialogResult = True Then
            ' Dims the day picker while a custom range is in use.
            DatePickerTransaction.Opacity = 0.1
            fromDate = p.DateFrom.SelectedDate.Value
            tillDate = p.DateTo.SelectedDate.Value
            loadRecords()
        End If
    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdprint()
    End Sub

    Private Sub stdprint()
        Dim p As New PrintGrids
        p.SourceTable = dtrecords.Copy     'work with a copy
        Dim txt As String = ""
        ' The interval text is only visible when Show All is unchecked, so only then is it added
        ' to the third heading line.
        If txtInterval.Visibility = Windows.Visibility.Visible Then
            txt = "    " & txtInterval.Text
        End If
        p.PrintDatatable(Title, txtSelectedItem.Text & "   " & txtSelectedItemDesc.Text, "Revisions Filter: " & cmbFilter.Text & txt, RecordsFound(dtrecords.Rows.Count), True, True, 3, 0)
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdexcel()
    End Sub

    Private Sub stdexcel()
        Dim excel As New ExcelPrintData
        excel.CopyToExcel(dtrecords, "")
    End Sub
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Clipboard.SetDataObject(TableToString(dtrecords, True), True)
    End Sub
    ''' <summary>
    ''' Sets KeepAlive so this page keeps its state when the user returns from the details page; the
    ''' dark red marks the link as followed.
    ''' </summary>
    Private Sub MouseUp_NavItemNumber(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        KeepAlive = True
        txtSelectedItem.Foreground = System.Windows.Media.Brushes.DarkRed
        Dim navigation As NavigationService = NavigationService.GetNavigationService(Me)
        Dim MainMenu = New ItemDetailsPage(txtSelectedItem.Text)
        navigation.Navigate(MainMenu)
    End Sub
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        ' Clearing KeepAlive lets a later Loaded event set the page up again; the custom range is
        ' dropped and the header and records are reloaded.
        KeepAlive = False
        fromDate = Now : tillDate = Now
        getItemSetUp(txtSelectedItem.Text)
    End Sub
    Private Sub getItemSetUp(Itemno As String)
        ' Does nothing while lf is 0, so Page_Loaded must raise lf before calling.
        If lf = 0 Then Exit Sub
        Try
            Me.Cursor = Cursors.Wait
            m_dtHdr.Clear()
            m_dtHdr = ItemHeader(Itemno, False)
            m_dtHdr.AcceptChanges()
            'status
            txtSelectedItem.Foreground = System.Windows.Media.Brushes.Blue
            ' Exactly one header row counts as found; zero or several rows are shown as not found,
            ' keeping the typed number and clearing the description.
            If m_dtHdr.Rows.Count = 1 Then
                txtSelectedItem.ToolTip = RecordFound()
                txtSelectedItem.Foreground = System.Windows.Media.Brushes.Blue
                txtSelectedItem.Text = m_dtHdr.Rows(0)("ItemNumber")
                txtSelectedItemDesc.Text = m_dtHdr.Rows(0)("ItemDesc")
                If m_dtHdr.Rows(0)("Discontinued") Then
                    txtSelectedItem.Background = System.Windows.Media.Brushes.Yellow
                    txtSelectedItem.ToolTip = "Discontinued"
                Else
                    txtSelectedItem.Background = System.Windows.Media.Brushes.White
                End If

                lf = 0 : lf = 1
            Else
                txtSelectedItem.Text = Itemno
                txtSelectedItem.Background = System.Windows.Media.Brushes.Yellow
                txtSelectedItem.ToolTip = RecordNotFound()
                txtSelectedItemDesc.Text = ""
            End If
            ' Records are loaded whether the item was found or not.
            loadRecords()

            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            ' The cursor is reset on both paths so a failed lookup does not leave the wait cursor
            ' showing.
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(UnableToLoad(Me.Title, "List"), ex, False)
        End Try
    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(sender As System.Object, e As System.Windows.Input.MouseEventArgs)
        Dim mOut As TextBlock = e.Source
        mOut.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As System.Object, e As System.Windows.Input.MouseEventArgs)
        Dim mOut As TextBlock = e.Source
        mOut.TextDecorations = Nothing
    End Sub
    ''' <summary>
    ''' Opens a new notes page for the item number that was clicked, keeping this page alive in the
    ''' history.
    ''' </summary>
    Private Sub MouseUp_HyperLinkItemNumber(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim mOut As TextBlock = e.Source
        KeepAlive = True
        Dim navigation As NavigationService = NavigationService.GetNavigationService(Me)
        Dim itemNotes = New ItemNotesPage(mOut.Text)
        navigation.Navigate(itemNotes)
        mOut.Foreground = System.Windows.Media.Brushes.DarkRed
    End Sub
    Private Sub MouseDown_HyperLinkItemNumberTextBox(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim mOut As TextBox = e.Source
        KeepAlive = True
        Dim navigation As NavigationService = NavigationService.GetNavigationService(Me)
        Dim MainMenu = New ItemDetailsPage(txtSelectedItem.Text)
        navigation.Navigate(MainMenu)
        mOut.Foreground = System.Windows.Media.Brushes.DarkRed
    End Sub
    Private Sub MouseEnterTextBox_HyperLinkUnderline(sender As System.Object, e As System.Windows.Input.MouseEventArgs)
        Dim mOut As TextBox = e.Source
        mOut.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeaveTextBox_HyperLinkUnderline(sender As System.Object, e As System.Windows.Input.MouseEventArgs)
        Dim mOut As TextBox = e.Source
        mOut.TextDecorations = Nothing
    End Sub
    Private Sub cmbFilterIndex_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' While lf is 0 (page set-up) a selection change is swallowed without loading.
        If lf = 0 Then
            e.Handled = True : Exit Sub
        End If
        fromDate = Now : tillDate = Now
        loadRecords()
        e.Handled = True
    End Sub
    Private Sub loadRecords()
        Dim ws As IOperations = Nothing
        Try
            Dim dat As New serviceDataContracts.glData
            ' settings.DateInterval gets the picker, the Day/Month mode and the custom range and
            ' fills dat; a False result leaves the current grid as it is.
            If settings.DateInterval(DatePickerTransaction, dat, Convert.ToBoolean(chkMonthInterval.IsChecked), fromDate, tillDate, False) = False Then Exit Sub

            ' A new service channel is made for each load, closed after the call, and aborted in
            ' the Catch if it was created.
            ws = globals2.ChannelFactoryOp.CreateChannel
            dtrecords = ws.bmRevisionsLoad(txtSelectedItem.Text, cmbFilter.SelectedIndex, chkShowAll.IsChecked, dat, My.Settings.UserID, m_UserS)
            CType(ws, System.ServiceModel.Channels.IChannel).Close()
            For i As Integer = 0 To dtrecords.Rows.Count - 1
                ' Rewrites each row's Depth value in place through IndentedBOMStructure before the
                ' table is bound, so print, Excel and clipboard see the rewritten value too.
                dtrecords.Rows(i)("Depth") = IndentedBOMStructure(dtrecords.Rows(i)("Depth"), False, False)
            Next
            lv1.ItemsSource = dtrecords.DefaultView

            lblCaptionText.Text = RecordsFound(lv1.Items.Count)
            txtStock.Text = ""
            ' Caption text comes from the custom range.
            txtInterval.Text = pelrirex.Strings1.DateInterval(DateCaption(fromDate, tillDate))
            DatePickerTransaction.Focus()
        Catch ex As Exception
            If ws IsNot Nothing Then CType(ws, System.ServiceModel.Channels.IChannel).Abort()
            ErrorLog.WriteMsg(UnableToLoad(Title), ex, False)
        End Try
    End Sub
    Private Sub lv1_SelectionChanged(Sender As Object, e As SelectionChangedEventArgs)
        lblCaptionText.Text = RecordsFound(lv1.Items.Count)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Runs each time the page unloads, including when navigating away with KeepAlive set.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        saveKeys()
    End Sub
    ''' <summary>
    ''' Saves the Day/Month mode under HKCU\SOFTWARE\Beltevex\&lt;page name&gt; and creates the keys
    ''' if they are missing. Any registry error is swallowed, so the setting simply isn't kept.
    ''' </summary>
    Private Sub saveKeys()
        Dim rk As Microsoft.Win32.RegistryKey
        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)

            If regKey IsNot Nothing Then
                ' Stored as text; Page_Loaded turns it back with Convert.ToBoolean.
                regKey.SetValue("month", chkMonthInterval.IsChecked.ToString)
                regKey.Close()
                Exit Sub
            End If
            'create keys
            Dim rkSoftware As Microsoft.Win32.RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
            ' CreateSubKey opens the key if it already exists, so this path works whether only the
            ' page key or the company key as well is missing.
            Dim rkApp As Microsoft.Win32.RegistryKey = rkSoftware.CreateSubKey("Beltevex")
            rk = rkApp.CreateSubKey(Name)
            rk.SetValue("month", chkMonthInterval.IsChecked.ToString)
            rk.Close()
            rkApp.Close()
            rkSoftware.Close()

        Catch ex As Exception
        End Try
    End Sub


End Class
