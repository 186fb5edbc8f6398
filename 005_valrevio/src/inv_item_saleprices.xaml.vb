' Loads order line detail rows from a service call and shows job numbers as clickable text blocks
' that open a detail page, then saves the page's control choices when it unloads. The line-filter
' combo's selected index does two jobs: it picks the filter keyword sent to the service, and it
' picks which detail page a clicked link opens. Both depend on the shared m_dtRecords table, whose
' row index each link keeps in its Tag. On unload, the search-index list is written to a text file
' and the control states go to a per-user registry key named from the page name and chart type,
' after which the Navigating handler is detached.
Option Compare Text
Imports pelrirex.StringsE
Imports paramo_library.cs_layout
Imports Microsoft.SqlServer
Imports System.IO
Imports gartara.serviceDataContracts
Imports gartara
Imports gartara.dtoProductionSettings
Imports System.Windows.Documents
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Drawing.Printing
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Shapes
Imports System.Windows.Controls.DataVisualization

Partial Public Class ItemSalePricesPage
    Inherits Page

#Region "Ini Page"

    ''' <summary>
    ''' Tag holds linkrow, a row index into m_dtRecords that the MouseUp handler reads back, while
    ''' row and col only place the block in the grid.
    ''' </summary>
    Private Function getTextblockJobNoHyperLink(row As Integer, col As Integer, Text As String, linkrow As Integer) As TextBlock
        Dim m_newValue As New TextBlock
        m_newValue.ToolTip = "View line details"
        m_newValue.Tag = linkrow
        m_newValue.Foreground = Brushes.Blue

        ' The enter and leave handlers toggle an underline so the plain text block behaves like a
        ' hyperlink.
        AddHandler m_newValue.MouseUp, AddressOf HyperLinkforJobNo_MouseUp
        AddHandler m_newValue.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler m_newValue.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave

        m_newValue.Text = Text
        m_newValue.Margin = New Thickness(5, 0, 10, 0)
        m_newValue.HorizontalAlignment = HorizontalAlignment.Left
        m_newValue.VerticalAlignment = VerticalAlignment.Center
        Grid.SetRow(m_newValue, row)
        Grid.SetColumn(m_newValue, col)
        Return m_newValue
    End Function

    Private Sub HyperLinkforJobNo_MouseUp(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs)
        Dim m_newValue As TextBlock = Nothing
        Dim m_rowID As Integer
        m_newValue = e.Source
        m_rowID = m_newValue.Tag
        ' KeepAlive keeps this page instance in the navigation journal, so going back returns to
        ' the already loaded grid.
        KeepAlive = True
        ' Indices 0 and 1 (order entry, sale line prices) open the sales order line using
        ' WorkOrderID, and indices 2 and 3 open the production item order using JobNoID; an index
        ' of -1 also takes the first branch.
        If cmbLineFilter.SelectedIndex <= 1 Then

            Dim redirect As SalesOrderLinePage
            Dim m_nav As Navigation.NavigationService = Navigation.NavigationService.GetNavigationService(Me)
            redirect = New SalesOrderLinePage(m_dtRecords.Rows(m_rowID)("WorkOrderID"), True)
            m_nav.Navigate(redirect)
        ElseIf cmbLineFilter.SelectedIndex > 1 Then
            Dim redirectJob As New ProdItemOrderPage(0, m_dtRecords.Rows(m_rowID)("JobNoID"))
            Me.NavigationService.Navigate(redirectJob)
        End If
        ' The link turns dark red after use to mark it as visited.
        m_newValue.Foreground = Brushes.DarkRed
    End Sub

    Private Sub TextBlockforHyperLink_MouseEnter(ByVal sender As Object, ByVal e As Input.MouseEventArgs)
        Dim t As TextBlock
        t = e.Source
        t.TextDecorations = Windows.TextDecorations.Underline
    End Sub
    Private Sub TextBlockforHyperLink_MouseLeave(ByVal sender As Object, ByVal e As Input.MouseEventArgs)
        Dim t As TextBlock

        t = e.Source
        t.TextDecorations = Nothing
    End Sub
    Private Function getItemOrderLineDetailsDB(fromDate As Date, tillDate As Date, itemno As String) As String
        Try
            Dim m_oREcords As glData
            Dim lineFilter As String = ""
            ' Indices 0 to 3 map to a filter keyword, and any other index, including -1 for no
            ' selection, sends an empty string.
            If cmbLineFilter.SelectedIndex = 0 Then
                lineFilter = "orderentry"
            ElseIf cmbLineFilter.SelectedIndex = 1 Then
                lineFilter = "salelineprices"
            ElseIf cmbLineFilter.SelectedIndex = 2 Then
                lineFilter = "purchaselineprices"
            ElseIf cmbLineFilter.SelectedIndex = 3 Then
                lineFilter = "soldfromstock"
            End If

            m_oREcords = New glData
            m_oREcords.fromDate = fromDate
            m_oREcords.tillDate = tillDate

            ' The channel is closed on success and aborted on failure, then the error is rethrown
            ' so the outer Catch logs it.
            Dim client As IOperations = ChannelFactoryOp.CreateChannel
            Try
                m_dtRecords = client.rptOrderLineDetails(m_oREcords, lineFilter, itemno, My.Settings.UserID, m_UserS)
                CType(client, ServiceModel.IClientChannel).Close()
            Catch
                CType(client, ServiceModel.IClientChannel).Abort()
                Throw
            End Try

            ' Marking the ID columns Hidden flags them as not for display, while their values stay
            ' in each row for the link handler to read.
            If m_dtRecords.Columns.Contains("WorkOrderID") Then
                m_dtRecords.Columns("WorkOrderID").ColumnMapping = MappingType.Hidden
            End If
            If m_dtRecords.Columns.Contains("JobNoID") Then
                m_dtRecords.Columns("JobNoID").ColumnMapping = MappingType.Hidden
            End If

            txtInterval.Text = DateCaption(fromDate, tillDate)
            DatePickerTransaction.Focus()
        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Me.Title, "Order Line List"), ex, False)
        End Try
        ' The result is the m_dtRecords field, not the return value, which is always empty. A
        ' failed load is logged rather than thrown, so m_dtRecords keeps whatever table it held
        ' before.
        Return ""
    End Function

    Private Sub cmbLineFilter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Does nothing while _chartLoadState is 0, so selection changes made before that state is
        ' set do not trigger a reload.
        If _chartLoadState = 0 Then Exit Sub
        ' Both dates are reset to the current time before the currently selected tab is reloaded.
        fromDate = Now
        tillDate = Now
        Dim t As TabItem
        t = tab1.SelectedItem
        loadPage(t.Name, True)


        e.Handled = True
    End Sub
#End Region

    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        saveIndex()
        Try
            Dim m_key As Microsoft.Win32.RegistryKey
            ' The key name combines the page name and chart type, so each report type keeps its
            ' own saved selections; it is opened writable.
            m_key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & "_" & m_ChartTypeRpt.ToString, True)
            If Not m_key Is Nothing Then
                m_key.SetValue("code", cmbCodes.SelectedIndex.ToString)
                m_key.SetValue("month", chkMonthInterval.IsChecked.ToString)
                m_key.SetValue("6month", chk6Months.IsChecked.ToString)
                m_key.SetValue("chart", cmbItemUsageChart.SelectedIndex.ToString)
                m_key.SetValue("lines", cmbLineFilter.SelectedIndex.ToString)
                m_key.Close()
            Else
                ' When the key does not exist yet, it is created under HKCU\Software; CreateSubKey
                ' also opens "Beltevex" if that key already exists.
                Dim myKey As Microsoft.Win32.RegistryKey
                Dim rkCompany As Microsoft.Win32.RegistryKey
                Dim rkApp As Microsoft.Win32.RegistryKey
                myKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                rkCompany = myKey.CreateSubKey("Beltevex")
                rkApp = rkCompany.CreateSubKey(Me.Name & "_" & m_ChartTypeRpt.ToString)
                rkApp.SetValue("code", cmbCodes.SelectedIndex.ToString)
                rkApp.SetValue("month", chkMonthInterval.IsChecked.ToString)
                rkApp.SetValue("6month", chk6Months.IsChecked.ToString)
                rkApp.SetValue("chart", cmbItemUsageChart.SelectedIndex.ToString)
                rkApp.SetValue("lines", cmbLineFilter.SelectedIndex.ToString)
                rkApp.Close()
                rkCompany.Close()
                myKey.Close()
            End If
        Catch ex As Exception

        End Try
        ' Any registry failure is swallowed above, so the handler is still detached when saving
        ' fails.
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub


    ''' <summary>
    ''' The file is overwritten each time, and at most 12 items are examined. Blank entries still
    ''' count toward the limit, so 12 items with two blanks write only 10 lines. With Option Compare
    ''' Text, the blank test compares case-insensitively.
    ''' </summary>
    Private Sub saveIndex()
        Dim m_count As Integer = 0
        Try
            If cmbSearchIndex.Items.Count > 0 Then
                Dim fileIndex As String
                Dim myFile As New System.IO.StreamWriter(LocalUserProgramData() & "\" & Me.Name & "_" & m_ChartTypeRpt.ToString & "_index99.txt", False)
                For Each fileIndex In cmbSearchIndex.Items
                    If fileIndex <> "" Then myFile.WriteLine(fileIndex)
                    m_count += 1
                    If m_count = 12 Then Exit For 'save 12 entries
                Next
                myFile.Close()
            End If
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

End Class
