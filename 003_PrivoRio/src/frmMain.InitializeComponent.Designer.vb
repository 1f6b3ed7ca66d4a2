Partial Class frmMain
    Inherits PrivoRio.frmResize

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.tmrTools = New System.Windows.Forms.Timer(Me.components)
        Me.mnuStatus = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuOnline = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStatusSep = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuIdle = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSteppedOut = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLunch = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMeeting = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBusy = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnusep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSignoutStatus = New System.Windows.Forms.ToolStripMenuItem()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.mnuTray = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuReceivedFiles = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettingsT = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.NotifyToolStripSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuHideWhenMinimized = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStatusT = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOnlineT = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuIdleT = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSteppedOutT = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLunchT = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMeetingT = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBusyT = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMyProfile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLoadAtWindowsStartup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSignout = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.stcMain = New PrivoRio.SplitContainerEx()
        Me.pnlRightfrm = New System.Windows.Forms.Panel()
        Me.pnlTools = New System.Windows.Forms.Panel()
        Me.lblExpandRightPlugins = New OM.Common.LabelEx()
        Me.lblCollapseRightPlugins = New OM.Common.LabelEx()
        Me.pnlSearchContainer = New System.Windows.Forms.Panel()
        Me.pnlSearch = New System.Windows.Forms.Panel()
        Me.pnlSearchBorder = New PrivoRio.PanelEx()
        Me.lblCloseSearch = New System.Windows.Forms.Label()
        Me.lblSearch = New OM.Common.NoCopyLabel()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.picSearchC = New System.Windows.Forms.PictureBox()
        Me.picSearchL = New System.Windows.Forms.PictureBox()
        Me.picSearchR = New System.Windows.Forms.PictureBox()
        Me.lblArrow = New OM.Common.LabelEx()
        Me.pnlcmptop = New System.Windows.Forms.Panel()
        Me.pnlPersonalMsg = New System.Windows.Forms.Panel()
        Me.pnltxtPersonalMsg = New System.Windows.Forms.Panel()
        Me.lblPersonalmsg = New OM.Common.NoCopyLabel()
        Me.lblPersonalMsgBottom = New System.Windows.Forms.Label()
        Me.lblPMArrow = New System.Windows.Forms.Label()
        Me.txtPersonalmsg = New System.Windows.Forms.TextBox()
        Me.lblUsername = New System.Windows.Forms.Label()
        Me.pnlStatus = New System.Windows.Forms.Panel()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.PicRetryIcon = New System.Windows.Forms.PictureBox()
        Me.lblImgstatus = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblStatusSep = New System.Windows.Forms.Label()
        Me.pnlRightcenter = New System.Windows.Forms.Panel()
        Me.lblPluginTitle = New System.Windows.Forms.Label()
        Me.stcCenter = New PrivoRio.SplitContainerEx()
        Me.pnlTitlebar = New System.Windows.Forms.Panel()
        Me.lblTopSep = New OM.Common.DragLabel()
        Me.lblCmpname = New OM.Common.DragLabel()
        Me.lblTopRest = New OM.Common.DragLabel()
        Me.lblMin = New System.Windows.Forms.Label()
        Me.lblMax = New System.Windows.Forms.Label()
        Me.lblClose = New System.Windows.Forms.Label()
        Me.lblOMicon = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.mnuPluginsDock = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuDockRight = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStatus.SuspendLayout()
        Me.mnuTray.SuspendLayout()
        CType(Me.stcMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.stcMain.Panel1.SuspendLayout()
        Me.stcMain.SuspendLayout()
        Me.pnlTools.SuspendLayout()
        Me.pnlSearchContainer.SuspendLayout()
        Me.pnlSearch.SuspendLayout()
        Me.pnlSearchBorder.SuspendLayout()
        CType(Me.picSearchC, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picSearchL, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picSearchR, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlcmptop.SuspendLayout()
        Me.pnlPersonalMsg.SuspendLayout()
        Me.pnltxtPersonalMsg.SuspendLayout()
        Me.pnlStatus.SuspendLayout()
        CType(Me.PicRetryIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.stcCenter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.stcCenter.Panel1.SuspendLayout()
        Me.stcCenter.Panel2.SuspendLayout()
        Me.stcCenter.SuspendLayout()
        Me.pnlTitlebar.SuspendLayout()
        Me.mnuPluginsDock.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuStatus
        '
        Me.mnuStatus.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOnline, Me.mnuStatusSep, Me.mnuIdle, Me.mnuSteppedOut, Me.mnuLunch, Me.mnuMeeting, Me.mnuBusy, Me.mnusep2, Me.mnuSignoutStatus})
        Me.mnuStatus.Name = "mnuStatus"
        Me.mnuStatus.Size = New System.Drawing.Size(196, 226)
        '
        'mnuOnline
        '
        Me.mnuOnline.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuOnline.Name = "mnuOnline"
        Me.mnuOnline.Size = New System.Drawing.Size(195, 30)
        Me.mnuOnline.Text = "Online"
        '
        'mnuStatusSep
        '
        Me.mnuStatusSep.Name = "mnuStatusSep"
        Me.mnuStatusSep.Size = New System.Drawing.Size(192, 6)
        '
        'mnuIdle
        '
        Me.mnuIdle.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuIdle.Name = "mnuIdle"
        Me.mnuIdle.Size = New System.Drawing.Size(195, 30)
        Me.mnuIdle.Tag = "away"
        Me.mnuIdle.Text = "Idle"
        '
        'mnuSteppedOut
        '
        Me.mnuSteppedOut.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuSteppedOut.Name = "mnuSteppedOut"
        Me.mnuSteppedOut.Size = New System.Drawing.Size(195, 30)
        Me.mnuSteppedOut.Tag = "xa"
        Me.mnuSteppedOut.Text = "Stepped Out"
        '
        'mnuLunch
        '
        Me.mnuLunch.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuLunch.Name = "mnuLunch"
        Me.mnuLunch.Size = New System.Drawing.Size(195, 30)
        Me.mnuLunch.Tag = "lunch"
        Me.mnuLunch.Text = "Lunch"
        '
        'mnuMeeting
        '
        Me.mnuMeeting.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuMeeting.Name = "mnuMeeting"
        Me.mnuMeeting.Size = New System.Drawing.Size(195, 30)
        Me.mnuMeeting.Tag = "meet"
        Me.mnuMeeting.Text = "Meeting"
        '
        'mnuBusy
        '
        Me.mnuBusy.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuBusy.Name = "mnuBusy"
        Me.mnuBusy.Size = New System.Drawing.Size(195, 30)
        Me.mnuBusy.Tag = "dnd"
        Me.mnuBusy.Text = "Do not Disturb"
        '
        'mnusep2
        '
        Me.mnusep2.Name = "mnusep2"
        Me.mnusep2.Size = New System.Drawing.Size(192, 6)
        '
        'mnuSignoutStatus
        '
        Me.mnuSignoutStatus.Name = "mnuSignoutStatus"
        Me.mnuSignoutStatus.Size = New System.Drawing.Size(195, 30)
        Me.mnuSignoutStatus.Text = "Signout"
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenuStrip = Me.mnuTray
        Me.NotifyIcon1.Visible = True
        '
        'mnuTray
        '
        Me.mnuTray.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuTray.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuReceivedFiles, Me.mnuSettingsT, Me.mnuViewLog, Me.NotifyToolStripSeparator, Me.mnuHideWhenMinimized, Me.mnuStatusT, Me.mnuMyProfile, Me.mnuOpen, Me.mnuLoadAtWindowsStartup, Me.mnuSignout, Me.mnuExit})
        Me.mnuTray.Name = "mnuChatSend"
        Me.mnuTray.ShowCheckMargin = True
        Me.mnuTray.ShowImageMargin = False
        Me.mnuTray.Size = New System.Drawing.Size(288, 310)
        '
        'mnuReceivedFiles
        '
        Me.mnuReceivedFiles.Name = "mnuReceivedFiles"
        Me.mnuReceivedFiles.Size = New System.Drawing.Size(287, 30)
        Me.mnuReceivedFiles.Text = "Open Received Folder"
        '
        'mnuSettingsT
        '
        Me.mnuSettingsT.Name = "mnuSettingsT"
        Me.mnuSettingsT.Size = New System.Drawing.Size(287, 30)
        Me.mnuSettingsT.Text = "Settings"
        '
        'mnuViewLog
        '
        Me.mnuViewLog.Name = "mnuViewLog"
        Me.mnuViewLog.Size = New System.Drawing.Size(287, 30)
        Me.mnuViewLog.Text = "View Log"
        Me.mnuViewLog.Visible = False
        '
        'NotifyToolStripSeparator
        '
        Me.NotifyToolStripSeparator.Name = "NotifyToolStripSeparator"
        Me.NotifyToolStripSeparator.Size = New System.Drawing.Size(284, 6)
        '
        'mnuHideWhenMinimized
        '
        Me.mnuHideWhenMinimized.Name = "mnuHideWhenMinimized"
        Me.mnuHideWhenMinimized.Size = New System.Drawing.Size(287, 30)
        Me.mnuHideWhenMinimized.Text = "Hide When Minimized"
        '
        'mnuStatusT
        '
        Me.mnuStatusT.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOnlineT, Me.ToolStripSeparator2, Me.mnuIdleT, Me.mnuSteppedOutT, Me.mnuLunchT, Me.mnuMeetingT, Me.mnuBusyT})
        Me.mnuStatusT.Name = "mnuStatusT"
        Me.mnuStatusT.Size = New System.Drawing.Size(287, 30)
        Me.mnuStatusT.Text = "My Status"
        Me.mnuStatusT.Visible = False
        '
        'mnuOnlineT
        '
        Me.mnuOnlineT.Checked = True
        Me.mnuOnlineT.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuOnlineT.Name = "mnuOnlineT"
        Me.mnuOnlineT.Size = New System.Drawing.Size(215, 30)
        Me.mnuOnlineT.Text = "Online"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(212, 6)
        '
        'mnuIdleT
        '
        Me.mnuIdleT.Name = "mnuIdleT"
        Me.mnuIdleT.Size = New System.Drawing.Size(215, 30)
        Me.mnuIdleT.Tag = "away"
        Me.mnuIdleT.Text = "Idle"
        '
        'mnuSteppedOutT
        '
        Me.mnuSteppedOutT.Name = "mnuSteppedOutT"
        Me.mnuSteppedOutT.Size = New System.Drawing.Size(215, 30)
        Me.mnuSteppedOutT.Tag = "xa"
        Me.mnuSteppedOutT.Text = "Stepped Out"
        '
        'mnuLunchT
        '
        Me.mnuLunchT.Name = "mnuLunchT"
        Me.mnuLunchT.Size = New System.Drawing.Size(215, 30)
        Me.mnuLunchT.Tag = "lunch"
        Me.mnuLunchT.Text = "Lunch"
        '
        'mnuMeetingT
        '
        Me.mnuMeetingT.Name = "mnuMeetingT"
        Me.mnuMeetingT.Size = New System.Drawing.Size(215, 30)
        Me.mnuMeetingT.Tag = "meet"
        Me.mnuMeetingT.Text = "Meeting"
        '
        'mnuBusyT
        '
        Me.mnuBusyT.Name = "mnuBusyT"
        Me.mnuBusyT.Size = New System.Drawing.Size(215, 30)
        Me.mnuBusyT.Tag = "dnd"
        Me.mnuBusyT.Text = "Do not Disturb"
        '
        'mnuMyProfile
        '
        Me.mnuMyProfile.Name = "mnuMyProfile"
        Me.mnuMyProfile.Size = New System.Drawing.Size(287, 30)
        Me.mnuMyProfile.Text = "My Profile"
        '
        'mnuOpen
        '
        Me.mnuOpen.Name = "mnuOpen"
        Me.mnuOpen.Size = New System.Drawing.Size(287, 30)
        Me.mnuOpen.Text = "Open"
        '
        'mnuLoadAtWindowsStartup
        '
        Me.mnuLoadAtWindowsStartup.Name = "mnuLoadAtWindowsStartup"
        Me.mnuLoadAtWindowsStartup.Size = New System.Drawing.Size(287, 30)
        Me.mnuLoadAtWindowsStartup.Text = "Load At Windows Startup"
        '
        'mnuSignout
        '
        Me.mnuSignout.Name = "mnuSignout"
        Me.mnuSignout.Size = New System.Drawing.Size(287, 30)
        Me.mnuSignout.Text = "Signout"
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(287, 30)
        Me.mnuExit.Text = "Exit"
        '
        'stcMain
        '
        Me.stcMain.AllowDrop = True
        Me.stcMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(246, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.stcMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.stcMain.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.stcMain.Location = New System.Drawing.Point(0, 0)
        Me.stcMain.Name = "stcMain"
        Me.stcMain.NeedBorder = False
        '
        'stcMain.Panel1
        '
        Me.stcMain.Panel1.BackColor = System.Drawing.Color.White
        Me.stcMain.Panel1.Controls.Add(Me.pnlRightfrm)
        Me.stcMain.Panel1.Controls.Add(Me.pnlTools)
        Me.stcMain.Panel1.Controls.Add(Me.pnlSearchContainer)
        Me.stcMain.Panel1.Controls.Add(Me.pnlcmptop)
        Me.stcMain.Panel1.Controls.Add(Me.pnlStatus)
        Me.stcMain.Panel1MinSize = 240
        '
        'stcMain.Panel2
        '
        Me.stcMain.Panel2.AllowDrop = True
        Me.stcMain.Panel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(228, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.stcMain.Size = New System.Drawing.Size(350, 462)
        Me.stcMain.SplitterDistance = 240
        Me.stcMain.SplitterWidth = 5
        Me.stcMain.TabIndex = 10
        Me.stcMain.TabStop = False
        '
        'pnlRightfrm
        '
        Me.pnlRightfrm.BackColor = System.Drawing.Color.White
        Me.pnlRightfrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlRightfrm.Location = New System.Drawing.Point(45, 78)
        Me.pnlRightfrm.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlRightfrm.Name = "pnlRightfrm"
        Me.pnlRightfrm.Size = New System.Drawing.Size(195, 354)
        Me.pnlRightfrm.TabIndex = 3
        '
        'pnlTools
        '
        Me.pnlTools.BackColor = System.Drawing.Color.White
        Me.pnlTools.Controls.Add(Me.lblExpandRightPlugins)
        Me.pnlTools.Controls.Add(Me.lblCollapseRightPlugins)
        Me.pnlTools.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlTools.Location = New System.Drawing.Point(0, 78)
        Me.pnlTools.MaximumSize = New System.Drawing.Size(45, 0)
        Me.pnlTools.Name = "pnlTools"
        Me.pnlTools.Size = New System.Drawing.Size(45, 354)
        Me.pnlTools.TabIndex = 0
        '
        'lblExpandRightPlugins
        '
        Me.lblExpandRightPlugins.BackColor = System.Drawing.Color.Transparent
        Me.lblExpandRightPlugins.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblExpandRightPlugins.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblExpandRightPlugins.Image = My.Resources.Resources.double_arrow_right_13
        Me.lblExpandRightPlugins.Location = New System.Drawing.Point(0, 44)
        Me.lblExpandRightPlugins.Name = "lblExpandRightPlugins"
        Me.lblExpandRightPlugins.NeedOpacity = True
        Me.lblExpandRightPlugins.OpacityColor = System.Drawing.Color.Transparent
        Me.lblExpandRightPlugins.OrgBackColor = System.Drawing.Color.Transparent
        Me.lblExpandRightPlugins.Size = New System.Drawing.Size(45, 44)
        Me.lblExpandRightPlugins.TabIndex = 30
        Me.lblExpandRightPlugins.Visible = False
        '
        'lblCollapseRightPlugins
        '
        Me.lblCollapseRightPlugins.BackColor = System.Drawing.Color.Transparent
        Me.lblCollapseRightPlugins.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCollapseRightPlugins.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblCollapseRightPlugins.Image = My.Resources.Resources.double_arrow_left_13
        Me.lblCollapseRightPlugins.Location = New System.Drawing.Point(0, 0)
        Me.lblCollapseRightPlugins.Name = "lblCollapseRightPlugins"
        Me.lblCollapseRightPlugins.NeedOpacity = True
        Me.lblCollapseRightPlugins.OpacityColor = System.Drawing.Color.Transparent
        Me.lblCollapseRightPlugins.OrgBackColor = System.Drawing.Color.Transparent
        Me.lblCollapseRightPlugins.Size = New System.Drawing.Size(45, 44)
        Me.lblCollapseRightPlugins.TabIndex = 31
        Me.lblCollapseRightPlugins.Visible = False
        '
        'pnlSearchContainer
        '
        Me.pnlSearchContainer.Controls.Add(Me.pnlSearch)
        Me.pnlSearchContainer.Controls.Add(Me.lblArrow)
        Me.pnlSearchContainer.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSearchContainer.Location = New System.Drawing.Point(0, 30)
        Me.pnlSearchContainer.Name = "pnlSearchContainer"
        Me.pnlSearchContainer.Size = New System.Drawing.Size(240, 48)
        Me.pnlSearchContainer.TabIndex = 4
        '
        'pnlSearch
        '
        Me.pnlSearch.BackColor = System.Drawing.Color.White
        Me.pnlSearch.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.pnlSearch.Controls.Add(Me.pnlSearchBorder)
        Me.pnlSearch.Controls.Add(Me.picSearchL)
        Me.pnlSearch.Controls.Add(Me.picSearchR)
        Me.pnlSearch.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlSearch.Location = New System.Drawing.Point(45, 0)
        Me.pnlSearch.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlSearch.Name = "pnlSearch"
        Me.pnlSearch.Padding = New System.Windows.Forms.Padding(8, 8, 13, 12)
        Me.pnlSearch.Size = New System.Drawing.Size(195, 48)
        Me.pnlSearch.TabIndex = 0
        '
        'pnlSearchBorder
        '
        Me.pnlSearchBorder.Controls.Add(Me.lblCloseSearch)
        Me.pnlSearchBorder.Controls.Add(Me.lblSearch)
        Me.pnlSearchBorder.Controls.Add(Me.txtSearch)
        Me.pnlSearchBorder.Controls.Add(Me.picSearchC)
        Me.pnlSearchBorder.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlSearchBorder.Location = New System.Drawing.Point(41, 8)
        Me.pnlSearchBorder.Name = "pnlSearchBorder"
        Me.pnlSearchBorder.Padding = New System.Windows.Forms.Padding(0, 1, 0, 1)
        Me.pnlSearchBorder.Size = New System.Drawing.Size(129, 28)
        Me.pnlSearchBorder.TabIndex = 7
        '
        'lblCloseSearch
        '
        Me.lblCloseSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCloseSearch.BackColor = System.Drawing.Color.FromArgb(CType(CType(238, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(251, Byte), Integer))
        Me.lblCloseSearch.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCloseSearch.Image = My.Resources.Resources.closegc
        Me.lblCloseSearch.Location = New System.Drawing.Point(112, 4)
        Me.lblCloseSearch.Name = "lblCloseSearch"
        Me.lblCloseSearch.Size = New System.Drawing.Size(22, 19)
        Me.lblCloseSearch.TabIndex = 7
        Me.lblCloseSearch.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCloseSearch.Visible = False
        '
        'lblSearch
        '
        Me.lblSearch.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSearch.BackColor = System.Drawing.Color.FromArgb(CType(CType(238, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(251, Byte), Integer))
        Me.lblSearch.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.lblSearch.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSearch.ForeColor = System.Drawing.Color.Gray
        Me.lblSearch.Location = New System.Drawing.Point(3, 6)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Size = New System.Drawing.Size(95, 17)
        Me.lblSearch.TabIndex = 2
        Me.lblSearch.Tag = "F"
        Me.lblSearch.Text = "Search People or Message"
        Me.lblSearch.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblSearch.TabStop = False
        '
        'txtSearch
        '
        Me.txtSearch.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearch.BackColor = System.Drawing.Color.FromArgb(CType(CType(238, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(251, Byte), Integer))
        Me.txtSearch.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSearch.Location = New System.Drawing.Point(6, 5)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(95, 19)
        Me.txtSearch.TabIndex = 3
        Me.txtSearch.Visible = False
        '
        'picSearchC
        '
        Me.picSearchC.BackColor = System.Drawing.Color.FromArgb(CType(CType(238, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(251, Byte), Integer))
        Me.picSearchC.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picSearchC.Location = New System.Drawing.Point(0, 1)
        Me.picSearchC.Name = "picSearchC"
        Me.picSearchC.Size = New System.Drawing.Size(129, 26)
        Me.picSearchC.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picSearchC.TabIndex = 6
        Me.picSearchC.TabStop = False
        '
        'picSearchL
        '
        Me.picSearchL.BackgroundImage = My.Resources.Resources.search_left_new3
        Me.picSearchL.Dock = System.Windows.Forms.DockStyle.Left
        Me.picSearchL.Location = New System.Drawing.Point(8, 8)
        Me.picSearchL.Name = "picSearchL"
        Me.picSearchL.Size = New System.Drawing.Size(33, 28)
        Me.picSearchL.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picSearchL.TabIndex = 4
        Me.picSearchL.TabStop = False
        '
        'picSearchR
        '
        Me.picSearchR.BackgroundImage = My.Resources.Resources.search_right_new3
        Me.picSearchR.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picSearchR.Dock = System.Windows.Forms.DockStyle.Right
        Me.picSearchR.Location = New System.Drawing.Point(170, 8)
        Me.picSearchR.Name = "picSearchR"
        Me.picSearchR.Size = New System.Drawing.Size(12, 28)
        Me.picSearchR.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picSearchR.TabIndex = 5
        Me.picSearchR.TabStop = False
        '
        'lblArrow
        '
        Me.lblArrow.BackColor = System.Drawing.Color.White
        Me.lblArrow.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblArrow.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblArrow.Image = My.Resources.Resources.leftmenu
        Me.lblArrow.Location = New System.Drawing.Point(0, 0)
        Me.lblArrow.Name = "lblArrow"
        Me.lblArrow.NeedOpacity = True
        Me.lblArrow.OpacityColor = System.Drawing.Color.Transparent
        Me.lblArrow.OrgBackColor = System.Drawing.Color.Transparent
        Me.lblArrow.Size = New System.Drawing.Size(45, 48)
        Me.lblArrow.TabIndex = 27
        '
        'pnlcmptop
        '
        Me.pnlcmptop.BackColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.pnlcmptop.Controls.Add(Me.pnlPersonalMsg)
        Me.pnlcmptop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlcmptop.Location = New System.Drawing.Point(0, 0)
        Me.pnlcmptop.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlcmptop.Name = "pnlcmptop"
        Me.pnlcmptop.Size = New System.Drawing.Size(240, 30)
        Me.pnlcmptop.TabIndex = 3
        '
        'pnlPersonalMsg
        '
        Me.pnlPersonalMsg.BackColor = System.Drawing.Color.White
        Me.pnlPersonalMsg.Controls.Add(Me.pnltxtPersonalMsg)
        Me.pnlPersonalMsg.Controls.Add(Me.lblUsername)
        Me.pnlPersonalMsg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlPersonalMsg.Location = New System.Drawing.Point(0, 0)
        Me.pnlPersonalMsg.Name = "pnlPersonalMsg"
        Me.pnlPersonalMsg.Size = New System.Drawing.Size(240, 30)
        Me.pnlPersonalMsg.TabIndex = 18
        '
        'pnltxtPersonalMsg
        '
        Me.pnltxtPersonalMsg.BackColor = System.Drawing.Color.White
        Me.pnltxtPersonalMsg.Controls.Add(Me.lblPersonalmsg)
        Me.pnltxtPersonalMsg.Controls.Add(Me.lblPersonalMsgBottom)
        Me.pnltxtPersonalMsg.Controls.Add(Me.lblPMArrow)
        Me.pnltxtPersonalMsg.Controls.Add(Me.txtPersonalmsg)
        Me.pnltxtPersonalMsg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnltxtPersonalMsg.Location = New System.Drawing.Point(65, 0)
        Me.pnltxtPersonalMsg.Name = "pnltxtPersonalMsg"
        Me.pnltxtPersonalMsg.Padding = New System.Windows.Forms.Padding(0, 5, 0, 5)
        Me.pnltxtPersonalMsg.Size = New System.Drawing.Size(175, 30)
        Me.pnltxtPersonalMsg.TabIndex = 18
        '
        'lblPersonalmsg
        '
        Me.lblPersonalmsg.AutoEllipsis = True
        Me.lblPersonalmsg.BackColor = System.Drawing.Color.White
        Me.lblPersonalmsg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblPersonalmsg.ForeColor = System.Drawing.Color.DarkGray
        Me.lblPersonalmsg.Location = New System.Drawing.Point(0, 5)
        Me.lblPersonalmsg.Margin = New System.Windows.Forms.Padding(0)
        Me.lblPersonalmsg.Name = "lblPersonalmsg"
        Me.lblPersonalmsg.Size = New System.Drawing.Size(153, 20)
        Me.lblPersonalmsg.TabIndex = 24
        Me.lblPersonalmsg.Text = "Enter Personal Message Enter Personal Message "
        Me.lblPersonalmsg.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblPersonalMsgBottom
        '
        Me.lblPersonalMsgBottom.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPersonalMsgBottom.BackColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lblPersonalMsgBottom.Location = New System.Drawing.Point(0, 25)
        Me.lblPersonalMsgBottom.Name = "lblPersonalMsgBottom"
        Me.lblPersonalMsgBottom.Size = New System.Drawing.Size(151, 1)
        Me.lblPersonalMsgBottom.TabIndex = 25
        Me.lblPersonalMsgBottom.Visible = False
        '
        'lblPMArrow
        '
        Me.lblPMArrow.BackColor = System.Drawing.Color.White
        Me.lblPMArrow.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblPMArrow.Image = My.Resources.Resources.arrow2
        Me.lblPMArrow.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPMArrow.Location = New System.Drawing.Point(153, 5)
        Me.lblPMArrow.Name = "lblPMArrow"
        Me.lblPMArrow.Size = New System.Drawing.Size(22, 20)
        Me.lblPMArrow.TabIndex = 6
        '
        'txtPersonalmsg
        '
        Me.txtPersonalmsg.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPersonalmsg.BackColor = System.Drawing.Color.White
        Me.txtPersonalmsg.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtPersonalmsg.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPersonalmsg.Location = New System.Drawing.Point(3, 6)
        Me.txtPersonalmsg.Name = "txtPersonalmsg"
        Me.txtPersonalmsg.Size = New System.Drawing.Size(146, 24)
        Me.txtPersonalmsg.TabIndex = 23
        Me.txtPersonalmsg.TabStop = False
        Me.txtPersonalmsg.Visible = False
        '
        'lblUsername
        '
        Me.lblUsername.AutoEllipsis = True
        Me.lblUsername.BackColor = System.Drawing.Color.White
        Me.lblUsername.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblUsername.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblUsername.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUsername.Location = New System.Drawing.Point(0, 0)
        Me.lblUsername.Margin = New System.Windows.Forms.Padding(0)
        Me.lblUsername.Name = "lblUsername"
        Me.lblUsername.Padding = New System.Windows.Forms.Padding(12, 0, 0, 5)
        Me.lblUsername.Size = New System.Drawing.Size(65, 30)
        Me.lblUsername.TabIndex = 17
        Me.lblUsername.Text = "test"
        Me.lblUsername.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlStatus
        '
        Me.pnlStatus.BackColor = System.Drawing.Color.White
        Me.pnlStatus.Controls.Add(Me.lblServer)
        Me.pnlStatus.Controls.Add(Me.PicRetryIcon)
        Me.pnlStatus.Controls.Add(Me.lblImgstatus)
        Me.pnlStatus.Controls.Add(Me.lblStatus)
        Me.pnlStatus.Controls.Add(Me.lblStatusSep)
        Me.pnlStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlStatus.Location = New System.Drawing.Point(0, 432)
        Me.pnlStatus.Name = "pnlStatus"
        Me.pnlStatus.Size = New System.Drawing.Size(240, 30)
        Me.pnlStatus.TabIndex = 3
        '
        'lblServer
        '
        Me.lblServer.BackColor = System.Drawing.Color.Transparent
        Me.lblServer.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblServer.Image = My.Resources.Resources.ls_disconnect_1
        Me.lblServer.Location = New System.Drawing.Point(181, 1)
        Me.lblServer.Margin = New System.Windows.Forms.Padding(3)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.lblServer.Size = New System.Drawing.Size(32, 29)
        Me.lblServer.TabIndex = 1
        Me.lblServer.Tag = "SS"
        '
        'PicRetryIcon
        '
        Me.PicRetryIcon.BackColor = System.Drawing.Color.Transparent
        Me.PicRetryIcon.Dock = System.Windows.Forms.DockStyle.Right
        Me.PicRetryIcon.Image = My.Resources.Resources.loader_20
        Me.PicRetryIcon.Location = New System.Drawing.Point(213, 1)
        Me.PicRetryIcon.Name = "PicRetryIcon"
        Me.PicRetryIcon.Padding = New System.Windows.Forms.Padding(5, 8, 5, 5)
        Me.PicRetryIcon.Size = New System.Drawing.Size(27, 29)
        Me.PicRetryIcon.TabIndex = 7
        Me.PicRetryIcon.TabStop = False
        Me.PicRetryIcon.Visible = False
        '
        'lblImgstatus
        '
        Me.lblImgstatus.BackColor = System.Drawing.Color.Transparent
        Me.lblImgstatus.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblImgstatus.Image = My.Resources.Resources.arrow2
        Me.lblImgstatus.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblImgstatus.Location = New System.Drawing.Point(65, 1)
        Me.lblImgstatus.Name = "lblImgstatus"
        Me.lblImgstatus.Padding = New System.Windows.Forms.Padding(0, 13, 0, 0)
        Me.lblImgstatus.Size = New System.Drawing.Size(22, 29)
        Me.lblImgstatus.TabIndex = 6
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.BackColor = System.Drawing.Color.Transparent
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblStatus.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.Location = New System.Drawing.Point(0, 1)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Padding = New System.Windows.Forms.Padding(5, 9, 0, 0)
        Me.lblStatus.Size = New System.Drawing.Size(65, 32)
        Me.lblStatus.TabIndex = 5
        Me.lblStatus.Text = "Online"
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'lblStatusSep
        '
        Me.lblStatusSep.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblStatusSep.Location = New System.Drawing.Point(0, 0)
        Me.lblStatusSep.Name = "lblStatusSep"
        Me.lblStatusSep.Size = New System.Drawing.Size(240, 1)
        Me.lblStatusSep.TabIndex = 8
        '
        'pnlRightcenter
        '
        Me.pnlRightcenter.BackColor = System.Drawing.Color.White
        Me.pnlRightcenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlRightcenter.Location = New System.Drawing.Point(0, 30)
        Me.pnlRightcenter.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlRightcenter.Name = "pnlRightcenter"
        Me.pnlRightcenter.Size = New System.Drawing.Size(565, 432)
        Me.pnlRightcenter.TabIndex = 3
        '
        'lblPluginTitle
        '
        Me.lblPluginTitle.AutoEllipsis = True
        Me.lblPluginTitle.BackColor = System.Drawing.Color.FromArgb(CType(CType(250, Byte), Integer), CType(CType(250, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.lblPluginTitle.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblPluginTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblPluginTitle.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPluginTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(99, Byte), Integer), CType(CType(159, Byte), Integer), CType(CType(213, Byte), Integer))
        Me.lblPluginTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblPluginTitle.Margin = New System.Windows.Forms.Padding(0)
        Me.lblPluginTitle.Name = "lblPluginTitle"
        Me.lblPluginTitle.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.lblPluginTitle.Size = New System.Drawing.Size(565, 30)
        Me.lblPluginTitle.TabIndex = 8
        Me.lblPluginTitle.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'stcCenter
        '
        Me.stcCenter.AllowDrop = True
        Me.stcCenter.BackColor = System.Drawing.Color.FromArgb(CType(CType(246, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.stcCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.stcCenter.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.stcCenter.Location = New System.Drawing.Point(4, 34)
        Me.stcCenter.Name = "stcCenter"
        Me.stcCenter.NeedBorder = True
        '
        'stcCenter.Panel1
        '
        Me.stcCenter.Panel1.BackColor = System.Drawing.Color.White
        Me.stcCenter.Panel1.Controls.Add(Me.stcMain)
        Me.stcCenter.Panel1MinSize = 350
        '
        'stcCenter.Panel2
        '
        Me.stcCenter.Panel2.AllowDrop = True
        Me.stcCenter.Panel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(228, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.stcCenter.Panel2.Controls.Add(Me.pnlRightcenter)
        Me.stcCenter.Panel2.Controls.Add(Me.lblPluginTitle)
        Me.stcCenter.Panel2MinSize = 270
        Me.stcCenter.Size = New System.Drawing.Size(919, 462)
        Me.stcCenter.SplitterDistance = 350
        Me.stcCenter.SplitterWidth = 5
        Me.stcCenter.TabIndex = 10
        Me.stcCenter.TabStop = False
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.BackColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.pnlTitlebar.Controls.Add(Me.lblTopSep)
        Me.pnlTitlebar.Controls.Add(Me.lblCmpname)
        Me.pnlTitlebar.Controls.Add(Me.lblTopRest)
        Me.pnlTitlebar.Controls.Add(Me.lblMin)
        Me.pnlTitlebar.Controls.Add(Me.lblMax)
        Me.pnlTitlebar.Controls.Add(Me.lblClose)
        Me.pnlTitlebar.Controls.Add(Me.lblOMicon)
        Me.pnlTitlebar.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTitlebar.Location = New System.Drawing.Point(4, 4)
        Me.pnlTitlebar.Name = "pnlTitlebar"
        Me.pnlTitlebar.Size = New System.Drawing.Size(919, 30)
        Me.pnlTitlebar.TabIndex = 0
        '
        'lblTopSep
        '
        Me.lblTopSep.BackColor = System.Drawing.Color.FromArgb(CType(CType(228, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lblTopSep.ContainerForm = Me
        Me.lblTopSep.CopyTextOnDoubleClick = False
        Me.lblTopSep.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblTopSep.Location = New System.Drawing.Point(512, 0)
        Me.lblTopSep.Name = "lblTopSep"
        Me.lblTopSep.Size = New System.Drawing.Size(1, 30)
        Me.lblTopSep.TabIndex = 20
        '
        'lblCmpname
        '
        Me.lblCmpname.AutoEllipsis = True
        Me.lblCmpname.BackColor = System.Drawing.Color.White
        Me.lblCmpname.ContainerForm = Me
        Me.lblCmpname.CopyTextOnDoubleClick = False
        Me.lblCmpname.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblCmpname.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCmpname.ForeColor = System.Drawing.Color.Black
        Me.lblCmpname.Location = New System.Drawing.Point(40, 0)
        Me.lblCmpname.Name = "lblCmpname"
        Me.lblCmpname.Size = New System.Drawing.Size(473, 30)
        Me.lblCmpname.TabIndex = 18
        Me.lblCmpname.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTopRest
        '
        Me.lblTopRest.BackColor = System.Drawing.Color.FromArgb(CType(CType(228, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lblTopRest.ContainerForm = Me
        Me.lblTopRest.CopyTextOnDoubleClick = False
        Me.lblTopRest.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblTopRest.Location = New System.Drawing.Point(513, 0)
        Me.lblTopRest.Name = "lblTopRest"
        Me.lblTopRest.Size = New System.Drawing.Size(306, 30)
        Me.lblTopRest.TabIndex = 19
        '
        'lblMin
        '
        Me.lblMin.BackColor = System.Drawing.Color.FromArgb(CType(CType(228, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lblMin.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblMin.Image = My.Resources.Resources.min3
        Me.lblMin.Location = New System.Drawing.Point(819, 0)
        Me.lblMin.Name = "lblMin"
        Me.lblMin.Size = New System.Drawing.Size(25, 30)
        Me.lblMin.TabIndex = 2
        '
        'lblMax
        '
        Me.lblMax.BackColor = System.Drawing.Color.FromArgb(CType(CType(228, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lblMax.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblMax.Image = My.Resources.Resources.max3
        Me.lblMax.Location = New System.Drawing.Point(844, 0)
        Me.lblMax.Name = "lblMax"
        Me.lblMax.Size = New System.Drawing.Size(25, 30)
        Me.lblMax.TabIndex = 1
        Me.lblMax.Tag = "Restore"
        '
        'lblClose
        '
        Me.lblClose.BackColor = System.Drawing.Color.FromArgb(CType(CType(228, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lblClose.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblClose.Image = My.Resources.Resources.close3
        Me.lblClose.Location = New System.Drawing.Point(869, 0)
        Me.lblClose.Name = "lblClose"
        Me.lblClose.Size = New System.Drawing.Size(50, 30)
        Me.lblClose.TabIndex = 0
        '
        'lblOMicon
        '
        Me.lblOMicon.BackColor = System.Drawing.Color.White
        Me.lblOMicon.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblOMicon.Image = My.Resources.Resources.OM_icon
        Me.lblOMicon.Location = New System.Drawing.Point(0, 0)
        Me.lblOMicon.Name = "lblOMicon"
        Me.lblOMicon.Size = New System.Drawing.Size(40, 30)
        Me.lblOMicon.TabIndex = 1
        '
        'ToolTip1
        '
        Me.ToolTip1.AutoPopDelay = 5000
        Me.ToolTip1.InitialDelay = 100
        Me.ToolTip1.ReshowDelay = 100
        '
        'mnuPluginsDock
        '
        Me.mnuPluginsDock.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuPluginsDock.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDockRight})
        Me.mnuPluginsDock.Name = "mnuStatus"
        Me.mnuPluginsDock.ShowImageMargin = False
        Me.mnuPluginsDock.Size = New System.Drawing.Size(141, 32)
        '
        'mnuDockRight
        '
        Me.mnuDockRight.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuDockRight.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuDockRight.Name = "mnuDockRight"
        Me.mnuDockRight.Size = New System.Drawing.Size(140, 28)
        Me.mnuDockRight.Text = "Dock Right"
        '
        'frmMain
        '
        Me.AllowDrop = True
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(927, 500)
        Me.Controls.Add(Me.stcCenter)
        Me.Controls.Add(Me.pnlTitlebar)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.MinimumSize = New System.Drawing.Size(300, 500)
        Me.Name = "frmMain"
        Me.Padding = New System.Windows.Forms.Padding(4)
        Me.mnuStatus.ResumeLayout(False)
        Me.mnuTray.ResumeLayout(False)
        Me.stcMain.Panel1.ResumeLayout(False)
        CType(Me.stcMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.stcMain.ResumeLayout(False)
        Me.pnlTools.ResumeLayout(False)
        Me.pnlSearchContainer.ResumeLayout(False)
        Me.pnlSearch.ResumeLayout(False)
        Me.pnlSearch.PerformLayout()
        Me.pnlSearchBorder.ResumeLayout(False)
        Me.pnlSearchBorder.PerformLayout()
        CType(Me.picSearchC, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picSearchL, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picSearchR, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlcmptop.ResumeLayout(False)
        Me.pnlPersonalMsg.ResumeLayout(False)
        Me.pnltxtPersonalMsg.ResumeLayout(False)
        Me.pnltxtPersonalMsg.PerformLayout()
        Me.pnlStatus.ResumeLayout(False)
        Me.pnlStatus.PerformLayout()
        CType(Me.PicRetryIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.stcCenter.Panel1.ResumeLayout(False)
        Me.stcCenter.Panel2.ResumeLayout(False)
        CType(Me.stcCenter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.stcCenter.ResumeLayout(False)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.mnuPluginsDock.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
