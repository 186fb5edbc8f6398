' Shows one inventory item across several tabs and lets the user look it up, edit it or start a
' new record. getItemSetUp fetches the item's header data set from a service channel and binds the
' page's DataContext to the first table's default view. It keeps recently loaded numbers at the
' top of the search combo, then calls loadPage, which picks a loader by the selected tab's name.
' The _initialized flag, while 0, stops the event handlers from reacting to changes the code makes
' itself. Printing and Excel export also branch on the selected tab's name, and Option Compare
' Text makes those string tests ignore case.
Option Compare Text

Imports System.Windows.Input
Imports System.ServiceModel
Imports System.Windows.Data
Imports Neodynamic.WinControls.BarcodeProfessional
Imports System.Windows.Media
Imports System.Drawing.Printing

Imports gartara
Imports System.Data.SqlClient
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows


Partial Public Class ItemDetailsPage
    Inherits Page

    ''' <summary>
    ''' Runs when the tab selection changes: it sets the caption to the tab's header and loads that
    ''' tab's content for the current item.
    ''' </summary>
    Private Sub tab1_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        ' _initialized is 0 while the page is being set up or getItemSetUp is editing the search
        ' combo, so no loading happens then.
        If _initialized = 0 Then
            Exit Sub
        End If

        ' Both ends of the date range are set to the current moment before each tab load, so every
        ' tab starts from the same one-instant range.
        fromDate = Now
        tillDate = Now

        tab1.Focus()

        Dim tb As TabItem = tab1.SelectedItem
        txtCaptionText.Text = tb.Header
        loadPage(tb.Name)

        'Handles the event completely
        e.Handled = True

    End Sub
    ''' <summary>
    ''' Tab names are compared without regard to case. A name that matches no branch loads nothing,
    ''' and only the cursor changes.
    ''' </summary>
    Private Sub loadPage(ByVal tabname As String)

        If _initialized = 0 Then
            Exit Sub
        End If

        Me.Cursor = Cursors.Wait

        ' After the value ranges load, the caption shows whether the header data set holds a row.
        ' If it has no tables at all, the caption keeps the tab header set by the caller.
        If tabname = "TabPageDetails" Then
            loadValueRanges()

            If dsIndex.Tables.Count > 0 Then
                If dsIndex.Tables(0).Rows.Count = 0 Then
                    txtCaptionText.Text = pelrirex.Strings1.RecordNotFound()
                Else
                    txtCaptionText.Text = pelrirex.Strings1.RecordFound()
                End If
            End If

        ElseIf tabname = "TabPageWarehouses" Then
            loadSilo()

        ElseIf tabname = "TabPageSource" Then
            loadSourceDetails()

        ElseIf tabname = "TabPageProduction" Then
            loadBuildDetails()

        ElseIf tabname = "TabPageRequirements" Then
            ' Both order tabs load their list first and then read their header, in the same order.
            loadOrders()
            readOrderHeader()

        ElseIf tabname = "TabPageSalesOrders" Then
            loadOrders_sales()
            readOrderHeader_sales()

        End If
        Me.Cursor = Cursors.Arrow

    End Sub
    ''' <summary>
    ''' Gives an editable text box a light blue border while the mouse is over it. e.Source is cast
    ''' to TextBox, so this handler can only be attached to text boxes.
    ''' </summary>
    Private Sub MouseEnter_UpdateMode(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim txt As TextBox = e.Source
        If txt.IsReadOnly Then
            Exit Sub
        End If
        txt.BorderBrush = Brushes.LightBlue
        txt.BorderThickness = New Thickness(1)


    End Sub
    ''' <summary>
    ''' Only marks the event handled. It does not undo the border set on mouse enter.
    ''' </summary>
    Private Sub MouseLeave_UpdateModeLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Loads the item given by number, or resets the page when given the sentinel "newrecordmode".
    ''' It then refreshes the image, the sub-header, the edit mode and the selected tab.
    ''' </summary>
    Private Sub getItemSetUp(ByVal itemno As String)

        Dim isdisc As Boolean
        If itemno <> "newrecordmode" Then
            ' A new channel is opened for each lookup. It is closed on success and aborted on
            ' failure, because Close on a faulted channel would throw again.
            Dim vm As IOperations = ChannelFactoryOp.CreateChannel
            Try
                dsIndex = vm.ItemHeaderPlus(itemno, My.Settings.UserID, m_UserS)
                CType(vm, System.ServiceModel.ICommunicationObject).Close()
            Catch ex As Exception
                CType(vm, System.ServiceModel.ICommunicationObject).Abort()
                ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Me.Title), ex, False)
                ' Returning here leaves the page showing the previous item untouched.
                Exit Sub
            End Try
        Else
            ' Clear removes rows but keeps the tables, so the checks below see tables with zero
            ' rows and take the not-found path.
            dsIndex.Clear()

        End If

        m_imageIndex = 0

        isdisc = False

        If dsIndex.Tables.Count >= 1 Then

            ' Only exactly one row counts as found. Zero rows, or more than one, clear the
            ' DataContext and leave the typed text in the search box.
            If dsIndex.Tables(0).Rows.Count = 1 Then
                Me.DataContext = dsIndex.Tables(0).DefaultView

                txtSelectedItemDesc.BorderThickness = New Thickness(0)
                ' The number is replaced by the stored ItemNumber, so the recent list and m_itemno
                ' hold the stored form rather than what was typed.
                itemno = dsIndex.Tables(0).Rows(0).Item("ItemNumber")
                txtSelectedItem.ToolTip = pelrirex.Strings1.RecordFound()
                ' The guard is dropped around the combo edits so that Insert and the Text change
                ' do not fire cmbSearchIndex_SelectionChanged and call getItemSetUp again.
                _initialized = 0
                ' Removing first and then inserting at index 0 keeps the list free of duplicates.
                ' For example, [B, A, C] becomes [A, B, C] after A is loaded.
                removeSearchValue(itemno)
                cmbSearchIndex.Items.Insert(0, itemno)
                cmbSearchIndex.Text = ""
                _initialized = 1

                ' A DBNull in Discontinued would make this conversion throw.
                isdisc = CType(dsIndex.Tables(0).Rows(0).Item("Discontinued"), Boolean)
                bindingItemNo()
                bindingItemDesc()
            Else
                Me.DataContext = Nothing
                txtSelectedItem.ToolTip = pelrirex.Strings1.RecordNotFound()
                If (itemno <> "newrecordmode") Then
                    cmbSearchIndex.Text = itemno
                End If
            End If
        Else
            Me.DataContext = Nothing
            txtSelectedItem.ToolTip = pelrirex.Strings1.RecordNotFound()
            If (itemno <> "newrecordmode") Then
                cmbSearchIndex.Text = itemno
            End If

        End If
        ' m_itemno ends up as the stored number, the typed text when nothing was found, or the
        ' new-record sentinel.
        m_itemno = itemno


        setImage(0)
        readSubHeader()
        modeSetup(m_itemno)


        ' For a discontinued item, the "Discontinued" tooltip replaces the found tooltip, and the
        ' stock box turns yellow.
        If isdisc = True Then
            txtSelectedItem.ToolTip = "Discontinued"
            txtStock.ToolTip = txtSelectedItem.ToolTip
            txtStock.Background = Brushes.Yellow
        End If


        ' Marking the loaded rows unchanged means only later user edits count as pending changes.
        dtSilo.AcceptChanges()
        dsIndex.AcceptChanges()
        dsIndex.AcceptChanges()

        ' Reloads the selected tab for the new item. This works only while _initialized is 1,
        ' because loadPage checks the same guard.
        fromDate = Now
        tillDate = Now
        Dim tb As TabItem = tab1.SelectedItem
        loadPage(tb.Name)


    End Sub

    ''' <summary>
    ''' Attaches two-way bindings for the detail fields. Each binding resolves against the current
    ''' DataContext view.
    ''' </summary>
    Private Sub setDetailsBinding1()
        bindingSupplierDesc()
        bindingReOrderLevel()
        bindingReOrderQty()
        bindingUnit()
        bindingCategory()
        bindingMaterial()
        bindingBOM()
        bindingWeight()
        bindingGrossWeight()
        bindingEAN()
        bindingWidth()
        bindingHeight()
        bindingLength()
        bindingColour()
        bindingSize()
        bindingBrand()
        bindingSerReq()
        bindingLotReq()
        bindingBuildBuy()
        bindingNonStock()

    End Sub

    ''' <summary>
    ''' Remove drops only the first match, so the call repeats until Contains finds no copy. Both
    ''' use object equality, not Option Compare Text. The function always returns True.
    ''' </summary>
    Private Function removeSearchValue(ByVal searchStr As String) As Boolean
        If cmbSearchIndex.Items.Contains(searchStr) Then
            cmbSearchIndex.Items.Remove(searchStr)
            removeSearchValue(searchStr)
        End If
        Return True
    End Function

    ''' <summary>
    ''' OneTime copies the number once when the binding is attached. Edits never flow back, and
    ''' later changes to the row do not show.
    ''' </summary>
    Private Sub bindingItemNo()
        Dim b As New Binding("ItemNumber")
        b.Mode = BindingMode.OneTime
        txtSelectedItem.SetBinding(TextBox.TextProperty, b)
    End Sub

    ''' <summary>
    ''' With the PropertyChanged trigger, every keystroke writes to the row's column.
    ''' NotifyOnSourceUpdated raises SourceUpdated on each write so that edits can be detected.
    ''' </summary>
    Private Sub bindingItemDesc()
        Dim b As New Binding("ItemDesc")
        b.Mode = BindingMode.TwoWay
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtSelectedItemDesc.SetBinding(TextBox.TextProperty, b)
    End Sub

    Private Sub bindingSupplierDesc()
        Dim b As New Binding("SupplierDesc")
        b.Mode = BindingMode.TwoWay
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtDesc2.SetBinding(TextBox.TextProperty, b)
    End Sub

    Private Sub bindingReOrderLevel()
        Dim b As New Binding("ReOrderLevel")
        b.Mode = BindingMode.TwoWay
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtReOrderLevel.SetBinding(TextBox.TextProperty, b)
    End Sub

    Private Sub bindingReOrderQty()
        Dim b As New Binding("ReOrderQty")
        b.Mode = BindingMode.TwoWay
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtReOrderQty.SetBinding(TextBox.TextProperty, b)
    End Sub

    ''' <summary>
    ''' The combo's SelectedValue, not its displayed text, is written to the uomID column, so the
    ''' combo's items must yield those ids.
    ''' </summary>
    Private Sub bindingUnit()
        Dim b As New Binding("uomID")
        b.Mode = BindingMode.TwoWay
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        cmbUnitDesc.SetBinding(Selector.SelectedValueProperty, b)
    End Sub

    Private Sub bindingCategory()
        Dim b As New Binding("CategoryID")
        b.Mode = BindingMode.TwoWay
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        cmbCategory.SetBinding(Selector.SelectedValueProperty, b)
    End Sub

    Private Sub bindingColour()
        Dim b As New Binding("clrID")
        b.Mode = BindingMode.TwoWay
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        cmbColour.SetBinding(Selector.SelectedValueProperty, b)
    End Sub

    Private Sub bindingBrand()
        Dim b As New Binding("BrandID")
        b.Mode = BindingMode.TwoWay
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        cmbBrand.SetBinding(Selector.SelectedValueProperty, b)
    End Sub

    Private Sub bindingMaterial()
        Dim b As New Binding("MaterialID")
        b.Mode = BindingMode.TwoWay
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        cmbMaterial.SetBinding(Selector.SelectedValueProperty, b)
    End Sub

    Private Sub bindingSize()
        Dim b As New Binding("SizeID")
        b.Mode = BindingMode.TwoWay
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        cmbSize.SetBinding(Selector.SelectedValueProperty, b)
    End Sub

    Private Sub bindingBOM()
        Dim b As New Binding("LevelsID")
        b.Mode = BindingMode.TwoWay
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        cmbBom.SetBinding(Selector.SelectedValueProperty, b)
    End Sub

    ''' <summary>
    ''' N2 shows the number with two decimals and group separators for the current culture. For
    ''' example, 1234.5 appears as 1,234.50 in an English culture.
    ''' </summary>
    Private Sub bindingWeight()
        Dim b As New Binding("Weight")
        b.Mode = BindingMode.TwoWay
        b.StringFormat = "N2"
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtWeight.SetBinding(TextBox.TextProperty, b)
    End Sub

    Private Sub bindingGrossWeight()
        Dim b As New Binding("GrossWeight")
        b.Mode = BindingMode.TwoWay
        b.StringFormat = "N2"
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtGrossWeight.SetBinding(TextBox.TextProperty, b)
    End Sub

    Private Sub bindingWidth()
        Dim b As New Binding("Width")
        b.Mode = BindingMode.TwoWay
        b.StringFormat = "N2"
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtWidth.SetBinding(TextBox.TextProperty, b)
    End Sub

    Private Sub bindingHeight()
        Dim b As New Binding("Height")
        b.Mode = BindingMode.TwoWay
        b.StringFormat = "N2"
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtHeight.SetBinding(TextBox.TextProperty, b)
    End Sub

    Private Sub bindingLength()
        Dim b As New Binding("Length")
        b.Mode = BindingMode.TwoWay
        b.StringFormat = "N2"
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtLength.SetBinding(TextBox.TextProperty, b)
    End Sub

    Private Sub bindingEAN()
        Dim b As New Binding("EAN")
        b.Mode = BindingMode.TwoWay
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtEAN.SetBinding(TextBox.TextProperty, b)
    End Sub

    ''' <summary>
    ''' IsChecked is tied to the column, so ticking the box writes a Boolean straight into the row.
    ''' </summary>
    Private Sub bindingLotReq()
        Dim b As New Binding("LotReq")
        b.Mode = BindingMode.TwoWay
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        chkLotNoReq.SetBinding(ToggleButton.IsCheckedProperty, b)
    End Sub

    Private Sub bindingSerReq()
        Dim b As New Binding("SerReq")
        b.Mode = BindingMode.TwoWay
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        chkSerNoReq.SetBinding(ToggleButton.IsCheckedProperty, b)
    End Sub

    Private Sub bindingBuildBuy()
        Dim b As New Binding("BuildBuy")
        b.Mode = BindingMode.TwoWay
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        chkBuildBuy.SetBinding(ToggleButton.IsCheckedProperty, b)
    End Sub

    Private Sub bindingNonStock()
        Dim b As New Binding("NonStock")
        b.Mode = BindingMode.TwoWay
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        chkServiceItem.SetBinding(ToggleButton.IsCheckedProperty, b)
    End Sub

    ''' <summary>
    ''' Picking an entry from the recent list loads it. AddedItems(0) is the newly selected number.
    ''' </summary>
    Private Sub cmbSearchIndex_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)

        If _initialized = 0 Then
            Exit Sub
        End If

        If e.AddedItems.Count > 0 Then
            getItemSetUp(e.AddedItems.Item(0).ToString)
        End If

        'Handles the event completely
        e.Handled = True

    End Sub
    Private Sub cmbSearchIndex_Keydown(ByVal sender As Object, ByVal e As KeyEventArgs)

        If _initialized = 0 Then
            Exit Sub
        End If

        ' In WPF Key.Return and Key.Enter are the same value, so this test reacts to the Enter key
        ' alone.
        If (e.Key = Key.Enter) Or (e.Key = Key.Return) Or (e.Key = Key.Enter) Then
            getItemSetUp(cmbSearchIndex.Text)
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Loads whatever is typed in the search box. Unlike the combo handlers, it has no _initialized
    ''' check.
    ''' </summary>
    Private Sub btnFind_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getItemSetUp(cmbSearchIndex.Text)

    End Sub

    ''' <summary>
    ''' Opens the advanced search dialog and loads its result only when the dialog returns OK and
    ''' its find flag is set. The dialog is disposed in either case.
    ''' </summary>
    Private Sub btnViewAdditionalSearch_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim f As New frmInvSearch1
        f.ShowDialog()
        If (f.DialogResult = System.Windows.Forms.DialogResult.OK) AndAlso f.find = True Then
            getItemSetUp(f.findItem)
        End If
        f.Dispose()

    End Sub

    ''' <summary>
    ''' Switches the page to new-record mode. Settings are written out before the data set and
    ''' DataContext are cleared.
    ''' </summary>
    Private Sub btnNewRecord_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' With KeepAlive False, WPF navigation does not keep this page instance in its history.
        KeepAlive = False
        writetoRegistry()

        Me.dsIndex.Clear()
        Me.DataContext = Nothing
        m_itemno = "newrecordmode"
        modeSetup(m_itemno)
        setImage(0)
        Me.readSubHeader()

    End Sub

    ''' <summary>
    ''' Refresh does nothing for a new record beyond resetting the dates and KeepAlive.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.fromDate = Now
        Me.tillDate = Now

        KeepAlive = False
        If m_itemno = "newrecordmode" Then
            Exit Sub
        End If


        ' Clears the warehouse rows, the warehouse index cache and the combo source so they are
        ' filled again for the reloaded item.
        Me.dtSilo.Clear()

        AttributeCache.clearWarehouseIndexCaches()
        Me.cmbWarehouseIndex.ItemsSource = Nothing

        writetoRegistry()

        modeSetup(m_itemno)
        Me.getItemSetUp(m_itemno)

    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        stdprint()

    End Sub
    ''' <summary>
    ''' Prints the content of the selected tab. Tabs not handled here print nothing.
    ''' </summary>
    Private Sub stdprint()

        Dim tb As TabItem = tab1.SelectedItem

        If tb.Name = "TabPageDetails" Then
            PrintDetails()

        ElseIf tb.Name = "TabPageWarehouses" Then
            Dim pg As New PrintGrids()
            ' The columns are hidden on a copy, so the grid on screen keeps its own columns.
            pg.SourceTable = dtSilo.Copy
            pg.SourceTable.Columns("Reserved").ColumnMapping = MappingType.Hidden
            pg.SourceTable.Columns("PickList").ColumnMapping = MappingType.Hidden
            pg.SourceTable.Columns("Type").ColumnMapping = MappingType.Hidden
            pg.SourceTable.Columns("LastUpdated").ColumnMapping = MappingType.Hidden

            ' The LotNo column is printed only if at least one row has a non-empty lot number. For
            ' example, rows with "" and "L1" keep it, while rows that are all "" hide it.
            Dim lotno As Boolean = False
            For i = 0 To pg.SourceTable.Rows.Count - 1
                If pg.SourceTable.Rows(i).Item("LotNo") <> "" Then
                    lotno = True
                End If
            Next

            If lotno = False Then
                pg.SourceTable.Columns("LotNo").ColumnMapping = MappingType.Hidden
            End If
            pg.PrintDatatable("Item Warehouse Details", txtSelectedItem.Text & "  " & txtSelectedItemDesc.Text, "", txtCaptionText.Text, False, True)
        ElseIf tb.Name = "TabPageProduction" Then
            PrintProduction()


        ElseIf tb.Name = "TabPageRequirements" Then
            Dim pg As New PrintGrids()

            ' Both order tabs print dsRecords.Tables(0), with their own label used as the
            ' subtitle.
            pg.SourceTable = dsRecords.Tables(0).Copy
            pg.PrintDatatable(tb.Header, txtSelectedItem.Text & "  " & txtSelectedItemDesc.Text, lblCurrentOrders.Text, "", False, True)

        ElseIf tb.Name = "TabPageSalesOrders" Then
            Dim pg As New PrintGrids()

            pg.SourceTable = dsRecords.Tables(0).Copy
            pg.PrintDatatable(tb.Header, txtSelectedItem.Text & "  " & txtSelectedItemDesc.Text, lblCurrentOrdersSales.Text, "", False, True)


        End If

    End Sub
    Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        stdexcel()

    End Sub
    ''' <summary>
    ''' Sends the selected tab's table to Excel. The warehouse tab exports a copy, while the order
    ''' tabs pass dsRecords.Tables(0) itself.
    ''' </summary>
    Private Sub stdexcel()
        Dim tb As TabItem = tab1.SelectedItem

        If tb.Name = "TabPageWarehouses" Then
            Dim dt As New DataTable
            dt = dtSilo.Copy
            Dim clex As New ExcelPrintData
            clex.CopyToExcel(dt, "")

        ElseIf tb.Name = "TabPageBuildPurch" Then
        ElseIf tb.Name = "TabPageRequirements" Then
            Dim clex As New ExcelPrintData
            clex.CopyToExcel(dsRecords.Tables(0), "")
        ElseIf tb.Name = "TabPageSalesOrders" Then
            Dim clex As New ExcelPrintData
            clex.CopyToExcel(dsRecords.Tables(0), "")
        End If

    End Sub
    ''' <summary>
    ''' Shows a print preview of the item details. The PrintDetails_PrintPage handler draws each
    ''' page.
    ''' </summary>
    Private Sub PrintDetails()

        Dim pdoc As New System.Drawing.Printing.PrintDocument
        pdoc.DefaultPageSettings.Landscape = False
        pdoc.DocumentName = Me.Title
        AddHandler pdoc.PrintPage, AddressOf PrintDetails_PrintPage

        Dim printPreviewDialog As New VR.PrintPreview.EnhancedPrintPreviewDialog()
        printPreviewDialog.Document = pdoc
        ' The preview is sized to 65% of the primary screen, so a 1920 by 1080 screen gives a
        ' dialog of 1248 by 702.
        printPreviewDialog.Width = CInt(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65)
        printPreviewDialog.Height = CInt(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65)
        printPreviewDialog.PrintPreviewControl.Zoom = 1.0
        Dim dr As System.Windows.Forms.DialogResult = printPreviewDialog.ShowDialog()

        If dr = System.Windows.Forms.DialogResult.OK Then
            ' The preview has already run the page handler, so the phase and page counters are
            ' reset before a real print starts again from the first page.
            _loadingPhase = 0
            _pageCount = 0
            pdoc.Print()
        End If
        printPreviewDialog.Dispose()
        pdoc.Dispose()

    End Sub



End Class
