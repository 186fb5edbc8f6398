' Prints a production item order: a header block with the order's details and logo, then a paged
' grid of its item rows, with a preview dialog in front of the real print. The PrintPage handler
' runs once per page and shares the fields _rowCursor, _pageNumber and _totalPages between calls,
' so the grid resumes where the previous page stopped. The header block is drawn again on every
' page. Option Compare Text makes the string tests below, such as the type-name and column-name
' checks, case-insensitive.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Printing
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.ComponentModel
Imports System.Windows.Threading
Imports System.IO
Imports VR.PrintPreview
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo

Imports valrevio.datasets
Imports valrevio.dmTableAdapters

Imports pelrirex
Imports pelrirex.language

Imports mireto

Partial Public Class ProdItemOrderPage
    Inherits System.Windows.Controls.Page

#Region "Print"

    ''' <summary>
    ''' Draws one page. topMargin acts as a vertical cursor that each section advances. Values come
    ''' from the page's controls and from _dataSet, where table 0 row 0 holds the order and table 1
    ''' holds the grid rows. Any exception is caught and logged rather than thrown into the print
    ''' loop.
    ''' </summary>
    Private Sub PrintJobNo_PrintPage(sender As Object, e As PrintPageEventArgs)
        Try
            Dim dataFont As Font = New Font("Arial", 12, FontStyle.Bold)
            Dim itemFont As Font = New Font("Arial", 10, FontStyle.Regular)
            Dim headingFont As New Font("Arial", 8)
            Dim headingFontBold As New Font("Arial", 8, FontStyle.Bold)
            Dim footerFont As New Font("Arial", 8)
            Dim footerFontItalic As New Font("Arial", 8, FontStyle.Italic)
            Dim topMargin As Single = e.MarginBounds.Top
            Dim leftMargin As Single = e.MarginBounds.Left
            Dim lineHeight As Single = headingFont.GetHeight(e.Graphics)
            Dim itemLineHeight As Single = dataFont.GetHeight(e.Graphics)
            Dim itemSpacing As Single = itemLineHeight
            Dim footerLineHeight As Single = lineHeight
            ' Fixed band kept clear above MarginBounds.Bottom. It is used both when sizing the
            ' grid and when deciding whether the footer line fits.
            Dim bottomMargin As Single = 35
            Dim dataGridCols As Integer

            Dim sformat As New StringFormat()
            Dim sformatC As New StringFormat()
            Dim sformatF As New StringFormat()

            ' Ellipsis trimming cuts off long grid text inside its column rectangle. The grid loop
            ' switches this per column.
            sformat.Trimming = StringTrimming.EllipsisCharacter
            sformatF.Alignment = StringAlignment.Far
            sformatC.Alignment = StringAlignment.Center

            'print title
            e.Graphics.DrawString(Title, dataFont, Brushes.Black, leftMargin, topMargin)
            'print company logo
            Dim print_data As Single = (e.MarginBounds.Right - e.MarginBounds.Left) / 6
            Dim ml1 As Single = print_data + e.MarginBounds.Left
            Dim ml2 As Single = 2 * print_data + e.MarginBounds.Left
            Dim ml3 As Single = 3 * print_data + e.MarginBounds.Left
            Dim ml4 As Single = 4 * print_data + e.MarginBounds.Left
            Dim ml5 As Single = 5 * print_data + e.MarginBounds.Left

            ' The logo's x position is the page's horizontal midpoint plus 125. For example,
            ' margins 50 to 1050 put the logo at 675.
            Dim leftMargin1 As Single = e.MarginBounds.Left + (e.MarginBounds.Right - e.MarginBounds.Left) / 2
            Dim leftMargin2 As Single = leftMargin1 + 125

            Dim logo As Byte() = AttributeCache.CompanyLogo()
            If logo IsNot Nothing Then
                Dim ms As New System.IO.MemoryStream(logo)
                ms.Position = 0
                Dim img As System.Drawing.Image
                img = System.Drawing.Image.FromStream(ms)
                ' Drawn one data-font line above topMargin at the image's own pixel size. The
                ' image and stream are released straight after drawing.
                e.Graphics.DrawImage(img, leftMargin2, topMargin - dataFont.GetHeight(e.Graphics), img.Width, img.Height)
                img.Dispose() : ms.Dispose()
            End If

            ' Four data-font lines are skipped so the detail rows start below the title and logo
            ' area.
            topMargin = topMargin + dataFont.GetHeight(e.Graphics)
            topMargin = topMargin + dataFont.GetHeight(e.Graphics)
            topMargin = topMargin + dataFont.GetHeight(e.Graphics)
            topMargin = topMargin + dataFont.GetHeight(e.Graphics)

            e.Graphics.DrawString("No: ", headingFont, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtSelectedJobNo.Text, headingFont, Brushes.Black, ml1, topMargin)

            topMargin = topMargin + lineHeight
            topMargin = topMargin + lineHeight
            e.Graphics.DrawString("ItemNo: ", headingFont, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtItemNumber.Tag, headingFont, Brushes.Black, ml1, topMargin)

            topMargin = topMargin + lineHeight
            topMargin = topMargin + lineHeight
            e.Graphics.DrawString("Description: ", headingFont, Brushes.Black, leftMargin, topMargin)
            ' Reads the first row of table 0. If that table is empty, the exception ends up in the
            ' Catch below and the page is not finished.
            e.Graphics.DrawString(_dataSet.Tables(0).Rows(0)("ItemDesc"), headingFont, Brushes.Black, ml1, topMargin)

            topMargin = topMargin + lineHeight
            topMargin = topMargin + lineHeight

            Dim pointX As New Point(e.MarginBounds.Left, topMargin)
            Dim pointY As New Point(e.MarginBounds.Right, topMargin)
            e.Graphics.DrawLine(Pens.Black, pointX, pointY)
            topMargin = topMargin + lineHeight

            e.Graphics.DrawString("On Order: ", headingFont, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(lblOrderQty.Tag, headingFont, Brushes.Black, ml1, topMargin)

            topMargin = topMargin + lineHeight
            topMargin = topMargin + lineHeight
            e.Graphics.DrawString("Parent: ", headingFont, Brushes.Black, leftMargin, topMargin)

            Dim parentSource As String = txtOrderSource.Text
            ' For stock-issue orders, the parent line also carries the parent job's line number.
            If _dataSet.Tables(0).Rows(0)("OrderSourceID") = OrderSource.StockIssue Then
                parentSource = parentSource + ";   Line No: " + txtParentJobNo.Text
            End If
            e.Graphics.DrawString(parentSource, headingFont, Brushes.Black, ml1, topMargin)

            topMargin = topMargin + lineHeight
            topMargin = topMargin + lineHeight
            e.Graphics.DrawString("Customer: ", headingFont, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtCustomer.Text, headingFont, Brushes.Black, ml1, topMargin)

            topMargin = topMargin + lineHeight
            topMargin = topMargin + lineHeight

            ' Status and Acknowledged appear only when m_isCurrent is set. Otherwise the rows
            ' below move up.
            If m_isCurrent Then

                Dim selectedItem As DataRowView
                selectedItem = cmbStatus.SelectedItem

                e.Graphics.DrawString("Status: ", headingFont, Brushes.Black, leftMargin, topMargin)
                e.Graphics.DrawString(selectedItem("Status").ToString, headingFont, Brushes.Black, ml1, topMargin)

                topMargin = topMargin + lineHeight
                topMargin = topMargin + lineHeight
            End If

            e.Graphics.DrawString("Date Raised: ", headingFont, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtDateCreated.Text, headingFont, Brushes.Black, ml1, topMargin)

            topMargin = topMargin + lineHeight
            topMargin = topMargin + lineHeight
            e.Graphics.DrawString("Date Required: ", headingFont, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtDateRequired.Text, headingFont, Brushes.Black, ml1, topMargin)

            topMargin = topMargin + lineHeight
            topMargin = topMargin + lineHeight

            If m_isCurrent Then
                e.Graphics.DrawString("Acknowledged: ", headingFont, Brushes.Black, leftMargin, topMargin)
                e.Graphics.DrawString(txtDateAck.Text, headingFont, Brushes.Black, ml1, topMargin)

                topMargin = topMargin + lineHeight
                topMargin = topMargin + lineHeight
            End If

            e.Graphics.DrawString("Material: ", headingFont, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtMaterial.Text, headingFont, Brushes.Black, ml1, topMargin)

            topMargin = topMargin + lineHeight
            topMargin = topMargin + lineHeight

            ' BuildBuy False prints the process ID. True prints the build/buy checkbox's content
            ' under a Supplier label.
            If _dataSet.Tables(0).Rows(0)("BuildBuy") = False Then
                e.Graphics.DrawString("ProcessID: ", headingFont, Brushes.Black, leftMargin, topMargin)
                e.Graphics.DrawString(txtProcessID.Text, headingFont, Brushes.Black, ml1, topMargin)
            Else
                e.Graphics.DrawString("Supplier: ", headingFont, Brushes.Black, leftMargin, topMargin)
                e.Graphics.DrawString(chkBuildBuy.Content.ToString, headingFont, Brushes.Black, ml1, topMargin)
            End If

            topMargin = topMargin + lineHeight
            topMargin = topMargin + lineHeight

            Dim header1 As Point = New Point(e.MarginBounds.Left, topMargin)
            Dim header2 As Point = New Point(e.MarginBounds.Right, topMargin)
            e.Graphics.DrawLine(Pens.Black, header1, header2)
            topMargin = topMargin + lineHeight

            Dim target As New DataTable
            ' Works on a copy of table 1, so hiding columns here leaves the mappings of the
            ' dataset's own table unchanged.
            target = _dataSet.Tables(1).Copy
            If Not hasLotID() Then target.Columns("LotNo").ColumnMapping = MappingType.Hidden
            If Not hasBatchID() Then target.Columns("BatchNo").ColumnMapping = MappingType.Hidden
            If Not hasSerialID() Then target.Columns("SerialNo").ColumnMapping = MappingType.Hidden

            ' OnOrder is hidden from the grid but still read below to build the Quantity cell.
            target.Columns("OnOrder").ColumnMapping = MappingType.Hidden

            ' Counts the visible columns that will share the page width.
            For colCount As Integer = 0 To target.Columns.Count - 1
                If target.Columns(colCount).ColumnMapping <> MappingType.Hidden Then
                    dataGridCols = dataGridCols + 1
                End If
            Next

            ' Each visible column gets an equal share of the margin width. For example, 1000 units
            ' with 5 visible columns gives 200 per column.
            Dim columnWidth = e.MarginBounds.Right - e.MarginBounds.Left
            columnWidth = columnWidth / dataGridCols

            ' The Completed label sits just above the grid headings.
            e.Graphics.DrawString("Completed", footerFontItalic, Brushes.Black, leftMargin, topMargin)

            'calculate total pages
            _totalPages = PrintFunctions.getPagePTCount(target.Rows.Count, itemSpacing, footerLineHeight, bottomMargin, topMargin + itemLineHeight * 2, e.MarginBounds.Bottom)

            ' Once every row has been printed, the headings and rows are skipped. This happens on
            ' an extra page that exists only to hold the footer.
            If _rowCursor < target.Rows.Count Then
                topMargin = topMargin + itemLineHeight

                'print column headings
                For c As Integer = 0 To target.Columns.Count - 1
                    If target.Columns(c).ColumnMapping <> MappingType.Hidden Then
                        Dim rec As New Rectangle(leftMargin, topMargin, columnWidth, lineHeight)
                        e.Graphics.DrawString(Strings2.setMiddleSpace(target.Columns(c).ColumnName), headingFont, Brushes.Black, rec, sformat)
                        leftMargin = leftMargin + columnWidth
                    End If
                Next
                topMargin = topMargin + itemLineHeight

                leftMargin = e.MarginBounds.Left
                'calculate allowable lines on page
                Dim badds As Integer = Fix((e.MarginBounds.Bottom - topMargin - bottomMargin) / itemSpacing)

                For i As Integer = 0 To badds - 1
                    ' Stops early when the rows run out before the page is full.
                    If _rowCursor = target.Rows.Count Then Exit For
                    For cs As Integer = 0 To target.Columns.Count - 1
                        If target.Columns(cs).ColumnMapping <> MappingType.Hidden Then

                            Dim rectColumnItem As New RectangleF(leftMargin, topMargin, columnWidth, lineHeight)

                            ' Only the column at the last index is drawn without an ellipsis.
                            If cs < target.Columns.Count - 1 Then
                                sformat.Trimming = StringTrimming.EllipsisCharacter
                            Else
                                sformat.Trimming = StringTrimming.None
                            End If

                            ' The value's runtime type picks the format: dates as short dates,
                            ' decimals with two places. The order of tests matters, because a
                            ' Decimal Quantity is caught by the decimal branch first. The Quantity
                            ' branch is reached only for other types.
                            If target.Rows(_rowCursor)(cs).GetType.ToString = "System.DateTime" Then
                                e.Graphics.DrawString(Date.Parse(target.Rows(_rowCursor)(cs)).ToShortDateString, headingFont, Brushes.Black, rectColumnItem, sformat)
                            ElseIf target.Rows(_rowCursor)(cs).GetType.ToString = "System.Decimal" Then
                                e.Graphics.DrawString(Convert.ToDecimal(target.Rows(_rowCursor)(cs)).ToString("N2"), headingFont, Brushes.Black, rectColumnItem, sformat)
                            ElseIf target.Columns(cs).ColumnName = "Quantity" Then
                                ' Shows quantity over the hidden on-order figure, both with no
                                ' decimals. For example, 3 and 10 print as "3/10".
                                e.Graphics.DrawString(Convert.ToDecimal(target.Rows(_rowCursor)(cs)).ToString("N0") + "/" + Convert.ToDecimal(target.Rows(_rowCursor)("OnOrder")).ToString("N0"), headingFont, Brushes.Black, rectColumnItem, sformat)
                            Else
                                e.Graphics.DrawString(target.Rows(_rowCursor)(cs), headingFont, Brushes.Black, rectColumnItem, sformat)
                            End If
                            leftMargin = leftMargin + columnWidth
                        End If
                    Next
                    topMargin = topMargin + itemSpacing
                    leftMargin = e.MarginBounds.Left
                    ' The cursor lives in a field, so the next PrintPage call continues from this
                    ' row.
                    _rowCursor = _rowCursor + 1
                Next
            End If

            'Print Footer
            If _rowCursor < target.Rows.Count Then
                e.HasMorePages = True
            ElseIf e.MarginBounds.Bottom - topMargin < bottomMargin + footerLineHeight Then
                e.HasMorePages = True
            Else
                ' The closing rule is drawn one row-spacing below the last row, and printing then
                ' ends.
                topMargin = topMargin + itemSpacing
                Dim footer1 As Point = New Point(e.MarginBounds.Left, topMargin)
                Dim footer2 As Point = New Point(e.MarginBounds.Right, topMargin)
                e.Graphics.DrawLine(Pens.Black, footer1, footer2)

                topMargin = topMargin + itemSpacing
                e.HasMorePages = False
            End If

            ' The page number is counted up before the standard footer uses it with the total
            ' computed above.
            _pageNumber = _pageNumber + 1
            PrintFunctions.printStandardFooter(_pageNumber, _totalPages, e)
            dataFont.Dispose() : itemFont.Dispose() : headingFont.Dispose()
            headingFontBold.Dispose() : footerFont.Dispose() : footerFontItalic.Dispose()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a landscape document wired to PrintBom_PrintPage and BeginPrint, then shows it in a
    ''' preview dialog. The document goes to the printer only if the dialog returns OK.
    ''' </summary>
    Private Sub PrintBom()
        Dim doc As PrintDocument = New PrintDocument()
        doc.DefaultPageSettings.Landscape = True
        doc.DocumentName = Title
        AddHandler doc.PrintPage, New PrintPageEventHandler(AddressOf PrintBom_PrintPage)
        AddHandler doc.BeginPrint, New PrintEventHandler(AddressOf BeginPrint)

        Dim ppvw As EnhancedPrintPreviewDialog = New EnhancedPrintPreviewDialog()
        ppvw.Document = doc
        ' The preview window is sized to 65% of the primary screen in each direction.
        ppvw.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65
        ppvw.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65
        ppvw.PrintPreviewControl.Zoom = 1

        Dim result As System.Windows.Forms.DialogResult = ppvw.ShowDialog()
        If result = System.Windows.Forms.DialogResult.OK Then
            ' Both counters are cleared before the real print so paging restarts from the first
            ' row and page one.
            _rowCursor = 0 : _pageNumber = 0
            doc.Print()
        End If
        ' The dialog and document are disposed whichever way the dialog closed.
        ppvw.Dispose() : doc.Dispose()

    End Sub
#End Region

End Class
