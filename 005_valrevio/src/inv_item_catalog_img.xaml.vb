' Shows and edits the catalog images of one inventory item. getItemSetUp looks the item up,
' updates the search history and calls getCatalogItemImageRecordsDB, which loads the item's image
' records from the service into dtRecords, builds a thumbnail per row and binds the table to the
' grid. The user adds one row per view, attaches an image file to a row and saves. Depending on
' My.Settings.ImageDatabase, the file's bytes or only its name relative to the catalog folder are
' stored. Row states in dtRecords decide whether leaving the page prompts. The lf flag keeps the
' search combo's handlers quiet while code changes its items.
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Navigation
Imports pelrirex

Partial Public Class ItemCatalogImagePage
    Inherits Page
    ''' <summary>
    ''' Guard flag: while 0, the search combo's selection and key handlers return at once.
    ''' Page_Loaded and getItemSetUp set it to 0 around their own changes to the combo, so those
    ''' changes do not start another lookup.
    ''' </summary>
    Private lf As Int32
    ''' <summary>
    ''' Result of the last item lookup. Saving sends nothing unless it holds exactly one row.
    ''' </summary>
    Dim dtIndex As New DataTable
    ''' <summary>
    ''' Image records of the current item, bound to dgp through its DefaultView. Each load from the
    ''' service replaces the whole table, and its row states drive the unsaved-changes prompt.
    ''' </summary>
    Dim dtRecords As New DataTable("nodata")
    Dim dtView As New DataTable
    ''' <summary>
    ''' True while dgp_CellEditEnding commits the row itself, so the CellEditEnding raised again by
    ''' that commit does nothing.
    ''' </summary>
    Private isManualEditCommit As Boolean
    ''' <summary>
    ''' Kept so Page_UnLoaded detaches the Navigating handler from the same service it was attached
    ''' to.
    ''' </summary>
    Private m_navigationService As System.Windows.Navigation.NavigationService
    ''' <summary>
    ''' The item number is only placed in the text box here; the lookup itself runs in Page_Loaded.
    ''' </summary>
    Sub New(ByVal itemNo As String)
        ' This call is required by the designer.
        InitializeComponent()
        txtSelectedItem.Text = itemNo
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' KeepAlive is set only just before navigating to the item details page, so on returning from
    ''' there setup is skipped and the page keeps its state. The Navigating handler is attached on
    ''' every load.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        If Me.KeepAlive = False Then
            ' Mutes the search combo handlers while the view combo and the search history are
            ' filled.
            lf = 0
            statBarSettings()
            loadAttributes()

            ' With images stored in the database the folder path is not used, so its label is
            ' hidden.
            If My.Settings.ImageDatabase Then
                lblImagePath.Visibility = Windows.Visibility.Collapsed

            Else
                lblImagePath.Text = My.Settings.CatalogImagePath
            End If

            Try
                Dim registryKey As Microsoft.Win32.RegistryKey
                ' Restores the saved view selection from the current user's key named after the
                ' page. A missing key keeps the default, and any failure here is ignored.
                registryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)
                If registryKey IsNot Nothing Then
                    cmbView.SelectedIndex = Convert.ToInt32(registryKey.GetValue("ty", 0))
                    registryKey.Close()

                End If
            Catch ex As Exception
            End Try

            loadInvStat99()
            lf = 1
            ' With no item number passed in, the newest history entry is looked up. With an empty
            ' history the lookup runs on an empty number.
            If (cmbSearchIndex.Items.Count > 0) And txtSelectedItem.Text = "" Then
                txtSelectedItem.Text = cmbSearchIndex.Items(0)
            End If

            ' Runs after lf is 1; getItemSetUp mutes the combo itself while it reorders the
            ' history.
            getItemSetUp(txtSelectedItem.Text)
            reset()

        End If
        ' Save a reference to the NavigationService  
        m_navigationService = Me.NavigationService
        ' Paired with the RemoveHandler in Page_UnLoaded, so a page loaded again does not stack
        ' handlers.
        AddHandler m_navigationService.Navigating, New System.Windows.Navigation.NavigatingCancelEventHandler(AddressOf NavigationService_Navigating)

    End Sub

    Private Sub btnClearImageCache_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' Only flushes cached images; unlike btnClearAll_Click, the grid is not reloaded.
        AttributeCache.flushItemImages()

    End Sub

    ''' <summary>
    ''' Runs for any navigation away, including the back and home navigation in btnOK_Click. Cancel
    ''' in the prompt keeps the page.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs)

        'Prompt user to save any changes.
        If HasUpdatedRow() = MessageBoxResult.Cancel Then
            'If user clicks Cancel, cancel the navigation.
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Prompts at most once, on the first Added or Modified row found, and returns OK when nothing
    ''' is pending. Deleted rows never count, because btnRemove_Click accepts a removal at once.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult
        If dtRecords.Rows.Count = 0 Then
        Else
            Dim i As Int32 = 0
            For i = 0 To dtRecords.Rows.Count - 1
                Select Case dtRecords.Rows(i).RowState
                    Case DataRowState.Modified, DataRowState.Added
                        Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl(), Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
                End Select
            Next
        End If
        Return MessageBoxResult.OK

    End Function

    Private Sub statBarSettings()
        btnUpdatePath.ToolTip = Strings1.ToolTipUpdateThisRecord()

    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()

    End Sub

    ''' <summary>
    ''' Opens the manual at the inventory index as a modeless window titled with this page's
    ''' WindowTitle.
    ''' </summary>
    Private Sub getHelpFile()
        Dim frmNewForm As New ManualWindow(ValreVio.UserManual.InventoryIndex, WindowTitle)
        frmNewForm.WindowStartupLocation = WindowStartupLocation.CenterScreen
        frmNewForm.Show()
    End Sub

    ''' <summary>
    ''' Both paths go through NavigationService_Navigating, so unsaved rows still prompt.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            ' With no back history, opens the home page in this window.
            Me.NavigationService.Navigate(New Uri("hmp_mnp.xaml", UriKind.Relative))
        End If
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim dtq As New DataTable

        ' Works on a copy, so hiding ViewID and LastUpdated for the export does not change the
        ' columns of the bound table.
        dtq = dtRecords.Copy
        dtq.Columns("ViewID").ColumnMapping = MappingType.Hidden
        dtq.Columns("LastUpdated").ColumnMapping = MappingType.Hidden
        Dim excelPrintData As New ExcelPrintData
        excelPrintData.CopyToExcel(dtq, "")
    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim pd As New PrintGrids
        pd.SourceTable = dtRecords.Copy
        pd.SourceTable.Columns("ViewID").ColumnMapping = MappingType.Hidden
        pd.SourceTable.Columns("LastUpdated").ColumnMapping = MappingType.Hidden
        ' The heading joins the item number and description; the current status text is passed as
        ' a further caption.
        pd.PrintDatatable(Title, "Item: " & txtSelectedItem.Text & "  -  " & txtSelectedItemDesc.Text, lblEmailStatus.Text, "", False, True)

    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Dim dtq As New DataTable

        dtq = dtRecords.Copy
        dtq.Columns("ViewID").ColumnMapping = MappingType.Hidden
        dtq.Columns("LastUpdated").ColumnMapping = MappingType.Hidden
        ' The second argument True keeps the text on the clipboard after the application exits.
        Clipboard.SetDataObject(Strings2.TableToString(dtq, True), True)
    End Sub

    ''' <summary>
    ''' Choosing a folder only changes the label and flags it yellow; nothing is stored until
    ''' updateCatalogPath succeeds.
    ''' </summary>
    Private Sub Click_SelectImageFilePath(sender As Object, e As RoutedEventArgs)

        Dim fbd As New Forms.FolderBrowserDialog
        Dim result As Windows.Forms.DialogResult

        ' The browser starts in the current path only if that folder exists on this machine.
        If My.Computer.FileSystem.DirectoryExists(lblImagePath.Text) Then
            fbd.SelectedPath = lblImagePath.Text
        End If

        result = fbd.ShowDialog()
        If result = Forms.DialogResult.OK Then
            lblImagePath.Text = fbd.SelectedPath
            lblImagePath.Background = Brushes.Yellow
            lblImagePath.ToolTip = "New path not saved"
        End If
    End Sub

    Private Sub btnUpdatePath_Click(sender As Object, e As RoutedEventArgs)
        updateCatalogPath()

    End Sub

    ''' <summary>
    ''' Validation failures mark the label yellow with a reason and send nothing. A service result
    ''' of 0 is reported as a failure. Any other value saves the path to user settings, which
    ''' getImage then uses for every file-based thumbnail.
    ''' </summary>
    Private Sub updateCatalogPath()
        If My.Settings.AccountID = 0 Then
            lblImagePath.Background = Brushes.Yellow
            lblImagePath.ToolTip = "Company must be defined"
            Exit Sub
        End If
        If lblImagePath.Text.Length = 0 Then
            lblImagePath.Background = Brushes.Yellow
            lblImagePath.ToolTip = "value must be supplied"
            Exit Sub
        End If

        Try
            Cursor = Cursors.Wait
            Dim result As Int32
            ' A channel is created for this one call and closed right after it.
            Dim c_company As gartara.ICompany = ChannelFactoryC.CreateChannel
            result = c_company.ImagePathUpdate(My.Settings.AccountID, lblImagePath.Text, My.Settings.UserID, m_UserS)
            CType(c_company, System.ServiceModel.Channels.IChannel).Close()
            If result = 0 Then
                lblEmailStatus.Text = StringsE.TrnFailedAtServer()
                Exit Sub
            Else
                My.Settings.CatalogImagePath = lblImagePath.Text
                My.Settings.Save()
                lblImagePath.Background = Brushes.LightGreen
                lblImagePath.ToolTip = Strings1.RecordUpdated()
                Me.Cursor = Cursors.Arrow
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Sets KeepAlive before navigating, so Page_Loaded skips setup when the user comes back to
    ''' this page instance.
    ''' </summary>
    Private Sub MouseDown_HyperLinkItemNumberTextBox(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim txb As TextBox = e.Source
        Me.KeepAlive = True
        Dim service As NavigationService = NavigationService.GetNavigationService(Me)
        Dim page As New ItemDetailsPage(txtSelectedItem.Text)
        service.Navigate(page)
        ' Turns the link dark red to show it has been followed.
        txb.Foreground = Brushes.DarkRed
    End Sub

    Private Sub MouseEnterTextBox_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txb As TextBox = e.Source
        txb.TextDecorations = Windows.TextDecorations.Underline
    End Sub

    Private Sub MouseLeaveTextBox_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txb As TextBox = e.Source
        txb.TextDecorations = Nothing
    End Sub

    Private Sub MouseEnter_SetBorder(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txb As TextBox = e.Source
        txb.BorderBrush = Brushes.LightBlue
        txb.BorderThickness = New Thickness(1)

    End Sub

    Private Sub MouseLeave_SetBorder(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txb As TextBox = e.Source
        txb.BorderBrush = Brushes.White
        txb.BorderThickness = New Thickness(0)

    End Sub

    ''' <summary>
    ''' Same navigation as the text box handler above, for the item number box itself.
    ''' </summary>
    Private Sub MouseUp_NavItemNumber(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Me.KeepAlive = True
        txtSelectedItem.Foreground = Brushes.DarkRed
        Dim service As NavigationService = NavigationService.GetNavigationService(Me)
        Dim page As New ItemDetailsPage(txtSelectedItem.Text)
        service.Navigate(page)

    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txb As TextBlock = e.Source
        txb.TextDecorations = Windows.TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txb As TextBlock = e.Source
        txb.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Replaces the search history with the lines of the per-page file that saveKeys writes. A
    ''' missing file leaves the list unchanged and still returns True. A read error is logged and
    ''' returns False.
    ''' </summary>
    Private Function loadInvStat99() As Boolean
        Try
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData & "\" & Me.Name & "_index99.txt") Then
                cmbSearchIndex.Items.Clear()
                ' The True argument lets the reader detect the encoding from a byte order mark.
                Dim reader As New StreamReader(filepaths.LocalUserProgramData & "\" & Me.Name & "_index99.txt", True)
                While reader.Peek() <> -1
                    cmbSearchIndex.Items.Add(reader.ReadLine)
                End While
                reader.Close()
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadSavedIndexFile(Title), ex, False)
            Return False
        End Try
        Return True
    End Function

    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        getItemSetUp(txtSelectedItem.Text)
        reset()

    End Sub

    ''' <summary>
    ''' On exactly one match, shows the number and description, marks discontinued items yellow and
    ''' moves the number to the top of the history. Zero or several matches keep the text as typed,
    ''' flag it yellow as not found and clear the description. For example, a search matching three
    ''' items counts as not found. Either way, records are then loaded for whatever txtSelectedItem
    ''' holds.
    ''' </summary>
    Private Sub getItemSetUp(ByVal itemno As String)
        cmbSearchIndex.Focus()
        dtIndex = ItemSearch(itemno).Copy

        txtSelectedItem.Foreground = Brushes.Blue
        If dtIndex.Rows.Count = 1 Then
            txtSelectedItem.ToolTip = Strings1.RecordFound()
            txtSelectedItem.Background = Brushes.White
            txtSelectedItem.Text = dtIndex.Rows(0)("ItemNumber")
            txtSelectedItemDesc.Text = dtIndex.Rows(0)("ItemDesc")
            If CBool(dtIndex.Rows(0)("Discontinued")) Then
                txtSelectedItem.Background = Brushes.Yellow
                txtSelectedItem.ToolTip = "Discontinued"
            Else
                txtSelectedItem.Background = Brushes.White
            End If

            ' Muting the combo stops the insert and the Text reset below from starting another
            ' lookup.
            lf = 0
            ' Removing every copy first keeps the number in the history exactly once, at index 0.
            ' For example, [B, A, C] and a lookup of A give [A, B, C].
            removeSearchValue(dtIndex.Rows(0)("ItemNumber"))
            cmbSearchIndex.Items.Insert(0, dtIndex.Rows(0)("ItemNumber"))
            cmbSearchIndex.Text = ""
            lf = 1

        Else
            txtSelectedItem.Text = itemno
            txtSelectedItem.Background = Brushes.Yellow
            txtSelectedItem.ToolTip = Strings1.RecordNotFound()
            txtSelectedItemDesc.Text = ""

        End If


        getCatalogItemImageRecordsDB()

    End Sub

    ''' <summary>
    ''' Removes one occurrence per call and recurses until none is left, so duplicates all go.
    ''' Returns True in every case.
    ''' </summary>
    Private Function removeSearchValue(ByVal searchStr As String) As Boolean
        If cmbSearchIndex.Items.Contains(searchStr) Then
            cmbSearchIndex.Items.Remove(searchStr)
            removeSearchValue(searchStr)
        End If
        Return True

    End Function

    ''' <summary>
    ''' Looks up the picked history entry; ignored while lf is 0.
    ''' </summary>
    Private Sub cmbSearchIndex_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs)
        'item selection
        If lf = 0 Then Exit Sub

        If e.AddedItems.Count > 0 Then
            getItemSetUp(e.AddedItems.Item(0).ToString)
        End If

        e.Handled = True
    End Sub

    Private Sub cmbSearchIndex_Keydown(sender As Object, e As Input.KeyEventArgs)
        If lf = 0 Then Exit Sub
        If e.Key = System.Windows.Input.Key.Return Or e.Key = Key.Return Or e.Key = Key.Enter Then
            ' Looks up the text typed into the combo.
            getItemSetUp(cmbSearchIndex.Text)
            e.Handled = True
        End If

    End Sub

    Private Sub btnFind_Click(sender As Object, e As RoutedEventArgs)
        getItemSetUp(cmbSearchIndex.Text)

    End Sub

    ''' <summary>
    ''' Modal search form. The lookup runs only when the form returns OK with its find flag set,
    ''' using the item it chose.
    ''' </summary>
    Private Sub btnViewAdditionalSearch_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim frmEAdSearch As New frmInvSearch1
        frmEAdSearch.ShowDialog()

        If frmEAdSearch.DialogResult = Windows.Forms.DialogResult.OK Then
            If frmEAdSearch.find Then
                getItemSetUp(frmEAdSearch.findItem)
            End If
        End If
        frmEAdSearch.Dispose()
    End Sub

    ''' <summary>
    ''' Binds cmbView to the view labels. Its SelectedValue gives the CodeID stored as ViewID in new
    ''' rows, and its Text gives the View column. A failure is logged and leaves the combo unbound.
    ''' </summary>
    Private Sub loadAttributes()

        Me.Cursor = Cursors.Wait

        Try
            dtView = ImageViewLabels()

            With cmbView
                .SelectedValuePath = "CodeID"
                .DisplayMemberPath = "Label"
                .ItemsSource = dtView.DefaultView
            End With

        Catch ex As Exception
            Dim msg As String = Title & " , Error  - " & "unable to set attributes"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
        Me.Cursor = Cursors.Arrow

    End Sub


    ''' <summary>
    ''' Replaces dtRecords with the item's records from the service, hides the key and byte columns,
    ''' builds thumbnails and rebinds the grid. An empty item number is sent as a placeholder so the
    ''' service always gets a non-empty value. On error the failure is logged and the caption update
    ''' is skipped.
    ''' </summary>
    Private Sub getCatalogItemImageRecordsDB()
        Try
            Cursor = Cursors.Wait
            Dim itemno As String = txtSelectedItem.Text
            If itemno.Length = 0 Then
                itemno = "dummy_item"
            End If
            Dim oper As gartara.IOperations = ChannelFactoryOp.CreateChannel
            dtRecords = oper.CatItemImageFileNamesLoad(itemno, My.Settings.UserID, m_UserS)
            CType(oper, System.ServiceModel.Channels.IChannel).Close()

            ' ImageData is present only in some results, so it is hidden only when it exists.
            If dtRecords.Columns.Contains("ImageData") Then
                dtRecords.Columns("ImageData").ColumnMapping = MappingType.Hidden
            End If
            dtRecords.Columns("RecordID").ColumnMapping = MappingType.Hidden

            ' Thumbnails are built before binding. setTableThumbnails accepts changes, so a fresh
            ' load counts as unsaved only after the user edits it.
            setTableThumbnails()

            dgp.ItemsSource = dtRecords.DefaultView

            Cursor = Cursors.Arrow

        Catch ex As Exception
            Dim msg As String = Title & ",  Error - " & "unable to load records "
            ErrorLog.WriteMsg(msg, ex, False)
            Exit Sub
        End Try
        setCaptionttext()
    End Sub

    ''' <summary>
    ''' With no selection, SelectedIndex is -1 and the text reads "Row 0 of n". Selecting the third
    ''' of five rows gives "Row 3 of 5".
    ''' </summary>
    Private Sub setCaptionttext()
        Dim curr_index As Int32
        curr_index = dgp.SelectedIndex
        lblRowPreview.Text = "Row " & (curr_index + 1).ToString & " of " & dtRecords.Rows.Count.ToString

    End Sub

    Private Sub dgp_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        setCaptionttext()
    End Sub

    ''' <summary>
    ''' Stops at the last row. With no selection (-1), the first click selects row 0.
    ''' </summary>
    Private Sub btnNext_Click(sender As Object, e As Windows.RoutedEventArgs)

        If dgp.Items.Count > 0 Then
            If dgp.SelectedIndex < dgp.Items.Count - 1 Then
                dgp.SelectedIndex = dgp.SelectedIndex + 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stops at row 0; with no selection nothing changes.
    ''' </summary>
    Private Sub btnPrevious_Click(sender As Object, e As Windows.RoutedEventArgs)
        If dgp.Items.Count > 0 Then
            If dgp.SelectedIndex >= 1 Then
                dgp.SelectedIndex = dgp.SelectedIndex - 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' KeepAlive is not set here, so unless an earlier link set it, coming back runs the full setup
    ''' again.
    ''' </summary>
    Private Sub lnkItemCatalog_Click(sender As Object, e As Input.MouseButtonEventArgs)

        Dim service As NavigationService = NavigationService.GetNavigationService(Me)
        Dim page As New ItemCatalogPage(txtSelectedItem.Text, 0)
        service.Navigate(page)
    End Sub

    ''' <summary>
    ''' Discards local edits: flushes cached images, reloads the records from the service and
    ''' re-enables saving.
    ''' </summary>
    Private Sub btnClearAll_Click(sender As Object, e As RoutedEventArgs)
        AttributeCache.flushItemImages()
        getCatalogItemImageRecordsDB()
        setCaptionttext()
        reset()

    End Sub

    ''' <summary>
    ''' Re-enables the save button, which a successful save disables, and resets the status text.
    ''' </summary>
    Private Sub reset()
        lblEmailStatus.Text = Strings1.StatusPreview()
        btnImportSave.IsEnabled = True
    End Sub

    Private Sub refreshEntry_KeyDown(sender As Object, e As Input.KeyEventArgs)
    End Sub

    ''' <summary>
    ''' Commits the whole row whenever a cell edit ends, so edits reach dtRecords at once.
    ''' CommitEdit raises CellEditEnding again, and the flag makes that inner call return.
    ''' </summary>
    Private Sub dgp_CellEditEnding(ByVal sender As Object, ByVal e As DataGridCellEditEndingEventArgs)
        If isManualEditCommit = False Then
            isManualEditCommit = True
            Dim grid As DataGrid = CType(sender, DataGrid)

            'Commit the edit  
            grid.CommitEdit(DataGridEditingUnit.Row, True)
            isManualEditCommit = False

        End If

    End Sub

    ''' <summary>
    ''' The row is deleted and accepted at once, so it leaves the table instead of staying as
    ''' Deleted. A removal alone therefore triggers no prompt, and the next save sends only the
    ''' remaining rows.
    ''' </summary>
    Private Sub btnRemove_Click(sender As Object, e As Windows.RoutedEventArgs)

        Dim i As Int32
        i = dgp.SelectedIndex
        If i < 0 Then Exit Sub
        Dim dvrw As DataRowView
        dvrw = dgp.SelectedItem
        dvrw.Delete()
        dtRecords.AcceptChanges()
        ' Selection moves to the previous row: removing row 3 selects row 2, and removing row 0
        ' selects the new row 0.
        If i > 0 Then i = i - 1

        If dgp.Items.Count > 0 Then dgp.SelectedIndex = i
        reset()

    End Sub

    ''' <summary>
    ''' One row per view. If the chosen view already has a row, hasViewID advances cmbView to a
    ''' later view. When it finds a free one it returns False, and the row is added for that view.
    ''' </summary>
    Private Sub btnAddNewViewRecord_Click(sender As Object, e As Windows.RoutedEventArgs)

        If cmbView.SelectedIndex < 0 Then Exit Sub
        If hasViewID(cmbView.SelectedValue) Then
            MessageBox.Show("View already loaded", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            'set combo bx to next available view_id ( if first value is loaded then next value is set

            Exit Sub
        End If
        Dim row As DataRow
        Dim is_row As Int32
        is_row = cmbView.SelectedIndex

        ' Both branches give the current row count, so the row is always appended; with 2 rows it
        ' goes in at index 2.
        If dtRecords.Rows.Count = 0 Then
            is_row = 0
        Else
            is_row = dtRecords.Rows.Count
        End If

        ' ImageID starts empty, so the thumbnail is the default picture until a file is chosen.
        row = dtRecords.NewRow
        row("RecordID") = 0
        row("ViewID") = cmbView.SelectedValue
        row("View") = cmbView.Text
        row("CaptionText") = ""
        row("ImageID") = ""
        row("Thumbnail") = getImage("", "")

        row("LastUpdated") = Now()
        row("RelativePath") = ""
        ' The row enters as Added, so leaving the page prompts until a save succeeds.
        dtRecords.Rows.InsertAt(row, is_row)
        dgp.SelectedIndex = is_row
        setCaptionttext()

    End Sub

    ''' <summary>
    ''' Checks only forward. For views [1, 2, 3] with rows for 1 and 2, choosing 1 moves the combo
    ''' to 3 and returns False. With a row for 3 as well, it reaches the last entry and returns
    ''' True. The selection change on cmbView is a side effect that callers rely on.
    ''' </summary>
    Private Function hasViewID(ByVal ViewID As Integer) As Boolean

        Dim i As Int32
        For i = 0 To dtRecords.Rows.Count - 1
            If ViewID = dtRecords.Rows(i)("ViewID") Then
                'last value in combo box
                If cmbView.SelectedIndex < cmbView.Items.Count - 1 Then
                    cmbView.SelectedIndex = cmbView.SelectedIndex + 1

                    Return hasViewID(cmbView.SelectedValue)
                Else
                    Return True

                End If

            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Attaches a file to the selected row, and ImageID gets only the file name. In database mode
    ''' the bytes go into ImageData. Otherwise the thumbnail is loaded from CatalogImagePath, the
    ''' row's RelativePath and that name.
    ''' </summary>
    Private Sub Click_SelectImageFile(sender As Object, e As RoutedEventArgs)
        Try

            Dim drv As DataRowView
            drv = dgp.SelectedItem


            Dim ofd As New Microsoft.Win32.OpenFileDialog
            With ofd
                If My.Computer.FileSystem.DirectoryExists(lblImagePath.Text) Then
                    .InitialDirectory = lblImagePath.Text
                End If
                .CheckPathExists = True
                ' sets the filter
                .Filter = "Image Files (JPEG,GIF,BMP,PNG,ICO)|*.jpg;*.jpeg;*.gif;*.bmp;*.png;*ico"
                .FilterIndex = 2
                'clear filename
                .FileName = ""
                'show dialog

                If .ShowDialog = True Then
                    drv("ImageID") = Path.GetFileName(ofd.FileName)

                    If My.Settings.ImageDatabase Then
                        drv("ImageData") = GetByteArray(ofd.FileName)
                        ' Without an argument getImageDB reads the selected row, which is drv, so
                        ' it decodes the bytes just written.
                        drv("Thumbnail") = getImageDB()
                    Else
                        drv("Thumbnail") = getImage(drv("RelativePath"), drv("ImageID"))
                    End If
                End If
            End With


        Catch ex As Exception
            Dim msg As String = Title & " , Error  - " & "unable to select backup file "
            ErrorLog.WriteMsg(msg, ex, False)

        End Try
    End Sub

    ''' <summary>
    ''' Reads the whole file into memory. ReadBytes returns a new array holding exactly the bytes
    ''' read, which replaces the array declared before it.
    ''' </summary>
    Private Function GetByteArray(ByVal strFileName As String) As Byte()

        ' Read access is enough, so a read-only file opens too. Using closes the file when the
        ' read throws.
        Using fsObj As New System.IO.FileStream(strFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Dim bytes As New System.IO.BinaryReader(fsObj)
            Dim retval(fsObj.Length) As Byte 'Sizing the array in the constructor adds one entry to the resulting array.
            ' Convert.ToInt32 throws an OverflowException for files longer than Int32.MaxValue
            ' bytes.
            retval = bytes.ReadBytes(Convert.ToInt32(fsObj.Length))

            bytes.Close()
            fsObj.Close()

            Return retval
        End Using
    End Function

    ''' <summary>
    ''' Stamps every row with the item number and sends a copy without its display-only columns,
    ''' along with the storage mode.
    ''' </summary>
    Private Sub btnImportSave_Click(sender As Object, e As RoutedEventArgs)
        ' Nothing is sent when the list is empty or the item lookup did not return exactly one row.
        If dtRecords.Rows.Count = 0 Then Exit Sub
        If dtIndex.Rows.Count <> 1 Then Exit Sub

        Try

            Cursor = Cursors.Wait

            ' This drops deleted rows before the item number is written. Writing it leaves every
            ' row Modified, so leaving the page still prompts until the save succeeds.
            dtRecords.AcceptChanges()

            If Not dtRecords.Columns.Contains("ItemNumber") Then
                dtRecords.Columns.Add("ItemNumber", GetType(String))
            End If
            Dim i As Int32
            For i = 0 To dtRecords.Rows.Count - 1
                ' After a one-row lookup the box holds the found ItemNumber.
                dtRecords.Rows(i)("ItemNumber") = txtSelectedItem.Text
            Next
            Dim dtq As New DataTable
            Dim tran_num As Int32

            dtq = dtRecords.Copy
            ' The thumbnail column holds BitmapImage objects and stays out of what is sent. Column
            ' names match regardless of case here, so this also finds the ThumbNail column.
            If dtq.Columns.Contains("Thumbnail") Then dtq.Columns.Remove("Thumbnail")
            If dtq.Columns.Contains("Folder") Then dtq.Columns.Remove("Folder")
            Dim oper As gartara.IOperations = ChannelFactoryOp.CreateChannel
            tran_num = oper.CatImageImportFileNames(dtq, My.Settings.ImageDatabase, My.Settings.UserID, m_UserS)
            CType(oper, System.ServiceModel.Channels.IChannel).Close()
            Cursor = Cursors.Arrow

            ' Only 99 counts as success. Any other value is reported as a server failure and
            ' leaves the rows Modified.
            If tran_num = 99 Then
                dtRecords.AcceptChanges()
                lblEmailStatus.Text = Strings1.TransactionSaved()
                btnImportSave.IsEnabled = False
            Else
                lblEmailStatus.Text = StringsE.TrnFailedAtServer()
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToSaveTransaction(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a hidden ThumbNail column on first use and fills each row from the file path or the
    ''' stored bytes, as ImageDatabase selects. Accepting changes afterwards keeps this filling from
    ''' marking rows Modified.
    ''' </summary>
    Private Sub setTableThumbnails()

        If Not dtRecords.Columns.Contains("ThumbNail") Then
            dtRecords.Columns.Add("ThumbNail", GetType(BitmapImage))
            dtRecords.Columns("ThumbNail").ColumnMapping = MappingType.Hidden
        End If
        Dim i As Int32
        For i = 0 To dtRecords.Rows.Count - 1
            If Not My.Settings.ImageDatabase Then
                dtRecords.Rows(i)("ThumbNail") = getImage(dtRecords.Rows(i)("RelativePath"), dtRecords.Rows(i)("ImageID"))
            Else
                ' On a freshly loaded table the default view is unsorted, so view index i is row
                ' i.
                dtRecords.Rows(i)("ThumbNail") = getImageDB(dtRecords.DefaultView(i))
            End If

        Next
        dtRecords.AcceptChanges()

    End Sub

    ''' <summary>
    ''' A non-empty ImageID builds CatalogImagePath, RelativePath and ImageID into one path; root,
    ''' sub and a.png give root\sub\a.png. An empty ImageID gives the default item picture from the
    ''' application folder. Any exception while building the image returns the not-found picture.
    ''' </summary>
    Private Function getImage(ByVal RelativePath As String, ByVal ImageID As String) As BitmapImage
        Try
            Dim imageSource As New BitmapImage()
            imageSource.BeginInit()
            If Not ImageID = "" Then
                imageSource.UriSource = New Uri(Path.Combine(My.Settings.CatalogImagePath, RelativePath, ImageID), UriKind.Absolute)
            Else
                imageSource.UriSource = New Uri(Path.Combine(My.Application.Info.DirectoryPath, "images", "default_item.png"), UriKind.Absolute)
            End If
            ' Decoding at height 32 keeps the thumbnail small, and the width follows the aspect
            ' ratio.
            imageSource.DecodePixelHeight = 32

            imageSource.EndInit()
            Return imageSource
        Catch
            getImageNotFound()
        End Try
        Return getImageNotFound()
    End Function

    ''' <summary>
    ''' Raised when an Image element cannot show its source. If the element has no source, the
    ''' download-failed picture and tooltip are set. The event is marked handled either way.
    ''' </summary>
    Private Sub ItemImage_ImageFailed(sender As Object, e As ExceptionRoutedEventArgs)
        Dim img As Image = CType(e.Source, Image)
        If img.Source Is Nothing Then
            Dim g As Grid = img.Parent
            Dim imageSource As New BitmapImage()
            imageSource.BeginInit()

            imageSource.UriSource = New Uri(Path.Combine(My.Application.Info.DirectoryPath, "images", "image_download_failed.png"))
            imageSource.DecodePixelHeight = 32
            imageSource.EndInit()
            img.Source = imageSource
            img.ToolTip = "download failed  "

        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Decodes the row's ImageData bytes when ImageID is non-empty, and gives the default picture
    ''' otherwise. When no row is passed, the grid's selected row is used. A missing or non-byte
    ''' ImageData, or bytes that do not decode, throw, and the not-found picture is returned.
    ''' </summary>
    Private Function getImageDB(Optional rowView As DataRowView = Nothing) As BitmapImage
        Try
            If rowView Is Nothing Then rowView = dgp.SelectedItem

            Dim imageSource As BitmapImage
            If Not rowView("ImageID").ToString.Length = 0 Then
                Dim arr As Byte() = Nothing
                arr = CType(rowView("ImageData"), Byte())
                Dim picStream As New IO.MemoryStream(arr)
                imageSource = New BitmapImage()
                imageSource.BeginInit()
                imageSource.StreamSource = picStream
                imageSource.DecodePixelHeight = 32

                ' OnLoad makes EndInit read the whole stream, so the image no longer needs the
                ' stream afterwards.
                imageSource.CacheOption = BitmapCacheOption.OnLoad
                imageSource.EndInit()
                Return imageSource
            Else
                imageSource = New BitmapImage()
                imageSource.BeginInit()
                imageSource.UriSource = New Uri(Path.Combine(My.Application.Info.DirectoryPath, "images", "default_item.png"), UriKind.Absolute)
                imageSource.DecodePixelHeight = 32
                imageSource.EndInit()
                Return imageSource

            End If

        Catch
            getImageNotFound()
        End Try
        Return getImageNotFound()
    End Function

    ''' <summary>
    ''' The fallback picture, from the application's images folder at the same 32-pixel height as
    ''' the other thumbnails.
    ''' </summary>
    Private Function getImageNotFound() As BitmapImage
        Dim imageSource As New BitmapImage()
        imageSource.BeginInit()
        imageSource.UriSource = New Uri(Path.Combine(My.Application.Info.DirectoryPath, "images", "image_notfound.png"))
        imageSource.DecodePixelHeight = 32
        imageSource.EndInit()

        Return imageSource
    End Function

    ''' <summary>
    ''' Runs on every navigation away, including to the details page with KeepAlive set, so the
    ''' records and the history are written each time.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        saveData()
        saveKeys()

        ' Clean up the NavigationService  
        RemoveHandler m_navigationService.Navigating, New System.Windows.Navigation.NavigatingCancelEventHandler(AddressOf NavigationService_Navigating)
    End Sub

    Private Sub saveData()
        ' Writes the records, including rows not yet saved to the server, with their schema to a
        ' per-page file in the user's program data folder.
        dtRecords.WriteXml(filepaths.LocalUserProgramData & "\" & Me.Name & ".xml", XmlWriteMode.WriteSchema)
    End Sub

    ''' <summary>
    ''' Overwrites the file that loadInvStat99 reads. Errors in either part are ignored.
    ''' </summary>
    Private Sub saveKeys()

        Try
            If cmbSearchIndex.Items.Count > 0 Then
                Dim w As New StreamWriter(filepaths.LocalUserProgramData & "\" & Me.Name & "_index99.txt", False)
                Dim record_count As Int32
                Dim str As String = String.Empty

                For Each obj As Object In cmbSearchIndex.Items
                    str = obj
                    w.WriteLine(str)
                    record_count = record_count + 1
                    ' Keeps at most 12 entries, newest first, because getItemSetUp inserts at
                    ' index 0.
                    If record_count = 12 Then Exit For
                Next
                w.Close()

            End If
        Catch ex As Exception

        End Try
        Try

            Dim registryKey As Microsoft.Win32.RegistryKey
            registryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)
            ' An existing key is left as it is.
            If registryKey IsNot Nothing Then
                registryKey.Close()

            Else
                Dim keyPare As Microsoft.Win32.RegistryKey
                Dim keySUB1 As Microsoft.Win32.RegistryKey
                Dim keySUb As Microsoft.Win32.RegistryKey
                'create for first time running
                keyPare = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                keySUB1 = keyPare.CreateSubKey("Beltevex")
                keySUb = keySUB1.CreateSubKey(Name)
                keySUb.SetValue("ty", cmbView.SelectedIndex.ToString)
                keySUb.Close()
            End If

        Catch ex As Exception

        End Try

    End Sub
End Class
