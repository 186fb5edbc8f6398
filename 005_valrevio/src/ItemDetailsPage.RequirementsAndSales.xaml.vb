' Code-behind for the item page's production-order and sales-order tabs, plus saving its state on
' unload. Each tab has a date picker and a day/month toggle, with previous and next buttons that
' step the date. Its load method turns the picked period into a glData request and calls
' loadScheduleOrders, which returns a two-table DataSet: current orders and completed orders. The
' load adds a computed TurnAround column and binds both tables to list views. Both loads overwrite
' the shared dsRecords, and each header method reads column names that only its own tab's load
' supplies, so a header must follow the matching load. Option Compare Text makes the string
' comparisons here case-insensitive.
Option Compare Text

Imports System.Data.SqlClient
Imports System.ServiceModel
Imports gartara.serviceDataContracts
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports gartara
Imports System.Math
Imports System.ServiceModel.Channels
Imports System.Printing
Imports pelrirex.Strings1, pelrirex.Strings2

Partial Public Class ItemDetailsPage
    Inherits Page


    ''' <summary>
    ''' Sets the toggle's caption to match its state, then points the first method parameter of the
    ''' "strFormat2" ObjectDataProvider at the date format. Day mode uses the format from
    ''' getDisplayDateformat, and month mode uses "MMMM  yyyy", which gives a full month name and
    ''' year.
    ''' </summary>
    Private Sub setDateFormat1()
        Dim prm As ObjectDataProvider = CType(Resources("strFormat2"), ObjectDataProvider)


        If chkMonthInterval.IsChecked = False Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"

        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"

        End If

        If chkMonthInterval.IsChecked = False Then
            prm.MethodParameters.Item(0) = getDisplayDateformat()
        Else
            prm.MethodParameters.Item(0) = "MMMM  yyyy"
        End If

        ' Refresh re-invokes the provider's method, so anything bound to it picks up the new
        ' format.
        prm.Refresh()


    End Sub

    ''' <summary>
    ''' Needs a selected date, because SelectedDate.Value throws when the picker is empty. Month
    ''' steps use AddMonths, which clamps to the month's last day: 31 March steps back to 28 or 29
    ''' February.
    ''' </summary>
    Private Sub btnPreviousDay_Click(sender As Object, e As RoutedEventArgs)

        DatePickerTransaction.IsEnabled = True

        If chkMonthInterval.IsChecked = False Then

            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(-1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(-1)
        End If


    End Sub

    ''' <summary>
    ''' Mirrors the previous-day handler. In month mode 31 January steps forward to the last day of
    ''' February, because AddMonths clamps the day.
    ''' </summary>
    Private Sub btnNextDay_Click(sender As Object, e As RoutedEventArgs)

        DatePickerTransaction.IsEnabled = True

        If chkMonthInterval.IsChecked = False Then

            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(1)
        End If

    End Sub

#Region "CUSTOMER_ORDERS"

    ''' <summary>
    ''' When settings.DateInterval returns False, the method leaves before the cursor changes and
    ''' the lists stay as they were. Otherwise it loads production orders, since salesOrders is
    ''' False. Table 0 goes to the current list and table 1 to the completed list. Any failure
    ''' restores the cursor and is only logged.
    ''' </summary>
    Private Sub loadOrders()

        Try

            Dim eG As glData

            'load eg with fromdate and todate
            If settings.DateInterval(DatePickerTransaction, eG, CBool(chkMonthInterval.IsChecked), fromDate, tillDate) = False Then Return

            Me.Cursor = Cursors.Wait

            ' dsRecords is also overwritten by loadOrders_sales, and readOrderHeader later reads
            ' Tables(1) of whichever load ran last.
            dsRecords = loadScheduleOrders(eG, False)


            lvCurrentOrders.ItemsSource = dsRecords.Tables(0).DefaultView
            dsRecords.Tables(0).Columns("JobNoID").ColumnMapping = System.Data.MappingType.Hidden


            'create the TurnAround column and populate

            If dsRecords.Tables(1).Columns.Contains("TurnAround") = False Then
                ' The Contains check stops a second Add from throwing DuplicateNameException if
                ' the returned table already has the column.
                dsRecords.Tables(1).Columns.Add("TurnAround", GetType(Integer))
            End If

            Dim kp As Integer
            For kp = 0 To dsRecords.Tables(1).Rows.Count - 1
                ' TurnAround is the time from DateRaised to Completed in days. The Double from
                ' TotalDays is converted on storage into the Integer column, so raised 1 March
                ' 09:00 and completed 3 March 03:00 gives 1.75 days, stored as 2. A row whose date
                ' can't be parsed throws, and the Catch is reached after the current list is
                ' already bound.
                dsRecords.Tables(1).Rows(kp)("TurnAround") = Date.Parse(dsRecords.Tables(1).Rows(kp)("Completed")).Subtract(Date.Parse(dsRecords.Tables(1).Rows(kp)("DateRaised"))).TotalDays
            Next


            lvCompletedOrders.ItemsSource = dsRecords.Tables(1).DefaultView
            dsRecords.Tables(1).Columns("JobNoID").ColumnMapping = System.Data.MappingType.Hidden
            dsRecords.Tables(1).Columns("OnOrder").ColumnMapping = System.Data.MappingType.Hidden
            dsRecords.Tables(1).Columns("StockOrderX").ColumnMapping = System.Data.MappingType.Hidden
            dsRecords.Tables(1).Columns("DateRaised").ColumnMapping = System.Data.MappingType.Hidden

            txtCaptionText.Text = DateInterval(DateCaption(fromDate, tillDate))
            DatePickerTransaction.Focus()

            Me.Cursor = Cursors.Arrow


        Catch ex As Exception

            Me.Cursor = Cursors.Arrow
            Dim s As String = Title & " , Error  - unable to view orders "
            ErrorLog.WriteMsg(s, ex)

        End Try
    End Sub

    ''' <summary>
    ''' Loads the item's current and completed orders for the period in eG: production orders, or
    ''' sales orders when salesOrders is True. A fresh channel is made per load and closed once the
    ''' DataSet is returned; a failed call aborts it and rethrows to the caller's Catch.
    ''' </summary>
    Private Function loadScheduleOrders(eG As glData, salesOrders As Boolean) As DataSet
        Dim portC As IOperations = ChannelFactoryOp.CreateChannel
        Try
            ' The result is assigned before Close, so a failing Close still aborts and rethrows,
            ' and the caller gets no DataSet.
            loadScheduleOrders = portC.ItemMasterScheduleOrdersLoad(eG, m_itemno, salesOrders, My.Settings.UserID, m_UserS)
            CType(portC, IChannel).Close()
        Catch
            CType(portC, IChannel).Abort()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' KeepAlive is set before navigating so this page instance stays in the journal and Back
    ''' returns to it with its state. The clicked link turns dark red to mark it as visited.
    ''' </summary>
    Private Sub MouseUp_HyperLinkUpdateLineNo(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim textBlock As TextBlock = CType(e.Source, TextBlock)

        Dim x As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True


        Dim dd = New ProdItemOrderPage(0, textBlock.Tag)
        x.Navigate(dd)

        textBlock.Foreground = Brushes.DarkRed

    End Sub


#End Region

    ''' <summary>
    ''' SelectionChanged is a bubbling routed event, so marking it handled keeps list selections
    ''' from reaching SelectionChanged handlers on enclosing elements.
    ''' </summary>
    Private Sub lv1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        'disable selection change first column
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Rebuilds the current-orders label as Runs from row 0 of dsIndex.Tables(2), with the unit
    ''' taken from dsIndex.Tables(0). The label keeps its yellow background when Tables(2) has no
    ''' rows. It then totals the completed quantities from dsRecords.Tables(1).
    ''' </summary>
    Private Sub readOrderHeader()
        Dim lOnTenderOrder As Decimal
        Try
            lblCurrentOrders.Inlines.Clear()

            lblCurrentOrders.Background = Brushes.Yellow
            lblCurrentOrders.ToolTip = "Current Order details"

            ' With an empty dsIndex the label is left cleared and yellow, and the completed text
            ' is not updated.
            If dsIndex.Tables.Count = 0 Then
                Return
            End If


            Dim s As String = dsIndex.Tables(0).Rows(0)("Unit")

            If dsIndex.Tables(2).Rows.Count > 0 Then
                lblCurrentOrders.Background = Brushes.Transparent
                Dim run1 = New Run("Current Orders:  " & "(" & s & ")    ")

                run1.FontWeight = FontWeights.Regular

                Dim r5 As Decimal = CDec(dsIndex.Tables(2).Rows(0)("BO"))

                Dim r1 As Decimal = CDec(dsIndex.Tables(2).Rows(0)("cReq"))


                Dim r31 As Decimal = CDec(dsIndex.Tables(2).Rows(0)("SO"))
                Dim r4 As Decimal = CDec(dsIndex.Tables(2).Rows(0)("Req"))


                ' On Order is stock orders plus back orders. For example, BO 120, cReq 20 and SO
                ' 30 show On Order 150, Back Order 100, Child Back Order 20 and Stock Order 30.
                lOnTenderOrder = r31 + r5

                Dim runa23 = New Run("On Order  ")
                runa23.FontWeight = FontWeights.Bold
                runa23.Foreground = Brushes.Black
                Dim run23 = New Run(lOnTenderOrder.ToString("N0") + "  " + s)
                run23.Foreground = Brushes.Black


                Dim run2 = New Run("  (Back Order: ")
                run2.FontWeight = FontWeights.DemiBold
                run2.Foreground = Brushes.Gray

                ' The displayed back order is net of the child back order, which is shown
                ' separately as r1.
                Dim xRun3 = New Run(Convert.ToDecimal(r5 - r1).ToString("N0"))
                xRun3.Foreground = Brushes.Gray


                Dim run88 = New Run("    Child Back Order: ")
                run88.FontWeight = FontWeights.DemiBold
                run88.Foreground = Brushes.Gray


                Dim run9 = New Run(r1.ToString("N0"))
                run9.Foreground = Brushes.Gray

                Dim runa190 = New Run("    Stock Order: ")
                runa190.FontWeight = FontWeights.DemiBold
                runa190.Foreground = Brushes.Gray
                Dim runa19 = New Run(Convert.ToDecimal(dsIndex.Tables(2).Rows(0)("SO")).ToString("N0") + ")")
                runa19.Foreground = Brushes.Gray


                lblCurrentOrders.Inlines.Add(runa23)
                lblCurrentOrders.Inlines.Add(run23)
                lblCurrentOrders.Inlines.Add(run2)
                lblCurrentOrders.Inlines.Add(xRun3)

                lblCurrentOrders.Inlines.Add(run88)
                lblCurrentOrders.Inlines.Add(run9)


                lblCurrentOrders.Inlines.Add(runa190)
                lblCurrentOrders.Inlines.Add(runa19)


                ' This is a late-bound comparison of a raw field, so a DBNull value throws into
                ' the Catch.
                If dsIndex.Tables(2).Rows(0)("BOCOMP") > 0 Then
                    Dim run141 = New Run("   Completed: ")
                    run141.FontWeight = FontWeights.Regular
                    run141.FontStyle = FontStyles.Italic
                    run141.Foreground = Brushes.Gray
                    Dim run14 = New Run(Convert.ToDecimal(dsIndex.Tables(2).Rows(0)("BOCOMP")).ToString("N0"))
                    run14.Foreground = Brushes.DarkBlue

                    lblCurrentOrders.Inlines.Add(run141)
                    lblCurrentOrders.Inlines.Add(run14)
                End If

                Dim rRun5 = New Run("     Required  ")


                rRun5.FontWeight = FontWeights.Bold

                Dim rRun6 = New Run(r4.ToString("N0"))
                rRun6.Foreground = Brushes.Black

                lblCurrentOrders.Inlines.Add(rRun5)
                lblCurrentOrders.Inlines.Add(rRun6)


                ' q is the expected surplus or shortfall: BO − cReq + TSINV + SO − Req. With BO
                ' 120, cReq 20, TSINV 50, SO 30 and Req 200, q is −20, shown as " (-20) " in red.
                ' A q of 15 shows " (+15) " and zero shows " (+0) ", both in gray.
                Dim q = r5 - r1 + dsIndex.Tables(2).Rows(0)("TSINV") + dsIndex.Tables(2).Rows(0)("SO") - dsIndex.Tables(2).Rows(0)("Req")

                Dim runa190x = New Run()

                If q < 0 Then
                    runa190x.Text = " (" + Convert.ToDecimal(q).ToString("N0") + ") "

                    runa190x.Foreground = Brushes.Red
                Else
                    runa190x.Text = " (" + "+" + Convert.ToDecimal((q)).ToString("N0") + ") "

                    runa190x.Foreground = Brushes.Gray
                End If

                lblCurrentOrders.Inlines.Add(runa190x)

            End If

            ' Expects dsRecords from loadOrders, because the sales tables have no Quantity column.
            ' Each value is added into an Integer running total, so fractional quantities are
            ' rounded as they accumulate.
            Dim sum1 As Integer = 0
            Dim ks As Integer
            For ks = 0 To dsRecords.Tables(1).Rows.Count - 1
                sum1 += dsRecords.Tables(1).Rows(ks)("Quantity")
            Next
            lblCompletedOrders.Text = "Completed Orders: " + sum1.ToString("N0") + "  " + s

        Catch ex As Exception
            Dim s As String = Title & " , Error  - unable to read order header  "
            ErrorLog.WriteMsg(s, ex)


        End Try

    End Sub


#Region "SALES"

    ''' <summary>
    ''' Changes are ignored while _initialized is 0. Otherwise the tab that is currently selected is
    ''' reloaded by name through loadPage. The previous and next buttons reach this handler by
    ''' setting SelectedDate.
    ''' </summary>
    Private Sub DatePickerTransaction_Sales_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        If _initialized = 0 Then Return

        DatePickerTransactionSales.IsEnabled = True
        Dim newtabitem As TabItem = CType(tab1.SelectedItem, TabItem)
        loadPage(newtabitem.Name)
        e.Handled = True

    End Sub

    ''' <summary>
    ''' _initialized is held at 0 while the format is changed and the date is re-set, so neither
    ''' SelectedDateChanged call reloads. One explicit loadPage then runs with the new interval.
    ''' </summary>
    Private Sub chkMonthInterval_Sales_Click(sender As Object, e As RoutedEventArgs)
        _initialized = 0

        setDateFormatSales1()
        Dim tNow As DateTime = DatePickerTransactionSales.SelectedDate.Value

        ' Clearing and then restoring the same date makes two real changes to SelectedDate, so the
        ' picker refreshes what it shows even though the date itself is unchanged.
        DatePickerTransactionSales.SelectedDate = Nothing
        DatePickerTransactionSales.SelectedDate = tNow

        _initialized = 1

        Dim newtabitem As TabItem = CType(tab1.SelectedItem, TabItem)
        txtCaptionText.Text = newtabitem.Header
        loadPage(newtabitem.Name)

    End Sub


    ''' <summary>
    ''' Sales counterpart of setDateFormat1, driven by chkMonthIntervalsales and the
    ''' "strFormat3Sales" provider.
    ''' </summary>
    Private Sub setDateFormatSales1()

        Dim prm As ObjectDataProvider = CType(Resources("strFormat3Sales"), ObjectDataProvider)


        If chkMonthIntervalsales.IsChecked = False Then
            chkMonthIntervalsales.Content = "Day"
            chkMonthIntervalsales.ToolTip = "day interval"

        Else
            chkMonthIntervalsales.Content = "Month"
            chkMonthIntervalsales.ToolTip = "month interval"

        End If

        If chkMonthIntervalsales.IsChecked = False Then
            prm.MethodParameters.Item(0) = getDisplayDateformat()
        Else
            prm.MethodParameters.Item(0) = "MMMM  yyyy"
        End If

        prm.Refresh()

    End Sub

    ''' <summary>
    ''' Steps the sales date back a day or a calendar month, with the same clamping as AddMonths.
    ''' The change then triggers a reload through the SelectedDateChanged handler.
    ''' </summary>
    Private Sub btnPreviousDay_Sales_Click(sender As Object, e As RoutedEventArgs)

        DatePickerTransactionSales.IsEnabled = True

        If chkMonthIntervalsales.IsChecked = False Then

            DatePickerTransactionSales.SelectedDate = DatePickerTransactionSales.SelectedDate.Value.AddDays(-1)
        Else
            DatePickerTransactionSales.SelectedDate = DatePickerTransactionSales.SelectedDate.Value.AddMonths(-1)
        End If


    End Sub

    ''' <summary>
    ''' Steps the sales date forward a day or a calendar month, and the SelectedDateChanged handler
    ''' reloads the data.
    ''' </summary>
    Private Sub btnNextDay_Sales_Click(sender As Object, e As RoutedEventArgs)

        DatePickerTransactionSales.IsEnabled = True

        If chkMonthIntervalsales.IsChecked = False Then

            DatePickerTransactionSales.SelectedDate = DatePickerTransactionSales.SelectedDate.Value.AddDays(1)
        Else
            DatePickerTransactionSales.SelectedDate = DatePickerTransactionSales.SelectedDate.Value.AddMonths(1)
        End If

    End Sub

#Region "SALES  ORDERS"

    ''' <summary>
    ''' Follows the same steps as loadOrders but passes salesOrders True. It hides WorkOrderID and
    ''' QuantitySKU instead of the production columns.
    ''' </summary>
    Private Sub loadOrders_sales()

        Try

            Dim eG As glData

            'load eg with fromdate and todate
            If settings.DateInterval(DatePickerTransactionSales, eG, CBool(chkMonthIntervalsales.IsChecked), fromDate, tillDate) = False Then Return

            Me.Cursor = Cursors.Wait

            ' This replaces the shared dsRecords, which readOrderHeader_sales then sums by
            ' QuantitySKU.
            dsRecords = loadScheduleOrders(eG, True)

            lvCurrentOrdersSales.ItemsSource = dsRecords.Tables(0).DefaultView

            dsRecords.Tables(0).Columns("WorkOrderID").ColumnMapping = System.Data.MappingType.Hidden
            dsRecords.Tables(0).Columns("QuantitySKU").ColumnMapping = System.Data.MappingType.Hidden

            'create the TurnAround column and populate

            If dsRecords.Tables(1).Columns.Contains("TurnAround") = False Then
                dsRecords.Tables(1).Columns.Add("TurnAround", GetType(Integer))
            End If

            Dim kp As Integer
            For kp = 0 To dsRecords.Tables(1).Rows.Count - 1
                dsRecords.Tables(1).Rows(kp)("TurnAround") = Date.Parse(dsRecords.Tables(1).Rows(kp)("Completed")).Subtract(Date.Parse(dsRecords.Tables(1).Rows(kp)("DateRaised"))).TotalDays
            Next


            lvCompletedOrdersSales.ItemsSource = dsRecords.Tables(1).DefaultView
            dsRecords.Tables(1).Columns("WorkOrderID").ColumnMapping = System.Data.MappingType.Hidden
            dsRecords.Tables(1).Columns("OnOrder").ColumnMapping = System.Data.MappingType.Hidden
            dsRecords.Tables(1).Columns("QuantitySKU").ColumnMapping = System.Data.MappingType.Hidden
            dsRecords.Tables(1).Columns("DateRaised").ColumnMapping = System.Data.MappingType.Hidden

            txtCaptionText.Text = DateInterval(DateCaption(fromDate, tillDate))
            DatePickerTransactionSales.Focus()

            Me.Cursor = Cursors.Arrow


        Catch ex As Exception

            Me.Cursor = Cursors.Arrow
            Dim s As String = Title & " , Error  - unable to view sales "
            ErrorLog.WriteMsg(s, ex)


        End Try
    End Sub

    Private Sub MouseUp_HyperLinkUpdateLineNo_Sales(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim textBlock As TextBlock = CType(e.Source, TextBlock)

        Dim x As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True


        ' The link's Tag identifies the sales order line to open.
        Dim dd = New SalesOrderLinePage(textBlock.Tag, False)
        x.Navigate(dd)

        textBlock.Foreground = Brushes.DarkRed

    End Sub


    Private Sub MouseUp_HyperLinkUpdateLineNo_CustomerAccount(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim textBlock As TextBlock = CType(e.Source, TextBlock)

        Dim x As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True


        ' The account page is opened from the link's visible text, not its Tag.
        Dim dd = New AccountPage("SL", textBlock.Text)
        x.Navigate(dd)

        textBlock.Foreground = Brushes.DarkRed

    End Sub

#End Region

    ''' <summary>
    ''' Sums QuantitySKU over the current rows in table 0 and the completed rows in table 1 of
    ''' dsRecords, with the unit from dsIndex. The current total uses N0 but the completed total
    ''' uses plain ToString, so 1234 appears as "1,234" and "1234" respectively under a culture that
    ''' groups with commas.
    ''' </summary>
    Private Sub readOrderHeader_sales()
        Dim sum, sumQuantitySKU As Integer

        Try
            lblCurrentOrdersSales.Inlines.Clear()
            If dsIndex.Tables.Count = 0 Then Return

            Dim ks As Integer
            For ks = 0 To dsRecords.Tables(0).Rows.Count - 1
                sumQuantitySKU += dsRecords.Tables(0).Rows(ks)("QuantitySKU")
            Next

            Dim s As String = dsIndex.Tables(0).Rows(0)("Unit")
            Dim run1 = New Run("Current Orders:  ")
            run1.FontWeight = FontWeights.Bold
            Dim run2 = New Run(Convert.ToDecimal(sumQuantitySKU).ToString("N0") + " " + s)
            run2.Foreground = Brushes.Black

            Dim j As Integer
            For j = 0 To dsRecords.Tables(1).Rows.Count - 1
                sum += dsRecords.Tables(1).Rows(j)("QuantitySKU")
            Next
            lblCurrentOrdersSales.Inlines.Add(run1)

            lblCurrentOrdersSales.Inlines.Add(run2)

            lblCompletedOrdersSales.Text = "Completed Orders: " + sum.ToString + " " + s

        Catch ex As Exception
            Dim sx As String = Title & " , Error  - unable to read order header  "
            ErrorLog.WriteMsg(sx, ex)


        End Try

    End Sub

#End Region


    ''' <summary>
    ''' Each helper swallows its own exceptions, so a failure in saveIndex does not stop
    ''' writetoRegistry. The Navigating handler is removed so it no longer fires for this page.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)

        saveIndex()
        writetoRegistry()
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating

    End Sub


    ''' <summary>
    ''' Stores toggle states as Nullable ToString text, which is "True", "False" or "" when unset.
    ''' Selected indexes are stored as strings, and -1 means nothing is selected. The values go
    ''' under a current-user subkey named after the page's Name. Warehouse is written only when one
    ''' is selected, so the previously stored value is kept otherwise. All errors are ignored.
    ''' </summary>
    Private Sub writetoRegistry()

        Try


            Dim keyX As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)

            If keyX IsNot Nothing Then
                keyX.SetValue("month", chkMonthInterval.IsChecked.ToString)
                keyX.SetValue("month_sales", chkMonthIntervalsales.IsChecked.ToString)

                keyX.SetValue("category", cmbCategory.SelectedIndex.ToString)
                keyX.SetValue("material", cmbMaterial.SelectedIndex.ToString)
                keyX.SetValue("bom", cmbBom.SelectedIndex.ToString)
                keyX.SetValue("pos", tab1.SelectedIndex.ToString)

                keyX.SetValue("uom", cmbUnitDesc.SelectedIndex.ToString)
                keyX.SetValue("sz", cmbSize.SelectedIndex.ToString)
                keyX.SetValue("clr", cmbColour.SelectedIndex.ToString)
                keyX.SetValue("brd", cmbBrand.SelectedIndex.ToString)

                keyX.SetValue("buy", chkBuildBuy.IsChecked.ToString)

                If cmbWarehouseIndex.SelectedIndex >= 0 Then
                    keyX.SetValue("warehouse", cmbWarehouseIndex.SelectedIndex.ToString)

                End If

                keyX.Close()

            Else
                ' Runs when the page's key does not exist yet. CreateSubKey opens an existing key
                ' or creates it, then the same values are written and all three keys are closed.
                Dim key1 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                Dim k2 As Microsoft.Win32.RegistryKey = key1.CreateSubKey("Beltevex")
                Dim keyxx As Microsoft.Win32.RegistryKey = k2.CreateSubKey(Name)

                keyxx.SetValue("month", chkMonthInterval.IsChecked.ToString)
                keyxx.SetValue("month_sales", chkMonthIntervalsales.IsChecked.ToString)

                keyxx.SetValue("category", cmbCategory.SelectedIndex.ToString)
                keyxx.SetValue("material", cmbMaterial.SelectedIndex.ToString)
                keyxx.SetValue("bom", cmbBom.SelectedIndex.ToString)
                keyxx.SetValue("pos", tab1.SelectedIndex.ToString)

                keyxx.SetValue("uom", cmbUnitDesc.SelectedIndex.ToString)
                keyxx.SetValue("sz", cmbSize.SelectedIndex.ToString)
                keyxx.SetValue("clr", cmbColour.SelectedIndex.ToString)
                keyxx.SetValue("brd", cmbBrand.SelectedIndex.ToString)

                keyxx.SetValue("buy", chkBuildBuy.IsChecked.ToString)

                If cmbWarehouseIndex.SelectedIndex >= 0 Then
                    keyxx.SetValue("warehouse", cmbWarehouseIndex.SelectedIndex.ToString)

                End If

                keyxx.Close()
                k2.Close()
                key1.Close()

            End If


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Overwrites a per-page text file with up to 12 entries from cmbSearchIndex, one per line,
    ''' skipping blank ones. Items must be strings for the For Each cast to succeed, and any error
    ''' is ignored.
    ''' </summary>
    Private Sub saveIndex()

        Try

            If cmbSearchIndex.Items.Count > 0 Then
                Dim ik As Integer
                Dim sw As New IO.StreamWriter(filepaths.LocalUserProgramData() & "\" & Name & "_index99" & ".txt", False)
                For Each item As String In cmbSearchIndex.Items

                    If item <> "" Then
                        sw.WriteLine(item)
                    End If


                    ik += 1
                    ' Blank items still count toward the limit. With 15 items and a blank third
                    ' item, 11 lines are written.
                    If ik = 12 Then

                        Exit For
                    End If
                Next
                sw.Close()

            End If

        Catch ex As Exception

        End Try
    End Sub

End Class
