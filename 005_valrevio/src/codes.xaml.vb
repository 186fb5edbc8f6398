' Code-behind for a page that edits an item's sale price records held in m_dtRecords and draws
' trend charts for the item. Grid controls carry m_dtRecords row indexes in their Tag, so cell
' edits are written straight into the table and the control turns green as a preview. Deleting and
' adding records first calls the server's SalePriceUpdate; the local table changes only when the
' server returns a positive code, and then setContent redraws the grid. In the chart region,
' _chartLoadState gates loading, and loadChartData picks its data source from m_ChartTypeRpt.
' Option Compare Text makes every string comparison here case-insensitive, including the chart
' type checks and the type-name Select Case.
Option Compare Text

Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports gartara.serviceDataContracts
Imports gartara.DocumentEnums
Imports mireto
Imports pelrirex
Imports System.Windows.Controls.DataVisualization.Charting

Partial Public Class ItemSalePricesPage
    Inherits System.Windows.Controls.Page

#Region " module level declarations"
    ''' <summary>
    ''' While this is 0, loadChartData and cmbItemUsageChart_SelectionChanged return at once.
    ''' chk6Months_Click holds it at 0 while it changes the date format and resets the date picker,
    ''' then sets it to 1 before calling loadPage.
    ''' </summary>
    Private _chartLoadState As Integer
    ''' <summary>
    ''' Reset to 0 whenever a new usage chart is chosen, which clears any account filter.
    ''' </summary>
    Private accountID As Integer ' 060510

#End Region

    Private Sub cmbUnit_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)

        Dim CBa As ComboBox = CType(e.Source, ComboBox)
        ' Element 0 of the Tag array is the index of the row in m_dtRecords that this combo box
        ' edits.
        Dim arr As Array = CType(CBa.Tag, Array)
        Dim SelectedValue As Object = CBa.SelectedValue
        ' The row is written and marked only when the unit really changed, so reselecting the
        ' current unit leaves the cell uncoloured.
        If SelectedValue <> m_dtRecords.Rows(arr(0))("uomID") Then

            CBa.Background = Brushes.LightGreen
            CBa.ToolTip = Strings1.StatusPreview
            m_dtRecords.Rows(arr(0))("uomID") = (CBa.SelectedValue)
        End If

        e.Handled = True
    End Sub
    Private Sub TextBoxEditMode_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)

        Dim oTB As TextBox = CType(e.Source, TextBox)

        oTB.BorderBrush = Brushes.Transparent
        oTB.BorderThickness = New Thickness(0)

        ' The Tag array holds the m_dtRecords row index in element 0 and the column index in
        ' element 1.
        Dim _arr As Array = CType(oTB.Tag, Array)
        Dim n As Integer = _arr(0)  'row
        Dim colNo As Integer = _arr(1)
        ' The cell's stored value decides how the text is parsed, not the column schema; only
        ' Decimal and Int32 values are parsed.
        Dim dt As String = m_dtRecords.Rows(n)(colNo).GetType.ToString
        Dim DecimalValue As Decimal
        Select Case dt
            Case "System.Decimal"
                ' Invalid decimal text turns the box yellow and leaves the row untouched. The
                ' border was already cleared above, so the early exit skips nothing visible.
                If Not mireto.verifyDecimal.valid(oTB.Text, DecimalValue) Then  '100710
                    oTB.Background = Brushes.Yellow
                    oTB.ToolTip = Strings1.ToolTipInvalidValue
                    e.Handled = True
                    Exit Sub
                End If

            Case "System.Int32"
                ' An invalid whole number exits silently, with no highlight and without marking
                ' the event handled.
                If Not isWholeNumber.valid(oTB.Text) Then
                    Exit Sub
                End If
                ' The integer is widened to Decimal so one comparison below serves both column
                ' types; for example, text "12" becomes 12D.
                DecimalValue = Convert.ToInt32(oTB.Text)

        End Select

        ' The value is stored only when it differs, so a box the user left unchanged keeps its
        ' original colour.
        If DecimalValue <> m_dtRecords.Rows(n)(colNo) Then
            ' save new value
            m_dtRecords.Rows(n)(colNo) = DecimalValue

            oTB.Background = Brushes.LightGreen
            oTB.ToolTip = Strings1.StatusPreview
        End If

        oTB.BorderBrush = Brushes.Transparent
        oTB.BorderThickness = New Thickness(0)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Builds a toolbar-styled delete button with an icon and places it at the given grid row and
    ''' column. linkrow goes into Tag and is the m_dtRecords row that btnDelete_Click deletes, which
    ''' can differ from the display row.
    ''' </summary>
    Private Function getDeleteBtn(ByVal row As Integer, ByVal col As Integer, ByVal linkrow As Integer) As Button
        Dim btnDelete As New Button
        btnDelete.Style = CType(FindResource(ToolBar.ButtonStyleKey), Style)
        btnDelete.ToolTip = Strings1.ToolTipDeleteThisRecord

        Dim imgIcon As New Image
        Dim imgSource As String = "pack://application:,,,/pelrirex;component/images/Delete.png"
        Dim converter As ImageSourceConverter = New ImageSourceConverter()
        imgIcon.Source = TryCast(converter.ConvertFromString(imgSource), ImageSource)
        imgIcon.Stretch = Stretch.None
        btnDelete.Content = imgIcon
        btnDelete.Tag = linkrow  '060510

        AddHandler btnDelete.Click, AddressOf btnDelete_Click
        btnDelete.Margin = New Thickness(5, 0, 5, 0)
        btnDelete.Padding = New Thickness(8, 0, 8, 0)
        btnDelete.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        btnDelete.VerticalAlignment = Windows.VerticalAlignment.Stretch
        Grid.SetRow(btnDelete, row)
        Grid.SetColumn(btnDelete, col)
        Return btnDelete
    End Function

    ''' <summary>
    ''' Deletes on the server first and removes the local row only if that succeeds. Removing a row
    ''' shifts the indexes of later rows down by one, so the indexes held in existing Tags become
    ''' stale; this is why the grid is redrawn right after.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim cB As Button = CType(e.Source, Button)
        Dim row As Integer = cB.Tag 'row
        Dim PriceBreakID As Integer = m_dtRecords.Rows(row)("RecordID")
        If Not deleteRecord(PriceBreakID) Then Exit Sub

        m_dtRecords.Rows(row).Delete()
        m_dtRecords.AcceptChanges()
        setContent()
        txtCaptionText.Text = Strings1.RecordsFound(m_dtRecords.Rows.Count) '090510

    End Sub

    ''' <summary>
    ''' Only the record ID matters for a Delete action; the other arguments are placeholders. On a
    ''' call failure the channel is aborted and the exception is rethrown to the outer Catch, which
    ''' logs it and returns False. A zero or negative return code shows the server failure text.
    ''' </summary>
    Private Function deleteRecord(ByVal PriceBreakID As Integer) As Boolean
        Try
            Dim retcode As Integer
            Dim client = globals2.ChannelFactoryOp.CreateChannel
            Try
                retcode = client.SalePriceUpdate(PriceBreakID, "", 0, 0, 0D, 0, 0, UpdateAction.Delete, My.Settings.UserID, m_UserS)
                CType(client, ICommunicationObject).Close()
            Catch
                CType(client, ICommunicationObject).Abort()
                Throw
            End Try
            If retcode > 0 Then
                txtCaptionText.Text = Strings1.RecordDeleted '090510
                Return True
            Else
                txtCaptionText.Text = StringsE.TrnFailedAtServer 'server communication error
                Return False
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToDelete(Title), ex, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks run in order: a price type must be chosen, then an item, then dtIndex must hold at
    ''' least one row. Each failure shows a message and stops.
    ''' </summary>
    Private Sub btnInsertNewRecord_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If cmbCodes.SelectedIndex < 0 Then
            MessageBox.Show("Type must be selected", Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Exit Sub
        End If
        If txtSelectedItem.Text = "" Then
            MessageBox.Show("Item number must be selected", Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Exit Sub
        End If
        If dtIndex.Rows.Count = 0 Then
            MessageBox.Show("No record found", Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Exit Sub
        End If
        Try
            ' Lead time defaults to 2 and uses DefaultLeadTime only when dtIndex holds exactly one
            ' row. Anything below 1 is raised to 1, so a default of 0 becomes 1.
            Dim leadtime As Integer = 2
            If dtIndex.Rows.Count = 1 Then leadtime = CInt(dtIndex.Rows(0)("DefaultLeadTime"))
            If leadtime < 1 Then leadtime = 1
            Me.Cursor = Cursors.Wait
            Dim retcode As Long
            '240112
            Dim uomID As Integer = CInt(dtIndex.Rows(0)("uomID"))
            ' With several index rows, the unit comes from the first one.
            Dim Unit As String = CStr(dtIndex.Rows(0)("Unit"))
            Dim client = globals2.ChannelFactoryOp.CreateChannel
            Try
                ' RecordID 0 with the Add action asks the server to create the record; the
                ' positive return code becomes the new row's RecordID.
                retcode = client.SalePriceUpdate(0, txtSelectedItem.Text, CInt(cmbCodes.SelectedValue), uomID, 0D, leadtime, 1, UpdateAction.Add, My.Settings.UserID, m_UserS)
                CType(client, ICommunicationObject).Close()
            Catch
                CType(client, ICommunicationObject).Abort()
                Throw
            End Try
            Me.Cursor = Cursors.Arrow
            If retcode > 0 Then
                ' add a row to the datagrid
                txtCaptionText.Text = Strings1.RecordSaved(cmbCodes.Text)
                ' add a record to the table
                Dim dr As DataRow = m_dtRecords.NewRow
                '0                 1          2           3              4             5              6                 7             8
                'RecordID, PriceType, UnitPrice, LeadTime, MinQuantity, LastUpdated, Unit, UnitMultiple, uomID
                dr("RecordID") = retcode
                ' The price type is wrapped in asterisks, so "Retail" shows as "*Retail*".
                dr("PriceType") = "*" & cmbCodes.Text & "*"
                dr("UnitPrice") = 0
                dr("LeadTime") = leadtime
                dr("MinQuantity") = 1
                dr("LastUpdated") = Now
                dr("Unit") = Unit
                dr("UnitMultiple") = 1
                dr("uomID") = uomID
                ' The new row goes in at index 0 so it appears first. AcceptChanges marks it
                ' unchanged, like rows loaded from the server.
                m_dtRecords.Rows.InsertAt(dr, 0)
                m_dtRecords.AcceptChanges()
                setContent()  'redisplay the grid
            Else
                txtCaptionText.Text = StringsE.TrnFailedAtServer 'server communication error
            End If

        Catch ex As Exception
            ' The cursor is reset here as well, because an exception skips the reset after the
            ' call.
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToAddRecord(Title), ex, False)
        End Try
    End Sub

#Region " chart"
    ''' <summary>
    ''' Clearing the date and setting it back raises SelectedDateChanged even though the date is the
    ''' same, so date bindings pick up the new format. loadPage is then called with True once
    ''' loading is re-enabled.
    ''' </summary>
    Private Sub chk6Months_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        _chartLoadState = 0
        setDateFormatChart()
        Dim mDate As Date = DatePickerTransactionChart.SelectedDate
        DatePickerTransactionChart.SelectedDate = Nothing
        DatePickerTransactionChart.SelectedDate = mDate
        _chartLoadState = 1
        Dim t As TabItem = CType(tab1.SelectedItem, TabItem)
        loadPage(t.Name.ToString, True)
        e.Handled = True
    End Sub

    Private Sub setDateFormatChart()
        ' The strFormat2 provider's first method parameter is the date format string; Refresh
        ' makes its bindings re-evaluate with the new format.
        Dim b6 As ObjectDataProvider = CType(Me.Resources("strFormat2"), ObjectDataProvider)
        If Not chk6Months.IsChecked Then
            chk6Months.Content = "Week Ending"
            chk6Months.ToolTip = "week ending"
            b6.MethodParameters(0) = getDisplayDateformat()
        Else
            chk6Months.Content = "6 Months"
            chk6Months.ToolTip = "6 months ending"
            b6.MethodParameters(0) = "MMMM  yyyy"
        End If
        b6.Refresh()
    End Sub

    Private Sub DatePickerTransactionChart_SelectedDateChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim t As TabItem = CType(tab1.SelectedItem, TabItem)
        loadPage(t.Name.ToString, False)
    End Sub

    ''' <summary>
    ''' Steps back one day in week mode or one month in six-month mode. Setting the date raises
    ''' SelectedDateChanged, which reloads the page.
    ''' </summary>
    Private Sub btnPreviousDayChart_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not chk6Months.IsChecked Then
            DatePickerTransactionChart.SelectedDate = DatePickerTransactionChart.SelectedDate.Value.AddDays(-1) ' 030808
        Else
            DatePickerTransactionChart.SelectedDate = DatePickerTransactionChart.SelectedDate.Value.AddMonths(-1)
        End If
    End Sub

    Private Sub btnNextDayChart_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not chk6Months.IsChecked Then
            DatePickerTransactionChart.SelectedDate = DatePickerTransactionChart.SelectedDate.Value.AddDays(1)
        Else
            DatePickerTransactionChart.SelectedDate = DatePickerTransactionChart.SelectedDate.Value.AddMonths(1)
        End If
    End Sub

    Private Sub cmbItemUsageChart_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Two statements on one line: when loading is disabled the event is marked handled and the
        ' handler returns.
        If _chartLoadState = 0 Then e.Handled = True : Exit Sub
        Me.accountID = 0
        Me.AccountName = ""
        Me.currencySymbol = My.Settings.CurrencySymbol
        Me.fromDate = Now
        Me.tillDate = Now
        ' The chart title is the text of the first newly selected item. The chart is then loaded
        ' with no account filter and the default currency.
        Dim chartTitle As String = e.AddedItems.Item(0).ToString
        loadChartData(0, "", Me.currencySymbol, chartTitle)
        e.Handled = True
    End Sub

    Private Sub loadChartData(ByVal selectedAccountID As Integer, ByVal AccountName As String, _
                                ByVal currencySymbol As String, ByVal chartTitle As String)
        Try
            If _chartLoadState = 0 Then Exit Sub
            Dim glD As New glData
            ' DateInterval fills glD and the from and till dates. If it returns False, nothing is
            ' cleared or redrawn.
            If Not settings.DateInterval(DatePickerTransactionChart, glD, Convert.ToBoolean(chk6Months.IsChecked), Me.fromDate, Me.tillDate, False) Then Exit Sub
            Me.Cursor = Cursors.Wait
            chart1.Series.Clear()
            Dim unitText As String = ""
            ' The unit is added to the title only when exactly one index row exists.
            If dtIndex.Rows.Count = 1 Then

                unitText = "     Unit: " & dtIndex.Rows(0)("Unit").ToString
            End If
            txtChart1Title.Text = chartTitle & "    Item: " & txtSelectedItem.Text & "  " & txtSelectedItemDesc.Text & unitText
            btnSelectAccountFilter.IsEnabled = True

            ' The comparisons ignore case under Option Compare Text. A value matching none of them
            ' leaves the series cleared but still sets the titles below.
            If m_ChartTypeRpt = "sales" Then
                getSalesItemTrendData(glD)
            ElseIf m_ChartTypeRpt = "purchasing" Then
                getPurchasingItemTrendData(glD)
            ElseIf m_ChartTypeRpt = "production" Then
                getProductionItemTrendData(glD)
            ElseIf m_ChartTypeRpt = "stockorders" Then
                getStockOrdersItemTrendData(glD) '210912
            End If
            Me.Cursor = Cursors.Arrow

            If Not chk6Months.IsChecked Then
                txtChartSubTitle.Text = "Week Ending: " & DatePickerTransactionChart.SelectedDate.Value.ToLongDateString
            Else
                ' The label starts five months before fromDate's month, so a fromDate in June
                ' gives a range labelled from January.
                txtChartSubTitle.Text = Me.fromDate.AddMonths(-5).ToString("MMMM yyyy") & " to " & Me.tillDate.ToString("MMMM yyyy")
            End If

            If selectedAccountID > 0 Then
                txtChartSubTitle.Text = txtChartSubTitle.Text & ";   Account: " & AccountName & " (" & selectedAccountID.ToString & ")"
            End If

            ' txtInterval keeps the subtitle without the Printed suffix that is added next.
            txtInterval.Text = txtChartSubTitle.Text
            txtChartSubTitle.Text &= "     Printed: " & Now.ToString(getDisplayDateformat) & "   " & My.Settings.AccountName '10052010
            m_dtRecords.AcceptChanges()  'reset flag that is set when points are clicked
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Chart Data"), ex, False)
        End Try
    End Sub

#End Region
End Class
