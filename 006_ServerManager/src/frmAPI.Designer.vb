<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAPI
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
        Me.components = New System.ComponentModel.Container()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.pnlCenter = New System.Windows.Forms.Panel()
        Me.grbNotification = New System.Windows.Forms.GroupBox()
        Me.chkSendNotification = New System.Windows.Forms.CheckBox()
        Me.grbChatRoom = New System.Windows.Forms.GroupBox()
        Me.chkGetAllChatRooms = New System.Windows.Forms.CheckBox()
        Me.chkGetChatRoom = New System.Windows.Forms.CheckBox()
        Me.chkDeleteChatroom = New System.Windows.Forms.CheckBox()
        Me.chkUpdateChatRoom = New System.Windows.Forms.CheckBox()
        Me.chkCreateChatRoom = New System.Windows.Forms.CheckBox()
        Me.grbGroup = New System.Windows.Forms.GroupBox()
        Me.chkGetAllGroups = New System.Windows.Forms.CheckBox()
        Me.chkGetGroup = New System.Windows.Forms.CheckBox()
        Me.chkDeleteGroup = New System.Windows.Forms.CheckBox()
        Me.chkUpdateGroup = New System.Windows.Forms.CheckBox()
        Me.chkCreateGroup = New System.Windows.Forms.CheckBox()
        Me.grbUser = New System.Windows.Forms.GroupBox()
        Me.chkGetUserStatus = New System.Windows.Forms.CheckBox()
        Me.chkGetAllUsers = New System.Windows.Forms.CheckBox()
        Me.chkGetUser = New System.Windows.Forms.CheckBox()
        Me.chkDeleteUser = New System.Windows.Forms.CheckBox()
        Me.chkUpdateUser = New System.Windows.Forms.CheckBox()
        Me.chkCreateUser = New System.Windows.Forms.CheckBox()
        Me.lblComments = New System.Windows.Forms.Label()
        Me.txtComments = New System.Windows.Forms.TextBox()
        Me.lblPermissions = New System.Windows.Forms.Label()
        Me.btnGenerateKey = New System.Windows.Forms.Label()
        Me.txtAPIkey = New System.Windows.Forms.TextBox()
        Me.lblAPIkey = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.lblName = New System.Windows.Forms.Label()
        Me.errP = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ToolTipTimer = New System.Windows.Forms.Timer(Me.components)
        Me.chkPersonalMessage = New System.Windows.Forms.CheckBox()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.pnlCenter.SuspendLayout()
        Me.grbNotification.SuspendLayout()
        Me.grbChatRoom.SuspendLayout()
        Me.grbGroup.SuspendLayout()
        Me.grbUser.SuspendLayout()
        CType(Me.errP, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Location = New System.Drawing.Point(462, 521)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 8
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOk.Location = New System.Drawing.Point(374, 521)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 7
        Me.btnOk.Text = "OK"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(544, 515)
        Me.TabControl1.TabIndex = 50
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.Color.White
        Me.TabPage1.Controls.Add(Me.pnlCenter)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(536, 489)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "General"
        '
        'pnlCenter
        '
        Me.pnlCenter.BackColor = System.Drawing.Color.White
        Me.pnlCenter.Controls.Add(Me.grbNotification)
        Me.pnlCenter.Controls.Add(Me.grbChatRoom)
        Me.pnlCenter.Controls.Add(Me.grbGroup)
        Me.pnlCenter.Controls.Add(Me.grbUser)
        Me.pnlCenter.Controls.Add(Me.lblComments)
        Me.pnlCenter.Controls.Add(Me.txtComments)
        Me.pnlCenter.Controls.Add(Me.lblPermissions)
        Me.pnlCenter.Controls.Add(Me.btnGenerateKey)
        Me.pnlCenter.Controls.Add(Me.txtAPIkey)
        Me.pnlCenter.Controls.Add(Me.lblAPIkey)
        Me.pnlCenter.Controls.Add(Me.txtName)
        Me.pnlCenter.Controls.Add(Me.lblName)
        Me.pnlCenter.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlCenter.Location = New System.Drawing.Point(3, 3)
        Me.pnlCenter.Name = "pnlCenter"
        Me.pnlCenter.Size = New System.Drawing.Size(530, 483)
        Me.pnlCenter.TabIndex = 1
        '
        'grbNotification
        '
        Me.grbNotification.Controls.Add(Me.chkSendNotification)
        Me.grbNotification.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grbNotification.Location = New System.Drawing.Point(15, 315)
        Me.grbNotification.Name = "grbNotification"
        Me.grbNotification.Size = New System.Drawing.Size(498, 51)
        Me.grbNotification.TabIndex = 6
        Me.grbNotification.TabStop = False
        Me.grbNotification.Text = "Notification"
        '
        'chkSendNotification
        '
        Me.chkSendNotification.AutoSize = True
        Me.chkSendNotification.Location = New System.Drawing.Point(19, 22)
        Me.chkSendNotification.Name = "chkSendNotification"
        Me.chkSendNotification.Size = New System.Drawing.Size(118, 19)
        Me.chkSendNotification.TabIndex = 0
        Me.chkSendNotification.Text = "Send Notification"
        Me.chkSendNotification.UseVisualStyleBackColor = True
        '
        'grbChatRoom
        '
        Me.grbChatRoom.Controls.Add(Me.chkGetAllChatRooms)
        Me.grbChatRoom.Controls.Add(Me.chkGetChatRoom)
        Me.grbChatRoom.Controls.Add(Me.chkDeleteChatroom)
        Me.grbChatRoom.Controls.Add(Me.chkUpdateChatRoom)
        Me.grbChatRoom.Controls.Add(Me.chkCreateChatRoom)
        Me.grbChatRoom.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grbChatRoom.Location = New System.Drawing.Point(338, 109)
        Me.grbChatRoom.Name = "grbChatRoom"
        Me.grbChatRoom.Size = New System.Drawing.Size(175, 189)
        Me.grbChatRoom.TabIndex = 5
        Me.grbChatRoom.TabStop = False
        Me.grbChatRoom.Text = "Chat Room"
        '
        'chkGetAllChatRooms
        '
        Me.chkGetAllChatRooms.AutoSize = True
        Me.chkGetAllChatRooms.Location = New System.Drawing.Point(19, 114)
        Me.chkGetAllChatRooms.Name = "chkGetAllChatRooms"
        Me.chkGetAllChatRooms.Size = New System.Drawing.Size(129, 19)
        Me.chkGetAllChatRooms.TabIndex = 4
        Me.chkGetAllChatRooms.Text = "Get All Chat Rooms"
        Me.chkGetAllChatRooms.UseVisualStyleBackColor = True
        '
        'chkGetChatRoom
        '
        Me.chkGetChatRoom.AutoSize = True
        Me.chkGetChatRoom.Location = New System.Drawing.Point(19, 91)
        Me.chkGetChatRoom.Name = "chkGetChatRoom"
        Me.chkGetChatRoom.Size = New System.Drawing.Size(107, 19)
        Me.chkGetChatRoom.TabIndex = 3
        Me.chkGetChatRoom.Text = "Get Chat Room"
        Me.chkGetChatRoom.UseVisualStyleBackColor = True
        '
        'chkDeleteChatroom
        '
        Me.chkDeleteChatroom.AutoSize = True
        Me.chkDeleteChatroom.Location = New System.Drawing.Point(19, 68)
        Me.chkDeleteChatroom.Name = "chkDeleteChatroom"
        Me.chkDeleteChatroom.Size = New System.Drawing.Size(122, 19)
        Me.chkDeleteChatroom.TabIndex = 2
        Me.chkDeleteChatroom.Text = "Delete Chat Room"
        Me.chkDeleteChatroom.UseVisualStyleBackColor = True
        '
        'chkUpdateChatRoom
        '
        Me.chkUpdateChatRoom.AutoSize = True
        Me.chkUpdateChatRoom.Location = New System.Drawing.Point(19, 45)
        Me.chkUpdateChatRoom.Name = "chkUpdateChatRoom"
        Me.chkUpdateChatRoom.Size = New System.Drawing.Size(127, 19)
        Me.chkUpdateChatRoom.TabIndex = 1
        Me.chkUpdateChatRoom.Text = "Update Chat Room"
        Me.chkUpdateChatRoom.UseVisualStyleBackColor = True
        '
        'chkCreateChatRoom
        '
        Me.chkCreateChatRoom.AutoSize = True
        Me.chkCreateChatRoom.Location = New System.Drawing.Point(19, 22)
        Me.chkCreateChatRoom.Name = "chkCreateChatRoom"
        Me.chkCreateChatRoom.Size = New System.Drawing.Size(123, 19)
        Me.chkCreateChatRoom.TabIndex = 0
        Me.chkCreateChatRoom.Text = "Create Chat Room"
        Me.chkCreateChatRoom.UseVisualStyleBackColor = True
        '
        'grbGroup
        '
        Me.grbGroup.Controls.Add(Me.chkGetAllGroups)
        Me.grbGroup.Controls.Add(Me.chkGetGroup)
        Me.grbGroup.Controls.Add(Me.chkDeleteGroup)
        Me.grbGroup.Controls.Add(Me.chkUpdateGroup)
        Me.grbGroup.Controls.Add(Me.chkCreateGroup)
        Me.grbGroup.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grbGroup.Location = New System.Drawing.Point(189, 109)
        Me.grbGroup.Name = "grbGroup"
        Me.grbGroup.Size = New System.Drawing.Size(143, 189)
        Me.grbGroup.TabIndex = 4
        Me.grbGroup.TabStop = False
        Me.grbGroup.Text = "Group"
        '
        'chkGetAllGroups
        '
        Me.chkGetAllGroups.AutoSize = True
        Me.chkGetAllGroups.Location = New System.Drawing.Point(19, 114)
        Me.chkGetAllGroups.Name = "chkGetAllGroups"
        Me.chkGetAllGroups.Size = New System.Drawing.Size(102, 19)
        Me.chkGetAllGroups.TabIndex = 4
        Me.chkGetAllGroups.Text = "Get All Groups"
        Me.chkGetAllGroups.UseVisualStyleBackColor = True
        '
        'chkGetGroup
        '
        Me.chkGetGroup.AutoSize = True
        Me.chkGetGroup.Location = New System.Drawing.Point(19, 91)
        Me.chkGetGroup.Name = "chkGetGroup"
        Me.chkGetGroup.Size = New System.Drawing.Size(83, 19)
        Me.chkGetGroup.TabIndex = 3
        Me.chkGetGroup.Text = "Get Group "
        Me.chkGetGroup.UseVisualStyleBackColor = True
        '
        'chkDeleteGroup
        '
        Me.chkDeleteGroup.AutoSize = True
        Me.chkDeleteGroup.Location = New System.Drawing.Point(19, 68)
        Me.chkDeleteGroup.Name = "chkDeleteGroup"
        Me.chkDeleteGroup.Size = New System.Drawing.Size(95, 19)
        Me.chkDeleteGroup.TabIndex = 2
        Me.chkDeleteGroup.Text = "Delete Group"
        Me.chkDeleteGroup.UseVisualStyleBackColor = True
        '
        'chkUpdateGroup
        '
        Me.chkUpdateGroup.AutoSize = True
        Me.chkUpdateGroup.Location = New System.Drawing.Point(19, 45)
        Me.chkUpdateGroup.Name = "chkUpdateGroup"
        Me.chkUpdateGroup.Size = New System.Drawing.Size(100, 19)
        Me.chkUpdateGroup.TabIndex = 1
        Me.chkUpdateGroup.Text = "Update Group"
        Me.chkUpdateGroup.UseVisualStyleBackColor = True
        '
        'chkCreateGroup
        '
        Me.chkCreateGroup.AutoSize = True
        Me.chkCreateGroup.Location = New System.Drawing.Point(19, 22)
        Me.chkCreateGroup.Name = "chkCreateGroup"
        Me.chkCreateGroup.Size = New System.Drawing.Size(96, 19)
        Me.chkCreateGroup.TabIndex = 0
        Me.chkCreateGroup.Text = "Create Group"
        Me.chkCreateGroup.UseVisualStyleBackColor = True
        '
        'grbUser
        '
        Me.grbUser.Controls.Add(Me.chkPersonalMessage)
        Me.grbUser.Controls.Add(Me.chkGetUserStatus)
        Me.grbUser.Controls.Add(Me.chkGetAllUsers)
        Me.grbUser.Controls.Add(Me.chkGetUser)
        Me.grbUser.Controls.Add(Me.chkDeleteUser)
        Me.grbUser.Controls.Add(Me.chkUpdateUser)
        Me.grbUser.Controls.Add(Me.chkCreateUser)
        Me.grbUser.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grbUser.Location = New System.Drawing.Point(15, 109)
        Me.grbUser.Name = "grbUser"
        Me.grbUser.Size = New System.Drawing.Size(160, 189)
        Me.grbUser.TabIndex = 3
        Me.grbUser.TabStop = False
        Me.grbUser.Text = "User"
        '
        'chkGetUserStatus
        '
        Me.chkGetUserStatus.AutoSize = True
        Me.chkGetUserStatus.Location = New System.Drawing.Point(19, 137)
        Me.chkGetUserStatus.Name = "chkGetUserStatus"
        Me.chkGetUserStatus.Size = New System.Drawing.Size(105, 19)
        Me.chkGetUserStatus.TabIndex = 8
        Me.chkGetUserStatus.Text = "Get User Status"
        Me.chkGetUserStatus.UseVisualStyleBackColor = True
        '
        'chkGetAllUsers
        '
        Me.chkGetAllUsers.AutoSize = True
        Me.chkGetAllUsers.Location = New System.Drawing.Point(19, 114)
        Me.chkGetAllUsers.Name = "chkGetAllUsers"
        Me.chkGetAllUsers.Size = New System.Drawing.Size(92, 19)
        Me.chkGetAllUsers.TabIndex = 7
        Me.chkGetAllUsers.Text = "Get All Users"
        Me.chkGetAllUsers.UseVisualStyleBackColor = True
        '
        'chkGetUser
        '
        Me.chkGetUser.AutoSize = True
        Me.chkGetUser.Location = New System.Drawing.Point(19, 91)
        Me.chkGetUser.Name = "chkGetUser"
        Me.chkGetUser.Size = New System.Drawing.Size(70, 19)
        Me.chkGetUser.TabIndex = 6
        Me.chkGetUser.Text = "Get User"
        Me.chkGetUser.UseVisualStyleBackColor = True
        '
        'chkDeleteUser
        '
        Me.chkDeleteUser.AutoSize = True
        Me.chkDeleteUser.Location = New System.Drawing.Point(19, 68)
        Me.chkDeleteUser.Name = "chkDeleteUser"
        Me.chkDeleteUser.Size = New System.Drawing.Size(85, 19)
        Me.chkDeleteUser.TabIndex = 5
        Me.chkDeleteUser.Text = "Delete User"
        Me.chkDeleteUser.UseVisualStyleBackColor = True
        '
        'chkUpdateUser
        '
        Me.chkUpdateUser.AutoSize = True
        Me.chkUpdateUser.Location = New System.Drawing.Point(19, 45)
        Me.chkUpdateUser.Name = "chkUpdateUser"
        Me.chkUpdateUser.Size = New System.Drawing.Size(90, 19)
        Me.chkUpdateUser.TabIndex = 4
        Me.chkUpdateUser.Text = "Update User"
        Me.chkUpdateUser.UseVisualStyleBackColor = True
        '
        'chkCreateUser
        '
        Me.chkCreateUser.AutoSize = True
        Me.chkCreateUser.Location = New System.Drawing.Point(19, 22)
        Me.chkCreateUser.Name = "chkCreateUser"
        Me.chkCreateUser.Size = New System.Drawing.Size(86, 19)
        Me.chkCreateUser.TabIndex = 3
        Me.chkCreateUser.Text = "Create User"
        Me.chkCreateUser.UseVisualStyleBackColor = True
        '
        'lblComments
        '
        Me.lblComments.AutoEllipsis = True
        Me.lblComments.AutoSize = True
        Me.lblComments.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblComments.ForeColor = System.Drawing.Color.Black
        Me.lblComments.Location = New System.Drawing.Point(12, 382)
        Me.lblComments.Name = "lblComments"
        Me.lblComments.Size = New System.Drawing.Size(69, 15)
        Me.lblComments.TabIndex = 38
        Me.lblComments.Text = "Comments:"
        '
        'txtComments
        '
        Me.txtComments.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtComments.Location = New System.Drawing.Point(15, 405)
        Me.txtComments.Multiline = True
        Me.txtComments.Name = "txtComments"
        Me.txtComments.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtComments.Size = New System.Drawing.Size(499, 61)
        Me.txtComments.TabIndex = 7
        '
        'lblPermissions
        '
        Me.lblPermissions.AutoEllipsis = True
        Me.lblPermissions.AutoSize = True
        Me.lblPermissions.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPermissions.ForeColor = System.Drawing.Color.Black
        Me.lblPermissions.Location = New System.Drawing.Point(12, 86)
        Me.lblPermissions.Name = "lblPermissions"
        Me.lblPermissions.Size = New System.Drawing.Size(73, 15)
        Me.lblPermissions.TabIndex = 37
        Me.lblPermissions.Text = "Permissions:"
        '
        'btnGenerateKey
        '
        Me.btnGenerateKey.BackColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(139, Byte), Integer), CType(CType(202, Byte), Integer))
        Me.btnGenerateKey.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnGenerateKey.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnGenerateKey.ForeColor = System.Drawing.Color.White
        Me.btnGenerateKey.Location = New System.Drawing.Point(391, 50)
        Me.btnGenerateKey.Name = "btnGenerateKey"
        Me.btnGenerateKey.Size = New System.Drawing.Size(122, 25)
        Me.btnGenerateKey.TabIndex = 2
        Me.btnGenerateKey.Text = "Regenerate Key"
        Me.btnGenerateKey.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtAPIkey
        '
        Me.txtAPIkey.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtAPIkey.Location = New System.Drawing.Point(70, 50)
        Me.txtAPIkey.Name = "txtAPIkey"
        Me.txtAPIkey.ReadOnly = True
        Me.txtAPIkey.Size = New System.Drawing.Size(315, 23)
        Me.txtAPIkey.TabIndex = 1
        Me.txtAPIkey.TabStop = False
        '
        'lblAPIkey
        '
        Me.lblAPIkey.AutoEllipsis = True
        Me.lblAPIkey.AutoSize = True
        Me.lblAPIkey.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAPIkey.ForeColor = System.Drawing.Color.Black
        Me.lblAPIkey.Location = New System.Drawing.Point(12, 54)
        Me.lblAPIkey.Name = "lblAPIkey"
        Me.lblAPIkey.Size = New System.Drawing.Size(50, 15)
        Me.lblAPIkey.TabIndex = 4
        Me.lblAPIkey.Text = "API Key:"
        '
        'txtName
        '
        Me.txtName.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtName.Location = New System.Drawing.Point(70, 12)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(315, 23)
        Me.txtName.TabIndex = 0
        '
        'lblName
        '
        Me.lblName.AutoEllipsis = True
        Me.lblName.AutoSize = True
        Me.lblName.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblName.ForeColor = System.Drawing.Color.Black
        Me.lblName.Location = New System.Drawing.Point(12, 16)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(42, 15)
        Me.lblName.TabIndex = 2
        Me.lblName.Text = "Name:"
        '
        'errP
        '
        Me.errP.ContainerControl = Me
        '
        'ToolTipTimer
        '
        Me.ToolTipTimer.Interval = 1000
        '
        'chkPersonalMessage
        '
        Me.chkPersonalMessage.AutoSize = True
        Me.chkPersonalMessage.Location = New System.Drawing.Point(19, 160)
        Me.chkPersonalMessage.Name = "chkPersonalMessage"
        Me.chkPersonalMessage.Size = New System.Drawing.Size(120, 19)
        Me.chkPersonalMessage.TabIndex = 9
        Me.chkPersonalMessage.Text = "Personal Message"
        Me.chkPersonalMessage.UseVisualStyleBackColor = True
        '
        'frmAPI
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(544, 555)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAPI"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "API"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.pnlCenter.ResumeLayout(False)
        Me.pnlCenter.PerformLayout()
        Me.grbNotification.ResumeLayout(False)
        Me.grbNotification.PerformLayout()
        Me.grbChatRoom.ResumeLayout(False)
        Me.grbChatRoom.PerformLayout()
        Me.grbGroup.ResumeLayout(False)
        Me.grbGroup.PerformLayout()
        Me.grbUser.ResumeLayout(False)
        Me.grbUser.PerformLayout()
        CType(Me.errP, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents pnlCenter As System.Windows.Forms.Panel
    Friend WithEvents chkSendNotification As CheckBox
    Friend WithEvents grbChatRoom As GroupBox
    Friend WithEvents chkGetAllChatRooms As CheckBox
    Friend WithEvents chkGetChatRoom As CheckBox
    Friend WithEvents chkDeleteChatroom As CheckBox
    Friend WithEvents chkUpdateChatRoom As CheckBox
    Friend WithEvents chkCreateChatRoom As CheckBox
    Friend WithEvents grbGroup As GroupBox
    Friend WithEvents chkGetAllGroups As CheckBox
    Friend WithEvents chkGetGroup As CheckBox
    Friend WithEvents chkDeleteGroup As CheckBox
    Friend WithEvents chkUpdateGroup As CheckBox
    Friend WithEvents chkCreateGroup As CheckBox
    Friend WithEvents grbUser As GroupBox
    Friend WithEvents chkGetUserStatus As CheckBox
    Friend WithEvents chkGetAllUsers As CheckBox
    Friend WithEvents chkGetUser As CheckBox
    Friend WithEvents chkDeleteUser As CheckBox
    Friend WithEvents chkUpdateUser As CheckBox
    Friend WithEvents chkCreateUser As CheckBox
    Friend WithEvents lblComments As Label
    Friend WithEvents txtComments As TextBox
    Friend WithEvents lblPermissions As Label
    Friend WithEvents btnGenerateKey As Label
    Friend WithEvents txtAPIkey As TextBox
    Friend WithEvents lblAPIkey As Label
    Friend WithEvents txtName As TextBox
    Friend WithEvents lblName As Label
    Friend WithEvents errP As ErrorProvider
    Friend WithEvents grbNotification As GroupBox
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents ToolTipTimer As Timer
    Friend WithEvents chkPersonalMessage As CheckBox
End Class
