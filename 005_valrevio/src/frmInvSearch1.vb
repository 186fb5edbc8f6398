' An item search dialog: the user picks a search target in cmbPrimary and an attribute in
' cmbSecondary, types a search string, and rows from a remote item search fill a grid bound to
' m_dtRecords. Choosing a row copies its values into the public find, findItem, ItemDesc, itemUnit
' and discontinued fields, which the caller reads after the dialog closes with OK. On load the
' table schema and grid columns are built first, then the last search string, combo choices,
' selected row and result rows are restored from a per-user registry key and an XML file, and on
' close both are written back. The lf flag keeps the primary combo's handler idle until loading
' has set the primary choice. Option Compare Text makes the string = comparisons in this class
' ignore case.
Option Compare Text

Imports Microsoft.Win32
Imports pelrirex
Imports mireto
Imports gartara
Imports System.Drawing
Imports System.Windows.Forms

Public Class frmInvSearch1
    ''' <summary>
    ''' Stays 0 during setup so cmbPrimary_SelectedIndexChanged returns early while the saved target
    ''' is restored; it is set to 1 just before the explicit setAttributeDetails call.
    ''' </summary>
    Dim lf As Integer = 0
    ''' <summary>
    ''' The grid's data source. A fresh search replaces this object with the returned table, while
    ''' paging appends rows to it, so every later use must read the field rather than a cached
    ''' reference.
    ''' </summary>
    Dim m_dtRecords As New DataTable("nodata")
    ''' <summary>
    ''' A fixed three-row list of searchable item fields, shown in cmbSecondary when target 0 is
    ''' chosen; its ItemIndexID becomes the attribute value sent to the search.
    ''' </summary>
    Dim dtItemsIndexSearch As New DataTable
    ''' <summary>
    ''' Output for the caller: it stays False unless setValues copied a selected row.
    ''' </summary>
    Public find As Boolean = False
    Public findItem As String
    Public ItemDesc As String
    Public itemUnit As String
    Public discontinued As Boolean = False
    Private Sub frmInvSearch_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The "/" operator gives a Double that is rounded to Integer, e.g. a 1920-pixel screen and
        ' an 800-pixel form give Left = 560.
        Me.Left = (Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2
        Me.Top = (Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2

        Dim attribute As Integer = -1
        Dim index As Integer
        Dim regHKCU As RegistryKey

        Try
            lf = 0
            tableSchema()
            gridStyle1()
            ' Returns Nothing on first run when the key does not exist yet, leaving attribute at
            ' -1 and index at 0.
            regHKCU = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\SRCSave1", True) ' for writing
            If regHKCU IsNot Nothing Then
                txtFindItem.Text = regHKCU.GetValue("searchstr", "")
                ' saveIndexes stores these values as strings, so Convert.ToInt32 parses them back;
                ' a missing value falls back to 0.
                cmbPrimary.SelectedIndex = Convert.ToInt32(regHKCU.GetValue("target", 0))
                attribute = Convert.ToInt32(regHKCU.GetValue("attribute", 0))
                index = Convert.ToInt32(regHKCU.GetValue("index", 0))
                regHKCU.Close()
            End If
            If cmbPrimary.SelectedIndex < 0 And cmbPrimary.Items.Count >= 0 Then cmbPrimary.SelectedIndex = 0
            lf = 1
            ' Must run before the attribute index is restored, because cmbSecondary's items depend
            ' on the data source chosen for the primary target.
            setAttributeDetails()

            cmbSecondary.SelectedIndex = attribute
            ' An attribute of -1, meaning no saved value or no saved selection, falls back to the
            ' first entry.
            If cmbSecondary.Items.Count >= 0 And attribute < 0 Then cmbSecondary.SelectedIndex = 0
            captionText()
            ' Replaces the rows with those saved by saveAsXML in the last session; the caption is
            ' refreshed again afterwards to show the restored count.
            readSavedData()
            ' index is the position saved by saveIndexes; -1 means no row was selected then, so no
            ' current cell is set.
            If dgv1.Rows.Count > 0 And index >= 0 Then
               dgv1.CurrentCell = dgv1.Rows(index).Cells(0)
            End If
            captionText()
            txtFindItem.Focus()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Text), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Column names match the grid's DataPropertyName values, so the bound columns find their data
    ''' before any search has run.
    ''' </summary>
    Private Sub tableSchema()
        'items search
        m_dtRecords.Columns.Add("ItemNumber", GetType(String))
        m_dtRecords.Columns.Add("Description", GetType(String))
        m_dtRecords.Columns.Add("Description2", GetType(String))
        m_dtRecords.Columns.Add("Unit", GetType(String))
        m_dtRecords.Columns.Add("Discontinued", GetType(Boolean))
        getItemIndexTable()
    End Sub
    ''' <summary>
    ''' Display names map to IDs 0, 1 and 2; for example, choosing "Description" makes
    ''' cmbSecondary.SelectedValue 1.
    ''' </summary>
    Private Sub getItemIndexTable()
        dtItemsIndexSearch.Columns.Add("ItemIndex", GetType(String))
        dtItemsIndexSearch.Columns.Add("ItemIndexID", GetType(Int32))
        Dim row1 As DataRow = dtItemsIndexSearch.NewRow
        row1("ItemIndex") = "ItemNumber"
        row1("ItemIndexID") = 0
        dtItemsIndexSearch.Rows.Add(row1)

        Dim row2 As DataRow = dtItemsIndexSearch.NewRow
        row2("ItemIndex") = "Description"
        row2("ItemIndexID") = 1
        dtItemsIndexSearch.Rows.Add(row2)

        Dim row3 As DataRow = dtItemsIndexSearch.NewRow
        row3("ItemIndex") = "Description 2"
        row3("ItemIndexID") = 2
        dtItemsIndexSearch.Rows.Add(row3)
        dtItemsIndexSearch.AcceptChanges()
    End Sub
    Private Sub gridStyle1()
        With dgv1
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
            ' With auto-generation off, only the five columns built here are shown, matched by
            ' DataPropertyName, so extra columns in a table returned by the search do not appear.
            .AutoGenerateColumns = False
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .ReadOnly = True
            .RowHeadersDefaultCellStyle.ForeColor = Color.Black
            .RowHeadersDefaultCellStyle.BackColor = Color.WhiteSmoke
            .RowHeadersDefaultCellStyle.SelectionBackColor = Color.LightBlue
            .ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
            .ColumnHeadersDefaultCellStyle.BackColor = Color.WhiteSmoke
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            .ColumnHeadersHeight = 28
            .RowHeadersVisible = False

            ' The item number is drawn as a link; clicking it opens the details window in
            ' dgv_CellContentClick.
            Dim linkCol As New DataGridViewLinkColumn
            linkCol.HeaderText = "ItemNumber"
            linkCol.Name = "ItemNumber"
            linkCol.DataPropertyName = "ItemNumber"
            linkCol.ActiveLinkColor = Color.White
            linkCol.LinkBehavior = LinkBehavior.HoverUnderline
            linkCol.LinkColor = Color.Black
            linkCol.TrackVisitedState = True
            linkCol.VisitedLinkColor = Color.DarkRed
            .Columns.Add(linkCol)

            Dim Column As New DataGridViewTextBoxColumn
            Column.Name = "Description"
            Column.DataPropertyName = "Description"
            Column.HeaderText = "Description"
            .Columns.Add(Column)

            Dim Column1 As New DataGridViewTextBoxColumn
            Column1.Name = "Description2"
            Column1.DataPropertyName = "Description2"
            Column1.HeaderText = "Description2"
            .Columns.Add(Column1)

            Dim txtCol As New DataGridViewTextBoxColumn
            txtCol.Name = "Unit"
            txtCol.DataPropertyName = "Unit"
            txtCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            txtCol.Visible = True
            .Columns.Add(txtCol)

            Dim chk As New DataGridViewCheckBoxColumn
            chk.Name = "Discontinued"
            chk.DataPropertyName = "Discontinued"
            chk.HeaderText = "Discontinued"
            ' In Fill mode, widths share space by FillWeight, so 65 against the default of 100
            ' makes this checkbox column narrower than the others.
            chk.FillWeight = 65
            .Columns.Add(chk)
        End With
        dgv1.DataSource = m_dtRecords
    End Sub
    ''' <summary>
    ''' With getnext False, the returned table replaces m_dtRecords and the grid is rebound; with
    ''' getnext True, its rows are copied into the existing table by column name. The service
    ''' receives the attribute ID, the search string, the target index and the paging flag.
    ''' </summary>
    Private Sub loadDetails(ByVal searchString As String, ByVal getnext As Boolean)
        Dim dt As DataTable
        Dim Op As IOperations
        Try
            Cursor.Current = Cursors.WaitCursor
            dt = New DataTable
            Op = ChannelFactoryOp.CreateChannel
            dt = Op.ItemMultiColumnSearch(cmbSecondary.SelectedValue, searchString, cmbPrimary.SelectedIndex, getnext, My.Settings.UserID, m_UserS)
            ' The WCF channel is closed after a successful call; on an exception the Catch block
            ' aborts it instead.
            CType(Op, System.ServiceModel.Channels.IChannel).Close()
            If getnext Then
                For Each r As DataRow In dt.Rows
                    m_dtRecords.ImportRow(r)
                Next
                ' Marks the imported rows as unchanged.
                m_dtRecords.AcceptChanges()
            Else
                m_dtRecords.Clear()
                m_dtRecords = dt
                ' Rebinding is needed because m_dtRecords now refers to a different table object.
                dgv1.DataSource = m_dtRecords
            End If
            captionText()
            Cursor.Current = Cursors.Arrow
        Catch ex As Exception
            If Op IsNot Nothing Then CType(Op, System.ServiceModel.Channels.IChannel).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Text, "List"), ex, False)
        End Try
    End Sub
    Private Sub txtFindItem_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtFindItem.KeyDown
        ' Enter runs the same fresh search as the Go button.
        If e.KeyCode = Keys.Enter Then
            m_dtRecords.Clear()
            loadDetails(txtFindItem.Text, False)
            txtFindItem.Focus()
        End If
    End Sub
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        m_dtRecords.Clear()
        loadDetails(txtFindItem.Text, False)
        txtFindItem.Focus()
    End Sub
    Private Sub captionText()
        ' The status shows the current row count of m_dtRecords, e.g. 0 after Clear.
        lblStatus.Text = Strings1.RecordsFound(m_dtRecords.Rows.Count)
    End Sub
    ''' <summary>
    ''' Fetches the next page. The ItemNumber of the last row becomes the search string, and both
    ''' combos are reset to index 0 so the search runs on item number. Setting cmbPrimary rebinds
    ''' cmbSecondary to the item-field list, so index 0 there is ItemNumber (ID 0). For example, a
    ''' last row of "A100" calls loadDetails("A100", True). An empty table makes no call.
    ''' </summary>
    Private Sub cmdInvSearch1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdInvSearch1.Click
        Try
            Dim invoiceNo As String = ""
            If m_dtRecords.Rows.Count > 0 Then
                cmbPrimary.SelectedIndex = 0
                cmbSecondary.SelectedIndex = 0
                Dim index As Integer = m_dtRecords.Rows.Count - 1
                invoiceNo = m_dtRecords.Rows(index).Item("ItemNumber")
            Else
                Exit Sub
            End If
            loadDetails(invoiceNo, True)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Text, "List"), ex, False)
        End Try
    End Sub
    Private Sub cmdClear_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear.Click
        ' Clears only the rows and the search text; closing afterwards saves an empty table to the
        ' XML file.
        m_dtRecords.Clear()
        txtFindItem.Clear()
        captionText()
    End Sub
    Private Sub cmbPrimary_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPrimary.SelectedIndexChanged
        If lf = 0 Then Exit Sub
        setAttributeDetails()
    End Sub
    ''' <summary>
    ''' Clearing DataSource first lets ValueMember and DisplayMember be switched to the new table's
    ''' column names before the new source is attached. A target index outside 0–3 leaves the combo
    ''' empty.
    ''' </summary>
    Private Sub setAttributeDetails()
        cmbSecondary.DataSource = Nothing
        If cmbPrimary.SelectedIndex = 0 Then
            cmbSecondary.ValueMember = "ItemIndexID"
            cmbSecondary.DisplayMember = "ItemIndex"
            cmbSecondary.DataSource = dtItemsIndexSearch
        ElseIf cmbPrimary.SelectedIndex = 1 Then
            cmbSecondary.ValueMember = "CategoryID"
            cmbSecondary.DisplayMember = "Display"
            cmbSecondary.DataSource = AttributeCache.ItemCategoryAsIndentedTreeStructure().DefaultView
        ElseIf cmbPrimary.SelectedIndex = 2 Then
            cmbSecondary.ValueMember = "MaterialID"
            cmbSecondary.DisplayMember = "Material"
            cmbSecondary.DataSource = ItemMaterial()
        ElseIf cmbPrimary.SelectedIndex = 3 Then
            cmbSecondary.ValueMember = "LevelsID"
            cmbSecondary.DisplayMember = "Levels"
            cmbSecondary.DataSource = InventoryBOMCodes()
        End If
    End Sub
    Private Sub cmbTarget_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If lf = 0 Then Exit Sub
        setAttributeDetails()
    End Sub
    Private Sub CopyToExcelToolStripMenuItem_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyToExcelToolStripMenuItem.Click
        Dim objP As New ExcelPrintData
        ' Exports whichever table the grid is currently bound to, including rows appended by
        ' paging.
        objP.CopyToExcel(dgv1.DataSource, "")
    End Sub
    Private Sub CopyToClipboardToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyToClipboardToolStripMenuItem.Click
        Dim c As New CopyToClipBoard
        ' Passing True keeps the copied data on the clipboard after the application exits.
        Clipboard.SetDataObject(c.Copy(dgv1.DataSource), True)
    End Sub
    Private Sub dgv1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dgv1.Click
        setValues()
    End Sub
    Private Sub dgv1_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dgv1.DoubleClick
        ' Setting DialogResult closes a modal dialog, so a double-click both picks the row and
        ' confirms it.
        setValues()
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' OK needs a selected row; otherwise the dialog stays open.
        If dgv1.SelectedRows.Count = 0 Then
            MessageBox.Show("No record selected", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        setValues()
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' The caller sees Abort rather than Cancel when the user backs out.
        Me.DialogResult = Windows.Forms.DialogResult.Abort
    End Sub
    ''' <summary>
    ''' find is set before the cell values are read. An empty Description or Unit cell gives an
    ''' empty string; a cell that cannot convert leaves find True, keeps the earlier fields, and
    ''' logs the error.
    ''' </summary>
    Private Sub setValues()
        Try
            Dim index As Integer
            If dgv1.SelectedRows.Count = 0 Then Exit Sub
            ' Only the first selected row is used; with FullRowSelect, a selected cell always
            ' means a selected row.
            index = dgv1.SelectedRows(0).Index
            If index < 0 Then Exit Sub   'error check
            find = True
            findItem = dgv1.SelectedRows(0).Cells("ItemNumber").Value
            ItemDesc = Convert.ToString(dgv1.SelectedRows(0).Cells("Description").Value)
            itemUnit = Convert.ToString(dgv1.SelectedRows(0).Cells("Unit").Value)
            discontinued = dgv1.SelectedRows(0).Cells("Discontinued").Value
        Catch ex1 As Exception
            Dim msg1 As String
            msg1 = Me.Text + " , Error  - unable to return search values"
            ErrorLog.WriteMsg(msg1, ex1, False)
        End Try
    End Sub
    Private Sub dgv_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv1.CellContentClick
        ' The ItemNumber match ignores case under Option Compare Text. The item number comes from
        ' the first selected row, not from e.RowIndex.
        If dgv1.Columns(e.ColumnIndex).Name = "ItemNumber" Then
            Dim nv As New System.Windows.Navigation.NavigationWindow
            Dim itemNo As String
            itemNo = dgv1.SelectedRows(0).Cells("ItemNumber").Value
            ' A WPF navigation window hosts the details page, centred on screen at 928 by 628.
            nv.Content = New ItemDetailsPage(itemNo)
            nv.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
            nv.Height = 628
            nv.Width = 928
            nv.Show()
        End If
    End Sub
    Private Sub frmInvSearch1_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Writes the settings and the result rows back so that the next load can restore them.
        saveIndexes()
        saveAsXML()
    End Sub
    Private Sub saveIndexes()
        Dim index As Integer
        Dim regHKCU As RegistryKey
        Try
            index = -1            'selected row
            If dgv1.SelectedRows.Count > 0 Then
                ' Saves the selected row's position in m_dtRecords, or -1 when no row is selected.
                index = m_dtRecords.Rows.IndexOf(CType(dgv1.SelectedRows(0).DataBoundItem, DataRowView).Row)
            End If
            regHKCU = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\SRCSave1", True) ' for writing

            If regHKCU IsNot Nothing Then
                regHKCU.SetValue("searchstr", txtFindItem.Text)
                ' Indexes are written as strings; the load code converts them with
                ' Convert.ToInt32.
                regHKCU.SetValue("target", cmbPrimary.SelectedIndex.ToString)
                regHKCU.SetValue("attribute", cmbSecondary.SelectedIndex.ToString)
                regHKCU.SetValue("index", index.ToString)
                regHKCU.Close()
            Else
                ' Create the new registry key
                Dim HKCU As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim regKey As RegistryKey = HKCU.CreateSubKey("Beltevex")
                Dim regHkcu2 As RegistryKey = regKey.CreateSubKey("SRCSave1")
                regHkcu2.SetValue("searchstr", txtFindItem.Text)
                regHkcu2.SetValue("target", cmbPrimary.SelectedIndex.ToString)
                regHkcu2.SetValue("attribute", cmbSecondary.SelectedIndex.ToString)
                regHkcu2.SetValue("index", index.ToString)
                regHkcu2.Close()
                regKey.Close()
                HKCU.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub saveAsXML()
        Try
            ' WriteSchema stores the column types with the rows, so ReadXml can restore them, e.g.
            ' Discontinued as Boolean.
            m_dtRecords.WriteXml(FilePaths.LocalUserProgramData + "\search_lines.xml", System.Data.XmlWriteMode.WriteSchema)
        Catch ex1 As Exception
            Dim msg1 As String
            msg1 = Me.Text + " , Error  - unable to save data  "
            ErrorLog.WriteMsg(msg1, ex1, False)
        End Try
    End Sub
    Private Sub readSavedData()
        ' With no saved file, the grid keeps the empty table built by tableSchema.
        If New IO.FileInfo(FilePaths.LocalUserProgramData + "\search_lines.xml").Exists Then
            Try
                m_dtRecords.Clear()
                Dim settings As New Xml.XmlReaderSettings
                ' DTDs are refused and no resolver is set, so the reader neither processes a DTD
                ' nor fetches external resources while loading the file.
                settings.DtdProcessing = Xml.DtdProcessing.Prohibit
                settings.XmlResolver = Nothing
                Using reader As Xml.XmlReader = Xml.XmlReader.Create(FilePaths.LocalUserProgramData + "\search_lines.xml", settings)
                    ' Reads the inline schema and rows into the existing table object after Clear
                    ' has emptied it.
                    m_dtRecords.ReadXml(reader)
                End Using
                ' Rebinds the grid to this table object.
                dgv1.DataSource = m_dtRecords
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToReadSavedIndexFile(Me.Text), ex, False)
            End Try
        End If
    End Sub
End Class
