' Builds a list of inventory items and applies one batch change to all of them, chosen by the
' constructor's type ID: re-order levels (1), dimensions (2), weights (3), colour (4), size (5),
' brand (6), image file names (7) or category (8). First load styles the page, fills the
' default-value combo, builds dtRecords and its bound grid, restores registry defaults and reloads
' the per-type XML list. Rows come from item search or CSV and spreadsheet import, and validate
' fills blanks with defaults, looks up items and codes, and marks bad cells as column errors.
' Saving revalidates and sends the table to the service channel, and unloading persists the list
' and the defaults.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports Brushes = System.Windows.Media.Brushes

Partial Public Class BatchItemMaintenancePage

    ''' <summary>
    ''' Working list for the current update type. tableSchema gives it its columns and binds it to
    ''' dgv1, so grid edits and row removals land here. ItemNumber is unique, so adding an item
    ''' already in the list throws a ConstraintException, which NewItemEntry catches and logs. The
    ''' table persists between visits through saveData and readData.
    ''' </summary>
    Private dtRecords As New DataTable("nodata")
    ''' <summary>
    ''' Selects which batch update every method performs. Values 1 to 8 have branches; any other
    ''' value leaves only the ItemNumber and Description columns and no default controls.
    ''' </summary>
    Private m_typeID As Integer
    ''' <summary>
    ''' Copy of the colour, size or brand code list for types 4 to 6. Its row order must match the
    ''' order of the combo bound to its DefaultView, because NewItemEntry and validate read
    ''' Rows(SelectedIndex) to get the chosen code's name. Type 8 leaves it empty and binds cmbSize
    ''' straight to the category view.
    ''' </summary>
    Private dtComboCodes As New DataTable

    ''' <summary>
    ''' Only stores the type; all type-dependent setup waits for Page_Loaded, once the controls
    ''' built by InitializeComponent exist.
    ''' </summary>
    Public Sub New(typeID As Integer)
        InitializeComponent()
        m_typeID = typeID
    End Sub

    ''' <summary>
    ''' Runs each time the page is shown in its navigation host. KeepAlive becomes True just before
    ''' navigating to a detail or maintenance page, so on returning to the same instance the rows,
    ''' combos and grid survive and only the title and visibility settings are reapplied.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        Call statBarSettings()
        If Not (KeepAlive) Then
            ' Must precede tableSchema: the combo columns for types 4 to 6 copy their item lists
            ' from dtComboCodes, which loadAttributes fills.
            loadAttributes()

            tableSchema()
            ' Restores the defaults saved by saveKeys, saveKeysClr and saveKeysSize from the
            ' per-user key named after the page and type, e.g. the page name plus "4" for colour.
            ' Any registry failure is swallowed, so the page still opens with built-in defaults.
            Try
                If m_typeID = 1 Then
                    ' Type 1 starts at 1 and 1; a saved key overrides them, and the "1" fallback
                    ' in GetValue covers a key that lacks one of the values.
                    txtReOrderLevel.Text = "1"
                    txtReOrderQty.Text = "1"
                    Dim rk As Microsoft.Win32.RegistryKey
                    rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_typeID.ToString, True)
                    If Not rk Is Nothing Then
                        txtReOrderQty.Text = rk.GetValue("reorderqty", "1").ToString
                        txtReOrderLevel.Text = rk.GetValue("reorderlevel", "1").ToString
                        rk.Close()
                    End If
                ElseIf m_typeID = 4 Then ' clr
                    Dim rk As Microsoft.Win32.RegistryKey
                    rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_typeID.ToString, True)
                    If Not rk Is Nothing Then
                        ' The index was stored as text by saveKeysClr; Convert.ToInt32 parses it
                        ' back, and the -1 fallback leaves no colour selected.
                        Me.cmbColour.SelectedIndex = Convert.ToInt32(rk.GetValue("index", -1))
                        rk.Close()
                    End If
                ElseIf m_typeID = 5 Then ' size
                    Dim rk As Microsoft.Win32.RegistryKey
                    rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_typeID.ToString, True)
                    If Not rk Is Nothing Then
                        ' Types 5, 6 and 8 all keep their default in cmbSize, which
                        ' statBarSettings shows for each of them and loadAttributes binds to that
                        ' type's list. Each type still has its own key because the type ID is part
                        ' of the key name.
                        Me.cmbSize.SelectedIndex = Convert.ToInt32(rk.GetValue("index", -1))
                        rk.Close()
                    End If
                ElseIf m_typeID = 6 Then
                    Dim rk As Microsoft.Win32.RegistryKey
                    rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_typeID.ToString, True)
                    If Not rk Is Nothing Then
                        Me.cmbSize.SelectedIndex = Convert.ToInt32(rk.GetValue("index", -1))
                        rk.Close()
                    End If
                ElseIf m_typeID = 7 Then
                Else
                    If m_typeID = 8 Then
                        Dim rk As Microsoft.Win32.RegistryKey
                        rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_typeID.ToString, True)
                        If Not rk Is Nothing Then
                            Me.cmbSize.SelectedIndex = Convert.ToInt32(rk.GetValue("index", -1))
                            rk.Close()
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            ' readData must follow tableSchema so the saved XML loads into columns of the right
            ' types; reset then shows the preview status and re-enables saving.
            readData()
            reset()
        End If
    End Sub
    ''' <summary>
    ''' Both combos are collapsed first and each branch shows at most one, so a type never shows a
    ''' combo that is not bound to its list. Every type except 1 hides the re-order boxes and the
    ''' second label. Title is copied to WindowTitle, which the help window receives as its caption;
    ''' the printout uses Title.
    ''' </summary>
    Private Sub statBarSettings()
        Try
            cmbColour.Visibility = Windows.Visibility.Collapsed
            cmbSize.Visibility = Windows.Visibility.Collapsed
            If m_typeID = 1 Then
                lblSetting1.ToolTip = "Set default re-order levels"
                Me.Title = "Batch Item Maintenance - Update Item Re-Order Levels"
                Me.WindowTitle = Me.Title
            ElseIf m_typeID = 2 Then
                lblSetting1.ToolTip = ""
                Me.Title = "Batch Item Maintenance - Update Item Dimensions"
                Me.WindowTitle = Me.Title
                ' The unit comes from the application settings and is only displayed; the grid's
                ' Length, Width and Height values are stored as entered.
                lblSetting1.Text = "Dimension Unit: " & My.Settings.DimensionUnit
                txtReOrderLevel.Visibility = Windows.Visibility.Collapsed
                lblSetting2.Visibility = Windows.Visibility.Collapsed
                txtReOrderQty.Visibility = Windows.Visibility.Collapsed
            ElseIf m_typeID = 3 Then
                lblSetting1.ToolTip = ""
                Me.Title = "Batch Item Maintenance - Update Item Weights"
                Me.WindowTitle = Me.Title
                lblSetting1.Text = "Weight Unit: " & My.Settings.MassUnit
                txtReOrderLevel.Visibility = Windows.Visibility.Collapsed
                lblSetting2.Visibility = Windows.Visibility.Collapsed
                txtReOrderQty.Visibility = Windows.Visibility.Collapsed
            ElseIf m_typeID = 4 Then
                lblSetting1.ToolTip = "Set default colour"
                Me.Title = "Batch Item Maintenance - Update Item Colours"
                Me.WindowTitle = Me.Title
                lblSetting1.Text = "Default Colour: "
                cmbColour.Visibility = Windows.Visibility.Visible
                txtReOrderLevel.Visibility = Windows.Visibility.Collapsed
                lblSetting2.Visibility = Windows.Visibility.Collapsed
                txtReOrderQty.Visibility = Windows.Visibility.Collapsed
            ElseIf m_typeID = 5 Then
                lblSetting1.ToolTip = "Set default size"
                Me.Title = "Batch Item Maintenance - Update Item Size"
                Me.WindowTitle = Me.Title
                lblSetting1.Text = "Default Size: "
                cmbSize.Visibility = Windows.Visibility.Visible
                txtReOrderLevel.Visibility = Windows.Visibility.Collapsed
                lblSetting2.Visibility = Windows.Visibility.Collapsed
                txtReOrderQty.Visibility = Windows.Visibility.Collapsed
            ElseIf m_typeID = 6 Then
                lblSetting1.ToolTip = "Set default brand"
                Me.Title = "Batch Item Maintenance - Update Item Brand"
                Me.WindowTitle = Me.Title
                lblSetting1.Text = "Default Brand: "
                ' Brand reuses cmbSize rather than a control of its own; loadAttributes swaps its
                ' display template for DisplayMemberPath to show brand names.
                cmbSize.Visibility = Windows.Visibility.Visible
                txtReOrderLevel.Visibility = Windows.Visibility.Collapsed
                lblSetting2.Visibility = Windows.Visibility.Collapsed
                txtReOrderQty.Visibility = Windows.Visibility.Collapsed
            ElseIf m_typeID = 7 Then
                lblSetting1.ToolTip = "Import file names"
                Me.Title = "Batch Item Maintenance - Update Item Image File Names"
                Me.WindowTitle = Me.Title
                lblSetting1.Text = "Main View"
                cmbSize.Visibility = Windows.Visibility.Collapsed
                txtReOrderLevel.Visibility = Windows.Visibility.Collapsed
                lblSetting2.Visibility = Windows.Visibility.Collapsed
                txtReOrderQty.Visibility = Windows.Visibility.Collapsed
            ElseIf m_typeID = 8 Then
                lblSetting1.ToolTip = "Set default category"
                Me.Title = "Batch Item Maintenance - Update Item Category"
                Me.WindowTitle = Me.Title
                lblSetting1.Text = "Default Category: "
                cmbSize.Visibility = Windows.Visibility.Visible
                txtReOrderLevel.Visibility = Windows.Visibility.Collapsed
                lblSetting2.Visibility = Windows.Visibility.Collapsed
                txtReOrderQty.Visibility = Windows.Visibility.Collapsed
            End If
        Catch ex As Exception
            Dim msg As String = Me.Title & "  Error - unable to apply settngs  "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Underlines the setting label only for types 4, 5, 6 and 8, the same types for which
    ''' MouseUp_NavAtributes opens another page, so the label looks like a link only where a click
    ''' leads somewhere.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txt As TextBlock = e.Source
        If m_typeID = 4 Then
            txt.TextDecorations = TextDecorations.Underline
        ElseIf m_typeID = 5 Then
            txt.TextDecorations = TextDecorations.Underline
        ElseIf m_typeID = 6 Then
            txt.TextDecorations = TextDecorations.Underline
        ElseIf m_typeID = 8 Then
            txt.TextDecorations = TextDecorations.Underline
        End If
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txt As TextBlock = e.Source
        txt.TextDecorations = Nothing
    End Sub
    ''' <summary>
    ''' Opens the page for maintaining the codes behind the default combo: colours for type 4,
    ''' attribute settings for types 5 and 6, the inventory catalog for type 8. KeepAlive is set
    ''' first so that going back returns this instance with its list intact and Page_Loaded skips
    ''' rebuilding it. The label turns DarkRed to mark it as visited, like the grid's visited item
    ''' links.
    ''' </summary>
    Private Sub MouseUp_NavAtributes(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim txt As TextBlock = e.Source
        KeepAlive = True
        If m_typeID = 4 Then
            Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
            Dim p As New ColourCodePage
            ns.Navigate(p)
            txt.Foreground = Brushes.DarkRed
        ElseIf m_typeID = 5 Then
            Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
            Dim p As New AttributeSettingsPage
            ns.Navigate(p)
            txt.Foreground = Brushes.DarkRed
        ElseIf m_typeID = 6 Then
            Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
            Dim p As New AttributeSettingsPage
            ns.Navigate(p)
            txt.Foreground = Brushes.DarkRed
        ElseIf m_typeID = 8 Then
            KeepAlive = True
            Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
            Dim p As New InventoryCatalogPage("inv")
            ns.Navigate(p)
            txt.Foreground = Brushes.DarkRed
        End If
        ' Handled stops the mouse-up from bubbling to parent elements after the click has been
        ' dealt with.
        e.Handled = True
    End Sub

    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Call getHelpFile()
    End Sub

    ''' <summary>
    ''' Opens the manual non-modally at the new-records index, captioned with this page's window
    ''' title, so the page stays usable while the manual is open.
    ''' </summary>
    Private Sub getHelpFile()
        Dim helpWindow As New ManualWindow(UserManual.NewRecordsIndex, Me.WindowTitle)
        helpWindow.WindowStartupLocation = WindowStartupLocation.CenterScreen
        helpWindow.Show()
    End Sub

    ''' <summary>
    ''' Returns to the previous page when the navigation history has one; otherwise, for example
    ''' when this page was the first one shown, navigates to a fixed page by relative URI.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If (NavigationService.CanGoBack) Then
            NavigationService.GoBack()
        Else
            Me.NavigationService.Navigate(New Uri("hmp_mnp.xaml", UriKind.Relative))
        End If
    End Sub

    ''' <summary>
    ''' Sends the whole working table, every row regardless of the grid selection, to ExcelPrintData
    ''' for export.
    ''' </summary>
    Private Sub btnExcelDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim e1 As New ExcelPrintData
        e1.CopyToExcel(dtRecords, "")
    End Sub

    ''' <summary>
    ''' The printer gets a copy of the table, so later edits to the list don't change what it holds;
    ''' the record count and the current status text from lblCaptionText are passed along with the
    ''' title.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim v As New PrintGrids
        v.SourceTable = dtRecords.Copy
        v.PrintDatatable(Me.Title, pelrirex.Strings1.RecordsFound(dtRecords.Rows.Count), lblCaptionText.Text, "", False, True)
    End Sub

    ''' <summary>
    ''' The table is converted to text by Strings2.TableToString; the True copy argument asks the
    ''' clipboard to keep the data after the application exits.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Windows.Forms.Clipboard.SetDataObject(Strings2.TableToString(dtRecords, True), True)
    End Sub

    ''' <summary>
    ''' Hover feedback for text boxes: a thin light-blue border.
    ''' </summary>
    Private Sub MouseEnter_SetBorder(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txtbox As TextBox = e.Source
        txtbox.BorderBrush = Brushes.LightBlue
        txtbox.BorderThickness = New Thickness(1)
    End Sub

    Private Sub MouseLeave_SetBorder(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txtbox As TextBox = e.Source
    End Sub

    ''' <summary>
    ''' Rebuilds dtRecords and the grid from scratch for the current type, so it can run on a table
    ''' that already holds rows, constraints and columns: rows go first, then constraints, then the
    ''' columns those constraints reference. The grid's columns are built by hand with
    ''' AutoGenerateColumns off, each bound to a table column through DataPropertyName. The hidden
    ''' CodeID columns get no grid column, so users never edit code IDs directly.
    ''' </summary>
    Private Sub tableSchema()
        Try
            dtRecords.Clear()
            dtRecords.Constraints.Clear()
            dtRecords.Columns.Clear()

            ' Unique adds a constraint, so two rows with the same item number can't coexist;
            ' during BeginLoadData in selectfile the check is deferred until EndLoadData.
            dtRecords.Columns.Add("ItemNumber", GetType(String)).Unique = True
            dtRecords.Columns.Add("Description", GetType(String))
            If m_typeID = 1 Then
                dtRecords.Columns.Add("ReOrderLevel", GetType(Integer))
                dtRecords.Columns.Add("Quantity", GetType(Integer))
            ElseIf m_typeID = 2 Then
                dtRecords.Columns.Add("Length", GetType(Decimal))
                dtRecords.Columns.Add("Width", GetType(Decimal))
                dtRecords.Columns.Add("Height", GetType(Decimal))
            ElseIf m_typeID = 3 Then
                dtRecords.Columns.Add("NetWeight", GetType(Decimal))
                dtRecords.Columns.Add("GrossWeight", GetType(Decimal))
            ElseIf m_typeID = 4 Then
                dtRecords.Columns.Add("ColourName", GetType(String))
                dtRecords.Columns.Add("CodeID", GetType(Integer))
                ' The hidden mapping marks CodeID as internal: btnTemplateExcel leaves it out of
                ' the import template, and the CSV patterns never supply it, so validate derives
                ' it from the code name.
                dtRecords.Columns("CodeID").ColumnMapping = MappingType.Hidden
            ElseIf m_typeID = 5 Then
                dtRecords.Columns.Add("SizeCode", GetType(String))
                dtRecords.Columns.Add("CodeID", GetType(Integer))
                dtRecords.Columns("CodeID").ColumnMapping = MappingType.Hidden
            ElseIf m_typeID = 6 Then
                dtRecords.Columns.Add("Brand", GetType(String))
                dtRecords.Columns.Add("CodeID", GetType(Integer))
                dtRecords.Columns("CodeID").ColumnMapping = MappingType.Hidden
            ElseIf m_typeID = 7 Then
                dtRecords.Columns.Add("RelativePath", GetType(String))
                dtRecords.Columns.Add("ImageID", GetType(String))
                dtRecords.Columns.Add("CaptionText", GetType(String))
            ElseIf m_typeID = 8 Then
                dtRecords.Columns.Add("Category", GetType(String))
                dtRecords.Columns.Add("CodeID", GetType(Integer))
                dtRecords.Columns("CodeID").ColumnMapping = MappingType.Hidden
            End If

            ' Rows can't be added or deleted in the grid itself; they arrive only through
            ' NewItemEntry, imports and readData, and leave through btnRemove or btnClearAll.
            ' EditOnEnter opens a cell for editing as soon as it gets focus. In Fill mode widths
            ' follow the FillWeight ratios: for type 1 the weights are 95, 150, 85 and 85, so
            ' Description takes 150 of 415, about 36 percent of the width.
            Dim dgv1_aa As Windows.Forms.DataGridView = dgv1
            dgv1_aa.Columns.Clear()
            dgv1_aa.EditMode = Windows.Forms.DataGridViewEditMode.EditOnEnter
            dgv1_aa.BorderStyle = System.Windows.Forms.BorderStyle.None
            dgv1_aa.SelectionMode = Windows.Forms.DataGridViewSelectionMode.FullRowSelect
            dgv1_aa.AllowUserToAddRows = False
            dgv1_aa.ScrollBars = Windows.Forms.ScrollBars.Both
            dgv1_aa.AllowUserToDeleteRows = False
            dgv1_aa.RowsDefaultCellStyle.BackColor = System.Drawing.Color.White
            dgv1_aa.AlternatingRowsDefaultCellStyle.BackColor = System.Drawing.Color.AliceBlue
            dgv1_aa.AlternatingRowsDefaultCellStyle.ForeColor = System.Drawing.Color.Black
            dgv1_aa.BackgroundColor = System.Drawing.SystemColors.Window
            dgv1_aa.ForeColor = System.Drawing.Color.Black
            dgv1_aa.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
            dgv1_aa.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue
            dgv1_aa.AutoGenerateColumns = False
            dgv1_aa.AutoSizeColumnsMode = Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
            dgv1_aa.ReadOnly = False
            dgv1_aa.RowHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.Black
            dgv1_aa.RowHeadersDefaultCellStyle.BackColor = System.Drawing.Color.Silver
            dgv1_aa.RowHeadersDefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue
            dgv1_aa.ColumnHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.Black
            dgv1_aa.ColumnHeadersDefaultCellStyle.BackColor = System.Drawing.Color.Silver

            ' Item numbers show as links; a click is handled by dgv1_CellContentClick, and
            ' TrackVisitedState turns a clicked link DarkRed, the same colour MouseUp_NavAtributes
            ' gives the setting label.
            Dim c0 As New System.Windows.Forms.DataGridViewLinkColumn
            c0.HeaderText = "ItemNumber"
            c0.Name = "ItemNumber"
            c0.DataPropertyName = "ItemNumber"
            c0.ActiveLinkColor = System.Drawing.Color.White
            c0.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
            c0.LinkColor = System.Drawing.Color.Black
            c0.TrackVisitedState = True
            c0.FillWeight = 95.0F
            c0.VisitedLinkColor = System.Drawing.Color.DarkRed
            dgv1_aa.Columns.Add(c0)

            Dim c1 As New System.Windows.Forms.DataGridViewTextBoxColumn
            c1.DataPropertyName = "Description"
            c1.Name = "Description"
            ' Read-only because validate overwrites Description from the item record on every
            ' pass.
            c1.ReadOnly = True
            c1.HeaderText = "Description"
            c1.FillWeight = 150.0F
            dgv1_aa.Columns.Add(c1)
            If m_typeID = 1 Then

                Dim c2 As New System.Windows.Forms.DataGridViewTextBoxColumn
                c2.DataPropertyName = "ReOrderLevel"
                c2.Name = "ReOrderLevel"
                c2.DefaultCellStyle.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
                c2.HeaderText = "ReOrderLevel"
                ' N0 shows whole numbers with group separators, e.g. 12500 as 12,500 under an
                ' English culture; the decimal columns below use N2, so 12.5 shows as 12.50.
                c2.DefaultCellStyle.Format = "N0"
                c2.FillWeight = 85.0F
                dgv1_aa.Columns.Add(c2)

                Dim c3 As New System.Windows.Forms.DataGridViewTextBoxColumn
                c3.DataPropertyName = "Quantity"
                c3.Name = "Quantity"
                c3.DefaultCellStyle.Format = "N0"
                c3.HeaderText = "Quantity"
                c3.DefaultCellStyle.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
                c3.FillWeight = 85.0F
                dgv1_aa.Columns.Add(c3)
            ElseIf m_typeID = 2 Then

                Dim c1_2 As New System.Windows.Forms.DataGridViewTextBoxColumn
                c1_2.DataPropertyName = "Length"
                c1_2.Name = "Length"
                c1_2.DefaultCellStyle.Format = "N2"
                c1_2.DefaultCellStyle.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
                c1_2.HeaderText = "Length"
                c1_2.FillWeight = 75.0F
                dgv1_aa.Columns.Add(c1_2)

                Dim c3 As New System.Windows.Forms.DataGridViewTextBoxColumn
                c3.DataPropertyName = "Width"
                c3.Name = "Width"
                c3.DefaultCellStyle.Format = "N2"
                c3.HeaderText = "Width"
                c3.DefaultCellStyle.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
                c3.FillWeight = 75.0F
                dgv1_aa.Columns.Add(c3)
                Dim c4 As New System.Windows.Forms.DataGridViewTextBoxColumn
                c4.DataPropertyName = "Height"
                c4.Name = "Height"
                c4.DefaultCellStyle.Format = "N2"
                c4.HeaderText = "Height"
                c4.DefaultCellStyle.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
                c4.FillWeight = 75.0F
                dgv1_aa.Columns.Add(c4)
            ElseIf m_typeID = 3 Then

                Dim c1_3 As New System.Windows.Forms.DataGridViewTextBoxColumn
                c1_3.DataPropertyName = "NetWeight"
                c1_3.Name = "NetWeight"
                c1_3.DefaultCellStyle.Format = "N2"
                c1_3.DefaultCellStyle.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
                c1_3.HeaderText = "Net Weight"
                c1_3.FillWeight = 75.0F
                dgv1_aa.Columns.Add(c1_3)
                Dim c3 As New System.Windows.Forms.DataGridViewTextBoxColumn
                c3.DataPropertyName = "GrossWeight"
                c3.Name = "GrossWeight"
                c3.DefaultCellStyle.Format = "N2"
                c3.HeaderText = "Gross Weight"
                c3.DefaultCellStyle.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
                c3.FillWeight = 75.0F
                dgv1_aa.Columns.Add(c3)
            ElseIf m_typeID = 4 Then

                ' The combo column's items are "*invalid*" followed by every colour name in
                ' dtComboCodes order. A cell value missing from the items can't be displayed by
                ' the combo cell and raises DataError, which dgv1_DataError absorbs. DisplayStyle
                ' Nothing draws the cell as plain text until it is edited.
                Dim c1_3 As New System.Windows.Forms.DataGridViewComboBoxColumn
                c1_3.DataPropertyName = "ColourName"
                c1_3.Name = "ColourName"
                c1_3.HeaderText = "Colour Name"
                c1_3.FillWeight = 175.0F
                c1_3.DisplayStyle = Windows.Forms.DataGridViewComboBoxDisplayStyle.Nothing
                c1_3.Items.Add("*invalid*")
                For i As Integer = 0 To dtComboCodes.Rows.Count - 1
                    c1_3.Items.Add(dtComboCodes.Rows(i).Item("CodeName"))
                Next
                dgv1_aa.Columns.Add(c1_3)
            ElseIf m_typeID = 5 Then

                Dim c1_3 As New System.Windows.Forms.DataGridViewComboBoxColumn
                c1_3.DataPropertyName = "SizeCode"
                c1_3.Name = "SizeCode"
                c1_3.HeaderText = "Size Code"
                c1_3.FillWeight = 175.0F
                c1_3.DisplayStyle = Windows.Forms.DataGridViewComboBoxDisplayStyle.Nothing
                c1_3.Items.Add("*invalid*")
                For i As Integer = 0 To dtComboCodes.Rows.Count - 1
                    ' Size codes come from the Code column, while colours and brands use CodeName;
                    ' validate sorts codesView on the same column, so the value in a cell can be
                    ' looked up there.
                    c1_3.Items.Add(dtComboCodes.Rows(i).Item("Code"))
                Next
                dgv1_aa.Columns.Add(c1_3)
            ElseIf m_typeID = 6 Then

                Dim c1_3 As New System.Windows.Forms.DataGridViewComboBoxColumn
                c1_3.DataPropertyName = "Brand"
                c1_3.Name = "Brand"
                c1_3.HeaderText = "Brand"
                c1_3.FillWeight = 175.0F
                c1_3.DisplayStyle = Windows.Forms.DataGridViewComboBoxDisplayStyle.Nothing
                c1_3.Items.Add("*invalid*")
                For i As Integer = 0 To dtComboCodes.Rows.Count - 1
                    c1_3.Items.Add(dtComboCodes.Rows(i).Item("CodeName"))
                Next
                dgv1_aa.Columns.Add(c1_3)
            ElseIf m_typeID = 7 Then

                Dim c5 As New System.Windows.Forms.DataGridViewTextBoxColumn
                c5.DataPropertyName = "RelativePath"
                c5.Name = "RelativePath"
                c5.HeaderText = "Relative Path"
                c5.FillWeight = 100.0F
                dgv1_aa.Columns.Add(c5)

                Dim c1_3 As New System.Windows.Forms.DataGridViewTextBoxColumn
                c1_3.DataPropertyName = "ImageID"
                c1_3.Name = "ImageID"
                c1_3.HeaderText = "ImageID"
                c1_3.FillWeight = 100.0F
                dgv1_aa.Columns.Add(c1_3)

                Dim c6 As New System.Windows.Forms.DataGridViewTextBoxColumn
                c6.DataPropertyName = "CaptionText"
                c6.Name = "CaptionText"
                c6.HeaderText = "Caption Text"
                c6.FillWeight = 100.0F
                dgv1_aa.Columns.Add(c6)

            ElseIf m_typeID = 8 Then

                ' Read-only because validate sets every row's Category to the combo's current
                ' text, whatever the row held before.
                Dim c1_3 As New System.Windows.Forms.DataGridViewTextBoxColumn
                c1_3.DataPropertyName = "Category"
                c1_3.Name = "Category"
                c1_3.ReadOnly = True
                c1_3.HeaderText = "Category"
                c1_3.FillWeight = 100.0F
                dgv1_aa.Columns.Add(c1_3)
            End If


            ' Bound only after the explicit columns exist, so with AutoGenerateColumns off the
            ' grid shows just those columns.
            dgv1.DataSource = dtRecords

            dgv1_aa = Nothing
            ' Refreshes the error and row counters, which read zero for the freshly emptied table.
            setCaptionttext()

        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to set table schema details."
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the detail page for an item number clicked in the link column. With FullRowSelect the
    ''' clicked row is also the selected one, so SelectedRows(0) holds the clicked item. KeepAlive
    ''' is set before navigating so coming back returns this instance with its list.
    ''' </summary>
    Private Sub dgv1_CellContentClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv1.CellContentClick
        If dgv1.Columns(e.ColumnIndex).Name = "ItemNumber" Then

            Dim nv As NavigationService = NavigationService.GetNavigationService(Me)
            KeepAlive = True
            Dim p As New ItemDetailsPage(dgv1.SelectedRows(0).Cells("ItemNumber").Value.ToString)
            nv.Navigate(p)

        End If
    End Sub

    ''' <summary>
    ''' Binds the default-value combo for the types that have one. SelectedValuePath makes
    ''' SelectedValue the code's ID (CategoryID for type 8), which NewItemEntry and validate write
    ''' into the hidden CodeID column. Types 6 and 8 clear the item template and container style and
    ''' use DisplayMemberPath instead, since WPF refuses to have both an ItemTemplate and a
    ''' DisplayMemberPath set. Code tables are copied, so dtComboCodes is a table of this page's
    ''' own.
    ''' </summary>
    Private Sub loadAttributes()
        Try
            If m_typeID = 4 Then
                cmbColour.SelectedValuePath = "CodeID"
                dtComboCodes = Functions1.ItemColorCodes().Copy
                cmbColour.ItemsSource = dtComboCodes.DefaultView
            ElseIf m_typeID = 5 Then
                cmbSize.SelectedValuePath = "CodeID"
                dtComboCodes = Functions1.ItemSizeCodes().Copy
                cmbSize.ItemsSource = dtComboCodes.DefaultView
            ElseIf m_typeID = 6 Then
                cmbSize.ItemTemplate = Nothing
                cmbSize.ItemContainerStyle = Nothing
                cmbSize.SelectedValuePath = "CodeID"
                cmbSize.DisplayMemberPath = "CodeName"
                dtComboCodes = Functions1.ItemBrandCodes().Copy
                cmbSize.ItemsSource = dtComboCodes.DefaultView
            ElseIf m_typeID = 8 Then
                cmbSize.ItemTemplate = Nothing
                cmbSize.ItemContainerStyle = Nothing
                cmbSize.SelectedValuePath = "CategoryID"
                cmbSize.DisplayMemberPath = "Display"
                ' Type 8 binds the category tree directly and keeps no code table, so category
                ' rows take their ID from SelectedValue and their text from cmbSize.Text.
                cmbSize.ItemsSource = AttributeCache.ItemCategoryAsIndentedTreeStructure().DefaultView
            End If
        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to set attributes"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Hands the combo to ControlValidations.cmbSelected after each selection; Handled stops the
    ''' routed event from bubbling further up.
    ''' </summary>
    Private Sub cmbSelectionRequired_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim cmb As ComboBox = e.Source
        ControlValidations.cmbSelected(cmb)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Reloads the list saved by saveData from a file named after the page and type, e.g. the page
    ''' name plus "2.xml" for dimensions, so each update type keeps its own list. A missing file
    ''' leaves the table empty; a read failure is logged.
    ''' </summary>
    Private Sub readData()
        Try
            dtRecords.Clear()
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData() & "\" & Me.Name & m_typeID.ToString & ".xml") Then
                dtRecords.ReadXml(filepaths.LocalUserProgramData() & "\" & Me.Name & m_typeID.ToString & ".xml")
                setCaptionttext()
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToReadSavedIndexFile(Me.Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Checks a text box after every change; only the colouring matters here, so the returned flag
    ''' is ignored.
    ''' </summary>
    Private Sub TextChanged_ValidateWholeNumber(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        Dim txtbox As TextBox = e.Source
        txtValidateWholeNumber(txtbox, True)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Yellow background and tooltip for text that isn't a whole number or zero, white and no
    ''' tooltip otherwise. On success it returns the incoming validate flag rather than True, so a
    ''' caller can chain checks: once one box fails and False is passed on, later valid boxes keep
    ''' returning False.
    ''' </summary>
    Private Function txtValidateWholeNumber(txt As TextBox, validate As Boolean) As Boolean

        If Not mireto.isWholeNumberPlusZero.valid(txt.Text) Then
            txt.ToolTip = "value must be a whole number or zero"
            txt.Background = Brushes.Yellow
            Return False
        Else
            txt.Background = Brushes.White
            txt.ToolTip = Nothing
            Return validate
        End If

    End Function

    ''' <summary>
    ''' The template lists the visible column names in table order, e.g. ItemNumber, Description,
    ''' ColourName for type 4; the hidden CodeID is skipped because imports never supply it.
    ''' </summary>
    Private Sub btnTemplateExcel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim be As New ExcelPrintData
        Dim i As Integer
        Dim cols As New ArrayList
        For i = 0 To dtRecords.Columns.Count - 1
            If dtRecords.Columns(i).ColumnMapping <> MappingType.Hidden Then
                cols.Add(dtRecords.Columns(i).ColumnName)
            End If
        Next
        be.ImportTemplate(cols)
    End Sub

    ''' <summary>
    ''' Keeps the "Row n of m" counter in step with the selection.
    ''' </summary>
    Private Sub dgv1_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgv1.SelectionChanged
        setCaptionttext()
    End Sub

    ''' <summary>
    ''' Moving CurrentCell selects the next row under FullRowSelect; the check against the last
    ''' index keeps the move inside the grid, e.g. with 5 rows nothing happens on row index 4.
    ''' </summary>
    Private Sub btnNext_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If dgv1.SelectedRows.Count > 0 Then
            If dgv1.SelectedRows(0).Index < dgv1.Rows.Count - 1 Then
                dgv1.CurrentCell = dgv1.Rows(dgv1.CurrentCell.RowIndex + 1).Cells(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as btnNext_Click in the other direction; on the first row nothing moves.
    ''' </summary>
    Private Sub btnPrevious_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If dgv1.SelectedRows.Count > 0 Then
            If dgv1.SelectedRows(0).Index > 0 Then
                dgv1.CurrentCell = dgv1.Rows(dgv1.CurrentCell.RowIndex - 1).Cells(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Empties the list, resets the counters and re-enables saving. The XML file keeps the old list
    ''' until the page unloads and saveData overwrites it.
    ''' </summary>
    Private Sub btnClearAll_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        dtRecords.Clear()
        setCaptionttext()
        reset()
    End Sub
    ''' <summary>
    ''' Re-enables the save button, which a successful save disables; clearing, removing and loading
    ''' call this so a changed list can be saved again.
    ''' </summary>
    Private Sub reset()
        lblCaptionText.Text = pelrirex.Strings1.StatusPreview()
        btnImportSave.IsEnabled = True
    End Sub
    ''' <summary>
    ''' RemoveAt on the bound grid deletes the row from dtRecords, leaving it marked Deleted;
    ''' AcceptChanges then drops it for good, so Rows.Count and loops such as validate's, which read
    ''' every row's values, no longer meet a deleted row whose values can't be read.
    ''' </summary>
    Private Sub btnRemove_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If dgv1.SelectedRows.Count = 0 Then Exit Sub
        dgv1.Rows.RemoveAt(dgv1.SelectedRows(0).Index)
        dtRecords.AcceptChanges()
        reset()
    End Sub

    ''' <summary>
    ''' Enter (or Escape) searches for the typed text; only a single match is added and the box
    ''' cleared. No match or several matches turn the box yellow and keep the text for refining.
    ''' Focus returns to the box so the next item can be typed straight away.
    ''' </summary>
    Private Sub txtNewItem_Keydown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Escape Or e.Key = Key.Escape Or e.Key = Key.Enter Then
            Dim itd As New DataTable
            itd = Functions1.ItemSearch(txtNewItem.Text).Copy
            If itd.Rows.Count = 1 Then
                NewItemEntry(itd.Rows(0).Item("ItemNumber").ToString, itd.Rows(0).Item("ItemDesc").ToString)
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
    ''' Button form of the same lookup as txtNewItem_Keydown.
    ''' </summary>
    Private Sub btnGo_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim itd As New DataTable
        itd = Functions1.ItemSearch(txtNewItem.Text).Copy
        If itd.Rows.Count = 1 Then
            NewItemEntry(itd.Rows(0).Item("ItemNumber").ToString, itd.Rows(0).Item("ItemDesc").ToString)
            txtNewItem.Background = Brushes.White
            txtNewItem.Text = ""
        Else
            txtNewItem.Background = Brushes.Yellow
        End If
        txtNewItem.Focus()
    End Sub
    ''' <summary>
    ''' Runs the advanced search modally and adds its chosen item only on OK; the form is disposed
    ''' either way because a form shown with ShowDialog isn't disposed when it closes.
    ''' </summary>
    Private Sub btnViewAdditionalSearch_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim itd As New frmInvSearch1
        itd.ShowDialog()
        If itd.DialogResult = Windows.Forms.DialogResult.OK Then
            NewItemEntry(itd.findItem, itd.ItemDesc)
        End If
        itd.Dispose()
    End Sub
    ''' <summary>
    ''' Adds one item at the top of the list with the current defaults for the type: the re-order
    ''' boxes for type 1, zeros for types 2 and 3, the combo's code and name for types 4 to 6, the
    ''' selected category for type 8; type 7 leaves its fields null for validate to fill. An empty
    ''' item number is ignored. A duplicate item number, non-numeric re-order text or no combo
    ''' selection (Rows(-1)) throws, is logged, and adds nothing.
    ''' </summary>
    Private Sub NewItemEntry(itemno As String, itemdesc As String)
        Try
            If itemno = "" Then Exit Sub
            Dim dr As DataRow
            dr = dtRecords.NewRow()
            dr("ItemNumber") = itemno
            dr("Description") = itemdesc
            If m_typeID = 1 Then
                ' Text goes into Integer columns; the DataRow converts it, so "5" is stored as 5
                ' while "five" throws.
                dr("ReOrderLevel") = txtReOrderLevel.Text
                dr("Quantity") = txtReOrderQty.Text
            ElseIf m_typeID = 2 Then
                dr("Length") = 0
                dr("Width") = 0
                dr("Height") = 0
            ElseIf m_typeID = 3 Then
                dr("NetWeight") = 0
                dr("GrossWeight") = 0
            ElseIf m_typeID = 4 Then
                dr("CodeID") = cmbColour.SelectedValue
                dr("ColourName") = dtComboCodes.Rows(cmbColour.SelectedIndex).Item("CodeName")
            ElseIf m_typeID = 5 Then
                dr("CodeID") = cmbSize.SelectedValue
                dr("SizeCode") = dtComboCodes.Rows(cmbSize.SelectedIndex).Item("Code")
            ElseIf m_typeID = 6 Then
                dr("CodeID") = cmbSize.SelectedValue
                dr("Brand") = dtComboCodes.Rows(cmbSize.SelectedIndex).Item("CodeName")
            ElseIf m_typeID = 8 Then
                dr("CodeID") = cmbSize.SelectedValue
                dr("Category") = cmbSize.Text
            End If
            dtRecords.Rows.InsertAt(dr, 0)

            ' Selecting the new row fires SelectionChanged, which refreshes the counters.
            dgv1.CurrentCell = dgv1.Rows(0).Cells(0)
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToAddRecord(Me.Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Having this handler stops the grid from showing its default error dialog for values that
    ''' don't fit a cell, such as letters in an Integer column or a name missing from a combo
    ''' column's items.
    ''' </summary>
    Private Sub dgv1_DataError(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgv1.DataError
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Saves only a non-empty list the user confirms. validate runs first and must pass; it commits
    ''' any open cell edit, fills defaults and code IDs, and shows its own message on errors.
    ''' AcceptChanges then marks every row unchanged before the whole table goes out with the type
    ''' and the two user values. A channel is opened per save and closed after the call; success
    ''' disables saving until reset, and False shows the server-failure status.
    ''' </summary>
    Private Sub btnImportSave_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        If dtRecords.Rows.Count = 0 Then Exit Sub

        Dim result As Windows.Forms.DialogResult = Windows.Forms.MessageBox.Show("Save new records?", Me.Title, Windows.Forms.MessageBoxButtons.OKCancel, Windows.Forms.MessageBoxIcon.Question)
        If result = Windows.Forms.DialogResult.OK Then
            Try
                lblCaptionText.Text = pelrirex.Strings1.StatusTransactionStarted()
                If Not validate() Then Exit Sub
                Me.Cursor = Cursors.Wait
                dtRecords.AcceptChanges()
                Dim bresult As Boolean
                Dim channel As gartara.IOperations = globals2.ChannelFactoryOp.CreateChannel()
                bresult = channel.ItemsBatchUpdates(dtRecords, m_typeID, My.Settings.UserID, globals1.m_UserS)
                DirectCast(channel, System.ServiceModel.Channels.IChannel).Close()
                Me.Cursor = Cursors.Arrow
                If bresult Then
                    lblCaptionText.Text = pelrirex.Strings1.TransactionSaved()
                    btnImportSave.IsEnabled = False
                Else
                    lblCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer()
                End If
            Catch ex As Exception
                ErrorLog.WriteMsg(pelrirex.StringsE.UnableToSaveTransaction(Me.Title), ex, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Marks Backspace handled so it stops bubbling; otherwise the navigation host could take it as
    ''' a Back command and leave the page.
    ''' </summary>
    Private Sub BackKey_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = System.Windows.Input.Key.Back Then
            e.Handled = True
        End If
    End Sub


    ''' <summary>
    ''' Counts rows with errors and, per column, the cells flagged by validate's SetColumnError,
    ''' then builds the status line. Example: 3 error rows with 2 unknown item numbers and 1 bad
    ''' quantity give "Error lines:  3   Column Errors -   ItemNumber: 2   Quantity: 1". Type 8 has
    ''' only the ItemNumber check, so its line lists ItemNumber counts alone.
    ''' </summary>
    Private Sub setCaptionttext()
        Try

            Dim e1 As Integer = 0
            Dim re As Integer = 0
            Dim s1 As Integer = 0
            Dim len1 As Integer = 0
            Dim d1 As Integer = 0
            Dim h1 As Integer = 0
            Dim nw As Integer = 0
            Dim gw As Integer = 0
            Dim n1 As Integer = 0
            Dim sz1 As Integer = 0
            Dim br1 As Integer = 0
            Dim c1 As Integer = 0

            Dim ir As Integer = 0
            Dim erCount As Integer = 0
            ' A row counts once in erCount however many of its cells have errors, so the column
            ' totals can add up to more than erCount.
            For ir = 0 To dtRecords.Rows.Count - 1
                If dtRecords.Rows(ir).HasErrors Then
                    erCount = erCount + 1
                    Dim sc As String = dtRecords.Rows(ir).GetColumnError("ItemNumber")
                    If sc <> "" Then e1 = e1 + 1
                    If m_typeID = 1 Then
                        If dtRecords.Rows(ir).GetColumnError("Quantity") <> "" Then s1 = s1 + 1
                        If dtRecords.Rows(ir).GetColumnError("ReOrderLevel") <> "" Then re = re + 1
                    ElseIf m_typeID = 2 Then
                        If dtRecords.Rows(ir).GetColumnError("Length") <> "" Then len1 = len1 + 1
                        If dtRecords.Rows(ir).GetColumnError("Height") <> "" Then h1 = h1 + 1
                        If dtRecords.Rows(ir).GetColumnError("Width") <> "" Then d1 = d1 + 1
                    ElseIf m_typeID = 3 Then
                        If dtRecords.Rows(ir).GetColumnError("NetWeight") <> "" Then nw = nw + 1
                        If dtRecords.Rows(ir).GetColumnError("GrossWeight") <> "" Then gw = gw + 1
                    ElseIf m_typeID = 4 Then
                        If dtRecords.Rows(ir).GetColumnError("ColourName") <> "" Then n1 = n1 + 1
                    ElseIf m_typeID = 5 Then
                        If dtRecords.Rows(ir).GetColumnError("SizeCode") <> "" Then sz1 = sz1 + 1
                    ElseIf m_typeID = 6 Then
                        If dtRecords.Rows(ir).GetColumnError("Brand") <> "" Then br1 = br1 + 1
                    ElseIf m_typeID = 7 Then
                        If dtRecords.Rows(ir).GetColumnError("ImageID") <> "" Then c1 = c1 + 1
                    End If
                End If
            Next
            Dim typedef As String = "   Column Errors -"
            If e1 > 0 Then typedef = typedef & "   ItemNumber: " & e1.ToString
            If re > 0 Then typedef = typedef & "   ReOrderLevel: " & re.ToString
            If s1 > 0 Then typedef = typedef & "   Quantity: " & s1.ToString
            If len1 > 0 Then typedef = typedef & "   Length: " & len1.ToString
            If d1 > 0 Then typedef = typedef & "   Width: " & d1.ToString
            If h1 > 0 Then typedef = typedef & "   Height: " & h1.ToString
            If nw > 0 Then typedef = typedef & "   Net Weight: " & nw.ToString
            If gw > 0 Then typedef = typedef & "   Gross Weight: " & gw.ToString
            If n1 > 0 Then typedef = typedef & "   Colour: " & n1.ToString
            If sz1 > 0 Then typedef = typedef & "   Size Code: " & sz1.ToString
            If br1 > 0 Then typedef = typedef & "   Brand: " & br1.ToString
            If c1 > 0 Then typedef = typedef & "   Image File Name: " & c1.ToString

            txtCaptionErrors.Text = "Error lines:  " & erCount.ToString & typedef

            ' With no selection row_no stays -1, so the label reads "Row 0 of N"; a selected first
            ' row reads "Row 1 of N".
            Dim row_no As Integer = -1
            If dgv1.SelectedRows.Count > 0 Then
                row_no = dgv1.SelectedRows(0).Index
            End If
            lblRow.Text = "Row " & (row_no + 1).ToString & " of " & dtRecords.Rows.Count.ToString
        Catch ex As Exception
            Dim msg As String = Me.Title & "   Error - unable to read errors "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' The dialog shows the column order the file must have for this type; on OK the list is
    ''' cleared before loading from CSV (chk1) or a spreadsheet (chk4). Afterwards validate always
    ''' runs, filling defaults and flagging errors, and the counters are refreshed. The dialog is
    ''' centred on the primary screen from its own size.
    ''' </summary>
    Private Sub btnImportFile_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim t As New import_items_image_select_dlg

        t.Top = (SystemParameters.PrimaryScreenHeight - t.Height) / 2
        t.Left = (SystemParameters.PrimaryScreenWidth - t.Width) / 2
        If m_typeID = 1 Then
            t.lblDescriptionLine1.Text = "ItemNumber, Description, ReOrderLevel, Quantity"
            t.lblDescriptionLine2.Text = "ItemNumber, Description, ReOrderLevel, Quantity"
        ElseIf m_typeID = 2 Then
            t.lblDescriptionLine1.Text = "ItemNumber, Description, Length, Width, Height"
            t.lblDescriptionLine2.Text = "ItemNumber, Description, Length, Width, Height"
        ElseIf m_typeID = 3 Then
            t.lblDescriptionLine1.Text = "ItemNumber, Description, NetWeight, GrossWeight"
            t.lblDescriptionLine2.Text = "ItemNumber, Description, NetWeight, GrossWeight"
        ElseIf m_typeID = 4 Then
            t.lblDescriptionLine1.Text = "ItemNumber, Description, ColourName"
            t.lblDescriptionLine2.Text = "ItemNumber, Description, ColourName"
        ElseIf m_typeID = 5 Then
            t.lblDescriptionLine1.Text = "ItemNumber, Description, SizeCode"
            t.lblDescriptionLine2.Text = "ItemNumber, Description, SizeCode"
        ElseIf m_typeID = 6 Then
            t.lblDescriptionLine1.Text = "ItemNumber, Description, Brand"
            t.lblDescriptionLine2.Text = "ItemNumber, Description, Brand"
        ElseIf m_typeID = 7 Then
            t.lblDescriptionLine1.Text = "ItemNumber, Description, RelativePath, ImageID, CaptionText"
            t.lblDescriptionLine2.Text = "ItemNumber, Description, RelativePath, ImageID, CaptionText"
        ElseIf m_typeID = 8 Then
            t.lblDescriptionLine1.Text = "ItemNumber, Description"
            t.lblDescriptionLine2.Text = "ItemNumber, Description"
        End If

        t.ShowDialog()
        If t.DialogResult = True Then
            dtRecords.Clear()
            If t.chk1.IsChecked Then
                Call selectfile("csv")

            ElseIf t.chk4.IsChecked Then
                'excel
                Dim dia2 As New Microsoft.Win32.OpenFileDialog
                dia2.Filter = "2003 Excel files (*.xls)|*.xls|Excel files (*.xlsx)|*.xlsx|All files (*.*)|*.*"
                dia2.FilterIndex = 2

                If dia2.ShowDialog() = True Then
                    Try
                        ' Connection string for .xlsx workbooks; .xls files switch to the older
                        ' provider below. HDR=YES makes the sheet's first row the column names,
                        ' which Fill matches against dtRecords columns by name, so a sheet built
                        ' from btnTemplateExcel's headers lands in the right columns.
                        Dim cnstr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & dia2.FileName & ";Persist Security Info=False;Extended Properties=""Excel 12.0 Xml;HDR=YES"";"
                        If dia2.FileName.EndsWith(".xls") Then
                            cnstr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dia2.FileName & ";Extended Properties=""Excel 8.0;HDR=YES;MAXSCANROWS=16;"";"
                        End If

                        Dim excel_connection As New System.Data.OleDb.OleDbConnection(cnstr)
                        ' Stripping "]" keeps the sheet name from closing the bracketed identifier
                        ' early; the "$" suffix addresses a whole worksheet, e.g. Sheet1 becomes
                        ' Select * from [Sheet1$].
                        Dim excel_Adapter As New System.Data.OleDb.OleDbDataAdapter("Select * from [" & t.txtWorkSheetName.Text.Replace("]", "") & "$]", cnstr)

                        excel_connection.Open()
                        ' Fill appends to the cleared table; a value that can't convert or a
                        ' repeated item number throws, and the error is logged and the import
                        ' stops.
                        excel_Adapter.Fill(dtRecords)
                        excel_connection.Close()
                    Catch ex As Exception
                        ErrorLog.WriteMsg(pelrirex.StringsE.UnableToReadFileForImport(Me.Title), ex, False)
                        Exit Sub
                    End Try
                End If
            End If
            ' The result is not checked here; validate shows its own message when rows have
            ' errors.
            Call validate()
            setCaptionttext()
        End If
    End Sub


    ''' <summary>
    ''' Reads the chosen file whole and turns each line that matches the type's pattern into a row.
    ''' Multiline makes ^ and $ match at each line, and each pattern demands an exact field count
    ''' with a non-empty first field, so lines with more or fewer commas, or commas inside quotes,
    ''' are skipped without notice. Values fill columns in order through LoadDataRow, leaving CodeID
    ''' null for validate to derive.
    ''' </summary>
    Private Sub selectfile(filetype As String)
        Try
            dtRecords.Clear()
            If filetype = "csv" Then
                Dim dlg1 As New Microsoft.Win32.OpenFileDialog
                dlg1.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
                dlg1.FilterIndex = 2
                If dlg1.ShowDialog() = True Then
                    Dim filestream As New System.IO.StreamReader(dlg1.OpenFile())
                    If filestream Is Nothing Then
                        MessageBox.Show("No data loaded", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If
                    Dim str1 As String = filestream.ReadToEnd()
                    filestream.Close()
                    ' BeginLoadData suspends notifications and constraint checks until
                    ' EndLoadData, where a repeated item number is detected; a failure there is
                    ' swallowed.
                    dtRecords.BeginLoadData()
                    If m_typeID = 1 Then
                        Dim pattern As String = "^([^,]+),([^,]*),([^,]*),([^,]*)$"
                        ' No matching line at all means the file doesn't fit the type, and the
                        ' import stops with a message.
                        If Text.RegularExpressions.Regex.Matches(str1, pattern, Text.RegularExpressions.RegexOptions.Multiline).Count = 0 Then
                            MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                            Exit Sub
                        End If
                        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(str1, pattern, Text.RegularExpressions.RegexOptions.Multiline)
                            ' Option Compare Text makes this comparison case-insensitive, so a
                            ' header line starting with "itemnumber" is skipped as well.
                            If Not m.Groups(1).Value = "ItemNumber" Then
                                ' $ matches before the newline, so with Windows line endings the
                                ' last field keeps a trailing carriage return; TrimEnd removes it
                                ' and any trailing spaces. Example: "A100,Blue shirt,5,10" gives
                                ' A100, Blue shirt, 5 and 10 for ItemNumber, Description,
                                ' ReOrderLevel and Quantity.
                                Dim itemArray() = New Object(3) {m.Groups(1).Value, m.Groups(2).Value.TrimEnd(), m.Groups(3).Value.TrimEnd(), m.Groups(4).Value.TrimEnd()}
                                dtRecords.LoadDataRow(itemArray, False)
                            End If
                        Next
                    ElseIf m_typeID = 2 Then
                        Dim pattern As String = "^([^,]+),([^,]*),([^,]*),([^,]*),([^,]*)$"
                        If Text.RegularExpressions.Regex.Matches(str1, pattern, Text.RegularExpressions.RegexOptions.Multiline).Count = 0 Then
                            MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                            Exit Sub
                        End If
                        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(str1, pattern, Text.RegularExpressions.RegexOptions.Multiline)
                            If Not m.Groups(1).Value = "ItemNumber" Then
                                Dim itemArray() = New Object(4) {m.Groups(1).Value, m.Groups(2).Value.TrimEnd(), m.Groups(3).Value.TrimEnd(), m.Groups(4).Value.TrimEnd(), m.Groups(5).Value.TrimEnd()}
                                dtRecords.LoadDataRow(itemArray, False)
                            End If
                        Next
                    ElseIf m_typeID = 3 Then
                        Dim pattern As String = "^([^,]+),([^,]*),([^,]*),([^,]*)$"
                        If Text.RegularExpressions.Regex.Matches(str1, pattern, Text.RegularExpressions.RegexOptions.Multiline).Count = 0 Then
                            MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                            Exit Sub
                        End If
                        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(str1, pattern, Text.RegularExpressions.RegexOptions.Multiline)
                            If Not m.Groups(1).Value = "ItemNumber" Then
                                Dim itemArray() = New Object(3) {m.Groups(1).Value, m.Groups(2).Value.TrimEnd(), m.Groups(3).Value.TrimEnd(), m.Groups(4).Value.TrimEnd()}
                                dtRecords.LoadDataRow(itemArray, False)
                            End If
                        Next
                    ElseIf m_typeID = 4 Then
                        Dim pattern As String = "^([^,]+),([^,]*),([^,]*)$"
                        If Text.RegularExpressions.Regex.Matches(str1, pattern, Text.RegularExpressions.RegexOptions.Multiline).Count = 0 Then
                            MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                            Exit Sub
                        End If
                        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(str1, pattern, Text.RegularExpressions.RegexOptions.Multiline)
                            If Not m.Groups(1).Value = "ItemNumber" Then
                                Dim itemArray() = New Object(2) {m.Groups(1).Value, m.Groups(2).Value.TrimEnd(), m.Groups(3).Value.TrimEnd()}
                                dtRecords.LoadDataRow(itemArray, False)
                            End If
                        Next

                    ElseIf m_typeID = 5 Then
                        Dim pattern As String = "^([^,]+),([^,]*),([^,]*)$"
                        If Text.RegularExpressions.Regex.Matches(str1, pattern, Text.RegularExpressions.RegexOptions.Multiline).Count = 0 Then
                            MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                            Exit Sub
                        End If
                        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(str1, pattern, Text.RegularExpressions.RegexOptions.Multiline)
                            If Not m.Groups(1).Value = "ItemNumber" Then
                                Dim itemArray() = New Object(2) {m.Groups(1).Value, m.Groups(2).Value.TrimEnd(), m.Groups(3).Value.TrimEnd()}
                                dtRecords.LoadDataRow(itemArray, False)
                            End If
                        Next
                    ElseIf m_typeID = 6 Then
                        Dim pattern As String = "^([^,]+),([^,]*),([^,]*)$"
                        If Text.RegularExpressions.Regex.Matches(str1, pattern, Text.RegularExpressions.RegexOptions.Multiline).Count = 0 Then
                            MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                            Exit Sub
                        End If
                        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(str1, pattern, Text.RegularExpressions.RegexOptions.Multiline)
                            If Not m.Groups(1).Value = "ItemNumber" Then
                                Dim itemArray() = New Object(2) {m.Groups(1).Value, m.Groups(2).Value.TrimEnd(), m.Groups(3).Value.TrimEnd()}
                                dtRecords.LoadDataRow(itemArray, False)
                            End If
                        Next
                    ElseIf m_typeID = 7 Then
                        Dim pattern As String = "^([^,]+),([^,]*),([^,]*),([^,]*),([^,]*)$"
                        If Text.RegularExpressions.Regex.Matches(str1, pattern, Text.RegularExpressions.RegexOptions.Multiline).Count = 0 Then
                            MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                            Exit Sub
                        End If
                        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(str1, pattern, Text.RegularExpressions.RegexOptions.Multiline)
                            If Not m.Groups(1).Value = "ItemNumber" Then
                                Dim itemArray() = New Object(4) {m.Groups(1).Value, m.Groups(2).Value.TrimEnd(), m.Groups(3).Value.TrimEnd(), m.Groups(4).Value.TrimEnd(), m.Groups(5).Value.TrimEnd()}
                                dtRecords.LoadDataRow(itemArray, False)
                            End If
                        Next
                    ElseIf m_typeID = 8 Then
                        Dim pattern As String = "^([^,]+),([^,]*),([^,]*)$"
                        If Text.RegularExpressions.Regex.Matches(str1, pattern, Text.RegularExpressions.RegexOptions.Multiline).Count = 0 Then
                            MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                            Exit Sub
                        End If
                        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(str1, pattern, Text.RegularExpressions.RegexOptions.Multiline)
                            If Not m.Groups(1).Value = "ItemNumber" Then
                                ' Category lines have three fields but only ItemNumber and
                                ' Description are loaded; validate sets every category from the
                                ' combo anyway.
                                Dim itemArray() = New Object(1) {m.Groups(1).Value, m.Groups(2).Value.TrimEnd()}
                                dtRecords.LoadDataRow(itemArray, False)
                            End If
                        Next
                    End If
                    Try
                        dtRecords.EndLoadData()
                    Catch ex As Exception
                    End Try
                End If
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToReadFileForImport(Me.Title), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Blanks the type's fields in every row and revalidates, which turns the blanks into defaults:
    ''' for type 1 zeros are replaced by the re-order boxes, e.g. Quantity 0 becomes 10 when
    ''' txtReOrderQty holds "10"; for types 4 to 6 empty names take the combo's default and its
    ''' CodeID. Type 7 rows end up with ImageID errors, and type 8 takes the current category
    ''' directly.
    ''' </summary>
    Private Sub btnResetDefault_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim dr As DataRow
        For Each dr In dtRecords.Rows
            If m_typeID = 1 Then
                dr("ReOrderLevel") = 0
                dr("Quantity") = 0
            ElseIf m_typeID = 2 Then
                dr("Length") = 0
                dr("Width") = 0
                dr("Height") = 0
            ElseIf m_typeID = 3 Then
                dr("NetWeight") = 0
                dr("GrossWeight") = 0
            ElseIf m_typeID = 4 Then
                dr("ColourName") = ""
                dr("CodeID") = 0
            ElseIf m_typeID = 5 Then
                dr("SizeCode") = ""
                dr("CodeID") = 0
            ElseIf m_typeID = 6 Then
                dr("Brand") = ""
                dr("CodeID") = 0
            ElseIf m_typeID = 7 Then
                dr("RelativePath") = ""
                dr("ImageID") = ""
                dr("CaptionText") = ""
            ElseIf m_typeID = 8 Then
                dr("CodeID") = cmbSize.SelectedValue
                dr("Category") = cmbSize.Text
            End If
        Next
        validate()
    End Sub
    ''' <summary>
    ''' Shows the started status, then validates; validate replaces it with the validated count.
    ''' </summary>
    Private Sub btnValidateAll_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        lblCaptionText.Text = pelrirex.Strings1.StatusTransactionStarted()
        validate()
    End Sub
    ''' <summary>
    ''' Normalises and checks every row, then reports. Nulls become zero or empty, each item number
    ''' is looked up, types 1 and 4 to 6 replace empty values with the page's defaults, and bad
    ''' cells get column errors that setCaptionttext counts. Returns True only when no row has
    ''' errors; an exception is logged and returns False.
    ''' </summary>
    Private Function validate() As Boolean

        Try
            ' Commits the cell being edited, so a value still typed into the grid is part of this
            ' pass.
            dgv1.CommitEdit(Windows.Forms.DataGridViewDataErrorContexts.Commit)
            Dim dta As New DataTable
            dta.MinimumCapacity = 1
            Dim rc As Integer = 0
            Dim itemchanged As Boolean = False
            Dim act_text As String = ""
            Dim act_indx As Integer = 0
            Dim codesView As New DataView
            If m_typeID = 4 Then
                ' The chosen default's name, read by combo position from dtComboCodes, which
                ' shares the combo's row order; it fills rows whose name is empty.
                act_text = dtComboCodes.Rows(Me.cmbColour.SelectedIndex).Item("CodeName").ToString
                codesView.Table = dtComboCodes
                ' Find searches on the sort column and returns a position in the sorted view, not
                ' the table, so the code's ID is read back through codesView(act_indx). Matching
                ' follows the table's case sensitivity, off by default, so "red" finds "Red".
                codesView.Sort = "CodeName"
            ElseIf m_typeID = 5 Then
                act_text = dtComboCodes.Rows(Me.cmbSize.SelectedIndex).Item("Code").ToString
                codesView.Table = dtComboCodes
                codesView.Sort = "Code"
            ElseIf m_typeID = 6 Then
                act_text = dtComboCodes.Rows(Me.cmbSize.SelectedIndex).Item("CodeName").ToString
                codesView.Table = dtComboCodes
                codesView.Sort = "CodeName"
            End If
            Dim dra As DataRow
            For Each dra In dtRecords.Rows
                itemchanged = False
                ' Errors from the previous pass are cleared, so a corrected cell stops counting.
                dra.ClearErrors()
                If IsDBNull(dra.Item("ItemNumber")) Then
                    dra.Item("ItemNumber") = ""
                End If
                If m_typeID = 1 Then
                    If IsDBNull(dra.Item("Quantity")) Then
                        dra.Item("Quantity") = 0
                    End If
                    If IsDBNull(dra.Item("ReOrderLevel")) Then
                        dra.Item("ReOrderLevel") = 0
                    End If
                    ' For type 1 a zero means "use the default": a row with ReOrderLevel 0 and
                    ' txtReOrderLevel "3" ends up with 3. Non-numeric text in a default box
                    ' throws, and validate logs it and returns False.
                    If Convert.ToInt32(dra.Item("ReOrderLevel")) = 0 Then
                        dra.Item("ReOrderLevel") = Convert.ToInt32(txtReOrderLevel.Text)
                    End If
                    If Convert.ToInt32(dra.Item("Quantity")) = 0 Then
                        dra.Item("Quantity") = Convert.ToInt32(txtReOrderQty.Text)
                    End If
                ElseIf m_typeID = 2 Then
                    If IsDBNull(dra.Item("Length")) Then
                        dra.Item("Length") = 0
                    End If
                    If IsDBNull(dra.Item("Width")) Then
                        dra.Item("Width") = 0
                    End If
                    If IsDBNull(dra.Item("Height")) Then
                        dra.Item("Height") = 0
                    End If
                ElseIf m_typeID = 3 Then
                    If IsDBNull(dra.Item("NetWeight")) Then
                        dra.Item("NetWeight") = 0
                    End If
                    If IsDBNull(dra.Item("GrossWeight")) Then
                        dra.Item("GrossWeight") = 0
                    End If
                ElseIf m_typeID = 4 Then
                    If IsDBNull(dra.Item("CodeID")) Then
                        dra.Item("CodeID") = 0
                    End If
                    If IsDBNull(dra.Item("ColourName")) Then
                        dra.Item("ColourName") = ""
                    End If
                ElseIf m_typeID = 5 Then
                    If IsDBNull(dra.Item("CodeID")) Then
                        dra.Item("CodeID") = 0
                    End If
                    If IsDBNull(dra.Item("SizeCode")) Then
                        dra.Item("SizeCode") = ""
                    End If
                ElseIf m_typeID = 6 Then
                    If IsDBNull(dra.Item("CodeID")) Then
                        dra.Item("CodeID") = 0
                    End If
                    If IsDBNull(dra.Item("Brand")) Then
                        dra.Item("Brand") = ""
                    End If
                ElseIf m_typeID = 7 Then
                    If IsDBNull(dra.Item("RelativePath")) Then
                        dra.Item("RelativePath") = ""
                    End If
                    If IsDBNull(dra.Item("ImageID")) Then
                        dra.Item("ImageID") = ""
                    End If
                    If IsDBNull(dra.Item("CaptionText")) Then
                        dra.Item("CaptionText") = ""
                    End If
                ElseIf m_typeID = 8 Then
                    ' Every row's category is set from the combo, so type 8 applies one category
                    ' to the whole list.
                    dra.Item("CodeID") = cmbSize.SelectedValue
                    dra.Item("Category") = cmbSize.Text
                End If

                ' An item number with no header record gets the "invalid record" error; a known
                ' one gets its description refreshed from the record, replacing what the import or
                ' user supplied.
                dta = Functions1.ItemHeader(dra.Item("ItemNumber").ToString, True).Copy

                If dta.Rows.Count = 0 Then
                    dra.SetColumnError("ItemNumber", "invalid record")
                Else
                    itemchanged = True
                    dra.Item("Description") = dta.Rows(0).Item("ItemDesc")
                End If
                If m_typeID = 1 Then
                    If Not mireto.isWholeNumberPlusZero.valid(dra.Item("Quantity").ToString) Then
                        dra.SetColumnError("Quantity", "value must be a number")
                    End If
                    If Not mireto.isWholeNumberPlusZero.valid(dra.Item("ReOrderLevel").ToString) Then
                        dra.SetColumnError("ReOrderLevel", "value must be a number")
                    End If
                Else

                    If m_typeID = 2 Then
                        Dim b0 As String = dra.Item("Length").ToString
                        ' Decimal fields are checked as text through mireto.verifyDecimal, with 0D
                        ' as the second argument.
                        If Not mireto.verifyDecimal.valid(b0, 0D) Then
                            dra.SetColumnError("Length", "value must be a number")
                        End If
                        Dim b6 As String = dra.Item("Width").ToString
                        If Not mireto.verifyDecimal.valid(b6, 0D) Then
                            dra.SetColumnError("Width", "value must be a number")
                        End If
                        Dim b1 As String = dra.Item("Height").ToString
                        If Not mireto.verifyDecimal.valid(b1, 0D) Then
                            dra.SetColumnError("Height", "value must be a number")
                        End If
                    ElseIf m_typeID = 3 Then

                        Dim b0 As String = dra.Item("NetWeight").ToString
                        If Not mireto.verifyDecimal.valid(b0, 0D) Then
                            dra.SetColumnError("NetWeight", "value must be a number")
                        End If
                        Dim b6 As String = dra.Item("GrossWeight").ToString
                        If Not mireto.verifyDecimal.valid(b6, 0D) Then
                            dra.SetColumnError("GrossWeight", "value must be a number")
                        End If

                    ElseIf m_typeID = 4 Then
                        If Me.cmbColour.SelectedIndex < 0 Then
                            Windows.Forms.MessageBox.Show("Default Colour Code not selected", Me.Title, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information)
                            Return False
                        End If
                        ' An empty colour takes the default name and its ID; any other name must
                        ' exist in the code list, else "not defined". CodeID is taken from the
                        ' list, never from the file, so the name decides the code.
                        If dra.Item("ColourName").ToString = "" Then
                            dra.Item("ColourName") = act_text
                            dra.Item("CodeID") = cmbColour.SelectedValue
                        Else
                            act_indx = codesView.Find(dra.Item("ColourName"))
                            If act_indx < 0 Then
                                dra.SetColumnError("ColourName", "not defined")
                            Else
                                dra.Item("CodeID") = codesView(act_indx).Item("CodeID")
                            End If
                        End If
                    ElseIf m_typeID = 5 Then
                        If Me.cmbSize.SelectedIndex < 0 Then
                            Windows.Forms.MessageBox.Show("Default Size Code not selected", Me.Title, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information)
                            Return False
                        End If
                        If dra.Item("SizeCode").ToString = "" Then
                            dra.Item("SizeCode") = act_text
                            dra.Item("CodeID") = cmbSize.SelectedValue
                        Else
                            act_indx = codesView.Find(dra.Item("SizeCode"))
                            If act_indx < 0 Then
                                dra.SetColumnError("SizeCode", "not defined")
                            Else
                                dra.Item("CodeID") = codesView(act_indx).Item("CodeID")
                            End If
                        End If
                    ElseIf m_typeID = 6 Then
                        If Me.cmbSize.SelectedIndex < 0 Then
                            Windows.Forms.MessageBox.Show("Default Brand not selected", Me.Title, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information)
                            Return False
                        End If
                        If dra.Item("Brand").ToString = "" Then
                            dra.Item("Brand") = act_text
                            dra.Item("CodeID") = cmbSize.SelectedValue
                        Else
                            act_indx = codesView.Find(dra.Item("Brand"))
                            If act_indx < 0 Then
                                dra.SetColumnError("Brand", "not defined")
                            Else
                                dra.Item("CodeID") = codesView(act_indx).Item("CodeID")
                            End If
                        End If
                    ElseIf m_typeID = 7 Then

                        ' Image rows only need an ImageID; RelativePath and CaptionText may stay
                        ' empty.
                        If dra.Item("ImageID").ToString = "" Then
                            dra.SetColumnError("ImageID", "not defined")
                        End If
                    End If
                End If

                rc = rc + 1
            Next
            Me.Cursor = Cursors.Arrow

        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToValidate(Me.Title), ex, False)
            Return False
        End Try
        ' AcceptChanges commits the values filled in above; the counters are then rebuilt from the
        ' column errors, and the status shows how many rows were checked.
        dtRecords.AcceptChanges()
        setCaptionttext()
        lblCaptionText.Text = "Records Validated: " & dtRecords.Rows.Count.ToString

        ' HasErrors is True when any row carries a column error, so a single unknown item number
        ' is enough to block the save in btnImportSave_Click.
        If dtRecords.HasErrors Then
            Windows.Forms.MessageBox.Show("Errors found", Me.Title, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Stop)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs whenever the page leaves the navigation host, including when KeepAlive is set for a
    ''' detail page, so the list and the type's default are saved on every departure. Types 2, 3 and
    ''' 7 save only the list; 5, 6 and 8 share saveKeysSize because their default sits in cmbSize.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        saveData()
        If m_typeID = 1 Then
            saveKeys()
        ElseIf m_typeID = 4 Then
            saveKeysClr()
        ElseIf m_typeID = 5 Then
            saveKeysSize()
        ElseIf m_typeID = 6 Then
            saveKeysSize()
        ElseIf m_typeID = 8 Then
            saveKeysSize()
        End If

    End Sub
    ''' <summary>
    ''' Writes the list with its schema to the file readData loads from, replacing the previous
    ''' contents.
    ''' </summary>
    Private Sub saveData()
        dtRecords.WriteXml(filepaths.LocalUserProgramData() & "\" & Me.Name & m_typeID.ToString & ".xml", XmlWriteMode.WriteSchema)
    End Sub


    ''' <summary>
    ''' Stores the re-order defaults under the page's key, creating the key path under Software on
    ''' first use. Values go in as strings, which Page_Loaded reads back with ToString. Any registry
    ''' failure is ignored, leaving the previous values in place.
    ''' </summary>
    Private Sub saveKeys()
        Try

            Dim key As Microsoft.Win32.RegistryKey
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_typeID.ToString, True)
            If Not key Is Nothing Then
                key.SetValue("reorderlevel", txtReOrderLevel.Text)
                key.SetValue("reorderqty", txtReOrderQty.Text)
                key.Close()
            Else
                Dim rk_Software As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                Dim rk_comp As Microsoft.Win32.RegistryKey = rk_Software.CreateSubKey("Beltevex")
                Dim rk_user As Microsoft.Win32.RegistryKey = rk_comp.CreateSubKey(Me.Name & m_typeID.ToString)
                rk_user.SetValue("reorderlevel", txtReOrderLevel.Text)
                rk_user.SetValue("reorderqty", txtReOrderQty.Text)
                rk_user.Close()
            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Same pattern as saveKeys for the colour combo's position; -1 is written when nothing is
    ''' selected, and Page_Loaded parses the text back with Convert.ToInt32.
    ''' </summary>
    Private Sub saveKeysClr()
        Try

            Dim key As Microsoft.Win32.RegistryKey
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_typeID.ToString, True)
            If Not key Is Nothing Then
                key.SetValue("index", cmbColour.SelectedIndex.ToString)
                key.Close()
            Else
                Dim rk_Software As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                Dim rk_comp As Microsoft.Win32.RegistryKey = rk_Software.CreateSubKey("Beltevex")
                Dim rk_user As Microsoft.Win32.RegistryKey = rk_comp.CreateSubKey(Me.Name & m_typeID.ToString)
                rk_user.SetValue("index", cmbColour.SelectedIndex.ToString)
                rk_user.Close()
            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Shared by types 5, 6 and 8, all of which use cmbSize; the type ID in the key name keeps
    ''' their positions apart. The stored value is a position, so it points at a different entry if
    ''' the list's order changes.
    ''' </summary>
    Private Sub saveKeysSize()
        Try

            Dim key As Microsoft.Win32.RegistryKey
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_typeID.ToString, True)
            If Not key Is Nothing Then
                key.SetValue("index", cmbSize.SelectedIndex.ToString)
                key.Close()
            Else
                Dim rk_Software As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                Dim rk_comp As Microsoft.Win32.RegistryKey = rk_Software.CreateSubKey("Beltevex")
                Dim rk_user As Microsoft.Win32.RegistryKey = rk_comp.CreateSubKey(Me.Name & m_typeID.ToString)
                rk_user.SetValue("index", cmbSize.SelectedIndex.ToString)
                rk_user.Close()
            End If

        Catch ex As Exception

        End Try

    End Sub
End Class
