' Shows a stock valuation report page. It fetches a valuation table from the service for the
' chosen costing method, grouping and date, then draws it by hand into the grid dg1 as a title
' block followed by one row per record. Every radio click, date change or refresh goes through
' loadpage, which maps the radios to service codes, reloads dtRecords through
' loadStockValuationSummaryByItemtypeClass and then rebuilds the grid in populateGrid. dtRecords
' is the shared state read by the grid, Excel export, printing and clipboard copy. The costing
' method is restored from the current user's registry on load and written back on unload, and
' Option Compare Text makes string equality here ignore case.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports System.Windows.Shapes
Imports gartara
Imports gartara.serviceDataContracts

Public Class StockValuationPage

    Private valMethod As String
    ''' <summary>
    ''' lf is 0 while Page_Loaded sets up the page and 1 afterwards; the date-changed handler does
    ''' nothing while it is 0.
    ''' </summary>
    Private lp, pc, lf As Integer
    ''' <summary>
    ''' Last table returned by the service: emptied when a fetch fails, replaced when it succeeds,
    ''' and read by the grid, print, Excel and clipboard actions.
    ''' </summary>
    Private dtRecords As DataTable = New DataTable
    ''' <summary>
    ''' fromDate and tillDate are passed to settings.DateInterval on each fetch; every radio click
    ''' resets tillDate to Now, and its value labels the report title.
    ''' </summary>
    Private fromDate As DateTime = Now
    Private tillDate As DateTime = Now
    ''' <summary>
    ''' Report title built in populateGrid and reused as the printed subtitle; it is empty until the
    ''' grid has been drawn once.
    ''' </summary>
    Private m_SubTitle As String = ""
#Region "SetUp"
    ''' <summary>
    ''' Sets the date picker, restores the saved costing method, then loads the report once. lf is
    ''' set to 1 only after that first load. If an exception is logged before then, lf stays 0 and
    ''' later date changes do not reload.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        statBarSettings()
        Try
            lf = 0

            ' Setting the date raises SelectedDateChanged, but lf is still 0, so that handler
            ' returns without a second fetch.
            DatePickerTransaction.SelectedDate = Now()
            'defaults
            Dim objRegistryKey As Microsoft.Win32.RegistryKey
            ' Opens the key named after this page under the current user's software hive; if the
            ' key is missing, val stays AVG.
            objRegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            Dim val As String = "AVG"
            If Not objRegistryKey Is Nothing Then
                val = objRegistryKey.GetValue("valmethod", "AVG")
                objRegistryKey.Close()
            End If

            ' A stored value other than these three codes checks none of the radios here and
            ' leaves whatever the markup set.
            If val = "FIFO" Then
                RadioFifo.IsChecked = True
            ElseIf val = "LIFO" Then
                RadioLifo.IsChecked = True
            ElseIf val = "AVG" Then
                RadioAverageCosts.IsChecked = True
            End If

            loadpage()
            lf = 1
            DatePickerTransaction.Focus()
        Catch ex As Exception
            Dim strErrMsg As String = Me.Title & " ,  Error - unable to load form.  "
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        End Try
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        loadpage()

    End Sub

    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If (lf = 0) Then Exit Sub
        loadpage()
    End Sub

    Private Sub statBarSettings()
        Try

        Catch ex As Exception
            Dim strErrMsg As String = Me.Title + "  Error - unable to apply settngs  "
            ErrorLog.WriteMsg(strErrMsg, ex, False)
        End Try
    End Sub

#End Region
#Region "Menu"
    Private Sub mnuExit_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Shuts down the whole application, not just this page.
        Application.Current.Shutdown()
    End Sub

    Private Sub mnuAdminHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim fm As New frmAbout
        fm.Show()
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    ''' <summary>
    ''' Opens the inventory section of the user manual in a separate centred window; the menu item
    ''' and the help button both use it.
    ''' </summary>
    Private Sub getHelpFile()
        Dim fm As New ManualWindow(UserManual.InventoryIndex, WindowTitle)
        fm.WindowStartupLocation = WindowStartupLocation.CenterScreen
        fm.Show()
    End Sub
#End Region

#Region "Main"

    ''' <summary>
    ''' Returns to the previous page when navigation history exists; otherwise it navigates to a new
    ''' DashboardPage.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' finish
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim menus As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
            Dim m As New DashboardPage
            menus.Navigate(m)
        End If
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim exceldata As New ExcelPrintData
        ' Sends the last fetched table to Excel; after a failed fetch that table is empty.
        exceldata.CopyToExcel(dtRecords, "")
    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim printGrid As New PrintGrids
        ' The printer gets a copy of the table, so later reloads do not change what is printed;
        ' the subtitle comes from the last populateGrid run.
        printGrid.SourceTable = dtRecords.Copy
        printGrid.PrintDatatable("Stock Valuation", m_SubTitle, lblCaptionText.Text, "", False, False)
    End Sub


    ''' <summary>
    ''' Returns the label of the checked grouping radio for captions, or an empty string if none is
    ''' checked.
    ''' </summary>
    Private Function getFilter() As String
        getFilter = ""
        If (RadioTotalValue.IsChecked) Then
            getFilter = "All Items"
        ElseIf (RadioItemCategory.IsChecked) Then
            getFilter = "Item Category"
        ElseIf (RadioItemMaterial.IsChecked) Then
            getFilter = "Item Material"
        ElseIf (RadioBillOfMaterial.IsChecked) Then
            getFilter = "Bill of Material"
        End If
    End Function
    ''' <summary>
    ''' Returns the label of the checked costing radio for the caption and grid subtitle, or an
    ''' empty string if none is checked.
    ''' </summary>
    Private Function getMethod() As String
        getMethod = ""
        If (RadioAverageCosts.IsChecked) Then
            getMethod = "Average Inventory"
        ElseIf (RadioFifo.IsChecked) Then
            getMethod = "First In First Out"
        ElseIf (RadioLifo.IsChecked) Then
            getMethod = "Last In First Out"
        End If
    End Function
    ''' <summary>
    ''' Translates the radios into the service's codes: lifo, fifo or avg for the method, and None,
    ''' Type, Material or BM for the grouping. For example, FIFO with Item Material calls the fetch
    ''' with (fifo, Material). The grid is redrawn even when no grouping radio is checked, and then
    ''' it shows the previous dtRecords.
    ''' </summary>
    Private Sub loadpage()
        Dim method As String = ""
        If (RadioLifo.IsChecked) Then
            method = "lifo"
        ElseIf (RadioFifo.IsChecked) Then
            method = "fifo"
        ElseIf (RadioAverageCosts.IsChecked) Then
            method = "avg"
        End If

        Dim TypeClassBM As String
        If (RadioTotalValue.IsChecked) Then
            TypeClassBM = "None"
            loadStockValuationSummaryByItemtypeClass(method, TypeClassBM)
        ElseIf (RadioItemCategory.IsChecked) Then
            TypeClassBM = "Type"
            loadStockValuationSummaryByItemtypeClass(method, TypeClassBM)
        ElseIf (RadioItemMaterial.IsChecked) Then
            TypeClassBM = "Material"
            loadStockValuationSummaryByItemtypeClass(method, TypeClassBM)
        ElseIf (RadioBillOfMaterial.IsChecked) Then
            TypeClassBM = "BM"
            loadStockValuationSummaryByItemtypeClass(method, TypeClassBM)
        End If
        populateGrid()

    End Sub
    ''' <summary>
    ''' Each radio handler moves tillDate to the current time before reloading.
    ''' </summary>
    Private Sub RadioLifo_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        tillDate = Now
        loadpage()
    End Sub
    Private Sub RadioFifo_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        tillDate = Now
        loadpage()
    End Sub
    Private Sub RadioAverageCosts_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        tillDate = Now
        loadpage()
    End Sub
    Private Sub RadioTotalValue_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        tillDate = Now
        loadpage()
    End Sub
    Private Sub RadioItemCategory_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        tillDate = Now
        loadpage()
    End Sub
    Private Sub RadioItemMaterial_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        tillDate = Now
        loadpage()
    End Sub
    Private Sub RadioBillOfMaterial_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        tillDate = Now
        loadpage()
    End Sub

    ''' <summary>
    ''' Fetches the report for one method and grouping over a new service channel for each call.
    ''' settings.DateInterval takes the picker and yields the dates object. That object is sent to
    ''' the service with My.Settings.UserID and globals1.m_UserS.
    ''' </summary>
    Private Sub loadStockValuationSummaryByItemtypeClass(method As String, TypeClassBM As String)
        Dim serverOp As IOperations = Nothing
        Try
            Dim dates As glData = Nothing
            ' If DateInterval returns False, nothing is fetched and dtRecords is emptied, so
            ' populateGrid draws no rows.
            If settings.DateInterval(DatePickerTransaction, dates, False, fromDate, tillDate, False) = False Then
                dtRecords.Clear()
                Exit Sub
            End If

            ' The wait cursor covers the blocking service call; both the success path and the
            ' handler restore the arrow.
            Me.Cursor = Cursors.Wait
            serverOp = globals2.ChannelFactoryOp.CreateChannel()
            dtRecords = serverOp.rptInvValuation(TypeClassBM, method, dates,
                                                 My.Settings.UserID, globals1.m_UserS)

            ' The channel is closed after a successful call. On an exception the handler aborts
            ' the channel, empties dtRecords, restores the cursor and logs the error.
            CType(serverOp, System.ServiceModel.Channels.IChannel).Close()
            ' The caption is set only on success, so after a failure it still describes the
            ' previous load.
            lblCaptionText.Text = "Method: " + getMethod() + "   filter: " + getFilter()


            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            If serverOp IsNot Nothing Then CType(serverOp, System.ServiceModel.Channels.IChannel).Abort()
            dtRecords.Clear()
            Me.Cursor = Cursors.Arrow
            Dim StrErrMsg As String = "InventoryStockReports ,  Error - unable to load Stock Valuation - method   " & method & "sort by " & TypeClassBM
            ErrorLog.WriteMsg(StrErrMsg, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds dg1 from scratch. Rows 0 to 3 hold the title, the method subtitle, the column
    ''' headers and a separator line, and record i goes in row 4 + i. With 3 records the loop
    ''' creates rows 0 to 6, and the records fill rows 4, 5 and 6. One equal-width star column is
    ''' made for each table column, hidden ones included.
    ''' </summary>
    Private Sub populateGrid()
        dg1.Children.Clear()
        dg1.ColumnDefinitions.Clear()
        dg1.RowDefinitions.Clear()
        Dim c As Integer
        For c = 0 To dtRecords.Rows.Count - 1 + 4
            Dim rw1 As New RowDefinition
            rw1.Height = New GridLength(1, GridUnitType.Auto)
            dg1.RowDefinitions.Add(rw1)
        Next
        For c = 0 To dtRecords.Columns.Count - 1

            Dim cl1 As New ColumnDefinition
            cl1.Width = New GridLength(1, GridUnitType.Star)
            dg1.ColumnDefinitions.Add(cl1)
        Next
        ' At least 1, so the title elements still get a valid span when the table has no columns,
        ' as with the empty table the page starts with.
        Dim colspan As Integer = Math.Max(1, dtRecords.Columns.Count)
        m_SubTitle = "Stock Valuation as of " & tillDate.ToString(settings.getDisplayDateformat())
        Dim title As New TextBlock
        title.Text = m_SubTitle
        title.FontWeight = FontWeights.Bold
        title.FontSize = 14
        title.Foreground = Brushes.DarkBlue
        title.HorizontalAlignment = HorizontalAlignment.Center
        title.VerticalAlignment = VerticalAlignment.Center
        title.Margin = getMargin(0, 15, 0, 5)
        Grid.SetColumnSpan(title, colspan)
        Grid.SetRow(title, 0)
        Grid.SetColumn(title, 0)
        dg1.Children.Add(title)

        Dim subTitle As New TextBlock
        subTitle.Text = "Valuation Method: " + getMethod()
        subTitle.FontWeight = FontWeights.Normal
        subTitle.FontSize = 12
        subTitle.Foreground = Brushes.DarkBlue
        subTitle.HorizontalAlignment = HorizontalAlignment.Center
        subTitle.VerticalAlignment = VerticalAlignment.Center
        subTitle.Margin = getMargin(0, 5, 0, 5)
        Grid.SetColumnSpan(subTitle, colspan)
        Grid.SetRow(subTitle, 1)
        Grid.SetColumn(subTitle, 0)
        dg1.Children.Add(subTitle)

        ' Only the first two grid columns get headers: Filter aligned left, and Stock Valuation
        ' aligned right like the currency cells.
        dg1.Children.Add(getColHeaderTextblock(2, 0, "Filter", True))
        dg1.Children.Add(getColHeaderTextblock(2, 1, "Stock Valuation", False))

        ' The rectangle in row 3 draws the grey line between the headers and the data across all
        ' columns.
        Dim border As New Rectangle
        border.HorizontalAlignment = HorizontalAlignment.Stretch
        border.Stroke = Brushes.Gray
        border.StrokeThickness = 2
        Grid.SetRow(border, 3)
        Grid.SetColumn(border, 0)
        Grid.SetColumnSpan(border, colspan)
        dg1.Children.Add(border)

        For c = 0 To dtRecords.Rows.Count - 1

            ' Row backgrounds alternate: even records get an AliceBlue panel, odd ones a border
            ' with light grey top and bottom lines. Both span every column and are added before
            ' the cells, so the text is drawn over them.
            If (c Mod 2 = 0) Then
                dg1.Children.Add(getStackPanel(4 + c, 0, colspan))
            Else
                dg1.Children.Add(getBorder(4 + c, 0, colspan))
            End If

            For C2 = 0 To dtRecords.Columns.Count - 1
                ' Columns marked Hidden get no cell, but their grid column still takes space.
                If Not dtRecords.Columns(C2).ColumnMapping = MappingType.Hidden Then
                    ' Decimal values are right aligned with the currency symbol and two decimals.
                    ' For example, 1234.5 becomes the symbol followed by 1,234.50 under a culture
                    ' with comma grouping. Any other value uses its ToString and is left aligned.
                    If dtRecords.Columns(C2).DataType.ToString = "System.Decimal" Then
                        dg1.Children.Add(ContentTextblock(4 + c, C2, My.Settings.CurrencySymbol + Convert.ToDecimal(dtRecords.Rows(c).Item(C2)).ToString("N2"), HorizontalAlignment.Right))
                    Else
                        dg1.Children.Add(ContentTextblock(4 + c, C2, dtRecords.Rows(c).Item(C2).ToString, HorizontalAlignment.Left))
                    End If
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Background strip for an even record row, stretched over the given column span.
    ''' </summary>
    Private Function getStackPanel(row As Integer, column As Integer, colspan As Integer) As StackPanel
        Dim sp As New StackPanel
        sp.Orientation = Orientation.Horizontal
        sp.HorizontalAlignment = HorizontalAlignment.Stretch
        sp.VerticalAlignment = VerticalAlignment.Stretch
        sp.Background = Brushes.AliceBlue
        Grid.SetRow(sp, row)
        Grid.SetColumn(sp, column)
        Grid.SetColumnSpan(sp, colspan)
        Return sp
    End Function
    ''' <summary>
    ''' Strip for an odd record row; getMargin builds its top and bottom border thickness of 1.
    ''' </summary>
    Private Function getBorder(row As Integer, column As Integer, colspan As Integer) As Border
        Dim brd As New Border
        brd.BorderBrush = Brushes.LightGray
        brd.BorderThickness = getMargin(0, 1, 0, 1)
        Grid.SetRow(brd, row)
        Grid.SetColumn(brd, column)
        Grid.SetColumnSpan(brd, colspan)
        Return brd
    End Function
    ''' <summary>
    ''' Header cell with wide left and right padding; alignleft chooses left or right alignment, and
    ''' the tooltip defaults to empty.
    ''' </summary>
    Private Function getColHeaderTextblock(row As Integer, col As Integer, Text As String, alignleft As Boolean, Optional Tooltip As String = "") As TextBlock
        Dim rptText As New TextBlock
        rptText.Margin = getMargin(24, 5, 24, 3)
        rptText.Text = Text
        rptText.ToolTip = Tooltip
        If (alignleft) Then
            rptText.HorizontalAlignment = HorizontalAlignment.Left
        Else
            rptText.HorizontalAlignment = HorizontalAlignment.Right
        End If
        rptText.VerticalAlignment = VerticalAlignment.Center
        rptText.FontSize = 12
        Grid.SetRow(rptText, row)
        Grid.SetColumn(rptText, col)
        Return rptText
    End Function
    ''' <summary>
    ''' Data cell that does not wrap. Its Copy menu item keeps the displayed text in Tag, so copying
    ''' gives exactly what is shown, currency symbol included.
    ''' </summary>
    Private Function ContentTextblock(row As Integer, col As Integer, Text As String, HorizontalAlignment As System.Windows.HorizontalAlignment) As TextBlock
        Dim rptText As New TextBlock
        rptText.Text = Text
        rptText.Margin = New Thickness(24, 0, 24, 0)
        rptText.TextWrapping = TextWrapping.NoWrap
        rptText.HorizontalAlignment = HorizontalAlignment
        rptText.VerticalAlignment = VerticalAlignment.Center

        Dim rowMenu = New ContextMenu
        Dim rowWatchItem As New MenuItem
        rowWatchItem.Tag = Text
        rowWatchItem.Header = "Copy"
        rowMenu.Items.Add(rowWatchItem)
        rptText.ContextMenu = rowMenu

        AddHandler rowWatchItem.Click, AddressOf ContextMenuCopyTextBlockToClipBoard_Click

        Grid.SetRow(rptText, row)
        Grid.SetColumn(rptText, col)
        Return rptText
    End Function

    ''' <summary>
    ''' Builds a Thickness from whole numbers; it is used for margins and for border widths.
    ''' </summary>
    Private Function getMargin(left As Integer, top As Integer, right As Integer, bottom As Integer) As Thickness
        Dim thick As New Thickness
        thick.Bottom = bottom
        thick.Left = left
        thick.Right = right
        thick.Top = top
        Return thick
    End Function
    ''' <summary>
    ''' Shared handler for every cell's Copy item; the text comes from the Tag of the menu item that
    ''' raised the click.
    ''' </summary>
    Private Shared Sub ContextMenuCopyTextBlockToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Dim selection As MenuItem = e.Source
        Clipboard.SetText(selection.Tag.ToString)
    End Sub
    ' Copy data to clipboard
    Private Sub Click_chartDataCopyToClipBoard(sender As Object, e As RoutedEventArgs)
        ' Copies the whole of dtRecords as text; passing True to SetDataObject keeps the data on
        ' the clipboard after the application exits.
        Clipboard.SetDataObject(Strings2.TableToString(dtRecords, True), True)
    End Sub

    ''' <summary>
    ''' Saves the costing method whenever the page unloads, so the next Page_Loaded restores it.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        saveKeys()
    End Sub

    ''' <summary>
    ''' Maps the checked method radio back to the FIFO, LIFO or AVG code that Page_Loaded reads,
    ''' with AVG as the default. Any exception while writing is caught and discarded, so unloading
    ''' continues.
    ''' </summary>
    Private Sub saveKeys()
        Dim val As String = "AVG"
        If RadioFifo.IsChecked = True Then
            val = "FIFO"
        ElseIf RadioLifo.IsChecked = True Then
            val = "LIFO"
        ElseIf RadioAverageCosts.IsChecked = True Then
            val = "AVG"
        End If

        Dim skey As Microsoft.Win32.RegistryKey
        Try

            Dim objRegistryKey As Microsoft.Win32.RegistryKey
            objRegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not objRegistryKey Is Nothing Then
                objRegistryKey.SetValue("valmethod", val)
                objRegistryKey.Close()
            Else
                ' On the first save the key does not exist yet, so Software\Beltevex\<page name>
                ' is created here.
                Dim skCurrentU As Microsoft.Win32.RegistryKey
                Dim skApp As Microsoft.Win32.RegistryKey
                skCurrentU = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                skApp = skCurrentU.CreateSubKey("Beltevex")
                skey = skApp.CreateSubKey(Me.Name)
                skey.SetValue("valmethod", val)
                skey.Close()
                skApp.Close()
                skCurrentU.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

End Class
