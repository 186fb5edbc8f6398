' Handles the customer side of an account balance page: finding an account, showing its balance
' header, and adding item lines to a preview grid. Every account search path (refresh, the account
' dialog, typing or picking in cmbSearchIndex) ends in getHdrPlus, which calls getBalance and then
' reloads the selected tab. getBalance keeps dtSearchHistory in most-recent-first order through
' storeSearchValue and removeAccountSearchValue. Item entry (typed, picked, searched or from a
' template) goes through verifyandLoad, which merges repeats or calls loadNewItem and then
' recalculates totals. The shared _dateLoadEnabled flag is set to 0 while the code changes combo
' boxes itself, so their event handlers and verifyandLoad ignore those changes.
Option Compare Text

Imports System.Security
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports gartara
Imports mireto

Imports pelrirex.Strings1
Imports pelrirex.StringsE


Partial Public Class AccountBalancePage
    Inherits System.Windows.Controls.Page

#Region "events"

    ''' <summary>
    ''' Reloads the current account with the date range reset to now. When getSearchIndex returns 0,
    ''' it reloads the first history row, which storeSearchValue always makes the most recently
    ''' found account; otherwise it uses m_accountiD if one is loaded.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        fromDate = Now
        tillDate = Now
        readSpecialDiscount()
        If getSearchIndex() = 0 Then  'account number 
            getHdrPlus(CInt(dtSearchHistory.Rows(0).Item("AccountNo")), "", 0)
        ElseIf m_accountiD > 0 Then
            getHdrPlus(m_accountiD, "", 0)
        ElseIf m_accountiD > 0 Then
            getHdrPlus(0, "", 0)
        End If

    End Sub

    Private Sub btnAccount_Search(sender As Object, e As RoutedEventArgs)
        searchIndex()
    End Sub


    ''' <summary>
    ''' Opens the account index dialog for customers and loads the account it returns. A returned ID
    ''' of 0 means nothing was chosen, so nothing is reloaded.
    ''' </summary>
    Private Sub searchIndex()
        Dim l_frmAccount As AccountIndexDialog
        l_frmAccount = New AccountIndexDialog(CStr(0), -1)
        l_frmAccount.isCustomer = True
        ' Centres the dialog on the primary screen, e.g. a 1080-pixel-high screen and a 400-pixel
        ' dialog give Top = 340.
        l_frmAccount.Top = (SystemParameters.PrimaryScreenHeight - l_frmAccount.Height) / 2
        l_frmAccount.Left = (SystemParameters.PrimaryScreenWidth - l_frmAccount.Width) / 2
        If l_frmAccount.ShowDialog = True Then
            If l_frmAccount.retnAccountID = 0 Then Exit Sub
            cmbSearchIndex.Text = ""  'to trigger a change
            ' Searches by user name (searchCol 2) only when the dialog returned a name and its
            ' user-name box is ticked; otherwise it searches by the returned account number
            ' (searchCol 0).
            If l_frmAccount.retnUserName.Length > 0 And l_frmAccount.chkUserName.IsChecked = True Then  'search by name 
                getHdrPlus(l_frmAccount.retnAccountID, l_frmAccount.retnUserName, 2)
            Else
                getHdrPlus(l_frmAccount.retnAccountID, "", 0)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Whole-number text is treated as an account number (searchCol 0), so "1042" loads account
    ''' 1042; any other text, such as "SMITH", is sent as a display key (searchCol 1).
    ''' </summary>
    Private Sub btnIndexFind_Click(sender As Object, e As RoutedEventArgs)
        If isWholeNumberPlusZero.valid(cmbSearchIndex.Text) = True Then
            getHdrPlus(CInt(cmbSearchIndex.Text), cmbSearchIndex.Text, 0)
        Else
            getHdrPlus(0, cmbSearchIndex.Text, 1)
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Acts only when the user picks from the open drop-down. storeSearchValue changes this combo
    ''' with the flag at 0, so those changes are ignored. SelectedIndex is used directly as a row
    ''' index into dtSearchHistory, so the combo items and the history rows must stay in the same
    ''' order.
    ''' </summary>
    Private Sub cmbSearchIndex_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _dateLoadEnabled = 0 Then e.Handled = True : Exit Sub
        If cmbSearchIndex.IsDropDownOpen = False Then e.Handled = True : Exit Sub
        Dim l_int As Integer
        l_int = cmbSearchIndex.SelectedIndex
        getHdrPlus(CInt(dtSearchHistory.Rows(l_int).Item("AccountNo")), "", 0)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Pressing Enter runs the same number-or-display-key choice as the find button.
    ''' </summary>
    Private Sub cmbSearchIndex_KeyDown(sender As Object, e As KeyEventArgs)
        If _dateLoadEnabled = 0 Then Exit Sub
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            If isWholeNumberPlusZero.valid(cmbSearchIndex.Text) = True Then
                getHdrPlus(CInt(cmbSearchIndex.Text), cmbSearchIndex.Text, 0)
            Else
                getHdrPlus(0, cmbSearchIndex.Text, 1)
            End If
            e.Handled = True
        End If
    End Sub


    ''' <summary>
    ''' Returns False if any step throws, after logging the error. The order matters: the lines are
    ''' cleared and the status set to preview first; getBalance then sets m_accountiD and
    ''' _headerTable; only after that is the selected tab reloaded, so the tab sees the new account.
    ''' </summary>
    Private Function getHdrPlus(ByVal AccountNo As Integer, ByVal DisplayKey As String, ByVal searchCol As Integer) As Boolean
        Try
            dtLines.Clear()
            btnConfirmWorkOrder.IsEnabled = True
            lblStatus.Text = StatusPreview  '"preview"
            getBalance(AccountNo, DisplayKey, False, searchCol)
            Dim l_tabitem As TabItem
            Dim l_ind As String
            ' The selected tab's Name is the key that loadPage uses to decide what to reload.
            l_tabitem = CType(TabControl1.SelectedItem, TabItem)
            l_ind = l_tabitem.Name
            loadPage(l_ind)
        Catch ex As Exception
            ErrorLog.WriteMsg(Title + " , Error  - unable to read account index  ", ex, False)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' searchCol picks the lookup: 0 sends the account number, 1 sends the display key, 2 sends the
    ''' user name as the third argument. Any other value leaves _headerTable as it was. When refresh
    ''' is False, the ID and name colours are reset to their defaults.
    ''' </summary>
    Private Sub getBalance(ByVal AccountNo As Integer, ByVal DisplayKey As String, ByVal refresh As Boolean, ByVal searchCol As Integer)
        Try
            If searchCol = 0 Then 'list by account no
                _headerTable = Functions1.AccountBalance(ReportEnums.Source.Customer, AccountNo.ToString, "")
            ElseIf searchCol = 1 Then 'list by displaykey 
                _headerTable = Functions1.AccountBalance(ReportEnums.Source.Customer, DisplayKey, "")
            ElseIf searchCol = 2 Then 'list by username 
                _headerTable = Functions1.AccountBalance(ReportEnums.Source.Customer, "", DisplayKey)
            End If

            If refresh = False Then
                txtAccountID.Background = Brushes.White
                txtAccountID.Foreground = Brushes.Blue
                txtAccountName.Background = Brushes.White
                txtAccountName.Foreground = Brushes.Black 'setting it to default  
            End If
            txtAccountName.ToolTip = "account name"
            txtUserName.Text = ""
            txtCreditLimit.Text = "0%"
            lblDiscount.Text = CStr(0)
            imgUser.Visibility = Windows.Visibility.Collapsed
            txtCurrencyUpdate.Visibility = Windows.Visibility.Hidden
            imgCurrencyUpdate.Visibility = Windows.Visibility.Hidden
            fromDate = Now
            tillDate = Now
            ' Only exactly one returned row counts as found. A user-name search that matches two
            ' accounts gives a count of 2 and falls into the not-found branch.
            If _headerTable.Rows.Count = 1 Then
                m_accountiD = CInt(_headerTable.Rows(0).Item("AccountID"))
                Dim l_balance_conv As String = "" 'this will contain the conversion rate 
                ' For an account in a currency other than the configured one, " @ " and the GL
                ' rate to two decimals are appended to the balance (a rate of 1.2345 shows as " @
                ' 1.23"). The currency link shows the current rate to five decimals ("@ 1.23450").
                If CInt(_headerTable.Rows(0).Item("CurrencyID")) <> My.Settings.CurrencyID Then
                    Dim l_date As String = " @ "
                    l_balance_conv = l_date & CDec(_headerTable.Rows(0).Item("GLConversionRate")).ToString("N2")
                    imgCurrencyUpdate.Visibility = Windows.Visibility.Visible
                    txtCurrencyUpdate.Visibility = Windows.Visibility.Visible
                    txtCurrencyUpdate.Text = "@ " & CDec(_headerTable.Rows(0).Item("ConversionRate")).ToString("N5")
                End If

                txtBalance.Text = Strings2.BalanceSuffix(_headerTable.Rows(0).Item("CurrencySymbol").ToString, CDec(_headerTable.Rows(0).Item("BalanceValue")), "") & l_balance_conv
                txtBalance.Foreground = Brushes.Black
                txtAccountID.Text = m_accountiD.ToString
                txtAccountName.Text = _headerTable.Rows(0).Item("AccountName").ToString
                ' Moves this account to the top of the search history.
                storeSearchValue(m_accountiD, txtAccountName.Text)
                txtCreditLimit.Text = _headerTable.Rows(0).Item("CurrencySymbol").ToString & CDec(_headerTable.Rows(0).Item("Limit")).ToString("N2")
                lblDiscount.Text = CDec(_headerTable.Rows(0).Item("Discount")).ToString("N2") & "%"
                txtBalance.ToolTip = "Balance"
                ' Existing preview lines are kept only while chkPreview is ticked.
                If chkPreview.IsChecked = False Then dtLines.Clear()
                ' UserName can be DBNull. The tooltip is set whenever it is not null, but the user
                ' icon and text appear only when the name is non-empty.
                If IsDBNull(_headerTable.Rows(0).Item("UserName")) = False Then
                    txtAccountName.ToolTip = "username: " & _headerTable.Rows(0).Item("UserName").ToString
                    If _headerTable.Rows(0).Item("UserName").ToString.Length > 0 Then
                        imgUser.Visibility = Windows.Visibility.Visible
                        txtUserName.Text = _headerTable.Rows(0).Item("UserName").ToString
                    End If

                End If

                ' Inactive accounts are marked with a yellow account-number box and a different
                ' tooltip.
                If CBool(_headerTable.Rows(0).Item("IsActive")) = True Then
                    txtAccountID.Background = Brushes.White
                    txtAccountID.ToolTip = "Account No"
                Else
                    txtAccountID.Background = Brushes.Yellow
                    txtAccountID.ToolTip = "Account No inactive"
                    txtAccountName.Text = txtAccountName.Text
                End If

                ' Copies the header into the import fields before loadImportAddresses runs, so it
                ' has the current account values.
                txtAccountNameImport.Text = _headerTable.Rows(0).Item("AccountName").ToString
                txtUserNameImport.Text = _headerTable.Rows(0).Item("UserName").ToString
                txtAccountNoImport.Text = m_accountiD.ToString
                loadImportAddresses()

                lblStatus.Text = RecordFound '"record found"
            Else
                ' The flag is off while the searched number is dropped from history, so the combo
                ' update does not start another lookup. For display-key and user-name searches
                ' AccountNo is 0.
                _dateLoadEnabled = 0
                removeAccountSearchValue(AccountNo)
                _dateLoadEnabled = 1
                txtBalance.Text = "Balance not found"
                m_accountiD = 0
                ' Shows what the user searched for. For searches from the dialog DisplayKey is "",
                ' so the box is left blank.
                txtAccountID.Text = DisplayKey
                txtAccountID.Background = Brushes.Yellow
                txtAccountName.Text = RecordNotFound ' "record not found"
                lblStatus.Text = RecordNotFound '"record not found"
                txtInvoiceAddress.Text = ""
                txtShipAddress.Text = ""
                _toAddressTable.Clear()
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(Title + " , Error  - unable to get balance ", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the currency page. KeepAlive = True keeps this page instance in the navigation
    ''' journal, so its state is still there on Back. DarkRed marks the link as visited.
    ''' </summary>
    Private Sub MouseUp_HyperLinkCurrencyUpdate(sender As Object, e As MouseButtonEventArgs)
        Dim l_txt As TextBlock
        Dim l_navigation As System.Windows.Navigation.NavigationService
        l_txt = CType(e.Source, TextBlock)
        KeepAlive = True
        Dim l_sio As CurrencyPage
        l_navigation = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        l_sio = New CurrencyPage()
        l_navigation.Navigate(l_sio)
        l_txt.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Removes any existing entries for the account, then inserts it at row 0, which gives
    ''' most-recent-first order. The flag stays at 0 until the combo text has been reset, so the
    ''' selection and key handlers ignore these changes.
    ''' </summary>
    Private Sub storeSearchValue(ByVal AccountNo As Integer, ByVal AccountName As String)
        _dateLoadEnabled = 0
        removeAccountSearchValue(AccountNo)
        Dim l_dr As DataRow
        l_dr = dtSearchHistory.NewRow
        l_dr("Name") = AccountName
        l_dr("AccountNo") = AccountNo
        dtSearchHistory.Rows.InsertAt(l_dr, 0)
        dtSearchHistory.AcceptChanges()
        cmbSearchIndex.Text = ""
        cmbSearchIndex.Text = "" 'trigger change in index and set account no
        _dateLoadEnabled = 1
    End Sub

    ''' <summary>
    ''' Deletes the first row whose AccountNo is null or equal to AccountNo. AcceptChanges removes
    ''' that row at once, which shifts the indexes, so the loop stops and the method calls itself to
    ''' scan again. Example: history [5,7,5] with 5 becomes [7,5], then [7], and the third pass
    ''' finds nothing. The method always returns True.
    ''' </summary>
    Private Function removeAccountSearchValue(ByVal AccountNo As Integer) As Boolean
        Dim l_ind As Integer
        For l_ind = 0 To dtSearchHistory.Rows.Count - 1
            If IsDBNull(dtSearchHistory.Rows(l_ind).Item("AccountNo")) = True Then
                dtSearchHistory.Rows(l_ind).Delete()
                dtSearchHistory.AcceptChanges()
                removeAccountSearchValue(AccountNo)
                Exit For
            ElseIf CInt(dtSearchHistory.Rows(l_ind).Item("AccountNo")) = AccountNo Then
                dtSearchHistory.Rows(l_ind).Delete()
                dtSearchHistory.AcceptChanges()
                removeAccountSearchValue(AccountNo)
                Exit For
            End If
        Next
        Return True
    End Function

    Private Sub clearData()
        dtLines.Clear()
    End Sub


    ''' <summary>
    ''' Underlines a link-style TextBlock while the mouse is over it; the leave handler removes the
    ''' underline.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim l_txt As TextBlock
        l_txt = CType(e.Source, TextBlock)
        l_txt.TextDecorations = System.Windows.TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim l_txt As TextBlock
        l_txt = CType(e.Source, TextBlock)
        l_txt.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' The account number is read from the clicked TextBlock's text and opened in the account page
    ''' with "SL".
    ''' </summary>
    Private Sub MouseUp_NavAccountEdit(sender As Object, e As MouseButtonEventArgs)
        Dim l_AccountNo As Integer
        Dim l_txt As TextBlock
        l_txt = CType(e.Source, TextBlock)
        l_AccountNo = CInt(l_txt.Text)
        KeepAlive = True
        Dim l_sio As AccountPage
        Dim l_navigation As System.Windows.Navigation.NavigationService
        l_navigation = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        l_sio = New AccountPage("SL", l_AccountNo)
        l_navigation.Navigate(l_sio)
        l_txt.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Opens the transactions for the currently loaded account and marks the balance as visited.
    ''' </summary>
    Private Sub MouseUp_HyperLinkSLAccountIDTransactions(sender As Object, e As MouseButtonEventArgs)
        KeepAlive = True
        Dim l_sio As AccountTransactionsPage
        Dim l_navigation As System.Windows.Navigation.NavigationService
        l_navigation = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        l_sio = New AccountTransactionsPage("SL", m_accountiD)
        l_navigation.Navigate(l_sio)
        txtBalance.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub


    Private Sub btnAccountModify_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = True
        Dim l_sio As AccountPage
        Dim l_navigation As System.Windows.Navigation.NavigationService
        l_navigation = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        l_sio = New AccountPage("SL", m_accountiD)
        l_navigation.Navigate(l_sio)
        txtBalance.Foreground = Brushes.DarkRed
        e.Handled = True

    End Sub

    ''' <summary>
    ''' KeepAlive = False means this page is not kept in the journal, so going back creates a fresh
    ''' page; m_accountiD is cleared before a new account is opened.
    ''' </summary>
    Private Sub btnAccountNew_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        m_accountiD = 0 'set to zero
        Dim l_sio As AccountPage
        Dim l_navigation As System.Windows.Navigation.NavigationService
        l_navigation = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        l_sio = New AccountPage("SL", 0)
        l_navigation.Navigate(l_sio)
        txtBalance.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Searches the cached customer attributes table in order and returns the Type of the first
    ''' matching TypeID. If none matches, it returns the StatusPreview text.
    ''' </summary>
    Private Function getPriceType(ByVal TypeID As Integer) As String
        Dim l_ind As Integer
        For l_ind = 0 To AttributeCache.CustomerAttributes.Tables(0).Rows.Count - 1
            If TypeID = CInt(AttributeCache.CustomerAttributes.Tables(0).Rows(l_ind).Item("TypeID")) Then
                Return AttributeCache.CustomerAttributes.Tables(0).Rows(l_ind).Item("Type").ToString
            End If
        Next
        Return StatusPreview
    End Function

#End Region

#Region "lines"
    ''' <summary>
    ''' Fills the template combo from the sales service, with QuotationID as the selected value. The
    ''' channel is closed on success and aborted on failure, and the cursor is restored on both
    ''' paths.
    ''' </summary>
    Private Sub loadTemplateIndex()
        Dim proxy As ISales = Nothing
        Try
            Me.Cursor = Cursors.Wait
            Dim l_sg As serviceDataContracts.glData
            l_sg = New serviceDataContracts.glData
            l_sg.fromDate = Now
            l_sg.tillDate = Now
            proxy = ChannelFactoryS.CreateChannel
            cmbTemplate.SelectedValuePath = "QuotationID"
            cmbTemplate.ItemsSource = proxy.QuotationHdrs(l_sg, ReportEnums.Quotations.Templates, -99, 0, My.Settings.UserID, m_UserS).DefaultView
            CType(proxy, IClientChannel).Close()
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            If proxy IsNot Nothing Then CType(proxy, IClientChannel).Abort()
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(UnableToLoad(Title, "Templates"), ex, False)
        End Try

    End Sub


    Private Sub btnLoadTemplateGo_Click(sender As Object, e As RoutedEventArgs)
        loadTemplateItems()
    End Sub
    ''' <summary>
    ''' Ignores selection changes made while the flag is 0.
    ''' </summary>
    Private Sub cmbTemplate_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _dateLoadEnabled = 0 Then Exit Sub
        loadTemplateItems()
        e.Handled = True
    End Sub


    Private Sub btnTemplateIndex_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = True
        Dim l_page As TemplateIndexPage
        Dim l_navigation As System.Windows.Navigation.NavigationService
        l_navigation = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        l_page = New TemplateIndexPage(ReportEnums.Quotations.Templates)
        l_navigation.Navigate(l_page)
    End Sub




    ''' <summary>
    ''' Loads each template line through verifyandLoad in quotation mode, which skips merging,
    ''' history and totals. Line positions and totals are then updated once at the end. Template
    ''' prices are converted with the account's rate: UnitPrice 10.00 with ConversionRate 1.25
    ''' becomes 12.50. This needs an account to be loaded in _headerTable.
    ''' </summary>
    Private Sub loadTemplateItems()
        Try
            If cmbTemplate.SelectedIndex < 0 Then Exit Sub
            Me.Cursor = Cursors.Wait
            Dim dt As DataTable
            dt = New DataTable
            dt = getQuoteLines(CInt(cmbTemplate.SelectedValue))
            Dim l_ind As Integer
            For l_ind = 0 To dt.Rows.Count - 1
                ' The row count is taken before loading because verifyandLoad also returns True
                ' when several items match and none is added. Template values are written only
                ' when a row was actually added, and they go to row 0.
                Dim l_count As Integer = dtLines.Rows.Count
                If verifyandLoad(dt.Rows(l_ind).Item("ItemNumber").ToString, True) = True AndAlso dtLines.Rows.Count > l_count Then
                    dtLines.Rows(0).Item("Quantity") = dt.Rows(l_ind).Item("Quantity")
                    dtLines.Rows(0).Item("UnitPrice") = CDec(dt.Rows(l_ind).Item("UnitPrice")) * CDec(_headerTable.Rows(0).Item("ConversionRate"))
                    dtLines.Rows(0).Item("PriceType") = "Template"
                    dtLines.Rows(0).Item("Unit") = dt.Rows(l_ind).Item("Unit")
                    dtLines.Rows(0).Item("uomID") = dt.Rows(l_ind).Item("uomID")
                    dtLines.Rows(0).Item("uomMultiple") = dt.Rows(l_ind).Item("uomMultiple")
                End If
            Next
            setLineEditTextPositions()
            findTotalValue()
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(UnableToLoad(Title, "Template Items"), ex, False)
        End Try

    End Sub
    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        If cmbNewItem.Text = "" Then Exit Sub
        verifyandLoad(cmbNewItem.Text, False)
        cmbNewItem.Focus()
    End Sub
    ''' <summary>
    ''' Uses a Windows Forms search dialog, so the result is checked against the Forms DialogResult
    ''' and the form is disposed after use.
    ''' </summary>
    Private Sub btnFindItem_click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim l_frm As frmInvSearch1
        l_frm = New frmInvSearch1
        l_frm.ShowDialog()
        If l_frm.DialogResult = System.Windows.Forms.DialogResult.OK Then
            verifyandLoad(l_frm.findItem, False)
        End If
        l_frm.Dispose()
        cmbNewItem.Focus()
    End Sub
    Private Sub btnRefreshPreview_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        findTotalValue()
    End Sub
    Private Sub cmbNewItem_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        If e.AddedItems.Count > 0 Then
            verifyandLoad(e.AddedItems.Item(0).ToString, False)
        End If
        cmbNewItem.Focus()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Clears the typed text after loading so the next item number can be entered.
    ''' </summary>
    Private Sub cmbNewItem_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            If cmbNewItem.Text = "" Then Exit Sub
            verifyandLoad(cmbNewItem.Text, False)
            cmbNewItem.Text = ""
            cmbNewItem.Focus()
            e.Handled = True
        End If
    End Sub


    ''' <summary>
    ''' Looks up the exact item header first and falls back to a broader item search. It returns
    ''' False when the flag is 0 or nothing matches. It still returns True after a logged exception,
    ''' and when several items match without any line being loaded.
    ''' </summary>
    Private Function verifyandLoad(ByVal ItemNo As String, ByVal isQuotation As Boolean) As Boolean
        Try
            If _dateLoadEnabled = 0 Then Return False
            Dim dt As New DataTable
            dt.MinimumCapacity = 1
            dt = Functions1.ItemHeader(ItemNo, False).Copy
            If dt.Rows.Count = 0 Then
                cmbNewItem.Focus()
                dt = Functions1.ItemSearch(ItemNo).Copy
            End If
            If dt.Rows.Count = 0 Then
                Return False
            End If
            ' For direct entry, a repeat of an existing line raises its quantity instead of adding
            ' a row. The check compares the typed text, not the resolved item number.
            If isQuotation = False AndAlso PreviewAddtoPreviousItem(ItemNo) = True Then Return True
            ' A line is added only when the search resolves to exactly one item.
            If dt.Rows.Count = 1 Then
                loadNewItem(dt.Rows(0).Item("ItemNumber").ToString, dt.Rows(0).Item("ItemDesc").ToString, dt.Rows(0).Item("Unit").ToString, CBool(dt.Rows(0).Item("Discontinued")), CBool(dt.Rows(0).Item("NonStock")), CInt(dt.Rows(0).Item("DefaultLeadTime")), isQuotation, CInt(dt.Rows(0).Item("uomID")))
                ItemNo = dt.Rows(0).Item("ItemNumber").ToString
            End If
            ' Outside quotation mode, the first match moves to the top of the item list with the
            ' flag off, and the totals are recalculated.
            If isQuotation = False Then
                _dateLoadEnabled = 0
                removeItemSearchValue(dt.Rows(0).Item("ItemNumber").ToString)
                cmbNewItem.Items.Insert(0, dt.Rows(0).Item("ItemNumber").ToString) 'add to list if possible
                _dateLoadEnabled = 1
                setLineEditTextPositions()
                findTotalValue()       'refreshes the totals for stock value per line of product 
                cmbNewItem.Focus()
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Title, "Item Header"), ex, False)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Option Compare Text makes this item-number match case-insensitive, so "ab12" matches "AB12".
    ''' A match adds 1 to the quantity (3 becomes 4) and moves the item to the top of the item list.
    ''' </summary>
    Private Function PreviewAddtoPreviousItem(ByVal itemno As String) As Boolean
        Dim l_ind As Integer
        For l_ind = 0 To dtLines.Rows.Count - 1
            If itemno = dtLines.Rows(l_ind).Item("ItemNumber").ToString Then
                dtLines.Rows(l_ind).Item("Quantity") = 1 + CInt(dtLines.Rows(l_ind).Item("Quantity"))
                _dateLoadEnabled = 0
                removeItemSearchValue(itemno)
                cmbNewItem.Items.Insert(0, itemno) 'add to list if possible
                _dateLoadEnabled = 1
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Opens the item details page for the clicked item number and keeps this page alive for Back.
    ''' </summary>
    Private Sub MouseUp_HyperLinkItemNumber(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim l_txt As TextBlock
        Dim l_navigation As System.Windows.Navigation.NavigationService
        l_txt = CType(e.Source, TextBlock)
        l_navigation = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim l_sio As ItemDetailsPage
        l_sio = New ItemDetailsPage(l_txt.Text)
        l_navigation.Navigate(l_sio)
        l_txt.Foreground = Brushes.DarkRed
    End Sub
    ''' <summary>
    ''' The price is chosen for the grid's selected row, not for the clicked text, so the click must
    ''' also select that row.
    ''' </summary>
    Private Sub MouseUp_HyperLinkPriceType(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim l_txt As TextBlock
        l_txt = CType(e.Source, TextBlock)
        Dim l_drv As DataRowView
        l_drv = CType(DataGridPreview.SelectedItem, DataRowView)
        GetItemSalesPrice(l_drv.Item("ItemNumber").ToString)
        l_txt.Foreground = Brushes.DarkRed
    End Sub
    ''' <summary>
    ''' Does nothing without a loaded account. The price dialog gets the account's currency symbol,
    ''' rate, account ID and the item. The chosen price is applied only if unitConversion accepts
    ''' the dialog's unit.
    ''' </summary>
    Private Sub GetItemSalesPrice(ByVal ItemNo As String)
        If _headerTable.Rows.Count = 0 Then Exit Sub
        Dim l_Frm As soe_item_price_sel_dlg
        l_Frm = New soe_item_price_sel_dlg(_headerTable.Rows(0).Item("CurrencySymbol").ToString, CDec(_headerTable.Rows(0).Item("ConversionRate")), m_accountiD, ItemNo)
        l_Frm.Top = (SystemParameters.PrimaryScreenHeight - l_Frm.Height) / 2
        l_Frm.Left = (SystemParameters.PrimaryScreenWidth - l_Frm.Width) / 2
        If l_Frm.ShowDialog = True Then
            Dim l_drv As DataRowView
            l_drv = CType(DataGridPreview.SelectedItem, DataRowView)
            If unitConversion(l_drv, l_Frm.uomID, l_Frm.uomMultiple, l_Frm.Unit) = False Then Exit Sub
            l_drv.Item("PriceType") = l_Frm.PriceType
            l_drv.Item("UnitPrice") = l_Frm.UnitPrice
            l_drv.Item("ContractNo") = l_Frm.ContractNo
            ' If the quantity is below the chosen price's minimum, the user is asked to raise it,
            ' e.g. "from 2 to 5". Cancel keeps 2, but the new price stays applied.
            If CInt(l_drv.Item("Quantity")) < l_Frm.MinQty Then
                Dim l_int As Integer
                l_int = CInt(l_drv.Item("Quantity"))
                Dim l_res As MessageBoxResult
                l_res = MessageBox.Show("Quantity increase required from " & l_int.ToString & " to " & l_Frm.MinQty.ToString, "Sale Price Adjustment", MessageBoxButton.OKCancel, MessageBoxImage.Question)
                If l_res = MessageBoxResult.OK Then
                    l_drv.Item("Quantity") = l_Frm.MinQty
                End If
            End If
            ' EndEdit commits the row edits before the totals are recalculated.
            l_drv.EndEdit()
            findTotalValue()
        End If
    End Sub

#End Region


End Class
