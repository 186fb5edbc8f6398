' Builds and edits a grid of planned production or stock orders held in dtRecords. Rows come from
' a remote operations service for a date interval, from saved templates, from typed or searched
' item numbers, or from imported CSV or Excel files. Page_Loaded restores saved view options,
' fills the combo boxes and only then sets lf to 1, so selection handlers fired during setup do
' nothing. Rows are checked against item headers by validateEntries before they are saved, either
' as orders, after setOrderNos gives each row a number, or as a template. Page_UnLoaded writes
' recent item numbers to a text file and view options to the current user's registry; Option
' Compare Text makes String comparisons with = and > case-insensitive.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports gartara
Imports pelrirex
Imports mireto

Class ProductionOrderPage
    ''' <summary>
    ''' Table bound to dgPreview. productionScheduleDB replaces it with a new table from the
    ''' service, so the grid must be re-bound afterwards; every other path clears and refills it in
    ''' place. The row builders assume the LineNo, ItemNumber, Description, Quantity, Status and
    ''' JobNoID columns of the last loaded table.
    ''' </summary>
    Private dtRecords As New DataTable
    ''' <summary>
    ''' lf is the load flag. While it is 0, loadProductionSchedule and the selection handlers return
    ''' at once, which lets code change combo and date values without triggering reloads.
    ''' </summary>
    Private lp, pc, lf As Integer
    ''' <summary>
    ''' fromDate and tillDate are reset to Now before some reloads and passed to
    ''' settings.DateInterval. Whatever they hold after that call feeds the interval caption in
    ''' txtInterval.
    ''' </summary>
    Private fromDate As Date = Now
    Private tillDate As Date = Now
    ''' <summary>
    ''' Item number handed in by the caller; if it is not empty, Page_Loaded adds it as a row once
    ''' the page is ready.
    ''' </summary>
    Private m_itemNo As String = ""
    ''' <summary>
    ''' One-shot quantity override: addNewItem uses it for the next new row, then sets it to 0.
    ''' </summary>
    Private m_OrderQty As Integer

#Region "Initialisation"
    Public Sub New(ItemNo As String, OrderQty As Integer)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        m_itemNo = ItemNo
        m_OrderQty = OrderQty
    End Sub

    Private Sub Page_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Detail pages are opened after KeepAlive is set True, so going back reuses this instance
        ' and Loaded fires again; returning here keeps the grid and entries as the user left them.
        If KeepAlive = True Then
            Return
        End If
        ' Held at 0 until setup is done, so setting cmbLocationType.SelectedIndex and the date
        ' picker below does not start reloads.
        lf = 0
        loadAttributes()
        loadTemplateIndex()
        statBarSettings()
        loadInvStat99()
        Try
            Dim key As Microsoft.Win32.RegistryKey
            ' The key is per page Name and opened writable. It is absent on first run, in which
            ' case the control defaults stay and saveData creates it later.
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)
            If key IsNot Nothing Then
                ' saveData stores these values as strings, for example "3" and "True", which
                ' Convert turns back into an index and a Boolean. The default 0 selects the
                ' "*ALL*" row and leaves month mode off.
                cmbLocationType.SelectedIndex = Convert.ToInt32(key.GetValue("loctype", 0))
                chkMonthInterval.IsChecked = Convert.ToBoolean(key.GetValue("month", 0))
                txtTimeComponent.Text = CStr(key.GetValue("TimeReq", "1700"))
                key.Close()
            End If
            ' A stored time that is not a valid 24-hour hhmm value falls back to 1700.
            If Not verifyTime.is24HrFormat(txtTimeComponent.Text) Then
                txtTimeComponent.Text = "1700"
            End If
            setDateFormat()
            ' The default required-by date is two days ahead.
            Me.DatePickerEndDate.SelectedDate = Now.AddDays(2)
            ' lf is set to 1 first because loadProductionSchedule exits while lf is 0.
            lf = 1
            loadProductionSchedule()
            ' The schedule just loaded is cleared, so the grid shows only the requested item.
            ' getItem adds it through addNewItem, where m_OrderQty, if positive, sets the
            ' quantity.
            If m_itemNo.Length > 0 Then
                dtRecords.Clear()
                getItem(m_itemNo)
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Fills cmbLocationType from a copy of the shared location table, so the inserted "*ALL*" row
    ''' does not change the shared data. Its LocationTypeID of 0 is the selected value passed to the
    ''' service when no filter is wanted.
    ''' </summary>
    Private Function loadAttributes() As Boolean
        'Purpose:   load Attributes
        Try
            Dim dt As New DataTable
            Dim dr As DataRow
            dt = Functions1.InventoryLocationCodesALL.Copy
            dr = dt.NewRow
            dr("LocationCode") = "*ALL*"
            dr("LocationType") = "*All Location Types*"
            dr("LocationTypeID") = 0
            dt.Rows.InsertAt(dr, 0)
            ' Accepting changes stops the inserted row from standing as a pending Added row.
            dt.AcceptChanges()
            Me.cmbLocationType.SelectedValuePath = "LocationTypeID"
            Me.cmbLocationType.DisplayMemberPath = "LocationCode"
            Me.cmbLocationType.ItemsSource = dt.DefaultView
        Catch ex As Exception
            Dim msg As String = Title & " , Error  - unable to load attributes"
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' A location change reloads only in suggested mode; in other modes the new filter applies on
    ''' the next reload.
    ''' </summary>
    Private Sub cmbFilter_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Return
        If chkShowSuggested.IsChecked = True Then
            loadProductionSchedule()
        End If
        e.Handled = True
    End Sub
#End Region
#Region "Status Bar and Page Loadine"
    Private Sub statBarSettings()
        'Stat Bar Settings
    End Sub
    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    ''' <summary>
    ''' Opens the manual at its home page in a separate, non-modal window.
    ''' </summary>
    Private Sub getHelpFile()
        Dim c As New ManualWindow(UserManual.HomePage, WindowTitle)
        c.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        c.Show()
    End Sub
    ''' <summary>
    ''' Goes back in the journal when possible; otherwise it navigates to the home page.
    ''' </summary>
    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If Me.NavigationService.CanGoBack = True Then
            Me.NavigationService.GoBack()
        Else
            Me.NavigationService.Navigate(New Uri("hmp_mnp.xaml", UriKind.Relative))
        End If
    End Sub
#End Region
#Region "Toolbar"
    ''' <summary>
    ''' Reloads only when previous entries are shown and setup has finished.
    ''' </summary>
    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Return
        If Me.chkPreviousEntries.IsChecked = True Then loadProductionSchedule()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Ticking a row copies its Suggested value into Quantity, and unticking sets Quantity to 0.
    ''' The row edited is dgPreview.SelectedItem, so the clicked row must also be the selected one.
    ''' AcceptChanges keeps the edit from standing as a pending change.
    ''' </summary>
    Private Sub colCheckBox_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim chk As CheckBox = e.Source
        Dim x As DataRowView = Me.dgPreview.SelectedItem
        If chk.IsChecked = True Then
            x.Item("Quantity") = x.Item("Suggested")
        Else
            x.Item("Quantity") = 0
        End If
        x.Row.AcceptChanges()
    End Sub
    ''' <summary>
    ''' Switches between day and month intervals. lf is held at 0 while the date is cleared and set
    ''' again, which makes the picker redraw in the new format without firing a reload. The schedule
    ''' then reloads only when previous entries are shown.
    ''' </summary>
    Private Sub chkMonthInterval_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        lf = 0
        setDateFormat()
        Dim dt As Date = Me.DatePickerEndDate.SelectedDate
        Me.DatePickerEndDate.SelectedDate = Nothing
        Me.DatePickerEndDate.SelectedDate = dt
        lf = 1
        If Me.chkPreviousEntries.IsChecked = True Then
            loadProductionSchedule()
        End If
    End Sub
    ''' <summary>
    ''' Sets the first method parameter of the "strFormat2" ObjectDataProvider resource to the
    ''' user's display date format or to "MMMM  yyyy". Refresh re-runs the provider, so elements
    ''' bound to it pick up the new format.
    ''' </summary>
    Private Sub setDateFormat()
        Dim objWPF As System.Windows.Data.ObjectDataProvider
        Dim strFormat As String
        objWPF = DirectCast(Resources.Item("strFormat2"),  _
            System.Windows.Data.ObjectDataProvider)
        If Not Me.chkMonthInterval.IsChecked Then
            Me.chkMonthInterval.Content = "Day"
            Me.chkMonthInterval.ToolTip = "day interval"
            strFormat = settings.getDisplayDateformat
            objWPF.MethodParameters.Item(0) = strFormat
        Else
            Me.chkMonthInterval.Content = "Month"
            Me.chkMonthInterval.ToolTip = "month interval"
            strFormat = "MMMM  yyyy"
            objWPF.MethodParameters.Item(0) = strFormat
        End If
        objWPF.Refresh()
    End Sub
    ''' <summary>
    ''' Steps the end date back by one month in month mode or one day otherwise; a date must already
    ''' be selected, because .Value is read.
    ''' </summary>
    Private Sub btnPreviousDay_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Me.chkMonthInterval.IsChecked = True Then
            Me.DatePickerEndDate.SelectedDate = Me.DatePickerEndDate.SelectedDate.Value.AddMonths(-1)
        Else
            Me.DatePickerEndDate.SelectedDate = Me.DatePickerEndDate.SelectedDate.Value.AddDays(-1)
        End If
    End Sub
    ''' <summary>
    ''' Steps the end date forward by one month in month mode or one day otherwise; like the
    ''' previous button, it needs a date to be selected.
    ''' </summary>
    Private Sub btnNextDay_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Me.chkMonthInterval.IsChecked = True Then
            Me.DatePickerEndDate.SelectedDate = Me.DatePickerEndDate.SelectedDate.Value.AddMonths(1)
        Else
            Me.DatePickerEndDate.SelectedDate = Me.DatePickerEndDate.SelectedDate.Value.AddDays(1)
        End If
    End Sub
    Private Sub btnCopyToClipBoard_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Passing True to SetDataObject keeps the text on the clipboard after the application
        ' exits.
        Clipboard.SetDataObject(TableToString(dtRecords, True), True)
    End Sub
    Private Sub btnExcelDatatable_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim ex As New ExcelPrintData
        ex.CopyToExcel(dtRecords, "")
    End Sub
    Private Sub btnPrintDatatable_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' An empty table prints nothing. The printer gets a copy, so printing never touches the
        ' bound table.
        If dtRecords.Rows.Count = 0 Then Return
        Dim pg As New PrintGrids
        pg.SourceTable = dtRecords.Copy
        pg.PrintDatatable("Stock Orders", "Order Loaded History", _
                          Strings1.RecordsFound(dtRecords.Rows.Count), txtInterval.Text, False, False, 3, 5)
    End Sub
    ''' <summary>
    ''' Suggested and previous-entries modes exclude each other: ticking suggested unticks previous.
    ''' The dates are reset to Now before the reload.
    ''' </summary>
    Private Sub chkShowRequirments_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Me.chkShowSuggested.IsChecked = True Then
            Me.chkPreviousEntries.IsChecked = False
        End If
        fromDate = Now
        tillDate = Now
        loadProductionSchedule()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Ticking previous entries unticks suggested; the schedule reloads either way.
    ''' </summary>
    Private Sub chkPreviousEntries_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If chkPreviousEntries.IsChecked = True Then
            chkShowSuggested.IsChecked = False
        End If
        loadProductionSchedule()
        e.Handled = True
    End Sub
    Private Sub btnResetDefault_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Clear removes the rows but keeps the columns, so items can still be added by hand
        ' afterwards.
        dtRecords.Clear()
        setCaptionttext()
    End Sub
    ''' <summary>
    ''' Reloads from the current picker date and enables both save buttons again, after a save may
    ''' have disabled them.
    ''' </summary>
    Private Sub btnClearAll_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        fromDate = Now
        tillDate = Now
        Me.btnSavePlan.IsEnabled = True
        Me.btnSaveTemplate.IsEnabled = True
        loadProductionSchedule()
    End Sub
    ''' <summary>
    ''' Opens the sale price page for the selected row's item. KeepAlive is set so that coming back
    ''' keeps this page's state.
    ''' </summary>
    Private Sub bntModifyItemSalesPrice_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim recCount As Integer
        recCount = Me.dgPreview.SelectedIndex
        If recCount < 0 Then Return
        Dim x As DataRowView = Me.dgPreview.SelectedItem
        Dim myNav As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim zf As New ItemSalePricesPage(CStr(x.Item("ItemNumber")), "stockorders")
        myNav.Navigate(zf)
    End Sub
    Private Sub btnValidateAll_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Me.txtCaptionText.Text = Strings1.StatusTransactionStarted
        validateEntries()
    End Sub
    ''' <summary>
    ''' A date change alone does not reload the schedule; the reload comes from the other handlers
    ''' and buttons.
    ''' </summary>
    Private Sub DatePickerEndDate_SelectedDateChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        e.Handled = True
    End Sub
#End Region
#Region "Load History"
    ''' <summary>
    ''' Fills cmbTemplate with the templates of transaction type 4, the type every template call
    ''' here uses. TransactionNo is the selected value passed to loadTemplate, and the tooltip shows
    ''' the count.
    ''' </summary>
    Private Sub loadTemplateIndex()
        Try
            Dim myData As gartara.ICompany = ChannelFactoryC.CreateChannel
            Me.cmbTemplate.SelectedValuePath = "TransactionNo"
            Me.cmbTemplate.ItemsSource = myData.TransactionsTemplateIndex(4, My.Settings.UserID, m_UserS).DefaultView
            CType(myData, System.ServiceModel.Channels.IChannel).Close()
            Me.cmbTemplate.ToolTip = Strings1.RecordsFound(Me.cmbTemplate.Items.Count)
        Catch ex As Exception
            Dim msg As String = Title & ",  Error - unable to load template index "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub
#End Region
#Region "Item No"
    ''' <summary>
    ''' Reads the recent item list that saveData wrote, one item number per line, into cmbItemNo.
    ''' Peek returns -1 at end of file, which ends the loop. A missing file leaves the list as it
    ''' was.
    ''' </summary>
    Private Function loadInvStat99() As Boolean
        'Purpose: load indexed items
        Dim strLine As String
        Try
            If My.Computer.FileSystem.FileExists(LocalUserProgramData() & "\" & Name & "_index99.txt") = True Then
                Me.cmbItemNo.Items.Clear()
                Dim reader As New IO.StreamReader(LocalUserProgramData() & "\" & Name & "_index99.txt")
                Do While reader.Peek <> -1
                    strLine = reader.ReadLine
                    Me.cmbItemNo.Items.Add(strLine)
                Loop
                reader.Close()
            End If
        Catch ex As Exception
            Dim msg As String = Title & " , Error  - Unable to read saved values "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try
        Return True
    End Function
#End Region
#Region "Hyperlink"
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim aHyperLinkControl As TextBlock = e.Source
        aHyperLinkControl.TextDecorations = System.Windows.TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim aHyperLinkControl As TextBlock = e.Source
        aHyperLinkControl.TextDecorations = Nothing
    End Sub
    ''' <summary>
    ''' Opens the detail page for the clicked item number, keeping this page alive; the dark red
    ''' color marks the link as visited.
    ''' </summary>
    Private Sub MouseUp_HyperLinkItemNumber(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim aTextBlock As TextBlock = e.Source
        Dim myNav As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim zf As New ItemDetailsPage(aTextBlock.Text)
        myNav.Navigate(zf)
        aTextBlock.Foreground = Brushes.DarkRed
    End Sub
    ''' <summary>
    ''' Opens the job page for the selected row rather than the clicked text. A null JobNoID is
    ''' first written back into the row as 0, then passed as the job ID.
    ''' </summary>
    Private Sub MouseUp_HyperLinkLineNo(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim aTextBlock As TextBlock = e.Source
        Dim drView As DataRowView = Me.dgPreview.SelectedItem
        Dim myNav As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        If IsDBNull(drView("JobNoID")) = True Then drView("JobNoID") = 0
        Dim zx As New ProdItemOrderPage(0, CInt(drView("JobNoID")))
        myNav.Navigate(zx)
        aTextBlock.Foreground = Brushes.DarkRed
    End Sub
#End Region
#Region "Load Report"
    ''' <summary>
    ''' Shows the Required and checkbox columns only in suggested mode, then fetches the data. The
    ''' grid is re-bound because productionScheduleDB replaces the dtRecords object. The first row
    ''' is selected, if there is one, so the row caption starts at "Row 1".
    ''' </summary>
    Private Sub loadProductionSchedule()
        'Purpose: Load Report
        If lf = 0 Then Exit Sub
        Try
            If Me.chkShowSuggested.IsChecked = True Then
                Me.colRequired.Visibility = Windows.Visibility.Visible
                Me.colCheckBox.Visibility = Windows.Visibility.Visible
            Else
                Me.colRequired.Visibility = Windows.Visibility.Collapsed
                Me.colCheckBox.Visibility = Windows.Visibility.Collapsed
            End If
            productionScheduleDB()
            Me.dgPreview.ItemsSource = dtRecords.DefaultView
            If dtRecords.Columns.Contains("Suggested") = True Then
                Me.dtRecords.Columns("Suggested").ColumnMapping = MappingType.Hidden
            End If
            If dgPreview.Items.Count > 0 Then
                dgPreview.SelectedIndex = 0
            End If
            setCaptionttext()
        Catch ex As Exception
            Dim msg As String = Title & " , Error - unable to load report "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub
#End Region
#Region "Load Report to Datatable dtRecords"
    ''' <summary>
    ''' settings.DateInterval builds the request interval in mR from the picker and the month flag;
    ''' when it returns False, nothing is fetched and dtRecords stays as it was. Otherwise the
    ''' service call Planned, given the suggested flag and the location type ID, returns a new table
    ''' that replaces dtRecords.
    ''' </summary>
    Private Function productionScheduleDB() As Boolean
        Dim mR As New serviceDataContracts.glData
        If settings.DateInterval(Me.DatePickerEndDate, mR, _
            Convert.ToBoolean(chkMonthInterval.IsChecked), fromDate, tillDate, True) = False Then
            Return False
        End If
        'Datebase
        dtRecords.Clear()
        Me.btnSavePlan.IsEnabled = True
        Me.btnSaveTemplate.IsEnabled = True
        Cursor = Cursors.Wait
        Dim myData As IOperations = ChannelFactoryOp.CreateChannel
        dtRecords = myData.Planned(mR, Me.chkShowSuggested.IsChecked, cmbLocationType.SelectedValue, My.Settings.UserID, m_UserS)
        CType(myData, System.ServiceModel.Channels.IChannel).Close()
        ' The returned table must have a JobNoID column; if it does not, the exception is caught
        ' and logged by loadProductionSchedule.
        dtRecords.Columns("JobNoID").ColumnMapping = MappingType.Hidden
        dtRecords.AcceptChanges()
        Cursor = Cursors.Arrow
        ' The caption uses the from and till dates as they stand after DateInterval.
        Me.txtInterval.Text = DateCaption(fromDate, tillDate)
        Me.txtCaptionText.Text = Strings1.StatusPreview
        Me.DatePickerEndDate.Focus()
        Return True
    End Function
#End Region
#Region "Navigation"
    Private Sub dgPreview_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        setCaptionttext()
        e.Handled = True
    End Sub
    Private Sub btnNext_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        MovePreviewNext()
    End Sub
    Private Sub MovePreviewNext()
        If dgPreview.Items.Count > 0 Then
            ' Stops at the last row rather than wrapping around.
            If dgPreview.SelectedIndex < dgPreview.Items.Count - 1 Then
                dgPreview.SelectedIndex += 1
            End If
        End If
    End Sub
    Private Sub btnPrevious_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If dgPreview.Items.Count > 0 Then
            ' Stops at the first row.
            If dgPreview.SelectedIndex >= 1 Then
                dgPreview.SelectedIndex -= 1
            End If
        End If
    End Sub
    ''' <summary>
    ''' Shows the selected position against the table's row count. For example, index 2 of 10 rows
    ''' gives "Row 3 of 10", and no selection (index -1) gives "Row 0 of 10".
    ''' </summary>
    Private Sub setCaptionttext()
        Dim x As Integer = dgPreview.SelectedIndex
        Me.lblRow.Text = "Row " & (x + 1).ToString & " of " & dtRecords.Rows.Count.ToString
    End Sub
#End Region
#Region "Time Component"
    ''' <summary>
    ''' Turns the box yellow while the text is not a valid 24-hour hhmm time; btnSavePlan_Click
    ''' quietly refuses to save in that state.
    ''' </summary>
    Private Sub txtTimeComponent_TextChanged(sender As Object, e As System.Windows.RoutedEventArgs)
        txtTimeComponent.Background = Brushes.White
        If Not verifyTime.is24HrFormat(Me.txtTimeComponent.Text) Then
            txtTimeComponent.Background = Brushes.Yellow
            txtTimeComponent.ToolTip = "Enter time in a hhmm format"
        End If
    End Sub
#End Region
#Region "Grid Toolbar"
    ''' <summary>
    ''' Delete followed by AcceptChanges removes the row from the table for good. The selection then
    ''' moves up one row: removing index 3 selects 2, while removing index 0 keeps index 0, which is
    ''' now the next row.
    ''' </summary>
    Private Sub btnRemove_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim x As DataRowView
        Dim currentRow As Integer = Me.dgPreview.SelectedIndex
        If currentRow < 0 Then Return
        x = dgPreview.SelectedItem
        x.Delete()
        dtRecords.AcceptChanges()
        If currentRow > 0 Then
            currentRow -= 1
        End If
        If dgPreview.Items.Count > 0 Then
            dgPreview.SelectedIndex = currentRow
        End If
        setCaptionttext()
    End Sub
#End Region
    ''' <summary>
    ''' Returns the item's order quantity, defaulting to 1. No matching header shows "Invalid Item"
    ''' and keeps 1, exactly one header gives its Quantity, and more than one keeps 1. A quantity of
    ''' 0 is also raised to 1.
    ''' </summary>
    Public Function getreOrderQty(ByVal ItemNo As String) As Integer
        Dim currentOrderQty As Integer = 1
        Try
            Cursor = Cursors.Wait
            Dim dt As New DataTable
            dt = ItemHeader(ItemNo, False).Copy
            If dt.Rows.Count = 0 Then
                MessageBox.Show("Invalid Item")
                ' Exit Try jumps past the Catch to the zero check below.
                Exit Try
            End If
            If dt.Rows.Count = 1 Then
                currentOrderQty = dt.Rows(0)("Quantity")
            End If
        Catch ex As Exception
            Dim msg As String = Title & " , Error  - unable to verify item "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
        If currentOrderQty = 0 Then currentOrderQty = 1
        Return currentOrderQty
    End Function
#Region "Select / entre Items manually"
    ''' <summary>
    ''' Adds the chosen recent item and clears the text. The lf guard matters because getItem edits
    ''' cmbItemNo's list, which raises this event again.
    ''' </summary>
    Private Sub cmbItemNo_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        If e.AddedItems.Count > 0 Then
            getItem(e.AddedItems.Item(0).ToString)
        End If
        cmbItemNo.Text = ""
        cmbItemNo.Focus()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Enter adds whatever item number was typed.
    ''' </summary>
    Private Sub cmbItemNo_Keydown(sender As System.Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            getItem(cmbItemNo.Text)
            cmbItemNo.Text = ""
            cmbItemNo.Focus()
        End If
    End Sub
    ''' <summary>
    ''' If the item is already in the grid, its quantity goes up by one. Otherwise ItemSearch must
    ''' return exactly one match for a row to be added, and that item number moves to the top of the
    ''' recent list. No match or several matches turn the box yellow instead.
    ''' </summary>
    Private Function getItem(ItemNo As String) As Boolean
        If ItemNo Is Nothing Then ItemNo = ""
        Try
            If PreviewAddtoPreviousItem(ItemNo) = True Then
                Return True
            End If
            Dim dt As New DataTable
            dt = ItemSearch(ItemNo).Copy
            If dt.Rows.Count = 1 Then
                addNewItem(dt.Rows(0)("ItemNumber"), dt.Rows(0)("ItemDesc"), dt.Rows(0)("ReOrderQty"), dt.Rows(0)("Discontinued"))
                ' lf is held at 0 while the list is edited, so cmbItemNo_SelectionChanged does not
                ' call getItem again.
                lf = 0
                removeItemSearchValue(CStr(dt.Rows(0)("ItemNumber")))
                cmbItemNo.Items.Insert(0, dt.Rows(0)("ItemNumber"))
                lf = 1
                cmbItemNo.Text = ""
                cmbItemNo.Background = Brushes.White
            Else
                cmbItemNo.Background = Brushes.Yellow
            End If
        Catch ex As Exception
            Dim msg As String = Title & " , Error  - unable to get item data (2)  "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Calls itself until the list no longer contains the value, so every duplicate copy is
    ''' removed, not only the first.
    ''' </summary>
    Private Function removeItemSearchValue(searchStr As String) As Boolean
        'Purpose: remove value from Item Search list
        If cmbItemNo.Items.Contains(searchStr) = True Then
            cmbItemNo.Items.Remove(searchStr)
            removeItemSearchValue(searchStr)
        End If
        Return True
    End Function

    Private Sub btnGo_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getItem(cmbItemNo.Text)
    End Sub
    Private Sub btnFindItem_click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        'Purpose:  Add Item to PurchaseOrder
        Dim zo As New frmInvSearch1()
        zo.ShowDialog()
        If zo.DialogResult = Forms.DialogResult.OK Then
            getItem(zo.findItem)
        End If
        zo.Dispose()
    End Sub
    ''' <summary>
    ''' Looks for the first row with the same ItemNumber, compared under Option Compare Text so that
    ''' case is ignored. A match adds exactly 1 to its Quantity, whatever the item's lot size, and
    ''' returns True.
    ''' </summary>
    Private Function PreviewAddtoPreviousItem(itemno As String) As Boolean
        'Purpose:   Check if record is already in dtRecords
        'Add qty and return True if it is
        For x As Integer = 0 To dtRecords.Rows.Count - 1
            If itemno = dtRecords.Rows(x).Item("ItemNumber") Then
                dtRecords.Rows(x)("Quantity") += 1
                Return True
            End If
        Next x
        Return False
    End Function
    ''' <summary>
    ''' Inserts a new preview row at the top and selects it. Quantity is the reorder lot size, or 1
    ''' when that is 0, unless m_OrderQty is positive. For example, a lot size of 0 with m_OrderQty
    ''' 25 gives 25, and m_OrderQty is then reset so later items use their own lot size.
    ''' </summary>
    Private Sub addNewItem(ItemNo As String, ItemDesc As String, LotSizeLower As Integer, _
                         discontinued As Boolean)
        Try
            If PreviewAddtoPreviousItem(ItemNo) = True Then
                Exit Sub
            End If
            Dim dr As DataRow = dtRecords.NewRow
            dr("LineNo") = Strings1.StatusPreview
            dr("ItemNumber") = ItemNo
            dr("Description") = ItemDesc
            If LotSizeLower = 0 Then
                dr("Quantity") = 1
            Else
                dr("Quantity") = LotSizeLower
            End If
            If m_OrderQty > 0 Then
                dr("Quantity") = m_OrderQty
                m_OrderQty = 0
            End If
            dr("Status") = Strings1.StatusPreview
            ' Hand-added rows carry -1 here, and validateEntries sets this to 0 before a save.
            dr("JobNoID") = -1
            dtRecords.Rows.InsertAt(dr, 0)
            dtRecords.AcceptChanges()
            dgPreview.SelectedIndex = 0
            If discontinued = True Then
                ' The column error flags a discontinued item in the grid and makes HasErrors true
                ' until the next validateEntries clears it.
                dtRecords.Rows(0).SetColumnError("ItemNumber", "Discontinued")
            End If
            If LotSizeLower = 0 Then LotSizeLower = 1
            setCaptionttext()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToAddRecord(Title), ex, False)
        End Try
    End Sub
#End Region
#Region "Import Record"
    ''' <summary>
    ''' Sets up the import dialog for the three columns ItemNumber, Description and Quantity. On OK,
    ''' existing rows are cleared, then chk3 selects CSV import and chk4 selects Excel import of the
    ''' named worksheet.
    ''' </summary>
    Private Sub btnImportFile_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim wn As New soe_import_records_select
        wn.Top = (SystemParameters.PrimaryScreenHeight - wn.Height) / 2
        wn.Left = (SystemParameters.PrimaryScreenWidth - wn.Width) / 2
        wn.lblFileTypeLine1.Visibility = Windows.Visibility.Collapsed
        wn.lblDescriptionLine1.Visibility = Windows.Visibility.Collapsed
        wn.chk1.Visibility = Windows.Visibility.Collapsed
        wn.lblDescriptionLine3.Text = "ItemNumber, Description, Quantity"
        wn.txtExcelColumnsSelect.Text = "ItemNumber, Description, Quantity"
        wn.collapse2Rows()
        wn.ShowDialog()
        If wn.DialogResult = True Then
            dtRecords.Clear()
            If wn.chk3.IsChecked = True Then
                mnuMnuItemQty()
            ElseIf wn.chk4.IsChecked = True Then
                mnuImport_Excel4Col(wn.txtWorkSheetName.Text)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reads the whole CSV file as text. The pattern, with Multiline, matches only lines that have
    ''' exactly three comma-separated fields, so lines with more or fewer fields are skipped. If no
    ''' line matches, nothing is imported.
    ''' </summary>
    Private Sub mnuMnuItemQty()
        'Purpose:   Load a single CSV file
        Dim FileName As String
        Dim r As IO.StreamReader
        Dim op As Microsoft.Win32.OpenFileDialog
        op = New Microsoft.Win32.OpenFileDialog
        op.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
        op.FilterIndex = 2
        If op.ShowDialog = True Then
            Try
                r = New IO.StreamReader(op.OpenFile)
                If r Is Nothing Then
                    MessageBox.Show("No data loaded ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                Else
                    FileName = r.ReadToEnd
                    r.Close()
                End If
                Dim p1 As String = ""
                p1 = "^([^,]*),([^,]*),([^,]*)$"
                If Text.RegularExpressions.Regex.Matches(FileName, p1, _
                    Text.RegularExpressions.RegexOptions.Multiline).Count = 0 Then
                    MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If
                dtRecords.BeginLoadData()
                Dim rowData2 As Object()
                Dim m2 As Text.RegularExpressions.Match
                For Each m2 In Text.RegularExpressions.Regex.Matches(FileName, p1, Text.RegularExpressions.RegexOptions.Multiline)
                    ' This = comparison ignores case under Option Compare Text, so a header line
                    ' starting with "itemnumber" is skipped too.
                    If m2.Groups(1).Value = "ItemNumber" Then
                        'skip first line
                    Else
                        rowData2 = New Object() {m2.Groups(1).Value, m2.Groups(2).Value, m2.Groups(3).Value}
                        ' LoadDataRow fills the table's columns in order, so the first three
                        ' columns must be ItemNumber, Description and Quantity. Passing False
                        ' leaves the rows pending until validateEntries accepts them.
                        dtRecords.LoadDataRow(rowData2, False)
                    End If
                Next m2
                dtRecords.EndLoadData()
                validateEntries()
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Title), ex, False)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' A .xlsx file goes through the ACE provider and a .xls file through Jet. HDR=YES treats the
    ''' first sheet row as column names, so Fill appends the data into dtRecords columns with
    ''' matching names. Any "]" is removed from the worksheet name so it cannot close the bracketed
    ''' "[name$]" sheet reference.
    ''' </summary>
    Private Sub mnuImport_Excel4Col(worksheetname As String)
        'Purpose:   Load a single Excel worksheet
        Try
            Dim FileName As String
            Dim op As Microsoft.Win32.OpenFileDialog
            op = New Microsoft.Win32.OpenFileDialog
            op.Filter = "2003 Excel files (*.xls)|*.xls|Excel files (*.xlsx)|*.xlsx|All files (*.*)|*.*"
            op.FilterIndex = 2
            If op.ShowDialog = True Then
                FileName = "Provider=Microsoft.ACE.OLEDB.12.0;" & _
                    "Data Source=" & op.FileName & ";" & _
                    "Persist Security Info=False;Extended Properties=" & Chr(34) & "Excel 12.0 Xml;HDR=YES" & Chr(34) & ";"
                If op.FileName.EndsWith(".xls") Then
                    FileName = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                        "Data Source=" & op.FileName & ";Extended Properties=" & Chr(34) & _
                        "Excel 8.0;HDR=YES;MAXSCANROWS=16;" & Chr(34) & ";"
                End If
                If worksheetname Is Nothing Then worksheetname = ""
                Dim ExcelConnection As New OleDb.OleDbConnection(FileName)
                Dim ExcelDataAdaptor As New OleDb.OleDbDataAdapter("Select * from [" & worksheetname.Replace("]", "") & "$]", FileName)
                ExcelConnection.Open()
                ExcelDataAdaptor.Fill(dtRecords)
                ExcelConnection.Close()
            End If
            ' validateEntries runs even when the file dialog is cancelled, in which case it finds
            ' the rows the caller already cleared.
            validateEntries()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Title), ex, False)
        End Try

    End Sub
#End Region
#Region "Validate"
    ''' <summary>
    ''' For each row: clears old errors, resets LineNo and JobNoID, fills nulls with defaults and
    ''' looks up the item header through one shared service channel. No header marks the item
    ''' invalid, and a single header replaces Description with the master text. Quantity must be a
    ''' whole number. For example, 1 unknown item and 2 bad quantities give "Validation Errors: 3
    ''' Item Invalid Errors: 1  Quantity Errors: 2".
    ''' </summary>
    Private Function validateEntries() As Boolean
        Try
            Dim cQtyErrors, cProdNoErrors As Integer
            Cursor = Cursors.Wait
            Dim inventoryHdr As DataTable
            Dim myData As IOperations = ChannelFactoryOp.CreateChannel
            For Each dr As DataRow In dtRecords.Rows
                dr.ClearErrors()
                dr("LineNo") = Strings1.StatusPreview
                dr("JobNoID") = 0
                If IsDBNull(dr("ItemNumber")) = True Then dr("ItemNumber") = ""
                If IsDBNull(dr("Description")) = True Then dr("Description") = ""
                If IsDBNull(dr("Quantity")) = True Then dr("Quantity") = 1
                If IsDBNull(dr("LineNo")) = True Then dr("LineNo") = ""
                If IsDBNull(dr("Status")) = True Then dr("Status") = Strings1.StatusPreview
                inventoryHdr = myData.ItemHeader(CStr(dr("ItemNumber")), True, My.Settings.UserID, m_UserS)
                If inventoryHdr.Rows.Count = 0 Then
                    dr.SetColumnError("ItemNumber", "Invalid ItemNo")
                    cProdNoErrors += 1
                ElseIf inventoryHdr.Rows.Count = 1 Then
                    dr("Description") = inventoryHdr.Rows(0)("ItemDesc")
                End If
                If isWholeNumber.valid(dr("Quantity").ToString.Trim) = False Then
                    dr.SetColumnError("Quantity", " Quantity not a whole number")
                    cQtyErrors += 1
                End If
            Next
            CType(myData, System.ServiceModel.Channels.IChannel).Close()
            dtRecords.AcceptChanges()
            Dim Err1 As String = ""
            If cQtyErrors > 0 Then
                Err1 = "  Quantity Errors: " & cQtyErrors.ToString
            End If
            Dim Err2 As String = ""
            If cProdNoErrors > 0 Then
                Err2 = "  Item Invalid Errors: " & cProdNoErrors.ToString
            End If
            Me.txtCaptionText.Text = "Validation Errors: " & (cQtyErrors + cProdNoErrors).ToString & Err2 & Err1
            Cursor = Cursors.Arrow
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToValidate(Title), ex, False)
            Return False
        End Try
        ' Because each row's errors were cleared first, HasErrors reflects only this run's checks,
        ' and any error makes the result False.
        If dtRecords.HasErrors = True Then
            MessageBox.Show("Errors found", Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        Else
            Return True
        End If
    End Function
#End Region
#Region "Save Data"
    ''' <summary>
    ''' Only the OK answer, value 1, continues. A save needs day mode, a required-by date not
    ''' earlier than now and a valid hhmm time; an invalid time exits without a message because the
    ''' time box is already shown yellow. Rows are then validated, numbered by setOrderNos and sent
    ''' in one call with the date and time combined by cmbDate.InPutValues.
    ''' </summary>
    Private Sub btnSavePlan_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If dtRecords.Rows.Count = 0 Then Exit Sub
        Dim sw1 As String
        sw1 = MessageBox.Show("Save Preview as new Stock Orders", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If sw1 <> 1 Then
            Exit Sub
        End If
        If Me.chkMonthInterval.IsChecked = True Then
            MessageBox.Show("Select Day for Completion", Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If Me.DatePickerEndDate.SelectedDate < Now Then
            MessageBox.Show("Required By Date is before Current Date", Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If verifyTime.is24HrFormat(Me.txtTimeComponent.Text) = False Then
            Exit Sub
        End If
        Try
            Me.txtCaptionText.Text = Strings1.StatusTransactionStarted
            If validateEntries() = False Then Exit Sub
            dtRecords.AcceptChanges()
            If setOrderNos() = False Then
                MessageBox.Show("No Line Nos set.  Unable to save.", Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            Cursor = Cursors.Wait
            Dim myData As IOperations = ChannelFactoryOp.CreateChannel
            Dim myReturn As Boolean = myData.releaseReOrderItemsAsJobNos _
                (dtRecords, cmbDate.InPutValues(Me.DatePickerEndDate.SelectedDate, Me.txtTimeComponent.Text), _
                 My.Settings.UserID, m_UserS)
            CType(myData, System.ServiceModel.Channels.IChannel).Close()
            Cursor = Cursors.Arrow
            If myReturn = False Then
                Me.txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If
            ' After a successful save, Save stays disabled until a reload or Clear All enables it
            ' again.
            Me.btnSavePlan.IsEnabled = False
            Me.txtCaptionText.Text = Strings1.TransactionSaved & " - Purchase Orders must be printed / released"
            UpdateStatusAsReleased()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToSaveTransaction(Title), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Sets every row's Status to "Not-Loaded" and accepts, so the grid shows the saved state.
    ''' </summary>
    Private Sub UpdateStatusAsReleased()
        For x As Integer = 0 To dtRecords.Rows.Count - 1
            dtRecords.Rows(x)("Status") = "Not-Loaded"
        Next x
        dtRecords.AcceptChanges()
    End Sub
    ''' <summary>
    ''' Makes one service call per row, and each row's LineNo gets a new order ID. An empty ID
    ''' throws, is logged and makes the result False, which leaves any rows already numbered with
    ''' their IDs until validateEntries resets them. An empty table returns False because co is
    ''' never set.
    ''' </summary>
    Private Function setOrderNos() As Boolean
        'Purpose:  set Order No
        Dim co As Boolean = False
        Try
            Dim strOrderno As String = ""
            Dim x As Integer
            Dim myData As ICompany = ChannelFactoryC.CreateChannel
            For x = 0 To dtRecords.Rows.Count - 1
                strOrderno = myData.soGetOrderID(My.Settings.AccountID, My.Settings.UserID, m_UserS)
                If strOrderno = "" Then Throw New Exception
                dtRecords.Rows(x)("LineNo") = strOrderno
                dtRecords.AcceptChanges()
                co = True
            Next x
            CType(myData, System.ServiceModel.Channels.IChannel).Close()
        Catch ex As Exception
            Dim msg As String = Title & " , Error  - unable to get Line No  "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try
        Return co
    End Function
#End Region
#Region "Save Template"
    ''' <summary>
    ''' Asks for a template name. If the dialog returns True but its Cancel flag is set, nothing is
    ''' saved.
    ''' </summary>
    Private Sub btnSaveTemplate_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        'Purpose:   pull up dlg to save current template
        If dtRecords.Rows.Count = 0 Then Exit Sub
        Dim op As cmp_return_string_dlg
        op = New cmp_return_string_dlg
        op.Title = "New Template"
        op.lable1.Text = "Template Name"
        op.Top = (SystemParameters.PrimaryScreenHeight - op.Height) / 2
        op.Left = (SystemParameters.PrimaryScreenWidth - op.Width) / 2
        If op.ShowDialog = True Then
            If op.Cancel = True Then
                Return
            End If
            SaveTemplate(op.textBox1.Text)
        End If
    End Sub
    ''' <summary>
    ''' Refuses an empty name, then saves only a validated table. A copy of dtRecords, renamed
    ''' "nodata", goes to the service under a new number from Functions1.TemplateNo(4). A return of
    ''' 0 means the server failed; on success the index reloads so the new template appears in
    ''' cmbTemplate.
    ''' </summary>
    Private Sub SaveTemplate(templatename As String)
        'Purpose: save Template
        Try
            If templatename = "" Then
                MessageBox.Show("Template name not specified", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
            If validateEntries() = False Then Exit Sub
            Dim newTemplateNo As Integer = Functions1.TemplateNo(4)
            Dim dt As New serviceDataContracts.TemplateData
            dt.dt = dtRecords.Copy
            dt.dt.TableName = "nodata"
            Dim myData As ICompany = ChannelFactoryC.CreateChannel
            Dim myReturn As Integer = myData.TransactionsTemplateInsert _
                (4, dt, templatename, newTemplateNo, My.Settings.UserID, m_UserS)
            CType(myData, System.ServiceModel.Channels.IChannel).Close()
            If myReturn = 0 Then
                Me.txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If
            loadTemplateIndex()
            Me.btnSaveTemplate.IsEnabled = False
            Me.txtCaptionText.Text = Strings1.TransactionSaved
        Catch ex As Exception
            Dim msg As String = Title & " Unable to save template."
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub
#End Region
#Region "Load Template"
    ''' <summary>
    ''' Shows the template picker for type 4, reloads the combo index after it closes, then loads
    ''' the picked template by its name and TransactionNo.
    ''' </summary>
    Private Sub btnTemplateIndex_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        'Purpose:   Load the Template Index and pick the required template
        Dim zo As New GlTemplateDialog(4)
        zo.Top = (SystemParameters.PrimaryScreenHeight - zo.Height) / 2
        zo.Left = (SystemParameters.PrimaryScreenWidth - zo.Width) / 2
        If zo.ShowDialog = True Then
            loadTemplateIndex()
            If zo.ListBox1.SelectedIndex >= 0 Then
                Dim x As DataRowView = zo.ListBox1.SelectedItem
                loadTemplate(CStr(x.Item("Template")), CInt(x.Item("TransactionNo")))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Loads the template selected in cmbTemplate, using its TransactionNo as the ID.
    ''' </summary>
    Private Sub btnLoadTemplateGo_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim x1 As Integer = Me.cmbTemplate.SelectedIndex
        If x1 < 0 Then Exit Sub
        Dim x As DataRowView = Me.cmbTemplate.SelectedItem
        loadTemplate(CStr(x.Item("Template")), CInt(Me.cmbTemplate.SelectedValue))
    End Sub
    ''' <summary>
    ''' Replaces the grid rows with the template's items as preview rows. Each row is inserted at
    ''' index 0, so the order comes out reversed: a template holding A, B, C shows C, B, A.
    ''' dtRecords must have an isComplete column. Rows are not validated here.
    ''' </summary>
    Private Sub loadTemplate(template As String, templateID As Integer)
        'Purpose: Load selected template  
        Try
            Dim myData As ICompany = ChannelFactoryC.CreateChannel
            dtRecords.Clear()
            Dim dt As New DataTable
            dt = myData.TransactionsTemplateLoad(4, templateID, My.Settings.UserID, m_UserS).Copy
            CType(myData, System.ServiceModel.Channels.IChannel).Close()
            Dim x As Integer
            Dim dr As DataRow
            For x = 0 To dt.Rows.Count - 1
                dr = dtRecords.NewRow
                dr("LineNo") = Strings1.StatusPreview
                dr("ItemNumber") = dt.Rows(x)("ItemNumber")
                dr("Description") = dt.Rows(x)("Description")
                dr("Quantity") = dt.Rows(x)("Quantity")
                dr("Status") = Strings1.StatusPreview
                dr("isComplete") = 0
                dtRecords.Rows.InsertAt(dr, 0)
            Next x
            dtRecords.AcceptChanges()
            setCaptionttext()
            Me.txtCaptionText.Text = "Template " & template & " Loaded"
        Catch ex As Exception
            Dim msg As String = Title & ",  Error - unable to load template   "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Choosing a template in the combo loads it at once, but only after setup has finished.
    ''' </summary>
    Private Sub cmbTemplate_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        Dim x1 As Integer = Me.cmbTemplate.SelectedIndex
        If x1 < 0 Then Exit Sub
        Dim x As DataRowView = Me.cmbTemplate.SelectedItem
        loadTemplate(CStr(x.Item("Template")), CInt(Me.cmbTemplate.SelectedValue))
        e.Handled = True
    End Sub
#End Region
#Region "Save Data"
    ''' <summary>
    ''' Unloaded also fires when this page navigates to a kept-alive detail page, so the saved
    ''' values are written then as well.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        saveData()
    End Sub
    ''' <summary>
    ''' Overwrites the recent item file with at most 12 entries. The counter also counts blank
    ''' entries, which use up slots without being written. Errors are swallowed, as they are for the
    ''' registry write below.
    ''' </summary>
    Private Sub saveData()
        'Index
        Dim RecordNo As Integer
        Try
            If Me.cmbItemNo.Items.Count > 0 Then
                Dim sw As New IO.StreamWriter(LocalUserProgramData() & "\" & Name & "_index99.txt", False)
                For Each Line As String In Me.cmbItemNo.Items
                    If Line > "" Then sw.WriteLine(Line)
                    RecordNo += 1
                    If RecordNo = 12 Then Exit For
                Next
                sw.Close()
            End If
        Catch ex As Exception
        End Try
        Try
            Dim key As Microsoft.Win32.RegistryKey
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)
            ' Values are written as strings, which Page_Loaded converts back with Convert.
            If key IsNot Nothing Then
                key.SetValue("TimeReq", Me.txtTimeComponent.Text)
                key.SetValue("month", Me.chkMonthInterval.IsChecked.ToString)
                key.SetValue("loctype", Me.cmbLocationType.SelectedIndex.ToString)
                key.Close()
            Else
                ' When the page's key is missing, CreateSubKey opens or creates each level of the
                ' path below Software, and the values are then written into the new key.
                Dim regKey1 As Microsoft.Win32.RegistryKey
                Dim regKey2 As Microsoft.Win32.RegistryKey
                Dim regKey As Microsoft.Win32.RegistryKey
                regKey1 = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                regKey2 = regKey1.CreateSubKey("Beltevex")
                regKey = regKey2.CreateSubKey(Name)
                regKey.SetValue("TimeReq", Me.txtTimeComponent.Text)
                regKey.SetValue("month", Me.chkMonthInterval.IsChecked.ToString)
                regKey.SetValue("loctype", Me.cmbLocationType.SelectedIndex.ToString)
                regKey.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region
End Class
