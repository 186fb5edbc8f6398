Option Compare Text
Imports pelrirex

''' <summary>
''' What the sales module's list pages (SalesOrdersPage, SalesVouchersPage, TemplateIndexPage,
''' BackOrderCostsPage, DeliveriesReportPage) share: the table that loadRecords fetches, shown in a
''' grid without its hidden columns, its record count, and the toolbar's Refresh, Copy, Excel, OK
''' and Help.
''' </summary>
Public Class SalesListPage
    Inherits Page

    Protected m_dtRecords As New DataTable

    Protected Overridable Sub loadRecords()
    End Sub

    Protected Sub showRecords(dt As DataTable, grid As DataGrid, status As TextBlock, ParamArray hidden() As String)
        For Each column As String In hidden
            If dt.Columns.Contains(column) Then dt.Columns(column).ColumnMapping = MappingType.Hidden
        Next
        m_dtRecords = dt
        grid.ItemsSource = dt.DefaultView
        status.Text = Strings1.RecordsFound(dt.Rows.Count)
    End Sub

    Protected Sub dg_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs)
        If m_dtRecords.Columns.Contains(e.PropertyName) Then e.Cancel = m_dtRecords.Columns(e.PropertyName).ColumnMapping = MappingType.Hidden
    End Sub

    Protected Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        ' A page kept alive while a record it opened was shown keeps its rows.
        If Not KeepAlive Then loadRecords()
        KeepAlive = False
    End Sub

    Protected Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        loadRecords()
    End Sub

    Protected Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Clipboard.SetDataObject(Strings2.TableToString(m_dtRecords, True), True)
    End Sub

    Protected Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim excel As New ExcelPrintData
        excel.CopyToExcel(m_dtRecords.Copy, "")
    End Sub

    Protected Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If NavigationService.CanGoBack Then NavigationService.GoBack()
    End Sub

    Protected Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        Dim help As New ManualWindow(UserManual.SalesIndex, WindowTitle)
        help.WindowStartupLocation = WindowStartupLocation.CenterScreen
        help.Show()
    End Sub
End Class
