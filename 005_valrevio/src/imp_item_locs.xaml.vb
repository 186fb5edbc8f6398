' Builds a batch of item location records for one plant type and submits it to the service; the
' plant type comes from the constructor's type ID. Rows live in dtRecords, which is bound to the
' dgv1 grid. They are filled by hand entry, by one of three CSV layouts, by an Excel sheet, or by
' a server list of items that lack locations. validate checks each row against the item master and
' the service and writes column errors, which setCaptionttext counts for the status line;
' btnImportSave_Click sends the table only after validate passes. On unload the table is written
' to a per-user XML file and the selected warehouse, default location and reference go to a
' per-user registry key, both named from the page name plus the type ID, and Page_Loaded restores
' them. Option Compare Text makes every string comparison made with =, <> or > in this file
' case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Text.RegularExpressions
Imports System.Windows.Media
Imports System.Windows.Input
Imports gartara
Imports pelrirex
Imports mireto
Imports System.ServiceModel

Public Class ImportItemLocationsPage

    ''' <summary>
    ''' Working set of rows shown in dgv1 and shared by the import, edit, validation and save paths.
    ''' Its column order is the order the CSV readers and LoadDataRow rely on.
    ''' </summary>
    Dim dtRecords As New DataTable("nodata")
    ''' <summary>
    ''' Location type rows. cmbLocationType displays them, and NewItemEntry and validate use its
    ''' SelectedIndex as a row index into this table.
    ''' </summary>
    Dim dtLocationTypes As New DataTable
    Dim categoryError As Integer
    Dim MatError As Integer
    Dim bmError As Integer
    Dim bbError As Integer
    Dim itemError As Integer
    ''' <summary>
    ''' Warehouse rows with Name and PlantID. cmbWarehouses and the grid's Warehouse combo column
    ''' are both filled from it in row order, so cmbWarehouses.SelectedIndex doubles as a row index
    ''' here.
    ''' </summary>
    Dim dtWareHouse As New DataTable
    ''' <summary>
    ''' Plant type that decides which warehouse and location type lists load. It is also part of the
    ''' registry subkey name and the backup XML file name, so each type keeps its own saved state.
    ''' </summary>
    Private m_typeID As Integer
    Public Sub New(ByVal typeID As Integer)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_typeID = typeID
    End Sub

#Region "import page events"

    ''' <summary>
    ''' Runs each time the page is shown and brings the page to a ready state from saved settings
    ''' and saved rows.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)

        statBarSettings()
        ' KeepAlive is set only when navigating to item details. On return the same instance loads
        ' again, and leaving here keeps the current rows and settings instead of reloading them
        ' from disk.
        If KeepAlive = True Then Exit Sub

        ' Order matters: location types and warehouses must load before tableSchema, because the
        ' grid's Warehouse combo column copies its items from dtWareHouse. getPlantIndex also
        ' preselects the first location type that loadAttributes supplied.
        loadAttributes() 'attributes for location types
        getPlantIndex()

        ' Restores the last warehouse index, default location and reference. Any registry failure
        ' is ignored, so the page still opens with the built-in default location text.
        Try
            txtDefaultLocation.Text = "Default location"
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_typeID.ToString, True)
            If Not IsNothing(regKey) Then
                ' The index was written as a string by saveKeys, hence the conversion. When no
                ' value exists, 0 selects the first warehouse.
                cmbWarehouses.SelectedIndex = Convert.ToInt32(regKey.GetValue("warehouse", 0))
                txtDefaultLocation.Text = CStr(regKey.GetValue("defaultloc", ""))
                txtStockTakeName.Text = CStr(regKey.GetValue("reference", ""))

                regKey.Close()
            End If

        Catch ex As Exception

        End Try

        ' The schema comes first so ReadXml fills the defined columns. reset runs last so the
        ' caption and save button start fresh even after a backup is restored.
        tableSchema() 'table and grid schema
        readData() 'include the backup file if available
        reset()

    End Sub

    Private Sub statBarSettings()
    End Sub
    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()

        ' Opens the manual at the new-records section, centred on screen, without blocking the
        ' page.
        Dim helpWindow As New ManualWindow(UserManual.NewRecordsIndex, Me.WindowTitle)
        helpWindow.WindowStartupLocation = WindowStartupLocation.CenterScreen
        helpWindow.Show()
    End Sub

    ''' <summary>
    ''' Returns to the previous page, or navigates to hmp_mnp.xaml when there is no back history.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        If Me.NavigationService.CanGoBack = True Then
            Me.NavigationService.GoBack()
        Else
            Me.NavigationService.Navigate(New Uri("hmp_mnp.xaml", UriKind.Relative))
        End If

    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' Exports whatever table the grid is bound to, which is dtRecords.
        Dim _excel As New ExcelPrintData()
        _excel.CopyToExcel(CType(dgv1.DataSource, DataTable), "")
    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim _print As New PrintGrids
        ' Works on a copy so that hiding UnitValue for the printout does not affect the grid. The
        ' copy keeps the hidden ID columns from the schema, so the printout lists item,
        ' description, warehouse, location and quantity.
        _print.SourceTable = dtRecords.Copy
        _print.SourceTable.Columns.Item("UnitValue").ColumnMapping = MappingType.Hidden

        _print.PrintDatatable(Me.Title, Strings1.RecordsFound(dtRecords.Rows.Count), Me.lblCaptionText.Text, "", False, True)

    End Sub

    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Passing True keeps the text on the clipboard after the application exits.
        System.Windows.Forms.Clipboard.SetDataObject(Strings2.TableToString(dtRecords, True), True)
    End Sub

    ''' <summary>
    ''' Highlights the hovered text box with a thin light blue border.
    ''' </summary>
    Private Sub MouseEnter_SetBorder(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim sendr As TextBox
        sendr = e.Source
        sendr.BorderBrush = Brushes.LightBlue
        sendr.BorderThickness = New Thickness(1)
    End Sub

    Private Sub MouseLeave_SetBorder(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim sendr As TextBox
        sendr = e.Source
    End Sub

#End Region

#Region "table schema"

    ''' <summary>
    ''' Rebuilds the table columns and the grid's explicit columns. The grid does not auto-generate
    ''' columns, so the two hidden ID columns never appear in it, and their Hidden mapping also
    ''' keeps them out of the Excel template and the printouts.
    ''' </summary>
    Private Sub tableSchema()
        Try
            dtRecords.Clear()

            dtRecords.Columns.Clear()
            dtRecords.Columns.Add("ItemNumber", GetType(String))
            dtRecords.Columns.Add("Description", GetType(String))
            dtRecords.Columns.Add("Warehouse", GetType(String))
            dtRecords.Columns.Add("Location", GetType(String))
            ' Quantity is text so imported values are kept as typed and checked later by validate,
            ' while UnitValue is Decimal and is converted when rows load.
            dtRecords.Columns.Add("Quantity", GetType(String))
            dtRecords.Columns.Add("UnitValue", GetType(Decimal))
            dtRecords.Columns.Add("WarehouseID", GetType(Integer))
            dtRecords.Columns.Add("LocationTypeID", GetType(Integer))

            dtRecords.Columns.Item("WarehouseID").ColumnMapping = System.Data.MappingType.Hidden
            dtRecords.Columns.Item("LocationTypeID").ColumnMapping = System.Data.MappingType.Hidden

            With dgv1

                .Columns.Clear()
                .EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
                .BorderStyle = System.Windows.Forms.BorderStyle.None
                .SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
                .AllowUserToAddRows = False
                .ScrollBars = System.Windows.Forms.ScrollBars.Both
                .AllowUserToDeleteRows = False
                .RowsDefaultCellStyle.BackColor = System.Drawing.Color.White
                .AlternatingRowsDefaultCellStyle.BackColor = System.Drawing.Color.AliceBlue
                .AlternatingRowsDefaultCellStyle.ForeColor = System.Drawing.Color.Black
                .BackgroundColor = System.Drawing.SystemColors.Window
                .ForeColor = System.Drawing.Color.Black
                .DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
                .DefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue
                .AutoGenerateColumns = False
                .AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
                .ReadOnly = False
                'mydatagrid header settings
                .RowHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.Black
                .RowHeadersDefaultCellStyle.BackColor = System.Drawing.Color.Silver
                .RowHeadersDefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue

                .ColumnHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.Black
                .ColumnHeadersDefaultCellStyle.BackColor = System.Drawing.Color.Silver


                ' Item numbers are shown as links; clicking one opens that item's details through
                ' dgv1_CellContentClick.
                Dim ColumnA As New System.Windows.Forms.DataGridViewLinkColumn
                ColumnA.HeaderText = "ItemNumber"
                ColumnA.Name = "ItemNumber"
                ColumnA.DataPropertyName = "ItemNumber"
                ColumnA.ActiveLinkColor = System.Drawing.Color.White
                ColumnA.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
                ColumnA.LinkColor = System.Drawing.Color.Black
                ColumnA.TrackVisitedState = True
                ColumnA.FillWeight = 95
                ColumnA.VisitedLinkColor = System.Drawing.Color.DarkRed
                .Columns.Add(ColumnA)

                Dim ColumnB As New System.Windows.Forms.DataGridViewTextBoxColumn
                ColumnB.DataPropertyName = "Description"
                ColumnB.Name = "Description"
                ColumnB.ReadOnly = True
                ColumnB.HeaderText = "Description"
                ColumnB.FillWeight = 175
                .Columns.Add(ColumnB)

                Dim ColumnC As New System.Windows.Forms.DataGridViewComboBoxColumn
                ColumnC.DataPropertyName = "Warehouse"
                ColumnC.Name = "Warehouse"
                ColumnC.HeaderText = "Warehouse"
                ColumnC.FillWeight = 95
                ColumnC.DisplayStyle = System.Windows.Forms.DataGridViewComboBoxDisplayStyle.Nothing

                ' The first entry is a placeholder, followed by each warehouse name in dtWareHouse
                ' row order. A cell value missing from this list raises DataError, which
                ' dgv1_DataError handles.
                ColumnC.Items.Add("*invalid*")
                For ndx As Integer = 0 To dtWareHouse.Rows.Count - 1
                    ColumnC.Items.Add(dtWareHouse.Rows(ndx).Item("Name"))
                Next
                .Columns.Add(ColumnC)

                Dim columnE As New System.Windows.Forms.DataGridViewTextBoxColumn
                columnE.DataPropertyName = "Location"
                columnE.Name = "Location"
                columnE.HeaderText = "Location"
                columnE.FillWeight = 150
                .Columns.Add(columnE)

                Dim ColumnD As New System.Windows.Forms.DataGridViewTextBoxColumn
                ColumnD.DataPropertyName = "Quantity"
                ColumnD.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
                ColumnD.Name = "Quantity"
                ColumnD.HeaderText = "Quantity"
                ColumnD.FillWeight = 125
                .Columns.Add(ColumnD)

                Dim ColumnE2 As New System.Windows.Forms.DataGridViewTextBoxColumn
                ColumnE2.DataPropertyName = "UnitValue"
                ColumnE2.Name = "UnitValue"
                ColumnE2.HeaderText = "Unit Value"
                ' Shows unit values with two decimal places.
                ColumnE2.DefaultCellStyle.Format = "N2"
                ColumnE2.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
                ColumnE2.FillWeight = 95
                .Columns.Add(ColumnE2)

                ' Binding after the columns exist lets each DataPropertyName attach to its
                ' dtRecords column.
                dgv1.DataSource = dtRecords

            End With
            ' Refreshes the error and row counters for the newly bound table.
            setCaptionttext()

        Catch ex As Exception
            Dim msegErr As String
            msegErr = Me.Title & " , Error  - unable to set table schema details."
            ErrorLog.WriteMsg(msegErr, ex, False)
        End Try


    End Sub

    ''' <summary>
    ''' Only the ItemNumber link column navigates. The item number is taken from the first selected
    ''' row.
    ''' </summary>
    Private Sub dgv1_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv1.CellContentClick
        If dgv1.Columns.Item(e.ColumnIndex).Name = "ItemNumber" Then
            Dim navService As Navigation.NavigationService = Navigation.NavigationService.GetNavigationService(Me)
            ' Keeps this instance alive so that Page_Loaded skips reinitialising when the user
            ' navigates back.
            KeepAlive = True
            Dim Page As New ItemDetailsPage(CStr(dgv1.SelectedRows(0).Cells("ItemNumber").Value))
            navService.Navigate(Page)
        End If
    End Sub
    ''' <summary>
    ''' Passes the changed combo to the shared validation helper and marks the event handled so it
    ''' does not bubble further.
    ''' </summary>
    Private Sub cmbSelectionRequired_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim sendr As ComboBox = e.Source
        ControlValidations.cmbSelected(sendr)
        e.Handled = True
    End Sub

#End Region

#Region "index data"
    ''' <summary>
    ''' Only the Warehouse and ConsignmentWarehouse type IDs load a list. Any other ID leaves
    ''' dtLocationTypes as the empty table created with the field.
    ''' </summary>
    Private Sub loadAttributes()
        Try
            If m_typeID = DocumentEnums.PlantTypes.Warehouse Then
                dtLocationTypes = Functions1.InventoryLocationCodesINV()
            ElseIf m_typeID = DocumentEnums.PlantTypes.ConsignmentWarehouse Then
                dtLocationTypes = Functions1.InventoryLocationCodesExternal()
            End If

            cmbLocationType.ItemsSource = dtLocationTypes.DefaultView

        Catch ex As Exception
            Dim msegErr As String
            msegErr = Me.Title & " , Error  - unable to set attributes"
            ErrorLog.WriteMsg(msegErr, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Restores the rows that saveData wrote to the same path. With no file the table is simply
    ''' left empty, and a read failure is logged.
    ''' </summary>
    Private Sub readData()
        Try
            dtRecords.Clear()
            'if file exists, load it
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData & "\" & Me.Name & CStr(m_typeID) & ".xml") Then

                dtRecords.ReadXml(filepaths.LocalUserProgramData & "\" & Me.Name & CStr(m_typeID) & ".xml")
                setCaptionttext()
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadSavedIndexFile(Me.Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Fills dtWareHouse and cmbWarehouses for the page's plant type. It shows a message and
    ''' returns False on a database error, and for the consignment type it also retitles the page.
    ''' </summary>
    Private Function getPlantIndex() As Boolean
        Try
            cmbWarehouses.Items.Clear()

            ' The warehouse type lists inventory warehouses, while the consignment type lists
            ' external ones.
            If m_typeID = DocumentEnums.PlantTypes.Warehouse Then
                dtWareHouse = AttributeCache.WarehouseIndex(DocumentEnums.PlantTypes.Inventory)
            ElseIf m_typeID = DocumentEnums.PlantTypes.ConsignmentWarehouse Then
                dtWareHouse = AttributeCache.WarehouseIndex(DocumentEnums.PlantTypes.External)
                WindowTitle = "Import External Warehouse Locations"
                Title = "Import External Warehouse Locations"
            End If

            For ndx As Integer = 0 To dtWareHouse.Rows.Count - 1
                cmbWarehouses.Items.Add(dtWareHouse.Rows(ndx).Item("Name"))
            Next

            ' Relies on loadAttributes having already bound the location types.
            If cmbLocationType.Items.Count > 0 Then
                cmbLocationType.SelectedIndex = 0
            End If

        Catch ex As Exception
            MsgBox("Database error - unable to load warehouse index")
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Builds a template whose headers are the visible columns in table order: ItemNumber,
    ''' Description, Warehouse, Location, Quantity, UnitValue. This is the field order the six-field
    ''' CSV layout expects and the header names the Excel import matches.
    ''' </summary>
    Private Sub btnTemplateExcel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim _excel As New ExcelPrintData()
        Dim myList As New ArrayList
        For ndx = 0 To dtRecords.Columns.Count - 1
            If dtRecords.Columns(ndx).ColumnMapping <> MappingType.Hidden Then
                myList.Add(dtRecords.Columns(ndx).ColumnName)
            End If
        Next
        _excel.ImportTemplate(myList)
    End Sub


#End Region

#Region "navigation of records"

    Private Sub dgv1_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles dgv1.SelectionChanged

        ' Keeps the Row x of y label in step with the selection.
        Call setCaptionttext()
    End Sub
    ''' <summary>
    ''' Moves the current cell one row down, and full-row selection makes the selection follow it.
    ''' Nothing happens on the last row or when no row is selected.
    ''' </summary>
    Private Sub btnNext_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If dgv1.SelectedRows.Count > 0 Then
            If dgv1.SelectedRows(0).Index < dgv1.Rows.Count - 1 Then
                dgv1.CurrentCell = dgv1.Rows(dgv1.CurrentCell.RowIndex + 1).Cells(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as btnNext_Click but one row up, stopping at the first row.
    ''' </summary>
    Private Sub btnPrevious_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If dgv1.SelectedRows.Count > 0 Then
            If dgv1.SelectedRows(0).Index > 0 Then
                dgv1.CurrentCell = dgv1.Rows(dgv1.CurrentCell.RowIndex - 1).Cells(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Empties the table and re-enables saving, for example after a successful save had disabled
    ''' it.
    ''' </summary>
    Private Sub btnClearAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        dtRecords.Clear()
        setCaptionttext()
        reset()
    End Sub

    ''' <summary>
    ''' Resets the caption to the preview status and enables the save button, which
    ''' btnImportSave_Click disables after a successful save.
    ''' </summary>
    Private Sub reset()
        Me.lblCaptionText.Text = Strings1.StatusPreview
        btnImportSave.IsEnabled = True
    End Sub


#End Region

#Region "line events"

    Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If dgv1.SelectedRows.Count = 0 Then Exit Sub

        ' Removing the grid row deletes its bound DataRow. AcceptChanges then commits the
        ' deletion, so the row leaves dtRecords.Rows and no longer counts in totals or in the
        ' saved set.
        dgv1.Rows.RemoveAt(dgv1.SelectedRows(0).Index)
        dtRecords.AcceptChanges()

        reset()
    End Sub

    Private Sub txtNewItem_Keydown(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Enter or Escape runs the item search on the typed text. Only a single match is added;
        ' zero or several matches turn the box yellow and keep the text for correction.
        If e.Key = Key.Escape Or e.Key = Key.Escape Or e.Key = Key.Enter Then
            Dim dtTEMP As New DataTable

            dtTEMP = Functions1.ItemSearch(Me.txtNewItem.Text).Copy

            If dtTEMP.Rows.Count = 1 Then
                NewItemEntry(dtTEMP.Rows(0).Item("ItemNumber"), dtTEMP.Rows(0).Item("ItemDesc"))

                txtNewItem.Background = Brushes.White
                Me.txtNewItem.Text = ""
            Else
                txtNewItem.Background = Brushes.Yellow
            End If
            Me.txtNewItem.Focus()
            ' Marking the key handled stops it from reaching other handlers after the search.
            e.Handled = True

        End If
    End Sub

    ''' <summary>
    ''' Button version of the Enter-key search, with the same single-match rule.
    ''' </summary>
    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim dtTEMP As New DataTable
        dtTEMP = Functions1.ItemSearch(Me.txtNewItem.Text).Copy

        If dtTEMP.Rows.Count = 1 Then
            NewItemEntry(dtTEMP.Rows(0).Item("ItemNumber"), dtTEMP.Rows(0).Item("ItemDesc"))

            txtNewItem.Background = Brushes.White
            Me.txtNewItem.Text = ""
        Else
            txtNewItem.Background = Brushes.Yellow
        End If
        Me.txtNewItem.Focus()
    End Sub

    ''' <summary>
    ''' Opens the advanced search dialog and adds its chosen item only when the dialog returns OK.
    ''' </summary>
    Private Sub btnViewAdditionalSearch_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim FORM_inv As New frmInvSearch1
        FORM_inv.ShowDialog()

        If FORM_inv.DialogResult = System.Windows.Forms.DialogResult.OK Then
            NewItemEntry(FORM_inv.findItem, FORM_inv.ItemDesc)
        End If
        FORM_inv.Dispose()
    End Sub

    ''' <summary>
    ''' Adds one item as a new row at the top, taking warehouse and location type from the current
    ''' combo selections. An empty item number, or a missing selection in either combo, adds
    ''' nothing.
    ''' </summary>
    Private Sub NewItemEntry(ByVal itemno As String, ByVal itemdesc As String)
        Try
            If itemno = "" Then Exit Sub

            Dim ndx_warehouse As Integer = cmbWarehouses.SelectedIndex
            If ndx_warehouse < 0 Then
                System.Windows.Forms.MessageBox.Show("Warehouse not selected", Me.Title, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
                Exit Sub
            End If
            Dim ndx_location_type As Integer = cmbLocationType.SelectedIndex
            If ndx_location_type < 0 Then
                System.Windows.Forms.MessageBox.Show("Location code not selected", Me.Title, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
                Exit Sub
            End If
            Dim NewRow As DataRow
            NewRow = dtRecords.NewRow

            NewRow("ItemNumber") = itemno
            NewRow("Description") = itemdesc

            ' A blank default location gets placeholder text plus a column error, so the row shows
            ' in the Location error count until corrected.
            If Me.txtDefaultLocation.Text = "" Then
                NewRow("Location") = "no location"
                NewRow.SetColumnError("Location", "invalid")
            Else
                NewRow("Location") = Me.txtDefaultLocation.Text
            End If

            ' The combo index is used as a row index in dtWareHouse, which holds because the combo
            ' was filled in row order.
            NewRow("WarehouseID") = dtWareHouse.Rows(ndx_warehouse).Item("PlantID")
            NewRow("Warehouse") = dtWareHouse.Rows(ndx_warehouse).Item("Name")
            NewRow("Quantity") = 0
            NewRow("UnitValue") = 0
            NewRow("LocationTypeID") = dtLocationTypes.Rows(ndx_location_type).Item("LocationTypeID")

            ' Inserting at index 0 and moving the current cell there leaves the newest entry
            ' selected at the top.
            dtRecords.Rows.InsertAt(NewRow, 0)

            dgv1.CurrentCell = dgv1.Rows(0).Cells(0)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToAddRecord(Me.Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Handling this event stops the grid from showing its default error dialog for values it
    ''' cannot display or commit, such as a Warehouse value that is not among the combo column's
    ''' items.
    ''' </summary>
    Private Sub dgv1_DataError(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgv1.DataError
        e.Cancel = True
    End Sub

    Private Sub btnImportSave_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' An empty table does nothing. Otherwise saving needs the user's confirmation and then a
        ' passing validate.
        If dtRecords.Rows.Count = 0 Then Exit Sub

        Dim SaveStatus As String
        SaveStatus = System.Windows.Forms.MessageBox.Show("Save new records?", Me.Title, System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Question)

        If SaveStatus = System.Windows.Forms.DialogResult.OK Then
            Try
                lblCaptionText.Text = Strings1.StatusTransactionStarted

                If validate() = False Then
                    Exit Sub
                End If
                dtRecords.AcceptChanges()   'clear the existing change markers prior to sending

                Me.Cursor = Cursors.Wait
                Dim resp As Boolean
                ' A new service channel is created for each save and closed right after the call.
                Dim proxy As ICompany = globals1.ChannelFactoryC.CreateChannel()


                resp = proxy.ItemLocationsInsert(dtRecords, Me.txtStockTakeName.Text, My.Settings.UserID, globals1.m_UserS)
                CType(proxy, ServiceModel.IClientChannel).Close()

                Me.Cursor = Cursors.Arrow

                ' After a success the save button stays disabled until reset runs again, through
                ' remove, clear all or a fresh page load.
                If resp = True Then
                    lblCaptionText.Text = Strings1.TransactionSaved
                    Me.btnImportSave.IsEnabled = False
                Else
                    lblCaptionText.Text = StringsE.TrnFailedAtServer
                End If

            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToSaveTransaction(Me.Title), ex, False)
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Swallows Backspace so it does not travel up to the page's host, where it could act as a
    ''' browse-back key.
    ''' </summary>
    Private Sub BackKey_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Back Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Replaces the table with the service's list of items that lack locations. Each row gets only
    ''' ItemNumber and Description; the other columns stay DBNull until validate fills in defaults.
    ''' </summary>
    Private Sub btnNoLocations_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Me.Cursor = Cursors.Wait

            dtRecords.Clear()

            Dim dtTEMP As New DataTable

            Dim proxy As ICompany = globals1.ChannelFactoryC.CreateChannel()
            dtTEMP = proxy.ItemLocationsMissing(My.Settings.UserID, globals1.m_UserS).Copy
            CType(proxy, ServiceModel.IClientChannel).Close()

            For Each row As DataRow In dtTEMP.Rows

                dtRecords.Rows.Add(row.Item("ItemNumber"), row.Item("Description"))
            Next

            ' Flags every loaded row's Location, so the error counts show each of them as needing
            ' a location.
            For ndx = 0 To dtRecords.Rows.Count - 1
                dtRecords.Rows(ndx).SetColumnError("Location", "invalid")
            Next

            dgv1.DataSource = dtRecords
            Me.Cursor = Cursors.Arrow
            setCaptionttext()

        Catch ex As Exception
            Dim msegErr As String
            msegErr = Me.Title & " , Error  - unable to load data."
            ErrorLog.WriteMsg(msegErr, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the warehouse index that matches the plant type and recolours the label as a visited
    ''' link.
    ''' </summary>
    Private Sub runNavigateWarehousePageMouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

        If m_typeID = DocumentEnums.PlantTypes.Warehouse Then
            Dim Page_cu As New InventoryIndexPage()
            Me.NavigationService.Navigate(Page_cu)
        ElseIf m_typeID = DocumentEnums.PlantTypes.ConsignmentWarehouse Then
            Dim Page_cu As New WarehouseIndexPage()
            Me.NavigationService.Navigate(Page_cu)
        End If

        lblWarehouse.Foreground = Brushes.DarkRed

    End Sub
#End Region

#Region "import file"
    ''' <summary>
    ''' Counts the rows that have errors and, for each column, the rows whose error text is not
    ''' empty. A row with two bad columns counts once in Error lines and once in each column count.
    ''' Example: one row with ItemNumber and Location errors plus one row with a Quantity error
    ''' gives Error lines: 2, with ItemNumber: 1, Location: 1 and Credit Qty: 1.
    ''' </summary>
    Private Sub setCaptionttext()

        Dim msegErr As String
        Try


            Dim errCount As Integer = 0
            Dim ndx As Integer = 0
            ' These locals shadow the class fields of the same names, so the counts restart on
            ' every call.
            Dim itemError As Integer = 0
            Dim qtyError As Integer = 0
            Dim locnError As Integer = 0
            Dim bmError2 As Integer = 0
            Dim categoryError As Integer = 0
            Dim msegCaption As String

            For ndx = 0 To dtRecords.Rows.Count - 1
                If dtRecords.Rows(ndx).HasErrors = True Then
                    errCount = errCount + 1

                    If dtRecords.Rows(ndx).GetColumnError("ItemNumber") <> "" Then
                        itemError = itemError + 1
                    End If

                    If dtRecords.Rows(ndx).GetColumnError("Warehouse") <> "" Then
                        bmError2 = bmError2 + 1
                    End If
                    If dtRecords.Rows(ndx).GetColumnError("Location") <> "" Then
                        locnError = locnError + 1
                    End If
                    ' GetColumnError returns an empty string for a column without an error, so
                    ' greater-than-empty acts as not-empty here.
                    If dtRecords.Rows(ndx).GetColumnError("Quantity") > "" Then
                        qtyError = qtyError + 1
                    End If
                    If dtRecords.Rows(ndx).GetColumnError("UnitValue") <> "" Then
                        categoryError = categoryError + 1
                    End If

                End If
            Next

            msegCaption = "   Column Errors -"


            If itemError > 0 Then
                msegCaption = msegCaption & "   ItemNumber: " & CStr(itemError)
            End If

            If bmError2 > 0 Then
                msegCaption = msegCaption & "   Warehouse: " & CStr(bmError2)
            End If

            If locnError > 0 Then
                msegCaption = msegCaption & "   Location: " & CStr(locnError)
            End If

            If qtyError > 0 Then
                msegCaption = msegCaption & "   Credit Qty: " & CStr(qtyError)
            End If

            If categoryError > 0 Then
                msegCaption = msegCaption & "   Unit Value: " & CStr(categoryError)
            End If

            txtCaptionErrors.Text = "Error lines:  " & CStr(errCount) & msegCaption

            'show current row and row count
            ndx = -1
            ' When no row is selected the label reads Row 0 of N.
            If dgv1.SelectedRows.Count > 0 Then
                ndx = dgv1.SelectedRows(0).Index
            End If

            lblRow.Text = "Row " & CStr(ndx + 1) & " of " & CStr(dtRecords.Rows.Count)

        Catch ex As Exception
            msegErr = Me.Title & "   Error - unable to read errors "
            ErrorLog.WriteMsg(msegErr, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the table, loads it from the format chosen in the selection dialog, then validates
    ''' and recounts errors. The options are tested in order, so the first checked option wins.
    ''' </summary>
    Private Sub btnImportFile_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim dlgset As New inv_import_stock_select
        ' Centres the dialog on the primary screen.
        dlgset.Top = (SystemParameters.PrimaryScreenHeight - dlgset.Height) / 2
        dlgset.Left = (SystemParameters.PrimaryScreenWidth - dlgset.Width) / 2

        dlgset.ShowDialog()
        If dlgset.DialogResult = True Then
            dtRecords.Clear()

            If dlgset.chk1.IsChecked = True Then
                selectfile("csvNoLocations")
            ElseIf dlgset.chk2.IsChecked = True Then
                selectfile("csv")
            ElseIf dlgset.chk3.IsChecked = True Then
                selectfile("csvUnitValue")
            ElseIf dlgset.chk4.IsChecked = True Then
                'Create OpenFileDialog 
                Dim myDlg As New Microsoft.Win32.OpenFileDialog()

                ' Set filter for file extension and default file extension 
                myDlg.Filter = "2003 Excel files (*.xls)|*.xls|Excel files (*.xlsx)|*.xlsx|All files (*.*)|*.*"
                ' Preselects the .xlsx filter.
                myDlg.FilterIndex = 2

                If myDlg.ShowDialog = True Then

                    Try
                        ' The newer provider reads .xlsx files, and names ending in .xls switch to
                        ' the older provider. HDR=YES treats the first sheet row as column
                        ' headers.
                        Dim cnStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myDlg.FileName + ";Persist Security Info=False;Extended Properties=""Excel 12.0 Xml;HDR=YES"";"

                        If myDlg.FileName.EndsWith(".xls") Then
                            cnStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & myDlg.FileName & ";Extended Properties=""Excel 8.0;HDR=YES;MAXSCANROWS=16;"";"
                        End If

                        Dim oleDBConnect As New System.Data.OleDb.OleDbConnection(cnStr)
                        'sheet names cannot contain a closing bracket
                        Dim Sql As String = "Select * from [" & dlgset.txtWorkSheetName.Text.Replace("]", "") & "$]"

                        Dim adp As New System.Data.OleDb.OleDbDataAdapter(Sql, cnStr)
                        oleDBConnect.Open()
                        ' Fill matches sheet headers to dtRecords columns by name, so the sheet
                        ' should use the template headers. A header with no matching column is
                        ' added to the table as a new column.
                        adp.Fill(dtRecords)
                        oleDBConnect.Close()
                    Catch ex As Exception
                        ' A read failure is logged and the table is left empty, skipping
                        ' validation.
                        ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Me.Title), ex, False)
                        Exit Sub
                    End Try
                End If
            End If

            ' Runs for every option, including a cancelled file dialog, in which case an empty
            ' table is validated.
            Call validate()
            Call setCaptionttext()
        End If
    End Sub

    ''' <summary>
    ''' Reads a whole CSV file into dtRecords using a regular expression chosen per layout. Each
    ''' line is one match; lines with a different field count, or with a comma inside a field, are
    ''' skipped. A first field equal to ItemNumber, in any letter case, is treated as the header
    ''' row, and values fill columns in table order.
    ''' </summary>
    Private Sub selectfile(ByVal filetype As String)
        Try
            Dim csvData As String
            Dim csvRegex As Regex
            Dim pattern As String


            dtRecords.Clear()

            If filetype = "csv" Then

                Dim myDlg As New Microsoft.Win32.OpenFileDialog()
                myDlg.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
                myDlg.FilterIndex = 2
                If myDlg.ShowDialog = True Then

                    Dim fileStream As System.IO.StreamReader = New System.IO.StreamReader(myDlg.OpenFile())
                    If fileStream Is Nothing Then
                        MessageBox.Show("No data loaded", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If

                    Dim row As DataRow

                    csvData = fileStream.ReadToEnd()
                    fileStream.Close()

                    ' BeginLoadData suspends notifications, index upkeep and constraints during
                    ' the bulk load, and EndLoadData turns them back on.
                    dtRecords.BeginLoadData()

                    csvRegex = New Regex("^([^,]+),([^,]\s*)$")
                    ' Five fields with a non-empty first field: ItemNumber, Description,
                    ' Warehouse, Location, Quantity, leaving UnitValue as DBNull. Example:
                    ' A100,Bolt,Main,B-01,12 loads as one row. In multiline mode $ matches before
                    ' the newline, so a CRLF file leaves a carriage return at the end of the last
                    ' field, which TrimEnd removes.
                    pattern = "^([^,]+),([^,]*),([^,]*),([^,]*),([^,]*)$"
                    Dim matches As MatchCollection = Regex.Matches(csvData, pattern, RegexOptions.Multiline)

                    If matches.Count = 0 Then
                        MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If

                    For Each match As Match In matches
                        If match.Groups(1).Value <> "ItemNumber" Then
                            ' False keeps each loaded row in the Added state.
                            row = dtRecords.LoadDataRow(New Object() {match.Groups(1).Value, match.Groups(2).Value.TrimEnd, match.Groups(3).Value.TrimEnd, match.Groups(4).Value.TrimEnd, _
                                                                      match.Groups(5).Value.TrimEnd}, False)
                        End If
                    Next

                    Try
                        dtRecords.EndLoadData()

                    Catch ex As Exception
                    End Try

                End If

            ElseIf filetype = "csvUnitValue" Then

                Dim myDlg As New Microsoft.Win32.OpenFileDialog()
                myDlg.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
                myDlg.FilterIndex = 2
                If myDlg.ShowDialog = True Then

                    Dim fileStream As System.IO.StreamReader = New System.IO.StreamReader(myDlg.OpenFile())
                    If fileStream Is Nothing Then
                        MessageBox.Show("No data loaded ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If

                    Dim row As DataRow

                    csvData = fileStream.ReadToEnd()
                    fileStream.Close()

                    dtRecords.BeginLoadData()

                    csvRegex = New Regex("^([^,]+),([^,]\s*)$")
                    ' Six fields in template order, where the first may be empty. The UnitValue
                    ' text is converted by the Decimal column, and a value it cannot convert
                    ' raises an exception that the outer handler logs.
                    pattern = "^([^,]*),([^,]*),([^,]*),([^,]*),([^,]*),([^,]*)$"
                    Dim matches As MatchCollection = Regex.Matches(csvData, pattern, RegexOptions.Multiline)

                    If matches.Count = 0 Then
                        MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If

                    For Each match As Match In matches
                        If match.Groups(1).Value <> "ItemNumber" Then
                            row = dtRecords.LoadDataRow(New Object() {match.Groups(1).Value, match.Groups(2).Value.TrimEnd, match.Groups(3).Value.TrimEnd, match.Groups(4).Value.TrimEnd, _
                                                                      match.Groups(5).Value.TrimEnd, _
                                                                      match.Groups(6).Value.TrimEnd}, False)
                        End If
                    Next

                    Try
                        dtRecords.EndLoadData()

                    Catch ex As Exception
                    End Try
                End If

            ElseIf filetype = "csvNoLocations" Then
                Dim myDlg As New Microsoft.Win32.OpenFileDialog()
                myDlg.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
                myDlg.FilterIndex = 2

                If myDlg.ShowDialog = True Then

                    Dim fileStream As System.IO.StreamReader = New System.IO.StreamReader(myDlg.OpenFile())
                    If fileStream Is Nothing Then
                        MessageBox.Show("No data loaded", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If

                    Dim row As DataRow

                    csvData = fileStream.ReadToEnd()
                    fileStream.Close()

                    dtRecords.BeginLoadData()

                    csvRegex = New Regex("^([^,]+),([^,]\s*)$")
                    ' Three fields: ItemNumber, Description, Quantity. Warehouse and Location load
                    ' as empty strings, so validate later assigns the selected warehouse and the
                    ' default location. Example: A100,Bolt,5 becomes A100, Bolt, empty, empty, 5.
                    pattern = "^([^,]*),([^,]*),([^,]*)$"
                    Dim matches As MatchCollection = Regex.Matches(csvData, pattern, RegexOptions.Multiline)

                    ' Unlike the other layouts, this one carries on after the message; with no
                    ' matches the loop simply adds nothing.
                    If matches.Count = 0 Then
                        MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)

                    End If

                    For Each match As Match In matches

                        If match.Groups(1).Value <> "ItemNumber" Then
                            row = dtRecords.LoadDataRow(New Object() {match.Groups(1).Value, match.Groups(2).Value.TrimEnd, "", "", _
                                                                      match.Groups(3).Value.TrimEnd}, False)
                        End If
                    Next

                    Try
                        dtRecords.EndLoadData()

                    Catch ex As Exception
                    End Try
                End If
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Me.Title), ex, False)
        End Try
    End Sub

#End Region

#Region "change of warehouse reference"

    ''' <summary>
    ''' Blanks Warehouse and Location on every row, so validate reapplies the selected warehouse and
    ''' the default location to all of them.
    ''' </summary>
    Private Sub btnResetDefault_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        For Each row As DataRow In dtRecords.Rows

            row.Item("Warehouse") = ""
            row.Item("Location") = ""
        Next
        validate()
    End Sub
#End Region

#Region "validate"
    Private Sub btnValidateAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' Validates on demand without saving.
        lblCaptionText.Text = Strings1.StatusTransactionStarted

        Call validate()
    End Sub

    ''' <summary>
    ''' Checks and normalises every row, returning True only when no row is left with a column
    ''' error. Each run clears old errors first, so the errors reflect the latest pass.
    ''' </summary>
    Private Function validate() As Boolean 'true - validated, false = validation failure

        Try

            dgv1.CommitEdit(System.Windows.Forms.DataGridViewDataErrorContexts.Commit)  'this will save any in process changes in current cell

            ' Preconditions: at least one warehouse must exist and a location type must be
            ' selected. If either is missing, validation stops before any row is touched.
            If dtWareHouse.Rows.Count = 0 Then
                MessageBox.Show("Warehouse(s) must be specified", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Return False
            End If

            Dim ndx_location_type As Integer = cmbLocationType.SelectedIndex
            If ndx_location_type < 0 Then
                MessageBox.Show("Location code not selected", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Return False
            End If

            Me.Cursor = Cursors.Wait

            ' Find needs a sort key, so the view is sorted by Name to look up each row's warehouse
            ' by name.
            Dim view As DataView = New DataView(dtWareHouse)
            view.Sort = "Name"


            Dim proxy As ICompany = globals1.ChannelFactoryC.CreateChannel()
            Dim dtTemp As New DataTable
            Dim row As DataRow
            Dim rowloc As Integer
            dtTemp.MinimumCapacity = 1
            rowloc = 0
            Dim currentRow As Boolean = False
            Dim ndx As Integer = 1

            ' rowloc advances with the loop, so dtRecords.Rows(rowloc) is the same row as row.
            For Each row In dtRecords.Rows
                currentRow = False
                ' Clearing first means a corrected row loses the errors from an earlier run.
                row.ClearErrors()

                ' DBNull values, left by imports and by the missing-locations list, become
                ' defaults so the string comparisons below work.
                If IsDBNull(row.Item("ItemNumber")) Then
                    row.Item("ItemNumber") = ""
                End If
                If IsDBNull(row.Item("Location")) Then
                    row.Item("Location") = ""
                End If
                If IsDBNull(row.Item("Quantity")) Then
                    row.Item("Quantity") = "0"
                End If
                If IsDBNull(row.Item("UnitValue")) Then
                    row.Item("UnitValue") = 0
                End If
                If IsDBNull(row.Item("Warehouse")) Then
                    row.Item("Warehouse") = ""
                End If

                'find in warehouse
                dtTemp = Functions1.ItemHeader(row.Item("ItemNumber"), True).Copy

                ' No item header means an unknown item number. A known item has its description
                ' refreshed from the item master.
                If dtTemp.Rows.Count = 0 Then
                    row.SetColumnError("ItemNumber", "invalid record")
                Else
                    currentRow = True
                    row.Item("Description") = dtTemp.Rows(0).Item("ItemDesc")
                End If

                ''create a location if not the default
                If row.Item("Location") = "" Then
                    ' A blank location takes the default location text.
                    row.Item("Location") = Me.txtDefaultLocation.Text
                End If

                'warehouse
                Dim found As Integer = view.Find(row.Item("Warehouse"))
                ' A name not in the warehouse list, including an empty one, is replaced by the
                ' warehouse selected in cmbWarehouses, while a known name only has its PlantID
                ' filled in. With no warehouse selected the index is -1, and the exception handler
                ' returns False.
                If found < 0 Then
                    dtRecords.Rows(rowloc).Item("WarehouseID") = dtWareHouse.Rows(cmbWarehouses.SelectedIndex).Item("PlantID")
                    dtRecords.Rows(rowloc).Item("Warehouse") = dtWareHouse.Rows(cmbWarehouses.SelectedIndex).Item("Name")
                Else
                    dtRecords.Rows(rowloc).Item("WarehouseID") = (view(found).Item("PlantID"))
                End If

                ' Still empty only when the default location text is also empty.
                If row.Item("Location") = "" Then
                    row.SetColumnError("Location", "invalid")
                End If

                If row.Item("Location") <> "" Then

                    ' Asks the service about this location for this item and warehouse. Any
                    ' returned row marks the location as a duplicate.
                    dtTemp = proxy.ItemLocationVerify(CStr(row.Item("ItemNumber")), CStr(row.Item("Location")), CInt(dtRecords.Rows(rowloc).Item("WarehouseID")), 0, My.Settings.UserID, globals1.m_UserS)


                    If dtTemp.Rows.Count > 0 Then
                        row.SetColumnError("Location", "duplicate")
                    End If
                End If

                ' A zero quantity is accepted as is; any other value must pass the whole-number
                ' check.
                If Not row.Item("Quantity") = "0" Then
                    If Not isWholeNumber.valid(row.Item("Quantity")) Then
                        row.SetColumnError("Quantity", "value must be a number")
                    End If
                End If

                row.Item("UnitValue") = row.Item("UnitValue")

                ' A zero unit value is accepted as is; any other value must pass the decimal
                ' check.
                If Not row.Item("UnitValue") = "0" Then
                    Dim myDec As Decimal = 0
                    If Not verifyDecimal.valid(CStr(row.Item("UnitValue")), myDec) Then
                        row.SetColumnError("UnitValue", "entry must be a value ")
                    End If
                End If

                ' Every row gets the location type that is currently selected, replacing any
                ' imported value.
                dtRecords.Rows(rowloc).Item("LocationTypeID") = dtLocationTypes.Rows(ndx_location_type).Item("LocationTypeID")

                rowloc = rowloc + 1
                lblCaptionText.Text = "Records Validated " & CStr(ndx) & " of " & dtRecords.Rows.Count.ToString
                ndx = ndx + 1
            Next
            ' The single channel opened before the loop serves every verification call and is
            ' closed after the last row.
            CType(proxy, ServiceModel.IClientChannel).Close()

            Me.Cursor = Cursors.Arrow

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToValidate(Me.Title), ex, False)
            Return False
        End Try

        ' Marks the defaulted and corrected values as unchanged before the counts are refreshed.
        dtRecords.AcceptChanges()

        setCaptionttext()

        lblCaptionText.Text = "Records Validated: " & dtRecords.Rows.Count.ToString

        ' Any row error fails the whole batch.
        If dtRecords.HasErrors Then
            System.Windows.Forms.MessageBox.Show("Errors found", Me.Title, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)

            Return False
        Else

            Return True

        End If


    End Function
#End Region

#Region "save data and system settings"

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Saves the rows and the settings every time the page unloads, including when it navigates
        ' to item details.
        Call saveData()

        saveKeys()

    End Sub

    Private Sub saveData()

        ' Writing the schema alongside the rows lets ReadXml in readData match the data to typed
        ' columns.
        dtRecords.WriteXml(filepaths.LocalUserProgramData & "\" & Me.Name & CStr(m_typeID) & ".xml", XmlWriteMode.WriteSchema)

    End Sub

    ''' <summary>
    ''' Stores the warehouse index as text, together with the default location and the reference,
    ''' and creates the key on first use. Any failure is ignored.
    ''' </summary>
    Private Sub saveKeys()
        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            Dim myNewKey As Microsoft.Win32.RegistryKey
            Dim mySubKey As Microsoft.Win32.RegistryKey


            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_typeID.ToString, True)

            If Not IsNothing(regKey) Then
                ' The index is written as a string and read back with Convert.ToInt32 in
                ' Page_Loaded.
                regKey.SetValue("warehouse", cmbWarehouses.SelectedIndex.ToString)
                regKey.SetValue("defaultloc", txtDefaultLocation.Text)
                regKey.SetValue("reference", txtStockTakeName.Text)
                regKey.Close()
            Else
                ' On first use, the Beltevex key and the per-page subkey are created under
                ' HKCU\Software.
                mySubKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                myNewKey = mySubKey.CreateSubKey("Beltevex")
                regKey = myNewKey.CreateSubKey(Me.Name & m_typeID.ToString)
                regKey.SetValue("warehouse", cmbWarehouses.SelectedIndex.ToString)
                regKey.SetValue("defaultloc", txtDefaultLocation.Text)
                regKey.SetValue("reference", txtStockTakeName.Text)
                regKey.Close()
            End If
        Catch ex As Exception

        End Try

    End Sub

#End Region

End Class
