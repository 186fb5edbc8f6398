' Adds a child item to an assembly order for a parent item and job. The constructor stores the
' order context, and on load the parent and order-quantity multiplier are shown. The child item is
' looked up when Enter is pressed or through a search form; the box turns yellow unless exactly
' one match is found. OK rejects unknown items, and addItem checks the quantity, rejects the
' parent item itself, then sends the scaled quantity to the service and reports the result code.
' Option Compare Text makes string equality ignore case.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports pelrirex
Imports mireto

Partial Public Class prod_item_add_child_dlg
''' <summary>
''' Callers need this flag because Cancel also closes the dialog with a true result.
''' </summary>
Public Cancel As Boolean = False
Private m_ParentItem As String
Private m_ParentDescription As String
Private m_OrderQty As Integer
Private m_WorkOrderID As Integer
Private m_JobNo As String
Private m_JobNoID As Integer
Public Sub New(ByVal parentItem As String, ByVal ParentDescription As String, ByVal WorkOrderID As Integer,
               ByVal JobNo As String, ByVal JobNoID As Integer, ByVal OrderQty As Integer)
    InitializeComponent()
    m_ParentItem = parentItem
    m_ParentDescription = ParentDescription
    m_OrderQty = OrderQty
    m_WorkOrderID = WorkOrderID
    m_JobNo = JobNo
    m_JobNoID = JobNoID
End Sub
Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    Cancel = False
    txtParentItem.Text = m_ParentItem
    txtParentItemDescription.Text = m_ParentDescription
    ' A zero order quantity becomes 1 so the multiplier shown and used in addItem never zeroes the
    ' child quantity.
    If m_OrderQty = 0 Then m_OrderQty = 1
    txtMultiple.Text = " x " & m_OrderQty.ToString
End Sub
Private Sub txtChildItem_Keydown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
    If e.Key = Key.Enter Then
        verifyandLoad(txtChildItem.Text)
        e.Handled = True
    End If
End Sub
Private Sub verifyandLoad(ByVal ItemNo As String)
    Dim dt_item As New DataTable
    txtChildItem.Focus()
    dt_item = Functions1.ItemSearch(ItemNo).Copy
    ' Only one exact match fills the fields; zero or several matches leave the typed text and mark
    ' it yellow.
    If dt_item.Rows.Count = 1 Then
        txtChildItem.Text = dt_item.Rows(0)!ItemNumber
        txtChildItemDescription.Text = dt_item.Rows(0)!ItemDesc
        txtChildItem.Background = Brushes.White
    Else
        txtChildItem.Background = Brushes.Yellow
    End If
End Sub
Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    txtChildItem.Background = Brushes.White
    txtChildItem.ToolTip = ""
    ' Checks the item again here, because the text may have been typed without ever pressing
    ' Enter.
    If Functions1.ItemHeader(txtChildItem.Text, True).Rows.Count = 0 Then
        txtChildItem.Background = Brushes.Yellow
        txtChildItem.ToolTip = "invalid item"
        Exit Sub
    End If
    addItem(txtChildItem.Text)
End Sub

Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Cancel = True
    Me.DialogResult = True
End Sub
Private Sub addItem(ByVal itemNo As String)
    txtNewChildQty.Background = Brushes.White
    If isWholeNumber.valid(txtNewChildQty.Text) = False Then
        txtNewChildQty.ToolTip = "Enter a whole number. e.g.(1,2,3..)"
        txtNewChildQty.Background = Brushes.Yellow
        Exit Sub
    End If
    ' Under Option Compare Text, "ab12" equals "AB12", so case differences still count as the
    ' parent item.
    If itemNo = m_ParentItem Then
        MessageBox.Show("Item cannot be the same as Assembly Item", "Add New Item", MessageBoxButton.OK, MessageBoxImage.Error)
        Exit Sub
    End If
    Dim result As Integer
    Try
        Me.Cursor = Cursors.Wait
        Dim ioperation = ChannelFactoryOp.CreateChannel
        Try
            ' The per-assembly quantity is scaled by the order quantity, so 3 per assembly on an
            ' order of 5 sends 15.
            result = ioperation.AddItemToAssemblyOrder(itemNo, Convert.ToInt32(txtNewChildQty.Text) * m_OrderQty, m_ParentItem, m_JobNoID, 1, My.Settings.UserID, globals1.m_UserS)
            ioperation.Close()
        Catch
            CType(ioperation, System.ServiceModel.ICommunicationObject).Abort()
            Throw
        End Try
        Me.Cursor = Cursors.Arrow
        ' Only 0 keeps the dialog open; 19, 29 and 39 set their own captions, and any other
        ' nonzero code closes without changing the caption.
        If result = 0 Then
            lblCaptionText.Text = StringsE.TrnFailedAtServer
            Exit Sub
        ElseIf result = 19 Then
            lblCaptionText.Text = "Stock Reserved"
        ElseIf result = 29 Then
            lblCaptionText.Text = "New Order Added with Partial Reservation"
        ElseIf result = 39 Then
            lblCaptionText.Text = "New Order Added"
        End If
        Me.DialogResult = True
    Catch ex As Exception
        Me.Cursor = Cursors.Arrow
        ErrorLog.WriteMsg(StringsE.UnableToSaveRecord(Me.Title), ex, False)
    End Try
End Sub
Private Sub runNavigateNewParentItemPageMouseUp(sender As Object, e As MouseButtonEventArgs)
    Dim frminvsearch As New frmInvSearch1
    frminvsearch.ShowDialog()
    ' The search form is a Windows Forms dialog, so its result is compared with the Forms
    ' enumeration and the form is disposed afterwards.
    If frminvsearch.DialogResult = System.Windows.Forms.DialogResult.OK Then
        verifyandLoad(frminvsearch.findItem)
    End If
    frminvsearch.Dispose()
    txtChildItem.Focus()
End Sub
Private Sub txtNewChildQty_TextChanged(sender As Object, e As TextChangedEventArgs)
    txtNewChildQty.Background = Brushes.White
    ' Gives live highlighting only; addItem repeats this check before anything is saved.
    If isWholeNumber.valid(txtNewChildQty.Text) = False Then
        txtNewChildQty.ToolTip = "Enter a whole number. e.g.(1,2,3..)"
        txtNewChildQty.Background = Brushes.Yellow
        Exit Sub
    End If
End Sub

End Class
