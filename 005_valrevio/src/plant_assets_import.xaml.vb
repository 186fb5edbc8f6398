' Stages plant equipment tags in a WinForms grid hosted on a WPF page, checks them, and sends them
' to a service to be saved. Rows come from a two-column CSV file, from an Excel worksheet read
' through OLE DB, or are typed one at a time. Every path writes into dtRecords, the table the grid
' is bound to. validate fills blank cells, applies the default category chosen in cmbCat, resolves
' category IDs from dtType and sets per-column errors, checking each tag with the service;
' setCaptionttext then counts the rows with errors. Saving runs validate again and sends the table
' only when no row has an error, and on unload the table is written to XML and the combo index to
' the registry.
Option Compare Text
Option Explicit On

Imports System.ServiceModel
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports System.Windows.Forms
Imports Application = System.Windows.Application
Imports MessageBox = System.Windows.Forms.MessageBox
Imports Cursors = System.Windows.Input.Cursors
Imports KeyEventArgs = System.Windows.Input.KeyEventArgs
Imports Color = System.Drawing.Color
Imports SystemColors = System.Drawing.SystemColors
Imports OpenFileDialog = Microsoft.Win32.OpenFileDialog
Imports mireto
Imports pelrirex
Imports gartara

Partial Public Class PlantAssetsImportPage
    Inherits Page

    ''' <summary>
    ''' Staging table bound to dgv1. Its TagNo column is unique, so adding a second row with the
    ''' same TagNo throws unless the add happens inside a BeginLoadData/EndLoadData block. The page
    ''' writes it to an XML file named after itself and reads it back from there.
    ''' </summary>
    Private dtRecords As New DataTable("records")
    ''' <summary>
    ''' Zeroed by validate and setCaptionttext. setCaptionttext adds one for each row that has a
    ''' TagNo column error.
    ''' </summary>
    Private categoryError As Int32
    Private MatError As Int32

    Private bmError As Int32
    Private bbError As Int32
    Private itemError As Int32
    Private lp As Int32
    Private pc As Int32
    ''' <summary>
    ''' Category list with Category, CategoryID and Display columns. cmbCat is bound to its unsorted
    ''' DefaultView, so a combo index is also a row index here, and the code reads
    ''' dtType.Rows(cmbCat.SelectedIndex).
    ''' </summary>
    Private dtType As New DataTable

    ''' <summary>
    ''' The order matters. loadWorkStationTypes must fill dtType before tableSchema copies its
    ''' categories into the grid's combo column, and tableSchema must define the columns before
    ''' readData loads saved rows into them.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        statBarSettings()
        loadWorkStationTypes()
        tableSchema()
        readData()
        reset()

    End Sub
    Private Sub statBarSettings()
        Try
        Catch ex As Exception
            Dim msgTitle As String = Title & "  Error - unable to apply settngs  "
            ErrorLog.WriteMsg(msgTitle, ex, False)
        End Try
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub
    Private Sub mnuAdminHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub mnuAdminAbout_Click(sender As Object, e As RoutedEventArgs)
        Dim gui = New frmAbout
        gui.Show()
    End Sub
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim gui As New ManualWindow(UserManual.HomePage, WindowTitle)
        gui.WindowStartupLocation = WindowStartupLocation.CenterScreen
        gui.Show()
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        ' Goes back through the navigation journal when there is an entry; otherwise it navigates
        ' to the menu page by its relative XAML path.
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Me.NavigationService.Navigate(New Uri("hmp_mnp.xaml", UriKind.Relative))
        End If
    End Sub
    Private Sub runNavigateCategoryPageMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' KeepAlive keeps this page instance, and with it the staged rows, in the journal, so
        ' coming back from the category page returns the same grid contents.
        KeepAlive = True

        Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
        Dim gui = New CategoryPage
        nav.Navigate(gui)

        lblCategory.Foreground = Brushes.DarkRed
        e.Handled = True


    End Sub
    '
    ' ++++++++++++++++     Datatable  + Datagrid  Events     +++++++++++++++++++++++++++++++++++++++++++++++++++
    '
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        ' Exports whatever table the grid is currently bound to, which is dtRecords after
        ' tableSchema.
        Dim cp As New ExcelPrintData
        cp.CopyToExcel(CType(dgv1.DataSource, DataTable), "")
    End Sub
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim cp As New PrintGrids
        cp.SourceTable = CType(dgv1.DataSource, DataTable)
        cp.PrintDatatable(Title, "", "Status: " & lblEmailStatus.Text, "", True, True)
    End Sub
    ''' <summary>
    ''' Rebuilds the table and the grid columns from scratch, clearing rows, constraints and columns
    ''' first, so a second call does not add a second set of columns. The grid only shows the
    ''' columns added below, because AutoGenerateColumns is False. NetCost, EquipTypeID and Supplier
    ''' therefore exist in the table but never appear on screen.
    ''' </summary>
    Private Sub tableSchema()  'define table schema
        Dim CategoryComboBox As DataGridViewComboBoxColumn
        Dim txtTagNo As DataGridViewTextBoxColumn
        Dim txtTagName As DataGridViewTextBoxColumn
        Dim cd As CalendarColumn
        Dim txtElapsedHours As DataGridViewTextBoxColumn
        Dim txtLocation As DataGridViewTextBoxColumn
        Dim txtInputRange As DataGridViewTextBoxColumn
        Dim txtOutputRange As DataGridViewTextBoxColumn
        Dim txtManufacturer As DataGridViewTextBoxColumn
        Dim test As Int32
        Dim msgTitle As String

        Try
            ' Define Datatable 
            Me.dtRecords.Clear()
            Me.dtRecords.Constraints.Clear()
            Me.dtRecords.Columns.Clear()

            ' TagNo uniqueness follows the table's CaseSensitive setting, which is false by
            ' default, so "ab1" and "AB1" collide. NewItemEntry and validate's duplicate search
            ' also ignore case.
            Me.dtRecords.Columns.Add("TagNo", GetType(String)).Unique = True
            Me.dtRecords.Columns.Add("TagName", GetType(String))
            Me.dtRecords.Columns.Add("Category", GetType(String))
            Me.dtRecords.Columns.Add("Location", GetType(String))
            Me.dtRecords.Columns.Add("InputRange", GetType(String))
            Me.dtRecords.Columns.Add("OutputRange", GetType(String))
            Me.dtRecords.Columns.Add("Manufacturer", GetType(String))
            Me.dtRecords.Columns.Add("Supplier", GetType(String))
            Me.dtRecords.Columns.Add("DateInstalled", GetType(String))
            Me.dtRecords.Columns.Add("ElapsedHours", GetType(String))
            ' The only typed numeric link to a category. validate sets it either from the default
            ' category or from the category matched by name.
            Me.dtRecords.Columns.Add("EquipTypeID", GetType(Int32))
            Me.dtRecords.Columns.Add("NetCost", GetType(Decimal))
            Me.dtRecords.Columns("NetCost").ColumnMapping = MappingType.Hidden
            Me.dtRecords.Columns("EquipTypeID").ColumnMapping = MappingType.Hidden

            Me.dtRecords.Columns("Supplier").ColumnMapping = MappingType.Hidden

            ' Define datagrid view
            With Me.dgv1
                .Columns.Clear()
                ' EditOnEnter starts editing as soon as a cell takes focus, so a single click is
                ' enough to type into a cell.
                .EditMode = DataGridViewEditMode.EditOnEnter
                .TopLeftHeaderCell.Value = ""
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect
                .AllowUserToAddRows = False
                .ScrollBars = ScrollBars.Both
                .AllowUserToDeleteRows = False
                .RowsDefaultCellStyle.BackColor = Color.White
                .AlternatingRowsDefaultCellStyle.BackColor = Color.AliceBlue
                .AlternatingRowsDefaultCellStyle.ForeColor = Color.Black
                .BackgroundColor = SystemColors.Window
                .BorderStyle = BorderStyle.None
                .ForeColor = Color.Black
                .DefaultCellStyle.SelectionForeColor = Color.Black
                .DefaultCellStyle.SelectionBackColor = Color.LightBlue
                .AutoGenerateColumns = False
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                .ReadOnly = False

                .RowHeadersDefaultCellStyle.ForeColor = Color.Black
                .RowHeadersDefaultCellStyle.BackColor = Color.Silver
                .RowHeadersDefaultCellStyle.SelectionBackColor = Color.LightBlue
                .ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
                .ColumnHeadersDefaultCellStyle.BackColor = Color.Silver

                txtTagNo = New DataGridViewTextBoxColumn
                txtTagNo.DataPropertyName = "TagNo"
                txtTagNo.Name = "TagNo"
                txtTagNo.HeaderText = "TagNo"
                txtTagNo.FillWeight = 95
                .Columns.Add(txtTagNo)

                txtTagName = New DataGridViewTextBoxColumn
                txtTagName.DataPropertyName = "TagName"
                txtTagName.Name = "TagName"
                txtTagName.HeaderText = "TagName"
                txtTagName.FillWeight = 125
                .Columns.Add(txtTagName)

                ' The drop-down items are the Category strings from dtType, copied once here, so
                ' categories loaded later do not appear. DisplayStyle Nothing draws the cell as
                ' plain text until it is edited. A stored Category that is not among the items
                ' makes the grid raise DataError, which dgv1_DataError cancels.
                CategoryComboBox = New DataGridViewComboBoxColumn()
                CategoryComboBox.Name = "Category"
                CategoryComboBox.HeaderText = "Category"
                CategoryComboBox.FillWeight = 85
                CategoryComboBox.DataPropertyName = "Category"
                CategoryComboBox.DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
                ' Add the values to be populated inthe category drop-down box

                For test = 0 To dtType.Rows.Count - 1
                    CategoryComboBox.Items.Add(dtType.Rows(test).Item("Category"))
                Next
                .Columns.Add(CategoryComboBox)

                txtLocation = New DataGridViewTextBoxColumn
                txtLocation.DataPropertyName = "Location"
                txtLocation.Name = "Location"
                txtLocation.HeaderText = "Location"
                txtLocation.FillWeight = 125
                .Columns.Add(txtLocation)

                txtInputRange = New DataGridViewTextBoxColumn
                txtInputRange.DataPropertyName = "InputRange"
                txtInputRange.Name = "InputRange"
                txtInputRange.HeaderText = "Input"
                txtInputRange.FillWeight = 95
                .Columns.Add(txtInputRange)

                txtOutputRange = New DataGridViewTextBoxColumn
                txtOutputRange.DataPropertyName = "OutputRange"
                txtOutputRange.Name = "OutputRange"
                txtOutputRange.HeaderText = "Output"
                txtOutputRange.FillWeight = 95
                .Columns.Add(txtOutputRange)

                txtManufacturer = New DataGridViewTextBoxColumn
                txtManufacturer.DataPropertyName = "Manufacturer"
                txtManufacturer.Name = "Manufacturer"
                txtManufacturer.HeaderText = "Manufacturer"
                txtManufacturer.FillWeight = 125
                .Columns.Add(txtManufacturer)

                ' CalendarColumn is a custom column type. Format "d" shows a short date, but the
                ' bound table column is a String, so the value stored is text such as the
                ' Now.ToShortDateString that validate and NewItemEntry write.
                cd = New CalendarColumn
                cd.DataPropertyName = "DateInstalled"
                cd.Name = "DateInstalled"
                cd.HeaderText = "Installed"
                cd.DefaultCellStyle.Format = "d"
                cd.FillWeight = 125
                .Columns.Add(cd)

                txtElapsedHours = New DataGridViewTextBoxColumn
                txtElapsedHours.DataPropertyName = "ElapsedHours"
                txtElapsedHours.Name = "ElapsedHours"
                txtElapsedHours.HeaderText = "ElapsedHours"
                txtElapsedHours.FillWeight = 125
                .Columns.Add(txtElapsedHours)


                ' Binding happens after every column exists, so each grid column attaches to its
                ' table column through DataPropertyName.
                .DataSource = Me.dtRecords


            End With

            setCaptionttext()

        Catch ex As Exception
            msgTitle = Title & " , Error  - unable to set table schema details."
            ErrorLog.WriteMsg(msgTitle, ex, False)
        End Try

    End Sub
    ''' <summary>
    ''' Cancelling the event stops the grid from showing its own error dialog when a value cannot be
    ''' formatted or parsed, for example a Category that is not in the drop-down. The value stays in
    ''' the table for validate to check.
    ''' </summary>
    Private Sub dgv1_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgv1.DataError
        e.Cancel = True
    End Sub
    ''' <summary>
    ''' Fills dtType from the attribute cache and binds cmbCat to it. The combo shows the Display
    ''' column, which is the indented tree text, and carries CategoryID as its selected value.
    ''' </summary>
    Private Sub loadWorkStationTypes()
        'Purpose: Load 
        Dim msgTitle As String
        Try
            dtType = AttributeCache.EquipmentCategoryAsIndentedTreeStructure

            cmbCat.DisplayMemberPath = "Display"
            cmbCat.SelectedValuePath = "CategoryID"
            cmbCat.ItemsSource = dtType.DefaultView
        Catch ex As Exception
            msgTitle = Title & " , Error - unable to load attributes"
            ErrorLog.WriteMsg(msgTitle, ex, False)
        End Try

    End Sub
    Private Sub readData()
        Try
            ' Reloads the preview that saveData wrote on the last unload, from the user's program
            ' data folder. When no such file exists, the table stays empty.
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData & "\" & Me.Name & ".xml") Then
                Me.dtRecords.ReadXml(filepaths.LocalUserProgramData & "\" & Me.Name & ".xml")
                setCaptionttext()
            End If
        Catch ex As Exception
            Dim msgTitle = Title & ", Error  - unable to read saved preview file"
            ErrorLog.WriteMsg(msgTitle, ex, False)
        End Try
    End Sub
    Private Sub btnFind_Click(sender As Object, e As RoutedEventArgs)
        ' The text must pass the whole-number check before the implicit String-to-Int32 conversion
        ' on the next line.
        If isWholeNumber.valid(txtCurrentRow.Text) = False Then Exit Sub
        Dim row As Int32 = txtCurrentRow.Text
        ' The typed number is 1-based. For example, 5 scrolls to grid index 4 and makes it
        ' current; 0, negative values and values above the row count are ignored.
        If row > Me.dgv1.Rows.Count OrElse row < 1 Then
            Exit Sub
        End If
        Me.dgv1.FirstDisplayedScrollingRowIndex = row - 1
        ' Because of FullRowSelect, setting CurrentCell also selects the row, and setCaptionttext
        ' reads that selection for the row label.
        Me.dgv1.CurrentCell = Me.dgv1.Rows(row - 1).Cells(0)
        setCaptionttext()
    End Sub
    ''' <summary>
    ''' Recounts everything on each call rather than tracking changes: the number of rows with any
    ''' error, and the selected row's position for the "Row n of m" label and the find box.
    ''' </summary>
    Private Sub setCaptionttext()
        'Purpose: Display errors 
        '
        'Parameters: None
        Dim ctr As Int32
        Dim ErrLines As Int32
        Dim msgTitle As String
        Try
            ctr = 0
            ErrLines = 0

            Me.MatError = 0
            Me.categoryError = 0
            Me.bmError = 0
            Me.bbError = 0
            Me.itemError = 0
            For ctr = 0 To Me.dtRecords.Rows.Count - 1
                If Me.dtRecords.Rows(ctr).HasErrors Then
                    ErrLines += 1
                    ' GetColumnError returns an empty string when the column has no error, so ">
                    ' ''" is true only when a message is set. Only TagNo errors are counted here.
                    If Me.dtRecords.Rows(ctr).GetColumnError("TagNo") > "" Then
                        Me.categoryError += 1
                    End If

                End If
            Next
            txtCaptionErrors.Text = "Error lines:  " & ErrLines.ToString
            ' -1 stands for "no selection", so the label reads "Row 0 of m" and the find box shows
            ' 0.
            ctr = -1
            If dgv1.SelectedRows.Count > 0 Then
                ctr = dgv1.SelectedRows(0).Index
            End If
            lblRow.Text = "Row " & (ctr + 1).ToString & " of " & Me.dtRecords.Rows.Count.ToString
            txtCurrentRow.Text = (ctr + 1).ToString
        Catch ex As Exception
            msgTitle = Title & "   Error - unable to read errors "
            ErrorLog.WriteMsg(msgTitle, ex, False)

        End Try
    End Sub
    '
    ' ++++++++++++++++     Import Menu    +++++++++++++++++++++++++++++++++++++++++++++++++++
    '
    Private Sub mnuImportItemNo_Desc_Click(sender As Object, e As RoutedEventArgs)
        selectfile("csvBasic")
    End Sub
    Private Sub mnuImport_Excel_Click(sender As Object, e As RoutedEventArgs)
        ' The Excel path reads from the worksheet named in this box, so an empty name is refused
        ' before the file dialog opens.
        If txtWorkSheetName.Text = "" Then
            MessageBox.Show("Worksheet name must be specified", "Excel Import", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        selectfile("xls")

    End Sub
    ''' <summary>
    ''' Both paths add rows to dtRecords and never replace the ones already there. validate runs at
    ''' the end in every case, including a cancelled dialog or a caught exception, so it may ask for
    ''' a default type even when nothing was loaded.
    ''' </summary>
    Private Sub selectfile(ByVal filetype As String)
        Dim file As String
        Dim a As MatchCollection
        Dim m As Match
        Try
            If filetype = "csvBasic" Then
                Dim dlg As New Microsoft.Win32.OpenFileDialog()
                Dim str As StreamReader
                dlg.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
                dlg.FilterIndex = 2
                ' ShowDialog returns a nullable Boolean. Cancel gives False and closing the dialog
                ' can give Nothing; neither equals True.
                If dlg.ShowDialog() = True Then
                    str = New StreamReader(dlg.OpenFile())
                    ' Check file has content
                    If str Is Nothing Then
                        MessageBox.Show("No data loaded", "Import CSV", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If
                    ' Reads the whole file into one string and closes the reader before the regex
                    ' runs over it.
                    file = str.ReadToEnd

                    str.Close()
                    '   Load csv Data into temporary table
                    Me.dtRecords.BeginLoadData()
                    'Step 1: Does not have headings + contents insert into temp table 
                    Dim x As String = "^([^,]*),([^,]*)$"
                    ' Check file can be parsed

                    ' Check file can be parsed
                    a = Regex.Matches(file, x, RegexOptions.Multiline)
                    ' No line with exactly two comma-separated fields means nothing can be loaded.
                    ' The load block opened above is not ended on this path.
                    If a.Count = 0 Then
                        MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If
                    ' Multiline makes ^ and $ match at each line, and $ matches before "\n" only.
                    ' A line with no comma or with more than one comma does not match and is
                    ' skipped without notice. In a CRLF file the "\r" stays in the second field,
                    ' which TrimEnd removes: "T-100,Pump A\r\n" gives TagNo "T-100" and TagName
                    ' "Pump A".
                    For Each m In Regex.Matches(file, x, RegexOptions.Multiline)
                        ' Under Option Compare Text this comparison ignores case, so a header line
                        ' starting "tagno," is skipped as well.
                        If m.Groups(1).Value = "TagNo" Then Continue For
                        ' With two values, LoadDataRow fills only TagNo and TagName and the other
                        ' columns stay DBNull until validate fills them. The table has no primary
                        ' key, so every call adds a new row rather than updating one.
                        Dim o(1) As Object
                        o(0) = m.Groups(1).Value
                        o(1) = m.Groups(2).Value.TrimEnd
                        Me.dtRecords.LoadDataRow(o, False)
                    Next
                    Try   ' Duplicates in file will solved here !!
                        ' BeginLoadData suspends the TagNo constraint while loading, so duplicate
                        ' TagNo values in the file only surface here. They stay loaded, and
                        ' validate marks each row whose TagNo another row also holds.
                        Me.dtRecords.EndLoadData()
                    Catch

                    End Try
                End If


            ElseIf filetype = "xls" Then

                ' HDR=YES makes the worksheet's first row the column names, so the sheet needs
                ' headings TagNo and TagName. Files ending in ".xls" use the older Excel 8.0
                ' provider string; all other files use the 12.0 Xml one.
                Dim ld As New OpenFileDialog()
                ld.Filter = "2003 Excel files (*.xls)|*.xls|Excel files (*.xlsx)|*.xlsx|All files (*.*)|*.*"
                ld.FilterIndex = 2
                If ld.ShowDialog() = True Then
                    Dim sConnectionString As String = ("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + (ld.FileName + ";Persist Security Info=False;Extended Properties=""Excel 12.0 Xml;HDR=YES"";"))
                    If ld.FileName.EndsWith(".xls") Then
                        sConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + ld.FileName + ";Extended Properties=""Excel 8.0;HDR=YES;MAXSCANROWS=16;"";"
                    End If
                    Dim objConn As New System.Data.OleDb.OleDbConnection(sConnectionString)


                    ' Removing "]" keeps the typed sheet name from closing the bracketed
                    ' identifier early, and the "$" suffix addresses the whole worksheet.
                    Dim objCmdSelect As New System.Data.OleDb.OleDbDataAdapter("Select TagNo,TagName from [" + Me.txtWorkSheetName.Text.Replace("]", "") + "$]", sConnectionString)
                    objConn.Open()
                    ' Fill matches result columns to table columns by name and appends the rows.
                    ' The rest of the columns stay DBNull until validate runs.
                    objCmdSelect.Fill(Me.dtRecords)
                    objConn.Close()

                End If

            End If


        Catch ex As Exception
            ' Failures are only logged; the user gets no message box here.
            ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Me.Title), ex, False)

        End Try
        validate()
    End Sub

    ' ++++++++++++++++     Button Controls Click Events     +++++++++++++++++++++++++++++++++++++++++++++++++++
    '
    Private Sub btnValidateAll_Click(sender As Object, e As RoutedEventArgs)
        ' The wait cursor covers one service call for each row, which validate makes.
        Me.Cursor = Cursors.Wait
        validate()
        Me.Cursor = Cursors.Arrow
    End Sub
    ''' <summary>
    ''' Returns False when no default category is chosen or an exception is caught; otherwise it
    ''' returns True and refreshes the caption. Each row's errors are cleared first, so the marks
    ''' reflect only this run. Blank columns are then given defaults, and Category, TagNo and
    ''' ElapsedHours are checked. The service is asked about each non-blank TagNo over a single
    ''' channel.
    ''' </summary>
    Private Function validate() As Boolean
        Dim PlantTestData As DataTable ' Plant Tags count currently existing
        Dim TypeView As DataView
        Dim p As Int32
        ' Permit Existing DataRow
        Dim TagStatus As String
        Dim typeID As Int32
        Dim dr As DataRow

        Me.MatError = 0
        Me.categoryError = 0
        Me.bmError = 0
        Me.bbError = 0

        Try
            If Me.cmbCat.SelectedIndex < 0 Then
                MessageBox.Show("Default equipment asset type must be specified", Me.Title, _
                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            ' The default category's name and ID are read by combo index from dtType.Rows. This
            ' relies on cmbCat being bound to the unsorted DefaultView of the same table.
            TagStatus = Me.dtType.Rows(cmbCat.SelectedIndex).Item("Category")
            typeID = CType(dtType.Rows(cmbCat.SelectedIndex).Item("CategoryID"), Int32)
            ' Sorting on Category lets Find look a row up by category name. Find returns -1 when
            ' no row matches, and it follows the table's case setting, so "pump" finds "Pump".
            TypeView = New DataView(dtType)
            TypeView.Sort = "Category"
            PlantTestData = New DataTable
            Me.dtRecords.AcceptChanges()
            Dim proxy = ChannelFactoryC.CreateChannel
            For Each dr In Me.dtRecords.Rows
                dr.ClearErrors()

                ' Clear empty values
                If IsDBNull(dr("Supplier")) = True Then dr("Supplier") = ""
                ' An empty TagNo stays DBNull: writing "" into a second row would break the
                ' unique TagNo constraint. The checks below read it with Convert.ToString.
                If IsDBNull(dr("TagName")) = True Then dr("TagName") = ""
                If IsDBNull(dr("Category")) = True Then dr("Category") = ""
                If IsDBNull(dr("Location")) = True Then dr("Location") = ""
                If IsDBNull(dr("InputRange")) = True Then dr("InputRange") = ""
                If IsDBNull(dr("OutputRange")) = True Then dr("OutputRange") = ""
                If IsDBNull(dr("Manufacturer")) = True Then dr("Manufacturer") = ""
                ' Defaults are today's short date string, and 0 for ElapsedHours, which the String
                ' column stores as "0".
                If IsDBNull(dr("DateInstalled")) = True Then dr("DateInstalled") = Now.ToShortDateString
                If IsDBNull(dr("ElapsedHours")) = True Then dr("ElapsedHours") = 0
                If IsDBNull(dr("NetCost")) = True Then dr("NetCost") = 0


                ' Apply default type if Category is not specified 
                If dr("Category") = "" Then
                    dr("Category") = TagStatus
                    dr("EquipTypeID") = typeID
                Else
                    'validate if type  exists in database:
                    p = TypeView.Find(dr("Category"))
                    If p < 0 Then
                        dr.SetColumnError("Category", "Type not defined")
                        Me.categoryError = CInt(Me.categoryError = 1)
                    Else
                        ' A named category that exists gets the CategoryID of the matching dtType
                        ' row. An unknown one keeps whatever EquipTypeID it already had, which is
                        ' DBNull for a freshly imported row.
                        dr("EquipTypeID") = TypeView(p).Item("CategoryID")
                    End If
                End If

                ' Validate TagNO -doesn't overlap here
                If Convert.ToString(dr("TagNo")) = "" Then
                    dr.SetColumnError("TagNo", "TagNo is blank")
                End If

                ' SetColumnError replaces any earlier message on the same column. A tag that is
                ' both a duplicate and contains spaces therefore shows only "White space is not
                ' permitted".
                If Convert.ToString(dr("TagNo")) > "" Then
                    PlantTestData.Clear()
                    PlantTestData = proxy.PlantEquipTagValidate(dr("TagNo"), My.Settings.UserID, m_UserS).Copy()
                    ' Exactly one row returned means the tag is already stored on the server.
                    ' A tag held by another row here, such as one a file holds twice, is a
                    ' duplicate too.
                    If PlantTestData.Rows.Count = 1 OrElse Me.dtRecords.Select("TagNo = '" & dr("TagNo").ToString.Replace("'", "''") & "'").Length > 1 Then
                        dr.SetColumnError("TagNo", "Duplicate TagNo")
                    End If
                    If verifyWhiteSpace.hasNoWhiteSpace(dr("TagNo")) = False Then
                        dr.SetColumnError("TagNo", "White space is not permitted")
                    End If
                End If
                ' The comparison is made as strings against "0", so the exact value "0" skips the
                ' check, while "00" or "1.5" go through isWholeNumber.
                If dr("ElapsedHours") <> 0.ToString Then
                    If isWholeNumber.valid(dr("ElapsedHours")) = False Then
                        dr.SetColumnError("ElapsedHours", "Value must be a whole number ")

                    End If

                End If

            Next
            CType(proxy, System.ServiceModel.Channels.IChannel).Close()
            ' Totals 
            Me.lblEmailStatus.Text = "Records Validated: " & dtRecords.Rows.Count.ToString
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToValidate(Me.Title), ex, False)
            Return False
        End Try
        ' Only reached when no exception was caught, because the Catch returns first.
        Me.setCaptionttext()
        Return True


    End Function
    '
    ' ++++++++++++++++     Y Controls   +++++++++++++++++++++++++++++++++++++++++++++++++++
    '
    Private Sub btnTemplateExcel_Click(sender As Object, e As RoutedEventArgs)
        ' Builds an Excel template with exactly the two headings that the worksheet import
        ' selects.
        Dim cx = New ExcelPrintData
        Dim ar = New ArrayList
        ar.Add("TagNo")
        ar.Add("TagName")
        cx.ImportTemplate(ar)

    End Sub
    Private Sub dgv1_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgv1.SelectionChanged
        Me.setCaptionttext()
    End Sub
    ''' <summary>
    ''' Puts the page back into preview mode and re-enables saving, which a successful save turns
    ''' off.
    ''' </summary>
    Private Sub reset()
        Me.lblEmailStatus.Text = "Preview"
        btnImportSave.IsEnabled = True
    End Sub

    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs)
        ' Moves the current cell down one row; because of FullRowSelect this also selects that
        ' row. The index check stops it at the last row.
        If Me.dgv1.SelectedRows.Count > 0 Then
            If dgv1.SelectedRows(0).Index < dgv1.Rows.Count - 1 Then
                Me.dgv1.CurrentCell = Me.dgv1.Rows(Me.dgv1.CurrentCell.RowIndex + 1).Cells(0)

            End If
        End If

    End Sub
    Private Sub btnPrevious_Click(sender As Object, e As RoutedEventArgs)
        ' Same as btnNext_Click but moves up, stopping at row 0.
        If Me.dgv1.SelectedRows.Count > 0 Then
            If dgv1.SelectedRows(0).Index > 0 Then
                Me.dgv1.CurrentCell = Me.dgv1.Rows(Me.dgv1.CurrentCell.RowIndex - 1).Cells(0)

            End If
        End If
    End Sub
    Private Sub btnClearAll_Click(sender As Object, e As RoutedEventArgs)
        ' Clear removes the rows but keeps the columns and the unique TagNo constraint.
        Me.dtRecords.Clear()
        setCaptionttext()
        reset()
    End Sub
    Private Sub btnRemove_Click(sender As Object, e As RoutedEventArgs)
        If dgv1.SelectedRows.Count = 0 Then Return
        ' Removing the grid row deletes the bound DataRow. AcceptChanges then drops it from Rows,
        ' so row counts and the loops over Rows no longer see it.
        Me.dgv1.Rows.RemoveAt(Me.dgv1.SelectedRows(0).Index)
        Me.dtRecords.AcceptChanges()
        setCaptionttext()
        reset()
    End Sub
    Private Sub txtNewItem_Keydown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' Add new item
        If e.Key = Key.Escape Or e.Key = Key.Escape Or e.Key = Key.Return Then
            Me.NewItemEntry()
            txtNewItem.Text = ""
            txtNewItem.Focus()
            e.Handled = True
        End If
    End Sub

    Private Sub btnGo_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Add new item
        Me.NewItemEntry()
        txtNewItem.Text = ""
        txtNewItem.Focus()
    End Sub
    ''' <summary>
    ''' Checks run in a fixed order, and the first one that fails stops the add: blank text, a TagNo
    ''' already in the table (ignoring case), white space, a tag the service reports as already
    ''' stored, and no category chosen. The new row is filled in completely except EquipTypeID,
    ''' which stays DBNull until validate sets it. The row is inserted at the top and made current.
    ''' </summary>
    Private Sub NewItemEntry()
        Dim dr As DataRow
        Dim test As Int32
        Dim PlantTestData As DataTable ' Plant Tags count currently existing
        Dim msgTitle As String
        Try
            If txtNewItem.Text = "" Then Return

            For test = 0 To Me.dtRecords.Rows.Count - 1
                If String.Compare(txtNewItem.Text, Me.dtRecords.Rows(test).Item("TagNo"), True) = 0 Then
                    MessageBox.Show("TagNo already loaded.", Me.Title, _
                     MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
            Next
            If verifyWhiteSpace.hasNoWhiteSpace(txtNewItem.Text) = False Then
                MessageBox.Show("White space is not allowed.", Me.Title, _
                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            PlantTestData = New DataTable
            Dim proxy = ChannelFactoryC.CreateChannel
            ' The service returns a table, and exactly one row in it means the tag is already
            ' stored, the same test that validate uses.
            PlantTestData = proxy.PlantEquipTagValidate(Me.txtNewItem.Text, My.Settings.UserID, m_UserS).Copy()
            CType(proxy, System.ServiceModel.Channels.IChannel).Close()

            If PlantTestData.Rows.Count = 1 Then
                MessageBox.Show("Tag No already saved to database.", Me.Title, _
                 MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            If cmbCat.SelectedIndex < 0 Then
                MessageBox.Show("Equipment Type must be specified", Me.Title, _
                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            dr = Me.dtRecords.NewRow
            dr("TagNo") = Me.txtNewItem.Text
            dr("TagName") = ""
            dr("Category") = Me.dtType.Rows(Me.cmbCat.SelectedIndex).Item("Category")
            dr("Location") = ""
            dr("InputRange") = ""
            dr("OutputRange") = ""
            dr("Manufacturer") = ""
            dr("DateInstalled") = Now.ToShortDateString
            dr("ElapsedHours") = "0"
            dr("NetCost") = 0
            Me.dtRecords.Rows.InsertAt(dr, 0)
            ' AcceptChanges marks the new row Unchanged, matching the state rows have after
            ' validate or a removal.
            Me.dtRecords.AcceptChanges()
            Me.dgv1.CurrentCell = Me.dgv1.Rows(0).Cells(0)
            setCaptionttext()
        Catch ex As Exception
            msgTitle = Title & " , Error  - unable to load single item."
            ErrorLog.WriteMsg(msgTitle, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' An empty table is ignored. validate always runs again before saving, so edits made since the
    ''' last check are rechecked. Any row error blocks the save. After the user confirms, the whole
    ''' table goes to the service, and a non-zero returned count counts as success and disables the
    ''' button until reset.
    ''' </summary>
    Private Sub btnImportSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)


        Dim result As String
        Dim selectedRecords As Int32
        ' If datatable is validated, there are no errors and we are awaiting approval 
        If Me.dtRecords.Rows.Count = 0 Then Exit Sub

        If Not validate() Then Exit Sub

        If Me.dtRecords.HasErrors Then
            MessageBox.Show("Error  lines must be removed before the items can be saved.", Me.Title, _
            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        '  Parameters: DataTable, UserID, ConstrId
        result = MessageBox.Show("Save new items?", Me.Title, _
        MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
        ' Anything other than OK, including Cancel, leaves the table untouched.
        If result <> vbOK Then Exit Sub
        Me.Cursor = Cursors.Wait
        Try
            Me.dtRecords.AcceptChanges()
            Dim prox = ChannelFactoryC.CreateChannel
            selectedRecords = prox.PlantEquipNewRecords(Me.dtRecords, My.Settings.UserID, m_UserS)
            CType(prox, System.ServiceModel.Channels.IChannel).Close()
            Me.Cursor = Cursors.Arrow
            ' A return of 0 is reported as a failure at the server; no rows are removed from the
            ' table either way.
            If selectedRecords <> 0 Then
                lblEmailStatus.Text = Strings1.transactionSaved
                btnImportSave.IsEnabled = False
            Else
                lblEmailStatus.Text = StringsE.trnFailedAtServer
            End If

        Catch ex As Exception
            Dim msgTitle As String = Title & "   Error - unable to save new item records to database "
            ErrorLog.WriteMsg(msgTitle, ex, False)
        End Try


    End Sub
    '
    ' _++++++++++++++++++++++++++++++++   Save Data    +++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '
    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' saveData has no handler of its own, so a failure to write the file escapes this handler
        ' before saveIndexes runs.
        saveData()
        saveIndexes()

    End Sub
    Private Sub saveData()
        ' WriteSchema stores the column definitions along with the rows.
        Me.dtRecords.WriteXml(filepaths.LocalUserProgramData & "\" & Me.Name & ".xml", XmlWriteMode.WriteSchema)

    End Sub
    ''' <summary>
    ''' Stores cmbCat.SelectedIndex as a string under a per-page key in the current user's Software
    ''' hive, creating the key path when it is missing. Any error is ignored.
    ''' </summary>
    Private Sub saveIndexes()
        Try
            Dim dwKey As RegistryKey

            dwKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If dwKey IsNot Nothing Then
                dwKey.SetValue("ty", Me.cmbCat.SelectedIndex.ToString)
                dwKey.Close()
            Else
                Dim swKey As RegistryKey
                Dim psKey As RegistryKey

                swKey = Registry.CurrentUser.OpenSubKey("Software", True)
                psKey = swKey.CreateSubKey("Beltevex")
                dwKey = psKey.CreateSubKey(Me.Name)
                dwKey.SetValue("ty", Me.cmbCat.SelectedIndex.ToString)
                dwKey.Close()

            End If

        Catch ex As Exception

        End Try
    End Sub
    Private Sub BackKey_KeyDown(sender As Object, e As KeyEventArgs)
        ' Marks Backspace handled, so the key goes no further from the element this handler is
        ' attached to. That includes the back navigation Backspace can trigger in a navigation
        ' host.
        If e.Key = Key.Back Then
            e.Handled = True
        End If
    End Sub

End Class
