' Shows the items filed under one production cost code as a hand-built, paged grid, and lets the
' user reset every item's unit value for that code. On first load the code list is bound and the
' records for the selected code are fetched from the operations service into m_dtRecords.
' setContent then lays out column definitions, sortable headers and an underline, and setBody
' draws only the rows from pagerowstartcount up to pagerowendcount. Sorting, paging, refreshing
' and the value reset all change that shared table or the start index and then redraw through
' setContent. Navigations to ItemCostPage set KeepAlive so that coming back skips the reload.
' Option Compare Text makes every column-name test below case-insensitive.
Option Compare Text
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports System.Windows.Shapes
Imports pelrirex
Imports mireto

Public Class CostCodesPage
    Inherits Page
    ''' <summary>
    ''' While 0, cmbCodes_SelectionChanged ignores selection changes, so binding the list and
    ''' picking index 0 cannot start a load before Page_Loaded makes its own single call.
    ''' </summary>
    Private lf As Integer = 0
    Private lp As Integer
    Private pc As Integer
    ''' <summary>
    ''' The list now on screen. Sorting replaces it with a sorted copy, and printing, Excel export,
    ''' the clipboard and item links all read from whatever it holds at the time.
    ''' </summary>
    Private m_dtRecords As New DataTable
    ''' <summary>
    ''' Index of the first table row on the visible page. It is reset to 0 for each fresh load or
    ''' sort, and the paging handlers move it in steps of rowspan.
    ''' </summary>
    Private pagerowstartcount As Integer
    ''' <summary>
    ''' setBody draws rows up to one less than this value, so it is an exclusive end.
    ''' </summary>
    Private pagerowendcount As Integer
    ''' <summary>
    ''' With 40 rows there are Ceiling(40 / 15) = 3 pages, starting at rows 0, 15 and 30.
    ''' </summary>
    Private rowspan As Integer = 15          ' number of rows on a page
    '
    ' main set up
    '
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' An instance that is kept alive and shown again keeps its selection, sort and page
        ' instead of being reloaded.
        If KeepAlive = False Then
            lf = 0
            ' Binding happens while lf is 0, so the index change raised by the binding is ignored.
            ' lf is then set to 1 so that later user selections do reload.
            statBarSettings()
            lf = 1
            loadDetails()
        End If
    End Sub
    Private Sub statBarSettings()
        ' The production cost codes; the selected CodeID is the code the list is loaded for.
        cmbCodes.SelectedValuePath = "CodeID"
        ' FindResource throws if the template key cannot be found in the resource lookup.
        cmbCodes.ItemTemplate = CType(FindResource("cmbRejectCodes1"), DataTemplate)
        ' The items are DataRowViews, which lets the print handler read Code and CodeDescription
        ' from SelectedItem.
        cmbCodes.ItemsSource = Functions1.ProductionCostCode.DefaultView
        cmbCodes.SelectedIndex = 0
    End Sub
    Private Sub mnuClose_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Closing returns through the journal when there is a previous page, and otherwise opens a
        ' new dashboard page.
        If (NavigationService.CanGoBack) Then
            NavigationService.GoBack()
        Else
            Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
            Dim p As Page = New DashboardPage
            ns.Navigate(p)
        End If
    End Sub
    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub
    Private Sub mnuAdminHelp_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub mnuAdminAbout_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim child As New frmAbout()
        child.Show()
    End Sub
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        ' Opens the user manual at the inventory index, using this page's window title.
        Dim f As New ManualWindow(UserManual.InventoryIndex, WindowTitle)
        f.WindowStartupLocation = WindowStartupLocation.CenterScreen
        f.Show()
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If (NavigationService.CanGoBack) Then
            NavigationService.GoBack()
        Else
            Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
            Dim p As Page = New DashboardPage
            ns.Navigate(p)
        End If
    End Sub
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim excelprint As New ExcelPrintData
        ' Exports the table as currently sorted, not as first loaded.
        excelprint.CopyToExcel(m_dtRecords, "")
    End Sub
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim f As Integer = Me.cmbCodes.SelectedIndex
        ' With nothing selected there is no code to put in the "filter by" line, so nothing is
        ' printed.
        If f < 0 Then Exit Sub
        Dim g As New PrintGrids
        ' The printer receives a copy, so a sort or reload started later does not change the table
        ' being printed.
        g.SourceTable = m_dtRecords.Copy
        Dim itemrow As DataRowView = Me.cmbCodes.SelectedItem
        g.PrintDatatable(Me.Title, Me.txtAccountID.Text, "filter by: " + itemrow("Code") + "  -  " + itemrow("CodeDescription"), Strings1.RecordsFound(m_dtRecords.Rows.Count), False, True)
    End Sub
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' Passing True as the second argument keeps the text on the clipboard after the
        ' application exits.
        Clipboard.SetDataObject(Strings2.TableToString(m_dtRecords, True), True)
    End Sub
    '------------------------------------ load routines---------------------------------------
    '
    Private Sub loadDetails()                                      ' load records into datatable
        ' Starts as Nothing so the catch block can tell whether a channel was ever created before
        ' it aborts.
        Dim cli As gartara.IOperations = Nothing
        Try
            ' Each load starts from the first page.
            pagerowstartcount = 0 : pagerowendcount = 0
            Me.Cursor = Cursors.Wait
            ' A new channel is opened for each call. It is closed after a successful call and
            ' aborted on failure.
            cli = globals2.ChannelFactoryOp.CreateChannel
            ' SelectedValue is the CodeID of the selected code, because SelectedValuePath was set
            ' in statBarSettings.
            m_dtRecords = cli.CostCodesLoad("", Me.cmbCodes.SelectedValue, My.Settings.UserID, globals1.m_UserS)
            CType(cli, ICommunicationObject).Close()
            ' If the returned table has no RecordID column, this line throws and control goes to
            ' the catch, which logs the error.
            m_dtRecords.Columns("RecordID").ColumnMapping = MappingType.Hidden
            Me.Cursor = Cursors.Arrow
            ' The cursor is reset before drawing, so a slow redraw shows the normal arrow.
            setContent()
        Catch ex As Exception
            ' Abort is used rather than Close, since a channel that has faulted cannot be closed
            ' cleanly.
            If cli IsNot Nothing Then CType(cli, ICommunicationObject).Abort()
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "List"), ex, False)
        End Try
    End Sub
    Private Sub btnNewCode_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        loadItemDialog()
    End Sub
    Private Sub loadItemDialog()
        Dim key As String = ""        ' no item pass key 
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        ' Keeping this instance alive means that going back from the item page shows the same list
        ' without a new fetch.
        Me.KeepAlive = True
        Dim p As Page = New ItemCostPage(key)
        ns.Navigate(p)
    End Sub
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
    End Sub
    '
    Private Sub cmbCodes_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Skips the selection change raised while statBarSettings binds the list.
        If lf = 0 Then Exit Sub
        loadDetails()
        e.Handled = True
    End Sub
    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' reload the details for the selected code
        Me.KeepAlive = False
        loadDetails()
        e.Handled = True
    End Sub
    Private Sub btnViewAdditionalSearch_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.KeepAlive = False
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        Me.KeepAlive = True
        ' An empty key opens ItemCostPage in the same way as the new-code button.
        Dim p As Page = New ItemCostPage("")
        ns.Navigate(p)
    End Sub
    '
    '--------------------------   table
    Private Sub setContent()
        'set rowcount & pages and set up the grid
        RGrid.SetUpContentGrid(dg1, rowspan, pagerowstartcount, pagerowendcount, m_dtRecords.Rows.Count, txtRowCount, lblCurrentPage, lblPageCount, hypNext, hypPrevious)
        ' Counts the column definitions added. It becomes the span of the header underline and of
        ' each row background.
        Dim colcount As Integer = 0 ' colorder
        ' Both loops stop at Count - 2, so the table's last column is never drawn. For example, a
        ' 6-column table draws indices 0 to 4 and skips index 5.
        Dim coloffset As Integer = 2 ' -- fixed columns- margin , codeid 
        Dim m_col As Integer
        '
        ' show all columns
        '
        For m_col = 0 To m_dtRecords.Columns.Count - coloffset
            colcount = colcount + 1
            Dim myColumnDefinition As New ColumnDefinition()
            If m_dtRecords.Columns(m_col).ColumnName = "ItemNumber" Then
                myColumnDefinition.Width = New GridLength(1, GridUnitType.Auto)
                myColumnDefinition.MinWidth = 115
                Me.dg1.ColumnDefinitions.Add(myColumnDefinition)
            ElseIf m_dtRecords.Columns(m_col).ColumnName = "Description" Then
                ' A star width makes Description take whatever width the auto-sized columns leave
                ' over.
                myColumnDefinition.Width = New GridLength(1, GridUnitType.Star)
                Me.dg1.ColumnDefinitions.Add(myColumnDefinition)
            ElseIf m_dtRecords.Columns(m_col).ColumnName = "UnitValue" OrElse m_dtRecords.Columns(m_col).ColumnName = "Units" Then
                myColumnDefinition.Width = New GridLength(1, GridUnitType.Auto)
                myColumnDefinition.MinWidth = 125
                Me.dg1.ColumnDefinitions.Add(myColumnDefinition)
            ElseIf m_dtRecords.Columns(m_col).ColumnName = "LastUpdated" Then
                myColumnDefinition.Width = New GridLength(1, GridUnitType.Auto)
                myColumnDefinition.MinWidth = 85
                Me.dg1.ColumnDefinitions.Add(myColumnDefinition)
            Else
                myColumnDefinition.Width = New GridLength(1, GridUnitType.Auto)
                Me.dg1.ColumnDefinitions.Add(myColumnDefinition)
            End If
        Next
        '
        'define column headers
        For m_col = 0 To m_dtRecords.Columns.Count - coloffset
            If m_dtRecords.Columns(m_col).ColumnName.ToString = "Units" Then
                dg1.Children.Add(getColHeaderTextblock(0, m_col,
                                                       Strings2.setMiddleSpace(m_dtRecords.Columns(m_col).ColumnName).ToString(),
                                                       Strings2.setMiddleSpace(m_dtRecords.Columns(m_col).ColumnName.ToString), HorizontalAlignment.Center))
            ElseIf m_dtRecords.Columns(m_col).ColumnName.ToString = "UnitValue" Then
                dg1.Children.Add(getColHeaderTextblock(0, m_col,
                                                       Strings2.setMiddleSpace(m_dtRecords.Columns(m_col).ColumnName).ToString(),
                                                       Strings2.setMiddleSpace(m_dtRecords.Columns(m_col).ColumnName.ToString), HorizontalAlignment.Right))
            ElseIf m_dtRecords.Columns(m_col).ColumnName.ToString = "LastUpdated" Then
                dg1.Children.Add(getColHeaderTextblock(0, m_col, Strings2.setMiddleSpace(m_dtRecords.Columns(m_col).ColumnName.ToString()), Strings2.setMiddleSpace(m_dtRecords.Columns(m_col).ColumnName.ToString), HorizontalAlignment.Right))
            Else
                dg1.Children.Add(getColHeaderTextblock(0, m_col, Strings2.setMiddleSpace(m_dtRecords.Columns(m_col).ColumnName.ToString()), Strings2.setMiddleSpace(m_dtRecords.Columns(m_col).ColumnName.ToString), HorizontalAlignment.Left))
            End If
        Next
        ' underline for columnheader
        '--------------------------------------------- header row start for results
        Dim riheaderul As New Rectangle
        riheaderul.HorizontalAlignment = HorizontalAlignment.Stretch
        riheaderul.Stroke = Brushes.DarkGray
        riheaderul.StrokeThickness = 2
        Grid.SetRow(riheaderul, 1)
        Grid.SetColumn(riheaderul, 0)
        Grid.SetColumnSpan(riheaderul, colcount)
        dg1.Children.Add(riheaderul)
        '
        ' populate grid
        '
        setBody(coloffset, colcount)   ' add rows 
    End Sub
    Private Sub setBody(ByVal columnoffset As Integer, ByVal colspan As Integer)
        Dim m_row As Integer
        Dim m_col As Integer

        ' Grid row numbers count separately from table row numbers. The first drawn table row,
        ' whatever its index, goes into grid row 2.
        Dim rowstart As Integer = 2 ' header
        '
        ' An empty list leaves the start at -1, so no rows are drawn.
        If pagerowstartcount < 0 Then Exit Sub
        ' The end is exclusive. With a start of 15 and an end of 30, table rows 15 to 29 are
        ' drawn.
        For m_row = pagerowstartcount To pagerowendcount - 1
            ' COLOR ROWS
            If rowstart Mod 2 = 0 Then
                dg1.Children.Add(RGrid.StackPanel(rowstart, 0, colspan))
            Else
                dg1.Children.Add(RGrid.Border(rowstart, 0, colspan))
            End If
            '
            For m_col = 0 To m_dtRecords.Columns.Count - columnoffset
                If m_dtRecords.Columns(m_col).ColumnName = "ItemNumber" Then
                    ' The table row index m_row, not the grid row, is stored in the link so that a
                    ' click on any page finds the right record.
                    dg1.Children.Add(getTextblockItemNoHyperLink(rowstart, m_col, m_dtRecords.Rows(m_row)("ItemNumber"), m_row))
                ElseIf m_dtRecords.Columns(m_col).ColumnName = "Units" Then
                    ' N2 gives two decimals with group separators. In an en-US culture, 1234.5
                    ' becomes "1,234.50".
                    dg1.Children.Add(RGrid.ContentTextblock(rowstart, m_col, Convert.ToDecimal(m_dtRecords.Rows(m_row)(m_col)).ToString("N2"), HorizontalAlignment.Center, True))
                ElseIf m_dtRecords.Columns(m_col).ColumnName = "UnitValue" Then
                    ' The currency symbol from user settings is placed in front of the N2 text,
                    ' for example the symbol followed by "1,234.50".
                    dg1.Children.Add(RGrid.ContentTextblock(rowstart, m_col, My.Settings.CurrencySymbol + Convert.ToDecimal(m_dtRecords.Rows(m_row)(m_col)).ToString("N2"), HorizontalAlignment.Right, True))
                ElseIf m_dtRecords.Columns(m_col).ColumnName = "LastUpdated" Then
                    ' The value is parsed from its text form and shown in the current culture's
                    ' short date pattern ("d").
                    dg1.Children.Add(RGrid.ContentTextblock(rowstart, m_col, DateTime.Parse(m_dtRecords.Rows(m_row)(m_col)).ToString("d"), HorizontalAlignment.Right, True))
                Else
                    dg1.Children.Add(RGrid.ContentTextblock(rowstart, m_col, m_dtRecords.Rows(m_row)(m_col).ToString, HorizontalAlignment.Left, True))
                End If
            Next
            rowstart = rowstart + 1
        Next
    End Sub

    ''' <summary>
    ''' Builds item-number text that behaves like a link: blue, underlined on hover, with a click
    ''' that opens the item. Tag carries the table row index.
    ''' </summary>
    Private Function getTextblockItemNoHyperLink(ByVal row As Integer, col As Integer, Text As String, linkrow As Integer) As TextBlock
        Dim t As New TextBlock
        t.ToolTip = "View item details"
        t.Tag = linkrow
        t.Foreground = Brushes.Blue
        AddHandler t.MouseLeftButtonUp, New MouseButtonEventHandler(AddressOf HyperLinkforItemNo_MouseUp)
        AddHandler t.MouseEnter, New MouseEventHandler(AddressOf TextBlockforHyperLink_MouseEnter)
        AddHandler t.MouseLeave, New MouseEventHandler(AddressOf TextBlockforHyperLink_MouseLeave)
        '
        t.Text = Text
        t.Margin = New Thickness(5, 0, 10, 0)
        t.HorizontalAlignment = Windows.HorizontalAlignment.Left
        t.VerticalAlignment = Windows.VerticalAlignment.Center
        Grid.SetRow(t, row)
        Grid.SetColumn(t, col)
        Return t
    End Function
    Private Sub HyperLinkforItemNo_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim hyper As TextBlock = e.Source
        ' The index is applied to m_dtRecords as it is at click time. Each sort redraws the grid
        ' with fresh tags, so the index matches the row on screen.
        Dim lnkrow As Integer = CInt(hyper.Tag) ' we pass the row number
        ' KeepAlive is set before navigating so the journal keeps this instance, and coming back
        ' skips the reload in Page_Loaded.
        Me.KeepAlive = True
        Dim p As New ItemCostPage(m_dtRecords.Rows(lnkrow)("ItemNumber"))
        NavigationService.Navigate(p)
        ' The link turns dark red to mark it as visited. The kept instance still shows this colour
        ' on return.
        hyper.Foreground = Brushes.DarkRed
    End Sub
    Private Sub TextBlockforHyperLink_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim hyper As TextBlock = e.Source
        hyper.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub TextBlockforHyperLink_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim hyper As TextBlock = e.Source
        hyper.TextDecorations = Nothing
    End Sub
    '
    Private Function getColHeaderTextblock(row As Integer,
                                      col As Integer,
                                      Text As String,
                                      Tooltip As String,
                                      HorizontalAlignment As HorizontalAlignment) As TextBlock
        ' Header text carries a right-click menu for sorting by its column.
        Dim t As New TextBlock
        t.Margin = New Thickness(8, 0, 8, 0)
        t.Text = Text
        t.ToolTip = Tooltip
        t.HorizontalAlignment = HorizontalAlignment
        t.VerticalAlignment = Windows.VerticalAlignment.Center
        t.FontSize = 12
        t.FontWeight = FontWeights.Normal

        ' CONTEXT
        Dim myContextMenu As New ContextMenu
        Dim myMenuItemAscending As New MenuItem
        ' The column index is stored on each menu item so the sort handlers know which column to
        ' sort by.
        myMenuItemAscending.Tag = col
        myMenuItemAscending.Header = "Ascending"
        AddHandler myMenuItemAscending.Click, New RoutedEventHandler(AddressOf ContextMenuSortAscending_Click)
        '
        Dim myMenuItemDescending As New MenuItem
        myMenuItemDescending.Tag = col
        myMenuItemDescending.Header = "Descending"
        AddHandler myMenuItemDescending.Click, New RoutedEventHandler(AddressOf ContextMenuSortDescending_Click)
        '
        myContextMenu.Items.Add(myMenuItemAscending)
        myContextMenu.Items.Add(myMenuItemDescending)
        t.ContextMenu = myContextMenu
        Grid.SetRow(t, row)
        Grid.SetColumn(t, col)
        Return t
    End Function
    Private Sub ContextMenuSortAscending_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' the sorting routine is not sorting on date fields correctly.
        Dim m As MenuItem = CType(e.Source, MenuItem)
        ' tableSort.sorted receives the table, the column index taken from Tag, and True for
        ' ascending. The copy becomes the new m_dtRecords.
        m_dtRecords = tableSort.sorted(m_dtRecords, m.Tag, True, Nothing).Copy
        ' After a sort the view goes back to the first page.
        pagerowstartcount = 0 : pagerowendcount = 0
        setContent()
    End Sub
    Private Sub ContextMenuSortDescending_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim m As MenuItem = CType(e.Source, MenuItem)
        ' The same as the ascending handler, but with False for descending.
        m_dtRecords = tableSort.sorted(m_dtRecords, m.Tag, False, Nothing).Copy
        pagerowstartcount = 0 : pagerowendcount = 0
        setContent()
    End Sub
    Private Sub hypPrevious_Click(sender As Object, e As RoutedEventArgs)
        Me.KeepAlive = False
        ' Moves back one page, for example from a start of 30 to 15.
        pagerowstartcount = pagerowstartcount - rowspan
        setContent()
    End Sub
    Private Sub hypNext_Click(sender As Object, e As RoutedEventArgs)
        Me.KeepAlive = False
        ' Moves forward one page, for example from a start of 15 to 30.
        pagerowstartcount = pagerowstartcount + rowspan
        setContent()
    End Sub
    Private Sub lblCurrentPage_KeyDown(sender As Object, e As KeyEventArgs)
        ' Only the Enter key commits a typed page number.
        If e.Key = Key.Enter Or e.Key = Key.Enter Or e.Key = Key.Enter Then
            'verify integer entered
            If Not isWholeNumber.valid(Me.lblCurrentPage.Text) Then
                Exit Sub
            End If
            ' An empty list has no page to jump to.
            If m_dtRecords.Rows.Count = 0 Then Exit Sub
            Dim C As Integer = CInt(Me.lblCurrentPage.Text)
            ' Numbers above the page count are clamped. With 40 rows the last page is 3, so typing
            ' 7 gives page 3, which starts at row 30.
            If C > Math.Ceiling(m_dtRecords.Rows.Count / rowspan) Then
                C = CInt(Math.Ceiling(m_dtRecords.Rows.Count / rowspan))
            End If

            ' Page numbers typed by the user start at 1, but row offsets start at 0.
            C = C - 1
            pagerowstartcount = rowspan * C
            setContent()
            e.Handled = True
        End If
    End Sub
    Private Sub MouseUp_NavEndPage(sender As Object, e As MouseButtonEventArgs)
        ' The last page starts at (page count - 1) * rowspan. For 40 rows that is (3 - 1) * 15 =
        ' 30. An empty table gives 0 pages, and the start stays at 0.
        Dim c As Integer = Math.Ceiling(m_dtRecords.Rows.Count / rowspan).ToString
        If c > 0 Then c = c - 1
        pagerowstartcount = rowspan * c
        setContent()
        e.Handled = True
    End Sub
    '-
    Private Sub btnResetUnitValueUpdate_Click(sender As Object, e As RoutedEventArgs)
        Dim newvalue As Decimal
        ' verifyDecimal.valid checks the text and is passed newvalue to receive the parsed amount.
        ' Invalid text is flagged in yellow and nothing is sent.
        If Not verifyDecimal.valid(Me.txtResetUnitValue.Text, newvalue) Then
            Me.txtResetUnitValue.ToolTip = "Entry must be a value"
            Me.txtResetUnitValue.Background = Brushes.Yellow
            Exit Sub
        End If
        Dim opChannel As gartara.IOperations = Nothing
        Try
            Me.Cursor = Cursors.Wait
            opChannel = globals2.ChannelFactoryOp.CreateChannel
            ' Sends 0 and an empty string in the first two places, then the selected CodeID, the
            ' new value, 0 and the action text "update".
            Dim l As Integer = opChannel.CostCodesUpdate(0, "", Me.cmbCodes.SelectedValue, newvalue, 0D, "update", My.Settings.UserID, globals1.m_UserS)
            CType(opChannel, ICommunicationObject).Close()
            Me.Cursor = Cursors.Arrow
            ' A return of 0 is treated as a failure at the server, and the list is not reloaded.
            If l = 0 Then
                txtRowCount.Text = StringsE.TrnFailedAtServer()
                Exit Sub
            End If
            '
            Me.loadDetails()
            Me.txtRowCount.Text = "All Item Values Reset"
        Catch ex As Exception
            ' The channel is aborted on any error. The log message says the update failed for all
            ' values of the code.
            If opChannel IsNot Nothing Then CType(opChannel, ICommunicationObject).Abort()
            Me.Cursor = Cursors.Arrow
            Dim msg As String = Me.Title & " , Error  - unable to update code - all values "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub

End Class
