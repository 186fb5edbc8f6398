' Shows where a chosen item is used: the item number is resolved against the item header, and the
' matching rows from the service call bmWhereUsed fill the list lv1, which can be printed,
' exported to Excel, copied to the clipboard, or have rows deleted through bmRecordUpdate. A
' most-recent-first history of looked-up item numbers lives in cmbSearchIndex; it is read from a
' per-page text file on load and written back on unload. The lf flag holds off lookups while the
' history combo is being filled or reordered, and KeepAlive decides whether a return to the page
' reloads it.
Option Compare Text
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports gartara
Imports System.ServiceModel
Imports mireto
Imports cs_functions
Imports pelrirex
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Public Class WhereUsedPage
    ''' <summary>
    ''' Lookup gate: while 0, getItemSetUp and the combo's selection and key handlers do nothing, so
    ''' changes to cmbSearchIndex's items made by code do not start a lookup; 1 allows lookups.
    ''' </summary>
    Private lf As Integer
    ''' <summary>
    ''' Holds the rows from the last bmWhereUsed call; print, Excel and clipboard export all use
    ''' this table, so they show the last load.
    ''' </summary>
    Private dtrecords As New DataTable
    Private m_dtHdr As New DataTable

    Public Sub New(ByVal ItemNo As String)
        InitializeComponent()
        txtSelectedItem.Text = ItemNo
    End Sub
    ''' <summary>
    ''' Loads only when KeepAlive is False. The navigation handlers set it True before leaving, so
    ''' coming back keeps the current item and grid. Refresh sets it False again.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If KeepAlive = False Then
            ' The history is loaded with lf at 0 so adding its entries cannot fire a lookup;
            ' lookups are enabled just before the first real lookup of the item passed to the
            ' constructor.
            lf = 0
            statBarSettings()

            loadInvStat99()

            lf = 1
            getItemSetUp(txtSelectedItem.Text)
        End If
    End Sub
    Private Sub statBarSettings()

    End Sub
    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim h = New ManualWindow(UserManual.InventoryIndex, WindowTitle)
        h.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        h.Show()
    End Sub
    ''' <summary>
    ''' Returns to the previous page when there is one; otherwise it opens the dashboard so the user
    ''' is never stuck.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If NavigationService.CanGoBack = True Then
            NavigationService.GoBack()
        Else
            Dim _bm As New DashboardPage
            NavigationService.GetNavigationService(Me).Navigate(_bm)
        End If
    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        stdprint()
    End Sub
    Private Sub stdprint()
        Dim p As New PrintGrids
        ' The printer is given a copy of the table, so a later reload of dtrecords does not change
        ' what is being printed.
        p.SourceTable = dtrecords.Copy
        p.PrintDatatable(Title, txtSelectedItem.Text + "   " + txtSelectedItemDesc.Text, "", Strings1.RecordsFound(dtrecords.Rows.Count), False, True, 2, 0)
    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        stdexcel()
    End Sub
    Private Sub stdexcel()
        Dim eDB As New ExcelPrintData
        eDB.CopyToExcel(dtrecords, "")
    End Sub

    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Clipboard.SetDataObject(TableToString(dtrecords, True), True)
    End Sub

    ''' <summary>
    ''' Replaces the history entries only when the saved file exists; without the file, the combo
    ''' keeps its current items. Returns False after reporting a read error, and True otherwise.
    ''' </summary>
    Private Function loadInvStat99() As Boolean
        Try
            Dim reader As System.IO.StreamReader
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData & "\" & Name & "_index99.txt") = True Then
                cmbSearchIndex.Items.Clear()
                reader = New System.IO.StreamReader(filepaths.LocalUserProgramData & "\" & Name & "_index99.txt", True)
                While (reader.Peek <> -1)
                    cmbSearchIndex.Items.Add(reader.ReadLine())
                End While
                reader.Close()
            End If
        Catch ex As Exception
            WriteMsg(StringsE.UnableToReadSavedIndexFile(Me.Title), ex, False)
            Return False
        End Try
        Return True
    End Function
    Private Sub MouseUp_NavItemNumber(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Keeps this page alive so that coming back does not reload it.
        KeepAlive = True
        txtSelectedItem.Foreground = System.Windows.Media.Brushes.DarkRed

        Dim _navItemNumber As New ItemDetailsPage(txtSelectedItem.Text)
        Me.NavigationService.GetNavigationService(Me).Navigate(_navItemNumber)
    End Sub
    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        KeepAlive = False
        getItemSetUp(txtSelectedItem.Text)
    End Sub
    ''' <summary>
    ''' Resolves Itemno through ItemHeader. Exactly one header row counts as found; zero or several
    ''' rows count as not found. In both cases loadRecords then runs with whatever is in
    ''' txtSelectedItem.
    ''' </summary>
    Private Sub getItemSetUp(ByVal Itemno As String)
        If lf = 0 Then Exit Sub
        Try
            Me.Cursor = Cursors.Wait
            m_dtHdr.Clear()
            m_dtHdr = ItemHeader(Itemno, False)
            m_dtHdr.AcceptChanges()
            txtSelectedItem.Foreground = System.Windows.Media.Brushes.Blue
            If m_dtHdr.Rows.Count = 1 Then
                txtSelectedItem.ToolTip = Strings1.RecordFound
                txtSelectedItem.Foreground = System.Windows.Media.Brushes.Blue
                ' On a match, the text box takes the stored item number, so the grid query below
                ' uses the header's form of the number rather than what was typed.
                txtSelectedItem.Text = m_dtHdr.Rows(0)("ItemNumber")
                txtSelectedItemDesc.Text = m_dtHdr.Rows(0)("ItemDesc")
                ' The Discontinued column is used directly as a Boolean; a discontinued item gets
                ' a yellow background and its own tooltip, which replaces the found tooltip.
                If m_dtHdr.Rows(0)("Discontinued") Then
                    txtSelectedItem.Background = System.Windows.Media.Brushes.Yellow
                    txtSelectedItem.ToolTip = "Discontinued"
                Else
                    txtSelectedItem.Background = System.Windows.Media.Brushes.White
                End If
                ' Moves the item to the top of the history with lookups held off, so the Remove
                ' and Insert calls on cmbSearchIndex do not start another getItemSetUp.
                lf = 0
                If txtSelectedItem.Text <> "" Then
                    removeSearchValue(txtSelectedItem.Text)
                    cmbSearchIndex.Items.Insert(0, txtSelectedItem.Text)
                End If
                lf = 1
            Else
                ' Not found: the raw input is kept with a yellow warning background, and the
                ' description is cleared.
                txtSelectedItem.Text = Itemno
                txtSelectedItem.Background = System.Windows.Media.Brushes.Yellow
                txtSelectedItem.ToolTip = Strings1.RecordNotFound
                txtSelectedItemDesc.Text = ""
            End If
            loadRecords()
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            WriteMsg(StringsE.UnableToLoad(Title, "List"), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Removes one copy per call and then calls itself again, so every duplicate of searchStr is
    ''' gone when it ends; with no match it does nothing. It always returns True.
    ''' </summary>
    Private Function removeSearchValue(ByVal searchStr As String) As Boolean
        If cmbSearchIndex.Items.Contains(searchStr) Then
            cmbSearchIndex.Items.Remove(searchStr)
            removeSearchValue(searchStr)
        End If
        Return True
    End Function
    Private Sub cmbSearchIndex_SelectionChanged(ByVal sender As Object, _
              ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        If e.AddedItems.Count > 0 Then
            getItemSetUp(e.AddedItems(0).ToString)
        End If
        e.Handled = True

    End Sub
    Private Sub cmbSearchIndex_Keydown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If lf = 0 Then Exit Sub
        ' Only the Enter key looks up the text typed into the combo; other keys are left to the
        ' combo.
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            getItemSetUp(cmbSearchIndex.Text)
            e.Handled = True
        End If
    End Sub
    Private Sub btnFind_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getItemSetUp(cmbSearchIndex.Text)
    End Sub
    ''' <summary>
    ''' Opens the extra search as a modal dialog and looks up its chosen item only when the dialog
    ''' closes with OK and its find flag is set; the dialog is disposed either way.
    ''' </summary>
    Private Sub btnViewAdditionalSearch_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim FindItem As New frmInvSearch1
        FindItem.ShowDialog()
        If FindItem.DialogResult = Windows.Forms.DialogResult.OK Then
            If FindItem.find = True Then
                getItemSetUp(FindItem.findItem)
            End If
        End If
        FindItem.Dispose()
    End Sub
    ''' <summary>
    ''' KeepAlive is set before navigating, so returning from the similar-items page shows this page
    ''' as it was.
    ''' </summary>
    Private Sub btnSimilarItemsSelect_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim _navSimilarItems As SimilarItemsPage
        Dim ds = Me.NavigationService.GetNavigationService(Me)
        KeepAlive = True
        _navSimilarItems = New SimilarItemsPage(txtSelectedItem.Text)
        ds.Navigate(_navSimilarItems)
    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim MyTextBlock As TextBlock = CType(e.Source, TextBlock)
        MyTextBlock.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim MyTextBlock As TextBlock = CType(e.Source, TextBlock)
        MyTextBlock.TextDecorations = Nothing
    End Sub
    ''' <summary>
    ''' Opens the details of the selected item, not of the text box that was clicked, and then marks
    ''' that box dark red as visited.
    ''' </summary>
    Private Sub MouseDown_HyperLinkItemNumberTextBox(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim TheText As TextBox = CType(e.Source, TextBox)
        KeepAlive = True
        Dim _navItemNumber As New ItemDetailsPage(txtSelectedItem.Text)
        Me.NavigationService.GetNavigationService(Me).Navigate(_navItemNumber)
        TheText.Foreground = System.Windows.Media.Brushes.DarkRed
    End Sub
    Private Sub MouseEnterTextBox_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim MyTextBlock As TextBox = CType(e.Source, TextBox)
        MyTextBlock.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeaveTextBox_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim MyTextBlock As TextBox = CType(e.Source, TextBox)
        MyTextBlock.TextDecorations = Nothing
    End Sub
    ''' <summary>
    ''' Opens a new service channel for each load. It is closed after a good call and aborted if
    ''' anything throws, so a faulted channel is never closed normally. The caption count is read
    ''' from the list view after its source is set.
    ''' </summary>
    Private Sub loadRecords()
        Dim ocontract As IOperations = Nothing
        Try
            ocontract = ChannelFactoryOp.CreateChannel()
            dtrecords = ocontract.bmWhereUsed(txtSelectedItem.Text, My.Settings.UserID, m_UserS)
            CType(ocontract, ICommunicationObject).Close()
            lv1.ItemsSource = dtrecords.DefaultView
            lblCaptionText.Text = Strings1.RecordsFound(lv1.Items.Count)
            txtStock.Text = ""
        Catch ex As Exception
            If ocontract IsNot Nothing Then CType(ocontract, ICommunicationObject).Abort()
            WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    Private Sub lv1_SelectionChanged(ByVal Sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)

        e.Handled = True
    End Sub
    Private Sub btnRemoveItem_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The row's delete button carries the record reference in its Tag.
        Dim btn As Button = CType(e.Source, Button)
        Dim _reference As String = btn.Tag
        Dim x As String = MessageBox.Show(Strings1.ToolTipDeleteThisRecord, Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        ' The comparison with 1 passes only on OK (MessageBoxResult.OK has the value 1); Cancel or
        ' closing the box does nothing.
        If x = 1 Then
            Dim ocontract As IOperations = Nothing
            Try
                Dim y As Integer
                Me.Cursor = Cursors.Wait
                ocontract = ChannelFactoryOp.CreateChannel()
                y = ocontract.bmRecordUpdate(_reference, txtSelectedItem.Text, 0, "delete", My.Settings.UserID, m_UserS)
                CType(ocontract, ICommunicationObject).Close()
                Me.Cursor = Cursors.Arrow
                ' A result of 0 means the server did not delete the row; the grid is left
                ' unchanged and the failure is shown in the caption.
                If y = 0 Then
                    lblCaptionText.Text = StringsE.TrnFailedAtServer
                    Exit Sub
                Else
                    ' The grid is reloaded first because loadRecords writes its own record count
                    ' to the caption; the deletion message written after it is what stays visible.
                    loadRecords()
                    lblCaptionText.Text = _reference + " - " + txtSelectedItem.Text + "  " + Strings1.RecordDeleted
                End If
            Catch ex As Exception
                If ocontract IsNot Nothing Then CType(ocontract, ICommunicationObject).Abort()
                Me.Cursor = Cursors.Arrow
                WriteMsg(StringsE.UnableToDelete(Title), ex, False)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' A grid line's item-number text block opens that item's BOM page, and the text turns dark red
    ''' to mark it as visited.
    ''' </summary>
    Private Sub MouseUp_HyperLinkItemNumber(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim MyTextBlock As TextBlock = CType(e.Source, TextBlock)
        KeepAlive = True
        Dim _navGridLineMaint = New BomItemPage(MyTextBlock.Text)
        Dim _navImageFile = Me.NavigationService.GetNavigationService(Me)
        _navImageFile.Navigate(_navGridLineMaint)
        MyTextBlock.Foreground = System.Windows.Media.Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' The history is saved each time the page unloads, which includes navigating away while
    ''' KeepAlive is True.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        saveIndex()
        saveKeys()
    End Sub
    ''' <summary>
    ''' Overwrites the history file with at most the first 12 entries of the combo, which are the
    ''' most recent because lookups insert at the top. Empty entries are not written but still count
    ''' toward the 12. When the combo is empty, the existing file is left alone. Write errors are
    ''' silently ignored.
    ''' </summary>
    Private Sub saveIndex()
        Try
            Dim s As String
            Dim i As Integer
            If cmbSearchIndex.Items.Count > 0 Then
                Dim writer As New System.IO.StreamWriter(filepaths.LocalUserProgramData & "\" & Name & "_index99.txt", False)
                For Each s In cmbSearchIndex.Items
                    If s <> "" Then writer.WriteLine(s)
                    i += 1
                    If i = 12 Then Exit For
                Next
                writer.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub saveKeys()


    End Sub

End Class
