' Shows the stock held at one external warehouse (the plant passed to the constructor) for the
' customer account linked to that plant, and lets the user set issue quantities, prices and
' discounts per line before issuing the stock as a sale through a service call. Loading runs
' loadPlantDetails, then getCustomerRecord, then loadAddress, then LoadLocations, because each
' later step uses the customer ID, name and header row set by the earlier ones. dtStatus is the
' table bound to the grid dgp and is shared by pricing, totals, validation and export, while
' dtPrint is a filtered snapshot of it used for printing, the PDF note and the server call.
' Issuing validates lines and addresses, gets an order ID, stamps line numbers and remaining
' stock, sends dtPrint to the server, then writes the PDF, optionally e-mails it and logs it. The
' PDF folder and two check box states persist in a per-user registry key named after the page.
Option Compare Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.ServiceModel
Imports gartara
Imports pelrirex
Imports mireto
Partial Public Class ConsignmentStockPage
    ''' <summary>
    ''' Folder the PDF note is written to: read from the registry on load, falling back to
    ''' filepaths.ExternalWarehouses when empty, changed through either folder dialog and written
    ''' back by saveKeys on unload.
    ''' </summary>
    Private filePath As String = "" 'directory
    ''' <summary>
    ''' Full path of the last PDF written by SaveAsPDF, used to open the file and as the e-mail
    ''' attachment; while it is empty the PDF link reports "File not found".
    ''' </summary>
    Private fullPath As String = "" 'filename
    ''' <summary>
    ''' lf is a loading flag: it is 0 while the page fills its controls and 1 afterwards, and
    ''' cmbAddressIndexShip_SelectionChanged ignores selection changes while it is 0.
    ''' </summary>
    Private lp, pc, lf As Integer
    ''' <summary>
    ''' Stock-location rows from StockLocationsRpt, bound to dgp through DefaultView; the user edits
    ''' Quantity, UnitPrice and ItemDiscount here, and the pricing, total, validation and issue code
    ''' all read and write this table.
    ''' </summary>
    Private dtStatus As DataTable = New DataTable
    ''' <summary>
    ''' Snapshot for documents and the server call, built by getFilteredTableForDocuments; handlers
    ''' that change what it should contain clear it, so the next print or PDF rebuilds it from
    ''' dtStatus.
    ''' </summary>
    Private dtPrint As DataTable = New DataTable
    ''' <summary>
    ''' Holds the preview status text until btnSaveUsage_Click gets a real order ID from the server;
    ''' SaveAsPDF puts it in the file name and in the "Sales No" line, so a PDF made before issuing
    ''' is named with the preview text.
    ''' </summary>
    Private SalesOrderID As String = Strings1.StatusPreview
    Private m_PlantID As Integer
    Private m_customerID As Integer
    Private m_CustomerName As String = ""
    ''' <summary>
    ''' Stays at 1 until a customer record is loaded; getItemSalePrices multiplies list prices by
    ''' it.
    ''' </summary>
    Private m_ConversionRate As Decimal = 1
    Private m_CurrencySymbol As String = My.Settings.CurrencySymbol
    ''' <summary>
    ''' Company addresses, copied lazily from AttributeCache by loadCmpAddr; clearing it makes the
    ''' next loadCmpAddr copy it again.
    ''' </summary>
    Private dtCmpAdr As DataTable = New DataTable
    ''' <summary>
    ''' Customer addresses loaded by loadAddress; adrInv and adrShipTo index its rows.
    ''' </summary>
    Private dtToAdr As DataTable = New DataTable
    ''' <summary>
    ''' Row indexes of the chosen invoice, ship-to and company sales addresses; -1 means none was
    ''' found, and validateAddresses refuses to continue while any of them is -1.
    ''' </summary>
    Private adrInv As Integer = -1
    Private adrShipTo As Integer = -1
    Private adrSales As Integer = -1
    Private m_PriceTypeID As Integer
    ''' <summary>
    ''' Customer header row from Functions1.AccountBalance; the code expects exactly one row and
    ''' takes TypeID, Discount, ConversionRate and CurrencySymbol from it.
    ''' </summary>
    Private m_dtHdrx As DataTable = New DataTable
    ''' <summary>
    ''' The plant ID picks the warehouse for every plant and stock-location service call on this
    ''' page.
    ''' </summary>
    Public Sub New(PlantID As Integer)
        InitializeComponent()
        m_PlantID = PlantID
    End Sub
    ''' <summary>
    ''' Loaded fires again when the user navigates back to this page; handlers set KeepAlive to True
    ''' before navigating away, so the reload below is skipped and the user's edits in the grid
    ''' survive the round trip.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        Title = CLabels.SalesConsignment
        lblInvoiceAdr.Text = CLabels.InvoiceToAddress
        ProgressBar1.Visibility = Windows.Visibility.Hidden
        WindowTitle = Title
        Try
            If Not KeepAlive Then
                lf = 0
                statBarSettings()
                ' Order matters: loadPlantDetails sets m_customerID and, through
                ' getCustomerRecord, m_CustomerName, which loadAddress needs to fetch and label
                ' the customer addresses.
                loadPlantDetails()
                loadAddress()
                LoadLocations()
                Dim regKey As Microsoft.Win32.RegistryKey
                ' The key sits under CurrentUser and is named after the page's Name; if it does
                ' not exist yet the defaults stay, and saveKeys creates it on unload.
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)
                If Not regKey Is Nothing Then
                    filePath = regKey.GetValue("filepath", "")
                    ' saveKeys stores these as "True"/"False" strings, which Convert.ToBoolean
                    ' reads back; the default 0 gives False.
                    chkAlwaysEmail.IsChecked = Convert.ToBoolean(regKey.GetValue("email", 0))
                    chkPrintIssuedStockOnly1.IsChecked = Convert.ToBoolean(regKey.GetValue("printissuedstock", 0))
                    regKey.Close()
                End If
                If filePath.Length = 0 Then
                    filePath = filepaths.ExternalWarehouses
                End If
                lblpdfFilepath.Text = filePath
                lf = 1
            End If
        Catch ex As Exception
            ' Any failure while loading is logged without rethrowing, so the page still opens with
            ' whatever was filled before the error.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through IncrementProgressBar and moves the bar one step.
    ''' </summary>
    Private Sub IncremenetProgressBarDelegate()
        Dim t = ProgressBar1
        t.Value = t.Value + 1
    End Sub
    ''' <summary>
    ''' Called from handlers already on the UI thread; a synchronous Invoke at Background priority
    ''' lets pending higher-priority work such as rendering run first, so the bar visibly moves
    ''' while emailUsingProgressBar is still running.
    ''' </summary>
    Private Sub IncrementProgressBar()
        Application.Current.Dispatcher.Invoke(
        DispatcherPriority.Background,
        New Action(AddressOf IncremenetProgressBarDelegate))
    End Sub
    Private Sub statBarSettings()
    End Sub
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    ''' <summary>
    ''' Opens the manual at the sales index as a separate, non-modal window centred on the screen.
    ''' </summary>
    Private Sub getHelpFile()
        Dim hw As New ManualWindow(UserManual.SalesIndex, WindowTitle)
        hw.WindowStartupLocation = WindowStartupLocation.CenterScreen
        hw.Show()
    End Sub

    ''' <summary>
    ''' Goes back in the navigation journal when possible; otherwise, for example when the page was
    ''' opened directly, it navigates to the dashboard.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim mn_p As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
            Dim p As New DashboardPage
            mn_p.Navigate(p)
        End If
    End Sub

    ''' <summary>
    ''' Prices only the selected line; the row index is taken from the underlying DataRow because
    ''' the grid shows DefaultView, which can be sorted, so dgp.SelectedIndex need not match the row
    ''' position in dtStatus.
    ''' </summary>
    Private Sub btnGetItemDefaultSalePrices_Click(sender As Object, e As RoutedEventArgs)
        Dim k = dgp.SelectedIndex
        If k < 0 Then
            MessageBox.Show(Strings1.MsgNoRecordSelected, Title, MessageBoxButton.OK)
            Return
        End If
        Dim drv As DataRowView = dgp.SelectedItem
        Dim dr As DataRow = drv.Row
        applyDefaultLineSalesPrice(dr.Table.Rows.IndexOf(dr))
        findTotalValue()
    End Sub
    ''' <summary>
    ''' KeepAlive is set before navigating so that returning skips the reload in Page_Loaded; the
    ''' dark red text marks the link as visited.
    ''' </summary>
    Private Sub MouseUp_HyperLinkItemNumber(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim tb As TextBlock = e.Source
        Dim mn_p As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim p As New ItemDetailsPage(tb.Text)
        mn_p.Navigate(p)
        tb.Foreground = Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' Linear search of the cached customer attribute table for a matching TypeID, returning its
    ''' Type name; when no row matches it returns the preview status string.
    ''' </summary>
    Private Function getPriceType(TypeID As Integer) As String
        For y As Integer = 0 To AttributeCache.CustomerAttributes.Tables(0).Rows.Count - 1
            If TypeID = AttributeCache.CustomerAttributes.Tables(0).Rows(y)("TypeID") Then
                Return AttributeCache.CustomerAttributes.Tables(0).Rows(y)("Type")
            End If
        Next
        Return Strings1.StatusPreview
    End Function
    ''' <summary>
    ''' KeepAlive False lets the next navigation back reload normally; clearing dtPrint and
    ''' SalesOrderID makes later documents use fresh data and the preview name, and loadPlantDetails
    ''' re-enables btnSaveUsage after a completed issue.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        lf = 0
        dtPrint.Clear()
        SalesOrderID = Strings1.StatusPreview
        loadPlantDetails()
        loadAddress()
        LoadLocations()
        lf = 1
    End Sub

    ''' <summary>
    ''' Fetches the plant row through the company service; only a single-row result is accepted, and
    ''' its AccountID becomes the customer used for prices, addresses and the issue.
    ''' </summary>
    Private Sub loadPlantDetails()
        Try
            Dim dt As DataTable = New DataTable
            Dim objChannel As ICompany = ChannelFactoryC.CreateChannel
            dt = objChannel.PlantDetailsload(m_PlantID, My.Settings.UserID, m_UserS)
            CType(objChannel, ICommunicationObject).Close()
            If dt.Rows.Count = 1 Then
                txtAccountID.Text = dt.Rows(0)("PlantName")
                m_customerID = dt.Rows(0)("AccountID")
                txtReference.Text = dt.Rows(0)("PlantName")
                ' The reference is cut to its first 14 characters when longer than 15: a
                ' 20-character plant name becomes 14 characters, while a name of exactly 15 is
                ' kept whole.
                If txtReference.Text.Length > 15 Then
                    txtReference.Text = txtReference.Text.Substring(0, 14)
                End If
                getCustomerRecord(m_customerID)
            Else
                txtAccountID.Text = Strings1.RecordNotFound
            End If
            ' Issuing is enabled even when the plant was not found; btnSaveUsage_Click then stops
            ' at the m_customerID = 0 check.
            btnSaveUsage.IsEnabled = True
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Header"), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' The yellow background marks the customer name as not yet found and is turned white only when
    ''' exactly one header row comes back.
    ''' </summary>
    Private Sub getCustomerRecord(accountID As Integer)
        txtCustomerName.Background = Brushes.Yellow
        txtCustomerName.ToolTip = "customer name"
        m_dtHdrx = Functions1.AccountBalance(ReportEnums.Source.Customer, accountID, "")
        If m_dtHdrx.Rows.Count = 1 Then
            m_PriceTypeID = m_dtHdrx.Rows(0)("TypeID")
            txtCustomerName.Background = Brushes.White
            m_CustomerName = m_dtHdrx.Rows(0)("AccountName")
            ' The displayed "Name (ID)" text is reused later as the customer name in the PDF, the
            ' printout and e-mail validation.
            txtCustomerName.Text = m_dtHdrx.Rows(0)("AccountName") + " (" + accountID.ToString + ")"
            m_ConversionRate = m_dtHdrx.Rows(0)("ConversionRate")
            m_CurrencySymbol = m_dtHdrx.Rows(0)("CurrencySymbol")
            ' The TypeID is also kept in m_PriceTypeID and read again from m_dtHdrx by
            ' applyDefaultLineSalesPrice.
            lblPriceType.Text = getPriceType(m_dtHdrx.Rows(0)("TypeID"))
        Else
            lblPriceType.Text = "n.a."
            txtCustomerName.Background = Brushes.Yellow
            txtCustomerName.ToolTip = "customer name"
            txtCustomerName.Text = "no customer found"
        End If
        ' Reset so the status label shows preview again after a customer lookup.
        lblStatus.Text = Strings1.StatusPreview
    End Sub
    Private Sub MouseUp_HyperLinkCustomerUpdate(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' A customer ID of 0 means no customer is linked to the warehouse, so there is no account
        ' to open.
        If m_customerID = 0 Then Return
        KeepAlive = True
        Dim mn_p As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim p As New AccountPage("SL", m_customerID)
        mn_p.Navigate(p)
        txtCustomerName.Foreground = Brushes.DarkRed
    End Sub
    Private Sub MouseUp_HyperLinkWarehouseUpdate(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        KeepAlive = True
        Dim mn_p As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        ' Opens the plant setup for this warehouse; KeepAlive keeps this page's grid for the
        ' return trip.
        Dim p As New PlantSetupPage(m_PlantID, 3)
        txtAccountID.Foreground = Brushes.DarkRed
        mn_p.Navigate(p)
    End Sub
    ''' <summary>
    ''' Changing the issued-only filter makes the current snapshot stale, so dtPrint is cleared and
    ''' the next print or PDF rebuilds it with the new filter under the preview name.
    ''' </summary>
    Private Sub chkPrintIssuedStockOnly_Click(sender As Object, e As RoutedEventArgs)
        dtPrint.Clear()
        SalesOrderID = Strings1.StatusPreview
        lblStatus.Text = Strings1.StatusPreview
    End Sub

    ''' <summary>
    ''' Walks dtStatus by table row index, moving the grid selection along, and prices each line
    ''' with applyDefaultLineSalesPrice; a unit mismatch shows a message and skips only that line.
    ''' </summary>
    Private Sub btnGetItemDefaultSalePricesAll_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        For y As Integer = 0 To dtStatus.Rows.Count - 1
            dgp.SelectedIndex = y
            applyDefaultLineSalesPrice(y)
        Next
    End Sub
    ''' <summary>
    ''' First looks for a price entry of type 0 for the line's quantity, which is used as stored
    ''' with zero discount; otherwise it applies the customer's header discount and looks for an
    ''' entry of the customer's own TypeID, converted by the header conversion rate; if neither
    ''' exists the line is marked "missing" with price 0.
    ''' </summary>
    Private Sub applyDefaultLineSalesPrice(ByVal i As Integer)
        Dim dt As DataTable = New DataTable
        dt = Saleprices.LoadSaleAndContractPrices(m_customerID, dtStatus.Rows(i)("ItemNumber"))
        Dim z = Saleprices.getPriceIndex(dt, 0, dtStatus.Rows(i)("Quantity"))
        If z >= 0 Then
            ' price from list
            If dtStatus.Rows(i)("uomID") <> dt.Rows(z)("uomID") Then
                MessageBox.Show("Unit conversion not allowed", Title, MessageBoxButton.OK)
                Return
            End If
            dtStatus.Rows(i)("PriceType") = dt.Rows(z)("PriceType")
            dtStatus.Rows(i)("ItemDiscount") = 0
            dtStatus.Rows(i)("ContractNo") = dt.Rows(z)("ContractNo")
            dtStatus.Rows(i)("UnitPrice") = dt.Rows(z)("UnitPrice")
        Else
            ' Needs the customer header row; with no customer loaded m_dtHdrx has no rows and this
            ' throws.
            dtStatus.Rows(i)("ItemDiscount") = Math.Round(CDec(m_dtHdrx.Rows(0)("Discount")), 2)
            dtStatus.Rows(i)("ContractNo") = ""
            Dim y = Saleprices.getPriceIndex(dt, m_dtHdrx.Rows(0)("TypeID"), dtStatus.Rows(i)("Quantity"))
            If y >= 0 Then
                ' price from list
                If dtStatus.Rows(i)("uomID") <> dt.Rows(y)("uomID") Then
                    MessageBox.Show("Unit conversion not allowed", Title, MessageBoxButton.OK)
                    Return
                End If
                dtStatus.Rows(i)("PriceType") = dt.Rows(y)("PriceType")
                ' For example, a list price of 10.00 with a conversion rate of 0.83333 gives
                ' 8.3333 after rounding to 4 decimals.
                dtStatus.Rows(i)("UnitPrice") = Math.Round(CDec(dt.Rows(y)("UnitPrice") * m_dtHdrx.Rows(0)("ConversionRate")), 4)
            Else
                ' A zero price on a line with a positive quantity later makes btnSaveUsage_Click
                ' stop with "Sale Prices needed".
                dtStatus.Rows(i)("PriceType") = "missing"
                dtStatus.Rows(i)("UnitPrice") = 0
            End If
        End If
        ' Committing keeps the rows in the Unchanged state after the programmatic edits.
        dtStatus.AcceptChanges()
    End Sub
    ''' <summary>
    ''' Shows the 1-based position; with no selection SelectedIndex is -1, giving "Row 0 of n".
    ''' </summary>
    Private Sub setLineEditTextPositions()
        Dim y As Integer = dgp.SelectedIndex
        lblRowPreview.Text = "Row " + (y + 1).ToString() + " of " + dtStatus.Rows.Count.ToString
    End Sub
    Private Sub btnPreviousPreview_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If dgp.Items.Count > 0 Then
            ' Does nothing on the first row or with no selection.
            If dgp.SelectedIndex < 1 Then Return
            dgp.SelectedIndex -= 1
        End If
    End Sub
    Private Sub btnNextPreview_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        MovePreviewNext()
    End Sub
    Private Sub MovePreviewNext()
        If dgp.Items.Count > 0 Then
            ' Stops on the last row instead of wrapping round.
            If dgp.SelectedIndex < dgp.Items.Count - 1 Then
                dgp.SelectedIndex += 1
            End If
        End If
    End Sub
    Private Sub dgp_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        setLineEditTextPositions()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' CellEditEnding fires before the edited value reaches dtStatus; committing the whole row here
    ''' pushes it into the table so findTotalValue sees the new value.
    ''' </summary>
    Private Sub dgp_CellEditEnding(ByVal sender As Object, ByVal e As System.Windows.Controls.DataGridCellEditEndingEventArgs)
        If isManualEditCommit Then
            Return
        End If
        ' CommitEdit raises CellEditEnding again; this flag makes that nested call return at once
        ' instead of recursing.
        isManualEditCommit = True
        Dim grid As DataGrid = CType(sender, DataGrid)
        grid.CommitEdit(DataGridEditingUnit.Row, True)
        isManualEditCommit = False
        dtStatus.AcceptChanges()
        findTotalValue()

    End Sub
    ''' <summary>
    ''' True only while dgp_CellEditEnding is committing the row itself.
    ''' </summary>
    Private isManualEditCommit As Boolean
    ''' <summary>
    ''' Deletes the selected line and, because AcceptChanges is called straight after, removes it
    ''' from dtStatus rather than leaving a deleted row.
    ''' </summary>
    Private Sub btnRemovePreview_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim k As Integer = dgp.SelectedIndex
        If k < 0 Then
            Return
        End If
        Dim drv As DataRowView
        drv = dgp.SelectedItem
        drv.Delete()
        dtStatus.AcceptChanges()
        findTotalValue()
        ' The selection moves to the previous line: removing row 3 selects row 2, while removing
        ' row 0 keeps index 0 if any rows remain.
        If k > 0 Then
            k -= 1
        End If

        If dgp.Items.Count > 0 Then
            dgp.SelectedIndex = k
        End If
    End Sub

    ''' <summary>
    ''' Opens the sale price page for the selected item; KeepAlive keeps the current lines for the
    ''' return.
    ''' </summary>
    Private Sub bntModifyItemSalesPrice_Click(sender As Object, e As RoutedEventArgs)
        Dim k = dgp.SelectedIndex
        If k < 0 Then
            MessageBox.Show(Strings1.MsgNoRecordSelected, Title, MessageBoxButton.OK)
            Return
        End If
        Dim mn_p As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim drv As DataRowView = dgp.SelectedItem
        Dim p As New ItemSalePricesPage(drv("ItemNumber"), "sales")
        mn_p.Navigate(p)
        Return
    End Sub
    Private Sub refreshEntry_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' In WPF Key.Enter and Key.Return are the same value, so any of these tests matches the
        ' Enter key.
        If e.Key = System.Windows.Input.Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            findTotalValue()
        End If
    End Sub
    ''' <summary>
    ''' The price type link opens the price chooser for the selected grid row.
    ''' </summary>
    Private Sub MouseUp_HyperLinkPriceType(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim tb As TextBlock = e.Source
        Dim drv As DataRowView = dgp.SelectedItem
        GetItemSalesPrice(drv("ItemNumber"))
        tb.Foreground = Brushes.DarkRed
    End Sub
    ''' <summary>
    ''' Needs the customer header for currency and conversion rate and returns without a dialog when
    ''' none is loaded; the chosen price, type and contract are written straight into the selected
    ''' row.
    ''' </summary>
    Private Sub GetItemSalesPrice(ByVal ItemNo As String)
        If m_dtHdrx.Rows.Count = 0 Then Return
        Dim x As New soe_item_price_sel_dlg(m_dtHdrx.Rows(0)("CurrencySymbol"), m_dtHdrx.Rows(0)("ConversionRate"), m_customerID, ItemNo)
        x.Top = (SystemParameters.PrimaryScreenHeight - x.Height) / 2
        x.Left = (SystemParameters.PrimaryScreenWidth - x.Width) / 2

        If x.ShowDialog = True Then
            Dim drv As DataRowView = dgp.SelectedItem
            ' Only a price in the line's own unit is accepted; on a mismatch the row is left as it
            ' was.
            If drv("uomID") <> x.uomID Then
                MessageBox.Show("Unit conversion not allowed", Title, MessageBoxButton.OK)
                Return
            End If
            drv("PriceType") = x.PriceType
            drv("UnitPrice") = x.UnitPrice
            drv("ContractNo") = x.ContractNo
            ' For example, quantity 3 against a minimum of 10 asks to raise the quantity from 3 to
            ' 10; OK sets 10, while Cancel keeps 3 with the new price already applied.
            If drv("Quantity") < x.MinQty Then
                Dim iq As Integer = drv("Quantity")
                Dim rw As String = MessageBox.Show("Quantity increase required from " + iq.ToString + " to " + x.MinQty.ToString, "Sale Price Adjustment", MessageBoxButton.OKCancel, MessageBoxImage.Question)
                If rw = vbOK Then
                    drv("Quantity") = x.MinQty
                End If
            End If
            findTotalValue()
        End If
    End Sub

    Private Function findTotalValue() As Decimal
        Dim vatrate, orderValue As Decimal
        Try
            Dim sc As String = My.Settings.CurrencySymbol
            ' The customer's currency symbol is used when a header row is loaded, otherwise the
            ' settings default, and it is stamped onto every line in the loop below.
            If m_dtHdrx.Rows.Count = 1 Then
                sc = m_dtHdrx.Rows(0)("CurrencySymbol")
            End If
            For y As Integer = 0 To dtStatus.Rows.Count - 1
                dtStatus.Rows(y)("CurrencySymbol") = sc
                orderValue += dtStatus.Rows(y)("Quantity") * dtStatus.Rows(y)("UnitPrice")
                vatrate += dtStatus.Rows(y)("Quantity") * dtStatus.Rows(y)("UnitPrice") * (CDec(dtStatus.Rows(y)("ItemDiscount")) / 100)
            Next
            orderValue = orderValue - vatrate
        Catch ex As Exception
            Dim message As String = Title + " , Error  - unable to find preview order value"
            ErrorLog.WriteMsg(message, ex, False)
        End Try
        Return orderValue
    End Function

    ''' <summary>
    ''' Starts the dialog in the current folder only if it still exists; cancelling keeps the old
    ''' path, and saveKeys stores the new one on unload.
    ''' </summary>
    Private Sub MouseUp_DocumentFilePath(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim dlg As New System.Windows.Forms.FolderBrowserDialog
        If My.Computer.FileSystem.DirectoryExists(filePath) Then
            dlg.SelectedPath = filePath
        End If
        If (dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
            filePath = dlg.SelectedPath
            lblpdfFilepath.Text = filePath
        End If
    End Sub

    ''' <summary>
    ''' Underlines a hyperlink-styled TextBlock while the mouse is over it; the leave handler
    ''' removes it again.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim tb As TextBlock = e.Source
        tb.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim tb As TextBlock = e.Source
        tb.TextDecorations = Nothing
    End Sub
    ''' <summary>
    ''' Opens the last saved PDF with the shell's default program; before any PDF is saved fullPath
    ''' is empty and the file check fails.
    ''' </summary>
    Private Sub MouseUp_HyperLinkPDF(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Not My.Computer.FileSystem.FileExists(fullPath) Then
            MessageBox.Show("File not found", "Order Status", MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            Try
                Dim p As New Process
                Dim pi As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo(fullPath)
                p.StartInfo = pi
                p.Start()
            Catch ex25 As Exception
                MessageBox.Show("Unable to open file with error: " + ex25.ToString, Title, MessageBoxButton.OK, MessageBoxImage.Information)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Same folder choice as the path label's mouse handler, reached from a button.
    ''' </summary>
    Private Sub btnFilePath_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New System.Windows.Forms.FolderBrowserDialog
        If My.Computer.FileSystem.DirectoryExists(filePath) Then
            dlg.SelectedPath = filePath
        End If
        If (dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
            filePath = dlg.SelectedPath
            lblpdfFilepath.Text = filePath
        End If
    End Sub

    ''' <summary>
    ''' Prints the existing snapshot when there is one, so a printout after issuing shows the
    ''' stamped rows that were sent to the server.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        If dtPrint.Rows.Count = 0 Then
            dtPrint = getFilteredTableForDocuments.Copy
        End If
        Dim w As New PrintGrids
        ' The copy hides price and contract columns, so the printout shows stock and quantities
        ' only. dtPrint keeps its own mappings.
        w.SourceTable = dtPrint.Copy
        w.SourceTable.Columns("ContractNo").ColumnMapping = MappingType.Hidden
        w.SourceTable.Columns("UnitPrice").ColumnMapping = MappingType.Hidden
        w.SourceTable.Columns("ItemDiscount").ColumnMapping = MappingType.Hidden
        w.SourceTable.Columns("PriceType").ColumnMapping = MappingType.Hidden
        w.PrintDatatable(Title, txtCustomerName.Text, "Warehouse Stock: " & txtAccountID.Text, lblStatus.Text, False, True, 1, 3)
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdexcel()
    End Sub
    ''' <summary>
    ''' Copies the whole of dtStatus, not the filtered snapshot; passing True to SetDataObject
    ''' leaves the text on the clipboard after the program exits.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Dim clipboardfile As String = Strings2.TableToString(dtStatus, True)
        System.Windows.Clipboard.SetDataObject(clipboardfile, True)
    End Sub
    ''' <summary>
    ''' The Excel export also uses the full dtStatus rather than dtPrint.
    ''' </summary>
    Private Sub stdexcel()
        Dim x As New ExcelPrintData
        x.CopyToExcel(dtStatus, "")
    End Sub
    ''' <summary>
    ''' Address checks come first; validateAddresses ends by calling eMailSend(False), which checks
    ''' the e-mail addresses without sending anything.
    ''' </summary>
    Private Sub btneMail_Click(sender As Object, e As RoutedEventArgs)
        If Not validateAddresses() Then
            Return
        End If
        emailUsingProgressBar()
    End Sub

    ''' <summary>
    ''' The bar runs from 0 to 3: two steps 250 ms apart, then the send, then the last step before
    ''' the bar is hidden; all of this runs on the UI thread, so the page does not respond while
    ''' mail is being sent.
    ''' </summary>
    Private Sub emailUsingProgressBar()
        lblStatus.Text = Strings1.EmailStarted
        ProgressBar1.Visibility = Windows.Visibility.Visible
        ProgressBar1.IsIndeterminate = False
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = 3
        ProgressBar1.Value = 0
        For z As Integer = 0 To 1
            IncrementProgressBar()
            Thread.Sleep(250)
        Next
        eMailSend(True)
        IncrementProgressBar()
        ProgressBar1.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' d1 is the company sales address row and d2 the customer ship-to row; both must be valid
    ''' indexes, which validateAddresses checks before it calls this, since row -1 would throw.
    ''' </summary>
    Private Function eMailSend(ByVal sendDocument As Boolean) As Boolean
        Dim d1, d2 As Integer
        d1 = adrSales
        d2 = adrShipTo
        If Not emailer.ValidateEmail(dtCmpAdr.Rows(d1)("eMail").ToString, ReportEnums.AddressTypes.SOEOrder, dtToAdr.Rows(d2)("eMail").ToString, txtCustomerName.Text, ReportEnums.AddressTypes.SOEDocument) Then
            Return False
        End If
        ' With sendDocument True the PDF at fullPath is sent to the ship-to contact from the
        ' company sales contact, and the status label shows the text SetUpMessageAndSend returns.
        If sendDocument Then
            lblStatus.Text = emailer.SetUpMessageAndSend(fullPath, txtCustomerName.Text, dtToAdr.Rows(d2)("Contact").ToString, dtToAdr.Rows(d2)("eMail").ToString, CLabels.SalesConsignment, dtCmpAdr.Rows(d1)("Contact").ToString, dtCmpAdr.Rows(d1)("eMail").ToString, dtCmpAdr.Rows(d1)("TelNo").ToString)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Replaces dtStatus with a new table from the stock report, so the grid is rebound to the new
    ''' DefaultView here; returns False and logs on failure.
    ''' </summary>
    Private Function LoadLocations() As Boolean
        Dim objChannel As ICompany = Nothing
        Try
            Me.Cursor = Cursors.Wait
            objChannel = ChannelFactoryC.CreateChannel
            dtStatus = objChannel.StockLocationsRpt("", ReportEnums.StockReport.WarehouseFilter, m_PlantID, False, My.Settings.UserID, m_UserS)
            CType(objChannel, ICommunicationObject).Close()
            ' These columns are marked with MappingType.Hidden, the same mechanism
            ' btnPrintDatatable_Click uses to keep price columns off the printout.
            dtStatus.Columns("LineNo").ColumnMapping = MappingType.Hidden
            dtStatus.Columns("LocationID").ColumnMapping = MappingType.Hidden
            dtStatus.Columns("uomID").ColumnMapping = MappingType.Hidden
            ' CurrencySymbol and Remaining are added only when the service result lacks them, so
            ' the same code works whether or not the server sends them.
            If Not dtStatus.Columns.Contains("CurrencySymbol") Then
                dtStatus.Columns.Add("CurrencySymbol", GetType(String))
            End If
            dtStatus.Columns("CurrencySymbol").ColumnMapping = MappingType.Hidden
            If Not dtStatus.Columns.Contains("Remaining") Then
                dtStatus.Columns.Add("Remaining", GetType(Integer))
            End If
            ' Before any issue the remaining stock equals the stock; btnSaveUsage_Click later sets
            ' Remaining to Stock − Quantity, for example 40 − 15 = 25.
            For y As Integer = 0 To dtStatus.Rows.Count - 1
                dtStatus.Rows(y)("Remaining") = dtStatus.Rows(y)("Stock")
            Next
            dgp.ItemsSource = dtStatus.DefaultView
            Me.Cursor = Cursors.Arrow
            setLineEditTextPositions()
            findTotalValue()
            Return True

        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            ' A channel that failed is aborted instead of closed, since closing a faulted channel
            ' can itself throw.
            If objChannel IsNot Nothing Then CType(objChannel, ICommunicationObject).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Locations"), ex, False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Contracts are edited on the customer's account page, so a warehouse without a linked
    ''' customer stops here.
    ''' </summary>
    Private Sub btnEditContracts_Click(sender As Object, e As RoutedEventArgs)
        If m_customerID = 0 Then
            MessageBox.Show("No customer has been associated with this warehouse", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If
        Dim mn_p As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim p As New AccountPage("SL", m_customerID)
        mn_p.Navigate(p)
    End Sub

    ''' <summary>
    ''' Imports a CSV file of item, location and quantity lines into a local table; the cursor is
    ''' reset in Finally, which also runs when Exit Sub leaves the Try early.
    ''' </summary>
    Private Sub mnuMnuItemQty_Click(sender As Object, e As RoutedEventArgs)
        Dim sfd As New Microsoft.Win32.OpenFileDialog
        sfd.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
        sfd.FilterIndex = 2

        If sfd.ShowDialog = True Then
            Me.Cursor = Cursors.Wait
            Dim Reader As System.IO.StreamReader
            Try
                Reader = New System.IO.StreamReader(sfd.OpenFile)
                If Reader Is Nothing Then
                    MessageBox.Show("No data loaded ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If
                Dim xx As String
                xx = Reader.ReadToEnd
                Reader.Close()
                Dim pattern As String = ""
                ' With Multiline, ^ and $ match at each line, so only lines with exactly three
                ' comma-separated fields match, for example "A100,BIN1,5" gives item A100,
                ' location BIN1 and quantity 5; with CRLF line ends the carriage return stays in
                ' the third field.
                pattern = "^([^,]*),([^,]*),([^,]*)$"
                If Regex.Matches(xx, pattern, RegexOptions.Multiline).Count = 0 Then
                    MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If
                Dim i As Integer = 0
                Dim part0 As DataTable
                part0 = New DataTable
                part0 = part0.Clone
                part0.Columns.Add("ItemNumber", GetType(String))
                part0.Columns.Add("Location", GetType(String))
                part0.Columns.Add("Quantity", GetType(String))
                ' The fourth, unnamed column receives Groups(4), which the three-group pattern
                ' never fills, so its value is an empty string.
                part0.Columns.Add()
                part0.BeginLoadData()
                For Each m As Match In Regex.Matches(xx, pattern, RegexOptions.Multiline)
                    Dim vals() As Object = {m.Groups(1).Value, m.Groups(2).Value, m.Groups(3).Value, m.Groups(4).Value}
                    part0.LoadDataRow(vals, False)
                Next
                part0.EndLoadData()
                Dim j As Integer
                For i = 0 To part0.Rows.Count - 1
                    For j = 0 To part0.Rows.Count - 1
                        If part0(i)("ItemNumber") = part0.Rows(j)("ItemNumber") And part0(i)("Location") = part0.Rows(j)("Location") Then
                        End If
                    Next
                Next
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Title), ex, False)
            Finally
                Me.Cursor = Cursors.Arrow
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Reloads the customer addresses from the database, shows the invoice address and the default
    ''' ship-to address, and fills the ship-to combo; returns False and logs on failure.
    ''' </summary>
    Private Function loadAddress() As Boolean
        Try
            txtAddress1.Text = ""
            txtAddress2.Text = ""
            dtToAdr = Addresses.loadAddressNoCacheDB(ReportEnums.AddressEntities.Customer, m_customerID)
            ' adrInv and adrShipTo are handed to these helpers, and validateAddresses and
            ' SaveAsPDF later read them as the chosen row indexes into dtToAdr.
            Addresses.ReadType(txtAddress1, dtToAdr, m_CustomerName, True, adrInv, ReportEnums.AddressTypes.SOEInvoice)
            Addresses.ReadTypeDefault(txtAddress2, dtToAdr, m_CustomerName, True, adrShipTo, ReportEnums.AddressTypes.SOEDocument)
            ' lf is held at 0 while the combo's items and selection are set, so
            ' cmbAddressIndexShip_SelectionChanged ignores these programmatic changes.
            lf = 0
            cmbAddressIndexShip.SelectedValuePath = "AddressID"
            cmbAddressIndexShip.ItemsSource = Addresses.ShippingTable(dtToAdr).DefaultView
            If adrShipTo >= 0 Then
                cmbAddressIndexShip.SelectedValue = dtToAdr.Rows(adrShipTo)("AddressID")
            Else
                cmbAddressIndexShip.SelectedIndex = -1
            End If
            lf = 1
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Customer Address"), ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' The combo lists Addresses.ShippingTable rather than dtToAdr itself, so the selected
    ''' AddressID is matched back to a dtToAdr row to get the index used for the ship-to text, the
    ''' PDF and the issue call.
    ''' </summary>
    Private Sub cmbAddressIndexShip_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Return
        Dim drv As DataRowView = e.AddedItems(0)
        For y As Integer = 0 To dtToAdr.Rows.Count - 1
            If dtToAdr.Rows(y)("AddressID") = drv("AddressID") Then
                adrShipTo = y
                Addresses.ReadIndex(txtAddress2, dtToAdr, m_CustomerName, True, adrShipTo)
                Exit For
            End If
        Next
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The dialog works on a copy of the address table; only when it reports an update is the table
    ''' reloaded and the saved address reselected in the combo.
    ''' </summary>
    Private Sub btnModifyShipTo_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If m_customerID = 0 Then Return
        Dim p As New AddressEditWindow
        p.Top = (System.Windows.SystemParameters.PrimaryScreenHeight - p.Height) / 2
        p.Left = (System.Windows.SystemParameters.PrimaryScreenWidth - p.Width) / 2
        p.AdrIndex = adrShipTo
        p.m_AccountID = m_customerID
        p.m_AccountName = m_CustomerName
        p.EntityType = 3
        p.TypeID = 4
        p.dtAddresses = dtToAdr.Copy
        If p.ShowDialog = True Then
            If p.isUpdated Then
                dtToAdr.Clear()
                loadAddress()
                cmbAddressIndexShip.SelectedValue = p.m_AddressID
            End If
        End If
    End Sub

    ''' <summary>
    ''' The invoice address dialog always opens at index 0 and, after an update, reloads the
    ''' customer addresses, which recomputes adrInv.
    ''' </summary>
    Private Sub btnModifyInvoiceTo_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If m_customerID = 0 Then Return
        Dim p As New AddressEditWindow
        p.Top = (System.Windows.SystemParameters.PrimaryScreenHeight - p.Height) / 2
        p.Left = (System.Windows.SystemParameters.PrimaryScreenWidth - p.Width) / 2
        p.AdrIndex = 0
        p.m_AccountID = m_customerID
        p.m_AccountName = m_CustomerName
        p.EntityType = 3
        p.TypeID = 1
        p.dtAddresses = dtToAdr.Copy
        If p.ShowDialog = True Then
            If p.isUpdated Then
                dtToAdr.Clear()
                loadAddress()
            End If
        End If
    End Sub

    ''' <summary>
    ''' After an update only dtCmpAdr is cleared; the next loadCmpAddr finds it empty and copies the
    ''' company addresses from the cache again.
    ''' </summary>
    Private Sub btnModifyCompanyDispatchAddress_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim p As New AddressEditWindow
        p.Top = (System.Windows.SystemParameters.PrimaryScreenHeight - p.Height) / 2
        p.Left = (System.Windows.SystemParameters.PrimaryScreenWidth - p.Width) / 2
        p.AdrIndex = adrSales
        p.m_AccountID = My.Settings.AccountID
        p.m_AccountName = My.Settings.AccountName
        p.EntityType = 1
        p.TypeID = 3
        p.dtAddresses = dtCmpAdr.Copy
        If p.ShowDialog = True Then
            If p.isUpdated Then
                dtCmpAdr.Clear()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marks these events handled so they do not bubble further up the element tree.
    ''' </summary>
    Private Sub cmbPrintAcrobat_SelectionChanged(sender As Object, e As RoutedEventArgs)
        e.Handled = True
    End Sub
    Private Sub NumericPrintCopies_SelectionChanged(sender As Object, e As RoutedEventArgs)
        e.Handled = True
    End Sub
    Private Sub btnValidateAll_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        validateEntries()
    End Sub
    ''' <summary>
    ''' Rechecks every line: the item must exist, the quantity must be a whole number and not above
    ''' Stock, the price must parse as a decimal and the discount must be a percentage; the results
    ''' are kept as column errors that setErrorStatus counts, and the method returns False on any
    ''' error or exception.
    ''' </summary>
    Private Function validateEntries() As Boolean
        Try
            Dim dtHr As New DataTable
            dtHr.MinimumCapacity = 1
            For Each dr As DataRow In dtStatus.Rows
                dr.ClearErrors()
                dtHr = Functions1.ItemHeader(dr("ItemNumber"), False).Copy
                If dtHr.Rows.Count = 0 Then
                    dr.SetColumnError("ItemNumber", "ItemNumber is invalid ")
                End If
                If Not isWholeNumber.valid(dr("Quantity").ToString) And dr("Quantity") > 0 Then
                    dr.SetColumnError("Quantity", "Quantity must be a whole number ")
                End If
                Dim vs As String = dr("UnitPrice").ToString.Trim
                Dim s As Decimal = 0
                If Not verifyDecimal.valid(vs, s) Then
                    dr.SetColumnError("UnitPrice", "UnitPrice must be a value")
                End If
                If Not verifyDecimalPercentage.valid(dr("ItemDiscount").ToString) Then
                    dr.SetColumnError("ItemDiscount", "Discount must be between 0 - 100")
                End If
                ' SetColumnError replaces any earlier message on the same column, so with Stock 10
                ' and Quantity 12 the line reports "Stock Quantity exceeded".
                If dr("Quantity") > dr("Stock") Then
                    dr.SetColumnError("Quantity", "Stock Quantity exceeded ")
                End If
            Next
            dtStatus.AcceptChanges()
            setErrorStatus()
            If dtStatus.HasErrors Then
                Return False
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToValidate(Title), ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Counts error rows per column (item, price, quantity, discount) and writes a summary to the
    ''' status label; k counts rows with any error.
    ''' </summary>
    Private Sub setErrorStatus()

        Dim kk, i, j, k, m, nm, stTranCount As Integer
        Dim qty, price, itm, dis As String
        stTranCount = 0
        k = 0
        i = 0
        kk = 0
        m = 0
        Dim f As Integer = 0
        For j = 0 To (dtStatus.Rows.Count - 1)
            If dtStatus.Rows(j)("Quantity") > 0 Then
                f += 1
            End If
            If dtStatus.Rows(j).HasErrors Then
                k += 1
                If dtStatus.Rows(j)("Quantity") > 0 Then
                    f += 1
                End If
                If dtStatus.Rows(j).GetColumnError("ItemNumber") > "" Then
                    i += 1
                End If

                If dtStatus.Rows(j).GetColumnError("UnitPrice") > "" Then
                    kk += 1
                End If
                If dtStatus.Rows(j).GetColumnError("Quantity") > "" Then
                    m += 1
                End If
                If dtStatus.Rows(j).GetColumnError("ItemDiscount") > "" Then
                    nm += 1
                End If
            End If
        Next
        dis = ""
        qty = ""
        price = ""
        itm = ""
        If nm > 0 Then
            dis = "   Discount: " + nm.ToString
        End If
        If m > 0 Then
            qty = "  Quantity: " + m.ToString
        End If
        If kk > 0 Then
            price = "  Prices: " + kk.ToString
        End If
        If i > 0 Then
            itm = "  Invalid Items: " + i.ToString
        End If
        ' With errors the label reads, for example, "Records Validated: 8  Errors:   Quantity: 2".
        lblStatus.Text = "Records Validated: " + dtStatus.Rows.Count.ToString + "  Errors: " + itm + price + qty + dis
        ' With no errors f is the number of lines with a positive quantity: 8 lines of which 3
        ' have quantities give "Records Validated: 3 of 8".
        If k = 0 Then
            lblStatus.Text = "Records Validated: " + f.ToString + " of " + dtStatus.Rows.Count.ToString
        End If
    End Sub
    ''' <summary>
    ''' Issues the entered quantities as a consignment sale; every check runs before anything is
    ''' sent, and the PDF, e-mail and document log follow only after the server accepts the issue.
    ''' </summary>
    Private Sub btnSaveUsage_Click(sender As Object, e As RoutedEventArgs)
        If dtStatus.Rows.Count = 0 Then
            Return
        End If
        Dim filepath1, file As String
        Dim rw As String = MessageBox.Show("Issue Stock ? ", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        Dim qtyRecords, rst, nullPrices As Integer
        If rw = vbOK Then
            If m_customerID = 0 Then
                MessageBox.Show("No customer has been associated with this warehouse", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If
            If Not validateEntries() Then
                Return
            End If
            If Not validateAddresses() Then
                Return
            End If
            Try
                ' nullPrices counts lines with a positive quantity and price 0, and qtyRecords
                ' sums all quantities; lines with 0, 0, 0 give "No Issue Records found".
                For y As Integer = 0 To dtStatus.Rows.Count - 1
                    If dtStatus.Rows(y)("Quantity") > 0 AndAlso dtStatus.Rows(y)("UnitPrice") = 0 Then
                        nullPrices += 1
                    End If
                    qtyRecords += dtStatus.Rows(y)("Quantity")
                Next
                If nullPrices > 0 Then
                    MessageBox.Show("Sale Prices needed", Title, MessageBoxButton.OK)
                    Return
                End If
                If qtyRecords = 0 Then
                    MessageBox.Show("No Issue Records found", Title, MessageBoxButton.OK)
                    Return
                End If
                Try
                    Dim objChannel As ICompany = ChannelFactoryC.CreateChannel
                    ' If no order ID can be obtained the method returns before any line is
                    ' changed.
                    SalesOrderID = objChannel.oeGetOrderID(My.Settings.AccountID, My.Settings.UserID, m_UserS)
                    CType(objChannel, ICommunicationObject).Close()
                Catch ex As Exception
                    Dim message As String = Title + " , Error  - unable to create new sales ref "
                    ErrorLog.WriteMsg(message, ex, False)
                    Return
                End Try
                For x As Integer = 0 To dtStatus.Rows.Count - 1
                    If dtStatus.Rows(x)("Quantity") > 0 Then
                        ' The line number is the order ID followed by the 1-based row position as
                        ' text: order "5012" and row index 2 give "50123".
                        dtStatus.Rows(x)("LineNo") = SalesOrderID.ToString & (x + 1).ToString
                    End If
                    '  remaining stock calc
                    dtStatus.Rows(x)("Remaining") = dtStatus.Rows(x)("Stock") - dtStatus.Rows(x)("Quantity")
                Next
                dtStatus.AcceptChanges()
                dtPrint.Clear()

                ' The snapshot is rebuilt after the stamping, so the server and the PDF both
                ' receive the stamped LineNo and Remaining values.
                dtPrint = getFilteredTableForDocuments.Copy
                dtPrint.AcceptChanges()

                Dim objChannel0 As ISales = ChannelFactoryS.CreateChannel
                ' adrShipTo was checked by validateAddresses above, so the ship-to row exists
                ' here.
                rst = objChannel0.consIssue(dtPrint, SalesOrderID.ToString, txtReference.Text, m_customerID, 8, 5, dtToAdr.Rows(adrShipTo)("AddressID"), m_PlantID, My.Settings.UserID, m_UserS)
                CType(objChannel0, ICommunicationObject).Close()
                ' The code treats 0 as a server failure and 5 as insufficient stock; any other
                ' value counts as saved. After a failure the stamped LineNo, Remaining and
                ' SalesOrderID stay in place.
                If rst = 0 Then
                    lblStatus.Text = StringsE.TrnFailedAtServer
                    Return
                End If
                If rst = 5 Then
                    lblStatus.Text = StringsE.TrnFailedAtServer + " - insufficient stock"
                    Return
                End If
                ' Disabling the button stops the same lines being issued twice; loadPlantDetails,
                ' run by refresh, enables it again.
                btnSaveUsage.IsEnabled = False
                lblStatus.Text = Strings1.TransactionSaved()
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToSaveTransaction(Title), ex, False)
                Return
            End Try
        Else
            Return
        End If
        ' This point is reached only after a successful issue, so the PDF is written under the
        ' SalesOrderID assigned by the server.
        file = ""
        filepath1 = ""
        ' If the PDF cannot be written there is no e-mail and no document log entry.
        If Not SaveAsPDF() Then
            Return
        End If

        file = lblPDFfilename.Text
        filepath1 = filePath
        If chkAlwaysEmail.IsChecked Then
            emailUsingProgressBar()
        End If
        ' The log entry records the file name from lblPDFfilename, which SaveAsPDF sets, and the
        ' folder it was written to.
        UpdateFunctions.UpdateDocumentsLog(file, filepath1, DocumentEnums.DocumentTypes.ConsignmentStockIssue(), DocumentEnums.DocumentSource.ConsignmentStockIssue(), m_customerID)

    End Sub
    ''' <summary>
    ''' Resets every line's discount to 0 and reloads the list price for lines whose PriceType is
    ''' not "Contract"; under Option Compare Text this check ignores case, so "contract" is also
    ''' kept.
    ''' </summary>
    Private Sub getSalePrices(m_PriceTypeID As Integer)
        For y As Integer = 0 To dtStatus.Rows.Count - 1
            dtStatus.Rows(y)("ItemDiscount") = 0
            If dtStatus.Rows(y)("PriceType") <> "Contract" Then
                getItemSalePrices(y, dtStatus.Rows(y)("ItemNumber"), m_PriceTypeID)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Takes the first price row the operations service returns for the item and price type and
    ''' converts it by m_ConversionRate, for example 20.00 × 0.9 = 18.00; with no rows the line is
    ''' left unchanged, and errors are logged.
    ''' </summary>
    Private Sub getItemSalePrices(i As Integer, ItemNumber As String, m_PriceTypeID As Integer)
        Try
            Dim dt As New DataTable
            Dim dat1 As New Binding
            Dim objChannel As IOperations = ChannelFactoryOp.CreateChannel
            dt = objChannel.SalePricesLoad(ItemNumber, 0, m_PriceTypeID, My.Settings.UserID, m_UserS).Tables(0).Copy
            CType(objChannel, ICommunicationObject).Close()

            If dt.Rows.Count > 0 Then
                dtStatus.Rows(i)("PriceType") = dt.Rows(0)("PriceType")
                dtStatus.Rows(i)("UnitPrice") = dt.Rows(0)("UnitPrice") * m_ConversionRate
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Item Prices"), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Copies company addresses from the cache only when dtCmpAdr is empty, but looks up the sales
    ''' address index on every call.
    ''' </summary>
    Private Sub loadCmpAddr()
        If dtCmpAdr.Rows.Count = 0 Then
            dtCmpAdr = AttributeCache.CompanyAddresses.Copy
        End If
        adrSales = Addresses.getIndex(dtCmpAdr, ReportEnums.AddressTypes.SOEOrder)
    End Sub
    ''' <summary>
    ''' Checks in a fixed order: company sales address, customer invoice address, customer ship-to
    ''' address, then the e-mail addresses through eMailSend(False); the first failure shows its
    ''' message and returns False.
    ''' </summary>
    Private Function validateAddresses() As Boolean
        loadCmpAddr()
        If adrSales = -1 Then
            MessageBox.Show(Addresses.FromAddressNoFound(ReportEnums.AddressTypes.SOEOrder), Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        If adrInv = -1 Then
            MessageBox.Show(Addresses.ToAddressNoFound(m_CustomerName, ReportEnums.AddressTypes.SOEInvoice), Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        If adrShipTo = -1 Then
            MessageBox.Show(Addresses.ToAddressNoFound(m_CustomerName, ReportEnums.AddressTypes.SOEDocument), Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        Return eMailSend(False)
    End Function
    ''' <summary>
    ''' Builds the snapshot only when none exists, so a PDF made after issuing reuses the stamped
    ''' rows; before issuing the file is named with the preview text in SalesOrderID.
    ''' </summary>
    Private Sub btnPDF_Click(sender As Object, e As RoutedEventArgs)
        If Not validateAddresses() Then
            Return
        End If
        If dtPrint.Rows.Count = 0 Then
            dtPrint = getFilteredTableForDocuments().Copy
        End If
        SaveAsPDF()
    End Sub
    ''' <summary>
    ''' Builds the PDF note page by page: a header box with the company name and address, the
    ''' document title block, a warehouse (ship-to) box and an invoice box, then a line table that
    ''' breaks across pages, a closing warehouse and customer line, and footers on every page; it
    ''' returns False after logging any error.
    ''' </summary>
    Private Function SaveAsPDF() As Boolean
        Try

            ' The file name is the standard form of the customer name, an underscore and
            ' SalesOrderID.
            Dim s1 As String = Strings2.StandardFileName(m_CustomerName) & "_" & SalesOrderID
            Dim pdfDoc As New Obmevel.PDF.Document

            pdfDoc.Options.Compress = True
            pdfDoc.Options.Encode = True
            pdfDoc.Info.Title = "External Warehouse Usage Note"
            pdfDoc.Info.Author = My.Settings.AccountName
            pdfDoc.Info.Creator = My.Settings.AccountName
            Dim headerStyle As New Obmevel.Drawing.Layout.Style
            headerStyle.Font = New System.Drawing.Font("Arial", 14, System.Drawing.FontStyle.Regular)
            headerStyle.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            Dim pageHeaderStyle As New Obmevel.Drawing.Layout.Style
            pageHeaderStyle.Font = New System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Regular)
            pageHeaderStyle.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            Dim bodyStyle As New Obmevel.Drawing.Layout.Style
            bodyStyle.Font = New System.Drawing.Font("Arial", 7)
            bodyStyle.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim italicStyle As New Obmevel.Drawing.Layout.Style
            italicStyle.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Italic)
            italicStyle.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim footerStyle As New Obmevel.Drawing.Layout.Style
            footerStyle.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular)
            footerStyle.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            Dim tbl As Obmevel.Drawing.Layout.Table.Table = Nothing
            Dim tblRow As Obmevel.Drawing.Layout.Table.Row = Nothing
            Dim tblCell As Obmevel.Drawing.Layout.Table.Cell = Nothing
            Dim tbt As Obmevel.Drawing.Layout.Text.Text = Nothing
            Dim pdfp As Obmevel.PDF.Page = pdfDoc.Pages.AddPage
            pdfp.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(250, 250, 250))
            pdfp.Graphics.Pen = New System.Drawing.Pen(System.Drawing.Color.Gray)
            pdfp.Graphics.DrawRoundRect(20, 25, 570, 200, 5, 5)
            tbt = New Obmevel.Drawing.Layout.Text.Text
            tbt.Style = headerStyle
            tbt.AddContent(Title & vbCr)
            Dim dt1 As Byte() = AttributeCache.CompanyLogo
            ' The logo is drawn only when the cache holds image bytes.
            If Not dt1 Is Nothing Then
                Dim sout1 As New System.IO.MemoryStream(dt1)
                sout1.Position = 0
                Dim img1 As System.Drawing.Image = System.Drawing.Image.FromStream(sout1)
                pdfp.Graphics.DrawImage(img1, 100, 385, 50, img1.Width, img1.Height)
            End If
            tbt.Style = pageHeaderStyle
            tbt.AddContent(vbCr)
            tbt.AddContent(vbCr)
            tbt.AddContent(My.Settings.AccountName, pageHeaderStyle)
            tbt.AddContent(vbCr)
            tbt.Style = bodyStyle
            tbt.AddContent(Addresses.AddressString(dtCmpAdr, "", adrSales, False))
            tbt.AddContent(vbCr)
            tbt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
            tbt.Width = 570
            tbt.Measure(pdfp.Graphics)
            tbt.Left = 30
            tbt.Top = 50
            tbt.Draw(pdfp.Graphics)

            pdfp.Graphics.Font = New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Bold)
            pdfp.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            pdfp.Graphics.DrawString(30, 180, "Warehouse Stock Issue")
            pdfp.Graphics.Font = New System.Drawing.Font("Arial", 7)
            pdfp.Graphics.DrawString(30, 200, "Customer  Ref: " & txtReference.Text)
            pdfp.Graphics.DrawString(312, 200, "Sales No: " & SalesOrderID)
            pdfp.Graphics.DrawString(30, 210, "Date: " & Now.ToString(settings.getDisplayDateformat()))
            pdfp.Graphics.DrawString(312, 210, "Status: " & lblStatus.Text)
            pdfp.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Gray)
            ' The two address boxes each start at y 225 and are 115 high, so they end at 340, and
            ' the first table page starts just below them at 342.5.
            pdfp.Graphics.DrawRoundRect(20, 225, 287.5, 115, 5, 5)
            tbt = New Obmevel.Drawing.Layout.Text.Text
            tbt.Interval = 2
            tbt.Style = bodyStyle
            tbt.AddContent("Warehouse Location:", italicStyle)
            tbt.AddContent(vbCr)
            tbt.AddContent(Addresses.AddressString(dtToAdr, m_CustomerName, adrShipTo, False), bodyStyle)
            tbt.AddContent(vbCr)
            tbt.Width = 280
            tbt.Measure(pdfp.Graphics)
            tbt.Left = 30
            tbt.Top = 230
            tbt.Spacings.Bottom = 10
            tbt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
            tbt.Draw(pdfp.Graphics)

            pdfp.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Gray)
            pdfp.Graphics.DrawRoundRect(307.5, 225, 282.5, 115, 5, 5)
            tbt = New Obmevel.Drawing.Layout.Text.Text
            tbt.Interval = 2
            tbt.Style = bodyStyle
            tbt.AddContent(lblInvoiceAdr.Text & "  (" & m_customerID.ToString & ")", italicStyle)
            tbt.AddContent(vbCr)
            tbt.AddContent(Addresses.AddressString(dtToAdr, m_CustomerName, adrInv, False), bodyStyle)
            tbt.AddContent(vbCr)
            tbt.Spacings.Bottom = 10
            tbt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
            tbt.Width = 280
            tbt.Measure(pdfp.Graphics)
            tbt.Left = 312.5
            tbt.Top = 230
            tbt.Draw(pdfp.Graphics)
            Dim firstDraw As Boolean = True
            Dim pageHeight As Single = pdfp.Height
            Dim rt As Boolean = True
            ' The Contract No column is added to the header and every row only when at least one
            ' snapshot line has a contract number.
            Dim hh As Boolean = hasPrintContractNo()
            Dim x As Integer = 0
            Dim priceType As String = ""
            For i As Integer = 0 To dtPrint.Rows.Count - 1
                ' rt is True when a new table with a header row must be started: on the first line
                ' and after each page break.
                If rt Then
                    tbl = New Obmevel.Drawing.Layout.Table.Table
                    tbl.Borders = New Obmevel.Drawing.Layout.Borders(0.5, System.Drawing.Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    tbl.CellPaddings = New Obmevel.Drawing.Layout.Paddings(5)
                    tbl.CellBorders = New Obmevel.Drawing.Layout.Borders(0.5, System.Drawing.Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    tbl.Left = 20
                    If firstDraw Then
                        tbl.Top = 342.5
                        firstDraw = False
                    Else
                        tbl.Top = 45
                    End If
                    tblRow = tbl.AddRow()
                    tblCell = tblRow.AddCell()
                    tblCell.WidthPercentage = 9
                    tblCell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    tbt = tblCell.AddText
                    tbt.Style = bodyStyle
                    tbt.AddContent("ItemNumber")
                    tblCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    tblCell = tblRow.AddCell()
                    tblCell.WidthPercentage = 15
                    tblCell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    tbt = tblCell.AddText
                    tbt.Style = bodyStyle
                    tbt.AddContent("Description")
                    tblCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    tblCell = tblRow.AddCell()
                    tblCell.WidthPercentage = 6
                    tblCell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    tbt = tblCell.AddText
                    tbt.Style = bodyStyle
                    tbt.AddContent("Unit")
                    tblCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    If hh Then
                        tblCell = tblRow.AddCell()
                        tblCell.WidthPercentage = 7
                        tblCell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                        tbt = tblCell.AddText
                        tbt.Style = bodyStyle
                        tbt.AddContent("Contract No")
                        tblCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    End If
                    tblCell = tblRow.AddCell()
                    tblCell.WidthPercentage = 6
                    tblCell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    tbt = tblCell.AddText
                    tbt.Style = bodyStyle
                    tbt.AddContent("Stock")
                    tblCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    tblCell = tblRow.AddCell()
                    tblCell.WidthPercentage = 6
                    tblCell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    tbt = tblCell.AddText
                    tbt.Style = bodyStyle
                    tbt.AddContent("Issued")
                    tblCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    tblCell = tblRow.AddCell()
                    tblCell.WidthPercentage = 6
                    tblCell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    tbt = tblCell.AddText
                    tbt.Style = bodyStyle
                    tbt.AddContent("Remaining")
                    tblCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    rt = False
                End If
                tblRow = tbl.AddRow()
                tblCell = tblRow.AddCell()
                tblCell.WidthPercentage = 9
                tblCell.BackColor = System.Drawing.Color.White
                tbt = tblCell.AddText
                tbt.Style = bodyStyle
                tbt.AddContent(dtPrint.Rows(i)("ItemNumber"))
                tbt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                tblCell = tblRow.AddCell()
                tblCell.WidthPercentage = 15
                tblCell.BackColor = System.Drawing.Color.White
                tbt = tblCell.AddText
                tbt.Style = bodyStyle
                tbt.AddContent(dtPrint.Rows(i)("Description"))
                tbt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                tblCell = tblRow.AddCell()
                tblCell.WidthPercentage = 6
                tblCell.BackColor = System.Drawing.Color.White
                tbt = tblCell.AddText
                tbt.Style = bodyStyle
                tbt.AddContent(dtPrint.Rows(i)("Unit"))
                tbt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                If hh Then
                    tblCell = tblRow.AddCell()
                    tblCell.WidthPercentage = 7
                    tblCell.BackColor = System.Drawing.Color.White
                    tbt = tblCell.AddText
                    tbt.Style = bodyStyle
                    tbt.AddContent(dtPrint.Rows(i)("ContractNo"))
                    tbt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
                End If

                tblCell = tblRow.AddCell()
                tblCell.WidthPercentage = 6
                tblCell.BackColor = System.Drawing.Color.White
                tbt = tblCell.AddText
                tbt.Style = bodyStyle
                tbt.AddContent(dtPrint.Rows(i)("Stock").ToString)
                tbt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center

                tblCell = tblRow.AddCell()
                tblCell.WidthPercentage = 6
                tblCell.BackColor = System.Drawing.Color.White
                tbt = tblCell.AddText
                tbt.Style = bodyStyle
                tbt.AddContent(dtPrint.Rows(i)("Quantity").ToString)
                tbt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center

                tblCell = tblRow.AddCell()
                tblCell.WidthPercentage = 6
                tblCell.BackColor = System.Drawing.Color.White
                tbt = tblCell.AddText
                tbt.Style = bodyStyle
                tbt.AddContent(dtPrint.Rows(i)("Remaining").ToString)
                tbt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center

                tbl.DropLayout()
                tbl.Width = 570
                ' After every added row the table is laid out again at width 570 and measured, so
                ' Height includes that row.
                tbl.Measure(pdfp.Graphics)
                ' When the table would come within 50 units of the page bottom the last row is
                ' removed, the table is drawn, a new page is started and i is decreased so the
                ' same line is added again as the first row of the next page's table. For example,
                ' with a page height of 792, a table at Top 342.5 measuring 410 ends at 752.5, and
                ' 752.5 + 50 exceeds 792.
                If tbl.Top + tbl.Height + 50 > pageHeight Then
                    i = i - 1
                    tbl.Rows.Remove((tbl.Rows.Size - 1))

                    tbl.DropLayout()
                    tbl.Width = 570
                    tbl.Measure(pdfp.Graphics)
                    tbl.Draw(pdfp.Graphics)
                    pdfp = pdfDoc.Pages.AddPage

                    rt = True
                    pdfFunctions.StandardHeaderContinuation(tbt, Title, "", pdfp)
                End If
            Next
            ' tt is the y position of the closing lines: 350 with no lines, otherwise 5 below the
            ' table; when fewer than 80 units remain before the page bottom they go to a new page
            ' at y 50.
            Dim tt As Integer
            If dtPrint.Rows.Count = 0 Then
                tt = 350
            Else
                tbl.Draw(pdfp.Graphics)
                tt = tbl.Top + tbl.Height + 5
            End If
            If tt + 80 > pageHeight Then
                pdfp = pdfDoc.Pages.AddPage
                tt = 50
                pdfFunctions.StandardHeaderContinuation(tbt, Title, "", pdfp)
            End If
            pdfp.Graphics.Font = New System.Drawing.Font("Arial", 7)
            pdfp.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            pdfp.Graphics.DrawString(25, tt, "Warehouse: " & txtAccountID.Text)
            pdfp.Graphics.DrawString(25, tt + 10, "Customer: " & txtCustomerName.Text)
            x = 0
            ' Footers are added last because they need the final page count y; x counts from 1, so
            ' the pages are numbered 1 to y.
            Dim y As Integer = pdfDoc.Pages.Content.Size
            While x < y
                pdfp = pdfDoc.Pages.Content(x)
                x += 1
                pdfFunctions.StandFooter(tbt, x, y, pdfp, dtPrint.Rows.Count)
                pdfp.Graphics.Flush()
            End While
            ' FileMode.Create overwrites an existing file of the same name, so saving another
            ' preview PDF replaces the previous one.
            fullPath = filePath & "\" & s1 & ".pdf"
            Dim myStream1 As System.IO.Stream
            myStream1 = New System.IO.FileStream(fullPath, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            pdfDoc.Generate(myStream1)
            ' btnSaveUsage_Click reads this label for the document log entry.
            lblPDFfilename.Text = s1 & ".pdf"
            myStream1.Close()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToGenerateDocument(Title), ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns True on the first snapshot line with a non-empty contract number; an empty snapshot
    ''' gives False.
    ''' </summary>
    Private Function hasPrintContractNo() As Boolean
        For x As Integer = 0 To dtPrint.Rows.Count - 1
            If dtPrint.Rows(x)("ContractNo") <> "" Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' With the check box unchecked this is a full copy of dtStatus; checked, it clones the schema
    ''' and imports only lines with a positive quantity, so quantities 0, 2, 0, 7, 1 give 3 rows.
    ''' </summary>
    Private Function getFilteredTableForDocuments() As DataTable
        Dim dtx As New DataTable
        If Not chkPrintIssuedStockOnly1.IsChecked Then
            dtx = dtStatus.Copy
        Else
            dtx = dtStatus.Clone
            For Each dr As DataRow In dtStatus.Rows
                If dr("Quantity") > 0 Then
                    dtx.ImportRow(dr)
                End If
            Next
        End If
        Return dtx
    End Function
    ''' <summary>
    ''' Marking Backspace handled stops the key from routing further up, where it could trigger back
    ''' navigation.
    ''' </summary>
    Private Sub BackKey_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Back Then
            e.Handled = True

        End If
    End Sub
    ''' <summary>
    ''' Unloaded also fires when the page is left with KeepAlive set, so the settings are saved on
    ''' every navigation away.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        saveKeys()
    End Sub
    ''' <summary>
    ''' Writes the folder and both check box states as strings that Page_Loaded reads back; when the
    ''' page's key is missing the key chain under Software is created first, and any registry error
    ''' is swallowed so unloading is not interrupted.
    ''' </summary>
    Private Sub saveKeys()
        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)
            If Not regKey Is Nothing Then
                regKey.SetValue("filepath", filePath)
                regKey.SetValue("email", chkAlwaysEmail.IsChecked.ToString)
                regKey.SetValue("printissuedstock", chkPrintIssuedStockOnly1.IsChecked.ToString)
                regKey.Close()
            Else
                Dim key, key1, key2 As Microsoft.Win32.RegistryKey
                key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                key1 = key.CreateSubKey("Beltevex")
                key2 = key1.CreateSubKey(Name)
                key2.SetValue("filepath", filePath)
                key2.SetValue("email", chkAlwaysEmail.IsChecked.ToString)
                key2.SetValue("printissuedstock", chkPrintIssuedStockOnly1.IsChecked.ToString)
                key2.Close()
                key1.Close()
                key.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
