' Renders the trial balance page's profit and loss statement and balance sheet onto printed pages,
' one PrintPage event at a time, and routes the PDF button to the matching export routine. Both
' page handlers draw the same title block (an optional centred logo, the account name, the report
' title, the as-of date and a rule). Each then draws a Category, Debit and Credit grid from
' dtPreview, resuming at _currentRow and advancing it row by row. _currentRow, _pageCount and
' _pageTotal are class state shared across page events, so they must hold their starting values
' before the first page prints; nothing here resets them. Option Compare Text makes every = string
' test in this file case-insensitive, including the row tags, column names and m_rptType.
Option Compare Text

Imports valrevio.pelrirex
Imports valrevio.mireto
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Printing
Imports valrevio.PrintFunctions

Partial Public Class TrialBalancePage
    Inherits Page

    ''' <summary>
    ''' Prints one page of the profit and loss statement per call, and printing raises it again
    ''' while HasMorePages is True. Rows tagged H1, GP, NP or COS are bold. A category beginning
    ''' with lowercase "less" gets an italic name and bold amounts, whatever its tag. The prefix
    ''' test uses String.StartsWith, which Option Compare Text does not govern, so "Less" at the
    ''' start does not match.
    ''' </summary>
    Private Sub PrintPageTrialPRFTL(sender As Object, e As PrintPageEventArgs)
        Try
            Dim fntLargeTitle As New System.Drawing.Font("Arial", 12, FontStyle.Bold)
            Dim fntTitle As New System.Drawing.Font("Arial", 10)
            Dim fntFooter As New System.Drawing.Font("Arial", 8)
            Dim fnt9 As New System.Drawing.Font("Arial", 8)
            Dim fnt9i As New System.Drawing.Font("Arial", 8, FontStyle.Italic)
            Dim fnt9b As New System.Drawing.Font("Arial", 8, FontStyle.Bold)
            Dim fnt10 As New System.Drawing.Font("Arial", 8)
            ' nLeft and y are the drawing cursor; y only moves down the page as each block is
            ' drawn.
            Dim nLeft As Single = e.MarginBounds.Left
            Dim y As Single = e.MarginBounds.Top
            Dim ft9h As Single = fnt9.GetHeight(e.Graphics)
            Dim ft8h As Single = fntFooter.GetHeight(e.Graphics)
            Dim ft10h As Single = fntTitle.GetHeight(e.Graphics)
            Dim ftLargeTitleHt As Single = fntLargeTitle.GetHeight(e.Graphics)
            ' bf is space kept clear above the bottom margin, used both when fitting rows and when
            ' deciding on a trailing page.
            Dim bf As Single = 25



            Dim nWidth, nPageColumns, nCount As Integer
            nPageColumns = 3
            nWidth = (e.MarginBounds.Right - e.MarginBounds.Left)
            ' The division yields a fraction that is rounded on assignment to the Integer. A
            ' 650-unit margin width gives 216.67, stored as 217. The grid then uses nWidth+100,
            ' nWidth-50 and nWidth-50 (317, 167 and 167), which sum to 3*nWidth = 651.
            nWidth = (nWidth / nPageColumns)

            ' Each row is two footer-font lines tall. headerht (eight body lines) is only used by
            ' the trailing-page test and by getPagePTCount.
            Dim rowht As Single = ft8h * 2
            Dim headerht As Single = ft9h * 8

            Dim formatCenter As StringFormat = New StringFormat
            ' Only trimming is set here and alignment stays at the near side, so long category
            ' names are left-aligned and cut with an ellipsis inside their column.
            formatCenter.Trimming = StringTrimming.EllipsisCharacter
            Dim formatHCenter As StringFormat = New StringFormat
            formatHCenter.Alignment = StringAlignment.Center
            Dim formatRight As StringFormat = New StringFormat
            formatRight.Alignment = StringAlignment.Far
            Dim pPrintCenter As Single = e.MarginBounds.Left + ((e.MarginBounds.Right - e.MarginBounds.Left) / 2)
            Dim companyLogoHt As Single = 0

            Dim companyLogo() As Byte
            ' The logo bytes are decoded on every page and drawn with the image's own width and
            ' height, centred on pPrintCenter. With no logo, companyLogoHt stays 0 and the account
            ' name starts two body lines below the top margin.
            companyLogo = AttributeCache.CompanyLogo()
            If companyLogo IsNot Nothing Then
                Dim ms As New System.IO.MemoryStream(companyLogo)
                ms.Position = 0
                Dim lgo As System.Drawing.Image
                lgo = System.Drawing.Image.FromStream(ms)
                Dim x_lgo As Single = pPrintCenter - (lgo.Width / 2)
                companyLogoHt = lgo.Height
                e.Graphics.DrawImage(lgo, x_lgo, y, lgo.Width, lgo.Height)
                lgo.Dispose()
                ms.Dispose()
            End If
            y = y + companyLogoHt + (ft9h * 2)

            Dim rectHname As New RectangleF(nLeft, y, nWidth, ft9h)
            Dim rectHName2 As New RectangleF(nLeft, y, e.MarginBounds.Right - e.MarginBounds.Left, ftLargeTitleHt)
            Dim rectHTitle As New RectangleF(nLeft, y, e.MarginBounds.Right - e.MarginBounds.Left, ft10h)

            Dim PrintFrame As Boolean = False
            Dim hdrLine As Boolean = False
            rectHName2.X = nLeft
            rectHName2.Y = y
            ' In the title block, each line advances y by two heights of its own font: account
            ' name, title, date, then the rule.
            e.Graphics.DrawString(My.Settings.AccountName, fntLargeTitle, Brushes.Black, rectHName2, formatHCenter)
            y = y + (ftLargeTitleHt * 2)

            rectHTitle.X = nLeft
            rectHTitle.Y = y
            e.Graphics.DrawString("Profit and Loss Statement", fntTitle, Brushes.Black, rectHTitle, formatHCenter)

            y = y + (ft10h * 2)
            rectHTitle.Y = y
            e.Graphics.DrawString("As of " + tillDate.ToString(settings.getDisplayDateformat), fntTitle, Brushes.Black, rectHTitle, formatHCenter)

            y = y + ft10h

            y = y + ft10h

            Dim point1 As New Point(e.MarginBounds.Left, y) 'This is the X,Y position of your line relative to the top left corner
            Dim point2 As New Point(e.MarginBounds.Right, y) 'This is the X,Y position of your line relative to the top left corner
            Dim pen As New Pen(Brushes.Black, 1)
            ' The rule spans the full margin width; the Single y is converted to the Integer Point
            ' coordinate.
            e.Graphics.DrawLine(pen, point1, point2)
            y = y + (ft9h)
            y = y + ft9h
            ' _pageTotal is recomputed on every page from the total row count and the same layout
            ' numbers, with the row area given as starting two title heights below y. The result
            ' only feeds the footer.
            _pageTotal = getPagePTCount(dtPreview.Rows.Count, rowht, headerht, bf, y + (ft10h * 2), e.MarginBounds.Bottom)

            ' firstRow records where this page began, so the paging test below can tell whether
            ' any row was printed.
            Dim firstRow As Integer = _currentRow
            ' The column header is drawn only while rows remain, so a trailing page after the last
            ' row carries just the title block and footer.
            If _currentRow < dtPreview.Rows.Count Then
                rectHname.Y = y

                rectHname.X = nLeft
                rectHname.Width = nWidth + 100
                e.Graphics.DrawString("Category", fnt9b, Brushes.Black, rectHname, formatCenter)

                rectHname.X = rectHname.X + rectHname.Width
                rectHname.Width = nWidth - 50
                ' The currency symbol heads both amount columns, right-aligned like the amounts
                ' beneath it.
                e.Graphics.DrawString(My.Settings.CurrencySymbol, fnt9, Brushes.Black, rectHname, formatRight)

                rectHname.X = rectHname.X + rectHname.Width
                rectHname.Width = nWidth - 50
                e.Graphics.DrawString(My.Settings.CurrencySymbol, fnt9, Brushes.Black, rectHname, formatRight)
                y = y + rowht
                nLeft = e.MarginBounds.Left
                ' The row count is the number of whole rowht steps that fit between y and bf above
                ' the bottom margin. With Bottom 1050, y 300, bf 25 and rowht 26, (1050-300-25)/26
                ' = 27.9, so Fix gives 27 rows. A result of zero or less runs no iterations.
                For nCount = 0 To Fix((e.MarginBounds.Bottom - y - bf) / rowht) - 1

                    ' This stops mid-page once every row has been printed, leaving y just below
                    ' the last row.
                    If _currentRow = dtPreview.Rows.Count Then
                        Exit For
                    End If
                    rectHname.X = nLeft

                    rectHname.Y = y
                    ' Both flags are reset for each row, so styling never carries over from the
                    ' row above.
                    PrintFrame = False
                    hdrLine = False
                    If dtPreview.Rows(_currentRow)("Tag") = "H1" Then
                        PrintFrame = True
                    ElseIf dtPreview.Rows(_currentRow)("Tag") = "GP" Then
                        PrintFrame = True
                    ElseIf dtPreview.Rows(_currentRow)("Tag") = "NP" Then
                        PrintFrame = True
                    ElseIf dtPreview.Rows(_currentRow)("Tag") = "COS" Then
                        PrintFrame = True
                    Else
                        'Do nothing for now
                    End If
                    ' This check runs after the tag test and overrides it: hdrLine clears
                    ' PrintFrame, so the name is italic and the amounts fall to the bold branch.
                    If dtPreview.Rows(_currentRow)("Category").ToString.StartsWith("less") Then
                        PrintFrame = False
                        hdrLine = True
                    End If
                    ' Columns are placed left to right in dtPreview's own column order. Only
                    ' Category, Debit and Credit are drawn and advance X, so other columns such as
                    ' Tag take no space.
                    For col = 0 To dtPreview.Columns.Count - 1
                        If dtPreview.Columns(col).ColumnName.ToString = "Category" Then
                            rectHname.Width = nWidth + 100
                            If Not PrintFrame And Not hdrLine Then
                                e.Graphics.DrawString(dtPreview.Rows(_currentRow)(col).ToString, fnt9, Brushes.Black, rectHname, formatCenter)
                            ElseIf hdrLine Then
                                e.Graphics.DrawString(dtPreview.Rows(_currentRow)(col).ToString, fnt9i, Brushes.Black, rectHname, formatCenter)
                            Else
                                e.Graphics.DrawString(dtPreview.Rows(_currentRow)(col).ToString, fnt9b, Brushes.Black, rectHname, formatCenter)
                            End If
                            rectHname.X = rectHname.X + rectHname.Width
                        ElseIf dtPreview.Columns(col).ColumnName.ToString = "Debit" Then
                            rectHname.Width = nWidth - 50
                            ' Blank or non-numeric cells print nothing, but X still advances so
                            ' Credit stays aligned. Amounts are formatted with strRoundDec.
                            If IsNumeric(dtPreview.Rows(_currentRow)(col)) Then
                                If Not PrintFrame And Not hdrLine Then
                                    e.Graphics.DrawString(Convert.ToDecimal(dtPreview.Rows(_currentRow)(col)).ToString(strRoundDec), fnt9, Brushes.Black, rectHname, formatRight)
                                Else
                                    e.Graphics.DrawString(Convert.ToDecimal(dtPreview.Rows(_currentRow)(col)).ToString(strRoundDec), fnt9b, Brushes.Black, rectHname, formatRight)
                                End If
                            End If
                            rectHname.X = rectHname.X + rectHname.Width
                        ElseIf dtPreview.Columns(col).ColumnName.ToString = "Credit" Then
                            rectHname.Width = nWidth - 50
                            If IsNumeric(dtPreview.Rows(_currentRow)(col)) Then
                                If Not PrintFrame And Not hdrLine Then
                                    e.Graphics.DrawString(Convert.ToDecimal(dtPreview.Rows(_currentRow)(col)).ToString(strRoundDec), fnt9, Brushes.Black, rectHname, formatRight)
                                Else
                                    e.Graphics.DrawString(Convert.ToDecimal(dtPreview.Rows(_currentRow)(col)).ToString(strRoundDec), fnt9b, Brushes.Black, rectHname, formatRight)
                                End If
                            End If
                            rectHname.X = rectHname.X + rectHname.Width
                        End If
                    Next

                    ' _currentRow advances here, and that is the position the next page event
                    ' resumes from.
                    nLeft = e.MarginBounds.Left
                    y = y + rowht
                    _currentRow = _currentRow + 1
                Next
            End If

            ' After the last row, a page that printed rows requests one more if less than
            ' bf+headerht remains below y.
            If _currentRow < dtPreview.Rows.Count AndAlso _currentRow > firstRow Then
                ' Rows remain and this page made progress, so another page is requested.
                e.HasMorePages = True
            ElseIf _currentRow > firstRow AndAlso (e.MarginBounds.Bottom - y) < (bf + headerht) Then
                ' For example, if y ends at 1000 with Bottom 1050, bf 25 and headerht 104, then 50
                ' < 129 and one more page is requested. On that page firstRow equals _currentRow,
                ' so the Else branch ends the job.
                e.HasMorePages = True
            Else
                ' This is also reached when rows remain but none fitted on this page, and in that
                ' case printing ends.
                e.HasMorePages = False
            End If
            ' _pageCount counts pages already printed, so if it starts at 0 the footer receives 1
            ' on the first page.
            _pageCount = _pageCount + 1
            PrintFunctions.printStandardFooter(_pageCount, _pageTotal, e)
            ' The fonts, pen and string formats created for this page are released before the
            ' handler returns.
            fntLargeTitle.Dispose() : fntTitle.Dispose() : fntFooter.Dispose() : fnt9.Dispose()
            fnt9i.Dispose() : fnt9b.Dispose() : fnt10.Dispose() : pen.Dispose()
            formatCenter.Dispose() : formatHCenter.Dispose() : formatRight.Dispose()


        Catch ex As Exception
            ' Failures are logged and not rethrown. If the failure comes before HasMorePages is
            ' set, it stays False and no further page is requested.
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToPrint(Title), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Prints one page of the balance sheet with the same layout, paging and shared row state as
    ''' PrintPageTrialPRFTL. It differs in the title and in which tags are bold: H1, NETASSETS and
    ''' WORKINGCAPITAL. The lowercase "less" prefix still gives an italic name with bold amounts.
    ''' </summary>
    Private Sub PrintPageTrialBALSH(sender As Object, e As PrintPageEventArgs)
        Try

            Dim fntLargeTitle As New System.Drawing.Font("Arial", 12, FontStyle.Bold)
            Dim fntTitle As New System.Drawing.Font("Arial", 10)
            Dim fntFooter As New System.Drawing.Font("Arial", 8)
            Dim fnt9 As New System.Drawing.Font("Arial", 8)
            Dim fnt9i As New System.Drawing.Font("Arial", 8, FontStyle.Italic)
            Dim fnt9b As New System.Drawing.Font("Arial", 8, FontStyle.Bold)
            Dim fnt10 As New System.Drawing.Font("Arial", 8)
            Dim nLeft As Single = e.MarginBounds.Left
            Dim y As Single = e.MarginBounds.Top
            Dim ft9h As Single = fnt9.GetHeight(e.Graphics)
            Dim ft8h As Single = fntFooter.GetHeight(e.Graphics)
            Dim ft10h As Single = fntTitle.GetHeight(e.Graphics)
            Dim ftLargeTitleHt As Single = fntLargeTitle.GetHeight(e.Graphics)
            Dim bf As Single = 25


            Dim nWidth, nPageColumns, nCount As Integer
            nPageColumns = 3
            nWidth = (e.MarginBounds.Right - e.MarginBounds.Left)
            ' This is the same three-way split as the profit and loss page; Category takes
            ' nWidth+100 and each amount column nWidth-50.
            nWidth = (nWidth / nPageColumns)

            Dim rowht As Single = ft8h * 2
            Dim headerht As Single = ft9h * 8

            Dim formatCenter As StringFormat = New StringFormat
            formatCenter.Trimming = StringTrimming.EllipsisCharacter
            Dim formatHCenter As StringFormat = New StringFormat
            formatHCenter.Alignment = StringAlignment.Center
            Dim formatRight As StringFormat = New StringFormat
            formatRight.Alignment = StringAlignment.Far
            Dim pPrintCenter As Single = e.MarginBounds.Left + ((e.MarginBounds.Right - e.MarginBounds.Left) / 2)
            Dim companyLogoHt As Single = 0

            Dim companyLogo() As Byte
            companyLogo = AttributeCache.CompanyLogo()
            If companyLogo IsNot Nothing Then
                Dim ms As New System.IO.MemoryStream(companyLogo)
                ms.Position = 0
                Dim lgo As System.Drawing.Image
                lgo = System.Drawing.Image.FromStream(ms)
                Dim x_lgo As Single = pPrintCenter - (lgo.Width / 2)
                companyLogoHt = lgo.Height
                e.Graphics.DrawImage(lgo, x_lgo, y, lgo.Width, lgo.Height)
                lgo.Dispose()
                ms.Dispose()
            End If
            ' The grid's starting y depends on the logo height, so a taller logo leaves fewer rows
            ' per page.
            y = y + companyLogoHt + (ft9h * 2)

            Dim rectHname As New RectangleF(nLeft, y, nWidth, ft9h)
            Dim rectHName2 As New RectangleF(nLeft, y, e.MarginBounds.Right - e.MarginBounds.Left, ftLargeTitleHt)
            Dim rectHTitle As New RectangleF(nLeft, y, e.MarginBounds.Right - e.MarginBounds.Left, ft10h)

            Dim PrintFrame As Boolean = False
            Dim hdrLine As Boolean = False
            rectHName2.X = nLeft
            rectHName2.Y = y
            e.Graphics.DrawString(My.Settings.AccountName, fntLargeTitle, Brushes.Black, rectHName2, formatHCenter)
            y = y + (ftLargeTitleHt * 2)

            rectHTitle.X = nLeft
            rectHTitle.Y = y
            e.Graphics.DrawString("Balance Sheet", fntTitle, Brushes.Black, rectHTitle, formatHCenter)

            y = y + (ft10h * 2)
            rectHTitle.Y = y
            e.Graphics.DrawString("As of " + tillDate.ToString(settings.getDisplayDateformat), fntTitle, Brushes.Black, rectHTitle, formatHCenter)

            y = y + ft10h

            y = y + ft10h

            Dim point1 As New Point(e.MarginBounds.Left, y) 'This is the X,Y position of your line relative to the top left corner
            Dim point2 As New Point(e.MarginBounds.Right, y) 'This is the X,Y position of your line relative to the top left corner
            Dim pen As New Pen(Brushes.Black, 1)
            e.Graphics.DrawLine(pen, point1, point2)
            y = y + (ft9h)
            y = y + ft9h
            ' This uses the same page-count inputs as the profit and loss page, so both reports
            ' compute their footer totals alike.
            _pageTotal = getPagePTCount(dtPreview.Rows.Count, rowht, headerht, bf, y + (ft10h * 2), e.MarginBounds.Bottom)
            ' firstRow is compared with _currentRow after the loop to detect whether this page
            ' printed anything.
            Dim firstRow As Integer = _currentRow

            If _currentRow < dtPreview.Rows.Count Then
                rectHname.Y = y

                rectHname.X = nLeft
                rectHname.Width = nWidth + 100
                e.Graphics.DrawString("Category", fnt9b, Brushes.Black, rectHname, formatCenter)

                rectHname.X = rectHname.X + rectHname.Width
                rectHname.Width = nWidth - 50
                e.Graphics.DrawString(My.Settings.CurrencySymbol, fnt9, Brushes.Black, rectHname, formatRight)

                rectHname.X = rectHname.X + rectHname.Width
                rectHname.Width = nWidth - 50
                e.Graphics.DrawString(My.Settings.CurrencySymbol, fnt9, Brushes.Black, rectHname, formatRight)
                y = y + rowht
                nLeft = e.MarginBounds.Left
                ' The fit is the same as the profit and loss page: whole rowht steps between y and
                ' bf above the bottom margin.
                For nCount = 0 To Fix((e.MarginBounds.Bottom - y - bf) / rowht) - 1

                    If _currentRow = dtPreview.Rows.Count Then
                        Exit For
                    End If
                    rectHname.X = nLeft

                    rectHname.Y = y
                    PrintFrame = False
                    hdrLine = False
                    ' Under Option Compare Text the tag tests ignore case, so "netassets" also
                    ' prints bold.
                    If dtPreview.Rows(_currentRow)("Tag") = "H1" Then
                        PrintFrame = True
                    ElseIf dtPreview.Rows(_currentRow)("Tag") = "NETASSETS" Then
                        PrintFrame = True
                    ElseIf dtPreview.Rows(_currentRow)("Tag") = "WORKINGCAPITAL" Then
                        PrintFrame = True
                    Else
                        'Do nothing for now
                    End If
                    If dtPreview.Rows(_currentRow)("Category").ToString.StartsWith("less") Then
                        PrintFrame = False
                        hdrLine = True
                    End If
                    ' Only the three named columns are drawn. Their X order follows dtPreview's
                    ' column order, not the order of these branches.
                    For col = 0 To dtPreview.Columns.Count - 1
                        If dtPreview.Columns(col).ColumnName.ToString = "Category" Then
                            rectHname.Width = nWidth + 100
                            If Not PrintFrame And Not hdrLine Then
                                e.Graphics.DrawString(dtPreview.Rows(_currentRow)(col).ToString, fnt9, Brushes.Black, rectHname, formatCenter)
                            ElseIf hdrLine Then
                                e.Graphics.DrawString(dtPreview.Rows(_currentRow)(col).ToString, fnt9i, Brushes.Black, rectHname, formatCenter)
                            Else
                                e.Graphics.DrawString(dtPreview.Rows(_currentRow)(col).ToString, fnt9b, Brushes.Black, rectHname, formatCenter)
                            End If
                            rectHname.X = rectHname.X + rectHname.Width
                        ElseIf dtPreview.Columns(col).ColumnName.ToString = "Debit" Then
                            rectHname.Width = nWidth - 50
                            If IsNumeric(dtPreview.Rows(_currentRow)(col)) Then
                                If Not PrintFrame And Not hdrLine Then
                                    e.Graphics.DrawString(Convert.ToDecimal(dtPreview.Rows(_currentRow)(col)).ToString(strRoundDec), fnt9, Brushes.Black, rectHname, formatRight)
                                Else
                                    e.Graphics.DrawString(Convert.ToDecimal(dtPreview.Rows(_currentRow)(col)).ToString(strRoundDec), fnt9b, Brushes.Black, rectHname, formatRight)
                                End If
                            End If
                            rectHname.X = rectHname.X + rectHname.Width
                        ElseIf dtPreview.Columns(col).ColumnName.ToString = "Credit" Then
                            rectHname.Width = nWidth - 50
                            ' A cell that fails IsNumeric is skipped without error, so an empty
                            ' Credit prints as blank space.
                            If IsNumeric(dtPreview.Rows(_currentRow)(col)) Then
                                If Not PrintFrame And Not hdrLine Then
                                    e.Graphics.DrawString(Convert.ToDecimal(dtPreview.Rows(_currentRow)(col)).ToString(strRoundDec), fnt9, Brushes.Black, rectHname, formatRight)
                                Else
                                    e.Graphics.DrawString(Convert.ToDecimal(dtPreview.Rows(_currentRow)(col)).ToString(strRoundDec), fnt9b, Brushes.Black, rectHname, formatRight)
                                End If
                            End If
                            rectHname.X = rectHname.X + rectHname.Width
                        End If
                    Next

                    nLeft = e.MarginBounds.Left
                    y = y + rowht
                    ' Advancing _currentRow here is what lets the next PrintPage call continue
                    ' from the following row.
                    _currentRow = _currentRow + 1
                Next
            End If

            ' After the last row, a page that printed rows requests one more if less than
            ' bf+headerht remains below y.
            If _currentRow < dtPreview.Rows.Count AndAlso _currentRow > firstRow Then
                e.HasMorePages = True
            ElseIf _currentRow > firstRow AndAlso (e.MarginBounds.Bottom - y) < (bf + headerht) Then
                ' Even with every row printed, a page that printed rows and left less than
                ' bf+headerht below y asks for one more, mostly empty, page.
                e.HasMorePages = True
            Else
                e.HasMorePages = False
            End If
            ' The page number is incremented before the footer is drawn, so the footer shows this
            ' page's own number.
            _pageCount = _pageCount + 1
            PrintFunctions.printStandardFooter(_pageCount, _pageTotal, e)
            fntLargeTitle.Dispose() : fntTitle.Dispose() : fntFooter.Dispose() : fnt9.Dispose()
            fnt9i.Dispose() : fnt9b.Dispose() : fnt10.Dispose() : pen.Dispose()
            formatCenter.Dispose() : formatHCenter.Dispose() : formatRight.Dispose()


        Catch ex As Exception
            ' As on the profit and loss page, the error is logged with the page Title and printing
            ' continues only if HasMorePages was already True.
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToPrint(Title), ex, False)
        End Try
    End Sub


    ''' <summary>
    ''' Exports the current report to PDF. If filepath no longer names an existing directory, it is
    ''' replaced by filepaths.EndOfYear() and keeps that value afterwards. m_rptType then selects
    ''' trial, prftl or balsh, matched case-insensitively, and any other value exports nothing.
    ''' </summary>
    Private Sub btnCreatePDF_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        If My.Computer.FileSystem.DirectoryExists(filepath) = False Then
            filepath = filepaths.EndOfYear()
        End If
        ' The wait cursor is shown only around the export call and is set back to the arrow once
        ' that call returns.
        Cursor = Cursors.Wait
        If m_rptType = "trial" Then
            trialBalPDF()
        ElseIf m_rptType = "prftl" Then
            ProfitLossPreviewPDF()
        ElseIf m_rptType = "balsh" Then
            BalshPDF()
        End If
        Cursor = Cursors.Arrow

    End Sub

End Class
