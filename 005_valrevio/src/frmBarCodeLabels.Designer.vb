<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBarCodeLabels
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBarCodeLabels))
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.chkCalcCheckSum = New System.Windows.Forms.CheckBox()
        Me.ToolStrip4 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripLabel16 = New System.Windows.Forms.ToolStripLabel()
        Me.txtQuietZoneLeftRight = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripSeparator16 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripLabel17 = New System.Windows.Forms.ToolStripLabel()
        Me.txtQuietZoneTop = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripSeparator17 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripLabel18 = New System.Windows.Forms.ToolStripLabel()
        Me.txtQuietZoneBottom = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripBarCodeSettings = New System.Windows.Forms.ToolStrip()
        Me.ToolStripLabel10 = New System.Windows.Forms.ToolStripLabel()
        Me.cmbBarcodeType = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripLabel11 = New System.Windows.Forms.ToolStripLabel()
        Me.txtBarHeight = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripLabel12 = New System.Windows.Forms.ToolStripLabel()
        Me.txtBarWidth = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripLabel13 = New System.Windows.Forms.ToolStripLabel()
        Me.cmbCharSetCode128 = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripSeparator13 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripLabel21 = New System.Windows.Forms.ToolStripLabel()
        Me.cmbBarCodeRatio = New System.Windows.Forms.ToolStripComboBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.lblBarcodeSymbology = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtAdditionalText = New System.Windows.Forms.TextBox()
        Me.BarcodeProfessional1 = New Neodynamic.WinControls.BarcodeProfessional.BarcodeProfessional()
        Me.txtBarcodeData = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.chkPrintWithLabelText = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.NumericUpDown1 = New System.Windows.Forms.NumericUpDown()
        Me.ToolStrip3 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripLabel5 = New System.Windows.Forms.ToolStripLabel()
        Me.cmbPrinters = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripLabel6 = New System.Windows.Forms.ToolStripLabel()
        Me.cmbPaperSize = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripLabel7 = New System.Windows.Forms.ToolStripLabel()
        Me.txtLeft = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripLabel8 = New System.Windows.Forms.ToolStripLabel()
        Me.txtTop = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripLabel9 = New System.Windows.Forms.ToolStripLabel()
        Me.cmbPrintCopies = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStrip2 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripLabel4 = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnPrintBarcode = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnPrintBarcodePreview = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnBarcodeFile = New System.Windows.Forms.ToolStripButton()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.RadioPortrait = New System.Windows.Forms.RadioButton()
        Me.RadioLandscape = New System.Windows.Forms.RadioButton()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripLabel1 = New System.Windows.Forms.ToolStripLabel()
        Me.txtFindItem = New System.Windows.Forms.ToolStripTextBox()
        Me.cmdFindItem = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnGetItemNo = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmdOK = New System.Windows.Forms.ToolStripButton()
        Me.HelpToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.GroupBox4.SuspendLayout()
        Me.ToolStrip4.SuspendLayout()
        Me.ToolStripBarCodeSettings.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ToolStrip3.SuspendLayout()
        Me.ToolStrip2.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.chkCalcCheckSum)
        Me.GroupBox4.Controls.Add(Me.ToolStrip4)
        Me.GroupBox4.Controls.Add(Me.ToolStripBarCodeSettings)
        Me.GroupBox4.Location = New System.Drawing.Point(2, 152)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(895, 157)
        Me.GroupBox4.TabIndex = 142
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Bar Code Settings"
        '
        'chkCalcCheckSum
        '
        Me.chkCalcCheckSum.AutoSize = True
        Me.chkCalcCheckSum.Checked = True
        Me.chkCalcCheckSum.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCalcCheckSum.Location = New System.Drawing.Point(662, 91)
        Me.chkCalcCheckSum.Name = "chkCalcCheckSum"
        Me.chkCalcCheckSum.Size = New System.Drawing.Size(182, 17)
        Me.chkCalcCheckSum.TabIndex = 7
        Me.chkCalcCheckSum.Text = "Calculate and append checksum"
        Me.chkCalcCheckSum.UseVisualStyleBackColor = True
        '
        'ToolStrip4
        '
        Me.ToolStrip4.AutoSize = False
        Me.ToolStrip4.BackColor = System.Drawing.SystemColors.Control
        Me.ToolStrip4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStrip4.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip4.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabel16, Me.txtQuietZoneLeftRight, Me.ToolStripSeparator16, Me.ToolStripLabel17, Me.txtQuietZoneTop, Me.ToolStripSeparator17, Me.ToolStripLabel18, Me.txtQuietZoneBottom})
        Me.ToolStrip4.Location = New System.Drawing.Point(3, 88)
        Me.ToolStrip4.Margin = New System.Windows.Forms.Padding(0, 10, 0, 0)
        Me.ToolStrip4.Name = "ToolStrip4"
        Me.ToolStrip4.Size = New System.Drawing.Size(889, 66)
        Me.ToolStrip4.TabIndex = 10
        Me.ToolStrip4.Text = "ToolStrip4"
        '
        'ToolStripLabel16
        '
        Me.ToolStripLabel16.AutoToolTip = True
        Me.ToolStripLabel16.Margin = New System.Windows.Forms.Padding(15, 1, 0, 2)
        Me.ToolStripLabel16.Name = "ToolStripLabel16"
        Me.ToolStripLabel16.Size = New System.Drawing.Size(84, 63)
        Me.ToolStripLabel16.Text = "Left and Right "
        Me.ToolStripLabel16.ToolTipText = "Left and Right quiet zone in inches  - see manual for settings"
        '
        'txtQuietZoneLeftRight
        '
        Me.txtQuietZoneLeftRight.AutoSize = False
        Me.txtQuietZoneLeftRight.Name = "txtQuietZoneLeftRight"
        Me.txtQuietZoneLeftRight.Size = New System.Drawing.Size(50, 21)
        '
        'ToolStripSeparator16
        '
        Me.ToolStripSeparator16.AutoSize = False
        Me.ToolStripSeparator16.Name = "ToolStripSeparator16"
        Me.ToolStripSeparator16.Size = New System.Drawing.Size(25, 25)
        '
        'ToolStripLabel17
        '
        Me.ToolStripLabel17.AutoToolTip = True
        Me.ToolStripLabel17.Name = "ToolStripLabel17"
        Me.ToolStripLabel17.Size = New System.Drawing.Size(34, 63)
        Me.ToolStripLabel17.Text = "Top  "
        Me.ToolStripLabel17.ToolTipText = "Quite zone top in inches"
        '
        'txtQuietZoneTop
        '
        Me.txtQuietZoneTop.AutoSize = False
        Me.txtQuietZoneTop.Name = "txtQuietZoneTop"
        Me.txtQuietZoneTop.Size = New System.Drawing.Size(50, 21)
        '
        'ToolStripSeparator17
        '
        Me.ToolStripSeparator17.AutoSize = False
        Me.ToolStripSeparator17.Name = "ToolStripSeparator17"
        Me.ToolStripSeparator17.Size = New System.Drawing.Size(25, 25)
        '
        'ToolStripLabel18
        '
        Me.ToolStripLabel18.AutoToolTip = True
        Me.ToolStripLabel18.Name = "ToolStripLabel18"
        Me.ToolStripLabel18.Size = New System.Drawing.Size(56, 63)
        Me.ToolStripLabel18.Text = " Bottom  "
        Me.ToolStripLabel18.ToolTipText = "Quite zone bottom in inches"
        '
        'txtQuietZoneBottom
        '
        Me.txtQuietZoneBottom.AutoSize = False
        Me.txtQuietZoneBottom.Name = "txtQuietZoneBottom"
        Me.txtQuietZoneBottom.Size = New System.Drawing.Size(50, 21)
        '
        'ToolStripBarCodeSettings
        '
        Me.ToolStripBarCodeSettings.AutoSize = False
        Me.ToolStripBarCodeSettings.BackColor = System.Drawing.SystemColors.Control
        Me.ToolStripBarCodeSettings.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStripBarCodeSettings.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabel10, Me.cmbBarcodeType, Me.ToolStripSeparator10, Me.ToolStripLabel11, Me.txtBarHeight, Me.ToolStripSeparator11, Me.ToolStripLabel12, Me.txtBarWidth, Me.ToolStripSeparator12, Me.ToolStripLabel13, Me.cmbCharSetCode128, Me.ToolStripSeparator13, Me.ToolStripLabel21, Me.cmbBarCodeRatio})
        Me.ToolStripBarCodeSettings.Location = New System.Drawing.Point(3, 16)
        Me.ToolStripBarCodeSettings.Margin = New System.Windows.Forms.Padding(0, 30, 0, 0)
        Me.ToolStripBarCodeSettings.Name = "ToolStripBarCodeSettings"
        Me.ToolStripBarCodeSettings.Size = New System.Drawing.Size(889, 72)
        Me.ToolStripBarCodeSettings.TabIndex = 9
        Me.ToolStripBarCodeSettings.Text = "ToolStrip4"
        '
        'ToolStripLabel10
        '
        Me.ToolStripLabel10.AutoToolTip = True
        Me.ToolStripLabel10.Margin = New System.Windows.Forms.Padding(15, 1, 0, 2)
        Me.ToolStripLabel10.Name = "ToolStripLabel10"
        Me.ToolStripLabel10.Size = New System.Drawing.Size(82, 69)
        Me.ToolStripLabel10.Text = "Barcode Type "
        Me.ToolStripLabel10.ToolTipText = "Available barcode types "
        '
        'cmbBarcodeType
        '
        Me.cmbBarcodeType.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.cmbBarcodeType.Items.AddRange(New Object() {"CODE 128", "EAN-13", "UPC-A"})
        Me.cmbBarcodeType.Name = "cmbBarcodeType"
        Me.cmbBarcodeType.Size = New System.Drawing.Size(165, 72)
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.AutoSize = False
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(25, 25)
        '
        'ToolStripLabel11
        '
        Me.ToolStripLabel11.AutoToolTip = True
        Me.ToolStripLabel11.Name = "ToolStripLabel11"
        Me.ToolStripLabel11.Size = New System.Drawing.Size(84, 69)
        Me.ToolStripLabel11.Text = "Bar Height (in)"
        Me.ToolStripLabel11.ToolTipText = "Bar height in inches - see manual for settings"
        '
        'txtBarHeight
        '
        Me.txtBarHeight.AutoSize = False
        Me.txtBarHeight.Name = "txtBarHeight"
        Me.txtBarHeight.Size = New System.Drawing.Size(45, 23)
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.AutoSize = False
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(25, 25)
        '
        'ToolStripLabel12
        '
        Me.ToolStripLabel12.AutoToolTip = True
        Me.ToolStripLabel12.Name = "ToolStripLabel12"
        Me.ToolStripLabel12.Size = New System.Drawing.Size(84, 69)
        Me.ToolStripLabel12.Text = "Bar width  (in) "
        Me.ToolStripLabel12.ToolTipText = "Bar width in inches - see manual for settings"
        '
        'txtBarWidth
        '
        Me.txtBarWidth.AutoSize = False
        Me.txtBarWidth.Name = "txtBarWidth"
        Me.txtBarWidth.Size = New System.Drawing.Size(45, 21)
        '
        'ToolStripSeparator12
        '
        Me.ToolStripSeparator12.AutoSize = False
        Me.ToolStripSeparator12.Name = "ToolStripSeparator12"
        Me.ToolStripSeparator12.Size = New System.Drawing.Size(25, 25)
        '
        'ToolStripLabel13
        '
        Me.ToolStripLabel13.AutoToolTip = True
        Me.ToolStripLabel13.Name = "ToolStripLabel13"
        Me.ToolStripLabel13.Size = New System.Drawing.Size(35, 69)
        Me.ToolStripLabel13.Text = "Char "
        Me.ToolStripLabel13.ToolTipText = "Code 128 Character Set (A:  ASCI from 0-95),  (B:  ASCI from 32 to 127),  (C= dig" & _
    "it pairs)"
        '
        'cmbCharSetCode128
        '
        Me.cmbCharSetCode128.AutoSize = False
        Me.cmbCharSetCode128.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.cmbCharSetCode128.Items.AddRange(New Object() {"A", "B", "C"})
        Me.cmbCharSetCode128.Name = "cmbCharSetCode128"
        Me.cmbCharSetCode128.Size = New System.Drawing.Size(55, 23)
        '
        'ToolStripSeparator13
        '
        Me.ToolStripSeparator13.AutoSize = False
        Me.ToolStripSeparator13.Name = "ToolStripSeparator13"
        Me.ToolStripSeparator13.Size = New System.Drawing.Size(25, 25)
        '
        'ToolStripLabel21
        '
        Me.ToolStripLabel21.AutoToolTip = True
        Me.ToolStripLabel21.Name = "ToolStripLabel21"
        Me.ToolStripLabel21.Size = New System.Drawing.Size(40, 69)
        Me.ToolStripLabel21.Text = "Ratio  "
        Me.ToolStripLabel21.ToolTipText = "Wide bar to narrow bar width ratio"
        '
        'cmbBarCodeRatio
        '
        Me.cmbBarCodeRatio.AutoSize = False
        Me.cmbBarCodeRatio.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.cmbBarCodeRatio.Items.AddRange(New Object() {"1", "2", "3", "4", "5"})
        Me.cmbBarCodeRatio.Name = "cmbBarCodeRatio"
        Me.cmbBarCodeRatio.Size = New System.Drawing.Size(55, 23)
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.lblBarcodeSymbology)
        Me.GroupBox3.Controls.Add(Me.Label1)
        Me.GroupBox3.Controls.Add(Me.txtAdditionalText)
        Me.GroupBox3.Controls.Add(Me.BarcodeProfessional1)
        Me.GroupBox3.Controls.Add(Me.txtBarcodeData)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Location = New System.Drawing.Point(2, 28)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(895, 137)
        Me.GroupBox3.TabIndex = 143
        Me.GroupBox3.TabStop = False
        '
        'lblBarcodeSymbology
        '
        Me.lblBarcodeSymbology.AutoSize = True
        Me.lblBarcodeSymbology.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBarcodeSymbology.ForeColor = System.Drawing.Color.DarkRed
        Me.lblBarcodeSymbology.Location = New System.Drawing.Point(636, 40)
        Me.lblBarcodeSymbology.Name = "lblBarcodeSymbology"
        Me.lblBarcodeSymbology.Size = New System.Drawing.Size(127, 20)
        Me.lblBarcodeSymbology.TabIndex = 7
        Me.lblBarcodeSymbology.Text = "Value to Encode"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(24, 80)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(77, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Additional Text"
        '
        'txtAdditionalText
        '
        Me.txtAdditionalText.Location = New System.Drawing.Point(24, 98)
        Me.txtAdditionalText.Name = "txtAdditionalText"
        Me.txtAdditionalText.Size = New System.Drawing.Size(184, 20)
        Me.txtAdditionalText.TabIndex = 5
        '
        'BarcodeProfessional1
        '
        Me.BarcodeProfessional1.BackColor = System.Drawing.Color.White
        Me.BarcodeProfessional1.Code = "123456789"
        Me.BarcodeProfessional1.ForeColor = System.Drawing.Color.Black
        Me.BarcodeProfessional1.Location = New System.Drawing.Point(248, 42)
        Me.BarcodeProfessional1.Name = "BarcodeProfessional1"
        Me.BarcodeProfessional1.Size = New System.Drawing.Size(131, 52)
        Me.BarcodeProfessional1.Symbology = Neodynamic.WinControls.BarcodeProfessional.Symbology.Code128
        Me.BarcodeProfessional1.TabIndex = 3
        '
        'txtBarcodeData
        '
        Me.txtBarcodeData.Location = New System.Drawing.Point(24, 42)
        Me.txtBarcodeData.Name = "txtBarcodeData"
        Me.txtBarcodeData.Size = New System.Drawing.Size(184, 20)
        Me.txtBarcodeData.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(24, 26)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(86, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Value to Encode"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.chkPrintWithLabelText)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.NumericUpDown1)
        Me.GroupBox2.Controls.Add(Me.ToolStrip3)
        Me.GroupBox2.Controls.Add(Me.ToolStrip2)
        Me.GroupBox2.Controls.Add(Me.Label31)
        Me.GroupBox2.Controls.Add(Me.RadioPortrait)
        Me.GroupBox2.Controls.Add(Me.RadioLandscape)
        Me.GroupBox2.Location = New System.Drawing.Point(2, 295)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(895, 173)
        Me.GroupBox2.TabIndex = 144
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Print"
        '
        'chkPrintWithLabelText
        '
        Me.chkPrintWithLabelText.AutoSize = True
        Me.chkPrintWithLabelText.Checked = True
        Me.chkPrintWithLabelText.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPrintWithLabelText.Location = New System.Drawing.Point(279, 95)
        Me.chkPrintWithLabelText.Name = "chkPrintWithLabelText"
        Me.chkPrintWithLabelText.Size = New System.Drawing.Size(122, 17)
        Me.chkPrintWithLabelText.TabIndex = 164
        Me.chkPrintWithLabelText.Text = "Print with Label Text"
        Me.chkPrintWithLabelText.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(502, 99)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(57, 13)
        Me.Label3.TabIndex = 163
        Me.Label3.Text = "Label Font"
        '
        'NumericUpDown1
        '
        Me.NumericUpDown1.Location = New System.Drawing.Point(565, 95)
        Me.NumericUpDown1.Maximum = New Decimal(New Integer() {48, 0, 0, 0})
        Me.NumericUpDown1.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.NumericUpDown1.Name = "NumericUpDown1"
        Me.NumericUpDown1.Size = New System.Drawing.Size(110, 20)
        Me.NumericUpDown1.TabIndex = 162
        Me.NumericUpDown1.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'ToolStrip3
        '
        Me.ToolStrip3.AutoSize = False
        Me.ToolStrip3.BackColor = System.Drawing.SystemColors.Control
        Me.ToolStrip3.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip3.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabel5, Me.cmbPrinters, Me.ToolStripSeparator6, Me.ToolStripLabel6, Me.cmbPaperSize, Me.ToolStripSeparator7, Me.ToolStripLabel7, Me.txtLeft, Me.ToolStripSeparator8, Me.ToolStripLabel8, Me.txtTop, Me.ToolStripSeparator9, Me.ToolStripLabel9, Me.cmbPrintCopies})
        Me.ToolStrip3.Location = New System.Drawing.Point(3, 16)
        Me.ToolStrip3.Margin = New System.Windows.Forms.Padding(0, 20, 0, 0)
        Me.ToolStrip3.Name = "ToolStrip3"
        Me.ToolStrip3.Size = New System.Drawing.Size(889, 76)
        Me.ToolStrip3.TabIndex = 161
        Me.ToolStrip3.Text = "ToolStrip3"
        '
        'ToolStripLabel5
        '
        Me.ToolStripLabel5.AutoToolTip = True
        Me.ToolStripLabel5.Name = "ToolStripLabel5"
        Me.ToolStripLabel5.Size = New System.Drawing.Size(48, 73)
        Me.ToolStripLabel5.Text = " Printer "
        Me.ToolStripLabel5.ToolTipText = "Select default barcode label printer"
        '
        'cmbPrinters
        '
        Me.cmbPrinters.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.cmbPrinters.Name = "cmbPrinters"
        Me.cmbPrinters.Size = New System.Drawing.Size(195, 76)
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.AutoSize = False
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(20, 25)
        '
        'ToolStripLabel6
        '
        Me.ToolStripLabel6.AutoToolTip = True
        Me.ToolStripLabel6.Name = "ToolStripLabel6"
        Me.ToolStripLabel6.Size = New System.Drawing.Size(63, 73)
        Me.ToolStripLabel6.Text = "Paper Size "
        Me.ToolStripLabel6.ToolTipText = "Select barcode paper"
        '
        'cmbPaperSize
        '
        Me.cmbPaperSize.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.cmbPaperSize.Name = "cmbPaperSize"
        Me.cmbPaperSize.Size = New System.Drawing.Size(140, 76)
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.AutoSize = False
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(20, 25)
        '
        'ToolStripLabel7
        '
        Me.ToolStripLabel7.AutoToolTip = True
        Me.ToolStripLabel7.Name = "ToolStripLabel7"
        Me.ToolStripLabel7.Size = New System.Drawing.Size(71, 73)
        Me.ToolStripLabel7.Text = "Left margin "
        Me.ToolStripLabel7.ToolTipText = "Left margin in hundreths of inch "
        '
        'txtLeft
        '
        Me.txtLeft.AutoSize = False
        Me.txtLeft.Name = "txtLeft"
        Me.txtLeft.Size = New System.Drawing.Size(35, 21)
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.AutoSize = False
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(20, 25)
        '
        'ToolStripLabel8
        '
        Me.ToolStripLabel8.AutoToolTip = True
        Me.ToolStripLabel8.Name = "ToolStripLabel8"
        Me.ToolStripLabel8.Size = New System.Drawing.Size(72, 73)
        Me.ToolStripLabel8.Text = "Top margin "
        Me.ToolStripLabel8.ToolTipText = "Top margin in hundreths of inch "
        '
        'txtTop
        '
        Me.txtTop.AutoSize = False
        Me.txtTop.Name = "txtTop"
        Me.txtTop.Size = New System.Drawing.Size(35, 21)
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.AutoSize = False
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(20, 25)
        '
        'ToolStripLabel9
        '
        Me.ToolStripLabel9.AutoToolTip = True
        Me.ToolStripLabel9.Name = "ToolStripLabel9"
        Me.ToolStripLabel9.Size = New System.Drawing.Size(78, 73)
        Me.ToolStripLabel9.Text = " Print copies  "
        Me.ToolStripLabel9.ToolTipText = "Top margin in hundreths of inch "
        '
        'cmbPrintCopies
        '
        Me.cmbPrintCopies.AutoSize = False
        Me.cmbPrintCopies.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.cmbPrintCopies.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6", "7", "8", "9", "10"})
        Me.cmbPrintCopies.Name = "cmbPrintCopies"
        Me.cmbPrintCopies.Size = New System.Drawing.Size(40, 23)
        '
        'ToolStrip2
        '
        Me.ToolStrip2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ToolStrip2.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabel4, Me.ToolStripSeparator2, Me.btnPrintBarcode, Me.ToolStripSeparator4, Me.btnPrintBarcodePreview, Me.ToolStripSeparator5, Me.btnBarcodeFile})
        Me.ToolStrip2.Location = New System.Drawing.Point(3, 145)
        Me.ToolStrip2.Name = "ToolStrip2"
        Me.ToolStrip2.Size = New System.Drawing.Size(889, 25)
        Me.ToolStrip2.TabIndex = 160
        Me.ToolStrip2.Text = "ToolStrip2"
        '
        'ToolStripLabel4
        '
        Me.ToolStripLabel4.ForeColor = System.Drawing.SystemColors.AppWorkspace
        Me.ToolStripLabel4.Name = "ToolStripLabel4"
        Me.ToolStripLabel4.Size = New System.Drawing.Size(89, 22)
        Me.ToolStripLabel4.Text = "    Save Barcode"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.AutoSize = False
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(25, 25)
        '
        'btnPrintBarcode
        '
        Me.btnPrintBarcode.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnPrintBarcode.Image = CType(resources.GetObject("btnPrintBarcode.Image"), System.Drawing.Image)
        Me.btnPrintBarcode.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnPrintBarcode.Name = "btnPrintBarcode"
        Me.btnPrintBarcode.Size = New System.Drawing.Size(23, 22)
        Me.btnPrintBarcode.ToolTipText = "Print barcode "
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.AutoSize = False
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(25, 25)
        '
        'btnPrintBarcodePreview
        '
        Me.btnPrintBarcodePreview.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnPrintBarcodePreview.Image = CType(resources.GetObject("btnPrintBarcodePreview.Image"), System.Drawing.Image)
        Me.btnPrintBarcodePreview.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnPrintBarcodePreview.Name = "btnPrintBarcodePreview"
        Me.btnPrintBarcodePreview.Size = New System.Drawing.Size(23, 22)
        Me.btnPrintBarcodePreview.ToolTipText = "Print barcode preview"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.AutoSize = False
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(25, 25)
        '
        'btnBarcodeFile
        '
        Me.btnBarcodeFile.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnBarcodeFile.Image = CType(resources.GetObject("btnBarcodeFile.Image"), System.Drawing.Image)
        Me.btnBarcodeFile.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnBarcodeFile.Name = "btnBarcodeFile"
        Me.btnBarcodeFile.Size = New System.Drawing.Size(23, 22)
        Me.btnBarcodeFile.ToolTipText = "Save barcode as image"
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.ForeColor = System.Drawing.SystemColors.GrayText
        Me.Label31.Location = New System.Drawing.Point(692, 102)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(180, 13)
        Me.Label31.TabIndex = 155
        Me.Label31.Text = "Print Margins in hundredths of a Inch"
        '
        'RadioPortrait
        '
        Me.RadioPortrait.AutoSize = True
        Me.RadioPortrait.Checked = True
        Me.RadioPortrait.Location = New System.Drawing.Point(53, 95)
        Me.RadioPortrait.Name = "RadioPortrait"
        Me.RadioPortrait.Size = New System.Drawing.Size(58, 17)
        Me.RadioPortrait.TabIndex = 150
        Me.RadioPortrait.TabStop = True
        Me.RadioPortrait.Text = "Portrait"
        Me.RadioPortrait.UseVisualStyleBackColor = True
        '
        'RadioLandscape
        '
        Me.RadioLandscape.AutoSize = True
        Me.RadioLandscape.Location = New System.Drawing.Point(140, 95)
        Me.RadioLandscape.Name = "RadioLandscape"
        Me.RadioLandscape.Size = New System.Drawing.Size(78, 17)
        Me.RadioLandscape.TabIndex = 149
        Me.RadioLandscape.Text = "Landscape"
        Me.RadioLandscape.UseVisualStyleBackColor = True
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabel1, Me.txtFindItem, Me.cmdFindItem, Me.ToolStripSeparator1, Me.btnGetItemNo, Me.ToolStripSeparator3, Me.cmdOK, Me.HelpToolStripButton})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Margin = New System.Windows.Forms.Padding(0, 12, 0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Padding = New System.Windows.Forms.Padding(0, 5, 1, 0)
        Me.ToolStrip1.Size = New System.Drawing.Size(909, 30)
        Me.ToolStrip1.TabIndex = 168
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ToolStripLabel1
        '
        Me.ToolStripLabel1.AutoToolTip = True
        Me.ToolStripLabel1.Margin = New System.Windows.Forms.Padding(15, 1, 0, 2)
        Me.ToolStripLabel1.Name = "ToolStripLabel1"
        Me.ToolStripLabel1.Size = New System.Drawing.Size(112, 22)
        Me.ToolStripLabel1.Text = "Select ItemNumber "
        '
        'txtFindItem
        '
        Me.txtFindItem.AutoSize = False
        Me.txtFindItem.Name = "txtFindItem"
        Me.txtFindItem.Size = New System.Drawing.Size(150, 21)
        '
        'cmdFindItem
        '
        Me.cmdFindItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdFindItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdFindItem.Name = "cmdFindItem"
        Me.cmdFindItem.Size = New System.Drawing.Size(26, 22)
        Me.cmdFindItem.Tag = ""
        Me.cmdFindItem.Text = "Go"
        Me.cmdFindItem.ToolTipText = "Load Item Number"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.AutoSize = False
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(20, 25)
        '
        'btnGetItemNo
        '
        Me.btnGetItemNo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnGetItemNo.Image = CType(resources.GetObject("btnGetItemNo.Image"), System.Drawing.Image)
        Me.btnGetItemNo.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnGetItemNo.Name = "btnGetItemNo"
        Me.btnGetItemNo.Size = New System.Drawing.Size(23, 22)
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.AutoSize = False
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(20, 25)
        '
        'cmdOK
        '
        Me.cmdOK.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.cmdOK.Image = CType(resources.GetObject("cmdOK.Image"), System.Drawing.Image)
        Me.cmdOK.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(23, 22)
        Me.cmdOK.Text = "ToolStripButton1"
        Me.cmdOK.ToolTipText = "OK "
        '
        'HelpToolStripButton
        '
        Me.HelpToolStripButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.HelpToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.HelpToolStripButton.Image = CType(resources.GetObject("HelpToolStripButton.Image"), System.Drawing.Image)
        Me.HelpToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.HelpToolStripButton.Margin = New System.Windows.Forms.Padding(0, 1, 24, 2)
        Me.HelpToolStripButton.Name = "HelpToolStripButton"
        Me.HelpToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.HelpToolStripButton.Text = "He&lp"
        '
        'frmBarCodeLabels
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(909, 468)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmBarCodeLabels"
        Me.Text = "Bar Code Labels"
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.ToolStrip4.ResumeLayout(False)
        Me.ToolStrip4.PerformLayout()
        Me.ToolStripBarCodeSettings.ResumeLayout(False)
        Me.ToolStripBarCodeSettings.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ToolStrip3.ResumeLayout(False)
        Me.ToolStrip3.PerformLayout()
        Me.ToolStrip2.ResumeLayout(False)
        Me.ToolStrip2.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents chkCalcCheckSum As System.Windows.Forms.CheckBox
    Friend WithEvents ToolStrip4 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripLabel16 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents txtQuietZoneLeftRight As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents ToolStripSeparator16 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripLabel17 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents txtQuietZoneTop As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents ToolStripSeparator17 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripLabel18 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents txtQuietZoneBottom As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents ToolStripBarCodeSettings As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripLabel10 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cmbBarcodeType As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripLabel11 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents txtBarHeight As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents ToolStripSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripLabel12 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents txtBarWidth As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents ToolStripSeparator12 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripLabel13 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cmbCharSetCode128 As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents ToolStripSeparator13 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripLabel21 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cmbBarCodeRatio As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtAdditionalText As System.Windows.Forms.TextBox
    Friend WithEvents BarcodeProfessional1 As Neodynamic.WinControls.BarcodeProfessional.BarcodeProfessional
    Friend WithEvents txtBarcodeData As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents ToolStrip3 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripLabel5 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cmbPrinters As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripLabel6 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cmbPaperSize As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripLabel7 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents txtLeft As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripLabel8 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents txtTop As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripLabel9 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cmbPrintCopies As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents ToolStrip2 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripLabel4 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnPrintBarcode As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnPrintBarcodePreview As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnBarcodeFile As System.Windows.Forms.ToolStripButton
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents RadioPortrait As System.Windows.Forms.RadioButton
    Friend WithEvents RadioLandscape As System.Windows.Forms.RadioButton
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents txtFindItem As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents cmdFindItem As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdOK As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripLabel1 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents btnGetItemNo As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents HelpToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents chkPrintWithLabelText As System.Windows.Forms.CheckBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents NumericUpDown1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblBarcodeSymbology As System.Windows.Forms.Label
End Class
