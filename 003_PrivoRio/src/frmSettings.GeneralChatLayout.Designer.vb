Partial Class frmSettings
    Inherits OM.Plugin.frmBorder

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart3()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSettings))
        Me.pnlGeneral.Controls.Add(Me.lblRestoreDefault)
        Me.pnlGeneral.Controls.Add(Me.pnlSoundCard)
        Me.pnlGeneral.AutoScroll = True
        Me.pnlGeneral.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlGeneral.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlGeneral.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.pnlGeneral.Location = New System.Drawing.Point(0, 0)
        Me.pnlGeneral.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlGeneral.Name = "pnlGeneral"
        Me.pnlGeneral.Size = New System.Drawing.Size(818, 928)
        Me.pnlGeneral.TabIndex = 27
        Me.pnlGeneral.Visible = False
        '
        'lblGeneralTitle
        '
        Me.lblGeneralTitle.AutoSize = True
        Me.lblGeneralTitle.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.lblGeneralTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(209, Byte), Integer))
        Me.lblGeneralTitle.Location = New System.Drawing.Point(24, 18)
        Me.lblGeneralTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblGeneralTitle.Name = "lblGeneralTitle"
        Me.lblGeneralTitle.Size = New System.Drawing.Size(93, 31)
        Me.lblGeneralTitle.TabIndex = 43
        Me.lblGeneralTitle.Text = "General"
        '
        'chkGenexit
        '
        Me.chkGenexit.AutoSize = True
        Me.chkGenexit.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkGenexit.Location = New System.Drawing.Point(24, 58)
        Me.chkGenexit.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkGenexit.Name = "chkGenexit"
        Me.chkGenexit.Size = New System.Drawing.Size(492, 29)
        Me.chkGenexit.TabIndex = 0
        Me.chkGenexit.Text = "Always ask me confirmation, when exit out of Messenger."
        Me.chkGenexit.UseVisualStyleBackColor = True
        '
        'chkGenpopup
        '
        Me.chkGenpopup.AutoSize = True
        Me.chkGenpopup.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkGenpopup.Location = New System.Drawing.Point(24, 94)
        Me.chkGenpopup.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkGenpopup.Name = "chkGenpopup"
        Me.chkGenpopup.Size = New System.Drawing.Size(434, 29)
        Me.chkGenpopup.TabIndex = 1
        Me.chkGenpopup.Text = "Show popup message when a user enters or exits."
        Me.chkGenpopup.UseVisualStyleBackColor = True
        '
        'chkStatusPopup
        '
        Me.chkStatusPopup.AutoSize = True
        Me.chkStatusPopup.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkStatusPopup.Location = New System.Drawing.Point(24, 130)
        Me.chkStatusPopup.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkStatusPopup.Name = "chkStatusPopup"
        Me.chkStatusPopup.Size = New System.Drawing.Size(541, 29)
        Me.chkStatusPopup.TabIndex = 2
        Me.chkStatusPopup.Text = "Show notification pop-up message for status other than online."
        Me.chkStatusPopup.UseVisualStyleBackColor = True
        '
        'chkSpellCheck
        '
        Me.chkSpellCheck.AutoSize = True
        Me.chkSpellCheck.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSpellCheck.Location = New System.Drawing.Point(24, 166)
        Me.chkSpellCheck.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkSpellCheck.Name = "chkSpellCheck"
        Me.chkSpellCheck.Size = New System.Drawing.Size(200, 29)
        Me.chkSpellCheck.TabIndex = 3
        Me.chkSpellCheck.Text = "Enable Spell Checker"
        Me.chkSpellCheck.UseVisualStyleBackColor = True
        '
        'chkClickChat
        '
        Me.chkClickChat.AutoSize = True
        Me.chkClickChat.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkClickChat.Location = New System.Drawing.Point(24, 202)
        Me.chkClickChat.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkClickChat.Name = "chkClickChat"
        Me.chkClickChat.Size = New System.Drawing.Size(278, 29)
        Me.chkClickChat.TabIndex = 4
        Me.chkClickChat.Text = "Single click on the user to chat"
        Me.chkClickChat.UseVisualStyleBackColor = True
        '
        'chkStartup
        '
        Me.chkStartup.AutoSize = True
        Me.chkStartup.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkStartup.Location = New System.Drawing.Point(24, 238)
        Me.chkStartup.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkStartup.Name = "chkStartup"
        Me.chkStartup.Size = New System.Drawing.Size(372, 29)
        Me.chkStartup.TabIndex = 5
        Me.chkStartup.Text = "Load at Windows startup (recommended)."
        Me.chkStartup.UseVisualStyleBackColor = True
        '
        'chkOfflineUser
        '
        Me.chkOfflineUser.AutoSize = True
        Me.chkOfflineUser.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkOfflineUser.Location = New System.Drawing.Point(24, 274)
        Me.chkOfflineUser.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkOfflineUser.Name = "chkOfflineUser"
        Me.chkOfflineUser.Size = New System.Drawing.Size(386, 29)
        Me.chkOfflineUser.TabIndex = 6
        Me.chkOfflineUser.Text = "Show offline users in a separate department"
        Me.chkOfflineUser.UseVisualStyleBackColor = True
        '
        'chkSignOut
        '
        Me.chkSignOut.AutoSize = True
        Me.chkSignOut.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSignOut.Location = New System.Drawing.Point(24, 310)
        Me.chkSignOut.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkSignOut.Name = "chkSignOut"
        Me.chkSignOut.Size = New System.Drawing.Size(212, 29)
        Me.chkSignOut.TabIndex = 7
        Me.chkSignOut.Text = "Sign out of all devices"
        Me.chkSignOut.UseVisualStyleBackColor = True
        '
        'pnlIdleCard
        '
        Me.pnlIdleCard.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(249, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.pnlIdleCard.BorderColor = System.Drawing.Color.FromArgb(CType(CType(209, Byte), Integer), CType(CType(213, Byte), Integer), CType(CType(219, Byte), Integer))
        Me.pnlIdleCard.BorderWidth = 1.0!
        Me.pnlIdleCard.Controls.Add(Me.togIdle)
        Me.pnlIdleCard.Controls.Add(Me.lblIdleTxt)
        Me.pnlIdleCard.Controls.Add(Me.cboIdle)
        Me.pnlIdleCard.Controls.Add(Me.lblIdlemin)
        Me.pnlIdleCard.Controls.Add(Me.pnlIdleSep)
        Me.pnlIdleCard.Controls.Add(Me.lblLanguage)
        Me.pnlIdleCard.Controls.Add(Me.cboLanguage)
        Me.pnlIdleCard.CornerRadius = 5
        Me.pnlIdleCard.Location = New System.Drawing.Point(24, 346)
        Me.pnlIdleCard.Name = "pnlIdleCard"
        Me.pnlIdleCard.Size = New System.Drawing.Size(660, 114)
        Me.pnlIdleCard.TabIndex = 51
        '
        'togIdle
        '
        Me.togIdle.Checked = False
        Me.togIdle.Cursor = System.Windows.Forms.Cursors.Hand
        Me.togIdle.Location = New System.Drawing.Point(12, 16)
        Me.togIdle.Name = "togIdle"
        Me.togIdle.Size = New System.Drawing.Size(44, 24)
        Me.togIdle.TabIndex = 0
        '
        'lblIdleTxt
        '
        Me.lblIdleTxt.AutoSize = True
        Me.lblIdleTxt.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIdleTxt.Location = New System.Drawing.Point(64, 16)
        Me.lblIdleTxt.Name = "lblIdleTxt"
        Me.lblIdleTxt.Size = New System.Drawing.Size(340, 25)
        Me.lblIdleTxt.TabIndex = 1
        Me.lblIdleTxt.Text = "Show my Status as 'Idle' if I'm inactive for"
        '
        'cboIdle
        '
        Me.cboIdle.BackColor = System.Drawing.Color.Transparent
        Me.cboIdle.ComboBoxEnabled = True
        Me.cboIdle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboIdle.FlatBackColor = System.Drawing.Color.Transparent
        Me.cboIdle.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboIdle.HideBottomBorder = False
        Me.cboIdle.Location = New System.Drawing.Point(477, 6)
        Me.cboIdle.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.cboIdle.Name = "cboIdle"
        Me.cboIdle.Size = New System.Drawing.Size(80, 39)
        Me.cboIdle.TabIndex = 9
        '
        'lblIdlemin
        '
        Me.lblIdlemin.AutoEllipsis = True
        Me.lblIdlemin.AutoSize = True
        Me.lblIdlemin.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIdlemin.Location = New System.Drawing.Point(570, 17)
        Me.lblIdlemin.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblIdlemin.Name = "lblIdlemin"
        Me.lblIdlemin.Size = New System.Drawing.Size(71, 23)
        Me.lblIdlemin.TabIndex = 9
        Me.lblIdlemin.Text = "minutes"
        '
        'pnlIdleSep
        '
        Me.pnlIdleSep.BackColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.pnlIdleSep.Location = New System.Drawing.Point(10, 55)
        Me.pnlIdleSep.Name = "pnlIdleSep"
        Me.pnlIdleSep.Size = New System.Drawing.Size(635, 1)
        Me.pnlIdleSep.TabIndex = 62
        '
        'lblLanguage
        '
        Me.lblLanguage.AutoEllipsis = True
        Me.lblLanguage.AutoSize = True
        Me.lblLanguage.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLanguage.Location = New System.Drawing.Point(24, 72)
        Me.lblLanguage.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLanguage.Name = "lblLanguage"
        Me.lblLanguage.Size = New System.Drawing.Size(93, 25)
        Me.lblLanguage.TabIndex = 14
        Me.lblLanguage.Text = "Language:"
        '
        'cboLanguage
        '
        Me.cboLanguage.BackColor = System.Drawing.Color.Transparent
        Me.cboLanguage.ComboBoxEnabled = True
        Me.cboLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLanguage.FlatBackColor = System.Drawing.Color.Transparent
        Me.cboLanguage.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboLanguage.HideBottomBorder = False
        Me.cboLanguage.Location = New System.Drawing.Point(439, 63)
        Me.cboLanguage.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.cboLanguage.Name = "cboLanguage"
        Me.cboLanguage.Size = New System.Drawing.Size(204, 39)
        Me.cboLanguage.TabIndex = 10
        '
        'lblSoundFiles
        '
        Me.lblSoundFiles.AutoSize = True
        Me.lblSoundFiles.Font = New System.Drawing.Font("Segoe UI", 7.5!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSoundFiles.ForeColor = System.Drawing.Color.FromArgb(CType(CType(107, Byte), Integer), CType(CType(114, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblSoundFiles.Location = New System.Drawing.Point(24, 472)
        Me.lblSoundFiles.Name = "lblSoundFiles"
        Me.lblSoundFiles.Size = New System.Drawing.Size(103, 20)
        Me.lblSoundFiles.TabIndex = 60
        Me.lblSoundFiles.Text = "SOUND FILES"
        '
        'lblRestoreDefault
        '
        Me.lblRestoreDefault.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblRestoreDefault.LinkArea = New System.Windows.Forms.LinkArea(6, 15)
        Me.lblRestoreDefault.Location = New System.Drawing.Point(520, 472)
        Me.lblRestoreDefault.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRestoreDefault.Name = "lblRestoreDefault"
        Me.lblRestoreDefault.Size = New System.Drawing.Size(170, 24)
        Me.lblRestoreDefault.TabIndex = 21
        Me.lblRestoreDefault.TabStop = True
        Me.lblRestoreDefault.Text = "      Restore Default"
        Me.lblRestoreDefault.UseCompatibleTextRendering = True
        '
        'pnlSoundCard
        '
        Me.pnlSoundCard.BackColor = System.Drawing.Color.White
        Me.pnlSoundCard.BorderColor = System.Drawing.Color.FromArgb(CType(CType(209, Byte), Integer), CType(CType(213, Byte), Integer), CType(CType(219, Byte), Integer))
        Me.pnlSoundCard.BorderWidth = 1.0!
        Me.pnlSoundCard.Controls.Add(Me.cboMessageOutputDevices)
        Me.pnlSoundCard.Controls.Add(Me.lblPlaySoundOn)
        Me.pnlSoundCard.Controls.Add(Me.pnlSoundSep)
        Me.pnlSoundCard.Controls.Add(Me.txtBuzz)
        Me.pnlSoundCard.Controls.Add(Me.chkBuzz)
        Me.pnlSoundCard.Controls.Add(Me.lblBuzzBrowse)
        Me.pnlSoundCard.Controls.Add(Me.lblBuzzPlay)
        Me.pnlSoundCard.Controls.Add(Me.txtRing)
        Me.pnlSoundCard.Controls.Add(Me.txtMessage)
        Me.pnlSoundCard.Controls.Add(Me.txtLogout)
        Me.pnlSoundCard.Controls.Add(Me.txtLogin)
        Me.pnlSoundCard.Controls.Add(Me.chkRing)
        Me.pnlSoundCard.Controls.Add(Me.lblRingBrowse)
        Me.pnlSoundCard.Controls.Add(Me.lblRingPlay)
        Me.pnlSoundCard.Controls.Add(Me.chkMessage)
        Me.pnlSoundCard.Controls.Add(Me.chkSLogout)
        Me.pnlSoundCard.Controls.Add(Me.chkSlogin)
        Me.pnlSoundCard.Controls.Add(Me.lblMessageBrowse)
        Me.pnlSoundCard.Controls.Add(Me.lblLogoutBrowse)
        Me.pnlSoundCard.Controls.Add(Me.lblLoginBrowse)
        Me.pnlSoundCard.Controls.Add(Me.lblMessagePlay)
        Me.pnlSoundCard.Controls.Add(Me.lblLogoutPlay)
        Me.pnlSoundCard.Controls.Add(Me.lblLoginPlay)
        Me.pnlSoundCard.CornerRadius = 10
        Me.pnlSoundCard.Location = New System.Drawing.Point(24, 502)
        Me.pnlSoundCard.Name = "pnlSoundCard"
        Me.pnlSoundCard.Size = New System.Drawing.Size(660, 286)
        Me.pnlSoundCard.TabIndex = 55
        '
        'cboMessageOutputDevices
        '
        Me.cboMessageOutputDevices.BackColor = System.Drawing.Color.Transparent
        Me.cboMessageOutputDevices.ComboBoxEnabled = True
        Me.cboMessageOutputDevices.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMessageOutputDevices.FlatBackColor = System.Drawing.Color.Transparent
        Me.cboMessageOutputDevices.Font = New System.Drawing.Font("Segoe UI", 8.0!)
        Me.cboMessageOutputDevices.HideBottomBorder = False
        Me.cboMessageOutputDevices.Location = New System.Drawing.Point(196, 232)
        Me.cboMessageOutputDevices.Margin = New System.Windows.Forms.Padding(6)
        Me.cboMessageOutputDevices.Name = "cboMessageOutputDevices"
        Me.cboMessageOutputDevices.Size = New System.Drawing.Size(447, 39)
        Me.cboMessageOutputDevices.TabIndex = 22
        '
        'lblPlaySoundOn
        '
        Me.lblPlaySoundOn.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPlaySoundOn.Image = CType(resources.GetObject("lblPlaySoundOn.Image"), System.Drawing.Image)
        Me.lblPlaySoundOn.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPlaySoundOn.Location = New System.Drawing.Point(10, 232)
        Me.lblPlaySoundOn.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPlaySoundOn.Name = "lblPlaySoundOn"
        Me.lblPlaySoundOn.Size = New System.Drawing.Size(180, 40)
        Me.lblPlaySoundOn.TabIndex = 38
        Me.lblPlaySoundOn.Text = "      Output Device"
        Me.lblPlaySoundOn.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlSoundSep
        '
        Me.pnlSoundSep.BackColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.pnlSoundSep.Location = New System.Drawing.Point(10, 220)
        Me.pnlSoundSep.Name = "pnlSoundSep"
        Me.pnlSoundSep.Size = New System.Drawing.Size(635, 1)
        Me.pnlSoundSep.TabIndex = 61
        '
        'txtBuzz
        '
        Me.txtBuzz.BackColor = System.Drawing.Color.LightGray
        Me.txtBuzz.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtBuzz.Location = New System.Drawing.Point(120, 180)
        Me.txtBuzz.Margin = New System.Windows.Forms.Padding(6)
        Me.txtBuzz.Name = "txtBuzz"
        Me.txtBuzz.ReadOnly = False
        Me.txtBuzz.ShowCloseIcon = False
        Me.txtBuzz.ShowSearchIcon = False
        Me.txtBuzz.Size = New System.Drawing.Size(447, 38)
        Me.txtBuzz.TabIndex = 20
        Me.txtBuzz.WaterMarkText = ""
        '
        'chkBuzz
        '
        Me.chkBuzz.AutoSize = True
        Me.chkBuzz.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkBuzz.Location = New System.Drawing.Point(10, 184)
        Me.chkBuzz.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkBuzz.Name = "chkBuzz"
        Me.chkBuzz.Size = New System.Drawing.Size(74, 29)
        Me.chkBuzz.TabIndex = 19
        Me.chkBuzz.Text = "Buzz"
        Me.chkBuzz.UseVisualStyleBackColor = True
        '
        'lblBuzzBrowse
        '
        Me.lblBuzzBrowse.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblBuzzBrowse.Image = CType(resources.GetObject("lblBuzzBrowse.Image"), System.Drawing.Image)
        Me.lblBuzzBrowse.Location = New System.Drawing.Point(623, 188)
        Me.lblBuzzBrowse.Name = "lblBuzzBrowse"
        Me.lblBuzzBrowse.Size = New System.Drawing.Size(20, 17)
        Me.lblBuzzBrowse.TabIndex = 35
        '
        'lblBuzzPlay
        '
        Me.lblBuzzPlay.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblBuzzPlay.Image = CType(resources.GetObject("lblBuzzPlay.Image"), System.Drawing.Image)
        Me.lblBuzzPlay.Location = New System.Drawing.Point(577, 187)
        Me.lblBuzzPlay.Name = "lblBuzzPlay"
        Me.lblBuzzPlay.Size = New System.Drawing.Size(18, 18)
        Me.lblBuzzPlay.TabIndex = CHAT_ROOM_ITEM_NATURAL_HEIGHT
        '
        'txtRing
        '
        Me.txtRing.BackColor = System.Drawing.Color.LightGray
        Me.txtRing.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtRing.Location = New System.Drawing.Point(120, 138)
        Me.txtRing.Margin = New System.Windows.Forms.Padding(6)
        Me.txtRing.Name = "txtRing"
        Me.txtRing.ReadOnly = False
        Me.txtRing.ShowCloseIcon = False
        Me.txtRing.ShowSearchIcon = False
        Me.txtRing.Size = New System.Drawing.Size(447, 38)
        Me.txtRing.TabIndex = 18
        Me.txtRing.WaterMarkText = ""
        '
        'txtMessage
        '
        Me.txtMessage.BackColor = System.Drawing.Color.LightGray
        Me.txtMessage.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtMessage.Location = New System.Drawing.Point(120, 94)
        Me.txtMessage.Margin = New System.Windows.Forms.Padding(6)
        Me.txtMessage.Name = "txtMessage"
        Me.txtMessage.ReadOnly = False
        Me.txtMessage.ShowCloseIcon = False
        Me.txtMessage.ShowSearchIcon = False
        Me.txtMessage.Size = New System.Drawing.Size(447, 38)
        Me.txtMessage.TabIndex = 16
        Me.txtMessage.WaterMarkText = ""
        '
        'txtLogout
        '
        Me.txtLogout.BackColor = System.Drawing.Color.LightGray
        Me.txtLogout.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtLogout.Location = New System.Drawing.Point(120, 52)
        Me.txtLogout.Margin = New System.Windows.Forms.Padding(6)
        Me.txtLogout.Name = "txtLogout"
        Me.txtLogout.ReadOnly = False
        Me.txtLogout.ShowCloseIcon = False
        Me.txtLogout.ShowSearchIcon = False
        Me.txtLogout.Size = New System.Drawing.Size(447, 38)
        Me.txtLogout.TabIndex = 14
        Me.txtLogout.WaterMarkText = ""
        '
        'txtLogin
        '
        Me.txtLogin.BackColor = System.Drawing.Color.LightGray
        Me.txtLogin.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtLogin.Location = New System.Drawing.Point(120, 10)
        Me.txtLogin.Margin = New System.Windows.Forms.Padding(6)
        Me.txtLogin.Name = "txtLogin"
        Me.txtLogin.ReadOnly = False
        Me.txtLogin.ShowCloseIcon = False
        Me.txtLogin.ShowSearchIcon = False
        Me.txtLogin.Size = New System.Drawing.Size(447, 38)
        Me.txtLogin.TabIndex = 12
        Me.txtLogin.WaterMarkText = ""
        '
        'chkRing
        '
        Me.chkRing.AutoSize = True
        Me.chkRing.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkRing.Location = New System.Drawing.Point(10, 142)
        Me.chkRing.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkRing.Name = "chkRing"
        Me.chkRing.Size = New System.Drawing.Size(74, 29)
        Me.chkRing.TabIndex = 17
        Me.chkRing.Text = "Ring"
        Me.chkRing.UseVisualStyleBackColor = True
        '
        'lblRingBrowse
        '
        Me.lblRingBrowse.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblRingBrowse.Image = CType(resources.GetObject("lblRingBrowse.Image"), System.Drawing.Image)
        Me.lblRingBrowse.Location = New System.Drawing.Point(623, 146)
        Me.lblRingBrowse.Name = "lblRingBrowse"
        Me.lblRingBrowse.Size = New System.Drawing.Size(20, 17)
        Me.lblRingBrowse.TabIndex = 19
        '
        'lblRingPlay
        '
        Me.lblRingPlay.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblRingPlay.Image = CType(resources.GetObject("lblRingPlay.Image"), System.Drawing.Image)
        Me.lblRingPlay.Location = New System.Drawing.Point(577, 145)
        Me.lblRingPlay.Name = "lblRingPlay"
        Me.lblRingPlay.Size = New System.Drawing.Size(18, 18)
        Me.lblRingPlay.TabIndex = 32
        '
        'chkMessage
        '
        Me.chkMessage.AutoSize = True
        Me.chkMessage.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkMessage.Location = New System.Drawing.Point(10, 98)
        Me.chkMessage.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkMessage.Name = "chkMessage"
        Me.chkMessage.Size = New System.Drawing.Size(108, 29)
        Me.chkMessage.TabIndex = 15
        Me.chkMessage.Text = "Message"
        Me.chkMessage.UseVisualStyleBackColor = True
        '
        'chkSLogout
        '
        Me.chkSLogout.AutoSize = True
        Me.chkSLogout.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSLogout.Location = New System.Drawing.Point(10, 56)
        Me.chkSLogout.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkSLogout.Name = "chkSLogout"
        Me.chkSLogout.Size = New System.Drawing.Size(95, 29)
        Me.chkSLogout.TabIndex = 13
        Me.chkSLogout.Text = "Logout"
        Me.chkSLogout.UseVisualStyleBackColor = True
        '
        'chkSlogin
        '
        Me.chkSlogin.AutoSize = True
        Me.chkSlogin.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSlogin.Location = New System.Drawing.Point(10, 14)
        Me.chkSlogin.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkSlogin.Name = "chkSlogin"
        Me.chkSlogin.Size = New System.Drawing.Size(82, 29)
        Me.chkSlogin.TabIndex = 11
        Me.chkSlogin.Text = "Login"
        Me.chkSlogin.UseVisualStyleBackColor = True
        '
        'lblMessageBrowse
        '
        Me.lblMessageBrowse.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblMessageBrowse.Image = CType(resources.GetObject("lblMessageBrowse.Image"), System.Drawing.Image)
        Me.lblMessageBrowse.Location = New System.Drawing.Point(623, 102)
        Me.lblMessageBrowse.Name = "lblMessageBrowse"
        Me.lblMessageBrowse.Size = New System.Drawing.Size(20, 17)
        Me.lblMessageBrowse.TabIndex = 18
        '
        'lblLogoutBrowse
        '
        Me.lblLogoutBrowse.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblLogoutBrowse.Image = CType(resources.GetObject("lblLogoutBrowse.Image"), System.Drawing.Image)
        Me.lblLogoutBrowse.Location = New System.Drawing.Point(623, 60)
        Me.lblLogoutBrowse.Name = "lblLogoutBrowse"
        Me.lblLogoutBrowse.Size = New System.Drawing.Size(20, 17)
        Me.lblLogoutBrowse.TabIndex = 17
        '
        'lblLoginBrowse
        '
        Me.lblLoginBrowse.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblLoginBrowse.Image = CType(resources.GetObject("lblLoginBrowse.Image"), System.Drawing.Image)
        Me.lblLoginBrowse.Location = New System.Drawing.Point(623, 18)
        Me.lblLoginBrowse.Name = "lblLoginBrowse"
        Me.lblLoginBrowse.Size = New System.Drawing.Size(20, 17)
        Me.lblLoginBrowse.TabIndex = 16
        '
        'lblMessagePlay
        '
        Me.lblMessagePlay.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblMessagePlay.Image = CType(resources.GetObject("lblMessagePlay.Image"), System.Drawing.Image)
        Me.lblMessagePlay.Location = New System.Drawing.Point(577, 101)
        Me.lblMessagePlay.Name = "lblMessagePlay"
        Me.lblMessagePlay.Size = New System.Drawing.Size(18, 18)
        Me.lblMessagePlay.TabIndex = 24
        '
        'lblLogoutPlay
        '
        Me.lblLogoutPlay.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblLogoutPlay.Image = CType(resources.GetObject("lblLogoutPlay.Image"), System.Drawing.Image)
        Me.lblLogoutPlay.Location = New System.Drawing.Point(577, 59)
        Me.lblLogoutPlay.Name = "lblLogoutPlay"
        Me.lblLogoutPlay.Size = New System.Drawing.Size(18, 18)
        Me.lblLogoutPlay.TabIndex = 23
        '
        'lblLoginPlay
        '
        Me.lblLoginPlay.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblLoginPlay.Image = CType(resources.GetObject("lblLoginPlay.Image"), System.Drawing.Image)
        Me.lblLoginPlay.Location = New System.Drawing.Point(577, 17)
        Me.lblLoginPlay.Name = "lblLoginPlay"
        Me.lblLoginPlay.Size = New System.Drawing.Size(18, 18)
        Me.lblLoginPlay.TabIndex = 22
        '
        'pnlchat
        '
        Me.pnlchat.BackColor = System.Drawing.Color.Transparent
        Me.pnlchat.Controls.Add(Me.lblEmoji)
        Me.pnlchat.Controls.Add(Me.pnlEmojiCard)
        Me.pnlchat.Controls.Add(Me.chkenterchat)
        Me.pnlchat.Controls.Add(Me.chkDonotFileAutoDownload)
        Me.pnlchat.Controls.Add(Me.lblShowNewMessage)
        Me.pnlchat.Controls.Add(Me.lblArrowChatBottom)
        Me.pnlchat.Controls.Add(Me.lnkchatbottom)
        Me.pnlchat.Controls.Add(Me.chkAutoSwitchNewTab)
        Me.pnlchat.Controls.Add(Me.lblSaveLogNote)
        Me.pnlchat.Controls.Add(Me.chkSaveLog)
        Me.pnlchat.Controls.Add(Me.lnkDownloadLogs)
        Me.pnlchat.Controls.Add(Me.cbochatclose)
        Me.pnlchat.Controls.Add(Me.lblchatclosemin)
        Me.pnlchat.Controls.Add(Me.chkChatclose)
        Me.pnlchat.Controls.Add(Me.chkAddOffline)
        Me.pnlchat.Controls.Add(Me.ChkLeaveGC)
        Me.pnlchat.Controls.Add(Me.lblResetFolder)
        Me.pnlchat.Controls.Add(Me.lblOpenFolder)
        Me.pnlchat.Controls.Add(Me.lblChangeFolder)
        Me.pnlchat.Controls.Add(Me.lblStoragefolder)
        Me.pnlchat.Controls.Add(Me.lblRecFolderPath)
        Me.pnlchat.Controls.Add(Me.txtReceivedFolderPath)
        Me.pnlchat.Controls.Add(Me.pnlStorageCard)
        Me.pnlchat.Controls.Add(Me.cboPopup)
        Me.pnlchat.Controls.Add(Me.cboChatHistory)
        Me.pnlchat.Controls.Add(Me.chkPath)
        Me.pnlchat.Controls.Add(Me.lblChatHistory1)
        Me.pnlchat.Controls.Add(Me.chkBottom)
        Me.pnlchat.Controls.Add(Me.lblChatTitle)
        Me.pnlchat.Controls.Add(Me.lblPopup)
        Me.pnlchat.Controls.Add(Me.chkAutocopy)
        Me.pnlchat.Controls.Add(Me.chkChatidle)
        Me.pnlchat.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlchat.Location = New System.Drawing.Point(0, 0)
        Me.pnlchat.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlchat.Name = "pnlchat"
        Me.pnlchat.Size = New System.Drawing.Size(818, 928)
        Me.pnlchat.TabIndex = 26
        Me.pnlchat.Visible = False
        '
        'lblEmoji
        '
        Me.lblEmoji.AutoSize = True
        Me.lblEmoji.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblEmoji.ForeColor = System.Drawing.Color.FromArgb(CType(CType(17, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(39, Byte), Integer))
        Me.lblEmoji.Location = New System.Drawing.Point(48, 465)
        Me.lblEmoji.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblEmoji.Name = "lblEmoji"
        Me.lblEmoji.Size = New System.Drawing.Size(173, 25)
        Me.lblEmoji.TabIndex = 66
        Me.lblEmoji.Text = "Default React Emojis"
        '
        'pnlEmojiCard
        '
        Me.pnlEmojiCard.BackColor = System.Drawing.Color.White
        Me.pnlEmojiCard.BorderColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.pnlEmojiCard.BorderWidth = 1.0!
        Me.pnlEmojiCard.Controls.Add(Me.webEditEmoji)
        Me.pnlEmojiCard.Controls.Add(Me.lnkResetEmoji)
        Me.pnlEmojiCard.CornerRadius = 10
        Me.pnlEmojiCard.Location = New System.Drawing.Point(24, 426)
        Me.pnlEmojiCard.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlEmojiCard.Name = "pnlEmojiCard"
        Me.pnlEmojiCard.Size = New System.Drawing.Size(660, 105)
        Me.pnlEmojiCard.TabIndex = 73
        '
        'webEditEmoji
        '
        Me.webEditEmoji.Location = New System.Drawing.Point(235, 6)
        Me.webEditEmoji.Margin = New System.Windows.Forms.Padding(0)
        Me.webEditEmoji.MinimumSize = New System.Drawing.Size(30, 31)
        Me.webEditEmoji.Name = "webEditEmoji"
        Me.webEditEmoji.ScriptErrorsSuppressed = True
        Me.webEditEmoji.ScrollBarsEnabled = False
        Me.webEditEmoji.Size = New System.Drawing.Size(278, 85)
        Me.webEditEmoji.TabIndex = 69
        '
        'lnkResetEmoji
        '
        Me.lnkResetEmoji.AutoSize = True
        Me.lnkResetEmoji.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lnkResetEmoji.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkResetEmoji.LinkColor = System.Drawing.Color.FromArgb(CType(CType(37, Byte), Integer), CType(CType(99, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.lnkResetEmoji.Location = New System.Drawing.Point(534, 47)
        Me.lnkResetEmoji.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lnkResetEmoji.Name = "lnkResetEmoji"
        Me.lnkResetEmoji.Size = New System.Drawing.Size(51, 23)
        Me.lnkResetEmoji.TabIndex = 70
        Me.lnkResetEmoji.TabStop = True
        Me.lnkResetEmoji.Text = "Reset"
        '
        'chkenterchat
        '
        Me.chkenterchat.AutoSize = True
        Me.chkenterchat.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkenterchat.Location = New System.Drawing.Point(24, 433)
        Me.chkenterchat.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkenterchat.Name = "chkenterchat"
        Me.chkenterchat.Size = New System.Drawing.Size(292, 27)
        Me.chkenterchat.TabIndex = 65
        Me.chkenterchat.Text = "Allow Enter key to send messages"
        Me.chkenterchat.UseVisualStyleBackColor = True
        '
        'chkDonotFileAutoDownload
        '
        Me.chkDonotFileAutoDownload.AutoSize = True
        Me.chkDonotFileAutoDownload.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDonotFileAutoDownload.Location = New System.Drawing.Point(24, 469)
        Me.chkDonotFileAutoDownload.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkDonotFileAutoDownload.Name = "chkDonotFileAutoDownload"
        Me.chkDonotFileAutoDownload.Size = New System.Drawing.Size(238, 27)
        Me.chkDonotFileAutoDownload.TabIndex = 64
        Me.chkDonotFileAutoDownload.Text = "Do not file auto-download"
        Me.chkDonotFileAutoDownload.UseVisualStyleBackColor = True
        Me.chkDonotFileAutoDownload.Visible = False
        '
        'lblShowNewMessage
        '
        Me.lblShowNewMessage.AutoSize = True
        Me.lblShowNewMessage.BackColor = System.Drawing.Color.White
        Me.lblShowNewMessage.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lblShowNewMessage.Location = New System.Drawing.Point(179, 217)
        Me.lblShowNewMessage.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblShowNewMessage.Name = "lblShowNewMessage"
        Me.lblShowNewMessage.Size = New System.Drawing.Size(133, 23)
        Me.lblShowNewMessage.TabIndex = 63
        Me.lblShowNewMessage.Text = "at screen corner"
        '
        'lblArrowChatBottom
        '
        Me.lblArrowChatBottom.BackColor = System.Drawing.Color.White
        Me.lblArrowChatBottom.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblArrowChatBottom.Image = My.Resources.Resources.arrow2s
        Me.lblArrowChatBottom.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblArrowChatBottom.Location = New System.Drawing.Point(168, 225)
        Me.lblArrowChatBottom.Name = "lblArrowChatBottom"
        Me.lblArrowChatBottom.Size = New System.Drawing.Size(20, 15)
        Me.lblArrowChatBottom.TabIndex = 62
        '
        'lnkchatbottom
        '
        Me.lnkchatbottom.AutoSize = True
        Me.lnkchatbottom.Location = New System.Drawing.Point(131, 220)
        Me.lnkchatbottom.Name = "lnkchatbottom"
        Me.lnkchatbottom.Size = New System.Drawing.Size(42, 20)
        Me.lnkchatbottom.TabIndex = 61
        Me.lnkchatbottom.TabStop = True
        Me.lnkchatbottom.Text = "Alert"
        '
        'chkAutoSwitchNewTab
        '
        Me.chkAutoSwitchNewTab.AutoSize = True
        Me.chkAutoSwitchNewTab.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAutoSwitchNewTab.Location = New System.Drawing.Point(24, 397)
        Me.chkAutoSwitchNewTab.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkAutoSwitchNewTab.Name = "chkAutoSwitchNewTab"
        Me.chkAutoSwitchNewTab.Size = New System.Drawing.Size(307, 27)
        Me.chkAutoSwitchNewTab.TabIndex = 39
        Me.chkAutoSwitchNewTab.Text = "Auto-switch to unread tab on focus"
        Me.chkAutoSwitchNewTab.UseVisualStyleBackColor = True
        '
        'lblSaveLogNote
        '
        Me.lblSaveLogNote.AutoSize = True
        Me.lblSaveLogNote.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSaveLogNote.ForeColor = System.Drawing.Color.Gray
        Me.lblSaveLogNote.Location = New System.Drawing.Point(44, 369)
        Me.lblSaveLogNote.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSaveLogNote.Name = "lblSaveLogNote"
        Me.lblSaveLogNote.Size = New System.Drawing.Size(484, 23)
        Me.lblSaveLogNote.TabIndex = 60
        Me.lblSaveLogNote.Text = "(Note: Enabling this, will affect performance && some workings)"
        '
        'chkSaveLog
        '
        Me.chkSaveLog.AutoSize = True
        Me.chkSaveLog.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSaveLog.Location = New System.Drawing.Point(24, 343)
        Me.chkSaveLog.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkSaveLog.Name = "chkSaveLog"
        Me.chkSaveLog.Size = New System.Drawing.Size(205, 27)
        Me.chkSaveLog.TabIndex = 38
        Me.chkSaveLog.Text = "Disable local chat logs"
        Me.chkSaveLog.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.chkSaveLog.UseVisualStyleBackColor = True
        '
        'lnkDownloadLogs
        '
        Me.lnkDownloadLogs.BackColor = System.Drawing.Color.Transparent
        Me.lnkDownloadLogs.BorderColor = System.Drawing.Color.FromArgb(CType(CType(37, Byte), Integer), CType(CType(99, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.lnkDownloadLogs.BorderWidth = 0.0!
        Me.lnkDownloadLogs.CornerRadius = 5
        Me.lnkDownloadLogs.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lnkDownloadLogs.FillColor = System.Drawing.Color.FromArgb(CType(CType(37, Byte), Integer), CType(CType(99, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.lnkDownloadLogs.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkDownloadLogs.ForeColor = System.Drawing.Color.White
        Me.lnkDownloadLogs.Image = Nothing
        Me.lnkDownloadLogs.Location = New System.Drawing.Point(500, 664)
        Me.lnkDownloadLogs.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lnkDownloadLogs.Name = "lnkDownloadLogs"
        Me.lnkDownloadLogs.Size = New System.Drawing.Size(160, 30)
        Me.lnkDownloadLogs.TabIndex = 58
        Me.lnkDownloadLogs.Text = "Download History"
        Me.lnkDownloadLogs.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cbochatclose
        '
        Me.cbochatclose.AutoSize = True
        Me.cbochatclose.BackColor = System.Drawing.Color.Transparent
        Me.cbochatclose.ComboBoxEnabled = True
        Me.cbochatclose.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbochatclose.FlatBackColor = System.Drawing.Color.Transparent
        Me.cbochatclose.HideBottomBorder = False
        Me.cbochatclose.Location = New System.Drawing.Point(284, 255)
        Me.cbochatclose.Margin = New System.Windows.Forms.Padding(0)
        Me.cbochatclose.Name = "cbochatclose"
        Me.cbochatclose.Size = New System.Drawing.Size(72, 39)
        Me.cbochatclose.TabIndex = CHAT_ROOM_ITEM_NATURAL_HEIGHT
        '
        'lblchatclosemin
        '
        Me.lblchatclosemin.AutoEllipsis = True
        Me.lblchatclosemin.AutoSize = True
        Me.lblchatclosemin.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblchatclosemin.Location = New System.Drawing.Point(364, 263)
        Me.lblchatclosemin.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblchatclosemin.Name = "lblchatclosemin"
        Me.lblchatclosemin.Size = New System.Drawing.Size(39, 23)
        Me.lblchatclosemin.TabIndex = 57
        Me.lblchatclosemin.Text = "min"
        '
        'chkChatclose
        '
        Me.chkChatclose.AutoSize = True
        Me.chkChatclose.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkChatclose.Location = New System.Drawing.Point(24, 261)
        Me.chkChatclose.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkChatclose.Name = "chkChatclose"
        Me.chkChatclose.Size = New System.Drawing.Size(251, 27)
        Me.chkChatclose.TabIndex = 35
        Me.chkChatclose.Text = "Auto-close inactive windows"
        Me.chkChatclose.UseVisualStyleBackColor = True
        '
        'chkAddOffline
        '
        Me.chkAddOffline.AutoSize = True
        Me.chkAddOffline.BackColor = System.Drawing.Color.Transparent
        Me.chkAddOffline.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.chkAddOffline.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAddOffline.Location = New System.Drawing.Point(24, 307)
        Me.chkAddOffline.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkAddOffline.Name = "chkAddOffline"
        Me.chkAddOffline.Size = New System.Drawing.Size(296, 27)
        Me.chkAddOffline.TabIndex = 37
        Me.chkAddOffline.Text = "Include offline users in group chat"
        Me.chkAddOffline.UseVisualStyleBackColor = False
        '
        'ChkLeaveGC
        '
        Me.ChkLeaveGC.AutoSize = True
        Me.ChkLeaveGC.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkLeaveGC.Location = New System.Drawing.Point(24, 721)
        Me.ChkLeaveGC.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.ChkLeaveGC.Name = "ChkLeaveGC"
        Me.ChkLeaveGC.Size = New System.Drawing.Size(427, 27)
        Me.ChkLeaveGC.TabIndex = 53
        Me.ChkLeaveGC.Text = "Leave from all Group Chat, while exiting messenger"
        Me.ChkLeaveGC.UseVisualStyleBackColor = True
        Me.ChkLeaveGC.Visible = False
        '
        'lblResetFolder
        '
        Me.lblResetFolder.BackColor = System.Drawing.Color.Transparent
        Me.lblResetFolder.BorderColor = System.Drawing.Color.FromArgb(CType(CType(209, Byte), Integer), CType(CType(213, Byte), Integer), CType(CType(219, Byte), Integer))
        Me.lblResetFolder.BorderWidth = 1.0!
        Me.lblResetFolder.CornerRadius = 5
        Me.lblResetFolder.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblResetFolder.FillColor = System.Drawing.Color.White
        Me.lblResetFolder.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblResetFolder.ForeColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(81, Byte), Integer))
        Me.lblResetFolder.Image = Nothing
        Me.lblResetFolder.Location = New System.Drawing.Point(218, 664)
        Me.lblResetFolder.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblResetFolder.Name = "lblResetFolder"
        Me.lblResetFolder.Size = New System.Drawing.Size(78, 30)
        Me.lblResetFolder.TabIndex = 52
        Me.lblResetFolder.Text = "Reset"
        Me.lblResetFolder.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblOpenFolder
        '
        Me.lblOpenFolder.BackColor = System.Drawing.Color.Transparent
        Me.lblOpenFolder.BorderColor = System.Drawing.Color.FromArgb(CType(CType(209, Byte), Integer), CType(CType(213, Byte), Integer), CType(CType(219, Byte), Integer))
        Me.lblOpenFolder.BorderWidth = 1.0!
        Me.lblOpenFolder.CornerRadius = 5
        Me.lblOpenFolder.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblOpenFolder.FillColor = System.Drawing.Color.White
        Me.lblOpenFolder.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOpenFolder.ForeColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(81, Byte), Integer))
        Me.lblOpenFolder.Image = Nothing
        Me.lblOpenFolder.Location = New System.Drawing.Point(132, 664)
        Me.lblOpenFolder.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblOpenFolder.Name = "lblOpenFolder"
        Me.lblOpenFolder.Size = New System.Drawing.Size(78, 30)
        Me.lblOpenFolder.TabIndex = 51
        Me.lblOpenFolder.Text = "Open"
        Me.lblOpenFolder.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblChangeFolder
        '
        Me.lblChangeFolder.BackColor = System.Drawing.Color.Transparent
        Me.lblChangeFolder.BorderColor = System.Drawing.Color.FromArgb(CType(CType(209, Byte), Integer), CType(CType(213, Byte), Integer), CType(CType(219, Byte), Integer))
        Me.lblChangeFolder.BorderWidth = 1.0!
        Me.lblChangeFolder.CornerRadius = 5
        Me.lblChangeFolder.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblChangeFolder.FillColor = System.Drawing.Color.White
        Me.lblChangeFolder.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblChangeFolder.ForeColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(81, Byte), Integer))
        Me.lblChangeFolder.Image = Nothing
        Me.lblChangeFolder.Location = New System.Drawing.Point(46, 664)
        Me.lblChangeFolder.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblChangeFolder.Name = "lblChangeFolder"
        Me.lblChangeFolder.Size = New System.Drawing.Size(82, 30)
        Me.lblChangeFolder.TabIndex = 50
        Me.lblChangeFolder.Text = "Change"
        Me.lblChangeFolder.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblStoragefolder
        '
        Me.lblStoragefolder.AutoSize = True
        Me.lblStoragefolder.BackColor = System.Drawing.Color.Transparent
        Me.lblStoragefolder.Cursor = System.Windows.Forms.Cursors.SizeAll
        Me.lblStoragefolder.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.lblStoragefolder.ForeColor = System.Drawing.Color.FromArgb(CType(CType(17, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(39, Byte), Integer))
        Me.lblStoragefolder.Location = New System.Drawing.Point(72, 559)
        Me.lblStoragefolder.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblStoragefolder.Name = "lblStoragefolder"
        Me.lblStoragefolder.Size = New System.Drawing.Size(160, 28)
        Me.lblStoragefolder.TabIndex = 40
        Me.lblStoragefolder.Text = "Storage Location"
        '
        'lblRecFolderPath
        '
        Me.lblRecFolderPath.AutoSize = True
        Me.lblRecFolderPath.BackColor = System.Drawing.Color.Transparent
        Me.lblRecFolderPath.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRecFolderPath.ForeColor = System.Drawing.Color.FromArgb(CType(CType(107, Byte), Integer), CType(CType(114, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblRecFolderPath.Location = New System.Drawing.Point(72, 586)
        Me.lblRecFolderPath.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRecFolderPath.Name = "lblRecFolderPath"
        Me.lblRecFolderPath.Size = New System.Drawing.Size(454, 23)
        Me.lblRecFolderPath.TabIndex = 39
        Me.lblRecFolderPath.Text = "Your chat data, settings, and received files are stored here."
        '
        'txtReceivedFolderPath
        '
        Me.txtReceivedFolderPath.BackColor = System.Drawing.Color.White
        Me.txtReceivedFolderPath.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtReceivedFolderPath.Location = New System.Drawing.Point(48, 621)
        Me.txtReceivedFolderPath.Margin = New System.Windows.Forms.Padding(6)
        Me.txtReceivedFolderPath.Name = "txtReceivedFolderPath"
        Me.txtReceivedFolderPath.ReadOnly = False
        Me.txtReceivedFolderPath.ShowCloseIcon = False
        Me.txtReceivedFolderPath.ShowSearchIcon = False
        Me.txtReceivedFolderPath.Size = New System.Drawing.Size(612, CHAT_ROOM_ITEM_NATURAL_HEIGHT)
        Me.txtReceivedFolderPath.TabIndex = 40
        Me.txtReceivedFolderPath.WaterMarkText = ""
        '
        'pnlStorageCard
        '
        Me.pnlStorageCard.BackColor = System.Drawing.Color.White
        Me.pnlStorageCard.BorderColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.pnlStorageCard.BorderWidth = 1.0!
        Me.pnlStorageCard.Controls.Add(Me.lblStorageIcon)
        Me.pnlStorageCard.CornerRadius = 10
        Me.pnlStorageCard.Location = New System.Drawing.Point(24, 541)
        Me.pnlStorageCard.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlStorageCard.Name = "pnlStorageCard"
        Me.pnlStorageCard.Size = New System.Drawing.Size(660, 160)
        Me.pnlStorageCard.TabIndex = 74
        '
        'lblStorageIcon
        '
        Me.lblStorageIcon.BackColor = System.Drawing.Color.Transparent
        Me.lblStorageIcon.Image = CType(resources.GetObject("lblStorageIcon.Image"), System.Drawing.Image)
        Me.lblStorageIcon.Location = New System.Drawing.Point(11, 11)
        Me.lblStorageIcon.Margin = New System.Windows.Forms.Padding(0)
        Me.lblStorageIcon.Name = "lblStorageIcon"
        Me.lblStorageIcon.Size = New System.Drawing.Size(39, 39)
        Me.lblStorageIcon.TabIndex = 75
        '
        'cboPopup
        '
        Me.cboPopup.BackColor = System.Drawing.Color.Transparent
        Me.cboPopup.ComboBoxEnabled = True
        Me.cboPopup.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPopup.FlatBackColor = System.Drawing.Color.Transparent
        Me.cboPopup.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboPopup.HideBottomBorder = False
        Me.cboPopup.Location = New System.Drawing.Point(296, 162)
        Me.cboPopup.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.cboPopup.Name = "cboPopup"
        Me.cboPopup.Size = New System.Drawing.Size(201, 39)
        Me.cboPopup.TabIndex = 33
        '
        'cboChatHistory
        '
        Me.cboChatHistory.BackColor = System.Drawing.Color.Transparent
        Me.cboChatHistory.ComboBoxEnabled = True
        Me.cboChatHistory.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboChatHistory.FlatBackColor = System.Drawing.Color.Transparent
        Me.cboChatHistory.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboChatHistory.HideBottomBorder = False
        Me.cboChatHistory.Location = New System.Drawing.Point(288, 748)
        Me.cboChatHistory.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.cboChatHistory.Name = "cboChatHistory"
        Me.cboChatHistory.Padding = New System.Windows.Forms.Padding(2)
        Me.cboChatHistory.Size = New System.Drawing.Size(201, 39)
        Me.cboChatHistory.TabIndex = 6
        Me.cboChatHistory.Visible = False
        '
        'chkPath
        '
        Me.chkPath.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPath.Location = New System.Drawing.Point(24, 138)
        Me.chkPath.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkPath.Name = "chkPath"
        Me.chkPath.Size = New System.Drawing.Size(578, 28)
        Me.chkPath.TabIndex = 32
        Me.chkPath.Text = "Convert local path to network path"
        Me.chkPath.UseVisualStyleBackColor = True
        '
        'lblChatHistory1
        '
        Me.lblChatHistory1.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblChatHistory1.Location = New System.Drawing.Point(24, 759)
        Me.lblChatHistory1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblChatHistory1.Name = "lblChatHistory1"
        Me.lblChatHistory1.Size = New System.Drawing.Size(268, 26)
        Me.lblChatHistory1.TabIndex = 14
        Me.lblChatHistory1.Text = "Chat History default days"
        Me.lblChatHistory1.Visible = False
        '
        'chkBottom
        '
        Me.chkBottom.AutoSize = True
        Me.chkBottom.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkBottom.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkBottom.Location = New System.Drawing.Point(24, 215)
        Me.chkBottom.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkBottom.Name = "chkBottom"
        Me.chkBottom.Size = New System.Drawing.Size(113, 27)
        Me.chkBottom.TabIndex = 34
        Me.chkBottom.Text = "Show new"
        Me.chkBottom.UseVisualStyleBackColor = True
        '
        'lblChatTitle
        '
        Me.lblChatTitle.AutoSize = True
        Me.lblChatTitle.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.lblChatTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(209, Byte), Integer))
        Me.lblChatTitle.Location = New System.Drawing.Point(24, 18)
        Me.lblChatTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblChatTitle.Name = "lblChatTitle"
        Me.lblChatTitle.Size = New System.Drawing.Size(61, 31)
        Me.lblChatTitle.TabIndex = 12
        Me.lblChatTitle.Text = "Chat"
        '
        'lblPopup
        '
        Me.lblPopup.AutoEllipsis = True
        Me.lblPopup.AutoSize = True
        Me.lblPopup.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPopup.Location = New System.Drawing.Point(24, 174)
        Me.lblPopup.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPopup.Name = "lblPopup"
        Me.lblPopup.Size = New System.Drawing.Size(245, 23)
        Me.lblPopup.TabIndex = 10
        Me.lblPopup.Text = "New Chat window popup state"
        '
        'chkAutocopy
        '
        Me.chkAutocopy.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAutocopy.Location = New System.Drawing.Point(24, 102)
        Me.chkAutocopy.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkAutocopy.Name = "chkAutocopy"
        Me.chkAutocopy.Size = New System.Drawing.Size(570, 26)
        Me.chkAutocopy.TabIndex = 31
        Me.chkAutocopy.Text = "Auto-Copy selected text to clipboard"
        Me.chkAutocopy.UseVisualStyleBackColor = True
        '
        'chkChatidle
        '
        Me.chkChatidle.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkChatidle.Location = New System.Drawing.Point(24, 66)
        Me.chkChatidle.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkChatidle.Name = "chkChatidle"
        Me.chkChatidle.Size = New System.Drawing.Size(380, 26)
        Me.chkChatidle.TabIndex = 30
        Me.chkChatidle.Text = "Minimize chat window while I'm ""Idle"""
        Me.chkChatidle.UseVisualStyleBackColor = True
        '
        'pnlRemoteDesktop
        '
        Me.pnlRemoteDesktop.BackColor = System.Drawing.Color.White
        Me.pnlRemoteDesktop.Controls.Add(Me.pnlRDCard)
        Me.pnlRemoteDesktop.Controls.Add(Me.lblUpdateIntervalSubtext)
        Me.pnlRemoteDesktop.Controls.Add(Me.lblColorModeSubtext)
        Me.pnlRemoteDesktop.Controls.Add(Me.cbointerval)
        Me.pnlRemoteDesktop.Controls.Add(Me.cbocolormode)
        Me.pnlRemoteDesktop.Controls.Add(Me.lblUpdateinterval)
        Me.pnlRemoteDesktop.Controls.Add(Me.lblmsec)
        Me.pnlRemoteDesktop.Controls.Add(Me.chksharecursor)
        Me.pnlRemoteDesktop.Controls.Add(Me.lblcolormode)
        Me.pnlRemoteDesktop.Controls.Add(Me.lblRemoteDesktop1)
        Me.pnlRemoteDesktop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlRemoteDesktop.Location = New System.Drawing.Point(0, 0)
        Me.pnlRemoteDesktop.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlRemoteDesktop.Name = "pnlRemoteDesktop"
        Me.pnlRemoteDesktop.Size = New System.Drawing.Size(818, 928)
        Me.pnlRemoteDesktop.TabIndex = 46
        Me.pnlRemoteDesktop.Visible = False
        '
        'pnlRDCard
        '
        Me.pnlRDCard.BackColor = System.Drawing.Color.Transparent
        Me.pnlRDCard.BorderColor = System.Drawing.Color.FromArgb(CType(CType(210, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(243, Byte), Integer))
        Me.pnlRDCard.BorderWidth = 1.0!
        Me.pnlRDCard.Controls.Add(Me.togRemoteControl)
        Me.pnlRDCard.Controls.Add(Me.chkcontrol)
        Me.pnlRDCard.Controls.Add(Me.lblRDSubtitle)
        Me.pnlRDCard.Controls.Add(Me.lblRDTitle)
        Me.pnlRDCard.Controls.Add(Me.lblRDIcon)
        Me.pnlRDCard.CornerRadius = 12
        Me.pnlRDCard.FillColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.pnlRDCard.HideBottomBorder = False
        Me.pnlRDCard.Location = New System.Drawing.Point(24, 192)
        Me.pnlRDCard.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlRDCard.Name = "pnlRDCard"
        Me.pnlRDCard.Padding = New System.Windows.Forms.Padding(14, 0, 14, 0)
        Me.pnlRDCard.Size = New System.Drawing.Size(660, 88)
        Me.pnlRDCard.TabIndex = 63
        '
        'togRemoteControl
        '
        Me.togRemoteControl.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.togRemoteControl.Checked = False
        Me.togRemoteControl.Cursor = System.Windows.Forms.Cursors.Hand
        Me.togRemoteControl.Location = New System.Drawing.Point(594, 32)
        Me.togRemoteControl.Name = "togRemoteControl"
        Me.togRemoteControl.Size = New System.Drawing.Size(44, 24)
        Me.togRemoteControl.TabIndex = 67

    End Sub

End Class
