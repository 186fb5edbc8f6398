' Prints the visible columns of SourceTable as a paged grid with a title block, optional
' subheadings, a date and a logo, shown first in a print preview. A caller fills the public
' SourceTable and calls one PrintDatatable overload. The overload stores the headings and layout
' options in fields and hands off to printGrid, which attaches BeginPrint and
' LinesToPrint_PrintPage to a PrintDocument. The PrintPage handler draws one page per call and
' shares the row cursor lp, page counter pc and page total pt across those calls. The width
' helpers at the end split the page width between fixed-width typed columns and string columns.
' Because of Option Compare Text, the string tests below ignore case, including the DataType name
' checks.
Option Compare Text
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms
Public Class PrintGrids
    Private m_Title As String = ""
    Private m_subHeadingA As String = ""
    Private m_subHeadingB As String = ""
    Private m_subHeadingC As String = ""
    ''' <summary>
    ''' Public so the caller can fill it before calling PrintDatatable. Columns whose ColumnMapping
    ''' is Hidden are left out of every column count and are never drawn.
    ''' </summary>
    Public SourceTable As New DataTable
    Private lp As Int32 'Current line to print
    Private pc As Int32 'Page Count
    Private pt As Int32 'Total Pages to Print
    Private m_Landscape As Boolean
    Private m_IncludeDate As Boolean
    ''' <summary>
    ''' Only the Boolean overload sets this flag, and only the Integer overload sets
    ''' m_RightAlignEndColumnsInt. Fields keep their values between calls, so a reused PrintGrids
    ''' instance keeps options from an earlier call.
    ''' </summary>
    Private m_rightAlignEndColumn As Boolean = False
    Private m_RightAlignEndColumnsInt As Integer = 0
    Private m_RightAlignEndColumnsIntHrds As Integer 'variable to hold header columns and leave "m_RightAlignEndColumnsInt" to hold DataRow Columns
    ''' <summary>
    ''' A value of -1 never equals a visible column position, which is counted from 0, so by default
    ''' no string column is widened or narrowed. Only the MaxCol/MinCol overload changes these.
    ''' </summary>
    Private m_maxCol As Integer = -1
    Private m_MinCol As Integer = -1
    ''' <summary>
    ''' Width of Int32, DateTime, Decimal and Boolean columns. It is 65 by default and 75 from the
    ''' Integer overload, and getAdjustedCellWidth can overwrite it with 100 or 110 through its
    ''' ByRef parameter.
    ''' </summary>
    Private m_intCellWidth = 65

    ''' <summary>
    ''' Basic overload: no right-aligned end columns and no widened or narrowed column, unless an
    ''' earlier call on this instance set those fields.
    ''' </summary>
    Public Sub PrintDatatable(ByVal Title1 As String, ByVal subHeading1 As String, ByVal subHeading2 As String, ByVal subHeading3 As String, ByVal Landscape As Boolean, ByVal includeCurrentDate As Boolean)
        If PrinterSettings.InstalledPrinters.Count <= 0 Then
            Dim sMsg As String = "No installed printers found"
            MsgBox(sMsg, vbOKOnly, "Printer Settings")
            Return
        End If
        ' Commits pending edits and removes rows marked Deleted, so Rows.Count and the Rows(lp)
        ' lookups during printing only see live rows.
        SourceTable.AcceptChanges()
        m_Title = Title1
        m_subHeadingA = subHeading1
        m_subHeadingB = subHeading2
        m_subHeadingC = subHeading3
        m_IncludeDate = includeCurrentDate
        m_Landscape = Landscape
        printGrid()
    End Sub
    ''' <summary>
    ''' Same as the basic overload, plus right-alignment of the last visible column in the header
    ''' and in every row.
    ''' </summary>
    Public Sub PrintDatatable(ByVal Title1 As String, ByVal subHeading1 As String, ByVal subHeading2 As String, ByVal subHeading3 As String, ByVal Landscape As Boolean, ByVal includeCurrentDate As Boolean, ByVal rightAlignEndColumn As Boolean)
        If PrinterSettings.InstalledPrinters.Count <= 0 Then
            Dim sMsg As String = "No installed printers found"
            MsgBox(sMsg, vbOKOnly, "Printer Settings")
            Return
        End If
        SourceTable.AcceptChanges()
        m_Title = Title1
        m_subHeadingA = subHeading1
        m_subHeadingB = subHeading2
        m_subHeadingC = subHeading3
        m_IncludeDate = includeCurrentDate
        m_Landscape = Landscape
        m_rightAlignEndColumn = rightAlignEndColumn
        printGrid()
    End Sub
    ''' <summary>
    ''' Right-aligns rightAlignEndColumns visible columns ending just before the last one, and
    ''' widens the fixed-type cells to 75.
    ''' </summary>
    Public Sub PrintDatatable(ByVal Title1 As String, ByVal subHeading1 As String, ByVal subHeading2 As String, ByVal subHeading3 As String, ByVal Landscape As Boolean, ByVal includeCurrentDate As Boolean, ByVal rightAlignEndColumns As Integer)
        If PrinterSettings.InstalledPrinters.Count <= 0 Then
            Dim sMsg As String = "No installed printers found"
            MsgBox(sMsg, vbOKOnly, "Printer Settings")
            Return
        End If
        SourceTable.AcceptChanges()
        m_Title = Title1
        m_subHeadingA = subHeading1
        m_subHeadingB = subHeading2
        m_subHeadingC = subHeading3
        m_IncludeDate = includeCurrentDate
        m_Landscape = Landscape
        m_RightAlignEndColumnsInt = rightAlignEndColumns
        m_RightAlignEndColumnsIntHrds = rightAlignEndColumns 'Must use different variable for header than one used for dataRows
        ' Set before printGrid runs, but getAdjustedCellWidth can still raise it to 100 or 110 on
        ' each page.
        m_intCellWidth = 75
        printGrid()
    End Sub

    ''' <summary>
    ''' MaxCol and MinCol are visible-column positions counted from 0. A string column at MaxCol
    ''' gets 1.5 times the shared string width and one at MinCol gets half of it. These positions
    ''' have no effect on non-string columns.
    ''' </summary>
    Public Sub PrintDatatable(ByVal Title1 As String, ByVal subHeading1 As String, ByVal subHeading2 As String, ByVal subHeading3 As String, ByVal Landscape As Boolean, ByVal includeCurrentDate As Boolean, ByVal MaxCol As Integer, ByVal MinCol As Integer)
        If PrinterSettings.InstalledPrinters.Count <= 0 Then
            Dim sMsg As String = "No installed printers found"
            MsgBox(sMsg, vbOKOnly, "Printer Settings")
            Return
        End If
        SourceTable.AcceptChanges()
        m_Title = Title1
        m_subHeadingA = subHeading1
        m_subHeadingB = subHeading2
        m_subHeadingC = subHeading3
        m_IncludeDate = includeCurrentDate
        m_Landscape = Landscape
        m_maxCol = MaxCol
        m_MinCol = MinCol
        printGrid()
    End Sub
    ''' <summary>
    ''' The preview renders the document once for display, and choosing OK calls Print, which
    ''' renders it again for the printer. BeginPrint fires before each run, which is why the
    ''' counters are reset there and not in PrintDatatable.
    ''' </summary>
    Private Sub printGrid()

        Dim myPrintDocument As New System.Drawing.Printing.PrintDocument 'Create print Document
        myPrintDocument.DefaultPageSettings.Landscape = m_Landscape
        myPrintDocument.DocumentName = m_Title
        AddHandler myPrintDocument.PrintPage, AddressOf Me.LinesToPrint_PrintPage
        AddHandler myPrintDocument.BeginPrint, AddressOf Me.BeginPrint
        Dim oPrintPreview As New VR.PrintPreview.EnhancedPrintPreviewDialog
        oPrintPreview.Document = myPrintDocument
        ' Sizes the dialog to 65% of the primary screen and shows the page at 100% zoom.
        oPrintPreview.Width = Screen.PrimaryScreen.Bounds.Width * 0.65
        oPrintPreview.Height = Screen.PrimaryScreen.Bounds.Height * 0.65
        oPrintPreview.PrintPreviewControl.Zoom = 1
        Dim result As DialogResult = oPrintPreview.ShowDialog()
        If result = DialogResult.OK Then
            myPrintDocument.Print()
        End If
        oPrintPreview.Dispose()
        myPrintDocument.Dispose()
    End Sub

    ''' <summary>
    ''' Without this reset, the printer run would start with lp already at Rows.Count, draw no rows,
    ''' and continue the page numbering from the preview.
    ''' </summary>
    Private Sub BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
        lp = 0      'Reset Current Datatable Line
        pc = 0      'Reset Page Count
        pt = 0      'Reset Total Pages
    End Sub

    ''' <summary>
    ''' Draws one page: the full title block on the first page or a continuation line on later
    ''' pages, then the column-name row, then as many data rows as fit, advancing lp. It sets
    ''' HasMorePages while rows remain and adds the standard footer.
    ''' </summary>
    Private Sub LinesToPrint_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Try
            Dim printFont As New Font("Arial", 7)
            Dim printFontbold As New Font("Arial", 7, FontStyle.Bold)
            Dim fontContinuation As Font = New System.Drawing.Font("Arial", 8)

            'Creates Fonts
            Dim fontTitle As System.Drawing.Font = New System.Drawing.Font("Arial", 14, System.Drawing.FontStyle.Regular)
            Dim printFontHead As New Font("Arial", 10, FontStyle.Regular)

            'Determine Font Height & Set Margins
            Dim FontHtCd2 As Single = printFont.GetHeight(e.Graphics)
            Dim fontHeightTitle As Single = fontTitle.GetHeight(e.Graphics)


            Dim singleFmt As New StringFormat
            Dim singleFmtFarRight As New StringFormat 'Right aligns the single value (greater than date field size) with single leading space to prevent overflow above or to bottom grid line
            Dim singleFmtCntr As New StringFormat


            'Align Date, decimal and int to the right
            singleFmtCntr.Alignment = StringAlignment.Center
            singleFmtFarRight.Alignment = StringAlignment.Far

            ' Width of each string column: the margin width minus the fixed-type columns, shared
            ' among the remaining columns. The call may also change m_intCellWidth, which the
            ' fixed-type cells use.
            Dim intcellWidth As Integer = getAdjustedCellWidth(e.MarginBounds.Right - e.MarginBounds.Left, m_intCellWidth)
            ' Position of the last visible column in the 0-based bln counter used below.
            Dim intColCount As Integer = getColCount() - 1

            ' Row pitch. Each row takes two font heights, so rows are double-spaced.
            Dim topMarginCd2 As Single = FontHtCd2 * 2
            Dim STPcd2 As Single = 0
            ' Kept clear above MarginBounds.Bottom when counting how many rows fit.
            Dim bottomMargin As Single = 30
            Dim leftMargin As Single = e.MarginBounds.Left
            Dim topMargin As Single = e.MarginBounds.Top


            Dim cd2MarginBounds As New RectangleF(leftMargin, topMargin, intcellWidth, FontHtCd2)

            ' pc is 0 only on the first page of a run, which gets the full title block. Later
            ' pages get a one-line continuation header.
            If (pc = 0) Then

                'Print Header
                Dim rightAlign As Single = (e.MarginBounds.Right - e.MarginBounds.Left) / 2
                rightAlign += (e.MarginBounds.Left)
                Dim rightAlignTitle As Single = rightAlign + 110
                Dim blnIncludeDate As Boolean = m_IncludeDate
                Dim logo() As Byte = AttributeCache.CompanyLogo ' returns byte array or nothing
                ' When CompanyLogo returns Nothing, no image is drawn, but the same vertical space
                ' is still reserved below.
                If logo IsNot Nothing Then
                    Dim mstream As New System.IO.MemoryStream(logo)
                    mstream.Position = 0
                    Dim img As Image = Image.FromStream(mstream)
                    e.Graphics.DrawImage(img, rightAlignTitle, topMargin - FontHtCd2, img.Width, img.Height)
                    img.Dispose()
                    mstream.Dispose()
                End If
                topMargin += fontHeightTitle
                e.Graphics.DrawString(m_Title, fontTitle, Brushes.Black, leftMargin, topMargin)
                topMargin += fontHeightTitle
                topMargin += fontHeightTitle
                topMargin += fontHeightTitle 'creat room for logo above and one blank line space
                topMargin += FontHtCd2
                ' The date goes at the right of the last non-empty subheading when the page is
                ' landscape. For subheadings B and C, it also goes there when that subheading is
                ' under 50 characters. Clearing m_IncludeDate marks the date as drawn so it is not
                ' repeated, and the flag is restored after this block.
                If m_subHeadingA <> "" Then
                    e.Graphics.DrawString(m_subHeadingA, printFontHead, Brushes.Black, leftMargin, topMargin)
                    If m_subHeadingB = "" And m_subHeadingC = "" Then 'Thats the end of subheadings, Add date
                        If m_IncludeDate = True And m_Landscape = True Then
                            m_IncludeDate = False
                            e.Graphics.DrawString("Date: " & Now.ToString(settings.getDisplayDateformat), printFontHead, Brushes.Black, rightAlign, topMargin)
                        End If
                    End If

                    topMargin += fontHeightTitle
                    topMargin += FontHtCd2
                End If
                If m_subHeadingB <> "" Then
                    e.Graphics.DrawString(m_subHeadingB, printFont, Brushes.Black, leftMargin, topMargin)
                    If m_subHeadingC = "" Then 'Thats the end of subheadings, Add date
                        If m_IncludeDate = True And m_Landscape = True Then
                            m_IncludeDate = False
                            e.Graphics.DrawString("Date: " & Now.ToString(settings.getDisplayDateformat), printFont, Brushes.Black, rightAlign, topMargin)
                        ElseIf m_IncludeDate = True And m_subHeadingB.Length < 50 Then
                            m_IncludeDate = False
                            e.Graphics.DrawString("Date: " & Now.ToString(settings.getDisplayDateformat), printFont, Brushes.Black, rightAlign, topMargin)
                        End If
                    End If
                    topMargin += FontHtCd2
                    topMargin += FontHtCd2
                End If
                If m_subHeadingC <> "" Then
                    e.Graphics.DrawString(m_subHeadingC, printFont, Brushes.Black, leftMargin, topMargin)
                    If m_IncludeDate = True And m_Landscape = True Then
                        m_IncludeDate = False
                        e.Graphics.DrawString("Date: " & Now.ToString(settings.getDisplayDateformat), printFont, Brushes.Black, rightAlign, topMargin)
                    ElseIf m_IncludeDate = True And m_subHeadingC.Length < 50 Then
                        m_IncludeDate = False
                        e.Graphics.DrawString("Date: " & Now.ToString(settings.getDisplayDateformat), printFont, Brushes.Black, rightAlign, topMargin)
                    End If
                    topMargin += FontHtCd2
                    topMargin += FontHtCd2
                End If
                ' Still set when no subheading took the date, for example in portrait with only
                ' subheading A, or when the last subheading has 50 or more characters. The date
                ' then gets its own line at the left.
                If m_IncludeDate = True Then
                    e.Graphics.DrawString("Date: " & Now.ToString(settings.getDisplayDateformat), printFont, Brushes.Black, leftMargin, topMargin)
                    topMargin += FontHtCd2
                    topMargin += FontHtCd2
                End If
                ' Restores the caller's choice, since the flag was cleared only to track this
                ' page's date, and the next preview or print run starts again from page one.
                m_IncludeDate = blnIncludeDate


                'Print Dividing Line
                Dim point1 As New Point(e.MarginBounds.Left, CInt(topMargin))
                Dim point2 As New Point(e.MarginBounds.Right, CInt(topMargin))
                e.Graphics.DrawLine(System.Drawing.Pens.Black, point1, point2)
                topMargin += FontHtCd2
            Else
                ' Continuation pages repeat the title with subheading A, or with B in the smaller
                ' font when A is empty.
                topMargin += FontHtCd2
                If m_subHeadingA.Length > 0 Then
                    e.Graphics.DrawString("Continuation: " & m_Title & ": " & m_subHeadingA, fontContinuation, Brushes.Black, leftMargin, topMargin)
                Else
                    e.Graphics.DrawString("Continuation: " & m_Title & ": " & m_subHeadingB, printFont, Brushes.Black, leftMargin, topMargin)
                End If
                topMargin += fontHeightTitle
                topMargin += FontHtCd2

                Dim point1 As New Point(e.MarginBounds.Left, CInt(topMargin))
                Dim point2 As New Point(e.MarginBounds.Right, CInt(topMargin))
                ' A 3-unit dark grey rule marks continuation pages, unlike the thin black rule on
                ' the first page.
                Dim p As New Pen(System.Drawing.Color.DarkGray, 3)
                e.Graphics.DrawLine(p, point1, point2)
                p.Dispose()
                topMargin += fontHeightTitle
                topMargin += fontHeightTitle
            End If

            ' make a RectangleF object, first calculate the single header
            cd2MarginBounds.Y = topMargin
            cd2MarginBounds.X = leftMargin
            ' Where data rows start on a continuation page: the top margin plus the continuation
            ' spacing (two font heights and three title heights) plus one row pitch for the
            ' column-name row. The page total uses this together with the first page's row start.
            Dim topMarginTwo As Decimal = e.MarginBounds.Top + FontHtCd2 + fontHeightTitle + FontHtCd2 + (fontHeightTitle * 2) + topMarginCd2


            ' bln counts only visible columns, so it falls behind i when hidden columns come
            ' first.
            Dim bln As Integer
            ' Saved because the end-column branch below counts the field down. It is restored
            ' after the loop so every page's header starts from the same count.
            Dim intHdrsAlignEndColumns As Integer = m_RightAlignEndColumnsIntHrds
            For i As Integer = 0 To SourceTable.Columns.Count - 1
                If SourceTable.Columns(i).ColumnMapping <> MappingType.Hidden Then
                    ' With the Boolean option, the last visible column is right-aligned. Decimal
                    ' and Int32 columns use the fixed width and other types use the string width.
                    If bln = intColCount And m_rightAlignEndColumn = True Then
                        'rightAlign next to last column (and last)
                        cd2MarginBounds.Width = intcellWidth
                        If SourceTable.Columns(i).DataType.ToString = "System.Decimal" OrElse SourceTable.Columns(i).DataType.ToString = "System.Int32" Then 'decimal amount
                            cd2MarginBounds.Width = m_intCellWidth
                        End If
                        cd2MarginBounds.X = leftMargin
                        e.Graphics.DrawString(Strings2.setMiddleSpace(SourceTable.Columns(i).ColumnName), printFontbold, Brushes.Black, cd2MarginBounds, singleFmtFarRight)
                        leftMargin += cd2MarginBounds.Width
                    ElseIf bln = intColCount - m_RightAlignEndColumnsIntHrds And m_RightAlignEndColumnsIntHrds > 0 Then
                        'rightAlign next to last column (and last)
                        cd2MarginBounds.Width = intcellWidth
                        If SourceTable.Columns(i).DataType.ToString = "System.Decimal" OrElse SourceTable.Columns(i).DataType.ToString = "System.Int32" Then 'decimal amount
                            cd2MarginBounds.Width = m_intCellWidth
                        End If
                        cd2MarginBounds.X = leftMargin
                        e.Graphics.DrawString(Strings2.setMiddleSpace(SourceTable.Columns(i).ColumnName), printFontbold, Brushes.Black, cd2MarginBounds, singleFmtFarRight)
                        leftMargin += cd2MarginBounds.Width
                        ' Counting down moves the matching position right by one each time. With a
                        ' count of 2 and a last position of 5, positions 3 and then 4 match, and
                        ' the count reaches 0 before position 5, which then falls through to the
                        ' type branches.
                        If m_RightAlignEndColumnsIntHrds > 0 Then
                            m_RightAlignEndColumnsIntHrds -= 1
                        End If
                    ElseIf SourceTable.Columns(i).DataType.ToString = "System.Int32" Then 'int amount, align right
                        cd2MarginBounds.X = leftMargin
                        cd2MarginBounds.Width = m_intCellWidth
                        ' Int32 column names are centred, except in the table's first column by
                        ' raw index i, hidden or not, which stays left-aligned.
                        If i > 0 Then
                            e.Graphics.DrawString(Strings2.setMiddleSpace(SourceTable.Columns(i).ColumnName), printFontbold, Brushes.Black, cd2MarginBounds, singleFmtCntr)
                        Else
                            e.Graphics.DrawString(Strings2.setMiddleSpace(SourceTable.Columns(i).ColumnName), printFontbold, Brushes.Black, cd2MarginBounds, singleFmt)
                        End If

                        leftMargin += m_intCellWidth
                    ElseIf SourceTable.Columns(i).DataType.ToString = "System.DateTime" Then 'date
                        cd2MarginBounds.X = leftMargin
                        cd2MarginBounds.Width = m_intCellWidth
                        e.Graphics.DrawString(Strings2.setMiddleSpace(SourceTable.Columns(i).ColumnName), printFontbold, Brushes.Black, cd2MarginBounds, singleFmt)
                        leftMargin += m_intCellWidth
                    ElseIf SourceTable.Columns(i).DataType.ToString = "System.Decimal" Then 'decimal amount
                        cd2MarginBounds.X = leftMargin
                        cd2MarginBounds.Width = m_intCellWidth
                        e.Graphics.DrawString(Strings2.setMiddleSpace(SourceTable.Columns(i).ColumnName), printFontbold, Brushes.Black, cd2MarginBounds, singleFmt)
                        leftMargin += m_intCellWidth
                    ElseIf SourceTable.Columns(i).DataType.ToString = "System.Boolean" Then 'checkbox
                        cd2MarginBounds.X = leftMargin
                        cd2MarginBounds.Width = m_intCellWidth
                        e.Graphics.DrawString(Strings2.setMiddleSpace(SourceTable.Columns(i).ColumnName), printFontbold, Brushes.Black, cd2MarginBounds, singleFmtCntr)
                        leftMargin += m_intCellWidth
                    Else 'string --> align left
                        ' String columns share the computed width, scaled up or down at the MaxCol
                        ' and MinCol positions.
                        Dim cellWidth As Single = intcellWidth
                        If bln = m_maxCol Then
                            cellWidth = intcellWidth * 1.5
                        ElseIf bln = m_MinCol Then
                            cellWidth = intcellWidth * 0.5
                        End If
                        cd2MarginBounds.X = leftMargin
                        cd2MarginBounds.Width = cellWidth
                        e.Graphics.DrawString(Strings2.setMiddleSpace(SourceTable.Columns(i).ColumnName), printFontbold, Brushes.Black, cd2MarginBounds, singleFmt)
                        leftMargin += cellWidth
                    End If
                    bln += 1
                End If
            Next
            m_RightAlignEndColumnsIntHrds = intHdrsAlignEndColumns 'reset to top value
            ' Leaves one row pitch below the column names before the first data row.
            topMargin += topMarginCd2
            leftMargin = e.MarginBounds.Left

            ' Rows that fit below the header. If 720 units remain after the 30-unit reserve and
            ' the pitch is 22, then 720 / 22 = 32.7, which truncates to 32 rows.
            Dim LinesPerPage As Integer = Fix((e.MarginBounds.Bottom - topMargin - bottomMargin) / topMarginCd2)
            Dim lc As Integer = 0
            Dim cd2Rectf As New RectangleF(leftMargin, topMargin, intcellWidth, FontHtCd2)

            ' The page total is worked out once per run, on the first page drawn, from the first-page
            ' header height. BeginPrint resets it.
            If pt = 0 Then
                pt = PrintFunctions.getPagePTCountWithDifferentLengths(SourceTable.Rows.Count, _
                                              topMarginCd2, _
                                              STPcd2, _
                                              bottomMargin, _
                                              topMargin, _
                                              e.MarginBounds.Bottom, _
                                              topMarginTwo)

            End If

            ' Same save-and-restore as for the header, but done per row, since each row's loop
            ' counts the field down.
            Dim intLeftAlignEndColumnsInt = m_RightAlignEndColumnsInt
            While lc < LinesPerPage
                m_RightAlignEndColumnsInt = intLeftAlignEndColumnsInt 'reset to top value
                ' lp persists across pages, so a page stops early once the last row has been
                ' drawn.
                If lp = SourceTable.Rows.Count Then
                    Exit While
                End If
                bln = 0
                cd2Rectf.X = leftMargin
                cd2Rectf.Y = topMargin
                cd2Rectf.Width = intcellWidth
                For i As Integer = 0 To SourceTable.Columns.Count - 1

                    If SourceTable.Columns(i).ColumnMapping <> MappingType.Hidden Then
                        ' Ellipsis trimming is on for every column except the table's last by raw
                        ' index, so the final cell is not shortened with an ellipsis.
                        If i < SourceTable.Columns.Count - 1 Then
                            singleFmt.Trimming = StringTrimming.EllipsisCharacter
                        Else
                            singleFmt.Trimming = StringTrimming.None
                        End If
                        ' Data cells choose their branch from the runtime type of the value, not
                        ' the column's DataType. A DBNull value fails every numeric and date test,
                        ' reaches a string branch, and prints as empty text.
                        If bln = intColCount And m_rightAlignEndColumn = True Then
                            'rightAlign next to last column (and last)
                            If SourceTable.Rows(lp)(i).GetType.ToString = "System.Decimal" Then
                                cd2Rectf.Width = m_intCellWidth
                                e.Graphics.DrawString(Convert.ToDecimal(SourceTable.Rows(lp)(i)).ToString("N2"), printFont, Brushes.Black, cd2Rectf, singleFmtFarRight)
                            ElseIf SourceTable.Rows(lp)(i).GetType.ToString = "System.Int32" Then
                                cd2Rectf.Width = m_intCellWidth
                                e.Graphics.DrawString(Convert.ToDecimal(SourceTable.Rows(lp)(i)).ToString("N0"), printFont, Brushes.Black, cd2Rectf, singleFmtFarRight)
                            Else
                                cd2Rectf.Width = intcellWidth
                                e.Graphics.DrawString(If(IsDBNull(SourceTable.Rows(lp)(i)), "", CType(SourceTable.Rows(lp)(i), String)), printFont, Brushes.Black, cd2Rectf, singleFmtFarRight)
                            End If
                        ElseIf bln = intColCount - m_RightAlignEndColumnsInt And m_RightAlignEndColumnsInt > 0 Then
                            If SourceTable.Rows(lp)(i).GetType.ToString = "System.Decimal" Then
                                cd2Rectf.Width = m_intCellWidth
                                e.Graphics.DrawString(Convert.ToDecimal(SourceTable.Rows(lp)(i)).ToString("N2"), printFont, Brushes.Black, cd2Rectf, singleFmtFarRight)
                            ElseIf SourceTable.Rows(lp)(i).GetType.ToString = "System.Int32" Then
                                cd2Rectf.Width = m_intCellWidth
                                e.Graphics.DrawString(Convert.ToDecimal(SourceTable.Rows(lp)(i)).ToString("N0"), printFont, Brushes.Black, cd2Rectf, singleFmtFarRight)
                            Else
                                cd2Rectf.Width = intcellWidth
                                e.Graphics.DrawString(If(IsDBNull(SourceTable.Rows(lp)(i)), "", CType(SourceTable.Rows(lp)(i), String)), printFont, Brushes.Black, cd2Rectf, singleFmtFarRight)
                            End If
                            If m_RightAlignEndColumnsInt > 0 Then
                                m_RightAlignEndColumnsInt -= 1
                            End If
                        ElseIf SourceTable.Rows(lp)(i).GetType.ToString = "System.DateTime" Then
                            cd2Rectf.Width = m_intCellWidth
                            ' The date is turned into text and parsed back, then shown as a short
                            ' date in the current culture.
                            e.Graphics.DrawString((DateTime.Parse(CStr(SourceTable.Rows(lp)(i))).ToShortDateString()), printFont, Brushes.Black, cd2Rectf, singleFmt)
                        ElseIf SourceTable.Rows(lp)(i).GetType.ToString = "System.Decimal" Then
                            cd2Rectf.Width = m_intCellWidth
                            e.Graphics.DrawString((Convert.ToDecimal(SourceTable.Rows(lp)(i)).ToString("N2")), printFont, Brushes.Black, cd2Rectf, singleFmt)
                        ElseIf SourceTable.Rows(lp)(i).GetType.ToString = "System.Int32" Then
                            cd2Rectf.Width = m_intCellWidth
                            ' The column at raw index 0 prints the integer as plain left-aligned
                            ' text, without the N0 thousands separators used elsewhere.
                            If i > 0 Then
                                e.Graphics.DrawString(Convert.ToDecimal(SourceTable.Rows(lp)(i)).ToString("N0"), printFont, Brushes.Black, cd2Rectf, singleFmtCntr)
                            Else
                                e.Graphics.DrawString(CType(SourceTable.Rows(lp)(i), String), printFont, Brushes.Black, cd2Rectf, singleFmt)
                            End If

                        ElseIf SourceTable.Rows(lp)(i).GetType.ToString = "System.Boolean" Then
                            cd2Rectf.Width = m_intCellWidth
                            e.Graphics.DrawString((CType(SourceTable.Rows(lp)(i), String)), printFont, Brushes.Black, cd2Rectf, singleFmtCntr)
                        Else
                            Dim cellWidth As Single = intcellWidth
                            If bln = m_maxCol Then
                                cellWidth = intcellWidth * 1.5
                            ElseIf bln = m_MinCol Then
                                cellWidth = intcellWidth * 0.5
                            End If
                            cd2Rectf.Width = cellWidth
                            e.Graphics.DrawString((SourceTable.Rows(lp)(i).ToString), printFont, Brushes.Black, cd2Rectf, singleFmt)
                        End If
                        ' Each cell starts where the previous cell ended, so the widths chosen
                        ' above fix the column positions. These positions match the header row
                        ' only when each value's type matches its column's DataType.
                        cd2Rectf.X = cd2Rectf.X + cd2Rectf.Width
                        bln += 1
                    End If
                Next
                'End cd2
                topMargin += topMarginCd2
                leftMargin = e.MarginBounds.Left
                lc += 1
                lp += 1
            End While
            'End lp
            If lp < SourceTable.Rows.Count Then
                e.HasMorePages = True
            Else
                e.HasMorePages = False
            End If

            ' Incremented before the footer so the footer gets a 1-based page number. A non-zero
            ' pc also switches the following pages to the continuation header.
            pc += 1
            PrintFunctions.printStandardFooter(pc, pt, e)
            printFont.Dispose()
            printFontbold.Dispose()
            fontContinuation.Dispose()
            fontTitle.Dispose()
            printFontHead.Dispose()
            singleFmt.Dispose()
            singleFmtFarRight.Dispose()
            singleFmtCntr.Dispose()

        Catch ex As Exception
            ' Exceptions are logged and not rethrown, so a failing page does not raise out of the
            ' preview or Print call.
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToPrint(m_Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Counts visible Int32, DateTime, Decimal and Boolean columns, which are the ones drawn at the
    ''' fixed m_intCellWidth.
    ''' </summary>
    Private Function getIntegerColumnCount() As Integer
        Dim Integercount As Integer = 0
        For c1 As Integer = 0 To SourceTable.Columns.Count - 1  'gets integer columns as these are right aligned
            If SourceTable.Columns(c1).ColumnMapping <> MappingType.Hidden Then
                If SourceTable.Columns(c1).DataType.ToString = "System.Int32" Then 'int amount, align right
                    Integercount += 1
                ElseIf SourceTable.Columns(c1).DataType.ToString = "System.DateTime" OrElse SourceTable.Columns(c1).DataType.ToString = "System.Decimal" Then 'date
                    Integercount += 1
                ElseIf SourceTable.Columns(c1).DataType.ToString = "System.Boolean" Then 'checkbox
                    Integercount += 1
                End If
            End If
        Next
        Return Integercount
    End Function
    ''' <summary>
    ''' Returns the width for each string column. Small grids get wider fixed cells: at most 2 fixed
    ''' among at most 4 visible gives 100, and exactly 4 fixed among at most 5 visible gives 110.
    ''' Because the parameter is ByRef, the new value is written back to the caller's field.
    ''' Example: width 750 with 3 fixed of 6 visible at 65 gives 750 - 195 = 555, split over 3
    ''' columns as 185.
    ''' </summary>
    Private Function getAdjustedCellWidth(ByVal pw As Single, ByRef intCellWidth As Integer) As Decimal
        'intcellwidth is the number of characters width not actual cellwidth - last column is open for more width
        Dim cc As Integer = getIntegerColumnCount()
        Dim Tc As Integer = 0
        For c1 As Integer = 0 To SourceTable.Columns.Count - 1
            If SourceTable.Columns(c1).ColumnMapping <> MappingType.Hidden Then
                Tc += 1
            End If
        Next
        If cc <= 2 And Tc <= 4 Then
            intCellWidth = 100
        End If
        If cc = 4 And Tc <= 5 Then
            intCellWidth = 110
        End If

        pw -= intCellWidth * cc
        Tc -= cc
        ' Guards the division when every visible column is fixed-type, or when no column is
        ' visible.
        If Tc = 0 Then Tc = 1
        Dim dc As Single = CDec(pw) / Tc
        Return dc

    End Function

    ''' <summary>
    ''' Number of visible columns; the PrintPage handler subtracts 1 to get the last position.
    ''' </summary>
    Private Function getColCount() As Integer
        Dim c As Integer = 0
        For c1 As Integer = 0 To SourceTable.Columns.Count - 1
            If SourceTable.Columns(c1).ColumnMapping <> MappingType.Hidden Then
                c += 1
            End If
        Next
        Return c
    End Function

End Class
