' Shows the alternate supplier price records for one item, lets the user edit, delete, mark a
' default or add a record through service calls, and hands the chosen row back to the caller
' through public fields. The constructor reads the item header, then loads the supplier rows into
' m_dtPrices, which is bound to lv1 and shared by every handler. Row-level handlers first select
' the list row that holds the clicked control, then index m_dtPrices.Rows with lv1.SelectedIndex,
' which relies on the view order matching the table's row order. The lf flag stays 0 until
' Page_Loaded, so unit changes raised while the list binds are ignored. Option Compare Text makes
' string comparisons in this file case-insensitive.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.ServiceModel.Channels
Imports pelrirex
Imports gartara

Class su_item_altvnd_dlg
    ''' <summary>
    ''' lf is 0 during construction and becomes 1 in Page_Loaded; cmbUnit_SelectionChanged does
    ''' nothing while it is 0.
    ''' </summary>
    Dim lf, lp, pc As Integer
    Dim m_ItemNumber As String = ""
    Dim m_ItemDesc As String = ""
    Dim m_AccountID As Integer
    ''' <summary>
    ''' Replaced as a whole by loadAltSuppliers, which rebinds lv1 to the new table's view each
    ''' time.
    ''' </summary>
    Dim m_dtPrices As New DataTable
    ''' <summary>
    ''' The public fields from here down are filled from the selected row by btnOK_Click and are
    ''' read by the caller after DialogResult is True.
    ''' </summary>
    Public AccountID As Integer
    Public AccountName As String
    Public LeadTimeBuy As Integer
    Public UnitPrice As Decimal
    Public ContractNo As String
    Public CurrencySymbol As String
    Public isDefault As Boolean = False
    Public MinQty As Integer
    Public uomID As Integer
    Public uomMultiple As Decimal
    Public Unit As String
    Public isCancel As Boolean = False
    ''' <summary>
    ''' The item's own unit from the header row, used as the unit of every new price record built by
    ''' getPriceRecordDataTable.
    ''' </summary>
    Dim m_skuUOMID As Integer

    Public Sub New(ItemNo As String, accountID As Integer)
        ' This call is required by the designer.
        InitializeComponent()
        m_AccountID = accountID
        m_ItemNumber = ItemNo
        statBarSettings()
        ' Must run before loadAltSuppliers and before any insert, because it sets m_ItemDesc and
        ' m_skuUOMID.
        getItemSetUp(m_ItemNumber)
        lf = 0
        loadAltSuppliers()
        ' Marks the loaded rows as unchanged.
        m_dtPrices.AcceptChanges()
    End Sub
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        lf = 1
    End Sub
    Private Sub statBarSettings()
        txtSelectedItem.Text = m_ItemNumber
    End Sub
    Private Sub getItemSetUp(itemno As String)
        Dim dt As New DataTable
        dt.MinimumCapacity = 1
        ' The header table replaces the empty one; only exactly one row counts as found, so zero
        ' or several rows disable adding new price records.
        dt = ItemHeader(itemno, True)
        If dt.Rows.Count = 1 Then
            txtSelectedItem.ToolTip = Strings1.RecordFound
            txtSelectedItemDesc.Text = dt.Rows(0)("ItemDesc")
            txtSelectedItem.Background = Brushes.White
            m_skuUOMID = dt.Rows(0)("uomID")
            m_ItemDesc = dt.Rows(0)("ItemDesc")
        Else
            btnInsertNewPriceRecord.IsEnabled = False
            txtSelectedItem.ToolTip = Strings1.RecordNotFound
            txtSelectedItem.Background = Brushes.White
        End If
    End Sub
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Passing True to SetDataObject keeps the data on the clipboard after the application
        ' exits.
        Clipboard.SetDataObject(TableToString(m_dtPrices, True), True)
    End Sub
    Private Sub btnPrintDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim pg As New PrintGrids
        ' A copy is printed so hiding LeadTime for the printout does not change the table shown in
        ' the list.
        pg.SourceTable = m_dtPrices.Copy
        pg.SourceTable.Columns("LeadTime").ColumnMapping = MappingType.Hidden
        pg.PrintDatatable(Title, "", txtSelectedItem.Text & "   " & txtSelectedItemDesc.Text, lblCaptionText.Text, False, True, 1, 2)
    End Sub
    Private Sub btnExcelDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim pxl As New ExcelPrintData
        pxl.CopyToExcel(m_dtPrices, "")
    End Sub
    Private Sub MouseEnter_UpdateMode(sender As Object, e As MouseEventArgs)
        Dim tb As TextBox = CType(e.Source, TextBox)
        ' Read-only boxes keep their normal look on hover.
        If tb.IsReadOnly Then Exit Sub
        tb.BorderBrush = Brushes.LightBlue
        tb.Background = Brushes.White
        tb.BorderThickness = New Thickness(1)
    End Sub
    Private Sub MouseLeave_UpdateModeLeave(sender As Object, e As MouseEventArgs)
        Dim tb As TextBox = CType(e.Source, TextBox)
        tb.Background = Brushes.Transparent
        tb.BorderBrush = Brushes.Transparent
        tb.BorderThickness = New Thickness(0)
    End Sub
    Private Sub cmbUnit_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then
            e.Handled = True
            Exit Sub
        End If
        Dim cb As ComboBox = CType(e.Source, ComboBox)
        ' ContainerFromElement walks up from the combo box to its ListViewItem; selecting it makes
        ' SelectedIndex point at the row being edited.
        Dim lvItem As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, cb), ListViewItem)
        If lvItem IsNot Nothing Then lvItem.IsSelected = True
        Dim pos = lv1.SelectedIndex
        If pos < 0 Then Exit Sub

        ' The combo items are DataRowViews that carry uomID, uomMultiple and uomDescription for
        ' the chosen unit.
        Dim item As DataRowView = CType(e.AddedItems(0), DataRowView)
        If item Is Nothing Then
            e.Handled = True
            Exit Sub
        End If
        Dim dr As DataRow = m_dtPrices.Rows(pos)
        unitConversion(dr, item("uomID"), item("uomMultiple"), item("uomDescription"))
        e.Handled = True
    End Sub
    Private Sub unitConversion(ByRef dr As DataRow, uomID As Integer, uomMultiple As Decimal, Unit As String)

        ' Only a real change of unit touches the row. For example, switching a row from uomID 3 to
        ' 5 sets the new unit, multiple and description and zeroes UnitPrice; choosing 3 again
        ' leaves it alone. Nothing reaches the server until the row's update button is clicked.
        If dr("uomID") <> uomID Then
            dr("uomID") = uomID
            dr("Unit") = Unit
            dr("uomMultiple") = uomMultiple
            dr("UnitPrice") = 0 'force update to set price to Zero
        End If
    End Sub
    Private Sub lv1_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Marks the event handled so list selection changes do not bubble to parent handlers.
        e.Handled = True
    End Sub
    Private Function loadAltSuppliers() As Boolean
        Dim opS As IOperations = Nothing
        Try
            Me.Cursor = Cursors.Wait
            opS = ChannelFactoryOp.CreateChannel
            ' The first table of the returned DataSet becomes the list's data.
            m_dtPrices = opS.ItemAltSuppliersLoad(m_ItemNumber, My.Settings.UserID, m_UserS).Tables(0)
            ' The channel is closed on success and aborted in the catch block, because a faulted
            ' channel cannot be closed gracefully.
            CType(opS, IChannel).Close()
            lv1.ItemsSource = m_dtPrices.DefaultView
            lblCaptionText.Text = Strings1.RecordsFound(m_dtPrices.Rows.Count)
            ' These key and conversion columns are marked Hidden so output helpers that honour
            ' ColumnMapping leave them out, just as LeadTime is hidden for printing.
            m_dtPrices.Columns("uomID").ColumnMapping = MappingType.Hidden
            m_dtPrices.Columns("TransactionID").ColumnMapping = MappingType.Hidden
            m_dtPrices.Columns("AccountID").ColumnMapping = MappingType.Hidden
            m_dtPrices.Columns("uomMultiple").ColumnMapping = MappingType.Hidden
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            If opS IsNot Nothing Then CType(opS, IChannel).Abort()
            WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
        Return True
    End Function
    Private Sub Click_UpdateRecord(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim btn = DirectCast(e.Source, Button)
        Dim lvItem As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, btn), ListViewItem)
        If lvItem IsNot Nothing Then lvItem.IsSelected = True
        Dim pos = lv1.SelectedIndex
        If pos < 0 Then Exit Sub
        UpdateCurrentItemSupplier(pos)
    End Sub
    Private Function UpdateCurrentItemSupplier(ByVal i As Integer) As Boolean
        Dim buSales As ISales = Nothing
        Try
            Me.Cursor = Cursors.Wait
            Dim itemRow As DataRow
            itemRow = m_dtPrices.Rows(i)
            buSales = ChannelFactoryS.CreateChannel()
            ' Sends the row's current values with the action "update"; only a result of 99 is
            ' treated as success.
            Dim res As Integer = buSales.ContractUpdate(itemRow("TransactionID"), 0, itemRow("ContractNo"), _
                                                  itemRow("MinQuantity"), itemRow("UnitPrice"), itemRow("LeadTime"), itemRow("DefaultContract"), _
                                                  "PL", itemRow("uomID"), "update", My.Settings.UserID, m_UserS)
            CType(buSales, IChannel).Close()
            Me.Cursor = Cursors.Arrow
            If res <> 99 Then
                lblCaptionText.Text = StringsE.TrnFailedAtServer
                Return False
            End If
            ' On success the row gets a local LastUpdated stamp and is accepted, so it no longer
            ' counts as changed.
            itemRow("LastUpdated") = Now()
            lblCaptionText.Text = Strings1.RecordUpdated
            itemRow.AcceptChanges()
            Return True
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            If buSales IsNot Nothing Then CType(buSales, IChannel).Abort()
            WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
        End Try
        Return False
    End Function
    Private Sub Click_DeleteRecord(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim btn = DirectCast(e.Source, Button)
        Dim lvItem As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, btn), ListViewItem)
        If lvItem IsNot Nothing Then lvItem.IsSelected = True
        Dim i = lv1.SelectedIndex
        If i < 0 Then Exit Sub
        Dim dr As DataRow = m_dtPrices.Rows(i)
        ' The server delete runs first, and the local row is removed only if it succeeded.
        If Not deleteRecord(dr("TransactionID")) Then Exit Sub
        ' Delete followed by AcceptChanges removes the row from the table, so it disappears from
        ' the bound list.
        dr.Delete()
        dr.AcceptChanges()
        lblCaptionText.Text = Strings1.RecordDeleted

    End Sub
    Private Function deleteRecord(TransactionID As Long) As Boolean
        Dim buSales As ISales = Nothing
        Try
            buSales = ChannelFactoryS.CreateChannel()
            ' A delete sends only the TransactionID; the other arguments are zero or blank. Here a
            ' result of 0 is failure and any other value is success.
            Dim res As Integer = buSales.ContractUpdate(TransactionID, 0, "", _
                                        0, 0, 0, False, _
                                        "PL", 0, "delete", My.Settings.UserID, m_UserS)
            CType(buSales, IChannel).Close()
            If res = 0 Then
                lblCaptionText.Text = StringsE.TrnFailedAtServer
                Return False
            End If
        Catch ex As Exception
            If buSales IsNot Nothing Then CType(buSales, IChannel).Abort()
            WriteMsg(StringsE.UnableToDelete(Title), ex, False)
            Return False
        End Try
        Return True
    End Function
    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        isCancel = True
        ' Setting DialogResult closes the dialog.
        DialogResult = False
    End Sub
    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' OK needs a selected row; its values are copied into the public fields and the dialog
        ' closes with True.
        If lv1.SelectedIndex >= 0 Then
            Dim dr As DataRowView = lv1.SelectedItem
            AccountID = dr("AccountID")
            AccountName = dr("Supplier")
            LeadTimeBuy = dr("LeadTime")
            UnitPrice = dr("UnitPrice")
            ContractNo = dr("ContractNo")
            MinQty = dr("MinQuantity")
            CurrencySymbol = dr("Currency")
            isDefault = dr("DefaultContract")
            uomID = dr("uomID")
            Unit = dr("Unit")
            uomMultiple = dr("uomMultiple")
        Else
            MessageBox.Show("No record selected", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        DialogResult = True
    End Sub

    Private Sub chkDefault_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim cb As CheckBox = CType(e.Source, CheckBox)
        Dim isDC As Boolean = CType(cb.IsChecked, Boolean)
        Dim lvItem As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, cb), ListViewItem)
        If lvItem IsNot Nothing Then lvItem.IsSelected = True
        Dim pos = lv1.SelectedIndex
        If pos < 0 Then Exit Sub
        ' Only checking the box does anything. For example, with three rows and row 1 checked,
        ' rows 0 and 2 are set to False locally and only row 1 is sent to the server.
        If isDC Then
            For j As Integer = 0 To m_dtPrices.Rows.Count - 1
                If j <> pos Then
                    m_dtPrices.Rows(j)("DefaultContract") = False
                End If
            Next
            ' This commits the whole table, including any pending edits on other rows.
            m_dtPrices.AcceptChanges()
            UpdateCurrentItemSupplier(pos)
        End If


    End Sub

    Private Sub btnInsertNewPriceRecord_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim fw As AccountIndexDialog = New AccountIndexDialog("0", -1)
        fw.isCustomer = False
        ' Centres the supplier picker on the primary screen.
        fw.Top = (SystemParameters.PrimaryScreenHeight - fw.Height) / 2
        fw.Left = (SystemParameters.PrimaryScreenWidth - fw.Width) / 2
        If fw.ShowDialog().GetValueOrDefault Then
            Dim accountID As Integer = fw.retnAccountID
            ' An account ID of 0 means no supplier was picked.
            If accountID = 0 Then
                MessageBox.Show("Supplier must be selected", "New Supplier Price Record", MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
            Dim buSales As ISales = Nothing
            Try
                ' Reads the item header again so a record is never added for an item that no
                ' longer resolves.
                Dim dt As DataTable = ItemHeader(m_ItemNumber, True)
                If dt.Rows.Count = 0 Then
                    MessageBox.Show("Invalid item", "New Supplier Price Record", MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If
                buSales = ChannelFactoryS.CreateChannel()
                ' Sends the one-row template together with the chosen supplier's account ID.
                Dim res As Integer = buSales.ContractsInsert(getPriceRecordDataTable(m_ItemNumber, m_ItemDesc), _
                                                             "PL", accountID, My.Settings.UserID, m_UserS)
                CType(buSales, IChannel).Close()
                If res = 0 Then
                    lblCaptionText.Text = StringsE.TrnFailedAtServer
                    Exit Sub
                End If
                ' Reloads the list so the new record shows with the TransactionID and other values
                ' it got from the server.
                loadAltSuppliers()
                lblCaptionText.Text = Strings1.RecordSaved
            Catch ex As Exception
                If buSales IsNot Nothing Then CType(buSales, IChannel).Abort()
                WriteMsg(StringsE.UnableToAddRecord(Title), ex, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds the one-row table sent when a supplier is added. It has a blank contract number,
    ''' price 0, minimum quantity 1, lead time 2, is not the default, and uses the item's own unit
    ''' from getItemSetUp.
    ''' </summary>
    Private Function getPriceRecordDataTable(itemno As String, itemdesc As String) As DataTable
        Dim fulldt As New DataTable("nodata")
        fulldt.Columns.Add("ContractNo", GetType(String))
        fulldt.Columns.Add("ItemNumber", GetType(String))
        fulldt.Columns.Add("Description", GetType(String))
        fulldt.Columns.Add("UnitPrice", GetType(Decimal))
        fulldt.Columns.Add("LeadTime", GetType(Integer))
        fulldt.Columns.Add("MinQuantity", GetType(Integer))
        fulldt.Columns.Add("DefaultContract", GetType(Integer))
        fulldt.Columns.Add("uomID", GetType(Integer))

        Dim dr = fulldt.NewRow
        dr("ContractNo") = ""
        dr("ItemNumber") = itemno
        dr("Description") = itemdesc
        dr("UnitPrice") = 0
        dr("MinQuantity") = 1
        dr("DefaultContract") = 0
        dr("LeadTime") = 2
        dr("uomID") = m_skuUOMID
        fulldt.Rows.InsertAt(dr, 0)

        ' Accepts the new row so the table is sent with no pending changes.
        fulldt.AcceptChanges()
        Return fulldt
    End Function

    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
    End Sub
End Class
