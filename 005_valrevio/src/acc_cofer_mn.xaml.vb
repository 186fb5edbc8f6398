' Shows the activity summary of accounts for the chosen date, fetched from the accounts service,
' and links each row to ledger, reconciliation, journal and transfer pages. Loading always goes
' through loadActivitySummary, which fills dtRecords, flips balance signs, formats Balance and
' binds the table to lv1. The Loaded handler and the date, refresh and transfer handlers all call
' it. The selected row survives reloads and page visits through a per-user registry key: writeKeys
' saves it before a reload and on unload, and loadKeys restores it afterwards. Option Compare Text
' makes string comparisons in this file case-insensitive.
Option Compare Text

Imports System.Data
Imports gartara
Imports pelrirex
Imports System.ServiceModel
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Practices.EnterpriseLibrary.Caching
Imports System.ServiceModel.Channels
Imports Microsoft.VisualBasic.CallType
Imports System.Windows.Markup


Public Class AccountActivityPage
    Inherits Page
    ''' <summary>
    ''' Rows for lv1, replaced on every load; print and Excel export work on copies so their column
    ''' renames never reach the bound table.
    ''' </summary>
    Dim dtRecords As New DataTable
    ''' <summary>
    ''' lf stays 0 while Page_Loaded sets up the date picker and becomes 1 afterwards;
    ''' DatePickerTransaction_SelectedDateChanged ignores changes while it is 0, so the initial date
    ''' does not trigger a second load.
    ''' </summary>
    Dim lf, lp, pc As Int32
    Dim pt As Integer
    ''' <summary>
    ''' Both start at Now and are handed to settings.DateInterval on each load; the transfer and
    ''' refresh handlers reset them to Now first.
    ''' </summary>
    Dim fromDate As DateTime = Now
    Dim tillDate As DateTime = Now
  
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' KeepAlive is set true just before drilling into a detail page, so coming back here
            ' skips the reload and keeps the list and selection as they were.
            If KeepAlive Then Exit Sub
            lblTransactionNo.Visibility = Windows.Visibility.Hidden
            txtJournalNo.Visibility = Windows.Visibility.Hidden
            lf = 0
            statBarSettings()
            DatePickerTransaction.SelectedDate = Now()
            txtActivitySummary.Text = "Activity "
            lf = 1
            ' Runs after lf is 1, and only this call loads the data on first display.
            loadActivitySummary()

            Dim capText As String = txtCaptionText.Text

            ' Restoring the saved index can raise lv1_SelectionChanged, which overwrites the
            ' caption, so the load summary is saved first and put back after.
            loadKeys()
            txtCaptionText.Text = capText

           
            DatePickerTransaction.Focus()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title) & ex.Message, ex)
        End Try
    End Sub
    Private Sub statBarSettings()
        lblStatusUser.Text = "User: " & My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"

        txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString

        imgStatusBarAppType.Stretch = Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18
        imgStatusBarAppType.ToolTip = StringsSrv.AppType()
    End Sub
    Private Sub mnuClose_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            ' With no journal entry to return to, the dashboard is the fallback.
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
        Dim ab As New frmAbout

        ab.Show()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()

        Dim win As New ManualWindow(UserManual.BankIndex, WindowTitle)
        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        win.Show()
    End Sub
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New ActivitySummaryPage)
    End Sub
  
    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The second argument converts to True, so the text stays on the clipboard after the
        ' application exits.
        Clipboard.SetDataObject(TableToString(dtRecords, True), 1)
    End Sub
    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim numberOfInstalledPrinters As Integer = System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count
        ' Stops before building a report when the machine has no printer.
        If numberOfInstalledPrinters <= 0 Then MsgBox("No installed printers found", vbOKOnly, Title) : Exit Sub

        Dim dt As New DataTable
        ' Copy so hiding BalanceValue and renaming Debits and Credits for print leave dtRecords,
        ' still bound to lv1, untouched.
        dt = dtRecords.Copy

        Dim printreport As New PrintGrids
        printreport.SourceTable = dt

        printreport.SourceTable.Columns("BalanceValue").ColumnMapping = MappingType.Hidden
        printreport.SourceTable.Columns("Debits").ColumnName = "Paid In"
        printreport.SourceTable.Columns("Credits").ColumnName = "Paid Out"

        ' The subtitle shows the picked date in the display format, or nothing when no date is
        ' selected.
        printreport.PrintDatatable(Title, "", "Transaction Interval: " & If(DatePickerTransaction.SelectedDate.HasValue, DatePickerTransaction.SelectedDate.Value.ToString(getDisplayDateformat), ""), "", False, False, 3)
    End Sub
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdexcel()
    End Sub
    Private Sub stdexcel()

        Dim obj As New ExcelPrintData

        Dim dt As New DataTable
        dt = dtRecords.Copy

        dt.Columns("Debits").ColumnName = "Paid In"
        dt.Columns("Credits").ColumnName = "Paid Out"

        obj.CopyToExcel(dt, "")
    End Sub
    ''KEYS
    Private Sub loadKeys()
        Dim regTree As RegistryKey
        regTree = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\BCJ", True)
        If regTree IsNot Nothing Then
            ' writeKeys stores the index as a string; the "0" default selects the first row when
            ' the value is absent.
            lv1.SelectedIndex = CInt(regTree.GetValue("index", "0"))
            regTree.Close()
        End If
    End Sub

    Private Sub loadActivitySummary()
        Try
            Dim obj As serviceDataContracts.glData = Nothing

            ' DateInterval supplies obj, fromDate and tillDate; when it returns False nothing is
            ' fetched and the cursor is never changed.
            If Not settings.DateInterval(DatePickerTransaction, obj, False, fromDate, tillDate, False) Then Exit Sub

            Me.Cursor = Cursors.Wait

            ' A fresh channel per load: it is closed after a successful call, or aborted and the
            ' error rethrown to the outer handler, which resets the cursor and logs it.
            Dim svc As IAccounts = globals4.ChannelFactoryA.CreateChannel

            Try
                dtRecords = svc.glStatus(My.Settings.AccountID, 910, obj, My.Settings.UserID, m_UserS).Tables(0)

                CType(svc, IChannel).Close()
            Catch
                CType(svc, IChannel).Abort()
                Throw
            End Try

            ' Every BalanceValue has its sign inverted: -250 becomes 250, 100 becomes -100 and 0
            ' stays 0, and Balance is then rebuilt from that new value with the currency symbol.
            For i As Integer = 0 To dtRecords.Rows.Count - 1
                ''BANK ACTIVITY
                If dtRecords.Rows(i).Item("BalanceValue") < 0 Then

                    dtRecords.Rows(i).Item("BalanceValue") = Math.Abs(dtRecords.Rows(i).Item("BalanceValue"))

                Else
                    dtRecords.Rows(i).Item("BalanceValue") = -dtRecords.Rows(i).Item("BalanceValue")
                End If

                dtRecords.Rows(i).Item("Balance") = BalanceSuffix(My.Settings.CurrencySymbol, CDec(dtRecords.Rows(i).Item("BalanceValue")), "")
            Next

            ' Marks the sign changes as the original state so the rows do not read as modified.
            dtRecords.AcceptChanges()

            lv1.DataContext = dtRecords
            ' SelectedValue is the row's No column, which the hyperlink, transfer and
            ' reconciliation handlers use as the account ID.
            lv1.SelectedValuePath = "No"

            ' Selects the first row only when nothing is selected and rows exist.
            If lv1.SelectedIndex < 0 And dtRecords.Rows.Count > 0 Then lv1.SelectedIndex = 0

            ' obj is filled by DateInterval, so the interval shown is the one actually queried.
            txtCaptionText.Text = Strings1.RecordsFound(dtRecords.Rows.Count) & "   Interval: " & DateCaption(obj.fromDate, obj.tillDate)
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub

    Private Sub lv1_SelectionChanged(ByVal Sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)

        ' The Account text is read from dtRecords at the same index, so this relies on the list
        ' showing rows in table order.
        If lv1.SelectedIndex >= 0 Then txtCaptionText.Text = "   >> Selected Account: " + lv1.SelectedValue.ToString + " " + dtRecords.Rows(lv1.SelectedIndex).Item("Account")

        ' Marked handled so the selection change does not bubble to parent handlers.
        e.Handled = True
    End Sub

    Private Sub DatePickerTransaction_SelectedDateChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        ' Saves the selection before the reload replaces the table, then restores it and keeps the
        ' new summary caption, as in Page_Loaded.
        writeKeys()
        loadActivitySummary()

        Dim capText As String = txtCaptionText.Text

        loadKeys()
        txtCaptionText.Text = capText

      
    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' The handler reads e.Source, so it is meant for TextBlock sources only; any other element
        ' would fail the cast.
        Dim intTxt As TextBlock = e.Source

        intTxt.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim intTxt As TextBlock = e.Source

        intTxt.TextDecorations = Nothing
    End Sub

    Private Sub MouseUp_HyperLinkUpdateAccountID(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim sourceTextblock As TextBlock = e.Source
        Dim listViewItem As ListViewItem
        ' The link text is the account ID; a non-numeric text makes this conversion throw.
        Dim acc_id As Int32 = CType(sourceTextblock.Text, Int32)

        ' Selects the row holding the clicked link so writeKeys, run on unload, records that row.
        listViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, sourceTextblock), ListViewItem)
        If listViewItem IsNot Nothing Then
            listViewItem.IsSelected = True
        End If

        ' Keeps this page's state for the return trip; 233 marks the link as visited.
        KeepAlive = True
        NavigationService.GetNavigationService(Me).Navigate(New AccountGlPage(acc_id, 9, True))

        sourceTextblock.Foreground = Brushes.DarkRed

    End Sub

    Private Sub MouseUp_HyperLinkAccountIDTransactions(sender As Object, e As Input.MouseButtonEventArgs)
        Dim sourceTextblock As TextBlock = e.Source
        Dim listViewItem As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, sourceTextblock), ListViewItem)
        Dim acc_id As Int32

        If listViewItem IsNot Nothing Then
            listViewItem.IsSelected = True
        End If

        ' Unlike the handler above, the ID comes from the selected row's No column rather than
        ' from the link text.
        acc_id = lv1.SelectedValue 'accountID

        KeepAlive = True
        NavigationService.GetNavigationService(Me).Navigate(New ReconciliationPage(acc_id, False))

        sourceTextblock.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub

    Private Sub btnTransfer_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Users without bank and GL update permission get no dialog.
        If Not UserPermissions.BankAndGLUpdates() Then
            Exit Sub
        End If

        Dim f As New AccountTransferDialog(lv1.SelectedValue)

        ' Centres the dialog on the primary screen.
        f.Top = (SystemParameters.PrimaryScreenHeight - f.Height) / 2
        f.Left = (SystemParameters.PrimaryScreenWidth - f.Width) / 2


        ' Taken before the dialog because the reload binds a new table and can lose the selection;
        ' it is put back afterwards.
        Dim ndx As Int32 = lv1.SelectedIndex
        f.ShowDialog()

        ' Reloads only when the dialog was confirmed and reports that it changed something.
        If f.DialogResult = True AndAlso f.isUpdated Then

            fromDate = Now()
            tillDate = Now()

            loadActivitySummary()

            lv1.SelectedIndex = ndx
            Dim cm As CacheManager
            cm = CacheFactory.GetCacheManager("Attributes")
            ' Flushes the "Attributes" cache so lists built from it are rebuilt with the new
            ' transaction.
            cm.Flush()
            ' Shows the journal number of the saved transfer, hidden again by Refresh or a fresh
            ' load.
            txtJournalNo.Text = f.m_JournalNo.ToString

            txtCaptionText.Text = Strings1.TransactionSaved
            lblTransactionNo.Visibility = Windows.Visibility.Visible
            txtJournalNo.Visibility = Windows.Visibility.Visible

            txtJournalNo.Foreground = Brushes.Black
        End If
    End Sub
    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' A refresh is a full reset: next Loaded event reloads, the journal number is hidden, and
        ' the date range returns to Now.
        KeepAlive = False
        lblTransactionNo.Visibility = Windows.Visibility.Hidden
        txtJournalNo.Visibility = Windows.Visibility.Hidden
        fromDate = Now()
        tillDate = Now()

        'Invoke the cachemanager - Also used for Refreshing Lists (Flush)
        Dim cm As CacheManager
        cm = CacheFactory.GetCacheManager("Attributes")
        cm.Flush()

        ' Selection is saved, the data reloaded and the selection restored, in that order, so the
        ' same row stays selected.
        writeKeys()
        loadActivitySummary()
        loadKeys()
    End Sub
    Private Sub btnNewRecord_Click(sender As Object, e As RoutedEventArgs)

        NavigationService.GetNavigationService(Me).Navigate(New AccountGlPage(0, 9, True))
    End Sub

    Private Sub Nav_SupplierBankPayments(sender As Object, e As RoutedEventArgs)
        ' Clearing KeepAlive before leaving lets Page_Loaded reload the list fully when this page
        ' is loaded again.
        KeepAlive = False
        Dim pg4 As New InvoicePaymentPage("PL") 'Payables List 

        NavigationService.GetNavigationService(Me).Navigate(pg4)
    End Sub
    Private Sub Nav_CustomerBankPayments(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        Dim pg4 As New InvoicePaymentPage("SL")

        NavigationService.GetNavigationService(Me).Navigate(pg4)
    End Sub
    Private Sub Nav_BankDeposits(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        Dim f As New BankOtherTransactionPage("DEP") 'Deposits

        NavigationService.GetNavigationService(Me).Navigate(f)
    End Sub

    Private Sub Nav_BankExpenses(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        Dim f As New BankOtherTransactionPage("EXP") 'Expenses

        NavigationService.GetNavigationService(Me).Navigate(f)
    End Sub

    Private Sub Click_reconciliation_page(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        ' Passes the selected row's account ID.
        NavigationService.GetNavigationService(Me).Navigate(New ReconciliationPage(lv1.SelectedValue, True))
    End Sub

    Private Sub hyReconcileRpt_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        NavigationService.GetNavigationService(Me).Navigate(New ReconciliationReportPage)
    End Sub

    Private Sub Click_LedgerChargesAndReversalsPL(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        NavigationService.GetNavigationService(Me).Navigate(New PaymentAdminPage("PL", 0))
    End Sub

    Private Sub Click_LedgerChargesAndReversalsSL(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        NavigationService.GetNavigationService(Me).Navigate(New PaymentAdminPage("SL", 0))
    End Sub

    Private Sub Click_BankPaymentsOnAccountDefaultsSettings(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        NavigationService.GetNavigationService(Me).Navigate(New AccountCoferDefaultsPage)

    End Sub
    'ATTRIBUTES
    Private Sub MouseUp_NavJournalNo(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        ' Set before building the journal page, and again before navigating; a non-numeric link
        ' text makes Convert.ToInt32 throw.
        KeepAlive = True

        Dim intTxt As TextBlock = e.Source
        Dim j_id As Int32 = Convert.ToInt32(intTxt.Text)
        Dim g As New JournalEntryPage(j_id)

        KeepAlive = True
        NavigationService.GetNavigationService(Me).Navigate(g)

        intTxt.Foreground = Brushes.DarkRed

    End Sub

    'CHARTS
    Private Sub Click_JournalCharts(sender As Object, e As RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New TrendChartPage(ReportEnums.ChartMainCategories.JournalCharts))
        e.Handled = True
    End Sub
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' Saves the selection whenever the page leaves the visual tree, including navigation away.
        writeKeys()

    End Sub

    ''' <summary>
    ''' Stores the selected account ID and index under the per-user key, creating the key chain when
    ''' it is missing; every error is swallowed, for instance SetValue rejecting a null
    ''' SelectedValue when nothing is selected.
    ''' </summary>
    Private Sub writeKeys()
        Try
            Dim regTree As RegistryKey
            regTree = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\BCJ", True)

            If regTree IsNot Nothing Then

                ' The key is opened writable; if it does not exist, the Software\Beltevex\BCJ
                ' chain is created below.
                Try
                    regTree.SetValue("bankaccountID", lv1.SelectedValue)
                    regTree.SetValue("index", lv1.SelectedIndex.ToString)
                Finally
                    regTree.Close()
                End Try

            Else
                ' Opens Software writable and creates both subkeys; the Using block closes all
                ' three keys.
                Using regsubkey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software", True),
                      regsubkey2 As RegistryKey = regsubkey.CreateSubKey("Beltevex"),
                      regKey As RegistryKey = regsubkey2.CreateSubKey("BCJ")
                    regKey.SetValue("bankaccountID", lv1.SelectedValue)
                    regKey.SetValue("index", lv1.SelectedIndex.ToString)
                End Using
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
