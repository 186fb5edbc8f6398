Option Compare Text

#Region " IMPORTS "
Imports System.Drawing
Imports System.ServiceModel.Channels
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms
Imports gartara
Imports pelrirex

#End Region
''' <summary>
''' rpt_page_nodates.xaml
''' </summary>
''' <remarks>
''' FileName: rpt_page_nodates.xaml.vb
''' Description: Report Page
''' Reason: General Ledger reports 
''' </remarks>
Partial Public Class RptNoDatesPage
    Inherits Page

#Region "Variables"

    ''' <summary>
    ''' string for the WHERE clause
    ''' </summary>
    ''' <remarks></remarks>
    Private m_key1 As String = ""

    ''' <summary>
    ''' id for the record filter
    ''' </summary>
    ''' <remarks></remarks>
    Private m_filterID As Integer

    ''' <summary>
    ''' enumeration code for the report
    ''' </summary>
    ''' <remarks></remarks>
    Private m_rpt As ReportEnums.RptNoDates

#End Region

    ''' <summary>
    ''' The constructor only records the report choice and its two keys; nothing is fetched here.
    ''' Page_Loaded later reads these fields through setHeader and loadList, so they must be set
    ''' before the page is shown. m_key1 plays a different role in each report: an item number for
    ''' the reserved and pick lists, "SL" or "PL" for the ledger-based reports, and plain heading
    ''' text for the stock filter and currency lists. m_filterID is passed to the server calls for
    ''' stock filters, invoice payments, the currency log and both account lists.
    ''' </summary>
    Sub New(ByVal rpt As ReportEnums.RptNoDates, ByVal key1 As String, ByVal filterID As Integer)
        InitializeComponent()
        m_rpt = rpt
        m_key1 = key1
        m_filterID = filterID
    End Sub

#Region "Form Methods"

    ''' <summary>
    ''' setHeader runs on every Loaded event, but the grid is restyled and reloaded only while
    ''' KeepAlive is False. The click handlers set KeepAlive to True just before navigating away.
    ''' When the user comes back to this same page instance, the rows and the column layout already
    ''' in the grid stay as they are and the server is not called again. btnRefresh_Click clears the
    ''' flag, so later loads fetch again.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        setHeader()

        If KeepAlive = False Then
            gridStyle()
            loadList()
        End If

    End Sub
    Private Sub statBarSettings()


    End Sub
    ''' <summary>
    ''' Exit shuts down the whole WPF application, not only this page.
    ''' </summary>
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        System.Windows.Application.Current.Shutdown()
    End Sub
    Private Sub mnuAdminHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' A new About form is created on each click and shown non-modal, so repeated clicks open
        ' separate windows.
        Dim aboutForm As New frmAbout
        aboutForm.Show()
    End Sub
    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    ''' <summary>
    ''' The help menu item and the toolbar help button both end up here. The manual window opens
    ''' non-modal and centred on screen, and this page's WindowTitle is passed along with the manual
    ''' index.
    ''' </summary>
    Private Sub getHelpFile()
        Dim frmHelp As New ManualWindow(UserManual.SalesIndex, Me.WindowTitle)
        frmHelp.WindowStartupLocation = WindowStartupLocation.CenterScreen
        frmHelp.Show()

    End Sub
    ''' <summary>
    ''' When the navigation journal has a previous entry, OK goes back to it. When this page was the
    ''' first one shown in its frame, there is nothing to go back to, so a new DashboardPage is
    ''' opened instead.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.NavigationService.CanGoBack Then
            NavigationService.GoBack()

        Else
            Dim frmTask As New DashboardPage
            NavigationService.GetNavigationService(Me).Navigate(frmTask)
        End If
    End Sub
    Private Sub btnCopyToClipBoard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' The cast returns the grid's bound table itself, not a copy. The Hidden mappings set in
        ' this loop therefore stay on the table the grid shows, and later copy, export and print
        ' calls see them too. Each grid column the user cannot see is matched by name to a table
        ' column and given MappingType.Hidden, so the table handed to TableToString carries the
        ' grid's visibility. The Contains check skips grid columns that have no table column of
        ' the same name.
        Dim dt As New DataTable
        dt = CType(Me.dgv1.DataSource, DataTable)
        For i As Integer = 0 To Me.dgv1.Columns.Count - 1
            If Me.dgv1.Columns(i).Visible = False Then
                If dt.Columns.Contains(Me.dgv1.Columns(i).Name) Then
                    dt.Columns(Me.dgv1.Columns(i).Name).ColumnMapping = MappingType.Hidden
                End If
            End If
        Next
        System.Windows.Forms.Clipboard.SetDataObject(TableToString(dt, True), True)

    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Columns are hidden the same way as for the clipboard copy. The table is then passed to
        ' ExcelPrintData.CopyToExcel together with an empty second argument.
        Dim xlsStream As New ExcelPrintData

        Dim dt As New DataTable
        dt = CType(Me.dgv1.DataSource, DataTable)
        For i As Integer = 0 To Me.dgv1.Columns.Count - 1
            If Me.dgv1.Columns(i).Visible = False Then
                If dt.Columns.Contains(Me.dgv1.Columns(i).Name) Then
                    dt.Columns(Me.dgv1.Columns(i).Name).ColumnMapping = MappingType.Hidden
                End If
            End If
        Next

        xlsStream.CopyToExcel(dt, "")

    End Sub
    Private Sub btnPrintDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' blnPrintPreview stays False. print.SourceTable is given the bound table directly, so the
        ' hiding loop marks columns on the same table the grid displays, just as the clipboard and
        ' Excel paths do.
        Dim blnPrintPreview As Boolean = False

        Dim print As New PrintGrids
        print.SourceTable = CType(Me.dgv1.DataSource, DataTable)
        '---hide columns from the print
        For i As Integer = 0 To Me.dgv1.Columns.Count - 1
            If Me.dgv1.Columns(i).Visible = False Then
                If print.SourceTable.Columns.Contains(Me.dgv1.Columns(i).Name) Then
                    print.SourceTable.Columns(Me.dgv1.Columns(i).Name).ColumnMapping = MappingType.Hidden
                End If
            End If
        Next


        ' Only the chart of accounts passes the extra trailing True argument to PrintDatatable;
        ' every other report uses the shorter call. The page Title and the two header text boxes
        ' are passed as the leading text arguments.
        If m_rpt = ReportEnums.RptNoDates.ChartOfAccounts Then
            print.PrintDatatable(Me.Title, Me.txtDocuments.Text, Me.txtStock.Text, "", False, blnPrintPreview, True)
        Else
            print.PrintDatatable(Me.Title, Me.txtDocuments.Text, Me.txtStock.Text, "", False, blnPrintPreview)
        End If

    End Sub

    ''' <summary>
    ''' gridStyle runs from Page_Loaded on a fresh load; refresh does not call it. Turning off
    ''' AllowUserToAddRows matters beyond looks: loadList and the loaders use dgv1.Rows.Count as the
    ''' record total, and that count would otherwise include the blank new row. FullRowSelect makes
    ''' a click select the whole row, and dgv_CellContentClick relies on that when it reads
    ''' SelectedRows(0). AutoGenerateColumns lets each loader bind a table and then swap single
    ''' columns; the two account list loaders turn it off. In Fill mode, each column's FillWeight
    ''' sets its share of the width.
    ''' </summary>
    Private Sub gridStyle()

        With dgv1
            .Columns.Clear()
            .EditMode = DataGridViewEditMode.EditOnEnter
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .AllowUserToAddRows = False
            .ScrollBars = ScrollBars.Both
            .AllowUserToDeleteRows = False
            .RowsDefaultCellStyle.BackColor = Color.White
            .AlternatingRowsDefaultCellStyle.BackColor = Color.AliceBlue
            .AlternatingRowsDefaultCellStyle.ForeColor = Color.Black
            .BackgroundColor = System.Drawing.SystemColors.Window
            .BorderStyle = BorderStyle.None
            .ForeColor = Color.Black
            .DefaultCellStyle.SelectionForeColor = Color.Black
            .DefaultCellStyle.SelectionBackColor = Color.LightBlue
            .VirtualMode = False
            .AutoGenerateColumns = True
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .ReadOnly = True
            .RowHeadersDefaultCellStyle.ForeColor = Color.Black
            .RowHeadersDefaultCellStyle.BackColor = Color.Silver
            .RowHeadersDefaultCellStyle.SelectionBackColor = Color.LightBlue
            .ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
            .ColumnHeadersDefaultCellStyle.BackColor = Color.Silver
        End With

    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Clearing KeepAlive also makes the next Loaded event reload. After a refresh, returning
        ' from a detail page fetches fresh data unless a click handler has set the flag again. The
        ' header is set before the list because several loaders overwrite the txtDocuments or
        ' txtStock text that setHeader has just written.
        KeepAlive = False
        setHeader()
        loadList()
    End Sub

    ''' <summary>
    ''' Each report sets the window and page titles, the heading in txtDocuments, and whether the
    ''' New Record button and its toolbar border are shown. For the two ledger account reports,
    ''' ToolBarBorder1 is left as the markup sets it. loadList runs after this, and the invoice
    ''' payments, image file names and both account list loaders then replace txtDocuments with
    ''' server data. Comparisons against "SL" and "PL" follow Option Compare Text, so letter case
    ''' does not matter.
    ''' </summary>
    Private Sub setHeader()

        If m_rpt = ReportEnums.RptNoDates.LocationsList Then
            Me.btnNewRecord.Visibility = Windows.Visibility.Visible
            Me.ToolBarBorder1.Visibility = Windows.Visibility.Visible
            Me.WindowTitle = "Company Tax Settings"
            Me.Title = "Company Tax Settings"
            Me.txtDocuments.Text = "Tax Locations"

        ElseIf m_rpt = ReportEnums.RptNoDates.UsersList Then
            Me.btnNewRecord.Visibility = Windows.Visibility.Visible
            Me.ToolBarBorder1.Visibility = Windows.Visibility.Visible
            Me.WindowTitle = "Company User Settings"
            Me.Title = "Company User Settings"
            Me.txtDocuments.Text = "User Management"

        ElseIf m_rpt = ReportEnums.RptNoDates.CompanyAssetsList Then
            Me.btnNewRecord.Visibility = Windows.Visibility.Visible
            Me.ToolBarBorder1.Visibility = Windows.Visibility.Visible
            Me.WindowTitle = "Company Assets"
            Me.Title = "Company Assets"
            Me.txtDocuments.Text = "Asset List"

        ElseIf m_rpt = ReportEnums.RptNoDates.OrphanProdOrders Then
            Me.btnNewRecord.Visibility = Visibility.Collapsed
            Me.ToolBarBorder1.Visibility = Visibility.Collapsed
            Me.WindowTitle = "Master Schedule Reports"
            Me.Title = "Master Schedule Reports"
            Me.txtDocuments.Text = "Orphan Bills of Material"

        ElseIf m_rpt = ReportEnums.RptNoDates.RawMaterialDemand Then
            Me.btnNewRecord.Visibility = Visibility.Collapsed
            Me.ToolBarBorder1.Visibility = Visibility.Collapsed
            Me.WindowTitle = "Master Schedule Reports"
            Me.Title = "Master Schedule Reports"
            Me.txtDocuments.Text = "Raw Material Demand"

        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentBackOrdersReserved Then
            Me.btnNewRecord.Visibility = Windows.Visibility.Visible
            Me.ToolBarBorder1.Visibility = Windows.Visibility.Visible
            ' For the reserved list, the New Record button is given a new purpose. Its image
            ' template comes from the application resource imgUserPickNow, its caption and tooltip
            ' describe removing reserved stock, and btnNewRecord_Click runs the unreserve call for
            ' this report.
            Me.btnImage.Template = CType(System.Windows.Application.Current.FindResource("imgUserPickNow"), ControlTemplate)
            Me.btnTextBlock.Text = "Remove Reserved"
            Me.btnNewRecord.ToolTip = "Remove all reserved stock"
            Me.WindowTitle = "Production Reports - Reserved Lines"
            Me.Title = "Production Reports - Reserved Lines"
            Me.txtDocuments.Text = "ItemNo:"

            Dim dtH As New DataTable
            ' ItemHeader looks up m_key1 as an item. With no row found, the raw key is shown on a
            ' yellow background with the not-found tooltip, so the report still opens for an
            ' unknown item. With a row found, the first row's number and description replace the
            ' "ItemNo:" placeholder, separated by two spaces.
            dtH = ItemHeader(m_key1, True)
            If dtH.Rows.Count = 0 Then
                Me.txtDocuments.Text = "ItemNo: " & Me.m_key1
                Me.txtDocuments.Background = System.Windows.Media.Brushes.Yellow
                Me.txtDocuments.ToolTip = RecordNotFound
            Else
                Me.txtDocuments.ToolTip = RecordFound
                Me.txtDocuments.Background = System.Windows.Media.Brushes.White
                Me.txtDocuments.Text = dtH.Rows(0)("ItemNumber") + "  " + dtH.Rows(0)("ItemDesc")
            End If

        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentOrdersPickList Then

            ' The pick list mirrors the reserved list: the same image resource, a remove caption,
            ' and the same item lookup, which falls back to the raw key in yellow when the item is
            ' not found.
            Me.btnNewRecord.Visibility = Windows.Visibility.Visible
            Me.ToolBarBorder1.Visibility = Windows.Visibility.Visible
            Me.btnImage.Template = CType(System.Windows.Application.Current.FindResource("imgUserPickNow"), ControlTemplate)
            Me.btnTextBlock.Text = "Remove Pick Records"
            Me.btnNewRecord.ToolTip = "Remove all pick records"
            Me.WindowTitle = "Production Reports - Pick Lines"
            Me.Title = "Production Reports  - Pick Lines"
            Me.txtDocuments.Text = "ItemNo:"

            Dim dtH As New DataTable
            dtH = ItemHeader(m_key1, True)
            If dtH.Rows.Count = 0 Then
                Me.txtDocuments.Text = "ItemNo: " & Me.m_key1
                Me.txtDocuments.Background = System.Windows.Media.Brushes.Yellow
                Me.txtDocuments.ToolTip = RecordNotFound
            Else
                Me.txtDocuments.ToolTip = RecordFound
                Me.txtDocuments.Background = System.Windows.Media.Brushes.White
                Me.txtDocuments.Text = dtH.Rows(0)("ItemNumber") + "  " + dtH.Rows(0)("ItemDesc")
            End If

        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentStockBordMatList Then

            ' The six stock filter reports differ here only in wording. m_key1 supplies the text
            ' after the label, while the rows themselves are chosen by m_filterID in
            ' getInventoryItemFilterListDB.
            Me.btnNewRecord.Visibility = Visibility.Collapsed
            Me.ToolBarBorder1.Visibility = Visibility.Collapsed
            Me.WindowTitle = "Inventory Reports"
            Me.Title = "Inventory Reports"
            Me.txtDocuments.Text = "Item List for Material: " & Me.m_key1

        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentStockBordBillList Then

            Me.btnNewRecord.Visibility = Visibility.Collapsed
            Me.ToolBarBorder1.Visibility = Visibility.Collapsed
            Me.WindowTitle = "Inventory Reports"
            Me.Title = "Inventory Reports"
            Me.txtDocuments.Text = "Item list fo Bill of Material: " & Me.m_key1

        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentStockBordBrandsList Then

            Me.btnNewRecord.Visibility = Visibility.Collapsed
            Me.ToolBarBorder1.Visibility = Visibility.Collapsed
            Me.WindowTitle = "Inventory Reports"
            Me.Title = "Inventory Reports"
            Me.txtDocuments.Text = "Item List for Brand: " & Me.m_key1

        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentStockBordSizesList Then

            Me.btnNewRecord.Visibility = Visibility.Collapsed
            Me.ToolBarBorder1.Visibility = Visibility.Collapsed
            Me.WindowTitle = "Inventory Reports"
            Me.Title = "Inventory Reports"
            Me.txtDocuments.Text = "Item List for Size: " & Me.m_key1

        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentStockBordTexturesList Then

            Me.btnNewRecord.Visibility = Visibility.Collapsed
            Me.ToolBarBorder1.Visibility = Visibility.Collapsed
            Me.WindowTitle = "Inventory Reports"
            Me.Title = "Inventory Reports"
            Me.txtDocuments.Text = "Item List for Colour: " & Me.m_key1

        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentStockBordUnitMList Then

            Me.btnNewRecord.Visibility = Visibility.Collapsed
            Me.ToolBarBorder1.Visibility = Visibility.Collapsed
            Me.WindowTitle = "Inventory Reports"
            Me.Title = "Inventory Reports"
            Me.txtDocuments.Text = "Item List for Unit of Measure: " & Me.m_key1

        ElseIf m_rpt = ReportEnums.RptNoDates.ChartOfAccounts Then

            Me.btnNewRecord.Visibility = Visibility.Visible
            Me.ToolBarBorder1.Visibility = Visibility.Visible
            Me.WindowTitle = "General Ledger"
            Me.Title = "General Ledger"
            Me.txtDocuments.Text = "Chart of Accounts"

        ElseIf m_rpt = ReportEnums.RptNoDates.RptPurInvoicePayments Then
            ' Only the titles change here, and any key other than "SL" or "PL" leaves Title and
            ' WindowTitle unchanged. txtDocuments and txtStock are filled afterwards by
            ' getInvoicePaymentsDB from the invoice header row.
            Me.btnNewRecord.Visibility = Visibility.Collapsed
            Me.ToolBarBorder1.Visibility = Visibility.Collapsed

            If m_key1 = "SL" Then
                Me.Title = "Customer Invoice Payments "
                Me.WindowTitle = Me.Title

            ElseIf m_key1 = "PL" Then
                Me.Title = "Supplier Invoice Payments"
                Me.WindowTitle = Me.Title
            End If

        ElseIf m_rpt = ReportEnums.RptNoDates.ProductImageFileLinks Then

            Me.btnNewRecord.Visibility = Visibility.Collapsed
            Me.ToolBarBorder1.Visibility = Visibility.Collapsed
            Me.WindowTitle = "Item Image File Names"
            Me.Title = "Item Image File Names"

        ElseIf m_rpt = ReportEnums.RptNoDates.CurrencyForeignList Then

            ' The currency list shows m_key1 as its heading and blanks txtStock.
            ' getCurrencyUpdatesDB writes neither box, so these values remain.
            Me.WindowTitle = "Currency Updates"
            Me.Title = "Currency Updates"
            Me.txtDocuments.Text = m_key1
            Me.txtStock.Text = ""
            Me.btnNewRecord.Visibility = Visibility.Collapsed
            Me.ToolBarBorder1.Visibility = Visibility.Collapsed

        ElseIf m_rpt = ReportEnums.RptNoDates.ForeignTaxLocAccts Then

            ' If the key is neither "SL" nor "PL", strTitle stays empty and the title reads just
            ' "Foreign Currency - ". The heading text is filled later by
            ' getForeignCurrencyAccountsDB from the currency header row.
            Me.btnNewRecord.Visibility = Visibility.Collapsed
            Dim strTitle As String = ""
            If m_key1 = "SL" Then
                strTitle = "Sales Ledger"
            ElseIf m_key1 = "PL" Then
                strTitle = "Purchase Ledger"
            End If
            Me.WindowTitle = "Foreign Currency - " & strTitle
            Me.Title = "Foreign Currency - " & strTitle

        ElseIf m_rpt = ReportEnums.RptNoDates.TaxLocAccts Then

            ' The ledger choice works as in the foreign currency report.
            ' getTaxLocationAccountListDB later fills txtDocuments with the tax code name and
            ' code.
            Me.btnNewRecord.Visibility = Visibility.Collapsed
            Dim strTitle As String = ""
            If m_key1 = "SL" Then
                strTitle = "Sales Ledger"
            ElseIf m_key1 = "PL" Then
                strTitle = "Purchase Ledger"
            End If
            Me.WindowTitle = "Tax Location - " & strTitle
            Me.Title = "Tax Location - " & strTitle

        End If


    End Sub
    Private Sub loadList()

        ' Unbinding and clearing the columns first makes every load start from an empty grid, so
        ' link columns swapped in by an earlier load are not kept next to newly generated ones.
        ' Each report value maps to exactly one loader. The six stock filter reports share
        ' getInventoryItemFilterListDB because that loader passes m_rpt itself to the server. A
        ' report value not listed here leaves the grid empty, and the count below then reads zero.
        dgv1.DataSource = Nothing
        dgv1.Columns.Clear()

        If m_rpt = ReportEnums.RptNoDates.LocationsList Then
            getTaxLocationsDB()

        ElseIf m_rpt = ReportEnums.RptNoDates.UsersList Then
            getUserIndexDB()

        ElseIf m_rpt = ReportEnums.RptNoDates.CompanyAssetsList Then
            getCompanyAssetsIndexDB()

        ElseIf m_rpt = ReportEnums.RptNoDates.OrphanProdOrders Then
            getOrphanAssemblyChildOrdersDB()

        ElseIf m_rpt = ReportEnums.RptNoDates.RawMaterialDemand Then
            getRawMaterialRequirementsDB()

        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentBackOrdersReserved Then
            getCurrentBackOrdersReservedListDB()

        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentOrdersPickList Then
            getCurrentPickListByItemDB()


        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentStockBordMatList Then

            getInventoryItemFilterListDB()
        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentStockBordBillList Then

            getInventoryItemFilterListDB()
        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentStockBordBrandsList Then

            getInventoryItemFilterListDB()
        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentStockBordSizesList Then

            getInventoryItemFilterListDB()
        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentStockBordTexturesList Then

            getInventoryItemFilterListDB()
        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentStockBordUnitMList Then

            getInventoryItemFilterListDB()

        ElseIf m_rpt = ReportEnums.RptNoDates.ChartOfAccounts Then

            getGeneralLedgerChartofAccountsDB()

        ElseIf m_rpt = ReportEnums.RptNoDates.RptPurInvoicePayments Then

            getInvoicePaymentsDB()


        ElseIf m_rpt = ReportEnums.RptNoDates.ProductImageFileLinks Then

            getItemImageFilNamesDB()

        ElseIf m_rpt = ReportEnums.RptNoDates.CurrencyForeignList Then

            getCurrencyUpdatesDB()

        ElseIf m_rpt = ReportEnums.RptNoDates.ForeignTaxLocAccts Then

            getForeignCurrencyAccountsDB()

        ElseIf m_rpt = ReportEnums.RptNoDates.TaxLocAccts Then

            getTaxLocationAccountListDB()


        End If

        '--- format the grid
        If m_rpt = ReportEnums.RptNoDates.CurrencyForeignList Then
            ' The currency update log gets centred headers and centred cells in every column, and
            ' no number formats.
            For i As Integer = 0 To dgv1.Columns.Count - 1
                dgv1.Columns(i).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                dgv1.Columns(i).HeaderText = setMiddleSpace(dgv1.Columns(i).HeaderText)
                dgv1.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            Next
        Else
            ' setMiddleSpace rewrites every header text. Integer columns are centred with "N0", so
            ' 1234 shows as 1,234 in a culture that groups with commas. Decimal columns are
            ' right-aligned with "N2", so 1234.5 shows as 1,234.50. Date columns use the short
            ' date pattern "d". String columns, including the preformatted Balance columns, keep
            ' whatever alignment their loader set. The type names are compared with Option Compare
            ' Text in effect.
            For i As Integer = 0 To dgv1.Columns.Count - 1
                dgv1.Columns(i).HeaderText = setMiddleSpace(dgv1.Columns(i).HeaderText)
                If dgv1.Columns(i).ValueType.ToString = "System.Int32" Then
                    dgv1.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dgv1.Columns(i).DefaultCellStyle.Format = "N0"
                ElseIf dgv1.Columns(i).ValueType.ToString = "System.Decimal" Then
                    dgv1.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    dgv1.Columns(i).DefaultCellStyle.Format = "N2"
                ElseIf dgv1.Columns(i).ValueType.ToString = "System.DateTime" Then
                    dgv1.Columns(i).DefaultCellStyle.Format = "d"
                End If
            Next
        End If

        ' This count overwrites any caption a loader has set. Because AllowUserToAddRows is off,
        ' Rows.Count equals the number of bound rows, so 12 rows give RecordsFound(12).
        Me.lblCaptionText.Text = RecordsFound(dgv1.Rows.Count)

    End Sub
    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub
    Private Sub btnNewRecord_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' The tax location, user and chart of accounts editors are opened only after
        ' CompanySettingsUpdate passes; the asset editor opens without that check. Each editor
        ' receives 0 as its key argument. For the reserved and pick list reports, the button
        ' instead removes records on the server after an OK/Cancel prompt.
        If m_rpt = ReportEnums.RptNoDates.LocationsList Then
            If UserPermissions.CompanySettingsUpdate() = False Then Exit Sub
            Dim p As New TaxLocationPage2(0)
            NavigationService.GetNavigationService(Me).Navigate(p)

        ElseIf m_rpt = ReportEnums.RptNoDates.UsersList Then
            If UserPermissions.CompanySettingsUpdate() = False Then Exit Sub
            Dim p As New UserSetupPage(0)
            NavigationService.GetNavigationService(Me).Navigate(p)
            e.Handled = True

        ElseIf m_rpt = ReportEnums.RptNoDates.CompanyAssetsList Then
            Dim p As New AssetEditPage(0)
            NavigationService.GetNavigationService(Me).Navigate(p)
            e.Handled = True

        ElseIf m_rpt = ReportEnums.RptNoDates.ChartOfAccounts Then

            If UserPermissions.CompanySettingsUpdate() = False Then Exit Sub
            Dim p As New AccountGlPage(0, 0, False)
            NavigationService.GetNavigationService(Me).Navigate(p)
            e.Handled = True

        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentBackOrdersReserved Then
            ' The prompt result is compared with MsgBoxResult.Ok, so Cancel or closing the box
            ' does nothing. The channel is closed right after the call, before its result is
            ' checked. On any exception the channel is aborted instead, and the cursor is restored
            ' on both paths.
            Dim strOk As String = MsgBox("Remove Reserved Stock at all Locations? ", MsgBoxStyle.OkCancel, Me.Title)
            If strOk = MsgBoxResult.Ok Then
                Dim ic As IOperations = Nothing
                Try
                    Cursor = System.Windows.Input.Cursors.Wait
                    ic = ChannelFactoryOp.CreateChannel
                    Dim i = ic.ReservationUnReserveItem(m_key1, My.Settings.UserID, m_UserS)
                    '--- return: 0=failed, -1=duplicate attempted update, 1=record updated
                    CType(ic, IChannel).Close()
                    Cursor = System.Windows.Input.Cursors.Arrow
                    ' Only a result of 0 is treated as failure. For any other value, including -1,
                    ' the Reserved cell of every grid row is set to 0 locally instead of reloading
                    ' from the server. This requires the bound table for this report to contain a
                    ' Reserved column.
                    If i = 0 Then
                        lblCaptionText.Text = StringsE.TrnFailedAtServer()
                        Exit Sub
                    End If
                    For i1 As Integer = 0 To dgv1.Rows.Count - 1
                        dgv1.Rows(i1).Cells("Reserved").Value = 0
                    Next
                    lblCaptionText.Text = RecordUpdated()
                Catch ex As Exception
                    If ic IsNot Nothing Then CType(ic, IChannel).Abort()
                    Cursor = System.Windows.Input.Cursors.Arrow
                    Dim strMsg As String = Title & "  Error - unable to removed reserved stock "
                    WriteMsg(strMsg, ex, False)
                End Try

            End If
        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentOrdersPickList Then
            Dim strOk As String = MsgBox("Remove pick lines? ", MsgBoxStyle.OkCancel, Me.Title)

            If strOk = MsgBoxResult.Ok Then
                Dim ic As IOperations = Nothing
                Try
                    Cursor = System.Windows.Input.Cursors.Wait
                    ic = ChannelFactoryOp.CreateChannel
                    ' m_key1 goes as the second argument of ItemRemovePickLines. Unlike the
                    ' reserved path, the grid rows are not changed after a successful call; only
                    ' the caption reports the update.
                    Dim i = ic.ItemRemovePickLines("", m_key1, My.Settings.UserID, m_UserS)
                    '--- return: 0=failed, -1=duplicate attempted update, 1=record updated
                    CType(ic, IChannel).Close()
                    Cursor = System.Windows.Input.Cursors.Arrow
                    If i = 0 Then
                        lblCaptionText.Text = StringsE.TrnFailedAtServer()
                        Exit Sub
                    End If
                    lblCaptionText.Text = RecordUpdated()
                Catch ex As Exception
                    If ic IsNot Nothing Then CType(ic, IChannel).Abort()
                    Cursor = System.Windows.Input.Cursors.Arrow
                    Dim strMsg As String = Title & "  Error - unable to removed pick lines "
                    WriteMsg(strMsg, ex, False)
                End Try

            End If

        End If

    End Sub
    Private Sub dgv_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv1.CellContentClick


        ' Header clicks arrive with RowIndex -1 and are ignored. Each report reacts only to clicks
        ' in its own link column. The key is read from SelectedRows(0), which is the clicked row
        ' because gridStyle turns on FullRowSelect. KeepAlive is set before navigating so that
        ' coming back shows this page without a reload. The two ledger account reports do not set
        ' it, so their list is reloaded when the page loads again.
        If e.RowIndex < 0 Then Exit Sub
        If m_rpt = ReportEnums.RptNoDates.LocationsList Then

            If dgv1.Columns(e.ColumnIndex).Name = "LocationCode" Then
                '--- override the savechangescall to not call a datasave
                KeepAlive = True
                Dim p As New TaxLocationPage2(CType(Me.dgv1.SelectedRows(0).Cells("LocationCodeID").Value, Integer))
                NavigationService.GetNavigationService(Me).Navigate(p)
            End If

        ElseIf m_rpt = ReportEnums.RptNoDates.UsersList Then

            If dgv1.Columns(e.ColumnIndex).Name = "UserName" Then

                ' Non-administrators may open only their own user record. The UserID read from the
                ' hidden column is compared with My.Settings.UserID; a mismatch shows an
                ' information box and stops. Administrators can open any row.
                If UserPermissions.isAdministrator() = False Then
                    If (dgv1.SelectedRows(0).Cells("UserID").Value <> My.Settings.UserID) Then
                        System.Windows.MessageBox.Show("Users can only update their own records", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If
                End If
                '--- override the savechangescall to not call a dataload
                KeepAlive = True
                Dim p As New UserSetupPage(CType(Me.dgv1.SelectedRows(0).Cells("UserID").Value, Integer))
                NavigationService.GetNavigationService(Me).Navigate(p)
            End If

        ElseIf m_rpt = ReportEnums.RptNoDates.CompanyAssetsList Then

            If dgv1.Columns(e.ColumnIndex).Name = "TagNo" Then
                '--- override the savechangescall to not call a dataload
                KeepAlive = True
                Dim p As New AssetEditPage(CType(dgv1.SelectedRows(0).Cells("EquipID").Value, Integer))
                NavigationService.GetNavigationService(Me).Navigate(p)
            End If

        ElseIf m_rpt = ReportEnums.RptNoDates.OrphanProdOrders Then

            ' Orphan orders have two link columns. LineNo opens the production order using the
            ' hidden JobNoID, with 0 as the first argument. CustomerNo opens the "SL" account page
            ' for that customer number.
            If dgv1.Columns(e.ColumnIndex).Name = "LineNo" Then
                KeepAlive = True
                Dim p As New ProdItemOrderPage(0, dgv1.SelectedRows(0).Cells("JobNoID").Value)
                NavigationService.GetNavigationService(Me).Navigate(p)

            ElseIf dgv1.Columns(e.ColumnIndex).Name = "CustomerNo" Then
                KeepAlive = True
                Dim p As New AccountPage("SL", dgv1.SelectedRows(0).Cells("CustomerNo").Value)
                NavigationService.GetNavigationService(Me).Navigate(p)
            End If

        ElseIf m_rpt = ReportEnums.RptNoDates.RawMaterialDemand Then
            If dgv1.Columns(e.ColumnIndex).Name = "ItemNumber" Then
                KeepAlive = True
                Dim p As New ItemDetailsPage(dgv1.SelectedRows(0).Cells("ItemNumber").Value)
                NavigationService.GetNavigationService(Me).Navigate(p)
            End If

        ElseIf m_rpt = ReportEnums.RptNoDates.CurrentStockBordBillList OrElse m_rpt = ReportEnums.RptNoDates.CurrentStockBordBrandsList OrElse m_rpt = ReportEnums.RptNoDates.CurrentStockBordTexturesList _
            OrElse m_rpt = ReportEnums.RptNoDates.CurrentStockBordMatList OrElse m_rpt = ReportEnums.RptNoDates.CurrentStockBordSizesList OrElse m_rpt = ReportEnums.RptNoDates.CurrentStockBordUnitMList Then

            ' All six stock filter reports share one ItemNumber link, in line with their shared
            ' loader.
            If dgv1.Columns(e.ColumnIndex).Name = "ItemNumber" Then
                KeepAlive = True
                Dim p As New ItemDetailsPage(dgv1.SelectedRows(0).Cells("ItemNumber").Value)
                NavigationService.GetNavigationService(Me).Navigate(p)
            End If

        ElseIf m_rpt = ReportEnums.RptNoDates.ChartOfAccounts Then

            If dgv1.Columns(e.ColumnIndex).Name = "AccountNo" Then
                KeepAlive = True
                Dim p As New AccountGlPage(dgv1.SelectedRows(0).Cells("AccountNo").Value, 0, False)
                NavigationService.GetNavigationService(Me).Navigate(p)
            End If

        ElseIf m_rpt = ReportEnums.RptNoDates.RptPurInvoicePayments Then
            ' For invoice payments, the Jr link opens the journal entry whose number is in that
            ' cell.
            If dgv1.Columns(e.ColumnIndex).Name = "Jr" Then
                KeepAlive = True
                Dim p As New JournalEntryPage(dgv1.SelectedRows(0).Cells("Jr").Value)
                NavigationService.GetNavigationService(Me).Navigate(p)
            End If

        ElseIf m_rpt = ReportEnums.RptNoDates.RptPurInvoicePayments Then
            If dgv1.Columns(e.ColumnIndex).Name = "InvoiceNo" Then
                KeepAlive = True
                Dim p As New InvoiceCopyPage(dgv1.SelectedRows(0).Cells("InvoiceID").Value, m_key1, 0)
                NavigationService.GetNavigationService(Me).Navigate(p)
            End If

        ElseIf m_rpt = ReportEnums.RptNoDates.ProductImageFileLinks Then
            ' The image list opens the catalog image page for the clicked item number.
            If dgv1.Columns(e.ColumnIndex).Name = "ItemNumber" Then
                KeepAlive = True
                Dim p As New ItemCatalogImagePage(dgv1.SelectedRows(0).Cells("ItemNumber").Value)
                NavigationService.GetNavigationService(Me).Navigate(p)
            End If

        ElseIf m_rpt = ReportEnums.RptNoDates.ForeignTaxLocAccts Then

            ' The ledger account reports pass m_key1 ("SL" or "PL") on to AccountPage together
            ' with the clicked account number.
            If dgv1.Columns(e.ColumnIndex).Name = "AccountNo" Then
                Dim p As New AccountPage(m_key1, dgv1.SelectedRows(0).Cells("AccountNo").Value)
                NavigationService.GetNavigationService(Me).Navigate(p)
            End If

        ElseIf m_rpt = ReportEnums.RptNoDates.TaxLocAccts Then

            If dgv1.Columns(e.ColumnIndex).Name = "AccountNo" Then
                Dim p As New AccountPage(m_key1, dgv1.SelectedRows(0).Cells("AccountNo").Value)
                NavigationService.GetNavigationService(Me).Navigate(p)
            End If

        End If

    End Sub

#End Region


    ''' <summary>
    ''' Most list loaders follow one pattern. They open a channel, bind the returned table, close
    ''' the channel, and then replace the plain text column of the key field with a
    ''' DataGridViewLinkColumn that has the same Name and DataPropertyName. Keeping the name lets
    ''' dgv_CellContentClick find the column; keeping the DataPropertyName keeps it bound to the
    ''' same field. Here the channel variable is declared outside Try so that the Catch can abort it
    ''' if it was created.
    ''' </summary>
    Private Sub getOrphanAssemblyChildOrdersDB()
        Dim ic As IOperations = Nothing
        Try
            Cursor = System.Windows.Input.Cursors.Wait

            ic = ChannelFactoryOp.CreateChannel
            ' .Copy binds a separate table rather than the one the service call returned. JobNoID
            ' stays in the grid, hidden, because the LineNo link reads it to open the production
            ' order.
            dgv1.DataSource = ic.rptProductionOrphanBackOrders(My.Settings.UserID, m_UserS).Copy

            CType(ic, IChannel).Close()

            ' The count goes into txtStock before the columns are swapped. loadList later
            ' overwrites only lblCaptionText, so txtStock keeps this value.
            txtStock.Text = RecordsFound(dgv1.Rows.Count)
            Cursor = System.Windows.Input.Cursors.Arrow

            dgv1.Columns("JobNoID").Visible = False

            dgv1.Columns.Remove("LineNo")
            '--- add a hyperlink column to the insert position - number order first
            Dim dgvColLine As New DataGridViewLinkColumn
            dgvColLine.HeaderText = "LineNo"
            dgvColLine.Name = "LineNo"
            dgvColLine.DataPropertyName = "LineNo"
            dgvColLine.ActiveLinkColor = Color.White
            dgvColLine.LinkBehavior = LinkBehavior.HoverUnderline
            dgvColLine.LinkColor = Color.Blue
            dgvColLine.TrackVisitedState = True
            dgvColLine.VisitedLinkColor = Color.DarkRed
            ' Insert positions count the columns left after each removal. LineNo becomes the first
            ' column, and CustomerNo is placed at index 3, after LineNo and the next two remaining
            ' columns. Reordering these remove and insert steps would shift where CustomerNo
            ' lands.
            dgv1.Columns.Insert(0, dgvColLine)

            dgv1.Columns.Remove("CustomerNo")
            '--- add a hyperlink column to the insert position - number order first
            Dim dgvColCur As New DataGridViewLinkColumn
            dgvColCur.HeaderText = "Customer No"
            dgvColCur.Name = "CustomerNo"
            dgvColCur.DataPropertyName = "CustomerNo"
            dgvColCur.ActiveLinkColor = Color.White
            dgvColCur.LinkBehavior = LinkBehavior.HoverUnderline
            dgvColCur.LinkColor = Color.Black
            dgvColCur.VisitedLinkColor = Color.DarkRed
            dgv1.Columns.Insert(3, dgvColCur)

        Catch ex As Exception
            If ic IsNot Nothing Then CType(ic, IChannel).Abort()
            Cursor = System.Windows.Input.Cursors.Arrow
            WriteMsg(StringsE.UnableToLoad(Me.Title, "List"), ex, False)
        End Try


    End Sub

    ''' <summary>
    ''' Here the channel is created inside Try, and the returned table is bound without a copy.
    ''' ItemNumber becomes the first column, a link with FillWeight 95 against the default weight of
    ''' 100 on the generated columns, so it is drawn slightly narrower than each of them.
    ''' </summary>
    Private Sub getRawMaterialRequirementsDB()

        Try
            Dim ic As IOperations = ChannelFactoryOp.CreateChannel
            dgv1.DataSource = ic.rptRawMaterialDemand(My.Settings.UserID, m_UserS)

            CType(ic, IChannel).Close()

            dgv1.Columns.Remove("ItemNumber")
            '--- add a hyperlink column to the insert position - number order first
            Dim dgvColumn As New DataGridViewLinkColumn
            dgvColumn.HeaderText = "ItemNumber"
            dgvColumn.FillWeight = 95
            dgvColumn.Name = "ItemNumber"
            dgvColumn.DataPropertyName = "ItemNumber"
            dgvColumn.ActiveLinkColor = Color.White
            dgvColumn.VisitedLinkColor = Color.DarkRed
            dgvColumn.LinkBehavior = LinkBehavior.HoverUnderline
            dgvColumn.LinkColor = Color.Blue
            dgv1.Columns.Insert(0, dgvColumn)

            txtStock.Text = RecordsFound(dgv1.Rows.Count)


        Catch ex As Exception
            WriteMsg(StringsE.UnableToLoad(Me.Title, "List"), ex, False)
        End Try


    End Sub

    ''' <summary>
    ''' The reserved list for item m_key1 is fetched with 1 as the second argument. Its LineNo link
    ''' is inserted at index 1, so it sits second. btnNewRecord_Click later writes 0 into this
    ''' grid's Reserved cells after an unreserve.
    ''' </summary>
    Private Sub getCurrentBackOrdersReservedListDB()
        Try

            Dim ic As IOperations = ChannelFactoryOp.CreateChannel
            dgv1.DataSource = ic.currentBackOrdersReservedList(m_key1, 1, My.Settings.UserID, m_UserS)

            CType(ic, IChannel).Close()

            dgv1.Columns("JobNoID").Visible = False

            dgv1.Columns.Remove("LineNo")
            '--- add a hyperlink column to the insert position - number order first
            Dim dgvColumn As New DataGridViewLinkColumn
            dgvColumn.HeaderText = "Line No"
            dgvColumn.Name = "LineNo"
            dgvColumn.DataPropertyName = "LineNo"
            dgvColumn.ActiveLinkColor = Color.White
            dgvColumn.LinkBehavior = LinkBehavior.HoverUnderline
            dgvColumn.LinkColor = Color.Blue
            dgvColumn.TrackVisitedState = True
            dgvColumn.VisitedLinkColor = Color.DarkRed
            dgv1.Columns.Insert(1, dgvColumn)

            txtStock.Text = RecordsFound(dgv1.Rows.Count)


        Catch ex As Exception
            WriteMsg(StringsE.UnableToLoad(Me.Title, "List"), ex, False)
        End Try


    End Sub

    ''' <summary>
    ''' The pick list hides three id and mode columns that no handler on this page reads. Like the
    ''' reserved list, it places a LineNo link second.
    ''' </summary>
    Private Sub getCurrentPickListByItemDB()

        Try
            Dim ic As IOperations = ChannelFactoryOp.CreateChannel
            dgv1.DataSource = ic.currentOrdersPickList(m_key1, My.Settings.UserID, m_UserS)

            CType(ic, IChannel).Close()

            dgv1.Columns("LineID").Visible = False
            dgv1.Columns("PickID").Visible = False
            dgv1.Columns("BomMode").Visible = False

            dgv1.Columns.Remove("LineNo")
            '--- add a hyperlink column to the insert position - number order first
            Dim dgvColumn As New DataGridViewLinkColumn
            dgvColumn.HeaderText = "Line No"
            dgvColumn.Name = "LineNo"
            dgvColumn.DataPropertyName = "LineNo"
            dgvColumn.ActiveLinkColor = Color.White
            dgvColumn.LinkBehavior = LinkBehavior.HoverUnderline
            dgvColumn.LinkColor = Color.Blue
            dgvColumn.TrackVisitedState = True
            dgvColumn.VisitedLinkColor = Color.DarkRed
            dgv1.Columns.Insert(1, dgvColumn)

            txtStock.Text = RecordsFound(dgv1.Rows.Count)


        Catch ex As Exception
            WriteMsg(StringsE.UnableToLoad(Me.Title, "List"), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' The cached tax locations are copied before binding, so the Hidden mapping set on
    ''' LocationCodeID changes only this copy and not the shared AttributeCache table.
    ''' LocationCodeID is hidden in the grid and in the mapping, yet the LocationCode link still
    ''' reads it to open TaxLocationPage2. In fill sizing, the Code link at weight 55 and
    ''' CodeDescription at 225 split their space about 1 to 4, beside other visible columns at 100.
    ''' </summary>
    Private Sub getTaxLocationsDB()
        Try
            Dim dtList As New DataTable
            dtList = AttributeCache.TaxLocations.Copy
            dgv1.DataSource = dtList

            dgv1.Columns.Remove("LocationCode")
            '--- add a hyperlink column to the insert position - number order first
            Dim dgvColCur As New DataGridViewLinkColumn
            dgvColCur.HeaderText = "Code"
            dgvColCur.Name = "LocationCode"
            dgvColCur.DataPropertyName = "LocationCode"
            dgvColCur.ActiveLinkColor = Color.White
            dgvColCur.LinkBehavior = LinkBehavior.HoverUnderline
            dgvColCur.LinkColor = Color.Blue
            dgvColCur.FillWeight = 55
            dgvColCur.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dgvColCur.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dgvColCur.TrackVisitedState = True
            dgvColCur.VisitedLinkColor = Color.DarkRed
            dgv1.Columns.Insert(0, dgvColCur)

            dgv1.Columns("LocationCodeID").Visible = False
            dgv1.Columns("DateRaised").Visible = False
            dgv1.Columns("LastUpdated").Visible = False
            dgv1.Columns("CodeDescription").FillWeight = 225

            dtList.Columns("LocationCodeID").ColumnMapping = MappingType.Hidden

            txtStock.Text = RecordsFound(dgv1.Rows.Count)

        Catch ex As Exception
            WriteMsg(StringsE.UnableToLoad(Me.Title, "List"), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' User rows come from the company service channel and are copied before binding. RoleID and
    ''' UserID are hidden both in the grid and in the table's column mapping. dgv_CellContentClick
    ''' can still read UserID from the hidden cell. txtStock shows the signed-in user and role name
    ''' instead of a count, and loadList still sets the count caption.
    ''' </summary>
    Private Sub getUserIndexDB()
        Try

            Dim ic As ICompany = ChannelFactoryC.CreateChannel
            Dim dtList As New DataTable
            dtList = ic.loadUserIndex(My.Settings.UserID, m_UserS).Copy
            CType(ic, IChannel).Close()
            dgv1.DataSource = dtList

            dgv1.Columns("RoleID").Visible = False
            dgv1.Columns("UserID").Visible = False

            dtList.Columns("RoleID").ColumnMapping = MappingType.Hidden
            dtList.Columns("UserID").ColumnMapping = MappingType.Hidden


            dgv1.Columns.Remove("UserName")
            '--- add a hyperlink column to the insert position - number order first
            Dim dgvColCur As New DataGridViewLinkColumn
            dgvColCur.HeaderText = "UserName"
            dgvColCur.Name = "UserName"
            dgvColCur.DataPropertyName = "UserName"
            dgvColCur.ActiveLinkColor = Color.White
            dgvColCur.LinkBehavior = LinkBehavior.HoverUnderline
            dgvColCur.LinkColor = Color.Blue
            dgvColCur.TrackVisitedState = True
            dgvColCur.VisitedLinkColor = Color.DarkRed
            dgv1.Columns.Insert(0, dgvColCur)

            txtStock.Text = "Current User: " & My.Settings.UserName & "  Role: " & UserRolesCache.Name(My.Settings.RoleID)

        Catch ex As Exception
            WriteMsg(StringsE.UnableToLoad(Me.Title, "List"), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' The chart of accounts is built into a staging table rather than binding the cache copy.
    ''' Balance holds BalanceSuffix's text with the home currency symbol for display, and
    ''' BalanceValue keeps the raw Decimal next to it, hidden in the grid. The staging column list
    ''' fixes the order and types of the columns that are shown and exported.
    ''' </summary>
    Private Sub getGeneralLedgerChartofAccountsDB()

        '--- staging table 
        Dim dtStaging As New DataTable
        With dtStaging
            .Columns.Clear()
            .Columns.Add("AccountNo", GetType(Integer))
            .Columns.Add("Name", GetType(String))
            .Columns.Add("Type", GetType(String))
            .Columns.Add("Balance", GetType(String))
            .Columns.Add("BalanceValue", GetType(Decimal))
        End With

        Dim dt As New DataTable
        Try
            '--- get data
            dt = AttributeCache.GLAccountIndex.Copy
        Catch ex As Exception
            ' If the cached index cannot be copied, the method returns before binding. The grid
            ' stays empty from loadList's clear, and the count reads zero.
            Dim strMsg As String
            strMsg = Me.Title + ",  Error - unable to load records "
            WriteMsg(strMsg, ex, False)
            Exit Sub
        End Try

        '--- set currency format in a new field - money is written in red if negative
        Dim drI As DataRow
        Dim drNew As DataRow
        ' Each cached row becomes one staging row. AcceptChanges afterwards marks these rows as
        ' unchanged, so the bound table starts with no pending additions.
        For Each drI In dt.Rows
            drNew = dtStaging.NewRow
            drNew("Type") = drI("Type")
            drNew("AccountNo") = drI("AccountNo")
            drNew("Name") = drI("Name")
            drNew("BalanceValue") = drI("BalanceValue")
            drNew("Balance") = BalanceSuffix(My.Settings.CurrencySymbol, drI("BalanceValue"), "")
            dtStaging.Rows.Add(drNew)
        Next
        dtStaging.AcceptChanges()

        dgv1.DataSource = dtStaging

        ' AccountNo is an Integer column in the staging table. The link column that replaces it
        ' keeps the name the click handler looks for and shows the header "No". Balance is a
        ' String column, so loadList's type-based formatting passes it by, and its right alignment
        ' has to be set here. BalanceValue would get "N2" but is hidden.
        dgv1.Columns.Remove("AccountNo")
        '--- add a hyperlink column to the insert position - number order first
        Dim dgvColCur As New DataGridViewLinkColumn
        dgvColCur.HeaderText = "No"
        dgvColCur.FillWeight = 45
        dgvColCur.Name = "AccountNo"
        dgvColCur.DataPropertyName = "AccountNo"
        dgvColCur.ActiveLinkColor = Color.White
        dgvColCur.LinkBehavior = LinkBehavior.HoverUnderline
        dgvColCur.LinkColor = Color.Blue
        dgv1.Columns.Insert(0, dgvColCur)

        dgv1.Columns("Name").FillWeight = 175
        dgv1.Columns("Name").HeaderText = "Account Name"
        dgv1.Columns("Balance").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dgv1.Columns("BalanceValue").Visible = False

        ' The count is taken from the staging rows and copied into txtStock; loadList then sets
        ' the same caption again from the grid rows.
        lblCaptionText.Text = RecordsFound(dtStaging.Rows.Count)
        txtStock.Text = lblCaptionText.Text
    End Sub

    ''' <summary>
    ''' PlantEquipmentHdr is called with -99 and an empty string, passed as given, and its result is
    ''' copied. EquipID is hidden in the grid and in the mapping, and clicks on the TagNo link read
    ''' it to open AssetEditPage.
    ''' </summary>
    Private Sub getCompanyAssetsIndexDB()
        '--- staging table 
        Dim dtStaging As New DataTable

        Try
            Dim ic As ICompany = ChannelFactoryC.CreateChannel
            dtStaging = ic.PlantEquipmentHdr(-99, "", My.Settings.UserID, m_UserS).Copy
            CType(ic, IChannel).Close()

            dgv1.DataSource = dtStaging
            dtStaging.Columns("EquipID").ColumnMapping = MappingType.Hidden
            dgv1.Columns("EquipID").Visible = False
            dgv1.Columns.Remove("TagNo")
            '--- add a hyperlink column to the insert position - number order first
            Dim dgvColCur As New DataGridViewLinkColumn
            dgvColCur.HeaderText = "TagNo"
            dgvColCur.Name = "TagNo"
            dgvColCur.DataPropertyName = "TagNo"
            dgvColCur.ActiveLinkColor = Color.White
            dgvColCur.LinkBehavior = LinkBehavior.HoverUnderline
            dgvColCur.LinkColor = Color.Blue
            dgvColCur.TrackVisitedState = True
            dgvColCur.VisitedLinkColor = Color.DarkRed
            dgv1.Columns.Insert(0, dgvColCur)

            lblCaptionText.Text = RecordsFound(dgv1.Rows.Count)
            txtStock.Text = RecordsFound(dgv1.Rows.Count)
        Catch ex As Exception
            WriteMsg(StringsE.UnableToLoad(Me.Title, "List"), ex, False)
        End Try

    End Sub

    Private Sub getInventoryItemFilterListDB()

        ' m_rpt itself goes to the server, so one call serves all six stock filter reports, with
        ' m_filterID as the selected filter. On failure the method returns before the column swap,
        ' because Columns.Remove("ItemNumber") needs the column that a successful bind generates.
        Try

            Dim ic As IOperations = ChannelFactoryOp.CreateChannel
            Dim dt As New DataTable
            dgv1.DataSource = ic.rptInventoryItemFilterList(m_rpt, m_filterID, My.Settings.UserID, m_UserS).Copy
            CType(ic, IChannel).Close()
        Catch ex As Exception
            Dim strMsg As String = Title & ",  Error - unable to load records "
            WriteMsg(strMsg, ex, False)
            Exit Sub
        End Try

        dgv1.Columns.Remove("ItemNumber")
        '--- add a hyperlink column to the insert position - number order first
        Dim dgvColItem As New DataGridViewLinkColumn
        dgvColItem.HeaderText = "ItemNumber"
        dgvColItem.FillWeight = 95
        dgvColItem.Name = "ItemNumber"
        dgvColItem.DataPropertyName = "ItemNumber"
        dgvColItem.ActiveLinkColor = Color.White
        dgvColItem.LinkBehavior = LinkBehavior.HoverUnderline
        dgvColItem.VisitedLinkColor = Color.DarkRed
        dgvColItem.LinkColor = Color.Blue
        dgv1.Columns.Insert(0, dgvColItem)

        lblCaptionText.Text = RecordsFound(dgv1.Rows.Count)
        txtStock.Text = lblCaptionText.Text
    End Sub

    ''' <summary>
    ''' This loads the payments for one invoice. Table 1 of the returned DataSet holds the payment
    ''' rows bound to the grid, and table 0 holds the header row read below. The report has no date
    ''' range, so the request carries Now in both date fields; m_filterID and m_key1 ("SL" or "PL")
    ''' are passed with it.
    ''' </summary>
    Private Sub getInvoicePaymentsDB()

        Dim ds As New DataSet
        Dim sum As Decimal = 0
        Dim sumF As Decimal = 0

        Try
            Dim request As New serviceDataContracts.glData With {.fromDate = Now, .tillDate = Now}

            Dim ic As IAccountsJ = ChannelFactoryAJ.CreateChannel
            ds = ic.sjloadInvoicesPayments(0, m_filterID, request, m_key1, My.Settings.UserID, m_UserS).Copy
            CType(ic, IChannel).Close()

            dgv1.DataSource = ds.Tables(1)
            ' The ConversionRate column is shown only when the first payment's rate differs from
            ' 1; later rows do not affect this choice. With no payment rows, the column's width is
            ' set to 0 instead.
            If ds.Tables(1).Rows.Count > 0 Then
                If dgv1.Rows(0).Cells("ConversionRate").Value <> 1 Then
                    dgv1.Columns("ConversionRate").Visible = True
                Else
                    dgv1.Columns("ConversionRate").Visible = False
                End If
            Else
                dgv1.Columns("ConversionRate").Width = 0
            End If

            dgv1.Columns.Remove("Jr")
            '--- add a hyperlink column to the insert position - number order first
            Dim dgvColItem As New DataGridViewLinkColumn
            dgvColItem.HeaderText = "Jr"
            dgvColItem.Name = "Jr"
            dgvColItem.DataPropertyName = "Jr"
            dgvColItem.ActiveLinkColor = Color.White
            dgvColItem.LinkBehavior = LinkBehavior.HoverUnderline
            dgvColItem.LinkColor = Color.Blue
            dgvColItem.TrackVisitedState = True
            dgvColItem.VisitedLinkColor = Color.DarkRed
            dgv1.Columns.Insert(1, dgvColItem)

            '--- header description
            For i As Integer = 0 To dgv1.Rows.Count - 1
                ' Totals are read from the grid cells after binding. sum adds every Paid value.
                ' sumF adds Paid times the rate, but only for rows whose rate is not 1. For
                ' example, payments of 100 at rate 1.25 and 50 at rate 1 give sum 150.00 and sumF
                ' 125.00.
                sum += dgv1.Rows(i).Cells("Paid").Value
                If dgv1.Rows(i).Cells("ConversionRate").Value <> 1 Then
                    sumF += dgv1.Rows(i).Cells("Paid").Value * dgv1.Rows(i).Cells("ConversionRate").Value
                End If
            Next
        Catch ex As Exception
            WriteMsg(StringsE.UnableToLoad(Me.Title, "List"), ex, False)
            Exit Sub
        End Try

        ' The foreign part is added only when sumF is positive, using the header row's currency
        ' symbol. The example above gives the home symbol, "150.00   Foreign: ", the foreign
        ' symbol and "125.00". This code runs outside the Try, so it relies on table 0 holding a
        ' header row.
        Dim strHeading As String = My.Settings.CurrencySymbol & sum.ToString("N2")
        If sumF > 0 Then
            strHeading = strHeading + "   Foreign: " + ds.Tables(0).Rows(0)("CurrencySymbol") + sumF.ToString("N2")
        End If

        dgv1.Columns("Jr").Width = 50
        dgv1.Columns("Type").Width = 50

        '--- header information
        Dim strTotal As String = My.Settings.CurrencySymbol & Convert.ToDecimal(ds.Tables(0).Rows(0)("Total")).ToString("N2")
        ' The header total is shown in home currency. When the invoice's CurrencyID differs from
        ' the company's, the rate is appended, formatted with the string from
        ' ConversionDisplayDecimals, followed by the total times the rate. A Total of 200 at rate
        ' 1.1 adds a foreign amount of 220.00.
        If ds.Tables(0).Rows(0)("CurrencyID") <> My.Settings.CurrencyID Then
            strTotal = strTotal + "   Foreign  @ " + Convert.ToDecimal(ds.Tables(0).Rows(0)("ConversionRate")).ToString(ConversionDisplayDecimals(ds.Tables(0).Rows(0)("ConversionRate"))) + "  " + ds.Tables(0).Rows(0)("CurrencySymbol") + Convert.ToDecimal(ds.Tables(0).Rows(0)("Total") * ds.Tables(0).Rows(0)("ConversionRate")).ToString("N2")
        End If
        ' txtDocuments gets the invoice number, followed in brackets by the date in the display
        ' format and the total text. txtStock gets the account name with its number, followed by
        ' the payments heading built above.
        Me.txtDocuments.Text = ds.Tables(0).Rows(0)("InvoiceNo") + " (" + Convert.ToDateTime(ds.Tables(0).Rows(0)("InvoiceDate")).ToString(getDisplayDateformat()) + ";  " + strTotal + ")  "

        Me.txtStock.Text = ds.Tables(0).Rows(0)("Name") + " (" + ds.Tables(0).Rows(0)("AccountNo").ToString + ")    Payments " + strHeading

        lblCaptionText.Text = RecordsFound(dgv1.Rows.Count)
    End Sub

    ''' <summary>
    ''' Fill sizing is set again before binding. The item list is loaded, and ItemNumber is replaced
    ''' by a link that opens the catalog image page. If this fails, the method returns early, so the
    ''' heading and captions keep their previous values.
    ''' </summary>
    Private Sub getItemImageFilNamesDB()
        Try

            dgv1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

            Dim ic As IOperations = ChannelFactoryOp.CreateChannel
            dgv1.DataSource = ic.CatItemImageFileNamesLoad("", My.Settings.UserID, m_UserS)
            CType(ic, IChannel).Close()

            dgv1.Columns.Remove("ItemNumber")
            '--- add a hyperlink column to the insert position - number order first
            Dim dgvColItem As New DataGridViewLinkColumn
            dgvColItem.HeaderText = "ItemNumber"
            dgvColItem.FillWeight = 95
            dgvColItem.Name = "ItemNumber"
            dgvColItem.DataPropertyName = "ItemNumber"
            dgvColItem.ActiveLinkColor = Color.White
            dgvColItem.LinkBehavior = LinkBehavior.HoverUnderline
            dgvColItem.VisitedLinkColor = Color.DarkRed
            dgvColItem.LinkColor = Color.Blue
            dgv1.Columns.Insert(0, dgvColItem)

        Catch ex As Exception
            WriteMsg(StringsE.UnableToLoad(Me.Title, "List"), ex, False)
            Exit Sub
        End Try

        Me.txtDocuments.Text = Me.Title
        lblCaptionText.Text = RecordsFound(dgv1.Rows.Count)
        txtStock.Text = lblCaptionText.Text

    End Sub

    ''' <summary>
    ''' The currency log for m_filterID binds table 0 of the returned DataSet as it is. No columns
    ''' are swapped, and loadList centres every column for this report. The Wait cursor is restored
    ''' on both success and failure.
    ''' </summary>
    Private Sub getCurrencyUpdatesDB()

        Dim ic As ICompany = Nothing
        Try
            Cursor = System.Windows.Input.Cursors.Wait
            ic = ChannelFactoryC.CreateChannel
            dgv1.DataSource = ic.CurrencyUpdatesLog(m_filterID, My.Settings.UserID, m_UserS).Tables(0)
            CType(ic, IChannel).Close()
            Cursor = System.Windows.Input.Cursors.Arrow

        Catch ex As Exception
            If ic IsNot Nothing Then CType(ic, IChannel).Abort()
            Cursor = System.Windows.Input.Cursors.Arrow
            WriteMsg(StringsE.UnableToLoad(Me.Title, "List"), ex, False)
        End Try

    End Sub


    ''' <summary>
    ''' Both account list loaders share one shape. They pick a numeric type from the ledger key: 3
    ''' for "SL", 2 for "PL", and the Integer default of 0 for any other key. They then add string
    ''' balance columns to the returned table, build explicit grid columns with AutoGenerateColumns
    ''' off, and bind last. Binding after the columns exist lets each DataPropertyName attach to its
    ''' field without generated extras.
    ''' </summary>
    Private Sub getForeignCurrencyAccountsDB()

        Dim ic As ICompany = Nothing
        Try

            Dim ds As New DataSet
            Dim intType As Integer
            If m_key1 = "SL" Then
                intType = 3
            ElseIf m_key1 = "PL" Then
                intType = 2
            End If

            Cursor = System.Windows.Input.Cursors.Wait
            dgv1.AutoGenerateColumns = False
            dgv1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

            ic = ChannelFactoryC.CreateChannel
            ds = ic.CurrencyForeignAccountList(intType, m_filterID, My.Settings.UserID, m_UserS)
            CType(ic, IChannel).Close()

            '--- get the currency header - and create the foreign balance column
            Me.txtDocuments.Text = ds.Tables(1).Rows(0)("RegionName") + "  " + ds.Tables(1).Rows(0)("Currency") + "  (" + ds.Tables(1).Rows(0)("CurrencySymbol") + ")"
            ' Table 1 carries the currency header. Its symbol is reused for every row's Balance,
            ' while GLBalance uses the home symbol from settings.
            Dim strCurrencySymbol As String = ds.Tables(1).Rows(0)("CurrencySymbol")

            ' The Contains checks add each display column only once. SetOrdinal(Count - 2) moves a
            ' new column just before the last existing one. With six returned columns, Balance is
            ' added seventh and moved to ordinal 5; GLBalance is then added eighth and moved to
            ' ordinal 6, ahead of the last original column. This is the order the clipboard, Excel
            ' and print paths receive, because they read the bound table rather than the grid
            ' columns.
            If Not ds.Tables(0).Columns.Contains("Balance") Then
                ds.Tables(0).Columns.Add("Balance", GetType(String))
                ds.Tables(0).Columns("Balance").SetOrdinal(ds.Tables(0).Columns.Count - 2)
            End If
            If Not ds.Tables(0).Columns.Contains("GLBalance") Then
                ds.Tables(0).Columns.Add("GLBalance", GetType(String))
                ds.Tables(0).Columns("GLBalance").SetOrdinal(ds.Tables(0).Columns.Count - 2)
            End If

            '--- set currency format in a new field - money is written in red if negative
            Dim d As Integer
            ' Each row's numeric balances become display text through BalanceSuffix. AcceptChanges
            ' then clears the modified row states these writes created.
            For d = 0 To ds.Tables(0).Rows.Count - 1
                ds.Tables(0).Rows(d)("Balance") = BalanceSuffix(strCurrencySymbol, Convert.ToDecimal(ds.Tables(0).Rows(d)("BalanceValue")), "")
                ds.Tables(0).Rows(d)("GLBalance") = BalanceSuffix(My.Settings.CurrencySymbol, Convert.ToDecimal(ds.Tables(0).Rows(d)("GLBalanceValue")), "")
            Next
            ds.AcceptChanges()

            ' Clearing the columns again removes anything left over before the six explicit
            ' columns are added. The two Value columns are bound but invisible, so the numbers
            ' stay in the grid while only the formatted text shows. AccountNo is the only link
            ' column, which matches the AccountNo check in dgv_CellContentClick.
            dgv1.Columns.Clear()
            Dim dgvColItem As New DataGridViewLinkColumn
            dgvColItem.HeaderText = "Account No"
            dgvColItem.FillWeight = 75
            dgvColItem.Name = "AccountNo"
            dgvColItem.DataPropertyName = "AccountNo"
            dgvColItem.ActiveLinkColor = Color.White
            dgvColItem.LinkBehavior = LinkBehavior.HoverUnderline
            dgvColItem.VisitedLinkColor = Color.DarkRed
            dgvColItem.LinkColor = Color.Blue
            dgv1.Columns.Add(dgvColItem)

            Dim dgvColItemCurr As New DataGridViewTextBoxColumn
            dgvColItemCurr.HeaderText = "Account Name"
            dgvColItemCurr.FillWeight = 165
            dgvColItemCurr.Name = "AccountName"
            dgvColItemCurr.DataPropertyName = "AccountName"
            dgv1.Columns.Add(dgvColItemCurr)

            Dim dgvColItemOB As New DataGridViewTextBoxColumn
            dgvColItemOB.HeaderText = "Balance"
            dgvColItemOB.FillWeight = 100
            dgvColItemOB.Name = "Balance"
            dgvColItemOB.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            dgvColItemOB.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dgvColItemOB.DataPropertyName = "Balance"
            dgv1.Columns.Add(dgvColItemOB)

            Dim dgvColItemOBV As New DataGridViewTextBoxColumn
            dgvColItemOBV.Name = "BalanceValue"
            dgvColItemOBV.DataPropertyName = "BalanceValue"
            dgvColItemOBV.Visible = False
            dgv1.Columns.Add(dgvColItemOBV)

            Dim dgvColItemOB2 As New DataGridViewTextBoxColumn
            dgvColItemOB2.FillWeight = 100
            dgvColItemOB2.HeaderText = "GL Balance"
            dgvColItemOB2.Name = "GLBalance"
            dgvColItemOB2.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            dgvColItemOB2.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dgvColItemOB2.DataPropertyName = "GLBalance"
            dgv1.Columns.Add(dgvColItemOB2)

            Dim dgvColItemOB2V As New DataGridViewTextBoxColumn
            dgvColItemOB2V.Name = "GLBalanceValue"
            dgvColItemOB2V.DataPropertyName = "GLBalanceValue"
            dgvColItemOB2V.Visible = False
            dgv1.Columns.Add(dgvColItemOB2V)


            ' The table is bound only after every column is defined, and the count then goes into
            ' both the caption and txtStock.
            dgv1.DataSource = ds.Tables(0)
            Cursor = System.Windows.Input.Cursors.Arrow
            lblCaptionText.Text = RecordsFound(dgv1.Rows.Count)
            txtStock.Text = lblCaptionText.Text
        Catch ex As Exception
            If ic IsNot Nothing Then CType(ic, IChannel).Abort()
            Cursor = System.Windows.Input.Cursors.Arrow
            WriteMsg(StringsE.UnableToLoad(Me.Title, "List"), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' This follows the same flow as getForeignCurrencyAccountsDB, but the header comes from a tax
    ''' code. CurrencySymbol gets a Hidden mapping in the table, just as the export paths mark
    ''' hidden grid columns. No explicit column binds it, so it never appears in the grid.
    ''' </summary>
    Private Sub getTaxLocationAccountListDB()

        Dim ic As ICompany = Nothing
        Try
            Dim ds As New DataSet
            Dim intType As Integer
            If m_key1 = "SL" Then
                intType = 3
            ElseIf m_key1 = "PL" Then
                intType = 2
            End If

            Cursor = System.Windows.Input.Cursors.Wait
            dgv1.AutoGenerateColumns = False
            dgv1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill


            ic = ChannelFactoryC.CreateChannel
            ds = ic.TaxLocationsAccountList(intType, m_filterID, My.Settings.UserID, m_UserS)
            CType(ic, IChannel).Close()

            '--- get the tax code header - and create the foreign balance column
            Me.txtDocuments.Text = ds.Tables(1).Rows(0)("CodeName") + "  " + ds.Tables(1).Rows(0)("Code")
            '--- hide the symbol column
            ds.Tables(0).Columns("CurrencySymbol").ColumnMapping = MappingType.Hidden


            If Not ds.Tables(0).Columns.Contains("Balance") Then
                ds.Tables(0).Columns.Add("Balance", GetType(String))
                ds.Tables(0).Columns("Balance").SetOrdinal(ds.Tables(0).Columns.Count - 2)
            End If
            If Not ds.Tables(0).Columns.Contains("GLBalance") Then
                ds.Tables(0).Columns.Add("GLBalance", GetType(String))
                ds.Tables(0).Columns("GLBalance").SetOrdinal(ds.Tables(0).Columns.Count - 2)
            End If

            '--- set currency format in a new field - money is written in red if negative
            Dim d As Integer
            For d = 0 To ds.Tables(0).Rows.Count - 1
                ' Balance takes its symbol from each row's own CurrencySymbol, so accounts in
                ' different currencies show their own symbols. GLBalance always uses the home
                ' currency symbol from settings.
                ds.Tables(0).Rows(d)("Balance") = BalanceSuffix(ds.Tables(0).Rows(d)("CurrencySymbol"), Convert.ToDecimal(ds.Tables(0).Rows(d)("BalanceValue")), "")
                ds.Tables(0).Rows(d)("GLBalance") = BalanceSuffix(My.Settings.CurrencySymbol, Convert.ToDecimal(ds.Tables(0).Rows(d)("GLBalanceValue")), "")
            Next
            ds.AcceptChanges()

            dgv1.Columns.Clear()
            Dim dgvColItem As New DataGridViewLinkColumn
            dgvColItem.HeaderText = "Account No"
            dgvColItem.FillWeight = 75
            dgvColItem.Name = "AccountNo"
            dgvColItem.DataPropertyName = "AccountNo"
            dgvColItem.ActiveLinkColor = Color.White
            dgvColItem.LinkBehavior = LinkBehavior.HoverUnderline
            dgvColItem.VisitedLinkColor = Color.DarkRed
            dgvColItem.LinkColor = Color.Blue
            dgv1.Columns.Add(dgvColItem)

            Dim dgvColItemCurr As New DataGridViewTextBoxColumn
            dgvColItemCurr.HeaderText = "Account Name"
            dgvColItemCurr.FillWeight = 165
            dgvColItemCurr.Name = "AccountName"
            dgvColItemCurr.DataPropertyName = "AccountName"
            dgv1.Columns.Add(dgvColItemCurr)

            Dim dgvColItemOB As New DataGridViewTextBoxColumn
            dgvColItemOB.HeaderText = "Balance"
            dgvColItemOB.FillWeight = 100
            dgvColItemOB.Name = "Balance"
            dgvColItemOB.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            dgvColItemOB.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dgvColItemOB.DataPropertyName = "Balance"
            dgv1.Columns.Add(dgvColItemOB)

            Dim dgvColItemOBV As New DataGridViewTextBoxColumn
            dgvColItemOBV.Name = "BalanceValue"
            dgvColItemOBV.DataPropertyName = "BalanceValue"
            dgvColItemOBV.Visible = False
            dgv1.Columns.Add(dgvColItemOBV)

            Dim dgvColItemOB2 As New DataGridViewTextBoxColumn
            dgvColItemOB2.FillWeight = 100
            dgvColItemOB2.HeaderText = "GL Balance"
            dgvColItemOB2.Name = "GLBalance"
            dgvColItemOB2.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            dgvColItemOB2.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dgvColItemOB2.DataPropertyName = "GLBalance"
            dgv1.Columns.Add(dgvColItemOB2)

            Dim dgvColItemOB2V As New DataGridViewTextBoxColumn
            dgvColItemOB2V.Name = "GLBalanceValue"
            dgvColItemOB2V.DataPropertyName = "GLBalanceValue"
            dgvColItemOB2V.Visible = False
            dgv1.Columns.Add(dgvColItemOB2V)


            dgv1.DataSource = ds.Tables(0)
            Cursor = System.Windows.Input.Cursors.Arrow
            lblCaptionText.Text = RecordsFound(dgv1.Rows.Count)
            txtStock.Text = lblCaptionText.Text
        Catch ex As Exception
            If ic IsNot Nothing Then CType(ic, IChannel).Abort()
            Cursor = System.Windows.Input.Cursors.Arrow
            WriteMsg(StringsE.UnableToLoad(Me.Title, "List"), ex, False)
        End Try

    End Sub

End Class
