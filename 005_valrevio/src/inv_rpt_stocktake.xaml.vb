' Shows stock report rows from a remote service in a paged, hand-built WPF grid. In list mode the
' grid is read-only. In stock-take mode each row's Stock cell can be edited and written back to
' the server. Two combo boxes pick the report kind and a second-level key, and the choice is kept
' per user in the registry between visits. The flag lf stops selection handlers from reloading
' while code sets the combos itself. A row whose Stock was edited but not saved is left in the
' Modified state, and the code uses that state to ask before paging, sorting, filtering or
' navigating away.
Option Compare Text

Imports gartara.ReportEnums
Imports mireto
Imports gartara.DocumentEnums
Imports System.ServiceModel
Imports pelrirex
Imports Microsoft.Win32
Imports gartara
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Navigation


Partial Public Class StockTakePage


    ''' <summary>
    ''' Holds the table from the last report load or sort. The grid is built from it, and row edits
    ''' are written back into it.
    ''' </summary>
    Dim dtRecords As New DataTable
    Dim lp As Integer
    Dim pc As Integer
    ''' <summary>
    ''' Reload gate for the combo SelectionChanged handlers: while it is 0 they do nothing, so code
    ''' can set SelectedIndex without starting a server load.
    ''' </summary>
    Dim lf As Integer


    ''' <summary>
    ''' True for stock-take mode, with editable Stock cells, update buttons and the unsaved-change
    ''' prompts; False for the read-only stock list. It is also part of the registry key name, so
    ''' each mode keeps its own saved filters.
    ''' </summary>
    Dim m_updateMode As Boolean = True
    ''' <summary>
    ''' Zero-based index into dtRecords of the first row on the current page; paging handlers move
    ''' it by rowspan.
    ''' </summary>
    Dim pagerowstartcount As Integer
    Dim pagerowendcount As Integer
    ''' <summary>
    ''' Data rows per page; page numbers are derived from it, e.g. 40 rows at 15 per page make
    ''' ceil(40/15) = 3 pages.
    ''' </summary>
    Dim rowspan As Integer = 15

    Dim m_StockTakeRecordID As Integer
    Dim m_StockTakeName As String

    Dim m_navigationService As NavigationService

    ''' <summary>
    ''' Takes the mode and, for stock-take mode, the stock-take record ID and name. Saves go to that
    ''' ID, and it is passed on to the item-location pages.
    ''' </summary>
    Sub New(updateMode As Boolean, StockTakeRecordID As Integer, StockTakeName As String)

        InitializeComponent()

        m_updateMode = updateMode
        m_StockTakeRecordID = StockTakeRecordID
        m_StockTakeName = StockTakeName

    End Sub

    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Opens the gate first, so that a page revisited with KeepAlive set comes back without a
        ' reload and its combo handlers still work.
        lf = 1


        statBarSettings()


        ' A kept-alive page still has its grid and filters from before, so the full rebuild runs
        ' only for a fresh page or after KeepAlive was cleared.
        If KeepAlive = False Then

            lf = 0

            Dim lastfilter2 As Integer = -1

            ' Restores the last main and second filter indices saved by Page_UnLoaded under a key
            ' made of the page name and mode; with no key, the defaults from the markup stay.
            Dim regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & "_" & m_updateMode.ToString, True)

            If Not regKey Is Nothing Then
                ' lf is 0 here, so setting the index does not start a load through
                ' cmbMainFilter_SelectionChanged.
                cmbMainFilter.SelectedIndex = Convert.ToInt32(regKey.GetValue("main", 0))

                lastfilter2 = Convert.ToInt32(regKey.GetValue("filter2", 0))
                regKey.Close()

            End If

            If m_updateMode Then
                sep3.Visibility = Windows.Visibility.Visible

                txtStockTakeName1.Visibility = Windows.Visibility.Visible
                lblStockTakeName.Visibility = Windows.Visibility.Visible

                txtStockTakeName1.Text = m_StockTakeName & " (" & m_StockTakeRecordID.ToString & ")"
                txtStockTakeName1.IsReadOnly = True

            Else

                sep3.Visibility = Windows.Visibility.Collapsed

                txtStockTakeName1.Visibility = Windows.Visibility.Collapsed
                lblStockTakeName.Visibility = Windows.Visibility.Collapsed

            End If
            ' Fills cmbFilter for the restored main filter. loadFilter ends by setting lf to 1, so
            ' the gate is closed again on the next line before the saved second index is applied.
            loadFilter()


            lf = 0

            ' The saved index can be -1, or past the end if the lookup list shrank; both leave
            ' SelectedIndex below 0, and the next check falls back to the first entry.
            cmbFilter.SelectedIndex = lastfilter2


            If cmbFilter.Items.Count > 0 And cmbFilter.SelectedIndex < 0 Then
                cmbFilter.SelectedIndex = 0
            End If


            ' Reopens the gate and loads once, explicitly, after both combos are set, so the
            ' report is fetched a single time for the restored pair.
            lf = 1
            loadPage()

            Reset()


            ' Only stock-take mode watches navigation, to warn about unsaved Stock edits. The
            ' service is kept in a field so Page_UnLoaded can detach the same handler.
            If m_updateMode Then
                m_navigationService = Me.NavigationService
                AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
            End If

        End If


        ' Clears the flag set by the in-page links, so a later navigation that they did not start
        ' gets the unsaved-changes check again.
        m_PageTempNav = False


    End Sub
    ''' <summary>
    ''' Sets the mode-dependent page title and which option checkboxes appear; both modes use 15
    ''' rows per page.
    ''' </summary>
    Private Sub statBarSettings()

        If m_updateMode Then

            rowspan = 15

            chkShowValues.Visibility = Windows.Visibility.Collapsed

            Me.Title = "Inventory Stock Take"

            Me.WindowTitle = "Inventory Stock Take"

            chkShowCount.Visibility = Windows.Visibility.Collapsed

        Else
            rowspan = 15

            chkShowValues.Visibility = Windows.Visibility.Visible

            Me.Title = "Inventory Stock List"

            Me.WindowTitle = "Inventory Stock List"

        End If
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    ''' <summary>
    ''' Opens the inventory section of the manual in its own window, titled after this page.
    ''' </summary>
    Private Sub getHelpFile()
        Dim hw As New ManualWindow(UserManual.InventoryIndex, WindowTitle)
        hw.WindowStartupLocation = WindowStartupLocation.CenterScreen
        hw.Show()
    End Sub
    ''' <summary>
    ''' Goes back through the journal when it can; otherwise, for example when this page was opened
    ''' first, it goes to the dashboard.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
            Exit Sub
        End If

        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        Dim p As New DashboardPage
        nav.Navigate(p)

    End Sub


    ''' <summary>
    ''' Exports the loaded table as it is, hidden columns included, because no column mapping is
    ''' changed here.
    ''' </summary>
    Private Sub btnExcelDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim pd As New ExcelPrintData
        pd.CopyToExcel(dtRecords, "")

    End Sub
    ''' <summary>
    ''' Prints a copy so that hiding UnitValue for the printout does not change the on-screen table.
    ''' The header lines show the chosen filters and the row count, with a stock-only note added
    ''' when that box is ticked.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim pg As New PrintGrids

        pg.SourceTable = dtRecords.Copy
        pg.SourceTable.Columns("UnitValue").ColumnMapping = MappingType.Hidden

        Dim chkstock As String = ""
        If chkShowCount.IsChecked Then chkstock = "  -  Stock Only"

        pg.PrintDatatable(Me.Title, "List By: " & cmbMainFilter.Text, _
                            "2nd filter: " & cmbFilter.Text, _
                            Strings1.RecordsFound(dtRecords.Rows.Count) & chkstock, True, True, 1, 4)

    End Sub

    ''' <summary>
    ''' Cancels any navigation the user turns down at the unsaved-changes prompt. Links inside this
    ''' page set m_PageTempNav, so they skip the prompt and this page is kept alive.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)

        If m_updateMode AndAlso m_PageTempNav = False Then
            If HasUpdatedRow() = MessageBoxResult.Cancel Then
                e.Cancel = True
            End If

        End If


    End Sub

    ''' <summary>
    ''' Scans rows in order and, at the first Modified row, returns the OK/Cancel answer from the
    ''' prompt. With no modified rows, or an empty table, it returns OK without asking. Callers go
    ''' on only when the answer is not Cancel.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult

        If dtRecords.Rows.Count > 0 Then
            Dim i As Integer = 0
            For i = 0 To dtRecords.Rows.Count - 1
                If dtRecords.Rows(i).RowState = DataRowState.Modified Then
                    Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl, Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
                End If
            Next
        End If

        Return MessageBoxResult.OK
    End Function

    Private Sub btnRefresh_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If m_updateMode Then
            If HasUpdatedRow() = MessageBoxResult.Cancel Then Exit Sub
        End If
        ' Clears KeepAlive so that leaving the page later and coming back rebuilds it, not a stale
        ' view.
        KeepAlive = False
        loadPage()
    End Sub
    Private Sub MouseUp_HyperLinkStockTakeReport(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        ' Marks this as in-page navigation and keeps the page alive, so the Navigating check is
        ' skipped and Page_Loaded skips the reload on return.
        m_PageTempNav = True
        KeepAlive = True

        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        Dim p As New StockTakeReportPage(m_StockTakeRecordID)
        nav.Navigate(p)

        ' Colours the label as a visited link.
        lblStockTakeName.Foreground = Brushes.DarkRed
    End Sub
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Clipboard.SetDataObject(TableToString(dtRecords, True), True)
    End Sub
    ''' <summary>
    ''' Binds cmbFilter to a copy of the shared plant index, so that adding the all-warehouses row
    ''' does not change the shared table. For a type other than warehouse or supplier, the list is
    ''' bound to an empty table.
    ''' </summary>
    Private Function getPlantIndex(typeID As Integer) As Boolean
        Try

            Dim dt As New DataTable

            If typeID = PlantTypes.Warehouse Then
                dt = WarehouseIndex(PlantTypes.Warehouse).Copy
                ' Add all warehouses option to warehouse list
                Dim row As DataRow = dt.NewRow
                row("Name") = "*All Warehouses*"
                ' PlantID 0 is also the key LoadFilteredReport sends when nothing is selected, so
                ' both cases pass the same key to the service.
                row("PlantID") = 0
                dt.Rows.Add(row)

            ElseIf typeID = PlantTypes.Supplier Then
                dt = WarehouseIndex(PlantTypes.Supplier).Copy
            End If

            ' Detaches the old source before the paths change, so the old rows are not re-read
            ' under the new member paths.
            cmbFilter.ItemsSource = Nothing
            cmbFilter.SelectedValuePath = "PlantID"
            cmbFilter.DisplayMemberPath = "Name"
            cmbFilter.ItemsSource = dt.DefaultView


        Catch ex As Exception
            ' Load errors are logged and reported as False; the combo keeps the empty source set
            ' before the failure, or the old one if the failure came first.
            Dim msg As String = Me.Title & " , Error - unable to load warehouse index "
            ErrorLog.WriteMsg(msg, ex, False)

            Return False
        End Try

        Return True

    End Function
    Private Sub lblCurrentPage_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Windows.Input.Key.Return Or e.Key = Windows.Input.Key.Return Or e.Key = Windows.Input.Key.Return Then
            If m_updateMode Then
                If HasUpdatedRow() = MessageBoxResult.Cancel Then Exit Sub

            End If


            ' A non-number leaves the page unchanged. Page numbers past the end are clamped to the
            ' last page, e.g. 40 rows with 5 typed give ceil(40/15) = 3, then start row (3-1)*15 =
            ' 30.
            If isWholeNumber.valid(lblCurrentPage.Text) = False Then Exit Sub

            If dtRecords.Rows.Count = 0 Then Exit Sub

            Dim p As Integer = CInt(lblCurrentPage.Text)

            If p > Math.Ceiling(1.0 * dtRecords.Rows.Count / rowspan) Then _
                p = CInt(Math.Ceiling(1.0 * dtRecords.Rows.Count / rowspan))
            p -= 1
            pagerowstartcount = rowspan * p

            setContent()
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Jumps to the last page. With 40 rows, ceil(40/15) = 3, so the start row is 2*15 = 30. With
    ''' no rows the start becomes -15, and setBody then draws no rows.
    ''' </summary>
    Private Sub MouseUp_NavEndPage(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If m_updateMode Then
            If HasUpdatedRow() = MessageBoxResult.Cancel Then Exit Sub

        End If

        Dim p As Integer = CInt(Math.Ceiling(1.0 * dtRecords.Rows.Count / rowspan).ToString)
        p -= 1
        pagerowstartcount = rowspan * p
        setContent()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Rebuilds the grid for the current page: it hides key columns, defines one grid column per
    ''' table column, then writes headers, a rule under them and the body rows.
    ''' </summary>
    Private Sub setContent()


        ' LocationID and LotID are only used as keys, for saving and for the Lot link, so they are
        ' hidden from the grid but stay in the table.
        If dtRecords.Columns.Contains("LocationID") Then

            dtRecords.Columns("LocationID").ColumnMapping = MappingType.Hidden

        End If

        If dtRecords.Columns.Contains("LotID") Then

            dtRecords.Columns("LotID").ColumnMapping = MappingType.Hidden

        End If


        ' Shared helper that resets dg1 for the page and sets the end row and the page/row-count
        ' controls from the start row and the total; setBody relies on pagerowendcount being set
        ' here.
        setUpContentGrid(dg1, rowspan, pagerowstartcount, pagerowendcount, dtRecords.Rows.Count, Me.txtRowCount, Me.lblCurrentPage, Me.lblPageCount, Me.hypNext, Me.hypPrevious)

        Dim columnoffset As Integer = 1
        Dim colspan As Integer = 0


        Dim i As Integer

        Dim cols As Integer

        ' Hiding UnitValue changes the column mapping on the loaded table itself.
        ' chkShowValues_Click therefore reloads, to get a fresh table before the column can show
        ' again.
        If Me.chkShowValues.IsChecked = False AndAlso dtRecords.Columns.Contains("UnitValue") Then
            dtRecords.Columns("UnitValue").ColumnMapping = MappingType.Hidden
        End If

        ' A grid column is defined for every table column, hidden ones too, so the grid column
        ' index always equals the DataTable column index; hidden columns just stay empty at Auto
        ' width.
        For i = 0 To dtRecords.Columns.Count - columnoffset ' define grid column widths.

            colspan += 1
            Dim col As New ColumnDefinition

            If dtRecords.Columns(i).ColumnName = "ItemNumber" Then
                col.Width = New System.Windows.GridLength(1, GridUnitType.Auto)
                col.MinWidth = 110

                dg1.ColumnDefinitions.Add(col)

            ElseIf dtRecords.Columns(i).ColumnName = "Description" Then
                col.Width = New System.Windows.GridLength(3, GridUnitType.Star)

                dg1.ColumnDefinitions.Add(col)

            ElseIf dtRecords.Columns(i).ColumnName = "Warehouse" Then
                col.Width = New System.Windows.GridLength(1, GridUnitType.Star)

                dg1.ColumnDefinitions.Add(col)

            ElseIf dtRecords.Columns(i).ColumnName = "Location" Then
                col.Width = New System.Windows.GridLength(1, GridUnitType.Auto)
                col.MinWidth = 110

                dg1.ColumnDefinitions.Add(col)

            ElseIf dtRecords.Columns(i).ColumnName = "Stock" Then
                col.Width = New System.Windows.GridLength(1, GridUnitType.Auto)
                col.MinWidth = 95

                dg1.ColumnDefinitions.Add(col)
            Else

                col.Width = New System.Windows.GridLength(1, GridUnitType.Auto)

                dg1.ColumnDefinitions.Add(col)
            End If

        Next

        ' The update button column comes after the last data column. colspan counts it too, so the
        ' heading rule and the row backgrounds span it.
        If m_updateMode Then

            Dim colUpdate As New ColumnDefinition

            colUpdate.Width = New System.Windows.GridLength(1, GridUnitType.Auto)
            colUpdate.MinWidth = 65

            dg1.ColumnDefinitions.Add(colUpdate)

            colspan += 1
        End If


        ' put column headings in.


        For cols = 0 To dtRecords.Columns.Count - columnoffset
            ' Headers go in row 0 at the column's own index; each one gets a sort menu keyed by
            ' that index.
            If dtRecords.Columns(cols).ColumnMapping <> MappingType.Hidden Then

                If dtRecords.Columns(cols).ColumnName.ToString = "Stock" Then

                    dg1.Children.Add(getColHeaderTextblock(0, cols, setMiddleSpace(dtRecords.Columns(cols).ColumnName.ToString), True, setMiddleSpace(dtRecords.Columns(cols).ColumnName.ToLower), True))
                Else
                    dg1.Children.Add(getColHeaderTextblock(0, cols, setMiddleSpace(dtRecords.Columns(cols).ColumnName.ToString), True, setMiddleSpace(dtRecords.Columns(cols).ColumnName.ToLower)))
                End If

            End If

        Next

        ' Gives the heading rule a width to span even when the table has no columns.
        If colspan = 0 Then colspan = 8

        ' add line under heading
        Dim rc As New Shapes.Rectangle

        rc.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch
        rc.Stroke = Brushes.DarkGray
        rc.StrokeThickness = 2

        ' Row 1 holds the rule, so data rows begin at grid row 2.
        Grid.SetRow(rc, 1)
        Grid.SetColumn(rc, 0)
        Grid.SetColumnSpan(rc, colspan)
        dg1.Children.Add(rc)


        setBody(columnoffset, colspan)

    End Sub


    ''' <summary>
    ''' Writes data rows pagerowstartcount up to pagerowendcount - 1, as grid rows 2 onward. It
    ''' returns with no rows when the start is negative or equals the end.
    ''' </summary>
    Private Sub setBody(ByVal columnoffset As Integer, ByVal colspan As Integer)

        If pagerowstartcount < 0 Then Exit Sub


        If pagerowstartcount = pagerowendcount Then
            Exit Sub
        End If
        Dim rowHeight As Integer = 2
        Dim counter As Integer = 0

        For counter = pagerowstartcount To pagerowendcount - 1

            ' fix alternative row colors
            If rowHeight Mod 2 = 0 Then
                dg1.Children.Add(RGrid.StackPanel(rowHeight, 0, colspan))
            Else
                dg1.Children.Add(RGrid.Border(rowHeight, 0, colspan))
            End If


            Dim i As Integer
            i = 0
            ' Each cell element is tagged with the absolute row index counter, not its place on
            ' the page, so handlers can find the row in dtRecords directly.
            For i = 0 To dtRecords.Columns.Count - columnoffset
                If dtRecords.Columns(i).ColumnMapping <> MappingType.Hidden Then
                    If dtRecords.Columns(i).ColumnName = "ItemNumber" Then
                        dg1.Children.Add(getTextblockItemNoHyperLink(rowHeight, i, dtRecords.Rows(counter)("ItemNumber"), counter))
                    ElseIf m_updateMode = True And dtRecords.Columns(i).ColumnName = "Location" Then

                        dg1.Children.Add(getTextblockItemLocationsHyperLink(rowHeight, i, dtRecords.Rows(counter)("Location"), dtRecords.Rows(counter)("ItemNumber")))

                    ElseIf m_updateMode = True And dtRecords.Columns(i).ColumnName = "Stock" Then

                        ' Stock is shown with no decimals and thousands separators, e.g. 1234.0
                        ' becomes "1,234" under an English culture. Text edits are then parsed
                        ' back as whole numbers.
                        dg1.Children.Add(getContentTextbox(rowHeight, i, Convert.ToDecimal(dtRecords.Rows(counter).Item(i)).ToString("N0"), counter, Windows.HorizontalAlignment.Stretch))

                    ElseIf m_updateMode = False And dtRecords.Columns(i).ColumnName = "Stock" Then

                        dg1.Children.Add(ContentTextblock(rowHeight, i, Convert.ToDecimal(dtRecords.Rows(counter).Item(i)).ToString("N0"), Windows.HorizontalAlignment.Center, Brushes.Gray))


                    ElseIf dtRecords.Columns(i).ColumnName = "UnitValue" Then
                        dg1.Children.Add(ContentTextblock(rowHeight, i, My.Settings.CurrencySymbol() & Convert.ToDecimal(dtRecords.Rows(counter).Item(i)).ToString("N2"), Windows.HorizontalAlignment.Right, True))

                    ElseIf dtRecords.Columns(i).ColumnName = "LotNo" Then

                        dg1.Children.Add(getTextblockLotNoNoHyperLink(rowHeight, i, dtRecords.Rows(counter)("LotNo"), counter))

                    ElseIf dtRecords.Columns(i).ColumnName = "LastUpdated" Then
                        ' LastUpdated is read as text and shown as a short date; in update mode it
                        ' must sit directly after Stock, because the save handlers find its
                        ' TextBlock by child position.
                        dg1.Children.Add(getTextblockLastUpdatedLink(rowHeight, i, Date.Parse(CStr(dtRecords.Rows(counter).Item(i))).ToShortDateString, counter))

                    Else
                        dg1.Children.Add(ContentTextblock(rowHeight, i, dtRecords.Rows(counter).Item(i).ToString, Windows.HorizontalAlignment.Left, True))

                    End If
                End If

            Next

            ' Once the column loop ends, i equals Columns.Count, which is the index of the extra
            ' update column, so the button lands there.
            If m_updateMode Then dg1.Children.Add(getUpdateBtn(rowHeight, i, counter))
            rowHeight += 1

        Next

    End Sub
    ''' <summary>
    ''' Builds the editable Stock cell. Its Tag holds the dtRecords row index used by the edit and
    ''' save handlers, and undo is off so the box only keeps its current text.
    ''' </summary>
    Private Function getContentTextbox(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer, ByVal HorizontalAlignment As Windows.HorizontalAlignment) As TextBox
        Dim tb As New TextBox

        tb.IsUndoEnabled = False

        tb.Text = Text
        tb.Tag = linkrow

        tb.ToolTip = Strings1.ToolTipPressEnterToUpdate
        tb.Foreground = Brushes.DarkBlue

        tb.Background = Brushes.Transparent

        tb.HorizontalContentAlignment = Windows.HorizontalAlignment.Stretch

        AddHandler tb.MouseEnter, AddressOf RGrid.TextBoxEditMode_MouseEnter
        AddHandler tb.MouseLeave, AddressOf TextBoxEditMode_MouseLeave
        AddHandler tb.KeyDown, AddressOf TextBoxEditMode_KeyDown

        tb.Margin = New Thickness(5, 0, 10, 0)

        tb.TextWrapping = TextWrapping.NoWrap

        tb.BorderBrush = Brushes.LightBlue
        tb.BorderThickness = New System.Windows.Thickness(0)
        tb.HorizontalAlignment = HorizontalAlignment
        tb.HorizontalContentAlignment = Windows.HorizontalAlignment.Center
        tb.VerticalContentAlignment = Windows.VerticalAlignment.Center
        tb.VerticalAlignment = Windows.VerticalAlignment.Stretch

        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)
        Return tb
    End Function
    ''' <summary>
    ''' When the pointer leaves, the edit is checked and staged. A valid number that differs from
    ''' the table writes Stock into the row, which marks it Modified and so arms the unsaved-changes
    ''' prompts. An invalid entry only turns the box yellow.
    ''' </summary>
    Private Sub TextBoxEditMode_MouseLeave(sender As Object, e As MouseEventArgs)

        Dim tb As TextBox = CType(e.Source, TextBox)

        Dim idValue As Integer

        If isWholeNumber.TryParsePlusZero(tb.Text, idValue) = False Then
            tb.Background = Brushes.Yellow
            tb.ToolTip = "invalid number"
            e.Handled = True
            Exit Sub
        End If

        Dim linkrow As Integer = Convert.ToInt32(tb.Tag)

        If idValue <> dtRecords.Rows(linkrow).Item("Stock") Then
            dtRecords.Rows(linkrow).Item("Stock") = idValue
            tb.Background = Brushes.LightGreen
            tb.ToolTip = Strings1.StatusPreview
        Else
            ' With no change, the text is reformatted from the table, so for example "1234" goes
            ' back to "1,234".
            tb.Text = Convert.ToDecimal(dtRecords.Rows(linkrow).Item("Stock")).ToString("N0")
        End If
        tb.BorderThickness = New System.Windows.Thickness(0)
    End Sub
    ''' <summary>
    ''' Enter saves the typed value straight to the server, without needing a mouse-leave first.
    ''' </summary>
    Private Sub TextBoxEditMode_KeyDown(sender As Object, e As KeyEventArgs)

        Dim tb As TextBox = CType(e.Source, TextBox)

        ' Check for enter key
        If e.Key = Key.Enter OrElse e.Key = Key.Return OrElse e.Key = Key.Return Then
            Dim cellvalueasnumber As Integer

            ' The entry must be a whole number, zero included.

            If isWholeNumber.TryParsePlusZero(tb.Text, cellvalueasnumber) = True Then
                Dim savedOK As Boolean
                Dim linkrow As Integer = Convert.ToInt32(tb.Tag)
                ' SaveUpdates returns a count; in the Boolean it converts so that 0, including the
                ' 0 it returns on failure, counts as not saved.
                savedOK = SaveUpdates(dtRecords.Rows(linkrow).Item("LocationID"), cellvalueasnumber)

                If savedOK Then

                    dtRecords.Rows(linkrow).Item("LastUpdated") = Now
                    dtRecords.Rows(linkrow).Item("Stock") = cellvalueasnumber
                    tb.Background = Brushes.Transparent
                    tb.ToolTip = Strings1.RecordUpdated
                    ' Depends on the LastUpdated TextBlock being the next child after this box, as
                    ' setBody adds cells left to right.
                    Dim tbx As TextBlock = DirectCast(dg1.Children(dg1.Children.IndexOf(tb) + 1), TextBlock)
                    tbx.Text = Now
                    ' Accepting the row after a save clears its Modified state, so HasUpdatedRow
                    ' stops prompting for it.
                    dtRecords.Rows(linkrow).AcceptChanges()


                Else
                    tb.Background = Brushes.Yellow
                    tb.ToolTip = StringsE.TrnFailedAtServer
                End If

            Else
                tb.Background = Brushes.Yellow
                tb.ToolTip = "Value must be a number"
            End If
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Builds the Item Number link. Its Tag is the row index, and its target depends on the mode.
    ''' </summary>
    Private Function getTextblockItemNoHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBlock
        Dim tb As New TextBlock

        tb.ToolTip = "View item details"
        tb.Tag = linkrow
        tb.Foreground = Brushes.Black

        AddHandler tb.MouseLeftButtonUp, AddressOf HyperLinkforItemNo_MouseUp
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

    ''' <summary>
    ''' Builds the Last Updated link to the item's transactions; the row index in Tag is used to
    ''' find the item number.
    ''' </summary>
    Private Function getTextblockLastUpdatedLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBlock
        Dim tb As New TextBlock

        tb.ToolTip = "View item transactions"
        tb.Tag = linkrow
        tb.Foreground = Brushes.Gray

        AddHandler tb.MouseLeftButtonUp, AddressOf HyperLinkforItemNoTransactions_MouseUp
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
    ''' <summary>
    ''' Builds the Lot No link; the click reads the hidden LotID of the tagged row.
    ''' </summary>
    Private Function getTextblockLotNoNoHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBlock
        Dim tb As New TextBlock

        tb.ToolTip = "View Lot No details"
        tb.Tag = linkrow
        tb.Foreground = Brushes.Blue

        AddHandler tb.MouseLeftButtonUp, AddressOf HyperLinkforLotNo_MouseUp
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
    ''' <summary>
    ''' Unlike the other links, the Tag here is the item number itself, not a row index.
    ''' </summary>
    Private Function getTextblockItemLocationsHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal ItemNumber As String) As TextBlock
        Dim tb As New TextBlock

        tb.ToolTip = "View item location details"
        tb.Tag = ItemNumber
        tb.Foreground = Brushes.Black

        AddHandler tb.MouseLeftButtonUp, AddressOf ItemLocationsHyperLinko_MouseUp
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

    ''' <summary>
    ''' The Lot No click uses the same in-page navigation pattern as the other links: skip the
    ''' prompt, keep the page alive, colour the link as visited.
    ''' </summary>
    Private Sub HyperLinkforLotNo_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        m_PageTempNav = True

        Dim tbx As TextBlock = DirectCast(e.Source, TextBlock)
        Dim linkrow As Integer = CInt(tbx.Tag)

        KeepAlive = True

        Dim p As New LotRecordPage(dtRecords.Rows(linkrow)("LotID"))
        NavigationService.Navigate(p)

        tbx.Foreground = Brushes.DarkRed

    End Sub

    Private Sub HyperLinkforItemNo_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        m_PageTempNav = True

        Dim tb As TextBlock = DirectCast(e.Source, TextBlock)
        Dim linkrow As Integer = CInt(tb.Tag)

        KeepAlive = True

        ' List mode opens item details. Stock-take mode opens the item's locations for the same
        ' stock take.
        If m_updateMode = False Then
            Dim p As New ItemDetailsPage(dtRecords.Rows(linkrow)("ItemNumber"))
            NavigationService.Navigate(p)
        Else
            Dim p As New ItemLocationsPage(dtRecords.Rows(linkrow)("ItemNumber"), m_StockTakeRecordID, m_StockTakeName)
            NavigationService.Navigate(p)
        End If
        tb.Foreground = Brushes.DarkRed
    End Sub
    Private Sub HyperLinkforItemNoTransactions_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        m_PageTempNav = True

        Dim tbx As TextBlock = DirectCast(e.Source, TextBlock)
        Dim linkrow As Integer = CInt(tbx.Tag)

        KeepAlive = True

        Dim p As New ReportComboPage(RptCombo3.transactions_by_Item, dtRecords.Rows(linkrow)("ItemNumber"))
        NavigationService.Navigate(p)

        tbx.Foreground = Brushes.DarkRed
    End Sub
    Private Sub ItemLocationsHyperLinko_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        m_PageTempNav = True

        Dim tb As TextBlock = DirectCast(e.Source, TextBlock)

        KeepAlive = True

        Dim p As New ItemLocationsPage(CStr(tb.Tag), m_StockTakeRecordID, m_StockTakeName)
        NavigationService.Navigate(p)

        tb.Foreground = Brushes.DarkRed

    End Sub

    ''' <summary>
    ''' Underlines a link while the pointer is over it; the matching MouseLeave removes it.
    ''' </summary>
    Private Sub TextBlockforHyperLink_MouseEnter(sender As Object, e As MouseEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = TextDecorations.Underline

    End Sub
    Private Sub TextBlockforHyperLink_MouseLeave(sender As Object, e As MouseEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = Nothing

    End Sub

    ''' <summary>
    ''' Builds a column header with an Ascending/Descending context menu. Each item's Tag is the
    ''' column index, which the sort handlers pass on. alignCentre overrides alignleft.
    ''' </summary>
    Private Function getColHeaderTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal alignleft As Boolean, ByVal Tooltip As String, Optional ByVal alignCentre As Boolean = False) As TextBlock
        Dim tb As New TextBlock


        tb.Margin = New Thickness(5, 0, 10, 0)
        tb.Text = Text
        tb.ToolTip = Tooltip
        If alignleft = True Then
            tb.HorizontalAlignment = Windows.HorizontalAlignment.Left

        Else
            tb.HorizontalAlignment = Windows.HorizontalAlignment.Right

        End If

        If alignCentre Then
            tb.HorizontalAlignment = Windows.HorizontalAlignment.Center
        End If
        tb.VerticalAlignment = Windows.VerticalAlignment.Center
        tb.FontSize = 12
        tb.FontWeight = FontWeights.Normal


        Dim popupMenu As New ContextMenu

        ' Sort ascending
        Dim m_sortAscending As New MenuItem
        m_sortAscending.Tag = col
        m_sortAscending.Header = "Ascending"
        AddHandler m_sortAscending.Click, AddressOf ContextMenuSortAscending_Click

        ' Sort descending
        Dim m_SortDescending As New MenuItem
        m_SortDescending.Tag = col
        m_SortDescending.Header = "Descending"
        AddHandler m_SortDescending.Click, AddressOf ContextMenuSortDescending_Click


        popupMenu.Items.Add(m_sortAscending)
        popupMenu.Items.Add(m_SortDescending)

        tb.ContextMenu = popupMenu

        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)

        Return tb
    End Function
    ''' <summary>
    ''' Set by in-page link clicks so that the Navigating prompt and the handler removal in
    ''' Page_UnLoaded are skipped for that navigation; Page_Loaded clears it again.
    ''' </summary>
    Private m_PageTempNav As Boolean = False

    ''' <summary>
    ''' Asks about unsaved edits first, because the sort replaces dtRecords and any staged Stock
    ''' values would then only survive in the new copy.
    ''' </summary>
    Private Sub ContextMenuSortAscending_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        If m_updateMode Then
            If HasUpdatedRow() = MessageBoxResult.Cancel Then Exit Sub
        End If


        Dim mi As MenuItem = DirectCast(e.Source, MenuItem)
        ' Replaces the working table with a sorted copy and goes back to the first page.
        dtRecords = sorted(dtRecords, mi.Tag, True, Nothing).Copy
        pagerowstartcount = 0
        pagerowendcount = 0
        setContent()
    End Sub
    Private Sub ContextMenuSortDescending_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If m_updateMode Then
            If HasUpdatedRow() = MessageBoxResult.Cancel Then Exit Sub
        End If

        Dim mi As MenuItem = DirectCast(e.Source, MenuItem)
        dtRecords = sorted(dtRecords, mi.Tag, False, Nothing).Copy
        pagerowstartcount = 0
        pagerowendcount = 0
        setContent()
    End Sub

    ''' <summary>
    ''' Builds the row's refresh-image button. The click handler finds the Stock box and LastUpdated
    ''' text by their position before the button, not through this Tag.
    ''' </summary>
    Private Function getUpdateBtn(ByVal row As Integer, ByVal col As Integer, ByVal linkrow As Integer) As Button
        Dim btn As New Button

        btn.Style = Me.FindResource(ToolBar.ButtonStyleKey)
        btn.ToolTip = Strings1.ToolTipUpdateThisRecord

        Dim im As New Image

        Dim imageUri As String
        imageUri = "pack://application:,,,/pelrirex;component/images/Refresh.png"
        Dim ics As New ImageSourceConverter
        im.Source = TryCast(ics.ConvertFromString(imageUri), ImageSource)
        btn.Content = im
        btn.Tag = linkrow

        AddHandler btn.Click, AddressOf btnUpdate_Click
        btn.Margin = New Thickness(5, 0, 5, 0)
        btn.Padding = New Thickness(8, 0, 8, 0)
        btn.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        btn.VerticalAlignment = Windows.VerticalAlignment.Stretch

        Grid.SetRow(btn, row)
        Grid.SetColumn(btn, col)

        Return btn
    End Function

    Private Sub btnUpdate_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim btn As Button = DirectCast(e.Source, Button)
        Dim cellvalueasnumber As Integer
        ' Three children back from the button is the Stock box. This needs Stock, then
        ' LastUpdated, then exactly one more visible cell, before the button in that row.
        Dim tbx As TextBox = DirectCast(dg1.Children(dg1.Children.IndexOf(btn) - 3), TextBox)
        ' The entry must be a whole number, zero included.

        If isWholeNumber.TryParsePlusZero(tbx.Text, cellvalueasnumber) = True Then
            Dim savedOK As Boolean
            Dim linkrow As Integer = Convert.ToInt32(tbx.Tag)
            ' Saves the same way as Enter in the Stock box; the row index comes from the box's
            ' Tag.
            savedOK = SaveUpdates(dtRecords.Rows(linkrow).Item("LocationID"), cellvalueasnumber)


            If savedOK Then

                dtRecords.Rows(linkrow).Item("LastUpdated") = Now
                dtRecords.Rows(linkrow).Item("Stock") = cellvalueasnumber
                tbx.Background = Brushes.Transparent
                tbx.ToolTip = Strings1.RecordUpdated
                Dim tb As TextBlock = DirectCast(dg1.Children(dg1.Children.IndexOf(btn) - 2), TextBlock)
                tb.Text = Now
                dtRecords.Rows(linkrow).AcceptChanges()
                ' Puts focus back in the box so the user can keep editing the same row.
                tbx.Focus()

            Else
                tbx.Background = Brushes.Yellow
                tbx.ToolTip = StringsE.TrnFailedAtServer
            End If

        Else
            tbx.Background = Brushes.Yellow
            tbx.ToolTip = "Value must be a number"
        End If

    End Sub
    ''' <summary>
    ''' The main and second filter indices from the last successful loadPage, used to restore the
    ''' combos when a change is cancelled.
    ''' </summary>
    Dim mainIndex As Integer
    Dim index2 As Integer

    ''' <summary>
    ''' A change in update mode first checks for unsaved rows. On Cancel it puts both combos back
    ''' with the gate closed, so the restore does not reload.
    ''' </summary>
    Private Sub cmbMainFilter_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If m_updateMode And lf <> 0 Then
            If HasUpdatedRow() = MessageBoxResult.Cancel Then
                lf = 0
                cmbMainFilter.SelectedIndex = mainIndex
                cmbFilter.SelectedIndex = index2
                lf = 1
                e.Handled = True
                Exit Sub
            End If

        End If

        If lf <> 0 Then
            ' A new main filter needs a new second list before the report can be loaded with its
            ' key.
            loadFilter()
            loadPage()

            e.Handled = True
        End If

    End Sub
    Private Sub cmbFilter_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If m_updateMode And lf <> 0 Then
            If HasUpdatedRow() = MessageBoxResult.Cancel Then
                lf = 0
                cmbMainFilter.SelectedIndex = mainIndex
                cmbFilter.SelectedIndex = index2
                lf = 1

                e.Handled = True
                Exit Sub
            End If

        End If

        If lf <> 0 Then
            loadPage()

        End If

    End Sub

    ''' <summary>
    ''' Starts at the first page and loads the report for main filter 0 to 8. Any other index loads
    ''' nothing and redraws the table already held, before the indices are recorded for later
    ''' restores.
    ''' </summary>
    Private Sub loadPage()
        pagerowstartcount = 0
        pagerowendcount = 0

        If cmbMainFilter.SelectedIndex = 0 Then
            LoadFilteredReport(StockReport.RPT_Stock_Levels_By_Category)
        ElseIf cmbMainFilter.SelectedIndex = 1 Then

            LoadFilteredReport(StockReport.RPT_Stock_Locations_By_Category)
        ElseIf cmbMainFilter.SelectedIndex = 2 Then

            LoadFilteredReport(StockReport.RPT_Stock_Locations_By_BOM)
        ElseIf cmbMainFilter.SelectedIndex = 3 Then

            LoadFilteredReport(StockReport.RPT_Stock_Locations_By_Plant)
        ElseIf cmbMainFilter.SelectedIndex = 4 Then
            LoadFilteredReport(StockReport.RPT_Stock_Locations_By_brand)
        ElseIf cmbMainFilter.SelectedIndex = 5 Then
            LoadFilteredReport(StockReport.RPT_Stock_Locations_By_Size)
        ElseIf cmbMainFilter.SelectedIndex = 6 Then
            LoadFilteredReport(StockReport.RPT_Stock_locations_By_Color)
        ElseIf cmbMainFilter.SelectedIndex = 7 Then
            LoadFilteredReport(StockReport.RPT_Stock_locations_By_Material)
        ElseIf cmbMainFilter.SelectedIndex = 8 Then
            LoadFilteredReport(StockReport.RPT_Stock_locations_By_LotNo)
        End If

        setContent()

        mainIndex = cmbMainFilter.SelectedIndex
        index2 = cmbFilter.SelectedIndex

    End Sub
    ''' <summary>
    ''' Binds cmbFilter to the lookup list for the chosen main filter, with the gate closed, so
    ''' setting the source and the first selection does not reload. It reopens the gate at the end.
    ''' </summary>
    Private Sub loadFilter()
        lf = 0


        If cmbMainFilter.SelectedIndex = 0 Then
            setFilter2Mode(True)
            getPlantIndex(PlantTypes.Warehouse)


        ElseIf cmbMainFilter.SelectedIndex = 1 Then
            setFilter2Mode(True)
            cmbFilter.SelectedValuePath = "CategoryID"
            cmbFilter.DisplayMemberPath = "Display"
            Dim dt As DataTable = ItemCategoryAsIndentedTreeStructure()
            cmbFilter.ItemsSource = dt.DefaultView

        ElseIf cmbMainFilter.SelectedIndex = 2 Then
            setFilter2Mode(True)
            cmbFilter.SelectedValuePath = "LevelsID"
            cmbFilter.DisplayMemberPath = "Levels"
            Dim dt As DataTable = InventoryBOMCodes()
            cmbFilter.ItemsSource = dt.DefaultView

        ElseIf cmbMainFilter.SelectedIndex = 3 Then
            setFilter2Mode(True)

            getPlantIndex(PlantTypes.Supplier)

        ElseIf cmbMainFilter.SelectedIndex = 4 Then
            setFilter2Mode(True)
            cmbFilter.SelectedValuePath = "CodeID"
            cmbFilter.DisplayMemberPath = "CodeName"
            Dim dt As DataTable = ItemBrandCodes()
            cmbFilter.ItemsSource = dt.DefaultView

        ElseIf cmbMainFilter.SelectedIndex = 5 Then
            setFilter2Mode(True)
            cmbFilter.SelectedValuePath = "CodeID"
            cmbFilter.DisplayMemberPath = "CodeName"
            Dim dt As DataTable = ItemSizeCodes()
            cmbFilter.ItemsSource = dt.DefaultView

        ElseIf cmbMainFilter.SelectedIndex = 6 Then
            setFilter2Mode(True)
            cmbFilter.SelectedValuePath = "CodeID"
            cmbFilter.DisplayMemberPath = "CodeName"
            Dim dt As DataTable = ItemColorCodes()
            cmbFilter.ItemsSource = dt.DefaultView

        ElseIf cmbMainFilter.SelectedIndex = 7 Then
            setFilter2Mode(True)
            cmbFilter.SelectedValuePath = "MaterialID"
            cmbFilter.DisplayMemberPath = "Material"
            Dim dt As DataTable = ItemMaterial()
            cmbFilter.ItemsSource = dt.DefaultView

        ElseIf cmbMainFilter.SelectedIndex = 8 Then
            setFilter2Mode(True)
            cmbFilter.SelectedValuePath = "KeyID"
            cmbFilter.DisplayMemberPath = "KeyNo"

            ' The Lot No report has no real second key, so a single-entry list with key 1 is built
            ' so the combo still has a selection.
            Dim dt As New DataTable
            dt.Columns.Add("KeyID", GetType(Integer))
            dt.Columns.Add("KeyNo", GetType(String))

            Dim row As DataRow = dt.NewRow
            row("KeyID") = 1
            row("KeyNo") = "Lot No Locations"
            dt.Rows.Add(row)
            dt.AcceptChanges()

            cmbFilter.ItemsSource = dt.DefaultView

        End If

        setFilterBackGround()
        lf = 1
    End Sub
    ''' <summary>
    ''' Marks an empty second list in yellow and words its tooltip from the main filter's label,
    ''' e.g. "no ... records found". It casts the main selection to ComboBoxItem, so the main
    ''' combo's items must be ComboBoxItems.
    ''' </summary>
    Private Sub setFilterBackGround()
        Dim item As ComboBoxItem = DirectCast(cmbMainFilter.SelectedItem, ComboBoxItem)
        If cmbFilter.Items.Count > 0 Then

            cmbFilter.Background = Brushes.White
            cmbFilter.ToolTip = "selected " & item.Content.ToString.ToLower

        Else
            cmbFilter.Background = Brushes.Yellow
            cmbFilter.ToolTip = "no " & item.Content.ToString.ToLower & " records found"

        End If

        ' Selects the first entry so that LoadFilteredReport has a key.
        If cmbFilter.Items.Count > 0 Then
            cmbFilter.SelectedIndex = 0
        End If
    End Sub


    ''' <summary>
    ''' Shows or collapses the second filter and resets its background; every branch of loadFilter
    ''' shows it.
    ''' </summary>
    Private Sub setFilter2Mode(ByVal combofilter As Boolean)

        cmbFilter.Background = Brushes.White

        If combofilter Then
            cmbFilter.Visibility = Windows.Visibility.Visible
        Else
            cmbFilter.Visibility = Windows.Visibility.Collapsed
        End If


    End Sub


    ''' <summary>
    ''' Reloads, and does not just redraw, so a UnitValue column hidden earlier comes back with the
    ''' fresh table.
    ''' </summary>
    Private Sub chkShowValues_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        loadPage()


    End Sub

    ''' <summary>
    ''' The stock-only flag is sent to the service, so a change needs a new server load.
    ''' </summary>
    Private Sub chkShowCount_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        loadPage()

    End Sub
    Private Sub chkPartslist_Click(sender As Object, e As System.Windows.RoutedEventArgs)


    End Sub

    Private Sub hypPrevious_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If m_updateMode Then
            If HasUpdatedRow() = MessageBoxResult.Cancel Then Exit Sub

        End If


        ' Moves back one page. pagerowstartcount can go negative here, and setBody draws no rows
        ' for a negative start.
        KeepAlive = False
        pagerowstartcount = pagerowstartcount - rowspan
        setContent()

    End Sub

    Private Sub hypNext_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        If m_updateMode Then
            If HasUpdatedRow() = MessageBoxResult.Cancel Then Exit Sub
        End If


        KeepAlive = False
        pagerowstartcount = pagerowstartcount + rowspan
        setContent()

    End Sub


    ''' <summary>
    ''' Fetches the report table for the chosen report kind and second-level key. The channel is
    ''' closed on success and aborted on failure. On failure the old table is cleared, so the grid
    ''' shows no rows; the error is logged and False returned.
    ''' </summary>
    Private Function LoadFilteredReport(ByVal rpt As StockReport) As Boolean
        Dim proxy As gartara.ICompany = Nothing
        Try

            ' With nothing selected in cmbFilter the key stays 0, the same PlantID as the
            ' all-warehouses entry.
            Dim keyid As Integer = 0
            ' Only load 2nd level filter if present
            If cmbFilter.SelectedValue IsNot Nothing Then

                'use (2nd level filter) selected value of combobox to filter database list

                keyid = CInt(cmbFilter.SelectedValue)
            End If


            Me.Cursor = Cursors.Wait


            proxy = ChannelFactoryC.CreateChannel()

            dtRecords = proxy.StockLocationsRpt("", rpt, keyid, CBool(chkShowCount.IsChecked), My.Settings.UserID, m_UserS)
            CType(proxy, ICommunicationObject).Close()

            Me.Cursor = Cursors.Arrow

            Return True

        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            If proxy IsNot Nothing Then CType(proxy, ICommunicationObject).Abort()
            dtRecords.Clear()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
            Return False
        End Try

    End Function
    Private Sub btnSaveAll_Click(sender As Object, e As System.Windows.RoutedEventArgs)

    End Sub
    ''' <summary>
    ''' Overwrites the counted stock for one item location in the current stock take. It returns the
    ''' server's count, or 0 after logging any failure, so callers can treat 0 as not saved.
    ''' </summary>
    Private Function SaveUpdates(ByVal LocationID As Integer, ByVal qty As Integer) As Integer

        Dim proxy As gartara.IOperations = Nothing
        Try
            Me.Cursor = Cursors.Wait

            proxy = ChannelFactoryOp.CreateChannel()
            Dim cnt As Integer = proxy.ItemLocationOverWriteStock(m_StockTakeRecordID, qty, LocationID, My.Settings.UserID, m_UserS)
            CType(proxy, ICommunicationObject).Close()
            Me.Cursor = Cursors.Arrow

            Return cnt

        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            If proxy IsNot Nothing Then CType(proxy, ICommunicationObject).Abort()
            Dim cnt As Integer = 0
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Me.Title), ex, False)
            Return cnt
        End Try

    End Function

    ''' <summary>
    ''' Saves both filter indices as strings under this page's registry key, creating the key if it
    ''' is missing; Page_Loaded reads them back as integers. Registry errors are ignored, so closing
    ''' the page never fails on them.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)

        Try

            Dim regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & "_" & m_updateMode.ToString, True)
            If Not regKey Is Nothing Then
                regKey.SetValue("main", cmbMainFilter.SelectedIndex.ToString)
                regKey.SetValue("filter2", cmbFilter.SelectedIndex.ToString)

                regKey.Close()


            Else

                Dim softwareRegistryKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim beltevex As RegistryKey = softwareRegistryKey.CreateSubKey("Beltevex")
                Dim app As RegistryKey = beltevex.CreateSubKey(Me.Name & "_" & m_updateMode.ToString)
                app.SetValue("main", cmbMainFilter.SelectedIndex.ToString)
                app.SetValue("filter2", cmbFilter.SelectedIndex.ToString)
                app.Close()
                beltevex.Close()
                softwareRegistryKey.Close()

            End If
        Catch ex As Exception

        End Try


        ' Detaches the Navigating handler only when the page is really being left; for in-page
        ' links it stays, because the kept-alive page comes back with it still attached.
        If m_PageTempNav = False AndAlso m_updateMode Then
            RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating ' remove if going to another page

        End If
    End Sub

End Class
