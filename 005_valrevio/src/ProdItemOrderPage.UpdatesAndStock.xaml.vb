' Displays and edits one production order line: it loads the line from a remote service, shows its
' quantities, switches tabs, saves header edits and runs stock actions. getHeaderDB fills the
' shared _dataSet: row 0 of table 0 is the header row read by the label, validation and stock
' handlers, and table 1 supplies the Quantity rows summed as the completed amount. Most handlers
' exit early while m_recordFound is False. Each service call opens its own channel from
' ChannelFactoryOp, closes it afterwards and treats a zero result as a server failure; successful
' stock actions reload through getHeader. One date popup serves both the acknowledged date and the
' required date, with m_popupDateRequired set when it opens and read when it is confirmed. Option
' Compare Text makes string comparisons here, such as tab names, case-insensitive.
Option Compare Text

Imports valrevio.ChannelFactories
Imports gartara
Imports Obmevel.Utils
Imports mireto
Imports pelrirex
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Threading.Thread

Partial Public Class ProdItemOrderPage
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Builds the order-quantity label from coloured Runs so the numbers can be styled apart from
    ''' their captions. It reads row 0 of table 0 and the table 1 total from getCompletedQty.
    ''' </summary>
    Private Sub setlblOrderQtyCompletedTag()
        ' Clearing first lets repeated calls rebuild the label rather than append to it.
        lblOrderQty.Inlines.Clear()
        ' With no header row there is nothing to read, so a plain zero is shown and the tooltip is
        ' dropped.
        If _dataSet.Tables(0).Rows.Count = 0 Then
            lblOrderQty.Text = "On Order: " & 0.ToString
            lblOrderQty.ToolTip = Nothing
            Exit Sub
        End If

        Dim Run5 As New Run("Order Quantity: ")
        Run5.Foreground = System.Windows.Media.Brushes.Black

        ' N0 formats with group separators and no decimals, e.g. 1234 shows as "1,234" under an
        ' en-US culture.
        Dim Run4 As New Run(Convert.ToDecimal(_dataSet.Tables(0).Rows(0).Item("OrderQty")).ToString("N0"))
        Run4.Foreground = System.Windows.Media.Brushes.DarkBlue
        Run4.FontWeight = FontWeights.DemiBold

        ' The quantity Run goes in first; its "Order Quantity: " caption (Run5) is inserted in
        ' front of it at the end of the method.
        lblOrderQty.Inlines.Add(Run4)

        Dim Run1 As New Run("  Completed: ")
        Run1.Foreground = System.Windows.Media.Brushes.Black

        Dim Run2 As New Run(Convert.ToDecimal(getCompletedQty).ToString("N0"))
        Run2.Foreground = System.Windows.Media.Brushes.DarkBlue
        Run2.FontWeight = FontWeights.DemiBold

        lblOrderQty.Inlines.Add(Run1)
        lblOrderQty.Inlines.Add(Run2)

        Dim Run20 As New Run("     Unit: ")
        Run20.Foreground = System.Windows.Media.Brushes.Black
        lblOrderQty.Inlines.Add(Run20)

        Dim RUnit As New Run(_dataSet.Tables(0).Rows(0).Item("UnitSKU"))
        RUnit.Foreground = System.Windows.Media.Brushes.DarkBlue
        RUnit.FontWeight = FontWeights.DemiBold
        lblOrderQty.Inlines.Add(RUnit)

        ' A purchase unit that differs from the stock unit adds a second block that shows the
        ' purchase unit and the completed amount in purchase units.
        If _dataSet.Tables(0).Rows(0).Item("uomMultiple") <> 1 Then
            Dim RUnit1 As New Run("   PO Unit: ")
            RUnit1.Foreground = System.Windows.Media.Brushes.DarkGray
            lblOrderQty.Inlines.Add(RUnit1)

            Dim RUnit2 As New Run(_dataSet.Tables(0).Rows(0).Item("UnitOrder"))
            RUnit2.Foreground = System.Windows.Media.Brushes.Black
            lblOrderQty.Inlines.Add(RUnit2)

            ' The conversion text is built from the multiple and the stock unit, e.g. uomMultiple
            ' 12 with UnitSKU "EA" gives " (12 EA)".
            Dim RUnit3 As New Run((" (" & Convert.ToDecimal(_dataSet.Tables(0).Rows(0).Item("uomMultiple")).ToString("N0") & " ") +
                                  _dataSet.Tables(0).Rows(0).Item("UnitSKU") + ")")

            RUnit3.Foreground = System.Windows.Media.Brushes.Gray
            lblOrderQty.Inlines.Add(RUnit3)

            Dim Run16 As New Run("   Completed: ")
            Run16.Foreground = System.Windows.Media.Brushes.DarkGray
            lblOrderQty.Inlines.Add(Run16)

            ' Completed quantity in purchase units, e.g. 30 completed with uomMultiple 12 gives 30
            ' / 12 = 2.5, shown as "2.50".
            Dim Run21 As New Run(Convert.ToDecimal(getCompletedQty / _dataSet.Tables(0).Rows(0).Item("uomMultiple")).ToString("N2"))
            Run21.Foreground = System.Windows.Media.Brushes.Black
            lblOrderQty.Inlines.Add(Run21)

        End If

        ' The Tag is captured before Run5 is inserted, so it holds the label text starting at the
        ' quantity, without the leading caption.
        lblOrderQty.Tag = lblOrderQty.Text
        lblOrderQty.Inlines.InsertBefore(Run4, Run5)
    End Sub

    ''' <summary>
    ''' Only the visible argument is read: any nonzero value shows the purchase tab and zero
    ''' collapses it. Current is not used.
    ''' </summary>
    Private Sub setPurchasePageVisibility(Current As Boolean, visible As Integer)
        If visible Then
            TabPagePurchaseDetails.Visibility = Visibility.Visible
            Exit Sub
        End If
        TabPagePurchaseDetails.Visibility = Visibility.Collapsed
    End Sub

    Private Sub getHeaderDB()

        ' When an ID is known, the record number is blanked so the ID alone identifies the record
        ' sent to loadJobNoDetails.
        If m_RecordID > 0 Then
            m_RecordNo = ""
        End If

        ' The old tables are removed before the new result replaces the dataset.
        _dataSet.Clear()
        _dataSet.Tables.Clear()

        Dim op As IOperations = ChannelFactoryOp.CreateChannel

        _dataSet = op.loadJobNoDetails(m_RecordID, m_RecordNo, False, My.Settings.UserID, m_UserS)
        CType(op, System.ServiceModel.ICommunicationObject).Close()

        ' This only runs when a second table came back. Each column is checked first because a
        ' missing name would give Nothing and the ColumnMapping assignment would throw.
        If _dataSet.Tables.Count > 1 Then
        If _dataSet.Tables(1).Columns.Contains("BatchID") Then
            _dataSet.Tables(1).Columns("BatchID").ColumnMapping = System.Data.MappingType.Hidden
        End If

        If _dataSet.Tables(1).Columns.Contains("LotID") Then
            _dataSet.Tables(1).Columns("LotID").ColumnMapping = System.Data.MappingType.Hidden
        End If

        If _dataSet.Tables(1).Columns.Contains("SerialID") Then
            _dataSet.Tables(1).Columns("SerialID").ColumnMapping = System.Data.MappingType.Hidden
        End If

        If _dataSet.Tables(1).Columns.Contains("BuildBuy") Then
            _dataSet.Tables(1).Columns("BuildBuy").ColumnMapping = System.Data.MappingType.Hidden
        End If

        If _dataSet.Tables(1).Columns.Contains("Batch") Then
            _dataSet.Tables(1).Columns("Batch").ColumnMapping = System.Data.MappingType.Hidden
        End If
        End If

        ' Exactly three tables means the lookup succeeded. Any other count falls through to the
        ' not-found branch.
        If _dataSet.Tables.Count = 3 Then
            ' More than one header row means the record number matched several lines. The user
            ' picks one, and the method calls itself again with that ID. Cancelling leaves the
            ' dataset and m_recordFound as they are.
            If _dataSet.Tables(0).Rows.Count > 1 Then
                Dim dlg As New multiple_record_select_dlg(_dataSet.Tables(0), m_RecordNo)
                ' Centres the dialog on the primary screen, e.g. a screen 1080 high and a dialog
                ' 400 high give Top = 340.
                dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
                dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2
                If dlg.ShowDialog = True Then
                    m_RecordID = dlg.returnKeyID
                    getHeaderDB()
                End If
            Else
                If _dataSet.Tables(0).Rows.Count = 0 Then
                    m_recordFound = False
                End If
            End If
        Else
            m_recordFound = False
        End If

    End Sub

    ''' <summary>
    ''' Hiding collapses the de-reserve button, so it gives up its layout space, while the other
    ''' three are only Hidden and keep their space.
    ''' </summary>
    Private Sub setStockControlButtonsVisibilityMode(visible As Boolean)
        If visible = False Then
            btnDeReserveStock.Visibility = Visibility.Collapsed
            btnStockOrder.Visibility = Visibility.Hidden
            btnUpdateConvertToStockOrder.Visibility = Visibility.Hidden
            btnUnLoad.Visibility = Visibility.Hidden
        Else
            btnDeReserveStock.Visibility = Visibility.Visible
            btnStockOrder.Visibility = Visibility.Visible
            btnUpdateConvertToStockOrder.Visibility = Visibility.Visible
            btnUnLoad.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' btnUnLoad is left out here, so switching tabs never disables it.
    ''' </summary>
    Private Sub setStockControlButtonsEnabledMode1(isEnabled As Boolean)
        btnDeReserveStock.IsEnabled = isEnabled
        btnStockOrder.IsEnabled = isEnabled
        btnUpdateConvertToStockOrder.IsEnabled = isEnabled
    End Sub

    Private Sub tab1_SelectionChanged(sender As Object, e As RoutedEventArgs)
        ' While _bomLoadState is zero, tab changes are ignored.
        If _bomLoadState = 0 Then Exit Sub
        MainTabControl.Focus()
        ' The tab's Header is passed as the caption string to loadPage.
        Dim item As TabItem = MainTabControl.SelectedItem
        loadPage(item.Name, item.Header)
        ' Marking the event handled stops it from reaching ancestor elements' handlers.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Picks the loader for the selected tab by name. Every listed tab except Details also disables
    ''' the stock buttons. Tab names that are not listed do nothing.
    ''' </summary>
    Private Sub loadPage(tabname As String, tabheader As String)
        If _bomLoadState = 0 Then Exit Sub
        If tabname = "TabPageBom" Then
            setStockControlButtonsEnabledMode1(False)
            loadChildOrders()
        ElseIf tabname = "TabPageDetails" Then
            readSubheader(m_isCurrent)
        ElseIf tabname = "TabPageIssueStock" Then
            setStockControlButtonsEnabledMode1(False)
            loadInStock(True)
            toolbarIssue.IsEnabled = True
        ElseIf tabname = "TabPagePurchaseDetails" Then
            setStockControlButtonsEnabledMode1(False)
            loadPurchasingDetails()
        ElseIf tabname = "TabPageChangeLog" Then
            setStockControlButtonsEnabledMode1(False)
            loadChangeLog()
        End If
    End Sub

    ''' <summary>
    ''' Adds up Quantity over every row of table 1, e.g. rows of 5 and 7 give 12. An empty table
    ''' gives 0. Each value is converted to Integer as it is added.
    ''' </summary>
    Private Function getCompletedQty() As Integer
        Dim iCompleatedQuantity As Integer = 0
        For i As Integer = 0 To _dataSet.Tables(1).Rows.Count - 1
            iCompleatedQuantity = iCompleatedQuantity + _dataSet.Tables(1).Rows(i).Item("Quantity")
        Next
        Return iCompleatedQuantity
    End Function

    Private Sub runNavigateItemBOMPageMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim nav As System.Windows.Navigation.NavigationService =
            System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        ' KeepAlive keeps this page instance in the journal, so navigating back returns to it with
        ' its state intact.
        KeepAlive = True
        Dim dlg As New BomItemPage(txtItemNumber.Tag)
        nav.Navigate(dlg)
    End Sub

    ''' <summary>
    ''' Keeping the status it had at load is always allowed. Otherwise the UserUpdate flag of the
    ''' StatusTable row at the combo's selected index decides, so the table rows must be in the same
    ''' order as the combo items.
    ''' </summary>
    Private Function validateStatusUpdate(NewStatusID As Integer) As Boolean

        If NewStatusID = m_initialStatusID Then
            Return True
        End If

        Return StatusTable.Rows(cmbStatus.SelectedIndex).Item("UserUpdate")
    End Function

    ''' <summary>
    ''' Sends all editable header fields in one "update_all" call. A successful save updates the
    ''' status baseline that validateStatusUpdate compares against.
    ''' </summary>
    Private Sub updateRecord()
        If m_recordFound = False Then Exit Sub

        Dim iResult As Integer
        Dim op As IOperations = Nothing

        Try

            Cursor = Cursors.Wait
            op = ChannelFactoryOp.CreateChannel
            ' CDate throws on a required date that cannot be parsed, which lands in the Catch
            ' block and is logged.
            iResult = op.updateJobNo(m_RecordID, txtDateAck.Text, cmbStatus.SelectedValue, chkBuildBuy.IsChecked,
                        chkReserveLine.IsChecked, chkBatch.IsChecked, "update_all", CDate(txtDateRequired.Text), My.Settings.UserID, m_UserS)
            CType(op, System.ServiceModel.ICommunicationObject).Close()
            Cursor = Cursors.Arrow
            If iResult = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
            Else
                ' The saved status becomes the new baseline, so keeping it later counts as
                ' unchanged.
                m_initialStatusID = cmbStatus.SelectedValue
                txtCaptionText.Text = pelrirex.Strings.RecordUpdated
            End If

        Catch ex As Exception
            Cursor = Cursors.Arrow
            ' The channel is aborted rather than closed, because closing a faulted WCF channel can
            ' itself throw.
            If op IsNot Nothing Then CType(op, System.ServiceModel.ICommunicationObject).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Me.Title), ex, False)
        End Try
    End Sub

    Private Sub KeyDown_LineUpdate(sender As Object, e As KeyEventArgs)
        ' Key.Enter and Key.Return have the same value, so any Enter press saves the record.
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            updateRecord()
        End If
    End Sub

    Private Sub chkLineUpdate_Click(sender As Object, e As RoutedEventArgs)
        updateRecord()
    End Sub

    ''' <summary>
    ''' The result depends only on whether a status is selected. The order-source prompt never
    ''' changes the return value; choosing Cancel just puts the checkbox back to the stored BuildBuy
    ''' value.
    ''' </summary>
    Private Function ValidateUpdates() As Boolean
        Dim cStatusSelected As MessageBoxResult

        Dim bValidData = ControlValidations.cmbSelected(cmbStatus)

        If Convert.ToBoolean(_dataSet.Tables(0).Rows(0).Item("BuildBuy")) <> chkBuildBuy.IsChecked Then
            cStatusSelected = MessageBox.Show("Change order source", Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            If cStatusSelected = Windows.MessageBoxResult.Cancel Then
                chkBuildBuy.IsChecked = Convert.ToBoolean(_dataSet.Tables(0).Rows(0).Item("BuildBuy"))
            End If
        End If
        Return bValidData
    End Function

    Private Sub runNavigateAcknowledgedDateMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If _dataSet.Tables.Count = 0 Then Exit Sub
        ' A False flag tells the confirm handlers to write the acknowledged date.
        m_popupDateRequired = False
        PopupAckDate.IsOpen = True
        PopupAckDate.Focus()
        ' The calendar is pre-set only when the current text parses as a date.
        If IsDate(txtDateAck.Text) Then
            DateTimeAck.SelectedDate = txtDateAck.Text
        End If
    End Sub

    Private Sub runNavigateRequiredDateMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If _dataSet.Tables.Count = 0 Then Exit Sub
        ' A True flag tells the confirm handlers to write the required date, keeping its time.
        m_popupDateRequired = True
        PopupAckDate.IsOpen = True
        PopupAckDate.Focus()
        If IsDate(txtDateRequired.Text) Then
            DateTimeAck.SelectedDate = txtDateRequired.Text
        End If

    End Sub

    ''' <summary>
    ''' Double-clicking confirms the popup. The acknowledged date is written date-only in the
    ''' display format. The required date takes the picked day but keeps the existing hours and
    ''' minutes, e.g. existing 14:30 plus a new day gives that day at 14:30:00. Text that does not
    ''' parse gives 00:00.
    ''' </summary>
    Private Sub PopUpAckDate_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim currentMinutes, currentHours As Integer
        If Not DateTimeAck.SelectedDate.HasValue Then Exit Sub
        PopupAckDate.IsOpen = False
        If Not m_popupDateRequired Then
            txtDateAck.Text = DateTimeAck.SelectedDate.Value.ToString(settings.getDisplayDateformat)
        Else

            If IsDate(txtDateRequired.Text) Then
            currentHours = DateTime.Parse(txtDateRequired.Text).Hour
            currentMinutes = DateTime.Parse(txtDateRequired.Text).Minute
            End If
            ' Assigning the DateTime to Text converts it using the current culture's default
            ' format.
            txtDateRequired.Text = New DateTime(DateTimeAck.SelectedDate.Value.Year,
                                DateTimeAck.SelectedDate.Value.Month, DateTimeAck.SelectedDate.Value.Day,
                                                currentHours, currentMinutes, 0)
        End If
        ' Confirming saves at once, so the chosen date is stored without a separate update step.
        updateRecord()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Same steps as the double-click handler, triggered by the OK button.
    ''' </summary>
    Private Sub btnPopUpOK_Click(sender As Object, e As RoutedEventArgs)
        Dim currentMinutes, currentHours As Integer

        If Not DateTimeAck.SelectedDate.HasValue Then Exit Sub
        PopupAckDate.IsOpen = False
        If Not m_popupDateRequired Then
            txtDateAck.Text = DateTimeAck.SelectedDate.Value.ToString(settings.getDisplayDateformat)
        Else

            If IsDate(txtDateRequired.Text) Then
            currentHours = DateTime.Parse(txtDateRequired.Text).Hour
            currentMinutes = DateTime.Parse(txtDateRequired.Text).Minute
            End If
            txtDateRequired.Text = New DateTime(DateTimeAck.SelectedDate.Value.Year,
                                DateTimeAck.SelectedDate.Value.Month, DateTimeAck.SelectedDate.Value.Day,
                                                currentHours, currentMinutes, 0)
        End If
        updateRecord()
        e.Handled = True
    End Sub

    Private Sub btnPopUpCancel_Click(sender As Object, e As RoutedEventArgs)
        PopupAckDate.IsOpen = False
    End Sub

    Private Sub btnPopUpCancel_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        PopupAckDate.IsOpen = False
    End Sub

    Private Sub DateTimeAck_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Marking the calendar's selection change as handled keeps it from bubbling up to ancestor
        ' selection-change handlers.
        e.Handled = True
        e.Handled = True
    End Sub

    Private Sub btnDeReserveStock_Click(sender As Object, e As RoutedEventArgs)
        Dim sAnswer As String

        If m_recordFound = False Then Exit Sub

        ' Lines that are not stock orders must have some reserved quantity, either RQty or
        ' RINVQty, before un-reserving. Stock-order lines skip this check.
        If Not _dataSet.Tables(0).Rows(0).Item("StockOrderX") Then
            If (_dataSet.Tables(0).Rows(0).Item("RQty") + _dataSet.Tables(0).Rows(0).Item("RINVQty") = 0) Then
                MessageBox.Show("No reserved stock found", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
        End If

        sAnswer = MessageBox.Show("Remove Reservation? ", "Line Update", MessageBoxButton.OKCancel, MessageBoxImage.Question)

        If sAnswer = vbOK Then
            Try

                Cursor = Cursors.Wait
                Dim iResult As Integer
                Dim op As IOperations = ChannelFactoryOp.CreateChannel
                iResult = op.ReservationUnReserveJob(m_RecordID, My.Settings.UserID, m_UserS)
                CType(op, System.ServiceModel.ICommunicationObject).Close()
                Cursor = Cursors.Arrow
                If iResult = 0 Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer
                Else
                    ' On success the header is reloaded and the issue toolbar is disabled until
                    ' its tab is loaded again.
                    getHeader()
                    toolbarIssue.IsEnabled = False
                    txtCaptionText.Text = "Reservation Cancelled"
                End If
            Catch ex As Exception
                Cursor = Cursors.Arrow
                Dim sMsg = Me.Title + "  Error - unable to removed reserved stock "
                ErrorLog.WriteMsg(sMsg, ex, False)
            End Try
        End If
    End Sub

    Private Sub btnUnLoad_Click(sender As Object, e As RoutedEventArgs)
        Dim sAnswer As String

        If m_recordFound = False Then Exit Sub

        sAnswer = MessageBox.Show("Unload order? ", "Line Update", MessageBoxButton.OKCancel, MessageBoxImage.Question)

        If sAnswer = vbOK Then
            Try

                Cursor = Cursors.Wait
                Dim iResult As Integer
                Dim op As IOperations = ChannelFactoryOp.CreateChannel
                ' The unload goes to the server as a single call. On success the page reloads the
                ' same way as after removing a reservation.
                iResult = op.JobNoUnLoad(m_RecordID, My.Settings.UserID, m_UserS)
                CType(op, System.ServiceModel.ICommunicationObject).Close()
                Cursor = Cursors.Arrow
                If iResult = 0 Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer
                Else
                    getHeader()
                    toolbarIssue.IsEnabled = False
                    txtCaptionText.Text = pelrirex.Strings.RecordUpdated
                End If
            Catch ex As Exception
                Dim sMsg = Me.Title + "  Error - unable to unload order "
                ErrorLog.WriteMsg(sMsg, ex, False)
            End Try
        End If
    End Sub

    Private Sub btnUseFromStock_Click(sender As Object, e As RoutedEventArgs)
        Dim iResult, iUseQty, iAvailableStock As Integer
        Dim sItemNumber, sLotNo As String

        If m_recordFound = False Then Exit Sub
        ' Stock can only be issued to a line that was found and is marked current.
        If m_isCurrent = False Then Exit Sub


        sItemNumber = txtItemNumber.Tag
        Dim dlg As New inv_find_location_win_dlg(sItemNumber, -1)
        dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
        dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2
        dlg.m_OrderSourceID = _dataSet.Tables(0).Rows(0).Item("OrderSourceID")

        If dlg.ShowDialog = True Then
            Try
            ' The requested quantity comes from txtOrderQty1 and is capped at the location's
            ' stock, e.g. asking for 50 where 30 are available issues 30. Text that is not a
            ' number throws and is logged by the Catch block.
            iUseQty = Convert.ToInt32(txtOrderQty1.Text)
            iAvailableStock = dlg.returnAvailableStock
            ' A location with zero or negative stock stops the issue before any other check.
            If iAvailableStock <= 0 Then
                MessageBox.Show("Insufficient Stock at this Location", "Line Update", MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If

            If iUseQty > iAvailableStock Then
                iUseQty = iAvailableStock
            End If

            ' Lines that need a lot must have a lot chosen in the location dialog.
            If _dataSet.Tables(0).Rows(0).Item("LotReq") Then
                If dlg.returnLotNo = "" Then
                    MessageBox.Show("Lot reference required", "Line Update", MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If
            End If

            ' Open child orders only trigger a warning; OK still goes ahead with the issue.
            If _dataSet.Tables(0).Rows(0).Item("BOMChildOrders") > 0 Then
                sLotNo = MessageBox.Show("Child orders for this Line are still open", "Line Update", MessageBoxButton.OKCancel, MessageBoxImage.Exclamation)
                If sLotNo = vbCancel Then Exit Sub
            End If

            Dim op As IOperations = ChannelFactoryOp.CreateChannel
            ' The capped quantity is issued from the chosen stock location in one service call.
            iResult = op.jobnoUseStock(m_RecordID, dlg.returnStockLocationID, iUseQty, False, My.Settings.UserID, m_UserS)
            CType(op, System.ServiceModel.ICommunicationObject).Close()
            If iResult = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If

            getHeader()
            toolbarIssue.IsEnabled = False

            txtCaptionText.Text = pelrirex.Strings.RecordUpdated
            Catch ex As Exception
                Dim sMsg = Me.Title + "  Error - unable to issue stock "
                ErrorLog.WriteMsg(sMsg, ex, False)
            End Try
        End If
    End Sub

    Private Sub btnStockOrder_Click(sender As Object, e As RoutedEventArgs)
        Dim sAnswer As String
        Dim cDlg As StockOrderPage

        If m_recordFound = False Then Exit Sub

        ' Lines whose source is already a stock order are refused, and lines flagged StockOrderX
        ' exit without a message.
        If _dataSet.Tables(0).Rows(0).Item("OrderSourceID") = OrderSource.StockOrder Then
            MessageBox.Show("Stock orders cannot be reserved.", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        If _dataSet.Tables(0).Rows(0).Item("StockOrderX") Then Exit Sub

        If _dataSet.Tables(0).Rows(0).Item("BOMChildOrders") > 0 Then
            sAnswer = MessageBox.Show("Child orders for this Line are still open", "Batch Setup", MessageBoxButton.OKCancel, MessageBoxImage.Exclamation)
            If sAnswer = vbCancel Then Exit Sub
        End If

        ' KeepAlive is False, so navigating back builds a fresh page instead of reusing this one.
        KeepAlive = False
        cDlg = New StockOrderPage(True, False)
        cDlg.m_ItemNumber = txtItemNumber.Tag
        cDlg.m_JobNo = m_RecordNo
        cDlg.m_JobNoID = m_RecordID
        ' The quantity passed on is the order quantity minus the quantity already reserved from
        ' inventory, e.g. 100 - 40 = 60.
        cDlg.m_OrderQty = _dataSet.Tables(0).Rows(0).Item("OrQty") - _dataSet.Tables(0).Rows(0).Item("RINVQty")
        NavigationService.Navigate(cDlg)

    End Sub

    Private Sub btnReinstate_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New prod_jobno_reinstate_dlg(m_WorkOrderID)
        dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
        dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2

        ' After a successful reinstate the page switches to the work order's ID and reloads from
        ' it.
        If dlg.ShowDialog = True Then
            m_RecordID = m_WorkOrderID
            getHeader()
            txtCaptionText.Text = pelrirex.Strings.RecordUpdated
        End If
    End Sub

    Private Sub btnUpdateConvertToStockOrder_Click(sender As Object, e As RoutedEventArgs)
        Dim sAnswer As String
        Dim iResult As Integer

        If m_recordFound = False Then Exit Sub

        sAnswer = MessageBox.Show("Remove from Bill of Material? ", "Line Update", MessageBoxButton.OKCancel, MessageBoxImage.Question)

        If sAnswer = vbOK Then
            Try

                Cursor = Cursors.Wait

                Dim op As IOperations = ChannelFactoryOp.CreateChannel
                ' Converting removes the line from its bill of material on the server. Only a
                ' nonzero result reloads the header.
                iResult = op.ConvertToStockOrder(m_RecordID, My.Settings.UserID, m_UserS)
                CType(op, System.ServiceModel.ICommunicationObject).Close()
                Cursor = Cursors.Arrow
                If iResult = 0 Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer
                Else
                    getHeader()
                    txtCaptionText.Text = pelrirex.Strings.RecordUpdated
                End If

            Catch ex As Exception
                Dim sMsg = Me.Title + "  Error - unable to convert line "
                ErrorLog.WriteMsg(sMsg, ex, False)
            End Try
        End If
    End Sub

    Private Sub MouseUp_HyperLinkLotNo(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        KeepAlive = True
        ' The clicked TextBlock carries the lot identifier in its Tag, which LotRecordPage
        ' receives.
        Dim bq As System.Windows.Controls.TextBlock = e.Source
        Dim nav As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim dlg As New LotRecordPage(bq.Tag)
        nav.Navigate(dlg)
        ' The link turns dark red after navigating, marking it as visited while this page instance
        ' is kept alive.
        bq.Foreground = System.Windows.Media.Brushes.DarkRed
    End Sub

End Class
