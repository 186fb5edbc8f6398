' Fetches a re-order list of stock items for the chosen location type, lets the user adjust
' quantities and minimum stock in the grid, and turns every line with a quantity above 0 into
' stock purchase orders. Page_Loaded restores the saved combo index and time from a per-page
' registry key and binds the location combo. It then sets the lf gate to 1 and calls loadPage,
' which calls rlines to fetch rows into dtPreview and bind them to dgPreview. Cell edits are sent
' back one row at a time through SaveUpdates. btnPrintAll_Click filters the lines, stamps each
' with an order ID, then sends them for release with the chosen date and time.
Imports System.ServiceModel
Imports System.Net.Mail
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports System.Xml.Serialization
Imports pelrirex
Imports mireto
Imports gartara

Public Class PurchaseReOrderPage

    ''' <summary>
    ''' Working table behind the grid. rlines replaces it on each fetch, and copying, export,
    ''' printing, row removal, row insertion and order creation all read from it.
    ''' </summary>
    Dim dtPreview As New DataTable("order_lines")
    ''' <summary>
    ''' Load gate, 0 until Page_Loaded has restored settings and bound the combo.
    ''' cmbFilter_SelectionChanged, loadPage and rlines all return early while it is 0, so selection
    ''' changes made during loading do not start a fetch.
    ''' </summary>
    Dim lf As Integer
    Dim lp As Integer
    Dim pc As Integer
    Sub New()

        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        statBarSettings()

        ' ItemSalePricesPage and ItemDetailsPage navigation set KeepAlive first, so returning to
        ' this instance keeps the current grid and edits instead of reloading.
        If Me.KeepAlive = True Then
            Exit Sub
        End If
        Try
            lf = 0

            Dim skey As RegistryKey
            ' Per-page key under HKCU named after the page's Name. It is absent on first run, so
            ' the control defaults stay and saveData creates the key later.
            skey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)

            If Not skey Is Nothing Then

                ' saveData stores the index as a string, and Convert.ToInt32 turns it back. A
                ' missing value gives 0, which is the *ALL* row that loadAttributes puts first.
                cmbLocationType.SelectedIndex = Convert.ToInt32(skey.GetValue("loctype", 0))
                txtTimeComponent.Text = skey.GetValue("TimeReq", "1700")

                skey.Close()
            End If

            ' A stored time that fails the hhmm check falls back to 1700; otherwise
            ' btnPrintAll_Click would quietly refuse to save.
            If verifyTime.is24HrFormat(txtTimeComponent.Text) = False Then
                txtTimeComponent.Text = "1700"
            End If

            ' Default release date is two days ahead. Date and time are only combined at release,
            ' in releasePurchaseOrderLines.
            DatePickerEndDate.SelectedDate = Now.AddDays(2)
            loadAttributes()
            ' The gate opens only after the combo is bound, so loadPage below performs the first
            ' fetch.
            lf = 1
            loadPage()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)

        End Try

    End Sub

    Private Sub btnClearAll_Click(sender As Object, e As RoutedEventArgs)

        ' Re-enables saving, which btnPrintAll_Click turns off after a successful release. The
        ' refetch discards local edits and rows inserted by btnViewAdditionalSearch_Click.
        btnPrintAll.IsEnabled = True
        loadPage()

    End Sub

    Private Sub statBarSettings()
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()

        ' Opens the purchasing section of the manual in a separate non-modal window.
        Dim hs As New ManualWindow(UserManual.PurchasingIndex, WindowTitle)
        hs.WindowStartupLocation = WindowStartupLocation.CenterScreen
        hs.Show()

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        Dim navService As NavigationService = NavigationService.GetNavigationService(Me)

        ' Goes back when the journal has an entry; otherwise it falls back to the dashboard, so
        ' the button always leaves this page.
        If navService.CanGoBack Then
            navService.GoBack()

        Else
            Dim page As New DashboardPage
            navService.Navigate(page)

        End If

    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' The second True asks the clipboard to keep the data after the application exits.
        Clipboard.SetDataObject(TableToString(dtPreview, True), True)
    End Sub
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)

        Dim ep As New ExcelPrintData
        ep.CopyToExcel(dtPreview, "")

    End Sub
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        If dtPreview.Rows.Count = 0 Then
            Exit Sub
        End If

        Dim pc As New PrintGrids
        ' Printing works on a copy, so hiding LineNo for print does not change the table the grid
        ' is bound to.
        pc.SourceTable = dtPreview.Copy
        pc.SourceTable.Columns("LineNo").ColumnMapping = MappingType.Hidden
        pc.PrintDatatable(Me.Title, "", "", Strings1.RecordsFound(dtPreview.Rows.Count), False, False)

    End Sub

    Private Sub bntModifyItemSalesPrice_Click(sender As Object, e As RoutedEventArgs)
        ' Needs a selected row because the item number comes from it.
        If dgPreview.SelectedIndex < 0 Then
            Exit Sub
        End If
        Dim drv As DataRowView = dgPreview.SelectedItem

        Dim thisNavService As NavigationService = NavigationService.GetNavigationService(Me)
        ' Keeps this instance in the journal, so coming back skips the reload in Page_Loaded.
        KeepAlive = True
        Dim newPage As New ItemSalePricesPage(drv.Item("ItemNumber"), "sales")
        thisNavService.Navigate(newPage)

    End Sub

    Private Sub DatePickerEndDate_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Marked handled so the change does not travel further up the element tree; picking a date
        ' alone never reloads the list.
        e.Handled = True
    End Sub
    Private Function loadAttributes() As Boolean

        Try

            Dim dtX As New DataTable

            ' Works on a copy, so inserting the *ALL* row leaves the shared location table
            ' unchanged.
            dtX = InventoryLocationCodesALL.Copy()

            Dim dr As DataRow = dtX.NewRow

            ' The *ALL* row sits at index 0 with LocationTypeID 0, the value rlines sends when no
            ' specific type is chosen.
            dr("LocationCode") = "*ALL*"
            dr("LocationType") = "*All Location Types*"
            dr("LocationTypeID") = 0
            dtX.Rows.InsertAt(dr, 0)
            dtX.AcceptChanges()

            ' The combo displays LocationCode but yields LocationTypeID as SelectedValue, which
            ' rlines passes to loadReOrderItems.
            cmbLocationType.SelectedValuePath = "LocationTypeID"
            cmbLocationType.DisplayMemberPath = "LocationCode"
            cmbLocationType.ItemsSource = dtX.DefaultView

        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to load attributes"
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try

        Return True

    End Function

    Private Sub cmbFilter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If
        loadPage()
        e.Handled = True
    End Sub

    Private Sub chkShowBelow_Click(sender As Object, e As RoutedEventArgs)

        ' The two checkboxes are mutually exclusive. Ticking show-all clears suggested, and
        ' chkShowRequirments_Click does the reverse; both then refetch.
        If chkShowAllItems.IsChecked = True Then
            chkShowSuggested.IsChecked = False
        End If

        rlines()
        e.Handled = True
    End Sub

    Private Sub chkShowRequirments_Click(sender As Object, e As RoutedEventArgs)

        If chkShowSuggested.IsChecked = True Then
            chkShowAllItems.IsChecked = False
        End If

        rlines()
        e.Handled = True
    End Sub

    Private Sub colCheckBox_Click(sender As Object, e As RoutedEventArgs)

        Dim cb As CheckBox = e.Source

        Dim drv As DataRowView = dgPreview.SelectedItem

        ' Ticking copies the hidden Suggested value into Quantity, and unticking sets it to 0.
        ' Only rows with Quantity above 0 become orders in btnPrintAll_Click.
        If cb.IsChecked = True Then
            drv.Item("Quantity") = drv.Item("Suggested")
        Else
            drv.Item("Quantity") = 0
        End If

        ' Accepts the change locally only; unlike a cell edit, this does not go through
        ' SaveUpdates.
        drv.Row.AcceptChanges()

    End Sub
    Private Sub rlines()

        Try
            If lf = 0 Then
                Exit Sub
            End If

            ' The required and checkbox columns only apply in suggested mode, so they are
            ' collapsed otherwise.
            If chkShowSuggested.IsChecked = True Then

                colRequired.Visibility = Windows.Visibility.Visible
                colCheckBox.Visibility = Windows.Visibility.Visible
            Else

                colRequired.Visibility = Windows.Visibility.Collapsed
                colCheckBox.Visibility = Windows.Visibility.Collapsed
            End If

            Dim objOps As IOperations = ChannelFactoryOp.CreateChannel
            ' Each call returns a new table, so the previous dtPreview, with any local edits or
            ' inserted rows, is discarded. The channel is closed straight after this single call.
            dtPreview = objOps.loadReOrderItems(chkShowAllItems.IsChecked, chkShowSuggested.IsChecked, cmbLocationType.SelectedValue, My.Settings.UserID, m_UserS)
            DirectCast(objOps, ICommunicationObject).Close()

            ' LineNo is added as text when the server does not supply it. addPurchaseOrderID later
            ' writes the order ID into it.
            If dtPreview.Columns.Contains("LineNo") = False Then
                dtPreview.Columns.Add("LineNo", GetType(System.String))
            End If

            For u As Integer = 0 To dtPreview.Rows.Count - 1

                ' Every line holds the preview status marker until an order ID replaces it.
                dtPreview.Rows(u)("LineNo") = Strings1.StatusPreview
            Next

            dtPreview.AcceptChanges()


            If dtPreview.Columns.Contains("Suggested") Then
                ' Suggested stays in the table for colCheckBox_Click. Its ColumnMapping is set to
                ' Hidden, the same marker used to drop LineNo before printing.
                dtPreview.Columns("Suggested").ColumnMapping = MappingType.Hidden
            End If

            dgPreview.ItemsSource = dtPreview.DefaultView
            ' Selects the first row so the caption reads Row 1 instead of Row 0.
            If dgPreview.Items.Count > 0 Then
                dgPreview.SelectedIndex = 0
            End If
            setCaptionttext()  'show position of current row
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try

    End Sub
    Private Sub dgPreview_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        setCaptionttext()  'show position of current row
        e.Handled = True

    End Sub
    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs)

        MovePreviewNext()

    End Sub
    Private Sub MovePreviewNext()

        If dgPreview.Items.Count > 0 Then
            ' Stops at the last row; btnPrevious_Click does the same at row 0.
            If dgPreview.SelectedIndex < (dgPreview.Items.Count - 1) Then
                dgPreview.SelectedIndex += 1
            End If
        End If

    End Sub

    Private Sub btnPrevious_Click(sender As Object, e As RoutedEventArgs)
        If dgPreview.Items.Count > 0 Then
            If dgPreview.SelectedIndex >= 1 Then
                dgPreview.SelectedIndex -= 1
            End If
        End If

    End Sub
    Private Sub setCaptionttext()
        txtCaptionText.Text = Strings1.RecordsFound(dtPreview.Rows.Count)
        Dim p As Integer = dgPreview.SelectedIndex
        ' SelectedIndex is zero based, so index 2 of 10 rows shows "Row 3 of 10", and no selection
        ' (-1) shows Row 0.
        lblPrintRow.Text = "Row " & (p + 1).ToString & " of " & dtPreview.Rows.Count.ToString

    End Sub
    Private Sub btnRemovePrint_Click(sender As Object, e As RoutedEventArgs)
        Dim ir As Integer = dgPreview.SelectedIndex
        If ir < 0 Then

            Exit Sub

        End If

        Dim drView As DataRowView = dgPreview.SelectedItem
        ' Delete followed by AcceptChanges removes the row from the table outright. This is local
        ' only; the server is not told.
        drView.Delete()
        dtPreview.AcceptChanges()

        ' Selection moves to the row above, or stays at 0 when the first row is removed. For
        ' example, removing index 3 selects index 2.
        If ir > 0 Then
            ir -= 1
        End If

        If dgPreview.Items.Count > 0 Then
            dgPreview.SelectedIndex = ir
        End If
        setCaptionttext()
    End Sub

    ''' <summary>
    ''' Re-entrancy guard. CommitEdit raises CellEditEnding again, and this flag stops that nested
    ''' call from committing and saving a second time.
    ''' </summary>
    Dim isManualEditCommit As Boolean
    Private Sub dgPreview_CellEditEnding(ByVal sender As Object, ByVal e As DataGridCellEditEndingEventArgs)

        If Not isManualEditCommit Then

            isManualEditCommit = True
            Dim grid As DataGrid = DirectCast(sender, DataGrid)

            ' Commits the whole row first, so the DataRowView holds the new value before
            ' SaveUpdates reads it.
            grid.CommitEdit(DataGridEditingUnit.Row, True)

            SaveUpdates()

            isManualEditCommit = False

        End If

    End Sub
    Private Sub SaveUpdates()

        Try
            ' Treats the selected row as the edited one, which is the row whose cell edit just
            ' ended.
            Dim drView As DataRowView = dgPreview.SelectedItem

            Me.Cursor = Input.Cursors.Wait
            Dim updateCount As Integer
            Dim objOps As IOperations = ChannelFactoryOp.CreateChannel
            ' Sends the item number, minimum stock and quantity. A returned count of 0 means the
            ' server saved nothing, and the caption reports it.
            updateCount = objOps.StockReOrderItemUpdate(drView.Item("ItemNumber"), drView.Item("MinStock"), drView.Item("Quantity"), My.Settings.UserID, m_UserS)
            DirectCast(objOps, ICommunicationObject).Close()

            Me.Cursor = Input.Cursors.Arrow
            If updateCount = 0 Then

                txtCaptionText.Text = StringsE.TrnFailedAtServer

            Else
                txtCaptionText.Text = Strings1.RecordUpdated
            End If

        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to update item re-order details "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

    End Sub

    Private Sub txtTimeComponent_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        txtTimeComponent.Background = Windows.Media.Brushes.White
        If verifyTime.is24HrFormat(txtTimeComponent.Text) = False Then
            txtTimeComponent.Background = Windows.Media.Brushes.White
            txtTimeComponent.ToolTip = "Enter time in a hhmm format"
        End If

    End Sub
    Private Sub btnLoadRequirements_Click(sender As Object, e As RoutedEventArgs)

    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As Input.MouseEventArgs)
        Dim t As TextBlock = e.Source
        t.TextDecorations = TextDecorations.Underline

    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As Input.MouseEventArgs)

        Dim t As TextBlock = e.Source
        t.TextDecorations = Nothing


    End Sub
    Private Sub MouseUp_HyperLinkItemNumber(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs)
        Dim t As TextBlock = e.Source
        Dim thisNavService As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        ' Uses the clicked text as the item number. KeepAlive lets the return trip skip the
        ' reload, and the dark red foreground marks the link as visited.
        Dim newPage As New ItemDetailsPage(t.Text)
        thisNavService.Navigate(newPage)

        t.Foreground = Windows.Media.Brushes.DarkRed
    End Sub
    Private Sub loadPage()

        If lf = 0 Then
            Exit Sub
        End If

        Me.Cursor = Input.Cursors.Wait
        rlines()
        setCaptionttext()
        Me.Cursor = Input.Cursors.Arrow

    End Sub

    Private Sub btnPrintAll_Click(sender As Object, e As RoutedEventArgs)

        ' Silently refuses with an invalid time or an empty list, since the time becomes part of
        ' the release value.
        If verifyTime.is24HrFormat(txtTimeComponent.Text) = False Then
            Exit Sub
        End If
        If dtPreview.Rows.Count = 0 Then
            Exit Sub
        End If
        Dim stat As MessageBoxResult = MessageBox.Show("Save as Stock Orders?", Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If stat = MessageBoxResult.Cancel Then
            Exit Sub
        End If

        ' Accepts pending row changes, so rows imported below arrive as Unchanged.
        dtPreview.AcceptChanges()

        Dim dt As New DataTable
        ' Clone copies only the schema, so dt receives just the lines with Quantity above 0. For
        ' example, quantities 5, 0 and 3 give two order lines.
        dt = dtPreview.Clone

        For ro As Integer = 0 To dtPreview.Rows.Count - 1

            If Convert.ToInt32(dtPreview.Rows(ro)("Quantity")) > 0 Then

                dt.ImportRow(dtPreview.Rows(ro))
            End If
        Next

        If dt.Rows.Count = 0 Then
            MessageBox.Show("No Items specified", Me.Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Exit Sub

        End If

        Me.Cursor = Input.Cursors.Wait

        ' Every line needs an order ID before release. If fetching one fails, the error is already
        ' logged and nothing is released.
        If addPurchaseOrderID(dt) = False Then
            Exit Sub

        End If

        If releasePurchaseOrderLines(dt) = False Then
            txtCaptionText.Text = StringsE.TrnFailedAtServer
            Exit Sub
        End If

        Me.Cursor = Input.Cursors.Arrow
        txtCaptionText.Text = "Transaction Saved - Purchase Orders must be printed / released"

        ' Disabled so the same lines cannot be released twice. btnClearAll_Click enables it again
        ' after a refetch.
        btnPrintAll.IsEnabled = False

    End Sub
    Private Function addPurchaseOrderID(ByRef dt As DataTable) As Boolean

        Try

            Dim objCom As ICompany = ChannelFactoryC.CreateChannel
            For brow As Integer = 0 To dt.Rows.Count - 1

                ' One soGetOrderID call per line, so each line gets the ID returned by its own
                ' call, replacing the preview marker. All calls share one channel, which is closed
                ' afterwards.
                dt.Rows(brow)("LineNo") = objCom.soGetOrderID(My.Settings.AccountID, My.Settings.UserID, m_UserS)

            Next
            DirectCast(objCom, ICommunicationObject).Close()
            dt.AcceptChanges()
        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to add order ref "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try

        Return True
    End Function

    Private Function releasePurchaseOrderLines(ByVal dt As DataTable) As Boolean

        Dim releaseSuccess As Boolean
        Try
            Dim objOps As IOperations = ChannelFactoryOp.CreateChannel
            ' cmbDate.InPutValues combines the picked date with the hhmm time into the value sent
            ' with the lines. The server's result is returned as is, and an exception yields
            ' False.
            releaseSuccess = objOps.releaseReOrderItemsAsJobNos(dt, cmbDate.InPutValues(DatePickerEndDate.SelectedDate, txtTimeComponent.Text), My.Settings.UserID, m_UserS)
            DirectCast(objOps, ICommunicationObject).Close()

        Catch ex As Exception
            releaseSuccess = False
            Dim msg As String = Me.Title & " , Error  - unable to release stock purchase orders "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False

        End Try


        Return releaseSuccess

    End Function

    Private Sub btnViewAdditionalSearch_Click(sender As Object, e As RoutedEventArgs)

        Dim fs As New frmInvSearch1
        fs.ShowDialog()
        ' Inserts the chosen item at the top with every quantity 0, so it only becomes an order
        ' once Quantity is edited above 0. The row exists only in dtPreview until a cell edit
        ' saves it.
        If fs.DialogResult = Forms.DialogResult.OK Then

            Dim dr As DataRow = dtPreview.NewRow
            dr("ItemNumber") = fs.findItem
            dr("Description") = fs.ItemDesc
            dr("MinStock") = 0
            dr("Quantity") = 0
            dr("OnOrder") = 0
            dr("Stock") = 0

            dtPreview.Rows.InsertAt(dr, 0)
            dtPreview.AcceptChanges()
            dgPreview.SelectedIndex = 0
            setCaptionttext()
        End If
        fs.Dispose()


    End Sub

    ''' <summary>
    ''' Unload also happens when navigating to a detail page, so settings are written on every
    ''' departure, not just when closing.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        saveData()
    End Sub
    Private Sub saveData()

        Try

            Dim skey As RegistryKey
            ' The same key Page_Loaded reads, opened for writing.
            skey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)

            If Not skey Is Nothing Then
                skey.SetValue("TimeReq", txtTimeComponent.Text)
                ' Stored as a string; Page_Loaded converts it back with Convert.ToInt32.
                skey.SetValue("loctype", cmbLocationType.SelectedIndex.ToString)
                skey.Close()
            Else

                ' First run: creates Software\Beltevex\<page name> before writing both values.
                Dim key As RegistryKey
                Dim skey1 As RegistryKey
                key = Registry.CurrentUser.OpenSubKey("Software", True)
                ' CreateSubKey opens the key when it already exists, so an existing parent key is
                ' reused.
                skey1 = key.CreateSubKey("Beltevex")
                skey = skey1.CreateSubKey(Me.Name)
                skey.SetValue("TimeReq", txtTimeComponent.Text)
                skey.SetValue("loctype", cmbLocationType.SelectedIndex.ToString)
                skey.Close()
            End If
        Catch ex As Exception
        End Try

    End Sub


End Class
