Imports OM.Common
Imports OM.Packet
Imports OM.RD
Imports OM.Plugin
Partial Class frmSettings
    Inherits OM.Plugin.frmBorder

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSettings))
        Me.PnlBorder = New System.Windows.Forms.Panel()
        Me.stcSettings = New PrivoRio.SplitContainerEx()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlNetworkk = New System.Windows.Forms.Panel()
        Me.lblLinkserver = New System.Windows.Forms.Label()
        Me.lblnetwork = New System.Windows.Forms.Label()
        Me.pnlOther = New System.Windows.Forms.Panel()
        Me.lblvoicechat = New System.Windows.Forms.Label()
        Me.lblVideochat = New System.Windows.Forms.Label()
        Me.lblRemoteDesktop = New System.Windows.Forms.Label()
        Me.lblGeneral = New System.Windows.Forms.Label()
        Me.lblChat = New System.Windows.Forms.Label()
        Me.lblOther = New System.Windows.Forms.Label()
        Me.pnldisp1 = New System.Windows.Forms.Panel()
        Me.lblChatRooms = New System.Windows.Forms.Label()
        Me.lblCustomGroup = New System.Windows.Forms.Label()
        Me.lblDisplay = New System.Windows.Forms.Label()
        Me.lblFilter = New System.Windows.Forms.Label()
        Me.lblName = New System.Windows.Forms.Label()
        Me.pnlMsg1 = New System.Windows.Forms.Panel()
        Me.lblCustomStatus = New System.Windows.Forms.Label()
        Me.lblEscmsg = New System.Windows.Forms.Label()
        Me.lblPremsg = New System.Windows.Forms.Label()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.PnlleftSettings = New System.Windows.Forms.Panel()
        Me.PnlButton = New System.Windows.Forms.Panel()
        Me.tblButtons = New System.Windows.Forms.TableLayoutPanel()
        Me.lblSaveSettings = New OM.Common.RoundedLabel()
        Me.lblCancelSettings = New OM.Common.RoundedLabel()
        Me.pnlEscape = New System.Windows.Forms.Panel()
        Me.txtEscape = New OM.Common.FlatRoundedTextBox()
        Me.lblEscapeDelete = New System.Windows.Forms.Label()
        Me.lblEscapeAdd = New System.Windows.Forms.Label()
        Me.lblEscapeTitle = New System.Windows.Forms.Label()
        Me.pnlEscapeListBorder = New OM.Common.RoundedPanel()
        Me.lsvEscape = New CustomListView()
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.lblEscape3 = New System.Windows.Forms.Label()
        Me.lblEscape2 = New System.Windows.Forms.Label()
        Me.PnlCustomStatus = New System.Windows.Forms.Panel()
        Me.lblCus2 = New System.Windows.Forms.Label()
        Me.lblCus3 = New System.Windows.Forms.Label()
        Me.cboChat = New OM.Common.Roundedcombobox()
        Me.txtReplyMsg = New OM.Common.FlatRoundedTextBox()
        Me.txtStatus = New OM.Common.FlatRoundedTextBox()
        Me.lblcus1 = New System.Windows.Forms.Label()
        Me.lblCusStatus = New System.Windows.Forms.Label()
        Me.lblCusDelete = New System.Windows.Forms.Label()
        Me.lblCusAdd = New System.Windows.Forms.Label()
        Me.dgvStatus = New System.Windows.Forms.DataGridView()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.pnlVideochat = New System.Windows.Forms.Panel()
        Me.PanelEx1 = New PrivoRio.PanelEx()
        Me.lbltestvideo = New OM.Common.RoundedLabel()
        Me.picvideo = New OM.Common.PictureBoxEx()
        Me.lblVideoRefresh = New System.Windows.Forms.Label()
        Me.gbxvideocode = New System.Windows.Forms.GroupBox()
        Me.cbovbit = New System.Windows.Forms.NumericUpDown()
        Me.trcQuality = New System.Windows.Forms.TrackBar()
        Me.cbovidcodec = New OM.Common.Roundedcombobox()
        Me.lblvbit2 = New System.Windows.Forms.Label()
        Me.lblvbit = New System.Windows.Forms.Label()
        Me.lblvquality = New System.Windows.Forms.Label()
        Me.lblvcode = New System.Windows.Forms.Label()
        Me.pnlVideoDevCard = New OM.Common.RoundedPanel()
        Me.cbovcap = New OM.Common.Roundedcombobox()
        Me.cbovdev = New OM.Common.Roundedcombobox()
        Me.lblvcap = New System.Windows.Forms.Label()
        Me.lblvdev = New System.Windows.Forms.Label()
        Me.lblVideoDevSection = New System.Windows.Forms.Label()
        Me.lblLivePreviewSection = New System.Windows.Forms.Label()
        Me.lblVideochat1 = New System.Windows.Forms.Label()
        Me.PnlChatRooms = New System.Windows.Forms.Panel()
        Me.lblAddCRoom = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.PnlBorderChatRooms = New OM.Common.RoundedPanel()
        Me.flpChatRooms = New OM.Common.RoundedFlowLayoutPanel()
        Me.lblCRoom1 = New System.Windows.Forms.Label()
        Me.pnlLinkserver = New System.Windows.Forms.Panel()
        Me.txtLinkserver = New OM.Common.FlatRoundedTextBox()
        Me.lblLSTitle = New System.Windows.Forms.Label()
        Me.lblLinkserver4 = New System.Windows.Forms.Label()
        Me.lblLS2 = New System.Windows.Forms.Label()
        Me.pnldisplayoptions = New System.Windows.Forms.Panel()
        Me.txtTitle = New OM.Common.FlatRoundedTextBox()
        Me.lblUserTitle = New System.Windows.Forms.Label()
        Me.lblChatAppearance = New OM.Common.RoundedLabel()
        Me.lnkChatAppearance = New System.Windows.Forms.LinkLabel()
        Me.lnkChatBackground = New System.Windows.Forms.LinkLabel()
        Me.cboChatView = New OM.Common.Roundedcombobox()
        Me.chkDarkTheme = New System.Windows.Forms.CheckBox()
        Me.lblChooseTheme = New System.Windows.Forms.Label()
        Me.lblChatView = New System.Windows.Forms.Label()
        Me.chkRecentUsers = New System.Windows.Forms.CheckBox()
        Me.chkFavouriteUsers = New System.Windows.Forms.CheckBox()
        Me.cboWindowView = New OM.Common.Roundedcombobox()
        Me.pctPhoto = New PrivoRio.RoundedCornerPictureBox()
        Me.lblClearPhoto = New System.Windows.Forms.Label()
        Me.lblChangePhoto = New System.Windows.Forms.Label()
        Me.txtPhone = New OM.Common.FlatRoundedTextBox()
        Me.txtEmail = New OM.Common.FlatRoundedTextBox()
        Me.lblVGroup = New System.Windows.Forms.Label()
        Me.lblVDisplayname = New System.Windows.Forms.Label()
        Me.lblWindowView = New System.Windows.Forms.Label()
        Me.chkShowPhoto = New System.Windows.Forms.CheckBox()
        Me.lblChangePassword = New System.Windows.Forms.LinkLabel()
        Me.lblDisplayTitle = New System.Windows.Forms.Label()
        Me.lbldispPhoto = New System.Windows.Forms.Label()
        Me.lblPhone = New System.Windows.Forms.Label()
        Me.lblEmail = New System.Windows.Forms.Label()
        Me.lblGroup = New System.Windows.Forms.Label()
        Me.lblDisplayname = New System.Windows.Forms.Label()
        Me.PnlCustomGroup = New System.Windows.Forms.Panel()
        Me.PnlBorderCustomgroup = New OM.Common.RoundedPanel()
        Me.flpCustomGroup = New OM.Common.RoundedFlowLayoutPanel()
        Me.lblRefreshCusGroup = New System.Windows.Forms.Label()
        Me.picCustomGroupLoad = New System.Windows.Forms.PictureBox()
        Me.lblAddCusGroup = New System.Windows.Forms.Label()
        Me.lblCustomGroup1 = New System.Windows.Forms.Label()
        Me.lblCustomGroup2 = New System.Windows.Forms.Label()
        Me.pnlGeneral = New System.Windows.Forms.Panel()
        Me.lblGeneralTitle = New System.Windows.Forms.Label()
        Me.chkGenexit = New System.Windows.Forms.CheckBox()
        Me.chkGenpopup = New System.Windows.Forms.CheckBox()
        Me.chkStatusPopup = New System.Windows.Forms.CheckBox()
        Me.chkSpellCheck = New System.Windows.Forms.CheckBox()
        Me.chkClickChat = New System.Windows.Forms.CheckBox()
        Me.chkStartup = New System.Windows.Forms.CheckBox()
        Me.chkOfflineUser = New System.Windows.Forms.CheckBox()
        Me.chkSignOut = New System.Windows.Forms.CheckBox()
        Me.pnlIdleCard = New OM.Common.RoundedPanel()
        Me.togIdle = New PrivoRio.ToggleSwitch()
        Me.lblIdleTxt = New System.Windows.Forms.Label()
        Me.cboIdle = New OM.Common.Roundedcombobox()
        Me.lblIdlemin = New System.Windows.Forms.Label()
        Me.pnlIdleSep = New System.Windows.Forms.Panel()
        Me.lblLanguage = New System.Windows.Forms.Label()
        Me.cboLanguage = New OM.Common.Roundedcombobox()
        Me.lblSoundFiles = New System.Windows.Forms.Label()
        Me.lblRestoreDefault = New System.Windows.Forms.LinkLabel()
        Me.pnlSoundCard = New OM.Common.RoundedPanel()
        Me.cboMessageOutputDevices = New OM.Common.Roundedcombobox()
        Me.lblPlaySoundOn = New System.Windows.Forms.Label()
        Me.pnlSoundSep = New System.Windows.Forms.Panel()
        Me.txtBuzz = New OM.Common.FlatRoundedTextBox()
        Me.chkBuzz = New System.Windows.Forms.CheckBox()
        Me.lblBuzzBrowse = New System.Windows.Forms.Label()
        Me.lblBuzzPlay = New System.Windows.Forms.Label()
        Me.txtRing = New OM.Common.FlatRoundedTextBox()
        Me.txtMessage = New OM.Common.FlatRoundedTextBox()
        Me.txtLogout = New OM.Common.FlatRoundedTextBox()
        Me.txtLogin = New OM.Common.FlatRoundedTextBox()
        Me.chkRing = New System.Windows.Forms.CheckBox()
        Me.lblRingBrowse = New System.Windows.Forms.Label()
        Me.lblRingPlay = New System.Windows.Forms.Label()
        Me.chkMessage = New System.Windows.Forms.CheckBox()
        Me.chkSLogout = New System.Windows.Forms.CheckBox()
        Me.chkSlogin = New System.Windows.Forms.CheckBox()
        Me.lblMessageBrowse = New System.Windows.Forms.Label()
        Me.lblLogoutBrowse = New System.Windows.Forms.Label()
        Me.lblLoginBrowse = New System.Windows.Forms.Label()
        Me.lblMessagePlay = New System.Windows.Forms.Label()
        Me.lblLogoutPlay = New System.Windows.Forms.Label()
        Me.lblLoginPlay = New System.Windows.Forms.Label()
        Me.pnlchat = New System.Windows.Forms.Panel()
        Me.lblEmoji = New System.Windows.Forms.Label()
        Me.pnlEmojiCard = New OM.Common.RoundedPanel()
        Me.webEditEmoji = New System.Windows.Forms.WebBrowser()
        Me.lnkResetEmoji = New System.Windows.Forms.LinkLabel()
        Me.chkenterchat = New System.Windows.Forms.CheckBox()
        Me.chkDonotFileAutoDownload = New System.Windows.Forms.CheckBox()
        Me.lblShowNewMessage = New System.Windows.Forms.Label()
        Me.lblArrowChatBottom = New System.Windows.Forms.Label()
        Me.lnkchatbottom = New System.Windows.Forms.LinkLabel()
        Me.chkAutoSwitchNewTab = New System.Windows.Forms.CheckBox()
        Me.lblSaveLogNote = New System.Windows.Forms.Label()
        Me.chkSaveLog = New System.Windows.Forms.CheckBox()
        Me.lnkDownloadLogs = New OM.Common.RoundedLabel()
        Me.cbochatclose = New OM.Common.Roundedcombobox()
        Me.lblchatclosemin = New System.Windows.Forms.Label()
        Me.chkChatclose = New System.Windows.Forms.CheckBox()
        Me.chkAddOffline = New System.Windows.Forms.CheckBox()
        Me.ChkLeaveGC = New System.Windows.Forms.CheckBox()
        Me.lblResetFolder = New OM.Common.RoundedLabel()
        Me.lblOpenFolder = New OM.Common.RoundedLabel()
        Me.lblChangeFolder = New OM.Common.RoundedLabel()
        Me.lblStoragefolder = New System.Windows.Forms.Label()
        Me.lblRecFolderPath = New System.Windows.Forms.Label()
        Me.txtReceivedFolderPath = New OM.Common.FlatRoundedTextBox()
        Me.pnlStorageCard = New OM.Common.RoundedPanel()
        Me.lblStorageIcon = New System.Windows.Forms.Label()
        Me.cboPopup = New OM.Common.Roundedcombobox()
        Me.cboChatHistory = New OM.Common.Roundedcombobox()
        Me.chkPath = New System.Windows.Forms.CheckBox()
        Me.lblChatHistory1 = New System.Windows.Forms.Label()
        Me.chkBottom = New System.Windows.Forms.CheckBox()
        Me.lblChatTitle = New System.Windows.Forms.Label()
        Me.lblPopup = New System.Windows.Forms.Label()
        Me.chkAutocopy = New System.Windows.Forms.CheckBox()
        Me.chkChatidle = New System.Windows.Forms.CheckBox()
        Me.pnlRemoteDesktop = New System.Windows.Forms.Panel()
        Me.pnlRDCard = New OM.Common.RoundedPanel()
        Me.togRemoteControl = New PrivoRio.ToggleSwitch()
        Me.chkcontrol = New System.Windows.Forms.CheckBox()
        Me.lblRDSubtitle = New System.Windows.Forms.Label()
        Me.lblRDTitle = New System.Windows.Forms.Label()
        Me.lblRDIcon = New OM.Common.RoundedLabel()
        Me.lblUpdateIntervalSubtext = New System.Windows.Forms.Label()
        Me.lblColorModeSubtext = New System.Windows.Forms.Label()
        Me.cbointerval = New PrivoRio.FlatNumericupDown()
        Me.cbocolormode = New OM.Common.Roundedcombobox()
        Me.lblUpdateinterval = New System.Windows.Forms.Label()
        Me.lblmsec = New System.Windows.Forms.Label()
        Me.chksharecursor = New System.Windows.Forms.CheckBox()
        Me.lblcolormode = New System.Windows.Forms.Label()
        Me.lblRemoteDesktop1 = New System.Windows.Forms.Label()
        Me.pnlPreset = New System.Windows.Forms.Panel()
        Me.PnlBorderPreset = New OM.Common.RoundedPanel()
        Me.flpPreset = New OM.Common.RoundedFlowLayoutPanel()
        Me.cboPreSend = New OM.Common.Roundedcombobox()
        Me.cboPreKeys = New OM.Common.Roundedcombobox()
        Me.lblActivePresets = New System.Windows.Forms.Label()
        Me.lblPresetAdd = New System.Windows.Forms.Label()
        Me.lblPremsg1 = New System.Windows.Forms.Label()
        Me.lblPremsg2 = New System.Windows.Forms.Label()
        Me.lblPremsg3 = New System.Windows.Forms.Label()
        Me.txtPremsg1 = New OM.Common.FlatRoundedTextBox()
        Me.lblPresetTitle = New System.Windows.Forms.Label()
        Me.lblPresetMsg1 = New System.Windows.Forms.Label()
        Me.pnlHideUser = New System.Windows.Forms.Panel()
        Me.lblhidedepartment = New System.Windows.Forms.Label()
        Me.lblHide1 = New System.Windows.Forms.Label()
        Me.PnlHideUsers = New OM.Common.RoundedPanel()
        Me.FLPHideUser = New System.Windows.Forms.FlowLayoutPanel()
        Me.txtHideUser = New PrivoRio.SearchRoundedTextBox()
        Me.PnlHidedepartments = New OM.Common.RoundedPanel()
        Me.FLPhidegroup = New System.Windows.Forms.FlowLayoutPanel()
        Me.txthidegroup = New PrivoRio.SearchRoundedTextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblFilterTitle = New System.Windows.Forms.Label()
        Me.pnlVoiceChat = New System.Windows.Forms.Panel()
        Me.lblTestVoiceChat = New OM.Common.RoundedLabel()
        Me.lblTextVoiceChatStatus = New System.Windows.Forms.Label()
        Me.lblRefreshSound = New System.Windows.Forms.Label()
        Me.label5 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.trboutputgain = New System.Windows.Forms.TrackBar()
        Me.grbInput = New System.Windows.Forms.GroupBox()
        Me.trbvoiceact = New System.Windows.Forms.TrackBar()
        Me.cboSndinput = New OM.Common.Roundedcombobox()
        Me.label2 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.trbinputgain = New System.Windows.Forms.TrackBar()
        Me.grbOutput = New System.Windows.Forms.GroupBox()
        Me.grbVoiceProcessing = New System.Windows.Forms.GroupBox()
        Me.lblNoiseSuppression = New System.Windows.Forms.Label()
        Me.cboNoiseSuppression = New OM.Common.Roundedcombobox()
        Me.trbvolume = New System.Windows.Forms.TrackBar()
        Me.cboSndoutput = New OM.Common.Roundedcombobox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.rbtWASAPI = New System.Windows.Forms.RadioButton()
        Me.chkechocancel = New System.Windows.Forms.CheckBox()
        Me.rdbwinmm = New System.Windows.Forms.RadioButton()
        Me.rdbdsound = New System.Windows.Forms.RadioButton()
        Me.lblVoiceChat1 = New System.Windows.Forms.Label()
        Me.tmrIncrease = New System.Windows.Forms.Timer(Me.components)
        Me.tmrDecrease = New System.Windows.Forms.Timer(Me.components)
        Me.ofdPhoto = New System.Windows.Forms.OpenFileDialog()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.OFDSound = New System.Windows.Forms.OpenFileDialog()
        Me.mnuchatbottom = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuMessageNotification = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAlertNotification = New System.Windows.Forms.ToolStripMenuItem()
        Me.DataGridViewTextBoxColumn4 = CType(New System.Windows.Forms.DataGridViewTextBoxColumn(), System.Windows.Forms.DataGridViewTextBoxColumn)
        Me.DataGridViewTextBoxColumn5 = CType(New System.Windows.Forms.DataGridViewTextBoxColumn(), System.Windows.Forms.DataGridViewTextBoxColumn)
        Me.DataGridViewTextBoxColumn6 = CType(New System.Windows.Forms.DataGridViewTextBoxColumn(), System.Windows.Forms.DataGridViewTextBoxColumn)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.lblPresetDelete = New System.Windows.Forms.Label()
        Me.gbxvideodev = New System.Windows.Forms.GroupBox()
        Me.pnlTitlebar.SuspendLayout()
        Me.PnlBorder.SuspendLayout()
        CType(Me.stcSettings, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.stcSettings.Panel1.SuspendLayout()
        Me.stcSettings.Panel2.SuspendLayout()
        Me.stcSettings.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.pnlNetworkk.SuspendLayout()
        Me.pnlOther.SuspendLayout()
        Me.pnldisp1.SuspendLayout()
        Me.pnlMsg1.SuspendLayout()
        Me.PnlleftSettings.SuspendLayout()
        Me.PnlButton.SuspendLayout()
        Me.tblButtons.SuspendLayout()
        Me.pnlEscape.SuspendLayout()
        CType(Me.pnlEscapeListBorder, System.Windows.Forms.Control).SuspendLayout()
        Me.PnlCustomStatus.SuspendLayout()
        CType(Me.dgvStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlVideochat.SuspendLayout()
        Me.PanelEx1.SuspendLayout()
        CType(Me.picvideo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbxvideocode.SuspendLayout()
        CType(Me.cbovbit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.trcQuality, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlVideoDevCard.SuspendLayout()
        Me.PnlChatRooms.SuspendLayout()
        CType(Me.PnlBorderChatRooms, System.Windows.Forms.Control).SuspendLayout()
        Me.pnlLinkserver.SuspendLayout()
        Me.pnldisplayoptions.SuspendLayout()
        CType(Me.pctPhoto, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PnlCustomGroup.SuspendLayout()
        CType(Me.PnlBorderCustomgroup, System.Windows.Forms.Control).SuspendLayout()
        CType(Me.picCustomGroupLoad, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlGeneral.SuspendLayout()
        Me.pnlIdleCard.SuspendLayout()
        Me.pnlSoundCard.SuspendLayout()
        Me.pnlchat.SuspendLayout()
        Me.pnlEmojiCard.SuspendLayout()
        Me.pnlStorageCard.SuspendLayout()
        Me.pnlRemoteDesktop.SuspendLayout()
        CType(Me.pnlRDCard, System.Windows.Forms.Control).SuspendLayout()
        Me.pnlPreset.SuspendLayout()
        CType(Me.PnlBorderPreset, System.Windows.Forms.Control).SuspendLayout()
        Me.pnlHideUser.SuspendLayout()
        CType(Me.PnlHideUsers, System.Windows.Forms.Control).SuspendLayout()
        CType(Me.PnlHidedepartments, System.Windows.Forms.Control).SuspendLayout()
        Me.pnlVoiceChat.SuspendLayout()
        CType(Me.trboutputgain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grbInput.SuspendLayout()
        CType(Me.trbvoiceact, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.trbinputgain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grbOutput.SuspendLayout()
        CType(Me.trbvolume, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grbVoiceProcessing.SuspendLayout()
        Me.mnuchatbottom.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        CType(Me.lblTitle, System.Windows.Forms.Control).Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        CType(Me.lblTitle, System.Windows.Forms.Control).Size = New System.Drawing.Size(835, 38)
        CType(Me.lblTitle, System.Windows.Forms.Label).Text = "Settings - PrivoRio"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(895, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(933, 0)
        Me.lblMax.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = CType(resources.GetObject("lblOMicon.Image"), System.Drawing.Image)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(971, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(2, 0)
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.pnlTitlebar.Size = New System.Drawing.Size(1046, 38)
        '
        'PnlBorder
        '
        Me.PnlBorder.BackColor = System.Drawing.Color.White
        Me.PnlBorder.Controls.Add(Me.stcSettings)
        Me.PnlBorder.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlBorder.Location = New System.Drawing.Point(2, 38)
        Me.PnlBorder.Margin = New System.Windows.Forms.Padding(0)
        Me.PnlBorder.MinimumSize = New System.Drawing.Size(225, 0)
        Me.PnlBorder.Name = "PnlBorder"
        Me.PnlBorder.Size = New System.Drawing.Size(1046, 928)
        Me.PnlBorder.TabIndex = 4
        '
        'stcSettings
        '
        Me.stcSettings.BackColor = System.Drawing.Color.White
        Me.stcSettings.Bordercolor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.stcSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.stcSettings.Location = New System.Drawing.Point(0, 0)
        Me.stcSettings.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.stcSettings.Name = "stcSettings"
        Me.stcSettings.NeedBorder = true
        '
        'stcSettings.Panel1
        '
        Me.stcSettings.Panel1.Controls.Add(Me.TableLayoutPanel1)
        '
        'stcSettings.Panel2
        '
        Me.stcSettings.Panel2.Controls.Add(Me.PnlleftSettings)
        Me.stcSettings.Size = New System.Drawing.Size(1046, 928)
        Me.stcSettings.SplitterColor = System.Drawing.Color.Empty
        Me.stcSettings.SplitterDistance = 223
        Me.stcSettings.SplitterWidth = 5
        Me.stcSettings.TabIndex = 10
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(246, Byte), Integer))
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.pnlNetworkk, 0, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.pnlOther, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.pnldisp1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.pnlMsg1, 0, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 6
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(223, 928)
        Me.TableLayoutPanel1.TabIndex = 4
        '
        'pnlNetworkk
        '
        Me.pnlNetworkk.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(246, Byte), Integer))
        Me.pnlNetworkk.Controls.Add(Me.lblLinkserver)
        Me.pnlNetworkk.Controls.Add(Me.lblnetwork)
        Me.pnlNetworkk.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlNetworkk.Location = New System.Drawing.Point(0, 760)
        Me.pnlNetworkk.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlNetworkk.MinimumSize = New System.Drawing.Size(225, 0)
        Me.pnlNetworkk.Name = "pnlNetworkk"
        Me.pnlNetworkk.Size = New System.Drawing.Size(225, 246)
        Me.pnlNetworkk.TabIndex = 5
        '
        'lblLinkserver
        '
        Me.lblLinkserver.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLinkserver.AutoEllipsis = true
        Me.lblLinkserver.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(238, Byte), Integer))
        Me.lblLinkserver.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblLinkserver.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblLinkserver.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblLinkserver.Image = CType(resources.GetObject("lblLinkserver.Image"), System.Drawing.Image)
        Me.lblLinkserver.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblLinkserver.Location = New System.Drawing.Point(0, 47)
        Me.lblLinkserver.Margin = New System.Windows.Forms.Padding(4, 0, 4, 5)
        Me.lblLinkserver.Name = "lblLinkserver"
        Me.lblLinkserver.Padding = New System.Windows.Forms.Padding(35, 0, 0, 0)
        Me.lblLinkserver.Size = New System.Drawing.Size(225, 50)
        Me.lblLinkserver.TabIndex = 10
        Me.lblLinkserver.Text = "          Server Service"
        Me.lblLinkserver.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblLinkserver.Visible = false
        '
        'lblnetwork
        '
        Me.lblnetwork.AutoEllipsis = true
        Me.lblnetwork.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(246, Byte), Integer))
        Me.lblnetwork.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblnetwork.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblnetwork.Font = New System.Drawing.Font("Segoe UI", 11.0!)
        Me.lblnetwork.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblnetwork.Image = CType(resources.GetObject("lblnetwork.Image"), System.Drawing.Image)
        Me.lblnetwork.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblnetwork.Location = New System.Drawing.Point(0, 0)
        Me.lblnetwork.Margin = New System.Windows.Forms.Padding(4, 0, 4, 5)
        Me.lblnetwork.Name = "lblnetwork"
        Me.lblnetwork.Padding = New System.Windows.Forms.Padding(0, 0, 10, 0)
        Me.lblnetwork.Size = New System.Drawing.Size(225, 50)
        Me.lblnetwork.TabIndex = 0
        Me.lblnetwork.Text = "    Network"
        Me.lblnetwork.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlOther
        '
        Me.pnlOther.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(238, Byte), Integer))
        Me.pnlOther.Controls.Add(Me.lblvoicechat)
        Me.pnlOther.Controls.Add(Me.lblVideochat)
        Me.pnlOther.Controls.Add(Me.lblRemoteDesktop)
        Me.pnlOther.Controls.Add(Me.lblGeneral)
        Me.pnlOther.Controls.Add(Me.lblChat)
        Me.pnlOther.Controls.Add(Me.lblOther)
        Me.pnlOther.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlOther.Location = New System.Drawing.Point(0, 473)
        Me.pnlOther.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlOther.MinimumSize = New System.Drawing.Size(237, 0)
        Me.pnlOther.Name = "pnlOther"
        Me.pnlOther.Size = New System.Drawing.Size(237, 287)
        Me.pnlOther.TabIndex = 4
        '
        'lblvoicechat
        '
        Me.lblvoicechat.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblvoicechat.AutoEllipsis = true
        Me.lblvoicechat.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(238, Byte), Integer))
        Me.lblvoicechat.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblvoicechat.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblvoicechat.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblvoicechat.Image = CType(resources.GetObject("lblvoicechat.Image"), System.Drawing.Image)
        Me.lblvoicechat.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblvoicechat.Location = New System.Drawing.Point(0, 235)
        Me.lblvoicechat.Margin = New System.Windows.Forms.Padding(4, 0, 4, 5)
        Me.lblvoicechat.Name = "lblvoicechat"
        Me.lblvoicechat.Padding = New System.Windows.Forms.Padding(35, 0, 0, 0)
        Me.lblvoicechat.Size = New System.Drawing.Size(225, 50)
        Me.lblvoicechat.TabIndex = 11
        Me.lblvoicechat.Text = "          Audio"
        Me.lblvoicechat.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblVideochat
        '
        Me.lblVideochat.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblVideochat.AutoEllipsis = true
        Me.lblVideochat.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(238, Byte), Integer))
        Me.lblVideochat.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblVideochat.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblVideochat.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblVideochat.Image = CType(resources.GetObject("lblVideochat.Image"), System.Drawing.Image)
        Me.lblVideochat.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblVideochat.Location = New System.Drawing.Point(0, 190)
        Me.lblVideochat.Margin = New System.Windows.Forms.Padding(4, 0, 4, 5)
        Me.lblVideochat.Name = "lblVideochat"
        Me.lblVideochat.Padding = New System.Windows.Forms.Padding(35, 0, 0, 0)
        Me.lblVideochat.Size = New System.Drawing.Size(225, 50)
        Me.lblVideochat.TabIndex = 10
        Me.lblVideochat.Text = "          Video"
        Me.lblVideochat.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblRemoteDesktop
        '
        Me.lblRemoteDesktop.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblRemoteDesktop.AutoEllipsis = true
        Me.lblRemoteDesktop.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(238, Byte), Integer))
        Me.lblRemoteDesktop.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblRemoteDesktop.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblRemoteDesktop.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblRemoteDesktop.Image = CType(resources.GetObject("lblRemoteDesktop.Image"), System.Drawing.Image)
        Me.lblRemoteDesktop.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblRemoteDesktop.Location = New System.Drawing.Point(0, 152)
        Me.lblRemoteDesktop.Margin = New System.Windows.Forms.Padding(4, 0, 4, 5)
        Me.lblRemoteDesktop.Name = "lblRemoteDesktop"
        Me.lblRemoteDesktop.Padding = New System.Windows.Forms.Padding(35, 0, 0, 0)
        Me.lblRemoteDesktop.Size = New System.Drawing.Size(225, 50)
        Me.lblRemoteDesktop.TabIndex = 9
        Me.lblRemoteDesktop.Text = "          Remote Desktop"
        Me.lblRemoteDesktop.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblRemoteDesktop.Visible = false
        '
        'lblGeneral
        '
        Me.lblGeneral.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblGeneral.AutoEllipsis = true
        Me.lblGeneral.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(238, Byte), Integer))
        Me.lblGeneral.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblGeneral.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblGeneral.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblGeneral.Image = CType(resources.GetObject("lblGeneral.Image"), System.Drawing.Image)
        Me.lblGeneral.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblGeneral.Location = New System.Drawing.Point(0, 52)
        Me.lblGeneral.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblGeneral.Name = "lblGeneral"
        Me.lblGeneral.Padding = New System.Windows.Forms.Padding(35, 0, 0, 0)
        Me.lblGeneral.Size = New System.Drawing.Size(225, 50)
        Me.lblGeneral.TabIndex = 8
        Me.lblGeneral.Text = "          General"
        Me.lblGeneral.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblGeneral.Visible = false
        '
        'lblChat
        '
        Me.lblChat.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblChat.AutoEllipsis = true
        Me.lblChat.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(238, Byte), Integer))
        Me.lblChat.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblChat.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblChat.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblChat.Image = CType(resources.GetObject("lblChat.Image"), System.Drawing.Image)
        Me.lblChat.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblChat.Location = New System.Drawing.Point(0, 102)
        Me.lblChat.Margin = New System.Windows.Forms.Padding(4, 0, 4, 5)
        Me.lblChat.Name = "lblChat"
        Me.lblChat.Padding = New System.Windows.Forms.Padding(35, 0, 0, 0)
        Me.lblChat.Size = New System.Drawing.Size(225, 50)
        Me.lblChat.TabIndex = 7
        Me.lblChat.Text = "          Chat"
        Me.lblChat.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblChat.Visible = false
        '
        'lblOther
        '
        Me.lblOther.AutoEllipsis = true
        Me.lblOther.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(246, Byte), Integer))
        Me.lblOther.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblOther.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblOther.Font = New System.Drawing.Font("Segoe UI", 11.0!)
        Me.lblOther.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblOther.Image = CType(resources.GetObject("lblOther.Image"), System.Drawing.Image)
        Me.lblOther.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblOther.Location = New System.Drawing.Point(0, 0)
        Me.lblOther.Margin = New System.Windows.Forms.Padding(4, 0, 4, 5)
        Me.lblOther.Name = "lblOther"
        Me.lblOther.Padding = New System.Windows.Forms.Padding(0, 0, 10, 0)
        Me.lblOther.Size = New System.Drawing.Size(237, 50)
        Me.lblOther.TabIndex = 0
        Me.lblOther.Text = "    Other Options"
        Me.lblOther.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnldisp1
        '
        Me.pnldisp1.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(238, Byte), Integer))
        Me.pnldisp1.Controls.Add(Me.lblChatRooms)
        Me.pnldisp1.Controls.Add(Me.lblCustomGroup)
        Me.pnldisp1.Controls.Add(Me.lblDisplay)
        Me.pnldisp1.Controls.Add(Me.lblFilter)
        Me.pnldisp1.Controls.Add(Me.lblName)
        Me.pnldisp1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnldisp1.Location = New System.Drawing.Point(0, 0)
        Me.pnldisp1.Margin = New System.Windows.Forms.Padding(0)
        Me.pnldisp1.MinimumSize = New System.Drawing.Size(225, 0)
        Me.pnldisp1.Name = "pnldisp1"
        Me.pnldisp1.Size = New System.Drawing.Size(225, 263)
        Me.pnldisp1.TabIndex = 0
        '
        'lblChatRooms
        '
        Me.lblChatRooms.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblChatRooms.AutoEllipsis = true
        Me.lblChatRooms.BackColor = System.Drawing.Color.Transparent
        Me.lblChatRooms.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblChatRooms.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblChatRooms.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblChatRooms.Image = CType(resources.GetObject("lblChatRooms.Image"), System.Drawing.Image)
        Me.lblChatRooms.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblChatRooms.Location = New System.Drawing.Point(0, 210)
        Me.lblChatRooms.Margin = New System.Windows.Forms.Padding(4, 0, 4, 5)
        Me.lblChatRooms.Name = "lblChatRooms"
        Me.lblChatRooms.Padding = New System.Windows.Forms.Padding(35, 0, 0, 0)
        Me.lblChatRooms.Size = New System.Drawing.Size(225, 50)
        Me.lblChatRooms.TabIndex = 5
        Me.lblChatRooms.Text = "          Chat Rooms"
        Me.lblChatRooms.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblCustomGroup
        '
        Me.lblCustomGroup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCustomGroup.AutoEllipsis = true
        Me.lblCustomGroup.BackColor = System.Drawing.Color.Transparent
        Me.lblCustomGroup.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCustomGroup.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblCustomGroup.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblCustomGroup.Image = CType(resources.GetObject("lblCustomGroup.Image"), System.Drawing.Image)
        Me.lblCustomGroup.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCustomGroup.Location = New System.Drawing.Point(0, 159)
        Me.lblCustomGroup.Margin = New System.Windows.Forms.Padding(4, 0, 4, 5)
        Me.lblCustomGroup.Name = "lblCustomGroup"
        Me.lblCustomGroup.Padding = New System.Windows.Forms.Padding(35, 0, 0, 0)
        Me.lblCustomGroup.Size = New System.Drawing.Size(225, 50)
        Me.lblCustomGroup.TabIndex = 4
        Me.lblCustomGroup.Text = "          Groups"
        Me.lblCustomGroup.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDisplay
        '
        Me.lblDisplay.AutoEllipsis = true
        Me.lblDisplay.BackColor = System.Drawing.Color.White
        Me.lblDisplay.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblDisplay.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblDisplay.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDisplay.ForeColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(99, Byte), Integer), CType(CType(158, Byte), Integer))
        Me.lblDisplay.Image = CType(resources.GetObject("lblDisplay.Image"), System.Drawing.Image)
        Me.lblDisplay.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblDisplay.Location = New System.Drawing.Point(0, 0)
        Me.lblDisplay.Margin = New System.Windows.Forms.Padding(4, 0, 4, 20)
        Me.lblDisplay.Name = "lblDisplay"
        Me.lblDisplay.Padding = New System.Windows.Forms.Padding(0, 0, 10, 0)
        Me.lblDisplay.Size = New System.Drawing.Size(225, 50)
        Me.lblDisplay.TabIndex = 0
        Me.lblDisplay.Text = "    Display Details"
        Me.lblDisplay.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblFilter
        '
        Me.lblFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFilter.AutoEllipsis = true
        Me.lblFilter.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(238, Byte), Integer))
        Me.lblFilter.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFilter.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblFilter.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblFilter.Image = CType(resources.GetObject("lblFilter.Image"), System.Drawing.Image)
        Me.lblFilter.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblFilter.Location = New System.Drawing.Point(0, 108)
        Me.lblFilter.Margin = New System.Windows.Forms.Padding(4, 0, 4, 5)
        Me.lblFilter.Name = "lblFilter"
        Me.lblFilter.Padding = New System.Windows.Forms.Padding(35, 0, 0, 0)
        Me.lblFilter.Size = New System.Drawing.Size(225, 50)
        Me.lblFilter.TabIndex = 2
        Me.lblFilter.Text = "          Hide Users/Departments"
        Me.lblFilter.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblName
        '
        Me.lblName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblName.AutoEllipsis = true
        Me.lblName.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(238, Byte), Integer))
        Me.lblName.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblName.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblName.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblName.Image = CType(resources.GetObject("lblName.Image"), System.Drawing.Image)
        Me.lblName.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblName.Location = New System.Drawing.Point(0, 52)
        Me.lblName.Margin = New System.Windows.Forms.Padding(4, 0, 4, 5)
        Me.lblName.Name = "lblName"
        Me.lblName.Padding = New System.Windows.Forms.Padding(35, 0, 0, 0)
        Me.lblName.Size = New System.Drawing.Size(225, 50)
        Me.lblName.TabIndex = 1
        Me.lblName.Text = "          Display Options"
        Me.lblName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlMsg1
        '
        Me.pnlMsg1.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(238, Byte), Integer))
        Me.pnlMsg1.Controls.Add(Me.lblCustomStatus)
        Me.pnlMsg1.Controls.Add(Me.lblEscmsg)
        Me.pnlMsg1.Controls.Add(Me.lblPremsg)
        Me.pnlMsg1.Controls.Add(Me.lblMessage)
        Me.pnlMsg1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMsg1.Location = New System.Drawing.Point(0, 263)
        Me.pnlMsg1.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlMsg1.MinimumSize = New System.Drawing.Size(225, 0)
        Me.pnlMsg1.Name = "pnlMsg1"
        Me.pnlMsg1.Size = New System.Drawing.Size(225, 210)
        Me.pnlMsg1.TabIndex = 1
        '
        'lblCustomStatus
        '
        Me.lblCustomStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCustomStatus.AutoEllipsis = true
        Me.lblCustomStatus.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(238, Byte), Integer))
        Me.lblCustomStatus.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCustomStatus.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblCustomStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblCustomStatus.Image = CType(resources.GetObject("lblCustomStatus.Image"), System.Drawing.Image)
        Me.lblCustomStatus.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCustomStatus.Location = New System.Drawing.Point(0, 157)
        Me.lblCustomStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 5)
        Me.lblCustomStatus.Name = "lblCustomStatus"
        Me.lblCustomStatus.Padding = New System.Windows.Forms.Padding(35, 0, 0, 0)
        Me.lblCustomStatus.Size = New System.Drawing.Size(225, 50)
        Me.lblCustomStatus.TabIndex = 4
        Me.lblCustomStatus.Text = "          Custom Status"
        Me.lblCustomStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCustomStatus.Visible = false
        '
        'lblEscmsg
        '
        Me.lblEscmsg.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblEscmsg.AutoEllipsis = true
        Me.lblEscmsg.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(238, Byte), Integer))
        Me.lblEscmsg.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblEscmsg.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblEscmsg.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblEscmsg.Image = CType(resources.GetObject("lblEscmsg.Image"), System.Drawing.Image)
        Me.lblEscmsg.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblEscmsg.Location = New System.Drawing.Point(0, 107)
        Me.lblEscmsg.Margin = New System.Windows.Forms.Padding(4, 0, 4, 5)
        Me.lblEscmsg.Name = "lblEscmsg"
        Me.lblEscmsg.Padding = New System.Windows.Forms.Padding(35, 0, 0, 0)
        Me.lblEscmsg.Size = New System.Drawing.Size(225, 50)
        Me.lblEscmsg.TabIndex = 3
        Me.lblEscmsg.Text = "          Escape Messages"
        Me.lblEscmsg.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblEscmsg.Visible = false
        '
        'lblPremsg
        '
        Me.lblPremsg.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPremsg.AutoEllipsis = true
        Me.lblPremsg.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(238, Byte), Integer))
        Me.lblPremsg.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblPremsg.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblPremsg.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblPremsg.Image = CType(resources.GetObject("lblPremsg.Image"), System.Drawing.Image)
        Me.lblPremsg.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPremsg.Location = New System.Drawing.Point(0, 55)
        Me.lblPremsg.Margin = New System.Windows.Forms.Padding(4, 0, 4, 5)
        Me.lblPremsg.Name = "lblPremsg"
        Me.lblPremsg.Padding = New System.Windows.Forms.Padding(35, 0, 0, 0)
        Me.lblPremsg.Size = New System.Drawing.Size(225, 50)
        Me.lblPremsg.TabIndex = 2
        Me.lblPremsg.Text = "          Preset Messages"
        Me.lblPremsg.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPremsg.Visible = false
        '
        'lblMessage
        '
        Me.lblMessage.AutoEllipsis = true
        Me.lblMessage.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(246, Byte), Integer))
        Me.lblMessage.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblMessage.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblMessage.Font = New System.Drawing.Font("Segoe UI", 11.0!)
        Me.lblMessage.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblMessage.Image = CType(resources.GetObject("lblMessage.Image"), System.Drawing.Image)
        Me.lblMessage.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblMessage.Location = New System.Drawing.Point(0, 0)
        Me.lblMessage.Margin = New System.Windows.Forms.Padding(4, 0, 4, 20)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Padding = New System.Windows.Forms.Padding(0, 0, 10, 0)
        Me.lblMessage.Size = New System.Drawing.Size(225, 50)
        Me.lblMessage.TabIndex = 0
        Me.lblMessage.Text = "    Messages"
        Me.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PnlleftSettings
        '
        Me.PnlleftSettings.Controls.Add(Me.PnlButton)
        Me.PnlleftSettings.Controls.Add(Me.pnlEscape)
        Me.PnlleftSettings.Controls.Add(Me.PnlCustomStatus)
        Me.PnlleftSettings.Controls.Add(Me.pnlVideochat)
        Me.PnlleftSettings.Controls.Add(Me.PnlChatRooms)
        Me.PnlleftSettings.Controls.Add(Me.pnlLinkserver)
        Me.PnlleftSettings.Controls.Add(Me.pnldisplayoptions)
        Me.PnlleftSettings.Controls.Add(Me.PnlCustomGroup)
        Me.PnlleftSettings.Controls.Add(Me.pnlGeneral)
        Me.PnlleftSettings.Controls.Add(Me.pnlchat)
        Me.PnlleftSettings.Controls.Add(Me.pnlRemoteDesktop)
        Me.PnlleftSettings.Controls.Add(Me.pnlPreset)
        Me.PnlleftSettings.Controls.Add(Me.pnlHideUser)
        Me.PnlleftSettings.Controls.Add(Me.pnlVoiceChat)
        Me.PnlleftSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlleftSettings.Location = New System.Drawing.Point(0, 0)
        Me.PnlleftSettings.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PnlleftSettings.Name = "PnlleftSettings"
        Me.PnlleftSettings.Size = New System.Drawing.Size(818, 928)
        Me.PnlleftSettings.TabIndex = 32
        '
        'PnlButton
        '
        Me.PnlButton.BackColor = System.Drawing.Color.White
        Me.PnlButton.Controls.Add(Me.tblButtons)
        Me.PnlButton.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PnlButton.Location = New System.Drawing.Point(0, 866)
        Me.PnlButton.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PnlButton.MinimumSize = New System.Drawing.Size(225, 62)
        Me.PnlButton.Name = "PnlButton"
        Me.PnlButton.Size = New System.Drawing.Size(818, 62)
        Me.PnlButton.TabIndex = 0
        '
        'tblButtons
        '
        Me.tblButtons.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tblButtons.AutoSize = true
        Me.tblButtons.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tblButtons.ColumnCount = 2
        Me.tblButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tblButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tblButtons.Controls.Add(Me.lblSaveSettings, 0, 0)
        Me.tblButtons.Controls.Add(Me.lblCancelSettings, 1, 0)
        Me.tblButtons.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tblButtons.Location = New System.Drawing.Point(632, 17)
        Me.tblButtons.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.tblButtons.Name = "tblButtons"
        Me.tblButtons.RowCount = 1
        Me.tblButtons.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblButtons.Size = New System.Drawing.Size(172, 38)
        Me.tblButtons.TabIndex = 40
        '
        'lblSaveSettings
        '
        Me.lblSaveSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSaveSettings.BackColor = System.Drawing.Color.Transparent
        Me.lblSaveSettings.BorderColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lblSaveSettings.BorderWidth = 0!
        Me.lblSaveSettings.CornerRadius = 5
        Me.lblSaveSettings.FillColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lblSaveSettings.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSaveSettings.ForeColor = System.Drawing.Color.White
        Me.lblSaveSettings.Image = Nothing
        Me.lblSaveSettings.Location = New System.Drawing.Point(4, 0)
        Me.lblSaveSettings.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSaveSettings.Name = "lblSaveSettings"
        Me.lblSaveSettings.Padding = New System.Windows.Forms.Padding(9, 5, 9, 5)
        Me.lblSaveSettings.Size = New System.Drawing.Size(71, 38)
        Me.lblSaveSettings.TabIndex = 38
        Me.lblSaveSettings.Text = "Save"
        Me.lblSaveSettings.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCancelSettings
        '
        Me.lblCancelSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCancelSettings.BackColor = System.Drawing.Color.Transparent
        Me.lblCancelSettings.BorderColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer))
        Me.lblCancelSettings.BorderWidth = 0!
        Me.lblCancelSettings.CornerRadius = 5
        Me.lblCancelSettings.FillColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer))
        Me.lblCancelSettings.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCancelSettings.ForeColor = System.Drawing.Color.Black
        Me.lblCancelSettings.Image = Nothing
        Me.lblCancelSettings.Location = New System.Drawing.Point(83, 0)
        Me.lblCancelSettings.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCancelSettings.Name = "lblCancelSettings"
        Me.lblCancelSettings.Padding = New System.Windows.Forms.Padding(8, 5, 8, 5)
        Me.lblCancelSettings.Size = New System.Drawing.Size(85, 38)
        Me.lblCancelSettings.TabIndex = 39
        Me.lblCancelSettings.Text = "Cancel"
        Me.lblCancelSettings.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlEscape
        '
        Me.pnlEscape.BackColor = System.Drawing.Color.White
        Me.pnlEscape.Controls.Add(Me.txtEscape)
        Me.pnlEscape.Controls.Add(Me.lblEscapeDelete)
        Me.pnlEscape.Controls.Add(Me.lblEscapeAdd)
        Me.pnlEscape.Controls.Add(Me.lblEscapeTitle)
        Me.pnlEscape.Controls.Add(Me.pnlEscapeListBorder)
        Me.pnlEscape.Controls.Add(Me.lblEscape3)
        Me.pnlEscape.Controls.Add(Me.lblEscape2)
        Me.pnlEscape.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlEscape.Location = New System.Drawing.Point(0, 0)
        Me.pnlEscape.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlEscape.Name = "pnlEscape"
        Me.pnlEscape.Size = New System.Drawing.Size(818, 928)
        Me.pnlEscape.TabIndex = 23
        Me.pnlEscape.Visible = false
        '
        'txtEscape
        '
        Me.txtEscape.BackColor = System.Drawing.Color.LightGray
        Me.txtEscape.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtEscape.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtEscape.Location = New System.Drawing.Point(107, 134)
        Me.txtEscape.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.txtEscape.Name = "txtEscape"
        Me.txtEscape.ReadOnly = false
        Me.txtEscape.ShowCloseIcon = false
        Me.txtEscape.ShowSearchIcon = false
        Me.txtEscape.Size = New System.Drawing.Size(493, 38)
        Me.txtEscape.TabIndex = 3
        Me.txtEscape.WaterMarkText = ""
        '
        'lblEscapeDelete
        '
        Me.lblEscapeDelete.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblEscapeDelete.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEscapeDelete.Image = My.Resources.Resources.delete_20px
        Me.lblEscapeDelete.Location = New System.Drawing.Point(622, 180)
        Me.lblEscapeDelete.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblEscapeDelete.Name = "lblEscapeDelete"
        Me.lblEscapeDelete.Size = New System.Drawing.Size(32, 32)
        Me.lblEscapeDelete.TabIndex = 5
        '
        'lblEscapeAdd
        '
        Me.lblEscapeAdd.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblEscapeAdd.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEscapeAdd.Image = CType(resources.GetObject("lblEscapeAdd.Image"), System.Drawing.Image)
        Me.lblEscapeAdd.Location = New System.Drawing.Point(622, 132)
        Me.lblEscapeAdd.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblEscapeAdd.Name = "lblEscapeAdd"
        Me.lblEscapeAdd.Size = New System.Drawing.Size(32, 32)
        Me.lblEscapeAdd.TabIndex = 4
        '
        'lblEscapeTitle
        '
        Me.lblEscapeTitle.AutoSize = true
        Me.lblEscapeTitle.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEscapeTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(209, Byte), Integer))
        Me.lblEscapeTitle.Location = New System.Drawing.Point(24, 15)
        Me.lblEscapeTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblEscapeTitle.Name = "lblEscapeTitle"
        Me.lblEscapeTitle.Size = New System.Drawing.Size(192, 31)
        Me.lblEscapeTitle.TabIndex = 9
        Me.lblEscapeTitle.Text = "Escape Messages"
        '
        'pnlEscapeListBorder
        '
        CType(Me.pnlEscapeListBorder, System.Windows.Forms.Control).BackColor = System.Drawing.Color.Transparent
        Me.pnlEscapeListBorder.BorderColor = System.Drawing.Color.LightGray
        Me.pnlEscapeListBorder.BorderWidth = 1!
        CType(Me.pnlEscapeListBorder, System.Windows.Forms.Control).Controls.Add(Me.lsvEscape)
        Me.pnlEscapeListBorder.CornerRadius = 5
        Me.pnlEscapeListBorder.FillColor = System.Drawing.Color.White
        Me.pnlEscapeListBorder.HideBottomBorder = false
        CType(Me.pnlEscapeListBorder, System.Windows.Forms.Control).Location = New System.Drawing.Point(24, 182)
        CType(Me.pnlEscapeListBorder, System.Windows.Forms.Control).Name = "pnlEscapeListBorder"
        CType(Me.pnlEscapeListBorder, System.Windows.Forms.Control).Padding = New System.Windows.Forms.Padding(3)
        CType(Me.pnlEscapeListBorder, System.Windows.Forms.Control).Size = New System.Drawing.Size(573, 196)
        CType(Me.pnlEscapeListBorder, System.Windows.Forms.Control).TabIndex = 65
        '
        'lsvEscape
        '
        Me.lsvEscape.BorderClr = System.Drawing.Color.LightGray
        Me.lsvEscape.BorderSize = 1
        Me.lsvEscape.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lsvEscape.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader4})
        Me.lsvEscape.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lsvEscape.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lsvEscape.FullRowSelect = true
        Me.lsvEscape.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lsvEscape.Location = New System.Drawing.Point(3, 3)
        Me.lsvEscape.Margin = New System.Windows.Forms.Padding(0)
        Me.lsvEscape.Name = "lsvEscape"
        Me.lsvEscape.Size = New System.Drawing.Size(567, 190)
        Me.lsvEscape.TabIndex = 4
        Me.lsvEscape.UseCompatibleStateImageBehavior = false
        Me.lsvEscape.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Width = 290
        '
        'lblEscape3
        '
        Me.lblEscape3.AutoSize = true
        Me.lblEscape3.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        InitializeComponentPart2()
        InitializeComponentPart3()
        InitializeComponentPart4()
    End Sub

End Class
