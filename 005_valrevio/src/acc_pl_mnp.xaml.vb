' Shows a purchase-ledger activity page: on load it fills the status bar, fetches one DataSet from
' a service channel, writes currency totals and counts into text blocks, and draws an ageing bar
' chart. The same DataSet field feeds both the text blocks and the chart, so loadActivitySummary
' must run before DrawChart1. Both helpers run only once, from Page_Loaded. The remaining handlers
' navigate to other ledger pages, open help or the about window, or print the page's grid and put
' it back in place afterwards.
Option Compare Text

Imports valrevio.SimpleChart
Imports valrevio.SimpleChart.Charts
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports System.ServiceModel
Imports pelrirex
Imports mireto
Imports gartara
Imports gartara.Log
Imports gartara.enums
Imports PrintPreview
Imports valrevio.dl_settings

Partial Public Class PurchaseLedgerSummaryPage
    Inherits Page
    ''' <summary>
    ''' Filled by loadActivitySummary and then handed to the chart as its data source. It starts as
    ''' an empty DataSet, so if the service call fails the chart is still generated, just without
    ''' data.
    ''' </summary>
    Private dsRecords As New DataSet
    
    ''' <summary>
    ''' Order matters: the DataSet must be loaded before DrawChart1 binds it. loadActivitySummary
    ''' logs its own errors, so a failed service call still lets the chart draw. An exception from
    ''' statBarSettings jumps straight to the catch below and skips both steps.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            statBarSettings()
            ' Stamps the heading with the current date in the display format from settings.
            txtActivitySummary.Text = "Activity " & Now.ToString(settings.getDisplayDateformat)
            loadActivitySummary()
            DrawChart1()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub

    Private Sub statBarSettings()
        ' The role name comes from UserRolesCache, looked up by the role ID stored in user
        ' settings.
        lblStatusUser.Text = "User: " & My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"
        txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString

        imgStatusBarAppType.Stretch = Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18
        imgStatusBarAppType.ToolTip = StringsSrv.AppType
    End Sub

    Private Sub mnuClose_Click(sender As Object, e As RoutedEventArgs)
        Dim nsClose As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pgClose As New DashboardPage
        nsClose.Navigate(pgClose)
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub

    Private Sub mnuAdminAbout_Click(sender As Object, e As RoutedEventArgs)
        Dim frmAbout As New valrevio.frmAbout
        frmAbout.Show()
    End Sub

    Private Sub mnuAdminHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        Dim frmHelpFile As New ManualWindow(UserManual.PurchasingIndex, Me.WindowTitle)
        With frmHelpFile
            .WindowStartupLocation = WindowStartupLocation.CenterScreen
            .Show()
        End With
    End Sub

    ''' <summary>
    ''' Setting KeepAlive to False means this page instance is not kept in the navigation journal,
    ''' so going back to it builds a fresh page and reloads the data.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pg As New ActivitySummaryPage
        ns.Navigate(pg)
    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New PrintDialog
        If dlg.ShowDialog().GetValueOrDefault() = True Then
            ' The margin is taken off both sides of each dimension. For example, a printable width
            ' of 816 gives a visual width of 816 - 80 = 736.
            Dim intMargin As Integer = 40
            Dim sizeVisual As New Size(dlg.PrintableAreaWidth - (intMargin * 2), dlg.PrintableAreaHeight - (intMargin * 2))
            Try
                dlg.PrintVisual(PrintWPFFunctions.getPrintGridVisual(Me.Title, mainGrid, grid1, intMargin, sizeVisual), Me.Title)
                ' Printing detaches grid1 into a separate parent grid. This block empties that
                ' parent and re-adds grid1 to mainGrid at row 2, column 1, spanning 2 columns, so
                ' the page layout comes back after printing.
                Dim parentGrid As Grid = CType(grid1.Parent, Grid)
                parentGrid.Children.Clear()
                parentGrid.ColumnDefinitions.Clear()
                parentGrid.RowDefinitions.Clear()
                Grid.SetRow(grid1, 2)
                Grid.SetColumn(grid1, 1)
                Grid.SetColumnSpan(grid1, 2)
                mainGrid.Children.Add(grid1)
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
                ' On a print failure, grid1 is returned through the shared helper with the same
                ' row, column and span as the success path.
                PrintWPFFunctions.returnPrintGrid(mainGrid, grid1, 2, 1, 2)
            End Try
        End If
    End Sub

    Private Sub loadActivitySummary()
        Try
            Dim myChannelFactory = ChannelFactoryA
            ' Each load opens its own channel. It is closed after a successful call and aborted if
            ' the call throws. The exception is then rethrown to the outer catch, which logs it.
            Dim acc = myChannelFactory.CreateChannel()
            Try
                dsRecords = acc.activitySummaryPL(My.Settings.AccountID, My.Settings.UserID, m_UserS)
                CType(acc, ICommunicationObject).Close()
            Catch
                CType(acc, ICommunicationObject).Abort()
                Throw
            End Try
            ' The guard only checks that some table came back. The figures are read from row 0 of
            ' tables 1 and 2.
            If dsRecords.Tables.Count > 0 Then
                ' Each text is the currency symbol, the value formatted with N2, then the count in
                ' brackets. For example, a commitment of 1234.5 with 3 back orders shows as symbol
                ' + "1,234.50  (3)".
                txtPurchaseCommitments.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dsRecords.Tables(1).Rows(0)("PurchasingCommitments")).ToString("N2") & "  (" & dsRecords.Tables(1).Rows(0)("BackOrdersBuy").ToString & ")"
                txtPurchaseReceivedNotInvoiced.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dsRecords.Tables(1).Rows(0)("receivedNotInvoiced")).ToString("N2") & "  (" & dsRecords.Tables(1).Rows(0)("receivedNotInvoicedCount").ToString & ")"
                ' The received-not-invoiced text turns dark green when the count is 0 and red when
                ' any goods are still waiting for an invoice.
                If dsRecords.Tables(1).Rows(0)("receivedNotInvoicedCount") = 0 Then
                    txtPurchaseReceivedNotInvoiced.Foreground = Brushes.DarkGreen
                Else
                    txtPurchaseReceivedNotInvoiced.Foreground = Brushes.Red
                End If

                txtPIJtoday.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dsRecords.Tables(1).Rows(0)("PIJTodayVal")).ToString("N2") & "  (" & dsRecords.Tables(1).Rows(0)("PIJTodayCount").ToString & ")"
                txtPIJYesterday.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dsRecords.Tables(1).Rows(0)("PIJYesterdayVal")).ToString("N2") & "  (" & dsRecords.Tables(1).Rows(0)("PIJYesterdayCount").ToString & ")"

                ' Returns and new-invoice figures come from table 2, with today's and yesterday's
                ' values and counts in separate columns.
                txtNewReturnstoday.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dsRecords.Tables(2).Rows(0)("NewReturnsValueToday")).ToString("N2") & "  (" & dsRecords.Tables(2).Rows(0)("NewReturnsCountToday").ToString & ")"
                txtNewReturnsYesterday.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dsRecords.Tables(2).Rows(0)("NewReturnsValueYesterday")).ToString("N2") & "  (" & dsRecords.Tables(2).Rows(0)("NewReturnsCountYesterday").ToString & ")"
                txtNewInvoicesTodaytoday.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dsRecords.Tables(2).Rows(0)("NewInvoicesValueToday")).ToString("N2") & "  (" & dsRecords.Tables(2).Rows(0)("NewInvoicesCountToday").ToString & ")"
                txtNewInvoicesYesterday.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dsRecords.Tables(2).Rows(0)("NewInvoicesValueYesterday")).ToString("N2") & "  (" & dsRecords.Tables(2).Rows(0)("NewInvoicesCountYesterday").ToString & ")"

            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub

    Private Sub DrawChart1()
        ' Reset clears any earlier settings before the chart is configured. The value and axis
        ' fields name the columns "Total" and "Days" that the chart reads from the DataSet.
        chart1.Reset()
        chart1.SmartAxisLabel = False
        chart1.Title = "Ageing Invoices"
        chart1.ValueField.Add("Total")
        ' The "{field}" token is passed to the chart as written, inside the tooltip text.
        chart1.ToolTipText = "Total Value " & My.Settings.CurrencySymbol & "{field}"
        chart1.XAxisText = "Days Outstanding on " & Now.ToString(settings.getDisplayDateformat)
        chart1.XAxisField = "Days"
        chart1.ShowHorizontalGridLine = True
        chart1.ShowValueOnBar = True
        chart1.DataSource = dsRecords
        chart1.HorizontalAlignment = HorizontalAlignment.Right
        ' Clicking a bar runs BarClickHandler, which shows the clicked bar's object as text in a
        ' message box.
        AddHandler chart1.BarClickHandler, AddressOf BarClickHandler
        chart1.Generate()
    End Sub

    Private Sub BarClickHandler(sender As Object, e As BarEventArgs)
        MessageBox.Show(e.BarObject.ToString)
    End Sub

    ''' <summary>
    ''' The three report links each build a ReportPage from a report kind, a document source and a
    ''' string. Only the documents link passes a purchase-ledger source, and only the
    ''' payment-notices link passes "PL".
    ''' </summary>
    Private Sub hyDocumentsRpt_Click(sender As Object, e As RoutedEventArgs)
        Dim nsRpt As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pgRpt As New ReportPage(ReportEnums.ReportKind.documents, DocumentEnums.DocumentSource.PurchaseLedger, "")
        nsRpt.Navigate(pgRpt)
    End Sub

    Private Sub Click_PurchaseReports(sender As Object, e As RoutedEventArgs)
        Dim nsPR As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pgPR As New PurchaseReportPage(SupplierReports.Invoices)
        nsPR.Navigate(pgPR)
    End Sub

    Private Sub Nav_InvoiceEntry(sender As Object, e As RoutedEventArgs)
        Dim navInvEntry As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pageInvEntry As New PurchaseInvoicePage(0)
        navInvEntry.Navigate(pageInvEntry)
    End Sub

    Private Sub HyperLink_InvoiceJournalPage(sender As Object, e As RoutedEventArgs)
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pg As New JournalTransactionPage("PL")
        ns.Navigate(pg)
    End Sub

    ''' <summary>
    ''' Opens the account list in "PL" mode with "invoices" as its second argument. Marking the
    ''' event handled stops the routed click from bubbling further up the tree.
    ''' </summary>
    Private Sub Click_NavSupplierList(sender As Object, e As RoutedEventArgs)
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pgCustomerList As New AccountListPage("PL", "invoices")

        ns.Navigate(pgCustomerList)
        e.Handled = True
    End Sub

    Private Sub HyperLink_ReturnsJournalPage(sender As Object, e As RoutedEventArgs)
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pg As New JournalRecordsPage("PL")
        ns.Navigate(pg)
    End Sub

    Private Sub Nav_ReturnsNote(sender As Object, e As RoutedEventArgs)
        Dim navReturnsNote As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pgReturnsNote As New AccountReturnPage("PL")
        navReturnsNote.Navigate(pgReturnsNote)
    End Sub

    ''' <summary>
    ''' Opens the invoice ageing page for the purchase ledger and, like the supplier list link,
    ''' marks the click as handled.
    ''' </summary>
    Private Sub HyperLink_StatementsSummaryPage(sender As Object, e As RoutedEventArgs)
        Dim nst As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pgst As New InvoiceAgeingPage("PL")
        With nst
            .Navigate(pgst)
        End With
        e.Handled = True
    End Sub

    Private Sub hyDocumentsRptReturns_Click(sender As Object, e As RoutedEventArgs)
        Dim nsRpt As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pgRpt As New ReportPage(ReportEnums.ReportKind.returns, 0, "")
        nsRpt.Navigate(pgRpt)
    End Sub

    Private Sub hyInvoicesPaid_Click(sender As Object, e As RoutedEventArgs)
        Dim nsRpt As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pgRpt As New ReportPage(ReportEnums.ReportKind.payment_notices, 0, "PL")
        nsRpt.Navigate(pgRpt)
    End Sub

    Private Sub BackKey_KeyDown(sender As Object, e As KeyEventArgs)
    End Sub

    ''' <summary>
    ''' Runs saveIndexes whenever the page is unloaded, including when it is left through any of the
    ''' navigation handlers above.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        saveIndexes()
    End Sub

    Private Sub saveIndexes()
    End Sub

End Class
