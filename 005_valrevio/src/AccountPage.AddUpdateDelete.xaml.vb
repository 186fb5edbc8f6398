' Handles an account page's printing, creation, deletion, login and detail updates for a customer
' (ledger "SL") or supplier (ledger "PL") account, picking the service call by the page's m_Ledger
' value. The print handler is called once per page and keeps its place across calls in
' _listPosition, _pageCount and _pageTotal. Save and update handlers first validate the form and
' highlight bad fields in yellow. Save, update and delete then call a WCF service through a
' channel created from a shared factory and closed after the call, and they treat a zero result as
' a server failure. UserNameT and passWordT hold the last saved login, so the update path can tell
' whether login details changed and need a separate save. Option Compare Text makes every = and <>
' string comparison in this code ignore letter case, including the ledger codes and the login
' comparisons.
Option Compare Text

Imports System.Data.SqlClient
Imports pelrirex
Imports mireto
Imports gartara
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Printing
Imports System.Drawing.Printing
Imports System.ServiceProcess
Imports valrevio.UpdateFunctions
Imports pelrirex.StringsE

Partial Public Class AccountPage
    Inherits System.Windows.Controls.Page

    ' prints ***************************************

#Region "Start Printing"


    ''' <summary>
    ''' Draws one page of the account's address list; the printing framework calls it repeatedly
    ''' while HasMorePages is true. The first page (_pageCount 0) gets a full heading block and
    ''' later pages get a one-line continuation heading. Rows resume from _listPosition, which
    ''' advances as each address is drawn.
    ''' </summary>
    Private Sub printAddresses_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim fontAccount As System.Drawing.Font
        Dim fontHeading As System.Drawing.Font
        Dim font9 As System.Drawing.Font
        Dim font9i As System.Drawing.Font
        Dim font9b As System.Drawing.Font
        Dim leftMargin As Single
        Dim topMargin As Single
        Dim mid As Single
        Dim lineHeight As Single
        Dim lineHeight12 As Single
        Dim footerHeight As Single
        Dim signHeight As Single
        Dim lineHeightAdd As Single
        Try
            '----------------------------------------------------------

            fontHeading = New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Bold)
            fontAccount = New System.Drawing.Font("Times New Roman", 10, System.Drawing.FontStyle.Regular)
            font9 = New System.Drawing.Font("Arial", 9)
            font9i = New System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Italic)
            font9b = New System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Bold)
            ' Layout starts at the margin box, and topMargin then serves as the running y
            ' position, moving down as each line is drawn.
            leftMargin = e.MarginBounds.Left
            topMargin = e.MarginBounds.Top
            ' mid is the horizontal centre of the margin box; the Default and DropShip flags are
            ' placed at fixed offsets to its right.
            mid = e.MarginBounds.Left + (e.MarginBounds.Right - e.MarginBounds.Left) / 2
            lineHeight = font9.GetHeight(e.Graphics)
            lineHeight12 = fontHeading.GetHeight(e.Graphics)
            footerHeight = 0
            ' signHeight is space kept free at the bottom of the page; footerHeight is zero here,
            ' so only signHeight counts in the space checks below.
            signHeight = 35
            ' Each address entry takes nine heading-line heights: one for its label and eight for
            ' the address block drawn under it.
            lineHeightAdd = lineHeight12 * 9

            ' _pageCount is only incremented at the end of this handler, so this branch runs for
            ' the first page of a job that starts from zero.
            If _pageCount = 0 Then
                e.Graphics.DrawString(getEntityType() & " Address List", fontHeading, System.Drawing.Brushes.Black, leftMargin, topMargin)
                Dim colWid As Single = (e.MarginBounds.Right - e.MarginBounds.Left) / 6
                topMargin = topMargin + lineHeight12
                topMargin = topMargin + lineHeight12
                e.Graphics.DrawString(txtAccountName.Text & " (" & txtAccountID.Text & ")", fontAccount, System.Drawing.Brushes.Black, leftMargin, topMargin)
                topMargin = topMargin + lineHeight12
                topMargin = topMargin + lineHeight
                ' Shows the print date in the configured display format and the total number of
                ' address rows, not just those on this page.
                e.Graphics.DrawString("Date: " & Now.ToString(settings.getDisplayDateformat) & "        " & Strings1.RecordsFound(dtAddress.Rows.Count), font9, System.Drawing.Brushes.Black, leftMargin, topMargin)
                topMargin = topMargin + lineHeight
                topMargin = topMargin + lineHeight
                Dim pt1 As New System.Drawing.Point(e.MarginBounds.Left, topMargin)
                Dim pt2 As New System.Drawing.Point(e.MarginBounds.Right, topMargin)
                e.Graphics.DrawLine(System.Drawing.Pens.Black, pt1, pt2)
                topMargin = topMargin + lineHeight12
                topMargin = topMargin + lineHeight12
            Else
                ' Continuation pages separate the heading with a thicker dark-grey rule; the pen
                ' is created for that one line and disposed right after drawing.
                topMargin = topMargin + lineHeight
                e.Graphics.DrawString("Continuation: " & getEntityType() & " Address List - " & txtAccountName.Text & " (" & txtAccountID.Text & ")", font9, System.Drawing.Brushes.Black, leftMargin, topMargin)
                topMargin = topMargin + lineHeight12
                topMargin = topMargin + lineHeight
                Dim pt1 As New System.Drawing.Point(e.MarginBounds.Left, topMargin)
                Dim pt2 As New System.Drawing.Point(e.MarginBounds.Right, topMargin)
                Dim pn As New System.Drawing.Pen(System.Drawing.Color.DarkGray, 3)
                e.Graphics.DrawLine(pn, pt1, pt2)
                pn.Dispose()
                topMargin = topMargin + lineHeight12
                topMargin = topMargin + lineHeight12
            End If
            ' Equals the y position where body rows start on a continuation page: the same
            ' lineHeight, lineHeight12, lineHeight and two lineHeight12 steps added in the Else
            ' branch above. This lets the page-count helper size the first and later pages
            ' differently.
            Dim headerToTopMargin As Decimal = e.MarginBounds.Top + lineHeight + lineHeight12 + lineHeight + lineHeight12 * 2
            ' The total is computed once, on the first page, from the first page's body start in
            ' topMargin; later pages reuse it for the footer.
            If _pageTotal = 0 Then
                _pageTotal = PrintFunctions.getPagePTCountWithDifferentLengths(dtAddress.Rows.Count, lineHeight12 * 9, footerHeight, signHeight, topMargin, e.MarginBounds.Bottom, headerToTopMargin)
            End If

            '------------------------------ body------------------------------
            If _listPosition < dtAddress.Rows.Count Then
                Dim i As Integer = 0
                ' Number of whole entries that fit between the current position and the reserved
                ' bottom space. Example: Bottom 1050, topMargin 200, signHeight 35 and
                ' lineHeight12 18.4 give (1050 - 200 - 35) / 165.6 = 4.92, which Fix truncates to
                ' 4 entries.
                Dim maxRows As Integer = Convert.ToInt32(Fix((e.MarginBounds.Bottom - topMargin - signHeight) / lineHeightAdd))
                While i < maxRows

                    ' Stops early on the last page when fewer rows remain than maxRows.
                    If _listPosition = dtAddress.Rows.Count Then Exit While
                    ' TypeID picks the label for the entry. A row whose TypeID matches none of the
                    ' four types draws nothing but still uses a slot and moves the position down.
                    If dtAddress.Rows(_listPosition).Item("TypeID") = ReportEnums.AddressTypes.BillingAddress Then
                        e.Graphics.DrawString(lblInvoiceAdr.Text, font9b, System.Drawing.Brushes.Black, leftMargin, topMargin) ' Billing Address
                        topMargin = topMargin + lineHeight12
                        ' Billing, sales and purchasing entries format the address with the
                        ' AccountName setting, while shipping entries use the account name shown
                        ' on the page.
                        e.Graphics.DrawString(Addresses.AddressString(dtAddress, My.Settings.AccountName, _listPosition, False), font9, System.Drawing.Brushes.Black, leftMargin, topMargin)
                    ElseIf dtAddress.Rows(_listPosition).Item("TypeID") = ReportEnums.AddressTypes.SalesPerson Then
                        e.Graphics.DrawString("Sales", font9b, System.Drawing.Brushes.Black, leftMargin, topMargin)
                        topMargin = topMargin + lineHeight12
                        e.Graphics.DrawString(Addresses.AddressString(dtAddress, My.Settings.AccountName, _listPosition, False), font9, System.Drawing.Brushes.Black, leftMargin, topMargin)
                    ElseIf dtAddress.Rows(_listPosition).Item("TypeID") = ReportEnums.AddressTypes.PurchasingPerson Then
                        e.Graphics.DrawString("Purchasing", font9b, System.Drawing.Brushes.Black, leftMargin, topMargin)
                        topMargin = topMargin + lineHeight12
                        e.Graphics.DrawString(Addresses.AddressString(dtAddress, My.Settings.AccountName, _listPosition, False), font9, System.Drawing.Brushes.Black, leftMargin, topMargin)
                    ElseIf dtAddress.Rows(_listPosition).Item("TypeID") = ReportEnums.AddressTypes.ShippingAddress Then
                        e.Graphics.DrawString(lblShippingAdr.Text & _
                                                                        ":  (" & dtAddress.Rows(_listPosition).Item("Name") & _
                                                                        ")", font9b, System.Drawing.Brushes.Black, leftMargin, topMargin) ' Shipping Address
                        ' IsDefault and UseName go through CBool, so a database null here throws
                        ' and ends up in the Catch below.
                        If CBool(dtAddress.Rows(_listPosition).Item("IsDefault")) = True Then
                            e.Graphics.DrawString("Default", font9b, System.Drawing.Brushes.Black, mid + 100, topMargin)
                        End If
                        If CBool(dtAddress.Rows(_listPosition).Item("UseName")) = True Then
                            e.Graphics.DrawString("DropShip", font9b, System.Drawing.Brushes.Black, mid + 175, topMargin)
                        End If
                        topMargin = topMargin + lineHeight12
                        e.Graphics.DrawString(Addresses.AddressString(dtAddress, txtAccountName.Text, _listPosition, False), font9, System.Drawing.Brushes.Black, leftMargin, topMargin)
                    End If
                    ' Together with the lineHeight12 added after the label, this moves down nine
                    ' heading lines, matching the lineHeightAdd used for maxRows.
                    topMargin = topMargin + lineHeight12 * 8
                    i = i + 1
                    _listPosition += 1
                End While
            End If
            ' Another page is requested when rows remain. It is also requested when all rows are
            ' drawn but less than signHeight + footerHeight is left below the last entry; the next
            ' call then prints only its heading and footer.
            If _listPosition < dtAddress.Rows.Count Then
                e.HasMorePages = True
            ElseIf e.MarginBounds.Bottom - topMargin < signHeight + footerHeight Then
                e.HasMorePages = True
            Else
                e.HasMorePages = False
            End If
            ' Incremented before the footer so that the footer prints a one-based page number
            ' against _pageTotal.
            _pageCount = _pageCount + 1 ' page count
            PrintFunctions.printStandardFooter(_pageCount, _pageTotal, e)
        Catch ex As Exception
            ' An error raised before HasMorePages is assigned leaves it at its default of False,
            ' so the job ends after the failure is logged.
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Title), ex, False)
        Finally
            ' Each font is checked for Nothing because an exception can occur before all of them
            ' are created.
            If fontHeading IsNot Nothing Then fontHeading.Dispose()
            If fontAccount IsNot Nothing Then fontAccount.Dispose()
            If font9 IsNot Nothing Then font9.Dispose()
            If font9i IsNot Nothing Then font9i.Dispose()
            If font9b IsNot Nothing Then font9b.Dispose()
        End Try
    End Sub


#End Region

    ' add new ************************************
#Region "Add New Account"
    ''' <summary>
    ''' Looks up the control accounts that an opening balance is posted against: creditors for
    ''' ledger PL, debtors for SL, then the opening-balance equity account. AccountID is read right
    ''' after the verify call it belongs to, because one glDefault object serves every lookup. Any
    ''' failed check returns False and the save stops.
    ''' </summary>
    Private Function validateAccountDefaults() As Boolean
        Dim chkDef As New glDefault
        If m_Ledger = "PL" Then
            If Not chkDef.verifyCreditors() Then
                Return False
            End If
            CreditorsID = chkDef.AccountID
        ElseIf m_Ledger = "SL" Then
            If Not chkDef.verifyDebtors() Then
                Return False
            End If
            debitorsID = chkDef.AccountID
        End If

        If Not chkDef.verifyOpeningBalance() Then
            Return False
        End If

        EquityAccountID = chkDef.AccountID

        Return True
    End Function


    Private Sub btnVerifyAccNameUnique_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        verifyAccNameDB()
    End Sub

    ''' <summary>
    ''' Validates the whole form, then inserts the new account and reloads the page in its saved
    ''' state. The field checks are chained rather than stopping at the first, so every invalid
    ''' field is highlighted in one pass.
    ''' </summary>
    Private Sub btnSaveNew_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        txtUserName.Background = Brushes.White
        txtUserName.ToolTip = ""

        txtDiscount.Background = Brushes.White
        txtAccountID.Background = Brushes.White

        Dim allOK As Boolean = True
        ' allOK is passed into each validator and reassigned from its return value, so the chain
        ' carries the combined result forward.
        allOK = cmbValidate(cmbType, allOK)
        allOK = cmbValidate(cmbStatus, allOK)
        allOK = cmbValidate(cmbRegion, allOK)
        allOK = cmbValidate(cmbDefaultShipMethod, allOK)
        allOK = cmbValidate(cmbTaxLocation, allOK)
        allOK = txt_ValidateDecimal(txtCreditLimit, allOK)
        allOK = txt_ValidateDecimal(txtOpeningBalance, allOK)
        If Not mireto.verifyDecimalPercentage.valid(txtDiscount.Text) Then
            txtDiscount.ToolTip = " Percentage must be between 0 and 100"
            txtDiscount.Background = Brushes.Yellow
            allOK = False
        End If

        ' The name check runs even after earlier failures, so its tooltip and status text are
        ' refreshed on every save attempt.
        If Not verifyAccNameDB() Then
            allOK = False
        End If
        ' Login details are optional. When a username is entered, a bad username or password
        ' aborts the save at once instead of joining allOK.
        If txtUserName.Text.Length > 0 Then
            If Not validateUserNameUpdate() Then
                Exit Sub
            End If
        End If

        ' New accounts are created in the currency ID from settings, so a missing or non-positive
        ' ID blocks the save.
        If My.Settings.CurrencyID <= 0 Then
            MessageBox.Show("Default currency must be defined", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If


        If allOK = True Then
            ' When allOK is True, this text has already passed txt_ValidateDecimal.
            Dim OpeningBal As Decimal = Convert.ToDecimal(txtOpeningBalance.Text)

            ' Control accounts are looked up only for a positive opening balance. A zero or
            ' negative balance skips the lookup and passes whatever IDs the fields already hold.
            If OpeningBal > 0 Then
                If Not validateAccountDefaults() Then
                    Exit Sub
                End If
            End If

            Try
                m_accountID = newRecordDB(OpeningBal)

                ' newRecordDB returns 0 both for a server-side failure and when m_Ledger is
                ' neither SL nor PL.
                If m_accountID = 0 Then
                    txtRowCount.Text = StringsE.TrnFailedAtServer
                    Exit Sub
                End If

                ' After a successful insert the page switches mode and reloads the header for the
                ' new ID. The flags below then mark that data changed and that a new account was
                ' added.
                modeSetup()
                getHdrPlus(m_accountID, m_accountID, 0)

                txtRowCount.Text = Strings1.RecordSaved
                isUpdated = True
                m_NewAccountAdded = True

            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToAddRecord(Title), ex, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates the account on the server and returns its new ID. Customers go through the shared
    ''' insert helper. Suppliers call the operations service directly: the channel is closed on
    ''' success and aborted on failure before the exception is rethrown to the caller's Catch.
    ''' </summary>
    Private Function newRecordDB(ByVal OpeningBal As Decimal) As Integer
        If m_Ledger = "SL" Then
            Return newCustomerRecordRecordInsert(txtAccountName.Text, cmbType.SelectedValue,
                                                                    My.Settings.CurrencyID, cmbStatus.SelectedValue, cmbRegion.SelectedValue, cmbDefaultShipMethod.SelectedValue, cmbTaxLocation.SelectedValue, CDec(txtCreditLimit.Text),
                                                                    txtTaxNo.Text, debitorsID, EquityAccountID, OpeningBal, txtWebsite.Text, txtUserName.Text, txtPassword.Text)
        End If

        Dim newID As Integer
        If m_Ledger = "PL" Then
            Dim chann As IOperations = globals2.ChannelFactoryOp.CreateChannel
            Try
                ' CDec throws if the credit-limit text is not numeric, which is why btnSaveNew
                ' validates that field before calling here.
                newID = chann.SupplierInsert(txtAccountName.Text, cmbType.SelectedValue,
                                                           My.Settings.CurrencyID, cmbStatus.SelectedValue, cmbRegion.SelectedValue, cmbDefaultShipMethod.SelectedValue, cmbTaxLocation.SelectedValue, CDec(txtCreditLimit.Text),
                                                           txtTaxNo.Text, CreditorsID, EquityAccountID, OpeningBal, txtWebsite.Text,
                                                           txtUserName.Text, txtPassword.Text, My.Settings.UserID, globals1.m_UserS)
                CType(chann, IChannel).Close()
            Catch
                CType(chann, IChannel).Abort()
                Throw
            End Try
        End If
        Return newID
    End Function
#End Region


    ' Delete ***************************************

#Region "delete"
    ''' <summary>
    ''' Deletes the loaded account after confirmation, and only when a header row is loaded and an
    ''' account ID is set. The server can also refuse the delete: 0 is a general failure, 1 a
    ''' non-zero balance and 2 open orders. Any other result is treated as success.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If _headerTable.Rows.Count = 0 Then Exit Sub
        If m_accountID = 0 Then Exit Sub
        Dim Msg As String
        Msg = MessageBox.Show("Delete this account?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        ' MessageBox.Show returns a MessageBoxResult in which OK is 1, so only the OK button
        ' continues; Cancel or closing the box does nothing.
        If Msg = 1 Then

            If _headerTable.Rows.Count = 0 Then Exit Sub
            ' This balance check uses the loaded header row; the server also reports a non-zero
            ' balance through result 1.
            If _headerTable.Rows(0).Item("BalanceValue") <> 0 Then
                MessageBox.Show("Balance must be zero before the account can be deleted. ", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
                Exit Sub
            End If

            If m_Ledger = "SL" Then
                Cursor = Cursors.Wait
                Dim result As Integer

                ' A channel is created from the shared factory for this one call and closed once
                ' the result is back.
                Dim chann As gartara.ISales = globals3.ChannelFactoryS.CreateChannel
                result = chann.CustomerDelete(m_accountID, My.Settings.UserID, globals1.m_UserS)
                CType(chann, IChannel).Close()

                Cursor = Cursors.Arrow
                If result = 0 Then
                    txtRowCount.Text = StringsE.TrnFailedAtServer
                    Exit Sub
                ElseIf result = 1 Then
                    txtRowCount.Text = StringsE.TrnFailedAtServer & " - Account balance not zero"
                    Exit Sub
                ElseIf result = 2 Then
                    txtRowCount.Text = StringsE.TrnFailedAtServer & " - Account has Open orders. Delete Orders before deleting Account"
                    Exit Sub
                End If

            ElseIf m_Ledger = "PL" Then
                Cursor = Cursors.Wait
                Dim result As Integer

                Dim chann As gartara.IOperations = globals2.ChannelFactoryOp.CreateChannel
                ' Suppliers are deleted through SupplierUpdate with the "delete" action, and the
                ' field arguments are fixed values here.
                result = chann.SupplierUpdate(m_accountID, "", 0, 0, "0", 0, "", 0, 0, "",
                                                           "delete", True, My.Settings.UserID, globals1.m_UserS)
                CType(chann, IChannel).Close()

                Cursor = Cursors.Arrow
                If result = 0 Then
                    txtRowCount.Text = StringsE.TrnFailedAtServer
                    Exit Sub
                ElseIf result = 1 Then
                    txtRowCount.Text = "Transaction failed - Account balance not zero"
                    Exit Sub
                ElseIf result = 2 Then
                    txtRowCount.Text = "Transaction failed - Account has Open orders. Delete Orders before deleting Account"
                    Exit Sub
                End If
            End If

            ' The asterisk marks the name on screen as deleted. Clearing m_accountID makes a
            ' second click exit at the guard at the top.
            txtAccountName.Text = txtAccountName.Text & "*"
            txtRowCount.Text = Strings1.RecordDeleted
            _headerTable.AcceptChanges()
            _headerTable.AcceptChanges()
            m_accountID = 0
            isUpdated = True
        End If
        e.Handled = True
    End Sub
#End Region


    ' update password

    Private Sub btnPassWordUpdate_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Clearing the remembered login forces validateUserNameUpdate to run the server duplicate
        ' check, because its shortcut applies only when the username matches UserNameT.
        UserNameT = ""
        passWordT = ""
        If Not validateUserNameUpdate() Then
            Exit Sub
        End If

        PassWordUpdateDB()
        _headerTable.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Checks the entered login before it is saved. An empty username is allowed and clears the
    ''' password. Otherwise the username needs at least 6 characters, and a password, if given, also
    ''' needs at least 6. A username already held by a different account fails, and the owner is
    ''' shown in the tooltip and status text.
    ''' </summary>
    Private Function validateUserNameUpdate() As Boolean
        txtUserName.Background = Brushes.White
        txtUserName.ToolTip = ""
        txtPassword.Background = Brushes.White
        txtPassword.ToolTip = ""

        If txtUserName.Text.Length = 0 Then
            txtPassword.Text = ""
            Return True
        End If

        If txtUserName.Text.Length < 6 Then
            txtUserName.Background = Brushes.Yellow
            txtUserName.ToolTip = "minimum characters 6"
            Return False
        End If

        If txtPassword.Text.Length > 0 Then
            If txtPassword.Text.Length < 6 Then
                txtPassword.Background = Brushes.Yellow
                txtPassword.ToolTip = "minimum characters 6"
                Return False
            End If
        End If

        ' An unchanged username, compared ignoring case, skips the server lookup.
        If UserNameT = txtUserName.Text Then Return True

        Dim dt As New DataTable
        dt = verifyUserNameDB()
        If dt.Rows.Count > 0 Then
            For i As Integer = 0 To dt.Rows.Count - 1
                ' Rows that belong to the current account are skipped, so re-saving the account's
                ' own username passes.
                If dt.Rows(i).Item("AccountID") <> m_accountID Then
                    txtUserName.Background = Brushes.Yellow
                    txtUserName.ToolTip = "Username exists: " & dt.Rows(i).Item("AccountName").ToString & " (" &
                        dt.Rows(i).Item("AccountID").ToString & ")"
                    txtRowCount.Text = txtUserName.ToolTip
                    Return False
                End If
            Next

        End If

        Return True
    End Function

    ''' <summary>
    ''' Saves the username and password through the customer or supplier service. After a non-zero
    ''' result it records them in UserNameT and passWordT as the saved login. A zero result leaves
    ''' the remembered values unchanged, so the change still counts as pending.
    ''' </summary>
    Private Function PassWordUpdateDB() As Boolean

        If m_Ledger = "SL" Then
            Cursor = Cursors.Wait
            Dim result As Integer

            Dim chann As gartara.ISales = globals3.ChannelFactoryS.CreateChannel
            result = chann.CustomerLoginUpdate(m_accountID, txtUserName.Text,
                                               txtPassword.Text, My.Settings.UserID, globals1.m_UserS)
            CType(chann, IChannel).Close()
            Cursor = Cursors.Arrow

            If result = 0 Then
                txtRowCount.Text = StringsE.TrnFailedAtServer
                Return False
            End If
            txtRowCount.Text = Strings1.RecordUpdated("Account User")

        ElseIf m_Ledger = "PL" Then
            Cursor = Cursors.Wait
            Dim result As Integer

            Dim chann As gartara.IOperations = globals2.ChannelFactoryOp.CreateChannel
            result = chann.SupplierLoginUpdate(m_accountID, txtUserName.Text,
                                               txtPassword.Text, My.Settings.UserID, globals1.m_UserS)
            CType(chann, IChannel).Close()
            Cursor = Cursors.Arrow

            If result = 0 Then
                txtRowCount.Text = StringsE.TrnFailedAtServer
                Return False
            End If
            txtRowCount.Text = Strings1.RecordUpdated("Account User")
        End If

        UserNameT = txtUserName.Text
        passWordT = txtPassword.Text

        Return True
    End Function

#Region "  Update details"

    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        updateDetails()
    End Sub

    ''' <summary>
    ''' Saves edited account details. Login fields are validated first, and only when they differ
    ''' from the last saved values. Then the details are checked and saved, and last of all a
    ''' changed login is saved separately.
    ''' </summary>
    Private Sub updateDetails()

        txtCreditLimit.Background = Brushes.White

        If updateUserDetailsRequired() Then
            If Not validateUserNameUpdate() Then
                Exit Sub
            End If
        End If

        Dim allOK As Boolean = True
        allOK = cmbValidate(cmbType, allOK)
        allOK = cmbValidate(cmbStatus, allOK)
        allOK = cmbValidate(cmbRegion, allOK)
        allOK = cmbValidate(cmbDefaultShipMethod, allOK)
        allOK = cmbValidate(cmbTaxLocation, allOK)
        allOK = txt_ValidateDecimal(txtCreditLimit, allOK)

        txtDiscount.Background = Brushes.White
        ' The discount field is validated only while it is visible.
        If txtDiscount.Visibility = Visibility.Visible Then
            If Not mireto.verifyDecimalPercentage.valid(txtDiscount.Text) Then
                txtDiscount.ToolTip = " Percentage must be between 0 and 100"
                txtDiscount.Background = Brushes.Yellow
                allOK = False
            End If
        End If

        If Not verifyAccNameDB() Then
            allOK = False
        End If
        If allOK = False Then Exit Sub

        Try
            Cursor = Cursors.Wait
            _headerTable.AcceptChanges()

            ' On a failed update the status text is already set. Exit Sub still passes through
            ' Finally, which restores the cursor.
            If Not updateRecordDB(m_accountID) Then
                Exit Sub
            End If

            _headerTable.AcceptChanges()
            _headerTable.AcceptChanges()
            txtRowCount.Text = Strings1.RecordUpdated
            Cursor = Cursors.Arrow
            isUpdated = True

            ' This check runs again here, after the details are saved, so login changes go in a
            ' second call only once the main record update has succeeded.
            If updateUserDetailsRequired() Then
                PassWordUpdateDB()
            End If

            txtAccountID.Background = Brushes.White
            txtAccountName.ToolTip = Nothing
            txtAccountID.ToolTip = Nothing
            txtAccountName.BorderThickness = New Thickness(0)

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
        Finally
            Cursor = Cursors.Arrow
        End Try
    End Sub

    ''' <summary>
    ''' Only checks that the account name is not empty. On failure the ID box is highlighted, and
    ''' the message goes on the name box tooltip and the status line.
    ''' </summary>
    Private Function ValidateAccountNameLength() As Boolean
        txtAccountID.Background = Brushes.White
        txtAccountID.ToolTip = Nothing

        If txtAccountName.Text = "" Then
            txtAccountID.Background = Brushes.Yellow
            txtAccountName.ToolTip = "Account Name must be specified."
            txtRowCount.Text = txtAccountName.ToolTip
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' True when either login field differs from the last saved values. Under Option Compare Text,
    ''' a change that only alters letter case does not count as a change.
    ''' </summary>
    Private Function updateUserDetailsRequired() As Boolean
        If UserNameT <> txtUserName.Text Then Return True
        If passWordT <> txtPassword.Text Then Return True
        Return False
    End Function

#End Region


    ' verify *************************************
    Private Function verifyAccNameDB() As Boolean
        ' After the empty-name check, the name is looked up through the ledger's service. Only the
        ' first returned row is examined: a match on the current account passes, and a match on
        ' another account fails. If m_Ledger is neither code, the table stays empty and the name
        ' is reported as available.
        If Not ValidateAccountNameLength() Then
            Return False
        End If

        Dim dt As New DataTable
        If m_Ledger = "SL" Then
            Dim chann As gartara.ISales = globals3.ChannelFactoryS.CreateChannel
            dt = chann.CustomerNameVerify(txtAccountName.Text, My.Settings.UserID, globals1.m_UserS)
            CType(chann, IChannel).Close()
        ElseIf m_Ledger = "PL" Then
            Dim chann As gartara.IOperations = globals2.ChannelFactoryOp.CreateChannel
            dt = chann.SupplierNameVerify(txtAccountName.Text, My.Settings.UserID, globals1.m_UserS)
            CType(chann, IChannel).Close()
        End If

        If dt.Rows.Count > 0 Then
            If dt.Rows(0).Item("AccountID") <> m_accountID Then
                txtAccountName.ToolTip = "Account name exists: " & dt.Rows(0).Item("AccountName") & " (" & dt.Rows(0).Item("AccountID").ToString & ")"
                txtRowCount.Text = txtAccountName.ToolTip

                Return False
            Else
                txtAccountName.ToolTip = "Account name OK "
                txtRowCount.Text = txtAccountName.ToolTip

                Return True
            End If
        Else
            txtAccountName.ToolTip = "Account Name available"
            txtRowCount.Text = txtAccountName.ToolTip

            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the rows holding the entered username from the customer or supplier lookup. Any
    ''' other ledger code yields an empty table, which validateUserNameUpdate treats as no conflict.
    ''' </summary>
    Private Function verifyUserNameDB() As DataTable
        Dim dt As New DataTable
        If m_Ledger = "SL" Then
            dt = Functions1.CustomerUserNameVerify(txtUserName.Text)
        ElseIf m_Ledger = "PL" Then
            dt = Functions1.SupplierUserNameVerify(txtUserName.Text)
        End If
        Return dt
    End Function

    ' update
    Private Function updateRecordDB(ByVal id As Integer) As Boolean

        ' Sends the edited fields to the service for the given ID. It returns False and sets the
        ' status on a zero result, and True otherwise, including when the ledger is neither code.
        If m_Ledger = "SL" Then
            Dim result As Integer
            Dim chann As gartara.ISales = globals3.ChannelFactoryS.CreateChannel
            ' Whitespace is stripped from the credit limit before it is sent; the discount is sent
            ' only for customers.
            result = chann.CustomerUpdate(id, txtAccountName.Text,
                                           cmbType.SelectedValue,
                                            cmbStatus.SelectedValue, cmbRegion.SelectedValue,
                                            Strings2.StripWhiteSpace(txtCreditLimit.Text), cmbDefaultShipMethod.SelectedValue,
                                            txtTaxNo.Text, cmbTaxLocation.SelectedValue,
                                                   txtDiscount.Text, txtWebsite.Text, chkIsActive.IsChecked, My.Settings.UserID, globals1.m_UserS)
            CType(chann, IChannel).Close()
            If result = 0 Then
                txtRowCount.Text = StringsE.TrnFailedAtServer
                Return False
            End If

        ElseIf m_Ledger = "PL" Then
            Dim result As Integer
            Dim chann As IOperations = globals2.ChannelFactoryOp.CreateChannel
            ' The supplier arguments come in a different order from the customer call: status
            ' before type, and region after tax location, followed by the "update" action.
            result = chann.SupplierUpdate(id, txtAccountName.Text, cmbStatus.SelectedValue, cmbType.SelectedValue,
                                            Strings2.StripWhiteSpace(txtCreditLimit.Text), cmbDefaultShipMethod.SelectedValue,
                                            txtTaxNo.Text, cmbTaxLocation.SelectedValue, cmbRegion.SelectedValue, txtWebsite.Text,
                                            "update", chkIsActive.IsChecked, My.Settings.UserID, globals1.m_UserS)
            CType(chann, IChannel).Close()
            If result = 0 Then
                txtRowCount.Text = StringsE.TrnFailedAtServer
                Return False
            End If
        End If
        Return True
    End Function


End Class
