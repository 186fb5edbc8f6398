Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports gartara
Imports gartara.ReportEnums
Imports pelrirex

''' <summary>
''' One item's stock locations during a stock take: a quantity debited from or credited to a
''' location (ItemLocationDebitCredit, logged as a stock take movement with the stock take as its
''' reference), and a location's re-order level and quantity (ItemLocationReOrderUpdate). Opened
''' with no item, the item is typed or found first.
''' </summary>
Partial Public Class ItemLocationsPage

    ''' <summary>
    ''' Empty until an item is found. getItemSetUp sets it only on a single match, and
    ''' btnRefresh_Click checks it before reloading.
    ''' </summary>
    Private m_itemNo As String
    Private m_StockTakeID As Integer
    Private m_StockTakeName As String
    ''' <summary>
    ''' Replaced by a new table on each load, so anything typed into its entry columns is lost when
    ''' the list is reloaded.
    ''' </summary>
    Private dtLocations As New DataTable

    Public Sub New(ByVal itemNo As String, ByVal stockTakeID As Integer, ByVal stockTakeName As String)
        InitializeComponent()
        m_itemNo = itemNo
        m_StockTakeID = stockTakeID
        m_StockTakeName = stockTakeName
    End Sub

    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        txtStockTake.Text = "Stock Take: " & m_StockTakeName & " (" & m_StockTakeID.ToString & ")"
        If m_itemNo <> "" Then getItemSetUp(m_itemNo) Else txtSelectedItem.Focus()
    End Sub

    Private Sub getItemSetUp(ByVal itemNo As String)
        Dim dt As DataTable = ItemSearch(itemNo)
        ' Zero rows and several rows both take this path. The box turns yellow, while m_itemNo and
        ' the bound list keep the previous item.
        If dt.Rows.Count <> 1 Then
            txtSelectedItem.Background = Media.Brushes.Yellow
            txtCaptionText.Text = Strings1.RecordNotFound
            Exit Sub
        End If
        txtSelectedItem.Background = Media.Brushes.White
        ' The item number is taken from the server row, not from the typed text, so later calls
        ' use the stored form of the number.
        m_itemNo = dt.Rows(0)("ItemNumber").ToString
        txtSelectedItem.Text = m_itemNo
        txtSelectedItemDesc.Text = dt.Rows(0)("ItemDesc").ToString
        loadLocations()
    End Sub

    Private Sub loadLocations()
        Try
            Dim pc As ICompany = ChannelFactoryC.CreateChannel
            dtLocations = pc.StockLocationsRpt(m_itemNo, StockReport.ItemLocations, 0, False, My.Settings.UserID, m_UserS)
            CType(pc, ICommunicationObject).Close()
            ' Entry columns for the quantity to move and the re-order values to set.
            dtLocations.Columns.Add("Quantity", GetType(String))
            dtLocations.Columns.Add("ReOrderLevel", GetType(String))
            dtLocations.Columns.Add("ReOrderQty", GetType(String))
            ' The list is bound to the table's view, so values typed into the entry columns land
            ' in the DataRowView that the button handlers read.
            lvLocations.ItemsSource = dtLocations.DefaultView
            txtCaptionText.Text = Strings1.RecordsFound(dtLocations.Rows.Count)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Locations"), ex, False)
        End Try
    End Sub

    ''' <summary>The row of the button clicked, selected so that the row is the one acted on.</summary>
    Private Function clickedRow(ByVal e As RoutedEventArgs) As DataRowView
        ' ContainerFromElement walks up from the clicked button to the ListViewItem that holds it.
        ' It returns Nothing when the click came from outside a row.
        Dim item As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lvLocations, CType(e.Source, DependencyObject)), ListViewItem)
        If item Is Nothing Then Return Nothing
        item.IsSelected = True
        Return CType(item.Content, DataRowView)
    End Function

    Private Sub btnDebitCredit_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim row As DataRowView = clickedRow(e)
        If row Is Nothing Then Exit Sub
        ' The button's Tag gives the direction. It is sent to the server as it is and repeated in
        ' the caption.
        Dim dc As String = CType(e.Source, Button).Tag.ToString
        Dim qty As Integer
        ' TryParse rejects empty text and decimals. For example, "5" passes, while "0", "-2" and
        ' "2.5" are refused.
        If Not Integer.TryParse(row("Quantity").ToString, qty) OrElse qty <= 0 Then
            txtCaptionText.Text = "Quantity must be a whole number above 0"
            Exit Sub
        End If
        Try
            Cursor = Cursors.Wait
            Dim op As IOperations = ChannelFactoryOp.CreateChannel
            ' The reference text uses the same "Name (ID)" form as the header built in
            ' Page_Loaded.
            Dim result As Integer = op.ItemLocationDebitCredit(m_itemNo, dc, qty, CInt(row("LocationID")), DocumentEnums.InventoryTrnTypes.StockTake,
                                                               m_StockTakeName & " (" & m_StockTakeID.ToString & ")", 0D, My.Settings.UserID, m_UserS)
            CType(op, ICommunicationObject).Close()
            Cursor = Cursors.Arrow
            ' Any result below 99 counts as a failure and leaves the list unchanged. For example,
            ' 98 fails and 99 succeeds.
            If result < 99 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If
            ' loadLocations writes the record count into the caption, so the update message is set
            ' afterwards. row still points to the old table and can still be read.
            loadLocations()
            txtCaptionText.Text = Strings1.RecordUpdated(dc & " " & qty.ToString & "  " & row("Location").ToString)
        Catch ex As Exception
            ' Resets the cursor here as well, because an exception skips the reset after the call.
            Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
        End Try
    End Sub

    Private Sub btnReOrder_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim row As DataRowView = clickedRow(e)
        If row Is Nothing Then Exit Sub
        Dim level, qty As Integer
        ' Zero is allowed for both values, unlike the debit/credit quantity. For example, level
        ' "0" with quantity "10" passes, but "-1" is refused.
        If Not Integer.TryParse(row("ReOrderLevel").ToString, level) OrElse Not Integer.TryParse(row("ReOrderQty").ToString, qty) OrElse level < 0 OrElse qty < 0 Then
            txtCaptionText.Text = "Re-order level and quantity must be whole numbers"
            Exit Sub
        End If
        Try
            Dim pc As ICompany = ChannelFactoryC.CreateChannel
            ' The update is keyed by location ID alone, without the item number.
            Dim result As Integer = pc.ItemLocationReOrderUpdate(CInt(row("LocationID")), level, qty, My.Settings.UserID, m_UserS)
            CType(pc, ICommunicationObject).Close()
            ' Only 0 counts as a failure here, which is a different test from the 99 threshold
            ' used for debit/credit.
            If result = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If
            ' No reload follows, so the typed re-order values stay in the entry columns.
            txtCaptionText.Text = Strings1.RecordUpdated(row("Location").ToString)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
        End Try
    End Sub

    Private Sub lvLocations_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' Marks the event handled so it does not bubble further up the element tree.
        e.Handled = True
    End Sub

    Private Sub btnFind_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        getItemSetUp(txtSelectedItem.Text)
    End Sub

    Private Sub txtSelectedItem_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Enter Then
            getItemSetUp(txtSelectedItem.Text)
            e.Handled = True
        End If
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Does nothing until an item has been loaded.
        If m_itemNo <> "" Then loadLocations()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Leaves the page only when the navigation journal has an earlier page; otherwise the
        ' click has no effect.
        If NavigationService.CanGoBack Then NavigationService.GoBack()
    End Sub

End Class
