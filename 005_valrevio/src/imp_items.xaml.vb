' Builds a staging table of new inventory items, validates it against lookup lists and the item
' and bar-code records already on the server, and then sends it through the ItemsInsert service
' call. Rows come from typed entries, two- or three-column CSV text, or an Excel worksheet, and
' all of them land in dtRecords, which the WinForms grid dgv1 shows. Page_Loaded fixes the order
' of setup: loadAttributes fills the lookup tables that tableSchema needs for the grid's combo
' columns, and readData then restores the previous session's rows into that schema. The four
' default combos and the Buy and Service checkboxes fill any blank fields during validate, and
' validate marks problems as column errors that setCaptionttext counts. When the page unloads, the
' table is written to XML and the default selections to the registry, and the next load reads both
' back. Option Compare Text makes every = and <> string comparison in this file ignore case.
Option Compare Text
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports gartara
Imports pelrirex
Imports mireto
Imports valrevio.globals1
Imports valrevio.globals2


Partial Public Class ImportItemsPage
    Inherits System.Windows.Controls.Page
    ''' <summary>
    ''' Staging table shared by every import path, the grid, validation, printing and the save call;
    ''' its column order matters because the CSV paths load values by position.
    ''' </summary>
    Dim dtRecords As New DataTable("nodata")
    ''' <summary>
    ''' Lookup tables copied in loadAttributes; their row order must match the order of the matching
    ''' combo items, because validate and NewItemEntry index them with the combo's SelectedIndex.
    ''' </summary>
    Dim dtItemBomCodes As New DataTable
    Dim dtItemMaterialCodes As New DataTable
    Dim dtUOM As New DataTable
    ''' <summary>
    ''' lp is the counter that the loops in loadAttributes use; other loops in this class declare
    ''' their own local.
    ''' </summary>
    Dim lp, pc As Integer

    ''' <summary>
    ''' loadAttributes must run before tableSchema, because the grid's combo columns are filled from
    ''' dtUOM, dtItemMaterialCodes and dtItemBomCodes at the moment they are built.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        statBarSettings()
        loadAttributes()
        tableSchema()
        readData()
        reset()
    End Sub

    Private Sub statBarSettings()

    End Sub

    Private Sub btnHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()

        ' Opens the manual as a separate, non-modal window, so the page stays usable while it is
        ' open.
        Dim D = New ManualWindow(UserManual.NewRecordsIndex, WindowTitle)
        D.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        D.Show()

    End Sub

    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Returns to the previous journal entry when there is one; a page opened with no history
        ' goes to the dashboard instead.
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
            Dim D As New DashboardPage
            ns.Navigate(D)
        End If
    End Sub

    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, _
                ByVal e As System.Windows.RoutedEventArgs)
        Clipboard.SetDataObject(Strings2.TableToString(dtRecords, True), True)
    End Sub
    Private Sub btnExcelDatatable_Click(ByVal sender As Object, _
                  ByVal e As System.Windows.RoutedEventArgs)
        Dim R As New ExcelPrintData
        R.CopyToExcel(dtRecords, "")
    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As Object, _
                ByVal e As System.Windows.RoutedEventArgs)
        Dim R As New PrintGrids
        ' Hands over a copy, so printing works on a snapshot and leaves the grid-bound table
        ' alone.
        R.SourceTable = dtRecords.Copy
        R.PrintDatatable(Title, lblCaptionText.Text, "", "", True, True)


    End Sub

    Private Sub tableSchema()
        Try
            ' Columns are rebuilt from scratch, so any rows have to be cleared first; readData
            ' loads saved rows after this.
            dtRecords.Clear()
            dtRecords.Columns.Clear()
            ' The first three columns receive the positional CSV values: a two-column line fills
            ' ItemNumber and Description, and a three-column line adds Description2.
            dtRecords.Columns.Add("ItemNumber", GetType(System.String))
            dtRecords.Columns.Add("Description", GetType(System.String))
            dtRecords.Columns.Add("Description2", GetType(System.String))
            dtRecords.Columns.Add("BarCode", GetType(System.Int64))
            dtRecords.Columns.Add("Unit", GetType(System.String))
            dtRecords.Columns.Add("Material", GetType(System.String))
            dtRecords.Columns.Add("Level", GetType(System.String))
            dtRecords.Columns.Add("Buy", GetType(System.Boolean))
            dtRecords.Columns.Add("Service", GetType(System.Boolean))
            dtRecords.Columns.Add("LevelsID", GetType(System.Int32))
            dtRecords.Columns.Add("CategoryID", GetType(System.Int32))
            dtRecords.Columns.Add("MaterialID", GetType(System.Int32))
            dtRecords.Columns.Add("uomID", GetType(System.Int32))
            ' The four ID columns are filled only by validate. The Hidden mapping is what
            ' btnTemplateExcel_Click uses to leave them out of the Excel template.
            dtRecords.Columns("LevelsID").ColumnMapping = MappingType.Hidden
            dtRecords.Columns("MaterialID").ColumnMapping = MappingType.Hidden
            dtRecords.Columns("CategoryID").ColumnMapping = MappingType.Hidden
            dtRecords.Columns("uomID").ColumnMapping = MappingType.Hidden


            With dgv1

                .Columns.Clear()

                ' EditOnEnter opens the cell editor as soon as a cell is entered, so combo cells
                ' drop down without an extra click.
                .EditMode = Windows.Forms.DataGridViewEditMode.EditOnEnter
                .BorderStyle = BorderStyle.None

                .SelectionMode = DataGridViewSelectionMode.FullRowSelect
                .AllowUserToAddRows = False
                .ScrollBars = ScrollBars.Both
                .AllowUserToDeleteRows = False
                .RowsDefaultCellStyle.BackColor = Color.White
                .AlternatingRowsDefaultCellStyle.BackColor = Color.AliceBlue
                .AlternatingRowsDefaultCellStyle.ForeColor = Color.Black
                .BackgroundColor = SystemColors.Window
                .ForeColor = Color.Black
                .DefaultCellStyle.SelectionForeColor = Color.Black
                .DefaultCellStyle.SelectionBackColor = Color.LightBlue
                ' With auto-generation off, only the columns added below appear, and the ID
                ' columns stay out of view.
                .AutoGenerateColumns = False
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                .ReadOnly = False

                .RowHeadersDefaultCellStyle.ForeColor = Color.Black
                .RowHeadersDefaultCellStyle.BackColor = Color.Silver
                .RowHeadersDefaultCellStyle.SelectionBackColor = Color.LightBlue
                .ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
                .ColumnHeadersDefaultCellStyle.BackColor = Color.Silver
                Dim dataGridViewColumn As New DataGridViewTextBoxColumn()
                dataGridViewColumn.DataPropertyName = "ItemNumber"
                dataGridViewColumn.Name = "ItemNumber"
                dataGridViewColumn.HeaderText = "ItemNumber"
                dataGridViewColumn.FillWeight = 95
                .Columns.Add(dataGridViewColumn)

                Dim dataGridViewColumn0 As New DataGridViewTextBoxColumn()
                dataGridViewColumn0.DataPropertyName = "Description"
                dataGridViewColumn0.Name = "Description"
                dataGridViewColumn0.HeaderText = "Description"
                dataGridViewColumn0.FillWeight = 150
                .Columns.Add(dataGridViewColumn0)

                Dim dataGridViewColumn6 As New DataGridViewTextBoxColumn()
                dataGridViewColumn6.DataPropertyName = "Description2"
                dataGridViewColumn6.Name = "Description2"
                dataGridViewColumn6.HeaderText = "Description2"
                dataGridViewColumn6.FillWeight = 85
                .Columns.Add(dataGridViewColumn6)

                Dim dataGridViewColumn2 As New DataGridViewTextBoxColumn()
                dataGridViewColumn2.DataPropertyName = "BarCode"
                dataGridViewColumn2.Name = "BarCode"
                dataGridViewColumn2.HeaderText = "Bar Code"
                dataGridViewColumn2.FillWeight = 95
                .Columns.Add(dataGridViewColumn2)

                Dim dataGridViewColumn3 As New DataGridViewComboBoxColumn()
                dataGridViewColumn3.DataPropertyName = "Unit"
                dataGridViewColumn3.Name = "Unit"
                dataGridViewColumn3.HeaderText = "Unit"
                dataGridViewColumn3.FillWeight = 75
                ' Each combo column starts with "*invalid*" and then lists the lookup values. A
                ' cell whose bound value is not in this list raises DataError, which
                ' dgv1_DataError cancels.
                dataGridViewColumn3.DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
                dataGridViewColumn3.Items.Add("*invalid*")
                ' This loop declares its own lp, so it does not touch the class field.
                For lp As Integer = 0 To dtUOM.Rows.Count - 1
                    dataGridViewColumn3.Items.Add(dtUOM.Rows(lp).Item("uomDescription"))
                Next
                .Columns.Add(dataGridViewColumn3)

                Dim dataGridViewColumn4 As New DataGridViewComboBoxColumn()
                dataGridViewColumn4.DataPropertyName = "Material"
                dataGridViewColumn4.Name = "Material"
                dataGridViewColumn4.HeaderText = "Material"
                dataGridViewColumn4.FillWeight = 95
                dataGridViewColumn4.DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
                dataGridViewColumn4.Items.Add("*invalid*")
                For lp As Integer = 0 To dtItemMaterialCodes.Rows.Count - 1
                    dataGridViewColumn4.Items.Add(dtItemMaterialCodes.Rows(lp).Item("Material"))
                Next
                .Columns.Add(dataGridViewColumn4)
                Dim dataGridViewColumn5 As New DataGridViewComboBoxColumn()
                dataGridViewColumn5.DataPropertyName = "Level"
                dataGridViewColumn5.Name = "Level"
                dataGridViewColumn5.ReadOnly = False
                dataGridViewColumn5.HeaderText = "Level"
                dataGridViewColumn5.FillWeight = 85
                dataGridViewColumn5.Items.Add("*invalid*")
                For lp As Integer = 0 To dtItemBomCodes.Rows.Count - 1
                    dataGridViewColumn5.Items.Add(dtItemBomCodes.Rows(lp).Item("Levels"))
                Next
                dataGridViewColumn5.DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
                .Columns.Add(dataGridViewColumn5)


                Dim dataGridViewColumn8 As New DataGridViewCheckBoxColumn()
                dataGridViewColumn8.DataPropertyName = "Buy"
                dataGridViewColumn8.ReadOnly = False
                dataGridViewColumn8.Name = "Buy"
                dataGridViewColumn8.HeaderText = "Buy"
                dataGridViewColumn8.FillWeight = 65
                .Columns.Add(dataGridViewColumn8)

                Dim dataGridViewColumn7 As New DataGridViewCheckBoxColumn()
                dataGridViewColumn7.DataPropertyName = "Service"
                dataGridViewColumn7.ReadOnly = False
                dataGridViewColumn7.Name = "Service"
                dataGridViewColumn7.HeaderText = "Service"
                dataGridViewColumn7.FillWeight = 65
                .Columns.Add(dataGridViewColumn7)

                ' Binding happens only after every column is defined; with AutoGenerateColumns
                ' off, the grid matches columns to table fields through DataPropertyName.
                .DataSource = dtRecords
            End With
            setCaptionttext()
        Catch ex As Exception
            Dim exMsg As String = Title & " , Error  - unable to set table schema details."
            ErrorLog.WriteMsg(exMsg, ex, False)
        End Try
    End Sub

    Private Sub runNavigateAttributesUoMPageMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' KeepAlive keeps this page instance and its unsaved rows in the journal while the user
        ' edits unit lookups; navigating away also raises Page_UnLoaded, which saves the rows and
        ' registry keys.
        Me.KeepAlive = True
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        Dim D As New UnitOfMeasurePage
        ns.Navigate(D)
        ' The label turns dark red to show that its link has been followed.
        lblUoM.Foreground = Windows.Media.Brushes.DarkRed
        e.Handled = True
    End Sub


    ''' <summary>
    ''' Works the same way as the unit link, but opens the material and attribute settings page.
    ''' </summary>
    Private Sub runNavigateAttributesPageMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Me.KeepAlive = True
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        Dim D As New AttributeSettingsPage
        ns.Navigate(D)
        lblMaterial.Foreground = Windows.Media.Brushes.DarkRed
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Works the same way as the unit link, but opens the inventory catalogue page with the "inv"
    ''' argument, for editing categories.
    ''' </summary>
    Private Sub runNavigateCategoryPageMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Me.KeepAlive = True
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        Dim D As New InventoryCatalogPage("inv")
        ns.Navigate(D)
        lblCategory.Foreground = Windows.Media.Brushes.DarkRed
        e.Handled = True
    End Sub

    Private Sub loadAttributes()
        Me.Cursor = Windows.Input.Cursors.Wait
        Try
            ' The category combo is data-bound, so its SelectedValue gives the CategoryID that
            ' validate stamps on every row.
            cmbCat.SelectedValuePath = "CategoryID"
            cmbCat.DisplayMemberPath = "Display"
            cmbCat.ItemsSource = AttributeCache.ItemCategoryAsIndentedTreeStructure.DefaultView
            dtItemMaterialCodes = Functions1.ItemMaterial.Copy
            cmbMaterial.Items.Clear()
            ' Materials are added as plain strings in table order, so SelectedIndex N refers to
            ' dtItemMaterialCodes.Rows(N).
            For lp = 0 To dtItemMaterialCodes.Rows.Count - 1
                cmbMaterial.Items.Add(dtItemMaterialCodes.Rows(lp).Item("Material"))
            Next
            If cmbMaterial.SelectedIndex < 0 Then
                cmbMaterial.SelectedIndex = 0
            End If
            dtItemBomCodes = Functions1.InventoryBOMCodes.Copy
            ' The BOM level table is sorted by its first column before the combo is filled, so the
            ' combo and dtItemBomCodes share one order and the index lookups in validate line up.
            dtItemBomCodes = tableSort.sorted(dtItemBomCodes, 0, True, Nothing).Copy
            cmbBMLevels.Items.Clear()
            For lp = 0 To dtItemBomCodes.Rows.Count - 1
                cmbBMLevels.Items.Add(dtItemBomCodes.Rows(lp).Item("Levels"))
            Next
            ' Index 2 is the built-in default level whenever no saved value exists or the saved
            ' value is negative.
            cmbBMLevels.SelectedIndex = 2
            cmbUnitDesc.SelectedValuePath = "uomID"
            cmbUnitDesc.DisplayMemberPath = "uomDescription"
            dtUOM = Functions1.ItemUOM_SKU.Copy
            ' Bound to the unsorted DefaultView, so each combo index still equals a row index in
            ' dtUOM; sorting that view would break the index lookups in validate and NewItemEntry.
            cmbUnitDesc.ItemsSource = dtUOM.DefaultView
            chkBuildBuy.IsChecked = True
            Dim B As Microsoft.Win32.RegistryKey = Nothing
            ' Restores the selections that writeKeys saved. writeKeys stores them as strings, so
            ' Convert parses them back, and the second argument of each GetValue is the default
            ' used when a value is missing.
            B = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not (B Is Nothing) Then
                cmbUnitDesc.SelectedIndex = Convert.ToInt32(B.GetValue("uom", 0))
                chkBuildBuy.IsChecked = Convert.ToBoolean(B.GetValue("buy", 1))
                cmbMaterial.SelectedIndex = Convert.ToInt32(B.GetValue("mat", 0))
                cmbCat.SelectedIndex = Convert.ToInt32(B.GetValue("category", 0))
                cmbBMLevels.SelectedIndex = Convert.ToInt32(B.GetValue("bom", 0))
                chkService.IsChecked = Convert.ToBoolean(B.GetValue("service", 0))
                B.Close()
            End If
            ' A restored index of -1, saved when nothing was selected, falls back to the first
            ' entry; the BOM level falls back to 2.
            If cmbCat.SelectedIndex < 0 Then
                cmbCat.SelectedIndex = 0
            End If

            If cmbMaterial.SelectedIndex < 0 Then
                cmbMaterial.SelectedIndex = 0
            End If
            If cmbUnitDesc.SelectedIndex < 0 Then
                cmbUnitDesc.SelectedIndex = 0
            End If
            If cmbBMLevels.SelectedIndex < 0 Then
                cmbBMLevels.SelectedIndex = 2
            End If
        Catch ex As Exception
            Dim exMsg As String = Title & " , Error  - unable to load and read attributes   "
            ErrorLog.WriteMsg(exMsg, ex, False)
        End Try
        ' The cursor is reset after the Try, so it returns to the arrow even when loading fails
        ' and the error is only logged.
        Me.Cursor = Windows.Input.Cursors.Arrow
    End Sub

    Private Sub readData()
        Try
            ' Starts empty; the previous session's rows come back only if saveData wrote a file
            ' for this page name under the user's program-data folder.
            dtRecords.Clear()
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData() & "\" & Me.Name & ".xml") Then
                ' The file is written with its schema, and ReadXml loads it into the columns that
                ' tableSchema has just defined.
                dtRecords.ReadXml(filepaths.LocalUserProgramData() & "\" & Me.Name & ".xml")
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadSavedIndexFile(Title), ex, False)
        End Try
    End Sub

    Private Sub cmbSelectionRequired_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Shared by the required combos. It re-runs the same selection check that validate and
        ' NewItemEntry use, so the check runs as soon as a selection changes.
        Dim C As Windows.Controls.ComboBox = DirectCast(e.Source, Windows.Controls.ComboBox)
        ControlValidations.cmbSelected(C)
        e.Handled = True
    End Sub

    Private Sub setCaptionttext()
        Dim outStr As String
        Try
            ' Counts rows, not error marks. A row with errors in two columns adds 1 to errors and
            ' 1 to each of those two column counters.
            Dim itemnumbererror, barcodeerror, uomerror, matterror, levelerror As Integer
            Dim lp As Integer = 0
            Dim errors As Integer = 0
            For lp = 0 To dtRecords.Rows.Count - 1
                If dtRecords.Rows(lp).HasErrors Then
                    errors += 1
                    ' GetColumnError returns an empty string for a column without an error, so any
                    ' non-empty text counts as a hit.
                    If Not dtRecords.Rows(lp).GetColumnError("ItemNumber").ToString = "" Then
                        itemnumbererror += 1
                    End If
                    If Not dtRecords.Rows(lp).GetColumnError("Unit").ToString = "" Then
                        uomerror += 1
                    End If
                    If Not dtRecords.Rows(lp).GetColumnError("Material").ToString = "" Then
                        matterror += 1
                    End If
                    If Not dtRecords.Rows(lp).GetColumnError("Level").ToString = "" Then
                        levelerror += 1
                    End If
                    If Not dtRecords.Rows(lp).GetColumnError("BarCode").ToString = "" Then
                        barcodeerror += 1
                    End If
                End If

            Next
            ' Example: one row with a blank ItemNumber and an unknown Unit gives "Error lines:  1
            ' Column Errors -   ItemNumber: 1   Unit: 1".
            outStr = "   Column Errors -"
            If itemnumbererror > 0 Then
                outStr = outStr & "   " & "ItemNumber: " & itemnumbererror.ToString
            End If

            If barcodeerror > 0 Then
                outStr = outStr & "   " & "BarCode: " & barcodeerror.ToString
            End If

            If uomerror > 0 Then
                outStr = outStr & "   " & "Unit: " & uomerror.ToString
            End If
            If matterror > 0 Then
                outStr = outStr & "   " & "Material: " & matterror.ToString
            End If
            If levelerror > 0 Then
                outStr = outStr & "   " & "Level: " & levelerror.ToString
            End If
            txtCaptionErrors.Text = "Error lines:  " & errors.ToString & outStr
            ' With no selected row, lp stays -1 and the label reads "Row 0 of N". This runs on
            ' every grid selection change and scans all rows each time.
            lp = -1
            If dgv1.SelectedRows.Count > 0 Then
                lp = dgv1.SelectedRows(0).Index
            End If
            lblRow.Text = "Row " & (lp + 1).ToString & " of " & dtRecords.Rows.Count.ToString
        Catch ex As Exception
            Dim exMsg As String = Title & "   Error - unable to read errors "
            ErrorLog.WriteMsg(exMsg, ex, False)
        End Try

    End Sub

    Private Sub btnImportFile_Click(ByVal sender As System.Object, _
                    ByVal e As System.Windows.RoutedEventArgs)
        Dim i As New import_items_select_dlg
        ' Centres the selection dialog on the primary screen by hand before showing it modally.
        i.Top = (Windows.SystemParameters.PrimaryScreenHeight - i.Height) / 2
        i.Left = (Windows.SystemParameters.PrimaryScreenWidth - i.Width) / 2
        i.ShowDialog()
        If (i.DialogResult = True) Then
            ' The table is emptied as soon as the dialog is confirmed, before any file is chosen,
            ' so cancelling the file picker leaves an empty table.
            dtRecords.Clear()
            If i.chk1.IsChecked = True Then
                selectfile("csv_2column")
            ElseIf i.chk2.IsChecked = True Then
                selectfile("csv_3column")
            ElseIf i.chk4.IsChecked = True Then
                Dim OFD As New Microsoft.Win32.OpenFileDialog
                OFD.Filter = "2003 Excel files (*.xls)|*.xls|Excel files (*.xlsx)|*.xlsx|All files (*.*)|*.*"
                OFD.FilterIndex = 2
                If OFD.ShowDialog() = True Then

                    Try
                        ' .xlsx files use the ACE provider, and names ending in ".xls" switch to
                        ' the Jet 4.0 provider. HDR=YES treats the first sheet row as column
                        ' names.
                        Dim connStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & OFD.FileName & ";Persist Security Info=False;Extended Properties=""Excel 12.0 Xml;HDR=YES"";"
                        If OFD.FileName.EndsWith(".xls") Then
                            connStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & OFD.FileName & ";Extended Properties=""Excel 8.0;HDR=YES;MAXSCANROWS=16;"";"
                        End If
                        Using conn As New OleDb.OleDbConnection(connStr)
                        ' Any "]" is removed from the typed sheet name so it cannot end the
                        ' bracketed name early, and "$" makes the query read the whole sheet.
                        Dim da As New System.Data.OleDb.OleDbDataAdapter("Select * from [" & i.txtWorkSheetName.Text.Replace("]", "") & "$]", conn)
                        conn.Open()
                        ' Fill matches sheet headers to dtRecords columns by name. Headers with no
                        ' matching column are added as new columns under the adapter's default
                        ' MissingSchemaAction.
                        da.Fill(dtRecords)
                        conn.Close()
                        End Using
                    Catch ex As Exception
                        ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Title), ex, False)
                        ' A read failure is logged and the method leaves before validation, so a
                        ' half-filled table is not validated.
                        Exit Sub
                    End Try
                End If

            End If
            setCaptionttext()
            ' True makes validate overwrite Buy and Service on every row with the checkbox values,
            ' since the imported files carry no such columns.
            validate(True)
        End If
    End Sub

    Private Sub selectfile(ByVal filetype As String)
        Try
            Dim importText As String
            Dim matchCount As Integer
            dtRecords.Clear()
            If filetype = "csv_2column" Then
                Dim OFD As New Microsoft.Win32.OpenFileDialog
                OFD.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
                OFD.FilterIndex = 2
                If OFD.ShowDialog() = True Then
                    ' The whole file is read into one string, and the regular expressions below
                    ' match it one line at a time.
                    Dim stream As New StreamReader(OFD.OpenFile())

                    If stream Is Nothing Then
                        Windows.MessageBox.Show("No data loaded", "Import CSV", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Information)
                        Exit Sub
                    End If
                    importText = stream.ReadToEnd
                    stream.Close()
                    dtRecords.BeginLoadData()
                    ' Multiline lets ^ and $ match at each line. The first field must be non-empty
                    ' and comma-free, and the second may be empty. A line with more commas, or a
                    ' quoted field holding a comma, does not match and is skipped without notice.
                    Dim row_splitter0 As String = "^([^,\n]+),([^,\n]*)$"
                    ' The match is run once only to count it; zero matches shows a message and
                    ' leaves the table empty.
                    matchCount = Regex.Matches(importText, row_splitter0, RegexOptions.Multiline).Count
                    If matchCount = 0 Then
                        Windows.MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Information)
                        dtRecords.EndLoadData()
                        Exit Sub
                    End If

                    For Each r As Match In Regex.Matches(importText, row_splitter0, RegexOptions.Multiline)
                        ' Skips a header line whose first field is "ItemNumber"; under Option
                        ' Compare Text, "itemnumber" is skipped too.
                        If r.Groups(1).Value <> "ItemNumber" Then
                            ' [^,\n] also matches a carriage return, so with CRLF line endings the
                            ' last field ends in \r. TrimEnd removes it: "AB-100,Steel bracket\r"
                            ' loads Description as "Steel bracket".
                            Dim values0 = {DirectCast(r.Groups(1).Value.Trim(), Object), DirectCast(r.Groups(2).Value.TrimEnd(), Object)}
                            ' LoadDataRow fills columns by position, and columns past the supplied
                            ' values stay DBNull until validate fills defaults. With no primary
                            ' key, every line is added as a new row.
                            dtRecords.LoadDataRow(values0, False)
                        End If

                    Next

                    ' Errors raised when loading ends are ignored, so rows that failed constraints
                    ' are kept and left for validate to mark.
                    Try
                        dtRecords.EndLoadData()
                    Catch ex As Exception
                        ' nothing
                    End Try
                End If
            ElseIf filetype = "csv_3column" Then
                Dim OFD As New Microsoft.Win32.OpenFileDialog
                OFD.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
                OFD.FilterIndex = 2
                If OFD.ShowDialog() = True Then
                    Dim stream As New StreamReader(OFD.OpenFile())

                    If stream Is Nothing Then
                        Windows.MessageBox.Show("No data loaded ", "Import CSV", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Information)
                        Exit Sub
                    End If
                    importText = stream.ReadToEnd
                    stream.Close()
                    dtRecords.BeginLoadData()
                    ' Same approach as the two-column form, but here all three fields may be
                    ' empty. Only the last field is trimmed for \r, and the first field keeps any
                    ' surrounding spaces.
                    Dim row_splitter0 As String = "^([^,\n]*),([^,\n]*),([^,\n]*)$"
                    matchCount = Regex.Matches(importText, row_splitter0, RegexOptions.Multiline).Count
                    If matchCount = 0 Then
                        Windows.MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Information)
                        dtRecords.EndLoadData()
                        Exit Sub
                    End If

                    For Each r As Match In Regex.Matches(importText, row_splitter0, RegexOptions.Multiline)
                        If r.Groups(1).Value <> "ItemNumber" Then
                            Dim values0 = {DirectCast(r.Groups(1).Value, Object), DirectCast(r.Groups(2).Value.TrimEnd(), Object), DirectCast(r.Groups(3).Value.TrimEnd, Object)}
                            dtRecords.LoadDataRow(values0, False)
                        End If

                    Next

                    Try
                        dtRecords.EndLoadData()
                    Catch ex As Exception
                        ' nothing
                    End Try

                End If
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Title), ex, False)
        End Try
    End Sub

    Private Sub btnResetDefault_Click(ByVal sender As System.Object, _
               ByVal e As System.Windows.RoutedEventArgs)
        ' Blanking Unit, Material and Level makes validate refill them, and their IDs, from the
        ' current default combos. Buy and Service take the checkbox values right away, and item
        ' numbers, descriptions and bar codes are kept.
        For Each r As DataRow In dtRecords.Rows
            r.Item("Unit") = ""
            r.Item("Material") = ""
            r.Item("Buy") = chkBuildBuy.IsChecked
            r.Item("Service") = chkService.IsChecked
            r.Item("Level") = ""
        Next
        validate(False)
    End Sub

    Private Sub btnValidateAll_Click(ByVal sender As System.Object, _
              ByVal e As System.Windows.RoutedEventArgs)
        lblCaptionText.Text = Strings1.StatusTransactionStarted()
        ' False keeps each row's own Buy and Service values; only the import path overwrites them.
        validate(False)
    End Sub

    ''' <summary>
    ''' Returns True only when all four default combos have a selection and no row ends with a
    ''' column error. Exit Function before the loop returns False without touching any row.
    ''' </summary>
    Private Overloads Function validate(ByVal importRecords As Boolean) As Boolean
        Dim action As Integer
        Try
            If ControlValidations.cmbSelected(cmbCat) = False Then
                Exit Function
            End If
            If ControlValidations.cmbSelected(cmbMaterial) = False Then
                Exit Function
            End If
            If ControlValidations.cmbSelected(cmbUnitDesc) = False Then
                Exit Function
            End If
            If ControlValidations.cmbSelected(cmbBMLevels) = False Then
                Exit Function
            End If
            ' ensures no edited text in cell is in editmode only value in cell when validated      
            dgv1.CommitEdit(DataGridViewDataErrorContexts.Commit)
            ' The default name and ID for each lookup come from the row at the combo's
            ' SelectedIndex, which relies on the combo and table sharing one order (see
            ' loadAttributes).
            Dim u0 As String = dtItemMaterialCodes.Rows(cmbMaterial.SelectedIndex).Item("Material").ToString
            Dim u1 As Integer = Convert.ToInt32(dtItemMaterialCodes.Rows(cmbMaterial.SelectedIndex).Item("MaterialID"))
            ' Each DataView is sorted on its display column so that Find below can locate a row by
            ' name and read its ID.
            Dim v0 As New DataView(dtItemMaterialCodes)
            v0.Sort = "Material"
            Dim p0 As String = dtUOM.Rows(cmbUnitDesc.SelectedIndex).Item("uomDescription").ToString
            Dim p1 As Integer = Convert.ToInt32(dtUOM.Rows(cmbUnitDesc.SelectedIndex).Item("uomID"))
            Dim q0 As New DataView(dtUOM)
            q0.Sort = "uomDescription"
            Dim m0 As String = dtItemBomCodes.Rows(cmbBMLevels.SelectedIndex).Item("Levels").ToString
            Dim m1 As Integer = Convert.ToInt32(dtItemBomCodes.Rows(cmbBMLevels.SelectedIndex).Item("LevelsID"))
            Dim n0 As New DataView(dtItemBomCodes)
            n0.Sort = "Levels"
            Me.Cursor = Windows.Input.Cursors.Wait
            ' runs validations and shows load columns in datatable
            action = 1
            For Each r As DataRow In dtRecords.Rows
                ' Errors are cleared first, so each run reports only what is still wrong.
                r.ClearErrors()
                ' Every row gets the category currently selected in cmbCat; no per-row category is
                ' kept.
                r.Item("CategoryID") = cmbCat.SelectedValue
                ' DBNull from CSV, Excel or typed rows is changed to "" or 0 here, so the ToString
                ' and Convert checks below work on values.
                If IsDBNull(r.Item("Description")) Then
                    r.Item("Description") = ""
                End If
                If IsDBNull(r.Item("Description2")) Then
                    r.Item("Description2") = ""
                End If
                If IsDBNull(r.Item("ItemNumber")) Then
                    r.Item("ItemNumber") = ""
                End If
                If IsDBNull(r.Item("Unit")) Then
                    r.Item("Unit") = ""
                End If
                If IsDBNull(r.Item("Material")) Then
                    r.Item("Material") = ""
                End If

                If IsDBNull(r.Item("Buy")) Then
                    r.Item("Buy") = chkBuildBuy.IsChecked
                End If

                If IsDBNull(r.Item("Service")) Then
                    r.Item("Service") = chkService.IsChecked
                End If

                ' On import, the checkbox values replace whatever Buy and Service the rows had,
                ' including values the file supplied.
                If importRecords Then
                    r.Item("Buy") = chkBuildBuy.IsChecked
                    r.Item("Service") = chkService.IsChecked
                End If

                If IsDBNull(r.Item("Level")) Then
                    r.Item("Level") = ""
                End If

                If IsDBNull(r.Item("BarCode")) Then
                    r.Item("BarCode") = 0
                End If
                ' A blank unit takes the default name and ID. A named unit must exist in dtUOM; if
                ' it doesn't, the row gets an error and, unlike Material and Level, uomID keeps
                ' its previous value.
                If r.Item("Unit").ToString = "" Then
                    r.Item("Unit") = p0
                    r.Item("uomID") = p1
                Else
                    ' checks datagridview combobox derived from dtuom
                    Dim x10 As Integer = q0.Find(r.Item("Unit"))
                    If x10 < 0 Then
                        r.SetColumnError("Unit", "not defined")
                    Else
                        r.Item("uomID") = q0(x10).Item("uomID")
                    End If
                End If
                If r.Item("Material").ToString = "" Then
                    r.Item("Material") = u0
                    r.Item("MaterialID") = u1
                Else
                    ' An unknown material is marked and its ID set to 0, so no stale ID from an
                    ' earlier run stays on the row.
                    Dim x11 As Integer = v0.Find(r.Item("Material"))
                    If x11 < 0 Then
                        r.SetColumnError("Material", "not defined")
                        r.Item("MaterialID") = 0
                    Else
                        r.Item("MaterialID") = v0(x11).Item("MaterialID")
                    End If
                End If
                If r.Item("Level").ToString = "" Then
                    r.Item("Level") = m0
                    r.Item("LevelsID") = m1
                Else
                    Dim x12 As Integer = n0.Find(r.Item("Level"))
                    If x12 < 0 Then
                        r.SetColumnError("Level", "not defined")
                        r.Item("LevelsID") = 0
                    Else
                        r.Item("LevelsID") = n0(x12).Item("LevelsID")
                    End If
                End If
                ' A blank number is marked "blank" and skips the server and in-table checks.
                If r.Item("ItemNumber").ToString = "" Then
                    r.SetColumnError("ItemNumber", "blank")
                Else
                    ' below search is no longer case sensitive but check piggy backs on 
                    ' one query to find items in database
                    If Functions1.ItemHeader(r.Item("ItemNumber").ToString, True).Rows.Count = 1 Then
                        ' A number already on the server is marked "duplicate", and the in-table
                        ' check is then skipped.
                        r.SetColumnError("ItemNumber", "duplicate")
                    Else
                        Dim selectItemNumber As String = r.Item("ItemNumber").ToString
                        ' Under Option Compare Text this = ignores case, so rows "A1" and "a1"
                        ' each find 2 matches and both are marked "preview duplicate".
                        Dim n4 = From order In dtRecords Where order.Field(Of String)("ItemNumber") = selectItemNumber Select New With {Key .ItemNumber = order.Field(Of String)("ItemNumber")}
                        If n4.Count > 1 Then
                            r.SetColumnError("ItemNumber", "preview duplicate")
                        End If
                    End If
                    ' The whitespace check runs last, and its message replaces any earlier
                    ' ItemNumber error text on the same row.
                    If verifyWhiteSpace.hasNoWhiteSpace(r.Item("ItemNumber").ToString) = False Then
                        r.SetColumnError("ItemNumber", "white space")
                    End If
                End If
                If isWholeNumberPlusZero.valid(r.Item("BarCode").ToString) = False Then
                    r.SetColumnError("BarCode", "value must be a number")
                Else
                    ' A bar code of 0, including one defaulted from DBNull above, means none and
                    ' skips both duplicate checks.
                    If Convert.ToInt64(r.Item("BarCode")) > 0 Then
                        If Functions1.EANHeader(Convert.ToInt64(r.Item("BarCode"))).Rows.Count > 0 Then
                            r.SetColumnError("BarCode", "duplicate")
                        Else
                            Dim selectBarCode As Long = Convert.ToInt64(r.Item("BarCode"))
                            ' Rows later in this loop may still hold DBNull, and Field(Of Int64)
                            ' throws on DBNull, so the IsNull guard must come first.
                            Dim n4 = From order In dtRecords Where Not order.IsNull("BarCode") AndAlso order.Field(Of Int64)("BarCode") = selectBarCode Select New With {Key .BarCode = order.Field(Of Int64)("BarCode")}
                            If n4.Count > 1 Then
                                r.SetColumnError("BarCode", "preview duplicate")
                            End If
                        End If
                    End If
                End If
                lblCaptionText.Text = "Records Validated " & action.ToString & " of " & dtRecords.Rows.Count.ToString
                action += 1
            Next
            ' Commits the filled defaults and IDs as the rows' current values; the save path then
            ' sends the table as it stands after this call.
            dtRecords.AcceptChanges()
            Me.Cursor = Windows.Input.Cursors.Arrow
        Catch ex As Exception
            ' On any exception the cursor is reset, the error is logged and False is returned, and
            ' the caption counts are not refreshed.
            Me.Cursor = Windows.Input.Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToValidate(Title), ex, False)
            Return False
        End Try
        setCaptionttext()
        lblCaptionText.Text = "Records Validated: " & dtRecords.Rows.Count.ToString
        ' Errors found give a message box and False, which stops btnImportSave_Click before it
        ' calls the server.
        If dtRecords.HasErrors Then
            MessageBox.Show("Errors found", _
               Title, _
               MessageBoxButtons.OK, _
               MessageBoxIcon.Error)
            Return False
        End If
        Return True
    End Function

    Private Sub btnTemplateExcel_Click(ByVal sender As System.Object, _
                ByVal e As System.Windows.RoutedEventArgs)
        Dim ts As New ExcelPrintData
        Dim ar As New ArrayList
        ' The template headers are the visible column names, ItemNumber through Service, so a
        ' filled-in template loads by name through the Excel import path.
        For lp As Integer = 0 To dtRecords.Columns.Count - 1
            If Not dtRecords.Columns(lp).ColumnMapping = MappingType.Hidden Then
                ar.Add(dtRecords.Columns(lp).ColumnName)
            End If
        Next
        ts.ImportTemplate(ar)
    End Sub

    Private Sub dgv1_SelectionChanged(sender As Object, e As System.EventArgs) Handles dgv1.SelectionChanged
        setCaptionttext()
    End Sub

    Private Sub reset()
        ' Also re-enables saving, which a successful save turns off.
        lblCaptionText.Text = Strings1.StatusPreview()
        btnImportSave.IsEnabled = True
    End Sub


    Private Sub btnNext_Click(ByVal sender As System.Object, _
             ByVal e As System.Windows.RoutedEventArgs)
        ' Moves the current cell one row down; the check on the selected row's index keeps it from
        ' stepping past the last row.
        If dgv1.SelectedRows.Count > 0 AndAlso dgv1.SelectedRows(0).Index < dgv1.Rows.Count - 1 Then
            dgv1.CurrentCell = dgv1.Rows(dgv1.CurrentCell.RowIndex + 1).Cells(0)
        End If
    End Sub

    Private Sub btnPrevious_Click(ByVal sender As System.Object, _
             ByVal e As System.Windows.RoutedEventArgs)
        ' Moves the current cell one row up and stops at the first row.
        If dgv1.SelectedRows.Count > 0 AndAlso dgv1.SelectedRows(0).Index > 0 Then
            dgv1.CurrentCell = dgv1.Rows(dgv1.CurrentCell.RowIndex - 1).Cells(0)
        End If
    End Sub

    Private Sub btnClearAll_Click(ByVal sender As System.Object, _
           ByVal e As System.Windows.RoutedEventArgs)
        dtRecords.Clear()
        ' Flushing the caches and reloading makes the top combos show changes made on the lookup
        ' pages. The grid's combo columns are built only in tableSchema, so their item lists are
        ' not refreshed here.
        AttributeCache.flushAllCaches()
        loadAttributes()
        setCaptionttext()
        reset()
    End Sub

    Private Sub btnRemove_Click(ByVal sender As System.Object, _
           ByVal e As System.Windows.RoutedEventArgs)
        If dgv1.SelectedRows.Count = 0 Then
            Exit Sub
        End If
        ' Removing a grid row deletes its bound DataRow. Rows left Unchanged by validate are only
        ' marked Deleted, so AcceptChanges is needed to drop them; otherwise they would stay in
        ' Rows, and reading their fields during validate would throw.
        dgv1.Rows.RemoveAt(dgv1.SelectedRows(0).Index)
        dtRecords.AcceptChanges()
        reset()
    End Sub

    Private Sub txtNewItem_Keydown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' Both Escape and Return submit the typed number. The box is cleared whether or not the
        ' entry was accepted, whereas btnGo_Click keeps the text on failure.
        If e.Key = Key.Escape Or e.Key = Key.Escape Or e.Key = Key.Return Then
            NewItemEntry()
            txtNewItem.Text = ""
            txtNewItem.Focus()
            e.Handled = True
            Exit Sub
        End If
    End Sub


    Private Sub btnGo_Click(ByVal sender As System.Object, _
           ByVal e As System.Windows.RoutedEventArgs)
        If NewItemEntry() = False Then
            Exit Sub
        End If
        txtNewItem.Text = ""
        txtNewItem.Focus()
    End Sub

    Private Function NewItemEntry() As Boolean
        Try
            ' Every combo is checked, with no stop at the first failure, so each control's
            ' selection check runs before returning.
            Dim selected As Boolean = True
            If ControlValidations.cmbSelected(cmbCat) = False Then
                selected = False
            End If
            If ControlValidations.cmbSelected(cmbMaterial) = False Then
                selected = False
            End If
            If ControlValidations.cmbSelected(cmbUnitDesc) = False Then
                selected = False
            End If
            If ControlValidations.cmbSelected(cmbBMLevels) = False Then
                selected = False
            End If
            If selected = False Then
                Return False
            End If
            If txtNewItem.Text = "" Then
                Return False
            End If
            For lp As Integer = 0 To dtRecords.Rows.Count - 1
                ' The in-table duplicate test ignores case, the same as the preview duplicate
                ' check in validate.
                If String.Compare(txtNewItem.Text, dtRecords.Rows(lp).Item("ItemNumber").ToString, True) = 0 Then
                    MessageBox.Show("Item Number already loaded.", Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If
            Next
            If verifyWhiteSpace.hasNoWhiteSpace(txtNewItem.Text) = False Then
                MessageBox.Show("White space is not allowed.", Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            Dim dupCheck As New DataTable
            ' A single matching row on the server means the number is taken; this is the same
            ' lookup validate uses to mark "duplicate".
            dupCheck = Functions1.ItemHeader(txtNewItem.Text, True).Copy
            If dupCheck.Rows.Count = 1 Then
                MessageBox.Show("Item number already saved to database.", Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            Dim NewRow As DataRow = dtRecords.NewRow
            NewRow.Item("ItemNumber") = txtNewItem.Text
            NewRow.Item("Description") = ""
            NewRow.Item("Description2") = ""
            ' The new row takes its defaults from the combos by index but no IDs or bar code;
            ' validate fills those later.
            NewRow.Item("Unit") = dtUOM.Rows(cmbUnitDesc.SelectedIndex).Item("uomDescription")
            NewRow.Item("Material") = dtItemMaterialCodes.Rows(cmbMaterial.SelectedIndex).Item("Material")
            NewRow.Item("Level") = dtItemBomCodes.Rows(cmbBMLevels.SelectedIndex).Item("Levels")
            NewRow.Item("Buy") = chkBuildBuy.IsChecked
            NewRow.Item("Service") = chkService.IsChecked
            ' New entries go to the top and become the current row, so the latest item is visible
            ' at once.
            dtRecords.Rows.InsertAt(NewRow, 0)
            dgv1.CurrentCell = dgv1.Rows(0).Cells(0)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToAddRecord(Title), ex, False)
            Return False
        End Try
        Return True
    End Function

    Private Sub dgv1_DataError(sender As Object, e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgv1.DataError
        ' Cancelling stops the grid's default error dialog when a cell value, such as an imported
        ' unit missing from a combo's list, can't be shown or parsed.
        e.Cancel = True
    End Sub


    Private Sub btnImportSave_Click(ByVal sender As System.Object, _
           ByVal e As System.Windows.RoutedEventArgs)
        If dtRecords.Rows.Count = 0 Then
            Exit Sub
        End If
        Dim DialogResult As DialogResult = MessageBox.Show("Save new records?", Title, MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
        If DialogResult = Windows.Forms.DialogResult.OK Then
            Try
                ' Commits pending edits before validation; the one-second Sleep blocks the UI
                ' thread before validate(False) runs.
                dtRecords.AcceptChanges()
                lblCaptionText.Text = Strings1.StatusTransactionStarted()
                Thread.Sleep(1000)
                ' Saving is refused while any default combo is unselected or any row has a column
                ' error.
                If validate(False) = False Then
                    Exit Sub
                End If
                Me.Cursor = Windows.Input.Cursors.Wait
                Dim t As Boolean
                Dim h As IOperations = ChannelFactoryOp.CreateChannel
                Try
                    ' A successful call closes the channel. Any exception aborts it and is
                    ' rethrown to the outer Catch, which logs it, and the Finally resets the
                    ' cursor in both cases.
                    t = h.ItemsInsert(dtRecords, My.Settings.UserID, m_UserS)
                    CType(h, System.ServiceModel.Channels.IChannel).Close()
                Catch
                    CType(h, System.ServiceModel.Channels.IChannel).Abort()
                    Throw
                Finally
                    Me.Cursor = Windows.Input.Cursors.Arrow
                End Try
                If t Then
                    lblCaptionText.Text = Strings1.TransactionSaved()
                    ' After a save succeeds, the button stays disabled until reset runs again, so
                    ' the same rows cannot be sent twice by accident.
                    btnImportSave.IsEnabled = False
                Else
                    lblCaptionText.Text = StringsE.TrnFailedAtServer()
                End If
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToSaveTransaction(Title), ex, False)
            End Try
        End If
    End Sub

    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Runs both on leaving the page and on following the lookup links, so rows and default
        ' selections outlast navigation.
        saveData()
        writeKeys()
    End Sub

    Private Sub saveData()
        ' WriteSchema stores column types with the data, so readData restores BarCode as Int64 and
        ' the Booleans as Booleans.
        dtRecords.WriteXml(filepaths.LocalUserProgramData() & "\" & Me.Name & ".xml", XmlWriteMode.WriteSchema)
    End Sub

    Private Sub writeKeys()
        Try
            Dim OK As Microsoft.Win32.RegistryKey = Nothing
            Dim NewKey As Microsoft.Win32.RegistryKey = Nothing
            Dim SW As Microsoft.Win32.RegistryKey = Nothing
            ' Updates the existing per-page key when it exists; otherwise the chain of subkeys
            ' under the current user's Software key is created below.
            OK = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not (OK Is Nothing) Then
                ' Indexes and check states are stored as strings; loadAttributes converts them
                ' back with Convert.
                OK.SetValue("category", cmbCat.SelectedIndex.ToString)
                OK.SetValue("mat", cmbMaterial.SelectedIndex.ToString)
                OK.SetValue("uom", cmbUnitDesc.SelectedIndex.ToString)
                OK.SetValue("buy", chkBuildBuy.IsChecked.ToString)
                OK.SetValue("bom", cmbBMLevels.SelectedIndex.ToString)
                OK.SetValue("service", chkService.IsChecked.ToString)
                OK.Close()
                Exit Sub

            End If
            SW = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
            NewKey = SW.CreateSubKey("Beltevex")
            OK = NewKey.CreateSubKey(Me.Name)
            OK.SetValue("category", cmbCat.SelectedIndex.ToString)
            OK.SetValue("mat", cmbMaterial.SelectedIndex.ToString)
            OK.SetValue("uom", cmbUnitDesc.SelectedIndex.ToString)
            OK.SetValue("buy", chkBuildBuy.IsChecked.ToString)
            OK.SetValue("bom", cmbBMLevels.SelectedIndex.ToString)
            OK.SetValue("service", chkService.IsChecked.ToString)
            OK.Close()
            NewKey.Close()
            SW.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BackKey_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' Marking Backspace as handled stops it from routing any further from the element that
        ' raised it.
        If (e.Key = Key.Back) Then
            e.Handled = True
            Exit Sub
        End If

    End Sub
End Class
