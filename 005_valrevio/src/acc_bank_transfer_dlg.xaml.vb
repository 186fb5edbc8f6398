' A WPF dialog that moves an amount between two general-ledger accounts of type 9 or 10. It posts
' the amount as a debit and a credit ledger entry plus one journal, and can print a one-page slip.
' On load it fills both account lists from the cached account index, preselects the constructor's
' account and restores the last reference from the user's registry. On unload it writes that
' reference back. The isUpdated and m_JournalNo fields carry the result to the caller, and Option
' Compare Text makes the string tests here case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports gartara
Imports pelrirex
Imports mireto

Public Class AccountTransferDialog
    Inherits Window

    ''' <summary>
    ''' Print counters: lf is set to 1 on load, lp, pc and pt are reset by BeginPrint, and only pc
    ''' advances, once per printed page. The page layout does not read any of them.
    ''' </summary>
    Dim lf As Integer
    Dim lp As Integer
    Dim pc As Integer
    Dim pt As Integer
    Public isUpdated As Boolean = False
    ''' <summary>
    ''' Stays empty until printGetData first runs, which then fills it from the cached company
    ''' addresses; a zero row count is what triggers that load.
    ''' </summary>
    Dim dtCmpAdr As New DataTable
    ''' <summary>
    ''' Row index of the company accounting address inside dtCmpAdr, or -1 when not found; PrintPage
    ''' passes it to Addresses.AddressString.
    ''' </summary>
    Dim adrFr As Integer = -1
    Public m_JournalNo As Integer ' Public so it can be retrieved externally for display and other purposes
    ''' <summary>
    ''' Kept until Page_Loaded, because the account lists are only filled there and a selection made
    ''' earlier would find no items.
    ''' </summary>
    Dim m_InitialFromAccountID As Integer

    Public Sub New(ByVal fromAccountID As Integer)
        InitializeComponent()
        m_InitialFromAccountID = fromAccountID
    End Sub

    ''' <summary>
    ''' The order matters: loadIndex must fill the lists before the initial from account is
    ''' selected, and the to list is cleared so the closing ValidateToAccount highlights it as still
    ''' to be chosen.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)

        lblAmount.Text = "Amount " & My.Settings.CurrencySymbol

        DatePickerTransaction.SelectedDate = Now

        loadIndex()

        ' Matched against the AccountNo column (SelectedValuePath), so the constructor argument
        ' must be an account number; if no row matches, nothing is selected and the index stays
        ' -1.
        cmbFromAccount.SelectedValue = m_InitialFromAccountID
        cmbToAccount.SelectedIndex = -1


        setForAssetTransfer()

        lf = 1    'Set index for listing in print.

        ' Set default reference
        Try
            Dim registryKey As Microsoft.Win32.RegistryKey

            ' The key lives under HKCU\SOFTWARE\Beltevex\ plus the window's Name. If the key is
            ' absent, the reference box keeps its markup default. "Transfer" is used only when the
            ' key exists but has no "ref" value, and any registry error is ignored.
            registryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If registryKey IsNot Nothing Then
                txtReference.Text = registryKey.GetValue("ref", "Transfer").ToString
                registryKey.Close()
            End If
        Catch
        End Try

        ' "0" is rejected by txtUnitValue_TextChanged, so the amount box opens highlighted until a
        ' real value is typed.
        txtUnitValue.Text = "0"
        txtUnitValue.Focus()

        ValidateToAccount()

    End Sub

    ''' <summary>
    ''' Marking the routed selection event handled stops it bubbling up to selection handlers higher
    ''' in the tree; the same applies to the other handlers that only set Handled.
    ''' </summary>
    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The wording matches saveTransaction, which credits the from account and debits the to
    ''' account.
    ''' </summary>
    Private Sub setForAssetTransfer()
        lblFromAccount.ToolTip = "Credit Account"
        lblToAccount.ToolTip = "Debit Account"
    End Sub

    Private Sub cmbToAccount_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ValidateToAccount()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Returns False and paints the box yellow with a tooltip, otherwise resets it to white.
    ''' Comparing indexes works because both lists are built from the same query in the same row
    ''' order.
    ''' </summary>
    Private Function ValidateToAccount() As Boolean

        cmbToAccount.ToolTip = ""
        cmbToAccount.Background = Brushes.White

        ' The equality test comes first, so when neither list has a selection (both -1) the
        ' tooltip says the accounts are the same rather than that one must be chosen.
        If cmbToAccount.SelectedIndex = cmbFromAccount.SelectedIndex Then
            cmbToAccount.Background = Brushes.Yellow
            cmbToAccount.ToolTip = "To account is the same as the From account "
            Return False
        End If

        If cmbToAccount.SelectedIndex < 0 Then
            cmbToAccount.Background = Brushes.Yellow
            cmbToAccount.ToolTip = "Account must be selected "
            Return False
        End If

        Return True

    End Function


    Private Function ValidateFromAccount() As Boolean

        cmbFromAccount.ToolTip = ""
        cmbFromAccount.Background = Brushes.White

        If cmbFromAccount.SelectedIndex < 0 Then
            cmbFromAccount.Background = Brushes.Yellow
            cmbFromAccount.ToolTip = "Account must be selected "
            Return False
        End If

        Return True

    End Function

    Private Sub cmbFromAccount_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ValidateFromAccount()
        e.Handled = True
    End Sub


    Private Sub DateTimeAck_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Each combo gets its own copied table and view, so the two lists keep independent selections.
    ''' If no account matches the filter, CopyToDataTable throws; the error is logged and both lists
    ''' stay empty.
    ''' </summary>
    Private Sub loadIndex()

        Try
            Me.Cursor = Cursors.Wait

            Dim Sql As String

            ' A DataTable.Select filter expression, not SQL sent to a server.
            Sql = "AccountTypeID = 9 or AccountTypeID = 10"

            cmbFromAccount.SelectedValuePath = "AccountNo"
            cmbFromAccount.ItemsSource = AttributeCache.GLAccountIndex.Select(Sql).CopyToDataTable.DefaultView
            cmbToAccount.SelectedValuePath = "AccountNo"
            cmbToAccount.ItemsSource = AttributeCache.GLAccountIndex.Select(Sql).CopyToDataTable.DefaultView

            Me.Cursor = Cursors.Arrow

        Catch ex As Exception

            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)

        End Try

    End Sub

    ''' <summary>
    ''' The address check runs before saving, so a missing company address stops the dialog before
    ''' anything is posted. The status label is set before printing because the slip prints it under
    ''' "Status".
    ''' </summary>
    Private Sub btnOKPrint_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        If Not printGetData() Then
            Exit Sub
        End If

        If Not saveTransaction() Then
            Exit Sub
        End If

        lblCaptionText.Text = Strings1.TransactionSaved

        isUpdated = True

        stdprint()

        btnOK.IsEnabled = False
        ' Setting DialogResult closes the dialog and returns True to the ShowDialog caller.
        Me.DialogResult = True

    End Sub


    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.DialogResult = False
    End Sub


    Private Sub cmbTransaction_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' This only colours the box; saveTransaction parses the text again and makes the real
    ''' decision. The "0" test is textual, so "0.00" passes here but is refused at save because its
    ''' value is zero.
    ''' </summary>
    Private Sub txtUnitValue_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)

        Dim amd As Decimal

        txtUnitValue.ToolTip = ""
        txtUnitValue.Background = Brushes.White

        If Not verifyDecimal.validNegative(txtUnitValue.Text, amd) Then
            txtUnitValue.ToolTip = "Entry must be a value"
            txtUnitValue.Background = Brushes.Yellow
            Exit Sub
        End If

        If txtUnitValue.Text = "0" Then
            txtUnitValue.ToolTip = "Entry must be a value"
            txtUnitValue.Background = Brushes.Yellow
            Exit Sub
        End If

        Exit Sub

    End Sub

    ''' <summary>
    ''' Returns False, after a message, when no address of the Company_Accounting type exists; on
    ''' success adrFr is ready for PrintPage.
    ''' </summary>
    Private Function printGetData() As Boolean

        If dtCmpAdr.Rows.Count = 0 Then
            dtCmpAdr = AttributeCache.CompanyAddresses
        End If

        adrFr = Addresses.getIndex(dtCmpAdr, ReportEnums.AddressTypes.Company_Accounting)

        If adrFr = -1 Then
            MessageBox.Show("Company accounts address not found.", Strings1.DocumentSetup,
                        MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        Return True

    End Function


    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdprint()
    End Sub


    ''' <summary>
    ''' Can also be reached from the print button before any save, in which case m_JournalNo is
    ''' still 0 and the status shows the label's current text.
    ''' </summary>
    Private Sub stdprint()

        If Not printGetData() Then
            Exit Sub
        End If

        setdgvPreview_Print()

    End Sub

    ''' <summary>
    ''' The preview window is sized to 65% of the primary screen. The document is sent to the
    ''' printer only when the preview returns OK, and both objects are disposed afterwards.
    ''' </summary>
    Private Sub setdgvPreview_Print()
        Try
            ' Page handlers 
            Dim docToPrint As New System.Drawing.Printing.PrintDocument()
            AddHandler docToPrint.PrintPage, AddressOf PrintPage
            AddHandler docToPrint.BeginPrint, AddressOf BeginPrint

            ' Printer Preview dialog and form
            Dim previewDlg As New VR.PrintPreview.EnhancedPrintPreviewDialog()
            With previewDlg
                .Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65
                .Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65
                ' Set zoom
                .PrintPreviewControl.Zoom = 1.0
            End With

            ' Set document name and options
            docToPrint.DocumentName = Me.Title
            docToPrint.DefaultPageSettings.Landscape = False
            docToPrint.PrinterSettings.Copies = 1

            ' Assign the document to the preview dialog.
            previewDlg.Document = docToPrint

            ' Show the preview dialog
            Dim DRslt As System.Windows.Forms.DialogResult = previewDlg.ShowDialog()
            If DRslt = Windows.Forms.DialogResult.OK Then 'Print
                docToPrint.Print()
            End If
            previewDlg.Dispose()
            docToPrint.Dispose()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Runs at the start of each print run, including the preview's own rendering, so the counters
    ''' start from zero every time.
    ''' </summary>
    Private Sub BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
        lp = 0
        pc = 0
        pt = 0
    End Sub

    ''' <summary>
    ''' Draws one page and never sets HasMorePages: a heading, the account name, the company address
    ''' and the transaction number, then a rule, then label and value rows. Each value sits 150
    ''' units right of the margin and each row moves down by twice the 8-point line height. Any
    ''' failure, such as an empty account selection, is logged and the page is left partly drawn.
    ''' </summary>
    Private Sub PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        Try

            Dim ft As New System.Drawing.Font("Arial", 12)
            Dim fp As New System.Drawing.Font("Arial", 10)
            Dim fh As New System.Drawing.Font("Arial", 8)
            Dim f5 As New System.Drawing.Font("Arial", 8)
            Dim fi As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Italic)
            Dim fb As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Bold)
            Dim f6 As New System.Drawing.Font("Arial", 8)

            Dim xCardLeft As Single = e.MarginBounds.Left
            Dim yCardTop As Single = e.MarginBounds.Top
            Dim cellHeight As Single = f5.GetHeight(e.Graphics)
            Dim cHfh As Single = fh.GetHeight(e.Graphics)
            Dim cHft As Single = ft.GetHeight(e.Graphics)
            Dim shift As Single = 25    'Baseline product no and description
            Dim wide As Integer = e.MarginBounds.Right - e.MarginBounds.Left
            wide /= 4
            Dim blank As Single = cHfh * 2.0!
            Dim bottom As Single = cellHeight * 8.0!

            Dim sfl As New System.Drawing.StringFormat
            sfl.Trimming = System.Drawing.StringTrimming.EllipsisCharacter
            Dim sfr As New System.Drawing.StringFormat
            sfr.Alignment = System.Drawing.StringAlignment.Far

            ' Horizontal centre of the margins; for margins 100 to 750 this gives 325 + 100 = 425,
            ' and the logo is drawn at 425 + 110 = 535.
            Dim lgx As Single = CSng((e.MarginBounds.Right - e.MarginBounds.Left) / 2)
            lgx += e.MarginBounds.Left
            Dim m As Single = lgx + 110

            Dim logoBytes = AttributeCache.CompanyLogo
            If logoBytes IsNot Nothing Then
                Dim mstream As New System.IO.MemoryStream(logoBytes)
                mstream.Position = 0
                Dim sysImage = System.Drawing.Image.FromStream(mstream)
                ' Drawn one 12-point line above the top margin, at the image's own pixel size.
                e.Graphics.DrawImage(sysImage, m, (yCardTop - cHft), sysImage.Width, sysImage.Height)
                sysImage.Dispose()
                mstream.Dispose()
            End If

            ' print heading
            e.Graphics.DrawString("Payments and Receipts", ft, System.Drawing.Brushes.Black, xCardLeft, yCardTop)
            yCardTop += blank
            yCardTop += cHft
            e.Graphics.DrawString("Account Transfer", fp, System.Drawing.Brushes.Black, xCardLeft, yCardTop)
            yCardTop += cHft
            yCardTop += cHft
            yCardTop += cellHeight


            e.Graphics.DrawString(My.Settings.AccountName, fp, System.Drawing.Brushes.Black, xCardLeft, yCardTop)
            yCardTop += cHft
            e.Graphics.DrawString(Addresses.AddressString(dtCmpAdr, "", adrFr, True), fh, System.Drawing.Brushes.Black, xCardLeft, yCardTop)
            ' Moves below the address by AddressLinesInString lines of 8-point height, plus one
            ' blank line.
            yCardTop += cellHeight * CSng(AddressLinesInString)
            yCardTop += cellHeight
            e.Graphics.DrawString("Transaction No: " & m_JournalNo.ToString(), fh, System.Drawing.Brushes.Black, xCardLeft, yCardTop)
            yCardTop += cHft

            ' Draw a line
            Dim ulp As System.Drawing.Point = New System.Drawing.Point(e.MarginBounds.Left, CInt(yCardTop))
            Dim lrp As System.Drawing.Point = New System.Drawing.Point(e.MarginBounds.Right, CInt(yCardTop))
            Dim wp As System.Drawing.Pen = New System.Drawing.Pen(System.Drawing.Brushes.Black, 1)
            e.Graphics.DrawLine(wp, ulp, lrp)
            wp.Dispose()

            yCardTop += blank

            e.Graphics.DrawString("From: ", fh, System.Drawing.Brushes.Black, xCardLeft, yCardTop)
            ' SelectedItem is a DataRowView because the lists are bound to DataViews; with no
            ' selection rv is Nothing and the next line throws into the Catch.
            Dim rv As DataRowView = cmbFromAccount.SelectedItem
            e.Graphics.DrawString(rv.Item("AccountNo").ToString & "   " + rv.Item("Name"), fh, System.Drawing.Brushes.Black, xCardLeft + 150, yCardTop)
            yCardTop += blank

            e.Graphics.DrawString("To: ", fh, System.Drawing.Brushes.Black, xCardLeft, yCardTop)
            rv = CType(cmbToAccount.SelectedItem, DataRowView)
            e.Graphics.DrawString(rv.Item("AccountNo").ToString & "   " + rv.Item("Name"), fh, System.Drawing.Brushes.Black, xCardLeft + 150, yCardTop)
            yCardTop += blank

            e.Graphics.DrawString("Transaction Date: ", fh, System.Drawing.Brushes.Black, xCardLeft, yCardTop)
            e.Graphics.DrawString(DatePickerTransaction.SelectedDate.Value.ToString(getDisplayDateformat), fh, System.Drawing.Brushes.Black, xCardLeft + 150, yCardTop)
            yCardTop += blank

            e.Graphics.DrawString("Reference: ", fh, System.Drawing.Brushes.Black, xCardLeft, yCardTop)
            e.Graphics.DrawString(txtReference.Text, fh, System.Drawing.Brushes.Black, xCardLeft + 150, yCardTop)
            yCardTop += blank

            e.Graphics.DrawString("Value: ", fh, System.Drawing.Brushes.Black, xCardLeft, yCardTop)
            ' The amount is parsed again from the text box and shown with two decimals;
            ' non-numeric text throws into the Catch.
            e.Graphics.DrawString(My.Settings.CurrencySymbol & Convert.ToDecimal(txtUnitValue.Text).ToString("N2"), fb, System.Drawing.Brushes.Black, xCardLeft + 150, yCardTop)
            yCardTop += blank

            e.Graphics.DrawString("Status: ", fh, System.Drawing.Brushes.Black, xCardLeft, yCardTop)
            e.Graphics.DrawString(lblCaptionText.Text, fh, System.Drawing.Brushes.Black, xCardLeft + 150, yCardTop)
            yCardTop += blank

            pc += 1
            ' Always prints the footer as page 1 of 1.
            PrintFunctions.printStandardFooter(1, 1, e)

            ft.Dispose()
            fp.Dispose()
            fh.Dispose()
            f5.Dispose()
            fi.Dispose()
            fb.Dispose()
            f6.Dispose()

        Catch ex As Exception

            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)

        End Try

    End Sub

    ''' <summary>
    ''' Saves without printing; a failed save leaves the dialog open so the user can correct the
    ''' entry.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)

        If Not saveTransaction() Then
            Exit Sub
        End If

        lblCaptionText.Text = Strings1.TransactionSaved

        isUpdated = True

        btnOK.IsEnabled = False
        Me.DialogResult = True

    End Sub

    ''' <summary>
    ''' It checks the amount, both accounts and a nonzero value, then adds a debit to the to account
    ''' and a credit to the from account, each naming the other as its counter-account. It then
    ''' posts them as one journal dated from the date picker.
    ''' </summary>
    Private Function saveTransaction() As Boolean

        Dim amd As Decimal

        txtReference.Background = Brushes.White
        txtUnitValue.Background = Brushes.White

        If Not verifyDecimal.valid(txtUnitValue.Text, amd) Then
            txtUnitValue.ToolTip = "Entry must be a value"
            txtUnitValue.Background = Brushes.Yellow
            Return False
        End If

        If Not ValidateFromAccount() Then
            Return False
        End If

        If Not ValidateToAccount() Then
            Return False
        End If

        ' A zero amount is refused with no highlight or message.
        If amd = 0 Then
            Return False
        End If

        ' SelectedValue holds the AccountNo column and is converted implicitly to Integer.
        Dim FromAcocuntID As Integer = cmbFromAccount.SelectedValue
        Dim ToAccountID As Integer = cmbToAccount.SelectedValue

        Try

            Dim JournalNo As Integer
            Dim glt As New glTransactions

            If Not glt.addLedgerPostGL(ToAccountID, amd, "Debit", txtReference.Text, 1, FromAcocuntID,
                                       True, DocumentEnums.glTrnTypes.Transfer) Then

                Return False

            End If

            If Not glt.addLedgerPostGL(FromAcocuntID, amd, "Credit", txtReference.Text, 1, ToAccountID,
                                       True, DocumentEnums.glTrnTypes.Transfer) Then

                Return False

            End If

            ' Post to main ledger
            JournalNo = glt.postToGeneralLedger(DatePickerTransaction.SelectedDate,
                                                DocumentEnums.glJournalCategories.BankAndCreditCardTransfers)
            ' A negative return means success, and its magnitude is the journal number (for
            ' example -1234 gives 1234); zero or a positive value means the server refused the
            ' posting.
            If JournalNo >= 0 Then
                lblCaptionText.Text = StringsE.TrnFailedAtServer
                Return False
            End If

            m_JournalNo = Math.Abs(JournalNo)

            'Success.  Transaction has been posted
            isUpdated = True

        Catch ex As Exception

            ErrorLog.WriteMsg(StringsE.UnableToSaveTransaction(Title), ex, False)
            Return False

        End Try

        Return True

    End Function

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)

        saveIndexes()

    End Sub

    ''' <summary>
    ''' Writes the current reference so the next Page_Loaded restores it. If the key is missing, it
    ''' creates Software\Beltevex\ and then a subkey named after the window. Any registry error is
    ''' silently ignored.
    ''' </summary>
    Private Sub saveIndexes()

        Try
            Dim registryKey As Microsoft.Win32.RegistryKey

            registryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)

            If registryKey IsNot Nothing Then

                registryKey.SetValue("ref", txtReference.Text)

                registryKey.Close()

            Else
                Dim CreatePath As Microsoft.Win32.RegistryKey
                Dim CreatePathApp As Microsoft.Win32.RegistryKey

                CreatePath = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                CreatePathApp = CreatePath.CreateSubKey("Beltevex")
                registryKey = CreatePathApp.CreateSubKey(Me.Name)
                CreatePathApp.Close()
                CreatePath.Close()
                registryKey.SetValue("ref", txtReference.Text)

                registryKey.Close()

            End If

        Catch ex As Exception

        End Try

    End Sub

End Class
