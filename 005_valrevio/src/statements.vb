' Produces account statements and outstanding-invoice listings for one account on either the sales
' or the purchase ledger, writes them as PDF files and emails them. A caller sets the ledger code
' and calls validateAddresses to find the sender and recipient address rows. It then fills the
' shared m_dtRecords table through loadStatement or getOsInvoices and renders it with PDFStatement
' or PDFinvoices, which store the written file path for eMailSend. The render methods check the
' address indexes left by validateAddresses and return "document failed" instead of a path when
' either is missing or any step throws. Option Compare Text makes the "PL" and "SL" comparisons
' case-insensitive, so "sl" selects the sales branches too.
Option Compare Text

Imports gartara
Imports System.ServiceModel
Imports System.Drawing
Imports pelrirex.Strings1
Imports pelrirex.StringsE
Imports mireto.Functions2
Imports pelrirex


Public Class statements

    ''' <summary>
    ''' Row index of the general company address inside dtCmpAdr; -1 means none was found, and both
    ''' render methods then return "document failed" before drawing anything.
    ''' </summary>
    Dim adrFr As Integer = -1
    ''' <summary>
    ''' Row index of the general address inside dtToAdr for the current account, with the same -1
    ''' meaning; eMailSend reads the recipient contact and email from this row.
    ''' </summary>
    Dim adrTo As Integer = -1
    Dim dtToAdr As New DataTable
    ''' <summary>
    ''' Company addresses, read from AttributeCache only while this table has no rows; resetAll does
    ''' not clear it, so one instance keeps the first loaded set.
    ''' </summary>
    Dim dtCmpAdr As New DataTable
    Dim m_Ledger As String = String.Empty
    ''' <summary>
    ''' Rows for the current document, replaced by loadStatement or getOsInvoices and read by both
    ''' render methods and setInvoicesCaptionText; each render method reads the columns its matching
    ''' loader provides.
    ''' </summary>
    Dim m_dtRecords As New DataTable
    ''' <summary>
    ''' Sum of the Remaining column, written only by setInvoicesCaptionText.
    ''' </summary>
    Public returnTotalInvoicesRemaining As Decimal
    ''' <summary>
    ''' Result of the last email check in validateAddresses; loadToAddress sets it back to False
    ''' before each lookup.
    ''' </summary>
    Public m_AddressesValidated As Boolean = False
    ''' <summary>
    ''' Path of the last generated PDF, set by the render methods and used by eMailSend as the file
    ''' to send.
    ''' </summary>
    Dim fullPath As String = ""
    ''' <summary>
    ''' Document title, set by validateAddresses from the statement name and used as the PDF title,
    ''' the page heading, part of the file name and an argument to the emailer.
    ''' </summary>
    Public docName As String = ""


    ''' <summary>
    ''' Stores the ledger code; "PL" selects purchases and "SL" sales in every ledger-dependent
    ''' branch, and any other value matches neither.
    ''' </summary>
    Public Sub setLedger(ByVal Ledger As String)

        m_Ledger = Ledger

    End Sub
    ''' <summary>
    ''' Clears per-document state before the next account; dtCmpAdr and m_dtRecords are left as they
    ''' are.
    ''' </summary>
    Public Sub resetAll()

        fullPath = ""
        docName = ""
        m_AddressesValidated = False
        adrFr = -1
        adrTo = -1
        dtToAdr.Clear()

    End Sub
    ''' <summary>
    ''' Maps the ledger code to the report source; for any other code the Integer keeps its default
    ''' of 0 and neither branch is taken.
    ''' </summary>
    Private Function getSourceID() As Integer

        Dim sourceID As Integer

        If m_Ledger = "PL" Then
            sourceID = ReportEnums.Source.Purchases
        ElseIf m_Ledger = "SL" Then
            sourceID = ReportEnums.Source.Sales
        End If

        Return sourceID
    End Function

    ''' <summary>
    ''' Returns the supplier or customer heading for the ledger, or an empty string when the code is
    ''' neither, which leaves only the bracketed account number in the entity block.
    ''' </summary>
    Private Function getEntityType() As String
        Dim EntityType = ""

        If m_Ledger = "PL" Then
            EntityType = EntityHeaderSupplier()
        ElseIf m_Ledger = "SL" Then
            EntityType = EntityHeaderCustomer()
        End If

        Return EntityType
    End Function
    ''' <summary>
    ''' Loads both addresses before checking either. Each failure shows an information box titled
    ''' with the statement name and returns False; success returns the combined email check, also
    ''' stored in m_AddressesValidated. Call it before rendering or emailing, because it sets
    ''' docName and the row indexes those methods use.
    ''' </summary>
    Public Function validateAddresses(ByVal StatementName As String, ByVal accountName As String, ByVal AccountID As Integer) As Boolean


        docName = StatementName

        'LOAD TO/FROM ADDRESSES
        loadCompanyAddress()
        loadToAddress(AccountID)

        'VALIDATE
        If adrFr = -1 Then
            ' Only the first missing address is reported; the account check below runs only once
            ' the company address exists.
            System.Windows.MessageBox.Show(Addresses.FromAddressNoFound(ReportEnums.AddressTypes.General), StatementName, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
            Return False
        End If
        If adrTo = -1 Then
            System.Windows.MessageBox.Show(Addresses.ToAddressNoFound(accountName, ReportEnums.AddressTypes.General), StatementName, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
            Return False
        End If

        'VALIDATE EMAIL
        Me.m_AddressesValidated = emailer.ValidateEmail(dtCmpAdr.Rows(adrFr)("eMail"), ReportEnums.AddressTypes.General, dtToAdr.Rows(adrTo)("eMail"), accountName, ReportEnums.AddressTypes.General)
        ' Both email values come from the rows selected by the indexes just checked, so they are
        ' never read with index -1.
        Return m_AddressesValidated

    End Function
    ''' <summary>
    ''' Reuses the already loaded company table but still recomputes adrFr from it on every call.
    ''' </summary>
    Private Sub loadCompanyAddress()

        'ONLY CHECK THE CACHE ONCE IN CASE USER WANTS TO CHANGE IT 
        If dtCmpAdr.Rows.Count = 0 Then
            dtCmpAdr = AttributeCache.CompanyAddresses
        End If
        adrFr = Addresses.getIndex(dtCmpAdr, ReportEnums.AddressTypes.General)


    End Sub
    ''' <summary>
    ''' Re-reads the account's addresses on every call, using getSourceID to choose sales or
    ''' purchase records. adrTo and the validation flag are reset first, so if the load throws they
    ''' stay at -1 and False.
    ''' </summary>
    Private Sub loadToAddress(ByVal AccountID As Integer)

        m_AddressesValidated = False
        adrTo = -1
        dtToAdr = Addresses.loadAddressNoCacheDB(getSourceID, AccountID)
        adrTo = Addresses.getIndex(dtToAdr, ReportEnums.AddressTypes.General)
    End Sub

    ''' <summary>
    ''' Draws the header boxes, company block and account block, then pages the statement rows of
    ''' m_dtRecords into a six-column table and ends with the closing balance and, for sales, the
    ''' configured terms text. Each page gets a footer once the page count is known, and the file is
    ''' written under filepath. Returns the full path, or "document failed" when addresses were not
    ''' validated or any step throws, the error being logged in that case.
    ''' </summary>
    Public Function PDFStatement(ByVal fromDate As Date, _
                                 ByVal tillDate As Date, _
                                 ByVal filepath As String, _
                                 ByVal AccountID As Integer, _
                                 ByVal AccountName As String, _
                                 ByVal CurrencySymbol As String) As String

        Dim document As Obmevel.PDF.Document

        Dim StyleHeader As Obmevel.Drawing.Layout.Style
        Dim StyleText As Obmevel.Drawing.Layout.Style
        Dim StyleColHead As Obmevel.Drawing.Layout.Style
        Dim cell As Obmevel.Drawing.Layout.Table.Cell
        Dim nPages As Integer
        Dim StyleHeader14 As Obmevel.Drawing.Layout.Style
        Dim docNameD As String
        Dim firstPage As Boolean
        Dim StyleInvoice As Obmevel.Drawing.Layout.Style
        Dim firstRow As Boolean = True
        Dim i As Integer
        Dim co As Obmevel.PDF.Page
        Dim gd As Byte()
        Dim gf As System.IO.FileStream
        Dim tableGrid As Obmevel.Drawing.Layout.Table.Table
        Dim Rw As Obmevel.Drawing.Layout.Table.Row
        Dim Text As Obmevel.Drawing.Layout.Text.Text

        Dim StyleRegular7 As Obmevel.Drawing.Layout.Style
        Dim linesStart As Integer
        Dim splitPos As Single
        Dim bottomNoLines As Single

        Dim pos As Integer
        Dim ms As System.IO.MemoryStream
        Dim img As System.Drawing.Image


        Try


            'VALIDATE THE ADDRESS AND THE EMAIL ADDRESS BEFORE WE START BUILDING THE DOCUMENT AS EMPTY DOCUMENTS ARE CREATED IF WE DONT VALIDATE FIRST.
            If adrFr = -1 Then Return "document failed"
            If adrTo = -1 Then Return "document failed"

            'CREATE THE FULL FILE NAME
            docNameD = StandardFileName(AccountName) & "_" & AccountID.ToString & "_" & StandardFileName(Me.docName) & "_" & StripWhiteSpace(Now.ToString("d MMM yyyy"))


            'CREATE THE DOCUMENT STYLE AND PROPERTIES
            document = New Obmevel.PDF.Document
            document.Options.Compress = True
            document.Options.Encode = True
            document.Info.Title = docName
            document.Info.Author = My.Settings.AccountName
            document.Info.Creator = My.Settings.AccountName
            StyleHeader = New Obmevel.Drawing.Layout.Style
            StyleHeader.Font = New Font("Arial", 14, FontStyle.Regular)
            StyleHeader.Brush = New SolidBrush(Color.Black)

            StyleHeader14 = New Obmevel.Drawing.Layout.Style
            StyleHeader14.Font = New Font("Arial", 9, FontStyle.Regular)
            StyleHeader14.Brush = New SolidBrush(Color.Black)

            StyleText = New Obmevel.Drawing.Layout.Style
            StyleText.Font = New Font("Arial", 7.0F)
            StyleText.Brush = New SolidBrush(Color.Black)
            StyleInvoice = New Obmevel.Drawing.Layout.Style
            StyleInvoice.Font = New Font("Arial", 7.0F, FontStyle.Italic)
            StyleInvoice.Brush = New SolidBrush(Color.Black)
            StyleColHead = New Obmevel.Drawing.Layout.Style
            StyleColHead.Font = New Font("Arial", 8.0F)
            StyleColHead.Brush = New SolidBrush(Color.Black)
            StyleRegular7 = New Obmevel.Drawing.Layout.Style
            StyleRegular7.Font = New Font("Arial", 7.0F, FontStyle.Regular)
            StyleRegular7.Brush = New SolidBrush(Color.Black)

            tableGrid = Nothing
            Rw = Nothing
            cell = Nothing
            Text = Nothing

            'DRAW LAYOUT     
            co = document.Pages.AddPage()
            ' This fill and pen draw both rounded boxes; the brush is switched to black later
            ' before the date lines are written.
            co.Graphics.Brush = New SolidBrush(Color.FromArgb(250, 250, 250))
            co.Graphics.Pen = New Pen(Color.Gray)
            ' The first rounded box runs from y 25 to 195 and the second, drawn below, from 195 to
            ' 310, which is why the first page's table starts at 312.5.
            co.Graphics.DrawRoundRect(20, 25, 570, 170, 5, 5)

            '1.  DRAW THE DOCUMENT HEADER AND LOGO
            Text = New Obmevel.Drawing.Layout.Text.Text
            ' One text object collects title, account name and company address so they are
            ' measured and drawn as a single block at (30, 45) inside the first box.
            Text.Interval = 2
            Text.AddContent(vbCr, StyleText)
            Text.AddContent(docName & vbCr, StyleHeader)


            ' The logo is optional; the stream and image stay in locals so the Finally block
            ' disposes them even after an error.
            gd = AttributeCache.CompanyLogo
            If Not gd Is Nothing Then
                ms = New System.IO.MemoryStream(gd) : ms.Position = 0
                img = System.Drawing.Bitmap.FromStream(ms)
                co.Graphics.DrawImage(img, 100, 385, 45, img.Width, img.Height)
            End If

            Text.AddContent(vbCr, StyleHeader14)
            Text.AddContent(My.Settings.AccountName & vbCr, StyleHeader14)


            '2.  DRAW THE COMPANY ADDRESS
            Text.Style = StyleText
            Text.AddContent(Addresses.AddressString(dtCmpAdr, "", adrFr, False).Trim & vbCr)

            Text.Width = 570
            Text.Measure(co.Graphics)
            Text.Spacings.Bottom = 10
            Text.Left = 30
            Text.Top = 45
            Text.Draw(co.Graphics)
            co.Graphics.Font = New Font("Arial", 7.0F)
            co.Graphics.Brush = New SolidBrush(Color.Black)
            ' Period and statement dates share one line at y 180, near the bottom of the first
            ' box, both in the display format from settings.
            co.Graphics.DrawString(30, 180, "Statement Interval:  " & fromDate.ToString(settings.getDisplayDateformat) & " to " & tillDate.ToString(settings.getDisplayDateformat))
            co.Graphics.DrawString(390, 180, "Statement Date:  " & Now.ToString(settings.getDisplayDateformat))
            co.Graphics.DrawRoundRect(20, 195, 570, 115, 5, 5)

            '3.  DRAW THE ENTITY ADDRESS
            Text = New Obmevel.Drawing.Layout.Text.Text
            Text.Interval = 2
            Text.Style = StyleText
            ' The entity block, heading plus account number followed by the account address, fills
            ' the left 280 of the second box starting at y 205.
            Text.AddContent(getEntityType() & " (" & AccountID.ToString & ")", StyleInvoice)
            Text.AddContent(vbCr)
            Text.AddContent(Addresses.AddressString(Me.dtToAdr, AccountName, Me.adrTo, False), StyleText)
            Text.AddContent(vbCr)
            'Find the height.  Draw and set the top margin.
            Text.Spacings.Bottom = 10
            Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
            Text.Width = 280
            Text.Measure(co.Graphics)
            Text.Left = 30
            Text.Top = 205
            Text.Draw(co.Graphics)

            'SET THE FIRST PAGE
            firstPage = True

            'INSERT TABLE HEADER AND THEN THE TABLE 
            splitPos = co.Height
            ' splitPos, set from the page height just above, is the limit checked after each row:
            ' a table whose bottom plus a 50 margin passes it is cut and continued on a new page.
            firstRow = True
            i = 0

            ' Each pass adds one record row. With no records the loop never runs, tableGrid stays
            ' Nothing, its Draw after the loop throws, and the method returns "document failed";
            ' loadStatement normally inserts a brought-forward row, so this happens only when its
            ' load failed.
            For i = 0 To Me.m_dtRecords.Rows.Count - 1

                'HEADER
                If firstRow Then
                    ' A fresh table is started for the first row and after every page break, so
                    ' each page gets its own table and repeated header row.
                    tableGrid = New Obmevel.Drawing.Layout.Table.Table
                    tableGrid.Borders = New Obmevel.Drawing.Layout.Borders(0.5, Color.Gray, Drawing2D.DashStyle.Solid)
                    tableGrid.CellPaddings = New Obmevel.Drawing.Layout.Paddings(5)
                    tableGrid.CellBorders = New Obmevel.Drawing.Layout.Borders(0.5, Color.Gray, Drawing2D.DashStyle.Solid)
                    tableGrid.Left = 20

                    'HEADER
                    If firstPage Then
                        ' Only the first table sits below the address boxes; continuation tables
                        ' start at 50, under the continuation header.
                        tableGrid.Top = 312.5
                        firstPage = False
                    Else
                        tableGrid.Top = 50
                    End If

                    Rw = tableGrid.AddRow

                    ' The data cells below repeat the same six percentages (8, 4, 20, 7, 7, 8), so
                    ' a width change to one column needs both places updated.
                    cell = Rw.AddCell
                    cell.WidthPercentage = 8
                    cell.BackColor = Color.FromArgb(250, 250, 250)
                    Text = cell.AddText
                    Text.Style = StyleText
                    Text.AddContent("Date")
                    cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    cell = Rw.AddCell
                    cell.WidthPercentage = 4
                    cell.BackColor = Color.FromArgb(250, 250, 250)
                    Text = cell.AddText
                    Text.Style = StyleText
                    Text.AddContent("Type")
                    cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    cell = Rw.AddCell
                    cell.WidthPercentage = 20
                    cell.BackColor = Color.FromArgb(250, 250, 250)
                    Text = cell.AddText
                    Text.Style = StyleText
                    Text.AddContent("Description")
                    cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    cell = Rw.AddCell
                    cell.WidthPercentage = 7
                    cell.BackColor = Color.FromArgb(250, 250, 250)
                    Text = cell.AddText
                    Text.Style = StyleText
                    Text.AddContent("Debit")
                    cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                    cell = Rw.AddCell
                    cell.WidthPercentage = 7
                    cell.BackColor = Color.FromArgb(250, 250, 250)
                    Text = cell.AddText
                    Text.Style = StyleText
                    Text.AddContent("Credit")
                    cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                    cell = Rw.AddCell
                    cell.WidthPercentage = 8
                    cell.BackColor = Color.FromArgb(250, 250, 250)
                    Text = cell.AddText
                    Text.Style = StyleText
                    Text.AddContent("Balance")
                    cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right


                    firstRow = False

                End If
                Rw = tableGrid.AddRow


                cell = Rw.AddCell
                cell.WidthPercentage = 8
                cell.BackColor = Color.White
                Text = cell.AddText
                Text.Style = StyleText
                ' The Date value is parsed from its text form and shown in the short date format
                ' of the current culture, not the settings display format used in the header.
                Text.AddContent(DateTime.Parse(Me.m_dtRecords.Rows(i).Item("Date")).ToShortDateString)
                Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                cell = Rw.AddCell
                cell.WidthPercentage = 4
                cell.BackColor = Color.White
                Text = cell.AddText
                Text.Style = StyleText
                Text.AddContent(Me.m_dtRecords.Rows(i).Item("Type").ToString)
                Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                cell = Rw.AddCell
                cell.WidthPercentage = 20
                cell.BackColor = Color.White
                Text = cell.AddText
                Text.Style = StyleText
                Text.AddContent(Me.m_dtRecords.Rows(i).Item("Description").ToString)
                Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                cell = Rw.AddCell
                cell.WidthPercentage = 7
                cell.BackColor = Color.White
                Text = cell.AddText
                Text.Style = StyleText
                ' Debit and Credit are shown to two decimals only when numeric; the inserted
                ' brought-forward row holds empty strings there, so its cells stay blank.
                If IsNumeric(Me.m_dtRecords.Rows(i).Item("Debit")) Then
                    Text.AddContent(Convert.ToDecimal(Me.m_dtRecords.Rows(i).Item("Debit")).ToString("N2"))
                Else
                    Text.AddContent("")
                End If

                Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                cell = Rw.AddCell
                cell.WidthPercentage = 7
                cell.BackColor = Color.White
                Text = cell.AddText
                Text.Style = StyleText
                If IsNumeric(Me.m_dtRecords.Rows(i).Item("Credit")) Then
                    Text.AddContent(Convert.ToDecimal(Me.m_dtRecords.Rows(i).Item("Credit")).ToString("N2"))
                Else
                    Text.AddContent("")
                End If
                Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                cell = Rw.AddCell
                cell.WidthPercentage = 8
                cell.BackColor = Color.White
                Text = cell.AddText
                Text.Style = StyleText
                ' Balance is already formatted text, built by loadStatement from BalanceValue.
                Text.AddContent(Me.m_dtRecords.Rows(i).Item("Balance").ToString)
                Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                'Create the term structure and find the height
                tableGrid.DropLayout()
                ' The layout is dropped and re-measured after every added row so Height covers all
                ' rows so far.
                tableGrid.Width = 570
                tableGrid.Measure(co.Graphics)

                'Add new page if needed
                If tableGrid.Top + tableGrid.Height + 50 > splitPos Then
                    ' Example: with splitPos 800 and the table at 312.5, a row that makes Height
                    ' 440 gives 312.5 + 440 + 50 = 802.5 > 800, so that row is removed, the
                    ' shortened table is drawn on the current page, and the decrement makes the
                    ' For loop visit the same record again on the new page.
                    i = i - 1 'Take the main counter back to re-commense at the start of the invoice
                    tableGrid.Rows.Remove(tableGrid.Rows.Size - 1)
                    tableGrid.DropLayout()
                    tableGrid.Width = 570
                    tableGrid.Measure(co.Graphics)
                    tableGrid.Draw(co.Graphics)
                    co = document.Pages.AddPage
                    ' Setting firstRow makes the next pass build a new table with its header at
                    ' Top 50.
                    firstRow = True
                    'Add the standard header
                    StandardHeaderContinuation(Text, CLabels.AccountStatement(), " Statement Interval:  " & fromDate.ToString(settings.getDisplayDateformat) & " to " & tillDate.ToString(settings.getDisplayDateformat), co)
                End If
            Next
            'End Of Page

            tableGrid.Draw(co.Graphics)


            'STATEMENT BALANCE
            pos = (tableGrid.Top + tableGrid.Height + 5)

            ' pos is the table bottom plus 5; the closing block needs 100 below it, or 160 on the
            ' sales ledger where the owing and terms lines follow. Example: a table ending at 700
            ' gives pos 705, and 705 + 160 exceeds a page height of 800, so the block moves to a
            ' new page at y 50.
            bottomNoLines = 100

            If Me.m_Ledger = "SL" Then
                'WE NEED A BIT MORE SPACE IF CREDIT TERMS/YOU OWE TEXT TO BE PLACED UNDER TOTALS
                bottomNoLines = 160
            End If

            If pos + bottomNoLines > splitPos Then
                co = document.Pages.AddPage
                pos = 50

                'need to draw the standard header
                StandardHeaderContinuation(Text, CLabels.AccountStatement(), " Statement Interval:  " & fromDate.ToString(settings.getDisplayDateformat) & " to " & tillDate.ToString(settings.getDisplayDateformat), co)

            End If

            ' The last row carries the closing balance, read from its BalanceValue.
            linesStart = Me.m_dtRecords.Rows.Count - 1

            co.Graphics.Font = New Font("Arial", 7.0F)
            co.Graphics.Brush = New SolidBrush(Color.Black)
            co.Graphics.DrawString(20, pos, "Account Balance at " & tillDate.ToString(settings.getDisplayDateformat) & ": " & BalanceSuffix(CurrencySymbol, Me.m_dtRecords.Rows(linesStart)("BalanceValue"), ""))

            If Me.m_Ledger = "SL" Then
                ' A negative closing balance is shown as an amount owing with its sign removed, so
                ' -125.5 prints as 125.50 after the symbol; zero or positive prints the credit
                ' line.
                If Me.m_dtRecords.Rows(linesStart)("BalanceValue") < 0 Then
                    co.Graphics.DrawString(20, pos + 10, "Amount Owing: " & CurrencySymbol & Convert.ToDecimal(Math.Abs(Me.m_dtRecords.Rows(linesStart)("BalanceValue"))).ToString("N2"))
                Else
                    co.Graphics.DrawString(20, pos + 10, "Account is in Credit")
                End If

                '3.  DRAW THE TERMS
                Text = New Obmevel.Drawing.Layout.Text.Text
                Text.Style = StyleRegular7
                Text.Spacings.Bottom = 10
                Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
                Text.Top = pos + 20
                ' Terms text comes from two settings separated by a blank line, placed 20 below
                ' the balance line.
                Text.AddContent(My.Settings.SalesInvoiceText)
                Text.AddContent(vbCr)
                Text.AddContent(vbCr)
                Text.AddContent(My.Settings.SalesInvoiceText2)

                Text.Width = 570
                Text.Left = 20
                Text.Measure(co.Graphics)
                Text.Draw(co.Graphics)
            End If

            i = 0
            ' Footers are drawn only after all pages exist so each receives its 1-based number and
            ' the final total; i is reused as the page counter.
            nPages = document.Pages.Content.Size
            While i < nPages
                'Open the document and picture making up each page
                co = document.Pages.Content(i)
                i += 1
                StandFooter(Text, i, nPages, co, Me.m_dtRecords.Rows.Count)
                'Flush the graphics state machine
                co.Graphics.Flush()
            End While


            ' The file name joins the standardised account name, account ID, standardised document
            ' name and today's date in the "d MMM yyyy" pattern with its spaces stripped, then
            ' ".pdf" under filepath.
            fullPath = IO.Path.Combine(filepath, docNameD & ".pdf")
            ' FileMode.Create replaces any existing file of the same name, so generating the same
            ' statement twice on one day overwrites the earlier file.
            gf = New IO.FileStream(fullPath, IO.FileMode.Create, IO.FileAccess.Write)
            document.Generate(gf)
            gf.Close()


        Catch ex As Exception
            ' The stream is closed on failure so the partly written file is released; the error is
            ' logged and the failure text is returned instead of a path.
            If gf IsNot Nothing Then gf.Close()

            ErrorLog.WriteMsg(UnableToGenerateDocument(docName), ex, False)
            Return "document failed"
        Finally
            If img IsNot Nothing Then img.Dispose()
            If ms IsNot Nothing Then ms.Dispose()
        End Try

        ' Reached only after a successful write, returning the path also stored in fullPath for
        ' eMailSend.
        Return fullPath

    End Function

    ''' <summary>
    ''' Renders the outstanding invoices loaded by getOsInvoices as a five-column table under the
    ''' same header and address boxes as the statement. Unlike PDFStatement it handles an empty
    ''' list, takes the balance from the balanceValue argument instead of the last row, and dates
    ''' that balance today. The return value follows the same rule: the path, or "document failed".
    ''' </summary>
    Public Function PDFinvoices(ByVal filepath As String, _
                           ByVal AccountID As Integer, _
                           ByVal AccountName As String, _
                           ByVal CurrencySymbol As String, _
                           ByVal balanceValue As Decimal) As String

        Dim document As Obmevel.PDF.Document
        Dim StyleHeader As Obmevel.Drawing.Layout.Style
        Dim Style As Obmevel.Drawing.Layout.Style
        Dim StyleText As Obmevel.Drawing.Layout.Style
        Dim StyleColHead As Obmevel.Drawing.Layout.Style
        Dim cell As Obmevel.Drawing.Layout.Table.Cell
        Dim nPages As Integer
        Dim docNameD As String
        Dim firstPage As Boolean
        Dim StyleInvoice As Obmevel.Drawing.Layout.Style
        Dim Text As Obmevel.Drawing.Layout.Text.Text
        Dim firstRow As Boolean = True
        Dim i As Integer
        Dim page As Obmevel.PDF.Page
        Dim dByte As Byte()
        Dim fs As System.IO.FileStream
        Dim table As Obmevel.Drawing.Layout.Table.Table
        Dim row As Obmevel.Drawing.Layout.Table.Row
        Dim StyleL As Obmevel.Drawing.Layout.Style
        Dim splitPos As Single
        Dim bottomNoLines As Single

        Dim pos As Integer
        Dim ms As System.IO.MemoryStream
        Dim img As System.Drawing.Image


        Try


            'VALIDATE THE ADDRESS AND THE EMAIL ADDRESS BEFORE WE START BUILDING THE DOCUMENT AS EMPTY DOCUMENTS ARE CREATED IF WE DONT VALIDATE FIRST.
            If Me.adrFr = -1 Then Return "document failed"
            If Me.adrTo = -1 Then Return "document failed"

            'CREATE THE FULL FILE NAME
            docNameD = StandardFileName(AccountName) & "_" & AccountID.ToString & "_" & StandardFileName(docName) & "_" & StripWhiteSpace(Now.ToString("d MMM yyyy") & "_" & AccountID.ToString)

            'CREATE THE DOCUMENT STYLE AND PROPERTIES
            document = New Obmevel.PDF.Document
            document.Options.Compress = True
            document.Options.Encode = True
            document.Info.Title = Me.docName
            document.Info.Author = My.Settings.AccountName
            document.Info.Creator = My.Settings.AccountName
            StyleHeader = New Obmevel.Drawing.Layout.Style
            StyleHeader.Font = New Font("Arial", 14, FontStyle.Regular)
            StyleHeader.Brush = New SolidBrush(Color.DarkBlue)

            StyleL = New Obmevel.Drawing.Layout.Style
            StyleL.Font = New Font("Arial", 9, FontStyle.Regular)
            StyleL.Brush = New SolidBrush(Color.Black)

            StyleText = New Obmevel.Drawing.Layout.Style
            StyleText.Font = New Font("Arial", 7.0F)
            StyleText.Brush = New SolidBrush(Color.Black)
            StyleColHead = New Obmevel.Drawing.Layout.Style
            StyleColHead.Font = New Font("Arial", 8.0F)
            StyleColHead.Brush = New SolidBrush(Color.Black)
            StyleInvoice = New Obmevel.Drawing.Layout.Style
            StyleInvoice.Font = New Font("Arial", 7.0F, FontStyle.Italic)
            StyleInvoice.Brush = New SolidBrush(Color.Black)
            Style = New Obmevel.Drawing.Layout.Style
            Style.Font = New Font("Arial", 7.0F, FontStyle.Regular)
            Style.Brush = New SolidBrush(Color.Black)

            table = Nothing
            row = Nothing
            cell = Nothing
            Text = Nothing

            'DRAW LAYOUT
            page = document.Pages.AddPage()
            page.Graphics.Brush = New SolidBrush(Color.FromArgb(250, 250, 250))
            page.Graphics.Pen = New Pen(Color.Gray)
            page.Graphics.DrawRoundRect(20, 25, 570, 170, 5, 5)

            '1.  DRAW THE DOCUMENT HEADER AND LOGO
            Text = New Obmevel.Drawing.Layout.Text.Text
            Text.Interval = 2
            Text.Style = StyleHeader
            Text.AddContent(docName & vbCr, StyleHeader)


            dByte = AttributeCache.CompanyLogo
            If Not dByte Is Nothing Then
                ms = New System.IO.MemoryStream(dByte) : ms.Position = 0
                img = System.Drawing.Bitmap.FromStream(ms)
                page.Graphics.DrawImage(img, 100, 385, 50, img.Width, img.Height)
            End If

            Text.AddContent(vbCr, StyleL)
            Text.AddContent(My.Settings.AccountName & vbCr, StyleL)


            '2.  DRAW THE COMPANY ADDRESS
            Text.Style = StyleText
            Text.AddContent(Addresses.AddressString(dtCmpAdr, "", adrFr, False).ToString.Trim & vbCr)

            Text.Width = 570
            Text.Measure(page.Graphics)
            Text.Left = 30
            Text.Top = 45
            Text.Draw(page.Graphics)
            page.Graphics.Font = New Font("Arial", 7.0F)
            page.Graphics.Brush = New SolidBrush(Color.Black)
            ' Only the current date is printed, since the listing covers no date range.
            page.Graphics.DrawString(30, 180, "Date:  " & Now.ToString(settings.getDisplayDateformat))
            page.Graphics.DrawRoundRect(20, 195, 570, 115, 5, 5)

            '3.  DRAW THE ENTITY ADDRESS
            Text = New Obmevel.Drawing.Layout.Text.Text
            Text.Interval = 2
            Text.Style = StyleText
            Text.AddContent(getEntityType() & " (" & AccountID.ToString & ")", StyleInvoice)
            Text.AddContent(vbCr)
            Text.AddContent(Addresses.AddressString(Me.dtToAdr, AccountName, adrTo, False), StyleText)
            Text.AddContent(vbCr)
            'Find the height.  Draw and set the top margin.
            Text.Spacings.Bottom = 10
            Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
            Text.Width = 280
            Text.Measure(page.Graphics)
            Text.Left = 30
            Text.Top = 205
            Text.Draw(page.Graphics)

            'INSERT TABLE HEADER AND THEN THE TABLE 
            firstPage = True
            splitPos = page.Height
            firstRow = True
            i = 0
            ' The table is built and drawn only when rows exist, so an empty listing goes straight
            ' to the balance block.
            If Me.m_dtRecords.Rows.Count > 0 Then
                For i = 0 To Me.m_dtRecords.Rows.Count - 1

                    'HEADER
                    If firstRow Then
                        table = New Obmevel.Drawing.Layout.Table.Table
                        table.Borders = New Obmevel.Drawing.Layout.Borders(0.5, Color.Gray, Drawing2D.DashStyle.Solid)
                        table.CellPaddings = New Obmevel.Drawing.Layout.Paddings(5)
                        table.CellBorders = New Obmevel.Drawing.Layout.Borders(0.5, Color.Gray, Drawing2D.DashStyle.Solid)
                        table.Left = 20

                        'HEADER
                        If firstPage Then
                            table.Top = 312.5
                            firstPage = False
                        Else
                            table.Top = 50
                        End If

                        row = table.AddRow

                        cell = row.AddCell
                        ' Every column here is 10 percent, repeated on the data rows below.
                        cell.WidthPercentage = 10
                        cell.BackColor = Color.FromArgb(250, 250, 250)
                        Text = cell.AddText
                        Text.Style = StyleText
                        Text.AddContent("Date")
                        cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                        cell = row.AddCell
                        cell.WidthPercentage = 10
                        cell.BackColor = Color.FromArgb(250, 250, 250)
                        Text = cell.AddText
                        Text.Style = StyleText
                        Text.AddContent("Invoice No")
                        cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                        cell = row.AddCell
                        cell.WidthPercentage = 10
                        cell.BackColor = Color.FromArgb(250, 250, 250)
                        Text = cell.AddText
                        Text.Style = StyleText
                        Text.AddContent("Original Amount")
                        cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                        Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                        cell = row.AddCell
                        cell.WidthPercentage = 10
                        cell.BackColor = Color.FromArgb(250, 250, 250)
                        Text = cell.AddText
                        Text.Style = StyleText
                        Text.AddContent("Remaining")
                        cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                        Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                        cell = row.AddCell
                        cell.WidthPercentage = 10
                        cell.BackColor = Color.FromArgb(250, 250, 250)
                        Text = cell.AddText
                        Text.Style = StyleText
                        Text.AddContent("Days")
                        cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                        Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center

                        firstRow = False

                    End If
                    row = table.AddRow

                    cell = row.AddCell
                    cell.WidthPercentage = 10
                    cell.BackColor = Color.White
                    Text = cell.AddText
                    Text.Style = StyleText
                    Text.AddContent(DateTime.Parse(Me.m_dtRecords.Rows(i).Item("Date")).ToShortDateString)
                    Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                    cell = row.AddCell
                    cell.WidthPercentage = 10
                    cell.BackColor = Color.White
                    Text = cell.AddText
                    Text.Style = StyleText
                    Text.AddContent(Me.m_dtRecords.Rows(i).Item("InvoiceNo"))
                    Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                    cell = row.AddCell
                    cell.WidthPercentage = 10
                    cell.BackColor = Color.White
                    Text = cell.AddText
                    Text.Style = StyleText
                    ' OriginalAmount and Remaining arrive already converted by getOsInvoices;
                    ' Convert.ToDecimal throws on a non-numeric value, which sends the whole
                    ' method to the Catch.
                    Text.AddContent(Convert.ToDecimal(Me.m_dtRecords.Rows(i).Item("OriginalAmount")).ToString("N2"))
                    Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                    cell = row.AddCell
                    cell.WidthPercentage = 10
                    cell.BackColor = Color.White
                    Text = cell.AddText
                    Text.Style = StyleText
                    Text.AddContent(Convert.ToDecimal(Me.m_dtRecords.Rows(i).Item("Remaining")).ToString("N2"))
                    Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Right

                    cell = row.AddCell
                    cell.WidthPercentage = 10
                    cell.BackColor = Color.White
                    Text = cell.AddText
                    Text.Style = StyleText
                    Text.AddContent(Me.m_dtRecords.Rows(i).Item("Days").ToString)
                    Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center

                    'Create the term structure and find the height
                    table.DropLayout()
                    table.Width = 570
                    table.Measure(page.Graphics)

                    'Add new page if needed
                    If table.Top + table.Height + 50 > splitPos Then
                        ' Same page break as in PDFStatement: the overflowing row is removed, the
                        ' table drawn, and the record revisited on the new page under a fresh
                        ' header.
                        i = i - 1 'Take the main counter back to re-commense at the start of the invoice
                        table.Rows.Remove(table.Rows.Size - 1)
                        table.DropLayout()
                        table.Width = 570
                        table.Measure(page.Graphics)
                        table.Draw(page.Graphics)
                        page = document.Pages.AddPage
                        firstRow = True
                        'Add the standard header
                        StandardHeaderContinuation(Text, CLabels.AccountInvoiceStatement(), "", page)
                    End If
                Next
                'End Of Page
                table.Draw(page.Graphics)

            End If
            'STATEMENT BALANCE
            If Me.m_dtRecords.Rows.Count = 0 Then
                ' With no rows the balance text starts at 320, just below the second box that ends
                ' at 310.
                pos = 320
            Else
                pos = (table.Top + table.Height + 5)
            End If

            bottomNoLines = 100

            If Me.m_Ledger = "SL" Then
                'WE NEED A BIT MORE SPACE IF CREDIT TERMS/YOU OWE TEXT TO BE PLACED UNDER TOTALS
                bottomNoLines = 160
            End If

            ' The same 100 or 160 reserve as the statement decides whether the balance block moves
            ' to a new page at y 50.
            If pos + bottomNoLines > splitPos Then
                page = document.Pages.AddPage
                pos = 50

                'need to draw the standard header
                StandardHeaderContinuation(Text, CLabels.AccountInvoiceStatement(), "", page)

            End If

            page.Graphics.Font = New Font("Arial", 7.0F)
            page.Graphics.Brush = New SolidBrush(Color.Black)
            page.Graphics.DrawString(20, pos, "Account Balance at:  " & Now.ToString(settings.getDisplayDateformat) & ": " & BalanceSuffix(CurrencySymbol, balanceValue, ""))

            If Me.m_Ledger = "SL" Then
                ' The ElseIf covers zero and positive values, so a zero balance prints the credit
                ' line.
                If balanceValue < 0 Then
                    page.Graphics.DrawString(20, pos + 10, "Amount Owing: " & CurrencySymbol & Convert.ToDecimal(Math.Abs(balanceValue)).ToString("N2"))
                ElseIf balanceValue >= 0 Then
                    page.Graphics.DrawString(20, pos + 10, "Account is in Credit")
                End If

                Text = New Obmevel.Drawing.Layout.Text.Text
                Text.Style = Style
                Text.Spacings.Bottom = 10
                Text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
                Text.Top = pos + 20
                Text.AddContent(My.Settings.SalesInvoiceText)
                Text.AddContent(vbCr)
                Text.AddContent(vbCr)
                Text.AddContent(My.Settings.SalesInvoiceText2)

                Text.Width = 570
                Text.Left = 20
                Text.Measure(page.Graphics)
                Text.Draw(page.Graphics)
            End If

            i = 0
            ' Footers follow the same after-the-fact numbering as the statement, so each page sees
            ' the final page total.
            nPages = document.Pages.Content.Size
            While i < nPages
                'Open the document and picture making up each page
                page = document.Pages.Content(i)
                i += 1
                StandFooter(Text, i, nPages, page, Me.m_dtRecords.Rows.Count)
                'Flush the graphics state machine
                page.Graphics.Flush()
            End While

            ' The name follows the statement pattern but appends an underscore and the account ID
            ' after the date, inside the whitespace stripping; the folder and name are joined with
            ' a literal backslash.
            fullPath = filepath & "\" & docNameD & ".pdf"
            fs = New System.IO.FileStream(fullPath, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            document.Generate(fs)
            fs.Close()


        Catch ex As Exception
            ' Releases the partly written file before logging and returning the failure text.
            If fs IsNot Nothing Then fs.Close()

            ErrorLog.WriteMsg(UnableToGenerateDocument(docName), ex, False)
            Return "document failed"
        Finally
            If img IsNot Nothing Then img.Dispose()
            If ms IsNot Nothing Then ms.Dispose()
        End Try

        Return fullPath

    End Function

    ''' <summary>
    ''' Loads the statement rows for the account and period from the sales or purchase journal
    ''' service, inserts a balance brought forward row at the top and formats every Balance from
    ''' BalanceValue using strRoundDec. The service channel is closed after use and aborted on
    ''' failure. The table is kept in m_dtRecords for PDFStatement and returned.
    ''' </summary>
    Public Function loadStatement(ByVal fromDate As Date, ByVal tillDate As Date, ByVal AccountID As Integer, ByVal strRoundDec As String) As DataTable

        'CREATES THE STATEMENT SUMMARY TABLE
        Const C_CMD_OPTION As Int16 = 0 'EXPENSES IS 1 AND ALL OTHER SOURCES ARE 0 
        Dim balanceValue As Decimal
        Dim AccountsJ As gartara.IAccountsJ = Nothing
        Try


            ' The period travels to the service in a glData contract holding only the two dates.
            Dim glD = New gartara.serviceDataContracts.glData With {.fromDate = fromDate,
                                                                        .tillDate = tillDate}

            Dim dr As DataRow
            ' A new channel is created per call; the Close below and the Abort in the Catch
            ' release it on both paths.
            AccountsJ = globals5.ChannelFactoryAJ.CreateChannel
            If getSourceID() = ReportEnums.Source.Sales Then
                m_dtRecords = AccountsJ.sjloadStatement(AccountID, glD, C_CMD_OPTION, My.Settings.UserID, m_UserS).Tables(0)
            ElseIf getSourceID() = ReportEnums.Source.Purchases Then
                m_dtRecords = AccountsJ.pjloadStatement(AccountID, glD, C_CMD_OPTION, My.Settings.UserID, m_UserS).Tables(0)
            End If

            Dim balance As String = ""
            Dim BalanceLabel As String = ""

            ' When the period has rows, the opening balance is recovered by undoing the first
            ' row's movement from its running balance.
            If m_dtRecords.Rows.Count > 0 Then
                'We are going to insert the balance brought forward
                If IsNumeric(Me.m_dtRecords.Rows(0)("Debit")) Then
                    ' Example: a first row with BalanceValue -150 and Debit 50 gives an opening
                    ' balance of -150 + 50 = -100; with Credit 30 instead it gives -150 - 30 =
                    ' -180. When neither is numeric the opening balance stays 0.
                    balanceValue = Me.m_dtRecords.Rows(0)("BalanceValue") + Convert.ToDecimal(Me.m_dtRecords.Rows(0)("Debit"))
                ElseIf IsNumeric(Me.m_dtRecords.Rows(0)("Credit")) Then
                    balanceValue = Me.m_dtRecords.Rows(0)("BalanceValue") - Convert.ToDecimal(Me.m_dtRecords.Rows(0)("Credit"))
                End If

                balance = BalanceSuffix("", balanceValue, strRoundDec)
                BalanceLabel = CLabels.BalanceBroughtForward()
            Else
                BalanceLabel = CLabels.BalanceBroughtForward()
                ' With no rows in the period, the opening balance comes from PreviousBalance with
                ' the lower-case ledger code and the start date.
                balanceValue = PreviousBalance(Me.m_Ledger.ToLower, fromDate, AccountID)
                balance = BalanceSuffix("", balanceValue, strRoundDec)
            End If

            ' The brought-forward row uses fromDate and empty Debit, Credit and Jr, which
            ' PDFStatement renders as blank cells.
            dr = m_dtRecords.NewRow
            dr("Date") = fromDate
            dr("Type") = ""
            dr("Description") = BalanceLabel
            dr("Debit") = ""
            dr("Credit") = ""
            dr("Balance") = balance
            dr("BalanceValue") = balanceValue
            dr("Jr") = ""

            ' Inserting at 0 keeps it before the service rows, so PDFStatement prints it first and
            ' the last row still carries the closing balance.
            m_dtRecords.Rows.InsertAt(dr, 0)
            m_dtRecords.AcceptChanges()

            CType(AccountsJ, System.ServiceModel.Channels.IChannel).Close()

            ' The copy's rows are rewritten below: Jr "0" is shown blank, and Balance is rebuilt
            ' for every row, the inserted one included, from BalanceValue with the requested
            ' rounding.
            m_dtRecords = m_dtRecords.Copy
            For Row As Integer = 0 To Me.m_dtRecords.Rows.Count - 1
                If Me.m_dtRecords.Rows(Row)("Jr").ToString = "0" Then Me.m_dtRecords.Rows(Row)("Jr") = ""
                Me.m_dtRecords.Rows(Row)("Balance") = BalanceSuffix("", Me.m_dtRecords.Rows(Row)("BalanceValue"), strRoundDec)
            Next
            Me.m_dtRecords.AcceptChanges()


        Catch ex As Exception
            ' On failure the table is replaced with an empty one, so later renders and caption
            ' totals see no rows.
            If AccountsJ IsNot Nothing Then CType(AccountsJ, System.ServiceModel.Channels.IChannel).Abort()
            m_dtRecords = New DataTable
            ErrorLog.WriteMsg(UnableToLoad(CLabels.AccountStatement), ex, False)
        End Try

        ' On failure the error is only logged, and an empty table is returned.
        Return m_dtRecords

    End Function
    ''' <summary>
    ''' Loads the account's outstanding invoices from the sales or purchase service into
    ''' m_dtRecords, hides two columns and converts both amount columns by each row's
    ''' ConversionRate. Errors are logged and leave an empty table.
    ''' </summary>
    Public Function getOsInvoices(ByVal AccountID As Integer) As DataTable
        'CREATES THE STATEMENT SUMMARY TABLE
        Const C_CMD_OPTION As Int16 = 0 'EXPENSES IS 1 AND ALL OTHER SOURCES ARE 0 
        Dim AccountsJ As gartara.IAccountsJ = Nothing
        Try


            AccountsJ = globals5.ChannelFactoryAJ.CreateChannel
            If getSourceID() = ReportEnums.Source.Sales Then
                m_dtRecords = AccountsJ.sjloadOsInvoices(AccountID, C_CMD_OPTION, My.Settings.UserID, m_UserS).Tables(0).Copy()
            ElseIf getSourceID() = ReportEnums.Source.Purchases Then
                m_dtRecords = AccountsJ.pjloadOsInvoices(AccountID, C_CMD_OPTION, My.Settings.UserID, m_UserS).Tables(0).Copy()
            End If
            CType(AccountsJ, System.ServiceModel.Channels.IChannel).Close()

            ' Applied and TransactionID stay in the rows but are flagged Hidden; if either column
            ' is absent the lookup throws and the Catch leaves an empty table.
            m_dtRecords.Columns("Applied").ColumnMapping = MappingType.Hidden
            m_dtRecords.Columns("TransactionID").ColumnMapping = MappingType.Hidden


            'THE VALUES MUST BE CONVERTED TO THE CORRECT CURRENCY BEFORE BEING DISPLAYED ON THE REPORT
            For Row As Integer = 0 To Me.m_dtRecords.Rows.Count - 1
                ' Example: OriginalAmount 10 with ConversionRate 0.333333 becomes 3.33333 and
                ' rounds to 3.3333; Decimal.Round without a mode rounds halves to even, so 1.00005
                ' becomes 1.0000.
                Me.m_dtRecords.Rows(Row)("OriginalAmount") = Decimal.Round(Me.m_dtRecords.Rows(Row)("OriginalAmount") * Me.m_dtRecords.Rows(Row)("ConversionRate"), 4)
                Me.m_dtRecords.Rows(Row)("Remaining") = Decimal.Round(Me.m_dtRecords.Rows(Row)("Remaining") * Me.m_dtRecords.Rows(Row)("ConversionRate"), 4)
            Next

        Catch ex As Exception
            If AccountsJ IsNot Nothing Then CType(AccountsJ, System.ServiceModel.Channels.IChannel).Abort()
            m_dtRecords = New DataTable
            ErrorLog.WriteMsg(UnableToLoad(getEntityType() & "  Ageing Invoices"), ex, False)
        End Try

        Return m_dtRecords

    End Function
    ''' <summary>
    ''' Sums Remaining over whatever rows m_dtRecords holds, so call it after getOsInvoices; with no
    ''' rows the total is 0. Example: 3.3333 and 1.5 total 4.8333, shown as "Remaining: " plus the
    ''' symbol and 4.83, while the unrounded total goes to returnTotalInvoicesRemaining.
    ''' </summary>
    Public Function setInvoicesCaptionText(ByVal CurrencySymbol As String) As String

        'ADD UP ALL REMAINING
        Dim remaining As Decimal
        For X As Integer = 0 To Me.m_dtRecords.Rows.Count - 1
            remaining += Me.m_dtRecords.Rows(X)("Remaining")
        Next

        'SET THE RETURN PARAMETER
        Me.returnTotalInvoicesRemaining = remaining
        'SET CAPTION TEXT
        setInvoicesCaptionText = "Remaining: " & CurrencySymbol & remaining.ToString("N2")

    End Function
    ''' <summary>
    ''' Sends the last generated PDF to the account address row chosen by validateAddresses, with
    ''' the company row supplying the sender contact, email and telephone. Both indexes must be
    ''' valid; with -1 the row lookup throws. The emailer's result text is returned unchanged.
    ''' </summary>
    Public Function eMailSend(ByVal AccountName As String) As String

        Dim rtn As String

        rtn = emailer.SetUpMessageAndSend(fullPath, AccountName, dtToAdr.Rows(adrTo)("Contact").ToString, dtToAdr.Rows(adrTo)("eMail").ToString, docName, dtCmpAdr.Rows(adrFr)("Contact").ToString, dtCmpAdr.Rows(adrFr)("eMail").ToString, dtCmpAdr.Rows(adrFr)("TelNo").ToString)

        Return rtn
    End Function
    ''' <summary>
    ''' The caller supplies the path and recipient here, while sender details still come from the
    ''' company row, so adrFr must already be set by validateAddresses.
    ''' </summary>
    Public Function eMailSendBatch(ByVal fullpath As String, _
                                   ByVal AccountName As String, _
                                   ByVal ToContactTo As String, _
                                   ByVal ToEmail As String) As String

        Dim rtn As String

        rtn = emailer.SetUpMessageAndSend(fullpath, AccountName, ToContactTo.ToString, ToEmail.ToString, docName, dtCmpAdr.Rows(adrFr)("Contact").ToString, dtCmpAdr.Rows(adrFr)("eMail").ToString, dtCmpAdr.Rows(adrFr)("TelNo").ToString)

        Return rtn


    End Function


End Class
