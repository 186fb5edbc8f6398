' Shows one production or purchase order line and lets the user open related pages, delete the
' line, or complete it, with child BOM orders and a change log in list views. The first row of the
' first table in _dataSet is the line header, and its flags decide which prompts and dialogs
' completion shows. Completion asks for the quantity, optional rejects, a stock location or lot,
' and serial numbers, builds a receiving DataTable from them and sends it to the service. Every
' service call opens a channel, makes one call and closes the channel. Delete and complete do
' nothing until m_recordFound is set. Option Compare Text makes string comparisons in this file
' case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports System.Data
Imports System.Windows.Controls.Primitives
Imports System.ServiceModel
Imports gartara
Imports pelrirex
Imports mireto

Partial Public Class ProdItemOrderPage
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' When this is 0, loadChildOrders returns at once and leaves the BOM list views unchanged.
    ''' </summary>
    Private _bomLoadState As Integer
    ''' <summary>
    ''' Key of the line being shown; it is sent to the delete and change-log calls and written as
    ''' JobNoID on each receiving row, and 0 blocks the additional-details link.
    ''' </summary>
    Private m_RecordID As Integer
    ''' <summary>
    ''' Order key used to load the BOM report, to open the sales order line, and to open the
    ''' component page.
    ''' </summary>
    Private m_WorkOrderID As Integer
    Private m_isCurrent As Boolean
    ''' <summary>
    ''' Guards delete and completion so neither runs before a line has been loaded.
    ''' </summary>
    Private m_recordFound As Boolean


    ''' <summary>
    ''' Opens another instance of this page for the line id held in the clicked TextBlock's Tag;
    ''' KeepAlive keeps this instance in the journal so Back returns to it with its state, and the
    ''' dark red colour marks the link as visited.
    ''' </summary>
    Private Sub MouseUp_HyperBatchNo(ByVal sender As Object, _
        ByVal e As System.Windows.Input.MouseButtonEventArgs)

        KeepAlive = True
        Dim linkText As TextBlock = CType(e.Source, TextBlock)

        Dim myNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim p As New ProdItemOrderPage(0, CInt(linkText.Tag))
        myNavigationService.Navigate(p)
        linkText.Foreground = System.Windows.Media.Brushes.DarkRed

    End Sub

    Private Sub MouseUp_HyperLinkSerialNo(ByVal sender As Object, _
        ByVal e As System.Windows.Input.MouseButtonEventArgs)

        KeepAlive = True
        Dim linkText As TextBlock = CType(e.Source, TextBlock)

        Dim myNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim p As New InventorySerialRecordPage(CInt(linkText.Tag))
        myNavigationService.Navigate(p)
        linkText.Foreground = System.Windows.Media.Brushes.DarkRed

    End Sub

    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs)
        If Not m_recordFound Then Exit Sub
        Dim msg As String = ""
        ' BuildBuy = 1 marks a purchased line, so the confirmation also reminds the user to cancel
        ' the order with the supplier.
        If _dataSet.Tables(0).Rows(0).Item("BuildBuy") = 1 Then ' PURCHASE CHECKS
            msg = MessageBox.Show("Delete this purchase Line? Purchase Orders must be cancelled with the supplier as well", "Line Update", MessageBoxButton.OKCancel, MessageBoxImage.Question) ' occurence 0k 1 , cancel = 2
        Else
            msg = MessageBox.Show("Delete this Line?", "Line Update", MessageBoxButton.OKCancel, MessageBoxImage.Question) ' occurence 0k 1 , cancel = 2
        End If
        If msg = vbOK Then
            ' A positive BOMChildOrders count gives a second warning, and Cancel there stops the
            ' delete.
            If _dataSet.Tables(0).Rows(0).Item("BOMChildOrders") > 0 Then
                Dim msg2 As String = MessageBox.Show("Child orders for this Line are still open", "Line Update", MessageBoxButton.OKCancel, MessageBoxImage.Warning) ' occurence 0k 1 , cancel = 2
                If msg2 = vbCancel Then Exit Sub
            End If
            Try
                Me.Cursor = System.Windows.Input.Cursors.Wait
                Dim sr As Integer  '  no of rows
                Dim op As IOperations = ChannelFactoryOp.CreateChannel
                ' The service returns a row count, and 0 is treated as a failure at the server.
                sr = op.deleteJobNo(m_RecordID, My.Settings.UserID, m_UserS)
                CType(op, ICommunicationObject).Close()
                If sr = 0 Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer
                    Me.Cursor = System.Windows.Input.Cursors.Arrow
                    Exit Sub
                End If
                txtCaptionText.Text = Strings1.RecordDeleted
                ' After a delete the job number gets an asterisk, and the toolbar, stock buttons
                ' and change log are disabled or cleared so no further action can run against the
                ' removed line.
                txtSelectedJobNo.Text = m_RecordNo & "*"
                toolBar1.IsEnabled = False
                setStockControlButtonsEnabledMode1(False)
                lvChangeLog.ItemsSource = Nothing
                Me.Cursor = System.Windows.Input.Cursors.Arrow
            Catch ex As Exception
                Dim source As String = Me.Title & " , Error  - unable to delete Line. "
                ErrorLog.WriteMsg(source, ex, False)
            End Try
        End If
    End Sub
    Private Sub runNavigateProcessCostsMouseUp(ByVal sender As Object, _
  ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' updateCosts sets KeepAlive back to True before it navigates, so this page stays in the
        ' journal anyway.
        KeepAlive = False
        updateCosts()
    End Sub
    Private Sub runNavigateSalesOrderMouseUp(ByVal sender As Object, _
        ByVal e As System.Windows.Input.MouseButtonEventArgs)
        KeepAlive = False
        ' Only lines whose OrderSourceID is 200 or more open a sales order line; below that the
        ' click does nothing.
        If _dataSet.Tables(0).Rows(0).Item("OrderSourceID") >= 200 Then
            ' Open the sales order the line was raised from

            Dim myNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
            Dim p As New SalesOrderLinePage(m_WorkOrderID, False)
            myNavigationService.Navigate(p)
        End If
    End Sub

    ''' <summary>
    ''' Opens the cost page for the item key kept in txtItemNumber.Tag rather than the displayed
    ''' text, and always returns True.
    ''' </summary>
    Private Function updateCosts() As Boolean
        Dim myNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim p As New ItemCostPage(txtItemNumber.Tag)
        myNavigationService.Navigate(p)
        Return True
    End Function

    Private Sub runNavigateAdditionalDetailsMouseUp(ByVal sender As Object, _
   ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Nothing opens until a line is loaded; the component page receives this line's order,
        ' record, title, job number, item, quantity, source and current flag.
        If m_RecordID = 0 Then Exit Sub
        Dim myNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim p As New ProdCompItemOrderPage(m_WorkOrderID, m_RecordID, Me.Title, txtSelectedJobNo.Text, _
                                    txtItemNumber.Text, lblOrderQty.Text, _dataSet.Tables(0).Rows(0).Item("OrderSourceID"), m_isCurrent)
        myNavigationService.Navigate(p)

    End Sub

    Private Sub btnSaveNewReject_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        completeOrder(True)
    End Sub
    Private Sub btnSaveNew_Click(sender As Object, e As RoutedEventArgs)
        completeOrder(False)
    End Sub
    Private Sub completeOrder(withRejections As Boolean)
        If Not m_recordFound Then Exit Sub
        ' Reject code and quantity are cleared on each attempt so values from an earlier
        ' completion are not sent again.
        m_rejectCode = ""
        m_rejectQty = 0
        Dim reject_qty As Integer = 0
        KeepAlive = False
        ' If the user accepts the cost prompt, the cost page opens and the flag is cleared in
        ' memory, and completion stops; the next press of the button skips this prompt and
        ' completes.
        If _dataSet.Tables(0).Rows(0).Item("ReSetCostsOnOrderComp") = True Then
            Dim costMsg As String = MessageBox.Show("Update Standard Production?", "Line Update", MessageBoxButton.OKCancel, MessageBoxImage.Exclamation) ' occurence 0k 1 , cancel = 2
            If costMsg = vbOK Then
                Dim myNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
                KeepAlive = True
                Dim p As New ItemCostPage(txtItemNumber.Tag)
                myNavigationService.Navigate(p)
                _dataSet.Tables(0).Rows(0).Item("ReSetCostsOnOrderComp") = False
                Exit Sub
            End If
        End If
        ' do any data checking and data type and length checking required in this bit
        txtOrderQty1.Background = System.Windows.Media.Brushes.White
        ' Non-whole-number input turns the quantity box yellow with a hint, and nothing is sent.
        If isWholeNumber.valid(txtOrderQty1.Text) = False Then
            txtOrderQty1.ToolTip = "Enter a whole number. e.g.(1,2,3..)"
            txtOrderQty1.Background = Brushes.Yellow
            Exit Sub
        End If
        Dim qtyreceived As Integer = Convert.ToInt32(txtOrderQty1.Text)
        '  Check we are not completing a suspended BOM
        If _dataSet.Tables(0).Rows(0).Item("BOMChildOrders") > 0 Then
            Dim msg2 As String = MessageBox.Show("Child orders for this Item are still open", "Line Update", MessageBoxButton.OKCancel, MessageBoxImage.Warning) ' occurence 0k 1 , cancel = 2
            If msg2 = vbCancel Then Exit Sub
        End If
        ' Remaining quantity is OrQty minus RINVQty; with OrQty 10 and RINVQty 4, entering 7 gives
        ' the over-completion warning, and OK still goes on.
        If qtyreceived > (_dataSet.Tables(0).Rows(0).Item("OrQty") - _dataSet.Tables(0).Rows(0).Item("RINVQty")) Then
            Dim msg2 As String = MessageBox.Show("Completion greater than current order quantity", "Line Update", MessageBoxButton.OKCancel, MessageBoxImage.Warning) ' occurence 0k 1 , cancel = 2
            If msg2 = vbCancel Then Exit Sub
        End If
        ' The lot and serial prompts are warnings only, and OK continues with the completion.
        If _dataSet.Tables(0).Rows(0).Item("LotReq") Then
            Dim msg2 As String = MessageBox.Show("A Lot No must be added when selecting an inventory location", "Line Update", MessageBoxButton.OKCancel, MessageBoxImage.Warning) ' occurence 0k 1 , cancel = 2
            If msg2 = vbCancel Then Exit Sub
        End If
        If _dataSet.Tables(0).Rows(0).Item("SerReq") Then
            Dim msg2 As String = MessageBox.Show("A Serial No must be added. Quantity is now serialised ", "Line Update", MessageBoxButton.OKCancel, MessageBoxImage.Warning) ' occurence 0k 1 , cancel = 2
            If msg2 = vbCancel Then Exit Sub
        End If
        ' With rejects, the dialog supplies a reject code, a reject type from the combo's
        ' SelectedValue and a reject quantity; the received quantity is cut by the rejects, so 10
        ' entered with 3 rejected books 7.
        If withRejections Then
            ' ask user for reject quantity
            Dim p As New prod_item_add_reject_dlg(m_RecordNo, Convert.ToInt32(txtOrderQty1.Text))
            p.Top = (SystemParameters.PrimaryScreenHeight / 2) - p.Height / 2
            p.Left = (SystemParameters.PrimaryScreenWidth / 2) - p.Width / 2
            p.ShowDialog()
            If p.DialogResult = True Then
                ' retrieve values
                Dim drv As DataRowView = CType(p.cmbReject.SelectedItem, DataRowView)
                m_rejectCode = drv.Item("Code")
                ' Despite its name, reject_qty holds the combo's selected value and is written to
                ' the rjTypeID column by addNewRow.
                reject_qty = CInt(p.cmbReject.SelectedValue)
                m_rejectQty = Convert.ToInt32(p.txtRejectQty.Text)
                qtyreceived = qtyreceived - m_rejectQty
            Else
                Exit Sub
            End If
        End If

        Dim stockLocationID As Integer = 0
        Dim warehouse As String = ""
        Dim location As String = ""
        Dim msg As String
        Dim lotid As Integer
        Dim lotNo As String
        ' Non-stock items use location -1, which later gives the "Issued" caption instead of a
        ' warehouse and location.
        If _dataSet.Tables(0).Rows(0).Item("NonStock") Then stockLocationID = -1
        If _dataSet.Tables(0).Rows(0).Item("BuildBuy") = 1 And _dataSet.Tables(0).Rows(0).Item("OrderLoaded") = False Then ' purchase checks
            msg = MessageBox.Show("This Purchase Item has not been loaded. Proceed anyway?", "Line Update", MessageBoxButton.OKCancel, MessageBoxImage.Question) ' occurence 0k 1 , cancel = 2
            If msg = vbCancel Then Exit Sub
        End If
        lotNo = ""
        ' The location dialog appears only when something is received for a stocked item;
        ' otherwise stockLocationID stays at 0 or -1 and lotNo stays empty.
        If qtyreceived > 0 And Not _dataSet.Tables(0).Rows(0).Item("NonStock") Then
            Dim p As New inv_find_location_win_dlg(txtItemNumber.Tag, -1)
            p.Top = (SystemParameters.PrimaryScreenHeight / 2) - p.Height / 2
            p.Left = (SystemParameters.PrimaryScreenWidth / 2) - p.Width / 2
            p.btnDirectIssue.Visibility = Windows.Visibility.Visible
            ' The dialog is told whether a lot number is required and what the order source is,
            ' and direct issue is made available.
            p.m_AddLotNo = _dataSet.Tables(0).Rows(0).Item("LotReq")
            p.m_OrderSourceID = _dataSet.Tables(0).Rows(0).Item("OrderSourceID")
            If p.ShowDialog = True Then
                stockLocationID = p.returnStockLocationID
                If stockLocationID < 0 And _dataSet.Tables(0).Rows(0).Item("NonStock") Then stockLocationID = -1
                warehouse = p.returnWarehouse
                location = p.returnLoc
                lotid = p.ReturnLotID
                lotNo = p.returnLotNo
            Else
                Exit Sub
            End If
        End If

        Dim dt As New DataTable
        ' Clone copies only the column layout of a freshly built receiving table, so dt starts
        ' empty with the expected schema.
        dt = createReceivingTable.Clone                     ' copies structure of datatable only
        ' Serialised items cannot be completed with rejects, and they are split into one row of
        ' quantity 1 per unit so each row can take its own serial number; 5 received gives 5 rows.
        If _dataSet.Tables(0).Rows(0).Item("SerReq") Then
            If m_rejectQty > 0 Then
                MessageBox.Show("Reject Quantity must be closed without Serial Nos", "Line Update", MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
            For dd As Integer = qtyreceived To 1 Step -1
                addNewRow(dt, 1, stockLocationID, 0, 0, lotid, lotNo)
            Next
            dt.AcceptChanges()

            If _dataSet.Tables(0).Rows(0).Item("SerReq") Then

                ' The dialog works on a copy, so Cancel leaves dt unchanged and ends the
                ' completion; on OK, dt is replaced by the dialog's edited table.
                Dim p As New AddSerialNosDialog(dt.Copy)   ' pass a copy of the datatable to use as a datasource
                p.Top = (SystemParameters.PrimaryScreenHeight / 2) - p.Height / 2
                p.Left = (SystemParameters.PrimaryScreenWidth / 2) - p.Width / 2
                p.ShowDialog()
                If p.DialogResult = True Then
                    dt = p.m_dtRecords.Copy     ' make a copy of the datatable
                    txtCaptionText.Text = "Serial Nos Added: " & p.serialNosAdded.ToString
                Else
                    Exit Sub
                End If
            End If

        Else
            ' Items without serial numbers are sent as a single row carrying the full quantity and
            ' the reject data.
            addNewRow(dt, qtyreceived, stockLocationID, reject_qty, m_rejectQty, lotid, lotNo)
        End If
        dt.AcceptChanges()
        Try
            Dim lotMsg As String = ""
            ' The lot and first serial number are added to the status caption only when present.
            If lotNo.Length > 0 Then lotMsg = ";   Lot No: " & lotNo & "  "
            Dim serialmsg As String = ""
            If dt.Rows(0).Item("SerialNo").ToString.Length > 0 Then serialmsg = ";    Serial No Start: " & dt.Rows(0).Item("SerialNo").ToString & "  "
            Me.Cursor = System.Windows.Input.Cursors.Wait
            Dim op As IOperations = ChannelFactoryOp.CreateChannel

            Dim rect As Integer = 0
            ' A return of 0 is reported as a server failure and 33 as a duplicate lot number; any
            ' other value counts as success.
            rect = op.receiveOrderLines(dt, returnTypes.NoSerialNumber, "", DocumentEnums.InventoryTrnTypes.OrderCompleted, _
                                        My.Settings.UserID, m_UserS)
            CType(op, ICommunicationObject).Close()
            Me.Cursor = System.Windows.Input.Cursors.Arrow
            If rect = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If
            If rect = 33 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer & " - duplicate lot no"
                Exit Sub
            End If
            ' getHeader is called only after a successful receipt and before the caption is built.
            getHeader()
            ' A positive location shows the warehouse and location, while 0 or -1 (no location
            ' chosen, or non-stock) is reported as issued, with the reject count and code added
            ' when there were rejects.
            If stockLocationID > 0 Then
                If m_rejectQty = 0 Then
                    txtCaptionText.Text = qtyreceived.ToString & " @ " & warehouse & "   " & location & lotMsg & serialmsg
                Else
                    txtCaptionText.Text = qtyreceived.ToString & " @ " & warehouse & "   " & location & " ;  " & m_rejectQty.ToString & " Rejected with Code : " & _
                        m_rejectCode & lotMsg & serialmsg
                End If
            Else
                If stockLocationID <= 0 Then
                    If m_rejectQty = 0 Then
                        txtCaptionText.Text = qtyreceived.ToString & " Issued" & lotMsg & serialmsg
                    Else
                        txtCaptionText.Text = qtyreceived.ToString & " Issued  ;  " & m_rejectQty.ToString & " Rejected with Code : " & _
                            m_rejectCode & lotMsg & serialmsg
                    End If

                End If
            End If
            ' Printing follows automatically only when the always-print box is ticked.
            If chkAlwaysPrint.IsChecked Then PrintJobNo()
        Catch ex As Exception
            Dim source As String = Me.Title & " , Error  - unable to update order line as completed  "
            ErrorLog.WriteMsg(source, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one receiving row; SerialID starts at 0 and SerialNo empty, so the serial dialog can
    ''' fill them, and LineNo and Reference both take the current line number.
    ''' </summary>
    Private Sub addNewRow(ByRef dt As DataTable, ByVal Qty As Integer, _
                          ByVal LocationID As Integer, ByVal rjTypeID As Integer, _
                          ByVal rejectQty As Integer, LotID As Integer, LotNo As String)
        Dim dr As DataRow = dt.NewRow()
        dr.Item("SerialID") = 0
        dr.Item("SerialNo") = ""
        dr.Item("LotID") = LotID
        dr.Item("LotNo") = LotNo
        dr.Item("LineNo") = m_RecordNo
        dr.Item("ItemNumber") = txtItemNumber.Tag
        dr.Item("Quantity") = Qty
        dr.Item("LocationID") = LocationID
        dr.Item("Reference") = m_RecordNo
        dr.Item("rjTypeID") = rjTypeID
        dr.Item("rjQty") = rejectQty
        dr.Item("OrderSourceID") = _dataSet.Tables(0).Rows(0).Item("OrderSourceID")
        dr.Item("JobNoID") = m_RecordID
        dt.Rows.Add(dr)
    End Sub

    ''' <summary>
    ''' Defines the receiving table's columns; addNewRow and the serial dialog rely on these exact
    ''' names and types.
    ''' </summary>
    Private Function createReceivingTable() As DataTable
        Dim dt As New DataTable
        dt.TableName = "records"
        dt.Columns.Clear()

        dt.Columns.Add("SerialID", GetType(Integer))
        dt.Columns.Add("SerialNo", GetType(String))
        dt.Columns.Add("LotID", GetType(Integer))
        dt.Columns.Add("LotNo", GetType(String))
        dt.Columns.Add("LineNo", GetType(String))
        dt.Columns.Add("ItemNumber", GetType(String))
        dt.Columns.Add("Quantity", GetType(Integer))
        dt.Columns.Add("LocationID", GetType(Integer))
        dt.Columns.Add("OrderSourceID", GetType(Integer))
        dt.Columns.Add("Reference", GetType(String))
        dt.Columns.Add("rjTypeID", GetType(Integer))
        dt.Columns.Add("rjQty", GetType(Integer))
        dt.Columns.Add("JobNoID", GetType(Integer))

        Return dt
    End Function

    Private Sub loadChildOrders()
        Try
            ' The service is called only when _bomLoadState is non-zero.
            If _bomLoadState = 0 Then Exit Sub

            dsBom.Clear()

            Dim op As IOperations = ChannelFactoryOp.CreateChannel
            ' The BOM report replaces dsBom: table 0 holds the items still to be built or bought,
            ' and table 1 holds completed items.
            dsBom = op.rptProductionSimplifiedBom(m_WorkOrderID, 0, 0, My.Settings.UserID, m_UserS)
            CType(op, ICommunicationObject).Close()

            ' The first table is the items to be built or bought
            dsBom.Tables(0).Columns("OrderSourceID").ColumnMapping = System.Data.MappingType.Hidden
            ' Hidden mapping keeps these key columns out of the DataSet's XML form while leaving
            ' them in the rows for lookups such as OrderSourceID in MouseUp_HyperBomQtyUpdate.
            dsBom.Tables(0).Columns("JobNoID").ColumnMapping = System.Data.MappingType.Hidden
            '   The other tables are next level BOMs, with a fixed binding field that doesn't have to change 
            dsBom.Tables(1).Columns("JobNoID").ColumnMapping = System.Data.MappingType.Hidden

            Dim i As Integer
            For i = 0 To dsBom.Tables(0).Rows.Count - 1 Step 1
                ' Each Depth value is replaced in place by the value returned from
                ' IndentedBOMStructure, for display in the list.
                dsBom.Tables(0).Rows(i).Item("Depth") = valrevio.settings.IndentedBOMStructure(dsBom.Tables(0).Rows(i).Item("Depth"), False, False)
            Next
            For i = 0 To dsBom.Tables(1).Rows.Count - 1 Step 1
                dsBom.Tables(1).Rows(i).Item("Depth") = valrevio.settings.IndentedBOMStructure(dsBom.Tables(1).Rows(i).Item("Depth"), False, False)
            Next

            lvBom.ItemsSource = dsBom.Tables(0).DefaultView
            lvBomCompleted.ItemsSource = dsBom.Tables(1).DefaultView

            ' The caption reports row counts for both tables.
            txtCaptionText.Text = "Records found - Current Items: " & dsBom.Tables(0).Rows.Count.ToString & "   Completed Items: " & dsBom.Tables(1).Rows.Count.ToString
        Catch ex As Exception
            Dim source As String = Me.Title & " , Error  - unable to load data"
            ErrorLog.WriteMsg(source, ex, False)
        End Try
    End Sub
    Private Sub cmbViewBillOfMaterialLines_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' A change in the BOM view selection reloads the child orders, and the event is marked
        ' handled so it does not bubble further.
        Me.loadChildOrders()
        e.Handled = True
    End Sub
    Private Sub MouseUp_HyperLinkUpdateLineNo(ByVal sender As Object, _
    ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim linkText As TextBlock = CType(e.Source, TextBlock)
        Dim myNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        ' Does the same as the batch link: it opens this page for the line id in the Tag and keeps
        ' the current page in the journal.
        Dim p As New ProdItemOrderPage(0, CInt(linkText.Tag))
        myNavigationService.Navigate(p)
        linkText.Foreground = System.Windows.Media.Brushes.DarkRed
    End Sub

    Private Sub MouseUp_HyperLinkItemNumber(ByVal sender As Object, _
        ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim linkText As TextBlock = CType(e.Source, TextBlock)
        KeepAlive = True
        Dim myNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        ' Uses the TextBlock's displayed text as the item key, whereas the TextBox link below uses
        ' txtItemNumber.Tag.
        Dim p As New ItemDetailsPage(linkText.Text)
        myNavigationService.Navigate(p)
        linkText.Foreground = System.Windows.Media.Brushes.DarkRed

    End Sub
    Private Sub MouseDown_HyperLinkItemNumberTextBox(ByVal sender As Object, _
    ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim linkText As TextBox = CType(e.Source, TextBox)
        KeepAlive = True
        Dim myNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim p As New ItemDetailsPage(txtItemNumber.Tag)
        myNavigationService.Navigate(p)
        linkText.Foreground = System.Windows.Media.Brushes.DarkRed
    End Sub
    ''' <summary>
    ''' Underlining on hover makes the read-only item box behave like a hyperlink.
    ''' </summary>
    Private Sub MouseEnterTextBox_HyperLinkUnderline(ByVal sender As Object, _
        ByVal e As System.Windows.Input.MouseEventArgs)

        Dim linkText As TextBox = CType(e.Source, TextBox)

        ' Set the TextDecorations property of the TextBox to
        ' Underline.
        linkText.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeaveTextBox_HyperLinkUnderline(ByVal sender As Object, _
        ByVal e As System.Windows.Input.MouseEventArgs)

        Dim linkText As TextBox = CType(e.Source, TextBox)

        ' Remove the TextDecorations of the TextBox.
        linkText.TextDecorations = Nothing
    End Sub

    Private Sub loadChangeLog()
        Try
            ' Rows and columns are cleared before the call, and the table is then replaced by the
            ' one the service returns.
            m_dtRecords1.Clear()
            m_dtRecords1.Columns.Clear()

            Dim op As IOperations = ChannelFactoryOp.CreateChannel
            m_dtRecords1 = op.JobNoChangeLog(m_RecordID, My.Settings.UserID, m_UserS)
            CType(op, ICommunicationObject).Close()

            lvChangeLog.ItemsSource = m_dtRecords1.DefaultView
            txtCaptionText.Text = Strings1.RecordsFound(m_dtRecords1.Rows.Count)
        Catch ex As Exception
            Dim source As String = Me.Title & " , Error  - unable to load data"
            ErrorLog.WriteMsg(source, ex, False)
        End Try
    End Sub
    Private Sub lvChange_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Marking the routed SelectionChanged event handled stops it from bubbling to selection
        ' handlers further up the tree.
        e.Handled = True
    End Sub
    Private Sub MouseUp_HyperBomQtyUpdate(ByVal sender As Object, _
        ByVal e As System.Windows.Input.KeyEventArgs)


        ' Only the Enter key commits a quantity edit typed in a BOM row.
        If e.Key = Key.Return Or e.Key = Key.Return Or e.Key = Key.Return Then
            Dim sourcetxtbox As TextBox = CType(e.Source, TextBox)
            If isWholeNumber.valid(sourcetxtbox.Text) = False Then Exit Sub ' tests it is a whole number

            ' Selects the row that holds the edited text box so that SelectedIndex points at it.
            Dim item As System.Windows.Controls.ListViewItem = TryCast(ItemsControl.ContainerFromElement(lvBom, sourcetxtbox), ListViewItem)

            If item Is Nothing = False Then
                item.IsSelected = True
            End If

            ' The selected index is used directly as a row index into the first BOM table, so the
            ' list must keep the table's row order.
            Dim lf As Integer = lvBom.SelectedIndex
            ' OrderSourceID 201 rows ask for confirmation because sales requirements are not
            ' updated with the new quantity.
            If dsBom.Tables(0).Rows(lf).Item("OrderSourceID") = 201 Then ' Bill of material
                Dim msg As String = MessageBox.Show("Sales requirements not updated", Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
                If msg = vbCancel Then Exit Sub
            End If
            ' The row key comes from the text box's Tag, and the new quantity comes from its text.
            updateOrderQty(sourcetxtbox.Tag, sourcetxtbox.Text)
        End If
    End Sub
    Private Sub lv1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Handled here for the same reason as the change-log list, so the selection change does
        ' not reach outer handlers.
        e.Handled = True
    End Sub
End Class
