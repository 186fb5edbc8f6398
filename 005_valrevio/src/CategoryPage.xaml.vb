Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports gartara
Imports pelrirex

''' <summary>
''' The plant asset categories as an indented tree (PlantEquipCategoryStructure through the
''' attribute cache), added, renamed and deleted with PlantEquipHdrCategoryUpdateAction, and the
''' assets of the selected category (PlantEquipIndexByCategory), each opening its record.
''' </summary>
Partial Public Class CategoryPage

    ''' <summary>
    ''' Rows carry Category, CategoryID, ParentCategoryID, ChildCount and ItemCount, which the
    ''' button handlers read from the selected row.
    ''' </summary>
    Private dtCategories As New DataTable

    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The tree is rebuilt from the cache every time the page loads.
        loadCategories()
    End Sub

    Private Sub loadCategories()
        Try
            ' The cache may return a tree it built earlier; only a flush forces a fresh read.
            dtCategories = AttributeCache.EquipmentCategoryAsIndentedTreeStructure()
            lvCategories.ItemsSource = dtCategories.DefaultView
            txtCaptionText.Text = Strings1.RecordsFound(dtCategories.Rows.Count)
        Catch ex As Exception
            ' On failure the list keeps whatever source it was bound to before.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Categories"), ex, False)
        End Try
    End Sub

    ''' <summary>The category the change is for; with none selected the user is told so.</summary>
    Private Function selectedCategory() As DataRowView
        Dim cat As DataRowView = TryCast(lvCategories.SelectedItem, DataRowView)
        If cat Is Nothing Then MessageBox.Show(StringsE.NoRecordSelected, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Return cat
    End Function

    Private Sub lvCategories_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' Marking the event handled stops the routed SelectionChanged from bubbling to parent
        ' elements.
        e.Handled = True
        Dim cat As DataRowView = TryCast(lvCategories.SelectedItem, DataRowView)
        If cat Is Nothing Then
            ' Clearing the selection empties the asset list, but txtCategory keeps the last name.
            lvEquipment.ItemsSource = Nothing
            Exit Sub
        End If
        ' Copying the name into the edit box lets a rename start from the current name. A
        ' sub-category add uses whatever is typed after selecting.
        txtCategory.Text = cat("Category").ToString
        Try
            Dim pc As ICompany = ChannelFactoryC.CreateChannel
            Dim dt As DataTable = pc.PlantEquipIndexByCategory(CInt(cat("CategoryID")), My.Settings.UserID, m_UserS)
            CType(pc, ICommunicationObject).Close()
            lvEquipment.ItemsSource = dt.DefaultView
            ' For example "Pumps: " followed by the found-records text for that category's assets.
            txtCaptionText.Text = cat("Category").ToString & ": " & Strings1.RecordsFound(dt.Rows.Count)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Assets"), ex, False)
        End Try
    End Sub

    ''' <summary>Sends the change and, when the server takes it, rebuilds the cached tree.</summary>
    Private Function updateCategory(ByVal parentID As Integer, ByVal categoryID As Integer, ByVal action As String) As Boolean
        Try
            Dim pc As ICompany = ChannelFactoryC.CreateChannel
            ' Every action sends txtCategory.Text as the name. A parent of 0 with category 0 is a
            ' top-level insert; a nonzero parent with category 0 inserts under that parent.
            Dim result As Integer = pc.PlantEquipHdrCategoryUpdateAction(parentID, categoryID, txtCategory.Text, action, My.Settings.UserID, m_UserS)
            CType(pc, ICommunicationObject).Close()
            ' The server returns 0 when it did not apply the change.
            If result = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Return False
            End If
            ' The flush must come first, or loadCategories would rebind the stale cached tree.
            AttributeCache.flushEquipmentCategoryIndentedTreeView()
            loadCategories()
            txtCaptionText.Text = Strings1.RecordUpdated(txtCategory.Text)
            Return True
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
            Return False
        End Try
    End Function

    Private Function nameEntered() As Boolean
        ' Resetting to white first lets a yellow mark from a previous attempt clear once a name is
        ' entered.
        txtCategory.Background = Media.Brushes.White
        ' A name made only of spaces counts as empty.
        If txtCategory.Text.Trim = "" Then
            txtCategory.Background = Media.Brushes.Yellow
            Return False
        End If
        Return True
    End Function

    Private Sub btnAddTop_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If nameEntered() Then updateCategory(0, 0, "insert")
    End Sub

    Private Sub btnAddSub_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim cat As DataRowView = selectedCategory()
        If cat Is Nothing Then Exit Sub
        ' The selected category becomes the parent of the new one.
        If nameEntered() Then updateCategory(CInt(cat("CategoryID")), 0, "insert")
    End Sub

    Private Sub btnRename_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim cat As DataRowView = selectedCategory()
        If cat Is Nothing Then Exit Sub
        ' The parent stays the same and only the name in txtCategory changes.
        If nameEntered() Then updateCategory(CInt(cat("ParentCategoryID")), CInt(cat("CategoryID")), "rename")
    End Sub

    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim cat As DataRowView = selectedCategory()
        If cat Is Nothing Then Exit Sub
        ' A category still holding sub-categories or assets is kept, so nothing is left without one.
        If CInt(cat("ChildCount")) > 0 Or CInt(cat("ItemCount")) > 0 Then
            MessageBox.Show("Sub-categories and assets must be moved first", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        ' Only OK goes on; Cancel or closing the box keeps the category.
        If MessageBox.Show("Delete " & cat("Category").ToString & "?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question) <> MessageBoxResult.OK Then Exit Sub
        ' updateCategory sends txtCategory.Text and reports it in the caption, so the box is set
        ' to the deleted category's name.
        txtCategory.Text = cat("Category").ToString
        updateCategory(CInt(cat("ParentCategoryID")), CInt(cat("CategoryID")), "delete")
    End Sub

    Private Sub MouseUp_HyperLinkTagNo(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' The clicked TextBlock's Tag supplies the asset id passed to AssetEditPage.
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        ' With KeepAlive False, coming back creates a new page, which reloads the tree in
        ' Page_Loaded.
        KeepAlive = False
        NavigationService.Navigate(New AssetEditPage(CInt(tb.Tag)))
    End Sub

    Private Sub btnNewAsset_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        KeepAlive = False
        ' This passes 0 where the link handler passes the clicked asset's Tag.
        NavigationService.Navigate(New AssetEditPage(0))
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' With no back history, the page stays where it is.
        If NavigationService.CanGoBack Then NavigationService.GoBack()
    End Sub

End Class
