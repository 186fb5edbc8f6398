Option Compare Text
Imports gartara

''' <summary>
''' One customer ("SL") or supplier ("PL") account's ledger entries for a day, a month or all
''' periods, with the balance brought forward and the balance after each entry, as the account
''' statement reads them.
''' </summary>
Partial Public Class AccountTransactionsPage

    Private m_Ledger As String
    Private m_AccountID As Integer
    ''' <summary>
    ''' The statement helper is given the ledger in the constructor, before Page_Loaded first calls
    ''' loadStatement, so every load reads the customer or supplier side chosen for this page.
    ''' </summary>
    Private st As New statements
    ''' <summary>
    ''' Both dates start at the moment the page is built. loadStatement and the interval caption
    ''' read whatever values these hold once settings.DateInterval has returned True.
    ''' </summary>
    Private fromDate As Date = Now
    Private tillDate As Date = Now
    ''' <summary>0 while the page sets its own controls, so their events load nothing.</summary>
    Private lf As Integer = 0

    Public Sub New(ByVal Ledger As String, ByVal AccountID As Integer)
        InitializeComponent()
        m_Ledger = Ledger
        m_AccountID = AccountID
        st.setLedger(Ledger)
    End Sub

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        Title = Functions1.EntityHeader(m_Ledger) & " Transactions"
        WindowTitle = Title
        getHeader()
        ' While lf is still 0, any SelectedDateChanged raised by this assignment reaches
        ' loadTransactions and exits at once. The first statement is therefore loaded only by the
        ' explicit call after lf becomes 1.
        DatePickerTransaction.SelectedDate = Now
        lf = 1
        loadTransactions()
    End Sub

    Private Sub getHeader()
        txtAccountID.Text = m_AccountID.ToString
        Try
            Dim source As Integer = If(m_Ledger = "PL", ReportEnums.Source.Purchases, ReportEnums.Source.Sales)
            Dim dt As DataTable = Functions1.AccountBalance(source, m_AccountID.ToString)
            ' Only exactly one row counts as a match. Zero rows or several rows show "not found"
            ' and leave the balance text as it was.
            If dt.Rows.Count = 1 Then
                txtAccountName.Text = dt.Rows(0)("AccountName").ToString
                txtBalance.Text = Strings2.BalanceSuffix(dt.Rows(0)("CurrencySymbol").ToString, dt.Rows(0)("BalanceValue"), "")
            Else
                txtAccountName.Text = "not found"
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title, "Account Balance"), ex, False)
        End Try
    End Sub

    Private Sub loadTransactions()
        If lf = 0 Then Exit Sub
        Dim gl As New serviceDataContracts.glData
        ' When settings.DateInterval returns False, the grid and the interval caption keep the
        ' previous statement.
        If Not settings.DateInterval(DatePickerTransaction, gl, chkMonthInterval.IsChecked = True, fromDate, tillDate, chkViewAllPeriods.IsChecked = True) Then Exit Sub
        dgRecords.ItemsSource = st.loadStatement(fromDate, tillDate, m_AccountID, "N2").DefaultView
        txtInterval.Text = pelrirex.Strings1.DateInterval(Strings2.DateCaption(fromDate, tillDate))
    End Sub

    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        loadTransactions()
    End Sub

    Private Sub chkMonthInterval_Click(sender As Object, e As RoutedEventArgs)
        loadTransactions()
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        If dgRecords.ItemsSource Is Nothing Then Exit Sub
        ' The copied text is built from the DataView's underlying table, so any sort made in the
        ' grid is not carried over. The True passed to SetDataObject keeps the data on the
        ' clipboard after the application exits.
        System.Windows.Forms.Clipboard.SetDataObject(Strings2.TableToString(CType(dgRecords.ItemsSource, DataView).Table, True), True)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If NavigationService.CanGoBack Then NavigationService.GoBack()
    End Sub

End Class
