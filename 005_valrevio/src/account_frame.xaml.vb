' A WPF page shows and edits one customer or supplier account, and the ledger code passed to the
' constructor ("SL" or "PL") decides which labels, lookup lists, chart reports and discount fields
' appear. On first load it builds the headers, reads a per-ledger search-history XML into the
' search combo, binds the lookup combos, requests the account header and then switches between
' existing-account and new-account layouts. Tab contents load lazily through loadPage, and the
' _isReady flag keeps that from running while controls are still being filled. A Navigating
' handler checks the header and contract tables for modified rows so the user can cancel leaving.
' Option Compare Text makes every ledger and tab-name comparison here case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports pelrirex
Imports mireto

Partial Public Class AccountPage
    Inherits System.Windows.Controls.Page

    'account transaction
    Private _headerTable As New DataTable
    ''' <summary>
    ''' Cleared on refresh so the address tab starts empty on its next load.
    ''' </summary>
    Dim dtAddress As New DataTable
    ''' <summary>
    ''' Holds recent accounts with an Integer AccountNo and a Name; refresh treats row 0 as the
    ''' account to reload.
    ''' </summary>
    Dim dtSearchHistory As New DataTable("search")
    Private _listPosition As Integer   'prev
    Private _pageCount As Integer   'count
    Private _pageTotal As Integer   'pagex

    ''' <summary>
    ''' Contract rows are scanned by HasUpdatedRow, and any row in the Modified state triggers the
    ''' unsaved-changes prompt.
    ''' </summary>
    Dim dtContracts As New DataTable

    ''' <summary>
    ''' A caller can set this before the page loads; on the customer ledger a value above 0 is
    ''' preselected in the default ship method combo.
    ''' </summary>
    Public ShipMethodID As Integer = 0
    Private debitorsID As Integer
    Private EquityAccountID As Integer
    Private CreditorsID As Integer

    Private dtChart As New DataTable

    Dim isUpdated As Boolean = False
    ''' <summary>
    ''' "SL" means customers and "PL" suppliers; any other value leaves the entity header empty and
    ''' the source ID 0.
    ''' </summary>
    Private m_Ledger As String = String.Empty

    Private m_CurrencySymbol As String = My.Settings.CurrencySymbol

    ''' <summary>
    ''' Snapshots of the user name and password boxes taken at the end of the first load, and
    ''' blanked again by refresh.
    ''' </summary>
    Private UserNameT As String = String.Empty
    Private passWordT As String = String.Empty

    Private rowspan As Integer = 12

    ''' <summary>
    ''' An AccountID above 0 selects the existing-account layout in modeSetup; 0 or a negative value
    ''' gives the new-account layout.
    ''' </summary>
    Public Sub New(ByVal Ledger As String, ByVal AccountID As Integer)
        InitializeComponent()
        m_accountID = AccountID
        m_Ledger = Ledger
        m_NewAccountAdded = False
    End Sub

    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' While this is 0, tab selection changes are ignored, so events raised during setup
            ' load no tab content.
            _isReady = 0   ' set loadflag for controls to off
            fromDate = Now()
            tillDate = Now()
            ' The full setup runs only when the page is not kept alive; otherwise only the ready
            ' flag and navigation handler below are applied.
            If Not KeepAlive Then     'flag to pre-load
                setheaders()

                PageCountVisibility(False)

                statBarSettings()

                loadOEStat99()

                If m_Ledger = "SL" Then

                    ' Exit Sub leaves Page_Loaded at once, so _isReady stays 0 and the Navigating
                    ' handler below is not attached.
                    If Not detailsSectionLoadForCustomers() Then Exit Sub
                    If (ShipMethodID > 0) Then
                        cmbDefaultShipMethod.SelectedValue = ShipMethodID
                    End If

                ElseIf m_Ledger = "PL" Then

                    If Not detailsSectionLoadforSuppliers() Then Exit Sub
                End If

                ' The header is requested before modeSetup, which chooses its layout from
                ' m_accountID.
                getHdrPlus(m_accountID, m_accountID, 0)

                modeSetup()
                ' The flag is held off again while the chart date picker is given today's date,
                ' then switched on.
                _isReady = 0
                setDateFormatChart()
                Me.DatePickerTransactionChart.SelectedDate = Now()

                _isReady = 1   ' set loadflag for controls to on 
                UserNameT = Me.txtUserName.Text
                passWordT = Me.txtPassword.Text


            End If
            ' Reached whether or not setup ran, so a kept-alive page still responds to tab
            ' changes.
            _isReady = 1   ' set loadflag for controls to on 
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try

        Me.m_navigationService = Me.NavigationService
        AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

#Region "Command Bar Controls"

    ''' <summary>
    ''' The customer ledger gets five chart reports with "Bad Debts" added, and the supplier ledger
    ''' gets four.
    ''' </summary>
    Private Sub setheaders()
        Title = getEntityType() & " Account Update"
        Me.WindowTitle = getEntityType() & " Account Update"

        cmbChartReport.Items.Clear()
        cmbChartReport.Items.Add("Invoices")
        cmbChartReport.Items.Add("Return Notes")
        cmbChartReport.Items.Add("Invoices and Return Notes")
        cmbChartReport.Items.Add("Ageing Invoices")

        If m_Ledger = "SL" Then
            cmbChartReport.Items.Add("Bad Debts")

        End If
    End Sub

    ''' <summary>
    ''' Returns the Supplier source for "PL", the Customer source for "SL" and 0 for anything else.
    ''' </summary>
    Private Function getSourceID() As Integer
        getSourceID = 0
        If m_Ledger = "PL" Then
            getSourceID = gartara.ReportEnums.Source.Supplier  'creditors
        ElseIf m_Ledger = "SL" Then
            getSourceID = gartara.ReportEnums.Source.Customer  'debitors
        End If
    End Function

    Private Function getEntityType() As String
        Dim str As String = ""
        If m_Ledger = "PL" Then
            str = Strings1.EntityHeaderSupplier
        ElseIf m_Ledger = "SL" Then
            str = Strings1.EntityHeaderCustomer
        End If

        Return str
    End Function

    ''' <summary>
    ''' The discount fields are hidden only for "PL"; every other ledger value shows them.
    ''' </summary>
    Private Sub statBarSettings()

        If Me.m_Ledger = "PL" Then
            Me.lblDiscount.Visibility = Windows.Visibility.Collapsed
            Me.txtDiscount.Visibility = Windows.Visibility.Collapsed
        Else
            Me.lblDiscount.Visibility = Windows.Visibility.Visible
            Me.txtDiscount.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Marks the date change handled so ancestor elements do not react to it.
    ''' </summary>
    Private Sub DatePickerEffectiveTill_SelectedDateChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    'close
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Both branches raise Navigating, so the unsaved-changes prompt can still stop the move.
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim nav As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
            Dim page As New DashboardPage
            nav.Navigate(page)
        End If
    End Sub

    Private Sub loadOEStat99()
        Try
            ' Rows and columns are cleared before the schema is rebuilt, so a repeated call does
            ' not fail on duplicate column names.
            dtSearchHistory.Clear()
            dtSearchHistory.Columns.Clear()
            dtSearchHistory.Columns.Add("AccountNo", GetType(Integer))
            dtSearchHistory.Columns.Add("Name", GetType(String))

            Me.cmbSearchIndex.SelectedValuePath = "AccountNo"

            ' The file name joins the page name, the ledger and "_search.xml"; for a page named
            ' "acct" on the customer ledger it is "acctSL_search.xml".
            Dim strFullFilepath As String = System.IO.Path.Combine(filepaths.LocalUserProgramData, Me.Name & m_Ledger & "_search.xml")

            ' Both branches bind the same view, so when the file is missing the combo shows an
            ' empty list.
            If My.Computer.FileSystem.FileExists(strFullFilepath) Then
                dtSearchHistory.ReadXml(strFullFilepath)
                Me.cmbSearchIndex.ItemsSource = dtSearchHistory.DefaultView
            Else
                Me.cmbSearchIndex.ItemsSource = dtSearchHistory.DefaultView
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadSavedIndexFile(Title), ex, False)
        End Try
    End Sub

    Dim m_navigationService As System.Windows.Navigation.NavigationService

    ''' <summary>
    ''' Navigation is cancelled only when the user picks Cancel in the prompt.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        If Me.HasUpdatedRow() = MessageBoxResult.Cancel Then
            e.Cancel = True
        End If
    End Sub


    ''' <summary>
    ''' Only the first header row and rows in the Modified state count, so added or deleted rows
    ''' never prompt; the first modified row found returns the user's choice.
    ''' </summary>
    Private Function HasUpdatedRow() As Windows.MessageBoxResult

        If _headerTable.Rows.Count > 0 Then

            Dim rowIndex As Integer = 0
            If _headerTable.Rows(rowIndex).RowState = DataRowState.Modified Then

                Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl, Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            End If
        End If

        For rowIndex As Integer = 0 To dtContracts.Rows.Count - 1
            If dtContracts.Rows(rowIndex).RowState = DataRowState.Modified Then

                Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl, Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            End If
        Next

        Return MessageBoxResult.OK
    End Function

    Private _uomTable As New DataTable
    Private m_NewAccountAdded As Boolean = False

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        getHelpFile()
        e.Handled = True
    End Sub

    Private Sub getHelpFile()

        Dim HelpFile As New ManualWindow(UserManual.HomePage, Me.WindowTitle)
        HelpFile.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        HelpFile.Show()
    End Sub


#End Region

    ''' <summary>
    ''' Returns 0 when the search combo has any entries and -1 otherwise; it ignores which entry is
    ''' selected.
    ''' </summary>
    Private Function getSearchIndex() As Integer

        If Me.cmbSearchIndex.Items.Count > 0 Then

            Return 0
        End If

        Return -1
    End Function

    Private Sub btnNewRecord_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' -1 forces modeSetup into the new-account branch.
        m_accountID = -1

        WriteRegistryKeys()
        modeSetup()
        readRegistryKeys()
    End Sub

    ''' <summary>
    ''' Any ID of 0 or below, including the -1 set by the new-record button, counts as a new
    ''' account.
    ''' </summary>
    Private Sub modeSetup()

        If m_accountID > 0 Then 'existing account
            Me.btnNewRecordMode.Visibility = Windows.Visibility.Visible
            Me.sepNewRecordMode.Visibility = Windows.Visibility.Visible
            'new record button
            Me.btnSaveNew.Visibility = Windows.Visibility.Collapsed

            Me.txtAccountName.BorderThickness = New Thickness(0)

            Me.sep1.Visibility = Windows.Visibility.Collapsed
            Me.btnUpdate.Visibility = Windows.Visibility.Visible
            Me.sep2.Visibility = Windows.Visibility.Visible
            Me.btnDelete.Visibility = Windows.Visibility.Visible

            Me.lblOpeningBalance.Visibility = Windows.Visibility.Collapsed
            Me.txtOpeningBalance.Visibility = Windows.Visibility.Collapsed

            Me.txtAccountID.Background = Brushes.White
            Me.txtRowCount.Text = "Ready"

        Else  'new account

            Me.btnNewRecordMode.Visibility = Windows.Visibility.Hidden
            Me.sepNewRecordMode.Visibility = Windows.Visibility.Hidden

            'clear screen of data
            If _headerTable.Rows.Count > 0 Then 'only clear if something is displayed
                _headerTable.Clear()
            End If


            ' Clearing the header table and then the DataContext blanks every bound control before
            ' new entry.
            Me.DataContext = Nothing  'clear bound controls

            Me.txtAccountName.BorderThickness = New Thickness(1)
            ' New accounts start active.
            Me.chkIsActive.IsChecked = True
            Me.btnSaveNew.Visibility = Windows.Visibility.Visible
            Me.sep1.Visibility = Windows.Visibility.Collapsed
            Me.btnUpdate.Visibility = Windows.Visibility.Collapsed
            Me.sep2.Visibility = Windows.Visibility.Collapsed
            Me.btnDelete.Visibility = Windows.Visibility.Collapsed

            Me.txtRowCount.Text = Strings1.RecordNewRecordMode

            ' Placeholder shown in place of an ID until the account is saved.
            Me.txtAccountID.Text = " - - - "
            Me.txtAccountID.Background = Brushes.White


            ' The opening balance can only be entered for a new account.
            Me.lblOpeningBalance.Visibility = Windows.Visibility.Visible
            Me.txtOpeningBalance.Visibility = Windows.Visibility.Visible

            Me.txtAccountName.Focus()
        End If
    End Sub

    Private Sub TabControl1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If _isReady = 0 Then Exit Sub

        TabControl1.Focus()

        ' The selected item is cast to TabItem, and its x:Name picks the content that loadPage
        ' fetches.
        Dim x As TabItem = CType(Me.TabControl1.SelectedItem, TabItem)
        loadPage(x.Name.ToString())
        e.Handled = True
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        fromDate = Now()
        tillDate = Now()
        dtAddress.Clear()

        If getSearchIndex() = 0 Then
            ' With any search history present, the first history account is reloaded rather than
            ' the current one.
            getHdrPlus(dtSearchHistory.Rows(0).Item("AccountNo"), String.Empty, 0)
        Else
            ' Only an existing account is reloaded; in new-account mode nothing is fetched.
            If (m_accountID > 0) Then
                getHdrPlus(m_accountID, String.Empty, 0)
            End If
        End If

        Me.btnImportSave.IsEnabled = False
        UserNameT = ""
        passWordT = ""
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Shows a wait cursor around the load; the details tab only hides the page count, and an
    ''' unknown tab name does nothing else.
    ''' </summary>
    Private Sub loadPage(ByVal tabname As String)
        If _isReady = 0 Then Exit Sub

        Me.Cursor = Cursors.Wait
        If tabname = "TabPagePriceList" Then
            PageCountVisibility(True)

            loadContracts()

            setCatalogContent(True, False)
            Me.txtNewItem.Focus()
        ElseIf tabname = "TabPageAddresses" Then
            PageCountVisibility(False)
            loadAddress()
        ElseIf tabname = "TabPageGraph" Then
            PageCountVisibility(False)
            loadChartDataAccounts()
            Me.txtRowCount.Text = "Chart Data"
        ElseIf tabname = "TabPageDetails" Then
            PageCountVisibility(False)

        End If

        Me.Cursor = Cursors.Arrow

    End Sub


    ' required
    'selection validation on change
    Private Sub cmbSelectionRequired_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim cmb As ComboBox = CType(e.Source, ComboBox)
        cmbValidate(cmb)
        ' SelectionChanged bubbles in WPF, so marking it handled keeps ancestor handlers from
        ' reacting to a combo change.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' When a selection exists, the incoming flag is returned, so checks can be chained: ok =
    ''' cmbValidate(a, ok) keeps ok False once any combo fails, yet each combo is still highlighted.
    ''' For example, passing False with a valid selection returns False.
    ''' </summary>
    Private Function cmbValidate(ByVal cmb As ComboBox, Optional ByVal validate As Boolean = True) As Boolean
        If cmb.SelectedIndex < 0 Then
            cmb.Background = Brushes.Yellow
            cmb.ToolTip = "selection required"
            Return False
        Else
            cmb.Background = Brushes.White
            cmb.ToolTip = Nothing
            Return validate
        End If
    End Function

    Private Sub TextChanged_ValidateDecimal(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        Dim txt As TextBox = CType(e.Source, TextBox)
        txt_ValidateDecimal(txt)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Uses the same chaining as cmbValidate: an unparseable entry turns the box yellow and returns
    ''' False, and a valid one returns the passed flag.
    ''' </summary>
    Private Function txt_ValidateDecimal(ByVal txt As TextBox, Optional ByVal validate As Boolean = True) As Boolean
        Dim s As String = txt.Text
        Dim dec As Decimal = 0

        If Not verifyDecimal.valid(s, dec) Then
            txt.ToolTip = "Entry must be a value"
            txt.Background = Brushes.Yellow
            Return False
        Else
            txt.Background = Brushes.White
            txt.ToolTip = Nothing
            Return validate
        End If
    End Function

    'Customers
    Private Function detailsSectionLoadForCustomers() As Boolean
        Try
            Me.cmbType.SelectedValuePath = "TypeID"
            Me.cmbType.DisplayMemberPath = "Type"
            Me.cmbType.ItemsSource = AttributeCache.CustomerAttributes.Tables(0).DefaultView

            Me.cmbStatus.SelectedValuePath = "StatusID"
            Me.cmbStatus.DisplayMemberPath = "Status"
            Me.cmbStatus.ItemsSource = AttributeCache.CustomerAttributes.Tables(1).DefaultView

            Me.cmbRegion.SelectedValuePath = "RegionID"
            Me.cmbRegion.DisplayMemberPath = "Region"
            Me.cmbRegion.ItemsSource = AttributeCache.CustomerAttributes.Tables(2).DefaultView

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Attributes"), ex, False)
            Return False
        End Try

        Try
            Me.cmbTaxLocation.SelectedValuePath = "LocationCodeID"
            Me.cmbTaxLocation.ItemsSource = AttributeCache.TaxLocations.DefaultView

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Tax Locations"), ex, False)
            Return False
        End Try

        Try
            Me.cmbDefaultShipMethod.SelectedValuePath = "ShipMethodID"
            Me.cmbDefaultShipMethod.DisplayMemberPath = "ShipMethod"
            Me.cmbDefaultShipMethod.ItemsSource = Functions1.ShipMethods.DefaultView

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Ship Methods"), ex, False)
            Return False
        End Try

        ' Reached only when all three bindings succeed.
        readRegistryKeys()
        Return True
    End Function



End Class
