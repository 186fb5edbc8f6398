' Edits one table of units of measure, loaded from the attribute cache, and shows its TypeID 1 and
' TypeID 2 rows in two grids through filtered DataViews. Each insert, edit or delete goes to the
' server through sendUomUpdate first, and the local table is changed only when the server returns
' a non-zero result. Any accepted change sets the update flag, which makes unloading the page
' flush the attribute caches. Leaving the page while rows are still Modified asks the user to
' confirm. Print and Excel export work on a copy of the table that gains a column naming each
' row's parent unit.
Option Compare Text
Option Strict Off
Imports System.Data.SqlClient
Imports System.ServiceModel.Channels
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports gartara
Imports valrevio.additional_functions_contr.ControlHelper
Imports pelrirex

Public Class UnitOfMeasurePage
    ''' <summary>
    ''' Both grids view this one table, so every local insert, edit and delete must go through it to
    ''' keep the grids and exports in step. Each load replaces it with a new copy.
    ''' </summary>
    Private m_dtRecords As New DataTable
    ''' <summary>
    ''' Set after any server-confirmed insert, edit or delete. Page_UnLoaded checks it to decide
    ''' whether to flush the caches.
    ''' </summary>
    Dim update As Boolean = False
    ''' <summary>
    ''' Kept so that unload can remove the same Navigating handler that load added.
    ''' </summary>
    Private m_navigationService As Navigation.NavigationService
    ''' <summary>
    ''' Stays 0 until the first load finishes without an exception, so tab selection events raised
    ''' while the page is still building are ignored.
    ''' </summary>
    Dim lf As Integer = 0

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            loadAttributesuoM()

            statBarSettings()
            ' Reached only when both calls succeed. If loading throws, lf stays 0 and tab changes
            ' never update the preview labels.
            lf = 1
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
        ' Placed outside the Try, so the unsaved-changes check is hooked up even when loading
        ' failed.
        m_navigationService = NavigationService
        AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs)
        'ask if we have saved existing items
        If HasUpdatedRow() = MessageBoxResult.Cancel Then
            ' Keeps the user on the page when they choose Cancel in the prompt.
            e.Cancel = True
        End If
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        'if A Back page exists Navigate to previous page, else load Define page
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            ' With no back history, goes to a new dashboard page instead.
            Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
            Dim p2 As New DashboardPage()
            nav.Navigate(p2)
        End If
    End Sub
    ''' <summary>
    ''' Returns OK without asking when no row is in the Modified state. Otherwise it asks once, at
    ''' the first modified row, and returns the user's choice. Rows confirmed by UpdateUOM or
    ''' inserted here are accepted, so only edits not yet sent to the server count, and Added or
    ''' Deleted states never prompt.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult
        ' Loop over the rows in the datatable and check if any have been modified
        For i = 0 To m_dtRecords.Rows.Count - 1
            If m_dtRecords.Rows(i).RowState = DataRowState.Modified Then
                Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl(), Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            End If
        Next
        Return MessageBoxResult.OK
    End Function
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim UserDoc As New ManualWindow(UserManual.CompanyIndex, WindowTitle)
        UserDoc.WindowStartupLocation = WindowStartupLocation.CenterScreen
        UserDoc.Show()
    End Sub
    Private Sub statBarSettings()
        txtAccountName.Text = "Inventory Units of Measure (UoM)"
        txtAccountName.ToolTip = "Inventory Units of Measure (UoM)"
        ' Counts every row in the table, of both types. setTextPositionsPreview later shows the
        ' count for the selected tab only.
        txtBalance.Text = Strings1.RecordsFound(m_dtRecords.Rows.Count)
        txtBalance.ToolTip = "details"
    End Sub
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        ' Refreshes the XAML data provider before reloading the table, so controls bound to that
        ' resource re-query as well.
        Dim objectDataProvider As ObjectDataProvider = TryCast(FindResource("uomIndex2"), ObjectDataProvider)
        objectDataProvider.Refresh()

        loadAttributesuoM()
        statBarSettings()

    End Sub
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdprint()
    End Sub
    Private Sub stdprint()
        Dim dtp As New DataTable
        ' Works on a copy because the export helper hides columns and adds one, and those changes
        ' must not reach the table the grids show.
        dtp = m_dtRecords.Copy
        Dim r As New PrintGrids
        r.SourceTable = addStockUnitDescriptorColumnForprint(dtp).Copy

        r.PrintDatatable(Title, txtAccountName.Text, Strings1.RecordsFound(m_dtRecords.Rows.Count), "", False, True)
    End Sub

    ''' <summary>
    ''' Hides the two ID columns from output and adds a StockUoM column at position 4. That column
    ''' holds the Unit of the row whose uomID equals each row's ParentID; for example, a row with
    ''' ParentID 5 gets the Unit of the row with uomID 5. The Contains check stops a second call on
    ''' the same table from adding the column again.
    ''' </summary>
    Private Function addStockUnitDescriptorColumnForprint(ByVal dt As DataTable) As DataTable
        dt.Columns("uomID").ColumnMapping = MappingType.Hidden
        dt.Columns("ParentID").ColumnMapping = MappingType.Hidden
        If Not (dt.Columns.Contains("StockUoM")) Then

            dt.Columns.Add("StockUoM", GetType(String)).SetOrdinal(4)
            For i = 0 To dt.Rows.Count - 1
                ' The lookup searches m_dtRecords, not the copy passed in, so it sees every row.
                dt.Rows(i)("StockUoM") = getString(CInt(dt.Rows(i)("ParentID")))
            Next
        End If
        Return dt

    End Function
    ''' <summary>
    ''' Linear search of the live table. It returns an empty string when no row has that uomID, so a
    ''' parent that is not found prints blank.
    ''' </summary>
    Private Function getString(ByVal parentID As Integer) As String
        For i = 0 To m_dtRecords.Rows.Count - 1
            ' With Option Strict Off, the cell value is compared to the integer through late
            ' binding.
            If parentID = m_dtRecords.Rows(i)("uomID") Then
                Return CStr(m_dtRecords.Rows(i)("Unit"))
            End If

        Next
        Return ""
    End Function
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdexcel()
    End Sub
    Private Sub stdexcel()
        Dim r As New ExcelPrintData

        Dim dt As New DataTable
        ' Copied again so the export's column changes stay off the live table.
        dt = m_dtRecords.Copy
        r.CopyToExcel(addStockUnitDescriptorColumnForprint(dt), "")
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Dim dt As New DataTable
        dt = m_dtRecords.Copy
        ' Unlike print and Excel, the clipboard text takes the table without the added StockUoM
        ' column.
        Clipboard.SetDataObject(Strings2.TableToString(dt, True), True)
    End Sub
    Private Sub TabControl1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Skips events fired before the first successful load.
        If lf = 0 Then Exit Sub
        TabControl1.Focus()
        setTextPositionsPreview()
        ' Marks the routed event handled so it stops here and does not reach handlers on ancestor
        ' elements.
        e.Handled = True

    End Sub

    Private Sub loadAttributesuoM()

        Try
            ' Copies table 3 out of the cached data set, so local edits and inserted rows stay on
            ' this page's table until the caches are flushed.
            m_dtRecords = AttributeCache.getItemAttributesEditableDB(True).Tables(3).Copy()

            m_dtRecords.Columns("TypeID").ColumnMapping = MappingType.Hidden   'hide TypeID column

            ' Two views over the same table, filtered on TypeID 1 and 2. Rows with any other
            ' TypeID appear in neither grid but still count in the status bar and exports.
            Dim source As New DataView(m_dtRecords)
            source.Sort = "TypeID"

            source.RowFilter = "TypeID=1"
            dgSKU1.ItemsSource = source

            Dim source2 As New DataView(m_dtRecords)
            source2.Sort = "TypeID"

            source2.RowFilter = "TypeID=2"
            dgPCU1.ItemsSource = source2

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Codes"), ex, False)
        End Try

    End Sub


    Private Sub btnUpdateRecordSKU_Click(sender As Object, e As RoutedEventArgs)
        ' The selected row supplies the Unit, Multiple and ParentID values sent as the edit.
        Dim drv As DataRowView = CType(dgSKU1.SelectedItem, DataRowView)


        ' Passes the SKU type, so the server receives the type of the grid being edited.
        UpdateUOM(CInt(dgSKU1.SelectedValue), DocumentEnums.UOMType.SKU, drv)

    End Sub
    Private Sub btnUpdateRecordPC_Click(sender As Object, e As RoutedEventArgs)
        Dim drv As DataRowView = CType(dgPCU1.SelectedItem, DataRowView)


        UpdateUOM(CInt(dgPCU1.SelectedValue), DocumentEnums.UOMType.PC, drv)

    End Sub

    ''' <summary>
    ''' Sends the row's current values as an edit. On a non-zero reply it stamps LastUpdated and
    ''' accepts the row, so HasUpdatedRow no longer counts it. It returns False and changes nothing
    ''' locally when the permission check fails, when the server returns 0, or when the call throws,
    ''' which is logged.
    ''' </summary>
    Private Function UpdateUOM(ByVal uomID As Integer, ByVal typeID As DocumentEnums.UOMType, ByVal drv As DataRowView) As Boolean
        Try
            ' Uses the same permission check as delete.
            If Not UserPermissions.CurrencySettingsUpdate() Then Return False

            Dim rtn As Integer

            rtn = sendUomUpdate(uomID, CStr(drv("Unit")), CDec(drv("Multiple")), CInt(drv("ParentID")), DocumentEnums.UpdateAction.edit, typeID)

            If rtn = 0 Then
                lblCaptionText.Text = StringsE.TrnFailedAtServer() 'Server says no
                Return False
            End If
            'update the datatable
            drv("LastUpdated") = Now()
            ' Runs after LastUpdated is set, so that stamp is accepted too. Without it the row
            ' stays Modified and leaving the page prompts again.
            drv.Row.AcceptChanges()

            lblCaptionText.Text = Strings1.RecordUpdated(CStr(drv("Unit")))

            update = True  'set flag to refresh cache later in procedure which is executed when closing the form
            Return True
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Sends one uomUpdate on its own channel and returns the server's result. A failed call
    ''' aborts the channel and is thrown on to the caller, which logs it.
    ''' </summary>
    Private Function sendUomUpdate(ByVal uomID As Integer, ByVal unit As String, ByVal multiple As Decimal,
                                   ByVal parentID As Integer, ByVal action As DocumentEnums.UpdateAction,
                                   ByVal typeID As DocumentEnums.UOMType) As Integer
        Dim channel = globals1.ChannelFactoryC.CreateChannel()
        Try
            ' Adds the user ID from settings and globals1.m_UserS to every request, whatever the
            ' action.
            sendUomUpdate = channel.uomUpdate(uomID, unit, multiple, parentID, action, typeID, My.MySettings.Default.UserID, globals1.m_UserS)
            ' Close is reached only after a result has returned. A channel whose call threw may be
            ' faulted, so the Catch uses Abort instead.
            CType(channel, IChannel).Close()
        Catch
            CType(channel, IChannel).Abort()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Shows "Row n of m" for the grid on the selected tab; for example, the third of 10 rows shows
    ''' "Row 3 of 10". With no selection, SelectedIndex is -1 and the label shows "Row 0".
    ''' </summary>
    Private Sub setTextPositionsPreview()
        Dim tb As TabItem = CType(TabControl1.SelectedItem, TabItem)
        If tb.Name.ToString = "TabPageSKU" Then
            Dim preview_row As Integer = dgSKU1.SelectedIndex
            lblPreviewRow.Text = "Row " + (preview_row + 1).ToString + " of " + dgSKU1.Items.Count.ToString
            txtBalance.Text = Strings1.RecordsFound(dgSKU1.Items.Count)
        ElseIf tb.Name.ToString = "TabPagePC" Then
            Dim preview_row As Integer = dgPCU1.SelectedIndex
            lblPreviewRow.Text = "Row " + (preview_row + 1).ToString + " of " + dgPCU1.Items.Count.ToString
            txtBalance.Text = Strings1.RecordsFound(dgPCU1.Items.Count)

        End If
        ' The tab's count replaces any earlier result message. For that reason the insert handler
        ' calls this before it writes its own message.
        lblCaptionText.Text = txtBalance.Text
    End Sub

    ''' <summary>
    ''' Moves the selection up one row. Index 0, or no selection (-1), leaves it unchanged.
    ''' </summary>
    Private Sub btnPreviousPreview_Click(sender As Object, e As RoutedEventArgs)
        Dim tb As TabItem = CType(TabControl1.SelectedItem, TabItem)
        If tb.Name.ToString = "TabPageSKU" Then
            If dgSKU1.Items.Count > 0 Then
                If dgSKU1.SelectedIndex >= 1 Then
                    dgSKU1.SelectedIndex -= 1
                End If
            End If
        ElseIf tb.Name.ToString = "TabPagePC" Then
            If dgPCU1.Items.Count > 0 Then
                If dgPCU1.SelectedIndex >= 1 Then
                    dgPCU1.SelectedIndex -= 1
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Moves the selection down one row, and the last row stays put. With no selection (-1), the
    ''' test -1 &lt; count-1 holds, so the first row is selected.
    ''' </summary>
    Private Sub btnNextPreview_Click(sender As Object, e As RoutedEventArgs)
        Dim tb As TabItem = CType(TabControl1.SelectedItem, TabItem)
        If tb.Name.ToString = "TabPageSKU" Then
            If dgSKU1.Items.Count > 0 Then
                If dgSKU1.SelectedIndex < dgSKU1.Items.Count - 1 Then
                    dgSKU1.SelectedIndex += 1
                End If
            End If
        ElseIf tb.Name.ToString = "TabPagePC" Then
            If dgPCU1.Items.Count > 0 Then
                If dgPCU1.SelectedIndex < dgPCU1.Items.Count - 1 Then
                    dgPCU1.SelectedIndex += 1
                End If
            End If
        End If

    End Sub
    Private Sub dg1_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        setTextPositionsPreview()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Deletes the selected unit on the active tab after the permission check, a confirmation and a
    ''' usage check. The two branches differ only in the grid they read. The local row is removed
    ''' only after the server accepts the delete.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs)

        If Not UserPermissions.CurrencySettingsUpdate() Then Exit Sub

        Dim tb As TabItem = CType(TabControl1.SelectedItem, TabItem)
        If tb.Name.ToString = "TabPageSKU" Then
            Dim drv As DataRowView = CType(dgSKU1.SelectedItem, DataRowView)
            If drv Is Nothing Then Exit Sub
            Dim ID As Integer

            Dim unit As String = CStr(drv("Unit"))

            Dim UserResponse As String = CInt(MessageBox.Show("Delete this unit? " & unit, "Delete Record", MessageBoxButton.OKCancel, MessageBoxImage.Question))

            If UserResponse = MessageBoxResult.Cancel Then
                e.Handled = True
                Exit Sub
            End If

            ' A unit still referenced by items (Usage above 0) is refused before any server call.
            Dim usage As Integer = CInt(drv("Usage"))

            If usage > 0 Then
                MessageBox.Show("Item usage records must be removed first", "Delete Record", MessageBoxButton.OK, MessageBoxImage.Asterisk)
                e.Handled = True
                Exit Sub
            End If

            ID = CInt(dgSKU1.SelectedValue)

            ' deleteRecord shows or logs its own failure, so this only exits and leaves the row in
            ' place.
            If Not deleteRecord(ID) Then Exit Sub


            ' Delete followed by AcceptChanges removes the row from the table entirely, instead of
            ' leaving a Deleted row that the views hide but the table still counts.
            drv.Delete()
            drv.Row.AcceptChanges()

            lblCaptionText.Text = Strings1.RecordDeleted(unit)

            update = True
        ElseIf tb.Name.ToString = "TabPagePC" Then
            Dim drv As DataRowView = CType(dgPCU1.SelectedItem, DataRowView)
            If drv Is Nothing Then Exit Sub
            Dim ID As Integer

            Dim unit As String = CStr(drv("Unit"))

            Dim UserResponse As String = CInt(MessageBox.Show("Delete this unit? " & unit, "Delete Record", MessageBoxButton.OKCancel, MessageBoxImage.Question))

            If UserResponse = MessageBoxResult.Cancel Then
                e.Handled = True
                Exit Sub
            End If

            Dim usage As Integer = CInt(drv("Usage"))

            If usage > 0 Then
                MessageBox.Show("Item usage records must be removed first", "Delete Record", MessageBoxButton.OK, MessageBoxImage.Asterisk)
                e.Handled = True
                Exit Sub
            End If

            ID = CInt(dgPCU1.SelectedValue)

            If Not deleteRecord(ID) Then Exit Sub


            drv.Delete()
            drv.Row.AcceptChanges()

            lblCaptionText.Text = Strings1.RecordDeleted(unit)

            update = True
        End If

    End Sub

    ''' <summary>
    ''' Always sends the SKU type, an empty unit, and 1 as multiple and parent, with the delete
    ''' action, whatever the tab; only uomID identifies the row. It returns True only when the
    ''' server returns non-zero and the provider refresh completes.
    ''' </summary>
    Private Function deleteRecord(ByVal uomID As Integer) As Boolean
        Try
            Dim rtn As Integer

            rtn = sendUomUpdate(uomID, "", 1, 1, DocumentEnums.UpdateAction.delete, DocumentEnums.UOMType.SKU)
            If rtn = 0 Then
                lblCaptionText.Text = StringsE.TrnFailedAtServer() 'Server says no
                Return False
            End If

            ' The refresh runs only after the server accepts the delete.
            Dim objectDataProvider As ObjectDataProvider = TryCast(FindResource("uomIndex2"), ObjectDataProvider)
            objectDataProvider.Refresh()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToDelete(Title), ex, False)
            Return False
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Opens the items-used report for the selected row's unit and passes the clicked text block's
    ''' Tag as the integer argument. Setting KeepAlive keeps this page instance in the journal, so
    ''' going back returns to it with its state.
    ''' </summary>
    Private Sub MouseUp_HyperLinkItemUsageSKU(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim hyperlink1 As TextBlock = DirectCast(e.Source, TextBlock)
        KeepAlive = True
        Dim drv As DataRowView
        drv = CType(dgSKU1.SelectedItem, DataRowView)
        Dim tb As TabItem = CType(TabControl1.SelectedItem, TabItem)
        If tb.Name.ToString = "TabPageSKU" Then
            drv = CType(dgSKU1.SelectedItem, DataRowView)
        ElseIf tb.Name.ToString = "TabPagePC" Then
            drv = CType(dgPCU1.SelectedItem, DataRowView)
        End If
        Dim nav = Navigation.NavigationService.GetNavigationService(Me)
        Dim p2 As New RptNoDatesPage(ReportEnums.RptNoDates.rptItemsUsedUom, CStr(drv("Unit")), CInt(hyperlink1.Tag))
        nav.Navigate(p2)
        ' Recolours the link after navigating, to mark it as followed.
        hyperlink1.Foreground = Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' Together with the leave handler below, underlines a link-style text block only while the
    ''' mouse is over it.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim label As TextBlock = DirectCast(e.Source, TextBlock)
        label.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim label As TextBlock = DirectCast(e.Source, TextBlock)
        label.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Checks the input, then inserts through the server, which returns the new id. A matching row
    ''' is then added at the top of the local table, and the active grid is rebound with that row
    ''' selected.
    ''' </summary>
    Private Sub btnInsertNewRecord_Click(sender As Object, e As RoutedEventArgs)

        ' Blocks inserts while the AccountID setting is 0.
        If My.MySettings.Default.AccountID = 0 Then
            System.Windows.MessageBox.Show("Company must be defined", Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Exit Sub
        End If

        If txtNewUom.Text = "" Then

            System.Windows.MessageBox.Show("Enter value", Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Exit Sub

        End If

        'dont allow same descriptor 
        For i = 0 To m_dtRecords.Rows.Count - 1
            ' Option Compare Text makes this comparison ignore case, so "box" is refused when
            ' "Box" exists. It checks units of both types.
            If txtNewUom.Text = m_dtRecords.Rows(i)("Unit") Then

                System.Windows.MessageBox.Show("Unit already loaded", Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)

                Exit Sub
            End If

        Next

        Try
            Me.Cursor = Input.Cursors.Wait

            Dim tb As TabItem = CType(TabControl1.SelectedItem, TabItem)
            Dim typeID As DocumentEnums.UOMType
            Dim ID As Integer
            Dim rtn As Integer
            If tb.Name.ToString = "TabPageSKU" Then
                typeID = DocumentEnums.UOMType.SKU
                ID = 0 'insert SKU issues own id as parent 
            ElseIf tb.Name.ToString = "TabPagePC" Then
                typeID = DocumentEnums.UOMType.PC
                If m_dtRecords.Rows.Count > 0 Then
                    ' A PC unit takes the parentID of the first table row as its parent. With an
                    ' empty table, ID stays 0.
                    ID = m_dtRecords.Rows(0)("parentID") 'insert PC issues id as the parent code- need valid for SKU code
                End If
            End If

            ' New records go out with uomID 0 and multiple 1.
            rtn = sendUomUpdate(0, txtNewUom.Text, 1, ID, DocumentEnums.UpdateAction.insert, typeID)

            If rtn > 0 Then           'rtn value is ID of inserted record
                Dim objectDataProvider As ObjectDataProvider = TryCast(FindResource("uomIndex2"), ObjectDataProvider)
                objectDataProvider.Refresh()
                'inserted ok. create new row to match datatable columns positions and insert the values at the correct position parameter.
                Dim newrow As DataRow = m_dtRecords.NewRow

                newrow("Usage") = 0
                newrow("uomID") = rtn
                If tb.Name.ToString = "TabPageSKU" Then
                    ' An SKU is its own parent, so its parentID becomes the id just returned. PC
                    ' rows keep the ID chosen above.
                    ID = rtn
                End If

                'additional step to keep PC pointing to the "mother" SKU
                newrow("parentID") = ID
                newrow("Unit") = txtNewUom.Text
                newrow("LastUpdated") = Now()
                newrow("Multiple") = 1
                newrow("TypeID") = Convert.ToInt32(typeID)

                ' Inserted at position 0, so the new row comes first in the table.
                m_dtRecords.Rows.InsertAt(newrow, 0)
                ' This accepts only the new row. Edits not yet saved in other rows still
                ' trigger the prompt on leaving the page.
                newrow.AcceptChanges()
                'bind to itemsource dataview and SET selected row

                If tb.Name.ToString = "TabPageSKU" Then
                    ' A new DataView is bound so that the grid shows the new row and SelectedValue
                    ' can find it by the returned id.
                    Dim source As New DataView(m_dtRecords)
                    source.Sort = "TypeID"
                    source.RowFilter = "TypeID=1"
                    dgSKU1.ItemsSource = source


                    dgSKU1.SelectedValue = rtn
                ElseIf tb.Name.ToString = "TabPagePC" Then
                    Dim source2 As New DataView(m_dtRecords)
                    source2.Sort = "TypeID"
                    source2.RowFilter = "TypeID=2"
                    dgPCU1.ItemsSource = source2


                    dgPCU1.SelectedValue = rtn
                End If


                ' Called before the caption is set, so the saved message replaces the count
                ' message.
                setTextPositionsPreview()


                lblCaptionText.Text = Strings1.RecordSaved(txtNewUom.Text)

                update = True  'set flag to refresh cache later in procedure which is executed when closing the form
            Else
                lblCaptionText.Text = StringsE.TrnFailedAtServer() 'Server says no
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToAddRecord(Title), ex, False)
        Finally
            ' Restored in Finally, so the cursor resets on failure too.
            Me.Cursor = Input.Cursors.Arrow
        End Try

    End Sub


    ''' <summary>
    ''' Removes the handler so the stored navigation service no longer calls into this page after it
    ''' unloads.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating

        If update Then AttributeCache.flushAllCaches()   'only if there is a need. No point in refreshing all dependencies on the server
    End Sub

End Class
