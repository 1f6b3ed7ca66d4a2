Partial Class Requestvideo
    Inherits PanelEx

    Friend WithEvents lnkcancel As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkaccept As System.Windows.Forms.LinkLabel
    Friend WithEvents lblreq As System.Windows.Forms.Label
    Friend WithEvents Pnlreq As PanelEx
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Pnlreq = New PrivoRio.PanelEx()
        Me.lnkcancel = New System.Windows.Forms.LinkLabel()
        Me.lnkaccept = New System.Windows.Forms.LinkLabel()
        Me.lblreq = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Pnlreq.SuspendLayout()
        Me.SuspendLayout()
        '
        'Pnlreq
        '
        Me.Pnlreq.Controls.Add(Me.lnkcancel)
        Me.Pnlreq.Controls.Add(Me.lnkaccept)
        Me.Pnlreq.Controls.Add(Me.lblreq)
        Me.Pnlreq.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Pnlreq.Location = New System.Drawing.Point(0, 0)
        Me.Pnlreq.Name = "Pnlreq"
        Me.Pnlreq.Padding = New System.Windows.Forms.Padding(2)
        Me.Pnlreq.Size = New System.Drawing.Size(200, 100)
        Me.Pnlreq.TabIndex = 0
        '
        'lnkcancel
        '
        Me.lnkcancel.AutoEllipsis = True
        Me.lnkcancel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lnkcancel.Dock = System.Windows.Forms.DockStyle.Left
        Me.lnkcancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkcancel.Location = New System.Drawing.Point(169, 2)
        Me.lnkcancel.Name = "lnkcancel"
        Me.lnkcancel.Size = New System.Drawing.Size(100, 96)
        Me.lnkcancel.TabIndex = 0
        Me.lnkcancel.TabStop = True
        Me.ToolTip1.SetToolTip(Me.lnkcancel, "Decline")
        '
        'lnkaccept
        '
        Me.lnkaccept.AutoEllipsis = True
        Me.lnkaccept.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lnkaccept.Dock = System.Windows.Forms.DockStyle.Left
        Me.lnkaccept.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkaccept.Location = New System.Drawing.Point(69, 2)
        Me.lnkaccept.Name = "lnkaccept"
        Me.lnkaccept.Size = New System.Drawing.Size(100, 96)
        Me.lnkaccept.TabIndex = 0
        Me.lnkaccept.TabStop = True
        Me.ToolTip1.SetToolTip(Me.lnkaccept, "Accept")
        '
        'lblreq
        '
        Me.lblreq.AutoSize = True
        Me.lblreq.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblreq.Image = Global.PrivoRio.My.Resources.Resources.voice_chat_s
        Me.lblreq.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblreq.Location = New System.Drawing.Point(2, 2)
        Me.lblreq.Name = "lblreq"
        Me.lblreq.Size = New System.Drawing.Size(67, 13)
        Me.lblreq.TabIndex = 0
        Me.lblreq.Text = "      calling...."
        Me.lblreq.Visible = False
        '
        'Requestvideo
        '
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.Pnlreq)
        Me.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Pnlreq.ResumeLayout(False)
        Me.Pnlreq.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
