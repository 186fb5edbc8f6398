' Shows one of three year-end reports (trial balance, profit and loss or balance sheet), chosen by
' the string passed to the constructor. It loads the report table from the accounts service for
' the picked date and prints it as a paginated document with a preview dialog. dtPreview is shared
' by loading and printing. _currentRow, _pageCount and _pageTotal carry state across successive
' PrintPage calls and are reset by BeginPrint. _isLoaded keeps the date and decimal handlers idle
' until Page_Loaded has finished setting up. Option Compare Text makes every string equality here
' case-insensitive, including the report codes and the "TOTALS" tag.
Option Compare Text

Imports System.Drawing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports Microsoft.Win32
Imports gartara.serviceDataContracts
Imports pelrirex

Partial Public Class TrialBalancePage
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' LoadSheetDB replaces this with the first table returned by the service, and the print
    ''' handler reads its rows by column name.
    ''' </summary>
    Dim dtPreview As New DataTable
    ''' <summary>
    ''' Holds 0 or 1. The date-change and decimal handlers return while it is 0, so setup code can
    ''' set controls without starting a load.
    ''' </summary>
    Dim _isLoaded As Integer = 0
    ''' <summary>
    ''' Index of the next row to print. It survives between PrintPage calls so each page continues
    ''' where the previous one stopped.
    ''' </summary>
    Dim _currentRow As Integer
    Dim _pageCount As Integer
    Dim _pageTotal As Integer
    ''' <summary>
    ''' filepath is the output folder shown in lblpdfFilepath. fullpath is the file the PDF link
    ''' tries to open.
    ''' </summary>
    Dim filepath As String = ""
    Dim fullpath As String = ""
    ''' <summary>
    ''' "trial", "prftl" and "balsh" select the title, the populate method and the print handler.
    ''' Any other value leaves the title unchanged and populates nothing.
    ''' </summary>
    Dim m_rptType As String = String.Empty

    ''' <summary>
    ''' Both dates are passed to settings.DateInterval with the date picker. tillDate also appears
    ''' in the printed "as of" heading.
    ''' </summary>
    Dim fromDate As Date = Now
    Dim tillDate As Date = Now
    ''' <summary>
    ''' setDecimalPoints sets these together. strRoundDec is the .NET numeric format string applied
    ''' to the Debit and Credit amounts.
    ''' </summary>
    Dim decimalsInv As Integer = 2
    Dim strRoundDec As String = "N2"


    ''' <summary>
    ''' Only stores the report type. Nothing is loaded until Page_Loaded.
    ''' </summary>
    Sub New(ByVal rptType As String)

        ' This call is required by the designer.
        InitializeComponent()
        m_rptType = rptType
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            ' With KeepAlive the same instance is reused when navigating back, so Loaded fires
            ' again. The guard keeps the existing date, settings and data instead of reloading.
            If KeepAlive AndAlso _isLoaded = 1 Then Return
            ' Kept at 0 while SelectedDate is set below, so
            ' DatePickerTransaction_SelectedDateChanged returns instead of loading a second time.
            _isLoaded = 0
            statBarSettings()
            DatePickerTransaction.SelectedDate = Now
            Dim regKey As RegistryKey
            ' Settings are stored per report type under the current user's hive. If the key is
            ' absent, filepath stays empty and the checkbox keeps its declared state.
            regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & m_rptType, True)
            If regKey IsNot Nothing Then
                filepath = regKey.GetValue("filepath", "")
                ' The default of 1 converts to True, which setDecimalPoints treats as two
                ' decimals.
                chkDecimals.IsChecked = Convert.ToBoolean(regKey.GetValue("decimals", 1))
                regKey.Close()
            End If
            ' Must follow the registry read so the number format matches the stored checkbox
            ' state.
            setDecimalPoints()
            If filepath.Length = 0 Then filepath = filepaths.EndOfYear()
            lblpdfFilepath.Text = filepath
            ' Set just before loadPage, so later date and decimal changes trigger reloads.
            _isLoaded = 1
            loadPage(m_rptType)
            DatePickerTransaction.Focus()
        Catch ex As Exception
            ' The error is logged and not rethrown. The page can be left partly initialised, with
            ' _isLoaded still 0.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the separator and post button first, so only "prftl" ends up showing them.
    ''' </summary>
    Private Sub statBarSettings()
        sep1.Visibility = Windows.Visibility.Collapsed
        btnProfitLossPost.Visibility = Windows.Visibility.Collapsed
        If m_rptType = "trial" Then
            Me.Title = "Trial Balance"
            Me.WindowTitle = "Trial Balance"
        ElseIf m_rptType = "prftl" Then
            Me.Title = "Profit and Loss"
            Me.WindowTitle = "Profit and Loss"
            sep1.Visibility = Windows.Visibility.Visible
            btnProfitLossPost.Visibility = Windows.Visibility.Visible
        ElseIf m_rptType = "balsh" Then
            Me.Title = "Balance Sheet"
            Me.WindowTitle = "Balance Sheet"
        End If

    End Sub
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim winHelp As New ManualWindow(UserManual.AccountsIndex, Me.WindowTitle)
        winHelp.WindowStartupLocation = WindowStartupLocation.CenterScreen
        winHelp.Show()
    End Sub

    ''' <summary>
    ''' Returns to the previous page if navigation history exists. Otherwise it opens a new
    ''' DashboardPage.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
            Dim sp As New DashboardPage
            ns.Navigate(sp)
        End If
    End Sub

    ''' <summary>
    ''' Clears the preview and resets both dates to Now before loadPage passes them to
    ''' settings.DateInterval again.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        dtPreview.Clear()
        btnProfitLossPost.IsEnabled = True
        tillDate = Now
        fromDate = Now
        loadPage(m_rptType)
    End Sub

    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)

        ' Ignores date changes raised while Page_Loaded is still setting up.
        If _isLoaded = 0 Then Return
        DatePickerTransaction.IsEnabled = True

        loadPage(m_rptType)
    End Sub


    ''' <summary>
    ''' The caption is set before loading. If LoadSheetDB fails, no populate method runs and the
    ''' grid keeps whatever it showed before.
    ''' </summary>
    Private Sub loadPage(rptType As String)

        txtCaptionText.Text = "Preview"
        If LoadSheetDB(m_rptType) = False Then Return
        If rptType = "trial" Then
            populateTrialBalance()
        ElseIf rptType = "prftl" Then
            populatePofitLosssGrid()
        ElseIf rptType = "balsh" Then
            populateBalanceSheetGrid()
        End If
    End Sub
    ''' <summary>
    ''' Does nothing while no report rows are loaded. Otherwise it navigates to the journal page for
    ''' the given account.
    ''' </summary>
    Private Sub viewAccountTrans(accountid As Integer)
        If dtPreview.Rows.Count() = 0 Then Return
        Try
            Dim pcTrans As New AccountGlJournalPage(accountid)
            Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
            ns.Navigate(pcTrans)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub


    ''' <summary>
    ''' Checked means two decimals. For example, 1234.5 formats as 1,234.50 with N2 and as
    ''' 1,234.5000 with N4 (grouping depends on culture). An indeterminate (Nothing) IsChecked takes
    ''' the four-decimal branch.
    ''' </summary>
    Private Sub setDecimalPoints()
        If chkDecimals.IsChecked Then
            chkDecimals.Content = "2 d"
            Me.decimalsInv = 2
            Me.strRoundDec = "N2"
        Else
            chkDecimals.Content = "4 d"
            Me.decimalsInv = 4
            Me.strRoundDec = "N4"
        End If

    End Sub

    ''' <summary>
    ''' Re-renders from the already loaded dtPreview without calling the service. The new choice is
    ''' not written back to the registry here.
    ''' </summary>
    Private Sub chkDecimals_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If _isLoaded = 0 Then Return
        setDecimalPoints()
        If m_rptType = "trial" Then
            populateTrialBalance()
        ElseIf m_rptType = "prftl" Then
            populatePofitLosssGrid()
        ElseIf m_rptType = "balsh" Then
            populateBalanceSheetGrid()
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Both hover handlers assume the event source is a TextBlock. They toggle its underline to
    ''' make it look like a link.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim hl As TextBlock = e.Source
        hl.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim hl As TextBlock = e.Source
        hl.TextDecorations = Nothing
    End Sub
    ''' <summary>
    ''' The folder browser opens at the current folder only if that folder exists. Cancelling leaves
    ''' filepath unchanged.
    ''' </summary>
    Private Sub MouseUp_DocumentFilePath(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim dlg = New System.Windows.Forms.FolderBrowserDialog
        If My.Computer.FileSystem.DirectoryExists(filepath) Then
            dlg.SelectedPath = filepath
        End If
        If dlg.ShowDialog = Forms.DialogResult.OK Then
            filepath = dlg.SelectedPath
            lblpdfFilepath.Text = filepath
        End If

    End Sub

    ''' <summary>
    ''' Shows a message instead of starting a process when fullpath does not name an existing file.
    ''' Start failures are shown to the user, not logged.
    ''' </summary>
    Private Sub MouseUp_HyperLinkPDF(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        If Not My.Computer.FileSystem.FileExists(fullpath) Then
            MessageBox.Show("File not found", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If
        Dim pR As New System.Diagnostics.Process()
        Dim psI As New System.Diagnostics.ProcessStartInfo(fullpath)
        pR.StartInfo = psI
        Try
            pR.Start()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False without calling the service when settings.DateInterval rejects the date. The
    ''' channel is created per call, closed on success and aborted on any exception, and the cursor
    ''' is restored on both paths.
    ''' </summary>
    Private Function LoadSheetDB(rptType As String) As Boolean
        Dim cf As gartara.IAccounts = Nothing
        Try
            Dim dte As gartara.serviceDataContracts.glData = Nothing
            If settings.DateInterval(DatePickerTransaction, dte, False, fromDate, tillDate, False) = False Then Return False
            Me.Cursor = Cursors.Wait
            cf = globals4.ChannelFactoryA.CreateChannel()
            ' Only the first table of the returned set is kept, replacing the previous dtPreview.
            dtPreview = cf.glEOYSheet(rptType, dte, My.Settings.UserID, globals1.m_UserS).Tables(0)
            CType(cf, System.ServiceModel.Channels.IChannel).Close()
            Me.Cursor = Cursors.Arrow
            Return True
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            If cf IsNot Nothing Then CType(cf, System.ServiceModel.Channels.IChannel).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
            Return False
        End Try
    End Function

    Private Sub btnPrintDatatable_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        setdgvPreview_Print()
    End Sub


    ''' <summary>
    ''' Attaches the page renderer that matches the report type, plus BeginPrint. BeginPrint fires
    ''' at the start of every print run, so the preview and a later Print each start from row 0 and
    ''' page 0.
    ''' </summary>
    Private Sub setdgvPreview_Print()
        Try
            Dim docToprint = New System.Drawing.Printing.PrintDocument
            If m_rptType = "trial" Then
                AddHandler docToprint.PrintPage, AddressOf PrintPageTrialB
            ElseIf m_rptType = "prftl" Then
                AddHandler docToprint.PrintPage, AddressOf PrintPageTrialPRFTL
            ElseIf m_rptType = "balsh" Then
                AddHandler docToprint.PrintPage, AddressOf PrintPageTrialBALSH
            End If
            AddHandler docToprint.BeginPrint, AddressOf BeginPrint

            Dim pp As New VR.PrintPreview.EnhancedPrintPreviewDialog()
            ' The preview dialog is sized from 65% of the primary screen.
            pp.Width = Forms.Screen.PrimaryScreen.Bounds.Width * 0.65
            pp.Height = Forms.Screen.PrimaryScreen.Bounds.Height * 0.65
            pp.PrintPreviewControl.Zoom = 1.0

            docToprint.DocumentName = Me.Title
            docToprint.DefaultPageSettings.Landscape = False
            docToprint.PrinterSettings.Copies = 1
            pp.Document = docToprint
            Dim dr As Forms.DialogResult = pp.ShowDialog
            ' The document is sent to the printer only when the preview dialog returns OK.
            If dr = Forms.DialogResult.OK Then
                docToprint.Print()
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
            Return
        End Try
    End Sub


    ''' <summary>
    ''' Called once per printed page. It draws the logo, account name, dated heading and a rule,
    ''' then a column header and as many rows as fit, advancing _currentRow.
    ''' </summary>
    Private Sub PrintPageTrialB(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        Try
            Dim fontVrt As New Font("Arial", 12, System.Drawing.FontStyle.Bold)
            Dim fontAddy As New Font("Arial", 10)
            Dim fontFtr As New Font("Arial", 8)
            Dim fontDtl As New Font("Arial", 8)
            Dim fontDtlIt As New Font("Arial", 8, System.Drawing.FontStyle.Italic)
            Dim fontDtlB As New Font("Arial", 8, System.Drawing.FontStyle.Bold)
            Dim fontVrtC As New Font("Arial", 8)
            Dim xPos As Single = e.MarginBounds.Left
            Dim yPos As Single = e.MarginBounds.Top
            Dim height = fontDtl.GetHeight(e.Graphics)
            Dim ffh = fontFtr.GetHeight(e.Graphics)
            Dim savheightAddy As Single = fontAddy.GetHeight(e.Graphics)
            Dim svheigVert As Single = fontVrt.GetHeight(e.Graphics)
            Dim footerHeight As Single = 35
            ' Usable width is split into five equal units. For example, a 650-unit margin width
            ' gives tw = 130. Category, Account ID, Account, Debit and Credit take tw, tw-40,
            ' tw+40, tw and tw, which still sum to 5*tw.
            Dim tw As Integer = e.MarginBounds.Right - e.MarginBounds.Left
            Dim cc As Integer = 5
            tw = tw / cc
            ' Each printed row is two footer-font lines high. slth is eight detail lines and is
            ' used below to decide whether a closing page is needed.
            Dim gHeight = ffh * 2.0F
            Dim slth As Single = height * 8.0F
            Dim strFormat = New StringFormat()
            strFormat.Trimming = StringTrimming.EllipsisCharacter
            Dim strFormatCentre = New StringFormat()
            strFormatCentre.Alignment = StringAlignment.Center
            Dim strFormatRight = New StringFormat()
            strFormatRight.Alignment = StringAlignment.Far
            Dim tbCell As New RectangleF(xPos, yPos, tw, height)
            Dim rgV As New RectangleF(xPos, yPos, e.MarginBounds.Right - e.MarginBounds.Left, svheigVert)
            Dim rgAddy As New RectangleF(xPos, yPos, e.MarginBounds.Right - e.MarginBounds.Left, savheightAddy)
            Dim page As Boolean = False
            ' Horizontal centre of the margin area, used to centre the logo.
            Dim curPos As Single = e.MarginBounds.Left + (e.MarginBounds.Right - e.MarginBounds.Left) / 2
            Dim width As Single = 0

            '' Print logo           
            Dim logo As Byte() = AttributeCache.CompanyLogo
            If logo IsNot Nothing Then
                Dim strmLogo = New System.IO.MemoryStream(logo)
                strmLogo.Position = 0
                Dim logoImage = System.Drawing.Image.FromStream(strmLogo)
                Dim logoX As Single = curPos - logoImage.Width / 2
                ' Despite its name, width holds the logo height so yPos can move below the image.
                ' Without a logo it stays 0.
                width = logoImage.Height

                e.Graphics.DrawImage(logoImage, logoX, yPos, logoImage.Width, logoImage.Height)
                logoImage.Dispose()
                strmLogo.Dispose()
            End If
            yPos += width + (height * 2.0F)

            rgV.X = xPos
            rgV.Y = yPos
            e.Graphics.DrawString(My.Settings.AccountName, fontVrt, Brushes.Black, rgV, strFormatCentre)
            yPos += svheigVert * 2

            rgAddy.X = xPos
            rgAddy.Y = yPos
            e.Graphics.DrawString("Trial Balance as of " & tillDate.ToString(settings.getDisplayDateformat()), fontAddy, Brushes.Black, rgAddy, strFormatCentre)
            yPos += savheightAddy
            yPos += savheightAddy


            Dim p1 As New System.Drawing.Point(e.MarginBounds.Left, yPos)
            Dim p2 As New System.Drawing.Point(e.MarginBounds.Right, yPos)
            Dim pp As New Pen(Brushes.Black, 1)
            e.Graphics.DrawLine(pp, p1, p2)
            yPos += height
            yPos += height

            ' The estimated page total for the footer is recalculated on every page from the
            ' current top offset and the row count.
            _pageTotal = PrintFunctions.getPagePTCount(dtPreview.Rows.Count, gHeight, slth, footerHeight, yPos + savheightAddy * 2, e.MarginBounds.Bottom)
            ' Remembers where this page started, so the code below can tell whether any rows were
            ' printed on it.
            Dim firstRow As Integer = _currentRow

            If _currentRow < dtPreview.Rows.Count Then
                tbCell.Y = yPos
                tbCell.X = xPos
                tbCell.Width = tw
                e.Graphics.DrawString("Category", fontDtlB, Brushes.Black, tbCell, strFormat)
                tbCell.X += tbCell.Width
                ' The header widths assume the table's columns are in the order Category,
                ' AccountID, Account, Debit, Credit. The "Account" label falls over the AccountID
                ' column and a blank label over the Account column.
                tbCell.Width = tw - 40
                e.Graphics.DrawString("Account", fontDtlB, Brushes.Black, tbCell, strFormat)
                tbCell.X += tbCell.Width
                tbCell.Width = tw + 40
                e.Graphics.DrawString("", fontDtl, Brushes.Black, tbCell, strFormatRight)
                tbCell.X += tbCell.Width

                tbCell.Width = tw
                ' The currency symbol heads the Debit and Credit columns, right-aligned like the
                ' amounts beneath them.
                e.Graphics.DrawString(My.Settings.CurrencySymbol, fontDtl, Brushes.Black, tbCell, strFormatRight)
                tbCell.X += tbCell.Width
                tbCell.Width = tw
                e.Graphics.DrawString(My.Settings.CurrencySymbol, fontDtl, Brushes.Black, tbCell, strFormatRight)
                tbCell.X += tbCell.Width

                yPos += gHeight
                xPos = e.MarginBounds.Left
                ' Rows that fit above the footer, truncated. For example, bottom 1050, yPos 300,
                ' footer 35 and gHeight 26 give 715 / 26 = 27.5, so 27 rows.
                Dim reqRows As Integer = Fix((e.MarginBounds.Bottom - yPos - footerHeight) / gHeight)

                Dim rowsPrinted As Integer = 0
                While rowsPrinted < reqRows
                    ' Stops mid-page once every row has been printed.
                    If _currentRow = dtPreview.Rows.Count Then Exit While
                    tbCell.X = xPos
                    tbCell.Y = yPos

                    page = False
                    ' Rows tagged "TOTALS" print the Account name and both amounts in bold.
                    If dtPreview.Rows(_currentRow)("Tag") = "TOTALS" Then page = True
                    ' Cells are placed by column name, so columns with other names are skipped and
                    ' take no width.
                    For i As Integer = 0 To dtPreview.Columns.Count - 1
                        If dtPreview.Columns(i).ColumnName.ToString = "Category" Then
                            tbCell.Width = tw
                            e.Graphics.DrawString(dtPreview.Rows(_currentRow)(i).ToString, fontDtl, Brushes.Black, tbCell, strFormat)
                            tbCell.X += tbCell.Width
                        ElseIf dtPreview.Columns(i).ColumnName.ToString = "AccountID" Then
                            tbCell.Width = tw - 40
                            e.Graphics.DrawString(dtPreview.Rows(_currentRow)(i).ToString, fontDtl, Brushes.Black, tbCell, strFormat)
                            tbCell.X += tbCell.Width
                        ElseIf dtPreview.Columns(i).ColumnName.ToString = "Account" Then
                            tbCell.Width = tw + 40
                            If page = False Then
                                e.Graphics.DrawString(dtPreview.Rows(_currentRow)(i).ToString, fontDtl, Brushes.Black, tbCell, strFormat)
                            Else
                                e.Graphics.DrawString(dtPreview.Rows(_currentRow)(i).ToString, fontDtlB, Brushes.Black, tbCell, strFormat)
                            End If

                            tbCell.X += tbCell.Width
                        ElseIf dtPreview.Columns(i).ColumnName.ToString = "Debit" Then
                            tbCell.Width = tw
                            If page = False Then
                                ' Non-numeric amounts leave the cell blank. Numeric ones are
                                ' rounded to the chosen decimal format.
                                If IsNumeric(dtPreview.Rows(_currentRow)(i)) Then

                                    e.Graphics.DrawString(CDec(dtPreview.Rows(_currentRow)(i)).ToString(strRoundDec), fontDtl, Brushes.Black, tbCell, strFormatRight)
                                End If

                            Else
                                If IsNumeric(dtPreview.Rows(_currentRow)(i)) Then

                                    e.Graphics.DrawString(CDec(dtPreview.Rows(_currentRow)(i)).ToString(strRoundDec), fontDtlB, Brushes.Black, tbCell, strFormatRight)
                                End If
                            End If

                            tbCell.X += tbCell.Width
                        ElseIf dtPreview.Columns(i).ColumnName.ToString = "Credit" Then
                            tbCell.Width = tw
                            If page = False Then
                                If IsNumeric(dtPreview.Rows(_currentRow)(i)) Then

                                    e.Graphics.DrawString(CDec(dtPreview.Rows(_currentRow)(i)).ToString(strRoundDec), fontDtl, Brushes.Black, tbCell, strFormatRight)
                                End If

                            Else
                                If IsNumeric(dtPreview.Rows(_currentRow)(i)) Then

                                    e.Graphics.DrawString(CDec(dtPreview.Rows(_currentRow)(i)).ToString(strRoundDec), fontDtlB, Brushes.Black, tbCell, strFormatRight)
                                End If
                            End If

                            tbCell.X += tbCell.Width
                        End If
                    Next

                    xPos = e.MarginBounds.Left
                    yPos += gHeight
                    rowsPrinted += 1

                    _currentRow += 1
                End While

            End If

            ' After the last row, a page that printed rows asks for one more page if the space left
            ' is less than footerHeight plus slth. That next call skips the row block, because
            ' _currentRow equals the row count, and prints only the heading and footer.
            If _currentRow < dtPreview.Rows.Count AndAlso _currentRow > firstRow Then
                e.HasMorePages = True
            Else

                ' For example, with a detail line of 13 units, footerHeight plus slth is 35 + 104
                ' = 139. If less than that remains after the last row, one more page is requested.
                ' A page that printed no rows never asks for another.
                If _currentRow > firstRow AndAlso e.MarginBounds.Bottom - yPos < footerHeight + slth Then
                    e.HasMorePages = True
                Else
                    e.HasMorePages = False
                End If
            End If


            ' Incremented before the footer is drawn, so the first page is numbered 1.
            _pageCount = _pageCount + 1
            PrintFunctions.printStandardFooter(_pageCount, _pageTotal, e)
            ' The fonts, pen and string formats are created on every page and released before
            ' returning.
            fontVrt.Dispose() : fontAddy.Dispose() : fontFtr.Dispose() : fontDtl.Dispose()
            fontDtlIt.Dispose() : fontDtlB.Dispose() : fontVrtC.Dispose() : pp.Dispose()
            strFormat.Dispose() : strFormatCentre.Dispose() : strFormatRight.Dispose()
            Return
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
            Return
        End Try
    End Sub


    
    ''' <summary>
    ''' Restarts row and page counting for each print run, including the preview pass.
    ''' </summary>
    Private Sub BeginPrint(sender As Object, e As System.Drawing.Printing.PrintEventArgs)
        _currentRow = 0
        _pageCount = 0
        _pageTotal = 0
    End Sub

 

End Class
