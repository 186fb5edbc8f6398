' Builds a trial balance PDF from the rows of dtPreview: a header block with an optional centred
' logo and the account name and date, then a five-column table of category, account number,
' account name, debit and credit. Pagination works by adding one row at a time and re-measuring
' the table. When a row would run past the bottom margin, that row is removed, the table is drawn,
' a new page with a continuation header is started, and the loop repeats the row. Once every page
' exists, footers with page numbers are added. The file is then written under filepath and its
' name is shown in the label.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Drawing
Imports System.IO
Imports System.ServiceModel
Imports Obmevel.PDF
Imports Obmevel.Drawing.Layout
Imports Obmevel.Drawing
Imports System.Drawing.Drawing2D
Imports pelrirex

Partial Class TrialBalancePage
    Inherits System.Windows.Controls.Page


    Private Function trialBalPDF() As Boolean
        Try

            ' An empty preview writes no file and reports failure. It also keeps table from
            ' staying Nothing when it is drawn after the loop.
            If dtPreview.Rows.Count = 0 Then Return False

            ' The name joins the title, account name and cut-off date with underscores, and the
            ' date is formatted as "d MMM yyyy" before StripWhiteSpace is applied.
            Dim pdfFilename As String =
                StandardFileName((Me.Title)) & "_" &
                StandardFileName(My.Settings.AccountName) & "_" &
                StripWhiteSpace(tillDate.ToString("d MMM yyyy"))

            ' create new document 
            Dim document As New Document
            document.Options.Compress = True
            document.Options.Encode = True

            'set document info
            document.Info.Title = "Trial Balance"
            document.Info.Author = My.Settings.AccountName
            document.Info.Creator = My.Settings.AccountName

            'define styles
            Dim styleCompanyName As New Style With {.Font = New System.Drawing.Font("Arial", 12, FontStyle.Bold), .Brush = (New SolidBrush(Color.Black))}
            Dim styleSubHeading As New Style With {.Font = New System.Drawing.Font("Arial", 10, FontStyle.Regular), .Brush = (New SolidBrush(Color.Black))}
            Dim styleText As New Style With {.Font = New System.Drawing.Font("Arial", 8), .Brush = (New SolidBrush(Color.Black))}
            Dim styleTextBold As New Style With {.Font = New System.Drawing.Font("Arial", 8, FontStyle.Bold), .Brush = (New SolidBrush(Color.Black))}
            Dim styleTextSmall As New Style With {.Font = New System.Drawing.Font("Arial", 7, FontStyle.Regular), .Brush = (New SolidBrush(Color.Black))}

            Dim table As Table.Table = Nothing
            Dim row As Table.Row = Nothing
            Dim cell As Table.Cell = Nothing
            Dim text As Text.Text = Nothing

            ' add a page to document
            Dim page As Page = document.Pages.AddPage

            ' The white pen and brush make the rounded box drawn below invisible against the page.
            ' The pen is switched to black afterwards for later drawing.
            page.Graphics.Brush = New SolidBrush(Color.White)
            page.Graphics.Pen = New Pen(Color.White)
            ' X starts at the page centre and is moved left by half the logo width, so the logo is
            ' centred. For example, on a 600-wide page a 200-wide logo starts at X = 300 - 100 =
            ' 200.
            Dim X As Single = page.Width / 2
            Dim Y As Single = 30

            'insert company logo logo
            Dim logoarray As Byte() = AttributeCache.CompanyLogo()
            Dim logostream As MemoryStream = Nothing
            Dim pdflogo As System.Drawing.Image = Nothing
            If (logoarray IsNot Nothing) Then
                logostream = New MemoryStream(logoarray)
                logostream.Position = 0
                ' Image.FromStream needs its stream open for as long as the image is used, so both
                ' stay alive until after Generate.
                pdflogo = System.Drawing.Image.FromStream(logostream)
                X -= pdflogo.Width / 2
                page.Graphics.DrawImage(pdflogo, 100, X, Y, pdflogo.Width, pdflogo.Height)
                Y += pdflogo.Height
            End If
            ' This leaves a 10-point gap below the logo, or below the top margin when there is no
            ' logo, before the header box.
            Y += 10

            ' The box is 570 by 80. The header text goes 10 points inside it, and the first table
            ' starts at Y + 82.5, just below it.
            page.Graphics.DrawRoundRect(20, Y, 570, 80, 5, 5)


            page.Graphics.Pen = New Pen(Color.Black)

            ' define a text at top of page
            text = New Text.Text
            text.Style = styleCompanyName
            text.Alignment = TextAlignment.Center
            text.AddContent(My.Settings.AccountName & vbCr)
            text.AddContent(vbCr)
            text.AddContent("Trial Balance as of " & tillDate.ToString(settings.getDisplayDateformat()), styleSubHeading)
            text.AddContent(vbCr)
            text.AddContent(vbCr)
            ' The switch to the plain style only affects the trailing line break added next.
            text.Style = styletext
            text.AddContent(vbCr)
            text.Width = 560
            ' Measuring at the 560 width fixes line wrapping and centring before Left and Top
            ' place the block.
            text.Measure(page.Graphics)
            text.Left = 25
            text.Top = Y + 10
            ' draw
            text.Draw(page.Graphics)


            ' Only the first table sits under the header box. Tables on later pages start at 65,
            ' below the continuation header.
            Dim firstPage As Boolean = True


            Dim pageHeight As Single = page.Height


            ' True whenever a fresh table with its header row must be built: at the start and
            ' after each page break.
            Dim firstRowHasContent As Boolean = True

            Dim rowno As Integer = 0
            ' The category is printed only on the first row of a run of equal categories, so each
            ' group name appears once. The following rows leave that column blank.
            Dim strCurrentGroup As String = "" 'to track each group being listed

            For rowno = 0 To dtPreview.Rows.Count - 1
                If firstRowHasContent Then

                    ' Column widths of 25, 8, 22, 22 and 23 percent add up to 100 percent of the
                    ' 560-point table width. The header repeats these widths so the columns line
                    ' up.
                    table = New Table.Table
                    table.Borders = New Obmevel.Drawing.Layout.Borders(0.5, Color.White, DashStyle.Solid)
                    table.CellPaddings = New Paddings(5)
                    table.CellBorders = New Obmevel.Drawing.Layout.Borders(0.5, Color.White, DashStyle.Solid)
                    table.Left = 25 'posXstart
                    If firstPage Then
                        table.Top = Y + 82.5
                        firstPage = False
                    Else
                        table.Top = 65 ' posYstart
                    End If

                    'row
                    'row
                    row = table.AddRow

                    'col 1
                    cell = row.AddCell()
                    cell.WidthPercentage = 25
                    cell.BackColor = Color.White
                    text = cell.AddText()
                    text.Style = styleTextBold
                    text.AddContent("Category")
                    cell.VerticalAlignment = VerticalAlignment.Top
                    'col 2
                    cell = row.AddCell()
                    cell.WidthPercentage = 8
                    cell.BackColor = Color.White
                    text = cell.AddText()
                    text.Style = styleTextBold
                    text.AddContent("Account")
                    cell.VerticalAlignment = VerticalAlignment.Top

                    'col 3
                    cell = row.AddCell
                    cell.WidthPercentage = 22
                    cell.BackColor = Color.White
                    text = cell.AddText()
                    text.Style = styleText
                    text.AddContent("  ")
                    cell.VerticalAlignment = VerticalAlignment.Top


                    'col 4
                    cell = row.AddCell
                    cell.WidthPercentage = 22
                    cell.BackColor = Color.White
                    text = cell.AddText()
                    text.Style = styleTextBold
                    ' The currency symbol heads the debit column, and the next cell puts it over
                    ' the credit column.
                    text.AddContent(My.Settings.CurrencySymbol)
                    cell.VerticalAlignment = VerticalAlignment.Top
                    text.Alignment = TextAlignment.Right

                    'col 5
                    cell = row.AddCell
                    cell.WidthPercentage = 23
                    cell.BackColor = Color.White
                    text = cell.AddText()
                    text.Style = styleTextBold
                    text.AddContent(My.Settings.CurrencySymbol)
                    cell.VerticalAlignment = VerticalAlignment.Top
                    text.Alignment = TextAlignment.Right
                    ' Cleared so the header row is added only once per table.
                    firstRowHasContent = False
                End If

                'print every row
                'Group
                'row
                'row
                row = table.AddRow

                'col 1
                cell = row.AddCell()
                cell.WidthPercentage = 25
                cell.BackColor = Color.White
                text = cell.AddText()
                text.Style = styleText
                ' Option Compare Text makes this comparison case-insensitive, so "Assets" followed
                ' by "ASSETS" counts as one group.
                If dtPreview.Rows(rowno)("Category") <> strCurrentGroup Then
                    text.AddContent(dtPreview.Rows(rowno)("Category"))
                    text.Alignment = TextAlignment.Left
                    strCurrentGroup = dtPreview.Rows(rowno)("Category")
                Else
                    text.AddContent("")
                    text.Alignment = TextAlignment.Left
                    strCurrentGroup = dtPreview.Rows(rowno)("Category")
                End If


                'col 2
                cell = row.AddCell()
                cell.WidthPercentage = 8
                cell.BackColor = Color.White
                text = cell.AddText()
                text.Style = styleText
                text.AddContent(dtPreview.Rows(rowno)("AccountID").ToString())
                text.Alignment = TextAlignment.Left

                'col 3
                cell = row.AddCell
                cell.WidthPercentage = 22
                cell.BackColor = Color.White
                text = cell.AddText()
                text.Style = styleText
                text.AddContent(dtPreview.Rows(rowno)("Account").ToString())
                text.Alignment = TextAlignment.Left

                'col 4
                cell = row.AddCell
                cell.WidthPercentage = 22
                cell.BackColor = Color.White
                text = cell.AddText()
                text.Style = styleText
                ' A non-numeric debit, for example an empty or null value, leaves the cell blank.
                ' Numeric values are formatted with strRoundDec.
                If IsNumeric(dtPreview.Rows(rowno)("Debit")) Then text.AddContent(Convert.ToDecimal(dtPreview.Rows(rowno)("Debit")).ToString(strRoundDec))
                text.Alignment = TextAlignment.Right

                'col 5
                cell = row.AddCell
                cell.WidthPercentage = 23
                cell.BackColor = Color.White
                text = cell.AddText()
                text.Style = styleText
                If IsNumeric(dtPreview.Rows(rowno)("Credit")) Then text.AddContent(Convert.ToDecimal(dtPreview.Rows(rowno)("Credit")).ToString(strRoundDec))
                text.Alignment = TextAlignment.Right

                ' DropLayout discards the previous measurement, so Measure recomputes the height
                ' with the new row included.
                table.DropLayout()
                table.Width = 560
                table.Measure(page.Graphics)
                'write table on page


                If table.Top + table.Height + 60 > pageHeight Then
                    ' Stepping rowno back makes the For loop's increment return to the same row.
                    ' That row is then added to the new table on the next page.
                    rowno -= 1
                    table.Rows.Remove(table.Rows.Size - 1)
                    table.DropLayout()
                    table.Width = 560
                    table.Measure(page.Graphics)
                    ' The full table is drawn on the old page before page is replaced.
                    table.Draw(page.Graphics)

                    ' add a page to document
                    page = document.Pages.AddPage
                    ' This forces a new table, with its header row, at the top of the new page.
                    firstRowHasContent = True

                    'header
                    pdfFunctions.StandardHeaderContinuation(text, Me.Title, "", page)

                End If
            Next

            ' draw
            table.Draw(page.Graphics)

            ' page numbers
            rowno = 0
            ' rowno is reused as a page index. It is incremented before the footer call, so
            ' StandFooter receives page numbers starting at 1, together with the total page count.
            Dim pageCount As Integer = document.Pages.Content.Size
            While rowno < pageCount
                page = document.Pages.Content(rowno)
                rowno += 1
                pdfFunctions.StandFooter(text, rowno, pageCount, page, dtPreview.Rows.Count)
                ' flush graphics
                page.Graphics.Flush()
            End While


            ' FileMode.Create overwrites any existing file of the same name in filepath.
            fullpath = filepath & "\" & pdfFilename & ".pdf"

            Using file As New FileStream(fullpath, FileMode.Create, FileAccess.Write)

                ' generate pdf
                document.Generate(file)

            End Using
            ' Both the logo image and its stream are released only after Generate has written the
            ' document.
            If pdflogo IsNot Nothing Then pdflogo.Dispose()
            If logostream IsNot Nothing Then logostream.Dispose()

            'update UI
            lblPDFfilename.Text = "file: " & StripWhiteSpace(pdfFilename) & ".pdf"

        Catch ex As Exception
            ' Any failure is logged under the page title and returns False. No label update
            ' happens in that case.
            ErrorLog.WriteMsg(StringsE.UnableToGenerateDocument(Me.Title), ex, False)
            Return False
        End Try
        Return True
    End Function
End Class
