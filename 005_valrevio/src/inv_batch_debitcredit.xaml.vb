' Builds a batch of stock credits or debits in one DataTable, dtRecords, edits it in a paged grid
' built in code, checks it against the server and posts it. Rows come from a single item, a
' filtered server stock report, a CSV or spreadsheet import, or the preview XML saved when the
' page last unloaded. The constructor's DebitCredit string chooses the mode, which changes the
' visible controls, the registry subkey and file names, and which server call posts the batch.
' lockfire stops selection handlers from firing during changes made by code, and
' pagerowstartcount/pagerowendcount pick the visible slice of dtRecords. Page_Loaded restores
' settings, Page_UnLoaded writes them back, and Option Compare Text makes every "=" string
' comparison case-insensitive.
Option Compare Text

Imports System.ServiceModel
Imports mireto.WFC
Imports mireto
Imports gartara
Imports gartara.ReportEnums
Imports gartara.DocumentEnums
Imports gartara.serviceDataContracts
Imports mireto.RGrid
Imports Microsoft.Win32
Imports System.Windows
Imports pelrirex
Imports System.IO
Imports PdfLayout = Obmevel.Drawing.Layout

Partial Public Class StockBatchPage
    Inherits Page

    ''' <summary>
    ''' Output folder for generated PDFs. It is restored from the registry, falls back to
    ''' filepaths.Inventory() when empty, can be changed with the folder browser, and is written
    ''' back on unload.
    ''' </summary>
    Private filepath As String = ""
    ''' <summary>
    ''' Full path of the last generated PDF, set by pdfReceipt and opened by MouseUp_HyperLinkPDF.
    ''' readData declares a local of the same name, so that method does not touch this field.
    ''' </summary>
    Private fullPath As String = ""
    ''' <summary>
    ''' The working batch. Every grid cell and remove button keeps the index of its row here in its
    ''' Tag, and the edit, link and remove handlers use that index. The columns come from whichever
    ''' source loaded the table last.
    ''' </summary>
    Private dtRecords As New DataTable

    Private Rowcount As Integer
    ''' <summary>
    ''' Branch accounts for Debit mode. loadBRIndex inserts a "Not Specified" row with AccountID 0
    ''' at index 0, so row n here matches item n in cmbBranchName, and btnSaveAll relies on that to
    ''' look up the AccountID.
    ''' </summary>
    Private dtBranchIndex As New DataTable
    ''' <summary>
    ''' Re-entry guard for the selection-changed handlers. While it is 0 they return at once, so
    ''' code can set combo indexes or items without starting loadPage or getItem. Code sets it back
    ''' to 1 once the programmatic change is done.
    ''' </summary>
    Private lockfire As Integer

    ''' <summary>
    ''' Either "Debit" or "Credit". Besides choosing the mode, it is part of the window title, the
    ''' registry subkey, the recent-items file name and the preview XML file name.
    ''' </summary>
    Private m_DebitCredit As String = "Credit"
    ''' <summary>
    ''' Item number passed by the caller. When it is non-empty, Page_Loaded shows only that item's
    ''' locations and skips the usual restore of filters and preview.
    ''' </summary>
    Private m_itemNo As String = String.Empty

    ''' <summary>
    ''' First dtRecords index on the visible page, inclusive. setBody draws rows from here up to,
    ''' but not including, pagerowendcount.
    ''' </summary>
    Private pagerowstartcount As Integer
    Private pagerowendcount As Integer
    ''' <summary>
    ''' Number of data rows per grid page, used by the page-jump, end-page, previous and next
    ''' handlers.
    ''' </summary>
    Private rowspan As Integer = 12

    ''' <summary>
    ''' Kept so Page_UnLoaded removes the Navigating handler from the same service it was added to.
    ''' </summary>
    Private m_navigationService As System.Windows.Navigation.NavigationService
    ''' <summary>
    ''' When False, HasUpdatedRow skips the unsaved-changes prompt. It is cleared only before
    ''' opening item details and is set back to True at the end of the next full Page_Loaded.
    ''' </summary>
    Private m_MainFormClosing As Boolean = True

    Public Sub New(ByVal DebitCredit As String, ByVal itemNo As String)

        ' this page loads if the main page has a searched item header.
        ' we need to set the filter to Item Header search and load the page
        ' if itemno is "" then use filter value instead

        InitializeComponent()

        ' Both values are only stored here; Page_Loaded reads them, because the controls and the
        ' navigation service are not ready until the page is loaded.
        m_DebitCredit = DebitCredit
        m_itemNo = itemNo
    End Sub

#Region "Page Load Event"

    ''' <summary>
    ''' All state is rebuilt only when KeepAlive is False. After a return from a page opened with
    ''' KeepAlive True, the same instance is shown again with dtRecords and the controls as they
    ''' were, and only the handler hookup and the flag resets at the end run.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        statBarSettings()

        m_navigationService = Me.NavigationService
        ' A handler is added on every load and removed in Page_UnLoaded, so each load/unload pair
        ' leaves exactly one subscription.
        AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating

        If Me.KeepAlive = False Then
            ' Keeps the combo handlers quiet while registry values set their SelectedIndex, which
            ' would otherwise call loadPage before the filters are ready.
            lockfire = 0

            ' Runs before the registry restore because it fills cmbTransaction. Setting
            ' SelectedIndex before the items exist would not select anything.
            loadAttributes()

            loadInvStat99()

            If m_DebitCredit = "Debit" Then
                ' Only Debit mode shows and posts a branch, so Credit mode makes no server call
                ' for the list.
                loadBRIndex()
            End If

            Dim key As RegistryKey
            Dim filter2 As Integer = -1

            ' Opened writable under the current user. On the first run the key does not exist, so
            ' every control keeps its XAML default and filter2 stays -1.
            key = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & "_" & m_DebitCredit, True)
            If Not (key Is Nothing) Then

                txtReference.Text = CStr(key.GetValue("value", ""))
                filepath = CStr(key.GetValue("filepath", ""))
                ' saveIndexes stores booleans as "True"/"False" strings, and Convert.ToBoolean
                ' parses those. The numeric default 0 converts to False when the value is missing.
                chkItemAdditive.IsChecked = Convert.ToBoolean(key.GetValue("itemadditive", 0))

                cmbTransaction.SelectedIndex = Convert.ToInt32(key.GetValue("transaction", 0))
                ' saveIndexes writes this value as "Position". Registry value names are
                ' case-insensitive, so this read finds it. The default of 1 selects PDF output in
                ' btnSaveAll.
                cmbPrintAcrobat.SelectedIndex = Convert.ToInt32(key.GetValue("position", 1))

                cmbMainFilter.SelectedIndex = Convert.ToInt32(key.GetValue("main", 0))
                ' Kept in a local and applied after loadFilter has filled cmbFilter with the list
                ' that matches the restored main filter.
                filter2 = Convert.ToInt32(key.GetValue("filter2", -1))

                ' This assignment replaces the one made from "value". saveIndexes writes the same
                ' text under both names, so the two normally agree.
                txtReference.Text = CStr(key.GetValue("reference", ""))
                chkPreview.IsChecked = Convert.ToBoolean(key.GetValue("preview", 0))

                key.Close()
            End If

            lockfire = 0

            ' An empty path means nothing was stored yet, or an empty string was stored.
            If filepath.Length = 0 Then
                filepath = filepaths.Inventory()
            End If

            lblpdfFilepath.Text = filepath

            ' Item mode. The main filter is forced to index 0 while lockfire is still 0, so no
            ' report loads. getItem then loads the item, and Exit Sub skips the preview restore,
            ' loadFilter and reset used by the normal path.
            If m_itemNo <> "" Then
                ' just load items 
                cmbMainFilter.SelectedIndex = 0 ' search by item or item header
                dtRecords.Clear()
                getItem(m_itemNo)
                ' Marks the loaded rows Unchanged, so HasUpdatedRow only reacts to edits the user
                ' makes afterwards.
                dtRecords.AcceptChanges()
                Exit Sub
            End If

            ' When preview is on, the batch written by saveData on the last unload is reloaded, so
            ' an unposted batch survives leaving the page.
            If chkPreview.IsChecked = True Then
                ' look for preview datatable
                readData()
            End If

            loadFilter()
            ' A stored index of -1, or a page opened for the first time, leaves cmbFilter without
            ' a selection until setFilterBackGround picks the first entry.
            cmbFilter.SelectedIndex = filter2

            ' From here on, selection changes made by the user reload data.
            lockfire = 1

            ' Only runs a report when the preview restore produced no rows, so restored rows are
            ' not replaced by a fresh server query.
            If (dtRecords.Rows.Count = 0) Then
                loadPage()

                ' Puts the page into the unposted state: the save button is enabled, the status
                ' shows preview text and the total is recalculated.
                reset()
            End If

            cmbItemNo.Focus()
            dtRecords.AcceptChanges()       ' no changes have been made - so reset any transaction status 
        End If

        ' Cleared so the next unload saves state, unless a handler sets KeepAlive to True again
        ' before navigating away.
        Me.KeepAlive = False
        m_MainFormClosing = True
    End Sub

    ''' <summary>
    ''' Runs before any navigation away from the page, including btnOK and the links. Choosing
    ''' Cancel in the prompt keeps the user on the page.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        If HasUpdatedRow() = MessageBoxResult.Cancel Then
            e.Cancel = True
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Prompts at the first row whose RowState is Modified. That state comes from editing Quantity
    ''' or UnitValue after the last AcceptChanges. Added or Deleted rows do not prompt. Returns OK
    ''' without asking when there are no rows or m_MainFormClosing is False.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult
        If m_MainFormClosing AndAlso dtRecords.Rows.Count > 0 Then
            For i = 0 To dtRecords.Rows.Count - 1
                If dtRecords.Rows(i).RowState = DataRowState.Modified Then
                    Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl, Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
                End If
            Next
        End If
        Return MessageBoxResult.OK
    End Function

    Private Sub cmbTransaction_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' always goto branch index 0

        If cmbTransaction.SelectedIndex = 1 Then ' raw material issue
            ' Index 0 is the "Not Specified" row that loadBRIndex inserts. Index 1 of
            ' cmbTransaction exists only in Debit mode.
            Me.cmbBranchName.SelectedIndex = 0
        End If
        e.Handled = True
    End Sub

    Private Sub statBarSettings()
        ' Title is also used in error messages, print headings, the document log name and the PDF
        ' continuation header.
        Me.Title = "Inventory Stock " & m_DebitCredit
        Me.WindowTitle = "Inventory Stock " & m_DebitCredit
        Me.lblBtnSaveAllName1.Text = "Save " & m_DebitCredit & " Records"
    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        ' Opened modeless, so the user can keep working on the page while the help is open.
        Dim newHelp As New ManualWindow(UserManual.InventoryIndex, Me.WindowTitle)
        newHelp.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        newHelp.Show()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Both paths raise Navigating, so unsaved edits are still checked first.
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Me.NavigationService.Navigate(New Uri("hmp_mnp.xaml", UriKind.Relative))
        End If
    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Works on a copy so that marking columns Hidden for export does not hide them in the live
        ' grid, which skips Hidden columns too.
        Dim pagetable As New DataTable
        pagetable = dtRecords.Copy

        ' Columns.Item returns Nothing for a missing column, so each named column must exist or
        ' setting ColumnMapping throws. The "Lastupdated" lookup still finds "LastUpdated",
        ' because DataColumnCollection falls back to a case-insensitive match.
        pagetable.Columns.Item("LocationID").ColumnMapping = System.Data.MappingType.Hidden
        pagetable.Columns.Item("Type").ColumnMapping = System.Data.MappingType.Hidden

        pagetable.Columns.Item("Lastupdated").ColumnMapping = System.Data.MappingType.Hidden

        Dim rpt As New ExcelPrintData
        rpt.CopyToExcel(pagetable, "")
    End Sub

    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim pagetable As New DataTable
        pagetable = dtRecords.Copy

        pagetable.Columns.Item("LocationID").ColumnMapping = System.Data.MappingType.Hidden
        pagetable.Columns.Item("Type").ColumnMapping = System.Data.MappingType.Hidden

        pagetable.Columns.Item("Lastupdated").ColumnMapping = System.Data.MappingType.Hidden

        ' The second argument keeps the clipboard data after the application exits.
        Clipboard.SetDataObject(TableToString(pagetable, True), True)
    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        PrintNote()
    End Sub

    ''' <summary>
    ''' Returns False after logging any exception. btnSaveAll uses that result to stop before it
    ''' logs the document and updates Stock locally.
    ''' </summary>
    Private Function PrintNote() As Boolean
        Try
            Dim prn As New PrintGrids
            prn.SourceTable = dtRecords.Copy
            ' The printed copy hides the location key, current stock, type and unit value, so the
            ' note shows items, places and quantities only.
            prn.SourceTable.Columns.Item("LocationID").ColumnMapping = System.Data.MappingType.Hidden
            prn.SourceTable.Columns.Item("Stock").ColumnMapping = System.Data.MappingType.Hidden

            prn.SourceTable.Columns.Item("Type").ColumnMapping = System.Data.MappingType.Hidden
            prn.SourceTable.Columns.Item("UnitValue").ColumnMapping = System.Data.MappingType.Hidden

            Dim branch As String = ""
            ' The branch is added only for a real branch. Index 0 is the "Not Specified"
            ' placeholder.
            If m_DebitCredit = "Debit" And cmbBranchName.SelectedIndex > 0 Then
                branch = "      Branch:   " + cmbBranchName.SelectedItem
            End If
            Dim reference As String = Me.txtReference.Text
            Dim status As String = Me.txtRowCount.Text
            ' An enabled save button means the batch has not been posted. The header then reads as
            ' a preview with a row count, instead of the entered reference and the posted status.
            If btnSave.IsEnabled Then
                reference = Strings1.StatusPreview
                status = Strings1.RecordsFound(dtRecords.Rows.Count)
            End If

            prn.PrintDatatable(Title, "Reference: " & reference, "Status: " & status, "Type: " & Me.cmbTransaction.Text & branch, False, True)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToValidate(Title), ex, False)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "Load Attributes"

    Private Sub loadAttributes()

        ' Debit mode offers Distribution and Raw Material Issue and shows the branch selector.
        ' Credit mode offers only Distribution and hides the transaction and branch controls.
        ' Items.Clear drops the current selection, which the registry restore sets again later.
        If m_DebitCredit = "Debit" Then
            sep99.Visibility = Windows.Visibility.Visible
            lblBranch.Visibility = Windows.Visibility.Visible
            cmbBranchName.Visibility = Windows.Visibility.Visible

            cmbTransaction.Items.Clear()
            cmbTransaction.Items.Add("Distribution")
            cmbTransaction.Items.Add("Raw Material Issue")

        Else
            cmbTransaction.Items.Clear()
            cmbTransaction.Items.Add("Distribution")

            sep99.Visibility = Windows.Visibility.Collapsed
            lblBranch.Visibility = Windows.Visibility.Collapsed
            cmbBranchName.Visibility = Windows.Visibility.Collapsed
            cmbTransaction.Visibility = Windows.Visibility.Hidden

            lblTransactionType.Visibility = Windows.Visibility.Hidden
            sepTransactionType.Visibility = Windows.Visibility.Hidden

        End If

    End Sub

    ''' <summary>
    ''' Reads the recent item numbers, one per line, from a per-user file whose name includes the
    ''' page name and mode. saveIndexes writes that file. A missing file leaves the list empty and
    ''' still returns True.
    ''' </summary>
    Private Function loadInvStat99() As Boolean

        Try
            cmbItemNo.Items.Clear()
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData & "\" & Me.Name & "_" & m_DebitCredit & "_index99.txt") Then
                ' The True argument lets the reader detect the encoding from a byte-order mark.
                Dim objReader As New System.IO.StreamReader(filepaths.LocalUserProgramData & "\" & Me.Name & "_" & m_DebitCredit & "_index99.txt", True)

                Do While objReader.Peek() <> -1
                    cmbItemNo.Items.Add(objReader.ReadLine())
                Loop
                objReader.Close()
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadSavedIndexFile(Title), ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Binds cmbFilter to a warehouse or pick-location list with PlantID as the value that
    ''' LoadFilteredReport sends. Any other typeID binds an empty table, so cmbFilter ends up with
    ''' no items.
    ''' </summary>
    Private Function getPlantIndex(ByVal typeID As Integer) As Boolean
        Try
            Dim lPlantIndex As New DataTable
            If typeID = PlantTypes.WH_Warehouse Then
                ' Copied so the extra row is not added to the cached index. The appended entry has
                ' PlantID 0, so choosing it sends id 0 to the report.
                lPlantIndex = AttributeCache.WarehouseIndex(PlantTypes.WH_Warehouse).Copy
                Dim DR0 As DataRow = lPlantIndex.NewRow()
                DR0("Name") = "*All Warehouses*"
                DR0("PlantID") = 0

                lPlantIndex.Rows.Add(DR0)

            ElseIf typeID = PlantTypes.WH_PickLocation Then
                lPlantIndex = AttributeCache.WarehouseIndex(PlantTypes.WH_PickLocation).Copy
            End If

            ' ItemsSource is set to Nothing before the value and display paths change, then the
            ' new view is bound, so the new paths apply to a fresh item source.
            cmbFilter.ItemsSource = Nothing
            cmbFilter.SelectedValuePath = "PlantID"
            cmbFilter.DisplayMemberPath = "Name"
            cmbFilter.ItemsSource = lPlantIndex.DefaultView

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Warehouse List"), ex, False)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "Mouse Up/Down/Left Click"

    Private Sub MouseUp_NavBranchTransactions(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' KeepAlive True keeps this instance for the return trip. Page_UnLoaded then skips saving,
        ' and Page_Loaded skips the reload when the user comes back.
        Me.KeepAlive = True

        Dim navService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)

        Dim Page As New InventoryDebitsPage
        navService.Navigate(Page)

        e.Handled = True
    End Sub


    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' e.Source must be a TextBlock, so this handler is only meant for text-block links.
        Dim txb As System.Windows.Controls.TextBlock = CType(e.Source, System.Windows.Controls.TextBlock)
        txb.TextDecorations = System.Windows.TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim txb As System.Windows.Controls.TextBlock = CType(e.Source, System.Windows.Controls.TextBlock)
        txb.TextDecorations = Nothing
    End Sub

    Private Sub MouseUp_DocumentFilePath(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Starts in the current folder when it still exists. The folder changes only when the
        ' dialog returns OK.
        Dim fb As New System.Windows.Forms.FolderBrowserDialog

        If My.Computer.FileSystem.DirectoryExists(filepath) Then
            fb.SelectedPath = filepath
        End If

        If fb.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            filepath = fb.SelectedPath
            lblpdfFilepath.Text = filepath
        End If

    End Sub

    Private Sub MouseUp_HyperLinkPDF(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' fullPath is empty until a PDF has been generated in this session, so the link reports
        ' "File not found" before that.
        If My.Computer.FileSystem.FileExists(fullPath) = False Then
            MessageBox.Show("File not found", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Dim psi As System.Diagnostics.ProcessStartInfo
        Dim pro As New System.Diagnostics.Process

        ' Starts a process for the PDF path itself instead of naming a program.
        psi = New System.Diagnostics.ProcessStartInfo(fullPath)
        pro.StartInfo = psi
        pro.Start()
    End Sub

#End Region

#Region "Read Data"

    ''' <summary>
    ''' Loads the branch accounts, puts "Not Specified" (AccountID 0) first, and fills cmbBranchName
    ''' in the same order. Combo index and table row index therefore always match, and btnSaveAll
    ''' depends on that. Errors are logged, and the list may then be empty.
    ''' </summary>
    Private Sub loadBRIndex()
        ' read in all the items 
        Try
            Dim pc As ICompany = ChannelFactoryC.CreateChannel
            dtBranchIndex = pc.InventoryBranchIndexLoad(My.Settings.UserID, m_UserS).Copy
            CType(pc, IClientChannel).Close()

            ' add a blank row at top of table
            Dim DR As DataRow = dtBranchIndex.NewRow()
            DR("AccountID") = 0
            DR("AccountName") = "Not Specified"
            DR("LastUpdated") = Now

            dtBranchIndex.Rows.InsertAt(DR, 0)
            ' Marks the inserted row Unchanged, so the table holds no pending changes.
            dtBranchIndex.AcceptChanges()

            cmbBranchName.Items.Clear()
            For i = 0 To dtBranchIndex.Rows.Count - 1
                cmbBranchName.Items.Add(dtBranchIndex.Rows(i).Item("AccountName"))
            Next

            If cmbBranchName.Items.Count > 0 Then
                cmbBranchName.SelectedIndex = 0
            End If

            Dim Key As RegistryKey
            Key = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & "_" & m_DebitCredit, True)
            If Not (Key Is Nothing) Then

                ' Restores the branch chosen last time. The value is stored as a string and
                ' converted with CInt. If the branch list has become shorter, the stored index can
                ' point past its end.
                cmbBranchName.SelectedIndex = CInt(Key.GetValue("brindex", 0))
                Key.Close()

            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Branch List"), ex, False)
        End Try
    End Sub

#End Region

#Region "Read Data"

    ''' <summary>
    ''' Reloads the batch that saveData wrote with its schema, so the column types come back as
    ''' saved. The table is cleared first. A missing file leaves it empty, and setContent still
    ''' redraws the grid at page 1.
    ''' </summary>
    Private Sub readData()
        Try
            dtRecords.Clear()

            Dim fullPath As String = System.IO.Path.Combine(filepaths.LocalUserProgramData(), "stock_" & m_DebitCredit.ToLower & ".xml")

            If My.Computer.FileSystem.FileExists(fullPath) Then
                dtRecords.ReadXml(fullPath)

                getTotalValue()
                ' The status tells the user that these rows are an unposted preview.
                txtRowCount.Text = Strings1.StatusPreview
            End If
            setContent(True)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadSavedIndexFile(Title), ex, False)
        End Try
    End Sub

#End Region

#Region "Content - cmbs Filter"
    ''' <summary>
    ''' loadFilter replaces cmbFilter's items, and setFilterBackGround then selects index 0. Keeping
    ''' lockfire at 0 during that stops cmbFilter_SelectionChanged from running loadPage as well, so
    ''' the page loads once with the new filter.
    ''' </summary>
    Private Sub cmbMainFilter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lockfire = 0 Then
            Exit Sub
        End If

        lockfire = 0
        loadFilter()

        lockfire = 1
        loadPage()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Changing the second-level filter reruns the current main-filter report with the newly
    ''' selected id.
    ''' </summary>
    Private Sub cmbFilter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lockfire = 0 Then
            Exit Sub
        End If

        loadPage()
    End Sub

    Private Sub txtSearchValue_Keydown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            preFilterCheck()
            e.Handled = True
        End If
    End Sub

    Private Sub preFilterCheck()
        Me.loadPage()
    End Sub

    ''' <summary>
    ''' Dispatches on the main filter. Index 0 loads locations for cmbItemNo's first entry, where
    ''' getItem places the most recently found item. Indexes 1 to 8 clear the batch and request the
    ''' matching server report. Afterwards the page is reset to the unposted state and redrawn from
    ''' page 1.
    ''' </summary>
    Private Sub loadPage()
        If cmbMainFilter.SelectedIndex = 0 Then

            Dim searchItem As String = ""

            If cmbItemNo.Items.Count > 0 Then
                ' With the additive box ticked, the item's rows are added to the current batch, so
                ' several items can be collected. The same item added twice gives duplicate rows.
                If chkItemAdditive.IsChecked = False Then
                    dtRecords.Clear()
                End If
                LoadLocationsbyItemNumber(cmbItemNo.Items.Item(0).ToString)
            Else
                ' No recent items means the report is requested with an empty item number.
                LoadLocationsbyItemNumber(searchItem)
            End If

        ElseIf cmbMainFilter.SelectedIndex = 1 Then
            ' load branch stock 
            dtRecords.Clear()
            LoadFilteredReport(StockReport.RB_Branch)

        ElseIf cmbMainFilter.SelectedIndex = 2 Then
            dtRecords.Clear()
            LoadFilteredReport(StockReport.RC_Category)

        ElseIf cmbMainFilter.SelectedIndex = 3 Then
            dtRecords.Clear()
            ' load by BOM 
            LoadFilteredReport(StockReport.RE_BOMLevel)

        ElseIf cmbMainFilter.SelectedIndex = 4 Then
            ' Load by pick location
            dtRecords.Clear()
            LoadFilteredReport(StockReport.RD_AllPickLocations)

        ElseIf cmbMainFilter.SelectedIndex = 5 Then
            ' Load by brand
            dtRecords.Clear()
            LoadFilteredReport(StockReport.RF_Brand)

        ElseIf cmbMainFilter.SelectedIndex = 6 Then
            ' Load by design
            dtRecords.Clear()
            LoadFilteredReport(StockReport.RG_Design)

        ElseIf cmbMainFilter.SelectedIndex = 7 Then
            ' Load by color
            dtRecords.Clear()
            LoadFilteredReport(StockReport.RH_Color)

        ElseIf cmbMainFilter.SelectedIndex = 8 Then
            ' Load by material
            dtRecords.Clear()
            LoadFilteredReport(StockReport.Ri_Material)

        End If

        ' reset runs even after a failed load, so the status and total always match whatever
        ' dtRecords holds now.
        reset()

        If dtRecords.Columns.Contains("LastUpdated") Then
            ' Hidden columns are skipped by the grid and by exports. The column exists only when
            ' the source returned it.
            dtRecords.Columns("LastUpdated").ColumnMapping = MappingType.Hidden
        End If
        setContent(True)
    End Sub

    ''' <summary>
    ''' Index 0 switches to item entry. Every other index shows cmbFilter bound to a lookup list,
    ''' whose SelectedValuePath becomes the id sent by LoadFilteredReport. setFilterBackGround then
    ''' selects the first entry if none is selected and marks an empty list.
    ''' </summary>
    Private Sub loadFilter()

        If cmbMainFilter.SelectedIndex = 0 Then ' item or item header
            setFilter2Mode(False)

        ElseIf cmbMainFilter.SelectedIndex = 1 Then ' Branch
            setFilter2Mode(True)
            getPlantIndex(PlantTypes.WH_Warehouse)

        ElseIf cmbMainFilter.SelectedIndex = 2 Then
            ' load category
            setFilter2Mode(True)
            cmbFilter.ItemsSource = Nothing
            cmbFilter.SelectedValuePath = "CategoryID"
            cmbFilter.DisplayMemberPath = "Display"
            cmbFilter.ItemsSource = AttributeCache.ItemCategoryAsIndentedTreeStructure.DefaultView

        ElseIf cmbMainFilter.SelectedIndex = 3 Then
            ' Load by BOM Code 
            setFilter2Mode(True)
            cmbFilter.ItemsSource = Nothing
            cmbFilter.SelectedValuePath = "LevelsID"
            cmbFilter.DisplayMemberPath = "Levels"
            cmbFilter.ItemsSource = Functions1.InventoryBOMCodes.DefaultView

        ElseIf cmbMainFilter.SelectedIndex = 4 Then
            ' load warehouse picking locations
            setFilter2Mode(True)
            getPlantIndex(PlantTypes.WH_PickLocation)

        ElseIf cmbMainFilter.SelectedIndex = 5 Then
            ' load brand
            setFilter2Mode(True)

            cmbFilter.ItemsSource = Nothing
            cmbFilter.SelectedValuePath = "CodeID"
            cmbFilter.DisplayMemberPath = "CodeName"
            cmbFilter.ItemsSource = Functions1.ItemBrandCodes.DefaultView

        ElseIf cmbMainFilter.SelectedIndex = 6 Then
            ' load size
            setFilter2Mode(True)

            cmbFilter.ItemsSource = Nothing
            cmbFilter.SelectedValuePath = "CodeID"
            cmbFilter.DisplayMemberPath = "CodeName"
            cmbFilter.ItemsSource = Functions1.ItemSizeCodes.DefaultView

        ElseIf cmbMainFilter.SelectedIndex = 7 Then
            ' load color
            setFilter2Mode(True)

            cmbFilter.ItemsSource = Nothing
            cmbFilter.SelectedValuePath = "CodeID"
            cmbFilter.DisplayMemberPath = "CodeName"
            cmbFilter.ItemsSource = Functions1.ItemColorCodes.DefaultView

        ElseIf cmbMainFilter.SelectedIndex = 8 Then
            ' load material
            setFilter2Mode(True)

            cmbFilter.ItemsSource = Nothing
            cmbFilter.SelectedValuePath = "MaterialID"
            cmbFilter.DisplayMemberPath = "Material"
            cmbFilter.ItemsSource = Functions1.ItemMaterial.DefaultView

        End If

        setFilterBackGround()
    End Sub

    ''' <summary>
    ''' Item mode and filter-list mode show separate controls, so only the inputs for the chosen
    ''' search are visible.
    ''' </summary>
    Private Sub setFilter2Mode(ByVal combofilter As Boolean)
        cmbFilter.Background = Brushes.White
        If combofilter Then
            cmbFilter.Visibility = Windows.Visibility.Visible
            btnViewAdditionalSearch.Visibility = Windows.Visibility.Collapsed
            cmbItemNo.Visibility = Windows.Visibility.Collapsed
            chkItemAdditive.Visibility = Windows.Visibility.Collapsed
        Else
            cmbFilter.Visibility = Windows.Visibility.Collapsed
            btnViewAdditionalSearch.Visibility = Windows.Visibility.Visible
            cmbItemNo.Visibility = Windows.Visibility.Visible
            chkItemAdditive.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Casts the selected main filter to ComboBoxItem for its tooltip text. The main filter's items
    ''' must be ComboBoxItem elements, with one selected whenever cmbFilter has items.
    ''' </summary>
    Private Sub setFilterBackGround()

        Dim selitem As ComboBoxItem = CType(cmbMainFilter.SelectedItem, ComboBoxItem)

        If cmbFilter.Items.Count > 0 Then
            cmbFilter.Background = Brushes.White
            cmbFilter.ToolTip = "selected " & selitem.Content.ToString.ToLower

        Else
            ' Yellow with no tooltip marks a lookup list with no entries to choose from.
            cmbFilter.Background = Brushes.Yellow
            cmbFilter.ToolTip = Nothing

        End If
        If cmbFilter.Items.Count > 0 And cmbFilter.SelectedIndex < 0 Then
            ' Selecting the first entry raises cmbFilter_SelectionChanged, which reloads the page
            ' unless lockfire is 0 at the time.
            cmbFilter.SelectedIndex = 0
        End If
    End Sub

#End Region

#Region "Content - Grid methods and actions"

    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Cleared so the next unload saves again. Because the table is cleared before loadPage, a
        ' refresh in additive item mode keeps only the current item's rows.
        Me.KeepAlive = False
        dtRecords.Clear()
        loadPage()
    End Sub

    Private Sub lblCurrentPage_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' Turns a typed 1-based page number into a start row, capping it at the last page.
        ' Example: 30 rows with rowspan 12 make 3 pages, so typing 5 gives cp 3, then 2 after the
        ' decrement, and the start becomes 24, which shows rows 24 to 29.
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            If isWholeNumber.valid(lblCurrentPage.Text) Then

                If dtRecords.Rows.Count = 0 Then
                    Exit Sub
                End If

                Dim cp As Integer = CInt(lblCurrentPage.Text)
                If cp > Math.Ceiling(dtRecords.Rows.Count / rowspan) Then
                    cp = Math.Ceiling(dtRecords.Rows.Count / rowspan)
                End If
                cp -= 1
                pagerowstartcount = rowspan * cp

                setContent(False)
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub MouseUp_NavEndPage(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Start of the last page. Example: 30 rows give a ceiling of 2.5, which is 3, so cp
        ' becomes 2 and the start 24. An empty table gives a start of -12, and setBody then draws
        ' nothing.
        Dim cp As Integer = CInt(Math.Ceiling(dtRecords.Rows.Count / rowspan).ToString)
        cp -= 1
        pagerowstartcount = rowspan * cp

        setContent(False)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from dtRecords. SetUpContentGrid receives the page bounds and paging
    ''' controls. One column definition is added per drawn data column, so data column i is also
    ''' grid column i, and a blank column at the end holds the remove buttons. True returns to page
    ''' 1.
    ''' </summary>
    Private Sub setContent(ByVal resetPageCount As Boolean)
        If resetPageCount = True Then
            pagerowstartcount = 0
            pagerowendcount = 0
        End If
        Dim columnoffset As Integer
        Dim ColSpan As Integer

        Dim i As Integer

        SetUpContentGrid(Me.dg1, rowspan, pagerowstartcount, pagerowendcount, dtRecords.Rows.Count, txtRowCount, lblCurrentPage, lblPageCount, hypNext, hypPrevious)

        ' set columns 
        columnoffset = 2

        ColSpan = 0
        ' The loop stops at Columns.Count - 2, so the table's last column never gets a grid
        ' column. Hidden columns still get an Auto-width definition so the indexes stay aligned.
        ' Example: 9 columns give definitions 0 to 7, and the blank column becomes index 8.
        For i = 0 To dtRecords.Columns.Count - columnoffset
            ColSpan += 1
            Dim colDef As New ColumnDefinition

            If dtRecords.Columns(i).ColumnName = "ItemNumber" Then
                colDef.Width = New GridLength(1, GridUnitType.Auto)
                colDef.MinWidth = 110
                dg1.ColumnDefinitions.Add(colDef)
            ElseIf dtRecords.Columns(i).ColumnName = "Description" Then
                colDef.Width = New GridLength(1, GridUnitType.Star)
                dg1.ColumnDefinitions.Add(colDef)
            ElseIf dtRecords.Columns(i).ColumnName = "Warehouse" Then
                colDef.Width = New GridLength(1, GridUnitType.Star)
                dg1.ColumnDefinitions.Add(colDef)
            ElseIf dtRecords.Columns(i).ColumnName = "Location" Then
                colDef.Width = New GridLength(1, GridUnitType.Star)
                dg1.ColumnDefinitions.Add(colDef)
            ElseIf dtRecords.Columns(i).ColumnName = "Type" Then
                colDef.Width = New GridLength(1, GridUnitType.Auto)
                dg1.ColumnDefinitions.Add(colDef)
            ElseIf dtRecords.Columns(i).ColumnName = "Quantity" Then
                colDef.Width = New GridLength(1, GridUnitType.Auto)
                colDef.MinWidth = 100
                dg1.ColumnDefinitions.Add(colDef)
            ElseIf dtRecords.Columns(i).ColumnName = "UnitValue" Then
                colDef.Width = New GridLength(1, GridUnitType.Auto)
                colDef.MinWidth = 85
                dg1.ColumnDefinitions.Add(colDef)
            Else
                colDef.Width = New GridLength(1, GridUnitType.Auto)
                dg1.ColumnDefinitions.Add(colDef)
            End If

        Next

        ' Covers a table with fewer than two columns, so the separator and row backgrounds still
        ' span one column.
        If ColSpan = 0 Then
            ColSpan = 1
        End If

        Dim colDefblank As New ColumnDefinition
        colDefblank.Width = New GridLength(1, GridUnitType.Auto)
        dg1.ColumnDefinitions.Add(colDefblank)
        ' The blank column is counted so the separator and the row backgrounds also reach across
        ' the remove-button column.
        ColSpan += 1

        For i = 0 To dtRecords.Columns.Count - columnoffset

            If Not dtRecords.Columns(i).ColumnMapping = MappingType.Hidden Then

                ' Stock and Quantity headers are centred to match their centred values. The
                ' lower-case column name is passed as the tooltip.
                If dtRecords.Columns(i).ColumnName.ToString = "Stock" Or dtRecords.Columns(i).ColumnName.ToString = "Quantity" Then
                    dg1.Children.Add(getColHeaderTextblock(0, i, setMiddleSpace(dtRecords.Columns(i).ColumnName.ToString), setMiddleSpace(dtRecords.Columns(i).ColumnName.ToLower), HorizontalAlignment.Center))
                Else
                    dg1.Children.Add(getColHeaderTextblock(0, i, setMiddleSpace(dtRecords.Columns(i).ColumnName.ToString), setMiddleSpace(dtRecords.Columns(i).ColumnName.ToLower), HorizontalAlignment.Left))
                End If

            End If
        Next

        ' Grid row 0 holds the headers and row 1 this separator line, so data rows start at grid
        ' row 2.
        Dim h0 As New System.Windows.Shapes.Rectangle
        h0.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        h0.Stroke = Brushes.DarkGray
        h0.StrokeThickness = 2
        Grid.SetRow(h0, 1)
        Grid.SetColumn(h0, 0)
        Grid.SetColumnSpan(h0, ColSpan)
        dg1.Children.Add(h0)

        ' add rows 

        setBody(columnoffset, ColSpan)
    End Sub

    ''' <summary>
    ''' Draws dtRecords rows from pagerowstartcount to pagerowendcount - 1 into grid rows starting
    ''' at 2, alternating two background elements by row parity. Quantity is always editable, and
    ''' UnitValue is editable only in Credit mode. In Debit mode UnitValue is read-only, because
    ''' validate fills it from the item's average value.
    ''' </summary>
    Private Sub setBody(ByVal columnoffset As Integer, ByVal colspan As Integer)

        ' A negative start, or a page with no rows, draws only the headers.
        If pagerowstartcount < 0 Then Exit Sub
        If pagerowstartcount = pagerowendcount Then Exit Sub

        Dim i As Integer
        Dim row As Integer = 2
        For r = pagerowstartcount To pagerowendcount - 1

            If row Mod 2 = 0 Then
                dg1.Children.Add(RGrid.StackPanel(row, 0, colspan))
            Else
                dg1.Children.Add(RGrid.Border(row, 0, colspan))
            End If

            For i = 0 To dtRecords.Columns.Count - columnoffset

                If Not dtRecords.Columns(i).ColumnMapping = MappingType.Hidden Then

                    If dtRecords.Columns(i).ColumnName = "ItemNumber" Then

                        dg1.Children.Add(getTextblockItemNoHyperLink(row, i, dtRecords.Rows(r)("ItemNumber"), r))

                    ElseIf dtRecords.Columns(i).ColumnName = "Location" Then

                        dg1.Children.Add(getTextblockItemLocationsHyperLink(row, i, dtRecords.Rows(r)("Location"), dtRecords.Rows(r)("ItemNumber"), r))

                    ElseIf dtRecords.Columns(i).ColumnName = "Quantity" Then
                        ' Shown with "N0": 1234 displays as "1,234" using the culture's group
                        ' separator, and fractional values are rounded for display.
                        dg1.Children.Add(getContentTextbox(row, i, Convert.ToDecimal(dtRecords.Rows(r).Item(i)).ToString("N0"), r, HorizontalAlignment.Center))

                    ElseIf dtRecords.Columns(i).ColumnName = "Stock" Then
                        dg1.Children.Add(RGrid.ContentTextblock(row, i, Convert.ToDecimal(dtRecords.Rows(r).Item(i)).ToString("N0"), HorizontalAlignment.Center, Brushes.Gray))

                    ElseIf dtRecords.Columns(i).ColumnName = "UnitValue" And m_DebitCredit = "Debit" Then
                        dg1.Children.Add(RGrid.ContentTextblock(row, i, My.Settings.CurrencySymbol & Convert.ToDecimal(dtRecords.Rows(r).Item(i)).ToString("N2"), HorizontalAlignment.Right, True))

                    ElseIf dtRecords.Columns(i).ColumnName = "UnitValue" And m_DebitCredit = "Credit" Then

                        dg1.Children.Add(getContentTextboxUnitPrice(row, i, Convert.ToDecimal(dtRecords.Rows(r).Item(i)).ToString("N2"), r, HorizontalAlignment.Right))
                    Else
                        dg1.Children.Add(RGrid.ContentTextblock(row, i, dtRecords.Rows(r).Item(i).ToString, HorizontalAlignment.Left, True))

                    End If
                End If

            Next
            ' After the inner loop, i equals Columns.Count - 1, which is the blank column from
            ' setContent. The button's Tag keeps the dtRecords row index.
            dg1.Children.Add(getRemoveBtn(row, i, r))
            row += 1

        Next r
    End Sub

    ''' <summary>
    ''' Quantity editor for one row. Green marks a quantity above zero. Yellow with the message
    ''' marks a Quantity error set by validate, and because that check runs second, an error
    ''' overrides the green.
    ''' </summary>
    Private Function getContentTextbox(ByVal gridrow As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer, ByVal HorizontalAlignment As HorizontalAlignment) As TextBox
        Dim cText As New TextBox

        cText.IsUndoEnabled = False
        cText.Text = Text

        cText.ToolTip = "Enter quantity "
        cText.Tag = linkrow
        cText.Foreground = Brushes.DarkBlue
        cText.Background = Brushes.Transparent

        ' Enter and mouse-leave both commit through updateQuantity, so an edit is applied without
        ' pressing Enter when the pointer moves away.
        AddHandler cText.KeyDown, AddressOf TextBoxEditMode_KeyDown
        AddHandler cText.MouseEnter, AddressOf RGrid.TextBoxEditMode_MouseEnter
        AddHandler cText.MouseLeave, AddressOf TextBoxEditMode_MouseLeave

        cText.Margin = New System.Windows.Thickness(5, 0, 10, 0)

        If dtRecords.Rows(linkrow).Item("Quantity") > 0 Then
            cText.Background = Brushes.LightGreen
            cText.ToolTip = Strings1.StatusPreview
        End If

        If Not dtRecords.Rows(linkrow).GetColumnError("Quantity") = "" Then
            cText.Background = Brushes.Yellow
            cText.ToolTip = dtRecords.Rows(linkrow).GetColumnError("Quantity").ToString
        End If

        cText.TextWrapping = TextWrapping.NoWrap
        cText.BorderBrush = Brushes.LightBlue
        cText.BorderThickness = New System.Windows.Thickness(0)

        cText.VerticalAlignment = Windows.VerticalAlignment.Stretch
        cText.VerticalContentAlignment = Windows.VerticalAlignment.Center
        cText.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        cText.HorizontalContentAlignment = Windows.HorizontalAlignment.Center

        Grid.SetRow(cText, gridrow)
        Grid.SetColumn(cText, col)

        Return cText
    End Function

    Private Sub TextBoxEditMode_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim txt As TextBox = CType(e.Source, TextBox)
            updateQuantity(txt)
            e.Handled = True
        End If
    End Sub

    Private Sub TextBoxEditMode_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim txt As TextBox = CType(e.Source, TextBox)
        updateQuantity(txt)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Commits a typed quantity to the row in the Tag and updates the total. VB gives AndAlso
    ''' higher precedence than OrElse, so the ElseIf reads newValue &lt; 0 OrElse (non-blank text
    ''' AndAlso not TryParsePlusZero). Only that case turns the box yellow. The final branch handles
    ''' blank text or text that only TryParsePlusZero accepts.
    ''' </summary>
    Private Sub updateQuantity(ByRef txt As TextBox)

        Dim newValue As Integer
        Dim rowid As Integer = Convert.ToInt32(txt.Tag)

        If isWholeNumber.TryParse(txt.Text, newValue) Then

            ' The value is written only when it differs from the stored one, so moving the mouse
            ' over a box without editing it does not mark the row Modified.
            If newValue <> dtRecords.Rows(rowid).Item("Quantity") Then
                txt.ToolTip = Strings1.StatusPreview
                txt.Background = Brushes.LightGreen

                ' The row ends up holding newValue and is marked Modified, which HasUpdatedRow
                ' detects when the user leaves the page.
                dtRecords.Rows(rowid).Item("Quantity") = -1
                dtRecords.Rows(rowid).Item("Quantity") = newValue
                getTotalValue()
            End If
            txt.BorderThickness = New System.Windows.Thickness(0)
        ElseIf newValue < 0 OrElse txt.Text.Trim <> "" AndAlso
                Not isWholeNumber.TryParsePlusZero(txt.Text, newValue) Then
            txt.Background = Brushes.Yellow
            txt.ToolTip = "Value must be a number"
        Else
            ' The stored quantity is replaced with newValue only when it is not already zero, and
            ' the box then returns to its neutral style.
            If dtRecords.Rows(rowid).Item("Quantity") <> 0 Then
                dtRecords.Rows(rowid).Item("Quantity") = newValue
                getTotalValue()
            End If
            txt.Background = Brushes.Transparent
            txt.ToolTip = "Enter quantity "
            txt.BorderThickness = New System.Windows.Thickness(0)
        End If

    End Sub

    ''' <summary>
    ''' Unit value editor used only in Credit mode. It commits only on mouse-leave; it has no
    ''' KeyDown handler, so pressing Enter does not save the value.
    ''' </summary>
    Private Function getContentTextboxUnitPrice(ByVal gridrow As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer, ByVal HorizontalAlignment As HorizontalAlignment) As TextBox
        Dim cText As New TextBox

        cText.IsUndoEnabled = False
        cText.Text = Text
        cText.Tag = linkrow

        cText.ToolTip = Strings1.StatusUpdate
        cText.Foreground = Brushes.DarkBlue
        cText.Background = Brushes.Transparent

        AddHandler cText.MouseEnter, AddressOf RGrid.TextBoxEditMode_MouseEnter
        AddHandler cText.MouseLeave, AddressOf TextBoxEditModeUnitPrice_MouseLeave

        cText.Margin = New System.Windows.Thickness(8, 0, 8, 0)

        cText.TextWrapping = TextWrapping.NoWrap
        cText.BorderBrush = Brushes.LightBlue
        cText.BorderThickness = New System.Windows.Thickness(0)

        cText.VerticalAlignment = Windows.VerticalAlignment.Stretch
        cText.VerticalContentAlignment = Windows.VerticalAlignment.Center
        cText.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        cText.HorizontalContentAlignment = Windows.HorizontalAlignment.Right

        Grid.SetRow(cText, gridrow)
        Grid.SetColumn(cText, col)

        Return cText
    End Function

    Private Sub TextBoxEditModeUnitPrice_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)

        Dim newValue As Decimal
        Dim txt As TextBox = CType(e.Source, TextBox)

        ' Invalid text turns the box yellow and leaves the row's value unchanged.
        If verifyDecimal.valid(txt.Text, newValue) = False Then
            txt.Background = Brushes.Yellow
            txt.ToolTip = Strings1.ToolTipInvalidValue
            e.Handled = True
            Exit Sub

        End If

        Dim rowid As Integer = Convert.ToInt32(txt.Tag)

        If newValue <> dtRecords.Rows(rowid).Item("UnitValue") Then
            ' The stored value is re-parsed from the text with Convert.ToDecimal, and the total is
            ' recalculated.
            dtRecords.Rows(rowid).Item("UnitValue") = Convert.ToDecimal(txt.Text)
            txt.ToolTip = Strings1.StatusPreview
            getTotalValue()
        End If

        txt.BorderBrush = Brushes.Transparent
        txt.BorderThickness = New System.Windows.Thickness(0)

    End Sub

    ''' <summary>
    ''' Item number link. Clicking it opens the item details. Yellow with the message marks an
    ''' "Invalid Item" error set by validate.
    ''' </summary>
    Private Function getTextblockItemNoHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBlock
        Dim txb As New System.Windows.Controls.TextBlock

        txb.ToolTip = "View item details"
        txb.Tag = linkrow
        txb.Foreground = Brushes.Black

        AddHandler txb.MouseLeftButtonUp, AddressOf HyperLinkforItemNo_MouseUp
        AddHandler txb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler txb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave

        txb.Text = Text

        txb.Margin = New System.Windows.Thickness(5, 0, 10, 0)

        If Not dtRecords.Rows(linkrow).GetColumnError("ItemNumber") = "" Then
            txb.Background = Brushes.Yellow
            txb.ToolTip = dtRecords.Rows(linkrow).GetColumnError("ItemNumber").ToString
        End If

        txb.HorizontalAlignment = Windows.HorizontalAlignment.Left
        txb.VerticalAlignment = Windows.VerticalAlignment.Center

        Grid.SetRow(txb, row)
        Grid.SetColumn(txb, col)

        Return txb
    End Function

    ''' <summary>
    ''' Location link that opens the location picker for this row's item. Yellow shows a location
    ''' error from validate, such as a duplicate or missing location.
    ''' </summary>
    Private Function getTextblockItemLocationsHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal ItemNumber As String, ByVal linkrow As Integer) As TextBlock
        Dim txb As New System.Windows.Controls.TextBlock

        txb.ToolTip = "View item location details"
        txb.Tag = linkrow
        txb.Foreground = Brushes.Blue

        AddHandler txb.MouseLeftButtonUp, AddressOf ItemLocationsHyperLinko_MouseUp
        AddHandler txb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler txb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave

        txb.Text = Text

        txb.Margin = New System.Windows.Thickness(5, 0, 10, 0)

        If Not dtRecords.Rows(linkrow).GetColumnError("Location") = "" Then
            txb.Background = Brushes.Yellow
            txb.ToolTip = dtRecords.Rows(linkrow).GetColumnError("Location").ToString
        End If

        txb.HorizontalAlignment = Windows.HorizontalAlignment.Left
        txb.VerticalAlignment = Windows.VerticalAlignment.Center

        Grid.SetRow(txb, row)
        Grid.SetColumn(txb, col)

        Return txb
    End Function

    Private Sub HyperLinkforItemNo_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim txb As System.Windows.Controls.TextBlock = CType(e.Source, System.Windows.Controls.TextBlock)
        Dim rowid As Integer = CInt(txb.Tag)

        ' Keeping the instance and clearing m_MainFormClosing means going to the details page
        ' neither prompts about edits nor saves the batch. The return trip reuses this page as it
        ' was.
        Me.KeepAlive = True
        m_MainFormClosing = False
        Dim tsk = New ItemDetailsPage(dtRecords.Rows(rowid)("ItemNumber"))
        Me.NavigationService.Navigate(tsk)

        ' Dark red marks the link as visited until the grid is redrawn.
        txb.Foreground = Brushes.DarkRed
    End Sub

    Private Sub ItemLocationsHyperLinko_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim txb As System.Windows.Controls.TextBlock = CType(e.Source, System.Windows.Controls.TextBlock)

        ' Opens the picker with the row's item number and current LocationID, centred on the
        ' primary screen.
        Dim ilw As New inv_find_location_win_dlg(dtRecords.Rows(CInt(txb.Tag))("ItemNumber"), dtRecords.Rows(CInt(txb.Tag))("LocationID"))
        ilw.Top = (SystemParameters.PrimaryScreenHeight - ilw.Height) / 2
        ilw.Left = (SystemParameters.PrimaryScreenWidth - ilw.Width) / 2

        If ilw.ShowDialog() = True Then

            ' On OK, the chosen location's id, warehouse, name and stock replace the row's values.
            dtRecords.Rows(CInt(txb.Tag))("LocationID") = ilw.returnStockLocationID

            dtRecords.Rows(CInt(txb.Tag))("Warehouse") = ilw.returnWarehouse
            dtRecords.Rows(CInt(txb.Tag))("Location") = ilw.returnLoc

            dtRecords.Rows(CInt(txb.Tag))("Stock") = ilw.returnStock
            txb.Text = ilw.returnLoc
            txb.Background = Brushes.White

            ' The neighbouring cells are found by position in dg1.Children. The element just
            ' before the link must be the Warehouse text block and the one just after must be the
            ' Stock text block. This holds only while setBody adds cells in that column order with
            ' no hidden column between them.
            Dim txblocW As System.Windows.Controls.TextBlock = dg1.Children(dg1.Children.IndexOf(txb) - 1)
            txblocW.Text = ilw.returnWarehouse

            Dim txblocS As System.Windows.Controls.TextBlock = dg1.Children(dg1.Children.IndexOf(txb) + 1)
            txblocS.Text = Convert.ToDecimal(ilw.returnStock).ToString("N0")
        End If
        txb.Foreground = Brushes.DarkRed
    End Sub

    Private Sub TextBlockforHyperLink_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim txb As System.Windows.Controls.TextBlock = CType(e.Source, System.Windows.Controls.TextBlock)
        txb.TextDecorations = System.Windows.TextDecorations.Underline
    End Sub

    Private Sub TextBlockforHyperLink_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim txb As System.Windows.Controls.TextBlock = CType(e.Source, System.Windows.Controls.TextBlock)
        txb.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Header cell with a right-click menu for sorting. Each menu item's Tag holds the column
    ''' index, which the sort handlers pass to sorted.
    ''' </summary>
    Private Function getColHeaderTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal Tooltip As String, ByVal HorizontalAlignment As HorizontalAlignment) As TextBlock
        Dim txtBlC As New TextBlock

        txtBlC.Margin = New System.Windows.Thickness(5, 0, 10, 0)

        txtBlC.Text = Text
        txtBlC.ToolTip = Tooltip
        txtBlC.HorizontalAlignment = HorizontalAlignment
        txtBlC.VerticalAlignment = Windows.VerticalAlignment.Center
        txtBlC.FontSize = 12
        txtBlC.FontWeight = FontWeights.Normal

        Dim CM As New System.Windows.Controls.ContextMenu

        Dim menuitemAsc As New MenuItem
        Dim menuitemDsc As New MenuItem

        menuitemAsc.Tag = col
        menuitemDsc.Tag = col

        menuitemAsc.Header = "Ascending"
        menuitemDsc.Header = "Descending"

        AddHandler menuitemAsc.Click, AddressOf ContextMenuSortAscending_Click
        AddHandler menuitemDsc.Click, AddressOf ContextMenuSortDescending_Click

        CM.Items.Add(menuitemAsc)
        CM.Items.Add(menuitemDsc)

        txtBlC.ContextMenu = CM

        Grid.SetRow(txtBlC, row)
        Grid.SetColumn(txtBlC, col)

        Return txtBlC
    End Function

    Private Sub ContextMenuSortAscending_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim item As MenuItem = CType(e.Source, MenuItem)

        ' The sorted copy replaces dtRecords, and the grid is rebuilt from page 1. Every cell's
        ' Tag is created again, so the Tags match the new row order.
        dtRecords = sorted(dtRecords, CInt(item.Tag), True, Nothing).Copy

        setContent(True)
    End Sub

    Private Sub ContextMenuSortDescending_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim item As MenuItem = CType(e.Source, MenuItem)

        dtRecords = sorted(dtRecords, CInt(item.Tag), False, Nothing).Copy

        setContent(True)

    End Sub

    Private Sub hypPrevious_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Moves back one page. A start below zero makes setBody draw no rows.
        Me.KeepAlive = False
        pagerowstartcount = pagerowstartcount - rowspan

        setContent(False)
    End Sub

    Private Sub hypNext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Moves forward one page. The start is not capped here, so the page bounds passed to
        ' SetUpContentGrid decide what is shown.
        Me.KeepAlive = False
        pagerowstartcount = pagerowstartcount + rowspan

        setContent(False)
    End Sub

    Private Function getRemoveBtn(ByVal row As Integer, ByVal col As Integer, ByVal linkrow As Integer) As Button
        Dim btn10 As New System.Windows.Controls.Button

        btn10.Style = Me.FindResource(ToolBar.ButtonStyleKey)
        btn10.ToolTip = Strings1.ToolTipRemoveFromPreview

        Dim im As New Image()

        ' from pelrirex 
        Dim sourcefile As String = "pack://application:,,,/pelrirex;component/images/delete_16_d.png"
        ' The delete icon is loaded from another assembly's resources through a pack URI.
        im.Source = TryCast(New ImageSourceConverter().ConvertFromString(sourcefile), ImageSource)
        btn10.Content = im

        btn10.Tag = linkrow
        AddHandler btn10.Click, AddressOf btnRemove_Click

        btn10.Margin = New System.Windows.Thickness(5, 0, 5, 0)
        btn10.Padding = New System.Windows.Thickness(8, 0, 8, 0)

        btn10.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        btn10.VerticalAlignment = Windows.VerticalAlignment.Stretch

        Grid.SetRow(btn10, row)
        Grid.SetColumn(btn10, col)

        Return btn10
    End Function

    ''' <summary>
    ''' Delete followed by AcceptChanges removes a row physically. A row that was never accepted is
    ''' removed by Delete alone and becomes Detached, which the If skips. Either way every later row
    ''' index moves down by one, so setContent rebuilds all Tags.
    ''' </summary>
    Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim txb As System.Windows.Controls.Button = CType(e.Source, System.Windows.Controls.Button)
        Dim rowid As Integer = CInt(txb.Tag)

        Dim dr As DataRow = dtRecords.Rows(rowid)
        dr.Delete()
        If dr.RowState = DataRowState.Deleted Then dr.AcceptChanges()

        ' Removes one child from dg1 before setContent rebuilds the grid.
        dg1.Children.RemoveAt(rowid + 2)

        ' Moves both page bounds back by one so the page still covers the rows after the shift,
        ' then caps them at zero. Example: with a start of 12, removing a row gives 11, so the
        ' page begins one row earlier.
        pagerowstartcount -= 1
        pagerowendcount -= 1

        If pagerowstartcount < 0 Then pagerowstartcount = 0

        If pagerowendcount < 0 Then pagerowendcount = 0

        setContent(False)
    End Sub

#End Region

#Region "Load Data"

    ''' <summary>
    ''' Asks the server for a stock report of the given kind, filtered by cmbFilter's selected value
    ''' (0 when none is selected) and the mode. The returned table replaces dtRecords. On failure
    ''' the channel is aborted and dtRecords keeps the cleared table loadPage left.
    ''' </summary>
    Private Function LoadFilteredReport(ByVal rpt As StockReport) As Boolean

        Dim pc As ICompany = Nothing
        Try
            Dim isDebit As Boolean = False

            If m_DebitCredit = "Debit" Then
                isDebit = True
            End If

            Dim id As Integer = 0

            If Not cmbFilter.SelectedValue Is Nothing Then
                id = CInt(cmbFilter.SelectedValue)
            End If

            Me.Cursor = Cursors.Wait

            pc = ChannelFactoryC.CreateChannel
            dtRecords = pc.StockLocationsRpt("", rpt, id, isDebit, My.Settings.UserID, m_UserS)
            CType(pc, IClientChannel).Close()

            ' Report tables may not have a Quantity column, so one is added before the grid and
            ' validate read it.
            addQuantityColumn(dtRecords)
            Me.Cursor = Cursors.Arrow

        Catch ex As Exception
            If pc IsNot Nothing Then CType(pc, IClientChannel).Abort()
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "List"), ex, False)
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Adds an Integer Quantity column at ordinal 5 and fills it with 0. AcceptChanges keeps those
    ''' fills from counting as user edits. SetOrdinal throws when the table has fewer than six
    ''' columns after the add.
    ''' </summary>
    Private Sub addQuantityColumn(ByRef dt As DataTable)
        ' if quantity not found , add and populate with 0

        If Not dt.Columns.Contains("Quantity") Then

            dt.Columns.Add("Quantity", GetType(Integer))
            dt.Columns("Quantity").SetOrdinal(5)

            For i = 0 To dt.Rows.Count - 1
                dt.Rows(i).Item("Quantity") = 0
            Next
            dt.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' Gets one item's locations from the server. An empty dtRecords first takes the returned
    ''' schema through Clone. Each row is then appended with ImportRow, which keeps its values and
    ''' row state, so additive loads keep earlier rows.
    ''' </summary>
    Private Function LoadLocationsbyItemNumber(ByVal itemNo As String) As Boolean
        Dim pc As ICompany = Nothing
        Try

            Dim m_isDebit As Boolean = False

            If m_DebitCredit = "Debit" Then
                m_isDebit = True
            End If

            Dim itemdt As New DataTable
            pc = ChannelFactoryC.CreateChannel
            ' RI_ItemIndex with id 0 selects the report by item number instead of by filter id.
            itemdt = pc.StockLocationsRpt(itemNo, StockReport.RI_ItemIndex, 0, m_isDebit, My.Settings.UserID, m_UserS)
            CType(pc, IClientChannel).Close()

            addQuantityColumn(itemdt)

            If dtRecords.Rows.Count = 0 Then
                dtRecords = itemdt.Clone
            End If

            For Each Row As DataRow In itemdt.Rows
                dtRecords.ImportRow(Row)
            Next

        Catch ex As Exception
            If pc IsNot Nothing Then CType(pc, IClientChannel).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "List"), ex, False)
            Return False
        End Try
        Return True
    End Function


#End Region

#Region "SearchBatch"

    ''' <summary>
    ''' The import dialog's ticked box picks the format, checked in the order chk1 to chk4, so the
    ''' first ticked box wins. Whatever the format, validate, setContent and reset then run, even
    ''' when the file dialog was cancelled. validate returns at once when no rows were loaded.
    ''' </summary>
    Private Sub btnImportFile_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim img1 As New inv_import_stock_select
        img1.Top = (SystemParameters.PrimaryScreenHeight - img1.Height) / 2
        img1.Left = (SystemParameters.PrimaryScreenWidth - img1.Width) / 2
        img1.ShowDialog()

        If img1.DialogResult = True Then
            dtRecords.Clear()
            If img1.chk1.IsChecked = True Then
                selectfile("csvNoLocations")
            ElseIf img1.chk2.IsChecked = True Then
                selectfile("csv")
            ElseIf img1.chk3.IsChecked = True Then
                selectfile("csvUnitValue")
            ElseIf img1.chk4.IsChecked = True Then
                Dim ofd As New Microsoft.Win32.OpenFileDialog
                ofd.Filter = "2003 Excel files (*.xls)|*.xls|Excel files (*.xlsx)|*.xlsx|All files (*.*)|*.*"
                ofd.FilterIndex = 2

                If ofd.ShowDialog = True Then
                    Try
                        ' HDR=YES treats the first sheet row as column names. The grid and
                        ' validate read columns by name, so the sheet needs headers such as
                        ' ItemNumber and Quantity. The .xls case uses the older OLE DB provider.
                        Dim connString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ofd.FileName & ";Persist Security Info=False;Extended Properties=""Excel 12.0 Xml;HDR=YES"";"
                        If ofd.FileName.EndsWith(".xls") Then
                            connString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & ofd.FileName & ";Extended Properties=""Excel 8.0;HDR=YES;MAXSCANROWS=16;"";"
                        End If

                        ' Brackets are stripped so the name can be wrapped as [name$], the
                        ' sheet-table syntax that the OLE DB query expects.
                        Dim sheetName As String = img1.txtWorkSheetName.Text.Replace("[", "").Replace("]", "")
                        Dim conn As New System.Data.OleDb.OleDbConnection(connString)
                        ' The adapter gets the connection string, not conn, so Fill opens its own
                        ' connection.
                        Dim adapter As New System.Data.OleDb.OleDbDataAdapter("Select * from [" & sheetName & "$]", connString)
                        conn.Open()
                        adapter.Fill(dtRecords)
                        conn.Close()
                    Catch ex As Exception
                        ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Title), ex, False)
                        Exit Sub
                    End Try
                End If
            End If

            validate()
            setContent(True)

            reset()
            txtRowCount.Text = "Import records loaded"
        End If

    End Sub

    ''' <summary>
    ''' Reads a CSV without quoting rules. A multiline regex accepts only lines with exactly the
    ''' expected number of commas and skips every other line silently. Each accepted line becomes
    ''' one row by position, through LoadDataRow into dtRecords's existing columns. The import
    ''' therefore depends on the schema left by the previous load.
    ''' </summary>
    Private Sub selectfile(ByVal filetype As String)

        Try
            Dim regexstring As String
            dtRecords.Clear()
            setContent(True)
            If filetype = "csv" Then
                Dim ofd As New Microsoft.Win32.OpenFileDialog
                ofd.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
                ofd.FilterIndex = 2

                If ofd.ShowDialog = True Then

                    Dim sr As New System.IO.StreamReader(ofd.OpenFile)
                    If sr Is Nothing Then
                        MessageBox.Show("No data loaded", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If

                    Dim myString As String = sr.ReadToEnd
                    sr.Close()
                    dtRecords.BeginLoadData()
                    ' Five comma-free fields per line. Example: "A100,Widget,Main,B-01,5" becomes
                    ' {A100, Widget, Main, B-01, 0, 0, 5, 0}, so the fifth field goes to position
                    ' 6. With CRLF line endings the last field keeps its "\r", because $ in
                    ' multiline mode matches only before "\n".
                    regexstring = "^([^,]*),([^,]*),([^,]*),([^,]*),([^,]*)$"
                    If System.Text.RegularExpressions.Regex.Matches(myString, regexstring, System.Text.RegularExpressions.RegexOptions.Multiline).Count = 0 Then
                        MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If

                    For Each match As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(myString, regexstring, System.Text.RegularExpressions.RegexOptions.Multiline)
                        ' Under Option Compare Text, a header line whose first field is
                        ' "itemnumber" in any letter case is also skipped.
                        If Not match.Groups(1).Value = "ItemNumber" Then ' ignore headers
                            dtRecords.LoadDataRow({match.Groups(1).Value, match.Groups(2).Value, match.Groups(3).Value, match.Groups(4).Value, 0, 0, match.Groups(5).Value, 0}, False)
                        End If
                    Next
                    Try
                        ' EndLoadData can throw when the loaded rows break a constraint. The error
                        ' is swallowed, and the rows are still checked by validate afterwards.
                        dtRecords.EndLoadData()
                    Catch
                    End Try

                End If

            End If ' csv

            If filetype = "csvUnitValue" Then
                Dim ofd As New Microsoft.Win32.OpenFileDialog
                ofd.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
                ofd.FilterIndex = 2

                If ofd.ShowDialog = True Then

                    Dim sr As New System.IO.StreamReader(ofd.OpenFile)
                    If sr Is Nothing Then
                        MessageBox.Show("No data loaded ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If

                    Dim myString As String = sr.ReadToEnd
                    sr.Close()
                    dtRecords.BeginLoadData()
                    ' The six-field form adds a unit value. Example:
                    ' "A100,Widget,Main,B-01,5,2.50" loads 5 at position 6 and 2.50 at position 7.
                    regexstring = "^([^,]*),([^,]*),([^,]*),([^,]*),([^,]*),([^,]*)$"
                    If System.Text.RegularExpressions.Regex.Matches(myString, regexstring, System.Text.RegularExpressions.RegexOptions.Multiline).Count = 0 Then
                        MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If

                    For Each match As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(myString, regexstring, System.Text.RegularExpressions.RegexOptions.Multiline)
                        If Not match.Groups(1).Value = "ItemNumber" Then ' ignore headers
                            dtRecords.LoadDataRow({match.Groups(1).Value, match.Groups(2).Value, match.Groups(3).Value, match.Groups(4).Value, 0, 0, match.Groups(5).Value, match.Groups(6).Value}, False)
                        End If
                    Next
                    Try
                        dtRecords.EndLoadData()
                    Catch
                    End Try
                End If
            End If

            If filetype = "csvNoLocations" Then

                Dim ofd As New Microsoft.Win32.OpenFileDialog
                ofd.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
                ofd.FilterIndex = 2

                If ofd.ShowDialog = True Then

                    Dim sr As New System.IO.StreamReader(ofd.OpenFile)
                    If sr Is Nothing Then
                        MessageBox.Show("No data loaded", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If

                    Dim myString As String = sr.ReadToEnd
                    sr.Close()
                    dtRecords.BeginLoadData()
                    ' The three-field form has item, description and quantity. Warehouse and
                    ' location are left empty, and validate then sets the location to "no
                    ' location" and flags it. Only the description is trimmed at its end.
                    regexstring = "^([^,]*),([^,]*),([^,]*)$"
                    If System.Text.RegularExpressions.Regex.Matches(myString, regexstring, System.Text.RegularExpressions.RegexOptions.Multiline).Count = 0 Then
                        MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If

                    For Each match As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(myString, regexstring, System.Text.RegularExpressions.RegexOptions.Multiline)

                        If Not match.Groups(1).Value = "ItemNumber" Then ' ignore headers

                            dtRecords.LoadDataRow({match.Groups(1).Value, match.Groups(2).Value.TrimEnd, "", "", 0, 0, match.Groups(3).Value, 0}, False)

                        End If

                    Next
                    Try
                        dtRecords.EndLoadData()
                    Catch
                    End Try
                End If
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Title), ex, False)
            Exit Sub
        End Try
    End Sub

    Private Sub btnGoGetItem_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getItem(cmbItemNo.Text)
    End Sub

    Private Sub btnViewAdditionalSearch_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' view previous search 
        Dim search1 As New frmInvSearch1
        search1.ShowDialog()

        If search1.DialogResult = Forms.DialogResult.OK Then
            lockfire = 0
            cmbItemNo.Text = search1.findItem

            lockfire = 1
            getItem(search1.findItem)
        End If
        ' The search form is disposed after ShowDialog returns.
        search1.Dispose()
    End Sub

    ''' <summary>
    ''' Choosing a recent item copies its text into the combo and loads it. getItem sets lockfire to
    ''' 0 around its own changes to the list, so inserting an item does not re-enter here.
    ''' </summary>
    Private Sub cmbItemNo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        If lockfire = 0 Then Exit Sub

        If e.AddedItems.Count > 0 Then
            Me.cmbItemNo.Text = e.AddedItems(0).ToString
            getItem(cmbItemNo.Text)
        End If
        e.Handled = True
    End Sub

    Private Sub cmbItemNo_Keydown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            getItem(cmbItemNo.Text)
            cmbItemNo.Focus()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Searches by item header and falls back to a general search. Exactly one match moves that
    ''' item number to the top of the recent list and reloads the page. loadPage reads cmbItemNo's
    ''' first item in item mode, and with another main filter selected it reruns that report
    ''' instead. Zero or several matches leave the typed text with a "not found" tooltip and load
    ''' nothing.
    ''' </summary>
    Private Function getItem(ByVal ItemNo As String) As Boolean

        If ItemNo Is Nothing Then ItemNo = ""
        ' The cue text shown in an empty box counts as no input.
        If ItemNo = StringsCue.EnterItemNumber Then ItemNo = ""

        Try
            cmbItemNo.Focus()
            Dim itemdt As New DataTable
            itemdt.MinimumCapacity = 1
            ' first search for item header 
            itemdt = Functions1.ItemHeader(ItemNo, False).Copy
            If itemdt.Rows.Count = 0 Then
                cmbItemNo.Focus()
                itemdt = Functions1.ItemSearch(ItemNo).Copy
            End If

            If itemdt.Rows.Count = 1 Then
                lockfire = 0
                cmbItemNo.ToolTip = Strings1.RecordFound

                ' The found row's item number replaces the typed text, so a partial or header
                ' search ends up as the exact item number.
                ItemNo = itemdt.Rows(0).Item("ItemNumber")
                cmbItemNo.Text = ""

                ' Any existing copies are removed first, so the item appears once, at the top.
                removeSearchValue(itemdt.Rows(0).Item("ItemNumber"))
                cmbItemNo.Items.Insert(0, itemdt.Rows(0).Item("ItemNumber"))

                lockfire = 1

                loadFilter()
                loadPage()
            Else

                lockfire = 0
                cmbItemNo.Text = ItemNo

                cmbItemNo.ToolTip = Strings1.RecordNotFound
                lockfire = 1
            End If


        Catch ex As Exception
            Dim Error1 As String = Me.Title & " , Error  - unable to get item data (2)  "
            ErrorLog.WriteMsg(Error1, ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Items.Remove removes only the first match, so the method calls itself until no copy remains.
    ''' It always returns True.
    ''' </summary>
    Private Function removeSearchValue(ByVal searchStr As String) As Boolean
        If cmbItemNo.Items.Contains(searchStr) Then
            cmbItemNo.Items.Remove(searchStr)
            removeSearchValue(searchStr)
        End If
        Return True
    End Function

#End Region

#Region "Save Transaction and Load Location Table "

    Private Sub btnValidate_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        validate()
    End Sub

    ''' <summary>
    ''' Validates the batch. For each row with Quantity above zero it checks the item, fills a
    ''' missing unit value and resolves the location. In Debit mode it also checks stock. Problems
    ''' are recorded as column errors, which the grid shows in yellow, and counted for the status
    ''' text. Returns False when the table is empty, no transaction is chosen, an exception occurs
    ''' or any row has an error.
    ''' </summary>
    Private Function validate() As Boolean

        Dim pc As ICompany = Nothing
        Try

            If dtRecords.Rows.Count = 0 Then Return False

            If Not cmbSelected(Me.cmbTransaction) Then Return False

            Me.Cursor = Cursors.Wait

            Dim dtWH As New DataTable
            dtWH = AttributeCache.WarehouseIndex(PlantTypes.WH_Picking_Location_Warehouse)
            Dim dvWh As New DataView(dtWH)
            ' Sorted by Name so that dvWh.Find can look up a row's warehouse by name.
            dvWh.Sort = "Name"

            pc = ChannelFactoryC.CreateChannel

            Dim dtTable As New DataTable
            dtTable.MinimumCapacity = 1
            Dim NoError As Boolean = True

            Dim ctr As Integer = 0
            Dim itemErrors As Integer = 0
            Dim locationErrors As Integer = 0
            Dim quantityErrors As Integer = 0

            For i = 0 To dtRecords.Rows.Count - 1
                ' Clears errors from earlier runs, so each call starts fresh. The DBNull defaults
                ' that follow let the late-bound comparisons below run without cast errors.
                dtRecords.Rows(i).ClearErrors()

                If IsDBNull(dtRecords.Rows(i).Item("Quantity")) Then dtRecords.Rows(i).Item("Quantity") = 0
                If IsDBNull(dtRecords.Rows(i).Item("ItemNumber")) Then dtRecords.Rows(i).Item("ItemNumber") = ""
                If IsDBNull(dtRecords.Rows(i).Item("Stock")) Then dtRecords.Rows(i).Item("Stock") = 0
                If IsDBNull(dtRecords.Rows(i).Item("Type")) Then dtRecords.Rows(i).Item("Type") = ""
                If IsDBNull(dtRecords.Rows(i).Item("Description")) Then dtRecords.Rows(i).Item("Description") = ""

                If IsDBNull(dtRecords.Rows(i).Item("Location")) Then dtRecords.Rows(i).Item("Location") = ""
                ' An empty location becomes "no location", which the server lookup does not match
                ' unless such a location exists, so the row is flagged.
                If dtRecords.Rows(i).Item("Location") = "" Then dtRecords.Rows(i).Item("Location") = "no location"

                If IsDBNull(dtRecords.Rows(i).Item("Warehouse")) Then dtRecords.Rows(i).Item("Warehouse") = ""
                If IsDBNull(dtRecords.Rows(i).Item("UnitValue")) Then dtRecords.Rows(i).Item("UnitValue") = 0
                If IsDBNull(dtRecords.Rows(i).Item("LocationID")) Then dtRecords.Rows(i).Item("LocationID") = 0

                ' Rows with zero quantity are neither checked nor counted, and btnSaveAll drops
                ' them before posting.
                If dtRecords.Rows(i).Item("Quantity") > 0 Then

                    ctr += 1
                    ' verify item and get the location

                    dtTable = ItemHeader(dtRecords.Rows(i).Item("ItemNumber"), False)

                    If dtTable.Rows.Count = 0 Then
                        itemErrors += 1
                        dtRecords.Rows(i).SetColumnError("ItemNumber", "Invalid Item")
                    End If

                    If dtTable.Rows.Count = 1 Then
                        ' A missing or non-positive unit value takes the item's average value, so
                        ' Debit rows without an editable price still carry a value.
                        If dtRecords.Rows(i).Item("UnitValue") <= 0 Then
                            dtRecords.Rows(i).Item("UnitValue") = dtTable.Rows(0).Item("AvgVal")
                        End If
                    End If

                    Dim tstStr As String = CStr(dtRecords.Rows(i).Item("UnitValue"))
                    Dim testValue As Decimal = 0

                    If verifyDecimal.valid(tstStr, testValue) = False Then
                        dtRecords.Rows(i).SetColumnError("UnitValue", "Entry must be a value")
                    End If

                    ' Clears the item result so that, when neither lookup runs (LocationID 0 and
                    ' the warehouse name not found), the table is empty and the row gets a
                    ' location error.
                    dtTable.Clear()

                    If dtRecords.Rows(i).Item("LocationID") > 0 Then
                        ' A known LocationID is checked directly. Otherwise the item, location
                        ' name and the warehouse's PlantID are matched. Exactly one returned row
                        ' counts as success.
                        dtTable = pc.ItemLocationVerify("", "", 0, dtRecords.Rows(i).Item("LocationID"), My.Settings.UserID, m_UserS)
                    Else

                        If IsDBNull(dtRecords.Rows(i).Item("Warehouse")) Then dtRecords.Rows(i).Item("Warehouse") = ""
                        Dim idx As Integer = dvWh.Find(dtRecords.Rows(i).Item("Warehouse"))
                        If idx >= 0 Then
                            dtTable = pc.ItemLocationVerify(dtRecords.Rows(i).Item("ItemNumber"), dtRecords.Rows(i).Item("Location"), CInt(dtWH.Rows(idx)("PlantID")), 0, My.Settings.UserID, m_UserS)
                        End If

                    End If

                    If dtTable.Rows.Count = 1 Then
                        NoError = True

                        ' Available stock is LocStock + RStock, the same sum used for the Debit
                        ' quantity check below.
                        dtRecords.Rows(i).Item("Stock") = dtTable.Rows(0).Item("LocStock") + dtTable.Rows(0).Item("RStock")

                        dtRecords.Rows(i).Item("LocationID") = dtTable.Rows(0).Item("LocationID")

                        dtRecords.Rows(i).Item("Type") = dtTable.Rows(0).Item("Type")

                        If dtRecords.Rows(i).Item("Quantity") > 0 Then
                            Dim trans As Integer = dtRecords.Rows(i).Item("LocationID")
                            ' Counts every row with this LocationID and Quantity above zero. With
                            ' two such rows the count is 2 on each pass, so both rows get
                            ' "duplicate location". Field(Of Integer) throws on DBNull or
                            ' non-Integer values, including rows later in the loop whose defaults
                            ' are not set yet.
                            Dim ResultSet = From order In dtRecords Where order.Field(Of Integer)("LocationID") = trans And order.Field(Of Integer)("Quantity") > 0 Select order.Field(Of Integer)("LocationID")

                            If ResultSet.Count > 1 Then
                                dtRecords.Rows(i).SetColumnError("Location", "duplicate location")
                                locationErrors += 1
                            End If

                        End If

                    Else
                        locationErrors += 1
                        dtRecords.Rows(i).SetColumnError("Location", "Item - location does not exist")
                        dtRecords.Rows(i).Item("LocationID") = 0
                    End If

                    If m_DebitCredit = "Debit" Then
                        If dtTable.Rows.Count = 1 And isWholeNumber.valid(CStr(dtRecords.Rows(i).Item("Quantity"))) Then
                            ' Debit only: a quantity above LocStock + RStock is flagged. Example:
                            ' LocStock 8 and RStock 2 give 10, so a quantity of 12 is flagged.
                            If dtRecords.Rows(i).Item("Quantity") > dtTable.Rows(0).Item("LocStock") + dtTable.Rows(0).Item("RStock") Then
                                dtRecords.Rows(i).SetColumnError("Quantity", "Quantity unavailable")
                                quantityErrors += 1
                            End If
                        End If
                    End If

                End If

            Next

            CType(pc, IClientChannel).Close()
            Me.Cursor = Cursors.Arrow

            If dtRecords.HasErrors Then
                ' Redraws only when there are errors, so their yellow highlights appear. It
                ' restarts at page 1.
                setContent(True)
            End If

            getTotalValue()

            ' Example: three rows checked with one bad item gives "Records Selected: 3   Item
            ' Errors: 1". Unit value errors have no counter, but they still make HasErrors True.
            If itemErrors > 0 And locationErrors > 0 Then
                txtRowCount.Text = "Records Selected: " & ctr.ToString & "   Item Errors: " & itemErrors.ToString & "  Location Errors: " & locationErrors.ToString
            ElseIf itemErrors > 0 Then
                txtRowCount.Text = "Records Selected: " & ctr.ToString & "   Item Errors: " & itemErrors.ToString
            ElseIf locationErrors > 0 Then
                txtRowCount.Text = "Records Selected: " & ctr.ToString & "   Location Errors: " & locationErrors.ToString
            Else
                txtRowCount.Text = "Records Selected and Validated: " & ctr.ToString
            End If

            If quantityErrors > 0 Then
                txtRowCount.Text = txtRowCount.Text & "  Quantity: " & quantityErrors.ToString
            End If

        Catch ex As Exception
            If pc IsNot Nothing Then CType(pc, IClientChannel).Abort()
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToValidate(Title), ex, False)
            Return False
        End Try

        If dtRecords.HasErrors Then
            MessageBox.Show("Errors found", Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Sums UnitValue × Quantity over all rows, so zero-quantity rows add nothing. Example: 2 ×
    ''' 3.50 + 4 × 1.25 = 12.00, shown with the configured currency symbol. Removed rows are
    ''' accepted at once, so no Deleted row is read.
    ''' </summary>
    Private Sub getTotalValue()
        Dim totalValue As Decimal

        For i = 0 To dtRecords.Rows.Count - 1
            totalValue += dtRecords.Rows(i).Item("UnitValue") * dtRecords.Rows(i).Item("Quantity")
        Next

        txtTotalValue.Text = "Transaction Value: " & My.Settings.CurrencySymbol & totalValue.ToString("N2")
    End Sub

    ''' <summary>
    ''' Returns the page to the unposted state. btnSave.IsEnabled also serves as the "not yet
    ''' posted" flag read by PrintNote, pdfReceipt and the PDF file naming.
    ''' </summary>
    Private Sub reset()
        getTotalValue()
        lblPDFfilename.Text = "filename"
        txtRowCount.Text = Strings1.StatusPreview
        btnSave.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Steps in order: validate, drop zero-quantity rows, post by mode and handle the result code,
    ''' produce the chosen documents, then add or subtract the posted quantities from the displayed
    ''' Stock. Any result code other than 99 shows the failure in the status line and stops before
    ''' documents are made.
    ''' </summary>
    Private Sub btnSaveAll_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        txtReference.Background = Brushes.White
        txtReference.ToolTip = ""
        ' checking quantities are less than stock and the item numbers exist. this can take a while depending on the number of entries to validate all items.

        If validate() = False Then
            Exit Sub
        End If

        Dim ctr As Integer
        Dim NoError As Boolean = True

        ' Goes backwards because deleting shifts later rows down. Example: with quantities [0, 0,
        ' 5] going forwards, deleting row 0 would move the second zero row to index 0, and i = 1
        ' would skip it.
        For i = dtRecords.Rows.Count - 1 To 0 Step -1
            If dtRecords.Rows(i).Item("Quantity") > 0 Then
                ctr += 1
            Else
                Dim dr As DataRow = dtRecords.Rows(i)
                dr.Delete()
                If dr.RowState = DataRowState.Deleted Then dr.AcceptChanges()
            End If
        Next

        If ctr = 0 Then
            MessageBox.Show("No " & m_DebitCredit & " records found", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        ' Leaves the table with only current, accepted rows before it is copied for posting.
        dtRecords.AcceptChanges()

        Dim trans As New TemplateData

        trans.dt = dtRecords.Copy

        If NoError = True Then

            Try
                dtRecords.AcceptChanges()

                If m_DebitCredit = "Credit" Then
                    Me.Cursor = Cursors.Wait
                    Dim pc As IOperations = ChannelFactoryOp.CreateChannel
                    ' Credit always posts as Distribution. A result of 99 is the only success, and
                    ' it disables the save button so the batch cannot be posted twice.
                    Dim opResult As Integer = pc.StockTrnDatatable(trans, m_DebitCredit, InventoryTrnTypes.Distribution, txtReference.Text, My.Settings.UserID, m_UserS)
                    CType(pc, IClientChannel).Close()
                    Me.Cursor = Cursors.Arrow

                    If opResult = 99 Then
                        btnSave.IsEnabled = False
                        ' textchange at bottom of window
                        txtRowCount.Text = Strings1.TransactionSaved
                    ElseIf opResult = 1 Then
                        txtRowCount.Text = StringsE.TrnFailedAtServer & " - invalid location"

                        Exit Sub
                    ElseIf opResult = 2 Then
                        txtRowCount.Text = StringsE.TrnFailedAtServer & " - invalid negative quantity "

                        Exit Sub
                    ElseIf opResult = 3 Then
                        txtRowCount.Text = StringsE.TrnFailedAtServer & " - invalid item "
                        Exit Sub
                    Else
                        txtRowCount.Text = StringsE.TrnFailedAtServer
                        Exit Sub
                    End If

                ElseIf m_DebitCredit = "Debit" Then
                    ' Only a missing selection is rejected. "Not Specified" at index 0 passes and
                    ' sends AccountID 0.
                    If cmbBranchName.SelectedIndex < 0 Then
                        MessageBox.Show("Branch name must be specified", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                        cmbBranchName.Background = Brushes.Yellow
                        Exit Sub
                    End If
                    Dim loadtrntype As Integer = InventoryTrnTypes.Distribution
                    If cmbTransaction.SelectedIndex = 1 Then ' raw material issue
                        loadtrntype = InventoryTrnTypes.RawMaterialIssue
                    End If

                    Me.Cursor = Cursors.Wait
                    Dim pc As IOperations = ChannelFactoryOp.CreateChannel
                    ' Combo index and branch table row match, because loadBRIndex built both in
                    ' the same order.
                    Dim opResult As Integer = pc.ItemBranchDebits(trans, "Debit", loadtrntype, txtReference.Text, dtBranchIndex.Rows(cmbBranchName.SelectedIndex).Item("AccountID"), My.Settings.UserID, m_UserS)
                    CType(pc, IClientChannel).Close()
                    Me.Cursor = Cursors.Arrow

                    If opResult = 99 Then
                        btnSave.IsEnabled = False
                        ' textchange at bottom of window
                        txtRowCount.Text = Strings1.TransactionSaved
                    ElseIf opResult = 1 Then
                        txtRowCount.Text = StringsE.TrnFailedAtServer & " - invalid location"

                        Exit Sub
                    ElseIf opResult = 2 Then
                        txtRowCount.Text = StringsE.TrnFailedAtServer & " - invalid negative quantity "

                        Exit Sub
                    ElseIf opResult = 3 Then
                        txtRowCount.Text = StringsE.TrnFailedAtServer & " - invalid item "
                        Exit Sub
                    ElseIf opResult = 61 Then
                        ' Result code 61 is handled only in Debit mode.
                        txtRowCount.Text = StringsE.TrnFailedAtServer & " - stock item on pick "
                        Exit Sub
                    Else
                        txtRowCount.Text = StringsE.TrnFailedAtServer
                        Exit Sub
                    End If

                End If

                Dim documentFilename As String = ""
                Dim documentFilePath As String = ""

                ' Index 0 prints, 1 writes a PDF, and 2 does both. The save button is now
                ' disabled, so the documents show the posted status and reference, and the PDF
                ' gets a unique dated name. A failed print or PDF exits here, after the server
                ' post, so the local Stock update and AcceptChanges do not run.
                If cmbPrintAcrobat.SelectedIndex = 0 Then
                    ' print datatable and record file name .. 

                    If Not PrintNote() Then Exit Sub
                    documentFilename = Me.Title & "_" & txtReference.Text
                    documentFilePath = Strings1.DocumentPrinted

                ElseIf cmbPrintAcrobat.SelectedIndex = 1 Then
                    If Not pdfReceipt(m_DebitCredit, trans.dt) Then Exit Sub

                    documentFilename = lblPDFfilename.Text
                    documentFilePath = filepath
                ElseIf cmbPrintAcrobat.SelectedIndex = 2 Then
                    If Not pdfReceipt(m_DebitCredit, trans.dt) Then Exit Sub
                    If Not PrintNote() Then Exit Sub

                    documentFilename = lblPDFfilename.Text
                    documentFilePath = filepath
                End If

                ' Only indexes 0 to 2 produce a document, so only those are logged.
                If cmbPrintAcrobat.SelectedIndex < 3 Then
                    UpdateDocumentsLog(documentFilename, documentFilePath, DocumentTypes.StockDebitCredit, DocumentSource.Inventory, My.Settings.AccountID)
                End If

                ' Updates Stock locally so the grid shows the result without a reload. Example:
                ' Stock 10 and Quantity 4 give 14 for Credit and 6 for Debit.
                For Each row As DataRow In dtRecords.Rows

                    If row.Item("Quantity") > 0 Then
                        If m_DebitCredit = "Credit" Then
                            row.Item("Stock") += row.Item("Quantity")
                        ElseIf m_DebitCredit = "Debit" Then
                            row.Item("Stock") -= row.Item("Quantity")
                        End If
                    End If
                Next
                setContent(True)
                getTotalValue()

                ' With changes accepted, leaving the page does not ask about unsaved edits.
                dtRecords.AcceptChanges()
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToSaveTransaction(Title), ex, False)
            End Try

        End If


    End Sub

    ''' <summary>
    ''' Fills every row's warehouse, location, LocationID and stock from the item's default
    ''' location, using one server call per row on a single channel. Rows with no default keep their
    ''' values and their errors.
    ''' </summary>
    Private Sub btnGetItemDefaultLocations_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try

            Me.Cursor = Cursors.Wait

            Dim pc As ICompany = ChannelFactoryC.CreateChannel
            Dim dtTable As New DataTable
            ' create temporary datatable 

            For i = 0 To dtRecords.Rows.Count - 1

                dtTable = pc.ItemDefaultLocationLoad(dtRecords.Rows(i).Item("ItemNumber"), My.Settings.UserID, m_UserS).Copy

                If dtTable.Rows.Count > 0 Then
                    dtRecords.Rows(i).ClearErrors()
                    dtRecords.Rows(i).Item("Warehouse") = dtTable.Rows(0).Item("Warehouse")
                    dtRecords.Rows(i).Item("Location") = dtTable.Rows(0).Item("Location")
                    dtRecords.Rows(i).Item("LocationID") = dtTable.Rows(0).Item("LocationID")
                    dtRecords.Rows(i).Item("Stock") = dtTable.Rows(0).Item("LocStock") + dtTable.Rows(0).Item("RStock")
                End If

            Next

            CType(pc, IClientChannel).Close()
            Me.Cursor = Cursors.Arrow

            setContent(True)

        Catch ex As Exception
            Dim Error1 As String = Me.Title & " , Error  - unable to fill locations "
            ErrorLog.WriteMsg(Error1, ex, False)
        End Try

    End Sub

    Private Sub btnPDF_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim dtPrintQty As New DataTable

        ' Prints every row of the current batch, including zero-quantity rows, as a preview or
        ' posted receipt depending on btnSave.
        dtPrintQty = dtRecords.Copy

        If dtPrintQty.Rows.Count = 0 Then
            MessageBox.Show("No records selected", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        pdfReceipt(m_DebitCredit, dtPrintQty)
    End Sub

    ''' <summary>
    ''' Lays out a header panel, then a table of rows that starts a new page when the next row would
    ''' overflow. Footers with page numbers follow, and the file is written to filepath. The status,
    ''' reference and file name depend on whether the batch is posted, which btnSave.IsEnabled
    ''' shows. Returns False after logging any exception.
    ''' </summary>
    Private Function pdfReceipt(ByVal DebitCredit As String, ByVal dtPrintQty As DataTable) As Boolean
        Try
            ' document settings
            Dim pdf As Obmevel.PDF.Document = New Obmevel.PDF.Document
            pdf.Options.Compress = True
            pdf.Options.Encode = True
            pdf.Info.Title = "Stock " & DebitCredit
            pdf.Info.Author = My.Settings.AccountName
            pdf.Info.Creator = My.Settings.AccountName

            Dim ts01 As New PdfLayout.Style ' title
            ts01.Font = New System.Drawing.Font("Arial", 14, System.Drawing.FontStyle.Regular)
            ts01.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim ts02 As New PdfLayout.Style
            ts02.Font = New System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Regular)
            ts02.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim ts1 As New PdfLayout.Style
            ts1.Font = New System.Drawing.Font("Arial", 8)
            ts1.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim ts2 As New PdfLayout.Style
            ts2.Font = New System.Drawing.Font("Arial", 8)
            ts2.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim ts3 As New PdfLayout.Style
            ts3.Font = New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Italic)
            ts3.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim tbL As PdfLayout.Table.Table = Nothing
            Dim irow As PdfLayout.Table.Row = Nothing ' id
            Dim hcell As PdfLayout.Table.Cell = Nothing

            Dim txtb As PdfLayout.Text.Text = Nothing

            Dim pg1 As Obmevel.PDF.Page = pdf.Pages.AddPage()

            pg1.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(250, 250, 250))
            pg1.Graphics.Pen = New System.Drawing.Pen(System.Drawing.Color.Gray)
            ' The header panel covers y = 25 to 195. The first page's table starts at 197.5, just
            ' below it.
            pg1.Graphics.DrawRoundRect(20, 25, 570, 170, 5, 5, Obmevel.Drawing.PaintMode.Fill)

            txtb = New PdfLayout.Text.Text
            txtb.Style = ts01
            txtb.AddContent("Inventory Stock " & DebitCredit & vbCr)

            Dim imageBytePointer() As Byte = AttributeCache.CompanyLogo()

            ' The logo is drawn only when the cache returns image bytes.
            If Not imageBytePointer Is Nothing Then
                Dim ms As New IO.MemoryStream(imageBytePointer)
                ms.Position = 0

                Dim logoImage As System.Drawing.Image
                logoImage = System.Drawing.Image.FromStream(ms)

                pg1.Graphics.DrawImage(logoImage, 100, 385, 50, logoImage.Width, logoImage.Height)

            End If

            txtb.Alignment = PdfLayout.TextAlignment.Left
            txtb.AddContent(vbCr)
            txtb.AddContent(My.Settings.AccountName & vbCr, ts02)
            txtb.Width = 570
            txtb.Left = 30
            txtb.Top = 50

            txtb.Style = ts1
            txtb.AddContent(vbCr)
            txtb.Measure(pg1.Graphics)
            txtb.Draw(pg1.Graphics)

            pg1.Graphics.Font = New System.Drawing.Font("Arial", 8)
            pg1.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            ' Branch and transaction type lines appear only in Debit mode with a real branch
            ' chosen.
            If DebitCredit = "Debit" And cmbBranchName.SelectedIndex > 0 Then
                pg1.Graphics.DrawString(30, 140, "Branch: " & cmbBranchName.SelectedItem.ToString)
                pg1.Graphics.DrawString(30, 150, "Type: " & cmbTransaction.SelectedItem.ToString)
            End If

            pg1.Graphics.DrawString(30, 160, "Date: " & Now.ToString(getDisplayDateformat))
            If btnSave.IsEnabled = False Then
                pg1.Graphics.DrawString(30, 170, "Status: " & txtRowCount.Text)
                pg1.Graphics.DrawString(30, 180, "Transaction Reference: " & txtReference.Text & "      " & txtTotalValue.Text)
            Else
                pg1.Graphics.DrawString(30, 170, "Status: " & Strings1.RecordsFound(dtRecords.Rows.Count))
                pg1.Graphics.DrawString(30, 180, "Transaction Reference: " & Strings1.StatusPreview & "      " & txtTotalValue.Text)

            End If

            Dim NewPage As Boolean = True
            Dim Height As Single = pg1.Height

            Dim onrow As Integer = 0 ' default print all 
            Dim header As Boolean = True

            Dim stringTotal As String = ""

            For onrow = 0 To dtPrintQty.Rows.Count - 1

                If header = True Then
                    tbL = New PdfLayout.Table.Table
                    tbL.Borders = New PdfLayout.Borders(0.5, System.Drawing.Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    tbL.CellPaddings = New PdfLayout.Paddings(5)
                    tbL.CellBorders = New PdfLayout.Borders(0.5, System.Drawing.Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    tbL.Left = 20

                    ' The first table sits below the header panel. Tables on later pages start at
                    ' 45, under the continuation header.
                    If NewPage = True Then
                        tbL.Top = 197.5
                        NewPage = False
                    Else
                        tbL.Top = 45
                    End If

                    irow = tbL.AddRow

                    hcell = irow.AddCell
                    hcell.WidthPercentage = 10
                    hcell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txtb = hcell.AddText
                    txtb.Style = ts2
                    txtb.AddContent("ItemNumber")
                    hcell.VerticalAlignment = PdfLayout.VerticalAlignment.Top

                    hcell = irow.AddCell
                    hcell.WidthPercentage = 10
                    hcell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txtb = hcell.AddText
                    txtb.Style = ts2
                    txtb.AddContent("Description")
                    hcell.VerticalAlignment = PdfLayout.VerticalAlignment.Top

                    hcell = irow.AddCell
                    hcell.WidthPercentage = 9
                    hcell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txtb = hcell.AddText
                    txtb.Style = ts2
                    txtb.AddContent("Warehouse")
                    hcell.VerticalAlignment = PdfLayout.VerticalAlignment.Top

                    hcell = irow.AddCell
                    hcell.WidthPercentage = 9
                    hcell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txtb = hcell.AddText
                    txtb.Style = ts2
                    txtb.AddContent("Location")
                    hcell.VerticalAlignment = PdfLayout.VerticalAlignment.Top

                    hcell = irow.AddCell
                    hcell.WidthPercentage = 5
                    hcell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txtb = hcell.AddText
                    txtb.Style = ts2
                    txtb.AddContent("Quantity")
                    hcell.VerticalAlignment = PdfLayout.VerticalAlignment.Top

                    hcell = irow.AddCell
                    hcell.WidthPercentage = 8
                    hcell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    txtb = hcell.AddText
                    txtb.Style = ts2
                    txtb.AddContent("Unit Value")
                    hcell.VerticalAlignment = PdfLayout.VerticalAlignment.Top

                    header = False
                End If

                irow = tbL.AddRow

                hcell = irow.AddCell
                hcell.WidthPercentage = 10
                hcell.BackColor = System.Drawing.Color.White
                txtb = hcell.AddText
                txtb.Style = ts2
                txtb.AddContent(dtPrintQty.Rows(onrow).Item("ItemNumber"))
                txtb.Alignment = PdfLayout.TextAlignment.Left

                hcell = irow.AddCell
                hcell.WidthPercentage = 10
                hcell.BackColor = System.Drawing.Color.White
                txtb = hcell.AddText
                txtb.Style = ts2
                txtb.AddContent(dtPrintQty.Rows(onrow).Item("Description"))
                txtb.Alignment = PdfLayout.TextAlignment.Left

                hcell = irow.AddCell
                hcell.WidthPercentage = 9
                hcell.BackColor = System.Drawing.Color.White
                txtb = hcell.AddText
                txtb.Style = ts2
                txtb.AddContent(dtPrintQty.Rows(onrow).Item("Warehouse"))
                txtb.Alignment = PdfLayout.TextAlignment.Left

                hcell = irow.AddCell
                hcell.WidthPercentage = 9
                hcell.BackColor = System.Drawing.Color.White
                txtb = hcell.AddText
                txtb.Style = ts2
                txtb.AddContent(dtPrintQty.Rows(onrow).Item("Location"))
                txtb.Alignment = PdfLayout.TextAlignment.Left

                hcell = irow.AddCell
                hcell.WidthPercentage = 5
                hcell.BackColor = System.Drawing.Color.White
                txtb = hcell.AddText
                txtb.Style = ts2
                txtb.AddContent(dtPrintQty.Rows(onrow).Item("Quantity").ToString)
                txtb.Alignment = PdfLayout.TextAlignment.Center

                hcell = irow.AddCell
                hcell.WidthPercentage = 8
                hcell.BackColor = System.Drawing.Color.White
                txtb = hcell.AddText
                txtb.Style = ts2
                txtb.AddContent(Convert.ToDecimal(dtPrintQty.Rows(onrow).Item("UnitValue")).ToString("N2"))

                txtb.Alignment = PdfLayout.TextAlignment.Right

                ' test page breaks
                tbL.DropLayout()
                tbL.Width = 570

                tbL.Measure(pg1.Graphics)
                If tbL.Top + tbL.Height + 50 > Height Then

                    ' page break 
                    onrow -= 1
                    tbL.Rows.Remove(tbL.Rows.Size - 1)
                    tbL.DropLayout()
                    tbL.Width = 570
                    tbL.Measure(pg1.Graphics)

                    tbL.Draw(pg1.Graphics)
                    pg1 = pdf.Pages.AddPage()

                    ' add new page 
                    header = True
                    StandardHeaderContinuation(txtb, Title, "", pg1)

                End If

            Next

            Dim newheight As Integer

            If tbL Is Nothing Then
                newheight = 200
            Else
                tbL.Draw(pg1.Graphics)
                newheight = tbL.Top + tbL.Height + 5
            End If

            Dim i As Integer = 0
            Dim pcs As Integer = pdf.Pages.Content.Size

            ' Every page gets a footer with its number out of the total. The row count passed is
            ' from dtRecords.
            While i < pcs
                pg1 = pdf.Pages.Content(i)
                i += 1
                StandFooter(txtb, i, pcs, pg1, dtRecords.Rows.Count)
                pg1.Graphics.Flush()
            End While

            ' A folder that was deleted or moved since it was chosen falls back to the default
            ' inventory folder.
            If Not My.Computer.FileSystem.DirectoryExists(filepath) Then
                filepath = filepaths.Inventory
            End If

            Dim Writer As FileStream
            Dim filename As String = ""
            ' A posted batch gets a unique dated name from GetFileName. A preview always uses the
            ' same name, and FileMode.Create overwrites it each time.
            If btnSave.IsEnabled = False Then
                filename = GetFileName(0, "Stock_" & m_DebitCredit & "_" & StripWhiteSpace(Now.ToString("d MMM yyyy")))
            Else
                filename = "Stock_" & m_DebitCredit & "_" & Strings1.StatusPreview
            End If
            ' Stored in the field so the PDF link opens the file just written.
            fullPath = System.IO.Path.Combine(filepath, filename & ".pdf")
            Writer = New FileStream(fullPath, FileMode.Create, FileAccess.Write)

            pdf.Generate(Writer)
            lblPDFfilename.Text = filename & ".pdf"
            Writer.Close()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToGenerateDocument(Title), ex, False)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Probes the base name, then _1, _2 and so on, and returns the first name with no existing
    ''' PDF. Example: if "name.pdf" and "name_1.pdf" exist, the calls go ctr 0, 1, 2 and return
    ''' "name_2".
    ''' </summary>
    Private Function GetFileName(ByVal ctr As Integer, ByVal fileName As String) As String
        If ctr = 0 Then
            If My.Computer.FileSystem.FileExists(System.IO.Path.Combine(filepath, fileName & ".pdf")) Then
                ctr += 1
                Return GetFileName(ctr, fileName)
            End If
        Else
            If My.Computer.FileSystem.FileExists(System.IO.Path.Combine(filepath, fileName & "_" & ctr.ToString & ".pdf")) Then
                ctr += 1
                Return GetFileName(ctr, fileName)
            End If
        End If

        If ctr > 0 Then
            Return fileName & "_" & ctr.ToString
        Else
            Return fileName
        End If

    End Function

    Private Sub cmbBranchName_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Marks the routed event handled so handlers registered the usual way on ancestor elements
        ' do not receive it.
        e.Handled = True
    End Sub

    Private Sub cmbPrintAcrobat_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub


#End Region

#Region "Page UnLoaded "

    ''' <summary>
    ''' Saves only when the page is not being kept alive, so a trip to a linked page followed by a
    ''' return skips the save. The Navigating handler is always removed to balance the one added on
    ''' load.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not Me.KeepAlive Then
            saveData()
            saveIndexes()
        End If
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    Private Sub saveData()
        ' With preview off the table is cleared, so an empty batch is written and nothing is
        ' restored next time.
        If chkPreview.IsChecked = False Then dtRecords.Clear()
        ' WriteXml needs a table name, and a table built by Clone or Fill may have none.
        If dtRecords.TableName = "" Then dtRecords.TableName = "nodata"
        ' WriteSchema stores the column definitions with the data, so readData restores the
        ' columns with their types.
        dtRecords.WriteXml(filepaths.LocalUserProgramData() & "\stock_" & m_DebitCredit.ToLower & ".xml", System.Data.XmlWriteMode.WriteSchema)
    End Sub

    ''' <summary>
    ''' Writes the recent item list and the control settings for the next Page_Loaded. Any file or
    ''' registry error is swallowed, so unloading never fails because of them.
    ''' </summary>
    Private Sub saveIndexes()
        Try
            If cmbItemNo.Items.Count > 0 Then
                Dim p As Integer
                Dim ln As String
                Dim objWriter As New System.IO.StreamWriter(filepaths.LocalUserProgramData & "\" & Me.Name & "_" & m_DebitCredit & "_index99.txt", False)

                For Each ln In cmbItemNo.Items
                    If Not ln = "" Then
                        objWriter.WriteLine(ln)
                    End If
                    p += 1
                    ' p also counts empty entries, so at most 24 items are examined and fewer
                    ' lines can be written.
                    If p = 24 Then Exit For
                Next
                objWriter.Close()
            End If
        Catch
        End Try

        Try

            Dim key As RegistryKey
            key = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & "_" & m_DebitCredit, True)
            If Not (key Is Nothing) Then

                ' Values are stored as strings such as "True" or "2". Page_Loaded turns them back
                ' with Convert.ToBoolean and Convert.ToInt32.
                key.SetValue("preview", chkPreview.IsChecked.ToString)
                key.SetValue("value", txtReference.Text)
                key.SetValue("filepath", filepath)
                key.SetValue("Position", cmbPrintAcrobat.SelectedIndex.ToString)
                key.SetValue("transaction", cmbTransaction.SelectedIndex.ToString)

                key.SetValue("main", cmbMainFilter.SelectedIndex.ToString)
                key.SetValue("filter2", cmbFilter.SelectedIndex.ToString)
                key.SetValue("reference", Me.txtReference.Text)
                key.SetValue("itemadditive", Me.chkItemAdditive.IsChecked.ToString)

                If m_DebitCredit = "Debit" Then
                    ' The branch index is saved only in Debit mode, where loadBRIndex reads it
                    ' back.
                    key.SetValue("brindex", cmbBranchName.SelectedIndex.ToString)
                End If
                key.Close()

            Else

                ' First save: the parent key and this page's subkey are created, and the same
                ' values are written there.
                Dim regCU As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim regSpar As RegistryKey = regCU.CreateSubKey("Beltevex")
                Dim regKey As RegistryKey = regSpar.CreateSubKey(Me.Name & "_" & m_DebitCredit)

                regKey.SetValue("preview", chkPreview.IsChecked.ToString)
                regKey.SetValue("value", txtReference.Text)
                regKey.SetValue("filepath", filepath)
                regKey.SetValue("Position", cmbPrintAcrobat.SelectedIndex.ToString)
                regKey.SetValue("transaction", cmbTransaction.SelectedIndex.ToString)

                regKey.SetValue("main", cmbMainFilter.SelectedIndex.ToString)
                regKey.SetValue("filter2", cmbFilter.SelectedIndex.ToString)
                regKey.SetValue("reference", Me.txtReference.Text)
                regKey.SetValue("itemadditive", Me.chkItemAdditive.IsChecked.ToString)

                If m_DebitCredit = "Debit" Then
                    regKey.SetValue("brindex", cmbBranchName.SelectedIndex.ToString)
                End If
                regKey.Close()
                regSpar.Close()
                regCU.Close()
            End If
        Catch

        End Try

    End Sub

#End Region

End Class
