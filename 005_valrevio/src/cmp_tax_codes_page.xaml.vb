' Shows the tax codes in a grid and lets users with the TaxSettingsUpdate permission insert,
' update and delete them through a WCF duplex service; it also offers print, Excel, clipboard and
' row-preview tools. Loading copies the cached tax-code table into dtTaxcode and binds its default
' view to the grid. Each change is sent with TaxCodeUpdate, and only a nonzero reply is applied
' locally with AcceptChanges, so the row stops counting as modified. A Navigating handler hooked
' on load asks before leaving while rows are still modified, and unloading removes that handler
' and clears the shared cache if anything was saved. Option Compare Text makes string equality
' here case-insensitive.
Option Compare Text
Imports System.ComponentModel
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports pelrirex.Strings1
Imports pelrirex.StringsE

Public Class TaxCodePage
    ''' <summary>
    ''' Working copy bound to the grid; it is replaced on every load, so its row states only reflect
    ''' edits made since the last load or accept.
    ''' </summary>
    Dim dtTaxcode As New DataTable
    ''' <summary>
    ''' Kept so that Unloaded can remove the same handler that Loaded attached.
    ''' </summary>
    Dim m_navigationService As NavigationService

    ''' <summary>
    ''' Set after any successful server change; on unload it causes the shared tax-code cache to be
    ''' cleared, so later readers fetch fresh data.
    ''' </summary>
    Dim isUpdated As Boolean = False
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        statBarSettings()
        loadpage()

        ' The handler is attached after the grid is loaded; from then on, every navigation away
        ' passes through the unsaved-changes check.
        m_navigationService = Me.NavigationService
        AddHandler m_navigationService.Navigating, AddressOf Me.NavigationService_Navigating
    End Sub

    Private Sub statBarSettings()
        isUpdated = False

    End Sub

    Private Sub mnuAdminHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()

        ' The help window is modeless and opens at the tax administration topic of the manual.
        Dim docBox As New ManualWindow(UserManual.TaxAdministrationIndex, Me.WindowTitle)
        docBox.WindowStartupLocation = WindowStartupLocation.CenterScreen
        docBox.Show()

    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        ' Both branches navigate, so the Navigating handler still prompts about unsaved edits.
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            NavigationService.GetNavigationService(Me).Navigate(New DashboardPage)
        End If
    End Sub
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs)
        ' Only an explicit Cancel in the prompt keeps the user on the page; no modified rows, or
        ' OK, lets navigation continue and the edits are dropped.
        If (HasUpdatedRow() = MessageBoxResult.Cancel) Then
            e.Cancel = True

        End If

    End Sub


    ''' <summary>
    ''' Stops at the first Modified row and returns the user's answer, so the prompt appears at most
    ''' once. Added or deleted rows are not checked. Example: rows A, B, C with only B edited and
    ''' not saved gives one prompt.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult
        If dtTaxcode.Rows.Count > 0 Then
            For i As Integer = 0 To dtTaxcode.Rows.Count - 1
                If dtTaxcode.Rows(i).RowState = DataRowState.Modified Then
                    Return MessageBox.Show(ChangesHaveNotBeenSavedl, Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
                End If
            Next
        End If
        Return MessageBoxResult.OK
    End Function

    ' Print button - Print the tax codes list
    Private Sub btnPrintDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        stdprint()
    End Sub
    Private Sub stdprint()
        Dim printing As New PrintGrids
        ' The whole table is printed, whatever the grid currently shows.
        printing.SourceTable = dtTaxcode
        printing.PrintDatatable(Me.Title, txtAccountID.Text, txtCaptionText.Text, "", False, True)
    End Sub

    ' Output to Excel - Output the tax codes list
    Private Sub btnExcelDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        stdexcel()
    End Sub
    Private Sub stdexcel()
        Dim exportexcel As New ExcelPrintData()
        ''calls the component which places data on an excel spreadsheet
        exportexcel.CopyToExcel(dtTaxcode, "")
    End Sub

    ' Copy all cells of the grid, with the column headers, to the clipboard
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' Extended mode is needed for SelectAllCells to select everything; the mode is left as
        ' Extended afterwards.
        TaxCodeGrid.SelectionMode = DataGridSelectionMode.Extended
        TaxCodeGrid.SelectAllCells()
        TaxCodeGrid.ClipboardCopyMode = DataGridClipboardCopyMode.IncludeHeader
        ApplicationCommands.Copy.Execute(DBNull.Value, TaxCodeGrid)
        TaxCodeGrid.UnselectAll()
    End Sub

    ' Preview Record - Display the selected row and the number of rows in the grid
    Private Sub setTextPositionsPreview()
        ' SelectedIndex is -1 with no selection, which displays "Row 0 of N". Example: index 3 in
        ' 10 items gives "Row 4 of 10".
        Dim rowcount As Integer = TaxCodeGrid.SelectedIndex
        lblPreviewRow.Text = "Row " & (rowcount + 1).ToString & " of " & TaxCodeGrid.Items.Count.ToString ' line numbering starts from 0
        txtCaptionText.Text = RecordsFound(dtTaxcode.Rows.Count)
        txtStock.Text = RecordsFound(dtTaxcode.Rows.Count)
    End Sub

    ' Preview Record - Previous Button
    Private Sub btnPreviousPreview_Click(sender As Object, e As RoutedEventArgs)
        If (TaxCodeGrid.Items.Count > 0) Then
            ' Stops at the first row, and nothing happens while nothing is selected.
            If TaxCodeGrid.SelectedIndex >= 1 Then TaxCodeGrid.SelectedIndex -= 1
        End If
    End Sub

    ' Preview Record - Next Button
    Private Sub btnNextPreview_Click(sender As Object, e As RoutedEventArgs)
        If (TaxCodeGrid.Items.Count > 0) Then
            ' With nothing selected (-1), this moves to the first row.
            If TaxCodeGrid.SelectedIndex < TaxCodeGrid.Items.Count - 1 Then TaxCodeGrid.SelectedIndex += 1
        End If
    End Sub

    ' Preview Record - Text boxes below the command menu
    Private Sub dg1_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        setTextPositionsPreview()
        ' Marked handled so the selection event does not bubble to enclosing selectors.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Guards against re-entry, because committing the row from inside CellEditEnding raises
    ''' CellEditEnding again.
    ''' </summary>
    Dim isManualEditCommit As Boolean
    Private Sub dg_CellEditEnding(ByVal sender As Object, e As System.Windows.Controls.DataGridCellEditEndingEventArgs)
        If Not isManualEditCommit Then
            isManualEditCommit = True
            Dim grid As DataGrid = DirectCast(sender, DataGrid)
            ' Committing the whole row pushes the cell value into the DataRow, which then becomes
            ' Modified and triggers the navigation prompt until it is saved.
            grid.CommitEdit(DataGridEditingUnit.Row, True)
            isManualEditCommit = False
        End If
    End Sub

    ' Delete Record
    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs)
        ' Acts only when a row is selected; users without permission are turned away silently.
        If Not TaxCodeGrid.SelectedIndex < 0 Then
            If UserPermissions.TaxSettingsUpdate = False Then
                Return
            End If

            Dim dr As DataRowView = TaxCodeGrid.SelectedItem
            Dim dodelete As String
            Dim name As String
            name = dr("TaxCode")
            dodelete = MessageBox.Show("Delete " & name & " ?", "Delete Record", MessageBoxButton.OKCancel, MessageBoxImage.Asterisk)
            If dodelete = MessageBoxResult.Cancel Then
                e.Handled = True
                Return
            End If
            Dim wcf As gartara.ICompany = Nothing
            Try
                ' Check for usage
                If dr("Usage") > 0 Then
                    MessageBox.Show("Delete usage records first", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If
                Me.Cursor = Cursors.Wait
                Dim Relationships As Integer
                Dim ChannelFactoryC As DuplexChannelFactory(Of gartara.ICompany) = globals1.ChannelFactoryC
                wcf = ChannelFactoryC.CreateChannel()
                ' A zero reply means the server did not delete, and the local row is left as it
                ' was.
                Relationships = wcf.TaxCodeUpdate(TaxCodeGrid.SelectedValue, "", 0.0, "", False, False, "delete", My.Settings.UserID, globals1.m_UserS)
                CType(wcf, ICommunicationObject).Close()
                Me.Cursor = Cursors.Arrow
                If Relationships = 0 Then
                    txtCaptionText.Text = TrnFailedAtServer()
                    Exit Sub
                End If
                ' Delete followed by AcceptChanges removes the row from the table entirely, so it
                ' is neither counted as modified nor shown again.
                dr.Delete()
                dr.Row.AcceptChanges()
                txtCaptionText.Text = RecordDeleted(name)
                isUpdated = True
            Catch ex As Exception
                Me.Cursor = Cursors.Arrow
                ' A failed channel is aborted rather than closed, since closing a faulted WCF
                ' channel throws.
                If wcf IsNot Nothing Then CType(wcf, ICommunicationObject).Abort()
                ErrorLog.WriteMsg(UnableToDelete(Me.Title), ex, False)
            End Try
        End If

    End Sub

    ' New tax code

    Private Sub btnNewRecord_Click(sender As Object, e As RoutedEventArgs)
        If UserPermissions.TaxSettingsUpdate = False Then
            Return
        End If

        ' The duplicate check runs first and is case-insensitive, so "gst" matches an existing
        ' "GST".
        For i As Integer = 0 To dtTaxcode.Rows.Count - 1
            If txtNewCode.Text = dtTaxcode.Rows(i)("TaxCode") Then
                MessageBox.Show("Tax Code exists", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
        Next
        ' The highlight is reset before validating; a yellow background with a tooltip marks the
        ' empty field.
        txtNewCode.Background = Brushes.White
        If txtNewCode.Text = "" Then
            txtNewCode.ToolTip = "Tax code must be specified"
            txtNewCode.Background = Brushes.Yellow
            Exit Sub
        End If
        txtNewCodeDescription.Background = Brushes.White
        If txtNewCodeDescription.Text = "" Then
            txtNewCodeDescription.ToolTip = "Tax description must be specified"
            txtNewCodeDescription.Background = Brushes.Yellow
            Exit Sub
        End If
        Dim newIDnumber As Integer
        Dim wcf As gartara.ICompany = Nothing
        Try
            Me.Cursor = Cursors.Wait
            Dim ChannelFactoryC As DuplexChannelFactory(Of gartara.ICompany) = globals1.ChannelFactoryC

            wcf = ChannelFactoryC.CreateChannel()
            ' Inserts with ID 0, rate 0, shipping taxed and not accumulated; the reply is the new
            ' ID, and 0 means failure.
            newIDnumber = wcf.TaxCodeUpdate(0, txtNewCode.Text, 0.0, txtNewCodeDescription.Text, True, False, "insert", My.Settings.UserID, globals1.m_UserS)
            CType(wcf, ICommunicationObject).Close()
            Me.Cursor = Cursors.Arrow
            If newIDnumber = 0 Then
                txtCaptionText.Text = TrnFailedAtServer()
                Exit Sub
            End If

            'add row to datatable rather than having to recall the datatable from the database server
            Dim NewRow As DataRow = dtTaxcode.NewRow
            NewRow("TaxCodeID") = newIDnumber
            NewRow("TaxCode") = txtNewCode.Text
            NewRow("TaxRate") = 0
            NewRow("Description") = txtNewCodeDescription.Text
            NewRow("TaxShipping") = True
            NewRow("Accum") = False
            NewRow("LastUpdated") = Now()
            NewRow("Usage") = 0
            ' Placing the row at index 0 puts the new code at the top of the table.
            dtTaxcode.Rows.InsertAt(NewRow, 0)
            ' AcceptChanges on the new row only, so other pending edits still trigger the
            ' unsaved-changes prompt.
            NewRow.AcceptChanges()
            isUpdated = True
            txtCaptionText.Text = RecordSaved(txtNewCode.Text)
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            If wcf IsNot Nothing Then CType(wcf, ICommunicationObject).Abort()
            ErrorLog.WriteMsg(UnableToAddRecord(Me.Title), ex, False)

        End Try
    End Sub

    ' Refresh - Reload the grid from the database
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Clearing the cache forces a fresh read; unsaved grid edits are discarded without a
        ' prompt because dtTaxcode is replaced.
        AttributeCache.clearTaxCodesCache()
        loadpage()
    End Sub

    Private Sub loadpage()
        loadTaxCode()
    End Sub
    Private Sub loadTaxCode()
        Try
            ' A copy keeps grid edits out of the shared cache until they are saved and the cache
            ' is cleared.
            dtTaxcode = AttributeCache.TaxCodes.Copy
            dtTaxcode.Columns("TaxCodeID").ColumnMapping = MappingType.Hidden
            TaxCodeGrid.ItemsSource = dtTaxcode.DefaultView

            setTextPositionsPreview()
        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Me.Title, "List"), ex, False)
        End Try
    End Sub

    Private Sub btnUpdateRecord_Click(sender As Object, e As RoutedEventArgs)
        UpdateTaxCode()
    End Sub
    ''' <summary>
    ''' Sends every editable field of the selected row, using the grid's SelectedValue as the key;
    ''' the permission check sits inside the Try, so only service or data failures reach the log.
    ''' </summary>
    Private Sub UpdateTaxCode()
        Dim wcf As gartara.ICompany = Nothing
        Try
            If UserPermissions.TaxSettingsUpdate = False Then
                Return
            End If
            Dim dr As DataRowView = TaxCodeGrid.SelectedItem
            Dim retVal As Integer
            Dim ChannelFactoryC As DuplexChannelFactory(Of gartara.ICompany) = globals1.ChannelFactoryC
            wcf = ChannelFactoryC.CreateChannel()
            retVal = wcf.TaxCodeUpdate(TaxCodeGrid.SelectedValue, dr("TaxCode"), dr("TaxRate"), dr("Description"), dr("TaxShipping"), dr("Accum"), "update", My.Settings.UserID, globals1.m_UserS)
            CType(wcf, ICommunicationObject).Close()

            ' On a zero reply the row stays Modified, so the navigation prompt still warns about
            ' it.
            If retVal = 0 Then
                txtCaptionText.Text = TrnFailedAtServer()
                Exit Sub
            End If
            ' The timestamp is set locally before AcceptChanges, so the row returns to Unchanged
            ' carrying the new time.
            dr("LastUpdated") = Now
            dr.Row.AcceptChanges()
            isUpdated = True
            txtCaptionText.Text = RecordUpdated(dr("TaxCode"))
        Catch ex As Exception
            If wcf IsNot Nothing Then CType(wcf, ICommunicationObject).Abort()
            ErrorLog.WriteMsg(UnableToUpdateRecord(Me.Title), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Checkbox clicks save right away; this handler checks permission here, and UpdateTaxCode
    ''' checks it again.
    ''' </summary>
    Private Sub chkBoxTaxShipping_UpdateClick(sender As Object, e As RoutedEventArgs)
        If UserPermissions.TaxSettingsUpdate = False Then
            Return
        End If
        UpdateTaxCode()
    End Sub
    Private Sub chkBoxAccum_UpdateClick(sender As Object, e As RoutedEventArgs)
        ' No permission check here; UpdateTaxCode performs its own check.
        UpdateTaxCode()
    End Sub

    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        ' Detaching the handler stops the prompt from firing for navigations that happen after
        ' this page has gone.
        RemoveHandler m_navigationService.Navigating, AddressOf Me.NavigationService_Navigating
        If isUpdated Then AttributeCache.clearTaxCodesCache()
    End Sub

End Class
