' Shows a warehouse activity report for one day or one month, filtered by transaction type, and
' links to other inventory pages. On load the page restores the interval mode and filter index
' saved per user in the registry, fills the filter list, and then runs a single report query
' through loadPage; lf stays 0 during setup so control events raised by it don't each reload.
' Date, interval and filter changes all lead to loadPage, which fills dtRecords from a service
' channel. Print, clipboard, Excel and the row links all read dtRecords. Option Compare Text makes
' the Tag matches in HyperLinkNavPage_Click case-insensitive.
Option Compare Text

Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports gartara
Imports pelrirex

Public Class InventoryMainPage
    ''' <summary>
    ''' Result of the last successful report query; replaced as a whole on each reload, and its row
    ''' order is what MouseUp_HyperLinkKey indexes with the selected position.
    ''' </summary>
    Private dtRecords As New DataTable
    ''' <summary>
    ''' Reload guard: 0 while code is changing controls, so the filter and date change handlers skip
    ''' loadPage; 1 once setup is done and user changes should refresh the report.
    ''' </summary>
    Private lf As Integer
    ''' <summary>
    ''' Passed with tillDate into settings.DateInterval on every load; reset to Now whenever the
    ''' interval mode or filter changes.
    ''' </summary>
    Private fromDate As Date = Now
    Private tillDate As Date = Now
    ''' <summary>
    ''' Runs again each time the page is shown, including on return from a page opened by a row
    ''' link.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            ' KeepAlive is set only by the row links; when the kept instance comes back into view,
            ' its controls and data are left as they were instead of being reloaded.
            If KeepAlive Then
                Exit Sub
            End If
            ' Held at 0 until everything below is set, so the restored index and date don't each
            ' trigger a reload; the single loadPage call then runs after lf is set to 1.
            lf = 0
            ' Must run before the saved index is applied, or SelectedIndex would point into an
            ' empty list.
            loadTrnTypes()
            Dim key As Microsoft.Win32.RegistryKey
            ' Saved as strings by saveKeys, e.g. "True" and "3", which Convert turns back into
            ' True and 3; a missing value gives 0, which means day mode and the *All Transactions*
            ' entry.
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not key Is Nothing Then
                chkMonthInterval.IsChecked = Convert.ToBoolean(key.GetValue("month", 0))
                cmbMainFilter.SelectedIndex = Convert.ToInt32(key.GetValue("index", 0))
                key.Close()
            End If
            ' Needs the restored checkbox state to choose the day or month format.
            setDateFormat()
            statBarSettings()
            DatePickerTransaction.SelectedDate = Now
            txtActivitySummary.Text = "Warehouse Activity "
            lf = 1
            loadPage()
            DatePickerTransaction.Focus()
        Catch ex As System.Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub
    Private Sub statBarSettings()
        lblStatusUser.Text = "User: " & My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"
        txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString
        imgStatusBarAppType.Stretch = Media.Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18()
        imgStatusBarAppType.ToolTip = StringsSrv.AppType()
    End Sub
    Private Sub mnuClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        NavigateBack()
    End Sub
    Private Sub mnuExit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub
    Private Sub mnuAdminHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub mnuAdminAbout_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim f As New frmAbout
        f.Show()
    End Sub
    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    ''' <summary>
    ''' Opens the inventory section of the manual as a separate non-modal window centred on screen.
    ''' </summary>
    Private Sub getHelpFile()
        Dim F As New ManualWindow(UserManual.InventoryIndex, WindowTitle)
        F.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        F.Show()
    End Sub
    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        NavigateBack()
    End Sub
    ''' <summary>
    ''' Discards every earlier back entry before going to the dashboard, so Back can't return to
    ''' pages opened before this one.
    ''' </summary>
    Private Sub NavigateBack()
        Dim ns As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        While ns.CanGoBack
            ns.RemoveBackEntry()
        End While
        Dim MyPage As New DashboardPage
        ns.Navigate(MyPage)
    End Sub
    Private Sub btnPrintDatatable_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        stdprint()
    End Sub
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Copies the rows as they stand after the last successful load, not whatever a failed
        ' reload may have attempted.
        Clipboard.SetDataObject(Strings2.TableToString(dtRecords, True), True)
    End Sub
    Private Sub stdprint()
        Dim iPrintGrid As New PrintGrids
        ' The print job gets its own copy of the table, so a reload during printing can't change
        ' the rows being printed.
        iPrintGrid.SourceTable = dtRecords.Copy
        ' The subtitle joins the summary caption and the filter text, e.g. "Warehouse Activity  -
        ' *All Transactions*"; the interval line reuses the caption built by loadPage.
        iPrintGrid.PrintDatatable(Title, txtActivitySummary.Text & " - " & cmbMainFilter.Text, Strings1.DateInterval(txtInterval.Text), Strings1.RecordsFound(dtRecords.Rows.Count), False, False, 2, 0)
    End Sub
    Private Sub btnExcelDatatable_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        stdexcel()
    End Sub
    Private Sub stdexcel()
        Dim iExcelPrintData As New ExcelPrintData
        iExcelPrintData.CopyToExcel(dtRecords, "")
    End Sub
    ''' <summary>
    ''' Sets the first argument of the strFormat2 resource provider; Refresh re-runs the provider so
    ''' bindings that use it pick up the new format.
    ''' </summary>
    Private Sub setDateFormat()
        Dim d As System.Windows.Data.ObjectDataProvider = Me.Resources("strFormat2")
        If chkMonthInterval.IsChecked = False Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"
            d.MethodParameters(0) = settings.getDisplayDateformat
        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"
            ' Month mode shows a full month name, two spaces, and a four-digit year.
            d.MethodParameters(0) = "MMMM  yyyy"
        End If
        d.Refresh()
    End Sub
    Private Sub chkMonthInterval_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' lf is 0 while the picker date is reset, so the two SelectedDateChanged events caused by
        ' clearing and restoring it don't query; the single loadPage after lf returns to 1 uses
        ' the new mode.
        lf = 0
        fromDate = Now
        tillDate = Now
        setDateFormat()
        Dim v = DatePickerTransaction.SelectedDate
        ' Clearing and restoring the same date makes the picker show it again under the format
        ' just set.
        DatePickerTransaction.SelectedDate = Nothing
        DatePickerTransaction.SelectedDate = v
        lf = 1
        loadPage()
        e.Handled = True
    End Sub
    Private Sub cmbMainFilter_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' During Page_Loaded both filling the list and restoring the index raise this event; they
        ' are ignored here so that only the one load at the end of setup runs.
        If lf = 0 Then
            e.Handled = True
            Exit Sub
        End If
        fromDate = Now
        tillDate = Now
        loadPage()
    End Sub
    ''' <summary>
    ''' The list is built from a copy of the shared codes table, so the extra row never reaches
    ''' other users of that table.
    ''' </summary>
    Private Sub loadTrnTypes()
        cmbMainFilter.SelectedValuePath = "TransactionTypeID"
        cmbMainFilter.DisplayMemberPath = "TransactionType"
        Dim dr As DataRow
        Dim dt = InventoryTransactionCodes.Copy
        dr = dt.NewRow
        ' ID 0 at position 0 is the "all" choice; this value is what loadPage sends as the type
        ' filter, and position 0 is also the default restored index.
        dr("TransactionTypeID") = 0
        dr("TransactionType") = "*All Transactions*"
        dt.Rows.InsertAt(dr, 0)
        ' Marks the inserted row as unchanged so the copy carries no pending edits.
        dt.AcceptChanges()
        cmbMainFilter.ItemsSource = dt.DefaultView
    End Sub
    Private Sub loadPage()
        Dim iOP As IOperations = Nothing
        Try
            Dim dt As New serviceDataContracts.glData
            ' When no interval can be built from the picker, the method returns here: the previous
            ' rows and captions stay, and Finally only resets the cursor because no channel exists
            ' yet.
            If settings.DateInterval(DatePickerTransaction, dt, Convert.ToBoolean(chkMonthInterval.IsChecked), fromDate, tillDate, False) = False Then
                Exit Sub
            End If
            Cursor = Cursors.Wait
            iOP = ChannelFactoryOp.CreateChannel
            ' A fresh channel is opened for each query and closed right after the call returns.
            dtRecords = iOP.rptInvDebitCreditSummary(dt, False, cmbMainFilter.SelectedValue, My.Settings.UserID, m_UserS)
            CType(iOP, Channels.IChannel).Close()
            ' The hidden ID columns stay in the table: MouseUp_HyperLinkKey still reads TypeID
            ' from it.
            dtRecords.Columns("KeyID").ColumnMapping = MappingType.Hidden
            dtRecords.Columns("TypeID").ColumnMapping = MappingType.Hidden
            lv1.DataContext = dtRecords
            txtCaptionText.Text = Strings1.RecordsFound(dtRecords.Rows.Count)
            txtInterval.Text = Strings2.DateCaption(dt.fromDate, dt.tillDate)
        Catch ex As System.Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        Finally
            Cursor = Cursors.Arrow
            ' If the call or the lines after it threw before Close completed, the channel is still
            ' open and is aborted here instead of being left open.
            If iOP IsNot Nothing AndAlso CType(iOP, Channels.IChannel).State <> CommunicationState.Closed Then
                CType(iOP, Channels.IChannel).Abort()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' The prev/next buttons and manual picks both reach loadPage through this event.
    ''' </summary>
    Private Sub DatePickerTransaction_SelectedDateChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If
        loadPage()
    End Sub
    Private Sub btnPreviousDay_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Not DatePickerTransaction.SelectedDate.HasValue Then
            Exit Sub
        End If
        ' Day mode steps one day; month mode steps one calendar month, and AddMonths clamps the
        ' day, so the 31st going back one month lands on the last day of the previous month. The
        ' new date reloads through SelectedDateChanged.
        If chkMonthInterval.IsChecked = False Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(-1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(-1)
        End If
    End Sub
    Private Sub btnNextDay_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Not DatePickerTransaction.SelectedDate.HasValue Then
            Exit Sub
        End If
        If chkMonthInterval.IsChecked = False Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(+1)
        End If
    End Sub
    Private Sub lv1_SelectionChanged(ByVal Sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub
    Private Sub MouseUp_HyperLinkItemNumber(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' The clicked text itself is passed as the item number to the item report page.
        Dim s As TextBlock = e.Source
        Dim iValue As String = s.Text
        ' Keeps this instance in the navigation history, so Back returns to it with its report
        ' intact.
        KeepAlive = True
        Dim ns As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim MyPage As New ReportComboPage(ReportEnums.RptCombo3.cmbInventory3, iValue)
        ns.Navigate(MyPage)
        s.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub
    Private Sub MouseUp_HyperLinkKey(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim s As TextBlock = e.Source
        ' Tag holds the reference ID of the clicked row; 0 means the row has no linked document.
        Dim iValue As Integer = s.Tag
        KeepAlive = True
        If iValue = 0 Then
            MessageBox.Show("This Transaction does not have a searchable Reference", Title)
            Exit Sub
        End If
        ' The row is taken from the list's selected position, so this relies on the clicked line
        ' being selected and on dtRecords still being in displayed order. Type values not listed
        ' below, such as 1, do nothing.
        Select Case CInt(dtRecords.Rows(lv1.SelectedIndex).Item("TypeID"))
            Case 2
                KeepAlive = True
                Dim ns As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
                Dim MyPage As New ProdItemOrderPage(0, iValue)
                ns.Navigate(MyPage)
                s.Foreground = Brushes.DarkRed
                e.Handled = True
            Case 3 To 4
                KeepAlive = True
                Dim ns As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
                Dim MyPage As New ProdItemOrderPage(0, iValue)
                ns.Navigate(MyPage)
                s.Foreground = Brushes.DarkRed
                e.Handled = True
            Case 5
                MessageBox.Show("This Transaction does not have a searchable Reference", Title)
                Exit Sub
            Case 6
                KeepAlive = True
                Dim ns As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
                Dim MyPage As New ShipmentRecordPage(iValue)
                ns.Navigate(MyPage)
                s.Foreground = Brushes.DarkRed
                e.Handled = True
            Case 7 ' if picking lists
                ' The sign of Quantity picks the journal kind: below zero opens it as "PL", above
                ' zero as "SL"; a zero quantity opens nothing.
                If dtRecords.Rows(lv1.SelectedIndex).Item("Quantity") < 0 Then
                    KeepAlive = True
                    Dim ns As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
                    Dim MyPage As New NoteJournalCopyPage(iValue, "PL", False)
                    ns.Navigate(MyPage)
                    s.Foreground = Brushes.DarkRed
                    e.Handled = True
                ElseIf dtRecords.Rows(lv1.SelectedIndex).Item("Quantity") > 0 Then
                    KeepAlive = True
                    Dim ns As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
                    Dim MyPage As New NoteJournalCopyPage(iValue, "SL", False)
                    ns.Navigate(MyPage)
                    s.Foreground = Brushes.DarkRed
                    e.Handled = True
                End If
            Case 8
                KeepAlive = True
                Dim ns As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
                Dim MyPage As New SalesOrderLinePage(iValue, False)
                ns.Navigate(MyPage)
                s.Foreground = Brushes.DarkRed
                e.Handled = True

        End Select

    End Sub
    ''' <summary>
    ''' Together with MouseEnter these give the text links a hover underline.
    ''' </summary>
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim s As TextBlock = e.Source
        s.TextDecorations = Nothing
    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim s As TextBlock = e.Source
        s.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub lnkBarcodes_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim iBarCodeLabels As New frmBarCodeLabels
        iBarCodeLabels.ShowDialog()
    End Sub

    Private Sub hyDocumentsRpt_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim ns As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim MyPage As New ReportPage(ReportEnums.ReportKind.rptInventoryOperativeDocuments, DocumentEnums.DocumentSource.Inventory, "")
        ns.Navigate(MyPage)
    End Sub
    Private Sub HyperLinkTransferPage_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim ns As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim MyPage As New BatchTransferPage("")
        ns.Navigate(MyPage)
    End Sub
    Private Sub Click_StockList(sender As Object, e As RoutedEventArgs)
        Dim ns As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim MyPage As New StockTakePage(False, 0, "")
        ns.Navigate(MyPage)
    End Sub
    Private Sub HyperLinkDebit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim ns As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim MyPage As New StockBatchPage("Debit", "")
        ns.Navigate(MyPage)
    End Sub
    Private Sub HyperLinkCredit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim ns As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim MyPage As New StockBatchPage("Credit", "")
        ns.Navigate(MyPage)
    End Sub
    ''' <summary>The hub's links to the inventory screens that open without an item, named by Tag.</summary>
    Private Sub HyperLinkNavPage_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim ns As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        ' Tags that match no case leave the page where it is.
        Select Case CType(sender, Hyperlink).Tag.ToString
            Case "stocktakes" : ns.Navigate(New StockTakePage2)
            Case "items" : ns.Navigate(New ItemDetailsPage("newrecordmode"))
            Case "warehouses" : ns.Navigate(New InventoryIndexPage)
            Case "consignment" : ns.Navigate(New WarehouseIndexPage)
            Case "receiving" : ns.Navigate(New InventoryReceivingPage)
            Case "assemblies" : ns.Navigate(New InventoryAssyIndexPage)
            Case "importitems" : ns.Navigate(New ImportItemsPage)
            Case "importprices" : ns.Navigate(New SalePriceImportPage)
        End Select
    End Sub
    Private Sub HyperLinkNavBasicList_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim ns As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim MyPage As New InventoryCatalogPage("inv")
        ns.Navigate(MyPage)
    End Sub
    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        saveKeys()
    End Sub
    ''' <summary>
    ''' Writes the same two values Page_Loaded reads, under a subkey named after the page; if that
    ''' subkey is missing, the chain of keys under Software is created first.
    ''' </summary>
    Private Sub saveKeys()
        Try
            Dim key As Microsoft.Win32.RegistryKey
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not key Is Nothing Then
                key.SetValue("month", chkMonthInterval.IsChecked.ToString)
                key.SetValue("index", cmbMainFilter.SelectedIndex.ToString)
                key.Close()
            Else
                Dim OpenFile As Microsoft.Win32.RegistryKey
                OpenFile = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                Dim keyCompany As Microsoft.Win32.RegistryKey
                keyCompany = OpenFile.CreateSubKey("Beltevex")
                Dim keyApp As Microsoft.Win32.RegistryKey
                keyApp = keyCompany.CreateSubKey(Me.Name)
                keyApp.SetValue("month", chkMonthInterval.IsChecked.ToString)
                keyApp.SetValue("index", cmbMainFilter.SelectedIndex.ToString)
                keyApp.Close()
                keyCompany.Close()
                OpenFile.Close()
            End If
        Catch ex As Exception

        End Try

    End Sub
End Class
