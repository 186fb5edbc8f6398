' Shows a per-account general-ledger activity summary for one account type and transaction date,
' fetched from a service channel and bound to the list view lv1. Page_Loaded fills the type combo,
' restores the saved type from the registry, loads the summary, then restores the saved row index.
' loadActivitySummary is the single path that queries the service, formats balances and sets the
' caption. The lf field keeps the combo and date handlers silent until the first load begins, and
' saveIndexes/loadIndexes bracket later reloads so the chosen row survives. Link and menu handlers
' navigate to related account, journal and report pages, and the drill-down links set KeepAlive so
' a return skips reinitialisation.
Option Compare Text

Imports gartara
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports Microsoft.Win32
Imports System.Windows.Shell
Imports mireto
Imports pelrirex
Imports Microsoft.Practices.EnterpriseLibrary.Caching

Public Class GlAccountActivityPage
    Private dtRecords As New DataTable
    ''' <summary>
    ''' Stays 0 while Page_Loaded sets the date and the restored type, so the SelectionChanged and
    ''' SelectedDateChanged events those assignments raise are ignored; it becomes 1 just before the
    ''' first summary load.
    ''' </summary>
    Private lf As Integer ' load flag
    Private lp As Integer ' load page flag
    Private pc As Integer ' page count
    Private pt As Integer ' page total
    ''' <summary>
    ''' Both dates are handed to settings.DateInterval on every load; the type and refresh handlers
    ''' reset them to Now before reloading.
    ''' </summary>
    Private fromDate As Date = Now
    Private tillDate As Date = Now

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            ' KeepAlive is set True only before navigating to a drill-down page, so a return to
            ' the retained instance skips this setup and keeps the list and its selection.
            If Not KeepAlive Then

                lf = 0
                statBarSettings()
                loadTypeandCurrency()
                DatePickerTransaction.SelectedDate = Now
                ' The last type and row index are saved per page under
                ' HKCU\SOFTWARE\Beltevex\<page Name>. With no key no type is selected, so the
                ' summary loads with type 0, all accounts.
                Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)
                If key IsNot Nothing Then
                    ' This raises SelectionChanged, which returns early because lf is still 0, so
                    ' the summary is loaded only once, below.
                    cmbAccountType.SelectedIndex = Convert.ToInt32(key.GetValue("type", "0"))
                    key.Close()
                End If
                txtActivitySummary.Text = "Activity "
                lf = 1
                loadActivitySummary()
                ' The caption now holds the record count; restoring a row through loadIndexes
                ' fires lv1_SelectionChanged, which overwrites it, so the count caption is saved
                ' and put back.
                Dim title As String = txtCaptionText.Text

                loadIndexes()
                txtCaptionText.Text = title
                DatePickerTransaction.Focus()
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub

    Private Sub statBarSettings()
        lblStatusUser.Text = "User: " & My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"
        txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString

        imgStatusBarAppType.Stretch = Media.Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18
        imgStatusBarAppType.ToolTip = StringsSrv.AppType
    End Sub


    Private Sub mnuClose_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Returns to the previous journal entry when there is one, otherwise opens the
            ' dashboard; navigation errors are swallowed.
            If NavigationService.CanGoBack Then
                NavigationService.GoBack()
            Else
                Dim navSvc As NavigationService = NavigationService.GetNavigationService(Me)
                Dim pg As New DashboardPage
                navSvc.Navigate(pg)
            End If
        Catch

        End Try
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs)
        System.Windows.Application.Current.Shutdown()
    End Sub

    Private Sub mnuAdminHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub mnuAdminAbout_Click(sender As Object, e As RoutedEventArgs)
        Dim pg As New frmAbout
        pg.Show()
    End Sub


    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim frm = New ManualWindow(UserManual.AccountsIndex, WindowTitle)
        frm.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        frm.Show()
    End Sub



    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        Dim navSvc As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pg As New ActivitySummaryPage
        navSvc.Navigate(pg)
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' Copies the loaded table as text; the True argument keeps the data on the clipboard after
        ' the application exits.
        Clipboard.SetDataObject(TableToString(dtRecords, True), True)
    End Sub
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim p As New PrintGrids
        ' Works on a copy so hiding the numeric BalanceValue column leaves the bound table
        ' untouched.
        p.SourceTable = dtRecords.Copy
        p.SourceTable.Columns("BalanceValue").ColumnMapping = MappingType.Hidden
        p.PrintDatatable(Title, cmbAccountType.Text, "Transaction Interval: " & If(DatePickerTransaction.SelectedDate.HasValue, DatePickerTransaction.SelectedDate.Value.ToString(getDisplayDateformat), ""), "", False, False, 3)
    End Sub
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdexcel()
    End Sub

    Private Sub stdexcel()
        Dim E As New ExcelPrintData
        E.CopyToExcel(dtRecords, "")
    End Sub

    Private Sub loadIndexes()
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)
        If key IsNot Nothing Then
            ' Restores the last saved row; with no stored value the default -1 leaves no row
            ' selected.
            lv1.SelectedIndex = Convert.ToInt32(key.GetValue("index", "-1"))
            key.Close()
        End If
    End Sub

    Private Sub loadTypeandCurrency()
        Try
            cmbAccountType.DisplayMemberPath = "TypeDesc"
            ' TypeID becomes SelectedValue, which is passed to the service as the account-type
            ' filter and to the account pages.
            cmbAccountType.SelectedValuePath = "TypeID"
            cmbAccountType.ItemsSource = AttributeCache.GLAccountTypes.DefaultView
        Catch ex As Exception
            Dim eMsg As String = Title & ",  Error - unable to read GL attributes"
            ErrorLog.WriteMsg(eMsg, ex, False)
        End Try
    End Sub


    Private Sub loadActivitySummary()
        Try
            Dim dtSelection As serviceDataContracts.glData = Nothing
            ' DateInterval fills dtSelection from the date picker; when it returns False nothing
            ' is queried and the current table stays bound.
            If Not settings.DateInterval(DatePickerTransaction, dtSelection, False, fromDate, tillDate, False) Then Return

            Me.Cursor = Input.Cursors.Wait
            Dim npCli = ChannelFactoryA.CreateChannel

            ' The channel is closed after a successful call and aborted on failure before
            ' rethrowing, so the outer handler restores the cursor and logs the error.
            Try
                dtRecords = npCli.glStatus(My.Settings.AccountID, CInt(cmbAccountType.SelectedValue), dtSelection, My.Settings.UserID, m_UserS).Tables(0)
                DirectCast(npCli, IClientChannel).Close()
            Catch
                DirectCast(npCli, IClientChannel).Abort()
                Throw
            End Try
            '2/21/2013 add currency suffix
            For i = 0 To dtRecords.Rows.Count - 1
                ' Replaces each row's Balance text with the numeric BalanceValue formatted with
                ' the user's currency symbol.
                dtRecords.Rows(i)("Balance") = BalanceSuffix(My.Settings.CurrencySymbol, CDec(dtRecords.Rows(i)("BalanceValue")), "")
            Next
            ' Commits these edits so the table carries no pending row changes.
            dtRecords.AcceptChanges()
            lv1.DataContext = dtRecords
            lv1.SelectedValuePath = "No"
            ' Preselects the first row only when nothing is selected, so a selection kept from an
            ' earlier load stays as it is.
            If lv1.SelectedIndex < 0 And dtRecords.Rows.Count > 0 Then lv1.SelectedIndex = 0
            txtCaptionText.Text = "Records Found: " & dtRecords.Rows.Count.ToString & "   Interval: " & DateCaption(dtSelection.fromDate, dtSelection.tillDate)
            Me.Cursor = Input.Cursors.Arrow

        Catch ex As Exception
            Me.Cursor = Input.Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    Private Sub cmbAccountType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Ignored until Page_Loaded has finished its own setup.
        If lf = 0 Then Return
        ' A type change resets both dates to Now before the reload.
        fromDate = Now
        tillDate = Now

        loadActivitySummary()
        e.Handled = True
    End Sub

    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Return
        ' Saves the type and row before the reload and restores the row afterwards, then puts back
        ' the record-count caption that the restored selection overwrites.
        saveIndexes()
        loadActivitySummary()
        Dim title As String = txtCaptionText.Text

        loadIndexes()
        txtCaptionText.Text = title

    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)

        Dim tb1 As TextBlock = e.Source
        tb1.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)

        Dim tb1 As TextBlock = e.Source
        tb1.TextDecorations = Nothing
    End Sub

    Private Sub MouseUp_HyperLinkUpdateAccountID(sender As Object, e As Input.MouseButtonEventArgs)

        Dim tb1 As TextBlock = e.Source
        ' The clicked link's text is converted to the account ID for the account page.
        Dim accountid As Integer = tb1.Text
        Dim lvitem As ListViewItem =
TryCast(ItemsControl.ContainerFromElement(lv1, tb1), ListViewItem)
        If lvitem IsNot Nothing Then lvitem.IsSelected = True
        ' Keeps this instance in the journal so coming back does not rerun the setup in
        ' Page_Loaded.
        KeepAlive = True
        Dim navSvc As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pg As New AccountGlPage(accountid, CInt(cmbAccountType.SelectedValue), False)
        ' Recolours the link to mark it as followed.
        tb1.Foreground = Brushes.DarkRed
        navSvc.Navigate(pg)


    End Sub

    Private Sub MouseUp_HyperLinkAccountIDTransactions(sender As Object, e As Input.MouseButtonEventArgs)

        Dim tb1 As TextBlock = e.Source

        Dim lvitem As ListViewItem =
TryCast(ItemsControl.ContainerFromElement(lv1, tb1), ListViewItem)
        If lvitem IsNot Nothing Then lvitem.IsSelected = True
        ' Unlike the account link, the ID here comes from the row's No column through
        ' SelectedValuePath, after the row is selected above.
        Dim accountid As Integer = lv1.SelectedValue
        KeepAlive = True
        Dim navSvc As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pg As New AccountGlJournalPage(accountid)
        navSvc.Navigate(pg)
        tb1.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        ' Clears KeepAlive and flushes the Attributes cache, then reloads with dates reset, saving
        ' the type and row before the reload and restoring the row after it.
        KeepAlive = False
        fromDate = Now
        tillDate = Now
        Dim cache As CacheManager = CType(CacheFactory.GetCacheManager("Attributes"), CacheManager)
        cache.Flush()
        saveIndexes()
        loadActivitySummary()
        loadIndexes()

    End Sub
    Private Sub ChartOfAccountsPage_Click(sender As Object, e As RoutedEventArgs)
        Dim p As New RptNoDatesPage(ReportEnums.RptNoDates.GettlAcctc, "", 0)
        Dim navService As NavigationService = NavigationService.GetNavigationService(Me)
        navService.Navigate(p)
        e.Handled = True
    End Sub
    Private Sub btnNewRecord_Click(sender As Object, e As RoutedEventArgs)
        Dim navSvc As NavigationService = NavigationService.GetNavigationService(Me)
        ' ID 0 opens the account page for a new record under the current type.
        Dim pg As New AccountGlPage(0, CInt(cmbAccountType.SelectedValue), False)
        navSvc.Navigate(pg)
    End Sub



    Private Sub hyperLinkBalanceSheet_Click(sender As Object, e As RoutedEventArgs)
        Dim navSvc As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pg As New TrialBalancePage("balsh")
        navSvc.Navigate(pg)
    End Sub


    Private Sub hyperLinkProfitLoss_Click(sender As Object, e As RoutedEventArgs)
        Dim navSvc As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pg As New TrialBalancePage("prftl")
        navSvc.Navigate(pg)
    End Sub

    Private Sub hyperLinkTrialBalance_Click(sender As Object, e As RoutedEventArgs)
        Dim navSvc As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pg As New TrialBalancePage("trial")
        navSvc.Navigate(pg)
    End Sub

    Private Sub lv1_SelectionChanged(Sender As Object, e As SelectionChangedEventArgs)
        If lv1.SelectedIndex >= 0 Then
            ' Reads the Account column from dtRecords at the same position as the selected list
            ' row, next to its No value.
            txtCaptionText.Text = "   >> Selected Account: " + lv1.SelectedValue.ToString + " " + dtRecords.Rows(lv1.SelectedIndex)("Account")
        End If

        e.Handled = True


    End Sub


    Private Sub Nav_JournalEntry(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim navSvc As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pg As New JournalEntryPage(0L)
        navSvc.Navigate(pg)

    End Sub

    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        ' Saving on unload lets the next visit restore the type and row.
        saveIndexes()
    End Sub

    Private Sub saveIndexes()
        Try
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)
            If key IsNot Nothing Then
                ' Both values are stored as strings; Page_Loaded and loadIndexes read them back
                ' with Convert.ToInt32.
                key.SetValue("type", cmbAccountType.SelectedIndex.ToString)
                key.SetValue("index", lv1.SelectedIndex.ToString)
                key.Close()
            Else
                ' With no key for this page yet, creates the parent and page subkeys under
                ' HKCU\Software and writes the same two values; any failure in saving is ignored.
                Dim newKey As Microsoft.Win32.RegistryKey
                Dim s As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim s1 = s.CreateSubKey("Beltevex")
                newKey = s1.CreateSubKey(Name)
                s1.Close()
                s.Close()
                newKey.SetValue("type", cmbAccountType.SelectedIndex.ToString)
                newKey.SetValue("index", lv1.SelectedIndex.ToString)
                newKey.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
