Option Strict On
Option Explicit On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Documents

Partial Public Class AccountPage
    Inherits System.Windows.Controls.Page

    Friend WithEvents acc_per_update As AccountPage
    Friend WithEvents cmbSearchIndex As System.Windows.Controls.ComboBox
    Friend WithEvents btnNewRecordMode As System.Windows.Controls.Button
    Friend WithEvents sepNewRecordMode As System.Windows.Controls.Border
    Friend WithEvents btnRefresh As System.Windows.Controls.Button
    Friend WithEvents btnCopyClipBoard As System.Windows.Controls.Button
    Friend WithEvents btnPrintDatatable As System.Windows.Controls.Button
    Friend WithEvents btnExcelDatatable As System.Windows.Controls.Button
    Friend WithEvents btnOK As System.Windows.Controls.Button
    Friend WithEvents btnHelp As System.Windows.Controls.Button
    Friend WithEvents txtAccountID As System.Windows.Controls.TextBlock
    Friend WithEvents txtAccountName As System.Windows.Controls.TextBox
    Friend WithEvents txtBalance As System.Windows.Controls.TextBlock
    Friend WithEvents imgCurrencyUpdate As System.Windows.Controls.Image
    Friend WithEvents txtCurrencyUpdate As System.Windows.Controls.TextBlock
    Friend WithEvents TabControl1 As System.Windows.Controls.TabControl
    Friend WithEvents TabPageDetails As System.Windows.Controls.TabItem
    Friend WithEvents grid1 As System.Windows.Controls.Grid
    Friend WithEvents lblAccountCreated As System.Windows.Controls.TextBlock
    Friend WithEvents txtAccountCreated As System.Windows.Controls.TextBox
    Friend WithEvents chkIsActive As System.Windows.Controls.CheckBox
    Friend WithEvents cmbType As System.Windows.Controls.ComboBox
    Friend WithEvents cmbStatus As System.Windows.Controls.ComboBox
    Friend WithEvents cmbRegion As System.Windows.Controls.ComboBox
    Friend WithEvents lblCreditLimit As System.Windows.Controls.TextBlock
    Friend WithEvents txtCreditLimit As System.Windows.Controls.TextBox
    Friend WithEvents txtTaxNo As System.Windows.Controls.TextBox
    Friend WithEvents cmbTaxLocation As System.Windows.Controls.ComboBox
    Friend WithEvents cmbDefaultShipMethod As System.Windows.Controls.ComboBox
    Friend WithEvents txtWebsite As System.Windows.Controls.TextBox
    Friend WithEvents lblOpeningBalance As System.Windows.Controls.TextBlock
    Friend WithEvents txtOpeningBalance As System.Windows.Controls.TextBox
    Friend WithEvents lblDiscount As System.Windows.Controls.TextBlock
    Friend WithEvents txtDiscount As System.Windows.Controls.TextBox
    Friend WithEvents txtUserName As System.Windows.Controls.TextBox
    Friend WithEvents txtPassword As System.Windows.Controls.TextBox
    Friend WithEvents btnPassWordUpdate As System.Windows.Controls.Button
    Friend WithEvents btnDelete As System.Windows.Controls.Button
    Friend WithEvents sep2 As System.Windows.Controls.Border
    Friend WithEvents btnUpdate As System.Windows.Controls.Button
    Friend WithEvents sep1 As System.Windows.Controls.Border
    Friend WithEvents btnSaveNew As System.Windows.Controls.Button
    Friend WithEvents btnVerifyAccNameUnique As System.Windows.Controls.Button
    Friend WithEvents TabPageAddresses As System.Windows.Controls.TabItem
    Friend WithEvents lblInvoiceAdr As System.Windows.Controls.TextBlock
    Friend WithEvents txtInvoiceAddress As System.Windows.Controls.TextBox
    Friend WithEvents lblShippingAdr As System.Windows.Controls.TextBlock
    Friend WithEvents cmbAddressIndexShip As System.Windows.Controls.ComboBox
    Friend WithEvents txtShipAddress As System.Windows.Controls.TextBox
    Friend WithEvents txtPurchasing As System.Windows.Controls.TextBox
    Friend WithEvents txtSales As System.Windows.Controls.TextBox
    Friend WithEvents TabPagePriceList As System.Windows.Controls.TabItem
    Friend WithEvents btnDeleteAllPrices As System.Windows.Controls.Button
    Friend WithEvents btnImportFile As System.Windows.Controls.Button
    Friend WithEvents btnValidate As System.Windows.Controls.Button
    Friend WithEvents btnImportSave As System.Windows.Controls.Button
    Friend WithEvents btnViewAdditionalSearch As System.Windows.Controls.Button
    Friend WithEvents txtNewItem As System.Windows.Controls.TextBox
    Friend WithEvents dgCatalog As System.Windows.Controls.Grid
    Friend WithEvents TabPageGraph As System.Windows.Controls.TabItem
    Friend WithEvents chk6Months As System.Windows.Controls.CheckBox
    Friend WithEvents DatePickerTransactionChart As System.Windows.Controls.DatePicker
    Friend WithEvents btnPreviousDayChart As System.Windows.Controls.Button
    Friend WithEvents btnNextDayChart As System.Windows.Controls.Button
    Friend WithEvents cmbChartReport As System.Windows.Controls.ComboBox
    Friend WithEvents chart1 As System.Windows.Controls.DataVisualization.Charting.Chart
    Friend WithEvents txtChart1Title As System.Windows.Controls.TextBlock
    Friend WithEvents txtChartSubTitle As System.Windows.Controls.TextBlock
    Friend WithEvents txtRowCount As System.Windows.Controls.TextBlock
    Friend WithEvents txtPrevious As System.Windows.Controls.TextBlock
    Friend WithEvents hypPrevious As System.Windows.Documents.Hyperlink
    Friend WithEvents lblCurrentPage As System.Windows.Controls.TextBox
    Friend WithEvents lblOF As System.Windows.Controls.TextBlock
    Friend WithEvents lblPageCount As System.Windows.Controls.TextBlock
    Friend WithEvents txtNext As System.Windows.Controls.TextBlock
    Friend WithEvents hypNext As System.Windows.Documents.Hyperlink

    Private _contentLoaded As Boolean

    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True

        acc_per_update = Me
        Name = "acc_per_update"
        ' The chart styles and strFormat2 the code reads from Me.Resources.
        Resources = New ResourceDictionary With {.Source = New Uri("/valrevio;component/Resources/Dictionary1.xaml", UriKind.Relative)}
        AddHandler acc_per_update.Loaded, AddressOf Page_Loaded
        AddHandler acc_per_update.Unloaded, AddressOf Page_UnLoaded

        Dim layoutRoot As New Grid()
        layoutRoot.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        layoutRoot.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        layoutRoot.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        layoutRoot.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

        ' Toolbar
        Dim toolBarPanel As New StackPanel With {.Orientation = Orientation.Horizontal}
        Grid.SetRow(toolBarPanel, 0)
        layoutRoot.Children.Add(toolBarPanel)

        Dim btnAccountSearch As New Button With {.Content = "Find"}
        AddHandler btnAccountSearch.Click, AddressOf btnAccount_Search
        toolBarPanel.Children.Add(btnAccountSearch)

        cmbSearchIndex = New ComboBox()
        AddHandler cmbSearchIndex.SelectionChanged, AddressOf cmbSearchIndex_SelectionChanged
        AddHandler cmbSearchIndex.KeyDown, AddressOf cmbSearchIndex_KeyDown
        toolBarPanel.Children.Add(cmbSearchIndex)

        btnNewRecordMode = New Button With {.Content = "New"}
        AddHandler btnNewRecordMode.Click, AddressOf btnNewRecord_Click
        toolBarPanel.Children.Add(btnNewRecordMode)

        sepNewRecordMode = New Border()
        toolBarPanel.Children.Add(sepNewRecordMode)

        btnRefresh = New Button With {.Content = "Refresh"}
        AddHandler btnRefresh.Click, AddressOf btnRefresh_Click
        toolBarPanel.Children.Add(btnRefresh)

        btnCopyClipBoard = New Button With {.Content = "Copy"}
        AddHandler btnCopyClipBoard.Click, AddressOf btnCopyToClipBoard_Click
        toolBarPanel.Children.Add(btnCopyClipBoard)

        btnPrintDatatable = New Button With {.Content = "Print"}
        AddHandler btnPrintDatatable.Click, AddressOf btnPrintDatatable_Click
        toolBarPanel.Children.Add(btnPrintDatatable)

        btnExcelDatatable = New Button With {.Content = "Excel"}
        AddHandler btnExcelDatatable.Click, AddressOf btnExcelDatatable_Click
        toolBarPanel.Children.Add(btnExcelDatatable)

        btnOK = New Button With {.Content = "OK"}
        AddHandler btnOK.Click, AddressOf btnOK_Click
        toolBarPanel.Children.Add(btnOK)

        btnHelp = New Button With {.Content = "Help"}
        AddHandler btnHelp.Click, AddressOf btnHelp_Click
        toolBarPanel.Children.Add(btnHelp)

        ' Account header
        Dim headerPanel As New StackPanel With {.Orientation = Orientation.Horizontal}
        Grid.SetRow(headerPanel, 1)
        layoutRoot.Children.Add(headerPanel)

        txtAccountID = New TextBlock()
        headerPanel.Children.Add(txtAccountID)

        txtAccountName = New TextBox With {.MinWidth = 250}
        AddHandler txtAccountName.MouseEnter, AddressOf MouseEnter_UpdateMode
        AddHandler txtAccountName.MouseLeave, AddressOf MouseLeave_UpdateModeLeave
        headerPanel.Children.Add(txtAccountName)

        txtBalance = New TextBlock()
        AddHandler txtBalance.MouseUp, AddressOf MouseUp_HyperLinkBankAccountIDTransactions
        AddHandler txtBalance.MouseEnter, AddressOf MouseEnter_HyperLinkUnderline
        AddHandler txtBalance.MouseLeave, AddressOf MouseLeave_HyperLinkUnderline
        headerPanel.Children.Add(txtBalance)

        imgCurrencyUpdate = New Image()
        headerPanel.Children.Add(imgCurrencyUpdate)

        txtCurrencyUpdate = New TextBlock()
        AddHandler txtCurrencyUpdate.MouseUp, AddressOf MouseUp_HyperLinkCurrencyUpdate
        headerPanel.Children.Add(txtCurrencyUpdate)

        ' Tabs
        TabControl1 = New TabControl()
        AddHandler TabControl1.SelectionChanged, AddressOf TabControl1_SelectionChanged
        Grid.SetRow(TabControl1, 2)
        layoutRoot.Children.Add(TabControl1)

        ' Details tab
        TabPageDetails = New TabItem With {.Name = "TabPageDetails", .Header = "Details"}
        TabControl1.Items.Add(TabPageDetails)

        grid1 = New Grid()
        TabPageDetails.Content = grid1

        Dim detailsPanel As New WrapPanel()
        grid1.Children.Add(detailsPanel)

        lblAccountCreated = New TextBlock With {.Text = "Created"}
        detailsPanel.Children.Add(lblAccountCreated)

        txtAccountCreated = New TextBox()
        detailsPanel.Children.Add(txtAccountCreated)

        chkIsActive = New CheckBox With {.Content = "Active"}
        detailsPanel.Children.Add(chkIsActive)

        cmbType = New ComboBox()
        AddHandler cmbType.SelectionChanged, AddressOf cmbSelectionRequired_SelectionChanged
        detailsPanel.Children.Add(cmbType)

        cmbStatus = New ComboBox()
        AddHandler cmbStatus.SelectionChanged, AddressOf cmbSelectionRequired_SelectionChanged
        detailsPanel.Children.Add(cmbStatus)

        cmbRegion = New ComboBox()
        AddHandler cmbRegion.SelectionChanged, AddressOf cmbSelectionRequired_SelectionChanged
        detailsPanel.Children.Add(cmbRegion)

        lblCreditLimit = New TextBlock()
        detailsPanel.Children.Add(lblCreditLimit)

        txtCreditLimit = New TextBox()
        AddHandler txtCreditLimit.TextChanged, AddressOf TextChanged_ValidateDecimal
        detailsPanel.Children.Add(txtCreditLimit)

        txtTaxNo = New TextBox()
        detailsPanel.Children.Add(txtTaxNo)

        cmbTaxLocation = New ComboBox()
        AddHandler cmbTaxLocation.SelectionChanged, AddressOf cmbSelectionRequired_SelectionChanged
        detailsPanel.Children.Add(cmbTaxLocation)

        cmbDefaultShipMethod = New ComboBox()
        AddHandler cmbDefaultShipMethod.SelectionChanged, AddressOf cmbSelectionRequired_SelectionChanged
        detailsPanel.Children.Add(cmbDefaultShipMethod)

        txtWebsite = New TextBox()
        detailsPanel.Children.Add(txtWebsite)

        lblOpeningBalance = New TextBlock()
        detailsPanel.Children.Add(lblOpeningBalance)

        txtOpeningBalance = New TextBox()
        AddHandler txtOpeningBalance.TextChanged, AddressOf TextChanged_ValidateDecimal
        detailsPanel.Children.Add(txtOpeningBalance)

        lblDiscount = New TextBlock()
        detailsPanel.Children.Add(lblDiscount)

        txtDiscount = New TextBox()
        detailsPanel.Children.Add(txtDiscount)

        txtUserName = New TextBox()
        detailsPanel.Children.Add(txtUserName)

        txtPassword = New TextBox()
        detailsPanel.Children.Add(txtPassword)

        btnPassWordUpdate = New Button With {.Content = "Update Login"}
        AddHandler btnPassWordUpdate.Click, AddressOf btnPassWordUpdate_Click
        detailsPanel.Children.Add(btnPassWordUpdate)

        btnDelete = New Button With {.Content = "Delete"}
        AddHandler btnDelete.Click, AddressOf btnDelete_Click
        detailsPanel.Children.Add(btnDelete)

        sep2 = New Border()
        detailsPanel.Children.Add(sep2)

        btnUpdate = New Button With {.Content = "Update"}
        AddHandler btnUpdate.Click, AddressOf btnUpdate_Click
        detailsPanel.Children.Add(btnUpdate)

        sep1 = New Border()
        detailsPanel.Children.Add(sep1)

        btnSaveNew = New Button With {.Content = "Save New"}
        AddHandler btnSaveNew.Click, AddressOf btnSaveNew_Click
        detailsPanel.Children.Add(btnSaveNew)

        btnVerifyAccNameUnique = New Button With {.Content = "Check Name"}
        AddHandler btnVerifyAccNameUnique.Click, AddressOf btnVerifyAccNameUnique_Click
        detailsPanel.Children.Add(btnVerifyAccNameUnique)

        ' Addresses tab
        TabPageAddresses = New TabItem With {.Name = "TabPageAddresses", .Header = "Addresses"}
        TabControl1.Items.Add(TabPageAddresses)

        Dim addressesPanel As New StackPanel()
        TabPageAddresses.Content = addressesPanel

        lblInvoiceAdr = New TextBlock()
        AddHandler lblInvoiceAdr.MouseUp, AddressOf btnModifyInvoice_MouseUp
        AddHandler lblInvoiceAdr.MouseEnter, AddressOf MouseEnter_HyperLinkUnderline
        AddHandler lblInvoiceAdr.MouseLeave, AddressOf MouseLeave_HyperLinkUnderline
        addressesPanel.Children.Add(lblInvoiceAdr)

        txtInvoiceAddress = New TextBox()
        addressesPanel.Children.Add(txtInvoiceAddress)

        lblShippingAdr = New TextBlock()
        AddHandler lblShippingAdr.MouseUp, AddressOf btnModifyShipTo_MouseUp
        AddHandler lblShippingAdr.MouseEnter, AddressOf MouseEnter_HyperLinkUnderline
        AddHandler lblShippingAdr.MouseLeave, AddressOf MouseLeave_HyperLinkUnderline
        addressesPanel.Children.Add(lblShippingAdr)

        cmbAddressIndexShip = New ComboBox()
        AddHandler cmbAddressIndexShip.SelectionChanged, AddressOf cmbAddressIndexShip_SelectionChanged
        addressesPanel.Children.Add(cmbAddressIndexShip)

        Dim btnDefaultShipAddress As New Button With {.Content = "Make Default Ship Address"}
        AddHandler btnDefaultShipAddress.Click, AddressOf Click_DefaultShippAddressUpdate
        addressesPanel.Children.Add(btnDefaultShipAddress)

        txtShipAddress = New TextBox()
        addressesPanel.Children.Add(txtShipAddress)

        Dim lblPurchasing As New TextBlock With {.Text = "Purchasing address"}
        AddHandler lblPurchasing.MouseUp, AddressOf btnModifyPurchasing_MouseUp
        AddHandler lblPurchasing.MouseEnter, AddressOf MouseEnter_HyperLinkUnderline
        AddHandler lblPurchasing.MouseLeave, AddressOf MouseLeave_HyperLinkUnderline
        addressesPanel.Children.Add(lblPurchasing)

        txtPurchasing = New TextBox()
        addressesPanel.Children.Add(txtPurchasing)

        Dim lblSales As New TextBlock With {.Text = "Sales address"}
        AddHandler lblSales.MouseUp, AddressOf btnModifySales_MouseUp
        AddHandler lblSales.MouseEnter, AddressOf MouseEnter_HyperLinkUnderline
        AddHandler lblSales.MouseLeave, AddressOf MouseLeave_HyperLinkUnderline
        addressesPanel.Children.Add(lblSales)

        txtSales = New TextBox()
        addressesPanel.Children.Add(txtSales)

        ' Price list tab
        TabPagePriceList = New TabItem With {.Name = "TabPagePriceList", .Header = "Price List"}
        TabControl1.Items.Add(TabPagePriceList)

        Dim priceListPanel As New DockPanel()
        TabPagePriceList.Content = priceListPanel

        Dim priceToolBarPanel As New StackPanel With {.Orientation = Orientation.Horizontal}
        DockPanel.SetDock(priceToolBarPanel, Dock.Top)
        priceListPanel.Children.Add(priceToolBarPanel)

        btnDeleteAllPrices = New Button With {.Content = "Delete All"}
        AddHandler btnDeleteAllPrices.Click, AddressOf btnDeleteAllPrices_Click
        priceToolBarPanel.Children.Add(btnDeleteAllPrices)

        btnImportFile = New Button With {.Content = "Import"}
        AddHandler btnImportFile.Click, AddressOf btnImportFile_Click
        priceToolBarPanel.Children.Add(btnImportFile)

        btnValidate = New Button With {.Content = "Validate"}
        AddHandler btnValidate.Click, AddressOf btnValidateAll_Click
        priceToolBarPanel.Children.Add(btnValidate)

        btnImportSave = New Button With {.Content = "Save Import"}
        AddHandler btnImportSave.Click, AddressOf btnImportSave_Click
        priceToolBarPanel.Children.Add(btnImportSave)

        btnViewAdditionalSearch = New Button With {.Content = "Search"}
        AddHandler btnViewAdditionalSearch.Click, AddressOf btnViewAdditionalSearch_Click
        priceToolBarPanel.Children.Add(btnViewAdditionalSearch)

        txtNewItem = New TextBox With {.MinWidth = 120}
        AddHandler txtNewItem.KeyDown, AddressOf txtNewItem_Keydown
        priceToolBarPanel.Children.Add(txtNewItem)

        Dim btnGoItemAdd As New Button With {.Content = "Add"}
        AddHandler btnGoItemAdd.Click, AddressOf btnGoItemAdd_Click
        priceToolBarPanel.Children.Add(btnGoItemAdd)

        dgCatalog = New Grid()
        priceListPanel.Children.Add(dgCatalog)

        ' Graph tab
        TabPageGraph = New TabItem With {.Name = "TabPageGraph", .Header = "Charts"}
        TabControl1.Items.Add(TabPageGraph)

        Dim graphPanel As New DockPanel()
        TabPageGraph.Content = graphPanel

        Dim chartToolBarPanel As New StackPanel With {.Orientation = Orientation.Horizontal}
        DockPanel.SetDock(chartToolBarPanel, Dock.Top)
        graphPanel.Children.Add(chartToolBarPanel)

        chk6Months = New CheckBox()
        AddHandler chk6Months.Click, AddressOf chk6Months_Click
        chartToolBarPanel.Children.Add(chk6Months)

        DatePickerTransactionChart = New DatePicker()
        AddHandler DatePickerTransactionChart.SelectedDateChanged, AddressOf DatePickerTransactionChart_SelectedDateChanged
        chartToolBarPanel.Children.Add(DatePickerTransactionChart)

        btnPreviousDayChart = New Button With {.Content = "<"}
        AddHandler btnPreviousDayChart.Click, AddressOf btnPreviousDayChart_Click
        chartToolBarPanel.Children.Add(btnPreviousDayChart)

        btnNextDayChart = New Button With {.Content = ">"}
        AddHandler btnNextDayChart.Click, AddressOf btnNextDayChart_Click
        chartToolBarPanel.Children.Add(btnNextDayChart)

        cmbChartReport = New ComboBox()
        AddHandler cmbChartReport.SelectionChanged, AddressOf cmbChartReport_SelectionChanged
        chartToolBarPanel.Children.Add(cmbChartReport)

        chart1 = New Chart()
        graphPanel.Children.Add(chart1)

        Dim chartMenu As New ContextMenu()
        chart1.ContextMenu = chartMenu

        Dim mnuChartCopy As New MenuItem With {.Header = "Copy Chart"}
        AddHandler mnuChartCopy.Click, AddressOf Click_chartCopyToClipBoard
        chartMenu.Items.Add(mnuChartCopy)

        Dim mnuChartDataCopy As New MenuItem With {.Header = "Copy Chart Data"}
        AddHandler mnuChartDataCopy.Click, AddressOf Click_chartDataCopyToClipBoard
        chartMenu.Items.Add(mnuChartDataCopy)

        Dim chartTitlePanel As New StackPanel()
        chart1.Title = chartTitlePanel

        txtChart1Title = New TextBlock()
        chartTitlePanel.Children.Add(txtChart1Title)

        txtChartSubTitle = New TextBlock()
        chartTitlePanel.Children.Add(txtChartSubTitle)

        ' Paging
        Dim pagingPanel As New StackPanel With {.Orientation = Orientation.Horizontal}
        Grid.SetRow(pagingPanel, 3)
        layoutRoot.Children.Add(pagingPanel)

        txtRowCount = New TextBlock()
        pagingPanel.Children.Add(txtRowCount)

        txtPrevious = New TextBlock()
        pagingPanel.Children.Add(txtPrevious)

        hypPrevious = New Hyperlink(New Run("Previous"))
        AddHandler hypPrevious.Click, AddressOf hypPrevious_Click
        txtPrevious.Inlines.Add(hypPrevious)

        lblCurrentPage = New TextBox()
        AddHandler lblCurrentPage.KeyDown, AddressOf lblCurrentPage_KeyDown
        pagingPanel.Children.Add(lblCurrentPage)

        lblOF = New TextBlock With {.Text = " of "}
        pagingPanel.Children.Add(lblOF)

        lblPageCount = New TextBlock()
        AddHandler lblPageCount.MouseUp, AddressOf MouseUp_NavEndPage
        AddHandler lblPageCount.MouseEnter, AddressOf MouseEnter_HyperLinkUnderline
        AddHandler lblPageCount.MouseLeave, AddressOf MouseLeave_HyperLinkUnderline
        pagingPanel.Children.Add(lblPageCount)

        txtNext = New TextBlock()
        pagingPanel.Children.Add(txtNext)

        hypNext = New Hyperlink(New Run("Next"))
        AddHandler hypNext.Click, AddressOf hypNext_Click
        txtNext.Inlines.Add(hypNext)

        Me.Content = layoutRoot
    End Sub

End Class
