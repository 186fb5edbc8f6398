' Shows a sales-ledger activity summary page. On load it fills the status bar, fetches one DataSet
' from the accounts service over a new channel, and writes receipt, invoice and return figures
' into text blocks. It then hands the same DataSet to an ageing chart, so loadActivitySummary must
' run before DrawChart1, because the chart reads the shared dsRecords field. The other handlers
' navigate to related pages, open help or About windows, or print the main grid and then put its
' banner grid back. Option Compare Text makes string comparisons in this file case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports gartara
Imports pelrirex
Imports System.Data.SqlClient
Imports valrevio.SimpleChart.Charts


Partial Public Class ActivitySummaryPage2

    ''' <summary>
    ''' Holds the service result for the current page. loadActivitySummary replaces it with the
    ''' DataSet the service returns, and DrawChart1 binds the chart to whatever it holds at that
    ''' moment.
    ''' </summary>
    Dim dsRecords As New DataSet

#Region "FormLoad"

    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Try

            statBarSettings()


            ' The heading date uses the display format from the settings helper, so it matches the
            ' date on the chart's x-axis text.
            Me.txtActivitySummary.Text = "Activity " & Now().ToString(settings.getDisplayDateformat)

            ' The chart is drawn after loading because it uses dsRecords as its data source. If
            ' the load fails, the error is logged and the chart is still drawn.
            loadActivitySummary()
            DrawChart1()


        Catch ex As Exception
            ' Any exception raised by the status bar or the drawing steps is logged under the page
            ' title, so the page still opens, only partly filled.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub

    Private Sub statBarSettings()


        'Status Bar user display settings
        Me.lblStatusUser.Text = "User: " & My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)
        Me.lblStatusUser.ToolTip = "Current User"

        'display current connection IP and Host
        Me.txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString

        'server operation
        Me.imgStatusBarAppType.Stretch = Stretch.None
        Me.imgStatusBarAppType.Source = ImageCache.ServerImage18
        Me.imgStatusBarAppType.ToolTip = StringsSrv.AppType

    End Sub

#End Region

#Region "stdMenu"

    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Close goes back to the dashboard through the navigation service of the host frame.
        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        Dim newPage As New DashboardPage
        nav.Navigate(newPage)
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' This ends the whole application, not just this page.
        Windows.Application.Current.Shutdown()

    End Sub

    Private Sub mnuAdminHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim AboutForm As New frmAbout()
        AboutForm.Show()

    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()

        ' Opens the user manual at the accounts index in a separate window, titled after this
        ' page.
        Dim fHelp As New ManualWindow(UserManual.AccountsIndex, Me.WindowTitle)
        fHelp.WindowStartupLocation = WindowStartupLocation.CenterScreen
        fHelp.Show()

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        ' OK moves to ActivitySummaryPage, a different page from this one (ActivitySummaryPage2).
        Dim newPage As New ActivitySummaryPage
        nav.Navigate(newPage)
    End Sub
#End Region


    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New System.Windows.Controls.PrintDialog()

        If dlg.ShowDialog().GetValueOrDefault() = True Then
            ' Purposely scale the printable area down so there is a noticeable margin.
            Dim marginHorizontal As Integer = 40
            ' The margin is taken off both sides of each dimension. For example, a printable width
            ' of 816 gives 816 - 80 = 736.
            Dim sz As New Size(dlg.PrintableAreaWidth - (marginHorizontal * 2), dlg.PrintableAreaHeight - (marginHorizontal * 2))

            Try

                ' The helper builds the printed visual from mainGrid and grid1. grid1 ends up
                ' inside a banner panel, which the following lines undo.
                dlg.PrintVisual(PrintWPFFunctions.getPrintGridVisual(Me.Title, Me.mainGrid, Me.grid1, marginHorizontal, sz), Title)

                'Removes the banner grid from the banner panel

                Dim obj As Grid = CType(grid1.Parent, Grid)
                ' WPF lets an element have only one parent. Clearing the banner panel's children
                ' frees grid1 before it is added back to mainGrid.
                obj.Children.Clear()
                obj.ColumnDefinitions.Clear()
                obj.RowDefinitions.Clear()
                ' The row 2, column 1, span 2 placement must match the page layout. The error path
                ' passes the same values to returnPrintGrid.
                Grid.SetRow(grid1, 2)
                Grid.SetColumn(grid1, 1)
                Grid.SetColumnSpan(grid1, 2)
                mainGrid.Children.Add(grid1)

            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
                ' On a print failure the helper puts grid1 back into mainGrid, so the page layout
                ' survives the error.
                PrintWPFFunctions.returnPrintGrid(mainGrid, grid1, 2, 1, 2)
            End Try

        End If
    End Sub

#Region "activitySummary"

    Private Sub loadActivitySummary()

        Try
            dsRecords.Clear()

            Dim serviceX As gartara.IAccounts
            ' A new channel is created for every load and is closed or aborted before the data is
            ' used.
            serviceX = globals4.ChannelFactoryA.CreateChannel

            Try
                dsRecords = serviceX.activitySummarySL(My.Settings.AccountID, My.Settings.UserID, globals1.m_UserS)

                ' Close is used only after a successful call. Any failure aborts the channel
                ' instead and rethrows, so the outer handler logs it.
                CType(serviceX, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(serviceX, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try

            ' Only row 0 of tables 1 and 2 is read here. Their column names must match what the
            ' service returns.
            If dsRecords.Tables.Count > 0 Then

                ' N2 gives two decimals with group separators, and the currency symbol from the
                ' settings goes in front. For example, 1234.5 shows as the symbol followed by
                ' 1,234.50.
                Me.txtSIJtoday.Text = My.Settings.CurrencySymbol + Convert.ToDecimal(dsRecords.Tables(1).Rows(0).Item("ReceiptsToday")).ToString("N2")
                Me.txtSIJYesterday.Text = My.Settings.CurrencySymbol + Convert.ToDecimal(dsRecords.Tables(1).Rows(0).Item("ReceiptsYesterday")).ToString("N2")


                ' The comparison is late-bound against 0. A count of zero turns the text dark
                ' green and any other value turns it red.
                If dsRecords.Tables(1).Rows(0).Item("ShipmentsNotInvoiced") = 0 Then
                    Me.txtShipmentsNotInvoiced.Foreground = Brushes.DarkGreen
                Else
                    Me.txtShipmentsNotInvoiced.Foreground = Brushes.Red
                End If
                Me.txtShipmentsNotInvoiced.Text = dsRecords.Tables(1).Rows(0).Item("ShipmentsNotInvoiced").ToString

                ' Issued-not-invoiced uses the same green/red rule as shipments, shown in the
                ' total-invoices text block.
                If dsRecords.Tables(1).Rows(0).Item("IssuedNotInvoiced") = 0 Then
                    Me.txtSJTotalInvoices.Foreground = Brushes.DarkGreen
                Else
                    Me.txtSJTotalInvoices.Foreground = Brushes.Red
                End If
                Me.txtSJTotalInvoices.Text = dsRecords.Tables(1).Rows(0).Item("IssuedNotInvoiced").ToString


                ' Each line shows the value and, in parentheses, the count. For example, value 250
                ' and count 3 give the symbol followed by "250.00  (3)".
                Me.txtNewReturnstoday.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dsRecords.Tables(2).Rows(0).Item("NewReturnsValueToday")).ToString("N2") & "  (" & dsRecords.Tables(2).Rows(0).Item("NewReturnsCountToday").ToString & ")"

                Me.txtNewReturnsYesterday.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dsRecords.Tables(2).Rows(0).Item("NewReturnsValueYesterday")).ToString("N2") & "  (" & dsRecords.Tables(2).Rows(0).Item("NewReturnsCountYesterday").ToString & ")"

                Me.txtNewInvoicesTodaytoday.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dsRecords.Tables(2).Rows(0).Item("NewInvoicesValueToday")).ToString("N2") & "  (" & dsRecords.Tables(2).Rows(0).Item("NewInvoicesCountToday").ToString & ")"

                Me.txtNewInvoicesYesterday.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dsRecords.Tables(2).Rows(0).Item("NewInvoicesValueYesterday")).ToString("N2") & "  (" & dsRecords.Tables(2).Rows(0).Item("NewInvoicesCountYesterday").ToString & ")"

            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try

    End Sub

#End Region

#Region "Chart"

    Private Sub DrawChart1()

        ' Reset runs before the settings are applied, because ValueField.Add appends to the field
        ' list on each draw.
        chart1.Reset()
        chart1.SmartAxisLabel = False
        chart1.Title = "Ageing Invoices"
        chart1.ValueField.Add("Total")
        ' The "{field}" placeholder is left in the text for the chart to fill per bar.
        chart1.ToolTipText = "Total Value " & My.Settings.CurrencySymbol & "{field}"
        chart1.XAxisText = "Days Outstanding on " & Now().ToString(settings.getDisplayDateformat)
        ' Bars are keyed by the Days column and sized by the Total column of the data the chart
        ' reads from dsRecords.
        chart1.XAxisField = "Days"
        chart1.ShowHorizontalGridLine = True
        chart1.ShowValueOnBar = True
        chart1.HorizontalAlignment = HorizontalAlignment.Right
        chart1.DataSource = dsRecords
        ' Clicking a bar raises BarClickHandler, which shows the clicked bar object's text.
        AddHandler chart1.BarClickHandler, AddressOf BarClickHandler
        chart1.Generate()
    End Sub


    Private Sub BarClickHandler(ByVal sender As Object, ByVal e As BarEventArgs)
        MessageBox.Show(e.BarObject.ToString())
    End Sub
#End Region

#Region "NavigationPage"

    Private Sub hyDocumentsRpt_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        ' The delivery-invoice report is opened for the sales ledger source with an empty string
        ' argument.
        Dim newPage As New ReportPage(gartara.ReportEnums.ReportKind.invoices_delivery, gartara.DocumentEnums.DocumentSource.SalesLedger, "")
        nav.Navigate(newPage)
    End Sub


    Private Sub Click_SaleReports(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        Dim newPage As New SalesReportPage2(SalesReportPage2.CustomerReports.Invoices)
        nav.Navigate(newPage)
    End Sub


    Private Sub Click_HyperLinkBadDebtsReport(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        ' Unlike the delivery report, the bad-debts report is passed 0 as its source argument.
        Dim newPage As New ReportPage(gartara.ReportEnums.ReportKind.invoices_bad_debts, 0, "")
        nav.Navigate(newPage)
    End Sub

#Region "GoToJournalPages"

    Private Sub HyperLink_InvoiceJournalPage(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        ' "SL" is the ledger code passed to the journal, account and ageing pages opened from
        ' here.
        Dim newPage As New JournalTransactionPage("SL")
        nav.Navigate(newPage)
    End Sub

    Private Sub HyperLink_ReturnsJournalPage(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        Dim newPage As New JournalRecordsPage("SL")
        nav.Navigate(newPage)
    End Sub


    Private Sub Nav_Shipping_SalesInvoices(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        ' The sales invoice page is opened with -1 as its argument.
        Dim newPage As New SalesInvoicePage(-1)
        nav.Navigate(newPage)

    End Sub

    Private Sub Nav_ReturnsNote(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        Dim newPage As New AccountReturnPage("SL")
        nav.Navigate(newPage)

    End Sub
#End Region

    Private Sub Click_NavCustomerList(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        Dim newPage As New AccountListPage("SL", "invoices")
        nav.Navigate(newPage)
        ' Marking the event handled stops the routed click from bubbling further up the tree.
        e.Handled = True

    End Sub

    Private Sub HyperLink_StatementsSummaryPage(sender As Object, e As RoutedEventArgs)
        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        Dim newPage As New InvoiceAgeingPage("SL")
        nav.Navigate(newPage)
        e.Handled = True
    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' The event source must be a TextBlock. Any other source fails the conversion and throws.
        Dim tb As TextBlock = e.Source
        tb.TextDecorations = TextDecorations.Underline

    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)

        Dim tb As TextBlock = e.Source
        ' Setting the decorations to Nothing removes the underline added on mouse enter.
        tb.TextDecorations = Nothing

    End Sub
#End Region

    Private Sub hyDocumentsRptReturns_Click(sender As Object, e As RoutedEventArgs)
        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        Dim newPage As New ReportPage(gartara.ReportEnums.ReportKind.returns_notes, 0, "")
        nav.Navigate(newPage)
    End Sub

    Private Sub hyInvoicesPaid_Click(sender As Object, e As RoutedEventArgs)
        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        ' The paid-invoices report gets "SL" as its third argument, where the other reports pass
        ' an empty string.
        Dim newPage As New ReportPage(gartara.ReportEnums.ReportKind.invoices_paid, 0, "SL")
        nav.Navigate(newPage)
    End Sub


    Private Sub BackKey_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
    End Sub

    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        saveIndexes()
    End Sub

    Private Sub saveIndexes()

    End Sub

End Class
