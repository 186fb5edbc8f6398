' Handles the order-history and contact-log parts of the account page, and saves the page's state
' when it unloads. History rows for the chosen period come from the sales service into dgHistory,
' with a net total, and their links open an invoice copy or an order line page. Contact-log rows
' are loaded into dgContact, and each insert, update, delete or date refresh goes to the server
' before the local table is changed. m_dtData is shared, so it holds whichever table was loaded
' last. Each service call opens its own channel from ChannelFactoryS and closes it afterwards.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports System.Data
Imports System.ServiceModel
Imports System.IO
Imports Microsoft.Win32
Imports valrevio.globals3
Imports gartara.serviceDataContracts
Imports gartara
Imports valrevio.globals1
Imports pelrirex
Imports pelrirex.StringsE

Partial Public Class AccountBalancePage
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Moves the picker forward one day, or one month when the month interval is checked.
    ''' SelectedDate must already hold a date, because reading .Value on an empty nullable throws.
    ''' </summary>
    Private Sub btnNextDay_Click(sender As Object, e As RoutedEventArgs)
        DatePickerTransaction.IsEnabled = True
        If Not chkMonthInterval.IsChecked Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(1)
        End If
    End Sub

    ''' <summary>
    ''' Marking the event handled stops this routed selection change from bubbling up to selection
    ''' handlers on enclosing controls.
    ''' </summary>
    Private Sub dgHistory_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The invoice ID is read from dgHistory.SelectedItem, not from the clicked cell, so the click
    ''' must already have selected the row. KeepAlive keeps this page instance so that navigating
    ''' back returns to it with its state. The link then turns dark red to mark it as visited.
    ''' </summary>
    Private Sub MouseUp_HyperLinkInvoiceNo(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        Dim hyperlinkControl As Windows.Controls.TextBlock = CType(e.Source, TextBlock)
        Dim r As DataRowView = CType(dgHistory.SelectedItem, DataRowView)
        Dim navService As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim pn As New InvoiceCopyPage(CInt(r.Item("InvoiceID")), "SL", 0)
        navService.Navigate(pn)
        hyperlinkControl.Foreground = System.Windows.Media.Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' Works the same way as the invoice link, but opens the order line page for the selected row's
    ''' WorkOrderID.
    ''' </summary>
    Private Sub MouseUp_HyperLinkLineNoCompleted(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        Dim hyperlinkControl As Windows.Controls.TextBlock = CType(e.Source, TextBlock)
        Dim r As DataRowView = CType(dgHistory.SelectedItem, DataRowView)
        Dim navService As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim pn As New SalesOrderLinePage(CInt(r.Item("WorkOrderID")), True)
        navService.Navigate(pn)
        hyperlinkControl.Foreground = System.Windows.Media.Brushes.DarkRed
    End Sub


    Private Sub loadMonthlySales()
        Dim glv As glData
        ' DateInterval fills glv, fromDate and tillDate from the picker and the month flag, and a
        ' False result skips the load altogether.
        If Not settings.DateInterval(DatePickerTransaction, glv, Convert.ToBoolean(chkMonthInterval.IsChecked), fromDate, tillDate, False) Then Exit Sub

        Dim i As Integer
        Dim sum As Decimal
        Try
            Dim strCurrencySymbol As String
            Cursor = Cursors.Wait
            Dim proxy As ISales = ChannelFactoryS.CreateChannel
            ' m_dtData is shared: this call and loadMonthlyContact each replace it, so the contact
            ' handlers work on the table bound to dgContact.
            m_dtData = proxy.rptSalesShipmentsPeriod(glv, 0, m_accountiD, "", 0, My.Settings.UserID, m_UserS).Tables(0)
            DirectCast(proxy, IClientChannel).Close()

            ' The column is added only when the service does not return it, so that the loop below
            ' has somewhere to store the symbol.
            If Not m_dtData.Columns.Contains("CurrencySymbol") Then
                m_dtData.Columns.Add("CurrencySymbol", GetType(String))
                m_dtData.Columns("CurrencySymbol").ColumnMapping = MappingType.Hidden
            End If
            If m_dtData.Columns.Contains("uomMultiple") Then
                m_dtData.Columns("uomMultiple").ColumnMapping = MappingType.Hidden
            End If
            strCurrencySymbol = My.Settings.CurrencySymbol
            ' The header's currency is used instead of the user setting only when the header table
            ' has exactly one row.
            If _headerTable.Rows.Count = 1 Then strCurrencySymbol = _headerTable.Rows(0).Item("CurrencySymbol").ToString
            ' Both ID columns must exist in the result, because the two hyperlink handlers read
            ' them from the selected row.
            m_dtData.Columns("InvoiceID").ColumnMapping = MappingType.Hidden
            m_dtData.Columns("WorkOrderID").ColumnMapping = MappingType.Hidden
            For i = 0 To m_dtData.Rows.Count - 1
                m_dtData.Rows(i).Item("CurrencySymbol") = strCurrencySymbol
                ' The net value uses the discount as a fraction, before the next line turns it
                ' into a percentage. For example, a price of 10, a quantity of 3 and a discount of
                ' 0.1 add 27 to the sum, and the discount is then shown as 10.
                sum = sum + (CDec(m_dtData.Rows(i).Item("UnitPrice")) * CDec(m_dtData.Rows(i).Item("Quantity")) * (1 - CDec(m_dtData.Rows(i).Item("Discount"))))
                m_dtData.Rows(i).Item("Discount") = 100 * CDec(m_dtData.Rows(i).Item("Discount"))
            Next

            dgHistory.ItemsSource = (m_dtData.DefaultView)
            lblStatus.Text = RecordsFound(m_dtData.Rows.Count)
            txtOrderHistoryValue.Text = Strings1.DateInterval(DateCaption(fromDate, tillDate)) + "    Net Value: " + strCurrencySymbol + sum.ToString("N2")
            DatePickerTransaction.Focus()
            Cursor = Cursors.Arrow
            ' Selecting the first row gives the hyperlink handlers a SelectedItem to read.
            If dgHistory.Items.Count > 0 Then dgHistory.SelectedIndex = 0
            lblStatus.Text = RecordsFound(m_dtData.Rows.Count)
        Catch ex As Exception
            Cursor = Cursors.Arrow
            WriteMsg(UnableToLoad(Title, "Order History"), ex, False)
        End Try
    End Sub


    Private Sub loadMonthlyContact()
        Try
            Cursor = Cursors.Wait
            Dim proxy As ISales = ChannelFactoryS.CreateChannel
            ' The contact insert, delete and accept calls below work on the table bound to
            ' dgContact, which is the one loaded here.
            m_dtData = proxy.loadContactLog(m_accountiD, My.Settings.UserID, m_UserS)
            DirectCast(proxy, IClientChannel).Close()
            ' SelectedValuePath is set to RecordID so that btnRefreshCRM can read the record ID
            ' through dgContact.SelectedValue.
            m_dtData.Columns("RecordID").ColumnMapping = MappingType.Hidden
            dgContact.SelectedValuePath = "RecordID"
            dgContact.ItemsSource = m_dtData.DefaultView
            ' Accepting changes leaves every loaded row Unchanged, so a later Delete followed by
            ' AcceptChanges removes the row completely.
            m_dtData.AcceptChanges()
            If dgContact.Items.Count > 0 Then dgContact.SelectedIndex = 0
            Call crmText()
            lblStatus.Text = RecordsFound(dgContact.Items.Count)
            Cursor = Cursors.Arrow
        Catch ex As Exception
            Cursor = Cursors.Arrow
            WriteMsg(UnableToLoad(Title, "Contact Log"), ex, False)
        End Try
    End Sub


    Private Sub btnContactRecordDelete_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim r As DataRowView = CType(dgContact.SelectedItem, DataRowView)
            ' The server delete runs first, and the local row is removed only when
            ' UpdateContactLog reports success.
            If Not UpdateContactLog(CInt(r.Item("RecordID")), 0, "", "", "delete") Then Exit Sub
            ' The table is taken before the delete, because once the deletion is accepted the row
            ' no longer belongs to any table.
            Dim dtContact As DataTable = r.Row.Table
            r.Delete()
            dtContact.AcceptChanges()
            lblStatus.Text = RecordDeleted()
        Catch ex As Exception
            Cursor = Cursors.Arrow
            WriteMsg(UnableToUpdateRecord(Title, "Contact"), ex, False)
        End Try
    End Sub

    Private Sub ContactUpdate_update()
        Try
            Dim r As DataRowView = CType(dgContact.SelectedItem, DataRowView)
            ' The result is not checked here, because UpdateContactLog already sets the status
            ' text. This call passes 0 as the account ID.
            UpdateContactLog(CInt(r.Item("RecordID")), 0, r.Item("Description").ToString, r.Item("Contact").ToString, "update")
        Catch ex As Exception
            WriteMsg(UnableToUpdateRecord(Title, "Contact"), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True for any nonzero server result, after refreshing the row counter, and returns
    ''' False with a failure status for zero. On an exception it aborts the channel, restores the
    ''' cursor and rethrows, so the caller's Catch shows the message.
    ''' </summary>
    Private Function UpdateContactLog(TransactionID As Integer, AccountID As Integer, Description As String, Contact As String, UpdateAction As String) As Boolean
        Cursor = Cursors.Wait
        Dim proxy As ISales = ChannelFactoryS.CreateChannel
        Dim lngReturn As Long
        Try
            lngReturn = proxy.ContactLogUpdate(TransactionID, AccountID, Description, Contact, UpdateAction, My.Settings.UserID, m_UserS)
            DirectCast(proxy, IClientChannel).Close()
        Catch
            DirectCast(proxy, IClientChannel).Abort()
            Cursor = Cursors.Arrow
            Throw
        End Try
        Cursor = Cursors.Arrow
        If lngReturn = 0 Then
            lblStatus.Text = TrnFailedAtServer()
            UpdateContactLog = False
        Else
            Call crmText()
            lblStatus.Text = RecordUpdated()
            UpdateContactLog = True
        End If
    End Function


    Private Sub UpdateContactNote_KeyDown(sender As Object, e As Input.KeyEventArgs)
        ' Only Enter sends the selected row's current description and contact. Unlike
        ' UpdateContactLog, only a positive server result counts as success here.
        If e.Key = Input.Key.Enter Then
            Dim lngReturn As Long
            Dim proxy As ISales = Nothing
            Try
                Dim r As DataRowView = CType(dgContact.SelectedItem, DataRowView)
                Cursor = Cursors.Wait
                proxy = ChannelFactoryS.CreateChannel
                lngReturn = proxy.ContactLogUpdate(CInt(r.Item("RecordID")), m_accountiD, r.Item("Description").ToString, r.Item("Contact").ToString, "update", My.Settings.UserID, m_UserS)
                DirectCast(proxy, IClientChannel).Close()
                Cursor = Cursors.Arrow
                If lngReturn > 0 Then
                    lblStatus.Text = RecordUpdated()
                Else
                    lblStatus.Text = TrnFailedAtServer()
                End If
            Catch ex As Exception
                If proxy IsNot Nothing Then DirectCast(proxy, IClientChannel).Abort()
                Cursor = Cursors.Arrow
                WriteMsg(UnableToUpdateRecord(Title, "Contact"), ex, False)
            End Try
        End If
    End Sub


    Private Sub btnSaveCRM_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' An empty note sends nothing.
            If txtCrmNote.Text = "" Then Exit Sub
            Dim L As Long
            Cursor = Cursors.Wait
            Dim proxy As ISales = ChannelFactoryS.CreateChannel
            ' Record ID 0 with the "insert" action creates a new entry. A positive result is the
            ' new RecordID, and it is stored in the local row so that later updates and deletes
            ' target it.
            L = proxy.ContactLogUpdate(0, m_accountiD, txtCrmNote.Text, txtCrmContact.Text, "insert", My.Settings.UserID, m_UserS)
            DirectCast(proxy, IClientChannel).Close()
            Cursor = Cursors.Arrow
            If L > 0 Then
                Dim dtContact As DataTable = CType(dgContact.ItemsSource, DataView).Table
                Dim row As DataRow = dtContact.NewRow
                row("Contact") = txtCrmContact.Text
                row("Description") = txtCrmNote.Text
                row("Date") = Now
                row("RecordID") = L
                ' The new row goes to the top and is accepted straight away, so it appears first
                ' and is Unchanged like the loaded rows. Its date is the local clock time, not a
                ' value from the server.
                dtContact.Rows.InsertAt(row, 0)
                dtContact.AcceptChanges()
                lblStatus.Text = RecordSaved()
                dgContact.SelectedIndex = 0
            Else
                lblStatus.Text = TrnFailedAtServer()
            End If
        Catch ex As Exception
            Cursor = Cursors.Arrow
            WriteMsg(UnableToUpdateRecord(Title, "Contact"), ex, False)
        End Try
    End Sub


    Private Sub btnRefreshCRM_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim intIndex As Integer
            intIndex = dgContact.SelectedIndex
            ' Needs a selected row, because the record ID comes from SelectedValue, which is bound
            ' to RecordID.
            If intIndex < 0 Then Exit Sub
            If Not UpdateContactLog(CInt(dgContact.SelectedValue), 0, "", "", "update_date") Then Exit Sub

            ' After "update_date" succeeds, the whole log is reloaded so the grid shows the
            ' server's values, and the first row is then selected.
            loadMonthlyContact()
            If dgContact.Items.Count > 0 Then dgContact.SelectedIndex = 0

            lblStatus.Text = RecordUpdated()
            Cursor = Cursors.Arrow
        Catch ex As Exception
            WriteMsg(UnableToUpdateRecord(Title, "Contact"), ex, False)
        End Try
    End Sub


    Private Sub dgContact_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs)
        crmText()
        e.Handled = True
    End Sub

    Private Sub crmText()
        Dim intRowIndex As Integer
        intRowIndex = dgContact.SelectedIndex
        ' Shows a 1-based position. With no selection, SelectedIndex is -1, giving "Row 0 of n".
        lblNotesIndex.Text = "Row " + (intRowIndex + 1).ToString + " of " + dgContact.Items.Count.ToString
    End Sub

    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        saveData1()
        saveIndexes()
    End Sub

    ''' <summary>
    ''' When preview is unchecked, the lines are cleared first, so the file keeps only the schema.
    ''' Writing the schema lets the columns be read back with their types.
    ''' </summary>
    Private Sub saveData1()
        If chkPreview.IsChecked = False Then dtLines.Clear()
        dtLines.WriteXml(LocalUserProgramData() + "\" + Name + ".xml", XmlWriteMode.WriteSchema)
    End Sub

    Private Sub saveIndexes()
        saveSearchIndexTable(dtSearchHistory, Path.Combine(LocalUserProgramData(), Name + "_search.xml"))
        Try
            ' Settings are stored as strings under a subkey named after the page. A null checkbox
            ' state gives an empty string, because Nullable.ToString returns empty when there is
            ' no value.
            Dim k As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Name, True)
            If Not k Is Nothing Then
                k.SetValue("accountID", m_accountiD.ToString)
                k.SetValue("filepath", filePath)
                k.SetValue("email", chkAlwaysEmail.IsChecked.ToString)
                k.SetValue("displayprices", chkCurrentOrderDisplayPrices.IsChecked.ToString)
                k.SetValue("preview", chkPreview.IsChecked.ToString)
                k.SetValue("month", chkMonthInterval.IsChecked.ToString)
                k.SetValue("importaddress", chkLoadAddress.IsChecked.ToString)
                k.SetValue("catalog", cmbOrderStatusSelect.SelectedIndex.ToString)
                k.Close()
            Else
                ' When the key is missing, the chain of subkeys is created with CreateSubKey, and
                ' the same values are written there.
                Using k1 As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Using k2 As RegistryKey = k1.CreateSubKey("Beltevex")
                Using k3 As RegistryKey = k2.CreateSubKey(Name)
                k3.SetValue("accountID", m_accountiD.ToString)
                k3.SetValue("filepath", filePath)
                k3.SetValue("email", chkAlwaysEmail.IsChecked.ToString)
                k3.SetValue("displayprices", chkCurrentOrderDisplayPrices.IsChecked.ToString)
                k3.SetValue("preview", chkPreview.IsChecked.ToString)
                k3.SetValue("month", chkMonthInterval.IsChecked.ToString)
                k3.SetValue("importaddress", chkLoadAddress.IsChecked.ToString)
                k3.SetValue("catalog", cmbOrderStatusSelect.SelectedIndex.ToString)
                k3.Close()
                End Using
                End Using
                End Using
            End If
        Catch flaw As Exception
        End Try

        Try
            ' The file is overwritten with at most the first 12 combo items. Empty items also
            ' count toward the 12, so 12 items with 2 empty ones write 10 lines. Because For Each
            ' casts each item to String, an item of another type throws and is caught below.
            If cmbNewItem.Items.Count > 0 Then
                Dim strv As String
                Dim memfile As New IO.StreamWriter(LocalUserProgramData() + "\" + Name + "_items_index99.txt", False)
                Dim i As Integer
                For Each strv In cmbNewItem.Items
                    If strv <> "" Then memfile.WriteLine(strv)
                    i += 1
                    If i = 12 Then Exit For
                Next
                memfile.Close()
            End If
        Catch flaw1 As Exception
        End Try
    End Sub

End Class
