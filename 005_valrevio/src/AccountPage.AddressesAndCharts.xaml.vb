' Drives the account page's address panel and its chart panel. The address table dtAddress is
' fetched from the server only when empty and shown per address type. It is edited in a modal
' window that works on a copy, and after a confirmed change the page clears it and reloads it.
' Every chart control ends in loadChartDataAccounts, which works out the date range, clears chart1
' and picks a journal code from the report index and ledger. The shared _isReady flag mutes
' selection-change handlers while code changes controls itself. Option Compare Text makes every
' string comparison here case-insensitive, so "sl" matches "SL".
Option Compare Text

Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Data
Imports System.Windows.Input
Imports gartara
Imports pelrirex

Partial Public Class AccountPage
    Inherits System.Windows.Controls.Page

    'addresses
    Dim _isReady As Integer
    'charts  
    Dim fromDate As Date
    ''' <summary>
    ''' fromDate and tillDate are handed to settings.DateInterval together with the picker; changing
    ''' the report resets both to Now first.
    ''' </summary>
    Dim tillDate As Date

#Region "Addresses"
    ''' <summary>
    ''' Returns False after logging any exception, True otherwise. The server call only happens when
    ''' dtAddress has no rows, so callers that want fresh data must Clear it first. The four columns
    ''' set to MappingType.Hidden are still used for lookups, such as AddressID in the ship
    ''' selection handler.
    ''' </summary>
    Private Function loadAddress() As Boolean
        lblInvoiceAdr.Text = CLabels.InvoiceToAddress()
        lblShippingAdr.Text = CLabels.ShipToAddress()
        Try
            If dtAddress.Rows.Count = 0 Then
                dtAddress = Addresses.loadAddressNoCacheDB(getSourceID(), m_accountID)
                dtAddress.Columns("AddressID").ColumnMapping = MappingType.Hidden
                dtAddress.Columns("IsDefault").ColumnMapping = MappingType.Hidden
                dtAddress.Columns("TypeID").ColumnMapping = MappingType.Hidden
                dtAddress.Columns("UseName").ColumnMapping = MappingType.Hidden
            End If
            Addresses.ReadType(txtInvoiceAddress, dtAddress, "", False, 0, ReportEnums.AddressTypes.Contact)
            Addresses.ReadType(txtSales, dtAddress, "", False, 0, ReportEnums.AddressTypes.SalesRep)
            Addresses.ReadType(txtPurchasing, dtAddress, "", False, 0, ReportEnums.AddressTypes.Purchaser)
            ' The flag is 0 while ShippingSetup fills the ship combo, so the selection events it
            ' raises are ignored. If ShippingSetup throws, the catch returns with the flag still
            ' 0, which also blocks the chart handlers.
            _isReady = 0
            Addresses.ShippingSetup(txtShipAddress, cmbAddressIndexShip, dtAddress, "", False)
            _isReady = 1
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Addresses"), ex, False) : Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Finds the first row whose AddressID equals the selected value and shows that row in
    ''' txtShipAddress. If no row matches, the text box keeps its old content.
    ''' </summary>
    Private Sub cmbAddressIndexShip_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _isReady = 0 Then Exit Sub
        For count As Integer = 0 To dtAddress.Rows.Count - 1
            ' Both sides are Object, so this is a late-bound comparison. Numeric values compare by
            ' value, for example 12 against 12 whatever the boxed type.
            If dtAddress.Rows(count).Item("AddressID") = cmbAddressIndexShip.SelectedValue Then
                Addresses.ReadIndex(txtShipAddress, dtAddress, "", False, count) : Exit For
            End If
        Next
        e.Handled = True
    End Sub
    Private Sub Click_DefaultShippAddressUpdate(sender As Object, e As RoutedEventArgs)
        updateDefaultAddress()
    End Sub
    ''' <summary>
    ''' Sends the address picked in the ship combo to the server as the new default. If nothing is
    ''' selected, CInt(Nothing) sends 0.
    ''' </summary>
    Private Sub updateDefaultAddress()
        'update all  back to the server default address    change the isdefault
        Dim cl As ICompany = Nothing
        Try
            Me.Cursor = Cursors.Wait
            Dim bUpdate As Boolean
            Dim CF As ChannelFactory(Of ICompany) = ChannelFactoryC
            ' Each call opens its own channel from the shared factory. It is closed on success and
            ' aborted in the catch, because a channel that failed mid-call cannot be closed
            ' normally.
            cl = CF.CreateChannel  'open the client connection
            bUpdate = cl.address_updateDefault(getSourceID(), m_accountID, CInt(cmbAddressIndexShip.SelectedValue), My.Settings.UserID, m_UserS)
            CType(cl, IChannel).Close()
            Me.Cursor = Cursors.Arrow
            ' The statements after Then run only on success. Clearing the table makes the reload
            ' fetch the addresses from the server again.
            If bUpdate Then txtRowCount.Text = Strings1.RecordUpdated() : dtAddress.Clear() : loadAddress() Else txtRowCount.Text = StringsE.TrnFailedAtServer()
        Catch ex As Exception
            ' cl is still Nothing if CreateChannel itself threw, so the guard avoids a second
            ' exception inside the handler.
            If cl IsNot Nothing Then CType(cl, IChannel).Abort()
            ErrorLog.WriteMsg(Title & ",  Error - unable to update", ex, False)
        Finally
            Me.Cursor = Cursors.Arrow
        End Try
    End Sub
    ''' <summary>
    ''' The guard checks My.Settings.AccountID, not m_accountID. The window is centred on the
    ''' primary screen: with a 1080-pixel-high screen and a 400-high window, Top = (1080 - 400) / 2
    ''' = 340.
    ''' </summary>
    Private Sub btnModifyInvoice_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If My.Settings.AccountID = 0 Then Return
        Dim AF As New AddressEditWindow
        AF.Top = (SystemParameters.PrimaryScreenHeight - AF.Height) / 2
        AF.Left = (SystemParameters.PrimaryScreenWidth - AF.Width) / 2
        AF.m_AccountID = m_accountID
        AF.m_AccountName = txtAccountName.Text
        ' The dialog gets a copy, so its edits never touch the page's table. The page only picks
        ' up changes through the reload below.
        AF.dtAddresses = dtAddress.Copy
        AF.AdrIndex = Addresses.getIndex(dtAddress, ReportEnums.AddressTypes.Contact)
        AF.EntityType = getSourceID()
        AF.TypeID = ReportEnums.AddressTypes.Contact  '1
        If AF.ShowDialog = True Then
            ' Reloads only when the dialog returned True and also reports isUpdated; a cancelled
            ' or unchanged dialog leaves the table as it is.
            If AF.isUpdated Then dtAddress.Clear() : loadAddress()
        End If
    End Sub
    ''' <summary>
    ''' Differs from the other edit handlers by locating the row with getIndex2 from the selected
    ''' ship AddressID, since several ship addresses can exist, instead of by address type.
    ''' </summary>
    Private Sub btnModifyShipTo_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If My.Settings.AccountID = 0 Then Return
        Dim AF As New AddressEditWindow
        AF.Top = (SystemParameters.PrimaryScreenHeight - AF.Height) / 2
        AF.Left = (SystemParameters.PrimaryScreenWidth - AF.Width) / 2
        AF.m_AccountID = m_accountID
        AF.m_AccountName = txtAccountName.Text
        AF.dtAddresses = dtAddress.Copy
        AF.AdrIndex = Addresses.getIndex2(dtAddress, CInt(cmbAddressIndexShip.SelectedValue))
        AF.EntityType = getSourceID()
        AF.TypeID = ReportEnums.AddressTypes.Ship  '4
        If AF.ShowDialog = True Then
            If AF.isUpdated Then dtAddress.Clear() : loadAddress()
        End If
    End Sub
    ''' <summary>
    ''' Same flow as the invoice handler, for the sales rep address type.
    ''' </summary>
    Private Sub btnModifySales_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If My.Settings.AccountID = 0 Then Return
        Dim AF As New AddressEditWindow
        AF.Top = (SystemParameters.PrimaryScreenHeight - AF.Height) / 2
        AF.Left = (SystemParameters.PrimaryScreenWidth - AF.Width) / 2
        AF.m_AccountID = m_accountID
        AF.m_AccountName = txtAccountName.Text
        AF.dtAddresses = dtAddress.Copy
        AF.AdrIndex = Addresses.getIndex(dtAddress, ReportEnums.AddressTypes.SalesRep)
        AF.EntityType = getSourceID()
        AF.TypeID = ReportEnums.AddressTypes.SalesRep  '3
        If AF.ShowDialog = True Then
            If AF.isUpdated Then dtAddress.Clear() : loadAddress()
        End If
    End Sub
    ''' <summary>
    ''' Same flow as the invoice handler, for the purchaser address type.
    ''' </summary>
    Private Sub btnModifyPurchasing_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If My.Settings.AccountID = 0 Then Return
        Dim AF As New AddressEditWindow
        AF.Top = (SystemParameters.PrimaryScreenHeight - AF.Height) / 2
        AF.Left = (SystemParameters.PrimaryScreenWidth - AF.Width) / 2
        AF.m_AccountID = m_accountID
        AF.m_AccountName = txtAccountName.Text
        AF.dtAddresses = dtAddress.Copy
        AF.AdrIndex = Addresses.getIndex(dtAddress, ReportEnums.AddressTypes.Purchaser)
        AF.EntityType = getSourceID()
        AF.TypeID = ReportEnums.AddressTypes.Purchaser  '2
        If AF.ShowDialog = True Then
            If AF.isUpdated Then dtAddress.Clear() : loadAddress()
        End If
    End Sub
#End Region

#Region "Lease Payments"

    ''' <summary>
    ''' The flag is cleared so the date reassignment below does not fire a load. The picker is set
    ''' to Nothing and back because assigning the same date would not count as a change, and the
    ''' picker would not redisplay with the new format. After that, exactly one load runs.
    ''' </summary>
    Private Sub chk6Months_Click(sender As Object, e As RoutedEventArgs)
        _isReady = 0
        setDateFormatChart()
        Dim currentDate As Date = DatePickerTransactionChart.SelectedDate
        DatePickerTransactionChart.SelectedDate = Nothing
        DatePickerTransactionChart.SelectedDate = currentDate
        _isReady = 1
        loadChartDataAccounts()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Switches the first method parameter of the strFormat2 provider between the user's display
    ''' date format (week mode) and a month-year pattern (6-month mode). Refresh re-invokes the
    ''' provider so anything bound to it picks up the new format.
    ''' </summary>
    Private Sub setDateFormatChart()
        Dim ob As ObjectDataProvider = CType(Me.Resources("strFormat2"), ObjectDataProvider)
        If chk6Months.IsChecked = False Then
            chk6Months.Content = "Week Ending"
            chk6Months.ToolTip = "week ending"
            ob.MethodParameters(0) = settings.getDisplayDateformat()
        Else
            chk6Months.Content = "6 Months"
            chk6Months.ToolTip = "6 months ending"
            ob.MethodParameters(0) = "MMMM  yyyy"
        End If
        ob.Refresh()
    End Sub
    ''' <summary>
    ''' Both the navigation buttons and direct picking arrive here, so this is the only place a date
    ''' change reloads the chart.
    ''' </summary>
    Private Sub DatePickerTransactionChart_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        If _isReady = 0 Then Exit Sub
        loadChartDataAccounts()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' When the page is not ready, the event is still marked handled so it does not bubble further.
    ''' </summary>
    Private Sub cmbChartReport_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _isReady = 0 Then e.Handled = True : Exit Sub
        fromDate = Now
        tillDate = Now
        loadChartDataAccounts()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Steps back one day in week mode or one month in 6-month mode. The reload happens through
    ''' SelectedDateChanged. SelectedDate.Value throws if the picker holds no date.
    ''' </summary>
    Private Sub btnPreviousDayChart_Click(sender As Object, e As RoutedEventArgs)
        If chk6Months.IsChecked = False Then
            DatePickerTransactionChart.SelectedDate = DatePickerTransactionChart.SelectedDate.Value.AddDays(-1)
        Else
            DatePickerTransactionChart.SelectedDate = DatePickerTransactionChart.SelectedDate.Value.AddMonths(-1)
        End If

    End Sub

    ''' <summary>
    ''' Mirror of the previous-button handler, stepping forward.
    ''' </summary>
    Private Sub btnNextDayChart_Click(sender As Object, e As RoutedEventArgs)
        If chk6Months.IsChecked = False Then
            DatePickerTransactionChart.SelectedDate = DatePickerTransactionChart.SelectedDate.Value.AddDays(1)
        Else
            DatePickerTransactionChart.SelectedDate = DatePickerTransactionChart.SelectedDate.Value.AddMonths(1)
        End If

    End Sub
    ''' <summary>
    ''' Report index 0 charts invoices (sj or pj) and 1 charts credit or debit notes (cn or dn).
    ''' Index 2 charts both together through loadChart2JournalData, 3 charts ageing and 4 charts bad
    ''' debt. A ledger other than SL or PL adds no series, but the subtitle is still written.
    ''' </summary>
    Private Sub loadChartDataAccounts()
        Dim dtr As serviceDataContracts.glData = Nothing
        Try
            If _isReady = 0 Then Exit Sub
            ' dtr starts as Nothing, and its fromDate and tillDate are read only after
            ' DateInterval returns True. A False result leaves the current chart untouched because
            ' Series.Clear has not run yet.
            If settings.DateInterval(DatePickerTransactionChart, dtr, Convert.ToBoolean(chk6Months.IsChecked), fromDate, tillDate, False) = False Then Exit Sub
            chart1.Series.Clear()
            txtChart1Title.Text = getEntityType() & " " & cmbChartReport.SelectedItem.ToString & " - " & txtAccountName.Text & " (" & txtAccountID.Text & ")"
            ' Date controls are enabled by default each load. Only the ageing report turns them
            ' off, and switching back to another report turns them on again.
            enableDateControls(True)
            If cmbChartReport.SelectedIndex = 0 Then
                If m_Ledger = "SL" Then
                    loadChartJournalData(dtr.fromDate, dtr.tillDate, "sj")
                ElseIf m_Ledger = "PL" Then
                    loadChartJournalData(dtr.fromDate, dtr.tillDate, "pj")
                End If
            ElseIf cmbChartReport.SelectedIndex = 1 Then
                If m_Ledger = "SL" Then
                    loadChartJournalData(dtr.fromDate, dtr.tillDate, "cn")
                ElseIf m_Ledger = "PL" Then
                    loadChartJournalData(dtr.fromDate, dtr.tillDate, "dn")
                End If
            ElseIf cmbChartReport.SelectedIndex = 2 Then
                If m_Ledger = "SL" Then
                    loadChart2JournalData(dtr.fromDate, dtr.tillDate, "sjcn")
                ElseIf m_Ledger = "PL" Then
                    loadChart2JournalData(dtr.fromDate, dtr.tillDate, "pjdn")
                End If

            ElseIf cmbChartReport.SelectedIndex = 3 Then
                ' Ageing is not tied to the picked dates. It leaves before the subtitle code, so
                ' the previous subtitle stays.
                enableDateControls(False)
                If m_Ledger = "SL" Then
                    loadChartDataAgeing("sj_age")  'ageing debtor
                ElseIf m_Ledger = "PL" Then
                    loadChartDataAgeing("pj_age")  'ageing creditor
                End If
                Exit Sub
            ElseIf cmbChartReport.SelectedIndex = 4 Then
                ' If loading fails the chart stays cleared and the method exits without a new
                ' subtitle. Otherwise the Total column of dtChart is plotted, one point per Month
                ' or Day row, depending on the toggle.
                If loadChartData(dtr.fromDate, dtr.tillDate, "bad_debt") = False Then Exit Sub
                Dim pseries As New ColumnSeries
                pseries.Title = "Totals (" & m_CurrencySymbol & ")"
                pseries.DataPointStyle = Me.Resources("AgeingDataPointBlue")
                pseries.DependentValueBinding = New System.Windows.Data.Binding("Total")
                If chk6Months.IsChecked = True Then
                    pseries.IndependentValueBinding = New System.Windows.Data.Binding("Month")
                Else
                    pseries.IndependentValueBinding = New System.Windows.Data.Binding("Day")
                End If
                pseries.ItemsSource = dtChart.DefaultView
                chart1.Series.Add(pseries)
            End If

            ' Week mode shows the picked week-ending date. Month mode shows the month span that
            ' DateInterval returned.
            If chk6Months.IsChecked = False Then
                txtChartSubTitle.Text = "Week Ending: " & DatePickerTransactionChart.SelectedDate.Value.ToString(settings.getDisplayDateformat()) & "     Printed: " & Now.ToString(settings.getDisplayDateformat()) & "     " & My.Settings.AccountName
            Else
                txtChartSubTitle.Text = dtr.fromDate.ToString("MMMM yyyy") & " to " & dtr.tillDate.ToString("MMMM yyyy") & "     Printed: " & Now.ToString(settings.getDisplayDateformat()) & "     " & My.Settings.AccountName
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Chart Data"), ex, False)
        End Try
    End Sub
    Private Sub enableDateControls(isEnabled As Boolean)
        chk6Months.IsEnabled = isEnabled  'disable for report 4
        DatePickerTransactionChart.IsEnabled = isEnabled
        btnPreviousDayChart.IsEnabled = isEnabled
        btnNextDayChart.IsEnabled = isEnabled
    End Sub

    ''' <summary>
    ''' Fills dtChart for the journal, then plots three series over the same dtChart.DefaultView:
    ''' Net as columns plus Shipping and Tax as lines. Because they share one view, the three series
    ''' always have the same x values. Net is blue for sj and cn, green for pj and dn, and red for
    ''' any other code. If loadChartData returns False, no series is added.
    ''' </summary>
    Private Sub loadChartJournalData(fromDate As Date, tillDate As Date, Journal As String)
        Try
            If loadChartData(fromDate, tillDate, Journal) = False Then Exit Sub
            Dim pseries As New ColumnSeries
            pseries.Title = "Net (" & m_CurrencySymbol & ")"
            If Journal = "sj" Then
                pseries.DataPointStyle = Me.Resources("ColumnDataPointBlueNet")
            ElseIf Journal = "pj" Then
                pseries.DataPointStyle = Me.Resources("ColumnDataPointGreenNet")
            ElseIf Journal = "cn" Then
                pseries.DataPointStyle = Me.Resources("ColumnDataPointBlueNet")
            ElseIf Journal = "dn" Then
                pseries.DataPointStyle = Me.Resources("ColumnDataPointGreenNet")
            Else
                pseries.DataPointStyle = Me.Resources("ColumnDataPointRed")
            End If
            pseries.DependentValueBinding = New System.Windows.Data.Binding("Net")
            If chk6Months.IsChecked = True Then
                pseries.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                pseries.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            pseries.ItemsSource = dtChart.DefaultView
            chart1.Series.Add(pseries)
            Dim pseries2 As New LineSeries
            pseries2.Title = "Shipping (" & m_CurrencySymbol & ")"
            pseries2.DataPointStyle = Me.Resources("LineDataPointBlue")
            pseries2.DependentValueBinding = New System.Windows.Data.Binding("Shipping")
            If chk6Months.IsChecked = True Then
                pseries2.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                pseries2.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            pseries2.ItemsSource = dtChart.DefaultView
            chart1.Series.Add(pseries2)
            Dim pseries3 As New LineSeries
            pseries3.Title = "Tax (" & m_CurrencySymbol & ")"
            pseries3.DataPointStyle = Me.Resources("LineDataPointYellow")
            pseries3.DependentValueBinding = New System.Windows.Data.Binding("Tax")
            If chk6Months.IsChecked = True Then
                pseries3.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                pseries3.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If
            pseries3.ItemsSource = dtChart.DefaultView
            chart1.Series.Add(pseries3)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Chart Data"), ex, False)
        End Try
    End Sub

#End Region

End Class
