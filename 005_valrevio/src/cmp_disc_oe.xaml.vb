' A WPF page that loads discount records from a remote service into a grid and lets the user add,
' edit, delete, print, export and copy them. loadRecords replaces the shared m_dtRecords table
' through a fresh service channel, fills a Status text column from StatusID and binds the grid to
' it. Every write goes through discountUpdateDB with an "insert", "update" or "delete" action, and
' a success sets the update flag that Page_UnLoaded reads to decide whether to clear the attribute
' cache. Option Compare Text makes every string "=" here case-insensitive, which affects the
' duplicate-code and StatusID checks.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports valrevio.gartara
Imports valrevio.gartara.serviceDataContracts

Partial Public Class DiscountPage
    Inherits Page

    ''' <summary>
    ''' Starts as an empty table so row counts work before the first load; loadRecords replaces it
    ''' rather than filling it.
    ''' </summary>
    Dim m_dtRecords As DataTable = New DataTable
    ''' <summary>
    ''' Set only after a server write succeeds; Page_UnLoaded clears the attribute cache when it is
    ''' True.
    ''' </summary>
    Dim update As Boolean = False
    ''' <summary>
    ''' Kept so Page_UnLoaded can detach the same Navigating handler that Page_Loaded attached.
    ''' </summary>
    Dim m_navigationService As NavigationService
    Dim lf As Integer = 0

    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' This runs before loadRecords, so it shows the count of the old table (zero on first
            ' load); loadRecords then refreshes the texts through setTextPositionsPreview.
            statBarSettings()                                                  'Set Status Panel Values
            loadRecords()
            lf = 1
        Catch ex As Exception
            Call ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Me.Title), ex, False)
        End Try

        ' The handler is attached outside the Try, so the unsaved-change prompt is active even
        ' when loading fails.
        Me.m_navigationService = Me.NavigationService
        AddHandler Me.m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs)
        ' Navigation away is cancelled only when the user picks Cancel on the unsaved-changes
        ' prompt.
        If Me.HasUpdatedRow = MessageBoxResult.Cancel Then
            e.Cancel = True
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim vb As New DashboardPage
            NavigationService.GetNavigationService(Me).Navigate(vb)
        End If
    End Sub

    ''' <summary>
    ''' Only rows edited in the grid and not yet sent count as Modified, because loadRecords and
    ''' UpdateRecord call AcceptChanges. The prompt is shown once, at the first modified row, and OK
    ''' is returned when there are none.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult
        Dim rows As Integer = 0

        For rows = 0 To m_dtRecords.Rows.Count - 1
            If m_dtRecords.Rows(rows).RowState = DataRowState.Modified Then
                Return MessageBox.Show(pelrirex.Strings1.ChangesHaveNotBeenSavedl(), Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            End If
        Next

        Return MessageBoxResult.OK
    End Function

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        ' The manual opens as a separate non-modal window, centred on screen.
        Dim findHelp As ManualWindow = New ManualWindow(UserManual.CompanyIndex, Me.WindowTitle)
        findHelp.WindowStartupLocation = WindowStartupLocation.CenterScreen
        findHelp.Show()
    End Sub

    Private Sub statBarSettings()
        Me.txtBalance.Text = pelrirex.Strings1.RecordsFound(m_dtRecords.Rows.Count)       ' display number of records loaded
        Me.txtBalance.ToolTip = "summary"
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The new table replaces the old one without the unsaved-changes prompt, so grid edits not
        ' yet sent are dropped.
        statBarSettings()
        loadRecords()
    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Call stdprint()
    End Sub

    Private Sub stdprint()
        Dim dtPrint As New DataTable
        ' The table is copied before printing, so the print helper never works on the table bound
        ' to the grid.
        dtPrint = m_dtRecords.Copy
        Dim gridPrint As PrintGrids = New PrintGrids
        gridPrint.SourceTable = dtPrint.Copy
        gridPrint.PrintDatatable(Me.Title, txtAccountName.Text, pelrirex.Strings1.RecordsFound(m_dtRecords.Rows.Count), "", True, True)
    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        stdexcel()
    End Sub

    Private Sub stdexcel()
        Dim dtExcel As DataTable
        Dim excelCopy As ExcelPrintData = New ExcelPrintData()

        dtExcel = New DataTable
        dtExcel = m_dtRecords.Copy()
        excelCopy.CopyToExcel(dtExcel, "")
    End Sub

    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim dtPrint As New DataTable
        dtPrint = m_dtRecords.Copy
        ' The True argument keeps the text on the clipboard after the application exits.
        Clipboard.SetDataObject((Strings2.TableToString(dtPrint, True)), True)
    End Sub

    Private Sub DataSourcecmbStatus()                                  'List of Items to bind to a DropDowns
        Dim table As New DataTable
        table.Columns.Add("Status", GetType(String))
        table.Columns.Add("StatusID", GetType(Integer))
        table.Rows.Add("Active", 22)
        table.Rows.Add("InActive", 23)
        table.AcceptChanges()
    End Sub

    Private Sub loadRecords()
        Try
            Dim con As New gartara.serviceDataContracts.glData
            ' Both dates of the request are set to the current time.
            con.fromDate = Now
            con.tillDate = Now
            Dim cf = valrevio.globals3.ChannelFactoryS.CreateChannel
            Try
                m_dtRecords = cf.DiscountIndex(con, 1, My.Settings.UserID, valrevio.globals1.m_UserS)
                ' Each load uses its own channel. It is closed on success, aborted on failure, and
                ' the exception is rethrown to the outer Catch, which logs it.
                CType(cf, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(cf, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try

            ' RecordID and StatusID must exist in the returned table; if either is missing this
            ' throws and the load ends in the log.
            m_dtRecords.Columns("RecordID").ColumnMapping = MappingType.Hidden
            m_dtRecords.Columns("StatusID").ColumnMapping = MappingType.Hidden
            If m_dtRecords.Columns.Contains("Status") = False Then
                ' SetOrdinal(4) needs at least four other columns, or it throws.
                m_dtRecords.Columns.Add("Status", GetType(String)).SetOrdinal(4)
            End If
            Dim row As Integer = 0
            For row = 0 To m_dtRecords.Rows.Count - 1
                ' StatusID is compared with the strings "22" and "23". Any other value leaves
                ' Status as it was, which is DBNull when the column was just added.
                If m_dtRecords.Rows(row)("StatusID") = "22" Then
                    m_dtRecords.Rows(row)("Status") = "Active"
                ElseIf m_dtRecords.Rows(row)("StatusID") = "23" Then
                    m_dtRecords.Rows(row)("Status") = "InActive"
                End If
            Next

            ' Accepting here keeps the Status writes from counting as unsaved edits in
            ' HasUpdatedRow.
            m_dtRecords.AcceptChanges()
            ' The grid is bound to the table's view, so cell edits change the rows of m_dtRecords
            ' directly.
            Me.dg1.ItemsSource = m_dtRecords.DefaultView
            setTextPositionsPreview()                                                            ' Set misc positions for for preview data
        Catch ex As Exception
            Call ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub

    Private Sub btnUpdateRecord_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim row As DataRowView = dg1.SelectedItem
        ' With nothing selected, row is Nothing; reading its fields throws inside UpdateRecord,
        ' where the exception is logged.
        UpdateRecord(dg1.SelectedValue, row)
    End Sub

    Private Function UpdateRecord(ByVal RecordID As Integer, ByVal drv As DataRowView) As Boolean
        Try
            Dim status As Integer
            ' The row's current grid values are sent. A returned status of 0 is treated as a
            ' server-side failure.
            status = discountUpdateDB(RecordID, drv("Code"), drv("Description"), drv("StatusID"), drv("Percentage"), "update")
            If status = 0 Then
                lblCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer
                Return False
            End If
            drv("LastUpdated") = Now
            ' Accepting the row means HasUpdatedRow no longer prompts for it.
            drv.Row.AcceptChanges()
            lblCaptionText.Text = pelrirex.Strings1.RecordUpdated(drv("Code"))
            update = True
            Return True
        Catch ex As Exception
            Call ErrorLog.WriteMsg(pelrirex.StringsE.UnableToUpdateRecord(Me.Title), ex, False)
            Return False
        End Try
    End Function

    Private Sub setTextPositionsPreview()
        Dim index As Integer = dg1.SelectedIndex
        ' With no selection SelectedIndex is -1, giving "Row 0 of N". With the third of five rows
        ' selected it shows "Row 3 of 5".
        lblPreviewRow.Text = "Row " & (index + 1).ToString() & " of " & m_dtRecords.Rows.Count.ToString()
        txtBalance.Text = pelrirex.Strings1.RecordsFound(m_dtRecords.Rows.Count)       ' display number of records loaded
        ' This overwrites any message left in the caption, such as an update or delete notice.
        lblCaptionText.Text = txtBalance.Text
    End Sub

    Private Sub btnPreviousPreview_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If dg1.Items.Count > 0 Then
            ' Stops at the first row. Each index change fires dg1_SelectionChanged, which updates
            ' the row label.
            If dg1.SelectedIndex >= 1 Then
                dg1.SelectedIndex -= 1
            End If
        End If
    End Sub

    Private Sub btnNextPreview_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If dg1.Items.Count > 0 Then
            ' Stops at the last row, index Items.Count - 1.
            If dg1.SelectedIndex < dg1.Items.Count - 1 Then
                dg1.SelectedIndex += 1
            End If
        End If
    End Sub

    Private Sub dg1_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        setTextPositionsPreview()
        ' Marking the event handled stops the bubbling SelectionChanged from reaching parent
        ' elements.
        e.Handled = True
    End Sub

    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Deleting needs this permission and also the one checked in deleteRecord.
        If Not UserPermissions.CurrencySettingsUpdate Then Exit Sub

        Dim row As DataRowView = dg1.SelectedItem
        If row Is Nothing Then Exit Sub
        Dim msg As String = row.Item("Code")
        Dim rv As String = MessageBox.Show("Delete this record? " & msg, "Delete Record", MessageBoxButton.OKCancel, MessageBoxImage.Question)
        ' Any answer other than Cancel goes on to the delete.
        If rv = MessageBoxResult.Cancel Then
            e.Handled = True
            Exit Sub
        End If

        Dim RowId As Integer = dg1.SelectedValue
        If deleteRecord(RowId) = False Then
            Exit Sub
        End If

        ' The row is removed locally only after the server confirms. AcceptChanges then drops it
        ' from the table instead of leaving it in the Deleted state.
        row.Delete()
        row.Row.AcceptChanges()
        lblCaptionText.Text = pelrirex.Strings1.RecordDeleted(msg)
        update = True
    End Sub

    Private Function deleteRecord(ByVal codeID As Integer) As Boolean
        Try
            ' Exiting here returns False, the Boolean default, so btnDelete_Click stops without a
            ' message.
            If Not UserPermissions.CompanySettingsUpdate Then Exit Function

            Dim status As Integer
            ' Only the id and the "delete" action carry data; the other arguments are blank or
            ' zero.
            status = discountUpdateDB(codeID, "", "", 0, 0, "delete")
            If status = 0 Then
                lblCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer()
                Return False
            End If
            update = True
            Return True
        Catch ex As Exception
            Call ErrorLog.WriteMsg(pelrirex.StringsE.UnableToDelete(Me.Title), ex, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends one DiscountUpdate on its own channel, closed after the call or aborted on failure.
    ''' </summary>
    Private Function discountUpdateDB(ByVal RecordID As Integer, ByVal Code As String, ByVal Description As String, ByVal StatusID As Integer, ByVal Percentage As Decimal, ByVal updateAction As String) As Integer
        Dim cf = valrevio.globals3.ChannelFactoryS.CreateChannel
        Try
            ' Assigning to the function name sets the returned status; callers treat 0 as failure.
            discountUpdateDB = cf.DiscountUpdate(RecordID, Code, Description, StatusID, Percentage, updateAction, My.Settings.UserID, valrevio.globals1.m_UserS)
            CType(cf, System.ServiceModel.Channels.IChannel).Close()
        Catch
            CType(cf, System.ServiceModel.Channels.IChannel).Abort()
            Throw
        End Try
    End Function

    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' The sender's source is converted to TextBlock, so these handlers only work on TextBlock
        ' elements.
        Dim txt As TextBlock = e.Source
        txt.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim txt As TextBlock = e.Source
        txt.TextDecorations = Nothing
    End Sub

    Private Sub btnInsertNewRecord_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Inserting requires a non-zero account id in the settings.
        If My.Settings.AccountID = 0 Then
            MessageBox.Show("Company must be defined", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        If txtNewCode.Text = "" Then
            MessageBox.Show("Enter value", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Dim rows As Integer
        For rows = 0 To m_dtRecords.Rows.Count - 1
            ' Under Option Compare Text this match is case-insensitive, so "abc" is rejected when
            ' "ABC" is already loaded.
            If txtNewCode.Text = m_dtRecords.Rows(rows)("Code") Then
                MessageBox.Show("Code already loaded", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub                                                   ' record already loaded
            End If
        Next

        Try
            Me.Cursor = Cursors.Wait
            ' Id 0 and blank fields are sent with "insert". On success the whole table is
            ' reloaded, so the new row comes back with its server data.
            Dim status As Integer = discountUpdateDB(0, txtNewCode.Text, "", 0, 0, "insert")
            Me.Cursor = Cursors.Arrow
            If status = 0 Then                                        ' error
                lblCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer
            Else
                loadRecords()
                update = True
            End If

        Catch ex As Exception
            ' The wait cursor is reset here as well, so it does not stay on after a failed call.
            Me.Cursor = Cursors.Arrow
            Call ErrorLog.WriteMsg(pelrirex.StringsE.UnableToAddRecord(Me.Title), ex, False)
        End Try

    End Sub

    Private Sub hyDocumentsRptDeliveriesLocations_Click(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' KeepAlive keeps this page instance in the journal, so going back returns to it with its
        ' state.
        KeepAlive = True
        Dim txt As TextBlock = e.Source
        NavigationService.GetNavigationService(Me).Navigate(New DeliveriesReportPage(0))
        ' The link is recoloured after navigation starts to show it has been followed.
        txt.Foreground = Brushes.DarkRed
    End Sub

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Detaching stops this page from answering Navigating events after it is unloaded.
        RemoveHandler Me.m_navigationService.Navigating, AddressOf NavigationService_Navigating
        If update Then
            AttributeCache.clearOeAttributesCache()
        End If
    End Sub

End Class
