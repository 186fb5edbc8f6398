' Runs the purchase receiving screen: choosing a supplier account loads its open order lines from
' the operations service into m_dtLines, and lines move from there into dtPreview by barcode scan
' or button, losing their place in the outstanding list. Preview rows are given warehouse
' locations, split for serial numbers and checked against the company service, then posted in one
' receiveOrderLines call, while btnReturn_Click collects lines into a separate dtReturns list. The
' flag lf blocks reloads while the account combo is being rebuilt by code, and the print cursors
' lp, pc and pt are reset by BeginPrint and then shared by both page renderers. The print flag and
' the warehouse and location indices are read from the current user's registry on load and written
' back on unload. Option Compare Text makes every = and <> on strings here case-insensitive,
' including tab-name dispatch and barcode matching.
Option Compare Text

Imports System.Drawing
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports Obmevel.Utils
Imports Microsoft.Win32
Imports Neodynamic.WinControls.BarcodeProfessional
Imports System.Windows.Controls.Primitives
Imports gartara
Imports pelrirex
Imports mireto
Imports valrevio.Functions1
Imports valrevio.globals1
Imports valrevio.globals2
Imports valrevio.PrintFunctions

Partial Public Class InventoryReceivingPage
#Region "printing local scope"
    ''' <summary>
    ''' Rows chosen for receiving, with the schema from setdgvPreview_style and bound to dgPreview.
    ''' btnPrintAll_Click posts this table as it stands, and btnSerialNosAdd_Click can swap it for a
    ''' new table object.
    ''' </summary>
    Private dtPreview As New DataTable("nodata")
    ''' <summary>
    ''' Return list filled by btnReturn_Click and printed through dgvPreviewReturnPrint; its columns
    ''' come from setdgvReturns_style.
    ''' </summary>
    Private dtReturns As New DataTable("nodata")

    ''' <summary>
    ''' loadLines replaces this with a copy of the service's table, and loadOrderLine deletes each
    ''' row it moves into dtPreview, so the grid shows only lines that are not in the preview.
    ''' </summary>
    Private m_dtLines As New DataTable 'available order lines only

    ''' <summary>
    ''' Load flag: while it is 0, cmbAccountIDs_SelectionChanged and loadpage do nothing, so
    ''' rebinding the account combo by code does not start a reload for each change. Callers set it
    ''' to 1 and then call cmbAccountIDs_IndexChanged themselves, so the reload runs once.
    ''' </summary>
    Private lf As Integer


    ''' <summary>
    ''' Print cursors shared by PrintPage and dgReturnNotePrint: lp is the next row to draw and
    ''' carries over between pages, pc counts pages already printed, and pt holds the total from
    ''' getPagePTCount. BeginPrint zeroes all three at the start of each preview or print pass.
    ''' </summary>
    Private lp, pc, pt As Integer
#End Region
#Region "barcode box local scope"
    ''' <summary>
    ''' One barcode renderer serves every row in PrintPage: setInitialBarcodeProperties sets its
    ''' geometry and symbology once, and only Code and Text change per row.
    ''' </summary>
    Private BarcodeProfessional1 As New BarcodeProfessional
    Private dtWareHouse As New DataTable
#End Region

    Private m_serialRequired As Boolean = False

#Region "receiving location"


    ''' <summary>
    ''' Warehouse combo index read from the registry in Page_Loaded and applied by
    ''' setupReceivingLocation. It stays 0 if the registry key is missing. It is a position in the
    ''' list, not a PlantID, so a reordered warehouse list restores a different entry.
    ''' </summary>
    Private m_warehouseIndex As Integer
    ''' <summary>
    ''' Location combo index, stored and restored like m_warehouseIndex. It is applied after the
    ''' warehouse selection has refilled the location list.
    ''' </summary>
    Private m_LocationIndex As Integer
#End Region



    ''' <summary>
    ''' A KeepAlive page keeps its instance across navigation, and Loaded fires again when the user
    ''' comes back; the early exit keeps the current lines and preview instead of reloading them.
    ''' The hyperlink handlers set KeepAlive before they navigate away.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs) Handles inv_receiving_page.Loaded
        statBarSettings()
        If KeepAlive = True Then
            Exit Sub
        End If

        Try

            ' Holding lf at 0 keeps the SelectionChanged events raised by loadIndexFull's
            ' rebinding from loading lines before setup is done.
            lf = 0

            setdgvPreview_style()
            setdgvReturns_style()

            Dim regKey As Microsoft.Win32.RegistryKey
            Dim kState As Integer = -1
            regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            ' Defaults used when a value is missing: print 1 turns the checkbox on, and -1 leaves
            ' the combos unselected. saveIndexes writes "True"/"False" and index strings, which
            ' Convert.ToBoolean and Convert.ToInt32 read back.
            If regKey IsNot Nothing Then
                chkAlwaysPrint.IsChecked = Convert.ToBoolean(regKey.GetValue("print", 1))
                m_warehouseIndex = Convert.ToInt32(regKey.GetValue("warehouse", -1))
                m_LocationIndex = Convert.ToInt32(regKey.GetValue("locindex", -1))
                regKey.Close()
            End If

            ' The account list is bound with lf at 0, then lf is set to 1 and one explicit
            ' IndexChanged clears the preview and loads the current tab.
            loadIndexFull()
            lf = 1
            cmbAccountIDs_IndexChanged()
            barcodefirsttimeload()
            setInitialBarcodeProperties()

            ' The checkbox starts from the user's InvoiceRec setting; chk_EnterInvoice later
            ' refuses to tick it when that setting is False.
            chkInvoiceRec.IsChecked = My.Settings.InvoiceRec

        Catch ex As Exception
            ' Any exception skips the remaining setup steps and is written to ErrorLog; the page
            ' stays open.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

#Region "printing local scope reference"

    ''' <summary>
    ''' Sets the barcode component's static license properties, then the instance geometry: bar
    ''' height 0.5, bar width from settings, and zero quiet zone and margins, so each barcode starts
    ''' exactly at the point PrintPage gives. A failure is only logged, and printing then uses the
    ''' component's own defaults.
    ''' </summary>
    Private Sub setInitialBarcodeProperties()
        Try
            BarcodeProfessional.LicenseOwner = "Jane Roe-Standard Edition-Developer License"
            BarcodeProfessional.LicenseKey = "YOUR_LICENSE_KEY"
            BarcodeProfessional1.BarHeight = 0.5
            BarcodeProfessional1.BarWidth = My.Settings.defBarWidth
            BarcodeProfessional1.QuietZoneWidth = 0!
            BarcodeProfessional1.TopMargin = 0
            BarcodeProfessional1.BottomMargin = 0

            BarcodeTypeSetsymbology()
        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to set barcode properties"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Code 128 with code set B covers printable ASCII, including the letters, digits and the
    ''' hyphen that barcodeKey produces.
    ''' </summary>
    Private Sub BarcodeTypeSetsymbology()

        BarcodeProfessional1.Symbology = Neodynamic.WinControls.BarcodeProfessional.Symbology.Code128

        BarcodeProfessional1.Code128CharSet = Code128.CodeSetB
    End Sub

    ''' <summary>
    ''' Builds the barcode text for row i as ItemNumber, a hyphen, then Quantity; item "AB12" with
    ''' quantity 5 gives "AB12-5". txtBarCode_KeyDown rebuilds the same string to match a scan, so
    ''' the two formats must stay the same.
    ''' </summary>
    Private Function barcodeKey(ByVal i As Integer) As String
        Return m_dtLines.Rows(i).Item("ItemNumber").ToString & "-" & m_dtLines.Rows(i).Item("Quantity").ToString
    End Function


    Private Sub barcodefirsttimeload()

    End Sub

    Private Sub statBarSettings()
    End Sub

#End Region

    Private Sub mnuAdminHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(sender As Object, e As RoutedEventArgs)
        Dim sh As New frmAbout
        sh.Show()
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs) Handles btnHelp.Click
        getHelpFile()
    End Sub

    ''' <summary>
    ''' Opens a new, non-modal manual window at the inventory section, centred on screen; each call
    ''' opens another window.
    ''' </summary>
    Private Sub getHelpFile()
        Dim sh2 As New ManualWindow(UserManual.InventoryIndex, Me.WindowTitle)
        sh2.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        sh2.Show()
    End Sub

    ''' <summary>
    ''' Goes back through the navigation journal when there is an entry; otherwise it navigates to a
    ''' new DashboardPage.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
            Exit Sub
        End If

        Dim n As NavigationService = NavigationService.GetNavigationService(Me)
        Dim page As New DashboardPage
        n.Navigate(page)
    End Sub

    ''' <summary>
    ''' Picks the table from the selected tab's name, so these literals must match the tab names in
    ''' the page markup. Any other tab copies nothing. The grid is copied as text with headers.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs) Handles btnCopyClipBoard.Click
        Dim ti As TabItem = CType(TabControl1.SelectedItem, TabItem)
        If ti.Name = "TabPageOustanding" Then
            Clipboard.SetDataObject(Strings2.TableToString(m_dtLines, True), True)
        ElseIf ti.Name = "TabPagePreviewLines" Then
            Clipboard.SetDataObject(Strings2.TableToString(dtPreview, True), True)
        ElseIf ti.Name = "TabPageReturnedPreviewLines" Then
            Clipboard.SetDataObject(Strings2.TableToString(dtReturns, True), True)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same tab dispatch as the clipboard copy, sending the matching table to Excel with
    ''' an empty title.
    ''' </summary>
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs) Handles btnExcelDatatable.Click
        Dim ti As TabItem = CType(TabControl1.SelectedItem, TabItem)
        If ti.Name = "TabPageOustanding" Then

            Dim excelPrint As New ExcelPrintData
            excelPrint.CopyToExcel(m_dtLines, "")
        ElseIf ti.Name = "TabPagePreviewLines" Then
            Dim excelPrint As New ExcelPrintData
            excelPrint.CopyToExcel(dtPreview, "")
        ElseIf ti.Name = "TabPageReturnedPreviewLines" Then
            Dim excelPrint As New ExcelPrintData
            excelPrint.CopyToExcel(dtReturns, "")
        End If

    End Sub

    ''' <summary>
    ''' Outstanding lines and returns print through PrintGrids from copies of their tables, so later
    ''' edits cannot change a job in progress. The preview tab instead uses the custom
    ''' receiving-note document in dgReturnNotePrintSet.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs) Handles btnPrintDatatable.Click
        Dim ti As TabItem = CType(TabControl1.SelectedItem, TabItem)
        If ti.Name = "TabPageOustanding" Then
            If m_dtLines.Rows.Count = 0 Then
                Exit Sub
            End If

            ' The report heading needs the selected account's Name and SelectedValue, so nothing
            ' prints without a selection.
            Dim y As Integer = cmbAccountIDs.SelectedIndex
            If y < 0 Then Exit Sub

            Dim PGrids As New PrintGrids
            PGrids.SourceTable = m_dtLines.Copy

            Dim drv As DataRowView = CType(cmbAccountIDs.SelectedItem, DataRowView)

            PGrids.PrintDatatable("Purchase Oustanding Lines", "Account:  " & drv("Name").ToString & "  (" & cmbAccountIDs.SelectedValue.ToString & ")", txtCaptionText.Text, "", True, True)
            Exit Sub
        End If

        If ti.Name = "TabPagePreviewLines" Then
            dgReturnNotePrintSet()
            Exit Sub
        End If

        If ti.Name = "TabPageReturnedPreviewLines" Then
            dgvPreviewReturnPrint()
            Exit Sub
        End If
    End Sub

    Private Function hasUomConversion() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Prints the return list with the supplier name and number in the heading and the current
    ''' status caption as subtitle. It needs a selected account for the same reason as the
    ''' outstanding print.
    ''' </summary>
    Private Sub dgvPreviewReturnPrint()
        Dim y As Integer = cmbAccountIDs.SelectedIndex
        If y < 0 Then Exit Sub

        Dim PGrids As New PrintGrids
        PGrids.SourceTable = dtReturns.Copy

        Dim drv As DataRowView = CType(cmbAccountIDs.SelectedItem, DataRowView)

        PGrids.PrintDatatable("Purchasing Returns", "Account:  " & drv("Name").ToString & "  (" & cmbAccountIDs.SelectedValue.ToString & ")", txtCaptionText.Text, "", False, True)

    End Sub


#Region "Print Document Data Grid"


    ''' <summary>
    ''' Builds a PrintDocument that calls dgReturnNotePrint for each page and BeginPrint at the
    ''' start of each pass. The preview dialog, sized to 65% of the primary screen, renders every
    ''' page once; Print renders them again, and BeginPrint resets lp so the printer pass starts at
    ''' row 0.
    ''' </summary>
    Private Sub dgReturnNotePrintSet()

        Try
            Dim p As New System.Drawing.Printing.PrintDocument
            AddHandler p.PrintPage, AddressOf dgReturnNotePrint
            AddHandler p.BeginPrint, AddressOf BeginPrint

            Dim previewDlg As New VR.PrintPreview.EnhancedPrintPreviewDialog()
            previewDlg.Width = CType(Forms.Screen.PrimaryScreen.Bounds.Width * 0.65, Integer)
            previewDlg.Height = CType(Forms.Screen.PrimaryScreen.Bounds.Height * 0.65, Integer)
            previewDlg.PrintPreviewControl.Zoom = 1.0#
            p.DocumentName = Me.Title
            p.DefaultPageSettings.Landscape = False
            p.PrinterSettings.Copies = 1
            previewDlg.Document = p
            ' The document goes to the printer only if the preview dialog returns OK; cancelling
            ' discards the job.
            If previewDlg.ShowDialog() = Forms.DialogResult.OK Then
                p.Print()
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
        End Try
    End Sub


    ''' <summary>
    ''' Draws one page of the receiving note from dtPreview, starting at row lp. Each page repeats
    ''' the title, logo, supplier, delivery note, address and column headings, then fills the
    ''' remaining height with rows and sets HasMorePages.
    ''' </summary>
    Private Sub dgReturnNotePrint(ByVal sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)

        Try
            Dim blueFnt As Font
            Dim redFnt As Font
            Dim tinyFnt As Font
            Dim mainFnt As Font
            Dim underLn As Font
            Dim ItalicUnderLn As Font
            Dim itmNoFont As Font
            Dim boldFnt As Font

            blueFnt = New Font("Arial", 14, System.Drawing.FontStyle.Regular)
            redFnt = New Font("Arial", 10, System.Drawing.FontStyle.Regular)

            mainFnt = New Font("Arial", 8, System.Drawing.FontStyle.Regular)
            tinyFnt = New Font("Arial", 8, System.Drawing.FontStyle.Regular)
            underLn = New Font("Arial", 8, System.Drawing.FontStyle.Bold)
            ItalicUnderLn = New Font("Arial", 8, System.Drawing.FontStyle.Italic)
            itmNoFont = New Font("Times New Roman", 8, System.Drawing.FontStyle.Bold)
            boldFnt = New Font("Arial", 8, System.Drawing.FontStyle.Regular)

            Dim Left As Single = e.MarginBounds.Left
            Dim top As Single = e.MarginBounds.Top

            Dim TinyHeight As Single = tinyFnt.GetHeight(e.Graphics)
            Dim mainHeight As Single = mainFnt.GetHeight(e.Graphics)
            Dim redHeight As Single = redFnt.GetHeight(e.Graphics)

            ' A fixed 25-unit band at the bottom is kept for printStandardFooter. csb is the
            ' divisor for the base column width, so a 650-unit margin width gives ColumnWidth 130.
            Dim FooterHeight As Single = 25
            Dim csb As Integer = 5

            Dim ColumnWidth As Integer = (e.MarginBounds.Right - e.MarginBounds.Left)
            ColumnWidth = CType(ColumnWidth / csb, Integer)

            ' A row is two main-font lines plus one red-font line: the main text line, a grey
            ' sub-line at top+redHeight, and spacing. One more main line is added below when any
            ' row shows a serial or lot number.
            Dim RowHeightNL As Single = mainHeight * 2 + redHeight
            Dim RowHeightNL2 As Single = 0
            Dim drawFormat As New StringFormat
            drawFormat.Trimming = StringTrimming.EllipsisCharacter
            Dim rightFormat As New StringFormat
            rightFormat.Alignment = StringAlignment.Far
            Dim centreFormat As New StringFormat
            centreFormat.Alignment = StringAlignment.Center
            Dim ColumnRECT As RectangleF
            ColumnRECT = New RectangleF(Left, top, ColumnWidth, mainHeight)

            e.Graphics.DrawString(CLabels.PurchasingReceivingNote, blueFnt, Brushes.Black, Left, top)
            ' yrLft is the horizontal centre of the margins; the logo and the right-hand header
            ' column start 125 units to the right of it.
            Dim yrLft As Single = CType(((e.MarginBounds.Right - e.MarginBounds.Left) / 2), Single)
            yrLft = yrLft + e.MarginBounds.Left
            Dim logoLft As Single = yrLft + 125

            ' The logo comes from the cache as bytes and is decoded again on every page; the image
            ' and stream are disposed right after drawing. Without logo bytes, nothing is drawn
            ' there.
            Dim logoBinImg() As Byte = AttributeCache.CompanyLogo

            If logoBinImg IsNot Nothing Then
                Dim myMemStream As New System.IO.MemoryStream(logoBinImg)
                myMemStream.Position = 0
                Dim curImage As System.Drawing.Image = System.Drawing.Image.FromStream(myMemStream)
                e.Graphics.DrawImage(curImage, logoLft, top, curImage.Width, curImage.Height)
                curImage.Dispose()
                myMemStream.Dispose()
            End If

            ' The header block is moved down by a fixed three red lines and one main line,
            ' whatever the logo's height.
            top = top + redHeight
            top = top + redHeight
            top = top + redHeight
            top = top + mainHeight

            ' Without a selected account the page stops after the title. HasMorePages keeps its
            ' default False, so the job ends at this page.
            Dim y As Integer = cmbAccountIDs.SelectedIndex
            If y < 0 Then
                disposeAll(blueFnt, redFnt, tinyFnt, mainFnt, underLn, ItalicUnderLn, itmNoFont, boldFnt)
                Exit Sub
            End If

            e.Graphics.DrawString("Supplier (" & cmbAccountIDs.SelectedValue.ToString & ")", ItalicUnderLn, Brushes.Black, Left, top)
            top = top + mainHeight

            Dim drv As DataRowView = CType(cmbAccountIDs.SelectedItem, DataRowView)

            e.Graphics.DrawString(drv("Name").ToString, redFnt, Brushes.Black, Left, top)
            top = top + redHeight
            top = top + mainHeight

            ' The header uses two columns: labels at the left margin, and a second column at yrLft
            ' + 125.
            e.Graphics.DrawString("Delivery Note No: ", ItalicUnderLn, Brushes.Black, Left, top)

            e.Graphics.DrawString("Date: ", ItalicUnderLn, Brushes.Black, yrLft + 125, top)
            top = top + mainHeight
            e.Graphics.DrawString(txtAdviceNoteNo.Text, mainFnt, Brushes.Black, Left, top)

            e.Graphics.DrawString(Now.ToString(settings.getDisplayDateformat), mainFnt, Brushes.Black, yrLft + 125, top)
            'delivery address name

            top = top + mainHeight * 2
            e.Graphics.DrawString("Delivery Address: ", ItalicUnderLn, Brushes.Black, Left, top)

            e.Graphics.DrawString("Status: ", ItalicUnderLn, Brushes.Black, yrLft + 125, top)
            top = top + mainHeight

            'status added

            e.Graphics.DrawString(txtCaptionText.Text, mainFnt, Brushes.Black, yrLft + 125, top)

            ' Right-column trace, starting from line A where the status text sits: the label goes
            ' to A+2 and the drop-ship text to A+3; top then moves back 3 lines to A, so the
            ' address prints on the left beside them, and the later +7 leaves room for a
            ' multi-line address.
            top = top + mainHeight * 2

            e.Graphics.DrawString("Address Type: ", ItalicUnderLn, Brushes.Black, yrLft + 125, top)
            top = top + mainHeight

            e.Graphics.DrawString(cmbDropShip.Text, mainFnt, Brushes.Black, yrLft + 125, top)
            top = top - mainHeight * 3



            ' The address text is the formatted string that readAdrDetails stored in
            ' txtAddress.Tag; it is empty until an address has been loaded.
            e.Graphics.DrawString(CType(txtAddress.Tag, String), mainFnt, Brushes.Black, Left, top)
            top = top + mainHeight * 7

            'serial nos / lot nos
            Dim serialnos As Boolean = False
            Dim lotnos As Boolean = False

            ' Checks every preview row first to decide whether the serial and lot sub-labels and
            ' the extra row height are needed. LotID is cast directly, so each row must hold a
            ' number there, which loadOrderLine provides.
            For x = 0 To dtPreview.Rows.Count - 1

                If dtPreview.Rows(x).Item("SerialNo").ToString <> "" Then
                    serialnos = True
                End If


                If CType(dtPreview.Rows(x).Item("LotID"), Integer) > 0 Then
                    lotnos = True
                End If

            Next


            If serialnos OrElse lotnos Then
                RowHeightNL = RowHeightNL + mainHeight
            End If

            ' The page total is worked out again on every page from the row count and where the
            ' table starts, and printStandardFooter uses it for the page count.
            pt = getPagePTCount(dtPreview.Rows.Count, CType(RowHeightNL, Decimal), RowHeightNL2, FooterHeight, CType(top + redHeight, Decimal), e.MarginBounds.Bottom)

            ' Headings and rows are drawn only while rows remain; a page requested only for the
            ' footer gets just the header block.
            If lp < dtPreview.Rows.Count Then
                ColumnRECT.Y = top
                ColumnRECT.X = Left

                ColumnRECT.Width = ColumnWidth
                ' Column positions follow from the widths: with Left 100 and ColumnWidth 130, item
                ' number starts at 100 (width 150), description at 250 (190), quantity at 440
                ' (70), warehouse at 510 (140) and location at 650.
                ColumnRECT.Width = ColumnWidth + 20
                e.Graphics.DrawString("ItemNumber", underLn, Brushes.Black, ColumnRECT, drawFormat)

                If serialnos Then
                    e.Graphics.DrawString("SerialNo", mainFnt, Brushes.Gray, Left, top + redHeight, drawFormat)
                End If

                ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X
                ColumnRECT.Width = ColumnWidth + 60

                e.Graphics.DrawString("Description", underLn, Brushes.Black, ColumnRECT, drawFormat)
                ColumnRECT.Y = ColumnRECT.Y + redHeight
                e.Graphics.DrawString("Unit, POUnit", mainFnt, Brushes.Gray, ColumnRECT, drawFormat)
                ColumnRECT.Y = ColumnRECT.Y - redHeight

                ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X
                ColumnRECT.Width = 70

                e.Graphics.DrawString("Quantity", underLn, Brushes.Black, ColumnRECT, centreFormat)
                ColumnRECT.Y = ColumnRECT.Y + redHeight
                e.Graphics.DrawString("POQ", mainFnt, Brushes.Gray, ColumnRECT, centreFormat)
                ColumnRECT.Y = ColumnRECT.Y - redHeight
                ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X
                ColumnRECT.Width = ColumnWidth + 10
                e.Graphics.DrawString("Warehouse", underLn, Brushes.Black, ColumnRECT, drawFormat)

                If lotnos Then
                    e.Graphics.DrawString("LotNo", ItalicUnderLn, Brushes.Gray, ColumnRECT.X, top + redHeight, drawFormat)
                End If


                ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X
                ColumnRECT.Width = ColumnWidth + 10
                e.Graphics.DrawString("Location", underLn, Brushes.Black, ColumnRECT, drawFormat)
                ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X
                Dim i2 As Integer = 0
                ' Leaves two red lines for the headings and sub-headings, draws a rule across the
                ' margins, then skips one main line before the first row.
                top = top + redHeight * 2
                Dim ptStart As New System.Drawing.Point(e.MarginBounds.Left, CType(top, Integer))
                Dim ptEnd As New System.Drawing.Point(e.MarginBounds.Right, CType(top, Integer))
                Dim LinePen As New Pen(Brushes.Black, 1)
                e.Graphics.DrawLine(LinePen, ptStart, ptEnd)
                LinePen.Dispose()
                top = top + mainHeight

                ' Number of rows that fit on the page, truncated: with Bottom 1050, top 400,
                ' footer 25 and row height 40, Fix(625 / 40) = 15.
                Dim iEnd As Integer = Fix((e.MarginBounds.Bottom - top - FooterHeight) / RowHeightNL)

                While i2 < iEnd

                    ColumnRECT.X = Left
                    ColumnRECT.Y = top

                    ' Stops early on the last page when fewer rows remain than fit.
                    If lp = dtPreview.Rows.Count Then Exit While

                    ColumnRECT.Width = ColumnWidth
                    ColumnRECT.Width = ColumnWidth + 20
                    e.Graphics.DrawString(dtPreview.Rows(lp).Item("ItemNumber").ToString, mainFnt, Brushes.Black, ColumnRECT, drawFormat)

                    ' The serial number is always drawn under the item number, even when the
                    ' heading was left out, and it prints blank when empty.
                    e.Graphics.DrawString(dtPreview.Rows(lp).Item("SerialNo").ToString, mainFnt, Brushes.Black, Left, top + redHeight, drawFormat)

                    ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X
                    ColumnRECT.Width = ColumnWidth + 60
                    e.Graphics.DrawString(dtPreview.Rows(lp).Item("Description").ToString, mainFnt, Brushes.Black, ColumnRECT, drawFormat)

                    Dim po As String = ""
                    ' The grey sub-line shows Unit alone, or "Unit; POUnit" when they differ: "EA"
                    ' and "BOX" print "EA; BOX". Text comparison here ignores case, so "ea"
                    ' against "EA" counts as equal.
                    If dtPreview.Rows(lp).Item("Unit").ToString <> dtPreview.Rows(lp).Item("POUnit").ToString Then po = "; " & dtPreview.Rows(lp).Item("POUnit").ToString
                    e.Graphics.DrawString(dtPreview.Rows(lp).Item("Unit").ToString & po, mainFnt, Brushes.Gray, ColumnRECT.X, top + redHeight, drawFormat)

                    ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X

                    ColumnRECT.Width = 70

                    ' Stock quantity prints with no decimals. PO quantity appears in grey with two
                    ' decimals below it only when the two numbers differ, for example Quantity 12
                    ' over POQuantity 2.00.
                    e.Graphics.DrawString(CType(dtPreview.Rows(lp).Item("Quantity"), Decimal).ToString("N0"), mainFnt, Brushes.Black, ColumnRECT, centreFormat)
                    If CType(dtPreview.Rows(lp).Item("Quantity"), Decimal) <> CType(dtPreview.Rows(lp).Item("POQuantity"), Decimal) Then
                        ColumnRECT.Y = ColumnRECT.Y + redHeight
                        e.Graphics.DrawString(CType(dtPreview.Rows(lp).Item("POQuantity"), Decimal).ToString("N2"), mainFnt, Brushes.Gray, ColumnRECT, centreFormat)
                        ColumnRECT.Y = ColumnRECT.Y - redHeight
                    End If

                    ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X
                    ColumnRECT.Width = ColumnWidth + 10
                    e.Graphics.DrawString(dtPreview.Rows(lp).Item("Warehouse").ToString, mainFnt, Brushes.Black, ColumnRECT, drawFormat)

                    If lotnos Then
                        e.Graphics.DrawString(dtPreview.Rows(lp).Item("LotNo").ToString, mainFnt, Brushes.Black, ColumnRECT.X, top + redHeight, drawFormat)
                    End If

                    ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X
                    ColumnRECT.Width = ColumnWidth + 10
                    e.Graphics.DrawString(dtPreview.Rows(lp).Item("Location").ToString, mainFnt, Brushes.Black, ColumnRECT, drawFormat)

                    ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X

                    Left = e.MarginBounds.Left
                    ColumnRECT.Y = top

                    ' lp is a field, so the next page resumes at the first row not yet drawn.
                    top = top + RowHeightNL
                    i2 = i2 + 1
                    lp = lp + 1
                End While
            End If


            ' Another page is requested while rows remain. Once all rows are drawn, one more page
            ' is requested only if less than FooterHeight + RowHeightNL2 is left below the last
            ' row; with RowHeightNL2 at 0 that is just the 25-unit footer band.
            If lp < dtPreview.Rows.Count Then
                e.HasMorePages = True
            Else
                If e.MarginBounds.Bottom - top < FooterHeight + RowHeightNL2 Then
                    e.HasMorePages = True
                Else
                    e.HasMorePages = False
                End If
            End If

            ' pc is increased before the footer is drawn, so the first page's footer shows page 1.
            pc = pc + 1
            printStandardFooter(pc, pt, e)
            disposeAll(blueFnt, redFnt, tinyFnt, mainFnt, underLn, ItalicUnderLn, itmNoFont, boldFnt)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Defines the preview schema. loadOrderLine, validatePreview, the printers and the posting
    ''' call all read these columns by name. The ID and conversion columns are set to
    ''' MappingType.Hidden, which the DataTable XML writer leaves out.
    ''' </summary>
    Private Sub setdgvPreview_style()
        dtPreview.Columns.Clear()

        dtPreview.Columns.Add("LineNo", GetType(String))
        dtPreview.Columns.Add("ItemNumber", GetType(String))
        dtPreview.Columns.Add("Description", GetType(String))
        ' Quantity is the integer stock quantity and POQuantity the order-unit quantity;
        ' updatePOQuantityChange keeps Quantity = POQuantity × uomMultiple.
        dtPreview.Columns.Add("Quantity", GetType(Integer))
        dtPreview.Columns.Add("Unit", GetType(String))
        dtPreview.Columns.Add("POQuantity", GetType(Decimal))
        dtPreview.Columns.Add("POUnit", GetType(String))
        dtPreview.Columns.Add("Warehouse", GetType(String))
        dtPreview.Columns.Add("Location", GetType(String))
        dtPreview.Columns.Add("uomMultiple", GetType(Decimal))
        ' LocationID works as a code: 0 means no location chosen yet, -1 a non-stock item, -2 drop
        ' ship, and a positive value a real stock location. The location checks skip negative
        ' values.
        dtPreview.Columns.Add("LocationID", GetType(Long))
        dtPreview.Columns.Add("OrderSourceID", GetType(Int32))
        dtPreview.Columns.Add("JobNoID", GetType(Int32))
        dtPreview.Columns.Add("SerialID", GetType(Int32))
        dtPreview.Columns.Add("SerialNo", GetType(String))
        dtPreview.Columns.Add("LotID", GetType(Int32)) 'lot no id
        dtPreview.Columns.Add("LotNo", GetType(String)) 'lot no


        dtPreview.Columns("SerialID").ColumnMapping = MappingType.Hidden
        dtPreview.Columns("LocationID").ColumnMapping = MappingType.Hidden
        dtPreview.Columns("OrderSourceID").ColumnMapping = MappingType.Hidden
        dtPreview.Columns("JobNoID").ColumnMapping = MappingType.Hidden
        dtPreview.Columns("uomMultiple").ColumnMapping = MappingType.Hidden
        dtPreview.Columns("LotID").ColumnMapping = MappingType.Hidden

        ' Binding to DefaultView makes inserts and deletes in dtPreview show in the grid at once.
        dgPreview.ItemsSource = dtPreview.DefaultView

    End Sub

    ''' <summary>
    ''' Return-list schema: Notes holds the delivery note number, and the location and value columns
    ''' are filled with fixed placeholders by btnReturn_Click.
    ''' </summary>
    Private Sub setdgvReturns_style()
        dtReturns.Columns.Clear()

        dtReturns.Columns.Add("LineNo", GetType(String))
        dtReturns.Columns.Add("ItemNumber", GetType(String))
        dtReturns.Columns.Add("Description", GetType(String))
        dtReturns.Columns.Add("Quantity", GetType(Integer))
        dtReturns.Columns.Add("Notes", GetType(String))
        dtReturns.Columns.Add("Warehouse", GetType(String))
        dtReturns.Columns.Add("Location", GetType(String))
        dtReturns.Columns.Add("UnitValue", GetType(Decimal))
        dtReturns.Columns.Add("LocationID", GetType(Integer))

        dtReturns.Columns("Warehouse").ColumnMapping = MappingType.Hidden
        dtReturns.Columns("Location").ColumnMapping = MappingType.Hidden
        dtReturns.Columns("UnitValue").ColumnMapping = MappingType.Hidden
        dtReturns.Columns("LocationID").ColumnMapping = MappingType.Hidden

        dgReturn.ItemsSource = dtReturns.DefaultView

    End Sub

    ''' <summary>
    ''' Rebuilds the account list and selects the same position again. Selection is by index, not
    ''' account number, so a list that has changed can restore a different supplier. lf stops the
    ''' rebinding from reloading more than once.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs) Handles btnRefresh.Click

        lf = 0
        Dim y As Integer = cmbAccountIDs.SelectedIndex
        loadIndexFull()
        cmbAccountIDs.SelectedIndex = y
        lf = 1
        cmbAccountIDs_IndexChanged()

    End Sub

    ''' <summary>
    ''' Opens the open-PO location analysis report. KeepAlive keeps this page's state for the return
    ''' trip, and the link is recoloured to mark it as visited.
    ''' </summary>
    Private Sub hyDocumentsRptDeliveriesLocations_Click(sender As Object, e As MouseButtonEventArgs)

        KeepAlive = True
        Dim hyp As TextBlock = CType(e.Source, TextBlock)

        Dim n As NavigationService = NavigationService.GetNavigationService(Me)
        Dim page As New ReportComboPage(ReportEnums.RptCombo3.PurchasingOpenPOLocationAnalysis, "")
        n.Navigate(page)


        hyp.Foreground = System.Windows.Media.Brushes.DarkRed
    End Sub

#Region "locations"
    ''' <summary>
    ''' Binds the warehouse combo to the cached storage-plant table, with PlantID as the value and
    ''' no initial selection. It returns False after a message box if the cache lookup throws;
    ''' setupReceivingLocation ignores the return value.
    ''' </summary>
    Private Function getPlantIndex() As Boolean
        Try
            cmbWarehouseTransfer.SelectedValuePath = "PlantID"
            cmbWarehouseTransfer.DisplayMemberPath = "Name"
            cmbWarehouseTransfer.ItemsSource = AttributeCache.WarehouseIndex(DocumentEnums.PlantTypes.Storage).DefaultView
            cmbWarehouseTransfer.SelectedIndex = -1
        Catch ex As Exception
            MsgBox("Database error - unable to load warehouse index")
            Return False
        End Try
        Return True
    End Function
    Private Sub cmbWarehouseTransfer_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbWarehouseTransfer.SelectionChanged
        loadlocations()
        ' SelectionChanged bubbles, so marking it handled keeps TabControl1_SelectionChanged from
        ' treating a warehouse change as a tab change and calling loadpage.
        e.Handled = True
    End Sub

    Private Sub cmbWarehouseTransferLocation_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbWarehouseTransferLocation.SelectionChanged
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Reloads the location list for the selected warehouse from the company service. The locations
    ''' are added as plain strings, so callers read the chosen location from Text. The text is
    ''' cleared so a location from the previous warehouse is not applied to the new one.
    ''' </summary>
    Private Sub loadlocations()
        Try
            cmbWarehouseTransferLocation.Items.Clear()
            If cmbWarehouseTransfer.SelectedIndex < 0 Then Exit Sub

            Dim com As gartara.ICompany = ChannelFactoryC.CreateChannel
            Dim dt As DataTable = com.PlantLocationsLoad(True, Convert.ToInt32(cmbWarehouseTransfer.SelectedValue), My.Settings.UserID, m_UserS).Copy
            For x = 0 To dt.Rows.Count - 1

                cmbWarehouseTransferLocation.Items.Add(dt.Rows(x).Item("Location"))

            Next
            CType(com, ICommunicationObject).Close()
            cmbWarehouseTransferLocation.Text = ""
        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error - Unable to load locations  "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Runs for real tab changes; child grids and combos mark their own SelectionChanged events
    ''' handled so that their bubbled events do not reach this handler.
    ''' </summary>
    Private Sub TabControl1_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles TabControl1.SelectionChanged

        TabControl1.Focus()

        Dim ti As TabItem = CType(TabControl1.SelectedItem, TabItem)
        loadpage(ti.Name)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Loads the data for a tab, except while lf is 0. Outstanding lines are reloaded only when the
    ''' preview is empty, because a reload would bring back lines already moved to the preview.
    ''' </summary>
    Private Sub loadpage(ByVal tabname As String)
        If lf = 0 Then Exit Sub

        Dim ti As TabItem = CType(TabControl1.SelectedItem, TabItem)
        If tabname = "TabPageOustanding" Then
            If dtPreview.Rows.Count = 0 Then
                loadLines()
            End If

            setCaptionText()
            Exit Sub
        End If

        If tabname = "TabPagePreviewLines" Then

            ' The first visit to the preview tab fills the warehouse combo and restores the saved
            ' warehouse and location.
            setupReceivingLocation()
            txtCaptionText.Text = pelrirex.Strings1.StatusPreview
            Exit Sub
        End If

        If tabname = "TabPageReturnedPreviewLines" Then

            txtCaptionText.Text = pelrirex.Strings1.StatusPreview()

            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Prints the barcode sheet for the outstanding lines, then focuses the scan box so scanning
    ''' can start right away.
    ''' </summary>
    Private Sub btnPrintBarCodes_Click(sender As Object, e As RoutedEventArgs) Handles btnPrintBarCodes.Click
        printPO()
        txtBarCode.Focus()

    End Sub

    ''' <summary>
    ''' Runs only while the warehouse combo is empty, that is once per page instance. Setting the
    ''' warehouse index raises its SelectionChanged, which calls loadlocations, so the location list
    ''' is filled before the saved location index is applied.
    ''' </summary>
    Private Sub setupReceivingLocation()
        If cmbWarehouseTransfer.Items.Count = 0 Then
            getPlantIndex()
            cmbWarehouseTransfer.SelectedIndex = Me.m_warehouseIndex
            cmbWarehouseTransferLocation.SelectedIndex = Me.m_LocationIndex
        End If
    End Sub

    ''' <summary>
    ''' Gets the supplier accounts with open PO lines from the operations service and binds them
    ''' with AccountNo as the selected value; the channel is closed after the call.
    ''' </summary>
    Private Sub loadIndexFull()

        Dim op As gartara.IOperations = ChannelFactoryOp.CreateChannel

        cmbAccountIDs.SelectedValuePath = "AccountNo"
        cmbAccountIDs.ItemsSource = op.poLinesAccountIndex("byvalue", True, 0, My.Settings.UserID, m_UserS).DefaultView
        CType(op, ICommunicationObject).Close()
    End Sub

    ''' <summary>
    ''' Switching accounts clears the preview and return lists through indexBinding, then reloads
    ''' the current tab, so lines not yet posted for the previous supplier are dropped.
    ''' </summary>
    Private Sub cmbAccountIDs_IndexChanged()
        Me.Cursor = Cursors.Wait

        indexBinding()

        Dim ti As TabItem = CType(TabControl1.SelectedItem, TabItem)
        loadpage(ti.Name)
        cmbAccountIDs.ToolTip = Strings1.RecordsFound(cmbAccountIDs.Items.Count)
        Me.Cursor = Cursors.Arrow
    End Sub


    Private Sub cmbDropShip_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbDropShip.SelectionChanged

        e.Handled = True

    End Sub

    ''' <summary>
    ''' Fills the address display and stores a formatted address in its Tag for the receiving note.
    ''' The name shown comes from the AccountName setting; dsLine 2 uses the customer account name
    ''' instead, and UseName (forced on for dsLine 1) uses the address row's Name. An empty table
    ''' shows the not-found text and leaves Tag empty.
    ''' </summary>
    Private Sub readAdrDetails(ByVal dt As DataTable, ByVal dsLine As Integer)
        txtAddress.Inlines.Clear()
        txtAddress.Tag = ""

        If dt.Rows.Count = 0 Then
            txtAddress.Text = Strings1.AddressNotfound
            Exit Sub
        End If

        Dim AccountName As String = My.Settings.AccountName

        Dim adr As String = dt.Rows(0).Item("Contact").ToString
        If dsLine = 1 Then
            dt.Rows(0).Item("UseName") = True
        ElseIf dsLine = 2 Then

            Dim dtTemp As DataTable = AccountBalance(ReportEnums.Source.Customer, dt.Rows(0).Item("AccountID"), "")
            AccountName = dtTemp.Rows(0).Item("AccountName")


        End If

        ' Runs after the dsLine branches, so for dsLine 1 the address Name always wins over the
        ' setting or the looked-up account name.
        If dt.Rows(0).Item("UseName") Then AccountName = dt.Rows(0).Item("Name")

        Dim hypCont As Run
        If adr.Length > 0 Then
            hypCont = New Run(adr & " ")
            txtAddress.Inlines.Add(hypCont)
        End If

        Dim hyp As New Run(AccountName & "   ")
        hyp.FontWeight = FontWeights.DemiBold

        Dim cnt As New Run(dt.Rows(0).Item("Street").ToString & " " & dt.Rows(0).Item("Line2").ToString & " " & dt.Rows(0).Item("Line3").ToString & " " & dt.Rows(0).Item("PostCode").ToString & " " & dt.Rows(0).Item("Country").ToString)
        txtAddress.Inlines.Add(hyp)
        txtAddress.Inlines.Add(cnt)

        ' The Tag gets the formatted address built from the first row and the chosen name;
        ' dgReturnNotePrint prints this string.
        txtAddress.Tag = Addresses.AddressString(dt, AccountName, 0, True)


    End Sub

    ''' <summary>
    ''' Ignored while lf is 0, so changing the combo by code does not reload; the event is always
    ''' marked handled so it does not reach the TabControl handler.
    ''' </summary>
    Private Sub cmbAccountIDs_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cmbAccountIDs.SelectionChanged
        If lf = 0 Then
            e.Handled = True
            Exit Sub
        End If
        cmbAccountIDs_IndexChanged()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Same reset and reload as cmbAccountIDs_IndexChanged, but without the wait cursor or the
    ''' record-count tooltip.
    ''' </summary>
    Private Sub btnGoIndex_Click(sender As Object, e As RoutedEventArgs) Handles btnGoIndex.Click

        indexBinding()

        Dim ti As TabItem = CType(TabControl1.SelectedItem, TabItem)
        loadpage(ti.Name)
    End Sub

    ''' <summary>
    ''' Clears the preview and re-enables the post button, which a successful post disables; this is
    ''' the only place shown that enables it again.
    ''' </summary>
    Private Function indexBinding() As Boolean
        clearPreview()
        btnPrintAll.IsEnabled = True
        Return True
    End Function

    ''' <summary>
    ''' After a confirmed search the account combo is rebound to the search result alone. lf is held
    ''' at 0 during rebinding, then one explicit IndexChanged loads the lines.
    ''' </summary>
    Private Sub btnAccount_Search(sender As Object, e As RoutedEventArgs)


        Dim i As Integer = 0
        Dim snd As New AccountIndexDialog(i.ToString, -1)
        snd.isCustomer = False
        snd.Top = (SystemParameters.PrimaryScreenHeight - snd.Height) / 2
        snd.Left = (SystemParameters.PrimaryScreenWidth - snd.Width) / 2

        If snd.ShowDialog = True Then
            lf = 0

            cmbAccountIDs.ItemsSource = Nothing

            cmbAccountIDs.SelectedValuePath = "AccountNo"
            cmbAccountIDs.ItemsSource = SupplierIndexFind("", 0, snd.retnAccountID.ToString, True, True).DefaultView
            lf = 1
            cmbAccountIDs_IndexChanged()

        End If
    End Sub
#Region "Printing Sub Program: "

    ''' <summary>
    ''' Prints barcode labels for the outstanding lines through the same preview-then-print flow as
    ''' the receiving note. Without any installed printer it shows a message and returns False. It
    ''' returns True whether or not the user went on to print.
    ''' </summary>
    Private Function printPO() As Boolean

        Try
            If System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count <= 0 Then
                MsgBox("No installed printers found", MsgBoxStyle.OkOnly, Title)
                Return False
            End If

            Dim p As New System.Drawing.Printing.PrintDocument
            AddHandler p.PrintPage, AddressOf PrintPage
            AddHandler p.BeginPrint, AddressOf BeginPrint

            Dim previewDlg As New VR.PrintPreview.EnhancedPrintPreviewDialog()
            previewDlg.Width = CType(Forms.Screen.PrimaryScreen.Bounds.Width * 0.65, Integer)
            previewDlg.Height = CType(Forms.Screen.PrimaryScreen.Bounds.Height * 0.65, Integer)
            previewDlg.PrintPreviewControl.Zoom = 1.0#
            p.DocumentName = Me.Title
            p.DefaultPageSettings.Landscape = False
            p.PrinterSettings.Copies = 1

            previewDlg.Document = p
            Dim result As Forms.DialogResult = previewDlg.ShowDialog()
            If result = Windows.Forms.DialogResult.OK Then
                p.Print()
            End If
            Return True
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Starts each preview or print pass at the first row with the page counters at zero; both page
    ''' renderers depend on this.
    ''' </summary>
    Private Sub BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
        lp = 0
        pc = 0
        pt = 0
    End Sub

    ''' <summary>
    ''' Draws one page of the barcode sheet from m_dtLines starting at row lp. Each row is a text
    ''' line followed by a Code 128 barcode for barcodeKey, and the page header repeats the supplier
    ''' and the date.
    ''' </summary>
    Private Sub PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        Dim headerFnt As New Font("Arial", 14, System.Drawing.FontStyle.Regular)
        Dim nlFnt As New Font("Times New Roman", 12, System.Drawing.FontStyle.Regular)
        Dim tinyFnt As New Font("Arial", 8, System.Drawing.FontStyle.Regular)
        Dim mainFnt As New Font("Arial", 7, System.Drawing.FontStyle.Regular)
        Dim underLn As New Font("Arial", 7, System.Drawing.FontStyle.Bold)
        Dim ItalicUnderLn As New Font("Arial", 7, System.Drawing.FontStyle.Italic)
        Dim itmNoFont As New Font("Times New Roman", 7, System.Drawing.FontStyle.Bold)
        Dim boldFnt As New Font("Arial", 7, System.Drawing.FontStyle.Regular)
        Dim Left As Single = e.MarginBounds.Left
        Dim top As Single = e.MarginBounds.Top

        Dim TinyHeight As Single = tinyFnt.GetHeight(e.Graphics)
        Dim mainHeight As Single = mainFnt.GetHeight(e.Graphics)
        Dim nlHeight As Single = nlFnt.GetHeight(e.Graphics)

        Dim FooterHeight As Single = 25
        Dim csb As Integer = 5
        Dim lineContract As Boolean = False

        ' The contract column is added only when at least one line has a ContractNo, which raises
        ' the divisor to 6: a 650-unit width gives 108 per column instead of 130.
        For x = 0 To m_dtLines.Rows.Count - 1
            If m_dtLines.Rows(x).Item("ContractNo").ToString <> "" Then
                lineContract = True
                Exit For

            End If

        Next

        If lineContract Then csb = csb + 1

        Dim ColumnWidth As Integer = (e.MarginBounds.Right - e.MarginBounds.Left)
        ColumnWidth = CType(ColumnWidth / csb, Integer)

        ' Each row has one line in the 12-point font for text plus twelve 7-point lines for the
        ' barcode below it.
        Dim RowHeightNL As Single = mainHeight * 12 + nlHeight
        Dim RowHeightNL2 As Single = 0
        Dim drawFormat As New StringFormat
        drawFormat.Trimming = StringTrimming.EllipsisCharacter
        Dim rightFormat As New StringFormat
        rightFormat.Alignment = StringAlignment.Far
        Dim centreFormat As New StringFormat
        centreFormat.Alignment = StringAlignment.Center
        Dim ColumnRECT As RectangleF
        ColumnRECT = New RectangleF(Left, top, ColumnWidth, mainHeight)

        e.Graphics.DrawString("Purchasing - Open Order Lines", headerFnt, Brushes.Black, Left, top)
        Dim yrLft As Single = CType(((e.MarginBounds.Right - e.MarginBounds.Left) / 2), Single)
        yrLft = yrLft + e.MarginBounds.Left
        Dim logoLft As Single = yrLft + 125

        Dim logoBinImg() As Byte = AttributeCache.CompanyLogo

        If logoBinImg IsNot Nothing Then
            Dim myMemStream As New System.IO.MemoryStream(logoBinImg)
            myMemStream.Position = 0
            Dim curImage As System.Drawing.Image = System.Drawing.Image.FromStream(myMemStream)
            e.Graphics.DrawImage(curImage, logoLft, top, curImage.Width, curImage.Height)
            curImage.Dispose()
            myMemStream.Dispose()
        End If

        top = top + nlHeight
        top = top + nlHeight
        top = top + nlHeight
        top = top + mainHeight

        ' Same early exit as the receiving note: without an account only the title is drawn and
        ' the job ends.
        Dim y As Integer = cmbAccountIDs.SelectedIndex
        If y < 0 Then
            disposeAll(headerFnt, nlFnt, tinyFnt, mainFnt, underLn, ItalicUnderLn, itmNoFont, boldFnt)
            Exit Sub
        End If

        e.Graphics.DrawString("Supplier (" & cmbAccountIDs.SelectedValue.ToString & ")", ItalicUnderLn, Brushes.Black, Left, top)
        top = top + nlHeight

        Dim drv As DataRowView = CType(cmbAccountIDs.SelectedItem, DataRowView)

        e.Graphics.DrawString(drv("Name").ToString, nlFnt, Brushes.Black, Left, top)
        top = top + nlHeight
        top = top + mainHeight
        e.Graphics.DrawString("Date: " & Now.ToString(settings.getDisplayDateformat), mainFnt, Brushes.Black, Left, top)
        top = top + nlHeight

        Dim ptStart As New System.Drawing.Point(e.MarginBounds.Left, CType(top, Integer))
        Dim ptEnd As New System.Drawing.Point(e.MarginBounds.Right, CType(top, Integer))
        Dim LinePen As New Pen(Brushes.Black, 1)
        e.Graphics.DrawLine(LinePen, ptStart, ptEnd)
        LinePen.Dispose()
        top = top + mainHeight

        pt = getPagePTCount(m_dtLines.Rows.Count, CType(RowHeightNL, Decimal), RowHeightNL2, FooterHeight, CType(top + nlHeight, Decimal), e.MarginBounds.Bottom)

        If lp < m_dtLines.Rows.Count Then
            ColumnRECT.Y = top
            ColumnRECT.X = Left

            ColumnRECT.Width = ColumnWidth
            e.Graphics.DrawString("Line No", mainFnt, Brushes.Black, ColumnRECT, drawFormat)

            ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X

            If lineContract Then
                ColumnRECT.Width = ColumnWidth
                e.Graphics.DrawString("ContractNo", mainFnt, Brushes.Black, ColumnRECT, drawFormat)
                ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X
            End If

            ColumnRECT.Width = ColumnWidth + 20
            e.Graphics.DrawString("ItemNumber", mainFnt, Brushes.Black, ColumnRECT, drawFormat)
            ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X
            ColumnRECT.Width = ColumnWidth + 75
            e.Graphics.DrawString("Description", mainFnt, Brushes.Black, ColumnRECT, drawFormat)
            ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X

            ColumnRECT.Width = 60
            e.Graphics.DrawString("PO Quantity", mainFnt, Brushes.Black, ColumnRECT, centreFormat)
            ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X

            ' The PO unit column is ColumnWidth - 65 wide and right-aligned, so it ends under its
            ' heading.
            ColumnRECT.Width = ColumnWidth - 65
            e.Graphics.DrawString("PO Unit", mainFnt, Brushes.Black, ColumnRECT, rightFormat)
            ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X
            Dim i2 As Integer = 0


            top = top + nlHeight
            Dim iEnd As Integer = Fix((e.MarginBounds.Bottom - top - FooterHeight) / RowHeightNL)

            While i2 < iEnd

                ColumnRECT.X = Left
                ColumnRECT.Y = top

                If lp = m_dtLines.Rows.Count Then Exit While

                ColumnRECT.Width = ColumnWidth
                e.Graphics.DrawString(m_dtLines.Rows(lp).Item("LineNo").ToString, mainFnt, Brushes.Black, ColumnRECT, drawFormat)

                ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X

                If lineContract Then
                    ColumnRECT.Width = ColumnWidth
                    e.Graphics.DrawString(m_dtLines.Rows(lp).Item("ContractNo").ToString, mainFnt, Brushes.Black, ColumnRECT, drawFormat)
                    ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X
                End If


                ColumnRECT.Width = ColumnWidth + 20
                e.Graphics.DrawString(m_dtLines.Rows(lp).Item("ItemNumber").ToString, mainFnt, Brushes.Black, ColumnRECT, drawFormat)
                ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X

                ColumnRECT.Width = ColumnWidth + 75
                e.Graphics.DrawString(m_dtLines.Rows(lp).Item("Description").ToString, mainFnt, Brushes.Black, ColumnRECT, drawFormat)
                ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X


                ColumnRECT.Width = 60
                e.Graphics.DrawString(CType(m_dtLines.Rows(lp).Item("POQuantity"), Decimal).ToString("N2"), mainFnt, Brushes.Black, ColumnRECT, centreFormat)
                ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X
                ColumnRECT.Width = ColumnWidth - 65
                Dim nx As Integer = CType(ColumnRECT.X, Integer)
                e.Graphics.DrawString(m_dtLines.Rows(lp).Item("POUnit").ToString, mainFnt, Brushes.Black, ColumnRECT, rightFormat)
                ColumnRECT.X = ColumnRECT.Width + ColumnRECT.X

                Left = e.MarginBounds.Left
                ColumnRECT.Y = top

                top = top + nlHeight

                ' Sets the barcode value for this row and leaves the caption text empty, then
                ' draws it at the left margin just below the row's text line.
                BarcodeProfessional1.Code = barcodeKey(lp)

                BarcodeProfessional1.Text = ""

                BarcodeProfessional1.DrawOnCanvas(e.Graphics, New System.Drawing.PointF(Left, top))
                top = top + mainHeight * 12

                i2 = i2 + 1
                lp = lp + 1
            End While
        End If


        ' Same end-of-job rule as the receiving note, with RowHeightNL2 at 0.
        If lp < m_dtLines.Rows.Count Then
            e.HasMorePages = True
        Else
            If e.MarginBounds.Bottom - top < FooterHeight + RowHeightNL2 Then
                e.HasMorePages = True
            Else
                e.HasMorePages = False
            End If
        End If

        pc = pc + 1
        printStandardFooter(pc, pt, e)
        disposeAll(headerFnt, nlFnt, tinyFnt, mainFnt, underLn, ItalicUnderLn, itmNoFont, boldFnt)

    End Sub

    ''' <summary>
    ''' Disposes each argument that is not Nothing; the page renderers use it to release all their
    ''' fonts at each normal exit.
    ''' </summary>
    Private Sub disposeAll(ParamArray items() As IDisposable)
        For Each item As IDisposable In items
            If item IsNot Nothing Then item.Dispose()
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Loads the selected supplier's open lines. The selected account row supplies the AddressID,
    ''' ShipMethodID and dsLine values passed to the service. Table 0 of the result becomes
    ''' m_dtLines; a second table, when present, is the delivery address.
    ''' </summary>
    Private Sub loadLines() 'live load (when preview is empty)
        Try

            Dim y As Integer = cmbAccountIDs.SelectedIndex
            If y < 0 Then Exit Sub


            Dim drv As DataRowView = CType(cmbAccountIDs.SelectedItem, DataRowView)


            Dim op As gartara.IOperations = ChannelFactoryOp.CreateChannel

            Dim ds As DataSet = op.poLinesLoad(Convert.ToInt32(cmbAccountIDs.SelectedValue), True, drv.Item("AddressID"), drv.Item("ShipMethodID"), drv.Item("dsLine"), My.Settings.UserID, m_UserS)

            CType(op, ICommunicationObject).Close()

            ' dsLine is used directly as the drop-ship combo's index, so the combo's items must be
            ' in dsLine order.
            cmbDropShip.SelectedIndex = drv.Item("dsLine")

            ' The address is refreshed only when the service returns exactly two tables; otherwise
            ' the display and its Tag keep the previous content.
            If ds.Tables.Count = 2 Then
                readAdrDetails(ds.Tables(1), drv.Item("dsLine"))
            End If

            m_dtLines = ds.Tables(0).Copy

            ' Each of these column names must exist in the service table, or the lookup gives
            ' Nothing and the exception falls to the catch before the grid is rebound.
            m_dtLines.Columns("StatusID").ColumnMapping = MappingType.Hidden
            m_dtLines.Columns("OrderSourceID").ColumnMapping = MappingType.Hidden
            m_dtLines.Columns("AccountNo").ColumnMapping = MappingType.Hidden
            m_dtLines.Columns("uomID").ColumnMapping = MappingType.Hidden
            m_dtLines.Columns("uomMultiple").ColumnMapping = MappingType.Hidden
            m_dtLines.Columns("dsLine").ColumnMapping = MappingType.Hidden
            m_dtLines.Columns("JobNoID").ColumnMapping = MappingType.Hidden
            m_dtLines.Columns("Acknowledged").ColumnMapping = MappingType.Hidden
            m_dtLines.Columns("NonStock").ColumnMapping = MappingType.Hidden
            m_dtLines.Columns("POUnitPrice").ColumnMapping = MappingType.Hidden
            displayContractColumn()
            dgLoad.ItemsSource = m_dtLines.DefaultView
            If dgLoad.Items.Count > 0 Then dgLoad.SelectedIndex = 0
            setLinesBind1()
        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to load lines"
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Checks every line and shows the contract grid column only if any line has a ContractNo.
    ''' </summary>
    Private Sub displayContractColumn()
        Dim lineContract As Boolean = False
        For x = 0 To m_dtLines.Rows.Count - 1
            If m_dtLines.Rows(x).Item("ContractNo").ToString <> "" Then
                lineContract = True
            End If

        Next

        If lineContract Then
            ContractNoColumn.Visibility = Visibility.Visible
        Else
            ContractNoColumn.Visibility = Visibility.Collapsed
        End If

    End Sub

    Private Sub dgLoad_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgLoad.SelectionChanged
        setLinesBind1()
        setCaptionText()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' The hyperlink's Tag must hold an integer, which is passed as the second argument of
    ''' ProdItemOrderPage; KeepAlive keeps this page's state for the return.
    ''' </summary>
    Private Sub MouseUp_HyperLinkLineNo(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

        Dim hyp As TextBlock = CType(e.Source, TextBlock)

        Dim n As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim ti As TabItem = CType(TabControl1.SelectedItem, TabItem)

        Dim page As New ProdItemOrderPage(0, CType(hyp.Tag, Integer))
        n.Navigate(page)
        hyp.Foreground = System.Windows.Media.Brushes.DarkRed
    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim hyp As TextBlock = CType(e.Source, TextBlock)
        hyp.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim hyp As TextBlock = CType(e.Source, TextBlock)
        hyp.TextDecorations = Nothing
    End Sub


    ''' <summary>
    ''' Opens the item details page for the item number shown in the link text.
    ''' </summary>
    Private Sub MouseUp_HyperLinkItemNumber(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

        Dim hyp As TextBlock = CType(e.Source, TextBlock)

        Dim n As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim page As New ItemDetailsPage(hyp.Text)
        n.Navigate(page)

        hyp.Foreground = System.Windows.Media.Brushes.DarkRed
    End Sub
    Private Sub setCaptionText()
        txtCaptionText.Text = Strings1.RecordsFound(m_dtLines.Rows.Count)
    End Sub

    ''' <summary>
    ''' Moves one row up; nothing happens at the first row or with no selection.
    ''' </summary>
    Private Sub btnPreviousPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPreviousPrint.Click
        If dgLoad.Items.Count > 0 Then
            If dgLoad.SelectedIndex < 1 Then Exit Sub
            dgLoad.SelectedIndex = dgLoad.SelectedIndex - 1
        End If

    End Sub

    ''' <summary>
    ''' Moves one row down, stopping at the last row.
    ''' </summary>
    Private Sub btnNextPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnNextPrint.Click
        If dgLoad.Items.Count > 0 Then

            If dgLoad.SelectedIndex < dgLoad.Items.Count - 1 Then dgLoad.SelectedIndex = dgLoad.SelectedIndex + 1
        End If


    End Sub
    ''' <summary>
    ''' Shows the position as one-based; with no selection SelectedIndex is -1, so it reads "Row 0
    ''' of n".
    ''' </summary>
    Private Sub setLinesBind1()

        Dim i As Integer = dgLoad.SelectedIndex
        lblPrintRow.Text = "Row " & (i + 1).ToString & " of " & m_dtLines.Rows.Count.ToString
        setCaptionText()

    End Sub
    ''' <summary>
    ''' A scanner ends its input with Return. The scanned text is compared with each line's
    ''' ItemNumber-Quantity string, without regard to case under Option Compare Text; the first
    ''' match is selected and moved to the preview. With no match the text stays in the box and
    ''' nothing changes.
    ''' </summary>
    Private Sub txtBarCode_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles txtBarCode.KeyDown

        If e.Key = Key.Return Or e.Key = Key.Return Or e.Key = Key.Return Then

            For Q = 0 To m_dtLines.Rows.Count - 1
                If txtBarCode.Text = m_dtLines.Rows(Q).Item("ItemNumber").ToString & "-" & m_dtLines.Rows(Q).Item("Quantity").ToString Then
                    dgLoad.SelectedIndex = Q
                    loadOrderLine()
                    Exit Sub

                End If

            Next
        End If
    End Sub

    Private Sub btnLoadIntoPreview_Click(sender As Object, e As RoutedEventArgs)

        loadOrderLine()

        e.Handled = True

    End Sub

    ''' <summary>
    ''' Moves the selected outstanding line into the preview, so a line must be selected. A LineNo
    ''' already in the preview stops the move with a message. updatePOQuantityChange first makes
    ''' Quantity match POQuantity so the copied quantities agree.
    ''' </summary>
    Private Sub loadOrderLine()
        Dim drv As DataRowView = CType(dgLoad.SelectedItem, DataRowView)
        Dim dr As DataRow
        For x = 0 To dtPreview.Rows.Count - 1
            If String.Compare(drv.Item("LineNo").ToString, dtPreview.Rows(x).Item("LineNo").ToString, True) = 0 Then
                MessageBox.Show("Purchase Order already loaded in Preview!", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
        Next

        dr = dtPreview.NewRow
        updatePOQuantityChange(drv)

        dr.Item("LineNo") = drv.Item("LineNo")
        dr.Item("ItemNumber") = drv.Item("ItemNumber")
        dr.Item("Description") = drv.Item("Description")
        dr.Item("Quantity") = drv.Item("Quantity")
        dr.Item("POQuantity") = drv.Item("POQuantity")
        dr.Item("POUnit") = drv.Item("POUnit")
        dr.Item("OrderSourceID") = drv.Item("OrderSourceID")
        dr.Item("uomMultiple") = drv.Item("uomMultiple")
        dr.Item("JobNoID") = drv.Item("JobNoID")
        ' Stock items start at LocationID 0 with no location, and non-stock items at -1. Any
        ' positive dsLine then replaces either one with the drop-ship code -2.
        If Not CType(drv.Item("NonStock"), Boolean) Then
            dr.Item("LocationID") = 0
            dr.Item("Warehouse") = ""
            dr.Item("Location") = "no location"
        Else
            dr.Item("LocationID") = -1
            dr.Item("Warehouse") = "Non stock"
            dr.Item("Location") = "Non stock"
        End If


        If CType(drv.Item("dsLine"), Integer) > 0 Then
            dr.Item("LocationID") = -2
            dr.Item("Warehouse") = "drop ship"
            dr.Item("Location") = "drop ship"
        End If

        dr.Item("LotID") = 0
        dr.Item("LotNo") = ""
        dr.Item("SerialNo") = ""
        dr.Item("Unit") = ""

        ' New rows go to the top of the preview and are accepted so they stay unchanged rows.
        ' Every new row is flagged on Location until checkForLocations, validatePreview, the
        ' default-location fill or validateDefaultReceiving1 clears the flag.
        dtPreview.Rows.InsertAt(dr, 0)
        dtPreview.AcceptChanges()

        dgPreview.SelectedIndex = 0

        'set error manually
        dtPreview.Rows(0).SetColumnError("Location", "No location")
        ' Deleting and accepting removes the line from the outstanding table, so it cannot be
        ' scanned or loaded again until loadLines runs with the preview empty.
        drv.Delete()
        m_dtLines.AcceptChanges()
        txtBarCode.Text = ""
        setLinesBind1()

        txtBarCode.Focus()

        If dgLoad.Items.Count > 0 Then
            dgLoad.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Adds the selected outstanding line to the return list; the delivery note number is required
    ''' and the box turns yellow when it is empty. Unlike loadOrderLine, the line stays in the
    ''' outstanding list and dtReturns is not checked for the same LineNo.
    ''' </summary>
    Private Sub btnReturn_Click(sender As Object, e As RoutedEventArgs) Handles btnReturn.Click

        If dgLoad.SelectedIndex < 0 Then Exit Sub


        Dim dr As DataRow
        Dim drv As DataRowView = CType(dgLoad.SelectedItem, DataRowView)
        txtAdviceNoteNo.Background = System.Windows.Media.Brushes.White
        If txtAdviceNoteNo.Text = "" Then
            txtAdviceNoteNo.ToolTip = "Delivery note no. must be entered"
            txtAdviceNoteNo.Background = System.Windows.Media.Brushes.Yellow
            Exit Sub
        End If

        dr = dtReturns.NewRow

        dr.Item("LineNo") = drv.Item("LineNo")
        dr.Item("ItemNumber") = drv.Item("ItemNumber")
        dr.Item("Description") = drv.Item("Description")
        dr.Item("Quantity") = drv.Item("Quantity")
        dr.Item("Notes") = txtAdviceNoteNo.Text
        dr.Item("Warehouse") = "n.a."
        dr.Item("Location") = "n.a."
        dr.Item("LocationID") = 0
        dr.Item("UnitValue") = 0
        dtReturns.Rows.InsertAt(dr, 0)
        dtReturns.AcceptChanges()

        txtAdviceNoteNo.Background = System.Windows.Media.Brushes.White
        dgReturn.SelectedIndex = 0

        txtCaptionText.Text = "Line No " & drv.Item("LineNo").ToString & " added to Return List"

    End Sub


    ''' <summary>
    ''' Return in the preview's note box copies the number to the other two tabs; txtAdviceNoteNo is
    ''' the box that is posted and printed.
    ''' </summary>
    Private Sub txtAdviceNoteNoPreview_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles txtAdviceNoteNoPreview.KeyDown
        If e.Key = Key.Return Then
            txtAdviceNoteNo.Text = txtAdviceNoteNoPreview.Text
            txtAdviceNoteNoReturns.Text = txtAdviceNoteNoPreview.Text
        End If

    End Sub


    ''' <summary>
    ''' update the receiving location.
    ''' </summary>
    Private Sub btnGoApplyReceiving_Click(sender As Object, e As RoutedEventArgs) Handles btnGoApplyReceiving.Click

        ' A location must be typed before a warehouse is checked, so with both missing only the
        ' location message appears.
        If cmbWarehouseTransferLocation.Text = "" Then
            MessageBox.Show("Receiving location must be entered", Me.Title, MessageBoxButton.OK)
            Exit Sub
        End If

        If cmbWarehouseTransfer.SelectedIndex < 0 Then
            MessageBox.Show("Receiving warehouse must be selected", Me.Title, MessageBoxButton.OK)
            Exit Sub
        End If


        ' New location records are created as the Reserve type; the caption changes only when at
        ' least one row received the location.
        If validateDefaultReceiving1(Convert.ToInt32(cmbWarehouseTransfer.SelectedValue), cmbWarehouseTransferLocation.Text, DocumentEnums.LocationType.Reserve) Then
            txtCaptionText.Text = "Locations Added"
        End If

    End Sub

    ''' <summary>
    ''' Gives every stock preview row (LocationID 0 or above) the chosen warehouse location. Where
    ''' the item has no record for that location, one is created and checked again. Row errors are
    ''' cleared on every row, including skipped ones. It returns True only if a row was updated, and
    ''' False on a failed insert or any exception.
    ''' </summary>
    Private Function validateDefaultReceiving1(ByVal defaultPlantID As Integer, ByVal defaultLocation As String, ByVal LocTypeID As Integer) As Boolean
        Dim dt As New DataTable

        Dim locUpdated As Boolean = False
        Dim com As gartara.ICompany = Nothing
        Try

            com = ChannelFactoryC.CreateChannel
            For Each dr As DataRow In dtPreview.Rows

                dr.ClearErrors()
                If CType(dr.Item("LocationID"), Integer) < 0 Then Continue For
                dt = com.ItemLocationVerify(dr.Item("ItemNumber").ToString, defaultLocation, defaultPlantID, 0, My.Settings.UserID, m_UserS)
                If dt.Rows.Count = 0 Then

                    ' Example: item "AB12" has no record at "R1", so one is inserted; the second
                    ' check then finds one row and its LocationID is copied into the preview row.
                    Dim success As Boolean = UpdateFunctions.InsertNewLocationRecord(defaultPlantID, dr.Item("ItemNumber").ToString, defaultLocation, LocTypeID, 0, 0D)
                    If Not success Then
                        CType(com, ICommunicationObject).Close()
                        Return False
                    End If
                    'try again

                    dt = com.ItemLocationVerify(dr.Item("ItemNumber").ToString, defaultLocation, defaultPlantID, 0, My.Settings.UserID, m_UserS)


                End If

                ' A row is updated only when the check finds exactly one match; zero or several
                ' leave it unchanged.
                If dt.Rows.Count = 1 Then
                    If CType(dr.Item("LocationID"), Integer) >= 0 Then
                        dr.Item("LocationID") = dt.Rows(0).Item("LocationID")
                        dr.Item("Warehouse") = cmbWarehouseTransfer.Text
                        dr.Item("Location") = defaultLocation
                        locUpdated = True
                    End If
                End If
            Next
            CType(com, ICommunicationObject).Close()
        Catch ex As Exception
            If com IsNot Nothing Then CType(com, ICommunicationObject).Abort()
            Dim msg As String = Me.Title & " , Error  - unable to fill default locations "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try


        Return locUpdated

    End Function


    ''' <summary>
    ''' Return after editing the stock quantity works out the PO quantity again: Quantity 10 with
    ''' uomMultiple 4 gives POQuantity 2.5. A uomMultiple of 0 makes the Decimal division throw
    ''' DivideByZeroException.
    ''' </summary>
    Private Sub PreviewSKUQtyChange_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Key.Return Or e.Key = Key.Return Or e.Key = Key.Return Then
            Dim drv As DataRowView = CType(dgPreview.SelectedItem, DataRowView)
            drv.Item("POQuantity") = CType(drv.Item("Quantity"), Decimal) / CType(drv.Item("uomMultiple"), Decimal) 'conversion
            dtPreview.AcceptChanges()
        End If
    End Sub
    ''' <summary>
    ''' Return after editing a PO quantity in the outstanding grid recalculates that row's stock
    ''' quantity.
    ''' </summary>
    Private Sub PrintedPOQtyChange_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Key.Return Or e.Key = Key.Return Or e.Key = Key.Return Then
            Dim drv As DataRowView = CType(dgLoad.SelectedItem, DataRowView)
            updatePOQuantityChange(drv)
        End If
    End Sub
    ''' <summary>
    ''' Same recalculation for the preview grid, followed by accepting the change in dtPreview.
    ''' </summary>
    Private Sub PreviewPOQtyChange_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Key.Return Or e.Key = Key.Return Or e.Key = Key.Return Then
            Dim drv As DataRowView = CType(dgPreview.SelectedItem, DataRowView)
            updatePOQuantityChange(drv)
            dtPreview.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' Turns POQuantity into a stock quantity, newQty = POQuantity × uomMultiple. If
    ''' isWholeNumber.TryParse rejects its text, or isDivisible rejects it against uomMultiple (with
    ''' a message), POQuantity is set back from Quantity. Otherwise Quantity takes the new value, so
    ''' POQuantity 2 with uomMultiple 6 gives Quantity 12.
    ''' </summary>
    Private Sub updatePOQuantityChange(ByRef drv As DataRowView)
        '
        'updates either drv to warehouse quantity (* uomMultiple)
        '
        Dim newQty As Decimal = CType(drv.Item("POQuantity"), Decimal) * CType(drv.Item("uomMultiple"), Decimal)
        Dim strQty As String = newQty.ToString
        Dim i As Integer = 0

        If Not isWholeNumber.TryParse(strQty, i) Then
            drv.Item("POQuantity") = CType(drv.Item("Quantity"), Decimal) / CType(drv.Item("uomMultiple"), Decimal) 'quantity is always whole number
            Exit Sub
        End If

        If Not (isDivisible(newQty, CType(drv.Item("uomMultiple"), Decimal))) Then
            'non divisible
            MessageBox.Show(Strings1.UnitQuantityConversionNotDivisible, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            drv.Item("POQuantity") = CType(drv.Item("Quantity"), Decimal) / CType(drv.Item("uomMultiple"), Decimal) 'quantity is always whole number
        Else

            ' CType from Decimal to Integer rounds to the nearest value, with halves going to the
            ' even one.
            drv.Item("Quantity") = CType(newQty, Integer)
        End If


    End Sub
#Region "preview locations dgv"
    Private Sub MouseUp_HyperLinkPreviewLocation(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        GetLocation()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Opens the location finder only for stock rows (LocationID 0 or above), passing the item,
    ''' current location and order source. On OK the chosen location, warehouse and ID are written
    ''' back; the row's error flag is left for the next validation to clear.
    ''' </summary>
    Private Sub GetLocation()
        If dgPreview.SelectedIndex < 0 Then Exit Sub
        Dim drv As DataRowView = CType(dgPreview.SelectedItem, DataRowView)
        If CType(drv.Item("LocationID"), Integer) >= 0 Then 'not stock or nothing
            Dim dlg As New inv_find_location_win_dlg(drv.Item("ItemNumber").ToString, CType(drv.Item("LocationID"), Integer))
            dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
            dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2
            dlg.m_OrderSourceID = CType(drv.Item("OrderSourceID"), Integer)
            If dlg.ShowDialog = True Then
                drv.Item("Location") = dlg.returnLoc
                drv.Item("Warehouse") = dlg.returnWarehouse
                drv.Item("LocationID") = dlg.returnStockLocationID


                dtPreview.AcceptChanges()
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Resets the caption to "Preview" and shows the one-based row position; with no selection it
    ''' reads "Row 0 of n".
    ''' </summary>
    Private Sub setTextPositionsPreview()
        Dim i As Integer = dgPreview.SelectedIndex
        txtCaptionText.Text = "Preview"
        lblPreviewRow.Text = "Row " & (i + 1).ToString & " of " & dtPreview.Rows.Count.ToString

    End Sub

    Private Sub btnPreviousPreview_Click(sender As Object, e As RoutedEventArgs) Handles btnPreviousPreview.Click
        If dgPreview.Items.Count > 0 Then

            If dgPreview.SelectedIndex < 1 Then Exit Sub
            dgPreview.SelectedIndex = dgPreview.SelectedIndex - 1

        End If
    End Sub

    Private Sub dgPreview_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgPreview.SelectionChanged
        setTextPositionsPreview()
        e.Handled = True
    End Sub


    Private Sub btnNextPreview_Click(sender As Object, e As RoutedEventArgs) Handles btnNextPreview.Click
        MovePreviewNext()
    End Sub

    Private Sub MovePreviewNext()

        If dgPreview.Items.Count > 0 Then

            If dgPreview.SelectedIndex < dgPreview.Items.Count - 1 Then dgPreview.SelectedIndex = dgPreview.SelectedIndex + 1

        End If
    End Sub


    ''' <summary>
    ''' Deletes the selected preview row and selects the row above it, or the first row when the top
    ''' row was removed.
    ''' </summary>
    Private Sub btnRemovePreview_Click(sender As Object, e As RoutedEventArgs) Handles btnRemovePreview.Click

        Dim i As Integer = dgPreview.SelectedIndex
        If i < 0 Then Exit Sub

        Dim drv As DataRowView = CType(dgPreview.SelectedItem, DataRowView)
        drv.Delete()
        dtPreview.AcceptChanges()

        If i > 0 Then i = i - 1
        If dgPreview.Items.Count > 0 Then dgPreview.SelectedIndex = i
        setTextPositionsPreview()
    End Sub
    ''' <summary>
    ''' Opens the location editor searched on the selected item; preview rows are not changed by its
    ''' result.
    ''' </summary>
    Private Sub btnViewLocations_Click(sender As Object, e As RoutedEventArgs)

        Dim i As Integer = dgPreview.SelectedIndex
        If i < 0 Then Exit Sub

        Dim drv As DataRowView = CType(dgPreview.SelectedItem, DataRowView)

        Dim dlg As New inv_locations_edit_dlg
        dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
        dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2
        dlg.txtSearchValue.Text = drv.Item("ItemNumber").ToString

        If dlg.ShowDialog = True Then
        End If

    End Sub
    ''' <summary>
    ''' Marks the selected preview row as drop ship with code -2, which the location checks, the
    ''' default-location fill and the location finder then skip.
    ''' </summary>
    Private Sub btnDropShip_Click(sender As Object, e As RoutedEventArgs) Handles btnDropShip.Click

        Dim i As Integer = dgPreview.SelectedIndex
        If i < 0 Then Exit Sub

        Dim drv As DataRowView = CType(dgPreview.SelectedItem, DataRowView)
        drv.Item("Location") = "drop ship"
        drv.Item("Warehouse") = "drop ship"
        drv.Item("LocationID") = -2
        m_dtLines.AcceptChanges()

    End Sub
    ''' <summary>
    ''' Fills each stock row (LocationID 0 or above) with the first default location returned for
    ''' its item and clears that row's errors; rows with no default keep their value. The caption
    ''' reports how many rows were filled.
    ''' </summary>
    Private Sub btnGetItemDefaultLocations_Click(sender As Object, e As RoutedEventArgs) Handles btnGetItemDefaultLocations.Click

        Dim com As gartara.ICompany = Nothing
        Try
            Me.Cursor = Cursors.Wait

            com = ChannelFactoryC.CreateChannel

            Dim locsLoaded As Integer
            Dim dt As New DataTable
            For x = 0 To dtPreview.Rows.Count - 1
                If CType(dtPreview.Rows(x).Item("LocationID"), Integer) >= 0 Then

                    dt = com.ItemDefaultLocationLoad(dtPreview.Rows(x).Item("ItemNumber").ToString, My.Settings.UserID, m_UserS).Copy

                    If dt.Rows.Count > 0 Then
                        dtPreview.Rows(x).ClearErrors()
                        dtPreview.Rows(x).Item("LocationID") = dt.Rows(0).Item("LocationID")
                        dtPreview.Rows(x).Item("Warehouse") = dt.Rows(0).Item("Warehouse")
                        dtPreview.Rows(x).Item("Location") = dt.Rows(0).Item("Location")
                        locsLoaded = locsLoaded + 1
                    End If

                End If
            Next
            CType(com, ICommunicationObject).Close()
            Me.Cursor = Cursors.Arrow
            txtCaptionText.Text = locsLoaded.ToString & " Default Locations Added"
            Exit Sub
        Catch ex As Exception
            If com IsNot Nothing Then CType(com, ICommunicationObject).Abort()
            Me.Cursor = Cursors.Arrow
            Dim msg As String = Me.Title & " , Error  - unable to fill locations "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

    End Sub
    ''' <summary>
    ''' Posts the preview. The checks run in this order: rows present, account selected, every row
    ''' has a location, validatePreview passes, account number positive. Only then is the table sent
    ''' to receiveOrderLines with the delivery note number.
    ''' </summary>
    Private Sub btnPrintAll_Click(sender As Object, e As RoutedEventArgs) Handles btnPrintAll.Click

        Try

            If dtPreview.Rows.Count = 0 Then
                Exit Sub
            End If

            Dim y As Integer = cmbAccountIDs.SelectedIndex
            If y < 0 Then Exit Sub


            If Not checkForLocations() Then
                MessageBox.Show("Stock locations missing", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If

            If Not validatePreview() Then Exit Sub 'serial no checks/ also invalid locations: LocationID = 0


            If CType(cmbAccountIDs.SelectedValue, Integer) <= 0 Then
                MessageBox.Show("Account not specified", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If

            Me.Cursor = Cursors.Wait
            dtPreview.AcceptChanges()

            Dim op As gartara.IOperations = ChannelFactoryOp.CreateChannel
            Dim dcID As Integer = 0
            dcID = op.receiveOrderLines(dtPreview, Convert.ToInt32(cmbAccountIDs.SelectedValue), txtAdviceNoteNo.Text, DocumentEnums.InventoryTrnTypes.OrderCompleted, My.Settings.UserID, m_UserS)


            CType(op, ICommunicationObject).Close()

            Me.Cursor = Cursors.Arrow
            ' The return value decides the outcome: 0 is a general server failure, 33 a lot-number
            ' failure and 34 a serial-number failure, as the messages show; any other value is
            ' success.
            If dcID = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
            ElseIf dcID = 33 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer & " - Lot No entered not does not exist"
            ElseIf dcID = 34 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer & " - unable to save serial number"
            Else
                txtCaptionText.Text = Strings1.TransactionSaved
                ' After success the post button stays off until indexBinding runs, so the same
                ' preview cannot be posted twice. The note prints if requested, and the invoice
                ' page opens if that box is ticked.
                btnPrintAll.IsEnabled = False

                If chkAlwaysPrint.IsChecked Then
                    dgReturnNotePrintSet()
                End If

                If chkInvoiceRec.IsChecked Then
                    KeepAlive = True
                    Dim n As NavigationService = NavigationService.GetNavigationService(Me)
                    Dim page As New PurchaseInvoicePage(CType(cmbAccountIDs.SelectedValue, Integer))
                    n.Navigate(page)
                End If
            End If

        Catch ex As Exception
            Me.Cursor = Cursors.Arrow

            ErrorLog.WriteMsg(StringsE.UnableToSaveTransaction(Me.Title), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Stops at the first row with LocationID 0 and flags it; rows before it have their flag
    ''' cleared and rows after it are not checked. Negative codes (non-stock, drop ship) pass.
    ''' </summary>
    Private Function checkForLocations() As Boolean
        For Q = 0 To dtPreview.Rows.Count - 1

            If CType(dtPreview.Rows(Q).Item("LocationID"), Integer) = 0 Then
                dtPreview.Rows(Q).SetColumnError("Location", "No Location")
                Return False
            Else
                dtPreview.Rows(Q).SetColumnError("Location", "")
            End If

        Next

        Return True
    End Function
    ''' <summary>
    ''' Ticking the invoice box without the InvoiceRec permission shows the denial and clears the
    ''' tick again.
    ''' </summary>
    Private Sub chk_EnterInvoice(sender As Object, e As RoutedEventArgs) Handles chkInvoiceRec.Click
        If chkInvoiceRec.IsChecked And Not My.Settings.InvoiceRec Then

            UserPermissions.PermissionDenied()
            chkInvoiceRec.IsChecked = False
        End If
    End Sub
    Private Sub btnValidate_Click(sender As Object, e As RoutedEventArgs) Handles btnValidate.Click
        If Not validatePreview() Then Exit Sub
    End Sub
    ''' <summary>
    ''' Checks every preview row against the item master and the stored locations, marking the
    ''' faults in the grid, filling Unit, and setting or resetting the lot fields. It writes a
    ''' summary to the caption and returns False if there is any invalid item, invalid location,
    ''' missing lot or missing serial.
    ''' </summary>
    Private Function validatePreview() As Boolean
        Dim dt As New DataTable
        dt.MinimumCapacity = 1

        Dim dtL As New DataTable
        dtL.MinimumCapacity = 1


        Dim invalidCnt As Integer = 0
        Dim invalidL As Integer
        Dim lotNosFound As Integer
        Dim lotNosRequired As Integer

        Dim lotReq As Boolean = False
        Dim serReq As Boolean = False

        Dim serialRequired As Integer
        Dim serialFound As Integer

        ' One company channel is used for all the location checks in the loop and closed once at
        ' the end.
        Dim com As gartara.ICompany = ChannelFactoryC.CreateChannel
        For Each dr As DataRow In dtPreview.Rows

            lotReq = False
            dr.ClearErrors()

            ' An item that is not found counts as invalid; lot and serial rules apply only when
            ' exactly one item header row comes back.
            dt = ItemHeader(dr.Item("ItemNumber").ToString, False)


            If dt.Rows.Count = 0 Then
                invalidCnt = invalidCnt + 1
                dr.SetColumnError("ItemNumber", "Invalid Item")
            End If

            If dt.Rows.Count = 1 Then
                If CType(dt.Rows(0).Item("LotReq"), Boolean) Then
                    lotReq = True

                    lotNosRequired = lotNosRequired + 1
                End If

                If CType(dt.Rows(0).Item("SerReq"), Boolean) Then
                    serReq = True

                    serialRequired = serialRequired + 1
                    ' A serial counts as found when SerialNo is not empty; the row's quantity is
                    ' not considered.
                    If dr.Item("SerialNo").ToString <> "" Then serialFound = serialFound + 1
                End If

                dr.Item("Unit") = dt.Rows(0).Item("Unit")

            End If

            If CType(dr.Item("LocationID"), Integer) > 0 Then

                dtL = com.ItemLocationVerify("", "", 0, dr.Item("LocationID"), My.Settings.UserID, m_UserS)

                If dtL.Rows.Count = 1 Then
                    If lotReq Then 'only needed if lot no. required
                        ' Lots come from the location only when the location is empty: LocStock 3
                        ' plus RStock 0 gives 3, which marks "Location Not Free" and leaves the
                        ' lot not found, so validation fails.
                        Dim locStock As Integer = CType(dtL.Rows(0).Item("LocStock"), Integer) + CType(dtL.Rows(0).Item("RStock"), Integer)

                        'a stock moves move from location to location
                        'if location stock = 0, then the location must also be free!! whether new or not
                        'lot no replaced with mvt. code for location

                        If locStock > 0 Then

                            'if free, then lotid is returned by data access
                            dr.Item("LotID") = 0
                            dr.Item("LotNo") = "Location Not Free"

                        Else
                            ' A location that is empty but has a LotID supplies the lot and counts
                            ' it as found; without one the row is marked "Required".
                            If CType(dtL.Rows(0).Item("LotID"), Integer) > 0 Then
                                dr.Item("LotID") = dtL.Rows(0).Item("LotID")
                                dr.Item("LotNo") = dtL.Rows(0).Item("LotNo")
                                lotNosFound = lotNosFound + 1
                            Else 'location is free
                                dr.Item("LotID") = 0
                                dr.Item("LotNo") = "Required"
                            End If
                        End If

                    Else
                        'reset
                        dr.Item("LotNo") = ""
                        dr.Item("LotID") = 0

                    End If

                ElseIf dtL.Rows.Count = 0 Then

                    dr.SetColumnError("Location", "invalid location")
                    invalidL = invalidL + 1
                End If
            Else

                ' Rows without a positive location (none, non-stock or drop ship) never count a
                ' lot as found, so a lot-required item on such a row fails validation.
                If lotReq Then 'only needed if lot no. required
                    'reset
                    dr.Item("LotID") = 0
                    dr.Item("LotNo") = "Required"
                Else
                    dr.Item("LotNo") = ""
                    dr.Item("LotID") = 0
                End If

                If CType(dr.Item("LocationID"), Integer) = 0 Then
                    dr.SetColumnError("Location", "invalid location")
                    invalidL = invalidL + 1
                End If
            End If

        Next

        CType(com, ICommunicationObject).Close()
        dtPreview.AcceptChanges()

        If lotNosRequired > 0 Then
            lblLotNoNote.Visibility = Visibility.Visible
        Else
            lblLotNoNote.Visibility = Visibility.Hidden
        End If
        If invalidCnt > 0 Then
            txtCaptionText.Text = "Records Validated: " & dtPreview.Rows.Count.ToString & "   Invalid Items: " & invalidCnt.ToString
        Else
            txtCaptionText.Text = "Records Validated: " & dtPreview.Rows.Count.ToString
        End If

        If invalidL > 0 Then
            txtCaptionText.Text = txtCaptionText.Text & "   Invalid Locations: " & invalidL.ToString
        End If


        If lotNosRequired > 0 Then
            txtCaptionText.Text = txtCaptionText.Text & "   Lot Nos Found: " & lotNosFound.ToString & " of " & lotNosRequired.ToString
        End If

        If serReq Then
            txtCaptionText.Text = txtCaptionText.Text & "   Serial Nos Found: " & serialFound.ToString & " of " & serialRequired.ToString
        End If

        ' Example: three rows, two needing serials and one with a SerialNo, show "Serial Nos
        ' Found: 1 of 2" and return False.
        If invalidCnt > 0 Then Return False
        If invalidL > 0 Then Return False
        If lotNosRequired - lotNosFound > 0 Then Return False
        If serialRequired - serialFound > 0 Then Return False


        Return True
    End Function

    ''' <summary>
    ''' Empties both lists but keeps their columns, hides the serial column, clears the delivery
    ''' note number and rebinds the preview grid.
    ''' </summary>
    Private Sub clearPreview()
        COlSerialNo.Visibility = Visibility.Collapsed


        dtPreview.Clear()
        dtReturns.Clear()

        setTextPositionsPreview()

        dgPreview.ItemsSource = dtPreview.DefaultView
        txtAdviceNoteNo.Text = ""
        lblLotNoNote.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Splits the selected preview row into one row per unit so each can take its own serial. It
    ''' needs the post button still enabled and a row with a location. Quantity 3 with uomMultiple 4
    ''' inserts two copies above the original, and all three end with Quantity 1 and POQuantity
    ''' 0.25.
    ''' </summary>
    Private Sub btnSerialise_Click(sender As Object, e As RoutedEventArgs) Handles btnSerialise.Click

        If Not btnPrintAll.IsEnabled Then Exit Sub
        If dtPreview.Rows.Count = 0 Then Exit Sub


        ' The grid's index is used as a position in dtPreview, which holds only while the grid's
        ' view is unsorted and unfiltered.
        Dim dgrid_index As Integer = dgPreview.SelectedIndex
        If dgrid_index < 0 Then Exit Sub

        Dim drv As DataRowView = CType(dgPreview.SelectedItem, DataRowView)

        If CType(drv.Item("LocationID"), Integer) = 0 Then
            MessageBox.Show("A delivery location must be added before serialisation", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If


        Dim drNew As DataRow

        'scanning will always duplicate item.... (if not construct to manually change)

        Dim i As Integer = CType(drv.Item("Quantity"), Integer)
        Dim newDgIndex As Integer = dgrid_index
        While i > 1

            'create duplicate row
            Dim i3 As Integer = dtPreview.Columns.Count - 1
            drNew = dtPreview.NewRow
            For n As Integer = 0 To i3
                ' Every column is copied by position, so the copies share the original's LineNo,
                ' location and lot values.
                drNew.Item(n) = drv.Row.Item(n)
            Next

            drNew.Item("Quantity") = 1
            drNew.Item("POQuantity") = 1 / CType(drNew.Item("uomMultiple"), Decimal)
            dtPreview.Rows.InsertAt(drNew, newDgIndex)
            newDgIndex = newDgIndex + 1
            i = i - 1

        End While
        ' The original row also becomes quantity 1; Quantity 0 or 1 skips the loop, so a quantity
        ' of 0 is also set to 1.
        drv.Item("Quantity") = 1
        drv.Item("POQuantity") = 1 / CType(drv.Item("uomMultiple"), Decimal)

        dtPreview.AcceptChanges()

        setTextPositionsPreview()

    End Sub

    ''' <summary>
    ''' Opens the serial-number dialog only when every preview row has quantity 1 or less and a
    ''' nonzero location.
    ''' </summary>
    Private Sub btnSerialNosAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnSerialNosAdd.Click

        If Not btnPrintAll.IsEnabled Then Exit Sub
        If dtPreview.Rows.Count = 0 Then Exit Sub

        For q = 0 To dtPreview.Rows.Count - 1
            If CType(dtPreview.Rows(q).Item("Quantity"), Integer) > 1 Then
                MessageBox.Show("All lines must be serialised", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
        Next

        For q = 0 To dtPreview.Rows.Count - 1
            If CType(dtPreview.Rows(q).Item("LocationID"), Integer) = 0 Then
                MessageBox.Show("All lines must have delivery locations", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
        Next

        Dim dlg As New AddSerialNosDialog(dtPreview)


        dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
        dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2
        dlg.ShowDialog()


        If dlg.DialogResult = True Then

            ' The dialog's table replaces dtPreview as a new object, so the grid must be rebound.
            ' Its columns must match setdgvPreview_style, since the other methods read them by
            ' name.
            dtPreview = dlg.m_dtRecords.Copy

            dgPreview.ItemsSource = dtPreview.DefaultView
            setTextPositionsPreview()
            txtCaptionText.Text = "Serial Nos Added: " & dlg.serialNosAdded.ToString
        End If

    End Sub


    ''' <summary>
    ''' Removes the selected return line, so a selection is required, then selects the first
    ''' remaining line.
    ''' </summary>
    Private Sub btnRemoveFromReturnPreview_Click(sender As Object, e As RoutedEventArgs)
        Dim drv As DataRowView = CType(dgReturn.SelectedItem, DataRowView)
        drv.Delete()
        dtReturns.AcceptChanges()
        If dgReturn.Items.Count > 0 Then
            dgReturn.SelectedIndex = 0
        End If
    End Sub

    Private Sub dgReturn_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgReturn.SelectionChanged
        txtCaptionText.Text = "Preview"
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Saving returns prints the return list through dgvPreviewReturnPrint; no service call is made
    ''' here.
    ''' </summary>
    Private Sub btnSaveReturns_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveReturns.Click

        dgvPreviewReturnPrint()

    End Sub

    Private Sub BackKey_KeyDown(sender As Object, e As Input.KeyEventArgs)
    End Sub

    ''' <summary>
    ''' Unloaded also fires when navigating away from a KeepAlive page, so the settings are saved on
    ''' every departure.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs) Handles inv_receiving_page.Unloaded

        saveIndexes()
    End Sub
    ''' <summary>
    ''' Writes the print flag and both combo indices as strings under the page's registry key,
    ''' creating the key path when it is missing. Any exception is swallowed so unloading never
    ''' shows an error.
    ''' </summary>
    Private Sub saveIndexes()
        Try
            Dim k As Microsoft.Win32.RegistryKey

            k = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)

            If k IsNot Nothing Then

                k.SetValue("print", chkAlwaysPrint.IsChecked.ToString)
                k.SetValue("warehouse", cmbWarehouseTransfer.SelectedIndex.ToString)
                k.SetValue("locindex", cmbWarehouseTransferLocation.SelectedIndex.ToString)
                k.Close()
            Else
                'key missing: create it
                Dim kSoftware As Microsoft.Win32.RegistryKey
                ' Registry key names ignore case, so "Software" opens the same key that
                ' Page_Loaded reads as "SOFTWARE".
                kSoftware = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                Dim kBeltevex As Microsoft.Win32.RegistryKey = kSoftware.CreateSubKey("Beltevex")
                Dim kName As Microsoft.Win32.RegistryKey = kBeltevex.CreateSubKey(Me.Name)
                kName.SetValue("print", chkAlwaysPrint.IsChecked.ToString)
                kName.SetValue("warehouse", cmbWarehouseTransfer.SelectedIndex.ToString)
                kName.SetValue("locindex", cmbWarehouseTransferLocation.SelectedIndex.ToString)
                kName.Close()
                kBeltevex.Close()
                kSoftware.Close()

            End If
        Catch ex As Exception

            'do nothing, no error message
        End Try
    End Sub


End Class
