' Lets a user view, edit, copy, print, add or delete one address of an account, working from an
' address table that is loaded once and then copied row by row. Page_Loaded picks a row of
' dtAddresses, readAddress imports it into the one-row table dSelectedRow and makes that the
' window's DataContext, so bound edits change only the copy. Update, delete and insert each open a
' service channel from ChannelFactoryC, close it on success and abort it on an exception, and a
' successful write sets isUpdated and clears the company address cache. Option Compare Text makes
' every = between strings here case-insensitive, including the duplicate-name checks.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class AddressEditWindow
    Inherits Window

    ''' <summary>
    ''' Stays 0 until Page_Loaded finishes, so combo selection changes raised while the window is
    ''' being filled do not copy an address over the fields.
    ''' </summary>
    Private loadFlag As Integer
    Private m_navigationService As System.Windows.Navigation.NavigationService
    ''' <summary>
    ''' The row being edited: set by the caller or read from the selected row, replaced by the
    ''' server's new ID after an insert, and -1 after a delete.
    ''' </summary>
    Public m_AddressID As Integer
    Public m_AccountID As Integer
    Public m_AccountName As String
    ''' <summary>
    ''' The caller may pass a filled table; loadAddress fetches one only when this has no rows.
    ''' </summary>
    Public dtAddresses As New DataTable
    Public EntityType As Integer
    ''' <summary>
    ''' Row index into dtAddresses; a negative value means no existing address is shown and the
    ''' window is in new-record mode.
    ''' </summary>
    Public AdrIndex As Integer = -1
    ''' <summary>
    ''' 1, 2 and 3 are fixed address types with a locked name; convertToEnum maps any other value to
    ''' Ship_Ship, and only 4 shows the new-record button in edit mode.
    ''' </summary>
    Public TypeID As Integer
    ''' <summary>
    ''' Set after any successful server write so the caller can tell the list changed; clearCache
    ''' also checks it.
    ''' </summary>
    Public isUpdated As Boolean = False
    Private lockFlag As Integer
    Private pageCount As Integer
    ''' <summary>
    ''' One-row copy of the selected address; its RowState is what HasUpdatedRow inspects for
    ''' unsaved edits.
    ''' </summary>
    Dim dSelectedRow As DataTable

    ''' <summary>
    ''' The caller must set the public fields before the window loads, because the title, the row
    ''' lookup and the fixed-versus-named layout are all decided here.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If EntityType = gartara.ReportEnums.AddressEntities.Company Then
            Me.Title = "Address: " & m_AccountName
        Else
            Me.Title = "Address: " & m_AccountName & " (" & m_AccountID.ToString & ")"
        End If
        statBarSettings()
        loadAddress()
        ' The row is looked up by ID only when the caller gave an ID but no index.
        If AdrIndex < 0 And m_AddressID > 0 Then
            AdrIndex = Addresses.getIndex2(dtAddresses, m_AddressID)
        End If

        loadAddressTypes()
        ' For a fixed type the row is found by type instead, replacing any index the caller gave,
        ' and the name box is read-only and shows the type's name.
        If TypeID < 4 Then
            AdrIndex = Addresses.getIndex(dtAddresses, convertToEnum)
            chkUseAddressName.Visibility = Windows.Visibility.Collapsed
            txtAddressName.IsEnabled = False
            txtAddressName.Background = Brushes.Beige
            chkDefaultAddress.Visibility = Windows.Visibility.Hidden
            chkUseAddressName.Visibility = Windows.Visibility.Hidden
            readAddress(AdrIndex)
            updateModeSetup(AdrIndex)
            txtAddressName.Text = Addresses.Type(convertToEnum)
        Else
            ' The name box is bound to the row's Name column only when an existing row is shown;
            ' in new mode it stays free text.
            If AdrIndex >= 0 Then
                bindingName()
            End If
            txtAddressName.IsEnabled = True
            chkUseAddressName.Visibility = Windows.Visibility.Visible
            chkDefaultAddress.Visibility = Windows.Visibility.Visible
            btnNewRecordMode.Visibility = Windows.Visibility.Visible
            sepNewRecordMode.Visibility = Windows.Visibility.Visible
            chkUseAddressName.Visibility = Windows.Visibility.Visible
            readAddress(AdrIndex)
            updateModeSetup(AdrIndex)
        End If

        If convertToEnum() = gartara.ReportEnums.AddressTypes.Invoice_InV Then
            Me.sepCopyInvoiceToAll.Visibility = Windows.Visibility.Visible
            Me.chkCopyInvoiceToAll.Visibility = Windows.Visibility.Visible
        Else
            Me.sepCopyInvoiceToAll.Visibility = Windows.Visibility.Hidden
            Me.chkCopyInvoiceToAll.Visibility = Windows.Visibility.Hidden
        End If


        ' Accepting changes here makes every row start Unchanged, so later typing through the
        ' bindings is what marks dSelectedRow's row Modified.
        dtAddresses.AcceptChanges()
        dSelectedRow.AcceptChanges()

        loadFlag = 1
    End Sub

    ''' <summary>
    ''' Example: TypeID 2 gives Ship_Carrier; 0, 4 or any other value outside 1 to 3 gives
    ''' Ship_Ship.
    ''' </summary>
    Private Function convertToEnum() As gartara.ReportEnums.AddressTypes
        If TypeID = 1 Then
            convertToEnum = gartara.ReportEnums.AddressTypes.Invoice_InV
        ElseIf TypeID = 2 Then
            convertToEnum = gartara.ReportEnums.AddressTypes.Ship_Carrier
        ElseIf TypeID = 3 Then
            convertToEnum = gartara.ReportEnums.AddressTypes.Delivery_Carrier
        Else
            convertToEnum = gartara.ReportEnums.AddressTypes.Ship_Ship
        End If
    End Function
    Private Sub statBarSettings()
    End Sub
    ''' <summary>
    ''' Setting DialogResult closes the window; this happens only when there are no unsaved edits or
    ''' the user accepts losing them.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If HasUpdatedRow() = MessageBoxResult.Cancel Then
            Exit Sub
        End If
        DialogResult = True
    End Sub
    ''' <summary>
    ''' Returns the user's answer for the first Modified row, or OK when no row is Modified. Saving
    ''' accepts changes on dSelectedRow and deleting empties it, so neither leaves a prompt behind.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult

        If dSelectedRow.Rows.Count > 0 Then
            Dim row As DataRow

            For Each row In dSelectedRow.Rows
                Select Case row.RowState
                    Case DataRowState.Modified
                        HasUpdatedRow = MessageBox.Show(pelrirex.Strings1.ChangesHaveNotBeenSavedl, Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
                        Exit Function
                End Select
            Next
        End If
        Return MessageBoxResult.OK
    End Function

    ''' <summary>
    ''' copyAddress treats the combo's SelectedIndex as a row index of dtAddresses, which relies on
    ''' this view listing the rows in table order.
    ''' </summary>
    Private Sub loadAddressTypes()
        cmbAddressTypeCopyFrom.SelectedValuePath = "TypeID"
        cmbAddressTypeCopyFrom.DisplayMemberPath = "Name"
        cmbAddressTypeCopyFrom.ItemsSource = dtAddresses.DefaultView
    End Sub
    ''' <summary>
    ''' A table that already has rows is kept; btnSaveNew clears it first to force a reload. On
    ''' failure the error is logged and the old table stays.
    ''' </summary>
    Private Sub loadAddress()
        Try
            If dtAddresses.Rows.Count = 0 Then
                dtAddresses = Addresses.loadAddressNoCacheDB(EntityType, m_AccountID)

            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Me.Title, "List"), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' A non-negative index gives edit mode: Update and Delete are shown, Save New is hidden, and
    ''' the new-record button appears only for TypeID 4. A negative index gives new mode:
    ''' dSelectedRow is emptied so OK will not prompt, and the name and caption are reset.
    ''' </summary>
    Private Sub updateModeSetup(ByVal adrIndex As Integer)

        If adrIndex >= 0 Then
            If TypeID = 4 Then
                btnNewRecordMode.Visibility = Windows.Visibility.Visible
                sepNewRecordMode.Visibility = Windows.Visibility.Visible
            Else
                btnNewRecordMode.Visibility = Windows.Visibility.Collapsed
                sepNewRecordMode.Visibility = Windows.Visibility.Collapsed
            End If
            btnSaveNew.Visibility = Windows.Visibility.Collapsed
            sep1.Visibility = Windows.Visibility.Collapsed
            btnUpdate.Visibility = Windows.Visibility.Visible
            sep2.Visibility = Windows.Visibility.Visible
            btnDelete.Visibility = Windows.Visibility.Visible
        Else
            btnNewRecordMode.Visibility = Windows.Visibility.Collapsed
            sepNewRecordMode.Visibility = Windows.Visibility.Collapsed
            btnSaveNew.Visibility = Windows.Visibility.Visible
            sep1.Visibility = Windows.Visibility.Collapsed
            btnUpdate.Visibility = Windows.Visibility.Collapsed
            sep2.Visibility = Windows.Visibility.Collapsed
            btnDelete.Visibility = Windows.Visibility.Collapsed
            dSelectedRow.Clear()
            txtAddressName.Text = Addresses.Type(TypeID)
            txtCaptionText.Text = "New Record"
        End If
    End Sub
    ''' <summary>
    ''' The TwoWay binding with a PropertyChanged trigger writes each keystroke into the row copy,
    ''' so any change to the name marks it Modified at once.
    ''' </summary>
    Private Sub bindingName()
        Dim bMy As New System.Windows.Data.Binding("Name")
        bMy.Mode = System.Windows.Data.BindingMode.TwoWay
        bMy.NotifyOnSourceUpdated = True
        bMy.UpdateSourceTrigger = System.Windows.Data.UpdateSourceTrigger.PropertyChanged
        txtAddressName.SetBinding(TextBox.TextProperty, bMy)
    End Sub
    ''' <summary>
    ''' Only the mode changes; the text boxes keep their values, so the shown address can be saved
    ''' as a new one.
    ''' </summary>
    Private Sub btnNewRecord_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        updateModeSetup(-1)

    End Sub

    ''' <summary>
    ''' Clone copies the schema only, and ImportRow then adds the chosen row with its values and row
    ''' state. For a negative index the copy is left empty and the DataContext is not changed.
    ''' </summary>
    Private Sub readAddress(ByVal adrIndex As Integer)
        If adrIndex >= 0 Then
            m_AddressID = dtAddresses.Rows(adrIndex).Item("AddressID")
            txtCaptionText.Text = "Last Updated: " + dtAddresses.Rows(adrIndex).Item("LastUpdated")

            dSelectedRow = dtAddresses.Clone
            Dim dSelectedRowSource As DataRow
            dSelectedRowSource = dtAddresses.Rows(adrIndex)
            dSelectedRow.ImportRow(dSelectedRowSource)
            Me.DataContext = dSelectedRow
        Else
            dSelectedRow = dtAddresses.Clone
        End If
    End Sub
    ''' <summary>
    ''' Formats the stored row at AdrIndex, not the edited text boxes; nothing is copied when no row
    ''' is selected.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim cpCB As New mireto.CopyToClipBoard
        If AdrIndex >= 0 Then
            Windows.Clipboard.SetText(Addresses.AddressString(dtAddresses, m_AccountName, AdrIndex, False))
        End If

    End Sub

    ''' <summary>
    ''' The label dialog gets the values stored in dtAddresses, so edits that have not been saved
    ''' are not printed.
    ''' </summary>
    Private Sub btnPrintLabel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If AdrIndex >= 0 Then
            Dim fdlg As New frmAdrPrintDLG
            fdlg.AccountName = m_AccountName
            fdlg.Line1 = dtAddresses.Rows(AdrIndex).Item("Street")
            fdlg.Line2 = dtAddresses.Rows(AdrIndex).Item("Line2")
            fdlg.Line3 = dtAddresses.Rows(AdrIndex).Item("Line3")
            fdlg.Country = dtAddresses.Rows(AdrIndex).Item("Country")
            fdlg.PostCode = dtAddresses.Rows(AdrIndex).Item("PostCode")
            fdlg.Contact = dtAddresses.Rows(AdrIndex).Item("Contact")
            fdlg.ShowDialog()
            If fdlg.DialogResult = System.Windows.Forms.DialogResult.OK Then

            End If
        End If
        e.Handled = True
    End Sub


    ''' <summary>
    ''' Runs only for an existing address that passes validation. The server gets the text boxes'
    ''' contents, not the row copy.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim wsCompany As gartara.ICompany = Nothing
        Try
            If m_AddressID <> 0 Then
                If verifyData(False) = True Then
                    dtAddresses.AcceptChanges()
                    Me.Cursor = Cursors.Wait
                    Dim ret As Boolean
                    wsCompany = ChannelFactoryC.CreateChannel
                    ret = wsCompany.address_update(m_AddressID, txtAddLine1.Text, txtAddLine2.Text, txtAddLine3.Text, _
                                           txtPostCode.Text, txtCountry.Text, txtTelNo.Text, txteMail.Text, txtFaxNo.Text, _
                                           txtContact.Text, chkDefaultAddress.IsChecked, txtAddressName.Text, TypeID, chkCopyInvoiceToAll.IsChecked, chkUseAddressName.IsChecked, My.Settings.UserID, m_UserS)
                    ' The channel is closed right after the call; the catch block aborts it
                    ' instead.
                    CType(wsCompany, System.ServiceModel.Channels.IChannel).Close()
                    Me.Cursor = Cursors.Arrow
                    If ret = True Then
                        txtCaptionText.Text = pelrirex.Strings1.RecordUpdated
                        isUpdated = True
                    Else
                        ' Leaving here keeps the row copy Modified, so OK will still ask about
                        ' unsaved changes.
                        txtCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer
                        Exit Sub
                    End If
                    txtAddLine1.Background = Brushes.White
                    txtAddLine2.Background = Brushes.White
                    txtAddLine3.Background = Brushes.White
                    txtPostCode.Background = Brushes.White
                    txteMail.Background = Brushes.White
                    txtCountry.Background = Brushes.White

                    isUpdated = True
                    clearCache()
                    ' Accepting changes on the copy after a successful save stops OK from
                    ' prompting about edits that are now stored.
                    dSelectedRow.AcceptChanges()
                    dSelectedRow.AcceptChanges()
                End If
            End If
        Catch ex As Exception
            If wsCompany IsNot Nothing Then CType(wsCompany, System.ServiceModel.Channels.IChannel).Abort()
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToUpdateRecord(Me.Title), ex, False)
        End Try
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim wsCompany As gartara.ICompany = Nothing
        Try
            Dim ret As String
            ' The result is held as a string, and 1 is the value of MessageBoxResult.OK, so only
            ' OK goes on to delete.
            ret = MessageBox.Show("Delete address?", "Addresses Update", MessageBoxButton.OKCancel, MessageBoxImage.Question)
            If ret = 1 Then
                Me.Cursor = Cursors.Wait
                Dim success As Boolean
                wsCompany = ChannelFactoryC.CreateChannel
                success = wsCompany.address_delete(m_AddressID, My.Settings.UserID, m_UserS)
                CType(wsCompany, System.ServiceModel.Channels.IChannel).Close()
                If success = True Then
                    ' Emptying the row copy means OK will not prompt. The DataContext is left as
                    ' it was, so the deleted values stay on screen.
                    readAddress(-1)
                    txtCaptionText.Text = pelrirex.Strings1.RecordDeleted
                    ' The asterisks mark the shown name as deleted.
                    txtAddressName.Text = "*" + txtAddressName.Text + "*"
                    isUpdated = True
                    clearCache()
                    ' -1 makes a later btnUpdate_Click do nothing, and Update and Delete are
                    ' hidden below.
                    m_AddressID = -1
                    btnUpdate.Visibility = Windows.Visibility.Collapsed
                    sep2.Visibility = Windows.Visibility.Collapsed
                    btnDelete.Visibility = Windows.Visibility.Collapsed
                Else
                    txtCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer
                End If
                Me.Cursor = Cursors.Arrow
            End If
        Catch ex As Exception
            If wsCompany IsNot Nothing Then CType(wsCompany, System.ServiceModel.Channels.IChannel).Abort()
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToDelete(Me.Title), ex, False)
        End Try

    End Sub


    ''' <summary>
    ''' verifyData(True) also rejects a name already in the table. The server returns the new ID,
    ''' and any value of 0 or below counts as a failure.
    ''' </summary>
    Private Sub btnSaveNew_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If verifyData(True) = True Then
            Me.Cursor = Cursors.Wait
            Dim Address As gartara.ICompany = Nothing
            Try
                ' Must run before the insert so that the first address of its type is sent as the
                ' default.
                setDefaultShipAddress(TypeID)
                Address = ChannelFactoryC.CreateChannel

                m_AddressID = Address.address_insert(EntityType, m_AccountID, txtAddLine1.Text, txtAddLine2.Text, txtAddLine3.Text, _
                                txtPostCode.Text, txtCountry.Text, txtTelNo.Text, txteMail.Text, txtFaxNo.Text, _
                                txtContact.Text, chkDefaultAddress.IsChecked, getAdjustedTypeName(txtAddressName.Text), TypeID, chkCopyInvoiceToAll.IsChecked, My.Settings.UserID, m_UserS)
                CType(Address, System.ServiceModel.Channels.IChannel).Close()
                If m_AddressID > 0 Then
                    txtCaptionText.Text = pelrirex.Strings1.RecordSaved
                    isUpdated = True
                    clearCache()
                Else
                    txtCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer
                    Me.Cursor = Cursors.Arrow
                    Exit Sub
                End If
            Catch ex As Exception
                If Address IsNot Nothing Then CType(Address, System.ServiceModel.Channels.IChannel).Abort()
                Me.Cursor = Cursors.Arrow
                ErrorLog.WriteMsg(pelrirex.StringsE.UnableToSaveRecord(Me.Title), ex, False)
                Exit Sub
            End Try
            Me.Cursor = Cursors.Arrow

            ' The table is reloaded from the database so the new row and its server-set columns
            ' are present; the loop then leaves i at the index whose AddressID matches the new ID.
            dtAddresses.Clear()
            loadAddress()

            Dim i As Integer = 0

            For i = 0 To dtAddresses.Rows.Count - 1
                If dtAddresses.Rows(i).Item("AddressID") = m_AddressID Then
                    Exit For
                End If
            Next


            dSelectedRow.Clear()
            dSelectedRow = dtAddresses.Clone
            Dim dSelectedRowSource As DataRow

            ' The combo is rebound because loadAddress has replaced dtAddresses with a new table.
            loadAddressTypes()
            dSelectedRowSource = dtAddresses.Rows(i)
            dSelectedRow.ImportRow(dSelectedRowSource)
            Me.DataContext = dSelectedRow
            AdrIndex = i
            updateModeSetup(i)
            e.Handled = True

            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Counts existing rows of the given type and ticks the default box when there are none.
    ''' Example: saving the first address with TypeID 1 when no row has TypeID 1 gives cnt = 0, so
    ''' it becomes the default.
    ''' </summary>
    Private Sub setDefaultShipAddress(ByVal TypeID As Integer)
        Dim i As Integer = 0
        Dim cnt As Integer

        For i = 0 To dtAddresses.Rows.Count - 1
            If dtAddresses.Rows(i).Item("TypeID") = TypeID Then
                cnt = cnt + 1
            End If
        Next
        If cnt = 0 Then chkDefaultAddress.IsChecked = True
    End Sub
    ''' <summary>
    ''' The name highlight is reset first so a failure from an earlier click does not linger. For a
    ''' new address the name must not match any row's Name, ignoring case, so "home" is rejected
    ''' when "Home" exists.
    ''' </summary>
    Private Function verifyData(ByVal newaddress As Boolean) As Boolean
        txtAddressName.Background = Brushes.White
        txtAddressName.ToolTip = ""
        verifyData = True
        Dim i As Integer
        If newaddress = True Then
            For i = 0 To dtAddresses.Rows.Count - 1
                If txtAddressName.Text = dtAddresses.Rows(i).Item("Name") Then
                    txtAddressName.ToolTip = "Address name already loaded."
                    txtAddressName.Background = Brushes.Yellow
                    verifyData = False
                    MessageBox.Show("Address Name already loaded", "Addresses Update", MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit For
                End If
            Next
        End If

        ' Each check runs even after an earlier one fails, so every failing control gets its own
        ' marking; an account ID of 0 or below fails without any message.
        If ControlValidations.EntryRequired(txtAddLine1) = False Then verifyData = False
        If ControlValidations.EntryRequired(txtAddLine2) = False Then verifyData = False
        If ControlValidations.EntryRequired(txtAddLine3) = False Then verifyData = False
        If ControlValidations.EntryRequired(txtPostCode) = False Then verifyData = False
        If ControlValidations.EmailFormat(txteMail) = False Then verifyData = False
        If m_AccountID <= 0 Then verifyData = False
    End Function
    ' allow name change
    Private Function getAdjustedTypeName(ByVal typename As String) As String
        ' Counts the rows whose Name equals the text, ignoring case, and appends the count.
        ' Example: "Warehouse" with two matching rows becomes "Warehouse2". The result is also
        ' written back to the name box.
        Dim i As Integer = 0
        Dim cnt As Integer
        For i = 0 To dtAddresses.Rows.Count - 1
            If typename = dtAddresses.Rows(i).Item("Name") Then
                cnt = cnt + 1
            End If
        Next
        If cnt > 0 Then
            typename = typename & cnt.ToString
        End If
        txtAddressName.Text = typename
        getAdjustedTypeName = typename
    End Function

    ''' <summary>
    ''' Ignored until loading is done, so binding the combo does not overwrite the shown address.
    ''' </summary>
    Private Sub cmbAddressTypeCopyFrom_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If loadFlag = 0 Then
            e.Handled = True
            Exit Sub
        End If
        copyAddress()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Fills only the text boxes from the chosen row and unticks Default, so a copied address is
    ''' not made the default unless the user ticks it again.
    ''' </summary>
    Private Sub copyAddress()
        Dim i As Integer = cmbAddressTypeCopyFrom.SelectedIndex
        If i < 0 Then Exit Sub

        txtCaptionText.Text = "Address Copied"
        txtAddLine1.Text = dtAddresses.Rows(i).Item("Street")
        txtAddLine2.Text = dtAddresses.Rows(i).Item("Line2")
        txtAddLine3.Text = dtAddresses.Rows(i).Item("Line3")
        txtPostCode.Text = dtAddresses.Rows(i).Item("PostCode")
        txtCountry.Text = dtAddresses.Rows(i).Item("Country")
        txtTelNo.Text = dtAddresses.Rows(i).Item("TelNo")
        txteMail.Text = dtAddresses.Rows(i).Item("eMail")
        txtFaxNo.Text = dtAddresses.Rows(i).Item("FaxNo")
        txtContact.Text = dtAddresses.Rows(i).Item("Contact")
        chkDefaultAddress.IsChecked = False
    End Sub

    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub
    ''' <summary>
    ''' Only company addresses are cached here, and the cache is cleared only after a successful
    ''' write has set isUpdated.
    ''' </summary>
    Private Sub clearCache()
        If EntityType = gartara.ReportEnums.AddressEntities.Company And isUpdated = True Then
            AttributeCache.clearCompanyAddressCache()
        End If
    End Sub

End Class
