Option Compare Text
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.IO
Imports Microsoft.win32
Imports System.Windows.Xps.Packaging
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Windows.Navigation
Imports pelrirex
Imports mireto

''' <summary>
''' Page for viewing, creating, updating and deleting one user account. Each server call opens a
''' channel and closes it right after. The user row is held in m_dtIndex and bound two-way to the
''' edit controls. Print layout settings persist in the current user's registry between visits.
''' </summary>
Public Class UserSetupPage
    ''' <summary>
    ''' Holds the loaded user row, copied from the service result. It is the DataContext for the
    ''' two-way bindings, so edits change the row's RowState, which HasUpdatedRow checks. It is also
    ''' what the Excel export sends.
    ''' </summary>
    Dim m_dtIndex As New DataTable
    Dim lf as integer
    ''' <summary>
    ''' Zero means new-record mode. modeSetup, validateEntries (through verifyUser) and the update,
    ''' delete and image handlers all branch on it. btnSaveNew_Click replaces it with the id the
    ''' server returns.
    ''' </summary>
    Dim m_RecordID As Integer
    Dim m_RoleID As Integer
    ''' <summary>
    ''' Kept so that Page_UnLoaded removes the Navigating handler from the same service instance it
    ''' was added to.
    ''' </summary>
    Dim m_navigationService As NavigationService

    Dim m_typeID As Integer

    ''' <summary>
    ''' The id passed in is used on load for both the role lookup and the user lookup. Pass 0 to
    ''' open the page in new-record mode.
    ''' </summary>
    Sub New(ByVal UserID As Integer)
        MyBase.New()
        InitializeComponent()
        m_RecordID = UserID
    End Sub

    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        lf = 0

        Dim m_regKey As RegistryKey
        ' Opens a per-page subkey under the current user, named after the page's Name, with write
        ' access. A missing key returns Nothing, and the built-in defaults stay in the controls.
        m_regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)

        If m_regKey IsNot Nothing Then
            ' Defaults on first run are height 400, width 400 and margin 25. saveKeys writes these
            ' back as strings, so they round-trip through the text boxes unchanged.
            txtHeight.text = m_regKey.GetValue("height", 400)
            txtWidth.text = m_regKey.GetValue("width", 400)
            txtPageMargin.text = m_regKey.GetValue("margin", 25)
            ' The first-run default 1 converts to True. Later visits read the "True" or "False"
            ' string written by saveKeys, which Convert.ToBoolean also accepts.
            chkUsePrintableArea.ischecked = Convert.ToBoolean(m_regKey.GetValue("printable", 1))
            m_regKey.Close()
        End If

        ' Roles load before the user so the combo already has its ItemsSource when bindUserRole
        ' sets SelectedValue. getUserSetup then copies cmbUserRole.Text into lblRole, which would
        ' be empty without the list.
        getUserRoles()
        getUserSetup()
        loadLogo()
        statBarSettings()
        lf = 1
        modeSetup()
        m_navigationService = NavigationService
        ' Every navigation away from the page goes through the unsaved-changes prompt.
        ' Page_UnLoaded removes this handler again so the Loaded/Unloaded pair keeps a single
        ' subscription.
        AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    ''' <summary>
    ''' Shared TextChanged handler that flags any non-whole-number entry in yellow. It only gives
    ''' feedback; the print and save handlers still guard each value with Integer.TryParse.
    ''' </summary>
    Private Sub TextChanged_Margins(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        Dim txt As TextBox = CType(e.Source, TextBox)
        If isWholeNumber.valid(txt.Text) = False Then
            txt.ToolTip = "Entry must be a number"
            txt.Background = Windows.Media.Brushes.Yellow
        Else
            txt.ToolTip = "Entry must be a number"
            txt.Background = Windows.Media.Brushes.White
        End If
    End Sub
    
    Private Sub statBarSettings()
        txtCompanyNameMain.Foreground = Windows.Media.Brushes.DarkBlue
        ' An AccountID above zero means a company account is set up. Otherwise the status bar
        ' shows a red prompt, but still shows the database name in the tooltip.
        If My.Settings.AccountID > 0 Then
            txtCompanyNameMain.Text = My.Settings.AccountName
            txtCompanyNameMain.ToolTip = "Company database file name: " & DataLayerStore.settingsDL.CurrentDB()
        Else
            txtCompanyNameMain.Foreground = Windows.Media.Brushes.DarkRed
            txtCompanyNameMain.Text = "Company Setup Required"
            txtCompanyNameMain.ToolTip = "Database: " & DataLayerStore.settingsDL.CurrentDB()
        End If
        txtCompanyWebsite.Text = My.Settings.WebSite
    End Sub

    Private Sub mnuClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Goes back when there is journal history. Otherwise, for example when the page was the
        ' first one opened, it falls back to the dashboard.
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            NavigationService.GetNavigationService(Me).Navigate(New DashboardPage())
        End If
    End Sub

    Private Sub mnuExit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub

    Private Sub mnuAdminHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim m_about As New frmAbout
        m_about.Show()
    End Sub

    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub


#Region "Help"
    Private Sub getHelpFile()
        Dim m_helpfile As New ManualWindow(UserManual.CompanyIndex, WindowTitle)
        m_helpfile.windowstartuplocation = WindowStartupLocation.CenterScreen
        m_helpfile.Show()
    End Sub

#End Region

    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        closeEventNav()
    End Sub

#Region "Unsaved Work "

    ''' <summary>
    ''' Cancelling here keeps the page open when the user answers Cancel to the unsaved-changes
    ''' prompt. OK, or no prompt at all, lets navigation continue.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        If HasUpdatedRow() = MessageBoxResult.Cancel Then
            e.Cancel = True
        End If
    End Sub


    ''' <summary>
    ''' Bindings use PropertyChanged triggers, so any keystroke in a bound field marks the first row
    ''' Modified at once. The update handler calls AcceptChanges, which returns the row to Unchanged
    ''' so no prompt follows a successful save. An empty table always yields OK.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult
        If m_dtIndex.Rows.Count > 0 Then
            Dim x As Integer = 0
            If m_dtIndex.Rows(x).RowState = DataRowState.Modified Then
                Return MessageBox.Show(ChangesHaveNotBeenSavedl, Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            End If
        End If
        Return MessageBoxResult.OK
    End Function


#End Region

    Private Sub closeEventNav()
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            NavigationService.GetNavigationService(Me).Navigate(New DashboardPage)
        End If
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim m_printexcel As New ExcelPrintData
        m_printexcel.CopyToExcel(m_dtIndex, "")
    End Sub

#Region "Printing"

    Private Sub btnPrintDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' The dialog is shown first. A margin, width or height that fails to parse then ends the
        ' handler silently before the grid is moved, so the page layout stays intact.
        Dim pd As New PrintDialog
        If pd.ShowDialog = True Then
            Dim pagemargin As Integer
            If Integer.TryParse(txtPageMargin.Text, pagemargin) = False Then Exit Sub
            Dim pagesize As Size
            If chkUsePrintableArea.IsChecked Then
                ' With the printable area, the margin is taken off both sides. For example, a 816
                ' x 1056 area with margin 25 gives a 766 x 1006 page.
                pagesize = New System.Windows.Size(pd.PrintableAreaWidth - (pagemargin * 2), pd.PrintableAreaHeight - (pagemargin * 2))
            Else
                Dim pagewidth As Integer
                Dim pageheight As Integer
                If Integer.TryParse(txtWidth.Text, pagewidth) = False OrElse Integer.TryParse(txtHeight.Text, pageheight) = False Then Exit Sub
                ' Manual size from the text boxes. The defaults 400, 400 and 25 give 350 x 350.
                pagesize = New System.Windows.Size(pagewidth - (pagemargin * 2), pageheight - (pagemargin * 2))
            End If

            Try
                pd.PrintVisual(getPrintVisual(pagemargin, pagesize), Title)
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToPrint(Title), ex, False)
            Finally
                ' getPrintVisual moved dg1 out of gridMainPage into the print grid. An element can
                ' have only one parent, so it is taken out of whatever grid now holds it and put
                ' back at row 4, column 2 of gridMainPage. This runs in Finally so the page keeps
                ' it even when printing fails.
                Dim dgParent As Grid
                dgParent = CType(dg1.Parent, Grid)
                dgParent.Children.Remove(dg1)
                Grid.SetRow(dg1, 4)
                Grid.SetColumn(dg1, 2)
                gridMainPage.Children.Add(dg1)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Builds an off-screen grid that hosts dg1 for output. The grid is never in the window's
    ''' visual tree, so Measure and Arrange must be called by hand to give it a layout before
    ''' PrintVisual or the XPS writer renders it. Callers must move dg1 back afterwards.
    ''' </summary>
    Private Function getPrintVisual(ByVal pagemargin As Integer, ByVal pagesize As Size) As System.Windows.Controls.Grid
        Dim gridPrint As New Grid

        gridPrint.Children.Clear()
        gridPrint.ColumnDefinitions.Clear()
        gridPrint.RowDefinitions.Clear()

        ' Two rows: row 0 takes all remaining height (star) and holds dg1, and row 1 sizes to its
        ' content (auto).
        For x = 0 To 1
            Dim mRowD As New RowDefinition
            If x = 0 Then
                mRowD.Height = New GridLength(1, GridUnitType.Star)
            Else
                mRowD.Height = New GridLength(1, GridUnitType.Auto)
            End If

            gridPrint.RowDefinitions.Add(mRowD)

        Next

        Dim mColD As New ColumnDefinition
        mColD.Width = New GridLength(1, GridUnitType.Star)
        ' dg1 must leave gridMainPage before it can be added to gridPrint, because a second parent
        ' would throw.
        gridMainPage.Children.Remove(dg1)
        Grid.SetRow(dg1, 0)
        Grid.SetColumn(dg1, 0)
        gridPrint.Children.Add(dg1)
        gridPrint.Height = pagesize.Height
        gridPrint.Width = pagesize.Width
        gridPrint.Measure(pagesize)
        ' The arranged rectangle starts at the margin. A margin of 25 places the content 25 units
        ' in from the top-left, inside the reduced page size.
        gridPrint.Arrange(New Rect(pagemargin, pagemargin, pagesize.Width, pagesize.Height))
        Return gridPrint
    End Function

    ''' <summary>
    ''' Unlike printing, this always uses the width and height text boxes and ignores the
    ''' printable-area check box. The suggested file name is the current user name.
    ''' </summary>
    Private Sub btnSaveAsFile_Click(sender As Object, e As RoutedEventArgs)
        Dim sfd As New Microsoft.win32.SaveFileDialog
        sfd.FileName = txtUserName.Text
        sfd.DefaultExt = ".xps"
        sfd.Filter = "XPS Documents (.xps)|*.xps"

        Dim success As Nullable(Of Boolean) = sfd.ShowDialog

        If success = True Then
            Dim xpsFileName As String = sfd.FileName
            Dim pagemargin As Integer
            Dim pagewidth As Integer
            Dim pageheight As Integer
            If Integer.TryParse(txtPageMargin.Text, pagemargin) = False OrElse Integer.TryParse(txtWidth.Text, pagewidth) = False OrElse Integer.TryParse(txtHeight.Text, pageheight) = False Then Exit Sub
            Dim pagesize As New System.Windows.Size(pagewidth - (pagemargin * 2), pageheight - (pagemargin * 2))
            Dim ff As FixedDocument = ReturnFixedDoc(pagemargin, pagesize)

            Dim fixedDoc As System.Windows.Xps.Packaging.XpsDocument = Nothing
            Try
                ' Opening with FileAccess.Write creates or overwrites the XPS package. It is
                ' closed in Finally so the file handle is released even when writing fails.
                fixedDoc = New System.Windows.Xps.Packaging.XpsDocument(xpsFileName, FileAccess.Write)
                Dim writer As System.Windows.Xps.XpsDocumentWriter = System.Windows.Xps.Packaging.XpsDocument.CreateXpsDocumentWriter(fixedDoc)

                writer.Write(ff)
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToGenerateDocument(Title), ex, False)
            Finally
                If fixedDoc IsNot Nothing Then fixedDoc.Close()
            End Try
            ' Restores dg1 to gridMainPage after ReturnFixedDoc moved it onto the fixed page. This
            ' runs whether or not the write succeeded.
            Dim dgParent As Grid
            dgParent = CType(dg1.Parent, Grid)
            dgParent.Children.Remove(dg1)
            Grid.SetRow(dg1, 4)
            Grid.SetColumn(dg1, 2)
            gridMainPage.Children.Add(dg1)
        End If

    End Sub

    ''' <summary>
    ''' Wraps the print grid from getPrintVisual in a single FixedPage sized to the page size. It is
    ''' added through IAddChild because PageContent takes its page that way.
    ''' </summary>
    Private Function ReturnFixedDoc(ByVal pagemargin As Integer, ByVal pagesize As Size) As System.Windows.Documents.FixedDocument
        Dim fd As New FixedDocument
        Dim pageContent1 As New PageContent()
        Dim fixedPage1 As New FixedPage()

        gridMainPage.Children.Remove(dg1)
        fixedPage1.Children.Add(getPrintVisual(pagemargin, pagesize))
        fixedPage1.Width = pagesize.Width
        fixedPage1.Height = pagesize.Height
        CType(pageContent1, System.Windows.Markup.IAddChild).AddChild(fixedPage1)
        fd.Pages.Add(pageContent1)
        Return fd
    End Function


#End Region


    Private Sub btnRefresh_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getUserSetup()
    End Sub

    Private Sub btnNewRecord_Click(sender As Object, e As RoutedEventArgs)
        ' Resetting the id before reloading makes getUserSetup and modeSetup show the empty,
        ' new-user layout when no row comes back for id 0.
        m_RecordID = 0
        getUserSetup()
    End Sub

    Private Sub loadLogo()
        Try
            Dim attr As Byte() = AttributeCache.CompanyLogo()

            If attr IsNot Nothing Then
                ' The logo bytes are copied into a stream. OnLoad caching decodes the whole image
                ' during EndInit, so the stream can be disposed when the Using block ends.
                Using ms As New MemoryStream()
                    ms.Write(attr, 0, attr.Length)
                    ms.Seek(0, SeekOrigin.Begin)
                    Dim bmp As New BitmapImage
                    bmp.BeginInit()
                    bmp.StreamSource = ms
                    bmp.CacheOption = BitmapCacheOption.OnLoad
                    ' Decoding at 50 pixels high scales the width to keep the aspect ratio. With
                    ' Stretch None the image is shown at that decoded size.
                    bmp.DecodePixelHeight = 50
                    bmp.EndInit()
                    ' Freezing makes the bitmap read-only, so it can be shared without change
                    ' tracking.
                    bmp.Freeze()
                    imgDefImage.Stretch = Windows.Media.Stretch.None
                    imgDefImage.Source = bmp

                End Using
            Else
                Dim bmp As New BitmapImage
                bmp.BeginInit()
                ' Without a stored logo, the default image loads from the images folder beside the
                ' executable.
                bmp.UriSource = New Uri(Path.Combine(My.Application.Info.DirectoryPath, "images", "default_logo.jpg"))
                bmp.DecodePixelHeight = 50
                bmp.EndInit()
                imgDefImage.Stretch = Windows.Media.Stretch.None
                imgDefImage.Source = bmp
                imgDefImage.ToolTip = "Default logo image"
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Logo"), ex, False)
        End Try

    End Sub

    Private Sub getUserRoles()
        Try
            cmbUserRole.SelectedValuePath = "RoleID"
            cmbUserRole.DisplayMemberPath = "RoleName"
            Dim cf As gartara.ICompany = ChannelFactoryC.CreateChannel()
            ' The role list comes from the first table of the result. Its RoleID and RoleName
            ' columns match the paths set above.
            cmbUserRole.ItemsSource = cf.loadUserRoles(m_RecordID, m_Users).Tables(0).DefaultView
            cf.Close()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Roles"), ex, False)
        End Try
    End Sub


    Private Sub cmbSelectionRequired_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Shared handler for combos that need a selection. ControlValidations marks the combo;
        ' Handled stops the event from bubbling further.
        Dim c As ComboBox = CType(e.Source, ComboBox)
        ControlValidations.cmbSelected(c)
        e.Handled = True
    End Sub


#Region "Taskbars"

    Private Sub modeSetup()
        ' An existing record shows the update and delete buttons and locks the user name. New mode
        ' shows only the save-new button and unlocks the name.
        If m_RecordID > 0 Then
            btnNewRecordMode.Visibility = Windows.Visibility.Visible
            sepNewRecordMode.Visibility = Windows.Visibility.Visible

            btnSaveNew.Visibility = Windows.Visibility.Collapsed
            sep1.Visibility = Windows.Visibility.Collapsed
            btnUpdate.Visibility = Windows.Visibility.Visible
            sep2.Visibility = Windows.Visibility.Visible
            btnDelete.Visibility = Windows.Visibility.Visible
            txtUserName.IsEnabled = False
        Else
            btnNewRecordMode.Visibility = Windows.Visibility.Hidden
            sepNewRecordMode.Visibility = Windows.Visibility.Hidden
            txtUserName.IsEnabled = True
            btnSaveNew.Visibility = Windows.Visibility.Visible
            sep1.Visibility = Windows.Visibility.Collapsed
            btnUpdate.Visibility = Windows.Visibility.Collapsed
            sep2.Visibility = Windows.Visibility.Collapsed
            btnDelete.Visibility = Windows.Visibility.Collapsed
            txtCaptionText.Text = Strings1.RecordNewRecordMode
            ' Defaults a new user to the last role in the list. With no roles loaded this is -1,
            ' which means no selection.
            cmbUserRole.SelectedIndex = cmbUserRole.Items.Count - 1
        End If
    End Sub

#End Region

#Region "Hyperlinks"

    Private Sub MouseUp_HyperLinkWebsite(sender As Object, e As MouseButtonEventArgs)
        Dim hl As TextBlock = CType(e.Source, TextBlock)
        ' Navigates the hosting frame to the website text shown in the status bar.
        Dim u As New Uri(hl.Text)
        NavigationService.Navigate(u)
    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim hl As TextBlock = CType(e.Source, TextBlock)
        hl.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim hl As TextBlock = CType(e.Source, TextBlock)
        hl.TextDecorations = Nothing
    End Sub

#End Region

    Private Sub getUserSetup()

        Try

            Dim cf As gartara.ICompany = ChannelFactoryC.CreateChannel()
            ' The result is copied so the page owns its own table. Password boxes are cleared on
            ' every load, so an update or insert always needs the password typed again.
            m_dtIndex = cf.verifyUserID(m_RecordID, True, My.Settings.UserID, m_Users).Copy
            cf.Close()
            txtNewPassword.Text = ""
            txtNewPasswordRepeat.Text = ""

            ' No matching row: the fields are cleared, the start date is set to now, and the name
            ' is flagged yellow with a not-found tooltip.
            If m_dtIndex.Rows.Count = 0 Then
                txtUserName.Text = ""
                txtFirstName.Text = ""
                txtLastName.Text = ""
                txtLastLogin.Text = ""
                lblRole.Text = ""
                lblDateStarted.Text = ""
                DatePickerStarted.SelectedDate = Now
                txtUserName.Background = Windows.Media.Brushes.Yellow
                txtUserName.ToolTip = RecordNotFound()
                txtUserRole1.Text = "Role: Not found"
            End If

            If m_dtIndex.Rows.Count = 1 Then
                ' With the table as DataContext, binding paths such as "UserName" resolve against
                ' its default view, whose current item is the single row.
                DataContext = m_dtIndex
                txtUserName.Background = Windows.Media.Brushes.White
                bindUserNameText()
                bindFirstNameText()
                bindLastNameText()
                bindUserRole()
                bindDateStarted()

                ' Labels are set by hand after binding because the change handlers may have run
                ' before all bindings were in place.
                lblDateStarted.Text = DatePickerStarted.SelectedDate.Value.ToString(getDisplayDateformat)
                lblRole.Text = cmbUserRole.Text
                txtCaptionText.Text = "Last Updated: " & m_dtIndex.Rows(0)("LastUpdated").ToString
                m_RoleID = CInt(m_dtIndex.Rows(0)("RoleID"))
            End If

            ' modeSetup runs after every load so the buttons follow the current m_RecordID.
            ' loadImage reads from the table that was just loaded.
            modeSetup()

            loadImage()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "User"), ex, False)
        End Try

    End Sub


#Region "Binding"

    ''' <summary>
    ''' The binding methods share a pattern: two-way, updating the source on every change. Each edit
    ''' reaches the DataRow at once, which is what lets HasUpdatedRow detect unsaved work.
    ''' </summary>
    Private Sub bindUserNameText()
        Dim b As New Binding("UserName")
        b.Mode = BindingMode.TwoWay
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtUserName.SetBinding(TextBox.TextProperty, b)
    End Sub

    Private Sub bindFirstNameText()
        Dim b As New Binding("FirstName")
        b.Mode = BindingMode.TwoWay
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtFirstName.SetBinding(TextBox.TextProperty, b)
    End Sub

    Private Sub bindLastNameText()
        Dim b As New Binding("LastName")
        b.Mode = BindingMode.TwoWay
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtLastName.SetBinding(TextBox.TextProperty, b)
    End Sub

    Private Sub bindUserRole()
        Dim b As New Binding("RoleID")
        b.Mode = BindingMode.TwoWay
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        cmbUserRole.SetBinding(Selector.SelectedValueProperty, b)
    End Sub

    Private Sub bindDateStarted()
        Dim b As New Binding("DateStarted")
        b.Mode = BindingMode.TwoWay
        b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        DatePickerStarted.SetBinding(DatePicker.SelectedDateProperty, b)
    End Sub

    ''' <summary>
    ''' Keeps the read-only date label in step with the picker, using the app's display date format.
    ''' It is cleared when the picker has no date.
    ''' </summary>
    Private Sub DatePickerStarted_SelectedDateChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If DatePickerStarted.SelectedDate.HasValue Then
            lblDateStarted.Text = DatePickerStarted.SelectedDate.Value.ToString(getDisplayDateformat)
        Else
            lblDateStarted.Text = ""
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Each text handler mirrors its text box into the matching read-only label as the user types.
    ''' </summary>
    Private Sub TextChanged_UserName(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        lblUserName.Text = txtUserName.Text
        e.Handled = True
    End Sub

    Private Sub TextChanged_FirstName(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        lblFirstName.Text = txtFirstName.Text
        e.Handled = True
    End Sub

    Private Sub TextChanged_LastName(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        lblLastName.Text = txtLastName.Text
        e.Handled = True
    End Sub


    Private Sub cmbUserRole_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        lblRole.Text = cmbUserRole.Text
        e.Handled = True
    End Sub


#End Region

    ''' <summary>
    ''' Guards run in order: a record must be loaded, the current user needs permission, and every
    ''' field must pass validateEntries. Any failure stops before the server is called.
    ''' </summary>
    Private Sub btnUpdate_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If m_RecordID = 0 Then
            MessageBox.Show("No user selected", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        If UserPermissions.UserSettingsUpdate() = False Then Exit Sub
        If validateEntries() = False Then Exit Sub

        'SHA1 required for BlackBerry password compatibility.
        'Browser will send a Base64 encoded SHA1 password
        'Same password can be tested against a browser and BlackBerry 

        Dim m_result As Integer
        Try
            Me.Cursor = Cursors.Wait
            Dim cf As gartara.ICompany = ChannelFactoryC.CreateChannel()
            ' The role comes from the combo's SelectedValue (RoleID). SelectedDate.Value throws
            ' when no date is set; the Catch below logs it.
            m_result = cf.UserUpdate(m_RecordID, txtUserName.Text, Auth.ComputeHash(txtNewPassword.Text, "SHA1", Nothing), txtFirstName.Text, txtLastName.Text, CInt(cmbUserRole.SelectedValue), DatePickerStarted.SelectedDate.Value, "update", My.Settings.UserID, m_Users)
            cf.Close()
            Me.Cursor = Cursors.Arrow
            ' The server returns 0 for a failed transaction. The row then keeps its Modified
            ' state, so leaving the page still prompts.
            If m_result = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If
            txtCaptionText.Text = RecordUpdated()
            ' Accepting changes marks the row Unchanged, so the Navigating prompt no longer fires
            ' for edits that were just saved.
            m_dtIndex.AcceptChanges()
            m_dtIndex.AcceptChanges()
        Catch ex As Exception
            Dim msg As String = StringsE.UnableToUpdateRecord(Title)
            ErrorLog.WriteMsg(msg, ex, False)
        Finally
            Me.Cursor = Cursors.Arrow
        End Try
    End Sub

    Private Sub btnDelete_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If m_RecordID = 0 Then
            MessageBox.Show("No user selected", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        If UserPermissions.UserSettingsUpdate() = False Then Exit Sub
        ' Blocks deleting the account that is currently signed in.
        If My.Settings.UserID = m_RecordID Then
            MessageBox.Show("Users cannot delete themselves", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        ' The result is stored as a string. OK converts to "1" and Cancel to "2", and these
        ' compare equal to 1 and 2 below.
        Dim res As String = MessageBox.Show("Delete user?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If res = 1 Then
            Try
                Me.Cursor = Cursors.Wait
                Dim m_result As Integer
                Dim cf As gartara.ICompany = ChannelFactoryC.CreateChannel()
                ' Delete reuses UserUpdate with the "delete" action and blank fields. Only the id
                ' and the acting user matter for this call.
                m_result = cf.UserUpdate(m_RecordID, "", "", "", "", 0, Now, "delete", My.Settings.UserID, m_Users)
                cf.Close()
                Me.Cursor = Cursors.Arrow
                If m_result = 0 Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer
                    Exit Sub
                End If
            Catch ex As Exception
                Dim msg As String = Title & " ,  Error - unable to remove user."
                ErrorLog.WriteMsg(msg, ex, False)
                Exit Sub
            Finally
                Me.Cursor = Cursors.Arrow
            End Try
            m_dtIndex.AcceptChanges()
            txtCaptionText.Text = RecordDeleted()
        End If
    End Sub

    ''' <summary>
    ''' Insert path: the id 0 and the "insert" action tell the server to create a row. The returned
    ''' id becomes m_RecordID, so the page switches to edit mode on reload.
    ''' </summary>
    Private Sub btnSaveNew_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If UserPermissions.UserSettingsUpdate() = False Then Exit Sub
        If validateEntries() = False Then Exit Sub

        Dim m_Temp As DateTime
        Try
            Try
                ' SelectedDate.Value throws when no date is picked, so the start date falls back
                ' to now.
                m_Temp = DatePickerStarted.SelectedDate.Value
            Catch
                m_Temp = Now
            End Try
            Dim cf As gartara.ICompany = ChannelFactoryC.CreateChannel()
            m_RecordID = cf.UserUpdate(0, txtUserName.Text, Auth.ComputeHash(txtNewPassword.Text, "SHA1", Nothing), txtFirstName.Text, txtLastName.Text, CInt(cmbUserRole.SelectedValue), m_Temp, "insert", My.Settings.UserID, m_Users)
            cf.Close()
        Catch ex As Exception
            Dim msg As String = Title & " ,  Error - unable to insert new user."
            ErrorLog.WriteMsg(msg, ex, False)
            Exit Sub
        End Try
        If m_RecordID = 0 Then
            txtCaptionText.Text = StringsE.TrnFailedAtServer
            Exit Sub
        End If
        ' The reload runs before the caption is set, because getUserSetup writes its own "Last
        ' Updated" caption, which this one then replaces.
        getUserSetup()
        txtCaptionText.Text = RecordSaved()
    End Sub

    ''' <summary>
    ''' Every check runs with no early exit, so all failing fields are flagged together. Highlights
    ''' are reset first so fields fixed since the last try go back to white. When the user name
    ''' fails several checks, the last failing check's tooltip wins.
    ''' </summary>
    Private Function validateEntries() As Boolean
        txtUserName.Background = Windows.Media.Brushes.White
        txtUserName.ToolTip = ""
        txtNewPassword.Background = Windows.Media.Brushes.White
        txtNewPasswordRepeat.Background = Windows.Media.Brushes.White
        Dim m_OK As Boolean = True

        If txtUserName.Text = "" Then
            txtUserName.ToolTip = "User Name must be entered"
            txtUserName.Background = Windows.Media.Brushes.Yellow
            m_OK = False
        End If

        If verifyWhiteSpace.hasNoWhiteSpace(txtUserName.Text) = False Then
            txtUserName.ToolTip = "Username must not have any space "
            txtUserName.Background = Windows.Media.Brushes.Yellow
            m_OK = False
        End If

        If ControlValidations.cmbSelected(cmbUserRole) = False Then
            m_OK = False
        End If

        ' A 46-character name fails; exactly 45 passes.
        If txtUserName.Text.Length > 45 Then
            txtUserName.ToolTip = "Username greater then 45 characters "
            txtUserName.Background = Windows.Media.Brushes.Yellow
            m_OK = False
        End If

        ' This check asks the server, so validation needs the service to be reachable. A lookup
        ' error counts as "not taken".
        If verifyUser(txtUserName.Text) = True Then
            txtUserName.ToolTip = "User Name exists"
            txtUserName.Background = Windows.Media.Brushes.Yellow
            m_OK = False
        End If

        ' A password is required on every save, including updates, because the update always sends
        ' a hash of the new password.
        If txtNewPassword.Text.Length = 0 Then
            txtNewPasswordRepeat.Text = ""
            txtNewPassword.Background = Windows.Media.Brushes.Yellow
            txtNewPassword.ToolTip = "password required"
            txtNewPasswordRepeat.Background = Windows.Media.Brushes.Yellow
            txtNewPasswordRepeat.ToolTip = "password required"
            m_OK = False
        End If

        If txtNewPassword.Text.Length > 0 Then
            ' Ordinal comparison keeps the match case-sensitive, even though the file uses Option
            ' Compare Text.
            If Not String.Equals(txtNewPassword.Text, txtNewPasswordRepeat.Text, StringComparison.Ordinal) Then
                txtNewPasswordRepeat.Background = Windows.Media.Brushes.Yellow
                txtNewPasswordRepeat.ToolTip = "password repeat must match"
                m_OK = False
            Else
                ' Length and whitespace are checked only after both entries match. A 5-character
                ' matching password fails here.
                If txtNewPassword.Text.Length < 6 Then
                    txtNewPassword.ToolTip = "Password must be at least 6 characters"
                    txtNewPassword.Background = Windows.Media.Brushes.Yellow
                    m_OK = False
                End If
                If verifyWhiteSpace.hasNoWhiteSpace(txtNewPassword.Text) = False Then
                    txtNewPassword.ToolTip = "Password must not have any space"
                    txtNewPassword.Background = Windows.Media.Brushes.Yellow
                    m_OK = False
                End If
            End If
        End If

        Return m_OK
    End Function

    ''' <summary>
    ''' Returns True only when the name belongs to a different user. For a new record (id 0) any
    ''' match counts, while an existing user keeps its own name. No rows or an error returns False.
    ''' </summary>
    Private Function verifyUser(ByVal UserName As String) As Boolean
        Dim m_dt As New DataTable

        Try
            Dim cf As gartara.ICompany = ChannelFactoryC.CreateChannel()
            m_dt = cf.verifyUserName(Environment.UserDomainName, Environment.UserName, Environment.MachineName, My.Application.Info.ProductName, UserName, m_Users, False).Copy
            cf.Close()
            If m_dt.Rows.Count = 0 Then
                Return False
            Else
                If m_dt.Rows(0)("UserID") <> m_RecordID Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            Dim msg As String = Title & " ,  Error - unable to verify user."
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try

    End Function


#Region "ImageSettings"

    Private Sub btnDeleteImage_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If m_RecordID = 0 Then
            MessageBox.Show("No user selected", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        If UserPermissions.UserSettingsUpdate() = False Then Exit Sub
        Dim res As String = MessageBox.Show("Delete user image?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If res = 1 Then
            Try
                Me.Cursor = Cursors.Wait
                Dim m_result As Integer
                Dim cf As gartara.ICompany = ChannelFactoryC.CreateChannel()
                ' Image removal also goes through UserUpdate, using the "delete_image" action.
                m_result = cf.UserUpdate(m_RecordID, "", "", "", "", 0, Now, "delete_image", My.Settings.UserID, m_Users)
                cf.Close()
                Me.Cursor = Cursors.Arrow
                If m_result = 0 Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer
                    Exit Sub
                End If
                imgDefImageUser.Source = Nothing
            Catch ex As Exception
                Dim msg As String = Title & " ,  Error - unable to remove user."
                ErrorLog.WriteMsg(msg, ex, False)
                Exit Sub
            Finally
                Me.Cursor = Cursors.Arrow
            End Try
            m_dtIndex.AcceptChanges()
            txtCaptionText.Text = RecordDeleted("Image")
        End If
    End Sub

    ''' <summary>
    ''' Uses the UserImage column of the single loaded row when it is not DBNull; the tooltip shows
    ''' its ImageID. Otherwise it falls back to the default employee image, decoded 175 pixels high.
    ''' </summary>
    Private Sub loadImage()
        Try
            Dim binImage As Byte() = Nothing
            If m_dtIndex.Rows.Count = 1 Then
                If IsDBNull(m_dtIndex.Rows(0)("UserImage")) = False Then
                    binImage = DirectCast(m_dtIndex.Rows(0)("UserImage"), Byte())
                End If
            End If

            If binImage IsNot Nothing Then
                imgDefImageUser.ToolTip = m_dtIndex.Rows(0)("ImageID")
                imgDefImageUser.Stretch = Windows.Media.Stretch.None
                imgDefImageUser.Source = ImageCache.FromImageBytes(binImage)
            Else

                Dim bmp As New BitmapImage
                bmp.BeginInit()
                bmp.UriSource = New Uri(Path.Combine(My.Application.Info.DirectoryPath, "images", "default_employee.jpg"))
                bmp.DecodePixelHeight = 175
                bmp.EndInit()

                imgDefImageUser.Stretch = Windows.Media.Stretch.None
                imgDefImageUser.Source = bmp
                imgDefImageUser.ToolTip = "Default user image"
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "User Image"), ex, False)
        End Try

    End Sub

    Private Sub btnInsertImage_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If UserPermissions.UserSettingsUpdate() = False Then Exit Sub
        If m_RecordID = 0 Then
            MessageBox.Show("No user selected", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        ' Any image shown, including the default picture, triggers the overwrite prompt. Cancel
        ' ("2") stops here.
        If imgDefImageUser.Source IsNot Nothing Then
            Dim res As String = MessageBox.Show("Overwrite existing image?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            If res = 2 Then Exit Sub
        End If

        Dim fd As New Microsoft.win32.OpenFileDialog
        With fd
            .Filter = "Images (*.BMP;*.JPG;*.GIF;*.PNG)|*.BMP;*.JPG;*.GIF;*.PNG|All files (*.*)|*.*"
            ' FilterIndex is 1-based, so 2 opens the dialog on "All files".
            .FilterIndex = 2
            If .ShowDialog() = True Then
                Dim _FileName As String
                Dim _fs As FileStream = Nothing
                Try
                    _FileName = .FileName
                    _fs = New FileStream(_FileName, FileMode.Open, FileAccess.Read)
                    ' The buffer is sized to the file length and filled before the size check. A
                    ' 60,000-byte file then prompts against the 50,000-byte limit, and Cancel
                    ' exits before any upload, with the stream closed in Finally.
                    Dim _bin(_fs.Length - 1) As Byte
                    _fs.Read(_bin, 0, _fs.Length)
                    If _fs.Length > 50000 Then
                        Dim res As String = MessageBox.Show("Picture exceeds maximum recommended size (50 kb)", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
                        If res = 2 Then Exit Sub
                    End If
                    Me.Cursor = Cursors.Wait
                    Dim bin() As Byte = _bin
                    'Display image in runtime
                    imgDefImageUser.Stretch = Windows.Media.Stretch.None
                    ' The new image shows at once, before the upload. It stays shown even if the
                    ' server call fails.
                    imgDefImageUser.Source = ImageCache.FromImageBytes(bin)
                    'Insert into Database

                    Dim imageData As New gartara.serviceDataContracts.imageData
                    imageData.image = _bin
                    imageData.filesize = _fs.Length
                    imageData.FileName = IO.Path.GetFileName(.FileName)
                    Dim cf As gartara.ICompany = ChannelFactoryC.CreateChannel()
                    Dim result As Integer = cf.insertUserImage(m_RecordID, imageData, My.Settings.UserID, m_Users)
                    cf.Close()
                    Me.Cursor = Cursors.Arrow
                    If result = 0 Then
                        txtCaptionText.Text = StringsE.TrnFailedAtServer
                        Exit Sub
                    End If
                    txtCaptionText.Text = RecordSaved()

                Catch ex As Exception
                    Dim msg As String = Title & " , Error - unable to load new  image "
                    ErrorLog.WriteMsg(msg, ex, False)
                Finally
                    Me.Cursor = Cursors.Arrow
                    If _fs IsNot Nothing Then _fs.Close()
                End Try
            End If
        End With

    End Sub

    Private Sub Click_imgItemImage(sender As Object, e As RoutedEventArgs)
        ' Copies the user image currently shown to the clipboard.
        Clipboard.SetImage(imgDefImageUser.Source)
    End Sub

#End Region


    ''' <summary>
    ''' Saves the print settings and unhooks the Navigating handler added in Page_Loaded.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        saveKeys()
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    ''' <summary>
    ''' Writes the print settings as strings. When the page's key is missing, it creates the parent
    ''' subkey and the page's subkey under Software first. Any registry error is ignored so
    ''' unloading goes on.
    ''' </summary>
    Private Sub saveKeys()
        Try
            Dim m_regKey As RegistryKey
            m_regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)

            If m_regKey IsNot Nothing Then
                m_regKey.SetValue("height", txtHeight.text)
                m_regKey.SetValue("width", txtWidth.text)
                m_regKey.SetValue("margin", txtPageMargin.text)
                m_regKey.SetValue("printable", chkUsePrintableArea.ischecked.ToString)
                m_regKey.Close()
            Else
                Dim subkey As RegistryKey
                Dim key As RegistryKey
                Dim newkey As RegistryKey
                key = Registry.CurrentUser.OpenSubKey("Software", True)
                subkey = key.CreateSubKey("Beltevex")
                newkey = subkey.CreateSubKey(Name)
                newkey.SetValue("height", txtHeight.text)
                newkey.SetValue("width", txtWidth.text)
                newkey.SetValue("margin", txtPageMargin.text)
                newkey.SetValue("printable", chkUsePrintableArea.ischecked.ToString)
                newkey.Close()
                subkey.Close()
                key.Close()
            End If
        Catch

        End Try

    End Sub

End Class
