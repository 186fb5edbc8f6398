' Runs a tabbed WPF settings page: each tab pulls its data from a remote service only when it is
' selected, binds it into the page, and saves it back through that tab's Update buttons. The field
' lf acts as a guard that stays at 0 while controls are being filled, so the tab and combo
' selection handlers ignore changes made by code and react only to the user. Each loader replaces
' the page-wide DataContext, so the tab loaded last is the binding source for every control. The
' SMTP tab tracks unsaved edits through m_dtIndex and passDummystr, and a Navigating handler
' checks them before the page is left. Per-user mail test values and the sound flag are read from
' the current user's registry on load and written back on unload. Option Compare Text makes every
' = comparison between strings in this file case-insensitive, including the tab-name dispatch.
Option Compare Text

Imports System.Windows.Data
Imports mireto
Imports pelrirex
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports System.Windows.Controls
Imports System.ServiceModel.Channels

Partial Public Class SettingsPage
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Loading guard shared by the selection handlers: 0 means controls are being filled by code
    ''' and handlers must return at once, 1 means user changes should be acted on. If any step
    ''' before the assignment to 1 in Page_Loaded throws, it stays 0 and the tab and guarded combo
    ''' handlers do nothing for the life of the page.
    ''' </summary>
    Dim lf As Integer
    ''' <summary>
    ''' Custom label rows for the Labels tab, shown in lv1 and used as the source for clipboard,
    ''' Excel and print output. It is replaced on each load by a copy of the service result.
    ''' </summary>
    Private dtLabels As New DataTable
    ''' <summary>
    ''' Holds the exact NavigationService instance the Navigating handler was added to, so
    ''' Page_UnLoaded removes the handler from that same instance.
    ''' </summary>
    Private m_navigationService As NavigationService
    ''' <summary>
    ''' Mail server row set for the SMTP tab. Only row 0 is read. Its Password column and RowState
    ''' are what HasUpdatedRow compares to decide whether edits are unsaved. It stays empty until
    ''' the SMTP tab is first loaded, so leaving the page before then never prompts.
    ''' </summary>
    Private m_dtIndex As New DataTable
    ''' <summary>
    ''' Number-series settings (prefix, count, size and suffix for each document kind) loaded for
    ''' the three order settings tabs. Only row 0 is read, both by the bindings and by the
    ''' start-number formats.
    ''' </summary>
    Private m_dtNumbers As New DataTable
    ''' <summary>
    ''' Last non-empty password typed into or loaded into the SMTP password box. HasUpdatedRow
    ''' writes it back into the box before comparing, so clearing the box does not by itself count
    ''' as a change.
    ''' </summary>
    Dim passDummystr As String = ""

    ''' <summary>
    ''' Fills the page in a fixed order with lf at 0: date format combo, registry values, barcode
    ''' defaults, then the selected tab's data. lf must be 1 before loadPage, because loadPage
    ''' returns at once while it is 0.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        statBarSettings()
        lf = 0
        Try
            ' Runs while lf is 0, so setting the combo's SelectedIndex here does not fire
            ' applyDisplayDateFormat and write the format back.
            setCmbDisplayDateFormatAtStartup()
            loadKeyData()
            barcodeBindings()
            lf = 1
            ' Loads whichever tab is selected when the page opens. TabControl1_SelectionChanged
            ' only handles later switches.
            Dim ti As TabItem = TabControl1.SelectedItem
            loadPage(ti.Name.ToString)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
        ' Registered after the Try, so the unsaved-changes check is hooked up even when loading
        ' failed part way through.
        m_navigationService = NavigationService
        AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub


    Private Sub statBarSettings()
    End Sub



    ''' <summary>
    ''' Opens the user manual in its own non-modal window, centred on the screen.
    ''' </summary>
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        Dim w As New ManualWindow(UserManual.CompanyIndex, WindowTitle)
        w.WindowStartupLocation = WindowStartupLocation.CenterScreen
        w.Show()
    End Sub


    ''' <summary>
    ''' Leaves the page through navigation either way, so the Navigating handler's unsaved-changes
    ''' prompt still applies. With no back history, it builds a fresh DashboardPage to go to.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
            Dim om_page As New DashboardPage
            ns.Navigate(om_page)
        End If
    End Sub

    ''' <summary>
    ''' Reads the per-page registry key named after the page's Name, which is the same key saveKeys
    ''' writes. A missing key leaves the controls at their XAML defaults. A missing value falls back
    ''' to an empty string, or to False for the sound flag, which saveKeys stores as the text True
    ''' or False.
    ''' </summary>
    Private Sub loadKeyData()
        Dim reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Name, True)
        If Not reg Is Nothing Then

            Me.txtfromEmail.Text = reg.GetValue("fromEmail", "")

            Me.txtToEmail.Text = reg.GetValue("toEmail", "")
            txtAttachmentFilePath.Text = reg.GetValue("Attachment", "")
            chkNavSound.IsChecked = Convert.ToBoolean(reg.GetValue("navsound", False))
            reg.Close()
        End If
    End Sub

    ''' <summary>
    ''' Cancels the navigation only when HasUpdatedRow returns Cancel, meaning the user chose to
    ''' stay after being told changes were not saved. OK, or no unsaved changes, lets the navigation
    ''' go ahead.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs)
        If HasUpdatedRow() = System.Windows.MessageBoxResult.Cancel Then
            e.Cancel = True
        End If
    End Sub


    ''' <summary>
    ''' Returns OK when there is nothing to warn about; otherwise it shows an OK/Cancel prompt and
    ''' returns the user's choice. The password is checked first because PasswordBox has no binding,
    ''' so a changed password never marks the row Modified and must be compared by hand. Other
    ''' fields reach the row through the TwoWay bindings, and RowState Modified catches them.
    ''' Example: a saved password of abc with passDummystr holding xyz gives the prompt even if
    ''' nothing else changed.
    ''' </summary>
    Private Function HasUpdatedRow() As System.Windows.MessageBoxResult
        Dim index As Integer = 0
        If m_dtIndex.Rows.Count > 0 Then
            ' Restores the box from the last non-empty value before comparing, so the comparison
            ' is between passDummystr and the stored Password column.
            txtSMTPPassword.Password = passDummystr
            If txtSMTPPassword.Password.ToString <> m_dtIndex.Rows(0)("Password") Then
                Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl, Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            ElseIf m_dtIndex.Rows(index).RowState = DataRowState.Modified Then
                Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl, Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            End If
        End If
        Return MessageBoxResult.OK
    End Function


    ''' <summary>
    ''' Reloads the newly selected tab's data on every switch, so each visit fetches fresh values
    ''' from the service. Marking the event handled keeps it from bubbling further up the tree.
    ''' </summary>
    Private Sub TabControl1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If lf = 0 Then Exit Sub
        TabControl1.Focus()
        Dim ti As TabItem = TabControl1.SelectedItem
        loadPage(ti.Name.ToString)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Dispatches on the TabItem's Name. Because of Option Compare Text the match ignores case, and
    ''' a name not listed here loads nothing but still resets the cursor and caption. The three
    ''' order settings tabs share one loader, so switching among them refetches the same data. Does
    ''' nothing while lf is 0.
    ''' </summary>
    Private Sub loadPage(tabName As String)
        If lf = 0 Then Exit Sub
        Me.Cursor = Cursors.Wait
        txtCaptionText.Text = "Status"
        If tabName = "TabPageSMTP" Then
            loadServerDetails()
        ElseIf tabName = "TabPageOrderSettings" Then
            loadOrderSettings()
        ElseIf tabName = "TabPageLocalSettings" Then
            loadColourCodes()
            ' The image cache choice is a local application setting rather than service data, so
            ' it is read straight from My.Settings each time this tab is shown.
            chkCacheImages.IsChecked = My.Settings.ImageCacheOnClient
        ElseIf tabName = "TabPageOrderSettings2" Then
            loadOrderSettings()
        ElseIf tabName = "TabPageOrderSettings3" Then
            loadOrderSettings()
        ElseIf tabName = "TabPageLabels" Then
            loadCustomLabels()
        ElseIf tabName = "TabPageOtherSettings" Then
            loadOtherSettings()
        End If
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Lets the user pick any file as the test mail attachment. The path is copied into the box
    ''' only when the dialog returns True; Cancel returns False and closing the dialog leaves the
    ''' box unchanged.
    ''' </summary>
    Private Sub runNavigateAttachmentPath_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim dialog As New Microsoft.Win32.OpenFileDialog()
        With dialog
            .ReadOnlyChecked = True
            .CheckPathExists = True
            .Filter = "All files |*.*"
            .FilterIndex = 2
            Dim nullable As Boolean? = .ShowDialog
            Dim flag2 As Boolean = True
            If ((nullable.GetValueOrDefault = flag2) AndAlso nullable.HasValue) Then
                txtAttachmentFilePath.Text = dialog.FileName
            End If
        End With
    End Sub


    ''' <summary>
    ''' Saves the SMTP tab through the company service. It needs both the update permission and a
    ''' defined account (AccountID above 0). The port goes as the box's text, and the check boxes as
    ''' their nullable IsChecked values.
    ''' </summary>
    Private Sub btnSaveUpdates_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not UserPermissions.CompanySettingsUpdate() Then Exit Sub
        If My.Settings.AccountID <= 0 Then
            MessageBox.Show("Company must be defined", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        'run save
        Dim svc As gartara.ICompany = Nothing
        Try
            Me.Cursor = Cursors.Wait
            Dim _stat As Integer
            svc = ChannelFactoryC.CreateChannel
            _stat = svc.updateMailServer(My.Settings.AccountID, txtSMTPServer.Text, txtUserNameSMTP.Text, txtSMTPPassword.Password, chkEnableSSL.IsChecked, False, txtSMTPPort.Text, chkSMTPAlways.IsChecked, My.Settings.UserID, m_UserS)
            ' The channel is closed on success and aborted in the Catch, so a faulted channel is
            ' never closed normally.
            CType(svc, IChannel).Close()
            ' The local SMTPAlways setting is written before the server status is checked, so it
            ' takes the box's value even when the server returns 0.
            My.Settings.SMTPAlways = chkSMTPAlways.IsChecked
            Me.Cursor = Cursors.Arrow
            If _stat = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If
            txtCaptionText.Text = Strings1.RecordUpdated
            ' After a successful save, the stored password, passDummystr and the row state are all
            ' brought in line with what was saved. That way HasUpdatedRow finds nothing to warn
            ' about until the user edits again.
            If m_dtIndex.Rows.Count > 0 Then
                m_dtIndex.Rows(0)("Password") = txtSMTPPassword.Password
            End If
            flushEmailServerSettings()
            passDummystr = txtSMTPPassword.Password
            ' AcceptChanges sets every row back to Unchanged, which clears the Modified state
            ' HasUpdatedRow looks for.
            m_dtIndex.AcceptChanges()
            m_dtIndex.AcceptChanges()
        Catch ex As Exception
            If svc IsNot Nothing Then CType(svc, IChannel).Abort()
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Fetches the mail server row for the current account and user, copies it, and makes it the
    ''' page DataContext. The TwoWay bindings and the password are only set up when a row came back,
    ''' so an empty result leaves the SMTP controls unbound.
    ''' </summary>
    Private Sub loadServerDetails()
        Dim svc As gartara.ICompany = Nothing
        Try
            svc = ChannelFactoryC.CreateChannel
            m_dtIndex = svc.loadMailServerDetails(My.Settings.AccountID, My.Settings.UserID, m_UserS).Copy
            DataContext = m_dtIndex.DefaultView
            CType(svc, IChannel).Close()
            If m_dtIndex.Rows.Count > 0 Then
                bindSMTPServerText()
                bindUserNameText()
                ' PasswordBox.Password cannot take a WPF binding, so it is set by hand. Setting it
                ' also raises PasswordChanged, which copies the value into passDummystr.
                txtSMTPPassword.Password = m_dtIndex.Rows(0)("Password")
                bindenableSSL()
                bindenablebodyHTML()
                bindPortNo()
                bindSMTPAlways()
            End If
        Catch ex As Exception
            If svc IsNot Nothing Then CType(svc, IChannel).Abort()
            Dim msg As String = "Error - unable load mail settings"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Each of the SMTP bind helpers uses a TwoWay binding with PropertyChanged, so every keystroke
    ''' or check goes straight into the m_dtIndex row view. This is what lets HasUpdatedRow see the
    ''' row as Modified. The path names the column in the current DataContext.
    ''' </summary>
    Private Sub bindSMTPServerText()
        Dim binding = New System.Windows.Data.Binding("Server")
        binding.Mode = BindingMode.TwoWay
        binding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtSMTPServer.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindUserNameText()
        Dim binding = New System.Windows.Data.Binding("UserName")
        binding.Mode = BindingMode.TwoWay
        binding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtUserNameSMTP.SetBinding(TextBox.TextProperty, binding)
    End Sub


    Private Sub bindenableSSL()
        Dim binding = New System.Windows.Data.Binding("enableSSL")
        binding.Mode = BindingMode.TwoWay
        binding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        chkEnableSSL.SetBinding(CheckBox.IsCheckedProperty, binding)
    End Sub
    Private Sub bindenablebodyHTML()
        Dim binding = New System.Windows.Data.Binding("bodyHTML")
        binding.Mode = BindingMode.TwoWay
        binding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        chkMarkBodyHTML.SetBinding(CheckBox.IsCheckedProperty, binding)
    End Sub
    Private Sub bindPortNo()
        Dim binding = New System.Windows.Data.Binding("PortNo")
        binding.Mode = BindingMode.TwoWay
        binding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        txtSMTPPort.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindSMTPAlways()
        Dim binding = New System.Windows.Data.Binding("SMTPAlways")
        binding.Mode = BindingMode.TwoWay
        binding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        chkSMTPAlways.SetBinding(CheckBox.IsCheckedProperty, binding)
    End Sub

    ''' <summary>
    ''' Records only non-empty passwords, so an empty box keeps the previous value in passDummystr.
    ''' Marked handled so the routed event stops here.
    ''' </summary>
    Private Sub txtSmtpPassWord_PassWordChanged(sender As Object, e As RoutedEventArgs)
        If txtSMTPPassword.Password.Length > 0 Then passDummystr = txtSMTPPassword.Password
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Sends a test message from the two address boxes, but only when both pass validation. The
    ''' attachment path is used only if the file exists; otherwise an empty path is passed and the
    ''' mail goes without an attachment. The send helper's returned text becomes the status caption.
    ''' </summary>
    Private Sub btnSendMail_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not validateEmail() Then Exit Sub
        Dim attachFile = ""
        If My.Computer.FileSystem.FileExists(txtAttachmentFilePath.Text) Then
            attachFile = txtAttachmentFilePath.Text
        End If
        sendEmailTest(attachFile, txtfromEmail.Text, txtToEmail.Text)
    End Sub

    ''' <summary>
    ''' Resets both boxes to a neutral state first, then checks each address on its own so both can
    ''' be flagged in one pass. Returns False if either fails, for example a valid sender with an
    ''' invalid recipient.
    ''' </summary>
    Private Function validateEmail() As Boolean
        validateEmail = True
        txtfromEmail.Background = Brushes.White
        txtToEmail.Background = Brushes.White
        txtfromEmail.ToolTip = ""
        txtToEmail.ToolTip = ""
        If Not EMail.valid(txtfromEmail.Text) Then
            txtfromEmail.ToolTip = "email address format incorrect"
            txtfromEmail.Background = Brushes.Yellow
            validateEmail = False
        End If
        If Not EMail.valid(txtToEmail.Text) Then
            txtToEmail.ToolTip = "email address format incorrect"
            txtToEmail.Background = Brushes.Yellow
            validateEmail = False
        End If
    End Function

    Private Sub sendEmailTest(attachMentFilePath As String, fromAddress As String, toAddress As String)
        txtCaptionText.Text = SetUpMessageAndSend(attachMentFilePath, "Test Account", "Test Contact", toAddress, "Test Document", "Sender Not Named", fromAddress, "")
    End Sub

    ''' <summary>
    ''' Applies the chosen background colour straight away. Ignored while lf is 0, which is what
    ''' stops loadColourCodes from triggering it when it sets the starting selection.
    ''' </summary>
    Private Sub cmbBackGroundColorSelect_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        BackGroundColour(cmbBackGroundColourSelect.SelectedValue)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Builds the colour list once per page instance; later visits to the tab return at once
    ''' because the combo already has items. lf is held at 0 while the items and starting selection
    ''' are set, so the SelectionChanged handler does not re-apply the colour. The combo's
    ''' SelectedValue is the hex string from the second column.
    ''' </summary>
    Private Sub loadColourCodes()
        If cmbBackGroundColourSelect.Items.Count > 0 Then Exit Sub
        lf = 0
        Dim dt As New DataTable
        dt.Columns.Add("ColourName", GetType(String))
        dt.Columns.Add("ColourHex", GetType(String))
        dt.Rows.Add({"10% Gray", "#EBEBEB"})
        dt.Rows.Add({"Yellow Orange", "#FDC68A"})
        dt.Rows.Add({"Yellow", "#FFF79A"})
        dt.Rows.Add({"Yellow Green", "#A2D39C"})
        dt.Rows.Add({"Green", "#82CA9D"})
        dt.Rows.Add({"Cyan", "#6ECFF6"})
        dt.Rows.Add({"Cyan Blue", "#7EA7D8"})
        dt.Rows.Add({"Blue", "#8493CA"})
        dt.Rows.Add({"Blue Violet", "#8882BE"})
        dt.Rows.Add({"Violet", "#A187BE"})
        dt.Rows.Add({"Magenta Red", "#F6989D"})
        dt.Rows.Add({"Light Red Orange", "#F68E55"})
        dt.Rows.Add({"Light Yellow Orange", "#FBAF5C"})
        dt.Rows.Add({"Light Pea Green", "#ACD372"})
        dt.Rows.Add({"Light Yellow Green", "#7CC576"})
        dt.Rows.Add({"Light Green", "#3BB878"})
        dt.Rows.Add({"Pea Green", "#8DC73F"})
        dt.Rows.Add({"Ghost White", "#f8f8ff"})
        dt.Rows.Add({"White Smoke", "#f5f5f5"})
        dt.Rows.Add({"Gainsboro", "#DCDCDC"})
        dt.Rows.Add({"Floral White", "#fffaf0"})
        dt.Rows.Add({"Old Lace", "#fdf5e6"})
        dt.Rows.Add({"Linen", "#faf0e6"})
        dt.Rows.Add({"Antique White", "#faebd7"})
        dt.Rows.Add({"Antique White 2", "#eedfcc"})
        dt.Rows.Add({"Antique White 3", "#cdc0b0 "})
        dt.Rows.Add({"Papaya Whip", "#ffefd5"})
        dt.Rows.Add({"Wheat", "#F5DEB3"})
        dt.Rows.Add({"Wheat 1", "#FFE7BA"})
        dt.Rows.Add({"Peach Puff", "#ffdab9"})
        dt.Rows.Add({"Peach Puff 2", "#eecbad"})
        dt.Rows.Add({"Peach Puff 3", "#cdaf95"})

        cmbBackGroundColourSelect.SelectedValuePath = "ColourHex"
        ' The table is passed to tableSort.sorted with column index 1, the hex column, before its
        ' DefaultView becomes the item source.
        cmbBackGroundColourSelect.ItemsSource = tableSort.sorted(dt, 1, True, Nothing).DefaultView
        ' Selects the saved colour by its hex value. If that value is not in the list, nothing is
        ' selected.
        cmbBackGroundColourSelect.SelectedValue = getbackGroundColor()
        lf = 1
    End Sub

    ''' <summary>
    ''' Writes the new display format as soon as the user picks one. Ignored while lf is 0, so the
    ''' start-up selection is not written back.
    ''' </summary>
    Private Sub cmbDateFormatDisplay_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        If lf = 0 Then Exit Sub
        applyDisplayDateFormat()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Maps the combo position to a .NET date format string. Indexes 0 and 1 are the standard short
    ''' and long date patterns; 2 to 5 are custom patterns. For example, index 4 stores MMM d, yyyy.
    ''' Any other index, including -1 for no selection, changes nothing.
    ''' </summary>
    Private Sub applyDisplayDateFormat()
        If cmbDateFormatDisplay.SelectedIndex = 0 Then
            settings.setDisplayDateformat("d")
        ElseIf cmbDateFormatDisplay.SelectedIndex = 1 Then
            settings.setDisplayDateformat("D")
        ElseIf cmbDateFormatDisplay.SelectedIndex = 2 Then
            settings.setDisplayDateformat("d MMM yyyy")
        ElseIf cmbDateFormatDisplay.SelectedIndex = 3 Then
            settings.setDisplayDateformat("d MMMM yyyy")
        ElseIf cmbDateFormatDisplay.SelectedIndex = 4 Then
            settings.setDisplayDateformat("MMM d, yyyy")
        ElseIf cmbDateFormatDisplay.SelectedIndex = 5 Then
            settings.setDisplayDateformat("MMMM d, yyyy")
        End If
    End Sub

    ''' <summary>
    ''' Inverse of applyDisplayDateFormat: picks the combo entry whose format string matches the
    ''' stored one. A stored format not in the list leaves the combo as it was.
    ''' </summary>
    Private Sub setCmbDisplayDateFormatAtStartup()
        Dim str As String = getDisplayDateformat()
        If str = "d" Then
            cmbDateFormatDisplay.SelectedIndex = 0
        ElseIf str = "D" Then
            cmbDateFormatDisplay.SelectedIndex = 1
        ElseIf str = "d MMM yyyy" Then
            cmbDateFormatDisplay.SelectedIndex = 2
        ElseIf str = "d MMMM yyyy" Then
            cmbDateFormatDisplay.SelectedIndex = 3
        ElseIf str = "MMM d, yyyy" Then
            cmbDateFormatDisplay.SelectedIndex = 4
        ElseIf str = "MMMM d, yyyy" Then
            cmbDateFormatDisplay.SelectedIndex = 5
        End If
    End Sub

    ''' <summary>
    ''' Writes the Explorer navigation sound through the registry helpers below, choosing between
    ''' them by the check box state after the click. The choice is also kept in this page's registry
    ''' key by saveKeys.
    ''' </summary>
    Private Sub Click_chkNavSound(sender As Object, e As RoutedEventArgs)
        If chkNavSound.IsChecked Then
            writeNavSoundKeyOff()
        Else
            writeNavSoundKeyOn()
        End If
    End Sub

    ''' <summary>
    ''' Sets the default value of the current Explorer navigating sound to an empty string, which
    ''' silences it. The key is opened, never created, so if it is missing nothing is written,
    ''' though the caption still changes.
    ''' </summary>
    Private Sub writeNavSoundKeyOff()
        Dim hw As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("AppEvents\Schemes\Apps\Explorer\Navigating\.Current", True)
        If Not hw Is Nothing Then
            hw.SetValue(Nothing, "", Microsoft.Win32.RegistryValueKind.ExpandString)
            hw.Close()
        End If
        txtCaptionText.Text = "Navigation Sound Off"
    End Sub

    ''' <summary>
    ''' Chooses a system wave file by OS version: major 5 with minor above 0 gets one file, major 6
    ''' gets another, and any other version gets an empty path, which leaves the sound silent just
    ''' like the off case. ExpandString is used so %SystemRoot% is expanded when the value is read.
    ''' </summary>
    Private Sub writeNavSoundKeyOn()
        Dim strEXE As String = "%SystemRoot%\Media\"
        If Environment.OSVersion.Version.Major = 5 AndAlso Environment.OSVersion.Version().Minor > 0 Then
            strEXE = strEXE & "Windows XP Start.wav"
        ElseIf Environment.OSVersion.Version.Major = 6 Then
            strEXE = strEXE & "Windows Navigation Start.wav"
        Else
            strEXE = ""
        End If
        Dim hw As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("AppEvents\Schemes\Apps\Explorer\Navigating\.Current", True)
        If Not hw Is Nothing Then
            hw.SetValue(Nothing, strEXE, Microsoft.Win32.RegistryValueKind.ExpandString)
            hw.Close()
        End If
        txtCaptionText.Text = "Navigation Sound On"
    End Sub

    ''' <summary>
    ''' Stores the check box into the local ImageCacheOnClient setting and saves it at once, so the
    ''' choice survives a restart without a server call.
    ''' </summary>
    Private Sub Click_chkCacheImages(sender As Object, e As RoutedEventArgs)
        My.Settings.ImageCacheOnClient = chkCacheImages.IsChecked
        My.Settings.Save()
    End Sub


#Region "Numbersettings"

    ''' <summary>
    ''' Fetches the number-series row for the current account and user, then binds every field of
    ''' every series with OneTime bindings. On a service failure it logs and returns before binding,
    ''' leaving the previous DataContext in place. The binding order does not matter, because the
    ''' start-number helpers read the size straight from m_dtNumbers rather than from the size
    ''' combos.
    ''' </summary>
    Private Sub loadOrderSettings()
        Dim svc As gartara.ICompany = Nothing
        Try
            svc = ChannelFactoryC.CreateChannel
            m_dtNumbers = svc.loadPrefixDetails(My.Settings.AccountID, My.Settings.UserID, m_UserS).Copy
            CType(svc, IChannel).Close()
        Catch ex As Exception
            If svc IsNot Nothing Then CType(svc, IChannel).Abort()
            Dim msg As String = "Error - unable load company details"
            ErrorLog.WriteMsg(msg, ex, False)
            Exit Sub
        End Try
        DataContext = m_dtNumbers.DefaultView
        bindShippingPrefix()
        bindOrderEntryPrefix()
        bindStockOrderEntryPrefix()
        bindInvPrefix()
        bindQPrefix()
        bindQPrefixP()
        bindLotPrefix()
        bindDrPrefix()
        bindCrPrefix()
        bindSerPrefix()

        bindOrderEntrySize()
        bindSHSize()
        bindInvSize()
        bindStockOrderSize()
        bindQSize()
        bindQSizeP()
        bindLotSize()
        binddrSize()
        bindcrSize()
        bindSerSize()

        bindShippingStart()
        bindOrderEntryStart()
        bindStockOrderStart()
        bindInvStart()
        bindQStart()
        bindQStartP()
        bindLotStart()
        bindDrStart()
        bindCrStart()
        bindSerStart()

        bindSHSuffix()
        bindOESuffix()
        bindStockOrderSuffix()
        bindInvSuffix()
        bindQSuffix()
        bindQSuffixP()
        bindLotSuffix()
        binddrSuffix()
        bindcrSuffix()
        bindserSuffix()
    End Sub

    ''' <summary>
    ''' Every prefix, size and suffix helper in this region uses OneTime binding, so values are
    ''' copied in once and edits never flow back into m_dtNumbers. The Update buttons read the
    ''' boxes' Text directly instead.
    ''' </summary>
    Private Sub bindShippingPrefix()
        Dim binding As New System.Windows.Data.Binding("shPrefix")
        binding.Mode = BindingMode.OneTime
        txtshPrefix.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindOrderEntryPrefix()
        Dim binding As New System.Windows.Data.Binding("oePrefix")
        binding.Mode = BindingMode.OneTime
        txtoePrefix.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindStockOrderEntryPrefix()
        Dim binding As New System.Windows.Data.Binding("soPrefix")
        binding.Mode = BindingMode.OneTime
        txtStockOrdernoPrefix.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindInvPrefix()
        Dim binding As New System.Windows.Data.Binding("invPrefix")
        binding.Mode = BindingMode.OneTime
        txtInvPrefix.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindQPrefix()
        Dim binding As New System.Windows.Data.Binding("qPrefix")
        binding.Mode = BindingMode.OneTime
        txtQPrefix.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindQPrefixP()
        Dim binding As New System.Windows.Data.Binding("qPrefixP")
        binding.Mode = BindingMode.OneTime
        txtQPrefixP.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindLotPrefix()
        Dim binding As New System.Windows.Data.Binding("ltPrefix")
        binding.Mode = BindingMode.OneTime
        txtLotPrefix.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindDrPrefix()
        Dim binding As New System.Windows.Data.Binding("drPrefix")
        binding.Mode = BindingMode.OneTime
        txtDrPrefix.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindCrPrefix()
        Dim binding As New System.Windows.Data.Binding("crPrefix")
        binding.Mode = BindingMode.OneTime
        txtCrPrefix.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindSerPrefix()
        Dim binding As New System.Windows.Data.Binding("serPrefix")
        binding.Mode = BindingMode.OneTime
        txtSerialPrefix.SetBinding(TextBox.TextProperty, binding)
    End Sub

    ''' <summary>
    ''' Shows the stored count padded with zeros to the stored size, using the D format. For
    ''' example, shCount 42 with shSize 6 gives the format D6 and the text 000042. With no row, no
    ''' format is set and the number shows unpadded. The other start helpers follow the same pattern
    ''' for their own series.
    ''' </summary>
    Private Sub bindShippingStart()
        Dim binding As New System.Windows.Data.Binding("shCount")
        binding.Mode = BindingMode.OneTime
        If m_dtNumbers.Rows.Count > 0 Then
            binding.StringFormat = "D" + m_dtNumbers.Rows(0)("shSize").ToString
        End If
        txtshstart.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindOrderEntryStart()
        Dim binding As New System.Windows.Data.Binding("oeCount")
        binding.Mode = BindingMode.OneTime
        If m_dtNumbers.Rows.Count > 0 Then
            binding.StringFormat = "D" + m_dtNumbers.Rows(0)("oeSize").ToString
        End If
        txtoeStart.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindStockOrderStart()
        Dim binding As New System.Windows.Data.Binding("soCount")
        binding.Mode = BindingMode.OneTime
        If m_dtNumbers.Rows.Count > 0 Then
            binding.StringFormat = "D" + m_dtNumbers.Rows(0)("soSize").ToString
        End If
        txtStockOrderNumberStart.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindInvStart()
        Dim binding As New System.Windows.Data.Binding("invCount")
        binding.Mode = BindingMode.OneTime
        If m_dtNumbers.Rows.Count > 0 Then
            binding.StringFormat = "D" + m_dtNumbers.Rows(0)("invSize").ToString
        End If
        txtInvNumberStart.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindQStart()
        Dim binding As New System.Windows.Data.Binding("qCount")
        binding.Mode = BindingMode.OneTime
        If m_dtNumbers.Rows.Count > 0 Then
            binding.StringFormat = "D" + m_dtNumbers.Rows(0)("qSize").ToString
        End If
        txtQNumberStart.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindQStartP()
        Dim binding As New System.Windows.Data.Binding("qCountP")
        binding.Mode = BindingMode.OneTime
        If m_dtNumbers.Rows.Count > 0 Then
            binding.StringFormat = "D" + m_dtNumbers.Rows(0)("qSizeP").ToString
        End If
        txtQNumberStartP.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindLotStart()
        Dim binding As New System.Windows.Data.Binding("ltCount")
        binding.Mode = BindingMode.OneTime
        If m_dtNumbers.Rows.Count > 0 Then
            binding.StringFormat = "D" + m_dtNumbers.Rows(0)("ltSize").ToString
        End If
        txtLotStart.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindDrStart()
        Dim binding As New System.Windows.Data.Binding("drCount")
        binding.Mode = BindingMode.OneTime
        If m_dtNumbers.Rows.Count > 0 Then
            binding.StringFormat = "D" + m_dtNumbers.Rows(0)("drSize").ToString
        End If
        txtDrStart.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindCrStart()
        Dim binding As New System.Windows.Data.Binding("crCount")
        binding.Mode = BindingMode.OneTime
        If m_dtNumbers.Rows.Count > 0 Then
            binding.StringFormat = "D" + m_dtNumbers.Rows(0)("crSize").ToString
        End If
        txtCrStart.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindSerStart()
        Dim binding As New System.Windows.Data.Binding("serCount")
        binding.Mode = BindingMode.OneTime
        If m_dtNumbers.Rows.Count > 0 Then
            binding.StringFormat = "D" + m_dtNumbers.Rows(0)("serSize").ToString
        End If
        txtSerialStart.SetBinding(TextBox.TextProperty, binding)
    End Sub


    Private Sub bindOrderEntrySize()
        Dim binding As New System.Windows.Data.Binding("oeSize")
        binding.Mode = BindingMode.OneTime
        cmbOeSize.SetBinding(ComboBox.TextProperty, binding)
    End Sub

    Private Sub bindSHSize()
        Dim binding As New System.Windows.Data.Binding("shSize")
        binding.Mode = BindingMode.OneTime
        cmbSHSize.SetBinding(ComboBox.TextProperty, binding)
    End Sub

    Private Sub bindInvSize()
        Dim binding As New System.Windows.Data.Binding("invSize")
        binding.Mode = BindingMode.OneTime
        cmbinvSize.SetBinding(ComboBox.TextProperty, binding)
    End Sub

    Private Sub bindStockOrderSize()
        Dim binding As New System.Windows.Data.Binding("soSize")
        binding.Mode = BindingMode.OneTime
        cmbStockOrderNumbeSize.SetBinding(ComboBox.TextProperty, binding)
    End Sub

    Private Sub bindQSize()
        Dim binding As New System.Windows.Data.Binding("qSize")
        binding.Mode = BindingMode.OneTime
        cmbQSize.SetBinding(ComboBox.TextProperty, binding)
    End Sub

    Private Sub bindQSizeP()
        Dim binding As New System.Windows.Data.Binding("qSizeP")
        binding.Mode = BindingMode.OneTime
        cmbQSizeP.SetBinding(ComboBox.TextProperty, binding)
    End Sub

    Private Sub bindLotSize()
        Dim binding As New System.Windows.Data.Binding("ltSize")
        binding.Mode = BindingMode.OneTime
        cmbLotSize.SetBinding(ComboBox.TextProperty, binding)
    End Sub

    Private Sub binddrSize()
        Dim binding As New System.Windows.Data.Binding("drSize")
        binding.Mode = BindingMode.OneTime
        cmbDrSize.SetBinding(ComboBox.TextProperty, binding)
    End Sub

    Private Sub bindcrSize()
        Dim binding As New System.Windows.Data.Binding("crSize")
        binding.Mode = BindingMode.OneTime
        cmbCrSize.SetBinding(ComboBox.TextProperty, binding)
    End Sub


    Private Sub bindSerSize()
        Dim binding As New System.Windows.Data.Binding("serSize")
        binding.Mode = BindingMode.OneTime
        cmbSerialSize.SetBinding(ComboBox.TextProperty, binding)
    End Sub

    Private Sub bindSHSuffix()
        Dim binding As New System.Windows.Data.Binding("shSuffix")
        binding.Mode = BindingMode.OneTime
        txtshSuffix.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindOESuffix()
        Dim binding As New System.Windows.Data.Binding("oeSuffix")
        binding.Mode = BindingMode.OneTime
        txtoeSuffix.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindStockOrderSuffix()
        Dim binding As New System.Windows.Data.Binding("soSuffix")
        binding.Mode = BindingMode.OneTime
        txtStockOrderNumberSuffix.SetBinding(TextBox.TextProperty, binding)
    End Sub


    Private Sub bindInvSuffix()
        Dim binding As New System.Windows.Data.Binding("invSuffix")
        binding.Mode = BindingMode.OneTime
        txtInvNumberSuffix.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindQSuffix()
        Dim binding As New System.Windows.Data.Binding("qSuffix")
        binding.Mode = BindingMode.OneTime
        txtQNumberSuffix.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindQSuffixP()
        Dim binding As New System.Windows.Data.Binding("qSuffixP")
        binding.Mode = BindingMode.OneTime
        txtQNumberSuffixP.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindLotSuffix()
        Dim binding As New System.Windows.Data.Binding("ltSuffix")
        binding.Mode = BindingMode.OneTime
        txtLotSuffix.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub binddrSuffix()
        Dim binding As New System.Windows.Data.Binding("drSuffix")
        binding.Mode = BindingMode.OneTime
        txtDrSuffix.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindcrSuffix()
        Dim binding As New System.Windows.Data.Binding("crSuffix")
        binding.Mode = BindingMode.OneTime
        txtCrSuffix.SetBinding(TextBox.TextProperty, binding)
    End Sub

    Private Sub bindserSuffix()
        Dim binding As New System.Windows.Data.Binding("serSuffix")
        binding.Mode = BindingMode.OneTime
        txtSerialSuffix.SetBinding(TextBox.TextProperty, binding)
    End Sub

    ''' <summary>
    ''' Shared TextChanged handler for numeric boxes; it finds the box through e.Source. It only
    ''' colours the box and sets a tooltip, so invalid text can still be submitted by an Update
    ''' button.
    ''' </summary>
    Private Sub ValidateInteger_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim tb As TextBox = e.Source
        Dim _text As String = tb.Text
        If Not isWholeNumber.valid(_text) Then
            tb.Background = Brushes.Yellow
            tb.ToolTip = "Value must be a number"
        Else
            tb.ToolTip = ""
            tb.Background = Brushes.White
        End If
    End Sub


    ''' <summary>
    ''' Each number Update button follows this pattern: require an account, ask for confirmation,
    ''' then pass that series' four boxes and its category code to UpdateCountSettings. The status
    ''' caption changes only when the result is above 0.
    ''' </summary>
    Private Sub btnSalesNos_Click(sender As Object, e As RoutedEventArgs)
        If My.Settings.AccountID <= 0 Then
            MessageBox.Show("Company must be defined", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Dim answer As String = MessageBox.Show("Update sales order number settings", "Number Settings", MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If answer = vbOK Then
            Dim rowsAffected = UpdateCountSettings(txtoePrefix.Text, txtoeStart.Text, txtoeSuffix.Text, cmbOeSize.Text, "oe")
            If rowsAffected > 0 Then
                txtCaptionText.Text = pelrirex.Strings1.RecordUpdated
            End If
        End If
    End Sub

    Private Sub btnShippingNos_Click(sender As Object, e As RoutedEventArgs)
        If My.Settings.AccountID <= 0 Then
            MessageBox.Show("Company must be defined", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Dim answer As String = MessageBox.Show("Update shipping number settings", "Number Settings", MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If answer = vbOK Then
            Dim rowsAffected = UpdateCountSettings(txtshPrefix.Text, txtshstart.Text, txtshSuffix.Text, cmbSHSize.Text, "sh")
            If rowsAffected > 0 Then
                txtCaptionText.Text = pelrirex.Strings1.RecordUpdated
            End If
        End If
    End Sub


    Private Sub btnStockOrder_Click(sender As Object, e As RoutedEventArgs)
        If My.Settings.AccountID <= 0 Then
            MessageBox.Show("Company must be defined", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Dim answer As String = MessageBox.Show("Update stock order number settings", "Number Settings", MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If answer = vbOK Then
            Dim rowsAffected = UpdateCountSettings(txtStockOrdernoPrefix.Text, txtStockOrderNumberStart.Text, txtStockOrderNumberSuffix.Text, cmbStockOrderNumbeSize.Text, "so")
            If rowsAffected > 0 Then
                txtCaptionText.Text = pelrirex.Strings1.RecordUpdated
            End If
        End If
    End Sub

    Private Sub btnInv_Click(sender As Object, e As RoutedEventArgs)
        If My.Settings.AccountID <= 0 Then
            MessageBox.Show("Company must be defined", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Dim answer As String = MessageBox.Show("Update invoice number settings", "Number Settings", MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If answer = vbOK Then
            Dim rowsAffected = UpdateCountSettings(txtInvPrefix.Text, txtInvNumberStart.Text, txtInvNumberSuffix.Text, cmbinvSize.Text, "inv")
            If rowsAffected > 0 Then
                txtCaptionText.Text = pelrirex.Strings1.RecordUpdated
            End If
        End If
    End Sub


    Private Sub btnQNo_Click(sender As Object, e As RoutedEventArgs)
        If My.Settings.AccountID <= 0 Then
            MessageBox.Show("Company must be defined", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Dim answer As String = MessageBox.Show("Update quotation number settings", "Number Settings", MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If answer = vbOK Then
            Dim rowsAffected = UpdateCountSettings(txtQPrefix.Text, txtQNumberStart.Text, txtQNumberSuffix.Text, cmbQSize.Text, "quo")
            If rowsAffected > 0 Then
                txtCaptionText.Text = pelrirex.Strings1.RecordUpdated
            End If
        End If
    End Sub


    Private Sub btnQNoP_Click(sender As Object, e As RoutedEventArgs)
        If My.Settings.AccountID <= 0 Then
            MessageBox.Show("Company must be defined", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Dim answer As String = MessageBox.Show("Update quotation number settings", "Number Settings", MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If answer = vbOK Then
            ' Uses the same confirmation text as the quotation button above, but saves the
            ' separate quoP series from the P-suffixed boxes.
            Dim rowsAffected = UpdateCountSettings(txtQPrefixP.Text, txtQNumberStartP.Text, txtQNumberSuffixP.Text, cmbQSizeP.Text, "quoP")
            If rowsAffected > 0 Then
                txtCaptionText.Text = pelrirex.Strings1.RecordUpdated
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared by every numbers Update button. The category code is passed to the service unchanged;
    ''' the codes in use are oe, so, quo, quoP, inv, cr, dr, sh, lt and ser. Returns the service
    ''' result: 0 means the server refused or the call failed, and callers report success only above
    ''' 0. Start and size arrive as box text and are converted in the service call, so text that
    ''' is not a number lands in this Catch.
    ''' </summary>
    Private Function UpdateCountSettings(prefix As String, NumberStart As String, suffix As String, Size As String, category As String) As Integer
        ' A user without permission gets 0 back with no message here, so the calling button shows
        ' nothing either.
        If Not UserPermissions.CompanySettingsUpdate() Then Return 0
        ' The starting value never reaches the caller: it is overwritten by the service result, or
        ' set to 0 in the Catch.
        Dim returnCode As Integer = 99
        Dim svc As gartara.ICompany = Nothing
        Try
            svc = ChannelFactoryC.CreateChannel
            returnCode = svc.updateCountSettings(My.Settings.AccountID, prefix, NumberStart, suffix, Size, category, My.Settings.UserID, m_UserS)
            CType(svc, IChannel).Close()
            If returnCode = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
            End If
        Catch ex As Exception
            If svc IsNot Nothing Then CType(svc, IChannel).Abort()
            Dim msg As String = "Error - unable udpate number settings"
            ErrorLog.WriteMsg(msg, ex, False)
            returnCode = 0
        End Try
        Return returnCode
    End Function

    ''' <summary>
    ''' Reformats the start number to the newly chosen size. The combo items are ComboBoxItem
    ''' elements whose Content is the digit count, so choosing 5 with a start of 42 gives D5 and
    ''' 00042. The text is converted only if it passes the whole-number check, so other text is left
    ''' alone. This handler has no lf guard, unlike the lot, debit, credit and serial ones.
    ''' </summary>
    Private Sub cmbSHSize_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If e.AddedItems.Count > 0 Then
            Dim item As ComboBoxItem = e.AddedItems(0)
            Dim str As String = "D" + item.Content.ToString
            If isWholeNumberPlusZero.valid(txtshstart.Text) Then
                txtshstart.Text = Convert.ToInt32(txtshstart.Text).ToString(str)
            End If
        End If
        e.Handled = True
    End Sub

    Private Sub cmbOESize_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If e.AddedItems.Count > 0 Then
            Dim item As ComboBoxItem = e.AddedItems(0)
            Dim str As String = "D" + item.Content.ToString
            If isWholeNumberPlusZero.valid(txtoeStart.Text) Then
                txtoeStart.Text = Convert.ToInt32(txtoeStart.Text).ToString(str)
            End If
        End If
        e.Handled = True
    End Sub

    Private Sub cmbInvSize_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If e.AddedItems.Count > 0 Then
            Dim item As ComboBoxItem = e.AddedItems(0)
            Dim str As String = "D" + item.Content.ToString
            If isWholeNumberPlusZero.valid(txtInvNumberStart.Text) Then
                txtInvNumberStart.Text = Convert.ToInt32(txtInvNumberStart.Text).ToString(str)
            End If
        End If
        e.Handled = True
    End Sub

    Private Sub cmbStockOrderNumbeSize_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If e.AddedItems.Count > 0 Then
            Dim item As ComboBoxItem = e.AddedItems(0)
            Dim str As String = "D" + item.Content.ToString
            If isWholeNumberPlusZero.valid(txtStockOrderNumberStart.Text) Then
                txtStockOrderNumberStart.Text = Convert.ToInt32(txtStockOrderNumberStart.Text).ToString(str)
            End If
        End If
        e.Handled = True
    End Sub


    Private Sub cmbQSize_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If e.AddedItems.Count > 0 Then
            Dim item As ComboBoxItem = e.AddedItems(0)
            Dim str As String = "D" + item.Content.ToString
            If isWholeNumberPlusZero.valid(txtQNumberStart.Text) Then
                txtQNumberStart.Text = Convert.ToInt32(txtQNumberStart.Text).ToString(str)
            End If
        End If
        e.Handled = True
    End Sub

    Private Sub cmbQSizeP_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If e.AddedItems.Count > 0 Then
            Dim item As ComboBoxItem = e.AddedItems(0)
            Dim str As String = "D" + item.Content.ToString
            If isWholeNumberPlusZero.valid(txtQNumberStartP.Text) Then
                txtQNumberStartP.Text = Convert.ToInt32(txtQNumberStartP.Text).ToString(str)
            End If
        End If
        e.Handled = True
    End Sub

    Private Sub btnLotNos_Click(sender As Object, e As RoutedEventArgs)
        If My.Settings.AccountID <= 0 Then
            MessageBox.Show("Company must be defined", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Dim answer As String = MessageBox.Show("Update lot number settings", "Number Settings", MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If answer = vbOK Then
            Dim rowsAffected = UpdateCountSettings(txtLotPrefix.Text, txtLotStart.Text, txtLotSuffix.Text, cmbLotSize.Text, "lt")
            If rowsAffected > 0 Then
                txtCaptionText.Text = pelrirex.Strings1.RecordUpdated
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same reformatting as the other size handlers, but skipped while lf is 0.
    ''' </summary>
    Private Sub cmbLotSize_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        If e.AddedItems.Count > 0 Then
            Dim item As ComboBoxItem = e.AddedItems(0)
            Dim str As String = "D" + item.Content.ToString
            If isWholeNumberPlusZero.valid(txtLotStart.Text) Then
                txtLotStart.Text = Convert.ToInt32(txtLotStart.Text).ToString(str)
            End If
        End If
        e.Handled = True
    End Sub

    Private Sub btnCreditNos_Click(sender As Object, e As RoutedEventArgs)
        If My.Settings.AccountID <= 0 Then
            MessageBox.Show("Company must be defined", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Dim answer As String = MessageBox.Show("Update credit number settings", "Number Settings", MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If answer = vbOK Then
            Dim rowsAffected = UpdateCountSettings(txtCrPrefix.Text, txtCrStart.Text, txtCrSuffix.Text, cmbCrSize.Text, "cr")
            If rowsAffected > 0 Then
                txtCaptionText.Text = pelrirex.Strings1.RecordUpdated
            End If
        End If
    End Sub

    Private Sub btnDebitNos_Click(sender As Object, e As RoutedEventArgs)
        If My.Settings.AccountID <= 0 Then
            MessageBox.Show("Company must be defined", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Dim answer As String = MessageBox.Show("Update debit number settings", "Number Settings", MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If answer = vbOK Then
            Dim rowsAffected = UpdateCountSettings(txtDrPrefix.Text, txtDrStart.Text, txtDrSuffix.Text, cmbDrSize.Text, "dr")
            If rowsAffected > 0 Then
                txtCaptionText.Text = pelrirex.Strings1.RecordUpdated
            End If
        End If
    End Sub
    Private Sub cmbDrSize_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        If e.AddedItems.Count > 0 Then
            Dim item As ComboBoxItem = e.AddedItems(0)
            Dim str As String = "D" + item.Content.ToString
            If isWholeNumberPlusZero.valid(txtDrStart.Text) Then
                txtDrStart.Text = Convert.ToInt32(txtDrStart.Text).ToString(str)
            End If
        End If
        e.Handled = True
    End Sub
    Private Sub cmbCrSize_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        If e.AddedItems.Count > 0 Then
            Dim item As ComboBoxItem = e.AddedItems(0)
            Dim str As String = "D" + item.Content.ToString
            If isWholeNumberPlusZero.valid(txtCrStart.Text) Then
                txtCrStart.Text = Convert.ToInt32(txtCrStart.Text).ToString(str)
            End If
        End If
        e.Handled = True
    End Sub
    Private Sub cmbSerialSize_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        If e.AddedItems.Count > 0 Then
            Dim item As ComboBoxItem = e.AddedItems(0)
            Dim str As String = "D" + item.Content.ToString
            If isWholeNumberPlusZero.valid(txtSerialStart.Text) Then
                txtSerialStart.Text = Convert.ToInt32(txtSerialStart.Text).ToString(str)
            End If
        End If
        e.Handled = True
    End Sub

    Private Sub btnSerialNos_Click(sender As Object, e As RoutedEventArgs)
        If My.Settings.AccountID <= 0 Then
            MessageBox.Show("Company must be defined", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Dim answer As String = MessageBox.Show("Update Serial number settings", "Number Settings", MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If answer = vbOK Then
            Dim rowsAffected = UpdateCountSettings(txtSerialPrefix.Text, txtSerialStart.Text, txtSerialSuffix.Text, cmbSerialSize.Text, "ser")
            If rowsAffected > 0 Then
                txtCaptionText.Text = pelrirex.Strings1.RecordUpdated
            End If
        End If
    End Sub

#End Region

#Region "CustomLabels"

    ''' <summary>
    ''' Copies the labels table as text to the clipboard. The True argument to SetDataObject keeps
    ''' the data on the clipboard after the application exits.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Dim t As String = TableToString(dtLabels, True)
        Clipboard.SetDataObject(t, True)
    End Sub

    Private Sub btnCopyToExcell_Click(sender As Object, e As RoutedEventArgs)
        Dim sproc As New ExcelPrintData()
        sproc.CopyToExcel(dtLabels, "")
    End Sub

    ''' <summary>
    ''' Prints from a copy of the labels table, so the printer gets a snapshot rather than the live
    ''' table.
    ''' </summary>
    Private Sub btnPrintCustomLabels_Click(sender As Object, e As RoutedEventArgs)
        Dim pg As New PrintGrids
        pg.SourceTable = dtLabels.Copy
        pg.PrintDatatable(My.Settings.AccountName, "Custom Labels", "", "", False, True)
    End Sub

    ''' <summary>
    ''' Marks the list's SelectionChanged as handled. SelectionChanged is a bubbling routed event,
    ''' so this stops it from reaching handlers on ancestors such as the tab control.
    ''' </summary>
    Private Sub lv1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Loads the user's custom labels from the company service and shows them in lv1. RecordID and
    ''' Code are marked Hidden but kept in the table, so getIndex can still read RecordID.
    ''' </summary>
    Private Sub loadCustomLabels()
        Dim svc As gartara.ICompany = Nothing
        Try
            svc = ChannelFactoryC.CreateChannel
            dtLabels = svc.CustomLabelsLoad(My.Settings.UserID, m_UserS).Copy
            CType(svc, IChannel).Close()
            dtLabels.Columns("RecordID").ColumnMapping = System.Data.MappingType.Hidden
            dtLabels.Columns("Code").ColumnMapping = System.Data.MappingType.Hidden
            Me.lv1.ItemsSource = dtLabels.DefaultView
            txtCaptionText.Text = Strings1.RecordsFound(dtLabels.Rows.Count)
        Catch ex As Exception
            If svc IsNot Nothing Then CType(svc, IChannel).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Custom Labels"), ex, False)
        End Try
    End Sub

#Region "UpdateLabel"
    ''' <summary>
    ''' Hover highlight for the editable label boxes: entering shows a 1-unit light blue border, and
    ''' leaving hides it again.
    ''' </summary>
    Private Sub MouseEnter_UpdateMode(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim tb As TextBox = e.Source
        tb.BorderBrush = Brushes.LightBlue
        tb.BorderThickness = New Thickness(1)
    End Sub

    Private Sub MouseLeave_UpdateModeLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim tb As TextBox = e.Source
        tb.BorderBrush = Brushes.Transparent
        tb.BorderThickness = New Thickness(0)
    End Sub

    ''' <summary>
    ''' The Update button sits inside a list row template, so it does not select its row by itself.
    ''' The code finds the row container from the button and selects it, so SelectedItem is the
    ''' clicked row. The button's Tag carries the record key sent to the service and matched by
    ''' getIndex. An empty label is refused before any service call.
    ''' </summary>
    Private Sub btnUpdateRecord_Click(sender As Object, e As RoutedEventArgs)
        If Not UserPermissions.CompanySettingsUpdate() Then Exit Sub
        Dim rTemplateBtn As Button = e.Source  'retreive the button which invoked the route
        Dim LV As ListViewItem = TryCast(ItemsControl.ContainerFromElement(Me.lv1, rTemplateBtn), ListViewItem)
        If Not LV Is Nothing Then
            LV.IsSelected = True 'listview now synched
        End If
        Dim dr As DataRowView = Me.lv1.SelectedItem
        If dr("CustomLabel").ToString = "" Then  'there must be an entry
            MessageBox.Show("Entry Required", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Dim returnVal As Integer
        Dim svc As gartara.ICompany = ChannelFactoryC.CreateChannel
        Try
            ' Sends the label text as edited in the row, because the row's boxes write into the
            ' DataRowView; the update keyword selects the service action.
            returnVal = svc.CustomLabelsLoadUpdate(rTemplateBtn.Tag, dr("CustomLabel"), "update", My.Settings.UserID, m_UserS)
            CType(svc, IChannel).Close()
        Catch ex As Exception
            CType(svc, IChannel).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
            Exit Sub
        End Try
        If returnVal = 0 Then
            txtCaptionText.Text = StringsE.TrnFailedAtServer
        Else
            ' On success the local LastUpdated is stamped with the client clock instead of
            ' reloading the list, and both caches are flushed so other pages pick up the new label
            ' text.
            dtLabels.Rows(getIndex(rTemplateBtn.Tag))("LastUpdated") = Now
            txtCaptionText.Text = Strings1.RecordUpdated(CStr(dr("CustomLabel")))
            flushAllCaches()
            flushAppLabels()
        End If
    End Sub

    ''' <summary>
    ''' Linear search of dtLabels for the row whose RecordID equals the key. When no row matches it
    ''' returns 0, so the first row is used.
    ''' </summary>
    Private Function getIndex(KeyID As Integer) As Integer
        For i = 0 To dtLabels.Rows.Count - 1
            If dtLabels.Rows(i)("RecordID") = KeyID Then Return i
        Next
        Return 0
    End Function

#End Region


#End Region


#Region "OtherSettings"

    ''' <summary>
    ''' Loads the extra admin settings through the accounts service, using the first table of the
    ''' returned DataSet. That table becomes the DataContext for the ageing boxes. The caption shows
    ''' the row count and row 0's LastUpdated only when rows exist.
    ''' </summary>
    Private Sub loadOtherSettings()
        Dim svc As gartara.IAccounts = Nothing
        Try
            Dim mySet As New DataTable
            svc = ChannelFactoryA.CreateChannel
            mySet = svc.AdminAdditionalSettingsLoad(My.Settings.UserID, m_UserS).Tables(0).Copy
            CType(svc, IChannel).Close()
            If mySet.Rows.Count > 0 Then
                txtCaptionText.Text = pelrirex.Strings1.RecordsFound(mySet.Rows.Count) + "   Last Updated: " & mySet.Rows(0)("LastUpdated").ToString
            End If
            DataContext = mySet.DefaultView
            bindAgeingDays()
            bindAgeingIntervals()
        Catch ex As Exception
            If svc IsNot Nothing Then CType(svc, IChannel).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Other Settings"), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' The ageing boxes are bound OneTime; the save handler reads their text, not the table.
    ''' </summary>
    Private Sub bindAgeingDays()
        Dim binding As New System.Windows.Data.Binding("Days")
        binding.Mode = BindingMode.OneTime
        txtAgeingInvoicesDays.SetBinding(TextBox.TextProperty, binding)
    End Sub
    Private Sub bindAgeingIntervals()
        Dim binding As New System.Windows.Data.Binding("Interval")
        binding.Mode = BindingMode.OneTime
        txtAgeingInvoicesIntervals.SetBinding(TextBox.TextProperty, binding)
    End Sub

    ''' <summary>
    ''' Saves the invoice ageing days and interval as two integers under fixed update name and key
    ''' values. Text that is not an integer throws in Convert.ToInt32 before any channel opens, and
    ''' the Catch logs it and resets the cursor.
    ''' </summary>
    Private Sub btnSaveUpdatesInvoiceSettings_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not UserPermissions.CompanySettingsUpdate() Then Exit Sub
        'run save
        Dim svc As gartara.IAccounts = Nothing
        Try
            Me.Cursor = Cursors.Wait
            Dim updateClass As New gartara.serviceDataContracts.glUpdateData()
            updateClass.updateName = "AGE_INVOICE"
            updateClass.key = "JR_AGE"
            updateClass.int = Convert.ToInt32(txtAgeingInvoicesDays.Text)
            updateClass.int2 = Convert.ToInt32(txtAgeingInvoicesIntervals.Text)
            Dim _stat As Integer
            svc = ChannelFactoryA.CreateChannel
            _stat = svc.AdminAdditionalSettingsUpdate(updateClass, My.Settings.UserID, m_UserS)
            CType(svc, IChannel).Close()
            Me.Cursor = Cursors.Arrow
            If _stat = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
            Else
                txtCaptionText.Text = Strings1.RecordUpdated
            End If
        Catch ex As Exception
            If svc IsNot Nothing Then CType(svc, IChannel).Abort()
            Me.Cursor = Cursors.Arrow
            Dim msg As String = Title + "  Error - unable to update server details   "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub

#End Region


#Region "BC"

    ''' <summary>
    ''' Marks the barcode combo's SelectionChanged as handled so the bubbling event does not reach
    ''' ancestor handlers such as the tab control's.
    ''' </summary>
    Private Sub cmbPickNoteBarCode_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Shows the locally stored barcode type and bar width. Selection works only if the stored
    ''' value equals one of the combo's items.
    ''' </summary>
    Private Sub barcodeBindings()
        Me.cmbPickNoteBarCode.SelectedItem = My.Settings.defBarcode
        Me.txtPickNoteBarCodeBarWidth.Text = My.Settings.defBarWidth
    End Sub

    ''' <summary>
    ''' Key handler that only flags the bar width box as invalid or valid. Nothing is saved here;
    ''' the value is stored only by updateDefaultBarCode.
    ''' </summary>
    Private Sub txtPickNoteBarCodeBarWidth_Save(sender As Object, e As Input.KeyEventArgs)
        Dim _str As String = txtPickNoteBarCodeBarWidth.Text
        Dim _val As Decimal = 0
        If Not verifyDecimal.valid(_str, _val) Then
            txtPickNoteBarCodeBarWidth.Background = Brushes.Yellow
            txtPickNoteBarCodeBarWidth.ToolTip = "Entry must be a value"
            Exit Sub
        End If
        txtPickNoteBarCodeBarWidth.ToolTip = ""
        txtPickNoteBarCodeBarWidth.Background = Brushes.White
    End Sub


    ''' <summary>
    ''' Checks for an account before checking permission. Both must pass before the default barcode
    ''' is sent to the service.
    ''' </summary>
    Private Sub btnUpdateDefaultBarCode_Click(sender As Object, e As RoutedEventArgs)
        If My.Settings.AccountID <= 0 Then
            MessageBox.Show("Company must be defined", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        If Not UserPermissions.CompanySettingsUpdate() Then Exit Sub
        updateDefaultBarCode()
    End Sub

    ''' <summary>
    ''' Sends the barcode type text and the width text to the service. Only after a non-zero result
    ''' are the local defaults updated, so they always reflect the last value the server accepted.
    ''' </summary>
    Private Sub updateDefaultBarCode()
        Me.Cursor = Cursors.Wait
        Dim svc As gartara.ICompany = Nothing
        Try
            Dim _stat As Integer
            svc = ChannelFactoryC.CreateChannel
            _stat = svc.BarcodeDefaultUpdate(My.Settings.AccountID, Me.cmbPickNoteBarCode.Text, txtPickNoteBarCodeBarWidth.Text, My.Settings.UserID, m_UserS)
            CType(svc, IChannel).Close()
            Me.Cursor = Cursors.Arrow
            If _stat = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
            Else
                txtCaptionText.Text = Strings1.RecordUpdated
                My.Settings.defBarcode = cmbPickNoteBarCode.Text
                My.Settings.defBarWidth = CDec(txtPickNoteBarCodeBarWidth.Text)
            End If
        Catch ex As Exception
            If svc IsNot Nothing Then CType(svc, IChannel).Abort()
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
        End Try
    End Sub


#End Region


    ''' <summary>
    ''' Persists the registry values and unhooks the Navigating handler from the same service
    ''' instance it was added to in Page_Loaded.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        saveKeys()
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    ''' <summary>
    ''' Writes the mail test fields and sound flag to the current user's registry key named after
    ''' the page. If the key does not exist yet, it creates each level under Software first. Any
    ''' exception is swallowed, so a registry failure never interrupts unloading.
    ''' </summary>
    Private Sub saveKeys()
        Try
            Dim reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Name, True)
            If Not reg Is Nothing Then
                reg.SetValue("fromEmail", txtfromEmail.Text)
                reg.SetValue("toEmail", txtToEmail.Text)
                reg.SetValue("Attachment", txtAttachmentFilePath.Text)
                ' Stored as the text True or False; loadKeyData reads it back with
                ' Convert.ToBoolean.
                reg.SetValue("navsound", chkNavSound.IsChecked.ToString)
                reg.Close()
            Else
                Dim reg1 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                Dim reg12 As Microsoft.Win32.RegistryKey = reg1.CreateSubKey("Beltevex")
                Dim reg123 As Microsoft.Win32.RegistryKey = reg12.CreateSubKey(Name)
                reg123.SetValue("fromEmail", txtfromEmail.Text)
                reg123.SetValue("toEmail", txtToEmail.Text)
                reg123.SetValue("Attachment", txtAttachmentFilePath.Text)
                reg123.SetValue("navsound", chkNavSound.IsChecked.ToString)
                reg123.Close()
                reg12.Close()
                reg1.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub


End Class
