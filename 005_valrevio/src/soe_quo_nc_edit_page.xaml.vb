' Drives a page for viewing and acting on one sales quotation in one of three modes, chosen by the
' constructor's report value: prospective (no account yet), current (linked to a customer account)
' or template. On load it fetches the header row into dtHeader and the lines into dtCurrent, binds
' the header row to the page, and then fills the fields in a mode-specific way. The buttons save
' the header, change the quotation's status, print or export the lines, open the confirmation
' dialog, or turn a prospective quotation into an account-linked one. Each server call opens its
' own service channel and closes it afterwards. A handler on the navigation service warns when the
' header row has unsaved edits. Option Compare Text makes the page's own string comparisons with =
' and <> ignore case.
Option Compare Text

Imports System.IO
Imports pelrirex
Imports gartara
Imports System.ServiceModel
Imports mireto
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media


''' <summary>
''' Holds no shared state beyond its fields; every server round trip creates and closes its own
''' channel inside the method that needs it.
''' </summary>
Public Class QuotationNcEditPage
    ''' <summary>
    ''' Quotation lines as returned by the server, with ItemDiscount rescaled by loadItems; it is
    ''' the source for the grid, print, export, discount sums and the quotation copy sent to the
    ''' server.
    ''' </summary>
    Private dtCurrent As DataTable = New DataTable
    ''' <summary>
    ''' loadItems and the three header readers return at once while this is 0. Page_Loaded sets it
    ''' to 1, and deleteQuotation sets it to 0 only around its AcceptChanges call.
    ''' </summary>
    Private lf As Integer
    ''' <summary>
    ''' Header for the quotation; only row 0 is ever read. It is the page's DataContext, so edits
    ''' through the two-way bindings mark that row Modified.
    ''' </summary>
    Private dtHeader As DataTable = New DataTable
    Private m_QuotationID As Integer
    Private m_ConversionRate As Decimal
    ''' <summary>
    ''' Mode selector: euro_pro_new, current or template decides which loaders, labels and buttons
    ''' are used.
    ''' </summary>
    Private m_rpt As ReportEnums.Quotations
    ''' <summary>
    ''' Account addresses loaded by getCustomerAddress; it is handed as a copy to the address editor
    ''' and the confirmation dialog.
    ''' </summary>
    Private dtToAdr As DataTable = New DataTable
    ''' <summary>
    ''' Row position of the purchase_to address in dtToAdr, or -1 when none was found.
    ''' </summary>
    Private adrTo As Integer
    Private m_newCustomerAdded As Boolean = False
    ''' <summary>
    ''' Account shown by MouseUp_NavNewAccountOrders; it stays -1 until a header read, a conversion
    ''' or an add-to-account step supplies a real ID.
    ''' </summary>
    Private m_NewCustomerAccountID As Integer = -1
    Private m_navigationService As System.Windows.Navigation.NavigationService
    ''' <summary>
    ''' Only stores the quotation ID and mode; all data loading waits for Page_Loaded.
    ''' </summary>
    Sub New(ByVal QuoID As Integer, ByVal rpt As ReportEnums.Quotations)
        ' This call is required by the designer.
        InitializeComponent()
        m_QuotationID = QuoID
        m_rpt = rpt
    End Sub


    ''' <summary>
    ''' Does the full setup only when KeepAlive is False. Pages that navigate away set KeepAlive to
    ''' True first, so coming back to the same instance keeps the fields and tables as they were
    ''' instead of reloading them.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)

        If KeepAlive = False Then

            statBarSettings()
            m_newCustomerAdded = False
            ' Turns the loaders and header readers on; they return at once while lf is 0.
            lf = 1
            ' Every optional control is first made visible so that each mode below starts from the
            ' same state and only collapses what it does not use.
            sep1.Visibility = Windows.Visibility.Visible
            btnUpdateLastContacted.Visibility = Windows.Visibility.Visible
            btnQuotePDFCurrent.Visibility = Windows.Visibility.Visible
            grpBox1.Visibility = Windows.Visibility.Visible
            sepConvert.Visibility = Windows.Visibility.Visible
            sepExisting.Visibility = Windows.Visibility.Visible
            btnConvertCustomer.Visibility = Windows.Visibility.Visible
            btnAddToExistingCustomer.Visibility = Windows.Visibility.Visible
            txtQuotationName.BorderThickness = New Thickness(0)
            txtQuotationName.Foreground = Brushes.Black
            txtQuotationNo.Foreground = Brushes.Gray

            ' In each mode the order is header, then items, then header reader. The readers need
            ' dtHeader filled and count lv1.Items, which loadItems has just bound.
            If m_rpt = ReportEnums.Quotations.euro_pro_new Then
                Title = "Sales Quotation Record - Prospective"
                WindowTitle = "Sales Quotation Record - Prospective"
                ' load data 
                loadHeader()
                loadItems()
                readNCHeader()
                lblContact.TextDecorations = Nothing
            ElseIf m_rpt = ReportEnums.Quotations.current Then
                sepConvert.Visibility = Windows.Visibility.Collapsed
                sepExisting.Visibility = Windows.Visibility.Collapsed
                btnConvertCustomer.Visibility = Windows.Visibility.Collapsed
                btnAddToExistingCustomer.Visibility = Windows.Visibility.Collapsed
                ' load data 
                loadHeader()
                loadItems()
                readCurrentHeader()
                ' set button visibility
                setDetailsEditMode(True)
            ElseIf m_rpt = ReportEnums.Quotations.template Then
                Title = "Sales Template Record"
                WindowTitle = "Sales Template Record"
                grpBox1.Visibility = Windows.Visibility.Collapsed
                sep1.Visibility = Windows.Visibility.Collapsed
                btnUpdateLastContacted.Visibility = Windows.Visibility.Collapsed
                btnQuotePDFCurrent.Visibility = Windows.Visibility.Collapsed
                sepConvert.Visibility = Windows.Visibility.Collapsed
                sepExisting.Visibility = Windows.Visibility.Collapsed
                btnConvertCustomer.Visibility = Windows.Visibility.Collapsed
                btnAddToExistingCustomer.Visibility = Windows.Visibility.Collapsed
                btnDeleteQuote.Margin = New Thickness(8, 0, 5, 0)
                ' load data 
                loadHeader()
                loadItems()
                readTemplateHeader()

            End If
        End If
        ' Runs on every load, including kept-alive returns. The service is stored so that
        ' Page_UnLoaded removes the handler from the same instance, which keeps one subscription
        ' per visit.
        m_navigationService = Me.NavigationService
        AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub
    Private Sub statBarSettings()
    End Sub
    ''' <summary>
    ''' Leaves the page. Either path raises Navigating, so unsaved header edits still trigger the
    ''' confirmation prompt and can cancel the move.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Me.NavigationService.CanGoBack = True Then
            Me.NavigationService.GoBack()
        Else
            Dim NavigationService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
            Dim page As New DashboardPage()
            NavigationService.Navigate(page)

        End If
    End Sub
    Private Sub btnHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    ''' <summary>
    ''' Opens the sales section of the manual in a modeless window titled with this page's window
    ''' title.
    ''' </summary>
    Private Sub getHelpFile()
        Dim wnd As New ManualWindow(UserManual.SalesIndex, Me.WindowTitle)
        wnd.WindowStartupLocation = WindowStartupLocation.CenterScreen
        wnd.Show()
    End Sub
    ''' <summary>
    ''' True makes the four detail boxes read-only and False makes them editable. Prospective
    ''' quotations that are not yet converted use False so the user can type contact details into
    ''' the bound header row.
    ''' </summary>
    Private Sub setDetailsEditMode(IsEnable As Boolean)
        txtCurrentAddress.IsReadOnly = Me.IsEnabled
        txtCurrenteMail.IsReadOnly = IsEnable
        txtCurrentTelNo.IsReadOnly = IsEnable
        txtCurrentAddress.IsReadOnly = IsEnable
        txtCurrentContact.IsReadOnly = IsEnable
    End Sub

    ''' <summary>
    ''' A Cancel answer stops the navigation and keeps the page. OK, or no pending edits, lets it
    ''' continue.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs)
        Dim bResp As MessageBoxResult
        bResp = HasUpdatedRow()
        ' vbCancel and MessageBoxResult.Cancel share the value 2, so the comparison matches the
        ' prompt's Cancel button.
        If bResp = vbCancel Then
            e.Cancel = True
        End If
    End Sub

    Private Sub closeEventNav()
        ' close event - apply code to trace navigation service and check for editing states 
        If Me.NavigationService.CanGoBack = True Then
            Me.NavigationService.GoBack()
        Else
            Dim page As New DashboardPage()
            Me.NavigationService.Navigate(page)
        End If
    End Sub
    ''' <summary>
    ''' Asks only when header row 0 is Modified, which happens once a bound text box writes a value.
    ''' Without edits it returns vbOK (1, the same as MessageBoxResult.OK). The save methods and the
    ''' header readers call AcceptChanges, which puts the row back to Unchanged.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult
        If dtHeader.Rows.Count > 0 Then
            If dtHeader.Rows.Count > 0 Then
                Dim i As Integer = 0
                If dtHeader.Rows(i).RowState = DataRowState.Modified Then
                    Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl, Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
                End If
            End If
        End If
        Return vbOK
    End Function
    ''' <summary>
    ''' Marks the routed selection event handled so it does not bubble to parent elements.
    ''' </summary>
    Private Sub lv1_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As Input.MouseEventArgs)
        ' Hovering over a link already sets KeepAlive, so a later navigation back to this page
        ' reuses the loaded instance.
        KeepAlive = True
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = Windows.TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As Input.MouseEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = Nothing
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Opens the balance page for the account in m_NewCustomerAccountID. The DarkRed foreground
    ''' marks the link as visited.
    ''' </summary>
    Private Sub MouseUp_NavNewAccountOrders(sender As Object, e As Input.MouseButtonEventArgs)

        Dim txtNewAccountName As TextBox
        txtNewAccountName = CType(e.Source, TextBox)

        Dim page As New AccountBalancePage(m_NewCustomerAccountID)
        Me.NavigationService.Navigate(page)
        txtNewAccountName.Foreground = Brushes.DarkRed
    End Sub
    Private Sub MouseEnterTextBox_HyperLinkUnderline(ByVal sender As Object, ByVal e As Input.MouseEventArgs)
        Dim textBox1 As TextBox
        textBox1 = CType(e.Source, TextBox)
        textBox1.TextDecorations = Windows.TextDecorations.Underline
    End Sub
    Private Sub MouseLeaveTextBox_HyperLinkUnderline(ByVal sender As Object, ByVal e As Input.MouseEventArgs)
        Dim textBox1 As TextBox
        textBox1 = CType(e.Source, TextBox)
        textBox1.TextDecorations = Nothing

    End Sub
    ''' <summary>
    ''' Fetches the header with both dates of the date-range argument set to now, passing the
    ''' quotation ID and mode. The result is copied, so dtHeader is a standalone table that the
    ''' bindings can modify.
    ''' </summary>
    Private Sub loadHeader()
        Me.Cursor = Cursors.Wait
        Dim gl As New serviceDataContracts.glData
        With gl
            .fromDate = Now
            .tillDate = Now
        End With
        Dim scf As ISales = ChannelFactoryS.CreateChannel
        dtHeader = scf.QuotationHdrs(gl, m_rpt, 0, m_QuotationID, My.Settings.UserID, m_UserS).Copy
        CType(scf, ICommunicationObject).Close()
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Prospective quotations save contact, mail, phone and customer text as well as the name.
    ''' Other modes save only the name.
    ''' </summary>
    Private Sub btnUpdate_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' update quotation record 
        If m_rpt = ReportEnums.Quotations.euro_pro_new Then
            UpdateQuoteHeaderProspective()
        Else
            UpdateQuoteHeader()
        End If

    End Sub
    ''' <summary>
    ''' Sends the name together with the StatusID already in the header row, so the status is kept
    ''' as it is. Any failure, including an empty header, is caught and logged.
    ''' </summary>
    Private Sub UpdateQuoteHeader()
        Try
            Dim StatusID As Integer = dtHeader.Rows(0)("StatusID")
            Me.Cursor = Cursors.Wait
            Dim scf As ISales = ChannelFactoryS.CreateChannel
            scf.QuotationCurrentHdrUpdate(m_QuotationID, txtQuotationName.Text, StatusID, My.Settings.UserID, m_UserS)
            CType(scf, ICommunicationObject).Close()
            Me.Cursor = Cursors.Arrow
            lblStatus.Text = Strings1.RecordUpdated
            txtQuotationName.BorderBrush = Brushes.Transparent
            txtQuotationName.BorderThickness = New Thickness(0)
            ' Clears the Modified state so leaving the page no longer prompts.
            dtHeader.AcceptChanges()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' The server returns the number of records it changed. A value of 0 is reported as a failed
    ''' transaction.
    ''' </summary>
    Private Sub UpdateQuoteHeaderProspective()
        Try
            Me.Cursor = Cursors.Wait
            Dim scf As ISales = ChannelFactoryS.CreateChannel
            Dim recCount As Integer = scf.QuotationProspectiveHdrUpdate(m_QuotationID, txtQuotationName.Text, txtCurrentContact.Text, txtCurrenteMail.Text, txtCurrentTelNo.Text, txtCustomer.Text, My.Settings.UserID, m_UserS)
            CType(scf, ICommunicationObject).Close()
            Me.Cursor = Cursors.Arrow
            ' On a zero count the method exits before AcceptChanges, so the row stays Modified and
            ' navigation will still prompt.
            If recCount = 0 Then lblStatus.Text = StringsE.TrnFailedAtServer : Exit Sub
            lblStatus.Text = Strings1.RecordUpdated
            txtQuotationName.BorderBrush = Brushes.Transparent
            txtQuotationName.BorderThickness = New Thickness(0)
            dtHeader.AcceptChanges()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Highlights only editable boxes as a hint that they accept input. Read-only boxes keep their
    ''' flat look.
    ''' </summary>
    Private Sub MouseEnter_UpdateMode(sender As Object, e As Input.MouseEventArgs)
        Dim txtSender As TextBox
        txtSender = CType(e.Source, TextBox)
        If txtSender.IsReadOnly = True Then Exit Sub
        txtSender.BorderBrush = Brushes.LightBlue
        txtSender.BorderThickness = New Thickness(1)
    End Sub
    Private Sub MouseLeave_UpdateModeLeave(sender As Object, e As Input.MouseEventArgs)
        Dim txtSender As TextBox
        txtSender = CType(e.Source, TextBox)
        txtSender.BorderBrush = Brushes.Transparent
        txtSender.BorderThickness = New Thickness(0)
    End Sub

    ''' <summary>
    ''' Uses the clicked text block's text as the item number for the details page. KeepAlive is set
    ''' first so returning restores this page.
    ''' </summary>
    Private Sub MouseUp_HyperLinkItemNumber(sender As Object, e As Input.MouseButtonEventArgs)
        Dim txtItemNo As TextBlock
        txtItemNo = CType(e.Source, TextBlock)

        KeepAlive = True
        Dim NavigationService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim page As New ItemDetailsPage(txtItemNo.Text)
        NavigationService.Navigate(page)
        txtItemNo.Foreground = Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' Edits the account's purchase_to address in a dialog. It needs a nonzero AccountID setting
    ''' and a whole number in txtAccountID, so an unconverted prospective quotation (showing "n.a.")
    ''' does nothing.
    ''' </summary>
    Private Sub lnkCustomerPurchaseAddress_Click(sender As Object, e As Input.MouseButtonEventArgs)
        ' conflicts with the values on master screen!- cannot read the master screen when process is started from other screen
        If My.Settings.AccountID = 0 Then Exit Sub

        If isWholeNumber.valid(txtAccountID.Text) = False Then
            Exit Sub
        End If

        Dim AccountID As Integer = Convert.ToInt32(txtAccountID.Text)

        Dim wd As New AddressEditWindow
        ' Centres the window on the primary screen. For example, a 1080-pixel-high screen and a
        ' 400-pixel-high window give a top of 340.
        wd.Top = (SystemParameters.PrimaryScreenHeight - wd.Height) / 2
        wd.Left = (SystemParameters.PrimaryScreenWidth - wd.Width) / 2
        wd.m_AccountID = AccountID
        wd.m_AccountName = txtCustomer.Text
        wd.dtAddresses = Me.dtToAdr.Copy
        wd.AdrIndex = Addresses.getIndex(dtToAdr, ReportEnums.AddressTypes.purchase_to)
        wd.EntityType = ReportEnums.AddressEntities.Acc
        wd.TypeID = ReportEnums.AddressTypes.purchase_to
        ' Reloads only when the dialog closed with True and reports a change. The clear followed
        ' by getCustomerAddress refreshes both dtToAdr and the fields shown.
        If wd.ShowDialog = True Then
            If wd.isUpdated = True Then
                'reload customer address 
                dtToAdr.Clear()
                getCustomerAddress(AccountID)
            End If
        End If
    End Sub
    Private Sub btnPrintDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        stdprint()
    End Sub
    ''' <summary>
    ''' Prints a copy of the lines with the quotation number and name, the customer and the current
    ''' status text as heading lines.
    ''' </summary>
    Private Sub stdprint()
        Dim pg As New PrintGrids
        pg.SourceTable = dtCurrent.Copy
        pg.PrintDatatable(Title, "No: " & txtQuotationNo.Text & "  " & txtQuotationName.Text, "Customer: " & txtCustomer.Text, lblStatus.Text, False, True)
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        stdexcel()
    End Sub
    ''' <summary>
    ''' Hands the live lines table to ExcelPrintData with an empty second argument.
    ''' </summary>
    Private Sub stdexcel()
        Dim xls As New ExcelPrintData
        xls.CopyToExcel(dtCurrent, "")

    End Sub
    ''' <summary>
    ''' Passing True keeps the text on the clipboard after the application exits.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim str As String = Strings2.TableToString(dtCurrent, True)
        Clipboard.SetDataObject(str, True)
    End Sub
    ''' <summary>
    ''' Opens the account page for header row 0's AccountID with the "SL" argument, keeping this
    ''' page alive for the return.
    ''' </summary>
    Private Sub btnModifyAddresses_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If dtHeader.Rows.Count = 0 Then Exit Sub
        Dim i As Integer = 0
        KeepAlive = True
        Dim page As New AccountPage("SL", dtHeader.Rows(i)("AccountID"))
        Me.NavigationService.Navigate(page)
    End Sub
    ''' <summary>
    ''' Each call reloads the lines from the server, so the percentage scaling below is applied once
    ''' per fresh table and never twice.
    ''' </summary>
    Private Sub loadItems()
        ' should be invoke fresh when edit of lines is allowed on quotes
        Dim scf As ISales = Nothing
        Try
            If lf = 0 Then Exit Sub
            Me.Cursor = Cursors.Wait
            scf = ChannelFactoryS.CreateChannel
            dtCurrent = scf.QuotationItemsLoad(m_QuotationID, My.Settings.UserID, m_UserS)
            ' hide uomID , uomMultiple
            dtCurrent.Columns("uomID").ColumnMapping = MappingType.Hidden
            dtCurrent.Columns("uomMultiple").ColumnMapping = MappingType.Hidden
            ' The server's ItemDiscount is multiplied by 100 before binding, so 0.1 is shown as
            ' 10. getDiscount divides by 100 again on the assumption that the values are in this
            ' form.
            For i As Integer = 0 To dtCurrent.Rows.Count - 1
                dtCurrent.Rows(i)("ItemDiscount") = dtCurrent.Rows(i)("ItemDiscount") * 100
            Next

            CType(scf, ICommunicationObject).Close()
            lv1.ItemsSource = dtCurrent.DefaultView
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            ' Abort, not Close, is used for a channel that failed. The grid keeps whatever it
            ' showed before.
            If scf IsNot Nothing Then CType(scf, ICommunicationObject).Abort()
            Me.Cursor = Cursors.Arrow
            Dim strerr As String = Me.Title & " , Error  - unable to load quotation details. "
            ErrorLog.WriteMsg(strerr, ex, False)
        End Try
    End Sub
    Private Sub dg1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Adds up the money value of every line's discount. For example, UnitPrice 20, Quantity 5 and
    ''' ItemDiscount 10 give 100 × 10 / 100 = 10. An empty table gives 0.
    ''' </summary>
    Private Function getDiscount() As Decimal
        Dim decDisc As Decimal
        Dim decTotDisc As Decimal
        For i As Integer = 0 To dtCurrent.Rows.Count - 1
            Dim decVal As Decimal 'Unit Price * Quantity gives Net Val
            decVal = dtCurrent.Rows(i)("UnitPrice") * dtCurrent.Rows(i)("Quantity")
            decDisc = dtCurrent.Rows(i)("ItemDiscount") * decVal / 100
            decTotDisc += decDisc
        Next
        Return decTotDisc
    End Function
    ''' <summary>
    ''' Fills the page for a prospective quotation from header row 0, which must exist. The bindings
    ''' make contact, customer, mail and phone edit the row directly.
    ''' </summary>
    Private Sub readNCHeader()

        If lf = 0 Then Exit Sub

        Dim i As Integer = 0

        If dtHeader.Rows.Count = 0 Then Exit Sub
        Me.DataContext = dtHeader.DefaultView
        bindingContactNC()
        bindingCustomerNC()
        bindingEMailNC()
        bindingTelNoNC()

        ' Items comes from the grid bound by loadItems. The value is shown after the row's
        ' currency symbol with two decimals, so 1234.5 becomes 1,234.50 in an English culture.
        lblStatus.Text = "Items: " & lv1.Items.Count.ToString & "    Created: " & System.DateTime.Parse(dtHeader.Rows(i)("DateRaised")).ToString & "   Value: " & dtHeader.Rows(i)("CurrencySymbol") + Convert.ToDecimal(dtHeader.Rows(i)("Value")).ToString("N2")

        txtQuotationNo.Text = dtHeader.Rows(i)("QuoNo").ToString

        txtQuotationNo.ToolTip = "Quote"
        txtCustomer.ToolTip = "Customer Name"
        txtQuotationName.ToolTip = "Quotation Name"
        txtQuotationNo.ToolTip = "Quotation No"
        txtCurrentAddress.ToolTip = "Customer Quotation Address"
        txtCurrentLastUpdated.Text = System.DateTime.Parse(dtHeader.Rows(i)("Contacted")).ToString
        'logic to assign the proper address followed by writing it to screen.
        Dim sb As New StringBuilder
        If dtHeader.Rows(i)("AddLine1").ToString <> "" Then sb.AppendLine(dtHeader.Rows(i)("AddLine1").ToString)
        If dtHeader.Rows(i)("AddLine2").ToString <> "" Then sb.AppendLine(dtHeader.Rows(i)("AddLine2").ToString)
        Dim Line33 As String = dtHeader.Rows(i)("AddPostCode").ToString
        If dtHeader.Rows(i)("AddLine3").ToString <> "" Then Line33 = dtHeader.Rows(i)("AddLine3").ToString + "  " + dtHeader.Rows(i)("AddPostCode").ToString
        sb.AppendLine(Line33)
        If dtHeader.Rows(i)("AddCountry").ToString <> "" Then sb.AppendLine(dtHeader.Rows(i)("AddCountry").ToString)
        txtCurrentAddress.Text = sb.ToString

        ' A converted quotation already belongs to an account. Its ID is recorded, the convert,
        ' add and PDF actions are disabled and the details become read-only. Otherwise the fields
        ' stay editable and the account shows "n.a.".
        If dtHeader.Rows(i)("Converted") Then


            m_NewCustomerAccountID = dtHeader.Rows(i)("AccountID")
            btnQuotePDFCurrent.IsEnabled = False
            btnAddToExistingCustomer.IsEnabled = False
            btnConvertCustomer.IsEnabled = False
            txtQuotationName.BorderThickness = New Thickness(0)
            lblStatus.Text &= "   (Converted)"
            setDetailsEditMode(True)
            txtCustomer.IsReadOnly = True
            txtAccountID.Text = dtHeader.Rows(i)("AccountID")
        Else
            setDetailsEditMode(False)
            txtCustomer.IsReadOnly = False
            txtAccountID.Text = "n.a."
        End If
    End Sub
    ''' <summary>
    ''' Fills the page for a quotation linked to an account. Only Customer is bound. Contact, mail,
    ''' phone and address come from the account's purchase_to address.
    ''' </summary>
    Private Sub readCurrentHeader()
        If lf = 0 Then Exit Sub
        Dim i As Integer = 0
        If dtHeader.Rows.Count = 0 Then Exit Sub
        Me.DataContext = dtHeader.DefaultView
        bindingCustomerNC()

        lblStatus.Text = "Items: " & lv1.Items.Count.ToString & "    Created: " & System.DateTime.Parse(dtHeader.Rows(i)("DateRaised")).ToString & "   Value: " & dtHeader.Rows(i)("CurrencySymbol") + Convert.ToDecimal(dtHeader.Rows(i)("Value")).ToString("N2")

        txtQuotationNo.Text = dtHeader.Rows(i)("QuoNo").ToString

        txtCustomer.ToolTip = "Customer Name"
        txtQuotationName.ToolTip = "Quotation Name"
        txtQuotationNo.ToolTip = "Quotation No"

        txtCustomer.IsReadOnly = True
        txtCurrentLastUpdated.Text = System.DateTime.Parse(dtHeader.Rows(i)("Contacted")).ToString
        getCustomerAddress(dtHeader.Rows(i)("AccountID"))
        txtAccountID.Text = dtHeader.Rows(i)("AccountID").ToString
        m_newCustomerAdded = True
        m_NewCustomerAccountID = dtHeader.Rows(i)("AccountID")
        ' A status of None means the quotation became a template, which is appended to the status
        ' text.
        If dtHeader.Rows(i)("StatusID") = ReportEnums.statuses.None Then
            txtQuotationName.BorderThickness = New Thickness(0)
            lblStatus.Text &= "   (Converted to Template)"
        End If
        ' Writing values into the bound fields during setup must not count as user edits, so the
        ' row is reset to Unchanged here.
        dtHeader.AcceptChanges()
        txtCurrentAddress.ToolTip = "Customer Purchasing Address"
    End Sub
    ''' <summary>
    ''' Always reads the addresses from the database, not a cache. If the account has no purchase_to
    ''' address it shows a message and returns, leaving the address fields unchanged.
    ''' </summary>
    Private Sub getCustomerAddress(ByVal AccountID As Integer)
        Dim str As String
        dtToAdr = Addresses.loadAddressNoCacheDB(ReportEnums.AddressEntities.Acc, AccountID)
        adrTo = Addresses.getIndex(dtToAdr, ReportEnums.AddressTypes.purchase_to)
        If adrTo = -1 Then
            MessageBox.Show(Addresses.ToAddressNoFound(txtCustomer.Text, ReportEnums.AddressTypes.purchase_to), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        txtCurrentAddress.Background = Brushes.White
        txtCurrentAddress.ToolTip = "address found"
        If EMail.valid(dtToAdr.Rows(adrTo)("eMail")) = True Then
            Dim sMailTo As New Uri("mailto:" & dtToAdr.Rows(adrTo)("eMail"))

            txtCurrenteMail.Text = dtToAdr.Rows(adrTo)("eMail")
        Else
            txtCurrenteMail.Text = dtToAdr.Rows(adrTo)("eMail")
        End If

        txtCurrentTelNo.Text = dtToAdr.Rows(adrTo)("telNo")
        txtCurrentContact.Text = dtToAdr.Rows(adrTo)("Contact")
        Dim sb As New StringBuilder
        ' Same layout as readNCHeader: Street and Line2 only when non-empty, then Line3 with the
        ' postcode or the postcode alone, then Country. TrimEnd drops the final line break.
        If dtToAdr.Rows(adrTo)("Street") <> "" Then sb.AppendLine(dtToAdr.Rows(adrTo)("Street").ToString)
        If dtToAdr.Rows(adrTo)("Line2") <> "" Then sb.AppendLine(dtToAdr.Rows(adrTo)("Line2").ToString)
        str = dtToAdr.Rows(adrTo)("PostCode")
        If dtToAdr.Rows(adrTo)("Line3") <> "" Then str = dtToAdr.Rows(adrTo)("Line3") + "  " + dtToAdr.Rows(adrTo)("PostCode")
        sb.AppendLine(str)
        If dtToAdr.Rows(adrTo)("Country").ToString <> "" Then sb.AppendLine(dtToAdr.Rows(adrTo)("Country").ToString)
        txtCurrentAddress.Text = sb.ToString.TrimEnd
    End Sub

    ''' <summary>
    ''' Records the contact by setting the server status to Updated. The page then shows the local
    ''' time instead of reading the time back.
    ''' </summary>
    Private Sub btnUpdateLastContacted_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        '..log update to databse
        Try
            If dtHeader.Rows.Count = 0 Then Exit Sub
            Me.Cursor = Cursors.Wait
            Dim scf As ISales = ChannelFactoryS.CreateChannel
            scf.QuotationStatusUpdate(m_QuotationID, ReportEnums.statuses.Updated, My.Settings.UserID, m_UserS)
            CType(scf, ICommunicationObject).Close()
            txtCurrentLastUpdated.Text = Now.ToString
            lblStatus.Text = "Quotation Updated"
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Dim strerr As String = Me.Title & " , Error  - unable to update last contacted "
            ErrorLog.WriteMsg(strerr, ex, False)
        End Try

    End Sub
    ''' <summary>
    ''' Asks for confirmation, then sets the status to DeletedfromQuote on the server. The page
    ''' stays open with the actions disabled so the deleted quotation cannot be changed further.
    ''' </summary>
    Private Sub btnDeleteQuote_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        If dtHeader.Rows.Count = 0 Then Exit Sub
        Dim lSum8 As String = MsgBox("Delete this Record", MsgBoxStyle.OkCancel, Me.Title)
        If lSum8 = vbOK Then
            Try
                Me.Cursor = Cursors.Wait
                Dim scf As ISales = ChannelFactoryS.CreateChannel
                scf.QuotationStatusUpdate(m_QuotationID, ReportEnums.statuses.DeletedfromQuote, My.Settings.UserID, m_UserS)
                CType(scf, ICommunicationObject).Close()
                lblStatus.Text = Strings1.RecordDeleted
                Me.Cursor = Cursors.Arrow
                disableToolBar()
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToDelete(Title), ex, False)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Disables the status, PDF and account actions after a quotation is deleted or moved to an
    ''' account. Save, print and export stay available.
    ''' </summary>
    Private Sub disableToolBar()

        btnUpdateLastContacted.IsEnabled = False
        btnDeleteQuote.IsEnabled = False
        btnQuotePDFCurrent.IsEnabled = False
        btnConvertCustomer.IsEnabled = False
        btnAddToExistingCustomer.IsEnabled = False
    End Sub
    ''' <summary>
    ''' Follows an account link only when its text is a whole number, keeping this page alive.
    ''' Marking the event handled stops it reaching parent handlers.
    ''' </summary>
    Private Sub MouseUp_NavAccountEdit(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs)
        Dim datatxt As TextBlock = CType(e.Source, TextBlock)
        If isWholeNumber.valid(datatxt.Text) = False Then Exit Sub

        Dim AccountID As Integer
        AccountID = Convert.ToInt32(datatxt.Text)
        KeepAlive = True
        Dim NavigationService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim page As New AccountBalancePage(AccountID)
        NavigationService.Navigate(page)
        datatxt.Foreground = Brushes.DarkRed
        e.Handled = True

    End Sub
    ''' <summary>
    ''' Two-way binding with PropertyChanged writes each keystroke into the current row of the
    ''' DataContext view, which is header row 0. That is what makes HasUpdatedRow see Modified.
    ''' </summary>
    Private Sub bindingContactNC()
        Dim itemBinding As New Binding
        With itemBinding
            .Mode = BindingMode.TwoWay
            .NotifyOnSourceUpdated = True
            .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
            .Path = New PropertyPath("Contact")
        End With
        txtCurrentContact.SetBinding(TextBox.TextProperty, itemBinding)

    End Sub
    ''' <summary>
    ''' Same binding pattern as bindingContactNC, for the eMail column.
    ''' </summary>
    Private Sub bindingEMailNC()
        Dim itemBinding As New Binding
        With itemBinding
            .Mode = BindingMode.TwoWay
            .NotifyOnSourceUpdated = True
            .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
            .Path = New PropertyPath("eMail")
        End With
        txtCurrenteMail.SetBinding(TextBox.TextProperty, itemBinding)

    End Sub
    ''' <summary>
    ''' Same binding pattern as bindingContactNC, for the telNo column.
    ''' </summary>
    Private Sub bindingTelNoNC()
        Dim itemBinding As New Binding
        With itemBinding
            .Mode = BindingMode.TwoWay
            .NotifyOnSourceUpdated = True
            .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
            .Path = New PropertyPath("telNo")
        End With
        txtCurrentTelNo.SetBinding(TextBox.TextProperty, itemBinding)

    End Sub

    ''' <summary>
    ''' Same binding pattern as bindingContactNC, for the Customer column. It is used in both
    ''' prospective and current modes.
    ''' </summary>
    Private Sub bindingCustomerNC()
        Dim itemBinding As New Binding
        With itemBinding
            .Mode = BindingMode.TwoWay
            .NotifyOnSourceUpdated = True
            .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
            .Path = New PropertyPath("Customer")
        End With
        txtCustomer.SetBinding(TextBox.TextProperty, itemBinding)
    End Sub
    ''' <summary>
    ''' Template mode has no customer, so txtCustomer is used to show the creation date and value.
    ''' The value uses the application's currency symbol rather than the row's. The margins are
    ''' shifted and the number is cleared.
    ''' </summary>
    Private Sub readTemplateHeader()

        If lf = 0 Then Exit Sub

        Dim i As Integer = 0

        If dtHeader.Rows.Count = 0 Then Exit Sub
        Me.DataContext = dtHeader.DefaultView
        lblStatus.Text = Strings1.RecordsFound(lv1.Items.Count())
        txtCustomer.Text = "Created: " & System.DateTime.Parse(dtHeader.Rows(i)("DateRaised")).ToString & "   Value: " & My.Settings.CurrencySymbol + Convert.ToDecimal(dtHeader.Rows(i)("Value")).ToString("N2")

        txtQuotationNo.Margin = New Thickness(0)

        txtQuotationName.Margin = New Thickness(-50, 0, 0, -3)
        txtCustomer.Margin = New Thickness(-50, 0, 0, -3)
        txtQuotationNo.Text = ""
        dtHeader.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Moves a prospective quotation to an account chosen in a dialog. The account's currency must
    ''' equal the header's CurrencyID, otherwise it stops with a message. Cancelling the dialog does
    ''' nothing.
    ''' </summary>
    Private Sub btnAddToExistingCustomer_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If dtHeader.Rows.Count = 0 Then Exit Sub
        Dim bResp As Boolean?
        Dim newAccountID As Integer
        Dim newAccountCurrencyID As Integer
        Dim i As Integer = 0
        Dim dlg As New AccountIndexDialog(0, -1)
        dlg.isCustomer = True
        dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
        dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2
        bResp = dlg.ShowDialog
        If bResp = True Then
            newAccountID = dlg.retnAccountID
            newAccountCurrencyID = dlg.retnCurrencyID
        Else
            Exit Sub
        End If
        If newAccountCurrencyID <> dtHeader.Rows(i)("CurrencyID") Then
            MessageBox.Show("Account currency mismatch - select an account with the same currency", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        ' Failure leaves the page as it was. On success the account ID is shown and recorded, and
        ' the actions are disabled.
        If saveAsExistingCustomerQuotation(newAccountID, i) = False Then lblStatus.Text = "Quotation Save - " + StringsE.TrnFailedAtServer : Exit Sub
        lblStatus.Text = "Quotation added to Customer: " & newAccountID.ToString
        'clean up
        txtCustomer.Text = txtCustomer.Text
        txtAccountID.Text = newAccountID.ToString
        disableToolBar()

        m_NewCustomerAccountID = newAccountID
        m_newCustomerAdded = True
    End Sub

    ''' <summary>
    ''' Turns the prospect into a new customer in three dependent steps: create the account, add its
    ''' purchase_to address, then save the quotation against it. Each step needs the ID from the
    ''' first. A failure stops the remaining steps and shows which one failed, but any earlier step
    ''' stays done.
    ''' </summary>
    Private Sub btnConvertCustomer_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If dtHeader.Rows.Count = 0 Then Exit Sub
        Dim index As Integer = 0 ' index of latest transaction..header...
        ' A False result means the name is already in use, and the user is told to use the
        ' add-to-existing path instead.
        If verifyAccNameNewDB(dtHeader.Rows(index)("Customer")) = False Then
            MessageBox.Show("An Account with this customer name exists. Transfer quote to an existing account", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        '..insert into customer table, retrieve auto_increment id from inserted account.
        Dim newAccountID As Integer


        Me.Cursor = Cursors.Wait
        newAccountID = UpdateFunctions.newCustomerRecordRecordInsert(dtHeader.Rows(index)("Customer") _
                                                                   , dtHeader.Rows(index)("TypeID") _
                                                                    , dtHeader.Rows(index)("CurrencyID") _
                                                                    , 1 _
                                                                    , dtHeader.Rows(index)("RegionID") _
                                                                    , dtHeader.Rows(index)("ShipMethodID") _
                                                                    , dtHeader.Rows(index)("TaxLocationID") _
                                                                    , 0 _
                                                                    , "" _
                                                                    , 0 _
                                                                    , 0 _
                                                                    , 0 _
                                                                    , "" _
                                                                    , dtHeader.Rows(index)("eMail") _
                                                                    , "")


        Me.Cursor = Cursors.Arrow
        ' An account ID of 0 from the insert is treated as failure.
        If newAccountID = 0 Then lblStatus.Text = "Customer Save - " + StringsE.TrnFailedAtServer : Exit Sub
        ''save new inserted Customer address from table quotation_hdr
        If insertNewAddress(newAccountID, index) = 0 Then lblStatus.Text = "Customer Address Save - " + StringsE.TrnFailedAtServer : Exit Sub
        If saveAsExistingCustomerQuotation(newAccountID, index) = False Then lblStatus.Text = "Quotation Save - " + StringsE.TrnFailedAtServer : Exit Sub
        lblStatus.Text = "New Customer added with Account No: " & newAccountID.ToString

        'clean up
        txtAccountID.Text = newAccountID.ToString
        disableToolBar()
        m_NewCustomerAccountID = newAccountID
        m_newCustomerAdded = True
    End Sub
    ''' <summary>
    ''' Returns True only when the server finds no customer with this name, meaning the name is
    ''' free.
    ''' </summary>
    Private Function verifyAccNameNewDB(ByVal str As String) As Boolean

        Dim dt As New DataTable
        Dim rhf As ISales = ChannelFactoryS.CreateChannel
        dt = rhf.CustomerNameVerify(str, My.Settings.UserID, m_UserS).Copy
        CType(rhf, ICommunicationObject).Close()


        If dt.Rows.Count > 0 Then
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' Copies the header's address, phone, mail and contact into a new purchase_to address for the
    ''' account. Returns the new address ID, or 0 after logging a failure, which the caller treats
    ''' as failure.
    ''' </summary>
    Private Function insertNewAddress(ByVal AccountID As Integer, index As Integer) As Integer
        Dim scf As ICompany = Nothing

        Try
            Me.Cursor = Cursors.Wait
            Dim intAddId As Integer
            scf = ChannelFactoryC.CreateChannel
            intAddId = scf.address_insert(ReportEnums.AddressEntities.Acc _
                                             , AccountID _
                                             , dtHeader.Rows(index)("AddLine1") _
                                             , dtHeader.Rows(index)("AddLine2") _
                                             , dtHeader.Rows(index)("AddLine3") _
                                             , dtHeader.Rows(index)("AddPostCode") _
                                             , dtHeader.Rows(index)("AddCountry") _
                                             , dtHeader.Rows(index)("telNo") _
                                             , dtHeader.Rows(index)("eMail") _
                                             , "" _
                                             , dtHeader.Rows(index)("Contact") _
                                             , True _
                                             , Addresses.Type(ReportEnums.AddressTypes.purchase_to) _
                                             , ReportEnums.AddressTypes.purchase_to _
                                             , False _
                                             , My.Settings.userID _
                                             , m_UserS)
            CType(scf, ICommunicationObject).Close()
            Me.Cursor = Cursors.Arrow
            Return intAddId
        Catch ex As Exception
            If scf IsNot Nothing Then CType(scf, ICommunicationObject).Abort()
            Me.Cursor = Cursors.Arrow
            Dim strerr As String = Me.Title + " , Error  - unable to save address "
            ErrorLog.WriteMsg(strerr, ex, False)
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Returns False without calling the server when AccountID is 0. Otherwise it sends the lines
    ''' as currently held, with ItemDiscount in the scaled form from loadItems, plus the header's
    ''' shipping, number and currency, the active status and this quotation's ID as the source.
    ''' </summary>
    Private Function saveAsExistingCustomerQuotation(AccountID As Integer, index As Integer) As Boolean
        If AccountID = 0 Then Return False
        Dim scf As ISales = Nothing

        Try

            scf = ChannelFactoryS.CreateChannel
            scf.QuotationCurrentInsert(dtCurrent _
                                    , AccountID _
                                   , dtHeader.Rows(index)("ShipMethodID") _
                                   , dtHeader.Rows(index)("QuoNo") _
                                   , "New Customer Quote" _
                                   , ReportEnums.statuses.active _
                                   , dtHeader.Rows(index)("CurrencyID") _
                                   , m_QuotationID _
                                   , My.Settings.UserID _
                                   , m_UserS)
            CType(scf, ICommunicationObject).Close()
        Catch ex As Exception
            If scf IsNot Nothing Then CType(scf, ICommunicationObject).Abort()
            Dim strerr As String = Me.Title & " , Error  - unable to save Quotation details. "
            ErrorLog.WriteMsg(strerr, ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sets the DeletedfromQuote status like btnDeleteQuote, then clears the header's pending edits
    ''' with lf at 0 only while AcceptChanges runs. A failed server call skips this and returns
    ''' False.
    ''' </summary>
    Private Function deleteQuotation() As Boolean

        Try

            Dim scf As ISales = ChannelFactoryS.CreateChannel
            scf.QuotationStatusUpdate(m_QuotationID, ReportEnums.statuses.DeletedfromQuote, My.Settings.UserID, m_UserS)
            CType(scf, ICommunicationObject).Close()
            lf = 0
            dtHeader.AcceptChanges()
            lf = 1
        Catch ex As Exception
            Dim strerr As String = Me.Title & " , Error  - unable to delete this Quotation"
            ErrorLog.WriteMsg(strerr, ex, False)
            Return False
        End Try
        Return True
    End Function

    Private Sub hypCurrentEmail_Click(sender As Object, e As System.Windows.RoutedEventArgs)

    End Sub
    ''' <summary>
    ''' Prospective quotations pass the header's own address and details plus a computed discount
    ''' percentage to the dialog. Other modes pass the account's addresses and AccountID. Both pass
    ''' a copy of the lines.
    ''' </summary>
    Private Sub btnQuotePDFCurrent_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        If dtHeader.Rows.Count = 0 Then Exit Sub
        Dim i As Integer = 0

        If m_rpt = ReportEnums.Quotations.euro_pro_new Then

            ' Value is taken as after discount, so adding the discount back gives the gross value.
            ' For example, Value 90 and discount 10 give 100, and the percentage is 100 × 10 / 100
            ' = 10.00. A gross value of 0 is replaced by 1 to avoid dividing by zero.
            Dim decvalue As Decimal = dtHeader.Rows(i)("Value") + getDiscount()
            If decvalue = 0 Then decvalue = 1
            Dim bShowPrice As Boolean
            Dim strTel As String
            Dim strMail As String
            Dim strCompany As String
            Dim decDiscount As Decimal 'percent
            ' Assigning 1 to a Boolean gives True.
            bShowPrice = 1
            strTel = dtHeader.Rows(i)("Contact")
            strMail = dtHeader.Rows(i)("telNo")
            strCompany = dtHeader.Rows(i)("eMail")
            Dim line1 As String = dtHeader.Rows(i)("AddLine1")
            Dim Line2 As String = dtHeader.Rows(i)("AddLine2")
            Dim Line3 As String = dtHeader.Rows(i)("AddLine3")
            Dim PostCode As String = dtHeader.Rows(i)("AddPostCode")
            Dim Country As String = dtHeader.Rows(i)("AddCountry")

            decDiscount = ((100 * getDiscount()) / decvalue)
            Dim f As New QuotationConfirmDialog(bShowPrice, _
                                         strTel, _
                                         strMail, _
                                         strCompany, _
                                         line1, Line2, Line3, PostCode, Country, _
                                         decDiscount.ToString("N2"), _
                                         dtHeader.Rows(i)("RegionID"), _
                                         dtHeader.Rows(i)("TypeID"), _
                                         dtHeader.Rows(i)("TaxLocationID"))

            f.Top = (SystemParameters.PrimaryScreenHeight - f.Height) / 2
            f.Left = (SystemParameters.PrimaryScreenWidth - f.Width) / 2

            f.CustomerName = dtHeader.Rows(i)("Customer")
            Dim netValue As Decimal = netValueCurrent()
            f.CurrencyID = dtHeader.Rows(i)("CurrencyID")
            f.currencySymbol = dtHeader.Rows(i)("CurrencySymbol")
            f.conversionRate = dtHeader.Rows(i)("ConversionRate")

            f.ShipMethodID = dtHeader.Rows(i)("ShipMethodID")
            f.QuotationNo = dtHeader.Rows(i)("QuoNo")
            f.taxLocCodeID = dtHeader.Rows(i)("TaxLocationID")
            f.m_dtLines = dtCurrent.Copy
            f.ShowDialog()

            If f.DialogResult = True Then
            End If
        Else

            Dim pq As New QuotationConfirmDialog
            pq.Top = (SystemParameters.PrimaryScreenHeight - pq.Height) / 2
            pq.Left = (SystemParameters.PrimaryScreenWidth - pq.Width) / 2
            pq.conversionRate = dtHeader.Rows(i)("ConversionRate")
            pq.dtToAdr = dtToAdr.Copy
            pq.QuotationNo = dtHeader.Rows(i)("QuoNo")
            pq.ShipMethodID = dtHeader.Rows(i)("ShipMethodID")
            pq.m_dtLines = dtCurrent.Copy
            pq.currencySymbol = dtHeader.Rows(i)("CurrencySymbol")
            pq.CustomerName = dtHeader.Rows(i)("Customer")
            pq.AccountID = dtHeader.Rows(i)("AccountID")
            pq.taxLocCodeID = dtHeader.Rows(i)("TaxLocationID")
            pq.ShowDialog()
            If pq.DialogResult = True Then
            End If
        End If


        e.Handled = True

    End Sub

    ''' <summary>
    ''' Sums Quantity × UnitPrice over all lines, before any discount. For example, 2 × 10 plus 3 ×
    ''' 5 gives 35. An empty table gives 0.
    ''' </summary>
    Private Function netValueCurrent() As Decimal
        Dim decRetn As Decimal
        For intRow As Integer = 0 To dtCurrent.Rows.Count - 1
            decRetn += (dtCurrent.Rows(intRow)("Quantity") * dtCurrent.Rows(intRow)("UnitPrice"))
        Next
        Return decRetn
    End Function
    ''' <summary>
    ''' Returns the row position of ShipMethodID in a copy of the ship methods table. No match and
    ''' an error both return 0, which is also the result when the first row matches.
    ''' </summary>
    Private Function oeShipMethodIndex(ShipMethodID As Integer) As Integer
        Dim retnvalue As Integer
        Try
            Dim dt As New DataTable
            dt = Functions1.ShipMethods.Copy
            For i As Integer = 0 To dt.Rows.Count - 1
                If ShipMethodID = dt.Rows(i)("ShipMethodID") Then
                    retnvalue = i
                    Exit For
                End If
            Next

        Catch ex As Exception
            Dim strerr As String = Me.Title & " , Error  - unable to get ship method index"
            ErrorLog.WriteMsg(strerr, ex, False)
            Return 0
        End Try
        Return retnvalue

    End Function

    ''' <summary>
    ''' Removes the handler added in Page_Loaded from the stored service, so a page kept alive does
    ''' not stay subscribed to Navigating while it is not shown.
    ''' </summary>
    Private Sub Page_UnLoaded()
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
        saveKeys()

    End Sub

    Private Sub saveKeys()
    End Sub

End Class
