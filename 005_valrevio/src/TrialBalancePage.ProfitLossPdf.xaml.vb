' Builds the Profit and Loss PDF from the rows of dtPreview and writes it to disk as
' filepath\name.pdf. The header (logo, white rounded panel and title block) is drawn once, then
' each row goes into a three-column table that is measured after every addition. When the table
' passes the bottom margin, PageBreakRow chooses where to cut, the trailing rows are removed and
' re-added on a new page, and a page X of Y footer is added to every page before the file is
' generated. Option Compare Text makes the string = tests on Tag case-insensitive.
Option Compare Text

Imports pelrirex

Partial Public Class TrialBalancePage
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Returns False for an empty preview or on any exception (after logging it), and True once the
    ''' file is written and lblPDFfilename shows its name.
    ''' </summary>
    Private Function ProfitLossPreviewPDF() As Boolean
        Try
            ' With no rows there is nothing to lay out, and no file is created.
            If dtPreview.Rows.Count = 0 Then
                Return False
            End If
            ' Title, account name and the date, e.g. "5 Mar 2024" stripped of spaces, are joined
            ' with underscores.
            Dim strFilename As String = Strings2.StandardFileName(Me.Title) & "_" _
            & Strings2.StandardFileName(My.Settings.AccountName) & "_" & _
            Strings2.StripWhiteSpace(tillDate.ToString("d MMM yyyy"))

            Dim pdf As New Obmevel.PDF.Document()


            pdf.Options.Compress = True
            pdf.Options.Encode = True
            pdf.Info.Title = "Profit and Loss Statement"
            pdf.Info.Author = My.Settings.AccountName
            pdf.Info.Creator = My.Settings.AccountName


            '###############################################################
            'Styles define styles that elements can inherit
            '###############################################################

            Dim myTextTitle As New Obmevel.Drawing.Layout.Style()
            myTextTitle.Font = New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Bold)
            myTextTitle.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim myTextSubTitle As New Obmevel.Drawing.Layout.Style()
            myTextSubTitle.Font = New System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Regular)
            myTextSubTitle.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim myTextNormal As New Obmevel.Drawing.Layout.Style()
            myTextNormal.Font = New System.Drawing.Font("Arial", 8)
            myTextNormal.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim myTextSmallItalic As New Obmevel.Drawing.Layout.Style()
            myTextSmallItalic.Font = New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Italic)
            myTextSmallItalic.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim myTextNormalBold As New Obmevel.Drawing.Layout.Style()
            myTextNormalBold.Font = New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Bold)
            myTextNormalBold.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim myTextSmall As New Obmevel.Drawing.Layout.Style()
            myTextSmall.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular)
            myTextSmall.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim MyTable As Obmevel.Drawing.Layout.Table.Table = Nothing
            Dim myTableRow As Obmevel.Drawing.Layout.Table.Row = Nothing
            Dim myCell As Obmevel.Drawing.Layout.Table.Cell = Nothing
            Dim MyText As Obmevel.Drawing.Layout.Text.Text = Nothing


            ' Only the first page gets the logo and title block; pages added later get the
            ' continuation header instead.
            Dim page As Obmevel.PDF.Page = pdf.Pages.AddPage()

            ' A white brush and pen keep the rounded panel drawn below invisible against the page;
            ' the pen switches to black once the panel is done.
            page.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.White)
            page.Graphics.Pen = New System.Drawing.Pen(System.Drawing.Color.White)
            Dim hPlace As Single
            ' The centre of the page minus half the logo width puts the logo in the middle;
            ' without a logo hPlace is never used.
            hPlace = page.Width / 2
            Dim startPosY As Single = 30
            Dim someData() As Byte
            Dim ms As IO.MemoryStream = Nothing
            Dim img As System.Drawing.Image = Nothing
            someData = AttributeCache.CompanyLogo()
            If someData IsNot Nothing Then

                ms = New IO.MemoryStream(someData)
                ' The stream stays open until after Generate, because a System.Drawing.Image read
                ' from a stream needs that stream for as long as the image exists.
                ms.Position = 0
                img = System.Drawing.Image.FromStream(ms)
                hPlace = hPlace - img.Width / 2
                page.Graphics.DrawImage(img, 100, hPlace, startPosY, img.Width, img.Height)
                ' Content below moves down by the logo height, so the panel and title sit under
                ' the logo.
                startPosY = startPosY + img.Height
            End If
            startPosY = startPosY + 10
            ' A 570 by 80 panel starting 20 points in; the title text is placed 10 points inside
            ' its top.
            page.Graphics.DrawRoundRect(20, startPosY, 570, 80, 5, 5, Obmevel.Drawing.PaintMode.Fill)
            page.Graphics.Pen = New System.Drawing.Pen(System.Drawing.Color.Black)

            MyText = New Obmevel.Drawing.Layout.Text.Text()

            MyText.Style = myTextTitle
            MyText.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center
            MyText.AddContent(My.Settings.AccountName + vbCr)
            MyText.AddContent(vbCr)
            MyText.AddContent("Profit and Loss Statement", myTextSubTitle)
            MyText.AddContent(vbCr)
            MyText.AddContent("As of " & tillDate.ToString(settings.getDisplayDateformat()), myTextSubTitle)
            ' Switching the style after the content is added does not restyle the content; only
            ' the final line break uses the smaller font.
            MyText.Style = myTextNormal
            MyText.AddContent(vbCr)

            ' Measuring at the fixed width of 540 is done before Draw, so the text is laid out
            ' before it is painted.
            MyText.Width = 540
            MyText.Measure(page.Graphics)
            MyText.Left = 25
            MyText.Top = startPosY + 10
            MyText.Draw(page.Graphics)

            ' first tells the first table to start under the title block, and first_heading forces
            ' a new table with a currency header row on every page.
            Dim first As Boolean = True
            Dim max_page_height As Single

            max_page_height = page.Height
            Dim first_heading As Boolean = True
            Dim i As Integer = 0
            Dim aIGC As String = ""
            Dim cIGC As String = ""
            Dim pageStart As Integer = 0
            For i = 0 To dtPreview.Rows.Count - 1
                If first_heading Then
                    ' Every page gets its own table object; the old one has already been drawn
                    ' when first_heading is set again.
                    MyTable = New Obmevel.Drawing.Layout.Table.Table()
                    MyTable.Borders = New Obmevel.Drawing.Layout.Borders(0.5, System.Drawing.Color.White, System.Drawing.Drawing2D.DashStyle.Solid)
                    MyTable.CellPaddings = New Obmevel.Drawing.Layout.Paddings(5)
                    MyTable.CellBorders = New Obmevel.Drawing.Layout.Borders(0.5, System.Drawing.Color.White, System.Drawing.Drawing2D.DashStyle.Solid)

                    MyTable.Left = 25
                    ' Below the title block the table starts at startPosY + 82.5; on continuation
                    ' pages it starts at a fixed 65, under the continuation header.
                    If first Then
                        MyTable.Top = startPosY + 82.5
                        first = False
                    Else
                        MyTable.Top = 65
                    End If
                    ' This header row has a blank label and the currency symbol over both amount
                    ' columns, and is never removed on a page break.
                    myTableRow = MyTable.AddRow()

                    myCell = myTableRow.AddCell()

                    myCell.WidthPercentage = 50
                    myCell.BackColor = System.Drawing.Color.White

                    MyText = myCell.AddText()
                    MyText.Style = myTextNormal
                    MyText.AddContent("  ")
                    myCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    myCell = myTableRow.AddCell()
                    myCell.WidthPercentage = 25
                    myCell.BackColor = System.Drawing.Color.White

                    MyText = myCell.AddText()
                    MyText.Style = myTextNormal
                    MyText.AddContent(My.Settings.CurrencySymbol)
                    myCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    MyText.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                    myCell = myTableRow.AddCell()
                    myCell.WidthPercentage = 25
                    myCell.BackColor = System.Drawing.Color.White

                    MyText = myCell.AddText()
                    MyText.Style = myTextNormal
                    MyText.AddContent(My.Settings.CurrencySymbol)
                    myCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    MyText.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right
                    first_heading = False
                    ' pageStart is the first data row on this page, which PageBreakRow uses as the
                    ' lower bound of its search.
                    pageStart = i
                End If


                myTableRow = MyTable.AddRow()
                myCell = myTableRow.AddCell()
                myCell.WidthPercentage = 50
                myCell.BackColor = System.Drawing.Color.White

                MyText = myCell.AddText()
                ' H1, GP, NP and COS rows are bold; a Category beginning with "less" overrides
                ' that with small italic, and StartsWith is still case-sensitive despite Option
                ' Compare Text.
                If dtPreview.Rows(i)("Tag") = "H1" Then
                    MyText.Style = myTextNormalBold
                ElseIf dtPreview.Rows(i)("Tag") = "GP" Then
                    MyText.Style = myTextNormalBold
                ElseIf dtPreview.Rows(i)("Tag") = "NP" Then
                    MyText.Style = myTextNormalBold
                ElseIf dtPreview.Rows(i)("Tag") = "COS" Then
                    MyText.Style = myTextNormalBold
                Else
                    MyText.Style = myTextNormal
                End If

                If dtPreview.Rows(i)("Category").ToString.StartsWith("less") Then
                    MyText.Style = myTextSmallItalic
                End If
                ' The late-bound call passes the Category cell as an Object, so the AddContent
                ' overload is chosen at run time.
                CObj(MyText).AddContent(dtPreview.Rows(i)("Category"))
                MyText.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                myCell = myTableRow.AddCell()
                myCell.WidthPercentage = 25
                myCell.BackColor = System.Drawing.Color.White
                MyText = myCell.AddText()
                MyText.Style = myTextNormal
                ' Empty or non-numeric amounts leave the cell blank; numbers are formatted with
                ' strRoundDec.
                If IsNumeric((dtPreview.Rows(i)("Debit"))) Then
                    MyText.AddContent(Convert.ToDecimal(dtPreview.Rows(i)("Debit")).ToString(strRoundDec))
                End If
                MyText.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                myCell = myTableRow.AddCell()
                myCell.WidthPercentage = 25
                myCell.BackColor = System.Drawing.Color.White
                MyText = myCell.AddText()
                MyText.Style = myTextNormal
                If IsNumeric((dtPreview.Rows(i)("Credit"))) Then
                    MyText.AddContent(Convert.ToDecimal(dtPreview.Rows(i)("Credit")).ToString(strRoundDec))
                End If
                MyText.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                ' Any earlier layout is cleared so the new row is included when the height is
                ' measured.
                MyTable.DropLayout()
                MyTable.Width = 540
                MyTable.Measure(page.Graphics)

                ' A 60-point margin at the bottom is kept free for the footer.
                If MyTable.Top + MyTable.Height + 60 > max_page_height Then
                    ' Remove the rows from the last H1 or NP heading on, that heading too, so a
                    ' section never starts at the bottom of one page and continues on the next.
                    ' The walk stops after the first row on the page; with no heading there, only
                    ' the row that overflowed moves to the next page.
                    Dim brk As Integer = PageBreakRow(i, pageStart, "H1", "NP")
                    ' Removes i - brk + 1 rows from the end; e.g. pageStart 10, i 15 and H1 on row
                    ' 13 gives brk 13 and removes rows 15, 14 and 13. When brk is i + 1 the loop
                    ' does nothing, so a single oversized row stays on the page.
                    For ix As Integer = i To brk Step -1
                        MyTable.Rows.Remove(MyTable.Rows.Size - 1)
                    Next
                    ' Setting i to brk - 1 makes Next i resume at brk, so the heading is the first
                    ' row redrawn on the new page.
                    i = brk - 1
                    ' The table is measured again without the removed rows, then drawn on the page
                    ' it overflowed.
                    MyTable.DropLayout()
                    MyTable.Width = 540
                    MyTable.Measure(page.Graphics)
                    MyTable.Draw(page.Graphics)
                    ' The variable page now refers to the new page, so later rows and the final
                    ' Draw go there.
                    page = pdf.Pages.AddPage()
                    first_heading = True
                    pdfFunctions.StandardHeaderContinuation(MyText, Me.Title, "", page)
                End If
            Next i

            ' The last table has no overflow to trigger its Draw inside the loop, so it is drawn
            ' here.
            MyTable.Draw(page.Graphics)
            '###############################################################
            'Iterate the document and add "page X of Y" text
            '###############################################################

            For i = 0 To pdf.Pages.Content.Size - 1
                page = pdf.Pages.Content(i)
                ' The total page count is known only now, so footers cannot be added while the
                ' pages are being built.
                pdfFunctions.StandFooter(MyText, i + 1, pdf.Pages.Content.Size, page, -1)
                page.Graphics.Flush()
            Next i

            ' fullpath is a field, so the full path is kept after this call; an existing file of
            ' the same name is overwritten by FileMode.Create.
            fullpath = filepath & "\" & strFilename & ".pdf"

            Using stream As New IO.FileStream(fullpath, IO.FileMode.Create, IO.FileAccess.Write)
                pdf.Generate(stream)
            End Using
            ' The image is disposed before the stream it was read from.
            If img IsNot Nothing Then img.Dispose()
            If ms IsNot Nothing Then ms.Dispose()
            lblPDFfilename.Text = "file: " & Strings2.StripWhiteSpace(strFilename) & ".pdf"

        Catch ex As Exception
            ' Any failure, including file access or layout, is logged without rethrowing, and the
            ' caller only sees False.
            ErrorLog.WriteMsg(StringsE.UnableToGenerateDocument(Title), ex, False)
            Return False

        End Try
        Return True
    End Function

    ' Returns the latest row tagged as one of the headings after the first row on the page;
    ' otherwise the row that overflowed, or lastRow + 1 when that row is the only one on the page.
    Private Function PageBreakRow(ByVal lastRow As Integer, ByVal firstRow As Integer, ByVal ParamArray headings() As String) As Integer
        ' Returning lastRow + 1 means the caller removes nothing and continues with the next row,
        ' so a page with one data row cannot loop forever.
        If lastRow <= firstRow Then Return lastRow + 1
        ' The search stops above firstRow, so a heading in the first row on a page is never
        ' chosen; choosing it would empty the page and repeat the same break.
        For ix As Integer = lastRow To firstRow + 1 Step -1
            For Each heading As String In headings
                If dtPreview.Rows(ix)("Tag") = heading Then Return ix
            Next
        Next
        ' With no heading found, only the overflowing row moves, e.g. lastRow 15 removes just row
        ' 15.
        Return lastRow
    End Function

End Class
