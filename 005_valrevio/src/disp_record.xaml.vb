' Shows one shipment record on a WPF page and lets the user reopen, print, label and update it.
' getHeader asks getHeaderDB for the header through a service channel, fills the text boxes, and
' loads the shipped lines into dtRecords for the list view. It also moves the record to the top of
' a search-history table that the combo box is bound to; that table is read from a per-page XML
' file when the page loads and written back when it unloads. Picking a history entry, or typing a
' number and pressing Enter, sends control back through getHeader. Print preview, label printing
' and the tracking update all read the header and lines that getHeader last loaded.
Option Compare Text

Imports System.Data
Imports System.IO
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports gartara
Imports pelrirex
Imports mireto

Public Class ShipmentRecordPage
    ''' <summary>
    ''' Holds the company addresses, copied from AttributeCache the first time a label is printed;
    ''' getCompanyAddress refills it only while it has no rows.
    ''' </summary>
    Dim dtCmpAdr As New DataTable
    ''' <summary>
    ''' Load flag: it is set to 0 while the combo box and search history are being filled, so the
    ''' combo and tab selection handlers exit early. It is set to 1 once loading is done.
    ''' </summary>
    Dim lf As Integer
    ''' <summary>
    ''' A positive ID makes getHeaderDB query by ID and blank m_RecordNo; zero makes it look the
    ''' record up by m_RecordNo instead.
    ''' </summary>
    Private m_RecordID As Integer
    Private m_RecordNo As String = String.Empty
    Private m_InvoiceID As Integer = 0
    Private m_AccountID As Integer
    ''' <summary>
    ''' Row index into the printed copy of dtRecords; it persists across PrintPage calls so each
    ''' page resumes at the next unprinted row.
    ''' </summary>
    Dim lp As Integer
    ''' <summary>
    ''' Page counter and page total handed to the print footer; both are reset together with lp
    ''' before each print pass.
    ''' </summary>
    Dim pc, pt As Integer
    ''' <summary>
    ''' Header rows returned by the service: one row means a record was found, and more than one row
    ''' opens the selection dialog. The RowState of its first row drives the unsaved-changes prompt.
    ''' </summary>
    Private m_dtHdr As New DataTable
    Private dtAddress As New DataTable
    Private dtRecords As New DataTable
    ''' <summary>
    ''' History of opened records, newest first, bound to cmbSearchIndex with KeyID as the selected
    ''' value and saved per page name as XML.
    ''' </summary>
    Private dtSearchHistory As New DataTable("search")
    ''' <summary>
    ''' The ID is stored before InitializeComponent so that getHeader, run from Page_Loaded, queries
    ''' this record.
    ''' </summary>
    Public Sub New(ByVal RecordID As Integer)
        m_RecordID = RecordID
        Me.InitializeComponent()
    End Sub
    ''' <summary>
    ''' Cancels the navigation only when the user answers Cancel to the unsaved-changes prompt; OK,
    ''' or a header that is not modified, lets it proceed.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        If HasUpdatedRow() = MessageBoxResult.Cancel Then
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Setup runs only while KeepAlive is False. The hyperlink handlers set KeepAlive to True
    ''' before navigating away, so returning to the kept page skips reloading and keeps the record
    ''' shown. The Navigating handler is attached on every load and removed in Page_UnLoaded.
    ''' </summary>
    Private Sub Page_Loaded()
        If KeepAlive = False Then
            Try
                ' Held at 0 while loadOEStat99 binds the combo and clears its selection, so that
                ' no selection event can trigger a reload.
                lf = 0
                loadOEStat99()
                m_dtHdr.MinimumCapacity = 1
                statBarSettings()
                Me.lblShipCharge.Text = CLabels.ShipCharge
                Me.lblShipChargeCurrency.Text = My.Settings.CurrencySymbol
                Me.lblTypeOfGoods.Text = CLabels.ShipTypeOfGoods
                Me.lblPacks.Text = CLabels.ShipPacks
                Me.lblPacks.ToolTip = Me.lblPacks.Text
                Me.lblPallets.Text = CLabels.ShipPallets
                Me.lblPallets.ToolTip = Me.lblPallets.Text
                lf = 1
                ' getHeader runs last because it reads the combo and history table prepared above.
                getHeader()
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
            End Try
        End If

        ' Kept in a field so that Page_UnLoaded removes the handler from the same service it was
        ' added to.
        m_navigationService = Me.NavigationService
        AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub
    Private Sub statBarSettings()

    End Sub
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHeader()
    End Sub
    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()

    End Sub
    Private Sub getHelpFile()
        Dim f As New ManualWindow(UserManual.SalesIndex, Me.WindowTitle)
        f.WindowStartupLocation = WindowStartupLocation.CenterScreen
        f.Show()
    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        closeEventNav()
    End Sub

    ''' <summary>
    ''' Goes back when there is history; otherwise it opens the dashboard, so OK always leaves the
    ''' page.
    ''' </summary>
    Private Sub closeEventNav()
        If Not Me.NavigationService.CanGoBack Then
            Dim f As New DashboardPage
            Me.NavigationService.Navigate(f)
        Else
            Me.NavigationService.GoBack()
        End If

    End Sub
    ''' <summary>
    ''' Looks only at the first header row. It returns OK when there are no rows or that row is not
    ''' Modified, and otherwise returns the user's OK/Cancel choice. getHeader and btnUpdate_Click
    ''' call AcceptChanges, so a freshly loaded or saved header reads as unchanged.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult

        If m_dtHdr.Rows.Count > 0 Then
            Dim i As Integer = 0
            If m_dtHdr.Rows(i).RowState = DataRowState.Modified Then
                Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl, Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            End If
        End If
        Return MessageBoxResult.OK
    End Function
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' Places the text form of the shipped lines on the clipboard; the second argument True
        ' keeps the data there after the application exits.
        Clipboard.SetDataObject(Strings2.TableToString(dtRecords, True), True)
    End Sub
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim p As New ExcelPrintData
        p.CopyToExcel(dtRecords, "")

    End Sub
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        PrintJobNo()

    End Sub
    ''' <summary>
    ''' Builds a portrait PrintDocument and shows it in a preview sized to 65% of the primary
    ''' screen, for example 1248x702 on a 1920x1080 screen. The preview renders pages by running
    ''' PrintPage, and confirming with OK runs the same handlers again to the printer.
    ''' </summary>
    Private Sub PrintJobNo()
        Dim p As New PrintDocument
        p.DefaultPageSettings.Landscape = False
        p.DocumentName = Me.Title
        AddHandler p.PrintPage, AddressOf PrintJobNo_PrintPage
        AddHandler p.BeginPrint, AddressOf BeginPrint
        Dim PreviewDialog As New VR.PrintPreview.EnhancedPrintPreviewDialog
        PreviewDialog.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65
        PreviewDialog.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65
        PreviewDialog.PrintPreviewControl.Zoom = 1
        PreviewDialog.Document = p

        Dim dlg As System.Windows.Forms.DialogResult = PreviewDialog.ShowDialog()
        If dlg = Windows.Forms.DialogResult.OK Then
            lp = 0
            pc = 0
            pt = 0
            p.Print()
        End If
    End Sub
    ''' <summary>
    ''' Raised at the start of every print pass, including the preview's, so each pass starts again
    ''' from row 0 and page 1.
    ''' </summary>
    Private Sub BeginPrint(sender As Object, e As System.Drawing.Printing.PrintEventArgs)
        lp = 0
        pc = 0
        pt = 0
    End Sub

    ''' <summary>
    ''' Draws one page and is called again while HasMorePages is True. Every page repeats the title,
    ''' logo and full header block, then continues the line table from row lp. Any exception is
    ''' logged and ends the page.
    ''' </summary>
    Private Sub PrintJobNo_PrintPage(sender As Object, e As PrintPageEventArgs)
        Try
            Dim pFontHeading As New Font("Arial", 12, System.Drawing.FontStyle.Bold)
            Dim pFont As New Font("Arial", 8)
            Dim pFontItalic As New Font("Arial", 8, System.Drawing.FontStyle.Italic)
            Dim pFontBold As New Font("Arial", 8, System.Drawing.FontStyle.Bold)


            Dim posX As Single = e.MarginBounds.Left
            Dim posY As Single = e.MarginBounds.Top

            Dim pLineHeight As Single = pFont.GetHeight(e.Graphics)
            Dim pLineHeightHeading As Single = pFontHeading.GetHeight(e.Graphics)
            e.Graphics.DrawString(Me.Title, pFontHeading, Brushes.Black, posX, posY)

            ' Splits the margin width into fifths: s1 is the value column and s3 locates the ship
            ' address. For example, margins 100 to 750 give sz 130, s1 230 and s3 490, with the
            ' address drawn at 465.
            Dim sz As Single = (e.MarginBounds.Right - e.MarginBounds.Left) / 5
            Dim s1 As Single = sz + e.MarginBounds.Left
            Dim s2 As Single = 2 * sz + e.MarginBounds.Left
            Dim s3 As Single = 3 * sz + e.MarginBounds.Left
            Dim s4 As Single = 4 * sz + e.MarginBounds.Left
            ' ps is the row pitch of two text lines, and pageMargin reserves four lines at the
            ' bottom; lineHeight is a fixed 10 units.
            Dim ps As Single = pLineHeight * 2
            Dim pageMargin As Single = pLineHeight * 4
            Dim lineHeight As Single = 10
            Dim centerWidth As Single = e.MarginBounds.Left + (e.MarginBounds.Right - e.MarginBounds.Left) / 2
            Dim logowidth As Single = 125
            ' The logo's left edge sits 125 units right of the page centre; it is drawn at its
            ' natural size, raised by one heading line.
            Dim logoX As Single = centerWidth + logowidth

            Dim bytes As Byte()
            bytes = AttributeCache.CompanyLogo

            If Not bytes Is Nothing Then
                Using ms As New MemoryStream(bytes)
                    ms.Position = 0
                    Using newImage As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                        e.Graphics.DrawImage(newImage, logoX, posY - pLineHeightHeading, newImage.Width, newImage.Height)
                    End Using
                End Using
            End If
            ' Leaves four heading-line gaps below the title before the label rows.
            posY = posY + pLineHeightHeading
            posY = posY + pLineHeightHeading
            posY = posY + pLineHeightHeading
            posY = posY + pLineHeightHeading

            e.Graphics.DrawString("Shipment No: ", pFont, Brushes.Black, posX, posY)
            e.Graphics.DrawString(txtShipmentNo.Text, pFont, Brushes.Black, s1, posY)
            posY = posY + pLineHeight
            posY = posY + pLineHeight
            e.Graphics.DrawString("Customer: ", pFont, Brushes.Black, posX, posY)
            e.Graphics.DrawString(m_dtHdr.Rows(0).Item("AccountName") + " (" + m_AccountID.ToString + ")", pFont, Brushes.Black, s1, posY)
            posY = posY + pLineHeight
            posY = posY + pLineHeight
            e.Graphics.DrawString("Date Shipped: ", pFont, Brushes.Black, posX, posY)
            e.Graphics.DrawString(txtDateShipped.Text, pFont, Brushes.Black, s1, posY)
            posY = posY + pLineHeight
            posY = posY + pLineHeight
            e.Graphics.DrawString("Ship Method: ", pFont, Brushes.Black, posX, posY)
            e.Graphics.DrawString(txtShipMethod.Text + "    " + My.Settings.CurrencySymbol + txtShippingCharge.Text, pFont, Brushes.Black, s1, posY)
            ' The ship address label shares the ship method's line, and its value starts one gap
            ' lower, so a multi-line address sits beside Status and the rows after it.
            e.Graphics.DrawString("Ship Address: ", pFontItalic, Brushes.Black, s3 - 25, posY)
            posY = posY + pLineHeight
            posY = posY + pLineHeight
            e.Graphics.DrawString(txtShippingAddress.Text, pFont, Brushes.Black, s3 - 25, posY)
            e.Graphics.DrawString("Status: ", pFont, Brushes.Black, posX, posY)
            e.Graphics.DrawString(txtStatus.Text, pFont, Brushes.Black, s1, posY)
            posY = posY + pLineHeight
            posY = posY + pLineHeight
            e.Graphics.DrawString("Invoice No: ", pFont, Brushes.Black, posX, posY)
            e.Graphics.DrawString(txtInvoiceNo.Text, pFont, Brushes.Black, s1, posY)
            posY = posY + pLineHeight
            posY = posY + pLineHeight
            e.Graphics.DrawString("Order Lines: ", pFont, Brushes.Black, posX, posY)
            e.Graphics.DrawString(txtOrderLines.Text, pFont, Brushes.Black, s1, posY)
            posY = posY + pLineHeight
            posY = posY + pLineHeight
            e.Graphics.DrawString("Packs: ", pFont, Brushes.Black, posX, posY)
            e.Graphics.DrawString(txtPackCount.Text, pFont, Brushes.Black, s1, posY)
            posY = posY + pLineHeight
            posY = posY + pLineHeight
            e.Graphics.DrawString("Pallets: ", pFont, Brushes.Black, posX, posY)
            e.Graphics.DrawString(txtPalletCount.Text, pFont, Brushes.Black, s1, posY)

            posY = posY + pLineHeight
            posY = posY + pLineHeight
            e.Graphics.DrawString(Me.lblTypeOfGoods.Text + ":", pFont, Brushes.Black, posX, posY)
            e.Graphics.DrawString(txtGoodsType.Text, pFont, Brushes.Black, s1, posY)
            posY = posY + pLineHeight
            posY = posY + pLineHeight
            e.Graphics.DrawString("Net Weight: ", pFont, Brushes.Black, posX, posY)
            e.Graphics.DrawString(txtNetWeight.Text, pFont, Brushes.Black, s1, posY)
            posY = posY + pLineHeight
            posY = posY + pLineHeight

            e.Graphics.DrawString("Gross Weight: ", pFont, Brushes.Black, posX, posY)
            e.Graphics.DrawString(txtGrossWeight.Text, pFont, Brushes.Black, s1, posY)
            posY = posY + pLineHeight
            posY = posY + pLineHeight
            e.Graphics.DrawString("Volume: ", pFont, Brushes.Black, posX, posY)
            e.Graphics.DrawString(txtTotalVolume.Text, pFont, Brushes.Black, s1, posY)
            posY = posY + pLineHeight
            posY = posY + pLineHeight

            Dim p1 As New System.Drawing.Point(e.MarginBounds.Left, posY)
            Dim p2 As New System.Drawing.Point(e.MarginBounds.Right, posY)
            e.Graphics.DrawLine(Pens.Black, p1, p2)
            posY = posY + pLineHeight

            e.Graphics.DrawString("Tracking No:", pFont, Brushes.Black, posX, posY)
            e.Graphics.DrawString(txtTrackingNo.Text, pFont, Brushes.Black, s1, posY)
            posY = posY + pLineHeight
            posY = posY + pLineHeight
            e.Graphics.DrawString("Carrier Ref:", pFont, Brushes.Black, posX, posY)
            e.Graphics.DrawString(txtCarrierRef.Text, pFont, Brushes.Black, s1, posY)
            posY = posY + pLineHeight

            posY = posY + pLineHeight
            Dim p3 As New System.Drawing.Point(e.MarginBounds.Left, posY)
            Dim p4 As New System.Drawing.Point(e.MarginBounds.Right, posY)
            e.Graphics.DrawLine(Pens.Black, p3, p4)
            posY = posY + pLineHeight

            'now start with the bom

            Dim drawFormat As New StringFormat
            Dim drawFormatCentre As New StringFormat
            drawFormatCentre.Alignment = StringAlignment.Center
            Dim drawFormatRight As New StringFormat
            drawFormatRight.Alignment = StringAlignment.Far

            Dim cellWidth As Integer = 75
            Dim dta As New DataTable
            ' A copy is used so that hiding columns for print leaves the bound dtRecords
            ' unchanged.
            dta = dtRecords.Copy
            ' ContractNo and SerialNo are printed only when at least one line has a value;
            ' SerialID, OrderPO and LineNo are always hidden here.
            If Not hasContractNo() Then
                dta.Columns("ContractNo").ColumnMapping = MappingType.Hidden
            End If
            dta.Columns("SerialID").ColumnMapping = MappingType.Hidden
            If Not hasSerialNo() Then
                dta.Columns("SerialNo").ColumnMapping = MappingType.Hidden
            End If
            dta.Columns("OrderPO").ColumnMapping = MappingType.Hidden
            dta.Columns("LineNo").ColumnMapping = MappingType.Hidden
            ' Counts the non-hidden columns to get the base column width. For example, a width of
            ' 650 with 6 columns is 108.33, which is stored as 108 in the Integer.
            Dim visibleColumnCount As Integer
            For i = 0 To dta.Columns.Count - 1
                If dta.Columns(i).ColumnMapping <> MappingType.Hidden Then
                    visibleColumnCount = visibleColumnCount + 1
                End If
            Next
            Dim columnWidth As Integer = e.MarginBounds.Right - e.MarginBounds.Left
            columnWidth = columnWidth / visibleColumnCount
            'Draw Header
            e.Graphics.DrawString("Shipped Items", pFontItalic, Brushes.Black, posX, posY)

            ' The page total is recomputed on every page from the row count and the layout values,
            ' with the table starting two heading lines below posY.
            pt = PrintFunctions.getPagePTCount(dta.Rows.Count, ps, pageMargin, lineHeight, posY + pLineHeightHeading * 2, e.MarginBounds.Bottom)
            ' The header row and lines are drawn only while rows remain; a page reached after the
            ' last row shows just the header block and the footer.
            If lp < dta.Rows.Count Then
                posY = posY + pLineHeightHeading
                ' Description takes 1.75 base widths, Unit 0.5 and Quantity 0.75; when all three
                ' are visible they add up to exactly three base columns, so the row still spans
                ' the margin. Because Option Compare Text is set, the name tests ignore case.
                For c = 0 To dta.Columns.Count - 1
                    If dta.Columns(c).ColumnMapping <> MappingType.Hidden Then
                        If dta.Columns(c).ColumnName = "Description" Then
                            Dim r As New Rectangle(posX, posY, columnWidth * 1.75, pLineHeight)
                            e.Graphics.DrawString(Strings2.setMiddleSpace(dta.Columns(c).ColumnName.ToString), pFontBold, Brushes.Black, r, drawFormat)
                            posX = posX + columnWidth * 1.75
                        ElseIf dta.Columns(c).ColumnName = "Unit" Then
                            Dim r As New Rectangle(posX, posY, columnWidth / 2, pLineHeight)
                            e.Graphics.DrawString(Strings2.setMiddleSpace(dta.Columns(c).ColumnName.ToString), pFontBold, Brushes.Black, r, drawFormat)
                            posX = posX + columnWidth / 2
                        ElseIf dta.Columns(c).ColumnName = "Quantity" Then
                            Dim r As New Rectangle(posX, posY, columnWidth * 0.75, pLineHeight)
                            e.Graphics.DrawString(Strings2.setMiddleSpace(dta.Columns(c).ColumnName.ToString), pFontBold, Brushes.Black, r, drawFormatCentre)
                            posX = posX + columnWidth * 0.75

                        Else
                            Dim r As New Rectangle(posX, posY, columnWidth, pLineHeight)
                            e.Graphics.DrawString(Strings2.setMiddleSpace(dta.Columns(c).ColumnName.ToString), pFontBold, Brushes.Black, r, drawFormat)
                            posX = posX + columnWidth
                        End If
                    End If


                Next
                posY = posY + pLineHeightHeading
                posX = e.MarginBounds.Left
                ' draw the main part of the document
                Dim maxLinesPerPage As Integer = Fix((e.MarginBounds.Bottom - posY - lineHeight) / ps)

                Dim b As Integer = 0
                While b < maxLinesPerPage
                    If lp = dta.Rows.Count Then Exit While
                    For i = 0 To dta.Columns.Count - 1
                        If dta.Columns(i).ColumnMapping <> MappingType.Hidden Then
                            Dim rectf As New RectangleF(posX, posY, columnWidth, pLineHeight)
                            ' Every column except the table's last is cut with an ellipsis when
                            ' too long, so each cell stays on one line.
                            If i < dta.Columns.Count - 1 Then
                                drawFormat.Trimming = StringTrimming.EllipsisCharacter
                            Else
                                drawFormat.Trimming = StringTrimming.None
                            End If

                            If dta.Columns(i).ColumnName = "Description" Then
                                rectf.Width = columnWidth * 1.75
                                e.Graphics.DrawString(dta.Rows(lp).Item(i).ToString, pFont, Brushes.Black, rectf, drawFormat)
                                posX = posX + columnWidth * 1.75
                            ElseIf dta.Columns(i).ColumnName = "Unit" Then
                                rectf.Width = columnWidth / 2
                                e.Graphics.DrawString(dta.Rows(lp).Item(i).ToString, pFont, Brushes.Black, rectf, drawFormat)
                                posX = posX + columnWidth / 2

                            ElseIf dta.Columns(i).ColumnName = "Quantity" Then
                                rectf.Width = columnWidth * 0.75
                                ' Quantity is printed centred with no decimals and with group
                                ' separators; for example, 1234.6 prints as 1,235.
                                e.Graphics.DrawString(Convert.ToDecimal(dta.Rows(lp).Item(i)).ToString("N0"), pFont, Brushes.Black, rectf, drawFormatCentre)
                                posX = posX + columnWidth * 0.75
                            Else
                                e.Graphics.DrawString(CStr(dta.Rows(lp).Item(i)), pFont, Brushes.Black, rectf, drawFormat)
                                posX = posX + columnWidth
                            End If

                        End If

                    Next
                    posY = posY + ps
                    posX = e.MarginBounds.Left
                    b = b + 1
                    lp = lp + 1
                End While

            End If

            ' Another page is requested while rows remain. One is also requested when the space
            ' left below posY is less than lineHeight plus pageMargin. For example, bottom 1000,
            ' posY 960, lineHeight 10 and pageMargin 52 give 40 < 62, so another page is printed.
            If lp < dta.Rows.Count Then
                e.HasMorePages = True
            ElseIf (e.MarginBounds.Bottom - posY) < lineHeight + pageMargin Then
                e.HasMorePages = True
            Else
                posY = posY + ps
                posY = posY + ps

                e.HasMorePages = False
            End If

            ' Incremented before the footer is drawn, so the first page is numbered 1.
            pc = pc + 1

            PrintFunctions.printStandardFooter(pc, pt, e)
            pFontHeading.Dispose()
            pFont.Dispose()
            pFontItalic.Dispose()
            pFontBold.Dispose()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Title), ex, False)
        End Try
    End Sub

    Private Sub btnShipLabel_Click(sender As Object, e As RoutedEventArgs)
        ' A label needs a loaded header row for the customer name.
        If m_dtHdr.Rows.Count = 0 Then Exit Sub
        LabelPrint()
    End Sub
    ''' <summary>
    ''' Makes sure the company addresses are loaded and finds the Address-type entry, stopping with
    ''' a message when there is none. The dialog gets copies of the company and customer address
    ''' tables, with deliverToIndex 0 pointing at the customer address row that getHeader loaded.
    ''' </summary>
    Private Sub LabelPrint()
        getCompanyAddress()
        Dim index As Integer = Addresses.getIndex(dtCmpAdr, ReportEnums.AddressTypes.Address)
        If index = -1 Then
            MessageBox.Show(Addresses.FromAddressDefaultAddressNotFound(ReportEnums.AddressTypes.Address), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Dim slf As New frmShippingPrintDLG
        slf.dtBadr = dtCmpAdr.Copy
        slf.dtCadr = dtAddress.Copy
        slf.shipMethod = txtShipMethod.Text
        slf.ShippingRefNo = m_RecordNo
        slf.AccountID = m_AccountID
        slf.Customer = m_dtHdr.Rows(0).Item("AccountName")
        slf.TrackingNo = txtTrackingNo.Text
        slf.deliverToIndex = 0
        slf.fromIndex = index
        slf.PrintCopies = 1
        slf.ShowDialog()

        If slf.DialogResult = Windows.Forms.DialogResult.OK Then

        End If

    End Sub
    ''' <summary>
    ''' The cache is copied only while the local table is empty, so later calls reuse it; a failure
    ''' is logged and the table is left as it was.
    ''' </summary>
    Private Sub getCompanyAddress()
        Try
            If dtCmpAdr.Rows.Count = 0 Then
                dtCmpAdr = AttributeCache.CompanyAddresses.Copy
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Company Address"), ex, False)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the history table's three columns, then reads the per-page XML file if it exists.
    ''' The path is the same one saveIndexes writes. The combo is bound in both cases and left with
    ''' no selection.
    ''' </summary>
    Private Sub loadOEStat99()
        Try

            dtSearchHistory.Clear()
            dtSearchHistory.Columns.Clear()
            dtSearchHistory.Columns.Add("LineNo", GetType(System.String))
            dtSearchHistory.Columns.Add("Account", GetType(System.String))
            dtSearchHistory.Columns.Add("KeyID", GetType(System.Int32))
            Dim ffn As String = Path.Combine(filepaths.LocalUserProgramData, Me.Name + "_search.xml")
            cmbSearchIndex.SelectedValuePath = "KeyID"
            If My.Computer.FileSystem.FileExists(ffn) Then
                dtSearchHistory.ReadXml(ffn)
                cmbSearchIndex.ItemsSource = dtSearchHistory.DefaultView
            Else
                cmbSearchIndex.ItemsSource = dtSearchHistory.DefaultView
            End If
            cmbSearchIndex.SelectedIndex = -1
        Catch ex As Exception
            Dim msg As String = Title + " , Error  - Unable to read saved values "
            ErrorLog.WriteMsg(msg, ex, False)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the first row whose KeyID is null or equals ID and calls AcceptChanges so the row is
    ''' removed and the indexes shift. It then recurses to rescan, so all matching and null-key rows
    ''' go. For example, KeyIDs 7, null, 7 with ID 7 take four calls. It always returns True.
    ''' </summary>
    Private Function removeItemSearchValue(ID As Integer) As Boolean
        For i = 0 To dtSearchHistory.Rows.Count - 1
            If IsDBNull(dtSearchHistory.Rows(i).Item("KeyID")) Then
                dtSearchHistory.Rows(i).Delete()
                dtSearchHistory.AcceptChanges()
                removeItemSearchValue(ID)
                Exit For
            Else
                If dtSearchHistory.Rows(i).Item("KeyID") = ID Then
                    dtSearchHistory.Rows(i).Delete()
                    dtSearchHistory.AcceptChanges()
                    removeItemSearchValue(ID)
                    Exit For
                End If
            End If
        Next
        Return True
    End Function
    Private Sub cmbSearchIndex_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Reloads only when the user picks from the open drop-down, so changes made in code to the
        ' selection, items or text do not start a reload.
        If lf = 0 Then Exit Sub
        If Not cmbSearchIndex.IsDropDownOpen Then Exit Sub
        ' SelectedValue is the KeyID of the chosen history row.
        m_RecordID = cmbSearchIndex.SelectedValue
        getHeader()
        e.Handled = True
    End Sub
    Private Sub cmbSearchIndex_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If lf = 0 Then Exit Sub
        If e.Key = Windows.Input.Key.Enter Or e.Key = Windows.Input.Key.Return Or e.Key = Windows.Input.Key.Return Then
            ' The ID is cleared so that getHeaderDB searches by the typed number.
            m_RecordID = 0
            m_RecordNo = cmbSearchIndex.Text
            getHeader()
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' On exactly one header row, it fills the fields, records the record in history and fetches
    ''' the shipped lines. Otherwise it clears the display and resets the ID, number and invoice.
    ''' Errors from either service call are logged here.
    ''' </summary>
    Private Sub getHeader()
        Try
            getHeaderDB()
            Me.txtShippingCharge.IsReadOnly = False
            If m_dtHdr.Rows.Count = 1 Then
                txtShipmentNo.Foreground = System.Windows.Media.Brushes.Gray
                txtCustomer.Foreground = System.Windows.Media.Brushes.Black
                txtShipmentNo.Text = m_dtHdr.Rows(0).Item("RecordNo")
                m_RecordID = m_dtHdr.Rows(0).Item("RecordID")
                m_RecordNo = m_dtHdr.Rows(0).Item("RecordNo")
                ' Held at 0 during the history update so that InsertAt and clearing the combo text
                ' do not fire a reload.
                lf = 0
                txtCustomer.Text = m_dtHdr.Rows(0).Item("AccountName") + "  (" + m_dtHdr.Rows(0).Item("AccountID").ToString + " )"
                ' Old entries for this record are removed before it is inserted at position 0, so
                ' each record appears once with the newest at the top.
                removeItemSearchValue(m_RecordID)
                Dim row As DataRow = dtSearchHistory.NewRow
                row.Item("KeyID") = m_RecordID
                row.Item("LineNo") = m_RecordNo
                row.Item("Account") = m_dtHdr.Rows(0).Item("AccountName") + "  (" + m_dtHdr.Rows(0).Item("AccountID").ToString + ")"
                dtSearchHistory.Rows.InsertAt(row, 0)
                dtSearchHistory.AcceptChanges()
                cmbSearchIndex.Text = ""
                lf = 1
                txtShipmentNo.Background = System.Windows.Media.Brushes.White
                txtShipmentNo.ToolTip = Strings1.RecordFound
                txtDateShipped.Text = m_dtHdr.Rows(0).Item("DateShipped")
                txtShipMethod.Text = m_dtHdr.Rows(0).Item("ShipMethod")
                txtStatus.Text = m_dtHdr.Rows(0).Item("Status")
                txtOrderLines.Text = m_dtHdr.Rows(0).Item("Lines").ToString
                txtPackCount.Text = m_dtHdr.Rows(0).Item("Packs").ToString
                txtInvoiceNo.Text = m_dtHdr.Rows(0).Item("InvoiceNo").ToString
                ' Weights and pallets are shown with two decimals, the weights followed by the
                ' mass unit; volume gets the dimension unit followed by "3".
                txtNetWeight.Text = Convert.ToDecimal(m_dtHdr.Rows(0).Item("NetWeight")).ToString("N2") + " " + My.Settings.MassUnit
                txtGrossWeight.Text = Convert.ToDecimal(m_dtHdr.Rows(0).Item("GrossWeight")).ToString("N2") + " " + My.Settings.MassUnit
                txtGoodsType.Text = m_dtHdr.Rows(0).Item("TypeGoods").ToString
                txtPalletCount.Text = Convert.ToDecimal(m_dtHdr.Rows(0).Item("Pallets")).ToString("N2")
                m_InvoiceID = m_dtHdr.Rows(0).Item("InvoiceID")
                m_AccountID = m_dtHdr.Rows(0).Item("AccountID")
                txtTotalVolume.Text = Convert.ToDecimal(m_dtHdr.Rows(0).Item("TotalVolume")).ToString("N2") + " " + My.Settings.DimensionUnit + "3"
                Me.DataContext = m_dtHdr.DefaultView
                txtCaptionText.Text = "Ready"
                ' Marks the loaded header as unchanged so that HasUpdatedRow does not prompt right
                ' after a load.
                m_dtHdr.AcceptChanges()
                m_dtHdr.AcceptChanges()
                ' The ship-to address is loaded by the header's AddressID; when exactly one row
                ' comes back, its UseName is replaced by the header's dsAddress before it is
                ' formatted.
                dtAddress = Addresses.loadAddressNoCacheDB(m_dtHdr.Rows(0).Item("AddressID"))
                If dtAddress.Rows.Count = 1 Then
                    dtAddress.Rows(0).Item("UseName") = m_dtHdr.Rows(0).Item("dsAddress")
                End If

                txtShippingAddress.Text = Addresses.AddressString(dtAddress, m_dtHdr.Rows(0).Item("AccountName"), 0, False)

                ' The ship charge stays editable only when StatusID is 5.
                If m_dtHdr.Rows(0).Item("StatusID") <> 5 Then
                    Me.txtShippingCharge.IsReadOnly = True
                End If
                ' On success the channel is closed; on failure it is aborted and the exception
                ' rethrown to the outer Catch. Every service call on this page follows this
                ' pattern.
                Dim ws As IAccountsJ = globals5.ChannelFactoryAJ.CreateChannel()
                Try
                    dtRecords = ws.sjloadShippingRefDetails(m_RecordID, 0, 0, 0, 0, My.Settings.UserID, globals1.m_UserS).Tables(0)
                    CType(ws, System.ServiceModel.Channels.IChannel).Close()
                Catch
                    CType(ws, System.ServiceModel.Channels.IChannel).Abort()
                    Throw
                End Try
                ' These columns are marked Hidden in the bound table; the print routine hides more
                ' of them on its own copy.
                dtRecords.Columns("UnitPrice").ColumnMapping = MappingType.Hidden
                dtRecords.Columns("TransactionID").ColumnMapping = MappingType.Hidden
                dtRecords.Columns("ItemDiscount").ColumnMapping = MappingType.Hidden
                dtRecords.Columns("WorkOrderID").ColumnMapping = MappingType.Hidden
                dtRecords.Columns("SerialID").ColumnMapping = MappingType.Hidden
                lvBom.ItemsSource = dtRecords.DefaultView
            Else
                ' This branch runs when no row came back, or when several did and the selection
                ' dialog was cancelled.
                dtRecords.Clear()
                Dim i As Integer = cmbSearchIndex.SelectedIndex
                If i >= 0 Then
                    txtShipmentNo.Text = dtSearchHistory.Rows(i).Item("LineNo")
                Else
                    txtShipmentNo.Text = ""
                End If

                lvBom.ItemsSource = Nothing
                txtShipmentNo.Background = System.Windows.Media.Brushes.Yellow
                txtShipmentNo.ToolTip = Strings1.RecordNotFound
                txtShipmentNo.Text = Strings1.RecordNotFound
                txtCustomer.Text = ""
                txtDateShipped.Text = ""
                txtShipMethod.Text = ""
                txtStatus.Text = ""
                txtOrderLines.Text = ""
                txtPackCount.Text = ""
                txtInvoiceNo.Text = ""
                txtNetWeight.Text = ""
                txtTotalVolume.Text = ""
                txtGrossWeight.Text = ""
                txtGoodsType.Text = ""
                txtTrackingNo.Text = 0
                txtShippingCharge.Text = 0
                txtCarrierRef.Text = ""
                m_InvoiceID = 0
                m_RecordNo = ""
                m_RecordID = 0
                dtAddress.Clear()
                txtShippingAddress.Text = ""
            End If
            ' The count comes from the list view, which is empty after the not-found branch.
            lblRecordsFound.Text = Strings1.RecordsFound(lvBom.Items.Count)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Header"), ex, False)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' A positive ID wins: the number is blanked so the service queries by ID. When several rows
    ''' match the number, a centred dialog lets the user pick one. Its KeyID becomes m_RecordID and
    ''' the method calls itself to fetch that single row. On cancel, the rows are left in place.
    ''' </summary>
    Private Sub getHeaderDB()
        If m_RecordID > 0 Then m_RecordNo = ""
        Dim ws As IOperations = globals2.ChannelFactoryOp.CreateChannel()
        Try
            m_dtHdr = ws.ShippingHeader(m_RecordID, m_RecordNo, My.Settings.UserID, globals1.m_UserS)
            CType(ws, System.ServiceModel.Channels.IChannel).Close()
        Catch
            CType(ws, System.ServiceModel.Channels.IChannel).Abort()
            Throw
        End Try
        If m_dtHdr.Rows.Count > 1 Then
            Dim w As New multiple_record_select_dlg(m_dtHdr, m_RecordNo)
            w.Top = (SystemParameters.PrimaryScreenHeight - w.Height) / 2
            w.Left = (SystemParameters.PrimaryScreenWidth - w.Width) / 2
            Dim h As Nullable(Of Boolean) = w.ShowDialog()
            If h = True Then
                m_RecordID = w.returnKeyID
                getHeaderDB()
            End If
        End If
    End Sub
    ''' <summary>
    ''' True when any line has a non-blank ContractNo; a DBNull value converts to an empty string
    ''' and counts as blank.
    ''' </summary>
    Private Function hasContractNo() As Boolean
        For i = 0 To dtRecords.Rows.Count - 1
            If dtRecords.Rows(i).Item("ContractNo").ToString <> "" Then Return True
        Next
        Return False
    End Function
    Private Function hasOrderPO() As Boolean
        For i = 0 To dtRecords.Rows.Count - 1
            If dtRecords.Rows(i).Item("OrderPO").ToString <> "" Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Tests SerialID greater than zero rather than the SerialNo text to decide whether serial
    ''' numbers are shown.
    ''' </summary>
    Private Function hasSerialNo() As Boolean
        For i = 0 To dtRecords.Rows.Count - 1
            If dtRecords.Rows(i).Item("SerialID") > 0 Then Return True
        Next
        Return False
    End Function
    Private Sub runNavigateInvoiceNoPageMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Users with inventory permission are refused. KeepAlive is set so that returning keeps
        ' this page's state.
        If UserPermissions.isInventory() Then UserPermissions.PermissionDenied() : Exit Sub
        Dim obj As NavigationService = NavigationService.GetNavigationService(Me)

        KeepAlive = True
        Dim f As New InvoiceCopyPage(m_InvoiceID, "SL", 0)
        obj.Navigate(f)
    End Sub
    Private Sub btnUpdate_Click(sender As Object, e As RoutedEventArgs)

        Dim i As Integer
        Dim sc As Decimal
        Try
            Me.Cursor = Cursors.Wait
            ' Text that is not a valid decimal ends the update before any service call; Finally
            ' still restores the cursor.
            If Not verifyDecimal.valid(txtShippingCharge.Text, sc) Then Exit Sub
            Dim ws As IOperations = globals2.ChannelFactoryOp.CreateChannel()
            Try
                i = ws.updateShipTrackNo(m_RecordID, m_RecordNo, txtTrackingNo.Text, txtCarrierRef.Text, sc, My.Settings.UserID, globals1.m_UserS)
                CType(ws, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(ws, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try
            ' A result of 0 from the service is reported as a failure; any other value counts as a
            ' saved update and clears the modified state.
            If i = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If
            txtCaptionText.Text = Strings1.RecordUpdated

            m_dtHdr.AcceptChanges()
            m_dtHdr.AcceptChanges()
        Catch ex As Exception
            Dim errmsg As String = Title + " , Error - unable to update details "
            ErrorLog.WriteMsg(errmsg, ex, False)
            Exit Sub
        Finally
            Me.Cursor = Cursors.Arrow
        End Try

    End Sub
    Private Sub tab1_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' The tab handlers do nothing while the load flag is 0.
        If lf = 0 Then Exit Sub
        tab1.Focus()
        Dim ltab As TabItem = Me.tab1.SelectedItem
        loadPage(ltab.Name, ltab.Header)
        e.Handled = True
    End Sub
    Private Sub loadPage(ByVal tabname As String, ByVal tabheader As String)
        If lf = 0 Then Exit Sub
    End Sub
    Private Sub lv1_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub
#Region "Mouse Events that make the names or number into Hyperlinks"
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' Assumes the event source is a TextBlock; hovering underlines it like a link.
        Dim l As TextBlock = e.Source
        l.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim l As TextBlock = e.Source
        l.TextDecorations = Nothing
    End Sub
    Private Sub MouseUp_HyperLinkItemNumber(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' The clicked item number is passed to ItemDetailsPage, and the link turns dark red to
        ' mark it as visited.
        Dim l As TextBlock = e.Source
        KeepAlive = True
        Dim obj As NavigationService = NavigationService.GetNavigationService(Me)
        Dim f As New ItemDetailsPage(l.Text)
        obj.Navigate(f)
        l.Foreground = System.Windows.Media.Brushes.DarkRed
    End Sub
    Private Sub MouseUp_HyperLinkUpdateLineNo(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Passes the TextBlock's Tag, not its text, to the order line page.
        Dim l As TextBlock = e.Source
        Dim obj As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim f As New SalesOrderLinePage(l.Tag, False)
        obj.Navigate(f)
        l.Foreground = System.Windows.Media.Brushes.DarkRed
    End Sub

#End Region

    Private m_navigationService As NavigationService
    ''' <summary>
    ''' Detaches the Navigating handler that Page_Loaded attached and saves the search history to
    ''' the path loadOEStat99 reads.
    ''' </summary>
    Private Sub Page_UnLoaded()
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
        saveIndexes()
    End Sub
    Private Sub saveIndexes()
        settings.saveSearchIndexTable(dtSearchHistory, Path.Combine(filepaths.LocalUserProgramData, Me.Name + "_search.xml"))
    End Sub
End Class
