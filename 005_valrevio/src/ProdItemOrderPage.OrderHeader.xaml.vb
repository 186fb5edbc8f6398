' Loads one production order into this page and keeps the page's controls, the line list and a
' most-recent-first search history in step with it. The search combo's events set m_RecordID or
' m_RecordNo and call getHeader, which fetches the data through getHeaderDB. It then reads the
' header from _dataSet table 0, the lines from table 1, and an optional IsCurrent flag from table
' 2. readSubheader then enables, hides or freezes controls according to whether the record is
' current, completed or not found. _bomLoadState works as an event gate: while it is 0, the
' selection handlers ignore changes that code makes to the combos. Option Compare Text makes
' string comparisons in this file case-insensitive.
Option Compare Text

Imports System.Management
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports valrevio.ServiceReference1
Imports pelrirex
Imports pelrirex.Strings1
Imports mireto.Functions1
Imports cs_functions.Functions2

Partial Public Class ProdItemOrderPage
    Inherits System.Windows.Controls.Page


    ' Flags


    Private Sub loadOEStat99()

        ' Hands dtSearchHistory, the index combo and this page's Name to the settings helper. The
        ' other methods here then rewrite dtSearchHistory rows as records are found or missed.
        settings.loadSearchIndexTable(dtSearchHistory, cmbSearchIndex, Me.Name)

    End Sub
    Private Sub loadStatus()
        ' With SelectedValuePath set to StatusID, getHeader can select a status by assigning a
        ' StatusID. The change handler reads StatusTable.Rows at the combo's SelectedIndex, so the
        ' view and the table rows are taken to be in the same order.
        With cmbStatus
            .SelectedValuePath = "StatusID"
            .ItemsSource = StatusTable.defaultview
        End With
    End Sub

    Private Sub cmbStatus1_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)

        ' A state of 0 means code is filling controls, so the change is not treated as a user
        ' status update.
        If _bomLoadState = 0 Then
            e.Handled = True
            Exit Sub
        End If

        ' A header with BuildBuy = 1 that is not yet OrderLoaded cannot change status. And is not
        ' short-circuiting, so both fields are read.
        If _dataSet.Tables(0).Rows(0)("BuildBuy") = 1 And _dataSet.Tables(0).Rows(0)("OrderLoaded") = False Then
            System.Windows.MessageBox.Show("Update Status cancelled. Purchased Lines must be Printed / Issued", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            ' The combo is reset to the stored StatusID with events gated off, so the reset does
            ' not re-enter this handler and show the message again.
            _bomLoadState = 0
            cmbStatus.SelectedValue = _dataSet.Tables(0).Rows(0)("StatusID")
            _bomLoadState = 1
            e.Handled = True
            Exit Sub
        End If

        ' Pending edits must pass validation before the status check and save run.
        If Not ValidateUpdates() Then
            e.Handled = True
            Exit Sub
        End If


        If Not validateStatusUpdate(
               StatusTable.Rows(cmbStatus.SelectedIndex)("StatusID")) Then
            System.Windows.MessageBox.Show("Invalid Status", Title, MessageBoxButton.OK)
            e.Handled = True
            Exit Sub
        End If

        ' Saving first and then reloading makes the controls show what was stored, not what the
        ' user picked.
        updateRecord()
        getHeader()

        e.Handled = True

    End Sub


    Private Sub cmbReject_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        ' Marking the routed event handled stops it from bubbling to handlers on parent elements.
        e.Handled = True
    End Sub

    Private Sub cmbSearchIndex_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        If _bomLoadState = 0 Then Exit Sub
        ' Only a pick from the open dropdown loads a record. Selection changes caused by replacing
        ' ItemsSource or by typing are ignored.
        If Not cmbSearchIndex.IsDropDownOpen Then Exit Sub ' Don't want to populate when changing ItemSource

        m_RecordID = cmbSearchIndex.SelectedValue
        ' Clearing the work order leaves the picked record ID as the only key carried into
        ' getHeader.
        m_WorkOrderID = 0
        getHeader()
        e.Handled = True
    End Sub

    Private Sub cmbSearchIndex_KeyDown(sender As Object, e As KeyEventArgs)
        If _bomLoadState = 0 Then Exit Sub
        ' Key.Return and Key.Enter share one value, so this test matches the Enter key alone.
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Enter Then
            ' Typed text is treated as a record number, so both IDs are zeroed before the lookup.
            m_RecordID = 0
            m_WorkOrderID = 0
            m_RecordNo = cmbSearchIndex.Text
            getHeader()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Deleting a row and accepting changes removes it from Rows and shifts the later indices. The
    ''' loop therefore stops at the first hit and a recursive call rescans from the start, and
    ''' recursion ends when a full pass deletes nothing. Example: KeyIDs 5, null, 5 with KeyID 5
    ''' take four calls and remove all three rows. Rows with a null KeyID are removed whatever KeyID
    ''' is passed. The result is True in every case.
    ''' </summary>
    Private Function removeItemSearchValue(ByVal KeyID As Int32) As Boolean

        ' remove existing record from history
        For i = 0 To dtSearchHistory.Rows.Count - 1


            ' The null test comes first because comparing DBNull with an integer throws.
            If IsDBNull(dtSearchHistory.Rows(i)("KeyID")) Then
                dtSearchHistory.Rows(i).Delete()
                dtSearchHistory.AcceptChanges()
                Call removeItemSearchValue(KeyID) ' call recursively

                Exit For
            End If

            If (dtSearchHistory.Rows(i)("KeyID")) = KeyID Then
                dtSearchHistory.Rows(i).Delete()
                dtSearchHistory.AcceptChanges()
                Call removeItemSearchValue(KeyID) ' call recursively

                Exit For
            End If

        Next

        Return True

    End Function

    Private Sub getHeader()

        Try

            ' m_hdrLoad marks a fresh load for readSubheader's AcceptChanges. m_recordFound starts
            ' True and is read back after getHeaderDB to choose the found or reset branch.
            m_hdrLoad = True
            m_recordFound = True

            getHeaderDB()

            ' A record counts as current unless a third table with at least one row says
            ' otherwise.
            m_isCurrent = True
            If _dataSet.Tables.Count = 3 Then
                If _dataSet.Tables(2).Rows.Count > 0 Then
                    m_isCurrent = _dataSet.Tables(2).Rows(0)("IsCurrent")
                End If
            End If

            setMode1(m_isCurrent)
            txtItemNumber.Foreground = Brushes.Black

            If m_recordFound Then
                btnReinstate1.Visibility = Visibility.Hidden

                ' The header row supplies the page keys, so a lookup by number also yields the
                ' RecordID used for the history entry.
                m_WorkOrderID = _dataSet.Tables(0).Rows(0)("WorkOrderID")
                m_RecordNo = _dataSet.Tables(0).Rows(0)("RecordNo")
                m_RecordID = _dataSet.Tables(0).Rows(0)("RecordID")
                m_WorkOrderID = _dataSet.Tables(0).Rows(0)("WorkOrderID")

                txtSelectedJobNo.Background = Brushes.White
                txtSelectedJobNo.Foreground = Brushes.Gray
                txtSelectedJobNo.ToolTip = Strings1.RecordFound()
                txtSelectedJobNo.Text = m_RecordNo
                txtItemNumber.Text = _dataSet.Tables(0).Rows(0)("ItemNumber") + "    " +
                                _dataSet.Tables(0).Rows(0)("ItemDesc")
                txtItemNumber.Tag = _dataSet.Tables(0).Rows(0)("ItemNumber")

                If _dataSet.Tables(0).Rows(0)("OrderSourceID") = OrderSource.DirectBackOrder Then
                    chkDirectBackOrder.IsChecked = True
                Else
                    chkDirectBackOrder.IsChecked = False
                End If

                ' Events stay off through the history rewrite and the control filling, so the
                ' status and search handlers cannot fire a save or a reload. They are turned back
                ' on once DataContext is set.
                _bomLoadState = 0 ' Turn events off
                ' add to search listing and insert into index
                removeItemSearchValue(m_RecordID)
                ' Old entries for this record are removed and the new row goes in at index 0. The
                ' list therefore holds one entry per KeyID, with the latest record first.
                Dim newRow As DataRow = dtSearchHistory.NewRow()

                newRow("KeyID") = m_RecordID
                newRow("LineNo") = m_RecordNo
                newRow("Account") = txtItemNumber.Text

                dtSearchHistory.Rows.InsertAt(newRow, 0)
                dtSearchHistory.AcceptChanges()
                cmbSearchIndex.Text = ""

                ' Status and reserve flags are loaded only for current records; for a completed
                ' record these two controls keep whatever they held before.
                If m_isCurrent Then

                    m_initialStatusID = _dataSet.Tables(0).Rows(0)("StatusID")
                    cmbStatus.SelectedValue = _dataSet.Tables(0).Rows(0)("StatusID")

                    chkReserveLine.IsChecked = _dataSet.Tables(0).Rows(0)("reservLine")

                End If


                ' BuildBuy is numeric (it is compared with 1 elsewhere), so it is converted for
                ' the checkbox.
                chkBuildBuy.IsChecked = Convert.ToBoolean(_dataSet.Tables(0).Rows(0)("BuildBuy"))
                chkBatch.IsChecked = _dataSet.Tables(0).Rows(0)("Batch")
                txtParentJobNo.Text = _dataSet.Tables(0).Rows(0)("ParentJobNo") ' Header
                txtOrderSource.Text = _dataSet.Tables(0).Rows(0)("ParentItem") ' Header

                ' Binding the header view as DataContext lets XAML bindings read the header
                ' fields.
                DataContext = _dataSet.Tables(0).DefaultView
                _bomLoadState = 1

                MainListView.ItemsSource = _dataSet.Tables(1).DefaultView


                Dim selnCol As GridViewColumn
                ' Columns are found by fixed position: 5 for selection, 6 for lot and 7 for
                ' serial. Reordering the GridView columns would resize the wrong ones. A width of
                ' 0 hides a column. Column 5 is hidden for direct back orders and is 95 wide
                ' otherwise.
                selnCol = CType(MainListView.View, GridView).Columns(5)
                If _dataSet.Tables(0).Rows(0)("OrderSourceID") = OrderSource.DirectBackOrder Then
                    selnCol.Width = 0
                Else
                    selnCol.Width = 95
                End If


                Dim seriCol As GridViewColumn
                seriCol = CType(MainListView.View, GridView).Columns(7)
                ' The serial and lot columns are 115 wide only when at least one line carries an
                ' ID above 0.
                If hasSerialID() Then
                    seriCol.Width = 115
                Else
                    seriCol.Width = 0
                End If

                Dim lotCol As GridViewColumn
                lotCol = CType(MainListView.View, GridView).Columns(6)
                If hasLotID() Then
                    lotCol.Width = 115
                Else
                    lotCol.Width = 0
                End If

                txtCaptionText.Text = "Completed Records: " + MainListView.Items.Count.ToString

                setPageTitle1(m_isCurrent, _dataSet.Tables(0).Rows(0)("OrderSourceID"), _dataSet.Tables(0).Rows(0)("Batch"))

                If btnReinstate1.IsVisible Then btnReinstate1.Visibility = Visibility.Hidden
            Else
                'Reset
                Title = "Production Order Record"
                ' On a miss, the history entry for the stale ID is removed with events off, and
                ' then the keys are cleared.
                WindowTitle = "Production Order Record"
                _bomLoadState = 0
                removeItemSearchValue(m_RecordID)
                _bomLoadState = 1
                m_RecordNo = ""
                m_RecordID = 0
                chkDirectBackOrder.IsChecked = False

                txtSelectedJobNo.Background = Brushes.Yellow
                txtSelectedJobNo.ToolTip = Strings1.RecordNotFound
                ' The not-found tooltip string doubles as the displayed text.
                txtSelectedJobNo.Text = txtSelectedJobNo.ToolTip
                txtItemNumber.Text = ""
                txtBoMJobNosCount.Text = ""
                txtParentJobNo.Text = ""
                txtOrderSource.Text = ""
                txtOrderQty1.Text = 0
                toolBar1.IsEnabled = False
                setStockControlButtonsVisibilityMode(False)
                txtCaptionText.Text = Strings1.RecordNotFound
            End If

            Dim ti As TabItem

            ti = MainTabControl.SelectedItem
            ' The selected tab is reloaded in both branches, so it also shows the cleared state
            ' after a miss.
            loadPage(ti.Name, ti.Header)

        Catch ex As System.Exception
            ' An exception after events were switched off would otherwise leave every handler
            ' ignoring user input.
            _bomLoadState = 1 ' Turn events back on
            Dim msg As String = Title + " , Error - Unable to load index  "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

    End Sub

    Private Sub readSubheader(ByVal mode As Boolean)

        ' Configures the controls for three states: current and found, completed and found, and
        ' not found.
        If m_isCurrent And m_recordFound Then

            ' When the header row carries unsaved edits, m_hdrLoad is left as it was. If it is
            ' False, the AcceptChanges below is skipped and those edits stay pending.
            If _dataSet.Tables(0).Rows(0).RowState <> DataRowState.Modified Then m_hdrLoad = True


            chkOrderLoaded1.IsChecked = _dataSet.Tables(0).Rows(0)("OrderLoaded")
            setlblOrderQtyCurrentTag()

            setPurchasePageVisibility(m_isCurrent, _dataSet.Tables(0).Rows(0)("BuildBuy"))

            setStockIssuePageVisibility(
                _dataSet.Tables(0).Rows(0)("OrderSourceID"))
            txtBoMJobNosCount.Text = _dataSet.Tables(0).Rows(0)("BOMOnOrderCount").ToString
            ' Quantity still to make is OrQty minus RINVQty. For example, 10 ordered with 4
            ' reserved from inventory shows 6.
            txtOrderQty1.Text = (_dataSet.Tables(0).Rows(0)("OrQty") - _dataSet.Tables(0).Rows(0)("RINVQty")).ToString
            toolBar1.IsEnabled = True
            setStockControlButtonsEnabledMode1(True)

            ' Accepting changes resets row states after a load, so later RowState checks see only
            ' edits made afterwards.
            If m_hdrLoad Then
                _dataSet.AcceptChanges()
                _dataSet.AcceptChanges()
                m_hdrLoad = False
            End If

            ' A direct back order shows Batch in place of Reserve, hides the stock buttons and
            ' skips the freeze checks below.
            If _dataSet.Tables(0).Rows(0)("OrderSourceID") = OrderSource.DirectBackOrder Then
                chkReserveLine.Visibility = Visibility.Hidden
                chkBatch.Visibility = Visibility.Visible
                setStockControlButtonsVisibilityMode(False)
                lblParent.TextDecorations = Nothing
            Else
                chkReserveLine.Visibility = Visibility.Visible
                setStockControlButtonsVisibilityMode(True)
                chkBatch.Visibility = Visibility.Hidden

                ' Any reservation shows De-Reserve. When inventory covers the whole order (e.g.
                ' OrQty 5, RINVQty 5), nothing is left to make. The toolbar is disabled, a caption
                ' is set for the stock or direct issue source, and the method returns before the
                ' serial and lot notes.
                If _dataSet.Tables(0).Rows(0)("RQty") + _dataSet.Tables(0).Rows(0)("RINVQty") > 0 Then
                    btnDeReserveStock.Visibility = Visibility.Visible

                    ' Stock Issue Line
                    If (_dataSet.Tables(0).Rows(0)("OrQty") - _dataSet.Tables(0).Rows(0)("RINVQty")) = 0 Then
                        btnStockOrder.Visibility = Visibility.Hidden
                        toolBar1.IsEnabled = False

                        If _dataSet.Tables(0).Rows(0)("OrderSourceID") = OrderSource.StockIssue Then
                            txtCaptionText.Text = "Ship or Issue Stock"
                        ElseIf _dataSet.Tables(0).Rows(0)("OrderSourceID") = OrderSource.DirectIssue Then
                            txtCaptionText.Text = "Issue Stock"
                        End If

                        Exit Sub
                    End If
                Else
                    btnDeReserveStock.Visibility = Visibility.Hidden
                End If

                lblParent.TextDecorations = TextDecorations.Underline
                btnUpdateConvertToStockOrder.Visibility = Visibility.Visible

                ' Non-stock items disable the stock buttons, but the checks below still run.
                If _dataSet.Tables(0).Rows(0)("NonStock") Then setStockControlButtonsEnabledMode1(False)

                ' A StockOrderX line freezes everything except De-Reserve, and a Picked line
                ' freezes everything. Both return before the serial and lot notes.
                If _dataSet.Tables(0).Rows(0)("StockOrderX") Then
                    toolBar1.IsEnabled = False
                    setStockControlButtonsEnabledMode1(False)
                    btnDeReserveStock.IsEnabled = True 'DeReserve Here
                    txtCaptionText.Text = "Line frozen till Batch Completes / Line De-Reserved "
                    Exit Sub
                ElseIf _dataSet.Tables(0).Rows(0)("StatusID") = Status.Picked Then
                    toolBar1.IsEnabled = False
                    setStockControlButtonsEnabledMode1(False)
                    txtCaptionText.Text = "Line Status frozen till Pick Operation completes. To UnPick, goto to Sales Order Line "
                    Exit Sub
                End If


            End If

            ' The serial and lot notes are appended to whatever caption is already showing.
            If _dataSet.Tables(0).Rows(0)("SerReq") Then
                txtCaptionText.Text = txtCaptionText.Text + "   Serial No Required on Completion  "
            End If

            If _dataSet.Tables(0).Rows(0)("LotReq") Then
                txtCaptionText.Text = txtCaptionText.Text + "    Lot No Required on Completion  "
            End If


        ElseIf Not m_isCurrent And m_recordFound Then ' Completed record
            ' A completed record passes 1 or 0 from its lines for purchase visibility, and
            ' OrderSource.StockOrder in place of the row's own source.
            chkOrderLoaded1.IsChecked = True
            setlblOrderQtyCompletedTag()
            setPurchasePageVisibility(m_isCurrent, hasSomePurchaseLinesCompleted)
            setStockIssuePageVisibility(OrderSource.StockOrder)
            chkReserveLine.Visibility = Visibility.Visible
            chkBatch.Visibility = Visibility.Visible
        Else
            chkOrderLoaded1.IsChecked = True
            setlblOrderQtyCompletedTag()
            setPurchasePageVisibility(m_isCurrent, hasSomePurchaseLinesCompleted)
            setStockIssuePageVisibility(OrderSource.StockOrder)
            chkReserveLine.Visibility = Visibility.Visible
            chkBatch.Visibility = Visibility.Visible

            ' The not-found branch shows Reinstate only when m_WorkOrderID still holds a positive
            ' ID.
            If m_WorkOrderID > 0 Then btnReinstate1.Visibility = Visibility.Visible

        End If


    End Sub

    ''' <summary>
    ''' Returns 1 at the first line with BuildBuy = 1, or 0 when there is none, including when the
    ''' table has no rows.
    ''' </summary>
    Private Function hasSomePurchaseLinesCompleted() As Int32

        For i = 0 To _dataSet.Tables(1).Rows.Count - 1
            If _dataSet.Tables(1).Rows(i)("BuildBuy") = 1 Then
                Return (1)
            End If
        Next

        Return 0

    End Function
    Private Function hasLotID() As Boolean
        ' The result is assigned to the function name and defaults to False, so an empty line
        ' table gives False. The serial and batch checks below work the same way.
        hasLotID = False
        For i = 0 To _dataSet.Tables(1).Rows.Count - 1
            If _dataSet.Tables(1).Rows(i)("LotID") > 0 Then
                hasLotID = True
                Exit For
            End If
        Next

    End Function

    Private Function hasSerialID() As Boolean
        hasSerialID = False
        For i = 0 To _dataSet.Tables(1).Rows.Count - 1
            If _dataSet.Tables(1).Rows(i)("SerialID") > 0 Then
                hasSerialID = True
                Exit For
            End If
        Next
    End Function

    Private Function hasBatchID() As Boolean
        hasBatchID = False
        For i = 0 To _dataSet.Tables(1).Rows.Count - 1
            If _dataSet.Tables(1).Rows(i)("BatchID") > 0 Then
                hasBatchID = True
                Exit For
            End If
        Next
    End Function


    Private Sub setStockIssuePageVisibility(ByVal OrderSourceID As Int32)

        ' The issue tab is visible only for source IDs above 100: 101 shows it, 100 collapses it.
        If OrderSourceID > 100 Then
            TabPageIssueStock.Visibility = Visibility.Visible
        Else
            TabPageIssueStock.Visibility = Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' Builds the quantity label from Runs. The order figure comes first, then the optional
    ''' reserve, completed, reserved and issued parts, then the unit and the PO-unit conversion. The
    ''' "On Order: " prefix run is added last, in front of the figure.
    ''' </summary>
    Private Sub setlblOrderQtyCurrentTag()
        Dim r0, r1, r2, r3, r4, r5, r8 As Run

        lblOrderQty.Inlines.Clear()

        If _dataSet.Tables(0).Rows.Count = 0 Then
            ' With no header row, plain text replaces the runs and the tooltip is cleared.
            lblOrderQty.Text = "On Order: " + 0.ToString
            lblOrderQty.ToolTip = Nothing
            Exit Sub
        End If

        Dim QtyOffset As Int32

        r0 = New Run("On Order: ")
        r0.Foreground = Brushes.Black
        QtyOffset = _dataSet.Tables(0).Rows(0)("OrQty")
        ' A negative OrQty is shown as 0, and the Int32 conversion rounds a fractional OrQty.
        If QtyOffset < 0 Then QtyOffset = 0
        r2 = New Run(Convert.ToDecimal(QtyOffset).ToString("N0"))
        r2.Foreground = Brushes.DarkBlue
        r2.FontWeight = FontWeights.DemiBold
        lblOrderQty.Inlines.Add(r2)


        If _dataSet.Tables(0).Rows(0)("RINVQty") > 0 Then
            r1 = New Run("   Stock Reserve: ")
            r1.Foreground = Brushes.Gray
            r1.Foreground = Brushes.Gray
            r1.FontStyle = FontStyles.Italic
            r4 = New Run(Convert.ToDecimal(_dataSet.Tables(0).Rows(0)("RINVQty")).ToString("N0"))
            r4.Foreground = Brushes.DarkGray
            r4.FontWeight = FontWeights.DemiBold
            lblOrderQty.Inlines.Add(r1)
            lblOrderQty.Inlines.Add(r4)
        End If

        If getCompletedQty() > 0 Then
            r3 = New Run("   Completed: ")
            r3.Foreground = Brushes.Black
            r5 = New Run(Convert.ToDecimal(getCompletedQty()).ToString("N0"))
            r5.Foreground = Brushes.DarkGray
            r5.FontWeight = FontWeights.DemiBold
            lblOrderQty.Inlines.Add(r3)
            lblOrderQty.Inlines.Add(r5)
        End If

        If _dataSet.Tables(0).Rows(0)("RQty") > 0 Then
            Dim r6 As Run
            r6 = New Run("   Reserved: ")
            r6.Foreground = Brushes.Black
            r6.Foreground = Brushes.DarkGray
            r6.FontStyle = FontStyles.Italic
            r8 = New Run(Convert.ToDecimal(_dataSet.Tables(0).Rows(0)("RQty")).ToString("N0"))
            r8.Foreground = Brushes.DarkGray
            r8.FontWeight = FontWeights.DemiBold
            lblOrderQty.Inlines.Add(r6)
            lblOrderQty.Inlines.Add(r8)
        End If

        If _dataSet.Tables(0).Rows(0)("IssueQty") > 0 Then
            Dim r7, r9 As Run
            r7 = New Run("   Issued: ")
            r7.Foreground = Brushes.Black
            r7.FontStyle = FontStyles.Italic
            r7.Foreground = Brushes.DarkGray
            r9 = New Run(Convert.ToDecimal(_dataSet.Tables(0).Rows(0)("IssueQty")).ToString("N0"))
            r9.Foreground = Brushes.DarkGray
            r9.FontWeight = FontWeights.DemiBold
            lblOrderQty.Inlines.Add(r7)
            lblOrderQty.Inlines.Add(r9)
        End If

        ' r1 and r4 are reused for the unit runs. The earlier runs are already in Inlines, so
        ' reassigning these variables leaves them unchanged.
        r1 = New Run("     Unit: ")
        r1.Foreground = Brushes.Black

        lblOrderQty.Inlines.Add(r1)
        r4 = New Run(_dataSet.Tables(0).Rows(0)("UnitSKU"))
        r4.Foreground = Brushes.DarkBlue
        r4.FontWeight = FontWeights.DemiBold
        lblOrderQty.Inlines.Add(r4)

        ' When the PO unit differs from the stock unit, the open quantity is also shown in PO
        ' units. For example, OrQty 30, RINVQty 6 and uomMultiple 12 display "(12 EA)" and 2.00.
        If _dataSet.Tables(0).Rows(0)("uomMultiple") <> 1 Then
            Dim r10, r11, r12, r13, r14 As Run
            r10 = New Run("  PO Unit: ")
            r10.Foreground = Brushes.DarkGray
            lblOrderQty.Inlines.Add(r10)

            r11 = New Run(_dataSet.Tables(0).Rows(0)("UnitOrder"))
            r11.Foreground = Brushes.Black
            lblOrderQty.Inlines.Add(r11)

            r12 = New Run(" (" + Convert.ToDecimal(_dataSet.Tables(0).Rows(0)("uomMultiple")).ToString("N0") + " " +
                          _dataSet.Tables(0).Rows(0)("UnitSKU") + ")")
            r12.Foreground = Brushes.Gray
            lblOrderQty.Inlines.Add(r12)

            r14 = New Run("   On Order: ")
            r14.Foreground = Brushes.DarkGray
            lblOrderQty.Inlines.Add(r14)

            r13 = New Run(Convert.ToDecimal((_dataSet.Tables(0).Rows(0)("OrQty") - _dataSet.Tables(0).Rows(0)("RINVQty")) /
                                            _dataSet.Tables(0).Rows(0)("uomMultiple")).ToString("N2"))
            r13.Foreground = Brushes.Black
            lblOrderQty.Inlines.Add(r13)

        End If

        lblOrderQty.Tag = lblOrderQty.Text
        ' InsertBefore places the prefix r0 directly ahead of r2, which is the first inline, so
        ' the prefix ends up at the front. Tag is set before this insert.
        lblOrderQty.Inlines.InsertBefore(r2, r0)

    End Sub

End Class
