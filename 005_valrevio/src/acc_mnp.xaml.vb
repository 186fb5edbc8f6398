Option Compare Text

Imports System.IO
Imports System.ServiceModel.Channels
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports pelrirex

Public Class ActivitySummaryPage
    Private lf As Integer
    Private dtChartData As New DataTable
    Dim lp As Integer
    Dim pc As Integer
    ''' <summary>
    ''' These five flags are set by loadActivitySummary from the to-post counts, one per journal
    ''' kind, and each is True only when its count was above zero. The post* functions and
    ''' autoTransferPayments read them to decide which journals to transfer. They keep their last
    ''' values if a reload returns no tables.
    ''' </summary>
    Dim postSJ As Boolean
    Dim postPJ As Boolean
    Dim postSJR As Boolean
    Dim postPJR As Boolean
    Dim postPrePay As Boolean
    ''' <summary>
    ''' This is the running total of items waiting to be transferred across all journals.
    ''' loadActivitySummary resets it to zero before summing, so a reload never adds to an old
    ''' total. It feeds the "Transfer Primary Journals (n)" caption.
    ''' </summary>
    Dim trnCount As Integer = 0
#Region "Form Control"
    ''' <summary>
    ''' The status bar and the dated heading are filled first, then the server figures, then the
    ''' logo. A failure in the summary or the logo is logged inside its own method, so the other
    ''' steps still run.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        statBarSettings()

        ' The heading date uses the display format held in the application settings, not the
        ' culture default.
        Me.txtActivitySummary.Text = "Activity " & Now.ToString(settings.getDisplayDateformat)
        loadActivitySummary()
        loadLogo()
    End Sub

    ''' <summary>
    ''' The status bar is filled only from My.Settings and in-memory caches, with no server call.
    ''' </summary>
    Private Sub statBarSettings()
        lblStatusUser.Text = "User: " & My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"

        txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString

        ' An empty account name falls to the second branch, which shows a dark-red setup prompt.
        ' Both branches give the same database tooltip, so only the colour and text differ.
        If My.Settings.AccountName <> "" Then
            txtCompanyNameMain.Foreground = Brushes.Gray
            txtCompanyNameMain.Text = My.Settings.AccountName
            txtCompanyNameMain.ToolTip = "Company database file name: " & DataLayerStore.settingsDL.CurrentDB
        ElseIf My.Settings.AccountName = "" Then
            txtCompanyNameMain.Foreground = Brushes.DarkRed
            txtCompanyNameMain.Text = "Company Setup Required"
            txtCompanyNameMain.ToolTip = "Company database file name: " & DataLayerStore.settingsDL.CurrentDB
        End If
        'images
        imgStatusBarAppType.Stretch = Media.Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18
        imgStatusBarAppType.ToolTip = StringsSrv.AppType
    End Sub
    ''' <summary>
    ''' Close goes back through the navigation journal when there is an entry. Otherwise it opens a
    ''' new dashboard, so the page is never left with nowhere to go.
    ''' </summary>
    Private Sub mnuClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim NavigationService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
            Dim pgWelcome = New DashboardPage
            NavigationService.Navigate(pgWelcome)
        End If
    End Sub
    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub
    Private Sub mnuAdminHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub mnuAdminAbout_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim dlg2 = New frmAbout
        dlg2.Show()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    ''' <summary>
    ''' The help and toolbar buttons both open the accounts section of the manual, in a separate
    ''' non-modal window.
    ''' </summary>
    Private Sub getHelpFile()
        Dim hlpWindow As New ManualWindow(UserManual.AccountsIndex, Me.WindowTitle)
        hlpWindow.WindowStartupLocation = WindowStartupLocation.CenterScreen
        hlpWindow.Show()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim NavigationService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim pgWelcome = New DashboardPage
        NavigationService.Navigate(pgWelcome)
    End Sub
    ''' <summary>
    ''' The page is printed only when the user accepts the dialog.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim pdf As PrintDialog = New PrintDialog

        If pdf.ShowDialog().GetValueOrDefault() = True Then
            Dim pageMargin As Integer = 40
            ' The 40-unit margin is taken off each side. For example, a printable width of 816
            ' gives a content width of 816 - 80 = 736.
            Dim pageSize As Size = New Size(pdf.PrintableAreaWidth - pageMargin * 2, pdf.PrintableAreaHeight - pageMargin * 2)
            Try
                'build page
                pdf.PrintVisual(PrintWPFFunctions.getPrintGridVisual(Me.Title, mainGrid, grid1, pageMargin, pageSize), Me.Title)
            Catch ex As Exception
                ' The Finally block still runs after this Return, so the grid is put back to
                ' screen layout even when printing fails.
                ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
                Return
            Finally
                'remove print controls, add normal controls 
                PrintWPFFunctions.returnPrintGrid(mainGrid, grid1, 2, 1, 2)
            End Try
        End If

    End Sub
#End Region
#Region "Form Code"
#Region "Controls"
    ''' <summary>
    ''' KeepAlive is set before navigating, so this page instance stays in the navigation history
    ''' instead of being recreated when the user comes back. The cast means the event must come from
    ''' a TextBlock. The link turns dark red afterwards to mark it as visited.
    ''' </summary>
    Private Sub NavPurchaseLedgerInvoiceAgeing_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Dim cC As TextBlock = CType(e.Source, TextBlock)
        Me.KeepAlive = True
        Dim NavigationService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim nextPg = New InvoiceAgeingPage("PL")
        NavigationService.Navigate(nextPg)
        cC.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub
    ''' <summary>
    ''' This is the same pattern as the purchase ageing link, but it opens the ageing page for the
    ''' "SL" ledger.
    ''' </summary>
    Private Sub NavSalesLedgerInvoiceAgeing_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Dim cC As TextBlock = CType(e.Source, TextBlock)
        Me.KeepAlive = True
        Dim NavigationService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim nextPg = New InvoiceAgeingPage("SL")
        NavigationService.Navigate(nextPg)
        cC.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub
    Private Sub NavBankPaymentsPayments_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Dim cC As TextBlock = CType(e.Source, TextBlock)
        Me.KeepAlive = True
        Dim NavigationService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim nextPg = New BankTransactionPage
        NavigationService.Navigate(nextPg)
        cC.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub
    Private Sub NavSalesLedgerInvoicePayments_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Dim cC As TextBlock = CType(e.Source, TextBlock)
        Me.KeepAlive = True
        Dim NavigationService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        ' The sales and purchase payment links open the same report kind. Only the ledger code
        ' "SL" or "PL" differs.
        Dim nextPg = New ReportPage(gartara.ReportEnums.ReportKind.Sched_Rcpt_Pymt_Mth, 0, "SL")
        NavigationService.Navigate(nextPg)
        cC.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub
    Private Sub NavPurchaseLedgerInvoicePayments_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Dim cC As TextBlock = CType(e.Source, TextBlock)
        Me.KeepAlive = True
        Dim NavigationService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim nextPg = New ReportPage(gartara.ReportEnums.ReportKind.Sched_Rcpt_Pymt_Mth, 0, "PL")
        NavigationService.Navigate(nextPg)
        cC.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The whole summary comes from one service call, which returns a DataSet. Table 0 holds sales
    ''' figures, table 1 purchase figures, table 2 bank debits and credits, and table 3 the counts
    ''' still to post. Only row 0 of each table is read. Any exception, including one from the
    ''' service, is caught at the end and logged, which leaves the labels as they were.
    ''' </summary>
    Private Sub loadActivitySummary()
        Try
            trnCount = 0
            Dim dt As New DataSet
            Dim prcit = globals4.ChannelFactoryA.CreateChannel()
            Try
                dt = prcit.activitySummary3(My.Settings.AccountID, My.Settings.UserID, valrevio.globals1.m_UserS)
                ' The channel is closed on success and aborted on any failure. The error is then
                ' rethrown, so the outer handler logs it instead of the page showing partial data.
                CType(prcit, IChannel).Close()
            Catch
                CType(prcit, IChannel).Abort()
                Throw
            End Try
            ' With no tables returned, every label, flag and the transfer button keep their
            ' previous state. Only trnCount has already been reset.
            If dt.Tables.Count > 0 Then
                ' Each value label reads as currency symbol, amount with two decimals, then count
                ' in brackets. For example, a symbol of "£", a value of 1234.5 and a count of 3
                ' give "£1,234.50  (3)".
                txtSIJtoday.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dt.Tables(0).Rows(0)("SIJTodayVal")).ToString("N2") & "  (" & dt.Tables(0).Rows(0)("SIJTodayCount").ToString & ")"
                txtSIJYesterday.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dt.Tables(0).Rows(0)("SIJYesterdayVal")).ToString("N2") & "  (" & dt.Tables(0).Rows(0)("SIJYesterdayCount").ToString & ")"

                txtSJInvoicesLessThan30Days.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dt.Tables(0).Rows(0)("InvoicesAgeing30Days")).ToString("N2") & "  (" & dt.Tables(0).Rows(0)("intInvoicesAgeing30DaysCount").ToString & ")"
                ' The over-30-days figure is the total minus the under-30 part. A total of 5000
                ' with 1200 under 30 days and counts 10 and 4 shows "+ £3,800.00  (6)".
                txtSJInvoicesMoreThan30Days.Text = "+ " & My.Settings.CurrencySymbol & Convert.ToDecimal(dt.Tables(0).Rows(0)("TotalInvoicesAgeing") - dt.Tables(0).Rows(0)("InvoicesAgeing30Days")).ToString("N2") & "  (" & (dt.Tables(0).Rows(0)("TotalInvoicesCount") - dt.Tables(0).Rows(0)("intInvoicesAgeing30DaysCount")).ToString & ")"

                txtPIJtoday.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dt.Tables(1).Rows(0)("PIJTodayVal")).ToString("N2") & "  (" & dt.Tables(1).Rows(0)("PIJTodayCount").ToString & ")"
                txtPIJYesterday.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dt.Tables(1).Rows(0)("PIJYesterdayVal")).ToString("N2") & "  (" & dt.Tables(1).Rows(0)("PIJYesterdayCount").ToString & ")"

                txtPJInvoicesLessThan30Days.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dt.Tables(1).Rows(0)("InvoicesAgeing30DaysPJ")).ToString("N2") & "  (" & dt.Tables(1).Rows(0)("intInvoicesAgeing30DaysPJCount").ToString & ")"
                ' The purchase ageing split uses the same subtraction, on the PJ-suffixed columns
                ' of table 1.
                txtPJInvoicesMoreThan30Days.Text = "+ " & My.Settings.CurrencySymbol & Convert.ToDecimal(dt.Tables(1).Rows(0)("TotalInvoicesAgeingPJ") - dt.Tables(1).Rows(0)("InvoicesAgeing30DaysPJ")).ToString("N2") & "  (" & (dt.Tables(1).Rows(0)("TotalInvoicesCountPJ") - dt.Tables(1).Rows(0)("intInvoicesAgeing30DaysPJCount")).ToString & ")"

                'Bank today 
                txtBankSumDRToday.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dt.Tables(2).Rows(0)("bankDRToday")).ToString("N2") & "  (" & dt.Tables(2).Rows(0)("bankDRTodayCount").ToString & ")"
                ' Bank debits and credits for today and yesterday come from table 2 and use the
                ' same value-and-count format.
                txtBankSumDRYesterday.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dt.Tables(2).Rows(0)("bankDRYesterday")).ToString("N2") & "  (" & dt.Tables(2).Rows(0)("bankDRYesterdayCount").ToString & ")"

                txtBankSumCRToday.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dt.Tables(2).Rows(0)("bankCRToday")).ToString("N2") & "  (" & dt.Tables(2).Rows(0)("bankCRTodayCount").ToString & ")"
                txtBankSumCRYesterday.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dt.Tables(2).Rows(0)("bankCRYesterday")).ToString("N2") & "  (" & dt.Tables(2).Rows(0)("bankCRYesterdayCount").ToString & ")"

                'to post
                Dim pPPSup As Boolean = False
                ' Both per-ledger counters start at zero, so a ledger with nothing to post shows
                ' "0".
                Dim trnToPostCountPJ As Integer
                Dim trnToPostCountSJ As Integer
                ' Sales invoices and sales returns are added into one sales count, and each also
                ' sets its own flag. For example, SJToPost 3 and SJRJToPost 2 show "5", add 5 to
                ' trnCount, and set both postSJ and postSJR.
                If Convert.ToInt32(dt.Tables(3).Rows(0)("SJToPost")) > 0 Then
                    trnCount += dt.Tables(3).Rows(0)("SJToPost")
                    trnToPostCountSJ = CInt(dt.Tables(3).Rows(0)("SJToPost"))
                    pPPSup = True : postSJ = True
                Else
                    postSJ = False
                End If
                If Convert.ToInt32(dt.Tables(3).Rows(0)("SJRJToPost")) > 0 Then
                    trnCount += dt.Tables(3).Rows(0)("SJRJToPost")
                    trnToPostCountSJ += dt.Tables(3).Rows(0)("SJRJToPost")
                    pPPSup = True : postSJR = True
                Else
                    postSJR = False
                End If
                txtSJToPost.Text = trnToPostCountSJ.ToString

                ' Purchase invoices and purchase returns follow the same rule, summed into
                ' txtPJToPost.
                If Convert.ToInt32(dt.Tables(3).Rows(0)("PJToPost")) > 0 Then
                    trnCount += dt.Tables(3).Rows(0)("PJToPost")
                    trnToPostCountPJ = CInt(dt.Tables(3).Rows(0)("PJToPost"))
                    pPPSup = True : postPJ = True
                Else
                    postPJ = False
                End If
                If Convert.ToInt32(dt.Tables(3).Rows(0)("PJRJToPost")) > 0 Then
                    trnCount += dt.Tables(3).Rows(0)("PJRJToPost")
                    trnToPostCountPJ += dt.Tables(3).Rows(0)("PJRJToPost")
                    pPPSup = True : postPJR = True
                Else
                    postPJR = False
                End If
                txtPJToPost.Text = trnToPostCountPJ.ToString
                Dim uri_s As String = Nothing
                ' Prepayments count toward trnCount and set postPrePay. The bank label shows the
                ' raw column value even when it is zero.
                If Convert.ToInt32(dt.Tables(3).Rows(0)("ToPostPrePayments")) > 0 Then
                    trnCount += dt.Tables(3).Rows(0)("ToPostPrePayments")
                    pPPSup = True : postPrePay = True
                Else
                    postPrePay = False
                End If
                txtBankToPost.Text = dt.Tables(3).Rows(0)("ToPostPrePayments").ToString

                ' pPPSup is True when any of the five counts is positive. That enables the
                ' transfer button with the coloured icon; otherwise the button is disabled with
                ' the grey icon.
                If pPPSup Then
                    btnBalancePayment.IsEnabled = True
                    uri_s = "pack://application:,,,/pelrirex;component/images/favourites.png"
                    imgbtnBalancePayment.Source = TryCast(New ImageSourceConverter().ConvertFromString(uri_s), ImageSource)
                Else
                    btnBalancePayment.IsEnabled = False
                    uri_s = "pack://application:,,,/pelrirex;component/images/favourites_grey.png"
                    imgbtnBalancePayment.Source = TryCast(New ImageSourceConverter().ConvertFromString(uri_s), ImageSource)
                End If
                ' The caption shows the grand total. For example, sales 5, purchases 4 and
                ' prepayments 1 give "Transfer Primary Journals (10)".
                txtTransferPrimaryJournals.Text = "Transfer Primary Journals (" & trnCount.ToString & ")"
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' The cached company logo is used when present. Otherwise default_logo.jpg is loaded from the
    ''' images folder beside the executable. A missing file or bad image is logged, not raised.
    ''' </summary>
    Private Sub loadLogo()
        Try 'company logo
            Dim logoImage As Byte() = AttributeCache.CompanyLogo
            If Not logoImage Is Nothing Then
                imgDefImage.Stretch = Media.Stretch.None
                imgDefImage.Source = ImageCache.FromImageBytes(logoImage)
            Else
                ' Create source from URI.
                Dim bi As New BitmapImage
                ' UriSource must be set between BeginInit and EndInit for the BitmapImage to load
                ' it. The path is built as an absolute path, which Uri requires here.
                bi.BeginInit()
                bi.UriSource = New Uri(IO.Path.Combine(My.Application.Info.DirectoryPath, "images", "default_logo.jpg"))
                bi.EndInit()
                imgDefImage.Stretch = Media.Stretch.None
                imgDefImage.Source = bi
                imgDefImage.ToolTip = "Default logo image"
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Logo"), ex, False)
        End Try
    End Sub

    Private Sub MouseUp_NavCompanyPage(sender As Object, e As MouseButtonEventArgs)
        Dim NavigationService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim pgWelcome = New CompanySettingsPage
        NavigationService.Navigate(pgWelcome)
    End Sub
    ''' <summary>
    ''' This hover pair underlines a link text on enter and clears the decoration on leave. Both
    ''' handlers expect a TextBlock as the event source.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim cC As TextBlock = CType(e.Source, TextBlock)
        cC.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim cC As TextBlock = CType(e.Source, TextBlock)
        cC.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' The chart page is opened on the Journals category.
    ''' </summary>
    Private Sub Click_JournalCharts(sender As Object, e As RoutedEventArgs)
        Dim NavigationService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim pgChart = New TrendChartPage(gartara.ReportEnums.ChartMainCategories.Journals)
        NavigationService.Navigate(pgChart)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The accounts screens this summary leads to, by the Tag of the clicked link.
    ''' </summary>
    Private Sub Click_NavHub(sender As Object, e As RoutedEventArgs)
        ' The page starts as Nothing, so a Tag matching no case passes Nothing to Navigate.
        Dim pg As Page = Nothing
        ' With Option Compare Text the string cases match without regard to case, so a Tag of "sl"
        ' also opens the sales summary.
        Select Case CType(sender, Hyperlink).Tag.ToString
            Case "SL" : pg = New ActivitySummaryPage2
            Case "PL" : pg = New PurchaseLedgerSummaryPage
            Case "Bank" : pg = New AccountActivityPage
            Case "GL" : pg = New GlAccountActivityPage
            Case "Post" : pg = New AccGlPostPage
            Case "GJ" : pg = New GeneralJournalPage
            Case "Comparison" : pg = New AccountComparisonPage
            Case "Defaults" : pg = New AccountDefaultsPage
            Case "Attributes" : pg = New AccountAttributesPage
            Case "Tax" : pg = New TaxLocationPage
            Case "VAT" : pg = New VatReturnPage
            Case "Currencies" : pg = New ForeignAgeingLossGainPage
        End Select
        ' KeepAlive keeps this instance in history, so going back returns to the same page object.
        Me.KeepAlive = True
        NavigationService.Navigate(pg)
        e.Handled = True
    End Sub

    Private Sub MouseUp_NavPrePayments(sender As Object, e As MouseButtonEventArgs)
        ' The second argument of Navigate is the navigation state object; here it is simply True.
        NavigationService.Navigate(New PrePaymentsPage, True)
    End Sub
    Private Sub MouseUp_NavSalesVouchersJournal(sender As Object, e As MouseButtonEventArgs)
        NavigationService.Navigate(New SalesVouchersPage(0), True)
    End Sub
    ''' <summary>
    ''' The journal dialog is centred on the primary screen. For example, a 1080-high screen and a
    ''' 600-high dialog give Top = 240. The summary is reloaded only when the dialog returns True
    ''' and its cancel flag is not set, so the counts reflect what was just posted.
    ''' </summary>
    Private Sub MouseUp_NavDebitNoteJournal(sender As Object, e As MouseButtonEventArgs)
        Dim dlg2 = New acc_ledger_trs_dlg(True, gartara.ReportEnums.journalName.Debit_Note)
        dlg2.Top = (SystemParameters.PrimaryScreenHeight - dlg2.Height) / 2
        dlg2.Left = (SystemParameters.PrimaryScreenWidth - dlg2.Width) / 2
        dlg2.Title = StringsA.JRNNameDebitNotes
        dlg2.strRoundDec = "N2"

        Dim dlg2res = dlg2.ShowDialog
        If dlg2res.GetValueOrDefault = True Then
            If dlg2.cancel = True Then
                Return
            Else
                loadActivitySummary()
            End If
        End If
    End Sub
    ''' <summary>
    ''' The purchase journal dialog follows the same centring and reload rule, but its title is the
    ''' fixed text "Transfer Summary".
    ''' </summary>
    Private Sub MouseUp_NavPurchaseJournal(sender As Object, e As MouseButtonEventArgs)
        Dim dlg2 = New acc_ledger_trs_dlg(True, gartara.ReportEnums.journalName.Purchasing)
        dlg2.Top = (SystemParameters.PrimaryScreenHeight - dlg2.Height) / 2
        dlg2.Left = (SystemParameters.PrimaryScreenWidth - dlg2.Width) / 2
        dlg2.Title = "Transfer Summary"
        dlg2.strRoundDec = "N2"

        Dim dlg2res = dlg2.ShowDialog
        If dlg2res.GetValueOrDefault = True Then
            If dlg2.cancel = True Then
                Return
            Else
                loadActivitySummary()
            End If
        End If
    End Sub
    ''' <summary>
    ''' The credit note dialog works the same way and takes its title from StringsA.
    ''' </summary>
    Private Sub MouseUp_NavCreditJournal(sender As Object, e As MouseButtonEventArgs)
        Dim dlg2 = New acc_ledger_trs_dlg(True, gartara.ReportEnums.journalName.Credit_Note)
        dlg2.Top = (SystemParameters.PrimaryScreenHeight - dlg2.Height) / 2
        dlg2.Left = (SystemParameters.PrimaryScreenWidth - dlg2.Width) / 2
        dlg2.Title = StringsA.JRNNameCreditNotes
        dlg2.strRoundDec = "N2"

        Dim dlg2res = dlg2.ShowDialog
        If dlg2res.GetValueOrDefault = True Then
            If dlg2.cancel = True Then
                Return
            Else
                loadActivitySummary()
            End If
        End If
    End Sub
    ''' <summary>
    ''' The sales journal dialog works the same way and reloads the summary after a confirmed,
    ''' uncancelled run.
    ''' </summary>
    Private Sub MouseUp_NavSalesJournal(sender As Object, e As MouseButtonEventArgs)
        Dim dlg2 = New acc_ledger_trs_dlg(True, gartara.ReportEnums.journalName.Sales_Ledger)
        dlg2.Top = (SystemParameters.PrimaryScreenHeight - dlg2.Height) / 2
        dlg2.Left = (SystemParameters.PrimaryScreenWidth - dlg2.Width) / 2
        dlg2.Title = StringsA.JRNNameSales
        dlg2.strRoundDec = "N2"

        Dim dlg2res = dlg2.ShowDialog
        If dlg2res.GetValueOrDefault = True Then
            If dlg2.cancel = True Then
                Return
            Else
                loadActivitySummary()
            End If
        End If
    End Sub
#End Region
#Region "Transactions"
    ''' <summary>
    ''' Journals are posted in a fixed order: sales, sales returns, purchases, purchase returns,
    ''' then prepayments. The chain stops at the first failure, and the status label names the
    ''' journal that failed. Earlier journals that already succeeded are not reloaded, since the
    ''' reload at the end is reached only when every step passes.
    ''' </summary>
    Private Sub btnTransferPayments_Click(sender As Object, e As RoutedEventArgs)
        If Not postSales() Then
            lblStatusUser.Text = StringsA.JRNNameSales & " - " & StringsE.TrnFailedAtServer
            Return
        End If
        If Not postSalesReturns() Then
            lblStatusUser.Text = StringsA.JRNNameCreditNotes & " - " & StringsE.TrnFailedAtServer
            Return
        End If
        If Not postPurchasing() Then
            lblStatusUser.Text = StringsA.JRNNamePurchasing & " - " & StringsE.TrnFailedAtServer
            Return
        End If
        If Not postPurchasingReturns() Then
            lblStatusUser.Text = StringsA.JRNNameDebitNotes & " - " & StringsE.TrnFailedAtServer
            Return
        End If
        ' autoTransferPayments writes its own status text, so no message is set here.
        If Not autoTransferPayments() Then Return

        'reload to sync button
        loadActivitySummary()
    End Sub
    ''' <summary>
    ''' A JournalTrs is built for the sales journal and its btnMakePayment_Click is called directly.
    ''' That result decides whether the chain goes on. With postSJ False nothing is posted and True
    ''' is returned, so later journals still run.
    ''' </summary>
    Private Function postSales()
        If postSJ Then
            Dim dlg2 = New JournalTrs(True, gartara.ReportEnums.journalName.Sales_Ledger)
            Return dlg2.btnMakePayment_Click
        End If
        Return True
    End Function
    ''' <summary>
    ''' This follows the same rule for credit notes, gated by postSJR.
    ''' </summary>
    Private Function postSalesReturns()
        If postSJR Then
            Dim dlg2 = New JournalTrs(True, gartara.ReportEnums.journalName.Credit_Note)
            Return dlg2.btnMakePayment_Click
        End If
        Return True
    End Function
    ''' <summary>
    ''' This follows the same rule for purchasing, gated by postPJ.
    ''' </summary>
    Private Function postPurchasing()
        If postPJ Then
            Dim dlg2 = New JournalTrs(True, gartara.ReportEnums.journalName.Purchasing)
            Return dlg2.btnMakePayment_Click
        End If
        Return True
    End Function
    ''' <summary>
    ''' This follows the same rule for debit notes, gated by postPJR.
    ''' </summary>
    Private Function postPurchasingReturns()
        If postPJR Then
            Dim dlg2 = New JournalTrs(True, gartara.ReportEnums.journalName.Debit_Note)
            Return dlg2.btnMakePayment_Click
        End If
        Return True
    End Function
    ''' <summary>
    ''' The function returns True when there are no prepayments to post. It returns False without
    ''' any status message when the user lacks the company-settings update permission.
    ''' </summary>
    Private Function autoTransferPayments() As Boolean
        Try

            If postPrePay Then
                If Not UserPermissions.CompanySettingsUpdate Then Return False

                Me.Cursor = Cursors.Wait
                Dim result As Integer
                Dim prcIT = globals3.ChannelFactoryS.CreateChannel()
                Try
                    result = prcIT.AutoPayUnpostedPrePayments(StringsA.JRNNamePrePayments, My.Settings.UserID, valrevio.globals1.m_UserS)
                    CType(prcIT, IChannel).Close()
                Catch
                    CType(prcIT, IChannel).Abort()
                    Throw
                End Try
                ' This reset is skipped when the call throws, which is why the Catch block also
                ' restores the arrow cursor.
                Me.Cursor = Cursors.Arrow

                ' The server result is read as follows: 4 means no transfer records were found;
                ' any other value from 0 to 98 is a failure; anything else, negative or 99 and
                ' above, is success. For example, 4 returns at the first check, 12 fails at the
                ' second, and 100 reports the record as updated.
                If result = 4 Then
                    lblStatusUser.Text = StringsA.JRNNamePrePayments & " - No Transfer records found. Check if bank accounts are linked to payment method"
                    Return False
                End If
                If result >= 0 And result < 99 Then
                    lblStatusUser.Text = StringsA.JRNNamePrePayments & " - " & StringsE.TrnFailedAtServer
                    Return False
                Else
                    lblStatusUser.Text = Strings1.RecordUpdated
                    Return True
                End If
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Me.Title), ex, False)
            Return False
        End Try
        Return True
    End Function

#End Region
#End Region

    Private Sub BackKey_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
    End Sub
    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        saveIndex()
    End Sub
    Private Sub saveIndex()

    End Sub
End Class
