<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCustomGroupsNew
    Inherits PrivoRio.CustomGroupMaster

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCustomGroupsNew))
        Me.lblGroupName = New System.Windows.Forms.Label()
        Me.imgCusGroup = New System.Windows.Forms.ImageList(Me.components)
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.pnlNameTop = New System.Windows.Forms.Panel()
        Me.txtCusGroup = New OM.Common.FlatRoundedTextBox()
        Me.pnlPhotoTop = New System.Windows.Forms.Panel()
        Me.lblChangePhoto = New System.Windows.Forms.Label()
        Me.lblClearPhoto = New OM.Common.RoundedLabel()
        Me.lbldispPhoto = New System.Windows.Forms.Label()
        Me.pctPhoto = New System.Windows.Forms.PictureBox()
        Me.mnuSetAdmin = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuAdmin = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuremoveadmin = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlCenter = New PrivoRio.PanelEx()
        Me.lblUsersCount = New OM.Common.RoundedLabel()
        Me.pnlSelectedUsers = New OM.Common.RoundedPanel()
        Me.SearchUserBox = New OM.Common.UserSelectionTextBox()
        Me.lblSelectedUsers = New System.Windows.Forms.Label()
        Me.pnlBottom = New PrivoRio.PanelEx()
        Me.tplButtons = New System.Windows.Forms.TableLayoutPanel()
        Me.lblSaveSettings = New OM.Common.RoundedLabel()
        Me.lblCancelSettings = New OM.Common.RoundedLabel()
        Me.picLoad = New System.Windows.Forms.PictureBox()
        Me.pnlSettings = New System.Windows.Forms.Panel()
        Me.chkLeaveRoom = New System.Windows.Forms.CheckBox()
        Me.chkAdminOnlyChat = New System.Windows.Forms.CheckBox()
        Me.ofdPhoto = New System.Windows.Forms.OpenFileDialog()
        Me.pnlTitlebar.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.pnlNameTop.SuspendLayout()
        Me.pnlPhotoTop.SuspendLayout()
        CType(Me.pctPhoto, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuSetAdmin.SuspendLayout()
        Me.pnlCenter.SuspendLayout()
        Me.pnlSelectedUsers.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.tplButtons.SuspendLayout()
        CType(Me.picLoad, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSettings.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI Semibold", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(40, 0)
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblTitle.Size = New System.Drawing.Size(549, 40)
        Me.lblTitle.Text = "Create Chat Room"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(589, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.lblMin.Size = New System.Drawing.Size(0, 40)
        Me.lblMin.Visible = False
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(589, 0)
        Me.lblMax.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.lblMax.Size = New System.Drawing.Size(0, 40)
        Me.lblMax.Visible = False
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.cgc
        Me.lblOMicon.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblOMicon.Size = New System.Drawing.Size(40, 40)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(589, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.lblClose.Size = New System.Drawing.Size(39, 40)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(3, 0)
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(3)
        Me.pnlTitlebar.Size = New System.Drawing.Size(628, 40)
        '
        'lblGroupName
        '
        Me.lblGroupName.AutoEllipsis = True
        Me.lblGroupName.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGroupName.ForeColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(81, Byte), Integer))
        Me.lblGroupName.Location = New System.Drawing.Point(15, 28)
        Me.lblGroupName.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblGroupName.Name = "lblGroupName"
        Me.lblGroupName.Size = New System.Drawing.Size(300, 34)
        Me.lblGroupName.TabIndex = 1
        Me.lblGroupName.Text = "Chat Room Name"
        '
        'imgCusGroup
        '
        Me.imgCusGroup.ImageStream = CType(resources.GetObject("imgCusGroup.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgCusGroup.TransparentColor = System.Drawing.Color.White
        Me.imgCusGroup.Images.SetKeyName(0, "idle.png")
        Me.imgCusGroup.Images.SetKeyName(1, "offline.png")
        Me.imgCusGroup.Images.SetKeyName(2, "online.png")
        Me.imgCusGroup.Images.SetKeyName(3, "group.png")
        Me.imgCusGroup.Images.SetKeyName(4, "mobile.png")
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.White
        Me.pnlTop.Controls.Add(Me.pnlNameTop)
        Me.pnlTop.Controls.Add(Me.pnlPhotoTop)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(3, 40)
        Me.pnlTop.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Padding = New System.Windows.Forms.Padding(24, 6, 24, 6)
        Me.pnlTop.Size = New System.Drawing.Size(628, 191)
        Me.pnlTop.TabIndex = 1
        '
        'pnlNameTop
        '
        Me.pnlNameTop.BackColor = System.Drawing.Color.White
        Me.pnlNameTop.Controls.Add(Me.txtCusGroup)
        Me.pnlNameTop.Controls.Add(Me.lblGroupName)
        Me.pnlNameTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlNameTop.Location = New System.Drawing.Point(219, 6)
        Me.pnlNameTop.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlNameTop.Name = "pnlNameTop"
        Me.pnlNameTop.Padding = New System.Windows.Forms.Padding(12, 8, 12, 8)
        Me.pnlNameTop.Size = New System.Drawing.Size(385, 179)
        Me.pnlNameTop.TabIndex = 1
        '
        'txtCusGroup
        '
        Me.txtCusGroup.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(246, Byte), Integer))
        Me.txtCusGroup.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtCusGroup.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCusGroup.Location = New System.Drawing.Point(15, 74)
        Me.txtCusGroup.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.txtCusGroup.Name = "txtCusGroup"
        Me.txtCusGroup.ReadOnly = False
        Me.txtCusGroup.ShowCloseIcon = False
        Me.txtCusGroup.ShowSearchIcon = False
        Me.txtCusGroup.Size = New System.Drawing.Size(356, 49)
        Me.txtCusGroup.TabIndex = 0
        Me.txtCusGroup.WaterMarkText = ""
        '
        'pnlPhotoTop
        '
        Me.pnlPhotoTop.BackColor = System.Drawing.Color.White
        Me.pnlPhotoTop.Controls.Add(Me.lblChangePhoto)
        Me.pnlPhotoTop.Controls.Add(Me.lblClearPhoto)
        Me.pnlPhotoTop.Controls.Add(Me.lbldispPhoto)
        Me.pnlPhotoTop.Controls.Add(Me.pctPhoto)
        Me.pnlPhotoTop.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlPhotoTop.Location = New System.Drawing.Point(24, 6)
        Me.pnlPhotoTop.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlPhotoTop.Name = "pnlPhotoTop"
        Me.pnlPhotoTop.Size = New System.Drawing.Size(195, 179)
        Me.pnlPhotoTop.TabIndex = 0
        '
        'lblChangePhoto
        '
        Me.lblChangePhoto.BackColor = System.Drawing.Color.Transparent
        Me.lblChangePhoto.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblChangePhoto.Location = New System.Drawing.Point(75, 65)
        Me.lblChangePhoto.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblChangePhoto.Name = "lblChangePhoto"
        Me.lblChangePhoto.Size = New System.Drawing.Size(48, 49)
        Me.lblChangePhoto.TabIndex = 17
        '
        'lblClearPhoto
        '
        Me.lblClearPhoto.BackColor = System.Drawing.Color.Transparent
        Me.lblClearPhoto.BorderColor = System.Drawing.Color.Transparent
        Me.lblClearPhoto.BorderWidth = 0.0!
        Me.lblClearPhoto.CornerRadius = 5
        Me.lblClearPhoto.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblClearPhoto.FillColor = System.Drawing.Color.Transparent
        Me.lblClearPhoto.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblClearPhoto.ForeColor = System.Drawing.Color.White
        Me.lblClearPhoto.Image = My.Resources.Resources.photo2
        Me.lblClearPhoto.Location = New System.Drawing.Point(141, 132)
        Me.lblClearPhoto.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblClearPhoto.Name = "lblClearPhoto"
        Me.lblClearPhoto.Size = New System.Drawing.Size(30, 31)
        Me.lblClearPhoto.TabIndex = 18
        '
        'lbldispPhoto
        '
        Me.lbldispPhoto.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.lbldispPhoto.ForeColor = System.Drawing.Color.FromArgb(CType(CType(95, Byte), Integer), CType(CType(94, Byte), Integer), CType(CType(94, Byte), Integer))
        Me.lbldispPhoto.Location = New System.Drawing.Point(0, 0)
        Me.lbldispPhoto.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lbldispPhoto.Name = "lbldispPhoto"
        Me.lbldispPhoto.Size = New System.Drawing.Size(0, 0)
        Me.lbldispPhoto.TabIndex = 16
        Me.lbldispPhoto.Visible = False
        '
        'pctPhoto
        '
        Me.pctPhoto.BackColor = System.Drawing.Color.FromArgb(CType(CType(245, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.pctPhoto.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pctPhoto.Location = New System.Drawing.Point(30, 18)
        Me.pctPhoto.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pctPhoto.Name = "pctPhoto"
        Me.pctPhoto.Size = New System.Drawing.Size(138, 142)
        Me.pctPhoto.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pctPhoto.TabIndex = 15
        Me.pctPhoto.TabStop = False
        '
        'mnuSetAdmin
        '
        Me.mnuSetAdmin.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuSetAdmin.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAdmin, Me.mnuremoveadmin})
        Me.mnuSetAdmin.Name = "mnuSetAdmin"
        Me.mnuSetAdmin.Size = New System.Drawing.Size(246, 64)
        '
        'mnuAdmin
        '
        Me.mnuAdmin.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuAdmin.Name = "mnuAdmin"
        Me.mnuAdmin.Size = New System.Drawing.Size(245, 30)
        Me.mnuAdmin.Text = "Set Admin Role"
        '
        'mnuremoveadmin
        '
        Me.mnuremoveadmin.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuremoveadmin.Name = "mnuremoveadmin"
        Me.mnuremoveadmin.Size = New System.Drawing.Size(245, 30)
        Me.mnuremoveadmin.Text = "Remove Admin Role"
        '
        'pnlCenter
        '
        Me.pnlCenter.BackColor = System.Drawing.Color.White
        Me.pnlCenter.Controls.Add(Me.lblUsersCount)
        Me.pnlCenter.Controls.Add(Me.pnlSelectedUsers)
        Me.pnlCenter.Controls.Add(Me.lblSelectedUsers)
        Me.pnlCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlCenter.Location = New System.Drawing.Point(3, 231)
        Me.pnlCenter.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlCenter.Name = "pnlCenter"
        Me.pnlCenter.Padding = New System.Windows.Forms.Padding(24, 12, 24, 12)
        Me.pnlCenter.Size = New System.Drawing.Size(628, 354)
        Me.pnlCenter.TabIndex = 1
        '
        'lblUsersCount
        '
        Me.lblUsersCount.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblUsersCount.BackColor = System.Drawing.Color.Transparent
        Me.lblUsersCount.BorderColor = System.Drawing.Color.Transparent
        Me.lblUsersCount.BorderWidth = 0.0!
        Me.lblUsersCount.CornerRadius = 5
        Me.lblUsersCount.FillColor = System.Drawing.Color.FromArgb(CType(CType(237, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(249, Byte), Integer))
        Me.lblUsersCount.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUsersCount.ForeColor = System.Drawing.Color.FromArgb(CType(CType(75, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(99, Byte), Integer))
        Me.lblUsersCount.Image = Nothing
        Me.lblUsersCount.Location = New System.Drawing.Point(538, 20)
        Me.lblUsersCount.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblUsersCount.Name = "lblUsersCount"
        Me.lblUsersCount.Size = New System.Drawing.Size(66, 37)
        Me.lblUsersCount.TabIndex = 4
        Me.lblUsersCount.Text = "(0)"
        Me.lblUsersCount.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlSelectedUsers
        '
        Me.pnlSelectedUsers.BackColor = System.Drawing.Color.White
        Me.pnlSelectedUsers.BorderColor = System.Drawing.Color.LightGray
        Me.pnlSelectedUsers.BorderWidth = 1.0!
        Me.pnlSelectedUsers.Controls.Add(Me.SearchUserBox)
        Me.pnlSelectedUsers.CornerRadius = 5
        Me.pnlSelectedUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlSelectedUsers.Location = New System.Drawing.Point(24, 64)
        Me.pnlSelectedUsers.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlSelectedUsers.Name = "pnlSelectedUsers"
        Me.pnlSelectedUsers.Padding = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.pnlSelectedUsers.Size = New System.Drawing.Size(580, 278)
        Me.pnlSelectedUsers.TabIndex = 3
        '
        'SearchUserBox
        '
        Me.SearchUserBox.BackColor = System.Drawing.Color.White
        Me.SearchUserBox.CustomGroup = False
        Me.SearchUserBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SearchUserBox.IsIncludeChatRoom = False
        Me.SearchUserBox.Location = New System.Drawing.Point(3, 6)
        Me.SearchUserBox.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.SearchUserBox.Name = "SearchUserBox"
        Me.SearchUserBox.ParentControl = Me
        Me.SearchUserBox.ParentHeightIncreaseControl = Nothing
        Me.SearchUserBox.ParentXLocation = CType(0, Short)
        Me.SearchUserBox.Size = New System.Drawing.Size(574, 266)
        Me.SearchUserBox.TabIndex = 1
        Me.SearchUserBox.WaterMarkText = "Search by name..."
        '
        'lblSelectedUsers
        '
        Me.lblSelectedUsers.AutoEllipsis = True
        Me.lblSelectedUsers.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblSelectedUsers.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSelectedUsers.ForeColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(81, Byte), Integer))
        Me.lblSelectedUsers.Location = New System.Drawing.Point(24, 12)
        Me.lblSelectedUsers.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSelectedUsers.Name = "lblSelectedUsers"
        Me.lblSelectedUsers.Padding = New System.Windows.Forms.Padding(6, 9, 0, 9)
        Me.lblSelectedUsers.Size = New System.Drawing.Size(580, 52)
        Me.lblSelectedUsers.TabIndex = 2
        Me.lblSelectedUsers.Text = "Add Users"
        '
        'pnlBottom
        '
        Me.pnlBottom.BackColor = System.Drawing.Color.White
        Me.pnlBottom.Controls.Add(Me.tplButtons)
        Me.pnlBottom.Controls.Add(Me.pnlSettings)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(3, 585)
        Me.pnlBottom.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Padding = New System.Windows.Forms.Padding(24, 6, 24, 18)
        Me.pnlBottom.Size = New System.Drawing.Size(628, 169)
        Me.pnlBottom.TabIndex = 0
        '
        'tplButtons
        '
        Me.tplButtons.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tplButtons.AutoSize = True
        Me.tplButtons.ColumnCount = 3
        Me.tplButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tplButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize))
        Me.tplButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize))
        Me.tplButtons.Controls.Add(Me.lblSaveSettings, 1, 0)
        Me.tplButtons.Controls.Add(Me.lblCancelSettings, 2, 0)
        Me.tplButtons.Controls.Add(Me.picLoad, 0, 0)
        Me.tplButtons.Location = New System.Drawing.Point(342, 102)
        Me.tplButtons.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.tplButtons.Name = "tplButtons"
        Me.tplButtons.RowCount = 1
        Me.tplButtons.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.tplButtons.Size = New System.Drawing.Size(258, 40)
        Me.tplButtons.TabIndex = 57
        '
        'lblSaveSettings
        '
        Me.lblSaveSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSaveSettings.AutoSize = True
        Me.lblSaveSettings.BackColor = System.Drawing.Color.Transparent
        Me.lblSaveSettings.BorderColor = System.Drawing.Color.Transparent
        Me.lblSaveSettings.BorderWidth = 0.0!
        Me.lblSaveSettings.CornerRadius = 5
        Me.lblSaveSettings.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSaveSettings.FillColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lblSaveSettings.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSaveSettings.ForeColor = System.Drawing.Color.White
        Me.lblSaveSettings.Image = Nothing
        Me.lblSaveSettings.Location = New System.Drawing.Point(44, 3)
        Me.lblSaveSettings.Margin = New System.Windows.Forms.Padding(6, 0, 5, 0)
        Me.lblSaveSettings.MaximumSize = New System.Drawing.Size(90, 37)
        Me.lblSaveSettings.MinimumSize = New System.Drawing.Size(90, 37)
        Me.lblSaveSettings.Name = "lblSaveSettings"
        Me.lblSaveSettings.Padding = New System.Windows.Forms.Padding(9, 0, 9, 0)
        Me.lblSaveSettings.Size = New System.Drawing.Size(90, 37)
        Me.lblSaveSettings.TabIndex = 1
        Me.lblSaveSettings.Text = "Save"
        Me.lblSaveSettings.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCancelSettings
        '
        Me.lblCancelSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCancelSettings.AutoSize = True
        Me.lblCancelSettings.BackColor = System.Drawing.Color.Transparent
        Me.lblCancelSettings.BorderColor = System.Drawing.Color.Transparent
        Me.lblCancelSettings.BorderWidth = 0.0!
        Me.lblCancelSettings.CornerRadius = 5
        Me.lblCancelSettings.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCancelSettings.FillColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer))
        Me.lblCancelSettings.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCancelSettings.ForeColor = System.Drawing.Color.Black
        Me.lblCancelSettings.Image = Nothing
        Me.lblCancelSettings.Location = New System.Drawing.Point(147, 3)
        Me.lblCancelSettings.Margin = New System.Windows.Forms.Padding(5, 0, 6, 0)
        Me.lblCancelSettings.MaximumSize = New System.Drawing.Size(105, 37)
        Me.lblCancelSettings.MinimumSize = New System.Drawing.Size(105, 37)
        Me.lblCancelSettings.Name = "lblCancelSettings"
        Me.lblCancelSettings.Padding = New System.Windows.Forms.Padding(9, 0, 9, 0)
        Me.lblCancelSettings.Size = New System.Drawing.Size(105, 37)
        Me.lblCancelSettings.TabIndex = 0
        Me.lblCancelSettings.Text = "Cancel"
        Me.lblCancelSettings.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'picLoad
        '
        Me.picLoad.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.picLoad.Image = My.Resources.Resources.load_20
        Me.picLoad.Location = New System.Drawing.Point(4, 5)
        Me.picLoad.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.picLoad.Name = "picLoad"
        Me.picLoad.Size = New System.Drawing.Size(30, 30)
        Me.picLoad.TabIndex = 2
        Me.picLoad.TabStop = False
        Me.picLoad.Visible = False
        '
        'pnlSettings
        '
        Me.pnlSettings.Controls.Add(Me.chkLeaveRoom)
        Me.pnlSettings.Controls.Add(Me.chkAdminOnlyChat)
        Me.pnlSettings.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSettings.Location = New System.Drawing.Point(24, 6)
        Me.pnlSettings.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlSettings.Name = "pnlSettings"
        Me.pnlSettings.Size = New System.Drawing.Size(580, 86)
        Me.pnlSettings.TabIndex = 58
        '
        'chkLeaveRoom
        '
        Me.chkLeaveRoom.AutoSize = True
        Me.chkLeaveRoom.Checked = True
        Me.chkLeaveRoom.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkLeaveRoom.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLeaveRoom.ForeColor = System.Drawing.Color.Black
        Me.chkLeaveRoom.Location = New System.Drawing.Point(6, 49)
        Me.chkLeaveRoom.Name = "chkLeaveRoom"
        Me.chkLeaveRoom.Size = New System.Drawing.Size(244, 29)
        Me.chkLeaveRoom.TabIndex = 57
        Me.chkLeaveRoom.Text = "Allow users to leave room"
        Me.chkLeaveRoom.UseVisualStyleBackColor = True
        '
        'chkAdminOnlyChat
        '
        Me.chkAdminOnlyChat.AutoSize = True
        Me.chkAdminOnlyChat.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAdminOnlyChat.ForeColor = System.Drawing.Color.Black
        Me.chkAdminOnlyChat.Location = New System.Drawing.Point(6, 9)
        Me.chkAdminOnlyChat.Name = "chkAdminOnlyChat"
        Me.chkAdminOnlyChat.Size = New System.Drawing.Size(291, 29)
        Me.chkAdminOnlyChat.TabIndex = 56
        Me.chkAdminOnlyChat.Text = "Only Admin can send messages"
        Me.chkAdminOnlyChat.UseVisualStyleBackColor = True
        '
        'ofdPhoto
        '
        Me.ofdPhoto.FileName = "OpenFileDialog1"
        '
        'frmCustomGroupsNew
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(634, 757)
        Me.Controls.Add(Me.pnlCenter)
        Me.Controls.Add(Me.pnlTop)
        Me.Controls.Add(Me.pnlBottom)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(6)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCustomGroupsNew"
        Me.Padding = New System.Windows.Forms.Padding(3, 0, 3, 3)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Custom Groups"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlBottom, 0)
        Me.Controls.SetChildIndex(Me.pnlTop, 0)
        Me.Controls.SetChildIndex(Me.pnlCenter, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        Me.pnlNameTop.ResumeLayout(False)
        Me.pnlPhotoTop.ResumeLayout(False)
        CType(Me.pctPhoto, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuSetAdmin.ResumeLayout(False)
        Me.pnlCenter.ResumeLayout(False)
        Me.pnlSelectedUsers.ResumeLayout(False)
        Me.pnlBottom.ResumeLayout(False)
        Me.tplButtons.ResumeLayout(False)
        CType(Me.picLoad, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSettings.ResumeLayout(False)
        Me.pnlSettings.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblGroupName As System.Windows.Forms.Label
    Friend WithEvents txtCusGroup As OM.Common.FlatRoundedTextBox
    Friend WithEvents imgCusGroup As System.Windows.Forms.ImageList
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents pnlNameTop As System.Windows.Forms.Panel
    Friend WithEvents pnlPhotoTop As System.Windows.Forms.Panel
    Friend WithEvents lblCancelSettings As OM.Common.RoundedLabel
    Friend WithEvents mnuSetAdmin As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuAdmin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuremoveadmin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents picLoad As System.Windows.Forms.PictureBox
    Friend WithEvents lblSaveSettings As OM.Common.RoundedLabel
    Friend WithEvents pnlBottom As PrivoRio.PanelEx
    Friend WithEvents pnlCenter As PrivoRio.PanelEx
    Friend WithEvents SearchUserBox As OM.Common.UserSelectionTextBox
    Friend WithEvents lblSelectedUsers As System.Windows.Forms.Label
    Friend WithEvents pnlSelectedUsers As OM.Common.RoundedPanel
    Friend WithEvents lblUsersCount As OM.Common.RoundedLabel
    Friend WithEvents pctPhoto As System.Windows.Forms.PictureBox
    Friend WithEvents lblClearPhoto As OM.Common.RoundedLabel
    Friend WithEvents lblChangePhoto As System.Windows.Forms.Label
    Friend WithEvents lbldispPhoto As System.Windows.Forms.Label
    Friend WithEvents ofdPhoto As System.Windows.Forms.OpenFileDialog
    Friend WithEvents chkAdminOnlyChat As System.Windows.Forms.CheckBox
    Friend WithEvents tplButtons As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents pnlSettings As System.Windows.Forms.Panel
    Friend WithEvents chkLeaveRoom As System.Windows.Forms.CheckBox
End Class
