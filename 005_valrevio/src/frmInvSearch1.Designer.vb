<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmInvSearch1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmInvSearch1))
        Me.dgv1 = New System.Windows.Forms.DataGridView()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStrip2 = New System.Windows.Forms.ToolStrip()
        Me.btnOK = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnCancel = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmdInvSearch1 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmdClear = New System.Windows.Forms.ToolStripButton()
        Me.cmbPrimary = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbSecondary = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtFindItem = New System.Windows.Forms.TextBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnGo = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CopyToClipboardToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyToExcelToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.dgv1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusStrip1.SuspendLayout()
        Me.ToolStrip2.SuspendLayout()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgv1
        '
        Me.dgv1.BackgroundColor = System.Drawing.SystemColors.ControlLightLight
        Me.dgv1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.dgv1.Location = New System.Drawing.Point(0, 71)
        Me.dgv1.MultiSelect = False
        Me.dgv1.Name = "dgv1"
        Me.dgv1.Size = New System.Drawing.Size(859, 303)
        Me.dgv1.TabIndex = 5
        '
        'StatusStrip1
        '
        Me.StatusStrip1.BackColor = System.Drawing.SystemColors.Control
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 403)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(859, 22)
        Me.StatusStrip1.TabIndex = 168
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'lblStatus
        '
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(12, 3, 0, 2)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(39, 17)
        Me.lblStatus.Text = "Status"
        '
        'ToolStrip2
        '
        Me.ToolStrip2.BackColor = System.Drawing.SystemColors.Control
        Me.ToolStrip2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ToolStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnOK, Me.ToolStripSeparator5, Me.btnCancel, Me.ToolStripSeparator6, Me.cmdInvSearch1, Me.ToolStripSeparator3, Me.cmdClear})
        Me.ToolStrip2.Location = New System.Drawing.Point(0, 373)
        Me.ToolStrip2.Margin = New System.Windows.Forms.Padding(18, 5, 0, 0)
        Me.ToolStrip2.Name = "ToolStrip2"
        Me.ToolStrip2.Size = New System.Drawing.Size(859, 30)
        Me.ToolStrip2.Stretch = True
        Me.ToolStrip2.TabIndex = 170
        Me.ToolStrip2.Text = "ToolStrip2"
        '
        'btnOK
        '
        Me.btnOK.Image = CType(resources.GetObject("btnOK.Image"), System.Drawing.Image)
        Me.btnOK.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnOK.Margin = New System.Windows.Forms.Padding(24, 5, 12, 5)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(97, 20)
        Me.btnOK.Text = "Use Selection"
        Me.btnOK.ToolTipText = "OK "
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.AutoSize = False
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(20, 25)
        '
        'btnCancel
        '
        Me.btnCancel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnCancel.Image = CType(resources.GetObject("btnCancel.Image"), System.Drawing.Image)
        Me.btnCancel.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(12, 5, 12, 5)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(23, 20)
        Me.btnCancel.ToolTipText = "cancel "
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.AutoSize = False
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(20, 25)
        '
        'cmdInvSearch1
        '
        Me.cmdInvSearch1.Image = CType(resources.GetObject("cmdInvSearch1.Image"), System.Drawing.Image)
        Me.cmdInvSearch1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdInvSearch1.Margin = New System.Windows.Forms.Padding(12, 5, 12, 5)
        Me.cmdInvSearch1.Name = "cmdInvSearch1"
        Me.cmdInvSearch1.Size = New System.Drawing.Size(51, 20)
        Me.cmdInvSearch1.Tag = "Find Next"
        Me.cmdInvSearch1.Text = "Next"
        Me.cmdInvSearch1.ToolTipText = "get next search results"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.AutoSize = False
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(20, 25)
        '
        'cmdClear
        '
        Me.cmdClear.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.cmdClear.Image = CType(resources.GetObject("cmdClear.Image"), System.Drawing.Image)
        Me.cmdClear.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdClear.Margin = New System.Windows.Forms.Padding(12, 5, 12, 5)
        Me.cmdClear.Name = "cmdClear"
        Me.cmdClear.Size = New System.Drawing.Size(23, 20)
        Me.cmdClear.Tag = ""
        Me.cmdClear.ToolTipText = "Clear"
        '
        'cmbPrimary
        '
        Me.cmbPrimary.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmbPrimary.FormattingEnabled = True
        Me.cmbPrimary.Items.AddRange(New Object() {"All Records", "Category", "Material", "Bill of Material"})
        Me.cmbPrimary.Location = New System.Drawing.Point(65, 12)
        Me.cmbPrimary.Name = "cmbPrimary"
        Me.cmbPrimary.Size = New System.Drawing.Size(200, 21)
        Me.cmbPrimary.TabIndex = 171
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(308, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(58, 13)
        Me.Label1.TabIndex = 172
        Me.Label1.Text = "Secondary"
        '
        'cmbSecondary
        '
        Me.cmbSecondary.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmbSecondary.FormattingEnabled = True
        Me.cmbSecondary.Location = New System.Drawing.Point(372, 12)
        Me.cmbSecondary.Name = "cmbSecondary"
        Me.cmbSecondary.Size = New System.Drawing.Size(200, 21)
        Me.cmbSecondary.TabIndex = 173
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(18, 15)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(41, 13)
        Me.Label2.TabIndex = 174
        Me.Label2.Text = "Primary"
        '
        'txtFindItem
        '
        Me.txtFindItem.Location = New System.Drawing.Point(65, 45)
        Me.txtFindItem.MinimumSize = New System.Drawing.Size(4, 18)
        Me.txtFindItem.Name = "txtFindItem"
        Me.txtFindItem.Size = New System.Drawing.Size(198, 20)
        Me.txtFindItem.TabIndex = 176
        Me.ToolTip1.SetToolTip(Me.txtFindItem, "press enter to search")
        '
        'btnGo
        '
        Me.btnGo.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnGo.Location = New System.Drawing.Point(268, 43)
        Me.btnGo.Margin = New System.Windows.Forms.Padding(0)
        Me.btnGo.Name = "btnGo"
        Me.btnGo.Size = New System.Drawing.Size(30, 22)
        Me.btnGo.TabIndex = 177
        Me.btnGo.Text = "Go"
        Me.btnGo.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(18, 47)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(41, 13)
        Me.Label3.TabIndex = 178
        Me.Label3.Text = "Search"
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CopyToClipboardToolStripMenuItem, Me.CopyToExcelToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(172, 70)
        '
        'CopyToClipboardToolStripMenuItem
        '
        Me.CopyToClipboardToolStripMenuItem.Name = "CopyToClipboardToolStripMenuItem"
        Me.CopyToClipboardToolStripMenuItem.Size = New System.Drawing.Size(171, 22)
        Me.CopyToClipboardToolStripMenuItem.Text = "Copy to Clipboard"
        '
        'CopyToExcelToolStripMenuItem
        '
        Me.CopyToExcelToolStripMenuItem.Name = "CopyToExcelToolStripMenuItem"
        Me.CopyToExcelToolStripMenuItem.Size = New System.Drawing.Size(171, 22)
        Me.CopyToExcelToolStripMenuItem.Text = "Copy to Excel"
        '
        'frmInvSearch1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(859, 425)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnGo)
        Me.Controls.Add(Me.txtFindItem)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmbSecondary)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmbPrimary)
        Me.Controls.Add(Me.dgv1)
        Me.Controls.Add(Me.ToolStrip2)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmInvSearch1"
        Me.Text = "Inventory Items Search"
        CType(Me.dgv1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ToolStrip2.ResumeLayout(False)
        Me.ToolStrip2.PerformLayout()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents dgv1 As System.Windows.Forms.DataGridView
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStrip2 As System.Windows.Forms.ToolStrip
    Friend WithEvents btnOK As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnCancel As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cmdInvSearch1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdClear As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cmbPrimary As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbSecondary As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtFindItem As System.Windows.Forms.TextBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents btnGo As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents CopyToClipboardToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyToExcelToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
