' Shows the general-ledger postings of one account in a hosted Windows Forms grid, with the
' account's current balance above it, and lets the user print, export, copy or open the postings.
' Page_Loaded styles the grid and then calls getBalance followed by loadJournalDetails. Choosing
' another account, moving the date picker, switching between day and month steps or picking a From
' - To range all end in loadJournalDetails, which refills dtRecords and the debit and credit
' totals. The printout reads that same table, the totals and the header text boxes, and pages
' through the rows with the lp cursor that BeginPrint resets. Option Compare Text makes the
' column-name tests in PrintPage case-insensitive.
Option Compare Text

Imports System.Drawing
Imports System.Drawing.Printing
Imports System.IO
Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Input
Imports VR.PrintPreview
Imports valrevio.SpecialWindowsFormsControls
Imports pelrirex.StringsE

Partial Public Class AccountGlJournalPage

    ''' <summary>
    ''' Keeps the account id for the first balance and transaction load in Page_Loaded; the account
    ''' can later be changed through the account picker dialog.
    ''' </summary>
    Sub New(ByVal AccountID As Integer)
        InitializeComponent()
        m_AccountID = AccountID
    End Sub

    ''' <summary>
    ''' Set to 0 while the page is being built and to 1 afterwards; loadJournalDetails and the
    ''' picker's ValueChanged handler do nothing while it is 0, so setup steps cannot start a query
    ''' early.
    ''' </summary>
    Private lf As Integer = 0
    ''' <summary>
    ''' Start and end of the transaction range sent to the service; they start at the current time
    ''' and are later filled by settings.DateInterval or by the From - To dialog.
    ''' </summary>
    Private fromDate As Date = Now()
    Private tillDate As Date = Now()
    ''' <summary>
    ''' Print state kept across PrintPage calls: lp is the index of the next dtRecords row to draw,
    ''' pc counts the pages already drawn, and pt holds the page total for the "page x of y" footer.
    ''' BeginPrint sets all three to 0.
    ''' </summary>
    Private lp, pc, pt As Integer
    ''' <summary>
    ''' Reset to 0 by getBalance when the account lookup does not return exactly one row.
    ''' </summary>
    Private m_AccountID As Integer
    Private m_AccountName As String
    ''' <summary>
    ''' dtIndex holds the balance lookup result; dtRecords holds the transactions bound to the grid,
    ''' which PrintPage and the Excel export also read.
    ''' </summary>
    Private dtIndex As New DataTable
    Private dtRecords As New DataTable

    ''' <summary>
    ''' Sums of the numeric Debit and Credit cells of dtRecords, recomputed on each load and printed
    ''' in the report header.
    ''' </summary>
    Private drTotal As Decimal
    Private crTotal As Decimal

    ''' <summary>
    ''' Skips all setup when KeepAlive is set, which dgv_CellContentClick does before opening a
    ''' journal entry; coming back from that entry therefore keeps the loaded grid and range instead
    ''' of rebuilding the columns and reloading.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            If KeepAlive Then Exit Sub
            ' Setup runs with lf at 0, so any picker change it raises is ignored;
            ' loadJournalDetails can run only after lf is 1.
            lf = 0
            statBarSettings()
            setdgvJournal_Style()
            setPage()
            lf = 1

            ' The balance is loaded first because getBalance may set m_AccountID to 0, and the
            ' transaction query then uses that value.
            getBalance()
            loadJournalDetails()

        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Title), ex, False)
        End Try
    End Sub

    Private Sub statBarSettings()
        Try
        Catch ex As Exception
            ErrorLog.WriteMsg(Title & "  Error - unable to apply settings  ", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns to the previous page when the journal has history; otherwise it opens the dashboard
    ''' through this page's navigation service.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Me.NavigationService.CanGoBack Then
                Me.NavigationService.GoBack()
            Else
                Dim NavigationService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
                Dim pg = New DashboardPage()
                NavigationService.Navigate(pg)
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(Title & " , Error  - unable to close ", ex, False)
        End Try
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    ''' <summary>
    ''' Opens the accounts section of the user manual in a separate, centred, non-modal window.
    ''' </summary>
    Private Sub getHelpFile()
        Dim win = New ManualWindow(UserManual.AccountsIndex, WindowTitle)
        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        win.Show()
    End Sub

    Private Sub setdgvJournal_Style()
        With dgvJournal

            ' The columns are rebuilt from scratch and AutoGenerateColumns is off, so the grid
            ' shows only the columns added below. Each is bound by DataPropertyName to a dtRecords
            ' column of the same name, so renaming a column in the service data means changing it
            ' both here and in PrintPage.
            .Columns.Clear()

            .EditMode = Windows.Forms.DataGridViewEditMode.EditOnEnter
            .SelectionMode = Windows.Forms.DataGridViewSelectionMode.FullRowSelect

            .AllowUserToAddRows = False
            .ScrollBars = Windows.Forms.ScrollBars.Both
            .AllowUserToDeleteRows = False
            .RowsDefaultCellStyle.BackColor = Color.White
            .AlternatingRowsDefaultCellStyle.BackColor = Color.AliceBlue
            .AlternatingRowsDefaultCellStyle.ForeColor = Color.Black

            .BackgroundColor = System.Drawing.SystemColors.Window
            .BorderStyle = Windows.Forms.BorderStyle.None
            .ForeColor = Color.Black

            .DefaultCellStyle.SelectionForeColor = Color.Black
            .DefaultCellStyle.SelectionBackColor = Color.LightBlue

            .AutoGenerateColumns = False
            ' In Fill mode the FillWeight values share out the width in proportion: Date 65, Type
            ' 50, Jr 50, Description 175, Narrative 100, and Debit, Credit and Balance 125 each.
            ' Description therefore gets 175 of 815 parts, about 21 percent.
            .AutoSizeColumnsMode = Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill

            .ReadOnly = True


            .RowHeadersDefaultCellStyle.ForeColor = Color.Black
            .RowHeadersDefaultCellStyle.BackColor = Color.Silver
            .RowHeadersDefaultCellStyle.SelectionBackColor = Color.LightBlue
            .ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
            .ColumnHeadersDefaultCellStyle.BackColor = Color.Silver

            Dim colSource As New DataGridViewTextBoxColumn
            colSource.DataPropertyName = "Date"
            colSource.SortMode = DataGridViewColumnSortMode.NotSortable
            colSource.Name = "Date"
            colSource.FillWeight = 65
            colSource.HeaderText = "Date"
            ' Format "d" shows the short date of the current culture.
            colSource.DefaultCellStyle.Format = "d"
            .Columns.Add(colSource)

            Dim T As New DataGridViewTextBoxColumn
            T.DataPropertyName = "Type"
            T.FillWeight = 50
            T.Name = "Type"
            T.SortMode = DataGridViewColumnSortMode.NotSortable
            T.HeaderText = "Type"
            .Columns.Add(T)

            ' A link column, so clicking a journal number raises CellContentClick and
            ' dgv_CellContentClick opens that entry.
            Dim jr As New DataGridViewLinkColumn
            With jr
                .HeaderText = "Jr"
                .FillWeight = 50
                .Name = "Jr"
                .DataPropertyName = "Jr"
                .ActiveLinkColor = Color.White
                .LinkBehavior = LinkBehavior.HoverUnderline
                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                .LinkColor = Color.Blue
            End With
            .Columns.Add(jr)


            Dim desc As New DataGridViewTextBoxColumn
            desc.DataPropertyName = "Description"
            desc.FillWeight = 175
            desc.SortMode = DataGridViewColumnSortMode.NotSortable
            desc.Name = "Description"
            desc.HeaderText = "Description"
            .Columns.Add(desc)

            Dim narr As New DataGridViewTextBoxColumn
            narr.DataPropertyName = "Narrative"
            narr.FillWeight = 100
            narr.SortMode = DataGridViewColumnSortMode.NotSortable
            narr.Name = "Narrative"
            narr.HeaderText = "Narrative"
            .Columns.Add(narr)

            Dim d As New DataGridViewTextBoxColumn
            d.DataPropertyName = "Debit"
            d.Name = "Debit"
            d.FillWeight = 125
            d.SortMode = DataGridViewColumnSortMode.NotSortable
            d.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            d.HeaderText = "Debit"
            .Columns.Add(d)

            Dim c As New DataGridViewTextBoxColumn
            c.DataPropertyName = "Credit"
            c.Name = "Credit"
            c.FillWeight = 125
            c.SortMode = DataGridViewColumnSortMode.NotSortable
            c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            c.HeaderText = "Credit"
            .Columns.Add(c)

            Dim B As New DataGridViewTextBoxColumn
            B.DataPropertyName = "Balance"
            B.Name = "Balance"
            B.FillWeight = 125
            B.SortMode = DataGridViewColumnSortMode.NotSortable
            B.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            B.HeaderText = "Balance"
            .Columns.Add(B)

            ' Bound to BalanceValue but not visible, so it takes no width in Fill mode.
            Dim BB As New DataGridViewTextBoxColumn
            BB.DataPropertyName = "BalanceValue"
            BB.Name = "BalanceValue"
            BB.Visible = False

            .Columns.Add(BB)
        End With
    End Sub

    ''' <summary>
    ''' Opens the account picker centred on the primary screen. Only a True result switches the
    ''' account and reloads the balance, then the transactions; cancelling or closing (False or
    ''' Nothing) leaves the page unchanged.
    ''' </summary>
    Private Sub runNavigateBankGLIndexPageMouseUp(sender As Object, e As MouseButtonEventArgs)
        Dim gl As New AccountSelectDialog(0, False)
        gl.Top = (SystemParameters.PrimaryScreenHeight() - gl.Height) / 2
        gl.Left = (SystemParameters.PrimaryScreenWidth() - gl.Width) / 2

        Dim result As Boolean?
        result = gl.ShowDialog()
        If result Then
            m_AccountID = gl.rtnAccountID
            getBalance()
            loadJournalDetails()
        End If
    End Sub

    ''' <summary>
    ''' Stops with a message before any print document is built when no printer is installed.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        If PrinterSettings.InstalledPrinters.Count <= 0 Then
            MsgBox("No installed printers found", MsgBoxStyle.OkOnly, Title)
            Exit Sub
        End If

        stdprint()

    End Sub

    Private Sub stdprint()
        setdgvPreview_Print()
    End Sub

    ''' <summary>
    ''' Wires PrintPage and BeginPrint to a new PrintDocument and shows it in a preview dialog sized
    ''' to 65 percent of the primary screen at 100 percent zoom, portrait, one copy. The document is
    ''' printed only when the dialog returns OK. Each rendering, whether preview or print, starts
    ''' with BeginPrint, which is why the real print restarts at row zero and page one.
    ''' </summary>
    Private Sub setdgvPreview_Print()
        Try
            Dim doc As New PrintDocument

            AddHandler doc.PrintPage, AddressOf PrintPage
            AddHandler doc.BeginPrint, AddressOf BeginPrint

            Dim dlg As New EnhancedPrintPreviewDialog
            dlg.Width = Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65
            dlg.Height = Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65
            dlg.PrintPreviewControl.Zoom = 1
            doc.DocumentName = Title

            doc.DefaultPageSettings.Landscape = False
            doc.PrinterSettings.Copies = 1

            dlg.Document = doc

            Dim result = dlg.ShowDialog
            If result = Forms.DialogResult.OK Then
                doc.Print()
            End If
            dlg.Dispose()
            doc.Dispose()

        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToPrint(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws one page on each call. The header block (title, logo, account, balance text, date
    ''' range, totals and a rule) is drawn on every page. As many rows as fit are then drawn from
    ''' row lp onward, and HasMorePages tells the print system whether to call again.
    ''' </summary>
    Private Sub PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)

        Try

            'Fonts

            Dim printFontCaption As New Font("Arial", 12, System.Drawing.FontStyle.Bold)
            Dim printFontReport As New Font("Times New Roman", 10, System.Drawing.FontStyle.Regular)
            Dim printFontBold As New Font("Arial", 8, System.Drawing.FontStyle.Regular)
            Dim printFont As New Font("Arial", 7)

            'Coordinates, width & height
            Dim xCoord As Single = e.MarginBounds.Left
            Dim yCoord As Single = e.MarginBounds.Top

            Dim printHeight As Single = printFont.GetHeight(e.Graphics)
            Dim printHeightBold As Single = printFontBold.GetHeight(e.Graphics)
            Dim printReportCaptionHeight As Single = printFontCaption.GetHeight(e.Graphics)
            Dim bottomlimit As Single = 25
            ' The printable width is split into seven equal parts, and the column widths below add
            ' up to seven of them because the offsets -25, -45, -55, +70, +15, +15 and +25 sum to
            ' zero. For example, a margin width of 650 gives colWidth 93 and columns of 68, 48,
            ' 38, 163, 108, 108 and 118, which total 651 after rounding.
            Dim colWidth As Integer = e.MarginBounds.Right - e.MarginBounds.Left
            colWidth = CInt(colWidth / 7)
            ' Each table row, the column header included, advances by twice the line height of the
            ' 8-point Arial font.
            Dim monthTotalHeight As Single = printHeightBold * 2

            ' Stays 0, so the end-of-report test and the page-count call reserve no extra room
            ' below the last row.
            Dim GrandTotalHeight As Single = 0

            'Create strings to be printed and their format
            Dim left As New System.Drawing.StringFormat
            left.Trimming = StringTrimming.EllipsisCharacter

            Dim center As New System.Drawing.StringFormat
            center.Alignment = StringAlignment.Center

            Dim right As New System.Drawing.StringFormat
            right.Alignment = StringAlignment.Far

            Dim colHeader As New RectangleF
            colHeader = New System.Drawing.RectangleF(xCoord, yCoord, colWidth, printHeight)
            e.Graphics.DrawString("GL Account Transactions", printFontCaption, Brushes.Black, xCoord, yCoord)

            Dim xCoordTxt As Single = (e.MarginBounds.Right - e.MarginBounds.Left) / 2
            xCoordTxt = xCoordTxt + e.MarginBounds.Left
            ' The logo sits 110 units right of the page's horizontal centre and one caption height
            ' above the title line, drawn at its own pixel size; when CompanyLogo returns Nothing
            ' it is skipped.
            Dim xCoordImg As Single = xCoordTxt + 110
            Dim by As Byte() = AttributeCache.CompanyLogo()
            If by IsNot Nothing Then
                Dim ms As New System.IO.MemoryStream(by)
                ms.Position = 0
                Dim im As Image = Image.FromStream(ms)
                e.Graphics.DrawImage(im, xCoordImg, yCoord - printReportCaptionHeight, im.Width, im.Height)
                im.Dispose()
                ms.Dispose()

            End If

            yCoord = yCoord + printReportCaptionHeight
            yCoord = yCoord + printReportCaptionHeight

            ' The account line and the balance come from the text boxes filled by getBalance, so
            ' the printout shows whatever those boxes hold at print time.
            e.Graphics.DrawString(txtAccountID.Text & "  " & txtAccountName.Text, printFontReport, Brushes.Black, xCoord, yCoord)
            yCoord = yCoord + printReportCaptionHeight
            yCoord = yCoord + printHeight

            e.Graphics.DrawString(txtBalance.Text, printFont, Brushes.Black, xCoord, yCoord)

            yCoord = yCoord + printHeight
            yCoord = yCoord + printHeight

            e.Graphics.DrawString(pelrirex.Strings1.DateInterval(Strings2.DateCaption(fromDate, tillDate)),
                                  printFont, Brushes.Black, xCoord, yCoord)

            yCoord = yCoord + printHeight
            yCoord = yCoord + printHeight

            ' The totals are those computed by the last loadJournalDetails, formatted as N2 with
            ' group separators and two decimals; for example, 1234.5 prints as 1,234.50 in an
            ' English culture.
            e.Graphics.DrawString("Total Debits: " & drTotal.ToString("N2") & "   Total Credits: " & crTotal.ToString("N2"), printFont, Brushes.Black, xCoord, yCoord)
            yCoord = yCoord + printHeight
            yCoord = yCoord + printHeight
            Dim fp As New System.Drawing.Point(e.MarginBounds.Left, yCoord)
            Dim sp As New System.Drawing.Point(e.MarginBounds.Right, yCoord)

            e.Graphics.DrawLine(Pens.Black, fp, sp)
            yCoord = yCoord + printHeight

            ' The page total is recalculated on every page from the row count, the row height and
            ' the space left below the header, and it is used only for the footer text.
            pt = PrintFunctions.getPagePTCount(dtRecords.Rows.Count, monthTotalHeight,
                                               GrandTotalHeight, bottomlimit, yCoord + printReportCaptionHeight, e.MarginBounds.Bottom)
            ' When every row has already been printed, the column header and table are skipped, so
            ' a trailing page shows only the header block and the footer.
            If lp < dtRecords.Rows.Count Then
                colHeader.Y = yCoord
                colHeader.X = xCoord

                colHeader.Width = colWidth - 25
                e.Graphics.DrawString("Date", printFont, Brushes.Black, colHeader, left)
                colHeader.X = colHeader.X + colHeader.Width
                colHeader.Width = colWidth - 45
                e.Graphics.DrawString("Type", printFont, Brushes.Black, colHeader, left)
                colHeader.X = colHeader.X + colHeader.Width
                colHeader.Width = colWidth - 55
                e.Graphics.DrawString("Jr", printFont, Brushes.Black, colHeader, left)
                colHeader.X = colHeader.X + colHeader.Width
                colHeader.Width = colWidth + 70
                e.Graphics.DrawString("Description", printFont, Brushes.Black, colHeader, left)
                colHeader.X = colHeader.X + colHeader.Width
                colHeader.Width = colWidth + 15
                e.Graphics.DrawString("Debit", printFont, Brushes.Black, colHeader, right)
                colHeader.X = colHeader.X + colHeader.Width
                colHeader.Width = colWidth + 15
                e.Graphics.DrawString("Credit", printFont, Brushes.Black, colHeader, right)
                colHeader.X = colHeader.X + colHeader.Width
                colHeader.Width = colWidth + 25
                e.Graphics.DrawString("Balance", printFont, Brushes.Black, colHeader, right)

                yCoord = yCoord + monthTotalHeight
                xCoord = e.MarginBounds.Left

                ' Counts the rows that fit between the current position and bottomlimit above the
                ' margin bottom. For example, with a bottom of 1000, a current position of 300 and
                ' a row height of 25, Fix(675 / 25) gives 27 rows.
                Dim max As Integer = CInt(Fix((e.MarginBounds.Bottom - yCoord - bottomlimit) /
                                              monthTotalHeight))

                For i As Integer = 0 To max - 1
                    ' On the last page, stops early once the cursor reaches the end of dtRecords.
                    If lp = dtRecords.Rows.Count Then
                        Exit For
                    End If

                    colHeader.X = xCoord
                    colHeader.Y = yCoord

                    ' Cells are matched by column name rather than position, in the order the
                    ' table's columns arrive; columns with other names, such as Narrative and
                    ' BalanceValue, are not drawn on their own.
                    For a = 0 To dtRecords.Columns.Count - 1
                        If dtRecords.Columns(a).ColumnName.ToString = "Date" Then
                            colHeader.Width = colWidth - 25
                            e.Graphics.DrawString(DateTime.Parse(dtRecords.Rows(lp)(a)).ToShortDateString,
                                printFont, Brushes.Black, colHeader, left)
                            colHeader.X = colHeader.X + colHeader.Width
                        ElseIf dtRecords.Columns(a).ColumnName.ToString = "Type" Then
                            colHeader.Width = colWidth - 45
                            e.Graphics.DrawString(dtRecords.Rows(lp)(a).ToString,
                                printFont, Brushes.Black, colHeader, left)
                            colHeader.X = colHeader.X + colHeader.Width
                        ElseIf dtRecords.Columns(a).ColumnName.ToString = "Jr" Then
                            colHeader.Width = colWidth - 55
                            e.Graphics.DrawString(dtRecords.Rows(lp)(a).ToString,
                                printFont, Brushes.Black, colHeader, left)
                            colHeader.X = colHeader.X + colHeader.Width
                        ElseIf dtRecords.Columns(a).ColumnName.ToString = "Description" Then
                            colHeader.Width = colWidth + 70
                            ' The narrative is folded into the description cell, so a row with
                            ' narrative "Rent" and description "Office" prints as "Rent - Office";
                            ' an empty narrative adds nothing.
                            Dim narr As String = ""
                            If dtRecords.Rows(lp)("Narrative").ToString <> "" Then
                                narr = dtRecords.Rows(lp)("Narrative").ToString & " - "
                            End If
                            e.Graphics.DrawString(narr & dtRecords.Rows(lp)(a).ToString,
                                printFont, Brushes.Black, colHeader, left)
                            colHeader.X = colHeader.X + colHeader.Width
                        ElseIf dtRecords.Columns(a).ColumnName.ToString = "Debit" Then
                            colHeader.Width = colWidth + 15
                            e.Graphics.DrawString(dtRecords.Rows(lp)(a).ToString,
                                printFont, Brushes.Black, colHeader, right)
                            colHeader.X = colHeader.X + colHeader.Width
                        ElseIf dtRecords.Columns(a).ColumnName.ToString = "Credit" Then
                            colHeader.Width = colWidth + 15
                            e.Graphics.DrawString(dtRecords.Rows(lp)(a).ToString,
                                printFont, Brushes.Black, colHeader, right)
                            colHeader.X = colHeader.X + colHeader.Width
                        ElseIf dtRecords.Columns(a).ColumnName.ToString = "Balance" Then
                            colHeader.Width = colWidth + 25
                            e.Graphics.DrawString(dtRecords.Rows(lp)(a).ToString,
                                printFont, Brushes.Black, colHeader, right)
                            colHeader.X = colHeader.X + colHeader.Width
                        End If
                    Next

                    xCoord = e.MarginBounds.Left
                    yCoord = yCoord + monthTotalHeight
                    ' Advancing lp is what carries the position over to the next page, since the
                    ' field keeps its value between PrintPage calls.
                    lp += 1
                Next
            End If

            ' More pages are requested while rows remain, and also when the last row ends less
            ' than bottomlimit plus GrandTotalHeight (here 25) above the margin bottom.
            If lp < dtRecords.Rows.Count Then
                e.HasMorePages = True
            Else
                If e.MarginBounds.Bottom - yCoord < bottomlimit + GrandTotalHeight Then
                    e.HasMorePages = True
                Else
                    e.HasMorePages = False
                End If
            End If


            ' The footer rule, footer text, print time and page number sit in the bottom 25 units
            ' of the margin area, which is the space bottomlimit keeps free of rows.
            Dim fpf As New System.Drawing.Point(e.MarginBounds.Left, e.MarginBounds.Bottom - 25)
            Dim spf As New System.Drawing.Point(e.MarginBounds.Right, e.MarginBounds.Bottom - 25)
            e.Graphics.DrawLine(Pens.Black, fpf, spf)

            ' pc counts this page before it appears in the "page x of y" text, so the first page
            ' reads page 1.
            pc = pc + 1

            e.Graphics.DrawString(Strings2.Footer(), printFont, Brushes.Black, e.MarginBounds.Left, e.MarginBounds.Bottom - 15)
            e.Graphics.DrawString("Date Printed: " & Now(), printFont, Brushes.Black, e.MarginBounds.Left, e.MarginBounds.Bottom)

            e.Graphics.DrawString("page " & pc.ToString & " of " & pt.ToString, printFont, Brushes.Black, e.MarginBounds.Right - 75, e.MarginBounds.Bottom)
            printFontCaption.Dispose()
            printFontReport.Dispose()
            printFontBold.Dispose()
            printFont.Dispose()

        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToPrint(Title), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Runs at the start of every rendering of the document, so the preview and the later real
    ''' print both start from row 0 and page 1.
    ''' </summary>
    Private Sub BeginPrint(sender As Object, e As System.Drawing.Printing.PrintEventArgs)
        lp = 0
        pc = 0
        pt = 0
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdexcel()
    End Sub

    ''' <summary>
    ''' Hands the whole dtRecords table to the Excel export, including columns the grid hides.
    ''' </summary>
    Private Sub stdexcel()
        Dim xl As New ExcelPrintData
        xl.CopyToExcel(dtRecords, "")
    End Sub

    ''' <summary>
    ''' Selects every cell to take a copy that includes the header text, then clears the selection
    ''' again. When the grid has no rows, GetClipboardContent returns Nothing and the clipboard is
    ''' left unchanged.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        dgvJournal.ClipboardCopyMode = Windows.Forms.DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText
        dgvJournal.SelectAll()
        Dim dataObj As System.Windows.Forms.DataObject = dgvJournal.GetClipboardContent()
        dgvJournal.ClearSelection()
        If dataObj Is Nothing Then Exit Sub
        System.Windows.Forms.Clipboard.SetDataObject(dataObj)
    End Sub


    ''' <summary>
    ''' Reloads using the current picker value or custom range, for example to pick up postings made
    ''' since the last load.
    ''' </summary>
    Private Sub btnGoIndex_Click(sender As Object, e As RoutedEventArgs)
        loadJournalDetails()
    End Sub

    ''' <summary>
    ''' Updates the toggle's caption and the picker format for day or month steps, then reloads so
    ''' that the range matches the new step.
    ''' </summary>
    Private Sub chkMonthInterval_Click(sender As Object, e As RoutedEventArgs)
        setPage()
        loadJournalDetails()
    End Sub

    ''' <summary>
    ''' Any change of the picker value, including those made by the previous and next buttons,
    ''' re-enables the picker and reloads. This brings the range back from a custom From - To
    ''' selection to the picker's day or month.
    ''' </summary>
    Private Sub wfdateDayTimePicker_ValueChanged(sender As Object, e As EventArgs) Handles wfdateTimeDayPicker.ValueChanged
        If lf = 0 Then Exit Sub
        wfdateTimeDayPicker.Enabled = True
        loadJournalDetails()
    End Sub

    ''' <summary>
    ''' Steps back one day, or one month in month mode; the new value raises ValueChanged, which
    ''' does the reload. AddMonths keeps the day where it can, so 31 March stepped back one month
    ''' gives 28 or 29 February.
    ''' </summary>
    Private Sub btnPreviousDay_Click(sender As Object, e As RoutedEventArgs)
        wfdateTimeDayPicker.Enabled = True
        If chkMonthInterval.IsChecked = False Then
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddDays(-1)
        Else
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddMonths(-1)
        End If
    End Sub

    ''' <summary>
    ''' Works like the previous button in the other direction; for example, 31 January stepped
    ''' forward one month becomes the last day of February.
    ''' </summary>
    Private Sub btnNextDay_Click(sender As Object, e As RoutedEventArgs)
        wfdateTimeDayPicker.Enabled = True

        If chkMonthInterval.IsChecked = False Then
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddDays(1)
        Else
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddMonths(1)
        End If

    End Sub

    ''' <summary>
    ''' Opens the From - To dialog preset with the current range. On confirmation the picker is
    ''' disabled, which marks the range as custom until a picker change enables it again.
    ''' </summary>
    Private Sub btnSelectNewDate_Click(sender As Object, e As RoutedEventArgs)
        Dim dates = New CmpFromToDialog()
        dates.Top = (SystemParameters.PrimaryScreenHeight() - dates.Height) / 2
        dates.Left = (SystemParameters.PrimaryScreenWidth() - dates.Width) / 2
        dates.DateFrom.SelectedDate = fromDate
        dates.DateTo.SelectedDate = tillDate
        dates.ShowDialog()

        If dates.DialogResult = True Then
            wfdateTimeDayPicker.Enabled = False
            fromDate = dates.DateFrom.SelectedDate
            tillDate = dates.DateTo.SelectedDate

            loadJournalDetails()
        End If
    End Sub

    ''' <summary>
    ''' Day mode shows the full long date. Month mode shows only the month name and the four-digit
    ''' year, separated by two spaces.
    ''' </summary>
    Private Sub setPage()
        If chkMonthInterval.IsChecked = False Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"
            wfdateTimeDayPicker.Format = DateTimePickerFormat.Long
        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"
            wfdateTimeDayPicker.Format = DateTimePickerFormat.Custom
            wfdateTimeDayPicker.CustomFormat = "MMMM  yyyy"
        End If
    End Sub

    ''' <summary>
    ''' Header clicks (row index -1) are ignored. The journal number is read from the first selected
    ''' row, which with full-row selection is the row just clicked, and is converted to Long for
    ''' JournalEntryPage. KeepAlive is set first so that this page is kept alive and Page_Loaded
    ''' skips setup when the user comes back.
    ''' </summary>
    Private Sub dgv_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvJournal.CellContentClick
        If e.RowIndex < 0 Then Exit Sub
        If dgvJournal.Columns(e.ColumnIndex).Name = "Jr" Then
            Dim jr = CLng(dgvJournal.SelectedRows(0).Cells("Jr").Value)
            Dim pg = New JournalEntryPage(jr)
            KeepAlive = True
            Dim NavigationService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
            NavigationService.Navigate(pg)
        End If
    End Sub

    ''' <summary>
    ''' Expects the balance lookup to return exactly one row, whose BalanceValue and AccountName
    ''' fill the header along with today's date in the display format. Any other row count,
    ''' including none, shows "not found" and sets m_AccountID to 0, so later loads query account 0.
    ''' </summary>
    Private Sub getBalance()
        Try
            dtIndex = Functions1.AccountBalanceGL(m_AccountID).Copy

            If dtIndex.Rows.Count = 1 Then
                txtBalance.Text = "Balance at " & Now().ToString(settings.getDisplayDateformat()) & ":  " & Strings2.BalanceSuffix(My.Settings.CurrencySymbol, dtIndex.Rows(0)("BalanceValue"), "")
                txtAccountID.Text = m_AccountID.ToString
                txtAccountName.Text = dtIndex.Rows(0)("AccountName")
            Else
                txtAccountID.Text = m_AccountID.ToString
                txtAccountName.Text = "not found"
                m_AccountID = 0
                txtBalance.Text = "Balance: not found"
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Title, "Account Balance"), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the account's postings for the picker's day or month, or for the From - To range while
    ''' the picker is disabled, into the grid, with the debit and credit totals the printout shows.
    ''' </summary>
    Private Sub loadJournalDetails()
        If lf = 0 Then Exit Sub
        ' fromDate and tillDate are passed in together with the picker and the month flag;
        ' whatever they hold after this call becomes the range sent to the service.
        settings.DateInterval(wfdateTimeDayPicker, chkMonthInterval.IsChecked = True, fromDate, tillDate)
        Dim gl As New gartara.serviceDataContracts.glData With {.fromDate = fromDate, .tillDate = tillDate}
        Try
            Dim ws As gartara.IAccounts = ChannelFactoryA.CreateChannel
            dtRecords = ws.glAccountTransactions(m_AccountID, gl, My.Settings.UserID, m_UserS).Tables(0)
            ' The service channel is closed right after the call, once the rows are already held
            ' in dtRecords.
            CType(ws, System.ServiceModel.Channels.IChannel).Close()
            drTotal = 0
            crTotal = 0
            ' The totals skip cells that are not numeric, such as DBNull or blank text; debits of
            ' 100.50 and an empty cell give a drTotal of 100.50.
            For Each r As DataRow In dtRecords.Rows
                If IsNumeric(r("Debit")) Then drTotal += CDec(r("Debit"))
                If IsNumeric(r("Credit")) Then crTotal += CDec(r("Credit"))
            Next
            dgvJournal.DataSource = dtRecords
            ' The interval caption uses the same range that was sent to the service.
            txtInterval.Text = pelrirex.Strings1.DateInterval(Strings2.DateCaption(fromDate, tillDate))
            txtCaptionText.Text = pelrirex.Strings1.RecordsFound(dtRecords.Rows.Count)
        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Title, "Account Transactions"), ex, False)
        End Try
    End Sub

    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub BackKey_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
    End Sub

End Class
