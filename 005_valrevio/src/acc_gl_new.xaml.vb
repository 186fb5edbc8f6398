' Lets a user view, create, update or delete one general ledger account, and charts that account's
' debits and credits per day of a week or per month over six months. The constructor only stores
' the account ID, type and bank-mode flag; Page_Loaded restores the chart-period checkbox from the
' registry, fills the type list, switches the controls into new-record or existing-record mode and
' then loads only the selected tab. The lf field is 0 while controls are being set up, and the
' tab, category and chart handlers return early in that state, so selection events raised during
' setup don't trigger loads. Inserts, updates and deletes all go through the service call
' glAccountUpdate with an action word, and a new account can also post a two-sided opening-balance
' journal. On unload the Navigating handler is removed and the checkbox state is written back to
' the registry. Option Compare Text makes the tab-name string comparisons below case-insensitive.
Option Compare Text

Imports System.IO
Imports System.IO.Packaging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Data
Imports System.Windows.Navigation
Imports Microsoft.Win32
Imports gartara
Imports gartara.DocumentEnums
Imports gartara.serviceDataContracts
Imports cs_functions
Imports pelrirex
Imports mireto
Imports System.ServiceModel
Imports additional_functions_contr.MyProcedures


Public Class AccountGlPage
    ''' <summary>
    ''' Load gate: 0 suppresses tab, category and chart reloads while setup code changes controls,
    ''' and 1 lets them run. Page_Loaded sets it to 1 only after modeSetup, and chk6Months_Click
    ''' drops it to 0 again while it resets the date picker.
    ''' </summary>
    Private lf As Int32
    ''' <summary>
    ''' A value above 0 means an existing account. btnNewRecord sets -1 and a successful delete sets
    ''' 0, and modeSetup treats both as new-record mode. Update and delete return early on 0.
    ''' </summary>
    Private m_AccountID As Integer
    ''' <summary>
    ''' Type to preselect in new-record mode. Each category selection overwrites it, so a later New
    ''' Record click keeps the last chosen type.
    ''' </summary>
    Private m_CategoryID As Integer
    ''' <summary>
    ''' Limits the type list to TypeID 9 and 10, and makes the transactions link open
    ''' ReconciliationPage instead of AccountGlJournalPage.
    ''' </summary>
    Private m_BankMode As Boolean

    ''' <summary>
    ''' Header row for the current account, as returned by AccountBalanceGL. Its default view is the
    ''' DataContext for the two-way bindings, its row state drives the unsaved-changes prompt, and
    ''' its BalanceValue is checked before a delete.
    ''' </summary>
    Dim m_dtHdr As New DataTable
    ''' <summary>
    ''' Account types with LowerLimit and UpperLimit columns. cmbCategory is bound to this table's
    ''' DefaultView, and several methods read its rows by the combo's SelectedIndex, so the row
    ''' order must match the combo's item order.
    ''' </summary>
    Dim dtType As New DataTable
    ''' <summary>
    ''' Trend rows from jrTrendsload. Both chart series use them, and so do the print, Excel and
    ''' clipboard actions.
    ''' </summary>
    Dim dtChart As New DataTable
    Private m_navigationService As NavigationService
    Private m_CurrencySymbol As String = My.Settings.CurrencySymbol
    ''' <summary>
    ''' Interval bounds passed to settings.DateInterval on every chart load; they are reset to Now
    ''' on page load and when the report selection changes.
    ''' </summary>
    Private fromDate As Date
    Private tillDate As Date

    '=============================================================================================
    '=============================================================================================
    '             setup code
    '=============================================================================================
    '=============================================================================================

    Public Sub New(ByVal AccountID As Integer, ByVal Category As Integer, ByVal BankMode As Boolean)
        InitializeComponent()
        ' Only stores the arguments. Controls are filled in Page_Loaded, so the mode and the
        ' preselected type take effect there.
        m_AccountID = AccountID
        m_CategoryID = Category
        m_BankMode = BankMode
    End Sub

    '------------------------------------------------------------------------------------------------------
    '--- load screen
    '------------------------------------------------------------------------------------------------------
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)

        '--- initialise
        lf = 0

        '--- status bar
        statBarSettings()

        ' Both interval bounds start at the current time until DateInterval works out the real
        ' range.
        fromDate = Now
        tillDate = Now

        '-------------month from registry
        Try
            ' The key is per page (named after Me.Name) and may not exist on first run, in which
            ' case the checkbox keeps its XAML default.
            Dim crKey1 As RegistryKey
            crKey1 = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If crKey1 IsNot Nothing Then
                ' saveIndexes stores the text "True" or "False", which Convert.ToBoolean parses. A
                ' missing value falls back to 0, which means False (week mode). Any registry error
                ' is swallowed.
                Me.chk6Months.IsChecked = Convert.ToBoolean(crKey1.GetValue("month", 0))
                crKey1.Close()
            End If
        Catch ex As Exception

        End Try

        ' Applies the restored checkbox state to the date display format before any chart is
        ' drawn.
        setDateFormatChart()
        ' Setting the chart picker raises SelectedDateChanged, but lf is still 0, so
        ' loadChartDataAccounts returns without loading.
        DatePickerTransactionNew.SelectedDate = Now
        DatePickerTransactionChart.SelectedDate = Now

        ' Must come before modeSetup, which selects a type from the combo's ItemsSource.
        loadTypeandCurrency()  '--- read G/L Account types
        ' The category selection that modeSetup makes is ignored by cmbCategory_SelectionChanged
        ' while lf is 0. That is why cmbCategorySelectionChanged is called directly once lf is 1.
        modeSetup()    '--- set up record modes

        '--- initialise
        lf = 1

        '--- G/L Accounts lookup
        cmbCategorySelectionChanged()

        '--- load current tab only
        Dim selTab As TabItem = DirectCast(TabControl1.SelectedItem, TabItem)
        ' Only the visible tab is loaded here. The other tab loads when
        ' TabControl1_SelectionChanged fires.
        loadPage(selTab.Name.ToString)

        '--- Hook into the Navigating event  
        m_navigationService = Me.NavigationService
        ' The service is kept in a field so Page_UnLoaded can unhook the handler from the same
        ' instance.
        AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating

    End Sub

    '--- write to status bar
    Private Sub statBarSettings()
    End Sub

    '--- User Help
    Private Sub mnuAdminHelp_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The menu item and the toolbar button share one help routine.
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Opens the About window without blocking.
        Dim fa As New frmAbout
        fa.Show()
    End Sub

    ''' <summary>
    ''' Same help window as the menu item.
    ''' </summary>
    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        getHelpFile()
    End Sub

    '--- help file
    Private Sub getHelpFile()
        ' Opens the accounts section of the user manual in its own window, titled after this page.
        Dim fu As New ManualWindow(UserManual.AccountsIndex, Me.WindowTitle)
        fu.WindowStartupLocation = WindowStartupLocation.CenterScreen
        fu.Show()
    End Sub

    '=============================================================================================
    '=============================================================================================
    '             close
    '=============================================================================================
    '=============================================================================================

    '--- close - check updates
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' All closing goes through the navigation path, so the unsaved-changes check in
        ' NavigationService_Navigating runs.
        closeEventNav()
    End Sub

    '----------------------------------------------------------------------------------------------------------
    '   close while carrying out navigation from the previous page.
    '----------------------------------------------------------------------------------------------------------
    Private Sub closeEventNav()

        '--- close
        If NavigationService.CanGoBack Then
            ' Going back raises Navigating, so the unsaved-changes prompt can still cancel the
            ' close.
            NavigationService.GoBack()
            Return
        End If

        '--- close
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        ' With no back history, falls back to a new dashboard page.
        Dim Mx2 As New DashboardPage
        ns.Navigate(Mx2)

    End Sub

    '----------------------------------------------------------------------------------------------------------
    '   changes have not been saved
    '----------------------------------------------------------------------------------------------------------
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs)

        ' Only an explicit Cancel in the prompt stops the navigation. OK, or no pending changes,
        ' lets it continue.
        If HasUpdatedRow() = MessageBoxResult.Cancel Then
            e.Cancel = True
        End If

    End Sub

    '----------------------------------------------------------------------------------------------------------
    '   check updated
    '----------------------------------------------------------------------------------------------------------
    Private Function HasUpdatedRow() As MessageBoxResult

        ' The table holds only this account's header row, so only row 0 is checked.
        If m_dtHdr.Rows.Count > 0 Then
            Dim i As Int32 = 0

            ' The two-way bindings push each edit to the row, which marks it Modified. Successful
            ' saves call AcceptChanges, which resets it to Unchanged.
            If m_dtHdr.Rows(i).RowState = DataRowState.Modified Then
                Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl, Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            End If
        End If

        ' An empty table or an unmodified row counts as nothing to save.
        Return MessageBoxResult.OK

    End Function

    '=============================================================================================
    '=============================================================================================
    '             print and export options
    '=============================================================================================
    '=============================================================================================

    '----------------------------------------------------------------------------------------------------------
    ' print
    '----------------------------------------------------------------------------------------------------------
    Private Sub btnPrintDatatable_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        ' Only the chart tab has printable data; on other tabs the click does nothing.
        stdprint()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Prints a copy of dtChart, using the report name, chart title and subtitle as headings.
    ''' </summary>
    Private Sub stdprint()
        Dim selTab As TabItem = DirectCast(TabControl1.SelectedItem, TabItem)
        If selTab.Name.ToString = "TabPageGraph" Then
            Dim PrGr As New PrintGrids
            ' Copy gives the printer its own table, separate from the one bound to the chart.
            PrGr.SourceTable = dtChart.Copy
            PrGr.PrintDatatable(Title, Me.cmbChartReport.Text, Me.txtChart1Title.Text, Me.txtChartSubTitle.Text, False, False)
        End If
    End Sub

    '----------------------------------------------------------------------------------------------------------
    '   excel
    '----------------------------------------------------------------------------------------------------------
    Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Export also acts only on the chart tab.
        stdexcel()
    End Sub

    Private Sub stdexcel()
        Dim selTab As TabItem = DirectCast(TabControl1.SelectedItem, TabItem)
        If selTab.Name.ToString = "TabPageGraph" Then
            Dim PrGr As New ExcelPrintData
            ' Sends the chart rows to Excel with an empty second argument.
            PrGr.CopyToExcel(dtChart, "")
        End If
    End Sub

    '----------------------------------------------------------------------------------------------------------
    '   data to clipboard
    '----------------------------------------------------------------------------------------------------------
    Private Sub btnCopyToClipBoard_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)

        ' Copies the chart rows as text, and only while the chart tab is selected.
        Dim selTab As TabItem = DirectCast(TabControl1.SelectedItem, TabItem)
        If selTab.Name.ToString = "TabPageGraph" Then
            System.Windows.Clipboard.SetDataObject(TableToString(Me.dtChart, True), True)
        End If

    End Sub

    '=============================================================================================
    '=============================================================================================
    '             tabcontrol
    '=============================================================================================
    '=============================================================================================

    Private Sub TabControl1_SelectionChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' Ignores tab changes raised while the page is still being set up.
        If lf = 0 Then Return
        ' Moves focus to the tab control before the new tab's data loads.
        TabControl1.Focus()

        '--- Get selected tab
        Dim selTab As TabItem = DirectCast(TabControl1.SelectedItem, TabItem)

        '--- handle tabs
        loadPage(selTab.Name.ToString)

        '--- handled
        e.Handled = True

    End Sub

    '------tabs
    Private Sub loadPage(ByVal tabname As String)

        ' Guard repeated here because Page_Loaded also calls loadPage directly.
        If lf = 0 Then Return

        ' Tab names are compared case-insensitively because of Option Compare Text.
        If tabname = "TabPageGraph" Then
            ' Reapplies the date format in case the checkbox changed while another tab was
            ' showing.
            setDateFormatChart()
            loadChartDataAccounts()
            txtCaptionText.Text = "Chart Data"
        ElseIf tabname = "TabPageDetails" Then
            ' Reloads the header from the service each time the details tab is shown.
            loadAccountDetails()
        End If

    End Sub

    '=============================================================================================
    '=============================================================================================
    '             load data
    '=============================================================================================
    '=============================================================================================

    '------------------------------------------------------------------------------------------------------
    '---mouse enter underline
    '------------------------------------------------------------------------------------------------------
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As MouseEventArgs)
        '--- underline
        Dim txtBlock As TextBlock = DirectCast(e.Source, TextBlock)
        ' Hover effect for text blocks styled as links.
        txtBlock.TextDecorations = TextDecorations.Underline
    End Sub

    '------------------------------------------------------------------------------------------------------
    '---mouse leave not underlined
    '------------------------------------------------------------------------------------------------------
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As MouseEventArgs)
        '--- remove underline
        Dim txrBlock As TextBlock = DirectCast(e.Source, TextBlock)
        ' Clearing the decorations removes the underline added on mouse enter.
        txrBlock.TextDecorations = Nothing
    End Sub

    '============================================================================================================================
    '  Navigate  
    '============================================================================================================================
    Private Sub MouseUp_HyperLinkBankAccountIDTransactions(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' The clicked text block is kept so it can be recoloured after navigation starts.
        Dim txrBlock As TextBlock = DirectCast(e.Source, TextBlock)

        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)

        ' Bank-mode accounts open the reconciliation view, and others open the journal view for
        ' the same account ID.
        If m_BankMode Then
            Dim Mx21 As New ReconciliationPage(m_AccountID, False)
            ns.Navigate(Mx21)
        Else
            Dim Mx21 As New AccountGlJournalPage(m_AccountID)
            ns.Navigate(Mx21)
        End If

        ' Dark red marks the link as visited.
        txrBlock.Foreground = System.Windows.Media.Brushes.DarkRed
        e.Handled = True

    End Sub

    Private Sub DatePickerTransactionNew_SelectedDateChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' Stops the event bubbling up; the new-account date is read only when the account is
        ' saved.
        e.Handled = True
    End Sub

    '============================================================================================================================
    '  validate
    '============================================================================================================================
    Private Sub cmbCategory_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' Marked handled before the lf check so that setup-time selections don't bubble to the tab
        ' control.
        e.Handled = True
        If lf = 0 Then Return
        cmbCategorySelectionChanged()
    End Sub

    Private Sub cmbCategorySelectionChanged()

        ' No selection, for example when the type list failed to load, leaves the range text
        ' unchanged.
        If cmbCategory.SelectedIndex < 0 Then
            Return
        End If

        '--- write account range
        Dim i As Integer = cmbCategory.SelectedIndex
        ' The type row is found by SelectedIndex. For example, limits of 1000 and 1999 give the
        ' text "1,000 - 1,999" with the current culture's grouping.
        Me.lblCategory.ToolTip = Convert.ToDecimal(dtType.Rows(i).Item("LowerLimit")).ToString("N0") & " - " & Convert.ToDecimal(dtType.Rows(i).Item("UpperLimit")).ToString("N0")
        ' Keeps the chosen type so modeSetup can reselect it after New Record is clicked.
        m_CategoryID = CType(cmbCategory.SelectedValue, Integer)
        ' The same range is shown inline for new records, in italics to set it apart from entered
        ' text.
        Me.txtNewAccountRange.Text = Convert.ToDecimal(dtType.Rows(i).Item("LowerLimit")).ToString("N0") & " - " & Convert.ToDecimal(dtType.Rows(i).Item("UpperLimit")).ToString("N0")
        Me.txtNewAccountRange.FontStyle = System.Windows.FontStyles.Italic

    End Sub

    '--- attributes
    Private Sub loadTypeandCurrency()

        ' Fills only the account-type combo; failures are logged and leave the list empty.
        Try
            '--- type
            If m_BankMode = True Then
                '--- bank mode
                '--- read all G/L Accounts
                Dim dtType0 As New DataTable
                ' Reads the full type table from the cache before filtering.
                dtType0 = AttributeCache.GLAccountTypes
                '--- bank mode only bank and credit card types
                dtType = dtType0.Clone()
                '--- read rows
                For Each rowS As DataRow In dtType0.Rows
                    ' Clone copies only the columns, and ImportRow adds the matching rows, so the
                    ' filtered table keeps the LowerLimit and UpperLimit columns that the range
                    ' code reads.
                    If rowS("TypeID") = 9 OrElse rowS("TypeID") = 10 Then
                        dtType.ImportRow(rowS)
                    End If
                Next

            Else
                '--- normal mode
                dtType = AttributeCache.GLAccountTypes
            End If

            ' Shows TypeDesc while SelectedValue yields TypeID, which bindingAccountType links to
            ' AccountTypeID.
            cmbCategory.DisplayMemberPath = "TypeDesc"
            cmbCategory.SelectedValuePath = "TypeID"
            cmbCategory.ItemsSource = dtType.DefaultView

        Catch ex As Exception
            ' The error is logged without rethrowing, so the page still opens with no types.
            Dim msg As String
            msg = Me.Title & ",  Error - unable to read GL attributes"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

    End Sub

    '----------------------------------------------------------------------------------------------------------
    '   new record
    '----------------------------------------------------------------------------------------------------------
    Private Sub btnNewRecord_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' -1 is any non-positive ID, so modeSetup switches to new-record layout.
        m_AccountID = -1
        modeSetup()
    End Sub

    '----------------------------------------------------------------------------------------------------------
    '   set up record mode - existing
    '----------------------------------------------------------------------------------------------------------
    Private Sub modeSetup()

        ' Positive IDs get the existing-record layout; 0 and -1 get the new-record layout.
        If m_AccountID > 0 Then

            btnNewRecordMode.Visibility = Windows.Visibility.Visible
            sepNewRecordMode.Visibility = Windows.Visibility.Visible

            ' Hiding the opening-balance controls matters because btnSaveNew_Click decides whether
            ' to post an opening balance from txtOpeningBalance.IsVisible.
            DatePickerTransactionNew.Visibility = Windows.Visibility.Hidden
            lblBalanceDate.Visibility = Windows.Visibility.Hidden
            txtOpeningBalance.Visibility = Windows.Visibility.Hidden
            lblOpeningBal.Visibility = Windows.Visibility.Hidden

            ' An existing account's number can't be edited.
            txtAccountID.IsReadOnly = True

            lblAdditionalDescription.Visibility = Windows.Visibility.Visible
            txtNotes.Visibility = Windows.Visibility.Visible
            ' The range hint is only useful when choosing a new account number.
            txtNewAccountRange.Visibility = Windows.Visibility.Hidden

        Else

            '--- record mode
            btnNewRecordMode.Visibility = Windows.Visibility.Hidden
            sepNewRecordMode.Visibility = Windows.Visibility.Hidden

            DatePickerTransactionNew.Visibility = Windows.Visibility.Visible
            lblBalanceDate.Visibility = Windows.Visibility.Visible
            txtOpeningBalance.Visibility = Windows.Visibility.Visible
            lblOpeningBal.Visibility = Windows.Visibility.Visible

            '--- account category
            If m_CategoryID > 0 Then
                ' Preselects the type passed to the constructor or last chosen. Otherwise the
                ' first type in the list is selected.
                cmbCategory.SelectedValue = m_CategoryID
            Else
                cmbCategory.SelectedIndex = 0
            End If

            ' A new number can be typed in, and its type can be changed.
            txtAccountID.IsReadOnly = False
            cmbCategory.IsEnabled = True

            lblAdditionalDescription.Visibility = Windows.Visibility.Hidden
            txtNewAccountRange.Visibility = Windows.Visibility.Visible
            txtNotes.Visibility = Windows.Visibility.Hidden
            ' The caption shows new-record mode until a save or a detail load replaces it.
            txtCaptionText.Text = "New Record"

            '--- account type
            If m_CategoryID > 0 Then cmbCategory.SelectedValue = m_CategoryID

        End If

        '--- controls mode
        setToolBarMode()

    End Sub

    '----------------------------------------------------------------------------------------------------------
    '   set up record mode
    '----------------------------------------------------------------------------------------------------------
    Private Sub setToolBarMode()

        ' Both the page and its window show the same title in either mode.
        Me.Title = "Account Update"
        Me.WindowTitle = "Account Update"

        If m_AccountID > 0 Then  ' --------------------existing record.

            ' The active flag only applies to accounts that already exist.
            chkIsActive.Visibility = Windows.Visibility.Visible

            ' Borderless grey fields make the number and name read as display text until hovered.
            txtAccountID.MinWidth = 65
            txtAccountID.BorderBrush = Brushes.White
            txtAccountID.BorderThickness = New Thickness(0)
            txtAccountName.BorderBrush = Brushes.White
            txtAccountName.BorderThickness = New Thickness(0)
            txtAccountID.Foreground = Brushes.Gray

            ' Existing records are saved with Update, not Save New, and only they can be deleted.
            btnSaveNew.Visibility = Windows.Visibility.Hidden
            sep1.Visibility = Windows.Visibility.Hidden
            btnUpdate.Visibility = Windows.Visibility.Visible
            sep2.Visibility = Windows.Visibility.Visible
            btnDelete.Visibility = Windows.Visibility.Visible

            ' The caption is overwritten by loadAccountDetails with the last-updated time when a
            ' header row is found.
            txtCaptionText.Text = "Account Update Preview"
            txtNotesCount.Visibility = Windows.Visibility.Visible

            lblAccountRange.Visibility = Windows.Visibility.Hidden

        Else

            ' New accounts are always created active; glAccountUpdate receives True for insert.
            chkIsActive.Visibility = Windows.Visibility.Hidden

            ' Blue borders and a wider number box mark the fields to be filled in.
            txtAccountID.BorderBrush = Brushes.LightBlue
            txtAccountID.MinWidth = 140
            txtAccountID.BorderThickness = New Thickness(1)
            txtAccountName.BorderBrush = Brushes.LightBlue
            txtAccountName.BorderThickness = New Thickness(1)
            txtAccountID.Foreground = Brushes.Black
            chkIsActive.IsChecked = True
            cmbCategory.IsEnabled = True

            ' Only Save New is offered for a new record.
            btnSaveNew.Visibility = Windows.Visibility.Visible
            sep1.Visibility = Windows.Visibility.Hidden
            btnUpdate.Visibility = Windows.Visibility.Hidden
            sep2.Visibility = Windows.Visibility.Hidden
            btnDelete.Visibility = Windows.Visibility.Hidden

            ' The notes box is hidden in this mode, so its counter is hidden too.
            txtNotesCount.Visibility = Windows.Visibility.Hidden
            lblAccountRange.Visibility = Windows.Visibility.Visible
        End If

    End Sub

    '------------------------------------------------------------------------------------------------------
    '---mouse enter set border to light blue
    '------------------------------------------------------------------------------------------------------
    Private Sub MouseEnter_UpdateMode(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Read-only boxes are skipped, so an existing account number keeps its borderless look.
        Dim txtbox As TextBox = DirectCast(e.Source, TextBox)
        If txtbox.IsReadOnly Then Return
        txtbox.BorderBrush = Brushes.LightBlue
        txtbox.BorderThickness = New Thickness(1)
    End Sub

    '------------------------------------------------------------------------------------------------------
    '---mouse leave
    '------------------------------------------------------------------------------------------------------
    Private Sub MouseLeave_UpdateModeLeave(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim txrbox As TextBox = DirectCast(e.Source, TextBox)
    End Sub

    '=============================================================================================
    '=============================================================================================
    '             account details
    '=============================================================================================
    '=============================================================================================

    '--- account details
    Private Sub loadAccountDetails()

        ' Catches service and conversion errors, logging them instead of raising.
        Try
            ' Clears any yellow warning left by an earlier failed load.
            Me.txtBalance.Background = Brushes.White

            ' Replacing the table drops any unsaved edits to the previous header row.
            m_dtHdr = AccountBalanceGL(m_AccountID)

            ' An empty result is shown as a new record with a visible warning on the balance
            ' field.
            If m_dtHdr.Rows.Count > 0 Then
                ' Bindings set below resolve against this view's first row.
                DataContext = m_dtHdr.DefaultView
                ' The BalanceValue column must convert to Decimal.
                txtBalance.Text = BalanceSuffix(My.Settings.CurrencySymbol, CDec(m_dtHdr.Rows(0).Item("BalanceValue")), "")
                txtCaptionText.Text = "Last Updated: " & m_dtHdr.Rows(0).Item("LastUpdated").ToString
                ' Shows the account number from this page's own ID rather than from the row.
                txtAccountID.Text = m_AccountID.ToString

                ' Bindings are attached only after the DataContext exists, and only when a row was
                ' found.
                bindingAccountName()
                bindingAccountType()
                bindingNotes()
                bindingActive()

            Else
                ' Defaults match those of a new record.
                chkIsActive.IsChecked = True
                txtNotes.Text = ""
                txtBalance.Background = Brushes.Yellow
                txtBalance.Text = "balance not found"
                txtCaptionText.Text = "New Record"
            End If

        Catch ex As Exception
            ' Load errors are logged without rethrowing.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try

    End Sub

    '--- binding - account name
    Private Sub bindingAccountName()
        ' Two-way binding with PropertyChanged writes each keystroke into the row, which marks it
        ' Modified for HasUpdatedRow.
        Dim myBinding As New System.Windows.Data.Binding("AccountName")
        myBinding.Mode = BindingMode.TwoWay
        myBinding.NotifyOnSourceUpdated = True
        myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtAccountName.SetBinding(TextBox.TextProperty, myBinding)
    End Sub

    '--- binding - account type
    Private Sub bindingAccountType()
        ' Updating SelectedValue from the row raises cmbCategory_SelectionChanged, which refreshes
        ' the range tooltip and m_CategoryID.
        Dim myBinding As New System.Windows.Data.Binding("AccountTypeID")
        myBinding.Mode = BindingMode.TwoWay
        myBinding.NotifyOnSourceUpdated = True
        myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        cmbCategory.SetBinding(System.Windows.Controls.Primitives.Selector.SelectedValueProperty, myBinding)
    End Sub

    '--- binding - notes
    Private Sub bindingNotes()
        ' Notes are bound to AddDescription and sent to the service as the notes argument on
        ' update.
        Dim myBinding As New System.Windows.Data.Binding("AddDescription")
        myBinding.Mode = BindingMode.TwoWay
        myBinding.NotifyOnSourceUpdated = True
        myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtNotes.SetBinding(TextBox.TextProperty, myBinding)
    End Sub

    '--- opening balance
    Private Sub txtOpeningBalance_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Clears the previous warning before revalidating on each key release.
        Me.txtOpeningBalance.ToolTip = ""
        Me.txtOpeningBalance.Background = Brushes.White

        Dim strBalance As String = txtOpeningBalance.Text
        Dim result As Decimal = 0
        ' The parsed value is discarded here; btnSaveNew_Click parses the text again before
        ' posting.
        If verifyDecimal.validNegative(strBalance, result) = False Then
            Me.txtOpeningBalance.ToolTip = "Entry must be a value"
            Me.txtOpeningBalance.Background = Brushes.Yellow
        End If
    End Sub

    '--- notes count
    Private Sub txtNotes_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        ' Counts down from 1000 characters. For example, 1005 characters briefly show "-5".
        txtNotesCount.Text = "(Characters Remaining " & (1000 - txtNotes.Text.Length).ToString & ")"
        ' Over 1000, the text is cut back to 1000, which raises this handler again with exactly
        ' 1000. Neither branch runs then, so the yellow warning stays until the length drops below
        ' 1000.
        If txtNotes.Text.Length.ToString > 1000 Then
            txtNotes.ToolTip = "Too many characters"
            txtNotes.Background = Brushes.Yellow
            txtNotes.Text = txtNotes.Text.Substring(0, 1000)
            ' Puts the caret at the end of the shortened text.
            txtNotes.SelectionStart = 1000
        ElseIf txtNotes.Text.Length.ToString < 1000 Then
            txtNotes.ToolTip = ""
            txtNotes.Background = Brushes.White
        End If
    End Sub

    '--- binding - active
    Private Sub bindingActive()
        ' IsActive is bound two-way, like the other header fields.
        Dim myBinding As New System.Windows.Data.Binding("IsActive")
        myBinding.Mode = BindingMode.TwoWay
        myBinding.NotifyOnSourceUpdated = True
        myBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        chkIsActive.SetBinding(CheckBox.IsCheckedProperty, myBinding)
    End Sub

    '=============================================================================================
    '=============================================================================================
    '             update
    '=============================================================================================
    '=============================================================================================

    '-----------------------------------------------------------------------------------
    '--- delete parent record
    '-----------------------------------------------------------------------------------
    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' Needs the bank and G/L update permission; a refusal returns without a message here.
        If UserPermissions.BankAndGLUpdates() = False Then Return
        ' An ID of 0 means the account was just deleted from this page.
        If m_AccountID = 0 Then Return

        Dim rtn As String = MessageBox.Show("Delete this account?", Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        ' Anything but OK in the confirmation stops the delete.
        If rtn <> MessageBoxResult.OK Then Return

        Dim rowsAffected As Integer = 0
        Dim editError As Integer = 0
        If editError < 0 Then Return

        '--- balance must be zero
        If m_dtHdr.Rows.Count = 0 Then Return
        ' Only an exact zero balance passes; any other value stops the delete with a message.
        If m_dtHdr.Rows(0).Item("BalanceValue") <> 0 Then
            MessageBox.Show("Balance must be zero before the account can be deleted. ", Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            Return
        End If

        Dim cF As gartara.IAccounts
        cF = ChannelFactoryA.CreateChannel
        ' The delete sends empty name and notes and type 0, identifying the account by ID and the
        ' action "delete".
        rowsAffected = cF.glAccountUpdate(m_AccountID, "", 0, "", "delete", True, My.Settings.UserID, m_UserS)
        CType(cF, Channels.IChannel).Close()
        ' The service count is read as a code: 0 means failure, 1 means the balance is not zero,
        ' and any other value means deleted.
        If rowsAffected = 0 Then
            txtCaptionText.Text = StringsE.TrnFailedAtServer
        ElseIf rowsAffected = 1 Then
            txtCaptionText.Text = StringsE.TrnFailedAtServer & " - Account balance not zero"
        Else
            txtCaptionText.Text = Strings1.RecordDeleted
            ' An asterisk after the name marks the record as deleted while it stays on screen.
            txtAccountName.Text = txtAccountName.Text & "*"
            ' Accepting changes stops the unsaved-changes prompt when leaving.
            m_dtHdr.AcceptChanges()
            ' Resetting the ID blocks further update or delete clicks.
            m_AccountID = 0
            ' The cached account index is cleared after the delete.
            AttributeCache.clearGLAccountIndexCache()
        End If

    End Sub

    '----------------------------------------------------------------------------------------------------------
    '   update parent record
    '----------------------------------------------------------------------------------------------------------
    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' Same permission and deleted-account guards as delete.
        If UserPermissions.BankAndGLUpdates() = False Then Return
        If m_AccountID = 0 Then Return

        Dim editError As Integer = 0
        ' Name and type come from the controls; notes and the active flag are read inside
        ' UpdateAccountDetails.
        If UpdateAccountDetails(m_AccountID, txtAccountName.Text, CInt(cmbCategory.SelectedValue)) = False Then
            Return
        End If
        ' The cached account index is cleared after the change.
        AttributeCache.clearGLAccountIndexCache()
        txtCaptionText.Text = Strings1.RecordUpdated
        ' Marks the header row unchanged so leaving no longer prompts.
        m_dtHdr.AcceptChanges()

        m_dtHdr.AcceptChanges()

        ' Returns the fields to their saved look.
        txtAccountID.Background = Brushes.White
        txtAccountName.ToolTip = "account name current"
        txtAccountID.ToolTip = txtAccountName.ToolTip
        txtAccountName.BorderThickness = New Thickness(0)

    End Sub

    '----------------------------------------------------------------------------------------------------------
    '   update account
    '----------------------------------------------------------------------------------------------------------
    Private Function UpdateAccountDetails(ByVal AccountID As Integer, ByVal AccountName As String, ByVal AccountTypeID As Integer) As Boolean

        Dim rowsAffected As Integer = 0
        Dim editError As Boolean = False
        If editError Then Return False

        Try
            ' The wait cursor is restored in Finally on every path.
            Me.Cursor = Cursors.Wait
            Dim cF As gartara.IAccounts
            cF = ChannelFactoryA.CreateChannel
            Try
                ' Sends the action "update" with the current notes and the checkbox's IsChecked
                ' value.
                rowsAffected = cF.glAccountUpdate(AccountID, AccountName, AccountTypeID, txtNotes.Text, "update", chkIsActive.IsChecked, My.Settings.UserID, m_UserS)
                ' The channel is closed on success, and aborted and rethrown on failure, so the
                ' outer Catch logs it and returns False.
                CType(cF, Channels.IChannel).Close()
            Catch
                CType(cF, Channels.IChannel).Abort()
                Throw
            End Try
            ' Zero rows from the server counts as failure.
            If rowsAffected = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Return False
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
            Return False
        Finally
            Me.Cursor = Cursors.Arrow
        End Try

        ' Reached only after the server reports at least one affected row.
        Return True

    End Function


    '=============================================================================================
    '=============================================================================================
    '             new
    '=============================================================================================
    '=============================================================================================

    '--- save
    Private Sub btnSaveNew_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' Same update permission as edit and delete.
        If UserPermissions.BankAndGLUpdates() = False Then Return

        '--- whiteout
        txtAccountName.Background = Brushes.White
        ' Clears highlights from an earlier failed attempt; each check below sets its own.
        txtAccountID.Background = Brushes.White
        cmbCategory.Background = Brushes.White

        Dim validId As Boolean = True

        '--- valid whole number
        If isWholeNumber.valid(txtAccountID.Text) = False Then
            txtAccountID.ToolTip = "Enter a whole number. e.g.(1,2,3..)"
            txtAccountID.Background = Brushes.Yellow
            validId = False
            Return
        End If

        '--- account type
        Dim i As Integer = cmbCategory.SelectedIndex
        ' Without a selected type there are no limits to check against.
        If i < 0 Then
            cmbCategory.ToolTip = "Account type must be selected"
            cmbCategory.Background = Brushes.Yellow
            validId = False
            Return
        End If

        '--- account id
        If Convert.ToInt32(txtAccountID.Text) < dtType.Rows(i).Item("LowerLimit") OrElse _
            Convert.ToInt32(txtAccountID.Text) > dtType.Rows(i).Item("UpperLimit") Then
            Dim mssg As String = MessageBox.Show("Account No Outside Range " & _
                                      Convert.ToDecimal(dtType.Rows(i).Item("LowerLimit")).ToString("N0") & " - " & Convert.ToDecimal(dtType.Rows(i).Item("UpperLimit")).ToString("N0") _
            , Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            If mssg = MessageBoxResult.Cancel Then Return
        End If

        '--- account name
        If txtAccountName.Text = "" Then
            txtAccountName.ToolTip = "Account name must be entered."
            txtAccountName.Background = Brushes.Yellow
            validId = False
            Return
        End If

        '--- opening balance
        If txtOpeningBalance.IsVisible Then
            If IsNumeric(txtOpeningBalance.Text) Then
                If Convert.ToDecimal(txtOpeningBalance.Text) = 0 Then
                    Dim rtn As String = MessageBox.Show("Opening balance not specified", "New Account Save", MessageBoxButton.OKCancel, MessageBoxImage.Question)
                    If rtn = MessageBoxResult.Cancel Then Return
                End If
            End If
        End If

        '--- check existing account id or name
        Me.Cursor = Cursors.Wait
        Dim dtFind As New DataTable
        ' Duplicate checks use the cached account index.
        dtFind = AttributeCache.GLAccountIndex()
        Me.Cursor = Cursors.Arrow
        For i2 As Int32 = 0 To dtFind.Rows.Count - 1
            ' Names match case-insensitively, so "Cash" and "CASH" clash.
            If String.Compare(txtAccountName.Text, CStr(dtFind.Rows(i2)("Name")), True) = 0 Then
                txtAccountName.ToolTip = "Account Name already exists. "
                txtAccountName.Background = Brushes.Yellow
                validId = False
                Return
            End If
            ' The first clash on name or number stops the save and highlights that field.
            If Convert.ToInt32(txtAccountID.Text) = dtFind.Rows(i2)("AccountNo") Then
                txtAccountID.ToolTip = "Account no already exists. "
                txtAccountID.Background = Brushes.Yellow
                validId = False
                Return
            End If
        Next

        If validId = True Then

            Dim rowsAffected As Integer = 0

            Try
                Me.Cursor = Cursors.Wait
                Dim cF As gartara.IAccounts
                cF = ChannelFactoryA.CreateChannel

                Try
                    ' Inserts with the typed number, name and selected type, no notes, and the
                    ' account marked active.
                    rowsAffected = cF.glAccountUpdate(Convert.ToInt32(txtAccountID.Text), txtAccountName.Text, CType(cmbCategory.SelectedValue, Integer), "", "insert", True, My.Settings.UserID, m_UserS)
                    CType(cF, Channels.IChannel).Close()
                Catch
                    CType(cF, Channels.IChannel).Abort()
                    Throw
                End Try
                ' Zero rows from the server means the insert failed and nothing else is posted.
                If rowsAffected = 0 Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer
                    Return
                End If

                '--- save
                m_AccountID = Convert.ToInt32(txtAccountID.Text)

                '--- opening balance transaction
                If txtOpeningBalance.IsVisible = True Then
                    Dim result As Decimal = 0
                    ' The opening balance is posted only when the text parses. If posting fails,
                    ' the method returns with the account already created and the caption set by
                    ' insertOpeningBalance.
                    If verifyDecimal.validNegative(txtOpeningBalance.Text, result) = True Then
                        If insertOpeningBalance(Convert.ToInt32(txtAccountID.Text), result) = False Then
                            Return
                        End If
                    End If
                End If

                ' Switches to existing-record layout, then reloads the header row that the service
                ' now returns.
                modeSetup()
                loadAccountDetails()
                txtCaptionText.Text = Strings1.RecordSaved
                ' The cached account index is cleared after the insert.
                AttributeCache.clearGLAccountIndexCache()

            Catch ex As Exception
                ' Errors after the insert are logged; the Finally block still restores the cursor.
                ErrorLog.WriteMsg(StringsE.UnableToSaveRecord(Title), ex, False)
                Return
            Finally
                Me.Cursor = Cursors.Arrow
            End Try

        End If

    End Sub

    '--- insert opening balance
    Private Function insertOpeningBalance(ByVal NewAccountID As Integer, ByVal openingBal As Decimal) As Boolean

        '--- no opening balance
        If openingBal = 0 Then Return True

        '--- opening balance > 0
        Dim mthd As String
        Dim contraMthd As String

        '--- opening balance < 0
        If openingBal < 0 Then
            openingBal = Math.Abs(openingBal)
            mthd = "Debit"
            contraMthd = "Credit"
        Else
            '--- opening balance > 0
            mthd = "Credit"
            contraMthd = "Debit"
        End If

        '--- parent balance opening balance
        Dim obj As New glDefault
        ' The contra account comes from glDefault after verifyOpeningBalance succeeds; a failure
        ' stops the posting before any ledger line is added.
        If obj.verifyOpeningBalance() = False Then Return False
        Dim ContraBalID As Integer = obj.AccountID

        '--- add ledger post
        Dim ntr As New glTransactions
        ' Each leg names the other account as its counterpart, so both sides carry the same amount
        ' under the opening-balance transaction type.
        If ntr.addLedgerPostGL(NewAccountID, openingBal, mthd, "Opening Balance", 1, ContraBalID, True, glTrnTypes.OpeningBal) = False Then Return False

        '--- contra account
        If ntr.addLedgerPostGL(ContraBalID, openingBal, contraMthd, "Opening Balance", 1, NewAccountID, True, glTrnTypes.OpeningBal) = False Then Return False

        '--- post journal
        Dim pjrnl As Integer = ntr.postToGeneralLedger(DatePickerTransactionNew.SelectedDate, glJournalCategories.GeneralJournal)
        ' Results from 0 through 98 are treated as failure. Anything else, including negative
        ' values, counts as posted: 5 fails, while 1234 or -1 succeeds.
        If pjrnl >= 0 And pjrnl < 99 Then
            txtCaptionText.Text = StringsE.TrnFailedAtServer
            Return False
        Else
            txtCaptionText.Text = Strings1.RecordSaved
            Return True
        End If

    End Function

    '=============================================================================================
    '=============================================================================================
    ' charting
    '=============================================================================================
    '=============================================================================================

    '----------------------------------------------------------------------------------------------------------
    '   chart 6 month indicator
    '----------------------------------------------------------------------------------------------------------
    Private Sub chk6Months_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        '--- initialise
        lf = 0

        ' Switches the display format and checkbox label to match the new state.
        setDateFormatChart()

        ' Clearing and restoring the date makes bound controls redraw in the new format. With lf
        ' at 0, these changes don't reload the chart.
        Dim olddate As Date = DatePickerTransactionChart.SelectedDate
        DatePickerTransactionChart.SelectedDate = Nothing
        DatePickerTransactionChart.SelectedDate = olddate

        '--- initialise
        lf = 1

        ' Loads once, after lf is back to 1, instead of once per date change.
        loadChartDataAccounts()
        e.Handled = True

    End Sub

    ''' <summary>
    ''' The first method parameter of the "strFormat2" ObjectDataProvider resource is the date
    ''' format used by the bound date display.
    ''' </summary>
    Private Sub setDateFormatChart()

        '--- change 6 months
        Dim objDP1 As ObjectDataProvider = CType(Me.Resources.Item("strFormat2"), ObjectDataProvider)

        ' Week mode uses the display format from settings; six-month mode shows the month name and
        ' year.
        If Not Me.chk6Months.IsChecked Then

            Me.chk6Months.Content = "Week Ending"
            Me.chk6Months.ToolTip = "week ending"
            objDP1.MethodParameters(0) = settings.getDisplayDateformat()

        Else

            Me.chk6Months.Content = "6 Months"
            Me.chk6Months.ToolTip = "6 months ending"
            objDP1.MethodParameters(0) = "MMMM  yyyy"

        End If

        '--- refresh
        objDP1.Refresh()

    End Sub

    '------------------------------------------------------------------------------------------------------
    '---chart
    '------------------------------------------------------------------------------------------------------
    Private Sub DatePickerTransactionChart_SelectedDateChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' Reloads on every date change; loadChartDataAccounts itself returns while lf is 0.
        loadChartDataAccounts()
        e.Handled = True
    End Sub

    Private Sub cmbChartReport_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' Ignored during setup, but still marked handled.
        If lf = 0 Then
            e.Handled = True
            Return
        End If

        ' A new report starts from fresh interval bounds.
        fromDate = Now
        tillDate = Now

        loadChartDataAccounts()
        e.Handled = True
    End Sub

    '------------------------------------------------------------------------------------------------------
    '---chart day back
    '------------------------------------------------------------------------------------------------------
    Private Sub btnPreviousDayChart_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Steps one day in week mode and one month in six-month mode. For example, 15 March
        ' becomes 14 March or 15 February, and the date change reloads the chart.
        If Me.chk6Months.IsChecked.GetValueOrDefault = False Then
            Me.DatePickerTransactionChart.SelectedDate = Me.DatePickerTransactionChart.SelectedDate.Value.AddDays(-1)
        Else
            Me.DatePickerTransactionChart.SelectedDate = Me.DatePickerTransactionChart.SelectedDate.Value.AddMonths(-1)
        End If
    End Sub

    Private Sub btnNextDayChart_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Forward step, with the same day or month rule as the back button.
        If Me.chk6Months.IsChecked.GetValueOrDefault = False Then
            Me.DatePickerTransactionChart.SelectedDate = Me.DatePickerTransactionChart.SelectedDate.Value.AddDays(1)
        Else
            Me.DatePickerTransactionChart.SelectedDate = Me.DatePickerTransactionChart.SelectedDate.Value.AddMonths(1)
        End If
    End Sub

    '--- chart data
    Private Sub loadChartDataAccounts()

        Try
            ' Guard for the setup phase and for the chk6Months_Click reset.
            If lf = 0 Then Return

            Dim gl As New glData

            ' DateInterval works out the range into gl. If it returns False, the chart keeps its
            ' old series.
            If Not settings.DateInterval(DatePickerTransactionChart, gl, Convert.ToBoolean(Me.chk6Months.IsChecked), fromDate, tillDate, False) Then Return

            ' Old series are removed before any new ones are added.
            chart1.Series.Clear()

            ' Title names the report and account, for example "... for Account: Cash (1010)".
            Me.txtChart1Title.Text = Me.cmbChartReport.Text.ToString & " for Account: " & Me.txtAccountName.Text & " (" & m_AccountID.ToString & ")  "
            Me.DatePickerTransactionChart.IsEnabled = True

            ' Only the first report entry builds series. For other entries the chart stays empty,
            ' but titles are still updated.
            If Me.cmbChartReport.SelectedIndex = 0 Then
                setUpChart(gl)
            End If

            ' The subtitle shows the week-ending date in week mode, or the month range from gl in
            ' six-month mode.
            If Not Me.chk6Months.IsChecked Then
                Me.txtChartSubTitle.Text = "Week Ending: " & Me.DatePickerTransactionChart.SelectedDate.Value.ToString(settings.getDisplayDateformat) & _
                                           "    Printed: " & Date.Now.ToString(settings.getDisplayDateformat) & _
                                           "    Company: " & My.Settings.AccountName
            Else
                Me.txtChartSubTitle.Text = Strings1.DateInterval(gl.fromDate.ToString("MMMM yyyy") & " to " & gl.tillDate.ToString("MMMM yyyy")) & _
                                           "    Printed: " & Date.Now.ToString(settings.getDisplayDateformat) & _
                                           "    Company: " & My.Settings.AccountName
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Chart Data"), ex, False)
        End Try

    End Sub

    Private Sub setUpChart(gl As glData)

        Try
            ' Fills dtChart from the "gl_summary" journal; on failure no series are added.
            If loadChartDataDB(gl, "gl_summary") = False Then Return

            '--- debits
            Dim objSeriesA As New System.Windows.Controls.DataVisualization.Charting.ColumnSeries
            ' Debits and credits become two column series over the same rows.
            objSeriesA.Title = "Debits " & My.Settings.CurrencySymbol
            objSeriesA.DataPointStyle = CType(Me.Resources.Item("ColumnDataPointYellowDebits"), Style)
            objSeriesA.DependentValueBinding = New Binding("Debits")
            ' The X axis reads the Month column in six-month mode and the Day column in week mode.
            If Me.chk6Months.IsChecked.GetValueOrDefault = True Then
                objSeriesA.IndependentValueBinding = New Binding("Month")
            Else
                objSeriesA.IndependentValueBinding = New Binding("Day")
            End If
            objSeriesA.ItemsSource = dtChart.DefaultView
            chart1.Series.Add(objSeriesA)

            '--- credits
            Dim objSeriesB As New System.Windows.Controls.DataVisualization.Charting.ColumnSeries
            ' Credits use the same rows and axis column as debits, with their own style.
            objSeriesB.Title = "Credits " & My.Settings.CurrencySymbol
            objSeriesB.DataPointStyle = CType(Me.Resources.Item("ColumnDataPointBlueCredits"), Style)
            objSeriesB.DependentValueBinding = New Binding("Credits")
            If Me.chk6Months.IsChecked.GetValueOrDefault = True Then
                objSeriesB.IndependentValueBinding = New Binding("Month")
            Else
                objSeriesB.IndependentValueBinding = New Binding("Day")
            End If
            objSeriesB.ItemsSource = dtChart.DefaultView
            chart1.Series.Add(objSeriesB)

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Chart"), ex, False)
        End Try

    End Sub

    '--- data for chart
    Private Function loadChartDataDB(gl As glData, Journal As String) As Boolean
        '-------------retrieve data from DB

        Dim cF As gartara.IAccounts = Nothing
        Try
            ' Returns False while lf is 0, so setUpChart adds no series.
            If lf = 0 Then Return False

            Me.Cursor = Cursors.Wait
            ' Clears the series before the service call so stale columns don't show during a
            ' failed load.
            Me.chart1.Series.Clear()

            cF = ChannelFactoryA.CreateChannel
            ' The fourth argument is True in week mode and False in six-month mode.
            dtChart = cF.jrTrendsload(gl, Journal, m_AccountID, Not Me.chk6Months.IsChecked, My.Settings.UserID, m_UserS)
            CType(cF, Channels.IChannel).Close()

            Me.Cursor = Cursors.Arrow

            Return True

        Catch ex As Exception
            ' Aborts the channel only if it was created before the error.
            If cF IsNot Nothing Then CType(cF, Channels.IChannel).Abort()
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Chart Data"), ex, False)
            Return False
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------------
    '   data to clipboard
    '----------------------------------------------------------------------------------------------------------
    Private Sub Click_chartDataCopyToClipBoard(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Copies the raw chart rows as text, on whichever tab the menu is opened.
        System.Windows.Clipboard.SetDataObject(TableToString(Me.dtChart, True), True)
    End Sub

    Private Sub Click_chartCopyToClipBoard(ByVal sender As Object, ByVal e As RoutedEventArgs)
        '---chart to bitimages
        Dim height As Integer = Me.chart1.ActualHeight
        ' Uses the chart's on-screen size, rounded to whole pixels, rendered at 96 DPI.
        Dim width As Integer = Me.chart1.ActualWidth
        Dim rtb As New RenderTargetBitmap(width, height, 96, 96, PixelFormats.Pbgra32)
        rtb.Render(Me.chart1)
        Dim data As New DataObject()
        ' Puts the rendered image on the clipboard as a bitmap, and the data stays after the
        ' application closes.
        data.SetData(DataFormats.Bitmap, rtb, True)
        Clipboard.SetDataObject(data, True)
    End Sub


    '=============================================================================================
    '=============================================================================================
    '             unload
    '=============================================================================================
    '=============================================================================================

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        '--- Unhook the Navigating event  
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
        ' Saves the chart-period choice so the next Page_Loaded restores it.
        saveIndexes()
    End Sub

    '--- save settings
    Private Sub saveIndexes()

        ' Registry errors are swallowed; failing to save the setting never blocks unloading.
        Try
            '--set the key entries
            Dim crKey As RegistryKey
            crKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not crKey Is Nothing Then
                ' Stores "True" or "False", which Page_Loaded reads back with Convert.ToBoolean.
                crKey.SetValue("month", chk6Months.IsChecked.ToString)
                crKey.Close()
            Else
                Dim crKey1 As RegistryKey
                Dim crKey2 As RegistryKey
                ' On first save, creates the parent key under Software and a subkey named after
                ' this page, then writes the value there.
                crKey1 = Registry.CurrentUser.OpenSubKey("Software", True)
                crKey2 = crKey1.CreateSubKey("Beltevex")
                crKey = crKey2.CreateSubKey(Me.Name)
                crKey.SetValue("month", chk6Months.IsChecked.ToString)
                crKey.Close()
                crKey2.Close()
                crKey1.Close()
            End If
        Catch ex As Exception

        End Try

    End Sub

End Class
