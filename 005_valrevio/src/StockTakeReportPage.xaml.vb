Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports gartara
Imports gartara.DocumentEnums
Imports pelrirex

''' <summary>
''' A stock take's variances (rptStockTake: its header, then each counted location's system,
''' counted and adjusted quantities), or the count sheet of one warehouse or all (StockCountRpt,
''' report 99) to count against. A double click on a row opens its item.
''' </summary>
Partial Public Class StockTakeReportPage

    ''' <summary>
    ''' The stock take that the variance view reports; the count sheet view does not use it.
    ''' </summary>
    Private m_StockTakeID As Integer
    Private dtRecords As New DataTable

    Public Sub New(ByVal stockTakeID As Integer)
        InitializeComponent()
        m_StockTakeID = stockTakeID
    End Sub

    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The list is built only once, because Loaded runs again when the page is returned to and
        ' rebuilding would reset the chosen warehouse.
        If cmbWarehouse.ItemsSource Is Nothing Then
            Try
                ' A copy is changed, so the added row does not go into the table that
                ' WarehouseIndex returned.
                Dim dt As DataTable = WarehouseIndex(PlantTypes.Warehouse).Copy
                Dim row As DataRow = dt.NewRow
                row("Name") = "*All Warehouses*"
                ' PlantID 0 is the all-warehouses choice, and 0 is what StockCountRpt receives for
                ' it.
                row("PlantID") = 0
                dt.Rows.InsertAt(row, 0)
                cmbWarehouse.SelectedValuePath = "PlantID"
                cmbWarehouse.DisplayMemberPath = "Name"
                cmbWarehouse.ItemsSource = dt.DefaultView
                ' This raises cmbWarehouse_SelectionChanged, which loads only while the count
                ' sheet view is chosen.
                cmbWarehouse.SelectedIndex = 0
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Warehouse List"), ex, False)
            End Try
        End If
        ' On the first load, choosing view 0 raises cmbView_SelectionChanged, which does the load.
        ' On later loads the selection is kept and the page loads directly, so each path loads
        ' once.
        If cmbView.SelectedIndex < 0 Then cmbView.SelectedIndex = 0 Else loadPage()
    End Sub

    Private Sub loadPage()
        Try
            Cursor = Input.Cursors.Wait
            ' View 1 is the count sheet; any other index gives the variance report.
            If cmbView.SelectedIndex = 1 Then
                Dim pc As ICompany = ChannelFactoryC.CreateChannel
                ' If the warehouse list failed to load, SelectedValue is Nothing and 0 is sent.
                dtRecords = pc.StockCountRpt(99, CInt(If(cmbWarehouse.SelectedValue, 0)), My.Settings.UserID, m_UserS)
                CType(pc, ICommunicationObject).Close()
            Else
                Dim op As IOperations = ChannelFactoryOp.CreateChannel
                Dim ds As DataSet = op.rptStockTake(m_StockTakeID, My.Settings.UserID, m_UserS)
                CType(op, ICommunicationObject).Close()
                ' The header fields are set only when a header row came back; otherwise they keep
                ' what they showed before.
                If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    Dim hdr As DataRow = ds.Tables(0).Rows(0)
                    txtStockTake.Text = hdr("RecordName").ToString & " (" & m_StockTakeID.ToString & ")  " & hdr("DateRaised").ToString
                    txtStatus.Text = hdr("Status").ToString
                    ' A null variance shows as 0.00 after the currency symbol.
                    txtVariance.Text = "Variance: " & My.Settings.CurrencySymbol & Convert.ToDecimal(If(IsDBNull(hdr("VarianceValue")), 0, hdr("VarianceValue"))).ToString("N2")
                End If
                ' The lines come from the second table; without one the grid is emptied.
                dtRecords = If(ds.Tables.Count > 1, ds.Tables(1), New DataTable)
            End If
            dgRecords.ItemsSource = dtRecords.DefaultView
            txtCaptionText.Text = Strings1.RecordsFound(dtRecords.Rows.Count)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Stock Take"), ex, False)
        Finally
            ' Finally restores the cursor whether the load worked or threw.
            Cursor = Input.Cursors.Arrow
        End Try
    End Sub

    Private Sub cmbView_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' The warehouse choice applies to the count sheet only.
        cmbWarehouse.IsEnabled = (cmbView.SelectedIndex = 1)
        loadPage()
        ' Marking it handled stops this routed SelectionChanged from bubbling to handlers on
        ' parent elements.
        e.Handled = True
    End Sub

    Private Sub cmbWarehouse_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        If cmbView.SelectedIndex = 1 Then loadPage()
        e.Handled = True
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        loadPage()
    End Sub

    Private Sub dgRecords_MouseDoubleClick(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs)
        Dim drv As DataRowView = TryCast(dgRecords.SelectedItem, DataRowView)
        ' Nothing opens when no row is selected or when the rows have no ItemNumber column.
        If drv Is Nothing OrElse Not drv.Row.Table.Columns.Contains("ItemNumber") Then Exit Sub
        ' The instance is kept in the journal, so going back restores the chosen view and
        ' warehouse, and Loaded then reloads it.
        KeepAlive = True
        NavigationService.Navigate(New ItemDetailsPage(drv("ItemNumber").ToString))
    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim pg As New PrintGrids
        ' The printer gets a copy, so the grid's own table is left as it is.
        pg.SourceTable = dtRecords.Copy
        ' The subtitle joins the chosen view's name with the warehouse text; the items of cmbView
        ' are taken as ComboBoxItems.
        pg.PrintDatatable(Title, txtStockTake.Text, CType(cmbView.SelectedItem, ComboBoxItem).Content.ToString & "  " & cmbWarehouse.Text, txtCaptionText.Text, True, True)
    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim excel As New ExcelPrintData
        excel.CopyToExcel(dtRecords, Title)
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If NavigationService.CanGoBack Then NavigationService.GoBack()
    End Sub

End Class
