' Shows one inventory item's cost-code records as an editable grid. A second tab shows the item's
' order lines with their standard costs over a day, a month or a chosen range, each fetched over a
' fresh service channel. Page_Loaded restores settings and the recent-search list, then
' getItemSetUp resolves the item and calls loadPage, which routes the selected tab either to
' loadDetails or to getItemOrderVarCostsDB followed by setContentLineNos. Both tabs share
' m_dtRecords, and both grids are rebuilt by hand from it, with each cell's Tag holding its row
' index. Cost edits go into m_dtRecords on mouse leave and reach the server only through the row's
' Update button; unsaved Modified rows prompt before navigating away, and unloading saves the
' search list and settings.
Option Compare Text
Imports Microsoft.Win32
Imports System.ServiceModel
Imports gartara
Imports gartara.serviceDataContracts
Imports pelrirex
Imports pelrirex.StringsE
Imports mireto
Partial Public Class ItemCostPage
    Inherits Page

    ''' <summary>
    ''' Gate flag for event handlers: 0 while code itself changes the combo box, date picker or
    ''' tabs, so their change handlers return without reloading; 1 in normal use.
    ''' </summary>
    Dim lf As Integer

    ''' <summary>
    ''' The table currently shown, shared by both tabs: loadDetails replaces it with cost codes and
    ''' getItemOrderVarCostsDB with order lines. The Excel, clipboard and print buttons and
    ''' HasUpdatedRow act on whichever was loaded last.
    ''' </summary>
    Private m_dtRecords As New DataTable
    ''' <summary>
    ''' Result of the last item search; exactly one row counts as a match.
    ''' </summary>
    Private dtIndex As New DataTable

    ''' <summary>
    ''' Paging window over m_dtRecords for the line tab: start is the first row index shown and end
    ''' is one past the last; -1 as start marks an empty table.
    ''' </summary>
    Dim pagerowstartcount As Integer
    Dim pagerowendcount As Integer
    ''' <summary>
    ''' Page size for the line tab and data-row count for the cost grid. setContent resets it to the
    ''' larger of the record count and 15, so after a cost load of 20 rows the line tab pages 20
    ''' rows at a time; 12 applies only until the first cost load.
    ''' </summary>
    Dim rowspan As Integer = 12

    ''' <summary>
    ''' Interval used by the line tab, filled from the date picker through loadPage or directly by
    ''' the from/to dialog.
    ''' </summary>
    Dim fromDate As Date = Now
    Dim tillDate As Date = Now

    Private m_navigationService As NavigationService

    ''' <summary>
    ''' Interval of the last line-tab fetch; loadPage compares against it so a non-refresh load of
    ''' the same interval is skipped.
    ''' </summary>
    Dim fromDatePrev As Date
    Dim tillDatePrev As Date

    ''' <summary>
    ''' An empty item number lets Page_Loaded fall back to the most recent search entry.
    ''' </summary>
    Public Sub New(ByVal itemNo As String)
        InitializeComponent()
        txtSelectedItem.Text = itemNo
    End Sub

    Private Sub Page_Loaded(ByVal sender As System.Object,
        ByVal e As System.Windows.RoutedEventArgs)

        ' Seeds the last-fetched interval; it is overwritten once the line tab fetches.
        fromDatePrev = Now : tillDatePrev = Now

        ' Holds handlers off while the saved settings and today's date are pushed into controls
        ' below, so none of those changes triggers a load before the item is known.
        lf = 0
        ' Per-user registry key named after the page, opened writable; on first run it is absent
        ' and the controls keep their defaults.
        Using reg As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not (reg Is Nothing) Then

                ' saveIndexes stores these as strings, such as "3" or "True", so they are
                ' converted implicitly here; the default 0 gives the first code and an unchecked
                ' box.
                cmbCodes.SelectedIndex = reg.GetValue("code", 0)
                chkMonthInterval.IsChecked = reg.GetValue("month", 0)

                reg.Close()
            End If
        End Using
        statBarSettings()
        loadInvStat99()
        ' Runs after the checkbox is restored so the picker's format matches day or month mode.
        setDateFormat()
        DatePickerTransaction.SelectedDate = Now
        ' From here on, selection and date changes reload data.
        lf = 1

        ' With no item passed in, the top entry of the recent-search list is used.
        If cmbSearchIndex.Items.Count > 0 And txtSelectedItem.Text = "" Then txtSelectedItem.Text = cmbSearchIndex.Items(0)

        ' Resolves the item and loads the selected tab, which fills m_dtRecords for the first
        ' time.
        getItemSetUp(txtSelectedItem.Text)

        'REF 2018061101
        m_navigationService = Me.NavigationService
        ' The service is kept in a field so Page_UnLoaded can remove exactly this handler.
        AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating

    End Sub

    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        ' Choosing Cancel in the unsaved-changes prompt keeps the user on this page.
        If HasUpdatedRow() = MessageBoxResult.Cancel Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Returns OK when no row is Modified; otherwise asks once, at the first Modified row, and
    ''' returns the user's choice. Rows become Modified only when a mouse-leave handler writes a
    ''' changed value; btnUpdate_Click clears this through AcceptChanges. Order-line rows are never
    ''' edited, so only the cost tab can trigger the prompt.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult
        If m_dtRecords.Rows.Count > 0 Then
            For i As Integer = 0 To m_dtRecords.Rows.Count - 1

                If m_dtRecords.Rows(i).RowState = DataRowState.Modified Then
                    Return MessageBox.Show(ChangesHaveNotBeenSavedl, Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
                End If

            Next
        End If
        Return MessageBoxResult.OK
    End Function

#Region "Form Methods"
    ''' <summary>
    ''' Fills the code drop-down from the production cost codes: the value is CodeID and the display
    ''' text is Code. btnInsertNewRecord_Click reads both, plus CodeDescription, from the selected
    ''' row view.
    ''' </summary>
    Private Sub statBarSettings()
        cmbCodes.SelectedValuePath = "CodeID"
        cmbCodes.DisplayMemberPath = "Code"
        cmbCodes.ItemsSource = Functions1.ProductionCostCode().DefaultView
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    ''' <summary>
    ''' Opens the manual non-modally, centred on screen.
    ''' </summary>
    Private Sub getHelpFile()
        Dim fn1 As New ManualWindow(UserManual.InventoryIndex, WindowTitle)
        fn1.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        fn1.Show()
    End Sub

    ''' <summary>
    ''' Goes back if the journal has history, otherwise to the dashboard.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim n As NavigationService = NavigationService.GetNavigationService(Me)
            Dim pg As New DashboardPage()
            n.Navigate(pg)
        End If

    End Sub

    ''' <summary>
    ''' Exports whatever table is current, so the result depends on which tab loaded last.
    ''' </summary>
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim dp As New ExcelPrintData
        dp.CopyToExcel(m_dtRecords, "")

    End Sub


    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The second argument keeps the text on the clipboard after the application exits.
        Clipboard.SetDataObject(Strings2.TableToString(m_dtRecords, True), True)
    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim pg As New PrintGrids
        ' Prints a copy so the printer works on its own table; the headings combine item,
        ' description, the summary tooltip with the total text, and the interval text.
        pg.SourceTable = m_dtRecords.Copy

        pg.PrintDatatable(Me.Title, "Item: " & txtSelectedItem.Text & "  -  " & txtSelectedItemDesc.Text, imgSum.ToolTip + " " + txtStock.Text, txtInterval.Text, False, True)

    End Sub

    Private Sub MouseDown_HyperLinkItemNumberTextBox(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim st As TextBox = e.Source
        ' KeepAlive keeps this page instance, with its loaded table, in the journal so going back
        ' returns to the same state.
        Me.KeepAlive = True
        Dim n As NavigationService = NavigationService.GetNavigationService(Me)
        Dim pg As New ItemDetailsPage(txtSelectedItem.Text)
        n.Navigate(pg)
        ' Turns the link dark red to mark it as visited.
        st.Foreground = Brushes.DarkRed
    End Sub

    Private Sub MouseEnterTextBox_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim s As TextBox = e.Source
        s.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeaveTextBox_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim st As TextBox = e.Source
        st.TextDecorations = Nothing
    End Sub

    Private Sub dg1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Marking the event handled stops this SelectionChanged from bubbling up to
        ' tab1_SelectionChanged, which would otherwise reload the page.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Replaces the recent-search list with the lines of a per-user file named after the page, one
    ''' item per line. A missing file leaves the list as it is; a read error is logged and returns
    ''' False, possibly after some lines were already added.
    ''' </summary>
    Private Function loadInvStat99() As Boolean
        Try
            If My.Computer.FileSystem.FileExists(LocalUserProgramData() & "\" & Me.Name & "_index99.txt") Then
                cmbSearchIndex.Items.Clear()
                ' True asks the reader to detect the encoding from a byte-order mark.
                Dim strmReader As New System.IO.StreamReader(LocalUserProgramData() & "\" & Me.Name & "_index99.txt", True)
                Do While strmReader.Peek() <> -1
                    cmbSearchIndex.Items.Add(strmReader.ReadLine())
                Loop
                strmReader.Close()
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToReadSavedIndexFile(Title), ex, False)
            Return False
        End Try

        Return True
    End Function

    Private Sub tab1_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        tab1.Focus()
        ' Ignores tab changes made while lf is 0.
        If lf = 0 Then
            e.Handled = True
            Exit Sub
        End If

        Dim ti As TabItem = tab1.SelectedItem
        ' The caption shows the tab header at first; the load below then replaces it with record
        ' counts.
        txtCaptionText.Text = ti.Header
        loadPage(ti.Name, True)

        e.Handled = True
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getItemSetUp(txtSelectedItem.Text)
    End Sub

    ''' <summary>
    ''' Searches for the item. Exactly one hit accepts it: the stored item number and description
    ''' are shown, the box turns yellow for a discontinued item, and the number moves to the top of
    ''' the recent list. Zero or several hits keep the typed text and mark it not found. Either way
    ''' the selected tab is reloaded with refresh, using whatever text is in the box.
    ''' </summary>
    Private Sub getItemSetUp(ByVal itemno As String)

        cmbSearchIndex.Focus()

        Me.dtIndex = ItemSearch(itemno).Copy
        txtSelectedItem.Foreground = Brushes.Blue

        If dtIndex.Rows.Count = 1 Then

            txtSelectedItem.ToolTip = RecordFound()
            txtSelectedItem.Background = Brushes.White
            txtSelectedItem.Text = dtIndex.Rows(0).Item("ItemNumber")
            txtSelectedItemDesc.Text = dtIndex.Rows(0).Item("ItemDesc")

            If CBool(dtIndex.Rows(0).Item("Discontinued")) Then
                txtSelectedItem.Background = Brushes.Yellow
                txtSelectedItem.ToolTip = "Discontinued"
            Else
                txtSelectedItem.Background = Brushes.White
            End If

            ' Inserting into the combo box can raise its SelectionChanged; lf 0 keeps that from
            ' calling back into this method.
            lf = 0
            ' Removes earlier copies first so the item appears once, at the top; with the list A,
            ' B, C, choosing C gives C, A, B.
            removeSearchValue(dtIndex.Rows(0).Item("ItemNumber"))
            cmbSearchIndex.Items.Insert(0, dtIndex.Rows(0).Item("ItemNumber"))

            cmbSearchIndex.Text = ""
            lf = 1

        Else

            txtSelectedItem.Text = itemno
            txtSelectedItem.Background = Brushes.Yellow
            txtSelectedItem.ToolTip = RecordNotFound()
            txtSelectedItemDesc.Text = ""

            ' Replaces the total display with a yellow not-found marker, since no cost applies.
            txtStock.Inlines.Clear()
            Dim rn As New Run(RecordNotFound)
            rn.Background = Brushes.Yellow
            txtStock.Inlines.Add(rn)


        End If

        ' Runs on both paths, so an unknown item still loads the tab using the typed text.
        Dim ti As TabItem = tab1.SelectedItem
        loadPage(ti.Name, True)
    End Sub

    ''' <summary>
    ''' Removes every copy of the value by calling itself until none is left; it always returns
    ''' True.
    ''' </summary>
    Private Function removeSearchValue(ByVal searchStr As String) As Boolean

        If cmbSearchIndex.Items.Contains(searchStr) Then
            cmbSearchIndex.Items.Remove(searchStr)
            removeSearchValue(searchStr)
        End If

        Return True
    End Function

    Private Sub cmbSearchIndex_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Skips selections made while getItemSetUp rewrites the list.
        If lf = 0 Then Exit Sub

        If e.AddedItems.Count > 0 Then
            getItemSetUp(e.AddedItems(0).ToString())
        End If
        e.Handled = True
    End Sub

    Private Sub cmbSearchIndex_Keydown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If lf = 0 Then Exit Sub

        ' Key.Enter and Key.Return share one value, so any Enter press searches the typed text.
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Enter Then
            getItemSetUp(cmbSearchIndex.Text)
            e.Handled = True
        End If
    End Sub

    Private Sub btnFind_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getItemSetUp(cmbSearchIndex.Text)
    End Sub

    ''' <summary>
    ''' Opens the search dialog modally; only an OK result with its find flag set loads the returned
    ''' item, and the dialog is disposed either way.
    ''' </summary>
    Private Sub btnViewAdditionalSearch_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim frm As New frmInvSearch1
        frm.ShowDialog()

        If frm.DialogResult = Forms.DialogResult.OK Then
            If frm.find Then
                getItemSetUp(frm.findItem)
            End If
        End If
        frm.Dispose()
    End Sub

    Private Sub btnSimilarItemsSelect_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim st As Navigation.NavigationService = NavigationService.GetNavigationService(Me)
        ' KeepAlive keeps this page's state for the return trip.
        Me.KeepAlive = True

        Dim pg As New SimilarItemsPage(txtSelectedItem.Text)
        st.Navigate(pg)
    End Sub

    ''' <summary>
    ''' Total cost is the sum of Units × UnitValue over all rows: rows of 2 × 3.50 and 1 × 10.00
    ''' give 17.00, shown with the currency symbol and two decimals. An empty table shows a yellow
    ''' "not found" instead of 0.00.
    ''' </summary>
    Private Sub getCost()
        Dim CostValue As Decimal
        For i As Integer = 0 To m_dtRecords.Rows.Count - 1
            CostValue += m_dtRecords.Rows(i).Item("Units") * m_dtRecords.Rows(i).Item("UnitValue")
        Next

        txtStock.Inlines.Clear()
        Dim r As New Run
        If m_dtRecords.Rows.Count > 0 Then
            r.Text = My.Settings.CurrencySymbol & CostValue.ToString("N2")
            r.Foreground = Brushes.DarkBlue
            r.FontWeight = FontWeights.DemiBold
        Else
            r.Text = "not found"
            r.Background = Brushes.Yellow
        End If
        txtStock.Inlines.Add(r)
    End Sub

    ''' <summary>
    ''' Sums StandardCost over every fetched order line, not only the visible page; an empty table
    ''' shows 0.00 rather than a not-found marker.
    ''' </summary>
    Private Sub getLineCost()
        Dim CostValue As Decimal
        For i As Integer = 0 To m_dtRecords.Rows.Count - 1
            CostValue += m_dtRecords.Rows(i).Item("StandardCost")
        Next

        txtStock.Inlines.Clear()
        Dim r As New Run
        r.Text = My.Settings.CurrencySymbol & CostValue.ToString("N2")
        r.Foreground = Brushes.DarkBlue
        r.FontWeight = FontWeights.DemiBold

        txtStock.Inlines.Add(r)
    End Sub

#End Region
    ''' <summary>
    ''' Loads the selected tab: the item's cost codes, or its order lines' standard costs in the
    ''' picker's day or month, or the range chosen in the dates dialog. Without refresh, an
    ''' interval already loaded is not fetched again.
    ''' </summary>
    Private Sub loadPage(tabName As String, refresh As Boolean)
        ' Under Option Compare Text, this and other string tests in the file ignore case.
        If tabName = "TabPageCosts" Then
            loadDetails()
        ElseIf tabName = "TabPageLineNos" Then
            Dim gl As New glData
            ' When settings.DateInterval returns False, the tab is left as it was.
            If Not settings.DateInterval(DatePickerTransaction, gl, chkMonthInterval.IsChecked = True, fromDate, tillDate) Then Exit Sub
            ' Without refresh, an interval that matches the last fetch is not fetched again; in
            ' month mode, moving the picker from one day to another in the same month gives the
            ' same range and costs no call.
            If Not refresh AndAlso fromDate = fromDatePrev AndAlso tillDate = tillDatePrev Then Exit Sub
            getItemOrderVarCostsDB(fromDate, tillDate, txtSelectedItem.Text)
            ' The interval is recorded only after the fetch, so a skipped load never changes it.
            fromDatePrev = fromDate
            tillDatePrev = tillDate
            ' Both at zero makes setContentLineNos start at the first row.
            pagerowstartcount = 0 : pagerowendcount = 0
            setContentLineNos()
            getLineCost()
        End If
    End Sub

#Region "Data Grid Cost Methods"
    ''' <summary>
    ''' Fetches the item's cost codes over a new channel, closing it on success and aborting it on
    ''' failure. The exception is then rethrown so the outer handler restores the cursor and logs
    ''' it; on failure neither the grid nor the total is rebuilt.
    ''' </summary>
    Private Sub loadDetails()
        Try
            Me.Cursor = Cursors.Wait
            Dim cf As IOperations = ChannelFactoryOp.CreateChannel
            Try
                m_dtRecords = cf.CostCodesLoad(txtSelectedItem.Text, 0, My.Settings.UserID, m_UserS)
                CType(cf, Channels.IChannel).Close()
            Catch
                CType(cf, Channels.IChannel).Abort()
                Throw
            End Try
            ' Marks RecordID hidden for table mapping; the grid builders do not consult this, as
            ' they choose columns by position.
            m_dtRecords.Columns("RecordID").ColumnMapping = MappingType.Hidden
            setContent()
            getCost()
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(UnableToLoad(Title, "List"), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds dg1 from m_dtRecords: row 0 holds headers, row 1 a divider, and rows 2 onward hold
    ''' records. rowspan becomes the larger of the record count and 15, and rowspan + 2 rows are
    ''' defined, so 4 records give 17 star-sized rows that keep the layout even.
    ''' </summary>
    Private Sub setContent()

        dg1.Children.Clear()
        dg1.ColumnDefinitions.Clear()
        dg1.RowDefinitions.Clear()

        Dim numberofcols As Integer = 0

        If m_dtRecords.Rows.Count > 15 Then
            rowspan = m_dtRecords.Rows.Count
        Else
            rowspan = 15
        End If

        For i As Integer = 0 To rowspan + 1
            Dim r As New RowDefinition
            If i = 1 Then
                r.Height = New GridLength(1, GridUnitType.Auto)
            Else
                r.Height = New GridLength(1, GridUnitType.Star)
            End If
            dg1.RowDefinitions.Add(r)
        Next

        Dim columnoffset As Integer = 2

        ' With the offset of 2 the loop stops at the second-to-last column, so the table's final
        ' column gets no grid column; 7 table columns give 6 shown.
        For i As Integer = 0 To m_dtRecords.Columns.Count - columnoffset
            numberofcols += 1
            Dim c As New ColumnDefinition
            If m_dtRecords.Columns(i).ColumnName = "Code" Then
                c.Width = New GridLength(1, GridUnitType.Auto)
                c.MinWidth = 125
                dg1.ColumnDefinitions.Add(c)
            ElseIf m_dtRecords.Columns(i).ColumnName = "Description" Then
                c.Width = New GridLength(1, GridUnitType.Star)
                dg1.ColumnDefinitions.Add(c)
            ElseIf m_dtRecords.Columns(i).ColumnName = "UnitValue" OrElse m_dtRecords.Columns(i).ColumnName = "Units" Then
                c.Width = New GridLength(1, GridUnitType.Auto)
                c.MinWidth = 125
                dg1.ColumnDefinitions.Add(c)
            ElseIf m_dtRecords.Columns(i).ColumnName = "LastUpdated" Then
                c.Width = New GridLength(1, GridUnitType.Auto)
                c.MinWidth = 160
                dg1.ColumnDefinitions.Add(c)
            Else
                c.Width = New GridLength(1, GridUnitType.Auto)
                dg1.ColumnDefinitions.Add(c)
            End If
        Next

        ' Two extra columns hold each row's Delete and Update buttons; numberofcols, shown columns
        ' plus 2, sets how far the divider and stripes span.
        Dim btnDeleteCol As New ColumnDefinition
        btnDeleteCol.Width = New GridLength(1, GridUnitType.Auto)
        btnDeleteCol.MinWidth = 65

        dg1.ColumnDefinitions.Add(btnDeleteCol)
        numberofcols += 1

        Dim btnUpdateCol As New ColumnDefinition
        btnUpdateCol.Width = New GridLength(1, GridUnitType.Auto)
        btnUpdateCol.MinWidth = 65
        dg1.ColumnDefinitions.Add(btnUpdateCol)

        numberofcols += 1

        ' Numeric and date headers are right-aligned to line up with their values.
        For i As Integer = 0 To m_dtRecords.Columns.Count - columnoffset
            If m_dtRecords.Columns(i).ColumnName.ToString = "Units" Then
                dg1.Children.Add(getColHeaderTextblock(0, i, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName).ToString, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), HorizontalAlignment.Right))
            ElseIf m_dtRecords.Columns(i).ColumnName.ToString = "UnitValue" Then
                dg1.Children.Add(getColHeaderTextblock(0, i, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName).ToString, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), HorizontalAlignment.Right))
            ElseIf m_dtRecords.Columns(i).ColumnName.ToString = "LastUpdated" Then
                dg1.Children.Add(getColHeaderTextblock(0, i, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), HorizontalAlignment.Right))
            Else
                dg1.Children.Add(getColHeaderTextblock(0, i, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), HorizontalAlignment.Left))
            End If
        Next

        'Line
        Dim li As New Rectangle
        li.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        li.Stroke = Brushes.LightGray
        li.StrokeThickness = 1
        ' The divider fills row 1, the Auto-height row, across every column.
        Grid.SetRow(li, 1)
        Grid.SetColumn(li, 0)
        Grid.SetColumnSpan(li, numberofcols)
        dg1.Children.Add(li)

        setBody(columnoffset, numberofcols)
        txtCaptionText.Text = RecordsFound(m_dtRecords.Rows.Count)

    End Sub

    ''' <summary>
    ''' Adds one grid row per record, starting at grid row 2. Each row's stripe goes in first so it
    ''' is drawn beneath the cells. The child order per row is stripe, one element per shown column,
    ''' Delete button, then Update button, and btnUpdate_Click relies on this order.
    ''' </summary>
    Private Sub setBody(columnoffset As Integer, colspan As Integer)

        Dim k As Integer
        Dim rowCounter As Integer = 2

        For i As Integer = 0 To m_dtRecords.Rows.Count - 1
            'set stripe
            If rowCounter Mod 2 = 0 Then
                dg1.Children.Add(RGrid.StackPanel(rowCounter, 0, colspan))
            Else
                dg1.Children.Add(RGrid.Border(rowCounter, 0, colspan))
            End If

            ' Units and UnitValue become editable text boxes with two decimals, LastUpdated
            ' becomes a short date, and all other columns become plain text.
            For k = 0 To m_dtRecords.Columns.Count - columnoffset
                If m_dtRecords.Columns(k).ColumnName = "Units" Then
                    dg1.Children.Add(getContentTextboxUnits(rowCounter, k, Convert.ToDecimal(m_dtRecords.Rows(i).Item(k)).ToString("N2"), i))
                ElseIf m_dtRecords.Columns(k).ColumnName = "UnitValue" Then
                    dg1.Children.Add(getContentTextbox(rowCounter, k, Convert.ToDecimal(m_dtRecords.Rows(i).Item(k)).ToString("N2"), i))
                ElseIf m_dtRecords.Columns(k).ColumnName = "LastUpdated" Then
                    dg1.Children.Add(RGrid.ContentTextblock(rowCounter, k, Date.Parse(m_dtRecords.Rows(i).Item(k)).ToString("d"), HorizontalAlignment.Right, True))
                Else
                    dg1.Children.Add(RGrid.ContentTextblock(rowCounter, k, (m_dtRecords.Rows(i).Item(k).ToString), HorizontalAlignment.Left, True))
                End If
            Next
            ' After the loop, k is one past the last shown column; with 7 table columns the data
            ' fills columns 0 to 5, Delete goes in 6 and Update in 7.
            dg1.Children.Add(getDeleteBtn(rowCounter, k, i))
            dg1.Children.Add(getUpdateBtn(rowCounter, k + 1, i))

            rowCounter += 1

        Next

    End Sub

    ''' <summary>
    ''' Builds a header cell whose context menu sorts by this column; both menu items carry the
    ''' column index in Tag.
    ''' </summary>
    Private Function getColHeaderTextblock(row As Integer, col As Integer, Text As String, Tooltip As String, HorizontalAlignment As HorizontalAlignment) As TextBlock
        Dim t As New TextBlock
        t.Margin = New Thickness(8, 0, 8, 0)
        t.Text = Text
        t.ToolTip = Tooltip
        t.HorizontalAlignment = HorizontalAlignment
        t.VerticalAlignment = Windows.VerticalAlignment.Center
        t.FontSize = 12
        t.FontWeight = FontWeights.Normal


        'REF 2018071401
        Dim cm As New ContextMenu()
        Dim miAZ As New MenuItem()
        miAZ.Tag = col
        miAZ.Header = "Ascending"
        AddHandler miAZ.Click, AddressOf ContextMenuSortAscending_Click

        Dim miZA As New MenuItem()
        miZA.Tag = col
        miZA.Header = "Descending"
        AddHandler miZA.Click, AddressOf ContextMenuSortDescending_Click

        cm.Items.Add(miAZ)
        cm.Items.Add(miZA)
        t.ContextMenu = cm

        Grid.SetRow(t, row)
        Grid.SetColumn(t, col)
        Return t
    End Function

    Private Sub ContextMenuSortAscending_Click(sender As Object, e As RoutedEventArgs)

        Dim m As MenuItem = e.Source
        ' The column index from the menu item's Tag selects the sort column; the grid is then
        ' rebuilt because every cell's Tag holds a row index that must follow the new order.
        m_dtRecords = sorted(m_dtRecords, m.Tag, True, Nothing).Copy

        pagerowstartcount = 0
        pagerowendcount = 0

        setContent()

    End Sub

    Private Sub ContextMenuSortDescending_Click(sender As Object, e As RoutedEventArgs)

        Dim m As MenuItem = e.Source
        m_dtRecords = sorted(m_dtRecords, m.Tag, False, Nothing).Copy

        pagerowstartcount = 0
        pagerowendcount = 0

        setContent()

    End Sub

    ''' <summary>
    ''' Builds the row's Update button; btnUpdate_Click finds the row's cells from the button's
    ''' position among dg1's children.
    ''' </summary>
    Private Function getUpdateBtn(row As Integer, col As Integer, linkrow As Integer) As Button
        Dim b As New Button
        b.Style = Me.FindResource(ToolBar.ButtonStyleKey)
        b.ToolTip = ToolTipUpdateThisRecord()

        Dim myImage As New Image
        Dim strimg As String = "pack://application:,,,/pelrirex;component/images/Refresh.png"
        myImage.Source = New ImageSourceConverter().ConvertFromString(strimg)
        b.Content = myImage
        b.Tag = linkrow
        AddHandler b.Click, AddressOf btnUpdate_Click
        b.Margin = New Thickness(5, 0, 5, 0)
        b.Padding = New Thickness(8, 0, 8, 0)
        b.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        b.VerticalAlignment = Windows.VerticalAlignment.Stretch
        Grid.SetRow(b, row)
        Grid.SetColumn(b, col)
        Return b
    End Function

    ''' <summary>
    ''' Locates the row's cells by counting back from this button in dg1.Children: 4 back and 3 back
    ''' must be the two value text boxes and 2 back the LastUpdated text block. The shown columns
    ''' must therefore end with the two editable columns followed by LastUpdated. The first text
    ''' box's Tag gives the row index.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim b As Button = e.Source
        Dim SaveOK As Integer
        Dim index As Integer
        Dim t As TextBox = dg1.Children(dg1.Children.IndexOf(b) - 4)
        index = Convert.ToInt32(t.Tag)

        SaveOK = SaveUpdate(index)

        ' 99 is the only result treated as success; anything else marks the cell yellow and leaves
        ' the row Modified.
        If SaveOK = 99 Then
            Dim u As TextBox = dg1.Children(dg1.Children.IndexOf(b) - 3)
            u.Background = Brushes.Transparent

            ' LastUpdated is set locally to now, and the text block shows the full current date
            ' and time rather than the short date used when the grid is built.
            m_dtRecords.Rows(index).Item("LastUpdated") = Now
            t.Background = Brushes.Transparent
            t.ToolTip = RecordUpdated()

            Dim d As TextBlock = dg1.Children(dg1.Children.IndexOf(b) - 2)
            d.Text = Now

            ' Clearing the Modified state stops HasUpdatedRow from prompting for this row.
            m_dtRecords.Rows(index).AcceptChanges()
            t.Focus()
            txtCaptionText.Text = RecordUpdated()
        Else
            t.Background = Brushes.Yellow
            t.ToolTip = TrnFailedAtServer()
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Sends the row's current UnitValue and Units under its RecordID and returns the server
    ''' result. A result of 0 sets the failure caption; an exception is logged and leaves SaveOK at
    ''' its default 0.
    ''' </summary>
    Private Function SaveUpdate(i As Integer) As Integer
        Dim SaveOK As Integer

        Try
            Me.Cursor = Cursors.Wait
            SaveOK = costCodesUpdateDB(m_dtRecords.Rows(i).Item("RecordID"), "", 0, m_dtRecords.Rows(i).Item("UnitValue"), m_dtRecords.Rows(i).Item("Units"), "update")
            Me.Cursor = Cursors.Arrow
            If SaveOK = 0 Then
                txtCaptionText.Text = TrnFailedAtServer()
                Return 0
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(UnableToUpdateRecord(Title), ex, False)
        End Try

        Return SaveOK
    End Function

    ''' <summary>
    ''' Editable Units cell; Tag holds the row index that the mouse-leave handler writes back to.
    ''' </summary>
    Private Function getContentTextboxUnits(row As Integer, col As Integer, Text As String, linkrow As Integer) As TextBox
        Dim o As New TextBox
        'REF 2018052801

        o.IsUndoEnabled = False
        o.Text = Text
        o.Tag = linkrow
        o.ToolTip = StatusUpdate()
        o.Foreground = Brushes.DarkBlue
        o.Background = Brushes.Transparent

        o.HorizontalContentAlignment = HorizontalAlignment.Stretch
        AddHandler o.MouseEnter, AddressOf RGrid.TextBoxEditMode_MouseEnter
        AddHandler o.MouseLeave, AddressOf TextBoxEditModeUnits_MouseLeave
        o.Margin = New Thickness(8, 0, 8, 0)
        o.TextWrapping = Windows.TextWrapping.NoWrap
        o.BorderBrush = Brushes.LightBlue
        o.BorderThickness = New Thickness(0)
        o.HorizontalAlignment = HorizontalAlignment.Stretch
        o.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Right
        o.VerticalContentAlignment = Windows.VerticalAlignment.Center
        o.VerticalAlignment = Windows.VerticalAlignment.Stretch
        Grid.SetRow(o, row)
        Grid.SetColumn(o, col)
        Return o
    End Function

    Private Function getContentTextbox(row As Integer, col As Integer, Text As String, linkrow As Integer) As TextBox
        Dim o As New TextBox
        'REF 2018052801

        o.IsUndoEnabled = False
        o.Text = Text
        o.ToolTip = StatusUpdate()
        o.Tag = linkrow
        o.Foreground = Brushes.DarkBlue
        o.Background = Brushes.Transparent

        AddHandler o.MouseEnter, AddressOf RGrid.TextBoxEditMode_MouseEnter
        AddHandler o.MouseLeave, AddressOf TextBoxEditMode_MouseLeave
        o.Margin = New Thickness(8, 0, 8, 0)
        o.TextWrapping = Windows.TextWrapping.NoWrap
        o.BorderBrush = Brushes.LightBlue
        o.BorderThickness = New Thickness(0)
        o.HorizontalAlignment = HorizontalAlignment.Stretch
        o.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Right
        o.VerticalContentAlignment = Windows.VerticalAlignment.Center
        o.VerticalAlignment = Windows.VerticalAlignment.Stretch
        Grid.SetRow(o, row)
        Grid.SetColumn(o, col)
        Return o
    End Function

    ''' <summary>
    ''' Commits a Units edit when the mouse leaves the box. Text that does not parse turns the box
    ''' yellow and leaves the table unchanged. A parsed value that differs is written into the row,
    ''' marking it Modified, and the box turns green until Update sends it. For example, changing
    ''' 2.00 to 2.5 commits, while typing 2 matches 2.00 and changes nothing.
    ''' </summary>
    Private Sub TextBoxEditModeUnits_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim o As TextBox = e.Source
        Dim d1 As Decimal
        If Not verifyDecimal.valid(o.Text, d1) Then
            o.Background = Brushes.Yellow
            o.ToolTip = ToolTipInvalidValue()
            e.Handled = True
            Exit Sub
        End If

        Dim i As Integer = Convert.ToInt32(o.Tag)

        If d1 <> m_dtRecords.Rows(i).Item("Units") Then
            m_dtRecords.Rows(i).Item("Units") = d1
            o.Background = Brushes.LightGreen
            o.ToolTip = StatusPreview()
        End If
        o.BorderBrush = Brushes.Transparent
        o.BorderThickness = New Thickness(0)
    End Sub

    ''' <summary>
    ''' Same commit rule as the Units handler, applied to UnitValue.
    ''' </summary>
    Private Sub TextBoxEditMode_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim o As TextBox = e.Source
        Dim d1 As Decimal
        If Not verifyDecimal.valid(o.Text, d1) Then
            o.Background = Brushes.Yellow
            o.ToolTip = ToolTipInvalidValue()
            e.Handled = True
            Exit Sub
        End If

        Dim i As Integer = Convert.ToInt32(o.Tag)

        If d1 <> m_dtRecords.Rows(i).Item("UnitValue") Then
            m_dtRecords.Rows(i).Item("UnitValue") = d1
            o.Background = Brushes.LightGreen
            o.ToolTip = StatusPreview()
        End If
        o.BorderBrush = Brushes.Transparent
        o.BorderThickness = New Thickness(0)
    End Sub


    ''' <summary>
    ''' Builds the row's Delete button; its Tag holds the row index read by btnDelete_Click.
    ''' </summary>
    Private Function getDeleteBtn(row As Integer, col As Integer, linkrow As Integer) As Button
        Dim b As New Button
        b.Style = Me.FindResource(ToolBar.ButtonStyleKey)
        b.ToolTip = ToolTipDeleteThisRecord()

        Dim myImage As New Image
        Dim strimg As String = "pack://application:,,,/pelrirex;component/images/Delete.png"
        myImage.Source = New ImageSourceConverter().ConvertFromString(strimg)
        myImage.Stretch = System.Windows.Media.Stretch.None

        b.Content = myImage
        b.Tag = linkrow
        AddHandler b.Click, AddressOf btnDelete_Click
        b.Margin = New Thickness(5, 0, 5, 0)
        b.Padding = New Thickness(8, 0, 8, 0)

        b.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        b.VerticalAlignment = Windows.VerticalAlignment.Stretch
        Grid.SetRow(b, row)
        Grid.SetColumn(b, col)
        Return b
    End Function

    ''' <summary>
    ''' Deletes on the server first and touches the local table only on success. Delete followed by
    ''' AcceptChanges removes the row from Rows; the grid is then rebuilt so later rows get new
    ''' index Tags, and the total is recomputed.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim b As Button = e.Source
        Dim i As Integer = b.Tag

        If Not deleteRecord(m_dtRecords.Rows(i).Item("RecordID")) Then
            Exit Sub
        End If

        m_dtRecords.Rows(i).Delete()

        m_dtRecords.Rows(i).AcceptChanges()
        setContent()
        txtCaptionText.Text = RecordsFound(m_dtRecords.Rows.Count)
        getCost()
    End Sub

    ''' <summary>
    ''' Returns False when the server reports 0 or the call throws; the exception is logged instead
    ''' of raised.
    ''' </summary>
    Private Function deleteRecord(RecordID As Long) As Boolean

        Try

            Dim SaveOK As Integer = costCodesUpdateDB(RecordID, "", 0, 0, 0, "delete")

            If SaveOK = 0 Then
                txtCaptionText.Text = TrnFailedAtServer()
                Return False
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToDelete(Title), ex, False)
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Sends one CostCodesUpdate on its own channel, closed after the call or aborted on failure.
    ''' </summary>
    Private Function costCodesUpdateDB(RecordID As Integer, ItemNo As String, CodeID As Integer, UnitValue As Decimal, Units As Decimal, updateAction As String) As Long
        ' Callers read the result differently: update expects 99, delete treats 0 as failure, and
        ' insert takes a positive value as the new RecordID. Exceptions reach the caller after the
        ' channel is aborted.
        Dim cf As IOperations = ChannelFactoryOp.CreateChannel
        Try
            costCodesUpdateDB = cf.CostCodesUpdate(RecordID, ItemNo, CodeID, UnitValue, Units, updateAction, My.Settings.UserID, m_UserS)
            CType(cf, Channels.IChannel).Close()
        Catch
            CType(cf, Channels.IChannel).Abort()
            Throw
        End Try
    End Function

    Private Sub cmbCodes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Requires a selected code and an item that has a header record. It then inserts one unit at
    ''' value 0 on the server and, given a positive new RecordID, puts a matching row at the top of
    ''' the table. The code is wrapped in asterisks there; since 1 × 0 adds nothing, the total needs
    ''' no refresh.
    ''' </summary>
    Private Sub btnInsertNewRecord_Click(sender As Object, e As RoutedEventArgs)
        Dim dr As DataRowView

        If cmbCodes.SelectedIndex < 0 Then MessageBox.Show("Type must be selected", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information) : Exit Sub
        If ItemHeader(txtSelectedItem.Text, True).Rows.Count = 0 Then MessageBox.Show("Item number must be selected", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information) : Exit Sub

        Try
            Me.Cursor = Cursors.Wait
            ' The combo box is bound to a DataView, so its selected item is a DataRowView.
            dr = cmbCodes.SelectedItem

            Dim SaveOK As Long = costCodesUpdateDB(0, txtSelectedItem.Text, cmbCodes.SelectedValue, 0, 1, "insert")
            Me.Cursor = Cursors.Arrow
            If SaveOK > 0 Then
                txtCaptionText.Text = RecordSaved(dr.Item("Code"))
                Dim drInsert As DataRow = m_dtRecords.NewRow
                drInsert.Item("RecordID") = SaveOK
                drInsert.Item("Code") = "*" + dr.Item("Code") + "*"
                drInsert.Item("Description") = dr.Item("CodeDescription")
                drInsert.Item("Units") = 1
                drInsert.Item("UnitValue") = 0
                drInsert.Item("LastUpdated") = Now
                m_dtRecords.Rows.InsertAt(drInsert, 0)

                ' Accepting the new row keeps it from counting as unsaved.
                drInsert.AcceptChanges()
                setContent()

            Else
                txtCaptionText.Text = TrnFailedAtServer()
                Exit Sub
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(UnableToAddRecord(Title), ex, False)
        End Try
    End Sub

    'REF  2018020501
    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Reloads without refresh, so a picker change that yields the same interval costs no
        ' fetch.
        If lf = 0 Then Exit Sub
        Dim ti As TabItem = tab1.SelectedItem
        loadPage(ti.Name, False)
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Switches between day and month mode. The picker is cleared and reset to the same date, while
    ''' lf is 0, so its display picks up the new format without loading twice. The tab then reloads
    ''' with refresh.
    ''' </summary>
    Private Sub chkMonthInterval_Click(sender As Object, e As RoutedEventArgs)
        lf = 0
        setDateFormat()
        Dim chdate As Date = DatePickerTransaction.SelectedDate
        DatePickerTransaction.SelectedDate = Nothing
        DatePickerTransaction.SelectedDate = chdate
        lf = 1

        Dim ti As TabItem = tab1.SelectedItem
        loadPage(ti.Name, True)

    End Sub

    ''' <summary>
    ''' The page's "strFormat2" data provider takes the date format as its first method parameter;
    ''' day mode uses the display format from getDisplayDateformat and month mode shows month name
    ''' and year. Refresh re-runs the provider so its bindings update.
    ''' </summary>
    Private Sub setDateFormat()
        Dim objectDataProvider As ObjectDataProvider = CType(Me.Resources("strFormat2"), ObjectDataProvider)
        If Not chkMonthInterval.IsChecked Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"
            objectDataProvider.MethodParameters(0) = getDisplayDateformat()
        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"
            objectDataProvider.MethodParameters(0) = "MMMM  yyyy"
        End If
        objectDataProvider.Refresh()
    End Sub

    ''' <summary>
    ''' Steps the picker back one day or one month; the picker's change handler then reloads. The
    ''' picker must hold a date, since .Value is read.
    ''' </summary>
    Private Sub btnPreviousDay_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not chkMonthInterval.IsChecked Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(-1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(-1)
        End If
    End Sub

    Private Sub btnNextDay_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not chkMonthInterval.IsChecked Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(1)
        End If
    End Sub


    ''' <summary>
    ''' Opens the from/to dialog centred on the primary screen and preset to the current interval.
    ''' On OK it dims the picker, takes the chosen dates and reloads with refresh.
    ''' </summary>
    Private Sub btnSelectNewDate2_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim frm As New CmpFromToDialog
        frm.Top = (SystemParameters.PrimaryScreenHeight - frm.Height) / 2
        frm.Left = (SystemParameters.PrimaryScreenWidth - frm.Width) / 2

        frm.DateFrom.SelectedDate = fromDate
        frm.DateTo.SelectedDate = tillDate

        frm.ShowDialog()
        If frm.DialogResult = True Then
            DatePickerTransaction.Opacity = 0.1
            fromDate = frm.DateFrom.SelectedDate
            tillDate = frm.DateTo.SelectedDate

            Dim ti As TabItem = tab1.SelectedItem
            loadPage(ti.Name, True)

        End If

    End Sub

    ''' <summary>
    ''' Shows rows start to min(start + rowspan, count). With 40 records and a page of 15, the pages
    ''' are 1–15, 16–30 and 31–40; Next is off on the last page and Previous on the first. An empty
    ''' table gives start and end 0, so start becomes -1: the caption reads "0 - 0 of 0" and
    ''' setBodyLineNos draws nothing.
    ''' </summary>
    Private Sub setContentLineNos()

        pagerowendcount = pagerowstartcount + rowspan

        If pagerowendcount > m_dtRecords.Rows.Count Then pagerowendcount = m_dtRecords.Rows.Count
        If pagerowstartcount = 0 And pagerowendcount = 0 Then
            pagerowstartcount = -1
        End If

        txtCaptionText.Text = "Records Found: " & (pagerowstartcount + 1).ToString & " - " & pagerowendcount.ToString & " of " & m_dtRecords.Rows.Count.ToString

        If m_dtRecords.Rows.Count < pagerowendcount Then
            hypNext.IsEnabled = False
        ElseIf pagerowendcount >= m_dtRecords.Rows.Count Then
            hypNext.IsEnabled = False
        Else
            hypNext.IsEnabled = True
        End If

        If pagerowstartcount <= 0 Then
            hypPrevious.IsEnabled = False
        Else
            hypPrevious.IsEnabled = True
        End If

        dgLineNos.Children.Clear()
        dgLineNos.ColumnDefinitions.Clear()
        dgLineNos.RowDefinitions.Clear()

        Dim numberofcols As Integer = 0

        ' Uses the same row layout as the cost grid, with every column star-sized.
        For i As Integer = 0 To rowspan + 1
            Dim r As New RowDefinition
            If i = 1 Then
                r.Height = New GridLength(1, GridUnitType.Auto)
            Else
                r.Height = New GridLength(1, GridUnitType.Star)
            End If
            dgLineNos.RowDefinitions.Add(r)
        Next

        Dim columnoffset As Integer = 2

        For i As Integer = 0 To m_dtRecords.Columns.Count - columnoffset
            numberofcols += 1
            Dim c As New ColumnDefinition
            c.Width = New GridLength(1, GridUnitType.Star)
            dgLineNos.ColumnDefinitions.Add(c)
        Next

        ' Headers of the numeric columns Unit, UnitCost and StandardCost are right-aligned.
        For i As Integer = 0 To m_dtRecords.Columns.Count - columnoffset
            If m_dtRecords.Columns(i).ColumnName = "Unit" Then
                dgLineNos.Children.Add(getColHeaderTextblock(0, i, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), HorizontalAlignment.Right))
            ElseIf m_dtRecords.Columns(i).ColumnName = "UnitCost" Then
                dgLineNos.Children.Add(getColHeaderTextblock(0, i, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), HorizontalAlignment.Right))
            ElseIf m_dtRecords.Columns(i).ColumnName = "StandardCost" Then
                dgLineNos.Children.Add(getColHeaderTextblock(0, i, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), HorizontalAlignment.Right))
            Else
                dgLineNos.Children.Add(getColHeaderTextblock(0, i, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), HorizontalAlignment.Left))
            End If
        Next

        'Line
        Dim li As New Rectangle
        li.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        li.Stroke = Brushes.LightGray
        li.StrokeThickness = 1
        Grid.SetRow(li, 1)
        Grid.SetColumn(li, 0)
        Grid.SetColumnSpan(li, numberofcols)
        dgLineNos.Children.Add(li)

        setBodyLineNos(columnoffset, numberofcols)

    End Sub

    ''' <summary>
    ''' Draws rows start to end - 1 into grid rows 2 onward, so each page begins at the top. Dates
    ''' show as short dates, LineNo as a link, the three cost columns with four decimals and
    ''' Quantity centred. The link's Tag is the absolute row index, not the position on the page.
    ''' </summary>
    Private Sub setBodyLineNos(columnoffset As Integer, colspan As Integer)

        ' Nothing is drawn for an empty table or an empty page.
        If pagerowstartcount < 0 Then Exit Sub
        If pagerowstartcount = pagerowendcount Then Exit Sub
        Dim rowCounter As Integer = 2

        For i As Integer = pagerowstartcount To pagerowendcount - 1
            'set stripe
            If rowCounter Mod 2 = 0 Then
                dgLineNos.Children.Add(RGrid.StackPanel(rowCounter, 0, colspan))
            Else
                dgLineNos.Children.Add(RGrid.Border(rowCounter, 0, colspan))
            End If

            For k As Integer = 0 To m_dtRecords.Columns.Count - columnoffset
                If m_dtRecords.Columns(k).ColumnName = "Date" Then
                    dgLineNos.Children.Add(RGrid.ContentTextblock(rowCounter, k, Date.Parse(m_dtRecords.Rows(i).Item(k)).ToShortDateString, HorizontalAlignment.Left, True))
                ElseIf m_dtRecords.Columns(k).ColumnName = "LineNo" Then
                    dgLineNos.Children.Add(getTextblockJobNoHyperLink(rowCounter, k, (m_dtRecords.Rows(i).Item("LineNo")), i))
                ElseIf m_dtRecords.Columns(k).ColumnName = "Unit" Then
                    dgLineNos.Children.Add(RGrid.ContentTextblock(rowCounter, k, Convert.ToDecimal(m_dtRecords.Rows(i).Item(k)).ToString("N4"), HorizontalAlignment.Right, True))
                ElseIf m_dtRecords.Columns(k).ColumnName = "UnitCost" Then
                    dgLineNos.Children.Add(RGrid.ContentTextblock(rowCounter, k, Convert.ToDecimal(m_dtRecords.Rows(i).Item(k)).ToString("N4"), HorizontalAlignment.Right, True))
                ElseIf m_dtRecords.Columns(k).ColumnName = "StandardCost" Then
                    dgLineNos.Children.Add(RGrid.ContentTextblock(rowCounter, k, Convert.ToDecimal(m_dtRecords.Rows(i).Item(k)).ToString("N4"), HorizontalAlignment.Right, True))
                ElseIf m_dtRecords.Columns(k).ColumnName = "Quantity" Then
                    dgLineNos.Children.Add(RGrid.ContentTextblock(rowCounter, k, (m_dtRecords.Rows(i).Item(k).ToString), HorizontalAlignment.Center, True))
                Else
                    dgLineNos.Children.Add(RGrid.ContentTextblock(rowCounter, k, (m_dtRecords.Rows(i).Item(k).ToString), HorizontalAlignment.Left, True))
                End If

            Next
            rowCounter += 1

        Next

    End Sub

    Private Sub hypPrevious_Click(sender As Object, e As RoutedEventArgs)
        Try
            Me.KeepAlive = False
            ' Moves back one page, so a start of 15 with a page of 15 becomes 0; Previous is
            ' disabled at 0.
            pagerowstartcount = pagerowstartcount - rowspan
            setContentLineNos()
        Catch ex As Exception
            Dim str As String = Title & " ,  Error - unable to navigate   "
            ErrorLog.WriteMsg(str, ex, False)
        End Try
    End Sub

    Private Sub hypNext_Click(sender As Object, e As RoutedEventArgs)
        Try
            Me.KeepAlive = False
            ' Moves forward one page; setContentLineNos clamps the end to the record count.
            pagerowstartcount = pagerowstartcount + rowspan
            setContentLineNos()
        Catch ex As Exception
            Dim str As String = Title & " ,  Error - unable to navigate   "
            ErrorLog.WriteMsg(str, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a clickable LineNo cell; Tag holds the absolute row index used to find that row's
    ''' JobNoID.
    ''' </summary>
    Private Function getTextblockJobNoHyperLink(row As Integer, col As Integer, Text As String, linkrow As Integer) As TextBlock
        Dim tb As New TextBlock
        tb.ToolTip = "View line details"
        tb.Tag = linkrow
        tb.Foreground = Brushes.Blue
        AddHandler tb.MouseUp, AddressOf HyperLinkforJobNo_MouseUp
        AddHandler tb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler tb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave

        tb.Text = Text
        tb.Margin = New Thickness(5, 0, 10, 0)
        tb.HorizontalAlignment = Windows.HorizontalAlignment.Left
        tb.VerticalAlignment = Windows.VerticalAlignment.Center
        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)
        Return tb
    End Function

    Private Sub HyperLinkforJobNo_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        Dim tb As TextBlock = e.Source
        Dim i As Integer = tb.Tag
        Me.KeepAlive = True
        ' JobNoID stays in the table even though its mapping is hidden, so it can be read here.
        Dim pg As New ProdItemOrderPage(0, m_dtRecords.Rows(i).Item("JobNoID"))
        Me.NavigationService.Navigate(pg)
        tb.Foreground = Brushes.DarkRed

    End Sub

    Private Sub TextBlockforHyperLink_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim s As TextBlock = e.Source
        s.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub TextBlockforHyperLink_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim st As TextBlock = e.Source
        st.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Fetches the first table of the period detail for the item and interval over a new channel,
    ''' closed on success and aborted on failure. If present, JobNoID is marked hidden. Errors are
    ''' logged here, and the method returns an empty string in every case.
    ''' </summary>
    Private Function getItemOrderVarCostsDB(fromDate As Date, tillDate As Date, itemno As String) As String

        Dim strCurrencySymbol As String = My.Settings.CurrencySymbol
        Try
            Me.Cursor = Cursors.Wait
            Dim glDataRange As New glData
            glDataRange.fromDate = fromDate
            glDataRange.tillDate = tillDate

            Dim cf As IOperations = ChannelFactoryOp.CreateChannel
            Try
                m_dtRecords = cf.rptloadPeriodBuildVarCostCodeDetail(0, itemno, glDataRange, My.Settings.UserID, m_UserS).Tables(0)
                CType(cf, Channels.IChannel).Close()
            Catch
                CType(cf, Channels.IChannel).Abort()
                Throw
            End Try

            If m_dtRecords.Columns.Contains("JobNoID") Then
                m_dtRecords.Columns("JobNoID").ColumnMapping = MappingType.Hidden
            End If

            Me.Cursor = Cursors.Arrow

        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(UnableToLoad(Title, "List"), ex, False)
        End Try
        Return ""
    End Function

#End Region

    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        ' Saves the recent searches and settings before the navigation handler is removed.
        saveIndexes()

        'REF 2018061101
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating

    End Sub

    ''' <summary>
    ''' Saves the recent-search list, overwriting the page's file, and then the code index and month
    ''' mode to the registry. Errors in either part are ignored, so one failing does not stop the
    ''' other.
    ''' </summary>
    Private Sub saveIndexes()
        Try
            If cmbSearchIndex.Items.Count > 0 Then

                Dim objWriter As New System.IO.StreamWriter(LocalUserProgramData() & "\" & Me.Name & "_index99.txt", False)
                Dim str As String = String.Empty
                Dim count As Integer
                For Each str In cmbSearchIndex.Items
                    objWriter.WriteLine(str)
                    count += 1
                    ' At most 12 recent searches are kept on disk.
                    If count = 12 Then Exit For
                Next
                objWriter.Close()
            End If
        Catch ex As Exception

        End Try

        Try
            Dim reg As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not (reg Is Nothing) Then

                ' Values are stored as strings, such as "2" and "True", and Page_Loaded converts
                ' them back.
                reg.SetValue("code", cmbCodes.SelectedIndex.ToString)
                reg.SetValue("month", chkMonthInterval.IsChecked.ToString)
                reg.Close()


            Else
                ' When the page's key is missing, it is created under the current user's Software
                ' key and the same two values are written.
                Dim reg1 As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim reg2 As RegistryKey = reg1.CreateSubKey("Beltevex")
                Dim reg3 As RegistryKey = reg2.CreateSubKey(Me.Name)

                reg3.SetValue("code", cmbCodes.SelectedIndex.ToString)
                reg3.SetValue("month", chkMonthInterval.IsChecked.ToString)
                reg3.Close()
                reg2.Close()
                reg1.Close()

            End If
        Catch ex As Exception

        End Try


    End Sub

End Class
