' Handles the stock-issue side of the production item order page: finding and adding child items,
' loading the work order's in-stock pick lines, changing a line's pick location and posting issues
' to the server. loadInStock fills the shared m_dtRecords1 table, which lvIssue displays and which
' the issue, delete-line and location handlers all read and edit by row index. The two issue
' buttons each filter a copy of that table, validate lot and serial numbers, ask for confirmation
' and pass the copy to saveStockIssueRecords. Every server call opens a channel from
' ChannelFactoryOp and closes it afterwards, and results go to txtCaptionText. Option Compare Text
' makes string comparisons here, such as the checks against "", case-insensitive.
Option Compare Text
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports gartara
Imports pelrirex

Partial Public Class ProdItemOrderPage
    Inherits Page


#Region " Windows Code "

#End Region

    ''' <summary>
    ''' Sends the new quantity for one job line, with the user settings, through a fresh service
    ''' channel, which is closed before the result is checked. A zero row count is reported as a
    ''' server failure, and any other count as a successful update.
    ''' </summary>
    Private Sub updateOrderQty(ByVal JobNoID As Int32, ByVal Quantity As Int32)
        Try

            Me.Cursor = Cursors.Wait
            Dim RowsAffected As Integer
            Dim svc As IOperations = ChannelFactoryOp.CreateChannel

            RowsAffected = svc.updateJobNoQty(JobNoID, Quantity, My.Settings.UserID, m_UserS)
            CType(svc, ICommunicationObject).Close()

            Me.Cursor = Cursors.Arrow
            If RowsAffected = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If
            txtCaptionText.Text = Strings1.RecordUpdated
        Catch ex As Exception
            Dim msg As String = Me.Title & " , " & "Error  " & " - " & "unable to update order line qty "
            WriteMsg(msg, ex, False)
        End Try
    End Sub

#Region " Add / Find New Child Item "

    ''' <summary>
    ''' frmInvSearch1 is a Windows Forms dialog, so its result is compared with the Forms
    ''' DialogResult. The chosen item goes on to newChildConfirm only when the user answers OK, and
    ''' the form is disposed in either case.
    ''' </summary>
    Private Sub btnAddNewItem_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim frm As New frmInvSearch1
        frm.ShowDialog()

        If frm.DialogResult = Windows.Forms.DialogResult.OK Then newChildConfirm(frm.findItem, frm.ItemDesc)
        frm.Dispose()

    End Sub
    ''' <summary>
    ''' Enter runs the same item search as btnGo. Only a single match goes on to newChildConfirm and
    ''' clears the box. No match or several matches turn the box yellow and keep the text so it can
    ''' be refined. Marking the key handled stops Enter from going any further.
    ''' </summary>
    Private Sub txtNewItem_Keydown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Return Then
            Dim dt As New DataTable
            dt = ItemSearch(txtNewItem.Text).Copy

            If dt.Rows.Count = 1 Then
                newChildConfirm(dt.Rows(0).Item("ItemNumber"), dt.Rows(0).Item("ItemDesc"))
                txtNewItem.Background = Brushes.White
                txtNewItem.Text = ""
            Else
                txtNewItem.Background = Brushes.Yellow
            End If
            txtNewItem.Focus()
            e.Handled = True
        End If

    End Sub
    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim dt As New DataTable
        dt = ItemSearch(txtNewItem.Text).Copy

        If dt.Rows.Count = 1 Then
            newChildConfirm(dt.Rows(0).Item("ItemNumber"), dt.Rows(0).Item("ItemDesc"))
            txtNewItem.Background = Brushes.White
            txtNewItem.Text = ""
        Else
            txtNewItem.Background = Brushes.Yellow
        End If

        txtNewItem.Focus()
    End Sub
    ''' <summary>
    ''' Does nothing until the page has loaded a record (m_recordFound). The add-child dialog gets
    ''' the parent item number from txtItemNumber.Tag, and the description and order quantity from
    ''' the first row of the page's first table. It is centred on the primary screen and prefilled
    ''' with the chosen child. On confirmation the current tab is reloaded through loadPage using
    ''' the tab's Name and Header, and the dialog's caption is copied to this page.
    ''' </summary>
    Private Sub newChildConfirm(ByVal childitemno As String, ByVal childitemdesc As String)

        If Not m_recordFound Then Exit Sub

        Dim myDlg As New prod_item_add_child_dlg(CStr(txtItemNumber.Tag), CStr(_dataSet.Tables(0).Rows(0).Item("ItemDesc")), m_WorkOrderID, m_RecordNo, m_RecordID, CInt(_dataSet.Tables(0).Rows(0).Item("OrQty")))
        myDlg.Top = (SystemParameters.PrimaryScreenHeight - myDlg.Height) / 2
        myDlg.Left = (SystemParameters.PrimaryScreenWidth - myDlg.Width) / 2
        myDlg.txtChildItem.Text = childitemno
        myDlg.txtChildItemDescription.Text = childitemdesc
        myDlg.ShowDialog()

        If myDlg.DialogResult = True Then
            KeepAlive = False
            Dim t As TabItem = CType(MainTabControl.SelectedItem, TabItem)
            loadPage(t.Name, t.Header)
            txtCaptionText.Text = myDlg.lblCaptionText.Text
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Setting KeepAlive to True before navigating keeps this page instance alive in the navigation
    ''' journal, so going back returns to its current state. The link is recoloured afterwards to
    ''' mark it as visited.
    ''' </summary>
    Private Sub MouseUp_HyperLinkNavigateToAssemblyCosts(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        KeepAlive = True
        Dim page As BackOrderCostsPage
        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        page = New BackOrderCostsPage(m_WorkOrderID)
        nav.Navigate(page)
        HyperLinkDirectAssemblyCosts.Foreground = Brushes.DarkRed
    End Sub

#Region " Reserve / De-Reserve "
    ''' <summary>
    ''' Reloads with refreshMode True, whereas the sales-stock checkbox reloads with the default
    ''' False.
    ''' </summary>
    Private Sub chkViewIssueLineNoOnly_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        loadInStock(True)
    End Sub
    Private Sub chkIssueSalesStock_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        loadInStock()
    End Sub
    ''' <summary>
    ''' Opens a new ProdItemOrderPage for the clicked line, passing 0 and the TextBlock's Tag as the
    ''' constructor arguments, and keeps this page alive for the back journey.
    ''' </summary>
    Private Sub MouseUp_HyperLinkUpdateLineNoIssueStock(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim Page As ProdItemOrderPage
        Dim txt As TextBlock = CType(e.Source, TextBlock)
        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Page = New ProdItemOrderPage(0, CInt(txt.Tag))
        nav.Navigate(Page)
        txt.Foreground = Brushes.DarkRed

    End Sub

    ''' <summary>
    ''' The selection change is ignored while _bomLoadState is 0. Otherwise the list reloads, using
    ''' the combo's SelectedIndex as the line filter.
    ''' </summary>
    Private Sub cmbLinesFilter_SelectedChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If _bomLoadState = 0 Then Exit Sub
        KeepAlive = False
        loadInStock()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Loads the in-stock lines for m_WorkOrderID, filtered by the combo's index, and makes the
    ''' result the page's working table. The Hidden column mapping leaves those columns in the
    ''' table, and later code still reads JobNoID, LotNo, PickID, SerReq and others from them.
    ''' </summary>
    Private Sub loadInStock(Optional ByVal refreshMode As Boolean = False)
        Dim ErrorMessage As String
        Try
            Me.Cursor = Cursors.Wait

            Dim dt As New DataTable
            dt = Functions1.ProductionItemsInStock(m_WorkOrderID, cmbLinesFilter.SelectedIndex, refreshMode)

            dt.Columns("LocationID").ColumnMapping = MappingType.Hidden
            dt.Columns("LotNo").ColumnMapping = MappingType.Hidden
            dt.Columns("WorkOrderID").ColumnMapping = MappingType.Hidden
            dt.Columns("JobNoID").ColumnMapping = MappingType.Hidden
            dt.Columns("LotID").ColumnMapping = MappingType.Hidden
            dt.Columns("isReserved").ColumnMapping = MappingType.Hidden
            dt.Columns("LotReq").ColumnMapping = MappingType.Hidden
            dt.Columns("PickID").ColumnMapping = MappingType.Hidden
            dt.Columns("OnOrder").ColumnMapping = MappingType.Hidden
            dt.Columns("OrderSourceID").ColumnMapping = MappingType.Hidden
            dt.Columns("SerReq").ColumnMapping = MappingType.Hidden
            dt.Columns("SerialID").ColumnMapping = MappingType.Hidden

            Dim i As Int32
            Dim serialReq As Boolean
            ' Walking backwards keeps the indexes still to be visited valid, because each
            ' AcceptChanges after Delete removes the row at once. Example: with JobNoID values 5,
            ' 7, 5 and m_RecordID 5, index 1 is removed and two rows remain.
            If chkViewIssueLineNoOnly.IsChecked Then
                For i = dt.Rows.Count - 1 To 0 Step -1
                    If dt.Rows(i).Item("JobNoID") <> m_RecordID Then
                        dt.Rows(i).Delete()
                        dt.AcceptChanges()
                    End If
                Next

                ' With exactly one line left, only the matching issue button stays visible: a
                ' DirectBackOrder line keeps the sales button and any other line keeps the child
                ' button. With zero lines or several, the button visibility is left as it was.
                If dt.Rows.Count = 1 Then
                    sepIssueStock.Visibility = Windows.Visibility.Collapsed
                    If dt.Rows(0).Item("OrderSourceID") = OrderSource.DirectBackOrder Then
                        btnIssueChildStock.Visibility = Windows.Visibility.Collapsed
                    Else
                        btnIssueSalesStock.Visibility = Windows.Visibility.Collapsed
                    End If
                End If

            Else
                btnIssueChildStock.Visibility = Windows.Visibility.Visible
                btnIssueSalesStock.Visibility = Windows.Visibility.Visible
                sepIssueStock.Visibility = Windows.Visibility.Visible
            End If

            For i = 0 To dt.Rows.Count - 1
                ' Replaces each row's Depth value with the result of IndentedBOMStructure, called
                ' with both flags False.
                dt.Rows(i).Item("Depth") = IndentedBOMStructure(dt.Rows(i).Item("Depth"), False, False)
            Next
            ' Clears the old working table and then swaps in a copy of the freshly loaded data.
            ' The ListView is then rebound to the new table's DefaultView, with ItemNumber as its
            ' selected value.
            m_dtRecords1.Clear()
            m_dtRecords1.Columns.Clear()
            m_dtRecords1 = dt.Copy
            lvIssue.SelectedValuePath = "ItemNumber"
            lvIssue.ItemsSource = m_dtRecords1.DefaultView
            txtCaptionText.Text = Strings1.RecordsFound(m_dtRecords1.Rows.Count)

            ' Reloading re-enables both issue buttons, which the issue handlers disable after use.
            btnIssueChildStock.IsEnabled = True
            btnIssueSalesStock.IsEnabled = True
            Me.Cursor = Cursors.Arrow

            ' serialReq becomes True if any row requires a serial number. That decides whether
            ' addSerialNoColumns shows the serial column and adds SerialNo, which
            ' VerifyStockLotSerialIssue then reads for those rows.
            serialReq = False
            For i = 0 To m_dtRecords1.Rows.Count - 1
                If CBool(m_dtRecords1.Rows(i).Item("SerReq")) = True Then serialReq = True
            Next
            m_dtRecords1.AcceptChanges()
            addSerialNoColumns(serialReq)

        Catch ex As Exception
            ErrorMessage = Me.Title & " , " & "Error  " & " - " & "unable to load InStock lines"
            WriteMsg(ErrorMessage, ex, False)
        End Try

    End Sub
    ''' <summary>
    ''' Shows grid column 8 at width 40 or hides it at width 0. When serials are needed it adds a
    ''' SerialNo string column if none exists and blanks it on every row, so serial numbers typed
    ''' before a reload are lost.
    ''' </summary>
    Private Sub addSerialNoColumns(ByVal serialReq As Object)
        Dim myCol As GridViewColumn
        If CBool(serialReq) = True Then
            myCol = CType(lvIssue.View, GridView).Columns(8)
            myCol.Width = 40
            If Not m_dtRecords1.Columns.Contains("SerialNo") Then m_dtRecords1.Columns.Add("SerialNo", GetType(String))
            For i = 0 To m_dtRecords1.Rows.Count - 1
                m_dtRecords1.Rows(i).Item("SerialNo") = ""
            Next
            m_dtRecords1.AcceptChanges()
        Else
            myCol = CType(lvIssue.View, GridView).Columns(8)
            myCol.Width = 0
        End If
    End Sub
    ''' <summary>
    ''' Selecting the ListViewItem that holds the clicked button makes SelectedIndex point at that
    ''' row. The same index is then deleted from m_dtRecords1, which relies on the list showing the
    ''' table's rows in table order. The line is removed only from the local table, and this method
    ''' makes no service call.
    ''' </summary>
    Private Sub btnDeleteReservedLine_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim btn As Button = CType(e.Source, Button)
        Dim lvi As ListViewItem = TryCast(lvIssue.ContainerFromElement(btn), ListViewItem)
        If lvi IsNot Nothing Then lvi.IsSelected = True

        If lvIssue.SelectedIndex >= 0 Then
            m_dtRecords1.Rows(lvIssue.SelectedIndex).Delete()
            m_dtRecords1.AcceptChanges()
            txtCaptionText.Text = Strings1.RecordsFound(m_dtRecords1.Rows.Count)
        End If
    End Sub
#End Region

#Region " Issue "
    ''' <summary>
    ''' Stops at the first row that fails, showing its LineNo. The lot check comes before the serial
    ''' check. A row passes when its LotReq and SerReq flags are false or when the required values
    ''' are non-empty.
    ''' </summary>
    Private Function VerifyStockLotSerialIssue(ByVal dt As DataTable) As Boolean
        For i = 0 To dt.Rows.Count - 1
            If Convert.ToBoolean(dt.Rows(i).Item("LotReq")) And dt.Rows(i).Item("LotNo").ToString = "" Then
                MessageBox.Show("Lot No required for Line No " & dt.Rows(i).Item("LineNo").ToString, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Return False
            End If
            If Convert.ToBoolean(dt.Rows(i).Item("SerReq")) = True Then
                If dt.Rows(i).Item("SerialNo").ToString = "" Then
                    MessageBox.Show("Serial No required for Line No " & dt.Rows(i).Item("LineNo").ToString, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' The child lines are copied out of the working table first. An empty result or a failed lot
    ''' or serial check stops here without disabling the button. MessageBoxResult.OK converts to
    ''' "1", so only an OK answer saves. The button is disabled whether or not the user confirmed,
    ''' and loadInStock enables it again.
    ''' </summary>
    Private Sub btnIssueStock_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        If m_dtRecords1.Rows.Count = 0 Then Exit Sub

        m_dtRecords1.AcceptChanges()
        Dim dt2 As DataTable = getChildItemForIssue()

        If dt2.Rows.Count = 0 Then
            MessageBox.Show("No Child Items found", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        If VerifyStockLotSerialIssue(dt2) = False Then Exit Sub

        Dim result As String
        result = MessageBox.Show("Issue Stock?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If result = 1 Then
            saveStockIssueRecords(dt2)
        End If
        btnIssueChildStock.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Uses the same flow as the child issue, but with DirectBackOrder lines and a unit-multiple
    ''' check on the first row's Pick.
    ''' </summary>
    Private Sub btnPickNow_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If m_dtRecords1.Rows.Count = 0 Then Exit Sub

        m_dtRecords1.AcceptChanges()
        Dim dt As DataTable = getSaleItemForIssue()

        If dt.Rows.Count = 0 Then
            MessageBox.Show("No Sales lines in stock", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        If dt.Rows(0).Item("OrderSourceID") = OrderSource.DirectBackOrder Then
            If validateStockUnit(dt.Rows(0).Item("Pick")) = False Then
                Exit Sub
            End If
        End If

        If VerifyStockLotSerialIssue(dt) = False Then Exit Sub

        Dim result As String
        result = MessageBox.Show("Issue Stock as Sales Transaction?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If result = 1 Then
            saveStockIssueRecords(dt)
        End If
        btnIssueSalesStock.IsEnabled = False

    End Sub
    ''' <summary>
    ''' Requires exactly one header row for the work order, and reports "Customer order not found"
    ''' otherwise. The pick quantity must then pass isDivisible against the header's uomMultiple.
    ''' </summary>
    Private Function validateStockUnit(ByVal Pick As Decimal) As Boolean
        Dim dt As DataTable = Functions1.WOCurrentHeader(m_WorkOrderID)
        If dt.Rows.Count = 1 Then
            Dim UnitQty As Decimal
            UnitQty = dt.Rows(0).Item("uomMultiple")

            If isDivisible(Pick, UnitQty) = False Then
                MessageBox.Show(Strings1.UnitQuantityConversionNotDivisible(), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Return False
            End If
        Else
            MessageBox.Show("Customer order not found", Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
        Return True
    End Function
#End Region

#Region " Issue Stock "
    ''' <summary>
    ''' svc is declared outside the Try so the Catch can abort the channel when the call or the
    ''' close throws.
    ''' </summary>
    Private Sub saveStockIssueRecords(ByVal dt As DataTable)

        Dim svc As IOperations = Nothing
        Try
            Me.Cursor = Cursors.Wait
            Dim iRows As Int32
            svc = ChannelFactoryOp.CreateChannel

            iRows = svc.StockProductionIssue(m_WorkOrderID, dt, DocumentEnums.InventoryTrnTypes.StockIssue, DocumentEnums.NonStockLocations.ProductionPickItems, My.Settings.UserID, m_UserS)

            CType(svc, ICommunicationObject).Close()

            Me.Cursor = Cursors.Arrow
            ' The server returns a count or code. 0 and the listed codes map to specific messages,
            ' any other value from 1 to 98 shows a generic error code, and everything else counts
            ' as saved. Example: 17 shows "error code 17", while 150 saves and prints if the
            ' always-print box is ticked.
            Select Case iRows
                Case Is = 0
                    txtCaptionText.Text = StringsE.TrnFailedAtServer

                Case Is = 1
                    txtCaptionText.Text = StringsE.TrnFailedAtServer & " - item does not exist"

                Case Is = 11
                    txtCaptionText.Text = StringsE.TrnFailedAtServer & " - item does not exist"

                Case Is = 12
                    txtCaptionText.Text = StringsE.TrnFailedAtServer & " - stock location does not exist"

                Case Is = 13
                    txtCaptionText.Text = StringsE.TrnFailedAtServer & " - negative reserved stock at this location"

                Case Is = 14
                    txtCaptionText.Text = StringsE.TrnFailedAtServer & " - negative stock at this location"

                Case Is = 16
                    txtCaptionText.Text = StringsE.TrnFailedAtServer & " - no sales requirement found"

                Case Is = 18
                    txtCaptionText.Text = StringsE.TrnFailedAtServer & " - issue quantity is negative"

                Case Is = 20
                    txtCaptionText.Text = StringsE.TrnFailedAtServer & " - insufficient reserved stock available. De-reserve this line"

                Case Is = 22
                    txtCaptionText.Text = StringsE.TrnFailedAtServer & " - insufficient stock available. Refresh pick required"

                Case Is = 23
                    txtCaptionText.Text = StringsE.TrnFailedAtServer & " - Pick Quantity greater than Sales Order Quantity"

                Case Is = 31
                    txtCaptionText.Text = StringsE.TrnFailedAtServer & " - no sales requirement"

                Case Is = 32
                    txtCaptionText.Text = StringsE.TrnFailedAtServer & " - sales requirement zero or negative"

                Case 1 To 98
                    txtCaptionText.Text = StringsE.TrnFailedAtServer & " : error code " & iRows.ToString

                Case Else
                    txtCaptionText.Text = Strings1.TransactionSaved
                    If chkChildStockAlwaysPrint.IsChecked Then PrintChildStockIssue(dt)

            End Select

        Catch ex As Exception
            If svc IsNot Nothing Then CType(svc, ICommunicationObject).Abort()
            Me.Cursor = Cursors.Arrow
            Dim msg As String = Me.Title & " , " & "Error  " & " - " & "unable to issue "
            WriteMsg(msg, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Clone copies only the schema. ImportRow then copies the lines whose OrderSourceID is below
    ''' 201 and whose Pick is positive. The table is named because a DataTable without a TableName
    ''' cannot be serialized for the service call.
    ''' </summary>
    Private Function getChildItemForIssue() As DataTable
        m_dtRecords1.AcceptChanges()
        m_dtRecords1.AcceptChanges()
        Dim dt As New DataTable
        dt = m_dtRecords1.Clone
        dt.TableName = "nodata"

        For i = 0 To m_dtRecords1.Rows.Count - 1
            If m_dtRecords1.Rows(i).Item("OrderSourceID") < 201 AndAlso m_dtRecords1.Rows(i).Item("Pick") > 0 Then
                dt.ImportRow(m_dtRecords1.Rows(i))
            End If
        Next
        dt.AcceptChanges()
        Return dt

    End Function
    ''' <summary>
    ''' Selects the DirectBackOrder lines with a positive Pick, so every row passed to
    ''' btnPickNow_Click has that order source.
    ''' </summary>
    Private Function getSaleItemForIssue() As DataTable
        m_dtRecords1.AcceptChanges()
        m_dtRecords1.AcceptChanges()
        Dim dt As New DataTable
        dt = m_dtRecords1.Clone
        dt.TableName = "nodata"

        For i = 0 To m_dtRecords1.Rows.Count - 1
            If m_dtRecords1.Rows(i).Item("OrderSourceID") = OrderSource.DirectBackOrder And m_dtRecords1.Rows(i).Item("Pick") > 0 Then
                dt.ImportRow(m_dtRecords1.Rows(i))
            End If
        Next
        dt.AcceptChanges()
        Return dt

    End Function
    ''' <summary>
    ''' Selecting the row under the clicked TextBlock fixes rowCount. The location dialog receives
    ''' the selected ItemNumber (the SelectedValuePath) and the row's current LocationID.
    ''' </summary>
    Private Sub MouseUp_HyperLinkLocation(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim txt As TextBlock = CType(e.Source, TextBlock)
        Dim lvi As ListViewItem
        lvi = TryCast(lvIssue.ContainerFromElement(txt), ListViewItem)
        If lvi IsNot Nothing Then lvi.IsSelected = True

        Dim rowCount As Int32 = lvIssue.SelectedIndex
        Dim frm As New inv_find_location_win_dlg(lvIssue.SelectedValue, m_dtRecords1.Rows(rowCount).Item("LocationID"))

        frm.Top = (SystemParameters.PrimaryScreenHeight - frm.Height) / 2
        frm.Left = (SystemParameters.PrimaryScreenWidth - frm.Width) / 2
        frm.m_OrderSourceID = OrderSource.DirectBackOrder
        If frm.ShowDialog = True Then
            ' Example: a Pick of 10 against 8 available at the chosen location is rejected, and
            ' nothing changes on the server or in the row.
            If m_dtRecords1.Rows(rowCount).Item("Pick") > frm.returnAvailableStock Then
                System.Windows.MessageBox.Show("Insufficient Stock at this Location", "Line Update", MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            Else
                If CBool(m_dtRecords1.Rows(rowCount).Item("LotReq")) = True Then
                    If frm.returnLotNo = "" Then
                        System.Windows.MessageBox.Show("Lot No required", "Line Update", MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If
                End If
                ' A reserved job line is first unreserved at its old LocationID, which still holds
                ' the previous location because the row is only updated at the end.
                If m_dtRecords1.Rows(rowCount).Item("JobNoID") > 0 And m_dtRecords1.Rows(rowCount).Item("isReserved") Then
                    Dim iRows As Int32
                    Me.Cursor = Cursors.Wait
                    Dim svcR As IOperations = ChannelFactoryOp.CreateChannel
                    iRows = svcR.ReservationUnReserveJobLoc(m_dtRecords1.Rows(rowCount).Item("JobNoID"), m_dtRecords1.Rows(rowCount).Item("LocationID"), m_dtRecords1.Rows(rowCount).Item("Pick"), My.Settings.UserID, m_UserS)
                    CType(svcR, ICommunicationObject).Close()
                    Me.Cursor = Cursors.Arrow
                    If iRows = 0 Then  'fail
                        txtCaptionText.Text = StringsE.TrnFailedAtServer
                        Exit Sub
                    End If
                End If
                ' Reserves the pick quantity at the new location for the job line and marks the
                ' row as reserved. A failure returns before the pick location is changed.
                If m_dtRecords1.Rows(rowCount).Item("JobNoID") > 0 Then
                    Dim iRows As Int32
                    Me.Cursor = Cursors.Wait
                    Dim svcI As IOperations = ChannelFactoryOp.CreateChannel
                    iRows = svcI.jobnoUseStock(m_dtRecords1.Rows(rowCount).Item("JobNoID"), frm.returnStockLocationID, m_dtRecords1.Rows(rowCount).Item("Pick"), 0, My.Settings.UserID, m_UserS)
                    CType(svcI, ICommunicationObject).Close()

                    Me.Cursor = Cursors.Arrow
                    If iRows = 0 Then  'fail
                        txtCaptionText.Text = StringsE.TrnFailedAtServer
                        Exit Sub
                    End If
                    m_dtRecords1.Rows(rowCount).Item("isReserved") = 1
                    txtCaptionText.Text = Strings1.RecordUpdated
                End If

            End If

            ' The pick record moves to the new location only after the reservation steps succeed.
            ' The local row takes the new location, warehouse, lot and IDs only after the server
            ' confirms, and AcceptChanges then leaves it unchanged.
            Dim rowsEffected As Int32
            Dim svc As IOperations = ChannelFactoryOp.CreateChannel
            rowsEffected = svc.PickupdatePickLocation(m_dtRecords1.Rows(rowCount).Item("PickID"), frm.returnStockLocationID, m_dtRecords1.Rows(rowCount).Item("Pick"), My.Settings.UserID, m_UserS)
            CType(svc, ICommunicationObject).Close()
            Me.Cursor = Cursors.Arrow
            If rowsEffected = 0 Then  'fail
                txtCaptionText.Text = StringsE.TrnFailedAtServer & " - Pick Location Update"
                Exit Sub
            End If
            txtCaptionText.Text = "Pick Location Changed"

            m_dtRecords1.Rows(rowCount).Item("Location") = frm.returnLoc
            m_dtRecords1.Rows(rowCount).Item("Warehouse") = frm.returnWarehouse
            m_dtRecords1.Rows(rowCount).Item("LocationID") = frm.returnStockLocationID
            m_dtRecords1.Rows(rowCount).Item("LotNo") = frm.returnLotNo
            m_dtRecords1.Rows(rowCount).Item("LotID") = frm.ReturnLotID

            m_dtRecords1.AcceptChanges()

        End If

    End Sub
#End Region


End Class
