' Shows a customer's pick list and carries it through to shipment. It loads pick lines from the
' service using the account, ship method, address, forward window and create-date filters, and the
' user can then change quantities, locations, lot and serial numbers. Lines are marked picked by
' scanning a LineNo-LocationID key. The page prints a paginated pick list with optional barcodes
' and passes the picked lines to a shipment confirmation dialog. dsRecords holds the shared state:
' table 0 is the pick lines, table 1 the sales order refs, table 2 the ship-to address and table 3
' the account name. The lf flag mutes selection handlers while lists are rebuilt, KeepAlive
' decides whether Page_Loaded reloads, and BeginPrint must reset the print counters before
' PrintPage runs once per page.
Option Compare Text

Imports System.Drawing.Printing
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Navigation
Imports Neodynamic.WinControls.BarcodeProfessional
Imports gartara.serviceDataContracts
Imports VR.PrintPreview
Imports mireto
Imports pelrirex
Imports valrevio.settings
Imports valrevio.ErrorLog
Imports valrevio.PrintFunctions
Imports valrevio.globals1
Imports valrevio.globals2
Imports valrevio.Addresses
Imports valrevio.Strings2
Imports valrevio.Functions1
Imports valrevio.filepaths
Imports valrevio.CLabels

Partial Public Class PickListPage
    Inherits System.Windows.Controls.Page


    ''' <summary>
    ''' Filters from the constructor; loadLines passes all of them to the service, and the ship
    ''' method and address also go to the shipment dialog.
    ''' </summary>
    Private m_AddressID, m_ShipMethodID, m_ForwardWindow As Integer
    ''' <summary>
    ''' Print state shared across PrintPage calls: lp is the index of the next row of the filtered
    ''' print table, pc is the number of pages printed so far, and pt is the total page count worked
    ''' out on the first page. BeginPrint zeroes all three for each print or preview pass.
    ''' </summary>
    Private lp, pc, pt As Integer
    ''' <summary>
    ''' Gate for selection handlers. It is 0 while lines are loaded or a row is removed, so the lv1
    ''' and cmbLinesFilter handlers return at once, and 1 otherwise. As an Integer field it starts
    ''' at 0.
    ''' </summary>
    Private lf As Integer
    ''' <summary>
    ''' Filled from table 3's AccountName on every load. It is used in the status bar and as the
    ''' address name when the address row's UseName is false.
    ''' </summary>
    Private m_Customer As String = String.Empty
    Private m_AccountID As Integer
    ''' <summary>
    ''' Replaced by a detached copy of the service result on every loadLines call. Every handler on
    ''' the page reads and writes its table 0 directly.
    ''' </summary>
    Private dsRecords As New DataSet
    ''' <summary>
    ''' One barcode control reused for every printed row. Its symbology and sizes are set once on a
    ''' fresh load, and PrintPage only changes Code before each draw.
    ''' </summary>
    Private BarcodeProfessional1 As New BarcodeProfessional
    ''' <summary>
    ''' Status images that statBarSettings initialises once. Each row's Ship column holds bmpOK when
    ''' the row is picked and bmpNotPosted otherwise.
    ''' </summary>
    Private bmpOK As New BitmapImage
    Private bmpNotPosted As New BitmapImage
    ''' <summary>
    ''' Sent to the service in loadLines. Only the Refresh button sets it True; the constructor and
    ''' a successful serialisation set it back to False.
    ''' </summary>
    Dim m_refresh As Boolean = False
    ''' <summary>
    ''' Create-date range passed to the service with every load.
    ''' </summary>
    Private glCreateDateFilter As glData = Nothing
    ''' <summary>
    ''' Kept so that Page_UnLoaded removes the handler from the same service object it was added to.
    ''' </summary>
    Dim m_navigationService As NavigationService

    ''' <summary>
    ''' Stores the filters only. Data loading waits for Page_Loaded, when the page's controls and
    ''' navigation service are available.
    ''' </summary>
    Public Sub New(AddressID As Integer _
                   , ShipMethodID As Integer _
                   , ForwardWindow As Integer _
                   , AccountID As Integer _
                   , fromCreateDate As Date _
                   , tillCreateDate As Date)

        ' This call is required by the designer.
        InitializeComponent()

        Me.m_AddressID = AddressID
        Me.m_ShipMethodID = ShipMethodID
        Me.m_ForwardWindow = ForwardWindow
        Me.m_AccountID = AccountID
        m_refresh = False
        Me.glCreateDateFilter.fromDate = fromCreateDate
        Me.glCreateDateFilter.tillDate = tillCreateDate

    End Sub

    ''' <summary>
    ''' Runs on first display and again each time navigation returns to the page. Full
    ''' initialisation happens only when KeepAlive is False. The drill-down hyperlinks set KeepAlive
    ''' True before leaving, so coming back keeps the user's edited rows and picked marks instead of
    ''' reloading from the server.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        Try

            ' lf is held at 0 while combos and the list are filled, so their SelectionChanged
            ' handlers cannot start a second load partway through.
            If Not Me.KeepAlive Then
                lf = 0
                Dim regkey As Microsoft.Win32.RegistryKey
                ' Reads the per-user barcode preference from a registry key named after the page.
                ' A missing value defaults to 1, which means barcodes on. If the key itself is
                ' missing, the checkbox keeps its markup state. saveKeys writes this value back.
                regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(("SOFTWARE\Beltevex\" & Me.Name), True)
                If regkey IsNot Nothing Then
                    chkPrintBarcodes.IsChecked = Convert.ToBoolean(regkey.GetValue("barcodes", 1))
                    regkey.Close()
                End If

                ' A lines filter at index 2 is not carried into a fresh load; it falls back to
                ' index 0 before loadLines reads SelectedIndex.
                If cmbLinesFilter.SelectedIndex = 2 Then cmbLinesFilter.SelectedIndex = 0
                ' Order matters here. Ship methods must be bound before statBarSettings selects
                ' m_ShipMethodID by value. statBarSettings must create the bitmaps before
                ' loadLines puts bmpNotPosted into every row.
                loadShipMethods()
                statBarSettings()
                loadLines()
                barcodefirsttimeload()
                setInitialBarcodeProperties()

                ' lf is reopened before the first row is selected, so the selection change runs
                ' lv1_SelectionChanged and fills the row label.
                lf = 1
                If lv1.Items.Count > 0 Then
                    lv1.SelectedIndex = 0
                End If
            End If


            ' The handler is added on every Loaded and removed on every Unloaded, so each return
            ' to the page leaves exactly one subscription.
            m_navigationService = Me.NavigationService
            AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
            pickListCaptionText()
            chkInvoiceRec.IsChecked = My.Settings.InvoiceShip
            txtBarCode.Focus()
            ' Cleared so that a later plain navigation discards the page, unless a hyperlink sets
            ' KeepAlive again first.
            Me.KeepAlive = False
        Catch ex As Exception
            WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when every row with a positive Pick already has StatusID equal to
    ''' Status.Picked. Rows with Pick 0 are ignored, and an empty table gives True. Example: rows
    ''' (Pick 3, other status) and (Pick 0, any status) give False because of the first row.
    ''' </summary>
    Private Function setPickListStatus1() As Boolean
        Dim isPosted As Boolean = True
        Dim i As Integer
        For i = 0 To dsRecords.Tables(0).Rows.Count - 1
            If Convert.ToInt32(dsRecords.Tables(0).Rows(i)("Pick")) > 0 _
                            AndAlso Not Convert.ToInt32(dsRecords.Tables(0).Rows(i)("StatusID")) = Status.Picked Then
                isPosted = False
            End If
        Next
        setPickListStatus1 = isPosted
    End Function

    ''' <summary>
    ''' Asks before leaving a list whose positive-pick rows have not all reached Status.Picked.
    ''' There is no prompt once Print All is disabled by a shipment, or when KeepAlive marks a
    ''' drill-down that will return. Cancel sets e.Cancel and the navigation stops.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        If Not btnPrintAll.IsEnabled Then Exit Sub
        If Me.KeepAlive Then Exit Sub

        If Not setPickListStatus1() Then
            Dim result As MessageBoxResult = MessageBox.Show("Exit without moving items on a picklist", Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            If result = MessageBoxResult.Cancel Then e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the status bar from the fields. A BitmapImage can be initialised only once inside
    ''' BeginInit/EndInit, so the UriSource check lets this method run on every refresh without
    ''' initialising the bitmaps again.
    ''' </summary>
    Private Sub statBarSettings()
        Try
            txtAccountID.Text = m_AccountID.ToString()
            txtAccountName.Text = m_Customer
            txtCaptionText.Text = "Pick List Preview"
            txtStock.ToolTip = "Sales order filter"
            ' Selects by ShipMethodID. If the id is not in the bound list, nothing is selected,
            ' and setCMBShipMethodSelectionChanged then shows the combo in yellow.
            cmbShipMethod.SelectedValue = m_ShipMethodID

            If bmpOK.UriSource Is Nothing Then
                bmpOK.BeginInit()
                bmpOK.UriSource = New Uri(PostedImageURI)
                bmpOK.EndInit()
            End If

            If bmpNotPosted.UriSource Is Nothing Then
                bmpNotPosted.BeginInit()
                bmpNotPosted.UriSource = New Uri(NotPostedImageURI)
                bmpNotPosted.EndInit()
            End If

        Catch ex As Exception
            Dim str As String
            str = Me.Title + "  Error - unable to apply settngs  "
            WriteMsg(str, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Ignored while lf is 0, so setting the filter index during load does not call the service
    ''' twice.
    ''' </summary>
    Private Sub cmbLinesFilter_SelectedChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        loadLines()
        e.Handled = True

    End Sub


    ''' <summary>
    ''' Reloads the lines with the current filters and clears KeepAlive so that a later leave
    ''' discards the page.
    ''' </summary>
    Private Sub chkInStockOnly_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Me.KeepAlive = False
        statBarSettings()
        loadLines()
    End Sub

    ''' <summary>
    ''' Same reload path as the in-stock checkbox.
    ''' </summary>
    Private Sub chkReserveOnly_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.KeepAlive = False
        statBarSettings()
        loadLines()
    End Sub

    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    ''' <summary>
    ''' Opens the user manual at the sales index in a separate window that does not block the page.
    ''' </summary>
    Private Sub getHelpFile()
        Dim win As New ManualWindow(UserManual.SalesIndex, WindowTitle)
        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        win.Show()
    End Sub

    ''' <summary>
    ''' Goes back in history when possible. Otherwise it opens the dashboard, so the button always
    ''' leaves the page and triggers the leave prompt rules.
    ''' </summary>
    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim dsp As NavigationService = NavigationService.GetNavigationService(Me)
            Dim dSearch As New DashboardPage
            dsp.Navigate(dSearch)
        End If
    End Sub


    ''' <summary>
    ''' The only place that sends m_refresh as True. It also re-enables Print All, which a completed
    ''' shipment had disabled, and that turns the leave prompt and serialisation back on.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Me.KeepAlive = False
        m_refresh = True
        statBarSettings()
        loadLines()
        btnPrintAll.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Marks the event handled so it does not bubble to outer selection handlers.
    ''' </summary>
    Private Sub cmbSalesOrderRef_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub


    ''' <summary>
    ''' Hover underline for TextBlocks styled as links. e.Source must be a TextBlock or the cast
    ''' throws.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txt As TextBlock = CType(e.Source, TextBlock)
        txt.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txt As TextBlock = CType(e.Source, TextBlock)
        txt.TextDecorations = Nothing
    End Sub


    ''' <summary>
    ''' KeepAlive True so that returning from the account page skips the reload and the leave
    ''' prompt. The account id turns dark red as a visited mark.
    ''' </summary>
    Private Sub MouseUp_NavAccountEdit(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Me.KeepAlive = True
        Dim dsp As NavigationService = NavigationService.GetNavigationService(Me)
        Dim dpage As New AccountPage("SL", m_AccountID)
        dsp.Navigate(dpage)
        Me.txtAccountID.Foreground = Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' Stops when no printer is installed. After the preview closes, whether or not anything was
    ''' printed, any positive-pick row not yet at Status.Picked is sent to the server as on-pick.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If PrinterSettings.InstalledPrinters.Count <= 0 Then
            MsgBox("No installed printers found", MsgBoxStyle.OkOnly, Me.Title)
            Exit Sub
        End If
        pickListPrint()
        If Not setPickListStatus1() Then updatePickListStatus()
        txtBarCode.Focus()
    End Sub

    Private Sub pickListPrint()
        setdgvPreview_Print()
    End Sub

    ''' <summary>
    ''' Builds a PrintDocument wired to BeginPrint and PrintPage, and shows it in a preview sized to
    ''' 85% by 65% of the primary screen. For example, 1920x1080 gives 1632x702. Rendering the
    ''' preview is itself one print pass, and printing after OK is a second pass; BeginPrint resets
    ''' the counters before each.
    ''' </summary>
    Private Sub setdgvPreview_Print()
        Dim oPPVDiag As EnhancedPrintPreviewDialog
        Dim oPrintDoc As PrintDocument

        Try
            oPrintDoc = New PrintDocument
            AddHandler oPrintDoc.PrintPage, AddressOf PrintPage

            AddHandler oPrintDoc.BeginPrint, AddressOf BeginPrint

            oPPVDiag = New EnhancedPrintPreviewDialog
            oPPVDiag.Width = Convert.ToInt32((System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.85))
            oPPVDiag.Height = Convert.ToInt32((System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65))
            oPPVDiag.PrintPreviewControl.Zoom = 1.0
            oPrintDoc.DocumentName = Me.Title
            oPrintDoc.DefaultPageSettings.Landscape = False
            oPrintDoc.PrinterSettings.Copies = Convert.ToInt16(1)

            'Set the PrintPreview dialog's Document property to the PrintDocument object
            oPPVDiag.Document = oPrintDoc

            'Call ShowDialog in order to display the PrintPreview dialog 
            If oPPVDiag.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                ' Printing happens only when the preview dialog returns OK.
                oPrintDoc.Print()
            End If

        Catch ex As Exception
            WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the row cursor, page counter and page total at the start of every pass. Without this,
    ''' the real print after a preview would start past the last row.
    ''' </summary>
    Private Sub BeginPrint(ByVal sender As Object, e As System.Drawing.Printing.PrintEventArgs)
        lp = 0
        pc = 0 : pt = 0
    End Sub


    ''' <summary>
    ''' Called once per page. Each call rebuilds the positive-pick table from dsRecords, draws the
    ''' full header on page one or a continuation header on later pages, draws the column headings,
    ''' then prints rows from lp onward until the page is full, and finally sets HasMorePages and
    ''' draws the footer. Any exception is logged and the page ends without HasMorePages.
    ''' </summary>
    Private Sub PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Try
            Dim dt As New DataTable
            dt = filterPickListforPrint().Copy

            Dim font_Courier As System.Drawing.Font
            Dim font_Arial As System.Drawing.Font
            Dim font_Date As System.Drawing.Font
            Dim font_item As System.Drawing.Font
            Dim font_item_italic As System.Drawing.Font
            Dim font_lotnum As System.Drawing.Font
            Dim font_CAPTION As System.Drawing.Font
            Dim font_Table As System.Drawing.Font
            Dim xPosOffset As Single
            font_Courier = New System.Drawing.Font("Arial", 16, System.Drawing.FontStyle.Regular)
            font_Arial = New System.Drawing.Font("Arial", 10)
            font_Date = New System.Drawing.Font("Arial", 8)
            font_item = New System.Drawing.Font("Arial", 8)
            font_item_italic = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Italic)
            font_lotnum = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular)
            font_CAPTION = New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Bold)
            font_Table = New System.Drawing.Font("Arial", 7)

            Dim Xpos, Ypos As Single
            Dim HHeight_item, HHeight_Arial, HHeight_Date As Single
            Dim boxOffset As Single
            Dim cellWidth As Integer
            Dim sf As System.Drawing.StringFormat
            Dim sfMid As System.Drawing.StringFormat

            Dim cellT As Single
            Dim hasSerialNumbers As Boolean
            Dim hasLotNo As Boolean
            Dim hasUnitMult As Boolean

            Dim curRow As Decimal

            Xpos = e.MarginBounds.Left
            Ypos = e.MarginBounds.Top
            HHeight_item = font_item.GetHeight(e.Graphics)
            HHeight_Date = font_Date.GetHeight(e.Graphics) + 1
            HHeight_Arial = font_Arial.GetHeight(e.Graphics)
            boxOffset = 35

            ' cellWidth is one fifth of the printable width. The column widths below (+10, +30,
            ' +5, +10, -55) add up to exactly five cells. Example: a width of 650 gives 130, and
            ' the columns are 140, 160, 135, 140 and 75, totalling 650.
            cellWidth = (e.MarginBounds.Right - e.MarginBounds.Left)

            cellWidth = Convert.ToInt32(cellWidth / 5)

            ' cellT is the vertical space reserved per row: four date-font lines without barcodes,
            ' or ten item lines plus two Arial lines with barcodes. An extra item line is added
            ' below if any row has a serial or lot number, and another if any row has a unit
            ' multiple.
            cellT = (HHeight_Date * 4)
            If chkPrintBarcodes.IsChecked Then cellT = (HHeight_item * 10) + (HHeight_Arial * 2)

            'check for serial numbers, lot numbers or unit multiple
            hasSerialNumbers = False
            hasLotNo = False
            hasUnitMult = False
            ' Sets the three flags if any row in the print table needs serials or lots or has a
            ' uomMultiple other than 1. They control both the row height and the extra
            ' sub-headings.
            For count As Integer = 0 To dt.Rows.Count - 1
                If CType(dt.Rows(count)("SerReq"), Boolean) Then hasSerialNumbers = True
                If CType(dt.Rows(count)("LotReq"), Boolean) Then hasLotNo = True
                If dt.Rows(count)("uomMultiple") <> 1 Then hasUnitMult = True
            Next

            If hasSerialNumbers OrElse hasLotNo Then cellT = cellT + HHeight_item
            If hasUnitMult Then cellT = cellT + HHeight_item


            ' Extra bottom space, here 0, passed to the page-total calculation and to the
            ' end-of-document check.
            Dim lp_printempty As Single = 0
            sf = New System.Drawing.StringFormat() With {.Trimming = System.Drawing.StringTrimming.EllipsisCharacter}
            sfMid = New System.Drawing.StringFormat() With {.Alignment = System.Drawing.StringAlignment.Center}
            Dim sfFar As New System.Drawing.StringFormat() With {.Alignment = System.Drawing.StringAlignment.Far}

            Dim rect As New System.Drawing.RectangleF(Xpos, Ypos, cellWidth, HHeight_item)

            ' Page one only: logo to the right of centre, title, customer and account id, ship-to
            ' address, ship method and today's date in two columns.
            If pc = 0 Then
                xPosOffset = Convert.ToSingle((e.MarginBounds.Right - e.MarginBounds.Left) / 2)
                xPosOffset = xPosOffset + e.MarginBounds.Left
                ' If no logo bytes are returned, the header prints without an image.
                Dim byt() As Byte = AttributeCache.CompanyLogo()
                If byt IsNot Nothing Then
                    Using str2 As New MemoryStream(byt)
                        str2.Position = 0
                        Using logoImage1 As System.Drawing.Image = System.Drawing.Image.FromStream(str2)
                            e.Graphics.DrawImage(logoImage1, (xPosOffset + 100), Ypos, logoImage1.Width, logoImage1.Height)
                        End Using
                    End Using
                End If

                e.Graphics.DrawString("Shipping Pick List", font_Courier, System.Drawing.Brushes.Black, Xpos, Ypos)
                Ypos = Ypos + HHeight_Arial
                Ypos = Ypos + HHeight_Arial
                Ypos = Ypos + HHeight_item
                e.Graphics.DrawString("Customer", font_item_italic, System.Drawing.Brushes.Black, Xpos, Ypos)
                Ypos = Ypos + HHeight_Arial
                e.Graphics.DrawString(txtAccountName.Text & " (" & m_AccountID.ToString() & ")", font_CAPTION, System.Drawing.Brushes.Black, Xpos, Ypos)
                Ypos = Ypos + HHeight_item
                Ypos = Ypos + HHeight_item
                e.Graphics.DrawString(CLabels.ShipToAddress, font_item_italic, System.Drawing.Brushes.Black, Xpos, Ypos)
                Ypos = Ypos + HHeight_Arial
                e.Graphics.DrawString(AddressString(dsRecords.Tables(2), txtAccountName.Text, 0, True), font_item, System.Drawing.Brushes.Black, Xpos, Ypos)
                ' Moves down by AddressLinesInString item lines so that the ship-method label sits
                ' below the address block drawn just above.
                Ypos = Ypos + (HHeight_item * AddressLinesInString)
                e.Graphics.DrawString(CLabels.ShipMethod, font_item_italic, System.Drawing.Brushes.Black, Xpos, Ypos)
                e.Graphics.DrawString("Date: ", font_item_italic, System.Drawing.Brushes.Black, xPosOffset + 50, Ypos)
                Ypos = Ypos + HHeight_item
                e.Graphics.DrawString(cmbShipMethod.Text, font_item, System.Drawing.Brushes.Black, Xpos, Ypos)
                e.Graphics.DrawString(Now.ToString(getDisplayDateformat), font_item, System.Drawing.Brushes.Black, xPosOffset + 50, Ypos)
                Ypos = Ypos + HHeight_Arial
                Ypos = Ypos + HHeight_Arial
            Else
                ' Later pages get a continuation title and a grey rule in place of the full
                ' header.
                Ypos = Ypos + HHeight_item
                e.Graphics.DrawString("Continuation:  Shipping Pick List - " & txtAccountName.Text & " (" & m_AccountID.ToString() & ")", font_item, System.Drawing.Brushes.Black, Xpos, Ypos)
                Ypos = Ypos + HHeight_Arial
                Ypos = Ypos + HHeight_item
                Dim p1 As New System.Drawing.Point(e.MarginBounds.Left, Ypos)
                Dim p2 As New System.Drawing.Point(e.MarginBounds.Right, Ypos)

                Using myPPen As New System.Drawing.Pen(System.Drawing.Color.DarkGray, 3)
                    e.Graphics.DrawLine(myPPen, p1, p2)
                End Using
                Ypos = Ypos + HHeight_Arial
                Ypos = Ypos + HHeight_Arial
            End If

            ' Fixed header height, from the top margin plus set line heights. It is used only as
            ' an input to getPagePTCountWithDifferentLengths.
            curRow = CDec(e.MarginBounds.Top + HHeight_item + HHeight_Arial + HHeight_item + HHeight_Arial * 2 + (HHeight_Arial * 2 + HHeight_item))

            ' Headings and rows are drawn only while rows remain. An overflow page forced by the
            ' bottom-space check has only its header and footer.
            If lp < dt.Rows.Count Then
                rect.Y = Ypos : rect.X = Xpos : rect.Width = cellWidth + 10
                e.Graphics.DrawString("ItemNumber", font_CAPTION, System.Drawing.Brushes.Black, rect, sf)
                e.Graphics.DrawString("LineNo", font_item, System.Drawing.Brushes.Gray, Xpos, Ypos + HHeight_Arial, sf)
                rect.X = rect.X + rect.Width : rect.Width = cellWidth + 30
                e.Graphics.DrawString("Description", font_CAPTION, System.Drawing.Brushes.Black, rect, sf)
                rect.X = rect.X + rect.Width : rect.Width = cellWidth + 5
                e.Graphics.DrawString("Warehouse", font_CAPTION, System.Drawing.Brushes.Black, rect, sf)

                If hasSerialNumbers Then e.Graphics.DrawString("Serial No", font_item, System.Drawing.Brushes.Gray, rect.X, Ypos + HHeight_Arial, sf)
                rect.X = rect.X + rect.Width : rect.Width = cellWidth + 10
                e.Graphics.DrawString("Location", font_CAPTION, System.Drawing.Brushes.Black, rect, sf)
                If hasLotNo Then e.Graphics.DrawString("Lot No", font_item, System.Drawing.Brushes.Gray, rect.X, Ypos + HHeight_Arial, sf)
                rect.X = rect.X + rect.Width : rect.Width = cellWidth - 55
                e.Graphics.DrawString("Quantity", font_CAPTION, System.Drawing.Brushes.Black, rect, sfMid)
                rect.Y = rect.Y + HHeight_Arial
                e.Graphics.DrawString("Unit", font_item, System.Drawing.Brushes.Gray, rect, sfMid)
                rect.Y = rect.Y - HHeight_Arial

                Ypos = Ypos + HHeight_Arial * 2
                Xpos = e.MarginBounds.Left
                Dim p1 As New System.Drawing.Point(e.MarginBounds.Left, Ypos)
                Dim p2 As New System.Drawing.Point(e.MarginBounds.Right, Ypos)
                e.Graphics.DrawLine(System.Drawing.Pens.Black, p1, p2)
                Ypos = Ypos + HHeight_item

                Dim cellCount As Integer
                ' Number of whole rows that fit above the bottom reserve. Example: bottom 1050,
                ' Ypos 300, boxOffset 35 and cellT 60 give Fix(715 / 60) = 11 rows.
                cellCount = (Fix((e.MarginBounds.Bottom - Ypos - boxOffset) / cellT))

                Dim cCount0 As Integer = 0
                ' The total page count is worked out once per pass, on the first page, and the
                ' footer then uses it for every page.
                If pt = 0 Then pt = getPagePTCountWithDifferentLengths(dt.Rows.Count, cellT, lp_printempty, boxOffset, Ypos, e.MarginBounds.Bottom, curRow)
                While cCount0 < cellCount
                    ' Ends the page loop early once the last row has been drawn.
                    If lp = dt.Rows.Count Then Exit While

                    rect.X = Xpos : rect.Y = Ypos : rect.Width = cellWidth

                    ' Each recognised column advances rect.X by the previous column's width. Cells
                    ' line up under their headings only while the table keeps ItemNumber,
                    ' Description, Warehouse, Location and Pick in that order.
                    For count As Integer = 0 To dt.Columns.Count - 1
                        If dt.Columns(count).ColumnName.ToString = "ItemNumber" Then
                            rect.Width = cellWidth + 10
                            e.Graphics.DrawString(dt.Rows(lp)(count).ToString, font_item, System.Drawing.Brushes.Black, rect, sf)
                            ' The line number is printed under the item only when barcodes are
                            ' off.
                            If chkPrintBarcodes.IsChecked = False Then
                                e.Graphics.DrawString(dt.Rows(lp)("LineNo").ToString, font_item, System.Drawing.Brushes.Gray, rect.X, rect.Y + HHeight_Arial)
                            End If
                        ElseIf dt.Columns(count).ColumnName.ToString = "Description" Then
                            rect.X = rect.X + rect.Width : rect.Width = cellWidth + 30
                            e.Graphics.DrawString(dt.Rows(lp)(count).ToString, font_item, System.Drawing.Brushes.Black, rect, sf)
                        ElseIf dt.Columns(count).ColumnName.ToString = "Warehouse" Then
                            rect.X = rect.X + rect.Width : rect.Width = cellWidth + 5
                            e.Graphics.DrawString(dt.Rows(lp)(count).ToString, font_item, System.Drawing.Brushes.Black, rect, sf)
                            If hasSerialNumbers Then
                                ' Serial and lot values print on a second line inside their
                                ' column, and only when that row has one.
                                If Not dt.Rows(lp)("SerialNo").ToString = "" Then
                                    e.Graphics.DrawString(dt.Rows(lp)("SerialNo").ToString, font_item, System.Drawing.Brushes.Black, rect.X, rect.Y + HHeight_Date)
                                End If
                            End If
                        ElseIf dt.Columns(count).ColumnName.ToString = "Location" Then
                            rect.X = rect.X + rect.Width : rect.Width = cellWidth + 10
                            e.Graphics.DrawString(dt.Rows(lp)(count).ToString, font_item, System.Drawing.Brushes.Black, rect, sf)
                            If hasLotNo Then
                                If Not dt.Rows(lp)("LotNo").ToString = "" Then
                                    e.Graphics.DrawString(dt.Rows(lp)("LotNo").ToString, font_item, System.Drawing.Brushes.Black, rect.X, rect.Y + HHeight_Date)
                                End If
                            End If
                        ElseIf dt.Columns(count).ColumnName.ToString = "Pick" Then
                            rect.X = rect.X + rect.Width : rect.Width = cellWidth - 55
                            ' Pick quantity is centred, with its unit in grey one Arial line
                            ' below.
                            e.Graphics.DrawString(dt.Rows(lp)(count).ToString, font_item, System.Drawing.Brushes.Black, rect, sfMid)
                            rect.Y = rect.Y + HHeight_Arial
                            e.Graphics.DrawString(dt.Rows(lp)("Unit").ToString, font_item, System.Drawing.Brushes.Gray, rect, sfMid)
                            rect.Y = rect.Y - HHeight_Arial
                        End If

                    Next

                    Xpos = e.MarginBounds.Left : rect.Y = Ypos
                    ' Rows with a unit multiple get an extra centred line showing the sale unit
                    ' and the sale quantity, which is Pick divided by uomMultiple. Example: Pick
                    ' 24 with uomMultiple 12 prints "Sale Quantity: 2".
                    If hasUnitMult AndAlso dt.Rows(lp)("uomMultiple") <> 1 Then
                        Ypos = Ypos + HHeight_Arial + HHeight_item
                        rect.Width = e.MarginBounds.Right - e.MarginBounds.Left
                        rect.X = Xpos : rect.Y = Ypos
                        e.Graphics.DrawString(" ----     Sale Unit:  " + dt.Rows(lp)("SaleUnit").ToString _
                                                + "  (" + Convert.ToDecimal(dt.Rows(lp)("uomMultiple")).ToString("N0") + " " _
                                                + dt.Rows(lp)("Unit") _
                                                + ")   Sale Quantity: " _
                                                + Convert.ToDecimal(dt.Rows(lp)("Pick") / dt.Rows(lp)("uomMultiple")).ToString("N0") + "     ---- ", font_CAPTION, System.Drawing.Brushes.Black, rect, sfMid)
                    End If

                    If chkPrintBarcodes.IsChecked Then
                        Ypos = Ypos + HHeight_Arial
                        ' Encodes the same LineNo-LocationID text that barcodeKey builds, for
                        ' example "7-15", so a scan of the printed sheet matches in
                        ' txtBarCode_KeyDown. An empty Text means the control draws no caption
                        ' under the bars.
                        BarcodeProfessional1.Code = dt.Rows(lp)("LineNo").ToString & "-" & dt.Rows(lp)("LocationID").ToString
                        BarcodeProfessional1.Text = ""
                        Dim BPoint As New System.Drawing.PointF(Xpos, Ypos)
                        BarcodeProfessional1.DrawOnCanvas(e.Graphics, BPoint)
                        Ypos = Ypos + (HHeight_item * 10)
                    Else
                        ' Without barcodes, the row advances by the full reserved height.
                        Ypos = Ypos + cellT
                    End If

                    cCount0 = cCount0 + 1
                    lp = lp + 1

                End While
            End If

            ' More pages follow while rows remain. A page also follows when the space left below
            ' the last row is smaller than boxOffset plus lp_printempty, and that page carries no
            ' rows.
            If lp < dt.Rows.Count Then
                e.HasMorePages = True
            ElseIf e.MarginBounds.Bottom - Ypos < (boxOffset + lp_printempty) Then
                e.HasMorePages = True
            Else
                e.HasMorePages = False
            End If

            ' pc is incremented before the footer, so the footer shows 1-based page numbers
            ' against pt.
            pc = pc + 1
            printStandardFooter(pc, pt, e)
            font_Courier.Dispose() : font_Arial.Dispose() : font_Date.Dispose() : font_item.Dispose()
            font_item_italic.Dispose() : font_lotnum.Dispose() : font_CAPTION.Dispose() : font_Table.Dispose()

        Catch ex As Exception
            WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
        End Try


    End Sub

    ''' <summary>
    ''' Clones the schema and imports only rows with a positive Pick. Printing and the status update
    ''' therefore skip zero-quantity lines.
    ''' </summary>
    Private Function filterPickListforPrint() As DataTable
        Dim dt As New DataTable
        dt = dsRecords.Tables(0).Clone()

        For Each dr As DataRow In dsRecords.Tables(0).Rows
            If Convert.ToInt32(dr("Pick")) > 0 Then dt.ImportRow(dr)
        Next
        filterPickListforPrint = dt
    End Function

    ''' <summary>
    ''' Sends the WorkOrderID, JobNoID and PickID of each positive-pick row to the server. A result
    ''' of 0 shows a server failure and leaves local rows unchanged. On success the same rows are
    ''' set locally to "On-Pick" with StatusID 35, and the caption is refreshed.
    ''' </summary>
    Private Sub updatePickListStatus()
        Try
            Me.Cursor = Cursors.Wait
            Dim dt As New DataTable("orderlines")
            dt.Columns.Add("WorkOrderID", GetType(Int32))
            dt.Columns.Add("JobNoID", GetType(Int32))
            dt.Columns.Add("PickID", GetType(Int32))
            For count As Integer = 0 To dsRecords.Tables(0).Rows.Count - 1
                If Convert.ToInt32(dsRecords.Tables(0).Rows(count)("Pick")) > 0 Then
                    dt.Rows.Add(dsRecords.Tables(0).Rows(count)("WorkOrderID") _
                                 , dsRecords.Tables(0).Rows(count)("JobNoID") _
                                 , dsRecords.Tables(0).Rows(count)("PickID"))
                End If
            Next
            dt.AcceptChanges()
            ' The channel is closed on success. On failure it is aborted and the exception is
            ' rethrown to the outer handler, which restores the cursor and logs it.
            Dim mychannel As gartara.IOperations = ChannelFactoryOp.CreateChannel()
            Dim result As Integer
            Try
                result = mychannel.PickupdateSalesOrderPickListStatus(dt, My.Settings.UserID, m_UserS)
                CType(mychannel, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(mychannel, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try
            Me.Cursor = Cursors.Arrow

            If result = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer()
                Exit Sub
            End If
            For count As Integer = 0 To dsRecords.Tables(0).Rows.Count - 1
                If Convert.ToInt32(dsRecords.Tables(0).Rows(count)("Pick")) > 0 Then
                    dsRecords.Tables(0).Rows(count)("Status") = "On-Pick"
                    dsRecords.Tables(0).Rows(count)("StatusID") = 35
                End If
            Next
            pickListCaptionText()
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            Dim str As String
            str = Me.Title + " , Error  - unable to update pick status  "
            WriteMsg(str, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Sends the on-pick update without printing, but only if some positive-pick row is not yet at
    ''' Status.Picked.
    ''' </summary>
    Private Sub btnPickList_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If Not setPickListStatus1() Then updatePickListStatus()
    End Sub

    ''' <summary>
    ''' Exports the whole of table 0, including zero-pick rows.
    ''' </summary>
    Private Sub btnExcelDatatable_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim ex As New ExcelPrintData
        ex.CopyToExcel(dsRecords.Tables(0), "")
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Copies table 0 as text, with the second argument passed as True, and keeps it on the
        ' clipboard after the application exits.
        System.Windows.Clipboard.SetDataObject(TableToString(dsRecords.Tables(0), True), True)
    End Sub


    Private Sub barcodeSettings()
        BarcodeProfessional1.Symbology = Symbology.Code128
    End Sub

    ''' <summary>
    ''' Runs on each fresh load. It sets the barcode license and sizes, with the bar width taken
    ''' from the defBarWidth setting, and then sets the symbology.
    ''' </summary>
    Private Sub setInitialBarcodeProperties()

        Try
            'DO NOT MODIFY THESE PROPERTIES
            Neodynamic.WinControls.BarcodeProfessional.BarcodeProfessional.LicenseOwner = "Example Licensee-Standard Edition-Developer License"
            Neodynamic.WinControls.BarcodeProfessional.BarcodeProfessional.LicenseKey = "YOUR-LICENSE-KEY"
            ' Zero quiet zone and margins keep each printed barcode inside the reserved row
            ' height.
            BarcodeProfessional1.BarHeight = 0.5
            BarcodeProfessional1.BarWidth = Convert.ToSingle(My.Settings.defBarWidth)
            BarcodeProfessional1.QuietZoneWidth = 0
            BarcodeProfessional1.TopMargin = 0.0
            BarcodeProfessional1.BottomMargin = 0.0


            BarcodeTypeSetsymbology()

        Catch ex As Exception
            Dim str As String
            str = Me.Title + " , Error  - unable to set barcode properties"
            WriteMsg(str, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Code128 with automatic character set selection, so the mixed digit-and-hyphen keys encode
    ''' without a fixed subset.
    ''' </summary>
    Private Sub BarcodeTypeSetsymbology()
        BarcodeProfessional1.Symbology = Symbology.Code128
        BarcodeProfessional1.Code128CharSet = Code128.Auto
    End Sub

    Private Sub barcodefirsttimeload()

    End Sub


    ''' <summary>
    ''' Binds the ship method combo by display name and id. If binding fails, it logs and returns
    ''' without changing the combo's highlight.
    ''' </summary>
    Private Sub loadShipMethods()

        Try
            cmbShipMethod.DisplayMemberPath = "ShipMethod"
            cmbShipMethod.SelectedValuePath = "ShipMethodID"
            cmbShipMethod.ItemsSource = Functions1.ShipMethods().DefaultView
            lblShipMethod.Text = CLabels.ShipMethod

        Catch ex As Exception
            Dim str As String
            str = Me.Title + " , Error  - unable to read attributes "
            WriteMsg(str, ex, False)
            Exit Sub
        End Try
        setCMBShipMethodSelectionChanged()
    End Sub

    Private Sub btnUpdateShipMethod_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ModifyShipMethod()
    End Sub

    ''' <summary>
    ''' Sends every row's WorkOrderID to the server with the selected ship method; a line with
    ''' several pick rows is sent more than once. A result of 0 shows a failure. m_ShipMethodID is
    ''' not changed, so later reloads and the shipment dialog still use the value the page opened
    ''' with.
    ''' </summary>
    Private Sub ModifyShipMethod()
        Try
            If cmbShipMethod.SelectedIndex < 0 Then Exit Sub
            Me.Cursor = Cursors.Wait
            Dim dt As New DataTable("orderlines")
            dt.Columns.Add("WorkOrderID", GetType(Int32))
            For count As Integer = 0 To dsRecords.Tables(0).Rows.Count - 1
                dt.Rows.Add(dsRecords.Tables(0).Rows(count)("WorkOrderID"))
            Next
            dt.AcceptChanges()
            Dim mychannel As gartara.IOperations = ChannelFactoryOp.CreateChannel()
            Dim result As Integer = mychannel.updateShipMethodID(dt, CType(cmbShipMethod.SelectedValue, Integer), My.Settings.UserID, m_UserS)
            CType(mychannel, System.ServiceModel.Channels.IChannel).Close()
            If result = 0 Then
                Me.Cursor = Cursors.Arrow
                txtCaptionText.Text = StringsE.TrnFailedAtServer()
                Exit Sub
            End If
            Me.Cursor = Cursors.Wait
            txtCaptionText.Text = Strings1.RecordUpdated
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Dim str As String
            str = Me.Title + " , Error  - unable to change ship method  "
            WriteMsg(str, ex, False)
        End Try
    End Sub

    Private Sub cmbDefaultShipMethod_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        setCMBShipMethodSelectionChanged()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Yellow with the tooltip "not specified" when no ship method is selected, white otherwise.
    ''' </summary>
    Private Sub setCMBShipMethodSelectionChanged()
        If cmbShipMethod.SelectedIndex < 0 Then
            cmbShipMethod.ToolTip = "not specified"
            cmbShipMethod.Background = Brushes.Yellow
            Exit Sub
        End If
        cmbShipMethod.ToolTip = Nothing
        cmbShipMethod.Background = Brushes.White
    End Sub

    ''' <summary>
    ''' Replaces dsRecords with a fresh server copy. It hides key columns, adds the client-only
    ''' columns Picked, Ship and BarKey, marks every row unpicked, and binds the list, the order
    ''' combo and the address text. Any failure, including a missing table or column, restores the
    ''' cursor and is logged.
    ''' </summary>
    Private Sub loadLines()
        Try
            Me.Cursor = Cursors.Wait
            dsRecords.Clear()
            Dim mychannel As gartara.IOperations = ChannelFactoryOp.CreateChannel()

            Try
                ' The lines filter is sent as its index. Copy detaches the result from the
                ' service's DataSet.
                dsRecords = mychannel.getPickListDetail(m_AccountID _
                                                        , m_ShipMethodID _
                                                        , m_AddressID _
                                                        , m_ForwardWindow _
                                                        , cmbLinesFilter.SelectedIndex _
                                                        , m_refresh _
                                                        , glCreateDateFilter _
                                                        , My.Settings.UserID _
                                                        , m_UserS).Copy()

                CType(mychannel, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(mychannel, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try

            'set Listview properties
            lv1.SelectedValuePath = "ItemNumber"

            'set hidden columns for use later as datakey
            dsRecords.Tables(0).Columns("uomMultiple").ColumnMapping = MappingType.Hidden
            dsRecords.Tables(0).Columns("StatusID").ColumnMapping = MappingType.Hidden
            dsRecords.Tables(0).Columns("NetWeight").ColumnMapping = MappingType.Hidden
            dsRecords.Tables(0).Columns("GrossWeight").ColumnMapping = MappingType.Hidden
            dsRecords.Tables(0).Columns("Volume").ColumnMapping = MappingType.Hidden
            dsRecords.Tables(0).Columns("JobNoID").ColumnMapping = MappingType.Hidden
            dsRecords.Tables(0).Columns("WorkOrderID").ColumnMapping = MappingType.Hidden
            dsRecords.Tables(0).Columns("LotID").ColumnMapping = MappingType.Hidden
            dsRecords.Tables(0).Columns("SerialID").ColumnMapping = MappingType.Hidden
            dsRecords.Tables(0).Columns("isReserved").ColumnMapping = MappingType.Hidden
            dsRecords.Tables(0).Columns("LotReq").ColumnMapping = MappingType.Hidden
            dsRecords.Tables(0).Columns("SerReq").ColumnMapping = MappingType.Hidden
            dsRecords.Tables(0).Columns("LocationID").ColumnMapping = MappingType.Hidden
            dsRecords.Tables(0).Columns("PickID").ColumnMapping = MappingType.Hidden

            ' Client-only state: Picked is the scan or mark flag, Ship holds the status image
            ' shown in the list, and BarKey holds each row's scan key.
            dsRecords.Tables(0).Columns.Add("Picked", GetType(Boolean))
            dsRecords.Tables(0).Columns("Picked").ColumnMapping = MappingType.Hidden
            dsRecords.Tables(0).Columns.Add("Ship", GetType(System.Windows.Media.Imaging.BitmapImage))
            dsRecords.Tables(0).Columns("Ship").ColumnMapping = MappingType.Hidden

            dsRecords.Tables(0).Columns.Add("BarKey", GetType(String))
            dsRecords.Tables(0).Columns("BarKey").ColumnMapping = MappingType.Hidden

            Dim hasSerialNumbers As Boolean = False

            For i As Integer = 0 To dsRecords.Tables(0).Rows.Count - 1
                dsRecords.Tables(0).Rows(i)("Picked") = False 'not picked
                dsRecords.Tables(0).Rows(i)("Ship") = bmpNotPosted
                ' Example: LineNo 7 at LocationID 15 stores "7-15".
                dsRecords.Tables(0).Rows(i)("BarKey") = barcodeKey(i)

                If Convert.ToBoolean(dsRecords.Tables(0).Rows(i)("SerReq")) Then hasSerialNumbers = True

            Next
            ' Accepts the added values so the rows do not carry pending changes.
            dsRecords.AcceptChanges()


            ' Clearing ItemsSource first forces the list to rebind to the new table's view.
            Me.lv1.ItemsSource = Nothing
            Me.lv1.ItemsSource = dsRecords.Tables(0).DefaultView

            cmbSalesOrderRef.DisplayMemberPath = "SalesOrderID"
            cmbSalesOrderRef.ItemsSource = dsRecords.Tables(1).DefaultView
            cmbSalesOrderRef.SelectedIndex = 0


            setTextPositionsPreview()

            Me.Cursor = Cursors.Arrow
            txtStock.Inlines.Clear()
            Dim txt0 As Run
            Dim txt1 As Run
            ' The address text uses the address table's own name only when UseName is true;
            ' otherwise it uses the previously loaded account name. An empty address table shows a
            ' not-found message instead.
            If dsRecords.Tables(2).Rows.Count > 0 Then
                Dim customer_name As String = ""
                If CType(dsRecords.Tables(2).Rows(0)("UseName"), Boolean) Then
                    customer_name = CType(dsRecords.Tables(2).Rows(0)("Name"), String)
                Else
                    customer_name = m_Customer
                End If
                txt0 = New Run(customer_name & "   ") : txt0.FontWeight = FontWeights.Bold
                txt1 = New Run(dsRecords.Tables(2).Rows(0)("Street").ToString _
                               & " " & dsRecords.Tables(2).Rows(0)("Line2").ToString _
                               & " " & dsRecords.Tables(2).Rows(0)("Line3").ToString _
                               & " " & dsRecords.Tables(2).Rows(0)("PostCode").ToString _
                               & " " & dsRecords.Tables(2).Rows(0)("Country").ToString)

                txtStock.Inlines.Add(txt0)
                txtStock.Inlines.Add(txt1)
            Else
                txtStock.Text = "Shipping Address not found"
            End If
            ' Table 3 must have at least one row; otherwise this throws and the load is logged as
            ' failed.
            txtAccountName.Text = dsRecords.Tables(3).Rows(0)("AccountName").ToString
            m_Customer = dsRecords.Tables(3).Rows(0)("AccountName").ToString


            addSerialNoColumns(hasSerialNumbers)

        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            WriteMsg(StringsE.UnableToLoad(Me.Title, "Pick Lines"), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Shows grid column 8 at width 40 when any row requires serials and hides it at width 0
    ''' otherwise. In the serial case it adds SerialNo if missing and blanks it on every row, which
    ''' UpdateTableWithPickStatus and PrintPage later read.
    ''' </summary>
    Private Sub addSerialNoColumns(serialReq As Boolean)
        If serialReq Then
            Dim gc As GridViewColumn
            gc = CType(lv1.View, GridView).Columns.Item(8)
            gc.Width = 40
            If Not dsRecords.Tables(0).Columns.Contains("SerialNo") Then _
                dsRecords.Tables(0).Columns.Add("SerialNo", GetType(String))
            For count As Integer = 0 To dsRecords.Tables(0).Rows.Count - 1
                dsRecords.Tables(0).Rows(count)("SerialNo") = ""
            Next
        Else
            Dim gc As GridViewColumn
            gc = CType(lv1.View, GridView).Columns.Item(8)
            gc.Width = 0
        End If
    End Sub

    ''' <summary>
    ''' Selects the clicked row, then opens the sales order line page using the id in the
    ''' TextBlock's Tag. KeepAlive True keeps this page's state for the return.
    ''' </summary>
    Private Sub MouseUp_HyperLinkUpdateLineNo(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        Dim txt As TextBlock = CType(e.Source, TextBlock)
        Dim ListViewItem As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, CType(txt, DependencyObject)), ListViewItem)
        If ListViewItem IsNot Nothing Then
            ListViewItem.IsSelected = True
        End If
        Me.KeepAlive = True
        Dim dsp As NavigationService = NavigationService.GetNavigationService(Me)
        Me.KeepAlive = True
        Dim dSearch As New SalesOrderLinePage(Convert.ToInt32(txt.Tag), False)

        dsp.Navigate(dSearch)
        txt.Foreground = Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' Selects the clicked row and opens item details for the clicked item number, keeping this
    ''' page alive.
    ''' </summary>
    Private Sub MouseUp_HyperLinkItemNumber(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim txt As TextBlock = CType(e.Source, TextBlock)
        Dim ListViewItem As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, CType(txt, DependencyObject)), ListViewItem)
        If ListViewItem IsNot Nothing Then
            ListViewItem.IsSelected = True
        End If
        Me.KeepAlive = True
        Dim dsp As NavigationService = NavigationService.GetNavigationService(Me)
        Dim dpage As New ItemDetailsPage(txt.Text)
        dsp.Navigate(dpage)
        txt.Foreground = Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' Changes a row's pick location. On dialog OK it checks stock and the lot requirement. For a
    ''' job line it releases a reservation at the old location and uses stock at the new one. If the
    ''' location differs it updates the pick on the server. Only after every server step succeeds is
    ''' the row overwritten with the chosen location, warehouse, lot and ids.
    ''' </summary>
    Private Sub MouseUp_HyperLinkLocation(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim txt As TextBlock = CType(e.Source, TextBlock)
        Dim ListViewItem As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, CType(txt, DependencyObject)), ListViewItem)
        If ListViewItem IsNot Nothing Then
            ListViewItem.IsSelected = True
        End If

        Dim idx As Integer = lv1.SelectedIndex
        ' lv1.SelectedValue is the row's ItemNumber. The list index is used as the table row
        ' index.
        Dim winLocSearch As New inv_find_location_win_dlg(lv1.SelectedValue.ToString, Convert.ToInt32(dsRecords.Tables(0).Rows(idx)("LocationID")))

        winLocSearch.Top = (SystemParameters.PrimaryScreenHeight - winLocSearch.Height) / 2
        winLocSearch.Left = (SystemParameters.PrimaryScreenWidth - winLocSearch.Width) / 2

        '16 = sales order
        '22 = transfer order
        '29 = purchase order
        '201 = stock run
        winLocSearch.m_OrderSourceID = 201

        If winLocSearch.ShowDialog = True Then

            Dim workOrderID As Integer
            ' Refuses when the pick quantity exceeds the stock available at the chosen location.
            ' Example: Pick 5 with 3 available stops here.
            If Convert.ToInt32(dsRecords.Tables(0).Rows(idx)("Pick")) > winLocSearch.returnAvailableStock Then
                MessageBox.Show("Insufficient Stock at this Location", "Line Update", MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If

            If Convert.ToBoolean(dsRecords.Tables(0).Rows(idx)("LotReq")) AndAlso winLocSearch.returnLotNo = "" Then
                MessageBox.Show("Lot No required", "Line Update", MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If


            ' For a reserved job line, releases the reservation at the current location for the
            ' pick quantity. A result of 0 stops the update.
            If Convert.ToInt32(dsRecords.Tables(0).Rows(idx)("JobNoID")) > 0 And _
                Convert.ToBoolean(dsRecords.Tables(0).Rows(idx)("isReserved")) Then
                Me.Cursor = Cursors.Wait
                Dim mychannel As gartara.IOperations = ChannelFactoryOp.CreateChannel()
                workOrderID = mychannel.ReservationUnReserveJobLoc(Convert.ToInt32(dsRecords.Tables(0).Rows(idx)("JobNoID")) _
                                                                   , Convert.ToInt32(dsRecords.Tables(0).Rows(idx)("LocationID")) _
                                                                   , Convert.ToInt32(dsRecords.Tables(0).Rows(idx)("Pick")) _
                                                                   , My.Settings.UserID _
                                                                   , m_UserS)
                CType(mychannel, System.ServiceModel.Channels.IChannel).Close()
                Me.Cursor = Cursors.Arrow
                If workOrderID = 0 Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer & " 1"
                    Exit Sub
                End If
            End If

            If Convert.ToInt32(dsRecords.Tables(0).Rows(idx)("JobNoID")) > 0 Then
                Me.Cursor = Cursors.Wait
                Dim mychannel As gartara.IOperations = ChannelFactoryOp.CreateChannel()
                workOrderID = mychannel.jobnoUseStock(Convert.ToInt32(dsRecords.Tables(0).Rows(idx)("JobNoID")) _
                                                      , winLocSearch.returnStockLocationID _
                                                      , Convert.ToInt32(dsRecords.Tables(0).Rows(idx)("Pick")) _
                                                      , False _
                                                      , My.Settings.UserID _
                                                      , m_UserS)
                CType(mychannel, System.ServiceModel.Channels.IChannel).Close()
                Me.Cursor = Cursors.Arrow
                ' Results below 99 are treated as failure. Otherwise the row is flagged as
                ' reserved.
                If workOrderID < 99 Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer & " 2"
                    Exit Sub
                End If
                dsRecords.Tables(0).Rows(idx)("isReserved") = 1
                txtCaptionText.Text = Strings1.RecordUpdated
            End If

            ' The server pick record changes only when the location actually differs. A result of
            ' 0 stops before the local row is changed.
            If Convert.ToInt32(dsRecords.Tables(0).Rows(idx)("LocationID")) <> winLocSearch.returnStockLocationID Then

                'update pick
                Dim mychannel1 As gartara.IOperations = ChannelFactoryOp.CreateChannel()
                Dim result1 As Integer = mychannel1.PickupdatePickLocation(Convert.ToInt32(dsRecords.Tables(0).Rows(idx)("PickID")) _
                                                                           , winLocSearch.returnStockLocationID _
                                                                           , Convert.ToInt32(dsRecords.Tables(0).Rows(idx)("Pick")) _
                                                                           , My.Settings.UserID _
                                                                           , m_UserS)
                CType(mychannel1, System.ServiceModel.Channels.IChannel).Close()
                Me.Cursor = Cursors.Arrow
                If result1 = 0 Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer & " - Pick Location Update"
                    Exit Sub
                End If
                txtCaptionText.Text = Strings1.RecordUpdated & " - Pick Location Changed"
            End If


            dsRecords.Tables(0).Rows(idx)("Location") = winLocSearch.returnLoc
            dsRecords.Tables(0).Rows(idx)("Warehouse") = winLocSearch.returnWarehouse
            dsRecords.Tables(0).Rows(idx)("LocationID") = winLocSearch.returnStockLocationID
            dsRecords.Tables(0).Rows(idx)("LotNo") = winLocSearch.returnLotNo
            dsRecords.Tables(0).Rows(idx)("LotID") = winLocSearch.ReturnLotID
            dsRecords.AcceptChanges()

            dsRecords.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' Returns OrderQty minus the Pick of every other pick row for the same order line. Example:
    ''' OrderQty 10 with other rows picking 3 and 2 returns 5.
    ''' </summary>
    Private Function getPickQuantityAtOtherLocations(LineID As Integer, OrderQty As Integer, PickID As Integer) As Integer
        Dim qty As Integer
        For count As Integer = 0 To dsRecords.Tables(0).Rows.Count - 1
            If Not Convert.ToInt32(dsRecords.Tables(0).Rows(count)("PickID")) = PickID And Convert.ToInt32(dsRecords.Tables(0).Rows(count)("WorkOrderID")) = LineID Then
                qty = qty + Convert.ToInt32(dsRecords.Tables(0).Rows(count)("Pick"))
            End If
        Next
        getPickQuantityAtOtherLocations = OrderQty - qty
    End Function


    ''' <summary>
    ''' Shows "Row n of m" for the current selection. No selection shows "Row 0 of m". Focus returns
    ''' to the scan box so the next scan goes there.
    ''' </summary>
    Private Sub setTextPositionsPreview()
        Dim i As Integer = lv1.SelectedIndex
        lblPreviewRow.ToolTip = "order lines index"
        lblPreviewRow.Text = "Row " & (i + 1).ToString & " of " & lv1.Items.Count.ToString
        txtBarCode.Focus()

        If i < 0 Then Exit Sub


    End Sub
    ''' <summary>
    ''' Moves the selection back one row; it does nothing at row 0.
    ''' </summary>
    Private Sub btnPreviousPreview_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If lv1.Items.Count > 0 Then
            If lv1.SelectedIndex < 1 Then
                Exit Sub
            End If
            lv1.SelectedIndex -= 1
        End If
    End Sub

    ''' <summary>
    ''' Moves the selection forward one row; it does nothing at the last row.
    ''' </summary>
    Private Sub btnNextPreview_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If lv1.Items.Count > 0 Then
            If lv1.SelectedIndex >= (lv1.Items.Count - 1) Then
                Exit Sub
            End If
            lv1.SelectedIndex += 1
        End If
    End Sub


    ''' <summary>
    ''' Removes the selected row from the local table only; no server call is made. The row then
    ''' stops being printed, marked or shipped. lf is 0 during the delete so the selection change
    ''' does not run the handler partway through.
    ''' </summary>
    Private Sub btnRemovePreview_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim i As Integer = lv1.SelectedIndex
        If i < 0 Then
            MessageBox.Show(Strings1.MsgNoRecordSelected(), Me.Title, MessageBoxButton.OK)
            Exit Sub
        End If
        lf = 0
        dsRecords.Tables(0).Rows(i).Delete()
        dsRecords.AcceptChanges()
        If lv1.Items.Count > 0 Then
            lv1.SelectedIndex = 0
        End If
        lf = 1
        setTextPositionsPreview()
    End Sub

    ''' <summary>
    ''' Ignored while lf is 0. Otherwise it refreshes the row label.
    ''' </summary>
    Private Sub lv1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then
            e.Handled = True
            Exit Sub
        End If
        setTextPositionsPreview()
        e.Handled = True
    End Sub


    ''' <summary>
    ''' On Enter, finds the first unpicked row whose live LineNo-LocationID key equals the typed
    ''' text, compared without regard to case under Option Compare Text, and marks it picked.
    ''' Already picked rows are skipped, so a repeat scan does not unpick a row. The text box is not
    ''' cleared here.
    ''' </summary>
    Private Sub txtBarCode_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            For count As Integer = 0 To dsRecords.Tables(0).Rows.Count - 1
                If txtBarCode.Text = barcodeKey(count) And Not Convert.ToBoolean(dsRecords.Tables(0).Rows(count)("Picked")) Then
                    UpdateTableWithPickStatus(count)
                    txtBarCode.Focus()
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a row's scan key from its current LineNo and LocationID. This is the same format
    ''' printed as a barcode.
    ''' </summary>
    Private Function barcodeKey(ByVal i As Integer) As String
        Dim str As String
        str = dsRecords.Tables(0).Rows(i)("LineNo").ToString & "-" & dsRecords.Tables(0).Rows(i)("LocationID").ToString
        barcodeKey = str
    End Function

    ''' <summary>
    ''' Returns the index of the first row whose stored BarKey matches, or -1 if none does.
    ''' </summary>
    Private Function getbarcodeKeyRow(barkey As String) As Integer

        For count As Integer = 0 To dsRecords.Tables(0).Rows.Count - 1
            If barkey = dsRecords.Tables(0).Rows(count)("BarKey").ToString Then Return count
        Next
        getbarcodeKeyRow = -1
    End Function

    ''' <summary>
    ''' Runs the toggle over every row and stops at the first validation failure. Because the toggle
    ''' flips rows, any row that was already picked becomes unpicked.
    ''' </summary>
    Private Sub btnMarkAsPicked_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        For count As Integer = 0 To dsRecords.Tables(0).Rows.Count - 1
            If Not UpdateTableWithPickStatus(count) Then Exit Sub
        Next
        dsRecords.AcceptChanges()
    End Sub

    ''' <summary>
    ''' "Pick List" once all positive-pick rows are at Status.Picked, otherwise the preview status
    ''' text.
    ''' </summary>
    Private Sub pickListCaptionText()
        If setPickListStatus1() Then
            txtCaptionText.Text = "Pick List"
        Else
            txtCaptionText.Text = Strings1.StatusPreview
        End If
    End Sub

    ''' <summary>
    ''' Asks the server to split a multi-quantity pick line so that each unit can take a serial. It
    ''' requires Print All to be enabled, a selected row, a pick location and StatusID equal to
    ''' Status.Picked. A quantity of 1 does nothing. After a server result of 99 or more it reloads,
    ''' which drops any unsaved local edits and picked marks.
    ''' </summary>
    Private Sub btnSerialise_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        If Not btnPrintAll.IsEnabled Then Exit Sub
        If dsRecords.Tables(0).Rows.Count = 0 Then Exit Sub
        Dim i As Integer = lv1.SelectedIndex
        If i < 0 Then
            MessageBox.Show(Strings1.MsgNoRecordSelected(), Me.Title, MessageBoxButton.OK)
            Exit Sub
        End If
        Dim drv As DataRowView = CType(lv1.SelectedItem, DataRowView)
        ' A LocationID of 0 means no pick location has been set for the line.
        If drv("LocationID") = 0 Then
            MessageBox.Show("A pick location must be added before serialisation", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        If Convert.ToInt32(drv("StatusID")) <> Status.Picked Then
            MessageBox.Show("Line No must have On-Pick Status before serialisation", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Dim qty As Integer = drv("Pick")
        Try
            If qty > 1 Then
                Dim serviceResult As Integer
                Dim mychannel As gartara.IOperations = ChannelFactoryOp.CreateChannel()
                serviceResult = mychannel.PickSerialiseLine(CInt(drv("PickID")), My.Settings.UserID, m_UserS)
                CType(mychannel, System.ServiceModel.Channels.IChannel).Close()
                If serviceResult < 99 Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer
                    Exit Sub
                End If
                m_refresh = False
                statBarSettings()
                loadLines()
                btnPrintAll.IsEnabled = True
            End If

        Catch ex As Exception
            Dim str As String
            str = Me.Title + " , Error  - unable to serialise line  "
            WriteMsg(str, ex, False)
        End Try
    End Sub


    ''' <summary>
    ''' On Return, accepts a new pick quantity only if it is a whole number, divisible by the row's
    ''' uomMultiple and no more than OnOrder. Example: with uomMultiple 6, 14 is rejected and
    ''' restored, and 12 is stored. Only the local Pick value changes; Picked and the server are
    ''' untouched.
    ''' </summary>
    Private Sub PickQtyChanged_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
        Dim txt As TextBox = CType(e.Source, TextBox)
        Dim ListViewItem As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, CType(txt, DependencyObject)), ListViewItem)
        If ListViewItem IsNot Nothing Then
            ListViewItem.IsSelected = True
        End If
        txt.Focus()
        txt.Background = Brushes.AntiqueWhite
        Dim indx As Integer = lv1.SelectedIndex

        If e.Key = Key.Return Then
            If Not isWholeNumber.valid(txt.Text) Then
                txt.Background = Brushes.Yellow
                txt.ToolTip = "Pick Update Failed"
                Exit Sub
            End If

            txt.Background = Brushes.Transparent
            Dim qty As Integer = Convert.ToInt32(txt.Text)

            If Not Functions1.isDivisible(qty, dsRecords.Tables(0).Rows(indx)("uomMultiple")) Then
                MessageBox.Show(Strings1.UnitQuantityConversionNotDivisible(), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                txt.Text = dsRecords.Tables(0).Rows(indx)("Pick")
                txt.FontWeight = FontWeights.Regular
                txt.Background = Brushes.Transparent
                txt.ToolTip = "Press Enter to Update"
                Exit Sub
            End If

            If qty > dsRecords.Tables(0).Rows(indx)("OnOrder") Then
                MessageBox.Show("Pick Quantity greater than Sale Quantity", Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                txt.Text = dsRecords.Tables(0).Rows(indx)("Pick")
                txt.FontWeight = FontWeights.Regular
                txt.Background = Brushes.Transparent
                txt.ToolTip = "Press Enter to Update"
                Exit Sub
            End If

            txt.FontWeight = FontWeights.Regular
            txt.ToolTip = "Preview Updated"
            txt.Background = Brushes.LightGreen
            dsRecords.Tables(0).Rows(indx)("Pick") = qty
        End If

    End Sub

    ''' <summary>
    ''' Shows the quantity in bold while the typed number differs from the stored Pick, as a sign
    ''' that Return has not yet been pressed.
    ''' </summary>
    Private Sub PickQtyChanged_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
        Dim txt As TextBox = CType(e.Source, TextBox)
        txt.Focus()
        Dim ListViewItem As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, CType(txt, DependencyObject)), ListViewItem)
        If ListViewItem IsNot Nothing Then
            ListViewItem.IsSelected = True
        End If

        Dim indx As Integer = lv1.SelectedIndex

        If isWholeNumber.valid(txt.Text) Then
            Dim qty As Integer = Convert.ToInt32(txt.Text)
            If Not qty = dsRecords.Tables(0).Rows(indx)("Pick") Then
                txt.FontWeight = FontWeights.Bold
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows a light border on hover so the quantity box reads as editable.
    ''' </summary>
    Private Sub MouseEnter_UpdateMode(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim txtb As TextBox = CType(e.Source, TextBox)
        txtb.BorderBrush = Brushes.LightBlue
        txtb.BorderThickness = New Thickness(1)
    End Sub


    Private Sub MouseLeave_UpdateModeLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim txtb As TextBox = CType(e.Source, TextBox)
        txtb.BorderBrush = Brushes.Transparent
        txtb.BorderThickness = New Thickness(0)
    End Sub


    ''' <summary>
    ''' Selects the row that owns the clicked button, then toggles its picked state.
    ''' </summary>
    Private Sub Click_MarkAsShipped(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim b As Button = CType(e.Source, Button)

        Dim ListViewItem As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, CType(b, DependencyObject)), ListViewItem)
        If ListViewItem IsNot Nothing Then
            ListViewItem.IsSelected = True
        End If

        Dim content As ContentPresenter = TryCast(ItemsControl.ContainerFromElement(lv1, CType(b, DependencyObject)), ContentPresenter)
        Dim i As Integer = lv1.SelectedIndex
        UpdateTableWithPickStatus(i)
    End Sub

    ''' <summary>
    ''' Depth-first search of the visual tree. Each child is tested before its own subtree, and the
    ''' first match of type T is returned. Nothing is returned for a null start or when no match is
    ''' found.
    ''' </summary>
    Public Shared Function FindVisualChild(Of T As System.Windows.DependencyObject)(ByVal depObj As System.Windows.DependencyObject) As T
        If depObj IsNot Nothing Then
            For i As Integer = 0 To System.Windows.Media.VisualTreeHelper.GetChildrenCount(depObj) - 1
                Dim child As System.Windows.DependencyObject = System.Windows.Media.VisualTreeHelper.GetChild(depObj, i)
                If child IsNot Nothing AndAlso TypeOf child Is T Then
                    Return CType(child, T)
                End If
                Dim childOfChild As T = FindVisualChild(Of T)(child)
                If childOfChild IsNot Nothing Then
                    Return childOfChild
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Toggles a row's picked state. A picked row is simply unpicked and returns True. An unpicked
    ''' row becomes picked only with a positive Pick, a location, a quantity divisible by
    ''' uomMultiple, a lot number when one is required and a serial number when one is required. A
    ''' failed check returns False after a message. Rows with zero Pick or no location stay unpicked
    ''' but still return True.
    ''' </summary>
    Private Function UpdateTableWithPickStatus(k As Integer) As Boolean

        If CBool(dsRecords.Tables(0).Rows(k)("Picked")) Then
            dsRecords.Tables(0).Rows(k)("Ship") = bmpNotPosted
            dsRecords.Tables(0).Rows(k)("Picked") = False
            Return True
        Else
            'need a number in units without decimals
            If Convert.ToInt32(dsRecords.Tables(0).Rows(k)("LocationID")) > 0 Then
                ' Example: Pick 10 with uomMultiple 4 fails here because 10 does not divide into
                ' whole sale units.
                If Not Functions1.isDivisible(dsRecords.Tables(0).Rows(k)("Pick"), dsRecords.Tables(0).Rows(k)("uomMultiple")) Then
                    MessageBox.Show(Strings1.UnitQuantityConversionNotDivisible & " Line No " & (k + 1).ToString, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                End If

            End If

            If Convert.ToInt32(dsRecords.Tables(0).Rows(k)("Pick")) > 0 And Convert.ToInt32(dsRecords.Tables(0).Rows(k)("LocationID")) > 0 Then
                If Convert.ToBoolean(dsRecords.Tables(0).Rows(k)("LotReq")) And dsRecords.Tables(0).Rows(k)("LotNo").ToString = "" Then
                    dsRecords.Tables(0).Rows(k)("Ship") = bmpNotPosted
                    dsRecords.Tables(0).Rows(k)("Picked") = False
                    MessageBox.Show("Lot No required for Line No " & (k + 1).ToString, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                Else
                    dsRecords.Tables(0).Rows(k)("Ship") = bmpOK
                    dsRecords.Tables(0).Rows(k)("Picked") = True
                    If Convert.ToBoolean(dsRecords.Tables(0).Rows(k)("SerReq")) Then
                        ' SerialNo exists only when addSerialNoColumns added it, which it does
                        ' when any row requires serials.
                        If dsRecords.Tables(0).Rows(k)("SerialNo").ToString = "" Then
                            dsRecords.Tables(0).Rows(k)("Ship") = bmpNotPosted
                            dsRecords.Tables(0).Rows(k)("Picked") = False
                            MessageBox.Show("Serial No required for Line No " & (k + 1).ToString, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                            Return False
                        Else
                            dsRecords.Tables(0).Rows(k)("Ship") = bmpOK
                            dsRecords.Tables(0).Rows(k)("Picked") = True
                        End If
                    Else
                        dsRecords.Tables(0).Rows(k)("Ship") = bmpOK
                        dsRecords.Tables(0).Rows(k)("Picked") = True
                    End If
                End If
            End If
            Return True
        End If

    End Function

    ''' <summary>
    ''' Assigns a serial to a single-unit pick row, since larger quantities must be serialised
    ''' first, and the row must have a location. The chosen serial must come from the row's location
    ''' and must not be on another row. The server is told before SerialNo and SerialID are stored
    ''' locally.
    ''' </summary>
    Private Sub Click_SelectSerialNo(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim b As Button = CType(e.Source, Button)
        Dim ListViewItem As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, CType(b, DependencyObject)), ListViewItem)
        If ListViewItem IsNot Nothing Then
            ListViewItem.IsSelected = True
        End If

        Dim i As Integer = lv1.SelectedIndex

        If Convert.ToInt32(dsRecords.Tables(0).Rows(i)("Pick")) > 1 Then
            MessageBox.Show("Quantity must be serialised", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        If Convert.ToInt32(dsRecords.Tables(0).Rows(i)("LocationID")) <= 0 Then
            MessageBox.Show("Line must have pick location", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Dim win As New inv_serial_locations_dlg(dsRecords.Tables(0).Rows(i)("ItemNumber").ToString _
                                                , dsRecords.Tables(0).Rows(i)("Description").ToString _
                                                , Convert.ToInt32(dsRecords.Tables(0).Rows(i)("LocationID")) _
                                                , dsRecords.Tables(0).Rows(i)("Warehouse").ToString _
                                                , dsRecords.Tables(0).Rows(i)("Location").ToString _
                                                , Convert.ToInt32(dsRecords.Tables(0).Rows(i)("SerialID")) _
                                                , True)

        win.Top = (SystemParameters.PrimaryScreenHeight - win.Height) / 2
        win.Left = (SystemParameters.PrimaryScreenWidth - win.Width) / 2

        If win.ShowDialog() = True Then
            If win.returnLocationID <> Convert.ToInt32(dsRecords.Tables(0).Rows(i)("LocationID")) Then
                MessageBox.Show("Serial Location does not match", Me.Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If
            If SerialNoInUse(win.returnSerialID, i) Then
                MessageBox.Show("Serial No in use", Me.Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If
            ' UpdateSerialPickStatus logs its own errors and does not throw, so the local row is
            ' updated even if this call fails.
            UpdateSerialPickStatus(True, win.returnSerialID, CInt(dsRecords.Tables(0).Rows(i)("PickID")))

            dsRecords.Tables(0).Rows(i)("SerialNo") = win.returnSerialNo
            dsRecords.Tables(0).Rows(i)("SerialID") = win.returnSerialID

            dsRecords.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' Sends update type 1 for picked and 0 otherwise, with the fixed action name
    ''' "update_pickstatus". The service result is not checked.
    ''' </summary>
    Private Sub UpdateSerialPickStatus(isPicked As Boolean, SerialID As Integer, rowID As Integer)
        Try
            Dim serviceResult As Integer
            Dim updateType As Integer = 0
            If isPicked Then updateType = 1
            Dim mychannel As gartara.IOperations = ChannelFactoryOp.CreateChannel()
            serviceResult = mychannel.SerialHeaderUpdate(SerialID, rowID, "", "", updateType, "update_pickstatus", My.Settings.UserID, m_UserS)
            CType(mychannel, System.ServiceModel.Channels.IChannel).Close()
        Catch ex As Exception
            Dim str As String
            str = Me.Title + " , Error  - unable to update serial status  "
            WriteMsg(str, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' True when any other row already holds this SerialID.
    ''' </summary>
    Private Function SerialNoInUse(SerialID As Integer, row As Integer) As Boolean
        For i As Integer = 0 To dsRecords.Tables(0).Rows.Count - 1
            If Convert.ToInt32(dsRecords.Tables(0).Rows(i)("SerialID")) = SerialID And Not i = row Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Rows with a positive Pick that are marked picked, minus the scan key and image columns, form
    ''' the stock lines handed to the shipment dialog.
    ''' </summary>
    Private Function filterReadyToShip() As DataTable
        Dim dt As New DataTable
        dt = dsRecords.Tables(0).Clone
        For Each dr As DataRow In dsRecords.Tables(0).Rows
            If Convert.ToInt32(dr("Pick")) > 0 And Convert.ToBoolean(dr("Picked")) Then dt.ImportRow(dr)

        Next
        If dt.Columns.Contains("BarKey") Then dt.Columns.Remove("BarKey")
        If dt.Columns.Contains("Ship") Then dt.Columns.Remove("Ship")
        filterReadyToShip = dt
    End Function

    ''' <summary>
    ''' Returns True if at least one row has a positive Pick and is marked picked. Any other row
    ''' loses its Picked flag, for example a picked row whose Pick was later edited to 0, but its
    ''' Ship image is left as it was.
    ''' </summary>
    Private Function verifyPicked() As Boolean

        Dim row As Integer
        Dim isPicked As Boolean = False
        For row = 0 To dsRecords.Tables(0).Rows.Count - 1

            If Convert.ToInt32(dsRecords.Tables(0).Rows(row)("Pick")) > 0 And Convert.ToBoolean(dsRecords.Tables(0).Rows(row)("Picked")) Then
                isPicked = True

            Else
                dsRecords.Tables(0).Rows(row)("Picked") = False
            End If
        Next
        dsRecords.AcceptChanges()
        verifyPicked = isPicked
    End Function

    ''' <summary>
    ''' Needs at least one picked row. After a confirmed shipment it disables Print All, which also
    ''' turns off the leave prompt and serialisation until Refresh. It then shows the shipment
    ''' reference and, if requested, opens the invoice page for that shipment.
    ''' </summary>
    Private Sub btnPrintAll_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Dim isPicked As Boolean = verifyPicked()
        If Not isPicked Then MessageBox.Show("At least one location must be picked", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information) : Exit Sub
        Dim win As New ShipmentConfirmDialog(m_ShipMethodID, m_AddressID, txtAccountName.Text, m_AccountID)

        win.Top = (SystemParameters.PrimaryScreenHeight - win.Height) / 2
        win.Left = (SystemParameters.PrimaryScreenWidth - win.Width) / 2

        win.m_dtStockLines = filterReadyToShip()

        win.ShowDialog()
        If win.DialogResult = True AndAlso win.isShipped Then
            btnPrintAll.IsEnabled = False

            txtCaptionText.Text = "Shipment Reference: " & win.ShippingRefNo


            If chkInvoiceRec.IsChecked Then InvShip(win.ShipID)

        End If
    End Sub

    ''' <summary>
    ''' KeepAlive True keeps this page's state when returning from the invoice page.
    ''' </summary>
    Private Sub InvShip(ShipID As Integer)
        Dim dsp As NavigationService = NavigationService.GetNavigationService(Me)
        Me.KeepAlive = True
        Dim win As New SalesInvoicePage(ShipID)
        dsp.Navigate(win)
    End Sub

    ''' <summary>
    ''' Checking the box while the InvoiceShip setting is off counts as not permitted: the user gets
    ''' a denial and the box is cleared. With the setting on, any state is allowed.
    ''' </summary>
    Private Sub chk_EnterInvoice(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim ib As Boolean

        ib = Convert.ToBoolean(chkInvoiceRec.IsChecked)
        If My.Settings.InvoiceShip Then ib = False
        If ib Then
            UserPermissions.PermissionDenied()
            chkInvoiceRec.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' Undoes the subscription made in Page_Loaded and saves the barcode preference.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
        saveKeys()
    End Sub

    ''' <summary>
    ''' Stores the barcode checkbox as "True" or "False", which Page_Loaded reads back with
    ''' Convert.ToBoolean. If the page's key is missing, it creates the key path under Software
    ''' first. All errors are ignored, so a failed save loses only the preference.
    ''' </summary>
    Private Sub saveKeys()
        Try
            Dim regkey As Microsoft.Win32.RegistryKey
            regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(("SOFTWARE\Beltevex\" & Me.Name), True)
            If regkey IsNot Nothing Then
                regkey.SetValue("barcodes", chkPrintBarcodes.IsChecked.ToString)
                regkey.Close()
            Else
                'write to registry
                Dim regkey1, regkey2, sKey As Microsoft.Win32.RegistryKey
                regkey1 = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                regkey2 = regkey1.CreateSubKey("Beltevex")
                sKey = regkey2.CreateSubKey(Me.Name)
                sKey.SetValue("barcodes", chkPrintBarcodes.IsChecked.ToString)
                sKey.Close()
                regkey2.Close()
                regkey1.Close()
            End If
        Catch

        End Try
    End Sub
End Class
