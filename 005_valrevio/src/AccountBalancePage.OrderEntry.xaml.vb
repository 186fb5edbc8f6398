' Builds and prices the lines of a sales order held in dtLines, which is bound to DataGridPreview.
' Customer type, discount, currency and conversion rate come from the first row of _headerTable.
' loadNewItem inserts a row at the top, selects it and passes it to applyDefaultLineSalesPrice,
' which may call unitConversion before writing the price. Edits, removals and repricing all end in
' findTotalValue, which refreshes the discount and total boxes. Confirming needs validateEntries
' to pass; onAccount then checks the balance and hands a copy of the lines to
' SalesOrderConfirmDialog. Option Compare Text makes string comparisons in this file, such as the
' error checks in setErrorStatus, case-insensitive.
Option Compare Text

Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports gartara
Imports pelrirex
Imports mireto

Partial Public Class AccountBalancePage
    Inherits Page


    ''' <summary>
    ''' Converts a line to another unit only when its uomID differs; otherwise it changes nothing
    ''' and returns True. The current quantity is first expressed in stock units (Quantity times the
    ''' current uomMultiple), then either reset or divided by the new multiple. It returns False,
    ''' with the row's unit left unchanged, when the user cancels or the quantity cannot be split.
    ''' </summary>
    Private Function unitConversion(ByRef drv As System.Data.DataRowView, ByVal uomID As Integer, ByVal uomMultiple As Decimal, ByVal Unit As String) As Boolean
        If drv("uomID") <> uomID Then
            'perform some unit conversion on line
            Dim stockQuantity As Integer
            stockQuantity = drv("Quantity")
            ' stockQuantity is an Integer, so a product with a fractional multiple is rounded when
            ' stored back.
            stockQuantity = stockQuantity * drv("uomMultiple")

            ' Example: 3 pieces (multiple 1) moving to a box of 6 gives 3 < 6, so the user is
            ' asked to raise the line to one whole box.
            If stockQuantity < uomMultiple Then 'new uom is larger
                Dim msgNewUnitMultiple As MessageBoxResult
                msgNewUnitMultiple = MessageBox.Show("Stock Quantity increase required from " & stockQuantity.ToString & " to " & uomMultiple.ToString("N2"), "Sale Price Adjustment", MessageBoxButton.OKCancel, MessageBoxImage.Question)
                If msgNewUnitMultiple = MessageBoxResult.OK Then
                    ' One unit of the new uom equals uomMultiple stock units, so 1 here means 6
                    ' pieces in the example above.
                    drv("Quantity") = 1
                End If
                If msgNewUnitMultiple = MessageBoxResult.Cancel Then
                    Return False
                End If
            Else
                'check new qtyconversion
                If isDivisible(stockQuantity, uomMultiple) Then
                    ' Example: 12 pieces moving to a box of 6 gives Quantity 2, provided
                    ' isDivisible accepts 12 and 6.
                    drv("Quantity") = (stockQuantity / Convert.ToInt32(uomMultiple))
                Else
                    MessageBox.Show(Strings1.UnitQuantityConversionNotDivisible(), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                End If
            End If
            drv("uomID") = uomID
            drv("Unit") = Unit
            drv("uomMultiple") = uomMultiple
            ' Callers must write a new UnitPrice after this returns; applyDefaultLineSalesPrice
            ' does so straight after a True result.
            drv("UnitPrice") = 0 'assume that the new price is not yet available
            findTotalValue() 'update value
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns False when there is no header row, because the order type and default discount below
    ''' are read from it. It returns False on any exception, which is logged. On success it returns
    ''' True, with the new line first in the grid and selected.
    ''' </summary>
    Private Function loadNewItem(ByVal ItemNo As String, ByVal NewItemDesc As String, ByVal UnitDesc As String, ByVal discontinued As Boolean, ByVal NonStock As Boolean, ByVal DefaultInvLeadTime As Integer, ByVal isQuotation As Boolean, ByVal uomID As Integer) As Boolean
        If _headerTable.Rows.Count = 0 Then
            Return False
        End If
        Try
            Dim newRow As DataRow = dtLines.NewRow
            newRow("uomID") = uomID
            ' A new line always starts in the item's default unit. applyDefaultLineSalesPrice may
            ' then convert it to the unit of the price it finds.
            newRow("uomMultiple") = 1 'ItemUnitMultiple of 1 means default uom i.e. Item.usomID
            newRow("ItemNumber") = ItemNo
            newRow("Description") = NewItemDesc
            newRow("Unit") = UnitDesc
            newRow("ContractNo") = ""
            newRow("LeadTime") = DefaultInvLeadTime
            If NonStock Then
                newRow("OrderTypeID") = DocumentEnums.SalesOrderTypes.BackOrder
            Else
                newRow("OrderTypeID") = DocumentEnums.SalesOrderTypes.Stock
            End If
            ' For this header type, a stock item is booked as Reserved instead of Stock. Non-stock
            ' items stay BackOrder.
            If (CInt(_headerTable.Rows(0).Item("TypeID")) = 5) And (NonStock = False) Then 'reservestock
                newRow("OrderTypeID") = DocumentEnums.SalesOrderTypes.Reserved
            End If

            ' getstock returns 0 when the lookup fails or returns nothing, so a failed lookup
            ' flags the row in the same way as no stock.
            Dim freeStock As Integer = getstock(ItemNo)
            If freeStock < CInt(newRow("Quantity")) Then
                newRow.SetColumnError("Quantity", "Available Stock: " & freeStock.ToString)
            End If

            ' Asterisks around the description mark a discontinued item in the grid without
            ' changing any other field.
            If discontinued Then
                newRow("Description") = "*" & newRow("Description").ToString & "*"
            End If
            newRow("Quantity") = 1
            newRow("ItemDiscount") = _headerTable.Rows(0).Item("Discount")

            ' Inserting at index 0 puts the newest item at the top. Selecting index 0 next relies
            ' on the grid showing rows in table order.
            dtLines.Rows.InsertAt(newRow, 0)
            DataGridPreview.SelectedIndex = 0 'must set this to select new item might otherwise cause
            'a problem when not set before applydefault sales 
            'this happens when the first item added is from an
            'item similarity - only with a few types of customer
            'a drv missing value error is returned
            If Not isQuotation Then
                ' The row is taken from the grid selection, so the selection set above decides
                ' which line gets priced. Quotations skip default pricing and keep price 0.
                Dim drv As System.Data.DataRowView = DataGridPreview.SelectedItem
                applyDefaultLineSalesPrice(drv, True)
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToAddRecord(Title), ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Prices a line in two tiers. It first looks for a price row with type 0 for this account and
    ''' item. If none is found, it tries the customer's TypeID and converts that price into the
    ''' order currency. When neither exists, the line is marked "missing" with price 0. With onLoad
    ''' True, the quantity is set to the price's MinQuantity. Otherwise the user is asked to raise a
    ''' smaller quantity.
    ''' </summary>
    Private Sub applyDefaultLineSalesPrice(ByRef drv As System.Data.DataRowView, ByVal onLoad As Boolean)
        Dim dtSalePrices As DataTable = LoadSaleAndContractPrices(m_accountiD, drv("ItemNumber").ToString)
        Dim SPFound As Integer
        ' getPriceIndex returns a negative index when no price row fits this type and quantity.
        SPFound = getPriceIndex(dtSalePrices, 0, CInt(drv("Quantity")))
        If SPFound >= 0 Then
            ' If the unit change is refused, the line keeps its old unit, quantity and price.
            If Not unitConversion(drv, dtSalePrices.Rows(SPFound)("uomID"), dtSalePrices.Rows(SPFound)("uomMultiple"), CStr(dtSalePrices.Rows(SPFound)("Unit"))) Then
                Exit Sub
            End If
            drv("PriceType") = dtSalePrices.Rows(SPFound)("PriceType")
            ' A matched price of this first tier replaces the header discount with 0. The fallback
            ' tier below keeps the header discount.
            drv("ItemDiscount") = 0
            If onLoad Then
                drv("Quantity") = dtSalePrices.Rows(SPFound)("MinQuantity")
            End If

            Dim intQty As Integer = CInt(drv("Quantity"))
            ' With onLoad True, the quantity was just set to MinQuantity, so this prompt only
            ' appears for repricing of existing lines. Example: quantity 3 against MinQuantity 10
            ' asks for 10; Cancel undoes the row edit and leaves the price untouched.
            If intQty < CInt(dtSalePrices.Rows(SPFound)("MinQuantity")) Then
                Dim msgNewUnitPrice As MessageBoxResult
                msgNewUnitPrice = MessageBox.Show("Quantity increase required from " & intQty.ToString & " to " & dtSalePrices.Rows(SPFound)("MinQuantity").ToString, "Sale Price Adjustment", MessageBoxButton.OKCancel, MessageBoxImage.Question)
                If msgNewUnitPrice = MessageBoxResult.OK Then
                    drv("Quantity") = dtSalePrices.Rows(SPFound)("MinQuantity")
                ElseIf msgNewUnitPrice = MessageBoxResult.Cancel Then
                    drv.CancelEdit()
                    Exit Sub
                End If
            End If
            drv("ContractNo") = dtSalePrices.Rows(SPFound)("ContractNo")
            ' This tier's price is stored without currency conversion, unlike the type default
            ' price below.
            drv("UnitPrice") = dtSalePrices.Rows(SPFound)("UnitPrice")
            drv("LeadTime") = dtSalePrices.Rows(SPFound)("LeadTime")
        Else
            'check for cust type Default price
            drv("ItemDiscount") = Decimal.Round(CDec(_headerTable.Rows(0).Item("Discount")), 2)
            drv("ContractNo") = ""
            SPFound = getPriceIndex(dtSalePrices, CInt(_headerTable.Rows(0).Item("TypeID")), CInt(drv("Quantity")))
            If SPFound >= 0 Then 'use the Customer Type Default price
                If Not unitConversion(drv, dtSalePrices.Rows(SPFound)("uomID"), dtSalePrices.Rows(SPFound)("uomMultiple"), CStr(dtSalePrices.Rows(SPFound)("Unit"))) Then
                    Exit Sub
                End If
                If onLoad Then
                    drv("Quantity") = dtSalePrices.Rows(SPFound)("MinQuantity")
                End If
                drv("PriceType") = dtSalePrices.Rows(SPFound)("PriceType")
                Dim intQty As Integer = CInt(drv("Quantity"))
                If intQty < CInt(dtSalePrices.Rows(SPFound)("MinQuantity")) Then
                    Dim msgNewUnitPrice As MessageBoxResult
                    msgNewUnitPrice = MessageBox.Show("Quantity increase required from " & intQty.ToString & " to " & dtSalePrices.Rows(SPFound)("MinQuantity").ToString, "Sale Price Adjustment", MessageBoxButton.OKCancel, MessageBoxImage.Question)
                    If msgNewUnitPrice = MessageBoxResult.OK Then
                        drv("Quantity") = dtSalePrices.Rows(SPFound)("MinQuantity")
                    ElseIf msgNewUnitPrice = MessageBoxResult.Cancel Then
                        drv.CancelEdit()
                        Exit Sub
                    End If
                End If
                ' Example: a default price of 10.00 at ConversionRate 1.25 becomes 12.5000 in the
                ' order currency, rounded to 4 decimals.
                drv("UnitPrice") = Decimal.Round(CDec(dtSalePrices.Rows(SPFound)("UnitPrice")) * CDec(_headerTable.Rows(0).Item("ConversionRate")), 4) 'get price in order currency
                drv("LeadTime") = dtSalePrices.Rows(SPFound)("LeadTime")
            Else
                ' Setting "missing" marks the line as having no price at all. validateEntries
                ' later overwrites PriceType with "n.a." on every run.
                drv("PriceType") = "missing" 'should also not allow confirm and save
                drv("UnitPrice") = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' Removes the string from the combo's items and calls itself again until Contains no longer
    ''' finds it, so every duplicate entry is removed. The result is always True.
    ''' </summary>
    Private Function removeItemSearchValue(ByVal searchStr As String) As Boolean
        If cmbNewItem.Items.Contains(searchStr) Then
            cmbNewItem.Items.Remove(searchStr)
            removeItemSearchValue(searchStr)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Opens a new service channel for each call and closes it after a successful load. On any
    ''' exception it aborts the channel, logs the error and returns the default 0. Only the first
    ''' row of the first returned table is read. An empty table makes Rows(0) throw, so that case
    ''' also ends as 0.
    ''' </summary>
    Private Function getstock(ByVal itemno As String) As Integer
        Dim freeStock As Integer
        Dim channel1 As IOperations = Nothing
        Try
            Dim reservedStock As Integer
            channel1 = ChannelFactoryOp.CreateChannel()
            Dim ds1 As DataSet = channel1.ItemStockLoad(itemno, 1, My.Settings.UserID, m_UserS)
            DirectCast(channel1, ICommunicationObject).Close()
            If ds1.Tables.Count = 0 Then
                Return 0
            End If
            freeStock = ds1.Tables(0).Rows(0)("FreeStock")
            reservedStock = ds1.Tables(0).Rows(0)("ReservedStock")
        Catch ex As Exception
            If channel1 IsNot Nothing Then
                DirectCast(channel1, ICommunicationObject).Abort()
            End If
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Item Stock"), ex, False)
        End Try
        Return freeStock
    End Function
    Private Sub setLineEditTextPositions()
        ' With no selection, SelectedIndex is -1, so the label reads "Row 0 of N".
        lblRowPreview.Text = "Row " & (DataGridPreview.SelectedIndex + 1).ToString & " of " & dtLines.Rows.Count.ToString
    End Sub
    Private Sub btnPreviousPreview_Click(sender As Object, e As RoutedEventArgs)
        If DataGridPreview.Items.Count <= 0 Then Exit Sub
        ' Also exits when SelectedIndex is -1, so Previous never creates a selection on its own.
        If DataGridPreview.SelectedIndex < 1 Then Exit Sub
        DataGridPreview.SelectedIndex -= 1
    End Sub

    Private Sub btnNextPreview_Click(sender As Object, e As RoutedEventArgs)
        MovePreviewNext()
    End Sub
    Private Sub MovePreviewNext()
        If DataGridPreview.Items.Count <= 0 Then Exit Sub
        ' Stops at the last row. From no selection (-1), it moves to the first row.
        If DataGridPreview.SelectedIndex >= DataGridPreview.Items.Count - 1 Then Exit Sub
        DataGridPreview.SelectedIndex += 1
    End Sub


    Private Sub dgp_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        setLineEditTextPositions()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' CommitEdit on the row raises CellEditEnding again. The isManualEditCommit flag makes that
    ''' nested call return at once instead of recursing. Committing the whole row first means
    ''' findTotalValue reads the edited value from dtLines, not the value from before the edit.
    ''' </summary>
    Private Sub dgp_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        If isManualEditCommit = True Then
            Exit Sub
        End If
        isManualEditCommit = True
        Dim grid As DataGrid = CType(sender, DataGrid)
        grid.CommitEdit(DataGridEditingUnit.Row, True)
        isManualEditCommit = False
        findTotalValue()
    End Sub

    Private Sub btnRemovePreview_Click(sender As Object, e As RoutedEventArgs)
        Dim intCurrentRow As Integer = DataGridPreview.SelectedIndex
        If intCurrentRow < 0 Then
            MessageBox.Show(Strings1.MsgNoRecordSelected(), Title, MessageBoxButton.OK)
            Exit Sub
        End If
        Dim drv As System.Data.DataRowView = DataGridPreview.SelectedItem
        ' AcceptChanges removes the deleted row from dtLines itself. findTotalValue loops over
        ' dtLines.Rows, and a row that is only marked deleted cannot be read there.
        drv.Delete()
        dtLines.AcceptChanges()
        findTotalValue()
        ' After a removal, the previous row is selected, or row 0 when the first row was removed.
        ' The grid is left with no selection once it is empty.
        If intCurrentRow > 0 Then
            intCurrentRow -= 1
        End If
        If DataGridPreview.Items.Count > 0 Then
            DataGridPreview.SelectedIndex = intCurrentRow
        End If
    End Sub

    Private Sub bntModifyItemSalesPrice_Click(sender As Object, e As RoutedEventArgs)
        'modify row selectedIndex
        Dim intCurrentRow As Integer = DataGridPreview.SelectedIndex
        If intCurrentRow < 0 Then
            MessageBox.Show(Strings1.MsgNoRecordSelected(), Title, MessageBoxButton.OK)
            Exit Sub
        End If
        Dim nav As NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        ' KeepAlive keeps this page instance, with its unsaved lines, in the navigation journal,
        ' so going back returns to the same order. onAccount clears it once the order is
        ' confirmed.
        KeepAlive = True
        Dim drv As System.Data.DataRowView = DataGridPreview.SelectedItem
        Dim doc_sp As New ItemSalePricesPage(drv("ItemNumber").ToString, "sales")
        nav.Navigate(doc_sp)
    End Sub

    Private Sub bntViewStockBom_Click(sender As Object, e As RoutedEventArgs)
        Dim intCurrentRow As Integer = DataGridPreview.SelectedIndex
        If intCurrentRow < 0 Then
            MessageBox.Show(Strings1.MsgNoRecordSelected(), Title, MessageBoxButton.OK)
            Exit Sub
        End If
        Dim nav As NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim drv As System.Data.DataRowView = DataGridPreview.SelectedItem
        Dim pg_bom As New BomItemPage(drv("ItemNumber").ToString)
        nav.Navigate(pg_bom)
    End Sub

    Private Sub bntViewCatalog_Click(sender As Object, e As RoutedEventArgs)
        Dim intCurrentRow As Integer = DataGridPreview.SelectedIndex
        If intCurrentRow < 0 Then
            MessageBox.Show(Strings1.MsgNoRecordSelected(), Title, MessageBoxButton.OK)
            Exit Sub
        End If
        Dim nav As NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        KeepAlive = True
        ' SalesTypeID stays 0 when no header row is loaded.
        Dim SalesTypeID As Integer
        If _headerTable.Rows.Count > 0 Then
            SalesTypeID = CInt(_headerTable.Rows(0).Item("TypeID"))
        End If
        Dim drv As System.Data.DataRowView = DataGridPreview.SelectedItem
        Dim pg_cat As New ItemCatalogPage(drv("ItemNumber").ToString, SalesTypeID)
        nav.Navigate(pg_cat)
    End Sub

    Private Sub btnSimilarItemsSelect_Click(sender As Object, e As RoutedEventArgs)
        Dim intCurrentRow As Integer = DataGridPreview.SelectedIndex
        If intCurrentRow < 0 Then
            MessageBox.Show(Strings1.MsgNoRecordSelected(), Title, MessageBoxButton.OK)
            Exit Sub
        End If

        Dim drv As System.Data.DataRowView = DataGridPreview.SelectedItem

        Dim dlg As New inv_item_sim_dlg(drv("ItemNumber").ToString, drv("Description").ToString)
        ' Centres the dialog on the primary screen before it is shown.
        dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
        dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2
        Dim result As Boolean? = dlg.ShowDialog
        If result = True Then
            ' An empty returnItemNo means nothing was chosen, even when the dialog closed with
            ' True.
            If dlg.returnItemNo.Length > 0 Then
                'load salespriceitem
                verifyandLoad(dlg.returnItemNo, False)
            End If
        End If
    End Sub

    Private Sub btnGetItemDefaultSalePrices_Click(sender As Object, e As RoutedEventArgs)
        Dim intCurrentRow As Integer = DataGridPreview.SelectedIndex
        If intCurrentRow < 0 Then
            MessageBox.Show(Strings1.MsgNoRecordSelected(), Title, MessageBoxButton.OK)
            Exit Sub
        End If
        Dim drv As System.Data.DataRowView = DataGridPreview.SelectedItem
        applyDefaultLineSalesPrice(drv, onLoad:=False)
        findTotalValue()
    End Sub

    ''' <summary>
    ''' Reprices every line. Before each row is priced, the grid selection is moved to that row,
    ''' which relies on the DataView enumerating rows in the same order as the grid. Totals are
    ''' recalculated once at the end, not per line.
    ''' </summary>
    Private Sub btnGetItemDefaultSalePricesAll_Click(sender As Object, e As RoutedEventArgs)
        Dim dv As New DataView(dtLines)
        Dim i As Integer
        For Each drv As System.Data.DataRowView In dv
            DataGridPreview.SelectedIndex = i
            applyDefaultLineSalesPrice(drv, onLoad:=False)
            i += 1
        Next
        findTotalValue()
    End Sub

    ''' <summary>
    ''' Uses the header currency symbol only when exactly one header row exists; otherwise the
    ''' symbol from settings is used. Each line's discount is first raised to at least
    ''' m_spDiscountPercentage. Example: quantity 4 at 25.00 with 10% discount gives a gross of
    ''' 100.00 shown in txtTotal and a discount of 10.00 shown as -10.00. The function returns
    ''' 90.00.
    ''' </summary>
    Private Function findTotalValue() As Decimal
        Dim CurrencySymbol As String = My.Settings.CurrencySymbol
        If _headerTable.Rows.Count = 1 Then
            CurrencySymbol = _headerTable.Rows(0).Item("CurrencySymbol").ToString
        End If

        Dim TotalDiscount As Decimal
        Dim i As Integer

        Dim OrderNet As Decimal
        Dim Net As Decimal
        For i = 0 To dtLines.Rows.Count - 1
            If m_spDiscountPercentage > dtLines.Rows(i)("ItemDiscount") Then
                dtLines.Rows(i)("ItemDiscount") = m_spDiscountPercentage
            End If
            dtLines.Rows(i)("CurrencySymbol") = CurrencySymbol
            OrderNet = OrderNet + CDec(dtLines.Rows(i)("Quantity")) * CDec(dtLines.Rows(i)("UnitPrice"))
            Net = Net + CDec(dtLines.Rows(i)("Quantity")) * CDec(dtLines.Rows(i)("UnitPrice")) * (CDec(dtLines.Rows(i)("ItemDiscount")) / 100)
        Next i

        ' txtTotal.Text shows the gross before discount, while txtTotal.Tag, set below, holds the
        ' net after discount.
        txtTotal.Text = CurrencySymbol & OrderNet.ToString("N2")
        OrderNet = OrderNet - Net
        ' The Tags keep the unformatted Decimal values so other code can read the totals without
        ' parsing the displayed text.
        txtTotalDiscount.Tag = Net
        txtTotalDiscount.Text = CurrencySymbol & Convert.ToDecimal(-txtTotalDiscount.Tag).ToString("N2")
        txtTotal.Tag = OrderNet
        Return OrderNet
    End Function

    Private Sub btnConfirmWorkOrder_Click(sender As Object, e As RoutedEventArgs)
        ' Confirming needs at least one line and a positive account id; otherwise it silently does
        ' nothing.
        If dtLines.Rows.Count = 0 Then Exit Sub
        If m_accountiD <= 0 Then Exit Sub
        If Not validateEntries() Then
            MessageBox.Show("Errors found", Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        onAccount()
    End Sub

    Private Sub btnValidateAll_Click(sender As Object, e As RoutedEventArgs)
        validateEntries()
    End Sub

    Private Sub refreshEntry_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' Pressing Enter recalculates totals without leaving the field.
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            findTotalValue()
        End If
    End Sub
    ''' <summary>
    ''' Checks every line again from scratch: each row's old errors are cleared first, then column
    ''' errors are set for an unknown item, a non-whole quantity, a non-decimal price, a discount
    ''' outside the percentage check, an unknown unit or an indivisible quantity. It returns False
    ''' when any row has errors or an exception occurs. Only a clean table gets its totals
    ''' recalculated.
    ''' </summary>
    Private Function validateEntries() As Boolean

        Try
            Dim dt As DataTable
            Dim dtLookup As DataTable

            dt = New DataTable
            dt.MinimumCapacity = 1

            dtLookup = New DataTable
            dt.MinimumCapacity = 1

            Dim dtUOMItem As DataTable = ItemUOM()
            Dim dvUOM As System.Data.DataView = New DataView(dtUOMItem)
            ' DataView.Find searches the sort key, so the view must be sorted on uomID for the
            ' lookup below.
            dvUOM.Sort = "uomID"

            For Each dr As DataRow In dtLines.Rows
                dr.ClearErrors()
                dt = ItemHeader(dr("ItemNumber").ToString, False).Copy
                If dt.Rows.Count = 0 Then
                    dr.SetColumnError("ItemNumber", "ItemNumber is invalid ")
                End If
                If Not isWholeNumber.valid(dr("Quantity").ToString) Then
                    dr.SetColumnError("Quantity", "Quantity must be a whole number ")
                End If
                Dim strFieldValue As String = dr("UnitPrice").ToString.Trim
                Dim dcPrice As Decimal = 0
                If Not verifyDecimal.valid(strFieldValue, dcPrice) Then
                    dr.SetColumnError("UnitPrice", "UnitPrice must be a value")
                End If
                If Not verifyDecimalPercentage.valid(dr("ItemDiscount").ToString) Then
                    dr.SetColumnError("ItemDiscount", "Discount must be between 0 - 100")
                End If
                'check price
                Dim idx As Integer
                dr("PriceType") = "n.a."
                idx = dvUOM.Find(dr("uomID"))

                If idx >= 0 Then
                    Dim drv As DataRowView = dvUOM.Item(idx)
                    ' The unit text is refreshed from the unit table on every validation,
                    ' replacing whatever description the line held.
                    dr("Unit") = drv("uomDescription")
                Else
                    dr.SetColumnError("Unit", "Invalid Unit")
                End If
                If Not isDivisible(CDec(dr("Quantity") * dr("uomMultiple")), CDec(dr("uomMultiple"))) Then
                    dr.SetColumnError("Quantity", Strings1.UnitQuantityConversionNotDivisible)
                End If
            Next
            dtLines.AcceptChanges()
            ' The status bar is updated before the result is returned, so the user sees the error
            ' counts even when validation fails.
            setErrorStatus()
            If dtLines.HasErrors Then
                Return False
            End If
            findTotalValue()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToValidate(Title), ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Counts rows with an error in each column and writes the counts to the status bar. Example: 5
    ''' lines of which 2 have bad quantities reads "Records Validated: 5   Invalid  Quantity: 2".
    ''' The order of the parts is items, prices, quantities, discounts, units.
    ''' </summary>
    Private Sub setErrorStatus()
        Dim i As Integer = 0
        Dim rowErr As Integer = 0
        Dim errMsg, qtyErrMsg, priceErrMsg, itemErrMsg, unitErrMsg As String
        Dim disCountCount As Integer = 0
        Dim qtyCount As Integer = 0
        Dim itemCount As Integer = 0
        Dim priceCount As Integer = 0
        Dim unitCount As Integer = 0
        For i = 0 To dtLines.Rows.Count - 1
            If dtLines.Rows(i).HasErrors Then
                rowErr += 1
                ' Any non-empty error text compares greater than an empty string.
                If dtLines.Rows(i).GetColumnError("ItemNumber") > "" Then
                    itemCount += 1
                End If
                If dtLines.Rows(i).GetColumnError("UnitPrice") > "" Then
                    priceCount += 1
                End If
                If dtLines.Rows(i).GetColumnError("Quantity") > "" Then
                    qtyCount += 1
                End If
                If dtLines.Rows(i).GetColumnError("ItemDiscount") > "" Then
                    disCountCount += 1
                End If
                If dtLines.Rows(i).GetColumnError("Unit") > "" Then
                    unitCount += 1
                End If
            End If
        Next
        errMsg = ""
        qtyErrMsg = ""
        priceErrMsg = ""
        itemErrMsg = ""
        unitErrMsg = ""

        If disCountCount > 0 Then
            errMsg = "    Invalid Discount: " & disCountCount.ToString
        End If
        If qtyCount > 0 Then
            qtyErrMsg = "   Invalid  Quantity: " & qtyCount.ToString
        End If
        If priceCount > 0 Then
            priceErrMsg = "   Invalid Prices: " & priceCount.ToString
        End If
        If itemCount > 0 Then
            itemErrMsg = "    Invalid Items: " & itemCount.ToString
        End If
        If unitCount > 0 Then
            unitErrMsg = "   Invalid Unit: " & unitCount.ToString
        End If

        lblStatus.Text = "Records Validated: " + dtLines.Rows.Count.ToString + itemErrMsg + priceErrMsg + qtyErrMsg + errMsg + unitErrMsg
        ' With no error rows, the status bar shows only the record count.
        If rowErr = 0 Then
            lblStatus.Text = "Records Validated: " + dtLines.Rows.Count.ToString
        End If
    End Sub
    ''' <summary>
    ''' Stops if verifyAccountBalance fails. Otherwise it passes a copy of the lines and the
    ''' header's currency, rate, tax location and ship method to the confirmation dialog, so changes
    ''' in the dialog do not touch this grid. After a True result, KeepAlive is turned off, so the
    ''' page is no longer kept for back navigation.
    ''' </summary>
    Private Sub onAccount()
        If Not verifyAccountBalance() Then
            Exit Sub
        End If
        dtLines.AcceptChanges()
        Dim ConfirmPayment As New SalesOrderConfirmDialog
        ConfirmPayment.Top = (SystemParameters.PrimaryScreenHeight - ConfirmPayment.Height) / 2
        ConfirmPayment.Left = (SystemParameters.PrimaryScreenWidth - ConfirmPayment.Width) / 2

        ConfirmPayment.Lines = dtLines.Copy
        ConfirmPayment.m_currencySymbol = _headerTable.Rows(0).Item("CurrencySymbol").ToString
        ConfirmPayment.m_CurrencyID = CInt(_headerTable.Rows(0).Item("CurrencyID"))
        ConfirmPayment.m_ConversionRate = CDec(_headerTable.Rows(0).Item("ConversionRate"))
        ConfirmPayment.m_taxLocCodeID = CInt(_headerTable.Rows(0).Item("LocCodeID"))
        ConfirmPayment.m_AccountID = m_accountiD
        ConfirmPayment.m_AccountName = txtAccountName.Text
        ConfirmPayment.m_spDiscountPercentage = m_spDiscountPercentage
        ConfirmPayment.m_spDiscID = m_spDiscID
        ConfirmPayment.m_ShipMethodID = CInt(_headerTable.Rows(0).Item("ShipMethodID"))
        ConfirmPayment.m_InitialShipAddressID = cmbAddressIndexShip.SelectedValue
        ConfirmPayment.ShowDialog()

        Dim result As Boolean? = ConfirmPayment.DialogResult
        If result = True Then
            ' A disabled print button after a True result is taken as a saved transaction, so
            ' confirming again is blocked.
            If Not ConfirmPayment.btnPrintAll.IsEnabled Then
                btnConfirmWorkOrder.IsEnabled = False
                lblStatus.Text = Strings1.TransactionSaved()
            End If
            KeepAlive = False
        End If
    End Sub


End Class
