' Lets the user look up a customer or supplier account, pick one, and hand its number, name, user
' name and currency back through the public retn fields. On load it fills the search combo with a
' recent-account history read from an XML file and sets the user-name checkbox from the registry,
' then runs findIndex once. Typing Enter, the find button, the checkbox and picking a history
' entry all call findIndex again. Each search with results moves its first hit to the top of the
' history, and lf stays 0 during such changes so the combo's selection handler ignores them.
' Unloading writes the history and checkbox state back.
Option Compare Text
Imports mireto
Imports pelrirex
Imports valrevio.settings
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Partial Public Class AccountIndexDialog
    Inherits System.Windows.Window

    ''' <summary>
    ''' Re-entry guard: while 0, cmbSearchIndex_SelectionChanged returns at once, so filling or
    ''' reordering the history combo does not start another search.
    ''' </summary>
    Dim lf As Int32
    Public isCustomer As Boolean = True
    Public retnAccountID As Integer
    Dim m_inputSearchStr As String = ""
    ''' <summary>
    ''' -1 means the checkbox state comes from the registry in Page_Loaded; 0 or 1 forces it
    ''' unchecked or checked and skips the registry read.
    ''' </summary>
    Dim m_searchByUserName As Integer = -1
    Public retnAccountName As String
    Public retnCurrencySymbol As String
    Public retnCurrencyID As Integer
    Public retnUserName As String
    Public retnSearchMode As Integer = 0
    ''' <summary>
    ''' Current search results bound to IndexListView; btnOK_Click reads the chosen row from here by
    ''' position.
    ''' </summary>
    Dim dtIndex As System.Data.DataTable = New System.Data.DataTable()
    ''' <summary>
    ''' Recent accounts, newest first, with AccountNo and Name columns; it is the combo's item
    ''' source and is saved to XML on unload.
    ''' </summary>
    Dim dtSearchHistory As System.Data.DataTable = New System.Data.DataTable("search")

    Public Sub New(ByVal AccountSearch As String, Optional ByVal searchByUserName As Integer = -1)

        InitializeComponent()
        m_searchByUserName = searchByUserName

        If searchByUserName = 0 Then
            chkUserName.IsChecked = False
        ElseIf searchByUserName = 1 Then
            chkUserName.IsChecked = True
        End If
        m_inputSearchStr = AccountSearch
    End Sub


    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try

            ' Held at 0 so binding the history in loadOEStat99 cannot trigger a search before the
            ' initial one below.
            lf = 0
            loadOEStat99()

            If m_searchByUserName = -1 Then
                ' The subkey is named from the window name plus True or False for customer or
                ' supplier. The value is stored as the text "True" or "False", and a missing value
                ' defaults to 0, which converts to False.
                Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & "_" & isCustomer.ToString(), True)
                If key IsNot Nothing Then
                    chkUserName.IsChecked = Convert.ToBoolean(key.GetValue("username", 0))
                    key.Close()
                End If
            End If

            ' Falls back to "0" when there is no history; otherwise the newest history entry's
            ' account number is the default search.
            Dim inputSearchStr = "0"
            If cmbSearchIndex.Items.Count > 0 Then
                Dim firstItem As System.Data.DataRowView = TryCast(cmbSearchIndex.Items(0), System.Data.DataRowView)
                If firstItem IsNot Nothing Then
                    inputSearchStr = firstItem("AccountNo").ToString()
                Else
                    inputSearchStr = cmbSearchIndex.Items(0).ToString()
                End If
            End If

            ' Input that isWholeNumberPlusZero.valid accepts turns off user-name mode, so
            ' findIndex picks the account-number branch.
            If isWholeNumberPlusZero.valid(m_inputSearchStr) Then
                chkUserName.IsChecked = False
                inputSearchStr = m_inputSearchStr
            End If

            ' Any non-empty input beats the history default. For example, with history headed by
            ' 57 and input "smith", the search is "smith"; with empty input it is "57".
            If m_inputSearchStr.Length > 0 Then
                inputSearchStr = m_inputSearchStr
            End If

            findIndex(inputSearchStr)
            If isCustomer = True Then
                Me.Title = "Customer Accounts"
            Else
                Me.Title = "Supplier Accounts"
            End If

            cmbSearchIndex.Focus()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub

    Private Sub setAttributes()

    End Sub
    Private Sub loadOEStat99()

        Try
            dtSearchHistory.Clear()
            ' The schema is rebuilt before ReadXml so saved rows load into typed AccountNo and
            ' Name columns.
            dtSearchHistory.Columns.Clear()
            dtSearchHistory.Columns.Add("AccountNo", GetType(Integer))
            dtSearchHistory.Columns.Add("Name", GetType(String))
            ' Makes SelectedValue the account number, which cmbSearchIndex_SelectionChanged passes
            ' to findIndex.
            cmbSearchIndex.SelectedValuePath = "AccountNo"


            Dim indexFile As String = System.IO.Path.Combine(filepaths.LocalUserProgramData(), Me.Name & "_" & isCustomer.ToString() & "_search.xml")


            If My.Computer.FileSystem.FileExists(indexFile) Then

                dtSearchHistory.ReadXml(indexFile)
                cmbSearchIndex.ItemsSource = dtSearchHistory.DefaultView
            Else

                cmbSearchIndex.ItemsSource = dtSearchHistory.DefaultView
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadSavedIndexFile(Title), ex, False)
        End Try
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' Copies whatever dtIndex holds, including the added Balance column.
        Windows.Clipboard.SetDataObject(Strings2.TableToString(dtIndex, True), True)
    End Sub


    Private Sub chkUserName_Click(sender As Object, e As RoutedEventArgs)
        findIndex(cmbSearchIndex.Text)
    End Sub

    Private Sub chkgetFullList_Click(sender As Object, e As RoutedEventArgs)


        If chkList.IsChecked = True Then

            If isCustomer Then
                ' The full list comes from AttributeCache instead of a search, and nothing is
                ' added to the history.
                dtIndex = AttributeCache.CustomerAccountIndex_Simple()

            Else
                dtIndex = AttributeCache.SupplierAccountIndex_Simple()
            End If

            ' The column check means Balance is added and filled only once per table, even if the
            ' same table comes back again.
            If Not dtIndex.Columns.Contains("Balance") Then
                dtIndex.Columns.Add("Balance", GetType(String))


                For Each dr As DataRow In dtIndex.Rows

                    dr("Balance") =
                        Strings2.BalanceSuffix(dr("CurrencySymbol").ToString, Convert.ToDecimal(dr("BalanceValue")), "")
                Next

            End If

            dtIndex.AcceptChanges()

            IndexListView.ItemsSource = dtIndex.DefaultView
            txtCaptionText.Text = Strings1.RecordsFound(dtIndex.Rows.Count)
        Else
            Dim searchINPUT = "0"
            If cmbSearchIndex.Items.Count > 0 Then
                Dim firstItem As System.Data.DataRowView = TryCast(cmbSearchIndex.Items(0), System.Data.DataRowView)
                If firstItem IsNot Nothing Then
                    searchINPUT = firstItem("AccountNo").ToString()
                Else
                    searchINPUT = cmbSearchIndex.Items(0).ToString()
                End If
            End If
            ' The history holds account numbers, so user-name mode is bypassed here.
            findIndex(searchINPUT, False)

        End If

    End Sub

    Private Sub cmbSearchIndex_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub


        ' allowUserName is False because a history entry's value is an account number, not a user
        ' name.
        findIndex(cmbSearchIndex.SelectedValue, False)

        e.Handled = True
    End Sub
    Private Sub btnIndexFind_Click(sender As Object, e As RoutedEventArgs)


        findIndex(cmbSearchIndex.Text)
        ' Clears the selection so a stale position cannot be used as a row index into the new
        ' dtIndex.
        IndexListView.SelectedIndex = -1
        e.Handled = True
    End Sub


    Private Sub cmbSearchIndex_Keydown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            findIndex(cmbSearchIndex.Text)
            e.Handled = True
        End If
    End Sub


    Private Sub cmbAccountIDs_IndexChanged()

        Me.Cursor = Cursors.Wait


        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Chooses search mode 2, 1 or 0, copies the result into dtIndex, records the first hit in the
    ''' history, adds a formatted Balance column, then rebinds the list and the record count.
    ''' </summary>
    Private Sub findIndex(ByVal FindString As String, Optional ByVal allowUserName As Boolean = True)

        Try
            Me.Cursor = Cursors.Wait


            ' The user-name checkbox takes priority unless allowUserName is False, as for history
            ' entries, which hold account numbers. Otherwise non-numeric text searches by name
            ' (mode 1) and whole numbers search by account number (mode 0).
            If allowUserName AndAlso chkUserName.IsChecked Then
                If isCustomer Then
                    dtIndex = Functions1.CustomerIndexFind("", 2, FindString, True, True).Copy
                Else
                    dtIndex = Functions1.SupplierIndexFind("", 2, FindString, True, True).Copy
                End If
            ElseIf Not isWholeNumberPlusZero.valid(FindString) Then

                If isCustomer Then
                    dtIndex = Functions1.CustomerIndexFind("", 1, FindString, True, True).Copy
                Else
                    dtIndex = Functions1.SupplierIndexFind("", 1, FindString, True, True).Copy
                End If

            Else

                If isCustomer Then
                    dtIndex = Functions1.CustomerIndexFind("", 0, FindString, True, True).Copy
                Else
                    dtIndex = Functions1.SupplierIndexFind("", 0, FindString, True, True).Copy
                End If
            End If

            ' An empty result leaves the history alone but is still bound below, so the list and
            ' the count show zero.
            If dtIndex.Rows.Count > 0 Then
                lf = 0
                ' Only the first row goes to the history; lf is 0 so the combo changes this causes
                ' do not search again.
                storeSearchValue(CInt(dtIndex.Rows(0)("AccountNo")), CStr(dtIndex.Rows(0)("Name")))
                If Not dtIndex.Columns.Contains("Balance") Then
                    dtIndex.Columns.Add("Balance", GetType(String))
                    For Each dr As DataRow In dtIndex.Rows
                        ' Needs CurrencySymbol and BalanceValue in every result row; the text
                        ' comes from Strings2.BalanceSuffix.
                        dr("Balance") =
                           Strings2.BalanceSuffix(dr("CurrencySymbol").ToString, Convert.ToDecimal(dr("BalanceValue")), "")
                    Next
                    dtIndex.AcceptChanges()
                End If
                lf = 1
            End If

            IndexListView.ItemsSource = dtIndex.DefaultView


            txtCaptionText.Text = Strings1.RecordsFound(dtIndex.Rows.Count)
            Me.Cursor = Cursors.Arrow
            ' Reset on both the success and the error path, so a failed search does not leave the
            ' combo handler turned off.
            lf = 1
        Catch ex As Exception
            Dim failString As String = Me.Title & " , Error  - unable to find value "
            ErrorLog.WriteMsg(failString, ex, False)
            Me.Cursor = Cursors.Arrow
            lf = 1
        End Try


    End Sub

    ''' <summary>
    ''' Moves an account to the top of the history: it removes any earlier entry for it, then
    ''' inserts a new row at index 0, so no account appears twice.
    ''' </summary>
    Private Sub storeSearchValue(AccountNo As Integer, AccountName As String)

        lf = 0
        removeAccountSearchValue(AccountNo)
        Dim r As DataRow = dtSearchHistory.NewRow
        r("Name") = AccountName
        r("AccountNo") = AccountNo
        dtSearchHistory.Rows.InsertAt(r, 0)

        dtSearchHistory.AcceptChanges()
        cmbSearchIndex.Text = ""
        cmbSearchIndex.Text = ""
        lf = 1
    End Sub

    ''' <summary>
    ''' Delete followed by AcceptChanges removes the row and shifts the later indexes, so after each
    ''' removal the scan starts over recursively. Rows with a null AccountNo are dropped too. For
    ''' example, [57, null, 12] with AccountNo 12 becomes [57]. The result is always True.
    ''' </summary>
    Private Function removeAccountSearchValue(AccountNo As Integer) As Boolean
        For i As Integer = 0 To dtSearchHistory.Rows.Count - 1
            If IsDBNull(dtSearchHistory.Rows(i)("AccountNo")) Then
                dtSearchHistory.Rows(i).Delete()
                dtSearchHistory.AcceptChanges()
                removeAccountSearchValue(AccountNo)
                Exit For
            ElseIf dtSearchHistory.Rows(i)("AccountNo") = AccountNo Then
                dtSearchHistory.Rows(i).Delete()
                dtSearchHistory.AcceptChanges()
                removeAccountSearchValue(AccountNo)
                Exit For
            End If
        Next
        Return True
    End Function
    Private Sub ListBox1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)

        e.Handled = True
    End Sub
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)


        savePosition()
    End Sub

    Private Sub savePosition()

        ' Persists the history to the same file that loadOEStat99 reads.
        saveSearchIndexTable(dtSearchHistory, System.IO.Path.Combine(filepaths.LocalUserProgramData(), Me.Name & "_" & isCustomer.ToString() & "_search.xml"))

        Try
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & "_" & isCustomer.ToString(), True)
            If key IsNot Nothing Then
                key.SetValue("username", chkUserName.IsChecked.ToString)
                key.Close()
            Else
                ' When the subkey is missing it is created under HKCU\Software with the same name
                ' that Page_Loaded opens. Any registry error is swallowed.
                Dim key1 As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim key2 As RegistryKey = key1.CreateSubKey("Beltevex")
                Dim key3 As RegistryKey = key2.CreateSubKey(Me.Name & "_" & isCustomer.ToString())
                key3.SetValue("username", chkUserName.IsChecked.ToString)
                key3.Close()
                key2.Close()
                key1.Close()
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        Dim y As Integer = IndexListView.SelectedIndex
        If y >= 0 Then


            ' A null user name becomes "" so the CStr conversion below succeeds.
            If IsDBNull(dtIndex.Rows(y)("UserName")) Then dtIndex.Rows(y)("UserName") = ""
            retnAccountID = CInt(dtIndex.Rows(y)("AccountNo"))
            retnAccountName = CStr(dtIndex.Rows(y)("Name"))
            retnUserName = CStr(dtIndex.Rows(y)("UserName"))
            retnCurrencySymbol = CStr(dtIndex.Rows(y)("CurrencySymbol"))
            retnCurrencyID = CInt(dtIndex.Rows(y)("CurrencyID"))
            lf = 0
            ' Confirming a row also moves it to the top of the history.
            storeSearchValue(CInt(dtIndex.Rows(y)("AccountNo")), CStr(dtIndex.Rows(y)("Name")))
            lf = 1
        Else
            retnAccountID = 0
            MessageBox.Show("No record selected", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
        End If

        ' Set to True in both branches, so a retnAccountID of 0 is what marks that no row was
        ' chosen.
        Me.DialogResult = True

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)

        retnAccountID = 0
        retnAccountName = ""
        retnUserName = ""
        ' Cancel returns the default currency from settings instead of leaving the fields unset.
        retnCurrencySymbol = My.Settings.CurrencySymbol
        retnCurrencyID = My.Settings.CurrencyID
        Me.DialogResult = False
    End Sub

End Class
