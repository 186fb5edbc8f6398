' Lets a user view and edit the account number for each transaction-type default row from the
' accounts service, showing only rows flagged CanDelete. loadPaymentMethods copies the service
' dataset's second table, filters it into m_dtRecords, and binds it to the grid. The print, Excel
' and clipboard actions also read m_dtRecords. Each committed edit, and the delete button, sends
' the selected row's CodeID and AccountNo through adminGLAttributeUpdate, which opens its own
' service channel per call. A successful write sets the update flag, so the cached defaults are
' flushed when the page unloads.
Option Compare Text
Imports pelrirex
Imports System.Data.SqlClient
Imports gartara
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation

Partial Public Class AccountCoferDefaultsPage
    Inherits Page

    ''' <summary>
    ''' Guards dg1_CellEditEnding against re-entry, because calling CommitEdit inside that handler
    ''' raises CellEditEnding again.
    ''' </summary>
    Dim isManualEditCommit As Boolean
    ''' <summary>
    ''' Replaced with a freshly filtered table on every load, so Refresh discards any edits not yet
    ''' sent.
    ''' </summary>
    Dim m_dtRecords As New DataTable
    ''' <summary>
    ''' Set after any successful server write and read on unload to decide whether the attribute
    ''' cache must be flushed.
    ''' </summary>
    Dim update As Boolean = False
    Private Sub Page_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try

            statBarSettings()
            loadPaymentMethods()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub
    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Only rows still in the Modified state count. Rows accepted after a successful server
        ' update are back to Unchanged, so only edits that failed or were never sent trigger the
        ' prompt.
        If HasUpdatedRow() Then
            Dim result As String = MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl(), Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            If result = 2 Then Exit Sub 'Cancel requested
        End If
        ' With no back history, falls back to the dashboard instead.
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim oNextPage As New DashboardPage
            Dim o As NavigationService = NavigationService.GetNavigationService(Me)
            o.Navigate(oNextPage)
        End If
    End Sub


    ''' <summary>
    ''' Scans linearly and stops at the first modified row; an empty table returns False.
    ''' </summary>
    Private Function HasUpdatedRow() As Boolean
        Dim i As Integer = 0
        For i = 0 To m_dtRecords.Rows.Count - 1 Step 1
            If m_dtRecords.Rows(i).RowState = DataRowState.Modified Then Return True
        Next
        Return False
    End Function

    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim help As ManualWindow = New ManualWindow(UserManual.BankIndex, WindowTitle)
        help.WindowStartupLocation = WindowStartupLocation.CenterScreen
        help.Show()
    End Sub
    Private Sub statBarSettings()
    End Sub
    Private Sub btnPrintDatatable_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Printing is not attempted when the machine reports zero printers.
        If System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count <= 0 Then
            MsgBox("No installed printers found", , Title)
        Else
            stdprint()
        End If
    End Sub
    Private Sub stdprint()
        Dim prt As New PrintGrids
        ' The printer gets a copy, so the print job does not work on the table bound to the grid.
        prt.SourceTable = m_dtRecords.Copy()
        prt.PrintDatatable(Title, txtTitle1.Text, txtBalance.Text, "", False, True)
    End Sub

    Private Sub btnExcelDatatable_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        stdexcel()
    End Sub
    Private Sub stdexcel()
        Dim xcel As New ExcelPrintData
        xcel.CopyToExcel(m_dtRecords, "")
    End Sub


    Private Sub btnCopyToClipBoard_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Extended selection is needed for SelectAllCells, and IncludeHeader puts column names in
        ' the copied text. The selection is cleared afterwards so the grid is not left with every
        ' cell selected.
        RecordsGrid.SelectionMode = DataGridSelectionMode.Extended
        RecordsGrid.SelectAllCells()
        RecordsGrid.ClipboardCopyMode = DataGridClipboardCopyMode.IncludeHeader
        ApplicationCommands.Copy.Execute(DBNull.Value, RecordsGrid)
        RecordsGrid.UnselectAll()
    End Sub

    Private Sub btnRefresh_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        KeepAlive = False
        loadPaymentMethods()
    End Sub
    Private Sub loadPaymentMethods()
        Try
            Dim dt As New DataTable
            ' Each call uses a new channel, closed on success. On a fault it is aborted and the
            ' exception is rethrown to the outer Catch, which logs it.
            Dim aCCOUNTS_lib As IAccounts = ChannelFactoryA.CreateChannel()
            Try
                dt = aCCOUNTS_lib.AdminAttributesLoad(My.Settings.UserID, m_UserS).Tables(1).Copy
                CType(aCCOUNTS_lib, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(aCCOUNTS_lib, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try
            'hide the codeID column in the grid 
            dt.Columns("CodeID").ColumnMapping = MappingType.Hidden
            dt.Columns("CanDelete").ColumnMapping = MappingType.Hidden

            'add the editable data into the yes/no , prepayment types only , as the trnsactions are used for PREPAYMENTS
            m_dtRecords.Clear()
            ' Clone copies only the schema, and ImportRow then copies each qualifying row with its
            ' values. For example, if five rows arrive and two have CanDelete True, the grid shows
            ' two.
            m_dtRecords = dt.Clone
            Dim dr As DataRow
            For Each dr In dt.Rows
                If dr("CanDelete") = True Then m_dtRecords.ImportRow(dr)
            Next
            ' CodeID becomes the grid's SelectedValue, which adminGLAttributeUpdate sends as the
            ' row key.
            RecordsGrid.SelectedValuePath = "CodeID"
            RecordsGrid.ItemsSource = m_dtRecords.DefaultView
            setTextPositionsPreview()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub
    Private Sub dg1_CellEditEnding(sender As Object, e As System.Windows.Controls.DataGridCellEditEndingEventArgs)
        If Not isManualEditCommit Then 'Necessary to avoid breaking then Script to call commitEdit()  
            isManualEditCommit = True
            Dim grid As DataGrid = DirectCast(sender, DataGrid)
            ' Committing the whole row puts the edited value into the DataRowView before the
            ' update reads AccountNo. The flag turns the nested CellEditEnding raised here into a
            ' no-op.
            grid.CommitEdit(DataGridEditingUnit.Row, True)
            isManualEditCommit = False
            'here we process the edited data 
            adminGLAttributeUpdate("gl_trn_types_defaults", "update")
        End If
    End Sub
    Private Sub btnDelete_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim rv As DataRowView = TryCast(RecordsGrid.SelectedItem, DataRowView)
        adminGLAttributeUpdate("gl_trn_types_defaults", "delete")
        ' Reloads so the grid reflects the server state after the delete.
        loadPaymentMethods()
    End Sub
    Private Function adminGLAttributeUpdate(tablename As String, updateAction As String) As Boolean
        Try
            ' Without permission it returns False without showing a message or calling the
            ' service.
            If Not UserPermissions.CompanySettingsUpdate() Then
                Return False
            End If
            Me.Cursor = Cursors.Wait
            ' A selected DataRowView is expected here. With nothing selected, reading its item
            ' throws, and the Catch below restores the cursor and logs the error.
            Dim oRow As DataRowView = RecordsGrid.SelectedItem
            Dim accno As Integer = 1
            accno = oRow.Item("AccountNo")
            ' A delete is sent as an update to account number 0; the service deletes only from
            ' gl_trn_types, never from gl_trn_types_defaults.
            If updateAction = "delete" Then
                accno = 0
                updateAction = "update"
            End If
            Dim retVal As Integer

            Dim aCCOUNTS_lib As IAccounts = ChannelFactoryA.CreateChannel()
            Try
                ' Only the key, table name, account number and action carry data; the other
                ' arguments are sent as empty strings or zero. A return of 0 is treated as
                ' failure.
                retVal = aCCOUNTS_lib.AdminAttributesUpdate(RecordsGrid.SelectedValue, tablename, "", accno, 0, "", updateAction, My.Settings.UserID, m_UserS)
                CType(aCCOUNTS_lib, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(aCCOUNTS_lib, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try

            Me.Cursor = Cursors.Arrow
            ' On failure the row stays Modified, so leaving through OK still prompts about unsaved
            ' changes.
            If retVal = 0 Then
                lblCaptionText.Text = StringsE.TrnFailedAtServer
                Return False
            End If
            update = True
            ' AcceptChanges marks the row Unchanged so that HasUpdatedRow no longer reports it.
            oRow.Row.AcceptChanges()
            lblCaptionText.Text = Strings1.RecordUpdated
            Return True
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            Dim msg As String = Title & ", Error - unable to update "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try
    End Function

    Private Sub setTextPositionsPreview()
        ' Shows the count of rows after filtering and mirrors it into the caption.
        txtBalance.Text = Strings1.RecordsFound(m_dtRecords.Rows.Count)
        lblCaptionText.Text = txtBalance.Text
    End Sub

    Private Sub btnPreviousPreview_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If RecordsGrid.Items.Count > 0 Then
            ' Stops at the first row. With no selection (index -1), the check fails and nothing
            ' changes.
            If RecordsGrid.SelectedIndex >= 1 Then RecordsGrid.SelectedIndex -= 1
        End If
    End Sub

    Private Sub btnNextPreview_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If RecordsGrid.Items.Count > 0 Then
            ' From no selection (index -1), Next selects the first row. At the last row the
            ' selection stays where it is.
            If RecordsGrid.SelectedIndex < RecordsGrid.Items.Count - 1 Then RecordsGrid.SelectedIndex += 1
        End If
    End Sub

    Private Sub dg1_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Marks the event handled so it does not bubble up to parent handlers.
        e.Handled = True
    End Sub
    Private Sub Page_UnLoaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The cache is flushed only if at least one server write succeeded while this page was in
        ' use.
        If update Then AttributeCache.flushBankPrepaymentDefaults()
    End Sub

End Class
