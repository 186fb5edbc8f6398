' Shows a read-only copy of one debit-note or credit-note journal record and can export it to PDF,
' Excel or the clipboard. On load, the page restores its decimal and folder settings from the
' registry, then loadRecord fetches a three-table DataSet from a service channel. That DataSet is
' the shared state: the header fields, totals, tax-code line, grid and PDF are all built from it.
' The ledger code "PL" or "SL" chooses the note type, the service source ID and the registry key.
' The PDF builder copies its totals from the on-screen text boxes, so it shows whatever the last
' load displayed. Because of Option Compare Text, comparisons such as m_Ledger = "PL", the
' column-name checks and Select Case on column names ignore case.
Option Compare Text

Imports gartara
Imports pelrirex
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media

Imports Obmevel.Drawing
Imports Obmevel.Drawing.Layout

Partial Public Class NoteJournalCopyPage
    Inherits Page

    ''' <summary>
    ''' Journal record ID passed to the service; loadRecord turns 0 into -1 before the call.
    ''' </summary>
    Dim m_RecordID As Integer
    ''' <summary>
    ''' Ledger code; "PL" gives Debit notes and source 2, "SL" gives Credit notes and source 3, and
    ''' it is also appended to the registry key name.
    ''' </summary>
    Dim m_Ledger As String
    ''' <summary>
    ''' Set from the header row of the loaded DataSet, so it is 0 until loadRecord succeeds;
    ''' loadToAddress and the account link depend on it.
    ''' </summary>
    Dim m_AccountID As Integer
    Dim m_AccountName As String
    Dim m_NoteNo As String
    Dim m_NoteDate As Date
    Dim lp As Integer
    Private pc As Integer
    Private pt As Integer
    Dim m_CurrencySymbol As String
    Private m_CurrencyID As Integer
    Dim dtcmpAdr As New DataTable
    Dim dtToAdr As New DataTable
    Dim adrTo As Integer = -1
    Dim adrCMPInv As Integer = -1
    ''' <summary>
    ''' Starts at 1 so amounts stay unscaled until setInvoiceHeader reads the journal's rate; every
    ''' displayed money value is multiplied by it.
    ''' </summary>
    Dim m_jrnlConversionRate As Decimal = 1
    Dim decimalsInv As Integer = 2
    ''' <summary>
    ''' Format string for the screen grid, the totals and the PDF unit prices, kept in step with
    ''' chkDecimals by setDecimalPoints.
    ''' </summary>
    Dim strRoundDec As String = "N2"
    ''' <summary>
    ''' Output folder for PDFs, restored from the registry or a default and saved again on unload.
    ''' </summary>
    Dim filePath As String = String.Empty
    ''' <summary>
    ''' Path of the last PDF written by pdfJournalCopy; both open actions use it, and it stays empty
    ''' until an export runs.
    ''' </summary>
    Dim fullPath As String = String.Empty
    ''' <summary>
    ''' Table 0 holds the note lines, table 1 the header row with totals, and table 2 the tax-code
    ''' breakdown.
    ''' </summary>
    Dim ds As New DataSet
    Dim m_multiCurrency As Boolean = False
    Dim m_showInBaseCurrency As Boolean = False
    ''' <summary>
    ''' Only stores the arguments and sets the address caption; data loading waits for the Loaded
    ''' event.
    ''' </summary>
    Public Sub New(ByVal RecordID As Integer, ByVal Ledger As String, ByVal showInBaseCurrency As Boolean)
        InitializeComponent()
        m_RecordID = RecordID
        m_Ledger = Ledger
        lblInvoiceAdr.Text = CLabels.InvoiceToAddress
        m_showInBaseCurrency = showInBaseCurrency
    End Sub
#Region "controls"

    ''' <summary>
    ''' Load order matters: setDecimalPoints must run before loadRecord, which formats values with
    ''' strRoundDec. loadToAddress must come after loadRecord, which sets m_AccountID. Any exception
    ''' is logged, and the page stays partly filled.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            setMainHeader()
            ' When the page was kept alive while the user visited an account or invoice, Loaded
            ' fires again on return; leaving here keeps the loaded data and the link colours
            ' instead of reloading.
            If KeepAlive Then Exit Sub
            Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name & m_Ledger, True)
            If key IsNot Nothing Then
                filePath = CStr(key.GetValue("filepath", ""))
                ' A missing value defaults to 1, which converts to True and selects two decimals.
                ' saveKeys stores the strings "True" or "False", which Convert.ToBoolean parses
                ' back.
                chkDecimals.IsChecked = Convert.ToBoolean(key.GetValue("decimals", 1))
                key.Close()
            End If
            setDecimalPoints()
            loadRecord()
            loadToAddress()
            ' The default document folder is used only when the registry gave no folder.
            If filePath.Length = 0 Then filePath = filepaths.DocumentPath(Title)
            lblpdfFilepath.Text = filePath
            statBarSettings()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex)
        End Try
    End Sub
    ''' <summary>
    ''' Re-reads the record from the service with the current decimal setting and refreshes the
    ''' account and note captions.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        setDecimalPoints()
        loadRecord()
        statBarSettings()
    End Sub
    ''' <summary>
    ''' getNoteType returns an empty string for any ledger other than PL or SL, and the title then
    ''' begins with a space.
    ''' </summary>
    Private Sub setMainHeader()
        Title = getNoteType() & " Note Journal Record"
        WindowTitle = getNoteType() & " Note Journal Record"
    End Sub
    ''' <summary>
    ''' Rebuilds the account, note-number and date captions from fields set by setInvoiceHeader;
    ''' before a record loads, these are empty or default values.
    ''' </summary>
    Private Sub statBarSettings()

        Dim run1 = New Run(m_AccountName)
        run1.Foreground = Brushes.Black
        Dim run2 = New Run("  (" & m_AccountID.ToString & ")")
        run2.Foreground = Brushes.Black
        txtAccount.Inlines.Clear()
        txtAccount.Inlines.Add(run1)
        txtAccount.Inlines.Add(run2)

        Dim arun1 = New Run(getNoteType() & "Note No: ")
        arun1.Foreground = Brushes.Gray
        Dim arun2 = New Run(m_NoteNo)
        arun2.Foreground = Brushes.Black
        arun2.FontWeight = FontWeights.Bold
        Dim arun3 = New Run("Date: ")
        arun3.Foreground = Brushes.Gray
        Dim arun4 = New Run(m_NoteDate.ToString(settings.getDisplayDateformat))
        arun4.Foreground = Brushes.Black
        txtNoteDate1.Inlines.Clear()
        txtNoteNo1.Inlines.Clear()
        txtNoteNo1.Inlines.Add(arun1)
        txtNoteNo1.Inlines.Add(arun2)
        txtNoteDate1.Inlines.Add(arun3)
        txtNoteDate1.Inlines.Add(arun4)

    End Sub
    ''' <summary>
    ''' Returns to the previous page in the journal if there is one, and otherwise goes to the
    ''' dashboard.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            NavigationService.GetNavigationService(Me).Navigate(New DashboardPage)
        End If

    End Sub
    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim frm = New ManualWindow(UserManual.AccountsIndex, WindowTitle)
        frm.WindowStartupLocation = WindowStartupLocation.CenterScreen
        frm.Show()
    End Sub
    ''' <summary>
    ''' KeepAlive lets the Loaded early exit preserve this page on return; the dark red colour marks
    ''' the account link as visited.
    ''' </summary>
    Private Sub MouseUp_NavAccountNo(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        KeepAlive = True
        NavigationService.GetNavigationService(Me).Navigate(New AccountPage(m_Ledger, m_AccountID))
        txtAccount.Foreground = Brushes.DarkRed
    End Sub
    ''' <summary>
    ''' A checked box gives two decimals ("N2"), and an unchecked or indeterminate (Nothing) box
    ''' takes the Else branch and gives four ("N4"). The caption shows the precision now in effect.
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
    ''' The record is fetched again rather than reformatted, so the grid and totals are rebuilt with
    ''' the new format string; marking the event handled stops it bubbling further.
    ''' </summary>
    Private Sub chkDecimals_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        setDecimalPoints()
        loadRecord()
        statBarSettings()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Maps the ledger to the source ID used by the service call and the address lookup. Any other
    ''' ledger reaches End Function, and the function returns Integer's default of 0.
    ''' </summary>
    Private Function getSourceID() As Integer
        If m_Ledger = "PL" Then
            Return 2
        ElseIf m_Ledger = "SL" Then
            Return 3
        End If
    End Function
    Private Function getNoteType() As String
        Dim NoteType As String = ""
        If m_Ledger = "PL" Then
            NoteType = "Debit"
        ElseIf m_Ledger = "SL" Then
            NoteType = "Credit"
        End If
        Return NoteType
    End Function
#End Region
#Region "pdf excel clipboard"
    ''' <summary>
    ''' Does nothing before a record has loaded; passing True asks the clipboard to keep the text
    ''' after the application closes.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If ds.Tables.Count = 0 Then Exit Sub
        Clipboard.SetDataObject(Strings2.TableToString(ds.Tables(0), True), True)
    End Sub
    Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If ds.Tables.Count = 0 Then Exit Sub
        Dim excel As New ExcelPrintData
        excel.CopyToExcel(ds.Tables(0), "")
    End Sub
    ''' <summary>
    ''' The company address table and its InvoiceTo index must be ready before the PDF header is
    ''' drawn, so a failed address load stops the export.
    ''' </summary>
    Private Sub btnPDF_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If loadCompanyAddress() = False Then Exit Sub
        pdfJournalCopy()
    End Sub
#End Region
#Region "document filepath"
    ''' <summary>
    ''' Underlines a link-styled TextBlock while the mouse is over it; the MouseLeave handler below
    ''' removes the underline.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = Nothing
    End Sub
    ''' <summary>
    ''' The dialog opens at the current folder only if that folder still exists. Cancelling leaves
    ''' filePath unchanged, and a new choice is kept in the registry by saveKeys when the page
    ''' unloads.
    ''' </summary>
    Private Sub MouseUp_DocumentFilePath(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim dlg As New System.Windows.Forms.FolderBrowserDialog
        If My.Computer.FileSystem.DirectoryExists(filePath) Then dlg.SelectedPath = filePath
        If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            filePath = dlg.SelectedPath
            lblpdfFilepath.Text = filePath
        End If
    End Sub
    Private Sub MouseUp_HyperLinkPDF(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        ' fullPath is empty until a PDF has been generated, and that also fails this check, so the
        ' user sees "File not found" rather than an error.
        If My.Computer.FileSystem.FileExists(fullPath) = False Then
            MessageBox.Show("File not found", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        ' Launch failures are ignored here, while btnPDFOpen_Click reports them in a message box.
        Try
            Dim Proc As New Process
            Dim ProcStartInfo As New ProcessStartInfo(fullPath)
            Proc.StartInfo = ProcStartInfo
            Proc.Start()
        Catch
        End Try

    End Sub
#End Region
#Region "pdf"
    ''' <summary>
    ''' Draws the note as a PDF. The first page has a boxed header with the title, logo, company
    ''' name and address, then the note number and date, then an invoice-to box and a notes box. The
    ''' line table starts at y=388 and is split across pages when it reaches the bottom margin. The
    ''' totals, print time, tax codes and optional currency line follow, and then a footer goes on
    ''' every page. The file is saved as &lt;account&gt;_&lt;note&gt;.pdf in filePath. Errors are
    ''' logged, and the function returns False.
    ''' </summary>
    Private Function pdfJournalCopy() As Boolean

        Dim x As Boolean
        Dim styleSmallHeader As Obmevel.Drawing.Layout.Style
        Dim styleSmallTitle As Obmevel.Drawing.Layout.Style
        Dim styleSmallTitleItalic As Obmevel.Drawing.Layout.Style
        Dim styleSmallValue As Obmevel.Drawing.Layout.Style
        Dim row As Obmevel.Drawing.Layout.Table.Row = Nothing
        Dim cell As Obmevel.Drawing.Layout.Table.Cell = Nothing
        Dim stream As System.IO.FileStream
        Dim filename As String
        Dim b As Boolean
        Dim styleMain As Obmevel.Drawing.Layout.Style
        Dim styleSmallBold As Obmevel.Drawing.Layout.Style
        Dim text As Obmevel.Drawing.Layout.Text.Text = Nothing
        Dim lp As Integer

        Try

            ' The account name goes through StandardFileName before use as a file name; the note
            ' number is appended as it stands.
            filename = Strings2.StandardFileName(m_AccountName) & "_" & m_NoteNo.ToString

            Dim pdfd As New Obmevel.PDF.Document()
            pdfd.Options.Compress = True
            pdfd.Options.Encode = True

            pdfd.Info.Title = Title
            pdfd.Info.Author = My.Settings.AccountName
            pdfd.Info.Creator = My.Settings.AccountName

            styleMain = New Obmevel.Drawing.Layout.Style()
            styleMain.Font = New System.Drawing.Font("Arial", 14, System.Drawing.FontStyle.Regular)
            styleMain.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim styleHeadings As Obmevel.Drawing.Layout.Style = New Obmevel.Drawing.Layout.Style()
            styleHeadings.Font = New System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Regular)
            styleHeadings.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            styleSmallHeader = New Obmevel.Drawing.Layout.Style()
            styleSmallHeader.Font = New System.Drawing.Font("Arial", 7)
            styleSmallHeader.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            styleSmallTitle = New Obmevel.Drawing.Layout.Style()
            styleSmallTitle.Font = New System.Drawing.Font("Arial", 7)
            styleSmallTitle.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            styleSmallBold = New Obmevel.Drawing.Layout.Style()
            styleSmallBold.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Bold)
            styleSmallBold.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            styleSmallTitleItalic = New Obmevel.Drawing.Layout.Style()
            styleSmallTitleItalic.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Italic)
            styleSmallTitleItalic.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            styleSmallValue = New Obmevel.Drawing.Layout.Style()
            styleSmallValue.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular)
            styleSmallValue.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim table As Obmevel.Drawing.Layout.Table.Table = Nothing

            Dim pg As Obmevel.PDF.Page

            pg = pdfd.Pages.AddPage()

            pg.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(250, 250, 250))
            pg.Graphics.Pen = New System.Drawing.Pen(System.Drawing.Color.Gray)
            ' Outer box of the header area, 570 wide from x=20, closing just above the note-number
            ' line drawn at y=180.
            pg.Graphics.DrawRoundRect(20, 25, 570, 170, 5, 5, Obmevel.Drawing.PaintMode.Stroke)

            text = New Obmevel.Drawing.Layout.Text.Text

            text.Interval = 2.0F
            text.Style = styleMain
            text.AddContent(Me.Title + ControlChars.Cr)

            ' The logo is drawn only when the cache holds image bytes; without a logo, the rest of
            ' the layout does not move.
            Dim cmpLogoPath As Byte() = AttributeCache.CompanyLogo

            If cmpLogoPath IsNot Nothing Then
                Dim strm As New IO.MemoryStream(cmpLogoPath)
                strm.Position = 0
                Dim newImage As System.Drawing.Image = System.Drawing.Image.FromStream(strm)

                pg.Graphics.DrawImage(newImage, 100, 385, 50, newImage.Width, newImage.Height)
            End If

            text.AddContent(ControlChars.Cr, styleHeadings)
            text.AddContent(My.Settings.AccountName & ControlChars.Cr, styleHeadings)

            text.Style = styleSmallHeader
            ' adrCMPInv chooses the company's InvoiceTo address; loadCompanyAddress sets it just
            ' before this method runs.
            text.AddContent(Addresses.AddressString(dtcmpAdr, "", adrCMPInv, False))
            text.Width = 570.0F
            text.Measure(pg.Graphics)
            text.Spacings.Bottom = 10.0F 'put a gap between last paragraph and following content
            text.Left = 30.0F
            text.Top = 50.0F
            text.Draw(pg.Graphics)

            pg.Graphics.Font = New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Bold)
            pg.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            ' This line sits at y=180, between the header box and the invoice-to box that starts
            ' at y=195.
            pg.Graphics.DrawString(30, 180, getNoteType() & " Note " & m_NoteNo & "          Date: " & m_NoteDate.ToString(settings.getDisplayDateformat))
            pg.Graphics.DrawRoundRect(20, 195, 570, 115, 5, 5, Obmevel.Drawing.PaintMode.Stroke)

            text = New Obmevel.Drawing.Layout.Text.Text()
            text.Interval = 2.0F
            text.Style = styleSmallHeader
            text.AddContent(lblInvoiceAdr.Text & " (" & m_AccountID.ToString & ")", styleSmallTitleItalic)
            text.AddContent(ControlChars.Cr)
            ' The recipient address uses dtToAdr and adrTo from loadToAddress, with the account
            ' name passed in as well.
            text.AddContent(Addresses.AddressString(dtToAdr, m_AccountName, adrTo, True))
            text.AddContent(ControlChars.Cr)
            text.Spacings.Bottom = 10.0F 'put a gap between last paragraph and following content
            text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
            text.Width = 280.0F
            text.Measure(pg.Graphics)
            text.Left = 30.0F
            text.Top = 205
            text.Draw(pg.Graphics)

            ' The notes box runs from 312.5 to 387.5, which is why the first line table starts at
            ' 388.
            pg.Graphics.DrawRoundRect(20, 312.5, 570, 75, 5, 5, Obmevel.Drawing.PaintMode.Stroke)
            text = New Obmevel.Drawing.Layout.Text.Text()
            text.AddContent(lblNotesText.Text, styleSmallTitleItalic)
            text.Interval = 2.0F
            text.Style = styleSmallHeader
            text.AddContent(ControlChars.Cr)

            text.Width = 570.0F
            text.Left = 30.0F
            text.Top = 320
            text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
            text.AddContent(ControlChars.Cr)
            text.AddContent(txtNotes.Text)
            text.Measure(pg.Graphics)
            text.Draw(pg.Graphics)

            ' x stays True until the first table is created, so only the first table starts under
            ' the notes box (388), and later tables start at 50 below the continuation header.
            x = True ' use is for paragraph and table
            Dim pageHeight As Single = pg.Height

            Dim addNewTable As Boolean = True

            ' Each pass adds one data row to the current table. A header row is created first
            ' whenever addNewTable is set, which happens at the start and after each page break.
            ' Column widths are percentages that match the data cells below.
            For lp = 0 To ds.Tables(0).Rows.Count - 1

                If addNewTable = True Then

                    table = New Obmevel.Drawing.Layout.Table.Table()
                    table.Borders = New Obmevel.Drawing.Layout.Borders(0.5, System.Drawing.Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    table.CellPaddings = New Obmevel.Drawing.Layout.Paddings(5.0F)
                    table.CellBorders = New Obmevel.Drawing.Layout.Borders(0.5, System.Drawing.Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid)
                    table.Left = 20.0F
                    If x = True Then
                        table.Top = 388
                        x = False
                    Else
                        table.Top = 50
                    End If


                    row = table.AddRow

                    cell = row.AddCell()
                    cell.WidthPercentage = 7.0F
                    cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    text = cell.AddText()
                    text.Style = styleSmallHeader
                    text.AddContent("Invoice No")
                    cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    cell = row.AddCell()
                    cell.WidthPercentage = 7.0F
                    cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    text = cell.AddText()
                    text.Style = styleSmallHeader
                    text.AddContent("ItemNumber")
                    cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    cell = row.AddCell()
                    cell.WidthPercentage = 12.0F
                    cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    text = cell.AddText()
                    text.Style = styleSmallHeader
                    text.AddContent("Description")
                    cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    cell = row.AddCell()
                    cell.WidthPercentage = 5.0F
                    cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    text = cell.AddText()
                    text.Style = styleSmallHeader
                    text.AddContent("Quantity")
                    cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    cell = row.AddCell()
                    cell.WidthPercentage = 7.0F
                    cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    text = cell.AddText()
                    text.Style = styleSmallHeader
                    text.AddContent("Unit Price")
                    ' The header cells carry no explicit alignment apart from this one, which is
                    ' right-aligned to sit over the right-aligned price values.
                    text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                    cell = row.AddCell()
                    cell.WidthPercentage = 15.0F
                    cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                    text = cell.AddText()
                    text.Style = styleSmallHeader
                    text.AddContent("Notes")
                    cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Bottom

                    addNewTable = False
                End If

                row = table.AddRow

                cell = row.AddCell()
                cell.WidthPercentage = 7.0F
                cell.BackColor = System.Drawing.Color.White
                text = cell.AddText()
                text.Style = styleSmallHeader
                text.AddContent(ds.Tables(0).Rows(lp).Item("InvoiceNo"))
                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                cell = row.AddCell()
                cell.WidthPercentage = 7.0F
                cell.BackColor = System.Drawing.Color.White
                text = cell.AddText()
                text.Style = styleSmallHeader
                text.AddContent(ds.Tables(0).Rows(lp).Item("ItemNumber"))
                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                cell = row.AddCell()
                cell.WidthPercentage = 12.0F
                cell.BackColor = System.Drawing.Color.White
                text = cell.AddText()
                text.Style = styleSmallHeader
                text.AddContent(ds.Tables(0).Rows(lp).Item("Description"))
                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                cell = row.AddCell()
                cell.WidthPercentage = 5.0F
                cell.BackColor = System.Drawing.Color.White
                text = cell.AddText()
                text.Style = styleSmallHeader
                text.AddContent(ds.Tables(0).Rows(lp).Item("Quantity").ToString)
                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center

                cell = row.AddCell()
                cell.WidthPercentage = 7.0F
                cell.BackColor = System.Drawing.Color.White
                text = cell.AddText()
                text.Style = styleSmallHeader
                ' Unit prices follow the on-screen decimal setting; for example, with the box
                ' unchecked, 12.5 prints as 12.5000.
                text.AddContent(Convert.ToDecimal(ds.Tables(0).Rows(lp).Item("UnitPrice")).ToString(strRoundDec))
                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                cell = row.AddCell()
                cell.WidthPercentage = 15.0F
                cell.BackColor = System.Drawing.Color.White
                text = cell.AddText()
                text.Style = styleSmallHeader
                text.AddContent(ds.Tables(0).Rows(lp).Item("Notes").ToString)
                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                ' The table is laid out again at its full 570 width after every added row, so
                ' table.Height includes the row just added when it is checked against the page.
                table.DropLayout()
                table.Width = 570
                table.Measure(pg.Graphics)

                ' This keeps a 50-unit bottom margin. When the new row would cross it, the row is
                ' taken off, the table is drawn as it stands, and a new page is added.
                ' Decrementing lp makes Next return to the same row, so it becomes the first data
                ' row of a fresh table, with a header, at y=50. For example, if row 14 overflows,
                ' rows 0 to 13 stay on page 1 and row 14 starts page 2.
                If table.Top + table.Height + 50 > pageHeight Then
                    lp -= 1

                    table.Rows.Remove(table.Rows.Size - 1)

                    table.DropLayout()
                    table.Width = 570
                    table.Measure(pg.Graphics)
                    table.Draw(pg.Graphics)

                    pg = pdfd.Pages.AddPage()
                    addNewTable = True

                    ' Puts the running header on the new page before the next table is drawn at
                    ' y=50.
                    pdfFunctions.StandardHeaderContinuation(text, Title, m_NoteNo, pg)


                End If

            Next

            Dim astartTotalsRow As Integer

            ' With no lines there is no table to draw, and table is still Nothing, so the totals
            ' go to a fixed 395, just below the notes box. Otherwise the last table is drawn here,
            ' because earlier tables were drawn at each break, and the totals start 5 units below
            ' it.
            If ds.Tables(0).Rows.Count = 0 Then
                astartTotalsRow = 395
            Else
                table.Draw(pg.Graphics)
                astartTotalsRow = table.Top + table.Height + 5
            End If

            ' The totals and text lines need about 110 units; if they would run past the page,
            ' they move to the top of a new page with its own continuation header.
            If astartTotalsRow + 110 > pageHeight Then
                pg = pdfd.Pages.AddPage()
                astartTotalsRow = 50
                pdfFunctions.StandardHeaderContinuation(text, Title, m_NoteNo, pg)
            End If

            ' A 70-wide column of labels placed 170 from the right edge; the values column below
            ' sits 100 from the right edge, right-aligned.
            text = New Obmevel.Drawing.Layout.Text.Text()
            text.Interval = 2.0F
            text.Style = styleSmallHeader
            text.AddContent("SubTotal:")
            text.AddContent(ControlChars.Cr)
            text.AddContent("Tax:")
            text.AddContent(ControlChars.Cr)
            text.AddContent("Total:", styleSmallHeader)
            text.AddContent(ControlChars.Cr)
            text.AddContent(ControlChars.Cr)
            text.Spacings.Bottom = 10.0F 'put a gap between last paragraph and following content
            text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

            text.Width = 70.0F
            text.Measure(pg.Graphics)
            text.Left = pg.Width - 170
            text.Top = astartTotalsRow
            text.Draw(pg.Graphics)

            text = New Obmevel.Drawing.Layout.Text.Text()
            text.Interval = 2.0F
            text.Style = styleSmallHeader
            ' The values are copied from the on-screen totals, so they keep the currency symbol,
            ' conversion rate and decimal format of the last load.
            text.AddContent(txtNet.Text)
            text.AddContent(ControlChars.Cr)
            text.AddContent(txtTotalTax.Text)
            text.AddContent(ControlChars.Cr)
            text.AddContent(txtTotalInvoiceValue.Text, styleSmallHeader)
            text.AddContent(ControlChars.Cr)

            text.Spacings.Bottom = 10.0F 'put a gap between last paragraph and following content
            text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right
            text.Width = 70.0F
            text.Measure(pg.Graphics)
            text.Left = pg.Width - 100
            text.Top = astartTotalsRow
            text.Draw(pg.Graphics)

            pg.Graphics.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular)
            pg.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            pg.Graphics.DrawString(30, astartTotalsRow, "Date Copy Printed: " & Now.ToString)
            pg.Graphics.DrawString(30, astartTotalsRow + 10, lblTaxCodesStr.Text & "  " & txtTaxCodesStr.Text)

            ' Each text line is 10 units below the last; the currency line is added only in
            ' multi-currency mode, when setForeignCurrencyDisplayMode has made lblCurrency
            ' visible.
            Dim breakWord = astartTotalsRow + 10
            If lblCurrency.IsVisible Then
                breakWord = breakWord + 10
                pg.Graphics.DrawString(30, breakWord, lblCurrency.Text & "  " & txtCurrency.Text)
            End If

            ' Footers are drawn only after every page exists, so each one knows the page total. lp
            ' becomes a 1-based page number; for example, three pages get footers 1 of 3, 2 of 3
            ' and 3 of 3.
            Dim required = pdfd.Pages.Content.Size


            lp = 0
            While lp < required

                pg = pdfd.Pages.Content(lp)
                '-------> We know that Graphics instance for Page can be accessed via Graphics property of Page object

                lp += 1

                pdfFunctions.StandFooter(text, lp, required, pg, ds.Tables(0).Rows.Count)
                pg.Graphics.Flush()
            End While

            lblPDFfilename.Text = filename & ".pdf"

            ' fullPath is set before writing, so the open actions point at this file even if
            ' generation then fails. FileMode.Create replaces an existing file with the same name,
            ' and the Finally block closes the stream in both cases.
            fullPath = filePath & "\" & filename & ".pdf"
            stream = New System.IO.FileStream(fullPath, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            Try
                pdfd.Generate(stream)
            Finally
                stream.Close()
            End Try

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToGenerateDocument(Title), ex, False)
            b = False
            GoTo ext
        End Try

        Return True
' Reached only through the GoTo in the Catch, with b still False; the success path returned True
' above.
ext:
        Return b

    End Function
    ''' <summary>
    ''' Opens the last generated PDF and shows the launch error, if any, in a message box.
    ''' </summary>
    Private Sub btnPDFOpen_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Try
            Dim Proc As New Process
            Dim ProcStartInfo As New ProcessStartInfo(fullPath)
            Proc.StartInfo = ProcStartInfo
            Proc.Start()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub
#End Region
#Region "addresses"
    ''' <summary>
    ''' The company address table is fetched from the cache only while it is empty, but its
    ''' InvoiceTo index is looked up again on every call. A failure is logged and returns False, so
    ''' btnPDF_Click skips the export.
    ''' </summary>
    Private Function loadCompanyAddress() As Boolean
        Try
            If dtcmpAdr.Rows.Count = 0 Then dtcmpAdr = AttributeCache.CompanyAddresses
            adrCMPInv = Addresses.getIndex(dtcmpAdr, ReportEnums.AddressTypes.InvoiceTo)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Company Address"), ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Reads the account's addresses directly from the database each time, shows the InvoiceTo
    ''' address in txtAddress1, and passes adrTo, which the PDF later uses to choose the address
    ''' row. It depends on m_AccountID and getSourceID, so it must run after loadRecord.
    ''' </summary>
    Private Function loadToAddress() As Boolean
        Try
            dtToAdr = Addresses.loadAddressNoCacheDB(getSourceID(), m_AccountID)
            Addresses.ReadType(txtAddress1, dtToAdr, m_AccountName, True, adrTo, ReportEnums.AddressTypes.InvoiceTo)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "To Address"), ex, False)
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "populate grid"
    Private Sub loadRecord()
        Try

            ' A record ID of 0 is sent to the service as -1.
            If m_RecordID = 0 Then m_RecordID = -1

            Dim chn1 As IAccountsJ = ChannelFactoryAJ.CreateChannel
            Try
                ' The channel is closed after a successful call, or aborted if the call throws;
                ' the exception is then rethrown to the outer Catch, which logs it.
                ds = chn1.rjNoteJrCopyLoad(m_RecordID, getSourceID, My.Settings.UserID, m_UserS)
                CType(chn1, ICommunicationObject).Close()
            Catch
                CType(chn1, ICommunicationObject).Abort()
                Throw
            End Try
            ' Hiding InvoiceID keeps it out of the grid headers while the column stays readable by
            ' the invoice-number link handler.
            ds.Tables(0).Columns("InvoiceID").ColumnMapping = MappingType.Hidden

            ' If the header table is empty, the method stops before any fields or controls change,
            ' so the screen keeps whatever it showed before.
            If ds.Tables(1).Rows.Count = 0 Then Exit Sub
            ' Must run first, because the currency mode, totals and tax codes all use the symbol,
            ' rate and multi-currency flag it sets.
            setInvoiceHeader()
            Dim multiCurrency As Boolean = False

            Dim today As String = Now.ToShortDateString
            For lp As Integer = 0 To ds.Tables(0).Rows.Count - 1
            Next

            setForeignCurrencyDisplayMode()

            setInvoiceTotals()

            setTaxCodes()

            populateGrid()

            lblemailStatus.Text = Strings1.RecordsFound(ds.Tables(0).Rows.Count)

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try

    End Sub
    ''' <summary>
    ''' Builds one space-separated line from table 2. For example, TaxCode "S", TaxRate 0.2, Tax 50,
    ''' rate 1.1 and symbol "$" give "S 20.00%  $55.00  ". These values always use two decimals,
    ''' whatever chkDecimals says, and the text becomes "None" when there are no rows.
    ''' </summary>
    Private Sub setTaxCodes()

        txtTaxCodesStr.Text = ""
        For lp As Integer = 0 To ds.Tables(2).Rows.Count - 1
            txtTaxCodesStr.Text = txtTaxCodesStr.Text + ds.Tables(2).Rows(lp).Item("TaxCode") + " " +
            Convert.ToDecimal(ds.Tables(2).Rows(lp).Item("TaxRate") * 100).ToString("N2") + "%  " +
            m_CurrencySymbol +
            Convert.ToDecimal(ds.Tables(2).Rows(lp).Item("Tax") * m_jrnlConversionRate).ToString("N2") + "  "
        Next

        If txtTaxCodesStr.Text.Length = 0 Then txtTaxCodesStr.Text = "None"

    End Sub
    ''' <summary>
    ''' Reads only the first header row. The journal counts as multi-currency when its CurrencyID
    ''' differs from the application's CurrencyID setting.
    ''' </summary>
    Private Sub setInvoiceHeader()

        m_AccountID = CInt(ds.Tables(1).Rows(0).Item("AccountID"))
        m_NoteNo = CStr(ds.Tables(1).Rows(0).Item("InvoiceNo"))
        m_NoteDate = CDate(ds.Tables(1).Rows(0).Item("DateRaised"))
        m_AccountName = CStr((ds.Tables(1).Rows(0).Item("AccountName")))
        m_CurrencySymbol = CStr(ds.Tables(1).Rows(0).Item("CurrencySymbol"))
        m_jrnlConversionRate = CDec(ds.Tables(1).Rows(0).Item("ConversionRate"))

        m_CurrencyID = CInt(ds.Tables(1).Rows(0).Item("CurrencyID")) 'match journal currency with home currency


        txtNotes.Text = CStr(ds.Tables(1).Rows(0).Item("Notes"))

        If m_CurrencyID <> My.Settings.CurrencyID Then
            m_multiCurrency = True
        Else
            m_multiCurrency = False
        End If
    End Sub
    ''' <summary>
    ''' Each amount is scaled by the journal rate and formatted with strRoundDec; for example, Net
    ''' 100 at rate 1.25 shows "$125.00" with two decimals and "$125.0000" with four.
    ''' </summary>
    Private Sub setInvoiceTotals()
        txtNet.Text = m_CurrencySymbol & Convert.ToDecimal(ds.Tables(1).Rows(0).Item("Net") * m_jrnlConversionRate).ToString(strRoundDec)
        txtTotalTax.Text = m_CurrencySymbol & Convert.ToDecimal(ds.Tables(1).Rows(0).Item("Tax") * m_jrnlConversionRate).ToString(strRoundDec)
        txtTotalInvoiceValue.Text = m_CurrencySymbol & Convert.ToDecimal(ds.Tables(1).Rows(0).Item("Total") * m_jrnlConversionRate).ToString(strRoundDec)
    End Sub
    ''' <summary>
    ''' The currency row is shown only for multi-currency journals, as the symbol and the rate to
    ''' five places, for example "$  @ 1.25000".
    ''' </summary>
    Private Sub setForeignCurrencyDisplayMode()
        If Not m_multiCurrency Then

            lblCurrency.Visibility = Windows.Visibility.Collapsed
            txtCurrency.Visibility = Windows.Visibility.Collapsed

        Else

            lblCurrency.Visibility = Windows.Visibility.Visible
            txtCurrency.Visibility = Windows.Visibility.Visible
            lblCurrency.Visibility = Windows.Visibility.Visible

            txtCurrency.Text = m_CurrencySymbol & "  @ " & m_jrnlConversionRate.ToString("N5")

        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the grid from table 0 each time. Row 1 holds the separator line, row 2 the headers,
    ''' and the data starts at row 4, with four extra auto rows added to make room. Column
    ''' definitions and body cells cover columns 0 to Count-2, so with 7 columns, 6 are defined; the
    ''' final column gets no definition and no body cells.
    ''' </summary>
    Private Sub populateGrid()

        dg1.Children.Clear()
        dg1.ColumnDefinitions.Clear()
        dg1.RowDefinitions.Clear()

        Dim numberofColumns As Integer
        Dim columnoffset As Integer = 2
        Dim firstcolumn As Integer = 0

        For lp As Integer = firstcolumn To ds.Tables(0).Columns.Count - columnoffset
            numberofColumns += 1

            ' Description takes a star width and absorbs the spare space; Notes sizes to its
            ' content but never drops below 100 wide; the other columns size to their content.
            If ds.Tables(0).Columns(lp).ColumnName = "Description" Then
                Dim column As New ColumnDefinition()
                column.Width = New GridLength(1, GridUnitType.Star)
                dg1.ColumnDefinitions.Add(column)
            ElseIf ds.Tables(0).Columns(lp).ColumnName = "Notes" Then
                Dim column As New ColumnDefinition()
                column.Width = New GridLength(1, GridUnitType.Auto)
                column.MinWidth = 100
                dg1.ColumnDefinitions.Add(column)
            Else
                Dim column As New ColumnDefinition()
                column.Width = New GridLength(1, GridUnitType.Auto)
                dg1.ColumnDefinitions.Add(column)
            End If
        Next
        If numberofColumns = 0 Then numberofColumns = 1

        For lp As Integer = 0 To ds.Tables(0).Rows.Count - 1 + 4
            Dim rd As New RowDefinition
            rd.Height = New GridLength(1, GridUnitType.Auto)
            dg1.RowDefinitions.Add(rd)
        Next

        For lp As Integer = 0 To ds.Tables(0).Columns.Count - 1
            ' Headers are placed at the column's own index, with a space inserted in the name by
            ' setMiddleSpace; hidden columns such as InvoiceID get no header.
            If ds.Tables(0).Columns(lp).ColumnMapping <> MappingType.Hidden Then dg1.Children.Add(getColHeaderTextblock(2, lp, Strings2.setMiddleSpace(ds.Tables(0).Columns(lp).ColumnName.ToString), True, ""))
        Next

        If numberofColumns = 0 Then numberofColumns = 1
        Dim line As New System.Windows.Shapes.Rectangle
        line.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        line.Stroke = Brushes.DarkGray
        line.StrokeThickness = 1
        Grid.SetRow(line, 1)
        Grid.SetColumn(line, 0)
        Grid.SetColumnSpan(line, numberofColumns)
        dg1.Children.Add(line)
        setBody(columnoffset, numberofColumns)

    End Sub
    ''' <summary>
    ''' Data rows start at grid row 4. Even rows get a StackPanel background and odd rows a Border,
    ''' both spanning colspan columns, which gives alternating row styles. Each cell's format
    ''' depends on its column name.
    ''' </summary>
    Private Sub setBody(ByVal columnoffset As Integer, ByVal colspan As Integer)

        Dim irow As Integer = 4
        Dim tomorrow As String = Now.AddDays(1).ToShortDateString

        For lp As Integer = 0 To ds.Tables(0).Rows.Count - 1
            If irow Mod 2 = 0 Then
                dg1.Children.Add(RGrid.StackPanel(irow, 0, colspan))
            Else
                dg1.Children.Add(RGrid.Border(irow, 0, colspan))
            End If
            For col As Integer = 0 To ds.Tables(0).Columns.Count - columnoffset
                Select Case ds.Tables(0).Columns(col).ColumnName.ToString
                    Case "InvoiceNo"
                        ' The data row index is passed along so the link can find this row's
                        ' InvoiceID later.
                        dg1.Children.Add(getTextblockInvoiceNoHyperLink(irow, col, CStr(ds.Tables(0).Rows(lp).Item("InvoiceNo")), lp))
                    Case "UnitPrice"
                        ' Unit prices follow the decimal toggle and are right-aligned; quantities
                        ' are centred; every other column is shown left-aligned as its ToString
                        ' text.
                        dg1.Children.Add(RGrid.ContentTextblock(irow, col, Convert.ToDecimal(ds.Tables(0).Rows(lp).Item(col)).ToString(strRoundDec), Windows.HorizontalAlignment.Right, True))
                    Case "Quantity"
                        dg1.Children.Add(RGrid.ContentTextblock(irow, col, CStr(ds.Tables(0).Rows(lp).Item(col)), Windows.HorizontalAlignment.Center, True))
                    Case Else
                        dg1.Children.Add(RGrid.ContentTextblock(irow, col, ds.Tables(0).Rows(lp).Item(col).ToString, Windows.HorizontalAlignment.Left, True))
                End Select
            Next
            irow += 1
        Next

    End Sub
    ''' <summary>
    ''' Creates a blue, link-like TextBlock whose Tag holds the data row index. The Tag stays valid
    ''' because any reload also rebuilds the grid from the new ds.
    ''' </summary>
    Private Function getTextblockInvoiceNoHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBlock
        getTextblockInvoiceNoHyperLink = New TextBlock
        getTextblockInvoiceNoHyperLink.ToolTip = "View invoice details"
        getTextblockInvoiceNoHyperLink.Tag = linkrow
        getTextblockInvoiceNoHyperLink.Foreground = Brushes.Blue
        AddHandler getTextblockInvoiceNoHyperLink.MouseUp, New MouseButtonEventHandler(AddressOf HyperLinkforInvoiceNo_MouseUp)
        AddHandler getTextblockInvoiceNoHyperLink.MouseEnter, New MouseEventHandler(AddressOf TextBlockforHyperLink_MouseEnter)
        AddHandler getTextblockInvoiceNoHyperLink.MouseLeave, New MouseEventHandler(AddressOf TextBlockforHyperLink_MouseLeave)
        getTextblockInvoiceNoHyperLink.Text = Text
        getTextblockInvoiceNoHyperLink.Margin = New Thickness(12, 0, 10, 0)
        getTextblockInvoiceNoHyperLink.HorizontalAlignment = Windows.HorizontalAlignment.Left
        getTextblockInvoiceNoHyperLink.VerticalAlignment = Windows.VerticalAlignment.Center
        Grid.SetRow(getTextblockInvoiceNoHyperLink, row)
        Grid.SetColumn(getTextblockInvoiceNoHyperLink, col)
        Return getTextblockInvoiceNoHyperLink
    End Function
    ''' <summary>
    ''' Looks up InvoiceID in ds by the row index stored in Tag, opens that invoice, and turns the
    ''' link dark red to mark it as visited.
    ''' </summary>
    Private Sub HyperLinkforInvoiceNo_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim tb As TextBlock = CType(e.Source, TextBlock)
        Dim lp As Integer = CInt(tb.Tag)
        KeepAlive = True

        Dim InvoiceID As Integer = CInt(ds.Tables(0).Rows(lp).Item("InvoiceID"))

        loadInvoiceDetails(InvoiceID, m_Ledger)
        tb.Foreground = Brushes.DarkRed

    End Sub
    ''' <summary>
    ''' KeepAlive is set before navigating, so this page keeps its state and skips reloading when
    ''' the user comes back.
    ''' </summary>
    Private Sub loadInvoiceDetails(ByVal InvoiceID As Integer, ByVal Ledger As String)
        Dim frm = New InvoiceCopyPage(InvoiceID, Ledger, 0)
        KeepAlive = True
        Dim nav = NavigationService.GetNavigationService(Me)
        nav.Navigate(frm)
    End Sub
    Private Sub TextBlockforHyperLink_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub TextBlockforHyperLink_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = Nothing
    End Sub
    ''' <summary>
    ''' Column 0 gets a left margin of 12, matching the invoice-number links, so the first header
    ''' lines up with the links below it.
    ''' </summary>
    Private Function getColHeaderTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal alignleft As Boolean, ByVal Tooltip As String) As TextBlock
        getColHeaderTextblock = New TextBlock
        If col = 0 Then
            getColHeaderTextblock.Margin = getMargin(12, 5, 10, 2)
        Else
            getColHeaderTextblock.Margin = getMargin(5, 5, 10, 2)
        End If
        getColHeaderTextblock.Text = Text
        getColHeaderTextblock.ToolTip = Tooltip
        If alignleft = True Then
            getColHeaderTextblock.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Else
            getColHeaderTextblock.HorizontalAlignment = Windows.HorizontalAlignment.Right
        End If
        getColHeaderTextblock.VerticalAlignment = Windows.VerticalAlignment.Center
        getColHeaderTextblock.FontSize = 12
        Grid.SetRow(getColHeaderTextblock, row)
        Grid.SetColumn(getColHeaderTextblock, col)
        Return getColHeaderTextblock
    End Function
    Private Function getMargin(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer) As Thickness
        Return New Thickness With {.Bottom = bottom, .Left = left, .Right = right, .Top = top}
    End Function

#End Region

    ''' <summary>
    ''' Saves the decimal setting and output folder whenever the page unloads, including when the
    ''' user navigates away while KeepAlive is set.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        saveKeys()
    End Sub
    Private Sub saveKeys()

        Try

            ' If the key exists it is written and the method ends; otherwise
            ' Software\Beltevex\<Name & Ledger> is created. Errors are ignored so unloading the
            ' page never fails.
            Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name & m_Ledger, True)
            If key IsNot Nothing Then
                key.SetValue("decimals", chkDecimals.IsChecked.ToString)
                key.SetValue("filepath", filePath)
                key.Close()
                Exit Sub
            End If

            ' CreateSubKey opens each level if it already exists and creates it otherwise, so this
            ' chain builds any missing part of the path. The values written match what Page_Loaded
            ' reads back.
            Dim skey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
            Dim skey2 As Microsoft.Win32.RegistryKey = skey.CreateSubKey("Beltevex")
            Dim skey3 As Microsoft.Win32.RegistryKey = skey2.CreateSubKey(Name & m_Ledger)
            skey3.SetValue("decimals", chkDecimals.IsChecked.ToString)
            skey3.SetValue("filepath", filePath)
            skey3.Close()
            skey2.Close()
            skey.Close()

        Catch
        End Try
    End Sub
End Class
