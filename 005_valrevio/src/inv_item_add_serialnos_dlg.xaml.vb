' Lets the user fill the SerialNo column of a copied preview table with numbers from the company
' service, either for one row or for every empty row at once. The copy lives in m_dtRecords, is
' bound to the list view on load, and is the table the caller reads back. OK succeeds only when no
' row is left without a serial number. Each service call opens a channel from ChannelFactoryC,
' closes it on success, and aborts it and logs the error on an exception.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class AddSerialNosDialog
    Public m_dtRecords As New DataTable()
    Public serialNosAdded As Integer
    Sub New(ByVal dtPreview As DataTable)
        InitializeComponent()
        ' Copy duplicates both schema and rows, so edits made in the dialog never reach the
        ' caller's table directly.
        m_dtRecords = dtPreview.Copy
    End Sub
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        tableSchema()
        getCurrentSystemNo()
    End Sub
    Private Sub getCurrentSystemNo()
        Dim proxy_c As gartara.ICompany = ChannelFactoryC.CreateChannel
        Try
            ' Called here with True, only to display the current system number; no row is changed.
            Me.txtSerialNoSystemCurrent.Text = proxy_c.SerialNoGetNextSystem(My.Settings.AccountID, True, My.Settings.UserID, m_UserS)
            CType(proxy_c, ServiceModel.IClientChannel).Close()
        Catch ex As Exception
            CType(proxy_c, ServiceModel.IClientChannel).Abort()
            ErrorLog.WriteMsg(Title + " , Error  - unable to get no ", ex, False)
        End Try
    End Sub
    Private Sub tableSchema()
        Me.lv1.ItemsSource = m_dtRecords.DefaultView
    End Sub
    Private Sub btngetSystemSerialNo_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Dim proxy_c As gartara.ICompany = Nothing
        Try
            Dim clickedButton As Button = e.Source
            ' ContainerFromElement walks up from the pressed button to its ListViewItem. Selecting
            ' that item makes SelectedItem the button's own row rather than any row selected
            ' earlier.
            Dim lvi As ListViewItem = (TryCast(ItemsControl.ContainerFromElement(Me.lv1, clickedButton), ListViewItem))
            If lvi IsNot Nothing Then lvi.IsSelected = True
            Dim drv As DataRowView = Me.lv1.SelectedItem
            Me.Cursor = Cursors.Wait
            proxy_c = ChannelFactoryC.CreateChannel
            ' Writing through the DataRowView updates the bound list at once.
            drv("SerialNo") = proxy_c.SerialNoGetNextSystem(My.Settings.AccountID, False, My.Settings.UserID, m_UserS)
            CType(proxy_c, ServiceModel.IClientChannel).Close()
            Me.txtSerialNoSystemCurrent.Text = drv("SerialNo").ToString
            Me.Cursor = Cursors.Arrow
            m_dtRecords.AcceptChanges()
        Catch ex As Exception
            If proxy_c IsNot Nothing Then CType(proxy_c, ServiceModel.IClientChannel).Abort()
            Dim strLogMsg As String = Title + " , Error  - unable to get no "
            ErrorLog.WriteMsg(strLogMsg, ex, False)
            Me.Cursor = Cursors.Arrow
        End Try
    End Sub
    Private Sub btnGetSerialNosAll_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Dim proxy_c As gartara.ICompany = Nothing
        Try
            Me.Cursor = Cursors.Wait
            proxy_c = ChannelFactoryC.CreateChannel
            For i As Integer = 0 To m_dtRecords.Rows.Count() - 1
                ' Only empty serial numbers are fetched, and DBNull.ToString also yields an empty
                ' string. With 5 rows of which 2 are filled, this makes 3 service calls over one
                ' channel. If a call fails partway through, rows already filled keep their
                ' numbers.
                If m_dtRecords.Rows(i)("SerialNo").ToString = "" Then
                    m_dtRecords.Rows(i)("SerialNo") = proxy_c.SerialNoGetNextSystem(My.Settings.AccountID, False, My.Settings.UserID, m_UserS)
                    Me.txtSerialNoSystemCurrent.Text = m_dtRecords.Rows(i)("SerialNo").ToString
                End If
            Next
            CType(proxy_c, ServiceModel.IClientChannel).Close()
            m_dtRecords.AcceptChanges()
            m_dtRecords.AcceptChanges()
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            If proxy_c IsNot Nothing Then CType(proxy_c, ServiceModel.IClientChannel).Abort()
            Dim strLogMsg As String = Title + " , Error  - unable to get no "
            ErrorLog.WriteMsg(strLogMsg, ex, False)
            Me.Cursor = Cursors.Arrow
        End Try
    End Sub

    Private Sub lv1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Shows the total number of rows, not the number selected.
        Me.lblCaptionText.Text = "Records: " + Me.lv1.Items.Count.ToString
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        serialNosAdded = 0
        ' Counts rows with a non-empty SerialNo. With 4 rows and 3 filled, 1 is missing and the
        ' dialog stays open; on success serialNosAdded equals the row count.
        For i As Integer = 0 To m_dtRecords.Rows.Count() - 1
            If m_dtRecords.Rows(i)("SerialNo").ToString.Length() > 0 Then serialNosAdded = serialNosAdded + 1
        Next
        If m_dtRecords.Rows.Count - serialNosAdded > 0 Then
            MessageBox.Show("Serial Nos missing", pelrirex.Strings1.LineUpdate, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        ' Setting DialogResult ends the modal dialog and reports success to the caller.
        DialogResult = True
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    Private Sub MouseEnter_UpdateMode(sender As Object, e As MouseEventArgs)
        ' Source is cast directly to TextBox, so this handler suits TextBox elements only.
        Dim tb As TextBox = e.Source
        tb.BorderBrush = Brushes.LightBlue
        tb.BorderThickness = New Thickness(1)

    End Sub

    Private Sub MouseLeave_UpdateModeLeave(sender As Object, e As MouseEventArgs)
        Dim tb As TextBox = e.Source
        ' Restores the borderless look, so a TextBox shows a border only while hovered.
        tb.BorderBrush = Brushes.Transparent
        tb.BorderThickness = New Thickness(0)
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' The True argument keeps the text on the clipboard after the application exits.
        Clipboard.SetDataObject(TableToString(m_dtRecords, True), True)
    End Sub
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        saveIndexes()
    End Sub
    Private Sub saveIndexes()

    End Sub
End Class
