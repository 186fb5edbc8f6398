' Prints item sheets, shows a stock summary, saves, validates and deletes the item, and navigates
' from the item details page. Two PrintPage handlers each draw one page from the current control
' values. Each page carries a company logo taken from AttributeCache. PrintProduction connects the
' build-details handler to a preview dialog and prints only on OK. readSubHeader builds a
' formatted stock line from the first row of dsIndex's third table, and the delete handler reads
' that same row to block deletion. Updates and deletes each open a fresh IOperations channel from
' globals2.ChannelFactoryOp and close it after one call. Option Compare Text makes every string
' comparison here case-insensitive.
Option Compare Text

Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports pelrirex.StringsE
Imports pelrirex
Imports pelrirex.Strings1
Imports gartara


Partial Public Class ItemDetailsPage
    Inherits Page

#Region "PrintingMethodsItem "
    ''' <summary>
    ''' Print Item Details
    ''' </summary>
    Private Sub PrintDetails_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        ' yPos is a running vertical cursor. Each row is drawn at yPos, and yPos then advances by
        ' two lineHeight steps, which leaves a blank line between rows. Any exception inside this
        ' block is logged, and the page keeps whatever was drawn before the failure.
        Try
            Dim printFontTitle As System.Drawing.Font = New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Bold)
            Dim printFont As System.Drawing.Font = New System.Drawing.Font("Arial", 9)
            Dim printFontBold As System.Drawing.Font = New System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Bold)
            Dim printFontSmall As System.Drawing.Font = New System.Drawing.Font("Arial", 7)
            Dim leftMargin As Single = e.MarginBounds.Left
            Dim yPos As Single = e.MarginBounds.Top
            Dim lineHeight As Single = printFont.GetHeight(e.Graphics)
            Dim lineHeightTitle As Single = printFontTitle.GetHeight(e.Graphics)

            Dim columnOne As Single
            Dim columnTwo As Single
            Dim columnThr As Single
            Dim columnFou As Single
            Dim columnFiv As Single
            Dim columnZer As Single

            '*****  Print heading
            e.Graphics.DrawString("Inventory Item Record", printFontTitle, System.Drawing.Brushes.Black, leftMargin, yPos)
            ' The printable width is split into six equal columns. For example, with MarginBounds
            ' Left 100 and Right 750, width is 650/6 ≈ 108.3, so columnOne ≈ 208.3, columnThr =
            ' 425 and columnFiv ≈ 641.7. Labels go at leftMargin and values at columnOne.
            Dim width As Single = (e.MarginBounds.Right - e.MarginBounds.Left) / 6
            columnOne = width + e.MarginBounds.Left
            columnTwo = 2 * width + e.MarginBounds.Left
            columnThr = 3 * width + e.MarginBounds.Left
            columnFou = 4 * width + e.MarginBounds.Left
            columnFiv = 5 * width + e.MarginBounds.Left
            ' The logo's x position is the horizontal middle of the margins plus 125. With the
            ' margins above, that is 425 + 125 = 550.
            Dim imageStartPos As Single = e.MarginBounds.Left + (e.MarginBounds.Right - e.MarginBounds.Left) / 2
            '******** Print Company Logo from blob
            columnZer = imageStartPos + 125
            Dim CompanyLogo As Byte()
            ' The logo is drawn only when the cache returns bytes. It is decoded from a memory
            ' stream and drawn at its own pixel size. Its top is set one title height above the
            ' heading, so it sits level with or above the title line.
            CompanyLogo = AttributeCache.CompanyLogo()
            If Not CompanyLogo Is Nothing Then
                Dim ms As New System.IO.MemoryStream(CompanyLogo)
                ms.Position = 0
                Dim retImage As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                e.Graphics.DrawImage(retImage, columnZer, yPos - lineHeightTitle, retImage.Width, retImage.Height)
            End If

            ' ******* start 1st column
            yPos = yPos + lineHeightTitle
            yPos = yPos + lineHeightTitle
            yPos = yPos + lineHeightTitle

            e.Graphics.DrawString("ItemNumber: ", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
            e.Graphics.DrawString(txtSelectedItem.Text, printFont, System.Drawing.Brushes.Black, columnOne, yPos)
            yPos = yPos + lineHeight
            yPos = yPos + lineHeight

            e.Graphics.DrawString("Description: ", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
            e.Graphics.DrawString(txtSelectedItemDesc.Text, printFont, System.Drawing.Brushes.Black, columnOne, yPos)
            yPos = yPos + lineHeight
            yPos = yPos + lineHeight

            ' The Description 2 row, and its spacing, is printed only when that text box is not
            ' empty.
            If Not txtDesc2.Text = "" Then
                e.Graphics.DrawString("Description 2: ", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
                e.Graphics.DrawString(txtDesc2.Text, printFont, System.Drawing.Brushes.Black, columnOne, yPos)
                yPos = yPos + lineHeight
                yPos = yPos + lineHeight
            End If

            e.Graphics.DrawString("Category: ", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
            e.Graphics.DrawString(cmbCategory.Text, printFont, System.Drawing.Brushes.Black, columnOne, yPos)
            yPos = yPos + lineHeight
            yPos = yPos + lineHeight

            e.Graphics.DrawString("Material: ", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
            e.Graphics.DrawString(cmbMaterial.Text, printFont, System.Drawing.Brushes.Black, columnOne, yPos)
            yPos = yPos + lineHeight
            yPos = yPos + lineHeight

            e.Graphics.DrawString("BoM: ", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
            e.Graphics.DrawString(cmbBom.Text, printFont, System.Drawing.Brushes.Black, columnOne, yPos)
            yPos = yPos + lineHeight
            yPos = yPos + lineHeight

            e.Graphics.DrawString("Barcode No ", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
            e.Graphics.DrawString(txtEAN.Text, printFont, System.Drawing.Brushes.Black, columnOne, yPos)
            yPos = yPos + lineHeight
            yPos = yPos + lineHeight

            ' A checked box is printed as "Buy". This matches updateDetails, which sends 1 for a
            ' checked box.
            Dim BuildBuyStn As String
            If chkBuildBuy.IsChecked.GetValueOrDefault() = True Then BuildBuyStn = "Buy" Else BuildBuyStn = "Build"

            e.Graphics.DrawString("Re-Order @: ", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
            e.Graphics.DrawString(txtReOrderLevel.Text & "      Quantity: " & txtReOrderQty.Text, printFont, System.Drawing.Brushes.Black, columnOne, yPos)
            yPos = yPos + lineHeight
            yPos = yPos + lineHeight

            e.Graphics.DrawString("Source: ", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
            e.Graphics.DrawString(BuildBuyStn, printFont, System.Drawing.Brushes.Black, columnOne, yPos)
            yPos = yPos + lineHeight
            yPos = yPos + lineHeight


            e.Graphics.DrawString("Unit: ", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
            ' The unit text comes from the uomDescription column of the selected row. If no unit
            ' is selected, drv is Nothing, the access throws, and the catch logs it, so the rest
            ' of the page is not drawn.
            Dim drv As DataRowView
            drv = CType(cmbUnitDesc.SelectedItem, DataRowView)
            e.Graphics.DrawString(drv.Item("uomDescription"), printFont, System.Drawing.Brushes.Black, columnOne, yPos)
            yPos = yPos + lineHeight

            yPos = yPos + lineHeight

            e.Graphics.DrawString("Weight: ", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
            ' Mass and dimension units come from My.Settings and are appended directly after each
            ' number, with no space.
            e.Graphics.DrawString(txtWeight.Text & My.Settings.MassUnit & "     Gr Weight:  " & txtGrossWeight.Text & My.Settings.MassUnit, printFont, System.Drawing.Brushes.Black, columnOne, yPos)
            yPos = yPos + lineHeight

            yPos = yPos + lineHeight

            e.Graphics.DrawString("Dimensions:", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
            e.Graphics.DrawString("L  " & txtLength.Text & My.Settings.DimensionUnit.ToString & "    W  " & _
                            txtWidth.Text & My.Settings.DimensionUnit.ToString & "    H  " & txtHeight.Text & _
                            My.Settings.DimensionUnit.ToString, printFont, System.Drawing.Brushes.Black, columnOne, yPos)
            yPos = yPos + lineHeight
            yPos = yPos + lineHeight

            '*  Optional Bits
            '  Size
            If cmbSize.SelectedIndex > 0 Then
                e.Graphics.DrawString("Size:", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
                Dim Drv2 As DataRowView = CType(cmbSize.SelectedItem, DataRowView)
                e.Graphics.DrawString(Drv2("Code").ToString & "   " & Drv2("CodeName").ToString, printFont, System.Drawing.Brushes.Black, columnOne, yPos)
                yPos = yPos + lineHeight

                yPos = yPos + lineHeight
            End If
            '  Brand
            If cmbBrand.SelectedIndex > 0 Then
                e.Graphics.DrawString("Brand:", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
                Dim Drv3 As DataRowView = CType(cmbBrand.SelectedItem, DataRowView)
                e.Graphics.DrawString(Drv3("CodeName").ToString, printFont, System.Drawing.Brushes.Black, columnOne, yPos)
                yPos = yPos + lineHeight

                yPos = yPos + lineHeight
            End If
            '   Colour
            If cmbColour.SelectedIndex > 0 Then
                e.Graphics.DrawString("Colour:", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
                Dim Drv4 As DataRowView = CType(cmbColour.SelectedItem, DataRowView)
                e.Graphics.DrawString(Drv4("Code").ToString & "   " & Drv4("CodeName").ToString, printFont, System.Drawing.Brushes.Black, columnOne, yPos)
                yPos = yPos + lineHeight

                yPos = yPos + lineHeight
            End If
            ' A full-width rule is drawn at the current cursor, rounded to whole units by CInt, to
            ' separate the fields from the notes.
            Dim pL As New System.Drawing.Point(e.MarginBounds.Left, CInt(yPos))
            Dim pR As New System.Drawing.Point(e.MarginBounds.Right, CInt(yPos))
            e.Graphics.DrawLine(System.Drawing.Pens.Black, pL, pR)

            yPos = yPos + lineHeight


            e.Graphics.DrawString("Notes: ", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
            yPos = yPos + lineHeight
            yPos = yPos + lineHeight


            ' txtBuildDetails is laid out in a rectangle as wide as the margins and 9999 units
            ' tall, so it wraps at the margin width. With NoClip, text past the bottom margin is
            ' not cut off. HasMorePages is never set, so nothing continues on a second page.
            Dim stringFormat As New System.Drawing.StringFormat()
            stringFormat.FormatFlags = System.Drawing.StringFormatFlags.NoClip
            Dim rect As New System.Drawing.RectangleF(leftMargin, yPos, e.MarginBounds.Right - e.MarginBounds.Left, 9999)
            e.Graphics.DrawString(txtBuildDetails.Text, printFont, System.Drawing.Brushes.Black, rect, stringFormat)


            ' _pageCount is incremented here and reset in PrintProduction, but the footer is
            ' always told page 1 of 1.
            _pageCount = _pageCount + 1
            PrintFunctions.printStandardFooter(1, 1, e)

        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToPrint(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' A preview dialog shows the build-details sheet first. The real print happens only if the
    ''' dialog returns OK. The document and the dialog are disposed on both the OK and the cancel
    ''' path.
    ''' </summary>
    Private Sub PrintProduction()
        Dim pd As New System.Drawing.Printing.PrintDocument()
        pd.DefaultPageSettings.Landscape = False
        pd.DocumentName = Title
        AddHandler pd.PrintPage, AddressOf PrintBuildBuy_PrintPage
        Dim printPreviewDialog1 As New VR.PrintPreview.EnhancedPrintPreviewDialog

        printPreviewDialog1.Document = pd
        ' The dialog is sized to 65% of the primary screen. For example, a 1920×1080 screen gives
        ' 1248×702.
        printPreviewDialog1.Width = (Forms.Screen.PrimaryScreen.Bounds.Width * 0.65)
        printPreviewDialog1.Height = (Forms.Screen.PrimaryScreen.Bounds.Height * 0.65)
        printPreviewDialog1.PrintPreviewControl.Zoom = 1
        Dim result As Forms.DialogResult = printPreviewDialog1.ShowDialog()
        If result = Forms.DialogResult.OK Then
            ' The preview already ran the PrintPage handler, which increments _pageCount. Both
            ' counters are therefore zeroed before pd.Print runs the handler again.
            _loadingPhase = 0 : _pageCount = 0
            pd.Print()
        End If
        printPreviewDialog1.Dispose()
        pd.Dispose()

    End Sub

    ''' <summary>
    ''' Uses the same layout and logo placement as PrintDetails_PrintPage. The field rows are the
    ''' item identity, the process ID and the revision, followed by the build notes.
    ''' </summary>
    Private Sub PrintBuildBuy_PrintPage(ByVal sender As Object, _
                                   ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        Try
            Dim printFontTitle As System.Drawing.Font = New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Bold)
            Dim printFont As System.Drawing.Font = New System.Drawing.Font("Arial", 9)
            Dim printFontBold As System.Drawing.Font = New System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Bold)
            Dim printFontSmall As System.Drawing.Font = New System.Drawing.Font("Arial", 7)
            Dim leftMargin As Single = e.MarginBounds.Left
            Dim yPos As Single = e.MarginBounds.Top
            Dim lineHeight As Single = printFont.GetHeight(e.Graphics)
            Dim lineHeightTitle As Single = printFontTitle.GetHeight(e.Graphics)

            Dim columnOne As Single
            Dim columnTwo As Single
            Dim columnThr As Single
            Dim columnFou As Single
            Dim columnFiv As Single
            Dim columnZer As Single

            '*****  Print heading

            e.Graphics.DrawString("Item Build Details", printFontTitle, System.Drawing.Brushes.Black, leftMargin, yPos)

            Dim width As Single = (e.MarginBounds.Right - e.MarginBounds.Left) / 6
            columnOne = width + e.MarginBounds.Left
            columnTwo = 2 * width + e.MarginBounds.Left
            columnThr = 3 * width + e.MarginBounds.Left
            columnFou = 4 * width + e.MarginBounds.Left
            columnFiv = 5 * width + e.MarginBounds.Left

            Dim imageStartPos As Single = e.MarginBounds.Left + (e.MarginBounds.Right - e.MarginBounds.Left) / 2
            '******** Print Company Logo from blob
            columnZer = imageStartPos + 125
            Dim CompanyLogo As Byte()
            CompanyLogo = AttributeCache.CompanyLogo()
            If Not CompanyLogo Is Nothing Then
                Dim ms As New System.IO.MemoryStream(CompanyLogo)
                ms.Position = 0
                Dim retImage As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                e.Graphics.DrawImage(retImage, columnZer, yPos - lineHeightTitle, retImage.Width, retImage.Height)
            End If

            ' ******* start 1st column
            yPos = yPos + lineHeightTitle
            yPos = yPos + lineHeightTitle

            yPos = yPos + lineHeightTitle

            e.Graphics.DrawString("ItemNumber: ", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
            e.Graphics.DrawString(txtSelectedItem.Text, printFont, System.Drawing.Brushes.Black, _
                                  columnOne, yPos)
            yPos = yPos + lineHeight
            yPos = yPos + lineHeight

            e.Graphics.DrawString("Description: ", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
            e.Graphics.DrawString(txtSelectedItemDesc.Text, printFont, System.Drawing.Brushes.Black, _
                                  columnOne, yPos)

            yPos = yPos + lineHeight
            yPos = yPos + lineHeight

            If Not txtDesc2.Text = "" Then
                e.Graphics.DrawString("Description 2: ", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
                e.Graphics.DrawString(txtDesc2.Text, printFont, System.Drawing.Brushes.Black, _
                                      columnOne, yPos)
                yPos = yPos + lineHeight
                yPos = yPos + lineHeight
            End If

            ' Process ID and revision number share one row. Their labels start at columnOne and
            ' columnThr, and their values at columnOne and columnFou.
            e.Graphics.DrawString("ProcessID: ", printFont, System.Drawing.Brushes.Black, leftMargin, yPos)
            e.Graphics.DrawString(txtBuildProcessID.Text, printFont, System.Drawing.Brushes.Black, _
                                                  columnOne, yPos)
            e.Graphics.DrawString("Revision No: ", printFont, System.Drawing.Brushes.Black, columnThr, yPos)
            e.Graphics.DrawString(txtBuildRevisionNo.Text, printFont, System.Drawing.Brushes.Black, _
                                               columnFou, yPos)
            yPos = yPos + lineHeight
            yPos = yPos + lineHeight


            Dim pL As New System.Drawing.Point(e.MarginBounds.Left, CInt(yPos))
            Dim pR As New System.Drawing.Point(e.MarginBounds.Right, CInt(yPos))
            e.Graphics.DrawLine(System.Drawing.Pens.Black, pL, pR)

            yPos = yPos + lineHeight
            e.Graphics.DrawString("Build Notes: ", printFontBold, System.Drawing.Brushes.Black, leftMargin, yPos)
            yPos = yPos + lineHeight

            yPos = yPos + lineHeight

            Dim stringFormat As New System.Drawing.StringFormat()
            stringFormat.FormatFlags = System.Drawing.StringFormatFlags.NoClip

            Dim rect As New System.Drawing.RectangleF(leftMargin, yPos, e.MarginBounds.Right - e.MarginBounds.Left, 9999)
            ' This is the same txtBuildDetails text that PrintDetails_PrintPage prints under
            ' "Notes".
            e.Graphics.DrawString(txtBuildDetails.Text, printFont, System.Drawing.Brushes.Black, _
                                  rect, stringFormat)


            _pageCount = _pageCount + 1
            PrintFunctions.printStandardFooter(1, 1, e)

        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToPrint(Title), ex, False)
        End Try
    End Sub

#End Region
#Region "READS Item Level "

    ''' <summary>
    ''' The stock line is rebuilt on every call. It is first reset to a white "not found" state, so
    ''' an empty dataset or a failure leaves that message visible.
    ''' </summary>
    Private Sub readSubHeader()
        Dim PrintOnStockMsg As String
        Dim OnStockMsg As Object

        Try
            txtStock.Inlines.Clear()
            txtStock.Background = Media.Brushes.White
            txtStock.Text = RecordNotFound

            ' Both checks must come before anything else touches the dataset: with no tables, or
            ' no row in the first table, the "not found" text stays in place.
            If dsIndex.Tables.Count = 0 Then Exit Sub
            If dsIndex.Tables(0).Rows.Count = 0 Then Exit Sub

            ' All figures come from row 0 of table 2. If that table has no rows, the method falls
            ' through and the "not found" state remains.
            If dsIndex.Tables(2).Rows.Count > 0 Then
                txtStock.Text = ""

                ' Setting Text to an empty string clears the placeholder. The TextBlock is then
                ' filled with separately styled Runs: black italic labels and dark blue numbers
                ' formatted with N0, meaning grouped digits and no decimals.
                Dim runStkTot = New Documents.Run(Convert.ToDecimal(dsIndex.Tables(2).Rows(0).Item("TS")).ToString("N0"))
                runStkTot.Foreground = Media.Brushes.DarkBlue
                runStkTot.ToolTip = "Total stock"
                runStkTot.FontWeight = FontWeights.DemiBold
                txtStock.Inlines.Add(runStkTot)

                '  On Pick
                OnStockMsg = dsIndex.Tables(2).Rows(0).Item("OP") - dsIndex.Tables(2).Rows(0).Item("OPR")
                PrintOnStockMsg = ""
                If OnStockMsg > 0 Then PrintOnStockMsg = " (" & (Convert.ToDecimal(OnStockMsg)).ToString("N0") & ")"

                Dim runRes = New Documents.Run(" - reserved ")
                runRes.Foreground = Media.Brushes.Black
                runRes.FontStyle = FontStyles.Italic

                Dim runStkRes = New Documents.Run(Convert.ToDecimal(dsIndex.Tables(2).Rows(0).Item("RS")).ToString("N0"))
                runStkRes.Foreground = Media.Brushes.DarkBlue
                txtStock.Inlines.Add(runRes)
                txtStock.Inlines.Add(runStkRes)

                '  On Pick
                Dim runOP = New Documents.Run(" - on pick ")
                runOP.Foreground = Media.Brushes.Black
                runOP.FontStyle = FontStyles.Italic

                Dim runSOP = New Documents.Run(Convert.ToDecimal(dsIndex.Tables(2).Rows(0).Item("OP")).ToString("N0") & PrintOnStockMsg)
                runSOP.Foreground = Media.Brushes.DarkBlue
                txtStock.Inlines.Add(runOP)
                txtStock.Inlines.Add(runSOP)

                '  Other  warehouse
                If dsIndex.Tables(2).Rows(0).Item("OS") > 0 Then

                    Dim runSP = New Documents.Run(" - other locations ")
                    runSP.Foreground = Media.Brushes.Black
                    runSP.FontStyle = FontStyles.Italic

                    Dim runOS = New Documents.Run(Convert.ToDecimal(dsIndex.Tables(2).Rows(0).Item("OS")).ToString("N0"))
                    runOS.Foreground = Media.Brushes.DarkBlue
                    txtStock.Inlines.Add(runSP)
                    txtStock.Inlines.Add(runOS)

                End If

                ' A negative OP minus OPR is clamped to 0, so it never increases the available
                ' figure.
                If OnStockMsg < 0 Then OnStockMsg = 0
                '  Available
                Dim run1 = New Documents.Run("    Available Stock:  ")
                run1.Foreground = Media.Brushes.Black
                run1.FontWeight = FontWeights.DemiBold

                ' Available = TS − OS − RS − OnStockMsg. For example, TS 100, OS 10, RS 20, OP 15
                ' and OPR 5 give 100 − 10 − 20 − 10 = 60. With OP 3 and OPR 5, the difference
                ' clamps to 0 and the result is 70.
                Dim run2 = New Documents.Run(Convert.ToDecimal(dsIndex.Tables(2).Rows(0).Item("TS") - dsIndex.Tables(2).Rows(0).Item("OS") - _
                                                               dsIndex.Tables(2).Rows(0).Item("RS") - OnStockMsg).ToString("N0"))
                run2.Foreground = Media.Brushes.DarkBlue
                run2.FontWeight = FontWeights.DemiBold
                txtStock.Inlines.Add(run1)
                txtStock.Inlines.Add(run2)
                ' The tooltip switches to the found message, and the method exits before the catch
                ' block.
                txtStock.ToolTip = RecordFound
                Exit Sub
            End If


        Catch ex As Exception
            Dim stSource As String
            stSource = Title & " , Error  - unable to read subheader  "
            ErrorLog.WriteMsg(stSource, ex, False)
        End Try

    End Sub


#End Region
#Region "NAvigations Item Level "
    ''' <summary>
    ''' Navigates to a BomItemPage for the current m_itemno. KeepAlive is set first so that WPF
    ''' keeps this page instance in the journal, and going back returns to it with its state intact.
    ''' </summary>
    Private Sub runNavigateItemBOMPageMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim nsProd1 As System.Windows.Navigation.NavigationService = Navigation.NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim p = New BomItemPage(m_itemno)
        nsProd1.Navigate(p)

    End Sub

#End Region

#Region "UPDATE Item Level Details "

    ''' <summary>
    ''' Runs the same save path as updateDetails.
    ''' </summary>
    Private Sub btnUpdate_Click(sender As Object, e As RoutedEventArgs)
        updateDetails()

    End Sub

    ''' <summary>
    ''' The save is sent only after preSaveValidation passes. The CDec and CInt conversions and the
    ''' SelectedValue casts below depend on that validation to avoid conversion errors. Any
    ''' exception is logged.
    ''' </summary>
    Private Sub updateDetails()
        Dim BuildBuy As Integer

        Try
            ' With no tables loaded there is no item to update, so nothing is validated or sent.
            If dsIndex.Tables.Count = 0 Then Exit Sub
            If preSaveValidation() = False Then Exit Sub


            Dim MyDB As IOperations = globals2.ChannelFactoryOp.CreateChannel

            ' A checked box sends 1 and an unchecked one sends 0. The printed sheet calls the
            ' checked state "Buy".
            If chkBuildBuy.IsChecked = True Then BuildBuy = 1 Else BuildBuy = 0
            Me.Cursor = Cursors.Wait
            Dim retint As Integer

            ' Every editable field is sent in one call, in the order this IOperations method
            ' defines. The barcode goes as text, while reorder values, weights and dimensions are
            ' converted from their text boxes.
            retint = MyDB.ItemDetailsUpdate(m_itemno, CDec(txtWeight.Text), CDec(txtGrossWeight.Text), CInt(txtReOrderLevel.Text), _
                                                              CInt(txtReOrderQty.Text), CInt(cmbUnitDesc.SelectedValue), _
                                                              chkServiceItem.IsChecked, txtSelectedItemDesc.Text, _
                                                              txtDesc2.Text, BuildBuy, CInt(cmbBom.SelectedValue), _
                                                              CInt(cmbCategory.SelectedValue), CInt(cmbMaterial.SelectedValue), CDec(txtLength.Text), _
                                                              CDec(txtWidth.Text), CDec(txtHeight.Text), txtEAN.Text, _
                                                              CInt(cmbColour.SelectedValue), CInt(cmbSize.SelectedValue), _
                                                              CInt(cmbBrand.SelectedValue), chkLotNoReq.IsChecked, chkSerNoReq.IsChecked)

            ' The channel is closed right after the single call. A new one is created on each
            ' save.
            CType(MyDB, ICommunicationObject).Close()
            Me.Cursor = Cursors.Arrow
            ' A return of 0 is treated as a failure at the server. The caption is set, and the
            ' page is neither refreshed nor marked as accepted.
            If retint = 0 Then
                txtCaptionText.Text = TrnFailedAtServer
                Exit Sub
            End If


            ' On success, modeSetup runs for the same item before the caption is set and the
            ' dataset's changes are accepted.
            modeSetup(m_itemno)
            txtCaptionText.Text = RecordUpdated
            dsIndex.AcceptChanges()

            dsIndex.AcceptChanges()

        Catch ex As Exception
            Dim stSource As String
            stSource = Title & " , Error  - unable to update Item "
            ErrorLog.WriteMsg(stSource, ex, False)
        End Try
    End Sub


#End Region
#Region "VALIDATIONS Item Field  "

    ''' <summary>
    ''' The result starts True, and each failed check sets it False. Every check still runs, so each
    ''' control's validation is applied even after an earlier failure.
    ''' </summary>
    Private Function preSaveValidation() As Boolean
        preSaveValidation = True
        If Not ControlValidations.cmbSelected(cmbCategory) Then preSaveValidation = False
        If Not ControlValidations.cmbSelected(cmbColour) Then preSaveValidation = False
        If Not ControlValidations.cmbSelected(cmbMaterial) Then preSaveValidation = False

        If Not ControlValidations.cmbSelected(cmbSize) Then preSaveValidation = False
        If Not ControlValidations.cmbSelected(cmbBom) Then preSaveValidation = False
        If Not ControlValidations.cmbSelected(cmbUnitDesc) Then preSaveValidation = False

        If Not ControlValidations.WholeNumberPlusZero(txtReOrderLevel) Then preSaveValidation = False
        If Not ControlValidations.WholeNumberPlusZero(txtReOrderQty) Then preSaveValidation = False
        If Not ControlValidations.WholeNumberPlusZero(txtEAN) Then preSaveValidation = False

        If Not ControlValidations.DecimalValidate(txtWeight) Then preSaveValidation = False
        If Not ControlValidations.DecimalValidate(txtGrossWeight) Then preSaveValidation = False
        If Not ControlValidations.DecimalValidate(txtLength) Then preSaveValidation = False
        If Not ControlValidations.DecimalValidate(txtWidth) Then preSaveValidation = False
        If Not ControlValidations.DecimalValidate(txtHeight) Then preSaveValidation = False

    End Function
    ''' <summary>
    ''' A shared TextChanged handler that validates whichever TextBox raised the event. Handled is
    ''' set so the routed event does not bubble further.
    ''' </summary>
    Private Sub TextChanged_ValidateDecimal(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        Dim tb As TextBox
        tb = CType(e.Source, TextBox)
        ControlValidations.DecimalValidate(tb)
        e.Handled = True

    End Sub
    ''' <summary>
    ''' A shared SelectionChanged handler that re-runs the selection check on the ComboBox that
    ''' raised the event.
    ''' </summary>
    Private Sub cmbSelectionRequired_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Dim cb As ComboBox
        cb = CType(e.Source, ComboBox)
        ControlValidations.cmbSelected(cb)
        e.Handled = True

    End Sub

    ''' <summary>
    ''' A shared TextChanged handler for fields that must be whole numbers, zero included.
    ''' </summary>
    Private Sub TextChanged_ValidateWholeNumberPlusZero(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        Dim tb As TextBox
        tb = CType(e.Source, TextBox)
        ControlValidations.WholeNumberPlusZero(tb)
        e.Handled = True
    End Sub

#End Region

#Region "Edit Item Details"
    ''' <summary>
    ''' Deletion needs a loaded item, an OK confirmation, and a stock row showing no stock, no
    ''' requirements and no open lines. All three checks run, so each blocking reason is shown
    ''' before the method stops.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs)
        Dim MyResult As String
        Dim bContinue As Boolean = True
        ' 99 is the only return value from ItemDelete that this page treats as a successful
        ' delete.
        Const RecordDeletedStat As Integer = 99

        ' Table 0 must have a row. The checks below then read row 0 of table 2.
        If dsIndex.Tables.Count = 0 Then Exit Sub

        If dsIndex.Tables.Count = 0 Then Exit Sub
        If dsIndex.Tables(0).Rows.Count = 0 Then Exit Sub

        MyResult = MessageBox.Show("Delete Item?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If MyResult = MessageBoxResult.OK Then
            Me.Cursor = Cursors.Wait


            ' "Purchasing and Production lines" is tested as the sum BO + SO. For example, BO 0
            ' and SO 2 give 2 and block the delete.
            If dsIndex.Tables(2).Rows(0).Item("TS") > 0 Then
                MessageBox.Show("Stock must be removed", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                bContinue = False
            End If
            If dsIndex.Tables(2).Rows(0).Item("Req") > 0 Then
                MessageBox.Show("Requirements must be deleted", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                bContinue = False
            End If
            If dsIndex.Tables(2).Rows(0).Item("BO") + dsIndex.Tables(2).Rows(0).Item("SO") > 0 Then
                MessageBox.Show("Purchasing and Production lines must be deleted", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                bContinue = False
            End If
            ' Only when no check failed does the delete go to the server. Otherwise the wait
            ' cursor set after confirmation is reset.
            If bContinue Then
                Try

                    Me.Cursor = Cursors.Wait
                    Dim LookupString As String = txtSelectedItem.Text
                    Dim retValue As Integer
                    Dim MyDB As IOperations = globals2.ChannelFactoryOp.CreateChannel

                    ' The item number is passed together with the user ID from My.Settings and
                    ' globals1.m_UserS.
                    retValue = MyDB.ItemDelete(m_itemno, My.Settings.UserID, globals1.m_UserS)

                    CType(MyDB, ICommunicationObject).Close()
                    Me.Cursor = Cursors.Arrow
                    ' On success the stock line turns yellow and gets the deleted message
                    ' appended, while the rest of the page stays loaded. Any other return value
                    ' shows the failure caption.
                    If retValue = RecordDeletedStat Then
                        txtCaptionText.Text = RecordDeleted
                        txtStock.Background = Media.Brushes.Yellow
                        txtStock.ToolTip = txtCaptionText.Text
                        txtStock.Text = txtStock.Text & " ** " & RecordDeleted
                    Else
                        txtCaptionText.Text = TrnFailedAtServer
                    End If


                Catch ex As Exception
                    ErrorLog.WriteMsg(UnableToDelete(Title), ex, False)
                End Try
            Else
                Me.Cursor = Cursors.Arrow
            End If
        End If

    End Sub
#End Region

#Region "Add  a New item  "

    ''' <summary>
    ''' Pressing Enter in the new-item field saves through the same path as the Save New button.
    ''' </summary>
    Private Sub NewItemRecord_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Input.Key.Enter Or e.Key = Input.Key.Enter Or e.Key = Input.Key.Enter Then
            saveNew()
        End If
    End Sub

    Private Sub btnSaveNew_Click(sender As Object, e As RoutedEventArgs)
        saveNew()
    End Sub


#End Region


End Class
