<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFont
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
        Me.tsFont = New System.Windows.Forms.ToolStrip()
        Me.tsbColor = New System.Windows.Forms.ToolStripButton()
        Me.tsbBold = New System.Windows.Forms.ToolStripButton()
        Me.tsbItalic = New System.Windows.Forms.ToolStripButton()
        Me.tsbUnderline = New System.Windows.Forms.ToolStripButton()
        Me.cboFontSize = New OM.Common.FlatDropDown()
        Me.cboFont = New OM.Common.FlatDropDown()
        Me.tsFont.SuspendLayout()
        Me.SuspendLayout()
        '
        'tsFont
        '
        Me.tsFont.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.tsFont.Dock = System.Windows.Forms.DockStyle.Right
        Me.tsFont.GripMargin = New System.Windows.Forms.Padding(2, 0, 0, 2)
        Me.tsFont.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsFont.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbColor, Me.tsbBold, Me.tsbItalic, Me.tsbUnderline})
        Me.tsFont.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.tsFont.Location = New System.Drawing.Point(151, 2)
        Me.tsFont.Name = "tsFont"
        Me.tsFont.Padding = New System.Windows.Forms.Padding(0)
        Me.tsFont.Size = New System.Drawing.Size(123, 23)
        Me.tsFont.TabIndex = 2
        Me.tsFont.Text = "ToolStrip1"
        '
        'tsbColor
        '
        Me.tsbColor.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbColor.Image = Global.PrivoRio.My.Resources.Resources.font_color
        Me.tsbColor.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbColor.Name = "tsbColor"
        Me.tsbColor.Size = New System.Drawing.Size(23, 20)
        Me.tsbColor.Text = "Color"
        '
        'tsbBold
        '
        Me.tsbBold.BackColor = System.Drawing.SystemColors.Control
        Me.tsbBold.CheckOnClick = True
        Me.tsbBold.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbBold.Image = Global.PrivoRio.My.Resources.Resources.font_bold
        Me.tsbBold.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbBold.Name = "tsbBold"
        Me.tsbBold.Size = New System.Drawing.Size(23, 20)
        Me.tsbBold.Text = "Bold"
        '
        'tsbItalic
        '
        Me.tsbItalic.CheckOnClick = True
        Me.tsbItalic.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbItalic.Image = Global.PrivoRio.My.Resources.Resources.font_italic
        Me.tsbItalic.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbItalic.Name = "tsbItalic"
        Me.tsbItalic.Size = New System.Drawing.Size(23, 20)
        Me.tsbItalic.Text = "Italic"
        '
        'tsbUnderline
        '
        Me.tsbUnderline.CheckOnClick = True
        Me.tsbUnderline.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbUnderline.Image = Global.PrivoRio.My.Resources.Resources.font_underline
        Me.tsbUnderline.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbUnderline.Name = "tsbUnderline"
        Me.tsbUnderline.Size = New System.Drawing.Size(23, 20)
        Me.tsbUnderline.Text = "Underline"
        '
        'cboFontSize
        '
        Me.cboFontSize.BackColor = System.Drawing.Color.White
        Me.cboFontSize.ComboBoxEnabled = True
        Me.cboFontSize.Dock = System.Windows.Forms.DockStyle.Left
        Me.cboFontSize.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFontSize.FlatBackColor = System.Drawing.Color.White
        Me.cboFontSize.Location = New System.Drawing.Point(142, 2)
        Me.cboFontSize.Margin = New System.Windows.Forms.Padding(0)
        Me.cboFontSize.Name = "cboFontSize"
        Me.cboFontSize.Padding = New System.Windows.Forms.Padding(1)
        Me.cboFontSize.Size = New System.Drawing.Size(40, 23)
        Me.cboFontSize.TabIndex = 1
        '
        'cboFont
        '
        Me.cboFont.BackColor = System.Drawing.Color.White
        Me.cboFont.ComboBoxEnabled = True
        Me.cboFont.Dock = System.Windows.Forms.DockStyle.Left
        Me.cboFont.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFont.FlatBackColor = System.Drawing.Color.White
        Me.cboFont.Location = New System.Drawing.Point(1, 2)
        Me.cboFont.Margin = New System.Windows.Forms.Padding(0)
        Me.cboFont.Name = "cboFont"
        Me.cboFont.Padding = New System.Windows.Forms.Padding(1)
        Me.cboFont.Size = New System.Drawing.Size(141, 23)
        Me.cboFont.TabIndex = 0
        '
        'frmFont
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(275, 26)
        Me.Controls.Add(Me.tsFont)
        Me.Controls.Add(Me.cboFontSize)
        Me.Controls.Add(Me.cboFont)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmFont"
        Me.Padding = New System.Windows.Forms.Padding(1, 2, 1, 1)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "frmFont"
        Me.tsFont.ResumeLayout(False)
        Me.tsFont.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cboFont As OM.Common.FlatDropDown
    Friend WithEvents cboFontSize As OM.Common.FlatDropDown
    Friend WithEvents tsFont As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbBold As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbItalic As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbUnderline As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbColor As System.Windows.Forms.ToolStripButton
End Class
