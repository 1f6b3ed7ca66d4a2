<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReplyMessage
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container()
        Me.picClose = New System.Windows.Forms.PictureBox()
        Me.lblName = New System.Windows.Forms.Label()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.lblLeftColor = New System.Windows.Forms.Label()
        Me.picFile = New System.Windows.Forms.PictureBox()
        Me.lblLeftSupport = New System.Windows.Forms.Label()
        Me.lblChildMessage = New System.Windows.Forms.Label()
        Me.picDriveFile = New System.Windows.Forms.PictureBox()
        Me.picEdit = New System.Windows.Forms.PictureBox()
        Me.PnlEdit = New System.Windows.Forms.Panel()
        Me.PnlClose = New System.Windows.Forms.Panel()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.picClose, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picFile, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picDriveFile, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picEdit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PnlEdit.SuspendLayout()
        Me.PnlClose.SuspendLayout()
        Me.SuspendLayout()
        '
        'picClose
        '
        Me.picClose.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picClose.Dock = System.Windows.Forms.DockStyle.Right
        Me.picClose.Image = Global.PrivoRio.My.Resources.Resources.closegc
        Me.picClose.ImageLocation = ""
        Me.picClose.Location = New System.Drawing.Point(0, 5)
        Me.picClose.Name = "picClose"
        Me.picClose.Size = New System.Drawing.Size(18, 30)
        Me.picClose.TabIndex = 3
        Me.picClose.TabStop = False
        '
        'lblName
        '
        Me.lblName.AutoEllipsis = True
        Me.lblName.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblName.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblName.ForeColor = System.Drawing.Color.Green
        Me.lblName.Location = New System.Drawing.Point(41, 0)
        Me.lblName.Name = "lblName"
        Me.lblName.Padding = New System.Windows.Forms.Padding(0, 0, 30, 0)
        Me.lblName.Size = New System.Drawing.Size(498, 18)
        Me.lblName.TabIndex = 1
        '
        'lblMessage
        '
        Me.lblMessage.AutoEllipsis = True
        Me.lblMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblMessage.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessage.Location = New System.Drawing.Point(59, 18)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Padding = New System.Windows.Forms.Padding(0, 0, 30, 0)
        Me.lblMessage.Size = New System.Drawing.Size(480, 17)
        Me.lblMessage.TabIndex = 2
        '
        'lblLeftColor
        '
        Me.lblLeftColor.BackColor = System.Drawing.Color.Green
        Me.lblLeftColor.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblLeftColor.Location = New System.Drawing.Point(0, 0)
        Me.lblLeftColor.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.lblLeftColor.Name = "lblLeftColor"
        Me.lblLeftColor.Size = New System.Drawing.Size(3, 54)
        Me.lblLeftColor.TabIndex = 4
        '
        'picFile
        '
        Me.picFile.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picFile.Dock = System.Windows.Forms.DockStyle.Left
        Me.picFile.Location = New System.Drawing.Point(6, 0)
        Me.picFile.Name = "picFile"
        Me.picFile.Size = New System.Drawing.Size(35, 35)
        Me.picFile.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picFile.TabIndex = 5
        Me.picFile.TabStop = False
        Me.picFile.Visible = False
        '
        'lblLeftSupport
        '
        Me.lblLeftSupport.BackColor = System.Drawing.Color.WhiteSmoke
        Me.lblLeftSupport.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblLeftSupport.Location = New System.Drawing.Point(3, 0)
        Me.lblLeftSupport.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.lblLeftSupport.Name = "lblLeftSupport"
        Me.lblLeftSupport.Padding = New System.Windows.Forms.Padding(0, 0, 15, 0)
        Me.lblLeftSupport.Size = New System.Drawing.Size(3, 54)
        Me.lblLeftSupport.TabIndex = 6
        '
        'lblChildMessage
        '
        Me.lblChildMessage.AutoEllipsis = True
        Me.lblChildMessage.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblChildMessage.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblChildMessage.Location = New System.Drawing.Point(6, 35)
        Me.lblChildMessage.Name = "lblChildMessage"
        Me.lblChildMessage.Padding = New System.Windows.Forms.Padding(0, 1, 0, 1)
        Me.lblChildMessage.Size = New System.Drawing.Size(569, 19)
        Me.lblChildMessage.TabIndex = 7
        Me.lblChildMessage.Visible = False
        '
        'picDriveFile
        '
        Me.picDriveFile.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picDriveFile.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picDriveFile.Dock = System.Windows.Forms.DockStyle.Left
        Me.picDriveFile.Image = Global.PrivoRio.My.Resources.Resources.drive_g2
        Me.picDriveFile.ImageLocation = ""
        Me.picDriveFile.Location = New System.Drawing.Point(41, 18)
        Me.picDriveFile.Name = "picDriveFile"
        Me.picDriveFile.Padding = New System.Windows.Forms.Padding(0, 0, 0, 5)
        Me.picDriveFile.Size = New System.Drawing.Size(18, 17)
        Me.picDriveFile.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picDriveFile.TabIndex = 8
        Me.picDriveFile.TabStop = False
        Me.picDriveFile.Visible = False
        '
        'picEdit
        '
        Me.picEdit.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picEdit.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picEdit.Dock = System.Windows.Forms.DockStyle.Right
        Me.picEdit.Image = Global.PrivoRio.My.Resources.Resources.edit_gg
        Me.picEdit.ImageLocation = ""
        Me.picEdit.Location = New System.Drawing.Point(2, 4)
        Me.picEdit.Name = "picEdit"
        Me.picEdit.Size = New System.Drawing.Size(16, 31)
        Me.picEdit.TabIndex = 3
        Me.picEdit.TabStop = False
        Me.picEdit.Visible = False
        '
        'PnlEdit
        '
        Me.PnlEdit.Controls.Add(Me.picEdit)
        Me.PnlEdit.Dock = System.Windows.Forms.DockStyle.Right
        Me.PnlEdit.Location = New System.Drawing.Point(539, 0)
        Me.PnlEdit.Margin = New System.Windows.Forms.Padding(2, 3, 2, 2)
        Me.PnlEdit.Name = "PnlEdit"
        Me.PnlEdit.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.PnlEdit.Size = New System.Drawing.Size(18, 35)
        Me.PnlEdit.TabIndex = 61
        '
        'PnlClose
        '
        Me.PnlClose.Controls.Add(Me.picClose)
        Me.PnlClose.Dock = System.Windows.Forms.DockStyle.Right
        Me.PnlClose.Location = New System.Drawing.Point(557, 0)
        Me.PnlClose.Margin = New System.Windows.Forms.Padding(2)
        Me.PnlClose.Name = "PnlClose"
        Me.PnlClose.Padding = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.PnlClose.Size = New System.Drawing.Size(18, 35)
        Me.PnlClose.TabIndex = 61
        '
        'ReplyMessage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.picDriveFile)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.PnlEdit)
        Me.Controls.Add(Me.PnlClose)
        Me.Controls.Add(Me.picFile)
        Me.Controls.Add(Me.lblChildMessage)
        Me.Controls.Add(Me.lblLeftSupport)
        Me.Controls.Add(Me.lblLeftColor)
        Me.Name = "ReplyMessage"
        Me.Size = New System.Drawing.Size(575, 54)
        CType(Me.picClose, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picFile, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picDriveFile, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picEdit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PnlEdit.ResumeLayout(False)
        Me.PnlClose.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents picClose As System.Windows.Forms.PictureBox
    Friend WithEvents lblLeftColor As System.Windows.Forms.Label
    Friend WithEvents picFile As System.Windows.Forms.PictureBox
    Friend WithEvents lblLeftSupport As System.Windows.Forms.Label
    Friend WithEvents lblChildMessage As System.Windows.Forms.Label
    Friend WithEvents picDriveFile As System.Windows.Forms.PictureBox
    Friend WithEvents picEdit As System.Windows.Forms.PictureBox
    Friend WithEvents PnlEdit As Panel
    Friend WithEvents PnlClose As Panel
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
