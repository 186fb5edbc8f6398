' Lets the user choose a printer, paper size, orientation, margins and two font sizes, then prints
' or previews one shipping label drawn from fields the caller sets on the form. Loading centres
' the form, and runPrint fills both combo boxes and then restores the last choices from a key
' under the current user's registry hive. The print and preview paths each build a PrintDocument
' from the controls and leave all drawing to LBL_PrintPage, which reads the public fields and the
' two address tables. Closing the form writes the control values back to the same key, and neither
' path prints while a margin box shows an error.
Option Compare Text
Option Strict Off
Option Explicit On
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports pelrirex
Imports mireto
Imports System.Drawing
Imports System.Windows.Forms
Public Class frmShippingPrintDLG
    ''' <summary>
    ''' Copied into PrinterSettings.Copies by both the print and the preview paths.
    ''' </summary>
    Public PrintCopies As Integer
    Dim Printername As String
    Dim landscape As Integer = 1
    Dim lf As Integer
    Public shipMethod As String
    Public netWeight As String
    Public ShippingRefNo As String
    Public deliverToIndex As Integer
    Public fromIndex As Integer
    Public Customer As String
    Public AccountID As Integer
    Dim ShipMethodLabel As String
    ''' <summary>
    ''' Deliver-to table: LBL_PrintPage reads the row at deliverToIndex by column position (1 to 5,
    ''' and 9).
    ''' </summary>
    Public dtCadr As New DataTable
    ''' <summary>
    ''' Sender table: LBL_PrintPage reads the row at fromIndex by the column names "telNo" and
    ''' "eMail" and passes the table to Addresses.AddressString.
    ''' </summary>
    Public dtBadr As New DataTable
    Public TrackingNo As String = String.Empty
    Public GoodsType As String = ""
    ''' <summary>
    ''' This default is replaced by CLabels.ShipTrackNo once runPrint gets past its printer check.
    ''' </summary>
    Dim TracNoLabel As String = "Tracking No"

    Private Sub frmShippingPrintDLG_Load(ByVal sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        ' The Double result is rounded into the Integer property under Option Strict Off, e.g. a
        ' 1920-wide screen and a 500-wide form give (1920-500)/2 = 710.
        Me.Left = (Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2.0
        Me.Top = (Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2.0
        runPrint()
    End Sub

    Public Sub runPrint()

        ' With no printers installed, the combo boxes are never filled and no saved settings are
        ' restored.
        If (PrinterSettings.InstalledPrinters.Count <= 0) Then
            MsgBox("No installed printers found", , Me.Text)
            Exit Sub
        End If
        ' Must run before the registry block, because the saved printer name is matched against
        ' these items.
        LoadPrinters()
        ShipMethodLabel = CLabels.ShipMethod
        TracNoLabel = CLabels.ShipTrackNo
        LoadPaperSizes()
        Dim prnInfo As RegistryKey = Nothing
        Try
            ' Defaults are set first so they stand when the key does not exist yet; each
            ' assignment also fires the TextChanged validation.
            txtLeft.Text = "25"
            txtRight.Text = "10"
            txtTop.Text = "25"
            txtBottom.Text = "10"

            ' Nothing until saveIndexes first creates the key, so a first run keeps the defaults
            ' above.
            prnInfo = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\ShipPrint1", True)
            If Not prnInfo Is Nothing Then

                cmbPrinters.SelectedItem = prnInfo.GetValue("Printer", 0)
                ' Stored as a position in the paper-size list, not as a name; an index outside the
                ' list throws, the catch resets the margins, and the later values are not
                ' restored.
                cmbPaperSize.SelectedIndex = Convert.ToInt32(prnInfo.GetValue("PaperSize", 0))
                ' saveIndexes stores "True" or "False" as text, which Convert.ToBoolean parses
                ' back.
                RadioLandscape.Checked = Convert.ToBoolean(prnInfo.GetValue("landscape", 1))
                txtLeft.Text = prnInfo.GetValue("left", 25)
                txtRight.Text = prnInfo.GetValue("right", 10)
                txtTop.Text = prnInfo.GetValue("top", 25)
                txtBottom.Text = prnInfo.GetValue("bottom", 10)
                ' A stored value outside the control's Minimum and Maximum throws and falls to the
                ' catch.
                NumericUpDown1.Value = Convert.ToInt32(prnInfo.GetValue("font", 7))
                NumericUpDownFontSizeTo.Value = Convert.ToInt32(prnInfo.GetValue("font_to", 9))
                prnInfo.Close()
            End If
        Catch ex As Exception
            If prnInfo IsNot Nothing Then prnInfo.Close()
            txtLeft.Text = "25"
            txtRight.Text = "10"
            txtTop.Text = "25"
            txtBottom.Text = "10"
        End Try
        lf = 1
    End Sub
    ''' <summary>
    ''' Adds every installed printer name in enumeration order without clearing the list first.
    ''' </summary>
    Private Sub LoadPrinters()
        cmbPrinters.BeginUpdate()

        Dim Item As String
        For Each Item In PrinterSettings.InstalledPrinters
            cmbPrinters.Items.Add(Item.ToString)
        Next

        cmbPrinters.EndUpdate()

    End Sub
    ''' <summary>
    ''' A new PrinterSettings describes the default printer, so the list shows that printer's sizes
    ''' and is not rebuilt when another printer is selected.
    ''' </summary>
    Private Sub LoadPaperSizes()

        ' Shows PaperName, while SelectedItem still returns the PaperSize object that the print
        ' code assigns directly.
        cmbPaperSize.DisplayMember = "PaperName"

        Dim PS As New PrinterSettings
        Dim RS As New PaperSize

        cmbPaperSize.BeginUpdate()
        For Each RS In PS.PaperSizes
            cmbPaperSize.Items.Add(RS)
        Next
        cmbPaperSize.EndUpdate()

    End Sub
    Private Sub cmdPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrint.Click
        PrintAddressLabels(True)
        ' Set whether or not anything printed; on a modal form this closes it, which triggers
        ' saveIndexes.
        Me.DialogResult = DialogResult.OK
    End Sub
    ''' <summary>
    ''' Returns False when no printer exists, a margin box has an error, or an exception occurs; it
    ''' returns True otherwise, even when the user cancels the print dialog.
    ''' </summary>
    Public Function PrintAddressLabels(ByVal showDialog As Boolean) As Boolean
        Try

            If (PrinterSettings.InstalledPrinters.Count <= 0) Then
                MsgBox("No installed printers found", , Me.Text)
                Return False
            End If

            ' Under Option Compare Text, any non-empty error message compares greater than "", and
            ' the TextChanged handlers set those messages.
            If ErrorProvider1.GetError(txtTop) > "" Then Return False
            If ErrorProvider1.GetError(txtLeft) > "" Then Return False
            If ErrorProvider1.GetError(txtRight) > "" Then Return False
            If ErrorProvider1.GetError(txtBottom) > "" Then Return False

            Dim ppvw As New PrintDocument
            AddHandler ppvw.PrintPage, AddressOf LBL_PrintPage

            ppvw.PrinterSettings.Copies = PrintCopies
            ppvw.DefaultPageSettings.PrinterSettings.PrinterName = cmbPrinters.SelectedItem()
            ppvw.DefaultPageSettings.PaperSize = cmbPaperSize.SelectedItem

            ppvw.DefaultPageSettings.Landscape = RadioLandscape.Checked

            ' Margins are in hundredths of an inch, so the default left value of 25 means a
            ' quarter inch.
            ppvw.DefaultPageSettings.Margins.Left = CInt(txtLeft.Text)
            ppvw.DefaultPageSettings.Margins.Right = CInt(txtRight.Text)
            ppvw.DefaultPageSettings.Margins.Top = CInt(txtTop.Text)
            ppvw.DefaultPageSettings.Margins.Bottom = CInt(txtBottom.Text)

            ppvw.DocumentName = "Shipping Label"

            If showDialog Then
                Dim pdialog As New PrintDialog
                pdialog.Document = ppvw
                Dim dr As DialogResult = pdialog.ShowDialog()
                If dr = Windows.Forms.DialogResult.OK Then
                    ' Copies the printer chosen in the dialog into the page settings before
                    ' printing.
                    ppvw.DefaultPageSettings.PrinterSettings.PrinterName = ppvw.PrinterSettings.PrinterName
                    ppvw.Print()
                End If
            Else
                ppvw.Print()
            End If
            Return True
        Catch ex As Exception
            ' The failure is logged here and reaches the caller only as False.
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Text), ex, False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Draws the whole label on one page: a header, a ruled delivery block in the larger font, then
    ''' two columns in the smaller font, with references on the left and the sender's address on the
    ''' right.
    ''' </summary>
    Private Sub LBL_PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        Dim oFont As Font
        Dim f_size As Single = CType(NumericUpDown1.Value, Single)
        Dim f_to As Single = CType(NumericUpDownFontSizeTo.Value, Single)
        Dim oFontTo As New Font("Arial", f_to)
        oFont = New Font("Arial", f_size)
        Dim ItalicsFont As New Font("Arial", f_size, FontStyle.Italic)
        Dim LineHeight As Single
        Dim yPos As Single = e.MarginBounds.Top
        Dim HeaderLeft As Single = e.MarginBounds.Left
        Dim myPen As Pen
        Dim myPen2 As Pen
        Dim LBToHeight As Single
        ' The larger font's height spaces the delivery block, and the smaller font's height spaces
        ' everything after the second rule.
        LineHeight = oFontTo.GetHeight(e.Graphics)
        Dim L As Integer
        LBToHeight = oFont.GetHeight(e.Graphics)
        yPos = e.MarginBounds.Top

        HeaderLeft = e.MarginBounds.Left + 10
        ' Puts the right column 35 units past the middle of the printable width, e.g. margins from
        ' 25 to 1075 give 25 + 35 + 525 = 585.
        Dim HeaderLeftCentered As Single = e.MarginBounds.Left + 35 + (e.MarginBounds.Right - e.MarginBounds.Left) / 2
        'print header
        e.Graphics.DrawString(shipMethod, oFontTo, Brushes.Black, HeaderLeftCentered, yPos)
        yPos += LineHeight

        'line
        Dim myFromPoint As Point
        Dim myToPoint As Point

        myFromPoint = New Point(CInt(e.MarginBounds.Left), CInt(yPos))
        myToPoint = New Point(CInt(e.MarginBounds.Right), CInt(yPos))
        myPen = New Pen(Brushes.Black, 1)
        e.Graphics.DrawLine(myPen, myFromPoint, myToPoint)
        yPos += LBToHeight / 2

        'ship Label
        e.Graphics.DrawString(dtCadr.Rows.Item(deliverToIndex).Item(9), oFontTo, Brushes.Black, HeaderLeft, yPos)
        yPos += LineHeight

        'Order.group Label
        e.Graphics.DrawString(Customer, oFontTo, Brushes.Black, HeaderLeft, yPos)
        yPos += LineHeight

        'address Label
        e.Graphics.DrawString(dtCadr.Rows.Item(deliverToIndex).Item(1), oFontTo, Brushes.Black, HeaderLeft, yPos)
        yPos += LineHeight

        e.Graphics.DrawString(dtCadr.Rows.Item(deliverToIndex).Item(2), oFontTo, Brushes.Black, HeaderLeft, yPos)
        yPos += LineHeight

        'address Label2
        If dtCadr.Rows.Item(deliverToIndex).Item(3) <> "" Then
            e.Graphics.DrawString(dtCadr.Rows.Item(deliverToIndex).Item(3) + "  " + dtCadr.Rows.Item(deliverToIndex).Item(4), oFontTo, Brushes.Black, HeaderLeft, yPos)
        Else
            e.Graphics.DrawString(dtCadr.Rows.Item(deliverToIndex).Item(4), oFontTo, Brushes.Black, HeaderLeft, yPos)
        End If
        yPos += LineHeight

        e.Graphics.DrawString(dtCadr.Rows.Item(deliverToIndex).Item(5), oFontTo, Brushes.Black, HeaderLeft, yPos)
        yPos += LineHeight

        'HLINE
        yPos += LBToHeight / 2

        Dim myFromPoint1 As Point
        Dim myToPoint1 As Point
        myFromPoint1 = New Point(CInt(e.MarginBounds.Left), CInt(yPos))
        myToPoint1 = New Point(CInt(e.MarginBounds.Right), CInt(yPos))
        myPen2 = New Pen(Brushes.Black, 1)
        e.Graphics.DrawLine(myPen2, myFromPoint1, myToPoint1)
        yPos += LBToHeight
        e.Graphics.DrawString(ShippingRefNo.ToString + " - " + AccountID.ToString, oFont, Brushes.Black, HeaderLeft, yPos)
        ' L tracks the left column separately so that yPos stays at the reference line, where the
        ' right column starts; assigning to the Integer L rounds the value.
        L = yPos
        L += LBToHeight
        'print FROM company phone
        If dtBadr.Rows.Item(fromIndex).Item("telNo") <> "" Then
            e.Graphics.DrawString("tel:" + dtBadr.Rows.Item(fromIndex).Item("telNo"), oFont, Brushes.Black, HeaderLeft, L)
            L += LBToHeight
        End If

        If dtBadr.Rows.Item(fromIndex).Item("eMail") <> "" Then
            e.Graphics.DrawString("email: " + dtBadr.Rows.Item(fromIndex).Item("eMail"), oFont, Brushes.Black, HeaderLeft, L)
            L += LBToHeight
        End If

        If TrackingNo.Length > 0 Then
            e.Graphics.DrawString(TracNoLabel + ": " + Me.TrackingNo, oFont, Brushes.Black, HeaderLeft, L)
            L += LBToHeight
        End If

        If GoodsType.Length > 0 Then
            e.Graphics.DrawString(CLabels.ShipTypeOfGoods + ": " + Me.GoodsType, oFont, Brushes.Black, HeaderLeft, L)
            L += LBToHeight
        End If
        ' Drawn at the same height as the reference line, so both columns start level.
        e.Graphics.DrawString("from:  ", ItalicsFont, Brushes.Black, HeaderLeftCentered, yPos)

        yPos += LBToHeight
        e.Graphics.DrawString(Addresses.AddressString(dtBadr, My.Settings.AccountName, fromIndex, True), oFont, Brushes.Black, HeaderLeftCentered, yPos)

        yPos += LBToHeight
        ' The fonts and pens are created on every page call, so they are released here.
        oFontTo.Dispose()
        oFont.Dispose()
        ItalicsFont.Dispose()
        myPen.Dispose()
        myPen2.Dispose()
    End Sub

    ''' <summary>
    ''' Closes a modal form without printing; the Closed handler still saves the settings.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub txtLeft_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLeft.TextChanged
        ' Clearing the error first means a valid entry removes any earlier message, because an
        ' empty error counts as no error for the print checks.
        ErrorProvider1.SetError(txtLeft, "")
        If Not isWholeNumber.valid(txtLeft.Text) Then ErrorProvider1.SetError(txtLeft, "Value must be a whole number")
    End Sub

    Private Sub txtRight_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRight.TextChanged
        ErrorProvider1.SetError(txtRight, "")
        If Not isWholeNumber.valid(txtRight.Text) Then ErrorProvider1.SetError(txtRight, "Value must be a whole number")
    End Sub
    Private Sub txtTop_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTop.TextChanged
        ErrorProvider1.SetError(txtTop, "")
        If Not isWholeNumber.valid(txtTop.Text) Then ErrorProvider1.SetError(txtTop, "Value must be a whole number")
    End Sub

    Private Sub txtBottom_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtBottom.TextChanged
        ErrorProvider1.SetError(txtBottom, "")
        If Not isWholeNumber.valid(txtBottom.Text) Then ErrorProvider1.SetError(txtBottom, "Value must be a whole number")
    End Sub

    ''' <summary>
    ''' Runs on every close, whether the form closes after OK, Print or cancel, so the current
    ''' choices are always written back.
    ''' </summary>
    Private Sub frmShippingPrintDLG_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        saveIndexes()
    End Sub

    ''' <summary>
    ''' Writes to the existing key, or builds the key one level at a time under Software and writes
    ''' the same values there; any failure is swallowed so closing never raises.
    ''' </summary>
    Private Sub saveIndexes()
        Try
            Dim keyP As RegistryKey
            Dim newkey As RegistryKey
            Dim baseRegKey As RegistryKey
            Dim prnInfo As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\ShipPrint1", True)
            If Not prnInfo Is Nothing Then
                ' If no printer is selected, SelectedItem is Nothing and the stored printer is
                ' left as it is.
                If cmbPrinters.SelectedItem IsNot Nothing Then prnInfo.SetValue("Printer", cmbPrinters.SelectedItem)
                ' Stored as an integer index into the list from LoadPaperSizes; the other values
                ' are stored as text and converted back in runPrint.
                prnInfo.SetValue("PaperSize", cmbPaperSize.SelectedIndex)
                prnInfo.SetValue("landscape", RadioLandscape.Checked.ToString)
                prnInfo.SetValue("left", txtLeft.Text)
                prnInfo.SetValue("right", txtRight.Text)
                prnInfo.SetValue("top", txtTop.Text)
                prnInfo.SetValue("bottom", txtBottom.Text)
                prnInfo.SetValue("font", NumericUpDown1.Value.ToString)
                prnInfo.SetValue("font_to", NumericUpDownFontSizeTo.Value.ToString)
                prnInfo.Close()
            Else
                ' CreateSubKey opens a level that already exists, so only the missing levels are
                ' created.
                baseRegKey = Registry.CurrentUser.OpenSubKey("Software", True) ' writable key
                keyP = baseRegKey.CreateSubKey("Beltevex")
                baseRegKey.Close()
                newkey = keyP.CreateSubKey("ShipPrint1")
                keyP.Close()
                Try
                    If cmbPrinters.SelectedItem IsNot Nothing Then newkey.SetValue("Printer", cmbPrinters.SelectedItem)
                    newkey.SetValue("PaperSize", cmbPaperSize.SelectedIndex)
                    newkey.SetValue("landscape", RadioLandscape.Checked.ToString)
                    newkey.SetValue("left", txtLeft.Text)
                    newkey.SetValue("right", txtRight.Text)
                    newkey.SetValue("top", txtTop.Text)
                    newkey.SetValue("bottom", txtBottom.Text)
                    newkey.SetValue("font", NumericUpDown1.Value.ToString)
                    newkey.SetValue("font_to", NumericUpDownFontSizeTo.Value.ToString)
                Finally
                    ' Closing the key in Finally releases it even when a SetValue call throws.
                    newkey.Close()
                End Try
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Uses the same settings and checks as PrintAddressLabels; the preview's own print button
    ''' prints through the same LBL_PrintPage handler.
    ''' </summary>
    Private Sub cmdPrintPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrintPreview.Click

        Try
            If (PrinterSettings.InstalledPrinters.Count <= 0) Then
                MsgBox("No installed printers found", , Me.Text)
            End If

            If ErrorProvider1.GetError(txtTop) > "" Then Exit Sub
            If ErrorProvider1.GetError(txtLeft) > "" Then Exit Sub
            If ErrorProvider1.GetError(txtRight) > "" Then Exit Sub
            If ErrorProvider1.GetError(txtBottom) > "" Then Exit Sub

            Dim ppvw As PrintDocument
            ppvw = New PrintDocument
            AddHandler ppvw.PrintPage, AddressOf LBL_PrintPage

            Dim DlgPreview As New PrintPreviewDialog

            ppvw.PrinterSettings.Copies = PrintCopies
            ppvw.DefaultPageSettings.PrinterSettings.PrinterName = cmbPrinters.SelectedItem()
            ppvw.DefaultPageSettings.PaperSize = cmbPaperSize.SelectedItem
            ppvw.DefaultPageSettings.Landscape = RadioLandscape.Checked
            ppvw.DefaultPageSettings.Margins.Left = CInt(txtLeft.Text)
            ppvw.DefaultPageSettings.Margins.Right = CInt(txtRight.Text)
            ppvw.DefaultPageSettings.Margins.Top = CInt(txtTop.Text)
            ppvw.DefaultPageSettings.Margins.Bottom = CInt(txtBottom.Text)
            ppvw.DocumentName = "Address Label"
            DlgPreview.Document = ppvw
            DlgPreview.Width = Screen.PrimaryScreen.Bounds.Width - 100
            DlgPreview.Height = Screen.PrimaryScreen.Bounds.Height - 100
            ' A zoom of 1 shows the page at full size inside a window 100 pixels smaller than the
            ' screen in each direction.
            DlgPreview.PrintPreviewControl.Zoom = 1

            Dim dtr As DialogResult
            dtr = DlgPreview.ShowDialog()
            If dtr = Windows.Forms.DialogResult.OK Then
            End If
            ' The dialog is created on each click and released once the preview closes.
            DlgPreview.Dispose()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Text), ex, False)
        End Try

    End Sub
End Class
