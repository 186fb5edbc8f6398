' Shows a foreign ageing invoice gain and loss list that is fetched once from a service channel
' when the page loads. The fetched table is kept in m_dtRecords and bound to lv1, and the print,
' clipboard and Excel buttons all export that same table. The status bar is filled first; the load
' then replaces the user label with the record count. Close and OK return through the navigation
' journal, and two links open unrealised report pages.
Option Explicit On
Option Strict On


Imports System.Windows
Imports System.Windows.Controls
Imports System.Data
Imports System.Windows.Navigation
Imports valrevio.globals1
Imports System.ServiceModel.Channels
Imports System.ServiceModel
Imports gartara

Imports pelrirex


Partial Public Class ForeignAgeingLossGainPage
    ''' <summary>
    ''' Starts as an empty table, so exports made before a load or after a failed load produce an
    ''' empty table.
    ''' </summary>
    Dim m_dtRecords As New DataTable

#Region "FORM CONTEROLS"
#Region "Form Load"
    ''' <summary>
    ''' Order matters: loadpage overwrites lblStatusUser.Text with the record count, so the user
    ''' name set here remains only when the load fails.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        statBarSettings()
        loadpage()
    End Sub
    Private Sub statBarSettings()
        lblStatusUser.Text = "User: " & My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"
        txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString
        lblActivitySummary.Text = "Foreign Ageing Invoice Loss Gain " & Now.ToString(settings.getDisplayDateformat)
        imgStatusBarAppType.Stretch = System.Windows.Media.Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18
        imgStatusBarAppType.ToolTip = StringsSrv.AppType
    End Sub
#End Region
#Region " BUTTONS "
#Region "menu"
    ''' <summary>
    ''' Goes back when the journal has an entry, otherwise opens a new dashboard, for a page reached
    ''' with no history.
    ''' </summary>
    Private Sub mnuClose_Click(sender As Object, e As RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim pageHome = New DashboardPage
            NavigationService.GetNavigationService(Me).Navigate(pageHome)
        End If
    End Sub
    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub
    Private Sub mnuAdminHelp_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub mnuAdminAbout_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Dim oForm As New frmAbout
        oForm.Show()
    End Sub
#End Region
    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()

        Dim win = New ManualWindow(UserManual.HomePage, WindowTitle)
        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        win.Show()

    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim pageHome = New DashboardPage
            NavigationService.GetNavigationService(Me).Navigate(pageHome)
        End If
    End Sub
    Private Sub btnPrintDatatable_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        ' Checked first so stdprint is not reached when no printer is installed.
        If System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count <= 0 Then
            MsgBox("No installed printers found", , Me.Title)
            Exit Sub
        End If
        stdprint()
    End Sub
    Private Sub btnCopyToClipBoard_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Clipboard.SetDataObject(TableToString(m_dtRecords, True), True)
    End Sub
    Private Sub stdprint()
        Dim sv As New PrintGrids
        ' The printer receives a copy, so it never shares rows with the table bound to the list.
        sv.SourceTable = m_dtRecords.Copy
        sv.PrintDatatable(Title, lblActivitySummary.Text, "", RecordsFound(m_dtRecords.Rows.Count), False, False)
    End Sub
    Private Sub btnExcelDatatable_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        stdexcel()
    End Sub
    Private Sub stdexcel()
        Dim sv As New ExcelPrintData
        sv.CopyToExcel(m_dtRecords, "")
    End Sub
#End Region
    ''' <summary>
    ''' Marking the event handled stops it bubbling to handlers on parent elements.
    ''' </summary>
    Private Sub lv1_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub
#End Region
#Region "FORM FUNCTIONS"
    Private Sub loadpage()
        ' The channel is also cast to IChannel so it can be closed after success or aborted after
        ' a failure, since Close on a faulted channel can throw.
        Dim i As ICompany = ChannelFactoryC.CreateChannel()
        Dim proxy As IChannel = CType(i, IChannel)
        Try
            m_dtRecords = i.CurrencyForeignAgeingInvoicesGainLoss(My.Settings.UserID, Globals1.m_UserS).Tables(0)
            proxy.Close()
        Catch ex As Exception
            proxy.Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
            ' Leaves before binding. If the service call fails, m_dtRecords keeps its earlier
            ' value; if only Close fails, m_dtRecords already holds the new table but lv1 stays
            ' unbound.
            Exit Sub
        End Try
        lv1.DataContext = m_dtRecords
        lblStatusUser.Text = RecordsFound(m_dtRecords.Rows.Count)

    End Sub
    Private Sub NavSalesUnrealised_Click(sender As Object, e As RoutedEventArgs)
        ' Passes 3 here, while the purchase handler passes 2 to the same page type.
        Dim pageTo = New UnrealisedReportPage(3)
        NavigationService.GetNavigationService(Me).Navigate(pageTo)
    End Sub
    Private Sub NavPurchaseUnrealised_Click(sender As Object, e As RoutedEventArgs)
        Dim pageTo = New UnrealisedReportPage(2)
        NavigationService.GetNavigationService(Me).Navigate(pageTo)

    End Sub
#End Region

    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
    End Sub
End Class
