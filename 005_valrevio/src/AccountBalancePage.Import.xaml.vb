' Handles the import side of a customer account page: copying the table behind the selected tab to
' the clipboard, loading and editing the customer's invoice and ship-to addresses, finding the
' account to import against, and loading order lines into dtLines from a pasted table, a
' four-column CSV file or an Excel worksheet. Each import path clears dtLines, fills it, then
' calls importValidateRecords, which fills defaults, looks items and contracts up through service
' channels and marks row errors. The _dateLoadEnabled flag, _toAddressTable, _headerTable and
' m_accountiD are shared across these handlers. Option Compare Text makes the string = and <>
' tests here, such as the tab names and the header check, case-insensitive.
Option Compare Text

Imports System.Data.OleDb
Imports System.IO
Imports System.ServiceModel
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports gartara
Imports pelrirex
Imports mireto
Imports paramo_pro_data


Partial Public Class AccountBalancePage
    Inherits System.Windows.Controls.Page

#Region "import"

    ''' <summary>
    ''' Picks the table by the selected tab's name. The preview and quote tabs copy a table with
    ''' some columns hidden, the three other named tabs copy m_dtData as it is, and any other tab
    ''' copies nothing. Passing True as SetDataObject's second argument keeps the data on the
    ''' clipboard after the application exits.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Dim currentTab As System.Windows.Controls.TabItem = DirectCast(TabControl1.SelectedItem, Controls.TabItem)
        If currentTab.Name = "TabPageOrderPreview" Then
            Dim namelist As DataTable
            namelist = getPreviewTableForCopy()
            Clipboard.SetDataObject(Strings2.TableToString(namelist, True), True)
            Exit Sub
        End If

        If currentTab.Name = "TabPageQuote" Then
            Dim namelist As DataTable
            namelist = getQuoteTableForCopy()
            Clipboard.SetDataObject(Strings2.TableToString(namelist, True), True)
            Exit Sub
        End If

        If currentTab.Name = "TabPageCurrentOrders" Then
            Dim namelist As DataTable
            namelist = m_dtData
            Clipboard.SetDataObject(Strings2.TableToString(namelist, True), True)
            Exit Sub
        End If

        If currentTab.Name = "TabPageOrderHistory" Then
            Dim namelist As DataTable
            namelist = m_dtData
            Clipboard.SetDataObject(Strings2.TableToString(namelist, True), True)
            Exit Sub
        End If

        If currentTab.Name = "TabPageContactLog" Then
            Dim namelist As DataTable
            namelist = m_dtData
            Clipboard.SetDataObject(Strings2.TableToString(namelist, True), True)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Works on a copy of dtLines, so hiding columns here leaves the grid bound to dtLines
    ''' unchanged. Every named column must exist, since Columns("name") returns Nothing for an
    ''' unknown name and setting ColumnMapping on it would throw.
    ''' </summary>
    Private Function getPreviewTableForCopy() As DataTable

        Dim dtlines1 As DataTable = New DataTable
        dtlines1 = dtLines.Copy()

        dtlines1.Columns("WorkOrder").ColumnMapping = MappingType.Hidden
        dtlines1.Columns("OrderTypeID").ColumnMapping = MappingType.Hidden
        dtlines1.Columns("LeadTime").ColumnMapping = MappingType.Hidden
        dtlines1.Columns("DiscountID").ColumnMapping = MappingType.Hidden
        dtlines1.Columns("DiscountCost").ColumnMapping = MappingType.Hidden
        dtlines1.Columns("CurrencySymbol").ColumnMapping = MappingType.Hidden
        dtlines1.Columns("uomID").ColumnMapping = MappingType.Hidden
        dtlines1.Columns("uomMultiple").ColumnMapping = MappingType.Hidden

        Return dtlines1

    End Function

    ''' <summary>
    ''' Same approach as the preview copy, but on m_dtData, which must hold the four quote columns
    ''' named below.
    ''' </summary>
    Private Function getQuoteTableForCopy() As DataTable

        Dim dtlines1 As DataTable = New DataTable
        dtlines1 = m_dtData.Copy

        dtlines1.Columns("StatusID").ColumnMapping = MappingType.Hidden
        dtlines1.Columns("ShipMethodID").ColumnMapping = MappingType.Hidden
        dtlines1.Columns("CurrencySymbol").ColumnMapping = MappingType.Hidden
        dtlines1.Columns("QuotationID").ColumnMapping = MappingType.Hidden

        Return dtlines1

    End Function


    Private Sub Click_DisplayImportAddresses(sender As Object, e As RoutedEventArgs)
        loadImportAddresses()
    End Sub

    ''' <summary>
    ''' When the checkbox is off, the address table, both address boxes and the ship-to list are
    ''' emptied. Otherwise the customer's addresses are reloaded from the database. Any failure is
    ''' logged and not rethrown, so the page stays usable.
    ''' </summary>
    Private Sub loadImportAddresses()

        If chkLoadAddress.IsChecked.GetValueOrDefault = False Then
            _toAddressTable.Clear()
            txtInvoiceAddress.Text = "" : txtShipAddress.Text = ""
            cmbAddressIndexShip.ItemsSource = Nothing
            Exit Sub
        End If

        lblInvoiceAdr.Text = CLabels.InvoiceToAddress()
        lblShippingAdr.Text = CLabels.ShipToAddress()

        Try

            ' Replaces _toAddressTable with a new table. The ID columns are then hidden but stay
            ' available for lookups such as the AddressID match in the ship-to selection handler.
            _toAddressTable = Addresses.loadAddressNoCacheDB(ReportEnums.Source.Customer, m_accountiD)

            _toAddressTable.Columns("AddressID").ColumnMapping = MappingType.Hidden
            _toAddressTable.Columns("IsDefault").ColumnMapping = MappingType.Hidden
            _toAddressTable.Columns("TypeID").ColumnMapping = MappingType.Hidden

            Addresses.ReadType(txtInvoiceAddress, _toAddressTable, "", False, 0, ReportEnums.AddressTypes.InvoiceToAddress)
            ' _dateLoadEnabled is 0 while ShippingSetup fills the ship-to list, so the
            ' SelectionChanged and key handlers that check it return early on changes raised
            ' during the fill. It is set back to 1 afterwards.
            _dateLoadEnabled = 0
            Addresses.ShippingSetup(txtShipAddress, cmbAddressIndexShip, _toAddressTable, "", False)
            _dateLoadEnabled = 1
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Addresses"), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Finds the row whose AddressID equals the selected value and shows that row's address. If no
    ''' row matches, the ship-to text stays as it was.
    ''' </summary>
    Private Sub cmbAddressIndexShip_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        If _dateLoadEnabled = 0 Then Exit Sub

        For i = 0 To _toAddressTable.Rows.Count - 1
            If _toAddressTable.Rows(i)("AddressID") = cmbAddressIndexShip.SelectedValue Then
                Addresses.ReadIndex(txtShipAddress, _toAddressTable, "", False, i)
                Exit For
            End If
        Next

        ' SelectionChanged is a bubbling routed event, so marking it handled stops it reaching the
        ' enclosing TabControl, which would otherwise treat it as a tab change.
        e.Handled = True

    End Sub

    Private Sub Click_DefaultShippAddressUpdate(sender As Object, e As RoutedEventArgs)
        updateDefaultAddress()
    End Sub

    ''' <summary>
    ''' Follows the WCF channel pattern used elsewhere here: Close on success, and Abort in the
    ''' catch, because a faulted channel cannot be closed cleanly. The cursor is reset on both
    ''' paths. With no ship-to selection, CInt(Nothing) sends 0 as the address ID.
    ''' </summary>
    Private Sub updateDefaultAddress()
        Dim client As ICompany = Nothing
        Try
            Me.Cursor = Input.Cursors.Wait

            client = ChannelFactoryC.CreateChannel()
            Dim retn As Boolean

            retn = client.address_updateDefault(ReportEnums.Source.Customer, m_accountiD, CInt(cmbAddressIndexShip.SelectedValue), My.Settings.UserID, m_UserS)

            CType(client, ICommunicationObject).Close()

            Me.Cursor = Input.Cursors.Arrow
            If retn Then
                lblStatus.Text = Strings1.RecordUpdated()
                ' Reloads the addresses so the default flag shown matches the server after the
                ' update.
                loadImportAddresses()
            Else
                lblStatus.Text = StringsE.TrnFailedAtServer()
            End If


        Catch ex As Exception
            Me.Cursor = Input.Cursors.Arrow
            If client IsNot Nothing Then CType(client, ICommunicationObject).Abort()
            Dim strMsgNew As String
            strMsgNew = Title + ",  Error - unable to update"
            ErrorLog.WriteMsg(strMsgNew, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' The guard tests the saved My.Settings.AccountID, not m_accountiD. The dialog is centred on
    ''' the primary screen, for example (1080 - 600) / 2 = 240 for Top. It gets a copy of the
    ''' address table, so edits inside it do not touch _toAddressTable. Addresses reload only when
    ''' the dialog returns True and reports an update.
    ''' </summary>
    Private Sub btnModifyInvoice_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If My.Settings.AccountID = 0 Then Exit Sub

        Dim dlg As New AddressEditWindow

        dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
        dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2
        dlg.m_AccountID = m_accountiD
        dlg.m_AccountName = txtAccountName.Text
        dlg.dtAddresses = _toAddressTable.Copy()
        dlg.AdrIndex = Addresses.getIndex(_toAddressTable, ReportEnums.AddressTypes.InvoiceToAddress)
        dlg.EntityType = ReportEnums.Source.Customer
        dlg.TypeID = ReportEnums.AddressTypes.InvoiceToAddress

        Dim result As Boolean? = dlg.ShowDialog()
        If result = True Then
            If dlg.isUpdated Then
                _toAddressTable.Clear()
                loadImportAddresses()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens the same editor for the ship-to type. The index is taken from the AddressID selected
    ''' in the ship-to list, and the addresses reload under the same condition as for the invoice
    ''' address.
    ''' </summary>
    Private Sub btnModifyShipTo_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If My.Settings.AccountID = 0 Then Exit Sub

        Dim dlg As New AddressEditWindow

        dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
        dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2
        dlg.m_AccountID = m_accountiD
        dlg.m_AccountName = txtAccountName.Text
        dlg.AdrIndex = Addresses.getIndex2(_toAddressTable, CInt(cmbAddressIndexShip.SelectedValue))
        dlg.EntityType = ReportEnums.Source.Customer
        dlg.TypeID = ReportEnums.AddressTypes.ShipToAddress

        Dim result As Boolean? = dlg.ShowDialog()
        If result = True Then
            If dlg.isUpdated Then
                _toAddressTable.Clear()
                loadImportAddresses()
            End If
        End If

    End Sub

    ''' <summary>
    ''' In WPF, Key.Return and Key.Enter are the same enum value, so this test fires on the Enter
    ''' key alone. The account number and user name boxes are cleared first, because
    ''' getImportCustomer tests the account number before the others and must fall through to the
    ''' name search.
    ''' </summary>
    Private Sub KeyDown_GetImportCustomerAccountName(sender As Object, e As KeyEventArgs)
        If _dateLoadEnabled = 0 Then Exit Sub

        If (e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Return) Then
            If txtAccountNameImport.Text.Length = 0 Then Exit Sub
            txtAccountNoImport.Text = ""
            txtUserNameImport.Text = ""
            getImportCustomer()
        End If
    End Sub

    ''' <summary>
    ''' Mode 0 seeds the search dialog with the typed account name. On OK with a non-zero account,
    ''' the user name is loaded with mode 2 only when the dialog's user name box is checked and a
    ''' name came back. Otherwise the account ID is loaded with mode 0.
    ''' </summary>
    Private Sub btnImportAccount_Search_AccountName(sender As Object, e As MouseButtonEventArgs)

        txtUserNameImport.Text = ""
        txtAccountNoImport.Text = ""

        Dim dlg As New AccountIndexDialog(txtAccountNameImport.Text, 0)
        dlg.isCustomer = True

        dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
        dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2

        Dim result As Boolean? = dlg.ShowDialog()
        If result = True Then
            If dlg.retnAccountID = 0 Then Exit Sub

            cmbSearchIndex.Text = ""

            If dlg.chkUserName.IsChecked And dlg.retnUserName.Length > 0 Then
                getHdrPlus(dlg.retnAccountID, dlg.retnUserName, 2)
            Else
                getHdrPlus(dlg.retnAccountID, "", 0)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Same as the account name key handler, but it keeps only the user name so getImportCustomer
    ''' reaches its user name branch.
    ''' </summary>
    Private Sub KeyDown_GetImportCustomerUserName(sender As Object, e As KeyEventArgs)
        If _dateLoadEnabled = 0 Then Exit Sub

        If (e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Return) Then
            If txtUserNameImport.Text.Length = 0 Then Exit Sub
            txtAccountNoImport.Text = ""
            txtAccountNameImport.Text = ""
            getImportCustomer()
        End If
    End Sub

    ''' <summary>
    ''' Mode 1 seeds the dialog with the user name text. The result is handled exactly as in the
    ''' account name search.
    ''' </summary>
    Private Sub btnImportAccount_Search_UserName(sender As Object, e As MouseButtonEventArgs)

        txtAccountNameImport.Text = ""
        txtAccountNoImport.Text = ""

        Dim dlg As New AccountIndexDialog(txtUserNameImport.Text, 1)
        dlg.isCustomer = True

        dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
        dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2

        Dim result As Boolean? = dlg.ShowDialog()
        If result = True Then
            If dlg.retnAccountID = 0 Then Exit Sub

            cmbSearchIndex.Text = ""

            If dlg.chkUserName.IsChecked And dlg.retnUserName.Length > 0 Then
                getHdrPlus(dlg.retnAccountID, dlg.retnUserName, 2)
            Else
                getHdrPlus(dlg.retnAccountID, "", 0)
            End If

        End If

    End Sub

    Private Sub KeyDown_GetImportCustomerAccountNo(sender As Object, e As KeyEventArgs)
        If _dateLoadEnabled = 0 Then Exit Sub

        If (e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Return) Then
            If txtAccountNoImport.Text.Length = 0 Then Exit Sub
            txtAccountNameImport.Text = ""
            txtUserNameImport.Text = ""
            getImportCustomer()
        End If
    End Sub

    ''' <summary>
    ''' The box must be non-empty and a whole number. Converting to Int32 and back normalises the
    ''' text before it seeds the dialog, so "007" is passed as "7".
    ''' </summary>
    Private Sub btnImportAccount_Search_AccountNo(sender As Object, e As MouseButtonEventArgs)
        If txtAccountNoImport.Text.Length = 0 Then
            MessageBox.Show("Enter record", Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            txtAccountNoImport.Focus()
            Exit Sub
        End If

        If isWholeNumber.valid(txtAccountNoImport.Text) = False Then
            Exit Sub
        End If

        txtAccountNameImport.Text = ""
        txtUserNameImport.Text = ""

        Dim dlg As New AccountIndexDialog(CStr(Convert.ToInt32(txtAccountNoImport.Text)), 0)
        dlg.isCustomer = True

        dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
        dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2

        Dim result As Boolean? = dlg.ShowDialog()
        If result = True Then
            If dlg.retnAccountID = 0 Then Exit Sub

            cmbSearchIndex.Text = ""

            If dlg.chkUserName.IsChecked And dlg.retnUserName.Length > 0 Then
                getHdrPlus(dlg.retnAccountID, dlg.retnUserName, 2)
            Else
                getHdrPlus(dlg.retnAccountID, "", 0)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs the same lookup as the verify button when Enter is pressed, unless the address list is
    ''' being filled.
    ''' </summary>
    Private Sub KeyDown_GetImportCustomer(sender As Object, e As KeyEventArgs)
        If _dateLoadEnabled = 0 Then Exit Sub

        If (e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Return) Then
            getImportCustomer()
        End If
    End Sub

    Private Sub btnVerifyAccNameUnique_Click(sender As Object, e As RoutedEventArgs)
        getImportCustomer()
    End Sub

    ''' <summary>
    ''' Precedence: a whole-number account number wins, so "12" calls getHdrPlus(12, "", 0) whatever
    ''' the other boxes hold. Next, a non-empty user name searches by user name with mode 2, as long
    ''' as the account name is not a whole number. Otherwise the account name text searches with
    ''' mode 1. VB's And does not short-circuit, so both tests in the second condition are always
    ''' evaluated.
    ''' </summary>
    Private Sub getImportCustomer()

        If isWholeNumber.valid(txtAccountNoImport.Text) Then
            getHdrPlus(Convert.ToInt32(txtAccountNoImport.Text), "", 0)
        ElseIf txtUserNameImport.Text.Length > 0 And Not isWholeNumber.valid(txtAccountNameImport.Text) Then
            getHdrPlus(0, txtUserNameImport.Text, 2)
        Else
            getHdrPlus(0, txtAccountNameImport.Text, 1)
        End If
    End Sub

    Private Sub btnImportFile_Click(sender As Object, e As RoutedEventArgs)

        ' Importing needs a loaded account, because contract checks and pricing use m_accountiD.
        If m_accountiD <= 0 Then Exit Sub

        Dim dlg As New soe_import_records_select
        dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
        dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2
        dlg.ShowDialog()
        If dlg.DialogResult = True Then
            ' Each import clears the lines only once it has data to load, so an import replaces the
            ' order lines and does not add to them, and a cancelled or unreadable file leaves them.
            ' findTotalValue runs even if the import failed or was cancelled.
            If dlg.chk1.IsChecked Then
                ' The options are tested in order chk1, chk3, chk4, so only the first one checked
                ' is used.
                addPasteEntries(dlg.dtPaste)
            ElseIf dlg.chk3.IsChecked Then
                mnuMnuItemQtyPrice()
            ElseIf dlg.chk4.IsChecked Then
                mnuImport_Excel4Col(dlg.txtWorkSheetName.Text)
            End If

            findTotalValue()

        End If
    End Sub


    ''' <summary>
    ''' Copies the first four values of each pasted row into dtLines. LoadDataRow places them by
    ''' position into dtLines' first four columns. BeginLoadData suspends notifications, index
    ''' maintenance and constraints during the load, and the Finally block restores them even if a
    ''' row fails. The False argument leaves the loaded rows unaccepted. A source table with fewer
    ''' than four columns throws, and the error is logged.
    ''' </summary>
    Private Sub addPasteEntries(dt As DataTable)

        Try
            dtLines.Clear()
            Dim dtr As DataRow
            Dim ra1 As Object()
            dtLines.BeginLoadData()
            Try
                For Each dtr In dt.Rows
                    ra1 = {dtr(0), dtr(1), dtr(2), dtr(3)}
                    dtLines.LoadDataRow(ra1, False)
                Next
            Finally
                dtLines.EndLoadData()
            End Try

            importValidateRecords()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Title), ex, False)
        End Try
    End Sub

    Private Sub mnuMnuItemQtyPrice()

        ' The discount for each line comes from the first header row during validation, so nothing
        ' is imported until a header is loaded.
        If _headerTable.Rows.Count = 0 Then Exit Sub

        Dim openFileDialog1 As New Microsoft.Win32.OpenFileDialog
        openFileDialog1.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
        ' FilterIndex is 1-based, so 2 preselects the csv filter.
        openFileDialog1.FilterIndex = 2
        If openFileDialog1.ShowDialog() = True Then

            Try
                Dim SR As StreamReader
                SR = New StreamReader(openFileDialog1.OpenFile())
                If SR Is Nothing Then
                    MessageBox.Show("No data loaded", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If
                Dim tData As String
                tData = SR.ReadToEnd()
                SR.Close()

                Dim pattern As String
                Dim matches As MatchCollection
                pattern = ""
                ' With Multiline, ^ and $ match at each line, so each match is one line of exactly
                ' four comma-separated fields. Lines with more or fewer commas are dropped without
                ' notice, and quoted fields that contain commas do not match.
                pattern = "^([^,]*),([^,]*),([^,]*),([^,]*)$"
                matches = Regex.Matches(tData, pattern, RegexOptions.Multiline)
                If matches.Count = 0 Then
                    MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If

                dtLines.Clear()
                dtLines.BeginLoadData()
                For Each FoundMatch As System.Text.RegularExpressions.Match In matches
                    ' This skips a header line. Under Option Compare Text, "itemnumber" or
                    ' "ITEMNUMBER" in the first field is also skipped.
                    If FoundMatch.Groups(1).Value <> "ItemNumber" Then
                        Dim ra1 As Object()
                        ra1 = {FoundMatch.Groups(1).Value, FoundMatch.Groups(2).Value, FoundMatch.Groups(3).Value, FoundMatch.Groups(4).Value}
                        dtLines.LoadDataRow(ra1, False)
                    End If
                Next
                dtLines.EndLoadData()

                importValidateRecords()
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Title), ex, False)
            End Try
        End If

        ' Runs after a cancelled file dialog as well, but the early Exit Sub paths above skip it.
        setLineEditTextPositions()
    End Sub

    ''' <summary>
    ''' The .xlsx default uses the ACE provider, and names ending in ".xls" switch to Jet 4.0.
    ''' EndsWith is case-sensitive here, because Option Compare does not apply to String methods.
    ''' HDR=YES treats the first sheet row as column names, and MAXSCANROWS sets how many rows Jet
    ''' scans to guess column types.
    ''' </summary>
    Private Sub mnuImport_Excel4Col(worksheetname As String)

        Dim conStr As String

        Try
            Dim openFileDialog1 As New Microsoft.Win32.OpenFileDialog
            openFileDialog1.Filter = "2003 Excel files (*.xls)|*.xls|Excel files (*.xlsx)|*.xlsx|All files (*.*)|*.*"
            openFileDialog1.FilterIndex = 2

            If openFileDialog1.ShowDialog() = True Then
                conStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & openFileDialog1.FileName & ";Persist Security Info=False;Extended Properties=""Excel 12.0 Xml;HDR=YES"";"
                If openFileDialog1.FileName.EndsWith(".xls") Then
                    conStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & openFileDialog1.FileName & ";Extended Properties=""Excel 8.0;HDR=YES;MAXSCANROWS=16;"";"
                End If
                Using xconn As New OleDbConnection(conStr)
                ' Removing "]" keeps the sheet name from closing the bracket early, and "$"
                ' selects the whole sheet, so "Sheet1" becomes Select * from [Sheet1$]. If() turns
                ' a Nothing name into "".
                Dim xcmd As New OleDbDataAdapter("Select * from [" & If(worksheetname, "").Replace("]", "") & "$]", xconn)
                xconn.Open()
                dtLines.Clear()
                ' Fill matches sheet columns to dtLines columns by header name. By default, a
                ' header with no matching column is added to dtLines as a new column.
                xcmd.Fill(dtLines)
                End Using
                ' On an exception the method exits before setLineEditTextPositions.
                importValidateRecords()
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Title), ex, False)
            Exit Sub
        End Try

        setLineEditTextPositions()

    End Sub

    ''' <summary>
    ''' Uses one service channel for all rows. The channel is aborted and the exception rethrown on
    ''' any failure, so the calling import method logs it, and it is closed after the loop on
    ''' success. Errors are stored with SetColumnError on the row, so they show against the cell.
    ''' intError counts only item numbers that were not found, not contract, quantity or price
    ''' errors.
    ''' </summary>
    Private Sub importValidateRecords()

        Dim client As IOperations = ChannelFactoryOp.CreateChannel()
        Dim dtItem As DataTable
        Dim intCount As Integer
        Dim intError As Integer

        dtItem = New DataTable

        Try
        For Each dtr As DataRow In dtLines.Rows
            intCount += 1
            dtr("PriceType") = "Import"
            If IsDBNull(dtr("ContractNo")) Then
                dtr("ContractNo") = ""
            End If
            If IsDBNull(dtr("ItemNumber")) Then
                dtr("ItemNumber") = ""
            End If
            If IsDBNull(dtr("Description")) Then
                dtr("Description") = ""
            End If
            If IsDBNull(dtr("Quantity")) Then
                dtr("Quantity") = 0
            End If
            If IsDBNull(dtr("UnitPrice")) Then
                dtr("UnitPrice") = 0
            End If
            If IsDBNull(dtr("LeadTime")) Then
                dtr("LeadTime") = 1
            End If
            If IsDBNull(dtr("Unit")) Then
                dtr("Unit") = ""
            End If
            ' Math.Round on a Decimal rounds half to even, so a header discount of 12.345 becomes
            ' 12.34 and 12.355 becomes 12.36.
            dtr("ItemDiscount") = Math.Round(Convert.ToDecimal(_headerTable.Rows(0)("Discount")), 2)
            dtr("OrderTypeID") = 1

            ' Looks the item up by number. Zero rows marks the line invalid, and one row fills it
            ' from the item. With more than one row, the line keeps its imported values.
            dtItem = client.ItemHeader(dtr("ItemNumber").ToString(), False, My.Settings.UserID, m_UserS).Copy()

            If dtItem.Rows.Count = 0 Then ' invalid Item Number 
                intError += 1
                dtr.SetColumnError("ItemNumber", "Invalid ItemNo")
                dtr("uomID") = 0
                dtr("uomMultiple") = 1
                ' Wraps unknown values in asterisks, so "AB12" becomes "*AB12*".
                dtr("ItemNumber") = "*" + dtr("ItemNumber").ToString() + "*"
                dtr("Description") = "*" + dtr("Description").ToString() + "*"
            ElseIf dtItem.Rows.Count = 1 Then
                dtr("uomID") = dtItem.Rows(0)("uomID")
                dtr("uomMultiple") = 1
                dtr("LeadTime") = dtItem.Rows(0)("DefaultLeadTime")
                dtr("Description") = dtItem.Rows(0)("ItemDesc")
                If Convert.ToBoolean(dtItem.Rows(0)("Discontinued")) Then
                    ' Only the description gets a leading "*" for a discontinued item. The item
                    ' number is left unchanged.
                    dtr("Description") = "*" + dtr("Description").ToString()
                End If
                dtr("Unit") = dtItem.Rows(0)("Unit")
                If Convert.ToBoolean(dtItem.Rows(0)("NonStock")) Then
                    ' OrderTypeID stays 1 unless the item is non-stock, which makes it 4.
                    dtr("OrderTypeID") = 4
                End If
            End If

            ' A valid contract overrides the item lookup. Price, item, description, lead time and
            ' unit of measure come from the contract, and the discount is zeroed. Setting an empty
            ' column error clears any invalid-item mark, but intError keeps the count already
            ' added for it.
            If dtr("ContractNo").ToString() <> "" Then
                dtItem = Functions1.SalesContractNoVerify(m_accountiD, dtr("ContractNo").ToString()).Copy()
                If dtItem.Rows.Count = 0 Then       'Invalid contract number
                    dtr.SetColumnError("ContractNo", "No valid Contract found")
                ElseIf dtItem.Rows.Count = 1 Then       ' Add item and set Price = contract Price
                    dtr.SetColumnError("ItemNumber", "")
                    dtr("UnitPrice") = dtItem.Rows(0)("UnitPrice")
                    dtr("ItemNumber") = dtItem.Rows(0)("ItemNumber")
                    dtr("Description") = dtItem.Rows(0)("ItemDesc")
                    dtr("LeadTime") = dtItem.Rows(0)("LeadTime")
                    dtr("ItemDiscount") = 0
                    dtr("uomID") = dtItem.Rows(0)("uomID")
                    dtr("uomMultiple") = dtItem.Rows(0)("uomMultiple")
                End If
            End If

            ' The quantity is checked as trimmed text, so a value such as " 5 " passes and "2.5"
            ' is marked.
            If Not isWholeNumber.valid(dtr("Quantity").ToString().Trim()) Then
                dtr.SetColumnError("Quantity", " Qty not a whole number")
            End If
            If Convert.ToDecimal(dtr("UnitPrice")) = 0 Then
                dtr.SetColumnError("UnitPrice", "Unit Price must be specified")
            End If
        Next
        Catch
            CType(client, ICommunicationObject).Abort()
            Throw
        End Try

        CType(client, ICommunicationObject).Close()

        ' Reports the row count and the number of item numbers not found, for example "Import
        ' Records: 10   Invalid Items: 2".
        lblStatus.Text = "Import Records: " + intCount.ToString + "   Invalid Items: " + intError.ToString

    End Sub

#End Region

End Class
