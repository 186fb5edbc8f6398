' Shows the general-ledger transactions of one bank account for a day, a month or a chosen
' from/till range, drawn into a hand-built paged grid. In reconcile mode it also lets the user
' tick rows as matched on the server and import a three-column CSV statement to count how many
' lines match. Page_Loaded restores settings from the registry and calls loadPage. loadPage
' fetches dtRecords through a service channel; setUpColumns and setUpStandardModeOnJournalLoad
' then derive the display columns and insert a brought-forward row; populateGrid writes the
' summary and setContent draws the current page. The lf flag blocks loadPage and the date and
' decimal handlers while controls are being set, so setup does not trigger extra loads. Printing,
' clipboard and Excel export all read the same dtRecords, and settings are written back to the
' registry on unload.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports System.Drawing.Printing
Imports VR.PrintPreview
Imports System.IO
Imports System.Text.RegularExpressions

Public Class ReconciliationPage
    ''' <summary>
    ''' lf is the load gate: 0 makes loadPage and the date and decimal handlers return early. lp is
    ''' the next dtRecords row to print, pc counts printed pages and pt holds the page total from
    ''' PrintFunctions; all three persist across PrintPage calls and are reset in BeginPrint.
    ''' </summary>
    Private lf As Integer, lp As Integer, pc As Integer, pt As Integer
    Private bankAccountID As Integer
    ''' <summary>
    ''' Replaced on every load and every sort. After a load, row 0 is the brought-forward row with
    ''' TransactionID -1.
    ''' </summary>
    Private dtRecords As New DataTable
    ''' <summary>
    ''' Header row for the account from Functions1.AccountBalanceGL; ledgerBal treats the account as
    ''' found only when it holds exactly one row.
    ''' </summary>
    Private m_dtHdr As New DataTable
    ''' <summary>
    ''' Collects CSV lines that matched no transaction; saveData writes it to XML after an import.
    ''' </summary>
    Private dtUnReconciledImports As New DataTable("Reconciled")

    ''' <summary>
    ''' Both are passed to settings.DateInterval on each load. They also date the brought-forward
    ''' row, the printed interval line and the interval caption.
    ''' </summary>
    Private fromDate As DateTime = Now, tillDate As DateTime = Now
    ''' <summary>
    ''' Paging window of the on-screen grid: setBody draws dtRecords rows from pagerowstartcount up
    ''' to one before pagerowendcount.
    ''' </summary>
    Private pagerowstartcount As Integer, pagerowendcount As Integer
    ''' <summary>
    ''' Rows per grid page. For example, 31 rows give Ceiling(31/15) = 3 pages, and the last page
    ''' starts at row 30.
    ''' </summary>
    Private rowspan As Integer = 15
    ''' <summary>
    ''' Folder for unmatched-import XML files. It is restored from and saved to the registry, and
    ''' falls back to filepaths.BankReconciliation when empty or missing.
    ''' </summary>
    Private filepath As String = ""
    ''' <summary>
    ''' Full name of the last XML file written by saveData; the file label's click handler opens it.
    ''' </summary>
    Private fullpath As String = ""
    Private isUpdatedFlag As Boolean

    ''' <summary>
    ''' Set together by setDecimalPoints. strRoundDec is the format string used for every money
    ''' value in the grid, the summary and the printout.
    ''' </summary>
    Private decimalsInv As Integer = 2
    Private strRoundDec As String = "N2"
    ''' <summary>
    ''' Fixed at construction. It decides whether the last visible column is Balance or Matched,
    ''' which summary is shown and which columns are hidden.
    ''' </summary>
    Private m_reconcile As Boolean = False


    ''' <summary>
    ''' InitializeComponent must run before setReconcileMode, because that call changes the
    ''' visibility of controls created by the markup.
    ''' </summary>
    Public Sub New(ByVal accid As Integer, reconcileMode As Boolean)

        bankAccountID = accid
        InitializeComponent()
        m_reconcile = reconcileMode
        setReconcileMode(reconcileMode)

    End Sub


    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' A page kept alive while the user visits a journal or deposit/expense page returns
            ' here with its grid, paging and settings untouched, so nothing is reloaded.
            If KeepAlive = True Then Return
            ' lf stays 0 while the date picker and checkboxes are set, so their change events do
            ' not each start a load.
            lf = 0

            If Not KeepAlive Then
                statBarSettings()
                tableSchema()

                ' Missing values default to 2 decimals (1 means checked) and the day interval (0).
                ' saveIndexes stores the flags as "True"/"False" strings, which CBool reads back.
                Dim reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\ReconciliationRpt", True)
                If reg IsNot Nothing Then
                    chkDecimals.IsChecked = CBool(reg.GetValue("decimals", 1))
                    filepath = reg.GetValue("filepath", "").ToString
                    chkMonthInterval.IsChecked = CBool(reg.GetValue("month", 0))
                    reg.Close()

                End If
                ' The date format must be applied before the picker's date is set, so the first
                ' display already uses the day or month format.
                setDateFormat()
                DatePickerTransaction.SelectedDate = Now
                ' An empty stored path falls back to the application's default reconciliation
                ' folder.
                If filepath = "" Then filepath = filepaths.BankReconciliation()
                lblPDFfilename.ToolTip = "import reconciliation report; file path: " & filepath
            End If

            ' Opening the gate just before the explicit loadPage means the page loads exactly once
            ' on first display.
            lf = 1
            setDecimalPoints()
            loadPage()
            DatePickerTransaction.Focus()

        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Resetting the range to Now drops any custom from/till range and reloads from the picker's
    ''' interval.
    ''' </summary>
    Private Sub btnClearAll_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        fromDate = Now
        tillDate = Now
        loadPage()
    End Sub

    Private Sub statBarSettings()
        ' The suffix is added only when missing, so a repeated load does not append it twice.
        If m_reconcile = True AndAlso Not (Title & "").EndsWith(" (Reconciliation)") Then
            Title = Title & " (Reconciliation)"
            WindowTitle = WindowTitle & " (Reconciliation)"
        End If
        ' ledgerBal fills the account header and balance line; a False result only means the
        ' details could not be read, and that failure has already been logged.
        If Not ledgerBal() = True Then Return

    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        ' Opens the bank section of the user manual in a separate window centred on screen.
        Dim helpfile As New ManualWindow(UserManual.BankIndex, WindowTitle)
        helpfile.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        helpfile.Show()
    End Sub


    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)

        ' Returns to the previous page when there is history; otherwise it goes to the dashboard.
        If NavigationService.CanGoBack = True Then
            NavigationService.GoBack()
        Else
            Dim nextpage As NavigationService = NavigationService.GetNavigationService(Me)
            Dim targetPage As New DashboardPage
            nextpage.Navigate(targetPage)
        End If
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' Copies the whole current table in its current sort order, including the brought-forward
        ' row.
        Clipboard.SetDataObject(Strings2.TableToString(dtRecords, True), True)

    End Sub


    ''' <summary>
    ''' Checked means 2 decimals and unchecked means 4; the checkbox caption shows the precision now
    ''' in use.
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
    ''' PaidIn, PaidOut and Balance are formatted as strings at load time, so changing precision
    ''' requires a fresh loadPage rather than a redraw. The custom range is reset as well.
    ''' </summary>
    Private Sub chkDecimals_Click(sender As Object, e As RoutedEventArgs)
        If lf = 0 Then Return
        fromDate = Now
        tillDate = Now
        setDecimalPoints()
        loadPage()
        DatePickerTransaction.Focus()
        e.Handled = True
    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        If PrinterSettings.InstalledPrinters.Count <= 0 Then
            MsgBox("No installed printers found", MsgBoxStyle.OkOnly, Title)
            Exit Sub
        End If

        ' The user previews first; printing happens only when the preview dialog returns OK.
        setdgvPreview_Print()

    End Sub
    ''' <summary>
    ''' The preview renders every page through PrintPage, and docPrint.Print renders them again.
    ''' PrintDocument raises BeginPrint at the start of each pass, which resets the row and page
    ''' counters. The preview window is sized to 65% of the primary screen.
    ''' </summary>
    Private Sub setdgvPreview_Print()
        Try
            Dim docPrint As New System.Drawing.Printing.PrintDocument()
            AddHandler docPrint.PrintPage, AddressOf PrintPage
            AddHandler docPrint.BeginPrint, AddressOf BeginPrint
            Dim PrintPreview As New EnhancedPrintPreviewDialog()
            With PrintPreview
                .Width = (System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65)
                .Height = (System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65)
                .PrintPreviewControl.Zoom = 1
            End With

            docPrint.DocumentName = Title
            docPrint.DefaultPageSettings.Landscape = False
            docPrint.PrinterSettings.Copies = 1
            PrintPreview.Document = docPrint
            Dim result As System.Windows.Forms.DialogResult = PrintPreview.ShowDialog()
            If result = System.Windows.Forms.DialogResult.OK Then docPrint.Print()
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToPrint(Title), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Each page repeats the same header block: title, logo, account name, balance, date interval,
    ''' summary and a rule. Column headings and as many rows as fit then follow, starting at row lp.
    ''' The page decides from lp whether another page is needed.
    ''' </summary>
    Private Sub PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Try
            Dim newfont As New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Regular) 'Title
            Dim productFont As New System.Drawing.Font("Times New Roman", 10, System.Drawing.FontStyle.Regular) 'Title
            Dim fontText As New System.Drawing.Font("Arial", 7)
            Dim xPos As Single = e.MarginBounds.Left
            Dim smallfont As New System.Drawing.Font("Arial", 8)
            Dim yPos As Single = e.MarginBounds.Top
            Dim height As Single = fontText.GetHeight(e.Graphics)
            Dim heightsmall As Single = smallfont.GetHeight(e.Graphics)
            Dim heightTitle As Single = newfont.GetHeight(e.Graphics)
            Dim bottomMargin As Single = 35, colWidth As Integer

            ' colWidth is an Integer, so the width divided by 6 is rounded. With a 650-unit margin
            ' width, colWidth is 108 and the columns get 73, 58, 193, 108, 108 and 108 units. That
            ' totals 648, because the −35, −50 and +85 adjustments cancel out.
            colWidth = e.MarginBounds.Right - e.MarginBounds.Left
            colWidth /= 6
            ' Each printed row is twice the height of the 8-point font, although the row text
            ' itself uses the 7-point font.
            Dim rowheight As Single = heightsmall * 2

            Dim contentheight As Single = 0
            Dim gridheight As Single = 0
            Dim remainder As Single = 0
            Dim fmtString As New System.Drawing.StringFormat
            fmtString.Trimming = System.Drawing.StringTrimming.EllipsisCharacter
            Dim fmtStringCentre As New System.Drawing.StringFormat
            fmtStringCentre.Alignment = System.Drawing.StringAlignment.Center
            Dim fmtStringRight As New System.Drawing.StringFormat
            fmtStringRight.Alignment = System.Drawing.StringAlignment.Far
            Dim rect As New System.Drawing.RectangleF(xPos, yPos, colWidth, height)
            e.Graphics.DrawString(Title, newfont, System.Drawing.Brushes.Black, xPos, yPos)
            Dim startX As Single = 0, startY As Single = 0
            Dim logoXPos As Single
            ' The logo's x position is the centre of the margin area plus 110.
            startX = (e.MarginBounds.Right - e.MarginBounds.Left)
            startX = startX / 2
            startX += e.MarginBounds.Left
            startY = 0
            logoXPos = startX + 110

            '  logo
            Dim imageData() As Byte = AttributeCache.CompanyLogo()
            If imageData IsNot Nothing Then
                Dim ms As New MemoryStream(imageData)
                ms.Position = 0
                Dim logoImage As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                e.Graphics.DrawImage(logoImage, logoXPos, yPos - heightTitle, logoImage.Width, logoImage.Height)
                logoImage.Dispose()
                ms.Dispose()
            End If

            yPos += heightTitle
            yPos += heightTitle


            e.Graphics.DrawString(subTitle1.Text, productFont, System.Drawing.Brushes.Black, xPos, yPos)
            yPos += heightTitle
            yPos += height

            ' The balance line reuses the on-screen tooltip ("Balance at …") as its label; when
            ' the account was not found the tooltip is Nothing and the label is empty.
            e.Graphics.DrawString(If(txtBalance.ToolTip, "").ToString & ":   " & txtBalance.Text, fontText, System.Drawing.Brushes.Black, xPos, yPos)
            yPos += height
            yPos += height

            e.Graphics.DrawString(pelrirex.Strings1.DateInterval(Strings2.DateCaption(fromDate, tillDate)), fontText, System.Drawing.Brushes.Black, xPos, yPos)
            yPos += height
            yPos += height

            e.Graphics.DrawString(txtSummary.Text, fontText, System.Drawing.Brushes.Black, xPos, yPos)
            yPos += height
            yPos += height

            Dim startpt As New System.Drawing.Point(e.MarginBounds.Left, yPos)
            Dim endpt As New System.Drawing.Point(e.MarginBounds.Right, yPos)

            e.Graphics.DrawLine(System.Drawing.Pens.Black, startpt, endpt)
            yPos += height

            ' pt is recomputed on every page from the row count and the space left below the
            ' header block. printStandardFooter uses it with pc.
            pt = PrintFunctions.getPagePTCount(dtRecords.Rows.Count, rowheight, contentheight, bottomMargin, yPos + heightTitle, e.MarginBounds.Bottom)

            ' Headings are drawn only while rows remain, so a page after the last row carries only
            ' the header block and footer.
            If lp < dtRecords.Rows.Count Then

                rect.Y = yPos
                rect.X = xPos
                rect.Width = colWidth - 35
                e.Graphics.DrawString("Date", fontText, System.Drawing.Brushes.Black, rect, fmtString)

                rect.X = rect.X + rect.Width
                rect.Width = colWidth - 50
                e.Graphics.DrawString("Type", fontText, System.Drawing.Brushes.Black, rect, fmtString)

                rect.X = rect.X + rect.Width
                rect.Width = colWidth + 85
                e.Graphics.DrawString("Description", fontText, System.Drawing.Brushes.Black, rect, fmtString)

                rect.X = rect.X + rect.Width
                rect.Width = colWidth
                e.Graphics.DrawString("Paid In", fontText, System.Drawing.Brushes.Black, rect, fmtStringRight)

                rect.X = rect.X + rect.Width
                rect.Width = colWidth
                e.Graphics.DrawString("Paid Out", fontText, System.Drawing.Brushes.Black, rect, fmtStringRight)

                ' The last heading follows the mode and matches the Balance or Matched cell chosen
                ' in the row loop below.
                If m_reconcile = False Then
                    rect.X = rect.X + rect.Width
                    rect.Width = colWidth
                    e.Graphics.DrawString("Balance", fontText, System.Drawing.Brushes.Black, rect, fmtStringRight)
                Else
                    rect.X = rect.X + rect.Width
                    rect.Width = colWidth
                    e.Graphics.DrawString("Matched", fontText, System.Drawing.Brushes.Black, rect, fmtStringRight)
                End If

                yPos += rowheight
                xPos = e.MarginBounds.Left
                Dim ln As Integer, countRowPerPage As Integer

                ' Rows that fit between the current yPos and the bottom margin less 35. With a
                ' bottom of 1000, yPos 300 and rowheight 26, Fix(665 / 26) gives 25 rows on this
                ' page.
                countRowPerPage = Fix((e.MarginBounds.Bottom - yPos - bottomMargin) / rowheight)
                While ln < countRowPerPage

                    ' All rows are printed; this page keeps whatever space is left.
                    If lp = dtRecords.Rows.Count Then

                        Exit While
                    End If
                    rect.X = xPos
                    rect.Y = yPos

                    ' Cells are placed by column name, so their order follows dtRecords' column
                    ' order. Columns not named here, such as Narrative, Jr, Value and
                    ' TransactionID, are not printed as separate columns.
                    For col As Integer = 0 To dtRecords.Columns.Count - 1
                        If dtRecords.Columns(col).ColumnName = "Date" Then
                            rect.Width = colWidth - 35
                            ' The date is turned into a string and parsed back; this relies on the
                            ' value's ToString form being readable by DateTime.Parse under the
                            ' current culture.
                            e.Graphics.DrawString(DateTime.Parse(dtRecords.Rows(lp)(col).ToString()).ToShortDateString(), fontText, System.Drawing.Brushes.Black, rect, fmtString)
                            rect.X = rect.X + rect.Width
                        ElseIf dtRecords.Columns(col).ColumnName = "Type" Then
                            rect.Width = colWidth - 50
                            e.Graphics.DrawString(dtRecords.Rows(lp)(col).ToString(), fontText, System.Drawing.Brushes.Black, rect, fmtString)
                            rect.X = rect.X + rect.Width
                        ElseIf dtRecords.Columns(col).ColumnName = "Description" Then
                            rect.Width = colWidth + 85
                            Dim nar As String = ""
                            ' A non-empty narrative is printed before the description, as
                            ' "narrative - description".
                            If dtRecords.Rows(lp)("Narrative").ToString() <> "" Then
                                nar = dtRecords.Rows(lp)("Narrative").ToString() & " - "
                            End If
                            e.Graphics.DrawString(nar & dtRecords.Rows(lp)(col).ToString(), fontText, System.Drawing.Brushes.Black, rect, fmtString)
                            rect.X = rect.X + rect.Width
                        ElseIf dtRecords.Columns(col).ColumnName = "PaidIn" Then
                            rect.Width = colWidth
                            ' A row fills only one of PaidIn or PaidOut, and the brought-forward
                            ' row fills neither. The empty cell fails IsNumeric and is printed as
                            ' it stands, which is blank.
                            If IsNumeric(dtRecords.Rows(lp)(col)) = True Then
                                e.Graphics.DrawString(CDec(dtRecords.Rows(lp)(col)).ToString(strRoundDec), fontText, System.Drawing.Brushes.Black, rect, fmtStringRight)
                            Else
                                e.Graphics.DrawString(dtRecords.Rows(lp)(col).ToString(), fontText, System.Drawing.Brushes.Black, rect, fmtStringRight)
                            End If
                            rect.X = rect.X + rect.Width
                        ElseIf dtRecords.Columns(col).ColumnName = "PaidOut" Then

                            rect.Width = colWidth
                            If IsNumeric(dtRecords.Rows(lp)(col)) = True Then
                                e.Graphics.DrawString(CDec(dtRecords.Rows(lp)(col)).ToString(strRoundDec), fontText, System.Drawing.Brushes.Black, rect, fmtStringRight)
                            Else
                                e.Graphics.DrawString(dtRecords.Rows(lp)(col).ToString(), fontText, System.Drawing.Brushes.Black, rect, fmtStringRight)
                            End If

                            rect.X = rect.X + rect.Width
                        ElseIf dtRecords.Columns(col).ColumnName = "Balance" And m_reconcile = False Then
                            rect.Width = colWidth

                            e.Graphics.DrawString(dtRecords.Rows(lp)(col).ToString(), fontText, System.Drawing.Brushes.Black, rect, fmtStringRight)
                            rect.X = rect.X + rect.Width
                        ElseIf dtRecords.Columns(col).ColumnName = "Matched" And m_reconcile = True Then
                            rect.Width = colWidth

                            e.Graphics.DrawString(dtRecords.Rows(lp)(col).ToString(), fontText, System.Drawing.Brushes.Black, rect, fmtStringRight)
                            rect.X = rect.X + rect.Width
                        End If
                    Next
                    xPos = e.MarginBounds.Left
                    yPos += rowheight
                    ln += 1
                    lp += 1
                End While

            End If

            ' More unprinted rows always request another page. Otherwise another page is requested
            ' only when less than bottomMargin remains below the last row drawn.
            If lp < dtRecords.Rows.Count Then
                e.HasMorePages = True
            ElseIf e.MarginBounds.Bottom - yPos < bottomMargin + remainder Then 'totalEstimatedheight
                e.HasMorePages = True
            Else
                e.HasMorePages = False
            End If


            ' pc is incremented before the footer, so the first page's footer receives 1.
            pc += 1
            PrintFunctions.printStandardFooter(pc, pt, e)
            newfont.Dispose()
            productFont.Dispose()
            fontText.Dispose()
            smallfont.Dispose()

        Catch ex As Exception

            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToPrint(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Each print or preview pass starts again from row 0 and page 0.
    ''' </summary>
    Private Sub BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
        lp = 0
        pc = 0
        pt = 0

    End Sub


    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdexcel()

    End Sub

    Private Sub stdexcel()
        ' Exports the current table as it stands, including the brought-forward row.
        Dim xprt As New ExcelPrintData
        xprt.CopyToExcel(dtRecords, "")
    End Sub
    ''' <summary>
    ''' Clearing the columns first lets this run on every full reload without Columns.Add throwing
    ''' for a duplicate name.
    ''' </summary>
    Private Sub tableSchema()

        dtUnReconciledImports.Columns.Clear()
        dtUnReconciledImports.Columns.Add("Date", GetType(DateTime))
        dtUnReconciledImports.Columns.Add("Description", GetType(String))
        dtUnReconciledImports.Columns.Add("Value", GetType(String))

    End Sub
#Region "GL data aquisition"


    ''' <summary>
    ''' Fills the account title and current-balance line from m_dtHdr. Any row count other than one
    ''' shows "not found" highlighted in yellow. The function returns False only when an exception
    ''' occurred, after logging it.
    ''' </summary>
    Private Function ledgerBal() As Boolean
        Try
            Cursor = Cursors.Wait

            m_dtHdr = Functions1.AccountBalanceGL(bankAccountID)
            subTitle1.Foreground = Brushes.Black
            subTitle1.Background = Brushes.White
            txtBalance.Inlines.Clear()
            subTitle1.Inlines.Clear()
            ' Exactly one header row means the account exists. Its ID is shown in grey before the
            ' name, and its balance is formatted with the currency symbol.
            If m_dtHdr.Rows.Count = 1 Then

                Dim accountID As New Run(m_dtHdr.Rows(0)("AccountID").ToString() & "      ")
                accountID.Foreground = Brushes.Gray
                accountID.FontWeight = FontWeights.DemiBold
                Dim accountName As New Run(m_dtHdr.Rows(0)("AccountName").ToString())
                accountName.Foreground = Brushes.Black
                accountName.FontWeight = FontWeights.DemiBold
                subTitle1.Inlines.Add(accountID)
                subTitle1.Inlines.Add(accountName)
                subTitle1.ToolTip = "Selected Account"

                Dim balanceLine As New Run(Strings2.BalanceSuffix(My.Settings.CurrencySymbol, CDec(m_dtHdr.Rows(0)("BalanceValue")), ""))
                balanceLine.Foreground = Brushes.Black
                txtBalance.Inlines.Add(balanceLine)
                txtBalance.ToolTip = "Balance at " & Now.ToString(settings.getDisplayDateformat())

            Else
                Dim strAtDate As New Run("Balance at " & Now.ToString(settings.getDisplayDateformat()) & ": ")
                Dim strNotFound As New Run("not found")
                strNotFound.Background = Brushes.Yellow
                txtBalance.Inlines.Add(strAtDate)
                txtBalance.Inlines.Add(strNotFound)
                ' Setting Text replaces the Inlines cleared above with a single message.
                subTitle1.Text = "Account not found"
                subTitle1.Background = Brushes.Yellow
                txtBalance.ToolTip = Nothing

            End If

            Cursor = Cursors.Arrow
        Catch ex As Exception

            Dim strmsg As String = Title & ",  Error - unable to get bank account details "
            ErrorLog.WriteMsg(strmsg, ex, False)
            Return False

        End Try
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Returns True when any row is Modified. Loads, match updates and summary redraws all call
    ''' AcceptChanges, so only edits made since the last of those calls count.
    ''' </summary>
    Private Function HasUpdatedRow() As Boolean

        For i = 0 To dtRecords.Rows.Count - 1
            If dtRecords.Rows(i).RowState = DataRowState.Modified Then
                Return True
            End If
        Next
        Return False
    End Function


    Private Sub Click_depositsnav_page(ByVal sender As Object, e As RoutedEventArgs)
        ' KeepAlive makes Page_Loaded skip its reload when the user navigates back here.
        KeepAlive = True
        Dim nextpage As NavigationService = NavigationService.GetNavigationService(Me)
        Dim targetPage As New BankOtherTransactionPage("DEP")
        nextpage.Navigate(targetPage)
    End Sub

    Private Sub Click_expensesnav_page(ByVal sender As Object, e As RoutedEventArgs)
        KeepAlive = True
        Dim nextpage As NavigationService = NavigationService.GetNavigationService(Me)
        Dim targetPage As New BankOtherTransactionPage("EXP")
        nextpage.Navigate(targetPage)
    End Sub


    ''' <summary>
    ''' Only reconcile mode shows the CSV import button and the import status bar.
    ''' </summary>
    Private Sub setReconcileMode(mode As Boolean)
        If mode = True Then
            btnImportFile.Visibility = System.Windows.Visibility.Visible
            statBarReconcile.Visibility = System.Windows.Visibility.Visible
        Else
            btnImportFile.Visibility = System.Windows.Visibility.Collapsed
            statBarReconcile.Visibility = System.Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = TextDecorations.Underline

    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = Nothing

    End Sub


    ''' <summary>
    ''' Lets the user choose the folder for unmatched-import XML files; the choice is saved to the
    ''' registry on unload.
    ''' </summary>
    Private Sub MouseUp_DocumentFilePath(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        setFilePath()


    End Sub

    Private Sub setFilePath()
        Dim dlg As System.Windows.Forms.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog
        ' The browser starts in the current folder only when that folder still exists.
        If My.Computer.FileSystem.DirectoryExists(filepath) = True Then
            dlg.SelectedPath = filepath
        End If

        ' Cancelling the dialog keeps the previous folder.
        If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            filepath = dlg.SelectedPath
        End If


    End Sub

    ''' <summary>
    ''' Opens the last XML file saved by an import through the system's file association. Any
    ''' failure to start it is ignored.
    ''' </summary>
    Private Sub MouseUp_HyperLinkPDF(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If My.Computer.FileSystem.FileExists(fullpath) = False Then
            MessageBox.Show("File not found", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If
        Try
            Dim myProcess As New Process()
            Dim myProcessStartInfo As New ProcessStartInfo(fullpath)
            myProcess.StartInfo = myProcessStartInfo
            myProcess.Start()
        Catch
            Return
        End Try

    End Sub



    ''' <summary>
    ''' The checkbox's Tag carries the TransactionID. The server is updated first. If that fails,
    ''' the box is flipped back so the screen keeps the stored state. On success the local row and
    ''' the reconciliation summary are updated without reloading from the server.
    ''' </summary>
    Private Sub UpdateDateMatched_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim ckbx As CheckBox = CType(e.Source, CheckBox)
        Dim trnID As Integer = CInt(ckbx.Tag)
        Dim matchval As Boolean = CBool(ckbx.IsChecked)
        If UpdateAsMatched(trnID, matchval) = False Then
            ckbx.IsChecked = Not matchval
            Return
        End If

        updateTableRecord(trnID, matchval)

        setSummaryLinesRecociliation()
    End Sub
    ''' <summary>
    ''' Updates only the first row with the given TransactionID. AcceptChanges keeps the row
    ''' Unchanged, so the local edit is not counted as pending.
    ''' </summary>
    Private Sub updateTableRecord(id As Integer, match As Boolean)
        For i = 0 To dtRecords.Rows.Count - 1
            If CInt(dtRecords.Rows(i)("TransactionID")) = id Then
                dtRecords.Rows(i)("Matched") = match
                dtRecords.AcceptChanges()
                Exit For
            End If
        Next

    End Sub
    ''' <summary>
    ''' Requires the bank/GL update permission before contacting the server. The channel is closed
    ''' on success, or aborted and the error rethrown so the outer handler logs it. A count of 0
    ''' from MarkAsReconciled means the server changed nothing, and is reported in the row-count
    ''' label.
    ''' </summary>
    Private Function UpdateAsMatched(TransactionID As Long, match As Boolean) As Boolean
        Try
            If Not UserPermissions.BankAndGLUpdates() Then Return False
            Cursor = Cursors.Wait

            Dim channel As gartara.IAccountsJ = globals5.ChannelFactoryAJ.CreateChannel()
            Dim tot As Integer
            Try
                tot = channel.MarkAsReconciled(TransactionID, match, My.Settings.UserID, globals1.m_UserS)
                CType(channel, System.ServiceModel.ICommunicationObject).Close()
            Catch
                CType(channel, System.ServiceModel.ICommunicationObject).Abort()
                Throw
            End Try
            If tot = 0 Then
                txtRowCount.Text = pelrirex.StringsE.TrnFailedAtServer()
                Cursor = Cursors.Arrow
                Return False
            End If
            dtRecords.AcceptChanges()
            Cursor = Cursors.Arrow
        Catch ex As Exception
            Cursor = Cursors.Arrow
            Dim msg As String = Title & " Unable to save matches"
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try
        Return True

    End Function


    Private Sub btnImportFile_Click(sender As Object, e As RoutedEventArgs)

        ' The selection dialog is centred manually on the primary screen.
        Dim impt As New acc_bank_recon_import_select_dlg
        impt.Top = (SystemParameters.PrimaryScreenHeight - impt.Height) / 2
        impt.Left = (SystemParameters.PrimaryScreenWidth - impt.Width) / 2
        impt.ShowDialog()

        If impt.DialogResult = True Then
            ' Only the first option (chk1) leads to an import; any other confirmed choice does
            ' nothing here.
            If (impt.chk1.IsChecked) Then
                ImportCSVDatePaidInPaidOut()
            End If
        Else
            Return
        End If

    End Sub




    ''' <summary>
    ''' Reads the whole chosen file and treats every line with exactly two commas as date,
    ''' description, value. For each parseable line with a numeric value, matchDatatable looks for a
    ''' transaction on the same day with the same amount. Lines with no match are collected in
    ''' dtUnReconciledImports. After importing, the page reloads, shows the three counts and saves
    ''' the unmatched lines to XML.
    ''' </summary>
    Private Sub ImportCSVDatePaidInPaidOut()
        Dim dlg As New Microsoft.Win32.OpenFileDialog()
        dlg.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
        dlg.FilterIndex = 2
        Dim data As String


        If dlg.ShowDialog() = True Then
            Try
                Dim fs As System.IO.StreamReader = New StreamReader(dlg.OpenFile())
                If fs Is Nothing Then
                    MessageBox.Show("No data loaded ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                    Return
                End If
                data = fs.ReadToEnd
                fs.Close()

                Dim strRegExp As String = ""

                ' Each of the three groups takes everything between commas, and Multiline makes ^
                ' and $ work per line. A line such as "<date>,Card payment,-12.50" gives the
                ' groups <date>, "Card payment" and "-12.50".
                strRegExp = "^([^,]*),([^,]*),([^,]*)$"
                Dim count As Integer = Regex.Matches(data, strRegExp, RegexOptions.Multiline).Count
                ' No line in the file has exactly three comma-separated fields.
                If count = 0 Then
                    MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
                    Return
                End If
                Dim row As Integer = 0, foundMatched As Integer = 0, foundNotMatched As Integer = 0
                ' Only this import's unmatched lines go into the XML file.
                dtUnReconciledImports.Clear()
                For Each csvMatch As Match In Regex.Matches(data, strRegExp, RegexOptions.Multiline)
                    Dim fields = New Object() {csvMatch.Groups(1).Value, csvMatch.Groups(2).Value, csvMatch.Groups(3).Value}

                    If fields.Count = 3 Then     ' some csv saved have lines with no content
                        ' Every line with three fields is counted, including a heading line. A
                        ' heading line then fails DateTime.Parse, so it shows the conversion
                        ' message and is neither matched nor unmatched.
                        row += 1
                        Try

                            Dim impValue As String = fields(0).ToString()
                            Dim impDate As DateTime = DateTime.Parse(fields(0).ToString())
                            ' A line whose value is not numeric is counted in row but in neither
                            ' the matched nor the not-matched total.
                            If IsNumeric(fields(2)) = True Then
                                ' Matching only counts lines; it does not change any row's Matched
                                ' flag.
                                Dim match_tot As Integer = matchDatatable(impDate, CDec(fields(2)))

                                If match_tot = 0 Then
                                    unMatchedImportsDatatable(impDate, fields(1).ToString(), CDec(fields(2)))
                                    foundNotMatched += 1

                                Else
                                    foundMatched += 1

                                End If
                            End If


                        Catch ex1 As FormatException
                            MessageBox.Show(String.Format("Unable to convert Date Column '{0}'.", csvMatch.Groups(1).Value))

                        End Try
                    End If

                Next
                'save
                If saveBatchMatchUpdates() = False Then Return
                ' loadPage replaces dtRecords from the server, so the counts are written after it
                ' and describe the file just read.
                loadPage()
                txtFileRecordsFounds.Text = "Import Records: " & row.ToString
                txtFileRecordsNotMatched.Text = "Not Matched: " & foundNotMatched.ToString
                txtFileRecordsMatched.Text = "Import Matched: " & foundMatched.ToString
                ' The file name is made from the account subtitle and the interval caption with
                ' whitespace removed, so each account and period gets its own file.
                saveData("UnMatched_" & Strings2.StripWhiteSpace(subTitle1.Text) & "_" & Strings2.StripWhiteSpace(txtInterval.Text))
            Catch ex As Exception
                ErrorLog.WriteMsg(pelrirex.StringsE.UnableToReadFileForImport(Title), ex, False)
            End Try
        Else
            Return
        End If

    End Sub


    ''' <summary>
    ''' Adds one unmatched import line to the table that saveData writes out.
    ''' </summary>
    Private Sub unMatchedImportsDatatable(TranDate As DateTime, Description As String, Value As Decimal)
        Dim row As DataRow = dtUnReconciledImports.NewRow()
        row("Date") = TranDate
        row("Description") = Description
        row("Value") = Value
        dtUnReconciledImports.Rows.Add(row)
    End Sub

#Region "datatableutility"
    ''' <summary>
    ''' Skips the brought-forward row (TransactionID -1) and compares dates by their short-date
    ''' string, which drops the time of day. A negative import amount is compared by absolute value
    ''' with PaidOut, and a non-negative one with PaidIn, both rounded to 2 places. For example,
    ''' -12.50 matches a same-day PaidOut of "12.50", or of "12.5000" at 4 decimals, since CDec
    ''' makes both 12.5. The result is 1 at the first hit and 0 otherwise.
    ''' </summary>
    Private Function matchDatatable(DateColumn As DateTime, matchValue As Decimal) As Integer
        Dim tot As Integer
        For i = 0 To dtRecords.Rows.Count - 1
            If CInt(dtRecords.Rows(i)("TransactionID")) <> -1 Then
                Dim Scolumn As String = CDate(dtRecords.Rows(i)("Date")).ToShortDateString
                Dim sStrTran As String = DateColumn.ToShortDateString
                If String.Compare(Scolumn, sStrTran) = 0 Then

                    ' An empty PaidOut or PaidIn cell fails IsNumeric, so a row is compared only
                    ' in the column that its own sign filled.
                    If matchValue < 0 Then
                        If IsNumeric(dtRecords.Rows(i)("PaidOut")) Then
                            If Math.Round(Math.Abs(matchValue), 2) = Math.Round(CDec(dtRecords.Rows(i)("PaidOut")), 2) Then
                                tot += 1
                                Exit For
                            End If
                        End If
                    Else
                        If IsNumeric(dtRecords.Rows(i)("PaidIn")) Then
                            If Math.Round(Math.Abs(matchValue), 2) = Math.Round(CDec(dtRecords.Rows(i)("PaidIn")), 2) Then
                                tot += 1
                                Exit For
                            End If
                        End If
                    End If
                End If

            End If
        Next
        Return tot
    End Function

    ''' <summary>
    ''' Writes a file only when some lines went unmatched. Otherwise fullpath and the label keep the
    ''' previous file.
    ''' </summary>
    Private Sub saveData(fileName As String)
        If dtUnReconciledImports.Rows.Count > 0 Then
            ' A folder that no longer exists falls back to the default reconciliation folder.
            If My.Computer.FileSystem.DirectoryExists(filepath) = False Then
                filepath = filepaths.BankReconciliation()
            End If
            ' IgnoreSchema writes only the row data, not the column types.
            dtUnReconciledImports.WriteXml(filepath & "\" & fileName & ".xml", System.Data.XmlWriteMode.IgnoreSchema)
            fullpath = filepath & "\" & fileName & ".xml"
            lblPDFfilename.Text = fileName & ".xml"

        End If

    End Sub

    Private Function saveBatchMatchUpdates() As Boolean
        Try

        Catch ex As Exception
            Dim msg As String = Title & " Unable to save matches"
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try
        Return True
    End Function


#End Region

    ''' <summary>
    ''' Each new date, whether picked or stepped with the previous/next buttons, reloads once the
    ''' page is open.
    ''' </summary>
    Private Sub DatePickerTransaction_SelectedDateChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Return
        loadPage()
        e.Handled = True

    End Sub

    Private Sub chkMonthInterval_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' With lf at 0, clearing and resetting the date forces the picker to redraw in the new
        ' format without firing two reloads. The single loadPage afterwards applies the new
        ' interval.
        lf = 0
        setDateFormat()
        Dim dt As DateTime = DatePickerTransaction.SelectedDate.Value
        DatePickerTransaction.SelectedDate = Nothing
        DatePickerTransaction.SelectedDate = dt
        lf = 1
        loadPage()

    End Sub

    Private Sub setDateFormat()
        ' The strFormat2 provider in the page resources takes the display format as its first
        ' method parameter. Refresh re-runs it so bound dates redraw in the new format.
        Dim val As ObjectDataProvider = CType(Resources("strFormat2"), ObjectDataProvider)
        If chkMonthInterval.IsChecked = Not True Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"
            val.MethodParameters(0) = settings.getDisplayDateformat()
        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"
            val.MethodParameters(0) = "MMMM  yyyy"
        End If
        val.Refresh()
    End Sub

    Private Sub btnPreviousDay_Click(ByVal sender As Object, e As RoutedEventArgs)

        ' Steps back one day, or one month in month mode; the date change then reloads through
        ' SelectedDateChanged.
        If chkMonthInterval.IsChecked = Not True Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(-1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(-1)
        End If

    End Sub

    Private Sub btnNextDay_Click(ByVal sender As Object, e As RoutedEventArgs)
        If chkMonthInterval.IsChecked = Not True Then
            ' Steps forward one day, or one month in month mode, reloading through
            ' SelectedDateChanged.
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(+1)
        End If

    End Sub

    ''' <summary>
    ''' The dialog opens with the current range. When confirmed, the range replaces the picker's
    ''' interval, the picker is faded and the page reloads.
    ''' </summary>
    Private Sub btnSelectNewDate_Click(ByVal sender As Object, e As RoutedEventArgs)
        Dim pickaDate As New CmpFromToDialog
        pickaDate.Top = (SystemParameters.PrimaryScreenHeight - pickaDate.Height) / 2
        pickaDate.Left = (SystemParameters.PrimaryScreenWidth - pickaDate.Width) / 2
        pickaDate.DateFrom.SelectedDate = fromDate
        pickaDate.DateTo.SelectedDate = tillDate
        pickaDate.ShowDialog()

        If pickaDate.DialogResult = True Then
            DatePickerTransaction.Opacity = 0.1
            fromDate = pickaDate.DateFrom.SelectedDate
            tillDate = pickaDate.DateTo.SelectedDate
            loadPage()
        End If
    End Sub


#Region "Load Page"
    Private Sub loadPage()

        ' loadPage does nothing until Page_Loaded or a handler has set lf to 1.
        If lf = 0 Then Return
        Dim period_GL As gartara.serviceDataContracts.glData
        ' settings.DateInterval builds the GL period from the picker, the month flag and the
        ' from/till dates. A False result skips the load and leaves the old table on screen.
        If Not settings.DateInterval(DatePickerTransaction, period_GL, CBool(chkMonthInterval.IsChecked), fromDate, tillDate, False) Then Return

        Cursor = Cursors.Wait
        Dim channel As gartara.IAccountsJ = Nothing
        Try
            channel = globals5.ChannelFactoryAJ.CreateChannel()
            dtRecords = channel.cjTrnsLoad(bankAccountID, period_GL, My.Settings.UserID, globals1.m_UserS)
            ' Marking columns as Hidden leaves them out of XML written from the table.
            ' TransactionID and Value are always hidden; Matched is hidden in standard mode and
            ' BalanceValue in reconcile mode.
            dtRecords.Columns("TransactionID").ColumnMapping = MappingType.Hidden
            dtRecords.Columns("Value").ColumnMapping = MappingType.Hidden
            If m_reconcile = False Then
                dtRecords.Columns("Matched").ColumnMapping = MappingType.Hidden
            Else
                dtRecords.Columns("BalanceValue").ColumnMapping = MappingType.Hidden
            End If
            ' The channel is closed before the table is reshaped. A failure at any step in the try
            ' aborts the channel and is logged.
            CType(channel, System.ServiceModel.ICommunicationObject).Close()
            ' Order matters: setUpColumns needs the raw Value, the brought-forward step needs
            ' PaidIn, PaidOut and Balance to exist, and populateGrid draws the finished table.
            setUpColumns()
            setUpStandardModeOnJournalLoad()
            populateGrid()

        Catch ex As Exception
            If channel IsNot Nothing Then CType(channel, System.ServiceModel.ICommunicationObject).Abort()
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title), ex, False)
        End Try
        Cursor = Cursors.Arrow
        DatePickerTransaction.Focus()


    End Sub

    ''' <summary>
    ''' Adds the three display columns at ordinals 5 to 7 when the server table lacks them, so the
    ''' table must already have at least five columns. Each row then fills one of them from Value.
    ''' For example, Value -12.5 sets PaidIn to "12.50", while Value 30 sets PaidOut to "30.00". The
    ''' other column stays DBNull.
    ''' </summary>
    Private Sub setUpColumns()



        If dtRecords.Columns.Contains("PaidIn") = False Then
            dtRecords.Columns.Add("PaidIn", GetType(String))
            dtRecords.Columns("PaidIn").SetOrdinal(5)
        End If
        If dtRecords.Columns.Contains("PaidOut") = False Then
            dtRecords.Columns.Add("PaidOut", GetType(String))
            dtRecords.Columns("PaidOut").SetOrdinal(6)
        End If
        If dtRecords.Columns.Contains("Balance") = False Then
            dtRecords.Columns.Add("Balance", GetType(String))
            dtRecords.Columns("Balance").SetOrdinal(7)
        End If

        For i = 0 To dtRecords.Rows.Count - 1
            If CDec(dtRecords.Rows(i)("Value")) < 0 Then

                dtRecords.Rows(i)("PaidIn") = Math.Abs(CDec(dtRecords.Rows(i)("Value"))).ToString(strRoundDec)
            Else
                dtRecords.Rows(i)("PaidOut") = CDec(dtRecords.Rows(i)("Value")).ToString(strRoundDec)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Every BalanceValue has its sign flipped: -200 becomes 200 and 150 becomes -150. The opening
    ''' balance is taken from the first row by adding back its Value under the same rule: after the
    ''' flip, row 0 with BalanceValue 200 and Value -50 gives 150. With no rows,
    ''' Functions1.PreviousBalance at fromDate is flipped the same way.
    ''' </summary>
    Private Sub setUpStandardModeOnJournalLoad()
        For i = 0 To dtRecords.Rows.Count - 1

            If CDec(dtRecords.Rows(i)("BalanceValue")) < 0 Then
                dtRecords.Rows(i)("BalanceValue") = Math.Abs(CDec(dtRecords.Rows(i)("BalanceValue")))
            Else
                dtRecords.Rows(i)("BalanceValue") = CDec(dtRecords.Rows(i)("BalanceValue")) * Decimal.MinusOne
            End If
        Next

        Dim balcredit As String = ""
        Dim balance As String = ""
        Dim balvalue As Decimal
        If dtRecords.Rows.Count > 0 Then

            If CDec(dtRecords.Rows(0)("Value")) < 0 Then

                balvalue = CDec(dtRecords.Rows(0)("BalanceValue")) - Math.Abs(CDec(dtRecords.Rows(0)("Value")))
            Else
                balvalue = CDec(dtRecords.Rows(0)("BalanceValue")) + CDec(dtRecords.Rows(0)("Value"))
            End If

            ' Both branches format the opening balance with the currency symbol at the current
            ' precision.
            balance = Strings2.BalanceSuffix(My.Settings.CurrencySymbol, balvalue, strRoundDec)

        Else
            balvalue = Functions1.PreviousBalance("gl", fromDate, bankAccountID)
            If balvalue < 0 Then
                balvalue = Math.Abs(balvalue)
            Else
                balvalue = balvalue * Decimal.MinusOne
            End If
            balance = Strings2.BalanceSuffix(My.Settings.CurrencySymbol, balvalue, strRoundDec)
        End If

        If balvalue = 0 Then
            balcredit = ""
        End If
        ' The brought-forward row fills every column by name, so the server table must supply
        ' Type, Narrative, Jr, Matched, Value and TransactionID.
        Dim row As DataRow = dtRecords.NewRow()
        row("Date") = fromDate
        row("Description") = CLabels.BalanceBroughtForward()
        row("Type") = ""
        row("Narrative") = ""
        row("PaidIn") = ""
        row("PaidOut") = ""
        row("Balance") = balance
        row("BalanceValue") = balvalue
        row("Jr") = ""
        row("Matched") = 0
        row("Value") = 0
        row("TransactionID") = -1
        ' After a load the brought-forward row sits at index 0. The matching, summary and grid
        ' loops skip it by this TransactionID, and its Value of 0 leaves getTotal unchanged.
        dtRecords.Rows.InsertAt(row, 0)

        ' Row 0 already received its Balance string above; every other row now gets the string
        ' formatted from its flipped BalanceValue.
        For i = 0 To dtRecords.Rows.Count - 1
            If i > 0 Then

                dtRecords.Rows(i)("Balance") = Strings2.BalanceSuffix(My.Settings.CurrencySymbol, CDec(dtRecords.Rows(i)("BalanceValue")), strRoundDec)
            End If
        Next
        ' Every row starts Unchanged, so HasUpdatedRow sees only later edits.
        dtRecords.AcceptChanges()

    End Sub

    ''' <summary>
    ''' Splits Value by sign: negatives are summed by absolute value and everything else as is.
    ''' PaidIn = True returns the negative sum, which matches setUpColumns placing negative Values
    ''' under PaidIn. For example, Values -50, 30 and 0 give 50 for True and 30 for False.
    ''' </summary>
    Private Function getTotal(PaidIn As Boolean) As Decimal
        Dim totIn, totOut As Decimal
        For i = 0 To dtRecords.Rows.Count - 1
            Dim billvalue As Decimal = CDec(dtRecords.Rows(i)("Value"))
            If billvalue < 0 Then
                totOut += Math.Abs(billvalue)
            Else
                totIn += billvalue
            End If
        Next

        If PaidIn = True Then
            Return totOut
        Else
            Return totIn
        End If

    End Function


    ''' <summary>
    ''' Draws the mode's summary, then rebuilds the grid from its first page and updates the
    ''' interval caption.
    ''' </summary>
    Private Sub populateGrid()

        If m_reconcile = False Then
            setSummaryLine()
        Else
            setSummaryLinesRecociliation()
        End If

        setContent(True)
        txtInterval.Text = Strings2.DateCaption(fromDate, tillDate)
    End Sub

    Private Sub setSummaryLine()
        txtSummary.Inlines.Clear()
        Dim paidInTitle As New Run("Paid In ")
        paidInTitle.FontStyle = FontStyles.Italic
        ' Paid In is the negative-Value total and Paid Out the non-negative total from getTotal.
        Dim paidInTotal As New Run(My.Settings.CurrencySymbol & getTotal(True).ToString(strRoundDec))
        paidInTotal.Foreground = Brushes.Green
        Dim paidOUtTitle As New Run("          Paid Out ")
        paidOUtTitle.FontStyle = FontStyles.Italic
        Dim paidOUtTotal As New Run(My.Settings.CurrencySymbol & getTotal(False).ToString(strRoundDec))
        paidOUtTotal.Foreground = Brushes.DarkRed

        txtSummary.Inlines.Add(paidInTitle)
        txtSummary.Inlines.Add(paidInTotal)
        txtSummary.Inlines.Add(paidOUtTitle)
        txtSummary.Inlines.Add(paidOUtTotal)
    End Sub
    ''' <summary>
    ''' Rows are split by Matched and by sign. "Paid In" shows negative Values and "Paid Out" shows
    ''' zero or positive ones, each as the matched total followed by the unmatched total after " -
    ''' ". The brought-forward row is left out of the counts.
    ''' </summary>
    Private Sub setSummaryLinesRecociliation()

        ' Accepting changes first keeps Matched edits made by updateTableRecord from being left as
        ' pending changes.
        dtRecords.AcceptChanges()
        Dim totMatchedNo As Integer, totNotMatchedNo As Integer, totMatchedCredit As Decimal, totMatchedIn As Decimal

        Dim totNotMatchedCredit As Decimal, totNotMatchedIn As Decimal

        ' For example, Values -20 matched, 40 unmatched and -5 unmatched give "Matched Lines: 1 -
        ' 2", "Paid In: 20.00 - 5.00" and "Paid Out: 0.00 - 40.00".
        For i = 0 To dtRecords.Rows.Count - 1
            If CInt(dtRecords.Rows(i)("TransactionID")) <> -1 Then
                If CBool(dtRecords.Rows(i)("Matched")) = True Then
                    totMatchedNo += 1
                Else
                    totNotMatchedNo += 1
                End If
                If CDec(dtRecords.Rows(i)("Value")) < 0 And CBool(dtRecords.Rows(i)("Matched")) = True Then

                    totMatchedCredit += Math.Abs(CDec(dtRecords.Rows(i)("Value")))
                ElseIf CDec(dtRecords.Rows(i)("Value")) >= 0 And CBool(dtRecords.Rows(i)("Matched")) = True Then
                    totMatchedIn += CDec(dtRecords.Rows(i)("Value"))
                ElseIf CDec(dtRecords.Rows(i)("Value")) >= 0 And CBool(dtRecords.Rows(i)("Matched")) = False Then
                    totNotMatchedIn += CDec(dtRecords.Rows(i)("Value"))

                ElseIf CDec(dtRecords.Rows(i)("Value")) < 0 And CBool(dtRecords.Rows(i)("Matched")) = False Then

                    totNotMatchedCredit += Math.Abs(CDec(dtRecords.Rows(i)("Value")))
                End If

            End If
        Next




        Dim totMatchedNoTitle As New Run("Matched Lines:  ")
        Dim totMatchedNoline As New Run(totMatchedNo.ToString)
        totMatchedNoline.FontWeight = FontWeights.Bold
        totMatchedNoline.Foreground = Brushes.Black

        Dim totNotMatchedNoline As New Run("  -  " & totNotMatchedNo.ToString)
        totNotMatchedNoline.FontWeight = FontWeights.Bold
        totNotMatchedNoline.Foreground = Brushes.DarkGray

        Dim totMatchedInTitle As New Run("     Paid In: ")

        Dim totMatchedInTotal As New Run(My.Settings.CurrencySymbol & totMatchedCredit.ToString(strRoundDec))
        totMatchedInTotal.Foreground = Brushes.Green
        totMatchedInTotal.FontWeight = FontWeights.Bold

        Dim totNotMatchedInTotal As New Run("  -  " & My.Settings.CurrencySymbol & totNotMatchedCredit.ToString(strRoundDec))
        totNotMatchedInTotal.FontWeight = FontWeights.Bold
        totNotMatchedInTotal.Foreground = Brushes.DarkGray

        Dim totMatchedOUtTitle As New Run("     Paid Out: ")
        Dim totMatchedOUtTotal As New Run(My.Settings.CurrencySymbol & totMatchedIn.ToString(strRoundDec))
        totMatchedOUtTotal.Foreground = Brushes.DarkRed
        totMatchedOUtTotal.FontWeight = FontWeights.Bold

        Dim totNotMatchedOUtTotal As New Run("  -  " & My.Settings.CurrencySymbol & totNotMatchedIn.ToString(strRoundDec))
        totNotMatchedOUtTotal.FontWeight = FontWeights.Bold
        totNotMatchedOUtTotal.Foreground = Brushes.DarkGray
        txtSummary.Inlines.Clear()
        txtSummary.Inlines.Add(totMatchedNoTitle)

        txtSummary.Inlines.Add(totMatchedNoline)
        txtSummary.Inlines.Add(totNotMatchedNoline)


        txtSummary.Inlines.Add(totMatchedInTitle)
        txtSummary.Inlines.Add(totMatchedInTotal)
        txtSummary.Inlines.Add(totNotMatchedInTotal)

        txtSummary.Inlines.Add(totMatchedOUtTitle)
        txtSummary.Inlines.Add(totMatchedOUtTotal)
        txtSummary.Inlines.Add(totNotMatchedOUtTotal)
    End Sub
    Private Sub lblCurrentPage_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)

        ' Only Enter and a whole number jump to a page; an empty table has no page to go to.
        If (e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Return) AndAlso mireto.isWholeNumber.valid(lblCurrentPage.Text) = True Then

            If dtRecords.Rows.Count = 0 Then
                Return
            End If

            Dim newpagenumber As Integer = CInt(lblCurrentPage.Text)
            ' Page numbers above the last page are clamped to it. With 31 rows, typing 9 becomes
            ' 3, giving a start row of 15 × 2 = 30.
            If newpagenumber > Math.Ceiling(dtRecords.Rows.Count / rowspan) Then
                newpagenumber = Math.Ceiling(dtRecords.Rows.Count / rowspan)
            End If
            newpagenumber -= 1
            pagerowstartcount = rowspan * newpagenumber
            setContent(False)
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Jumps to the last page: with 31 rows, Ceiling(31/15) = 3, so the start row is 30.
    ''' </summary>
    Private Sub MouseUp_NavEndPage(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim newpagenumber As Integer = Math.Ceiling(dtRecords.Rows.Count / rowspan)
        newpagenumber -= 1
        pagerowstartcount = rowspan * newpagenumber
        setContent(False)
        e.Handled = True
    End Sub
#Region "Grid Header and Body Content"


    ''' <summary>
    ''' Rebuilds the header, separator and body of the current page. Paging resets to the start on a
    ''' new load or sort. RGrid.SetUpContentGrid prepares dg1 and updates the row-count, page labels
    ''' and previous/next links.
    ''' </summary>
    Private Sub setContent(resetPageCount As Boolean)

        If resetPageCount = True Then

            pagerowstartcount = 0
            pagerowendcount = 0

        End If

        RGrid.SetUpContentGrid(dg1, rowspan, pagerowstartcount, pagerowendcount, dtRecords.Rows.Count, txtRowCount,
                          lblCurrentPage, lblPageCount, hypNext, hypPrevious)
        Dim c, columnoffset As Integer
        ' Columns 0 through Count − offset are shown, so reconcile mode shows one column more than
        ' standard mode (Matched in place of Balance, given the server's column order). Later
        ' columns in the table are never drawn.
        If m_reconcile = False Then
            columnoffset = 5
        Else
            columnoffset = 4
        End If
        ' c counts the column definitions added and is used as the span of the separator line and
        ' the row backgrounds.
        For cnt = 0 To dtRecords.Columns.Count - columnoffset

            c += 1
            Dim col = New ColumnDefinition()
            If dtRecords.Columns(cnt).ColumnName = "Description" Then
                col.Width = New GridLength(1, GridUnitType.Star)
                dg1.ColumnDefinitions.Add(col)
            ElseIf dtRecords.Columns(cnt).ColumnName = "Narrative" Then
                col.Width = New GridLength(1, GridUnitType.Star)
                col.MinWidth = 120
                dg1.ColumnDefinitions.Add(col)
            ElseIf dtRecords.Columns(cnt).ColumnName = "PaidIn" Then
                col.Width = New GridLength(1, GridUnitType.Auto)
                col.MinWidth = 100
                dg1.ColumnDefinitions.Add(col)

            ElseIf dtRecords.Columns(cnt).ColumnName = "PaidOut" Then
                col.Width = New GridLength(1, GridUnitType.Auto)
                col.MinWidth = 100
                dg1.ColumnDefinitions.Add(col)
            ElseIf dtRecords.Columns(cnt).ColumnName = "Type" Then
                col.Width = New GridLength(1, GridUnitType.Auto)
                col.MinWidth = 40
                dg1.ColumnDefinitions.Add(col)
            Else
                col.Width = New GridLength(1, GridUnitType.Auto)
                dg1.ColumnDefinitions.Add(col)

            End If

        Next

        ' Falls back to a span of 6 when the table has too few columns to add any.
        If c = 0 Then c = 6
        For colheader = 0 To dtRecords.Columns.Count - columnoffset

            ' Money and balance headings are right-aligned to sit over their figures. Column names
            ' are spaced by setMiddleSpace for display.
            If dtRecords.Columns(colheader).ColumnName = "PaidIn" OrElse dtRecords.Columns(colheader).ColumnName = "PaidOut" OrElse
                dtRecords.Columns(colheader).ColumnName = "Balance" Then

                dg1.Children.Add(getColHeaderTextblock(0, colheader, Strings2.setMiddleSpace(dtRecords.Columns(colheader).ColumnName), False, Strings2.setMiddleSpace(dtRecords.Columns(colheader).ColumnName)))
            Else
                dg1.Children.Add(getColHeaderTextblock(0, colheader, Strings2.setMiddleSpace(dtRecords.Columns(colheader).ColumnName), True, Strings2.setMiddleSpace(dtRecords.Columns(colheader).ColumnName)))
            End If

        Next

        ' Grid row 0 holds the headings and row 1 this separator, which is why body rows start at
        ' 2.
        Dim line = New System.Windows.Shapes.Rectangle
        line.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        line.Stroke = Brushes.DarkGray
        line.StrokeThickness = 2
        Grid.SetRow(line, 1)
        Grid.SetColumn(line, 0)
        Grid.SetColumnSpan(line, c)
        dg1.Children.Add(line)
        setBody(columnoffset, c)
    End Sub

    ''' <summary>
    ''' Nothing is drawn for a negative start or an empty window. Even grid rows get a StackPanel
    ''' and odd rows a Border behind the cells, giving alternating row backgrounds across all
    ''' columns.
    ''' </summary>
    Private Sub setBody(columnoffset As Integer, colspan As Integer)
        If pagerowstartcount < 0 Then Return
        If pagerowstartcount = pagerowendcount Then Return
        Dim i As Integer = 2
        For row = pagerowstartcount To pagerowendcount - 1

            If i Mod 2 = 0 Then
                dg1.Children.Add(RGrid.StackPanel(i, 0, colspan))
            Else
                dg1.Children.Add(RGrid.Border(i, 0, colspan))
            End If

            For col = 0 To dtRecords.Columns.Count - columnoffset

                ' Grid columns use the DataTable ordinals directly, so each cell lands under its
                ' heading.
                If dtRecords.Columns(col).ColumnName = "Date" Then
                    dg1.Children.Add(RGrid.ContentTextblock(i, col, DateTime.Parse(dtRecords.Rows(row)(col).ToString()).ToShortDateString(), HorizontalAlignment.Left, True))
                ElseIf dtRecords.Columns(col).ColumnName = "Jr" Then

                    ' The Jr cell becomes a link that opens the journal entry.
                    dg1.Children.Add(getTextblockJournalHyperLink(i, col, dtRecords.Rows(row)("Jr").ToString()))
                ElseIf dtRecords.Columns(col).ColumnName = "Matched" AndAlso CInt(dtRecords.Rows(row)("TransactionID")) <> -1 Then
                    ' The brought-forward row gets no checkbox. Its Matched cell also fails the
                    ' final Not-Matched branch, so it stays empty.
                    dg1.Children.Add(getContentCheckBox(i, col, CBool(dtRecords.Rows(row)(col)), CInt(dtRecords.Rows(row)("TransactionID"))))

                ElseIf dtRecords.Columns(col).ColumnName = "PaidIn" OrElse dtRecords.Columns(col).ColumnName = "PaidOut" Then

                    ' The empty side of each row (DBNull) fails IsNumeric and draws nothing.
                    If IsNumeric(dtRecords.Rows(row)(col)) = True Then
                        dg1.Children.Add(RGrid.ContentTextblock(i, col, CDec(dtRecords.Rows(row)(col)).ToString(strRoundDec), HorizontalAlignment.Right, True))
                    End If

                ElseIf dtRecords.Columns(col).ColumnName = "Balance" Then
                    ' A negative balance (after the sign flip at load) is drawn in red.
                    If CDec(dtRecords.Rows(row)("BalanceValue")) < 0 Then
                        dg1.Children.Add(RGrid.ContentTextblock(i, col, dtRecords.Rows(row)(col).ToString(), HorizontalAlignment.Right, Brushes.Red))
                    Else
                        dg1.Children.Add(RGrid.ContentTextblock(i, col, dtRecords.Rows(row)(col).ToString(), HorizontalAlignment.Right, True))
                    End If
                ElseIf Not dtRecords.Columns(col).ColumnName = "Matched" Then
                    dg1.Children.Add(RGrid.ContentTextblock(i, col, dtRecords.Rows(row)(col).ToString(), HorizontalAlignment.Left, True))
                End If


            Next
            i += 1

        Next

    End Sub

    ''' <summary>
    ''' The Tag holds the TransactionID that UpdateDateMatched_Click sends to the server. Each
    ''' checkbox created gets its own Click handler.
    ''' </summary>
    Private Function getContentCheckBox(row As Integer, col As Integer, isChecked As Boolean, transactionID As Integer) As CheckBox
        Dim chkbox As New CheckBox
        chkbox.Tag = transactionID
        chkbox.IsChecked = isChecked
        chkbox.Margin = New System.Windows.Thickness(10, 0, 10, 0)
        chkbox.HorizontalAlignment = Windows.HorizontalAlignment.Center
        chkbox.VerticalAlignment = Windows.VerticalAlignment.Center
        AddHandler chkbox.Click, AddressOf UpdateDateMatched_Click
        Grid.SetRow(chkbox, row)
        Grid.SetColumn(chkbox, col)
        Return chkbox
    End Function

    ''' <summary>
    ''' Each heading carries an Ascending/Descending context menu. The column ordinal in the menu
    ''' items' Tag selects the sort column.
    ''' </summary>
    Private Function getColHeaderTextblock(row As Integer, col As Integer, Text As String, alignleft As Boolean, Tooltip As String) As TextBlock
        Dim tb As New TextBlock
        tb.Margin = New Thickness(5, 0, 10, 0)
        tb.Text = Text
        tb.ToolTip = Tooltip
        If alignleft = True Then
            tb.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Else
            tb.HorizontalAlignment = Windows.HorizontalAlignment.Right
        End If


        tb.VerticalAlignment = Windows.VerticalAlignment.Center
        tb.FontSize = 12
        tb.FontWeight = FontWeights.Normal

        Dim cmenu As New ContextMenu

        Dim menuItmSortAscending As New MenuItem
        menuItmSortAscending.Tag = col
        menuItmSortAscending.Header = "Ascending"
        AddHandler menuItmSortAscending.Click, AddressOf ContextMenuSortAscending_Click

        Dim menuItmSortDescending As New MenuItem
        menuItmSortDescending.Tag = col
        menuItmSortDescending.Header = "Descending"
        AddHandler menuItmSortDescending.Click, AddressOf ContextMenuSortDescending_Click
        cmenu.Items.Add(menuItmSortAscending)
        cmenu.Items.Add(menuItmSortDescending)

        tb.ContextMenu = cmenu

        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)
        Return tb
    End Function

    ''' <summary>
    ''' The journal number is both the text and the Tag. HyperLinkforJournalNo_MouseUp converts the
    ''' Tag with CInt, so it must be numeric.
    ''' </summary>
    Private Function getTextblockJournalHyperLink(row As Integer, col As Integer, Jr As String) As TextBlock
        Dim tb As New TextBlock
        tb.ToolTip = "View journal transaction"
        tb.Tag = Jr
        tb.Foreground = Brushes.Blue
        AddHandler tb.MouseUp, AddressOf HyperLinkforJournalNo_MouseUp
        AddHandler tb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler tb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        tb.Text = Jr
        tb.Margin = New System.Windows.Thickness(5, 0, 10, 0)
        tb.HorizontalAlignment = Windows.HorizontalAlignment.Center
        tb.VerticalAlignment = Windows.VerticalAlignment.Center
        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)
        Return tb
    End Function
    Private Sub TextBlockforHyperLink_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = TextDecorations.Underline

    End Sub
    Private Sub TextBlockforHyperLink_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = Nothing

    End Sub
    Private Sub HyperLinkforJournalNo_MouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' KeepAlive makes the page skip its reload when the user returns. The link turns dark red
        ' to show it was followed.
        KeepAlive = True
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        Dim tag As Integer = CInt(tb.Tag)
        Dim targetPage As New JournalEntryPage(tag)
        KeepAlive = True
        Dim nextpage As NavigationService = NavigationService.GetNavigationService(Me)
        nextpage.Navigate(targetPage)
        tb.Foreground = Brushes.DarkRed
    End Sub


    ''' <summary>
    ''' Replaces dtRecords with a sorted copy. The brought-forward row sorts with the others, and
    ''' printing and export follow the new order. The totals are not recomputed because the values
    ''' are unchanged.
    ''' </summary>
    Private Sub ContextMenuSortAscending_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim mnu As MenuItem = CType(e.Source, MenuItem)
        Dim c As Integer = CInt(mnu.Tag)
        dtRecords = mireto.tableSort.sorted(dtRecords, c, True, Nothing).Copy
        setContent(True)
    End Sub

    ''' <summary>
    ''' Same as ascending but in descending order; the grid returns to its first page.
    ''' </summary>
    Private Sub ContextMenuSortDescending_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim mnu As MenuItem = CType(e.Source, MenuItem)
        Dim c As Integer = CInt(mnu.Tag)
        dtRecords = mireto.tableSort.sorted(dtRecords, c, False, Nothing).Copy
        setContent(True)
    End Sub

    Private Sub hypPrevious_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        KeepAlive = False
        ' Moves the page window back by one page; setContent redraws from the new start.
        pagerowstartcount = pagerowstartcount - rowspan
        setContent(False)
    End Sub


    Private Sub hypNext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        KeepAlive = False
        ' Moves the page window forward by one page; setContent redraws from the new start.
        pagerowstartcount = pagerowstartcount + rowspan
        setContent(False)
    End Sub
#End Region

#End Region

#Region "saving Row and Column Indexes"
    ''' <summary>
    ''' Settings are saved each time the page unloads, including when it navigates away while kept
    ''' alive.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        saveIndexes()
    End Sub

    ''' <summary>
    ''' Writes the folder, month flag and decimals flag to the existing ReconciliationRpt key. If
    ''' the key is missing, its parent keys under Software are created first. The flags are stored
    ''' as "True"/"False" strings, which Page_Loaded reads back with CBool. Any registry error is
    ''' ignored.
    ''' </summary>
    Private Sub saveIndexes()
        Try
            Dim reg As Microsoft.Win32.RegistryKey
            reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\ReconciliationRpt", True)

            If Not reg Is Nothing Then

                reg.SetValue("filepath", filepath)
                reg.SetValue("month", chkMonthInterval.IsChecked.ToString)
                reg.SetValue("decimals", chkDecimals.IsChecked.ToString)
                reg.Close()
                Return
            End If

            Dim Parent As Microsoft.Win32.RegistryKey
            Dim SubKey As Microsoft.Win32.RegistryKey
            Parent = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
            SubKey = Parent.CreateSubKey("Beltevex")
            reg = SubKey.CreateSubKey("ReconciliationRpt")
            reg.SetValue("filepath", filepath)
            reg.SetValue("decimals", chkDecimals.IsChecked.ToString)
            reg.SetValue("month", chkMonthInterval.IsChecked.ToString)
            reg.Close()

        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
