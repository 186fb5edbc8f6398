' Prints a single stores-location label to a chosen printer or to a preview. The label has store,
' location and code on one line, a rule, then item number and description, with an optional Code
' 128 barcode of the item number. The caller fills the public loc fields and StoreName before
' printing. On load the form fills the printer and paper lists, then restores the user's last
' choices from a per-form registry key under the current user, and on close saveIndexes writes
' them back to that key. Print and Preview both go through PrintAddressLabels, which builds a
' PrintDocument whose page is drawn by LBL_PrintPage.
Imports additional_functions_contr
Imports mireto
Imports pelrirex
Imports cs_functions
Imports System.Data.SqlClient
Imports System.Serviceprocess
Imports System.Runtime.InteropServices
Imports System.Management
Imports Microsoft.Win32
Imports System.ServiceModel
Imports Neodynamic.WinControls.BarcodeProfessional
Imports System.Drawing
Imports System.Windows.Forms
Public Class frmStoresLocPrintDLG
    ''' <summary>
    ''' Label text drawn by LBL_PrintPage; the caller sets these before Print or Preview, and a
    ''' field left unset prints as empty text.
    ''' </summary>
    Public locLocation, locCode, locItemNumber, locDescription As String
    Public StoreName As String = ""
    ''' <summary>
    ''' One barcode control is reused for every page; its symbology and sizing are set once on load,
    ''' and only Code changes per print.
    ''' </summary>
    Private BarcodeProfessional1 As New Neodynamic.WinControls.BarcodeProfessional.BarcodeProfessional

    Dim Printername As String
    Private landscape As Integer = 0
    Private lf As Integer

    Private Sub frmStoresLocPrintDLG_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Left = (Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2
        Me.Top = (Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2
        ' With no printers the load stops here, so the combos stay empty and neither the registry
        ' settings nor the barcode properties are loaded.
        If (System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count <= 0) Then
            MsgBox("No installed printers found", , Me.Text)
            Exit Sub
        End If

        LoadPrinters()
        LoadPaperSizes()

        'Set up defaults for registry settings

        Try
            ' Margin defaults are in hundredths of an inch, so 25 is a quarter inch; they are kept
            ' when the registry key is missing.
            txtLeft.Text = "25"
            txtRight.Text = "10"
            txtTop.Text = "25"
            txtBottom.Text = "10"

            Dim reg As Microsoft.Win32.RegistryKey
            ' The key path ends with the form's Name, so each dialog keeps its own settings;
            ' OpenSubKey returns Nothing until saveIndexes has created the key on a first close.
            reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)

            If Not reg Is Nothing Then
                cmbPrinters.SelectedItem = reg.GetValue("Printer", 0)
                ' PaperSize is stored as an index into cmbPaperSize, so it restores the same paper
                ' only while the default printer lists the same sizes in the same order; an index
                ' past the list throws and drops into the Catch.
                cmbPaperSize.SelectedIndex = Convert.ToInt32(reg.GetValue("PaperSize", 0))
                ' Booleans were saved as "True"/"False" strings, which Convert.ToBoolean reads
                ' back; the defaults of 1 turn landscape and the barcode on when a value is
                ' absent.
                RadioLandscape.Checked = Convert.ToBoolean(reg.GetValue("landscape", 1))
                txtLeft.Text = reg.GetValue("left", 25)
                txtRight.Text = reg.GetValue("right", 10)
                txtTop.Text = reg.GetValue("top", 25)
                txtBottom.Text = reg.GetValue("bottom", 10)
                NumericUpDown1.Value = Convert.ToInt32(reg.GetValue("font", 10))
                chkBarCodeItemNo.Checked = Convert.ToBoolean(reg.GetValue("barcode", 1))
                reg.Close()
            End If
            ' These run inside the same Try, so any failure while reading the registry also skips
            ' the barcode setup.
            barcodefirsttimeload()
            setInitialBarcodeProperties()
        Catch ex As Exception
            ' A failed registry read resets only the margins; selections applied before the
            ' failure stay.
            txtLeft.Text = "25"
            txtRight.Text = "10"
            txtTop.Text = "25"
            txtBottom.Text = "10"

        End Try

    End Sub

    Private Sub setInitialBarcodeProperties()
        Try
            Neodynamic.WinControls.BarcodeProfessional.BarcodeProfessional.LicenseOwner = "Jane Doe-Standard Edition-Developer License"
            Neodynamic.WinControls.BarcodeProfessional.BarcodeProfessional.LicenseKey = "YOUR_LICENSE_KEY"
            ' Fixed sizing with the quiet zone and top and bottom margins set to zero, so these
            ' settings add no space around the bars; the bar width comes from application
            ' settings.
            BarcodeProfessional1.BarHeight = 0.5
            BarcodeProfessional1.BarWidth = Convert.ToSingle(My.Settings.defBarWidth)
            BarcodeProfessional1.QuietZoneWidth = 0
            BarcodeProfessional1.TopMargin = 0
            BarcodeProfessional1.BottomMargin = 0

            BarcodeTypeSetsymbology()
        Catch ex As Exception
            ' Errors are logged and the form keeps working, with whatever barcode properties were
            ' set before the failure.
            ErrorLog.WriteMsg(Me.Text & " , Error  - unable to set barcode properties", ex, False)
        End Try
    End Sub
    Private Sub BarcodeTypeSetsymbology()
        ' Code 128 character set B covers upper- and lowercase letters, digits and punctuation for
        ' the item number.
        BarcodeProfessional1.Symbology = Neodynamic.WinControls.BarcodeProfessional.Symbology.Code128
        BarcodeProfessional1.Code128CharSet = Neodynamic.WinControls.BarcodeProfessional.Code128.B

    End Sub
    Private Sub barcodefirsttimeload()
    End Sub


    ''' <summary>
    ''' PrintPage handler that draws one page and never sets HasMorePages, so each print job is a
    ''' single label.
    ''' </summary>
    Private Sub LBL_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim fontsize As Single = NumericUpDown1.Value
        Dim fnt As New System.Drawing.Font("Arial", fontsize, FontStyle.Regular)
        ' Positions step down from the top margin: with Top 25 and a line height of 16, the header
        ' is at 25, the rule at 46, the item line at 51 and the barcode at 72.
        Dim CurY As Single = e.MarginBounds.Top
        Dim leftMargin As Single = e.MarginBounds.Left
        Dim lineHeight As Single = fnt.GetHeight(e.Graphics)

        e.Graphics.DrawString(StoreName & "     " & locLocation & "     " & locCode, fnt, System.Drawing.Brushes.Black, leftMargin, CurY)

        CurY += lineHeight + 5

        Dim MyPoint1 As New System.Drawing.Point(e.MarginBounds.Left, CurY)
        ' The rule runs from the left margin to three quarters of MarginBounds.Right; with Right
        ' at 840 it ends at x 630.
        Dim MyPoint2 As New System.Drawing.Point((0.75 * e.MarginBounds.Right), CurY)

        Dim MyPen As New System.Drawing.Pen(System.Drawing.Brushes.Black)

        e.Graphics.DrawLine(MyPen, MyPoint1, MyPoint2)

        CurY += 5
        e.Graphics.DrawString(locItemNumber & "     " & locDescription, fnt, System.Drawing.Brushes.Black, leftMargin, CurY)
        If chkBarCodeItemNo.Checked Then
            ' Code is replaced on each page, so the barcode matches the current locItemNumber.
            BarcodeProfessional1.Code = locItemNumber
            BarcodeProfessional1.Text = ""
            ' The barcode sits one line height plus 5 below the item line's top, just under that
            ' text.
            Dim myPoint As New PointF(leftMargin, CurY + lineHeight + 5)
            BarcodeProfessional1.DrawOnCanvas(e.Graphics, myPoint)

        End If

    End Sub

    ''' <summary>
    ''' Names are added as strings, matching what saveIndexes stores and Load restores through
    ''' SelectedItem.
    ''' </summary>
    Private Sub LoadPrinters()
        Dim sPrinter As String
        cmbPrinters.BeginUpdate()
        For Each sPrinter In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            cmbPrinters.Items.Add(sPrinter.ToString)
        Next
        cmbPrinters.EndUpdate()
    End Sub

    ''' <summary>
    ''' A fresh PrinterSettings reflects the default printer, not the one chosen in cmbPrinters;
    ''' items are PaperSize objects shown by PaperName, which PrintAddressLabels casts back.
    ''' </summary>
    Private Sub LoadPaperSizes()
        Dim oPrintDoc As New System.Drawing.Printing.PrinterSettings
        Dim oPaperSize As New System.Drawing.Printing.PaperSize
        cmbPaperSize.DisplayMember = "PaperName"

        cmbPaperSize.BeginUpdate()
        For Each oPaperSize In oPrintDoc.PaperSizes
            cmbPaperSize.Items.Add(oPaperSize)
        Next
        cmbPaperSize.EndUpdate()
    End Sub
    Private Sub cmdPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrint.Click
        PrintAddressLabels(False)
        Me.DialogResult = Windows.Forms.DialogResult.None  ' so form does not close
    End Sub
    ''' <summary>
    ''' Configures a PrintDocument from the form's controls, then previews or prints it. The result
    ''' is True whenever no exception occurs, even if the user cancels, so True means no error
    ''' rather than printed.
    ''' </summary>
    Private Function PrintAddressLabels(ByVal isPreview As Boolean) As Boolean

        Dim result As DialogResult
        Try
            If (System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count <= 0) Then
                MsgBox("No installed printers found", , Me.Text)
                Return False
            End If

            Dim pd As New System.Drawing.Printing.PrintDocument

            ' Add handler to PrintPage event.
            AddHandler pd.PrintPage, AddressOf LBL_PrintPage

            pd.DefaultPageSettings.PrinterSettings.PrinterName = CStr(cmbPrinters.SelectedItem)
            pd.DefaultPageSettings.PaperSize = CType(Me.cmbPaperSize.SelectedItem, System.Drawing.Printing.PaperSize)

            pd.DefaultPageSettings.Landscape = Me.RadioLandscape.Checked
            ' CInt throws on text such as "abc", which lands in the Catch, is logged and returns
            ' False; the whole-number error icons do not block printing.
            pd.DefaultPageSettings.Margins.Left = CInt(txtLeft.Text)
            pd.DefaultPageSettings.Margins.Right = CInt(txtRight.Text)
            pd.DefaultPageSettings.Margins.Top = CInt(txtTop.Text)
            pd.DefaultPageSettings.Margins.Bottom = CInt(txtBottom.Text)

            If isPreview Then
                Dim ppv As New PrintPreviewDialog
                ppv.Document = pd
                ppv.Width = Screen.PrimaryScreen.Bounds.Width
                ppv.Height = Screen.PrimaryScreen.Bounds.Height
                ppv.PrintPreviewControl.Zoom = 1
                ' The preview renders through LBL_PrintPage; printing from the preview window is
                ' handled by that dialog, and only the printer name is recorded here.
                result = ppv.ShowDialog()
                If result = Windows.Forms.DialogResult.OK Then

                    Printername = pd.PrinterSettings.PrinterName

                End If

            Else
                Dim pp As New PrintDialog
                pp.Document = pd
                ' The PrintDialog can change pd's printer settings before Print raises PrintPage
                ' and so calls LBL_PrintPage.
                result = pp.ShowDialog()
                If result = Windows.Forms.DialogResult.OK Then


                    Printername = pd.PrinterSettings.PrinterName
                    pd.Print()


                End If

            End If
            Return True
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Text), ex, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Setting DialogResult closes the modal dialog, which raises Closed and saves the settings.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub txtLeft_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtLeft.TextChanged
        ' Clearing first removes an earlier message once the text is valid again; each margin box
        ' follows the same pattern.
        ErrorProvider1.SetError(txtLeft, "")
        If Not isWholeNumber.valid(txtLeft.Text) Then
            ErrorProvider1.SetError(txtLeft, "Value must be a whole number")
        End If
    End Sub


    Private Sub txtRight_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRight.TextChanged
        ErrorProvider1.SetError(txtRight, "")
        If Not isWholeNumber.valid(txtRight.Text) Then
            ErrorProvider1.SetError(txtRight, "Value must be a whole number")
        End If
    End Sub

    Private Sub txtTop_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTop.TextChanged
        ErrorProvider1.SetError(txtTop, "")
        If Not isWholeNumber.valid(txtTop.Text) Then
            ErrorProvider1.SetError(txtTop, "Value must be a whole number")
        End If
    End Sub

    Private Sub txtBottom_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBottom.TextChanged
        ErrorProvider1.SetError(txtBottom, "")
        If Not isWholeNumber.valid(txtBottom.Text) Then
            ErrorProvider1.SetError(txtBottom, "Value must be a whole number")
        End If
    End Sub

    Private Sub cmdPrintPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrintPreview.Click
        PrintAddressLabels(True)
        Me.DialogResult = Windows.Forms.DialogResult.None  ' so form does not close
    End Sub

    ''' <summary>
    ''' Runs on every close, whatever the DialogResult, so the current choices are saved even when
    ''' nothing was printed.
    ''' </summary>
    Private Sub frmShippingPrintDLG_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        saveIndexes()
    End Sub
    Private Sub saveIndexes()
        Try
            Dim reg As Microsoft.Win32.RegistryKey
            reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)

            If Not reg Is Nothing Then
                ' With no printer selected, SelectedItem is Nothing and the stored printer is left
                ' as it is.
                If cmbPrinters.SelectedItem IsNot Nothing Then reg.SetValue("Printer", cmbPrinters.SelectedItem)
                ' SelectedIndex is -1 when no paper is chosen, and Load applies that as no
                ' selection.
                reg.SetValue("PaperSize", cmbPaperSize.SelectedIndex)
                reg.SetValue("landscape", RadioLandscape.Checked.ToString)
                reg.SetValue("left", txtLeft.Text)
                reg.SetValue("right", txtRight.Text)
                reg.SetValue("top", txtTop.Text)
                reg.SetValue("bottom", txtBottom.Text)
                reg.SetValue("font", NumericUpDown1.Value.ToString)
                reg.SetValue("barcode", chkBarCodeItemNo.Checked.ToString)

                reg.Close()
            Else
                'key doesn't exist. so create it
                Dim rk As RegistryKey
                Dim newrk As RegistryKey
                Dim newrk1 As RegistryKey


                ' Builds Software, then the company key, then the form's Name, one level at a
                ' time; CreateSubKey also opens a key that already exists.
                rk = Registry.CurrentUser.OpenSubKey("Software", True)
                newrk = rk.CreateSubKey("Beltevex")
                newrk1 = newrk.CreateSubKey(Me.Name)
                'now add value to it
                If cmbPrinters.SelectedItem IsNot Nothing Then newrk1.SetValue("Printer", cmbPrinters.SelectedItem)
                newrk1.SetValue("PaperSize", cmbPaperSize.SelectedIndex)
                newrk1.SetValue("landscape", RadioLandscape.Checked.ToString)
                newrk1.SetValue("left", txtLeft.Text)
                newrk1.SetValue("right", txtRight.Text)
                newrk1.SetValue("top", txtTop.Text)
                newrk1.SetValue("bottom", txtBottom.Text)
                newrk1.SetValue("font", NumericUpDown1.Value.ToString)
                newrk1.SetValue("barcode", chkBarCodeItemNo.Checked.ToString)

                newrk1.Close()

            End If

        Catch ex As Exception
        End Try
    End Sub

    Private Sub Label3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label3.Click

    End Sub
End Class
