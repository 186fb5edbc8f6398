' Lists voucher type records from a remote service in a grid, and lets the user add, edit, delete,
' print, export and copy them. loadRecords fills the shared m_dtRecords table and binds its
' default view to dg1, and every other action reads or changes that one table. Each service call
' opens a channel, closes it on success, or aborts it and rethrows so the caller's handler logs
' the error. Server changes come first: the local row is updated or removed only after the service
' returns a nonzero result. Option Compare Text makes string comparisons here case-insensitive,
' which affects the duplicate-code check on insert.
Option Compare Text
Imports Microsoft.Win32
Imports System.Windows.Controls.DataVisualization.Charting
Imports gartara.serviceDataContracts
Imports gartara.IPurchases
Imports Obmevel
Imports Obmevel.Pdf
Imports System.Windows.Media.Animation
Imports System.Windows.Navigation
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports pelrirex

Public Class VoucherTypePage
    ''' <summary>
    ''' Holds the grid's data; it is replaced as a whole each time loadRecords runs, and row states
    ''' in it drive the unsaved-changes prompt.
    ''' </summary>
    Private m_dtRecords As New DataTable
    Private update As Boolean = False
    Private m_navigationService As NavigationService
    Private lf As Int32 = 0
    ''' <summary>
    ''' The Navigating handler is added after the Try block, so the unsaved-changes guard is in
    ''' place even when loading fails.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            statBarSettings()
            loadRecords()
            lf = 1
        Catch Exc As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), Exc, False)
        End Try

        m_navigationService = NavigationService
        ' Each Loaded adds one handler, and Page_UnLoaded removes it, so the page keeps a single
        ' subscription when it is shown again.
        AddHandler m_navigationService.Navigating, _
           AddressOf NavigationService_Navigating
    End Sub
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs)
        ' Choosing Cancel in the prompt stops the navigation so the edits stay on screen.
        If HasUpdatedRow() = MessageBoxResult.Cancel Then e.Cancel = True
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Returns to the previous page when there is one; otherwise the page navigates forward to
        ' the dashboard.
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
            Dim pNext As New DashboardPage
            ns.Navigate(pNext)
        End If
    End Sub
    ''' <summary>
    ''' Prompts at the first Modified row and returns the user's choice; with no modified rows it
    ''' returns OK without asking, so navigation goes ahead. Added or Deleted rows do not trigger
    ''' the prompt.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult
        Dim i As Int32 = 0
        For i = 0 To m_dtRecords.Rows.Count - 1
            If m_dtRecords.Rows(i).RowState = DataRowState.Modified Then
                Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl, Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            End If
        Next
        Return MessageBoxResult.OK
    End Function

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim pn As New ManualWindow(UserManual.CompanyIndex, Me.WindowTitle)
        pn.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        pn.Show()
    End Sub

    ''' <summary>
    ''' Shows the record count of the current table; the Refresh button recounts only and does not
    ''' reload from the service.
    ''' </summary>
    Private Sub statBarSettings()
        txtBalance.Text = Strings1.RecordsFound(m_dtRecords.Rows.Count)
        txtBalance.ToolTip = "summary"
    End Sub
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        statBarSettings()
    End Sub
    Private Sub btnPrintDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        stdprint()
    End Sub
    ''' <summary>
    ''' The printer gets its own copy of the table, so printing cannot change the rows bound to the
    ''' grid.
    ''' </summary>
    Private Sub stdprint()
        Dim nDt As New DataTable
        nDt = m_dtRecords.Copy
        Dim pPG As New PrintGrids
        pPG.SourceTable = nDt.Copy

        pPG.PrintDatatable(Me.Title, txtAccountName.Text, Strings1.RecordsFound(m_dtRecords.Rows.Count), "", True, True)
    End Sub
    Private Sub btnExcelDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        stdexcel()
    End Sub
    Private Sub stdexcel()
        Dim pXS As New ExcelPrintData
        Dim nDt As New DataTable
        nDt = m_dtRecords.Copy
        pXS.CopyToExcel(nDt, "")
    End Sub
    Private Sub btnCopyToClipBoard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim nDt As New DataTable
        nDt = m_dtRecords.Copy
        'copy the tabular data as a variable which preserves tabulation
        Dim dtString = TableToString(nDt, True)
        ' Passing True keeps the text on the clipboard after the application closes.
        Clipboard.SetDataObject(dtString, True)
    End Sub

    Private Sub loadRecords()
        Try
            Dim m_CSL As New gartara.serviceDataContracts.glData
            ' Both dates are set to the current moment before the request is sent.
            m_CSL.fromDate = Now()
            m_CSL.tillDate = Now()

            Dim ucs As gartara.ISales = ChannelFactoryS.CreateChannel
            Try
                m_dtRecords = ucs.VoucherJournalLoad(m_CSL, 0, 5, My.Settings.UserID, m_UserS)
                CType(ucs, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(ucs, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try
            ' These lookups expect the returned table to have these three columns; if one is
            ' missing, the resulting exception goes to the log below.
            m_dtRecords.Columns("CodeID").ColumnMapping = MappingType.Hidden
            m_dtRecords.Columns("Archived").ColumnMapping = MappingType.Hidden
            m_dtRecords.Columns("LastUpdated").ColumnMapping = MappingType.Hidden

            dg1.ItemsSource = m_dtRecords.DefaultView
            setTextPositionsPreview()
        Catch Exc As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), Exc, False)
        End Try
    End Sub
    Private Sub btnUpdateRecord_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim drv As DataRowView = CType(dg1.SelectedItem, DataRowView)
        UpdateRecord(dg1.SelectedValue, drv)
    End Sub
    ''' <summary>
    ''' Sends the edited name, value and code of the selected row to the service. With no selection,
    ''' drv is Nothing, and reading its items throws inside the Try block, so the failure is logged
    ''' and False is returned.
    ''' </summary>
    Private Function UpdateRecord(ByVal RecordID As Int32, ByVal drv As DataRowView) As Boolean
        Try
            Dim success As Int32
            Dim ucs As gartara.ICompany = ChannelFactoryC.CreateChannel
            Try
                success = ucs.updateTypeAttribute(RecordID, "oe_vcr_ty", drv.Item("VoucherName"), drv.Item("Value"), drv.Item("Code"), My.Settings.UserID, m_UserS)
                CType(ucs, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(ucs, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try
            ' A result of 0 means the server rejected the change; the row keeps its Modified
            ' state, so leaving the page will still prompt.
            If success = 0 Then
                lblCaptionText.Text = StringsE.TrnFailedAtServer()
                Return False

            End If
            If success = 0 Then
                lblCaptionText.Text = StringsE.TrnFailedAtServer()
                Return False
            End If
            drv.Item("LastUpdated") = Now
            ' Accepting changes sets the row to Unchanged, so HasUpdatedRow no longer asks about
            ' it.
            drv.Row.AcceptChanges()
            lblCaptionText.Text = Strings1.RecordUpdated(drv.Item("Code"))
            update = True
            Return True
        Catch Exc As Exception
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Me.Title), Exc, False)
            Return False
        End Try
    End Function
    Private Sub setTextPositionsPreview()
        ' With no selection SelectedIndex is -1, so the label reads "Row 0 of N"; selecting the
        ' first of 12 rows gives "Row 1 of 12".
        Dim i As Int32 = dg1.SelectedIndex
        lblPreviewRow.Text = "Row " & (i + 1).ToString & " of " & m_dtRecords.Rows.Count.ToString
        txtBalance.Text = Strings1.RecordsFound(m_dtRecords.Rows.Count)
        lblCaptionText.Text = txtBalance.Text
    End Sub
    Private Sub btnPreviousPreview_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Moves up only from index 1 or more, so the first row stays selected.
        If dg1.Items.Count > 0 AndAlso dg1.SelectedIndex >= 1 Then dg1.SelectedIndex -= 1
    End Sub
    Private Sub btnNextPreview_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Stops at the last row; from no selection (-1) it selects row 0.
        If dg1.Items.Count > 0 AndAlso dg1.SelectedIndex < dg1.Items.Count - 1 Then dg1.SelectedIndex += 1
    End Sub
    Private Sub dg1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        setTextPositionsPreview()
        e.Handled = True
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not UserPermissions.CurrencySettingsUpdate() Then Exit Sub
        Dim drv As DataRowView = CType(dg1.SelectedItem, DataRowView)
        If drv Is Nothing Then Exit Sub
        Dim nameID As String = drv.Item("Code")
        Dim Answer As String
        Answer = MessageBox.Show("Delete this record? " & nameID, "Delete Record", MessageBoxButton.OKCancel, MessageBoxImage.Question)
        ' MessageBoxResult.Cancel has the value 2, so choosing Cancel leaves the record untouched.
        If Answer = 2 Then
            e.Handled = True
            Exit Sub
        End If
        Dim RecordID As Int32 = dg1.SelectedValue
        ' The local row is removed only after the server confirms the delete.
        If Not deleteRecord(RecordID) Then Exit Sub
        drv.Delete()
        ' Delete marks the row Deleted and AcceptChanges then drops it from the table, so it
        ' leaves the grid and does not count as an unsaved change.
        drv.Row.AcceptChanges()
        lblCaptionText.Text = Strings1.RecordDeleted(nameID)
        update = True
    End Sub
    ''' <summary>
    ''' Returns False on a failed permission check, a server result of 0 or an exception, and the
    ''' caller then keeps the row.
    ''' </summary>
    Private Function deleteRecord(ByVal codeID As Int32) As Boolean
        Try
            If Not UserPermissions.CompanySettingsUpdate() Then Return False
            Dim success As Int32
            Dim ucs As gartara.ICompany = ChannelFactoryC.CreateChannel
            Try
                success = ucs.removeTypeAttribute(codeID, "oe_vcr_ty", My.Settings.UserID, m_UserS)
                CType(ucs, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(ucs, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try
            If success = 0 Then
                lblCaptionText.Text = StringsE.TrnFailedAtServer()
                Return False
            End If
            Return True
        Catch Exc As Exception
            ErrorLog.WriteMsg(StringsE.UnableToDelete(Me.Title), Exc, False)
            Return False
        End Try
    End Function
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' e.Source is cast to TextBlock, so these handlers are meant for text blocks styled as
        ' links.
        Dim sz As TextBlock = e.Source
        sz.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim sz As TextBlock = e.Source
        sz.TextDecorations = Nothing
    End Sub
    Private Sub btnAddCustomer_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim drv As DataRowView = CType(dg1.SelectedItem, DataRowView)
        If drv Is Nothing Then Exit Sub
        ' Opens the confirm dialog for the selected row, centred on the primary screen, with its
        ' ID, code, name and value; the dialog result is not acted on.
        Dim pic As New SalesVoucherConfirmDialog(dg1.SelectedValue, drv.Item("Code"), drv.Item("VoucherName"), drv.Item("Value"))
        pic.Top = (SystemParameters.PrimaryScreenHeight - pic.Height) / 2
        pic.Left = (SystemParameters.PrimaryScreenWidth - pic.Width) / 2
        Dim result As Nullable(Of Boolean) = pic.ShowDialog()
        If result = True Then
        End If
    End Sub

    Private Sub btnInsertNewRecord_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' An AccountID of 0 blocks inserts until a company has been chosen.
        If My.Settings.AccountID = 0 Then
            MessageBox.Show("Company must be defined", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        If txtNewCode.Text = "" Then
            MessageBox.Show("Enter value", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        For i As Int32 = 0 To m_dtRecords.Rows.Count - 1
            ' Because of Option Compare Text, "ab" matches an existing "AB" and is rejected as a
            ' duplicate.
            If txtNewCode.Text = Me.m_dtRecords.Rows(i).Item("Code") Then
                MessageBox.Show("Code already loaded", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
        Next

        Dim success As Int32
        Try
            Me.Cursor = Cursors.Wait
            Dim ucs As gartara.ICompany = ChannelFactoryC.CreateChannel
            Try
                success = ucs.attribInsert(My.Settings.UserID, m_UserS, "", "oe_vcr_ty", 0, txtNewCode.Text)
                CType(ucs, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(ucs, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try
            ' The cursor is reset on both the success path and the exception path, so a failed
            ' call does not leave the wait cursor showing.
            Me.Cursor = Cursors.Arrow
            If success = 0 Then
                lblCaptionText.Text = StringsE.TrnFailedAtServer()
                Exit Sub
            End If
            ' After a successful insert the whole table is reloaded from the service, which gives
            ' the new row its server-assigned values and replaces the grid contents.
            loadRecords()
        Catch Exc As Exception
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToAddRecord(Me.Title), Exc, False)
        End Try
    End Sub
    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Removes the handler added in Page_Loaded, so a page that is no longer shown does not
        ' prompt on later navigations.
        RemoveHandler m_navigationService.Navigating, _
           AddressOf NavigationService_Navigating
    End Sub
End Class
