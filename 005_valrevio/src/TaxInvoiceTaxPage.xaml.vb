Option Compare Text
Imports gartara

''' <summary>
''' The month's tax on purchase ("PL") or sales ("SL") invoices and notes, by tax location and tax
''' code, with the month's tax lines of the selected total's source (rptTxDetail filters by source
''' only); a total can be marked paid or not paid.
''' </summary>
Partial Public Class TaxInvoiceTaxPage

    Private m_Ledger As String
    ''' <summary>The service's ledger number: 2 purchases, 3 sales.</summary>
    Private m_LedgerID As Integer
    Private gl As New serviceDataContracts.glData
    ''' <summary>0 while the page sets its own controls, so their events load nothing.</summary>
    Private lf As Integer = 0

    Public Sub New(ByVal Ledger As String)
        InitializeComponent()
        m_Ledger = Ledger
        m_LedgerID = If(Ledger = "PL", ReportEnums.Source.Purchases, ReportEnums.Source.Sales)
    End Sub

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        Title = If(m_Ledger = "PL", "Purchase", "Sales") & " Invoice Tax"
        WindowTitle = Title
        DatePickerTransaction.SelectedDate = Now
        lf = 1
        loadSummary()
    End Sub

    Private Sub loadSummary()
        If lf = 0 Then Exit Sub
        If Not settings.DateInterval(DatePickerTransaction, gl, True) Then Exit Sub
        Try
            ' A source of 999 takes every invoice and note source of the ledger.
            Dim ws As IAccounts = ChannelFactoryA.CreateChannel
            dgSummary.ItemsSource = ws.rpTaxLocationsSummary(gl, 999, m_LedgerID, My.Settings.UserID, m_UserS).DefaultView
            CType(ws, System.ServiceModel.Channels.IChannel).Close()
            dgDetail.ItemsSource = Nothing
            txtInterval.Text = pelrirex.Strings1.DateInterval(Strings2.DateCaption(gl.fromDate, gl.tillDate))
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        loadSummary()
    End Sub

    Private Sub dgSummary_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim row As DataRowView = TryCast(dgSummary.SelectedItem, DataRowView)
        If row Is Nothing Then Exit Sub
        Try
            Dim ws As IAccounts = ChannelFactoryA.CreateChannel
            dgDetail.ItemsSource = ws.rptTxDetail(gl, CInt(row("SourceID")), My.Settings.UserID, m_UserS).DefaultView
            CType(ws, System.ServiceModel.Channels.IChannel).Close()
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title, "Tax Detail"), ex, False)
        End Try
    End Sub

    Private Sub btnMarkPaid_Click(sender As Object, e As RoutedEventArgs)
        Dim row As DataRowView = TryCast(dgSummary.SelectedItem, DataRowView)
        If row Is Nothing Then Exit Sub
        Try
            Dim ws As ICompany = ChannelFactoryC.CreateChannel
            Dim result As Integer = ws.markTaxAsPaid(CInt(row("SourceID")), CInt(row("LocationCodeID")), CInt(row("TaxCodeID")), Not CBool(row("Paid")), gl, My.Settings.UserID, m_UserS)
            CType(ws, System.ServiceModel.Channels.IChannel).Close()
            If result <> 99 Then MessageBox.Show("The tax was not updated.", Title, MessageBoxButton.OK, MessageBoxImage.Warning)
        Catch ex As Exception
            ErrorLog.WriteMsg(Title & " , Error - unable to mark the tax", ex, False)
        End Try
        loadSummary()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If NavigationService.CanGoBack Then NavigationService.GoBack()
    End Sub

End Class
