' Shows one completed production order item across tabs: standard costs, rejects, issues,
' locations and batch back orders. Each tab load calls a service channel, replaces the shared
' dtRecords table, binds it to that tab's list view and writes a record count into the caption.
' The Excel, print and clipboard buttons work on dtRecords, so they output whichever tab was
' loaded last. The selected tab index is saved to the current-user registry on unload and restored
' on load. Option Compare Text makes the tab-name tests in loadPage case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports gartara
Imports pelrirex

''' <summary>
''' Interaction logic for prod_comp_item_order.xaml
''' </summary>
Partial Public Class ProdCompItemOrderPage
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Gate flag: 0 while Page_Loaded restores the tab and collapses tabs, 1 afterwards;
    ''' tab1_SelectionChanged and loadPage return at once while it is 0, so selection changes raised
    ''' during setup trigger no service calls.
    ''' </summary>
    Dim lf As Integer
    ''' <summary>
    ''' Key passed to the standard costs, rejects and batch back order loaders, and to
    ''' SalesOrderLinePage.
    ''' </summary>
    Private m_RecordID As Integer      'production job order
    ''' <summary>
    ''' Key passed to the locations and issue details loaders.
    ''' </summary>
    Private m_WorkOrderID As Integer      'production job order
    ''' <summary>
    ''' Shared by every loader and replaced on each tab load; export, print and clipboard read it,
    ''' so they reflect the most recently loaded tab.
    ''' </summary>
    Private dtRecords As DataTable = New DataTable
    Private m_isCurrent As Boolean
    ''' <summary>
    ''' Compared with 200: below 200 hides the View Sales Order button; 200 and above hides the
    ''' Batch tab and lets that button navigate.
    ''' </summary>
    Private m_OrderSourceID As Integer


    ''' <summary>
    ''' Display values go straight into the header controls; Title becomes both the window title and
    ''' the page title, which later appear in error messages and the print header.
    ''' </summary>
    Public Sub New(WorkOrderID As Integer, RecordID As Integer, Title As String, JobNo As String, ItemNo As String, OrderQty As String, OrderSourceID As Integer, isCurrent As Boolean)
        ' This call is required by the designer.
        InitializeComponent()


        m_WorkOrderID = WorkOrderID
        m_RecordID = RecordID
        m_isCurrent = isCurrent
        txtSelectedJobNo.Text = JobNo
        txtItemNumber.Text = ItemNo
        lblOrderQty.Text = OrderQty
        m_OrderSourceID = OrderSourceID

        Me.WindowTitle = Title
        Me.Title = Title

    End Sub

    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Reset to 0 so that the SelectedIndex change and the Batch collapse below are ignored by
        ' the selection handler.
        lf = 0
        Try
            statBarSettings()

            Dim RegistryKey As Microsoft.Win32.RegistryKey
            ' The key is opened writable under the current user and named after the page; on first
            ' run it is Nothing and the tab selected in XAML stays.
            RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not RegistryKey Is Nothing Then
                ' The index is applied before the Batch tab is collapsed; a saved Batch index is
                ' moved to the first tab for orders at 200 and above.
                MainTabControl.SelectedIndex = Convert.ToInt32(RegistryKey.GetValue("pos", 0))
                RegistryKey.Close()
            End If

            If m_OrderSourceID < 200 Then       'is sales
                btnViewSalesOrder.Visibility = Visibility.Collapsed
            Else

                TabPageBatch.Visibility = Visibility.Collapsed
                If MainTabControl.SelectedItem Is TabPageBatch Then MainTabControl.SelectedIndex = 0
            End If
            lf = 1

            ' Selection events were ignored while lf was 0, so the restored tab is loaded here
            ' exactly once; for example, a saved pos of 2 loads the tab at index 2.
            Dim ti As TabItem = CType(MainTabControl.SelectedItem, TabItem)
            loadPage(ti.Name, CStr(ti.Header))

        Catch ex As Exception
            ' Errors are logged without rethrowing, so the page stays open with whatever loaded.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try

    End Sub

    Private Sub statBarSettings()

    End Sub

    Private Sub btnHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()

        ' The help window is opened non-modally, centred on the screen, at the purchasing index.
        Dim helpF As New ManualWindow(UserManual.PurchasingIndex, WindowTitle)
        helpF.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        helpF.Show()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        closeEventNav()
    End Sub

    Private Sub closeEventNav()
        '-----------------------------------------------------------------------
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else

            Dim stacknav = Navigation.NavigationService.GetNavigationService(Me)
            Dim rm As New DashboardPage
            stacknav.Navigate(rm)

        End If
    End Sub

    Private Sub btnViewSalesOrder_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' KeepAlive False lets the journal drop this instance when leaving for the sales order.
        ' Only order sources of 200 and above navigate, passing m_RecordID.
        KeepAlive = False
        If m_OrderSourceID < 200 Then       'is sales

        Else
            Dim stacknav = Navigation.NavigationService.GetNavigationService(Me)
            Dim rm As New SalesOrderLinePage(m_RecordID, False)
            stacknav.Navigate(rm)

        End If
        '-----------------------------------------------------------------------
    End Sub

    Private Sub lv1_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Marking the event handled stops the routed SelectionChanged from bubbling up to the tab
        ' control, where it would be taken for a tab change and reload the tab.
        e.Handled = True
    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)

        ' e.Source is assumed to be a TextBlock; any other source throws InvalidCastException.
        Dim ctrl As TextBlock = CType(e.Source, TextBlock)
        ctrl.TextDecorations = TextDecorations.Underline

    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)

        Dim ctrl As TextBlock = CType(e.Source, TextBlock)
        ctrl.TextDecorations = Nothing

    End Sub

#Region "navigation"

    Private Sub MouseUp_HyperLinkItemNumber(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim a As TextBlock = CType(e.Source, TextBlock)

        Dim stacknav = Navigation.NavigationService.GetNavigationService(Me)
        ' The clicked item number text is the key for the details page.
        Dim rm As New ItemDetailsPage(a.Text)
        stacknav.Navigate(rm)

    End Sub

#End Region

    Private Sub btnExcelDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        '----------------------------------------------------------------------
        Dim ti As TabItem = CType(MainTabControl.SelectedItem, TabItem)


        ' Exports dtRecords, that is the last loaded tab, not necessarily the visible one if its
        ' load failed.
        Dim CopyTo As New ExcelPrintData
        CopyTo.CopyToExcel(dtRecords, "")
        '----------------------------------------------------------------------

    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        '----------------------------------------------------------------------
        Dim ti As TabItem = CType(MainTabControl.SelectedItem, TabItem)

        Dim PrintDT As New PrintGrids
        ' A copy is passed so the print job doesn't share the table bound to the list view.
        PrintDT.SourceTable = dtRecords.Copy

        ' The subtitle combines the job number with the current tab header; item number and order
        ' quantity fill the remaining header fields.
        PrintDT.PrintDatatable(Title, CStr("No: " + txtSelectedJobNo.Text + "   " + ti.Header), "ItemNo:  " + txtItemNumber.Text, lblOrderQty.Text, False, True)
        '----------------------------------------------------------------------

    End Sub



    Private Sub btnCopyToClipBoard_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim ti As TabItem = CType(MainTabControl.SelectedItem, TabItem)
        Dim cx As String = Strings2.TableToString(dtRecords, True)
        ' Passing True keeps the text on the clipboard after the application exits.
        Clipboard.SetDataObject(cx, True)

    End Sub

#Region "page navigation change"
    Private Sub tab1_SelectionChanged(sender As Object, e As System.Windows.RoutedEventArgs)
        'only uses header as status bar text
        '----------------------------------------------------------

        If lf = 0 Then Exit Sub     'page not loaded yet
        MainTabControl.Focus()
        Dim ti As TabItem = CType(MainTabControl.SelectedItem, TabItem)

        loadPage(ti.Name, CStr(ti.Header))
        e.Handled = True


    End Sub

    ''' <summary>
    ''' Dispatches on the tab's Name. An unmatched name only sets the caption to the header. Each
    ''' loader sets the caption from its table's row count; the branches then overwrite it with the
    ''' list's item count, which keeps the previous items when a load failed.
    ''' </summary>
    Private Sub loadPage(tabname As String, tabheader As String)
        If lf = 0 Then Exit Sub     'page not loaded yet
        txtCaptionText.Text = tabheader

        If tabname = "TabPageStandardCosts" Then
            loadStandardCosts()

        ElseIf tabname = "TabPageReject" Then
            getProductionRejectsDB()
            txtCaptionText.Text = Strings1.RecordsFound(lvRejects.Items.Count)

        ElseIf tabname = "TabPageIssue" Then
            getIssueDetailsDB()
            txtCaptionText.Text = Strings1.RecordsFound(lvShipments.Items.Count)

        ElseIf tabname = "TabPageLocations" Then
            loadBomLocations()
            txtCaptionText.Text = Strings1.RecordsFound(lvLocations.Items.Count)

        ElseIf tabname = "TabPageBatch" Then
            loadBackOrdersInBatch()
            txtCaptionText.Text = Strings1.RecordsFound(lvBatch.Items.Count)
        End If

    End Sub

#End Region

    Private Sub btngetSystemSerialNo_Click(sender As Object, e As System.Windows.RoutedEventArgs)
    End Sub

    Private Sub btnIssueSerialNos_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        '--------------------------------------------------------------------

    End Sub

    Private Sub loadBomLocations()

        Try

            ' The channel is closed on success; on failure it is aborted, not closed, and the
            ' exception rethrown to the outer catch, which logs it.
            Dim fc = ChannelFactoryOp.CreateChannel
            Try
                dtRecords = fc.rptloadCompletedLineLocations(m_WorkOrderID, My.Settings.UserID, m_UserS).Tables(0)
                CType(fc, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(fc, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try

            ' The columns stay in the rows but are flagged Hidden; if the service omits either
            ' column, Columns returns Nothing and the resulting exception is logged by the outer
            ' catch.
            dtRecords.Columns("JobNoID").ColumnMapping = MappingType.Hidden
            dtRecords.Columns("LotID").ColumnMapping = MappingType.Hidden


            lvLocations.ItemsSource = dtRecords.DefaultView
            txtCaptionText.Text = Strings1.RecordsFound(dtRecords.Rows.Count)

        Catch ex As Exception
            Dim ms As String = Me.Title + " , Error  - unable to load data"
            ErrorLog.WriteMsg(ms, ex, False)

        End Try

    End Sub

#Region "navigation to lotdetails"

    Private Sub MouseUp_HyperLinkLotNo(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim a As TextBlock = CType(e.Source, TextBlock)
        Dim stacknav = Navigation.NavigationService.GetNavigationService(Me)
        ' The lot ID comes from the TextBlock Tag; CInt turns Nothing into 0 and throws on
        ' non-numeric text, which nothing here catches.
        Dim rm As New LotRecordPage(CInt(a.Tag))
        stacknav.Navigate(rm)

    End Sub

#End Region

    Private Sub loadStandardCosts()


        Dim glp As serviceDataContracts.glData
        Try

            ' Assigning Nothing gives glp its default values before both dates are set to the
            ' current time.
            glp = Nothing
            glp.fromDate = Now
            glp.tillDate = Now
            Dim totalCosts As Decimal

            Dim fc = ChannelFactoryOp.CreateChannel
            Try
                dtRecords = fc.rptloadPeriodBuildVarCostCodeDetail(m_RecordID, "", glp, My.Settings.UserID, m_UserS).Tables(0)
                CType(fc, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(fc, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try

            lvStandardCosts.ItemsSource = dtRecords.DefaultView

            For x = 0 To dtRecords.Rows.Count - 1
                ' Each row adds UnitCost × Quantity × Unit as late-bound arithmetic; for example,
                ' rows (2.50, 4, 1) and (1.25, 2, 3) give 10.00 + 7.50 = 17.50. A DBNull value
                ' throws, which skips the total label and is logged.
                totalCosts += dtRecords.Rows(x)("UnitCost") * dtRecords.Rows(x)("Quantity") * (dtRecords.Rows(x)("Unit"))
            Next
            ' N2 formats the total with two decimals and group separators, after the currency
            ' symbol from settings.
            lblStandardCostsTotal.Text = "Total Costs: " + My.Settings.CurrencySymbol + totalCosts.ToString("N2")
            txtCaptionText.Text = Strings1.RecordsFound(CInt(dtRecords.Rows.Count.ToString))


        Catch ex As Exception
            Dim ms As String = Me.Title + " , Error  - unable to load data"
            ErrorLog.WriteMsg(ms, ex, False)

        End Try
    End Sub


    Private Function getProductionRejectsDB() As String
        Try
            Dim glp As serviceDataContracts.glData = Nothing
            glp.fromDate = Now
            glp.tillDate = Now

            Dim sKey = "key_jobno"
            Dim fc = ChannelFactoryOp.CreateChannel
            Try
                ' Rejects are fetched for m_RecordID under the key string, with the date range set
                ' to the current time.
                dtRecords = fc.rptloadPeriodProductionRejects(glp, sKey, m_RecordID, "", My.Settings.UserID, m_UserS).Tables(0)
                CType(fc, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(fc, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try

            lvRejects.ItemsSource = dtRecords.DefaultView
            txtCaptionText.Text = Strings1.RecordsFound(dtRecords.Rows.Count)

        Catch ex As Exception
            Dim ms As String = Me.Title + " , Error - Unable to load production reject report"
            ErrorLog.WriteMsg(ms, ex, False)
        End Try
        '------------------------------------------------------------
        Return ""
    End Function


#Region "navigation to issue details"
    Private Sub MouseUp_HyperLinkIssueNo(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim a As TextBlock = CType(e.Source, TextBlock)

        Dim stacknav = Navigation.NavigationService.GetNavigationService(Me)
        ' The Tag holds the issue ID handed to the shipment record page.
        Dim rankIssue As New ShipmentRecordPage(CInt(a.Tag))
        stacknav.Navigate(rankIssue)

    End Sub

#End Region

    Private Function getIssueDetailsDB() As String
        'requisition issue data from production order
        Try
            Dim fc = ChannelFactoryOp.CreateChannel
            Try
                ' Uses m_WorkOrderID, unlike the rejects and standard costs loaders, which use
                ' m_RecordID.
                dtRecords = fc.loadCompletedJobNoIssueDetails(m_WorkOrderID, My.Settings.UserID, m_UserS).Tables(0)
                CType(fc, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(fc, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try

            ' IssueID stays in the rows but is flagged Hidden.
            dtRecords.Columns("IssueID").ColumnMapping = MappingType.Hidden
            lvShipments.ItemsSource = dtRecords.DefaultView
            txtCaptionText.Text = Strings1.RecordsFound(dtRecords.Rows.Count)
        Catch ex As Exception
            Dim ms As String = Me.Title + " , Error - Unable to load issue report"
            ErrorLog.WriteMsg(ms, ex, False)
        End Try
        '------------------------------------------------------------
        Return ""
    End Function

    'batch back orders
    Private Sub loadBackOrdersInBatch()
        Try


            Dim fc = ChannelFactoryOp.CreateChannel
            Try
                ' This call returns a DataTable directly rather than a DataSet.
                dtRecords = fc.BackOrdersInBatch(m_RecordID, My.Settings.UserID, m_UserS)
                CType(fc, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(fc, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try

            lvBatch.ItemsSource = dtRecords.DefaultView
            txtCaptionText.Text = Strings1.RecordsFound(dtRecords.Rows.Count)

        Catch ex As Exception
            Dim ms As String = Me.Title + " , Error  - unable to load batch back orders"
            ErrorLog.WriteMsg(ms, ex, False)
        End Try


    End Sub

    Private Sub lvBatch_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Handled for the same reason as lv1_SelectionChanged.
        e.Handled = True

    End Sub


#Region "navigate to purchase order lines"
    Private Sub MouseUp_HyperLinkUpdateLineNoBackOrderInBatch(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim a As TextBlock = CType(e.Source, TextBlock)

        Dim stacknav = Navigation.NavigationService.GetNavigationService(Me)
        ' KeepAlive True keeps this instance in the journal, so Back returns to it rather than
        ' building a new page.
        KeepAlive = True        'set correctly when link is clicked
        Dim rm As New ProdItemOrderPage(0, CInt(a.Tag))
        stacknav.Navigate(rm)

        ' Colouring the link after navigating marks it as visited; the mark survives because the
        ' instance is kept alive.
        a.Foreground = Brushes.DarkRed

    End Sub

#End Region

    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        ' The tab index is saved on every unload, including navigation away, so the next visit
        ' reopens the same tab.
        writetoRegistry()
    End Sub

    Private Sub writetoRegistry()

        Try
            Dim RegistryKey As Microsoft.Win32.RegistryKey
            ' Opens the same key Page_Loaded reads; when it is missing, the parent and page
            ' subkeys are created under Software. The index is written as a string, which
            ' Convert.ToInt32 parses on load. Any exception is swallowed, so a failed save only
            ' loses the position.
            RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not RegistryKey Is Nothing Then
                RegistryKey.SetValue("pos", MainTabControl.SelectedIndex.ToString)
                RegistryKey.Close()
            Else
                ' The registry key didn't exist, so create it & write to it.
                Dim swKey As Microsoft.Win32.RegistryKey
                Dim RegKey As Microsoft.Win32.RegistryKey
                swKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                RegKey = swKey.CreateSubKey("Beltevex")
                RegistryKey = RegKey.CreateSubKey(Me.Name)
                RegKey.Close()
                swKey.Close()
                RegistryKey.SetValue("pos", MainTabControl.SelectedIndex.ToString)
                RegistryKey.Close()
            End If

        Catch ex As Exception
        End Try
    End Sub


End Class
