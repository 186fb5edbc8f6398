Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Documents
Imports System.Windows.Controls.Primitives
Imports System.ServiceModel
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports SqlFnx
Imports pelrirex
Imports gartara
Imports mireto
Imports Microsoft.Win32

''' <summary>
''' Confirms a voucher for m_Code and saves it through the ISales service. It can also email the
''' chosen customer from the company purchases address.
''' </summary>
Public Class SalesVoucherConfirmDialog


    ''' <summary>
    ''' adrFr and adrTo hold -1 until a matching address row is found.
    ''' </summary>
    Dim dtCmpAdr As DataTable = New DataTable
    Dim adrFr As Integer = -1
    Dim adrTo As Integer = -1
    Dim dtToAdr As New DataTable

    Dim m_AccountID As Integer
    Dim m_CustomerName As String = ""
    Dim lf As Integer
    Dim m_Code As String = ""
    Dim m_CodeID As Integer
    Dim m_CodeName As String
    Dim m_Value As Decimal

    Public Sub New(ByVal CodeID As Integer, ByVal Code As String, ByVal CodeName As String, ByVal Value As Decimal)

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        m_Code = Code
        m_CodeID = CodeID
        m_CodeName = CodeName
        m_Value = Value
    End Sub
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' lf is 0 while loading and becomes 1 only if every step below completes without an
        ' exception.
        lf = 0
        Try

            ' Hide progress bar
            ProgressBar1.Visibility = Windows.Visibility.Hidden

            ' populate numerical combo boxes
            populateDaysCombo()

            ' set document preview label
            setOrderReferenceText(Strings1.StatusPreview)

            '---------- Retrieve Registry Parameters 
            Dim prgkey1 As Microsoft.Win32.RegistryKey
            prgkey1 = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If prgkey1 IsNot Nothing Then

                ' Unloaded stores this as the string "True" or "False", which Convert.ToBoolean
                ' reads back. A missing value defaults to 0, which reads as False.
                chkAlwaysEmail.IsChecked = Convert.ToBoolean(prgkey1.GetValue("email", 0))
                ' This runs after populateDaysCombo so the stored text can match an item in the 2
                ' to 365 list. When no value is stored, the default 0 gives "0".
                cmbDays.Text = prgkey1.GetValue("days", 0).ToString

                prgkey1.Close()
            End If

            ' synchronise details
            loadCustomerDetails()

            ' set fields
            txtVoucher.Text = m_Code + "  -  " + m_CodeName + "    " + My.Settings.CurrencySymbol + Convert.ToDecimal(m_Value).ToString("N2")

            ' form loaded
            lf = 1
        Catch ex As Exception
            ' Any failure above stops the rest of the loading and is logged without rethrowing.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub
    Private Sub MouseUpViewCCurrentVouchers(ByVal sender As Object, ByVal e As Windows.Input.MouseButtonEventArgs)

        Dim fobj As New SoeVcrIndexDialog(m_AccountID)

        '---------- Ensure form is central on screen
        fobj.Top = (SystemParameters.PrimaryScreenHeight - fobj.Height) / 2
        ' A 1080-pixel-high screen and a 420-high window give Top = (1080 - 420) / 2 = 330.
        fobj.Left = (SystemParameters.PrimaryScreenWidth - fobj.Width) / 2

        ' OK is collapsed, so the index is opened for viewing, and its result is not acted on.
        fobj.btnOK.Visibility = Windows.Visibility.Collapsed
        fobj.Separator.Visibility = Windows.Visibility.Hidden

        If fobj.ShowDialog = True Then
            ' proceed
        End If
    End Sub
    Private Sub IncremenetProgressBarDelegate()
        ProgressBar1.Value += 1
    End Sub
    Private Sub IncrementProgressBar()
        ' Invoking on the UI thread at Background priority lets queued layout and render work run
        ' first. The bar therefore repaints between steps even though the caller keeps the thread
        ' blocked.
        Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(AddressOf Me.IncremenetProgressBarDelegate))
    End Sub
    Private Sub loadCustomerDetails()
        ' m_AccountID stays 0 until a customer is picked. That case gives a voucher for any
        ' customer.
        If m_AccountID > 0 Then

            ' Rows(0) assumes AccountBalance returns at least one row for the account. This
            ' overwrites the name returned by the picker.
            m_CustomerName = Functions1.AccountBalance(ReportEnums.Source.Customer, m_AccountID.ToString, "").Rows(0)("AccountName").ToString

            ' load to address
            loadToAddress(3, m_AccountID, m_CustomerName)


            ' set active text colour
            txtToAddress.Foreground = Brushes.Black

            ' unhide 
            sep3.Visibility = Windows.Visibility.Visible
            btneMail.Visibility = Windows.Visibility.Visible
            chkAlwaysEmail.Visibility = Windows.Visibility.Visible
            lblCompnaySalesAdr.Visibility = Windows.Visibility.Visible

            ' fill account data
            txtAccountName.Text = m_CustomerName
            txtAllAccounts.Text = ""

        Else

            ' No details loaded when multiple balances are selected
            txtToAddress.Text = ""
            txtToAddress.Foreground = Brushes.Gray

            ' This clears the caption labels, not the value boxes.
            lbLContact.Text = ""
            lbLEmail.Text = ""
            telNo.Text = ""

            txtAccountName.Text = ""
            txtAllAccounts.Text = "Sales Voucher for Any Customer"

            ' hide when multiple accounts are queued
            sep3.Visibility = Windows.Visibility.Collapsed
            btneMail.Visibility = Windows.Visibility.Collapsed
            chkAlwaysEmail.Visibility = Windows.Visibility.Collapsed
            lblCompnaySalesAdr.Visibility = Windows.Visibility.Collapsed
        End If


    End Sub
    Private Sub btnIndexFind_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        searchIndex()
    End Sub
    Private Sub searchIndex()

        '---------- Customer
        Dim AccountTypeID As Integer = 0
        Dim fnx As New AccountIndexDialog(AccountTypeID.ToString, -1)
        fnx.isCustomer = True

        '---------- Ensure form is central on screen
        fnx.Top = (SystemParameters.PrimaryScreenHeight - fnx.Height) / 2
        fnx.Left = (SystemParameters.PrimaryScreenWidth - fnx.Width) / 2

        If fnx.ShowDialog = True Then

            ' record AccountID and Name
            m_AccountID = fnx.retnAccountID
            m_CustomerName = fnx.retnAccountName

            ' addresses of a previously selected customer are reloaded
            dtToAdr.Clear()

            ' proceed to load values
            loadCustomerDetails()

        End If

    End Sub
    Private Sub cmbDays_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Marking the event handled stops SelectionChanged from bubbling to parent elements.
        e.Handled = True
    End Sub
    Private Sub cmbVoucher_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub
    Private Sub populateDaysCombo()

        cmbDays.Items.Clear()

        ' This gives 364 choices. One day is not offered.
        For iCntr As Integer = 2 To 365
            Dim ComboBoxItem3 As New Controls.ComboBoxItem
            ComboBoxItem3.Content = iCntr.ToString
            cmbDays.Items.Add(ComboBoxItem3)
        Next

    End Sub
    Private Sub chkAlwaysEmail_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        e.Handled = True
    End Sub
    Private Sub btneMail_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' check that customer & company email Addresses are populated
        If validateAddresses() = True Then
            ' proceed
        Else
            Exit Sub
        End If

        emailUsingProgressBar()

    End Sub
    ''' <summary>
    ''' With sendDocument False this only validates the two addresses; True also sends. adrFr and
    ''' adrTo must not be -1 here, or Rows(-1) throws, so callers run validateAddresses first.
    ''' </summary>
    Private Function eMailSend(ByVal sendDocument As Boolean) As Boolean

        ' do client to company E mail address validation
        If emailer.ValidateEmail(dtCmpAdr.Rows(adrFr).Item("eMail").ToString, ReportEnums.AddressTypes.Purchases, _
                                  dtToAdr.Rows(adrTo).Item("eMail").ToString, m_CustomerName, ReportEnums.AddressTypes.eMail) = True Then
            ' proceed
        Else
            Return False
        End If

        If sendDocument = True Then
            lblemailStatus.Text = emailer.SetUpMessageAndSendSalesVoucher _
                                        (m_CustomerName, _
                                         dtToAdr.Rows(adrTo).Item("Contact").ToString, _
                                         dtToAdr.Rows(adrTo).Item("eMail").ToString, _
                                         "Sales Voucher", _
                                         dtCmpAdr.Rows(adrFr).Item("Contact").ToString, _
                                         dtCmpAdr.Rows(adrFr).Item("eMail").ToString, _
                                         dtCmpAdr.Rows(adrFr).Item("TelNo").ToString, _
                                         m_Value, _
                                         My.Settings.CurrencySymbol, _
                                         Convert.ToInt32(cmbDays.Text), _
                                         m_Code)
        End If

        Return True
    End Function
    Private Sub emailUsingProgressBar()

        lblemailStatus.Text = Strings1.EmailStarted

        ' show progress bar 
        ProgressBar1.Visibility = Windows.Visibility.Visible
        ProgressBar1.IsIndeterminate = False
        ProgressBar1.Minimum = 0
        ' Maximum 3 matches the three increments: two in the loop below and one after sending.
        ProgressBar1.Maximum = 3
        ProgressBar1.Value = 0

        ' simulated processing
        For i As Integer = 0 To 1
            IncrementProgressBar()
            ' This sleep blocks the UI thread. Two passes of 250 ms add half a second before the
            ' send starts.
            System.Threading.Thread.Sleep(250)
        Next

        ' send E mail
        eMailSend(True)
        IncrementProgressBar()

        ' hide progress bar
        ProgressBar1.Visibility = Windows.Visibility.Hidden

    End Sub
    Private Sub loadCompanyAddress1()
        '---------- Load the E mail address record from the database
        If dtCmpAdr.Rows.Count = 0 Then
            ' The cache is read only while the table is empty. Clearing it forces a reload after
            ' an edit.
            dtCmpAdr = AttributeCache.CompanyAddresses
        End If

        '---------- Set where notices will be issued from; Company Purchases Address 
        adrFr = Addresses.getIndex(dtCmpAdr, ReportEnums.AddressTypes.Purchases)


    End Sub
    ''' <summary>
    ''' dtToAdr is reused while it has rows. Callers clear it to force a fresh read after picking
    ''' another customer or editing its addresses.
    ''' </summary>
    Private Sub loadToAddress(ByVal sourceID As Integer, ByVal AccountID As Integer, ByVal AccountName As String)

        '---------- Load the E mail address record from the database
        If dtToAdr.Rows.Count = 0 Then
            ' reads from database, no caching
            dtToAdr = Addresses.loadAddressNoCacheDB(sourceID, AccountID).Copy
        End If

        '---------- Load the email address into the address box
        Addresses.ReadType(txtToAddress, dtToAdr, "", True, adrTo, ReportEnums.AddressTypes.eMail)

        '---------- Write contact details
        Addresses.readContact(txtToeMail, txtToTelNo, txtToContact, dtToAdr, adrTo)

    End Sub
    Private Sub runNavigateCompanySalesAddressPageMouseUp(ByVal sender As Object, ByVal e As Windows.Input.MouseButtonEventArgs)
        '---------- the AddressEditWindow form requires the address collection by reference. When making changes, cloning is required.

        '---------- navigate object
        Dim fobj As New AddressEditWindow()

        '---------- Ensure form is central on screen
        fobj.Top = (SystemParameters.PrimaryScreenHeight - fobj.Height) / 2
        fobj.Left = (SystemParameters.PrimaryScreenWidth - fobj.Width) / 2

        '---------- Load variables
        fobj.m_AccountID = My.Settings.AccountID
        fobj.m_AccountName = My.Settings.AccountName
        ' The edit window gets a copy, so this dialog's table changes only through the reload
        ' below when isUpdated is True.
        fobj.dtAddresses = dtCmpAdr.Copy ' clone 
        fobj.AdrIndex = adrFr
        fobj.EntityType = 1
        fobj.TypeID = ReportEnums.AddressTypes.Purchases


        '---------- 
        If fobj.ShowDialog = True Then


            '---------- Update collection and reload in combobox
            If fobj.isUpdated = True Then '----  Edit

                ' Emptying the table makes loadCompanyAddress1 fetch the company addresses again.
                dtCmpAdr.Clear()

                '---------- load the from address details
                loadCompanyAddress1()

            End If


        End If
    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' e.Source must be a TextBlock, or the cast throws. These handlers are attached only to
        ' txtAccountName.
        Dim myText As TextBlock = CType(e.Source, TextBlock)
        myText.TextDecorations = Windows.TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim myText As TextBlock = CType(e.Source, TextBlock)
        myText.TextDecorations = Nothing
    End Sub
    Private Sub MouseUp_NavAccountEdit(ByVal sender As Object, ByVal e As Windows.Input.MouseButtonEventArgs)
        '---------- the AddressEditWindow form requires the address collection by reference. When making changes, cloning is required.

        '---------- navigate object
        Dim fobj As New AddressEditWindow()

        '---------- Ensure form is central on screen
        fobj.Top = (SystemParameters.PrimaryScreenHeight - fobj.Height) / 2
        fobj.Left = (SystemParameters.PrimaryScreenWidth - fobj.Width) / 2

        '---------- Load variables
        fobj.m_AccountID = m_AccountID
        fobj.m_AccountName = m_CustomerName
        fobj.dtAddresses = dtToAdr.Copy ' clone 
        fobj.AdrIndex = adrTo
        fobj.EntityType = 3
        fobj.TypeID = 2


        '---------- 
        If fobj.ShowDialog = True Then

            '---------- Update collection and reload in combobox
            If fobj.isUpdated = True Then '----  Edit

                ' Emptying the table makes loadToAddress read the customer addresses from the
                ' database again.
                dtToAdr.Clear()

                '---------- load the from address details
                loadToAddress(3, m_AccountID, m_CustomerName)
                '---------- 
            End If

        End If
    End Sub
    Private Function validateAddresses() As Boolean
        '---------- Load the E mail address record from the database
        loadCompanyAddress1()

        ' ensure the from address is specified
        If adrFr = -1 Then
            MessageBox.Show(Addresses.FromAddressNoFound(ReportEnums.AddressTypes.Purchases), Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        ' ensure the to address is specified
        If adrTo = -1 Then
            MessageBox.Show(Addresses.ToAddressNoFound(m_CustomerName, ReportEnums.AddressTypes.Purchases), Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        ' do company to customer E mail address validation
        If eMailSend(False) = True Then
            Return True
        Else
            Return False
        End If

    End Function
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        '---------- Check that selection is made

        ' Record advice enabled
        If btnPrintAll.IsEnabled And btnPrintAll.IsVisible Then

            Dim MsgBoxResult As MessageBoxResult = MessageBox.Show("Record not saved. Exit Anyway? ", Title, MessageBoxButton.OKCancel)

            If MsgBoxResult = MessageBoxResult.Cancel Then
                Exit Sub
            End If
        End If

        ' Setting DialogResult closes the window. It is only valid when the window was opened with
        ' ShowDialog.
        DialogResult = True

    End Sub
    Private Sub btnPrintAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' With no customer chosen the voucher is saved without address checks, and no email is
        ' sent afterwards.
        If m_AccountID > 0 Then '---------- if an account is specified
            ' do customer to company E mail address validation
            If validateAddresses() = True Then
                ' proceed
            Else
                Exit Sub
            End If
        End If

        '---------- Saves record to the database, 
        Dim m_Amount As Integer

        '---------- Save the record to the database
        Dim dayCount As Integer
        If Not Integer.TryParse(cmbDays.Text, dayCount) Then
            MessageBox.Show("Select the number of days.", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        m_Amount = getVoucherID(m_CodeID, m_AccountID, dayCount)
        If m_Amount <= 0 Then

            lblemailStatus.Text = StringsE.TrnFailedAtServer
            Exit Sub

        End If

        '---------- set document preview label
        setOrderReferenceText(m_Code)

        '---------- let the user know that the record is saved and now on print 
        lblemailStatus.Text = Strings1.RecordSaved

        ' Disabling the button stops a second save of the same voucher. It also stops the
        ' unsaved-record prompt in btnOK_Click.
        btnPrintAll.IsEnabled = False

        ' do the E mail bit if account is specified
        If m_AccountID > 0 Then
            If chkAlwaysEmail.IsChecked = True Then
                emailUsingProgressBar()
            End If
        End If

    End Sub
    Private Function getVoucherID(ByVal CodeID As Integer, ByVal AccountID As Integer, ByVal days As Integer) As Integer
        '---------- Updates the database and returns the CustomerID depending on the parameters
        Dim m_CustomerID As Integer
        Dim srvObj As ISales = Nothing
        Try

            Me.Cursor = Cursors.Wait

            srvObj = ChannelFactoryS.CreateChannel

            m_CustomerID = srvObj.VoucherRecordUpdate(0, CodeID, AccountID, days _
                                                   , "insert", My.Settings.UserID, m_UserS)

            ' The channel is closed when the call succeeds and aborted when it fails.
            CType(srvObj, IClientChannel).Close()

        Catch ex As Exception
            If srvObj IsNot Nothing Then
                CType(srvObj, IClientChannel).Abort()
            End If
            ErrorLog.WriteMsg(StringsE.UnableToSaveRecord(Title), ex, False)
            ' -1 tells btnPrintAll_Click the save failed.
            Return -1
        Finally
            Me.Cursor = Cursors.Arrow
        End Try

        Return m_CustomerID
    End Function
    ''' <summary>
    ''' Clearing first makes repeated calls replace the label instead of appending to it.
    ''' </summary>
    Private Sub setOrderReferenceText(ByVal ReferenceNo As String)
        '---------- Set the Order Reference
        txtVoucherNo.Inlines.Clear()

        ' "Voucher No:"
        Dim newRun2 As New Run("Voucher No:  ")
        newRun2.Foreground = Brushes.Black
        txtVoucherNo.Inlines.Add(newRun2)

        ' Reference No:
        Dim newRun1 As New Run(ReferenceNo)
        newRun1.Foreground = Brushes.DarkBlue
        newRun1.FontWeight = FontWeights.DemiBold

        txtVoucherNo.Inlines.Add(newRun1)
    End Sub
    Private Sub btnPrintDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)


    End Sub
    ''' <summary>
    ''' The settings are saved on every unload so they are there the next time the dialog opens. The
    ''' catch ignores registry errors so closing never fails over them.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try

            ' ---------- record registry settings
            Dim prgkey1 As Microsoft.Win32.RegistryKey
            prgkey1 = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)

            If prgkey1 IsNot Nothing Then

                prgkey1.SetValue("email", chkAlwaysEmail.IsChecked.ToString)
                prgkey1.SetValue("days", cmbDays.Text)

                prgkey1.Close()
            Else

                Dim prgkey As Microsoft.Win32.RegistryKey
                Dim prgkey2 As Microsoft.Win32.RegistryKey

                ' CreateSubKey opens each key if it already exists, so this branch also works when
                ' only part of the path is present.
                prgkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                prgkey2 = prgkey.CreateSubKey("Beltevex")

                ' Create a subkey under the prgkey key.
                Dim subKey As Microsoft.Win32.RegistryKey = prgkey2.CreateSubKey(Me.Name)

                subKey.SetValue("email", chkAlwaysEmail.IsChecked.ToString)
                subKey.SetValue("days", cmbDays.Text)
                subKey.Close()
                prgkey2.Close()
                prgkey.Close()
            End If

        Catch ex As Exception

        End Try

    End Sub
End Class
