<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCustomGroups
    Inherits CustomGroupMaster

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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCustomGroups))
        Me.lblGroupName = New System.Windows.Forms.Label()
        Me.imgCusGroup = New System.Windows.Forms.ImageList(Me.components)
        Me.pnlCenter = New System.Windows.Forms.Panel()
        Me.pnlSettings = New System.Windows.Forms.Panel()
        Me.chkLeaveRoom = New System.Windows.Forms.CheckBox()
        Me.chkAdminOnlyChat = New System.Windows.Forms.CheckBox()
        Me.pnlAvailable = New OM.Common.RoundedPanel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtSearchAvailableUser = New OM.Common.FlatRoundedTextBox()
        Me.dgvGUsers = New System.Windows.Forms.DataGridView()
        Me.pnlSelected = New OM.Common.RoundedPanel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtSearchSelectedUser = New OM.Common.FlatRoundedTextBox()
        Me.dgvGroupusers = New System.Windows.Forms.DataGridView()
        Me.lblRemoveAllUsers = New OM.Common.RoundedLabel()
        Me.lblAddAllUsers = New OM.Common.RoundedLabel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblCancelSettings = New OM.Common.RoundedLabel()
        Me.lblSaveSettings = New OM.Common.RoundedLabel()
        Me.picLoad = New System.Windows.Forms.PictureBox()
        Me.lblRemove = New OM.Common.RoundedLabel()
        Me.lblAdd = New OM.Common.RoundedLabel()
        Me.pnlCenter1 = New System.Windows.Forms.Panel()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.pnlNameTop = New System.Windows.Forms.Panel()
        Me.txtCusGroup = New OM.Common.FlatRoundedTextBox()
        Me.pnlPhotoTop = New System.Windows.Forms.Panel()
        Me.pnlPhotoFrame = New OM.Common.RoundedPanel()
        Me.pctPhoto = New System.Windows.Forms.PictureBox()
        Me.lblClearPhoto = New OM.Common.RoundedLabel()
        Me.lblChangePhoto = New OM.Common.RoundedLabel()
        Me.lbldispPhoto = New System.Windows.Forms.Label()
        Me.mnuSetAdmin = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuAdmin = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuremoveadmin = New System.Windows.Forms.ToolStripMenuItem()
        Me.ofdPhoto = New System.Windows.Forms.OpenFileDialog()
        Me.pnlTitlebar.SuspendLayout()
        Me.pnlCenter.SuspendLayout()
        Me.pnlSettings.SuspendLayout()
        Me.pnlAvailable.SuspendLayout()
        CType(Me.dgvGUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSelected.SuspendLayout()
        CType(Me.dgvGroupusers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.picLoad, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlCenter1.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.pnlNameTop.SuspendLayout()
        Me.pnlPhotoTop.SuspendLayout()
        Me.pnlPhotoFrame.SuspendLayout()
        CType(Me.pctPhoto, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuSetAdmin.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = CType(Me, OM.Plugin.frmBorder)
        Me.lblTitle.Size = New System.Drawing.Size(208, 25)
        Me.lblTitle.Text = "Groups - PrivoRio"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(268, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblMin.Size = New System.Drawing.Size(38, 25)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(306, 0)
        Me.lblMax.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblMax.Size = New System.Drawing.Size(38, 25)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.cgc
        Me.lblOMicon.Size = New System.Drawing.Size(60, 25)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(344, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblClose.Size = New System.Drawing.Size(75, 25)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(2, 0)
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(2)
        Me.pnlTitlebar.Size = New System.Drawing.Size(419, 25)
        '
        'lblGroupName
        '
        Me.lblGroupName.AutoEllipsis = True
        Me.lblGroupName.BackColor = System.Drawing.Color.Transparent
        Me.lblGroupName.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGroupName.ForeColor = System.Drawing.Color.FromArgb(CType(CType(17, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(39, Byte), Integer))
        Me.lblGroupName.Location = New System.Drawing.Point(14, 9)
        Me.lblGroupName.Name = "lblGroupName"
        Me.lblGroupName.Size = New System.Drawing.Size(167, 18)
        Me.lblGroupName.TabIndex = 0
        Me.lblGroupName.Text = "GROUP NAME"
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
        'pnlCenter
        '
        Me.pnlCenter.BackColor = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(250, Byte), Integer), CType(CType(251, Byte), Integer))
        Me.pnlCenter.Controls.Add(Me.pnlSettings)
        Me.pnlCenter.Controls.Add(Me.pnlAvailable)
        Me.pnlCenter.Controls.Add(Me.pnlSelected)
        Me.pnlCenter.Controls.Add(Me.lblRemoveAllUsers)
        Me.pnlCenter.Controls.Add(Me.lblAddAllUsers)
        Me.pnlCenter.Controls.Add(Me.TableLayoutPanel1)
        Me.pnlCenter.Controls.Add(Me.lblRemove)
        Me.pnlCenter.Controls.Add(Me.lblAdd)
        Me.pnlCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlCenter.Location = New System.Drawing.Point(0, 169)
        Me.pnlCenter.Name = "pnlCenter"
        Me.pnlCenter.Size = New System.Drawing.Size(419, 378)
        Me.pnlCenter.TabIndex = 4
        '
        'pnlSettings
        '
        Me.pnlSettings.Controls.Add(Me.chkLeaveRoom)
        Me.pnlSettings.Controls.Add(Me.chkAdminOnlyChat)
        Me.pnlSettings.Location = New System.Drawing.Point(11, 281)
        Me.pnlSettings.Name = "pnlSettings"
        Me.pnlSettings.Size = New System.Drawing.Size(397, 56)
        Me.pnlSettings.TabIndex = 56
        '
        'chkLeaveRoom
        '
        Me.chkLeaveRoom.AutoSize = True
        Me.chkLeaveRoom.Checked = True
        Me.chkLeaveRoom.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkLeaveRoom.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLeaveRoom.Location = New System.Drawing.Point(3, 28)
        Me.chkLeaveRoom.Name = "chkLeaveRoom"
        Me.chkLeaveRoom.Size = New System.Drawing.Size(244, 29)
        Me.chkLeaveRoom.TabIndex = 56
        Me.chkLeaveRoom.Text = "Allow users to leave room"
        Me.chkLeaveRoom.UseVisualStyleBackColor = True
        '
        'chkAdminOnlyChat
        '
        Me.chkAdminOnlyChat.AutoSize = True
        Me.chkAdminOnlyChat.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAdminOnlyChat.Location = New System.Drawing.Point(3, 3)
        Me.chkAdminOnlyChat.Name = "chkAdminOnlyChat"
        Me.chkAdminOnlyChat.Size = New System.Drawing.Size(291, 29)
        Me.chkAdminOnlyChat.TabIndex = 55
        Me.chkAdminOnlyChat.Text = "Only Admin can send messages"
        Me.chkAdminOnlyChat.UseVisualStyleBackColor = True
        '
        'pnlAvailable
        '
        Me.pnlAvailable.BackColor = System.Drawing.Color.Transparent
        Me.pnlAvailable.BorderColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.pnlAvailable.BorderWidth = 1.0!
        Me.pnlAvailable.Controls.Add(Me.Label1)
        Me.pnlAvailable.Controls.Add(Me.txtSearchAvailableUser)
        Me.pnlAvailable.Controls.Add(Me.dgvGUsers)
        Me.pnlAvailable.CornerRadius = 8
        Me.pnlAvailable.FillColor = System.Drawing.Color.White
        Me.pnlAvailable.HideBottomBorder = False
        Me.pnlAvailable.Location = New System.Drawing.Point(6, 6)
        Me.pnlAvailable.Name = "pnlAvailable"
        Me.pnlAvailable.Size = New System.Drawing.Size(182, 270)
        Me.pnlAvailable.TabIndex = 60
        '
        'Label1
        '
        Me.Label1.AutoEllipsis = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(17, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(39, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(14, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(155, 18)
        Me.Label1.TabIndex = 47
        Me.Label1.Text = "AVAILABLE USERS"
        '
        'txtSearchAvailableUser
        '
        Me.txtSearchAvailableUser.BackColor = System.Drawing.Color.White
        Me.txtSearchAvailableUser.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtSearchAvailableUser.Location = New System.Drawing.Point(10, 44)
        Me.txtSearchAvailableUser.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.txtSearchAvailableUser.Name = "txtSearchAvailableUser"
        Me.txtSearchAvailableUser.Padding = New System.Windows.Forms.Padding(1)
        Me.txtSearchAvailableUser.ReadOnly = False
        Me.txtSearchAvailableUser.ShowCloseIcon = True
        Me.txtSearchAvailableUser.ShowSearchIcon = True
        Me.txtSearchAvailableUser.Size = New System.Drawing.Size(163, 30)
        Me.txtSearchAvailableUser.TabIndex = 4
        Me.txtSearchAvailableUser.WaterMarkText = "Search..."
        '
        'dgvGUsers
        '
        Me.dgvGUsers.AllowDrop = True
        Me.dgvGUsers.AllowUserToResizeColumns = False
        Me.dgvGUsers.AllowUserToResizeRows = False
        Me.dgvGUsers.BackgroundColor = System.Drawing.Color.White
        Me.dgvGUsers.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvGUsers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvGUsers.ColumnHeadersVisible = False
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(41, Byte), Integer), CType(CType(55, Byte), Integer))
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(238, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(253, Byte), Integer))
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(41, Byte), Integer), CType(CType(55, Byte), Integer))
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvGUsers.DefaultCellStyle = DataGridViewCellStyle1
        Me.dgvGUsers.GridColor = System.Drawing.Color.White
        Me.dgvGUsers.Location = New System.Drawing.Point(10, 78)
        Me.dgvGUsers.Name = "dgvGUsers"
        Me.dgvGUsers.RowHeadersVisible = False
        Me.dgvGUsers.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvGUsers.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvGUsers.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvGUsers.Size = New System.Drawing.Size(163, 184)
        Me.dgvGUsers.TabIndex = 45
        Me.dgvGUsers.TabStop = False
        '
        'pnlSelected
        '
        Me.pnlSelected.BackColor = System.Drawing.Color.Transparent
        Me.pnlSelected.BorderColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.pnlSelected.BorderWidth = 1.0!
        Me.pnlSelected.Controls.Add(Me.Label2)
        Me.pnlSelected.Controls.Add(Me.txtSearchSelectedUser)
        Me.pnlSelected.Controls.Add(Me.dgvGroupusers)
        Me.pnlSelected.CornerRadius = 8
        Me.pnlSelected.FillColor = System.Drawing.Color.White
        Me.pnlSelected.HideBottomBorder = False
        Me.pnlSelected.Location = New System.Drawing.Point(232, 6)
        Me.pnlSelected.Name = "pnlSelected"
        Me.pnlSelected.Size = New System.Drawing.Size(181, 270)
        Me.pnlSelected.TabIndex = 61
        '
        'Label2
        '
        Me.Label2.AutoEllipsis = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(17, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(39, Byte), Integer))
        Me.Label2.Location = New System.Drawing.Point(14, 14)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(155, 18)
        Me.Label2.TabIndex = 48
        Me.Label2.Text = "SELECTED USERS"
        '
        'txtSearchSelectedUser
        '
        Me.txtSearchSelectedUser.BackColor = System.Drawing.Color.White
        Me.txtSearchSelectedUser.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtSearchSelectedUser.Location = New System.Drawing.Point(10, 44)
        Me.txtSearchSelectedUser.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.txtSearchSelectedUser.Name = "txtSearchSelectedUser"
        Me.txtSearchSelectedUser.Padding = New System.Windows.Forms.Padding(1)
        Me.txtSearchSelectedUser.ReadOnly = False
        Me.txtSearchSelectedUser.ShowCloseIcon = True
        Me.txtSearchSelectedUser.ShowSearchIcon = True
        Me.txtSearchSelectedUser.Size = New System.Drawing.Size(163, 30)
        Me.txtSearchSelectedUser.TabIndex = 6
        Me.txtSearchSelectedUser.WaterMarkText = "Search..."
        '
        'dgvGroupusers
        '
        Me.dgvGroupusers.AllowDrop = True
        Me.dgvGroupusers.AllowUserToResizeColumns = False
        Me.dgvGroupusers.AllowUserToResizeRows = False
        Me.dgvGroupusers.BackgroundColor = System.Drawing.Color.White
        Me.dgvGroupusers.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvGroupusers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvGroupusers.ColumnHeadersVisible = False
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(41, Byte), Integer), CType(CType(55, Byte), Integer))
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(238, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(253, Byte), Integer))
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(41, Byte), Integer), CType(CType(55, Byte), Integer))
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvGroupusers.DefaultCellStyle = DataGridViewCellStyle2
        Me.dgvGroupusers.GridColor = System.Drawing.Color.White
        Me.dgvGroupusers.Location = New System.Drawing.Point(10, 78)
        Me.dgvGroupusers.Name = "dgvGroupusers"
        Me.dgvGroupusers.RowHeadersVisible = False
        Me.dgvGroupusers.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvGroupusers.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvGroupusers.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvGroupusers.Size = New System.Drawing.Size(163, 184)
        Me.dgvGroupusers.TabIndex = 46
        Me.dgvGroupusers.TabStop = False
        '
        'lblRemoveAllUsers
        '
        Me.lblRemoveAllUsers.BackColor = System.Drawing.Color.Transparent
        Me.lblRemoveAllUsers.BorderColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.lblRemoveAllUsers.BorderWidth = 1.0!
        Me.lblRemoveAllUsers.CornerRadius = 5
        Me.lblRemoveAllUsers.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblRemoveAllUsers.FillColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(246, Byte), Integer))
        Me.lblRemoveAllUsers.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRemoveAllUsers.ForeColor = System.Drawing.Color.FromArgb(CType(CType(107, Byte), Integer), CType(CType(114, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblRemoveAllUsers.Image = Nothing
        Me.lblRemoveAllUsers.Location = New System.Drawing.Point(194, 195)
        Me.lblRemoveAllUsers.Name = "lblRemoveAllUsers"
        Me.lblRemoveAllUsers.Size = New System.Drawing.Size(32, 30)
        Me.lblRemoveAllUsers.TabIndex = 51
        Me.lblRemoveAllUsers.Text = "<<"
        Me.lblRemoveAllUsers.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblAddAllUsers
        '
        Me.lblAddAllUsers.BackColor = System.Drawing.Color.Transparent
        Me.lblAddAllUsers.BorderColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.lblAddAllUsers.BorderWidth = 1.0!
        Me.lblAddAllUsers.CornerRadius = 5
        Me.lblAddAllUsers.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblAddAllUsers.FillColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(246, Byte), Integer))
        Me.lblAddAllUsers.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAddAllUsers.ForeColor = System.Drawing.Color.FromArgb(CType(CType(107, Byte), Integer), CType(CType(114, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblAddAllUsers.Image = Nothing
        Me.lblAddAllUsers.Location = New System.Drawing.Point(194, 60)
        Me.lblAddAllUsers.Name = "lblAddAllUsers"
        Me.lblAddAllUsers.Size = New System.Drawing.Size(32, 30)
        Me.lblAddAllUsers.TabIndex = 50
        Me.lblAddAllUsers.Text = ">>"
        Me.lblAddAllUsers.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.lblCancelSettings, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblSaveSettings, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.picLoad, 0, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(232, 337)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(179, 32)
        Me.TableLayoutPanel1.TabIndex = 49
        '
        'lblCancelSettings
        '
        Me.lblCancelSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCancelSettings.BackColor = System.Drawing.Color.Transparent
        Me.lblCancelSettings.BorderColor = System.Drawing.Color.Transparent
        Me.lblCancelSettings.BorderWidth = 0.0!
        Me.lblCancelSettings.CornerRadius = 5
        Me.lblCancelSettings.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCancelSettings.FillColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.lblCancelSettings.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCancelSettings.ForeColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(81, Byte), Integer))
        Me.lblCancelSettings.Image = Nothing
        Me.lblCancelSettings.Location = New System.Drawing.Point(107, 0)
        Me.lblCancelSettings.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.lblCancelSettings.Name = "lblCancelSettings"
        Me.lblCancelSettings.Size = New System.Drawing.Size(72, 32)
        Me.lblCancelSettings.TabIndex = 41
        Me.lblCancelSettings.Text = "Cancel"
        Me.lblCancelSettings.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblSaveSettings
        '
        Me.lblSaveSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSaveSettings.BackColor = System.Drawing.Color.Transparent
        Me.lblSaveSettings.BorderColor = System.Drawing.Color.Transparent
        Me.lblSaveSettings.BorderWidth = 0.0!
        Me.lblSaveSettings.CornerRadius = 5
        Me.lblSaveSettings.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSaveSettings.FillColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lblSaveSettings.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSaveSettings.ForeColor = System.Drawing.Color.White
        Me.lblSaveSettings.Image = Nothing
        Me.lblSaveSettings.Location = New System.Drawing.Point(29, 0)
        Me.lblSaveSettings.Name = "lblSaveSettings"
        Me.lblSaveSettings.Size = New System.Drawing.Size(72, 32)
        Me.lblSaveSettings.TabIndex = 40
        Me.lblSaveSettings.Text = "Save"
        Me.lblSaveSettings.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'picLoad
        '
        Me.picLoad.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.picLoad.Image = My.Resources.load_20
        Me.picLoad.Location = New System.Drawing.Point(3, 9)
        Me.picLoad.Name = "picLoad"
        Me.picLoad.Size = New System.Drawing.Size(20, 20)
        Me.picLoad.TabIndex = 44
        Me.picLoad.TabStop = False
        Me.picLoad.Visible = False
        '
        'lblRemove
        '
        Me.lblRemove.BackColor = System.Drawing.Color.Transparent
        Me.lblRemove.BorderColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.lblRemove.BorderWidth = 1.0!
        Me.lblRemove.CornerRadius = 5
        Me.lblRemove.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblRemove.FillColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(246, Byte), Integer))
        Me.lblRemove.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRemove.ForeColor = System.Drawing.Color.FromArgb(CType(CType(107, Byte), Integer), CType(CType(114, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblRemove.Image = Nothing
        Me.lblRemove.Location = New System.Drawing.Point(194, 150)
        Me.lblRemove.Name = "lblRemove"
        Me.lblRemove.Size = New System.Drawing.Size(32, 30)
        Me.lblRemove.TabIndex = 43
        Me.lblRemove.Text = "<"
        Me.lblRemove.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblAdd
        '
        Me.lblAdd.BackColor = System.Drawing.Color.Transparent
        Me.lblAdd.BorderColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.lblAdd.BorderWidth = 1.0!
        Me.lblAdd.CornerRadius = 5
        Me.lblAdd.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblAdd.FillColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(246, Byte), Integer))
        Me.lblAdd.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAdd.ForeColor = System.Drawing.Color.FromArgb(CType(CType(107, Byte), Integer), CType(CType(114, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblAdd.Image = Nothing
        Me.lblAdd.Location = New System.Drawing.Point(194, 105)
        Me.lblAdd.Name = "lblAdd"
        Me.lblAdd.Size = New System.Drawing.Size(32, 30)
        Me.lblAdd.TabIndex = 42
        Me.lblAdd.Text = ">"
        Me.lblAdd.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlCenter1
        '
        Me.pnlCenter1.BackColor = System.Drawing.Color.White
        Me.pnlCenter1.Controls.Add(Me.pnlCenter)
        Me.pnlCenter1.Controls.Add(Me.pnlTop)
        Me.pnlCenter1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlCenter1.Location = New System.Drawing.Point(2, 25)
        Me.pnlCenter1.Name = "pnlCenter1"
        Me.pnlCenter1.Size = New System.Drawing.Size(419, 547)
        Me.pnlCenter1.TabIndex = 4
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.White
        Me.pnlTop.Controls.Add(Me.pnlNameTop)
        Me.pnlTop.Controls.Add(Me.pnlPhotoTop)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(419, 169)
        Me.pnlTop.TabIndex = 4
        '
        'pnlNameTop
        '
        Me.pnlNameTop.BackColor = System.Drawing.Color.White
        Me.pnlNameTop.Controls.Add(Me.txtCusGroup)
        Me.pnlNameTop.Controls.Add(Me.lblGroupName)
        Me.pnlNameTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlNameTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlNameTop.Name = "pnlNameTop"
        Me.pnlNameTop.Size = New System.Drawing.Size(419, 36)
        Me.pnlNameTop.TabIndex = 4
        '
        'txtCusGroup
        '
        Me.txtCusGroup.BackColor = System.Drawing.Color.White
        Me.txtCusGroup.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtCusGroup.Location = New System.Drawing.Point(180, 2)
        Me.txtCusGroup.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtCusGroup.Name = "txtCusGroup"
        Me.txtCusGroup.Padding = New System.Windows.Forms.Padding(1)
        Me.txtCusGroup.ReadOnly = False
        Me.txtCusGroup.ShowCloseIcon = False
        Me.txtCusGroup.ShowSearchIcon = False
        Me.txtCusGroup.Size = New System.Drawing.Size(222, 32)
        Me.txtCusGroup.TabIndex = 1
        Me.txtCusGroup.WaterMarkText = ""
        '
        'pnlPhotoTop
        '
        Me.pnlPhotoTop.BackColor = System.Drawing.Color.White
        Me.pnlPhotoTop.Controls.Add(Me.pnlPhotoFrame)
        Me.pnlPhotoTop.Controls.Add(Me.lblClearPhoto)
        Me.pnlPhotoTop.Controls.Add(Me.lblChangePhoto)
        Me.pnlPhotoTop.Controls.Add(Me.lbldispPhoto)
        Me.pnlPhotoTop.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlPhotoTop.Location = New System.Drawing.Point(0, 36)
        Me.pnlPhotoTop.Name = "pnlPhotoTop"
        Me.pnlPhotoTop.Size = New System.Drawing.Size(419, 133)
        Me.pnlPhotoTop.TabIndex = 5
        '
        'pnlPhotoFrame
        '
        Me.pnlPhotoFrame.BackColor = System.Drawing.Color.Transparent
        Me.pnlPhotoFrame.BorderColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.pnlPhotoFrame.BorderWidth = 1.0!
        Me.pnlPhotoFrame.Controls.Add(Me.pctPhoto)
        Me.pnlPhotoFrame.CornerRadius = 10
        Me.pnlPhotoFrame.FillColor = System.Drawing.Color.White
        Me.pnlPhotoFrame.HideBottomBorder = False
        Me.pnlPhotoFrame.Location = New System.Drawing.Point(109, 5)
        Me.pnlPhotoFrame.Name = "pnlPhotoFrame"
        Me.pnlPhotoFrame.Size = New System.Drawing.Size(124, 124)
        Me.pnlPhotoFrame.TabIndex = 62
        '
        'pctPhoto
        '
        Me.pctPhoto.BackColor = System.Drawing.Color.Transparent
        Me.pctPhoto.Location = New System.Drawing.Point(2, 2)
        Me.pctPhoto.Name = "pctPhoto"
        Me.pctPhoto.Size = New System.Drawing.Size(120, 120)
        Me.pctPhoto.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pctPhoto.TabIndex = 15
        Me.pctPhoto.TabStop = False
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
        Me.lblClearPhoto.Image = My.Resources.photo2
        Me.lblClearPhoto.Location = New System.Drawing.Point(260, 4)
        Me.lblClearPhoto.Name = "lblClearPhoto"
        Me.lblClearPhoto.Size = New System.Drawing.Size(17, 21)
        Me.lblClearPhoto.TabIndex = 18
        '
        'lblChangePhoto
        '
        Me.lblChangePhoto.BackColor = System.Drawing.Color.Transparent
        Me.lblChangePhoto.BorderColor = System.Drawing.Color.Transparent
        Me.lblChangePhoto.BorderWidth = 0.0!
        Me.lblChangePhoto.CornerRadius = 5
        Me.lblChangePhoto.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblChangePhoto.FillColor = System.Drawing.Color.Transparent
        Me.lblChangePhoto.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblChangePhoto.ForeColor = System.Drawing.Color.White
        Me.lblChangePhoto.Image = My.Resources.photo1
        Me.lblChangePhoto.Location = New System.Drawing.Point(237, 0)
        Me.lblChangePhoto.Name = "lblChangePhoto"
        Me.lblChangePhoto.Size = New System.Drawing.Size(19, 29)
        Me.lblChangePhoto.TabIndex = 17
        '
        'lbldispPhoto
        '
        Me.lbldispPhoto.AutoSize = True
        Me.lbldispPhoto.BackColor = System.Drawing.Color.Transparent
        Me.lbldispPhoto.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbldispPhoto.ForeColor = System.Drawing.Color.FromArgb(CType(CType(17, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(39, Byte), Integer))
        Me.lbldispPhoto.Location = New System.Drawing.Point(14, 14)
        Me.lbldispPhoto.Name = "lbldispPhoto"
        Me.lbldispPhoto.Size = New System.Drawing.Size(64, 25)
        Me.lbldispPhoto.TabIndex = 16
        Me.lbldispPhoto.Text = "Photo:"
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
        'ofdPhoto
        '
        Me.ofdPhoto.FileName = "OpenFileDialog1"
        '
        'frmCustomGroups
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(423, 574)
        Me.Controls.Add(Me.pnlCenter1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCustomGroups"
        Me.Padding = New System.Windows.Forms.Padding(2, 0, 2, 2)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Custom Groups"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlCenter1, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.pnlCenter.ResumeLayout(False)
        Me.pnlCenter.PerformLayout()
        Me.pnlSettings.ResumeLayout(False)
        Me.pnlSettings.PerformLayout()
        Me.pnlAvailable.ResumeLayout(False)
        CType(Me.dgvGUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSelected.ResumeLayout(False)
        CType(Me.dgvGroupusers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.picLoad, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlCenter1.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        Me.pnlNameTop.ResumeLayout(False)
        Me.pnlPhotoTop.ResumeLayout(False)
        Me.pnlPhotoTop.PerformLayout()
        Me.pnlPhotoFrame.ResumeLayout(False)
        CType(Me.pctPhoto, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuSetAdmin.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblGroupName As Label
    Friend WithEvents txtCusGroup As OM.Common.FlatRoundedTextBox
    Friend WithEvents imgCusGroup As ImageList
    Friend WithEvents pnlCenter As Panel
    Friend WithEvents pnlCenter1 As Panel
    Friend WithEvents pnlNameTop As Panel
    Friend WithEvents pnlTop As Panel
    Friend WithEvents lblCancelSettings As OM.Common.RoundedLabel
    Friend WithEvents mnuSetAdmin As ContextMenuStrip
    Friend WithEvents mnuAdmin As ToolStripMenuItem
    Friend WithEvents mnuremoveadmin As ToolStripMenuItem
    Friend WithEvents lblRemove As OM.Common.RoundedLabel
    Friend WithEvents lblAdd As OM.Common.RoundedLabel
    Friend WithEvents picLoad As PictureBox
    Friend WithEvents dgvGUsers As DataGridView
    Friend WithEvents dgvGroupusers As DataGridView
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents lblSaveSettings As OM.Common.RoundedLabel
    Friend WithEvents lblRemoveAllUsers As OM.Common.RoundedLabel
    Friend WithEvents lblAddAllUsers As OM.Common.RoundedLabel
    Friend WithEvents txtSearchAvailableUser As OM.Common.FlatRoundedTextBox
    Friend WithEvents txtSearchSelectedUser As OM.Common.FlatRoundedTextBox
    Friend WithEvents pnlPhotoTop As Panel
    Friend WithEvents pctPhoto As PictureBox
    Friend WithEvents lblClearPhoto As OM.Common.RoundedLabel
    Friend WithEvents lblChangePhoto As OM.Common.RoundedLabel
    Friend WithEvents lbldispPhoto As Label
    Friend WithEvents ofdPhoto As OpenFileDialog
    Friend WithEvents chkAdminOnlyChat As CheckBox
    Friend WithEvents pnlSettings As Panel
    Friend WithEvents chkLeaveRoom As CheckBox
    Friend WithEvents pnlAvailable As OM.Common.RoundedPanel
    Friend WithEvents pnlSelected As OM.Common.RoundedPanel
    Friend WithEvents pnlPhotoFrame As OM.Common.RoundedPanel
End Class
