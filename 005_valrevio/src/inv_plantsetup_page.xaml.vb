' Edits one plant or warehouse record through a remote company service. The page loads the plant's
' header row into m_dtHdr, binds its columns two-way to the form fields, and sends edits, inserts
' or deletes back to the service. Each call opens a fresh service channel, closes it on success
' and aborts it on failure. A second tab loads the plant's item locations into dtRecords, shown in
' a grid that can be updated, deleted from, extended with new item-location rows, copied, printed
' or exported. The plant type passed in (warehouse or consignment warehouse) picks the type list,
' the location type code and whether the consignment customer fields show. Leaving the page
' prompts when the header row is marked Modified, and the warehouse type choice is remembered per
' user in the registry; Option Compare Text makes string comparisons here case-insensitive.
Option Compare Text
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports gartara.DocumentEnums
Imports paramo_data_access_layer.UpdateFunctions
Imports paramo_data_access_layer.AttributeCache
Imports mireto
Imports pelrirex

''' <summary>
''' One instance serves one plant key and plant type; a key above zero means an existing record, and
''' zero or below means new-record mode.
''' </summary>
Public Class PlantSetupPage

#Region "initiate"
    Dim lf As Integer
    ''' <summary>
    ''' Current plant key. The new-record button sets it to -1 and an insert replaces it with the
    ''' server's ID, so modeSetup and every service call follow its current value.
    ''' </summary>
    Private m_PlantID As Integer
    ''' <summary>
    ''' Plant header data, normally one row. It is the DataContext for the bindings, and its first
    ''' row's state drives the unsaved-changes prompt.
    ''' </summary>
    Private m_dtHdr As New DataTable
    ''' <summary>
    ''' Plant type chosen by the caller, compared with PlantTypes.Warehouse and
    ''' PlantTypes.ConsignmentWarehouse throughout.
    ''' </summary>
    Private m_typeID As Integer
    ''' <summary>
    ''' Kept so that Page_UnLoaded removes the Navigating handler from the same service it was added
    ''' to.
    ''' </summary>
    Private m_navigationService As NavigationService
    ''' <summary>
    ''' Item locations shown in dg1. The table is empty until the Locations tab is opened and is
    ''' replaced on each reload, so copy, print and export use the last load.
    ''' </summary>
    Dim dtRecords As New DataTable

    Sub New(ByVal PlantID As Integer, ByVal typeID As Integer)
        m_PlantID = PlantID
        m_typeID = typeID
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' The type list must have its ItemsSource before getHeader binds SelectedValue to TypeID.
    ''' modeSetup runs after the header load because in new-record mode it overwrites fields with
    ''' defaults, including the type index restored from the registry.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        loadTypes()
        statBarSettings()
        lf = 1
        getHeader()
        modeSetup()
        m_navigationService = Me.NavigationService
        AddHandler m_navigationService.Navigating, New Navigation.NavigatingCancelEventHandler(AddressOf NavigationService_Navigating)
    End Sub
    ''' <summary>
    ''' A Cancel answer from HasUpdatedRow stops the navigation; OK lets it continue and the unsaved
    ''' edits are left behind.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        Dim result As MessageBoxResult = HasUpdatedRow()
        If result = MessageBoxResult.Cancel Then
            e.Cancel = True
        End If
    End Sub

    Private Sub statBarSettings()
    End Sub

    ''' <summary>
    ''' Chooses the type list by plant type, then selects the first item whenever nothing is
    ''' selected and the list has items. The consignment panel only shows for consignment
    ''' warehouses.
    ''' </summary>
    Private Sub loadTypes()
        Try
            If m_typeID = PlantTypes.Warehouse Then
                stkPaneLCons.Visibility = Windows.Visibility.Hidden
                cmbPlantType.SelectedValuePath = "PlantTypeID"
                cmbPlantType.DisplayMemberPath = "PlantType"
                cmbPlantType.ItemsSource = WarehousePlantTypes.DefaultView
                Try
                    Dim regKey As Microsoft.Win32.RegistryKey
                    ' For a warehouse, the last selected index is read from the per-user key that
                    ' saveKeys writes. The inner Try ignores registry or conversion errors so the
                    ' page still loads.
                    regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)

                    If Not regKey Is Nothing Then
                        cmbPlantType.SelectedIndex = Convert.ToInt32(regKey.GetValue("type", 0))
                        regKey.Close()
                    End If
                    ' Example: a stored value of "-1" leaves SelectedIndex at -1, and this check
                    ' moves it to 0 when the list has items.
                    If (cmbPlantType.SelectedIndex < 0) And (cmbPlantType.Items.Count > 0) Then
                        cmbPlantType.SelectedIndex = 0
                    End If
                Catch ex As Exception
                End Try
            ElseIf m_typeID = PlantTypes.ConsignmentWarehouse Then
                stkPaneLCons.Visibility = Windows.Visibility.Visible
                cmbPlantType.SelectedValuePath = "PlantTypeID"
                cmbPlantType.DisplayMemberPath = "PlantType"
                cmbPlantType.ItemsSource = ExternalWarehousePlantType.DefaultView
                If (cmbPlantType.SelectedIndex < 0) And (cmbPlantType.Items.Count > 0) Then
                    cmbPlantType.SelectedIndex = 0
                End If
            End If
        Catch ex As Exception
            Dim msg As String = Me.Title & "  Error - unable to apply settngs  "
            WriteMsg(msg, ex, False)
        End Try
    End Sub
    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    ''' <summary>
    ''' Opens the manual's home page in a separate window that does not block this page.
    ''' </summary>
    Private Sub getHelpFile()
        Dim pge As ManualWindow = New ManualWindow(UserManual.HomePage, WindowTitle)
        pge.WindowStartupLocation = WindowStartupLocation.CenterScreen
        pge.Show()
    End Sub
    ''' <summary>
    ''' Returns to the previous journal entry. When the page was opened with no history, it goes to
    ''' a new dashboard page instead.
    ''' </summary>
    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim parent1 As NavigationService = NavigationService.GetNavigationService(Me)
            Dim setupPage As New DashboardPage()
            parent1.Navigate(setupPage)
        End If
    End Sub

    ''' <summary>
    ''' Only the first header row is checked. A successful update or delete calls AcceptChanges,
    ''' which returns the row to Unchanged, so no prompt follows a save. With no rows, as after
    ''' btnNewRecord_Click clears the table, the answer is always OK.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult
        Dim idx As Integer = 0
        Dim hasUpdates As Boolean = False
        If m_dtHdr.Rows.Count > 0 Then
            If m_dtHdr.Rows(idx).RowState = DataRowState.Modified Then
                hasUpdates = True
            End If
        End If
        If hasUpdates = True Then
            Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl(), Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        Else
            Return MessageBoxResult.OK
        End If
    End Function

    ''' <summary>
    ''' The second argument of SetDataObject keeps the text on the clipboard after the application
    ''' exits.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim txtline As String = TableToString(dtRecords, True)
        System.Windows.Clipboard.SetDataObject(txtline, True)
    End Sub
    ''' <summary>
    ''' Prints from a copy of the locations table, titled with the plant name and the current
    ''' caption. Nothing happens when no locations are loaded.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If dtRecords.Rows.Count = 0 Then Exit Sub
        Dim prts As New PrintGrids
        prts.SourceTable = Me.dtRecords.Copy
        prts.PrintDatatable(Title, txtAccountName.Text, "", txtCaptionText.Text, False, True, 1, 3)
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim Excel As New ExcelPrintData
        Excel.CopyToExcel(dtRecords, "")
    End Sub
    ''' <summary>
    ''' Highlights the border of an editable text box on hover; read-only boxes are left as they
    ''' are.
    ''' </summary>
    Private Sub MouseEnter_UpdateMode(sender As System.Object, e As System.Windows.Input.MouseEventArgs)
        Dim s As TextBox = CType(e.Source, TextBox)
        If s.IsReadOnly = True Then Exit Sub
        s.BorderBrush = Brushes.LightBlue
        s.BorderThickness = New Thickness(1)
    End Sub

    Private Sub MouseLeave_UpdateModeLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs)
        Dim s As TextBox = CType(e.Source, TextBox)
    End Sub

    ''' <summary>
    ''' Switches to new-record mode. The value -1 makes modeSetup choose the new layout and
    ''' defaults. Clearing m_dtHdr makes readSubHeader show the not-found text and stops
    ''' HasUpdatedRow from prompting.
    ''' </summary>
    Private Sub btnNewRecord_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        m_PlantID = -1
        m_dtHdr.Clear()
        modeSetup()
        readSubHeader()
    End Sub
    ''' <summary>
    ''' A key above zero shows the update and delete buttons and hides save-new. Zero or below shows
    ''' save-new only, gives the name box a border, and resets both rates to 0 and the type to the
    ''' first entry.
    ''' </summary>
    Private Sub modeSetup()
        If m_PlantID > 0 Then
            btnNewRecordMode.Visibility = Windows.Visibility.Visible
            sepNewRecordMode.Visibility = Windows.Visibility.Visible
            txtAccountName.BorderThickness = New Thickness(0)
            btnSaveNew.Visibility = Windows.Visibility.Collapsed
            sep1.Visibility = Windows.Visibility.Collapsed
            btnUpdate.Visibility = Windows.Visibility.Visible
            sep2.Visibility = Windows.Visibility.Visible
            btnDelete.Visibility = Windows.Visibility.Visible
            txtStock.ToolTip = "record details"
        Else
            btnNewRecordMode.Visibility = Windows.Visibility.Hidden
            sepNewRecordMode.Visibility = Windows.Visibility.Hidden
            txtStock.ToolTip = "record details"
            txtAccountName.BorderThickness = New Thickness(1)
            btnSaveNew.Visibility = Windows.Visibility.Visible
            sep1.Visibility = Windows.Visibility.Collapsed
            btnUpdate.Visibility = Windows.Visibility.Collapsed
            sep2.Visibility = Windows.Visibility.Collapsed
            btnDelete.Visibility = Windows.Visibility.Collapsed
            txtCaptionText.Text = Strings1.RecordNewRecordMode()

            txtLabourRate.Text = 0
            txtExpenseRate.Text = 0
            cmbPlantType.SelectedIndex = 0

        End If
    End Sub
    ''' <summary>
    ''' Sets the DataContext and attaches the two-way bindings only when a row comes back; otherwise
    ''' the DataContext is cleared. The status line and consignment customer name are refreshed in
    ''' both cases. On failure the channel is aborted rather than closed, because a faulted WCF
    ''' channel throws on Close.
    ''' </summary>
    Private Sub getHeader()
        Dim pl As gartara.ICompany = Nothing
        Try
            pl = ChannelFactoryC.CreateChannel
            m_dtHdr = pl.PlantDetailsload(m_PlantID, My.Settings.UserID, m_UserS)
            CType(pl, IClientChannel).Close()
            If m_dtHdr.Rows.Count > 0 Then
                DataContext = m_dtHdr.DefaultView
                txtCaptionText.Text = Strings1.RecordFound()
                bindingLabourRate()
                bindingExpensesRate()
                bindingPlantType()
                bindingCustomerID()
                bindingNotes()
                bindingAccountName()
            Else
                DataContext = Nothing
                txtCaptionText.Text = Strings1.RecordNotFound()
            End If
            readSubHeader()
            readCustomerName()

        Catch ex As Exception
            If pl IsNot Nothing Then CType(pl, IClientChannel).Abort()
            WriteMsg(StringsE.UnableToLoad(Me.Title, "Header"), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Each binding writes back to the header row on every keystroke (PropertyChanged trigger), so
    ''' the row always holds what is typed.
    ''' </summary>
    Private Sub bindingAccountName()
        Dim customerNameBinding As New Binding("PlantName")
        customerNameBinding.Mode = BindingMode.TwoWay
        customerNameBinding.NotifyOnSourceUpdated = True
        customerNameBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtAccountName.SetBinding(TextBox.TextProperty, customerNameBinding)
    End Sub
    ''' <summary>
    ''' N2 shows two decimals with group separators; for example, 1234.5 appears as 1,234.50 under
    ''' an English culture.
    ''' </summary>
    Private Sub bindingLabourRate()
        Dim txtLabourRateBinding As New Binding("LabourRate")
        txtLabourRateBinding.Mode = BindingMode.TwoWay
        txtLabourRateBinding.StringFormat = "N2"
        txtLabourRateBinding.NotifyOnSourceUpdated = True
        txtLabourRateBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtLabourRate.SetBinding(TextBox.TextProperty, txtLabourRateBinding)
    End Sub
    Private Sub bindingExpensesRate()
        Dim txtExpenseRateBinding As New Binding("ExpenseRate")
        txtExpenseRateBinding.Mode = BindingMode.TwoWay
        txtExpenseRateBinding.NotifyOnSourceUpdated = True
        txtExpenseRateBinding.StringFormat = "N2"
        txtExpenseRateBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtExpenseRate.SetBinding(TextBox.TextProperty, txtExpenseRateBinding)
    End Sub
    Private Sub bindingPlantType()
        Dim cmbTypeBinding As New Binding("TypeID")
        cmbTypeBinding.Mode = BindingMode.TwoWay
        cmbTypeBinding.NotifyOnSourceUpdated = True
        cmbTypeBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        cmbPlantType.SetBinding(ComboBox.SelectedValueProperty, cmbTypeBinding)
    End Sub
    ''' <summary>
    ''' AccountID is bound through TextBlock.TextProperty. The account dialog and Validate also
    ''' write this field's text directly.
    ''' </summary>
    Private Sub bindingCustomerID()
        Dim txtCustomerIDBinding As New Binding("AccountID")
        txtCustomerIDBinding.Mode = BindingMode.TwoWay
        txtCustomerIDBinding.NotifyOnSourceUpdated = True
        txtCustomerIDBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtConsignmentCustomerID.SetBinding(TextBlock.TextProperty, txtCustomerIDBinding)
    End Sub
    Private Sub bindingNotes()
        Dim notesBinding As New Binding("Notes")
        notesBinding.Mode = BindingMode.TwoWay
        notesBinding.NotifyOnSourceUpdated = True
        notesBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtAdditionalDetails.SetBinding(TextBox.TextProperty, notesBinding)
    End Sub
    ''' <summary>
    ''' Keeps notes to 500 characters. The label shows 500 minus the current length; for example,
    ''' 480 characters gives "Characters Remaining 20". The length strings are converted back to
    ''' numbers for the arithmetic and the comparisons.
    ''' </summary>
    Private Sub txtAdditionalDetails_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)

        lblAdditionalDescription.Text = "Notes (Characters Remaining " & (500 - txtAdditionalDetails.Text.Length.ToString) & ")"
        ' Over the limit, the text is cut to 500 characters and the caret moved to the end. That
        ' assignment raises this handler again with exactly 500 characters, which matches neither
        ' branch, so the yellow warning stays until the text drops below 500.
        If txtAdditionalDetails.Text.Length.ToString > 500 Then
            txtAdditionalDetails.ToolTip = "Too many characters"
            txtAdditionalDetails.Background = Brushes.Yellow
            txtAdditionalDetails.Text = txtAdditionalDetails.Text.Substring(0, 500)
            txtAdditionalDetails.SelectionStart = 500
        ElseIf txtAdditionalDetails.Text.Length.ToString < 500 Then
            txtAdditionalDetails.ToolTip = ""
            txtAdditionalDetails.Background = Brushes.White
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the status line from the header row. It starts from the not-found text and replaces
    ''' it only when exactly one row exists, so two or more rows also show not found.
    ''' </summary>
    Private Sub readSubHeader()
        Dim line As String
        Try
            txtStock.Inlines.Clear()
            txtStock.Background = Brushes.White
            txtStock.Text = Strings1.RecordNotFound()
            If m_dtHdr.Rows.Count = 0 Then Exit Sub
            If m_dtHdr.Rows.Count = 1 Then
                txtStock.Text = ""
                txtStock.Background = Brushes.White
                Dim run0 As New Documents.Run("Date Created:  ")
                run0.Foreground = Brushes.Black
                ' Dates are parsed from the column and shown in the current culture's short date
                ' pattern. A value that cannot be parsed throws and is reported by the Catch
                ' below.
                Dim run0a As New Documents.Run(DateTime.Parse(m_dtHdr.Rows(0).Item("DateRaised")).ToString("d"))
                run0a.Foreground = Brushes.Gray
                txtStock.Inlines.Add(run0)
                txtStock.Inlines.Add(run0a)

                Dim run11 As New Documents.Run("   Last Updated: ")
                run11.Foreground = Brushes.Black
                Dim run11a As New Documents.Run(DateTime.Parse(m_dtHdr.Rows(0).Item("LastUpdated")).ToString("d"))
                run11a.Foreground = Brushes.Gray
                txtStock.Inlines.Add(run11)
                txtStock.Inlines.Add(run11a)

                Dim run1 As New Documents.Run("     Locations: ")
                run1.FontStyle = FontStyles.Italic
                ' Counts are shown with group separators and no decimals; for example, 1200
                ' becomes 1,200.
                Dim run1a As New Documents.Run(Convert.ToDecimal(m_dtHdr.Rows(0)("LocationsCount")).ToString("N0"))
                run1a.Foreground = Brushes.DarkBlue
                txtStock.Inlines.Add(run1)
                txtStock.Inlines.Add(run1a)

                Dim run2 As New Documents.Run("     Items: ")
                run2.FontStyle = FontStyles.Italic
                Dim run2a As New Documents.Run(Convert.ToDecimal(m_dtHdr.Rows(0)("ItemLocationsCount")).ToString("N0"))
                run2a.Foreground = Brushes.DarkBlue
                txtStock.Inlines.Add(run2)
                txtStock.Inlines.Add(run2a)
            End If
        Catch ex As Exception
            line = Me.Title & " , Error  - unable to read status  "
            WriteMsg(line, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Looks up the customer name only for a consignment warehouse whose AccountID is above zero.
    ''' If the lookup returns no rows, Rows(0) throws and the account-not-found message is written.
    ''' </summary>
    Private Sub readCustomerName()
        Try
            txtConsignmentCustomerName.Text = ""
            If m_dtHdr.Rows.Count = 0 Then Exit Sub
            If m_dtHdr.Rows.Count = 1 Then
                If (m_dtHdr.Rows(0)("AccountID") > 0) AndAlso (m_typeID = PlantTypes.ConsignmentWarehouse) Then
                    txtConsignmentCustomerName.Text = AccountBalance(gartara.ReportEnums.Source.Customer, CStr(m_dtHdr.Rows(0)("AccountID")), "").Rows(0).Item("AccountName")
                End If
            End If
        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to read customer - account not found "
            WriteMsg(msg, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the account picker starting from the current ID; a blank or non-numeric ID leaves
    ''' accountID at 0. The dialog is centred on the primary screen. On OK the returned ID is
    ''' written to the field, and the name is fetched only when that ID is above zero.
    ''' </summary>
    Private Sub runNavigateAccountEditPageMouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim accountID As Integer
        If isWholeNumber.valid(txtConsignmentCustomerID.Text) Then
            accountID = Convert.ToInt32(txtConsignmentCustomerID.Text)
        End If
        ' Open the select account page
        Dim win As New AccountIndexDialog(CStr(accountID), -1)
        win.isCustomer = True
        win.Top = (SystemParameters.PrimaryScreenHeight - win.Height) / 2
        win.Left = (SystemParameters.PrimaryScreenWidth - win.Width) / 2
        If win.ShowDialog = True Then
            txtConsignmentCustomerID.Text = win.retnAccountID.ToString
            If win.retnAccountID > 0 Then
                txtConsignmentCustomerName.Text = AccountBalance(gartara.ReportEnums.Source.Customer, win.retnAccountID, "").Rows(0).Item("AccountName")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Validate runs first and may rewrite blank rates and a non-whole customer ID as 0 before the
    ''' conversions in the service call. The server returns the plant ID, and 0 means it refused the
    ''' change.
    ''' </summary>
    Private Sub btnUpdate_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If Validate() = False Then Exit Sub
        Dim pl As gartara.ICompany = Nothing
        Try
            Me.Cursor = System.Windows.Input.Cursors.Wait
            Dim PlantID As Integer
            pl = ChannelFactoryC.CreateChannel
            PlantID = pl.PlantDetailsUpdate(m_PlantID, txtAccountName.Text, txtArea.Text, CInt(cmbPlantType.SelectedValue), txtAdditionalDetails.Text, Convert.ToDecimal(txtLabourRate.Text), Convert.ToDecimal(txtExpenseRate.Text), Convert.ToInt32(txtConsignmentCustomerID.Text), My.Settings.UserID, m_UserS)
            CType(pl, IClientChannel).Close()
            If PlantID = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer()
                Exit Sub
            End If
            txtCaptionText.Text = Strings1.RecordUpdated()
            ' Marks the header row unchanged so that leaving the page no longer prompts.
            m_dtHdr.AcceptChanges()
            m_dtHdr.AcceptChanges()
            ' clearWarehouseIndexCaches is called after each successful insert, update or delete.
            clearWarehouseIndexCaches()
        Catch ex As Exception
            If pl IsNot Nothing Then CType(pl, IClientChannel).Abort()
            Dim msg As String = Me.Title & " , Error - unable to update details "
            WriteMsg(msg, ex, False)
        Finally
            Me.Cursor = System.Windows.Input.Cursors.Arrow
        End Try
    End Sub
    ''' <summary>
    ''' Resets the highlights, then flags each problem in yellow with a tooltip and returns False if
    ''' any remain. A missing name is flagged on the status line and in the name's tooltip. Blank
    ''' rates become 0 before checking, so an empty rate passes. A customer ID that is not a whole
    ''' number is set to 0 and never fails validation.
    ''' </summary>
    Private Function Validate() As Boolean
        Dim valid As Boolean = True
        Dim entryx As Decimal
        txtStock.Background = Brushes.White
        cmbPlantType.Background = Brushes.White
        txtLabourRate.Background = Brushes.White
        txtExpenseRate.Background = Brushes.White

        If txtAccountName.Text = "" Then
            txtStock.ToolTip = "Name must be entered"
            txtStock.Background = Brushes.Yellow
            txtAccountName.ToolTip = txtStock.ToolTip
            valid = False
        End If
        If cmbPlantType.SelectedIndex < 0 Then
            cmbPlantType.ToolTip = "A type must be selected."
            cmbPlantType.Background = Brushes.Yellow
            valid = False
        End If
        If txtExpenseRate.Text = "" Then txtExpenseRate.Text = "0"
        If verifyDecimal.valid(txtExpenseRate.Text, entryx) = False Then
            txtExpenseRate.ToolTip = "Entry must be a value"
            txtExpenseRate.Background = Brushes.Yellow
            valid = False
        End If
        If txtLabourRate.Text = "" Then txtLabourRate.Text = "0"
        entryx = 0
        If verifyDecimal.valid(txtLabourRate.Text, entryx) = False Then
            txtLabourRate.ToolTip = "Entry must be a value"
            txtLabourRate.Background = Brushes.Yellow
            valid = False
        End If

        If isWholeNumber.valid(txtConsignmentCustomerID.Text) = False Then
            txtConsignmentCustomerID.Text = "0"
        End If
        Return valid
    End Function

    ''' <summary>
    ''' A delete needs a plant key other than 0, a loaded row, a confirmation, and no locations left
    ''' on the plant.
    ''' </summary>
    Private Sub btnDelete_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If m_PlantID = 0 Then
            MessageBox.Show("Record not selected ", Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Exit Sub
        End If
        If m_dtHdr.Rows.Count = 0 Then
            Exit Sub
        End If
        Dim strx As String = MessageBox.Show("Delete Plant / Warehouse? ", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        ' The MessageBoxResult is held as its numeric text, so 1 here is MessageBoxResult.OK;
        ' Cancel (2) skips the delete.
        If CDbl(strx) = 1 Then
            Dim pl As gartara.ICompany = Nothing
            Try
                ' The locations check runs after confirmation and uses the count loaded with the
                ' header.
                If m_dtHdr.Rows(0)("LocationsCount") > 0 Then
                    MessageBox.Show("Warehouse locations must be removed before deletion ", Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                    Exit Sub
                End If
                pl = ChannelFactoryC.CreateChannel
                pl.PlantDelete(m_PlantID, My.Settings.UserID, m_UserS)
                CType(pl, IClientChannel).Close()

                txtCaptionText.Text = txtAccountName.Text & " Deleted"
                ' The name gets a trailing * as a deleted marker. AcceptChanges follows so that
                ' this edit does not count as an unsaved change.
                txtAccountName.Text = txtAccountName.Text & "*"
                m_dtHdr.AcceptChanges()
                clearWarehouseIndexCaches()
            Catch ex As Exception
                If pl IsNot Nothing Then CType(pl, IClientChannel).Abort()
                Dim msg As String = Me.Title & " , Error - unable to delete record  "
                WriteMsg(msg, ex, False)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Inserts the record and stores the new ID in m_PlantID; 0 means the server refused and the
    ''' page stays in new-record mode. On success, getHeader reloads the row and bindings and
    ''' modeSetup switches to edit mode. The saved caption is set last because getHeader replaces
    ''' the caption.
    ''' </summary>
    Private Sub btnSaveNew_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If Validate() = False Then Exit Sub
        Dim pl As gartara.ICompany = Nothing
        Try
            pl = ChannelFactoryC.CreateChannel
            m_PlantID = pl.WarehouseRecordInsert(txtAccountName.Text, txtArea.Text, CInt(cmbPlantType.SelectedValue), txtAdditionalDetails.Text, Convert.ToDecimal(txtLabourRate.Text), Convert.ToDecimal(txtExpenseRate.Text), Convert.ToInt32(txtConsignmentCustomerID.Text), My.Settings.UserID, m_UserS)
            CType(pl, IClientChannel).Close()
            If m_PlantID = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer()
                Exit Sub
            End If
            getHeader()
            modeSetup()
            txtCaptionText.Text = Strings1.RecordSaved()
            clearWarehouseIndexCaches()
        Catch ex As Exception
            If pl IsNot Nothing Then CType(pl, IClientChannel).Abort()
            Dim msg As String = Me.Title & " , Error - unable to insert new Record "
            WriteMsg(msg, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' KeepAlive keeps this page instance in the journal, so going back returns to it with its
    ''' state. The link colour marks it as visited.
    ''' </summary>
    Private Sub MouseUp_HyperLinkImportlocations(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Me.KeepAlive = True
        Dim parent2 As NavigationService = NavigationService.GetNavigationService(Me)
        Dim selectPageForm As New ImportItemLocationsPage(m_typeID)
        txtImportLocations.Foreground = Brushes.DarkRed
        parent2.Navigate(selectPageForm)
    End Sub
    ''' <summary>
    ''' Sends the selected grid row's location text and type back to the service. dg1.SelectedValue
    ''' is the LocationID because loadlocations sets SelectedValuePath. A returned 0 means failure,
    ''' and the row keeps its pending edits.
    ''' </summary>
    Private Sub Click_UpdateWarehouseRecord(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim pl As gartara.ICompany = Nothing
        Try
            Dim selRow As DataRowView
            selRow = dg1.SelectedItem
            Me.Cursor = System.Windows.Input.Cursors.Wait
            Dim LocationID As Long
            pl = ChannelFactoryC.CreateChannel
            LocationID = pl.ItemLocationUpdate(CInt(dg1.SelectedValue), selRow.Item("Location"), CInt(selRow.Item("LocationTypeID")), UpdateAction.Update, My.Settings.UserID, m_UserS)
            CType(pl, IClientChannel).Close()
            If LocationID = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer()
                Exit Sub
            End If
            dtRecords.AcceptChanges()
            txtCaptionText.Text = Strings1.RecordUpdated()
        Catch ex As Exception
            If pl IsNot Nothing Then CType(pl, IClientChannel).Abort()
            Dim msg As String = Me.Title & "  Error - unable to update item - location "
            WriteMsg(msg, ex, False)
        Finally
            Me.Cursor = System.Windows.Input.Cursors.Arrow
        End Try
    End Sub

    ''' <summary>
    ''' Refuses to delete a location that holds stock. After the server confirms, the row is deleted
    ''' and AcceptChanges removes it from dtRecords and the grid.
    ''' </summary>
    Private Sub Click_DeleteLocation(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim pl As gartara.ICompany = Nothing
        Try
            Dim selRow As DataRowView
            selRow = dg1.SelectedItem
            Dim msg As String = selRow.Item("Location")
            Dim LocationID As Long
            If selRow.Item("Stock") > 0 Then
                MessageBox.Show("Stock at this location must be removed first", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
            Me.Cursor = System.Windows.Input.Cursors.Wait
            pl = ChannelFactoryC.CreateChannel
            LocationID = pl.ItemLocationUpdate(CInt(selRow.Item("LocationID")), "", 0, UpdateAction.Delete, My.Settings.UserID, m_UserS)
            CType(pl, IClientChannel).Close()
            Me.Cursor = System.Windows.Input.Cursors.Arrow
            If LocationID = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer()
                Exit Sub
            End If
            selRow.Delete()
            dtRecords.AcceptChanges()
            txtCaptionText.Text = Strings1.RecordDeleted()
        Catch ex As Exception
            If pl IsNot Nothing Then CType(pl, IClientChannel).Abort()
            Me.Cursor = System.Windows.Input.Cursors.Arrow
            WriteMsg(StringsE.UnableToDelete(Title), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' The clicked text is the item number and is passed to the item details page. KeepAlive lets
    ''' going back return to this page.
    ''' </summary>
    Private Sub MouseUp_HyperLinkItemNumber(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim s As TextBlock = CType(e.Source, TextBlock)
        Dim parent2 As NavigationService = NavigationService.GetNavigationService(Me)
        Me.KeepAlive = True
        Dim selectPageForm As New ItemDetailsPage(s.Text)
        parent2.Navigate(selectPageForm)
        s.Foreground = Brushes.DarkRed
    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(sender As System.Object, e As System.Windows.Input.MouseEventArgs)
        Dim s As TextBlock = CType(e.Source, TextBlock)
        s.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As System.Object, e As System.Windows.Input.MouseEventArgs)
        Dim s As TextBlock = CType(e.Source, TextBlock)
        s.TextDecorations = Nothing
    End Sub
    ''' <summary>
    ''' Locations are reloaded every time the Locations tab is selected. SelectionChanged is a
    ''' bubbling routed event, so selection changes from controls inside the tabs also reach this
    ''' handler. When dg_SelectionChanged is attached to the grid, it marks the grid's events
    ''' handled so picking a row does not reload the list.
    ''' </summary>
    Private Sub TabControl1_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        TabControl1.Focus()
        Dim tabpage As TabItem = CType(TabControl1.SelectedItem, TabItem)
        If tabpage.Name = "TabPageLocations" Then
            loadlocations()
        End If
        e.Handled = True
    End Sub

    Private Sub dg_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Replaces dtRecords, so rows added by NewItemEntry since the last load give way to the
    ''' server's list. LocationID becomes the grid's selected value used by
    ''' Click_UpdateWarehouseRecord.
    ''' </summary>
    Private Sub loadlocations()
        Dim pl As gartara.ICompany = Nothing
        Try
            pl = ChannelFactoryC.CreateChannel
            dtRecords = pl.PlantLocationsLoad(False, m_PlantID, My.Settings.UserID, m_UserS)
            dtRecords.Columns("LocationID").ColumnMapping = MappingType.Hidden
            dtRecords.Columns("LocationTypeID").ColumnMapping = MappingType.Hidden

            dg1.SelectedValuePath = "LocationID"
            dg1.ItemsSource = dtRecords.DefaultView
            CType(pl, IClientChannel).Close()
            txtCaptionText.Text = Strings1.RecordsFound(dg1.Items.Count)
        Catch ex As Exception
            If pl IsNot Nothing Then CType(pl, IClientChannel).Abort()
            Dim msg As String = Me.Title & " , Error - Unable to load locations  "
            WriteMsg(msg, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Enter runs the same lookup as btnGo_Click: exactly one search match is needed, and zero or
    ''' several matches turn the box yellow. When validateDefaultReceiving fails, the text is kept
    ''' so it can be corrected.
    ''' </summary>
    Private Sub txtNewItem_Keydown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Return Or e.Key = Key.Return Or e.Key = Key.Return Then

            Dim dt1 As New DataTable
            dt1 = ItemSearch(txtNewItem.Text).Copy
            If dt1.Rows.Count = 1 Then
                If validateDefaultReceiving(dt1.Rows(0).Item("ItemNumber"), dt1.Rows(0).Item("ItemDesc"), m_PlantID, txtDefaultLocation.Text, m_typeID) = False Then Exit Sub
                txtNewItem.Background = Brushes.White
                txtNewItem.Text = ""
            Else
                txtNewItem.Background = Brushes.Yellow
            End If
            txtNewItem.Focus()
            e.Handled = True
        End If
    End Sub
    Private Sub btnGo_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim dt1 As New DataTable
        dt1 = ItemSearch(txtNewItem.Text).Copy
        If dt1.Rows.Count = 1 Then
            If validateDefaultReceiving(dt1.Rows(0).Item("ItemNumber"), dt1.Rows(0).Item("ItemDesc"), m_PlantID, txtDefaultLocation.Text, m_typeID) = False Then Exit Sub
            txtNewItem.Background = Brushes.White
            txtNewItem.Text = ""
        Else
            txtNewItem.Background = Brushes.Yellow
        End If
        txtNewItem.Focus()
    End Sub
    ''' <summary>
    ''' The search window is a Windows Forms dialog, so its result is compared with the Forms
    ''' DialogResult and the window is disposed after use.
    ''' </summary>
    Private Sub btnViewAdditionalSearch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim win As New frmInvSearch1
        win.ShowDialog()
        If win.DialogResult = System.Windows.Forms.DialogResult.OK Then
            validateDefaultReceiving(win.findItem, win.ItemDesc, m_PlantID, txtDefaultLocation.Text, m_typeID)
        End If
        win.Dispose()
    End Sub
    ''' <summary>
    ''' Adds a row at the top of the grid and selects it. The row stays in the Added state in
    ''' dtRecords; the server record is created beforehand by validateDefaultReceiving. Consignment
    ''' plants use location type 4, others use 1.
    ''' </summary>
    Private Sub NewItemEntry(itemno As String, itemdesc As String, LocationID As Integer, Location As String, LocType As String, Stock As Integer)
        Try
            If itemno = "" Then Exit Sub
            Dim row As DataRow = dtRecords.NewRow
            row("ItemNumber") = itemno
            row("Description") = itemdesc
            row("Location") = Location
            row("Stock") = Stock
            row("LocationID") = LocationID
            row("Type") = LocType
            If m_typeID = PlantTypes.ConsignmentWarehouse Then
                row("LocationTypeID") = 4
            Else
                row("LocationTypeID") = 1
            End If
            dtRecords.Rows.InsertAt(row, 0)
            dg1.SelectedIndex = 0
        Catch ex As Exception
            WriteMsg(StringsE.UnableToAddRecord(Title), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Creates an item-location record at the default location. It returns False when there is no
    ''' default location text or when the plant is not saved yet (key zero or below). If the server
    ''' already has this item at that location, it reports that and stops. Otherwise it inserts the
    ''' record, verifies again to get the new LocationID, and adds the grid row when exactly one
    ''' match comes back.
    ''' </summary>
    Private Function validateDefaultReceiving(ItemNumber As String, ItemDesc As String, defaultPlantID As Integer, defaultLocation As String, LocTypeID As Integer) As Boolean
        txtDefaultLocation.Background = Brushes.White
        If txtDefaultLocation.Text = "" Then
            txtDefaultLocation.ToolTip = "default location must be specified"
            txtDefaultLocation.Background = Brushes.Yellow
            Return False
        End If

        If defaultPlantID <= 0 Then Return False

        Dim dt1 As New DataTable
        Dim pl As gartara.ICompany = Nothing, p1 As gartara.ICompany = Nothing
        Try
            pl = ChannelFactoryC.CreateChannel
            dt1 = pl.ItemLocationVerify(ItemNumber, defaultLocation, defaultPlantID, 0, My.Settings.UserID, m_UserS)
            CType(pl, IClientChannel).Close()
            If dt1.Rows.Count = 0 Then
                ' Callers pass the page's plant type as LocTypeID. A consignment plant overrides
                ' it with 4, matching NewItemEntry.
                If m_typeID = PlantTypes.ConsignmentWarehouse Then
                    LocTypeID = 4
                End If
                Dim empty As Boolean = InsertNewLocationRecord(defaultPlantID, ItemNumber, defaultLocation, LocTypeID, 0, 0)
                If empty = False Then
                    Return False
                Else
                    p1 = ChannelFactoryC.CreateChannel
                    dt1 = p1.ItemLocationVerify(ItemNumber, defaultLocation, defaultPlantID, 0, My.Settings.UserID, m_UserS)
                    CType(p1, IClientChannel).Close()
                End If
            Else
                MessageBox.Show("Record exists", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Return False
            End If
            If dt1.Rows.Count = 1 Then
                Dim type As String = "INV"
                ' For example, on a consignment page the new row is shown as type EXT; otherwise
                ' it is INV.
                If m_typeID = PlantTypes.ConsignmentWarehouse Then type = "EXT"
                NewItemEntry(ItemNumber, ItemDesc, CInt(dt1.Rows(0).Item("LocationID")), txtDefaultLocation.Text, type, 0)

            End If
            txtCaptionText.Text = Strings1.RecordSaved(ItemNumber & "-" & defaultLocation)
        Catch ex As Exception
            ' Either channel may still be open when the error occurs, so both are aborted.
            If pl IsNot Nothing Then CType(pl, IClientChannel).Abort()
            If p1 IsNot Nothing Then CType(p1, IClientChannel).Abort()
            Dim msg As String = Me.Title & " , Error  - unable to fill default locations "
            WriteMsg(msg, ex, False)
            Return False
        End Try
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Loaded runs again when a kept-alive page is revisited and adds the handler again. Removing
    ''' it here stops a second copy from stacking up.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        saveKeys()
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub
    ''' <summary>
    ''' Stores the warehouse type index as text under the page's per-user registry key. If the key
    ''' does not exist, it creates the key path under Software, and any error is ignored. loadTypes
    ''' reads the value back with Convert.ToInt32.
    ''' </summary>
    Private Sub saveKeys()
        If m_typeID = PlantTypes.Warehouse Then
            Try
                Dim regKey As Microsoft.Win32.RegistryKey
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
                If Not regKey Is Nothing Then
                    regKey.SetValue("type", cmbPlantType.SelectedIndex.ToString)
                    regKey.Close()
                Else
                    Dim Software As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                    Dim Key1 As Microsoft.Win32.RegistryKey = Software.CreateSubKey("Beltevex")
                    Dim Key2 As Microsoft.Win32.RegistryKey = Key1.CreateSubKey(Me.Name)
                    Key2.SetValue("type", cmbPlantType.SelectedIndex.ToString)
                    Key2.Close()
                    Key1.Close()
                    Software.Close()
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
