' Builds a balance sheet PDF from the rows of dtPreview, plus handlers that export the same rows
' to Excel or the clipboard. BalshPDF draws a header block, centring a company logo above it when
' one is cached. It then adds the rows one by one to a three-column table and measures the table
' after each row. When the table would run past the bottom margin, it moves the last rows to a new
' page, cutting at a heading row where possible. Footers are drawn only after every page exists,
' so each one can show the total page count.
Option Compare Text

Imports System.Drawing
Imports System.IO
Imports Microsoft.Practices.EnterpriseLibrary.Caching
Imports Obmevel.Drawing
Imports Obmevel.Drawing.Layout
Imports Obmevel.Drawing.Layout.Specialized
Imports Obmevel.Drawing.Layout.Table
Imports Obmevel.Drawing.Layout.Text
Imports Obmevel.PDF
Imports System.Windows.Controls.DataVisualization.Charting


Partial Public Class TrialBalancePage
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Returns False when dtPreview is empty or when any step throws, in which case the error is
    ''' logged. Returns True after the file is written, the fullpath field is set and lblPDFfilename
    ''' is updated.
    ''' </summary>
    Private Function BalshPDF() As Boolean
        Try

            If dtPreview.Rows.Count = 0 Then Return False

            ' The file name joins the title, the account name and the cut-off date, with the date
            ' formatted as day, abbreviated month and year before StripWhiteSpace is applied.
            Dim basefile As String = StandardFileName(Title) & "_" & StandardFileName(My.MySettings.Default.AccountName) & "_" & StripWhiteSpace(tillDate.ToString("d MMM yyyy"))

            Dim doc = New Obmevel.PDF.Document

            'compose document
            doc.Options.Compress = True
            doc.Options.Encode = True

            'add some metadata
            doc.Info.Title = "Balance Sheet"
            doc.Info.Author = My.MySettings.Default.AccountName
            doc.Info.Creator = My.MySettings.Default.AccountName

            'instantiate styles
            Dim style_title = New Style With {.Font = New System.Drawing.Font("Arial", 12, FontStyle.Bold), .Brush = New SolidBrush(Color.Black)}
            Dim headfooterstyle = New Style With {.Font = New System.Drawing.Font("Arial", 10, FontStyle.Regular), .Brush = New SolidBrush(Color.Black)}

            Dim style_normal As New Style With {.Font = New System.Drawing.Font("Arial", 8), .Brush = New SolidBrush(Color.Black)}
            Dim style_italic As New Style With {.Font = New System.Drawing.Font("Arial", 8, FontStyle.Italic), .Brush = New SolidBrush(Color.Black)}
            Dim style_bold As New Style With {.Font = New System.Drawing.Font("Arial", 8, FontStyle.Bold), .Brush = New SolidBrush(Color.Black)}
            Dim stylepaid = New Style With {.Font = New System.Drawing.Font("Arial", 7, FontStyle.Regular), .Brush = New SolidBrush(Color.Black)}

            'a separate table for every page
            Dim t As Layout.Table.Table = Nothing
            Dim r As Layout.Table.Row = Nothing
            Dim c As Layout.Table.Cell = Nothing
            Dim txt As Layout.Text.Text = Nothing

            Dim page = doc.Pages.AddPage

            ' The rounded header box below is drawn with this white pen and brush, and the pen
            ' turns black only after the box is drawn.
            page.Graphics.Brush = New SolidBrush(Color.White)
            page.Graphics.Pen = New Pen(Color.White)

            ' With a logo, the logo's left edge is moved left of the page centre by half the logo
            ' width, so the logo is centred. For example, a 612-wide page and a 200-wide logo give
            ' 306 - 100 = 206.
            Dim header_text_middle As Single = page.Width / 2
            Dim header_text_begins As Single = 30

            'If logo is present - draw logo
            Dim blnCoImage() As Byte = AttributeCache.CompanyLogo()
            Dim ms As MemoryStream = Nothing
            Dim myImage As System.Drawing.Image = Nothing
            ' With no cached logo, nothing is drawn and the header box starts at 30 + 10 = 40. A
            ' logo 60 high pushes the box down to 100.
            If Not blnCoImage Is Nothing Then
                ms = New MemoryStream(blnCoImage)
                ms.Position = 0
                myImage = System.Drawing.Image.FromStream(ms)

                header_text_middle = header_text_middle - (myImage.Width / 2)

                page.Graphics.DrawImage(myImage, 100, header_text_middle, header_text_begins, myImage.Width, myImage.Height)
                header_text_begins = header_text_begins + myImage.Height

            End If
            header_text_begins = header_text_begins + 10


            'Draw header
            page.Graphics.DrawRoundRect(20, header_text_begins, 570, 80, 5, 5)
            page.Graphics.Pen = New Pen(Color.Black)

            ' The account name uses the 12-point bold style, and the two report lines below it use
            ' the 10-point style.
            txt = New Layout.Text.Text With {.Style = style_title}
            txt.Alignment = TextAlignment.Center
            txt.AddContent(My.MySettings.Default.AccountName & vbCr)
            txt.AddContent(vbCr)
            txt.AddContent("Balance Sheet ", headfooterstyle)
            txt.AddContent(vbCr)
            txt.AddContent("As of " & tillDate.ToString(getDisplayDateformat), headfooterstyle)

            txt.Style = style_normal
            txt.AddContent(vbCr)

            ' The width must be set before Measure, so the centred lines wrap inside the 570-wide
            ' box.
            txt.Width = 540
            txt.Measure(page.Graphics)
            txt.Left = 25
            txt.Top = header_text_begins + 10
            txt.Draw(page.Graphics)

            ' first_page places only the first table under the header box. foc means the next row
            ' must open a fresh table. pageStart holds the index of the first data row on the
            ' current page.
            Dim first_page As Boolean = True
            Dim pageheight As Double = page.Height

            'start a new page which will continue the table
            Dim foc As Boolean = True
            Dim x As Integer = 0
            Dim prevrno As String = ""
            Dim row_category As String = ""
            Dim pageStart As Integer = 0
            ' x is also changed inside the loop when a page breaks, so some rows are visited
            ' twice.
            For x = 0 To dtPreview.Rows.Count - 1
                If foc Then
                    t = New Layout.Table.Table

                    t.Borders = New Borders(0.5, Color.White, Drawing2D.DashStyle.Solid)
                    t.CellPaddings = New Paddings(5)
                    t.CellBorders = New Borders(0.5, Color.White, Drawing2D.DashStyle.Solid)

                    'If first Page = True then place it after Header. Otherwise, place it right on the top of the page
                    t.Left = 25
                    If first_page Then
                        ' 82.5 puts the table just below the 80-high header box.
                        t.Top = header_text_begins + 82.5
                        first_page = False
                    Else
                        t.Top = 55
                    End If

                    ' Each table opens with a caption row: a blank label cell and the currency
                    ' symbol over both amount columns. The widths split 540 into 270, 135 and 135.
                    r = t.AddRow
                    c = r.AddCell
                    With c
                        .WidthPercentage = 50
                        .BackColor = Color.White
                    End With
                    txt = c.AddText
                    txt.Style = style_normal
                    txt.AddContent("  ")
                    c.VerticalAlignment = VerticalAlignment.Center

                    c = r.AddCell
                    With c
                        .WidthPercentage = 25
                        .BackColor = Color.White
                    End With
                    txt = c.AddText
                    txt.Style = style_normal
                    txt.AddContent(My.MySettings.Default.CurrencySymbol)
                    c.VerticalAlignment = VerticalAlignment.Center
                    txt.Alignment = TextAlignment.Right

                    c = r.AddCell
                    With c
                        .WidthPercentage = 25
                        .BackColor = Color.White
                    End With
                    txt = c.AddText
                    txt.Style = style_normal
                    txt.AddContent(My.MySettings.Default.CurrencySymbol)
                    c.VerticalAlignment = VerticalAlignment.Center
                    txt.Alignment = TextAlignment.Right

                    foc = False
                    pageStart = x
                End If

                r = t.AddRow
                c = r.AddCell
                With c
                    .WidthPercentage = 50
                    .BackColor = Color.White
                End With
                txt = c.AddText
                ' Because Option Compare Text is on, these tag comparisons ignore case.
                If dtPreview.Rows(x)("Tag") = "H1" Then
                    txt.Style = style_bold
                ElseIf dtPreview.Rows(x)("Tag") = "NETASSETS" Then
                    txt.Style = style_bold
                ElseIf dtPreview.Rows(x)("Tag") = "WORKINGCAPITAL" Then
                    txt.Style = style_bold
                Else
                    txt.Style = style_normal
                End If
                ' A category starting with "less" is set in italics, even when its tag would make
                ' it bold.
                If dtPreview.Rows(x)("Category").ToString.StartsWith("less") Then txt.Style = style_italic
                txt.AddContent(dtPreview.Rows(x)("Category"))

                txt.Alignment = TextAlignment.Left

                'draw cell
                c = r.AddCell
                With c
                    .WidthPercentage = 25
                    .BackColor = Color.White
                End With
                txt = c.AddText
                txt.Style = style_normal
                txt.AddContent(dtPreview.Rows(x)("Debit"))
                txt.Alignment = TextAlignment.Right


                c = r.AddCell
                With c
                    .WidthPercentage = 25
                    .BackColor = Color.White
                End With
                txt = c.AddText
                txt.Style = style_normal
                txt.AddContent(dtPreview.Rows(x)("Credit"))
                txt.Alignment = TextAlignment.Right

                ' The table is laid out and measured again after every added row, so its height
                ' includes that row.
                t.DropLayout()
                t.Width = 540
                t.Measure(page.Graphics)
                ' This keeps a 60-point bottom margin. For example, with a page 792 high, a table
                ' top of 122 and a height of 620, the total is 802, which exceeds 792, so the page
                ' breaks.
                If t.Top + t.Height + 60 > pageheight Then

                    Dim p As Integer
                    ' Removes from this table the rows from the nearest H1, NETASSETS or
                    ' WORKINGCAPITAL row on. Setting x to brk - 1 makes the For loop resume at
                    ' that heading, so the heading starts the next page together with its rows.
                    ' The walk stops after the first row on the page; with no heading there, only
                    ' the row that overflowed moves to the next page.
                    Dim brk As Integer = PageBreakRow(x, pageStart, "H1", "NETASSETS", "WORKINGCAPITAL")
                    ' This removes x - brk + 1 rows from the end of the table. For example, with x
                    ' = 40 and brk = 37, four rows are removed.
                    For p = x To brk Step -1
                        t.Rows.Remove(t.Rows.Size - 1)
                    Next
                    x = brk - 1

                    t.DropLayout()
                    t.Width = 540

                    t.Measure(page.Graphics)
                    ' The shortened table is drawn on the page it belongs to before the next page
                    ' is added.
                    t.Draw(page.Graphics)

                    page = doc.Pages.AddPage
                    foc = True
                    ' The next loop pass builds a new table at top 55 on this page, below the
                    ' continuation header.
                    StandardHeaderContinuation(txt, Title, "", page)
                End If

            Next

            ' The last table is never drawn inside the loop, so it is drawn here on the final
            ' page.
            t.Draw(page.Graphics)


            x = 0
            ' x is reused as a page counter. Each footer receives its 1-based page number and the
            ' final page count.
            Dim pcount = doc.Pages.Content.Size
            While x < pcount
                page = doc.Pages.Content(x)
                x = x + 1
                StandFooter(txt, x, pcount, page, -1)

                page.Graphics.Flush()
            End While

            fullpath = filepath & "\" & basefile & ".pdf"

            ' FileMode.Create overwrites any existing file with the same name.
            Using fs As New FileStream(fullpath, FileMode.Create, FileAccess.Write)
                doc.Generate(fs)
            End Using
            ' Image.FromStream needs its stream to stay open for the image's whole lifetime, so
            ' the image is disposed first and the stream second, both after generation.
            If myImage IsNot Nothing Then myImage.Dispose()
            If ms IsNot Nothing Then ms.Dispose()
            lblPDFfilename.Text = "file: " & StripWhiteSpace(basefile) & ".pdf"

        Catch ex As Exception

            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToGenerateDocument(Title), ex, False)
            Return False
        End Try
        Return True
    End Function

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        ' Sends the same rows shown in the preview to Excel through ExcelPrintData.
        Dim po As New ExcelPrintData
        po.CopyToExcel(dtPreview, "")
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' Passing True keeps the copied text on the clipboard after the application exits.
        Clipboard.SetDataObject(TableToString(dtPreview, True), True)
    End Sub

End Class
