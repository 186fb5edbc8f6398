Option Compare Text
Imports System.ServiceModel
Imports pelrirex

''' <summary>
''' Open sales orders grouped by customer, ship-to address and ship method (IOperations.loadSalesOrders),
''' for one account or, with 0, for all; a row opens its pick list.
''' </summary>
Partial Public Class SalesOrdersPage
    Private m_AccountID As Integer
    Private m_dtRecords As New DataTable

    Public Sub New(AccountID As Integer)
        InitializeComponent()
        m_AccountID = AccountID
    End Sub

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        loadRecords()
    End Sub

    Private Sub loadRecords()
        Try
            Dim gl As New gartara.serviceDataContracts.glData With {.fromDate = Now, .tillDate = Now}
            Dim channel As gartara.IOperations = ChannelFactoryOp.CreateChannel
            m_dtRecords = channel.loadSalesOrders(m_AccountID, gl, getForwardWindow(), My.Settings.UserID, m_UserS)
            CType(channel, ICommunicationObject).Close()
            For Each hidden As String In {"ShipMethodID", "AccountID", "AddressID"}
                If m_dtRecords.Columns.Contains(hidden) Then m_dtRecords.Columns(hidden).ColumnMapping = MappingType.Hidden
            Next
            dgOrders.ItemsSource = m_dtRecords.DefaultView
            lblStatus.Text = Strings1.RecordsFound(m_dtRecords.Rows.Count)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    Private Function getForwardWindow() As Integer
        Dim days As Integer
        If Integer.TryParse(txtForwardWindow.Text, days) Then Return days
        Return 0
    End Function

    Private Sub MouseUp_HyperLinkPickList(sender As Object, e As Input.MouseButtonEventArgs)
        Dim drv As DataRowView = CType(CType(sender, FrameworkElement).DataContext, DataRowView)
        KeepAlive = True
        NavigationService.Navigate(New PickListPage(CInt(drv("AddressID")), CInt(drv("ShipMethodID")), getForwardWindow(), CInt(drv("AccountID")), Now, Now))
    End Sub

    Private Sub txtForwardWindow_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Input.Key.Enter Then loadRecords()
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        loadRecords()
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Clipboard.SetDataObject(Strings2.TableToString(m_dtRecords, True), True)
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim excel As New ExcelPrintData
        excel.CopyToExcel(m_dtRecords.Copy, "")
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If NavigationService.CanGoBack Then NavigationService.GoBack() Else NavigationService.Navigate(New DispMnpPage)
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        Dim help As New ManualWindow(UserManual.SalesIndex, WindowTitle)
        help.WindowStartupLocation = WindowStartupLocation.CenterScreen
        help.Show()
    End Sub
End Class
