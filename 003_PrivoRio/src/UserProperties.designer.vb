Partial Class UserProperties
    Inherits OM.Plugin.frmBorder

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UserProperties))
        Me.PnlCenter = New System.Windows.Forms.Panel()
        Me.splitUser = New PrivoRio.FlatSplitContainer()
        Me.pnlLeft = New System.Windows.Forms.Panel()
        Me.pnlContactRows = New System.Windows.Forms.Panel()
        Me.pnlDeviceRow = New System.Windows.Forms.Panel()
        Me.pnlDeviceInfo = New OM.Common.SlimScrollPanel()
        Me.picDeviceIcon = New System.Windows.Forms.Label()
        Me.pnlMsgRow = New System.Windows.Forms.Panel()
        Me.pnlPersonalMessage = New System.Windows.Forms.Panel()
        Me.lblPersonalMessage = New System.Windows.Forms.Label()
        Me.picEdit = New System.Windows.Forms.Label()
        Me.lblPersonalMsgBottom = New System.Windows.Forms.Label()
        Me.txtPersonalmsg = New System.Windows.Forms.TextBox()
        Me.pnlEmailRow = New System.Windows.Forms.Panel()
        Me.lnkEmail = New System.Windows.Forms.LinkLabel()
        Me.picEmailIcon = New System.Windows.Forms.Label()
        Me.pnlPhoneRow = New System.Windows.Forms.Panel()
        Me.lblPhone = New System.Windows.Forms.Label()
        Me.picPhoneIcon = New System.Windows.Forms.Label()
        Me.pnlDivider = New System.Windows.Forms.Panel()
        Me.pnlNameArea = New System.Windows.Forms.Panel()
        Me.lblUserTitle = New System.Windows.Forms.Label()
        Me.lblGroupname = New System.Windows.Forms.Label()
        Me.lblDisplayName = New System.Windows.Forms.Label()
        Me.pnlPhotoArea = New System.Windows.Forms.Panel()
        Me.PnlPhoto = New System.Windows.Forms.Panel()
        Me.lblPhoto = New System.Windows.Forms.Label()
        Me.pnlVersionArea = New System.Windows.Forms.Panel()
        Me.lblVersionInfo = New System.Windows.Forms.Label()
        Me.PnlStatusHistory = New System.Windows.Forms.Panel()
        Me.pnlStatusCard = New OM.Common.RoundedPanel()
        Me.lblLoading = New System.Windows.Forms.Label()
        Me.lblDateHeader = New System.Windows.Forms.Label()
        Me.pnlStatusScroll = New OM.Common.SlimScrollPanel()
        Me.dgvStatusHistory = New System.Windows.Forms.DataGridView()
        Me.StatusDate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.StatusTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.UserStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.StatusDuration = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TabStatusHistory = New System.Windows.Forms.TabControl()
        Me.pnlDropdownRow = New System.Windows.Forms.Panel()
        Me.cboStatus = New OM.Common.Roundedcombobox()
        Me.pnlStatusHeader = New System.Windows.Forms.Panel()
        Me.pnlCustomTabs = New System.Windows.Forms.Panel()
        Me.lblStatusHistory = New System.Windows.Forms.Label()
        Me.pnlUserInfo = New System.Windows.Forms.Panel()
        Me.pnlInfoArea = New System.Windows.Forms.Panel()
        Me.pnlTwoCol = New System.Windows.Forms.Panel()
        Me.pnlLeftCol = New System.Windows.Forms.Panel()
        Me.pnlRightCol = New System.Windows.Forms.Panel()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.mnuDevice = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuClearToken = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolTipTimer = New System.Windows.Forms.Timer(Me.components)
        Me.pnlTitlebar.SuspendLayout()
        Me.PnlCenter.SuspendLayout()
        CType(Me.splitUser, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitUser.Panel1.SuspendLayout()
        Me.splitUser.Panel2.SuspendLayout()
        Me.splitUser.SuspendLayout()
        Me.pnlLeft.SuspendLayout()
        Me.pnlContactRows.SuspendLayout()
        Me.pnlDeviceRow.SuspendLayout()
        Me.pnlMsgRow.SuspendLayout()
        Me.pnlPersonalMessage.SuspendLayout()
        Me.pnlEmailRow.SuspendLayout()
        Me.pnlPhoneRow.SuspendLayout()
        Me.pnlNameArea.SuspendLayout()
        Me.pnlPhotoArea.SuspendLayout()
        Me.PnlPhoto.SuspendLayout()
        Me.pnlVersionArea.SuspendLayout()
        Me.PnlStatusHistory.SuspendLayout()
        Me.pnlStatusCard.SuspendLayout()
        Me.pnlStatusScroll.SuspendLayout()
        CType(Me.dgvStatusHistory, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlDropdownRow.SuspendLayout()
        Me.pnlStatusHeader.SuspendLayout()
        Me.mnuDevice.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Location = New System.Drawing.Point(40, 0)
        Me.lblTitle.Size = New System.Drawing.Size(748, 31)
        Me.lblTitle.Text = "User Profile - PrivoRio"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(788, 0)
        Me.lblMin.Size = New System.Drawing.Size(25, 31)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(813, 0)
        Me.lblMax.Size = New System.Drawing.Size(25, 31)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.user_pros
        Me.lblOMicon.Size = New System.Drawing.Size(40, 31)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(838, 0)
        Me.lblClose.Size = New System.Drawing.Size(50, 31)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(2, 0)
        Me.pnlTitlebar.Size = New System.Drawing.Size(888, 31)
        '
        'PnlCenter
        '
        Me.PnlCenter.BackColor = System.Drawing.Color.FromArgb(CType(CType(241, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(249, Byte), Integer))
        Me.PnlCenter.Controls.Add(Me.splitUser)
        Me.PnlCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlCenter.Location = New System.Drawing.Point(2, 31)
        Me.PnlCenter.Name = "PnlCenter"
        Me.PnlCenter.Size = New System.Drawing.Size(888, 567)
        Me.PnlCenter.TabIndex = 0
        '
        'splitUser
        '
        Me.splitUser.BackColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.splitUser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitUser.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.splitUser.Location = New System.Drawing.Point(0, 0)
        Me.splitUser.Name = "splitUser"
        '
        'splitUser.Panel1
        '
        Me.splitUser.Panel1.BackColor = System.Drawing.Color.White
        Me.splitUser.Panel1.Controls.Add(Me.pnlLeft)
        Me.splitUser.Panel1MinSize = 220
        '
        'splitUser.Panel2
        '
        Me.splitUser.Panel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(241, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(249, Byte), Integer))
        Me.splitUser.Panel2.Controls.Add(Me.PnlStatusHistory)
        Me.splitUser.Panel2MinSize = 400
        Me.splitUser.Size = New System.Drawing.Size(888, 567)
        Me.splitUser.SplitterColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.splitUser.SplitterDistance = 300
        Me.splitUser.TabIndex = 0
        Me.splitUser.TabStop = False
        '
        'pnlLeft
        '
        Me.pnlLeft.BackColor = System.Drawing.Color.White
        Me.pnlLeft.Controls.Add(Me.pnlContactRows)
        Me.pnlLeft.Controls.Add(Me.pnlDivider)
        Me.pnlLeft.Controls.Add(Me.pnlNameArea)
        Me.pnlLeft.Controls.Add(Me.pnlPhotoArea)
        Me.pnlLeft.Controls.Add(Me.pnlVersionArea)
        Me.pnlLeft.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlLeft.Location = New System.Drawing.Point(0, 0)
        Me.pnlLeft.Name = "pnlLeft"
        Me.pnlLeft.Size = New System.Drawing.Size(300, 567)
        Me.pnlLeft.TabIndex = 0
        '
        'pnlContactRows
        '
        Me.pnlContactRows.BackColor = System.Drawing.Color.White
        Me.pnlContactRows.Controls.Add(Me.pnlDeviceRow)
        Me.pnlContactRows.Controls.Add(Me.pnlMsgRow)
        Me.pnlContactRows.Controls.Add(Me.pnlEmailRow)
        Me.pnlContactRows.Controls.Add(Me.pnlPhoneRow)
        Me.pnlContactRows.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlContactRows.Location = New System.Drawing.Point(0, 228)
        Me.pnlContactRows.Name = "pnlContactRows"
        Me.pnlContactRows.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.pnlContactRows.Size = New System.Drawing.Size(300, 295)
        Me.pnlContactRows.TabIndex = 4
        '
        'pnlDeviceRow
        '
        Me.pnlDeviceRow.BackColor = System.Drawing.Color.White
        Me.pnlDeviceRow.Controls.Add(Me.pnlDeviceInfo)
        Me.pnlDeviceRow.Controls.Add(Me.picDeviceIcon)
        Me.pnlDeviceRow.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlDeviceRow.Location = New System.Drawing.Point(0, 106)
        Me.pnlDeviceRow.Name = "pnlDeviceRow"
        Me.pnlDeviceRow.Padding = New System.Windows.Forms.Padding(16, 0, 8, 0)
        Me.pnlDeviceRow.Size = New System.Drawing.Size(300, 189)
        Me.pnlDeviceRow.TabIndex = 0
        '
        'pnlDeviceInfo
        '
        Me.pnlDeviceInfo.AutoScroll = True
        Me.pnlDeviceInfo.BackColor = System.Drawing.Color.White
        Me.pnlDeviceInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlDeviceInfo.Location = New System.Drawing.Point(38, 0)
        Me.pnlDeviceInfo.Name = "pnlDeviceInfo"
        Me.pnlDeviceInfo.Padding = New System.Windows.Forms.Padding(6, 6, 0, 0)
        Me.pnlDeviceInfo.Size = New System.Drawing.Size(254, 189)
        Me.pnlDeviceInfo.TabIndex = 1
        '
        'picDeviceIcon
        '
        Me.picDeviceIcon.BackColor = System.Drawing.Color.Transparent
        Me.picDeviceIcon.Dock = System.Windows.Forms.DockStyle.Left
        Me.picDeviceIcon.Image = My.Resources.Resources.desktop_16
        Me.picDeviceIcon.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.picDeviceIcon.Location = New System.Drawing.Point(16, 0)
        Me.picDeviceIcon.Name = "picDeviceIcon"
        Me.picDeviceIcon.Padding = New System.Windows.Forms.Padding(0, 13, 4, 0)
        Me.picDeviceIcon.Size = New System.Drawing.Size(22, 189)
        Me.picDeviceIcon.TabIndex = 0
        '
        'pnlMsgRow
        '
        Me.pnlMsgRow.BackColor = System.Drawing.Color.White
        Me.pnlMsgRow.Controls.Add(Me.pnlPersonalMessage)
        Me.pnlMsgRow.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlMsgRow.Location = New System.Drawing.Point(0, 72)
        Me.pnlMsgRow.Name = "pnlMsgRow"
        Me.pnlMsgRow.Padding = New System.Windows.Forms.Padding(16, 0, 8, 0)
        Me.pnlMsgRow.Size = New System.Drawing.Size(300, 34)
        Me.pnlMsgRow.TabIndex = 1
        '
        'pnlPersonalMessage
        '
        Me.pnlPersonalMessage.BackColor = System.Drawing.Color.Transparent
        Me.pnlPersonalMessage.Controls.Add(Me.lblPersonalMessage)
        Me.pnlPersonalMessage.Controls.Add(Me.picEdit)
        Me.pnlPersonalMessage.Controls.Add(Me.lblPersonalMsgBottom)
        Me.pnlPersonalMessage.Controls.Add(Me.txtPersonalmsg)
        Me.pnlPersonalMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlPersonalMessage.Location = New System.Drawing.Point(16, 0)
        Me.pnlPersonalMessage.Name = "pnlPersonalMessage"
        Me.pnlPersonalMessage.Size = New System.Drawing.Size(276, 34)
        Me.pnlPersonalMessage.TabIndex = 1
        '
        'lblPersonalMessage
        '
        Me.lblPersonalMessage.AutoEllipsis = True
        Me.lblPersonalMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblPersonalMessage.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPersonalMessage.ForeColor = System.Drawing.Color.Black
        Me.lblPersonalMessage.Location = New System.Drawing.Point(22, 0)
        Me.lblPersonalMessage.Name = "lblPersonalMessage"
        Me.lblPersonalMessage.Padding = New System.Windows.Forms.Padding(6, 0, 0, 0)
        Me.lblPersonalMessage.Size = New System.Drawing.Size(254, 33)
        Me.lblPersonalMessage.TabIndex = 4
        Me.lblPersonalMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPersonalMessage.UseCompatibleTextRendering = False
        '
        'picEdit
        '
        Me.picEdit.Dock = System.Windows.Forms.DockStyle.Left
        Me.picEdit.Image = My.Resources.Resources.edit_16_1_1_
        Me.picEdit.Location = New System.Drawing.Point(0, 0)
        Me.picEdit.Name = "picEdit"
        Me.picEdit.Padding = New System.Windows.Forms.Padding(2, 3, 6, 0)
        Me.picEdit.Size = New System.Drawing.Size(22, 33)
        Me.picEdit.TabIndex = 28
        '
        'lblPersonalMsgBottom
        '
        Me.lblPersonalMsgBottom.BackColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lblPersonalMsgBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblPersonalMsgBottom.Location = New System.Drawing.Point(0, 33)
        Me.lblPersonalMsgBottom.Name = "lblPersonalMsgBottom"
        Me.lblPersonalMsgBottom.Size = New System.Drawing.Size(276, 1)
        Me.lblPersonalMsgBottom.TabIndex = 26
        Me.lblPersonalMsgBottom.Visible = False
        '
        'txtPersonalmsg
        '
        Me.txtPersonalmsg.BackColor = System.Drawing.Color.White
        Me.txtPersonalmsg.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtPersonalmsg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtPersonalmsg.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPersonalmsg.ForeColor = System.Drawing.Color.Black
        Me.txtPersonalmsg.Location = New System.Drawing.Point(0, 0)
        Me.txtPersonalmsg.Name = "txtPersonalmsg"
        Me.txtPersonalmsg.Size = New System.Drawing.Size(276, 27)
        Me.txtPersonalmsg.TabIndex = 27
        Me.txtPersonalmsg.TabStop = False
        Me.txtPersonalmsg.Visible = False
        '
        'pnlEmailRow
        '
        Me.pnlEmailRow.BackColor = System.Drawing.Color.White
        Me.pnlEmailRow.Controls.Add(Me.lnkEmail)
        Me.pnlEmailRow.Controls.Add(Me.picEmailIcon)
        Me.pnlEmailRow.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlEmailRow.Location = New System.Drawing.Point(0, 38)
        Me.pnlEmailRow.Name = "pnlEmailRow"
        Me.pnlEmailRow.Padding = New System.Windows.Forms.Padding(16, 0, 8, 0)
        Me.pnlEmailRow.Size = New System.Drawing.Size(300, 34)
        Me.pnlEmailRow.TabIndex = 2
        '
        'lnkEmail
        '
        Me.lnkEmail.BackColor = System.Drawing.Color.Transparent
        Me.lnkEmail.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lnkEmail.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkEmail.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lnkEmail.LinkBehavior = System.Windows.Forms.LinkBehavior.NeverUnderline
        Me.lnkEmail.Location = New System.Drawing.Point(38, 0)
        Me.lnkEmail.Name = "lnkEmail"
        Me.lnkEmail.Padding = New System.Windows.Forms.Padding(6, 0, 0, 0)
        Me.lnkEmail.Size = New System.Drawing.Size(254, 34)
        Me.lnkEmail.TabIndex = 1
        Me.lnkEmail.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'picEmailIcon
        '
        Me.picEmailIcon.BackColor = System.Drawing.Color.Transparent
        Me.picEmailIcon.Dock = System.Windows.Forms.DockStyle.Left
        Me.picEmailIcon.Image = My.Resources.Resources.mail_16
        Me.picEmailIcon.Location = New System.Drawing.Point(16, 0)
        Me.picEmailIcon.Name = "picEmailIcon"
        Me.picEmailIcon.Padding = New System.Windows.Forms.Padding(0, 0, 4, 0)
        Me.picEmailIcon.Size = New System.Drawing.Size(22, 34)
        Me.picEmailIcon.TabIndex = 0
        '
        'pnlPhoneRow
        '
        Me.pnlPhoneRow.BackColor = System.Drawing.Color.White
        Me.pnlPhoneRow.Controls.Add(Me.lblPhone)
        Me.pnlPhoneRow.Controls.Add(Me.picPhoneIcon)
        Me.pnlPhoneRow.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlPhoneRow.Location = New System.Drawing.Point(0, 4)
        Me.pnlPhoneRow.Name = "pnlPhoneRow"
        Me.pnlPhoneRow.Padding = New System.Windows.Forms.Padding(16, 0, 8, 0)
        Me.pnlPhoneRow.Size = New System.Drawing.Size(300, 34)
        Me.pnlPhoneRow.TabIndex = 3
        '
        'lblPhone
        '
        Me.lblPhone.AutoEllipsis = True
        Me.lblPhone.BackColor = System.Drawing.Color.Transparent
        Me.lblPhone.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblPhone.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPhone.ForeColor = System.Drawing.Color.Black
        Me.lblPhone.Location = New System.Drawing.Point(38, 0)
        Me.lblPhone.Name = "lblPhone"
        Me.lblPhone.Padding = New System.Windows.Forms.Padding(6, 0, 0, 0)
        Me.lblPhone.Size = New System.Drawing.Size(254, 34)
        Me.lblPhone.TabIndex = 1
        Me.lblPhone.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'picPhoneIcon
        '
        Me.picPhoneIcon.BackColor = System.Drawing.Color.Transparent
        Me.picPhoneIcon.Dock = System.Windows.Forms.DockStyle.Left
        Me.picPhoneIcon.Image = My.Resources.Resources.phone_16
        Me.picPhoneIcon.Location = New System.Drawing.Point(16, 0)
        Me.picPhoneIcon.Name = "picPhoneIcon"
        Me.picPhoneIcon.Padding = New System.Windows.Forms.Padding(0, 0, 4, 0)
        Me.picPhoneIcon.Size = New System.Drawing.Size(22, 34)
        Me.picPhoneIcon.TabIndex = 0
        '
        'pnlDivider
        '
        Me.pnlDivider.BackColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.pnlDivider.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlDivider.Location = New System.Drawing.Point(0, 227)
        Me.pnlDivider.Name = "pnlDivider"
        Me.pnlDivider.Size = New System.Drawing.Size(300, 1)
        Me.pnlDivider.TabIndex = 3
        '
        'pnlNameArea
        '
        Me.pnlNameArea.BackColor = System.Drawing.Color.White
        Me.pnlNameArea.Controls.Add(Me.lblUserTitle)
        Me.pnlNameArea.Controls.Add(Me.lblGroupname)
        Me.pnlNameArea.Controls.Add(Me.lblDisplayName)
        Me.pnlNameArea.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlNameArea.Location = New System.Drawing.Point(0, 175)
        Me.pnlNameArea.Name = "pnlNameArea"
        Me.pnlNameArea.Size = New System.Drawing.Size(300, 52)
        Me.pnlNameArea.TabIndex = 1
        '
        'lblUserTitle
        '
        Me.lblUserTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblUserTitle.Location = New System.Drawing.Point(0, 52)
        Me.lblUserTitle.Name = "lblUserTitle"
        Me.lblUserTitle.Size = New System.Drawing.Size(300, 0)
        Me.lblUserTitle.TabIndex = 2
        Me.lblUserTitle.Visible = False
        '
        'lblGroupname
        '
        Me.lblGroupname.AutoEllipsis = True
        Me.lblGroupname.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblGroupname.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGroupname.ForeColor = System.Drawing.Color.FromArgb(CType(CType(99, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(241, Byte), Integer))
        Me.lblGroupname.Location = New System.Drawing.Point(0, 30)
        Me.lblGroupname.Name = "lblGroupname"
        Me.lblGroupname.Size = New System.Drawing.Size(300, 22)
        Me.lblGroupname.TabIndex = 1
        Me.lblGroupname.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblDisplayName
        '
        Me.lblDisplayName.AutoEllipsis = True
        Me.lblDisplayName.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblDisplayName.Font = New System.Drawing.Font("Segoe UI Light", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblDisplayName.ForeColor = System.Drawing.Color.FromArgb(CType(CType(17, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(39, Byte), Integer))
        Me.lblDisplayName.Location = New System.Drawing.Point(0, 0)
        Me.lblDisplayName.Name = "lblDisplayName"
        Me.lblDisplayName.Size = New System.Drawing.Size(300, 30)
        Me.lblDisplayName.TabIndex = 0
        Me.lblDisplayName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlPhotoArea
        '
        Me.pnlPhotoArea.BackColor = System.Drawing.Color.White
        Me.pnlPhotoArea.Controls.Add(Me.PnlPhoto)
        Me.pnlPhotoArea.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlPhotoArea.Location = New System.Drawing.Point(0, 0)
        Me.pnlPhotoArea.Name = "pnlPhotoArea"
        Me.pnlPhotoArea.Size = New System.Drawing.Size(300, 175)
        Me.pnlPhotoArea.TabIndex = 0
        '
        'PnlPhoto
        '
        Me.PnlPhoto.BackColor = System.Drawing.Color.White
        Me.PnlPhoto.Controls.Add(Me.lblPhoto)
        Me.PnlPhoto.Location = New System.Drawing.Point(80, 17)
        Me.PnlPhoto.Name = "PnlPhoto"
        Me.PnlPhoto.Size = New System.Drawing.Size(140, 140)
        Me.PnlPhoto.TabIndex = 0
        '
        'lblPhoto
        '
        Me.lblPhoto.BackColor = System.Drawing.Color.Transparent
        Me.lblPhoto.Location = New System.Drawing.Point(10, 10)
        Me.lblPhoto.Margin = New System.Windows.Forms.Padding(1, 0, 1, 0)
        Me.lblPhoto.Name = "lblPhoto"
        Me.lblPhoto.Size = New System.Drawing.Size(120, 120)
        Me.lblPhoto.TabIndex = 0
        '
        'pnlVersionArea
        '
        Me.pnlVersionArea.BackColor = System.Drawing.Color.White
        Me.pnlVersionArea.Controls.Add(Me.lblVersionInfo)
        Me.pnlVersionArea.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlVersionArea.Location = New System.Drawing.Point(0, 523)
        Me.pnlVersionArea.Name = "pnlVersionArea"
        Me.pnlVersionArea.Size = New System.Drawing.Size(300, 44)
        Me.pnlVersionArea.TabIndex = 5
        '
        'lblVersionInfo
        '
        Me.lblVersionInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblVersionInfo.Font = New System.Drawing.Font("Segoe UI", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersionInfo.ForeColor = System.Drawing.Color.FromArgb(CType(CType(156, Byte), Integer), CType(CType(163, Byte), Integer), CType(CType(175, Byte), Integer))
        Me.lblVersionInfo.Location = New System.Drawing.Point(0, 0)
        Me.lblVersionInfo.Name = "lblVersionInfo"
        Me.lblVersionInfo.Size = New System.Drawing.Size(300, 44)
        Me.lblVersionInfo.TabIndex = 0
        Me.lblVersionInfo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PnlStatusHistory
        '
        Me.PnlStatusHistory.BackColor = System.Drawing.Color.FromArgb(CType(CType(241, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(249, Byte), Integer))
        Me.PnlStatusHistory.Controls.Add(Me.pnlStatusCard)
        Me.PnlStatusHistory.Controls.Add(Me.pnlStatusHeader)
        Me.PnlStatusHistory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlStatusHistory.Location = New System.Drawing.Point(0, 0)
        Me.PnlStatusHistory.MinimumSize = New System.Drawing.Size(400, 400)
        Me.PnlStatusHistory.Name = "PnlStatusHistory"
        Me.PnlStatusHistory.Padding = New System.Windows.Forms.Padding(12, 0, 12, 12)
        Me.PnlStatusHistory.Size = New System.Drawing.Size(584, 567)
        Me.PnlStatusHistory.TabIndex = 1
        '
        'pnlStatusCard
        '
        Me.pnlStatusCard.BackColor = System.Drawing.Color.White
        Me.pnlStatusCard.BorderColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.pnlStatusCard.BorderWidth = 1.0!
        Me.pnlStatusCard.Controls.Add(Me.lblLoading)
        Me.pnlStatusCard.Controls.Add(Me.lblDateHeader)
        Me.pnlStatusCard.Controls.Add(Me.pnlStatusScroll)
        Me.pnlStatusCard.Controls.Add(Me.TabStatusHistory)
        Me.pnlStatusCard.Controls.Add(Me.pnlDropdownRow)
        Me.pnlStatusCard.CornerRadius = 8
        Me.pnlStatusCard.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlStatusCard.Location = New System.Drawing.Point(12, 52)
        Me.pnlStatusCard.Name = "pnlStatusCard"
        Me.pnlStatusCard.Padding = New System.Windows.Forms.Padding(4)
        Me.pnlStatusCard.Size = New System.Drawing.Size(560, 503)
        Me.pnlStatusCard.TabIndex = 13
        '
        'lblLoading
        '
        Me.lblLoading.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLoading.AutoSize = True
        Me.lblLoading.BackColor = System.Drawing.Color.WhiteSmoke
        Me.lblLoading.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLoading.Location = New System.Drawing.Point(4, 575)
        Me.lblLoading.Name = "lblLoading"
        Me.lblLoading.Size = New System.Drawing.Size(95, 28)
        Me.lblLoading.TabIndex = 76
        Me.lblLoading.Text = "Loading..."
        Me.lblLoading.Visible = False
        '
        'lblDateHeader
        '
        Me.lblDateHeader.Location = New System.Drawing.Point(4, 75)
        Me.lblDateHeader.Name = "lblDateHeader"
        Me.lblDateHeader.Size = New System.Drawing.Size(100, 22)
        Me.lblDateHeader.TabIndex = 9
        Me.lblDateHeader.Text = "Date Header"
        Me.lblDateHeader.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblDateHeader.Visible = False
        '
        'pnlStatusScroll
        '
        Me.pnlStatusScroll.AutoScroll = True
        Me.pnlStatusScroll.BackColor = System.Drawing.Color.White
        Me.pnlStatusScroll.Controls.Add(Me.dgvStatusHistory)
        Me.pnlStatusScroll.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlStatusScroll.Location = New System.Drawing.Point(4, 44)
        Me.pnlStatusScroll.Name = "pnlStatusScroll"
        Me.pnlStatusScroll.Size = New System.Drawing.Size(552, 455)
        Me.pnlStatusScroll.TabIndex = 14
        '
        'dgvStatusHistory
        '
        Me.dgvStatusHistory.AllowUserToAddRows = False
        Me.dgvStatusHistory.AllowUserToDeleteRows = False
        Me.dgvStatusHistory.AllowUserToResizeRows = False
        Me.dgvStatusHistory.BackgroundColor = System.Drawing.Color.White
        Me.dgvStatusHistory.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvStatusHistory.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvStatusHistory.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvStatusHistory.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.StatusDate, Me.StatusTime, Me.UserStatus, Me.StatusDuration})
        Me.dgvStatusHistory.GridColor = System.Drawing.Color.White
        Me.dgvStatusHistory.Location = New System.Drawing.Point(0, 0)
        Me.dgvStatusHistory.MultiSelect = False
        Me.dgvStatusHistory.Name = "dgvStatusHistory"
        Me.dgvStatusHistory.ReadOnly = True
        Me.dgvStatusHistory.RowHeadersVisible = False
        Me.dgvStatusHistory.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.dgvStatusHistory.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvStatusHistory.Size = New System.Drawing.Size(556, 447)
        Me.dgvStatusHistory.TabIndex = 5
        '
        'StatusDate
        '
        Me.StatusDate.HeaderText = "DATE"
        Me.StatusDate.Name = "StatusDate"
        Me.StatusDate.ReadOnly = True
        Me.StatusDate.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.StatusDate.Width = 80
        '
        'StatusTime
        '
        Me.StatusTime.HeaderText = "TIME RANGE"
        Me.StatusTime.Name = "StatusTime"
        Me.StatusTime.ReadOnly = True
        Me.StatusTime.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.StatusTime.Width = 165
        '
        'UserStatus
        '
        Me.UserStatus.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.UserStatus.HeaderText = "STATUS"
        Me.UserStatus.Name = "UserStatus"
        Me.UserStatus.ReadOnly = True
        Me.UserStatus.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.UserStatus.Width = 110
        '
        'StatusDuration
        '
        Me.StatusDuration.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.StatusDuration.HeaderText = "DURATION"
        Me.StatusDuration.Name = "StatusDuration"
        Me.StatusDuration.ReadOnly = True
        Me.StatusDuration.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'TabStatusHistory
        '
        Me.TabStatusHistory.Location = New System.Drawing.Point(-5, -5)
        Me.TabStatusHistory.Name = "TabStatusHistory"
        Me.TabStatusHistory.SelectedIndex = 0
        Me.TabStatusHistory.Size = New System.Drawing.Size(1, 1)
        Me.TabStatusHistory.TabIndex = 6
        Me.TabStatusHistory.Visible = False
        '
        'pnlDropdownRow
        '
        Me.pnlDropdownRow.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(249, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.pnlDropdownRow.Controls.Add(Me.cboStatus)
        Me.pnlDropdownRow.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlDropdownRow.Location = New System.Drawing.Point(4, 4)
        Me.pnlDropdownRow.Name = "pnlDropdownRow"
        Me.pnlDropdownRow.Size = New System.Drawing.Size(552, 40)
        Me.pnlDropdownRow.TabIndex = 12
        '
        'cboStatus
        '
        Me.cboStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboStatus.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(249, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.cboStatus.ComboBoxEnabled = True
        Me.cboStatus.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboStatus.FlatBackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(249, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.cboStatus.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboStatus.HideBottomBorder = False
        Me.cboStatus.Location = New System.Drawing.Point(406, 2)
        Me.cboStatus.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cboStatus.Name = "cboStatus"
        Me.cboStatus.Size = New System.Drawing.Size(140, 37)
        Me.cboStatus.TabIndex = 8
        '
        'pnlStatusHeader
        '
        Me.pnlStatusHeader.BackColor = System.Drawing.Color.FromArgb(CType(CType(241, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(249, Byte), Integer))
        Me.pnlStatusHeader.Controls.Add(Me.pnlCustomTabs)
        Me.pnlStatusHeader.Controls.Add(Me.lblStatusHistory)
        Me.pnlStatusHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlStatusHeader.Location = New System.Drawing.Point(12, 0)
        Me.pnlStatusHeader.Name = "pnlStatusHeader"
        Me.pnlStatusHeader.Size = New System.Drawing.Size(560, 52)
        Me.pnlStatusHeader.TabIndex = 10
        '
        'pnlCustomTabs
        '
        Me.pnlCustomTabs.BackColor = System.Drawing.Color.FromArgb(CType(CType(241, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(249, Byte), Integer))
        Me.pnlCustomTabs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlCustomTabs.Location = New System.Drawing.Point(180, 0)
        Me.pnlCustomTabs.Name = "pnlCustomTabs"
        Me.pnlCustomTabs.Size = New System.Drawing.Size(380, 52)
        Me.pnlCustomTabs.TabIndex = 11
        Me.pnlCustomTabs.Visible = False
        '
        'lblStatusHistory
        '
        Me.lblStatusHistory.AutoEllipsis = True
        Me.lblStatusHistory.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblStatusHistory.Font = New System.Drawing.Font("Segoe UI Light", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblStatusHistory.ForeColor = System.Drawing.Color.FromArgb(CType(CType(17, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(39, Byte), Integer))
        Me.lblStatusHistory.Location = New System.Drawing.Point(0, 0)
        Me.lblStatusHistory.Name = "lblStatusHistory"
        Me.lblStatusHistory.Size = New System.Drawing.Size(180, 52)
        Me.lblStatusHistory.TabIndex = 3
        Me.lblStatusHistory.Text = "Status History"
        Me.lblStatusHistory.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlUserInfo
        '
        Me.pnlUserInfo.Location = New System.Drawing.Point(0, 0)
        Me.pnlUserInfo.Name = "pnlUserInfo"
        Me.pnlUserInfo.Size = New System.Drawing.Size(200, 100)
        Me.pnlUserInfo.TabIndex = 0
        '
        'pnlInfoArea
        '
        Me.pnlInfoArea.Location = New System.Drawing.Point(0, 0)
        Me.pnlInfoArea.Name = "pnlInfoArea"
        Me.pnlInfoArea.Size = New System.Drawing.Size(200, 100)
        Me.pnlInfoArea.TabIndex = 0
        '
        'pnlTwoCol
        '
        Me.pnlTwoCol.Location = New System.Drawing.Point(0, 0)
        Me.pnlTwoCol.Name = "pnlTwoCol"
        Me.pnlTwoCol.Size = New System.Drawing.Size(200, 100)
        Me.pnlTwoCol.TabIndex = 0
        '
        'pnlLeftCol
        '
        Me.pnlLeftCol.Location = New System.Drawing.Point(0, 0)
        Me.pnlLeftCol.Name = "pnlLeftCol"
        Me.pnlLeftCol.Size = New System.Drawing.Size(200, 100)
        Me.pnlLeftCol.TabIndex = 0
        '
        'pnlRightCol
        '
        Me.pnlRightCol.Location = New System.Drawing.Point(0, 0)
        Me.pnlRightCol.Name = "pnlRightCol"
        Me.pnlRightCol.Size = New System.Drawing.Size(200, 100)
        Me.pnlRightCol.TabIndex = 0
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "network1-16.png")
        Me.ImageList1.Images.SetKeyName(1, "network2-16.png")
        Me.ImageList1.Images.SetKeyName(2, "network3-16.png")
        Me.ImageList1.Images.SetKeyName(3, "network4-16.png")
        Me.ImageList1.Images.SetKeyName(4, "network5-16.png")
        Me.ImageList1.Images.SetKeyName(5, "network6-16.png")
        Me.ImageList1.Images.SetKeyName(6, "network7-16.png")
        Me.ImageList1.Images.SetKeyName(7, "network8-16.png")
        Me.ImageList1.Images.SetKeyName(8, "network9-16.png")
        Me.ImageList1.Images.SetKeyName(9, "network10-16.png")
        Me.ImageList1.Images.SetKeyName(10, "network11-16.png")
        Me.ImageList1.Images.SetKeyName(11, "network12-16.png")
        Me.ImageList1.Images.SetKeyName(12, "network13-16.png")
        Me.ImageList1.Images.SetKeyName(13, "network14-16.png")
        Me.ImageList1.Images.SetKeyName(14, "network15-16.png")
        Me.ImageList1.Images.SetKeyName(15, "network16-16.png")
        Me.ImageList1.Images.SetKeyName(16, "network17-16.png")
        '
        'mnuDevice
        '
        Me.mnuDevice.BackColor = System.Drawing.Color.White
        Me.mnuDevice.DropShadowEnabled = False
        Me.mnuDevice.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuDevice.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuClearToken})
        Me.mnuDevice.Name = "mnuGroupChat"
        Me.mnuDevice.ShowImageMargin = False
        Me.mnuDevice.Size = New System.Drawing.Size(179, 34)
        '
        'mnuClearToken
        '
        Me.mnuClearToken.BackColor = System.Drawing.Color.White
        Me.mnuClearToken.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.mnuClearToken.ForeColor = System.Drawing.Color.Black
        Me.mnuClearToken.Name = "mnuClearToken"
        Me.mnuClearToken.Size = New System.Drawing.Size(178, 30)
        Me.mnuClearToken.Text = "Clear Signed In"
        '
        'ToolTipTimer
        '
        Me.ToolTipTimer.Interval = 1000
        '
        'UserProperties
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(892, 600)
        Me.Controls.Add(Me.PnlCenter)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.MinimumSize = New System.Drawing.Size(800, 500)
        Me.Name = "UserProperties"
        Me.Padding = New System.Windows.Forms.Padding(2, 0, 2, 2)
        Me.Text = "User Properties - PrivoRio"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.PnlCenter, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.PnlCenter.ResumeLayout(False)
        Me.splitUser.Panel1.ResumeLayout(False)
        Me.splitUser.Panel2.ResumeLayout(False)
        CType(Me.splitUser, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitUser.ResumeLayout(False)
        Me.pnlLeft.ResumeLayout(False)
        Me.pnlContactRows.ResumeLayout(False)
        Me.pnlDeviceRow.ResumeLayout(False)
        Me.pnlMsgRow.ResumeLayout(False)
        Me.pnlPersonalMessage.ResumeLayout(False)
        Me.pnlPersonalMessage.PerformLayout()
        Me.pnlEmailRow.ResumeLayout(False)
        Me.pnlPhoneRow.ResumeLayout(False)
        Me.pnlNameArea.ResumeLayout(False)
        Me.pnlPhotoArea.ResumeLayout(False)
        Me.PnlPhoto.ResumeLayout(False)
        Me.pnlVersionArea.ResumeLayout(False)
        Me.PnlStatusHistory.ResumeLayout(False)
        Me.pnlStatusCard.ResumeLayout(False)
        Me.pnlStatusCard.PerformLayout()
        Me.pnlStatusScroll.ResumeLayout(False)
        CType(Me.dgvStatusHistory, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlDropdownRow.ResumeLayout(False)
        Me.pnlStatusHeader.ResumeLayout(False)
        Me.mnuDevice.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
