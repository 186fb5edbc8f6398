Option Compare Text
Imports gartara

''' <summary>
''' The statements screen of the customer ("SL") or supplier ("PL") ledger, which the ledger hubs
''' open as "Statements" and the accounts summary through its ageing figures: the accounts with a
''' balance at the end of the chosen month, or those with invoices unpaid after the chosen number
''' of days; the selected account's statement for the month, or its outstanding invoices, as PDF
''' and e-mail, and every listed account's statement in one run.
''' </summary>
Partial Public Class InvoiceAgeingPage

    Private m_Ledger As String
    Private st As New statements
    Private fromDate As Date = Now
    Private tillDate As Date = Now
    ''' <summary>0 while the page sets its own controls, so their events load nothing.</summary>
    Private lf As Integer = 0
    Private fullpath As String = ""

    Public Sub New(ByVal Ledger As String)
        InitializeComponent()
        m_Ledger = Ledger
        st.setLedger(Ledger)
    End Sub

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        If KeepAlive Then Exit Sub
        Title = Functions1.EntityHeader(m_Ledger) & " Statements"
        WindowTitle = Title
        lf = 0
        ' The ageing settings give the step in days and the number of steps (30 and 4 by default).
        Dim stepDays As Integer = 30, steps As Integer = 4
        Dim dt As DataTable = AttributeCache.InvoiceAgeingDays()
        If dt.Rows.Count > 0 Then
            stepDays = dt.Rows(0)("Days")
            steps = dt.Rows(0)("Interval")
        End If
        cmbMainFilter.Items.Clear()
        For i As Integer = 0 To steps
            cmbMainFilter.Items.Add(i * stepDays)
        Next
        cmbMainFilter.SelectedIndex = 0
        DatePickerTransaction.SelectedDate = Now
        lf = 1
        loadAccounts()
    End Sub

    Private Sub loadAccounts()
        If lf = 0 OrElse cmbMainFilter.SelectedIndex < 0 Then Exit Sub
        Dim gl As New serviceDataContracts.glData
        If Not settings.DateInterval(DatePickerTransaction, gl, True, fromDate, tillDate) Then Exit Sub
        Dim days As Integer = CInt(cmbMainFilter.SelectedItem)
        Try
            ' With no days, a balance filter of 0 with the other side included lists every account
            ' whose balance is not zero.
            Dim ds As DataSet
            If m_Ledger = "PL" Then
                Dim ws As IOperations = ChannelFactoryOp.CreateChannel
                ds = If(days = 0, ws.indexRptByBalance(gl, 0, True, True, My.Settings.UserID, m_UserS), ws.debitControlAnaysis(days, My.Settings.UserID, m_UserS))
                CType(ws, System.ServiceModel.Channels.IChannel).Close()
            Else
                Dim ws As ISales = ChannelFactoryS.CreateChannel
                ds = If(days = 0, ws.indexRptByBalanceSL(gl, 0, True, True, My.Settings.UserID, m_UserS), ws.creditControlAnaysis(days, My.Settings.UserID, m_UserS))
                CType(ws, System.ServiceModel.Channels.IChannel).Close()
            End If
            dgAccounts.ItemsSource = ds.Tables(0).DefaultView
            dgStatement.ItemsSource = Nothing
            txtInterval.Text = pelrirex.Strings1.DateInterval(Strings2.DateCaption(fromDate, tillDate))
            txtCaptionText.Text = pelrirex.Strings1.RecordsFound(ds.Tables(0).Rows.Count)
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    Private Sub cmbMainFilter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        loadAccounts()
    End Sub

    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        loadAccounts()
    End Sub

    ''' <summary>The selected account's statement, or with chkInvoices its outstanding invoices.</summary>
    Private Sub loadAccountDocument()
        Dim row As DataRowView = TryCast(dgAccounts.SelectedItem, DataRowView)
        If row Is Nothing Then Exit Sub
        st.resetAll()
        fullpath = ""
        lblPDFfilename.Text = ""
        btnEmail.IsEnabled = False
        If chkInvoices.IsChecked = True Then
            dgStatement.ItemsSource = st.getOsInvoices(CInt(row("AccountNo"))).DefaultView
            txtInterval.Text = row("Name").ToString & "   " & st.setInvoicesCaptionText(row("CurrencySymbol").ToString)
        Else
            dgStatement.ItemsSource = st.loadStatement(fromDate, tillDate, CInt(row("AccountNo")), "N2").DefaultView
            txtInterval.Text = row("Name").ToString & "   " & pelrirex.Strings1.DateInterval(Strings2.DateCaption(fromDate, tillDate))
        End If
    End Sub

    Private Sub dgAccounts_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        loadAccountDocument()
    End Sub

    Private Sub chkInvoices_Click(sender As Object, e As RoutedEventArgs)
        loadAccountDocument()
    End Sub

    Private Sub dgAccounts_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim row As DataRowView = TryCast(dgAccounts.SelectedItem, DataRowView)
        If row Is Nothing Then Exit Sub
        KeepAlive = True
        NavigationService.Navigate(New AccountTransactionsPage(m_Ledger, CInt(row("AccountNo"))))
    End Sub

    ''' <summary>
    ''' validateAddresses finds the General addresses the PDF prints and tells whether both e-mail
    ''' addresses are usable. Returns the PDF's path, or "document failed".
    ''' </summary>
    Private Function makePDF(ByVal row As DataRowView, ByVal invoices As Boolean, ByRef canMail As Boolean) As String
        Dim accountID As Integer = CInt(row("AccountNo"))
        Dim name As String = row("Name").ToString
        If invoices Then
            canMail = st.validateAddresses(CLabels.AccountInvoiceStatement, name, accountID)
            Return st.PDFinvoices(filepaths.StatementPath(m_Ledger), accountID, name, row("CurrencySymbol").ToString, st.returnTotalInvoicesRemaining)
        End If
        canMail = st.validateAddresses(CLabels.AccountStatement, name, accountID)
        Return st.PDFStatement(fromDate, tillDate, filepaths.StatementPath(m_Ledger), accountID, name, row("CurrencySymbol").ToString)
    End Function

    Private Sub btnCreatePDF_Click(sender As Object, e As RoutedEventArgs)
        Dim row As DataRowView = TryCast(dgAccounts.SelectedItem, DataRowView)
        If row Is Nothing Then Exit Sub
        Dim canMail As Boolean
        fullpath = makePDF(row, chkInvoices.IsChecked = True, canMail)
        lblPDFfilename.Text = fullpath
        btnEmail.IsEnabled = canMail AndAlso My.Computer.FileSystem.FileExists(fullpath)
    End Sub

    Private Sub btnEmail_Click(sender As Object, e As RoutedEventArgs)
        Dim row As DataRowView = TryCast(dgAccounts.SelectedItem, DataRowView)
        If row Is Nothing Then Exit Sub
        txtCaptionText.Text = st.eMailSend(row("Name").ToString)
    End Sub

    ''' <summary>Every listed account whose addresses pass gets its statement made and sent.</summary>
    Private Sub btnEmailAll_Click(sender As Object, e As RoutedEventArgs)
        If dgAccounts.ItemsSource Is Nothing Then Exit Sub
        Dim sent As Integer = 0
        For Each row As DataRowView In CType(dgAccounts.ItemsSource, DataView)
            st.resetAll()
            st.loadStatement(fromDate, tillDate, CInt(row("AccountNo")), "N2")
            Dim canMail As Boolean
            If My.Computer.FileSystem.FileExists(makePDF(row, False, canMail)) AndAlso canMail Then
                st.eMailSend(row("Name").ToString)
                sent += 1
            End If
        Next
        txtCaptionText.Text = "Statements sent: " & sent.ToString
    End Sub

    Private Sub MouseUp_HyperLinkPDF(sender As Object, e As MouseButtonEventArgs)
        If My.Computer.FileSystem.FileExists(fullpath) Then System.Diagnostics.Process.Start(fullpath)
    End Sub

    Private Sub btnInvoices_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New AgeingInvoicesPage(m_Ledger))
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If NavigationService.CanGoBack Then NavigationService.GoBack()
    End Sub

End Class
