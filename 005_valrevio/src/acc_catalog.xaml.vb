' Code-behind for a page that edits contract rows held in dtContracts and shows them as grid
' cells. Textbox, combo and delete-button cells carry DataTable row and column indices in their
' Tag. Their handlers use those indices to write edits straight into dtContracts and to colour the
' cells they change. UpdateContract and deleteRecord send a single row to the service through
' ContractUpdate. The import path loads CSV or Excel rows into the cleared table, then runs
' validation and shows a per-column error summary. Option Compare Text makes every string
' comparison here case-insensitive, including the ledger codes, the header check and the type
' names.
Option Compare Text

Imports System.ServiceModel
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Controls.DataVisualization.Charting
Imports paramo_functions_shared
Imports mireto
Imports pelrirex
Imports valrevio.wpfGridSort
Imports cs_functions.Functions
Imports gartara
Imports additional_functions_contr.Functions1
Imports paramo_pro_base_lib.HelperMethods


Partial Public Class AccountPage
    Inherits Page

    ''' <summary>
    ''' Account identifier passed with the contract number to SalesContractNoVerify when an SL row
    ''' is updated.
    ''' </summary>
    Dim m_accountID As Integer

    ''' <summary>
    ''' Returns 99 when the server accepts the update, 33 when an SL contract number already belongs
    ''' to another item, and 0 when the server rejects the update or an exception is logged.
    ''' </summary>
    Private Function UpdateContract(ByVal tablerow) As Integer
        Try
            Dim TransactionID As Integer
            Dim ContractNo As String
            Dim MinQuantity As Integer
            Dim LeadTime As Integer
            Dim UnitPrice As Decimal
            Dim uomID As Integer
            Dim DefaultContract As Boolean
            Dim DC As Integer

            ' tablerow is a position in dtContracts.Rows. The late-bound conversions below throw
            ' on a DBNull cell, and the outer Catch logs that.
            Dim myRow As DataRow = dtContracts.Rows(tablerow)
            TransactionID = myRow("TransactionID")
            ContractNo = myRow("ContractNo")
            MinQuantity = myRow("MinQuantity")
            LeadTime = myRow("LeadTime")
            UnitPrice = myRow("UnitPrice")
            uomID = myRow("uomID")

            ' Only PL rows read DefaultContract, so SL updates always send False.
            DefaultContract = False
            DC = 0
            If m_Ledger = "PL" Then
                DefaultContract = myRow("DefaultContract")
            End If

            ' For SL, a non-empty contract number is checked first. If SalesContractNoVerify
            ' returns a row for item B200 while this row is A100, the user is told and 33 is
            ' returned before any service call. A match on A100 itself passes.
            If m_Ledger = "SL" Then
                If ContractNo.Length > 0 Then
                    Dim dtcvcr As DataTable = SalesContractNoVerify(m_accountID, ContractNo)
                    If dtcvcr.Rows.Count > 0 Then
                        If dtcvcr.Rows(0)("ItemNumber") <> myRow("ItemNumber") Then
                            MessageBox.Show("Contract No in use with ItemNo: " + dtcvcr.Rows(0)("ItemNumber"), Title, MessageBoxButton.OK, MessageBoxImage.Information)
                            Return 33
                        End If
                    End If
                End If
            End If

            ' The wait cursor covers the service call. It is restored below, or in the Catch if
            ' anything throws.
            Me.Cursor = System.Windows.Input.Cursors.Wait
            ' A new channel is used for each call. It is closed on success and aborted on failure,
            ' and the exception is rethrown to the outer Catch, which logs it.
            Dim ChannelFactory = ChannelFactoryS.CreateChannel()
            Try
                UpdateContract = ChannelFactory.ContractUpdate(TransactionID, 0, ContractNo, MinQuantity, UnitPrice, LeadTime, DefaultContract, m_Ledger, uomID, "update", My.Settings.UserID, m_UserS)
                CType(ChannelFactory, ICommunicationObject).Close()
            Catch
                CType(ChannelFactory, ICommunicationObject).Abort()
                Throw
            End Try
            Me.Cursor = System.Windows.Input.Cursors.Arrow
            ' 99 is the success code. LastUpdated is stamped locally, and AcceptChanges clears the
            ' row's Modified state so the row counts as unchanged.
            If UpdateContract = 99 Then
                myRow("LastUpdated") = Now()
                txtRowCount.Text = Strings1.RecordUpdated
                myRow.AcceptChanges()
            Else
                txtRowCount.Text = StringsE.TrnFailedAtServer
                Return 0
            End If
            ' This replaces the plain message set above with one naming the item. The function
            ' then returns 99.
            txtRowCount.Text = Strings1.RecordUpdated(CStr(myRow("ItemNumber")))

        Catch ex As Exception
            ' On any exception the cursor is reset and the error logged. The function returns
            ' whatever value it held, which is 0 unless the service call had already assigned one.
            Me.Cursor = System.Windows.Input.Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Me.Title), ex, False)
        End Try
    End Function

    Private Function getContentTextbox(ByVal row As Integer,
                                       ByVal col As Integer,
                                       ByVal Text As String,
                                       ByVal tablerow As Integer,
                                       ByVal tablecol As Integer,
                                       ByVal HorizontalAlignment As HorizontalAlignment,
                                       ByVal HorizontalContentAlignment As HorizontalAlignment) As TextBox

        Dim TextBox As New TextBox
        ' The two-element Tag {tablerow, tablecol} is how TextBoxEditMode_MouseLeave finds the
        ' dtContracts cell that this box edits.
        Dim myTag(1) As Integer
        myTag(0) = tablerow
        myTag(1) = tablecol

        TextBox.IsUndoEnabled = False
        TextBox.Text = Text
        TextBox.Tag = myTag
        TextBox.ToolTip = Strings1.StatusUpdate
        TextBox.Foreground = Brushes.DarkBlue
        TextBox.Background = Brushes.Transparent
        TextBox.HorizontalContentAlignment = Windows.HorizontalAlignment.Stretch
        AddHandler TextBox.MouseEnter, AddressOf RGrid.TextBoxEditMode_MouseEnter
        ' Edits are committed to the table when the mouse leaves the box, not on each keystroke.
        AddHandler TextBox.MouseLeave, AddressOf TextBoxEditMode_MouseLeave
        TextBox.Margin = New System.Windows.Thickness(8, 0, 8, 0)
        TextBox.TextWrapping = Windows.TextWrapping.NoWrap
        TextBox.BorderBrush = Brushes.LightBlue
        TextBox.BorderThickness = New Thickness(0)
        TextBox.HorizontalAlignment = HorizontalAlignment
        ' The parameter value replaces the Stretch assigned earlier.
        TextBox.HorizontalContentAlignment = HorizontalContentAlignment
        TextBox.VerticalContentAlignment = VerticalAlignment.Center
        TextBox.VerticalAlignment = VerticalAlignment.Center
        Grid.SetRow(TextBox, row)
        Grid.SetColumn(TextBox, col)
        Return TextBox

    End Function

    Private Function getContentComboBox(ByVal row As Integer, ByVal col As Integer, ByVal SelectedValue As Integer, ByVal tablerow As Integer, ByVal tablecol As Integer) As ComboBox
        Dim cmbBox As New ComboBox
        Dim myTag(1) As Integer
        myTag(0) = tablerow
        myTag(1) = tablecol
        cmbBox.Tag = myTag
        cmbBox.ToolTip = Strings1.StatusUpdate
        ' FindResource throws if the cmbUoM_CombinedDisplay template key cannot be resolved from
        ' this page.
        cmbBox.ItemTemplate = Me.FindResource("cmbUoM_CombinedDisplay")
        ' With uomID as the value path, SelectedValue is the integer uomID of the row in
        ' _uomTable.
        cmbBox.SelectedValuePath = "uomID"
        cmbBox.SelectedValue = SelectedValue
        cmbBox.ItemsSource = _uomTable.DefaultView
        cmbBox.Background = Brushes.Transparent
        ' The handler is attached after the initial value and items are set, so the starting
        ' selection does not mark the row as changed.
        AddHandler cmbBox.SelectionChanged, AddressOf cmbUnit_SelectionChanged
        cmbBox.HorizontalContentAlignment = Windows.HorizontalAlignment.Stretch
        cmbBox.Margin = New Thickness(5, 0, 5, 0)
        cmbBox.BorderBrush = Brushes.Transparent
        cmbBox.BorderThickness = New Thickness(0)
        Grid.SetRow(cmbBox, row)
        Grid.SetColumn(cmbBox, col)
        Return cmbBox
    End Function

    Private Sub cmbUnit_SelectionChanged(ByVal sender As Object, ByVal e As Windows.Controls.SelectionChangedEventArgs)
        Dim myCombo As ComboBox = e.Source
        Dim myTag As Array = myCombo.Tag
        Dim myNewValue = myCombo.SelectedValue

        ' Only the row index from the Tag is used, because the column is always uomID. The table
        ' is updated only when the selection differs from the stored value.
        If myNewValue <> dtContracts.Rows(myTag(0))("uomID") Then
            myCombo.Background = Brushes.LightGreen
            myCombo.ToolTip = Strings1.StatusPreview
            dtContracts.Rows(myTag(0))("uomID") = myCombo.SelectedValue
        End If

        ' Marking the event handled stops it bubbling to parent elements.
        e.Handled = True
    End Sub

    Private Sub TextBoxEditMode_MouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim myTextbox As TextBox = e.Source
        myTextbox.BorderBrush = Brushes.Transparent
        myTextbox.BorderThickness = New Thickness(0)
        Dim myTag As Array = myTextbox.Tag
        Dim tablerow As Integer = myTag(0)
        Dim tablecol As Integer = myTag(1)

        ' Guards the indexing below when the table has been emptied, for example by the Clear at
        ' the start of an import.
        If dtContracts.Rows.Count = 0 Then Exit Sub

        Dim myValue As Decimal
        ' The branch is chosen from the runtime type of the current cell value, not of the column.
        ' A DBNull cell matches none of the three names.
        Dim em_DataType = dtContracts.Rows(tablerow)(tablecol).GetType.ToString
        If em_DataType = "System.Decimal" Then
            ' On invalid decimal text the cell turns yellow with an invalid-value tooltip, and the
            ' table keeps its old value.
            If verifyDecimal.valid(myTextbox.Text, myValue) = False Then
                myTextbox.Background = Brushes.Yellow
                myTextbox.ToolTip = Strings1.ToolTipInvalidValue
                e.Handled = True
                Exit Sub
            End If
        ElseIf em_DataType = "System.Int32" Then
            ' Text that is not a whole number leaves an Int32 cell unchanged, with no visual mark.
            If isWholeNumber.valid(myTextbox.Text) = False Then
                Exit Sub
            End If
            ' The integer is held in the Decimal myValue so the comparison below serves both
            ' numeric types. For example, typing "7" over a LeadTime of 5 writes 7 and turns the
            ' cell green.
            myValue = Convert.ToInt32(myTextbox.Text)
        ElseIf em_DataType = "System.String" Then
            ' Under Option Compare Text, changing only the letter case ("abc" to "ABC") counts as
            ' equal, so it is not written back.
            If myTextbox.Text <> dtContracts.Rows(tablerow)(tablecol) Then
                dtContracts.Rows(tablerow)(tablecol) = myTextbox.Text
                myTextbox.Background = Brushes.LightGreen
                myTextbox.ToolTip = Strings1.StatusPreview
            End If
            myTextbox.BorderBrush = Brushes.Transparent
            myTextbox.BorderThickness = New Thickness(0)
            e.Handled = True
            Exit Sub
        End If

        ' Numeric comparison: "12.50" typed over a stored 12.5 is equal, so nothing changes and
        ' the cell keeps its colour.
        If myValue <> dtContracts.Rows(tablerow)(tablecol) Then
            dtContracts.Rows(tablerow)(tablecol) = myValue
            myTextbox.Background = Brushes.LightGreen
            myTextbox.ToolTip = Strings1.StatusPreview
        End If

        myTextbox.BorderBrush = Brushes.Transparent
        myTextbox.BorderThickness = New Thickness(0)
        e.Handled = True
    End Sub

    Private Function getDeleteBtn(ByVal row As Integer, ByVal col As Integer, ByVal linkrow As Integer, ByVal isImport As Boolean) As Button
        Dim btn As New Button
        btn.Style = Me.FindResource(ToolBar.ButtonStyleKey)
        Dim myImage As New Image
        Dim fileURI As String
        ' isImport selects only the image and the tooltip. Both variants use the same click
        ' handler.
        If isImport = True Then
            fileURI = "pack://application:,,,/pelrirex;component/images/delete_16_d.png"
            btn.ToolTip = Strings1.ToolTipRemoveFromPreview
        Else
            fileURI = "pack://application:,,,/pelrirex;component/images/Delete.png"
            btn.ToolTip = Strings1.ToolTipDeleteThisRecord
        End If
        myImage.Source = TryCast(New ImageSourceConverter().ConvertFromString(fileURI), ImageSource)
        myImage.Stretch = Stretch.None
        btn.Content = myImage
        ' The Tag holds the dtContracts row index that btnDeleteContract_Click deletes.
        btn.Tag = linkrow
        AddHandler btn.Click, AddressOf btnDeleteContract_Click
        btn.Margin = New Thickness(5, 0, 5, 0)
        btn.Padding = New Thickness(8, 0, 8, 0)
        btn.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        btn.VerticalAlignment = Windows.VerticalAlignment.Stretch
        Grid.SetRow(btn, row)
        Grid.SetColumn(btn, col)
        Return btn
    End Function

    Private Sub btnDeleteContract_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim myButton As Button = e.Source
        Dim linkRow As Integer = myButton.Tag
        Dim NewRecord As Boolean = False
        ' A TransactionID of zero or less marks a row never saved to the server. That flag is
        ' passed on to setCatalogContent.
        If dtContracts.Rows(linkRow)("TransactionID") <= 0 Then NewRecord = True
        ' If the server delete fails, the local row is kept.
        If deleteRecord(dtContracts.Rows(linkRow)("TransactionID")) = False Then Exit Sub
        Dim delRow As DataRow = dtContracts.Rows(linkRow)
        ' Delete detaches a row in Added state. Any other row is marked Deleted, and AcceptChanges
        ' then removes it. Either way later rows shift position, so the indices held in other
        ' cells' Tags no longer match until setCatalogContent runs.
        delRow.Delete()
        If delRow.RowState <> DataRowState.Detached Then delRow.AcceptChanges()
        setCatalogContent(False, NewRecord)
        txtRowCount.Text = Strings1.RecordsFound(dtContracts.Rows.Count)
    End Sub

    Private Function deleteRecord(ByVal TransactionID As Integer) As Boolean
        Try

            ' Unsaved rows need no server call and count as deleted.
            If TransactionID <= 0 Then Return True

            Dim ChannelFactory = ChannelFactoryS.CreateChannel()
            Dim intResult As Integer
            Try
                ' The same ContractUpdate call is used with the "delete" action. Apart from the
                ' identifiers and the ledger, the arguments are empty or zero.
                intResult = ChannelFactory.ContractUpdate(TransactionID, 0, "", 0, 0, 0, False, m_Ledger, 0, "delete", My.Settings.UserID, m_UserS)
                CType(ChannelFactory, ICommunicationObject).Close()
            Catch
                CType(ChannelFactory, ICommunicationObject).Abort()
                Throw
            End Try
            ' Any non-zero result is accepted here, whereas UpdateContract treats only 99 as
            ' success.
            If intResult = 0 Then
                txtRowCount.Text = StringsE.TrnFailedAtServer
                Return False
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToDelete(Me.Title), ex, False)
            Return False
        End Try
        Return True

    End Function

    Private Sub setErrorStatus()

        Dim rowsWithErrors = 0
        Dim totalErrorCount = 0

        Dim colError_Itemnumber = 0
        Dim colError_UnitPrice = 0
        Dim colError_MinQuantity = 0
        Dim colError_LeadTime = 0
        Dim colError_ContractNo = 0

        For i = 0 To dtContracts.Rows.Count - 1
            If dtContracts.Rows(i).HasErrors Then
                rowsWithErrors = rowsWithErrors + 1
                ' Under Option Compare Text, > "" is true for any non-empty error text, so each
                ' flagged column counts once per row.
                If dtContracts.Rows(i).GetColumnError("ItemNumber") > "" Then colError_Itemnumber = colError_Itemnumber + 1
                If dtContracts.Rows(i).GetColumnError("UnitPrice") > "" Then colError_UnitPrice = colError_UnitPrice + 1
                If dtContracts.Rows(i).GetColumnError("MinQuantity") > "" Then colError_MinQuantity = colError_MinQuantity + 1
                If dtContracts.Rows(i).GetColumnError("LeadTime") > "" Then colError_LeadTime = colError_LeadTime + 1
                If dtContracts.Rows(i).GetColumnError("ContractNo") > "" Then colError_ContractNo = colError_ContractNo + 1
            End If
        Next

        Dim dispColError_LeadTime = ""
        ' A column's segment appears only when it has at least one error.
        If colError_LeadTime > 0 Then
            dispColError_LeadTime = "   LeadTime: " + (colError_LeadTime.ToString)
        End If
        Dim dispColError_MinQuantity = ""
        If colError_MinQuantity > 0 Then
            dispColError_MinQuantity = "   Min Qty: " + (colError_MinQuantity.ToString)
        End If
        Dim dispColError_UnitPrice = ""
        If colError_UnitPrice > 0 Then
            dispColError_UnitPrice = "   Unit Price: " + (colError_UnitPrice.ToString)
        End If
        Dim dispColError_ItemNumber = ""
        If colError_Itemnumber > 0 Then
            dispColError_ItemNumber = "   ItemNumber: " + (colError_Itemnumber.ToString)
        End If
        Dim dispColError_ContractNo = ""
        If colError_ContractNo > 0 Then
            dispColError_ContractNo = "   ContractNo: " + (colError_ContractNo.ToString)
        End If

        ' For 3 rows where two have UnitPrice errors and one also has a LeadTime error, this reads
        ' "Records Validated: 3   Column Errors -    Unit Price: 2   LeadTime: 1".
        txtRowCount.Text = "Records Validated: " + (dtContracts.Rows.Count.ToString) + "   Column Errors - " + dispColError_ContractNo +
                                dispColError_ItemNumber +
                                dispColError_UnitPrice +
                                dispColError_MinQuantity +
                                dispColError_LeadTime
    End Sub

    Private Sub btnImportFile_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim nWindow As New acc_catalog_import_select
        ' Centres the dialog on the primary screen before it is shown modally.
        nWindow.Top = (SystemParameters.PrimaryScreenHeight - nWindow.Height) / 2
        nWindow.Left = (SystemParameters.PrimaryScreenWidth - nWindow.Width) / 2
        nWindow.ShowDialog()

        ' DialogResult is a nullable Boolean. Nothing or False skips the import.
        If nWindow.DialogResult = True Then
            ' The table is cleared first so the imported rows replace the ones shown. The page is
            ' then switched to import mode, and paging is hidden.
            dtContracts.Clear()
            setCatalogContent(True, False)
            PageCountVisibility(False)
            ' The first checked option wins. If none is checked, no rows load, but validation and
            ' the summary still run.
            If nWindow.chk1.IsChecked Then
                mnuItemNumberDescriptioUnitPrice()
            ElseIf nWindow.chk2.IsChecked Then
                mnuItemNumberDescriptioContractNoUnitPrice()
            ElseIf nWindow.chk4.IsChecked Then
                mnuImport_Excel4Col(nWindow.txtWorkSheetName.Text)
            End If
            ' Imported rows are validated and summarised, and only then is saving enabled.
            validateImports(True)
            setErrorStatus()
            btnImportSave.IsEnabled = True
        End If

    End Sub

    Private Sub mnuItemNumberDescriptioUnitPrice()

        ' Nothing is imported while _headerTable has no rows.
        If _headerTable.Rows.Count = 0 Then Exit Sub

        Dim openDlg As New Microsoft.Win32.OpenFileDialog

        openDlg.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
        ' FilterIndex is 1-based, so 2 preselects the csv filter.
        openDlg.FilterIndex = 2

        If openDlg.ShowDialog = True Then
            Dim myStreamReader As System.IO.StreamReader
            Try
                myStreamReader = New System.IO.StreamReader(openDlg.OpenFile())
                If myStreamReader Is Nothing Then
                    MessageBox.Show("No data loaded ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If
                Dim Content = myStreamReader.ReadToEnd

                myStreamReader.Close()

                ' Each line must hold exactly three comma-separated fields with no quoting. Fields
                ' may be empty, and "\r?" accepts CRLF line endings under Multiline mode. Lines
                ' with any other field count are silently skipped.
                Dim csvValidChars = "^([^,\r\n]*),([^,\r\n]*),([^,\r\n]*)\r?$"


                ' If no line matches the pattern at all, the user is told and the table stays
                ' empty.
                If System.Text.RegularExpressions.Regex.Matches(Content, csvValidChars, Text.RegularExpressions.RegexOptions.Multiline).Count = 0 Then
                    MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If

                ' BeginLoadData suspends notifications, index maintenance and constraints during
                ' the bulk load. The Finally always restores them, and a constraint failure raised
                ' by EndLoadData reaches the outer Catch.
                dtContracts.BeginLoadData()
                Try

                For Each match As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(Content, csvValidChars, Text.RegularExpressions.RegexOptions.Multiline)
                    ' A first field of "ItemNumber", in any letter case, marks the header line and
                    ' is skipped.
                    If match.Groups(1).Value <> "ItemNumber" Then
                        If m_Ledger = "SL" Then
                            ' SL rows have four values with an empty third slot, while PL rows
                            ' gain a leading 0. "A100,Widget,12.50" becomes
                            ' {"A100","Widget","","12.50"} for SL. Passing False leaves the loaded
                            ' rows as pending changes.
                            Dim targetSLRow As Object() = {match.Groups(1).Value, match.Groups(2).Value, "", match.Groups(3).Value}
                            dtContracts.LoadDataRow(targetSLRow, False)
                        ElseIf m_Ledger = "PL" Then
                            Dim targetPLRow As Object() = {0, match.Groups(1).Value, match.Groups(2).Value, "", match.Groups(3).Value}
                            dtContracts.LoadDataRow(targetPLRow, False)
                        End If
                    End If
                Next

                Finally
                    dtContracts.EndLoadData()
                End Try

            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Me.Title), ex, False)
            End Try
        End If
    End Sub

    Private Sub mnuItemNumberDescriptioContractNoUnitPrice()

        If _headerTable.Rows.Count = 0 Then Exit Sub

        Dim openDlg As New Microsoft.Win32.OpenFileDialog

        openDlg.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
        openDlg.FilterIndex = 2

        If openDlg.ShowDialog = True Then
            Dim myStreamReader As System.IO.StreamReader
            Try

                myStreamReader = New System.IO.StreamReader(openDlg.OpenFile())
                If myStreamReader Is Nothing Then
                    MessageBox.Show("No data loaded ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If
                Dim Content = myStreamReader.ReadToEnd

                myStreamReader.Close()

                ' This is the same pattern as the three-field import, but with four fields per
                ' line.
                Dim csvValidChars = "^([^,\r\n]*),([^,\r\n]*),([^,\r\n]*),([^,\r\n]*)\r?$"


                If System.Text.RegularExpressions.Regex.Matches(Content, csvValidChars, Text.RegularExpressions.RegexOptions.Multiline).Count = 0 Then
                    MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If

                dtContracts.BeginLoadData()
                Try

                For Each match As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(Content, csvValidChars, Text.RegularExpressions.RegexOptions.Multiline)
                    If match.Groups(1).Value <> "ItemNumber" Then
                        If m_Ledger = "SL" Then
                            ' The third field now fills the slot that the three-field import
                            ' leaves empty. "A100,Widget,C-7,12.50" becomes
                            ' {"A100","Widget","C-7","12.50"} for SL.
                            Dim targetRowSL As Object() = {match.Groups(1).Value, match.Groups(2).Value, match.Groups(3).Value, match.Groups(4).Value}
                            dtContracts.LoadDataRow(targetRowSL, False)
                        ElseIf m_Ledger = "PL" Then
                            Dim targetRowPL As Object() = {0, match.Groups(1).Value, match.Groups(2).Value, match.Groups(3).Value, match.Groups(4).Value}
                            dtContracts.LoadDataRow(targetRowPL, False)
                        End If
                    End If
                Next

                Finally
                    dtContracts.EndLoadData()
                End Try

            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Me.Title), ex, False)
            End Try
        End If
    End Sub

    Private Sub mnuImport_Excel4Col(ByVal worksheetname As String)

        Try


            Dim openDlg As New Microsoft.Win32.OpenFileDialog

            openDlg.Filter = "2003 Excel files (*.xls)|*.xls|Excel files (*.xlsx)|*.xlsx|All files (*.*)|*.*"
            ' FilterIndex 2 preselects the xlsx filter.
            openDlg.FilterIndex = 2

            If openDlg.ShowDialog = True Then
                Dim connstring As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & openDlg.FileName & ";Persist Security Info=False;Extended Properties=""Excel 12.0 Xml;HDR=YES"";"
                ' .xls files need the older Jet provider, and everything else goes to ACE.
                ' The extension is compared without regard to case.
                If openDlg.FileName.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) Then
                    connstring = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & openDlg.FileName & ";Extended Properties=""Excel 8.0;HDR=YES;MAXSCANROWS=16;"";"
                End If

                Using conn As New OleDb.OleDbConnection(connstring)
                ' Closing brackets in the sheet name are doubled and "$" is appended to address a
                ' worksheet, so "Q]1" becomes "[Q]]1$]".
                Dim adp As New OleDb.OleDbDataAdapter("Select * from [" & Replace(worksheetname, "]", "]]") & "$]", connstring)
                conn.Open()
                ' With HDR=YES the first sheet row supplies column names. Fill matches them to
                ' dtContracts by name, and under the default MissingSchemaAction, unmatched
                ' headers are added as new columns.
                adp.Fill(dtContracts)
                End Using
            End If

        Catch Ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Me.Title), Ex, False)
        End Try
    End Sub

    Private Sub btnValidateAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Validation runs with False here. The import path passes True and then refreshes the
        ' status line through setErrorStatus.
        validateImports(False)
    End Sub


End Class
