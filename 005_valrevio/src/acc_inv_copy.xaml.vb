' Shows one posted sales or purchase invoice, and from it can print a bad-debt slip, write a PDF
' copy and post the unpaid remainder as a bad debt. loadOrderLines fetches a data set from the
' accounts service and converts its amounts into the invoice currency in place. It then fills the
' header fields, totals, tax codes, address boxes and the line grid. The clipboard, Excel,
' printout, PDF and posting all read from that data set and the fields it set. The ledger code
' "SL" or "PL" picks customer or supplier behaviour throughout, and Option Compare Text makes
' those string tests case-insensitive. Settings for decimals, print, tax reversal and the PDF
' folder are read from the current user's registry on first load and written back on unload.
Option Compare Text
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Printing
Imports gartara
Imports pelrirex
Imports mireto
Imports System.ServiceModel
Imports System.Drawing.Printing
Imports Obmevel.Drawing
Imports Obmevel.Drawing.Layout.Text
Imports Obmevel.Drawing.Layout.Table
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports System.Windows.Shapes

Public Class InvoiceCopyPage

    ''' <summary>
    ''' Invoice key sent to the service by loadOrderLines; a value of 0 is replaced by -1 before the
    ''' call.
    ''' </summary>
    Private m_InvoiceID As Integer
    Private m_Ledger As String
    Private m_AccountID As Integer
    Private m_AccountName As String
    Private m_InvoiceNo As String
    Private InvoiceDate As DateTime

    ''' <summary>
    ''' Reset to zero by BeginPrint at the start of each print run.
    ''' </summary>
    Private lp As Integer
    Private pc As Integer
    Private pt As Integer

    ''' <summary>
    ''' Symbol of the invoice's own currency, taken from the header row; it prefixes every converted
    ''' amount shown on screen and in the PDFs.
    ''' </summary>
    Private m_CurrencySymbol As String
    Private m_CurrencyID As Integer
    ''' <summary>
    ''' Company address table, filled from AttributeCache only while it has no rows, so repeated
    ''' prints and PDFs reuse the first fill.
    ''' </summary>
    Private dtcmpAdr As New DataTable
    Private dtToAdr As New DataTable
    ''' <summary>
    ''' Address indexes start at -1, meaning not found; printGetData refuses to print while
    ''' adrCMPInv stays -1.
    ''' </summary>
    Private adrTo As Integer = -1
    Private adrFr As Integer = -1
    Private adrCMPInv As Integer = -1
    Private shipMethod As String
    Private ShipAddressID As Integer
    ''' <summary>
    ''' Rate from base currency to the invoice currency. It starts at 1 so amounts stay unchanged
    ''' until setInvoiceHeader reads ConversionRate from the header row. Multiplying converts base
    ''' to invoice currency, and dividing converts back.
    ''' </summary>
    Private m_jrnlConversionRate As Decimal = 1
    ''' <summary>
    ''' Whole days from the invoice date to now, recomputed by statBarSettings and reused by the
    ''' printout, both PDFs and the bad-debt posting.
    ''' </summary>
    Private m_InvoiceDays As Integer
    ''' <summary>
    ''' Decimal count and matching format string, kept in step by setDecimalPoints: 2 with "N2" when
    ''' chkDecimals is checked, otherwise 4 with "N4".
    ''' </summary>
    Private decimalsInv As Integer = 2
    Private strRoundDec As String = "N2"
    ''' <summary>
    ''' Mode from the constructor; setMode treats 0 as view only and 2 as posting, and any other
    ''' value leaves the XAML defaults.
    ''' </summary>
    Private m_DisplayMode As Integer = 0
    ''' <summary>
    ''' filePath is the PDF folder, saved to the registry. fullPath is the last PDF written, which
    ''' the open-PDF handlers launch.
    ''' </summary>
    Private filePath As String = String.Empty
    Private fullPath As String = String.Empty
    ''' <summary>
    ''' Issue numbers of the sales lines joined newest first, built in loadOrderLines and printed as
    ''' "Shipments" on the customer PDF.
    ''' </summary>
    Private shipNoCumulativeStr As String = String.Empty
    ''' <summary>
    ''' Unpaid amount in the invoice currency, which is the header's Remaining times the rate.
    ''' PostBadDebt refuses to post when it is zero or less.
    ''' </summary>
    Private m_Remaining As Decimal
    Private m_OriginalAmount As Decimal
    ''' <summary>
    ''' Copy of m_Remaining taken in setInvoiceTotals; PrintPage uses it for the Remaining Value
    ''' row.
    ''' </summary>
    Private m_RemainingForPrint As Decimal
    ''' <summary>
    ''' Tax reversed by the last bad-debt posting, in the invoice currency; it stays 0 until
    ''' BadDebtDB runs with reversal on.
    ''' </summary>
    Private m_taxReversed As Decimal
    ''' <summary>
    ''' Data set from the service. Table 0 holds invoice lines, table 1 the single header row, table
    ''' 2 tax code rows and table 3 the ship-to address. Each load replaces it as a whole.
    ''' </summary>
    Private ds As New DataSet
    ''' <summary>
    ''' True when the invoice currency differs from the currency in settings; it adds the foreign
    ''' column to the printout.
    ''' </summary>
    Private m_multiCurrency As Boolean = False
    ''' <summary>
    ''' Set by loadOrderLines from the header's dsAddress field: 1 or 0 for sales, the raw value for
    ''' purchases.
    ''' </summary>
    Private m_dsLine As Integer

    ''' <summary>
    ''' DisplayMode is applied at once through setMode, before the page loads any data, so the
    ''' posting controls are already in the right state when Page_Loaded runs.
    ''' </summary>
    Public Sub New(ByVal InvoiceID As Integer, ByVal Ledger As String, ByVal DisplayMode As Integer)
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        m_InvoiceID = InvoiceID
        m_Ledger = Ledger
        lblShipmentCharges.Text = CLabels.ShipCharge
        lblShipMethod.Text = CLabels.ShipMethod
        lblInvoiceAdr.Text = CLabels.InvoiceToAddress
        lblShippingAdr.Text = CLabels.ShipToAddress
        m_DisplayMode = DisplayMode

        setMode(DisplayMode)

    End Sub

    ''' <summary>
    ''' Runs the full load only on first display. The navigation handlers set KeepAlive True, so
    ''' when the user comes back this same instance is shown again with its fields intact, and
    ''' nothing is fetched twice. Errors in the settings read or the load are logged through
    ''' ErrorLog rather than thrown.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            setMainHeader()
            If KeepAlive = False Then
                ' One registry key per page name and ledger, so the sales and purchase versions
                ' keep separate settings. The key is opened writable; if it does not exist,
                ' nothing is read and defaults apply.
                Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Me.Name + m_Ledger, True)

                If Not key Is Nothing Then

                    filePath = key.GetValue("filepath", "")
                    ' saveKeys writes these as "True"/"False" strings, while the defaults here are
                    ' integers; Convert.ToBoolean accepts both, so 0 gives False and 1 gives True.
                    chkPrint1.IsChecked = Convert.ToBoolean(key.GetValue("print", 0)) 'save print chkbox as an integer
                    chkDecimals.IsChecked = Convert.ToBoolean(key.GetValue("decimals", 1))
                    chkReversetaxonBadDebt.IsChecked = Convert.ToBoolean(key.GetValue("baddebttax", 1))

                    key.Close()

                End If

                ' The decimal format must be set before loadOrderLines, because the load writes
                ' formatted amounts into the totals, tax codes and grid.
                setDecimalPoints()
                loadOrderLines()

                ' With no saved folder, the default document path for this page title is used.
                ' setMainHeader has already set Title, so the path can depend on the ledger.
                If filePath.Length = 0 Then
                    filePath = filepaths.DocumentPath(Title)
                End If
                lblpdfFilepath.Text = filePath
                statBarSettings()
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Marking the event handled stops the date change from bubbling to any parent selection
    ''' handler.
    ''' </summary>
    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Mode 0 hides the journal number, tax-reversal box and posting toolbar, and squeezes grid
    ''' rows 6 and 7 of dg2 to close the gap. Mode 2 shows them together with the post separator.
    ''' </summary>
    Private Sub setMode(ByVal payMode As Integer)
        If payMode = 0 Then
            lblTransactionNo.Visibility = Windows.Visibility.Collapsed
            txtJournalNo.Visibility = Windows.Visibility.Collapsed
            chkReversetaxonBadDebt.Visibility = Windows.Visibility.Collapsed
            dg2.RowDefinitions(6).MinHeight = 0
            dg2.RowDefinitions(7).MinHeight = 8
            rectPay2.Visibility = Windows.Visibility.Collapsed
            toolbarPay1.Visibility = Windows.Visibility.Collapsed
        ElseIf payMode = 2 Then
            lblTransactionNo.Visibility = Windows.Visibility.Visible
            txtJournalNo.Visibility = Windows.Visibility.Visible
            sepPost.Visibility = Windows.Visibility.Visible
            chkReversetaxonBadDebt.Visibility = Windows.Visibility.Visible
            toolbarPay1.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Re-fetches everything from the service rather than reformatting, because loadOrderLines
    ''' multiplies amounts in ds by the rate in place; a fresh fetch starts from unconverted values.
    ''' It also clears the journal number and re-enables posting.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        setDecimalPoints()
        loadOrderLines()
        statBarSettings()
        ' Math.Abs(0) gives "0", so the journal field shows zero until a new posting returns a
        ' journal number.
        txtJournalNo.Text = Math.Abs(0).ToString
        txtJournalNo.Foreground = Brushes.DarkBlue
        btnPost.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Only "SL" and "PL" set a title; any other ledger leaves Title and WindowTitle as the XAML
    ''' sets them.
    ''' </summary>
    Private Sub setMainHeader()
        If m_Ledger = "SL" Then
            Title = "Sales Journal Invoice Record"
            WindowTitle = "Sales Journal Invoice Record"
        ElseIf m_Ledger = "PL" Then
            Title = "Purchase Journal Invoice Record"
            WindowTitle = "Purchase Journal Invoice Record"
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the account line and the invoice number/date lines from runs, clearing the inlines
    ''' first so repeated calls do not append. It needs the fields set by setInvoiceHeader, so
    ''' callers run it after loadOrderLines.
    ''' </summary>
    Private Sub statBarSettings()
        Dim txtYellow As New Run(m_AccountName)
        txtYellow.Foreground = Brushes.Black
        Dim txtYellow2 As New Run("  (" + m_AccountID.ToString + ")")
        txtYellow2.Foreground = Brushes.Black
        txtAccount.Inlines.Clear()
        txtAccount.Inlines.Add(txtYellow)
        txtAccount.Inlines.Add(txtYellow2)
        Dim txtYellow4 As New Run("Invoice No: ")
        txtYellow4.Foreground = Brushes.Gray
        Dim txtYellow5 As New Run(m_InvoiceNo)
        txtYellow5.Foreground = Brushes.Blue
        Dim txtYellow6 As New Run("Date: ")
        txtYellow6.Foreground = Brushes.Gray
        Dim txtYellow7 As New Run(InvoiceDate.ToString(getDisplayDateformat))
        txtYellow7.Foreground = Brushes.Black
        Dim txtYellow8 As New Run("   Days: ")
        txtYellow8.Foreground = Brushes.Gray
        ' TimeSpan.Days truncates: an invoice dated 9 days and 20 hours ago gives 9.
        m_InvoiceDays = Now.Subtract(InvoiceDate).Days
        Dim txtYellow9 As New Run(m_InvoiceDays.ToString)
        txtYellow9.Foreground = Brushes.Black
        txtInvoiceDate1.Inlines.Clear()
        txtInvoiceNo1.Inlines.Clear()
        txtInvoiceNo1.Inlines.Add(txtYellow4)
        txtInvoiceNo1.Inlines.Add(txtYellow5)
        txtInvoiceDate1.Inlines.Add(txtYellow6)
        txtInvoiceDate1.Inlines.Add(txtYellow7)
        txtInvoiceDate1.Inlines.Add(txtYellow8)
        txtInvoiceDate1.Inlines.Add(txtYellow9)
    End Sub

    ''' <summary>
    ''' Returns to the previous page when there is one; opened with no history, it goes to the
    ''' dashboard instead.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            NavigationService.GetNavigationService(Me).Navigate(New DashboardPage)
        End If
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    ''' <summary>
    ''' Opens the accounts index of the manual as a non-modal window, so the page stays usable.
    ''' </summary>
    Private Sub getHelpFile()

        Dim wnd As New ManualWindow(UserManual.AccountsIndex, WindowTitle)
        wnd.WindowStartupLocation = WindowStartupLocation.CenterScreen
        wnd.Show()

    End Sub

    ''' <summary>
    ''' KeepAlive is set before navigating so the page survives and Page_Loaded skips the reload on
    ''' return. The dark red colour marks the link as visited.
    ''' </summary>
    Private Sub MouseUp_NavAccountNo(sender As Object, e As MouseButtonEventArgs)
        KeepAlive = True
        NavigationService.GetNavigationService(Me).Navigate(New AccountPage(m_Ledger, m_AccountID))
        txtAccount.Foreground = Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' Opens the payments report for this invoice, again keeping this page alive for the way back.
    ''' </summary>
    Private Sub MouseUp_NavInvoicePayments(sender As Object, e As MouseButtonEventArgs)
        KeepAlive = True
        NavigationService.GetNavigationService(Me).Navigate(New RptNoDatesPage(ReportEnums.RptNoDates.CustomerInvoicePayments, m_Ledger, m_InvoiceID))
        txtAccount.Foreground = Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' The checkbox caption shows the current choice, so the box reads "2 d" when checked and "4 d"
    ''' when not.
    ''' </summary>
    Private Sub setDecimalPoints()
        If chkDecimals.IsChecked = True Then
            chkDecimals.Content = "2 d"
            decimalsInv = 2
            strRoundDec = "N2"
        Else
            chkDecimals.Content = "4 d"
            decimalsInv = 4
            strRoundDec = "N4"
        End If
    End Sub

    ''' <summary>
    ''' Changing decimals reloads the data rather than reformatting, for the same in-place
    ''' conversion reason as btnRefresh_Click, and then redraws the status text.
    ''' </summary>
    Private Sub chkDecimals_Click(sender As Object, e As RoutedEventArgs)
        setDecimalPoints()
        loadOrderLines()
        statBarSettings()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Maps the ledger to the report source used on every ledger posting in BadDebtDB. For a ledger
    ''' other than "PL" or "SL", the function's implicit return value stays 0.
    ''' </summary>
    Private Function getSourceID() As Integer

        If m_Ledger = "PL" Then
            getSourceID = ReportEnums.Source.Supplier
        ElseIf m_Ledger = "SL" Then
            getSourceID = ReportEnums.Source.Customer
        End If

    End Function

    ''' <summary>
    ''' Copies the line table as text; the True argument to SetDataObject keeps the data on the
    ''' clipboard after the application exits.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Clipboard.SetDataObject(TableToString(ds.Tables(0), True), True)
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim expData As New ExcelPrintData
        expData.CopyToExcel(ds.Tables(0), "")
    End Sub

    ''' <summary>
    ''' Makes sure the company addresses are loaded and finds their invoice address. It returns
    ''' False, after a message, when none exists, and stdprint then prints nothing.
    ''' </summary>
    Private Function printGetData() As Boolean

        If dtcmpAdr.Rows.Count = 0 Then
            dtcmpAdr = AttributeCache.CompanyAddresses
        End If

        adrCMPInv = Addresses.getIndex(dtcmpAdr, ReportEnums.AddressTypes.InvoiceAddress)
        If adrCMPInv = -1 Then
            MessageBox.Show("Company accounts address not found.", Strings1.DocumentSetup, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Header text for the other party on the printout: supplier or customer by ledger, and an
    ''' empty string for any other ledger.
    ''' </summary>
    Private Function getEntityType() As String

        getEntityType = ""

        If m_Ledger = "PL" Then

            getEntityType = Strings1.EntityHeaderSupplier

        ElseIf m_Ledger = "SL" Then

            getEntityType = Strings1.EntityHeaderCustomer

        End If

    End Function

    ''' <summary>
    ''' Checks for at least one installed printer before the preview is built, so the preview dialog
    ''' is never shown with nothing to print to.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        If PrinterSettings.InstalledPrinters.Count <= 0 Then
            MsgBox("No installed printers found", MsgBoxStyle.OkOnly, Title)
            Exit Sub
        End If
        stdprint()
    End Sub

    Private Sub stdprint()

        If Not printGetData() Then
            Exit Sub
        End If
        setdgvPreview_Print()
    End Sub

    ''' <summary>
    ''' Builds a PrintDocument wired to BeginPrint and PrintPage, and shows it in a preview at 65%
    ''' of the primary screen. The preview renders the pages by raising those events, and Print
    ''' raises them again, so both runs start from BeginPrint.
    ''' </summary>
    Private Sub setdgvPreview_Print()

        Try

            Dim pd As New PrintDocument
            AddHandler pd.PrintPage, AddressOf PrintPage
            AddHandler pd.BeginPrint, AddressOf BeginPrint

            Dim ppvw As New VR.PrintPreview.EnhancedPrintPreviewDialog()
            ppvw.Width = Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65
            ppvw.Height = Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65
            ppvw.PrintPreviewControl.Zoom = 1

            pd.DocumentName = Title
            pd.DefaultPageSettings.Landscape = False
            pd.PrinterSettings.Copies = 1

            ppvw.Document = pd

            ' Only an OK result from the preview sends the document to the printer; closing the
            ' dialog any other way prints nothing.
            Dim result As System.Windows.Forms.DialogResult = ppvw.ShowDialog()
            If result = System.Windows.Forms.DialogResult.OK Then
                pd.Print()
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Title), ex, False)
        End Try

    End Sub

    Private Sub BeginPrint(ByVal sender As Object, ByVal e As PrintEventArgs)
        ' Initialize the page count to zero, starting the document over.
        lp = 0
        pc = 0
        pt = 0
    End Sub

    ''' <summary>
    ''' Draws the whole slip on one page, top to bottom, advancing topmargin by font heights after
    ''' each block. HasMorePages is never set, so the document always ends after this page. Amounts
    ''' come from fields filled by loadOrderLines and, after a posting, by BadDebtDB.
    ''' </summary>
    Private Sub PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        Try
            Dim fnt1 As New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Regular)
            Dim fnt3 As New System.Drawing.Font("Arial", 10)
            Dim fnt2 As New System.Drawing.Font("Arial", 8)
            Dim fnt6 As New System.Drawing.Font("Arial", 8)
            Dim fnt4 As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Italic)
            Dim fnt5 As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Bold)
            Dim leftmargin As Integer = e.MarginBounds.Left
            Dim topmargin As Single = e.MarginBounds.Top
            Dim fntHt1 As Single = fnt6.GetHeight(e.Graphics)
            Dim fntHt2 As Single = fnt2.GetHeight(e.Graphics)
            Dim fntHt3 As Single = fnt3.GetHeight(e.Graphics)

            Dim startY As Single = 35
            Dim NextY2 As Single = fntHt3

            Dim addrLineHeight As Single = fntHt1 * 8
            Dim sf As New System.Drawing.StringFormat()
            sf.Trimming = System.Drawing.StringTrimming.EllipsisCharacter
            Dim rightAlign As System.Drawing.StringFormat = New System.Drawing.StringFormat
            rightAlign.Alignment = System.Drawing.StringAlignment.Far

            ' Horizontal centre of the margin box. For margins at 100 and 750 it is 425, and the
            ' logo then starts at 535.
            Dim centerMargin1 As Single = (e.MarginBounds.Right - e.MarginBounds.Left) / 2
            centerMargin1 = centerMargin1 + e.MarginBounds.Left
            Dim centerMargin2 As Single = centerMargin1 + 110


            Dim byt As Byte()

            ' The logo bytes are decoded from a memory stream. The image is drawn at its own pixel
            ' size, one line above the top margin, right of centre.
            byt = AttributeCache.CompanyLogo
            If byt Is Nothing = False Then
                Dim ms As New IO.MemoryStream(byt)
                ms.Position = 0
                Dim returnImage As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                e.Graphics.DrawImage(returnImage, centerMargin2, topmargin - fntHt3, returnImage.Width, returnImage.Height)
            End If

            topmargin = topmargin + fntHt3

            e.Graphics.DrawString(Title, fnt1, System.Drawing.Brushes.Black, leftmargin, topmargin)

            topmargin = topmargin + fntHt3
            topmargin = topmargin + fntHt3

            e.Graphics.DrawString("Bad Debt Entry", fnt6, System.Drawing.Brushes.Black, leftmargin, topmargin)

            topmargin = topmargin + fntHt1
            topmargin = topmargin + fntHt3
            topmargin = topmargin + fntHt1

            e.Graphics.DrawString(My.Settings.AccountName, fnt3, System.Drawing.Brushes.Black, leftmargin, topmargin)

            topmargin = topmargin + fntHt3

            e.Graphics.DrawString(Addresses.AddressString(dtcmpAdr, "", adrCMPInv, True), fnt6, System.Drawing.Brushes.Black, leftmargin, topmargin)

            ' Skips as many 8-point lines as AddressLinesInString gives, so the next block starts
            ' below the printed address.
            topmargin = topmargin + fntHt1 * AddressLinesInString
            topmargin = topmargin + fntHt1

            Dim p1 As New System.Drawing.Point(e.MarginBounds.Left, topmargin)
            Dim p3 As New System.Drawing.Point(e.MarginBounds.Right, topmargin)
            Dim blackPen As New System.Drawing.Pen(System.Drawing.Brushes.Black, 1)
            e.Graphics.DrawLine(blackPen, p1, p3)


            topmargin = topmargin + fntHt1
            e.Graphics.DrawString(getEntityType() + " (" + m_AccountID.ToString + ")", fnt4, System.Drawing.Brushes.Black, leftmargin, topmargin)
            topmargin = topmargin + fntHt3

            e.Graphics.DrawString(Addresses.AddressString(dtToAdr, m_AccountName, adrTo, True), fnt6, System.Drawing.Brushes.Black, leftmargin, topmargin)

            topmargin = topmargin + fntHt1 * AddressLinesInString

            topmargin = topmargin + fntHt1

            Dim p2 As New System.Drawing.Point(e.MarginBounds.Left, topmargin)
            Dim p4 As New System.Drawing.Point(e.MarginBounds.Right, topmargin)
            e.Graphics.DrawLine(System.Drawing.Pens.Black, p2, p4)
            topmargin = topmargin + fntHt1

            e.Graphics.DrawString("Transaction Date: ", fnt6, System.Drawing.Brushes.Black, leftmargin, topmargin)
            e.Graphics.DrawString(Now.ToString(getDisplayDateformat), fnt6, System.Drawing.Brushes.Black, leftmargin + 150, topmargin)

            topmargin = topmargin + fntHt1 * 2

            e.Graphics.DrawString("Invoice No: ", fnt6, System.Drawing.Brushes.Black, leftmargin, topmargin)
            e.Graphics.DrawString(m_InvoiceNo, fnt6, System.Drawing.Brushes.Black, leftmargin + 150, topmargin)

            topmargin = topmargin + fntHt1 * 2

            e.Graphics.DrawString("Invoice Date: ", fnt6, System.Drawing.Brushes.Black, leftmargin, topmargin)
            e.Graphics.DrawString(InvoiceDate.ToString(getDisplayDateformat), fnt6, System.Drawing.Brushes.Black, leftmargin + 150, topmargin)

            topmargin = topmargin + fntHt1 * 2

            e.Graphics.DrawString("Invoice Days: ", fnt6, System.Drawing.Brushes.Black, leftmargin, topmargin)
            e.Graphics.DrawString(Convert.ToDecimal(m_InvoiceDays).ToString("N0"), fnt6, System.Drawing.Brushes.Black, leftmargin + 150, topmargin)

            topmargin = topmargin + fntHt1 * 2

            ' The foreign column strings stay empty for single-currency invoices, so drawing them
            ' at the +300 column prints nothing.
            Dim foreignTotal As String = ""
            Dim foreignRemaining As String = ""
            Dim foreignBadDebt As String = ""
            Dim foreignTax As String = ""

            If m_multiCurrency = True Then

                e.Graphics.DrawString("Foreign", fnt6, System.Drawing.Brushes.Black, leftmargin, topmargin)
                e.Graphics.DrawString(m_CurrencySymbol + " @ " + m_jrnlConversionRate.ToString("N5"), fnt6, System.Drawing.Brushes.Black, leftmargin + 300, topmargin)

                topmargin = topmargin + fntHt1 * 2
                ' Foreign values are already in the invoice currency, so they are printed without
                ' division. The bad debt shown equals the remaining amount.
                foreignTotal = m_CurrencySymbol + m_OriginalAmount.ToString(strRoundDec)
                foreignRemaining = m_CurrencySymbol + m_Remaining.ToString(strRoundDec)
                foreignBadDebt = m_CurrencySymbol + m_Remaining.ToString(strRoundDec)
                foreignTax = m_CurrencySymbol + Convert.ToDecimal(ds.Tables(1).Rows(0).Item("Tax") * m_jrnlConversionRate).ToString(strRoundDec)
            End If

            e.Graphics.DrawString("Tax:", fnt6, System.Drawing.Brushes.Black, leftmargin, topmargin)
            ' The journal holds Tax in base currency, printed as is here; the foreign column above
            ' multiplies it by the rate.
            e.Graphics.DrawString(My.Settings.CurrencySymbol + (CType(ds.Tables(1).Rows(0).Item("Tax"), Decimal)).ToString(strRoundDec), fnt6, System.Drawing.Brushes.Black, leftmargin + 150, topmargin)
            e.Graphics.DrawString(foreignTax, fnt6, System.Drawing.Brushes.Black, leftmargin + 300, topmargin)

            topmargin = topmargin + fntHt1 * 2

            e.Graphics.DrawString("Original Invoice Value:", fnt6, System.Drawing.Brushes.Black, leftmargin, topmargin)
            ' The base column divides invoice-currency fields by the rate. With a rate of 1.25 and
            ' m_OriginalAmount 250, it prints 200, while the foreign column prints 250.
            e.Graphics.DrawString(My.Settings.CurrencySymbol + (m_OriginalAmount / m_jrnlConversionRate).ToString(strRoundDec), fnt6, System.Drawing.Brushes.Black, leftmargin + 150, topmargin)
            e.Graphics.DrawString(foreignTotal, fnt6, System.Drawing.Brushes.Black, leftmargin + 300, topmargin)

            topmargin = topmargin + fntHt1 * 2
            e.Graphics.DrawString("Remaining Value:", fnt6, System.Drawing.Brushes.Black, leftmargin, topmargin)
            e.Graphics.DrawString(My.Settings.CurrencySymbol + (m_RemainingForPrint / m_jrnlConversionRate).ToString(strRoundDec), fnt6, System.Drawing.Brushes.Black, leftmargin + 150, topmargin)
            e.Graphics.DrawString(foreignRemaining, fnt6, System.Drawing.Brushes.Black, leftmargin + 300, topmargin)

            topmargin = topmargin + fntHt1 * 2

            ' The bad-debt row is drawn in the bold font so it stands out from the other amounts.
            e.Graphics.DrawString("Bad Debt:", fnt5, System.Drawing.Brushes.Black, leftmargin, topmargin)
            e.Graphics.DrawString(My.Settings.CurrencySymbol + (m_Remaining / m_jrnlConversionRate).ToString(strRoundDec), fnt5, System.Drawing.Brushes.Black, leftmargin + 150, topmargin)
            e.Graphics.DrawString(foreignBadDebt, fnt5, System.Drawing.Brushes.Black, leftmargin + 300, topmargin)


            topmargin = topmargin + fntHt1 * 2

            If m_taxReversed > 0 Then
                e.Graphics.DrawString("Tax Reversed:", fnt6, System.Drawing.Brushes.Black, leftmargin, topmargin)
                e.Graphics.DrawString(My.Settings.CurrencySymbol + (m_taxReversed / m_jrnlConversionRate).ToString(strRoundDec), fnt6, System.Drawing.Brushes.Black, leftmargin + 150, topmargin)
                If m_multiCurrency = True Then
                    e.Graphics.DrawString(m_CurrencySymbol + m_taxReversed.ToString(strRoundDec), fnt6, System.Drawing.Brushes.Black, leftmargin + 300, topmargin)
                End If
                topmargin = topmargin + fntHt1 * 2
            End If

            Dim p5 As New System.Drawing.Point(e.MarginBounds.Left, topmargin)
            Dim p6 As New System.Drawing.Point(e.MarginBounds.Right, topmargin)
            e.Graphics.DrawLine(System.Drawing.Pens.Black, p5, p6)

            topmargin = topmargin + fntHt1

            e.Graphics.DrawString("Status:", fnt6, System.Drawing.Brushes.Black, leftmargin, topmargin)

            ' While posting is still possible, the slip is marked as a preview. After PostBadDebt
            ' disables the button, it shows the status label, which then holds the saved message.
            If btnPost.IsEnabled Then
                e.Graphics.DrawString(Strings1.StatusPreview, fnt6, System.Drawing.Brushes.Black, leftmargin + 150, topmargin)
            Else
                e.Graphics.DrawString(lblemailStatus.Text, fnt6, System.Drawing.Brushes.Black, leftmargin + 150, topmargin)
            End If

            topmargin = topmargin + fntHt1 * 2

            e.Graphics.DrawString("Transaction:", fnt6, System.Drawing.Brushes.Black, leftmargin, topmargin)
            e.Graphics.DrawString(txtJournalNo.Text.ToString, fnt6, System.Drawing.Brushes.Black, leftmargin + 150, topmargin)

            ' The footer is always stamped as page 1 of 1, matching the single page drawn here.
            PrintFunctions.printStandardFooter(1, 1, e)

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a supplier invoice copy as a PDF. It draws a title block, the company invoice
    ''' address, the ship-to address and the supplier address, then the line table split over as
    ''' many pages as needed, then totals and notes. Finally it stamps page numbers on every page
    ''' and saves to filePath. It returns False when anything throws, after logging.
    ''' </summary>
    Private Function SupplierPDF() As Boolean

        Try

            ' The file name is the account name, "_s_" and the invoice number; CustomerPDF uses
            ' "_c_", so both copies of one account can share a folder.
            Dim invNoStr As String = StandardFileName(m_AccountName) + "_s_" + Me.m_InvoiceNo.ToString()
            Dim doc As New Obmevel.PDF.Document()

            'The following options will be applied
            'to all output documents created with 'doc' instance.
            doc.Options.Compress = True
            doc.Options.Encode = True

            'Setup document information for preview
            'and for properties of generated PDF file.
            doc.Info.Title = Title
            doc.Info.Author = My.Settings.AccountName
            doc.Info.Creator = My.Settings.AccountName

            'First style: Arial-14-Bold-Black
            Dim s4 As New Layout.Style()
            s4.Font = New System.Drawing.Font("Arial", 14.0F, System.Drawing.FontStyle.Bold)
            s4.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim s41 As New Layout.Style()
            s41.Font = New System.Drawing.Font("Arial", 9.0F, System.Drawing.FontStyle.Regular)
            s41.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            'Second style: Arial-7-Black
            Dim s1 As New Layout.Style()
            s1.Font = New System.Drawing.Font("Arial", 7.0F)
            s1.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            'Arial-7-Bold-Black
            Dim s2 As New Layout.Style()
            s2.Font = New System.Drawing.Font("Arial", 7.0F, System.Drawing.FontStyle.Bold)
            s2.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            'Arial-7-Italic-Black
            Dim s5 As New Layout.Style()
            s5.Font = New System.Drawing.Font("Arial", 7.0F, System.Drawing.FontStyle.Italic)
            s5.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim s3 As New Layout.Style()
            s3.Font = New System.Drawing.Font("Arial", 7.0F, System.Drawing.FontStyle.Regular)
            s3.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim t As Layout.Table.Table = Nothing
            Dim r As Layout.Table.Row = Nothing
            Dim c As Layout.Table.Cell = Nothing
            Dim text As Layout.Text.Text = Nothing

            ' Positions on the page are fixed coordinates; the address boxes below end at y 365,
            ' which is why the first table starts at 367.5.
            Dim pdfPage As Obmevel.PDF.Page = doc.Pages.AddPage()
            pdfPage.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(250, 250, 250))
            pdfPage.Graphics.Pen = New System.Drawing.Pen(System.Drawing.Color.Gray)

            pdfPage.Graphics.Font = New System.Drawing.Font("Arial", 14.0F, System.Drawing.FontStyle.Regular)
            pdfPage.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            pdfPage.Graphics.DrawString(30, 40, Title)

            pdfPage.Graphics.Font = New System.Drawing.Font("Arial", 10.0F, System.Drawing.FontStyle.Regular)
            pdfPage.Graphics.DrawString(30, 95, My.Settings.AccountName)

            pdfPage.Graphics.Font = New System.Drawing.Font("Arial", 7.0F, System.Drawing.FontStyle.Regular)
            pdfPage.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            pdfPage.Graphics.DrawString(30, 120, "Invoice No: " + Me.m_InvoiceNo + "    Date: " + InvoiceDate.ToString(getDisplayDateformat) + "   Days: " + m_InvoiceDays.ToString)

            Dim byt As Byte()

            byt = AttributeCache.CompanyLogo
            If byt Is Nothing = False Then
                Dim ms As New IO.MemoryStream(byt)
                ms.Position = 0
                Dim returnImage As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                pdfPage.Graphics.DrawImage(returnImage, 100, 400, 20, returnImage.Width, returnImage.Height)
            End If


            pdfPage.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(250, 250, 250))
            pdfPage.Graphics.Pen = New System.Drawing.Pen(System.Drawing.Color.Gray)

            ' Left box: the company's own invoice address, drawn in the italic style for the
            ' caption and the plain style for the lines.
            pdfPage.Graphics.DrawRoundRect(20, 135, 285, 115, 5, 5, Obmevel.Drawing.PaintMode.Stroke)

            text = New Layout.Text.Text
            text.Interval = 2
            text.Style = s5
            text.AddContent(lblInvoiceAdr.Text)

            text.Style = s1
            text.AddContent(Constants.vbCr)
            text.AddContent(Addresses.AddressString(dtcmpAdr, My.Settings.AccountName, adrCMPInv, False))
            text.AddContent(Constants.vbCr)

            text.Width = 570
            text.Spacings.Bottom = 10
            text.Measure(pdfPage.Graphics)
            text.Left = 30
            text.Top = 145
            text.Draw(pdfPage.Graphics)


            pdfPage.Graphics.DrawRoundRect(305, 135, 285, 115, 5, 5, Obmevel.Drawing.PaintMode.Stroke)

            text = New Layout.Text.Text
            text.Interval = 2
            text.Style = s5
            text.AddContent(lblShippingAdr.Text)
            text.Style = s1
            text.AddContent(Constants.vbCr)
            ' The Tag holds the ship-to text that loadSupplierAddress or loadCustomerAddress
            ' built, not the box's visible text.
            text.AddContent(txtAddress2.Tag)
            text.AddContent(Constants.vbCr)
            text.Spacings.Bottom = 10
            text.Alignment = Layout.TextAlignment.Left
            text.Width = 260
            text.Measure(pdfPage.Graphics)
            text.Left = 312.5
            text.Top = 145
            text.Draw(pdfPage.Graphics)

            ' Full-width box for the supplier's own address, using the adrTo entry of dtToAdr.
            pdfPage.Graphics.DrawRoundRect(20, 250, 570, 115, 5, 5, Obmevel.Drawing.PaintMode.Stroke)


            'Create new PDF.Text.
            text = New Layout.Text.Text()
            'First we define line interval for text output
            text.Interval = 2
            text.Style = s5
            text.AddContent("Supplier" + " (" + m_AccountID.ToString + ")")
            text.AddContent(Constants.vbCr)

            text.Style = s1
            text.AddContent(Addresses.AddressString(dtToAdr, m_AccountName, adrTo, False))
            text.AddContent(Constants.vbCr)

            text.Spacings.Bottom = 10
            text.Alignment = Layout.TextAlignment.Left
            'Calculate required space for this layout
            text.Width = 570
            text.Left = 30
            text.Top = 260
            text.Measure(pdfPage.Graphics)
            text.Draw(pdfPage.Graphics)


            Dim firstRow As Boolean = True
            Dim pageHeight As Single = pdfPage.Height

            ' Scans every line first so the ContractNo column is added to each table only when at
            ' least one line has a contract number.
            Dim isContractNo As Boolean = False
            Dim i As Integer
            Dim i1 As Integer = 0
            For i = i1 To ds.Tables(0).Rows.Count - 1
                If ds.Tables(0).Rows(i).Item("ContractNo").ToString <> "" Then
                    isContractNo = True
                End If
            Next


            ' Print each line of the invoice.

            Dim tableNew As Boolean = True
            Dim j As Integer = 0
            ' Adds rows one at a time to the current table and measures after each. A table that
            ' no longer fits is closed on the current page, and the loop continues on a new page
            ' with a new table and header row.
            For j = 0 To ds.Tables(0).Rows.Count - 1
                If tableNew Then

                    t = New Layout.Table.Table()
                    t.Borders = New Layout.Borders(0.5F, System.Drawing.Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    t.CellPaddings = New Layout.Paddings(5)
                    t.CellBorders = New Layout.Borders(0.5F, System.Drawing.Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    t.Left = 20
                    ' The first table sits under the address boxes; continuation tables start at y
                    ' 50, below the header that StandardHeaderContinuation draws.
                    If firstRow = True Then
                        t.Top = 367.5
                        firstRow = False
                    Else
                        t.Top = 50
                    End If
                    r = t.AddRow()

                    ' Header row on a light grey background. Column widths are percentages of the
                    ' 570-point table width, and the data cells below repeat the same percentages
                    ' so columns line up.
                    c = r.AddCell()
                    c.WidthPercentage = 9
                    c.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    text = c.AddText()
                    text.Style = s1

                    text.AddContent("ItemNumber")
                    c.VerticalAlignment = Layout.VerticalAlignment.Middle

                    c = r.AddCell()
                    c.WidthPercentage = 15
                    c.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    text = c.AddText()
                    text.Style = s1
                    text.AddContent("Description")
                    c.VerticalAlignment = Layout.VerticalAlignment.Middle


                    If isContractNo = True Then
                        c = r.AddCell()
                        c.WidthPercentage = 8
                        c.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                        text = c.AddText()
                        text.Style = s1
                        text.AddContent("ContractNo")
                        c.VerticalAlignment = Layout.VerticalAlignment.Middle
                    End If

                    c = r.AddCell()
                    c.WidthPercentage = 5
                    c.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    text = c.AddText()
                    text.Style = s1
                    text.AddContent("PO Quantity")
                    c.VerticalAlignment = Layout.VerticalAlignment.Middle


                    c = r.AddCell()
                    c.WidthPercentage = 6
                    c.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    text = c.AddText()
                    text.Style = s1
                    text.AddContent("PO Unit Price")
                    c.VerticalAlignment = Layout.VerticalAlignment.Middle


                    c = r.AddCell()
                    c.WidthPercentage = 6
                    c.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    text = c.AddText()
                    text.Style = s1
                    text.AddContent("PO Unit")
                    c.VerticalAlignment = Layout.VerticalAlignment.Middle

                    c = r.AddCell()
                    c.WidthPercentage = 6
                    c.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    text = c.AddText()
                    text.Style = s1
                    text.AddContent("Line Total")
                    c.VerticalAlignment = Layout.VerticalAlignment.Middle

                    tableNew = False
                End If

                ' One data row per invoice line. Amounts use strRoundDec, and the unit price and
                ' line total were already converted to the invoice currency by loadOrderLines.
                r = t.AddRow

                c = r.AddCell()
                c.WidthPercentage = 9

                c.BackColor = System.Drawing.Color.White

                text = c.AddText()
                text.Style = s1
                text.AddContent(ds.Tables(0).Rows(j).Item("ItemNumber"))
                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                c = r.AddCell()
                c.WidthPercentage = 15

                c.BackColor = System.Drawing.Color.White

                text = c.AddText()
                text.Style = s1
                text.AddContent(ds.Tables(0).Rows(j).Item("Description"))
                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                'Create content cell
                If isContractNo = True Then
                    c = r.AddCell()
                    c.WidthPercentage = 8

                    c.BackColor = System.Drawing.Color.White

                    text = c.AddText()
                    text.Style = s1
                    text.AddContent(ds.Tables(0).Rows(j).Item("ContractNo"))
                    text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center
                End If

                c = r.AddCell()
                c.WidthPercentage = 5

                c.BackColor = System.Drawing.Color.White

                text = c.AddText()
                text.Style = s1
                text.AddContent(Convert.ToDecimal(ds.Tables(0).Rows(j).Item("POQuantity")).ToString(strRoundDec))
                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center

                c = r.AddCell()
                c.WidthPercentage = 6

                c.BackColor = System.Drawing.Color.White

                text = c.AddText()
                text.Style = s1
                text.AddContent(Convert.ToDecimal(ds.Tables(0).Rows(j).Item("POUnitPrice")).ToString(strRoundDec))
                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                c = r.AddCell()
                c.WidthPercentage = 6

                c.BackColor = System.Drawing.Color.White

                text = c.AddText()
                text.Style = s1
                text.AddContent(ds.Tables(0).Rows(j).Item("POUnit"))

                c = r.AddCell()
                c.WidthPercentage = 6

                c.BackColor = System.Drawing.Color.White

                text = c.AddText()
                text.Style = s1
                text.AddContent(Convert.ToDecimal(ds.Tables(0).Rows(j).Item("LineTotal")).ToString(strRoundDec))
                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right


                ' The layout is dropped and recomputed each time so Height includes the row just
                ' added.
                t.DropLayout()
                t.Width = 570
                t.Measure(pdfPage.Graphics)

                ' A table whose bottom comes within 50 points of the page end is split. With a
                ' page height of 800, a table at 367.5 that grows to 400 high ends at 767.5, and
                ' 767.5 + 50 > 800 triggers the break.
                If t.Top + t.Height + 50 > pageHeight Then
                    ' Stepping j back makes the Next revisit this line, so the row removed here is
                    ' rebuilt as the first data row of the next page's table.
                    j = j - 1
                    t.Rows.Remove(t.Rows.Size - 1)
                    t.DropLayout()
                    t.Width = 570
                    t.Measure(pdfPage.Graphics)
                    t.Draw(pdfPage.Graphics)
                    pdfPage = doc.Pages.AddPage()
                    tableNew = True
                    pdfFunctions.StandardHeaderContinuation(text, Title, m_InvoiceNo, pdfPage)
                End If
            Next j

            ' Draws the last table, which the loop built but only draws when a page overflows.
            t.Draw(pdfPage.Graphics)


            ' Totals start 5 points below the table. When fewer than 110 points remain, they move
            ' to a fresh page at y 50.
            Dim nextY As Integer = t.Top + t.Height + 5

            If nextY + 110 > pageHeight Then
                pdfPage = doc.Pages.AddPage()
                nextY = 50
                pdfFunctions.StandardHeaderContinuation(text, Title, m_InvoiceNo, pdfPage)
            End If


            ' Label column for the totals, 80 points wide at 160 points from the right edge. Each
            ' label matches, line for line, a value in the next block.
            text = New Layout.Text.Text
            text.Interval = 2

            text.Style = s1
            text.AddContent("SubTotal:")
            text.AddContent(Constants.vbCr)
            text.AddContent(CLabels.ShipCharge + ":")
            text.AddContent(Constants.vbCr)
            text.AddContent("Tax:")
            text.AddContent(Constants.vbCr)
            text.AddContent("Total:", s1)
            text.AddContent(Constants.vbCr)
            text.AddContent("Remaining:", s2)
            text.AddContent(Constants.vbCr)

            text.Spacings.Bottom = 10
            text.Alignment = Layout.TextAlignment.Left

            text.Width = 80
            text.Measure(pdfPage.Graphics)
            text.Left = pdfPage.Width - 160
            text.Top = nextY
            text.Draw(pdfPage.Graphics)


            ' Values come from the on-screen totals, which setInvoiceTotals already formatted with
            ' the currency symbol. Remaining is rebuilt from m_Remaining.
            text = New Layout.Text.Text
            text.Interval = 2

            text.Style = s1
            text.AddContent(txtNet.Text)

            text.AddContent(Constants.vbCr)
            text.Interval = 2

            text.Style = s1
            text.AddContent(txtShipmentCharges.Text)

            text.AddContent(Constants.vbCr)
            text.AddContent(txtTotalTax.Text)
            text.AddContent(Constants.vbCr)
            text.AddContent(txtTotalInvoiceValue.Text, s1)
            text.AddContent(Constants.vbCr)
            text.AddContent(m_CurrencySymbol + m_Remaining.ToString(strRoundDec), s1)

            ' The right alignment and the Left of pdfPage.Width − 90 keep the values flush against
            ' the labels drawn at pdfPage.Width − 160.
            text.Spacings.Bottom = 10
            text.Alignment = Layout.TextAlignment.Right
            'Calculate required space for this layout
            text.Width = 60
            text.Measure(pdfPage.Graphics)
            text.Left = pdfPage.Width - 90
            text.Top = nextY
            text.Draw(pdfPage.Graphics)

            pdfPage.Graphics.Font = New System.Drawing.Font("Arial", 7.0F, System.Drawing.FontStyle.Regular)
            pdfPage.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            ' Notes at the left of the totals: print time, tax codes, ship method, and the
            ' currency and discount only when they apply.
            pdfPage.Graphics.DrawString(25, nextY, "Date Copy Printed: " + Now.ToString)
            pdfPage.Graphics.DrawString(25, nextY + 10, lblTaxCodesStr.Text + "  " + txtTaxCodesStr.Text)

            Dim newY As Integer

            newY = nextY + 10

            newY = newY + 10
            pdfPage.Graphics.DrawString(25, newY, lblShipMethod.Text + "  " + txtShipMethod.Text)
            If lblCurrency.IsVisible = True Then
                newY = newY + 10
                pdfPage.Graphics.DrawString(25, newY, lblCurrency.Text + "  " + txtCurrency.Text.ToString)
            End If

            ' The discount note appears only when the header's Discount is above zero.
            If ds.Tables(1).Rows(0).Item("Discount") > 0 Then
                newY = newY + 10
                pdfPage.Graphics.DrawString(25, newY, lblDiscount.Text + "  " + txtDiscount.Text)
            End If

            'TERMS AND CONDITIONS
            text = New Layout.Text.Text
            text.Style = s3
            text.Left = 25
            text.Top = nextY + 70
            text.Width = 570
            text.Measure(pdfPage.Graphics)
            text.Draw(pdfPage.Graphics)


            'Print Page Numbers
            j = 0
            ' Runs after all content is placed, because the total page count is only known once
            ' the last page exists. Each page is stamped "j of pageCount" and its graphics flushed
            ' before saving.
            Dim pageCount As Integer = doc.Pages.Content.Size
            While (j < pageCount)
                pdfPage = doc.Pages.Content(j)
                j += 1
                pdfFunctions.StandFooter(text, j, pageCount, pdfPage, ds.Tables(0).Rows.Count)
                pdfPage.Graphics.Flush()
            End While
            lblPDFfilename.Text = invNoStr + ".pdf"

            ' fullPath is stored so the PDF link and open button launch this file.
            fullPath = filePath + "\" + invNoStr + ".pdf"

            ' FileMode.Create replaces an existing file of the same name, so re-running overwrites
            ' the earlier copy.
            Dim fs As New IO.FileStream(fullPath, IO.FileMode.Create, IO.FileAccess.Write)
            doc.Generate(fs)
            fs.Close()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToGenerateDocument(Me.Title), ex, False)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Loads the company address, then writes the customer or supplier PDF by ledger. Unlike
    ''' printGetData, a missing invoice address does not stop it; only an exception does.
    ''' </summary>
    Private Sub btnPDF_Click(sender As Object, e As RoutedEventArgs)

        If Not loadCompanyAddress() Then Exit Sub

        If m_Ledger = "PL" Then
            SupplierPDF()
        ElseIf m_Ledger = "SL" Then
            CustomerPDF()
        End If

    End Sub

    ''' <summary>
    ''' Hover underline for text used as a link; the leave handler below removes it.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim ctl As TextBlock = CType(e.Source, TextBlock)
        ctl.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim ctl As TextBlock = CType(e.Source, TextBlock)
        ctl.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Lets the user choose the PDF folder, starting at the current one when it still exists.
    ''' Cancelling keeps the old folder, and saveKeys stores the choice on unload.
    ''' </summary>
    Private Sub MouseUp_DocumentFilePath(sender As Object, e As MouseButtonEventArgs)

        Dim fd As New System.Windows.Forms.FolderBrowserDialog

        If My.Computer.FileSystem.DirectoryExists(filePath) Then
            fd.SelectedPath = filePath
        End If

        Dim result As Windows.Forms.DialogResult = fd.ShowDialog()

        If result = System.Windows.Forms.DialogResult.OK Then
            filePath = fd.SelectedPath
            lblpdfFilepath.Text = filePath
        End If

    End Sub

    ''' <summary>
    ''' Opens the last written PDF with the program associated with its type, after checking that
    ''' the file exists. Start errors are swallowed.
    ''' </summary>
    Private Sub MouseUp_HyperLinkPDF(sender As Object, e As MouseButtonEventArgs)
        If Not My.Computer.FileSystem.FileExists(fullPath) Then
            MessageBox.Show("File not found", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub

        End If

        Try
            Dim prc As New Process()
            Dim psi As New ProcessStartInfo(fullPath)
            prc.StartInfo = psi
            prc.Start()

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Writes a customer invoice copy as a PDF, laid out like SupplierPDF but with a boxed company
    ''' header, an optional discount column and a discount total. It also adds shipment and order
    ''' numbers and the invoice texts from settings. It returns False when anything throws.
    ''' </summary>
    Private Function CustomerPDF() As Boolean
        Try

            Dim invNoStr As String = StandardFileName(m_AccountName) + "_c_" + Me.m_InvoiceNo.ToString()

            Dim doc As New Obmevel.PDF.Document()
            'The following options will be applied
            'to all output documents created with 'doc' instance.
            doc.Options.Compress = True
            doc.Options.Encode = True

            'Setup document information for preview
            'and for properties of generated PDF file.
            doc.Info.Title = Title
            doc.Info.Author = My.Settings.AccountName
            doc.Info.Creator = My.Settings.AccountName

            'First style: Arial-14-Black
            Dim s4 As New Layout.Style()
            s4.Font = New System.Drawing.Font("Arial", 14.0F, System.Drawing.FontStyle.Regular)
            s4.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim s41 As New Layout.Style()
            s41.Font = New System.Drawing.Font("Arial", 9.0F, System.Drawing.FontStyle.Regular)
            s41.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            'Second style: Arial-7-Black
            Dim s1 As New Layout.Style()
            s1.Font = New System.Drawing.Font("Arial", 7.0F)
            s1.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim s45 As New Layout.Style()
            s45.Font = New System.Drawing.Font("Arial", 7.0F)
            s45.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            'Arial-7-Bold-Black
            Dim s2 As New Layout.Style()
            s2.Font = New System.Drawing.Font("Arial", 7.0F, System.Drawing.FontStyle.Bold)
            s2.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            'Arial-7-Italic-Black
            Dim s5 As New Layout.Style()
            s5.Font = New System.Drawing.Font("Arial", 7.0F, System.Drawing.FontStyle.Italic)
            s5.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim s3 As New Layout.Style()
            s3.Font = New System.Drawing.Font("Arial", 7.0F, System.Drawing.FontStyle.Regular)
            s3.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim t As Layout.Table.Table = Nothing
            Dim r As Layout.Table.Row = Nothing
            Dim c As Layout.Table.Cell = Nothing
            Dim text As Layout.Text.Text = Nothing

            Dim pdfPage As Obmevel.PDF.Page = doc.Pages.AddPage()
            pdfPage.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(250, 250, 250))
            pdfPage.Graphics.Pen = New System.Drawing.Pen(System.Drawing.Color.Gray)
            ' Header box from y 25 to 195; the two address boxes follow at 195 to 310, so the
            ' first table starts at 312.5.
            pdfPage.Graphics.DrawRoundRect(20, 25, 570, 170, 5, 5, Obmevel.Drawing.PaintMode.Stroke)

            text = New Layout.Text.Text
            text.Interval = 2
            text.Style = s4
            ' One text block holds the title in the 14-point style, then the company name in 9
            ' point, then the company invoice address in 7 point, each switched with the style
            ' argument.
            text.AddContent(Title + Constants.vbCr)

            Dim byt As Byte()

            byt = AttributeCache.CompanyLogo
            If byt Is Nothing = False Then
                Dim ms As New IO.MemoryStream(byt)
                ms.Position = 0
                Dim returnImage As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                pdfPage.Graphics.DrawImage(returnImage, 100, 385, 50, returnImage.Width, returnImage.Height)
            End If

            text.AddContent(Constants.vbCr, s41)
            text.AddContent(My.Settings.AccountName + Constants.vbCr, s41)

            text.Style = s1
            text.AddContent(Addresses.AddressString(dtcmpAdr, "", adrCMPInv, False))
            text.Width = 570
            text.Measure(pdfPage.Graphics)
            text.Spacings.Bottom = 10
            text.Left = 30
            text.Top = 50
            text.Draw(pdfPage.Graphics)

            pdfPage.Graphics.Font = New System.Drawing.Font("Arial", 7.0F)
            pdfPage.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            pdfPage.Graphics.Font = New System.Drawing.Font("Arial", 7.0F, System.Drawing.FontStyle.Bold)
            pdfPage.Graphics.DrawString(30, 180, "Date: ")
            pdfPage.Graphics.Font = New System.Drawing.Font("Arial", 7.0F, System.Drawing.FontStyle.Regular)
            ' The date printed beside "Date:" is the print time, not the invoice date; Days is
            ' m_InvoiceDays.
            pdfPage.Graphics.DrawString(60, 180, Now.ToString(getDisplayDateformat) + "          Days: " + m_InvoiceDays.ToString)

            pdfPage.Graphics.Font = New System.Drawing.Font("Arial", 7.0F, System.Drawing.FontStyle.Bold)
            pdfPage.Graphics.DrawString(312, 180, "Invoice No: ")
            pdfPage.Graphics.Font = New System.Drawing.Font("Arial", 7.0F, System.Drawing.FontStyle.Regular)
            pdfPage.Graphics.DrawString(360, 180, m_InvoiceNo)

            ' Left box: the customer's invoice address with the account number in the caption. The
            ' right box holds the ship-to text from txtAddress2.Tag.
            pdfPage.Graphics.DrawRoundRect(20, 195, 282.5, 115, 5, 5, Obmevel.Drawing.PaintMode.Stroke)

            text = New Layout.Text.Text
            text.Interval = 2
            text.Style = s1
            text.AddContent(lblInvoiceAdr.Text + " (" + m_AccountID.ToString + ")", s5)
            text.AddContent(Constants.vbCr)
            text.AddContent(Addresses.AddressString(dtToAdr, m_AccountName, adrTo, False))
            text.AddContent(Constants.vbCr)
            text.Spacings.Bottom = 10
            text.Alignment = Layout.TextAlignment.Left
            text.Width = 280
            text.Measure(pdfPage.Graphics)
            text.Left = 30
            text.Top = 205
            text.Draw(pdfPage.Graphics)

            pdfPage.Graphics.DrawRoundRect(302.5, 195, 287.5, 115, 5, 5, Obmevel.Drawing.PaintMode.Stroke)

            text = New Layout.Text.Text
            text.Interval = 2
            text.Style = s1
            text.AddContent(lblShippingAdr.Text, s5)
            text.AddContent(Constants.vbCr)
            text.AddContent(txtAddress2.Tag, s1)
            text.AddContent(Constants.vbCr)
            text.Spacings.Bottom = 10
            text.Alignment = Layout.TextAlignment.Left
            text.Width = 280
            text.Measure(pdfPage.Graphics)
            text.Left = 312.5
            text.Top = 205
            text.Draw(pdfPage.Graphics)

            Dim firstRow As Boolean = True
            Dim pageHeight As Single = pdfPage.Height

            Dim ContractNo As Boolean = False
            Dim Discount As Boolean = False
            Dim i As Integer
            Dim strYourOrder As String = ""
            Dim strYourOrderNo As String = ""
            Dim strIssueNo As String = ""
            Dim strNoCumulative As String = ""
            Dim discountTotal As Decimal

            Dim i1 As Integer = 0
            ' One pass sets the contract and discount column flags, collects order numbers and
            ' sums the discount before any table is built.
            For i = i1 To ds.Tables(0).Rows.Count - 1
                ' With Option Compare Text, > "" is true for any non-empty contract number.
                If ds.Tables(0).Rows(i).Item("ContractNo") > "" Then
                    ContractNo = True
                End If
                ' Each order number that differs from the previous row's value is put in front of
                ' the list, so "P1" then "P2" gives "P2  P1  ".
                If ds.Tables(0).Rows(i).Item("OrderPO") <> strYourOrderNo Then
                    strYourOrderNo = ds.Tables(0).Rows(i).Item("OrderPO")
                    strYourOrder = strYourOrderNo + "  " + strYourOrder
                End If

                If ds.Tables(0).Rows(i).Item("LineDiscount") > 0 Then
                    Discount = True
                    ' LineDiscount is already a percent (loadOrderLines multiplied it by 100) and
                    ' UnitPrice is already in the invoice currency. So 10% on a unit price of 50
                    ' adds 5.
                    discountTotal = discountTotal + (ds.Tables(0).Rows(i).Item("LineDiscount") * ds.Tables(0).Rows(i).Item("UnitPrice")) / 100
                End If

            Next

            ' Print each line of the invoice.

            Dim tableNew As Boolean = True
            Dim j As Integer = 0
            For j = 0 To ds.Tables(0).Rows.Count - 1
                If tableNew Then
                    t = New Layout.Table.Table()
                    t.Borders = New Layout.Borders(0.5F, System.Drawing.Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    t.CellPaddings = New Layout.Paddings(5)
                    t.CellBorders = New Obmevel.Drawing.Layout.Borders(0.5F, System.Drawing.Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    t.Left = 20
                    If firstRow = True Then
                        ' Continuation tables again start at 50. Breaking uses the same 50-point
                        ' bottom reserve and row re-add as SupplierPDF.
                        t.Top = 312.5
                        firstRow = False
                    Else
                        t.Top = 50
                    End If

                    r = t.AddRow()

                    c = r.AddCell()
                    c.WidthPercentage = 9
                    c.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    text = c.AddText()
                    text.Style = s1
                    text.AddContent("ItemNumber")
                    c.VerticalAlignment = Layout.VerticalAlignment.Middle

                    c = r.AddCell()
                    c.WidthPercentage = 12
                    c.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    text = c.AddText()
                    text.Style = s1
                    text.AddContent("Description")
                    c.VerticalAlignment = Layout.VerticalAlignment.Middle

                    If ContractNo = True Then
                        c = r.AddCell()
                        c.WidthPercentage = 8
                        c.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                        text = c.AddText()
                        text.Style = s1
                        text.AddContent("ContractNo")
                        c.VerticalAlignment = Layout.VerticalAlignment.Middle
                    End If

                    c = r.AddCell()
                    c.WidthPercentage = 5
                    c.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    text = c.AddText()
                    text.Style = s1
                    text.AddContent("Quantity")
                    c.VerticalAlignment = Layout.VerticalAlignment.Middle

                    c = r.AddCell()
                    c.WidthPercentage = 7
                    c.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    text = c.AddText()
                    text.Style = s1
                    text.AddContent("Unit")
                    c.VerticalAlignment = Layout.VerticalAlignment.Middle


                    c = r.AddCell()
                    c.WidthPercentage = 7
                    c.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    text = c.AddText()
                    text.Style = s1
                    text.AddContent("Unit Price")
                    c.VerticalAlignment = Layout.VerticalAlignment.Middle


                    ' The discount % column is added only when some line has a discount, matching
                    ' the Discount flag from the scan.
                    If Discount = True Then
                        c = r.AddCell()
                        c.WidthPercentage = 5
                        c.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                        text = c.AddText()
                        text.Style = s1
                        text.AddContent("Discount %")
                        c.VerticalAlignment = Layout.VerticalAlignment.Middle
                    End If


                    c = r.AddCell()
                    c.WidthPercentage = 7
                    c.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    text = c.AddText()
                    text.Style = s1
                    text.AddContent("Line Total")
                    c.VerticalAlignment = Layout.VerticalAlignment.Middle

                    tableNew = False
                End If

                r = t.AddRow

                c = r.AddCell()
                c.WidthPercentage = 9

                c.BackColor = System.Drawing.Color.White

                text = c.AddText()
                text.Style = s1
                text.AddContent(ds.Tables(0).Rows(j).Item("ItemNumber"))
                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                c = r.AddCell()
                c.WidthPercentage = 12

                c.BackColor = System.Drawing.Color.White

                text = c.AddText()
                text.Style = s1
                text.AddContent(ds.Tables(0).Rows(j).Item("Description"))
                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                'Create content cell
                If ContractNo = True Then
                    c = r.AddCell()
                    c.WidthPercentage = 8

                    c.BackColor = System.Drawing.Color.White

                    text = c.AddText()
                    text.Style = s1
                    text.AddContent(ds.Tables(0).Rows(j).Item("ContractNo"))
                    text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center
                End If

                c = r.AddCell()
                c.WidthPercentage = 5

                c.BackColor = System.Drawing.Color.White

                text = c.AddText()
                text.Style = s1
                ' Quantities are shown with no decimals, whatever strRoundDec says.
                text.AddContent(Convert.ToDecimal(ds.Tables(0).Rows(j).Item("Quantity")).ToString("N0"))
                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center


                c = r.AddCell()
                c.WidthPercentage = 7

                c.BackColor = System.Drawing.Color.White

                text = c.AddText()
                text.Style = s1
                text.AddContent(ds.Tables(0).Rows(j).Item("Unit").ToString)
                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center


                c = r.AddCell()
                c.WidthPercentage = 7

                c.BackColor = System.Drawing.Color.White

                text = c.AddText()
                text.Style = s1
                text.AddContent(Convert.ToDecimal(ds.Tables(0).Rows(j).Item("UnitPrice")).ToString(strRoundDec))
                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                If Discount = True Then
                    c = r.AddCell()
                    c.WidthPercentage = 5
                    c.BackColor = System.Drawing.Color.White
                    text = c.AddText()
                    text.Style = s1
                    text.AddContent(Convert.ToDecimal(ds.Tables(0).Rows(j).Item("LineDiscount")).ToString(strRoundDec))
                    text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right
                End If

                c = r.AddCell()
                c.WidthPercentage = 7

                c.BackColor = System.Drawing.Color.White

                text = c.AddText()
                text.Style = s1
                text.AddContent(Convert.ToDecimal(ds.Tables(0).Rows(j).Item("LineTotal")).ToString(strRoundDec))
                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                t.DropLayout()
                t.Width = 570
                t.Measure(pdfPage.Graphics)

                If t.Top + t.Height + 50 > pageHeight Then
                    ' Stepping back rebuilds the removed row at the top of the next page's table.
                    j = j - 1
                    t.Rows.Remove(t.Rows.Size - 1)
                    t.DropLayout()
                    t.Width = 570
                    t.Measure(pdfPage.Graphics)
                    t.Draw(pdfPage.Graphics)
                    pdfPage = doc.Pages.AddPage()
                    tableNew = True
                    pdfFunctions.StandardHeaderContinuation(text, Title, m_InvoiceNo, pdfPage)

                End If
            Next j

            t.Draw(pdfPage.Graphics)

            Dim nextY As Integer = t.Top + t.Height + 5

            ' The customer totals and notes need 160 points, more than the supplier version's 110,
            ' because of the extra shipment, order and bad-debt notes.
            If nextY + 160 > pageHeight Then
                pdfPage = doc.Pages.AddPage()
                nextY = 50
                pdfFunctions.StandardHeaderContinuation(text, Title, m_InvoiceNo, pdfPage)

            End If

            text = New Layout.Text.Text
            text.Interval = 2
            text.Style = s1
            ' The Discount label is added only with a discount, so the labels here and the values
            ' in the next block stay on matching lines.
            If Discount = True Then
                text.AddContent("Discount:")
                text.AddContent(Constants.vbCr)
            End If

            text.AddContent("SubTotal:")
            text.AddContent(Constants.vbCr)
            text.AddContent(CLabels.ShipCharge + ":")
            text.AddContent(Constants.vbCr)
            text.AddContent("Tax:")
            text.AddContent(Constants.vbCr)
            text.AddContent("Total:", s1)
            text.AddContent(Constants.vbCr)
            text.AddContent("Remaining:", s2)
            text.AddContent(Constants.vbCr)

            text.Spacings.Bottom = 10
            text.Alignment = Layout.TextAlignment.Left
            'Calculate required space for this layout
            text.Width = 70
            text.Measure(pdfPage.Graphics)
            text.Left = pdfPage.Width - 170
            text.Top = nextY
            text.Draw(pdfPage.Graphics)

            text = New Layout.Text.Text
            text.Interval = 2

            text.Style = s1
            If Discount = True Then
                text.AddContent(m_CurrencySymbol + discountTotal.ToString(strRoundDec), s1)
                text.AddContent(Constants.vbCr)
            End If
            text.AddContent(txtNet.Text)
            text.AddContent(Constants.vbCr)
            text.Interval = 2

            text.Style = s1
            text.AddContent(txtShipmentCharges.Text)
            text.AddContent(Constants.vbCr)
            text.AddContent(txtTotalTax.Text)
            text.AddContent(Constants.vbCr)
            text.AddContent(txtTotalInvoiceValue.Text, s1)
            text.AddContent(Constants.vbCr)
            text.AddContent(m_CurrencySymbol + m_Remaining.ToString(strRoundDec), s1)

            text.Spacings.Bottom = 10
            text.Alignment = Layout.TextAlignment.Right
            'Calculate required space for this layout
            text.Width = 70
            text.Measure(pdfPage.Graphics)
            ' Values are right-aligned in 70 points starting 100 from the right, so they end 30
            ' points from the edge, next to labels that start 170 from the edge.
            text.Left = pdfPage.Width - 100
            text.Top = nextY
            text.Draw(pdfPage.Graphics)

            pdfPage.Graphics.Font = New System.Drawing.Font("Arial", 7.0F, System.Drawing.FontStyle.Regular)
            pdfPage.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            pdfPage.Graphics.DrawString(25, nextY, "Date Copy Printed: " + Now.ToString)
            ' Shipments and Your Order No come from the issue and order lists built while loading
            ' and scanning.
            pdfPage.Graphics.DrawString(25, nextY + 10, "Shipments: " + shipNoCumulativeStr)
            pdfPage.Graphics.DrawString(25, nextY + 20, "Your Order No: " + strYourOrder)
            pdfPage.Graphics.DrawString(25, nextY + 30, lblTaxCodesStr.Text + "  " + txtTaxCodesStr.Text)

            Dim newY As Integer = nextY + 30

            ' The bad-debt note follows the on-screen field, visible only when the header had a
            ' bad debt above zero.
            If txtBadDebt.IsVisible = True Then
                newY = newY + 10
                pdfPage.Graphics.DrawString(25, newY, lblBadDebt.Text + "  " + txtBadDebt.Text)
            End If

            newY = newY + 10
            pdfPage.Graphics.DrawString(25, newY, lblShipMethod.Text + "  " + txtShipMethod.Text)
            If lblCurrency.IsVisible = True Then
                newY = newY + 10
                pdfPage.Graphics.DrawString(25, newY, lblCurrency.Text + "  " + txtCurrency.Text)
            End If
            If ds.Tables(1).Rows(0).Item("Discount") > 0 Then
                newY = newY + 10
                pdfPage.Graphics.DrawString(25, newY, lblDiscount.Text + "  " + txtDiscount.Text)
            End If

            'TERMS AND CONDITIONS
            text = New Layout.Text.Text
            ' Terms block: the two invoice texts from settings, separated by a blank line and
            ' placed 70 points below the totals.
            text.Style = s3
            text.Left = 25
            text.Top = nextY + 70
            text.AddContent(My.Settings.SalesInvoiceText)
            text.AddContent(Constants.vbCr)
            text.AddContent(Constants.vbCr)
            text.AddContent(My.Settings.SalesInvoiceText2)
            text.Width = 570
            text.Measure(pdfPage.Graphics)
            text.Draw(pdfPage.Graphics)


            'Print Page Numbers
            j = 0
            ' Page numbers are stamped on every page once the page count is final, as in
            ' SupplierPDF.
            Dim pageCount As Integer = doc.Pages.Content.Size
            While (j < pageCount)
                pdfPage = doc.Pages.Content(j)
                j += 1
                pdfFunctions.StandFooter(text, j, pageCount, pdfPage, ds.Tables(0).Rows.Count)
                pdfPage.Graphics.Flush()
            End While
            lblPDFfilename.Text = invNoStr + ".pdf"

            fullPath = filePath + "\" + invNoStr + ".pdf"

            Dim fs As New IO.FileStream(fullPath, IO.FileMode.Create, IO.FileAccess.Write)
            doc.Generate(fs)
            fs.Close()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToGenerateDocument(Me.Title), ex, False)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Opens the last generated PDF; any failure, including no PDF yet, is swallowed.
    ''' </summary>
    Private Sub btnPDFOpen_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim prc As New Process()
            Dim psi As New ProcessStartInfo(fullPath)
            prc.StartInfo = psi
            prc.Start()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Loads company addresses only if none are cached yet and finds their invoice address. It
    ''' returns False only when that throws.
    ''' </summary>
    Private Function loadCompanyAddress() As Boolean

        Try

            If dtcmpAdr.Rows.Count = 0 Then
                dtcmpAdr = AttributeCache.CompanyAddresses
            End If

            adrCMPInv = Addresses.getIndex(dtcmpAdr, ReportEnums.AddressTypes.InvoiceAddress)

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Company Address"), ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Loads the customer's addresses straight from the database into dtToAdr, shows the invoice
    ''' address in txtAddress1, and builds the ship-to text in txtAddress2.Tag from table 3.
    ''' </summary>
    Private Function loadCustomerAddress() As Boolean

        Try
            dtToAdr = Addresses.loadAddressNoCacheDB(ReportEnums.AddressEntities.Customer, m_AccountID)
            Addresses.ReadType(txtAddress1, dtToAdr, m_AccountName, True, adrTo, ReportEnums.AddressTypes.InvoiceAddress)

            ' The header's dsAddress flag decides whether the ship-to address's own name replaces
            ' the account name; AcceptChanges keeps this from counting as an edit.
            ds.Tables(3).Rows(0).Item("UseName") = ds.Tables(1).Rows(0).Item("dsAddress")
            ds.Tables(3).AcceptChanges()
            Dim ToName As String = m_AccountName
            If ds.Tables(3).Rows(0).Item("UseName") Then
                ToName = ds.Tables(3).Rows(0).Item("Name")
            End If

            ' Shows the ship-to address picked by the header's ShipAddressID in txtAddress2.
            Addresses.ReadAddressID(txtAddress2, ds.Tables(3), m_AccountName, True, 0, ds.Tables(1).Rows(0).Item("ShipAddressID"))

            ' With no ship-to address, the box shows the account name and ship method instead, and
            ' the Tag copies the same text for the PDF.
            If ds.Tables(3).Rows.Count = 0 Then
                txtAddress2.Background = Brushes.White
                Dim sb As New StringBuilder
                sb.AppendLine(m_AccountName)
                sb.AppendLine(txtShipMethod.Text)
                txtAddress2.Text = sb.ToString
                txtAddress2.Tag = txtAddress2.Text
            Else
                txtAddress2.Tag = Addresses.AddressString(ds.Tables(3), ToName, 0, False)
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "To Address"), ex, False)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Supplier version of the address load: supplier addresses fill txtAddress1. The ship-to name
    ''' starts as this company's own account name and may be replaced by a customer's account name
    ''' or the address's own name.
    ''' </summary>
    Private Function loadSupplierAddress() As Boolean

        Try

            ' The Tag is cleared first so a failed load leaves an empty ship-to text in the PDF
            ' rather than a stale one.
            txtAddress2.Tag = ""
            dtToAdr = Addresses.loadAddressNoCacheDB(2, m_AccountID)
            Addresses.ReadType(txtAddress1, dtToAdr, m_AccountName, True, adrTo, ReportEnums.AddressTypes.InvoiceAddress)

            If dtcmpAdr.Rows.Count = 0 Then
                dtcmpAdr = AttributeCache.CompanyAddresses
            End If

            Dim Name As String = My.Settings.AccountName
            ' Any dsAddress above zero turns UseName on for the ship-to row.
            If ds.Tables(1).Rows(0).Item("dsAddress") > 0 Then
                ds.Tables(3).Rows(0).Item("UseName") = True
            End If

            ds.Tables(3).AcceptChanges()

            ' dsAddress 2 takes the name from the account of the customer in table 3's AccountID,
            ' looked up through AccountBalance.
            If ds.Tables(1).Rows(0).Item("dsAddress") = 2 Then
                Dim dt1 As DataTable = Functions1.AccountBalance(ReportEnums.Source.Customer, ds.Tables(3).Rows(0).Item("AccountID"), "")
                Name = dt1.Rows(0).Item("AccountName")
            End If

            If ds.Tables(3).Rows(0).Item("UseName") Then
                Name = ds.Tables(3).Rows(0).Item("Name")
            End If

            Addresses.ReadAddressID(txtAddress2, ds.Tables(3), m_AccountName, True, 0, ds.Tables(1).Rows(0).Item("ShipAddressID"))

            ' With no ship-to row, this company's own name and the ship method fill the box.
            If ds.Tables(3).Rows.Count = 0 Then
                txtAddress2.Background = Brushes.White
                Dim sb As New StringBuilder
                sb.AppendLine(My.Settings.AccountName)
                sb.AppendLine(txtShipMethod.Text)
                txtAddress2.Text = sb.ToString
                txtAddress2.Tag = txtAddress2.Text
            Else
                txtAddress2.Tag = Addresses.AddressString(ds.Tables(3), Name, 0, False)
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "To Address"), ex, False)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Fetches the invoice and prepares it for display. It reads the header first, converts each
    ''' line into the invoice currency and tidies repeated values. It then loads addresses for the
    ''' ledger and fills the currency line, totals, tax codes and grid in that order. Errors are
    ''' logged, not thrown.
    ''' </summary>
    Private Sub loadOrderLines()

        Try

            ' 0 is not sent as an invoice key; it becomes -1 before the call.
            If m_InvoiceID = 0 Then
                m_InvoiceID = -1
            End If

            ' A channel is opened for this one call and closed right after it.
            Dim ch As IAccountsJ = ChannelFactoryAJ.CreateChannel
            ds = ch.sjloadInvoiceLines(m_InvoiceID, m_Ledger, My.Settings.UserID, m_UserS)
            CType(ch, IClientChannel).Close()

            ' WorkOrderID and JobNoID stay in the table for the line links but are hidden, so
            ' populateGrid does not show them.
            If ds.Tables(0).Columns.Contains("WorkOrderID") Then
                ds.Tables(0).Columns("WorkOrderID").ColumnMapping = MappingType.Hidden
            End If
            If ds.Tables(0).Columns.Contains("JobNoID") Then
                ds.Tables(0).Columns("JobNoID").ColumnMapping = MappingType.Hidden
            End If

            ' With no header row, nothing after the fetch runs: fields, totals and grid keep their
            ' earlier contents.
            If ds.Tables(1).Rows.Count = 0 Then
                Exit Sub
            End If

            ' The header must be read first, because the line loop below needs the rate it sets.
            setInvoiceHeader()

            If m_Ledger = "SL" Then
                If ds.Tables(1).Rows(0).Item("dsAddress") Then
                    m_dsLine = 1
                Else
                    m_dsLine = 0
                End If

                Dim line101 As Boolean = False
                Dim line111 As Boolean = False
                Dim line181 As Boolean = False
                Dim strIssueNo As String = ""
                Dim strYourOrderNo As String = ""
                Dim strToday As String = Now.ToShortDateString
                shipNoCumulativeStr = ""
                Dim i As Integer

                Dim i1 As Integer = 0
                For i = i1 To ds.Tables(0).Rows.Count - 1
                    ' The service gives discounts as fractions; ×100 turns 0.1 into 10 for display
                    ' and the PDF.
                    ds.Tables(0).Rows(i).Item("LineDiscount") = Convert.ToDecimal(ds.Tables(0).Rows(i).Item("LineDiscount")) * 100
                    ' Repeated issue numbers on consecutive lines become " - ", and each new one
                    ' goes in front of shipNoCumulativeStr. Issues A, A, B show as A, " - ", B and
                    ' give "B  A  ".
                    If strIssueNo <> ds.Tables(0).Rows(i).Item("IssueNo") Then
                        strIssueNo = ds.Tables(0).Rows(i).Item("IssueNo")
                        shipNoCumulativeStr = strIssueNo + "  " + shipNoCumulativeStr
                    Else
                        ds.Tables(0).Rows(i).Item("IssueNo") = " - "
                    End If
                    If ds.Tables(0).Rows(i).Item("OrderPO") <> "" Then
                        line111 = True
                    End If
                    If ds.Tables(0).Rows(i).Item("LineDiscount") > 0 Then
                        line181 = True
                    End If
                    ' Consecutive repeats of the same order number are blanked to " - " in the
                    ' same way.
                    If strYourOrderNo <> ds.Tables(0).Rows(i).Item("OrderPO") Then
                        strYourOrderNo = ds.Tables(0).Rows(i).Item("OrderPO")
                    Else
                        ds.Tables(0).Rows(i).Item("OrderPO") = " - "
                    End If

                    If ds.Tables(0).Rows(i).Item("ContractNo") <> "" Then
                        line101 = True
                    End If
                    'CHANGE EXCHANGERATES

                    ds.Tables(0).Rows(i).Item("UnitPrice") = ds.Tables(0).Rows(i).Item("UnitPrice") * m_jrnlConversionRate
                    ' Like UnitPrice before it, LineTotal is converted in place from base to the
                    ' invoice currency, so ds now holds invoice-currency values.
                    ds.Tables(0).Rows(i).Item("LineTotal") = ds.Tables(0).Rows(i).Item("LineTotal") * m_jrnlConversionRate

                Next

                ' Columns that no line uses are hidden, so the grid drops them.
                If line111 = False Then
                    ds.Tables(0).Columns("OrderPO").ColumnMapping = MappingType.Hidden
                End If

                If line101 = False Then
                    ds.Tables(0).Columns("ContractNo").ColumnMapping = MappingType.Hidden
                End If

                If line181 = False Then
                    ds.Tables(0).Columns("LineDiscount").ColumnMapping = MappingType.Hidden
                End If

                lblemailStatus.Text = Strings1.RecordsFound(ds.Tables(0).Rows.Count)

                ' Addresses are loaded after the line loop, since they read the header flags in
                ' table 1 and the row in table 3.
                loadCustomerAddress()

                ' The bad-debt field appears only when the header records one, converted like the
                ' other header amounts.
                If ds.Tables(1).Rows(0).Item("BadDebt") > 0 Then
                    lblBadDebt.Visibility = Windows.Visibility.Visible
                    txtBadDebt.Visibility = Windows.Visibility.Visible
                    txtBadDebt.Text = m_CurrencySymbol + Convert.ToDecimal(ds.Tables(1).Rows(0).Item("BadDebt") * m_jrnlConversionRate).ToString(strRoundDec)
                Else
                    lblBadDebt.Visibility = Windows.Visibility.Collapsed
                    txtBadDebt.Visibility = Windows.Visibility.Collapsed
                End If


            ElseIf m_Ledger = "PL" Then

                ' Purchase lines convert POUnitPrice and LineTotal; only ContractNo can be hidden
                ' here.
                m_dsLine = ds.Tables(1).Rows(0).Item("dsAddress")
                Dim line101 As Boolean = False
                Dim i As Integer
                Dim i1 As Integer = 0
                For i = i1 To ds.Tables(0).Rows.Count - 1
                    If ds.Tables(0).Rows(i).Item("ContractNo").ToString <> "" Then
                        line101 = True
                    End If
                    'CHANGE EXCHANGERATES

                    ds.Tables(0).Rows(i).Item("POUnitPrice") = ds.Tables(0).Rows(i).Item("POUnitPrice") * m_jrnlConversionRate
                    ds.Tables(0).Rows(i).Item("LineTotal") = ds.Tables(0).Rows(i).Item("LineTotal") * m_jrnlConversionRate

                Next

                If line101 = False Then
                    ds.Tables(0).Columns("ContractNo").ColumnMapping = MappingType.Hidden
                End If


                ' Purchase invoices never show the bad-debt field.
                loadSupplierAddress()
                lblBadDebt.Visibility = Windows.Visibility.Collapsed
                txtBadDebt.Visibility = Windows.Visibility.Collapsed
            End If

            ' The currency line, totals and tax codes use the header values and rate already
            ' loaded; the grid comes last because it reads the converted lines and column
            ' visibility.
            setForeignCurrencyDisplayMode()
            setInvoiceTotals()
            setTaxCodes()
            populateGrid()

            lblemailStatus.Text = Strings1.RecordsFound(ds.Tables(0).Rows.Count)

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the tax summary text from table 2. Each row goes in front of the text, so the last
    ''' row reads first. The rate is shown as a percent and the tax in the invoice currency.
    ''' </summary>
    Private Sub setTaxCodes()
        txtTaxCodesStr.Text = ""
        Dim i As Integer
        Dim i1 As Integer = 0
        For i = i1 To ds.Tables(2).Rows.Count - 1
            ' For code S, rate 0.2, tax 10 and rate 1, the text gains "S 20.00%  $10.00  " when
            ' the symbol is "$". The format is always two decimals.
            txtTaxCodesStr.Text = ds.Tables(2).Rows(i).Item("TaxCode").ToString + " " + Convert.ToDecimal(ds.Tables(2).Rows(i).Item("TaxRate") * 100).ToString("N2") + "%  " + m_CurrencySymbol + Convert.ToDecimal(ds.Tables(2).Rows(i).Item("Tax") * m_jrnlConversionRate).ToString("N2") + "  " + txtTaxCodesStr.Text
        Next
        If txtTaxCodesStr.Text.Length = 0 Then txtTaxCodesStr.Text = "None"
    End Sub

    ''' <summary>
    ''' Copies header fields into the page's state; statBarSettings, the totals and both PDFs use
    ''' them.
    ''' </summary>
    Private Sub setInvoiceHeader()
        m_AccountID = ds.Tables(1).Rows(0).Item("AccountID")
        m_InvoiceNo = ds.Tables(1).Rows(0).Item("InvoiceNo")
        ShipAddressID = ds.Tables(1).Rows(0).Item("ShipAddressID")
        shipMethod = ds.Tables(1).Rows(0).Item("ShipMethod")
        txtShipMethod.Text = ds.Tables(1).Rows(0).Item("ShipMethod")
        InvoiceDate = ds.Tables(1).Rows(0).Item("InvoiceDate")
        m_AccountName = ds.Tables(1).Rows(0).Item("AccountName")
        m_CurrencySymbol = ds.Tables(1).Rows(0).Item("CurrencySymbol")
        m_jrnlConversionRate = ds.Tables(1).Rows(0).Item("ConversionRate")
        m_CurrencyID = ds.Tables(1).Rows(0).Item("CurrencyID")

        ' An invoice is multi-currency when its currency ID differs from the one in settings.
        If m_CurrencyID <> My.Settings.CurrencyID Then
            m_multiCurrency = True
        Else
            m_multiCurrency = False
        End If

    End Sub


    ''' <summary>
    ''' Every header amount is converted from base to the invoice currency with the current rate and
    ''' format. m_Remaining and m_OriginalAmount keep the unrounded converted values for posting and
    ''' printing.
    ''' </summary>
    Private Sub setInvoiceTotals()
        txtDiscount.Text = m_CurrencySymbol + Convert.ToDecimal(ds.Tables(1).Rows(0).Item("Discount") * m_jrnlConversionRate).ToString(strRoundDec)
        txtNet.Text = m_CurrencySymbol + Convert.ToDecimal(ds.Tables(1).Rows(0).Item("Net") * m_jrnlConversionRate).ToString(strRoundDec)
        txtTotalTax.Text = m_CurrencySymbol + Convert.ToDecimal(ds.Tables(1).Rows(0).Item("Tax") * m_jrnlConversionRate).ToString(strRoundDec)
        txtShipmentCharges.Text = m_CurrencySymbol + Convert.ToDecimal(ds.Tables(1).Rows(0).Item("Shipping") * m_jrnlConversionRate).ToString(strRoundDec)
        txtTotalInvoiceValue.Text = m_CurrencySymbol + Convert.ToDecimal(ds.Tables(1).Rows(0).Item("OriginalAmount") * m_jrnlConversionRate).ToString(strRoundDec)
        txtRemaining.Text = m_CurrencySymbol + Convert.ToDecimal(ds.Tables(1).Rows(0).Item("Remaining") * m_jrnlConversionRate).ToString(strRoundDec)
        m_Remaining = ds.Tables(1).Rows(0).Item("Remaining") * m_jrnlConversionRate
        m_RemainingForPrint = m_Remaining
        m_OriginalAmount = ds.Tables(1).Rows(0).Item("OriginalAmount") * m_jrnlConversionRate
    End Sub

    ''' <summary>
    ''' Multi-currency invoices show the rate to five decimals next to the symbol, for example "€  @
    ''' 1.25000".
    ''' </summary>
    Private Sub setForeignCurrencyDisplayMode()
        If m_multiCurrency = False Then
            txtCurrency.Text = m_CurrencySymbol
        Else
            txtCurrency.Text = m_CurrencySymbol + "  @ " + m_jrnlConversionRate.ToString("N5")
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds grid dg1 from table 0. Row 2 holds headers, row 3 a separator rectangle, and rows 4
    ''' onward one line each. Every column, hidden or not, gets a column definition, so column index
    ''' j in the table is also the grid column.
    ''' </summary>
    Private Sub populateGrid()
        Dim j As Integer
        Dim i As Integer
        dg1.Children.Clear()
        dg1.ColumnDefinitions.Clear()
        dg1.RowDefinitions.Clear()

        ' Add the columns of the invoice.
        Dim Cols As Integer = 0
        Dim i1 As Integer = 0
        ' Description takes the remaining width, LineTotal is at least 95 wide, and all other
        ' columns size to their content.
        For i = i1 To ds.Tables(0).Columns.Count - 1
            If ds.Tables(0).Columns(i).ColumnName = "Description" Then
                Dim colDef As New ColumnDefinition
                colDef.Width = New GridLength(1, GridUnitType.Star)
                dg1.ColumnDefinitions.Add(colDef)
            ElseIf ds.Tables(0).Columns(i).ColumnName = "LineTotal" Then
                Dim colDef As New ColumnDefinition
                colDef.Width = New GridLength(1, GridUnitType.Auto)
                colDef.MinWidth = 95
                dg1.ColumnDefinitions.Add(colDef)
            Else
                Dim colDef As New ColumnDefinition
                colDef.Width = New GridLength(1, GridUnitType.Auto)
                dg1.ColumnDefinitions.Add(colDef)
            End If
        Next

        ' Add the rows of the invoice.
        Dim i2 As Integer = 0
        ' Four extra rows cover the header and separator rows above the data.
        For i = i2 To ds.Tables(0).Rows.Count - 1 + 4
            Dim rowDef As New RowDefinition
            rowDef.Height = New GridLength(1, GridUnitType.Auto)
            dg1.RowDefinitions.Add(rowDef)
        Next

        ' Add the headers
        Dim i3 As Integer = 0
        For i = i3 To ds.Tables(0).Columns.Count - 1
            ' Cols counts every column, hidden ones too, so the separator and row backgrounds span
            ' the whole grid.
            Cols = Cols + 1 'to allow for hidden cols skipped in next line
            If ds.Tables(0).Columns(i).ColumnMapping <> MappingType.Hidden Then
                dg1.Children.Add(getColHeaderTextblock(2, i, setMiddleSpace(ds.Tables(0).Columns(i).ColumnName.ToString), True, ""))
            End If
        Next
        ' A span must be at least 1, so an empty column set still gives Cols 1.
        If Cols = 0 Then Cols = 1

        Dim myRectangle1 As New Rectangle
        myRectangle1.HorizontalAlignment = HorizontalAlignment.Stretch
        myRectangle1.Stroke = Brushes.DarkGray
        myRectangle1.StrokeThickness = 1

        ' Separator rectangle between the headers in row 2 and the first data row in row 4.
        System.Windows.Controls.Grid.SetRow(myRectangle1, 3)
        System.Windows.Controls.Grid.SetColumn(myRectangle1, 0)

        System.Windows.Controls.Grid.SetColumnSpan(myRectangle1, Cols)
        dg1.Children.Add(myRectangle1)

        Dim nextDayStr As String = Now.AddDays(1).ToShortDateString

        ' Add the content.
        Dim i4 As Integer = 0
        For i = i4 To ds.Tables(0).Rows.Count - 1
            ' Even and odd data rows get different backgrounds from RGrid.StackPanel and
            ' RGrid.Border, each spanning Cols columns.
            If i Mod 2 = 0 Then
                dg1.Children.Add(RGrid.StackPanel(4 + i, 0, Cols))
            Else
                dg1.Children.Add(RGrid.Border(4 + i, 0, Cols))
            End If

            Dim i5 As Integer = 0
            For j = i5 To ds.Tables(0).Columns.Count - 1
                ' Cells follow the column: LineNo becomes a link, LineDiscount a right-aligned
                ' percent, a Decimal a right-aligned amount with the currency symbol, an Int32 a
                ' centred whole number, and anything else left-aligned text.
                If ds.Tables(0).Columns(j).ColumnMapping <> MappingType.Hidden Then
                    If ds.Tables(0).Columns(j).ColumnName.ToString = "LineNo" Then
                        dg1.Children.Add(getTextblockJobNoCompletedHyperLink(4 + i, j, ds.Tables(0).Rows(i).Item(j).ToString, i, False))
                    ElseIf ds.Tables(0).Columns(j).ColumnName.ToString = "LineDiscount" Then
                        dg1.Children.Add(RGrid.ContentTextblock(4 + i, j, Convert.ToDecimal(ds.Tables(0).Rows(i).Item(j)).ToString(strRoundDec) + "%", HorizontalAlignment.Right, True))
                    ElseIf ds.Tables(0).Columns(j).DataType.ToString = "System.Decimal" Then
                        dg1.Children.Add(RGrid.ContentTextblock(4 + i, j, m_CurrencySymbol + Convert.ToDecimal(ds.Tables(0).Rows(i).Item(j)).ToString(strRoundDec), HorizontalAlignment.Right, True))
                    ElseIf ds.Tables(0).Columns(j).DataType.ToString = "System.Int32" Then
                        dg1.Children.Add(RGrid.ContentTextblock(4 + i, j, Convert.ToDecimal(ds.Tables(0).Rows(i).Item(j)).ToString("N0"), HorizontalAlignment.Center, True))
                    Else
                        dg1.Children.Add(RGrid.ContentTextblock(4 + i, j, ds.Tables(0).Rows(i).Item(j).ToString, HorizontalAlignment.Left, True))
                    End If
                End If

            Next
        Next

    End Sub

    ''' <summary>
    ''' Link text for a line number. Its Tag holds the data row index, which the click handler uses
    ''' to find that line's hidden JobNoID or WorkOrderID.
    ''' </summary>
    Private Function getTextblockJobNoCompletedHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer, Optional ByVal alignCentre As Boolean = False) As TextBlock
        Dim i As New TextBlock
        i.ToolTip = "View record"

        i.Tag = linkrow
        i.Foreground = Brushes.Blue
        AddHandler i.MouseUp, AddressOf HyperLinkforJobNoCompletedHyperLink_MouseUp
        AddHandler i.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler i.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        i.Text = Text
        i.Margin = New Thickness(5, 3, 10, 3)
        i.HorizontalAlignment = HorizontalAlignment.Left
        i.VerticalAlignment = Windows.VerticalAlignment.Center
        If alignCentre = True Then i.HorizontalAlignment = Windows.HorizontalAlignment.Center

        Grid.SetRow(i, row)
        Grid.SetColumn(i, col)
        Return i
    End Function

    Private Sub TextBlockforHyperLink_MouseEnter(sender As Object, e As MouseEventArgs)
        Dim ctl As TextBlock = CType(e.Source, TextBlock)
        ctl.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub TextBlockforHyperLink_MouseLeave(sender As Object, e As MouseEventArgs)
        Dim ctl As TextBlock = CType(e.Source, TextBlock)
        ctl.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Opens the line's source record: the production item order for purchases, the sales order
    ''' line for sales. KeepAlive keeps this page for the way back.
    ''' </summary>
    Private Sub HyperLinkforJobNoCompletedHyperLink_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Dim ctl As TextBlock = CType(e.Source, TextBlock)
        Dim jobno As Integer = ctl.Tag
        KeepAlive = True
        If m_Ledger = "PL" Then
            NavigationService.GetNavigationService(Me).Navigate(New ProdItemOrderPage(0, ds.Tables(0).Rows(jobno).Item("JobNoID")))
        ElseIf m_Ledger = "SL" Then
            NavigationService.GetNavigationService(Me).Navigate(New SalesOrderLinePage(ds.Tables(0).Rows(jobno).Item("WorkOrderID"), True))
        End If
        ctl.Foreground = Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' Header cells have a wider left margin in column 0 so the first header clears the row
    ''' background's edge.
    ''' </summary>
    Private Function getColHeaderTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, alignleft As Boolean, Tooltip As String) As TextBlock
        Dim i As New TextBlock
        If col = 0 Then
            i.Margin = getMargin(12, 5, 10, 2)
        Else
            i.Margin = getMargin(5, 5, 10, 2)
        End If

        i.Text = Text
        i.ToolTip = Tooltip
        If alignleft Then
            i.HorizontalAlignment = HorizontalAlignment.Left
        Else
            i.HorizontalAlignment = HorizontalAlignment.Right
        End If

        i.VerticalAlignment = Windows.VerticalAlignment.Center
        i.FontSize = 12
        Grid.SetRow(i, row)
        Grid.SetColumn(i, col)
        Return i
    End Function

    ''' <summary>
    ''' Builds a Thickness from the four sides, in left, top, right, bottom order.
    ''' </summary>
    Private Function getMargin(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer) As Thickness
        Dim d1 As New Thickness
        With d1
            .Left = left
            .Right = right
            .Top = top
            .Bottom = bottom
        End With
        Return d1
    End Function

    ''' <summary>
    ''' Marks a text box yellow, with a tooltip, while its text is not a whole number, and restores
    ''' it once it is.
    ''' </summary>
    Private Sub VerifyInteger_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        Dim ctl As TextBox = CType(e.Source, TextBox)
        If Not isWholeNumber.valid(ctl.Text) Then
            ctl.ToolTip = "Entry must be a number"
            ctl.Background = Brushes.Yellow
        Else
            ctl.Background = Brushes.White
            ctl.ToolTip = ""
        End If
    End Sub

    ''' <summary>
    ''' Opens the journal entry whose number is shown in the clicked text block, keeping this page
    ''' alive.
    ''' </summary>
    Private Sub MouseUp_NavJournalNo(sender As Object, e As MouseButtonEventArgs)
        KeepAlive = True
        Dim ctl As TextBlock = CType(e.Source, TextBlock)
        ' The text converts implicitly to Long; after a refresh the text is "0".
        Dim journalno As Long = ctl.Text
        Dim journalPage As New JournalEntryPage(journalno)
        KeepAlive = True
        NavigationService.GetNavigationService(Me).Navigate(journalPage)
        ctl.Foreground = Brushes.DarkRed
    End Sub

    Private Sub btnPost_Click(sender As Object, e As RoutedEventArgs)
        PostBadDebt()
    End Sub

    ''' <summary>
    ''' Asks for confirmation, posts through BadDebtDB, and reads its return value as a status. On
    ''' success it shows the journal number, disables further posting, prints the slip and shows the
    ''' remaining amount as zero.
    ''' </summary>
    Private Sub PostBadDebt()
        ' Nothing is posted when nothing remains unpaid.
        If m_Remaining <= 0 Then Exit Sub

        Dim result As String = MessageBox.Show("Post Invoice as Bad Debt?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        ' MessageBoxResult.Cancel has the value 2, so Cancel stops here.
        If result = 2 Then
            Exit Sub
        End If

        Dim success As Integer = BadDebtDB()

        ' The return value is a code: 1 means user validation failed, any other value of 0 or more
        ' (including 21 from a missing default account) is a failure at the server. Only a
        ' negative value is a success.
        If success = 1 Then lblemailStatus.Text = Strings1.UserValidateFailed : Exit Sub
        If success >= 0 Then lblemailStatus.Text = StringsE.TrnFailedAtServer : Exit Sub

        ' A successful post returns the journal number as a negative value, so Abs gives the
        ' number shown.
        txtJournalNo.Text = Math.Abs(success).ToString
        btnPost.IsEnabled = False
        lblemailStatus.Text = Strings1.TransactionSaved
        ' The journal number and disabled button are set before printing, so the slip shows the
        ' saved status and transaction number.
        stdprint()
        txtRemaining.Text = m_CurrencySymbol + Convert.ToDecimal(0).ToString(strRoundDec)
    End Sub

    ''' <summary>
    ''' Posts the remaining amount as a bad debt in base currency: the debtors account is credited,
    ''' and the account ledger is credited in both currencies. The bad-debt account is debited, with
    ''' tax reversed when chkReversetaxonBadDebt is checked. It returns 21 when a default account
    ''' fails to verify, otherwise the result of posting the records with the tax journal.
    ''' </summary>
    Private Function BadDebtDB() As Integer

        ' Converts the invoice-currency remainder back to base: with 125 remaining at a rate of
        ' 1.25, 100 is posted.
        Dim BadDebtAmt As Decimal = m_Remaining / m_jrnlConversionRate

        Dim strJournal As String = "Invoice " + m_InvoiceNo
        Dim glDef As New glDefault

        ' The same glDef object is used for both checks, and AccountID is read right after each
        ' verify call, so each account is captured before the next check.
        If glDef.verifyBadDebt = False Then Return 21
        Dim BadDebtPL As Integer = glDef.AccountID
        If glDef.verifyDebtors = False Then Return 21
        Dim BadDebtSL As Integer = glDef.AccountID

        Dim glt As New glTransactions
        ' Credits the debtors account in base currency for the full amount.
        glt.addLedgerPostGL(BadDebtSL, BadDebtAmt, "Credit", strJournal, getSourceID, m_AccountID, True, DocumentEnums.glTrnTypes.BadDebt)
        ' The account's own ledger gets both the invoice-currency amount and its base value, with
        ' the rate.
        glt.addLedgerPostExt(m_AccountID, m_Remaining, BadDebtAmt, strJournal, "Credit", DocumentEnums.glTrnTypes.BadDebt, getSourceID, 0, m_jrnlConversionRate)

        Dim dttax As New DataTable

        ' Without tax reversal, the bad-debt account takes the whole base amount and no tax rows
        ' are built, so dttax stays empty.
        If Not chkReversetaxonBadDebt.IsChecked Then
            glt.addLedgerPostGL(BadDebtPL, BadDebtAmt, "Debit", strJournal, getSourceID, m_AccountID, True, DocumentEnums.glTrnTypes.BadDebt)
            glt.addSalesBadDebtPost(BadDebtAmt, m_AccountID, m_InvoiceID, m_InvoiceDays, BadDebtPL, m_CurrencyID, m_jrnlConversionRate, strJournal)
        Else
            glt.addSalesBadDebtPost(BadDebtAmt, m_AccountID, m_InvoiceID, m_InvoiceDays, BadDebtPL, m_CurrencyID, m_jrnlConversionRate, strJournal)
            ' Both amounts are in the invoice currency, so their ratio holds for base values too:
            ' 50 remaining of 200 gives 0.25.
            Dim remainingProportion As Decimal = (m_Remaining / m_OriginalAmount)
            Dim taxReversed As Decimal = getTaxFromTaxJrnl() * remainingProportion

            ' With a tax journal total of 40 and a proportion of 0.25, 10 is taken off the
            ' bad-debt debit: 100 becomes 90.
            BadDebtAmt = BadDebtAmt - taxReversed
            glt.addLedgerPostGL(BadDebtPL, BadDebtAmt, "Debit", strJournal, getSourceID, m_AccountID, True, DocumentEnums.glTrnTypes.BadDebt)

            If taxReversed > 0 Then
                Dim taxTotal As Decimal
                Dim glt2 As New glDefault
                ' The tax account is output tax for sales and input tax for purchases; failing
                ' verification stops with 21 before anything is posted.
                If m_Ledger = "SL" Then
                    If glt2.verifyOutputTax = False Then Return 21
                ElseIf m_Ledger = "PL" Then
                    If glt2.verifyInputTax = False Then Return 21
                End If

                Dim txJrn As New taxForInvoices
                ' The tax table takes its columns from the tax journal schema, so the rows added
                ' below match what the final post expects.
                dttax = txJrn.getTaxJrnTableSchema.Clone
                Dim i As Integer
                Dim i10 As Integer = 0
                For i = i10 To ds.Tables(2).Rows.Count - 1
                    ' Only rows whose rate counts as taxable are reversed.
                    If FunctionsGL.recordTaxable(ds.Tables(2).Rows(i).Item("TaxRate")) Then
                        Dim nr As DataRow = dttax.NewRow

                        ' Taxable is scaled by the remaining proportion and tax is recomputed from
                        ' the rate: taxable 200 at 0.25 gives 50, and 50 × 0.2 is 10 tax.
                        nr.Item("Taxable") = ds.Tables(2).Rows(i).Item("Taxable") * remainingProportion
                        nr.Item("Tax") = nr.Item("Taxable") * ds.Tables(2).Rows(i).Item("TaxRate")
                        taxTotal = taxTotal + nr.Item("Tax")
                        nr.Item("TaxCodeID") = ds.Tables(2).Rows(i).Item("TaxCodeID")
                        nr.Item("LocationCodeID") = ds.Tables(2).Rows(i).Item("LocationCodeID")
                        nr.Item("SourceID") = DocumentEnums.TaxSource.SalesBadDebt
                        nr.Item("TaxRate") = ds.Tables(2).Rows(i).Item("TaxRate")
                        nr.Item("InvoiceID") = m_InvoiceID
                        nr.Item("ConversionRate") = m_jrnlConversionRate
                        nr.Item("CurrencyID") = m_CurrencyID
                        nr.Item("isBase") = True

                        dttax.Rows.Add(nr)
                        dttax.AcceptChanges()
                    End If
                Next
                ' The tax rows, and so taxTotal, are in base currency, as the posting needs.
                ' m_taxReversed holds it in the invoice currency: PrintPage divides it by the rate
                ' for the base column, prints it unconverted in the foreign column, and shows the
                ' line only when it is above zero.
                m_taxReversed = taxTotal * m_jrnlConversionRate
                glt.addLedgerPostGL(glt2.AccountID, taxTotal, "Debit", strJournal, getSourceID, m_AccountID, True, DocumentEnums.glTrnTypes.BadDebt)
            End If
        End If
        ' Posts all ledger entries and the tax rows dated now as a general journal entry;
        ' PostBadDebt reads the returned value as described there.
        Return glt.postRecordsPlusTaxJournal1(dttax, Now, m_AccountID, m_CurrencyID, DocumentEnums.glJournalCategories.GeneralJournal)
    End Function


    ''' <summary>
    ''' Sums the Tax column of table 2; the function's return variable starts at 0, so no tax rows
    ''' give 0.
    ''' </summary>
    Private Function getTaxFromTaxJrnl() As Decimal
        Dim i As Integer
        Dim i11 As Integer = 0
        For i = i11 To ds.Tables(2).Rows.Count - 1
            getTaxFromTaxJrnl = getTaxFromTaxJrnl + ds.Tables(2).Rows(i).Item("Tax")
        Next
    End Function

    ''' <summary>
    ''' Settings are saved whenever the page unloads, including when it navigates away and is kept
    ''' alive.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        saveKeys()
    End Sub

    ''' <summary>
    ''' Writes the checkbox states as "True"/"False" strings and the PDF folder to the page's
    ''' registry key. If the key is missing, the nested keys are created. Any registry error is
    ''' ignored.
    ''' </summary>
    Private Sub saveKeys()
        Try
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Me.Name + m_Ledger, True)

            If Not key Is Nothing Then
                key.SetValue("decimals", chkDecimals.IsChecked.ToString)
                key.SetValue("print", chkPrint1.IsChecked.ToString)
                key.SetValue("baddebttax", chkReversetaxonBadDebt.IsChecked.ToString)
                key.SetValue("filepath", filePath)
                key.Close()
                Exit Sub
            End If

            'key doesn't exist; create & assign key
            Dim key2 As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
            Dim key3 As RegistryKey = key2.CreateSubKey("Beltevex")
            Dim key4 As RegistryKey = key3.CreateSubKey(Me.Name + m_Ledger)
            key4.SetValue("decimals", chkDecimals.IsChecked.ToString)
            key4.SetValue("print", chkPrint1.IsChecked.ToString)
            key4.SetValue("baddebttax", chkReversetaxonBadDebt.IsChecked.ToString)
            key4.SetValue("filepath", filePath)
            key4.Close()

        Catch ex As Exception

        End Try
    End Sub

End Class
