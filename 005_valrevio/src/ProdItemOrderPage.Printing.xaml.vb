' Renders printed reports for the production item order page: a bill of material split into
' work-in-progress and completed sections, a purchasing details sheet, and two grid printouts
' handed to PrintGrids. The two PrintPage handlers are called once per page and keep their place
' between calls in the shared fields _rowCursor, _pageNumber and _totalPages. Each call rebuilds
' its whole table, so _rowCursor indexes the same rows every time. Each page draws its header
' block and prints as many rows as fit above a reserved bottom band. It then either sets
' HasMorePages or finishes, and always ends with PrintFunctions.printStandardFooter. Option
' Compare Text makes every string comparison here case-insensitive, including the Level markers,
' column names and type names tested below.
Option Compare Text
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Drawing.Printing 'Printing Document 
Imports System.IO
Imports System.Windows.Forms
Imports System.Data
Imports System.Math
Imports Microsoft.VisualBasic
Imports pelrirex

Partial Public Class ProdItemOrderPage
    Inherits System.Windows.Controls.Page

    '===============================================================================
    ' procedure: PrintBom_PrintPage
    '===============================================================================
    Private Sub PrintBom_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        ' Prints one page of the bill of material. dsBom table 0 holds work-in-progress rows and
        ' table 1 holds completed rows. Both are merged into a local DataTable whose hidden Level
        ' column marks each row's role: H for section titles, W1 and C2 for column titles, C1 for
        ' a blank spacer, and W and C for data rows. Printing resumes at _rowCursor, because the
        ' rows before it were drawn on earlier pages.
        Dim fnt As Font
        Dim fntTitle As Font
        Dim fntSubtitle As Font
        Dim fntFooter As Font
        Dim fntEmphasis As Font
        Dim fntCustom1 As Font ' Used for printing production quantity and date
        Dim fnt4 As Font

        Dim nColWdt As Integer ' column width
        Dim lColWdt As Single ' column width
        Dim nCols As Integer
        Dim nIdx As Integer
        Dim nLineHeight As Single ' Line Height
        Dim nHLineHeight As Single ' Height Line Height
        Dim rowTitles As DataRow
        Dim rowBlank1 As DataRow
        Dim rowTitles2 As DataRow
        Dim rowAdd As DataRow
        Dim rowAdd2 As DataRow
        Dim hLine As Single
        Dim QuaterWidth As Single
        Dim rect As RectangleF
        Dim nHeight As Single
        Dim nBoxLimit As Integer
        Dim drow As Integer
        Dim x7 As Single
        Dim x8 As Single
        Dim sf100 As StringFormat 'Allignment Left
        Dim sf As StringFormat 'Allignment Center
        Dim sf2 As StringFormat 'Allignment Right
        Dim Midx As Single
        Dim Midx1 As Single ' for by
        Dim pt As Point
        Dim pt2 As Point
        Dim ry1 As Single

        Dim im As Image
        Dim msr As MemoryStream
        Dim b() As Byte

        ' add rows on datatable
        Dim rowBod As DataRow
        Dim nRow As Integer
        Dim rowBom As DataRow
        Dim nRowBom As Integer

        Try
            ' declare variables
            fntEmphasis = New Font("Arial", 12, FontStyle.Bold)
            fntCustom1 = New Font("Arial", 10, FontStyle.Regular)
            fntTitle = New Font("Arial", 8, FontStyle.Italic)
            fnt = New Font("Arial", 8)
            fntSubtitle = New Font("Arial", 8)
            fntFooter = New Font("Arial", 8, FontStyle.Bold)
            fnt4 = New Font("Arial", 7)

            ' x7 is the running left edge of the current cell; it moves right for each column and
            ' goes back to the left margin after each row.
            x7 = e.MarginBounds.Left
            ry1 = e.MarginBounds.Top ' set top of print

            ' Two heights are used. nLineHeight (8-point) spaces the header block, while nHeight
            ' (12-point bold) becomes nHLineHeight, the pitch of every table row, so rows are
            ' spaced wider than their 8-point text.
            nLineHeight = fnt.GetHeight(e.Graphics)
            nHeight = fntEmphasis.GetHeight(e.Graphics)

            ' used for 2nd and above pages
            nHLineHeight = nHeight
            hLine = nLineHeight
            ' Despite its declaration comment, lColWdt is not used as a column width. The 40 units
            ' are held back above the bottom margin in the row limit, in the footer room check and
            ' in the page count.
            lColWdt = 40
            ' string format to handle trimming
            sf100 = New StringFormat
            ' sf100 is shared by all cells, and its Trimming is switched per column in the print
            ' loop, so it keeps whatever the last column set.
            sf100.Trimming = StringTrimming.EllipsisCharacter
            ' string alignment far
            sf2 = New StringFormat
            sf2.Alignment = StringAlignment.Far

            ' string alignment center
            sf = New StringFormat
            sf.Alignment = StringAlignment.Center

            ' print title and logo
            e.Graphics.DrawString("Production Bill of Material", fntEmphasis, Brushes.Black, x7, ry1)
            Midx = CSng(e.MarginBounds.Left + (e.MarginBounds.Right - e.MarginBounds.Left) / 2)
            ' The logo's left edge sits 125 units right of the middle of the margins; for margins
            ' 100 to 750 that is 425 + 125 = 550.
            Midx1 = Midx + 125 ' Added for logo
            ' print logo
            b = AttributeCache.CompanyLogo
            ' The logo is optional; without bytes the page prints without it but keeps the same
            ' vertical spacing.
            If b IsNot Nothing Then
                msr = New MemoryStream(b)
                msr.Position = 0

                im = Image.FromStream(msr)
                ' The logo is drawn at its own pixel size, with its top one title-line height
                ' above the top margin.
                e.Graphics.DrawImage(im, Midx1, (ry1 - nHeight), im.Width, im.Height)
                im.Dispose()
                msr.Dispose()
            End If
            ' Four title-line heights are skipped below the title and logo before the job info
            ' starts.
            ry1 = ry1 + nHeight
            ry1 = ry1 + nHeight
            ry1 = ry1 + nHeight
            ry1 = ry1 + nHeight

            ' Print Job Info
            QuaterWidth = CSng((e.MarginBounds.Right - e.MarginBounds.Left) / 6) ' Quater width
            ' QuaterWidth holds one sixth of the margin width, and x8 is where values start. For
            ' margins 100 to 750, 650 / 6 = 108.33, so values start at 208.33.
            x8 = QuaterWidth + e.MarginBounds.Left

            e.Graphics.DrawString("No: ", fnt, Brushes.Black, x7, ry1)
            ' No and ItemNo come from the first work-in-progress row, or from the first completed
            ' row when there is none. If both tables are empty, Rows(0) throws and the Catch below
            ' logs it, leaving the page without its table.
            If dsBom.Tables(0).Rows.Count > 0 Then
                e.Graphics.DrawString(dsBom.Tables(0).Rows(0)("LineNo"), fnt, Brushes.Black, x8, ry1)
            Else
                e.Graphics.DrawString(dsBom.Tables(1).Rows(0)("LineNo"), fnt, Brushes.Black, x8, ry1)
            End If
            ry1 = ry1 + nLineHeight
            ry1 = ry1 + nLineHeight

            e.Graphics.DrawString("ItemNo: ", fnt, Brushes.Black, x7, ry1)
            If dsBom.Tables(0).Rows.Count > 0 Then
                e.Graphics.DrawString(dsBom.Tables(0).Rows(0)("ItemNumber") + "  " + dsBom.Tables(0).Rows(0)("Description"), fnt, Brushes.Black, x8, ry1)
            Else
                e.Graphics.DrawString(dsBom.Tables(1).Rows(0)("ItemNumber") + "  " + dsBom.Tables(1).Rows(0)("Description"), fnt, Brushes.Black, x8, ry1)
            End If
            ry1 = ry1 + nLineHeight
            ry1 = ry1 + nLineHeight

            '-------------------------------------------------------------------------------------------------------------------------------------------------------

            pt = New Point(e.MarginBounds.Left, CInt(ry1))
            pt2 = New Point(e.MarginBounds.Right, CInt(ry1))
            e.Graphics.DrawLine(Pens.Black, pt, pt2)
            ry1 = ry1 + nLineHeight

            ' ====================
            ' Bill Of Material
            ' ====================
            Dim dt As New DataTable

            ' All columns are strings, so values copied from dsBom are stored as text.
            dt.Columns.Add("Level", GetType(System.String))
            dt.Columns.Add("Depth", GetType(System.String))
            dt.Columns.Add("LineNo", GetType(System.String))
            dt.Columns.Add("Status", GetType(System.String))
            dt.Columns.Add("ItemNumber", GetType(System.String))
            dt.Columns.Add("Description", GetType(System.String))
            dt.Columns.Add("Quantity", GetType(System.String))
            dt.Columns.Add("Source", GetType(System.String))

            ' Level is the row-role marker. Marking it Hidden keeps it out of the column count and
            ' out of the printed cells, since both loops skip Hidden columns.
            dt.Columns("Level").ColumnMapping = MappingType.Hidden
            ' add merge bill of material

            ' Add Title  By
            rowBod = dt.NewRow
            ' Section title row: the label plus the row count, so a section of 12 rows gets "
            ' (12)". The text goes in LineNo because H rows print only that column.
            rowBod("LineNo") = lblBomWorkInProgress.Text + " (" + dsBom.Tables(0).Rows.Count.ToString + ")"
            rowBod("Level") = "H"
            rowBod("Depth") = "Depth"
            rowBod("Status") = ""
            rowBod("ItemNumber") = ""
            rowBod("Description") = ""
            rowBod("Quantity") = ""
            rowBod("Source") = ""
            dt.Rows.Add(rowBod)

            ' Column title row for work in progress. Its Level W1 is not H, so it prints through
            ' the per-column branch like data, and here the last column is headed Reserved.
            rowBom = dt.NewRow
            rowBom("Level") = "W1"
            rowBom("Depth") = "Depth"
            rowBom("LineNo") = "Line No"
            rowBom("Status") = "Status"
            rowBom("ItemNumber") = "ItemNumber"
            rowBom("Description") = "Description"
            rowBom("Quantity") = "Quantity"
            rowBom("Source") = "Reserved"
            dt.Rows.Add(rowBom)

            ' In work-in-progress rows, the Reserved value fills the Source column. The last
            ' printed column therefore shows Reserved in this section and Source in the completed
            ' one.
            For nRowBom = 0 To dsBom.Tables(0).Rows.Count - 1
                rowAdd = dt.NewRow
                rowAdd("Level") = "W"
                rowAdd("Depth") = dsBom.Tables(0).Rows(nRowBom).Item("Depth")
                rowAdd("LineNo") = dsBom.Tables(0).Rows(nRowBom).Item("LineNo")
                rowAdd("Status") = dsBom.Tables(0).Rows(nRowBom).Item("Status")
                rowAdd("ItemNumber") = dsBom.Tables(0).Rows(nRowBom).Item("ItemNumber")
                rowAdd("Description") = dsBom.Tables(0).Rows(nRowBom).Item("Description")
                rowAdd("Quantity") = dsBom.Tables(0).Rows(nRowBom).Item("Quantity")
                rowAdd("Source") = dsBom.Tables(0).Rows(nRowBom).Item("Reserved")
                dt.Rows.Add(rowAdd)
            Next

            ' Blank spacer row: it prints as empty cells, takes one row pitch between the sections
            ' and counts toward nBoxLimit.
            rowBlank1 = dt.NewRow
            rowBlank1("LineNo") = ""
            rowBlank1("Depth") = ""
            rowBlank1("Level") = "C1"
            rowBlank1("Status") = ""
            rowBlank1("ItemNumber") = ""
            rowBlank1("Description") = ""
            rowBlank1("Quantity") = ""
            rowBlank1("Source") = ""
            dt.Rows.Add(rowBlank1)

            rowTitles = dt.NewRow
            ' Completed section title, built like the first one but from table 1's row count.
            rowTitles("LineNo") = lblBomCompleted.Text + " (" + dsBom.Tables(1).Rows.Count.ToString + ")"
            rowTitles("Level") = "H"
            rowTitles("Depth") = ""
            rowTitles("Status") = ""
            rowTitles("ItemNumber") = ""
            rowTitles("Description") = ""
            rowTitles("Quantity") = ""
            rowTitles("Source") = ""
            dt.Rows.Add(rowTitles)

            rowTitles2 = dt.NewRow
            rowTitles2("Level") = "C2"
            rowTitles2("Depth") = "Depth"
            rowTitles2("LineNo") = "Line No"
            rowTitles2("Status") = "Status"
            rowTitles2("ItemNumber") = "ItemNumber"
            rowTitles2("Description") = "Description"
            rowTitles2("Quantity") = "Quantity"
            rowTitles2("Source") = "Source"
            dt.Rows.Add(rowTitles2)

            ' Completed rows are copied column for column, including their own Source.
            For nRow = 0 To dsBom.Tables(1).Rows.Count - 1 ' populating the data table
                rowAdd2 = dt.NewRow
                rowAdd2("Level") = "C"
                rowAdd2("Depth") = dsBom.Tables(1).Rows(nRow).Item("Depth")
                rowAdd2("LineNo") = dsBom.Tables(1).Rows(nRow).Item("LineNo")
                rowAdd2("Status") = dsBom.Tables(1).Rows(nRow).Item("Status")
                rowAdd2("ItemNumber") = dsBom.Tables(1).Rows(nRow).Item("ItemNumber")
                rowAdd2("Description") = dsBom.Tables(1).Rows(nRow).Item("Description")
                rowAdd2("Quantity") = dsBom.Tables(1).Rows(nRow).Item("Quantity")
                rowAdd2("Source") = dsBom.Tables(1).Rows(nRow).Item("Source")
                dt.Rows.Add(rowAdd2)
            Next

            dt.AcceptChanges()

            ' Calculate col width
            For nCols = 0 To dt.Columns.Count - 1
                ' Only visible columns are counted: with Level hidden, seven of the eight columns
                ' give nIdx = 7.
                If dt.Columns(nCols).ColumnMapping <> MappingType.Hidden Then
                    nIdx += 1
                End If
            Next
            ' nColWdt splits the margin width evenly across the visible columns. The Double
            ' quotient is rounded into the Integer, so 650 / 7 = 92.86 becomes 93.
            nColWdt = e.MarginBounds.Right - e.MarginBounds.Left
            nColWdt = nColWdt / nIdx

            ' The total page count is recomputed on every page for the footer. It uses the row
            ' count, the row pitch, the reserved band and the y where rows begin.
            _totalPages = PrintFunctions.getPagePTCount(dt.Rows.Count(), _
            nHLineHeight, hLine, lColWdt, ry1 + (nHeight * 2), e.MarginBounds.Bottom)
            ' initialise y printing position
            rect = New RectangleF(x7, ry1, nColWdt, nLineHeight)
            ' rect, made just above, is one column wide at the first row position; the
            ' continuation label below is drawn into it.
            x7 = e.MarginBounds.Left ' set x back to left margin
            'calculate table 
            nBoxLimit = Fix((e.MarginBounds.Bottom - ry1 - lColWdt) / nHLineHeight)
            ' nBoxLimit, set on the line above, is how many row pitches fit between ry1 and the
            ' reserved 40-unit band. With bottom 1000, ry1 300 and a pitch of 18.4, (1000 - 300 -
            ' 40) / 18.4 = 35.9, truncated to 35 rows.
            drow = 0
            ' On pages after the first, a section label with (Continued) is drawn only when the
            ' next row is a W or C data row. If the page break falls on a title, spacer or
            ' column-title row, no label is drawn.
            If _pageNumber > 0 AndAlso _rowCursor < dt.Rows.Count() Then
                If dt.Rows(_rowCursor).Item("Level") = "W" Then
                    e.Graphics.DrawString(lblBomWorkInProgress.Text & "  (Continued)", fntFooter, Brushes.Black, rect, sf100)
                    ry1 = ry1 + nHLineHeight

                ElseIf dt.Rows(_rowCursor).Item("Level") = "C" Then
                    e.Graphics.DrawString(lblBomCompleted.Text & "  (Continued)", fntFooter, Brushes.Black, rect, sf100)
                    ry1 = ry1 + nHLineHeight

                End If
            End If

            While drow < nBoxLimit
                ' set start x pos of rectangle to print in
                rect.X = x7
                rect.Y = ry1
                rect.Width = nColWdt
                ' Once all rows are printed, the loop is left early so the footer checks below can
                ' run.
                If _rowCursor = dt.Rows.Count() Then
                    Exit While
                End If

                ' H rows draw only their LineNo text, in a one-column-wide rect with ellipsis
                ' trimming, so a long title can be cut short.
                If dt.Rows(_rowCursor).Item("Level") = "H" Then
                    e.Graphics.DrawString(CStr(dt.Rows(_rowCursor).Item("LineNo")), fntFooter, Brushes.Black, rect, sf100)
                Else
                    'print each line with defined datatable column widths
                    For nCols = 0 To dt.Columns.Count - 1
                        ' ensure hidden columns dont get printed and affect columns after them
                        If dt.Columns(nCols).ColumnMapping <> MappingType.Hidden Then
                            ' Every column but the last is trimmed with an ellipsis; Source, the
                            ' last column, is left untrimmed.
                            If nCols < dt.Columns.Count - 1 Then
                                sf100.Trimming = StringTrimming.EllipsisCharacter
                            Else
                                sf100.Trimming = StringTrimming.None ' Do not trim last column
                            End If

                            rect.X = x7

                            ' Each visible column picks its own width. Depth, Status, Quantity and
                            ' Source use fixed widths, while LineNo, ItemNumber and Description
                            ' scale nColWdt. With nColWdt at 93, the widths in order are 85,
                            ' 69.75, 75, 116.25, 232.5, 80 and 80.
                            If dt.Columns(nCols).ColumnName = "Depth" Then
                                rect.Width = 85
                                e.Graphics.DrawString(dt.Rows(_rowCursor).Item(nCols), fntSubtitle, Brushes.Black, rect, sf100)

                            ElseIf dt.Columns(nCols).ColumnName = "LineNo" Then
                                rect.Width = nColWdt * 0.75
                                e.Graphics.DrawString(dt.Rows(_rowCursor).Item(nCols), fntSubtitle, Brushes.Black, rect, sf100)

                            ElseIf dt.Columns(nCols).ColumnName = "Status" Then
                                rect.Width = 75
                                e.Graphics.DrawString(dt.Rows(_rowCursor).Item(nCols), fntSubtitle, Brushes.Black, rect, sf100)

                            ElseIf dt.Columns(nCols).ColumnName = "ItemNumber" Then
                                rect.Width = nColWdt * 1.25
                                e.Graphics.DrawString(dt.Rows(_rowCursor).Item(nCols), fntSubtitle, Brushes.Black, rect, sf100)

                            ElseIf dt.Columns(nCols).ColumnName = "Description" Then
                                rect.Width = nColWdt * 2.5
                                e.Graphics.DrawString(dt.Rows(_rowCursor).Item(nCols), fntSubtitle, Brushes.Black, rect, sf100)

                            ElseIf dt.Columns(nCols).ColumnName = "Quantity" Then
                                rect.Width = 80
                                ' Quantity and Source are centred using sf; the other columns stay
                                ' left-aligned through sf100.
                                e.Graphics.DrawString(dt.Rows(_rowCursor).Item(nCols), fntSubtitle, Brushes.Black, rect, sf)

                            ElseIf dt.Columns(nCols).ColumnName = "Source" Then
                                rect.Width = 80
                                e.Graphics.DrawString(dt.Rows(_rowCursor).Item(nCols), fntSubtitle, Brushes.Black, rect, sf)
                            End If
                            ' The next cell starts where this one ended, so the widths chosen
                            ' above add up from the left margin.
                            x7 = x7 + rect.Width
                        End If
                    Next
                End If
                ' Every row, including H, spacer and title rows, advances one nHLineHeight and
                ' counts once toward nBoxLimit.
                ry1 = ry1 + nHLineHeight
                x7 = e.MarginBounds.Left
                drow = drow + 1
                ' _rowCursor is a field, so the next PrintPage call resumes at the first row not
                ' yet drawn.
                _rowCursor = _rowCursor + 1
            End While
            ' determine if more pages are required
            If _rowCursor < dt.Rows.Count() Then
                ' Rows remain, so another page is requested and control jumps to the footer,
                ' skipping the room check.
                e.HasMorePages = True
                GoTo CloseUp
            End If
            ' see if enough room to print footer
            Dim nLim As Integer = 0
            ' On pages after the first, 10 more units of space are required before the table may
            ' end on this page.
            If _pageNumber > 0 Then
                nLim = 10 ' Add extra space to compensate add tor footer, work around add space for Qty
            End If
            ' If all rows are drawn but less than 40 plus one line (plus 10 after the first page)
            ' remains, another page is requested. On that call _rowCursor already equals the row
            ' count, so it prints the header block, no rows and the footer.
            If (e.MarginBounds.Bottom - ry1) < (lColWdt + hLine + nLim) Then
                e.HasMorePages = True
                GoTo CloseUp
            End If
            ry1 = ry1 + nHLineHeight
            e.HasMorePages = False
            ' printing footer
CloseUp:
            ' Both the finished path and the jumped-to path number the page here before the
            ' footer, so the first page prints as 1.
            _pageNumber = _pageNumber + 1
            PrintFunctions.printStandardFooter(_pageNumber, _totalPages, e)
        Catch ex As Exception
            ' Any failure, such as an empty dsBom, is logged without rethrowing, and the rest of
            ' the page, including the footer, is skipped.
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
        Finally
            ' Each font is disposed only if it was created.
            If fntEmphasis IsNot Nothing Then fntEmphasis.Dispose()
            If fntCustom1 IsNot Nothing Then fntCustom1.Dispose()
            If fntTitle IsNot Nothing Then fntTitle.Dispose()
            If fnt IsNot Nothing Then fnt.Dispose()
            If fntSubtitle IsNot Nothing Then fntSubtitle.Dispose()
            If fntFooter IsNot Nothing Then fntFooter.Dispose()
            If fnt4 IsNot Nothing Then fnt4.Dispose()
        End Try
    End Sub


    '===============================================================================
    ' procedure: PrintChangeLog
    '===============================================================================
    Private Sub PrintChangeLog()
        ' Prints m_dtRecords1 through PrintGrids with the page title, the job number, the selected
        ' tab's header, the item number and the order quantity text. The grid receives a Copy, so
        ' it prints from its own snapshot of the rows.
        Dim tempTabitem As System.Windows.Controls.TabItem = MainTabControl.SelectedItem
        Dim grids As New PrintGrids

        grids.SourceTable = m_dtRecords1.Copy
        grids.PrintDatatable(Me.Title, "No: " + txtSelectedJobNo.Text + "   " + tempTabitem.Header, "ItemNo:  " + txtItemNumber.Text, lblOrderQty.Text, False, True)

    End Sub

    '===============================================================================
    ' procedure: PrintBackOrdersInBatch
    '===============================================================================
    Private Sub PrintBackOrdersInBatch()
        ' Builds exactly the same call as PrintChangeLog, from the same table and the same
        ' controls.
        Dim tempTabitem As System.Windows.Controls.TabItem = MainTabControl.SelectedItem
        Dim grids As New PrintGrids

        grids.SourceTable = m_dtRecords1.Copy
        grids.PrintDatatable(Me.Title, "No: " + txtSelectedJobNo.Text + "   " + tempTabitem.Header, "ItemNo:  " + txtItemNumber.Text, lblOrderQty.Text, False, True)

    End Sub

    '===============================================================================
    ' procedure: PrintPurchasingDetails
    '===============================================================================
    Private Sub PrintPurchasingDetails()
        ' New Procedure to print tab details
        Dim pd As New PrintDocument
        ' Sets up a portrait document whose pages are drawn by PrintPurchasingDetails_PrintPage.
        ' BeginPrint is raised at the start of each print run, both for the preview and for the
        ' real print.
        pd.DefaultPageSettings.Landscape = False
        pd.DocumentName = Me.Title
        AddHandler pd.PrintPage, AddressOf PrintPurchasingDetails_PrintPage
        AddHandler pd.BeginPrint, AddressOf BeginPrint

        Dim ppvw As New VR.PrintPreview.EnhancedPrintPreviewDialog
        ' The preview dialog is sized to 65% of the primary screen in each direction and opens at
        ' 100% zoom.
        ppvw.Width = CInt(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65)
        ppvw.Height = CInt(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65)
        ppvw.PrintPreviewControl.Zoom = 1
        ppvw.Document = pd
        ' The preview has already run the PrintPage handler to render its pages. Confirming with
        ' OK prints the document again, so the handler runs a second time, starting from
        ' BeginPrint.
        If CType(ppvw, Form).ShowDialog() = DialogResult.OK Then
            pd.Print()
        End If
        ppvw.Dispose()
    End Sub

    '===============================================================================
    ' procedure: PrintPurchasingDetails_PrintPage
    '===============================================================================
    Private Sub PrintPurchasingDetails_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        ' Prints one page of the purchasing details: the title, the logo, the selected tab's
        ' header, job and purchase-order fields read from this page's controls, and then the rows
        ' of dsPurchasing table 1 as an equal-width table. Like the bill of material, it resumes
        ' at the shared _rowCursor and rebuilds its table copy on every call.
        Dim tabi As System.Windows.Controls.TabItem
        Dim fnt As Font
        Dim fnt4 As Font
        Dim fntTitle As Font
        Dim fntSubtitle As Font
        Dim fntFooter As Font
        Dim fntDetail As Font

        Dim nColWdt As Integer ' column width
        Dim lColWdt As Single ' column width
        Dim nCols As Integer
        Dim nIdx As Integer
        Dim nLineHeight As Single
        Dim nHLineHeight As Single

        Dim hLine As Single
        Dim nHeight As Single

        Dim rt As Single

        Dim x1 As Single

        Dim y1 As Single
        Dim pt As Point
        Dim pt2 As Point

        Dim nRow As Integer
        Dim nDTKey As Integer
        Dim pr As Rectangle
        Dim strFmt As StringFormat
        Dim strLeft As StringFormat
        Dim strCenter As StringFormat
        Dim rint As RectangleF

        'setup Printing
        Try
            ' The selected tab supplies the header line; a selection that is not a TabItem makes
            ' the cast throw, and the Catch logs it.
            tabi = CType(MainTabControl.SelectedItem, System.Windows.Controls.TabItem)
            ' declare variables
            fnt = New Font("Arial", 12, FontStyle.Bold)
            fnt4 = New Font("Arial", 7, FontStyle.Italic)
            fntTitle = New Font("Arial", 10, FontStyle.Regular)
            fntSubtitle = New Font("Arial", 7)
            fntFooter = New Font("Arial", 7, FontStyle.Bold)
            fntDetail = New Font("Arial", 7)

            x1 = e.MarginBounds.Left
            y1 = e.MarginBounds.Top ' initially set to top of page
            ' Field lines are spaced by the 7-point height, while table rows use nHLineHeight, the
            ' 12-point bold height.
            nLineHeight = fntSubtitle.GetHeight(e.Graphics)
            nHeight = fnt.GetHeight(e.Graphics)
            nHLineHeight = nHeight
            hLine = nLineHeight
            ' Here lColWdt is the band kept free above the bottom margin, 35 units. It is used in
            ' the row limit, the footer check and the page count.
            lColWdt = 35

            ' string format to handle trimming
            strFmt = New StringFormat
            strFmt.Trimming = StringTrimming.EllipsisCharacter

            ' string alignment far
            strLeft = New StringFormat
            strLeft.Alignment = StringAlignment.Far

            ' string alignment center
            strCenter = New StringFormat
            strCenter.Alignment = StringAlignment.Center

            ' print title and logo
            e.Graphics.DrawString(Me.Title, fnt, Brushes.Black, x1, y1)

            ' Define cols
            rt = CSng((e.MarginBounds.Right - e.MarginBounds.Left) / 6)
            ' x2 to x7 mark sixths of the margin width; labels print at x1 and values at x2. For
            ' margins 100 to 750, rt is 108.33, so x2 is 208.33, x4 is 425 and x6 is 533.33.
            Dim x2 = rt + e.MarginBounds.Left
            Dim x3 = (2 * rt) + e.MarginBounds.Left
            Dim x4 = (3 * rt) + e.MarginBounds.Left
            Dim x6 = (4 * rt) + e.MarginBounds.Left
            Dim x7 = (5 * rt) + e.MarginBounds.Left
            Dim MidX As Single
            Dim MidX1 As Single
            'print logo
            MidX = CSng(e.MarginBounds.Left + (e.MarginBounds.Right - e.MarginBounds.Left) / 2)
            MidX1 = MidX + 125 ' Added for Logo
            Dim b() As Byte = AttributeCache.CompanyLogo
            If b IsNot Nothing Then
                Dim msr As New MemoryStream(b)
                msr.Position = 0

                Dim img As Image = Image.FromStream(msr)
                ' The logo is placed as in the bill of material: 125 units right of centre, one
                ' title-line height above the top margin.
                e.Graphics.DrawImage(img, MidX1, (y1 - nHeight), img.Width, img.Height)
                img.Dispose()
                msr.Dispose()
            End If
            ' Three title-line heights clear the title and logo before the tab header.
            y1 = y1 + nHeight
            y1 = y1 + nHeight
            y1 = y1 + nHeight

            ' Print tab header
            e.Graphics.DrawString(tabi.Header, fntTitle, Brushes.Black, x1, y1)
            y1 = y1 + nHeight
            y1 = y1 + nHeight
            '-------------------------------------------------------------------------------------------------------------------------------------------------------
            ' Print Job Info
            e.Graphics.DrawString("No: ", fntSubtitle, Brushes.Black, x1, y1)
            e.Graphics.DrawString(txtSelectedJobNo.Text, fntSubtitle, Brushes.Black, x2, y1)
            y1 = y1 + nLineHeight
            y1 = y1 + nLineHeight

            e.Graphics.DrawString("ItemNo: ", fntSubtitle, Brushes.Black, x1, y1)
            e.Graphics.DrawString(txtItemNumber.Text, fntSubtitle, Brushes.Black, x2, y1)
            y1 = y1 + nLineHeight
            y1 = y1 + nLineHeight

            pt = New Point(e.MarginBounds.Left, CInt(y1))
            pt2 = New Point(e.MarginBounds.Right, CInt(y1))
            e.Graphics.DrawLine(Pens.Black, pt, pt2)
            y1 = y1 + nLineHeight

            e.Graphics.DrawString("On Order: ", fntSubtitle, Brushes.Black, x1, y1)
            ' On Order prints the label's Tag, not its Text; CStr turns Nothing into an empty
            ' string.
            e.Graphics.DrawString(CStr(lblOrderQty.Tag), fntSubtitle, Brushes.Black, x2, y1)
            ' The ship-to label and address share the On Order line, at the half and two-thirds
            ' points.
            e.Graphics.DrawString(CLabels.ShipToAddress, fntSubtitle, Brushes.Black, x4, y1)
            e.Graphics.DrawString(txtDeliveryAddress.Text, fntSubtitle, Brushes.Black, x6, y1)
            y1 = y1 + nLineHeight
            y1 = y1 + nLineHeight

            e.Graphics.DrawString("PO On Order: ", fntSubtitle, Brushes.Black, x1, y1)
            e.Graphics.DrawString(txtPOQuantity.Text, fntSubtitle, Brushes.Black, x2, y1)
            y1 = y1 + nLineHeight
            y1 = y1 + nLineHeight

            e.Graphics.DrawString("PO Unit: ", fntSubtitle, Brushes.Black, x1, y1)
            e.Graphics.DrawString(txtPOUom.Text, fntSubtitle, Brushes.Black, x2, y1)
            y1 = y1 + nLineHeight
            y1 = y1 + nLineHeight

            ' Unlike the labels around it, this one uses the italic 7-point font.
            e.Graphics.DrawString("PO Unit Price: ", fnt4, Brushes.Black, x1, y1)
            e.Graphics.DrawString(txtPOUnitPrice.Text, fntSubtitle, Brushes.Black, x2, y1)
            y1 = y1 + nLineHeight
            y1 = y1 + nLineHeight

            e.Graphics.DrawString("Required: ", fntSubtitle, Brushes.Black, x1, y1)
            e.Graphics.DrawString(txtDateRequired.Text, fntSubtitle, Brushes.Black, x2, y1)
            y1 = y1 + nLineHeight
            y1 = y1 + nLineHeight

            e.Graphics.DrawString("Supplier : ", fntSubtitle, Brushes.Black, x1, y1)
            e.Graphics.DrawString(txtSupplierAccount.Text, fntSubtitle, Brushes.Black, x2, y1)
            y1 = y1 + nLineHeight
            y1 = y1 + nLineHeight

            e.Graphics.DrawString("Address Type: ", fntSubtitle, Brushes.Black, x1, y1)
            e.Graphics.DrawString(cmbDropShip.Text, fntSubtitle, Brushes.Black, x2, y1)
            y1 = y1 + nLineHeight
            y1 = y1 + nLineHeight

            ' The ship method line prints only when a method is selected. The selected item must
            ' be a DataRowView with a ShipMethod column, otherwise DirectCast throws and the Catch
            ' logs it.
            If cmbDefaultShipMethod.SelectedIndex >= 0 Then
                Dim drvBus As DataRowView = DirectCast(cmbDefaultShipMethod.SelectedItem, DataRowView)
                e.Graphics.DrawString(CLabels.ShipMethod, fntSubtitle, Brushes.Black, x1, y1)
                e.Graphics.DrawString(drvBus("ShipMethod"), fntSubtitle, Brushes.Black, x2, y1)
                y1 = y1 + nLineHeight
                y1 = y1 + nLineHeight
            End If

            pt = New Point(e.MarginBounds.Left, CInt(y1))
            pt2 = New Point(e.MarginBounds.Right, CInt(y1))
            e.Graphics.DrawLine(Pens.Black, pt, pt2)
            y1 = y1 + nLineHeight

            ' ====================
            ' Activities
            ' ====================
            Dim dtPrintDetail As New DataTable
            ' A fresh copy of table 1 is made on each page, so hiding Address does not change
            ' dsPurchasing.
            dtPrintDetail = dsPurchasing.Tables(1).Copy
            dtPrintDetail.Columns("Address").ColumnMapping = MappingType.Hidden

            ' Calculate col width
            For nCols = 0 To dtPrintDetail.Columns.Count - 1
                ' nIdx counts every column except Address. Each visible column gets the same width
                ' nColWdt, with the Double quotient rounded into the Integer.
                If dtPrintDetail.Columns(nCols).ColumnMapping <> MappingType.Hidden Then
                    nIdx += 1
                End If
            Next
            nColWdt = e.MarginBounds.Right - e.MarginBounds.Left
            nColWdt = nColWdt / nIdx

            ' The Completed caption is drawn on every page, including a page that comes after the
            ' last row.
            e.Graphics.DrawString("Completed", fnt4, Brushes.Black, x1, y1)
            ' The page count for the footer is recomputed here from this table's row count and the
            ' y where rows begin.
            _totalPages = PrintFunctions.getPagePTCount(dtPrintDetail.Rows.Count(), _
            nHLineHeight, hLine, lColWdt, y1 + (nHeight * 2), e.MarginBounds.Bottom)
            ' initialise y printing position

            If _rowCursor < dtPrintDetail.Rows.Count() Then
                ' While rows remain, each page repeats the column header row, with names passed
                ' through Strings2.setMiddleSpace, and then prints data rows. Once all rows are
                ' out, the whole table block is skipped.
                y1 = y1 + nHeight

                For nCols = 0 To dtPrintDetail.Columns.Count - 1 ' printing the header row for Activities comleted
                    If dtPrintDetail.Columns(nCols).ColumnMapping <> MappingType.Hidden Then
                        pr = New Rectangle(CInt(x1), CInt(y1), nColWdt, nLineHeight)
                        e.Graphics.DrawString(Strings2.setMiddleSpace(dtPrintDetail.Columns(nCols).ColumnName), fntSubtitle, Brushes.Black, CType(pr, RectangleF), strFmt)
                        x1 = x1 + nColWdt
                    End If
                Next

                y1 = y1 + nHeight
                ' printing the activities completed 
                x1 = e.MarginBounds.Left
                ' nRow here is the number of rows that fit, not a row index: (bottom - y1 - 35) /
                ' nHLineHeight, truncated. With bottom 1000, y1 500 and a pitch of 18.4, that
                ' gives 25.
                nRow = Fix((e.MarginBounds.Bottom - y1 - lColWdt) / nHLineHeight)
                nDTKey = 0
                While nDTKey < nRow
                    If _rowCursor = dtPrintDetail.Rows.Count() Then
                        Exit While
                    End If
                    ' set start x pos of rectangle to print in
                    For nCols = 0 To dtPrintDetail.Columns.Count - 1
                        If dtPrintDetail.Columns(nCols).ColumnMapping <> MappingType.Hidden Then
                            rint = New RectangleF(x1, y1, nColWdt, nLineHeight)
                            ' The last column is left untrimmed; all others end in an ellipsis
                            ' when too wide.
                            If nCols < dtPrintDetail.Columns.Count - 1 Then
                                strFmt.Trimming = StringTrimming.EllipsisCharacter
                            Else
                                strFmt.Trimming = StringTrimming.None ' Do not trim last column
                            End If
                            ' The type is taken from the runtime value. DBNull falls to the
                            ' string branch and prints as empty text.
                            If dtPrintDetail.Rows(_rowCursor)(nCols).GetType().ToString = "System.DateTime" Then
                                ' Dates print in the short date format; the DateTime is turned
                                ' into text and parsed back by Date.Parse before formatting.
                                e.Graphics.DrawString(Date.Parse(dtPrintDetail.Rows(_rowCursor)(nCols)).ToShortDateString, fntSubtitle, Brushes.Black, rint, strFmt)
                            ElseIf dtPrintDetail.Rows(_rowCursor)(nCols).GetType().ToString = "System.Decimal" Then
                                ' Decimals print with four decimal places and group separators, so
                                ' 1234.5 becomes 1,234.5000 under a culture that uses those
                                ' separators.
                                e.Graphics.DrawString(Convert.ToDecimal(dtPrintDetail.Rows(_rowCursor)(nCols)).ToString("N4"), fntSubtitle, Brushes.Black, rint, strFmt)
                            Else
                                e.Graphics.DrawString(Convert.ToString(dtPrintDetail.Rows(_rowCursor)(nCols)), fntSubtitle, Brushes.Black, rint, strFmt)
                            End If
                            x1 = x1 + nColWdt
                        End If
                    Next
                    ' Each row advances by nHLineHeight and _rowCursor moves on, so the next call
                    ' resumes after the last row drawn.
                    y1 = y1 + nHLineHeight
                    x1 = e.MarginBounds.Left
                    nDTKey = nDTKey + 1
                    _rowCursor = _rowCursor + 1
                End While
            End If


            ' determine if more pages are required
            If _rowCursor < dtPrintDetail.Rows.Count() Then
                ' Rows remain, so another page is requested and control goes straight to the
                ' footer.
                e.HasMorePages = True
                GoTo CloseUp
            End If
            ' see if enough room to print footer
            If (e.MarginBounds.Bottom - y1) < (lColWdt + hLine) Then
                ' If all rows are out but less than 35 units plus one line remains, one more page
                ' is requested. That page prints the header block, the Completed caption and the
                ' footer.
                e.HasMorePages = True
                GoTo CloseUp
            End If
            ' print line before footer
            y1 = y1 + nHLineHeight
            ' A rule one row pitch below the table closes it off before the footer.
            Dim ptSt As Point = New Point(e.MarginBounds.Left, CInt(y1))
            Dim ptEnd As Point = New Point(e.MarginBounds.Right, CInt(y1))
            e.Graphics.DrawLine(Pens.Black, ptSt, ptEnd)
            y1 = y1 + nHLineHeight
            e.HasMorePages = False
            ' printing footer
CloseUp:
            ' The page number is advanced before the footer on both the finished path and the
            ' jumped-to path.
            _pageNumber = _pageNumber + 1
            PrintFunctions.printStandardFooter(_pageNumber, _totalPages, e)
        Catch ex As Exception
            ' Failures are logged without rethrowing, and the rest of the page is skipped.
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
        Finally
            ' Each font is released only if it was created before any failure.
            If fnt IsNot Nothing Then fnt.Dispose()
            If fnt4 IsNot Nothing Then fnt4.Dispose()
            If fntTitle IsNot Nothing Then fntTitle.Dispose()
            If fntSubtitle IsNot Nothing Then fntSubtitle.Dispose()
            If fntFooter IsNot Nothing Then fntFooter.Dispose()
            If fntDetail IsNot Nothing Then fntDetail.Dispose()
        End Try
    End Sub
End Class
