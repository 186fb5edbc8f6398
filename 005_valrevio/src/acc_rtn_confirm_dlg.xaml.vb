' Confirms and posts a returns note for one account: a credit note when the ledger is "SL", a
' debit note when it is "PL". The caller passes the ledger and net value to the constructor, sets
' AccountID, Lines and the public currency and tax fields, then shows the window. On load it reads
' the saved PDF folder and email choice from the current user's registry, loads tax codes and the
' account's invoice address, computes totals and builds a per-invoice allocation table. Posting
' gets a note number from a service, writes journal, ledger and return-journal entries, then
' renders a PDF and can email it. The folder and email choice are written back to the registry on
' unload, and Option Compare Text makes the ledger tests case-insensitive.
Option Compare Text

Imports System.Drawing
Imports System.Drawing.Printing
Imports System.IO
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Media
Imports Microsoft.Win32
Imports gartara
Imports pelrirex.StringsE
Imports Obmevel

Public Class ReturnNoteConfirmDialog
    ''' <summary>
    ''' The caller fills these public fields before showing the window. m_taxLocCodeID is read by
    ''' loadLocationCodes during load, so setting it later has no effect.
    ''' </summary>
    Public m_AccountName As String
    Public m_currencySymbol As String
    Public m_taxLocCodeID As Integer
    ''' <summary>
    ''' The ledger posting divides the gross total by this rate. When line rows exist, Page_Loaded
    ''' overwrites it with the first row's ConversionRate.
    ''' </summary>
    Public m_ConversionRate As Decimal
    Public m_CurrencyID As Integer

    ''' <summary>
    ''' Row indexes of the invoice address in dtCmpAdr (from) and dtToAdr (to), with -1 meaning not
    ''' found. adrFr is set only by printLoadData, which runs inside preSaveChecks, so it stays -1
    ''' until a save or PDF check has run.
    ''' </summary>
    Private adrFr As Integer = -1
    Private adrTo As Integer = -1
    Private lf As Integer = 0


    ''' <summary>
    ''' dtToAdr holds the account's addresses read from the database. dtCmpAdr is filled from the
    ''' company address cache on first need. dtInv holds one allocation row per invoice, built by
    ''' setUpInvTable1 and passed to postRJJournal.
    ''' </summary>
    Private dtToAdr As New DataTable
    Private dtCmpAdr As New DataTable
    Private dtInv As New DataTable
    ''' <summary>
    ''' Stays "Preview" until posting replaces it with the service-issued number. A PDF made before
    ''' posting is therefore named with "Preview", and dtInv rows built at load carry it as their
    ''' payment reference until posting overwrites them.
    ''' </summary>
    Public m_NoteNo As String = "Preview"
    ''' <summary>
    ''' Set only after postRJJournal reports success, so the caller can tell a posted note from a
    ''' cancelled one.
    ''' </summary>
    Public isSaved As Boolean = False

    Private m_Ledger As String = String.Empty
    ''' <summary>
    ''' filepath is the output folder and fullPath the last generated PDF. Both open handlers report
    ''' "File not found" until SaveAsPDF has written a file.
    ''' </summary>
    Private filepath As String = ""
    Private fullPath As String = ""
    Private tfi As New taxForInvoices

    ''' <summary>
    ''' Net value before tax, seeded by the constructor. It changes when updateNetValue accepts an
    ''' entry, and it is zeroed by clearNote and by a tax-only post.
    ''' </summary>
    Private m_NetValue As Decimal
    Private m_ReturnsNoteLabel1 As String = "Returns Note"

    Private m_AccountID As Integer
    ''' <summary>
    ''' Starts as an empty table so Rows.Count is 0 when Lines is never set. The code reads these
    ''' columns: ItemNumber, Description, Quantity, UnitPrice, InvoiceNo, InvoiceID and
    ''' ConversionRate.
    ''' </summary>
    Private m_dtLines As New DataTable("nodata")

    ''' <summary>
    ''' Must be set before the window loads, because loadToAddr reads it then. btnPost_Click does
    ''' nothing when it is zero or negative.
    ''' </summary>
    Public WriteOnly Property AccountID As Integer
        Set(value As Integer)
            m_AccountID = value
        End Set
    End Property

    Public WriteOnly Property Lines As DataTable
        Set(value As DataTable)
            m_dtLines = value
        End Set
    End Property

    ''' <summary>
    ''' Ledger selects credit or debit behaviour throughout, and initialValue becomes the net value
    ''' used for tax and totals.
    ''' </summary>
    Public Sub New(ByVal Ledger As String, ByVal initialValue As Decimal)
        InitializeComponent()
        m_Ledger = Ledger
        m_NetValue = initialValue

    End Sub

    ''' <summary>
    ''' The steps run in a fixed order. statBarSettings runs first so Title and the note label are
    ''' ready for error text. Tax codes are loaded before linesTotals, and setUpInvTable1 runs last
    ''' because it uses the tax total computed by linesTotals. Any exception is logged rather than
    ''' raised, leaving a partly filled window.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        lf = 1
        ProgressBar1.Visibility = Visibility.Hidden
        statBarSettings()

        Try
            lf = 0
            filepath = ""
            lblInvoiceAdr.Text = CLabels.InvoiceToAddress
            loadLocationCodes()
            loadToAddr()
            Dim id As Microsoft.Win32.RegistryKey
            Dim brdChk As Integer = 0
            ' The key name joins the window Name and the ledger code, so sales and purchase notes
            ' keep separate folder and email settings. It is opened writable; when it is missing,
            ' the defaults below apply.
            id = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" _
                                     & Me.Name & m_Ledger, True)
            If Not id Is Nothing Then
                filepath = id.GetValue("filepath", "")
                ' saveKeys stores the flag as the text "True" or "False", which Convert.ToBoolean
                ' reads back. The default of 0 gives False when the value is absent.
                chkAlwaysEmail.IsChecked = Convert.ToBoolean(id.GetValue("email", 0))
                id.Close()
            End If

            ' With no saved folder, the ledger's default notes folder is used. Any other ledger
            ' code leaves the path empty.
            If filepath.Length = 0 Then
                If m_Ledger = "SL" Then
                    filepath = valrevio.filepaths.CreditNotes
                ElseIf m_Ledger = "PL" Then
                    filepath = valrevio.filepaths.DebitNotes
                End If
            End If
            lblpdfFilepath.Text = filepath
            lf = 1

            linesTotals()
            txtCaptionText.Text = "Preview - Item Records: " & m_dtLines.Rows.Count.ToString
            setUpInvTable1()

            ' When lines came in, the net value is fixed by them, so the field is made read-only.
            ' updateNetValue then ignores edits.
            If m_dtLines.Rows.Count > 0 Then
                m_ConversionRate = m_dtLines.Rows(0)("ConversionRate")
                txtNetValue.IsReadOnly = True
                txtNetValue.Background = System.Windows.Media.Brushes.WhiteSmoke
            End If
            txtNotes.Focus()
        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub

    Private Sub IncremenetProgressBarDelegate()
        ProgressBar1.Value += 1
    End Sub

    ''' <summary>
    ''' The call runs on the UI thread. Invoking at Background priority, which ranks below Render,
    ''' lets pending rendering run first, so the bar visibly advances between the pauses in
    ''' emailUsingProgressBar.
    ''' </summary>
    Private Sub IncrementProgressBar()
        Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, _
           New Action(AddressOf IncremenetProgressBarDelegate))
    End Sub

    ''' <summary>
    ''' Picks the credit or debit label. Any other ledger keeps "Returns Note". The label feeds the
    ''' window title, the PDF heading, the file name and the email.
    ''' </summary>
    Private Sub statBarSettings()
        If m_Ledger = "SL" Then
            m_ReturnsNoteLabel1 = CLabels.CreditNote
        ElseIf m_Ledger = "PL" Then
            m_ReturnsNoteLabel1 = CLabels.DebitNote
        End If
        Me.Title = m_ReturnsNoteLabel1 & " Confirm"
    End Sub

    ''' <summary>
    ''' While Post is still enabled the note has not been posted, so the user must confirm before
    ''' the dialog closes with a True result.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If btnPost.IsEnabled Then
            Dim msg As String
            msg = MsgBox(getNoteType() & " Note not saved. Exit Anyway? ", vbOKCancel, Me.Title)
            If msg = vbCancel Then Exit Sub
        End If
        Me.DialogResult = True
    End Sub

    ''' <summary>
    ''' Returns 2 for the purchase ledger and 3 for the sales ledger. The value is passed as the
    ''' entity type for address lookups and as the source for every posting call.
    ''' </summary>
    Private Function getSourceID() As Integer
        If m_Ledger = "PL" Then
            Return 2
        ElseIf m_Ledger = "SL" Then
            Return 3
        End If
    End Function

    Private Function getEntityType() As String
        Dim etn As String = ""
        If m_Ledger = "PL" Then
            etn = pelrirex.Strings1.EntityHeaderSupplier
        ElseIf m_Ledger = "SL" Then
            etn = pelrirex.Strings1.EntityHeaderCustomer
        End If
        Return etn
    End Function

    Private Function getNoteType() As String
        Dim notN As String = ""
        If m_Ledger = "PL" Then
            notN = "Debit"
        ElseIf m_Ledger = "SL" Then
            notN = "Credit"
        End If
        Return notN
    End Function

#Region "TOTALS"

    ''' <summary>
    ''' Marked handled so the selection change does not bubble to parent elements. No recalculation
    ''' happens on selection.
    ''' </summary>
    Private Sub cmbAddTaxes_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' tfi is set up for the tax location before anything reads its totals. Its dtCodesSetUp table
    ''' feeds the combo box, and chkNoTax_Click empties it. Failures are logged, not thrown, so the
    ''' window still opens with no tax codes.
    ''' </summary>
    Private Sub loadLocationCodes()
        Try
            tfi.initialSetup(m_taxLocCodeID)
            cmbAddTaxes.ItemsSource = tfi.dtCodesSetUp.DefaultView
            lblTotalTax.Text = "Reverse Tax: " & tfi.taxLocationCode
            lblTotalTax.ToolTip = "Tax Location: " & tfi.taxLocationName

            If cmbAddTaxes.Items.Count > 0 Then cmbAddTaxes.SelectedIndex = 0
        Catch ex As Exception
            Dim txt As String = Me.Title & " , Error  - unable to read tax locations "
            ErrorLog.WriteMsg(txt, ex, False)
        End Try
    End Sub
#End Region

#Region "PRINTER"
    ''' <summary>
    ''' Opens the address editor centred on the primary screen. It receives a copy of the account
    ''' addresses, so its edits never change dtToAdr directly. The addresses are reloaded from the
    ''' database only when the editor reports an update.
    ''' </summary>
    Private Sub btnModifyInvoice_MouseUp(ByVal sender As Object, e As MouseButtonEventArgs)
        Dim adrFm As New AddressEditWindow
        adrFm.Top = (SystemParameters.PrimaryScreenHeight - adrFm.Height) / 2
        adrFm.Left = (SystemParameters.PrimaryScreenWidth - adrFm.Width) / 2

        adrFm.AdrIndex = adrTo
        adrFm.m_AccountID = m_AccountID
        adrFm.m_AccountName = m_AccountName
        adrFm.EntityType = getSourceID()
        adrFm.TypeID = 1
        adrFm.dtAddresses = dtToAdr.Copy

        If adrFm.ShowDialog() = True Then
            If adrFm.isUpdated Then
                loadToAddr()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads company addresses from the cache on first use, then finds the company invoice address.
    ''' Returns False after telling the user when none exists; this is the only place adrFr is
    ''' assigned.
    ''' </summary>
    Private Function printLoadData() As Boolean
        If dtCmpAdr.Rows.Count = 0 Then
            dtCmpAdr = AttributeCache.CompanyAddresses
        End If
        adrFr = Addresses.getIndex(dtCmpAdr, ReportEnums.AddressTypes.CompanyInvoices)

        If adrFr = -1 Then
            MessageBox.Show(Addresses.FromAddressNoFound(ReportEnums.AddressTypes.CompanyInvoices), Me.Title, MessageBoxButton.OK)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads the account's addresses without the cache so edits made in the address editor show up.
    ''' It then selects the invoice address and fills the address and contact fields, which are left
    ''' as they were if the read fails.
    ''' </summary>
    Private Function loadToAddr() As Boolean
        Try
            dtToAdr = Addresses.loadAddressNoCacheDB(getSourceID(), m_AccountID)
            adrTo = Addresses.getIndex(dtToAdr, ReportEnums.AddressTypes.CompanyInvoices)
            txtToAdr.Text = Addresses.AddressString(dtToAdr, m_AccountName, adrTo, True)
            Addresses.readContact(txtToeMail, txtToTelNo, txtToContact, dtToAdr, adrTo)
        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Me.Title, "To Address"), ex, False)
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "PRINT"

    ''' <summary>
    ''' Prints only when the user confirms the print dialog. A cancelled dialog still returns True;
    ''' False means an exception was logged.
    ''' </summary>
    Private Function printReturnNote() As Boolean
        Try
            Dim prntDoc As New PrintDocument()
            prntDoc.DocumentName = "Return Note"
            prntDoc.DefaultPageSettings.Landscape = False
            prntDoc.PrinterSettings.Copies = 1
            AddHandler prntDoc.PrintPage, AddressOf ReturnNote_PrintPage
            Dim pd As New System.Windows.Forms.PrintDialog()
            pd.Document = prntDoc
            Dim rslt As System.Windows.Forms.DialogResult = pd.ShowDialog()

            If (rslt = System.Windows.Forms.DialogResult.OK) Then prntDoc.Print()
            Return True
        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToPrint(Me.Title), ex, False)
            Return False
        End Try
    End Function

    Private Sub ReturnNote_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
    End Sub
#End Region

#Region "PDF"

    ''' <summary>
    ''' Opens the folder browser at the current folder when it exists. The chosen folder is saved to
    ''' the registry on unload.
    ''' </summary>
    Private Sub MouseUp_DocumentFilePath(ByVal sender As Object, e As MouseButtonEventArgs)
        Dim fbd As New System.Windows.Forms.FolderBrowserDialog
        If My.Computer.FileSystem.DirectoryExists(filepath) Then
            fbd.SelectedPath = filepath
        End If

        If fbd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            filepath = fbd.SelectedPath
            lblpdfFilepath.Text = filepath
        End If
    End Sub

    ''' <summary>
    ''' Opens the last generated PDF with the program the shell associates with it. Launch failures
    ''' are silently ignored.
    ''' </summary>
    Private Sub MouseUp_HyperLinkPDF(ByVal sender As Object, e As MouseButtonEventArgs)
        If My.Computer.FileSystem.FileExists(fullPath) = False Then
            MessageBox.Show("File not found", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Try
            Dim myProcess As New Process()
            Dim myProcessStartInfo As New ProcessStartInfo(fullPath)
            myProcess.StartInfo = myProcessStartInfo
            myProcess.Start()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Renders the note as a PDF and writes it to the output folder, returning False after logging
    ''' any failure. Company addresses must already be loaded, because the header uses dtCmpAdr with
    ''' adrFr; preSaveChecks guarantees this.
    ''' </summary>
    Private Function SaveAsPDF() As Boolean
        Try
            ' File name pattern is <account>_<label>_<note number>. Before posting the number is
            ' "Preview", so repeated previews overwrite the same file.
            Dim paramTitle As String = Strings2.StandardFileName(m_AccountName) & "_" & m_ReturnsNoteLabel1 & "_" & m_NoteNo


            Dim pdf As New Obmevel.PDF.Document
            pdf.Options.Compress = True
            pdf.Options.Encode = True

            pdf.Info.Title = Me.Title
            pdf.Info.Author = My.Settings.AccountName
            pdf.Info.Creator = My.Settings.AccountName

            Dim headerStyle As New Obmevel.Drawing.Layout.Style()
            headerStyle.Font = New Font("Arial", 14, System.Drawing.FontStyle.Regular)
            headerStyle.Brush = New SolidBrush(System.Drawing.Color.Black)

            Dim headNormal As New Obmevel.Drawing.Layout.Style()
            headNormal.Font = New Font("Arial", 9, System.Drawing.FontStyle.Regular)
            headNormal.Brush = New SolidBrush(System.Drawing.Color.Black)

            Dim headers As New Obmevel.Drawing.Layout.Style()
            headers.Font = New Font("Arial", 7)
            headers.Brush = New SolidBrush(System.Drawing.Color.Black)

            Dim lineItems As New Obmevel.Drawing.Layout.Style()
            lineItems.Font = New Font("Arial", 8)
            lineItems.Brush = New SolidBrush(System.Drawing.Color.Black)

            Dim HeadersItalic As New Obmevel.Drawing.Layout.Style()
            HeadersItalic.Font = New Font("Arial", 7, System.Drawing.FontStyle.Italic)
            HeadersItalic.Brush = New SolidBrush(System.Drawing.Color.Black)

            Dim itemHeads As New Obmevel.Drawing.Layout.Style()
            itemHeads.Font = New Font("Arial", 7, System.Drawing.FontStyle.Bold)
            itemHeads.Brush = New SolidBrush(System.Drawing.Color.Black)

            Dim smFont As New Obmevel.Drawing.Layout.Style()
            smFont.Font = New Font("Arial", 7, System.Drawing.FontStyle.Regular)
            smFont.Brush = New SolidBrush(System.Drawing.Color.Black)

            Dim linesTbl As Obmevel.Drawing.Layout.Table.Table = Nothing
            Dim row As Obmevel.Drawing.Layout.Table.Row = Nothing
            Dim cell As Obmevel.Drawing.Layout.Table.Cell = Nothing
            Dim txt As Obmevel.Drawing.Layout.Text.Text = Nothing

            'Part 1 - Logo and  Heading,  numbers 

            ' create a page
            Dim pdfPage As Obmevel.PDF.Page = pdf.Pages.AddPage()
            ' The header box spans from y 25 to 195. The date line at 180 sits inside its bottom
            ' edge.
            pdfPage.Graphics.Brush = New SolidBrush(System.Drawing.Color.FromArgb(250, 250, 250))
            pdfPage.Graphics.Pen = New System.Drawing.Pen(System.Drawing.Color.Gray)
            pdfPage.Graphics.DrawRoundRect(20, 25, 570, 170, 5, 5, Obmevel.Drawing.PaintMode.Stroke)

            txt = New Obmevel.Drawing.Layout.Text.Text
            txt.Interval = 2
            txt.Style = headerStyle
            txt.AddContent(m_ReturnsNoteLabel1 & vbCr)

            Dim logoWidth As Integer = 0
            Dim bytes As Byte() = AttributeCache.CompanyLogo

            If Not bytes Is Nothing Then
                Dim ms = New MemoryStream(bytes)
                ms.Position = 0
                Dim img = Image.FromStream(ms)
                pdfPage.Graphics.DrawImage(img, 100, 385, 50, img.Width, img.Height, System.Drawing.Color.White)
                logoWidth = img.Width
            End If

            txt.AddContent(vbCr, headNormal)
            txt.AddContent(My.Settings.AccountName & vbCr, headNormal)
            txt.Style = headers
            ' Prints the company invoice address under the company name, so adrFr must be valid.
            txt.AddContent(Addresses.AddressString(dtCmpAdr, "", adrFr, False))
            txt.Width = 570
            txt.Measure(pdfPage.Graphics)
            txt.Left = 30
            txt.Top = 50
            txt.Draw(pdfPage.Graphics)

            pdfPage.Graphics.Font = New Font("Arial", 7)
            pdfPage.Graphics.Brush = New SolidBrush(System.Drawing.Color.Black)
            ' The date is the moment of rendering, shown in the configured display format, not the
            ' date stored by the postings.
            pdfPage.Graphics.DrawString(30, 180, "Date:  " & Now.ToString(settings.getDisplayDateformat) & "         No: " & m_NoteNo)

            ' The second box spans from y 195 to 310 and holds the entity heading with the account
            ' number and the account's invoice address.
            pdfPage.Graphics.DrawRoundRect(20, 195, 570, 115, 5, 5, Obmevel.Drawing.PaintMode.Stroke)

            txt = New Obmevel.Drawing.Layout.Text.Text
            txt.Interval = 2
            txt.Style = headers
            txt.AddContent(getEntityType() & " " & "(" & m_AccountID.ToString & ")", HeadersItalic)
            txt.AddContent(vbCr)
            txt.AddContent(Addresses.AddressString(dtToAdr, m_AccountName.ToString, adrTo, False).Trim, headers)
            txt.AddContent(vbCr)
            txt.AddContent(vbCr)
            txt.Spacings.Bottom = 10
            txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
            txt.Width = 280
            txt.Measure(pdfPage.Graphics)
            txt.Left = 30
            txt.Top = 205
            txt.Draw(pdfPage.Graphics)

            'Part 2 lines table
            Dim bFirstPage As Boolean = True
            ' Rows are added until the table bottom plus a 50-unit margin would pass this limit.
            Dim PageLowerLimit As Single = 745

            Dim bIsEndOfStock As Boolean = False
            Dim aggDescription As Boolean = True
            Dim segmentToAggregate As String = ""
            Dim prevSeg As String = ""


            Dim bNew As Boolean = True
            Dim j As Integer = 0
            Dim sCumulativePos As Integer

            ' Pagination loop. Each pass adds a header row when a new table starts, then one data
            ' row, and re-measures. If the table no longer fits, j is stepped back so the same
            ' line is retried, the row just added is removed, the table is drawn on the current
            ' page, and a new page is started with bNew set.
            If m_dtLines.Rows.Count > 0 Then
                For j = 0 To m_dtLines.Rows.Count - 1
                    If bNew Then
                        linesTbl = New Obmevel.Drawing.Layout.Table.Table()
                        linesTbl.Borders = New Obmevel.Drawing.Layout.Borders(0.5F, System.Drawing.Color.Gray, Drawing2D.DashStyle.Solid)
                        linesTbl.CellPaddings = New Obmevel.Drawing.Layout.Paddings(5)
                        linesTbl.CellBorders = New Obmevel.Drawing.Layout.Borders(0.5F, System.Drawing.Color.Gray, Drawing2D.DashStyle.Solid)
                        linesTbl.Left = 20

                        If bFirstPage Then
                            ' The first table starts at 312.5, just below the address box that
                            ' ends at 310. Tables on later pages start at 50.
                            linesTbl.Top = 200 + 112.5
                            bFirstPage = False
                        Else
                            linesTbl.Top = 50
                        End If

                        row = linesTbl.AddRow()
                        cell = row.AddCell()
                        cell.WidthPercentage = 9
                        cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                        txt = cell.AddText()
                        txt.Style = headers
                        txt.AddContent("ItemNumber")
                        cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Top

                        cell = row.AddCell()
                        cell.WidthPercentage = 15
                        cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                        txt = cell.AddText()
                        txt.Style = headers
                        txt.AddContent("Description")
                        cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Top

                        cell = row.AddCell()
                        cell.WidthPercentage = 5
                        cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                        txt = cell.AddText()
                        txt.Style = headers
                        txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center
                        txt.AddContent("Quantity")
                        cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Top

                        cell = row.AddCell()
                        cell.WidthPercentage = 5
                        cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                        txt = cell.AddText()
                        txt.Style = headers
                        txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right
                        txt.AddContent("UnitPrice")
                        cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Top

                        cell = row.AddCell()
                        cell.WidthPercentage = 8
                        cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                        txt = cell.AddText()
                        txt.Style = headers
                        txt.AddContent("InvoiceNo")
                        cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Top

                        cell = row.AddCell()
                        cell.WidthPercentage = 8
                        cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                        txt = cell.AddText()
                        txt.Style = headers
                        txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right
                        txt.AddContent("Line Total")
                        cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Top

                        bNew = False
                    End If

                    row = linesTbl.AddRow()
                    cell = row.AddCell()
                    cell.WidthPercentage = 9
                    cell.BackColor = System.Drawing.Color.White
                    txt = cell.AddText()
                    txt.Style = headers
                    txt.AddContent(m_dtLines.Rows(j)("ItemNumber"))
                    txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                    cell = row.AddCell()
                    cell.WidthPercentage = 15
                    cell.BackColor = System.Drawing.Color.White
                    txt = cell.AddText()
                    txt.Style = headers
                    txt.AddContent(m_dtLines.Rows(j)("Description"))
                    txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                    cell = row.AddCell()
                    cell.WidthPercentage = 5
                    cell.BackColor = System.Drawing.Color.White
                    txt = cell.AddText()
                    txt.Style = headers
                    txt.AddContent(m_dtLines.Rows(j)("Quantity").ToString)
                    txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center

                    cell = row.AddCell()
                    cell.WidthPercentage = 5
                    cell.BackColor = System.Drawing.Color.White
                    txt = cell.AddText()
                    txt.Style = headers
                    txt.AddContent(Convert.ToDecimal(m_dtLines.Rows(j)("UnitPrice")).ToString("N2"))
                    txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                    cell = row.AddCell()
                    cell.WidthPercentage = 8
                    cell.BackColor = System.Drawing.Color.White
                    txt = cell.AddText()
                    txt.Style = headers
                    txt.AddContent(m_dtLines.Rows(j)("InvoiceNo").ToString)
                    txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center

                    cell = row.AddCell()
                    cell.WidthPercentage = 8
                    cell.BackColor = System.Drawing.Color.White
                    txt = cell.AddText()
                    txt.Style = headers
                    ' Line total is UnitPrice times Quantity. For example, 3 at 12.50 prints
                    ' "37.50" under the N2 format.
                    txt.AddContent(Convert.ToDecimal(m_dtLines.Rows(j)("UnitPrice") * m_dtLines.Rows(j)("Quantity")).ToString("N2"))
                    txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                    ' The cached layout is dropped so the measurement includes the row just added.
                    linesTbl.DropLayout()
                    linesTbl.Width = 570
                    linesTbl.Measure(pdfPage.Graphics)

                    ' Example: a first-page table 400 high gives 312.5 + 400 + 50 = 762.5, which
                    ' is over 745. That row is removed and starts the next page's table instead.
                    If linesTbl.Top + linesTbl.Height + 50 > PageLowerLimit Then
                        j -= 1
                        linesTbl.Rows.Remove(linesTbl.Rows.Size - 1)
                        linesTbl.DropLayout()
                        linesTbl.Width = 570
                        linesTbl.Measure(pdfPage.Graphics)
                        linesTbl.Draw(pdfPage.Graphics)

                        ' Create a new page
                        pdfPage = pdf.Pages.AddPage()
                        bNew = True
                    End If
                Next

                ' Draws the last partial table and records its bottom plus 5 as the running
                ' position for the footer block.
                linesTbl.Draw(pdfPage.Graphics)
                sCumulativePos = CInt(linesTbl.Top + linesTbl.Height + 5) '  set top of table
            Else
                ' Without lines the footer block starts at 320, just under the address box.
                sCumulativePos = 320
            End If

            ' End of lines

            sCumulativePos += 5 ' make sure you have five below the table

            ' The description and totals block needs about 110 units. Example: a table ending at
            ' 650 gives 655 + 5 = 660, and 660 + 110 = 770 > 745, so the block moves to a new page
            ' at 50.
            If sCumulativePos + 110 > PageLowerLimit Then ' convert to distance below bottom margin push down to next page
                pdfPage = pdf.Pages.AddPage()
                sCumulativePos = 50
            End If

            pdfPage.Graphics.Font = New Font("Arial", 8, System.Drawing.FontStyle.Bold)
            pdfPage.Graphics.Brush = New SolidBrush(System.Drawing.Color.Black)
            pdfPage.Graphics.DrawString(25, sCumulativePos, "Description:")

            pdfPage.Graphics.Font = New Font("Arial", 7, System.Drawing.FontStyle.Regular)
            pdfPage.Graphics.DrawString(25, sCumulativePos + 12, txtNotes.Text)

            'mark the lines
            pdfPage.Graphics.Brush = System.Drawing.Brushes.LightGray

            pdfPage.Graphics.DrawLine(25, sCumulativePos + 35, pdfPage.Width - 25, sCumulativePos + 35)

            txt = New Obmevel.Drawing.Layout.Text.Text

            ' Labels column. The matching amounts are drawn in a separate right-aligned block 70
            ' units to its right at the same height.
            txt.Style = headers
            txt.AddContent("SubTotal:")
            txt.AddContent(vbCr)
            txt.AddContent("Reverse Tax:")
            txt.AddContent(vbCr)
            txt.AddContent("Total:", headers)
            txt.AddContent(vbCr)
            txt.Spacings.Bottom = 10
            txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
            txt.Width = 70
            txt.Measure(pdfPage.Graphics)
            txt.Left = pdfPage.Width - 170
            txt.Top = sCumulativePos + 40
            txt.Draw(pdfPage.Graphics)

            txt = New Obmevel.Drawing.Layout.Text.Text
            txt.Interval = 2
            txt.Style = headers
            txt.AddContent(m_currencySymbol & m_NetValue.ToString("N2"))
            txt.AddContent(vbCr)
            ' The tax comes from tfi's current total. The total line reuses the on-screen text, so
            ' the PDF shows whatever the window shows, including a tax-only override.
            txt.AddContent(m_currencySymbol & Convert.ToDecimal(tfi.getTotalTax).ToString("N2"))
            txt.AddContent(vbCr)
            txt.AddContent(txtTotalInvoiceValue.Text, itemHeads)
            txt.AddContent(vbCr)
            txt.Spacings.Bottom = 10
            txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right
            txt.Width = 70
            txt.Measure(pdfPage.Graphics)
            txt.Left = pdfPage.Width - 100
            txt.Top = sCumulativePos + 40
            txt.Draw(pdfPage.Graphics)

            pdfPage.Graphics.Font = New Font("Arial", 7, System.Drawing.FontStyle.Regular)
            pdfPage.Graphics.Brush = New SolidBrush(System.Drawing.Color.Black)

            pdfPage.Graphics.DrawString(25, sCumulativePos + 40, tfi.taxableCodesAsString)

            pdfPage.Graphics.Font = New Font("Arial", 7, System.Drawing.FontStyle.Italic)


            pdfPage.Graphics.Font = New Font("Arial", 7, System.Drawing.FontStyle.Regular)


            ' Stamps a footer on every page, including those added during pagination. lNum is
            ' incremented before the call, so pages are numbered from 1 out of the final page
            ' count. Each page's graphics are then flushed.
            Dim lNum As Integer = 0
            While lNum < pdf.Pages.Content.Size
                pdfPage = pdf.Pages.Content(lNum)
                lNum += 1
                pdfFunctions.StandFooter(txt, lNum, pdf.Pages.Content.Size, pdfPage, -1)
                pdfPage.Graphics.Flush()
            End While

            ' A folder that no longer exists falls back to the ledger default. filepath itself is
            ' updated, so the fallback is also what saveKeys stores.
            If My.Computer.FileSystem.DirectoryExists(filepath) = False Then
                If m_Ledger = "SL" Then
                    filepath = valrevio.filepaths.CreditNotes
                ElseIf m_Ledger = "PL" Then
                    filepath = valrevio.filepaths.DebitNotes
                End If
            End If

            fullPath = filepath & "\" & paramTitle & ".pdf"
            lblPDFfilename.Text = paramTitle & ".pdf"
            ' FileMode.Create replaces any existing file of the same name.
            Using stream As New FileStream(fullPath, FileMode.Create, FileAccess.Write)
                pdf.Generate(stream)
            End Using

        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToGenerateDocument(Me.Title), ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Same behaviour as the PDF hyperlink: it opens the last generated file when it exists and
    ''' ignores launch failures.
    ''' </summary>
    Private Sub btnPDFOpen_Click(sender As Object, e As RoutedEventArgs)

        If My.Computer.FileSystem.FileExists(fullPath) = False Then
            MessageBox.Show("File not found", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Try
            Dim myProcess As New Process()
            Dim myProcessStartInfo As New ProcessStartInfo(fullPath)
            myProcess.StartInfo = myProcessStartInfo
            myProcess.Start()
        Catch
        End Try
    End Sub

#End Region

#Region "EMAIL"
    ''' <summary>
    ''' validateAddresses already checks the address indexes and email addresses through
    ''' eMailSend(False); sending then repeats those checks.
    ''' </summary>
    Private Sub btneMail_Click(sender As Object, e As RoutedEventArgs)
        If validateAddresses() = False Then Exit Sub
        emailUsingProgressBar()
    End Sub

    ''' <summary>
    ''' The bar runs from 0 to 4. Three steps are shown with 200 ms pauses before sending and one
    ''' after. The send runs on the UI thread, so the window is blocked until it returns.
    ''' </summary>
    Private Sub emailUsingProgressBar()
        ProgressBar1.Visibility = Visibility.Visible
        ProgressBar1.IsIndeterminate = False
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = 4
        ProgressBar1.Value = 0

        For i As Integer = 0 To 2
            IncrementProgressBar()
            System.Threading.Thread.Sleep(200)
        Next
        eMailSend(True)
        IncrementProgressBar()
        ProgressBar1.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' With sendDocument False it only checks the address indexes and the two email addresses,
    ''' returning False after a message on failure. With True it also sends fullPath as an
    ''' attachment and shows the returned status text in the caption.
    ''' </summary>
    Private Function eMailSend(ByVal sendDocument As Boolean) As Boolean

        If adrTo = -1 Then
            MessageBox.Show(Addresses.ToAddressNoFound(m_AccountName, ReportEnums.AddressTypes.CompanyInvoices), Me.Title, MessageBoxButton.OK)
            Return False
        End If

        If adrFr = -1 Then
            MessageBox.Show(Addresses.FromAddressNoFound(ReportEnums.AddressTypes.CompanyInvoices), Me.Title, MessageBoxButton.OK)
            Return False
        End If

        If emailer.ValidateEmail(dtCmpAdr.Rows(adrFr)("eMail").ToString, ReportEnums.AddressTypes.CompanyInvoices, dtToAdr.Rows(adrTo)("eMail").ToString, m_AccountName, ReportEnums.AddressTypes.CompanyInvoices) = False Then
            Return False
        End If

        If sendDocument Then txtCaptionText.Text = emailer.SetUpMessageAndSend(fullPath, m_AccountName, dtToAdr.Rows(adrTo)("Contact").ToString, dtToAdr.Rows(adrTo)("eMail").ToString, m_ReturnsNoteLabel1, dtCmpAdr.Rows(adrFr)("Contact").ToString, dtCmpAdr.Rows(adrFr)("eMail").ToString, dtCmpAdr.Rows(adrFr)("TelNo").ToString)
        Return True

    End Function

#End Region

#Region "FUNCTIONS"

    ''' <summary>
    ''' Builds one allocation row per run of consecutive lines that share an InvoiceID, so lines
    ''' must arrive grouped by invoice. Each line adds UnitPrice × Quantity / ConversionRate to its
    ''' row's Applied value. With zero net value or no lines, the table is left as an empty schema,
    ''' which also avoids dividing by zero below.
    ''' </summary>
    Private Sub setUpInvTable1()
        Dim glTf As New glTransactions

        dtInv = glTf.getReturnInvoicePayTableSchemaPlusInvoiceNo()
        If m_NetValue = 0 Then Exit Sub
        If m_dtLines.Rows.Count = 0 Then Exit Sub

        ' Ratio scales net allocations up to gross. Net 100 with tax 20 gives 1.2, so an invoice
        ' whose lines total 50 at rate 1 ends with Applied 60.
        Dim Ratio As Decimal = (m_NetValue + tfi.getTotalTax) / m_NetValue '  ratio of net value plus tax to net value 

        Dim invoiceID As Integer = 0

        For i As Integer = 0 To m_dtLines.Rows.Count - 1

            If m_dtLines.Rows(i)("InvoiceID") <> invoiceID Then
                dtInv = glTf.InvoicePaymentsTablePlusInvoiceNo(dtInv, m_dtLines.Rows(i)("InvoiceID"), m_dtLines.Rows(i)("InvoiceNo"), _
                    CDec((m_dtLines.Rows(i)("UnitPrice") * m_dtLines.Rows(i)("Quantity"))) / CDec(m_dtLines.Rows(i)("ConversionRate")), m_NoteNo, _
                    DocumentEnums.glTrnTypes.ReturnNote, 0, m_CurrencyID, CDec(m_dtLines.Rows(i)("ConversionRate")), 0, True)
                invoiceID = m_dtLines.Rows(i)("InvoiceID")
            Else

                ' A line for the same invoice as the previous one adds its converted amount to the
                ' last row instead of opening a new row.
                dtInv.Rows(dtInv.Rows.Count - 1)("Applied") = dtInv.Rows(dtInv.Rows.Count - 1)("Applied") + (CDec(m_dtLines.Rows(i)("UnitPrice") * m_dtLines.Rows(i)("Quantity")) / CDec(m_dtLines.Rows(i)("ConversionRate")))

            End If
        Next

        'adjust up gross
        For i As Integer = 0 To dtInv.Rows.Count - 1
            dtInv.Rows(i)("Applied") = dtInv.Rows(i)("Applied") * Ratio
        Next

        ' Accepting changes marks the rows unchanged before they are shown and later posted.
        dtInv.AcceptChanges()

        cmbInvoices.ItemsSource = dtInv.DefaultView
        If cmbInvoices.Items.Count > 0 Then cmbInvoices.SelectedIndex = 0
    End Sub
#End Region

#Region "COMBO BOXES AND CHECK BOXES"


    Private Sub cmbInvoices_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)

        e.Handled = True
    End Sub
#End Region

    ''' <summary>
    ''' e.Source is cast to TextBlock, so these hover handlers must only be attached to TextBlock
    ''' elements.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim txtBlk As System.Windows.Controls.TextBlock = e.Source
        txtBlk.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim txtBlk As System.Windows.Controls.TextBlock = e.Source
        txtBlk.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Computes tax on the net value through tfi unless No Tax is ticked. The numeric gross goes in
    ''' the total box's Tag and the formatted text in the box itself. Example: net 100, tax 20,
    ''' symbol "$" gives Tag 120 and text "$120.00". Errors are logged and leave the previous
    ''' figures showing.
    ''' </summary>
    Private Sub linesTotals()
        Dim taxValue As Decimal

        Try

            taxValue = 0

            If chkNoTax.IsChecked <> True Then
                taxValue = tfi.setTaxesNetValue(m_NetValue, 0, m_currencySymbol)
            End If

            txtTotalInvoiceValue.Tag = taxValue + m_NetValue
            txtNetValue.Text = m_NetValue.ToString("N2")

            txtTotalInvoiceValue.Text = m_currencySymbol & Convert.ToDecimal(txtTotalInvoiceValue.Tag).ToString("N2")

            lblTotalTax.ToolTip = "Total Tax " & m_currencySymbol & taxValue.ToString("N2")

            If cmbAddTaxes.Items.Count > 0 Then cmbAddTaxes.SelectedIndex = 0

        Catch ex As Exception
            Dim txt As String = Me.Title & ",  Error - unable to get lines totals."
            ErrorLog.WriteMsg(txt, ex, False)
        End Try
    End Sub

#Region "VALUE"
    ''' <summary>
    ''' Enter commits the typed net value; leaving the box with the mouse does the same.
    ''' </summary>
    Private Sub txtNetValue_KeyDown(sender As Object, e As KeyEventArgs)
        If (e.Key = Key.Enter) Or (e.Key = Key.Enter) Or (e.Key = Key.Enter) Then
            updateNetValue()
        End If
    End Sub

    Private Sub txtNetValue_MouseLeave(sender As Object, e As MouseEventArgs)
        updateNetValue()
    End Sub

    ''' <summary>
    ''' Ignored when lines fixed the value. A valid decimal replaces the net value, is shown with
    ''' the currency symbol and triggers a full recompute of tax and totals. Anything else keeps the
    ''' old value and highlights the box yellow.
    ''' </summary>
    Private Sub updateNetValue()
        If txtNetValue.IsReadOnly Then Exit Sub
        txtNetValue.Background = System.Windows.Media.Brushes.White

        Dim tmp As Decimal

        If mireto.verifyDecimal.valid(txtNetValue.Text, tmp) Then
            m_NetValue = tmp

            txtNetValue.Text = m_currencySymbol & m_NetValue.ToString("N2")
            linesTotals()
            btnPost.Focus()
        Else
            txtNetValue.ToolTip = "Entry must be a value"
            txtNetValue.Background = System.Windows.Media.Brushes.Yellow
        End If

    End Sub

    ''' <summary>
    ''' Shows the plain figure without the currency symbol when the pointer enters, ready for
    ''' editing.
    ''' </summary>
    Private Sub MouseEnter_CurrencySymbol(sender As Object, e As MouseEventArgs)
        txtNetValue.Text = m_NetValue.ToString("N2")

    End Sub
#End Region

#Region "BUTTONS"
    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs)
        clearNote()
    End Sub

#End Region

    ''' <summary>
    ''' No Tax and Tax Only exclude each other. Ticking No Tax empties tfi's tax code table and
    ''' copies the net text into the total. Unticking does not reload the codes, which is why Tax
    ''' Only warns when none remain.
    ''' </summary>
    Private Sub chkNoTax_Click(sender As Object, e As RoutedEventArgs)
        If chkNoTax.IsChecked = True Then chkTaxOnly.IsChecked = False
        tfi.dtCodesSetUp.Clear()
        txtTotalInvoiceValue.Text = txtNetValue.Text
    End Sub

    Private Sub chkTaxOnly_Click(sender As Object, e As RoutedEventArgs)
        If chkTaxOnly.IsChecked = True Then
            chkNoTax.IsChecked = False
            If tfi.dtCodesSetUp.Rows.Count = 0 Then
                MessageBox.Show("No tax codes found - a page refresh may be required", "Tax Settings", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets the note for re-entry. The net value becomes 0, so preSaveChecks blocks posting until
    ''' a positive value is entered again. Post is re-enabled and totals are recomputed.
    ''' </summary>
    Private Sub clearNote()
        txtNotes.Background = System.Windows.Media.Brushes.White
        txtNetValue.Background = System.Windows.Media.Brushes.White
        txtNotes.Text = ""
        txtNotes.IsReadOnly = False
        m_NetValue = 0

        btnPost.IsEnabled = True
        txtCaptionText.Text = pelrirex.Strings1.StatusPreview
        chkNoTax.IsChecked = False
        chkNoTax.IsChecked = False

        lblNoteReference.Text = pelrirex.Strings1.StatusPreview
        linesTotals()
    End Sub

    ''' <summary>
    ''' Descriptions are capped at 140 characters. Truncating re-raises this event, which recounts
    ''' at exactly 140; neither branch runs then, so the yellow warning stays until the text is
    ''' shortened.
    ''' </summary>
    Private Sub txtNotes_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        lblNotesText.Text = "Description (Characters " & txtNotes.Text.Length.ToString & "  Remaining " & (140 - txtNotes.Text.Length).ToString & ")"

        If txtNotes.Text.Length.ToString > 140 Then
            txtNotes.ToolTip = "Too many characters"
            txtNotes.Background = System.Windows.Media.Brushes.Yellow
            txtNotes.Text = txtNotes.Text.Substring(0, 140)
            txtNotes.SelectionStart = 140
        ElseIf txtNotes.Text.Length.ToString < 140 Then
            txtNotes.ToolTip = ""
            txtNotes.Background = System.Windows.Media.Brushes.White
        End If

    End Sub

#Region "POST NOTE"

    ''' <summary>
    ''' Builds a preview PDF after the same checks as posting. m_NoteNo is still "Preview" unless a
    ''' post has already succeeded.
    ''' </summary>
    Private Sub btnPDF_Click(sender As Object, e As RoutedEventArgs)
        If preSaveChecks() = False Then Exit Sub
        If validateAddresses() = False Then Exit Sub

        SaveAsPDF()
    End Sub

    ''' <summary>
    ''' Requires a description and a positive net value, and recomputes totals unless Tax Only is
    ''' ticked. printLoadData then sets adrFr, so the company address is available only after this
    ''' check passes.
    ''' </summary>
    Private Function preSaveChecks() As Boolean
        txtNotes.Background = System.Windows.Media.Brushes.White
        txtNetValue.Background = System.Windows.Media.Brushes.White

        If txtNotes.Text = "" Then
            txtNotes.ToolTip = "Description must be provided"
            txtNotes.Background = System.Windows.Media.Brushes.Yellow
            Return False
        End If

        If m_NetValue <= 0 Then
            txtNetValue.ToolTip = "Entry must be a value"
            txtNetValue.Background = System.Windows.Media.Brushes.Yellow
            Return False
        End If

        If chkTaxOnly.IsChecked = False Then linesTotals()

        If printLoadData() = False Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Posting order: note number, optional tax-only adjustment, journal post, ledger post,
    ''' return-journal post with invoice allocations, then PDF, document log and optional email. A
    ''' failure at any step stops the remaining ones, and exceptions, including those from
    ''' getNoteID, are logged by the catch below.
    ''' </summary>
    Private Sub btnPost_Click(sender As Object, e As RoutedEventArgs)

        If m_AccountID <= 0 Then Exit Sub
        If preSaveChecks() = False Then Exit Sub

        Try
            If validateAddresses() = False Then Exit Sub

            m_NoteNo = getNoteID()
            If m_NoteNo = "" Then
                MessageBox.Show("Unable to get Note Number", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If

            Me.Cursor = Cursors.Wait

            lblNoteReference.Text = m_NoteNo

            ' Tax Only zeroes the net value so only the tax is posted, and the displayed total
            ' becomes the tax amount.
            If chkTaxOnly.IsChecked = True Then
                m_NetValue = 0
                txtNetValue.Text = m_currencySymbol & m_NetValue.ToString("N2")
                lblNoteReference.Text = m_NoteNo

                txtTotalInvoiceValue.Tag = Convert.ToDecimal(tfi.getTotalTax)
                txtTotalInvoiceValue.Text = m_currencySymbol & Convert.ToDecimal(tfi.getTotalTax).ToString("N2")
            End If

            Dim glTf As New glTransactions

            If glTf.addJournalPostReturns(m_AccountID, m_NoteNo, m_NetValue, tfi.getTotalTax, 0, txtNotes.Text, m_CurrencyID, m_ConversionRate, getSourceID) = False Then
                Exit Sub
            End If

            ' The gross is posted in the note currency and divided by the conversion rate.
            ' Example: net 100, tax 20, rate 1.25 posts 120 and 96.
            Dim newTotal As Decimal = m_NetValue + tfi.getTotalTax
            If glTf.addLedgerPostExt(m_AccountID, newTotal, newTotal / m_ConversionRate, m_ReturnsNoteLabel1 & " " & m_NoteNo, getNoteType, DocumentEnums.glTrnTypes.ReturnNote, getSourceID, newTotal, m_ConversionRate) = False Then
                Exit Sub
            End If


            Dim invTbl As DataTable = tfi.getJournalTable(getTaxSourceSourceID, m_CurrencyID, m_ConversionRate, False)
            ' The allocation rows were built while the number was "Preview", so each one is
            ' stamped with the issued note number before posting.
            For i As Integer = 0 To dtInv.Rows.Count - 1
                dtInv.Rows(i)("PayRef") = m_NoteNo
            Next

            dtInv.AcceptChanges()

            ' Result codes: 1 means user validation failed, other values below 99 mean the server
            ' rejected the transaction, and 99 or above is success.
            Dim out As Integer = glTf.postRJJournal(m_dtLines, invTbl, dtInv, Now, getSourceID, m_AccountID)

            Me.Cursor = Cursors.Arrow

            If out = 1 Then
                txtCaptionText.Text = pelrirex.Strings1.UserValidateFailed
                Exit Sub
            ElseIf out < 99 Then
                txtCaptionText.Text = TrnFailedAtServer()
                Exit Sub
            End If

            ' Disabling Post marks the note as posted, so closing no longer asks for confirmation.
            btnPost.IsEnabled = False
            txtCaptionText.Text = pelrirex.Strings1.TransactionSaved
            isSaved = True

            ' The PDF is rendered after posting so it carries the real note number. The document
            ' log entry is written only when the file was produced.
            If Not SaveAsPDF() Then Exit Sub
            UpdateFunctions.UpdateDocumentsLog(lblPDFfilename.Text, filepath, getDocType, getSourceID, m_AccountID)

            If chkAlwaysEmail.IsChecked Then emailUsingProgressBar()
            btnOK.Focus()

        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToSaveTransaction(Title), ex, False)
        Finally
            Me.Cursor = Cursors.Arrow
        End Try
    End Sub

    ''' <summary>
    ''' Maps the ledger to its document type for the document log; other ledgers return Nothing,
    ''' which converts to 0.
    ''' </summary>
    Private Function getDocType() As Integer
        If m_Ledger = "SL" Then
            Return DocumentEnums.DocumentTypes.CreditNote
        ElseIf m_Ledger = "PL" Then
            Return DocumentEnums.DocumentTypes.DebitNote
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps the ledger to the tax source used when building the tax journal table; other ledgers
    ''' return Nothing, i.e. 0.
    ''' </summary>
    Private Function getTaxSourceSourceID() As Integer
        If m_Ledger = "SL" Then
            Return DocumentEnums.TaxSource.SalesCreditNote
        ElseIf m_Ledger = "PL" Then
            Return DocumentEnums.TaxSource.PurchaseDebitNote
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Fetches the next note number over a service channel. The channel is closed after a
    ''' successful call and aborted on failure, then the exception is rethrown to the caller's
    ''' handler.
    ''' </summary>
    Private Function getNoteID() As String
        Dim noteNo As String
        Dim proxy As IAccountsJ = ChannelFactoryAJ.CreateChannel()
        Try
            noteNo = proxy.rjgetreturnID(m_Ledger, My.Settings.AccountID, My.Settings.UserID, m_UserS)
            CType(proxy, System.ServiceModel.Channels.IChannel).Close()
        Catch
            CType(proxy, System.ServiceModel.Channels.IChannel).Abort()
            Throw
        End Try
        Return noteNo
    End Function

    ''' <summary>
    ''' Both address indexes must be valid and eMailSend(False) must accept both email addresses.
    ''' PDF creation and posting therefore need valid email addresses even when nothing is emailed.
    ''' </summary>
    Private Function validateAddresses() As Boolean
        If adrFr = -1 Then
            MessageBox.Show(Addresses.FromAddressNoFound(ReportEnums.AddressTypes.CompanyInvoices), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        If adrTo = -1 Then
            MessageBox.Show(Addresses.ToAddressNoFound(m_AccountName, ReportEnums.AddressTypes.CompanyInvoices), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        Return eMailSend(False)
    End Function
#End Region

#Region "KEY SAVE"
    ''' <summary>
    ''' Saves the output folder and email choice whenever the window unloads, whether or not a note
    ''' was posted.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        saveKeys()
    End Sub

    ''' <summary>
    ''' Creates Software\Beltevex\&lt;name+ledger&gt; when missing. Registry errors are ignored so
    ''' closing the window never fails on them.
    ''' </summary>
    Private Sub saveKeys()
        Try
            Dim id As Microsoft.Win32.RegistryKey
            id = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_Ledger, True)
            If Not id Is Nothing Then
                id.SetValue("filepath", filepath)
                ' The nullable check state is stored as its text, "True" or "False", which
                ' Page_Loaded converts back with Convert.ToBoolean.
                id.SetValue("email", chkAlwaysEmail.IsChecked.ToString)
                id.Close()
            Else
                Dim sk, sk1 As Microsoft.Win32.RegistryKey
                sk = Registry.CurrentUser.OpenSubKey("Software", True)
                sk1 = sk.CreateSubKey("Beltevex")
                Dim sk2 As Microsoft.Win32.RegistryKey
                sk2 = sk1.CreateSubKey(Me.Name & m_Ledger)
                sk2.SetValue("filepath", filepath)
                sk2.SetValue("email", chkAlwaysEmail.IsChecked.ToString)
                sk2.Close()
                sk1.Close()
                sk.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region
End Class
