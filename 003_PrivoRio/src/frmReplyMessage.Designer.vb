<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmReplyMessage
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
        Me.components = New System.ComponentModel.Container()
        Me.pnlCenter = New System.Windows.Forms.Panel()
        Me.picFromUser = New System.Windows.Forms.PictureBox()
        Me.txtMessage = New System.Windows.Forms.TextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.picSend = New System.Windows.Forms.PictureBox()
        Me.Separator1 = New OM.Common.Separator()
        Me.parentMessageCtrl = New PrivoRio.ReplyMessage()
        Me.lblFromUser = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnlTitlebar.SuspendLayout()
        Me.pnlCenter.SuspendLayout()
        CType(Me.picFromUser, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.picSend, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me 'set or use current form as ContainerForm
        Me.lblTitle.Size = New System.Drawing.Size(376, 25)
        Me.lblTitle.Text = "Reply Message"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(416, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(441, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.OM_icon
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(466, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(2, 2)
        Me.pnlTitlebar.Size = New System.Drawing.Size(516, 25)
        '
        'pnlCenter
        '
        Me.pnlCenter.BackColor = System.Drawing.Color.White
        Me.pnlCenter.Controls.Add(Me.picFromUser)
        Me.pnlCenter.Controls.Add(Me.txtMessage)
        Me.pnlCenter.Controls.Add(Me.Panel1)
        Me.pnlCenter.Controls.Add(Me.Separator1)
        Me.pnlCenter.Controls.Add(Me.parentMessageCtrl)
        Me.pnlCenter.Controls.Add(Me.lblFromUser)
        Me.pnlCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlCenter.Location = New System.Drawing.Point(2, 27)
        Me.pnlCenter.Name = "pnlCenter"
        Me.pnlCenter.Padding = New System.Windows.Forms.Padding(5)
        Me.pnlCenter.Size = New System.Drawing.Size(516, 169)
        Me.pnlCenter.TabIndex = 6
        '
        'picFromUser
        '
        Me.picFromUser.Location = New System.Drawing.Point(3, 3)
        Me.picFromUser.Name = "picFromUser"
        Me.picFromUser.Size = New System.Drawing.Size(30, 30)
        Me.picFromUser.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picFromUser.TabIndex = 63
        Me.picFromUser.TabStop = False
        '
        'txtMessage
        '
        Me.txtMessage.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtMessage.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMessage.Location = New System.Drawing.Point(5, 95)
        Me.txtMessage.Multiline = True
        Me.txtMessage.Name = "txtMessage"
        Me.txtMessage.Size = New System.Drawing.Size(481, 69)
        Me.txtMessage.TabIndex = 11
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.picSend)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel1.Location = New System.Drawing.Point(486, 95)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(25, 69)
        Me.Panel1.TabIndex = 61
        '
        'picSend
        '
        Me.picSend.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picSend.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.picSend.Image = My.Resources.Resources.send_arrow
        Me.picSend.Location = New System.Drawing.Point(0, 44)
        Me.picSend.Name = "picSend"
        Me.picSend.Size = New System.Drawing.Size(25, 25)
        Me.picSend.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picSend.TabIndex = 3
        Me.picSend.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picSend, "Send")
        '
        'Separator1
        '
        Me.Separator1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Separator1.Location = New System.Drawing.Point(5, 93)
        Me.Separator1.Name = "Separator1"
        Me.Separator1.Size = New System.Drawing.Size(506, 2)
        Me.Separator1.TabIndex = 50
        '
        'parentMessageCtrl
        '
        Me.parentMessageCtrl.BackColor = System.Drawing.Color.WhiteSmoke
        Me.parentMessageCtrl.Dock = System.Windows.Forms.DockStyle.Top
        Me.parentMessageCtrl.FileFullPath = Nothing
        Me.parentMessageCtrl.IsDriveFile = False
        Me.parentMessageCtrl.IsForwardMessage = True
        Me.parentMessageCtrl.IsLeave = False
        Me.parentMessageCtrl.IsQuoteSelection = False
        Me.parentMessageCtrl.LeftColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.parentMessageCtrl.Location = New System.Drawing.Point(5, 36)
        Me.parentMessageCtrl.MessageDate = Nothing
        Me.parentMessageCtrl.Name = "parentMessageCtrl"
        Me.parentMessageCtrl.ReplyPrivateKey = ""
        Me.parentMessageCtrl.ShowCancelButton = False
        Me.parentMessageCtrl.Size = New System.Drawing.Size(506, 57)
        Me.parentMessageCtrl.TabIndex = 60
        '
        'lblFromUser
        '
        Me.lblFromUser.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblFromUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFromUser.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblFromUser.Location = New System.Drawing.Point(5, 5)
        Me.lblFromUser.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.lblFromUser.Name = "lblFromUser"
        Me.lblFromUser.Padding = New System.Windows.Forms.Padding(30, 0, 0, 0)
        Me.lblFromUser.Size = New System.Drawing.Size(506, 31)
        Me.lblFromUser.TabIndex = 62
        Me.lblFromUser.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmReplyMessage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(520, 198)
        Me.Controls.Add(Me.pnlCenter)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "frmReplyMessage"
        Me.Padding = New System.Windows.Forms.Padding(2)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ForwardMessage"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlCenter, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.pnlCenter.ResumeLayout(False)
        Me.pnlCenter.PerformLayout()
        CType(Me.picFromUser, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.picSend, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlCenter As System.Windows.Forms.Panel
    Friend WithEvents Separator1 As OM.Common.Separator
    Friend WithEvents parentMessageCtrl As PrivoRio.ReplyMessage
    Friend WithEvents picSend As System.Windows.Forms.PictureBox
    Friend WithEvents txtMessage As System.Windows.Forms.TextBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblFromUser As System.Windows.Forms.Label
    Friend WithEvents picFromUser As System.Windows.Forms.PictureBox
End Class
