' Handles the account page's quotation and acknowledged-order tabs. Each list is fetched through
' an ISales channel that is created per call and closed right after, shown in a DataGrid, and its
' edits, status changes and deletions are sent back one row at a time. Both lists are loaded into
' the same shared m_dtData table, so totals, row captions and AcceptChanges calls act on whichever
' list was loaded last. Loading a quote copies its lines into dtLines through verifyandLoad, and
' verifyAccountBalance compares the header's balance and limit with findTotalValue. The grid edit
' handlers share the isManualEditCommit flag so a row is committed once before it is sent, and the
' date controls share _dateLoadEnabled to suppress reloads while the display format changes.
Imports System.ServiceModel
Imports pelrirex
Imports gartara
Imports gartara.serviceDataContracts
Imports mireto.globals3

Imports Microsoft.Win32
Imports cs_functions
Imports PrintPreview
Imports System.Printing
Imports System.Data.SqlClient
Imports additional_functions_contr
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation

Partial Public Class AccountBalancePage
    Inherits System.Windows.Controls.Page


    ''' <summary>
    ''' Returns True when the lines' total keeps the account within its limit, reading balance and
    ''' limit from header row 0. With a non-negative balance the total is subtracted and must stay
    ''' at or above minus the limit: balance 500, total 800 and limit 1000 give -300, which passes.
    ''' With a negative balance the total is added and must stay at or below the limit: balance -400
    ''' and total 700 give 300, which passes and falls through to the final Return True. An empty
    ''' header or any read failure returns False.
    ''' </summary>
    Private Function verifyAccountBalance() As Boolean
        Try
            Dim balance As Decimal = 0
            ' findTotalValue runs before the header check, so it is evaluated even when the method
            ' then returns False.
            Dim totalValue As Decimal = findTotalValue()
            If _headerTable.Rows.Count = 0 Then Return False

            Dim creditLimit As Decimal = _headerTable.Rows(0)("Limit")
            If CDec(_headerTable.Rows(0)("BalanceValue")) >= 0 Then
                If CDec(_headerTable.Rows(0)("BalanceValue")) - totalValue >= -creditLimit Then
                    Return True 'OK
                Else
                    MessageBox.Show("Credit limit exceeded", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                    Return False

                End If
            ElseIf CDec(_headerTable.Rows(0)("BalanceValue")) < 0 Then
                If CDec(_headerTable.Rows(0)("BalanceValue")) + totalValue <= creditLimit Then

                Else
                    MessageBox.Show("Credit limit exceeded", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                    Return (False)
                End If
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Customer Balance"), ex, False)
            Return False
        End Try

        Return True
    End Function



    ''' <summary>
    ''' Opens the quotation dialog in preview mode. Nothing happens when there are no lines, when no
    ''' account is selected (ID zero or below) or when validateEntries rejects the entries.
    ''' </summary>
    Private Sub btnSaveAsQuotation1_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        'preview

        If dtLines.Rows.Count = 0 Then Return
        If m_accountiD <= 0 Then Return
        If Not validateEntries() Then Return

        Dim win As New QuotationConfirmDialog
        ' Centres the dialog on the primary screen using its declared Height and Width.
        win.Top = (SystemParameters.PrimaryScreenHeight - win.Height) / 2
        win.Left = (SystemParameters.PrimaryScreenWidth - win.Width) / 2

        ' Currency, shipping method, tax location and conversion rate are read from header row 0,
        ' so the header must already be loaded. The lines and to-address tables are passed as
        ' copies, so changes made in the dialog do not reach dtLines or _toAddressTable.
        win.conversionRate = _headerTable.Rows(0)("ConversionRate")
        win.dtToAdr = _toAddressTable.Copy

        win.QuotationNo = "Preview"
        win.ShipMethodID = _headerTable.Rows(0)("ShipMethodID")
        win.m_dtLines = dtLines.Copy

        win.CurrencyID = _headerTable.Rows(0)("CurrencyID")
        win.currencySymbol = _headerTable.Rows(0)("CurrencySymbol").ToString
        win.CustomerName = txtAccountName.Text
        win.AccountID = m_accountiD

        win.taxLocCodeID = _headerTable.Rows(0)("LocCodeID")
        win.ShowDialog()
    End Sub



#Region "Quotations"

    ''' <summary>
    ''' SelectionChanged is a bubbling routed event, and marking it handled keeps it from reaching
    ''' selector handlers on ancestor elements.
    ''' </summary>
    Private Sub dgQuotation_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        IndexCaptionQuotation()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' CommitEdit on the whole row raises CellEditEnding again. The isManualEditCommit flag makes
    ''' that nested call do nothing, so the row is committed once and UpdateQuoteHeader sends the
    ''' committed values.
    ''' </summary>
    Private Sub dgQ_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        If isManualEditCommit = False Then     'prevent double calls to beginedit
            isManualEditCommit = True
            Dim grid As DataGrid = CType(sender, DataGrid)
            grid.CommitEdit(DataGridEditingUnit.Row, True)
            isManualEditCommit = False
            UpdateQuoteHeader()
        End If
    End Sub

    Private Sub btnQuotationRecordDelete_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If dgQuotation.SelectedIndex < 0 Then Return
        Dim view As DataRowView = dgQuotation.SelectedItem
        ' The server status must be set before Delete, because the selected row's QuotationID
        ' cannot be read once the row is deleted. The row stays when the server update fails.
        If Not UpdateQuoteStatus(99) Then Return
        ' AcceptChanges removes the deleted row from m_dtData instead of leaving it as a pending
        ' deletion.
        view.Delete()
        m_dtData.AcceptChanges()
    End Sub

    Private Sub btnLoadQuotationR_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        LoadQuote()
    End Sub

    ''' <summary>
    ''' The caption is one-based. With no selection, SelectedIndex is -1 and the caption reads "Row
    ''' 0 of N".
    ''' </summary>
    Private Sub IndexCaptionQuotation()
        Dim r As Integer = dgQuotation.SelectedIndex

        lblQuoIndex.Text = "Row " & (r + 1).ToString + " of " & dgQuotation.Items.Count.ToString

    End Sub

    ''' <summary>
    ''' Replaces whatever m_dtData held with the account's quotation headers and binds the grid to
    ''' its default view. Both date fields are set to the current time, and the report is selected
    ''' by account ID.
    ''' </summary>
    Private Sub quotationsIndex()
        Try
            Dim lData As New glData
            lData.fromDate = Now
            lData.tillDate = Now
            Dim proxy As ISales = ChannelFactoryS.CreateChannel
            m_dtData = proxy.QuotationHdrs(lData, ReportEnums.Quotations.ByAccountID, m_accountiD, 0, My.MySettings.Default.UserID, m_UserS)
            proxy.Close()

            dgQuotation.ItemsSource = m_dtData.DefaultView
            ' Hidden column mapping keeps the IDs in the table for later server calls while
            ' marking them as not for display.
            m_dtData.Columns("QuotationID").ColumnMapping = MappingType.Hidden
            m_dtData.Columns("ShipMethodID").ColumnMapping = MappingType.Hidden

            ' A CurrencySymbol column is added when the server table lacks one, and every row gets
            ' the header's symbol when exactly one header row exists, otherwise the symbol from
            ' settings.
            If Not m_dtData.Columns.Contains("CurrencySymbol") Then m_dtData.Columns.Add("CurrencySymbol", GetType(System.String))
            Dim cSymbol As String = My.Settings.CurrencySymbol
            If _headerTable.Rows.Count = 1 Then cSymbol = _headerTable.Rows(0)("CurrencySymbol").ToString

            For i As Integer = 0 To m_dtData.Rows.Count - 1
                m_dtData.Rows(i)("CurrencySymbol") = cSymbol
            Next
            ' Accepting here makes the filled symbols the unchanged baseline, so they are not
            ' treated as pending edits.
            m_dtData.AcceptChanges()


            lblStatus.Text = Strings1.RecordsFound(dgQuotation.Items.Count)
            ' Selecting the first row raises SelectionChanged, which refreshes the row caption.
            If dgQuotation.Items.Count > 0 Then dgQuotation.SelectedIndex = 0

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Quotations"), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the selected quotation in QuotationNcEditPage. The ID comes from the grid's selected
    ''' item and not from the clicked text, so this relies on the click having selected that row.
    ''' KeepAlive keeps this page instance for back navigation, and the link turns dark red to mark
    ''' it as visited.
    ''' </summary>
    Private Sub MouseUp_HyperLinkQuoteNo(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim link As TextBlock = CType(e.Source, TextBlock)
        Dim navService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim v As DataRowView = CType(dgQuotation.SelectedItem, DataRowView)
        Dim w As New QuotationNcEditPage(v("QuotationID"), ReportEnums.Quotations.QuoteID)
        navService.Navigate(w)
        link.Foreground = Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' Sends the given status code for the selected quotation and returns True on success. Any
    ''' failure is logged and returns False, which stops the delete handler before the local row is
    ''' removed.
    ''' </summary>
    Private Function UpdateQuoteStatus(ByVal updateAction As Integer) As Boolean
        Try
            Me.Cursor = Cursors.Wait
            Dim drv As DataRowView = dgQuotation.SelectedItem
            Dim proxy As ISales = ChannelFactoryS.CreateChannel
            proxy.QuotationStatusUpdate(drv("QuotationID"), updateAction, My.Settings.UserID, m_UserS)
            proxy.Close()
            lblStatus.Text = Strings1.RecordUpdated()
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sends the selected quotation's QName and StatusID to the server, then accepts the local
    ''' edits so the table matches the saved state. A failure is only logged, and the edits stay
    ''' pending in m_dtData.
    ''' </summary>
    Private Sub UpdateQuoteHeader()
        Try
            Dim drv As DataRowView = dgQuotation.SelectedItem
            Me.Cursor = Cursors.Wait
            Dim proxy As ISales = ChannelFactoryS.CreateChannel
            proxy.QuotationCurrentHdrUpdate(drv("QuotationID"), drv("QName").ToString, drv("StatusID"), My.Settings.UserID, m_UserS)
            proxy.Close()

            m_dtData.AcceptChanges()
            lblStatus.Text = Strings1.RecordUpdated()
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the selected quotation's lines onto the order lines. Each item number goes through
    ''' verifyandLoad. When it accepts one, the quote's quantity, unit of measure, price and
    ''' discount overwrite row 0 of dtLines, and rejected items are skipped.
    ''' </summary>
    Private Sub LoadQuote()

        Dim dt As New DataTable
        Dim drv As DataRowView = dgQuotation.SelectedItem

        Try
            dt = getQuoteLines(drv("QuotationID")).Copy

            Dim statusID As Integer = drv("StatusID")

            Dim verified As Boolean = True

            For r As Integer = 0 To dt.Rows.Count - 1
                If verifyandLoad(dt.Rows(r)("ItemNumber").ToString, True) Then
                    dtLines.Rows(0)("Quantity") = dt.Rows(r)("Quantity")
                    dtLines.Rows(0)("Unit") = dt.Rows(r)("Unit")
                    dtLines.Rows(0)("uomID") = dt.Rows(r)("uomID")
                    dtLines.Rows(0)("uomMultiple") = dt.Rows(r)("uomMultiple")
                    dtLines.Rows(0)("UnitPrice") = dt.Rows(r)("UnitPrice")
                    ' Quote discounts arrive as fractions and are shown as percentages, so 0.15
                    ' becomes 15.
                    dtLines.Rows(0)("ItemDiscount") = CType(dt.Rows(r)("ItemDiscount"), Decimal) * 100D
                    ' PriceType is set to the quote number, which tags each loaded line with its
                    ' source quote.
                    dtLines.Rows(0)("PriceType") = drv("QuoNo").ToString()
                End If
            Next
            dtLines.AcceptChanges()
            lblStatus.Text = drv("QuoNo").ToString & " Loaded"
            ' The quote's shipping method replaces the header's, then findTotalValue recomputes
            ' the total for the loaded lines.
            _headerTable.Rows(0)("ShipMethodID") = drv("ShipMethodID")
            findTotalValue()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Quote"), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a channel per call and closes it after loading. Exceptions are not caught here, so
    ''' they reach LoadQuote's handler.
    ''' </summary>
    Private Function getQuoteLines(ByVal QuoteID As Integer) As DataTable
        Dim dt As New DataTable
        Dim proxy As ISales = ChannelFactoryS.CreateChannel
        dt = proxy.QuotationItemsLoad(QuoteID, My.Settings.UserID, m_UserS)
        proxy.Close()
        Return dt
    End Function

#End Region

    ''' <summary>
    ''' Only marks the event handled so it does not bubble further.
    ''' </summary>
    Private Sub cmbOrderStatusSelect_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub


#Region "Acknowledged Orders"

    Private Sub chkAllCust_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        loadAckLines()
        e.Handled = True
    End Sub


    ''' <summary>
    ''' Opens the selected line's work order in SalesOrderLinePage. Like the quote link, it reads
    ''' the grid's selected item, keeps this page alive for back navigation and colours the clicked
    ''' link.
    ''' </summary>
    Private Sub MouseUp_HyperLinkLineNo(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim link As TextBlock = CType(e.Source, TextBlock)
        Dim drv As DataRowView = CType(dgCurrent.SelectedItem, DataRowView)
        Dim navService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim w As New SalesOrderLinePage(drv("WorkOrderID"), True)
        navService.Navigate(w)
        link.Foreground = Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' Replaces m_dtData with the account's acknowledged order lines, including prices.
    ''' ItemDiscount comes from the server as a fraction and is multiplied by 100 here, so the grid
    ''' shows and edits percentages, and updateAckDetails and findTotalAckValue divide it back by
    ''' 100. Returns False only when loading fails, after logging the error.
    ''' </summary>
    Private Function loadAckLinesDB() As Boolean
        Try
            Dim lData As New glData
            lData.fromDate = Now
            lData.tillDate = Now
            m_dtData.Clear()

            Dim proxy As ISales = ChannelFactoryS.CreateChannel
            m_dtData = proxy.oeAckloadByLineNo(lData, "lineno_withprices", m_accountiD, "", My.MySettings.Default.UserID, m_UserS)
            proxy.Close()

            If Not m_dtData.Columns.Contains("CurrencySymbol") Then m_dtData.Columns.Add("CurrencySymbol", GetType(System.String))
            Dim cSymbol As String = My.Settings.CurrencySymbol
            If _headerTable.Rows.Count = 1 Then cSymbol = _headerTable.Rows(0)("CurrencySymbol").ToString
            For i As Integer = 0 To m_dtData.Rows.Count - 1
                m_dtData.Rows(i)("CurrencySymbol") = cSymbol
                m_dtData.Rows(i)("ItemDiscount") = 100 * CType(m_dtData.Rows(i)("ItemDiscount"), Decimal)
            Next
            If m_dtData.Rows.Count > 0 Then dgCurrent.SelectedIndex = 0
            m_dtData.Columns("CurrencySymbol").ColumnMapping = MappingType.Hidden
            m_dtData.Columns("WorkOrderID").ColumnMapping = MappingType.Hidden

            dgCurrent.ItemsSource = m_dtData.DefaultView

            ' Accepting after the rewrite makes the percentage discounts and the symbols the
            ' baseline rather than pending edits.
            m_dtData.AcceptChanges()
            lblStatus.Text = Strings1.RecordsFound(m_dtData.Rows.Count)
            Return True
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Acknowledged"), ex, False)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sums OnOrder × UnitPrice × (1 − ItemDiscount/100) over every row in m_dtData and shows the
    ''' result with the header's currency symbol, or the settings symbol when there is no header
    ''' row. For example, 10 on order at 5.00 with a 20 percent discount adds 40.00. Because it
    ''' reads m_dtData directly, it assumes that table currently holds the acknowledged lines.
    ''' </summary>
    Private Function findTotalAckValue() As Decimal
        Dim ItemNo As String = ""

        Dim TotalAckValue As Decimal
        For r As Integer = 0 To m_dtData.Rows.Count - 1
            TotalAckValue += CType(m_dtData.Rows(r)("OnOrder"), Decimal) * CType(m_dtData.Rows(r)("UnitPrice"), Decimal) * (1 - CType(m_dtData.Rows(r)("ItemDiscount"), Decimal) / 100D)

        Next
        If _headerTable.Rows.Count > 0 Then
            txtCurrentValue.Text = "Net Value: " & _headerTable.Rows(0)("CurrencySymbol").ToString & TotalAckValue.ToString("N2")
        Else
            txtCurrentValue.Text = "Net Value: " & My.Settings.CurrencySymbol & TotalAckValue.ToString("N2")
        End If

        Return TotalAckValue
    End Function

    ''' <summary>
    ''' Clears the stored PDF path and the filename label before reloading, then totals the lines
    ''' and refreshes the row caption. Returns False when the database load fails.
    ''' </summary>
    Private Function loadAckLines() As Boolean
        fullPath = ""
        lblPDFfilename.Text = "filename"

        If Not loadAckLinesDB() Then Return False
        Dim dataOK As Boolean = False
        Dim d As Boolean = False

        findTotalAckValue()


        setAckTextPosition()
        Return True
    End Function


    Private Sub btnPrevAck_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If dgCurrent.Items.Count <= 0 Then Return
        ' Stops at the first row. The selection change refreshes the caption through
        ' dgCurrent_SelectionChanged.
        If dgCurrent.SelectedIndex < 1 Then Exit Sub
        dgCurrent.SelectedIndex -= 1
    End Sub

    Private Sub btnNextAck_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        MoveCurrentNext()
    End Sub

    Private Sub MoveCurrentNext()
        If dgCurrent.Items.Count <= 0 Then Return
        ' Stops at the last row, so stepping past the end does nothing.
        If dgCurrent.SelectedIndex >= dgCurrent.Items.Count - 1 Then Return
        dgCurrent.SelectedIndex += 1
    End Sub

    Private Sub dgCurrent_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        setAckTextPosition()

        e.Handled = True
    End Sub

    Private Sub setAckTextPosition()
        Dim r As Integer = dgCurrent.SelectedIndex
        ' The total in the caption is m_dtData's row count, and the index is one-based from the
        ' grid selection.
        lblAckIndex.Text = "Row " & (r + 1).ToString & " of " & m_dtData.Rows.Count.ToString
    End Sub

    Private Sub CurremtOrdersDate_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' Enter saves the selected line through updateAckDetails and then accepts the local
        ' changes.
        If e.Key = Key.Return Or e.Key = Key.Return Or e.Key = Key.Enter Then
            updateAckDetails()
            m_dtData.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' Sends the selected line's required date, unit price, discount and acknowledged date to the
    ''' server. The percentage discount is divided by 100 before sending, so 20 becomes 0.2. The
    ''' only result treated as success is 99, and any other value shows the server-failure message.
    ''' </summary>
    Private Sub updateAckDetails()
        Try
            Me.Cursor = Cursors.Wait

            Dim drv As DataRowView = dgCurrent.SelectedItem
            Dim workOrderID As Integer = drv("WorkOrderID")
            Dim glData As New glData
            glData.fromDate = CType(drv("Required"), DateTime)
            Dim qty As Integer = CType(drv("OnOrder"), Integer)
            Dim activity As String = "lineupdatex"
            Dim unitPrice As Decimal = CType(drv("UnitPrice"), Decimal)

            Dim dscnt As Decimal = CType(drv("ItemDiscount"), Decimal) / 100D
            Dim ackDateString As String = drv("Acknowledged").ToString()
            ' The acknowledged text is normalised to day, abbreviated month and four-digit year.
            ' When it cannot be parsed, the original text is sent unchanged.
            Try
                ackDateString = Date.Parse(ackDateString).ToString("dd MMM yyyy").ToString()
            Catch
                ackDateString = drv("Acknowledged").ToString()
            End Try

            ' The BlockEvents flag is set only while the reformatted date is written back and
            ' accepted, and it is cleared before the server call.
            m_dtData.ExtendedProperties("BlockEvents") = True
            drv("Acknowledged") = ackDateString
            m_dtData.AcceptChanges()

            m_dtData.ExtendedProperties("BlockEvents") = False
            Dim proxy As ISales = ChannelFactoryS.CreateChannel
            Dim Ok As Integer = proxy.oeAckUpdate(workOrderID, glData, -1, activity, unitPrice, dscnt, ackDateString, 0, 0, "", 0, My.Settings.UserID, m_UserS)
            proxy.Close()

            If Ok = 99 Then
                ' On success the net total is recomputed, because the price or discount may have
                ' changed.
                findTotalAckValue()


                lblStatus.Text = Strings1.RecordUpdated(drv("LineNo").ToString)
                Me.Cursor = Cursors.Arrow

                Exit Sub
            End If

            lblStatus.Text = StringsE.TrnFailedAtServer()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the selected line after confirmation. The server delete runs first, and a result of
    ''' 0 leaves the local row in place and reports a failure.
    ''' </summary>
    Private Sub btnRemoveAckOrder_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If dgCurrent.SelectedIndex < 0 Then Return
        Try
            Dim s As String = "Delete line?"
            Dim ret As MessageBoxResult = MessageBox.Show(s, Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            If ret = MessageBoxResult.OK Then
                Me.Cursor = Cursors.Wait
                Dim r As Integer = dgCurrent.SelectedIndex
                Dim drv As DataRowView = dgCurrent.SelectedItem
                Dim proxy As ISales = ChannelFactoryS.CreateChannel
                Dim ok As Integer = proxy.oeAckDel(drv("WorkOrderID"), My.Settings.UserID, m_UserS)
                proxy.Close()

                Me.Cursor = Cursors.Arrow
                If ok = 0 Then
                    lblStatus.Text = StringsE.TrnFailedAtServer()
                    Exit Sub
                End If


                drv.Delete()
                m_dtData.AcceptChanges()


                findTotalAckValue()

                ' After the local delete, the selection moves to the previous index: deleting
                ' index 3 selects 2, and deleting index 0 keeps 0.
                If r > 0 Then r -= 1
                If dgCurrent.Items.Count > 0 Then dgCurrent.SelectedIndex = r
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToDelete(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Requires at least one row in m_dtData. KeepAlive is turned off, so unlike the row links,
    ''' this page instance is not kept for back navigation to SalesOrdersPage.
    ''' </summary>
    Private Sub btnPickNow_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If m_dtData.Rows.Count = 0 Then
            MessageBox.Show("No current lines", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        KeepAlive = False
        Dim navService = NavigationService.GetNavigationService(Me)

        Dim cs As New SalesOrdersPage(m_accountiD)
        navService.Navigate(cs)
    End Sub

    Private Sub dgCurrent_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        ' Uses the same isManualEditCommit guard as the quotation grid, so the committed row
        ' reaches updateAckDetails once.
        If isManualEditCommit = False Then     'prevent double calls to beginedit
            isManualEditCommit = True
            Dim grid As DataGrid = CType(sender, DataGrid)
            grid.CommitEdit(DataGridEditingUnit.Row, True)
            isManualEditCommit = False
            updateAckDetails()
        End If
    End Sub

    Private Sub bnBackOrderCosts_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        KeepAlive = True
        If dgCurrent.SelectedIndex < 0 Then Exit Sub
        Dim drv As DataRowView = dgCurrent.SelectedItem
        Dim navService = NavigationService.GetNavigationService(Me)
        ' Opens back-order costs for the selected line's work order.
        Dim cs As New BackOrderCostsPage(drv("WorkOrderID"))
        navService.Navigate(cs)
    End Sub

    Private Sub DatePickerTransaction_SelectedDateChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Ignored while _dateLoadEnabled is 0, which chkMonthInterval_Click sets while it redraws
        ' the date. Otherwise each date change reloads monthly sales.
        If (_dateLoadEnabled = 0) Then Exit Sub
        Me.DatePickerTransaction.IsEnabled = True
        loadMonthlySales()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Switches between day and month display. Loading is suppressed while the format changes, and
    ''' clearing SelectedDate then setting it back makes the picker redraw in the new format without
    ''' starting a load. loadMonthlySales then runs once after the flag is restored.
    ''' </summary>
    Private Sub chkMonthInterval_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        _dateLoadEnabled = 0
        setDateFormat()
        Dim qdate As DateTime = DatePickerTransaction.SelectedDate.Value
        DatePickerTransaction.SelectedDate = Nothing
        DatePickerTransaction.SelectedDate = qdate
        _dateLoadEnabled = 1
        loadMonthlySales()
    End Sub

    Private Sub setDateFormat()
        ' Changes the format parameter of the strFormat2 ObjectDataProvider resource, and Refresh
        ' makes bindings that use it pick up the new format: the display date format from settings
        ' when unchecked, month and year when checked.
        Dim binding As System.Windows.Data.ObjectDataProvider = CType(Resources("strFormat2"), System.Windows.Data.ObjectDataProvider)
        If chkMonthInterval.IsChecked = False Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"

            binding.MethodParameters(0) = settings.getDisplayDateformat()

        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"
            binding.MethodParameters(0) = "MMMM  yyyy"
        End If
        binding.Refresh()
    End Sub

    Private Sub btnPreviousDay_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DatePickerTransaction.IsEnabled = True
        ' Steps back one day or one month depending on the interval box. The change raises
        ' SelectedDateChanged, which reloads sales when loading is enabled.
        If chkMonthInterval.IsChecked = False Then
            Me.DatePickerTransaction.SelectedDate = Me.DatePickerTransaction.SelectedDate.Value.AddDays(-1)
        Else
            Me.DatePickerTransaction.SelectedDate = Me.DatePickerTransaction.SelectedDate.Value.AddMonths(-1)
        End If
    End Sub

#End Region

End Class
