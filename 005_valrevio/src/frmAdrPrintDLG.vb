' Prints one address label from public fields the caller fills in, after the user picks printer,
' paper size, orientation, margins and font size. On load the dialog fills the printer and paper
' lists and restores the last choices from a per-user registry key; saveIndexes writes them back
' on Print, OK and close. Print and preview both copy the form's settings onto the shared lbl
' document, whose PrintPage handler draws the address top-down from the margin bounds. The address
' fields must be set before printing, since the handler reads them only at print time.
Option Compare Text
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports pelrirex
Imports mireto
Imports System.Drawing
Imports System.Windows.Forms
Public Class frmAdrPrintDLG
    ''' <summary>
    ''' Address parts read by LBL_PrintPage each time a page is rendered, for both printing and
    ''' preview.
    ''' </summary>
    Public AccountName As String
    Public AccountID As Integer
    Public Line1 As String
    Public Line2 As String
    Public Line3 As String
    Public PostCode As String
    Public Country As String
    Public Contact As String

    ''' <summary>
    ''' Declared WithEvents so LBL_PrintPage handles its PrintPage event; print and preview
    ''' overwrite its page settings from the controls on every use.
    ''' </summary>
    Dim WithEvents lbl As New System.Drawing.Printing.PrintDocument

    Private Printername As String
    Private printDoc As PrintDocument
    Dim landscape As Integer = 0
    Private lf As Integer

    Private Sub frmAdrPrintDLG_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Centres the form on the primary screen, e.g. a 1920-pixel-wide screen and a 400-pixel
        ' form give Left = 760.
        Me.Left = CInt((Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2)
        Me.Top = CInt((Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2)

        printDoc = New PrintDocument
        printDoc.DocumentName = "Address Label"

        ' With no printers this returns before the lists and registry are loaded, so both combo
        ' boxes stay empty.
        If PrinterSettings.InstalledPrinters.Count <= 0 Then
            MsgBox("No installed printers found", MsgBoxStyle.OkOnly, Me.Text)
            Return
        End If

        LoadPrinters()
        LoadPaperSizes()

        Dim Key As RegistryKey = Nothing
        Try
            ' Defaults go in first so they stand when the registry key does not exist yet.
            txtLeft.Text = "25"
            txtRight.Text = "10"
            txtTop.Text = "25"
            txtBottom.Text = "10"

            Key = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\AddPrint", True)
            If Key IsNot Nothing Then
                cmbPrinters.SelectedItem = Key.GetValue("Printer", 0)
                ' The paper size is stored as a list index, so it only matches if the paper list
                ' comes back in the same order; an out-of-range index throws and skips the
                ' remaining restores.
                cmbPaperSize.SelectedIndex = Convert.ToInt32(Key.GetValue("PaperSize", 0))
                ' saveIndexes stores this as the text "True" or "False", which Convert.ToBoolean
                ' parses; when the value is absent, 1 gives landscape.
                RadioLandscape.Checked = Convert.ToBoolean(Key.GetValue("landscape", 1))
                txtLeft.Text = CStr(Key.GetValue("left", 25))
                txtRight.Text = CStr(Key.GetValue("right", 10))
                txtTop.Text = CStr(Key.GetValue("top", 25))
                txtBottom.Text = CStr(Key.GetValue("bottom", 10))
                ' A stored size outside the control's Minimum and Maximum throws, sending control
                ' to the Catch below.
                NumericUpDown1.Value = Convert.ToInt32(Key.GetValue("font", 10))
            End If


        Catch ex As Exception
            ' Only the margins are reset; any settings restored before the failure keep their
            ' values.
            txtLeft.Text = "25"
            txtRight.Text = "10"
            txtTop.Text = "25"
            txtBottom.Text = "10"
        Finally
            If Key IsNot Nothing Then Key.Close()
        End Try

    End Sub

    Private Sub LoadPrinters()

        cmbPrinters.BeginUpdate()

        For Each PrinterName As String In PrinterSettings.InstalledPrinters
            cmbPrinters.Items.Add(PrinterName.ToString)
        Next

        cmbPrinters.EndUpdate()

    End Sub

    Private Sub LoadPaperSizes()

        ' Items stay PaperSize objects so they can be cast back later, while PaperName is the text
        ' shown.
        cmbPaperSize.DisplayMember = "PaperName"

        ' A new PrinterSettings describes the default printer, so these sizes come from it rather
        ' than from the printer chosen in cmbPrinters.
        Dim settings As New PrinterSettings
        Dim size As New PaperSize

        cmbPaperSize.BeginUpdate()

        For Each size In settings.PaperSizes
            cmbPaperSize.Items.Add(size)
        Next

        cmbPaperSize.EndUpdate()

    End Sub

    Private Sub cmdPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrint.Click

        ' The print result is ignored, so settings are saved even after a cancel or failure.
        PrintAddressLabels()
        saveIndexes()
        ' Setting DialogResult to None keeps the modal form open after printing.
        Me.DialogResult = Windows.Forms.DialogResult.None

    End Sub

    ''' <summary>
    ''' Returns False when no printer exists or an exception occurs, and True otherwise, including
    ''' when the user cancels the dialog.
    ''' </summary>
    Private Function PrintAddressLabels() As Boolean

        Try

            If PrinterSettings.InstalledPrinters.Count <= 0 Then
                MsgBox("No installed printers found", MsgBoxStyle.OkOnly, Me.Text)
                Return False
            End If

            Dim prdialog As New PrintDialog


            ' Margins are in hundredths of an inch, so "25" gives a quarter-inch margin; unlike
            ' preview, no ErrorProvider check runs first, and non-numeric text makes CInt throw
            ' into the Catch.
            lbl.DefaultPageSettings.PrinterSettings.PrinterName = CStr(cmbPrinters.SelectedItem)
            lbl.DefaultPageSettings.PaperSize = CType(cmbPaperSize.SelectedItem, PaperSize)
            lbl.DefaultPageSettings.Landscape = RadioLandscape.Checked
            lbl.DefaultPageSettings.Margins.Left = CInt(txtLeft.Text)
            lbl.DefaultPageSettings.Margins.Right = CInt(txtRight.Text)
            lbl.DefaultPageSettings.Margins.Top = CInt(txtTop.Text)
            lbl.DefaultPageSettings.Margins.Bottom = CInt(txtBottom.Text)
            prdialog.Document = lbl

            ' This local shadows the form's DialogResult property inside the method.
            Dim DialogResult As DialogResult = prdialog.ShowDialog()

            If DialogResult = DialogResult.OK Then
                ' Records the printer finally chosen in the dialog, which can differ from the
                ' combo box selection.
                Printername = lbl.PrinterSettings.PrinterName
                lbl.Print()
            End If
            prdialog.Dispose()

            Return True

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Text), ex, False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Draws a single page; HasMorePages is never set, so printing stops after it.
    ''' </summary>
    Private Sub LBL_PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles lbl.PrintPage

        Dim nFontSize As Single
        Dim Shfont As Font
        Dim Shfont1 As Font
        Dim top As Single
        Dim left As Single
        Dim nHeight As Single
        Dim nHeight1 As Single

        nFontSize = CType(NumericUpDown1.Value, Single)

        ' The account name is drawn one point larger, e.g. a font size of 10 gives 11.
        Shfont1 = New Font("Arial", nFontSize + 1, FontStyle.Regular)
        Shfont = New Font("Arial", nFontSize)
        left = CType(e.MarginBounds.Left, Single)
        top = CType(e.MarginBounds.Top, Single)

        ' Each drawn line moves top down by the height of the font it used, so lines stack without
        ' overlap.
        nHeight = Shfont.GetHeight(e.Graphics)
        nHeight1 = Shfont1.GetHeight(e.Graphics)

        ' A Nothing string compares equal to "" in Visual Basic, so Contact and Line2 are skipped
        ' when empty or unset; Line1, the Line3 row and Country are always drawn.
        If Contact > "" Then
            e.Graphics.DrawString(Contact, Shfont, Brushes.Black, left, top)
            top += nHeight
        End If

        e.Graphics.DrawString(AccountName, Shfont1, Brushes.Black, left, top)
        top += nHeight1

        e.Graphics.DrawString(Line1, Shfont, Brushes.Black, left, top)
        top += nHeight

        If Line2 > "" Then
            e.Graphics.DrawString(Line2, Shfont, Brushes.Black, left, top)
            top += nHeight
        End If

        ' Line3 and the post code share one row, separated by four spaces.
        e.Graphics.DrawString(Line3 & "    " & PostCode, Shfont, Brushes.Black, left, top)

        top += nHeight

        e.Graphics.DrawString(Country, Shfont, Brushes.Black, left, top)
        top = CType(e.MarginBounds.Bottom, Single)
        ' New fonts are created on every page, so they are disposed here each time.
        Shfont.Dispose()
        Shfont1.Dispose()

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        ' Saves, then closes with OK; the Closed handler saves a second time.
        saveIndexes()
        Me.DialogResult = Windows.Forms.DialogResult.OK


    End Sub

    Private Sub txtLeft_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLeft.TextChanged

        ' The error is cleared first so a corrected value removes the marker; cmdPrintPreview
        ' reads these error texts to decide whether to proceed.
        ErrorProvider1.SetError(txtLeft, "")

        If Not isWholeNumber.valid(txtLeft.Text) Then
            ErrorProvider1.SetError(txtLeft, "Value must be a whole number")
        End If

    End Sub

    Private Sub txtRight_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRight.TextChanged

        ErrorProvider1.SetError(txtRight, "")

        If Not isWholeNumber.valid(txtRight.Text) Then
            ErrorProvider1.SetError(txtRight, "Value must be a whole number")
        End If

    End Sub

    Private Sub txtTop_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTop.TextChanged

        ErrorProvider1.SetError(txtTop, "")

        If Not isWholeNumber.valid(txtTop.Text) Then
            ErrorProvider1.SetError(txtTop, "Value must be a whole number")
        End If

    End Sub

    Private Sub txtBottom_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtBottom.TextChanged

        ErrorProvider1.SetError(txtBottom, "")

        If Not isWholeNumber.valid(txtBottom.Text) Then
            ErrorProvider1.SetError(txtBottom, "Value must be a whole number")
        End If

    End Sub

    ''' <summary>
    ''' Saves again however the form is closed.
    ''' </summary>
    Private Sub frmShippingPrintDLG_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed

        saveIndexes()

    End Sub

    ''' <summary>
    ''' Exceptions are swallowed so a registry failure never blocks printing or closing.
    ''' </summary>
    Private Sub saveIndexes()
        Try

            Dim Key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\AddPrint", True)
            If Key IsNot Nothing Then
                ' Printer is written only when selected; other values are always written,
                ' including a SelectedIndex of -1 when no paper size is chosen.
                If cmbPrinters.SelectedItem IsNot Nothing Then Key.SetValue("Printer", cmbPrinters.SelectedItem)
                Key.SetValue("PaperSize", cmbPaperSize.SelectedIndex)
                Key.SetValue("landscape", RadioLandscape.Checked.ToString)
                Key.SetValue("left", txtLeft.Text)
                Key.SetValue("right", txtRight.Text)
                Key.SetValue("top", txtTop.Text)
                Key.SetValue("bottom", txtBottom.Text)
                Key.SetValue("font", NumericUpDown1.Value.ToString)
                Key.Close()
            Else
                ' Creates the Software\Beltevex\AddPrint path when the key is missing, so the next
                ' load finds it.
                Dim localRegistry As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim softwareKey As RegistryKey = localRegistry.CreateSubKey("Beltevex")
                Dim yourSubKey As RegistryKey = softwareKey.CreateSubKey("AddPrint")
                If cmbPrinters.SelectedItem IsNot Nothing Then yourSubKey.SetValue("Printer", cmbPrinters.SelectedItem)
                yourSubKey.SetValue("PaperSize", cmbPaperSize.SelectedIndex)
                yourSubKey.SetValue("landscape", RadioLandscape.Checked.ToString)
                yourSubKey.SetValue("left", txtLeft.Text)
                yourSubKey.SetValue("right", txtRight.Text)
                yourSubKey.SetValue("top", txtTop.Text)
                yourSubKey.SetValue("bottom", txtBottom.Text)
                yourSubKey.SetValue("font", NumericUpDown1.Value.ToString)
                yourSubKey.Close()
                softwareKey.Close()
                localRegistry.Close()
            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Sub cmdPrintPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrintPreview.Click

        Try

            ' Unlike the other paths, this only warns and continues.
            If PrinterSettings.InstalledPrinters.Count <= 0 Then
                MsgBox("No installed printers found", MsgBoxStyle.OkOnly, Me.Text)
            End If

            ' Any margin box flagged by its TextChanged handler stops the preview silently, so the
            ' CInt conversions below only see text isWholeNumber.valid accepted.
            If ErrorProvider1.GetError(txtTop) <> "" Then Exit Sub
            If ErrorProvider1.GetError(txtLeft) <> "" Then Exit Sub
            If ErrorProvider1.GetError(txtRight) <> "" Then Exit Sub
            If ErrorProvider1.GetError(txtBottom) <> "" Then Exit Sub

            Dim prdialog As New PrintPreviewDialog

            lbl.DefaultPageSettings.PrinterSettings.PrinterName = CStr(cmbPrinters.SelectedItem)
            lbl.DefaultPageSettings.PaperSize = CType(cmbPaperSize.SelectedItem, PaperSize)
            lbl.DefaultPageSettings.Landscape = RadioLandscape.Checked
            lbl.DefaultPageSettings.Margins.Left = CInt(txtLeft.Text)
            lbl.DefaultPageSettings.Margins.Right = CInt(txtRight.Text)
            lbl.DefaultPageSettings.Margins.Top = CInt(txtTop.Text)
            lbl.DefaultPageSettings.Margins.Bottom = CInt(txtBottom.Text)
            ' This name stays on lbl and also applies to later printing.
            lbl.DocumentName = " Label"

            prdialog.Document = lbl
            prdialog.Width = Screen.PrimaryScreen.Bounds.Width
            prdialog.Height = Screen.PrimaryScreen.Bounds.Height

            ' Zoom is a scale factor, so 100 / 100 shows the label at actual size.
            prdialog.PrintPreviewControl.Zoom = 100 / 100
            Dim DialogResult As DialogResult = prdialog.ShowDialog()


            If DialogResult = DialogResult.OK Then

            End If
            prdialog.Dispose()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Text), ex, False)
        End Try

    End Sub

End Class
