' Shows the items that the operations service's ItemloadSimilar returns for one item number and
' lets the user pick one. The constructor stores the number and description, and loading builds
' the title and fills the list. OK puts the chosen row's ItemNumber in returnItemNo before closing
' with success.
Imports System.Windows

Partial Public Class inv_item_sim_dlg
    Private m_ItemNumber As String
    Private m_ItemDesc As String = ""

    Dim dtLoc As New DataTable
    Public returnItemNo As String = ""
    Sub New(ByVal ItemNo As String, ByVal Itemdesc As String)
        InitializeComponent()
        m_ItemNumber = ItemNo
        m_ItemDesc = Itemdesc
    End Sub
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.Title = "Similar / Linked Items: " & m_ItemNumber & "  " & m_ItemDesc
        loadLocs()
    End Sub
    Private Sub loadLocs()
        Dim proxy_op As gartara.IOperations = Nothing
        Try
            proxy_op = ChannelFactoryOp.CreateChannel
            ' Only the first table of the returned DataSet is used. On failure the channel is
            ' aborted, the error is logged and the list stays empty.
            dtLoc = proxy_op.ItemloadSimilar(m_ItemNumber, My.Settings.UserID, m_UserS).Tables(0)
            CType(proxy_op, ServiceModel.IClientChannel).Close()
            dtLoc.AcceptChanges()
            Me.lv1.ItemsSource = dtLoc.DefaultView
            Me.lblCaptionText.Text = pelrirex.Strings1.RecordsFound(lv1.Items.Count)
        Catch ex As Exception
            If proxy_op IsNot Nothing Then CType(proxy_op, ServiceModel.IClientChannel).Abort()
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub
    Private Sub lv1_SelectionChanged(Sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Marks the selection event handled so it does not bubble to parent elements.
        e.Handled = True
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        DialogResult = False
        Exit Sub
    End Sub

    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If lv1.SelectedIndex >= 0 Then
            ' Indexing dtLoc by SelectedIndex relies on the view keeping the table's row order,
            ' unsorted and unfiltered.
            returnItemNo = Me.dtLoc.Rows(lv1.SelectedIndex)("ItemNumber")
        Else
            ' With no selection the dialog stays open.
            MessageBox.Show(pelrirex.StringsE.NoRecordSelected, Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        DialogResult = True
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Clipboard.SetDataObject(TableToString(dtLoc, True), True)
    End Sub

End Class
