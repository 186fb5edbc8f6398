' Lets the user pick one sale price for a single item and account, then hands the chosen row's
' values back to the caller. When loaded, the dialog fetches price rows from the sales service,
' converts them into the current currency and shows them in lv1. OK copies the selected row into
' the public fields and closes the dialog with DialogResult True. Cancel closes it with False and
' leaves those fields unchanged.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls

Public Class soe_item_price_sel_dlg
    ''' <summary>
    ''' These public fields are set only by btnOK_Click, so the caller should read them after the
    ''' dialog returns True. ContractNo starts as an empty string.
    ''' </summary>
    Public UnitPrice As Decimal
    Public MinQty As Integer
    Public PriceType As String
    Public ContractNo As String = ""

    Public uomID As Integer
    Public Unit As String

    Public uomMultiple As Decimal

    Private m_ItemNumber As String
    Private m_CurrencySymbol As String
    Private m_ConversionRate As Decimal

    Private m_AccountID As Integer

    ''' <summary>
    ''' btnOK_Click reads this table by lv1.SelectedIndex, so the list must show the rows in table
    ''' order.
    ''' </summary>
    Dim dtRecords As New DataTable()

    Sub New(ByVal CurrencySymbol As String, ByVal ConversionRate As Decimal, _
            ByVal AccountID As Integer, ByVal ItemNumber As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_CurrencySymbol = CurrencySymbol
        m_ConversionRate = ConversionRate
        m_AccountID = AccountID
        m_ItemNumber = ItemNumber

    End Sub

    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Title = "Sale Prices Select: " & m_ItemNumber
        loadItemSalePricesWithContracts()
    End Sub


    Private Sub loadItemSalePricesWithContracts()
        Try
            Dim v_channel As gartara.ISales = globals3.ChannelFactoryS.CreateChannel

            dtRecords = v_channel.oeGetPrices(m_AccountID, m_ItemNumber, My.Settings.UserID, globals1.m_UserS)

            CType(v_channel, System.ServiceModel.Channels.IChannel).Close()
            dtRecords.Columns("uomID").ColumnMapping = MappingType.Hidden

            If dtRecords.Columns.Contains("CurrencySymbol") = False Then dtRecords.Columns.Add("CurrencySymbol", GetType(String))
            Dim ContractFound As Boolean = False
            For ii As Integer = 0 To dtRecords.Rows.Count - 1
                dtRecords.Rows(ii)("CurrencySymbol") = m_CurrencySymbol

                ' Only rows with PriceTypeID above zero are converted. For example, 10.00 at rate
                ' 1.5 becomes 15.00, while other rows keep their price.
                If dtRecords.Rows(ii)("PriceTypeID") > 0 Then
                    dtRecords.Rows(ii)("UnitPrice") = dtRecords.Rows(ii)("UnitPrice") * m_ConversionRate
                End If

                ' One non-empty contract number is enough to keep the contract column visible.
                If dtRecords.Rows(ii)("ContractNo").ToString.Length > 0 Then ContractFound = True
            Next

            ' With no contracts, the second grid column is given zero width so it disappears.
            If ContractFound = False Then
                Dim clmx As GridViewColumn = DirectCast(lv1.View, GridView).Columns(1)
                clmx.Width = 0
            End If

            lv1.ItemsSource = dtRecords.DefaultView
        Catch ex As System.Exception
            ' On any failure the error is logged and the list stays unfilled.
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Me.Title, "Contract List"), ex, False)
        End Try

    End Sub

    Private Sub lv1_SelectionChanged(ByVal Sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Marking the event handled stops it from bubbling to parent elements.
        e.Handled = True
    End Sub


    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' SelectedIndex is -1 when nothing is selected, so the dialog shows a message and stays
        ' open.
        If lv1.SelectedIndex >= 0 Then
            UnitPrice = dtRecords.Rows(lv1.SelectedIndex)("UnitPrice")
            MinQty = dtRecords.Rows(lv1.SelectedIndex)("MinQuantity")
            PriceType = dtRecords.Rows(lv1.SelectedIndex)("PriceType")
            ContractNo = dtRecords.Rows(lv1.SelectedIndex)("ContractNo")
            Unit = dtRecords.Rows(lv1.SelectedIndex)("Unit")
            uomID = dtRecords.Rows(lv1.SelectedIndex)("uomID")

            uomMultiple = dtRecords.Rows(lv1.SelectedIndex)("uomMultiple")
        Else
            MessageBox.Show("No record selected", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Me.DialogResult = True
    End Sub
End Class
