' Lets the user look up or type an item number, shows it as a barcode with a description, and then
' prints it, previews it or saves it as an image. On load the form fills the printer and paper
' lists and restores its last settings from a per-user registry key named after the form. It
' applies those settings to the barcode control, and only then sets lf so the combo handlers start
' pushing changes into the control. On close it writes the same settings back, creating the key if
' needed. Option Compare Text makes string "=" tests here case-insensitive, including the
' paper-name and file-extension checks.
Option Compare Text

Imports Neodynamic.WinControls.BarcodeProfessional
Imports System.IO
Imports System.Drawing.Printing
Imports System.Drawing
Imports mireto
Imports mireto.PromptMessages
Imports mireto.SetControl
Imports mireto.verifyInteger
Imports mireto.appINIFile
Imports System.ComponentModel
Imports ErrorLog
Imports mireto.verifyDecimal
Imports pelrirex
Imports valrevio.UserManual
Imports Microsoft.Win32
Imports System.Windows.Forms


Public Class frmBarCodeLabels
    ''' <summary>
    ''' Stays 0 until Load has restored and applied settings; the barcode type, Code 128 character
    ''' set and bar ratio handlers return at once while it is 0, so values set during the restore do
    ''' not reach the control one by one.
    ''' </summary>
    Dim lf As Integer = 0
    Dim landscape As Integer = 0
    ''' <summary>
    ''' Filled with the printer name once the user confirms the print dialog.
    ''' </summary>
    Dim printername As String
    Dim lp As Integer
    Dim pc As Integer
    ''' <summary>
    ''' One ToolTip shared by the data and description boxes, configured in toolTips.
    ''' </summary>
    Dim toolTip1 As New ToolTip()
    Private Sub frmBarCodeLabels_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' Centres the form on the primary screen; with a 1920-wide screen and an 800-wide form,
        ' Left = (1920 - 800) / 2 = 560.
        Left = (Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2
        Top = (Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2
        ' Restores the text boxes and combos first, because setInitialBarcodeProperties reads its
        ' sizes from those text boxes.
        barcodefirsttimeload()
        ' Runs while lf is still 0, so its call to BarcodeTypeSetsymbology returns early and sets
        ' only the sizes and margins.
        setInitialBarcodeProperties()
        ' From here on, changing the combos below updates the barcode control.
        lf = 1

        cmbPrintCopies.SelectedIndex = 0
        cmbBarcodeType.SelectedIndex = 0
        ' Falls back to character set B only when the registry restore left no selection.
        If cmbCharSetCode128.SelectedIndex < 0 Then cmbCharSetCode128.SelectedIndex = 1
        cmbBarCodeRatio.SelectedIndex = 1
        ' Setting index 0 again re-runs BarcodeTypeSetsymbology only if the index actually
        ' changes; the label refresh below covers the case where it does not.
        cmbBarcodeType.SelectedIndex = 0


        barcodeSymbologyLabel()
        toolTips()
    End Sub
    Private Sub toolTips()
        toolTip1.ShowAlways = True
        ' Set up the delays for the ToolTip.
        toolTip1.AutoPopDelay = 5000
        toolTip1.InitialDelay = 500

        ' Set up the ToolTip text for the Object.
        toolTip1.SetToolTip(txtBarcodeData, "Press Enter to create barcode")
        toolTip1.SetToolTip(txtAdditionalText, "Press Enter to add barcode description")
    End Sub

    Private Sub txtFindItem_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtFindItem.KeyDown
        ' Enter in the search box runs the same lookup as the Find button; marking the key handled
        ' keeps it from going on to the default handling.
        If e.KeyValue = Keys.Enter Then
            loadBarCodeTextBox()
            e.Handled = True
        End If
    End Sub

    Private Sub btnGetItemNo_Click(sender As System.Object, e As System.EventArgs) Handles btnGetItemNo.Click

        ' A modal item search; its chosen item number is copied into the search box and then
        ' looked up like a typed entry.
        Dim itm As New frmInvSearch1
        If itm.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Me.txtFindItem.Text = itm.findItem
            loadBarCodeTextBox()
        End If
        itm.Dispose()
    End Sub

    Private Sub cmdFindItem_Click(sender As System.Object, e As System.EventArgs) Handles cmdFindItem.Click
        loadBarCodeTextBox()
    End Sub

    ''' <summary>
    ''' Fills the barcode and description only when the search returns exactly one row. Zero rows or
    ''' several rows turn the search box yellow and leave the current barcode unchanged. On success
    ''' the box is cleared and turned back to white, so the next search starts empty.
    ''' </summary>
    Private Sub loadBarCodeTextBox()

        Dim dt1 As New DataTable
        txtFindItem.Focus()
        ' Works on a copy of the table returned by the search.
        dt1 = Functions1.ItemSearch(txtFindItem.Text).Copy
        If dt1.Rows.Count = 1 Then
            txtBarcodeData.Text = dt1.Rows(0)("ItemNumber")
            txtAdditionalText.Text = dt1.Rows(0)("ItemDesc")
            ' Copies both values into the barcode control at once, so the label matches without
            ' needing Enter in each box.
            BarcodeProfessional1.Code = txtBarcodeData.Text
            BarcodeProfessional1.Text = txtAdditionalText.Text
            txtFindItem.BackColor = Color.White
            txtFindItem.Text = ""

        Else
            txtFindItem.BackColor = Color.Yellow
        End If


    End Sub

    Private Sub setInitialBarcodeProperties()
        Try
            ' Library-wide licence settings, set before the control's properties are assigned.
            Neodynamic.WinControls.BarcodeProfessional.BarcodeProfessional.LicenseOwner = "YOUR-LICENSE-OWNER"
            Neodynamic.WinControls.BarcodeProfessional.BarcodeProfessional.LicenseKey = "YOUR-LICENSE-KEY"

            ' Convert.ToDecimal uses the current culture, and any bad text ends in the Catch
            ' below, which logs the error without a prompt.
            BarcodeProfessional1.BarHeight = Convert.ToDecimal(txtBarHeight.Text)
            BarcodeProfessional1.BarWidth = Convert.ToDecimal(txtBarWidth.Text)
            BarcodeProfessional1.QuietZoneWidth = Convert.ToDecimal(txtQuietZoneLeftRight.Text)
            BarcodeProfessional1.TopMargin = Convert.ToDecimal(txtQuietZoneTop.Text)
            BarcodeProfessional1.BottomMargin = Convert.ToDecimal(txtQuietZoneBottom.Text)
            BarcodeTypeSetsymbology()
        Catch ex As Exception
            Dim x As String = Me.Text + " , Error  - unable to set barcode properties"
            WriteMsg(x, ex, False)
        End Try
    End Sub

    Private Sub cmbBarcodeType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbBarcodeType.SelectedIndexChanged
        BarcodeTypeSetsymbology()
    End Sub

    ''' <summary>
    ''' Maps the type combo to a symbology: index 0 is Code 128 with its character-set combo shown,
    ''' 1 is EAN-13 and 2 is UPC-A. Only Code 128 uses the character-set combo, so it is hidden for
    ''' the other two. Any other index leaves the symbology as it was, but the label is still
    ''' refreshed.
    ''' </summary>
    Private Sub BarcodeTypeSetsymbology()
        If lf = 0 Then Exit Sub
        If cmbBarcodeType.SelectedIndex = 0 Then
            BarcodeProfessional1.Symbology = Symbology.Code128
            cmbCharSetCode128.Visible = True
            setcharsetCode128()
        ElseIf cmbBarcodeType.SelectedIndex = 1 Then
            cmbCharSetCode128.Visible = False
            BarcodeProfessional1.Symbology = Symbology.EAN13
        ElseIf cmbBarcodeType.SelectedIndex = 2 Then
            cmbCharSetCode128.Visible = False
            BarcodeProfessional1.Symbology = Symbology.UPCA
        End If
        barcodeSymbologyLabel()
    End Sub
    Private Sub barcodeSymbologyLabel()
        ' Starts from a default label text. A Code 128 symbology whose character set is not A, B
        ' or C, or a symbology outside these three, keeps that default text.
        lblBarcodeSymbology.Text = "Barcode Symbology: " + "Not defined"
        If BarcodeProfessional1.Symbology = Symbology.Code128 Then
            If BarcodeProfessional1.Code128CharSet = Code128.Code128CharSetA Then
                lblBarcodeSymbology.Text = "Code 128 Char Set A"
            ElseIf BarcodeProfessional1.Code128CharSet = Code128.Code128CharSetB Then
                lblBarcodeSymbology.Text = "Code 128 Char Set B"
            ElseIf BarcodeProfessional1.Code128CharSet = Code128.Code128CharSetC Then
                lblBarcodeSymbology.Text = "Code 128 Char Set C"
            End If
        ElseIf BarcodeProfessional1.Symbology = Symbology.EAN13 Then
            lblBarcodeSymbology.Text = "EAN 13"
        ElseIf BarcodeProfessional1.Symbology = Symbology.UPCA Then
            lblBarcodeSymbology.Text = "UPC-A"
        End If


    End Sub

    ''' <summary>
    ''' Index 0, 1 and 2 select Code 128 character sets A, B and C; any other index leaves the
    ''' current set unchanged.
    ''' </summary>
    Private Sub setcharsetCode128()
        If lf = 0 Then Exit Sub
        If cmbCharSetCode128.SelectedIndex = 0 Then
            BarcodeProfessional1.Code128CharSet = Code128.Code128CharSetA
        ElseIf cmbCharSetCode128.SelectedIndex = 1 Then
            BarcodeProfessional1.Code128CharSet = Code128.Code128CharSetB
        ElseIf cmbCharSetCode128.SelectedIndex = 2 Then
            BarcodeProfessional1.Code128CharSet = Code128.Code128CharSetC
        End If
    End Sub

    Private Sub barcodefirsttimeload()
        ' The printer and paper lists are filled only when at least one printer is installed;
        ' otherwise only the message is shown.
        If PrinterSettings.InstalledPrinters.Count > 0 Then
            Me.LoadPrinters()
            Me.LoadPaperSizes()
        Else
            MessageBox.Show("No installed printers found", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        Try
            ' With no installed printers the list is empty and no printer is selected. The
            ' registry restore and the first-run defaults still run.
            If cmbPrinters.Items.Count > 0 Then cmbPrinters.SelectedIndex = 0
            Dim regKey As Microsoft.Win32.RegistryKey
            ' The key is opened writable and read from HKEY_CURRENT_USER under a subkey named
            ' after the form. Nothing is returned when it does not exist yet, which sends the code
            ' to the first-run defaults below.
            regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Me.Name, True)
            If Not regKey Is Nothing Then
                ' Operate on regKey here
                ' Printer

                cmbPrinters.SelectedItem = regKey.GetValue("Printer", 0)
                '----------------------------------------------------------
                ' Paper Size
                Dim paperIndex As Integer = Convert.ToInt32(regKey.GetValue("PaperSize", 0))
                ' Accepts -1 because the close handler saves SelectedIndex even when nothing is
                ' selected; an index past the end of the list is skipped. For example, with 12
                ' paper names a saved 15 is ignored.
                If paperIndex >= -1 AndAlso paperIndex < cmbPaperSize.Items.Count Then cmbPaperSize.SelectedIndex = paperIndex
                ' Landscape
                RadioLandscape.Checked = Convert.ToBoolean(regKey.GetValue("landscape", 0))
                ' Left Margin
                txtLeft.Text = regKey.GetValue("left", 300)
                ' Top Margin
                txtTop.Text = regKey.GetValue("top", 150)

                ' Set while lf is 0, so the change handler does nothing; BarcodeTypeSetsymbology
                ' applies this set later, once Load has set lf.
                cmbCharSetCode128.SelectedIndex = regKey.GetValue("CODE128CHARSET", 0)
                txtBarHeight.Text = regKey.GetValue("height", 0.5)
                txtBarWidth.Text = regKey.GetValue("width", 0.0)
                txtQuietZoneLeftRight.Text = regKey.GetValue("QuietZoneLeftRight", 0.15)
                txtQuietZoneTop.Text = regKey.GetValue("QuietZoneTop", 0.0)
                txtQuietZoneBottom.Text = regKey.GetValue("QuietZoneBottom", 0.0)
                ' The font size is saved and restored through the NumericUpDown's text rather than
                ' its Value.
                NumericUpDown1.Text = regKey.GetValue("font", 10)
                regKey.Close()
            Else
                ' First-run defaults. Margins are whole numbers for the print margins (300 and
                ' 150), and the bar sizes are decimals later read by setInitialBarcodeProperties.
                txtQuietZoneTop.Text = 0
                txtLeft.Text = 300
                txtTop.Text = 150
                txtBarHeight.Text = 0.4
                txtBarWidth.Text = 0.01
                txtQuietZoneLeftRight.Text = 0.15
                txtQuietZoneBottom.Text = 0
            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Sub LoadPrinters()
        cmbPrinters.BeginUpdate()
        Dim Printer As String
        For Each Printer In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            cmbPrinters.Items.Add(Printer.ToString())
        Next
        cmbPrinters.EndUpdate()
    End Sub

    ''' <summary>
    ''' The sizes are taken from a new PrinterSettings, which describes the default printer rather
    ''' than the one picked in cmbPrinters; the print buttons match against the same list.
    ''' </summary>
    Private Sub LoadPaperSizes()
        Dim _PrinterSettings As New PrinterSettings()
        Dim _PaperSize As New PaperSize()
        cmbPaperSize.BeginUpdate()
        For Each _PaperSize In _PrinterSettings.PaperSizes
            cmbPaperSize.Items.Add(_PaperSize.PaperName)
        Next
        cmbPaperSize.EndUpdate()
    End Sub

    Private Sub btnPrintBarcode_Click(sender As System.Object, e As System.EventArgs) Handles btnPrintBarcode.Click

        ' A new document is built on each click, and the page handler depends on the label-text
        ' checkbox: pd_PrintPage draws the barcode alone, and LBL_PrintPage adds a text line and a
        ' rule above it.
        Dim customPrintDoc As New PrintDocument
        Dim pdlg As New PrintDialog
        If Not chkPrintWithLabelText.Checked Then
            AddHandler customPrintDoc.PrintPage, AddressOf pd_PrintPage
        Else
            AddHandler customPrintDoc.PrintPage, AddressOf LBL_PrintPage
        End If

        ' Bad margins end the click silently here; the message for them comes from the Leave
        ' handlers.
        If Not isWholeNumber.valid(txtLeft.Text) Then
            Exit Sub
        End If
        If Not isWholeNumber.valid(txtTop.Text) Then
            Exit Sub
        End If
        If cmbPrinters.SelectedIndex < 0 Then
            MsgBox("Printer must be selected", MsgBoxStyle.OkOnly, Me.Text)
            Exit Sub
        End If
        If cmbPaperSize.SelectedIndex < 0 Then
            MsgBox("Paper size must be selected", MsgBoxStyle.OkOnly, Me.Text)
            Exit Sub
        End If

        ' The selected list item is used directly as the printer name.
        customPrintDoc.DefaultPageSettings.PrinterSettings.PrinterName = cmbPrinters.SelectedItem
        ' Set up the paper size
        Dim dr As DialogResult
        Dim _PrinterSettings As New PrinterSettings()
        Dim _PaperSize As New PaperSize()
        ' Looks up the paper by name in the default printer's sizes; if several share a name, the
        ' last one wins, and if none match, the document keeps its default paper size.
        For Each _PaperSize In _PrinterSettings.PaperSizes
            If cmbPaperSize.SelectedItem = _PaperSize.PaperName Then
                customPrintDoc.DefaultPageSettings.PaperSize = _PaperSize
            End If
        Next
        customPrintDoc.DefaultPageSettings.Landscape = RadioLandscape.Checked
        ' Set up the left and top margins
        customPrintDoc.DefaultPageSettings.Margins.Left = txtLeft.Text
        customPrintDoc.DefaultPageSettings.Margins.Top = txtTop.Text
        ' Set up the document to use in the printer dialog 
        pdlg.Document = customPrintDoc
        dr = pdlg.ShowDialog
        If dr = System.Windows.Forms.DialogResult.OK Then
            ' The name is read after the dialog, so it reflects any printer the user switched to
            ' there.
            printername = customPrintDoc.PrinterSettings.PrinterName

            customPrintDoc.Print()
            customPrintDoc.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' Builds the document exactly as the print button does, but shows it in a full-screen preview
    ''' at 100% zoom instead of a print dialog.
    ''' </summary>
    Private Sub btnPrintBarcodePreview_Click(sender As System.Object, e As System.EventArgs) Handles btnPrintBarcodePreview.Click
        Dim customPrintDoc As New PrintDocument
        Dim printPreview As New PrintPreviewDialog
        If Not chkPrintWithLabelText.Checked Then
            AddHandler customPrintDoc.PrintPage, AddressOf pd_PrintPage
        Else
            AddHandler customPrintDoc.PrintPage, AddressOf LBL_PrintPage
        End If

        If Not isWholeNumber.valid(txtLeft.Text) Then
            Exit Sub
        End If
        If Not isWholeNumber.valid(txtTop.Text) Then
            Exit Sub
        End If
        If cmbPrinters.SelectedIndex < 0 Then
            MsgBox("Printer must be selected", MsgBoxStyle.OkOnly, Me.Text)
            Exit Sub
        End If
        If cmbPaperSize.SelectedIndex < 0 Then
            MsgBox("Paper size must be selected", MsgBoxStyle.OkOnly, Me.Text)
            Exit Sub
        End If


        customPrintDoc.DefaultPageSettings.PrinterSettings.PrinterName = cmbPrinters.SelectedItem
        ' Set up the paper size
        Dim _PrinterSettings As New PrinterSettings()
        Dim _PaperSize As New PaperSize()
        For Each _PaperSize In _PrinterSettings.PaperSizes
            If cmbPaperSize.SelectedItem = _PaperSize.PaperName Then
                customPrintDoc.DefaultPageSettings.PaperSize = _PaperSize
            End If
        Next
        customPrintDoc.DefaultPageSettings.Landscape = RadioLandscape.Checked
        ' Set up the left and top margins
        customPrintDoc.DefaultPageSettings.Margins.Left = txtLeft.Text
        customPrintDoc.DefaultPageSettings.Margins.Top = txtTop.Text
        ' Set up the document to use in the printer dialog 
        printPreview.Document = customPrintDoc
        ' Set up Preview window
        printPreview.Width = Screen.PrimaryScreen.Bounds.Width
        printPreview.Height = Screen.PrimaryScreen.Bounds.Height
        printPreview.PrintPreviewControl.Zoom = 1.0
        printPreview.ShowDialog()
        printPreview.Dispose()
        customPrintDoc.Dispose()

    End Sub
    Private Sub pd_PrintPage(ByVal sender As Object, _
   ByVal ev As System.Drawing.Printing.PrintPageEventArgs)

        Try

            ' Draws the barcode at the margin numbers themselves, measured from the page origin,
            ' rather than at e.MarginBounds; only the one page is drawn, because HasMorePages is
            ' never set.
            BarcodeProfessional1.DrawOnCanvas(ev.Graphics, New Point(Convert.ToInt32(txtLeft.Text), Convert.ToInt32(txtTop.Text)))

        Catch ex As Exception
            ' Errors while drawing are logged and the page prints blank.
            WriteMsg(StringsE.UnableToPrint(Me.Text), ex, False)
        End Try

    End Sub


    ''' <summary>
    ''' Enter copies the typed data into the barcode; typing alone does not change the image.
    ''' </summary>
    Private Sub _KeyDown(sender As Object, e As KeyEventArgs) Handles txtBarcodeData.KeyDown
        If e.KeyValue = Keys.Enter Then
            'enter key is down
            BarcodeProfessional1.Code = txtBarcodeData.Text
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Enter copies the description into the barcode's human-readable text.
    ''' </summary>
    Private Sub txtAdditionalText_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles txtAdditionalText.KeyDown
        If e.KeyValue = Keys.Enter Then
            'enter key is down
            BarcodeProfessional1.Text = txtAdditionalText.Text
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Only warns; the bad text stays in the box, and the print buttons refuse it later.
    ''' </summary>
    Private Sub txtLeft_Leave(sender As Object, e As System.EventArgs) Handles txtLeft.Leave
        If Not isWholeNumber.valid(txtLeft.Text) Then
            MessageBox.Show("Left margin must be a whole number", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub
    Private Sub txtTop_Leave(sender As Object, e As System.EventArgs) Handles txtTop.Leave
        If Not isWholeNumber.valid(txtTop.Text) Then
            MessageBox.Show("Top margin must be a whole number", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub
    ''' <summary>
    ''' The save dialog is the Microsoft.Win32 one, whose ShowDialog returns a nullable Boolean,
    ''' hence the comparison with True.
    ''' </summary>
    Private Sub btnBarcodeFile_Click(sender As System.Object, e As System.EventArgs) Handles btnBarcodeFile.Click
        Try

            Dim filename As String
            filename = BarcodeProfessional1.Code
            Dim sfd As New Microsoft.Win32.SaveFileDialog

            With sfd
                .Title = "Select format"

                .Filter = "JPG files (*.jpg)|*.jpg|PNG files (*.png)|*.png|BMP files (*.bmp)|*.bmp"
                ' Filter indexes count from 1, so 2 preselects PNG.
                .FilterIndex = 2
                .OverwritePrompt = True
                ' The barcode data becomes the suggested file name.
                .FileName = filename

                If .ShowDialog = True Then
                    ' The format is chosen from the extension the user ends up with, so
                    ' "label.png" is saved as PNG even if the JPG filter was selected; any other
                    ' extension saves nothing.
                    Dim ext As String = System.IO.Path.GetExtension(.FileName).ToUpper()

                    If ext = (".JPG") Then
                        BarcodeProfessional1.Save(.FileName, System.Drawing.Imaging.ImageFormat.Jpeg)
                    ElseIf ext = (".PNG") Then
                        BarcodeProfessional1.Save(.FileName, System.Drawing.Imaging.ImageFormat.Png)
                    ElseIf ext = (".BMP") Then
                        BarcodeProfessional1.Save(.FileName, System.Drawing.Imaging.ImageFormat.Bmp)
                    End If

                End If

            End With


        Catch ex As Exception
            Dim x As String = Me.Text + " , Error  - unable to save barcode as image  "
            WriteMsg(x, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Like the other size boxes: text that verifyDecimal rejects shows a message and is not
    ''' applied, and text it accepts is copied to the control. The control keeps its previous value
    ''' until the text is corrected.
    ''' </summary>
    Private Sub txtBarHeight_Leave(sender As Object, e As System.EventArgs) Handles txtBarHeight.Leave
        Dim string1 As String
        string1 = txtBarHeight.Text
        Dim testInputAsInteger As Decimal = 0.0
        If Not verifyDecimal.valid(string1, testInputAsInteger) Then
            MessageBox.Show("Height must be in a ##.00 format", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        BarcodeProfessional1.BarHeight = Convert.ToDecimal(txtBarHeight.Text)
    End Sub

    Private Sub txtBarWidth_Leave(sender As Object, e As System.EventArgs) Handles txtBarWidth.Leave
        Dim string1 As String
        string1 = txtBarWidth.Text
        Dim testInputAsInteger As Decimal = 0.0
        If Not verifyDecimal.valid(string1, testInputAsInteger) Then
            MessageBox.Show("Width must be in a ##.00 format", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        BarcodeProfessional1.BarWidth = Convert.ToDecimal(txtBarWidth.Text)
    End Sub

    ''' <summary>
    ''' Repeats the lf check itself, then applies the set and refreshes the label.
    ''' </summary>
    Private Sub cmbCharSetCode128_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCharSetCode128.SelectedIndexChanged
        If lf = 0 Then Exit Sub
        setcharsetCode128()
        barcodeSymbologyLabel()
    End Sub

    Private Sub txtQuietZoneLeftRight_Leave(sender As Object, e As System.EventArgs) Handles txtQuietZoneLeftRight.Leave
        Dim string1 As String
        string1 = txtQuietZoneLeftRight.Text
        Dim testInputAsInteger As Decimal = 0.0
        If Not verifyDecimal.valid(string1, testInputAsInteger) Then
            MessageBox.Show("Zone Left Right must be value", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        BarcodeProfessional1.QuietZoneWidth = Convert.ToDecimal(txtQuietZoneLeftRight.Text)
    End Sub

    Private Sub txtQuietZoneTop_Leave(sender As Object, e As System.EventArgs) Handles txtQuietZoneTop.Leave
        Dim string1 As String
        string1 = txtQuietZoneTop.Text
        Dim testInputAsInteger As Decimal = 0.0
        If Not verifyDecimal.valid(string1, testInputAsInteger) Then
            MessageBox.Show("Zone Top must be a value", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        BarcodeProfessional1.TopMargin = Convert.ToDecimal(txtQuietZoneTop.Text)
    End Sub

    ''' <summary>
    ''' Click is raised after the checkbox has toggled, so Checked is already the new state.
    ''' </summary>
    Private Sub chkCalcCheckSum_Click(sender As System.Object, e As System.EventArgs) Handles chkCalcCheckSum.Click
        BarcodeProfessional1.AddChecksum = Me.chkCalcCheckSum.Checked
    End Sub

    Private Sub txtQuietZoneBottom_Leave(sender As Object, e As System.EventArgs) Handles txtQuietZoneBottom.Leave
        Dim string1 As String
        string1 = txtQuietZoneBottom.Text
        Dim testInputAsInteger As Decimal = 0.0
        If Not verifyDecimal.valid(string1, testInputAsInteger) Then
            MessageBox.Show("Zone Bottom must be a value", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        BarcodeProfessional1.BottomMargin = Convert.ToDecimal(txtQuietZoneBottom.Text)
    End Sub

    Private Sub cmbBarCodeRatio_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbBarCodeRatio.SelectedIndexChanged
        If lf = 0 Then Exit Sub
        ' The selected item is passed to BarRatio by implicit conversion.
        BarcodeProfessional1.BarRatio = cmbBarCodeRatio.SelectedItem

    End Sub
    ''' <summary>
    ''' Lays out a label from the top of the margin area: one text line with the code and
    ''' description, a rule two line heights down, and the barcode one more line height below. For
    ''' example, with MarginBounds.Top = 150 and a 16-unit line height, the text is at 150, the rule
    ''' at 182 and the barcode at 198.
    ''' </summary>
    Private Sub LBL_PrintPage(ByVal sender As Object, _
 ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        Dim FONTSIZE As Single = Convert.ToSingle(NumericUpDown1.Value)
        ' The font size comes from the NumericUpDown, which is also saved to the registry.
        Dim printFont1 As New Font("Arial", FONTSIZE, FontStyle.Regular)
        Dim lineHeight As Single
        Dim leftMargin As Single
        Dim yPos As Single
        Dim startPoint As Point
        Dim endPoint As Point
        Dim borderSize As RectangleF
        Dim PP As Pen
        Dim PF As PointF
        ' Set a starting point on the page 
        leftMargin = e.MarginBounds.Left
        yPos = e.MarginBounds.Top


        ' Measured with the page's Graphics, so the spacing below is in the same units as the
        ' drawing.
        lineHeight = (printFont1.GetHeight(e.Graphics))

        e.Graphics.DrawString(BarcodeProfessional1.Code + "     " + BarcodeProfessional1.Text, printFont1, Brushes.Black, leftMargin, yPos)
        yPos = yPos + (lineHeight * 2)
        ' The Single y position is rounded when it is placed in an integer Point.
        startPoint = New Point(e.MarginBounds.Left, yPos)
        endPoint = New Point(e.MarginBounds.Right, yPos)
        PP = New Pen(Brushes.Black)
        e.Graphics.DrawLine(PP, startPoint, endPoint)
        yPos = yPos + lineHeight
        borderSize = New RectangleF( _
            leftMargin, yPos, e.MarginBounds.Right - e.MarginBounds.Left, lineHeight * 3)

        PF = New PointF(leftMargin, yPos)
        BarcodeProfessional1.DrawOnCanvas(e.Graphics, PF)
        PP.Dispose()
        printFont1.Dispose()

    End Sub

    ''' <summary>
    ''' Saves every restored setting back under the same key names Load reads. When the key is
    ''' missing, it is created under Software in HKEY_CURRENT_USER and the same values are written
    ''' there. Exceptions are swallowed, but both keys are closed in Finally.
    ''' </summary>
    Private Sub frmBarCodeLabels_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed

        Dim regKey As Microsoft.Win32.RegistryKey = Nothing
        Dim Myfile As Microsoft.Win32.RegistryKey = Nothing
        Try

            regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Me.Name, True)
            If Not regKey Is Nothing Then
                '
                ' Printer
                If cmbPrinters.SelectedItem IsNot Nothing Then regKey.SetValue("Printer", cmbPrinters.SelectedItem)
                '----------------------------------------------------------
                ' Paper Size
                regKey.SetValue("PaperSize", cmbPaperSize.SelectedIndex)
                ' Landscape
                regKey.SetValue("landscape", RadioLandscape.Checked.ToString)
                ' Left Margin
                regKey.SetValue("left", txtLeft.Text)
                ' Top Margin
                regKey.SetValue("top", txtTop.Text)


                regKey.SetValue("CODE128CHARSET", cmbCharSetCode128.SelectedIndex)
                regKey.SetValue("height", txtBarHeight.Text)
                regKey.SetValue("width", txtBarWidth.Text)
                regKey.SetValue("QuietZoneLeftRight", txtQuietZoneLeftRight.Text)
                regKey.SetValue("QuietZoneTop", txtQuietZoneTop.Text)
                regKey.SetValue("QuietZoneBottom", txtQuietZoneBottom.Text)

                regKey.SetValue("font", Me.NumericUpDown1.Text)
            Else
                Dim UserKey As Microsoft.Win32.RegistryKey
                Dim MySoftwareKey As Microsoft.Win32.RegistryKey

                UserKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                ' CreateSubKey opens the key if it already exists, so this works on the first
                ' close and on later ones.
                MySoftwareKey = UserKey.CreateSubKey("Beltevex")
                Myfile = MySoftwareKey.CreateSubKey(Me.Name)
                MySoftwareKey.Close()
                UserKey.Close()

                If cmbPrinters.SelectedItem IsNot Nothing Then Myfile.SetValue("Printer", cmbPrinters.SelectedItem)
                '----------------------------------------------------------
                ' Paper Size
                Myfile.SetValue("PaperSize", cmbPaperSize.SelectedIndex)
                ' Landscape
                Myfile.SetValue("landscape", RadioLandscape.Checked.ToString)
                ' Left Margin
                Myfile.SetValue("left", txtLeft.Text)
                ' Top Margin
                Myfile.SetValue("top", txtTop.Text)


                Myfile.SetValue("CODE128CHARSET", cmbCharSetCode128.SelectedIndex)
                Myfile.SetValue("height", txtBarHeight.Text)
                Myfile.SetValue("width", txtBarWidth.Text)
                Myfile.SetValue("QuietZoneLeftRight", txtQuietZoneLeftRight.Text)
                Myfile.SetValue("QuietZoneTop", txtQuietZoneTop.Text)
                Myfile.SetValue("QuietZoneBottom", txtQuietZoneBottom.Text)

                Myfile.SetValue("font", Me.NumericUpDown1.Text)

            End If

        Catch ex As Exception
        Finally
            If regKey IsNot Nothing Then regKey.Close()
            If Myfile IsNot Nothing Then Myfile.Close()
        End Try
    End Sub

    Private Sub cmdOK_Click(sender As System.Object, e As System.EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub

    Private Sub HelpToolStripButton_Click(sender As Object, e As EventArgs) Handles HelpToolStripButton.Click
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        ' Opens the manual as a non-modal window centred on the screen, so the form stays usable
        ' while it is shown.
        Dim uh As New ManualWindow(InventoryIndex, Me.Text)
        uh.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        uh.Show()
    End Sub

End Class
