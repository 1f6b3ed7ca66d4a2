<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPhoto
    Inherits OM.Plugin.frmBorder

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
        Me.pnlPhotoright = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblOkPhoto = New OM.Common.RoundedLabel()
        Me.lblCancelPhoto = New OM.Common.RoundedLabel()
        Me.picSmall = New System.Windows.Forms.PictureBox()
        Me.lblPreView = New System.Windows.Forms.Label()
        Me.pctPhoto = New PrivoRio.RoundedCornerPictureBox()
        Me.pnlPhotoleft = New System.Windows.Forms.Panel()
        Me.pnlPhoto = New System.Windows.Forms.Panel()
        Me.lblResize = New System.Windows.Forms.Label()
        Me.lblSelector = New System.Windows.Forms.Label()
        Me.picSelectPhoto = New System.Windows.Forms.PictureBox()
        Me.pnlPhotocenter = New System.Windows.Forms.Panel()
        Me.pnlTitlebar.SuspendLayout()
        Me.pnlPhotoright.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.picSmall, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pctPhoto, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlPhotoleft.SuspendLayout()
        Me.pnlPhoto.SuspendLayout()
        CType(Me.picSelectPhoto, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlPhotocenter.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Location = New System.Drawing.Point(40, 0)
        Me.lblTitle.Size = New System.Drawing.Size(498, 30)
        Me.lblTitle.Text = "Photo - PrivoRio"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(538, 0)
        Me.lblMin.Size = New System.Drawing.Size(25, 30)
        Me.lblMin.Visible = False
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(563, 0)
        Me.lblMax.Size = New System.Drawing.Size(25, 30)
        Me.lblMax.Visible = False
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.OM_icon
        Me.lblOMicon.Size = New System.Drawing.Size(40, 30)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(588, 0)
        Me.lblClose.Size = New System.Drawing.Size(70, 30)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(1, 1)
        Me.pnlTitlebar.Size = New System.Drawing.Size(658, 30)
        '
        'pnlPhotoright
        '
        Me.pnlPhotoright.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(249, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.pnlPhotoright.Controls.Add(Me.TableLayoutPanel1)
        Me.pnlPhotoright.Controls.Add(Me.picSmall)
        Me.pnlPhotoright.Controls.Add(Me.lblPreView)
        Me.pnlPhotoright.Controls.Add(Me.pctPhoto)
        Me.pnlPhotoright.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlPhotoright.Location = New System.Drawing.Point(418, 0)
        Me.pnlPhotoright.Name = "pnlPhotoright"
        Me.pnlPhotoright.Size = New System.Drawing.Size(240, 426)
        Me.pnlPhotoright.TabIndex = 3
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.lblOkPhoto, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblCancelPhoto, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(56, 384)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(172, 30)
        Me.TableLayoutPanel1.TabIndex = 44
        '
        'lblOkPhoto
        '
        Me.lblOkPhoto.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblOkPhoto.BorderWidth = 0.0!
        Me.lblOkPhoto.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblOkPhoto.FillColor = System.Drawing.Color.FromArgb(CType(CType(99, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(241, Byte), Integer))
        Me.lblOkPhoto.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOkPhoto.ForeColor = System.Drawing.Color.White
        Me.lblOkPhoto.Location = New System.Drawing.Point(3, 1)
        Me.lblOkPhoto.Name = "lblOkPhoto"
        Me.lblOkPhoto.Size = New System.Drawing.Size(80, 28)
        Me.lblOkPhoto.TabIndex = 40
        Me.lblOkPhoto.Text = "OK"
        '
        'lblCancelPhoto
        '
        Me.lblCancelPhoto.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCancelPhoto.BorderColor = System.Drawing.Color.FromArgb(CType(CType(203, Byte), Integer), CType(CType(213, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.lblCancelPhoto.BorderWidth = 1.0!
        Me.lblCancelPhoto.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCancelPhoto.FillColor = System.Drawing.Color.White
        Me.lblCancelPhoto.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCancelPhoto.ForeColor = System.Drawing.Color.FromArgb(CType(CType(71, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(105, Byte), Integer))
        Me.lblCancelPhoto.Location = New System.Drawing.Point(89, 1)
        Me.lblCancelPhoto.Name = "lblCancelPhoto"
        Me.lblCancelPhoto.Size = New System.Drawing.Size(80, 28)
        Me.lblCancelPhoto.TabIndex = 41
        Me.lblCancelPhoto.Text = "Cancel"
        '
        'picSmall
        '
        Me.picSmall.BackColor = System.Drawing.Color.White
        Me.picSmall.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.picSmall.Location = New System.Drawing.Point(20, 254)
        Me.picSmall.Name = "picSmall"
        Me.picSmall.Size = New System.Drawing.Size(38, 38)
        Me.picSmall.TabIndex = 42
        Me.picSmall.TabStop = False
        Me.picSmall.Visible = False
        '
        'lblPreView
        '
        Me.lblPreView.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPreView.ForeColor = System.Drawing.Color.FromArgb(CType(CType(71, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(105, Byte), Integer))
        Me.lblPreView.Location = New System.Drawing.Point(16, 14)
        Me.lblPreView.Name = "lblPreView"
        Me.lblPreView.Size = New System.Drawing.Size(120, 20)
        Me.lblPreView.TabIndex = 13
        Me.lblPreView.Text = "Preview"
        Me.lblPreView.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pctPhoto
        '
        Me.pctPhoto.BorderColor = System.Drawing.Color.FromArgb(CType(CType(226, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.pctPhoto.BorderWidth = 1.0!
        Me.pctPhoto.CornerRadius = 8
        Me.pctPhoto.Location = New System.Drawing.Point(20, 42)
        Me.pctPhoto.Name = "pctPhoto"
        Me.pctPhoto.Size = New System.Drawing.Size(200, 200)
        Me.pctPhoto.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pctPhoto.TabIndex = 12
        Me.pctPhoto.TabStop = False
        '
        'pnlPhotoleft
        '
        Me.pnlPhotoleft.Controls.Add(Me.pnlPhoto)
        Me.pnlPhotoleft.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlPhotoleft.Location = New System.Drawing.Point(0, 0)
        Me.pnlPhotoleft.Name = "pnlPhotoleft"
        Me.pnlPhotoleft.Size = New System.Drawing.Size(418, 426)
        Me.pnlPhotoleft.TabIndex = 4
        '
        'pnlPhoto
        '
        Me.pnlPhoto.BackColor = System.Drawing.Color.White
        Me.pnlPhoto.Controls.Add(Me.lblResize)
        Me.pnlPhoto.Controls.Add(Me.lblSelector)
        Me.pnlPhoto.Controls.Add(Me.picSelectPhoto)
        Me.pnlPhoto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlPhoto.Location = New System.Drawing.Point(0, 0)
        Me.pnlPhoto.Name = "pnlPhoto"
        Me.pnlPhoto.Size = New System.Drawing.Size(418, 426)
        Me.pnlPhoto.TabIndex = 3
        '
        'lblResize
        '
        Me.lblResize.AllowDrop = True
        Me.lblResize.BackColor = System.Drawing.Color.FromArgb(CType(CType(99, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(241, Byte), Integer))
        Me.lblResize.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lblResize.Location = New System.Drawing.Point(186, 176)
        Me.lblResize.Name = "lblResize"
        Me.lblResize.Size = New System.Drawing.Size(9, 9)
        Me.lblResize.TabIndex = 7
        '
        'lblSelector
        '
        Me.lblSelector.AllowDrop = True
        Me.lblSelector.BackColor = System.Drawing.Color.Transparent
        Me.lblSelector.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblSelector.Location = New System.Drawing.Point(76, 69)
        Me.lblSelector.MinimumSize = New System.Drawing.Size(20, 20)
        Me.lblSelector.Name = "lblSelector"
        Me.lblSelector.Size = New System.Drawing.Size(200, 200)
        Me.lblSelector.TabIndex = 5
        '
        'picSelectPhoto
        '
        Me.picSelectPhoto.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.picSelectPhoto.Image = My.Resources.Resources.male
        Me.picSelectPhoto.Location = New System.Drawing.Point(0, 0)
        Me.picSelectPhoto.Name = "picSelectPhoto"
        Me.picSelectPhoto.Size = New System.Drawing.Size(18, 18)
        Me.picSelectPhoto.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picSelectPhoto.TabIndex = 4
        Me.picSelectPhoto.TabStop = False
        '
        'pnlPhotocenter
        '
        Me.pnlPhotocenter.Controls.Add(Me.pnlPhotoleft)
        Me.pnlPhotocenter.Controls.Add(Me.pnlPhotoright)
        Me.pnlPhotocenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlPhotocenter.Location = New System.Drawing.Point(1, 31)
        Me.pnlPhotocenter.Name = "pnlPhotocenter"
        Me.pnlPhotocenter.Size = New System.Drawing.Size(658, 426)
        Me.pnlPhotocenter.TabIndex = 4
        '
        'frmPhoto
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(660, 458)
        Me.Controls.Add(Me.pnlPhotocenter)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPhoto"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "Photo"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlPhotocenter, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.pnlPhotoright.ResumeLayout(False)
        Me.pnlPhotoright.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        CType(Me.picSmall, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pctPhoto, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlPhotoleft.ResumeLayout(False)
        Me.pnlPhoto.ResumeLayout(False)
        Me.pnlPhoto.PerformLayout()
        CType(Me.picSelectPhoto, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlPhotocenter.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlPhotocenter As System.Windows.Forms.Panel
    Friend WithEvents pnlPhotoright As System.Windows.Forms.Panel
    Friend WithEvents pnlPhotoleft As System.Windows.Forms.Panel
    Friend WithEvents pnlPhoto As System.Windows.Forms.Panel
    Friend WithEvents lblResize As System.Windows.Forms.Label
    Friend WithEvents lblSelector As System.Windows.Forms.Label
    Friend WithEvents picSelectPhoto As System.Windows.Forms.PictureBox
    Friend WithEvents pctPhoto As RoundedCornerPictureBox
    Friend WithEvents lblPreView As System.Windows.Forms.Label
    Friend WithEvents lblCancelPhoto As OM.Common.RoundedLabel
    Friend WithEvents lblOkPhoto As OM.Common.RoundedLabel
    Friend WithEvents picSmall As System.Windows.Forms.PictureBox
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
End Class
