' Shows one order record (stock, batch or back order) as a WPF page with tabs for its bill of
' materials, details, purchasing and other views. Page_Loaded fills the status lookups and
' status-bar images, restores three checkbox preferences from the current user's registry, and
' then loads the header. The copy, Excel and print buttons each pick their source table from the
' Name of the selected tab. Printing runs through a PrintDocument shown in a preview dialog, and
' the row and page counters are shared with the page handlers. Option Compare Text makes string
' comparisons such as those tab-name checks case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32

Partial Public Class ProdItemOrderPage
    Inherits Page
    Implements System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector

    ''' <summary>
    ''' Pagination state for the PrintPage handlers. BeginPrint resets it, and PrintJobNo resets it
    ''' again before the real print.
    ''' </summary>
    Private _rowCursor As Integer
    Private _pageNumber As Integer
    Private _totalPages As Integer
    Private m_RecordNo As String = String.Empty
    ''' <summary>
    ''' Used by the copy and Excel buttons when no named tab matches, and by the child stock issue
    ''' printout.
    ''' </summary>
    Private m_dtRecords1 As New DataTable
    ''' <summary>
    ''' Table 0 holds the work-in-progress rows and table 1 the completed rows. The export buttons
    ''' merge both under heading rows.
    ''' </summary>
    Private dsBom As New DataSet
    Private _dataSet As New DataSet
    Private m_rejectQty As Integer = 0
    ''' <summary>
    ''' This image and bmpNotPosted are initialised once, in statBarSettings.
    ''' </summary>
    Private bmpOK As New BitmapImage
    Private bmpNotPosted As New BitmapImage
    Private m_rejectCode As String = ""
    Private dtSearchHistory As New DataTable("search")
    Private dtAddresses As DataTable
    Private adrShipTo As Integer = -1
    Private accountName As String = String.Empty
    Private m_hyperLinkNav As Boolean = False
    Private dsPurchasing As New DataSet
    Private m_hdrLoad As Boolean = False
    Private m_popupDateRequired As Boolean = False
    Private m_initialStatusID As Integer


    ''' <summary>
    ''' Both IDs are stored before InitializeComponent, so they are already set when the XAML is
    ''' loaded and its handlers are connected.
    ''' </summary>
    Public Sub New(OptionalWorkOrderID As Integer, RecordID As Integer)

        m_RecordID = RecordID
        m_WorkOrderID = OptionalWorkOrderID

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The full load runs only when KeepAlive is False. Any exception is logged under the page
    ''' Title, and the remaining steps are skipped.
    ''' </summary>
    Private Sub Page_Loaded()
        m_hyperLinkNav = False
        If KeepAlive = False Then
            Try
                ' _bomLoadState is 0 while the lookups and preferences load, and it becomes 1 just
                ' before getHeader.
                _bomLoadState = 0
                loadStatus()
                loadOEStat99()
                statBarSettings()

                Dim regKeyChkBox As RegistryKey
                ' The key is named after the page's Name and opened writable. If the key is
                ' absent, it comes back as Nothing and the checkboxes keep their XAML defaults.
                regKeyChkBox = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)

                If Not regKeyChkBox Is Nothing Then
                    ' A missing value defaults to 0, which Convert.ToBoolean turns into False. A
                    ' stored 1 gives a checked box.
                    chkAlwaysPrint.IsChecked = Convert.ToBoolean(regKeyChkBox.GetValue("print", 0))
                    chkViewIssueLineNoOnly.IsChecked = Convert.ToBoolean(regKeyChkBox.GetValue("viewissuelineonly", 0))
                    chkChildStockAlwaysPrint.IsChecked = Convert.ToBoolean(regKeyChkBox.GetValue("printstockissue", 0))
                    regKeyChkBox.Close()
                End If

                _bomLoadState = 1
                getHeader()

            Catch ex As Exception
                ErrorLog.WriteMsg("Unable to load " & Title, ex)
            End Try

        End If
    End Sub
    ''' <summary>
    ''' The UriSource checks make each image initialise only once, because a BitmapImage cannot
    ''' repeat BeginInit after EndInit.
    ''' </summary>
    Private Sub statBarSettings()

        If bmpOK.UriSource Is Nothing Then
            bmpOK.BeginInit()
            bmpOK.UriSource = New Uri(filepaths.PostedImageURI)
            bmpOK.EndInit()
        End If

        If bmpNotPosted.UriSource Is Nothing Then
            bmpNotPosted.BeginInit()
            bmpNotPosted.UriSource = New Uri(filepaths.NotPostedImageURI)
            bmpNotPosted.EndInit()
        End If

    End Sub
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        ' Reloading is pointless until a record has been found.
        If m_recordFound = False Then Exit Sub
        getHeader()
    End Sub
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim drWin As New ManualWindow(UserManual.PurchasingIndex, WindowTitle)
        drWin.WindowStartupLocation = WindowStartupLocation.CenterScreen
        drWin.Show()
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        closeEventNav()
    End Sub
    ''' <summary>
    ''' Returns to the previous page when there is history. Otherwise it opens a new dashboard, so
    ''' the page is never left with nowhere to go.
    ''' </summary>
    Private Sub closeEventNav()
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim p As New DashboardPage
            NavigationService.Navigate(p)
        End If
    End Sub
    ''' <summary>
    ''' True shows the editing controls and puts MainListView in row 9 with a span of 1. False hides
    ''' them and stretches the list from row 4 across six rows (rows 4 to 9) to fill the space the
    ''' details leave. Hidden still reserves layout space, unlike Collapsed.
    ''' </summary>
    Private Sub setMode1(isCurrent As Boolean)
        If isCurrent Then
            rectDetails.Visibility = Visibility.Visible

            toolBar1.Visibility = Visibility.Visible

            cmbAddressIndexShip.IsReadOnly = False

            Grid.SetRow(MainListView, 9)
            Grid.SetRowSpan(MainListView, 1)

            lblStatus.Visibility = Visibility.Visible
            cmbStatus.Visibility = Visibility.Visible
            chkBuildBuy.Visibility = Visibility.Visible
            chkAlwaysPrint.Visibility = Visibility.Visible

            lblChild.Visibility = Visibility.Visible
            txtBoMJobNosCount.Visibility = Visibility.Visible
            borderBoMJobNosCount.Visibility = Visibility.Visible
            TextBlocklblAcknowledge.Visibility = Visibility.Visible
            txtDateAck.Visibility = Visibility.Visible
            lblQuantity.Visibility = Visibility.Visible
            txtOrderQty1.Visibility = Visibility.Visible
            btnAddNewItem.Visibility = Visibility.Visible
            txtNewItem.Visibility = Visibility.Visible
            sepNewItem.Visibility = Visibility.Visible


        Else
            rectDetails.Visibility = Visibility.Hidden

            ' The stock-control buttons and chkReserveLine are only hidden here. The True branch
            ' does not show them again.
            setStockControlButtonsVisibilityMode(False)

            Grid.SetRow(MainListView, 4)
            Grid.SetRowSpan(MainListView, 6)

            toolBar1.Visibility = Visibility.Hidden
            cmbAddressIndexShip.IsReadOnly = True

            lblStatus.Visibility = Visibility.Hidden
            cmbStatus.Visibility = Visibility.Hidden
            chkBuildBuy.Visibility = Visibility.Hidden
            chkReserveLine.Visibility = Visibility.Hidden
            chkAlwaysPrint.Visibility = Visibility.Hidden

            lblChild.Visibility = Visibility.Hidden
            txtBoMJobNosCount.Visibility = Visibility.Hidden
            borderBoMJobNosCount.Visibility = Visibility.Hidden
            TextBlocklblAcknowledge.Visibility = Visibility.Hidden
            txtDateAck.Visibility = Visibility.Hidden
            lblQuantity.Visibility = Visibility.Hidden
            txtOrderQty1.Visibility = Visibility.Hidden
            btnAddNewItem.Visibility = Visibility.Hidden
            txtNewItem.Visibility = Visibility.Hidden
            sepNewItem.Visibility = Visibility.Hidden

        End If
    End Sub
    ''' <summary>
    ''' The title depends on the source and the batch flag. For example, source 101 while current
    ''' gives "Back Order Record". An ID that matches none of the tests leaves Title and WindowTitle
    ''' as they were.
    ''' </summary>
    Private Sub setPageTitle1(isCurrent As Boolean, OrderSourceID As Integer, isBatch As Boolean)

        If isCurrent = True Then
            If OrderSourceID = OrderSource.StockOrder And Not isBatch Then
                Title = "Stock Order Record"
                WindowTitle = "Stock Order Record"
            ElseIf OrderSourceID = OrderSource.StockOrder And isBatch Then
                Title = "Batch Order Record"
                WindowTitle = "Batch Order Record"
            ElseIf (OrderSourceID > 100) Then
                Title = "Back Order Record"
                WindowTitle = "Back Order Record"
            End If

        Else

            If OrderSourceID = OrderSource.StockOrder And Not isBatch Then
                Title = "Stock Order Completed Record"
                WindowTitle = "Stock Order Completed Record"
            ElseIf OrderSourceID = OrderSource.StockOrder And isBatch Then
                Title = "Batch Order Completed Record"
                WindowTitle = "Batch Order Completed Record"
            ElseIf (OrderSourceID > 100) Then
                Title = "Back Order Completed Record"
                WindowTitle = "Back Order Completed Record"
            End If

        End If

    End Sub
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' The choice rests on the XAML Name of the selected tab, so renaming a tab in the markup
        ' changes which branch runs.
        Dim ti As TabItem = CType(MainTabControl.SelectedItem, TabItem)

        If ti.Name = "TabPageBom" Then
            Dim dt As DataTable
            Dim dr1 As DataRow
            If dsBom.Tables.Count = 0 Then Exit Sub
            dt = New DataTable
            ' Clone copies only the schema. The heading rows put text in LineNo, so that column
            ' must accept strings.
            dt = dsBom.Tables(0).Clone

            dr1 = dt.NewRow
            dr1("LineNo") = "Work in Progress:"
            dt.Rows.Add(dr1)

            For Each dr As DataRow In dsBom.Tables(0).Rows
                dt.ImportRow(dr)
            Next

            Dim dr2 As DataRow
            dr2 = dt.NewRow
            dr2("LineNo") = "Completed Items:"
            dt.Rows.Add(dr2)

            ' Table 1 is read without a count check, so the BOM data set is expected to hold both
            ' tables whenever it has any.
            For Each dr As DataRow In dsBom.Tables(1).Rows
                dt.ImportRow(dr)
            Next

            ' The True argument to SetDataObject keeps the data on the clipboard after the
            ' application exits.
            Clipboard.SetDataObject(Strings2.TableToString(dt, True), True)
        ElseIf ti.Name = "TabPageDetails" Then
            If _dataSet.Tables.Count < 2 Then Exit Sub
            Clipboard.SetDataObject(Strings2.TableToString(_dataSet.Tables(1), True), True)
        ElseIf ti.Name = "TabPagePurchaseDetails" Then
            Clipboard.SetDataObject(Strings2.TableToString(dsPurchasing.Tables(1), True), True)
        Else
            Clipboard.SetDataObject(Strings2.TableToString(m_dtRecords1, True), True)
        End If

    End Sub
    ''' <summary>
    ''' Builds the same merged BOM table as the clipboard copy, with a "Completed:" heading instead,
    ''' and hands it to ExcelPrintData. It needs a found record first.
    ''' </summary>
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        If m_recordFound = False Then Exit Sub
        Dim ti As TabItem = CType(MainTabControl.SelectedItem, TabItem)
        If ti.Name = "TabPageBom" Then

            Dim dtBOM As DataTable
            Dim dr1 As DataRow
            If dsBom.Tables.Count = 0 Then Exit Sub
            dtBOM = New DataTable
            dtBOM = dsBom.Tables(0).Clone

            dr1 = dtBOM.NewRow
            dr1("LineNo") = "Work in Progress:"
            dtBOM.Rows.Add(dr1)

            For Each dr As DataRow In dsBom.Tables(0).Rows
                dtBOM.ImportRow(dr)
            Next

            Dim dr2 As DataRow
            dr2 = dtBOM.NewRow
            dr2("LineNo") = "Completed:"
            dtBOM.Rows.Add(dr2)

            For Each dr As DataRow In dsBom.Tables(1).Rows
                dtBOM.ImportRow(dr)
            Next

            Dim obj As New ExcelPrintData
            obj.CopyToExcel(dtBOM, "")

        ElseIf ti.Name = "TabPageDetails" Then

            Dim obj As New ExcelPrintData
            obj.CopyToExcel(_dataSet.Tables(1), "")

        ElseIf ti.Name = "TabPagePurchaseDetails" Then

            Dim obj As New ExcelPrintData
            obj.CopyToExcel(dsPurchasing.Tables(1), "")

        Else

            Dim obj As New ExcelPrintData
            obj.CopyToExcel(m_dtRecords1, "")

        End If

    End Sub
    ''' <summary>
    ''' Sends each known tab to its own print routine. A tab not listed here prints nothing.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)

        If m_recordFound = False Then Exit Sub

        Dim ti As TabItem = CType(MainTabControl.SelectedItem, TabItem)

        If ti.Name = "TabPageBom" Then
            PrintBom()
        ElseIf ti.Name = "TabPageDetails" Then
            PrintJobNo()
        ElseIf ti.Name = "TabPageIssueStock" Then
            PrintChildStockIssue(m_dtRecords1)
        ElseIf ti.Name = "TabPageBatch" Then
            PrintBackOrdersInBatch()
        ElseIf ti.Name = "TabPageChangeLog" Then
            PrintChangeLog()
        ElseIf ti.Name = "TabPagePurchaseDetails" Then
            PrintPurchasingDetails()
        End If


    End Sub
    Private Sub PrintChildStockIssue(ByVal dt1 As DataTable)

        Dim ti As TabItem = CType(MainTabControl.SelectedItem, TabItem)

        ' An empty table prints nothing, and the subtitle below needs row 0.
        If dt1.Rows.Count = 0 Then
            Exit Sub
        End If


        Dim sjd As New PrintGrids
        ' Working on a copy lets LineNo and Status be hidden from the printout without changing
        ' the page's own table.
        sjd.SourceTable = dt1.Copy

        sjd.SourceTable.Columns("LineNo").ColumnMapping = MappingType.Hidden
        sjd.SourceTable.Columns("Status").ColumnMapping = MappingType.Hidden
        sjd.PrintDatatable(ti.Header, "No: " + dt1.Rows(0)("LineNo"), "", txtCaptionText.Text, True, True, 2, 0)

    End Sub
    ''' <summary>
    ''' Runs at the start of every print job, including the preview's rendering pass, so each pass
    ''' paginates from the first row.
    ''' </summary>
    Private Sub BeginPrint(sender As Object, e As System.Drawing.Printing.PrintEventArgs)
        _rowCursor = 0
        _pageNumber = 0
        _totalPages = 0
    End Sub
    Private Sub PrintJobNo()

        Dim pd As New System.Drawing.Printing.PrintDocument
        pd.DefaultPageSettings.Landscape = False
        pd.DocumentName = Title
        AddHandler pd.PrintPage, AddressOf PrintJobNo_PrintPage
        AddHandler pd.BeginPrint, AddressOf BeginPrint

        Dim pre As New VR.PrintPreview.EnhancedPrintPreviewDialog
        pre.Document = pd
        ' The preview takes 65% of the primary screen. On a 1920x1080 screen that is 1248x702.
        pre.Width = CInt(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65)
        pre.Height = CInt(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65)
        pre.PrintPreviewControl.Zoom = 1.0
        Dim dr As System.Windows.Forms.DialogResult = pre.ShowDialog
        If dr = System.Windows.Forms.DialogResult.OK Then
            ' The preview pass leaves the counters at the end of the data, so they are cleared
            ' again before the real print.
            _rowCursor = 0
            _pageNumber = 0
            pd.Print()
        End If
        ' Both the dialog and the document are disposed whatever result the dialog returns.
        pre.Dispose()
        pd.Dispose()

    End Sub
End Class
