' Builds and posts a bank journal of "other" receipts ("DEP") or payments ("EXP"), with the
' related ledger lines held in dtPreview and shown by lv1. Page_Loaded fills the combos and
' restores the saved settings and the last preview, keeping lf at 0 so selection handlers skip
' their work until loading ends; Page_UnLoaded saves them again. Lines come from the account
' pickers, from templates or from a past journal, and each edit calls setCaptionText to recompute
' net, tax and total through tfi. btnPost_Click validates, adds account, tax and bank lines to a
' glTransactions, posts them and may then print. Option Compare Text makes the string comparisons
' here case-insensitive.
Option Compare Text
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation

Partial Public Class BankOtherTransactionPage

    Private dtPreview As New DataTable("records") '-- Holds data for the datagrid
    Private lf As Integer '-- Variable used by multiple events to load data or not
    Private lp As Integer '-- Detai printing - next row to print current loop
    Private pc As Integer '-- detail printing - page number (pages already printed)
    Private pt As Integer '-- detail printing - estimated total page count
    ''' <summary>
    ''' The bank account on the other side of every line. It is read from the registry on load and
    ''' replaced by the pickers and by convertHistoricalData. ledgerBal sets it to 0 when the
    ''' account is not found, and btnPost_Click refuses to post while it is 0.
    ''' </summary>
    Private bankAccountID As Integer
    ''' <summary>
    ''' Tax calculator shared by setCaptionText, printing and posting; loadLocationTaxCodes reloads
    ''' its codes whenever the tax location changes.
    ''' </summary>
    Private tfi As New taxForInvoices
    ''' <summary>
    ''' Only "DEP" and "EXP" are handled below. The value picks the titles, journal category,
    ''' posting sides and account filter, and it is appended to Me.Name to name both the registry
    ''' key and the saved XML file, so each activity keeps its own settings and lines.
    ''' </summary>
    Private m_Activity As String = String.Empty
    ''' <summary>
    ''' Its fromDate and tillDate prefill the date-range dialog; the same object is handed to
    ''' FunctionsGL.loadJournalIndex.
    ''' </summary>
    Private gl As New gartara.serviceDataContracts.glData

    ''' <summary>
    ''' Company addresses; printGetData fetches them from AttributeCache only while this table is
    ''' empty.
    ''' </summary>
    Private dtCmpAdr As New DataTable
    ''' <summary>
    ''' Row index into dtCmpAdr of the virtual address, set by printGetData and read by the address
    ''' line of the printed header.
    ''' </summary>
    Private adrFr As Integer

    ''' <summary>
    ''' Activity must be given here, because Page_Loaded and almost every handler branch on it.
    ''' </summary>
    Sub New(ByVal Activity As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        m_Activity = Activity
    End Sub

    ''' <summary>
    ''' The setup below runs only while KeepAlive is False. Handlers that navigate away set
    ''' KeepAlive True first, so coming back to the same page keeps the user's lines and skips
    ''' reloading.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            statBarSettings()
            ' Set first so that, when the setup block is skipped, the selection handlers stay
            ' active.
            lf = 1
            If KeepAlive = False Then
                ' Held at 0 while the combos are filled and their saved selections applied, so the
                ' SelectionChanged handlers return early instead of loading journals or tax codes
                ' against half-built state.
                lf = 0
                setTransactionTypes()
                ' The schema must exist before readData fills the table and before setCaptionText
                ' sums its Value column.
                tableSchema()
                loadIndex()
                ' Fills cmbTaxLocations before the saved index below is applied to it.
                loadTaxLocation()
                DatePickerTransaction.SelectedDate = Now
                '=============================================================================
                Dim regKey As Microsoft.Win32.RegistryKey
                ' Per page and activity key, written by savekeys on unload; when it does not exist
                ' yet, the controls keep their defaults.
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_Activity, True)
                If Not regKey Is Nothing Then
                    ' savekeys stores the checkbox as the text "True" or "False", which
                    ' Convert.ToBoolean reads back; the default 0 gives False.
                    chkPrint.IsChecked = Convert.ToBoolean(regKey.GetValue("print", 0))
                    ' Combo positions are stored as indexes, not as CodeID or LocationCodeID
                    ' values.
                    cmbTrnType.SelectedIndex = CInt(regKey.GetValue("method", "0"))
                    cmbTaxLocations.SelectedIndex = CInt(regKey.GetValue("taxlocationcode", "0"))
                    regKey.Close()
                End If
                '-- When new location added, default to ZERO; if combobox is empty then set to zero
                '-- Check if selection is out of bounds -1 
                If cmbTaxLocations.SelectedIndex < 0 Then cmbTaxLocations.SelectedIndex = 0


                '-- Retrieve the default bank account used in bank transactions 
                Dim regKeyBank As Microsoft.Win32.RegistryKey
                ' This page only reads the default bank account under this key and never writes
                ' it.
                regKeyBank = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\BCJ", True)
                If Not regKeyBank Is Nothing Then
                    ' A missing value gives 0, which ledgerBal shows as "not found" and
                    ' btnPost_Click refuses to post.
                    bankAccountID = CInt(regKeyBank.GetValue("bankaccountID", "0"))
                    regKeyBank.Close()
                End If

                ' Uses the bankAccountID just read to fill the account number, name and balance
                ' boxes.
                ledgerBal()
                ' Restores the lines that saveData wrote on the previous unload.
                readData()
                ' Must run after the tax location index is restored, because that selection change
                ' did nothing while lf was 0.
                loadLocationTaxCodes()
                ' Computes totals for the restored lines; this needs the tax codes that were just
                ' loaded into tfi.
                setCaptionText()
                ' Lists the last 28 days of this category's journals in cmbDays; while lf is 0,
                ' the selection change this causes loads no journal.
                loadPreviousTrnIndex(Now.AddDays(-28), Now)
                txtCaptionText.Text = pelrirex.Strings1.StatusPreview
                ' From here on, combo and journal handlers act on user changes.
                lf = 1
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the page title and the tooltip of the account box. Printing uses that tooltip as the
    ''' label of the bank line. An activity other than DEP or EXP leaves both unchanged. The
    ''' account-change handlers call this again to restore the tooltip after a historical load
    ''' replaced it with a found or not-found message.
    ''' </summary>
    Private Sub statBarSettings()
        If m_Activity = "DEP" Then
            Title = CLabels.BankOtherReceipts()
            WindowTitle = Title
            txtAccountID.ToolTip = "Pay Into"
        ElseIf m_Activity = "EXP" Then
            Title = CLabels.BankOtherPayments()
            WindowTitle = Title
            txtAccountID.ToolTip = "Pay From"
        End If
    End Sub

    ''' <summary>
    ''' Maps the activity to the journal category used for the journal index, templates and posting;
    ''' it returns 0 for any other activity.
    ''' </summary>
    Private Function getJournalCategory() As Integer
        getJournalCategory = 0
        If m_Activity = "EXP" Then
            getJournalCategory = gartara.DocumentEnums.glJournalCategories.OtherExpensePayments
        ElseIf m_Activity = "DEP" Then
            getJournalCategory = gartara.DocumentEnums.glJournalCategories.OtherBankDeposits
        End If
    End Function

#Region "Buttons"
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        Dim d As ManualWindow = New ManualWindow(UserManual.BankIndex, WindowTitle)
        d.WindowStartupLocation = WindowStartupLocation.CenterScreen
        d.Show()
    End Sub

    ''' <summary>
    ''' Leaves the page, going back when the history allows it and otherwise to the dashboard;
    ''' Page_UnLoaded then saves the lines and settings.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim NavService As NavigationService = Me.NavigationService
            Dim newPage As New DashboardPage()
            NavService.Navigate(newPage)
        End If
    End Sub

    ''' <summary>
    ''' Precondition for printing: the company must have a virtual address. When getIndex returns
    ''' -1, the user is told and False is returned; otherwise adrFr is left set for the page header.
    ''' </summary>
    Private Function printGetData() As Boolean
        ' Fetched once per page instance; only an empty table triggers another fetch.
        If dtCmpAdr.Rows.Count = 0 Then dtCmpAdr = AttributeCache.CompanyAddresses
        adrFr = Addresses.getIndex(dtCmpAdr, gartara.ReportEnums.AddressTypes.VirtualAddress)
        If adrFr = -1 Then
            MessageBox.Show(Addresses.FromAddressNoFound(gartara.ReportEnums.AddressTypes.VirtualAddress), pelrirex.Strings1.DocumentSetup, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Stops early, with a message, when Windows reports no installed printers.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        If System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count <= 0 Then
            MsgBox("No installed printers found", , Title)
            Return
        End If
        If printGetData() = False Then Exit Sub
        stdprint()
    End Sub

    Private Sub stdprint()
        setdgvPreview_Print()
    End Sub

    ''' <summary>
    ''' Builds a portrait PrintDocument whose BeginPrint handler resets the counters and whose
    ''' PrintPage handler draws each page. The document is shown in a preview dialog, and the real
    ''' print is sent only when the user closes that dialog with OK.
    ''' </summary>
    Private Sub setdgvPreview_Print()
        Dim wDoc As New System.Drawing.Printing.PrintDocument
        wDoc.DefaultPageSettings.Landscape = False
        wDoc.DocumentName = Title
        AddHandler wDoc.BeginPrint, AddressOf BeginPrint
        AddHandler wDoc.PrintPage, AddressOf assySa_PrintPage

        Dim previewDlg As New VR.PrintPreview.EnhancedPrintPreviewDialog
        previewDlg.Document = wDoc '-- assign the print document to the print preview dialog
        ' The preview is sized to 65% of the primary screen; on a 1920 by 1080 screen it is 1248
        ' by 702 pixels.
        previewDlg.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65
        previewDlg.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65
        previewDlg.PrintPreviewControl.Zoom = 1.0
        Dim result As System.Windows.Forms.DialogResult = previewDlg.ShowDialog()
        '--
        If result = Forms.DialogResult.OK Then
            ' The preview render has already moved lp and pc past every page; they are cleared
            ' here, and BeginPrint clears them again when the real print starts.
            lp = 0 '-- Datatable next row to print
            pc = 0 '-- Document page count
            wDoc.Print()
        End If
    End Sub

    ''' <summary>
    ''' Raised at the start of each print run, both the preview render and the real print, so the
    ''' row, page and total counters restart from zero each time.
    ''' </summary>
    Private Sub BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
        lp = 0 '-- Datatable next row to print
        pc = 0 '-- Document page count
        pt = 0  '-- total page count
    End Sub

    ''' <summary>
    ''' Draws one page: logo, title, company address and the transaction header, then the column
    ''' headings and as many dtPreview rows as fit, starting at lp. Totals go on the last page and a
    ''' footer on every page. lp carries the next row from call to call, pc counts pages, and
    ''' setting HasMorePages makes the framework call this handler again.
    ''' </summary>
    Private Sub assySa_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim tFont As New System.Drawing.Font("Arial", 14, System.Drawing.FontStyle.Regular)
        Dim hFont As New System.Drawing.Font("Arial", 10)
        Dim bFont As New System.Drawing.Font("Arial", 8)
        Dim IFont As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Italic)
        Dim bbFont As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Bold)
        Try

            Dim lMargin As Single = e.MarginBounds.Left
            Dim yPos As Single = e.MarginBounds.Top
            Dim bHeight As Single = bFont.GetHeight(e.Graphics)
            Dim hHeight As Single = hFont.GetHeight(e.Graphics)
            ' Middle of the printable width; the logo is drawn 110 units to the right of it, with
            ' its top one header line above the top margin.
            Dim xCenter As Single = (e.MarginBounds.Right - e.MarginBounds.Left) / 2 + e.MarginBounds.Left
            Dim xLogo As Single = xCenter + 110
            ' Space kept free for the footer; headerAreaHeight below is six body lines, and
            ' together they decide whether the totals still fit on the current page.
            Dim footerAreaHeight As Single = 35
            Dim rowheight As Single = hHeight
            Dim headerAreaHeight As Single = bHeight * 6
            Dim columnHeadings As Integer
            '-- Need to print one dataset to 1 page, so need to calculate the width of all columns (printable columns only) and then determine
            '-- the width of the datatable to be printed (and the column widths). 
            Dim w As Integer
            Dim cWidth As Integer
            Dim sf As New System.Drawing.StringFormat

            sf.Alignment = System.Drawing.StringAlignment.Far
            Dim cf As New System.Drawing.StringFormat
            cf.Alignment = System.Drawing.StringAlignment.Center

            '-- Print address section
            Dim bLogo() As Byte = AttributeCache.CompanyLogo
            If Not bLogo Is Nothing Then
                Using stream As New IO.MemoryStream(bLogo)
                    stream.Position = 0
                    Using newImage As System.Drawing.Image = System.Drawing.Image.FromStream(stream)
                        ' The logo is drawn at its own pixel size rather than scaled into a box.
                        e.Graphics.DrawImage(newImage, xLogo, yPos - hHeight, newImage.Width, newImage.Height)
                    End Using
                End Using
            End If

            yPos += hHeight
            e.Graphics.DrawString(Title, tFont, System.Drawing.Brushes.Black, lMargin, yPos)
            yPos += hHeight
            yPos += hHeight
            yPos += hHeight
            yPos += hHeight

            yPos += bHeight
            e.Graphics.DrawString(My.Settings.AccountName, hFont, System.Drawing.Brushes.Black, lMargin, yPos)
            yPos += hHeight
            e.Graphics.DrawString(Addresses.AddressString(dtCmpAdr, "", adrFr, False), bFont, System.Drawing.Brushes.Black, lMargin, yPos)
            ' Moves down by the number of address lines that AddressLinesInString gives, so the
            ' rule below clears the address block.
            yPos += bHeight * AddressLinesInString
            yPos += bHeight '-- buffer
            Dim pl1 As New System.Drawing.Point(e.MarginBounds.Left, yPos)
            Dim pl2 As New System.Drawing.Point(e.MarginBounds.Right, yPos)
            e.Graphics.DrawLine(System.Drawing.Pens.Black, pl1, pl2)
            yPos += bHeight '-- Buffer

            ' The tooltip set by statBarSettings ("Pay Into" or "Pay From") labels the bank
            ' account; after a historical load, that tooltip text is printed here instead.
            e.Graphics.DrawString(txtAccountID.ToolTip + ":", hFont, System.Drawing.Brushes.Black, lMargin, yPos)
            e.Graphics.DrawString(txtAccountID.Text & "  " & txtAccountName.Text, hFont, System.Drawing.Brushes.Black, lMargin + 150, yPos)
            yPos += bHeight
            yPos += bHeight
            e.Graphics.DrawString("Amount:", hFont, System.Drawing.Brushes.Black, lMargin, yPos)
            e.Graphics.DrawString(txtTotalInvoiceValue.Text, hFont, System.Drawing.Brushes.Black, lMargin + 150, yPos)
            yPos += bHeight
            yPos += bHeight
            e.Graphics.DrawString("Status: ", hFont, System.Drawing.Brushes.Black, lMargin, yPos)
            e.Graphics.DrawString(txtCaptionText.Text, hFont, System.Drawing.Brushes.Black, lMargin + 150, yPos)
            yPos += bHeight
            yPos += bHeight
            e.Graphics.DrawString("Transaction No: ", hFont, System.Drawing.Brushes.Black, lMargin, yPos)
            e.Graphics.DrawString(txtJournalNo.Text, hFont, System.Drawing.Brushes.Black, lMargin + 150, yPos)
            yPos += bHeight
            yPos += bHeight
            e.Graphics.DrawString("Pay Method: ", hFont, System.Drawing.Brushes.Black, lMargin, yPos)
            ' Needs a selected payment method; with none, SelectedItem is Nothing, and the
            ' exception that follows ends this page in the Catch below.
            Dim r0 As DataRowView = DirectCast(cmbTrnType.SelectedItem, DataRowView)
            e.Graphics.DrawString(r0("Code") + " " + r0("CodeName"), hFont, System.Drawing.Brushes.Black, lMargin + 150, yPos)
            yPos += bHeight
            yPos += bHeight

            e.Graphics.DrawString("Payment Date: ", hFont, System.Drawing.Brushes.Black, lMargin, yPos)
            ' SelectedDate must have a value; Page_Loaded sets it to the current time.
            e.Graphics.DrawString(DatePickerTransaction.SelectedDate.Value.ToString(getDisplayDateformat), hFont, System.Drawing.Brushes.Black, lMargin + 150, yPos)
            yPos += bHeight
            yPos += bHeight

            '-- Print table headers
            yPos += bHeight
            e.Graphics.DrawString("Related Accounts:", IFont, System.Drawing.Brushes.Black, lMargin, yPos)
            yPos += hHeight
            Dim pl11 As New System.Drawing.Point(e.MarginBounds.Left, yPos)
            Dim pl21 As New System.Drawing.Point(e.MarginBounds.Right, yPos)
            e.Graphics.DrawLine(System.Drawing.Pens.Black, pl11, pl21)
            yPos += bHeight

            columnHeadings = 0
            For w = 0 To dtPreview.Columns.Count - 1
                If dtPreview.Columns(columnHeadings).ColumnMapping <> MappingType.Hidden Then
                    columnHeadings += 1
                End If
            Next
            '-- total page width: bound.right - bound.left
            cWidth = e.MarginBounds.Right - e.MarginBounds.Left
            ' Every printed column gets an equal share of the margin width; for a width of 640 and
            ' 4 columns, cWidth is 160.
            cWidth = cWidth / columnHeadings
            Dim s1 As New System.Drawing.StringFormat
            s1.Trimming = System.Drawing.StringTrimming.EllipsisCharacter
            For w = 0 To dtPreview.Columns.Count - 1
                If dtPreview.Columns(w).ColumnMapping <> MappingType.Hidden Then
                    ' Decimal columns, which means Value here, get centred headings; the other
                    ' columns are left-aligned and cut with an ellipsis.
                    If dtPreview.Columns(w).DataType.ToString = "System.Decimal" Then
                        Dim rFont1 As New System.Drawing.RectangleF(lMargin, yPos, cWidth, bHeight)
                        e.Graphics.DrawString(setMiddleSpace(dtPreview.Columns(w).ColumnName.ToString), bFont, System.Drawing.Brushes.Black, rFont1, cf)
                    Else
                        Dim rFont As New System.Drawing.RectangleF(lMargin, yPos, cWidth, bHeight)
                        e.Graphics.DrawString(setMiddleSpace(dtPreview.Columns(w).ColumnName.ToString), bFont, System.Drawing.Brushes.Black, rFont, s1)
                    End If
                    lMargin += cWidth
                End If
            Next
            yPos += rowheight
            lMargin = e.MarginBounds.Left

            '-- Print table data
            Dim rp As Integer
            ' Example: margin bottom 1000, yPos 600, footer 35 and row height 16 give (1000 - 600
            ' - 35) / 16 = 22.8, so 22 rows fit on this page.
            rp = Fix((e.MarginBounds.Bottom - yPos - footerAreaHeight) / rowheight) '-- total printable rows on page: page bottom - top sections, divided by row height - rounded down
            ' Estimated number of pages, passed with pc to printStandardFooter.
            pt = getPagePTCount(dtPreview.Rows.Count, rowheight, headerAreaHeight, footerAreaHeight, yPos + hHeight * 2, e.MarginBounds.Bottom)

            For w = 0 To rp - 1
                ' Stops as soon as every row has been printed, even in the middle of a page.
                If lp = dtPreview.Rows.Count Then Exit For
                For c1 As Integer = 0 To dtPreview.Columns.Count - 1
                    If dtPreview.Columns(c1).ColumnMapping <> MappingType.Hidden Then
                        Dim rFont As New System.Drawing.RectangleF(lMargin, yPos, cWidth, bHeight)
                        ' Only the last column is drawn without trimming.
                        If c1 < dtPreview.Columns.Count - 1 Then
                            s1.Trimming = System.Drawing.StringTrimming.EllipsisCharacter
                        Else
                            s1.Trimming = System.Drawing.StringTrimming.None
                        End If

                        ' The type is tested cell by cell; a DBNull Value cell is not Decimal, so
                        ' it falls to ToString and prints as empty text.
                        If dtPreview.Rows(lp)(c1).GetType.ToString = "System.Decimal" Then
                            e.Graphics.DrawString(CDec(dtPreview.Rows(lp)(c1)).ToString("N2"), bFont, System.Drawing.Brushes.Black, rFont, cf)
                        Else
                            e.Graphics.DrawString(dtPreview.Rows(lp)(c1).ToString, bFont, System.Drawing.Brushes.Black, rFont, s1)
                        End If
                        lMargin += cWidth
                    End If
                Next c1
                yPos += rowheight
                lMargin = e.MarginBounds.Left
                lp += 1
            Next
            If lp < dtPreview.Rows.Count Then
                e.HasMorePages = True
            Else
                If e.MarginBounds.Bottom - yPos < footerAreaHeight + headerAreaHeight Then
                    e.HasMorePages = True
                Else
                    e.HasMorePages = False
                End If
            End If
            '-- Last page print Totals
            If e.HasMorePages = False Then
                ' Totals block: net from txtNet, tax from tfi and total from txtTotalInvoiceValue,
                ' each right-aligned in a 110-wide box that moves down one header line per figure.
                yPos += bHeight
                Dim pl111 As New System.Drawing.Point(e.MarginBounds.Left, yPos)
                Dim pl22 As New System.Drawing.Point(e.MarginBounds.Right, yPos)
                e.Graphics.DrawLine(System.Drawing.Pens.Black, pl111, pl22)
                yPos += bHeight
                e.Graphics.DrawString("Date Printed: " & Now.ToString, bFont, System.Drawing.Brushes.Black, lMargin, yPos)
                e.Graphics.DrawString("SubTotal:", bFont, System.Drawing.Brushes.Black, e.MarginBounds.Right - 200, yPos)
                Dim r As New System.Drawing.Rectangle(New System.Drawing.Point(e.MarginBounds.Right - 110, yPos), New System.Drawing.Size(110, bHeight))
                e.Graphics.DrawString(txtNet.Text, bFont, System.Drawing.Brushes.Black, r, sf)
                yPos += hHeight '-- buffer interim
                r.Y += hHeight

                e.Graphics.DrawString(tfi.taxableCodesAsString, bFont, System.Drawing.Brushes.Black, lMargin, yPos)
                e.Graphics.DrawString(lblTotalTax.Text, bFont, System.Drawing.Brushes.Black, e.MarginBounds.Right - 200, yPos)
                e.Graphics.DrawString(My.Settings.CurrencySymbol & tfi.getTotalTax.ToString("N2"), bFont, System.Drawing.Brushes.Black, r, sf)
                yPos += hHeight '-- buffer interim
                r.Y += hHeight
                e.Graphics.DrawString("Total:", bbFont, System.Drawing.Brushes.Black, e.MarginBounds.Right - 200, yPos)
                e.Graphics.DrawString(txtTotalInvoiceValue.Text, bbFont, System.Drawing.Brushes.Black, r, sf)
            End If
            ' The page is counted before the footer is drawn, so the first page carries number 1.
            pc += 1
            '-- print page footer
            printStandardFooter(pc, pt, e)
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToPrint(Title), ex, False)
        Finally
            ' Fonts are disposed even when drawing fails.
            tFont.Dispose()
            hFont.Dispose()
            bFont.Dispose()
            IFont.Dispose()
            bbFont.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The second argument True keeps the text on the clipboard after the application exits.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Dim h As String = Strings2.TableToString(dtPreview, True)
        Clipboard.SetDataObject(h, True)
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        '-- Copy Datatable to Excel
        stdexcel()
    End Sub

    Private Sub stdexcel()
        Dim ePrintdata As New ExcelPrintData
        ePrintdata.CopyToExcel(dtPreview, "")
    End Sub

#End Region

#Region "Account Selection"
    '=======================================================================================================================================================================================
    '== Account Selection                                     
    '=======================================================================================================================================================================================
    '-- Date Time Picker
    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        ' Marked handled so the event does not bubble up; the date is read only when posting and
        ' printing.
        e.Handled = True
    End Sub

#Region "Bank Account"
    ''' <summary>
    ''' Switches the bank account. statBarSettings restores the tooltip, and ledgerBal checks the
    ''' new ID, setting it to 0 when no balance row comes back.
    ''' </summary>
    Private Sub ChangeBankAccount_Click(sender As Object, e As RoutedEventArgs)
        Dim accountBrowser As New AccountSelectDialog(0, True)
        accountBrowser.Top = (SystemParameters.PrimaryScreenHeight - accountBrowser.Height) / 2
        accountBrowser.Left = (SystemParameters.PrimaryScreenWidth - accountBrowser.Width) / 2
        If accountBrowser.ShowDialog() = True Then
            bankAccountID = accountBrowser.rtnAccountID
            statBarSettings()
            ledgerBal()
        End If
    End Sub

    ''' <summary>
    ''' Same steps as ChangeBankAccount_Click, reached from the hyperlink text.
    ''' </summary>
    Private Sub MouseUp_HyperLinkChangeAccount(sender As Object, e As MouseButtonEventArgs)
        Dim accountBrowser As New AccountSelectDialog(0, True)
        accountBrowser.Top = (SystemParameters.PrimaryScreenHeight - accountBrowser.Height) / 2
        accountBrowser.Left = (SystemParameters.PrimaryScreenWidth - accountBrowser.Width) / 2
        If accountBrowser.ShowDialog() = True Then
            bankAccountID = accountBrowser.rtnAccountID
            statBarSettings()
            ledgerBal()
        End If
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' SelectedValue becomes CodeID, which posting passes to every addLedgerPostGL call as the
    ''' transaction type.
    ''' </summary>
    Private Sub setTransactionTypes()
        '-- Reflect combo box window on datagrid and close window
        cmbTrnType.SelectedValuePath = "CodeID"
        cmbTrnType.ItemsSource = AttributeCache.BankTransactionTypes.DefaultView
    End Sub

    ''' <summary>
    ''' The file path is the user program data folder plus the page name and activity, the same path
    ''' saveData writes. A missing file leaves the table empty, and a read failure is logged.
    ''' </summary>
    Private Sub readData()
        Try
            '-- Loads the detail summary to the datagrid - previous index
            dtPreview.Clear()                                                   '-- Clear  the available datatable
            If My.Computer.FileSystem.FileExists(LocalUserProgramData() & "\" & Me.Name & m_Activity & ".xml") = True Then
                '-- Datatable exists - populate datagrid with the current datatable
                dtPreview.ReadXml(LocalUserProgramData() & "\" & Me.Name & m_Activity & ".xml")
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToReadSavedIndexFile(Title), ex, False)
        End Try
    End Sub

    Private Sub cmbDefaultPayMethod_SelectionChanged(sender As Object, e As RoutedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Defines the four columns that every other method reads by name. Value is Decimal, so the
    ''' sums and the decimal print branch work on it. The method also binds the tax code combo and
    ''' lv1.
    ''' </summary>
    Private Sub tableSchema()
        dtPreview.Columns.Clear()
        dtPreview.Columns.Add("AccountNo", GetType(Integer))
        dtPreview.Columns.Add("Name", GetType(String))
        dtPreview.Columns.Add("Value", GetType(Decimal))
        dtPreview.Columns.Add("Description", GetType(String))
        cmbAddTaxes.ItemsSource = tfi.dtCodesSetUp.DefaultView
        lv1.ItemsSource = dtPreview.DefaultView
    End Sub

    ''' <summary>
    ''' Looks up the GL balance of bankAccountID. Exactly one row counts as a valid account and
    ''' fills the name and balance. Any other count, zero included, shows "not found" and sets
    ''' bankAccountID to 0, which blocks posting. The function returns False only when an exception
    ''' is caught.
    ''' </summary>
    Private Function ledgerBal() As Boolean
        Try
            Cursor = Cursors.Wait
            Dim dtBal As New DataTable
            dtBal = AccountBalanceGL(bankAccountID)                                    '-- Account records - retrieved from data service
            txtBalance.Foreground = Brushes.Black
            If dtBal.Rows.Count = 1 Then
                txtBalance.Text = BalanceSuffix(My.Settings.CurrencySymbol, dtBal.Rows(0).Item("BalanceValue"), "")      '-- Update account balance based on account filters
                txtAccountID.Text = bankAccountID.ToString
                txtAccountName.Text = dtBal.Rows(0).Item("AccountName")
            Else
                txtAccountID.Text = bankAccountID.ToString
                txtAccountName.Text = "not found"
                bankAccountID = 0
                txtBalance.Text = "Balance: not found"
            End If
            Cursor = Cursors.Arrow
        Catch ex As Exception
            Dim s As String = Title + ",  Error - unable to get bank account details "
            ErrorLog.WriteMsg(s, ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' KeepAlive is set before navigating, so this page instance and its lines are kept for the
    ''' back button.
    ''' </summary>
    Private Sub MouseUp_HyperLinkBankAccountIDTransactions(sender As Object, e As MouseButtonEventArgs)
        Dim tBlock As TextBlock = CType(e.Source, TextBlock)
        KeepAlive = True
        Dim NavService As NavigationService = Me.NavigationService
        Dim newPage As New ReconciliationPage(bankAccountID, False)
        NavService.Navigate(newPage)
        tBlock.Foreground = Brushes.DarkRed
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The clicked text must be a whole account number for CInt to succeed.
    ''' </summary>
    Private Sub Nav_GLAccountNo(sender As Object, e As MouseButtonEventArgs)
        Dim tBlock As TextBlock = CType(e.Source, TextBlock)
        tBlock.Foreground = Brushes.DarkRed
        KeepAlive = True
        Dim NavService As NavigationService = Me.NavigationService
        Dim newPage As New AccountGlJournalPage(CInt(tBlock.Text))
        NavService.Navigate(newPage)
    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim tBlock As TextBlock = CType(e.Source, TextBlock)
        tBlock.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim tBlock As TextBlock = CType(e.Source, TextBlock)
        tBlock.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Works on a copy, so the cached table is left as it is. A "No Tax Applies" row with ID 0 is
    ''' inserted first, which makes index 0 the no-tax choice that Page_Loaded falls back to.
    ''' </summary>
    Private Sub loadTaxLocation()
        '-- Populate the Tax Code combobox control - add statustype to datatable after loading the combobox
        Try
            Dim r As DataRow
            Dim dt As New DataTable
            dt = AttributeCache.TaxLocations.Copy
            r = dt.NewRow
            r("CodeDescription") = "No Tax Applies"
            r("LocationCode") = " - "
            r("LocationCodeID") = 0
            dt.Rows.InsertAt(r, 0)
            dt.AcceptChanges()
            cmbTaxLocations.SelectedValuePath = "LocationCodeID"
            cmbTaxLocations.ItemsSource = dt.DefaultView
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title, "Tax Locations"), ex, False)
        End Try
    End Sub

#Region "Top Combobox"
    ''' <summary>
    ''' cmbDays holds journal numbers; choosing one loads that journal unless lf is 0 during loading
    ''' or clearing.
    ''' </summary>
    Private Sub cmbDays_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        getGeneralJournalLedgerTransactionDB(CInt(cmbDays.SelectedValue))
    End Sub

    ''' <summary>
    ''' Moves the selection one item further down the list; the last item stays selected, and the
    ''' handler above loads the new choice.
    ''' </summary>
    Private Sub btnPreviousDay_Click(sender As Object, e As RoutedEventArgs)
        If cmbDays.SelectedIndex < cmbDays.Items.Count - 1 Then cmbDays.SelectedIndex += 1
    End Sub

    ''' <summary>
    ''' Moves the selection one item up; the first item stays selected.
    ''' </summary>
    Private Sub btnNextDay_Click(sender As Object, e As RoutedEventArgs)
        If cmbDays.SelectedIndex > 0 Then cmbDays.SelectedIndex -= 1
    End Sub

    ''' <summary>
    ''' Opens the range dialog prefilled from gl and reloads the journal list when the user
    ''' confirms.
    ''' </summary>
    Private Sub btnSelectNewDate_Click(sender As Object, e As RoutedEventArgs)
        Dim d As CmpFromToDialog = New CmpFromToDialog()
        d.Top = (Windows.SystemParameters.PrimaryScreenHeight - d.Height) / 2
        d.Left = (Windows.SystemParameters.PrimaryScreenWidth - d.Width) / 2
        d.DateFrom.SelectedDate = gl.fromDate
        d.DateTo.SelectedDate = gl.tillDate
        d.ShowDialog()

        If d.DialogResult = True Then
            loadPreviousTrnIndex(d.DateFrom.SelectedDate, d.DateTo.SelectedDate)
        End If
    End Sub
#End Region

#Region "Historical Datarows"
    ''' <summary>
    ''' Lists the journals of this activity in cmbDays for the date dialog's range.
    ''' </summary>
    Private Sub loadPreviousTrnIndex(ByVal fromDate As Date, ByVal tillDate As Date)
        Try
            FunctionsGL.loadJournalIndex(cmbDays, gl, fromDate, tillDate, getJournalCategory())
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title, "Journal Index"), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches journal JournalNo through a service channel and rebuilds dtPreview from it. The
    ''' service returns two tables: the lines, and a header whose first row gives Type and Date for
    ''' the caption. The channel is closed on success, and the Finally block aborts it when it is
    ''' not closed.
    ''' </summary>
    Private Sub getGeneralJournalLedgerTransactionDB(ByVal JournalNo As Integer)
        If lf = 0 Then Exit Sub

        Dim dtFind As New gartara.serviceDataContracts.glData
        Dim au As gartara.IAccountsJ = Nothing
        Try
            Dim ds As New DataSet                                   '-- Holds 2 datatables - first one transactions, second one get the remarks/reference of the first transaction
            dtFind.fromDate = Now
            dtFind.tillDate = Now
            au = ChannelFactoryAJ.CreateChannel
            ' Both dates in dtFind are set to the current time before this call.
            ds = au.gjTrnsLoad(False, False, JournalNo, dtFind, My.Settings.UserID, m_UserS)                                                 '-- Get data from data service
            CType(au, Channels.IChannel).Close()

            '-- Extract transactions - create new datatable to copy to "preview" datatable 
            convertHistoricalData(ds.Tables(0))     '-- Convert datarows - exclude datarows with invalid accounts and detail summary/param header
            ' convertHistoricalData returns without touching dtPreview when the tax default check
            ' fails, so in that case this count reflects the lines that were there before.
            If dtPreview.Rows.Count = 0 Then
                txtAccountID.Background = Brushes.Yellow
                txtAccountID.ToolTip = "transaction not found"
            Else
                txtAccountID.Background = Brushes.White
                txtAccountID.ToolTip = "transaction found"
                '-- Get Caption text 
                Dim docType As String = ds.Tables(1).Rows(0)("Type")
                Dim docTrnDate As Date = ds.Tables(1).Rows(0)("Date")
                setCaptionText()
                txtCaptionText.Text = "Historical  Type: " & docType & "  Date: " & docTrnDate.ToString
                btnPost.IsEnabled = True            '-- ready for user to post
                txtJournalNo.Text = CStr(JournalNo) '-- Set journal number on display
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title, "Historical Transaction"), ex, False)
        Finally
            ' Abort rather than Close tears down a faulted or still-open channel without another
            ' round trip.
            If au IsNot Nothing AndAlso CType(au, Channels.IChannel).State <> CommunicationState.Closed Then CType(au, Channels.IChannel).Abort()
        End Try
    End Sub

    ''' <summary>
    ''' Turns stored journal rows into preview lines. For DEP, each row with a numeric Credit
    ''' becomes a line of that amount, and the row with a numeric Debit gives the bank account; EXP
    ''' swaps the sides. A line on the tax default account is kept, but its description becomes
    ''' "**Invalid Account**". Example, DEP: rows (1200, Debit 500) and (4000, Credit 500) give one
    ''' line, account 4000 with value 500, and bankAccountID 1200.
    ''' </summary>
    Private Sub convertHistoricalData(ByVal dtData As DataTable)

        Dim bankAcc As Integer = 0

        Dim gdt As New glDefault()
        '-- Danger of the account having the tax account selected
        If m_Activity = "EXP" Then
            ' When the tax default cannot be verified, the method returns with dtPreview
            ' unchanged.
            If gdt.verifyInputTax = False Then Exit Sub
        ElseIf m_Activity = "DEP" Then
            If gdt.verifyOutputTax = False Then Exit Sub
        End If
        bankAcc = gdt.AccountID             '-- Tax/VAT bank account to become exempt 

        If m_Activity = "DEP" Then
            Dim ba As Integer = 0
            '-- original credit to the bank - have to change to debit, into the bank (GL difference)
            '-- excludes invalid account as the new originating payment account
            dtPreview.Clear()
            For Each dr As DataRow In dtData.Rows
                ' Credit is tested first, so a row that is numeric on both sides becomes a line
                ' and not the bank account.
                If IsNumeric(dr("Credit")) = True Then
                    Dim d0 As DataRow = dtPreview.NewRow
                    d0("AccountNo") = dr("AccountNo")
                    d0("Name") = dr("Name")
                    d0("Description") = dr("Description")
                    d0("Value") = CDec(dr("Credit"))
                    If dr("AccountNo") = bankAcc Then d0("Description") = "**Invalid Account**"
                    dtPreview.Rows.Add(d0)
                ElseIf IsNumeric(dr("Debit")) = True Then
                    ' When several rows fall on this side, the last one wins; when none does, ba
                    ' stays 0, which ledgerBal then shows as "not found".
                    ba = dr("AccountNo")    '-- Originating account No 
                End If
            Next
            bankAccountID = ba  '-- Reset new bank account
            ledgerBal()

        ElseIf m_Activity = "EXP" Then
            Dim ba As Integer = 0
            '-- original debit of payments be a credit
            dtPreview.Clear()
            For Each dr As DataRow In dtData.Rows
                If IsNumeric(dr("Debit")) = True Then
                    Dim d0 As DataRow = dtPreview.NewRow
                    d0("AccountNo") = dr("AccountNo")
                    d0("Name") = dr("Name")
                    d0("Description") = dr("Description")
                    d0("Value") = CDec(dr("Debit"))
                    If dr("AccountNo") = bankAcc Then d0("Description") = "**Invalid Account**"
                    dtPreview.Rows.Add(d0)
                ElseIf IsNumeric(dr("Credit")) = True Then
                    ba = dr("AccountNo")    '-- Originating account No 
                End If
            Next
            bankAccountID = ba  '-- Reset new bank account
            ledgerBal()
        End If
        dtPreview.TableName = "records"
        lv1.ItemsSource = dtPreview.DefaultView
    End Sub

    ''' <summary>
    ''' Selects the row that holds the clicked account before navigating, so that selection is in
    ''' place when the user comes back.
    ''' </summary>
    Private Sub MouseUp_HyperLinkUpdateAccountID(sender As Object, e As MouseButtonEventArgs)
        Dim accountNo As Integer
        Dim tBlock As TextBlock = CType(e.Source, TextBlock)
        accountNo = CInt(tBlock.Text)

        '-- Need to make list view item selected so the page will navigate to the right transaction
        Dim lvItem As ListViewItem =
                   TryCast(ItemsControl.ContainerFromElement(lv1, CType(tBlock, DependencyObject)), ListViewItem)
        If lvItem IsNot Nothing Then
            lvItem.IsSelected = True
        End If

        KeepAlive = True
        Dim NavService As NavigationService = Me.NavigationService
        Dim newPage As New AccountGlJournalPage(accountNo)
        tBlock.Foreground = Brushes.DarkRed
        NavService.Navigate(newPage)
    End Sub
#End Region

#Region "Datatable"
    ''' <summary>
    ''' Any selection change accepts pending edits and refreshes the totals, so values typed into a
    ''' row count once the user moves to another row.
    ''' </summary>
    Private Sub lv1_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        dtPreview.AcceptChanges()
        setCaptionText()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The button sits inside a row template. Selecting its container first makes SelectedIndex
    ''' point at that row, and that index is used on dtPreview.Rows, so it relies on the view order
    ''' matching the row order.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs)
        Dim b1 As Button = CType(e.Source, Button)
        '-- Need to make list view item selected so the page will navigate to the right transaction
        Dim lvItem As ListViewItem =
                   TryCast(ItemsControl.ContainerFromElement(lv1, CType(b1, DependencyObject)), ListViewItem)
        If lvItem IsNot Nothing Then
            lvItem.IsSelected = True
        End If
        If lv1.SelectedIndex >= 0 Then
            dtPreview.Rows(lv1.SelectedIndex).Delete()
            ' AcceptChanges removes the deleted row for good, so later index lookups and the
            ' totals no longer see it.
            dtPreview.AcceptChanges()
            setCaptionText()
        End If
    End Sub

    ''' <summary>
    ''' Resets to a new empty entry. lf is 0 while the journal list reloads, so the selection change
    ''' this causes loads no journal, and the journal number shows 0 again.
    ''' </summary>
    Private Sub btnClearAll_Click(sender As Object, e As RoutedEventArgs)
        dtPreview.Clear()
        lf = 0
        ledgerBal()
        loadPreviousTrnIndex(Now.AddDays(-28), Now)
        lf = 1
        setCaptionText()
        txtCaptionText.Text = pelrirex.Strings1.StatusPreview     '-- Default header line if no line selected
        txtJournalNo.Text = "0"
        txtJournalNo.Foreground = Brushes.DarkBlue
        btnPost.IsEnabled = True     '-- ready for user to post
    End Sub


#End Region

#Region "Account Changes"
    ''' <summary>
    ''' Choosing an account in the list adds it at once as a new top row; btnGoIndex_Click adds the
    ''' current selection again when clicked.
    ''' </summary>
    Private Sub cmbAccounts_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        Dim selID As Integer = cmbAccounts.SelectedIndex
        If selID < 0 Then Exit Sub

        Dim selectedRow As DataRowView = CType(cmbAccounts.SelectedItem, DataRowView)
        addPayAccount(selectedRow("AccountNo"), selectedRow("Name"))
        e.Handled = True
    End Sub

    ''' <summary>
    ''' DEP offers accounts of type 2 and EXP accounts of type 4 from the cached GL index.
    ''' CopyToDataTable throws when no account has that type, and the Catch then clears the cache
    ''' through AttributeCache and logs the failure.
    ''' </summary>
    Private Function loadIndex() As Boolean
        '-- Opens entry point for edit
        Try
            Cursor = Cursors.Wait
            If m_Activity = "DEP" Then
                cmbAccounts.ItemsSource = AttributeCache.GLAccountIndex.Select("AccountTypeID = '2' ").CopyToDataTable().DefaultView
            ElseIf m_Activity = "EXP" Then
                cmbAccounts.ItemsSource = AttributeCache.GLAccountIndex.Select("AccountTypeID = '4' ").CopyToDataTable().DefaultView
            End If
            Cursor = Cursors.Arrow
        Catch ex As Exception
            AttributeCache.clearGLAccountIndexCache()
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title, "Accounts Index"), ex, False)
            Return False
        End Try
        Return True
    End Function

    Private Sub btnAccount_Search(sender As Object, e As RoutedEventArgs)
        '-- Go to accounts 
        Dim accountBrowser As New AccountSelectDialog(0, False)
        accountBrowser.Top = (SystemParameters.PrimaryScreenHeight - accountBrowser.Height) / 2
        accountBrowser.Left = (SystemParameters.PrimaryScreenWidth - accountBrowser.Width) / 2
        If accountBrowser.ShowDialog = True Then
            addPayAccount(accountBrowser.rtnAccountID, accountBrowser.rtnAccountName)
        End If
    End Sub

    Private Sub btnGoIndex_Click(sender As Object, e As RoutedEventArgs)
        '-- Insert the selected account into the tabled 
        Dim selID As Integer = cmbAccounts.SelectedIndex
        If selID < 0 Then Exit Sub
        Dim selectedRow As DataRowView = CType(cmbAccounts.SelectedItem, DataRowView)
        addPayAccount(selectedRow("AccountNo"), selectedRow("Name"))
    End Sub

    ''' <summary>
    ''' Inserts the account as a new top row with Value 0 and an empty description, then selects
    ''' that row for editing. The bank account itself is refused, while any other account may be
    ''' added more than once.
    ''' </summary>
    Private Sub addPayAccount(ByVal AccountID As Integer, ByVal AccountName As String)
        Dim selAccount As Integer = AccountID
        ' A Select Case with a single Case acts as an equality test against bankAccountID.
        Select Case selAccount
            Case bankAccountID
                MessageBox.Show("Account cannot be same as Bank", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
        End Select
        Dim d1 As Integer
        Dim r1 As DataRow
        r1 = dtPreview.NewRow
        r1("AccountNo") = selAccount
        r1("Name") = AccountName
        r1("Value") = 0
        r1("Description") = ""
        dtPreview.Rows.InsertAt(r1, 0)
        dtPreview.AcceptChanges()
        d1 = 0
        '-- Position to that row if it has been found
        lv1.SelectedIndex = d1     '-- Set selection to highlight selected row
    End Sub

#End Region


    ''' <summary>
    ''' Sums Value over all rows into txtNet, has tfi build its tax lines from dtPreview, and shows
    ''' net plus total tax in txtTotalInvoiceValue. Example: rows 100.00 and 50.50 give a net of
    ''' 150.50; if tfi reports tax of 22.58, the total is 173.08.
    ''' </summary>
    Private Sub setCaptionText()
        Dim i As Integer
        Dim b As Decimal
        For i = 0 To dtPreview.Rows.Count - 1
            b = dtPreview.Rows(i)("Value") + b
        Next
        ' Tag holds the formatted number without the currency symbol, and Text holds it with the
        ' symbol.
        txtNet.Tag = b.ToString("N2")
        txtNet.Text = My.Settings.CurrencySymbol + CStr(txtNet.Tag)
        tfi.setTaxesGeneralLedgerLines(dtPreview, My.Settings.CurrencySymbol)
        txtTotalInvoiceValue.Tag = (b + tfi.getTotalTax).ToString("N2")
        txtTotalInvoiceValue.Text = My.Settings.CurrencySymbol + CStr(txtTotalInvoiceValue.Tag)
        lblTotalTax.ToolTip = "Total Tax: " & My.Settings.CurrencySymbol & tfi.getTotalTax.ToString("N2")
        '-- Ensure combobox is reset to zero 
        If cmbAddTaxes.Items.Count > 0 Then cmbAddTaxes.SelectedIndex = 0
    End Sub

    Private Sub btnGo_Click(sender As Object, e As RoutedEventArgs)
        setCaptionText()
    End Sub

    ''' <summary>
    ''' Totals are recomputed on every key release in a value box.
    ''' </summary>
    Private Sub ValueBox_KeyUp(sender As Object, e As KeyEventArgs)
        setCaptionText()
    End Sub

    ''' <summary>
    ''' Shows a light blue border and a standard minimum height of 22 while the mouse is over the
    ''' box; the MouseLeave handler below undoes both.
    ''' </summary>
    Private Sub MouseEnter_UpdateMode(sender As Object, e As MouseEventArgs)
        Dim txt As TextBox = CType(e.Source, TextBox)
        txt.BorderBrush = Brushes.LightBlue
        txt.BorderThickness = New Thickness(1)
        Dim h As Integer = txt.MinHeight
        Dim newH As Double = txt.ActualHeight   '-- Useful to see actual height
        txt.MinHeight = 22 '-- Set standard height
    End Sub
    Private Sub MouseLeave_UpdateModeLeave(sender As Object, e As MouseEventArgs)
        Dim txt As TextBox = CType(e.Source, TextBox)
        txt.BorderBrush = Brushes.Transparent
        txt.BorderThickness = New Thickness(0)
        txt.MinHeight = 0
    End Sub

    ''' <summary>
    ''' Checks all lines before posting or saving a template. Values that fail the decimal check get
    ''' a RowError and are counted, an account with no GL row stops with a message, more than one
    ''' line needs at least one description, and no line may use this activity's tax default
    ''' account. Value errors alone do not make it return False; btnPost_Click catches them through
    ''' HasErrors.
    ''' </summary>
    Private Function validateEntries() As Boolean
        Dim errCount As Integer
        Dim blankDesc As Integer
        Try
            For Each r As DataRow In dtPreview.Rows
                r.ClearErrors()     '-- Clear previous errors
                '-- Some cells may be Dbnull - convert to non-valid cell entry
                If IsDBNull(r("Description")) Then r("Description") = ""
                Dim vString As String = r("Value").ToString.Trim
                Dim cValue As Decimal = 0
                If mireto.verifyDecimal.valid(vString, cValue) = False Then
                    r.RowError = "Entry must be a value"
                    errCount += 1
                End If

                '-- Read General Ledger record
                Dim dtGL As New DataTable
                ' One service lookup per line; the first unknown account ends validation.
                dtGL = AccountBalanceGL(r("AccountNo")).Copy
                If dtGL.Rows.Count = 0 Then
                    MessageBox.Show("Invalid account " + r("AccountNo").ToString + ". ", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                    Return False
                End If
            Next
            '-- Check for comments unless only ONE line
            Dim descDa As Boolean = False
            For c1 As Integer = 0 To dtPreview.Rows.Count - 1
                ' The first non-empty description ends the search.
                If dtPreview.Rows(c1).Item("Description") <> "" Then
                    descDa = True
                    Exit For
                End If
            Next
            ' A single line is allowed to have no description.
            If descDa = False And dtPreview.Rows.Count > 1 Then
                blankDesc += 1
                MessageBox.Show("At least one description must be entered", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Return False
            End If

            '-- Check the access level interms of default bank account
            Dim purchTax As Integer = 0
            Dim gdt As New glDefault()
            If m_Activity = "EXP" Then
                If gdt.verifyInputTax = False Then
                    Return False
                End If
            ElseIf m_Activity = "DEP" Then
                If gdt.verifyOutputTax = False Then
                    Return False
                End If
            End If
            ' The account that no line may use: the input tax account for EXP or the output tax
            ' account for DEP.
            purchTax = gdt.AccountID

            '-- Danger of the account having the tax account selected
            For c2 As Integer = 0 To dtPreview.Rows.Count - 1
                If dtPreview.Rows(c2).Item("AccountNo") = purchTax Then
                    MessageBox.Show("Tax account: " & purchTax.ToString & " must not be specified", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                    Return False
                End If
            Next
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToValidate(Title), ex, False)
            Return False
        End Try
        txtCaptionText.Text = "Validation Completed - Value Errors: " & errCount.ToString & "  Reference Errors: " & blankDesc.ToString
        Return True
    End Function

    Private Sub btnValidateAll_Click(sender As Object, e As RoutedEventArgs)
        If validateEntries() = False Then Exit Sub
    End Sub

#Region "Post Data"
    Private Sub btnPost_Click(sender As Object, e As RoutedEventArgs)
        If UserPermissions.BankAndGLUpdates() = False Then Exit Sub
        If bankAccountID = 0 Then
            MessageBox.Show("Bank account must be selected.", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        setCaptionText()
        Dim i As Integer
        Dim cTotal As Decimal
        For i = 0 To dtPreview.Rows.Count - 1
            cTotal += dtPreview.Rows(i)("Value")
        Next
        ' A total of zero blocks posting.
        If cTotal = Decimal.Zero Then
            MessageBox.Show("No values specified", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        If cmbTrnType.SelectedIndex < 0 Then
            MessageBox.Show("Payment method must be specified", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        If My.Settings.CurrencyID <= 0 Then
            MessageBox.Show("Default currency must be defined", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        '-- Validate data entry before any commit to server
        If validateEntries() = False Then Exit Sub
        dtPreview.AcceptChanges()
        If dtPreview.HasErrors Then
            MessageBox.Show("Errors must be cleared before preview can be saved.", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Dim description As String = String.Empty
        Dim accDescription As String = String.Empty

        '** Choose accounts to post 
        If m_Activity = "DEP" Then
            description = "Credit"                                     '-- Preview account gets costed - and cash book gets debited. update both
            accDescription = "Debit"
        ElseIf m_Activity = "EXP" Then
            description = "Debit"                                        '-- from cash book
            accDescription = "Credit"
        End If
        '-- First post all local lines  - post all of them
        Dim jTable As New glTransactions
        For i = 0 To dtPreview.Rows.Count - 1
            If dtPreview.Rows(i)("AccountNo") > 0 Then
                If dtPreview.Rows(i)("Value") > 0 Then
                    ' Any failed add ends the post at once.
                    If jTable.addLedgerPostGL(dtPreview.Rows(i)("AccountNo"), dtPreview.Rows(i)("Value"), description, dtPreview.Rows(i)("Description"), getJournalCategory, bankAccountID, True, CInt(cmbTrnType.SelectedValue)) = False Then Exit Sub
                End If
            End If
        Next
        Dim sRef As String = getFirstRef()
        ' The counter account for the tax and bank lines is the account of the single line, or -1
        ' when there are several lines.
        Dim sAcc As Integer = dtPreview.Rows(0)("AccountNo")                '-- The related GL account
        If dtPreview.Rows.Count > 1 Then sAcc = -1

        '-- Second, add tax
        If tfi.getTotalTax > 0 Then
            Dim tAccountID As Integer = 0

            ' When no tax code has an ID above 0, tAccountID stays 0 for the tax line.
            If hastaxcodeID() = True Then
                Dim gdt As New glDefault()
                If m_Activity = "EXP" Then
                    If gdt.verifyInputTax = False Then
                        Exit Sub
                    End If
                ElseIf m_Activity = "DEP" Then
                    If gdt.verifyOutputTax = False Then
                        Exit Sub
                    End If
                End If
                tAccountID = gdt.AccountID                '-- has guarantied to have an ID
            End If
            Dim r As DataRowView
            r = DirectCast(cmbTaxLocations.SelectedItem, DataRowView)
            ' Needs a selected tax location; its code and description become the text of the tax
            ' line.
            If jTable.addLedgerPostGL(tAccountID, tfi.getTotalTax, description, r("LocationCode") + "  " + r("CodeDescription"), getJournalCategory, sAcc, True, CInt(cmbTrnType.SelectedValue)) = False Then Exit Sub
        End If

        '-- Third add bank and flag as a BCB transaction
        If jTable.addLedgerPostGL(bankAccountID, cTotal + tfi.getTotalTax, accDescription, Title, getJournalCategory, sAcc, True, CInt(cmbTrnType.SelectedValue)) = False Then Exit Sub

        '-- Fourth 
        Dim dt As DataTable = tfi.getJournalTable(getTaxSourceSourceID, My.Settings.CurrencyID, Decimal.One, True)
        ' Posts the lines together with the tax journal from tfi, for the chosen date and the
        ' default currency.
        Dim resultID As Integer = jTable.postRecordsPlusTaxJournal1(dt, DatePickerTransaction.SelectedDate, 0, My.Settings.CurrencyID, getJournalCategory)
        ' Result handling: 1 shows the user validation failure, any other value of 0 or above
        ' shows a server failure, and a negative value is the new journal number with its sign
        ' flipped, so -1234 displays as 1234.
        If resultID = 1 Then                                    '-- authorization succeeded
            txtCaptionText.Text = pelrirex.Strings1.UserValidateFailed    '-- unable to validate user 
            Return
        ElseIf resultID >= 0 Then        '-- serious error return to default
            txtCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer()
            Return
        End If
        txtJournalNo.Text = Math.Abs(resultID).ToString
        ' Posting stays disabled until a journal load, template load or Clear All enables it
        ' again.
        btnPost.IsEnabled = False
        ledgerBal()
        txtCaptionText.Text = pelrirex.Strings1.TransactionSaved     '-- Show header details
        ' AndAlso calls printGetData only when the checkbox is ticked.
        If chkPrint.IsChecked = True AndAlso printGetData() Then stdprint()
    End Sub

    ''' <summary>
    ''' Returns the first non-empty description, or an empty string when every description is blank.
    ''' </summary>
    Private Function getFirstRef() As String
        For i = 0 To dtPreview.Rows.Count - 1
            If dtPreview.Rows(i)("Description") <> "" Then Return dtPreview.Rows(i)("Description")
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Gives the tax source for the journal table: other sales for DEP, other purchases for EXP,
    ''' and 0 otherwise.
    ''' </summary>
    Private Function getTaxSourceSourceID() As Integer
        getTaxSourceSourceID = 0
        If m_Activity = "DEP" Then
            Return gartara.DocumentEnums.TaxSource.OtherSales
        ElseIf m_Activity = "EXP" Then
            Return gartara.DocumentEnums.TaxSource.OtherPurchases
        End If
    End Function

    ''' <summary>
    ''' Ignores text that is not a whole number (zero included) before converting it to a journal
    ''' ID.
    ''' </summary>
    Private Sub MouseUp_NavJournalNo(sender As Object, e As MouseButtonEventArgs)
        KeepAlive = True
        Dim tBlock As TextBlock = CType(e.Source, TextBlock)
        If Not mireto.isWholeNumberPlusZero.valid(tBlock.Text) Then Exit Sub
        Dim trnID As Long = CLng(tBlock.Text)       '-- Convert string number to journal transaction Number ID 
        Dim NavService As NavigationService = Me.NavigationService
        Dim newPage As New JournalEntryPage(trnID)
        KeepAlive = True
        NavService.Navigate(newPage)
        tBlock.Foreground = Brushes.DarkRed
    End Sub
#End Region

    ''' <summary>
    ''' True when any loaded tax code has an ID above 0; an empty code table gives False.
    ''' </summary>
    Private Function hastaxcodeID() As Boolean
        For r As Integer = 0 To tfi.dtCodesSetUp.Rows.Count - 1
            If tfi.dtCodesSetUp.Rows(r).Item("TaxCodeID") > 0 Then
                Return True
            End If
        Next
        Return False
    End Function

#Region "Location Taxes"
    ''' <summary>
    ''' While lf is 0, the restored location is ignored here, because Page_Loaded loads its codes
    ''' itself.
    ''' </summary>
    Private Sub cmbTaxLocations_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then e.Handled = True : Exit Sub
        loadLocationTaxCodes()
        setCaptionText()
        e.Handled = True
    End Sub

    Private Sub cmbAddTaxes_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        '-- When a combobox is changed, nothing will happen to txtNet 
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Clears and reloads the tax codes in tfi for the selected location ID, where 0 is "No Tax
    ''' Applies", and shows the location's code and name on the tax label.
    ''' </summary>
    Private Sub loadLocationTaxCodes()
        '-- Open details entry point for edit
        Try
            tfi.dtCodesSetUp.Clear()
            tfi.initialSetup(CInt(cmbTaxLocations.SelectedValue))   '-- Will also recalculate any related tables
            lblTotalTax.Text = "Tax: " & tfi.taxLocationCode
            lblTotalTax.ToolTip = "Tax Location: " & tfi.taxLocationName
        Catch ex As Exception
            Dim s As String = Title + " , Error  - unable to read tax locations "
            ErrorLog.WriteMsg(s, ex, False)
        End Try
    End Sub

#End Region

#Region "Templates"
    ''' <summary>
    ''' With no lines there is nothing to save. The name dialog may return an empty string, which
    ''' SaveTemplate replaces.
    ''' </summary>
    Private Sub btnSaveTemplate_Click(sender As Object, e As RoutedEventArgs)
        If dtPreview.Rows.Count = 0 Then Exit Sub     '-- No data to save
        Dim rtnString As New cmp_return_string_dlg
        rtnString.Title = "New Template"
        rtnString.lable1.Text = "Template Name"
        rtnString.Top = (Windows.SystemParameters.PrimaryScreenHeight - rtnString.Height) / 2
        rtnString.Left = (Windows.SystemParameters.PrimaryScreenWidth - rtnString.Width) / 2
        If rtnString.ShowDialog = True Then
            SaveTemplate(rtnString.textBox1.Text)
        End If
    End Sub

    Private Sub SaveTemplate(ByVal templatename As String)
        If dtPreview.Rows.Count = 0 Then Exit Sub     '-- No data to save
        Try
            If validateEntries() = False Then Exit Sub          '-- Data errors must be resolved before proceeding 
            ' Example: an empty name, a first line named Rent and a bank account named Main Bank
            ' give "Main Bank : Rent".
            If templatename.Length = 0 Then templatename = dtPreview.Rows(0)("Name")    '-- Use default name
            templatename = txtAccountName.Text + " : " + templatename

            ' The next template number for this category, passed to the insert call.
            Dim nextTemplateNo As Integer = TemplateNo(getJournalCategory) '-- Get the next template number to be used - index of templates

            dtPreview.AcceptChanges()
            '-- Save current datatable as template
            Dim dtt As New DataTable            '-- holds the updated template 
            ' Clone copies the schema only, without rows.
            dtt = dtPreview.Clone               '-- Need the same schema (clone) with the same schema

            Dim dRow As DataRow
            dRow = dtt.NewRow
            dRow("AccountNo") = bankAccountID
            If m_Activity = "DEP" Then
                dRow("Value") = -1
            ElseIf m_Activity = "EXP" Then
                dRow("Value") = 1
            End If
            dRow("Description") = ""
            dtt.Rows.Add(dRow)

            If m_Activity = "DEP" Then
                For Each dr As DataRow In dtPreview.Rows
                    If dr("Value") > 0 Then
                        Dim dr1 As DataRow
                        dr1 = dtt.NewRow
                        dr1("AccountNo") = dr("AccountNo")
                        dr1("Description") = dr("Description")
                        dr1("Value") = dr("Value")
                        dtt.Rows.Add(dr1)
                    End If
                Next dr
            ElseIf m_Activity = "EXP" Then
                For Each dr As DataRow In dtPreview.Rows
                    If dr("Value") > 0 Then
                        Dim dr1 As DataRow
                        dr1 = dtt.NewRow
                        dr1("AccountNo") = dr("AccountNo")
                        dr1("Description") = dr("Description")
                        dr1("Value") = -dr("Value")
                        dtt.Rows.Add(dr1)
                    End If
                Next dr
            End If
            dtt.AcceptChanges()
            Dim oCdt As New gartara.serviceDataContracts.TemplateData
            oCdt.dt = dtt.Copy
            oCdt.dt.TableName = "nodata"
            Dim p As gartara.ICompany = ChannelFactoryC.CreateChannel
            Dim resultID As Integer
            ' Closes the channel on success; on any failure it aborts the channel and rethrows to
            ' the outer Catch, which logs the error.
            Try
                resultID = p.TransactionsTemplateInsert(getJournalCategory, oCdt, templatename, nextTemplateNo, My.Settings.UserID, m_UserS)
                CType(p, Channels.IChannel).Close()
            Catch
                CType(p, Channels.IChannel).Abort()
                Throw
            End Try
            ' A result of 0 signals a server failure.
            If resultID = 0 Then '-- serious error return to default
                txtCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer()
                Exit Sub
            End If
            txtCaptionText.Text = "Template " + templatename + " Saved"
        Catch ex As Exception
            Dim s As String = Title + " Unable to save template."
            ErrorLog.WriteMsg(s, ex, False)
        End Try
    End Sub

    Private Sub btnRefreshTemplate_Click(sender As Object, e As RoutedEventArgs)
        Dim frmIndex As GlTemplateDialog = New GlTemplateDialog(getJournalCategory)
        frmIndex.Top = (Windows.SystemParameters.PrimaryScreenHeight - frmIndex.Height) / 2
        frmIndex.Left = (Windows.SystemParameters.PrimaryScreenWidth - frmIndex.Width) / 2
        If frmIndex.ShowDialog = True Then                      '-- Holds the template number for loading
            loadTemplate(frmIndex.templateName, frmIndex.TemplateID)
        End If
    End Sub

    ''' <summary>
    ''' Loads the template rows from the service and passes them through convertHistoricalData, so
    ''' they must carry the Debit and Credit columns it reads. bankAccountID is replaced by the
    ''' account of the opposite-side row.
    ''' </summary>
    Private Sub loadTemplate(ByVal template As String, ByVal templateID As Integer)
        '-- Loads the detail summary to the datagrid - templates
        Try
            Dim p As gartara.ICompany = ChannelFactoryC.CreateChannel
            Dim dt As New DataTable
            Try
                dt = p.TransactionsTemplateLoad(getJournalCategory, templateID, My.Settings.UserID, m_UserS)
                dt.TableName = "records"
                CType(p, Channels.IChannel).Close()
            Catch
                CType(p, Channels.IChannel).Abort()
                Throw
            End Try
            convertHistoricalData(dt)
            dtPreview.TableName = "records"
            lv1.ItemsSource = dtPreview.DefaultView
            setCaptionText()
            txtCaptionText.Text = "Template " + template + " Loaded"
            btnPost.IsEnabled = True     '-- ready for user to post
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title, "Template"), ex, False)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Saves the lines and settings on every unload, including navigations made with KeepAlive set.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        saveData()
        savekeys()
    End Sub

    ''' <summary>
    ''' Writes the three settings under the key for this page and activity, creating the key path
    ''' when it is absent. Any error is ignored.
    ''' </summary>
    Private Sub savekeys()
        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_Activity, True)
            If Not regKey Is Nothing Then
                regKey.SetValue("print", chkPrint.IsChecked.ToString)
                regKey.SetValue("method", cmbTrnType.SelectedIndex.ToString)
                regKey.SetValue("taxlocationcode", cmbTaxLocations.SelectedIndex.ToString)
                regKey.Close()
            Else
                Dim rg1 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                Dim rg2 As Microsoft.Win32.RegistryKey = rg1.CreateSubKey("Beltevex")
                Dim rg3 As Microsoft.Win32.RegistryKey = rg2.CreateSubKey(Me.Name & m_Activity)
                rg3.SetValue("print", chkPrint.IsChecked.ToString)
                rg3.SetValue("method", cmbTrnType.SelectedIndex.ToString)
                rg3.SetValue("taxlocationcode", cmbTaxLocations.SelectedIndex.ToString)
                rg3.Close()
                rg2.Close()
                rg1.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Marks Backspace as handled, so the key press goes no further up the element tree.
    ''' </summary>
    Private Sub BackKey_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Back Then e.Handled = True
    End Sub

    ''' <summary>
    ''' WriteSchema stores the column types with the rows, so readData gets Decimal values back in
    ''' Value.
    ''' </summary>
    Private Sub saveData()
        dtPreview.WriteXml(LocalUserProgramData() & "\" & Me.Name & m_Activity & ".xml", XmlWriteMode.WriteSchema)
    End Sub


End Class
