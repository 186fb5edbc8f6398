' Builds a list of sale prices for items and sends it to a service in one call. Rows come from CSV
' or Excel files, or are added one item at a time. Page_Loaded copies the price types, defines the
' table and grid, reloads the list saved at the last unload, and restores the price type, lead
' time and worksheet name from the registry. Page_UnLoaded writes the list and those settings
' back. dtRecords is the shared state: imports and manual entry fill it, validate fills defaults,
' IDs and column errors into it, setCaptionttext counts those errors, and the save button runs
' validate again before sending the table. Option Compare Text makes the = and <> string tests
' below ignore case, so a header cell reading "description" is also skipped.
Option Compare Text

Imports Microsoft.Win32
Imports valrevio.globals1
Imports mireto
Imports System.Windows.Navigation
Imports System.Data.OleDb
Imports System.ServiceModel
Imports valrevio.globals2
Imports System.IO
Imports gartara
Imports pelrirex
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Forms
Imports System.Drawing
Imports MessageBox = System.Windows.Forms.MessageBox
Imports TextBox = System.Windows.Controls.TextBox
Imports ComboBox = System.Windows.Controls.ComboBox
Imports Cursors = System.Windows.Input.Cursors
Imports Brushes = System.Windows.Media.Brushes
Imports Color = System.Drawing.Color
Imports SystemColors = System.Drawing.SystemColors


Partial Public Class SalePriceImportPage
    ''' <summary>
    ''' Rows shown in the grid and sent on save. DataTable.WriteXml refuses a table without a name,
    ''' so the name is what lets saveData write it and readData read it back.
    ''' </summary>
    Private dtRecords As New DataTable("nodata")
    ''' <summary>
    ''' Local copy of the sale price types. Its rows are in the same order as the price type combo,
    ''' so the combo's SelectedIndex can index Rows directly.
    ''' </summary>
    Private dtPriceTypes As New DataTable
    Private itemError, lp, pc As Integer

    ''' <summary>
    ''' Runs on every Loaded event, including the return from the item prices page.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        statBarSettings()
        ' KeepAlive is set just before navigating to the item page. When that same page instance
        ' comes back, returning here keeps the grid rows as they were and avoids adding the grid
        ' columns a second time.
        If KeepAlive = True Then Return
        ' Order matters: the price type grid column is filled from dtPriceTypes, and ReadXml loads
        ' into the columns that tableSchema defines.
        loadAttributes()
        tableSchema()
        readData()
        Try
            ' Default lead time, kept when no saved registry key exists.
            txtLeadTime.Text = 2
            Dim dkey As RegistryKey
            dkey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not dkey Is Nothing Then
                ' saveIndexes stores the index as a string, so it is converted back here. Any
                ' failure in this block is ignored, and the values set before it remain.
                cmbPriceType.SelectedIndex = System.Convert.ToInt32(dkey.GetValue("ty", 0))
                txtLeadTime.Text = dkey.GetValue("lt", 2)
                txtWorkSheetName.Text = dkey.GetValue("worksheet", "")
                dkey.Close()
            End If
        Catch ex As Exception
        End Try
        ' Shows the preview status and enables Save for the restored list.
        reset()

    End Sub

    Private Sub statBarSettings()
        Try

        Catch ex As Exception
            Dim msg As String = Me.Title & "  Error - unable to apply settngs  "
            WriteMsg(msg, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Goes back through the navigation journal when possible, otherwise to the dashboard page.
    ''' Navigation errors are ignored.
    ''' </summary>
    Private Sub mnuClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            If NavigationService.CanGoBack Then
                NavigationService.GoBack()
                Return
            Else
                Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
                Dim p As New DashboardPage()
                ns.Navigate(p)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub mnuExit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        System.Windows.Application.Current.Shutdown()
    End Sub

    Private Sub mnuAdminHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim hlp As New frmAbout
        hlp.Show()
    End Sub

    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    ''' <summary>
    ''' Opens the manual at the given index in its own modeless window, centered on the screen.
    ''' </summary>
    Private Sub getHelpFile()
        Dim hlp As New ManualWindow(UserManual.NewRecordsIndex, WindowTitle)
        hlp.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        hlp.Show()
    End Sub

    ''' <summary>
    ''' Falls back to a relative page URI when there is no journal entry to go back to.
    ''' </summary>
    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Me.NavigationService.Navigate(New Uri("hmp_mnp.xaml", UriKind.Relative))
        End If


    End Sub

    ''' <summary>
    ''' The grid's DataSource is dtRecords, so the export and print below work on the table's data
    ''' rather than on the grid cells.
    ''' </summary>
    Private Sub btnExcelDatatable_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim p As New ExcelPrintData
        p.CopyToExcel(dgv1.DataSource, "")
    End Sub

    Private Sub btnPrintDatatable_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim p As New PrintGrids
        p.SourceTable = dgv1.DataSource
        p.PrintDatatable(Title, "", "", "", False, True)
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' The second argument to SetDataObject keeps the copied text on the clipboard after the
        ' application exits.
        System.Windows.Forms.Clipboard.SetDataObject(Strings2.TableToString(dtRecords, True), True)
    End Sub

    ''' <summary>
    ''' Defines the nine table columns and binds the grid to them. AutoGenerateColumns is off, so
    ''' only the seven columns added below appear. PriceTypeID and uomID have no grid column and are
    ''' filled by validate.
    ''' </summary>
    Private Sub tableSchema()
        Try
            dtRecords.Columns.Add("PriceType", GetType(System.String))
            dtRecords.Columns.Add("ItemNumber", GetType(System.String))
            dtRecords.Columns.Add("Description", GetType(System.String))
            dtRecords.Columns.Add("UnitPrice", GetType(System.Decimal))
            dtRecords.Columns.Add("MinQuantity", GetType(System.Int32))
            dtRecords.Columns.Add("LeadTime", GetType(System.Int32))
            dtRecords.Columns.Add("Unit", GetType(System.String))
            dtRecords.Columns.Add("PriceTypeID", GetType(System.Int32))
            dtRecords.Columns.Add("uomID", GetType(System.Int32))

            dtRecords.Columns("PriceTypeID").ColumnMapping = MappingType.Hidden
            dtRecords.Columns("uomID").ColumnMapping = MappingType.Hidden

            ' Styling and behavior for the WinForms grid hosted in this page. Rows can't be added
            ' or deleted through the grid itself; the page's own buttons do that.
            With dgv1
                .EditMode = DataGridViewEditMode.EditOnEnter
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
                .AutoGenerateColumns = False
                .AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
                .ReadOnly = False

                .RowHeadersDefaultCellStyle.ForeColor = Color.Black
                .RowHeadersDefaultCellStyle.BackColor = Color.Silver
                .RowHeadersDefaultCellStyle.SelectionBackColor = Color.LightBlue

                .ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
                .ColumnHeadersDefaultCellStyle.BackColor = Color.Silver

                ' Combo column whose list is "*invalid*" followed by each price type. A cell value
                ' not in this list raises DataError, which dgv1_DataError cancels.
                Dim dgPriceType As New DataGridViewComboBoxColumn
                dgPriceType.DataPropertyName = "PriceType"
                dgPriceType.Name = ("PriceType")
                dgPriceType.HeaderText = ("Price Type")
                dgPriceType.FillWeight = 95

                'prices
                dgPriceType.DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
                dgPriceType.Items.Add("*invalid*")
                ' Filled from dtPriceTypes, so loadAttributes must already have run.
                For i As Integer = 0 To dtPriceTypes.Rows.Count - 1
                    dgPriceType.Items.Add(dtPriceTypes.Rows(i).Item("Type"))
                Next
                .Columns.Add(dgPriceType)

                ' Item numbers are drawn as links, so a click raises CellContentClick and opens
                ' the item's prices. TrackVisitedState colors links already followed.
                Dim dgcol1 As New DataGridViewLinkColumn
                With dgcol1
                    .HeaderText = "ItemNumber"
                    .Name = "ItemNumber"
                    .DataPropertyName = "ItemNumber"
                    .ActiveLinkColor = Color.White
                    .LinkBehavior = LinkBehavior.HoverUnderline
                    .LinkColor = Color.Black
                    .TrackVisitedState = True
                    .FillWeight = 95
                    .VisitedLinkColor = Color.DarkRed
                End With
                .Columns.Add(dgcol1)

                Dim DataGridViewTextBoxColumn2 As New DataGridViewTextBoxColumn
                With DataGridViewTextBoxColumn2
                    .DataPropertyName = "Description"
                    .Name = "Description"
                    .HeaderText = ("Description")
                    .Width = 175
                    ' Read only because validate overwrites the description from the item record.
                    .ReadOnly = True
                End With
                .Columns.Add(DataGridViewTextBoxColumn2)

                Dim dgcol3 As New DataGridViewTextBoxColumn

                With dgcol3
                    .DataPropertyName = "UnitPrice"
                    .Name = ("UnitPrice")
                    ' Shows prices with two decimals; the stored Decimal keeps its full value.
                    .DefaultCellStyle.Format = "N2"
                    .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .HeaderText = "UnitPrice"
                End With
                .Columns.Add(dgcol3)

                Dim dgcol31 As New DataGridViewTextBoxColumn

                With dgcol31
                    .DataPropertyName = "MinQuantity"
                    .Name = ("MinQuantity")
                    .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    .HeaderText = "Min Quantity"
                End With
                .Columns.Add(dgcol31)

                Dim dgcol32 As New DataGridViewTextBoxColumn

                With dgcol32
                    .DataPropertyName = "LeadTime"
                    .Name = ("LeadTime")
                    .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    .HeaderText = "LeadTime"
                End With
                .Columns.Add(dgcol32)


                Dim dgcol33 As New DataGridViewTextBoxColumn

                With dgcol33
                    .DataPropertyName = "Unit"
                    .Name = ("Unit")
                    .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    .HeaderText = "Unit"
                End With
                .Columns.Add(dgcol33)

                ' Bound after the columns exist, so each column attaches to its table column
                ' through DataPropertyName.
                .DataSource = dtRecords
            End With
            ' Brings the error and row counts in line with the empty or restored table.
            setCaptionttext()
        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to set table schema details."
            WriteMsg(msg, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the sale prices page for the clicked item number. KeepAlive is set first so this page
    ''' is kept in the journal with its rows.
    ''' </summary>
    Private Sub dgv1_CellContentClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv1.CellContentClick
        ' The row comes from the event. A header click gives RowIndex -1 and opens nothing.
        If e.RowIndex >= 0 AndAlso Me.dgv1.Columns.Item(e.ColumnIndex).Name = "ItemNumber" Then
            Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
            KeepAlive = True
            Dim p As New ItemSalePricesPage(Me.dgv1.Rows(e.RowIndex).Cells("ItemNumber").Value, "sales")
            ns.Navigate(p)
        End If
    End Sub
    ''' <summary>
    ''' Copies the shared price types so changes here don't reach the shared table. The combo shows
    ''' Type and uses TypeID as SelectedValue. Its ItemsSource is the unsorted DefaultView, so item
    ''' positions match row positions.
    ''' </summary>
    Private Sub loadAttributes()
        Me.Cursor = Cursors.Wait
        Try
            dtPriceTypes = SalePriceTypes.Copy
            cmbPriceType.SelectedValuePath = "TypeID"
            cmbPriceType.DisplayMemberPath = "Type"
            cmbPriceType.ItemsSource = dtPriceTypes.DefaultView
        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to set attributes"
            WriteMsg(msg, ex, False)
        End Try
        Me.Cursor = Cursors.Arrow
    End Sub
    ''' <summary>
    ''' Reloads the list that saveData wrote on the last unload to the local program data folder,
    ''' using the page name as the file name. A missing file just leaves the table empty. A read
    ''' error is reported and the table is left as ReadXml left it.
    ''' </summary>
    Private Sub readData()
        Try
            dtRecords.Clear()
            If My.Computer.FileSystem.FileExists(LocalUserProgramData() & "\" & Me.Name & ".xml") Then
                dtRecords.ReadXml(LocalUserProgramData() & "\" & Me.Name & ".xml")
                setCaptionttext()
            End If
        Catch ex As Exception
            WriteMsg(StringsE.UnableToReadSavedIndexFile(Me.Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Hover highlight for text boxes, removed again by MouseLeave_SetBorder.
    ''' </summary>
    Private Sub MouseEnter_SetBorder(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txt As TextBox = e.Source
        txt.BorderBrush = Brushes.LightBlue
        txt.BorderThickness = New Thickness(1)
    End Sub

    Private Sub MouseLeave_SetBorder(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txt As TextBox = e.Source
        txt.BorderBrush = Brushes.White
        txt.BorderThickness = New Thickness(0)
    End Sub

    ''' <summary>
    ''' Marked handled so the selection change doesn't go on to handlers further up the element
    ''' tree.
    ''' </summary>
    Private Sub cmbSelectionRequired_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim x As ComboBox = e.Source
        cmbSelected(x)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Counts rows that carry errors and, within them, errors on ItemNumber, PriceType and
    ''' UnitPrice. For example, three error rows, two with a bad item and one with a bad price, give
    ''' "Error lines:  3   Column Errors -   ItemNumber: 2   Unit Price: 1".
    ''' </summary>
    Private Sub setCaptionttext()
        Try
            Dim txt As String
            Dim ers, lines, qty, typ, unt As Integer
            lines = 0
            ers = 0
            For i As Integer = 0 To dtRecords.Rows.Count - 1
                If dtRecords.Rows(i).HasErrors Then
                    ers += 1
                    ' qty counts ItemNumber errors, not quantities.
                    If dtRecords.Rows(i).GetColumnError("ItemNumber") <> "" Then qty += 1
                    If dtRecords.Rows(i).GetColumnError("PriceType") <> "" Then typ += 1
                    If dtRecords.Rows(i).GetColumnError("UnitPrice") <> "" Then unt += 1
                End If
            Next
            txt = "   Column Errors -"
            If qty > 0 Then txt = txt & "   ItemNumber: " & qty.ToString
            If typ > 0 Then txt = txt & "   Price Type: " & typ.ToString
            If unt > 0 Then txt = txt & "   Unit Price: " & unt.ToString

            txtCaptionErrors.Text = "Error lines:  " & ers.ToString & txt
            ' With no selected row, lines stays -1 and the label reads "Row 0 of N". With the
            ' third row selected, it reads "Row 3 of N".
            lines = -1
            If dgv1.SelectedRows.Count > 0 Then lines = dgv1.SelectedRows(0).Index
            lblRow.Text = "Row " & (lines + 1).ToString & " of " & dtRecords.Rows.Count.ToString

        Catch ex As Exception
            Dim msg As String = Me.Title & "   Error - unable to read errors "
            WriteMsg(msg, ex, False)
        End Try

    End Sub
    ''' <summary>
    ''' Four-column CSV: PriceType, ItemNumber, Description, UnitPrice.
    ''' </summary>
    Private Sub mnuFullTemplate_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        selectfile("csv")
    End Sub
    ''' <summary>
    ''' Three-column CSV: ItemNumber, Description, UnitPrice. The price type comes from the combo
    ''' during validate.
    ''' </summary>
    Private Sub mnuImportItemNo_Desc_Price_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        selectfile("csvPriceOnly")
    End Sub
    ''' <summary>
    ''' Both Excel menu entries check the worksheet name first and then take the same import path.
    ''' </summary>
    Private Sub mnuImport_3ColExcel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If validateWorkSheetName() = False Then Exit Sub
        selectfile("xls")
    End Sub

    Private Sub mnuImport_4ColExcel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If validateWorkSheetName() = False Then Exit Sub
        selectfile("xls")
    End Sub
    ''' <summary>
    ''' An empty name turns the box yellow and adds a tooltip. A filled name clears both, so the
    ''' mark goes away on the next try.
    ''' </summary>
    Private Function validateWorkSheetName() As Boolean
        If (txtWorkSheetName.Text = "") Then
            MessageBox.Show("Worksheet name must be specified", "Excel Import", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtWorkSheetName.Background = Brushes.Yellow
            txtWorkSheetName.ToolTip = "Worksheet name must be specified"
            Return False
        End If
        txtWorkSheetName.Background = Brushes.White
        txtWorkSheetName.ToolTip = ""
        Return True
    End Function
    ''' <summary>
    ''' Replaces the list with rows read from the chosen file and then validates them. Price types,
    ''' a whole-number lead time and a selected price type are required before anything is cleared.
    ''' </summary>
    Private Sub selectfile(filetype As String)
        If dtPriceTypes.Rows.Count = 0 Then
            MessageBox.Show("Price types must be specified'", Me.Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If isWholeNumber.valid(txtLeadTime.Text) = False Then
            MessageBox.Show("Lead time must be a whole number", Me.Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim pv As DataView = New DataView(dtPriceTypes)
        pv.Sort = "Type"
        Dim ptyID As Integer
        Dim ptyDesc As String = ""
        If cmbPriceType.SelectedIndex < 0 Then
            MessageBox.Show("Price type must be specified.", Me.Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        Else
            ' The index is valid for dtPriceTypes.Rows because the combo lists that table's
            ' unsorted DefaultView.
            ptyDesc = dtPriceTypes.Rows(cmbPriceType.SelectedIndex).Item("Type")
            ptyID = dtPriceTypes.Rows(cmbPriceType.SelectedIndex).Item("TypeID")
        End If

        Dim FileExplorer As Microsoft.Win32.OpenFileDialog
        Dim file As StreamReader
        Try
            ' From here the grid is emptied even if the file dialog is cancelled. The new list can
            ' be saved, as after Clear All.
            dtRecords.Clear()
            reset()

            ' FilterIndex is 1-based, so 2 preselects the csv filter.
            If filetype = "csv" Then
                FileExplorer = New Microsoft.Win32.OpenFileDialog
                FileExplorer.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
                FileExplorer.FilterIndex = 2
                If FileExplorer.ShowDialog() = True Then
                    file = New StreamReader(FileExplorer.OpenFile)
                    If file Is Nothing Then
                        MessageBox.Show("No data loaded ", "Import CSV", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If
                    ' The whole file is read into one string, and the regex below splits it into
                    ' lines.
                    Dim sInput As String = file.ReadToEnd()
                    file.Close()

                    ' Load mode suspends notifications and constraints while many rows are added.
                    dtRecords.BeginLoadData()
                    Dim firstRow As Regex = New Regex("^([^,]+),([^,]\s*)$")

                    ' One match per line with exactly four comma-separated fields. For example,
                    ' "Retail,A100,Bolt,1.25" gives PriceType Retail, ItemNumber A100, Description
                    ' Bolt, UnitPrice 1.25, MinQuantity 1 and the lead time from the box. In
                    ' Multiline mode $ stops before "\n", so a "\r" from Windows line endings
                    ' stays in the last field, which TrimEnd removes.
                    Dim strRegex As String = "^([^,]*),([^,]*),([^,]*),([^,]*)$"
                    Dim m As Match

                    ' No line matched, so nothing is imported. The grid has already been emptied
                    ' above.
                    If Regex.Matches(sInput, strRegex, RegexOptions.Multiline).Count = 0 Then
                        MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If

                    For Each m In Regex.Matches(sInput, strRegex, RegexOptions.Multiline)
                        ' Skips the header line, recognized by its third field.
                        If m.Groups(3).Value <> "Description" Then
                            Dim LNarray() As Object = {
                                    m.Groups(1).Value,
                                    m.Groups(2).Value.TrimEnd,
                                    m.Groups(3).Value.TrimEnd,
                                    m.Groups(4).Value.TrimEnd,
                                    1,
                                    txtLeadTime.Text
                                }
                            ' With no primary key, every call adds a new row. The strings are
                            ' converted to the column types, and a price that can't convert throws
                            ' into the outer Catch. MinQuantity comes in as 1 and LeadTime as the
                            ' box text.
                            dtRecords.LoadDataRow(LNarray, False)
                        End If
                    Next
                    Try
                        ' Leaves load mode. Any constraint error raised here is ignored, and
                        ' validate checks the rows afterwards.
                        dtRecords.EndLoadData()
                    Catch
                    End Try
                End If
            ElseIf filetype = "csvPriceOnly" Then
                FileExplorer = New Microsoft.Win32.OpenFileDialog
                FileExplorer.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
                FileExplorer.FilterIndex = 2
                If FileExplorer.ShowDialog() = True Then
                    file = New StreamReader(FileExplorer.OpenFile)
                    If file Is Nothing Then
                        MessageBox.Show("No data loaded", "Import CSV", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If
                    Dim sInput As String = file.ReadToEnd()
                    file.Close()

                    dtRecords.BeginLoadData()
                    Dim firstRow As Regex = New Regex("^([^,]+),([^,]\s*)$")

                    ' Three fields per line. The first field "ItemNumber" marks the header line.
                    ' PriceType is loaded as an empty string, so validate gives every row the
                    ' selected type. For example, "A100,Bolt,1.25" becomes a row with type "",
                    ' A100, Bolt, 1.25.
                    Dim strRegex As String = "^([^,]*),([^,]*),([^,]*)$"
                    Dim m As Match

                    If Regex.Matches(sInput, strRegex, RegexOptions.Multiline).Count = 0 Then
                        MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If

                    For Each m In Regex.Matches(sInput, strRegex, RegexOptions.Multiline)
                        If m.Groups(1).Value <> "ItemNumber" Then
                            Dim LNarray() As Object = {
                                "",
                                m.Groups(1).Value,
                                m.Groups(2).Value.TrimEnd,
                                m.Groups(3).Value.TrimEnd,
                                1,
                                txtLeadTime.Text
                            }
                            dtRecords.LoadDataRow(LNarray, False)
                        End If
                    Next
                    Try
                        dtRecords.EndLoadData()
                    Catch
                    End Try
                End If

            ElseIf filetype = "xls" Then
                FileExplorer = New Microsoft.Win32.OpenFileDialog
                ' The second filter, .xlsx, is preselected.
                FileExplorer.Filter = "2003 Excel files (*.xls)|*.xls|Excel files (*.xlsx)|*.xlsx|All files (*.*)|*.*"
                FileExplorer.FilterIndex = 2
                If FileExplorer.ShowDialog() = True Then
                    Dim strConnection As String
                    ' ACE OLE DB reads .xlsx files. HDR=YES takes column names from the first
                    ' sheet row, so header cells named like the table columns (the template uses
                    ' ItemNumber, Description, UnitPrice, MinQuantity) fill those columns.
                    strConnection = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & FileExplorer.FileName & ";Persist Security Info=False;Extended Properties=""Excel 12.0 Xml;HDR=YES"";"
                    ' Files ending in .xls use the Jet provider instead. MAXSCANROWS sets how many
                    ' rows it scans to guess column types.
                    If FileExplorer.FileName.EndsWith(".xls") Then
                        strConnection = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + FileExplorer.FileName + ";Extended Properties=""Excel 8.0;HDR=YES;MAXSCANROWS=16;"";"
                    End If

                    Dim MyConnection As OleDbConnection
                    Dim DataAdapter As OleDbDataAdapter
                    MyConnection = New System.Data.OleDb.OleDbConnection(strConnection)
                    ' Square brackets are stripped because the name is wrapped in [ ...$]. For
                    ' example, "Prices" becomes "Select * from [Prices$]".
                    DataAdapter = New OleDbDataAdapter("Select * from [" & txtWorkSheetName.Text.Replace("[", "").Replace("]", "") & "$]", strConnection)
                    MyConnection.Open()
                    ' Fill adds one row per sheet row. Sheet columns whose names don't match are
                    ' added to dtRecords as new columns, by the adapter's default schema action.
                    DataAdapter.Fill(dtRecords)
                    MyConnection.Close()
                End If
            End If
        Catch ex As Exception
            ' A read failure is reported only while no row carries an error.
            If dtRecords.HasErrors = False Then WriteMsg(StringsE.UnableToReadFileForImport(Me.Title), ex, False)
        End Try

        ' Reached on every path, including a cancelled dialog. Rows are committed, then validated
        ' so defaults, IDs and errors are filled, then counted.
        dtRecords.AcceptChanges()
        validate()
        setCaptionttext()

    End Sub

    ''' <summary>
    ''' Sets every row's lead time to the box value and blanks its price type. validate then gives
    ''' all rows the selected price type. For example, with lead time 5 and type "Retail" selected,
    ''' every row ends up with 5 and Retail.
    ''' </summary>
    Private Sub btnResetDefault_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If isWholeNumber.valid(txtLeadTime.Text) = False Then
            MessageBox.Show("Lead time must be a whole number", Me.Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        For Each row As DataRow In dtRecords.Rows
            row("LeadTime") = System.Convert.ToInt32(txtLeadTime.Text)
            row("PriceType") = ""
        Next
        validate()
    End Sub

    'set item and  unit id 
    Private Sub btnValidateAll_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        lblCaptionText.Text = Strings1.StatusTransactionStarted
        validate()
    End Sub

    ''' <summary>
    ''' Checks and completes every row, and returns True only when no row is left with an error.
    ''' Errors and missing settings show a message and return False.
    ''' </summary>
    Private Function validate() As Boolean
        Try
            ' Commits a cell still being edited, so the value typed into it is part of the check.
            dgv1.CommitEdit(DataGridViewDataErrorContexts.Commit)
            'validate all data
            If dtPriceTypes.Rows.Count = 0 Then
                MessageBox.Show("Price types must be specified'", Me.Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            If isWholeNumber.valid(txtLeadTime.Text) = False Then
                MessageBox.Show("Lead time must be a whole number", Me.Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            Dim rowErr, typID As Integer

            Dim pv As DataView = New DataView(dtPriceTypes)
            pv.Sort = "Type"
            Dim qty As Integer
            Dim ptyDesc As String
            ptyDesc = ""
            If cmbPriceType.SelectedIndex < 0 Then
                MessageBox.Show("Price type must be specified.", Me.Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            Else
                ptyDesc = dtPriceTypes.Rows(cmbPriceType.SelectedIndex).Item("Type")
                typID = dtPriceTypes.Rows(cmbPriceType.SelectedIndex).Item("TypeID")
            End If

            Me.Cursor = Cursors.Wait
            ' qty holds the default lead time here, not a quantity.
            qty = System.Convert.ToInt32(txtLeadTime.Text)
            Dim dt As DataTable = New DataTable()
            dt.MinimumCapacity = 1
            ' Each row's errors are cleared first, so only problems found in this pass remain.
            For Each row As DataRow In dtRecords.Rows
                row.ClearErrors()
                ' Empty fields get defaults: "" for text, the box lead time, quantity 1 and price
                ' 0. This lets the string and number tests below run without DBNull.
                If IsDBNull(row("ItemNumber")) Then row("ItemNumber") = ""
                If IsDBNull(row("LeadTime")) Then row("LeadTime") = qty
                If IsDBNull(row("Description")) Then row("Description") = ""
                If IsDBNull(row("MinQuantity")) Then row("MinQuantity") = 1
                If IsDBNull(row("PriceType")) Then row("PriceType") = ""
                If IsDBNull(row("UnitPrice")) Then row("UnitPrice") = 0
                ' Looks the item up by number. A match replaces the number, description, unit and
                ' uomID with the stored values. No match marks ItemNumber and sets uomID 0 with
                ' unit "n.a.".
                dt = ItemHeader(CStr(row("ItemNumber")), False).Copy
                If dt.Rows.Count = 0 Then
                    row.SetColumnError("ItemNumber", "Invalid Item Number")
                    row("uomID") = 0
                    row("Unit") = "n.a."
                Else
                    row("ItemNumber") = dt.Rows(0).Item("ItemNumber")
                    row("Description") = dt.Rows(0).Item("ItemDesc")
                    row("Unit") = dt.Rows(0).Item("Unit")
                    row("uomID") = dt.Rows(0).Item("uomID")
                End If
                dt.Clear()

                ' A blank type takes the selected type and its ID. Any other text must exist among
                ' the price types.
                If row("PriceType") = "" Then
                    row("PriceType") = ptyDesc
                    row("PriceTypeID") = typID
                Else
                    ' Find needs the view sorted on Type, which is why pv is sorted. It returns
                    ' the row's position in the view, or -1 when no type has that name.
                    rowErr = pv.Find(row("PriceType"))
                    If rowErr < 0 Then
                        row.SetColumnError("PriceType", "Price Type not defined")
                    Else
                        row("PriceTypeID") = pv(rowErr).Item("TypeID")
                    End If
                End If
                ' Bad quantities and lead times are replaced quietly instead of being flagged:
                ' quantity becomes 1 and lead time becomes the box value.
                If isWholeNumber.valid(row("MinQuantity")) = False Then
                    row("MinQuantity") = 1
                End If

                If isWholeNumber.valid(row("LeadTime")) = False Then
                    row("LeadTime") = System.Convert.ToInt32(txtLeadTime.Text)
                End If

                ' The Decimal cell is read as text and checked with verifyDecimal. Only a failed
                ' check marks UnitPrice.
                Dim unt As String = row.Item("UnitPrice")
                Dim untPrice As Decimal = 0

                If verifyDecimal.valid(unt, untPrice) = False Then row.SetColumnError("UnitPrice", "Price must be a value")

            Next
        Catch ex As Exception
            WriteMsg(StringsE.UnableToValidate(Title), ex, False)
            Return False
        End Try
        ' Commits the filled-in values. The status then shows the row count, and the return value
        ' reports whether any row still has an error.
        dtRecords.AcceptChanges()
        Me.Cursor = Cursors.Arrow
        setCaptionttext()
        lblCaptionText.Text = "Records Validated: " & dtRecords.Rows.Count.ToString
        If dtRecords.HasErrors = True Then
            MessageBox.Show("Errors found", Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' The Excel template's header names match the table columns, so a filled-in template imports
    ''' through the Excel path. LeadTime is left out and is filled from the box during validate.
    ''' </summary>
    Private Sub btnTemplateExcel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim p As New ExcelPrintData
        Dim a As New ArrayList
        a.Add("ItemNumber")
        a.Add("Description")
        a.Add("UnitPrice")
        a.Add("MinQuantity")
        'leadTime default to general settings
        p.ImportTemplate(a)
    End Sub

    Private Sub dgv1_SelectionChanged(sender As Object, e As System.EventArgs) Handles dgv1.SelectionChanged
        setCaptionttext()
    End Sub

    ''' <summary>
    ''' Moving the current cell also moves the full-row selection, which raises SelectionChanged and
    ''' updates the row label. Nothing happens on the last row or when no row is selected.
    ''' </summary>
    Private Sub btnNext_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If dgv1.SelectedRows.Count > 0 Then
            If dgv1.SelectedRows(0).Index < dgv1.Rows.Count - 1 Then dgv1.CurrentCell = Me.dgv1.Rows(dgv1.CurrentCell.RowIndex + 1).Cells(0)
        End If
    End Sub

    ''' <summary>
    ''' Same as btnNext but moves up, stopping at the first row.
    ''' </summary>
    Private Sub btnPrevious_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If dgv1.SelectedRows.Count > 0 Then
            If dgv1.SelectedRows(0).Index > 0 Then dgv1.CurrentCell = Me.dgv1.Rows(dgv1.CurrentCell.RowIndex - 1).Cells(0)
        End If
    End Sub

    ''' <summary>
    ''' Empties the list and resets the status, so the next Save sends only what is added
    ''' afterwards.
    ''' </summary>
    Private Sub btnClearAll_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        dtRecords.Clear()
        setCaptionttext()
        reset()
    End Sub
    ''' <summary>
    ''' Any change to the list enables Save again after a successful save disabled it.
    ''' </summary>
    Private Sub reset()
        lblCaptionText.Text = Strings1.StatusPreview
        btnImportSave.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Removing the grid row deletes its bound DataRow. AcceptChanges then drops it from Rows,
    ''' because reading a Deleted row's fields in validate's loop would throw.
    ''' </summary>
    Private Sub btnRemove_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If dgv1.SelectedRows.Count = 0 Then Exit Sub
        dgv1.Rows.RemoveAt(dgv1.SelectedRows(0).Index)
        dtRecords.AcceptChanges()
        reset()
    End Sub
    ''' <summary>
    ''' Enter or Escape searches for the typed text. Exactly one match adds that item. No match, or
    ''' several matches, turns the box yellow and keeps the text so it can be refined.
    ''' </summary>
    Private Sub txtNewItem_Keydown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Escape Or e.Key = Key.Escape Or e.Key = Key.Enter Then
            Dim dt As New DataTable
            dt = ItemSearch(txtNewItem.Text).Copy
            If dt.Rows.Count = 1 Then
                NewItemEntry(CStr(dt.Rows(0).Item("ItemNumber")), CStr(dt.Rows(0).Item("ItemDesc")), CInt(dt.Rows(0).Item("uomID")), CStr(dt.Rows(0).Item("Unit")))
                txtNewItem.Background = Brushes.White
                txtNewItem.Text = ""
            Else
                txtNewItem.Background = Brushes.Yellow
            End If
            txtNewItem.Focus()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Button version of the search in txtNewItem_Keydown, with the same one-match rule.
    ''' </summary>
    Private Sub btnGo_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim dt As New DataTable
        dt = ItemSearch(txtNewItem.Text).Copy
        If dt.Rows.Count = 1 Then
            NewItemEntry(CStr(dt.Rows(0).Item("ItemNumber")), CStr(dt.Rows(0).Item("ItemDesc")), CInt(dt.Rows(0).Item("uomID")), CStr(dt.Rows(0).Item("Unit")))
            txtNewItem.Background = Brushes.White
            txtNewItem.Text = ""
        Else
            txtNewItem.Background = Brushes.Yellow
        End If
        txtNewItem.Focus()
    End Sub

    ''' <summary>
    ''' Adds the item chosen in the search dialog. The dialog is disposed whichever way it closes.
    ''' </summary>
    Private Sub btnViewAdditionalSearch_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim p As New frmInvSearch1
        p.ShowDialog()
        If p.DialogResult = Windows.Forms.DialogResult.OK Then
            NewItemEntry(p.findItem, p.ItemDesc, 0, p.itemUnit) '0 = invalid, o.w. price setting refernces will be done by items that have price settings only
        End If
        p.Dispose()
    End Sub

    ''' <summary>
    ''' Puts a new row for the item at the top of the list with the selected price type, price 0,
    ''' quantity 1 and the box lead time. A blank item number is ignored. Unit and uomID are filled
    ''' when validate looks the item up.
    ''' </summary>
    Private Sub NewItemEntry(ByVal itemno As String, ByVal itemdesc As String, ByVal uomID As Integer, ByVal Unit As String)
        Try
            If itemno = "" Then Exit Sub

            Dim row As DataRow
            Dim newrowidx As Integer
            newrowidx = cmbPriceType.SelectedIndex
            If newrowidx < 0 Then
                MessageBox.Show("Price code must be selected", Me.Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            If isWholeNumber.valid(txtLeadTime.Text) = False Then
                MessageBox.Show("Lead time must be a whole number", Me.Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            row = dtRecords.NewRow
            row.Item("ItemNumber") = itemno
            row.Item("Description") = itemdesc
            row.Item("PriceType") = cmbPriceType.Text
            ' SelectedValue is the TypeID, because loadAttributes set SelectedValuePath.
            row.Item("PriceTypeID") = cmbPriceType.SelectedValue
            row.Item("UnitPrice") = 0

            row("LeadTime") = System.Convert.ToInt32(txtLeadTime.Text)
            row("MinQuantity") = 1
            ' Inserted at position 0 so the new item appears first, and the current cell is moved
            ' to it.
            dtRecords.Rows.InsertAt(row, 0)
            dgv1.CurrentCell = Me.dgv1.Rows(0).Cells(0)
            txtNewItem.Text = ""
        Catch ex As Exception
            WriteMsg(StringsE.UnableToAddRecord(Me.Title), ex, False)
        End Try


    End Sub

    ''' <summary>
    ''' Handling this event keeps the grid from showing its default error dialog. That dialog would
    ''' appear for a combo value not in the price type list, or for text that doesn't convert to a
    ''' number column.
    ''' </summary>
    Private Sub dgv1_DataError(sender As Object, e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgv1.DataError
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Sends the list only after the user confirms and validate finds no errors. On success, Save
    ''' stays disabled until the list changes (see reset), so the same rows aren't sent twice.
    ''' </summary>
    Private Sub btnImportSave_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If dtRecords.Rows.Count = 0 Then Exit Sub

        Dim msgbx As String = MessageBox.Show("Save new records?", Me.Title, MessageBoxButtons.OKCancel, MessageBoxIcon.Question)

        If msgbx = DialogResult.OK Then
            Try
                lblCaptionText.Text = Strings1.StatusTransactionStarted
                If validate() = False Then Exit Sub

                Me.Cursor = Cursors.Wait
                Dim l_trnsaction As Boolean
                dtRecords.AcceptChanges()
                ' A service channel is created for this one call and closed right after it. The
                ' server's Boolean result decides the status text.
                Dim x As IOperations = ChannelFactoryOp.CreateChannel
                l_trnsaction = x.SalePriceTableInsert(Me.dtRecords, My.Settings.UserID, m_UserS)
                CType(x, ICommunicationObject).Close()
                Me.Cursor = Cursors.Arrow
                If l_trnsaction = True Then
                    setCaptionttext()
                    lblCaptionText.Text = Strings1.TransactionSaved
                    btnImportSave.IsEnabled = False
                Else
                    lblCaptionText.Text = StringsE.TrnFailedAtServer
                End If

            Catch ex As Exception
                WriteMsg(StringsE.UnableToSaveTransaction(Me.Title), ex, False)
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Runs on every unload, including the move to the item page, so the list and settings are
    ''' always written out.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        saveData()
        saveIndexes()
    End Sub
    Private Sub saveData()
        ' Writing the schema with the data lets readData restore the column types.
        dtRecords.WriteXml(LocalUserProgramData() & "\" & Me.Name & ".xml", XmlWriteMode.WriteSchema)
    End Sub
    ''' <summary>
    ''' Stores the price type index, lead time and worksheet name under the page's key in the
    ''' current user's registry. The key is created on the first save, and any registry error is
    ''' ignored.
    ''' </summary>
    Private Sub saveIndexes()
        Try
            Dim dkey, sKey As RegistryKey
            Dim skey2 As RegistryKey
            dkey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not dkey Is Nothing Then
                dkey.SetValue("ty", cmbPriceType.SelectedIndex.ToString)
                dkey.SetValue("lt", txtLeadTime.Text)
                dkey.SetValue("worksheet", txtWorkSheetName.Text)
                dkey.Close()
            Else
                ' First save for this user: creates Software\Beltevex\<page name> under HKCU.
                skey2 = Registry.CurrentUser.OpenSubKey("Software", True)
                dkey = skey2.CreateSubKey("Beltevex")
                sKey = dkey.CreateSubKey(Me.Name)
                sKey.SetValue("ty", cmbPriceType.SelectedIndex.ToString)
                sKey.SetValue("lt", txtLeadTime.Text)
                sKey.SetValue("worksheet", txtWorkSheetName.Text)
                sKey.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Marks Backspace as handled so it goes no further up the element tree.
    ''' </summary>
    Private Sub BackKey_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Back Then
            e.Handled = True
        End If
    End Sub
End Class
