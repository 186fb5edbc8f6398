' Provides an admin page for general-ledger attribute lists, with tabs for account types, payment
' types, transaction types and GL defaults that all share one list box, ListBox1. Selecting a tab
' calls loadPage, which fetches data from the IAccounts service and re-binds ListBox1 with that
' tab's template, value path and header. Payment and transaction types both come from the same
' server table, split by its CanDelete flag into the shared dtTrnTypes. Only payment types can be
' added, edited or deleted, and every change reloads the list from the server. Option Compare Text
' makes the = and Select Case string comparisons below case-insensitive, including the tab-name
' matches.
Option Compare Text
Imports System.Data.SqlClient
Imports System.Security.Permissions
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports gartara
Imports pelrirex
Imports pelrirex.StringsE
Imports pelrirex.Strings1
Imports mireto
Imports mireto.sysadmin
Imports mireto.Act_Callerv2

Public Class AccountAttributesPage

    ''' <summary>
    ''' Each of the three tables holds the last result loaded for its tab; ListBox1 binds to its
    ''' DefaultView, so replacing a table needs a re-bind.
    ''' </summary>
    Dim dtAccountType As New DataTable
    Dim dtTrnTypes As New DataTable
    Dim dtGLDefaults As New DataTable
    ''' <summary>
    ''' Stays 0, the Integer default, until Page_Loaded sets it to 1, so tab selection changes
    ''' raised before the page has loaded are ignored.
    ''' </summary>
    Dim lf As Integer

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        statBarSettings()
        ' Set before the first load so that later tab switches in TabControl1_SelectionChanged
        ' reload the list.
        lf = 1

        Dim oSelectedTabItm As TabItem
        oSelectedTabItm = CType(TabControl1.SelectedItem, TabItem)
        loadPage(oSelectedTabItm.Name.ToString)

    End Sub


    Private Sub statBarSettings()

    End Sub

    ''' <summary>
    ''' Returns to the previous page when there is one; otherwise it opens a new DashboardPage.
    ''' </summary>
    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim oHomePage As New DashboardPage
            NavigationService.GetNavigationService(Me).Navigate(oHomePage)
        End If
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        System.Windows.Application.Current.Shutdown()
    End Sub

    Private Sub mnuAdminHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub


    Private Sub mnuAdminAbout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim oAbout As New frmAbout
        oAbout.Show()
    End Sub


    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    ''' <summary>
    ''' Opens the company manual section in a centred window, passing this page's title.
    ''' </summary>
    Private Sub getHelpFile()
        Dim ofrmHelpDisplay As New ManualWindow(UserManual.CompanyIndex, Me.WindowTitle)
        ofrmHelpDisplay.WindowStartupLocation = WindowStartupLocation.CenterScreen
        ofrmHelpDisplay.Show()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim oHomePage As New DashboardPage
            NavigationService.GetNavigationService(Me).Navigate(oHomePage)
        End If
    End Sub

    Private Sub TabControl1_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Skips loading while the page is still initialising; Page_Loaded performs the first load
        ' itself.
        If lf = 0 Then Exit Sub
        TabControl1.Focus()
        Dim oSelectedTabItm As TabItem
        oSelectedTabItm = CType(TabControl1.SelectedItem, TabItem)
        loadPage(oSelectedTabItm.Name.ToString)

    End Sub

    ''' <summary>
    ''' Dispatches on the selected tab's Name, and the Text comparison makes the match
    ''' case-insensitive. Any other tab name loads nothing, and the wait cursor is shown only for
    ''' the length of the load.
    ''' </summary>
    Private Sub loadPage(tabName As String)
        Me.Cursor = Cursors.Wait

        Select Case tabName
            Case "TabPageAccountTypes"
                loadAccountTypes()

            Case "TabPagePaymentTypes"
                getPaymentTypes()

            Case "TabPageTransactionTypes"
                getTransactionTypes()

            Case "TabPageAccountDefaults"
                loadGLDefaults()
        End Select
        Me.Cursor = Cursors.Arrow
    End Sub

    Private Sub cmdCopyListBox1ClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Dim oSelectedTabItm As TabItem
        oSelectedTabItm = CType(TabControl1.SelectedItem, TabItem)
        ' The account types tab copies nothing. The payment and transaction tabs both copy
        ' dtTrnTypes, which holds whichever of the two subsets was loaded last.
        Select Case oSelectedTabItm.Name.ToString

            Case "TabPageAccountTypes"

            Case "TabPagePaymentTypes"
                Clipboard.SetDataObject(Strings2.TableToString(dtTrnTypes, True), True)

            Case "TabPageTransactionTypes"
                Clipboard.SetDataObject(Strings2.TableToString(dtTrnTypes, True), True)


        End Select

    End Sub


#Region "Services"
    ''' <summary>
    ''' Returns True only when the server returns a nonzero value. If the user lacks
    ''' company-settings update permission, it returns False before any service call.
    ''' </summary>
    Private Function adminGLAttributeInsert(TableName As String, Description As String, Code As String) As Boolean
        Try
            If Not UserPermissions.CompanySettingsUpdate() Then Return False
            Me.Cursor = Cursors.Wait
            Dim RetVal As Integer
            Dim client As IAccounts = ChannelFactoryA.CreateChannel
            ' Argument order is attribute id, table name, description, two code ids, code, action,
            ' user and session; an insert passes id 0.
            RetVal = client.AdminAttributesUpdate(0, TableName, Description, 0, 0, Code, "insert", My.Settings.UserID, m_UserS)
            CType(client, ICommunicationObject).Close()
            If RetVal = 0 Then
                txtCaptionText.Text = TrnFailedAtServer()
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToSaveRecord(Title), ex, False)
            Return False
        End Try

    End Function
    Private Function adminGLAttributeDelete(AttributeID As Integer, TableName As String) As Boolean
        Try
            If Not UserPermissions.CompanySettingsUpdate() Then Return False
            Me.Cursor = Cursors.Wait
            Dim RetVal As Integer
            Dim client As IAccounts = ChannelFactoryA.CreateChannel
            ' For a delete only the attribute id and table name carry data; the other fields are
            ' blanks and zeros.
            RetVal = client.AdminAttributesUpdate(AttributeID, TableName, "", 0, 0, "", "delete", My.Settings.UserID, m_UserS)
            CType(client, ICommunicationObject).Close()
            Me.Cursor = Cursors.Arrow
            If RetVal = 0 Then
                txtCaptionText.Text = TrnFailedAtServer()
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToDelete(Title), ex, False)
            Return False
        End Try

    End Function

    Private Function adminGLAttributeUpdate(AttributeID As Integer, TableName As String, Description As String, CodeID1 As Integer, CodeID2 As Integer, strCode As String) As Boolean
        Try
            If Not UserPermissions.CompanySettingsUpdate() Then Return False
            Me.Cursor = Cursors.Wait
            Dim RetVal As Integer
            Dim client As IAccounts = ChannelFactoryA.CreateChannel
            RetVal = client.AdminAttributesUpdate(AttributeID, TableName, Description, CodeID1, CodeID2, strCode, "update", My.Settings.UserID, m_UserS)
            CType(client, ICommunicationObject).Close()
            Me.Cursor = Cursors.Arrow
            If RetVal = 0 Then
                txtCaptionText.Text = TrnFailedAtServer()
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToUpdateRecord(Title), ex, False)
            Return False
        End Try

    End Function

    Private Sub loadAccountTypes()
        Try

            Dim client As IAccounts = ChannelFactoryA.CreateChannel
            ' Account types are table 0 of the AdminAttributesLoad result.
            dtAccountType = client.AdminAttributesLoad(My.Settings.UserID, m_UserS).Tables(0)
            CType(client, ICommunicationObject).Close()
            ' WPF rejects a list box that has both DisplayMemberPath and ItemTemplate set, so the
            ' display path left by the defaults tab is cleared before the template is assigned.
            ListBox1.DisplayMemberPath = Nothing
            ListBox1.ItemTemplate = Resources.Item("AccountTypes")
            ListBox1Header.Text = "Account Types Loaded"
            ListBox1.SelectedValuePath = "TypeID"
            ListBox1.ItemsSource = dtAccountType.DefaultView

        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Title, "Account Types"), ex, False)
        End Try
    End Sub
    Private Sub getPaymentTypes()
        loadPaymentTypesDB()
        ' Clears the item template so the TrnTypesStyle container style decides how rows look. It
        ' also shows the new-entry grid and button, which only this tab uses.
        ListBox1.ItemTemplate = Nothing
        ListBox1.ItemContainerStyle = Nothing
        ListBox1.ItemContainerStyle = CType(Resources("TrnTypesStyle"), Style)
        ListBox1Header.Text = "Payment Types Loaded"
        ListBox1.SelectedValuePath = "CodeID"
        ListBox1.ItemsSource = dtTrnTypes.DefaultView
        ListBox1.SelectedIndex = -1
        gridNewEntry.Visibility = Windows.Visibility.Visible
        btnNew.Visibility = Windows.Visibility.Visible
        txtCaptionText.Text = "Update Mode"
    End Sub
    Private Sub getTransactionTypes()
        loadTrnTypesDB()
        ListBox1.ItemTemplate = Nothing
        ListBox1.DisplayMemberPath = Nothing
        ListBox1.ItemContainerStyle = Nothing
        ' Uses the non-editable template and hides the new-entry controls, because transaction
        ' types are read-only here.
        ListBox1.ItemTemplate = Resources.Item("TrnTypesNonEditable")
        ListBox1Header.Text = "Transaction Types Loaded"
        ListBox1.SelectedValuePath = "CodeID"
        ListBox1.ItemsSource = dtTrnTypes.DefaultView
        ListBox1.SelectedIndex = -1
        gridNewEntry.Visibility = Windows.Visibility.Hidden
        btnNew.Visibility = Windows.Visibility.Hidden
        txtCaptionText.Text = ""
    End Sub

    Private Sub loadPaymentTypesDB()

        Try

            Dim dtSource As New DataTable
            Dim client As IAccounts = ChannelFactoryA.CreateChannel
            ' Copies table 1 so the shared dtTrnTypes can be rebuilt from it. Payment types are
            ' the rows whose CanDelete is True, and loadTrnTypesDB takes the rest. With 5 rows of
            ' which 2 are deletable, this tab shows 2 and the transaction tab shows 3.
            dtSource = client.AdminAttributesLoad(My.Settings.UserID, m_UserS).Tables(1).Copy()
            CType(client, ICommunicationObject).Close()
            dtSource.Columns("CodeID").ColumnMapping = MappingType.Hidden
            dtSource.Columns("CanDelete").ColumnMapping = MappingType.Hidden

            dtTrnTypes.Clear()
            ' Clone copies only the schema, including the hidden mappings. ImportRow then adds
            ' each matching row. If the service call throws, dtTrnTypes keeps its previous
            ' contents.
            dtTrnTypes = dtSource.Clone
            For Each dr As DataRow In dtSource.Rows

                If dr("CanDelete") = True Then
                    dtTrnTypes.ImportRow(dr)
                End If
            Next

        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Title, "List"), ex, False)
        End Try
    End Sub
    Private Sub loadTrnTypesDB()
        Try

            Dim dtSource As New DataTable
            Dim client As IAccounts = ChannelFactoryA.CreateChannel
            dtSource = client.AdminAttributesLoad(My.Settings.UserID, m_UserS).Tables(1).Copy()
            CType(client, ICommunicationObject).Close()
            dtSource.Columns("CodeID").ColumnMapping = MappingType.Hidden
            dtSource.Columns("CanDelete").ColumnMapping = MappingType.Hidden

            dtTrnTypes.Clear()
            dtTrnTypes = dtSource.Clone
            For Each dr As DataRow In dtSource.Rows

                ' This is the complement of the payment-types filter, so every row of table 1
                ' appears in exactly one of the two tabs.
                If dr("CanDelete") = False Then
                    dtTrnTypes.ImportRow(dr)
                End If
            Next

        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Title, "List"), ex, False)
        End Try
    End Sub
    Private Sub loadGLDefaults()

        Try
            ListBox1Header.Text = "Defaults"
            Dim client As IAccounts = ChannelFactoryA.CreateChannel
            dtGLDefaults = client.glDefaultsLoad(My.Settings.UserID, m_UserS).Tables(0)
            CType(client, ICommunicationObject).Close()
            ListBox1.ItemTemplate = Nothing
            ' Defaults use a plain text display of Description. That is why ItemTemplate is
            ' cleared first: WPF does not allow both to be set.
            ListBox1.DisplayMemberPath = "Description"
            ListBox1.SelectedValuePath = "DefaultID"
            ListBox1.ItemsSource = dtGLDefaults.DefaultView
            ListBox1Header.Text = "Defaults"

        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Title, "GL Defaults"), ex, False)
        End Try

    End Sub

#End Region

#Region "Support functions"
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        ' Removes the cached dsGLAccountTypes entry from the "Attributes" cache when the page
        ' unloads, so code reading that cache must fetch the edited data again.
        AttributesCacheRefresh()
    End Sub
    Private Sub AttributesCacheRefresh()
        Me.Cursor = Cursors.Wait
        Dim CacheMgr As Microsoft.Practices.EnterpriseLibrary.Caching.CacheManager = Microsoft.Practices.EnterpriseLibrary.Caching.CacheFactory.GetCacheManager("Attributes")
        If CacheMgr.Contains("dsGLAccountTypes") Then CacheMgr.Remove("dsGLAccountTypes")

    End Sub

    ''' <summary>
    ''' Depth-first search below dpob, excluding dpob itself. Each child is tested, then its own
    ''' subtree is searched before the next sibling. It returns the first match, or Nothing if there
    ''' is none.
    ''' </summary>
    Private Function GetObjectOfTypeInVisualTree(Of T As DependencyObject)(dpob As DependencyObject) As T
        For i As Integer = 0 To System.Windows.Media.VisualTreeHelper.GetChildrenCount(dpob) - 1
            Dim childOb As DependencyObject = System.Windows.Media.VisualTreeHelper.GetChild(dpob, i)
            If TypeOf childOb Is T Then
                Return CType(childOb, T)
            End If
            Dim recChildOb As T = GetObjectOfTypeInVisualTree(Of T)(childOb)
            If recChildOb IsNot Nothing Then
                Return recChildOb
            End If
        Next
        Return Nothing
    End Function


#End Region

#Region "CRUD"

    Private Sub btnUpdateListBox1_Click(sender As Object, e As RoutedEventArgs)
        ' Takes the collection view's current item and its generated ListBoxItem. The first
        ' ContentPresenter inside that item is the templated parent needed by FindName.
        Dim currentItem = CType(ListBox1.Items.CurrentItem, DataRowView)
        Dim itm = CType(ListBox1.ItemContainerGenerator.ContainerFromItem(currentItem), ListBoxItem)
        Dim parent = GetObjectOfTypeInVisualTree(Of ContentPresenter)(itm)
        Dim oSelectedTabItm As TabItem
        oSelectedTabItm = CType(TabControl1.SelectedItem, TabItem)
        Dim page As String = oSelectedTabItm.Name.ToString

        Me.Cursor = Cursors.Wait
        If page = "TabPagePaymentTypes" Then
            ' FindName resolves the text boxes only if that presenter was built from the
            ' TrnTypesEditable template. The local txtCodeName hides the page-level new-entry box
            ' with the same name.
            Dim tmpl = CType(Resources.Item("TrnTypesEditable"), DataTemplate)
            Dim txtCodeName = CType(tmpl.FindName("txtListBox1CodeName", parent), TextBox)
            Dim txtCode = CType(tmpl.FindName("txtListBox1Code", parent), TextBox)
            Dim txtLBCodeNameExp = txtCodeName.GetBindingExpression(TextBox.TextProperty)
            ' Pushes the edited name into the bound row before it is sent to the server; the code
            ' box's binding is not pushed. Other tabs reach this handler but do nothing.
            txtLBCodeNameExp.UpdateSource()
            ' SelectedValue is the row's CodeID (SelectedValuePath), passed to the server as the
            ' attribute id.
            If Not adminGLAttributeUpdate(ListBox1.SelectedValue, "gl_trn_types", txtCodeName.Text, 0, 0, txtCode.Text) Then
                Me.Cursor = Cursors.Arrow
                Exit Sub
            End If
            txtCaptionText.Text = RecordUpdated(txtCode.Text)

        End If

        Me.Cursor = Cursors.Arrow

    End Sub
    Private Sub btnDeleteListBox1_Click(sender As Object, e As RoutedEventArgs)

        Dim ret As String
        Dim nSelectedItem As Integer = ListBox1.SelectedIndex
        Dim tmpName As String = ""
        Dim oSelectedTabItm As TabItem
        oSelectedTabItm = CType(TabControl1.SelectedItem, TabItem)

        Select Case oSelectedTabItm.Name.ToString

            Case "TabPagePaymentTypes"

                ret = MessageBox.Show("Delete Type?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
                If ret = vbCancel Then Exit Sub

                Me.Cursor = Cursors.Wait
                ' Reads the name by list index, which assumes ListBox1 shows dtTrnTypes rows in
                ' table order through its unsorted DefaultView.
                tmpName = dtTrnTypes.Rows(nSelectedItem)("CodeName")
                Dim attrID As Integer = ListBox1.SelectedValue
                If Not adminGLAttributeDelete(attrID, "gl_trn_types") Then
                    Me.Cursor = Cursors.Arrow
                    Exit Sub
                End If
                ' After a successful delete the list is rebuilt from the server, not by removing
                ' the row locally.
                dtTrnTypes.Clear()
                getPaymentTypes()
                txtCaptionText.Text = RecordDeleted(tmpName)
                Me.Cursor = Cursors.Arrow

        End Select
    End Sub
    Private Sub btnNew_Click(sender As Object, e As RoutedEventArgs)

        ' Both entry boxes must be non-empty. Because of Option Compare Text, this check ignores
        ' case but not whitespace, so a blank of spaces passes.
        If txtCodeName.Text = "" Then
            MsgBox("Enter value", MsgBoxStyle.OkOnly, Title)
            txtCodeName.Focus()
            Exit Sub
        End If

        If txtCode.Text = "" Then
            MsgBox("Enter value", MsgBoxStyle.OkOnly, Title)
            txtCode.Focus()
            Exit Sub
        End If


        ' The duplicate check ignores case and covers only the rows now in dtTrnTypes, which are
        ' the payment types. For example, an existing "CHQ" blocks a new "chq". Codes among the
        ' transaction types are not checked here.
        For i As Integer = 0 To dtTrnTypes.Rows.Count - 1
            If String.Compare(txtCode.Text, dtTrnTypes.Rows(i)("Code"), True) = 0 Then
                MsgBox("Code exists. ", MsgBoxStyle.Exclamation, Title)
                txtCode.Focus()
                Exit Sub
            End If
        Next


        Try
            Me.Cursor = Cursors.Wait
            Dim RetVal As Integer
            Dim client As IAccounts = ChannelFactoryA.CreateChannel
            ' Same insert call as adminGLAttributeInsert, made directly. Exit Sub inside Try still
            ' runs the Finally block, so the cursor is restored on every path.
            RetVal = client.AdminAttributesUpdate(0, "gl_trn_types", txtCodeName.Text, 0, 0, txtCode.Text, "insert", My.Settings.UserID, m_UserS)
            CType(client, ICommunicationObject).Close()
            If RetVal = 0 Then
                txtCaptionText.Text = TrnFailedAtServer()
                Exit Sub
            Else
                dtTrnTypes.Clear()
                getPaymentTypes()
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToSaveRecord(Title), ex, False)
        Finally
            Me.Cursor = Cursors.Arrow
        End Try

    End Sub
#End Region

End Class
