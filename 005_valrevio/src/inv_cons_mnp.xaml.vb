' Lists the consignment warehouses in lv1 and sends clicks on each row to setup, stock, account,
' report, import and transfer pages. On load it fills the status bar, binds the warehouse index
' table and then restores the last selected row from a per-user registry key named after the page;
' on unload it writes that row back. KeepAlive decides whether Loaded rebuilds the page: the
' warehouse link sets it before leaving, and Refresh clears it, empties the warehouse index caches
' and reloads. The clipboard, print and Excel buttons and the caption all read the same dtindex
' table that the list shows.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports pelrirex
Imports gartara.ReportEnums
Imports gartara.DocumentEnums

Partial Public Class WarehouseIndexPage
    Inherits System.Windows.Controls.Page

    Dim lf As Integer
    ''' <summary>
    ''' Starts as an empty table, so if loadPage fails before assigning it, the copy, print and
    ''' Excel buttons work on a table with no rows.
    ''' </summary>
    Dim dtindex As New DataTable

    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' When the warehouse link set KeepAlive to True, a return to this page skips the reload
        ' and the saved-row restore, so the list and its selection stay as they were.
        If KeepAlive = False Then
            statBarSettings()
            loadPage()
            ' Runs after loadPage because the saved index can only select a row once ItemsSource
            ' holds rows.
            loadKeys()

            e.Handled = True
        End If
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        Dim d1 = UserManual.SalesIndex
        Dim helpDialog As New ManualWindow(d1, WindowTitle) With {.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen}
        helpDialog.Show()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim NavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim nextPage = New InventoryMainPage
        Navigationservice.Navigate(nextPage)
    End Sub

    Private Sub mnuClose_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub

    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub

    Private Sub mnuAdminHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim FormForm As New frmAbout
        FormForm.Show()
    End Sub

    Private Sub statBarSettings()
        lblStatusUser.Text = "User: " & My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"

        txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString
        txtCaptionText.Text = "   >> Selected Warehouse: "

        imgStatusBarAppType.Stretch = Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18
        imgStatusBarAppType.ToolTip = StringsSrv.AppType
    End Sub

    Private Sub loadKeys()
        Dim key As Microsoft.Win32.RegistryKey
        ' Opens HKCU\SOFTWARE\Beltevex\<page Name> for writing; it returns Nothing on a first run
        ' before writeKeys has created the key, and the list then keeps its default selection.
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)

        ' Cookie exists
        If Not key Is Nothing Then
            ' The value is stored as a string and read with "0" as the default, so a missing value
            ' selects the first row; a saved -1 selects no row.
            lv1.SelectedIndex = Convert.ToInt32(key.GetValue("index", "0"))
            key.Close()
        End If
    End Sub

    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The second True in SetDataObject keeps the copied text on the clipboard after the
        ' application exits.
        Clipboard.SetDataObject(Strings2.TableToString(dtindex, True), True)
    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim prn As New PrintGrids
        ' PrintGrids gets a copy, so printing never touches the table bound to lv1.
        prn.SourceTable = dtindex.Copy
        prn.PrintDatatable(Title, "", "", "", False, True)

    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim xls As New ExcelPrintData
        xls.CopyToExcel(dtindex, "")

    End Sub

    Private Sub loadPage()
        Try
            dtindex = AttributeCache.WarehouseIndex(PlantTypes.ConsignmentWarehouse)
            ' PlantID stays in the view even though its mapping is hidden, and SelectedValuePath
            ' reads it so every row click can pass the plant's ID on.
            dtindex.Columns("PlantID").ColumnMapping = MappingType.Hidden
            lv1.ItemsSource = dtindex.DefaultView
            lv1.SelectedValuePath = "PlantID"
        Catch ex As Exception
            ' On failure the error is logged and the list keeps its previous source.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' CType throws unless the event source is a TextBlock, so these handlers belong on
        ' TextBlock links only.
        Dim text As TextBlock = CType(e.Source, TextBlock)
        text.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim text As TextBlock = CType(e.Source, TextBlock)
        text.TextDecorations = Nothing
    End Sub

    Private Sub MouseUp_HyperLinkUpdateWarehouseID(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' would want the value for the record selected only
        Dim fe As System.Windows.Controls.TextBlock = e.Source
        ' Walks up from the clicked TextBlock to its ListViewItem and selects that row, so
        ' SelectedValue gives the clicked warehouse and not the one selected before.
        Dim lvi As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, fe), ListViewItem)
        If lvi IsNot Nothing Then
            lvi.IsSelected = True
        End If

        ' don't reload the page
        KeepAlive = True

        ' open the selected warehouse
        Dim NavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        ' With no row selected, SelectedValue is Nothing and CInt gives 0, the same ID
        ' btnNewRecord uses for a new record.
        Dim nextPage = New PlantSetupPage(CInt(lv1.SelectedValue), PlantTypes.ConsignmentWarehouse)
        Navigationservice.Navigate(nextPage)

        ' mark as done
        e.Handled = True
    End Sub

    Private Sub HyperLinkCustomerAccountID_Click(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim a As TextBlock = CType(e.Source, TextBlock)
        ' An empty Tag converts to 0 too, so it stops at the check below.
        Dim cid As Integer = Convert.ToInt32(a.Tag)
        ' An AccountNo of 0 means no customer account is linked, so nothing opens.
        If cid = 0 Then Return

        ' load account history
        Dim NavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim nextPage = New AccountPage("SL", cid)
        Navigationservice.Navigate(nextPage)
        e.Handled = True
    End Sub

    Private Sub btnNewRecord_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' This will show a new record form
        Dim NavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        ' ID 0 opens PlantSetupPage as a blank consignment warehouse.
        Dim nextPage = New PlantSetupPage(0, PlantTypes.ConsignmentWarehouse)
        Navigationservice.Navigate(nextPage)
        e.Handled = True
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' stop re-writing the form and get data
        KeepAlive = False
        ' The cache is cleared first; otherwise WarehouseIndex could return the same cached table
        ' and the refresh would show nothing new.
        AttributeCache.clearWarehouseIndexCaches()
        loadPage()
    End Sub

    Private Sub Click_Nav_ImportLocations(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim NavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        ' The plant type goes in as its Integer value.
        Dim nextPage = New ImportItemLocationsPage(CInt(PlantTypes.ConsignmentWarehouse))
        NavigationService.Navigate(nextPage)
        e.Handled = True
    End Sub

    Private Sub lv1_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lv1.SelectedIndex >= 0 Then
            ' Indexes dtindex.Rows by list position, which matches the right row only while
            ' DefaultView keeps the table's own order.
            txtCaptionText.Text = "   >> Selected Warehouse: " + dtindex.Rows(lv1.SelectedIndex)("Name")
        End If
        e.Handled = True
    End Sub

    Private Sub Click_WarehouseSales(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim fb As System.Windows.Controls.Button = e.Source
        ' Same row lookup as the warehouse link, starting from the clicked button, so the stock
        ' page opens for that button's row.
        Dim lvi As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, fb), ListViewItem)
        If lvi IsNot Nothing Then
            lvi.IsSelected = True
        End If
        Dim NavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim nextPage = New ConsignmentStockPage(CInt(lv1.SelectedValue))
        NavigationService.Navigate(nextPage)
        e.Handled = True
    End Sub

    Private Sub HyperLinkTransferPage_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim NavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim nextPage = New BatchTransferPage("")
        Navigationservice.Navigate(nextPage)
    End Sub

    Private Sub hyTransactionsRpt_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Report on Inventory Movements
        Dim NavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        ' Passes the selected plant's ID, or 0 when no row is selected.
        Dim nextPage = New ReportPage(ReportKind.WarehouseTransactions, CInt(lv1.SelectedValue), "")
        Navigationservice.Navigate(nextPage)
        e.Handled = True
    End Sub

    Private Sub hyDocumentsRpt_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim NavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        ' Lists consignment stock issue documents without using the selected warehouse.
        Dim nextPage = New ReportPage(ReportKind.DocumentsByAttribute, DocumentSource.ConsignmentStockIssue, "")
        Navigationservice.Navigate(nextPage)
    End Sub

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Saves the selected row each time the page unloads, including when it is kept alive for a
        ' later return.
        writeKeys()
    End Sub

    Private Sub writeKeys()
        ' Any registry error is dropped; the selection is just not remembered for the next visit.
        Try
            Dim key As Microsoft.Win32.RegistryKey

            ' Cookies
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            ' Cookie exists
            If Not key Is Nothing Then
                ' Saved as a string to match the read in loadKeys; with nothing selected this
                ' stores -1.
                key.SetValue("index", lv1.SelectedIndex.ToString)
                key.Close()
            Else
                Dim regKey As Microsoft.Win32.RegistryKey
                Dim regSoftwareKey As Microsoft.Win32.RegistryKey
                Dim regMeKey As Microsoft.Win32.RegistryKey

                ' Builds the path from Software down; CreateSubKey opens Beltevex if it already
                ' exists and creates it otherwise.
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                regSoftwareKey = regKey.CreateSubKey("Beltevex")
                regMeKey = regSoftwareKey.CreateSubKey(Me.Name)

                ' Writes the same value name that loadKeys reads, so the next Page_Loaded can
                ' restore this row.
                regMeKey.SetValue("index", lv1.SelectedIndex.ToString)
                regMeKey.Close()
                regSoftwareKey.Close()
                regKey.Close()

            End If
        Catch ex As Exception
            'throw not important enough
        End Try
    End Sub


End Class
