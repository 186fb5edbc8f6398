Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports gartara
Imports pelrirex

''' <summary>
''' The items linked to an item as similar (inv_sim): the list from ItemloadSimilar, and links
''' added or removed through ItemSimilarUpdate. A link is stored one way round, so a removal
''' deletes both ways.
''' </summary>
Partial Public Class SimilarItemsPage

    ''' <summary>
    ''' The item whose links are shown; every load is made for it, and it is the first item of an
    ''' insert.
    ''' </summary>
    Private m_itemNo As String
    ''' <summary>
    ''' The last list loaded, which addLink checks for duplicates; it starts empty and loadSimilar
    ''' replaces it with a table, never with Nothing.
    ''' </summary>
    Private dtSimilar As New DataTable

    Public Sub New(ByVal itemNo As String)
        InitializeComponent()
        m_itemNo = itemNo
    End Sub

    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        txtSelectedItem.Text = m_itemNo
        Try
            ' The description is filled only when exactly one header row comes back; any other
            ' count leaves it blank.
            Dim dt As DataTable = ItemHeader(m_itemNo, False)
            If dt.Rows.Count = 1 Then txtSelectedItemDesc.Text = dt.Rows(0)("ItemDesc").ToString
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Item"), ex, False)
        End Try
        ' The list is loaded even when the header lookup failed, because it does not depend on the
        ' header.
        loadSimilar()
    End Sub

    Private Sub loadSimilar()
        Try
            Dim op As IOperations = ChannelFactoryOp.CreateChannel
            Dim ds As DataSet = op.ItemloadSimilar(m_itemNo, My.Settings.UserID, m_UserS)
            CType(op, ICommunicationObject).Close()
            ' A reply without tables gives an empty table, so the list clears and the duplicate
            ' check in addLink still has a table to query.
            dtSimilar = If(ds.Tables.Count > 0, ds.Tables(0), New DataTable)
            lv1.ItemsSource = dtSimilar.DefaultView
            txtCaptionText.Text = Strings1.RecordsFound(dtSimilar.Rows.Count)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Similar Items"), ex, False)
        End Try
    End Sub

    Private Function updateLink(ByVal itemNo As String, ByVal similar As String, ByVal action As String) As Integer
        Dim op As IOperations = ChannelFactoryOp.CreateChannel
        ' The server's integer is returned as is; the callers read 0 as failure and any other
        ' value as success.
        Dim result As Integer = op.ItemSimilarUpdate(itemNo, similar, action, My.Settings.UserID, m_UserS)
        CType(op, ICommunicationObject).Close()
        Return result
    End Function

    ''' <summary>After a change: the list read again and the caption given, or the server's failure.</summary>
    Private Function linkUpdated(ByVal ok As Boolean, ByVal caption As String) As Boolean
        If Not ok Then
            txtCaptionText.Text = StringsE.TrnFailedAtServer
            Return False
        End If
        ' The reload sets the caption to the record count, so the caption given is written after
        ' it to replace that.
        loadSimilar()
        txtCaptionText.Text = caption
        Return True
    End Function

    Private Sub addLink()
        txtSimilarItem.Background = Media.Brushes.White
        ' Blank input, or the page's own item, is marked yellow without any server call.
        If txtSimilarItem.Text = "" Or txtSimilarItem.Text = m_itemNo Then
            txtSimilarItem.Background = Media.Brushes.Yellow
            Exit Sub
        End If
        Try
            ' The typed number is looked up as elsewhere: one match is taken, otherwise the find
            ' dialog picks it.
            Dim dt As DataTable = ItemSearch(txtSimilarItem.Text)
            If dt.Rows.Count <> 1 Then
                txtSimilarItem.Background = Media.Brushes.Yellow
                txtCaptionText.Text = Strings1.RecordNotFound
                Exit Sub
            End If
            Dim similar As String = dt.Rows(0)("ItemNumber").ToString
            ' The number found is checked against the page's item again because the search can
            ' resolve typed text to it. Quotes are doubled so the DataTable filter stays valid,
            ' e.g. O'B becomes 'O''B'.
            If similar = m_itemNo Or dtSimilar.Select("ItemNumber = '" & similar.Replace("'", "''") & "'").Length > 0 Then
                txtCaptionText.Text = "Item is already linked"
                Exit Sub
            End If
            ' The insert is made from this item to the found one only; the box is cleared only
            ' when the server reports success.
            If linkUpdated(updateLink(m_itemNo, similar, "insert") <> 0, Strings1.RecordSaved(similar)) Then txtSimilarItem.Text = ""
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToAddRecord(Title), ex, False)
        End Try
    End Sub

    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        addLink()
    End Sub

    Private Sub txtSimilarItem_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Enter Then
            addLink()
            ' Marking Enter handled stops it reaching other handlers once the add has run.
            e.Handled = True
        End If
    End Sub

    Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The clicked button's Tag is read as the number of the linked item.
        Dim similar As String = CType(e.Source, Button).Tag.ToString
        If MessageBox.Show("Remove the link to " & similar & "?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question) <> MessageBoxResult.OK Then Exit Sub
        Try
            ' Both directions are deleted because a link may be stored either way round. And,
            ' unlike AndAlso, makes both calls even when the first returns 0, and success is shown
            ' only when both return non-zero.
            linkUpdated(updateLink(m_itemNo, similar, "delete") <> 0 And updateLink(similar, m_itemNo, "delete") <> 0, Strings1.RecordDeleted(similar))
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToDelete(Title), ex, False)
        End Try
    End Sub

    Private Sub MouseUp_HyperLinkItemNumber(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        ' KeepAlive keeps this page instance in the navigation journal, so going back returns to
        ' it; its Loaded handler then runs again and reloads the list.
        KeepAlive = True
        NavigationService.Navigate(New ItemDetailsPage(tb.Text))
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Does nothing when there is no earlier page.
        If NavigationService.CanGoBack Then NavigationService.GoBack()
    End Sub

End Class
