' Lists colour hex codes in a grid and lets the user add, edit, delete, print, export and copy
' them, with each change sent to a service through clrUpdate. Data flows from the attribute cache
' into m_dtRecords, which is bound to CodesGrid. Each edit, delete or insert calls the service and
' then accepts the row locally, so only unsent edits stay Modified. The Navigating handler uses
' that row state to warn about unsaved changes. When the page unloads, the update flag decides
' whether the "Attributes" cache is flushed. Option Compare Text makes the string comparisons in
' this file case-insensitive.
Option Compare Text
Imports Neodynamic.WinControls.BarcodeProfessional
Imports ProDeclares
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Xps
Imports System.Printing
Imports gartara
Imports pelrirex
Imports mireto
Partial Public Class ColourCodePage
    ''' <summary>
    ''' Backing table for the grid, replaced on each load. Print, Excel and clipboard use copies of
    ''' it, and HasUpdatedRow checks the RowState of its rows.
    ''' </summary>
    Dim m_dtRecords As New DataTable
    ''' <summary>
    ''' Set after any successful insert, update or delete, so Page_UnLoaded flushes the "Attributes"
    ''' cache only when data changed.
    ''' </summary>
    Dim update As Boolean = False
    ''' <summary>
    ''' Kept so Page_UnLoaded removes the handler from the same service instance it was added to.
    ''' </summary>
    Private m_navigationService As System.Windows.Navigation.NavigationService

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)


        Try
            statBarSettings()
            loadAttributesClr()


        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try

        ' Runs outside the Try, so the unsaved-changes guard is registered even if loading fails.
        m_navigationService = Me.NavigationService
        AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)

        If HasUpdatedRow() = System.Windows.MessageBoxResult.Cancel Then
            e.Cancel = True
        End If
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim nvm As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
            Dim cmpb As New DashboardPage
            nvm.Navigate(cmpb)
        End If

    End Sub
    ''' <summary>
    ''' Prompts at the first row still marked Modified and returns the user's answer. If no row is
    ''' Modified it returns OK without prompting. Rows accepted after a server call are Unchanged,
    ''' so they never trigger the prompt.
    ''' </summary>
    Private Function HasUpdatedRow() As System.Windows.MessageBoxResult
        Dim count As Integer = 0
        For count = 0 To m_dtRecords.Rows.Count - 1
            If m_dtRecords.Rows(count).RowState = DataRowState.Modified Then
                Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl, Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            End If
        Next
        Return MessageBoxResult.OK
    End Function
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()

    End Sub
    Private Sub getHelpFile()
        Dim ufrmHelp As New ManualWindow(UserManual.CompanyIndex, WindowTitle)
        ufrmHelp.WindowStartupLocation = WindowStartupLocation.CenterScreen
        ufrmHelp.Show()
    End Sub
    Private Sub statBarSettings()
        txtAccountName.Text = "Inventory Item Colour Codes"
        txtAccountName.ToolTip = "Inventory Item Colour Codes"
        ' On first load this still counts the empty initial table; loadAttributesClr then
        ' refreshes the count through setTextPositionsPreview.
        txtBalance.Text = Strings1.RecordsFound(m_dtRecords.Rows.Count)
        txtBalance.ToolTip = "details"
    End Sub
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        statBarSettings()
        loadAttributesClr()
    End Sub
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdprint()
    End Sub
    Private Sub stdprint()
        Dim p As New PrintGrids

        ' Works on a copy so hiding CodeID does not change the column mapping of the table bound
        ' to the grid.
        p.SourceTable = m_dtRecords.Copy
        p.SourceTable.Columns("CodeID").ColumnMapping = MappingType.Hidden
        p.PrintDatatable(Title, txtAccountName.Text, txtBalance.Text, "", False, True)
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdexcel()
    End Sub
    Private Sub stdexcel()
        Dim eop As New ExcelPrintData
        Dim exportDt As New DataTable


        exportDt = m_dtRecords.Copy

        exportDt.Columns("CodeID").ColumnMapping = MappingType.Hidden

        eop.CopyToExcel(exportDt, "")
    End Sub
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Dim exportDt As New DataTable


        exportDt = m_dtRecords.Copy

        exportDt.Columns("CodeID").ColumnMapping = MappingType.Hidden

        ' Passing True keeps the data on the clipboard after the application exits.
        Clipboard.SetDataObject(exportDt, True)
    End Sub
    Private Sub loadAttributesClr()
        Try
            m_dtRecords = AttributeCache.getItemAttributesEditableDB(True).Tables(4)

            ' Makes SelectedValue return the row's CodeID, which the service calls and the report
            ' page use.
            CodesGrid.SelectedValuePath = "CodeID"
            CodesGrid.ItemsSource = m_dtRecords.DefaultView
            setTextPositionsPreview()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Codes"), ex, False)
        End Try
    End Sub
    Private Function UpdateClr(ByVal updateAction As String) As Boolean
        Try
            ' The selected row supplies the user's edited Code and CodeName values to the service.
            Dim drv As DataRowView = CodesGrid.SelectedItem
            ' Returns False with no service call if the permission check fails.
            If Not UserPermissions.CurrencySettingsUpdate() Then Return False

            Dim cso As ICompany = ChannelFactoryC.CreateChannel
            Dim iuop As Integer

            Try
                ' The channel is closed on success. On failure it is aborted and the exception is
                ' rethrown to the outer Catch, which logs it and returns False.
                iuop = cso.clrUpdate(CodesGrid.SelectedValue, drv("Code"), drv("CodeName"),
                                   updateAction,
                                   My.Settings.UserID, m_UserS)
                CType(cso, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(cso, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try

            ' A zero result means the server rejected the change. The row stays Modified, so
            ' leaving the page still prompts.
            If iuop = 0 Then
                lblCaptionText.Text = StringsE.TrnFailedAtServer
                Return False
            End If

            lblCaptionText.Text = Strings1.RecordUpdated(drv("Code"))


            update = True

            drv("LastUpdated") = Now
            ' Accepting the row clears its Modified state, so HasUpdatedRow no longer treats it as
            ' unsaved.
            drv.Row.AcceptChanges()
            Return True

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
            Return False
        End Try
    End Function
    Private Sub setTextPositionsPreview()

        ' SelectedIndex is -1 when nothing is selected, which shows "Row 0 of N".
        Dim row As Integer = CodesGrid.SelectedIndex

        lblPreviewRow.Text = "Row " & (row + 1).ToString & " of " & CodesGrid.Items.Count.ToString

        txtBalance.Text = Strings1.RecordsFound(m_dtRecords.Rows.Count)
        lblCaptionText.Text = txtBalance.Text

    End Sub
    Private Sub btnPreviousPreview_Click(sender As Object, e As RoutedEventArgs)
        If CodesGrid.Items.Count > 0 Then
            ' Stops at the first row; with no selection (-1) nothing moves.
            If CodesGrid.SelectedIndex >= 1 Then
                CodesGrid.SelectedIndex -= 1
            End If
        End If
    End Sub

    Private Sub btnNextPreview_Click(sender As Object, e As RoutedEventArgs)

        If CodesGrid.Items.Count > 0 Then
            ' Stops at the last row. With no selection (-1) and 3 items, -1 < 2 holds, so
            ' selection moves to index 0.
            If CodesGrid.SelectedIndex < CodesGrid.Items.Count - 1 Then
                CodesGrid.SelectedIndex += 1
            End If
        End If

    End Sub
    Private Sub CodesGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        setTextPositionsPreview()
        ' Marks the event handled so the selection change does not bubble to parent elements.
        e.Handled = True
    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        ' Assumes the handler is attached to a TextBlock, since e.Source is cast directly.
        Dim myHyperlink As TextBlock = CType(e.Source, TextBlock)
        myHyperlink.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim myHyperlink As TextBlock = CType(e.Source, TextBlock)
        myHyperlink.TextDecorations = Nothing
    End Sub

    Private Sub MouseUp_HyperLinkList(sender As Object, e As MouseButtonEventArgs)
        Dim myHyperlink As TextBlock = CType(e.Source, TextBlock)
        Dim drv As DataRowView = CodesGrid.SelectedItem


        ' Keeps this page instance in the journal, so going back from the report returns to the
        ' same grid state.
        KeepAlive = True
        Dim nvm As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)

        ' The report title joins Code and CodeName with three spaces; SelectedValue passes the
        ' CodeID.
        Dim testp As New RptNoDatesPage(ReportEnums.RptNoDates.pgInventoryUsageColours, drv("Code") + "   " + drv("CodeName"), CodesGrid.SelectedValue)
        myHyperlink.Foreground = Brushes.DarkRed
        nvm.Navigate(testp)
    End Sub

    Private Sub btnUpdateRecord_Click(sender As Object, e As RoutedEventArgs)
        UpdateClr("update")
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs)
        If CodesGrid.SelectedIndex >= 0 Then
            ' Commits any pending cell edit before the row values are read.
            CodesGrid.CommitEdit()
            Dim drv As DataRowView = CodesGrid.SelectedItem

            Dim Account As String = drv("Code")

            Dim strResult As String = MessageBox.Show("Delete this record? " & Account, "Delete Record",
                                           MessageBoxButton.OKCancel, MessageBoxImage.Question)
            If strResult = MessageBoxResult.Cancel Then
                e.Handled = True
                Exit Sub
            End If
            ' Codes that still have usage records cannot be deleted, and the check runs only after
            ' the user confirms.
            Dim usage As Integer = drv("Usage")
            If usage > 0 Then
                MessageBox.Show("Item usage records must be removed first", "Delete Record", MessageBoxButton.OK, MessageBoxImage.Asterisk)
                e.Handled = True
                Exit Sub
            End If
            Dim dgvSelectedValue As Integer = CodesGrid.SelectedValue

            ' The local row is removed only after the server delete succeeds. Delete followed by
            ' AcceptChanges drops the row from the table instead of leaving it marked Deleted.
            If Not UpdateClr("delete") Then Return
            drv.Delete()
            drv.Row.AcceptChanges()
            lblCaptionText.Text = Strings1.RecordDeleted(Account)

            update = True

        End If
    End Sub
    Private Sub btnInsertNewRecord_Click(sender As Object, e As RoutedEventArgs)

        ' An AccountID of 0 blocks inserting.
        If My.Settings.AccountID = 0 Then
            MessageBox.Show("Company must be defined", Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Exit Sub
        End If
        If txtNewUom.Text = "" Then
            MessageBox.Show("Enter value", Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Exit Sub
        End If

        ' Resets the highlight and tooltip from any earlier failed attempt before validating
        ' again.
        txtNewUom.ToolTip = "invalid hexcode"
        txtNewUom.Background = Brushes.White
        txtNewUom.ToolTip = ""

        ' "#FF8800" and "#80FF8800" match (6 or 8 hex digits). "#FFF" and "FF8800" (no leading #)
        ' fail.
        Dim sPattern As String = "^\#([a-fA-F0-9]{6}|[a-fA-F0-9]{8})$"
        If Not Regex.IsMatch(txtNewUom.Text, sPattern) Then
            txtNewUom.ToolTip = "invalid hexcode"
            txtNewUom.Background = Brushes.Yellow
            Exit Sub
        End If

        For count = 0 To m_dtRecords.Rows.Count - 1
            ' Under Option Compare Text this check is case-insensitive, so "#ff8800" counts as a
            ' duplicate of "#FF8800".
            If txtNewUom.Text = m_dtRecords.Rows(count)("Code") Then
                txtNewUom.ToolTip = "hexcode exists"
                txtNewUom.Background = Brushes.Yellow
                Exit Sub
            End If
        Next
        Try
            Cursor = Cursors.Wait
            Dim cso As ICompany = ChannelFactoryC.CreateChannel
            Dim iuop As Integer

            Try
                ' Id 0 with "insert" asks the server to create the code. A positive result is the
                ' new CodeID, which is stored in the local row.
                iuop = cso.clrUpdate(0,
                                     txtNewUom.Text, "", "insert",
                                     My.Settings.UserID, m_UserS)

                CType(cso, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(cso, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try
            Dim dr As DataRow

            If iuop > 0 Then
                dr = m_dtRecords.NewRow
                dr("Usage") = 0
                dr("CodeID") = iuop
                dr("Code") = txtNewUom.Text
                dr("CodeName") = ""
                dr("LastUpdated") = Now
                ' The new row goes at the top and only it is accepted at once, so it is not counted
                ' as an unsaved change while other rows' unsaved edits still are.
                m_dtRecords.Rows.InsertAt(dr, 0)
                dr.AcceptChanges()
                setTextPositionsPreview()

                lblCaptionText.Text = Strings1.RecordSaved(txtNewUom.Text)
                update = True
            Else
                lblCaptionText.Text = StringsE.TrnFailedAtServer
            End If
            ' The cursor is restored on both the success and the server-failure path; the Catch
            ' restores it for exceptions.
            Cursor = Cursors.Arrow
        Catch ex As Exception
            Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToAddRecord(Title), ex, False)
        End Try
    End Sub

    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)

        ' Detaches the handler so the navigation service no longer calls into this page after it
        ' unloads.
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
        If update Then
            ' Flushing empties the whole "Attributes" cache, so the next read fetches the changed
            ' codes again.
            Dim cacheMgr As Microsoft.Practices.EnterpriseLibrary.Caching.CacheManager = Microsoft.Practices.EnterpriseLibrary.Caching.CacheFactory.GetCacheManager("Attributes")
            cacheMgr.Flush()
        End If
    End Sub
End Class
