' Shows one lot record: its header fields, per-location stock, activity history and, on demand,
' customer shipments and supplier deliveries, all fetched through an IOperations channel that is
' created for each call and closed after it returns. getHeader drives loading: getHeaderDB
' replaces the shared DataSet ds (table 0 header, table 1 locations, table 2 activity), then
' getHeader fills the controls, binds the lists and moves the record to the top of a search
' history that is read from and saved to an XML file named after the page. The lf flag makes the
' combo and tab selection handlers ignore changes the code makes itself while loading. Copy, Excel
' and print act on the selected tab through ds.Tables(2) or dtAccountRecords, and both print paths
' share the row cursor lp and page counter pc across PrintPage calls. Option Compare Text makes
' every string comparison here case-insensitive, including tab names and type names.
Option Compare Text
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports VR.PrintPreview
Imports gartara
Imports gartara.ReportEnums
Imports mireto.AttributeCache
Imports mireto.PrintFunctions
Imports pelrirex
Imports mireto.Formatting

Partial Public Class LotRecordPage
    ''' <summary>
    ''' Load flag: 0 while the page is filling its own controls and 1 once user-driven events should
    ''' act; the search combo handlers, tab1_SelectionChanged and loadPage all return early while it
    ''' is 0.
    ''' </summary>
    Dim lf As Integer
    ''' <summary>
    ''' Recent-record list behind cmbSearchIndex, newest first, with LineNo holding the lot number,
    ''' Account the item number and description, and KeyID the lot id used as the combo's selected
    ''' value.
    ''' </summary>
    Dim dtSearchHistory As New DataTable("search")
    ''' <summary>
    ''' Lot id to fetch; when it is above 0 getHeaderDB clears m_recordNo so the lookup is by id,
    ''' and when it is 0 the lookup uses the number in m_recordNo.
    ''' </summary>
    Private m_RecordID As Integer
    Private m_recordNo As String = ""
    ''' <summary>
    ''' Print state kept between PrintPage calls: lp is the index of the next table row to draw and
    ''' pc counts pages drawn so far, which the footer receives as the page number.
    ''' </summary>
    Private lp As Integer
    Private pc As Integer
    Private pt As Integer
    ''' <summary>
    ''' Holds the shipments or deliveries table from the last tab load, or a copy of the activity
    ''' table when printing from the Activity tab; copy, Excel and the activity printout read it.
    ''' </summary>
    Dim dtAccountRecords As New DataTable
    ''' <summary>
    ''' Replaced as a whole by each getHeaderDB call, so every reader sees the tables from the
    ''' latest lookup.
    ''' </summary>
    Dim ds As New DataSet

    ''' <summary>
    ''' Only stores the id; nothing is fetched until Page_Loaded runs.
    ''' </summary>
    Sub New(ByVal RecordID As Integer)
        m_RecordID = RecordID
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' The handlers that navigate away set KeepAlive to True first, so when the user comes back to
    ''' this same page instance its data stays as it was and this load is skipped.
    ''' </summary>
    Private Sub Page_Loaded()
        If Me.KeepAlive = False Then
            Try
                ' lf stays 0 while the history is bound and the combo reset, so the resulting
                ' selection events are ignored; getHeader manages lf itself once it starts.
                lf = 0
                loadOEStat99()
                statBarSettings()
                lf = 1
                getHeader()
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
            End Try
        End If
    End Sub

    Private Sub statBarSettings()
    End Sub

    ''' <summary>
    ''' KeepAlive is set before navigating so Back returns to this instance with its record still
    ''' shown.
    ''' </summary>
    Private Sub lnkLotNos_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim NavigateService As NavigationService = NavigationService.GetNavigationService(Me)
        Me.KeepAlive = True
        Dim Lot As New ReportPage(ReportKind.inv_list_lot_numbers, 0, "")
        NavigateService.Navigate(Lot)
    End Sub

    ''' <summary>
    ''' Re-runs the lookup with the current m_RecordID or m_recordNo, picking up server-side
    ''' changes.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        lf = 0
        lf = 1
        getHeader()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    ''' <summary>
    ''' Opens the manual non-modally at the inventory index, centered on screen, so the page stays
    ''' usable.
    ''' </summary>
    Private Sub getHelpFile()
        Dim dlg As New ManualWindow(UserManual.InventoryIndex, Me.WindowTitle)
        dlg.WindowStartupLocation = WindowStartupLocation.CenterScreen
        dlg.Show()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        closeEventNav()
    End Sub

    ''' <summary>
    ''' Returns to the previous page when there is one in the journal; otherwise it opens the
    ''' dashboard so the button always leaves this page.
    ''' </summary>
    Private Sub closeEventNav()
        If Me.NavigationService.CanGoBack = True Then
            Me.NavigationService.GoBack()
        Else
            Dim LoadProg As New DashboardPage()
            Me.NavigationService.Navigate(LoadProg)
        End If
    End Sub
    ''' <summary>
    ''' The second argument of SetDataObject asks the clipboard to keep the text after the
    ''' application exits.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim select1 As TabItem
        select1 = CType(tab1.SelectedItem, TabItem)
        Select Case select1.Name
            Case "TabPageDetails", "TabPageActivity"
                Dim dt As DataTable
                dt = ds.Tables(2)
                ' On Details and Activity the activity table ds.Tables(2) is copied; the other
                ' tabs copy whatever dtAccountRecords holds.
                Clipboard.SetDataObject(Strings2.TableToString(dt, True), True)
            Case Else
                Clipboard.SetDataObject(Strings2.TableToString(dtAccountRecords, True), True)
        End Select
    End Sub

    ''' <summary>
    ''' Chooses the table the same way as the clipboard copy: activity for Details and Activity,
    ''' dtAccountRecords for the other tabs.
    ''' </summary>
    Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim select1 As TabItem
        select1 = CType(tab1.SelectedItem, TabItem)
        Select Case select1.Name
            Case "TabPageDetails", "TabPageActivity"
                Dim excel1 As New ExcelPrintData
                excel1.CopyToExcel(ds.Tables(2), "")
            Case Else
                Dim excel1 As New ExcelPrintData
                excel1.CopyToExcel(dtAccountRecords, "")
        End Select
    End Sub

    ''' <summary>
    ''' Details prints the per-location stock table; every other tab goes through
    ''' PrintAccountActivity, which reads only dtAccountRecords.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim select1 As TabItem
        select1 = CType(tab1.SelectedItem, TabItem)

        Select Case select1.Name
            Case "TabPageDetails"
                PrintJobNo()
            Case Else
                If select1.Name = "TabPageActivity" Then
                    ' Activity data lives in ds, so it is copied into dtAccountRecords first; the
                    ' copy stays there until a shipments or deliveries tab reloads that field.
                    dtAccountRecords = ds.Tables(2).Copy()
                End If
                PrintAccountActivity()
        End Select
    End Sub

    ''' <summary>
    ''' Builds a portrait document and shows it in a preview dialog sized to 65% of the primary
    ''' screen, for example 1248 by 702 on a 1920 by 1080 screen; the preview renders the pages
    ''' itself, and OK sends the same document to the printer.
    ''' </summary>
    Private Sub PrintJobNo()
        Dim prndoc As New PrintDocument
        prndoc.DefaultPageSettings.Landscape = False
        prndoc.DocumentName = Title
        AddHandler prndoc.PrintPage, AddressOf PrintJobNo_PrintPage
        AddHandler prndoc.BeginPrint, AddressOf BeginPrint

        Dim dlg As New EnhancedPrintPreviewDialog
        dlg.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65
        dlg.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65
        dlg.PrintPreviewControl.Zoom = 1
        dlg.Document = prndoc
        Dim dlt As System.Windows.Forms.DialogResult = dlg.ShowDialog()
        If dlt = System.Windows.Forms.DialogResult.OK Then
            ' Cursor and page count restart at zero so the printed run does not continue from
            ' where the preview rendering stopped; BeginPrint resets them again when the job
            ' starts.
            lp = 0
            pc = 0
            prndoc.Print()
        End If
    End Sub
    ''' <summary>
    ''' PrintDocument raises BeginPrint at the start of each print run, including the one the
    ''' preview dialog performs, so every run starts from the first row and page one.
    ''' </summary>
    Private Sub BeginPrint(ByVal sender As Object, ByVal e As PrintEventArgs)
        lp = 0 'Reset the line position
        pc = 0
        pt = 0
    End Sub

    ''' <summary>
    ''' Called once per page. Each page repeats the same header (title, logo, lot fields, total
    ''' stock, caption), then draws location rows from lp onward until the page quota is used,
    ''' advancing lp so the next call continues. Any exception ends the page and is written to the
    ''' error log.
    ''' </summary>
    Private Sub PrintJobNo_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Try
            Dim txtFontBody As New Font("Arial", 12, System.Drawing.FontStyle.Bold)
            Dim Propertyfont As New Font("Arial", 8)
            Dim Captionfont As New Font("Arial", 8, System.Drawing.FontStyle.Italic)
            Dim ColHeadFont As New Font("Arial", 8, System.Drawing.FontStyle.Bold)
            Dim iColWidth As Integer
            Dim iTotalColumns As Integer
            Dim columnWidth As Single
            Dim dtPrint As DataTable
            Dim rowHeight As Single
            Dim titleline As Single
            ' LeftPos is the horizontal pen position and RightPos the vertical one, starting at
            ' the top-left margin corner.
            Dim LeftPos As Single = e.MarginBounds.Left
            Dim RightPos As Single = e.MarginBounds.Top
            Dim iTotalPages As Integer
            Dim TotalCol1 As Single
            Dim TotalCol2 As Single
            Dim TotalCol3 As Single
            Dim TotalCol4 As Single
            Dim TotalCol5 As Single
            Dim YPos_from_bottom As Single
            Dim lineOffset As Single
            Dim Y_sixth As Single
            Dim rc1 As RectangleF

            With e.Graphics
                ' titleline is the line height of the 8 pt font and rowHeight that of the 12 pt
                ' bold font; all vertical steps below are multiples of these.
                titleline = Propertyfont.GetHeight(e.Graphics)
                rowHeight = txtFontBody.GetHeight(e.Graphics)
                .DrawString(Title, txtFontBody, Brushes.Black, LeftPos, RightPos)

                ' The margin width is split into sixths and TotalCol1 marks where values start
                ' next to their labels; with margins at 100 and 750 a sixth is about 108.3, so
                ' values start near 208.3.
                columnWidth = (e.MarginBounds.Right - e.MarginBounds.Left) / 6
                TotalCol1 = columnWidth + e.MarginBounds.Left
                TotalCol2 = (2 * columnWidth) + e.MarginBounds.Left
                TotalCol3 = (3 * columnWidth) + e.MarginBounds.Left
                TotalCol4 = (4 * columnWidth) + e.MarginBounds.Left
                TotalCol5 = (5 * columnWidth) + e.MarginBounds.Left
                ' YPos_from_bottom is the horizontal middle of the margin area, and the logo is
                ' drawn 125 units to its right; with margins at 100 and 750 that is 425, so the
                ' logo starts at 550, one body line above the top margin.
                YPos_from_bottom = e.MarginBounds.Left + ((e.MarginBounds.Right - e.MarginBounds.Left) / 2)
                Y_sixth = YPos_from_bottom + 125


                Dim imagebytes As Byte() = CompanyLogo()
                ' When CompanyLogo returns Nothing the page is drawn without a logo.
                If imagebytes IsNot Nothing Then
                    Dim ms As New System.IO.MemoryStream(imagebytes)
                    ms.Position = 0
                    Dim ImageToUse As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                    e.Graphics.DrawImage(ImageToUse, Y_sixth, RightPos - rowHeight, ImageToUse.Width, ImageToUse.Height)
                End If


                ' Leaves three body-font lines and one small line below the title before the first
                ' field.
                RightPos += rowHeight
                RightPos += rowHeight
                RightPos += rowHeight
                RightPos += titleline
                .DrawString("Lot No: ", Propertyfont, Brushes.Black, LeftPos, RightPos)
                .DrawString(txtRecordNo.Text, Propertyfont, Brushes.Black, TotalCol1, RightPos)
                RightPos += titleline
                RightPos += titleline

                .DrawString("Item No: ", Propertyfont, Brushes.Black, LeftPos, RightPos)
                .DrawString(txtItemNumber.Text, Propertyfont, Brushes.Black, TotalCol1, RightPos)
                RightPos += titleline
                RightPos += titleline

                .DrawString("Description: ", Propertyfont, Brushes.Black, LeftPos, RightPos)
                .DrawString(txtItemDescription.Text, Propertyfont, Brushes.Black, TotalCol1, RightPos)
                RightPos += titleline
                RightPos += titleline

                .DrawString("Created: ", Propertyfont, Brushes.Black, LeftPos, RightPos)
                .DrawString(txtDateCreated.Text, Propertyfont, Brushes.Black, TotalCol1, RightPos)
                RightPos += titleline
                RightPos += titleline

                .DrawString("Status: ", Propertyfont, Brushes.Black, LeftPos, RightPos)
                .DrawString(txtStatus.Text, Propertyfont, Brushes.Black, TotalCol1, RightPos)
                RightPos += titleline
                RightPos += titleline

                .DrawString("Current Stock: ", Propertyfont, Brushes.Black, LeftPos, RightPos)
                ' Sums Stock over all location rows for the header total; each field then takes
                ' two small lines of vertical space.
                Dim total1 As Integer = 0
                Dim total2 As Integer = 0
                For i As Integer = 0 To ds.Tables(1).Rows.Count - 1
                    total1 += ds.Tables(1).Rows(i).Item("Stock")
                    total2 += ds.Tables(1).Rows(i).Item("Reserved")
                Next

                ' Shows the stock total with thousands separators followed by the current date and
                ' time in the user's display format, so the printout records when the figure was
                ' taken.
                .DrawString(Convert.ToDecimal(total1).ToString("N0") & "    (" & Now.ToString(settings.getDisplayDateformat) + ")", Propertyfont, Brushes.Black, TotalCol1, RightPos)
                RightPos += titleline
                RightPos += titleline
                RightPos += titleline

                .DrawString(lblCurrentWarehouseLocations.Text, Captionfont, Brushes.Black, LeftPos, RightPos)
                RightPos += rowHeight

                'Draw line with space below
                Dim A As New System.Drawing.Point(e.MarginBounds.Left, RightPos)
                Dim B As New System.Drawing.Point(e.MarginBounds.Right, RightPos)
                e.Graphics.DrawLine(Pens.Black, A, B)
                RightPos += titleline
                ' Three string formats: sf left-aligned (its trimming is changed per cell below),
                ' sfc centered for whole numbers, sfr right-aligned for the Unit column.
                Dim sf As New StringFormat
                Dim sfc As New StringFormat
                sfc.Alignment = StringAlignment.Center
                Dim sfr As New StringFormat
                sfr.Alignment = StringAlignment.Far
                iColWidth = 0
                rc1 = New RectangleF(LeftPos, RightPos, iColWidth, titleline)

                dtPrint = New DataTable

                ' Columns are hidden on a copy so the printout can drop them without changing the
                ' table lv1 is bound to.
                dtPrint = ds.Tables(1).Copy()

                dtPrint.Columns("WarehouseID").ColumnMapping = MappingType.Hidden
                dtPrint.Columns("Reserved").ColumnMapping = MappingType.Hidden
                dtPrint.Columns("PickList").ColumnMapping = MappingType.Hidden
                dtPrint.Columns("DefaultLoc").ColumnMapping = MappingType.Hidden

                ' The test parses as (ColumnMapping = Hidden) = False, so it is true for every
                ' visible column; only those are counted and drawn.
                For ic As Integer = 0 To dtPrint.Columns.Count - 1
                    If dtPrint.Columns(ic).ColumnMapping = MappingType.Hidden = False Then
                        iTotalColumns += 1
                    End If
                Next

                ' Every visible column gets an equal integer share of the margin width, for
                ' example 650 / 5 = 130.
                iColWidth = (e.MarginBounds.Right - e.MarginBounds.Left) / iTotalColumns
                columnWidth = iColWidth
                ' Header row: each visible column name is passed through Strings2.setMiddleSpace
                ' and drawn in its cell, Int32 columns centered and the rest left-aligned;
                ' columnWidth equals iColWidth here, so every branch advances by the same width.
                For ic As Integer = 0 To dtPrint.Columns.Count - 1
                    If dtPrint.Columns(ic).ColumnMapping = MappingType.Hidden = False Then
                        If dtPrint.Columns(ic).DataType.ToString = "System.Int32" Then
                            rc1.X = LeftPos
                            rc1.Width = iColWidth

                            e.Graphics.DrawString(Strings2.setMiddleSpace(dtPrint.Columns(ic).ColumnName), Propertyfont, Brushes.Black, rc1, sfc)
                            LeftPos += iColWidth
                        ElseIf dtPrint.Columns(ic).DataType.ToString = "System.DateTime" Then
                            rc1.X = LeftPos
                            rc1.Width = iColWidth
                            e.Graphics.DrawString(Strings2.setMiddleSpace(dtPrint.Columns(ic).ColumnName), Propertyfont, Brushes.Black, rc1, sf)
                            LeftPos += columnWidth
                        Else
                            rc1.X = LeftPos
                            rc1.Width = iColWidth
                            e.Graphics.DrawString(Strings2.setMiddleSpace(dtPrint.Columns(ic).ColumnName), Propertyfont, Brushes.Black, rc1, sf)
                            LeftPos += iColWidth
                        End If
                    End If
                Next

                RightPos += rowHeight
                LeftPos = e.MarginBounds.Left

                ' Rows that fit on this page: the height left above a 40-unit bottom reserve
                ' divided by two small lines per row; with 610 units left and titleline 12 that is
                ' 25.4, and Convert.ToInt32 rounds to nearest, giving 25.
                lineOffset = Convert.ToInt32((e.MarginBounds.Bottom - 40 - RightPos) / (titleline + titleline))
                ' Page count for the footer, estimated from this page's remaining height; since
                ' every page draws the same header the estimate is the same on each page, for
                ' example 60 rows x 24 / 610 = 2.36, rounded up to 3.
                iTotalPages = Math.Ceiling((dtPrint.Rows.Count * titleline * 2) / (e.MarginBounds.Bottom - 40 - RightPos))

                Dim icYPos As Integer = 0
                ' Stops at the page quota or when lp reaches the row count, whichever comes first.
                While icYPos < lineOffset
                    If lp = dtPrint.Rows.Count Then
                        Exit While 'Exit the loop
                    End If

                    For ic As Integer = 0 To dtPrint.Columns.Count - 1
                        If dtPrint.Columns(ic).ColumnMapping = MappingType.Hidden = False Then
                            Dim reserved2 As New RectangleF(LeftPos, RightPos, iColWidth, titleline)
                            ' Every column but the table's last gets an ellipsis when its text
                            ' overflows the cell; the last column is left untrimmed.
                            If ic < dtPrint.Columns.Count - 1 Then
                                sf.Trimming = StringTrimming.EllipsisCharacter
                            Else
                                sf.Trimming = StringTrimming.None
                            End If
                            ' Format follows the value's runtime type: dates as short dates,
                            ' decimals with two decimals, Int32 centered without decimals, the
                            ' Unit column right-aligned, and anything else drawn at a point
                            ' without a clipping rectangle; a DBNull lands in that last branch and
                            ' prints as an empty string.
                            If dtPrint.Rows(lp).Item(ic).GetType.ToString = "System.DateTime" Then
                                reserved2.Width = iColWidth
                                .DrawString(Date.Parse(dtPrint.Rows(lp).Item(ic)).ToShortDateString, Propertyfont, Brushes.Black, reserved2, sf)
                            ElseIf dtPrint.Rows(lp).Item(ic).GetType.ToString = "System.Decimal" Then
                                e.Graphics.DrawString(Convert.ToDecimal(dtPrint.Rows(lp).Item(ic)).ToString("N2"), Propertyfont, Brushes.Black, reserved2, sf)
                            ElseIf dtPrint.Rows(lp).Item(ic).GetType.ToString = "System.Int32" Then
                                reserved2.Width = iColWidth
                                e.Graphics.DrawString(Convert.ToDecimal(dtPrint.Rows(lp).Item(ic)).ToString("N0"), Propertyfont, Brushes.Black, reserved2, sfc)
                            ElseIf dtPrint.Columns(ic).ColumnName = "Unit" Then
                                reserved2.Width = iColWidth
                                e.Graphics.DrawString(dtPrint.Rows(lp).Item(ic).ToString, Propertyfont, Brushes.Black, reserved2, sfr)
                            Else
                                e.Graphics.DrawString(dtPrint.Rows(lp).Item(ic).ToString, Propertyfont, Brushes.Black, LeftPos, RightPos)
                            End If
                            ' Every branch leaves the cell width at iColWidth, so the row cells
                            ' line up under the headers.
                            LeftPos += reserved2.Width
                        End If
                    Next

                    ' Two small lines per row, matching the spacing used to compute the page
                    ' quota.
                    RightPos += titleline
                    RightPos += titleline
                    LeftPos = e.MarginBounds.Left
                    icYPos += 1
                    lp += 1
                End While

                ' Asking for another page makes PrintDocument call this handler again, and lp
                ' carries the position over; when all rows are drawn the run ends.
                If lp < dtPrint.Rows.Count Then
                    e.HasMorePages = True
                Else
                    e.HasMorePages = False
                End If
                pc += 1

                printStandardFooter(pc, iTotalPages, e)

            End With
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same preview-then-print flow as PrintJobNo, but its page handler draws dtAccountRecords
    ''' under the selected tab's header.
    ''' </summary>
    Private Sub PrintAccountActivity()
        Dim prndoc As New PrintDocument
        prndoc.DefaultPageSettings.Landscape = False
        prndoc.DocumentName = Title
        AddHandler prndoc.PrintPage, AddressOf PrintAccountActivity_PrintPage
        AddHandler prndoc.BeginPrint, AddressOf BeginPrintAccount

        Dim dlg As New EnhancedPrintPreviewDialog
        dlg.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65
        dlg.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65
        dlg.PrintPreviewControl.Zoom = 1
        dlg.Document = prndoc
        Dim dlt As System.Windows.Forms.DialogResult = dlg.ShowDialog()

        If dlt = System.Windows.Forms.DialogResult.OK Then
            lp = 0
            pc = 0
            prndoc.Print()
        End If
    End Sub

    ''' <summary>
    ''' Restarts the row cursor and page counter for each run, as BeginPrint does for the locations
    ''' print.
    ''' </summary>
    Private Sub BeginPrintAccount(ByVal sender As Object, ByVal e As PrintEventArgs)
        lp = 0 'Reset the line position
        pc = 0
        pt = 0
    End Sub

    ''' <summary>
    ''' Same page layout and pagination as PrintJobNo_PrintPage, but the table is dtAccountRecords
    ''' as it stands, its caption is the selected tab's header, and cells have uneven widths
    ''' depending on column type.
    ''' </summary>
    Private Sub PrintAccountActivity_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Try
            Dim txtFontBody As New Font("Arial", 12, System.Drawing.FontStyle.Bold)
            Dim Propertyfont As New Font("Arial", 8)
            Dim Captionfont As New Font("Arial", 8, System.Drawing.FontStyle.Italic)
            Dim ColHeadFont As New Font("Arial", 8, System.Drawing.FontStyle.Bold)
            Dim iColWidth As Integer
            Dim iTotalColumns As Integer
            Dim columnWidth As Single
            Dim rowHeight As Single
            Dim titleline As Single
            Dim LeftPos As Single = e.MarginBounds.Left
            Dim RightPos As Single = e.MarginBounds.Top
            Dim iTotalPages As Integer
            Dim TotalCol1 As Single
            Dim TotalCol2 As Single
            Dim TotalCol3 As Single
            Dim TotalCol4 As Single
            Dim TotalCol5 As Single
            Dim YPos_from_bottom As Single
            Dim lineOffset As Single
            Dim Y_sixth As Single
            Dim rc1 As RectangleF

            With e.Graphics
                titleline = Propertyfont.GetHeight(e.Graphics)
                rowHeight = txtFontBody.GetHeight(e.Graphics)
                .DrawString(Title, txtFontBody, Brushes.Black, LeftPos, RightPos)

                columnWidth = (e.MarginBounds.Right - e.MarginBounds.Left) / 6
                TotalCol1 = columnWidth + e.MarginBounds.Left
                TotalCol2 = (2 * columnWidth) + e.MarginBounds.Left
                TotalCol3 = (3 * columnWidth) + e.MarginBounds.Left
                TotalCol4 = (4 * columnWidth) + e.MarginBounds.Left
                TotalCol5 = (5 * columnWidth) + e.MarginBounds.Left
                YPos_from_bottom = e.MarginBounds.Left + ((e.MarginBounds.Right - e.MarginBounds.Left) / 2)
                Y_sixth = YPos_from_bottom + 125

                Dim imagebytes As Byte() = CompanyLogo()
                If imagebytes IsNot Nothing Then
                    Dim ms As New System.IO.MemoryStream(imagebytes)
                    ms.Position = 0
                    Dim ImageToUse As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                    e.Graphics.DrawImage(ImageToUse, Y_sixth, RightPos - rowHeight, ImageToUse.Width, ImageToUse.Height)
                End If

                RightPos += rowHeight
                RightPos += rowHeight
                RightPos += rowHeight
                RightPos += titleline
                .DrawString("Lot No: ", Propertyfont, Brushes.Black, LeftPos, RightPos)
                .DrawString(txtRecordNo.Text, Propertyfont, Brushes.Black, TotalCol1, RightPos)
                RightPos += titleline
                RightPos += titleline

                .DrawString("Item No: ", Propertyfont, Brushes.Black, LeftPos, RightPos)
                .DrawString(txtItemNumber.Text, Propertyfont, Brushes.Black, TotalCol1, RightPos)
                RightPos += titleline
                RightPos += titleline

                .DrawString("Description: ", Propertyfont, Brushes.Black, LeftPos, RightPos)
                .DrawString(txtItemDescription.Text, Propertyfont, Brushes.Black, TotalCol1, RightPos)
                RightPos += titleline
                RightPos += titleline

                .DrawString("Created: ", Propertyfont, Brushes.Black, LeftPos, RightPos)
                .DrawString(txtDateCreated.Text, Propertyfont, Brushes.Black, TotalCol1, RightPos)
                RightPos += titleline
                RightPos += titleline

                .DrawString("Status: ", Propertyfont, Brushes.Black, LeftPos, RightPos)
                .DrawString(txtStatus.Text, Propertyfont, Brushes.Black, TotalCol1, RightPos)
                RightPos += titleline
                RightPos += titleline

                .DrawString("Current Stock: ", Propertyfont, Brushes.Black, LeftPos, RightPos)
                Dim total1 As Integer = 0
                Dim total2 As Integer = 0
                For i As Integer = 0 To ds.Tables(1).Rows.Count - 1
                    total1 += ds.Tables(1).Rows(i).Item("Stock")
                    total2 += ds.Tables(1).Rows(i).Item("Reserved")
                Next

                .DrawString(Convert.ToDecimal(total1).ToString("N0") & "    (" & Now.ToString(settings.getDisplayDateformat) + ")", Propertyfont, Brushes.Black, TotalCol1, RightPos)
                RightPos += titleline
                RightPos += titleline
                RightPos += titleline

                Dim tabSelected As TabItem
                ' The tab is read when the page renders, so the caption names whatever tab is
                ' selected at that moment.
                tabSelected = CType(tab1.SelectedItem, TabItem)

                .DrawString(tabSelected.Header + ":", Captionfont, Brushes.Black, LeftPos, RightPos)
                RightPos += rowHeight

                'Draw line with space below
                Dim A As New System.Drawing.Point(e.MarginBounds.Left, RightPos)
                Dim B As New System.Drawing.Point(e.MarginBounds.Right, RightPos)
                e.Graphics.DrawLine(Pens.Black, A, B)
                RightPos += titleline
                Dim sf As New StringFormat
                Dim sfc As New StringFormat
                sfc.Alignment = StringAlignment.Center
                Dim sfr As New StringFormat
                sfr.Alignment = StringAlignment.Far

                ' rc1 starts at the left margin; its width is set per column and its X moves by
                ' that width.
                iColWidth = 0
                rc1 = New RectangleF(LeftPos, RightPos, iColWidth, titleline)
                For ic As Integer = 0 To dtAccountRecords.Columns.Count - 1
                    If dtAccountRecords.Columns(ic).ColumnMapping = MappingType.Hidden = False Then
                        iTotalColumns += 1
                    End If
                Next

                iColWidth = (e.MarginBounds.Right - e.MarginBounds.Left) / iTotalColumns
                columnWidth = iColWidth
                For ic As Integer = 0 To dtAccountRecords.Columns.Count - 1
                    If dtAccountRecords.Columns(ic).ColumnMapping = MappingType.Hidden = False Then
                        ' Header cell widths: Int32 and DateTime columns get 20 less than the
                        ' equal share and all others 10 more; with a share of 130, two date and
                        ' three text columns take 220 + 420 = 640 units.
                        If dtAccountRecords.Columns(ic).DataType.ToString = "System.Int32" Then
                            rc1.Width = iColWidth - 20
                            e.Graphics.DrawString(Strings2.setMiddleSpace(dtAccountRecords.Columns(ic).ColumnName), Propertyfont, Brushes.Black, rc1, sfc)
                        ElseIf dtAccountRecords.Columns(ic).DataType.ToString = "System.DateTime" Then
                            rc1.Width = iColWidth - 20
                            e.Graphics.DrawString(Strings2.setMiddleSpace(dtAccountRecords.Columns(ic).ColumnName), Propertyfont, Brushes.Black, rc1, sf)
                        Else
                            rc1.Width = iColWidth + 10
                            e.Graphics.DrawString(Strings2.setMiddleSpace(dtAccountRecords.Columns(ic).ColumnName), Propertyfont, Brushes.Black, rc1, sf)
                        End If
                        rc1.X = rc1.X + rc1.Width
                    End If
                Next

                RightPos += rowHeight
                LeftPos = e.MarginBounds.Left

                ' Same per-page row quota and page estimate as the locations print.
                lineOffset = Convert.ToInt32((e.MarginBounds.Bottom - 40 - RightPos) / (titleline + titleline))
                iTotalPages = Math.Ceiling((dtAccountRecords.Rows.Count * titleline * 2) / (e.MarginBounds.Bottom - 40 - RightPos))

                Dim icYPos As Integer = 0
                ' One rectangle is reused for every cell; each row moves it back to the left
                ' margin at the current height.
                Dim reserved2 As New RectangleF(LeftPos, RightPos, iColWidth, titleline)

                While icYPos < lineOffset

                    If lp = dtAccountRecords.Rows.Count Then
                        Exit While 'Exit the loop
                    End If
                    reserved2.X = LeftPos
                    reserved2.Y = RightPos
                    reserved2.Width = iColWidth

                    For ic As Integer = 0 To dtAccountRecords.Columns.Count - 1
                        If dtAccountRecords.Columns(ic).ColumnMapping = MappingType.Hidden = False Then

                            If ic < dtAccountRecords.Columns.Count - 1 Then
                                sf.Trimming = StringTrimming.EllipsisCharacter
                            Else
                                sf.Trimming = StringTrimming.None
                            End If
                            ' Cell widths follow the same rule as the headers, keyed on the
                            ' value's runtime type: dates short-formatted, Int32 centered with
                            ' thousands separators, and everything else, decimals included,
                            ' printed with its plain ToString left-aligned.
                            If dtAccountRecords.Rows(lp).Item(ic).GetType.ToString = "System.DateTime" Then
                                reserved2.Width = iColWidth - 20
                                .DrawString(Date.Parse(dtAccountRecords.Rows(lp).Item(ic)).ToShortDateString, Propertyfont, Brushes.Black, reserved2, sf)
                            ElseIf dtAccountRecords.Rows(lp).Item(ic).GetType.ToString = "System.Int32" Then
                                reserved2.Width = iColWidth - 20
                                e.Graphics.DrawString(Convert.ToDecimal(dtAccountRecords.Rows(lp).Item(ic)).ToString("N0"), Propertyfont, Brushes.Black, reserved2, sfc)
                            Else
                                reserved2.Width = iColWidth + 10
                                e.Graphics.DrawString(dtAccountRecords.Rows(lp).Item(ic).ToString, Propertyfont, Brushes.Black, reserved2, sf)
                            End If
                            reserved2.X = reserved2.X + reserved2.Width
                        End If
                    Next

                    RightPos += titleline
                    RightPos += titleline
                    LeftPos = e.MarginBounds.Left
                    icYPos += 1
                    lp += 1
                End While

                ' As in the locations print, lp carries the position to the next call until every
                ' row is drawn.
                If lp < dtAccountRecords.Rows.Count Then
                    e.HasMorePages = True
                Else
                    e.HasMorePages = False
                End If
                pc += 1

                printStandardFooter(pc, iTotalPages, e)

            End With
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
        End Try
    End Sub

    ' <summary>
    '   read the saved search index from the file into a datatable
    '   </summary>
    Private Sub loadOEStat99()
        ' Rebuilds the three columns on every call so ReadXml fills a known schema; with no saved
        ' file the combo is bound to an empty list. A failure is only logged, leaving the history
        ' as far as it was built.
        Try
            dtSearchHistory.Clear()
            dtSearchHistory.Columns.Clear()

            dtSearchHistory.Columns.Add("LineNo", GetType(String))
            dtSearchHistory.Columns.Add("Account", GetType(String))
            dtSearchHistory.Columns.Add("KeyID", GetType(Integer))
            ' Same path saveIndexes writes to, one file per page name in the user's local program
            ' data folder.
            Dim filename As String = System.IO.Path.Combine(filepaths.LocalUserProgramData(), Name & "_search.xml")
            cmbSearchIndex.SelectedValuePath = "KeyID"

            If My.Computer.FileSystem.FileExists(filename) Then
                dtSearchHistory.ReadXml(filename)
                cmbSearchIndex.ItemsSource = dtSearchHistory.DefaultView
            Else
                cmbSearchIndex.ItemsSource = dtSearchHistory.DefaultView
            End If
            ' No entry is preselected, so the combo text starts empty.
            cmbSearchIndex.SelectedIndex = -1
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadSavedIndexFile(Title), ex, False)
        End Try
    End Sub

    ' <summary>
    '   if user selects a RecordID from the cmbSearchIndex combobox
    '   then call getheader function which forces go and retrieve the record 
    '   else dont do anyhting
    ' </summary>
    ' <param name="sender"></param>
    ' <param name="e"></param>
    Private Sub cmbSearchIndex_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub 'ingore when form first loading
        If cmbSearchIndex.IsDropDownOpen = False Then Exit Sub ' do not run , drop list not been changed by user it was loading when first open
        ' The chosen KeyID becomes the lookup id; getHeaderDB then clears m_recordNo, so the
        ' record is fetched by id.
        m_RecordID = CInt(cmbSearchIndex.SelectedValue)
        getHeader()
        e.Handled = True
    End Sub

    '<Summary>
    'user enter
    'key down search item combobox
    'search by RecordNo then save records list
    ' ^Summary>
    Private Sub cmbSearchIndex_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' Enter searches by the typed text as a lot number: the id is zeroed so getHeaderDB keeps
        ' m_recordNo, and several matches bring up the selection dialog.
        If lf = 0 Then Exit Sub 'ingore when form first loading
        If e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Return Then
            m_RecordID = 0
            m_recordNo = cmbSearchIndex.Text
            getHeader()
            e.Handled = True
        End If

    End Sub

    '<Summary>
    'remove dtSearchHistory rowfrom datatable
    ' rowid marked when inserted with the keyid = recordid in table
    '   </summary>
    '   <param name="KeyID"></param>
    '   <returns></returns>
    Private Function removeItemSearchValue(ByVal KeyID As Integer) As Boolean
        ' Deletes the first row whose KeyID is DBNull or equal to KeyID, commits it, then restarts
        ' the scan by calling itself, since the delete shifts row indexes. For KeyIDs [5, null, 7,
        ' 5] and KeyID 5, three calls remove a row each and a fourth finds none, leaving [7]. It
        ' always returns True.
        For ic As Integer = 0 To dtSearchHistory.Rows.Count - 1
            ' DBNull is tested first so the equality comparison below never sees a DBNull value.
            If IsDBNull(dtSearchHistory.Rows(ic).Item("KeyID")) Then
                dtSearchHistory.Rows(ic).Delete()
                dtSearchHistory.AcceptChanges()
                removeItemSearchValue(KeyID)
                Exit For
            End If
            If dtSearchHistory.Rows(ic).Item("KeyID") = KeyID Then
                dtSearchHistory.Rows(ic).Delete()
                dtSearchHistory.AcceptChanges()
                removeItemSearchValue(KeyID)
                Exit For
            End If
        Next
        Return True
    End Function


    '<Summary>
    '    get head row data from server
    'if server returns
    '1  then populate record fields
    'else set screen back to nothing 
    ' ^Summary>
    Private Sub getHeader()
        ' Exactly one header row counts as found; zero rows, or several rows left after the
        ' selection dialog was cancelled, take the not-found branch. Errors are written to the log
        ' and the screen keeps whatever was set before the failure.
        Try
            ds.Clear()
            getHeaderDB()
            clearValues()
            If ds.Tables(0).Rows.Count = 1 Then
                ' lf is 0 while the history and combo text change, so the combo handlers ignore
                ' those changes.
                lf = 0
                m_recordNo = ds.Tables(0).Rows(0).Item("LotNo")
                m_RecordID = ds.Tables(0).Rows(0).Item("LotID")
                txtItemNumber.Text = ds.Tables(0).Rows(0).Item("ItemNumber")
                txtItemDescription.Text = ds.Tables(0).Rows(0).Item("Description")
                ' LocationID stays in the table for the lot dialog link but is hidden from the
                ' locations printout.
                ds.Tables(1).Columns("LocationID").ColumnMapping = MappingType.Hidden
                ' Removing any existing entry before inserting at index 0 moves the record to the
                ' top without duplicates: with history [7, 5, 9] and id 5 it becomes [5, 7, 9].
                removeItemSearchValue(m_RecordID)
                Dim row As DataRow
                row = dtSearchHistory.NewRow
                row.Item("KeyID") = m_RecordID
                row.Item("LineNo") = m_recordNo
                row.Item("Account") = txtItemNumber.Text & "  " & txtItemDescription.Text
                dtSearchHistory.Rows.InsertAt(row, 0)
                dtSearchHistory.AcceptChanges()

                cmbSearchIndex.Text = "" ' to remove previous record selection
                lf = 1
                txtRecordNo.Background = System.Windows.Media.Brushes.White
                txtRecordNo.ToolTip = Strings1.RecordFound
                txtRecordNo.Text = m_recordNo
                txtDateCreated.Text = ds.Tables(0).Rows(0).Item("DateRaised")
                txtStatus.Text = ds.Tables(0).Rows(0).Item("Status")
                ' Locations feed lv1 and activity feeds lvBom through their default views.
                lv1.ItemsSource = ds.Tables(1).DefaultView
                lvBom.ItemsSource = ds.Tables(2).DefaultView
                setTotalStock()
                txtCaptionText.Text = Strings1.RecordFound
            Else
                lf = 0

                ' Drops any history entry for the failed id, then clears both keys so later
                ' updates and reloads do not act on the previous record; the record box turns
                ' yellow and shows the not-found text.
                removeItemSearchValue(m_RecordID)
                lf = 1
                m_recordNo = ""
                m_RecordID = 0
                txtRecordNo.Background = System.Windows.Media.Brushes.Yellow
                txtRecordNo.ToolTip = Strings1.RecordNotFound
                txtRecordNo.Text = txtRecordNo.ToolTip
                txtDateCreated.Text = ""

                txtItemNumber.Text = ""
                txtItemDescription.Text = ""
                setTotalStock()
            End If
        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error - Unable to load record details  "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Blanks the header fields before every lookup so values from the previous record never stay
    ''' on screen.
    ''' </summary>
    Private Sub clearValues()
        txtDateCreated.Text = ""
        txtStock.Text = ""
        txtItemNumber.Text = ""
        txtItemDescription.Text = ""
        txtStatus.Text = ""
    End Sub

    '<Summary>
    'function called to get the data from the server
    'if more than one record is returned let the user select one
    ' ^Summary>
    Private Sub getHeaderDB()
        ' A positive id takes priority over the typed number. The service returns header,
        ' locations and activity tables; when several header rows match, the user picks one and
        ' the call repeats with that id. If the dialog is cancelled, ds keeps all the rows and
        ' getHeader treats it as not found.
        If m_RecordID > 0 Then m_recordNo = ""
        Dim lotChannel As IOperations = ChannelFactoryOp.CreateChannel 'reloadms call related issues
        ds = lotChannel.LotRecord(m_RecordID, m_recordNo, "header_locations_activity", My.Settings.UserID, m_UserS)
        CType(lotChannel, ICommunicationObject).Close()

        If ds.Tables(0).Rows.Count > 1 Then
            Dim selectDlg As New multiple_record_select_dlg(ds.Tables(0), m_recordNo)
            ' Centers the dialog on the primary screen, for example (1080 - 400) / 2 = 340 for a
            ' 400-unit-high dialog.
            selectDlg.Top = (System.Windows.SystemParameters.PrimaryScreenHeight - selectDlg.Height) / 2
            selectDlg.Left = (System.Windows.SystemParameters.PrimaryScreenWidth - selectDlg.Width) / 2
            Dim blnResult As Boolean?
            blnResult = selectDlg.ShowDialog
            ' Only an explicit OK proceeds; a False or Nothing result leaves the ambiguous result
            ' in ds.
            If blnResult = True Then
                m_RecordID = selectDlg.returnKeyID
                getHeaderDB() 'call finction get account details again
            End If
        End If
    End Sub


    ''' <summary>
    ''' Rewrites txtStock as styled runs with the Stock and Reserved totals over all location rows;
    ''' for Stock 10 and 5 with Reserved 2 and 0 it shows "Current Stock:  15   reserved:  2". With
    ''' no location rows it shows a yellow message instead.
    ''' </summary>
    Private Sub setTotalStock()
        txtStock.Background = System.Windows.Media.Brushes.White
        txtStock.Text = ""
        If ds.Tables(1).Rows.Count = 0 Then
            txtStock.Inlines.Clear()
            txtStock.Background = System.Windows.Media.Brushes.Yellow
            txtStock.Text = "No stock details found"
            Exit Sub
        End If

        Dim total As Integer = 0
        Dim total2 As Integer = 0
        For i As Integer = 0 To ds.Tables(1).Rows.Count - 1
            total += ds.Tables(1).Rows(i).Item("Stock")
            total2 += ds.Tables(1).Rows(i).Item("Reserved")
        Next

        txtStock.Inlines.Clear()

        Dim run1 As New Run("Current Stock:  ")
        run1.Foreground = System.Windows.Media.Brushes.Black
        Dim run2 As New Run(total.ToString("N0"))
        run2.Foreground = System.Windows.Media.Brushes.DarkBlue
        run2.FontWeight = FontWeights.DemiBold
        txtStock.Inlines.Add(run1)
        txtStock.Inlines.Add(run2)

        Dim run3 As New Run("   reserved:  ")
        run3.FontStyle = FontStyles.Italic
        run3.Foreground = System.Windows.Media.Brushes.Gray
        Dim run4 As New Run(total2.ToString("N0"))
        run4.Foreground = System.Windows.Media.Brushes.Gray
        txtStock.Inlines.Add(run3)
        txtStock.Inlines.Add(run4)
    End Sub


    ' <summary>
    '   call sub 
    '   select has changed 
    '   check which page has been selected , call sub to handle loading used
    ' </summary>
    ' <param name="sender"></param>
    ' <param name="e"></param>
    Private Sub tab1_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Ignored while lf is 0; otherwise the selected tab's name decides what loadPage fetches,
        ' and the event is marked handled so it does not travel further up the tree.
        If lf = 0 Then Exit Sub
        tab1.Focus()
        Dim tab As TabItem
        tab = CType(tab1.SelectedItem, TabItem)
        loadPage(tab.Name, tab.Header)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The shipments and deliveries tabs are fetched from the server on every visit and the caption
    ''' shows the row count; Activity only counts rows already loaded with the header, and Details
    ''' resets the caption.
    ''' </summary>
    Private Sub loadPage(ByVal tabname As String, ByVal tabheader As String)
        If lf = 0 Then Exit Sub
        If tabname = "TabPageCustomerShipments" Then
            loadCustomerActivity()
            txtCaptionText.Text = Strings1.RecordsFound(lvCustomerShipments.Items.Count)
        ElseIf tabname = "TabPageSupplierDeliveries" Then
            loadSupplierActivity()
            txtCaptionText.Text = Strings1.RecordsFound(lvSupplierDeliveries.Items.Count)
        ElseIf tabname = "TabPageActivity" Then
            txtCaptionText.Text = Strings1.RecordsFound(lvBom.Items.Count)
        ElseIf tabname = "TabPageDetails" Then
            txtCaptionText.Text = "Lot Record "

        End If
    End Sub

    Private Sub lv1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Marking the event handled stops a bubbling SelectionChanged from reaching handlers
        ' further up, such as tab1_SelectionChanged.
        e.Handled = True

    End Sub
    ''' <summary>
    ''' After confirmation, asks the server to delete the record with "delete_record_all"; a result
    ''' of 0 records means the server did not apply it. On success the toolbar is disabled and the
    ''' record box turns yellow, so no further actions run against the deleted record.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim ans As String
        ans = MessageBox.Show("Delete Lot Record?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)

        If ans = MessageBoxResult.OK Then
            Try
                Me.Cursor = Cursors.Wait
                Dim recs As Integer
                Dim lotChannel As IOperations = ChannelFactoryOp.CreateChannel 'reloadms call related issues
                recs = lotChannel.LotHeaderUpdate(m_RecordID, 0, "", "", "delete_record_all", My.Settings.UserID, m_UserS)
                CType(lotChannel, ICommunicationObject).Close()
                Me.Cursor = Cursors.Arrow
                If recs = 0 Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer
                    Exit Sub
                End If
                txtCaptionText.Text = Strings1.RecordDeleted
                txtRecordNo.Background = System.Windows.Media.Brushes.Yellow
                toolBar1.IsEnabled = False
            Catch ex As Exception
                Dim msg As String = Title & " , Error  - unable to delete item "
                ErrorLog.WriteMsg(msg, ex, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends an "update" with the current id and lot number without asking for confirmation; 0
    ''' records means the server did not apply it.
    ''' </summary>
    Private Sub chkIsLotNo_Click(sender As Object, e As RoutedEventArgs)
        Try
            Me.Cursor = Cursors.Wait
            Dim recs As Integer
            Dim lotChannel As IOperations = ChannelFactoryOp.CreateChannel 'reloadms call related issues
            recs = lotChannel.LotHeaderUpdate(m_RecordID, 0, "", m_recordNo, "update", My.Settings.UserID, m_UserS)
            CType(lotChannel, ICommunicationObject).Close()
            Me.Cursor = Cursors.Arrow
            If recs = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If
            txtCaptionText.Text = Strings1.RecordUpdated
        Catch ex As Exception
            Dim msg As String = Title & " , Error  - unable to update "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Marks the lot completed with "update_completed" after confirmation and then disables the
    ''' toolbar, as delete does.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim ans As String
        ans = MessageBox.Show("Complete Lot Record?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)

        If ans = MessageBoxResult.OK Then
            Try
                Me.Cursor = Cursors.Wait
                Dim recs As Integer
                Dim lotChannel As IOperations = ChannelFactoryOp.CreateChannel 'reloadms call related issues
                recs = lotChannel.LotHeaderUpdate(m_RecordID, 0, "", "", "update_completed", My.Settings.UserID, m_UserS)
                CType(lotChannel, ICommunicationObject).Close()
                Me.Cursor = Cursors.Arrow
                If recs = 0 Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer
                    Exit Sub
                End If
                txtCaptionText.Text = Strings1.RecordUpdated
                txtRecordNo.Background = System.Windows.Media.Brushes.Yellow
                toolBar1.IsEnabled = False
            Catch ex As Exception
                Dim msg As String = Title & " , Error  - unable to update"
                ErrorLog.WriteMsg(msg, ex, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Selects the list row that contains the clicked text so SelectedIndex points at it; that
    ''' index is then used as the row of ds.Tables(1), which relies on lv1's view keeping the
    ''' table's row order.
    ''' </summary>
    Private Sub MouseUp_HyperLinkLotDLG(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim txt As TextBlock = DirectCast(e.Source, Windows.Controls.TextBlock)

        Dim item As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, txt), ListViewItem)
        If item IsNot Nothing Then
            item.IsSelected = True
        End If

        Dim ic As Integer = lv1.SelectedIndex

        If ic < 0 Then Exit Sub

        Dim lotDlg As New LotNoEntryDialog(ds.Tables(1).Rows(ic).Item("LocationID"), txtItemNumber.Text, txtItemDescription.Text, False)
        lotDlg.Top = (System.Windows.SystemParameters.PrimaryScreenHeight - lotDlg.Height) / 2
        lotDlg.Left = (System.Windows.SystemParameters.PrimaryScreenWidth - lotDlg.Width) / 2
        Dim blnResult As Boolean?
        blnResult = lotDlg.ShowDialog
        ' Reloads the record after an OK so the stock figures reflect what the dialog changed.
        If blnResult = True Then
            getHeader()
        End If
    End Sub

    ''' <summary>
    ''' The clicked text is the item number passed to the item page; DarkRed marks the link as
    ''' visited when the user comes back.
    ''' </summary>
    Private Sub MouseUp_HyperLinkItemNumber(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim txt As TextBlock = DirectCast(e.Source, Windows.Controls.TextBlock)
        Me.KeepAlive = True
        Dim NavigateService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim NavItem As New ItemDetailsPage(txt.Text)
        NavigateService.Navigate(NavItem)
        txt.Foreground = System.Windows.Media.Brushes.DarkRed

    End Sub

    ''' <summary>
    ''' Underlines the link text while the mouse is over it; MouseLeave removes the underline.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)

        Dim txt As TextBlock = DirectCast(e.Source, Windows.Controls.TextBlock)
        txt.TextDecorations = TextDecorations.Underline

    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)

        Dim txt As TextBlock = DirectCast(e.Source, Windows.Controls.TextBlock)
        txt.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' The text block's Tag carries the id the sales order line page opens with.
    ''' </summary>
    Private Sub MouseUp_HyperLinkUpdateWorkOrderID(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim txt As TextBlock = DirectCast(e.Source, Windows.Controls.TextBlock)

        Dim NavigateService As NavigationService = NavigationService.GetNavigationService(Me)
        Me.KeepAlive = True
        Dim NavWo As New SalesOrderLinePage(txt.Tag, False)
        NavigateService.Navigate(NavWo)
        txt.Foreground = System.Windows.Media.Brushes.DarkRed

    End Sub
    ''' <summary>
    ''' Opens the account page with "SL" and the clicked account number; the supplier link does the
    ''' same with "PL".
    ''' </summary>
    Private Sub MouseUp_HyperLinkCustomerAccountNo(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim txt As TextBlock = DirectCast(e.Source, Windows.Controls.TextBlock)

        Dim NavigateService As NavigationService = NavigationService.GetNavigationService(Me)
        Me.KeepAlive = True
        Dim NavWo As New AccountPage("SL", txt.Text)
        NavigateService.Navigate(NavWo)
        txt.Foreground = System.Windows.Media.Brushes.DarkRed

    End Sub
    ''' <summary>
    ''' The shipment page receives the id from the text block's Tag.
    ''' </summary>
    Private Sub MouseUp_HyperLinkShipIssueNo(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim txt As TextBlock = DirectCast(e.Source, Windows.Controls.TextBlock)

        Dim NavigateService As NavigationService = NavigationService.GetNavigationService(Me)
        Me.KeepAlive = True
        Dim NavWo As New ShipmentRecordPage(txt.Tag)
        NavigateService.Navigate(NavWo)
        txt.Foreground = System.Windows.Media.Brushes.DarkRed

    End Sub
    ''' <summary>
    ''' Fetched for the current m_RecordID with an empty lot number. WorkOrderID and IssueID are
    ''' hidden so PrintAccountActivity skips them, and a failure is only logged.
    ''' </summary>
    Private Sub loadCustomerActivity()
        Try
            Dim lotChannel As IOperations = ChannelFactoryOp.CreateChannel 'reloadms call related issues
            ' Replaces dtAccountRecords, which copy and Excel use on the shipment and delivery
            ' tabs, and print on every tab except Details.
            dtAccountRecords = lotChannel.LotRecord(m_RecordID, "", "customer_shipments", My.Settings.UserID, m_UserS).Tables(0)
            CType(lotChannel, ICommunicationObject).Close()
            dtAccountRecords.Columns("WorkOrderID").ColumnMapping = MappingType.Hidden
            dtAccountRecords.Columns("IssueID").ColumnMapping = MappingType.Hidden
            lvCustomerShipments.ItemsSource = dtAccountRecords.DefaultView
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Customer Activity"), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' The job page opens with 0 as its first argument and the Tag value as its second.
    ''' </summary>
    Private Sub MouseUp_HyperLinkUpdateJobNoID(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim txt As TextBlock = DirectCast(e.Source, Windows.Controls.TextBlock)

        Dim NavigateService As NavigationService = NavigationService.GetNavigationService(Me)
        Me.KeepAlive = True
        Dim NavJobNo As New ProdItemOrderPage(0, txt.Tag)
        NavigateService.Navigate(NavJobNo)
        txt.Foreground = System.Windows.Media.Brushes.DarkRed

    End Sub

    Private Sub MouseUp_HyperLinkSupplierAccountNo(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim txt As TextBlock = DirectCast(e.Source, Windows.Controls.TextBlock)

        Dim NavigateService As NavigationService = NavigationService.GetNavigationService(Me)
        Me.KeepAlive = True
        Dim NavWo As New AccountPage("PL", txt.Text)
        NavigateService.Navigate(NavWo)
        txt.Foreground = System.Windows.Media.Brushes.DarkRed

    End Sub
    ''' <summary>
    ''' Same fetch as the customer tab but for deliveries; JobNoID is hidden so PrintAccountActivity
    ''' skips it.
    ''' </summary>
    Private Sub loadSupplierActivity()
        Try
            Dim lotChannel As IOperations = ChannelFactoryOp.CreateChannel 'reloadms call related issues
            dtAccountRecords = lotChannel.LotRecord(m_RecordID, "", "supplier_deliveries", My.Settings.UserID, m_UserS).Tables(0)
            CType(lotChannel, ICommunicationObject).Close()
            dtAccountRecords.Columns("JobNoID").ColumnMapping = MappingType.Hidden

            lvSupplierDeliveries.ItemsSource = dtAccountRecords.DefaultView
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Supplier Activity"), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on every unload, including navigations that keep the page alive, so the history on disk
    ''' stays current.
    ''' </summary>
    Private Sub Page_UnLoaded()
        saveIndexes()
    End Sub

    ''' <summary>
    ''' Writes to the same file loadOEStat99 reads, so the list order survives between sessions.
    ''' </summary>
    Private Sub saveIndexes()
        settings.saveSearchIndexTable(dtSearchHistory, System.IO.Path.Combine(filepaths.LocalUserProgramData(), Name & "_search.xml"))
    End Sub
End Class
