Option Compare Text
Imports gartara

''' <summary>
''' The unrealised currency gain or loss on the open foreign-currency invoices of one ledger: 3 the
''' sales ledger, 2 the purchase ledger (the ledger numbers the service takes).
''' </summary>
Partial Public Class UnrealisedReportPage

    ''' <summary>
    ''' The ledger number from the constructor. It is sent unchanged to the service on each load and
    ''' is compared with ReportEnums.Source.Purchases only to choose the title.
    ''' </summary>
    Private m_Ledger As Integer
    ''' <summary>
    ''' Replaced only after a service call succeeds. If a load fails at that call, the grid and the
    ''' clipboard button keep the previous result.
    ''' </summary>
    Private m_dtRecords As New DataTable

    Public Sub New(ByVal Ledger As Integer)
        InitializeComponent()
        m_Ledger = Ledger
    End Sub

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        ' Any ledger number other than Purchases gets the "Sales" title.
        Title = If(m_Ledger = ReportEnums.Source.Purchases, "Purchase", "Sales") & " Unrealised Gain Loss"
        WindowTitle = Title
        loadReport()
    End Sub

    Private Sub loadReport()
        Dim ws As ICompany = Nothing
        Try
            ' Each load opens a new channel and closes it straight after the call, so Refresh
            ' repeats the whole round trip.
            ws = ChannelFactoryC.CreateChannel
            m_dtRecords = ws.CurrencyForeignUnRealisedReport(m_Ledger, My.Settings.UserID, m_UserS).Tables(0)
            CType(ws, System.ServiceModel.Channels.IChannel).Close()
            dgRecords.ItemsSource = m_dtRecords.DefaultView
            txtCaptionText.Text = pelrirex.Strings1.RecordsFound(m_dtRecords.Rows.Count)
        Catch ex As Exception
            ' Abort is used on failure instead of Close, because Close on a faulted channel can
            ' itself throw inside this handler.
            If ws IsNot Nothing Then CType(ws, System.ServiceModel.Channels.IChannel).Abort()
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        loadReport()
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        System.Windows.Forms.Clipboard.SetDataObject(Strings2.TableToString(m_dtRecords, True), True)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        ' OK navigates back only when there is history; otherwise the click does nothing.
        If NavigationService.CanGoBack Then NavigationService.GoBack()
    End Sub

End Class
