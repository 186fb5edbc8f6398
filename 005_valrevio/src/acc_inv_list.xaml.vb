' Lists outstanding invoices for the supplier (PL) or customer (SL) ledger given to the
' constructor, filtered by a minimum age in days chosen in a combo box. Page_Loaded fills the
' combo with age thresholds, styles the grid and loads once. Later combo changes reload through
' loadPage and getOsInvoices, which call the service, rebuild the grid columns, bind the first
' returned table and refresh the total. The lf flag holds reloads off until setup finishes.
' KeepAlive keeps the page and its data while it navigates to an account or invoice, so returning
' skips setup. Option Compare Text makes the ledger and column-name string checks ignore case.
Option Compare Text

Imports System.Drawing
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms
Imports System.Windows.Navigation
Imports pelrirex
Imports mireto
Imports gartara

Public Class AgeingInvoicesPage

  ''' <summary>
  ''' Setup flag: 0 while the page is being prepared, 1 once loads are allowed; both the combo
  ''' handler and getOsInvoices check it.
  ''' </summary>
  Private lf As Integer = 0
  Private TotalInvoices As Decimal
  ''' <summary>
  ''' Holds the last DataSet returned by the service; its first table is what the grid is bound to.
  ''' </summary>
  Private dsInvoices As New DataSet
  ''' <summary>
  ''' Ledger code, "PL" or "SL", that picks titles and which service call is used; it is also passed
  ''' on to the pages opened from here.
  ''' </summary>
  Private m_Ledger As String = ""

  Public Sub New(Ledger As String)
    InitializeComponent()
    m_Ledger = Ledger
  End Sub

  Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
    statBarSettings()
    ' KeepAlive is True only when this page navigated away to an account or invoice, so a return
    ' keeps the loaded grid and filter instead of resetting them.
    If KeepAlive = False Then
      ' Setting the combo's SelectedIndex inside setUpIntervals raises SelectionChanged; lf = 0
      ' stops that from loading before the grid is styled.
      lf = 0
      setUpIntervals()
      setdgv1_Style()
      lf = 1
      loadPage()
    End If
  End Sub

  Private Sub statBarSettings()
    ' Any other ledger code leaves the titles as they are; Option Compare Text also lets "pl" or
    ' "sl" match.
    If m_Ledger = "PL" Then
      Title = "Supplier Ageing Invoices"
      WindowTitle = "Supplier Ageing Invoices"
    ElseIf m_Ledger = "SL" Then
      Title = "Customer Ageing Invoices"
      WindowTitle = "Customer Ageing Invoices"
    End If

  End Sub

  Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
    getHelpFile()
  End Sub

  Private Sub getHelpFile()
    Dim aa As New ManualWindow(UserManual.AccountsIndex, WindowTitle)
    aa.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
    aa.Show()
  End Sub

  Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
    ' Clearing KeepAlive lets this instance be dropped, since OK leaves for the ageing summary
    ' page rather than a detail page.
    KeepAlive = False
    NavigationService.GetNavigationService(Me).Navigate(New InvoiceAgeingPage(m_Ledger))
  End Sub

  Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
    ' The second argument keeps the text on the clipboard after the application exits.
    System.Windows.Forms.Clipboard.SetDataObject(Strings2.TableToString(dgv1.DataSource, True), True)
  End Sub

  Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
    stdprint()
  End Sub

  Private Sub stdprint()
    Dim printing As New PrintGrids
    printing.SourceTable = dgv1.DataSource
    ' Grid columns hidden in the view are marked Hidden on the bound table, so the print only
    ' shows the visible columns; the match is by grid column Name.
    For i = 0 To dgv1.Columns.Count - 1
      If dgv1.Columns(i).Visible = False Then
        If printing.SourceTable.Columns.Contains(dgv1.Columns(i).Name) Then
          printing.SourceTable.Columns(dgv1.Columns(i).Name).ColumnMapping = MappingType.Hidden
        End If
      End If
    Next
    ' The selected age filter and the total caption are passed along with the title as the print's
    ' header texts.
    printing.PrintDatatable(Title, cmbMainFilter.Text, txtStock.Text, "", False, True)
  End Sub

  Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
    stdexcel()
  End Sub

  Private Sub stdexcel()
    Dim x As New ExcelPrintData
    x.CopyToExcel(dgv1.DataSource, "")
  End Sub

  Private Sub setdgv1_Style()
    With dgv1
      .Columns.Clear()
      .EditMode = DataGridViewEditMode.EditOnEnter
      .BorderStyle = System.Windows.Forms.BorderStyle.None
      .SelectionMode = DataGridViewSelectionMode.FullRowSelect
      .AllowUserToAddRows = False
      .ScrollBars = System.Windows.Forms.ScrollBars.Both
      .AllowUserToDeleteRows = False
      .RowsDefaultCellStyle.BackColor = Color.White
      .AlternatingRowsDefaultCellStyle.BackColor = Color.AliceBlue
      .AlternatingRowsDefaultCellStyle.ForeColor = Color.Black
      .BackgroundColor = System.Drawing.SystemColors.Window
      .ForeColor = Color.Black
      .DefaultCellStyle.SelectionForeColor = Color.Black
      .DefaultCellStyle.SelectionBackColor = Color.LightBlue
      .AutoGenerateColumns = False
      .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
      .ReadOnly = True
      .RowHeadersDefaultCellStyle.ForeColor = Color.Black
      .RowHeadersDefaultCellStyle.BackColor = Color.Silver
      .RowHeadersDefaultCellStyle.SelectionBackColor = Color.LightBlue
      .ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
      .ColumnHeadersDefaultCellStyle.BackColor = Color.Silver
    End With
  End Sub

  Private Sub setUpIntervals()
    Dim CurrentDay As Integer
    Dim dt As New DataTable

    dt = AttributeCache.InvoiceAgeingDays().Copy
    CurrentDay = 30
    Dim Interval As Integer = 4

    ' With no configured row the defaults apply, giving thresholds 0, 30, 60, 90 and 120.
    If dt.Rows.Count > 0 Then
      CurrentDay = dt.Rows(0).Item("Days")
      Interval = dt.Rows(0).Item("Interval")
    End If
    ' The step between entries is the start day, including any override above.
    Dim cellDay As Integer = CurrentDay

    Dim EligibilityDays As DataTable = New DataTable
    EligibilityDays.Columns.Add("DaysDisplay")
    EligibilityDays.Columns.Add("Days", GetType(Integer))

    ' The first entry is always 0, so the list starts with every outstanding invoice; Interval
    ' more entries follow.
    EligibilityDays.Rows.Add("Days 0 and Greater ", 0)
    ' Each pass adds a threshold and moves on by the starting day. With Days 15 and Interval 3 the
    ' entries are 0, 15, 30 and 45. An Interval of 0 or less leaves only the 0 entry.
    For i = 1 To Interval
      EligibilityDays.Rows.Add("Days " + CurrentDay.ToString() + " and Greater", CurrentDay)
      CurrentDay += cellDay
    Next
    ' SelectedValue then returns the integer Days, which loadPage passes on as the minimum age.
    cmbMainFilter.SelectedValuePath = "Days"
    cmbMainFilter.DisplayMemberPath = "DaysDisplay"
    cmbMainFilter.ItemsSource = EligibilityDays.DefaultView
    cmbMainFilter.SelectedIndex = 0
  End Sub

  Private Sub cmbMainFilter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
    ' Ignores the selection change raised while setUpIntervals fills the combo; Page_Loaded calls
    ' loadPage itself once setup is done.
    If lf = 0 Then
      Exit Sub
    End If
    loadPage()
    e.Handled = True
  End Sub

  Private Sub loadPage()
    Cursor = System.Windows.Input.Cursors.Wait
    txtStock.Visibility = Visibility.Visible
    getOsInvoices(cmbMainFilter.SelectedValue)
    Cursor = System.Windows.Input.Cursors.Arrow
  End Sub

  Private Sub dgv_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv1.CellContentClick
    ' Columns are told apart by the Name set in setdgvInvoiceColumns. FullRowSelect means
    ' SelectedRows(0) is the clicked row.
    If dgv1.Columns(e.ColumnIndex).Name = "AccountNo" Then
      KeepAlive = True
      NavigationService.GetNavigationService(Me).Navigate(New AccountTransactionsPage(m_Ledger, dgv1.SelectedRows(0).Cells("AccountNo").Value))
    ElseIf dgv1.Columns(e.ColumnIndex).Name = "InvoiceNo" Then
      ' The invoice is opened by its hidden TransactionID, not by the displayed invoice number.
      Dim InvoiceID As Integer = dgv1.SelectedRows(0).Cells("TransactionID").Value
      loadInvoiceDetails(InvoiceID, m_Ledger)
    End If
  End Sub

  Private Sub loadInvoiceDetails(InvoiceID As Integer, Ledger As String)
    Dim nvInv As New InvoiceCopyPage(InvoiceID, Ledger, 0)
    Dim serv As NavigationService = NavigationService.GetNavigationService(Me)
    ' KeepAlive is set before navigating so the grid and filter survive the trip back.
    KeepAlive = True
    serv.Navigate(nvInv)
  End Sub

  Private Function getOsInvoices(days As Integer) As Boolean
    ' Skips the load during setup, returning False.
    If lf = 0 Then Exit Function
    ' The channel is kept outside the Try so the Catch can abort it if creating, calling or
    ' closing fails.
    Dim channel As ICommunicationObject = Nothing
    Try
      ' Both ledgers use the same channel factory and differ only in the operation called. Any
      ' other ledger code keeps whatever dsInvoices already held.
      If m_Ledger = "SL" Then
        Dim client = globals5.ChannelFactoryAJ.CreateChannel()
        channel = CType(client, ICommunicationObject)
        dsInvoices = client.sjloadOsInvoices(0, days, My.Settings.UserID, globals1.m_UserS)
        CType(client, ICommunicationObject).Close()
      ElseIf m_Ledger = "PL" Then
        Dim client = globals5.ChannelFactoryAJ.CreateChannel()
        channel = CType(client, ICommunicationObject)
        dsInvoices = client.pjloadOsInvoices(0, days, My.Settings.UserID, globals1.m_UserS)
        CType(client, ICommunicationObject).Close()
      End If
      ' With no table returned, the grid and caption are left unchanged and False is returned.
      If dsInvoices.Tables.Count = 0 Then Return False
      ' Columns are rebuilt before binding, because AutoGenerateColumns is off and only these
      ' defined columns show data.
      setdgvInvoiceColumns()
      dgv1.DataSource = dsInvoices.Tables(0)
      ' The ID stays readable through the hidden grid column, but its table column is marked
      ' Hidden as well.
      dsInvoices.Tables(0).Columns("TransactionID").ColumnMapping = MappingType.Hidden
    Catch ex As Exception
      If channel IsNot Nothing Then channel.Abort()
      ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
      Return False
    End Try
    ' Reached only after a successful bind, so the caption always reflects the grid just loaded.
    setCaptionText()
    Return True
  End Function

  Private Sub setdgvInvoiceColumns()
    ' Each DataPropertyName must match a column name in the service's table, and each Name is what
    ' the click handler and print routine look up.
    dgv1.Columns.Clear()
    With dgv1
      .AutoGenerateColumns = False

      Dim TxtDate As New DataGridViewTextBoxColumn
      TxtDate.DataPropertyName = "Date"
      TxtDate.Name = "Date"
      TxtDate.HeaderText = "Date"
      TxtDate.DefaultCellStyle.Format = "d"
      TxtDate.FillWeight = 80.0F
      .Columns.Add(TxtDate)

      Dim lnkAccount As New DataGridViewLinkColumn
      lnkAccount.HeaderText = "Account"
      lnkAccount.Name = "AccountNo"
      lnkAccount.DataPropertyName = "AccountNo"
      lnkAccount.ActiveLinkColor = Color.White
      lnkAccount.LinkBehavior = LinkBehavior.HoverUnderline
      lnkAccount.LinkColor = Color.Blue
      lnkAccount.FillWeight = 80.0F
      lnkAccount.TrackVisitedState = True
      lnkAccount.VisitedLinkColor = Color.DarkRed
      .Columns.Add(lnkAccount)

      Dim txtAccountName As New DataGridViewTextBoxColumn
      txtAccountName.DataPropertyName = "Name"
      txtAccountName.Name = "Name"
      txtAccountName.HeaderText = "Name"
      txtAccountName.FillWeight = 130.0F
      .Columns.Add(txtAccountName)

      Dim lnkInvoiceNo As New DataGridViewLinkColumn
      lnkInvoiceNo.HeaderText = "Invoice No"
      lnkInvoiceNo.FillWeight = 85.0F
      lnkInvoiceNo.Name = "InvoiceNo"
      lnkInvoiceNo.DataPropertyName = "InvoiceNo"
      lnkInvoiceNo.ActiveLinkColor = Color.White
      lnkInvoiceNo.LinkBehavior = LinkBehavior.HoverUnderline
      lnkInvoiceNo.LinkColor = Color.Blue
      lnkInvoiceNo.ReadOnly = True
      lnkInvoiceNo.TrackVisitedState = True
      lnkInvoiceNo.VisitedLinkColor = Color.DarkRed
      .Columns.Add(lnkInvoiceNo)

      Dim txtTotal As New DataGridViewTextBoxColumn
      txtTotal.DataPropertyName = "OriginalAmount"
      txtTotal.Name = "OriginalAmount"
      txtTotal.HeaderText = "Original"
      txtTotal.DefaultCellStyle.Format = "N2"
      txtTotal.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
      txtTotal.FillWeight = 100.0F
      .Columns.Add(txtTotal)

      Dim txtRemaining As New DataGridViewTextBoxColumn
      txtRemaining.DataPropertyName = "Remaining"
      txtRemaining.Name = "Remaining"
      txtRemaining.DefaultCellStyle.Format = "N2"
      txtRemaining.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
      txtRemaining.HeaderText = "Remaining"
      txtRemaining.FillWeight = 100.0F
      .Columns.Add(txtRemaining)

      Dim txtDays As New DataGridViewTextBoxColumn
      txtDays.DataPropertyName = "Days"
      txtDays.Name = "Days"
      txtDays.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
      txtDays.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
      txtDays.HeaderText = "Days"
      txtDays.FillWeight = 80.0F
      .Columns.Add(txtDays)

      Dim txtRate As New DataGridViewTextBoxColumn
      txtRate.DataPropertyName = "ConversionRate"
      txtRate.Name = "ConversionRate"
      txtRate.HeaderText = "Rate"
      txtRate.Visible = False
      .Columns.Add(txtRate)

      Dim txtTax As New DataGridViewTextBoxColumn
      txtTax.DataPropertyName = "Tax"
      txtTax.Name = "Tax"
      txtTax.Visible = False
      .Columns.Add(txtTax)

      Dim txtShipping As New DataGridViewTextBoxColumn
      txtShipping.DataPropertyName = "Shipping"
      txtShipping.Name = "Shipping"
      txtShipping.Visible = False
      .Columns.Add(txtShipping)

      Dim txtNet As New DataGridViewTextBoxColumn
      txtNet.DataPropertyName = "Net"
      txtNet.Name = "Net"
      txtNet.Visible = False
      .Columns.Add(txtNet)

      Dim txtID As New DataGridViewTextBoxColumn
      txtID.DataPropertyName = "TransactionID"
      txtID.Name = "TransactionID"
      txtID.Visible = False
      .Columns.Add(txtID)

    End With
  End Sub

  ''' <summary>
  ''' Adds up the remaining amounts, which the invoice journals hold in base currency (the statement
  ''' and payment pages multiply them by the rate for the account's figure). The row count follows
  ''' the total in brackets.
  ''' </summary>
  Private Sub setCaptionText()
    ' For example, rows with Remaining 100.00 and 50.50 give the symbol followed by "150.50 (2)".
    Dim currSymb As String = My.Settings.CurrencySymbol
    Dim totalAmnt As Decimal
    ' Adding rows are disabled, so Rows.Count is exactly the number of bound invoices.
    For i = 0 To (dgv1.Rows.Count - 1)
      totalAmnt = (dgv1.Rows(i).Cells("Remaining").Value) + totalAmnt
    Next
    txtStock.Text = (currSymb & totalAmnt.ToString("N2") & " (" & dgv1.Rows.Count.ToString() & ")")
    txtCaptionText.Text = Strings1.RecordsFound(dgv1.Rows.Count)
  End Sub

  Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
    saveIndexes()
  End Sub

  Private Sub saveIndexes()

  End Sub

  Private Sub BackKey_KeyDown(sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

  End Sub

End Class
