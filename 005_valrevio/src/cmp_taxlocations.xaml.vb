' Maintains one tax location: its code and name, the tax codes attached to it, and per-item tax
' code assignments for that location. getHeader fetches a three-table DataSet from the company
' service: table 0 is the header row with supplier and customer counts, table 1 holds the
' location's tax codes, and table 2 holds the item codes. The grids and bound textboxes are fed
' from that DataSet, and modeSetup switches the toolbar between new-record and edit layouts by
' whether table 0 has a row. Every change opens a short-lived ICompany channel. Only after a
' non-zero result is the local DataSet patched and the shared "Attributes" cache entries cleared.
' Leaving the page is intercepted to prompt about unsaved header edits, and the item tax code
' selection is kept in the current user's registry between visits.
Option Compare Text

Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports gartara
Imports pelrirex

''' <summary>
''' Page state lives in the fields below; dsIndex is replaced on each getHeader call, so handlers
''' always read the latest server snapshot rather than holding their own copies.
''' </summary>
Public Class TaxLocationPage2
    ''' <summary>
    ''' Id of the location being edited. A positive value is a saved location; -1 is set for a new
    ''' record, and 0 follows a delete or a failed insert. Add handlers require a value above 0,
    ''' while the delete handlers only reject 0.
    ''' </summary>
    Dim m_LocationID As Integer
    ''' <summary>
    ''' Starts with no tables, which is why several methods first test Tables.Count = 0. After a
    ''' successful getHeader it holds tables 0, 1 and 2 as described above.
    ''' </summary>
    Dim dsIndex As New DataSet
    ''' <summary>
    ''' Load flag: 0 while Page_Loaded is filling controls so tab1_SelectionChanged ignores early
    ''' events, then 1 once the tax codes are loaded.
    ''' </summary>
    Dim lf As Integer
    ''' <summary>
    ''' Private copy of the cached tax code table; cmbCodes is bound to its view, so
    ''' cmbCodes.SelectedIndex indexes its rows directly. NewItemEntry also reads it with
    ''' cmbItemCodes' index, which relies on the cache and this copy keeping rows in the same order.
    ''' </summary>
    Dim dtTaxCodes As New DataTable

    ''' <summary>
    ''' The argument becomes m_LocationID, the location id that getHeader loads; it is stored before
    ''' InitializeComponent so it is set before any Loaded handler runs.
    ''' </summary>
    Sub New(ByVal DiscountID As Integer)

        m_LocationID = DiscountID

        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Order matters: tax codes are loaded with lf at 0, then lf is raised before getHeader so tab
    ''' selection events update the caption. modeSetup reads dsIndex.Tables(0), so it depends on
    ''' getHeader having filled dsIndex.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        '-----------------------------------------------
        'Purpose:   When form loads fill the pricelists datagrid 
        'Parameters: NA
        '-----------------------------------------------

        lf = 0
        statBarSettings()
        loadTaxCode()
        lf = 1
        getHeader()

        modeSetup()

        ' The service is kept in a field so Page_UnLoaded removes the handler from the same
        ' service it was added to.
        m_navigationService = NavigationService
        AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    Dim m_navigationService As NavigationService

    ''' <summary>
    ''' Only a Cancel answer to the unsaved-changes prompt stops navigation; None (no data) and OK
    ''' (no changes, or the user accepts losing them) let it proceed.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs)

        If HasUpdatedRow() = MessageBoxResult.Cancel Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Returns None when nothing is loaded, OK when the header row is unchanged, and otherwise the
    ''' user's OK/Cancel answer. Typing in txtTagNo or txtTagName writes through the two-way
    ''' bindings into row 0 of table 0, which sets its RowState to Modified and triggers the prompt
    ''' until UpdateCodes accepts the changes.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult
        '-----------------------------------------------
        'Purpose: Check for unsaved changes  
        'Parameters: NA
        'Returns       - MessageBoxResuly
        '-----------------------------------------------
        '

        Dim rI As Integer = 0
        Dim wasChanged As Boolean = False

        ' No tables exist until getHeader has succeeded, so there is nothing to check.
        If dsIndex.Tables.Count = 0 Then Return MessageBoxResult.None

        If dsIndex.Tables(0).Rows.Count > 0 Then
            ' Only the single header row is inspected; tax code and item rows are always accepted
            ' as soon as they are added or removed, so they never stay Modified.
            If dsIndex.Tables(0).Rows(rI).RowState = DataRowState.Modified Then wasChanged = True
        End If


        If wasChanged Then

            ' OK discards the edits by letting navigation continue; Cancel keeps the user on the
            ' page.
            Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl, Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        Else
            Return MessageBoxResult.OK
        End If


    End Function
    Private Sub statBarSettings()

    End Sub
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' Ends the whole application rather than navigating away from this page.
        Application.Current.Shutdown()
    End Sub
    Private Sub mnuAdminHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        getHelpFile()
    End Sub
    Private Sub mnuAdminAbout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Shown modelessly, so the page stays usable while the About window is open.
        Dim frm As New frmAbout
        frm.Show()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        getHelpFile()
    End Sub


    ''' <summary>
    ''' Opens the user manual at the tax administration index, centred and modeless, titled with
    ''' this page's window title.
    ''' </summary>
    Private Sub getHelpFile()
        Dim win As Window

        win = New ManualWindow(UserManual.TaxAdministrationIndex, Me.WindowTitle)


        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        win.Show()

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        closeEventNav()
    End Sub

    ''' <summary>
    ''' Goes back through the journal when possible, otherwise to a fresh dashboard; either route
    ''' raises Navigating, so the unsaved-changes prompt still applies.
    ''' </summary>
    Private Sub closeEventNav()

        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim page1 As NavigationService = NavigationService.GetNavigationService(Me)
            Dim frmList As DashboardPage
            frmList = New DashboardPage()
            page1.Navigate(frmList)
        End If
    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        '-----------------------------------------------
        'Purpose: Copy datatable to excel
        'Parameters: NA
        '-----------------------------------------------

        If dsIndex.Tables.Count = 0 Then Exit Sub
        ' The selected tab decides which table is exported: the details tab maps to table 1 (tax
        ' codes) and the items tab to table 2 (item codes); any other tab exports nothing. Option
        ' Compare Text makes these name matches ignore case.
        Dim item As TabItem = CType(tab1.SelectedItem, TabItem)

        If item.Name = "TabPageDetails" Then
            Dim excelt As ExcelPrintData
            excelt = New ExcelPrintData()

            excelt.CopyToExcel(dsIndex.Tables(1), "")
        ElseIf item.Name = "TabPageItems" Then
            Dim excelt As ExcelPrintData
            excelt = New ExcelPrintData()

            excelt.CopyToExcel(dsIndex.Tables(2), "")

        End If

    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        '-----------------------------------------------
        'Purpose: Print Datagrid
        'Parameters: NA
        '-----------------------------------------------'

        If dsIndex.Tables.Count = 0 Then Exit Sub
        Dim item As TabItem = CType(tab1.SelectedItem, TabItem)

        If item.Name = "TabPageDetails" Then
            Dim printT As PrintGrids
            printT = New PrintGrids()
            ' A copy is handed to the printer, so the print job is not affected by later edits to
            ' the live table.
            printT.SourceTable = dsIndex.Tables(1).Copy
            ' The heading lines combine the code and name, then the supplier and customer count
            ' text built by readSubHeader.
            printT.PrintDatatable(Me.Title, txtTagNo.Text + "  " + txtTagName.Text, txtSupplier.Text + "     " + txtCustomer.Text, item.Header, False, False)
        ElseIf item.Name = "TabPageItems" Then
            Dim printT As PrintGrids
            printT = New PrintGrids()
            printT.SourceTable = dsIndex.Tables(2).Copy
            printT.PrintDatatable(Me.Title, txtTagNo.Text + "  " + txtTagName.Text, txtSupplier.Text + "     " + txtCustomer.Text, item.Header, False, False)

        End If

    End Sub

    '------------Tag
    Private Sub NewItemRecord_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)

        '-----------------------------------------------
        'Purpose: Edit mode new record
        'Parameters: e As KeyEventArgs
        '-----------------------------------------------

        If (e.Key = Key.Enter) Or (e.Key = Key.Return) Or (e.Key = Key.Return) Then
            ' Enter only saves while in new-record mode (id 0 or -1); on a saved location it does
            ' nothing, and changes go through btnUpdate instead.
            If m_LocationID > 0 Then Exit Sub
            saveNew()
        End If

    End Sub
    ''' <summary>
    ''' Switches to entering a new location. dsIndex.Clear empties the rows but keeps the tables, so
    ''' modeSetup finds no header row and shows the new-record layout, and readSubHeader replaces
    ''' the counts with the not-found text.
    ''' </summary>
    Private Sub btnNewRecord_Click(sender As Object, e As RoutedEventArgs)

        '-----------------------------------------------
        'Purpose: Toggle      new record mode 
        'Parameters: NA
        '-----------------------------------------------

        m_LocationID = -1
        dsIndex.Clear()
        modeSetup()
        readSubHeader()
    End Sub

    Private Sub MouseEnter_UpdateMode(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)

        '-----------------------------------------------
        'Purpose: Colour sender on mouse enter
        'Parameters: e As MouseEventArgs
        '-----------------------------------------------

        Dim item As TextBox = CType(e.Source, TextBox)

        ' Read-only textboxes get no hover highlight, so only editable fields look editable.
        If item.IsReadOnly Then Exit Sub
        item.BorderBrush = Brushes.LightBlue
        item.BorderThickness = New Windows.Thickness(1)

    End Sub
    Private Sub MouseLeave_UpdateModeLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)


        '-----------------------------------------------
        'Purpose: on mouse leave
        'Parameters: e As MouseEventArgs
        '-----------------------------------------------

        Dim item As TextBox = CType(e.Source, TextBox)

    End Sub

    ''' <summary>
    ''' Reloads everything from the server for the current id, discarding unsaved edits to the bound
    ''' textboxes.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        lf = 1
        getHeader()
        modeSetup()
    End Sub

    ''' <summary>
    ''' With a header row the page is in edit mode: borderless code and name, Update and Delete
    ''' shown, Save New hidden. With none, for example after btnNewRecord sets the id to -1, it
    ''' shows bordered fields, Save New and the "New Record" caption.
    ''' </summary>
    Private Sub modeSetup()

        'Set the display modes
        If dsIndex.Tables(0).Rows.Count > 0 Then
            btnNewRecordMode.Visibility = Windows.Visibility.Visible
            sepNewRecordMode.Visibility = Windows.Visibility.Visible
            txtTagNo.MinWidth = 100
            txtTagNo.BorderThickness = New Windows.Thickness(0)
            txtTagName.BorderThickness = New Windows.Thickness(0)
            btnSaveNew.Visibility = Windows.Visibility.Collapsed
            sep1.Visibility = Windows.Visibility.Collapsed
            btnUpdate.Visibility = Windows.Visibility.Visible
            sep2.Visibility = Windows.Visibility.Visible
            btnDelete.Visibility = Windows.Visibility.Visible

        Else
            ' Hidden rather than Collapsed keeps the new-record button's space in the layout, so
            ' the toolbar does not shift between modes.
            btnNewRecordMode.Visibility = Windows.Visibility.Hidden
            sepNewRecordMode.Visibility = Windows.Visibility.Hidden
            txtTagNo.MinWidth = 150
            txtTagNo.BorderThickness = New Windows.Thickness(1)
            txtTagName.BorderThickness = New Windows.Thickness(1)
            btnSaveNew.Visibility = Windows.Visibility.Visible
            sep1.Visibility = Windows.Visibility.Collapsed
            btnUpdate.Visibility = Windows.Visibility.Collapsed
            sep2.Visibility = Windows.Visibility.Collapsed
            btnDelete.Visibility = Windows.Visibility.Collapsed
            txtCaptionText.Text = "New Record"
        End If

    End Sub

    ''' <summary>
    ''' One service call returns all three tables for the current id; "loc_admin" is passed through
    ''' as the first argument. The channel is closed before binding, so the grids work purely from
    ''' the local DataSet.
    ''' </summary>
    Private Sub getHeader()

        '-----------------------------------------------
        'Purpose: Get header information 
        'Parameters: NA
        '-----------------------------------------------
        Try

            Dim companyChannel As ICompany
            companyChannel = ChannelFactoryC.CreateChannel
            dsIndex = companyChannel.loadTaxLocationsCodes("loc_admin", m_LocationID, My.Settings.UserID, m_UserS)
            CType(companyChannel, ICommunicationObject).Close()

            ' SelectedValuePath makes dgTaxCodes1.SelectedValue the row's TaxCodeID, which
            ' btnDeleteDefaultTaxCode sends to the service.
            dgTaxCodes1.SelectedValuePath = "TaxCodeID"
            dgTaxCodes1.ItemsSource = dsIndex.Tables(1).DefaultView
            dgItemCodes.ItemsSource = dsIndex.Tables(2).DefaultView


            ' Marking TaxCodeID as Hidden affects anything that honours ColumnMapping, such as
            ' DataSet XML output; the column itself stays in the table and is still read by the
            ' handlers.
            dsIndex.Tables(1).Columns("TaxCodeID").ColumnMapping = MappingType.Hidden
            dsIndex.Tables(2).Columns("TaxCodeID").ColumnMapping = MappingType.Hidden
            ' Same "Row n of m" text as dgItemCodes_SelectionChanged; with no selection
            ' SelectedIndex is -1, giving "Row 0 of m".
            lblItemsIndex.Text = "Row " + (dgItemCodes.SelectedIndex + 1).ToString + " of " + dgItemCodes.Items.Count.ToString
            ' Exactly one header row is needed to bind the code and name textboxes. Zero rows, as
            ' for a new or unknown id, leaves DataContext at Nothing so the textboxes have no
            ' source row.
            If dsIndex.Tables(0).Rows.Count = 1 Then
                DataContext = dsIndex.Tables(0).DefaultView
                bindingNameValue()
                bindingDescriptionValue()
                modeSetup()
            Else
                DataContext = Nothing

            End If

            ' Failures anywhere here are logged only; dsIndex keeps whatever it held when the
            ' exception was thrown.
            setTextPositionsPreview()
            readSubHeader()
            txtCaptionText.Text = Strings1.RecordsFound(dgTaxCodes1.Items.Count)

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "List"), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' TwoWay with PropertyChanged pushes every keystroke into the "Code" column of the current
    ''' DataContext row, which is what makes HasUpdatedRow see a Modified row. Calling SetBinding
    ''' again on reload replaces the earlier binding.
    ''' </summary>
    Private Sub bindingNameValue()

        '-----------------------------------------------
        'Purpose: Defines databinding 
        'Parameters: NA
        '-----------------------------------------------

        Dim b As New Binding("Code")
        b.Mode = BindingMode.TwoWay
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtTagNo.SetBinding(TextBox.TextProperty, b)
    End Sub

    ''' <summary>
    ''' Same binding setup as bindingNameValue, for the "CodeName" column shown in txtTagName.
    ''' </summary>
    Private Sub bindingDescriptionValue()

        '-----------------------------------------------
        'Purpose: Defines databinding 
        'Parameters: NA
        '-----------------------------------------------

        Dim b As New Binding("CodeName")
        b.Mode = BindingMode.TwoWay
        b.NotifyOnSourceUpdated = True
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtTagName.SetBinding(TextBox.TextProperty, b)
    End Sub


    ''' <summary>
    ''' cmbCodes gets its own copy of the cached tax codes, while cmbItemCodes is bound straight to
    ''' the cache's view. The item code combo's last selected index is then restored from the
    ''' registry value written by Page_UnLoaded, defaulting to 0 when the value is absent.
    ''' </summary>
    Private Sub loadTaxCode()

        '-----------------------------------------------
        'Purpose: Load tax codes
        'Parameters: NA

        Try
            dtTaxCodes = AttributeCache.TaxCodes.Copy

            cmbCodes.ItemsSource = dtTaxCodes.DefaultView

            cmbItemCodes.ItemsSource = AttributeCache.TaxCodes.DefaultView

            Dim keyCombo As Microsoft.Win32.RegistryKey
            keyCombo = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)

            If Not keyCombo Is Nothing Then
                ' The value is stored as a string such as "2", so Convert.ToInt32 turns it back
                ' into index 2.
                cmbItemCodes.SelectedIndex = Convert.ToInt32(keyCombo.GetValue("itemcode", 0))
                keyCombo.Close()
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Tax Codes"), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Marking the routed SelectionChanged event handled stops it from reaching ancestor
    ''' SelectionChanged handlers.
    ''' </summary>
    Private Sub cmbCodes_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    Private Sub dgTaxCodes1_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        '-----------------------------------------------
        'Purpose: Datagrid selectionchanged 
        'Parameters: NA
        '-----------------------------------------------
        txtCaptionText.Text = Strings1.RecordsFound(dgTaxCodes1.Items.Count)
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Keeps the caption's record count in step with the grid on the newly selected tab; ignored
    ''' while lf is 0 during loading.
    ''' </summary>
    Private Sub tab1_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        '-----------------------------------------------
        'Purpose: Datagrid selectionchanged 
        'Parameters: NA
        '-----------------------------------------------
        If lf = 0 Then Exit Sub
        Dim item As TabItem = CType(tab1.SelectedItem, TabItem)

        If item.Name = "TabPageDetails" Then
            txtCaptionText.Text = Strings1.RecordsFound(dgTaxCodes1.Items.Count)

        ElseIf item.Name = "TabPageItems" Then
            txtCaptionText.Text = Strings1.RecordsFound(dgItemCodes.Items.Count)

        End If


    End Sub

    ''' <summary>
    ''' Rebuilds the supplier and customer count lines from the header row. Both blocks are first
    ''' reset, so with no tables or no header row the supplier line shows the not-found text and the
    ''' customer line is empty.
    ''' </summary>
    Private Sub readSubHeader()
        '-----------------------------------------------
        'Purpose: Get header information 
        'Parameters: NA
        '-----------------------------------------------

        Try

            ' Inlines must be cleared before new runs are added, otherwise each refresh would
            ' append another pair of runs.
            txtSupplier.Inlines.Clear()
            txtSupplier.Background = Brushes.White
            txtSupplier.Text = Strings1.RecordNotFound

            txtCustomer.Inlines.Clear()
            txtCustomer.Background = Brushes.White
            If dsIndex.Tables.Count = 0 Then Exit Sub

            If dsIndex.Tables(0).Rows.Count > 0 Then
                txtSupplier.Text = ""
                txtCustomer.Text = ""
                Dim sCount As Run = New Run("Supplier Count: ")
                sCount.FontStyle = FontStyles.Italic
                ' Counts are formatted with N0, for example 1234 becomes "1,234" under an English
                ' culture. A DBNull count makes Convert.ToDecimal throw, which is caught and
                ' logged below.
                Dim sCountI As Run = New Run(Convert.ToDecimal(dsIndex.Tables(0).Rows(0).Item("SupplierCount")).ToString("N0"))
                sCountI.Foreground = Brushes.DarkBlue
                txtSupplier.Inlines.Add(sCount)
                txtSupplier.Inlines.Add(sCountI)

                Dim cCount As Run = New Run("Customer Count: ")
                cCount.FontStyle = FontStyles.Italic
                Dim cCountI As Run = New Run(Convert.ToDecimal(dsIndex.Tables(0).Rows(0).Item("CustomerCount")).ToString("N0"))
                cCountI.Foreground = Brushes.DarkBlue
                txtCustomer.Inlines.Add(cCount)
                txtCustomer.Inlines.Add(cCountI)


            End If

        Catch ex As Exception
            Dim ErrDesc As String = Me.Title + " , Error  - unable to read status details  "
            ErrorLog.WriteMsg(ErrDesc, ex, False)
        End Try
    End Sub


    Private Sub MouseUp_HyperLinkSupplierAccounts(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)


        '-----------------------------------------------
        'Purpose: Link to supplier accounts
        'Parameters: NA
        '-----------------------------------------------

        Dim item As Run = CType(e.Source, Run)

        ' KeepAlive keeps this page instance in the journal, so going back returns to it with its
        ' state instead of a new page.
        KeepAlive = True
        Dim page1 As NavigationService = NavigationService.GetNavigationService(Me)
        Dim [goTo] As RptNoDatesPage
        ' Opens the supplier accounts report for this location with "PL" as the second argument;
        ' the navigation raises Navigating, so the unsaved-changes prompt applies.
        [goTo] = New RptNoDatesPage(ReportEnums.RptNoDates.TaxSupplierAccounts, "PL", m_LocationID)
        page1.Navigate([goTo])

        ' Colours the clicked run to mark the link as visited.
        item.Foreground = Brushes.DarkRed
        e.Handled = True

    End Sub

    Private Sub MouseUp_HyperLinkCustomerAccounts(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)


        '-----------------------------------------------
        'Purpose: Link to customer accounts
        'Parameters: NA
        '-----------------------------------------------

        Dim item As Run = CType(e.Source, Run)

        KeepAlive = True
        Dim page1 As NavigationService = NavigationService.GetNavigationService(Me)
        Dim [goTo] As RptNoDatesPage
        ' Passes "SL" and the current location id to the report page; KeepAlive above preserves
        ' this page for going back.
        [goTo] = New RptNoDatesPage(ReportEnums.RptNoDates.TaxSupplierAccounts, "SL", m_LocationID)
        page1.Navigate([goTo])

        item.Foreground = Brushes.DarkRed
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Opens the tax code maintenance page with no selection; KeepAlive keeps this page for the
    ''' return trip.
    ''' </summary>
    Private Sub MouseUp_HyperLinkTaxCode(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)


        '-----------------------------------------------
        'Purpose: Link to tax administration master
        'Parameters: NA
        '-----------------------------------------------

        Dim item As TextBlock = CType(e.Source, TextBlock)
        Dim page2 As NavigationService
        page2 = NavigationService.GetNavigationService(Me)

        KeepAlive = True
        Dim [goTo] As TaxCodePage
        [goTo] = New TaxCodePage()
        page2.Navigate([goTo])

        item.Foreground = Brushes.DarkRed

    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        '-----------------------------------------------
        'Purpose: Colour Line on mouse enter
        'Parameters: e As MouseEventArgs
        '-----------------------------------------------

        Dim item As TextBlock = CType(e.Source, TextBlock)
        ' Underline on hover and removal on leave together make the TextBlock look like a
        ' hyperlink.
        item.TextDecorations = TextDecorations.Underline

    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        '-----------------------------------------------
        'Purpose: Remove   Line on mouse leave
        'Parameters: e As MouseEventArgs
        '-----------------------------------------------

        Dim item As TextBlock = CType(e.Source, TextBlock)
        item.TextDecorations = Nothing

    End Sub
    ''' <summary>
    ''' Deletion runs in a fixed order: confirmation, then the header row must show zero supplier
    ''' and zero customer associations, then the permission check, then the service call. A result
    ''' of 0 leaves everything as it was.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs)

        '-----------------------------------------------
        'Purpose: Delete record  
        'Parameters: e As RoutedEventArgs
        '-----------------------------------------------

        Dim answer As String = MessageBox.Show("Delete tax location", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)

        ' The MessageBoxResult is stored in a String as its numeric value, so OK becomes "1" and
        ' CDbl gives back 1 to compare with MessageBoxResult.OK; Cancel gives 2 and nothing
        ' happens.
        If CDbl(answer) = MessageBoxResult.OK Then

            If dsIndex.Tables.Count = 0 Then Exit Sub
            If dsIndex.Tables(0).Rows.Count = 0 Then Exit Sub
            If dsIndex.Tables(0).Rows(0).Item("SupplierCount") > 0 Then

                MessageBox.Show("Supplier associations must be removed", Title, MessageBoxButton.OK, MessageBoxImage.Information)

                Exit Sub
            ElseIf dsIndex.Tables(0).Rows(0).Item("CustomerCount") > 0 Then

                MessageBox.Show("Customer associations must be removed", Title, MessageBoxButton.OK, MessageBoxImage.Information)

                Exit Sub

            End If


            If UserPermissions.TaxSettingsUpdate() = False Then Exit Sub

            Me.Cursor = Cursors.Wait


            Try

                Dim companyChannel As ICompany
                companyChannel = ChannelFactoryC.CreateChannel
                ' Code and name are sent empty because the "delete" action only needs the id.
                Dim result As Integer = companyChannel.TaxLocationUpdate(m_LocationID, "", "", "delete", My.Settings.UserID, m_UserS)
                CType(companyChannel, ICommunicationObject).Close()
                ' A result of 0 means the service rejected the change, and nothing local changes.
                If result = 0 Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer
                    Exit Sub
                End If
                txtCaptionText.Text = Strings1.RecordDeleted
                ' The cache is cleared before m_LocationID is reset, so the per-location cache key
                ' still carries the deleted id.
                clearLocationsCache()
                ' With the id at 0, the add handlers and both delete handlers exit immediately
                ' until another location is loaded or saved.
                m_LocationID = 0


            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToDelete(Me.Title), ex, False)
            Finally
                Me.Cursor = Cursors.Arrow
            End Try

        End If

    End Sub

   
    ''' <summary>
    ''' Removes the tax location list and this location's calculation dataset from the Enterprise
    ''' Library "Attributes" cache, so the next reader fetches fresh data. For id 12 the second key
    ''' is "dsTaxLocationForCalculation12". Every successful change calls it.
    ''' </summary>
    Private Sub clearLocationsCache()

        Dim cacheManager1 As Microsoft.Practices.EnterpriseLibrary.Caching.CacheManager

        cacheManager1 = Microsoft.Practices.EnterpriseLibrary.Caching.CacheFactory.GetCacheManager("Attributes")
        If cacheManager1.Contains("dtTaxLocations") Then cacheManager1.Remove("dtTaxLocations")
        If cacheManager1.Contains("dsTaxLocationForCalculation" + m_LocationID.ToString) Then cacheManager1.Remove("dsTaxLocationForCalculation" + m_LocationID.ToString)

    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As RoutedEventArgs)

        '-----------------------------------------------
        'Purpose: update tab
        'Parameters: NA
        '-----------------------------------------------

        UpdateCodes()
    End Sub

    ''' <summary>
    ''' Sends the textbox text, not the DataSet values, to the service as an "update". On a non-zero
    ''' result the counts are refreshed and the DataSet changes are accepted, so HasUpdatedRow stops
    ''' prompting. On a 0 result the header row stays Modified.
    ''' </summary>
    Private Sub UpdateCodes()

        '-----------------------------------------------
        'Purpose: update code
        'Parameters: NA
        '-----------------------------------------------

        If UserPermissions.TaxSettingsUpdate() = False Then Exit Sub

        Try

            Me.Cursor = Cursors.Wait
            Dim companyChannel As ICompany
            companyChannel = ChannelFactoryC.CreateChannel
            Dim result As Integer = companyChannel.TaxLocationUpdate(m_LocationID, txtTagNo.Text, txtTagName.Text, "update", My.Settings.UserID, m_UserS)
            CType(companyChannel, ICommunicationObject).Close()
            If result = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If
            readSubHeader()
            dsIndex.AcceptChanges()
            dsIndex.AcceptChanges()
            txtCaptionText.Text = Strings1.RecordUpdated
            clearLocationsCache()
            ' Drops the borders to return the fields to their edit-mode look.
            txtTagNo.BorderThickness = New Windows.Thickness(0)
            txtTagName.BorderThickness = New Windows.Thickness(0)

        Catch ex As Exception
            Dim ErrDesc As String = Me.Title + " , Error  - unable to update tax location "
            ErrorLog.WriteMsg(ErrDesc, ex, False)
        Finally
            Me.Cursor = Cursors.Arrow
        End Try

    End Sub

    Private Sub btnSaveNew_Click(sender As Object, e As RoutedEventArgs)

        '-----------------------------------------------
        'Purpose: Save button clicked
        'Parameters: e As RoutedEventArgs
        '-----------------------------------------------

        saveNew()

    End Sub

    ''' <summary>
    ''' Requires update permission and a non-empty code; an empty code gets a yellow background and
    ''' a tooltip instead of a server call.
    ''' </summary>
    Private Sub saveNew()

        If UserPermissions.TaxSettingsUpdate() = False Then Exit Sub
        If txtTagNo.Text = "" Then
            txtTagNo.ToolTip = "Code must be specified"
            txtTagNo.Background = Brushes.Yellow
            Exit Sub
        Else
            txtTagNo.ToolTip = Nothing
            txtTagNo.Background = Brushes.White
        End If


        Try
            Me.Cursor = Cursors.Wait
            Dim companyChannel As ICompany
            companyChannel = ChannelFactoryC.CreateChannel
            ' The service returns the new location id; 0 means the insert was rejected and leaves
            ' the page in new-record mode with id 0.
            m_LocationID = companyChannel.TaxLocationUpdate(0, txtTagNo.Text, txtTagName.Text, "insert", My.Settings.UserID, m_UserS)
            CType(companyChannel, ICommunicationObject).Close()
            If m_LocationID = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If
            ' Reloading with the new id brings back a single header row, and getHeader's own
            ' modeSetup call then switches the page to edit mode.
            getHeader()
            txtCaptionText.Text = Strings1.RecordSaved
            clearLocationsCache()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToSaveRecord(Title), ex, False)
        Finally
            Me.Cursor = Cursors.Arrow
        End Try


    End Sub

    Private Sub ListBoxTaxCodes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        setTextPositionsPreview()


    End Sub

    Private Sub setTextPositionsPreview()
        Dim i As Integer = dgTaxCodes1.SelectedIndex
        If i < 0 Then Exit Sub


    End Sub

    ''' <summary>
    ''' Adds the tax code chosen in cmbCodes to a saved location. A code already in table 1 is
    ''' refused locally before any server call.
    ''' </summary>
    Private Sub btnAddNewCode_Click(sender As Object, e As RoutedEventArgs)

        '-----------------------------------------------
        'Purpose: add new taxcode to this location
        'Parameters:  NA
        '-----------------------------------------------

        If m_LocationID <= 0 Then Exit Sub

        If UserPermissions.TaxSettingsUpdate() = False Then Exit Sub
        If cmbCodes.SelectedIndex < 0 Then
            MessageBox.Show("Select tax code", "Add Tax Codes", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If


        Try

            ' Duplicate test by TaxCode value across every loaded row; Option Compare Text makes
            ' the string match ignore case.
            For x As Integer = 0 To dsIndex.Tables(1).Rows.Count - 1
                If dsIndex.Tables(1).Rows(x).Item("TaxCode") = dtTaxCodes.Rows(cmbCodes.SelectedIndex).Item("TaxCode") Then
                    MessageBox.Show("Tax code already loaded", "Add Tax Codes", MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If
            Next


            Dim companyChannel As ICompany
            companyChannel = ChannelFactoryC.CreateChannel
            Dim result As Integer = companyChannel.TaxLocationsTaxCodesUpdate(m_LocationID, CType(dtTaxCodes.Rows(cmbCodes.SelectedIndex).Item("TaxCodeID"), Int32), _
                    "insert", My.Settings.UserID, m_UserS)
            CType(companyChannel, ICommunicationObject).Close()

            If result = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If

            Dim nRow As DataRow
            ' After the server accepts the insert, the row is built locally from the selected
            ' dtTaxCodes row instead of reloading, e.g. selected index 3 copies id, code,
            ' description, rate, shipping flag and accumulation flag from dtTaxCodes.Rows(3).
            nRow = dsIndex.Tables(1).NewRow
            nRow.Item("TaxCodeID") = dtTaxCodes.Rows(cmbCodes.SelectedIndex).Item("TaxCodeID")
            nRow.Item("TaxCode") = dtTaxCodes.Rows(cmbCodes.SelectedIndex).Item("TaxCode")
            nRow.Item("Description") = dtTaxCodes.Rows(cmbCodes.SelectedIndex).Item("Description")
            nRow.Item("TaxRate") = dtTaxCodes.Rows(cmbCodes.SelectedIndex).Item("TaxRate")
            nRow.Item("TaxShipping") = dtTaxCodes.Rows(cmbCodes.SelectedIndex).Item("TaxShipping")
            nRow.Item("Accum") = dtTaxCodes.Rows(cmbCodes.SelectedIndex).Item("Accum")
            dsIndex.Tables(1).Rows.Add(nRow)
            ' Accepting the new row marks it Unchanged, so it is not treated as a pending local
            ' change.
            nRow.AcceptChanges()

            txtCaptionText.Text = Strings1.RecordSaved
            clearLocationsCache()
        Catch ex As Exception
            Dim ErrDesc As String = Me.Title + " , Error  - unable to add tax code "
            ErrorLog.WriteMsg(ErrDesc, ex, False)
        End Try
    End Sub


    ''' <summary>
    ''' Removes the selected tax code from this location. The id comes from SelectedValue, which
    ''' getHeader mapped to TaxCodeID; the confirmation uses the same string-to-number check as
    ''' btnDelete.
    ''' </summary>
    Private Sub btnDeleteDefaultTaxCode_Click(sender As Object, e As RoutedEventArgs)

        '-----------------------------------------------
        'Purpose: Delete tax code from default code 
        'Parameters: e as RoutedEventArgs
        '-----------------------------------------------

        If m_LocationID = 0 Then Exit Sub
        If UserPermissions.TaxSettingsUpdate() = False Then Exit Sub
        Dim taxCodeRecordID As Integer

        taxCodeRecordID = Convert.ToInt32(dgTaxCodes1.SelectedValue)
        Dim answer As String = MessageBox.Show("Delete tax code from this location", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)

        If CDbl(answer) = MessageBoxResult.OK Then


            Try

                Dim taxCodeDelete As DataRowView = CType(dgTaxCodes1.SelectedItem, DataRowView)

                Dim companyChannel As ICompany
                companyChannel = ChannelFactoryC.CreateChannel
                Dim result As Integer = companyChannel.TaxLocationsTaxCodesUpdate(m_LocationID, taxCodeRecordID, _
                    "delete", My.Settings.UserID, m_UserS)
                CType(companyChannel, ICommunicationObject).Close()

                If result = 0 Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer
                    Exit Sub
                End If

                ' Delete then AcceptChanges removes the row from the table outright, so the grid
                ' drops it and no pending deletion remains.
                taxCodeDelete.Delete()
                taxCodeDelete.Row.AcceptChanges()
                txtCaptionText.Text = "Tax Code Removed "
                clearLocationsCache()
                e.Handled = True

            Catch ex As Exception
                Dim ErrDesc As String = Me.Title + " , Error  - unable to delete tax code "
                ErrorLog.WriteMsg(ErrDesc, ex, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Shows "Row n of m" for the item grid, e.g. SelectedIndex 2 of 10 rows gives "Row 3 of 10".
    ''' </summary>
    Private Sub dgItemCodes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)


        lblItemsIndex.Text = "Row " + (dgItemCodes.SelectedIndex + 1).ToString + " of " + dgItemCodes.Items.Count.ToString

        txtCaptionText.Text = Strings1.RecordsFound(dgItemCodes.Items.Count)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Enter runs the item search on the typed text; only a single-row result is added. Zero or
    ''' several matches turn the box yellow and keep the text for refinement.
    ''' </summary>
    Private Sub txtNewItem_Keydown(sender As Object, e As System.Windows.Input.KeyEventArgs)

        '-----------------------------------------------
        'Purpose: key down for the search function  
        'Parameters: e - KeyEventArgs
        '------------------------------------------------

        If e.Key = Key.Enter Then

            Dim dtInventory As New DataTable
            dtInventory = ItemSearch(txtNewItem.Text).Copy
            If dtInventory.Rows.Count = 1 Then
                NewItemEntry(dtInventory.Rows(0).Item("ItemNumber"), dtInventory.Rows(0).Item("ItemDesc"))
                txtNewItem.Background = Brushes.White
                txtNewItem.Text = ""
            Else
                txtNewItem.Background = Brushes.Yellow
            End If

            txtNewItem.Focus()

            ' Handled stops the Enter key from reaching other key handlers up the tree.
            e.Handled = True

        End If
    End Sub

    ''' <summary>
    ''' Same single-match rule as pressing Enter in txtNewItem.
    ''' </summary>
    Private Sub btnGo_Click(sender As Object, e As RoutedEventArgs)

        Dim dtInventory As New DataTable
        dtInventory = ItemSearch(txtNewItem.Text).Copy
        If dtInventory.Rows.Count = 1 Then
            NewItemEntry(dtInventory.Rows(0).Item("ItemNumber"), dtInventory.Rows(0).Item("ItemDesc"))
            txtNewItem.Background = Brushes.White
            txtNewItem.Text = ""
        Else
            txtNewItem.Background = Brushes.Yellow
        End If
        txtNewItem.Focus()

    End Sub

    ''' <summary>
    ''' Modal Windows Forms search dialog; only an OK result adds the chosen item, and the dialog is
    ''' disposed afterwards either way.
    ''' </summary>
    Private Sub btnViewAdditionalSearch_Click(sender As Object, e As RoutedEventArgs)


        Dim page As New frmInvSearch1

        page.ShowDialog()


        If page.DialogResult = Windows.Forms.DialogResult.OK Then
            NewItemEntry(page.findItem, page.ItemDesc)

        End If

        page.Dispose()


    End Sub

    ''' <summary>
    ''' Guards run in order: a non-empty item number, update permission, a saved location, a
    ''' selected item tax code, and no existing row for the item. The duplicate test compares item
    ''' numbers ignoring case under Option Compare Text.
    ''' </summary>
    Private Sub NewItemEntry(ByVal itemno As String, ByVal itemdesc As String)

        '-----------------------------------------------
        'Purpose: add new item to tax locations
        'Parameters: NA
        '-----------------------------------------------

        Try
            If itemno = "" Then Exit Sub

            If UserPermissions.TaxSettingsUpdate() = False Then Exit Sub
            If m_LocationID <= 0 Then Exit Sub
            Dim taxitem As Integer = cmbItemCodes.SelectedIndex
            If taxitem < 0 Then
                MessageBox.Show("Tax code not selected", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If

            For x As Integer = 0 To dsIndex.Tables(2).Rows.Count - 1
                If itemno = dsIndex.Tables(2).Rows(x).Item("ItemNumber") Then
                    MessageBox.Show("Item already loaded", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If
            Next

            Me.Cursor = Cursors.Wait


            Dim companyChannel As ICompany
            companyChannel = ChannelFactoryC.CreateChannel
            ' The tax code id is read from dtTaxCodes at cmbItemCodes' index.
            Dim result As Integer = companyChannel.ItemTaxCodesUpdate(itemno, m_LocationID, CType(dtTaxCodes.Rows(cmbItemCodes.SelectedIndex).Item("TaxCodeID"), Int32), "insert", My.Settings.UserID, m_UserS)
            CType(companyChannel, ICommunicationObject).Close()
            ' The cursor is restored right after the call so the failure message is shown with a
            ' normal cursor; Finally restores it again on every path.
            Me.Cursor = Cursors.Arrow

            If result = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If
            Dim nRow As DataRow = dsIndex.Tables(2).NewRow
            nRow.Item("ItemNumber") = itemno
            nRow.Item("Description") = itemdesc
            nRow.Item("TaxCodeID") = dtTaxCodes.Rows(cmbItemCodes.SelectedIndex).Item("TaxCodeID")
            nRow.Item("TaxCode") = dtTaxCodes.Rows(cmbItemCodes.SelectedIndex).Item("TaxCode")
            nRow.Item("TaxRate") = dtTaxCodes.Rows(cmbItemCodes.SelectedIndex).Item("TaxRate")
            ' Inserting at position 0 and selecting it puts the new item at the top of the grid
            ' where the user can see it.
            dsIndex.Tables(2).Rows.InsertAt(nRow, 0)
            nRow.AcceptChanges()
            dgItemCodes.SelectedIndex = 0
            clearLocationsCache()


        Catch ex As Exception

            ErrorLog.WriteMsg(StringsE.UnableToAddRecord(Title), ex, False)
        Finally
            Me.Cursor = Cursors.Arrow
        End Try

    End Sub

    ''' <summary>
    ''' Removes the selected item's tax code at this location. The service call is keyed by item
    ''' number, location id and the grid's SelectedValue.
    ''' </summary>
    Private Sub btnDeleteItemTaxCode_Click(sender As Object, e As RoutedEventArgs)

        '-----------------------------------------------
        'Purpose: delete item taxcode
        'Parameters: NA
        '-----------------------------------------------

        If m_LocationID = 0 Then Exit Sub

        If UserPermissions.TaxSettingsUpdate() = False Then Exit Sub

        Dim item As System.Windows.Controls.Button = CType(e.OriginalSource, System.Windows.Controls.Button)

        Dim answer As String = MessageBox.Show("Delete item - tax code from this location", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)

        If CDbl(answer) = MessageBoxResult.OK Then

            Try

                Me.Cursor = Cursors.Wait
                Dim taxCodeRecordID = dgItemCodes.SelectedValue
                Dim itemDelete As DataRowView = CType(dgItemCodes.SelectedItem, DataRowView)
                Dim itemnumber As String = itemDelete.Item("ItemNumber")
                Dim taxcode As String = itemDelete.Item("TaxCode")

                Dim companyChannel As ICompany
                companyChannel = ChannelFactoryC.CreateChannel
                Dim result As Integer = companyChannel.ItemTaxCodesUpdate(itemnumber, m_LocationID, CType(taxCodeRecordID, Int32), _
                    "delete", My.Settings.UserID, m_UserS)
                CType(companyChannel, ICommunicationObject).Close()

                If result = 0 Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer
                    Exit Sub
                End If

                ' As with tax codes, Delete plus AcceptChanges removes the row entirely once the
                ' server has confirmed.
                itemDelete.Delete()
                itemDelete.Row.AcceptChanges()
                txtCaptionText.Text = Strings1.RecordDeleted(itemnumber)
                clearLocationsCache()

                e.Handled = True
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToDelete(Title), ex, False)
            Finally
                Me.Cursor = Cursors.Arrow
            End Try
        End If

    End Sub

    ''' <summary>
    ''' The link text is taken as the item number and opens that item's details page; KeepAlive
    ''' preserves this page for going back.
    ''' </summary>
    Private Sub MouseUp_HyperLinkItemNumber(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        '-----------------------------------------------
        'Purpose: link to inventory master file
        'Parameters: e As MouseEventArgs
        '------------------------------------------------

        Dim item As TextBlock = CType(e.Source, TextBlock)
        Dim page2 As NavigationService
        page2 = NavigationService.GetNavigationService(Me)

        KeepAlive = True
        Dim [goTo] As ItemDetailsPage = New ItemDetailsPage(item.Text)
        page2.Navigate([goTo])

        item.Foreground = Brushes.DarkRed

    End Sub

    ''' <summary>
    ''' Removing the handler stops this unloaded page from vetoing later navigation on the shared
    ''' service.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'Save setting
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating

        Try
            Dim keya As Microsoft.Win32.RegistryKey
            keya = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)

            ' The itemcode value is stored as a string under HKCU\SOFTWARE\Beltevex\<page name>.
            ' The key chain is created on the first save.
            If Not keya Is Nothing Then

                ' Writes the index as a string, e.g. index 2 is stored as "2", which loadTaxCode
                ' reads back with Convert.ToInt32.
                keya.SetValue("itemcode", cmbItemCodes.SelectedIndex.ToString)
                keya.Close()
            Else

                Dim l As Microsoft.Win32.RegistryKey
                Dim masterkey As Microsoft.Win32.RegistryKey
                l = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                ' CreateSubKey opens the key when it already exists, so this path also works when
                ' only the parent key is present.
                masterkey = l.CreateSubKey("Beltevex")
                keya = masterkey.CreateSubKey(Me.Name)
                keya.SetValue("itemcode", cmbItemCodes.SelectedIndex.ToString)
                keya.Close()
                masterkey.Close()
                l.Close()
            End If
        Catch ex As Exception
        End Try


    End Sub
End Class
