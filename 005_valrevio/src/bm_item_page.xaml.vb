' Shows a bill of materials for one item on a WPF navigation page. Its child rows come from a WCF
' service and are drawn into a hand-built, paged grid. Page_Loaded reads the header through
' getItemSetUp, fetches the child rows in getchildItems, then lays out the grid with setContent
' and setBody and the value footer with AssyValue1. Adding, deleting and quantity changes go to
' the server through bmRecordUpdate before the local DataTable changes. The flag lf, the KeepAlive
' setting and the row states in dtRecords are shared by these steps and decide when data reloads
' and when leaving prompts. Option Compare Text makes the plain string comparisons here
' case-insensitive, including the column-name checks.
Option Compare Text
Imports gartara
Imports System.ServiceModel
Imports cs_functions.ErrorLog
Imports cs_functions.Functions1
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports System.Windows.Shapes
Imports pelrirex.Strings1
Imports pelrirex.StringsE
Imports mireto

Partial Public Class BomItemPage
    ''' <summary>
    ''' Load guard: while it is 0, getItemSetUp, getchildItems and the search-combo handlers return
    ''' at once, so filling or reordering the combo does not start a reload.
    ''' </summary>
    Private lf As Integer
    ''' <summary>
    ''' Header row for the current item; getItemSetUp expects exactly one row when the item exists.
    ''' </summary>
    Private m_dtHdr As New DataTable
    ''' <summary>
    ''' Child rows shown in the grid. Grid row tags hold indexes into this table, and a Modified row
    ''' state means a quantity was changed but not yet saved.
    ''' </summary>
    Private dtRecords As New DataTable
    ''' <summary>
    ''' First table row shown on the current page. setBody skips drawing when this is negative or
    ''' equals pagerowendcount.
    ''' </summary>
    Private pagerowstartcount As Integer
    Private pagerowendcount As Integer
    ''' <summary>
    ''' Rows per page, used by the paging handlers and passed to the grid setup.
    ''' </summary>
    Dim rowspan As Integer = 15
    ''' <summary>
    ''' Kept so Page_UnLoaded can detach the Navigating handler from the same service it was
    ''' attached to.
    ''' </summary>
    Private m_navigationService As NavigationService

    ''' <summary>
    ''' The item number goes straight into the text box because Page_Loaded reads it from there for
    ''' the first lookup.
    ''' </summary>
    Public Sub New(ByVal itemNo As String)
        ' This call is required by the designer.
        InitializeComponent()
        txtSelectedItem.Text = itemNo
    End Sub

    ''' <summary>
    ''' Data loads only when KeepAlive is False. Handlers that navigate away set it True, so a Back
    ''' return reuses this instance with its data instead of reloading.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.KeepAlive = False Then
            ' lf stays 0 while the saved search list fills the combo, so adding items does not
            ' call getItemSetUp. It is set to 1 before the real lookup.
            lf = 0
            statBarSettings()
            loadInvStat99()
            lf = 1
            getItemSetUp(txtSelectedItem.Text)
        End If

        ' The Navigating handler is attached on every load, including Back returns, and
        ' Page_UnLoaded removes it each time.
        m_navigationService = Me.NavigationService
        AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    ''' <summary>
    ''' Cancelling here keeps the user on the page when they pick Cancel on the unsaved-changes
    ''' prompt from HasUpdatedRow.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        If HasUpdatedRow() = MessageBoxResult.Cancel Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Returns the user's answer at the first Modified row, or OK when no row is Modified. Rows
    ''' count as Modified only after a mouse-leave quantity edit, because every load, insert and
    ''' save calls AcceptChanges.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult

        If dtRecords.Rows.Count > 0 Then
            For i As Integer = 0 To dtRecords.Rows.Count - 1
                If dtRecords.Rows(i).RowState = DataRowState.Modified Then
                    Return MessageBox.Show(ChangesHaveNotBeenSavedl(), Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
                End If
            Next
        End If
        Return MessageBoxResult.OK
    End Function

    ''' <summary>
    ''' Empty status-bar hook, called once during the first load.
    ''' </summary>
    Private Sub statBarSettings()
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        Dim mydialog As New ManualWindow(UserManual.InventoryIndex, WindowTitle)
        mydialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
        mydialog.Show()
    End Sub

    ''' <summary>
    ''' Returns through the journal when there is history. Otherwise it opens a fresh dashboard page
    ''' so the button still leaves this page.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If Me.NavigationService.CanGoBack = True Then
            Me.NavigationService.GoBack()
        Else
            Dim Navigator As NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
            Dim dc As New DashboardPage()
            Navigator.Navigate(dc)
        End If
    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdprint()
    End Sub

    ''' <summary>
    ''' Works on a copy so that hiding columns for the printout does not change the table behind the
    ''' on-screen grid.
    ''' </summary>
    Private Sub stdprint()
        Dim dobj As New PrintGrids
        dobj.SourceTable = dtRecords.Copy()
        dobj.SourceTable.Columns("LastUpdated").ColumnMapping = MappingType.Hidden
        dobj.SourceTable.Columns("UnitValue").ColumnMapping = MappingType.Hidden
        dobj.SourceTable.Columns("Path").ColumnMapping = MappingType.Hidden
        dobj.SourceTable.Columns("ParentItem").ColumnMapping = MappingType.Hidden
        dobj.SourceTable.Columns("Level").ColumnMapping = MappingType.Hidden
        ' The subtitle joins the item number and description, and the record count is taken from
        ' the full table, not the current page.
        dobj.PrintDatatable(Title, txtSelectedItem.Text + "   " + txtSelectedItemDesc.Text, "", RecordsFound(dtRecords.Rows.Count), False, True, 2, 0)
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdexcel()
    End Sub

    Private Sub stdexcel()
        Dim dobj As New ExcelPrintData
        dobj.CopyToExcel(dtRecords, "")
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' The second argument asks the clipboard to keep the text after the application exits.
        Clipboard.SetDataObject(TableToString(dtRecords, True), True)
    End Sub

    ''' <summary>
    ''' Refills the search combo from a per-page text file of recent item numbers, one per line,
    ''' written by saveIndex. A read error is logged and returns False, and the combo keeps whatever
    ''' was added before the failure.
    ''' </summary>
    Private Function loadInvStat99() As Boolean
        Try
            If My.Computer.FileSystem.FileExists(LocalUserProgramData() & "\" & Me.Name & "_index99.txt") Then
                cmbSearchIndex.Items.Clear()
                Dim aFile As New System.IO.StreamReader(LocalUserProgramData() & "\" & Me.Name & "_index99.txt", True)
                While aFile.Peek <> -1
                    cmbSearchIndex.Items.Add(aFile.ReadLine)
                End While
                aFile.Close()
            End If
        Catch ex As Exception
            WriteMsg(UnableToReadSavedIndexFile(Title), ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' KeepAlive is set before navigating so that Back returns to this instance with its grid
    ''' intact.
    ''' </summary>
    Private Sub MouseUp_NavItemNumber(sender As Object, e As MouseButtonEventArgs)
        Me.KeepAlive = True
        txtSelectedItem.Foreground = Brushes.DarkRed
        Dim Navigator As NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim dc As New ItemDetailsPage(txtSelectedItem.Text)
        Navigator.Navigate(dc)
    End Sub

    Private Sub btnRevisions_Click(sender As Object, e As RoutedEventArgs)
        Dim Navigator As NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim dc As New ItemNotesPage(txtSelectedItem.Text)
        Navigator.Navigate(dc)
    End Sub

    Private Sub btnWhereUsed_Click(sender As Object, e As RoutedEventArgs)
        Dim Navigator As NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim dc As New WhereUsedPage(txtSelectedItem.Text)
        Navigator.Navigate(dc)
    End Sub

    ''' <summary>
    ''' Refresh clears KeepAlive and reloads the header and child rows from the server.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        Me.KeepAlive = False
        getItemSetUp(txtSelectedItem.Text)
    End Sub

    Private Sub chkShowStock_Click(sender As Object, e As RoutedEventArgs)
        Me.KeepAlive = False
        getItemSetUp(txtSelectedItem.Text)
    End Sub

    ''' <summary>
    ''' Looks up the header for Itemno and fills the item and description boxes, then always reloads
    ''' the child rows, even when the item is not found. Cursor and error handling cover the whole
    ''' sequence.
    ''' </summary>
    Private Sub getItemSetUp(ByVal Itemno As String)
        If lf = 0 Then Exit Sub
        Try
            Cursor = Cursors.Wait
            ' The header table is replaced by the result of ItemHeader. AcceptChanges leaves the
            ' new table with no pending row states.
            m_dtHdr.Clear()
            m_dtHdr = ItemHeader(Itemno, False)
            m_dtHdr.AcceptChanges()

            txtSelectedItem.Foreground = Brushes.Blue
            ' Exactly one row counts as found. Zero or several rows are both shown as not found
            ' with a yellow background.
            If m_dtHdr.Rows.Count = 1 Then
                txtSelectedItem.ToolTip = RecordFound()
                txtSelectedItem.Foreground = Brushes.Blue
                txtSelectedItem.Text = CStr(m_dtHdr.Rows(0)("ItemNumber"))
                txtSelectedItemDesc.Text = CStr(m_dtHdr.Rows(0)("ItemDesc"))

                ' A discontinued item keeps its text but gets a yellow background, and its tooltip
                ' replaces the found tooltip set above.
                If CBool(m_dtHdr.Rows(0)("Discontinued")) Then
                    txtSelectedItem.Background = Brushes.Yellow
                    txtSelectedItem.ToolTip = "Discontinued"
                Else
                    txtSelectedItem.Background = Brushes.White
                End If

                ' The combo is reordered with lf at 0 so SelectionChanged does not start a second
                ' lookup. removeSearchValue then Insert moves the item to the top of the recent
                ' list without duplicates.
                lf = 0
                If txtSelectedItem.Text <> "" Then
                    removeSearchValue(txtSelectedItem.Text)
                    cmbSearchIndex.Items.Insert(0, txtSelectedItem.Text)
                End If
                lf = 1
            Else
                txtSelectedItem.Text = Itemno
                txtSelectedItem.Background = Brushes.Yellow
                txtSelectedItem.ToolTip = RecordNotFound()
                txtSelectedItemDesc.Text = ""
            End If

            getchildItems()

            Cursor = Cursors.Arrow
        Catch ex As Exception
            Cursor = Cursors.Arrow
            WriteMsg(UnableToLoad(Title, "List"), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Calls itself until no match is left, so every copy is removed. Items.Contains uses object
    ''' equality, so Option Compare Text does not apply here.
    ''' </summary>
    Private Function removeSearchValue(ByVal searchStr As String) As Boolean
        If cmbSearchIndex.Items.Contains(searchStr) = True Then
            cmbSearchIndex.Items.Remove(searchStr)
            removeSearchValue(searchStr)
        End If
        Return True
    End Function

    Private Sub cmbSearchIndex_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        ' Only a newly selected entry triggers a lookup. Clearing the selection adds nothing.
        If (e.AddedItems.Count > 0) Then
            getItemSetUp(e.AddedItems(0).ToString())
        End If
        e.Handled = True
    End Sub

    Private Sub cmbSearchIndex_Keydown(sender As System.Object, e As Input.KeyEventArgs)
        If lf = 0 Then Exit Sub
        ' In WPF Key.Enter and Key.Return are the same value, so this test is true only for the
        ' Enter key.
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Enter Then
            getItemSetUp(cmbSearchIndex.Text)
            e.Handled = True
        End If
    End Sub

    Private Sub btnFind_Click(sender As Object, e As RoutedEventArgs)
        getItemSetUp(cmbSearchIndex.Text)
    End Sub

    Private Sub btnViewAdditionalSearch_Click(sender As Object, e As RoutedEventArgs)
        Dim mydialog As New frmInvSearch1
        mydialog.ShowDialog()
        ' The search dialog is a Windows Forms form, so its result is checked against the Forms
        ' DialogResult and it is disposed afterwards.
        If mydialog.DialogResult = System.Windows.Forms.DialogResult.OK Then
            If mydialog.find = True Then
                getItemSetUp(mydialog.findItem)
            End If
        End If
        mydialog.Dispose()
    End Sub

    Private Sub btnSimilarItemsSelect_Click(sender As Object, e As RoutedEventArgs)
        Dim Navigator As NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim dc As SimilarItemsPage
        Me.KeepAlive = True
        dc = New SimilarItemsPage(txtSelectedItem.Text)
        Navigator.Navigate(dc)
    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim o As TextBlock = DirectCast(e.Source, TextBlock)
        o.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim o As TextBlock = DirectCast(e.Source, TextBlock)
        o.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Opens the details page for the selected item, not for the clicked box's text. The colour
    ''' change marks the link as visited.
    ''' </summary>
    Private Sub MouseDown_HyperLinkItemNumberTextBox(sender As Object, e As MouseButtonEventArgs)
        Dim o As TextBox = DirectCast(e.Source, TextBox)
        Me.KeepAlive = True
        Dim Navigator As NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim dc As New ItemDetailsPage(txtSelectedItem.Text)
        Navigator.Navigate(dc)
        o.Foreground = Brushes.DarkRed
    End Sub


    Private Sub MouseEnterTextBox_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim o As TextBox = DirectCast(e.Source, TextBox)
        o.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeaveTextBox_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim o As TextBox = DirectCast(e.Source, TextBox)
        o.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Loads the child rows for the current item through a one-call WCF channel. The channel is
    ''' closed on success and aborted on any exception, because Close cannot run on a faulted
    ''' channel.
    ''' </summary>
    Private Sub getchildItems()
        Dim I As Integer
        Dim ops As IOperations = Nothing
        Try
            If lf = 0 Then Exit Sub
            pagerowstartcount = 0
            pagerowendcount = 0
            Dim iSortOrder As String = "no"
            Cursor = Cursors.Wait
            ops = ChannelFactoryOp.CreateChannel
            dtRecords = ops.bmLoad(txtSelectedItem.Text, iSortOrder, My.MySettings.Default.UserID, m_UserS)
            CType(ops, Channels.IChannel).Close()
            ' Each Depth value is turned from a level number into the display value returned by
            ' IndentedBOMStructure.
            For I = 0 To dtRecords.Rows.Count - 1
                dtRecords.Rows(I)("Depth") = IndentedBOMStructure(CInt(dtRecords.Rows(I)("Depth")), False, False)
            Next
            ' The Depth rewrites above would leave every row Modified. Accepting them here keeps
            ' HasUpdatedRow from prompting on a fresh load.
            dtRecords.AcceptChanges()
            setContent()
            AssyValue1()
            Cursor = Cursors.Arrow
        Catch ex As Exception
            If ops IsNot Nothing Then CType(ops, Channels.IChannel).Abort()
            Cursor = Cursors.Arrow
            WriteMsg(UnableToLoad(Title, "List"), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sums Total times UnitValue over all rows into the function's own return variable, which
    ''' starts at 0. Example: Totals 2 and 4 with unit values 3.50 and 1.25 give 7.00 + 5.00 =
    ''' 12.00. The footer shows this sum and the latest LastUpdated.
    ''' </summary>
    Private Function AssyValue1() As Decimal
        txtStock.Text = ""
        txtStock.Inlines.Clear()
        ' Starts far in the past so that any parsed date is later. Row 0 is skipped in the date
        ' scan, so only rows from index 1 count.
        Dim LastRevision As DateTime = Now.AddYears(-99)
        For I = 0 To dtRecords.Rows.Count - 1
            AssyValue1 = AssyValue1 + (dtRecords.Rows(I)("Total") * dtRecords.Rows(I)("UnitValue"))
            If I > 0 Then
                If LastRevision < DateTime.Parse(CStr(dtRecords.Rows(I)("LastUpdated"))) Then
                    LastRevision = DateTime.Parse(CStr(dtRecords.Rows(I)("LastUpdated")))
                End If
            End If
        Next
        ' With one row or none the date loop compares nothing, so the current time is shown
        ' instead of the placeholder.
        If dtRecords.Rows.Count <= 1 Then
            LastRevision = Now
        End If

        Dim run1 As New System.Windows.Documents.Run(My.Settings.CurrencySymbol & AssyValue1.ToString("N2"))
        run1.Foreground = Brushes.Black
        run1.FontWeight = FontWeights.DemiBold
        txtStock.Inlines.Add(run1)

        Dim run2 As New System.Windows.Documents.Run("      Last Revision: ")
        Dim run3 As New System.Windows.Documents.Run(LastRevision.ToString("f"))
        run3.FontWeight = FontWeights.DemiBold
        txtStock.Inlines.Add(run2)
        txtStock.Inlines.Add(run3)
        Return AssyValue1
    End Function

    ''' <summary>
    ''' The chosen item is added as a child of the item currently shown.
    ''' </summary>
    Private Sub btnAddChildItem_Click(sender As Object, e As RoutedEventArgs)
        Dim mydialog As New frmInvSearch1
        If mydialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            loadChild(mydialog.findItem, mydialog.ItemDesc, txtSelectedItem.Text)
        End If
        mydialog.Dispose()
    End Sub

    Private Sub txtNewItem_Keydown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Enter Then
            Dim dt As New DataTable
            dt = ItemSearch(txtNewItem.Text).Copy
            ' Only a single match is added. No match or several matches leave the text and mark
            ' the box yellow so the user can narrow the search.
            If dt.Rows.Count = 1 Then
                loadChild(dt.Rows(0)("ItemNumber"), dt.Rows(0)("ItemDesc"), txtSelectedItem.Text)
                txtNewItem.Background = Brushes.White
                txtNewItem.Text = ""
            Else
                txtNewItem.Background = Brushes.Yellow
            End If
            txtNewItem.Focus()
            e.Handled = True
        End If
    End Sub

    Private Sub btnGo_Click(sender As Object, e As RoutedEventArgs)
        Dim dt As New DataTable
        dt = ItemSearch(txtNewItem.Text).Copy
        If dt.Rows.Count = 1 Then
            loadChild(dt.Rows(0)("ItemNumber"), dt.Rows(0)("ItemDesc"), txtSelectedItem.Text)
            txtNewItem.Background = Brushes.White
            txtNewItem.Text = ""
        Else
            txtNewItem.Background = Brushes.Yellow
        End If
        txtNewItem.Focus()
    End Sub

    ''' <summary>
    ''' Adds ItemNo under ParentItem. It checks the local table for duplicates, inserts on the
    ''' server with quantity 1, and only after success adds a matching row locally and redraws from
    ''' the first page.
    ''' </summary>
    Private Sub loadChild(ByVal ItemNo As String, ByVal ItemDesc As String, ByVal ParentItem As String)
        Dim rc As Integer
        Dim NewRow As DataRow

        If verifyBillOfMaterialRecord(ParentItem, ItemNo) = False Then
            Exit Sub
        End If
        Dim ops As IOperations = Nothing
        Try
            Cursor = Cursors.Wait
            ops = ChannelFactoryOp.CreateChannel
            rc = ops.bmRecordUpdate(ParentItem, ItemNo, 1, "insert", My.MySettings.Default.UserID, m_UserS)
            CType(ops, Channels.IChannel).Close()

            Cursor = Cursors.Arrow
            ' Return codes: 0 means the server transaction failed, 9 a self-reference and 11 an
            ' invalid combination. Any other value is treated as success.
            If rc = 0 Then
                txtRowCount.Text = TrnFailedAtServer()
                Exit Sub
            ElseIf rc = 9 Then
                txtRowCount.Text = "Invalid:  An item cannot be associated to itself"
                Exit Sub
            ElseIf rc = 11 Then
                txtRowCount.Text = "Invalid Combination"
                Exit Sub
            End If
            ' The local row mirrors the server insert with depth 1, quantity and total 1 and unit
            ' value 0, so AssyValue1 gains nothing from it until the next reload.
            NewRow = dtRecords.NewRow
            NewRow("Depth") = IndentedBOMStructure(1, False, False)
            NewRow("ItemNumber") = ItemNo
            NewRow("Description") = ItemDesc
            NewRow("Unit") = ""
            NewRow("Level") = ""
            NewRow("Quantity") = 1
            NewRow("Total") = 1
            NewRow("UnitValue") = 0
            NewRow("ParentItem") = ParentItem
            NewRow("LastUpdated") = Now
            NewRow("Path") = ""
            ' Index 1 places the new child just below the first row, which the LastUpdated scan in
            ' AssyValue1 also skips.
            dtRecords.Rows.InsertAt(NewRow, 1)
            ' The new row is already saved on the server, so only it is accepted at once. A
            ' quantity staged on another row stays Modified and still prompts.
            NewRow.AcceptChanges()
            txtRowCount.Text = RecordSaved(ParentItem + " - " + ItemNo)

            pagerowstartcount = 0
            pagerowendcount = 0
            setContent()
        Catch ex As Exception
            If ops IsNot Nothing Then CType(ops, Channels.IChannel).Abort()
            Cursor = Cursors.Arrow
            WriteMsg(UnableToAddRecord(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False and tells the user when a row with the same parent and child already exists.
    ''' The comparisons are case-insensitive under Option Compare Text, and And evaluates both tests
    ''' for every row.
    ''' </summary>
    Private Function verifyBillOfMaterialRecord(ByVal ParentItem As String, ByVal ItemNo As String) As Boolean
        For i = 0 To dtRecords.Rows.Count - 1
            If ItemNo = dtRecords.Rows(i)("ItemNumber") And ParentItem = dtRecords.Rows(i)("ParentItem") Then
                MessageBox.Show("Bill of Material record (" + ParentItem + " - " + ItemNo + ") exists", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds the toolbar-styled delete button for one grid row. Its Tag is the dtRecords index
    ''' that btnDelete_Click later removes.
    ''' </summary>
    Private Function getDeleteBtn(ByVal row As Integer, ByVal col As Integer, ByVal linkrow As Integer) As Button
        Dim btn As New Button
        btn.Style = FindResource(ToolBar.ButtonStyleKey)
        btn.ToolTip = ToolTipDeleteThisRecord()
        Dim myImage As New Image
        Dim uriSource As String = "pack://application:,,,/pelrirex;component/images/Delete.png"
        myImage.Source = TryCast(New ImageSourceConverter().ConvertFromString(uriSource), ImageSource)
        myImage.Stretch = Stretch.None
        btn.Content = myImage
        btn.Tag = linkrow
        AddHandler btn.Click, AddressOf btnDelete_Click
        btn.Margin = New Thickness(5, 0, 5, 0)
        btn.Padding = New Thickness(8, 0, 8, 0)
        btn.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        btn.VerticalAlignment = Windows.VerticalAlignment.Stretch

        Grid.SetRow(btn, row)
        Grid.SetColumn(btn, col)
        Return btn
    End Function

    ''' <summary>
    ''' The server delete runs first, and the local row is removed only when it succeeds.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs)
        Dim resp As String
        Dim btn As Button
        Dim row As Integer
        ' The dialog result becomes the text of its numeric value, so OK (1) gives "1", which the
        ' loose comparison below matches.
        resp = CStr(MessageBox.Show(ToolTipDeleteThisRecord(), Title, MessageBoxButton.OKCancel, MessageBoxImage.Question))
        If resp = 1 Then
            btn = DirectCast(e.Source, Button)
            row = btn.Tag
            If deleteRecord(row) = False Then Exit Sub
            Dim dr As DataRow = dtRecords.Rows(row)
            ' Delete followed by AcceptChanges removes the row from the table outright, which
            ' shifts later indexes. setContent then rebuilds every grid control so the tags match
            ' the table again.
            dr.Delete()
            dr.AcceptChanges()
            setContent()
        End If
    End Sub

    ''' <summary>
    ''' Sends a delete for the parent and child pair of the given row. A positive return code means
    ''' success. Zero, a negative code or an exception returns False and leaves the table unchanged.
    ''' </summary>
    Private Function deleteRecord(ByVal row As Integer) As Boolean
        Dim rc As Integer
        Dim ParentItem As String
        Dim ChildItem As String
        Dim ops As IOperations = Nothing
        Try
            ParentItem = dtRecords.Rows(row)("ParentItem")
            ChildItem = dtRecords.Rows(row)("ItemNumber")
            ops = ChannelFactoryOp.CreateChannel
            rc = ops.bmRecordUpdate(ParentItem, ChildItem, 0, "delete", My.MySettings.Default.UserID, m_UserS)
            CType(ops, Channels.IChannel).Close()
            If rc > 0 Then
            Else
                txtRowCount.Text = TrnFailedAtServer()
                Return False
            End If
        Catch ex As Exception
            If ops IsNot Nothing Then CType(ops, Channels.IChannel).Abort()
            WriteMsg(UnableToDelete(Title), ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds the quantity editor for one row. Leaving it with the mouse stages the value in the
    ''' table, and pressing Enter saves it to the server. Tag holds the dtRecords index.
    ''' </summary>
    Private Function getContentTextBoxQty(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBox
        Dim txt As New TextBox
        txt.IsUndoEnabled = False
        txt.Text = Text
        txt.ToolTip = "Press enter to update"
        txt.Tag = linkrow
        txt.Foreground = Brushes.DarkBlue
        txt.Background = Brushes.Transparent
        txt.HorizontalContentAlignment = Windows.HorizontalAlignment.Stretch
        AddHandler txt.MouseEnter, AddressOf RGrid.TextBoxEditMode_MouseEnter
        AddHandler txt.MouseLeave, AddressOf TextBoxEditModeInteger_MouseLeave
        AddHandler txt.KeyDown, AddressOf TextBoxEditModeQty_KeyDown
        txt.Margin = New Thickness(8, 0, 8, 0)
        txt.TextWrapping = TextWrapping.NoWrap
        txt.BorderBrush = Brushes.LightBlue
        txt.BorderThickness = New Thickness(0)
        txt.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        txt.HorizontalContentAlignment = Windows.HorizontalAlignment.Center
        txt.VerticalContentAlignment = Windows.VerticalAlignment.Center
        txt.VerticalAlignment = Windows.VerticalAlignment.Stretch


        Grid.SetRow(txt, row)
        Grid.SetColumn(txt, col)
        Return txt
    End Function

    ''' <summary>
    ''' Stages an edited quantity without saving it. Changing the Quantity field marks the row
    ''' Modified, so HasUpdatedRow will prompt before navigation. An unchanged value is simply
    ''' reformatted.
    ''' </summary>
    Private Sub TextBoxEditModeInteger_MouseLeave(sender As Object, e As MouseEventArgs)
        Dim aNumber As Integer
        Dim txtbox As TextBox = DirectCast(e.Source, TextBox)
        ' An invalid entry is flagged yellow and left in the box, and the table keeps its old
        ' quantity.
        If Not isWholeNumber.TryParsePlusZero(txtbox.Text.ToString, aNumber) Then
            txtbox.Background = Brushes.Yellow
            txtbox.ToolTip = "invalid number"
            e.Handled = True
            Exit Sub
        End If
        Dim row As Integer = Convert.ToInt32(txtbox.Tag)
        If aNumber <> dtRecords.Rows(row)("Quantity") Then
            dtRecords.Rows(row)("Quantity") = aNumber
            txtbox.Background = Brushes.LightGreen
            txtbox.ToolTip = StatusPreview()
        Else
            txtbox.Text = Convert.ToDecimal(dtRecords.Rows(row)("Quantity")).ToString("N0")
        End If
        txtbox.BorderThickness = New Thickness(0)
    End Sub

    ''' <summary>
    ''' Saves the typed quantity to the server. Only after success does it write the value into the
    ''' row and accept that row alone, so other staged rows stay Modified.
    ''' </summary>
    Private Sub TextBoxEditModeQty_KeyDown(sender As Object, e As KeyEventArgs)
        Dim txtbox As TextBox = DirectCast(e.Source, TextBox)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Enter Then
            If isWholeNumber.valid(txtbox.Text) Then
                Dim Row As Integer = Convert.ToInt32(txtbox.Tag)
                Dim myReturn As Boolean

                myReturn = ChildQtyChange(dtRecords.Rows(Row)("ParentItem"), dtRecords.Rows(Row)("ItemNumber"), Convert.ToInt32(txtbox.Text))

                If myReturn = True Then
                    txtbox.Background = Brushes.Transparent
                    txtbox.ToolTip = RecordUpdated()
                    dtRecords.Rows(Row)("Quantity") = Convert.ToInt32(txtbox.Text)
                    dtRecords.Rows(Row).AcceptChanges()
                Else
                    txtbox.Background = Brushes.LightYellow
                    txtbox.ToolTip = TrnFailedAtServer()
                End If
            Else
                txtbox.Background = Brushes.Yellow
                txtbox.ToolTip = "Value must be a number"
            End If

            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Sends an update of the child quantity for one parent and child pair. A return code of 0
    ''' means failure. On success the footer is recomputed from the Total and UnitValue columns as
    ''' the table holds them.
    ''' </summary>
    Private Function ChildQtyChange(ByVal ParentItem As String, ByVal ChildItem As String, ByVal Qty As Integer) As Boolean
        Dim rc As Integer
        Dim ops As IOperations = Nothing
        Try
            Cursor = Cursors.Wait
            ops = ChannelFactoryOp.CreateChannel
            rc = ops.bmRecordUpdate(ParentItem, ChildItem, Qty, "update", My.MySettings.Default.UserID, m_UserS)
            CType(ops, Channels.IChannel).Close()
            Cursor = Cursors.Arrow
            If rc = 0 Then
                txtRowCount.Text = TrnFailedAtServer()
                Return False
            End If
            txtRowCount.Text = RecordUpdated()
            AssyValue1()
            Return True
        Catch ex As Exception
            If ops IsNot Nothing Then CType(ops, Channels.IChannel).Abort()
            Cursor = Cursors.Arrow
            WriteMsg(UnableToUpdateRecord(Title), ex, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the grid. RGrid.SetUpContentGrid handles the paging setup and labels, then this
    ''' adds one column per shown table column, an extra column for the delete button, header cells
    ''' in row 0, a separator in row 1 and the body from row 2.
    ''' </summary>
    Private Sub setContent()
        RGrid.SetUpContentGrid(dg1, rowspan, pagerowstartcount, pagerowendcount, dtRecords.Rows.Count, txtRowCount, lblCurrentPage, lblPageCount, hypNext, hypPrevious)
        Dim columnoffset As Integer = 5
        Dim columncount As Integer = 0
        ' The inclusive bound shows columns 0 to Count - 5, so the last four table columns get no
        ' grid column. With 11 columns, indexes 0 to 6 are shown and columncount ends at 8 with
        ' the delete column.
        For i = 0 To dtRecords.Columns.Count - columnoffset
            columncount = columncount + 1
            Dim col As New ColumnDefinition
            If dtRecords.Columns(i).ColumnName = "Description" Then
                ' Description takes the remaining width. Quantity gets a minimum width so its
                ' editable box stays usable.
                col.Width = New GridLength(1, System.Windows.GridUnitType.Star)
                dg1.ColumnDefinitions.Add(col)
            ElseIf dtRecords.Columns(i).ColumnName = "Quantity" Then
                col.Width = New GridLength(1, System.Windows.GridUnitType.Auto)
                col.MinWidth = 75
                dg1.ColumnDefinitions.Add(col)
            Else
                col.Width = New GridLength(1, System.Windows.GridUnitType.Auto)
                dg1.ColumnDefinitions.Add(col)
            End If
        Next
        columncount = columncount + 1
        Dim col1 As New ColumnDefinition
        col1.Width = New GridLength(1, System.Windows.GridUnitType.Auto)
        col1.MinWidth = 65
        dg1.ColumnDefinitions.Add(col1)

        For I As Integer = 0 To dtRecords.Columns.Count - columnoffset
            If dtRecords.Columns(I).ColumnName.ToString = "Quantity" Then
                dg1.Children.Add(getColHeaderTextblock(0, I, setMiddleSpace(dtRecords.Columns(I).ColumnName.ToString), True, setMiddleSpace(dtRecords.Columns(I).ColumnName.ToString), True))
            Else
                dg1.Children.Add(getColHeaderTextblock(0, I, setMiddleSpace(dtRecords.Columns(I).ColumnName.ToString), True, setMiddleSpace(dtRecords.Columns(I).ColumnName.ToString)))
            End If
        Next

        Dim rectangle1 As Rectangle
        rectangle1 = New Rectangle()
        rectangle1.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        rectangle1.Stroke = System.Windows.Media.Brushes.DarkGray
        rectangle1.StrokeThickness = 2
        Grid.SetRow(rectangle1, 1)
        Grid.SetColumn(rectangle1, 0)
        ' The separator spans every column, the delete column included.
        Grid.SetColumnSpan(rectangle1, columncount)
        dg1.Children.Add(rectangle1)
        setBody(columnoffset, columncount)
    End Sub

    ''' <summary>
    ''' Draws the rows from pagerowstartcount up to pagerowendcount - 1, starting at grid row 2.
    ''' Even grid rows get a StackPanel background and odd rows a Border, which gives alternating
    ''' bands.
    ''' </summary>
    Private Sub setBody(ByVal columnoffset As Integer, ByVal colspan As Integer)
        Dim idx As Integer
        If pagerowstartcount < 0 Then Exit Sub
        If pagerowstartcount = pagerowendcount Then Exit Sub
        Dim rowcount As Integer = 2
        For j = pagerowstartcount To pagerowendcount - 1
            If rowcount Mod 2 = 0 Then
                dg1.Children.Add(RGrid.StackPanel(rowcount, 0, colspan))
            Else
                dg1.Children.Add(RGrid.Border(rowcount, 0, colspan))
            End If
            For idx = 0 To dtRecords.Columns.Count - columnoffset
                ' Each column gets its own control: a link for ItemNumber, an editable box for
                ' Quantity, whole-number format for Total and Stock, two decimals for UnitValue,
                ' and plain left-aligned text for the rest.
                If dtRecords.Columns(idx).ColumnName = "ItemNumber" Then
                    dg1.Children.Add(getTextblockItemNoHyperLink(rowcount, idx, dtRecords.Rows(j)("ItemNumber"), j))
                ElseIf dtRecords.Columns(idx).ColumnName = "Quantity" Then
                    dg1.Children.Add(getContentTextBoxQty(rowcount, idx, dtRecords.Rows(j)(idx), j))
                ElseIf dtRecords.Columns(idx).ColumnName = "Total" Or dtRecords.Columns(idx).ColumnName = "Stock" Then
                    dg1.Children.Add(RGrid.ContentTextblock(rowcount, idx, Convert.ToDecimal(dtRecords.Rows(j)(idx)).ToString("N0"), Windows.HorizontalAlignment.Center, True))
                ElseIf dtRecords.Columns(idx).ColumnName = "UnitValue" Then
                    dg1.Children.Add(RGrid.ContentTextblock(rowcount, idx, Convert.ToDecimal(dtRecords.Rows(j)(idx)).ToString("N2"), Windows.HorizontalAlignment.Right, True))
                Else
                    dg1.Children.Add(RGrid.ContentTextblock(rowcount, idx, dtRecords.Rows(j)(idx).ToString, Windows.HorizontalAlignment.Left, True))
                End If
            Next
            ' After the inner loop idx is one past the last shown column, so the button lands in
            ' the extra column added by setContent. Example: shown indexes 0 to 6 put it in column
            ' 7.
            dg1.Children.Add(getDeleteBtn(rowcount, idx, j))
            rowcount = rowcount + 1
        Next
    End Sub

    Private Function getTextblockItemNoHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBlock
        Dim edt As New TextBlock
        edt.ToolTip = "View BOM details"
        edt.Tag = linkrow
        edt.VerticalAlignment = VerticalAlignment.Center
        edt.Foreground = Brushes.Blue
        AddHandler edt.MouseUp, AddressOf HyperLinkforItemNo_MouseUp
        AddHandler edt.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler edt.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        edt.Text = Text
        edt.Margin = New Thickness(5, 0, 10, 0)
        edt.HorizontalAlignment = Windows.HorizontalAlignment.Left
        edt.VerticalAlignment = Windows.VerticalAlignment.Center
        Grid.SetRow(edt, row)
        Grid.SetColumn(edt, col)
        Return edt
    End Function

    ''' <summary>
    ''' Drills down by opening a new BOM page for the clicked child. KeepAlive lets Back return to
    ''' this parent page without reloading it.
    ''' </summary>
    Private Sub HyperLinkforItemNo_MouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim row As Integer
        Dim myTextBlock As TextBlock = DirectCast(e.Source, TextBlock)
        row = myTextBlock.Tag
        Me.KeepAlive = True
        Dim Navigator As NavigationService = NavigationService
        Dim dc As New BomItemPage(dtRecords.Rows(row)("ItemNumber"))
        Navigator.Navigate(dc)
        myTextBlock.Foreground = Brushes.DarkRed
    End Sub

    Private Sub TextBlockforHyperLink_MouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim myTextBlock As TextBlock = DirectCast(e.Source, TextBlock)
        myTextBlock.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub TextBlockforHyperLink_MouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim myTextBlock As TextBlock = DirectCast(e.Source, TextBlock)
        myTextBlock.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' alignCentre overrides alignleft when both are set. The context menu items carry the column
    ''' index so the sort handlers know which column to sort.
    ''' </summary>
    Private Function getColHeaderTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal alignleft As Boolean, ByVal Tooltip As String, Optional ByVal alignCentre As Boolean = False) As TextBlock
        Dim edt As New TextBlock
        edt.Margin = New Thickness(5, 0, 10, 0)
        edt.Text = Text
        edt.ToolTip = Tooltip
        If alignleft = True Then
            edt.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Else
            edt.HorizontalAlignment = Windows.HorizontalAlignment.Right
        End If
        If alignCentre = True Then
            edt.HorizontalAlignment = Windows.HorizontalAlignment.Center
        End If
        edt.VerticalAlignment = Windows.VerticalAlignment.Center
        edt.FontSize = 12
        edt.FontWeight = FontWeights.Normal

        Dim cm As New ContextMenu
        Dim mnu1 As New MenuItem
        mnu1.Tag = col
        mnu1.Header = "Ascending"
        AddHandler mnu1.Click, AddressOf ContextMenuSortAscending_Click
        Dim mnu2 As New MenuItem
        mnu2.Tag = col
        mnu2.Header = "Descending"
        AddHandler mnu2.Click, AddressOf ContextMenuSortDescending_Click
        cm.Items.Add(mnu1)
        cm.Items.Add(mnu2)
        edt.ContextMenu = cm
        Grid.SetRow(edt, row)
        Grid.SetColumn(edt, col)
        Return edt
    End Function

    Private Sub ContextMenuSortAscending_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim mnuItem As MenuItem = DirectCast(e.Source, MenuItem)
        ' The sorted copy replaces the table, and paging restarts at the first page. Existing row
        ' tags are not reused because setContent rebuilds them.
        dtRecords = tableSort.sorted(dtRecords, mnuItem.Tag, True, Nothing).Copy
        pagerowstartcount = 0
        pagerowendcount = 0
        setContent()
    End Sub

    Private Sub ContextMenuSortDescending_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim mnuItem As MenuItem = DirectCast(e.Source, MenuItem)
        dtRecords = tableSort.sorted(dtRecords, mnuItem.Tag, False, Nothing).Copy
        pagerowstartcount = 0
        pagerowendcount = 0
        setContent()
    End Sub

    Private Sub hypPrevious_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.KeepAlive = False
        ' Moves the start back one page of 15 rows. pagerowendcount is not set here and is passed
        ' on to SetUpContentGrid.
        pagerowstartcount = pagerowstartcount - rowspan
        setContent()
    End Sub

    Private Sub hypNext_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.KeepAlive = False
        pagerowstartcount = pagerowstartcount + rowspan
        setContent()
    End Sub

    ''' <summary>
    ''' Jumps to a typed page number, capped at the last page. Example: 40 rows give ceiling(40 /
    ''' 15) = 3 pages, so typing 5 becomes 3, and the start becomes 15 * 2 = 30.
    ''' </summary>
    Private Sub lblCurrentPage_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Enter Then
            If isWholeNumber.valid(lblCurrentPage.Text) = True Then
                If dtRecords.Rows.Count = 0 Then Exit Sub
                Dim sel As Integer = CInt(lblCurrentPage.Text)
                ' Math.Ceiling returns a Double, which is narrowed to Integer on assignment.
                If sel > Math.Ceiling(dtRecords.Rows.Count / rowspan) Then
                    sel = Math.Ceiling(dtRecords.Rows.Count / rowspan)
                End If
                sel = sel - 1
                pagerowstartcount = rowspan * sel
                setContent()
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Goes to the last page. Example: 31 rows give 3 pages, so the start is 30. With no rows the
    ''' page count is 0 and the start becomes -15, and setBody does not draw rows for a negative
    ''' start.
    ''' </summary>
    Private Sub MouseUp_NavEndPage(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim sel As Integer = Math.Ceiling(dtRecords.Rows.Count / rowspan).ToString()
        sel = sel - 1
        pagerowstartcount = rowspan * sel
        setContent()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Saves the recent search list and removes the Navigating handler, so an unloaded page no
    ''' longer answers navigation events.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        saveIndex()
        saveKeys()
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    ''' <summary>
    ''' Overwrites the recent-search file with the combo contents in display order, most recent
    ''' first. At most the first 12 entries are read, empty ones are skipped, and any error is
    ''' ignored.
    ''' </summary>
    Private Sub saveIndex()
        Dim i As Integer
        Try
            If cmbSearchIndex.Items.Count > 0 Then
                Dim myStr As String
                Dim aFile As New System.IO.StreamWriter(LocalUserProgramData() & "\" & Me.Name & "_index99.txt", False)
                For Each myStr In cmbSearchIndex.Items
                    If myStr <> "" Then
                        aFile.WriteLine(myStr)
                    End If
                    i = i + 1
                    If i = 12 Then Exit For
                Next
                aFile.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Empty hook, called from Page_UnLoaded.
    ''' </summary>
    Private Sub saveKeys()

    End Sub

End Class
