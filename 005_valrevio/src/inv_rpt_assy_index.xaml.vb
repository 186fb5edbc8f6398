' Loads an inventory assembly-items index from a WCF operations channel into m_dtRecords and draws
' one page of it at a time into the grid dg1, with a header row, a separator line and alternating
' row backgrounds. The combo's level ID and the show-values check box choose what the service
' returns, and every reload, sort or page move ends in setContent, which rebuilds the grid from
' m_dtRecords and the shared start and end row fields. Item numbers act as links to a per-item
' page, and header context menus re-sort the table in place. The same table feeds the print, Excel
' and clipboard exports. A small value converter at the end picks a brush from an integer.
Option Compare Text

Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports System.Windows.Shapes

Partial Public Class InventoryAssyIndexPage

    Private pagerowstartcount As Int32
    Private pagerowendcount As Int32
    ''' <summary>
    ''' Number of data rows shown per grid page; paging, page-number input and the last-page jump
    ''' all step by this amount.
    ''' </summary>
    Private rowspan As Int32 = 15
    Private m_dtRecords As New DataTable
    ''' <summary>
    ''' Load gate: it starts at 0, so loadIndex does nothing until Page_Loaded sets it to 1.
    ''' Selecting the first level in loadAttributes can raise the combo's selection handler first,
    ''' and without the gate the list would be fetched before the page is ready and then fetched
    ''' again.
    ''' </summary>
    Dim lf As Integer
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' KeepAlive is set just before following an item link, so coming back to this page skips
        ' the reload and keeps the current list, sort and page.
        If KeepAlive Then Exit Sub
        loadAttributes()
        statBarSettings()
        lf = 1
        loadIndex()
    End Sub

    Private Sub statBarSettings()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        Dim win As New ManualWindow(UserManual.InventoryIndex, Me.WindowTitle)
        win.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        win.Show()

    End Sub

    ''' <summary>
    ''' Goes back in the navigation journal when there is an entry; otherwise, as when the page was
    ''' opened directly, it falls back to the dashboard.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim theNavService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
            theNavService.Navigate(New DashboardPage())

        End If

    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        stdprint()
    End Sub

    Private Sub stdprint()
        Dim printgrid As New PrintGrids

        ' The print job gets its own copy, so anything it does to the table cannot change the rows
        ' shown on screen.
        printgrid.SourceTable = m_dtRecords.Copy
        ' The combo is bound to a DataTable's DefaultView, so the selected item is a DataRowView,
        ' and its "Levels" column supplies the readable filter text for the print header.
        Dim rowv As DataRowView = cmbBMLevels.SelectedItem
        printgrid.PrintDatatable(Me.Title, "Bills of Material", "Filter: " + rowv("Levels"), pelrirex.Strings1.RecordsFound(m_dtRecords.Rows.Count), False, True, 1, 2)

    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        stdexcel()
    End Sub
    Private Sub stdexcel()


        Dim excel As New ExcelPrintData
        excel.CopyToExcel(m_dtRecords, "")

    End Sub

    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Passing True as the second argument keeps the text on the clipboard after the
        ' application closes.
        Clipboard.SetDataObject(Strings2.TableToString(m_dtRecords, True), True)

    End Sub

    Private Sub loadAttributes()
        Try

            ' SelectedValue then yields the row's LevelsID, which loadIndex passes to the service
            ' as the level filter.
            cmbBMLevels.SelectedValuePath = "LevelsID"
            cmbBMLevels.ItemsSource = Functions1.InventoryBOMCodes().DefaultView
            If cmbBMLevels.SelectedIndex < 0 Then
                cmbBMLevels.SelectedIndex = 0
            End If
        Catch ex As Exception
            Dim s As String

            s = Me.Title & " , Error  - unable to load and read attributes   "
            ErrorLog.WriteMsg(s, ex, False)
        End Try
    End Sub

    Private Sub cmbBMLevels_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        loadIndex()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Fetches the whole list in one service call and then redraws from the first row. A Nothing
    ''' check-box state counts as unchecked, so ShowValues is 0 unless the box is ticked.
    ''' </summary>
    Private Sub loadIndex()
        If lf = 0 Then Exit Sub
        Dim ShowValues As Integer
        Dim webservice As gartara.IOperations = Nothing

        Try
            ShowValues = 0
            If chkShowValues.IsChecked Then ShowValues = 1

            Me.Cursor = Cursors.Wait
            ' A new channel is opened for every load and closed right after the call, so no
            ' channel stays open between refreshes.
            webservice = valrevio.globals2.ChannelFactoryOp.CreateChannel()
            m_dtRecords = webservice.rptInvAssyItemsIndex(ShowValues, cmbBMLevels.SelectedValue, My.Settings.UserID, globals1.m_UserS)
            CType(webservice, ICommunicationObject).Close()

            Me.Cursor = Cursors.Arrow
            ' A new result set always opens on its first page.
            pagerowstartcount = 0
            setContent()

        Catch ex As Exception
            ' A channel that failed may be faulted, and Close would throw on it, so it is aborted
            ' instead before the error is logged.
            If webservice IsNot Nothing Then CType(webservice, ICommunicationObject).Abort()
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Me.Title, "List"), ex, False)
        End Try
    End Sub

    Private Sub chkShowValues_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        loadIndex()
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'refresh the list
        loadIndex()
    End Sub

    Private Sub setContent()

        ' The start and end row fields are handed over here, and setBody then uses them as the row
        ' range, so the page bounds for the current table are settled by this call.
        RGrid.SetUpContentGrid(Me.dg1, rowspan, pagerowstartcount, pagerowendcount, m_dtRecords.Rows.Count, Me.txtRowCount, Me.lblCurrentPage, Me.lblPageCount, Me.hypNext, Me.hypPrevious)

        Dim col, j, colm As Integer
        ' With colm = 1 the loops run from 0 to Count - 1, which covers every column. For example,
        ' 4 columns give j = 0..3 and col = 4.
        colm = 1 'offset one column for start from column  -- if no hyperlink needed  colm = 1,else colm = 0 
        col = 0

        'start columns from set at 0
        For j = 0 To Me.m_dtRecords.Columns.Count - colm
            col = col + 1
            Dim ColumnDefinition1 As New ColumnDefinition
            ' Option Compare Text makes these name tests case-insensitive, so "itemnumber" would
            ' match too. Item numbers get auto width with a 145 minimum, Description takes the
            ' leftover space, and all other columns are auto width with a 115 minimum.
            If m_dtRecords.Columns(j).ColumnName = "ItemNumber" Then
                ColumnDefinition1.Width = New GridLength(1, GridUnitType.Auto)
                ColumnDefinition1.MinWidth = 145
                Me.dg1.ColumnDefinitions.Add(ColumnDefinition1)
            ElseIf m_dtRecords.Columns(j).ColumnName = "Description" Then
                ColumnDefinition1.Width = New GridLength(1, GridUnitType.Star)
                Me.dg1.ColumnDefinitions.Add(ColumnDefinition1)
            Else
                ColumnDefinition1.Width = New GridLength(1, GridUnitType.Auto)
                ColumnDefinition1.MinWidth = 115
                Me.dg1.ColumnDefinitions.Add(ColumnDefinition1)

            End If
        Next

        For i = 0 To m_dtRecords.Columns.Count - colm
            If m_dtRecords.Columns(i).ColumnName.ToString = "ItemNumber" Then
                Me.dg1.Children.Add(getColHeaderTextblock(0, i, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName).ToString, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), HorizontalAlignment.Left))
            ElseIf m_dtRecords.Columns(i).ColumnName.ToString = "Description" Then
                Me.dg1.Children.Add(getColHeaderTextblock(0, i, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName).ToString, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), HorizontalAlignment.Left))
            Else
                Me.dg1.Children.Add(getColHeaderTextblock(0, i, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), HorizontalAlignment.Center))

            End If
        Next

        ' Grid row 0 holds the headers and row 1 holds this separator, spanning all col columns,
        ' which is why body rows start at 2.
        Dim ls As Rectangle
        ls = New Rectangle
        ls.HorizontalAlignment = HorizontalAlignment.Stretch
        ls.Stroke = Brushes.DarkGray
        ls.StrokeThickness = 2
        Grid.SetRow(ls, 1)
        Grid.SetColumn(ls, 0)
        Grid.SetColumnSpan(ls, col)
        Me.dg1.Children.Add(ls)

        setBody(colm, col)


    End Sub

    ''' <summary>
    ''' Draws data rows pagerowstartcount to pagerowendcount - 1 into grid rows counting up from 2.
    ''' For example, a start of 15 and an end of 30 with rowspan 15 fill grid rows 2 to 16. Even
    ''' grid rows get a StackPanel background and odd rows a Border, which alternates the row
    ''' shading.
    ''' </summary>
    Private Sub setBody(ByVal columnoffset As Int32, ByVal colspan As Integer)
        Dim rows As Integer = 2
        Dim y As Integer

        ' An empty list leaves the start at -1, so no rows are drawn.
        If pagerowstartcount < 0 Then Exit Sub
        For x = pagerowstartcount To pagerowendcount - 1
            If rows Mod 2 = 0 Then
                Me.dg1.Children.Add(RGrid.StackPanel(rows, 0, colspan))
            Else
                Me.dg1.Children.Add(RGrid.Border(rows, 0, colspan))
            End If

            For y = 0 To Me.m_dtRecords.Columns.Count - columnoffset
                If m_dtRecords.Columns(y).ColumnName = "ItemNumber" Then
                    ' The link's Tag is x, the row's index in m_dtRecords, not its grid row, so
                    ' the click handler can read the item number straight from the table.
                    Me.dg1.Children.Add(getTextblockItemNoHyperLink(rows, y, CType(m_dtRecords.Rows(x)("ItemNumber"), String), x))
                ElseIf m_dtRecords.Columns(y).ColumnName = "Description" Then
                    Me.dg1.Children.Add(RGrid.ContentTextblock(rows, y, CType(m_dtRecords.Rows(x)(y), String), HorizontalAlignment.Left, True))
                Else
                    Me.dg1.Children.Add(RGrid.ContentTextblock(rows, y, m_dtRecords.Rows(x)(y).ToString, HorizontalAlignment.Center, True))
                End If
            Next
            rows = rows + 1
        Next
    End Sub
    ''' <summary>
    ''' Builds the blue, underline-on-hover item-number cell whose left-button release opens that
    ''' item's bill of material.
    ''' </summary>
    Private Function getTextblockItemNoHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Int32) As TextBlock
        Dim textb As New TextBlock
        textb.ToolTip = "View item bill of material"  'ToolTip
        textb.Tag = linkrow

        textb.Foreground = Brushes.Blue

        AddHandler textb.MouseLeftButtonUp, AddressOf HyperLinkforItemNo_MouseUp
        AddHandler textb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler textb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave

        textb.Text = Text
        textb.Margin = New Thickness(5, 0, 10, 0)
        textb.HorizontalAlignment = HorizontalAlignment.Left
        textb.VerticalAlignment = VerticalAlignment.Center

        Grid.SetRow(textb, row)
        Grid.SetColumn(textb, col)
        Return textb

    End Function

    Private Sub HyperLinkforItemNo_MouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

        Dim pagerow As Integer
        Dim txtb As TextBlock = CType(e.Source, TextBlock)
        pagerow = CType(txtb.Tag, Integer)
        ' Set before navigating, so that returning here keeps this instance and Page_Loaded exits
        ' early.
        KeepAlive = True
        Dim pge As New BomItemPage(CType(m_dtRecords.Rows(pagerow)("ItemNumber"), String))
        Me.NavigationService.Navigate(pge)

        ' The dark red foreground marks the link as visited while this page instance lives; any
        ' redraw builds a new blue text block.
        txtb.Foreground = Brushes.DarkRed

    End Sub

    Private Sub TextBlockforHyperLink_MouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim txtb As TextBlock = CType(e.Source, TextBlock)
        txtb.TextDecorations = TextDecorations.Underline

    End Sub
    Private Sub TextBlockforHyperLink_MouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim txtb As TextBlock = CType(e.Source, TextBlock)
        txtb.TextDecorations = Nothing

    End Sub


    ''' <summary>
    ''' Each header cell carries a right-click menu whose two items store the column index in their
    ''' Tag, and the sort handlers read it from there.
    ''' </summary>
    Private Function getColHeaderTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal Tooltip As String, ByVal HorizontalAlignment As HorizontalAlignment) As TextBlock


        Dim textb As New TextBlock
        textb.Margin = New Thickness(8, 0, 8, 0)
        textb.Text = Text
        textb.ToolTip = Tooltip
        textb.HorizontalAlignment = HorizontalAlignment
        textb.VerticalAlignment = VerticalAlignment.Center
        textb.FontSize = 12
        textb.FontWeight = FontWeights.Normal

        Dim cm As New ContextMenu

        Dim m1 As New MenuItem
        m1.Tag = col
        m1.Header = "Ascending"
        AddHandler m1.Click, AddressOf ContextMenuSortAscending_Click

        Dim m2 As New MenuItem
        m2.Tag = col
        m2.Header = "Descending"
        AddHandler m2.Click, AddressOf ContextMenuSortDescending_Click

        cm.Items.Add(m1)
        cm.Items.Add(m2)
        textb.ContextMenu = cm
        Grid.SetRow(textb, row)
        Grid.SetColumn(textb, col)
        Return textb
    End Function

    Private Sub ContextMenuSortAscending_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim mi As System.Windows.Controls.MenuItem = CType(e.Source, Controls.MenuItem)
        ' The sorted copy replaces m_dtRecords, so later exports, links and page moves all follow
        ' the new order. The view then goes back to the first page.
        m_dtRecords = mireto.tableSort.sorted(m_dtRecords, CType(mi.Tag, Integer), True, Nothing).Copy()
        pagerowstartcount = 0
        pagerowendcount = 0
        setContent()
    End Sub

    Private Sub ContextMenuSortDescending_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim mi As System.Windows.Controls.MenuItem = CType(e.Source, Controls.MenuItem)
        m_dtRecords = mireto.tableSort.sorted(m_dtRecords, CType(mi.Tag, Integer), False, Nothing).Copy()
        pagerowstartcount = 0
        pagerowendcount = 0
        setContent()
    End Sub
#Region "Navigate_page_methods"
    Private Sub hypPrevious_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        KeepAlive = False
        ' For example, moving back from a start of 30 with rowspan 15 gives 15. setContent then
        ' redraws that range.
        pagerowstartcount = pagerowstartcount - rowspan
        setContent()


    End Sub

    Private Sub hypNext_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        pagerowstartcount = pagerowstartcount + rowspan
        setContent()

    End Sub

    Private Sub lblCurrentPage_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If (e.Key = Key.Enter) Or (e.Key = Key.Enter) Or (e.Key = Key.Enter) Then
            ' Non-numeric text is ignored. An empty table exits before the division below.
            If mireto.isWholeNumber.valid(lblCurrentPage.Text) Then 'if numeric input then proceed
                If m_dtRecords.Rows.Count = 0 Then
                    Exit Sub
                End If

                Dim i As Integer
                i = lblCurrentPage.Text
                ' Page numbers are 1-based and clamped to the last page. For example, 40 rows give
                ' Ceiling(40 / 15) = 3 pages, so typing 7 becomes 3 and the start row becomes 15 *
                ' 2 = 30.
                If i > (Math.Ceiling(m_dtRecords.Rows.Count / rowspan)) Then
                    i = Math.Ceiling(m_dtRecords.Rows.Count / rowspan)
                End If

                i = i - 1
                pagerowstartcount = rowspan * i
                setContent()
                e.Handled = True
            End If

        End If
    End Sub

    Private Sub MouseUp_NavEndPage(sender As Object, e As MouseButtonEventArgs)

        ' The page count comes from the same Ceiling. For example, 40 rows give 3, so the start
        ' row is 30. With no rows the count is 0 and stays 0, so the start row stays at 0.
        Dim i As Integer = CType(Math.Ceiling(m_dtRecords.Rows.Count / rowspan
                                              ).ToString, Integer)
        If i > 0 Then i = i - 1
        pagerowstartcount = rowspan * i
        setContent()
        e.Handled = True
    End Sub

#End Region

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub
End Class
''' <summary>
''' Value converter that picks a foreground-style brush: brown for the integer 5 and dark blue for
''' any other value.
''' </summary>
Public Class getGrayedComboItemBackGroundColour
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' DirectCast only accepts a boxed Integer, so the bound value must already be of that
        ' type.
        Dim i As Integer = DirectCast(value, Integer)
        If i = 5 Then
            Return Brushes.Brown
        End If
        Return Brushes.DarkBlue

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Only one-way bindings can use this converter, because converting back always throws.
        Throw New NotSupportedException()
    End Function
End Class
