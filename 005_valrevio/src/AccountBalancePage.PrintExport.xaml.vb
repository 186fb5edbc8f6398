' Turns the account page's data into output: a sales order status PDF built from m_dtData, a
' printed grid for the selected tab, and an Excel copy for the selected tab. The PDF path draws a
' header box and a customer box, then fills item tables row by row. When a table would run past
' the page bottom, it draws what fits and carries the remaining rows to a new page. It then stamps
' footers on every page and writes the file under a name made unique by GetFileName. Option
' Compare Text makes every string "=" and "<>" here case-insensitive, including the tab-name
' checks and the ItemNumber matching against dtSpec.
Option Compare Text

Imports System.IO
Imports System.Drawing
Imports pelrirex
Imports Obmevel.Drawing
Imports Obmevel.Drawing.Layout
Imports Obmevel.Drawing.Layout.Table
Imports Obmevel.Drawing.Layout.Text
Imports Obmevel.PDF
Imports Obmevel.Drawing.Layout.Image

Partial Public Class AccountBalancePage
    Inherits System.Windows.Controls.Page

#Region " Variables "

#End Region


    ''' <summary>
    ''' Builds the order status PDF and returns True once the file is written, or False if any step
    ''' throws. cmbOrderStatusSelect decides how much goes under each item: index 0 gives plain
    ''' rows, index 1 adds a catalog line with four blank lines, and index 2 adds a catalog line,
    ''' two blank lines and the specification bullets. filePath and m_accountiD are read here, and
    ''' fullPath and lblPDFfilename are set here.
    ''' </summary>
    Private Function OrderStatusPDF() As Boolean
        Try
            getDocPlus()

            Dim doc As New Document

            doc.Options.Compress = True
            doc.Options.Encode = True
            doc.Info.Title = Title
            doc.Info.Author = My.Settings.AccountName
            doc.Info.Creator = My.Settings.AccountName

            ' styles
            Dim tStyleHeader1 As New Obmevel.Drawing.Layout.Style
            tStyleHeader1.Font = New System.Drawing.Font("Arial", 14, FontStyle.Regular)
            tStyleHeader1.Brush = New SolidBrush(Color.Black)
            Dim tStyleHeader2 As New Obmevel.Drawing.Layout.Style
            tStyleHeader2.Font = New System.Drawing.Font("Arial", 9, FontStyle.Regular)
            tStyleHeader2.Brush = New SolidBrush(Color.Black)
            Dim tStyleGen As New Obmevel.Drawing.Layout.Style
            tStyleGen.Font = New System.Drawing.Font("Arial", 7)
            tStyleGen.Brush = New SolidBrush(Color.Black)
            Dim tStyleItalic As New Obmevel.Drawing.Layout.Style
            tStyleItalic.Font = New System.Drawing.Font("Arial", 7, FontStyle.Italic)
            tStyleItalic.Brush = New SolidBrush(Color.Black)
            Dim tStyleWhiteBorders As New Borders
            tStyleWhiteBorders.Left = New Border

            Dim tStyleItalicGray As New Obmevel.Drawing.Layout.Style
            tStyleItalicGray.Font = New System.Drawing.Font("Arial", 7, FontStyle.Italic)
            tStyleItalicGray.Brush = New SolidBrush(Color.Gray)

            Dim tStyleGenFont8 As New Obmevel.Drawing.Layout.Style
            tStyleGenFont8.Font = New System.Drawing.Font("Arial", 7, FontStyle.Regular)
            tStyleGenFont8.Brush = New SolidBrush(Color.Black)

            Dim tStyleGenFont8Med As New Obmevel.Drawing.Layout.Style
            tStyleGenFont8Med.Font = New System.Drawing.Font("Arial", 7, FontStyle.Bold)
            tStyleGenFont8Med.Brush = New SolidBrush(Color.Black)


            ' These are reused for every block. tTable stays Nothing when m_dtData has no rows,
            ' and the final draw step at 412 relies on that.
            Dim tTable As Table = Nothing
            Dim tRow As Row = Nothing
            Dim tCell As Cell = Nothing

            Dim tText As Text = Nothing

            Dim tPage = doc.Pages.AddPage
            tPage.Graphics.Brush = New SolidBrush(Color.FromArgb(250, 250, 250))
            tPage.Graphics.Pen = New Pen(Color.Gray)

            ' title
            Dim docTitle As String = CLabels.SalesOrderStatus
            tPage.Graphics.DrawRoundRect(20, 25, 570, 170, 5, 5)

            tText = New Text
            tText.Interval = 2
            tText.AddContent(docTitle + vbCr, tStyleHeader1)

            'add company logo
            Dim b = AttributeCache.CompanyLogo
            ' The logo is drawn only when the cache holds bytes; the header text is laid out
            ' either way.
            If b IsNot Nothing Then
                Dim ms As New MemoryStream(b)
                ms.Position = 0
                Dim buf As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                tPage.Graphics.DrawImage(buf, 100, 385, 50, buf.Width, buf.Height)
            End If

            tText.AddContent(vbCr, tStyleHeader2)

            tText.AddContent(My.Settings.AccountName + vbCr, tStyleHeader2)
            tText.Style = tStyleGen

            tText.AddContent(Addresses.AddressString(_companyAddressTable, "", _fromAddressIndex, False).Trim + vbCr)
            tText.Width = 570
            tText.Measure(tPage.Graphics)
            tText.Spacings.Bottom = 10

            tText.Left = 30
            tText.Top = 50
            tText.Draw(tPage.Graphics)

            tPage.Graphics.Font = New System.Drawing.Font("Arial", 7)
            tPage.Graphics.Brush = New SolidBrush(Color.Black)

            tPage.Graphics.DrawString(30, 180, "Date:  " + Now.ToString(settings.getDisplayDateformat))

            '------------------
            ' customer details 
            '------------------

            tPage.Graphics.DrawRoundRect(20, 195, 570, 115, 5, 5)

            tText = New Text
            tText.Style = tStyleGen
            tText.Interval = 2
            ' The customer heading carries the account id, so the printed block can be matched to
            ' the account even if the name repeats.
            tText.AddContent("Customer (" & m_accountiD.ToString & ")", tStyleItalic)
            tText.AddContent(vbCr)
            tText.AddContent(Addresses.AddressString(_toAddressTable, txtAccountName.Text, _toAddressIndex, False).Trim & vbCr, tStyleGen)
            tText.Style = tStyleGen
            tText.AddContent(vbCr)

            tText.Spacings.Bottom = 10
            tText.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
            tText.Width = 280
            tText.Measure(tPage.Graphics)
            tText.Left = 30
            tText.Top = 205
            tText.Draw(tPage.Graphics)

            'move order items table on to new page
            Dim isFirstItemsPage As Boolean = True

            ' make new section on page if not sufficient space for next block
            Dim pageBottom As Single = tPage.Height

            '------------------
            ' item details 
            '------------------

            '------------------
            ' Order / Purchase Lines
            '------------------
            Dim isFirstHeader As Boolean = True

            'first search datatable whether there are any contractnumbers
            Dim containsContractNumbers As Boolean = False
            ' Finds out once whether any row has a ContractNo, so every header row and every data
            ' row on every page gets the same number of cells. A single non-empty value is enough
            ' to add the column.
            For rows As Integer = 0 To m_dtData.Rows.Count - 1
                If m_dtData.Rows(rows)("ContractNo").ToString <> "" Then
                    containsContractNumbers = True
                    Exit For
                End If
            Next


            Dim r As Integer = 0

            ' r is also changed inside the loop (see 381), so one row can be processed twice: once
            ' on the page it overflowed and again on the next page.
            For r = 0 To m_dtData.Rows.Count - 1

                ' isFirstHeader is True at the start and again after each page break, so each page
                ' gets its own table with a fresh heading row.
                If isFirstHeader Then
                    ' outer table
                    tTable = New Table
                    tTable.Borders = New Borders(0.5, Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    tTable.CellPaddings = New Paddings(5)
                    tTable.CellBorders = New Borders(0.5, Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    tTable.Left = 20

                    ' The first table starts just under the customer box, which runs from 195 to
                    ' 310. Tables on continuation pages start at 45, below the continuation
                    ' header.
                    If isFirstItemsPage Then
                        tTable.Top = 312.5
                        isFirstItemsPage = False
                    Else
                        tTable.Top = 45
                    End If

                    'heading
                    tRow = tTable.AddRow()

                    tCell = tRow.AddCell
                    tCell.WidthPercentage = 9
                    tCell.BackColor = Color.FromArgb(250, 250, 250)
                    tText = tCell.AddText
                    tText.Style = tStyleGen
                    tText.AddContent("Item")
                    tCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle


                    tCell = tRow.AddCell
                    tCell.WidthPercentage = 12
                    tCell.BackColor = Color.FromArgb(250, 250, 250)
                    tText = tCell.AddText
                    tText.Style = tStyleGen
                    tText.AddContent("Description")
                    tCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    ' Must stay in step with the data cell at 273, or the heading and item columns
                    ' would shift against each other.
                    If containsContractNumbers Then
                        tCell = tRow.AddCell
                        tCell.WidthPercentage = 8
                        tCell.BackColor = Color.FromArgb(250, 250, 250)
                        tText = tCell.AddText
                        tText.Style = tStyleGen
                        tText.AddContent("ContractNo")
                        tCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    End If

                    tCell = tRow.AddCell
                    tCell.WidthPercentage = 5
                    tCell.BackColor = Color.FromArgb(250, 250, 250)
                    tText = tCell.AddText
                    tText.Style = tStyleGen
                    tText.AddContent("On Order")
                    tCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    'qty TU
                    tCell = tRow.AddCell
                    tCell.WidthPercentage = 5
                    tCell.BackColor = Color.FromArgb(250, 250, 250)
                    tText = tCell.AddText
                    tText.Style = tStyleGen
                    tText.AddContent("Unit")
                    tCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    tCell = tRow.AddCell
                    tCell.WidthPercentage = 7
                    tCell.BackColor = Color.FromArgb(250, 250, 250)
                    tText = tCell.AddText
                    tText.Style = tStyleGen
                    tText.AddContent("Required")
                    tCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    tCell = tRow.AddCell
                    tCell.WidthPercentage = 8
                    tCell.BackColor = Color.FromArgb(250, 250, 250)
                    tText = tCell.AddText
                    tText.Style = tStyleGen
                    tText.AddContent("Status")
                    tCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    tCell = tRow.AddCell
                    tCell.WidthPercentage = 9
                    tCell.BackColor = Color.FromArgb(250, 250, 250)
                    tText = tCell.AddText
                    tText.Style = tStyleGen
                    tText.AddContent("Acknowledged")
                    tCell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    isFirstHeader = False
                End If

                'add items
                tRow = tTable.AddRow

                tCell = tRow.AddCell
                tCell.WidthPercentage = 9
                tCell.BackColor = Color.White
                tText = tCell.AddText
                ' The item number is bold whenever catalog or specification lines follow it, so
                ' each item stands out from the extra rows under it.
                If cmbOrderStatusSelect.SelectedIndex = 0 Then
                    tText.Style = tStyleGen
                Else
                    tText.Style = tStyleGenFont8Med
                End If
                tText.AddContent(m_dtData.Rows(r)("ItemNumber").ToString)
                tText.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                tCell = tRow.AddCell
                tCell.WidthPercentage = 12
                tCell.BackColor = Color.White
                tText = tCell.AddText
                tText.Style = tStyleGen
                tText.AddContent(m_dtData.Rows(r)("Description").ToString)
                tText.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                If containsContractNumbers Then
                    tCell = tRow.AddCell
                    tCell.WidthPercentage = 8
                    tCell.BackColor = Color.White
                    tText = tCell.AddText
                    tText.Style = tStyleGen
                    tText.AddContent(m_dtData.Rows(r)("ContractNo").ToString)
                    tText.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
                End If

                tCell = tRow.AddCell
                tCell.WidthPercentage = 5
                tCell.BackColor = Color.White
                tText = tCell.AddText
                tText.Style = tStyleGen
                ' OnOrder must convert to an integer. A DBNull or non-numeric value throws, and
                ' the Catch turns that into a False result with nothing written.
                tText.AddContent(Convert.ToInt32(m_dtData.Rows(r)("OnOrder")).ToString)
                tText.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                tCell = tRow.AddCell
                tCell.WidthPercentage = 5
                tCell.BackColor = Color.White
                tText = tCell.AddText
                tText.Style = tStyleGen
                tText.AddContent(m_dtData.Rows(r)("Unit").ToString)
                tText.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                tCell = tRow.AddCell
                tCell.WidthPercentage = 7
                tCell.BackColor = Color.White
                tText = tCell.AddText
                tText.Style = tStyleGen
                ' Required is parsed from its string form under the current culture. If a value
                ' cannot be parsed, the whole export fails through the Catch.
                tText.AddContent(Date.Parse(m_dtData.Rows(r)("Required").ToString).ToString("d MMM yyyy"))
                tText.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                tCell = tRow.AddCell
                tCell.WidthPercentage = 8
                tCell.BackColor = Color.White
                tText = tCell.AddText
                tText.Style = tStyleGen
                tText.AddContent(m_dtData.Rows(r)("Status").ToString)
                tText.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                tCell = tRow.AddCell
                tCell.WidthPercentage = 9
                tCell.BackColor = Color.White
                tText = tCell.AddText
                tText.Style = tStyleGen
                tText.AddContent(m_dtData.Rows(r)("Acknowledged").ToString)
                tText.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left


                '------------------------
                'add catalog info if chosen
                '------------------------
                If cmbOrderStatusSelect.SelectedIndex > 0 Then
                    'TableRow_catalog
                    tRow = tTable.AddRow

                    ' The catalog row is one full-width cell. Its tText stays current, so the
                    ' blank lines and the specification bullets below are appended into this same
                    ' cell.
                    tCell = tRow.AddCell
                    tCell.WidthPercentage = 100
                    tCell.BackColor = Color.White
                    tText = tCell.AddText
                    tText.Style = tStyleItalicGray
                    tText.AddContent("catalog: ")
                    tText.Style = tStyleGen
                    tText.AddContent(m_dtData.Rows(r)("Catalog").ToString)
                    tText.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                    ' Index 1 leaves four blank lines under the catalog and index 2 leaves two.
                    ' Index 2 then adds bullets and two more blank lines.
                    If cmbOrderStatusSelect.SelectedIndex = 1 Then
                        'add some vertical space for signing
                        tText.AddContent(vbCr)
                        tText.AddContent(vbCr)
                        tText.AddContent(vbCr)
                        tText.AddContent(vbCr)
                    Else
                        'add some vertical space for signing
                        tText.AddContent(vbCr)
                        tText.AddContent(vbCr)
                    End If

                End If

                ' Index 2 is also greater than 0, so the catalog row already exists and tText is
                ' its cell. The bullets therefore sit in the catalog row, not in a row of their
                ' own, which keeps the two-row removal at 385 correct.
                If cmbOrderStatusSelect.SelectedIndex = 2 Then
                    'Add Specification Items
                    Dim dtFiltered As DataTable = dtSpec.Clone

                    ' Clone copies only the schema. Rows whose ItemNumber matches the current
                    ' item, compared case-insensitively, are imported in dtSpec order.
                    For Each drow In dtSpec.Rows
                        If drow.item("ItemNumber").ToString = m_dtData.Rows(r)("ItemNumber").ToString Then
                            dtFiltered.ImportRow(drow)
                        End If
                    Next

                    For specr As Integer = 0 To dtFiltered.Rows.Count - 1
                        tText.AddContent("  " & Chr(149) & "  " & dtFiltered.Rows(specr)("LineDescription").ToString & vbCr)
                        tText.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
                    Next

                    tText.AddContent(vbCr)
                    tText.AddContent(vbCr)
                End If


                ' The layout is dropped and measured again after each item so that Height covers
                ' the rows just added, before the fit check reads it.
                tTable.DropLayout()
                tTable.Width = 570
                tTable.Measure(tPage.Graphics)

                ' Leaves a 50-unit margin at the bottom. If tPage.Height were 800, the first-page
                ' table (Top 312.5) overflows once its height exceeds 437.5, since 312.5 + 437.5 +
                ' 50 = 800.
                If (tTable.Top + tTable.Height + 50) > pageBottom Then

                    ' Together with the loop's Next, this makes the same item r be rebuilt on the
                    ' new page, in a new table with its own heading.
                    r -= 1

                    'remove this page item (will be added to the next page as it does not fit
                    tTable.Rows.Remove(tTable.Rows.Size - 1)
                    ' When catalog info is on, each item added two rows (item plus catalog/spec),
                    ' so both are removed to keep the item and its extra lines together.
                    If cmbOrderStatusSelect.SelectedIndex > 0 Then
                        'remove the dropped related items too 
                        tTable.Rows.Remove(tTable.Rows.Size - 1)
                    End If
                    tTable.DropLayout()
                    tTable.Width = 570
                    tTable.Measure(tPage.Graphics)
                    ' The table, now without the overflowing item, is drawn on the page it fits
                    ' before tPage moves to a new page.
                    tTable.Draw(tPage.Graphics)

                    'start new page
                    tPage = doc.Pages.AddPage
                    'add new page
                    isFirstHeader = True

                    'add title and note
                    pdfFunctions.StandardHeaderContinuation(tText, CLabels.SalesOrderStatus, "", tPage)

                End If

            Next


            '----------------------------------------
            ' Draw the current page
            '----------------------------------------

            Dim lastY As Integer
            ' When m_dtData has no rows, no table was created and nothing is drawn. Otherwise the
            ' last table, which never overflowed, is drawn on the current page.
            If tTable Is Nothing Then
                lastY = 200
            Else
                tTable.Draw(tPage.Graphics)
                lastY = tTable.Top + tTable.Height + Convert.ToSingle(5)
            End If

            ' write footers
            Dim i As Integer = 0
            ' Footers are written only after all pages exist, so the total page count c is known.
            ' i is increased before the call, so page numbers passed are 1-based: 1 of c to c of
            ' c.
            Dim c As Integer = doc.Pages.Content.Size
            While i < c
                tPage = doc.Pages.Content(i)
                i += 1
                pdfFunctions.StandFooter(tText, i, c, tPage, m_dtData.Rows.Count)
                tPage.Graphics.Flush()
            End While

            'generate file
            If Not My.Computer.FileSystem.DirectoryExists(filePath) Then filePath = filepaths.SalesOrderStatus

            ' filePath must already be resolved (see the line above) because GetFileName checks
            ' for existing files in that folder. The date part has its whitespace stripped.
            Dim _FileName As String = Me.GetFileName(0, Strings2.StandardFileName(txtAccountName.Text) & "_" & docTitle & "_" & Strings2.StripWhiteSpace(Now.ToString("d MMM yyyy")))

            fullPath = Path.Combine(filePath, _FileName + ".pdf")
            ' FileMode.Create would replace an existing file, but GetFileName has already picked a
            ' name that is not in use in filePath.
            Dim stream As New FileStream(fullPath, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            doc.Generate(stream)
            lblPDFfilename.Text = _FileName & ".pdf"
            stream.Close()

            Return True

        Catch ex As Exception
            ' Any failure, whether parsing, drawing or file access, is logged with the document
            ' title and reported to the caller as False.
            ErrorLog.WriteMsg(StringsE.UnableToGenerateDocument(Title), ex, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns fileName if fileName.pdf is free in filePath, otherwise the first free fileName_N.
    ''' It works by recursing with ctr increased by one. For example, if X.pdf and X_1.pdf exist,
    ''' calls with ctr 0 and 1 both recurse, ctr 2 finds no X_2.pdf, and the result is "X_2". The
    ''' returned name has no extension.
    ''' </summary>
    Private Function GetFileName(ctr As Integer, fileName As String) As String
        If ctr = 0 Then
            If My.Computer.FileSystem.FileExists(Path.Combine(filePath, fileName & ".pdf")) Then
                ctr += 1
                Return Me.GetFileName(ctr, fileName)
            End If
        Else
            If My.Computer.FileSystem.FileExists(Path.Combine(filePath, fileName & "_" & ctr.ToString & ".pdf")) Then
                ctr += 1
                Return Me.GetFileName(ctr, fileName)
            End If
        End If

        ' ctr is 0 only when the base name was free on the first check.
        If ctr > 0 Then
            Return fileName & "_" & ctr.ToString
        Else
            Return fileName
        End If
    End Function


    Private Sub btnPrintDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        stdprint()
    End Sub

    ''' <summary>
    ''' Prints the grid behind the selected tab through PrintGrids. Each tab supplies its own source
    ''' table and header texts, and a tab not listed here prints nothing.
    ''' </summary>
    Private Sub stdprint()

        Dim rep As New PrintGrids

        'check which page is open
        Dim selTab As System.Windows.Controls.TabItem = CType(TabControl1.SelectedItem, System.Windows.Controls.TabItem)
        ' The tab's header text becomes the printed title, e.g. a tab headed "Quote" prints as
        ' "Sales Quote".
        Dim title As String = "Sales " & selTab.Header.ToString
        Dim account As String = "Account: " & txtAccountName.Text & " (" & m_accountiD.ToString & ")"

        '-----------------------
        ' Order Preview
        '-----------------------
        If selTab.Name = "TabPageOrderPreview" Then

            rep.SourceTable = getPreviewTableForCopy()

            rep.PrintDatatable(title, account, "Discount: " & txtTotalDiscount.Text & "   Total: " & txtTotal.Text, "", True, True)

            '-----------------------
            ' Quote
            '-----------------------
        ElseIf selTab.Name = "TabPageQuote" Then

            rep.SourceTable = getQuoteTableForCopy.Copy

            rep.PrintDatatable(title, account, "", "", False, True)

            '-----------------------
            ' Current Orders
            '-----------------------
        ElseIf selTab.Name = "TabPageCurrentOrders" Then

            ' Current Orders prints nothing when there are no rows.
            If m_dtData.Rows.Count = 0 Then Exit Sub

            ' A copy is used so the ColumnMapping changes below hide columns only in the printout
            ' and leave m_dtData as it is.
            rep.SourceTable = m_dtData.Copy

            Dim value As String = ""
            ' IsChecked is nullable, and an unset value counts as not checked, so prices are
            ' hidden in that case.
            If chkCurrentOrderDisplayPrices.IsChecked Then
                value = txtCurrentValue.Text
            Else
                rep.SourceTable.Columns("UnitPrice").ColumnMapping = System.Data.MappingType.Hidden
                rep.SourceTable.Columns("ItemDiscount").ColumnMapping = System.Data.MappingType.Hidden

            End If
            ' Gives the same outcome as the PDF scan at 149: ContractNo is hidden only when every
            ' row's value is empty.
            Dim containsContractNumbers As Boolean = False
            For rows As Integer = 0 To rep.SourceTable.Rows.Count - 1
                If rep.SourceTable.Rows(rows)("ContractNo").ToString <> "" Then
                    containsContractNumbers = True
                End If
            Next
            If Not containsContractNumbers Then
                rep.SourceTable.Columns("ContractNo").ColumnMapping = System.Data.MappingType.Hidden
            End If

            rep.PrintDatatable(title, account, value, Strings1.RecordsFound(m_dtData.Rows.Count), True, True, 2, 0)

            '-----------------------
            ' Order History
            '-----------------------
        ElseIf selTab.Name = "TabPageOrderHistory" Then

            rep.SourceTable = m_dtData.Copy
            ' These columns are hidden only if present, so order history tables without them still
            ' print.
            If rep.SourceTable.Columns.Contains("ConversionRate") Then
                rep.SourceTable.Columns("ConversionRate").ColumnMapping = System.Data.MappingType.Hidden
            End If

            If rep.SourceTable.Columns.Contains("ContractNo") Then
                rep.SourceTable.Columns("ContractNo").ColumnMapping = System.Data.MappingType.Hidden
            End If

            rep.PrintDatatable(title, account, txtOrderHistoryValue.Text, lblStatus.Text, True, True, 3, 1)

            '-----------------------
            ' Contact Log
            '-----------------------
        ElseIf selTab.Name = "TabPageContactLog" Then

            rep.SourceTable = m_dtData.Copy

            rep.PrintDatatable(title, account, lblStatus.Text, "", False, True, 1, 2)

        End If

    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        stdexcel()
    End Sub
    ''' <summary>
    ''' Sends the selected tab's table to Excel through ExcelPrintData. Unlike stdprint, m_dtData
    ''' goes over as it is, with no columns hidden, and a tab not listed here does nothing.
    ''' </summary>
    Private Sub stdexcel()

        'check which page is open
        Dim selTab As System.Windows.Controls.TabItem = CType(TabControl1.SelectedItem, System.Windows.Controls.TabItem)

        '-----------------------
        ' Order Preview
        '-----------------------
        If selTab.Name = "TabPageOrderPreview" Then

            Dim rep As New ExcelPrintData

            rep.CopyToExcel(getPreviewTableForCopy, "")

            '-----------------------
            ' Quote
            '-----------------------
        ElseIf selTab.Name = "TabPageQuote" Then

            Dim rep As New ExcelPrintData

            rep.CopyToExcel(getQuoteTableForCopy, "")

            '-----------------------
            ' Current Orders
            '-----------------------
        ElseIf selTab.Name = "TabPageCurrentOrders" Then

            Dim rep As New ExcelPrintData

            ' ContractNo and the price columns are sent whatever the display setting, because only
            ' the print path hides them.
            rep.CopyToExcel(m_dtData, "")

            '-----------------------
            ' Order History
            '-----------------------
        ElseIf selTab.Name = "TabPageOrderHistory" Then

            Dim rep As New ExcelPrintData

            rep.CopyToExcel(m_dtData, "")

            '-----------------------
            ' Contact Log
            '-----------------------
        ElseIf selTab.Name = "TabPageContactLog" Then
            Dim rep As New ExcelPrintData

            rep.CopyToExcel(m_dtData, "")
        End If

    End Sub

End Class
