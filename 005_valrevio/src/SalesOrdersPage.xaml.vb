Option Compare Text
Imports System.ServiceModel
Imports pelrirex

''' <summary>
''' Open sales orders grouped by customer, ship-to address and ship method
''' (IOperations.loadSalesOrders), for one account or, with 0, for all; a row opens its pick list.
''' </summary>
Partial Public Class SalesOrdersPage
    Private m_AccountID As Integer

    Public Sub New(AccountID As Integer)
        InitializeComponent()
        m_AccountID = AccountID
    End Sub

    Protected Overrides Sub loadRecords()
        Try
            Dim gl As New gartara.serviceDataContracts.glData With {.fromDate = Now, .tillDate = Now}
            Dim channel As gartara.IOperations = ChannelFactoryOp.CreateChannel
            Dim dt As DataTable = channel.loadSalesOrders(m_AccountID, gl, getForwardWindow(), My.Settings.UserID, m_UserS)
            CType(channel, ICommunicationObject).Close()
            showRecords(dt, dgOrders, lblStatus, "ShipMethodID", "AccountID", "AddressID")
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    ''' <summary>Days ahead whose due orders are listed; 0 lists all open orders.</summary>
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
End Class
