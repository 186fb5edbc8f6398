' Handles the picking and shipping-address parts of a production item order page. Pick quantities
' typed into the lvIssue list are checked and written into m_dtRecords1. Serial numbers are chosen
' through a location dialog and flagged as picked on the server. Rows with a positive pick are
' sent as one pick list and marked On-Pick. The purchasing panel loads a job's purchase details
' into dsPurchasing, then builds the ship-to address list with loadAddress, whose address source
' depends on the drop-ship combo index. _bomLoadState is held at 0 while combos are repopulated,
' so their SelectionChanged handlers ignore those programmatic changes.
Option Compare Text
Imports System.Data
Imports System
Imports System.Windows
Imports System.Windows.Input
Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Windows.Markup
Imports System.Globalization
Imports System.Xml
Imports System.ServiceModel
Imports System.Web
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Windows.Documents
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Data.SqlClient
Imports gartara
Imports valrevio.ErrorLog
Imports paramo.globals1
Imports paramo.globals2
Imports paramo.Functions1
Imports paramo.AttributeCache
Imports paramo.globals_server1
Imports paramo.checks1
Imports pelrirex
Imports mireto
Imports System.Text.RegularExpressions
Partial Public Class ProdItemOrderPage
    Inherits Page
    ''' <summary>
    ''' Enter commits the typed pick quantity to the matching row of m_dtRecords1, but only if it is
    ''' a whole number not above OnOrder. For example, with OnOrder 5, typing 7 shows an error and
    ''' restores the stored Pick, while 5 is accepted. Other keys only select the row and tint the
    ''' box.
    ''' </summary>
    Private Sub PickQtyChanged_KeyDown(sender As Object, e As KeyEventArgs)
        Dim tb As TextBox, item As ListViewItem
        tb = DirectCast(e.Source, TextBox)
        ' Selecting the containing ListViewItem makes lvIssue.SelectedIndex point at the row this
        ' box belongs to, so the index below matches the edited line rather than an earlier
        ' selection.
        item = TryCast(ItemsControl.ContainerFromElement(lvIssue, tb), ListViewItem)
        If Not item Is Nothing Then item.IsSelected = True
        tb.Focus()
        tb.Background = Brushes.AntiqueWhite
        ' The index is positional and addresses m_dtRecords1 rows directly, so the list's row
        ' order must match the table's row order.
        Dim index As Integer = lvIssue.SelectedIndex
        If e.Key = Key.Enter Then
            ' Invalid text is marked yellow with a failure tooltip, and the stored Pick is left
            ' unchanged.
            If Not isWholeNumber.valid(tb.Text) Then
                tb.Background = Brushes.Yellow
                tb.ToolTip = "Pick Update Failed"
                Return
            End If
            tb.Background = Brushes.Transparent
            Dim pick_newvalue As Integer = Convert.ToInt32(tb.Text)
            ' Only a value strictly greater than OnOrder is refused, so picking the full order
            ' quantity is allowed.
            If pick_newvalue > m_dtRecords1.Rows(index).Item("OnOrder") Then
                MessageBox.Show("Pick Quantity greater than Order Quantity", Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                tb.Text = CStr(m_dtRecords1.Rows(index).Item("Pick"))
                tb.FontWeight = FontWeights.Regular
                tb.Background = Brushes.Transparent
                tb.ToolTip = "Press Enter to Update"
                Return
            End If
            tb.FontWeight = FontWeights.Regular
            tb.ToolTip = "Preview Updated"
            tb.Background = Brushes.LightGreen
            ' The table is written last, so only a value that passed both checks reaches
            ' m_dtRecords1.
            m_dtRecords1.Rows(index).Item("Pick") = pick_newvalue
        End If
    End Sub
    ''' <summary>
    ''' Runs on every key release and bolds the text when the typed whole number differs from the
    ''' stored Pick, marking an uncommitted change. KeyDown sets the weight back to regular when
    ''' Enter commits or rejects the value. Non-numeric text leaves the weight as it is.
    ''' </summary>
    Private Sub PickQtyChanged_KeyUp(sender As Object, e As KeyEventArgs)
        Dim tb As TextBox, item As ListViewItem
        tb = DirectCast(e.Source, TextBox)
        tb.Focus()
        item = TryCast(ItemsControl.ContainerFromElement(lvIssue, tb), ListViewItem)
        If Not item Is Nothing Then item.IsSelected = True
        Dim index As Integer = lvIssue.SelectedIndex
        If isWholeNumber.valid(tb.Text) Then
            Dim pick_newvalue As Integer = Convert.ToInt32(tb.Text)
            If pick_newvalue <> m_dtRecords1.Rows(index).Item("Pick") Then
                tb.FontWeight = FontWeights.Bold
            End If
        End If
    End Sub
    ''' <summary>
    ''' Hover feedback: shows a thin light-blue border while the pointer is over an editable box,
    ''' and MouseLeave_UpdateModeLeave removes it.
    ''' </summary>
    Private Sub MouseEnter_UpdateMode(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim tbMouseEnter As TextBox
        tbMouseEnter = DirectCast(e.Source, TextBox)
        tbMouseEnter.BorderBrush = Brushes.LightBlue
        tbMouseEnter.BorderThickness = New Thickness(1)

    End Sub
    Private Sub MouseLeave_UpdateModeLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim tbMouseEnter As TextBox
        tbMouseEnter = DirectCast(e.Source, TextBox)
        tbMouseEnter.BorderBrush = Brushes.Transparent
        tbMouseEnter.BorderThickness = New Thickness(0)

    End Sub
    ''' <summary>
    ''' Lets the user pick a serial for a line with a pick of at most 1 and a positive LocationID.
    ''' The chosen serial is accepted only if its location equals the row's LocationID and no other
    ''' row already holds the same SerialID.
    ''' </summary>
    Private Sub Click_SelectSerialNo(sender As Object, e As RoutedEventArgs)
        Dim bPicker As Button, item As ListViewItem
        bPicker = DirectCast(e.Source, Button)
        item = TryCast(ItemsControl.ContainerFromElement(lvIssue, bPicker), ListViewItem)
        If Not item Is Nothing Then item.IsSelected = True
        Dim index As Integer = lvIssue.SelectedIndex
        ' For example, a Pick of 3 is refused, because one serial number covers a single unit.
        If Convert.ToInt32(m_dtRecords1.Rows(index).Item("Pick")) > 1 Then
            MessageBox.Show("Quantity must be serialised", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If
        If Convert.ToInt32(m_dtRecords1.Rows(index).Item("LocationID")) <= 0 Then
            MessageBox.Show("Line must have pick location", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If
        Dim dlg As New inv_serial_locations_dlg(m_dtRecords1.Rows(index).Item("ItemNumber").ToString(), _
                                                m_dtRecords1.Rows(index).Item("Description").ToString, _
                                                Convert.ToInt32(m_dtRecords1.Rows(index).Item("LocationID")), _
                                               m_dtRecords1.Rows(index).Item("Warehouse").ToString, _
                                              m_dtRecords1.Rows(index).Item("Location").ToString, _
                                              Convert.ToInt32(m_dtRecords1.Rows(index).Item("SerialID")),
                                              True)
        Dim res As Boolean?
        ' Centres the dialog on the primary screen from its own size.
        dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
        dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2
        res = dlg.ShowDialog
        ' res is a nullable Boolean, so a cancelled or closed dialog (False or Nothing) changes
        ' nothing.
        If res = True Then
            If dlg.returnLocationID <> Convert.ToInt32(m_dtRecords1.Rows(index).Item("LocationID")) Then
                MessageBox.Show("Serial Location does not match", Me.Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If
            If SerialNoInUse(dlg.returnSerialID, index) Then
                MessageBox.Show("Serial No in use", Me.Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If
            ' The server pick status is set before the local row gets the new SerialNo and
            ' SerialID. A failed service call is only logged inside UpdateSerialPickStatus, so the
            ' row is still updated.
            UpdateSerialPickStatus(True, dlg.returnSerialID, CType(m_dtRecords1.Rows(index).Item("PickID"), Integer))
            m_dtRecords1.Rows(index).Item("SerialNo") = dlg.returnSerialNo
            m_dtRecords1.Rows(index).Item("SerialID") = dlg.returnSerialID
            ' Commits the row edits so the row no longer reads as modified.
            m_dtRecords1.AcceptChanges()
        End If
    End Sub
    ''' <summary>
    ''' Linear scan that returns True when any row other than row has this SerialID. The edited row
    ''' is skipped, so choosing the serial it already holds is not a conflict.
    ''' </summary>
    Private Function SerialNoInUse(SerialID As Integer, row As Integer) As Boolean
        For icount As Integer = 0 To m_dtRecords1.Rows.Count - 1
            If CBool(m_dtRecords1.Rows(icount).Item("SerialID") = SerialID And Not icount = row) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Sends the picked flag as 1 or 0 with the "update_pickstatus" action; rowID carries the
    ''' line's PickID from the caller. The channel is opened for this one call and closed
    ''' afterwards. Exceptions are logged but not rethrown, and the returned count is not checked.
    ''' </summary>
    Private Sub UpdateSerialPickStatus(isPicked As Boolean, SerialID As Integer, rowID As Integer)
        Try
            Dim retn As Integer, pick As Integer = 0
            If isPicked Then pick = 1
            Dim client As gartara.IOperations = globals2.ChannelFactoryOp.CreateChannel()
            retn = client.SerialHeaderUpdate(SerialID, rowID, "", "", pick, "update_pickstatus", My.Settings.UserID, m_UserS)
            DirectCast(client, System.ServiceModel.IClientChannel).Close()
        Catch ex As Exception
            Dim strError As String = Title + " , Error  - unable to update serial status  "
            ErrorLog.WriteMsg(strError, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' AcceptChanges runs first so all pending row edits are committed before the pick list is
    ''' built from the table.
    ''' </summary>
    Private Sub btnPickList_Click(sender As Object, e As RoutedEventArgs)
        m_dtRecords1.AcceptChanges()
        updatePickListStatus()
    End Sub
    ''' <summary>
    ''' Builds a table of WorkOrderID, JobNoID and PickID for each row whose Pick is above 0 and
    ''' sends it in a single service call. Rows with a Pick of 0 are neither sent nor changed. A
    ''' return of 0 is shown as a server failure.
    ''' </summary>
    Private Sub updatePickListStatus()
        Dim dtPicked As DataTable, updated As Integer, client As IOperations
        Dim strError As String
        Try
            Me.Cursor = Cursors.Wait
            dtPicked = New DataTable("orderlines")
            dtPicked.Columns.Add("WorkOrderID", GetType(Integer))
            dtPicked.Columns.Add("JobNoID", GetType(Integer))
            dtPicked.Columns.Add("PickID", GetType(Integer))
            For icount As Integer = 0 To m_dtRecords1.Rows.Count - 1
                If Convert.ToInt32(m_dtRecords1.Rows(icount).Item("Pick")) > 0 Then
                    dtPicked.Rows.Add(m_WorkOrderID, m_dtRecords1.Rows(icount).Item("JobNoID"), m_dtRecords1.Rows(icount).Item("PickID"))
                    ' The status changes locally before the server call, so a row reads On-Pick
                    ' even when the server reports no update.
                    m_dtRecords1.Rows(icount).Item("Status") = "On-Pick"
                End If
            Next
            dtPicked.AcceptChanges()

            client = globals2.ChannelFactoryOp.CreateChannel()
            updated = client.PickupdateSalesOrderPickListStatus(dtPicked, My.Settings.UserID, m_UserS)
            DirectCast(client, System.ServiceModel.IClientChannel).Close()
            Me.Cursor = Cursors.Arrow
            If updated = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
            Else
                txtCaptionText.Text = "Records On-Pick"
            End If
        Catch ex As Exception
            strError = Title + " , Error  - unable to update pick status  "
            ErrorLog.WriteMsg(strError, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Binds the ship-method combo to the ShipMethods table keyed by ShipMethodID. On error the
    ''' combo is left as it was and the error is logged.
    ''' </summary>
    Private Sub loadoeAttributes()
        Try
            cmbDefaultShipMethod.SelectedValuePath = "ShipMethodID"
            cmbDefaultShipMethod.ItemsSource = ShipMethods().DefaultView
        Catch ex As Exception
            Dim strError As String = Title + " , Error  - unable to read ship methods "
            ErrorLog.WriteMsg(strError, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Fills dtAddresses and the ship-to combo for the current drop-ship choice. Index 2 uses the
    ''' customer's addresses: all of them for a current record, otherwise only the saved shipping
    ''' address, with "(AccountID)" appended to its name. Other indices use a copy of
    ''' CompanyAddresses, and accountName stays the company name.
    ''' </summary>
    Private Sub loadAddress(ShippingAddressID As Integer, CustomerID As Integer)
        Dim dt As DataTable
        accountName = My.Settings.AccountName
        If cmbDropShip.SelectedIndex = 2 Then
            dt = AccountBalance(ReportEnums.Source.Customer, CStr(CustomerID), "")
            ' Only exactly one returned row counts as found; otherwise accountName becomes a
            ' not-found message.
            If dt.Rows.Count = 1 Then
                accountName = CStr(dt.Rows(0).Item("AccountName"))
            Else
                accountName = "Dropship Customer Account " + CustomerID.ToString() + " not found"
            End If
            If m_isCurrent Then
                dtAddresses = Addresses.loadAddressNoCacheDB(ReportEnums.AddressEntities.Customer, CustomerID).Copy
            Else
                dtAddresses = Addresses.loadAddressNoCacheDB(ShippingAddressID).Copy
                If dtAddresses.Rows.Count = 1 Then
                    dtAddresses.Rows(0).Item("UseName") = True
                    dtAddresses.Rows(0).Item("Name") = dtAddresses.Rows(0).Item("Name") + " (" + dtAddresses.Rows(0).Item("AccountID").ToString() + ")"
                End If
            End If
        Else
            dtAddresses = CompanyAddresses.Copy
        End If
        ' adrShipTo becomes the row index of ShippingAddressID, and the later checks treat a
        ' negative value as not found. This is why loadAddress(0, 0) leaves the combo with no
        ' selection.
        adrShipTo = Addresses.getIndex2(dtAddresses, ShippingAddressID)
        ' For index 1, UseName is forced on the selected company address before its text is built.
        If cmbDropShip.SelectedIndex = 1 And adrShipTo >= 0 Then
            dtAddresses.Rows(adrShipTo).Item("UseName") = True
        End If
        txtDeliveryAddress.Text = Addresses.AddressString(dtAddresses, accountName, adrShipTo, True)
        ' While the flag is 0, cmbAddressIndexShip_SelectionChanged ignores the events raised by
        ' rebinding the combo and setting its value. The flag returns to 1 at the end.
        _bomLoadState = 0
        cmbAddressIndexShip.SelectedValuePath = "AddressID"
        cmbAddressIndexShip.ItemsSource = Addresses.ShippingTable(dtAddresses).DefaultView
        If adrShipTo >= 0 Then
            cmbAddressIndexShip.SelectedValue = dtAddresses.Rows(adrShipTo).Item("AddressID")
        Else
            cmbAddressIndexShip.SelectedIndex = -1
        End If
        _bomLoadState = 1
    End Sub
    ''' <summary>
    ''' Shows the supplier name and ID and returns its currency symbol. It returns an empty string
    ''' when exactly one row is not found, so the unit price then shows without a symbol.
    ''' </summary>
    Private Function loadSupplierHeader(SupplierAccountID As Integer) As String
        Dim dt As DataTable = AccountBalance(ReportEnums.Source.Supplier, CStr(SupplierAccountID), "")
        If dt.Rows.Count = 1 Then
            txtSupplierAccount.Text = " " + dt.Rows(0).Item("AccountName") + " (" + SupplierAccountID.ToString() + ")"
            Return CType(dt.Rows(0).Item("CurrencySymbol"), String)
        Else
            txtSupplierAccount.Text = "  account not found   (" + SupplierAccountID.ToString() + ")"
            Return ""
        End If
    End Function
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim tbMouseEnter As TextBlock
        tbMouseEnter = DirectCast(e.Source, TextBlock)
        tbMouseEnter.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim tbMouseEnter As TextBlock
        tbMouseEnter = DirectCast(e.Source, TextBlock)
        tbMouseEnter.TextDecorations = Nothing
    End Sub
    ''' <summary>
    ''' Maps the chosen AddressID back to its row in dtAddresses, then updates adrShipTo and the
    ''' delivery text. The event is ignored while a load holds _bomLoadState at 0.
    ''' </summary>
    Private Sub cmbAddressIndexShip_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        If _bomLoadState = 0 Then
            e.Handled = True
            Return
        End If
        Dim selitem As DataRowView
        selitem = DirectCast(e.AddedItems(0), DataRowView)
        For icount As Integer = 0 To dtAddresses.Rows.Count - 1
            If dtAddresses.Rows(icount).Item("AddressID") = selitem.Item("AddressID") Then
                adrShipTo = icount
                txtDeliveryAddress.Text = Addresses.AddressString(dtAddresses, accountName, icount, True)
                Exit For
            End If
        Next
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Works only for a found, current record. The dialog edits a copy of dtAddresses, so the
    ''' page's table is touched only after the dialog reports an update. It is then reloaded with
    ''' the returned AddressID, which is also stored as shAddressID in the header row.
    ''' </summary>
    Private Sub btnModifyShipTo_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If Not m_recordFound Then Return
        If Not m_isCurrent Then Return
        Dim dlgAdr As AddressEditWindow, res As Boolean?
        dlgAdr = New AddressEditWindow
        dlgAdr.Top = (SystemParameters.PrimaryScreenHeight - dlgAdr.Height) / 2
        dlgAdr.Left = (SystemParameters.PrimaryScreenWidth - dlgAdr.Width) / 2
        dlgAdr.AdrIndex = adrShipTo
        ' Drop-ship index 2 edits the header CustomerID's customer addresses; other indices edit
        ' the company account's addresses.
        If cmbDropShip.SelectedIndex = 2 Then
            dlgAdr.m_AccountID = CType(dsPurchasing.Tables(0).Rows(0).Item("CustomerID"), Integer)
            dlgAdr.EntityType = ReportEnums.AddressEntities.Customer
        Else
            dlgAdr.m_AccountID = My.Settings.AccountID
            dlgAdr.m_AccountName = My.Settings.AccountName
            dlgAdr.EntityType = ReportEnums.AddressEntities.Company
        End If
        ' Overrides the name set in the company branch with the page's accountName, which may be a
        ' customer name.
        dlgAdr.m_AccountName = accountName
        dlgAdr.TypeID = ReportEnums.AddressTypes.Shipping
        dlgAdr.dtAddresses = dtAddresses.Copy()
        res = dlgAdr.ShowDialog
        If res = True Then
            If dlgAdr.isUpdated Then
                ' Clears the table before reloading, so loadAddress rebuilds dtAddresses from its
                ' source instead of adding to old rows.
                dtAddresses.Clear()
                loadAddress(dlgAdr.m_AddressID, CType(dsPurchasing.Tables(0).Rows(0).Item("CustomerID"), Integer))
                dsPurchasing.Tables(0).Rows(0).Item("shAddressID") = dlgAdr.m_AddressID
                ' loadAddress has already set _bomLoadState back to 1, so this selection runs the
                ' SelectionChanged handler and refreshes adrShipTo and the delivery text.
                cmbAddressIndexShip.SelectedValue = dlgAdr.m_AddressID
            End If
        End If
    End Sub
    ''' <summary>
    ''' An index below 2 reloads company addresses with no selection. Index 2 asks for a customer
    ''' account and loads that customer's addresses only if the dialog returns True. The event is
    ''' ignored during loads.
    ''' </summary>
    Private Sub cmbDropShip_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        If _bomLoadState = 0 Then
            e.Handled = True
            Return
        End If
        If cmbDropShip.SelectedIndex < 2 Then
            loadAddress(0, 0)
        ElseIf cmbDropShip.SelectedIndex = 2 Then
            Dim dlgCustomerRef As AccountIndexDialog, res As Boolean?
            dlgCustomerRef = New AccountIndexDialog(0, -1)
            dlgCustomerRef.isCustomer = True
            dlgCustomerRef.Top = (SystemParameters.PrimaryScreenHeight - dlgCustomerRef.Height) / 2
            dlgCustomerRef.Left = (SystemParameters.PrimaryScreenWidth - dlgCustomerRef.Width) / 2
            res = dlgCustomerRef.ShowDialog
            If res = True Then
                accountName = dlgCustomerRef.retnAccountName
                loadAddress(0, dlgCustomerRef.retnAccountID)
            End If
        End If
        e.Handled = True
    End Sub
   
    ''' <summary>
    ''' Sends the selected ship-to AddressID, ship method, drop-ship index and header CustomerID for
    ''' m_RecordID in one call. A return of 0 is shown as a server failure; exceptions are logged.
    ''' </summary>
    Private Sub btnUpdateAddress_Click(sender As Object, e As RoutedEventArgs)
        Me.Cursor = Cursors.Wait
        Dim strMsg As String
        Try
            Dim updated As Integer
            Dim client As gartara.IOperations = globals2.ChannelFactoryOp.CreateChannel()
            updated = CInt(client.poLineAddressUpdate(m_RecordID, _
                                                  CInt(cmbAddressIndexShip.SelectedValue), _
                                                  CInt(cmbDefaultShipMethod.SelectedValue), _
                                                      cmbDropShip.SelectedIndex, _
                                                  CType(dsPurchasing.Tables(0).Rows(0).Item("CustomerID"), Integer), _
                                                  My.Settings.UserID, _
                                                  m_UserS))
            DirectCast(client, System.ServiceModel.IClientChannel).Close()
            Me.Cursor = Cursors.Arrow
            If updated = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
            Else
                txtCaptionText.Text = Strings1.RecordUpdated
            End If
        Catch ex As Exception
            strMsg = Title + " , Error - unable to update details "
            ErrorLog.WriteMsg(strMsg, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Marks the event handled so it does not bubble further. The chosen method reaches the server
    ''' only through btnUpdateAddress_Click.
    ''' </summary>
    Private Sub cmbDefaultShipMethod_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub
    
    ''' <summary>
    ''' Reloads the purchasing panel: it clears the display fields and fetches a dataset whose table
    ''' 0 holds the header row and table 1 the listed lines. Current records get an editable toolbar
    ''' and combos; other records are read-only. _bomLoadState is set to 0 so the combo changes
    ''' below do not act as user edits.
    ''' </summary>
    Private Sub loadPurchasingDetails()
        Dim client1 As IOperations, strCurrency As String, strTitle1 As String
        Try
            _bomLoadState = 0
            lblShipMethod.Text = CLabels.ShipMethod
            dsPurchasing.Clear()
            txtPOUnitPrice.Text = ""
            txtPOUom.Text = ""
            txtPOQuantity.Text = ""
            txtSupplierAccount.Text = ""
            txtDeliveryAddress.Text = ""
            client1 = globals2.ChannelFactoryOp.CreateChannel()
            dsPurchasing = client1.poJobDetailsLoad(m_RecordID, My.Settings.UserID, m_UserS)
            DirectCast(client1, System.ServiceModel.IClientChannel).Close()
            lvPurchasing.ItemsSource = dsPurchasing.Tables(1).DefaultView
            txtCaptionText.Text = "Completed Records: " + lvPurchasing.Items.Count.ToString
            If m_isCurrent Then
                loadoeAttributes()
                ' The ship method is set here right after binding, and set again after loadAddress
                ' further down.
                cmbDefaultShipMethod.SelectedValue = dsPurchasing.Tables(0).Rows(0).Item("ShipMethodID")
                toolBarPurchasing.Visibility = Visibility.Visible
                cmbDefaultShipMethod.IsEnabled = True
                cmbAddressIndexShip.IsEnabled = True
                cmbDropShip.IsEnabled = True
            Else
                toolBarPurchasing.Visibility = Visibility.Hidden
                cmbDefaultShipMethod.IsEnabled = False
                cmbAddressIndexShip.IsEnabled = False
                cmbDropShip.IsEnabled = False

            End If
            If dsPurchasing.Tables.Count > 0 Then
                If dsPurchasing.Tables(0).Rows.Count > 0 Then
                    strCurrency = loadSupplierHeader(CType(dsPurchasing.Tables(0).Rows(0).Item("SupplierID"), Integer))
                    ' Setting the drop-ship index would normally run cmbDropShip_SelectionChanged,
                    ' but the flag is still 0, so no customer dialog opens; loadAddress then uses
                    ' the saved address instead.
                    cmbDropShip.SelectedIndex = CInt(dsPurchasing.Tables(0).Rows(0).Item("dsLine"))
                    txtPOUnitPrice.Text = strCurrency + Convert.ToDecimal(dsPurchasing.Tables(0).Rows(0).Item("POUnitPrice")).ToString("N2")
                    ' Shows the purchase unit and its multiple to four decimals, with the unit
                    ' price and quantity formatted the same way.
                    txtPOUom.Text = dsPurchasing.Tables(0).Rows(0).Item("POUnit") + "   x   " + Convert.ToDecimal(dsPurchasing.Tables(0).Rows(0).Item("POMultiple")).ToString("N4")
                    txtPOQuantity.Text = Convert.ToDecimal(dsPurchasing.Tables(0).Rows(0).Item("POOrderQuantity")).ToString("N4")
                    ' loadAddress sets _bomLoadState back to 1 when it finishes, so the flag is
                    ' already 1 from this point.
                    loadAddress(CType(dsPurchasing.Tables(0).Rows(0).Item("shAddressID"), Integer), CType(dsPurchasing.Tables(0).Rows(0).Item("CustomerID"), Integer))
                    cmbDefaultShipMethod.SelectedValue = dsPurchasing.Tables(0).Rows(0).Item("ShipMethodID")
                End If
            End If
            _bomLoadState = 1
        Catch ex As Exception
            strTitle1 = Title + " , Error  - unable to load data"
            ErrorLog.WriteMsg(strTitle1, ex, False)
        End Try
    End Sub
   
    ''' <summary>
    ''' Stores the page's preferences when it is unloaded.
    ''' </summary>
    Private Sub Page_UnLoaded()
        saveKeys()
    End Sub
    
    ''' <summary>
    ''' Writes the three checkbox states as strings under a subkey named after Me.Name in the
    ''' current user's software key, creating the keys when missing. It then saves the search
    ''' history to "&lt;page name&gt;_search.xml" in the user's local program data folder. Any
    ''' exception is swallowed.
    ''' </summary>
    Private Sub saveKeys()
        Dim regkey As Microsoft.Win32.RegistryKey, regKeysLine As Microsoft.Win32.RegistryKey
        Dim regKeySoftware As Microsoft.Win32.RegistryKey, regKeyCompany As Microsoft.Win32.RegistryKey
        Try
            regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Me.Name, True)
            If regkey Is Nothing = False Then 'Write
                regkey.SetValue("viewissuelineonly", chkViewIssueLineNoOnly.IsChecked.ToString())
                regkey.SetValue("print", chkAlwaysPrint.IsChecked.ToString())
                regkey.SetValue("printstockissue", chkChildStockAlwaysPrint.IsChecked.ToString())
                regkey.Close()
            Else
                ' CreateSubKey opens the key if it already exists and creates it otherwise, so
                ' both levels are safe to call on a first run.
                regKeySoftware = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                regKeyCompany = regKeySoftware.CreateSubKey("Beltevex")
                regKeysLine = regKeyCompany.CreateSubKey(Me.Name)
                regKeysLine.SetValue("viewissuelineonly", chkViewIssueLineNoOnly.IsChecked.ToString())
                regKeysLine.SetValue("print", chkAlwaysPrint.IsChecked.ToString())
                regKeysLine.SetValue("printstockissue", chkChildStockAlwaysPrint.IsChecked.ToString())
                regKeysLine.Close()
            End If
            ' This runs in the same Try as the registry writes, so a registry exception also skips
            ' saving the search history.
            settings.saveSearchIndexTable(dtSearchHistory, Path.Combine(filepaths.LocalUserProgramData(), Me.Name + "_search.xml"))
        Catch ex As Exception
        End Try
    End Sub

End Class
