<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGroupChat
    Inherits ChatMaster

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmGroupChat))
        Me.pnlgcTop = New System.Windows.Forms.Panel
        Me.lblUsers = New System.Windows.Forms.Label
        Me.pnlExit = New System.Windows.Forms.Panel
        Me.pnlTRight = New System.Windows.Forms.Panel
        Me.LblAdd = New System.Windows.Forms.Label
        Me.pnlNotify = New System.Windows.Forms.Panel
        Me.lblExit = New System.Windows.Forms.Label
        Me.lblChatNotify1 = New System.Windows.Forms.Label
        Me.pnlTleft = New System.Windows.Forms.Panel
        Me.lblTotal = New System.Windows.Forms.Label
        Me.lblTotalArr = New System.Windows.Forms.Label
        Me.PnlHRight = New System.Windows.Forms.Panel
        Me.pnlSplitter = New System.Windows.Forms.Panel
        Me.dgvGroupChatUsers = New System.Windows.Forms.DataGridView
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.mnuGroupChat = New System.Windows.Forms.ContextMenuStrip
        Me.mnuUsers = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuGroups = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuChatGroups = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuAllgcusers = New System.Windows.Forms.ToolStripMenuItem
        Me.imglistclose = New System.Windows.Forms.ImageList
        Me.mnuRemoveUser = New System.Windows.Forms.ContextMenuStrip
        Me.mnuRemoveU = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolTip1 = New System.Windows.Forms.ToolTip
        Me.mnuSetAdmin = New System.Windows.Forms.ContextMenuStrip
        Me.mnuAdmin = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuremoveadmin = New System.Windows.Forms.ToolStripMenuItem
        Me.lblnotify = New System.Windows.Forms.Label
        Me.pnlReceive.SuspendLayout()
        Me.pnlChatTool.SuspendLayout()
        Me.pnlPhoto.SuspendLayout()
        Me.ChatPanel.SuspendLayout()
        CType(Me.picFileSend, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picSnip, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlgcTop.SuspendLayout()
        Me.pnlExit.SuspendLayout()
        Me.pnlTRight.SuspendLayout()
        Me.pnlNotify.SuspendLayout()
        Me.pnlTleft.SuspendLayout()
        Me.pnlSplitter.SuspendLayout()
        CType(Me.dgvGroupChatUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuGroupChat.SuspendLayout()
        Me.mnuRemoveUser.SuspendLayout()
        Me.mnuSetAdmin.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlReceive
        '
        Me.pnlReceive.Controls.Add(Me.lblnotify)
        Me.pnlReceive.Location = New System.Drawing.Point(130, 40)
        Me.pnlReceive.Size = New System.Drawing.Size(473, 484)
        Me.pnlReceive.Controls.SetChildIndex(Me.lblnotifyRemind, 0)
        Me.pnlReceive.Controls.SetChildIndex(Me.lblnotify, 0)
        '
        'pnlChatTool
        '
        Me.pnlChatTool.Location = New System.Drawing.Point(0, 524)
        Me.pnlChatTool.Size = New System.Drawing.Size(603, 24)
        '
        'pnlPhoto
        '
        Me.pnlPhoto.Size = New System.Drawing.Size(603, 50)
        '
        'pnlusername
        '
        Me.pnlusername.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.pnlusername.Size = New System.Drawing.Size(520, 40)
        '
        'ChatPanel
        '
        Me.ChatPanel.Controls.Add(Me.pnlSplitter)
        Me.ChatPanel.Controls.Add(Me.pnlgcTop)
        Me.ChatPanel.Size = New System.Drawing.Size(603, 642)
        Me.ChatPanel.Controls.SetChildIndex(Me.pnlSendContainer, 0)
        Me.ChatPanel.Controls.SetChildIndex(Me.SplitterEX1, 0)
        Me.ChatPanel.Controls.SetChildIndex(Me.pnlgcTop, 0)
        Me.ChatPanel.Controls.SetChildIndex(Me.pnlChatTool, 0)
        Me.ChatPanel.Controls.SetChildIndex(Me.pnlSplitter, 0)
        Me.ChatPanel.Controls.SetChildIndex(Me.pnlReceive, 0)
        '
        'picFileSend
        '
        Me.picFileSend.Image = CType(resources.GetObject("picFileSend.Image"), System.Drawing.Image)
        Me.picFileSend.Location = New System.Drawing.Point(69, 0)
        '
        'pnlSendContainer
        '
        Me.pnlSendContainer.Location = New System.Drawing.Point(0, 553)
        Me.pnlSendContainer.Size = New System.Drawing.Size(603, 89)
        '
        'pnlChatToolContainer
        '
        Me.pnlChatToolContainer.Size = New System.Drawing.Size(598, 21)
        '
        'SplitterEX1
        '
        Me.SplitterEX1.Location = New System.Drawing.Point(0, 548)
        Me.SplitterEX1.Size = New System.Drawing.Size(603, 5)
        '
        'lblnotifyRemind
        '
        Me.lblnotifyRemind.Location = New System.Drawing.Point(473, 2)
        '
        'lblTitle
        '
        Me.lblTitle.Size = New System.Drawing.Size(463, 25)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = CType(resources.GetObject("lblOMicon.Image"), System.Drawing.Image)
        '
        'pnlgcTop
        '
        Me.pnlgcTop.BackColor = System.Drawing.Color.White
        Me.pnlgcTop.Controls.Add(Me.lblUsers)
        Me.pnlgcTop.Controls.Add(Me.pnlExit)
        Me.pnlgcTop.Controls.Add(Me.pnlTleft)
        Me.pnlgcTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlgcTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlgcTop.Name = "pnlgcTop"
        Me.pnlgcTop.Size = New System.Drawing.Size(603, 40)
        Me.pnlgcTop.TabIndex = 8
        '
        'lblUsers
        '
        Me.lblUsers.AutoEllipsis = True
        Me.lblUsers.BackColor = System.Drawing.Color.White
        Me.lblUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblUsers.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUsers.ForeColor = System.Drawing.Color.FromArgb(CType(CType(148, Byte), Integer), CType(CType(148, Byte), Integer), CType(CType(147, Byte), Integer))
        Me.lblUsers.Location = New System.Drawing.Point(88, 0)
        Me.lblUsers.Name = "lblUsers"
        Me.lblUsers.Size = New System.Drawing.Size(435, 40)
        Me.lblUsers.TabIndex = 0
        Me.lblUsers.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlExit
        '
        Me.pnlExit.BackColor = System.Drawing.Color.White
        Me.pnlExit.Controls.Add(Me.pnlTRight)
        Me.pnlExit.Controls.Add(Me.pnlNotify)
        Me.pnlExit.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlExit.Location = New System.Drawing.Point(523, 0)
        Me.pnlExit.Name = "pnlExit"
        Me.pnlExit.Size = New System.Drawing.Size(80, 40)
        Me.pnlExit.TabIndex = 8
        '
        'pnlTRight
        '
        Me.pnlTRight.Controls.Add(Me.LblAdd)
        Me.pnlTRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlTRight.Location = New System.Drawing.Point(0, 0)
        Me.pnlTRight.Name = "pnlTRight"
        Me.pnlTRight.Size = New System.Drawing.Size(35, 40)
        Me.pnlTRight.TabIndex = 1
        '
        'LblAdd
        '
        Me.LblAdd.AutoEllipsis = True
        Me.LblAdd.BackColor = System.Drawing.Color.Transparent
        Me.LblAdd.Cursor = System.Windows.Forms.Cursors.Hand
        Me.LblAdd.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LblAdd.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblAdd.ForeColor = System.Drawing.Color.FromArgb(CType(CType(99, Byte), Integer), CType(CType(159, Byte), Integer), CType(CType(213, Byte), Integer))
        Me.LblAdd.Image = Global.PrivoRio.My.Resources.Resources.add_user1
        Me.LblAdd.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.LblAdd.Location = New System.Drawing.Point(0, 0)
        Me.LblAdd.Name = "LblAdd"
        Me.LblAdd.Size = New System.Drawing.Size(35, 40)
        Me.LblAdd.TabIndex = 0
        Me.LblAdd.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlNotify
        '
        Me.pnlNotify.BackColor = System.Drawing.Color.White
        Me.pnlNotify.Controls.Add(Me.lblExit)
        Me.pnlNotify.Controls.Add(Me.lblChatNotify1)
        Me.pnlNotify.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlNotify.Location = New System.Drawing.Point(35, 0)
        Me.pnlNotify.Name = "pnlNotify"
        Me.pnlNotify.Size = New System.Drawing.Size(45, 40)
        Me.pnlNotify.TabIndex = 8
        '
        'lblExit
        '
        Me.lblExit.AutoEllipsis = True
        Me.lblExit.BackColor = System.Drawing.Color.White
        Me.lblExit.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblExit.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblExit.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblExit.ForeColor = System.Drawing.Color.FromArgb(CType(CType(148, Byte), Integer), CType(CType(148, Byte), Integer), CType(CType(147, Byte), Integer))
        Me.lblExit.Image = Global.PrivoRio.My.Resources.Resources.exit3
        Me.lblExit.Location = New System.Drawing.Point(23, 0)
        Me.lblExit.Name = "lblExit"
        Me.lblExit.Size = New System.Drawing.Size(22, 40)
        Me.lblExit.TabIndex = 0
        Me.lblExit.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblChatNotify1
        '
        Me.lblChatNotify1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblChatNotify1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblChatNotify1.Image = Global.PrivoRio.My.Resources.Resources.Notifyon2
        Me.lblChatNotify1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblChatNotify1.Location = New System.Drawing.Point(0, 0)
        Me.lblChatNotify1.Name = "lblChatNotify1"
        Me.lblChatNotify1.Size = New System.Drawing.Size(45, 40)
        Me.lblChatNotify1.TabIndex = 2
        Me.lblChatNotify1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.lblChatNotify1, "Notification Off")
        '
        'pnlTleft
        '
        Me.pnlTleft.AutoSize = True
        Me.pnlTleft.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.pnlTleft.BackColor = System.Drawing.Color.FromArgb(CType(CType(233, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.pnlTleft.Controls.Add(Me.lblTotal)
        Me.pnlTleft.Controls.Add(Me.lblTotalArr)
        Me.pnlTleft.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlTleft.Location = New System.Drawing.Point(0, 0)
        Me.pnlTleft.Margin = New System.Windows.Forms.Padding(3, 0, 3, 3)
        Me.pnlTleft.MaximumSize = New System.Drawing.Size(0, 40)
        Me.pnlTleft.MinimumSize = New System.Drawing.Size(0, 40)
        Me.pnlTleft.Name = "pnlTleft"
        Me.pnlTleft.Padding = New System.Windows.Forms.Padding(0, 9, 0, 0)
        Me.pnlTleft.Size = New System.Drawing.Size(88, 40)
        Me.pnlTleft.TabIndex = 0
        '
        'lblTotal
        '
        Me.lblTotal.AutoEllipsis = True
        Me.lblTotal.AutoSize = True
        Me.lblTotal.BackColor = System.Drawing.Color.FromArgb(CType(CType(233, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lblTotal.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblTotal.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTotal.Location = New System.Drawing.Point(20, 9)
        Me.lblTotal.Name = "lblTotal"
        Me.lblTotal.Size = New System.Drawing.Size(68, 17)
        Me.lblTotal.TabIndex = 7
        Me.lblTotal.Text = " Members"
        Me.lblTotal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTotalArr
        '
        Me.lblTotalArr.BackColor = System.Drawing.Color.FromArgb(CType(CType(233, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lblTotalArr.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblTotalArr.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblTotalArr.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTotalArr.Image = CType(resources.GetObject("lblTotalArr.Image"), System.Drawing.Image)
        Me.lblTotalArr.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.lblTotalArr.Location = New System.Drawing.Point(0, 9)
        Me.lblTotalArr.Name = "lblTotalArr"
        Me.lblTotalArr.Padding = New System.Windows.Forms.Padding(2, 3, 0, 0)
        Me.lblTotalArr.Size = New System.Drawing.Size(20, 31)
        Me.lblTotalArr.TabIndex = 8
        Me.lblTotalArr.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PnlHRight
        '
        Me.PnlHRight.Dock = System.Windows.Forms.DockStyle.Left
        Me.PnlHRight.Location = New System.Drawing.Point(88, 9)
        Me.PnlHRight.Name = "PnlHRight"
        Me.PnlHRight.Size = New System.Drawing.Size(42, 31)
        Me.PnlHRight.TabIndex = 9
        Me.PnlHRight.Visible = False
        '
        'pnlSplitter
        '
        Me.pnlSplitter.BackColor = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(250, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.pnlSplitter.Controls.Add(Me.dgvGroupChatUsers)
        Me.pnlSplitter.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlSplitter.Location = New System.Drawing.Point(0, 40)
        Me.pnlSplitter.Name = "pnlSplitter"
        Me.pnlSplitter.Padding = New System.Windows.Forms.Padding(1, 1, 2, 1)
        Me.pnlSplitter.Size = New System.Drawing.Size(130, 484)
        Me.pnlSplitter.TabIndex = 9
        Me.pnlSplitter.Visible = False
        '
        'dgvGroupChatUsers
        '
        Me.dgvGroupChatUsers.AllowDrop = True
        Me.dgvGroupChatUsers.AllowUserToDeleteRows = False
        Me.dgvGroupChatUsers.AllowUserToResizeColumns = False
        Me.dgvGroupChatUsers.AllowUserToResizeRows = False
        Me.dgvGroupChatUsers.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(250, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.dgvGroupChatUsers.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvGroupChatUsers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvGroupChatUsers.ColumnHeadersVisible = False
        Me.dgvGroupChatUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvGroupChatUsers.GridColor = System.Drawing.Color.White
        Me.dgvGroupChatUsers.Location = New System.Drawing.Point(1, 1)
        Me.dgvGroupChatUsers.MultiSelect = False
        Me.dgvGroupChatUsers.Name = "dgvGroupChatUsers"
        Me.dgvGroupChatUsers.RowHeadersVisible = False
        Me.dgvGroupChatUsers.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvGroupChatUsers.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvGroupChatUsers.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvGroupChatUsers.Size = New System.Drawing.Size(127, 482)
        Me.dgvGroupChatUsers.TabIndex = 11
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Width = 125
        '
        'mnuGroupChat
        '
        Me.mnuGroupChat.BackColor = System.Drawing.Color.White
        Me.mnuGroupChat.DropShadowEnabled = False
        Me.mnuGroupChat.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuUsers, Me.ToolStripSeparator1, Me.mnuGroups, Me.ToolStripSeparator2, Me.mnuChatGroups, Me.ToolStripSeparator3, Me.mnuAllgcusers})
        Me.mnuGroupChat.Name = "mnuGroupChat"
        Me.mnuGroupChat.ShowImageMargin = False
        Me.mnuGroupChat.Size = New System.Drawing.Size(116, 110)
        '
        'mnuUsers
        '
        Me.mnuUsers.BackColor = System.Drawing.Color.White
        Me.mnuUsers.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.mnuUsers.ForeColor = System.Drawing.Color.Black
        Me.mnuUsers.Name = "mnuUsers"
        Me.mnuUsers.Size = New System.Drawing.Size(115, 22)
        Me.mnuUsers.Text = "Users..."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(112, 6)
        '
        'mnuGroups
        '
        Me.mnuGroups.BackColor = System.Drawing.Color.White
        Me.mnuGroups.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.mnuGroups.ForeColor = System.Drawing.Color.Black
        Me.mnuGroups.Name = "mnuGroups"
        Me.mnuGroups.Size = New System.Drawing.Size(115, 22)
        Me.mnuGroups.Text = "Groups"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(112, 6)
        '
        'mnuChatGroups
        '
        Me.mnuChatGroups.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.mnuChatGroups.ForeColor = System.Drawing.Color.Black
        Me.mnuChatGroups.Name = "mnuChatGroups"
        Me.mnuChatGroups.Size = New System.Drawing.Size(115, 22)
        Me.mnuChatGroups.Text = "Chat Groups"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(112, 6)
        Me.ToolStripSeparator3.Visible = False
        '
        'mnuAllgcusers
        '
        Me.mnuAllgcusers.Name = "mnuAllgcusers"
        Me.mnuAllgcusers.Size = New System.Drawing.Size(115, 22)
        Me.mnuAllgcusers.Text = "All Users"
        Me.mnuAllgcusers.Visible = False
        '
        'imglistclose
        '
        Me.imglistclose.ImageStream = CType(resources.GetObject("imglistclose.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imglistclose.TransparentColor = System.Drawing.Color.Transparent
        Me.imglistclose.Images.SetKeyName(0, "close.png")
        '
        'mnuRemoveUser
        '
        Me.mnuRemoveUser.BackColor = System.Drawing.Color.White
        Me.mnuRemoveUser.DropShadowEnabled = False
        Me.mnuRemoveUser.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRemoveU})
        Me.mnuRemoveUser.Name = "mnuGroupChat"
        Me.mnuRemoveUser.ShowImageMargin = False
        Me.mnuRemoveUser.Size = New System.Drawing.Size(119, 26)
        '
        'mnuRemoveU
        '
        Me.mnuRemoveU.BackColor = System.Drawing.Color.White
        Me.mnuRemoveU.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.mnuRemoveU.ForeColor = System.Drawing.Color.Black
        Me.mnuRemoveU.Name = "mnuRemoveU"
        Me.mnuRemoveU.Size = New System.Drawing.Size(118, 22)
        Me.mnuRemoveU.Text = "Remove User"
        '
        'mnuSetAdmin
        '
        Me.mnuSetAdmin.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAdmin, Me.mnuremoveadmin})
        Me.mnuSetAdmin.Name = "mnuSetAdmin"
        Me.mnuSetAdmin.Size = New System.Drawing.Size(157, 48)
        '
        'mnuAdmin
        '
        Me.mnuAdmin.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuAdmin.Name = "mnuAdmin"
        Me.mnuAdmin.Size = New System.Drawing.Size(156, 22)
        Me.mnuAdmin.Text = "Set Admin"
        '
        'mnuremoveadmin
        '
        Me.mnuremoveadmin.Name = "mnuremoveadmin"
        Me.mnuremoveadmin.Size = New System.Drawing.Size(156, 22)
        Me.mnuremoveadmin.Text = "Remove Admin"
        '
        'lblnotify
        '
        Me.lblnotify.AutoSize = True
        Me.lblnotify.BackColor = System.Drawing.Color.Transparent
        Me.lblnotify.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblnotify.ForeColor = System.Drawing.Color.Transparent
        Me.lblnotify.Location = New System.Drawing.Point(473, 2)
        Me.lblnotify.Name = "lblnotify"
        Me.lblnotify.Size = New System.Drawing.Size(0, 15)
        Me.lblnotify.TabIndex = 16
        Me.lblnotify.Visible = False
        '
        'frmGroupChat
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(613, 722)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.MaximumSize = New System.Drawing.Size(1366, 728)
        Me.Name = "frmGroupChat"
        Me.Text = "frmC"
        Me.Controls.SetChildIndex(Me.pnlPhoto, 0)
        Me.Controls.SetChildIndex(Me.ChatPanel, 0)
        Me.pnlReceive.ResumeLayout(False)
        Me.pnlReceive.PerformLayout()
        Me.pnlChatTool.ResumeLayout(False)
        Me.pnlPhoto.ResumeLayout(False)
        Me.ChatPanel.ResumeLayout(False)
        CType(Me.picFileSend, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picSnip, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlgcTop.ResumeLayout(False)
        Me.pnlgcTop.PerformLayout()
        Me.pnlExit.ResumeLayout(False)
        Me.pnlTRight.ResumeLayout(False)
        Me.pnlNotify.ResumeLayout(False)
        Me.pnlTleft.ResumeLayout(False)
        Me.pnlTleft.PerformLayout()
        Me.pnlSplitter.ResumeLayout(False)
        CType(Me.dgvGroupChatUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuGroupChat.ResumeLayout(False)
        Me.mnuRemoveUser.ResumeLayout(False)
        Me.mnuSetAdmin.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlgcTop As System.Windows.Forms.Panel
    Friend WithEvents lblUsers As System.Windows.Forms.Label
    Friend WithEvents pnlTRight As System.Windows.Forms.Panel
    Friend WithEvents pnlExit As System.Windows.Forms.Panel
    Friend WithEvents pnlNotify As System.Windows.Forms.Panel
    Friend WithEvents LblAdd As System.Windows.Forms.Label
    Friend WithEvents lblExit As System.Windows.Forms.Label
    Friend WithEvents pnlTleft As System.Windows.Forms.Panel
    Friend WithEvents lblTotal As System.Windows.Forms.Label
    Friend WithEvents lblChatNotify1 As System.Windows.Forms.Label
    Friend WithEvents lblTotalArr As System.Windows.Forms.Label
    Friend WithEvents pnlSplitter As System.Windows.Forms.Panel
    Friend WithEvents mnuGroupChat As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuUsers As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuGroups As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuChatGroups As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents imglistclose As System.Windows.Forms.ImageList
    Friend WithEvents mnuRemoveUser As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuRemoveU As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents mnuSetAdmin As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuAdmin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuremoveadmin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents dgvGroupChatUsers As System.Windows.Forms.DataGridView
    Friend WithEvents mnuAllgcusers As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents PnlHRight As System.Windows.Forms.Panel
    Public WithEvents lblnotify As System.Windows.Forms.Label
End Class
