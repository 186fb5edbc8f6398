' Shows one inventory item as a catalog page, lets the user edit its summary text, specification
' lines and image records, and exports the page as an XPS file, a printout or a PDF.
' loadItemCatalogDetails fetches a five-table DataSet from the service and hands it to setHeader,
' setImage, setSpecification and setBody. Table 0 holds the item row, 1 the display text, 2 the
' images, 3 the prices and 4 the specification lines. Each edit goes to the service first and
' changes dsCatalog only after a non-zero result. While lf is 0 the selection handlers ignore
' changes the page itself makes. On unload, recent item numbers are written to a text file and the
' output folder and price type to the registry.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports gartara
Imports pelrirex

Public Class ItemCatalogPage

    Inherits Page

    ''' <summary>
    ''' Output folder for PDFs and the starting folder of the XPS save dialog; read from the
    ''' registry in Page_Loaded, changed by the folder picker or an XPS save, and written back by
    ''' saveKeys.
    ''' </summary>
    Dim filePath As String = ""
    ''' <summary>
    ''' Full path of the last XPS or PDF written, which MouseUp_HyperLinkPDF opens; stays empty
    ''' until a file is saved.
    ''' </summary>
    Dim fullPath As String = ""

    ''' <summary>
    ''' Item currently shown. loadItemCatalogDetails overwrites it before the lookup, so after an
    ''' item that is not found it still holds that number, and every later edit, image insert and
    ''' PDF name uses it.
    ''' </summary>
    Dim m_itemno As String = String.Empty
    ''' <summary>
    ''' Tables are read by position: 0 item row, 1 display text, 2 image rows, 3 price rows, 4
    ''' specification lines. It is replaced as a whole on every load, so row indexes kept elsewhere
    ''' (m_imageIndex, list selection) refer to the latest load.
    ''' </summary>
    Dim dsCatalog As New DataSet
    ''' <summary>
    ''' Category rows with CategoryID, Category and ParentCategoryID, filled by loadValueRanges and
    ''' walked upward by getParentCategoryString1 to build the category path.
    ''' </summary>
    Dim dtCategory As New DataTable
    Dim m_priceTypeID As Integer
    ''' <summary>
    ''' Re-entry guard: 0 while the page fills its own combo boxes, 1 otherwise.
    ''' cmbPriceType_SelectionChanged, cmbSearchIndex_SelectionChanged and cmbSearchIndex_Keydown
    ''' all return at once while it is 0.
    ''' </summary>
    Dim lf As Integer
    ''' <summary>
    ''' Kept so that Page_UnLoaded removes the Navigating handler from the same service it was added
    ''' to.
    ''' </summary>
    Dim m_navigationService As System.Windows.Navigation.NavigationService
    ''' <summary>
    ''' Position in table 2 of the image on display. The previous and next buttons may push it out
    ''' of range, and setImage clamps it back.
    ''' </summary>
    Dim m_imageIndex As Integer = 0
    ''' <summary>
    ''' Company addresses, fetched once on the first PDF request and reused after that.
    ''' </summary>
    Dim dtCmpAdr As New DataTable
    ''' <summary>
    ''' Row index of the sales address in dtCmpAdr, set by addressData; -1 means no such row, and in
    ''' that case no PDF is built.
    ''' </summary>
    Dim csales As Integer
    ''' <summary>
    ''' Taken from the item row's uomID column each time a single item is loaded.
    ''' </summary>
    Dim m_itemUomID As Integer

    'used for line no item pdf
    Public m_displayLineNoPrice As Boolean
    ''' <summary>
    ''' These public fields are set by the creator of the page. When m_displayLineNoPrice is True,
    ''' setHeader shows m_LinePrice, m_LinePriceCurrencySymbol and m_LineNoUnit in place of the
    ''' price rows in table 3.
    ''' </summary>
    Public m_LinePrice As Decimal
    Public m_LinePriceCurrencySymbol As String
    Public m_LineNoUnit As String

    ''' <summary>
    ''' Also used only in line-number mode: m_LineNoHeader is shown as the sales reference and ends
    ''' the PDF file name, and the account name and ID go on the PDF date line.
    ''' </summary>
    Public m_LineNoHeader As String
    Public m_LineNoAccountName As String
    Public m_LineNoAccountID As Integer

    ''' <summary>
    ''' A priceTypeID of 0 or less tells Page_Loaded to take the price type the user last chose,
    ''' which is stored in the registry.
    ''' </summary>
    Public Sub New(ByVal itemNo As String, ByVal priceTypeID As Integer)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent presentation.

        m_itemno = itemNo
        m_priceTypeID = priceTypeID

    End Sub

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        ' Kept at 0 until the combo boxes are filled, so the SelectionChanged events raised while
        ' loading do not start extra loads.
        lf = 0

        ' Must run before the registry read, because cmbPriceType needs its items before a stored
        ' SelectedIndex can select a row. On failure the page stays empty and no Navigating
        ' handler is added.
        If loadValueRanges() = False Then
            Exit Sub
        End If

        'get user stored values 
        Dim Key As Microsoft.Win32.RegistryKey
        ' Opens the per-page subkey under HKCU\SOFTWARE, named after the page's Name. It is
        ' Nothing on first use; saveKeys creates it on unload.
        Key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)
        If Key IsNot Nothing Then
            If m_priceTypeID <= 0 Then
                ' saveKeys stores the index as a string, and it is converted back to an Integer
                ' here. The default -1 leaves nothing selected, and SelectedValue then supplies
                ' the TypeID of whatever row is selected.
                cmbPriceType.SelectedIndex = Key.GetValue("pricetype", -1)
                m_priceTypeID = cmbPriceType.SelectedValue
            End If
            filePath = Key.GetValue("filepath", "")
            Key.Close()
        End If

        ' An empty stored path, or no subkey at all, falls back to filepaths.DocumentPath(Title).
        If filePath.Length = 0 Then
            filePath = filepaths.DocumentPath(Title)
        End If

        lblpdfFilepath.Text = filePath

        ' Edit mode always starts off. setEditMode is only called once lf is 1, after the recent
        ' list has been loaded.
        chkEdit.IsChecked = False
        statBarSettings()

        ' Fills the recent item list while lf is still 0, so adding its entries does not trigger a
        ' load.
        loadInvStat99()

        lf = 1
        setEditMode(chkEdit.IsChecked)

        ' Uses m_priceTypeID as it stands now, which is either the constructor value or the TypeID
        ' of the restored combo row.
        loadItemCatalogDetails(m_itemno, m_priceTypeID)

        m_navigationService = Me.NavigationService
        ' Added last, so the handler exists only when loading got this far; Page_UnLoaded checks
        ' the stored field before removing it.
        AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    ''' <summary>
    ''' Runs before any navigation away from the page. Only a Cancel answer from HasUpdatedRow stops
    ''' it, so the page stays and the unsaved summary is kept.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs)
        'cancel page unload if text changed
        If HasUpdatedRow() = MessageBoxResult.Cancel Then
            e.Cancel = True
        End If
    End Sub

    Private Sub statBarSettings()
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    ''' <summary>
    ''' Opens the manual window without waiting for it, so the page stays usable while the manual is
    ''' open.
    ''' </summary>
    Private Sub getHelpFile()
        Dim manual As New ManualWindow(UserManual.InventoryIndex, WindowTitle)
        manual.WindowStartupLocation = WindowStartupLocation.CenterScreen
        manual.Show()
    End Sub

    ''' <summary>
    ''' Returns to the previous journal entry when there is one; otherwise navigates to a new
    ''' DashboardPage.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)

        'navigate to child page
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
            Exit Sub
        End If

        'navigate to parent page
        Dim parentFolder As NavigationService
        parentFolder = NavigationService.GetNavigationService(Me)
        Dim searchDocs As New DashboardPage
        parentFolder.Navigate(searchDocs)

    End Sub

    ''' <summary>
    ''' Returns OK when nothing is pending and the user's answer otherwise. The only edit checked is
    ''' txtDisplaySummary against DisplayDescription in table 1, because specification and image
    ''' edits are already saved when they are made.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult
        Dim i As Integer = 0

        ' No tables means nothing has loaded yet, so there is nothing to lose.
        If dsCatalog.Tables.Count = 0 Then
            Return MessageBoxResult.OK
        End If

        If dsCatalog.Tables(0).Rows.Count > 0 Then

            Dim hasChange As Boolean = False
            ' Option Compare Text makes this <> case-insensitive, so an edit that only changes
            ' letter case counts as no change. Table 1 always has a row at this point, because
            ' setInventoryCatalogDetails adds a blank one when the server returns none.
            If txtDisplaySummary.Text <> dsCatalog.Tables(1).Rows(0).Item("DisplayDescription") Then
                hasChange = True
            End If

            If hasChange Then
                Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl, Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            End If
        End If

        Return MessageBoxResult.OK
    End Function

    ''' <summary>
    ''' Writes the page as a single-page XPS file. getPrintVisual moves dg1 into the print grid, so
    ''' afterwards dg1 is detached and put back in ScrollViewer1.
    ''' </summary>
    Private Sub btnSaveAsFile_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim dlg As Microsoft.Win32.SaveFileDialog = New Microsoft.Win32.SaveFileDialog()
            ' The suggested name is the item number plus shortened forms of the item description
            ' and the price type, joined with underscores.
            dlg.FileName = m_itemno & "_" & Strings2.subString(25, txtItemNoDescription.Text) & "_" & Strings2.subString(1, cmbPriceType.Text)
            dlg.DefaultExt = ".xps"
            If My.Computer.FileSystem.DirectoryExists(filePath) Then
                dlg.InitialDirectory = filePath
            End If
            dlg.Filter = "XPS Documents (.xps)|*.xps"

            ' Show open file dialog box
            Dim result? As Boolean = dlg.ShowDialog()

            ' Process open file dialog box results 
            If result = True Then
                ' The 40-unit margin enlarges the page on each side. ReturnFixedDoc then lays out
                ' the grid with a margin of 0, so the grid fills the whole enlarged page: a page
                ' shown at 800 by 600 gives an 880 by 680 grid.
                Dim pagemargin As Integer = 40
                Dim docfilename As String = dlg.FileName
                Dim height As Long = Me.ActualHeight
                Dim width As Long = Me.ActualWidth
                ' getPrintVisual, called inside ReturnFixedDoc, has moved dg1 out of ScrollViewer1
                ' when this returns, which is why dg1 is put back further down.
                Dim Doc1 As FixedDocument = ReturnFixedDoc(width + pagemargin * 2, height + pagemargin * 2)
                Dim xpsDoc As System.Windows.Xps.Packaging.XpsDocument
                ' The XPS package is created for writing at the chosen path, and Close writes the
                ' finished package to disk.
                xpsDoc = New System.Windows.Xps.Packaging.XpsDocument(docfilename, System.IO.FileAccess.Write)
                Dim xw As System.Windows.Xps.XpsDocumentWriter
                xw = System.Windows.Xps.Packaging.XpsDocument.CreateXpsDocumentWriter(xpsDoc)
                xw.Write(Doc1)
                xpsDoc.Close()

                'remove from child container
                Dim ptr1 As Grid = dg1.Parent
                ' dg1 can have only one parent. It now sits inside the print grid, so it has to
                ' leave that grid before ScrollViewer1 will take it back; otherwise WPF throws.
                ptr1.Children.Remove(dg1)

                'add to parent
                ScrollViewer1.Content = dg1

                lblPDFfilename.ToolTip = System.IO.Path.GetFileName(docfilename)
                lblPDFfilename.Text = System.IO.Path.GetFileName(docfilename)

                ' The folder of the saved file becomes the page's output folder, so a later PDF
                ' export and saveKeys both use it.
                filePath = System.IO.Path.GetDirectoryName(docfilename)
                lblpdfFilepath.Text = filePath
                fullPath = docfilename
            End If

        Catch ex As Exception
            ' Any failure, from creating the dialog to writing the file, is reported in a message
            ' box with the exception text.
            MessageBox.Show("Unable to open file with error: " & ex.ToString, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub

    'print functions
    Private Function ReturnFixedDoc(ByVal width As Long, ByVal height As Long) As FixedDocument
        ' Puts the print grid on one FixedPage of exactly width by height, adds the page to a
        ' PageContent through IAddChild, and returns a one-page FixedDocument.
        Dim document As New FixedDocument()
        Dim pageContent As New PageContent()
        Dim page As New FixedPage()
        ' A margin of 0 places the grid at the page origin; the caller has already added the
        ' margin to the page size.
        Dim pagemargin As Integer = 0

        Dim pagesize As New System.Windows.Size(width, height)

        page.Children.Add(getPrintVisual(pagemargin, pagesize))
        page.Width = width
        page.Height = height
        CType(pageContent, System.Windows.Markup.IAddChild).AddChild(page)
        document.Pages.Add(pageContent)

        Return document
    End Function

    ''' <summary>
    ''' Prints the same grid layout used for XPS, sized to the printable area less 40 units on each
    ''' side.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)

        Dim pdialog As New PrintDialog
        If pdialog.ShowDialog() Then

            Dim pagemargin As Integer = 40
            ' The page size shrinks by twice the margin on each axis: a printable width of 816
            ' gives a grid 736 wide, which Arrange then offsets 40 units from the left.
            Dim pagesize As New System.Windows.Size(pdialog.PrintableAreaWidth - pagemargin * 2, pdialog.PrintableAreaHeight - pagemargin * 2)

            Try
                ' Prints the grid that getPrintVisual has already measured and arranged; the
                ' document name in the print queue is the page title.
                pdialog.PrintVisual(getPrintVisual(pagemargin, pagesize), Me.Title)

                'clear children
                Dim ptr1 As Grid = dg1.Parent
                ' This empties the temporary print grid so dg1 is no longer its child, and puts
                ' dg1 back in ScrollViewer1. Any printing error is ignored.
                ptr1.Children.Clear()
                ScrollViewer1.Content = dg1

            Catch
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Builds a 7-row by 3-column page: header text, a top rule, dg1 as the body, a bottom rule and
    ''' footer text. dg1 is moved out of ScrollViewer1 into this grid, so callers must detach it
    ''' again and put it back afterwards.
    ''' </summary>
    Private Function getPrintVisual(pagemargin As Integer, pagesize As System.Windows.Size) As Grid
        ' Each call builds a new grid, so the Clear calls that follow remove nothing; the grid
        ' itself is only kept for as long as the caller needs it.
        Dim printGrid As New Grid
        printGrid.Children.Clear()
        printGrid.ColumnDefinitions.Clear()
        printGrid.RowDefinitions.Clear()

        Dim lineBottom, lineTop As System.Windows.Shapes.Rectangle

        'rows - header, line, body, line, footer
        For r As Integer = 0 To 6
            Dim rowDef As New RowDefinition
            ' Row 3 takes all the height left over for dg1. Every other row sizes to its content
            ' with a minimum of 20, so rows 0 and 6, which hold nothing, become 20-unit gaps at
            ' the top and bottom.
            If r = 3 Then
                rowDef.Height = New GridLength(1, GridUnitType.Star)
            Else
                rowDef.Height = New GridLength(1, GridUnitType.Auto)
                rowDef.MinHeight = 20
            End If
            printGrid.RowDefinitions.Add(rowDef)
        Next

        For c As Integer = 0 To 2
            Dim colDef As New ColumnDefinition
            ' Column 1 stretches and columns 0 and 2 size to their content, so the left and right
            ' header and footer texts sit at the two edges.
            If c = 1 Then
                colDef.Width = New GridLength(1, GridUnitType.Star)
            Else
                colDef.Width = New GridLength(1, GridUnitType.Auto)
            End If
            printGrid.ColumnDefinitions.Add(colDef)
        Next

        ' A fixed size is what lets the star row take up exactly the height the header, footer and
        ' rules leave free.
        printGrid.Height = pagesize.Height
        printGrid.Width = pagesize.Width

        'header
        printGrid.Children.Add(getHeaderFooterTextblock(1, 0, Title & " - " & cmbPriceType.Text, True))
        printGrid.Children.Add(getHeaderFooterTextblock(1, 2, My.Settings.AccountName, False))

        ' Each rule is a 1-unit stroked Rectangle spanning all three columns, with 10 units of
        ' space above and below.
        lineTop = New System.Windows.Shapes.Rectangle
        lineTop.HorizontalAlignment = HorizontalAlignment.Stretch
        lineTop.Stroke = Brushes.Black
        lineTop.Margin = New Thickness(0, 10, 0, 10)
        lineTop.StrokeThickness = 1
        Grid.SetRow(lineTop, 2)
        Grid.SetColumn(lineTop, 0)
        Grid.SetColumnSpan(lineTop, 3)
        printGrid.Children.Add(lineTop)

        'body
        Grid.SetRow(dg1, 3)
        Grid.SetColumnSpan(dg1, 3)
        ' An element can have only one logical parent, so dg1 must leave ScrollViewer1 before it
        ' is added to the grid; adding it while it is still in the ScrollViewer throws.
        ScrollViewer1.Content = Nothing
        printGrid.Children.Add(dg1)

        lineBottom = New System.Windows.Shapes.Rectangle
        lineBottom.HorizontalAlignment = HorizontalAlignment.Stretch
        lineBottom.Stroke = Brushes.Black
        Grid.SetColumnSpan(lineBottom, 3)
        lineBottom.Margin = New Thickness(0, 10, 0, 10)
        lineBottom.StrokeThickness = 1
        Grid.SetRow(lineBottom, 4)
        Grid.SetColumn(lineBottom, 0)
        printGrid.Children.Add(lineBottom)

        'footer
        printGrid.Children.Add(getHeaderFooterTextblock(5, 0, "Date printed: " & Now.ToString, True))
        printGrid.Children.Add(getHeaderFooterTextblock(5, 2, "page 1 of 1", False))

        ' Layout is run by hand because the grid is never in a window. Arrange offsets it by
        ' pagemargin on both axes, which places it inside the printer margin.
        printGrid.Measure(pagesize)
        printGrid.Arrange(New Rect(pagemargin, pagemargin, pagesize.Width, pagesize.Height))

        Return printGrid
    End Function

    ''' <summary>
    ''' Builds a 10-point Arial TextBlock for a header or footer cell. The only difference between
    ''' the two alignments is that alignLeft False right-aligns the text; both set a zero margin,
    ''' and every block spans two columns from col.
    ''' </summary>
    Private Function getHeaderFooterTextblock(row As Integer, col As Integer, Text As String, Optional alignLeft As Boolean = True) As TextBlock
        Dim txt As New TextBlock

        If alignLeft Then
            txt.Margin = New Thickness(0, 0, 0, 0)
        Else
            txt.HorizontalAlignment = HorizontalAlignment.Right
            txt.Margin = New Thickness(0, 0, 0, 0)
        End If
        txt.Text = Text
        txt.VerticalAlignment = VerticalAlignment.Center
        txt.FontSize = 10
        txt.FontWeight = FontWeights.Normal
        txt.FontFamily = New System.Windows.Media.FontFamily("Arial")
        Grid.SetRow(txt, row)
        Grid.SetColumn(txt, col)
        Grid.SetColumnSpan(txt, 2)

        Return txt
    End Function

    'pdf file functions
    Private Sub btnPriceListPDF_Click(sender As Object, e As RoutedEventArgs)
        ' The sales address must be found first, because PriceListPDF reads csales and dtCmpAdr
        ' when it writes the address block.
        If addressData() = False Then
            Exit Sub
        End If

        PriceListPDF()
    End Sub

    ''' <summary>
    ''' Loads company addresses the first time and finds the sales address. When there is none it
    ''' shows a message and returns False, and no PDF is built.
    ''' </summary>
    Private Function addressData() As Boolean

        If dtCmpAdr.Rows.Count = 0 Then
            dtCmpAdr = AttributeCache.CompanyAddresses()
        End If

        csales = Addresses.getIndex(dtCmpAdr, ReportEnums.AddressTypes.Sales)
        If csales = -1 Then
            MessageBox.Show(Addresses.FromAddressNoFound(ReportEnums.AddressTypes.Sales), Me.Title, MessageBoxButton.OK)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Encodes the given bitmap as one JPEG frame in memory and returns the memory stream's buffer,
    ''' which PriceListPDF decodes again to draw the item image.
    ''' </summary>
    Private Function getJPGFromImageControl(imageC As System.Windows.Media.Imaging.BitmapImage) As Byte()
        Dim jpgImageAsBytes() As Byte

        '   - convert image to byte array
        Dim memStream As System.IO.MemoryStream = New System.IO.MemoryStream

        Dim encoder As System.Windows.Media.Imaging.JpegBitmapEncoder = New System.Windows.Media.Imaging.JpegBitmapEncoder()

        encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(imageC))
        encoder.Save(memStream)

        jpgImageAsBytes = memStream.GetBuffer
        Return jpgImageAsBytes

    End Function

    ''' <summary>
    ''' Draws a one-page PDF of the catalog entry at fixed positions: a top panel with title,
    ''' company and date, an item panel with the image on the left, then description, number, price
    ''' and a bulleted specification table at x 265, followed by the summary, a shipping block and a
    ''' footer. The file goes to filePath and any existing file of the same name is overwritten.
    ''' Errors are logged and give False.
    ''' </summary>
    Private Function PriceListPDF() As Boolean
        Try
            Dim fn As String = ""
            If m_displayLineNoPrice = False Then
                If cmbPriceType.SelectedValue > 0 Then
                    fn = "_" & cmbPriceType.Text
                End If
            End If

            Dim pdf As New Obmevel.PDF.Document

            ' Compress and Encode are set on the PDF library's document options before any page is
            ' added.
            pdf.Options.Compress = True
            pdf.Options.Encode = True

            pdf.Info.Title = Me.Title
            pdf.Info.Author = My.Settings.AccountName
            pdf.Info.Creator = My.Settings.AccountName

            Dim styleCaption As New Obmevel.Drawing.Layout.Style
            styleCaption.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular)
            styleCaption.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim styleCaptionOrange As New Obmevel.Drawing.Layout.Style
            styleCaptionOrange.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular)
            styleCaptionOrange.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Orange)

            Dim styleSubCaption As New Obmevel.Drawing.Layout.Style
            styleSubCaption.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular)
            styleSubCaption.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim styleBody As New Obmevel.Drawing.Layout.Style
            styleBody.Font = New System.Drawing.Font("Arial", 8.0!)
            styleBody.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim styleFieldName As New Obmevel.Drawing.Layout.Style
            styleFieldName.Font = New System.Drawing.Font("Arial", 8.0!)
            styleFieldName.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Gray)

            Dim styleLine As New Obmevel.Drawing.Layout.Style
            styleLine.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Italic)
            styleLine.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim styleHeader As New Obmevel.Drawing.Layout.Style
            styleHeader.Font = New System.Drawing.Font("Arial", 7.0!, System.Drawing.FontStyle.Regular)
            styleHeader.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            Dim tblCatalog As Obmevel.Drawing.Layout.Table.Table = Nothing
            Dim rwCatalog As Obmevel.Drawing.Layout.Table.Row = Nothing
            Dim clCatalog As Obmevel.Drawing.Layout.Table.Cell = Nothing
            Dim txt As Obmevel.Drawing.Layout.Text.Text = Nothing

            Dim pg As Obmevel.PDF.Page

            pg = pdf.Pages.AddPage
            pg.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(250, 250, 250))
            pg.Graphics.Pen = New System.Drawing.Pen(System.Drawing.Color.Gray)
            ' Top panel, a 570 by 180 rounded rectangle from y 25, so it ends at y 205, exactly
            ' where the item panel starts.
            pg.Graphics.DrawRoundRect(20, 25, 570, 180, 5, 5, Obmevel.Drawing.PaintMode.Fill)

            txt = New Obmevel.Drawing.Layout.Text.Text
            txt.Interval = 2.0!
            txt.Style = styleCaption
            ' Chr(13) ends the title line; the styles passed later switch the font for each block
            ' of text that follows.
            txt.AddContent(Me.Title & Chr(13))

            ' The logo is drawn only when AttributeCache returns bytes; they are decoded through a
            ' MemoryStream into a System.Drawing image.
            Dim img() As Byte = AttributeCache.CompanyLogo()
            If img IsNot Nothing Then
                Dim ms As New IO.MemoryStream(img)
                ms.Position = 0
                Dim mimg As System.Drawing.Image = System.Drawing.Bitmap.FromStream(ms)
                pg.Graphics.DrawImage(mimg, 100, 385, 50.0!, mimg.Width, mimg.Height)
            End If

            txt.Style = styleBody
            txt.AddContent(vbCr)
            txt.AddContent(My.Settings.AccountName & Chr(13), styleSubCaption)
            ' The sales address row chosen by addressData, trimmed so no blank lines follow the
            ' company name.
            txt.AddContent(Addresses.AddressString(dtCmpAdr, "", csales, False).Trim)

            ' Width must be set before Measure so the text wraps within 570 units; Left and Top
            ' only place the block that has been measured.
            txt.Width = 570
            txt.Measure(pg.Graphics)

            txt.Spacings.Bottom = 10
            txt.Left = 30
            txt.Top = 45

            txt.Draw(pg.Graphics)

            Dim ca As String = ""


            pg.Graphics.Font = New System.Drawing.Font("Arial", 8.0!)
            pg.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            ' In line-number mode the date line also carries the sales reference and the account
            ' name and ID; otherwise ca stays empty.
            If m_displayLineNoPrice Then
                ca = "    Sales Ref: " & Me.m_LineNoHeader & "   " & m_LineNoAccountName & " (" & m_LineNoAccountID.ToString & ")"
            End If
            pg.Graphics.DrawString(30, 180, "Date: " & Now.ToString(settings.getDisplayDateformat) & ca)



            ' Left edge of the right-hand column for description, field labels, values and the
            ' specification table; the space to its left holds the item image.
            Dim xStartHeaderColumn2 As Single = 265
            Dim yPos As Single

            'rectangle for item number, item description, item price, item desc
            Dim itemDescHeight As Single = pg.Height
            ' The item panel runs from y 205 to 50 units above the page bottom: a page 842 high
            ' gives a panel 842 - 50 - 205 = 587 high.
            itemDescHeight = itemDescHeight - 50 - 205

            pg.Graphics.DrawRoundRect(20, 205, 570, itemDescHeight, 5, 5, Obmevel.Drawing.PaintMode.Fill)

            ''item description
            txt = New Obmevel.Drawing.Layout.Text.Text
            txt.Interval = 2.0!
            txt.AddContent(vbCr)
            ' The description spans from x 265 to the page's right edge; two blank lines follow it
            ' before the field block at y 255.
            txt.Width = pg.Width - xStartHeaderColumn2
            txt.Left = xStartHeaderColumn2
            txt.Top = 215
            txt.Spacings.Bottom = 10
            txt.Style = styleCaption
            txt.AddContent(txtItemNoDescription.Text)
            txt.AddContent(vbCr)
            txt.AddContent(vbCr)
            txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

            txt.Measure(pg.Graphics)
            txt.Draw(pg.Graphics)

            ''item number
            txt = New Obmevel.Drawing.Layout.Text.Text
            ' Grey labels in a 55-wide block at x 265; their values are drawn in a separate block
            ' at x 350 on the same lines.
            txt.Interval = 2.0!
            txt.Style = styleFieldName
            txt.AddContent("ItemNumber:")
            txt.AddContent(vbCr)
            txt.AddContent("Price:")
            txt.Left = xStartHeaderColumn2
            txt.Top = 255
            txt.Width = 55
            txt.Spacings.Bottom = 10
            txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

            txt.Measure(pg.Graphics)
            txt.Draw(pg.Graphics)

            ''price
            txt = New Obmevel.Drawing.Layout.Text.Text
            txt.Interval = 2.0!
            txt.Width = pg.Width - 350
            txt.Left = 350
            txt.Top = 255
            txt.Spacings.Bottom = 10
            txt.Style = styleBody
            txt.AddContent(m_itemno)
            txt.AddContent(vbCr)
            ' Tag holds the price text captured before the "Price:" run was added, so the PDF
            ' shows only the amount next to its own label.
            txt.AddContent(txtUnitPrice.Tag)
            txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

            txt.Measure(pg.Graphics)
            txt.Draw(pg.Graphics)

            Dim jp As Byte() = getJPGFromImageControl(imgItemImage.Source)
            ' The on-screen width of the image control decides how the picture is placed in the
            ' PDF.
            Dim newImageStart As Single = imgItemImage.ActualWidth


            'get the width of the rectangle
            Dim endRect As Single = xStartHeaderColumn2 - 30

            ' endRect is 265 - 30 = 235, and the result is half the space the control leaves, with
            ' 30 as the lowest value. A control 175 wide gives 30 and one 100 wide gives 67.5; the
            ' value is then passed to DrawImage.
            Dim MiddleImage As Single = (endRect - newImageStart) / 2
            If MiddleImage < 30 Then
                MiddleImage = 30
            End If


            If jp IsNot Nothing Then
                'Create MemoryStream from Byte()
                Dim ms As New IO.MemoryStream(jp)
                ms.Position = 0

                'Create image from memory stream
                Dim mimg As System.Drawing.Image = System.Drawing.Bitmap.FromStream(ms)
                pg.Graphics.DrawImage(mimg, 100, MiddleImage, 230, mimg.Width, mimg.Height)
            End If

            'item description
            Dim j As Integer = 0
            Dim addCol As Boolean = True
            ' The table is created on the first row only. Each row adds a 3% bullet cell and a 97%
            ' text cell, and the table is reset and re-measured at a width of 590 - 265 - 2 = 323,
            ' so after the loop its Height covers every row.
            For j = 0 To dsCatalog.Tables(4).Rows.Count - 1

                If addCol Then
                    tblCatalog = New Obmevel.Drawing.Layout.Table.Table

                    tblCatalog.CellPaddings = New Obmevel.Drawing.Layout.Paddings(3)
                    tblCatalog.Left = xStartHeaderColumn2
                    tblCatalog.Top = 290

                End If

                rwCatalog = tblCatalog.AddRow
                clCatalog = rwCatalog.AddCell
                clCatalog.WidthPercentage = 3
                clCatalog.BackColor = System.Drawing.Color.White
                clCatalog.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                txt = clCatalog.AddText
                txt.Style = styleBody
                txt.AddContent(Chr(149))
                txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                clCatalog = rwCatalog.AddCell
                clCatalog.WidthPercentage = 97.0
                clCatalog.BackColor = System.Drawing.Color.White
                txt = clCatalog.AddText
                txt.Style = styleBody
                txt.AddContent(dsCatalog.Tables(4).Rows(j).Item("LineDescription").ToString)
                txt.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                tblCatalog.DropLayout()
                tblCatalog.Width = 590 - xStartHeaderColumn2 - 2
                tblCatalog.Measure(pg.Graphics)

                addCol = False


            Next


            ' With no specification lines tblCatalog stays Nothing, so drawing and reading its
            ' height happen only when rows exist.
            If dsCatalog.Tables(4).Rows.Count > 0 Then
                tblCatalog.Draw(pg.Graphics)
                yPos = tblCatalog.Height
            End If

            ' The body starts at least 125 units below the table top: no table gives 290 + 125 +
            ' 20 = 435, and a table 200 high gives 510.
            If yPos < 125 Then
                yPos = 125
            End If

            Dim BodyYPos As Single = 290 + yPos + 20

            'item summary
            txt = New Obmevel.Drawing.Layout.Text.Text
            ' The caption uses the label's current text, which carries the character counts while
            ' edit mode is on.
            txt.Style = styleCaptionOrange
            txt.AddContent(Me.lblDisplayDescription2.Text)
            txt.Left = 30
            txt.Top = BodyYPos
            txt.AddContent(vbCr)
            txt.Style = styleBody
            txt.AddContent(vbCr)
            txt.AddContent(txtDisplaySummary.Text)
            txt.Width = 550
            txt.Measure(pg.Graphics)
            txt.Draw(pg.Graphics)


            'shipping
            txt = New Obmevel.Drawing.Layout.Text.Text
            txt.Style = styleCaptionOrange
            txt.AddContent(Me.lblShipping.Text)
            txt.Left = 30
            ' The shipping block is fixed at 135 units above the page bottom, whatever the length
            ' of the summary above it.
            txt.Top = pg.Height - 135
            txt.AddContent(vbCr)
            txt.Style = styleBody
            txt.AddContent(vbCr)
            txt.AddContent(txtShippingInfo.Text)
            txt.AddContent(vbCr)
            ' Weight, brand, colour and material lines are added only when their on-screen text is
            ' not empty; the category line is always added.
            If txtWeight.Text.Length > 0 Then
                txt.AddContent(txtWeight.Text)
                txt.AddContent(vbCr)
            End If
            txt.AddContent(txtCategory.Text)
            txt.AddContent(vbCr)
            If txtBrand.Text.Length > 0 Then
                txt.AddContent(txtBrand.Text)
                txt.AddContent(vbCr)
            End If
            If txtColour.Text.Length > 0 Then
                txt.AddContent(txtColour.Text)
                txt.AddContent(vbCr)
            End If
            If txtMaterial.Text.Length > 0 Then
                txt.AddContent(txtMaterial.Text)
                txt.AddContent(vbCr)
            End If
            txt.Width = 550
            txt.Measure(pg.Graphics)
            txt.Draw(pg.Graphics)


            'add footer
            Dim i As Integer = 0
            ' Walks every page and adds the standard footer; i is raised before the call, so page
            ' numbers start at 1. Only one page is ever added here, so the loop runs once.
            Dim cc = pdf.Pages.Content.Size
            While i < cc
                pg = pdf.Pages.Content(i)
                i = i + 1
                pdfFunctions.StandFooter(txt, i, cc, pg, -1)
                pg.Graphics.Flush()
            End While

            ' The name is the item number and the description plus either a shortened, lower-case
            ' price type or, in line-number mode, the sales reference.
            Dim strFilename As String = m_itemno & "_" & Strings2.StandardFileName(txtItemNoDescription.Text)
            If Not m_displayLineNoPrice Then
                strFilename = strFilename & "_" & Strings2.subString(2, cmbPriceType.Text).ToLower


            Else
                strFilename = strFilename & "_" & m_LineNoHeader

            End If

            ' The file is written directly into filePath, and FileMode.Create replaces any file
            ' that already has this name.
            fullPath = filePath & "\" & strFilename & ".pdf"

            Dim fs As New IO.FileStream(fullPath, IO.FileMode.Create, IO.FileAccess.Write)
            pdf.Generate(fs)
            fs.Close()

            lblPDFfilename.Text = "file: " & strFilename & ".pdf"

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToGenerateDocument(Title), ex, False)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns fileName with a counter suffix that no PDF in filePath uses yet. It checks name.pdf
    ''' first, then name_1.pdf, name_2.pdf and so on by recursion: when A.pdf and A_1.pdf exist, the
    ''' result is A_2.
    ''' </summary>
    Private Function GetFileName(ctr As Integer, fileName As String) As String

        If ctr = 0 Then
            If My.Computer.FileSystem.FileExists(IO.Path.Combine(filePath, fileName & ".pdf")) Then
                ctr = ctr + 1
                Return GetFileName(ctr, fileName)
            End If
        Else
            If My.Computer.FileSystem.FileExists(IO.Path.Combine(filePath, fileName & "_" & ctr.ToString & ".pdf")) Then
                ctr = ctr + 1
                Return GetFileName(ctr, fileName)
            End If
        End If

        If ctr > 0 Then
            Return fileName & "_" & ctr.ToString
        End If

        Return fileName
    End Function


    ''' <summary>
    ''' Ignored while lf is 0. Otherwise it stores the new TypeID and reloads the same item at the
    ''' new price type.
    ''' </summary>
    Private Sub cmbPriceType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If

        m_priceTypeID = cmbPriceType.SelectedValue
        loadItemCatalogDetails(m_itemno, cmbPriceType.SelectedValue)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The value and display paths must be set before ItemsSource so the combo binds its rows to
    ''' TypeID and Type. Setting SelectedValue selects the row whose TypeID matches, and nothing
    ''' when none does. Any failure is logged, returns False and stops Page_Loaded.
    ''' </summary>
    Private Function loadValueRanges() As Boolean
        'combo price types
        Try
            cmbPriceType.SelectedValuePath = "TypeID"
            cmbPriceType.DisplayMemberPath = "Type"
            cmbPriceType.ItemsSource = Functions1.SalePriceTypes().DefaultView
            cmbPriceType.SelectedValue = m_priceTypeID

            dtCategory = AttributeCache.ItemCategoryAsIndentedTreeStructure()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Price Types"), ex, False)
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Loads the picked entry's text as an item number. It is ignored while lf is 0, which is how
    ''' setHeader's reordering of the list avoids starting another load.
    ''' </summary>
    Private Sub cmbSearchIndex_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If


        Dim rr As Integer = cmbSearchIndex.SelectedIndex
        If rr < 0 Then
            Exit Sub
        End If

        If e.AddedItems.Count > 0 Then
            loadItemCatalogDetails(e.AddedItems(0).ToString, cmbPriceType.SelectedValue)
        End If
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Enter loads the combo's current text, but only when an entry is selected.
    ''' </summary>
    Private Sub cmbSearchIndex_Keydown(sender As Object, e As KeyEventArgs)
        If lf = 0 Then
            Exit Sub
        End If

        If e.Key = Key.Enter Or e.Key = Key.Enter Or e.Key = Key.Return Then

            Dim rr As Integer = cmbSearchIndex.SelectedIndex
            If rr < 0 Then
                Exit Sub
            End If

            loadItemCatalogDetails(cmbSearchIndex.Text, cmbPriceType.SelectedValue)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Loads the text currently shown in the search combo; nothing happens while no entry is
    ''' selected.
    ''' </summary>
    Private Sub btnFind_Click(sender As Object, e As RoutedEventArgs)
        Dim rr As Integer = cmbSearchIndex.SelectedIndex
        If rr < 0 Then
            Exit Sub
        End If

        loadItemCatalogDetails(cmbSearchIndex.Text, cmbPriceType.SelectedValue)

    End Sub

    ''' <summary>
    ''' Opens the wildcard search as a modal Windows Forms dialog and loads the chosen item at the
    ''' current price type; the dialog is disposed whatever the outcome.
    ''' </summary>
    Private Sub btnViewAdditionalSearch_Click(sender As Object, e As RoutedEventArgs)

        'find items catalog page with wildcard
        Dim invSearch1 As New frmInvSearch1
        invSearch1.ShowDialog()
        If invSearch1.DialogResult = Forms.DialogResult.OK Then
            If invSearch1.find Then
                loadItemCatalogDetails(invSearch1.findItem, m_priceTypeID)
            End If
        End If
        invSearch1.Dispose()
    End Sub

    ''' <summary>
    ''' Clears the saved-file tooltip and reloads the current item from the server, which drops any
    ''' unsaved summary text.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        lblPDFfilename.ToolTip = ""
        loadItemCatalogDetails(m_itemno, m_priceTypeID)
    End Sub

    ''' <summary>
    ''' Reads one item number per line from a file named after the page in the local program-data
    ''' folder. A missing file leaves the list as it is; a read error is logged and returns False.
    ''' </summary>
    Private Function loadInvStat99() As Boolean
        Try

            'load index
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData & "\" & Name & "_index99.txt") Then
                cmbSearchIndex.Items.Clear()

                Dim sr As New IO.StreamReader(filepaths.LocalUserProgramData & "\" & Name & "_index99.txt", True)
                Dim str As String

                While sr.Peek <> -1
                    str = sr.ReadLine()
                    cmbSearchIndex.Items.Add(str)
                End While
                sr.Close()
            End If



        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadSavedIndexFile(Title), ex, False)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' KeepAlive False means the journal does not keep this instance, so coming back creates a new
    ''' page.
    ''' </summary>
    Private Sub MouseUp_NavItemNumber(sender As Object, e As MouseButtonEventArgs)
        KeepAlive = False  'dont keep this page
        Dim parentFolder As NavigationService
        parentFolder = NavigationService.GetNavigationService(Me)
        Dim FindParentFolder As New ItemDetailsPage(m_itemno)
        parentFolder.Navigate(FindParentFolder)
    End Sub

    Private Sub MouseUp_NavItemPriceList(sender As Object, e As MouseButtonEventArgs)
        Dim frmPriceTypes As New ItemSalePricesPage(m_itemno, "sales")
        NavigationService.Navigate(frmPriceTypes)
    End Sub

    ''' <summary>
    ''' The clicked TextBlock's text must be an absolute URI; otherwise the Uri constructor throws
    ''' UriFormatException, which nothing here catches.
    ''' </summary>
    Private Sub MouseUp_HyperLinkWebsite(sender As Object, e As MouseButtonEventArgs)
        Dim txtBlock As TextBlock = CType(e.Source, TextBlock)
        Dim uri1 As New Uri(txtBlock.Text, UriKind.Absolute)
        NavigationService.Navigate(uri1)

    End Sub

    ''' <summary>
    ''' Underlines the hovered link TextBlock; MouseLeave_HyperLinkUnderline removes it again.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim txtBlock As TextBlock = CType(e.Source, TextBlock)
        txtBlock.TextDecorations = System.Windows.TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim txtBlock As TextBlock = CType(e.Source, TextBlock)
        txtBlock.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' The single reload path for the page: it resets the image position, fetches the DataSet and
    ''' refreshes header, price, image, specification list and body. Errors are logged and leave the
    ''' controls as they were.
    ''' </summary>
    Private Sub loadItemCatalogDetails(itemno As String, PriceTypeID As Integer)
        Try
            m_imageIndex = 0
            m_itemno = itemno

            txtCaptionText.Text = "Status"

            ' A channel is created for this one call and closed right after, the same pattern
            ' every service call on this page uses.
            Dim ws As IOperations = globals2.ChannelFactoryOp.CreateChannel
            dsCatalog = ws.CatItemLoad(itemno, PriceTypeID, My.Settings.UserID, globals1.m_UserS)
            CType(ws, System.ServiceModel.ICommunicationObject).Close()

            ' False means the item was not found. The later steps read Tables(0).Rows(0), so they
            ' must not run in that case.
            If setHeader(itemno) = False Then
                Exit Sub
            End If

            'image
            setImage(0)

            setSpecification()

            'body
            setBody()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Header"), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick the PDF output folder, starting in the current one when it exists.
    ''' </summary>
    Private Sub MouseUp_DocumentFilePath(sender As Object, e As MouseButtonEventArgs)
        Dim dlg As New System.Windows.Forms.FolderBrowserDialog

        If My.Computer.FileSystem.DirectoryExists(filePath) Then
            dlg.SelectedPath = filePath
        End If

        If dlg.ShowDialog = Forms.DialogResult.OK Then
            filePath = dlg.SelectedPath
            lblpdfFilepath.Text = filePath
        End If
    End Sub

    ''' <summary>
    ''' Checks the file still exists, then starts a process on the file path so the application
    ''' registered for its type opens it.
    ''' </summary>
    Private Sub MouseUp_HyperLinkPDF(sender As Object, e As MouseButtonEventArgs)
        If My.Computer.FileSystem.FileExists(fullPath) = False Then
            MessageBox.Show("File not found", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Try
            Dim objProcess As New System.Diagnostics.Process()
            Dim objProcessStartInfo As New System.Diagnostics.ProcessStartInfo(fullPath)
            objProcess.StartInfo = objProcessStartInfo
            objProcess.Start()
        Catch ex As Exception
            MessageBox.Show("Unable to open file with error: " & ex.ToString, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub

    Private Sub chkEdit_Click(sender As Object, e As RoutedEventArgs)
        setEditMode(chkEdit.IsChecked)
    End Sub

    ''' <summary>
    ''' True turns on summary editing and the new-specification entry and switches the list style to
    ''' the editable template; False reverses all of this. Both styles are looked up by key in the
    ''' page resources.
    ''' </summary>
    Private Sub setEditMode(mode As Boolean)
        If mode Then
            setSummaryDescriptionText()
            txtDisplaySummary.IsReadOnly = False
            txtDisplaySummary.BorderBrush = Brushes.LightBlue
            txtDisplaySummary.BorderThickness = New Thickness(1)
            txtDisplaySummary.ToolTip = "Product summary"
            btnUpdateSummary.Visibility = Windows.Visibility.Visible
            txtNewSpecBullet1.Visibility = Windows.Visibility.Visible
            txtNewSpec1.Visibility = Windows.Visibility.Visible

            txtNewSpec1.BorderBrush = Brushes.LightGray

            ListBoxSpecification.ItemContainerStyle = Resources("ListBoxCatalogStyle")

        Else
            lblDisplayDescription2.Text = "Product Description"
            ListBoxSpecification.ItemContainerStyle = Resources("ListBoxCatalogStyleNonEdit")
            txtDisplaySummary.BorderBrush = Brushes.White
            txtDisplaySummary.BorderThickness = New Thickness(0)
            txtDisplaySummary.IsReadOnly = True
            btnUpdateSummary.Visibility = Windows.Visibility.Collapsed
            txtDisplaySummary.ToolTip = Nothing
            txtNewSpecBullet1.Visibility = Windows.Visibility.Collapsed
            txtNewSpec1.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

    Private Sub btnUpdateSummary_Click(sender As Object, e As RoutedEventArgs)
        upDateText()
    End Sub

    ''' <summary>
    ''' Sends only the summary text. A result of 0 means the server failed and nothing changes
    ''' locally. On success table 1 takes the new text, so HasUpdatedRow no longer sees a
    ''' difference.
    ''' </summary>
    Private Sub upDateText()
        Try
            Dim result As Integer
            Dim ws As IOperations = globals2.ChannelFactoryOp.CreateChannel
            result = ws.CatTextUpdate(m_itemno, "", txtDisplaySummary.Text, "", My.Settings.UserID, globals1.m_UserS)
            CType(ws, System.ServiceModel.ICommunicationObject).Close()

            If result = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            Else
                txtCaptionText.Text = Strings1.RecordUpdated
                dsCatalog.Tables(1).Rows(0).Item("DisplayDescription") = txtDisplaySummary.Text
                dsCatalog.AcceptChanges()
            End If

            dsCatalog.AcceptChanges()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
        End Try
    End Sub

    Private Sub txtDisplaySummary_TextChanged(sender As Object, e As TextChangedEventArgs)
        setSummaryDescriptionText()
    End Sub

    ''' <summary>
    ''' In edit mode the label shows used and remaining characters: 1700 characters gives Characters
    ''' 1700 and Remaining 50. Text over 1750 is cut to 1750, which raises TextChanged again; at
    ''' exactly 1750 neither branch runs, so the yellow warning stays until the text drops below
    ''' 1750.
    ''' </summary>
    Private Sub setSummaryDescriptionText()

        If chkEdit.IsChecked = True Then
            lblDisplayDescription2.Text = "Product Description (Characters " & txtDisplaySummary.Text.Length.ToString & "  Remaining " & (1750 - Convert.ToInt32(txtDisplaySummary.Text.Length)).ToString & ")"
            If (txtDisplaySummary.Text.Length.ToString) > 1750 Then
                txtDisplaySummary.ToolTip = "Too many characters"
                txtDisplaySummary.Background = Brushes.Yellow
                txtDisplaySummary.Text = txtDisplaySummary.Text.Substring(0, 1750)
                txtDisplaySummary.SelectionStart = 1750
            ElseIf (txtDisplaySummary.Text.Length.ToString) < 1750 Then
                txtDisplaySummary.ToolTip = "product description"
                txtDisplaySummary.Background = Brushes.White

            End If
        Else
            lblDisplayDescription2.Text = "Product Description"
        End If

    End Sub

    ''' <summary>
    ''' Turns image-link text blue on hover; MouseLeave_HyperLinkImageTextBlock sets it back to
    ''' black.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkImageTextBlock(sender As Object, e As MouseEventArgs)
        Dim txtBlock As TextBlock = CType(e.Source, TextBlock)
        txtBlock.Foreground = Brushes.Blue
    End Sub

    Private Sub MouseLeave_HyperLinkImageTextBlock(sender As Object, e As MouseEventArgs)
        Dim txtBlock As TextBlock = CType(e.Source, TextBlock)
        txtBlock.Foreground = Brushes.Black
    End Sub

    ''' <summary>
    ''' Only the file name of the picked image is stored, not its folder. getImage later finds the
    ''' file by combining CatalogImagePath, the row's RelativePath and this name.
    ''' </summary>
    Private Sub Click_ImageFileFolder(sender As Object, e As RoutedEventArgs)
        Try

            Dim dlg As New Microsoft.Win32.OpenFileDialog

            If My.Computer.FileSystem.DirectoryExists(My.Settings.CatalogImagePath) Then
                dlg.InitialDirectory = My.Settings.CatalogImagePath
            End If
            dlg.CheckPathExists = True
            dlg.Filter = "Image Files (JPEG,GIF,BMP,PNG,ICO)|*.jpg;*.jpeg;*.gif;*.bmp;*.png;*ico"
            dlg.FilterIndex = 2    'index starts at 1
            dlg.FileName = ""

            'run the file dialog , copy files
            If dlg.ShowDialog = True Then
                insertImageFileName(System.IO.Path.GetFileName(dlg.FileName))
            End If

        Catch ex As Exception
            Dim strMessage As String = Title & " , Error  - unable to select backup file "
            ErrorLog.WriteMsg(strMessage, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' The new image gets the next view number, one more than the rows already in table 2, and at
    ''' most 7 are allowed: 6 existing images give view 7, while 7 give 8 and are refused.
    ''' </summary>
    Private Sub insertImageFileName(filename As String)

        Try
            Dim result As Long   'item image ID
            Dim ViewID As Integer

            'Item no
            'image file name
            If dsCatalog.Tables.Count = 0 Then
                ViewID = 1
            Else
                ViewID = dsCatalog.Tables(2).Rows.Count + 1
            End If

            If ViewID > 7 Then
                MessageBox.Show("Maximum 7 image records have been reached", "Item Image Insert", MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If

            result = imageInsertDB(m_itemno, filename, ViewID)
            If result = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If

            ' The reload brings in the new row, and the last row is shown on the assumption that
            ' the server returns the new image last.
            loadItemCatalogDetails(m_itemno, m_priceTypeID)

            'set image
            m_imageIndex = dsCatalog.Tables(2).Rows.Count - 1
            setImage(m_imageIndex)


        Catch ex As Exception
            Dim strMessage As String = Title & " , Error  - unable to insert insert image details "
            ErrorLog.WriteMsg(strMessage, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the value from the service's insert call; callers read 0 as a server failure.
    ''' </summary>
    Private Function imageInsertDB(ItemNo As String, file As String, ViewID As Integer) As Long
        Dim result As Long

        Dim ws As IOperations = globals2.ChannelFactoryOp.CreateChannel
        result = ws.CatImgUpdate(0, ItemNo, file, "", ViewID, "insert", My.Settings.UserID, globals1.m_UserS)
        CType(ws, System.ServiceModel.ICommunicationObject).Close()

        Return result
    End Function

    ''' <summary>
    ''' Deletes the image record shown at m_imageIndex; the reload that follows sets the index back
    ''' to 0.
    ''' </summary>
    Private Sub btnDeleteImage_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim result As Integer
            Dim ws As IOperations = globals2.ChannelFactoryOp.CreateChannel
            result = ws.CatImgUpdate(dsCatalog.Tables(2).Rows(m_imageIndex).Item("RecordID"), "", "", "", 0, "delete", My.Settings.UserID, globals1.m_UserS)
            CType(ws, System.ServiceModel.ICommunicationObject).Close()

            If result = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            Else

                loadItemCatalogDetails(m_itemno, m_priceTypeID)
                txtCaptionText.Text = Strings1.RecordDeleted
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToDelete(Title), ex, False)
        End Try

    End Sub


    ''' <summary>
    ''' An item that is not found returns False after showing the not-found state, so the caller
    ''' stops there. On a single match, the item number is moved to the top of the recent list.
    ''' </summary>
    Private Function setHeader(itemno As String) As Boolean
        'set header 

        If dsCatalog.Tables(0).Rows.Count = 0 Then
            'item number not found
            setInventoryItemNotFound(itemno)
            Return False
        End If

        ' Details and the recent list are filled only for exactly one row. With more rows they
        ' keep their previous values, yet the price section still runs and True is returned.
        If dsCatalog.Tables(0).Rows.Count = 1 Then
            setInventoryCatalogDetails()

            If dsCatalog.Tables(0).Rows(0).Item("Discontinued") Then
                txtItemNo.Background = Brushes.Yellow
                txtItemNo.ToolTip = "Discontinued"
            Else
                txtItemNo.ToolTip = "item number"
                txtItemNo.Background = Brushes.White
            End If


            'search index
            lf = 0
            ' lf is set to 0 around the list change so that removing and re-inserting the entry
            ' does not start a load; the newest item ends up first, without duplicates.
            If itemno <> "" Then
                removeItemSearchValue(itemno)
                cmbSearchIndex.Items.Insert(0, itemno)

            End If
            lf = 1


        End If

        'unit price
        If m_displayLineNoPrice = False Then
            ' In line-number mode the price comes from the public fields set by the creator, not
            ' from table 3.
            If dsCatalog.Tables(3).Rows.Count = 0 Then
                'price not found
                setUnitPriceNotFound()
            Else
                setUnitPrice()
            End If
        Else
            setLineNoUnitPrice()

        End If

        Return True
    End Function

    ''' <summary>
    ''' Removes one match per call and calls itself again until none is left, so the recursion goes
    ''' as deep as there are copies of the string.
    ''' </summary>
    Private Function removeItemSearchValue(searchStr As String) As Boolean
        'recursive function to remove all instances of the given string in the combobox index
        'There is no way to remove all instances of a string in the itemcollection so need to do recursion

        If cmbSearchIndex.Items.Contains(searchStr) Then
            cmbSearchIndex.Items.Remove(searchStr)
            removeItemSearchValue(searchStr)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Writes the item number and description, and ensures table 1 has a row so that later reads of
    ''' Rows(0), as in HasUpdatedRow, upDateText and setBody, do not fail.
    ''' </summary>
    Private Sub setInventoryCatalogDetails()
        'itemno
        txtItemNo.Inlines.Clear()

        Dim run1 As New Documents.Run("Item No:  ")
        run1.Foreground = Brushes.DarkGray

        Dim run3 As New Documents.Run(m_itemno)
        run3.Foreground = Brushes.Black

        txtItemNo.Inlines.Add(run1)
        txtItemNo.Inlines.Add(run3)

        'header
        txtItemNoDescription.Text = dsCatalog.Tables(0).Rows(0).Item("ItemDesc")
        m_itemUomID = dsCatalog.Tables(0).Rows(0).Item("uomID")   ''to price items

        'item description
        If dsCatalog.Tables(1).Rows.Count = 0 Then
            ' A blank row stands in for a missing display text, and AcceptChanges marks it
            ' unchanged, so the edit check compares against an empty summary.
            Dim rr As DataRow = dsCatalog.Tables(1).NewRow
            rr.Item("DisplayTitle") = ""
            rr.Item("DisplayDescription") = ""
            rr.Item("BodyText") = ""
            rr.Item("DateRaised") = Now
            rr.Item("LastUpdated") = Now
            dsCatalog.Tables(1).Rows.Add(rr)
            dsCatalog.AcceptChanges()
            dsCatalog.AcceptChanges()
        End If

    End Sub

    ''' <summary>
    ''' Marks the number as not found in the header and shows the not-found image; price, body and
    ''' specification keep whatever the previous item left there.
    ''' </summary>
    Private Sub setInventoryItemNotFound(itemno)
        txtCaptionText.Text = Strings1.RecordNotFound

        'itemno
        txtItemNo.Inlines.Clear()

        Dim run1 As New Documents.Run("Item No:  ")
        run1.Foreground = Brushes.DarkGray

        Dim run3 As New Documents.Run(itemno + " - " + Strings1.RecordNotFound)
        run3.Foreground = Brushes.Black
        run3.Background = Brushes.Yellow

        txtItemNo.Inlines.Add(run1)
        txtItemNo.Inlines.Add(run3)

        imgItemImage.Source = getImageNotFound(itemno)
    End Sub

    ''' <summary>
    ''' Shows the currency symbol and n.a.; Tag takes that text before the "Price:" label is
    ''' inserted in front of it.
    ''' </summary>
    Private Sub setUnitPriceNotFound()

        txtCaptionText.Text = "Item Sale Price: n.a."
        txtUnitPrice.Inlines.Clear()

        Dim run2 As New Documents.Run("Price:  ")
        run2.Foreground = Brushes.DarkGray

        Dim run4 As New Documents.Run(My.Settings.CurrencySymbol)
        run4.FontSize = 12
        Dim run5 As New Documents.Run("n.a.")
        run5.Foreground = Brushes.DarkBlue
        run5.FontSize = 14

        txtUnitPrice.Inlines.Add(run4)
        txtUnitPrice.Inlines.Add(run5)

        txtUnitPrice.Tag = txtUnitPrice.Text

        txtUnitPrice.Inlines.InsertBefore(run4, run2)

    End Sub

    ''' <summary>
    ''' One price row shows amount and unit. Several rows show only the first and last, in the order
    ''' the server returns them: rows 12.5 box and 3 each give "12.50 (box)  - 3.00 (each)", each
    ''' amount led by the currency symbol. The caption and tooltip give the number of rows.
    ''' </summary>
    Private Sub setUnitPrice()
        txtUnitPrice.Inlines.Clear()

        Dim run2 As New Documents.Run("Price:  ")
        run2.Foreground = Brushes.DarkGray

        Dim run5 As New Documents.Run()
        run5.Foreground = Brushes.DarkBlue
        run5.FontSize = 14
        If dsCatalog.Tables(3).Rows.Count = 1 Then
            run5.Text = My.Settings.CurrencySymbol + Convert.ToDecimal(dsCatalog.Tables(3).Rows(0).Item("UnitPrice")).ToString("N2") + " " + dsCatalog.Tables(3).Rows(0).Item("Unit")
        ElseIf dsCatalog.Tables(3).Rows.Count > 1 Then
            Dim str1 As String = My.Settings.CurrencySymbol + Convert.ToDecimal(dsCatalog.Tables(3).Rows(0).Item("UnitPrice")).ToString("N2") + " (" + dsCatalog.Tables(3).Rows(0).Item("Unit") + ") "
            Dim pc As Integer = dsCatalog.Tables(3).Rows.Count - 1
            Dim str2 As String = My.Settings.CurrencySymbol + Convert.ToDecimal(dsCatalog.Tables(3).Rows(pc).Item("UnitPrice")).ToString("N2") + " (" + dsCatalog.Tables(3).Rows(pc).Item("Unit") + ")"
            run5.Text = str1 & " - " & str2
        End If
        txtUnitPrice.Inlines.Add(run5)
        txtCaptionText.Text = "Price Records: " & dsCatalog.Tables(3).Rows.Count.ToString
        txtUnitPrice.ToolTip = txtCaptionText.Text.ToLower
        txtUnitPrice.Tag = txtUnitPrice.Text  'add in price for PDF construction
        txtUnitPrice.Inlines.InsertBefore(run5, run2)

    End Sub
    ''' <summary>
    ''' Builds the price from the line fields plus the sales reference. Tag includes the reference
    ''' text but not the "Price:" label, because the label is inserted after the Tag is taken.
    ''' </summary>
    Private Sub setLineNoUnitPrice()
        txtUnitPrice.Inlines.Clear()

        Dim run2 As New Documents.Run("Price:  ")
        run2.Foreground = Brushes.DarkGray

        Dim run5 As New Documents.Run()
        run5.Foreground = Brushes.DarkBlue
        run5.FontSize = 14

        run5.Text = Me.m_LinePriceCurrencySymbol & Convert.ToDecimal(Me.m_LinePrice).ToString("N2") & " " & Me.m_LineNoUnit
        txtUnitPrice.Inlines.Add(run5)

        Dim run7 As New Documents.Run(";  (Sales Ref: ")
        run7.Foreground = Brushes.DarkGray

        Dim run8 As New Documents.Run(Me.m_LineNoHeader & ")")

        txtUnitPrice.Inlines.Add(run7)
        txtUnitPrice.Inlines.Add(run8)

        txtUnitPrice.Tag = txtUnitPrice.Text
        txtUnitPrice.Inlines.InsertBefore(run5, run2)

    End Sub

    ''' <summary>
    ''' KeepAlive True keeps this instance in the journal, so going back returns to the same page
    ''' with its state.
    ''' </summary>
    Private Sub lnkItemCatalog_Click(sender As Object, e As MouseButtonEventArgs)
        'find inventory item catalog
        KeepAlive = True  'keep this page
        Dim parentFolder As NavigationService
        parentFolder = Me.NavigationService.GetNavigationService(Me)
        Dim lnkCatalog As New ItemCatalogImagePage(m_itemno)
        parentFolder.Navigate(lnkCatalog)
    End Sub

    ''' <summary>
    ''' Copies the displayed image to the clipboard; the Source must be a BitmapSource for SetImage
    ''' to accept it.
    ''' </summary>
    Private Sub Click_imgItemImage(sender As Object, e As RoutedEventArgs)
        Clipboard.SetImage(imgItemImage.Source)
    End Sub


    ''' <summary>
    ''' The index may drop below 0 here; setImage clamps it back to 0.
    ''' </summary>
    Private Sub btnPreviousImage_Click(sender As Object, e As RoutedEventArgs)
        m_imageIndex = m_imageIndex - 1
        setImage(m_imageIndex)

    End Sub

    ''' <summary>
    ''' The index may pass the last row here; setImage clamps it to the last row.
    ''' </summary>
    Private Sub btnNextImage_Click(sender As Object, e As RoutedEventArgs)
        m_imageIndex = m_imageIndex + 1
        setImage(m_imageIndex)

    End Sub

    ''' <summary>
    ''' Shows image rows from table 2 and clamps both the argument and m_imageIndex: with 3 images,
    ''' 5 becomes 2 and -1 becomes 0. With no rows the default picture is shown, and any failure
    ''' while loading shows the not-found picture and a failure label.
    ''' </summary>
    Private Sub setImage(index As Integer)
        lblItemImageViewLabel.Text = " no images "

        If dsCatalog.Tables.Count = 0 Then
            'imageError
            m_imageIndex = 0
            imgItemImage.Source = getDefaultImage()
            Exit Sub
        End If

        If dsCatalog.Tables(2).Rows.Count = 0 Then
            'imageError  - no image available
            m_imageIndex = 0
            imgItemImage.Source = getDefaultImage()
            Exit Sub
        End If

        Try
            If index > dsCatalog.Tables(2).Rows.Count - 1 Then
                index = dsCatalog.Tables(2).Rows.Count - 1
                m_imageIndex = dsCatalog.Tables(2).Rows.Count - 1
            ElseIf index < 0 Then
                index = 0
                m_imageIndex = 0
            End If

            imgItemImage.Stretch = Stretch.None
            ' RelativePath and ImageID from the row are joined to CatalogImagePath inside
            ' getImage.
            imgItemImage.Source = getImage(dsCatalog.Tables(2).Rows(index).Item("RelativePath"), dsCatalog.Tables(2).Rows(index).Item("ImageID"))
            imgItemImage.ToolTip = imgItemImage.Source.ToString
            lblItemImageViewLabel.Text = dsCatalog.Tables(2).Rows(index).Item("View")

        Catch ex As Exception

            'imageError
            imgItemImage.Source = getImageNotFound("")

            lblItemImageViewLabel.Text = "Image View Failed"
        End Try

    End Sub

    ''' <summary>
    ''' Loads the bundled not-found picture from the images folder next to the program, and notes in
    ''' the caption when no catalog image path is set.
    ''' </summary>
    Private Function getImageNotFound(imageID As String) As BitmapImage
        If My.Settings.CatalogImagePath = "" Then
            txtCaptionText.Text = "Image file path (URI) not specified "
        End If

        imgItemImage.ToolTip = "file not found: " & imageID

        'define bitmap image
        Dim bitmap = New BitmapImage()

        'set properties
        bitmap.BeginInit()
        ' OnLoad reads the whole file during EndInit, so the file is not held open afterwards.
        bitmap.CacheOption = BitmapCacheOption.OnLoad

        bitmap.UriSource = New System.Uri(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "images", "image_notfound_medium.png"))

        bitmap.EndInit()
        Return bitmap
    End Function

    ''' <summary>
    ''' Joins CatalogImagePath, RelativePath and the image name into an absolute URI, then loads
    ''' whatever URI string ImageCache.FromUrl returns for it. A path that is not absolute makes the
    ''' Uri constructor throw, and setImage catches that.
    ''' </summary>
    Private Function getImage(RelativePath As String, imageID As String) As BitmapImage
        Dim bitmap = New BitmapImage()

        bitmap.BeginInit()
        bitmap.CacheOption = BitmapCacheOption.OnLoad

        Dim u1 As New Uri(IO.Path.Combine(My.Settings.CatalogImagePath, RelativePath, imageID), UriKind.Absolute)
        bitmap.UriSource = New Uri(ImageCache.FromUrl(u1.ToString))      'get or save image in image cache

        bitmap.EndInit()
        Return bitmap

    End Function

    ''' <summary>
    ''' Loads the bundled default item picture shown when an item has no image rows.
    ''' </summary>
    Private Function getDefaultImage() As BitmapImage
        'define bitmap image
        Dim bitmap = New BitmapImage()

        'set properties
        bitmap.BeginInit()
        bitmap.CacheOption = BitmapCacheOption.OnLoad
        bitmap.UriSource = New System.Uri(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "images", "default_item_medium.png"))
        bitmap.EndInit()

        Return bitmap
    End Function

    ''' <summary>
    ''' When loading fails and the control has no source, it shows the bundled download-failed
    ''' picture and puts a download failed prefix on the tooltip; the event is always marked
    ''' handled.
    ''' </summary>
    Private Sub ItemImage_ImageFailed(sender As Object, e As ExceptionRoutedEventArgs)
        Dim img1 As Image = e.Source
        If img1.Source Is Nothing Then
            img1.Source = New BitmapImage(New System.Uri(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "images", "image_download_failed_large.png")))
            If img1.ToolTip Is Nothing Then
                img1.ToolTip = ""
            End If
            imgItemImage.ToolTip = "download failed for " + imgItemImage.ToolTip

        End If

        e.Handled = True


    End Sub

    ''' <summary>
    ''' Binds the list to the DefaultView of table 4, so rows that InsertNewSpec adds and
    ''' btnDeleteListBoxSpec_Click deletes show at once, and SelectedValue gives the row's RecordID.
    ''' </summary>
    Private Sub setSpecification()

        'listbox - specification
        ListBoxSpecification.SelectedValuePath = "RecordID"
        ListBoxSpecification.ItemsSource = dsCatalog.Tables(4).DefaultView

        'set columns - invisible
        dsCatalog.Tables(4).Columns("RecordID").ColumnMapping = System.Data.MappingType.Hidden

        ListBoxSpecification.SelectedIndex = -1
        ListBoxSpecification.BorderThickness = New Thickness(0)
        ListBoxSpecification.BorderBrush = Brushes.White
    End Sub

    ''' <summary>
    ''' Enter in the new-specification box saves the entry, the same as the insert button.
    ''' </summary>
    Private Sub txtNewSpecEntry_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Enter Or e.Key = Key.Return Then
            InsertNewSpec()
            e.Handled = True
        End If
    End Sub

    Private Sub btnInsertNewSpecificationRecord_Click(sender As Object, e As RoutedEventArgs)
        InsertNewSpec()
    End Sub

    ''' <summary>
    ''' Rejects empty text and text that matches an existing line, ignoring letter case. The server
    ''' is called first, and only a non-zero record ID adds the row locally.
    ''' </summary>
    Private Sub InsertNewSpec()
        Try
            If txtNewSpec1.Text = "" Then
                MsgBox("Enter value", MsgBoxStyle.OkOnly, Title)
                txtNewSpec1.Focus()
                Exit Sub
            End If

            Dim ct As Integer
            For ct = 0 To dsCatalog.Tables(4).Rows.Count - 1
                Dim st As String = dsCatalog.Tables(4).Rows(ct).Item("LineDescription")

                If String.Compare(txtNewSpec1.Text, st, True) = 0 Then
                    MessageBox.Show("Attribute exists. ", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                    txtNewSpec1.Focus()
                    Exit Sub
                End If
            Next

            Dim recordId As Long = insertSpecification(m_itemno, txtNewSpec1.Text)

            If recordId = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If

            Dim newRow As DataRow = dsCatalog.Tables(4).NewRow
            newRow.Item("RecordID") = recordId
            newRow.Item("LineDescription") = txtNewSpec1.Text
            dsCatalog.Tables(4).Rows.Add(newRow)
            dsCatalog.AcceptChanges()

            txtNewSpec1.Text = ""

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToSaveRecord(Title), ex, False)
        End Try
    End Sub


    ''' <summary>
    ''' Finds the container of the list's current item, the ContentPresenter inside it and the
    ''' txtbox1 element of the SpecEditable template. It then pushes the edited text into the bound
    ''' row and sends it with the selected item's RecordID.
    ''' </summary>
    Private Sub btnUpdateListBoxSpec_Click(sender As Object, e As RoutedEventArgs)

        'get record ID of selected item

        Dim lbi As DataRowView = ListBoxSpecification.Items.CurrentItem
        Dim lbI1 As ListBoxItem = ListBoxSpecification.ItemContainerGenerator.ContainerFromItem(lbi)

        Dim templ As System.Windows.DataTemplate

        Dim t As ContentPresenter = GetObjectOfTypeInVisualTree(Of ContentPresenter)(lbI1)

        templ = Resources("SpecEditable")

        Dim txt1 As TextBox
        txt1 = templ.FindName("txtbox1", t)

        Dim binding1 As System.Windows.Data.BindingExpression
        binding1 = txt1.GetBindingExpression(TextBox.TextProperty)
        binding1.UpdateSource()

        Dim updateID As Integer
        updateID = updateSpecification(ListBoxSpecification.SelectedValue, txt1.Text)

        If updateID = 0 Then
            txtCaptionText.Text = StringsE.TrnFailedAtServer
            Exit Sub
        End If

    End Sub


    ''' <summary>
    ''' The server delete must succeed before the row at the selected index is deleted and accepted
    ''' locally.
    ''' </summary>
    Private Sub btnDeleteListBoxSpec_Click(sender As Object, e As RoutedEventArgs)

        Dim rr As Integer = ListBoxSpecification.SelectedIndex
        Dim result As Integer = deleteSpecification(ListBoxSpecification.SelectedValue)

        If result = 0 Then
            txtCaptionText.Text = StringsE.TrnFailedAtServer
            Exit Sub
        End If

        dsCatalog.Tables(4).Rows(rr).Delete()
        dsCatalog.AcceptChanges()

    End Sub

    ''' <summary>
    ''' Every failure, thrown or reported by the server, gives 0, so the caller handles both the
    ''' same way.
    ''' </summary>
    Private Function deleteSpecification(RecordID As Long) As Integer

        Try
            Dim result As Integer
            Dim ws As IOperations = globals2.ChannelFactoryOp.CreateChannel
            result = ws.CatSpecUpdate("", "", RecordID, "delete", My.Settings.UserID, globals1.m_UserS)
            CType(ws, System.ServiceModel.ICommunicationObject).Close()
            Return result

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToDelete(Title), ex, False)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Sends new text for one specification record; any exception is logged and gives 0.
    ''' </summary>
    Private Function updateSpecification(RecordID As Long, txt As String) As Integer

        Try
            Dim result As Integer
            Dim ws As IOperations = globals2.ChannelFactoryOp.CreateChannel
            result = ws.CatSpecUpdate("", txt, RecordID, "update", My.Settings.UserID, globals1.m_UserS)
            CType(ws, System.ServiceModel.ICommunicationObject).Close()
            Return result

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Returns the new record ID, which InsertNewSpec stores in the local row so later updates and
    ''' deletes reach the right record.
    ''' </summary>
    Private Function insertSpecification(itemNo As String, txt As String) As Long
        'returns 0 on fail
        Try
            Dim result As Long
            Dim ws As IOperations = globals2.ChannelFactoryOp.CreateChannel
            result = ws.CatSpecUpdate(itemNo, txt, 0, "insert", My.Settings.UserID, globals1.m_UserS)
            CType(ws, System.ServiceModel.ICommunicationObject).Close()
            Return result

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToAddRecord(Title), ex, False)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Depth-first search through the visual tree that returns the first descendant of type T in
    ''' child order, or Nothing when there is none.
    ''' </summary>
    Private Function GetObjectOfTypeInVisualTree(Of T As DependencyObject)(dpob As DependencyObject) As T
        Dim count As Integer = VisualTreeHelper.GetChildrenCount(dpob)
        Dim myObj As DependencyObject
        Dim myValue As T
        For i As Integer = 0 To count - 1
            myObj = VisualTreeHelper.GetChild(dpob, i)
            myValue = TryCast(myObj, T)
            If (myValue IsNot Nothing) Then
                Return myValue
            Else
                myValue = GetObjectOfTypeInVisualTree(Of T)(myObj)
                If (myValue IsNot Nothing) Then
                    Return myValue
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the price table as text to the clipboard and keeps it there after the application
    ''' exits.
    ''' </summary>
    Private Sub cmdCopyListBox1ClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Clipboard.SetDataObject(Strings2.TableToString(dsCatalog.Tables(3), True), True)
    End Sub

    'body 

    Private Sub setBody()
        ' Body fields are rebuilt on every load; the account name and website come from the user
        ' settings.
        If dsCatalog.Tables(1).Rows.Count > 0 Then
            txtDisplaySummary.Text = dsCatalog.Tables(1).Rows(0).Item("DisplayDescription")
        Else
            txtDisplaySummary.Text = ""
        End If


        txtCompanyName.Text = My.Settings.AccountName
        txtCompanyWebsite.Text = My.Settings.Website
        txtFooter.Text = ""

        'shipping text
        addShipping()
        addCategory()
        addBrand()
        addWeight()
        addColour()
        addMaterial()
    End Sub

    ''' <summary>
    ''' Shows the shipping text from settings under a grey label, and hides the line entirely when
    ''' that setting is empty.
    ''' </summary>
    Private Sub addShipping()
        Dim shippingField As Boolean = False

        txtShippingInfo.Visibility = Visibility.Visible
        txtShippingInfo.Inlines.Clear()

        'shipping fields
        If My.Settings.CatalogShippingText.Length > 0 Then
            Dim run4 As New Documents.Run("Shipping:  ")
            run4.Foreground = Brushes.DarkGray
            Dim run5 As New Documents.Run(My.Settings.CatalogShippingText)
            run5.Foreground = Brushes.Black
            txtShippingInfo.Inlines.Add(run4)
            txtShippingInfo.Inlines.Add(run5)
        Else
            txtShippingInfo.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' With Tools (ID 1, parent 0) and Drills (ID 5, parent 1), ID 5 gives " &gt; Tools &gt;
    ''' Drills". Removing the leading " &gt;" leaves " Tools &gt; Drills", which still starts with a
    ''' space.
    ''' </summary>
    Private Sub addCategory()
        txtCategory.Inlines.Clear()
        Dim run5 As New Documents.Run("Category:  ")
        run5.Foreground = Brushes.DarkGray

        Dim st As String = getParentCategoryString1("", dsCatalog.Tables(0).Rows(0).Item("CategoryID"))
        If st.StartsWith(" >") Then
            st = st.Remove(0, 2)
        End If

        Dim run6 As New Documents.Run(st)
        run6.Foreground = Brushes.Black

        txtCategory.Inlines.Add(run5)
        txtCategory.Inlines.Add(run6)
    End Sub

    ''' <summary>
    ''' Shows the brand line only when the item row's Brand is not empty; otherwise it is hidden.
    ''' addColour and addMaterial follow the same pattern.
    ''' </summary>
    Private Sub addBrand()
        txtBrand.Inlines.Clear()
        If dsCatalog.Tables(0).Rows(0).Item("Brand").ToString.Length > 0 Then
            txtBrand.Visibility = Visibility.Visible
            Dim run5 As New Documents.Run("Brand:  ")
            run5.Foreground = Brushes.DarkGray
            Dim run6 As New Documents.Run(dsCatalog.Tables(0).Rows(0).Item("Brand"))
            run6.Foreground = Brushes.Black
            txtBrand.Inlines.Add(run5)
            txtBrand.Inlines.Add(run6)
        Else
            txtBrand.Visibility = Visibility.Collapsed
        End If
    End Sub


    Private Sub addColour()
        txtColour.Inlines.Clear()

        If dsCatalog.Tables(0).Rows(0).Item("Colour").ToString.Length > 0 Then
            txtColour.Visibility = Visibility.Visible
            Dim run5 As New Documents.Run("Colour:  ")
            run5.Foreground = Brushes.DarkGray
            Dim run6 As New Documents.Run(dsCatalog.Tables(0).Rows(0).Item("Colour"))
            run6.Foreground = Brushes.Black
            txtColour.Inlines.Add(run5)
            txtColour.Inlines.Add(run6)
        Else
            txtColour.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub addMaterial()
        txtMaterial.Inlines.Clear()

        If dsCatalog.Tables(0).Rows(0).Item("Material").ToString.Length > 0 Then
            txtMaterial.Visibility = Visibility.Visible
            Dim run5 As New Documents.Run("Material:  ")
            run5.Foreground = Brushes.DarkGray
            Dim run6 As New Documents.Run(dsCatalog.Tables(0).Rows(0).Item("Material"))
            run6.Foreground = Brushes.Black
            txtMaterial.Inlines.Add(run5)
            txtMaterial.Inlines.Add(run6)
        Else
            txtMaterial.Visibility = Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' Net and gross weight are shown only when Weight is above 0. Each of length, width and height
    ''' appears when above 0, led by "Size (unit)", which is indented when weights come first. The
    ''' line is hidden when neither applies.
    ''' </summary>
    Private Sub addWeight()

        txtWeight.Inlines.Clear()

        Dim weightFlag As Boolean = False
        Dim dimensionFlag As Boolean = False
        Dim runNet As Documents.Run
        Dim runNetValue As Documents.Run
        Dim runGross As Documents.Run
        Dim runGrossValue As Documents.Run

        txtWeight.Visibility = Visibility.Visible
        Dim volumeFlag As Boolean = False


        'weight
        'gross weight
        If dsCatalog.Tables(0).Rows(0).Item("Weight") > 0 Then
            runNet = New Documents.Run("Net Weight: ")
            runNet.Foreground = Brushes.DarkGray

            runNetValue = New Documents.Run(Convert.ToDecimal(dsCatalog.Tables(0).Rows(0).Item("Weight")).ToString("N2") & My.Settings.MassUnit)
            runNetValue.Foreground = Brushes.Black

            runGross = New Documents.Run("   Gross Weight: ")
            runGross.Foreground = Brushes.DarkGray

            runGrossValue = New Documents.Run(Convert.ToDecimal(dsCatalog.Tables(0).Rows(0).Item("GrossWeight")).ToString("N2") & My.Settings.MassUnit)
            runGrossValue.Foreground = Brushes.Black

            txtWeight.Inlines.Add(runNet)
            txtWeight.Inlines.Add(runNetValue)
            txtWeight.Inlines.Add(runGross)
            txtWeight.Inlines.Add(runGrossValue)

            weightFlag = True
            dimensionFlag = True

        End If

        Dim runDim As New Documents.Run()
        runDim.Foreground = Brushes.DarkGray
        Dim runL As New Documents.Run()
        Dim runW As New Documents.Run()
        Dim runH As New Documents.Run()

        If dsCatalog.Tables(0).Rows(0).Item("Length") > 0 Then
            volumeFlag = True
            runL.Text = "  L " & Convert.ToDecimal(dsCatalog.Tables(0).Rows(0).Item("Length")).ToString("N2")

        End If

        If dsCatalog.Tables(0).Rows(0).Item("Width") > 0 Then
            volumeFlag = True
            runW.Text = "  W " & Convert.ToDecimal(dsCatalog.Tables(0).Rows(0).Item("Width")).ToString("N2")
        End If

        If dsCatalog.Tables(0).Rows(0).Item("Height") > 0 Then
            volumeFlag = True
            runH.Text = "  H " & Convert.ToDecimal(dsCatalog.Tables(0).Rows(0).Item("Height")).ToString("N2")

        End If


        If volumeFlag Then
            dimensionFlag = True
        End If

        ' The three spaces separate the size label from the gross weight on the same line; without
        ' weights the label starts the line.
        If weightFlag And volumeFlag Then
            runDim.Text = "   Size (" & My.Settings.DimensionUnit & ")"
        ElseIf volumeFlag Then
            runDim.Text = "Size (" & My.Settings.DimensionUnit & ")"
        End If
        txtWeight.Inlines.Add(runDim)
        txtWeight.Inlines.Add(runL)
        txtWeight.Inlines.Add(runW)
        txtWeight.Inlines.Add(runH)

        If dimensionFlag = False Then
            txtWeight.Visibility = Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' Prepends " &gt; " and the category name for each match, then recurses to the parent until a
    ''' ParentCategoryID of 0 or less, which returns the full path. An ID that is not found leaves
    ''' str unchanged.
    ''' </summary>
    Private Function getParentCategoryString1(ByVal str As String, ByVal CategoryID As Integer) As String
        For Each dr As DataRow In dtCategory.Rows
            If dr.Item("CategoryID") = CategoryID Then
                str = " > " + dr.Item("Category") + str
                If dr.Item("ParentCategoryID") > 0 Then
                    str = getParentCategoryString1(str, dr.Item("ParentCategoryID"))
                Else
                    Return str
                End If
            End If
        Next
        Return str
    End Function

    ''' <summary>
    ''' The recent list and the registry values are saved before the handler is removed; both save
    ''' routines ignore their own errors.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)

        saveIndex()

        saveKeys()

        ' The field stays Nothing when Page_Loaded stopped before adding the handler.
        If m_navigationService IsNot Nothing Then RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    ''' <summary>
    ''' Writes the folder and the price-type index as strings into the page subkey, creating
    ''' SOFTWARE, the vendor key and the page key under HKCU when the subkey is missing; errors are
    ''' ignored.
    ''' </summary>
    Private Sub saveKeys()
        Try
            Dim Key As Microsoft.Win32.RegistryKey
            Key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)
            If Key IsNot Nothing Then
                Key.SetValue("filepath", filePath)
                Key.SetValue("pricetype", cmbPriceType.SelectedIndex.ToString)
                Key.Close()
            Else
                Dim aKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                Dim ashkey = aKey.CreateSubKey("Beltevex")
                Dim askey2 = ashkey.CreateSubKey(Name)
                askey2.SetValue("pricetype", cmbPriceType.SelectedIndex.ToString)
                askey2.SetValue("filepath", filePath)

                askey2.Close()
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Overwrites the index file with the first 12 entries, which are the most recent because
    ''' setHeader inserts at the top. An empty list leaves the existing file as it is.
    ''' </summary>
    Private Sub saveIndex()
        Try
            Dim cntr As Integer = 0

            If cmbSearchIndex.Items.Count > 0 Then
                Dim st1 As String
                Dim sw As IO.StreamWriter
                sw = New IO.StreamWriter(filepaths.LocalUserProgramData & "\" & Name & "_index99.txt", False)
                For Each st1 In cmbSearchIndex.Items
                    sw.WriteLine(st1)
                    cntr = cntr + 1
                    If cntr = 12 Then
                        Exit For
                    End If

                Next
                sw.Close()
            End If

        Catch ex As Exception

        End Try

    End Sub

End Class
