' Shows a general journal for a chosen day, month or date range: transaction lines are fetched
' from a service and regrouped into a DataTable in which each journal reference is followed by a
' totals row. That table feeds a paged grid, two caption lines, clipboard and spreadsheet export
' and a landscape printout. The field lf gates every reload, so loads only happen after
' Page_Loaded has restored the saved check box states and date format. dtRecords, totalSumDr and
' totalSumCr are shared by the grid, caption and print code. PrintPage relies on BeginPrint
' resetting its row and page counters before each print run.
Option Compare Text
Imports gartara.serviceDataContracts
Imports System.Printing
Imports System.Data.SqlClient
Imports gartara
Imports System.ServiceModel
Imports paramo_pro_contract
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports System.Windows.Shapes
Imports mireto
Imports valrevio.sharedClass
Imports pelrirex
Imports VR.PrintPreview

Public Class GeneralJournalPage
    ''' <summary>
    ''' Zero while the page is being set up or while the interval check box re-applies the date;
    ''' loadJournalDetails and the date-changed handler do nothing until it is 1.
    ''' </summary>
    Dim lf As Integer = 0 'load form
    ''' <summary>
    ''' Index into dtRecords of the next row PrintPage will draw; it carries over from page to page
    ''' within one print run and is reset by BeginPrint.
    ''' </summary>
    Dim lp As Integer 'printrecord pointer
    Dim pc As Integer 'counts pages printed
    Dim pt As Integer 'holds total pages to be printed
    ''' <summary>
    ''' Bounds of a custom range chosen in the date dialog; the handlers that change the period mode
    ''' or journal selection set both back to Now before reloading.
    ''' </summary>
    Dim fromDate As Date = Now
    Dim tillDate As Date = Now
    ''' <summary>
    ''' Display table rebuilt on each load: every column is a string, and rows whose Tag is "TOTALS"
    ''' close each journal reference. Grid, print, clipboard and spreadsheet output all read it.
    ''' </summary>
    Dim dtRecords As New DataTable
    ''' <summary>
    ''' First and end row indexes of the grid page on screen; setContent hands them to
    ''' RGrid.SetUpContentGrid, and setBody draws rows from the first up to but not including the
    ''' end.
    ''' </summary>
    Dim pagerowstartcount As Integer
    Dim pagerowendcount As Integer
    ''' <summary>
    ''' Rows per grid page. With 32 table rows the page count is Ceiling(32 / 15) = 3.
    ''' </summary>
    Dim rowspan As Integer = 15
    ''' <summary>
    ''' Digits used when rounding for the balance checks; kept in step with strRoundDec by
    ''' setDecimalPoints.
    ''' </summary>
    Dim decimalsInv As Integer = 2
    Dim strRoundDec As String = "N2"
    ''' <summary>
    ''' Sums of all debit and all credit amounts from the last load, kept so a change of decimals
    ''' can redraw the balance caption without reloading.
    ''' </summary>
    Dim totalSumDr, totalSumCr As Decimal


    ''' <summary>
    ''' Restores the three check box states, applies the date format and does the first load; lf
    ''' stays 0 until the date picker has been set, so setting the picker does not trigger a load of
    ''' its own.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        Try


            ' Loaded fires again when the page is returned to through navigation; with KeepAlive
            ' set by a link handler this exit keeps the grid, paging and dates as they were.
            If KeepAlive Then Exit Sub
            lf = 0
            statBarSettings()

            Dim regKey As Microsoft.Win32.RegistryKey
            ' Opened writable under the current user key, named after the page; when the key is
            ' absent the check boxes keep their initial states and saveKeys creates the key on
            ' unload.
            regKey = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not (regKey Is Nothing) Then
                ' saveKeys stores the values as the strings "True" or "False", which
                ' Convert.ToBoolean parses; the second argument is the default used when a value
                ' is absent.
                chkDecimals.IsChecked = Convert.ToBoolean(regKey.GetValue("decimals", True))
                chkMonthInterval.IsChecked = Convert.ToBoolean(regKey.GetValue("month", False))
                chkViewAllPeriods.IsChecked = Convert.ToBoolean(regKey.GetValue("allperiods", True))
                regKey.Close()
            End If
            setDateFormat()
            DatePickerTransaction.SelectedDate = Now
            lf = 1
            ' Runs before the load so the grid and captions are formatted with the restored
            ' precision.
            setDecimalPoints()
            loadJournalDetails()
            DatePickerTransaction.Focus()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Maps the check box to the two precisions used throughout: checked gives 2 digits and format
    ''' "N2", unchecked 4 digits and "N4"; under a culture with comma grouping, 1234.5 then shows as
    ''' 1,234.50 or 1,234.5000.
    ''' </summary>
    Private Sub setDecimalPoints()

        If chkDecimals.IsChecked Then
            chkDecimals.Content = "2 d"
            decimalsInv = 2
            strRoundDec = "N2"
        Else
            chkDecimals.Content = "4 d"
            decimalsInv = 4
            strRoundDec = "N4"
        End If

    End Sub


    ''' <summary>
    ''' Switches between every period and values up to the date, discards any custom range and
    ''' reloads; the mode itself is read from the check box inside settings.DateInterval.
    ''' </summary>
    Private Sub chkAllPeriods_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If chkViewAllPeriods.IsChecked Then
            chkViewAllPeriods.Content = "All Periods"
        Else
            chkViewAllPeriods.Content = "To Date"
        End If
        fromDate = Now
        tillDate = Now
        loadJournalDetails()
    End Sub

    ''' <summary>
    ''' user changes decimals displayed, debit credit values
    ''' </summary>
    Private Sub chkDecimals_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        setDecimalPoints()
        ' Redraws the grid from its first page in the new format; dtRecords holds unformatted
        ' values, so no reload is needed.
        setContent(True)
        setHeader2(totalSumDr, totalSumCr)
        e.Handled = True
    End Sub

    Private Sub statBarSettings()
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        ' Opens the accounts section of the manual, titled after this page, as a modeless window
        ' centred on screen.
        Dim manual As New ManualWindow(UserManual.AccountsIndex, Me.WindowTitle)
        manual.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        manual.Show()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)


        ' Opens a new instance of the account activity page in this page's navigation host.
        Dim nv As NavigationService = Windows.Navigation.NavigationService.GetNavigationService(Me)
        Dim cat As New GlAccountActivityPage
        nv.Navigate(cat)
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Clipboard.SetDataObject(TableToString(dtRecords, True), True)
    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Counts installed printers through the Windows Forms printing API and stops with a
        ' message when there are none, before any preview is built.
        If System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count <= 0 Then
            MsgBox("No installed printers found", , Me.Title)
            Exit Sub
        End If

        setdgvPreview_Print()

    End Sub

    ''' <summary>
    ''' Builds a landscape, single-copy print document wired to PrintPage and BeginPrint and shows
    ''' it in a preview dialog sized to 65% of the primary screen; a 1920 by 1080 screen gives 1248
    ''' by 702. Printing happens only when the dialog returns OK, which renders the document a
    ''' second time, and BeginPrint restarts the counters for that run.
    ''' </summary>
    Private Sub setdgvPreview_Print()
        Try
            Dim prnd As New System.Drawing.Printing.PrintDocument
            AddHandler prnd.PrintPage, AddressOf PrintPage
            AddHandler prnd.BeginPrint, AddressOf BeginPrint
            Dim dlgprn As New EnhancedPrintPreviewDialog()
            dlgprn.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65
            dlgprn.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65
            dlgprn.PrintPreviewControl.Zoom = 1 'dont set zoom setting for different printer screens
            prnd.DocumentName = Title
            prnd.DefaultPageSettings.Landscape = True
            prnd.PrinterSettings.Copies = 1
            dlgprn.Document = prnd

            Dim dlgrest As System.Windows.Forms.DialogResult = dlgprn.ShowDialog()

            If dlgrest = System.Windows.Forms.DialogResult.OK Then
                prnd.Print()
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Title), ex, False)

        End Try
    End Sub

    ''' <summary>
    ''' Draws one page of the printout: title, logo, the two caption lines, a rule, then column
    ''' headings and as many dtRecords rows as fit, continuing from lp. The printing system calls it
    ''' once per page until HasMorePages is False.
    ''' </summary>
    Private Sub PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)
        Try
            Dim prnfntHead As New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Bold)
            Dim prnfntBody As New System.Drawing.Font("Times New Roman", 10, System.Drawing.FontStyle.Regular)

            Dim prnfnt As New System.Drawing.Font("Arial", 7)
            Dim prnfntTotal As New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Bold)


            Dim lnOffsetHead As Integer = e.MarginBounds.Left
            Dim prnFontSmall As New System.Drawing.Font("Arial", 8)
            Dim lnOffsetBody As Integer = e.MarginBounds.Top


            Dim lineheight As Decimal = prnfnt.GetHeight(e.Graphics)
            Dim linehlfheight As Single = prnFontSmall.GetHeight(e.Graphics)
            Dim linemidheight As Single = prnfntHead.GetHeight(e.Graphics)
            Dim printleft As Single = 35

            ' One eighth of the printable width, stored as an Integer so the division rounds: 900
            ' units gives 112.5, which becomes 112. The eight column widths below are offsets of
            ' -40, -50, -40, -40, +40, +70, +30 and +30 from it, which cancel out, so the columns
            ' together span exactly 8 × 112 = 896.
            Dim colwidth As Integer = e.MarginBounds.Right - e.MarginBounds.Left
            colwidth = colwidth / 8

            ' Each printed row advances by two lines of the 8-point font.
            Dim tlines As Single = linehlfheight * 2
            Dim belowtlines As Single = 0

            Dim drawformat As New System.Drawing.StringFormat
            drawformat.Trimming = System.Drawing.StringTrimming.EllipsisCharacter

            Dim drawformatCenter As New System.Drawing.StringFormat
            drawformatCenter.Alignment = System.Drawing.StringAlignment.Center

            Dim drawformatRight As New System.Drawing.StringFormat
            drawformatRight.Alignment = System.Drawing.StringAlignment.Far


            Dim rect1 As New System.Drawing.RectangleF(lnOffsetHead, lnOffsetBody, colwidth, lineheight)
            e.Graphics.DrawString(Me.Title, prnfntHead, System.Drawing.Brushes.Black, lnOffsetHead, lnOffsetBody)

            '2: draw logo
            Dim drawleft As Single = (e.MarginBounds.Right - e.MarginBounds.Left) / 2
            ' The logo starts 110 units right of the horizontal middle of the margins and is
            ' raised by one heading line so it sits level with the title; it is drawn at its own
            ' size.
            drawleft = drawleft + e.MarginBounds.Left
            Dim drawright As Single = drawleft + 110
            ' Logo bytes come from the shared cache; without them the header is printed with no
            ' image.
            Dim binaryLogo As Byte() = AttributeCache.CompanyLogo
            If Not binaryLogo Is Nothing Then
                Dim ms As New System.IO.MemoryStream(binaryLogo)
                ms.Position = 0
                Dim bmpt As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                e.Graphics.DrawImage(bmpt, drawright, lnOffsetBody - linemidheight, bmpt.Width, bmpt.Height)
                ' The image is rebuilt from the bytes on every page, and it and its stream are
                ' released once drawn.
                bmpt.Dispose()
                ms.Dispose()
            End If


            lnOffsetBody = lnOffsetBody + linemidheight
            ''subheader1: transactions
            lnOffsetBody = lnOffsetBody + linemidheight
            ' Captions are copied as plain text from the text blocks on screen, so the printout
            ' repeats the interval, transaction count and balance shown there.
            e.Graphics.DrawString(txtTitle.Text, prnfntBody, System.Drawing.Brushes.Black, lnOffsetHead, lnOffsetBody)

            lnOffsetBody = lnOffsetBody + linemidheight
            ''subheader2: number of transactions- date interval     
            lnOffsetBody += lineheight
            e.Graphics.DrawString(txtSubTitle2.Text, prnfnt, System.Drawing.Brushes.Black, lnOffsetHead, lnOffsetBody)
            lnOffsetBody += lineheight
            ''tabletool: display all periods or only to date
            lnOffsetBody += lineheight
            e.Graphics.DrawString(txtSubTitle3.Text, prnfnt, System.Drawing.Brushes.Black, lnOffsetHead, lnOffsetBody)
            lnOffsetBody += lineheight
            'draw line above headers
            lnOffsetBody += lineheight
            Dim p1 As New System.Drawing.Point(e.MarginBounds.Left, lnOffsetBody)
            Dim p2 As New System.Drawing.Point(e.MarginBounds.Right, lnOffsetBody)
            e.Graphics.DrawLine(System.Drawing.Pens.Black, p1, p2)
            lnOffsetBody += lineheight
            ' The total page count is recomputed on every page from the row count and the space
            ' left below the header; here it only feeds the footer.
            pt = PrintFunctions.getPagePTCount(dtRecords.Rows.Count, tlines, belowtlines, printleft, lnOffsetBody + linemidheight, e.MarginBounds.Bottom)

            ' Headings and rows are skipped once every record has been printed, so a trailing page
            ' carries only the header and footer.
            If lp < dtRecords.Rows.Count Then
                rect1.Y = lnOffsetBody
                rect1.X = lnOffsetHead
                'draw headings
                rect1.Width = colwidth - 40
                e.Graphics.DrawString("Date", prnfnt, System.Drawing.Brushes.Black, rect1, drawformat)
                rect1.X = rect1.X + rect1.Width
                rect1.Width = colwidth - 50
                e.Graphics.DrawString("Jr", prnfnt, System.Drawing.Brushes.Black, rect1, drawformat)
                rect1.X = rect1.X + rect1.Width
                rect1.Width = colwidth - 40
                e.Graphics.DrawString("Type", prnfnt, System.Drawing.Brushes.Black, rect1, drawformat)
                rect1.X = rect1.X + rect1.Width
                rect1.Width = colwidth - 40
                e.Graphics.DrawString("Account No", prnfnt, System.Drawing.Brushes.Black, rect1, drawformat)
                rect1.X = rect1.X + rect1.Width
                rect1.Width = colwidth + 40
                e.Graphics.DrawString("Name", prnfnt, System.Drawing.Brushes.Black, rect1, drawformat)
                rect1.X = rect1.X + rect1.Width
                rect1.Width = colwidth + 70
                e.Graphics.DrawString("Description", prnfnt, System.Drawing.Brushes.Black, rect1, drawformat)
                rect1.X = rect1.X + rect1.Width
                rect1.Width = colwidth + 30
                e.Graphics.DrawString("Debit", prnfnt, System.Drawing.Brushes.Black, rect1, drawformatRight)
                rect1.X = rect1.X + rect1.Width
                rect1.Width = colwidth + 30
                e.Graphics.DrawString("Credit", prnfnt, System.Drawing.Brushes.Black, rect1, drawformatRight)

                lnOffsetBody = lnOffsetBody + tlines
                lnOffsetHead = e.MarginBounds.Left


                ' Rows that fit below the headings. For example, a bottom margin at 800, rows
                ' starting at 200, the 35 units held back and a 25-unit row give Fix(565 / 25) =
                ' 22 rows.
                Dim rowcount As Integer = Fix((e.MarginBounds.Bottom - lnOffsetBody - printleft) / tlines)
                Dim cc As Integer = 0 'rotates through each row
                Dim flagtotal As Boolean = False
                While cc < rowcount
                    flagtotal = False
                    ' Stops partway down the page when the table runs out.
                    If lp = dtRecords.Rows.Count Then
                        Exit While
                    End If
                    ' Totals rows print the Name and amounts in bold; under Option Compare Text
                    ' the tag comparison ignores letter case.
                    If dtRecords.Rows(lp).Item("Tag").ToString = "TOTALS" Then
                        flagtotal = True
                    End If

                    rect1.X = lnOffsetHead
                    rect1.Y = lnOffsetBody
                    rect1.Width = colwidth - 40
                    ' Date cells hold either a date string or an empty string for lines that
                    ' continue a journal; only parseable values are reformatted to the short date
                    ' form.
                    If IsDate(dtRecords.Rows(lp).Item("Date")) Then
                        e.Graphics.DrawString(Date.Parse(dtRecords.Rows(lp).Item("Date")).ToShortDateString, prnfnt, System.Drawing.Brushes.Black, rect1, drawformat)

                    Else
                        e.Graphics.DrawString(dtRecords.Rows(lp).Item("Date").ToString, prnfnt, System.Drawing.Brushes.Black, rect1, drawformat)
                    End If
                    rect1.X = rect1.X + rect1.Width
                    rect1.Width = colwidth - 50
                    e.Graphics.DrawString(dtRecords.Rows(lp).Item("Jr").ToString, prnfnt, System.Drawing.Brushes.Black, rect1, drawformat)
                    rect1.X = rect1.X + rect1.Width
                    rect1.Width = colwidth - 40
                    e.Graphics.DrawString(dtRecords.Rows(lp).Item("Type").ToString, prnfnt, System.Drawing.Brushes.Black, rect1, drawformat)
                    rect1.X = rect1.X + rect1.Width
                    rect1.Width = colwidth - 40
                    e.Graphics.DrawString(dtRecords.Rows(lp).Item("AccountNo").ToString, prnfnt, System.Drawing.Brushes.Black, rect1, drawformat)
                    rect1.X = rect1.X + rect1.Width
                    rect1.Width = colwidth + 40
                    If flagtotal = True Then
                        e.Graphics.DrawString(dtRecords.Rows(lp).Item("Name").ToString, prnfntTotal, System.Drawing.Brushes.Black, rect1, drawformat)
                    Else
                        e.Graphics.DrawString(dtRecords.Rows(lp).Item("Name").ToString, prnfnt, System.Drawing.Brushes.Black, rect1, drawformat)

                    End If
                    rect1.X = rect1.X + rect1.Width
                    rect1.Width = colwidth + 70
                    e.Graphics.DrawString(dtRecords.Rows(lp).Item("Description").ToString, prnfnt, System.Drawing.Brushes.Black, rect1, drawformat)


                    rect1.X = rect1.X + rect1.Width
                    rect1.Width = colwidth + 30
                    ' Each line fills only one of Debit or Credit; the other cell is unset, is not
                    ' numeric and prints blank.
                    If IsNumeric(dtRecords.Rows(lp).Item("Debit")) Then
                        If flagtotal = True Then
                            e.Graphics.DrawString(CDec(dtRecords.Rows(lp).Item("Debit")).ToString(strRoundDec), prnfntTotal, System.Drawing.Brushes.Black, rect1, drawformatRight)
                        Else
                            e.Graphics.DrawString(CDec(dtRecords.Rows(lp).Item("Debit")).ToString(strRoundDec), prnfnt, System.Drawing.Brushes.Black, rect1, drawformatRight)
                        End If
                    End If

                    ' Credit starts 30 units past the end of the Debit cell and is 30 units
                    ' narrower than its heading, so its right edge lands where the heading's does.
                    ' With colwidth 112 both end 896 units from the left margin, which keeps the
                    ' right-aligned figures under the right-aligned heading.
                    rect1.X = rect1.X + rect1.Width + 30
                    rect1.Width = colwidth
                    If IsNumeric(dtRecords.Rows(lp).Item("Credit")) Then
                        If flagtotal = True Then
                            e.Graphics.DrawString(CDec(dtRecords.Rows(lp).Item("Credit")).ToString(strRoundDec), prnfntTotal, System.Drawing.Brushes.Black, rect1, drawformatRight)
                        Else
                            e.Graphics.DrawString(CDec(dtRecords.Rows(lp).Item("Credit")).ToString(strRoundDec), prnfnt, System.Drawing.Brushes.Black, rect1, drawformatRight)
                        End If
                    End If
                    rect1.X = rect1.X + rect1.Width + 30

                    lnOffsetHead = e.MarginBounds.Left
                    lnOffsetBody = lnOffsetBody + tlines
                    cc = cc + 1
                    lp = lp + 1
                End While


            End If

            ' More pages are requested while rows remain. After the last row, one more page is
            ' requested when less than the space held back at the bottom is left, and that page
            ' draws no rows because lp already equals the row count.
            If lp < dtRecords.Rows.Count Then
                e.HasMorePages = True
            Else
                If e.MarginBounds.Bottom - lnOffsetBody < printleft + belowtlines Then
                    e.HasMorePages = True
                Else
                    e.HasMorePages = False
                End If

            End If

            ' pc counts the pages drawn in this run, giving the footer its current page number
            ' against pt.
            pc = pc + 1
            PrintFunctions.printStandardFooter(pc, pt, e)
            prnfntHead.Dispose()
            prnfntBody.Dispose()
            prnfnt.Dispose()
            prnfntTotal.Dispose()
            prnFontSmall.Dispose()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Title), ex, False)

        End Try

    End Sub

    ''' <summary>
    ''' Runs at the start of every print run, both for the preview and for the real print, so each
    ''' run starts at row 0 and page 1.
    ''' </summary>
    Private Sub BeginPrint(sender As Object, e As System.Drawing.Printing.PrintEventArgs)

        lp = 0
        pc = 0
        pt = 0
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        stdexcel()

    End Sub

    Private Sub stdexcel()
        'copy datatable to excel
        Dim md As New ExcelPrintData
        ' Hands the whole display table, totals rows included, to the spreadsheet export helper.
        md.CopyToExcel(dtRecords, "")
    End Sub

    ''' <summary>
    ''' Every date change reloads once lf is 1, including changes made by the previous and next
    ''' buttons.
    ''' </summary>
    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)

        If lf = 0 Then Exit Sub
        loadJournalDetails()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' lf is held at 0 while the format changes and the date is cleared and set back. The picker
    ''' therefore redisplays the same date in the new format without a reload for each assignment,
    ''' and a single load follows with the new day or month interval.
    ''' </summary>
    Private Sub chkMonthInterval_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        lf = 0
        setDateFormat()

        Dim dt As Date = DatePickerTransaction.SelectedDate
        DatePickerTransaction.SelectedDate = Nothing
        DatePickerTransaction.SelectedDate = dt
        lf = 1
        loadJournalDetails()
    End Sub

    ''' <summary>
    ''' Day mode uses the application's display date format and month mode shows the month name and
    ''' year. Writing the format into the first method parameter of the strFormat2 provider and
    ''' refreshing it makes bindings on that resource re-run with the new format.
    ''' </summary>
    Private Sub setDateFormat()
        Dim dataprov As ObjectDataProvider = CType(Me.Resources("strFormat2"), ObjectDataProvider)
        If Not chkMonthInterval.IsChecked Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"
            dataprov.MethodParameters(0) = settings.getDisplayDateformat()
        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"
            dataprov.MethodParameters(0) = "MMMM  yyyy"
        End If

        dataprov.Refresh()
    End Sub

    Private Sub btnSelectNewDate_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Shows a range dialog centred on the primary screen, prefilled with the current bounds,
        ' which are both Now until a range has been chosen.
        Dim chgd As New CmpFromToDialog
        chgd.Top = (SystemParameters.PrimaryScreenHeight - chgd.Height) / 2
        chgd.Left = (SystemParameters.PrimaryScreenWidth - chgd.Width) / 2
        chgd.DateFrom.SelectedDate = fromDate
        chgd.DateTo.SelectedDate = tillDate
        chgd.ShowDialog()

        ' DialogResult is a nullable Boolean; a cancel or close leaves it False or Nothing, and
        ' the current data stays.
        If chgd.DialogResult = True Then
            ' The day picker is dimmed while a custom range is in use, and the page reloads with
            ' the chosen bounds.
            DatePickerTransaction.Opacity = 0.1
            fromDate = chgd.DateFrom.SelectedDate
            tillDate = chgd.DateTo.SelectedDate

            loadJournalDetails()
        End If
    End Sub

    ''' <summary>
    ''' Steps the picker back one day or one month, and the date-changed handler then reloads.
    ''' AddMonths keeps the day where it can and clamps it otherwise, so 31 March steps back to 28
    ''' or 29 February.
    ''' </summary>
    Private Sub btnPreviousDay_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Not chkMonthInterval.IsChecked Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(-1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(-1)

        End If
    End Sub


    Private Sub btnNextDay_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Not chkMonthInterval.IsChecked Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(1)
        End If
    End Sub


    Private Sub chkShowSummary_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        loadJournalDetails()
    End Sub

    ''' <summary>
    ''' Fetches the journal lines for the selected interval and rebuilds dtRecords so that each run
    ''' of lines with the same Jr becomes a block followed by a totals row. It then refreshes both
    ''' caption lines, the grid from its first page and the interval label. Lines are taken in the
    ''' order the service returns them, so a Jr appearing in two separate runs produces two blocks.
    ''' </summary>
    Private Sub loadJournalDetails()
        If lf = 0 Then Exit Sub

        Dim pload As New glData
        ' Builds the request interval from the picker, the interval mode, the custom bounds and
        ' the all-periods check box; when it reports failure nothing is reloaded and the previous
        ' table stays.
        If Not settings.DateInterval(DatePickerTransaction, pload, Convert.ToBoolean(chkMonthInterval.IsChecked), fromDate, tillDate, chkViewAllPeriods.IsChecked) Then
            Exit Sub
        End If
        ' Totals are cleared only after the interval is accepted, so a rejected interval leaves
        ' the old captions matching the old table.
        totalSumCr = 0
        totalSumDr = 0

        Me.Cursor = System.Windows.Input.Cursors.Wait

        Try

            Dim records As New DataTable
            ' A new service channel is used for each load. It is closed after a successful call;
            ' if the call or the close fails it is aborted and the error rethrown, so the outer
            ' handler logs it and restores the cursor.
            Dim accTS As gartara.IAccountsJ = ChannelFactoryAJ.CreateChannel

            Try
                records = accTS.gjTrnsLoad(False, False, 0, pload, My.Settings.UserID, m_UserS).Tables(0)
                CType(accTS, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(accTS, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try

            Dim prevDesc As String = ""
            Dim prevJr As Integer = 0
            Dim DrSum, CrSum As Decimal
            Dim currJr As Integer = 0
            Dim tranCount = 0
            Dim row As DataRow

            ' Starting from the first line's Jr keeps that line from closing an empty block. With
            ' no lines, the table ends up with columns but no rows and no totals row.
            If records.Rows.Count > 0 Then
                prevJr = records.Rows(0).Item("Jr")
            End If

            ' Rows and columns are cleared and redefined on every load. All columns are strings,
            ' so amounts are stored as text and read back with CDec or IsNumeric by the grid and
            ' the printout.
            dtRecords.Clear()
            dtRecords.Columns.Clear()

            dtRecords.Columns.Add("Date", GetType(String))
            dtRecords.Columns.Add("Jr", GetType(String))
            dtRecords.Columns.Add("Type", GetType(String))
            dtRecords.Columns.Add("AccountNo", GetType(String))
            dtRecords.Columns.Add("Name", GetType(String))
            dtRecords.Columns.Add("Description", GetType(String))
            dtRecords.Columns.Add("Debit", GetType(String))
            dtRecords.Columns.Add("Credit", GetType(String))
            dtRecords.Columns.Add("Tag", GetType(String))
            dtRecords.MinimumCapacity = records.Rows.Count
            Dim cc As Integer
            For cc = 0 To records.Rows.Count - 1

                ' A change of Jr closes the previous block: a totals row with its debit and credit
                ' sums is added, the sums are added to the page totals and reset, and the
                ' description memory is cleared so the new block shows its first description.
                If prevJr <> CInt(records.Rows(cc).Item("Jr")) Then
                    'display sum of prev transaction
                    row = dtRecords.NewRow
                    row.Item("Jr") = ""
                    row.Item("Tag") = "TOTALS"
                    row.Item("Description") = "Totals:"
                    row.Item("AccountNo") = ""
                    row.Item("Date") = ""
                    row.Item("Type") = ""
                    row.Item("Name") = ""
                    row.Item("Credit") = CrSum
                    row.Item("Debit") = DrSum
                    dtRecords.Rows.Add(row)
                    tranCount = tranCount + 1
                    totalSumDr = totalSumDr + DrSum
                    totalSumCr = totalSumCr + CrSum
                    DrSum = 0
                    CrSum = 0

                    'end prev transaction

                    prevDesc = ""
                    prevJr = records.Rows(cc).Item("Jr")
                End If

                row = dtRecords.NewRow
                row.Item("Tag") = ""
                ' A description is shown only when it differs from the previous line in the same
                ' block. Under Option Compare Text, descriptions that differ only in letter case
                ' count as equal, and the repeat is left blank.
                If prevDesc <> records.Rows(cc).Item("Description").ToString Then
                    prevDesc = records.Rows(cc).Item("Description").ToString
                    row.Item("Description") = records.Rows(cc).Item("Description").ToString
                Else
                    row.Item("Description") = ""
                End If
                ' Date, Jr and Type are filled only on the first line of a block, that is the very
                ' first row or a row right after a totals row. For lines with Jr 5, 5 and 7 this
                ' gives rows 5 (filled), 5 (blank), Totals, 7 (filled), Totals, and tranCount ends
                ' at 2.
                If dtRecords.Rows.Count = 0 Then
                    row.Item("Type") = records.Rows(cc).Item("Type")
                    row.Item("Date") = records.Rows(cc).Item("DateRaised")
                    row.Item("Jr") = records.Rows(cc).Item("Jr")
                ElseIf prevJr = CDec(records.Rows(cc).Item("Jr")) And dtRecords.Rows(dtRecords.Rows.Count - 1).Item("Tag").ToString <> "" Then
                    row.Item("Type") = records.Rows(cc).Item("Type")
                    row.Item("Date") = records.Rows(cc).Item("DateRaised")
                    row.Item("Jr") = records.Rows(cc).Item("Jr")
                Else
                    row.Item("Date") = ""
                    row.Item("Jr") = ""
                    row.Item("Type") = ""
                End If
                'INSERT VALUES
                row.Item("AccountNo") = records.Rows(cc).Item("AccountNo")
                row.Item("Name") = records.Rows(cc).Item("Name")
                Dim amount As Decimal = CDec(records.Rows(cc).Item("Value"))

                ' Negative values are debits shown as positive amounts, and everything else, zero
                ' included, is a credit. Values -100 and 100 under one Jr give Debit 100 on one
                ' row, Credit 100 on the next and a totals row of 100 and 100.
                If amount < 0 Then
                    row.Item("Debit") = Math.Abs(amount)
                    DrSum = DrSum + Math.Abs(amount)
                Else
                    row.Item("Credit") = amount
                    CrSum = CrSum + amount
                End If

                dtRecords.Rows.Add(row)
            Next
            'display totals, last row
            If records.Rows.Count > 0 Then
                ' The last block has no following Jr change to close it, so its totals row is
                ' added here; with no lines, no totals row is added and tranCount stays 0.
                tranCount = tranCount + 1
                row = dtRecords.NewRow
                row.Item("Jr") = ""
                row.Item("Tag") = "TOTALS"
                row.Item("Description") = "Totals:"
                row.Item("AccountNo") = ""
                row.Item("Date") = ""
                row.Item("Type") = ""
                row.Item("Name") = ""

                ' The closing totals row is stored unrounded like the other totals rows. The grid
                ' and print both parse it back with CDec.
                row.Item("Credit") = CrSum
                row.Item("Debit") = DrSum

                dtRecords.Rows.Add(row)
                totalSumDr = totalSumDr + DrSum
                totalSumCr = totalSumCr + CrSum

            End If
            ' Accepting changes leaves every row Unchanged before the table goes to the grid and
            ' the exports.
            dtRecords.AcceptChanges()
            ' tranCount equals the number of totals rows, so it counts journal blocks rather than
            ' lines.
            setHeader1(totalSumDr, totalSumCr, tranCount)
            setHeader2(totalSumDr, totalSumCr)

            setContent(True)
            txtInterval.Text = DateCaption(fromDate, tillDate)
            Me.Cursor = System.Windows.Input.Cursors.Arrow
        Catch ex As Exception
            Me.Cursor = System.Windows.Input.Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the first caption line as the interval text followed by the label and the
    ''' transaction count in dark blue.
    ''' </summary>
    Private Sub setHeader1(ByVal sumDr As Decimal, ByVal totalSumCr As Decimal, ByVal trancount As Integer)
        txtSubTitle2.Inlines.Clear()

        Dim rback1, rback2, rmid As Run
        'text back text
        rback1 = New Run("    Transactions: ")
        rback2 = New Run(trancount.ToString)
        rback2.Foreground = Brushes.DarkBlue
        rmid = New Run

        Dim rDate As Run = New Run(DateCaption(fromDate, tillDate))
        rDate.Foreground = Brushes.Black


        txtSubTitle2.Inlines.Add(rmid)
        txtSubTitle2.Inlines.Add(rDate)
        txtSubTitle2.Inlines.Add(rback1)
        txtSubTitle2.Inlines.Add(rback2)
    End Sub

    ''' <summary>
    ''' Rebuilds the balance caption as total debits prefixed "-" in dark red, a spacer, and total
    ''' credits prefixed "+" in green, each with the currency symbol and the current precision.
    ''' </summary>
    Private Sub setHeader2(ByVal sumDr As Decimal, ByVal totalSumCr As Decimal)
        txtSubTitle3.Inlines.Clear()

        Dim rback1, rback2, rmid As Run

        rback1 = New Run("- " & My.Settings.CurrencySymbol & sumDr.ToString(strRoundDec))
        rback1.Foreground = Brushes.DarkRed


        rmid = New Run("                    ")
        rmid.FontStyle = FontStyles.Italic
        rback2 = New Run("+ " & My.Settings.CurrencySymbol & totalSumCr.ToString(strRoundDec))
        rback2.Foreground = Brushes.Green

        txtSubTitle3.Inlines.Add(rback1)
        txtSubTitle3.Inlines.Add(rmid)
        txtSubTitle3.Inlines.Add(rback2)
        txtSubTitle3.ToolTip = "transactions balanced"
        ' The transform is cleared first so that a caption stretched by an earlier unbalanced load
        ' returns to normal.
        txtSubTitle3.LayoutTransform = Nothing
        ' Balance is judged after rounding both sides to the displayed precision. Debits of
        ' 100.004 and credits of 100.001 agree at 2 digits (100.00) but not at 4 (100.0040 against
        ' 100.0010); only in the second case is the caption stretched and its tooltip changed.
        If Decimal.Round(sumDr, decimalsInv) <> Decimal.Round(totalSumCr, decimalsInv) Then
            txtSubTitle3.LayoutTransform = CType(Me.Resources("FontStretchExpanded"), Transform)
            txtSubTitle3.ToolTip = "transactions not in balance"
        End If

    End Sub

    ''' <summary>
    ''' Ignored during setup; otherwise drops any custom range and reloads.
    ''' </summary>
    Private Sub cmbJournalSelect_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        fromDate = Now
        tillDate = Now
        loadJournalDetails()
        e.Handled = True
    End Sub

#Region "Page End compaion - current page no pagecount next previous"

    ''' <summary>
    ''' Underlines the text block under the mouse, and the leave handler removes the underline.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim ctrl As TextBlock = CType(e.Source, TextBlock)
        ctrl.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim ctrl As TextBlock = CType(e.Source, TextBlock)
        ctrl.TextDecorations = Nothing
    End Sub
    ''' <summary>
    ''' Jumps to the typed page number on Enter. A number above the page count is clamped to the
    ''' last page, so with 32 rows and 15 per page an entry of 5 becomes page 3 and the grid starts
    ''' at row 30.
    ''' </summary>
    Private Sub lblCurrentPage_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            If isWholeNumber.valid(lblCurrentPage.Text) Then
                If dtRecords.Rows.Count = 0 Then Exit Sub
                Dim goToPage As Integer = lblCurrentPage.Text
                If goToPage > CInt(System.Math.Ceiling(dtRecords.Rows.Count / rowspan)) Then
                    goToPage = CInt(System.Math.Ceiling(dtRecords.Rows.Count / rowspan))
                End If
                goToPage = goToPage - 1
                pagerowstartcount = rowspan * goToPage
                setContent(False)
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the last page: 32 rows give Ceiling(32 / 15) - 1 = 2, so the page starts at row 30.
    ''' </summary>
    Private Sub MouseUp_NavEndPage(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim goToPage As Integer = CInt(System.Math.Ceiling(dtRecords.Rows.Count / rowspan))
        goToPage = goToPage - 1
        pagerowstartcount = rowspan * goToPage
        setContent(False)
        e.Handled = True
    End Sub

#End Region

#Region "SET UP DYNAMIC GRID"


    ''' <summary>
    ''' Rebuilds the grid for the current page; with resetPageCount the page starts at row 0.
    ''' RGrid.SetUpContentGrid receives both indexes, the row count and the paging controls, and the
    ''' rows are then drawn from pagerowstartcount to pagerowendcount.
    ''' </summary>
    Private Sub setContent(ByVal resetPageCount As Boolean)
        If resetPageCount = True Then
            pagerowstartcount = 0
            pagerowendcount = 0
        End If

        RGrid.SetUpContentGrid(dg1, rowspan, pagerowstartcount, pagerowendcount, dtRecords.Rows.Count, txtRowCount, lblCurrentPage, lblPageCount, hypNext, hypPrevious)

        Dim columnoffset As Integer = 0

        Dim cc As Integer = 0
        ' Nine columns, indexes 0 to 8. The first four size to their content; Name, Description
        ' and column 6 share the spare width in a 1 : 1.5 : 1 ratio; Debit and Credit size to
        ' content but are at least 85 wide. Column 6 gets no header or cell, so it only spaces the
        ' description from the amounts.
        While cc <= 8 'start from 0 - number of columns to show
            Dim cd As New ColumnDefinition
            If cc = 0 Then
                cd.Width = New GridLength(1, GridUnitType.Auto)
            ElseIf cc = 1 Then
                cd.Width = New GridLength(1, GridUnitType.Auto)
            ElseIf cc = 2 Then
                cd.Width = New GridLength(1, GridUnitType.Auto)
            ElseIf cc = 3 Then
                cd.Width = New GridLength(1, GridUnitType.Auto)
            ElseIf cc = 4 Then
                cd.Width = New GridLength(1, GridUnitType.Star)
            ElseIf cc = 5 Then
                cd.Width = New GridLength(1.5, GridUnitType.Star)
            ElseIf cc = 6 Then
                cd.Width = New GridLength(1, GridUnitType.Star)
            ElseIf cc = 7 Then
                cd.Width = New GridLength(1, GridUnitType.Auto)
                cd.MinWidth = 85
            ElseIf cc = 8 Then
                cd.Width = New GridLength(1, GridUnitType.Auto)
                cd.MinWidth = 85
            End If
            dg1.ColumnDefinitions.Add(cd)
            cc = cc + 1
        End While


        Dim colcount As Integer = 9
        dg1.Children.Add(getColHeaderTextblock(0, 0, "Date", True, "Transaction date"))
        dg1.Children.Add(getColHeaderTextblock(0, 1, "Jr", True, "Journal reference"))
        dg1.Children.Add(getColHeaderTextblock(0, 2, "Type", True, "Transaction type"))
        dg1.Children.Add(getColHeaderTextblock(0, 3, "Account", True, "Account No"))
        dg1.Children.Add(getColHeaderTextblock(0, 4, "Name", True, "Account Name"))
        dg1.Children.Add(getColHeaderTextblock(0, 5, "Description", True, "Description"))
        dg1.Children.Add(getColHeaderTextblock(0, 7, "Debit", True, "Debit"))
        dg1.Children.Add(getColHeaderTextblock(0, 8, "Credit", True, "Credit"))

        ' Row 1 holds a dark grey bar across all nine columns under the headings, so data rows
        ' start at grid row 2.
        Dim rect As New Rectangle
        rect.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        rect.Stroke = Brushes.DarkGray
        rect.StrokeThickness = 2
        Grid.SetRow(rect, 1)
        Grid.SetColumn(rect, 0)
        Grid.SetColumnSpan(rect, colcount)
        dg1.Children.Add(rect)




        setBody(columnoffset, colcount)
    End Sub

    ''' <summary>
    ''' Adds cells for each table row of the current page, one grid row per table row starting at
    ''' row 2. Empty values get no element, so totals rows show only the description and amounts,
    ''' and continuation lines show no date, Jr or type.
    ''' </summary>
    Private Sub setBody(ByVal columnoffset As Integer, colspan As Integer)
        If pagerowstartcount < 0 Then Exit Sub
        If pagerowstartcount = pagerowendcount Then Exit Sub
        Dim row As Integer = 2
        Dim flagtotal As Boolean = False
        Dim currClmnNo As Integer = 0
        Dim debitcreditequal As Boolean = True
        Dim docounter As Integer
        For docounter = pagerowstartcount To pagerowendcount - 1
            flagtotal = False
            debitcreditequal = True
            ' Totals rows first get a panel from RGrid.StackPanel spanning all columns. It is
            ' added before that row's cells, so the cells render over it.
            If dtRecords.Rows(docounter).Item("Tag").ToString = "TOTALS" Then
                dg1.Children.Add(RGrid.StackPanel(row, 0, colspan))
                flagtotal = True
            End If

            If IsDate(dtRecords.Rows(docounter).Item("Date")) Then

                dg1.Children.Add(getContentTextblock(row, 0, CDate(dtRecords.Rows(docounter).Item("Date")).ToShortDateString, HorizontalAlignment.Left, False))
            End If

            ' Jr and account numbers become links only when they are whole numbers; any other
            ' value in those columns is not shown.
            If isWholeNumber.valid(dtRecords.Rows(docounter).Item("Jr").ToString) Then
                dg1.Children.Add(getTextblockJournalHyperLink(row, 1, dtRecords.Rows(docounter).Item("Jr").ToString))
            End If
            If dtRecords.Rows(docounter).Item("Type").ToString <> "" Then
                dg1.Children.Add(getContentTextblock(row, 2, dtRecords.Rows(docounter).Item("Type").ToString, HorizontalAlignment.Left, False))
            End If
            If isWholeNumber.valid(dtRecords.Rows(docounter).Item("AccountNo").ToString) Then
                dg1.Children.Add(getTextblockAccountTransactionsHyperLink(row, 3, dtRecords.Rows(docounter).Item("AccountNo").ToString, "1"))
            End If
            If dtRecords.Rows(docounter).Item("Name").ToString <> "" Then
                dg1.Children.Add(getContentTextblock(row, 4, dtRecords.Rows(docounter).Item("Name").ToString, HorizontalAlignment.Left, flagtotal, 3))
            End If
            If dtRecords.Rows(docounter).Item("Description").ToString <> "" Then
                dg1.Children.Add(getContentTextblock(row, 5, dtRecords.Rows(docounter).Item("Description").ToString, HorizontalAlignment.Left, flagtotal))
            End If
            If IsNumeric(dtRecords.Rows(docounter).Item("Debit")) Then
                If flagtotal = True Then
                    ' currClmnNo picks the colour for totals: 1 is dark red for Debit and 2 is
                    ' green for Credit. It keeps its last value on later rows, but
                    ' getContentTextblock reads it only for totals.
                    currClmnNo = 1

                End If
                ' Totals rows always hold both sums, so Credit can be parsed here. The flag set on
                ' the Debit cell is reused for the Credit cell, so both stretch together when the
                ' block is out of balance at the displayed precision.
                If flagtotal = True AndAlso Decimal.Round(CDec(dtRecords.Rows(docounter).Item("Debit")), decimalsInv) <> Decimal.Round(CDec(dtRecords.Rows(docounter).Item("Credit")), decimalsInv) Then
                    debitcreditequal = False
                End If
                dg1.Children.Add(getContentTextblock(row, 7, CDec(dtRecords.Rows(docounter).Item("Debit")).ToString(strRoundDec), HorizontalAlignment.Right, flagtotal, currClmnNo, debitcreditequal))
            End If
            If IsNumeric(dtRecords.Rows(docounter).Item("Credit")) Then
                If flagtotal = True Then
                    currClmnNo = 2
                End If
                dg1.Children.Add(getContentTextblock(row, 8, CDec(dtRecords.Rows(docounter).Item("Credit")).ToString(strRoundDec), HorizontalAlignment.Right, flagtotal, currClmnNo, debitcreditequal))
            End If
            row = row + 1
        Next
    End Sub

    ''' <summary>
    ''' Builds a plain grid cell. Totals cells are semi-bold, coloured by isDRColumn (1 dark red, 2
    ''' green, 3 black, other values keep the default) and stretched when IsBalanced is False. Every
    ''' cell gets a Copy menu item whose Tag holds the displayed text.
    ''' </summary>
    Private Function getContentTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal HorizontalAlignment As System.Windows.HorizontalAlignment, ByVal isTotal As Boolean, Optional ByVal isDRColumn As Integer = 0, Optional IsBalanced As Boolean = True) As TextBlock
        Dim tb As New TextBlock
        tb.Text = Text
        tb.Margin = getMargin(5, 0, 10, 0)
        tb.TextWrapping = TextWrapping.NoWrap
        tb.HorizontalAlignment = HorizontalAlignment
        tb.VerticalAlignment = VerticalAlignment.Center
        If isTotal = True Then
            tb.FontWeight = FontWeights.DemiBold
            If isDRColumn = 1 Then
                tb.Foreground = Brushes.DarkRed
            ElseIf isDRColumn = 2 Then
                tb.Foreground = Brushes.Green
            ElseIf isDRColumn = 3 Then
                tb.Foreground = Brushes.Black
            End If
            If Not IsBalanced Then
                tb.LayoutTransform = CType(Me.Resources("FontStretchExpanded"), Transform)
            End If
        Else
            tb.FontWeight = FontWeights.Normal
        End If

        Dim cmTextBlockMenu As New ContextMenu
        Dim trig As New MenuItem
        trig.Tag = Text
        trig.Header = "Copy"
        cmTextBlockMenu.Items.Add(trig)
        tb.ContextMenu = cmTextBlockMenu
        AddHandler trig.Click, AddressOf ContextMenuCopyTextBlockToClipBoard_Click

        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)

        Return tb
    End Function

    ''' <summary>
    ''' Copies the text kept in the item's Tag, which is the formatted value as shown rather than
    ''' the table value.
    ''' </summary>
    Private Sub ContextMenuCopyTextBlockToClipBoard_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim mi As MenuItem = CType(e.Source, MenuItem)
        Clipboard.SetText(mi.Tag.ToString)
    End Sub


#Region "General Ledger Account T View"

    ''' <summary>
    ''' Journal reference link: the Tag keeps the Jr text for the click handler, and the hover
    ''' handlers underline it.
    ''' </summary>
    Private Function getTextblockJournalHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Jr As String) As TextBlock

        Dim tb As New TextBlock
        tb.ToolTip = "View journal transaction"
        tb.Tag = Jr

        tb.Foreground = Brushes.Blue
        AddHandler tb.MouseUp, AddressOf HyperLinkforJournalNo_MouseUp
        AddHandler tb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler tb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave

        tb.Text = Jr
        tb.Margin = getMargin(5, 0, 10, 0)

        tb.HorizontalAlignment = HorizontalAlignment.Left
        tb.VerticalAlignment = VerticalAlignment.Center

        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)

        Return tb
    End Function

    ''' <summary>
    ''' Sets KeepAlive so that returning from the journal entry page keeps this page's state,
    ''' converts the Tag text to the journal number and navigates; afterwards the link turns dark
    ''' red to mark it as visited.
    ''' </summary>
    Private Sub HyperLinkforJournalNo_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        KeepAlive = True
        Dim tb As System.Windows.Controls.TextBlock = CType(e.Source, TextBlock)
        Dim Jr As Integer = tb.Tag
        Dim AccPage As New JournalEntryPage(Jr)
        KeepAlive = True 'stops reset of values for AJGJ page in case journal is balanced or not
        Dim NavigationService As Windows.Navigation.NavigationService = Windows.Navigation.NavigationService.GetNavigationService(Me)
        NavigationService.Navigate(AccPage)
        tb.Foreground = Brushes.DarkRed
    End Sub

    Private Sub TextBlockforHyperLink_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim ctrl As TextBlock = CType(e.Source, TextBlock)
        ctrl.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub TextBlockforHyperLink_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim ctrl As TextBlock = CType(e.Source, TextBlock)
        ctrl.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Account link: the account number is the visible text, and the click handler reads it from
    ''' there; the Tag holds the ledger argument passed in.
    ''' </summary>
    Private Function getTextblockAccountTransactionsHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal AccountID As String, ByVal Ledger As String) As TextBlock


        Dim tb As New TextBlock
        tb.Tag = Ledger
        tb.Text = AccountID

        tb.Foreground = Brushes.Blue
        AddHandler tb.MouseUp, AddressOf HyperLinkforAccountTransactions_MouseUp
        AddHandler tb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler tb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        tb.ToolTip = "View ledger account transactions"

        tb.Margin = getMargin(5, 0, 10, 0)

        tb.HorizontalAlignment = HorizontalAlignment.Left
        tb.VerticalAlignment = VerticalAlignment.Center


        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)

        Return tb
    End Function

    ''' <summary>
    ''' Keeps this page alive, opens the transactions of the account whose number is the link text,
    ''' and turns the link dark red.
    ''' </summary>
    Private Sub HyperLinkforAccountTransactions_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        KeepAlive = True
        Dim lbl As TextBlock = CType(e.Source, TextBlock)
        viewAccountTrans(CInt(lbl.Text))
        lbl.Foreground = Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' Column heading cell; alignleft chooses left or right alignment, and every caller here passes
    ''' True.
    ''' </summary>
    Private Function getColHeaderTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal alignleft As Boolean, ByVal tooltipText As String) As TextBlock
        Dim tb As New TextBlock
        tb.Margin = getMargin(5, 0, 10, 0)
        tb.Text = Text
        tb.ToolTip = tooltipText
        If alignleft = True Then
            tb.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Else
            tb.HorizontalAlignment = Windows.HorizontalAlignment.Right
        End If
        tb.VerticalAlignment = VerticalAlignment.Center
        tb.FontSize = 12
        tb.FontWeight = FontWeights.Normal
        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)

        Return tb
    End Function


    ''' <summary>
    ''' Builds a Thickness from four values; every cell here uses 5 on the left and 10 on the right.
    ''' </summary>
    Private Function getMargin(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer) As Thickness
        Dim m As New Thickness
        m.Bottom = bottom
        m.Left = left
        m.Right = right
        m.Top = top
        Return m
    End Function

#End Region

    ''' <summary>
    ''' Opens the account's ledger journal page in this page's navigation host, with KeepAlive set
    ''' so that the return keeps the current view.
    ''' </summary>
    Private Sub viewAccountTrans(ByVal accountid As Integer)
        Dim acc_gl_tran_details As New AccountGlJournalPage(accountid)
        KeepAlive = True 'stops reset of values for AJGJ page in case journal is balanced or not
        Dim NavigationService As Windows.Navigation.NavigationService = Windows.Navigation.NavigationService.GetNavigationService(Me)
        NavigationService.Navigate(acc_gl_tran_details)
    End Sub


#End Region

    ''' <summary>
    ''' Moves the grid back one page of 15 rows without resetting to the first page. With KeepAlive
    ''' cleared, a later Loaded event runs the full setup again.
    ''' </summary>
    Private Sub hypPrevious_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        KeepAlive = False ' to reset pagestart and pageend values
        pagerowstartcount = pagerowstartcount - rowspan
        setContent(False)
    End Sub

    Private Sub hypNext_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        KeepAlive = False
        ' Moves the grid forward one page of 15 rows, keeping the current page rather than
        ' resetting.
        pagerowstartcount = pagerowstartcount + rowspan
        setContent(False)
    End Sub

    ''' <summary>
    ''' Saves the check box states whenever the page unloads, including when it navigates to a
    ''' linked page.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        saveKeys()
    End Sub

    ''' <summary>
    ''' Writes the three check box states as "True" or "False" strings under the same current user
    ''' key that Page_Loaded reads, creating the parent and page keys when absent. Any registry
    ''' error is ignored, so unloading goes on regardless.
    ''' </summary>
    Private Sub saveKeys()
        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not (regKey Is Nothing) Then
                regKey.SetValue("decimals", chkDecimals.IsChecked.ToString)
                regKey.SetValue("month", chkMonthInterval.IsChecked.ToString)
                regKey.SetValue("allperiods", chkViewAllPeriods.IsChecked.ToString)

                regKey.Close()
            Else
                Dim subKey As Microsoft.Win32.RegistryKey
                Dim objMyKey As Microsoft.Win32.RegistryKey
                objMyKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                ' CreateSubKey opens the key when it already exists, so this branch also works
                ' when only the page key is absent.
                subKey = objMyKey.CreateSubKey("Beltevex")
                regKey = subKey.CreateSubKey(Me.Name)
                regKey.SetValue("decimals", chkDecimals.IsChecked.ToString)
                regKey.SetValue("month", chkMonthInterval.IsChecked.ToString)
                regKey.SetValue("allperiods", chkViewAllPeriods.IsChecked.ToString)
                regKey.Close()
                subKey.Close()
                objMyKey.Close()
            End If

        Catch ex As Exception
        End Try
    End Sub
End Class
