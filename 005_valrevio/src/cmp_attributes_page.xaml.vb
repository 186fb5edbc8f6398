' Edits several attribute code lists on a tabbed admin page, one list per tab, identified by the
' TabItem Name. When a tab is selected, loadPage fills the page's own DataSet copies, from
' AttributeCache or from service channels, and then read_attributes binds ListBox1 and, on some
' tabs, ListBox2 to fixed table indexes of those sets and shows the entry fields that tab uses.
' The add, update and delete handlers each branch on the same tab names and call the server
' through adminAttributeInsert, adminAttributeUpdate or adminAttributeRemove. After that they
' either clear the matching DataSet and reload the tab, or delete the row locally. For each tab,
' the table index and column names used for binding, clipboard copies, duplicate checks and
' deletes must agree. Option Compare Text makes every string = and Select Case here
' case-insensitive, including the tab-name switches.
Option Compare Text
Imports gartara
Imports pelrirex
Imports mireto
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation

Partial Public Class AttributeSettingsPage
    ''' <summary>
    ''' The page's private copy of the editable attributes. loadAttributesCache replaces it
    ''' wholesale on every call, so local Deletes and binding edits last only until the next load.
    ''' Tables 0, 1, 2, 5 and 6 back the Material, Production and Inventory2 tabs.
    ''' </summary>
    Private dsAttributesCache As New DataSet            'one global dataset of current attributes
    ''' <summary>
    ''' Fetched from the service only while it has no tables. Clearing its Tables is how
    ''' btnNew_Click forces the next loadAttributesCacheOE to fetch again. Table 1 backs the
    ''' ship-method list.
    ''' </summary>
    Private dsOeCache As New DataSet
    ''' <summary>
    ''' Follows the same fetch-when-empty rule through loadCustomerTypesStatusRegion. Table 2 holds
    ''' the regions shown on TabPageCustomerRegion.
    ''' </summary>
    Private dsCustTypeStatus As New DataSet
    ''' <summary>
    ''' Bound to ListBox1 on TabPageEquipment and copied to the clipboard from there; loadPage has
    ''' no branch that reloads it.
    ''' </summary>
    Private dtWorkstationtypes As New DataTable
    ''' <summary>
    ''' Stays 0 until Page_Loaded has done its setup. While it is 0, TabControl1_SelectionChanged
    ''' ignores selection events, so a selection raised while the page is being built does not start
    ''' a second load.
    ''' </summary>
    Private lf As Integer                               'local flag to control tabcontrol.selection during load
    '   initialization
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        lf = 0                                          'assume initial load of this page
        statBarSettings()
        ' Set before loadPage, so that any tab change from here on reloads through
        ' TabControl1_SelectionChanged.
        lf = 1
        Dim selectedTab As TabItem = CType(TabControl1.SelectedItem, TabItem)
        ' Loads whichever tab the markup left selected. loadPage both fills the data and binds the
        ' lists, so the lists stay empty until this runs.
        loadPage(selectedTab.Name.ToString)
    End Sub
    Private Sub statBarSettings()

    End Sub
    '   exit routine
    Private Sub mnuClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Returns to the previous journal entry when there is one. A page reached with no history
        ' instead navigates its own host to a new DashboardPage.
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim oNs As NavigationService = NavigationService.GetNavigationService(Me)
            Dim page1 As New DashboardPage
            oNs.Navigate(page1)
        End If
    End Sub
    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Ends the whole application, not only this page.
        Application.Current.Shutdown()
    End Sub
    Private Sub mnuAdminHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub mnuAdminAbout_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Show is non-modal, so the page stays usable while the about window is open.
        Dim popup = New frmAbout()
        popup.Show()
    End Sub
    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        ' Opens the manual at the CompanyIndex entry, titled with this page's WindowTitle. Show is
        ' non-modal, so the help window and the page stay open together.
        Dim oParent = New ManualWindow(UserManual.CompanyIndex, Me.WindowTitle)
        oParent.WindowStartupLocation = WindowStartupLocation.CenterScreen
        oParent.Show()
    End Sub
    '   commit & go exit
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        ' Each add, update and delete has already been sent to the server by its own button, so OK
        ' only navigates away, the same way mnuClose_Click does.
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim oNs As NavigationService = NavigationService.GetNavigationService(Me)
            Dim page1 As New DashboardPage
            oNs.Navigate(page1)
        End If
    End Sub
    '   output listbox1
    Private Sub btnCopyToClipBoard_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
    End Sub
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        ' With KeepAlive False the journal does not keep this instance, which undoes the True set
        ' by the report hyperlinks.
        Me.KeepAlive = False
        ' The flush comes first so that the following loadPage pulls through a flushed
        ' AttributeCache. dsOeCache and dsCustTypeStatus are not cleared here, so their tabs reuse
        ' the rows they already hold.
        AttributeCache.flushAllCaches()
        Dim selectedTab As TabItem = CType(TabControl1.SelectedItem, TabItem)
        loadPage(selectedTab.Name.ToString)
    End Sub
#Region "data sources"
    '   called by 1) Page_Loaded 2) Menu ReadDB command 3) My.User.Refresh
    Private Function loadAttributesCache() As Boolean
        Try
            ' Copy gives the page a separate DataSet. Deletes, AcceptChanges and ColumnMapping
            ' changes made on this page therefore stay out of the set that AttributeCache
            ' returned.
            dsAttributesCache = AttributeCache.getItemAttributesEditableDB(True).Copy
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Attributes"), ex, False)
            ' If the load fails, the previous dsAttributesCache stays in place. loadPage ignores
            ' this result, and read_attributes then binds whatever that set still holds.
            Return False
        End Try
        Return True
    End Function
    '   called on-demand
    Private Sub loadAttributesCacheOE()
        Dim o As ICompany = Nothing
        Try
            ' Fetches only when the set is empty, so switching tabs reuses the loaded rows until
            ' something clears Tables.
            If dsOeCache.Tables.Count = 0 Then
                o = ChannelFactoryC.CreateChannel
                dsOeCache = o.oeAttributesload(True).Copy
                ' The channel is closed only after the result has been copied into dsOeCache.
                CType(o, Global.System.ServiceModel.ICommunicationObject).Close()
            End If
        Catch ex As Exception
            ' The failure path uses Abort instead of Close because Abort tears the channel down
            ' without the graceful exchange that Close attempts. o is still Nothing if
            ' CreateChannel itself threw, so the check prevents a second exception.
            If o IsNot Nothing Then CType(o, Global.System.ServiceModel.ICommunicationObject).Abort()
            ' The error is logged and swallowed. The set stays empty, so the next visit to the tab
            ' tries the fetch again.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Sales Attributes"), ex, False)
        End Try
    End Sub
    '   called on-demand
    Private Sub loadCustomerTypesStatusRegion()
        Dim o As ICompany = Nothing
        Try
            ' Same fetch-when-empty rule as loadAttributesCacheOE; once loaded, the regions are
            ' reused until btnNew_Click clears the set.
            If dsCustTypeStatus.Tables.Count = 0 Then
                o = ChannelFactoryC.CreateChannel
                dsCustTypeStatus = o.getAttributesCU(True).Copy
                CType(o, Global.System.ServiceModel.ICommunicationObject).Close()
            End If
        Catch ex As Exception
            If o IsNot Nothing Then CType(o, Global.System.ServiceModel.ICommunicationObject).Abort()
            ' On failure dsCustTypeStatus stays empty, so the following read_attributes raises on
            ' Tables(2), and that is logged there.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Customer Attributes"), ex, False)
        End Try
    End Sub
#End Region
#Region "control routines"
    '   read and refresh listbox header and dataview and listbox with [datasoureces] from above call and references from below xaml routine
    Private Sub read_attributes()
        ' Reads the tab from TabControl1 instead of taking a parameter, so it must run after the
        ' selection has settled.
        Dim selectedTab As TabItem = CType(TabControl1.SelectedItem, TabItem)
        Dim strSelectedTabName As String = selectedTab.Name.ToString
        ' Every optional control is reset to its hidden, empty default first. Each tab branch
        ' below then shows only what it uses, so no field from the previous tab lingers.
        txtCode.Visibility = Visibility.Collapsed
        txtCode2.Visibility = Visibility.Collapsed
        ListBox1lbl2.Visibility = Visibility.Collapsed
        ListBox1lbl3.Visibility = Visibility.Collapsed
        txtCodeName.Text = ""
        txtCode.Text = ""
        txtCode2.Text = ""
        txtCode.ToolTip = ""
        ' Clears the yellow error marking that btnNew_Click puts on a failed number check.
        txtCode.Background = Brushes.White
        txtCode2.ToolTip = ""
        txtCode2.Background = Brushes.White
        ListBox2.Visibility = Visibility.Collapsed         '   default - see below for required text visability settings
        ListBox2Header.Visibility = Visibility.Collapsed
        txtSelectedItem2.Text = ""
        txtSelectedItem2.Visibility = Visibility.Collapsed
        txt2ListBox2.Text = ""
        txt2ListBox2Code.Text = ""
        rectListBox2.Visibility = Visibility.Collapsed
        txt2ListBox2.Visibility = Visibility.Collapsed
        ListBox2Lable2.Visibility = Visibility.Collapsed
        ListBox2CodeLable2.Visibility = Visibility.Collapsed
        txt2ListBox2Code.Visibility = Visibility.Collapsed
        ' Hidden instead of Collapsed keeps the button's layout space while it is invisible.
        btnNew2.Visibility = Visibility.Hidden
        Try
            ' Each branch sets SelectedValuePath to the row's ID column. SelectedValue then yields
            ' the ID that the update, delete and hyperlink handlers pass through CInt to the
            ' server.
            Select Case strSelectedTabName
                Case "TabPageShipmentMethods"
                    ListBox1.SelectedValuePath = "ShipMethodID" '   The data field to use as the actual value rather than .ToString
                    ' btnUpdateListBox1_Click later looks up named boxes through
                    ' ShipMethodCodesEditable inside the generated item. That template must
                    ' therefore be the one applied to each item's presenter, or FindName fails.
                    ListBox1.ItemContainerStyle = CType(Me.Resources("ShipMethodStyle"), Style)
                    ' Table 1 of dsOeCache; the copy, duplicate-check and delete handlers use the
                    ' same index.
                    ListBox1.ItemsSource = dsOeCache.Tables(1).DefaultView
                    ' -1 drops any selection left over from the previous tab. Handlers that read
                    ' SelectedValue or SelectedIndex then wait for a fresh pick.
                    ListBox1.SelectedIndex = -1
                    txtCode.Visibility = Visibility.Visible
                    ListBox1lbl2.Visibility = Visibility.Visible
                    ListBox1lbl2.Text = "Cost"
                    ListBox1lbl2.ToolTip = "Shipping Cost"
                    ListBox1lbl3.Visibility = Visibility.Visible
                    txtCode2.Visibility = Visibility.Visible
                    ' Starting values for a new method: cost 0 in txtCode, and 1 in txtCode2,
                    ' which btnNew_Click checks with isWholeNumberPlusZero.
                    txtCode.Text = "0"
                    txtCode2.Text = "1"
                Case "TabPageMaterial"
                    ListBox1.SelectedValuePath = "MaterialID" '   The data field to use as the actual value rather than .ToString
                    Dim itemStyle = CType(Me.Resources("MaterialCodesStyle"), Style)
                    ListBox1.ItemContainerStyle = itemStyle
                    ' Table 0 holds materials, with MaterialID as value and Material as the name
                    ' used for duplicate checks and delete captions.
                    ListBox1.ItemsSource = dsAttributesCache.Tables(0).DefaultView


                    '   attach sizing attributes as an option for material
                    ListBox1.SelectedIndex = -1
                    ' The lower list holds table 5 size codes. Its CodeID is what
                    ' btnUpdateListBox2_Click, btnDeleteListBox2_Click and the size hyperlink
                    ' send.
                    ListBox2.SelectedValuePath = "CodeID"
                    ListBox2.Visibility = Visibility.Visible : ListBox2Header.Visibility = Visibility.Visible
                    ListBox2.ItemContainerStyle = CType(Me.Resources("InventorySizeCodesStyle"), Style)
                    ListBox2.ItemsSource = dsAttributesCache.Tables(5).DefaultView
                    txt2ListBox2.Visibility = Visibility.Visible : ListBox2Lable2.Visibility = Visibility.Visible
                    txtSelectedItem2.Visibility = Visibility.Visible
                    btnNew2.Visibility = Visibility.Visible
                    rectListBox2.Visibility = Visibility.Visible
                    ListBox2Lable2.Text = "Code"
                    ListBox2.SelectedIndex = -1
                Case "TabPageInventory2"
                    ListBox1.SelectedValuePath = "CodeID" '   the Code value
                    ListBox1.ItemContainerStyle = CType(Me.Resources("BrandCodesStyle"), Style)
                    '   attach inventory type and inventory brand as options for item
                    ListBox1.ItemsSource = dsAttributesCache.Tables(6).DefaultView
                    ListBox1.SelectedIndex = -1
                Case "TabPageCustomerRegion"
                    ListBox1.SelectedValuePath = "RegionID"
                    ListBox1.ItemContainerStyle = CType(Me.Resources("RegionCodesStyle"), Style)
                    ' Regions come from table 2 of dsCustTypeStatus. ListBox2 stays collapsed on
                    ' this tab even though loadPage gives it a header.
                    ListBox1.ItemsSource = dsCustTypeStatus.Tables(2).DefaultView
                    ListBox1.SelectedIndex = -1
                Case "TabPageProduction"
                    ListBox1.SelectedValuePath = "CodeID"
                    Dim itemStyle = CType(Me.Resources("ProductionCostCodesStyle"), Style)
                    ListBox1.ItemContainerStyle = itemStyle
                    ' Cost codes are in table 1. txtCode is shown because btnNew_Click requires a
                    ' code for this tab and rejects duplicate codes.
                    ListBox1.ItemsSource = dsAttributesCache.Tables(1).DefaultView
                    txtCode.Visibility = Visibility.Visible
                    ListBox1lbl2.Visibility = Visibility.Visible
                    ListBox1lbl2.Text = "Code"
                    ListBox1.SelectedIndex = -1
                    '   attach reject code a required addition for every Production Cost Code
                    ListBox2.SelectedValuePath = "CodeID"
                    ListBox2.Visibility = Visibility.Visible : ListBox2Header.Visibility = Visibility.Visible
                    Dim listBox2Style = CType(Me.Resources("RejectCodesStyle"), Style)
                    ListBox2.ItemContainerStyle = listBox2Style
                    ' Reject types come from table 2, and btnNew2_Click checks new entries against
                    ' its Code column.
                    ListBox2.ItemsSource = dsAttributesCache.Tables(2).DefaultView
                    txt2ListBox2.Visibility = Visibility.Visible : ListBox2Lable2.Visibility = Visibility.Visible
                    rectListBox2.Visibility = Visibility.Visible
                    txtSelectedItem2.Visibility = Visibility.Visible
                    btnNew2.Visibility = Visibility.Visible
                    ListBox2Lable2.Text = "Code"
                    ListBox2.SelectedIndex = -1
                Case "TabPageEquipment"
                    ListBox1.SelectedValuePath = "EquipTypeID" '   the Code value
                    ListBox1.ItemContainerStyle = CType(Me.Resources("EquipTypeCodesStyle"), Style)
                    ' Equipment types have no lower list and no add branch in btnNew_Click.
                    ListBox1.ItemsSource = dtWorkstationtypes.DefaultView
                    ListBox1.SelectedIndex = -1
            End Select
            ' Runs for every tab. For a name that matches no branch, ListBox1 keeps its previous
            ' bindings.
            txtCaptionText.Text = "Update " & selectedTab.Header.ToString
        Catch ex As Exception
            ' A missing table, for example in a set whose load failed, is logged here, and the
            ' page keeps whatever was already bound.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Inventory Attributes"), ex, False)
        End Try
    End Sub
    '   print and output upper listbox direct to clipboard
    Private Sub cmdCopyListBox1ClipBoard_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        '   output current ListBox1 (left white box)
        Dim selectedTab As TabItem = CType(TabControl1.SelectedItem, TabItem)
        Dim strSelectedTabName As String = selectedTab.Name.ToString
        ' Each branch picks the same table that read_attributes bound to ListBox1, so the
        ' clipboard text follows the visible list.
        Select Case strSelectedTabName
            Case Is = "TabPageShipmentMethods"
                ' The ID column is marked Hidden before the table is turned into text. The mark
                ' stays on the page's table afterwards.
                dsOeCache.Tables(1).Columns("ShipMethodID").ColumnMapping = MappingType.Hidden
                ' SetDataObject with True keeps the text on the clipboard after the application
                ' exits.
                System.Windows.Clipboard.SetDataObject(Strings2.TableToString(dsOeCache.Tables(1), True), True)
            Case Is = "TabPageMaterial"
                ' The mark is set on the page's copy of the material table, so the set held by
                ' AttributeCache keeps its own column mappings.
                dsAttributesCache.Tables(0).Columns("MaterialID").ColumnMapping = MappingType.Hidden
                System.Windows.Clipboard.SetDataObject(Strings2.TableToString(dsAttributesCache.Tables(0), True), True)
            Case Is = "TabPageInventory2"
                dsAttributesCache.Tables(6).Columns("CodeID").ColumnMapping = MappingType.Hidden
                System.Windows.Clipboard.SetDataObject(Strings2.TableToString(dsAttributesCache.Tables(6), True), True)
            Case Is = "TabPageCustomerRegion"
                dsCustTypeStatus.Tables(2).Columns("RegionID").ColumnMapping = MappingType.Hidden
                System.Windows.Clipboard.SetDataObject(Strings2.TableToString(dsCustTypeStatus.Tables(2), True), True)
            Case Is = "TabPageProduction"
                dsAttributesCache.Tables(1).Columns("CodeID").ColumnMapping = MappingType.Hidden
                System.Windows.Clipboard.SetDataObject(Strings2.TableToString(dsAttributesCache.Tables(1), True), True)
            Case Is = "TabPageEquipment"
                ' Equipment rows are copied straight from dtWorkstationtypes; there is no DataSet
                ' behind this tab.
                dtWorkstationtypes.Columns("EquipTypeID").ColumnMapping = MappingType.Hidden
                System.Windows.Clipboard.SetDataObject(Strings2.TableToString(dtWorkstationtypes, True), True)
        End Select
    End Sub
    '   print and output lower listbox direct to clipboard
    Private Sub cmdCopyListBox2ClipBoard_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim selectedTab As TabItem = CType(TabControl1.SelectedItem, TabItem)
        Dim strSelectedTabName As String = selectedTab.Name.ToString
        ' Only the tabs listed here copy anything; for any other tab the click does nothing.
        Select Case strSelectedTabName
            Case Is = "TabPageProduction"
                dsAttributesCache.Tables(2).Columns("CodeID").ColumnMapping = MappingType.Hidden
                System.Windows.Clipboard.SetDataObject(Strings2.TableToString(dsAttributesCache.Tables(2), True), True)
            Case Is = "TabPageMaterial"
                dsAttributesCache.Tables(5).Columns("CodeID").ColumnMapping = MappingType.Hidden
                System.Windows.Clipboard.SetDataObject(Strings2.TableToString(dsAttributesCache.Tables(5), True), True)
            Case Is = "TabPageShipmentMethods"
                ' Copies table 2 of dsOeCache, a table that no ListBox on this page binds.
                dsOeCache.Tables(2).Columns("TypeID").ColumnMapping = MappingType.Hidden
                System.Windows.Clipboard.SetDataObject(Strings2.TableToString(dsOeCache.Tables(2), True), True)
        End Select
    End Sub
    '   called by clicking on a new TabItem to start its loading process
    Private Sub TabControl1_SelectionChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Ignores changes raised while Page_Loaded is still setting up; see lf.
        If lf = 0 Then Exit Sub
        TabControl1.Focus()                         '   bug!  needed to remove focus a disabled textbox
        Dim selectedTab As TabItem = CType(TabControl1.SelectedItem, TabItem)
        loadPage(selectedTab.Name.ToString)
        ' Marked handled so the routed SelectionChanged event stops here instead of reaching
        ' handlers higher in the tree.
        e.Handled = True
    End Sub
    '   called via tab_control_selection and Page_Loaded
    '   use new technique with same name response for each datalist
    Private Sub loadPage(tabName As String)
        ' The wait cursor covers the service calls made by the load routines and is set back to
        ' the arrow once the lists are bound.
        Me.Cursor = Cursors.Wait
        ' Only the loading step differs per tab, and read_attributes binds afterwards.
        ' TabPageEquipment matches no branch and goes straight to binding.
        Select Case tabName
            Case Is = "TabPageShipmentMethods"
                Call loadAttributesCacheOE()
                ListBox1Header.Text = CLabels.ShipMethod
            Case Is = "TabPageMaterial"
                ' Always reloads from AttributeCache, unlike the fetch-when-empty routines used by
                ' the shipping and region tabs.
                Call loadAttributesCache()
                ListBox1Header.Text = "Item Material of Construction"
                ListBox2Header.Text = "Item Sizes (Optional)"
            Case Is = "TabPageInventory2"
                Call loadAttributesCache()
                ListBox1Header.Text = "Item Brand / Manufacturer (Optional)"
                ListBox2Header.Text = ""
            Case Is = "TabPageCustomerRegion"
                Call loadCustomerTypesStatusRegion()
                ListBox1Header.Text = "Regions"
                ListBox2Header.Text = "Sale Price Multiples Update"
            Case Is = "TabPageProduction"
                Call loadAttributesCache()
                ListBox1Header.Text = "Standard Cost Codes"
                ListBox2Header.Text = "Discrepancy / Reject Types"
        End Select
        ' Must follow the load, because read_attributes binds to the tables just filled. Called
        ' earlier, it would bind to the previous or an empty set.
        Call read_attributes()

        Me.Cursor = Cursors.Arrow
    End Sub
#End Region
#Region "Admin Attribute Table Maintenance"
    '   this routine removes the admin attribute key from the listbox when 1) ADMIN user use is stopped
    Private Function adminAttributeRemove(SelectedValue As Integer, type As String) As Boolean
        Dim o As ICompany = Nothing
        Try
            ' The permission check comes before any channel is created, so a refused call returns
            ' False without contacting the server or changing the caption.
            If Not UserPermissions.CompanySettingsUpdate Then Return False
            Dim intRet As Integer
            o = ChannelFactoryC.CreateChannel
            intRet = o.removeTypeAttribute(SelectedValue, type, My.Settings.UserID, m_UserS)  '   removes rejects and hides dependant material sizing
            CType(o, Global.System.ServiceModel.ICommunicationObject).Close()
            ' The server reports failure by returning 0, and any other value counts as success.
            If intRet = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer()
                Return False
            End If
        Catch ex As Exception
            If o IsNot Nothing Then CType(o, Global.System.ServiceModel.ICommunicationObject).Abort()
            ' The log message names the type code that failed, for example inv_mat.
            Dim strMsg As String = Me.Title & " , Error - unable to remove " & type
            ErrorLog.WriteMsg(strMsg, ex, False)
            Return False
        End Try
        ' Returns True only when permission, the call and a non-zero result all succeeded. Callers
        ' delete local rows only after True.
        Return True
    End Function
    '   UPDATE: all current records with same or different code name (only)
    '   used by product update button and product delete button
    Private Function adminAttributeUpdate(SelectedValue As Integer, type As String, Description As String, Value As Decimal, Code As String) As Boolean
        Dim o As ICompany = Nothing
        Try
            ' Same permission gate as adminAttributeRemove. Callers have already run any
            ' UpdateSource before calling, so a refusal here leaves the local row edited but the
            ' server unchanged.
            If Not UserPermissions.CompanySettingsUpdate Then Return False
            Dim intRet As Integer
            o = ChannelFactoryC.CreateChannel
            ' Value goes to the server as text through CStr. Callers with no number pass CDec(0),
            ' which arrives as "0".
            intRet = o.updateTypeAttribute(SelectedValue, type, Description, CStr(Value), Code, My.Settings.UserID, m_UserS)  '   replaces prior recordset with new 'GENERIC' ID, name and code
            CType(o, Global.System.ServiceModel.ICommunicationObject).Close()
            If intRet = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer()
                Return False
            End If
        Catch ex As Exception
            If o IsNot Nothing Then CType(o, Global.System.ServiceModel.ICommunicationObject).Abort()
            Dim strMsg As String = Me.Title & " , Error - unable to update " & type
            ErrorLog.WriteMsg(strMsg, ex, False)
            Return False
        End Try
        Return True
    End Function
    '   called by Button_NewClick routine
    Private Function adminAttributeInsert(SelectedValue As String, tableName As String, value As Decimal, Code As String) As Boolean

        Dim o As ICompany = Nothing
        Try
            If Not UserPermissions.CompanySettingsUpdate Then Return False
            Dim intRet As Integer
            o = ChannelFactoryC.CreateChannel
            '   assume empty code to  be set by above routine
            intRet = o.attribInsert(My.Settings.UserID, m_UserS, SelectedValue, tableName, value, Code)
            CType(o, Global.System.ServiceModel.ICommunicationObject).Close()
            If intRet = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer()
                Return False
            End If
        Catch ex As Exception
            If o IsNot Nothing Then CType(o, Global.System.ServiceModel.ICommunicationObject).Abort()
            ' Here the log names the attempted name, not the type code.
            Dim strMsg As String = Me.Title & " , Error - unable to insert new " & SelectedValue
            ErrorLog.WriteMsg(strMsg, ex, False)
            Return False
        End Try
        Return True
    End Function
#End Region
#Region "root level listbox code and text array widget admin"
    '   make simple copies of these routines to allow custom manipulation
    '   find control in listbox by code name
    Private Function GetObjectOfTypeInVisualTree(Of T As DependencyObject)(ByVal dpob As DependencyObject) As T
        'bring root level listbox data into events with this
        Dim numberOfChildren As Integer = VisualTreeHelper.GetChildrenCount(dpob)
        ' A depth-first, pre-order search that returns the first descendant of type T. Each child
        ' is tested before the search descends into it.
        For i As Integer = 0 To numberOfChildren - 1
            Dim dpcurrent As DependencyObject = VisualTreeHelper.GetChild(dpob, i)
            Dim itemOfType As T = TryCast(dpcurrent, T)
            If itemOfType IsNot Nothing Then
                Return itemOfType
            Else
                ' Example: for an item whose only child is a Border that holds a ContentPresenter,
                ' the Border fails TryCast, and recursing into it returns the presenter.
                itemOfType = GetObjectOfTypeInVisualTree(Of T)(dpcurrent)
                If itemOfType IsNot Nothing Then
                    Return itemOfType
                End If
            End If
        Next
        ' Returns Nothing only when the whole subtree has no T. The update handlers pass the
        ' result to FindName without checking it.
        Return Nothing
    End Function
    '   allows the user to see that it is hyperlinked
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As Input.MouseEventArgs)
        ' e.Source is cast to TextBlock, so these handlers may be attached only to TextBlocks.
        Dim clickedText As TextBlock = CType(e.Source, TextBlock)
        clickedText.TextDecorations = (TextDecorations.Underline)
    End Sub
    '   allows the user to see when they are not pointing to it
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As Input.MouseEventArgs)
        Dim clickedText As TextBlock = CType(e.Source, TextBlock)
        ' Setting Nothing removes the underline that MouseEnter added.
        clickedText.TextDecorations = Nothing
    End Sub
    '   jump to a grid listing of items with this same material type from current TabPage * Button Item
    '   jump in parameters differ from one table to another to from keylookup in PrimaryAttributeNames()
    Private Sub MouseUp_HyperLinkMaterialCodeList(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs)
        '   find the selected material listbox item and load its common name from its text block
        Dim n As Integer = ListBox1.SelectedIndex
        ' A selected item is required, because the report uses ListBox1.SelectedValue, the
        ' MaterialID, and CInt cannot convert an empty selection.
        If n < 0 Then Exit Sub
        Dim clickedText As TextBlock = CType(e.Source, TextBlock)
        ' The TextBlock's Tag carries the name passed to the report page.
        Dim strMaterialName As String = CType(clickedText.Tag, String)
        ' KeepAlive True keeps this instance in the journal, so going back from the report returns
        ' to the same tab and lists.
        KeepAlive = True
        Dim NS As NavigationService = NavigationService.GetNavigationService(Me)
        ' The three hyperlink handlers differ only in the report enum member, the list their ID
        ' comes from and the Tag they pass.
        Dim page1 As New RptNoDatesPage(ReportEnums.RptNoDates.MaterialName, strMaterialName, CInt(ListBox1.SelectedValue))
        ' DarkRed marks the link as followed and stays on that TextBlock while the page instance
        ' lives.
        clickedText.Foreground = Brushes.DarkRed
        NS.Navigate(page1)
        ' Marked handled so no other MouseUp handler further up acts on the same click.
        e.Handled = True
    End Sub
    '   jump to a grid listing of items with this same material size type from current TabPage * Button Item
    '   jump in parameters differ from one table to another to from keylookup in PrimaryAttributeNames()
    Private Sub MouseUp_HyperLinkSizeCodeList(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs)
        '   listing into InventorySizeCodesEditable to find the ID of this listbox record
        Dim n As Integer = ListBox2.SelectedIndex
        If n < 0 Then Exit Sub                          '   exit if indexes not set
        Dim clickedText As TextBlock = CType(e.Source, TextBlock)
        Dim strItemName As String = CType(clickedText.Tag, String)
        KeepAlive = True
        Dim NS As NavigationService = NavigationService.GetNavigationService(Me)
        ' ListBox2's SelectedValue is the size CodeID set up for the Material tab.
        Dim page1 As New RptNoDatesPage(ReportEnums.RptNoDates.SizeCode, strItemName, CInt(ListBox2.SelectedValue))
        clickedText.Foreground = Brushes.DarkRed
        NS.Navigate(page1)
    End Sub
    '   jump to a grid listing of items with this same material brand type from current TabPage * Button Item
    '   jump in parameters differ from one table to another to from keylookup in PrimaryAttributeNames()
    Private Sub MouseUp_HyperLinkBrandCodeList(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs)
        '   find the selected material listbox item and load its common name from its text block
        Dim n As Integer = ListBox1.SelectedIndex
        If n < 0 Then Exit Sub                          '   exit if indexes not set
        Dim clickedText As TextBlock = CType(e.Source, TextBlock)
        Dim strMaterialName As String = CType(clickedText.Tag, String)
        KeepAlive = True
        Dim NS As NavigationService = NavigationService.GetNavigationService(Me)
        ' The brand CodeID comes from table 6, through the CodeID value path.
        Dim page1 As New RptNoDatesPage(ReportEnums.RptNoDates.BrandCode, strMaterialName, CInt(ListBox1.SelectedValue))
        clickedText.Foreground = Brushes.DarkRed
        NS.Navigate(page1)
    End Sub
    '   adds a new code to this section of listboxes
    Private Sub btnNew_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        ' Only RoleID 2 may add. adminAttributeInsert also checks
        ' UserPermissions.CompanySettingsUpdate, so both must pass.
        If My.Settings.RoleID <> 2 Then
            MessageBox.Show("You do not have permission for this action", Me.Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Exit Sub
        End If
        Try
            Dim selectedTab As TabItem = CType(TabControl1.SelectedItem, TabItem)
            Dim strSelectedTabName As String = selectedTab.Name.ToString
            '   Check for empty field
            If txtCodeName.Text = "" Then
                MsgBox("Enter value", MsgBoxStyle.OkOnly, Me.Title)
                txtCodeName.Focus()
                Exit Sub
            End If

            ' Each branch checks for a duplicate in the loaded table, inserts, and on success
            ' clears the set so the loadPage below rebuilds the lists. A failed insert exits
            ' before the clear, and the lists stay as they were.
            Select Case strSelectedTabName
                Case Is = "TabPageShipmentMethods"
                    ' dsOeCache may have no tables after a failed load. With fewer than two tables
                    ' the duplicate check is skipped, but the insert still goes ahead.
                    If dsOeCache.Tables.Count >= 2 Then
                        For k As Int32 = 0 To dsOeCache.Tables(1).Rows.Count - 1
                            ' String.Compare with ignoreCase True: a name that differs from an
                            ' existing method only in letter case counts as existing.
                            If String.Compare(txtCodeName.Text, CType(dsOeCache.Tables(1).Rows(k).Item("ShipMethod"), String), True) = 0 Then
                                MessageBox.Show("Ship Method exists. ", Me.Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                                txtCodeName.Focus()
                                Exit Sub
                            End If
                        Next
                    End If
                    '   validate numbers
                    Dim d1 As String = txtCode.Text
                    Dim d1d As Decimal = Nothing
                    ' Only the result of verifyDecimal.valid is used. The text is converted again
                    ' with CDec for the insert, so a value it accepts must also parse with CDec.
                    If verifyDecimal.valid(d1, d1d) = False Then
                        txtCode.ToolTip = "Value must be a number"
                        txtCode.Background = Brushes.Yellow
                        Exit Sub
                    End If
                    ' txtCode2 must be zero or a positive whole number. It is sent unchanged as
                    ' the Code string.
                    If isWholeNumberPlusZero.valid(txtCode2.Text) = False Then
                        txtCode2.ToolTip = "Value must be a number"
                        txtCode2.Background = Brushes.Yellow
                        Exit Sub
                    End If
                    If Not adminAttributeInsert(txtCodeName.Text, "disp_methods", CDec(txtCode.Text), txtCode2.Text) Then Exit Sub
                    ' Clearing makes loadAttributesCacheOE fetch again, so the new method appears
                    ' after loadPage.
                    dsOeCache.Tables.Clear()
                    '   verify if code name exists already
                Case Is = "TabPageMaterial"
                    Dim strCodeName As String
                    ' The duplicate check compares against the Material column, ignoring case.
                    For n As Int32 = 0 To dsAttributesCache.Tables(0).Rows.Count - 1       'test for name duplicates
                        strCodeName = CStr(dsAttributesCache.Tables(0).Rows(n).Item("Material"))
                        If String.Compare(txtCodeName.Text, strCodeName, True) = 0 Then
                            MessageBox.Show("Attribute exists. ", Me.Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                            txtCodeName.Focus()
                            Exit Sub
                        End If
                    Next
                    ' Emptying the set after the insert means the loadPage below binds to a fresh
                    ' server copy that includes the new row.
                    If Not adminAttributeInsert(txtCodeName.Text, "inv_mat", 0, "") Then Exit Sub
                    dsAttributesCache.Tables.Clear()
                Case Is = "TabPageInventory2"
                    Dim strCodeName As String
                    For n As Int32 = 0 To dsAttributesCache.Tables(6).Rows.Count - 1       'test for name duplicates
                        strCodeName = CStr(dsAttributesCache.Tables(6).Rows(n).Item("CodeName"))
                        If String.Compare(txtCodeName.Text, strCodeName, True) = 0 Then
                            MessageBox.Show("Attribute exists. ", Me.Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                            txtCodeName.Focus()
                            Exit Sub
                        End If
                    Next
                    ' Brands send only a name: value 0 and an empty code.
                    If Not adminAttributeInsert(txtCodeName.Text, "inv_brd", 0, "") Then Exit Sub
                    dsAttributesCache.Tables.Clear()
                Case Is = "TabPageCustomerRegion"
                    If txtCodeName.Text = "" Then Exit Sub
                    For n As Int32 = 0 To dsCustTypeStatus.Tables(2).Rows.Count - 1       'test for name duplicates
                        If String.Compare(txtCodeName.Text, CType(dsCustTypeStatus.Tables(2).Rows(n).Item("Region"), String), True) = 0 Then
                            MessageBox.Show("Attribute exists. ", Me.Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                            txtCodeName.Focus()
                            Exit Sub
                        End If
                    Next
                    If Not adminAttributeInsert(txtCodeName.Text, "cu_rg", 0, "") Then Exit Sub
                    ' Clearing makes loadCustomerTypesStatusRegion fetch the regions again,
                    ' including the new one.
                    dsCustTypeStatus.Tables.Clear()
                Case Is = "TabPageProduction"
                    ' A production cost code needs both a name from txtCodeName and a code from
                    ' txtCode.
                    If txtCode.Text = "" Then
                        MsgBox("Enter code", MsgBoxStyle.OkOnly, Me.Title)
                        Exit Sub
                    End If
                    Dim strCodeDesc As String
                    ' Duplicates are checked on the Code column against txtCode, not on the name.
                    ' Two cost codes may share a description but not a code.
                    For n As Int32 = 0 To dsAttributesCache.Tables(1).Rows.Count - 1       'test for name duplicates
                        strCodeDesc = CStr(dsAttributesCache.Tables(1).Rows(n).Item("Code"))
                        If String.Compare(txtCode.Text, strCodeDesc, True) = 0 Then
                            MessageBox.Show("Attribute exists. ", Me.Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                            txtCodeName.Focus()
                            Exit Sub
                        End If
                    Next
                    ' Sends the name as the value to insert and txtCode as the code, under type
                    ' inv_dc_ty.
                    If Not adminAttributeInsert(txtCodeName.Text, "inv_dc_ty", 0, txtCode.Text) Then Exit Sub
                    dsAttributesCache.Tables.Clear()
            End Select
            ' Reached only when no branch exited early, so the saved caption follows a successful
            ' insert, or a tab with no branch here.
            Call loadPage(selectedTab.Name.ToString)
            txtCaptionText.Text = Strings1.RecordSaved()
        Catch ex As Exception
            ' Failures, such as a missing table index or a failed CDec, are logged. The caption
            ' keeps its prior text.
            ErrorLog.WriteMsg(StringsE.UnableToSaveRecord(Me.Title), ex, False)
        End Try
    End Sub
    '   UPDATES WHAT EVER HAS CHANGED IN LISTBOX with btnUpdateListBox1 function
    Private Sub btnUpdateListBox1_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Dim tb1 As TextBox, tb1a As TextBox, tb1b As TextBox
        Dim s As DataTemplate, t As DataTemplate
        Dim exp As BindingExpression
        ' Uses the collection view's current item to find the row's container, but sends
        ' SelectedValue, so both must refer to the same row.
        Dim myView As DataRowView = CType(ListBox1.Items.CurrentItem, DataRowView)
        Dim lbi As ListBoxItem = CType(ListBox1.ItemContainerGenerator.ContainerFromItem(myView), ListBoxItem)
        ' The first ContentPresenter under the ListBoxItem is where the item template is applied.
        ' DataTemplate.FindName needs that presenter as templated parent to find the named text
        ' boxes.
        Dim TBox = Me.GetObjectOfTypeInVisualTree(Of ContentPresenter)(lbi)
        Dim selectedTab As TabItem = CType(TabControl1.SelectedItem, TabItem)
        Dim strSelectedTabName As String = selectedTab.Name.ToString
        Select Case strSelectedTabName
            Case Is = "TabPageShipmentMethods"

                ' Both number fields are checked before any server call. A failed box turns
                ' yellow; a passing box is reset to white.
                t = CType(Me.Resources("ShipMethodCodesEditable"), DataTemplate)
                tb1 = CType(t.FindName("txtListBox1CodeName", TBox), TextBox)
                tb1a = CType(t.FindName("txtListBox1Code", TBox), TextBox)
                '   validate Cost
                Dim d1 As String = tb1a.Text
                Dim d1d As Decimal = Nothing
                If verifyDecimal.valid(d1, d1d) = False Then
                    tb1a.ToolTip = "Value must be a positive number"
                    tb1a.Background = Brushes.Yellow
                    Exit Sub
                Else
                    tb1a.Background = Brushes.White
                End If
                '   validate Terms
                tb1b = CType(t.FindName("txtListBox1Code2", TBox), TextBox)
                If isWholeNumberPlusZero.valid(tb1b.Text) = False Then
                    tb1b.ToolTip = "Value must be a number"
                    tb1b.Background = Brushes.Yellow
                    Exit Sub
                Else
                    tb1b.Background = Brushes.White
                End If
                ' The Terms text goes as the Code argument and the cost as Value.
                If Not adminAttributeUpdate(CInt(ListBox1.SelectedValue), "disp_methods", tb1.Text, CDec(tb1a.Text), tb1b.Text) Then Exit Sub
                txtCaptionText.Text = Strings1.RecordUpdated(tb1.Text)
            Case Is = "TabPageMaterial"
                s = CType(Me.Resources("MaterialCodesEditable"), DataTemplate)
                tb1 = CType(s.FindName("txtListBox1CodeName", TBox), TextBox)
                exp = tb1.GetBindingExpression(TextBox.TextProperty)
                ' UpdateSource writes the typed text into the bound DataRowView now, without
                ' waiting for the box to lose focus, so the local row matches what is sent.
                exp.UpdateSource()
                If Not adminAttributeUpdate(CInt(ListBox1.SelectedValue), "inv_mat", tb1.Text, CDec(0), "") Then Exit Sub
                txtCaptionText.Text = Strings1.RecordUpdated(tb1.Text)
            Case Is = "TabPageInventory2"
                s = CType(Me.Resources("BrandCodesEditable"), DataTemplate)
                tb1 = CType(s.FindName("txtListBox1CodeName", TBox), TextBox)
                exp = tb1.GetBindingExpression(TextBox.TextProperty)
                exp.UpdateSource()
                If Not adminAttributeUpdate(CInt(ListBox1.SelectedValue), "inv_brd", tb1.Text, CDec(0), "") Then Exit Sub
                txtCaptionText.Text = Strings1.RecordUpdated(tb1.Text)
            Case Is = "TabPageCustomerRegion"
                t = CType(Me.Resources("RegionCodesEditable"), DataTemplate)
                tb1 = CType(t.FindName("txtListBox1CodeName", TBox), TextBox)
                exp = tb1.GetBindingExpression(TextBox.TextProperty)
                exp.UpdateSource()
                If Not adminAttributeUpdate(CInt(ListBox1.SelectedValue), "cu_rg", tb1.Text, CDec(0), "") Then Exit Sub
                txtCaptionText.Text = Strings1.RecordUpdated(tb1.Text)
            Case Is = "TabPageProduction"
                s = CType(Me.Resources("ProductionCostCodesEditable"), DataTemplate)
                tb1 = CType(s.FindName("txtListBox1CodeName", TBox), TextBox)
                exp = tb1.GetBindingExpression(TextBox.TextProperty)
                exp.UpdateSource()
                tb1a = CType(s.FindName("txtListBox1Code", TBox), TextBox)
                ' Cost codes send both the name and the code text; the code box's binding is not
                ' pushed first.
                If Not adminAttributeUpdate(CInt(ListBox1.SelectedValue), "inv_dc_ty", tb1.Text, CDec(0), tb1a.Text) Then Exit Sub
                txtCaptionText.Text = Strings1.RecordUpdated(tb1.Text)
        End Select
    End Sub
    '   DELETES listbox ITEMERASE DATAROW FROM LISTBOX AND DATATABLE
    Private Sub btnDeleteListBox1_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Dim intUsage As Integer                             'the quantity of uses of this particular choice
        Dim ans As String
        ' The list index is used directly as the row index of the backing table. This holds only
        ' while the DefaultView is unsorted and unfiltered, so that view order equals Rows order.
        Dim n As Integer = ListBox1.SelectedIndex
        Dim strAttributeName As String = ""
        Dim selectedTab As TabItem = CType(TabControl1.SelectedItem, TabItem)
        Dim strSelectedTabName As String = selectedTab.Name.ToString
        Select Case strSelectedTabName
            Case Is = "TabPageShipmentMethods"
                ' Count is the usage figure loaded with the data. It is read before the prompt but
                ' acted on only after the user confirms.
                intUsage = CInt(dsOeCache.Tables(1).Rows(n).Item("Count"))
                ans = CType(MsgBox("Delete Code? ", MsgBoxStyle.OkCancel, Me.Title), String)
                ' Cancel leaves the page and the server untouched.
                If ans = MsgBoxResult.Cancel Then Exit Sub
                strAttributeName = CStr(dsOeCache.Tables(1).Rows(n).Item("ShipMethod"))
                ' Rows still in use are refused, so the server is never asked to remove them.
                If intUsage > 0 Then
                    MessageBox.Show("This item is in use - unable to delete", "Delete Command", MessageBoxButton.OK, MessageBoxImage.Asterisk)
                    Exit Sub
                End If
                If Not adminAttributeRemove(CInt(ListBox1.SelectedValue), "disp_methods") Then Exit Sub
                ' The local row is deleted only after the server reports success. AcceptChanges
                ' then drops it from the table, so the bound view loses it without a reload. Here
                ' AcceptChanges covers all of dsOeCache; the other branches call it per table.
                dsOeCache.Tables(1).Rows(n).Delete()
                dsOeCache.AcceptChanges()
            Case Is = "TabPageMaterial"
                intUsage = CInt(dsAttributesCache.Tables(0).Rows(n).Item("Count"))
                ans = CType(MsgBox("Delete Code?", MsgBoxStyle.OkCancel, Me.Title), String)
                If ans = MsgBoxResult.Cancel Then Exit Sub
                strAttributeName = CStr(dsAttributesCache.Tables(0).Rows(n).Item("Material"))
                If intUsage > 0 Then
                    MessageBox.Show("This item is in use - unable to delete", "Delete Command", MessageBoxButton.OK, MessageBoxImage.Asterisk)
                    Exit Sub
                End If
                If Not adminAttributeRemove(CInt(ListBox1.SelectedValue), "inv_mat") Then Exit Sub
                dsAttributesCache.Tables(0).Rows(n).Delete()
                dsAttributesCache.Tables(0).AcceptChanges()
            Case Is = "TabPageInventory2"
                intUsage = CInt(dsAttributesCache.Tables(6).Rows(n).Item("Count"))
                ans = CType(MsgBox("Delete Code?", MsgBoxStyle.OkCancel, Me.Title), String)
                If ans = MsgBoxResult.Cancel Then Exit Sub
                strAttributeName = CStr(dsAttributesCache.Tables(6).Rows(n).Item("CodeName"))
                If intUsage > 0 Then
                    MessageBox.Show("This item is in use - unable to delete", "Delete Command", MessageBoxButton.OK, MessageBoxImage.Asterisk)
                    Exit Sub
                End If
                If Not adminAttributeRemove(CInt(ListBox1.SelectedValue), "inv_brd") Then Exit Sub
                dsAttributesCache.Tables(6).Rows(n).Delete()
                dsAttributesCache.Tables(6).AcceptChanges()
            Case Is = "TabPageCustomerRegion"
                intUsage = CInt(dsCustTypeStatus.Tables(2).Rows(n).Item("Count"))
                ans = CType(MsgBox("Delete Code?", MsgBoxStyle.OkCancel, Me.Title), String)
                If ans = MsgBoxResult.Cancel Then Exit Sub
                strAttributeName = CStr(dsCustTypeStatus.Tables(2).Rows(n).Item("Region"))
                If intUsage > 0 Then
                    MessageBox.Show("This item is in use - unable to delete", "Delete Command", MessageBoxButton.OK, MessageBoxImage.Asterisk)
                    Exit Sub
                End If
                If Not adminAttributeRemove(CInt(ListBox1.SelectedValue), "cu_rg") Then Exit Sub
                dsCustTypeStatus.Tables(2).Rows(n).Delete()
                dsCustTypeStatus.Tables(2).AcceptChanges()
            Case Is = "TabPageProduction"
                intUsage = CInt(dsAttributesCache.Tables(1).Rows(n).Item("Count"))
                ans = CType(MsgBox("Delete Code?", MsgBoxStyle.OkCancel, Me.Title), String)
                If ans = MsgBoxResult.Cancel Then Exit Sub
                strAttributeName = CStr(dsAttributesCache.Tables(1).Rows(n).Item("CodeDescription"))
                If intUsage > 0 Then
                    MessageBox.Show("This item is in use - unable to delete", "Delete Command", MessageBoxButton.OK, MessageBoxImage.Asterisk)
                    Exit Sub
                End If
                'anyone with rejects attached must be no longer have any record of association
                If Not adminAttributeRemove(CInt(ListBox1.SelectedValue), "inv_dc_ty") Then Exit Sub
                dsAttributesCache.Tables(1).Rows(n).Delete()
                dsAttributesCache.Tables(1).AcceptChanges()
        End Select
        ' Uses the name read before deletion. It stays empty for a tab without a branch.
        txtCaptionText.Text = Strings1.RecordDeleted(strAttributeName)
    End Sub
#End Region
#Region "lower level listbox code and text array widgetadmin"
    '   ADDS A NEW CODE TO THIS SECTION OF LISTBOXES EDITABLE LISTBOX
    Private Sub btnNew2_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Try
            If My.Settings.RoleID <> 2 Then
                MsgBox("You do not have permission for this action", MsgBoxStyle.OkOnly, Me.Title)
                Exit Sub
            End If
            Dim selectedTab As TabItem = CType(TabControl1.SelectedItem, TabItem)
            Dim strSelectedTabName As String = selectedTab.Name.ToString
            '   get the Code based on the Code Name and the Tab type designation
            If txtSelectedItem2.Text = "" Then
                Exit Sub
            End If
            Select Case strSelectedTabName
                Case Is = "TabPageMaterial"
                    '   material sizes should be loaded into inventory inv_sz table by adding one record by using attribinsert with type="inv_sz" and parentID with extra field as the data type
                    '   we only want to add one record created when the admin creates a new size
                    If Not adminAttributeInsert(txtSelectedItem2.Text, "inv_sz", 0, txt2ListBox2.Text) Then Exit Sub
                    ' Clearing the set is followed by loadPage, which reloads through
                    ' loadAttributesCache.
                    dsAttributesCache.Tables.Clear()
                ' An empty branch: the region and equipment tabs still reload and show the saved
                ' caption.
                Case Is = "TabPageCustomerRegion"
                Case Is = "TabPageProduction"
                    If txt2ListBox2.Text = "" Then
                        MsgBox("Enter code", MsgBoxStyle.OkOnly, Me.Title)
                        Exit Sub
                    End If
                    ' A new reject type is refused when its code matches an existing Code in table
                    ' 2, ignoring case.
                    For n As Int32 = 0 To dsAttributesCache.Tables(2).Rows.Count - 1       'test for name duplicates
                        If String.Compare(txt2ListBox2.Text, CType(dsAttributesCache.Tables(2).Rows(n).Item("Code"), String), True) = 0 Then
                            MsgBox("Attribute exists. ", MsgBoxStyle.Exclamation, Me.Title)
                            txtSelectedItem2.Focus()
                            Exit Sub
                        End If
                    Next
                    ' Sends the name from txtSelectedItem2 and the code from txt2ListBox2 under
                    ' type inv_rj_ty.
                    If Not adminAttributeInsert(txtSelectedItem2.Text, "inv_rj_ty", 0, txt2ListBox2.Text) Then Exit Sub
                    dsAttributesCache.Tables.Clear()
                Case Is = "TabPageEquipment"
            End Select
            Call loadPage(selectedTab.Name.ToString)
            txtCaptionText.Text = Strings1.RecordSaved()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToSaveRecord(Me.Title), ex, False)
        End Try
    End Sub
    '   UPDATES WHAT EVER HAS CHANGED IN LISTBOX with btnUpdateListBox1 function
    Private Sub btnUpdateListBox2_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        If My.Settings.RoleID <> 2 Then
            MsgBox("You do not have permission for this action", MsgBoxStyle.OkOnly, Me.Title)
            Exit Sub
        End If
        Dim tb2t As TextBox, tb2 As TextBox
        Dim t2 As DataTemplate, s2 As DataTemplate
        Dim exp2 As BindingExpression
        ' Same lookup as btnUpdateListBox1_Click, applied to ListBox2's current item and
        ' container.
        Dim myView As DataRowView = CType(ListBox2.Items.CurrentItem, DataRowView)
        Dim lbi As ListBoxItem = CType(ListBox2.ItemContainerGenerator.ContainerFromItem(myView), ListBoxItem)
        Dim TBox = Me.GetObjectOfTypeInVisualTree(Of ContentPresenter)(lbi)
        Dim selectedTab As TabItem = CType(TabControl1.SelectedItem, TabItem)
        Dim strSelectedTabName As String = selectedTab.Name.ToString
        Select Case strSelectedTabName
            Case Is = "TabPageMaterial"
                t2 = CType(Me.Resources("InventorySizeCodesEditable"), DataTemplate)
                tb2t = CType(t2.FindName("txtListBox2CodeName", TBox), TextBox)
                tb2 = CType(t2.FindName("txtListBox2Code", TBox), TextBox)
                ' The Material branch sends the box texts without calling UpdateSource first,
                ' unlike the Production branch below.
                If Not adminAttributeUpdate(CInt(ListBox2.SelectedValue), "inv_sz", tb2t.Text, CDec(0), tb2.Text) Then Exit Sub
                txtCaptionText.Text = Strings1.RecordUpdated(tb2t.Text)
            Case Is = "TabPageProduction"
                s2 = CType(Me.Resources("RejectCodesEditable"), DataTemplate)
                tb2t = CType(s2.FindName("txtListBox2CodeName", TBox), TextBox)
                exp2 = tb2t.GetBindingExpression(TextBox.TextProperty)
                ' Pushes the edited name into the bound row before the server call.
                exp2.UpdateSource()
                tb2 = CType(s2.FindName("txtListBox2Code", TBox), TextBox)
                If Not adminAttributeUpdate(CInt(ListBox2.SelectedValue), "inv_rj_ty", tb2t.Text, CDec(0), tb2.Text) Then Exit Sub
                txtCaptionText.Text = Strings1.RecordUpdated(tb2t.Text)
        End Select
    End Sub
    '   DELETES listbox ITEMERASE DATAROW FROM LISTBOX AND DATATABLE
    Private Sub btnDeleteListBox2_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        If My.Settings.RoleID <> 2 Then
            MsgBox("You do not have permission for this action", MsgBoxStyle.OkOnly, Me.Title)
            Exit Sub
        End If
        ' Same index rule as btnDeleteListBox1_Click: the list position is used as the table row
        ' index.
        Dim n As Integer = ListBox2.SelectedIndex
        Dim intUsage As Integer                             'the quantity of uses of this particular choice
        Dim ans As String
        Dim strItemName As String = ""
        Dim selectedTab As TabItem = CType(TabControl1.SelectedItem, TabItem)
        Dim strSelectedTabName As String = selectedTab.Name.ToString
        Select Case strSelectedTabName
            Case Is = "TabPageMaterial"
                intUsage = CInt(dsAttributesCache.Tables(5).Rows(n).Item("Count"))
                ans = CType(MsgBox("Delete Code?", MsgBoxStyle.OkCancel, Me.Title), String)
                If ans = MsgBoxResult.Cancel Then Exit Sub
                strItemName = CStr(dsAttributesCache.Tables(5).Rows(n).Item("CodeName"))
                If intUsage > 0 Then
                    MessageBox.Show("This item is in use - unable to delete", "Delete Command", MessageBoxButton.OK, MessageBoxImage.Asterisk)
                    Exit Sub
                End If
                ' Removal on the server comes first. The local row is deleted and accepted only if
                ' it succeeds.
                If Not adminAttributeRemove(CInt(ListBox2.SelectedValue), "inv_sz") Then Exit Sub
                dsAttributesCache.Tables(5).Rows(n).Delete()
                dsAttributesCache.Tables(5).AcceptChanges()
                txtCaptionText.Text = strItemName & " Deleted"
            Case Is = "TabPageProduction"
                intUsage = CInt(dsAttributesCache.Tables(2).Rows(n).Item("Count"))
                ans = CType(MsgBox("Delete Code?", MsgBoxStyle.OkCancel, Me.Title), String)
                If ans = MsgBoxResult.Cancel Then Exit Sub
                strItemName = CStr(dsAttributesCache.Tables(2).Rows(n).Item("CodeDescription"))
                If intUsage > 0 Then
                    MessageBox.Show("This item is in use -unable to delete", "Delete Command", MessageBoxButton.OK, MessageBoxImage.Asterisk)
                    Exit Sub
                End If
                If Not adminAttributeRemove(CInt(ListBox2.SelectedValue), "inv_rj_ty") Then Exit Sub
                dsAttributesCache.Tables(2).Rows(n).Delete()
                dsAttributesCache.Tables(2).AcceptChanges()
        End Select
        ' Overwrites the caption set inside the branch with the standard deleted message.
        txtCaptionText.Text = Strings1.RecordDeleted(strItemName)
    End Sub
#End Region
#Region "page_unload"
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        ' Unloaded is raised whenever the page leaves its navigation host, including when a
        ' hyperlink opens a report page, so the flush happens then too.
        AttributesCacheRefresh()
    End Sub
    '   refresh current tab listbox(s) when exiting and mark as changed for rebuilding when re-entered
    Private Sub AttributesCacheRefresh()
        '   early Finalization 6/2012 for error prevention and timing
        Me.Cursor = Cursors.Wait
        txtCaptionText.Text = "Refreshing before closing..... "
        ' The flush means the next loadAttributesCache call, here or on another visit, goes
        ' through a flushed AttributeCache. The page's own sets keep their rows until they are
        ' reloaded.
        AttributeCache.flushAllCaches()
    End Sub
#End Region

End Class
