' Shows and edits one company's settings, addresses, default document texts and logo on a
' navigation page, using channels from ChannelFactoryC for every server call. Page_Loaded fetches
' the company record into dtBse, shows it through the page DataContext, and binds controls two-way
' by column name, so typing edits the row directly and HasUpdatedRow can ask about unsaved changes
' before navigating away. Each tab loads its own data when it is selected, through loadPage. Each
' save sends the control values to the server, then copies them into My.Settings and marks dtBse
' unchanged. Option Compare Text makes every string comparison here case-insensitive, including
' the tab-name checks and the file-extension checks.
Option Compare Text

Imports System.ServiceModel
Imports System.ComponentModel
Imports System.IO
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports System.Windows.Documents
Imports pelrirex
Imports gartara
Imports gartara.serviceDataContracts
Imports Microsoft.Win32
Imports Microsoft.Practices.EnterpriseLibrary.Caching
Imports valrevio.UserPermissions

Partial Public Class CompanySettingsPage

    ''' <summary>
    ''' Company addresses as last loaded. An empty table means "not loaded yet", so loadAddress
    ''' fetches again only after a caller has cleared it.
    ''' </summary>
    Private dtAddress As New DataTable
    ''' <summary>
    ''' Company record from loadDetails. The code reads and writes row 0 only, and the page
    ''' DataContext is this table's DefaultView.
    ''' </summary>
    Dim dtBse As New DataTable
    ''' <summary>
    ''' lp, pc and pt are reset by printAddresses and BeginPrint. printAddresses_PrintPage uses lp
    ''' as the next dtAddress row to draw, pc as the count of pages drawn, and pt as the page total,
    ''' which it computes once.
    ''' </summary>
    Private lp As Integer
    Private pc As Integer
    Private pt As Integer
    ''' <summary>
    ''' lf is set to 0 while the shipping combo is refilled or reselected. It is also 0 before
    ''' Page_Loaded ends. While it is 0, TabControlCompany_SelectionChanged and
    ''' cmbAddressIndexShip_SelectionChanged return at once.
    ''' </summary>
    Private lf As Integer
    ''' <summary>
    ''' False while the last loadBse call failed. An empty dtBse then does not mean that no company
    ''' exists.
    ''' </summary>
    Private bseLoaded As Boolean

    Sub New()
        KeepAlive = False      ' required to prevent communications error during site config update from the page end
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' The order matters here. The combo item list must exist before bindStockVal ties its
    ''' SelectedValue to the record. The record must load before bindings are made. AcceptChanges
    ''' must follow binding, so that values pushed by the bindings do not count as user edits.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)

        KeepAlive = False
        'status bar
        statBarSettings()
        'load stock valuation types
        loadStockValTypes()
        'load base record -contains vat methods and str based id's for other linked tables
        loadBse()
        'bind the company settings 
        If bseLoaded Then detailsBindings(dtBse)
        ' Marks every row Unchanged, so that HasUpdatedRow sees Modified only after a user edit.
        dtBse.AcceptChanges()

        ' A company already exists, so the create-company controls are locked. With no row, the
        ' insert button is enabled only if the load succeeded, because an empty table after a
        ' failed load does not mean there is no company.
        If dtBse.Rows.Count > 0 Then
            btnCompanyInsert.IsEnabled = False
            txtEntityName.IsReadOnly = True
        Else
            btnCompanyInsert.IsEnabled = bseLoaded
        End If

        ' From here on, tab changes load their pages.
        lf = 1

        txtEntityNameUpdate.SelectionLength = 0
        ' Copies the bound company name into the create field, which Page_Loaded made read-only
        ' when a company exists.
        txtEntityName.Text = txtEntityNameUpdate.Text

        toolTips()              ' General Tooltips

        ' The service is kept in a field so that Page_UnLoaded removes the handler from the same
        ' instance it was added to.
        m_navigationService = NavigationService
        AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating

    End Sub
    ''' <summary>
    ''' Resets the label tooltips. btnSaveUpdates_Click calls it again before validation to restore
    ''' them.
    ''' </summary>
    Private Sub toolTips()

        lblCompanyName.ToolTip = "Updateable"
        lblAccountYearStart.ToolTip = "Required"
        lblStock.ToolTip = "Required - default method AVG"

    End Sub
    ''' <summary>
    ''' SelectionChanged bubbles. Marking it handled keeps a combo inside the tab control from
    ''' reaching TabControlCompany_SelectionChanged, which would reload the current tab. The other
    ''' empty handlers below do the same for their controls.
    ''' </summary>
    Private Sub cmbOrderPolicy_SelectedChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' The combo's SelectedValue is the CodeID column of the shared StockValCodes table.
    ''' bindStockVal matches that value against the record's ValMethodID, so both must use the same
    ''' codes.
    ''' </summary>
    Private Sub loadStockValTypes()

        'load stock asset valuation type  
        cmbStockValMethod.SelectedValuePath = "CodeID"
        cmbStockValMethod.DisplayMemberPath = "Label"
        cmbStockValMethod.ItemsSource = Functions1.StockValCodes.DefaultView

    End Sub
    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub
    Private Sub cmbPickNoteBarCode_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Status bar text comes from the user, role, host and application-type values held in settings
    ''' and caches. No server call is made here.
    ''' </summary>
    Private Sub statBarSettings()

        'user name in status bar
        lblStatusUser.Text = "User: " + My.Settings.UserName + " - " + UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"

        txtHostName.Text = My.Settings.ipAddress.ToString + " " + My.Settings.hostName.ToString

        'specific status information
        lblStatus.Text = ""

        imgStatusBarAppType.Stretch = Media.Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18()
        imgStatusBarAppType.ToolTip = StringsSrv.AppType()

    End Sub
    ''' <summary>
    ''' Goes back in the journal when possible, otherwise to a new DashboardPage. Either way,
    ''' NavigationService_Navigating runs first and can cancel.
    ''' </summary>
    Private Sub mnuClose_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        If (Me.NavigationService.CanGoBack) Then
            Me.NavigationService.GoBack()
        Else
            NavigationService.GetNavigationService(Me).Navigate(New DashboardPage)
        End If

    End Sub
    Private Sub mnuExit_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub
    Private Sub mnuAdminHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub mnuAdminAbout_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim oForm As frmAbout
        oForm = New frmAbout
        oForm.Show()
    End Sub
    Private Sub btnHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    ''' <summary>
    ''' Opens the manual at the company index, titled with this page's title, as a non-modal window.
    ''' </summary>
    Private Sub getHelpFile()
        Dim oForm As ManualWindow
        oForm = New ManualWindow(UserManual.CompanyIndex, Me.WindowTitle)
        oForm.WindowStartupLocation = WindowStartupLocation.CenterScreen
        oForm.Show()
    End Sub
    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New DashboardPage)
    End Sub
    Private m_navigationService As NavigationService

    ''' <summary>
    ''' Runs on every navigation away from this page. It cancels the navigation only when
    ''' HasUpdatedRow returns Cancel, that is, when the user declined to leave unsaved edits.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs)

        If HasUpdatedRow() = System.Windows.MessageBoxResult.Cancel Then
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Only row 0 is checked. Because the bindings use PropertyChanged, one keystroke in a bound
    ''' control makes the row Modified. The method returns OK when there are no edits or when the
    ''' user accepts losing them.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult

        If dtBse.Rows.Count > 0 Then
            Dim i As Integer = 0
            If dtBse.Rows(i).RowState = DataRowState.Modified Then
                Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl(), Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            End If
        End If
        Return MessageBoxResult.OK

    End Function
    ''' <summary>
    ''' Flushes the shared caches, then reloads the record and rebinds only if the reload succeeded.
    ''' It then reruns loadPage for the selected tab. Addresses are not cleared, so the addresses
    ''' tab shows the table already held.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        KeepAlive = False
        AttributeCache.flushAllCaches()
        AttributeCache.flushAppLabels()
        AttributeCache.flushItemImages()
        If loadBse() Then detailsBindings(dtBse)
        Dim oItem As System.Windows.Controls.TabItem = CType(TabControlCompany.SelectedItem, System.Windows.Controls.TabItem)
        loadPage(oItem.Name.ToString)

    End Sub
    ''' <summary>
    ''' Returns True and sets bseLoaded only when loadDetails and Close both succeed. On any
    ''' exception the channel is aborted, the error is logged without being rethrown, and bseLoaded
    ''' becomes False.
    ''' </summary>
    Private Function loadBse() As Boolean
        ' load settings
        Dim oCompanyChannel As ICompany = Nothing
        Try
            ' Clearing first means the controls show nothing, rather than the previous table, if
            ' the call below throws.
            DataContext = Nothing
            oCompanyChannel = ChannelFactoryC.CreateChannel()
            dtBse = oCompanyChannel.loadDetails(My.Settings.AccountID, My.Settings.UserID, m_UserS)
            DataContext = dtBse.DefaultView
            ' The same pattern is used for every channel in this file: Close after success, Abort
            ' in the catch. Close on a faulted channel can throw, and Abort cannot.
            CType(oCompanyChannel, ICommunicationObject).Close()
            bseLoaded = True
            Return True
        Catch ex As Exception
            If oCompanyChannel IsNot Nothing Then CType(oCompanyChannel, ICommunicationObject).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Company Details"), ex, False)
            bseLoaded = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ignored while lf is 0, which covers selection events raised before Page_Loaded finishes and
    ''' while the address combo is refilled. Otherwise it sets the status from the tab header and
    ''' loads the tab by its Name.
    ''' </summary>
    Private Sub TabControlCompany_SelectionChanged(sender As Object, e As RoutedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If
        TabControlCompany.Focus()

        Dim oItem As System.Windows.Controls.TabItem = CType(TabControlCompany.SelectedItem, System.Windows.Controls.TabItem)
        lblStatus.Text = "Update " & oItem.Header.ToString
        loadPage(oItem.Name.ToString)
        e.Handled = True

    End Sub
    ''' <summary>
    ''' Dispatches on the tab's Name, compared without case. A name that matches none of the checks
    ''' changes nothing.
    ''' </summary>
    Private Sub loadPage(ByVal tabName As String)

        ' Company datails

        If tabName = "TabPageCompanyDetails" Then

            txtEntityNameUpdate.Focus()
            txtEntityNameUpdate.SelectionLength = 0

            If dtBse.Rows.Count > 0 Then
                ' Shows the server's LastUpdated value. btnSaveUpdates_Click overwrites that value
                ' locally with Now after a successful save.
                lblStatus.Text = "Last Updated: " + dtBse.Rows(0).Item("LastUpdated")
            Else
                lblStatus.Text = "No Company Found"
            End If

        End If

        ' Addresses

        If tabName = "TabPageAddresses" Then
            loadAddress()
        End If

        ' Default text settings

        If tabName = "TabPageText" Then
            lblStatus.Text = "Default Text"
        End If

        ' Default text settings

        If tabName = "TabPageText2" Then
            lblStatus.Text = "Default Text"
        End If

        ' Default logo settings
        If tabName = "TabPageLogo" Then
            loadLogo()
        End If

        ' Company Setup

        If tabName = "InitialCompanySetup" Then

            ' Shows the current machine region's country and currency. btnCompanyInsert_Click
            ' sends these same three RegionInfo values when it creates the company.
            txtCurrentRegion.Text = "Country: " & System.Globalization.RegionInfo.CurrentRegion.DisplayName & "   Currency: " & System.Globalization.RegionInfo.CurrentRegion.CurrencyEnglishName & "  (" & System.Globalization.RegionInfo.CurrentRegion.CurrencySymbol & ")"
            txtCurrentRegion.ToolTip = "Country and Currency"

            ' An existing company keeps insert disabled. With none, insert follows bseLoaded
            ' again, so a successful refresh can enable it.
            If dtBse.Rows.Count > 0 Then
                lblStatus.Text = "Save Company Disabled"
            Else
                btnCompanyInsert.IsEnabled = bseLoaded
                lblStatus.Text = "New Company Create"
            End If

            txtEntityName.Focus()
            txtEntityName.SelectionLength = 0
        End If

    End Sub

    ''' <summary>
    ''' Detaches the Navigating handler. If it stayed attached, the service would keep this page
    ''' alive and prompt on its behalf.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub
    Private Sub hyper_UsersIndexPage(sender As Object, e As System.Windows.RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New RolePermissionsPage)
    End Sub
    Private Sub hyper_SettingsPage(sender As Object, e As System.Windows.RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New SettingsPage)
    End Sub
    Private Sub cmbBalance_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub
    Private Sub cmbStockValMethod_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' With a record, every control is bound two-way to row 0 through the DataContext view. Without
    ''' one, the company identity in My.Settings is reset, and the text boxes are filled from
    ''' settings unbound. AccountID 0 then stops the address edit buttons.
    ''' </summary>
    Private Sub detailsBindings(dt As DataTable)

        If dt.Rows.Count > 0 Then
            bindAccountNameText()
            bindSalesInvoiceText()
            bindSalesInvoiceText2()
            bindPurchaseOrderText()
            bindPurchaseOrderText2()
            bindCatalogShippingText()
            bindQuotationText1()
            bindInvoiceShip()
            bindInvoiceRec()
            bindBalBrackets()
            bindCatalogImagePath()
            bindMassUnit()
            binddimUnit()
            bindStockVal()
            bindWbsite()
            bindVatNo()
            bindRegNo()
            bindRecordZeroTax()
            bindingInstalledDate()
            bindAlwaysBackOrder()
            bindImageDatabase()

            txtEntityNameUpdate.Background = Brushes.White
            txtEntityName.Background = Brushes.Gray

            txtEntityNameUpdate.ToolTip = "Current Company"
            btnSaveUpdates.IsEnabled = True

        Else
            ' These settings are changed in memory here but not saved.
            My.Settings.CurrencySymbol = ""
            My.Settings.CurrencyID = 0
            My.Settings.AccountName = ""
            My.Settings.AccountID = 0

            ' Default text settings , use the setting file - which has been updated to database values
            txtSalesInvoiceText.Text = My.Settings.SalesInvoiceText
            txtSalesInvoiceText2.Text = My.Settings.SalesInvoiceText2
            txtPurchaseOrderText.Text = My.Settings.PurchaseOrderText
            txtPurchaseOrderText2.Text = My.Settings.PurchaseOrderText2
            txtQuotationDetails1.Text = My.Settings.QuotationText1
            txtCatalogShippingText1.Text = My.Settings.CatalogShippingText
            btnSaveUpdates.IsEnabled = False

        End If

    End Sub

    ''' <summary>
    ''' Two-way binding of the picker's SelectedDate to FiscalYear. NotifyOnSourceUpdated raises
    ''' SourceUpdated each time the picker writes back to the row.
    ''' </summary>
    Private Sub bindingInstalledDate()
        'bind the fiscal year end
        Dim pick As New Binding("FiscalYear")
        pick.Mode = BindingMode.TwoWay
        pick.NotifyOnSourceUpdated = True
        pick.UpdateSourceTrigger = System.Windows.Data.UpdateSourceTrigger.PropertyChanged
        Me.DatePickerFiscalYear.SetBinding(DatePicker.SelectedDateProperty, pick)
    End Sub
    ''' <summary>
    ''' Each bind method follows one pattern. The path names a dtBse column, resolved against the
    ''' DataView in DataContext, and PropertyChanged pushes every change into row 0 at once. That is
    ''' what makes HasUpdatedRow prompt.
    ''' </summary>
    Private Sub bindAccountNameText()
        Dim accName As New Binding("AccountName")
        accName.Mode = BindingMode.TwoWay
        accName.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.txtEntityNameUpdate.SetBinding(TextBox.TextProperty, accName)      'should be the same as currently selected
    End Sub
    Private Sub bindSalesInvoiceText()
        Dim tx As New Binding("SalesInvoiceText")
        tx.Mode = BindingMode.TwoWay
        tx.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.txtSalesInvoiceText.SetBinding(TextBox.TextProperty, tx)      'should be the same as currently selected
    End Sub
    Private Sub bindSalesInvoiceText2()
        Dim tx As New Binding("SalesInvoiceText2")
        tx.Mode = BindingMode.TwoWay
        tx.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.txtSalesInvoiceText2.SetBinding(TextBox.TextProperty, tx)      'should be the same as currently selected
    End Sub
    Private Sub bindPurchaseOrderText()
        Dim tx As New Binding("PurchaseOrderText")
        tx.Mode = BindingMode.TwoWay
        tx.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.txtPurchaseOrderText.SetBinding(TextBox.TextProperty, tx)      'should be the same as currently selected
    End Sub
    Private Sub bindPurchaseOrderText2()
        Dim tx As New Binding("PurchaseOrderText2")
        tx.Mode = BindingMode.TwoWay
        tx.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.txtPurchaseOrderText2.SetBinding(TextBox.TextProperty, tx)      'should be the same as currently selected
    End Sub
    Private Sub bindQuotationText1()
        Dim tx As New Binding("QuotationText1")
        tx.Mode = BindingMode.TwoWay
        tx.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.txtQuotationDetails1.SetBinding(TextBox.TextProperty, tx)      'should be the same as currently selected
    End Sub
    Private Sub bindCatalogShippingText()
        Dim tx As New Binding("CatalogShippingText")
        tx.Mode = BindingMode.TwoWay
        tx.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.txtCatalogShippingText1.SetBinding(TextBox.TextProperty, tx)      'should be the same as currently selected
    End Sub

    ''' <summary>
    ''' OrderPolicy is stored as the selected position, so the order of the combo's items decides
    ''' what each stored number means.
    ''' </summary>
    Private Sub bindAlwaysBackOrder()
        Dim comboCountry As New Binding("OrderPolicy")
        comboCountry.Mode = BindingMode.TwoWay
        comboCountry.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.cmbOrderPolicy.SetBinding(Primitives.Selector.SelectedIndexProperty, comboCountry)      'should be the same as currently selected
    End Sub
    Private Sub bindInvoiceShip()
        Dim box As New Binding("InvoiceShip")
        box.Mode = BindingMode.TwoWay
        box.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.chkInvoiceShip.SetBinding(Primitives.ToggleButton.IsCheckedProperty, box)      'should be the same as currently selected
    End Sub
    Private Sub bindInvoiceRec()
        Dim box As New Binding("InvoiceRec")
        box.Mode = BindingMode.TwoWay
        box.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.chkInvoiceRec.SetBinding(Primitives.ToggleButton.IsCheckedProperty, box)      'should be the same as currently selected
    End Sub
    Private Sub bindImageDatabase()
        Dim box As New Binding("ImageDatabase")
        box.Mode = BindingMode.TwoWay
        box.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.chkImageToDataBase.SetBinding(Primitives.ToggleButton.IsCheckedProperty, box)      'should be the same as currently selected
    End Sub
    Private Sub bindRecordZeroTax()
        Dim box As New Binding("RecordZeroTax")
        box.Mode = BindingMode.TwoWay
        box.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.chkZeroTaxable.SetBinding(Primitives.ToggleButton.IsCheckedProperty, box)      'should be the same as currently selected
    End Sub
    ''' <summary>
    ''' BalBrackets is also stored as a position in cmbBalance's item list, so reordering those
    ''' items changes what saved values select.
    ''' </summary>
    Private Sub bindBalBrackets()
        Dim box As New Binding("BalBrackets")
        box.Mode = BindingMode.TwoWay
        box.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.cmbBalance.SetBinding(Primitives.Selector.SelectedIndexProperty, box)      'should be the same as currently selected
    End Sub
    ''' <summary>
    ''' Binds lblImagePath's text to CatalogImagePath. runNavigateImagePathFolderSDLGMouseUp writes
    ''' a chosen folder into the same text, which reaches the row through this binding.
    ''' </summary>
    Private Sub bindCatalogImagePath()
        Dim txt As New Binding("CatalogImagePath")
        txt.Mode = BindingMode.TwoWay
        txt.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.lblImagePath.SetBinding(TextBox.TextProperty, txt)      'should be the same as currently selected
    End Sub
    Private Sub bindMassUnit()
        Dim txt As New Binding("massUnit")
        txt.Mode = BindingMode.TwoWay
        txt.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.txtWeight.SetBinding(TextBox.TextProperty, txt)      'should be the same as currently selected
    End Sub
    Private Sub binddimUnit()
        Dim txt As New Binding("dimensionUnit")
        txt.Mode = BindingMode.TwoWay
        txt.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.txtDimensionUnit.SetBinding(TextBox.TextProperty, txt)      'should be the same as currently selected
    End Sub
    ''' <summary>
    ''' Binds by value, not by index. The record's ValMethodID selects the item whose CodeID is
    ''' equal to it, and a value with no matching item leaves SelectedIndex at -1, which
    ''' btnSaveUpdates_Click rejects.
    ''' </summary>
    Private Sub bindStockVal()
        'bind the company settings 
        Dim tx As New Binding("ValMethodID")
        tx.Mode = BindingMode.TwoWay
        tx.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.cmbStockValMethod.SetBinding(Primitives.Selector.SelectedValueProperty, tx)      'should be the same as currently selected
    End Sub
    Private Sub bindWbsite()
        Dim txt As New Binding("WebSite")
        txt.Mode = BindingMode.TwoWay
        txt.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.txtWebsite.SetBinding(TextBox.TextProperty, txt)      'should be the same as currently selected
    End Sub
    Private Sub bindVatNo()
        Dim txt As New Binding("VatNo")
        txt.Mode = BindingMode.TwoWay
        txt.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.txtVatNo.SetBinding(TextBox.TextProperty, txt)      'should be the same as currently selected
    End Sub
    Private Sub bindRegNo()
        Dim txt As New Binding("RegistrationNo")
        txt.Mode = BindingMode.TwoWay
        txt.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.txtRegistrationNo.SetBinding(TextBox.TextProperty, txt)      'should be the same as currently selected
    End Sub
    ''' <summary>
    ''' Only an OK result replaces the path. Cancel leaves the current path as it is.
    ''' </summary>
    Private Sub runNavigateImagePathFolderSDLGMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim dlg As New System.Windows.Forms.FolderBrowserDialog
        If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            lblImagePath.Text = dlg.SelectedPath
        End If
    End Sub
    ''' <summary>
    ''' Steps in order: CompanySettingsUpdate must return True, a company row must exist, the
    ''' highlights are reset, required fields are checked, and only then does the server update run.
    ''' A failed check marks the field yellow with a tooltip and sends nothing.
    ''' </summary>
    Private Sub btnSaveUpdates_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        If CompanySettingsUpdate() = False Then
            Exit Sub
        End If

        If dtBse.Rows.Count = 0 Then
            MessageBox.Show("Company must be defined", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        toolTips()          ' optional allowables

        ' Clears yellow marks left by an earlier failed save before the checks run again.
        txtEntityNameUpdate.Background = Brushes.White
        txtWebsite.Background = Brushes.White
        txtWebsite.ToolTip = ""
        DatePickerFiscalYear.Background = Brushes.White
        cmbStockValMethod.Background = Brushes.White

        Dim ok As Boolean = True

        ' -1 means the record's ValMethodID matched no CodeID, or nothing was chosen.
        If cmbStockValMethod.SelectedIndex < 0 Then
            cmbStockValMethod.ToolTip = "A stock valuation method must be selected"
            cmbStockValMethod.Background = Brushes.Yellow
            ok = False
        End If

        If txtEntityNameUpdate.Text = "" Then
            txtEntityNameUpdate.ToolTip = "The company name must not be blank."
            txtEntityNameUpdate.Background = Brushes.Yellow
            ok = False
        End If
        If ok Then
            Dim oCompanyChannel As ICompany = Nothing
            Try
                Cursor = Cursors.Wait
                Dim fydate As New DateTime
                Dim dt As New glData
                ' Only the day and month are taken from the picker. They are combined with the
                ' current year at 23:59:59 and written back to the picker. A day that does not
                ' exist in the current year, such as the 29th of the second month in a non-leap
                ' year, makes the constructor throw, and the catch logs it. An empty picker fails
                ' in the same way on .Value.
                fydate = New DateTime(Now.Year, DatePickerFiscalYear.SelectedDate.Value.Month, DatePickerFiscalYear.SelectedDate.Value.Day, 23, 59, 59)
                DatePickerFiscalYear.SelectedDate = fydate
                dt.fromDate = fydate
                oCompanyChannel = ChannelFactoryC.CreateChannel()
                ' Sends each value as shown in its control. cmbBalance and cmbOrderPolicy send
                ' their positions, the stock method sends its CodeID, and checkboxes send False
                ' when unchecked. The returned integer is 0 when the server did not apply the
                ' change.
                Dim i As Integer = oCompanyChannel.cmpUpdate(My.Settings.AccountID,
                                       txtEntityNameUpdate.Text, txtRegistrationNo.Text, txtVatNo.Text,
                                           dt, CInt(cmbStockValMethod.SelectedValue),
                                            lblImagePath.Text, txtWebsite.Text, txtWeight.Text,
                                                CBool(chkInvoiceShip.IsChecked), CBool(chkInvoiceRec.IsChecked),
                                                    cmbBalance.SelectedIndex, txtDimensionUnit.Text,
                                                        cmbOrderPolicy.SelectedIndex, CBool(chkZeroTaxable.IsChecked),
                                                            CBool(chkImageToDataBase.IsChecked), My.Settings.UserID, m_UserS)

                CType(oCompanyChannel, ICommunicationObject).Close()
                ' Nothing is copied locally on a server failure, and the row stays Modified, so
                ' leaving the page still prompts.
                If i = 0 Then
                    lblStatus.Text = StringsE.TrnFailedAtServer()
                    Cursor = Cursors.Arrow
                    Exit Sub
                Else
                    ' Copies the saved values into My.Settings and persists them, so other pages
                    ' read the new values without another server call.
                    My.Settings.AccountName = txtEntityNameUpdate.Text
                    My.Settings.RegNo = txtRegistrationNo.Text
                    My.Settings.VatNo = txtVatNo.Text
                    My.Settings.FiscalYrEnd = DatePickerFiscalYear.SelectedDate
                    My.Settings.CatalogImagePath = lblImagePath.Text
                    My.Settings.Website = txtWebsite.Text
                    My.Settings.MassUnit = txtWeight.Text
                    My.Settings.InvoiceShip = CBool(chkInvoiceShip.IsChecked)
                    My.Settings.BalBrackets = cmbBalance.SelectedIndex
                    My.Settings.DimensionUnit = txtDimensionUnit.Text
                    My.Settings.OrderPolicy = cmbOrderPolicy.SelectedIndex
                    My.Settings.RecordZeroTax = CBool(chkZeroTaxable.IsChecked)
                    My.Settings.ImageDatabase = CBool(chkImageToDataBase.IsChecked)
                    My.Settings.InvoiceRec = CBool(chkInvoiceRec.IsChecked)
                    My.Settings.Save()
                    txtEntityNameUpdate.Focus()
                    txtEntityNameUpdate.SelectionLength = 0
                    lblStatus.Text = Strings1.RecordUpdated()
                    ' Sets the local LastUpdated for the status line, then accepts all changes so
                    ' that HasUpdatedRow stops prompting.
                    dtBse.Rows(0).Item("LastUpdated") = Now
                    dtBse.AcceptChanges()
                    dtBse.AcceptChanges()
                    Cursor = Cursors.Arrow
                End If
            Catch ex As Exception
                ' On failure the row keeps its edits and stays Modified, and the cursor is
                ' restored before the error is logged.
                If oCompanyChannel IsNot Nothing Then CType(oCompanyChannel, ICommunicationObject).Abort()
                Cursor = Cursors.Arrow
                ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Counter and limit for the quotation text, which allows 750 characters. The label shows 750
    ''' minus the current length, so it can go below zero for a moment before truncation.
    ''' </summary>
    Private Sub txtQuotationDetails1_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)

        lblQuotationText1.Text = "Quotation Text (Characters Remaining " + (750 - txtQuotationDetails1.Text.Length).ToString + ")"

        ' The length string is compared numerically against the limit. For example, a paste giving
        ' 760 characters shows -10, turns the box yellow, and cuts the text to 750 with the caret
        ' at the end. Setting Text raises this handler again, which then shows 0 remaining.
        If (txtQuotationDetails1.Text.Length.ToString()) > 750 Then
            txtQuotationDetails1.ToolTip = "Too many characters"
            txtQuotationDetails1.Background = Brushes.Yellow
            txtQuotationDetails1.Text = txtQuotationDetails1.Text.Substring(0, 750)
            txtQuotationDetails1.SelectionStart = 750
        ElseIf (txtQuotationDetails1.Text.Length.ToString()) < 750 Then
            txtQuotationDetails1.ToolTip = ""
            txtQuotationDetails1.Background = Brushes.White
        End If

    End Sub
    ''' <summary>
    ''' The same counter-and-truncate scheme is used for sales invoice text 1, with a limit of 250.
    ''' Sales text 2 and the shipping text use 125, and both purchase order texts use 250.
    ''' </summary>
    Private Sub txtSalesInvoiceText_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)

        lblSalesText1.Text = "Sales Invoice Text1 (Characters Remaining " + (250 - txtSalesInvoiceText.Text.Length).ToString + ")"

        If (txtSalesInvoiceText.Text.Length.ToString()) > 250 Then
            txtSalesInvoiceText.ToolTip = "Too many characters"
            txtSalesInvoiceText.Background = Brushes.Yellow
            txtSalesInvoiceText.Text = txtSalesInvoiceText.Text.Substring(0, 250)
            txtSalesInvoiceText.SelectionStart = 250
        ElseIf (txtSalesInvoiceText.Text.Length.ToString()) < 250 Then
            txtSalesInvoiceText.ToolTip = ""
            txtSalesInvoiceText.Background = Brushes.White
        End If

    End Sub
    Private Sub txtSalesInvoiceText2_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)

        lblSalesText2.Text = "Sales Invoice Text2 (Characters Remaining " + (125 - txtSalesInvoiceText2.Text.Length).ToString + ")"

        If (txtSalesInvoiceText2.Text.Length.ToString()) > 125 Then
            txtSalesInvoiceText2.ToolTip = "Too many characters"
            txtSalesInvoiceText2.Background = Brushes.Yellow
            txtSalesInvoiceText2.Text = txtSalesInvoiceText2.Text.Substring(0, 125)
            txtSalesInvoiceText2.SelectionStart = 125
        ElseIf (txtSalesInvoiceText2.Text.Length.ToString()) < 125 Then
            txtSalesInvoiceText2.ToolTip = ""
            txtSalesInvoiceText2.Background = Brushes.White
        End If

    End Sub

    Private Sub txtPurchaseOrderText_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)

        lblPurchaseOrderText1.Text = "Purchase Order Text1 (Characters Remaining " + (250 - txtPurchaseOrderText.Text.Length).ToString + ")"

        If (txtPurchaseOrderText.Text.Length.ToString()) > 250 Then
            txtPurchaseOrderText.ToolTip = "Too many characters"
            txtPurchaseOrderText.Background = Brushes.Yellow
            txtPurchaseOrderText.Text = txtPurchaseOrderText.Text.Substring(0, 250)
            txtPurchaseOrderText.SelectionStart = 250
        ElseIf (txtPurchaseOrderText.Text.Length.ToString()) < 250 Then
            txtPurchaseOrderText.ToolTip = ""
            txtPurchaseOrderText.Background = Brushes.White
        End If

    End Sub
    Private Sub txtPurchaseOrderText2_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)

        lblPurchaseOrderText2.Text = "Purchase Order Text2 (Characters Remaining " + (250 - txtPurchaseOrderText2.Text.Length).ToString + ")"

        If (txtPurchaseOrderText2.Text.Length.ToString()) > 250 Then
            txtPurchaseOrderText2.ToolTip = "Too many characters"
            txtPurchaseOrderText2.Background = Brushes.Yellow
            txtPurchaseOrderText2.Text = txtPurchaseOrderText2.Text.Substring(0, 250)
            txtPurchaseOrderText2.SelectionStart = 250
        ElseIf (txtPurchaseOrderText2.Text.Length.ToString()) < 250 Then
            txtPurchaseOrderText2.ToolTip = ""
            txtPurchaseOrderText2.Background = Brushes.White
        End If

    End Sub
    ''' <summary>
    ''' Sends all six default texts in one call. Only after that succeeds are they copied into row 0
    ''' and My.Settings. If updateQuoteDetails throws, nothing local changes and the error is
    ''' logged.
    ''' </summary>
    Private Sub btnUpdateQuotationDetails_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        If CompanySettingsUpdate() = False Then
            Exit Sub
        End If

        If dtBse.Rows.Count = 0 Then
            MessageBox.Show("Company Setup Required", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Try
            Cursor = Cursors.Wait

            updateQuoteDetails()

            dtBse.Rows(0).Item("QuotationText1") = txtQuotationDetails1.Text
            My.Settings.QuotationText1 = txtQuotationDetails1.Text

            dtBse.Rows(0).Item("SalesInvoiceText") = txtSalesInvoiceText.Text
            My.Settings.SalesInvoiceText = txtSalesInvoiceText.Text

            dtBse.Rows(0).Item("SalesInvoiceText2") = txtSalesInvoiceText2.Text
            My.Settings.SalesInvoiceText2 = txtSalesInvoiceText2.Text

            dtBse.Rows(0).Item("PurchaseOrderText") = txtPurchaseOrderText.Text
            My.Settings.PurchaseOrderText = txtPurchaseOrderText.Text

            dtBse.Rows(0).Item("PurchaseOrderText2") = txtPurchaseOrderText2.Text
            My.Settings.PurchaseOrderText2 = txtPurchaseOrderText2.Text

            ' The shipping text has no dtBse column written here. It goes to My.Settings only.
            My.Settings.CatalogShippingText = txtCatalogShippingText1.Text

            ' Accepts the bound edits together with the assignments above, so that HasUpdatedRow
            ' does not prompt for texts that are already saved.
            dtBse.AcceptChanges()
            lblStatus.Text = Strings1.RecordUpdated()
            Cursor = Cursors.Arrow
        Catch ex As Exception
            Cursor = Cursors.Arrow
            Dim msg As String = Me.Title + "  Error - unable to update text"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

    End Sub
    ''' <summary>
    ''' Unlike the other calls, this one creates the channel outside the Try. It aborts and rethrows
    ''' on failure, so btnUpdateQuotationDetails_Click skips its local updates.
    ''' </summary>
    Private Sub updateQuoteDetails()
        Dim oCompanyChannel As ICompany = ChannelFactoryC.CreateChannel()
        Try
            oCompanyChannel.updateCompanyDetailsQuotationText(My.Settings.AccountID, txtQuotationDetails1.Text, txtSalesInvoiceText.Text, txtSalesInvoiceText2.Text, txtPurchaseOrderText.Text, txtPurchaseOrderText2.Text, txtCatalogShippingText1.Text, My.Settings.UserID, m_UserS)
            CType(oCompanyChannel, ICommunicationObject).Close()
        Catch
            CType(oCompanyChannel, ICommunicationObject).Abort()
            Throw
        End Try
    End Sub

    Private Sub txtCatalogShippingText1_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)

        lblCatalogShippingText1.Text = "Catalog / Quotation Shipping Terms Text (Characters Remaining " + (125 - txtCatalogShippingText1.Text.Length).ToString + ")"

        If (txtCatalogShippingText1.Text.Length.ToString()) > 125 Then
            txtCatalogShippingText1.ToolTip = "Too many characters"
            txtCatalogShippingText1.Background = Brushes.Yellow
            txtCatalogShippingText1.Text = txtCatalogShippingText1.Text.Substring(0, 125)
            txtCatalogShippingText1.SelectionStart = 125
        ElseIf (txtCatalogShippingText1.Text.Length.ToString()) < 125 Then
            txtCatalogShippingText1.ToolTip = ""
            txtCatalogShippingText1.Background = Brushes.White
        End If

    End Sub
    ''' <summary>
    ''' Fetches from the database only when dtAddress is empty. Callers clear the table to force a
    ''' fresh fetch. It then fills the invoice, sales and purchasing boxes, and the shipping box and
    ''' combo, from the held table. It returns False after logging any failure.
    ''' </summary>
    Private Function loadAddress() As Boolean
        'load Address SetUp controls

        'Return false when failure to load account names

        lblInvoiceAdr.Text = CLabels.InvoiceToAddress
        lblShippingAdr.Text = CLabels.ShipToAddress

        Try
            ' Column mappings are set only on a fresh table. A cleared table keeps its columns, so
            ' they need no resetting.
            If dtAddress.Rows.Count = 0 Then
                dtAddress = valrevio.Addresses.loadAddressNoCacheDB(ReportEnums.AddressEntities.Company, My.Settings.AccountID)

                dtAddress.Columns("AddressID").ColumnMapping = MappingType.Hidden
                dtAddress.Columns("IsDefault").ColumnMapping = MappingType.Hidden
                dtAddress.Columns("TypeID").ColumnMapping = MappingType.Hidden
                dtAddress.Columns("UseName").ColumnMapping = MappingType.Hidden
            End If

            valrevio.Addresses.ReadType(txtInvoiceAddress, dtAddress, "", False, 0, ReportEnums.AddressTypes.Invoice)
            valrevio.Addresses.ReadType(txtSales, dtAddress, "", False, 0, ReportEnums.AddressTypes.Sales)
            valrevio.Addresses.ReadType(txtPurchasing, dtAddress, "", False, 0, ReportEnums.AddressTypes.Purchasing)

            ' Refilling the shipping combo raises SelectionChanged. lf is 0 during the refill so
            ' that cmbAddressIndexShip_SelectionChanged and the tab handler ignore it.
            lf = 0
            valrevio.Addresses.ShippingSetup(txtShipAddress, cmbAddressIndexShip, dtAddress, "", False)
            lf = 1
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title, "Addresses"), ex, False)
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Finds the dtAddress row whose AddressID equals the selected value and shows that row in the
    ''' shipping box. If no row matches, the box keeps its old text.
    ''' </summary>
    Private Sub cmbAddressIndexShip_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If

        Dim i As Integer
        For i = 0 To dtAddress.Rows.Count - 1
            If dtAddress.Rows(i).Item("AddressID") = cmbAddressIndexShip.SelectedValue Then
                valrevio.Addresses.ReadIndex(txtShipAddress, dtAddress, "", False, i)
                Exit For
            End If
        Next

        e.Handled = True

    End Sub
    ''' <summary>
    ''' AccountID is 0 when no company is loaded (detailsBindings sets it so), and then no address
    ''' can be edited. The dialog is centred on the primary screen and receives a copy of the table,
    ''' so its edits do not touch dtAddress.
    ''' </summary>
    Private Sub btnModifyInvoice_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If My.Settings.AccountID = 0 Then
            Exit Sub
        End If
        Dim frmAddress As New AddressEditWindow
        frmAddress.Top = (SystemParameters.PrimaryScreenHeight - frmAddress.Height) / 2
        frmAddress.Left = (SystemParameters.PrimaryScreenWidth - frmAddress.Width) / 2
        frmAddress.m_AccountID = My.Settings.AccountID
        frmAddress.m_AccountName = My.Settings.AccountName
        frmAddress.dtAddresses = dtAddress.Copy
        frmAddress.AdrIndex = Addresses.getIndex(dtAddress, ReportEnums.AddressTypes.Invoice)
        frmAddress.EntityType = ReportEnums.AddressEntities.Company
        frmAddress.TypeID = 1
        ' Only a confirmed dialog that reports a change clears the table, which makes loadAddress
        ' fetch the saved addresses again.
        If frmAddress.ShowDialog() = True Then
            If frmAddress.isUpdated = True Then
                dtAddress.Clear()
                loadAddress()
            End If
        End If
    End Sub
    Private Sub btnModifyShipTo_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If My.Settings.AccountID = 0 Then
            Exit Sub
        End If
        Dim frmAddress As New AddressEditWindow
        frmAddress.Top = (SystemParameters.PrimaryScreenHeight - frmAddress.Height) / 2
        frmAddress.Left = (SystemParameters.PrimaryScreenWidth - frmAddress.Width) / 2
        frmAddress.m_AccountID = My.Settings.AccountID
        frmAddress.m_AccountName = My.Settings.AccountName
        frmAddress.dtAddresses = dtAddress.Copy
        ' Shipping addresses can be many, so the one to edit is found by the AddressID selected in
        ' the combo, not by type.
        frmAddress.AdrIndex = Addresses.getIndex2(dtAddress, CInt(cmbAddressIndexShip.SelectedValue))
        frmAddress.EntityType = ReportEnums.AddressEntities.Company
        frmAddress.TypeID = ReportEnums.AddressTypes.Shipping
        If frmAddress.ShowDialog() = True Then
            If frmAddress.isUpdated = True Then
                dtAddress.Clear()
                loadAddress()
            End If
        End If
    End Sub
    Private Sub btnModifySales_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If My.Settings.AccountID = 0 Then
            Exit Sub
        End If
        Dim frmAddress As New AddressEditWindow
        frmAddress.Top = (SystemParameters.PrimaryScreenHeight - frmAddress.Height) / 2
        frmAddress.Left = (SystemParameters.PrimaryScreenWidth - frmAddress.Width) / 2
        frmAddress.m_AccountID = My.Settings.AccountID
        frmAddress.m_AccountName = My.Settings.AccountName
        frmAddress.dtAddresses = dtAddress.Copy
        frmAddress.AdrIndex = Addresses.getIndex(dtAddress, ReportEnums.AddressTypes.Sales)
        frmAddress.EntityType = ReportEnums.AddressEntities.Company
        frmAddress.TypeID = 3
        If frmAddress.ShowDialog() = True Then
            If frmAddress.isUpdated = True Then
                dtAddress.Clear()
                loadAddress()
            End If
        End If
    End Sub
    Private Sub btnModifyPurchasing_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If My.Settings.AccountID = 0 Then
            Exit Sub
        End If
        Dim frmAddress As New AddressEditWindow
        frmAddress.Top = (SystemParameters.PrimaryScreenHeight - frmAddress.Height) / 2
        frmAddress.Left = (SystemParameters.PrimaryScreenWidth - frmAddress.Width) / 2
        frmAddress.m_AccountID = My.Settings.AccountID
        frmAddress.m_AccountName = My.Settings.AccountName
        frmAddress.dtAddresses = dtAddress.Copy
        frmAddress.AdrIndex = Addresses.getIndex(dtAddress, ReportEnums.AddressTypes.Purchasing)
        frmAddress.EntityType = ReportEnums.AddressEntities.Company
        frmAddress.TypeID = 2
        If frmAddress.ShowDialog() = True Then
            If frmAddress.isUpdated = True Then
                dtAddress.Clear()
                loadAddress()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Each default checkbox holds its AddressID in Tag. A Tag that does not convert to an integer
    ''' throws here.
    ''' </summary>
    Private Sub Click_DefaultShippAddressUpdate(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim cb As System.Windows.Controls.CheckBox = CType(e.Source, System.Windows.Controls.CheckBox)

        updateDefaultAddress(CInt(cb.Tag))

    End Sub
    ''' <summary>
    ''' On server success it clears the company address cache and the local table, reloads the
    ''' addresses, and reselects the same AddressID with lf at 0, so the selection handler does not
    ''' run. A False result only sets the status text.
    ''' </summary>
    Private Sub updateDefaultAddress(ByVal AddressID As Integer)

        Dim bReturn As Boolean
        Dim oCompanyChannel As ICompany = Nothing
        Try
            Cursor = Cursors.Wait

            oCompanyChannel = ChannelFactoryC.CreateChannel()
            bReturn = oCompanyChannel.address_updateDefault(1, My.Settings.AccountID, AddressID, My.Settings.UserID, m_UserS)
            CType(oCompanyChannel, ICommunicationObject).Close()

            If bReturn = True Then
                AttributeCache.clearCompanyAddressCache()
                dtAddress.Clear()
                loadAddress()
                lf = 0
                cmbAddressIndexShip.SelectedValue = AddressID
                lf = 1
            Else
                lblStatus.Text = StringsE.TrnFailedAtServer()
                Cursor = Cursors.Arrow
                Exit Sub
            End If

            Cursor = Cursors.Arrow
        Catch ex As Exception
            If oCompanyChannel IsNot Nothing Then CType(oCompanyChannel, ICommunicationObject).Abort()
            Cursor = Cursors.Arrow
            Dim msg As String = Me.Title + ",  Error - unable to update"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

    End Sub
    ''' <summary>
    ''' Exports the full held address table, including the columns marked Hidden.
    ''' </summary>
    Private Sub btnExcelDatatableAddresses_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim excl As New ExcelPrintData
        excl.CopyToExcel(dtAddress, "")
    End Sub
    Private Sub btnPrintDatatableAddresses_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        printAddresses()
    End Sub
    ''' <summary>
    ''' Underlines a text block while the mouse is over it. The leave handler below removes the
    ''' underline.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim ss As System.Windows.Controls.TextBlock = CType(e.Source, System.Windows.Controls.TextBlock)
        ss.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim ss As System.Windows.Controls.TextBlock = CType(e.Source, System.Windows.Controls.TextBlock)
        ss.TextDecorations = Nothing
    End Sub
    ''' <summary>
    ''' The preview dialog renders pages through the same PrintPage handler, which moves the
    ''' counters. They are reset again before Print so that the printed copy starts at the first
    ''' row. BeginPrint also resets them at the start of each run.
    ''' </summary>
    Private Sub printAddresses()

        Dim document As New System.Drawing.Printing.PrintDocument
        document.DefaultPageSettings.Landscape = False
        document.DocumentName = "Addresses"
        AddHandler document.BeginPrint, AddressOf BeginPrint
        AddHandler document.PrintPage, AddressOf Me.printAddresses_PrintPage

        Dim ppvw As New VR.PrintPreview.EnhancedPrintPreviewDialog
        ppvw.Document = document
        ppvw.Width = CInt(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65)
        ppvw.Height = CInt(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65)
        ppvw.PrintPreviewControl.Zoom = 1

        Dim dialogResult As System.Windows.Forms.DialogResult = ppvw.ShowDialog()

        If dialogResult = Windows.Forms.DialogResult.OK Then
            lp = 0
            pc = 0
            pt = 0
            document.Print()
        End If
    End Sub
    ''' <summary>
    ''' Runs at the start of each print run, preview or printer, so every run starts at row 0 with
    ''' page count and total unset.
    ''' </summary>
    Private Sub BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
        lp = 0
        pc = 0
        pt = 0
    End Sub
    ''' <summary>
    ''' Draws one page. The first page gets the full title block and later pages a continuation
    ''' heading. As many addresses as fit are then drawn from row lp onwards. Every address takes
    ''' nine title heights: one for its heading line and eight for the address block.
    ''' </summary>
    Private Sub printAddresses_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        Try
            Dim TitleFont As New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Bold)
            Dim smallFont As New System.Drawing.Font("Times New Roman", 10, System.Drawing.FontStyle.Regular)
            Dim reportFont As New System.Drawing.Font("Arial", 9)
            Dim reportFontItalic As New System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Italic)
            Dim reportFontBold As New System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Bold)

            Dim HPosition As Single = e.MarginBounds.Left
            Dim VPosition As Single = e.MarginBounds.Top
            Dim VPosition2 As Decimal
            Dim tWidth As Single
            ' Horizontal centre of the printable area. The Default and DropShip marks on shipping
            ' entries are placed at fixed offsets to its right.
            Dim centerd As Single = e.MarginBounds.Left + (e.MarginBounds.Right - e.MarginBounds.Left) / 2

            Dim hItem As Single = reportFont.GetHeight(e.Graphics)
            Dim hTitle As Single = TitleFont.GetHeight(e.Graphics)
            Dim headerFooter As Single = 0
            Dim footerHeight As Single = 35
            ' Vertical space for one address entry: one heading line plus eight lines for the
            ' block, matching the steps in the loop below.
            Dim reportFooter As Single = hTitle * 9.0

            If pc = 0 Then

                e.Graphics.DrawString("Company Address List", TitleFont, System.Drawing.Brushes.Black, HPosition, VPosition)

                tWidth = (e.MarginBounds.Right - e.MarginBounds.Left) / 6

                VPosition = VPosition + hTitle
                VPosition = VPosition + hTitle

                e.Graphics.DrawString(My.Settings.AccountName, smallFont, System.Drawing.Brushes.Black, HPosition, VPosition)

                VPosition = VPosition + hTitle
                VPosition = VPosition + hItem

                e.Graphics.DrawString("Date: " + Now.ToString(settings.getDisplayDateformat()) + "        " + Strings1.RecordsFound(dtAddress.Rows.Count), reportFont, System.Drawing.Brushes.Black, HPosition, VPosition)

                VPosition = VPosition + hItem
                VPosition = VPosition + hItem


                Dim point1 As New System.Drawing.Point(e.MarginBounds.Left, CInt(VPosition))
                Dim point2 As New System.Drawing.Point(e.MarginBounds.Right, CInt(VPosition))
                e.Graphics.DrawLine(System.Drawing.Pens.Black, point1, point2)

                VPosition = VPosition + hTitle
                VPosition = VPosition + hTitle


            Else
                'print heading - after first page processed
                VPosition = VPosition + hItem

                e.Graphics.DrawString("Continuation: Company Address List - " + My.Settings.AccountName, reportFont, System.Drawing.Brushes.Black, HPosition, VPosition)

                VPosition = VPosition + hTitle
                VPosition = VPosition + hItem

                Dim point1 As New System.Drawing.Point(e.MarginBounds.Left, CInt(VPosition))
                Dim point2 As New System.Drawing.Point(e.MarginBounds.Right, CInt(VPosition))
                Dim Pen As New System.Drawing.Pen(System.Drawing.Color.DarkGray, 3) : e.Graphics.DrawLine(Pen, point1, point2)

                VPosition = VPosition + hTitle
                VPosition = VPosition + hTitle


            End If

            ' A fixed header height for the continuation pages, given to the page-count helper
            ' along with the first page's actual VPosition.
            VPosition2 = e.MarginBounds.Top + hItem + hTitle + hItem + hTitle * 2

            ' The total is computed once per run and kept in pt, so that every footer shows the
            ' same page total.
            If pt = 0 Then
                pt = PrintFunctions.getPagePTCountWithDifferentLengths(dtAddress.Rows.Count, hTitle * 9, headerFooter, footerHeight, VPosition, e.MarginBounds.Bottom, VPosition2)
            End If

            Dim ipt As Integer = 0
            Dim hp As Integer

            If lp < dtAddress.Rows.Count Then

                ipt = 0

                ' Number of entries that fit below the header. For example, with the bottom margin
                ' at 1000, VPosition at 200, a footer of 35 and hTitle of 19, that is (1000 - 200
                ' - 35) / 171, which Fix truncates to 4 entries.
                hp = Convert.ToInt32(Fix((e.MarginBounds.Bottom - VPosition - footerHeight) / reportFooter))

                While (ipt < hp)
                    'detail
                    If lp = dtAddress.Rows.Count Then
                        Exit While
                    End If
                    ' Chooses the heading by the row's TypeID. A row whose TypeID matches none of
                    ' the four types draws nothing but still uses its space and advances lp.
                    If dtAddress.Rows(lp).Item("TypeID") = ReportEnums.AddressTypes.Invoice Then
                        e.Graphics.DrawString(lblInvoiceAdr.Text, reportFontBold, System.Drawing.Brushes.Black, HPosition, VPosition)
                        VPosition = VPosition + hTitle
                        e.Graphics.DrawString(Addresses.AddressString(dtAddress, My.Settings.AccountName, lp, False), reportFont, System.Drawing.Brushes.Black, HPosition, VPosition)

                    ElseIf dtAddress.Rows(lp).Item("TypeID") = ReportEnums.AddressTypes.Sales Then
                        e.Graphics.DrawString("Sales", reportFontBold, System.Drawing.Brushes.Black, HPosition, VPosition)
                        VPosition = VPosition + hTitle
                        e.Graphics.DrawString(Addresses.AddressString(dtAddress, My.Settings.AccountName, lp, False), reportFont, System.Drawing.Brushes.Black, HPosition, VPosition)

                    ElseIf dtAddress.Rows(lp).Item("TypeID") = ReportEnums.AddressTypes.Purchasing Then
                        e.Graphics.DrawString("Purchasing", reportFontBold, System.Drawing.Brushes.Black, HPosition, VPosition)
                        VPosition = VPosition + hTitle
                        e.Graphics.DrawString(Addresses.AddressString(dtAddress, My.Settings.AccountName, lp, False), reportFont, System.Drawing.Brushes.Black, HPosition, VPosition)

                    ElseIf dtAddress.Rows(lp).Item("TypeID") = ReportEnums.AddressTypes.Shipping Then
                        ' Shipping entries also show the row's Name, plus Default and DropShip
                        ' marks taken from the IsDefault and UseName columns.
                        e.Graphics.DrawString(lblShippingAdr.Text + ":  (" + dtAddress.Rows(lp).Item("Name") + ")", reportFontBold, System.Drawing.Brushes.Black, HPosition, VPosition)
                        If CBool(dtAddress.Rows(lp).Item("IsDefault")) Then
                            e.Graphics.DrawString("Default", reportFontBold, System.Drawing.Brushes.Black, centerd + 100, VPosition)
                        End If
                        If CBool(dtAddress.Rows(lp).Item("UseName")) Then
                            e.Graphics.DrawString("DropShip", reportFontBold, System.Drawing.Brushes.Black, centerd + 175, VPosition)
                        End If
                        VPosition = VPosition + hTitle
                        e.Graphics.DrawString(Addresses.AddressString(dtAddress, My.Settings.AccountName, lp, False), reportFont, System.Drawing.Brushes.Black, HPosition, VPosition)
                    End If
                    VPosition = VPosition + hTitle * 8

                    ipt = ipt + 1
                    lp = lp + 1

                End While

            End If

            'more pages check

            If lp < dtAddress.Rows.Count Then
                ' More rows remain, so another page is requested.
                e.HasMorePages = True
            ElseIf (e.MarginBounds.Bottom - VPosition < footerHeight + headerFooter) Then
                e.HasMorePages = True
            Else
                e.HasMorePages = False
            End If

            pc = pc + 1

            ' The page number is counted before the footer is drawn, so the first page shows 1 of
            ' pt.
            PrintFunctions.printStandardFooter(pc, pt, e)

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Title), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Shows the stored logo and puts its bytes in the Attributes cache under Logo. When the server
    ''' returns no bytes, it shows the bundled default image from the application folder. Errors are
    ''' logged, and the image is left as it was.
    ''' </summary>
    Private Sub loadLogo()

        Dim oCompanyChannel As ICompany = Nothing
        Try

            oCompanyChannel = ChannelFactoryC.CreateChannel()
            Dim ImaByte() As Byte = oCompanyChannel.loadLogo(My.Settings.AccountID, My.Settings.UserID, m_UserS)
            CType(oCompanyChannel, ICommunicationObject).Close()

            If ImaByte IsNot Nothing Then
                imgDefImage.Stretch = Media.Stretch.None
                imgDefImage.ToolTip = My.Settings.AccountName
                imgDefImage.Source = ImageCache.FromImageBytes(ImaByte)

                ' Removing before adding keeps one Logo entry in the cache, holding the latest
                ' bytes.
                Dim cache As CacheManager = CacheFactory.GetCacheManager("Attributes")
                If cache.Contains("Logo") Then cache.Remove("Logo")
                cache.Add("Logo", ImaByte)

            Else
                Dim bitmap1 As New System.Windows.Media.Imaging.BitmapImage()
                bitmap1.BeginInit()
                bitmap1.UriSource = New Uri(Path.Combine(My.Application.Info.DirectoryPath, "images", "default_logo.jpg"))
                bitmap1.EndInit()
                imgDefImage.Stretch = System.Windows.Media.Stretch.None
                imgDefImage.Source = bitmap1
                imgDefImage.ToolTip = "Default logo image"
            End If

        Catch ex As Exception
            If oCompanyChannel IsNot Nothing Then CType(oCompanyChannel, ICommunicationObject).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Logo"), ex, False)
        End Try

    End Sub
    ''' <summary>
    ''' Runs after CompanySettingsUpdate allows it. After the server delete, the displayed image is
    ''' cleared. The Logo cache entry is not touched here.
    ''' </summary>
    Private Sub btnLogoDelete_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        If CompanySettingsUpdate() = False Then
            Exit Sub
        End If

        Dim oCompanyChannel As ICompany = Nothing
        Try
            Cursor = Cursors.Wait
            oCompanyChannel = ChannelFactoryC.CreateChannel()
            oCompanyChannel.deleteLogo(My.Settings.AccountID, My.Settings.UserID, m_UserS)
            CType(oCompanyChannel, ICommunicationObject).Close()
            imgDefImage.Source = Nothing
            lblStatus.Text = "Logo Deleted"
            Cursor = Cursors.Arrow
        Catch ex As Exception
            If oCompanyChannel IsNot Nothing Then CType(oCompanyChannel, ICommunicationObject).Abort()
            Cursor = Cursors.Arrow
            Dim msg As String = Me.Title + "  Error - unable to delete logo   "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

    End Sub
    ''' <summary>
    ''' The checks come before the file dialog: a company must exist, and CompanySettingsUpdate must
    ''' return True. The chosen file is read whole, shown, sent to the server and cached. The
    ''' Finally closes the file on every path, including Cancel and failure.
    ''' </summary>
    Private Sub btnLogoInsert_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        If dtBse.Rows.Count = 0 Then
            MessageBox.Show("Company must be defined", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        If CompanySettingsUpdate() = False Then
            Exit Sub
        End If

        Dim dlg As New Microsoft.Win32.OpenFileDialog
        With dlg
            .Filter = "Images (*.JPG;*.GIF)|*.JPG;*.GIF"
            .FilterIndex = 2
            .FileName = ""
        End With

        If dlg.ShowDialog() = True Then
            Dim Fs As FileStream = Nothing
            Dim oCompanyChannel As ICompany = Nothing
            Try
                Dim file As String = dlg.FileName
                Fs = New FileStream(file, FileMode.Open, FileAccess.Read)
                ' The buffer holds exactly the file length. VB array bounds are upper indexes, so
                ' the declared bound is Length - 1.
                Dim ImageByte(CInt(Fs.Length - 1)) As Byte
                Fs.Read(ImageByte, 0, Fs.Length)

                ' Files over 50000 bytes only trigger a warning. Choosing Cancel leaves the method
                ' through Exit Sub, and the Finally still closes the stream.
                If Fs.Length > 50000 Then
                    Dim msg1 As String = MessageBox.Show("Picture exceeds maximum recommended size (50 kb)", Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
                    If msg1 = vbCancel Then
                        Exit Sub
                    End If
                End If

                Cursor = Cursors.Wait

                'display picture
                Dim ImaByte() As Byte = ImageByte
                ' The picture is decoded and shown before the server insert.
                Dim decoded As BitmapSource = ImageCache.FromImageBytes(ImaByte)
                imgDefImage.Stretch = System.Windows.Media.Stretch.None
                imgDefImage.Source = decoded

                'setup the data object
                Dim ImgData As New imageData
                ImgData.image = ImageByte
                ImgData.filesize = Fs.Length

                'write the database entry here
                oCompanyChannel = ChannelFactoryC.CreateChannel()
                oCompanyChannel.insertLogo(My.Settings.AccountID, ImgData, My.Settings.UserID, m_UserS)
                CType(oCompanyChannel, ICommunicationObject).Close()

                ' update cache
                Dim cache As CacheManager = CacheFactory.GetCacheManager("Attributes")
                ' The cache is updated only after insertLogo returns without an exception.
                If cache.Contains("Logo") Then cache.Remove("Logo")
                cache.Add("Logo", ImaByte)

                lblStatus.Text = "New Logo Saved"
                Cursor = Cursors.Arrow
            Catch ex As Exception
                If oCompanyChannel IsNot Nothing Then CType(oCompanyChannel, ICommunicationObject).Abort()
                Cursor = Cursors.Arrow
                Dim msg As String = Me.Title + " , Error  - unable to insert insert logo "
                ErrorLog.WriteMsg(msg, ex, False)
                Exit Sub
            Finally
                If Fs IsNot Nothing Then Fs.Close()
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Saves the displayed image to a file whose type is chosen by its extension. The default file
    ''' name is the image tooltip, which is the account name or the default-logo text.
    ''' </summary>
    Private Sub btnSaveAsFile_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim dlg As New Microsoft.Win32.SaveFileDialog
        Try
            With dlg

                .Title = ""

                .Filter = "JPG file (*.jpg)|*.jpg|PNG file (*.png)|*.png|GIF file (*.gif)|*.gif|BMP file (*.bmp)|*.bmp"
                .FilterIndex = 2
                .OverwritePrompt = True

                ' Any failure to use the tooltip as a file name is ignored, and the dialog opens
                ' with no name.
                Try : .FileName = CStr(Me.imgDefImage.ToolTip) : Catch : End Try

                If .ShowDialog() = True Then

                    'convert imagesource to bitmap
                    Dim img As System.Drawing.Bitmap = csfunctions.Class1.BitmapSourceToBitmap(CType(Me.imgDefImage.Source, System.Windows.Media.Imaging.BitmapSource))

                    ' Extensions are compared in upper case, and Option Compare Text would also
                    ' ignore case. An unknown extension saves nothing and shows a message.
                    Dim ext As String = Path.GetExtension(.FileName).ToUpper

                    If ext = ".JPG" Then
                        img.Save(.FileName, System.Drawing.Imaging.ImageFormat.Jpeg)
                    ElseIf ext = ".PNG" Then
                        img.Save(.FileName, System.Drawing.Imaging.ImageFormat.Png)
                    ElseIf ext = ".GIF" Then
                        img.Save(.FileName, System.Drawing.Imaging.ImageFormat.Gif)
                    ElseIf ext = ".BMP" Then
                        img.Save(.FileName, System.Drawing.Imaging.ImageFormat.Bmp)
                    ElseIf ext = "" Then
                        ' A name with no extension is saved as a bitmap.
                        img.Save(.FileName, System.Drawing.Imaging.ImageFormat.Bmp)
                    Else
                        MessageBox.Show("Unrecognised extension", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                    End If

                End If

            End With

        Catch ex As Exception
            Dim msg As String = Me.Title + " , Error  - unable to save image as file "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Creates the first company. It needs the insert button enabled, which Page_Loaded and
    ''' loadPage allow only when the load succeeded and returned no row, and a non-empty name. The
    ''' new AccountID is stored and saved, then the record is reloaded and bound.
    ''' </summary>
    Private Sub btnCompanyInsert_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' new company insert
        If btnCompanyInsert.IsEnabled = False Then
            Exit Sub
        End If

        If Not ControlValidations.EntryRequired(txtEntityName) Then
            Exit Sub
        End If

        Dim oCompanyChannel As ICompany = Nothing
        Try
            Cursor = Cursors.Wait
            ' These region values match what the setup tab shows in txtCurrentRegion. The default
            ' texts and units sent with them come from My.Settings.
            Dim sCurrency As String = System.Globalization.RegionInfo.CurrentRegion.CurrencySymbol
            Dim scurrName As String = System.Globalization.RegionInfo.CurrentRegion.CurrencyEnglishName
            Dim sCountryName As String = System.Globalization.RegionInfo.CurrentRegion.DisplayName
            ' Kept so that a -1 result, meaning the server failed, can restore the previous
            ' AccountID before anything else reads it.
            Dim prevAccountID As Integer = My.Settings.AccountID

            oCompanyChannel = ChannelFactoryC.CreateChannel()
            My.Settings.AccountID = oCompanyChannel.NewCompanyInsert(txtEntityName.Text, sCountryName, sCurrency, scurrName, My.Settings.MassUnit, My.Settings.PurchaseOrderText, My.Settings.PurchaseOrderText2, My.Settings.SalesInvoiceText, My.Settings.SalesInvoiceText2, My.Settings.DimensionUnit, My.Settings.UserID, m_UserS)

            If My.Settings.AccountID = -1 Then
                CType(oCompanyChannel, ICommunicationObject).Close()
                My.Settings.AccountID = prevAccountID
                lblStatus.Text = StringsE.TrnFailedAtServer()
                Cursor = Cursors.Arrow
                Exit Sub
            End If

            CType(oCompanyChannel, ICommunicationObject).Close()
            txtEntityName.Background = Brushes.LightGray
            txtEntityName.IsReadOnly = True
            btnCompanyInsert.IsEnabled = False
            My.Settings.AccountName = txtEntityName.Text

            My.Settings.Save()
            ' Binding and AcceptChanges run only if the reload succeeds. Otherwise bseLoaded is
            ' False and the controls stay unbound, although the company was created.
            If loadBse() Then
                detailsBindings(dtBse)
                dtBse.AcceptChanges()
            End If
            lblStatus.Text = Strings1.TransactionSaved()
            Cursor = Cursors.Arrow
        Catch ex As Exception
            If oCompanyChannel IsNot Nothing Then CType(oCompanyChannel, ICommunicationObject).Abort()
            Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToSaveRecord(Title), ex, False)
        End Try
    End Sub

End Class
