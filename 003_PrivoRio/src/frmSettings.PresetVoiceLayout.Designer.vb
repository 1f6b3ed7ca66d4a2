Partial Class frmSettings
    Inherits OM.Plugin.frmBorder

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart4()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSettings))
        Me.chkcontrol.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkcontrol.Location = New System.Drawing.Point(594, 30)
        Me.chkcontrol.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkcontrol.Name = "chkcontrol"
        Me.chkcontrol.Size = New System.Drawing.Size(15, 14)
        Me.chkcontrol.TabIndex = 42
        Me.chkcontrol.UseVisualStyleBackColor = True
        Me.chkcontrol.Visible = False
        '
        'lblRDSubtitle
        '
        Me.lblRDSubtitle.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblRDSubtitle.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRDSubtitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(107, Byte), Integer), CType(CType(114, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblRDSubtitle.Location = New System.Drawing.Point(68, 40)
        Me.lblRDSubtitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRDSubtitle.Name = "lblRDSubtitle"
        Me.lblRDSubtitle.Size = New System.Drawing.Size(500, 34)
        Me.lblRDSubtitle.TabIndex = 66
        Me.lblRDSubtitle.Text = "Allow remote users to take control of your mouse and keyboard."
        '
        'lblRDTitle
        '
        Me.lblRDTitle.AutoSize = True
        Me.lblRDTitle.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblRDTitle.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblRDTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(15, Byte), Integer), CType(CType(23, Byte), Integer), CType(CType(42, Byte), Integer))
        Me.lblRDTitle.Location = New System.Drawing.Point(68, 14)
        Me.lblRDTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRDTitle.Name = "lblRDTitle"
        Me.lblRDTitle.Size = New System.Drawing.Size(195, 25)
        Me.lblRDTitle.TabIndex = 65
        Me.lblRDTitle.Text = "Remote Control Access"
        '
        'lblRDIcon
        '
        Me.lblRDIcon.BackColor = System.Drawing.Color.Transparent
        Me.lblRDIcon.BorderColor = System.Drawing.Color.FromArgb(CType(CType(219, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(254, Byte), Integer))
        Me.lblRDIcon.BorderWidth = 1.0!
        Me.lblRDIcon.CornerRadius = 5
        Me.lblRDIcon.FillColor = System.Drawing.Color.FromArgb(CType(CType(219, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(254, Byte), Integer))
        Me.lblRDIcon.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblRDIcon.ForeColor = System.Drawing.Color.White
        Me.lblRDIcon.Image = CType(resources.GetObject("lblRDIcon.Image"), System.Drawing.Image)
        Me.lblRDIcon.Location = New System.Drawing.Point(14, 23)
        Me.lblRDIcon.Margin = New System.Windows.Forms.Padding(0)
        Me.lblRDIcon.Name = "lblRDIcon"
        Me.lblRDIcon.Size = New System.Drawing.Size(42, 42)
        Me.lblRDIcon.TabIndex = 64
        '
        'lblUpdateIntervalSubtext
        '
        Me.lblUpdateIntervalSubtext.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUpdateIntervalSubtext.ForeColor = System.Drawing.Color.FromArgb(CType(CType(107, Byte), Integer), CType(CType(114, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblUpdateIntervalSubtext.Location = New System.Drawing.Point(24, 152)
        Me.lblUpdateIntervalSubtext.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblUpdateIntervalSubtext.Name = "lblUpdateIntervalSubtext"
        Me.lblUpdateIntervalSubtext.Size = New System.Drawing.Size(350, 23)
        Me.lblUpdateIntervalSubtext.TabIndex = 62
        Me.lblUpdateIntervalSubtext.Text = "Refresh rate in milliseconds"
        '
        'lblColorModeSubtext
        '
        Me.lblColorModeSubtext.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblColorModeSubtext.ForeColor = System.Drawing.Color.FromArgb(CType(CType(107, Byte), Integer), CType(CType(114, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblColorModeSubtext.Location = New System.Drawing.Point(24, 90)
        Me.lblColorModeSubtext.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblColorModeSubtext.Name = "lblColorModeSubtext"
        Me.lblColorModeSubtext.Size = New System.Drawing.Size(350, 23)
        Me.lblColorModeSubtext.TabIndex = 61
        Me.lblColorModeSubtext.Text = "Balance quality and speed"
        '
        'cbointerval
        '
        Me.cbointerval.BackColor = System.Drawing.Color.Transparent
        Me.cbointerval.Location = New System.Drawing.Point(430, 129)
        Me.cbointerval.Margin = New System.Windows.Forms.Padding(6)
        Me.cbointerval.Name = "cbointerval"
        Me.cbointerval.Size = New System.Drawing.Size(150, 34)
        Me.cbointerval.TabIndex = 41
        '
        'cbocolormode
        '
        Me.cbocolormode.BackColor = System.Drawing.Color.Transparent
        Me.cbocolormode.ComboBoxEnabled = True
        Me.cbocolormode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbocolormode.FlatBackColor = System.Drawing.Color.Transparent
        Me.cbocolormode.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbocolormode.HideBottomBorder = False
        Me.cbocolormode.Location = New System.Drawing.Point(430, 62)
        Me.cbocolormode.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.cbocolormode.Name = "cbocolormode"
        Me.cbocolormode.Size = New System.Drawing.Size(240, 39)
        Me.cbocolormode.TabIndex = 40
        '
        'lblUpdateinterval
        '
        Me.lblUpdateinterval.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblUpdateinterval.ForeColor = System.Drawing.Color.FromArgb(CType(CType(15, Byte), Integer), CType(CType(23, Byte), Integer), CType(CType(42, Byte), Integer))
        Me.lblUpdateinterval.Location = New System.Drawing.Point(24, 125)
        Me.lblUpdateinterval.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblUpdateinterval.Name = "lblUpdateinterval"
        Me.lblUpdateinterval.Size = New System.Drawing.Size(300, 28)
        Me.lblUpdateinterval.TabIndex = 52
        Me.lblUpdateinterval.Text = "Update Interval"
        '
        'lblmsec
        '
        Me.lblmsec.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblmsec.ForeColor = System.Drawing.Color.FromArgb(CType(CType(107, Byte), Integer), CType(CType(114, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblmsec.Location = New System.Drawing.Point(588, 136)
        Me.lblmsec.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblmsec.Name = "lblmsec"
        Me.lblmsec.Size = New System.Drawing.Size(55, 22)
        Me.lblmsec.TabIndex = 51
        Me.lblmsec.Text = "MSEC"
        '
        'chksharecursor
        '
        Me.chksharecursor.AutoSize = True
        Me.chksharecursor.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chksharecursor.Location = New System.Drawing.Point(24, 205)
        Me.chksharecursor.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chksharecursor.Name = "chksharecursor"
        Me.chksharecursor.Size = New System.Drawing.Size(196, 27)
        Me.chksharecursor.TabIndex = 43
        Me.chksharecursor.Text = "Share desktop cursor"
        Me.chksharecursor.UseVisualStyleBackColor = True
        Me.chksharecursor.Visible = False
        '
        'lblcolormode
        '
        Me.lblcolormode.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblcolormode.ForeColor = System.Drawing.Color.FromArgb(CType(CType(15, Byte), Integer), CType(CType(23, Byte), Integer), CType(CType(42, Byte), Integer))
        Me.lblcolormode.Location = New System.Drawing.Point(24, 68)
        Me.lblcolormode.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblcolormode.Name = "lblcolormode"
        Me.lblcolormode.Size = New System.Drawing.Size(300, 23)
        Me.lblcolormode.TabIndex = 46
        Me.lblcolormode.Text = "Color Mode"
        '
        'lblRemoteDesktop1
        '
        Me.lblRemoteDesktop1.AutoSize = True
        Me.lblRemoteDesktop1.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRemoteDesktop1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(209, Byte), Integer))
        Me.lblRemoteDesktop1.Location = New System.Drawing.Point(24, 15)
        Me.lblRemoteDesktop1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRemoteDesktop1.Name = "lblRemoteDesktop1"
        Me.lblRemoteDesktop1.Size = New System.Drawing.Size(182, 31)
        Me.lblRemoteDesktop1.TabIndex = 17
        Me.lblRemoteDesktop1.Text = "Remote Desktop"
        '
        'pnlPreset
        '
        Me.pnlPreset.BackColor = System.Drawing.Color.White
        Me.pnlPreset.Controls.Add(Me.PnlBorderPreset)
        Me.pnlPreset.Controls.Add(Me.cboPreSend)
        Me.pnlPreset.Controls.Add(Me.cboPreKeys)
        Me.pnlPreset.Controls.Add(Me.lblActivePresets)
        Me.pnlPreset.Controls.Add(Me.lblPresetAdd)
        Me.pnlPreset.Controls.Add(Me.lblPremsg1)
        Me.pnlPreset.Controls.Add(Me.lblPremsg2)
        Me.pnlPreset.Controls.Add(Me.lblPremsg3)
        Me.pnlPreset.Controls.Add(Me.txtPremsg1)
        Me.pnlPreset.Controls.Add(Me.lblPresetTitle)
        Me.pnlPreset.Controls.Add(Me.lblPresetMsg1)
        Me.pnlPreset.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlPreset.Location = New System.Drawing.Point(0, 0)
        Me.pnlPreset.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlPreset.Name = "pnlPreset"
        Me.pnlPreset.Size = New System.Drawing.Size(818, 928)
        Me.pnlPreset.TabIndex = 14
        Me.pnlPreset.Visible = False
        '
        'PnlBorderPreset
        '
        Me.PnlBorderPreset.BackColor = System.Drawing.Color.Transparent
        Me.PnlBorderPreset.BorderColor = System.Drawing.Color.LightGray
        Me.PnlBorderPreset.BorderWidth = 1.0!
        Me.PnlBorderPreset.Controls.Add(Me.flpPreset)
        Me.PnlBorderPreset.CornerRadius = 5
        Me.PnlBorderPreset.FillColor = System.Drawing.Color.White
        Me.PnlBorderPreset.HideBottomBorder = False
        Me.PnlBorderPreset.Location = New System.Drawing.Point(24, 254)
        Me.PnlBorderPreset.Name = "PnlBorderPreset"
        Me.PnlBorderPreset.Padding = New System.Windows.Forms.Padding(4)
        Me.PnlBorderPreset.Size = New System.Drawing.Size(650, 300)
        Me.PnlBorderPreset.TabIndex = 0
        '
        'flpPreset
        '
        Me.flpPreset.AutoScroll = True
        Me.flpPreset.BackColor = System.Drawing.Color.White
        Me.flpPreset.BorderColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(220, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.flpPreset.CornerRadius = 5
        Me.flpPreset.Dock = System.Windows.Forms.DockStyle.Fill
        Me.flpPreset.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.flpPreset.Location = New System.Drawing.Point(4, 4)
        Me.flpPreset.Name = "flpPreset"
        Me.flpPreset.Size = New System.Drawing.Size(642, 292)
        Me.flpPreset.TabIndex = 0
        Me.flpPreset.WrapContents = False
        '
        'cboPreSend
        '
        Me.cboPreSend.BackColor = System.Drawing.Color.White
        Me.cboPreSend.ComboBoxEnabled = True
        Me.cboPreSend.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPreSend.FlatBackColor = System.Drawing.Color.White
        Me.cboPreSend.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboPreSend.HideBottomBorder = False
        Me.cboPreSend.Location = New System.Drawing.Point(482, 162)
        Me.cboPreSend.Margin = New System.Windows.Forms.Padding(0)
        Me.cboPreSend.Name = "cboPreSend"
        Me.cboPreSend.Size = New System.Drawing.Size(126, 39)
        Me.cboPreSend.TabIndex = 2
        '
        'cboPreKeys
        '
        Me.cboPreKeys.BackColor = System.Drawing.Color.White
        Me.cboPreKeys.ComboBoxEnabled = True
        Me.cboPreKeys.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPreKeys.FlatBackColor = System.Drawing.Color.White
        Me.cboPreKeys.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboPreKeys.HideBottomBorder = False
        Me.cboPreKeys.Location = New System.Drawing.Point(321, 162)
        Me.cboPreKeys.Margin = New System.Windows.Forms.Padding(0)
        Me.cboPreKeys.Name = "cboPreKeys"
        Me.cboPreKeys.Size = New System.Drawing.Size(130, 39)
        Me.cboPreKeys.TabIndex = 1
        '
        'lblActivePresets
        '
        Me.lblActivePresets.Font = New System.Drawing.Font("Segoe UI", 8.0!, System.Drawing.FontStyle.Bold)
        Me.lblActivePresets.ForeColor = System.Drawing.Color.DarkGray
        Me.lblActivePresets.Location = New System.Drawing.Point(24, 218)
        Me.lblActivePresets.Name = "lblActivePresets"
        Me.lblActivePresets.Size = New System.Drawing.Size(250, 28)
        Me.lblActivePresets.TabIndex = 1
        Me.lblActivePresets.Text = "ACTIVE PRESETS"
        '
        'lblPresetAdd
        '
        Me.lblPresetAdd.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblPresetAdd.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPresetAdd.Image = CType(resources.GetObject("lblPresetAdd.Image"), System.Drawing.Image)
        Me.lblPresetAdd.Location = New System.Drawing.Point(643, 170)
        Me.lblPresetAdd.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPresetAdd.Name = "lblPresetAdd"
        Me.lblPresetAdd.Size = New System.Drawing.Size(32, 32)
        Me.lblPresetAdd.TabIndex = 3
        Me.lblPresetAdd.Tag = "A"
        '
        'lblPremsg1
        '
        Me.lblPremsg1.AutoEllipsis = True
        Me.lblPremsg1.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPremsg1.Location = New System.Drawing.Point(24, 138)
        Me.lblPremsg1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPremsg1.Name = "lblPremsg1"
        Me.lblPremsg1.Size = New System.Drawing.Size(290, 22)
        Me.lblPremsg1.TabIndex = 3
        Me.lblPremsg1.Text = "Preset Message"
        '
        'lblPremsg2
        '
        Me.lblPremsg2.AutoEllipsis = True
        Me.lblPremsg2.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPremsg2.Location = New System.Drawing.Point(334, 138)
        Me.lblPremsg2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPremsg2.Name = "lblPremsg2"
        Me.lblPremsg2.Size = New System.Drawing.Size(120, 22)
        Me.lblPremsg2.TabIndex = 4
        Me.lblPremsg2.Text = "Shortcut"
        '
        'lblPremsg3
        '
        Me.lblPremsg3.AutoEllipsis = True
        Me.lblPremsg3.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPremsg3.Location = New System.Drawing.Point(493, 138)
        Me.lblPremsg3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPremsg3.Name = "lblPremsg3"
        Me.lblPremsg3.Size = New System.Drawing.Size(110, 22)
        Me.lblPremsg3.TabIndex = 5
        Me.lblPremsg3.Text = "Instant Send"
        '
        'txtPremsg1
        '
        Me.txtPremsg1.BackColor = System.Drawing.Color.LightGray
        Me.txtPremsg1.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtPremsg1.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPremsg1.Location = New System.Drawing.Point(24, 165)
        Me.txtPremsg1.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.txtPremsg1.Name = "txtPremsg1"
        Me.txtPremsg1.ReadOnly = False
        Me.txtPremsg1.ShowCloseIcon = False
        Me.txtPremsg1.ShowSearchIcon = False
        Me.txtPremsg1.Size = New System.Drawing.Size(276, 38)
        Me.txtPremsg1.TabIndex = 0
        Me.txtPremsg1.WaterMarkText = ""
        '
        'lblPresetTitle
        '
        Me.lblPresetTitle.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.lblPresetTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(209, Byte), Integer))
        Me.lblPresetTitle.Location = New System.Drawing.Point(24, 15)
        Me.lblPresetTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPresetTitle.Name = "lblPresetTitle"
        Me.lblPresetTitle.Size = New System.Drawing.Size(286, CHAT_ROOM_ITEM_NATURAL_HEIGHT)
        Me.lblPresetTitle.TabIndex = 10
        Me.lblPresetTitle.Text = "Preset Messages"
        '
        'lblPresetMsg1
        '
        Me.lblPresetMsg1.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.lblPresetMsg1.ForeColor = System.Drawing.Color.Black
        Me.lblPresetMsg1.Location = New System.Drawing.Point(24, 69)
        Me.lblPresetMsg1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPresetMsg1.Name = "lblPresetMsg1"
        Me.lblPresetMsg1.Size = New System.Drawing.Size(580, 57)
        Me.lblPresetMsg1.TabIndex = 11
        Me.lblPresetMsg1.Text = "Preset Messages are the user defined messages for Chatting. Build your own preset " & _
    "messages and its relevant shortcut Keys."
        '
        'pnlHideUser
        '
        Me.pnlHideUser.BackColor = System.Drawing.Color.White
        Me.pnlHideUser.Controls.Add(Me.lblhidedepartment)
        Me.pnlHideUser.Controls.Add(Me.lblHide1)
        Me.pnlHideUser.Controls.Add(Me.PnlHideUsers)
        Me.pnlHideUser.Controls.Add(Me.PnlHidedepartments)
        Me.pnlHideUser.Controls.Add(Me.Label3)
        Me.pnlHideUser.Controls.Add(Me.lblFilterTitle)
        Me.pnlHideUser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlHideUser.Location = New System.Drawing.Point(0, 0)
        Me.pnlHideUser.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlHideUser.Name = "pnlHideUser"
        Me.pnlHideUser.Size = New System.Drawing.Size(818, 928)
        Me.pnlHideUser.TabIndex = 13
        Me.pnlHideUser.Visible = False
        '
        'lblhidedepartment
        '
        Me.lblhidedepartment.AutoSize = True
        Me.lblhidedepartment.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.lblhidedepartment.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblhidedepartment.Location = New System.Drawing.Point(24, 415)
        Me.lblhidedepartment.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblhidedepartment.Name = "lblhidedepartment"
        Me.lblhidedepartment.Size = New System.Drawing.Size(454, 25)
        Me.lblhidedepartment.TabIndex = 23
        Me.lblhidedepartment.Text = "List of departments you wish to hide in your display list."
        Me.lblhidedepartment.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblHide1
        '
        Me.lblHide1.AutoSize = True
        Me.lblHide1.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.lblHide1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblHide1.Location = New System.Drawing.Point(24, 52)
        Me.lblHide1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblHide1.Name = "lblHide1"
        Me.lblHide1.Size = New System.Drawing.Size(390, 25)
        Me.lblHide1.TabIndex = 22
        Me.lblHide1.Text = "List of users you wish to hide in your display list"
        Me.lblHide1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PnlHideUsers
        '
        Me.PnlHideUsers.BackColor = System.Drawing.Color.Transparent
        Me.PnlHideUsers.BorderColor = System.Drawing.Color.LightGray
        Me.PnlHideUsers.BorderWidth = 1.5!
        Me.PnlHideUsers.Controls.Add(Me.FLPHideUser)
        Me.PnlHideUsers.Controls.Add(Me.txtHideUser)
        Me.PnlHideUsers.CornerRadius = 5
        Me.PnlHideUsers.FillColor = System.Drawing.Color.White
        Me.PnlHideUsers.HideBottomBorder = False
        Me.PnlHideUsers.Location = New System.Drawing.Point(24, 83)
        Me.PnlHideUsers.Name = "PnlHideUsers"
        Me.PnlHideUsers.Padding = New System.Windows.Forms.Padding(2)
        Me.PnlHideUsers.Size = New System.Drawing.Size(624, 258)
        Me.PnlHideUsers.TabIndex = 20
        '
        'FLPHideUser
        '
        Me.FLPHideUser.AutoScroll = True
        Me.FLPHideUser.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.FLPHideUser.Location = New System.Drawing.Point(10, 64)
        Me.FLPHideUser.Name = "FLPHideUser"
        Me.FLPHideUser.Size = New System.Drawing.Size(602, 180)
        Me.FLPHideUser.TabIndex = 19
        '
        'txtHideUser
        '
        Me.txtHideUser.BackColor = System.Drawing.Color.Transparent
        Me.txtHideUser.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtHideUser.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtHideUser.IsGroupSearch = False
        Me.txtHideUser.Location = New System.Drawing.Point(12, 13)
        Me.txtHideUser.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.txtHideUser.Name = "txtHideUser"
        Me.txtHideUser.ReadOnly = False
        Me.txtHideUser.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtHideUser.ShowCloseIcon = False
        Me.txtHideUser.ShowSearchIcon = True
        Me.txtHideUser.Size = New System.Drawing.Size(600, 37)
        Me.txtHideUser.TabIndex = 18
        Me.txtHideUser.WaterMarkText = "Search by name"
        '
        'PnlHidedepartments
        '
        Me.PnlHidedepartments.AutoScroll = True
        Me.PnlHidedepartments.BackColor = System.Drawing.Color.Transparent
        Me.PnlHidedepartments.BorderColor = System.Drawing.Color.LightGray
        Me.PnlHidedepartments.BorderWidth = 1.5!
        Me.PnlHidedepartments.Controls.Add(Me.FLPhidegroup)
        Me.PnlHidedepartments.Controls.Add(Me.txthidegroup)
        Me.PnlHidedepartments.CornerRadius = 5
        Me.PnlHidedepartments.FillColor = System.Drawing.Color.White
        Me.PnlHidedepartments.HideBottomBorder = False
        Me.PnlHidedepartments.Location = New System.Drawing.Point(24, 451)
        Me.PnlHidedepartments.Name = "PnlHidedepartments"
        Me.PnlHidedepartments.Padding = New System.Windows.Forms.Padding(2)
        Me.PnlHidedepartments.Size = New System.Drawing.Size(624, 258)
        Me.PnlHidedepartments.TabIndex = 21
        '
        'FLPhidegroup
        '
        Me.FLPhidegroup.AutoScroll = True
        Me.FLPhidegroup.Location = New System.Drawing.Point(11, 62)
        Me.FLPhidegroup.Name = "FLPhidegroup"
        Me.FLPhidegroup.Size = New System.Drawing.Size(602, 180)
        Me.FLPhidegroup.TabIndex = 19
        '
        'txthidegroup
        '
        Me.txthidegroup.AutoSize = True
        Me.txthidegroup.BackColor = System.Drawing.Color.Transparent
        Me.txthidegroup.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txthidegroup.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txthidegroup.IsGroupSearch = True
        Me.txthidegroup.Location = New System.Drawing.Point(12, 14)
        Me.txthidegroup.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.txthidegroup.Name = "txthidegroup"
        Me.txthidegroup.ReadOnly = False
        Me.txthidegroup.ShowCloseIcon = False
        Me.txthidegroup.ShowSearchIcon = True
        Me.txthidegroup.Size = New System.Drawing.Size(600, 37)
        Me.txthidegroup.TabIndex = 18
        Me.txthidegroup.WaterMarkText = "Search by department"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Segoe UI Light", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Label3.ForeColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(209, Byte), Integer))
        Me.Label3.Location = New System.Drawing.Point(24, 378)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(214, 32)
        Me.Label3.TabIndex = 17
        Me.Label3.Text = "Hide Departments"
        '
        'lblFilterTitle
        '
        Me.lblFilterTitle.AutoSize = True
        Me.lblFilterTitle.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.lblFilterTitle.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.lblFilterTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(209, Byte), Integer))
        Me.lblFilterTitle.Location = New System.Drawing.Point(24, 15)
        Me.lblFilterTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblFilterTitle.Name = "lblFilterTitle"
        Me.lblFilterTitle.Size = New System.Drawing.Size(124, 31)
        Me.lblFilterTitle.TabIndex = 8
        Me.lblFilterTitle.Text = "Hide Users"
        '
        'pnlVoiceChat
        '
        Me.pnlVoiceChat.BackColor = System.Drawing.Color.White
        Me.pnlVoiceChat.Controls.Add(Me.lblTestVoiceChat)
        Me.pnlVoiceChat.Controls.Add(Me.lblTextVoiceChatStatus)
        Me.pnlVoiceChat.Controls.Add(Me.lblRefreshSound)
        Me.pnlVoiceChat.Controls.Add(Me.label5)
        Me.pnlVoiceChat.Controls.Add(Me.Label1)
        Me.pnlVoiceChat.Controls.Add(Me.trboutputgain)
        Me.pnlVoiceChat.Controls.Add(Me.grbInput)
        Me.pnlVoiceChat.Controls.Add(Me.trbinputgain)
        Me.pnlVoiceChat.Controls.Add(Me.grbOutput)
        Me.pnlVoiceChat.Controls.Add(Me.grbVoiceProcessing)
        Me.pnlVoiceChat.Controls.Add(Me.rbtWASAPI)
        Me.pnlVoiceChat.Controls.Add(Me.chkechocancel)
        Me.pnlVoiceChat.Controls.Add(Me.rdbwinmm)
        Me.pnlVoiceChat.Controls.Add(Me.rdbdsound)
        Me.pnlVoiceChat.Controls.Add(Me.lblVoiceChat1)
        Me.pnlVoiceChat.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlVoiceChat.Location = New System.Drawing.Point(0, 0)
        Me.pnlVoiceChat.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlVoiceChat.Name = "pnlVoiceChat"
        Me.pnlVoiceChat.Size = New System.Drawing.Size(818, 928)
        Me.pnlVoiceChat.TabIndex = 52
        Me.pnlVoiceChat.Visible = False
        '
        'lblTestVoiceChat
        '
        Me.lblTestVoiceChat.BackColor = System.Drawing.Color.Transparent
        Me.lblTestVoiceChat.BorderColor = System.Drawing.Color.Transparent
        Me.lblTestVoiceChat.BorderWidth = 0.0!
        Me.lblTestVoiceChat.CornerRadius = 5
        Me.lblTestVoiceChat.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblTestVoiceChat.FillColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblTestVoiceChat.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.lblTestVoiceChat.ForeColor = System.Drawing.Color.White
        Me.lblTestVoiceChat.Image = Nothing
        Me.lblTestVoiceChat.Location = New System.Drawing.Point(24, 352)
        Me.lblTestVoiceChat.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTestVoiceChat.Name = "lblTestVoiceChat"
        Me.lblTestVoiceChat.Size = New System.Drawing.Size(115, 38)
        Me.lblTestVoiceChat.TabIndex = 30
        Me.lblTestVoiceChat.Text = "Test Voice"
        '
        'lblTextVoiceChatStatus
        '
        Me.lblTextVoiceChatStatus.AutoSize = True
        Me.lblTextVoiceChatStatus.ForeColor = System.Drawing.Color.Red
        Me.lblTextVoiceChatStatus.Location = New System.Drawing.Point(24, 403)
        Me.lblTextVoiceChatStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTextVoiceChatStatus.Name = "lblTextVoiceChatStatus"
        Me.lblTextVoiceChatStatus.Size = New System.Drawing.Size(135, 20)
        Me.lblTextVoiceChatStatus.TabIndex = 32
        Me.lblTextVoiceChatStatus.Text = "Test Voice Status"
        Me.lblTextVoiceChatStatus.Visible = False
        '
        'lblRefreshSound
        '
        Me.lblRefreshSound.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblRefreshSound.Image = CType(resources.GetObject("lblRefreshSound.Image"), System.Drawing.Image)
        Me.lblRefreshSound.Location = New System.Drawing.Point(617, 103)
        Me.lblRefreshSound.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRefreshSound.Name = "lblRefreshSound"
        Me.lblRefreshSound.Size = New System.Drawing.Size(24, 25)
        Me.lblRefreshSound.TabIndex = 29
        '
        'label5
        '
        Me.label5.AutoSize = True
        Me.label5.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.label5.Location = New System.Drawing.Point(24, 600)
        Me.label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.label5.Name = "label5"
        Me.label5.Size = New System.Drawing.Size(105, 23)
        Me.label5.TabIndex = 7
        Me.label5.Text = "Gain Output"
        Me.label5.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(24, 546)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(91, 23)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Gain Input"
        Me.Label1.Visible = False
        '
        'trboutputgain
        '
        Me.trboutputgain.AutoSize = False
        Me.trboutputgain.Location = New System.Drawing.Point(250, 594)
        Me.trboutputgain.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.trboutputgain.Maximum = 32000
        Me.trboutputgain.Name = "trboutputgain"
        Me.trboutputgain.Size = New System.Drawing.Size(360, 38)
        Me.trboutputgain.TabIndex = 19
        Me.trboutputgain.TickStyle = System.Windows.Forms.TickStyle.None
        Me.trboutputgain.Visible = False
        '
        'grbInput
        '
        Me.grbInput.Controls.Add(Me.trbvoiceact)
        Me.grbInput.Controls.Add(Me.cboSndinput)
        Me.grbInput.Controls.Add(Me.label2)
        Me.grbInput.Controls.Add(Me.Label6)
        Me.grbInput.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grbInput.Location = New System.Drawing.Point(24, 62)
        Me.grbInput.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.grbInput.Name = "grbInput"
        Me.grbInput.Padding = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.grbInput.Size = New System.Drawing.Size(585, 85)
        Me.grbInput.TabIndex = 27
        Me.grbInput.TabStop = False
        Me.grbInput.Text = "Microphone"
        '
        'trbvoiceact
        '
        Me.trbvoiceact.AutoSize = False
        Me.trbvoiceact.Location = New System.Drawing.Point(214, 84)
        Me.trbvoiceact.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.trbvoiceact.Maximum = 100
        Me.trbvoiceact.Minimum = 1
        Me.trbvoiceact.Name = "trbvoiceact"
        Me.trbvoiceact.Size = New System.Drawing.Size(360, 35)
        Me.trbvoiceact.TabIndex = 2
        Me.trbvoiceact.TickStyle = System.Windows.Forms.TickStyle.None
        Me.trbvoiceact.Value = 1
        Me.trbvoiceact.Visible = False
        '
        'cboSndinput
        '
        Me.cboSndinput.BackColor = System.Drawing.Color.Transparent
        Me.cboSndinput.ComboBoxEnabled = True
        Me.cboSndinput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSndinput.FlatBackColor = System.Drawing.Color.Transparent
        Me.cboSndinput.HideBottomBorder = False
        Me.cboSndinput.Location = New System.Drawing.Point(135, 32)
        Me.cboSndinput.Margin = New System.Windows.Forms.Padding(0)
        Me.cboSndinput.Name = "cboSndinput"
        Me.cboSndinput.Size = New System.Drawing.Size(428, 39)
        Me.cboSndinput.TabIndex = 1
        '
        'label2
        '
        Me.label2.AutoSize = True
        Me.label2.Location = New System.Drawing.Point(9, 84)
        Me.label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(175, 23)
        Me.label2.TabIndex = 5
        Me.label2.Text = "Voice Activation Level"
        Me.label2.Visible = False
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(9, 38)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(111, 23)
        Me.Label6.TabIndex = 21
        Me.Label6.Text = "Input Device"
        '
        'trbinputgain
        '
        Me.trbinputgain.AutoSize = False
        Me.trbinputgain.Location = New System.Drawing.Point(248, 542)
        Me.trbinputgain.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.trbinputgain.Maximum = 32000
        Me.trbinputgain.Name = "trbinputgain"
        Me.trbinputgain.Size = New System.Drawing.Size(360, 38)
        Me.trbinputgain.TabIndex = 7
        Me.trbinputgain.TickStyle = System.Windows.Forms.TickStyle.None
        Me.trbinputgain.Visible = False
        '
        'grbOutput
        '
        Me.grbOutput.Controls.Add(Me.trbvolume)
        Me.grbOutput.Controls.Add(Me.cboSndoutput)
        Me.grbOutput.Controls.Add(Me.Label8)
        Me.grbOutput.Controls.Add(Me.Label7)
        Me.grbOutput.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grbOutput.Location = New System.Drawing.Point(24, 157)
        Me.grbOutput.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.grbOutput.Name = "grbOutput"
        Me.grbOutput.Padding = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.grbOutput.Size = New System.Drawing.Size(585, 85)
        Me.grbOutput.TabIndex = 28
        Me.grbOutput.TabStop = False
        Me.grbOutput.Text = "Speaker"
        '
        'trbvolume
        '
        Me.trbvolume.AutoSize = False
        Me.trbvolume.Location = New System.Drawing.Point(214, 84)
        Me.trbvolume.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.trbvolume.LargeChange = 100
        Me.trbvolume.Maximum = 4000
        Me.trbvolume.SmallChange = 25
        Me.trbvolume.Name = "trbvolume"
        Me.trbvolume.Size = New System.Drawing.Size(360, 38)
        Me.trbvolume.TabIndex = 4
        Me.trbvolume.TickStyle = System.Windows.Forms.TickStyle.None
        Me.trbvolume.Value = 1000
        Me.trbvolume.Visible = False
        '
        'cboSndoutput
        '
        Me.cboSndoutput.BackColor = System.Drawing.Color.Transparent
        Me.cboSndoutput.ComboBoxEnabled = True
        Me.cboSndoutput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSndoutput.FlatBackColor = System.Drawing.Color.Transparent
        Me.cboSndoutput.Font = New System.Drawing.Font("Segoe UI", 8.0!)
        Me.cboSndoutput.HideBottomBorder = False
        Me.cboSndoutput.Location = New System.Drawing.Point(135, 32)
        Me.cboSndoutput.Margin = New System.Windows.Forms.Padding(0)
        Me.cboSndoutput.Name = "cboSndoutput"
        Me.cboSndoutput.Size = New System.Drawing.Size(428, 39)
        Me.cboSndoutput.TabIndex = 3
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(9, 84)
        Me.Label8.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(125, 23)
        Me.Label8.TabIndex = 6
        Me.Label8.Text = "Speaker Volume"
        Me.Label8.Visible = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(9, 38)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(125, 23)
        Me.Label7.TabIndex = 23
        Me.Label7.Text = "Output Device"
        '
        'grbVoiceProcessing
        '
        Me.grbVoiceProcessing.Controls.Add(Me.lblNoiseSuppression)
        Me.grbVoiceProcessing.Controls.Add(Me.cboNoiseSuppression)
        Me.grbVoiceProcessing.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grbVoiceProcessing.Location = New System.Drawing.Point(24, 252)
        Me.grbVoiceProcessing.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.grbVoiceProcessing.Name = "grbVoiceProcessing"
        Me.grbVoiceProcessing.Padding = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.grbVoiceProcessing.Size = New System.Drawing.Size(585, 85)
        Me.grbVoiceProcessing.TabIndex = 29
        Me.grbVoiceProcessing.TabStop = False
        Me.grbVoiceProcessing.Text = "Noise Suppression"
        '
        'lblNoiseSuppression
        '
        Me.lblNoiseSuppression.AutoSize = True
        Me.lblNoiseSuppression.Location = New System.Drawing.Point(9, 38)
        Me.lblNoiseSuppression.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblNoiseSuppression.Name = "lblNoiseSuppression"
        Me.lblNoiseSuppression.Size = New System.Drawing.Size(150, 23)
        Me.lblNoiseSuppression.TabIndex = 0
        Me.lblNoiseSuppression.Text = "Level"
        '
        'cboNoiseSuppression
        '
        Me.cboNoiseSuppression.BackColor = System.Drawing.Color.Transparent
        Me.cboNoiseSuppression.ComboBoxEnabled = True
        Me.cboNoiseSuppression.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboNoiseSuppression.FlatBackColor = System.Drawing.Color.Transparent
        Me.cboNoiseSuppression.HideBottomBorder = False
        Me.cboNoiseSuppression.Location = New System.Drawing.Point(135, 32)
        Me.cboNoiseSuppression.Margin = New System.Windows.Forms.Padding(0)
        Me.cboNoiseSuppression.Name = "cboNoiseSuppression"
        Me.cboNoiseSuppression.Size = New System.Drawing.Size(428, 39)
        Me.cboNoiseSuppression.TabIndex = 1
        '
        'rbtWASAPI
        '
        Me.rbtWASAPI.AutoSize = True
        Me.rbtWASAPI.Checked = True
        Me.rbtWASAPI.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbtWASAPI.Location = New System.Drawing.Point(24, 500)
        Me.rbtWASAPI.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.rbtWASAPI.Name = "rbtWASAPI"
        Me.rbtWASAPI.Size = New System.Drawing.Size(215, 27)
        Me.rbtWASAPI.TabIndex = 18
        Me.rbtWASAPI.TabStop = True
        Me.rbtWASAPI.Text = "Windows Audio Session"
        Me.rbtWASAPI.UseVisualStyleBackColor = True
        Me.rbtWASAPI.Visible = False
        '
        'chkechocancel
        '
        Me.chkechocancel.AutoSize = True
        Me.chkechocancel.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkechocancel.Location = New System.Drawing.Point(24, 62)
        Me.chkechocancel.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkechocancel.Name = "chkechocancel"
        Me.chkechocancel.Size = New System.Drawing.Size(450, 27)
        Me.chkechocancel.TabIndex = 0
        Me.chkechocancel.Text = "Enable echo cancellation (remove echo from speakers)"
        Me.chkechocancel.UseVisualStyleBackColor = True
        Me.chkechocancel.Visible = False
        '
        'rdbwinmm
        '
        Me.rdbwinmm.AutoSize = True
        Me.rdbwinmm.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdbwinmm.Location = New System.Drawing.Point(410, 500)
        Me.rdbwinmm.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.rdbwinmm.Name = "rdbwinmm"
        Me.rdbwinmm.Size = New System.Drawing.Size(177, 27)
        Me.rdbwinmm.TabIndex = 20
        Me.rdbwinmm.Text = "Windows Standard"
        Me.rdbwinmm.UseVisualStyleBackColor = True
        Me.rdbwinmm.Visible = False
        '
        'rdbdsound
        '
        Me.rdbdsound.AutoSize = True
        Me.rdbdsound.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdbdsound.Location = New System.Drawing.Point(264, 500)
        Me.rdbdsound.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.rdbdsound.Name = "rdbdsound"
        Me.rdbdsound.Size = New System.Drawing.Size(129, 27)
        Me.rdbdsound.TabIndex = 19
        Me.rdbdsound.Text = "DirectSound"
        Me.rdbdsound.UseVisualStyleBackColor = True
        Me.rdbdsound.Visible = False
        '
        'lblVoiceChat1
        '
        Me.lblVoiceChat1.AutoSize = True
        Me.lblVoiceChat1.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVoiceChat1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(209, Byte), Integer))
        Me.lblVoiceChat1.Location = New System.Drawing.Point(24, 15)
        Me.lblVoiceChat1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblVoiceChat1.Name = "lblVoiceChat1"
        Me.lblVoiceChat1.Size = New System.Drawing.Size(113, 31)
        Me.lblVoiceChat1.TabIndex = 17
        Me.lblVoiceChat1.Text = "Voice Call"
        '
        'tmrIncrease
        '
        Me.tmrIncrease.Interval = 50
        '
        'tmrDecrease
        '
        Me.tmrDecrease.Interval = 50
        '
        'ofdPhoto
        '
        Me.ofdPhoto.FileName = "OpenFileDialog1"
        '
        'ToolTip1
        '
        Me.ToolTip1.AutoPopDelay = 5000
        Me.ToolTip1.InitialDelay = 100
        Me.ToolTip1.ReshowDelay = 100
        Me.ToolTip1.ShowAlways = True
        '
        'mnuchatbottom
        '
        Me.mnuchatbottom.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuchatbottom.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMessageNotification, Me.mnuAlertNotification})
        Me.mnuchatbottom.Name = "mnuNotes"
        Me.mnuchatbottom.ShowImageMargin = False
        Me.mnuchatbottom.Size = New System.Drawing.Size(130, 64)
        '
        'mnuMessageNotification
        '
        Me.mnuMessageNotification.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuMessageNotification.Name = "mnuMessageNotification"
        Me.mnuMessageNotification.Size = New System.Drawing.Size(129, 30)
        Me.mnuMessageNotification.Text = "Message"
        '
        'mnuAlertNotification
        '
        Me.mnuAlertNotification.CheckOnClick = True
        Me.mnuAlertNotification.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuAlertNotification.Name = "mnuAlertNotification"
        Me.mnuAlertNotification.Size = New System.Drawing.Size(129, 30)
        Me.mnuAlertNotification.Text = "Alert"
        '
        'DataGridViewTextBoxColumn4
        '
        Me.DataGridViewTextBoxColumn4.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn4.HeaderText = "Status"
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        Me.DataGridViewTextBoxColumn4.ReadOnly = True
        '
        'DataGridViewTextBoxColumn5
        '
        Me.DataGridViewTextBoxColumn5.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn5.HeaderText = "ReplyMessage"
        Me.DataGridViewTextBoxColumn5.Name = "DataGridViewTextBoxColumn5"
        Me.DataGridViewTextBoxColumn5.ReadOnly = True
        '
        'DataGridViewTextBoxColumn6
        '
        Me.DataGridViewTextBoxColumn6.HeaderText = "Window"
        Me.DataGridViewTextBoxColumn6.Name = "DataGridViewTextBoxColumn6"
        Me.DataGridViewTextBoxColumn6.ReadOnly = True
        Me.DataGridViewTextBoxColumn6.Width = 80
        '
        'lblPresetDelete
        '
        Me.lblPresetDelete.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblPresetDelete.Image = CType(resources.GetObject("lblPresetDelete.Image"), System.Drawing.Image)
        Me.lblPresetDelete.Location = New System.Drawing.Point(675, 172)
        Me.lblPresetDelete.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPresetDelete.Name = "lblPresetDelete"
        Me.lblPresetDelete.Size = New System.Drawing.Size(32, 32)
        Me.lblPresetDelete.TabIndex = 4
        '
        'gbxvideodev
        '
        Me.gbxvideodev.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbxvideodev.Location = New System.Drawing.Point(39, 69)
        Me.gbxvideodev.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.gbxvideodev.Name = "gbxvideodev"
        Me.gbxvideodev.Padding = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.gbxvideodev.Size = New System.Drawing.Size(579, 131)
        Me.gbxvideodev.TabIndex = 46
        Me.gbxvideodev.TabStop = False
        Me.gbxvideodev.Text = "Video Devices"
        Me.gbxvideodev.Visible = False
        '
        'frmSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1050, 968)
        Me.Controls.Add(Me.PnlBorder)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(6)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSettings"
        Me.Padding = New System.Windows.Forms.Padding(2, 0, 2, 2)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.PnlBorder, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.PnlBorder.ResumeLayout(False)
        Me.stcSettings.Panel1.ResumeLayout(False)
        Me.stcSettings.Panel2.ResumeLayout(False)
        CType(Me.stcSettings, System.ComponentModel.ISupportInitialize).EndInit()
        Me.stcSettings.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.pnlNetworkk.ResumeLayout(False)
        Me.pnlOther.ResumeLayout(False)
        Me.pnldisp1.ResumeLayout(False)
        Me.pnlMsg1.ResumeLayout(False)
        Me.PnlleftSettings.ResumeLayout(False)
        Me.PnlButton.ResumeLayout(False)
        Me.PnlButton.PerformLayout()
        Me.tblButtons.ResumeLayout(False)
        Me.pnlEscape.ResumeLayout(False)
        Me.pnlEscape.PerformLayout()
        Me.pnlEscapeListBorder.ResumeLayout(False)
        Me.PnlCustomStatus.ResumeLayout(False)
        Me.PnlCustomStatus.PerformLayout()
        CType(Me.dgvStatus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlVideochat.ResumeLayout(False)
        Me.pnlVideochat.PerformLayout()
        Me.PanelEx1.ResumeLayout(False)
        CType(Me.picvideo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbxvideocode.ResumeLayout(False)
        Me.gbxvideocode.PerformLayout()
        CType(Me.cbovbit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.trcQuality, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlVideoDevCard.ResumeLayout(False)
        Me.pnlVideoDevCard.PerformLayout()
        Me.PnlChatRooms.ResumeLayout(False)
        Me.PnlBorderChatRooms.ResumeLayout(False)
        Me.pnlLinkserver.ResumeLayout(False)
        Me.pnlLinkserver.PerformLayout()
        Me.pnldisplayoptions.ResumeLayout(False)
        Me.pnldisplayoptions.PerformLayout()
        CType(Me.pctPhoto, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PnlCustomGroup.ResumeLayout(False)
        Me.PnlBorderCustomgroup.ResumeLayout(False)
        CType(Me.picCustomGroupLoad, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlGeneral.ResumeLayout(False)
        Me.pnlGeneral.PerformLayout()
        Me.pnlIdleCard.ResumeLayout(False)
        Me.pnlIdleCard.PerformLayout()
        Me.pnlSoundCard.ResumeLayout(False)
        Me.pnlSoundCard.PerformLayout()
        Me.pnlchat.ResumeLayout(False)
        Me.pnlchat.PerformLayout()
        Me.pnlEmojiCard.ResumeLayout(False)
        Me.pnlEmojiCard.PerformLayout()
        Me.pnlStorageCard.ResumeLayout(False)
        Me.pnlRemoteDesktop.ResumeLayout(False)
        Me.pnlRemoteDesktop.PerformLayout()
        Me.pnlRDCard.ResumeLayout(False)
        Me.pnlRDCard.PerformLayout()
        Me.pnlPreset.ResumeLayout(False)
        Me.PnlBorderPreset.ResumeLayout(False)
        Me.pnlHideUser.ResumeLayout(False)
        Me.pnlHideUser.PerformLayout()
        Me.PnlHideUsers.ResumeLayout(False)
        Me.PnlHidedepartments.ResumeLayout(False)
        Me.PnlHidedepartments.PerformLayout()
        Me.pnlVoiceChat.ResumeLayout(False)
        Me.pnlVoiceChat.PerformLayout()
        CType(Me.trboutputgain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grbInput.ResumeLayout(False)
        Me.grbInput.PerformLayout()
        CType(Me.trbvoiceact, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.trbinputgain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grbOutput.ResumeLayout(False)
        Me.grbOutput.PerformLayout()
        CType(Me.trbvolume, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grbVoiceProcessing.ResumeLayout(False)
        Me.grbVoiceProcessing.PerformLayout()
        Me.mnuchatbottom.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
