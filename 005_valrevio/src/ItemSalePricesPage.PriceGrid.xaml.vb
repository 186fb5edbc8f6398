' Looks up a stock item, shows its details, and builds an editable grid of its sale prices, one
' row per price record, with a delete and an update button per row. getItemSetUp fills the item
' header and hands off to loadPage. loadPrices fetches the price table into m_dtRecords over a
' service channel, and setContent and setBody turn that table into controls in dg1. The grid's
' column indexes match the table's column indexes, and btnUpdate_Click finds a row's cells by
' fixed offsets in dg1.Children. Because of Option Compare Text, string equality tests here, such
' as the column-name checks and "Sales", ignore case.
Option Compare Text

Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports mireto

Imports System.ServiceModel
Imports pelrirex



Partial Public Class ItemSalePricesPage
    Inherits System.Windows.Controls.Page

    'START SEARCH -------------------------------------------------------------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub getItemSetUp(ByVal itemno As String)
        ' Moves focus before the search so the search combo box, not another control, holds focus
        ' while the header and tabs are rebuilt.
        Me.cmbSearchIndex.Focus()
        ' Only a single-row result counts as a match; zero rows and several rows both fall into
        ' the not-found branch below.
        dtIndex = Functions1.ItemSearch(itemno).Copy

        Me.txtSelectedItem.Foreground = Brushes.Blue

        If dtIndex.Rows.Count = 1 Then
            Me.txtSelectedItem.ToolTip = Strings1.RecordFound
            Me.txtSelectedItem.Background = Brushes.White
            Me.txtSelectedItem.Text = dtIndex.Rows(0).Item("ItemNumber")
            Me.txtSelectedItemDesc.Text = dtIndex.Rows(0).Item("ItemDesc")
            Me.txtSelectedDesc2.Text = dtIndex.Rows(0).Item("SupplierDesc")

            ' A discontinued item keeps its details but is flagged with a yellow background and a
            ' tooltip that replaces the found message.
            If CBool(dtIndex.Rows(0).Item("Discontinued")) Then
                Me.txtSelectedItem.Background = Brushes.Yellow
                txtSelectedItem.ToolTip = "Discontinued"
            Else
                Me.txtSelectedItem.Background = Brushes.White
            End If

            ' While _chartLoadState is 0, the combo box SelectionChanged and KeyDown handlers exit
            ' at once, so editing the recent-items list here cannot re-enter getItemSetUp.
            _chartLoadState = 0
            ' Drops any earlier copy of this item number before inserting it at the top, so the
            ' list holds each item once with the most recent first.
            removeSearchValue(dtIndex.Rows(0).Item("ItemNumber"))
            Me.cmbSearchIndex.Items.Insert(0, dtIndex.Rows(0).Item("ItemNumber"))
            Me.cmbSearchIndex.Text = ""
            _chartLoadState = 1

            Me.txtStock.Inlines.Clear()
            Dim tbRunFcv As New Run("Avg Inventory Value: ")
            ' Prefixes the configured currency symbol and formats the average value with two
            ' decimals and group separators; a value of 1234.5 shows as 1,234.50 after the symbol.
            Dim tbRunFcvV As New Run(My.Settings.CurrencySymbol & Convert.ToDecimal(dtIndex.Rows(0).Item("AvgVal")).ToString("N2"))

            tbRunFcvV.FontWeight = FontWeights.DemiBold
            Me.txtStock.Inlines.Add(tbRunFcv)
            Me.txtStock.Inlines.Add(tbRunFcvV)


            Dim txtLT As New Run("   Lead Time: ")
            ' N0 rounds the lead time to a whole number of days, so 7.6 shows as 8.
            Dim txtLTv = New Run(Convert.ToDecimal(dtIndex.Rows(0).Item("DefaultLeadTime")).ToString("N0"))
            Dim txtLTd = New Run(" days")
            txtLTd.Foreground = Brushes.Gray
            Me.txtStock.Inlines.Add(txtLT)
            Me.txtStock.Inlines.Add(txtLTv)
            Me.txtStock.Inlines.Add(txtLTd)

            Dim txtUoM As New Run("    Unit: ")
            Dim txtUoMv = New Run(dtIndex.Rows(0).Item("Unit"))
            Me.txtStock.Inlines.Add(txtUoM)
            Me.txtStock.Inlines.Add(txtUoMv)

        Else
            ' Leaves the typed text in the item box so the user can see and correct what failed to
            ' match, and clears the description fields left from the previous item.
            Me.txtSelectedItem.Text = itemno
            Me.txtSelectedItem.Background = Brushes.Yellow
            Me.txtSelectedItem.ToolTip = Strings1.RecordNotFound
            Me.txtSelectedDesc2.Text = ""
            Me.txtSelectedItemDesc.Text = ""

            Me.txtStock.Inlines.Clear()
            Dim tbRunFcv As New Run("Avg Inv. Value: ")
            Dim tbRunFcvV As New Run("Not found")
            tbRunFcvV.Background = Brushes.Yellow
            Me.txtStock.Inlines.Add(tbRunFcv)
            Me.txtStock.Inlines.Add(tbRunFcvV)
        End If

        ' For the Sales report type, reloads whichever tab is open. Otherwise it focuses the graph
        ' tab with the handlers muted and loads that tab.
        If m_ChartTypeRpt = "Sales" Then
            Dim selecteditem As TabItem = CType(Me.tab1.SelectedItem, TabItem)
            loadPage(selecteditem.Name, True)
        Else
            _chartLoadState = 0
            TabPageGraph.Focus()
            _chartLoadState = 1
            loadPage("TabPageGraph", True)
        End If

        Me.cmbSearchIndex.Focus()

    End Sub

    ''' <summary>
    ''' Removes every occurrence of the string from the recent-search list by calling itself until
    ''' Contains is false, then always returns True.
    ''' </summary>
    Private Function removeSearchValue(ByVal searchStr As String) As Boolean
        If Me.cmbSearchIndex.Items.Contains(searchStr) Then
            Me.cmbSearchIndex.Items.Remove(searchStr)
            removeSearchValue(searchStr)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Picking an entry from the recent-items list runs a full lookup for that item number.
    ''' </summary>
    Private Sub cmbSearchIndex_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If _chartLoadState = 0 Then
            Exit Sub
        End If

        If e.AddedItems.Count > 0 Then
            getItemSetUp(e.AddedItems(0).ToString)
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Enter runs a lookup on whatever text is typed in the search combo box.
    ''' </summary>
    Private Sub cmbSearchIndex_Keydown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If _chartLoadState = 0 Then
            Exit Sub
        End If

        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            getItemSetUp(Me.cmbSearchIndex.Text)
            e.Handled = True
        End If
    End Sub

    Private Sub btnFind_Click(sender As Object, e As RoutedEventArgs)
        getItemSetUp(Me.cmbSearchIndex.Text)
    End Sub
    ''' <summary>
    ''' Opens the additional search dialog modally and loads its chosen item only when the dialog
    ''' returns OK and its find flag is set.
    ''' </summary>
    Private Sub btnViewAdditionalSearch_Click(sender As Object, e As RoutedEventArgs)
        Dim frm As New frmInvSearch1
        frm.ShowDialog()

        If frm.DialogResult = System.Windows.Forms.DialogResult.OK Then
            If frm.find = True Then
                getItemSetUp(frm.findItem)
            End If
        End If

        frm.Dispose()
    End Sub

    ''' <summary>
    ''' KeepAlive keeps this page instance in the navigation journal, so going back returns to the
    ''' same item and grid instead of a fresh page.
    ''' </summary>
    Private Sub btnSimilarItemsSelect_Click(sender As Object, e As RoutedEventArgs)
        Dim navService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Me.KeepAlive = True

        Dim productPage = New SimilarItemsPage(Me.txtSelectedItem.Text)
        navService.Navigate(productPage)
    End Sub

    ''' <summary>
    ''' Fetches the sale price records for the item in the header box into m_dtRecords, hides the
    ''' key and helper columns, closes the channel and rebuilds the grid.
    ''' </summary>
    Private Sub loadPrices()
        Dim m_Operations As gartara.IOperations = Nothing

        Try
            Dim xsearchStr As String = Me.txtSelectedItem.Text
            ' An empty item box is sent as "--" so the service always gets a non-empty search
            ' string.
            If xsearchStr.Length = 0 Then
                xsearchStr = "--"
            End If

            m_Operations = ChannelFactoryOp.CreateChannel
            m_dtRecords = m_Operations.SalePricesLoad(xsearchStr, 0, 0, My.Settings.UserID, m_UserS).Tables(0).Copy
            ' Columns marked Hidden still get grid column definitions in setContent but no header
            ' or cells, which keeps grid column numbers equal to table column numbers.
            m_dtRecords.Columns("RecordID").ColumnMapping = MappingType.Hidden
            m_dtRecords.Columns("uomID").ColumnMapping = MappingType.Hidden

            If m_dtRecords.Columns.Contains("CategoryID") Then
                m_dtRecords.Columns("CategoryID").ColumnMapping = MappingType.Hidden
            End If
            If m_dtRecords.Columns.Contains("Category") Then
                m_dtRecords.Columns("Category").ColumnMapping = MappingType.Hidden
            End If

            m_dtRecords.Columns("UnitMultiple").ColumnMapping = MappingType.Hidden
            ' The channel is closed before setContent runs, so a failure while building the grid
            ' still goes to the catch block.
            CType(m_Operations, ICommunicationObject).Close()
            setContent()
        Catch ex As Exception
            ' On failure the error is logged and the channel is aborted instead of closed; the
            ' grid and m_dtRecords are left as they were before the call.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
            If m_Operations IsNot Nothing Then
                CType(m_Operations, ICommunicationObject).Abort()
            End If
        End Try

    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        getItemSetUp(Me.txtSelectedItem.Text)
    End Sub

    'DATAGRID-----------------------------------------------------------

    Private Sub setContent()
        Me.dg1.Children.Clear()
        Me.dg1.ColumnDefinitions.Clear()
        Me.dg1.RowDefinitions.Clear()
        Dim colCount As Integer = 0
        ' Keeps at least 15 body rows so a short list still fills the grid. With 20 records
        ' rowspan is 22, and the loop below adds 24 row definitions.
        If m_dtRecords.Rows.Count > 15 Then
            rowspan = m_dtRecords.Rows.Count + 2 'For Excess Message space
        Else
            rowspan = 15
        End If

        For r As Integer = 0 To rowspan + 1
            Dim rd As New RowDefinition
            ' Row 1 holds only the separator rectangle, so it is auto-sized while every other row
            ' shares the height equally.
            If r = 1 Then
                rd.Height = New GridLength(1, GridUnitType.Auto)
            Else
                rd.Height = New GridLength(1, GridUnitType.Star)
            End If
            Me.dg1.RowDefinitions.Add(rd)
        Next

        Dim col As Integer = 2
        ' Adds one definition per table column index, hidden ones included, as auto-width empty
        ' columns. Int32 columns size to their content with a 35-unit minimum, and other visible
        ' columns share the spare width.
        For i As Integer = 0 To m_dtRecords.Columns.Count - col
            colCount += 1

            If m_dtRecords.Columns(i).ColumnMapping <> MappingType.Hidden Then
                If m_dtRecords.Columns(i).DataType.ToString = "System.Int32" Then
                    Dim cd98 As New ColumnDefinition
                    cd98.Width = New GridLength(1.0, GridUnitType.Auto)
                    cd98.MinWidth = 35
                    Me.dg1.ColumnDefinitions.Add(cd98)
                Else
                    Dim cd98 As New ColumnDefinition
                    cd98.Width = New GridLength(1.0, GridUnitType.Star)
                    Me.dg1.ColumnDefinitions.Add(cd98)
                End If
            Else
                Dim cd98 As New ColumnDefinition
                cd98.Width = New GridLength(1.0, GridUnitType.Auto)
                Me.dg1.ColumnDefinitions.Add(cd98)
            End If

        Next

        ' Two auto-width columns with a 55-unit minimum follow the data columns for the delete and
        ' update buttons. With 8 table columns, definitions 0 to 6 are data and 7 and 8 are
        ' buttons.
        Dim cd99 As New ColumnDefinition
        cd99.Width = New GridLength(1.0, GridUnitType.Auto)
        cd99.MinWidth = 55
        Me.dg1.ColumnDefinitions.Add(cd99)
        colCount += 1

        Dim cd100 As New ColumnDefinition
        cd100.Width = New GridLength(1.0, GridUnitType.Auto)
        cd100.MinWidth = 55
        Me.dg1.ColumnDefinitions.Add(cd100)
        colCount += 1

        ' Each visible column's header is placed in the grid column equal to its table index.
        ' Numeric-style columns are centred or right-aligned to line up with their cells.
        For i As Integer = 0 To m_dtRecords.Columns.Count - col
            If m_dtRecords.Columns(i).ColumnMapping <> MappingType.Hidden Then
                If m_dtRecords.Columns(i).ColumnName = "LeadTime" Then
                    Me.dg1.Children.Add(getColHeaderTextblock(0, i, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName), Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName), HorizontalAlignment.Center))
                ElseIf m_dtRecords.Columns(i).ColumnName = "MinQuantity" Then
                    Me.dg1.Children.Add(getColHeaderTextblock(0, i, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName), Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName), HorizontalAlignment.Center))
                ElseIf m_dtRecords.Columns(i).ColumnName = "Unit" Then
                    Me.dg1.Children.Add(getColHeaderTextblock(0, i, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName), Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName), HorizontalAlignment.Center))
                ElseIf m_dtRecords.Columns(i).ColumnName = "UnitPrice" Then
                    Me.dg1.Children.Add(getColHeaderTextblock(0, i, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName), Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName), HorizontalAlignment.Right))
                ElseIf m_dtRecords.Columns(i).ColumnName = "LastUpdated" Then
                    Me.dg1.Children.Add(getColHeaderTextblock(0, i, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName), Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName), HorizontalAlignment.Right))
                Else
                    Me.dg1.Children.Add(getColHeaderTextblock(0, i, Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName), Strings2.setMiddleSpace(m_dtRecords.Columns(i).ColumnName), HorizontalAlignment.Left))

                End If
            End If
        Next

        Dim r1 As New Rectangle
        r1.HorizontalAlignment = HorizontalAlignment.Stretch
        r1.Stroke = Brushes.LightGray
        r1.StrokeThickness = 1
        Grid.SetRow(r1, 1)
        Grid.SetColumn(r1, 0)
        ' colCount counts every column definition added above, so the separator line spans the
        ' full width including the button columns.
        Grid.SetColumnSpan(r1, colCount)
        Me.dg1.Children.Add(r1)

        setBody(col, colCount)
        Me.txtCaptionText.Text = Strings1.RecordsFound(m_dtRecords.Rows.Count)
    End Sub

    ''' <summary>
    ''' Adds one grid row per record, starting at grid row 2. Each row gets a background element
    ''' from RGrid spanning colspan columns, then its cells, then a delete button and an update
    ''' button.
    ''' </summary>
    Private Sub setBody(ByVal columnoffset As Integer, ByVal colspan As Integer)
        Dim y As Integer
        Dim rowcount As Integer = 2
        For i As Integer = 0 To m_dtRecords.Rows.Count - 1
            ' Alternates the background element by grid row parity, so consecutive records get
            ' different backgrounds.
            If rowcount Mod 2 = 0 Then
                Me.dg1.Children.Add(RGrid.StackPanel(rowcount, 0, colspan))
            Else
                Me.dg1.Children.Add(RGrid.Border(rowcount, 0, colspan))
            End If

            ' After this loop y equals Columns.Count - columnoffset + 1. With 8 columns and an
            ' offset of 2 it ends at 7, which places the buttons in the two columns setContent
            ' reserved after the data.
            For y = 0 To m_dtRecords.Columns.Count - columnoffset
                If m_dtRecords.Columns(y).ColumnMapping <> MappingType.Hidden Then
                    If m_dtRecords.Columns(y).ColumnName = "LeadTime" Then
                        ' LeadTime, MinQuantity and UnitPrice become editable text boxes that
                        ' carry their table row and column. LastUpdated and all other columns are
                        ' read-only text blocks.
                        Me.dg1.Children.Add(getContentTextbox(rowcount, y, m_dtRecords.Rows(i)(y).ToString, i, y, HorizontalAlignment.Stretch, HorizontalAlignment.Center))
                    ElseIf m_dtRecords.Columns(y).ColumnName = "MinQuantity" Then
                        Me.dg1.Children.Add(getContentTextbox(rowcount, y, m_dtRecords.Rows(i)(y).ToString, i, y, HorizontalAlignment.Stretch, HorizontalAlignment.Center))
                    ElseIf m_dtRecords.Columns(y).ColumnName = "UnitPrice" Then
                        ' UnitPrice is shown with two decimals, so the box shows the formatted
                        ' text rather than the stored value.
                        Me.dg1.Children.Add(getContentTextbox(rowcount, y, Convert.ToDecimal(m_dtRecords.Rows(i)(y)).ToString("N2"), i, y, HorizontalAlignment.Stretch, HorizontalAlignment.Right))
                    ElseIf m_dtRecords.Columns(y).ColumnName = "LastUpdated" Then
                        Me.dg1.Children.Add(RGrid.ContentTextblock(rowcount, y, m_dtRecords.Rows(i)(y).ToString, HorizontalAlignment.Right, True))
                    ElseIf m_dtRecords.Columns(y).ColumnName = "Unit" Then
                        ' The Unit cell is a combo box selected by the row's uomID, not by the
                        ' Unit text in the table.
                        Me.dg1.Children.Add(getContentComboBox(rowcount, y, m_dtRecords.Rows(i).Item("uomID"), i, y))
                    Else
                        Me.dg1.Children.Add(RGrid.ContentTextblock(rowcount, y, m_dtRecords.Rows(i)(y).ToString, HorizontalAlignment.Left, True))
                    End If
                End If
            Next
            Me.dg1.Children.Add(getDeleteBtn(rowcount, y, i))
            Me.dg1.Children.Add(getUpdateBtn(rowcount, y + 1, i))
            rowcount += 1
        Next


    End Sub


    ''' <summary>
    ''' Builds a header text block whose context menu sorts the grid by this column. The menu items
    ''' carry the column index in Tag, which is also the table column index.
    ''' </summary>
    Private Function getColHeaderTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal Tooltip As String, ByVal HorizontalAlignment As HorizontalAlignment) As TextBlock
        Dim tb As New TextBlock

        tb.Margin = New Thickness(8, 0, 8, 0)
        tb.Text = Text
        tb.ToolTip = Tooltip
        tb.HorizontalAlignment = HorizontalAlignment
        tb.VerticalAlignment = VerticalAlignment.Center
        tb.FontSize = 12
        tb.FontWeight = FontWeights.Normal
        'Context Menu--------------------------------------------------------
        Dim cm As New ContextMenu
        Dim mi1 As New MenuItem()
        mi1.Tag = col
        mi1.Header = "Ascending"
        AddHandler mi1.Click, New RoutedEventHandler(AddressOf ContextMenuSortAscending_Click)

        Dim mi2 As New MenuItem()
        mi2.Tag = col
        mi2.Header = "Descending"
        AddHandler mi2.Click, New RoutedEventHandler(AddressOf ContextMenuSortDescending_Click)

        cm.Items.Add(mi1)
        cm.Items.Add(mi2)

        tb.ContextMenu = cm
        '----------------------------------------------------------------------
        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)

        Return tb
    End Function

    ''' <summary>
    ''' Replaces m_dtRecords with a sorted copy, resets the paging counters to 0 and rebuilds the
    ''' whole grid. Any unsaved edits shown in controls are therefore rebuilt from table values.
    ''' </summary>
    Private Sub ContextMenuSortAscending_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim mi1 As MenuItem = CType(e.Source, MenuItem)
        Me.m_dtRecords = tableSort.sorted(Me.m_dtRecords, mi1.Tag, True, Nothing).Copy
        Me.pagerowstartcount = 0
        Me.pagerowendcount = 0
        setContent()
    End Sub

    Private Sub ContextMenuSortDescending_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim mi1 As MenuItem = CType(e.Source, MenuItem)
        Me.m_dtRecords = tableSort.sorted(Me.m_dtRecords, mi1.Tag, False, Nothing).Copy
        Me.pagerowstartcount = 0
        Me.pagerowendcount = 0
        setContent()
    End Sub

    'BUTTONS------------------------------------------------------------
    Private Function getUpdateBtn(ByVal row As Integer, ByVal col As Integer, ByVal linkrow As Integer) As Button
        ' The button takes the toolbar button style from resources and shows an image loaded from
        ' the pelrirex assembly's resources.
        Dim btn As New Button
        btn.Style = CType(Me.FindResource(ToolBar.ButtonStyleKey), Style)
        btn.ToolTip = Strings1.ToolTipUpdateThisRecord

        Dim img As New Image
        Dim uriSource As String = "pack://application:,,,/pelrirex;component/images/Refresh.png"
        img.Source = TryCast(New ImageSourceConverter().ConvertFromString(uriSource), ImageSource)
        btn.Content = img

        ' Tag holds the record's table row, but btnUpdate_Click finds the row through the
        ' neighbouring text box instead.
        btn.Tag = linkrow
        AddHandler btn.Click, AddressOf btnUpdate_Click

        btn.Margin = New Thickness(5, 0, 5, 0)
        btn.Padding = New Thickness(8, 0, 8, 0)
        btn.HorizontalAlignment = HorizontalAlignment.Stretch
        btn.VerticalAlignment = VerticalAlignment.Stretch
        Grid.SetRow(btn, row)
        Grid.SetColumn(btn, col)
        Return btn
    End Function

    'UPDATE 'DELETE ROWS------------------------------------------------------------------------------
    Private Sub btnUpdate_Click(sender As Object, e As RoutedEventArgs)
        ' Locates this row's controls by their position relative to the button in dg1.Children,
        ' which follows the order setBody adds them in. From the update button back: delete
        ' button, LastUpdated block, Unit combo box, then three text boxes. Reordering or adding
        ' visible columns shifts these offsets.
        Dim b As Button = CType(e.Source, Button)
        Dim controlIdx As Integer = Me.dg1.Children.IndexOf(b)
        Dim navKey As System.Array
        Dim tb As TextBox = CType(Me.dg1.Children(controlIdx - 4), TextBox) 'TableRow
        navKey = CType(tb.Tag, System.Array)

        Dim rowSelected As Integer

        ' The text box Tag is the two-element array from getContentTextbox, and element 0 is the
        ' record's index in m_dtRecords.
        rowSelected = CInt(navKey(0))

        Dim result As Integer = SaveUpdates(rowSelected)

        ' Only a result of 99 is treated as success; anything else, including the 9 that
        ' SaveUpdates returns on an exception, marks the row yellow with a server-failure tooltip.
        If result = 99 Then
            ' Clears the highlight on the edited cells, because a transparent background is how
            ' these controls show they have no pending change.
            Dim tb5 As TextBox = CType(Me.dg1.Children(controlIdx - 5), TextBox)
            tb5.Background = Brushes.Transparent
            Dim tb6 As TextBox = CType(Me.dg1.Children(controlIdx - 6), TextBox)
            tb6.Background = Brushes.Transparent
            Dim cb3 As ComboBox = CType(Me.dg1.Children(controlIdx - 3), ComboBox)
            cb3.Background = Brushes.Transparent

            ' Stamps LastUpdated with the local time in both the table and the visible text block,
            ' and does not read a time back from the server.
            m_dtRecords.Rows(rowSelected).Item("LastUpdated") = Now()
            tb.Background = Brushes.Transparent
            tb.ToolTip = Strings1.RecordUpdated


            Dim tbLastUpdated As TextBlock = CType(Me.dg1.Children(controlIdx - 2), TextBlock)
            tbLastUpdated.Text = Now()

            ' AcceptChanges marks the saved row as unchanged, so its current values become its
            ' original values.
            m_dtRecords.Rows(rowSelected).AcceptChanges()
            Me.txtCaptionText.Text = Strings1.RecordUpdated()
            tb.Focus()
        Else
            tb.Background = Brushes.Yellow
            tb.ToolTip = StringsE.TrnFailedAtServer
        End If


    End Sub

    ''' <summary>
    ''' Sends the record's key, unit, price, lead time and minimum quantity to the service as an
    ''' update. The values come from m_dtRecords, so the call saves what the table row holds at that
    ''' moment, not the text box contents. It returns the service's result code, or 9 if the call
    ''' throws.
    ''' </summary>
    Private Function SaveUpdates(ByVal i As Integer) As Integer
        Dim updateResult As Integer
        Dim m_Operations As gartara.IOperations = Nothing

        Try
            m_Operations = ChannelFactoryOp.CreateChannel

            updateResult = m_Operations.SalePriceUpdate(m_dtRecords.Rows(i).Item("RecordID"), "", 0, m_dtRecords.Rows(i).Item("uomID"), m_dtRecords.Rows(i).Item("UnitPrice"), m_dtRecords.Rows(i).Item("LeadTime"), m_dtRecords.Rows(i).Item("MinQuantity"), gartara.DocumentEnums.UpdateAction.Update, My.Settings.UserID, m_UserS)
            Dim w_channel As ICommunicationObject = CType(m_Operations, ICommunicationObject)
            w_channel.Close()
        Catch ex As Exception
            updateResult = 9
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
            If m_Operations IsNot Nothing Then
                CType(m_Operations, ICommunicationObject).Abort()
            End If
        End Try

        Return updateResult

    End Function

    Private Function getContentTextbox(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal tablerow As Integer, ByVal tablecol As Integer, ByVal HorizontalAlignment As HorizontalAlignment, ByVal HorizontalContentAlignment As HorizontalAlignment) As TextBox
        ' The table row and column are kept in the control's Tag so handlers can map the cell back
        ' to m_dtRecords regardless of grid position.
        Dim aryNav(1) As Integer
        aryNav(0) = tablerow
        aryNav(1) = tablecol

        Dim tb As New TextBox
        tb.IsUndoEnabled = False
        tb.Text = Text
        tb.Tag = aryNav
        tb.ToolTip = Strings1.StatusUpdate
        tb.Foreground = Brushes.DarkBlue
        tb.Background = Brushes.Transparent 'used for validation
        tb.HorizontalContentAlignment = HorizontalAlignment.Stretch

        AddHandler tb.MouseEnter, AddressOf RGrid.TextBoxEditMode_MouseEnter
        AddHandler tb.MouseLeave, AddressOf TextBoxEditMode_MouseLeave

        tb.Margin = New Thickness(8, 0, 8, 0)
        tb.TextWrapping = TextWrapping.NoWrap
        tb.BorderBrush = Brushes.LightBlue
        tb.BorderThickness = New Thickness(0)
        tb.HorizontalAlignment = HorizontalAlignment
        tb.HorizontalContentAlignment = HorizontalContentAlignment
        tb.VerticalContentAlignment = VerticalAlignment.Center
        tb.VerticalAlignment = VerticalAlignment.Center
        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)
        Return tb
    End Function

    ''' <summary>
    ''' Builds the unit picker for a row. It lists the rows of dtUoM, matches items by their uomID
    ''' value and starts on the record's current uomID, and it shares the row and column Tag layout
    ''' with the text boxes.
    ''' </summary>
    Private Function getContentComboBox(ByVal row As Integer, ByVal col As Integer, ByVal SelectedValue As Integer, ByVal tablerow As Integer, ByVal tablecol As Integer) As ComboBox
        Dim aryNav(1) As Integer
        aryNav(0) = tablerow
        aryNav(1) = tablecol


        Dim cb As New ComboBox
        cb.Tag = aryNav
        cb.ToolTip = Strings1.StatusUpdate
        cb.ItemTemplate = CType(Me.FindResource("cmbUoM_CombinedDisplay"), DataTemplate)
        cb.SelectedValuePath = "uomID"
        ' SelectedValue is set before ItemsSource and uses the uomID path, so the initial
        ' selection is resolved once the unit list is attached.
        cb.SelectedValue = SelectedValue
        cb.ItemsSource = dtUoM.DefaultView
        cb.Background = Brushes.Transparent
        AddHandler cb.SelectionChanged, AddressOf cmbUnit_SelectionChanged

        cb.HorizontalContentAlignment = HorizontalAlignment.Stretch
        cb.Margin = New Thickness(8, 0, 8, 0)
        cb.BorderBrush = Brushes.Transparent
        cb.BorderThickness = New Thickness(0)

        Grid.SetRow(cb, row)
        Grid.SetColumn(cb, col)
        Return cb
    End Function

End Class
