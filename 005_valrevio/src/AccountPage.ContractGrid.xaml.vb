' Builds a paged, editable grid of contract rows from the dtContracts table inside the dgCatalog
' Grid, with sortable headers, per-row delete and update buttons, and page navigation.
' setCatalogContent lays out the column definitions, the header row and an underline, then hands
' off to setBody, which draws one grid row per table row of the current page. Every sort, page and
' default-contract action changes dtContracts or the page counters and then calls
' setCatalogContent again. The update handler finds a row's other cells by their position in
' dgCatalog.Children, so it depends on the exact order in which setBody adds controls. Option
' Compare Text makes every string comparison here case-insensitive, including the column-name
' checks and the item-number match.
Option Compare Text

Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports pelrirex
Imports mireto


Partial Public Class AccountPage
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Table index of the first row on the current page; setBody draws rows from this index up to,
    ''' but not including, pagerowendcount.
    ''' </summary>
    Private pagerowstartcount As Integer
    ''' <summary>
    ''' Exclusive end index of the current page; it is passed to RGrid.SetUpContentGrid along with
    ''' the start index.
    ''' </summary>
    Private pagerowendcount As Integer

    ''' <summary>
    ''' resetPageCount returns to the first page; isImport adds only a delete column, while
    ''' otherwise both delete and update columns are added.
    ''' </summary>
    Private Sub setCatalogContent(resetPageCount As Boolean, isImport As Boolean)

        If resetPageCount Then
            pagerowstartcount = 0
            pagerowendcount = 0
        End If

        ' RGrid.SetUpContentGrid receives the page counters, the total row count and the paging
        ' controls before any columns are laid out.
        RGrid.SetUpContentGrid(dgCatalog, rowspan, pagerowstartcount, pagerowendcount, dtContracts.Rows.Count, txtRowCount, lblCurrentPage, lblPageCount, hypNext, hypPrevious)

        'columns
        Dim columnTotalCount As Integer

        'column headers
        Dim colIndex As Integer
        ' With an offset of 2, the loop runs to Columns.Count - 2, so the last table column is
        ' never laid out; with 10 columns, indices 0 to 8 are used.
        Dim columnheaderoffset As Integer = 2
        For colIndex = 0 To dtContracts.Columns.Count - columnheaderoffset
            ' Every processed column is counted, hidden or not, so that columnTotalCount matches
            ' the number of ColumnDefinitions and the underline and row backgrounds span the whole
            ' grid.
            columnTotalCount += 1
            If dtContracts.Columns(colIndex).ColumnMapping <> MappingType.Hidden Then
                If dtContracts.Columns(colIndex).ColumnName = "ItemNumber" Then
                    Dim Col_Item_Number As New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Auto), .MinWidth = 105}
                    dgCatalog.ColumnDefinitions.Add(Col_Item_Number)
                ElseIf dtContracts.Columns(colIndex).ColumnName = "ContractNo" Then
                    Dim Col_ContractNo As New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Auto), .MinWidth = 95}
                    dgCatalog.ColumnDefinitions.Add(Col_ContractNo)
                ElseIf dtContracts.Columns(colIndex).ColumnName = "Unit" Then
                    Dim UOM As New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Auto), .MinWidth = 130}
                    dgCatalog.ColumnDefinitions.Add(UOM)
                ElseIf dtContracts.Columns(colIndex).DataType.ToString = "System.Int32" Then
                    Dim Integers As New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Auto), .MinWidth = 45}
                    dgCatalog.ColumnDefinitions.Add(Integers)
                ElseIf dtContracts.Columns(colIndex).ColumnName = "LastUpdated" Then
                    Dim LastUpdated As New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Auto)}
                    dgCatalog.ColumnDefinitions.Add(LastUpdated)
                ElseIf dtContracts.Columns(colIndex).ColumnName = "UnitPrice" Then
                    Dim Col_Item_Unit_Price As New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Auto), .MinWidth = 80}
                    dgCatalog.ColumnDefinitions.Add(Col_Item_Unit_Price)
                ElseIf dtContracts.Columns(colIndex).ColumnName = "DefaultContract" Then
                    Dim defaultcontract As New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Auto), .MinWidth = 35}
                    dgCatalog.ColumnDefinitions.Add(defaultcontract)
                Else
                    ' Columns with no special case share the leftover width as star columns.
                    Dim default_columns As New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)}
                    dgCatalog.ColumnDefinitions.Add(default_columns)
                End If
            Else
                ' Hidden columns still get a definition, so grid column numbers stay equal to
                ' table column indexes and colIndex can be used directly as the grid column.
                Dim hidecolumn As New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Auto)}
                dgCatalog.ColumnDefinitions.Add(hidecolumn)
            End If
        Next
        ' These button columns take the grid indexes right after the last data column: Count - 1
        ' for delete and, outside import mode, Count for update.
        If isImport Then
            Dim delete_column As New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Auto), .MinWidth = 45}
            dgCatalog.ColumnDefinitions.Add(delete_column)
            columnTotalCount += 1
        Else
            Dim delete_column As New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Auto), .MinWidth = 45}
            dgCatalog.ColumnDefinitions.Add(delete_column)
            columnTotalCount += 1
            Dim update_column As New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Auto), .MinWidth = 45}
            dgCatalog.ColumnDefinitions.Add(update_column)
            columnTotalCount += 1
        End If

        ' Headers go in grid row 0 and only for visible columns; hidden columns keep an empty Auto
        ' column.
        For colIndex = 0 To dtContracts.Columns.Count - columnheaderoffset
            If dtContracts.Columns(colIndex).ColumnMapping <> MappingType.Hidden Then
                If dtContracts.Columns(colIndex).ColumnName = "DefaultContract" Then
                    ' Short labels are used for narrow columns, while the tooltip always carries
                    ' the full column name passed through Strings2.setMiddleSpace.
                    dgCatalog.Children.Add(getColHeaderTextblock(0, colIndex, "d", Strings2.setMiddleSpace(dtContracts.Columns(colIndex).ColumnName), HorizontalAlignment.Center))
                ElseIf dtContracts.Columns(colIndex).ColumnName = "LeadTime" Then
                    dgCatalog.Children.Add(getColHeaderTextblock(0, colIndex, "L/T", Strings2.setMiddleSpace(dtContracts.Columns(colIndex).ColumnName), HorizontalAlignment.Center))
                ElseIf dtContracts.Columns(colIndex).ColumnName = "MinQuantity" Then
                    dgCatalog.Children.Add(getColHeaderTextblock(0, colIndex, "Min", Strings2.setMiddleSpace(dtContracts.Columns(colIndex).ColumnName), HorizontalAlignment.Center))
                ElseIf dtContracts.Columns(colIndex).ColumnName = "Unit" Then
                    dgCatalog.Children.Add(getColHeaderTextblock(0, colIndex, Strings2.setMiddleSpace(dtContracts.Columns(colIndex).ColumnName), Strings2.setMiddleSpace(dtContracts.Columns(colIndex).ColumnName), HorizontalAlignment.Center))
                ElseIf dtContracts.Columns(colIndex).ColumnName = "UnitPrice" Then
                    dgCatalog.Children.Add(getColHeaderTextblock(0, colIndex, Strings2.setMiddleSpace(dtContracts.Columns(colIndex).ColumnName), Strings2.setMiddleSpace(dtContracts.Columns(colIndex).ColumnName), HorizontalAlignment.Right))
                ElseIf dtContracts.Columns(colIndex).ColumnName = "LastUpdated" Then
                    dgCatalog.Children.Add(getColHeaderTextblock(0, colIndex, Strings2.setMiddleSpace(dtContracts.Columns(colIndex).ColumnName), Strings2.setMiddleSpace(dtContracts.Columns(colIndex).ColumnName), HorizontalAlignment.Right))
                Else
                    dgCatalog.Children.Add(getColHeaderTextblock(0, colIndex, Strings2.setMiddleSpace(dtContracts.Columns(colIndex).ColumnName), Strings2.setMiddleSpace(dtContracts.Columns(colIndex).ColumnName), HorizontalAlignment.Left))
                End If
            End If
        Next

        ' The underline takes grid row 1, which is why setBody starts its data rows at grid row 2.
        Dim header_underline As New Rectangle
        With header_underline
            .HorizontalAlignment = HorizontalAlignment.Stretch
            .Stroke = Brushes.LightGray
            .StrokeThickness = 1
        End With

        Grid.SetRow(header_underline, 1)
        Grid.SetColumn(header_underline, 0)
        ' Spans every data and button column counted above.
        Grid.SetColumnSpan(header_underline, columnTotalCount)
        dgCatalog.Children.Add(header_underline)

        setBody(columnheaderoffset, columnTotalCount, isImport)
    End Sub

    ''' <summary>
    ''' colspan is the total column count, used so that each row background covers the full width.
    ''' </summary>
    Private Sub setBody(columnoffset As Integer, colspan As Integer, isImport As Boolean)
        ' A negative start, for example after Previous on the first page with rowspan 25 giving
        ' -25, or an empty page where start equals end, draws no rows.
        If pagerowstartcount < 0 Then Exit Sub
        If pagerowstartcount = pagerowendcount Then Exit Sub

        'rows
        Dim row_index As Integer

        'rowheaders
        Dim rowheaderoffset As Integer = 2

        'rows
        For row_index = pagerowstartcount To pagerowendcount - 1
            ' Grid rows alternate between a StackPanel and a Border background; rowheaderoffset
            ' counts grid rows from 2, independent of the table row index.
            If rowheaderoffset Mod 2 = 0 Then
                dgCatalog.Children.Add(RGrid.StackPanel(rowheaderoffset, 0, colspan))
            Else
                dgCatalog.Children.Add(RGrid.Border(rowheaderoffset, 0, colspan))
            End If

            'columns
            Dim col_index As Integer

            ' Uses the same upper bound as the header loop, so cells line up with the column
            ' definitions.
            For col_index = 0 To dtContracts.Columns.Count - columnoffset
                If dtContracts.Columns(col_index).ColumnMapping <> MappingType.Hidden Then
                    If dtContracts.Columns(col_index).ColumnName = "DefaultContract" Then
                        ' The value is converted through its string form, so the stored value must
                        ' read as a Boolean string such as True or False.
                        dgCatalog.Children.Add(getCheckBox(rowheaderoffset, col_index, CBool(dtContracts.Rows(row_index)(col_index).ToString), row_index))
                    ElseIf dtContracts.Columns(col_index).ColumnName = "ItemNumber" Then
                        dgCatalog.Children.Add(getTextblockItemNoHyperLink(rowheaderoffset, col_index, dtContracts.Rows(row_index)(col_index).ToString, row_index))
                    ElseIf dtContracts.Columns(col_index).ColumnName = "ContractNo" Then
                        dgCatalog.Children.Add(getContentTextbox(rowheaderoffset, col_index, dtContracts.Rows(row_index)(col_index).ToString, row_index, col_index, HorizontalAlignment.Stretch, HorizontalAlignment.Left))
                    ElseIf dtContracts.Columns(col_index).ColumnName = "LeadTime" Then
                        dgCatalog.Children.Add(getContentTextbox(rowheaderoffset, col_index, dtContracts.Rows(row_index)(col_index).ToString, row_index, col_index, HorizontalAlignment.Stretch, HorizontalAlignment.Center))
                    ElseIf dtContracts.Columns(col_index).ColumnName = "MinQuantity" Then
                        dgCatalog.Children.Add(getContentTextbox(rowheaderoffset, col_index, dtContracts.Rows(row_index)(col_index).ToString, row_index, col_index, HorizontalAlignment.Stretch, HorizontalAlignment.Center))
                    ElseIf dtContracts.Columns(col_index).ColumnName = "UnitPrice" Then
                        ' Prices are shown with two decimals; for example 12.5 becomes 12.50 under
                        ' the current culture.
                        dgCatalog.Children.Add(getContentTextbox(rowheaderoffset, col_index, Convert.ToDecimal(dtContracts.Rows(row_index)(col_index)).ToString("N2"), row_index, col_index, HorizontalAlignment.Stretch, HorizontalAlignment.Right))
                    ElseIf dtContracts.Columns(col_index).ColumnName = "LastUpdated" Then
                        ' The stored value is parsed from its string form and shown as a short
                        ' date; a DBNull here would not parse.
                        dgCatalog.Children.Add(RGrid.ContentTextblock(rowheaderoffset, col_index, Date.Parse(CStr(dtContracts.Rows(row_index)(col_index))).ToString("d"), HorizontalAlignment.Right, True))
                    ElseIf dtContracts.Columns(col_index).ColumnName = "Unit" Then
                        ' The combo box is driven by the row's uomID value rather than the
                        ' displayed Unit text.
                        dgCatalog.Children.Add(getContentComboBox(rowheaderoffset, col_index, CInt(dtContracts.Rows(row_index)("uomID")), row_index, col_index))
                    Else
                        dgCatalog.Children.Add(RGrid.ContentTextblock(rowheaderoffset, col_index, dtContracts.Rows(row_index)(col_index).ToString, HorizontalAlignment.Left, True))
                    End If
                End If
            Next

            ' After the inner loop, col_index is one past its last value, which is Columns.Count -
            ' 1, the delete column defined earlier; update goes in the next column.
            If isImport Then
                'delete button
                dgCatalog.Children.Add(getDeleteBtn(rowheaderoffset, col_index, row_index, isImport))
            Else
                'delete button
                dgCatalog.Children.Add(getDeleteBtn(rowheaderoffset, col_index, row_index, isImport))
                'update button
                dgCatalog.Children.Add(getUpdateBtn(rowheaderoffset, col_index + 1, row_index))

            End If


            ' Moves to the next grid row, so table row pagerowstartcount always lands in grid row
            ' 2.
            rowheaderoffset += 1
        Next
    End Sub

    ''' <summary>
    ''' Each header carries a context menu whose items store the column index in Tag for the sort
    ''' handlers.
    ''' </summary>
    Private Function getColHeaderTextblock(row As Integer,
                                          col As Integer,
                                          Text As String,
                                          tooltipText As String,
                                          HorizontalAlignment As HorizontalAlignment) As TextBlock

        Dim tb As New TextBlock With {.Margin = New Thickness(8, 0, 8, 0)}
        With tb
            .Text = Text
            .ToolTip = tooltipText
            .HorizontalAlignment = HorizontalAlignment
            .VerticalAlignment = VerticalAlignment.Center
            .FontSize = 12
            .FontWeight = FontWeights.Normal
        End With
        Dim headerMenu As New ContextMenu
        Dim contextmenuitem_sortAScending As New MenuItem With {.Tag = col, .Header = "Ascending"}
        AddHandler contextmenuitem_sortAScending.Click, AddressOf ContextMenuSortAscending_Click
        Dim contextmenuitem_sortDEScending As New MenuItem With {.Tag = col, .Header = "Descending"}
        AddHandler contextmenuitem_sortDEScending.Click, AddressOf ContextMenuSortDescending_Click

        headerMenu.Items.Add(contextmenuitem_sortAScending)
        headerMenu.Items.Add(contextmenuitem_sortDEScending)
        tb.ContextMenu = headerMenu

        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)

        Return tb
    End Function

    ''' <summary>
    ''' Sorts by the header's column index, replaces dtContracts with a copy of the sorted table,
    ''' and redraws from the first page.
    ''' </summary>
    Private Sub ContextMenuSortAscending_Click(sender As Object, e As RoutedEventArgs)
        Dim sortItem As MenuItem = CType(e.Source, MenuItem)
        dtContracts = tableSort.sorted(dtContracts, CInt(sortItem.Tag), True, Nothing).Copy
        pagerowstartcount = 0
        pagerowendcount = 0
        ' The redraw always uses the non-import layout with delete and update columns.
        setCatalogContent(True, False)
    End Sub
    Private Sub ContextMenuSortDescending_Click(sender As Object, e As RoutedEventArgs)
        Dim sortItem As MenuItem = CType(e.Source, MenuItem)
        dtContracts = tableSort.sorted(dtContracts, CInt(sortItem.Tag), False, Nothing).Copy
        pagerowstartcount = 0
        pagerowendcount = 0
        setCatalogContent(True, False)
    End Sub
    ''' <summary>
    ''' Moves the start back by one page size; any clamping happens outside this handler, and
    ''' setBody skips drawing if the start is still negative.
    ''' </summary>
    Private Sub hypPrevious_Click(sender As Object, e As RoutedEventArgs)
        ' KeepAlive is cleared while paging; only the item-details navigation sets it.
        Me.KeepAlive = False
        pagerowstartcount -= rowspan
        setCatalogContent(False, False)
    End Sub
    ''' <summary>
    ''' Advances the start by one page size and redraws without resetting the counters.
    ''' </summary>
    Private Sub hypNext_Click(sender As Object, e As RoutedEventArgs)
        Me.KeepAlive = False
        pagerowstartcount += rowspan
        setCatalogContent(False, False)
    End Sub

    ''' <summary>
    ''' linkrow is the table row index, stored in Tag, and used to look up a column error on
    ''' ItemNumber.
    ''' </summary>
    Private Function getTextblockItemNoHyperLink(row As Integer,
                                     col As Integer,
                                     Text As String,
                                     linkrow As Integer) As TextBlock
        Dim tb As New TextBlock
        'set tooltip
        tb.ToolTip = "View item details"
        'set tag so denotes whos row this is'
        tb.Tag = linkrow
        tb.Margin = New Thickness(5, 0, 5, 0)
        tb.VerticalAlignment = VerticalAlignment.Center
        tb.Foreground = Brushes.Black

        ' GetColumnError returns an empty string when there is no error, so only flagged item
        ' numbers are highlighted yellow with the error text as tooltip.
        If dtContracts.Rows(linkrow).GetColumnError("ItemNumber").ToString <> "" Then
            tb.Background = Brushes.Yellow
            tb.ToolTip = dtContracts.Rows(linkrow).GetColumnError("ItemNumber").ToString
        End If

        'set hyperlink configuration
        AddHandler tb.MouseLeftButtonUp, AddressOf HyperLinkforItemNo_MouseUp
        ' Hovering underlines the text so it looks like a link, and leaving removes the underline.
        AddHandler tb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler tb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave

        tb.Text = Text
        tb.HorizontalAlignment = HorizontalAlignment.Left

        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)

        Return tb
    End Function

    ''' <summary>
    ''' Tag holds the table row index, which the click handler uses to find the row.
    ''' </summary>
    Private Function getCheckBox(row As Integer, col As Integer, isChecked As Boolean, linkrow As Integer) As CheckBox

        Dim c As New CheckBox
        c.ToolTip = "Default"
        c.Tag = linkrow
        c.IsChecked = isChecked
        c.Foreground = Brushes.Black
        AddHandler c.Click, AddressOf chkDefaultPrice_Click
        c.Margin = New Thickness(5, 0, 10, 0)
        c.HorizontalAlignment = HorizontalAlignment.Left
        c.VerticalAlignment = VerticalAlignment.Center

        Grid.SetRow(c, row)
        Grid.SetColumn(c, col)

        Return c
    End Function
    ''' <summary>
    ''' Makes the clicked row the only default among rows with the same item number, then saves it.
    ''' </summary>
    Private Sub chkDefaultPrice_Click(sender As Object, e As RoutedEventArgs)
        Dim cb As CheckBox = CType(e.Source, CheckBox)

        Dim row As Integer = CInt(cb.Tag)
        Dim itemnumber As String = CStr(dtContracts.Rows(row)("ItemNumber"))
        Dim default_count As Integer = 0
        ' Clears DefaultContract on every row with the same item number, including the clicked
        ' one, and counts them; with three matching rows, default_count is 3.
        For i = 0 To dtContracts.Rows.Count - 1
            If dtContracts.Rows(i)("ItemNumber") = itemnumber Then
                dtContracts.Rows(i)("DefaultContract") = False
                default_count += 1
            End If
        Next
        ' The flag is set after the loop, so the clicked row ends up as the only default.
        dtContracts.Rows(row)("DefaultContract") = True
        cb.IsChecked = True

        'recreate the page if there is more than 1 item
        If default_count > 1 Then setCatalogContent(False, False)

        ' The integer result of UpdateContract is not checked here.
        UpdateContract(row)

    End Sub
    ''' <summary>
    ''' Navigates to an ItemDetailsPage built from the item number text shown in the cell.
    ''' </summary>
    Private Sub HyperLinkforItemNo_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        'get item name to link to
        Dim tb As TextBlock = CType(e.Source, TextBlock)

        ' KeepAlive keeps this page instance in the navigation journal, so returning shows the
        ' same grid and page.
        Me.KeepAlive = True
        Dim detailsPage As New ItemDetailsPage(tb.Text)
        Me.NavigationService.Navigate(detailsPage)

        ' Dark red marks the link as visited for as long as this control exists.
        tb.Foreground = Brushes.DarkRed
    End Sub
    Private Sub TextBlockforHyperLink_MouseEnter(sender As Object, e As MouseEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub TextBlockforHyperLink_MouseLeave(sender As Object, e As MouseEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = Nothing
    End Sub
    ''' <summary>
    ''' Jumps to the page number typed into lblCurrentPage when Enter is pressed.
    ''' </summary>
    Private Sub lblCurrentPage_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            If isWholeNumber.valid(lblCurrentPage.Text) Then

                ' With no rows there is no page to go to, and the page arithmetic below would give
                ' a negative start.
                If dtContracts.Rows.Count = 0 Then Exit Sub
                'set page count
                Dim numrows As Integer = Convert.ToInt32(lblCurrentPage.Text)
                'round up num rows global to fix multiple spanning
                If numrows > Math.Ceiling(dtContracts.Rows.Count / rowspan) Then numrows = Convert.ToInt32(Math.Ceiling(dtContracts.Rows.Count / rowspan))
                'must start with "0"
                numrows -= 1

                ' Page numbers start at 1, so the number is clamped to the last page and reduced
                ' by one; with 60 rows and rowspan 25 the last page is 3, so typing 7 gives start
                ' 50.
                pagerowstartcount = rowspan * numrows

                setCatalogContent(False, False)

                e.Handled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Goes to the last page using the same formula; with 60 rows and rowspan 25, start becomes 50.
    ''' </summary>
    Private Sub MouseUp_NavEndPage(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim numrows As Integer = Convert.ToInt32(Math.Ceiling(dtContracts.Rows.Count / rowspan))
        'must start with "0"
        numrows -= 1
        ' With an empty table the page count is 0, so start becomes -rowspan and setBody draws
        ' nothing.
        pagerowstartcount = rowspan * numrows

        setCatalogContent(False, False)

        e.Handled = True
    End Sub

    ''' <summary>
    ''' linkrow is stored in Tag, but the click handler finds its row through the neighbouring text
    ''' box instead.
    ''' </summary>
    Private Function getUpdateBtn(row As Integer,
                               col As Integer,
                               linkrow As Integer) As Button

        Dim btn As New Button
        With btn
            ' Uses the toolbar button style for a flat look inside grid cells.
            .Style = CType(Me.FindResource(ToolBar.ButtonStyleKey), Style)
            .ToolTip = Strings1.ToolTipUpdateThisRecord ' "Update this record"
            Dim btnimg As New Image
            ' A pack URI that loads the icon from the pelrirex assembly's resources.
            Dim imagePath As String = "pack://application:,,,/pelrirex;component/images/Refresh.png"
            btnimg.Source = TryCast(New ImageSourceConverter().ConvertFromString(imagePath), ImageSource)
            .Content = btnimg
            .Tag = linkrow
            AddHandler .Click, AddressOf btnUpdateContract_Click
            .Margin = New Thickness(5, 0, 5, 0)
            .Padding = New Thickness(8, 0, 8, 0)
            .HorizontalAlignment = HorizontalAlignment.Stretch
            .VerticalAlignment = VerticalAlignment.Stretch
        End With

        Grid.SetRow(btn, row)
        Grid.SetColumn(btn, col)
        Return btn

    End Function

    ''' <summary>
    ''' Finds the row's controls by their offsets from this button in dgCatalog.Children, which
    ''' holds only while setBody adds cells in the current column order and the button right after
    ''' them.
    ''' </summary>
    Private Sub btnUpdateContract_Click(sender As Object, e As RoutedEventArgs)
        Dim updatebutton As Button = CType(e.Source, Button)
        Dim index As Integer = dgCatalog.Children.IndexOf(updatebutton)

        ' The control four places back is a text box whose Tag is an array with the table row
        ' index in its first element.
        Dim tb As TextBox = CType(dgCatalog.Children(index - 4), TextBox)
        Dim buttonRowTag As Array = CType(tb.Tag, Array)
        Dim result As Integer = CInt(buttonRowTag(0))

        'send update results
        Dim updateresult As Integer = UpdateContract(result)
        ' A result of 99 is treated as success, and the edited cells lose their highlight; 33
        ' leaves everything as it is, and any other value marks the row as failed.
        If updateresult = 99 Then
            'get new value of last updated
            Dim price As TextBox = CType(dgCatalog.Children(index - 5), TextBox)
            price.Background = Brushes.Transparent

            Dim lt As TextBox = CType(dgCatalog.Children(index - 6), TextBox)
            lt.Background = Brushes.Transparent

            Dim mq As TextBox = CType(dgCatalog.Children(index - 7), TextBox)
            mq.Background = Brushes.Transparent

            Dim uom As ComboBox = CType(dgCatalog.Children(index - 3), ComboBox)
            uom.Background = Brushes.Transparent


            ' The table gets the full current time, while the cell below shows only the short
            ' date.
            dtContracts.Rows(result)("LastUpdated") = Now()

            'revert to normal formatting
            tb.Background = Brushes.Transparent
            tb.ToolTip = Strings1.RecordUpdated

            Dim lastUpdated As TextBlock = CType(dgCatalog.Children(index - 2), TextBlock)
            lastUpdated.Text = Now.ToShortDateString

            ' Accepting changes clears the row's pending edits, so the saved values become its new
            ' original values.
            dtContracts.Rows(result).AcceptChanges()
            'let user know where record was saved
            txtRowCount.Text = Strings1.RecordUpdated
            tb.Focus()

        ElseIf updateresult <> 33 Then
            ' Marks the text box and shows a server-failure message in its tooltip; the table row
            ' keeps its pending changes.
            tb.Background = Brushes.Yellow
            tb.ToolTip = StringsE.TrnFailedAtServer
        End If

    End Sub

End Class
